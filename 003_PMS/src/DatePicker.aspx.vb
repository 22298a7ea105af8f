Option Strict Off
Option Explicit On

''' <summary>
''' Popup calendar. Picking a date passes it to the page script through fnSetDate.
''' </summary>
Public Class DatePicker
    Inherits System.Web.UI.Page
    Protected WithEvents Calendar1 As System.Web.UI.WebControls.Calendar
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#End Region

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
    End Sub

    Private Sub Calendar1_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Calendar1.SelectionChanged
        ' The date goes out as four-digit year, two-digit month and day joined by dashes.
        ' fnSetDate must exist in the page markup.
        Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript", "<script language='javascript'>fnSetDate('" & Calendar1.SelectedDate.ToString("yyyy-MM-dd") & "');</script>")
    End Sub

End Class
