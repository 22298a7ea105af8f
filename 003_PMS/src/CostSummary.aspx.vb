' Builds a cost review page for one project object: the budget and actual cost of every item in
' its breakdown, as an indented table. On the first request, Page_Load checks the license and the
' user's rights. It then runs a database procedure that expands the project, and queries the
' expansion rows joined to the item table. It copies the result into a DataTable and binds that
' table to a repeater. Postbacks skip the database and restore the table from view state, and
' every successful request also puts the table into Session under "dtOutput".
Option Strict Off
Option Explicit On 

Imports PMSModule
Imports SmarTeam.Std.Foundation
Imports System.Web
Imports SmarTeam.Std.Web.Common
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmUtil
Imports SmarTeam.Std.Foundation.Diagnostic
Imports SmarTeam.Std.Foundation.Specialized
Imports System.Text
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList

''' <summary>
''' Code-behind for the cost summary page. All of its work happens in Page_Load, which reads the
''' object from the query string values oid and cid and an optional breadcrumb text nb.
''' </summary>
Public Class CostSummary
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Bound to dtOutput only on the first request; postbacks do not rebind it.
    ''' </summary>
    Protected WithEvents rptOutput As System.Web.UI.WebControls.Repeater
    Protected WithEvents lblPageSubject As System.Web.UI.WebControls.Label
    Protected WithEvents lblPageNav As System.Web.UI.WebControls.Label
    Protected WithEvents lblOutput As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' The object named by the cid and oid query values, loaded fresh on every request.
    ''' </summary>
    Protected SmObject As ISmObject
    Protected SmSession As ISmSession
    ''' <summary>
    ''' Refers to the same object as SmObject; the authorization check and the expansion queries use
    ''' it under this name.
    ''' </summary>
    Protected ProjectSchedule As ISmObject
    ''' <summary>
    ''' Filled in Page_Load by GetRealName with the "DOC_ID" key.
    ''' </summary>
    Protected DocumentID As String

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#End Region
    Private MMRecordList As SmRecordList
    Private MMRecordList2 As SmRecordList
    ''' <summary>
    ''' Holds one row per expanded item with columns No, Task Name, Budget, Real cost, ObjectId and
    ''' ClassId. It is rebuilt from the database on the first request and read back from view state
    ''' on postbacks.
    ''' </summary>
    Protected dtOutput As DataTable

    Protected WithEvents rptParticipants As System.Web.UI.WebControls.Repeater

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Order matters: the license and permission checks throw before any label, script or query
    ''' work runs, and the general Catch turns such exceptions into an alert.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' These three headers ask browsers and proxies not to cache the page, so every visit shows
        ' current cost figures.
        Response.AddHeader("Cache-Control", "no-cache")
        Response.AddHeader("Expires", "-1")
        Response.AddHeader("Pragma", "no-cache")

        Try
            Dim nlsUtility As New NlsUtility
            SmSession = SessionUtility.SmSession
            Dim strReturn As String
            ' IsItOK must return the exact token compared below; any other string counts as
            ' failure and is appended to the license message as the reason.
            strReturn = IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            If strReturn <> "iTiSoK" Then
                Throw New Exception(SmartProjectGetTranslatedMessage(nlsUtility, "LBLLICENSE", "It is failed to get license.") & " : " & strReturn)
            End If

            ' Option Strict Off lets these query values convert implicitly; a non-numeric oid or
            ' cid throws here and lands in the general Catch.
            Dim oid As Long = Request.QueryString("oid")
            Dim cid As Integer = Request.QueryString("cid")
            Dim nb As String = Request.QueryString("nb")

            ' RetrieveObject takes the class id as Short and the object id as Integer, so values
            ' outside those ranges fail in these conversions.
            SmObject = SmSession.ObjectStore.RetrieveObject(CShort(cid), CInt(oid))
            If (SmObject Is Nothing) Then
                Throw New Exception(SmartProjectGetTranslatedMessage(nlsUtility, "COMMON.MSG1", "Can't retrieve object."))
            End If

            ProjectSchedule = SmObject

            ' Because Or is used rather than OrElse, both checks always run. The user needs modify
            ' rights on the object and must also pass the division check, or the page stops with
            ' the permission message.
            If Not CheckAuthorization(SmSession, SmObject, AccessTypeEnum.smModify) Or Not CheckDevisionAuthorization(SmSession, Me.ProjectSchedule) Then
                Throw New Exception(SmartProjectGetTranslatedMessage(nlsUtility, "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator."))
            End If

            ' Get document ID
            DocumentID = GetRealName(SmSession, "DOC_ID")

            lblPageSubject.Text = SmartProjectGetTranslatedMessage(nlsUtility, "PAGECOSTSUMMARY.PAGESUBJECT", "Review Cost")
            ' Uses the same message key as the subject label, so both normally show the same
            ' translated text; only the fallback text differs in case.
            lblPageNav.Text = SmartProjectGetTranslatedMessage(nlsUtility, "PAGECOSTSUMMARY.PAGESUBJECT", "Review cost")
            ' The caller's breadcrumb is HTML-encoded before being prefixed. For example, nb "Plan
            ' A" gives "Plan A>Review cost" when the fallback text is used.
            If nb <> "" Then lblPageNav.Text = HttpUtility.HtmlEncode(nb) & ">" & lblPageNav.Text
            lblOutput.Text = SmartProjectGetTranslatedMessage(nlsUtility, "PAGECOSTSUMMARY.LBLOUTPUT", "Cost")

            ' Builds a startup script that fills the four table header cells with translated
            ' titles after the page loads. Only lblTblHead1 is tested for existence; the other
            ' three are assumed to exist whenever it does.
            Dim builder As System.Text.StringBuilder = New StringBuilder
            builder = builder.Append("<script language='javascript'>")
            builder = builder.Append(ChrW(13))
            builder = builder.Append("if (getRef('lblTblHead1')) {")
            builder = builder.Append(ChrW(13))
            builder = builder.Append("getRef('lblTblHead1').innerText='" + SmartProjectGetTranslatedMessage(nlsUtility, "PAGECOSTSUMMARY.LBLTABLEHEAD1", "No.") + "';")
            builder = builder.Append(ChrW(13))
            builder = builder.Append("getRef('lblTblHead2').innerText='" + SmartProjectGetTranslatedMessage(nlsUtility, "PAGECOSTSUMMARY.LBLTABLEHEAD2", "Task Name") + "';")
            builder = builder.Append(ChrW(13))
            builder = builder.Append("getRef('lblTblHead3').innerText='" + SmartProjectGetTranslatedMessage(nlsUtility, "PAGECOSTSUMMARY.LBLTABLEHEAD3", "Budget") + "';")
            builder = builder.Append(ChrW(13))
            builder = builder.Append("getRef('lblTblHead4').innerText='" + SmartProjectGetTranslatedMessage(nlsUtility, "PAGECOSTSUMMARY.LBLTABLEHEAD4", "Real cost") + "';")
            builder = builder.Append("}")
            builder = builder.Append(ChrW(13))
            builder = builder.Append("</script>")

            Page.ClientScript.RegisterStartupScript(GetType(System.String), "SmScript", builder.ToString())

            ' The expansion and query run only on the first request; postbacks reuse the table
            ' saved in view state.
            If Not IsPostBack Then

                '+++ Perform the explosion of the project structure
                Dim SqlString As String = ""

                Dim SimpleQ As ISmSimpleQuery
                SimpleQ = SmSession.ObjectStore.NewSimpleQuery
                ' Builds the procedure call with the project object id, the user id and the
                ' session name. Quotes in the session name are doubled, so a name a'b is passed as
                ' 'a''b'. Oracle uses exec and MySQL uses call with parentheses.
                If SmSession.Database.DatabaseType = SmDatabaseType.smDBTypeOraDB Then
                    SqlString = "exec get_expand_pms " & ProjectSchedule.ObjectId & ","
                    SqlString = SqlString & SmSession.UserMetaInfo.UserId & ","
                    SqlString = SqlString & "'" & Replace(SmSession.SessionName, "'", "''") & "'"
                ElseIf SmSession.Database.DatabaseType = SmDatabaseType.smDBTypeMySql Then
                    SqlString = "call get_expand_pms (" & ProjectSchedule.ObjectId & ","
                    SqlString = SqlString & SmSession.UserMetaInfo.UserId & ","
                    SqlString = SqlString & "'" & Replace(SmSession.SessionName, "'", "''") & "')"
                End If

                ' The commit follows the procedure call. The select below reads pms_expand rows
                ' filtered by the same user id and session name that were passed to the procedure.
                SmSession.DatabaseConnection.ExecSQL3(SqlString)
                SmSession.DatabaseConnection.TransactionCommit()

                SqlString = ""
                If SmSession.Database.DatabaseType = SmDatabaseType.smDBTypeOraDB Then
                    ' Outer query: it selects depth, WBS code, ids, revision and the three cost
                    ' columns. It then replaces the name column with an indented copy chosen by
                    ' depth.
                    SqlString = SqlString & " select pms.depth, "
                    SqlString = SqlString & " pms.cn_wbs_code, "
                    SqlString = SqlString & " pms.class_id, "
                    SqlString = SqlString & " pms.object_id, "
                    SqlString = SqlString & " pms.revision, "
                    SqlString = SqlString & " pms.CN_COST,"
                    SqlString = SqlString & " pms.CN_BUDGET,"
                    SqlString = SqlString & " pms.CN_LABOR_COST,"
                    ' The name is indented by depth with four &nbsp; per level below the top:
                    ' depth 1 gets none, 2 gets 4, 3 gets 8, 4 gets 12. Any deeper row gets an
                    ' empty name.
                    SqlString = SqlString & " " & GetRealName(SmSession, "PMS_NAME") & " = case pms.depth"
                    SqlString = SqlString & " when 1 then pms." & GetRealName(SmSession, "PMS_NAME")
                    SqlString = SqlString & " when 2 then '&nbsp;&nbsp;&nbsp;&nbsp;' + pms." & GetRealName(SmSession, "PMS_NAME")
                    SqlString = SqlString & " when 3 then '&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;' + pms." & GetRealName(SmSession, "PMS_NAME")
                    SqlString = SqlString & " when 4 then '&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;' + pms." & GetRealName(SmSession, "PMS_NAME")
                    SqlString = SqlString & " else ''"
                    SqlString = SqlString & " end"

                    ' The DISTINCT subquery joins the expansion rows to tn_pms by object id, so an
                    ' item reached more than once at the same depth and parent yields one row.
                    SqlString = SqlString & " from (select DISTINCT a.ilevel as depth,"
                    SqlString = SqlString & "a.par_object_id,"
                    SqlString = SqlString & "a.son_object_id as object_id,"
                    SqlString = SqlString & "b.class_id,"
                    SqlString = SqlString & "b.revision,"
                    SqlString = SqlString & "b.cn_wbs_code,"
                    SqlString = SqlString & "b." & GetRealName(SmSession, "PMS_NAME") & ","
                    SqlString = SqlString & "b.CN_COST,"
                    SqlString = SqlString & "b.CN_BUDGET,"
                    SqlString = SqlString & "b.CN_LABOR_COST"
                    SqlString = SqlString & " from pms_expand a, tn_pms b"
                    SqlString = SqlString & " where a.current_id = " & SmSession.UserMetaInfo.UserId
                    SqlString = SqlString & " and a.session_name = '" & Replace(SmSession.SessionName, "'", "''") & "'"
                    SqlString = SqlString & " and b.object_id = a.son_object_id) pms left outer join "
                    ' The task table name is looked up from class metadata. The left outer join
                    ' keeps items that have no task row.
                    SqlString = SqlString & SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "TASK_CLASS")).TableName & " task on pms.object_id = task.object_id"
                    ' Sorting by WBS code makes the flat list follow the breakdown order, which
                    ' the depth-based indentation then shows as an outline.
                    SqlString = SqlString & " order by pms.cn_wbs_code"
                ElseIf SmSession.Database.DatabaseType = SmDatabaseType.smDBTypeMySql Then
                    SqlString = SqlString & " select pms.depth,"
                    SqlString = SqlString & " pms.cn_wbs_code,"
                    SqlString = SqlString & " pms.class_id,"
                    SqlString = SqlString & " pms.object_id,"
                    SqlString = SqlString & " pms.revision,"
                    SqlString = SqlString & " pms.CN_COST,"
                    SqlString = SqlString & " pms.CN_BUDGET,"
                    SqlString = SqlString & " pms.CN_LABOR_COST,"
                    ' Same depth-to-indent mapping as the other branch, written with decode, ||
                    ' concatenation and the (+) outer join marker.
                    SqlString = SqlString & " decode( pms.depth,"
                    SqlString = SqlString & " 1, pms." & GetRealName(SmSession, "PMS_NAME") & ","
                    SqlString = SqlString & " 2, '&nbsp;&nbsp;&nbsp;&nbsp;' || pms." & GetRealName(SmSession, "PMS_NAME") & ","
                    SqlString = SqlString & " 3, '&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;' || pms." & GetRealName(SmSession, "PMS_NAME") & ","
                    SqlString = SqlString & " 4, '&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;' || pms." & GetRealName(SmSession, "PMS_NAME") & ","
                    SqlString = SqlString & " '' ) as " & GetRealName(SmSession, "PMS_NAME") & ""
                    SqlString = SqlString & " from (select DISTINCT a.ilevel as depth,"
                    SqlString = SqlString & "a.par_object_id,"
                    SqlString = SqlString & "a.son_object_id as object_id,"
                    SqlString = SqlString & "b.class_id,"
                    SqlString = SqlString & "b.revision,"
                    SqlString = SqlString & "b.cn_wbs_code,"
                    SqlString = SqlString & "b." & GetRealName(SmSession, "PMS_NAME") & ","
                    SqlString = SqlString & "b.CN_COST,"
                    SqlString = SqlString & "b.CN_BUDGET,"
                    SqlString = SqlString & "b.CN_LABOR_COST"
                    SqlString = SqlString & " from pms_expand a, tn_pms b"
                    SqlString = SqlString & " where a.current_id = " & SmSession.UserMetaInfo.UserId
                    SqlString = SqlString & " and a.session_name = '" & Replace(SmSession.SessionName, "'", "''") & "'"
                    SqlString = SqlString & " and b.object_id = a.son_object_id) pms, "
                    SqlString = SqlString & SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "TASK_CLASS")).TableName & " itask where pms.object_id = itask.object_id(+)"
                    SqlString = SqlString & " order by pms.cn_wbs_code"
                End If

                ' smRunFromSql makes the query run the hand-built statement as is.
                SimpleQ.RunQueryMode = RunQueryModeEnum.smRunFromSql
                SimpleQ.SelectStatement = SqlString
                SimpleQ.Run()

                Dim sList As SmRecordList = SimpleQ.QueryResult

                ' With no rows the page alerts and returns early, so neither view state nor
                ' Session receives a table on this request.
                If sList.RecordCount < 1 Then
                    Page.ClientScript.RegisterStartupScript(GetType(System.String), "SmNoChild", "<script language='javascript'>alert('There is no child.');</script>")
                    Exit Sub
                End If

                MMRecordList = New SmRecordList
                MMRecordList2 = New SmRecordList
                MMRecordList.AddHeader("TASK_NAME", 100, SmDataTypesEnum.smString)
                MMRecordList.AddHeader("REAL_COST", 30, SmDataTypesEnum.smString)
                MMRecordList.AddHeader("BUDGET", 30, SmDataTypesEnum.smString)

                Dim DocClassId As Integer = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "DOC_CLASS")).ClassId

                Dim counter As Integer = 0

                ' All display columns are strings, while ObjectId and ClassId keep numeric types
                ' for use by row links. Record values are assigned loosely under Option Strict
                ' Off.
                dtOutput = New DataTable("tblOutput")
                dtOutput.Columns.Add("No", GetType(System.String))
                dtOutput.Columns.Add("Task Name", GetType(System.String))
                dtOutput.Columns.Add("Budget", GetType(System.String))
                dtOutput.Columns.Add("Real cost", GetType(System.String))
                dtOutput.Columns.Add("ObjectId", GetType(System.Int32))
                dtOutput.Columns.Add("ClassId", GetType(System.Int16))

                Dim i As Integer

                For i = 0 To SimpleQ.QueryResult.RecordCount - 1
                    Dim dr As DataRow = dtOutput.NewRow()
                    ' The counter starts at 0 and rises once per row, so numbers run "000", "001",
                    ' "002"; the third row gets "002".
                    dr("No") = Format(counter, "000")

                    ' OrElse keeps the empty-string comparison from running on a DBNull value;
                    ' null and empty names both become an empty task name.
                    If IsDBNull(SimpleQ.QueryResult.Value(GetRealName(SmSession, "PMS_NAME"), i)) _
                    OrElse SimpleQ.QueryResult.Value(GetRealName(SmSession, "PMS_NAME"), i) = "" Then
                        dr("Task Name") = ""
                        MMRecordList.ValueAsString("TASK_NAME", counter) = ""
                    Else
                        dr("Task Name") = SimpleQ.QueryResult.Value(GetRealName(SmSession, "PMS_NAME"), i)
                        MMRecordList.ValueAsString("TASK_NAME", counter) = CStr(SimpleQ.QueryResult.Value(GetRealName(SmSession, "PMS_NAME"), i))
                    End If
                    ' Budget and cost are copied raw, so a NULL in the database stays DBNull in
                    ' the row.
                    dr("Budget") = SimpleQ.QueryResult.Value("CN_BUDGET", i)
                    dr("Real cost") = SimpleQ.QueryResult.Value("CN_COST", i)
                    dr("ObjectId") = SimpleQ.QueryResult.Value("OBJECT_ID", i)
                    dr("ClassId") = SimpleQ.QueryResult.Value("CLASS_ID", i)
                    counter += 1

                    dtOutput.Rows.Add(dr)
                Next

                ' Marks every row as unchanged before the table goes into view state.
                dtOutput.AcceptChanges()

                ViewState.Add("dtOutput", dtOutput)
                rptOutput.DataSource = dtOutput
                rptOutput.DataBind()
            Else
                ' If the first request ended early because there were no rows, nothing was saved,
                ' and this cast yields Nothing.
                dtOutput = CType(ViewState("dtOutput"), DataTable)
            End If

            ' Runs on both first requests and postbacks, so Session holds the table from the
            ' latest successful load under the same key used for view state.
            Session.Add("dtOutput", dtOutput)

        Catch eThreadAbort As System.Threading.ThreadAbortException
            ' we stopped the thread, this is always OK

        Catch ex As Exception
            ' Any other failure, including the license, object and permission exceptions thrown
            ' above, is shown to the user as an alert instead of an error page.
            SmShowAlert(Page, ex, False)
        End Try
    End Sub
End Class
