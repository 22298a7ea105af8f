' Stand-in for the host's web helpers: the request's host session and alerts on a page.
Imports System.Web
Imports System.Web.UI
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic

Namespace SmarTeam.Std.Web.Common

    Public Class SessionUtility
        ' A host session for the login that the setting PMS_LOGIN names, one for each request.
        Public Shared ReadOnly Property SmSession As ISmSession
            Get
                Dim items As IDictionary = HttpContext.Current.Items
                If items("SmSession") Is Nothing Then items("SmSession") = New ISmSession(Setting("PMS_LOGIN", "admin"))
                Return CType(items("SmSession"), ISmSession)
            End Get
        End Property
    End Class

    Public Module WebUtility
        ' Shows the exception's message in an alert when the page opens. The flag has no use here.
        Public Sub SmShowAlert(ByVal Page As Page, ByVal Ex As Exception, ByVal Flag As Boolean)
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "SmAlert",
                "<script language='javascript'>alert('" & HttpUtility.JavaScriptStringEncode(Ex.Message) & "');</script>")
        End Sub
    End Module

End Namespace
