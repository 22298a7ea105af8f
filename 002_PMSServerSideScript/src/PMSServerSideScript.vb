' Helpers for a project-management module on a PDM object store, which read and update task
' hierarchies through hand-built SQL in two dialects selected by DatabaseType (4 uses exec,
' convert and an owner prefix; 2 uses call and to_date), with other types rejected by an
' exception. Reads go through ISmSimpleQuery in RQFromDatabase mode, and writes go through
' ExecSQL3 followed by an immediate commit. GetProjectSchedule2 and Propagation3 share one
' protocol: the stored procedure pms_tree_imp fills tn_pms_imp with the ancestors of an object,
' tagged by user id and session name, then the rows are read, and Remove_Temp_Record deletes them.
' Logical names such as PMS_CLASS, PMS_PRJ_REL and SCH_UPDATE are resolved through GetRealName.
Option Strict Off
Option Explicit On 

Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList

Module PMSServerSideScript
    ''' <summary>
    ''' Status codes 0 and 1, the same values the Integer-returning functions below use for success
    ''' and for not found.
    ''' </summary>
    Public Const ERR_NONE As Short = 0    ' no error
    Public Const ERR_GEN As Short = 1    ' General error

    ''' <summary>
    ''' Resource location passed to GetTranslatedMessage together with a message key and an English
    ''' fallback text.
    ''' </summary>
    Public Const NLSLoc As String = "Ds.Bpc.NLS.Controls.SmartProject"
    ''' <summary>
    ''' A single module-wide instance that every error path shares. It is declared without a type,
    ''' which Option Strict Off permits, so its calls are late-bound.
    ''' </summary>
    Public MyNlsUtility = New SmarTeam.Std.Foundation.NlsUtility()

    ''' <summary>
    ''' Looks up the operation by its name among all operations, then asks the user metadata whether
    ''' the session user may run that operation id on the object. The description must therefore
    ''' match a defined operation name exactly.
    ''' </summary>
    Public Function CheckAuthorization(ByRef SmSession As ISmSession, ByVal SmObject As ISmObject, ByVal OperationDescription As String) As Boolean
        Dim SmOperation As ISmOperation = SmSession.MetaInfo.AllOperations(True).ItemByName(OperationDescription)
        CheckAuthorization = SmSession.UserMetaInfo.OperationAllowedForObject(SmObject, SmOperation.Id)
    End Function

    ''' <summary>
    ''' Deletes this session's rows from both temporary tables. Each delete is committed separately
    ''' and only when it succeeds, and a failed first delete does not stop the second. Quotes in the
    ''' session name are doubled so the string literal stays well formed.
    ''' </summary>
    Public Sub Remove_Temp_Record(ByRef SmSession As ISmSession)
        Dim Upd_Str As String = "delete from pms_expand where session_name = '" & Replace(SmSession.SessionName, "'", "''") & "'"
        Dim rc As Boolean

        rc = SmSession.DatabaseConnection.ExecSQL3(Upd_Str) = DatabaseOperationResultEnum.DBOperationsSuccess
        If rc Then
            SmSession.DatabaseConnection.TransactionCommit()
        End If

        Upd_Str = "delete from tn_pms_imp where session_name = '" & Replace(SmSession.SessionName, "'", "''") & "'"
        rc = SmSession.DatabaseConnection.ExecSQL3(Upd_Str) = DatabaseOperationResultEnum.DBOperationsSuccess
        If rc Then
            SmSession.DatabaseConnection.TransactionCommit()
        End If
    End Sub

    ''' <summary>
    ''' Drops the time of day by rebuilding the date from its year, month and day parts and parsing
    ''' the result again. A value at 14:30 comes back at midnight of the same day.
    ''' </summary>
    Public Function RefineDate(ByVal dInDate As Date) As Date
        RefineDate = CDate(CStr(Year(dInDate)) + "-" + CStr(Month(dInDate)) + "-" + CStr(Day(dInDate)))
    End Function

    ''' <summary>
    ''' Finds the Schedule linked to a project through the relation class configured under
    ''' PMS_PRJ_REL. The link row must have the project as object_id2 and the Schedule class as
    ''' class_id1. Returns 0 only when the schedule object is retrieved, and 1 when no link row
    ''' exists or retrieval yields Nothing.
    ''' </summary>
    Public Function GetProjectSchedule(ByRef SmSession As ISmSession, ByRef ScheduleObject As ISmObject,
                                       ByRef ProjectObject As ISmObject) As Integer

        Dim Sql_Stmt As String
        Dim SmPMS As ISmClass
        Dim SmSchedule As ISmClass
        Dim SmSimpleQuery As ISmSimpleQuery

        SmPMS = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_PRJ_REL"))
        SmSchedule = SmSession.MetaInfo.SmClassByName("Schedule")
        SmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
        ' RQFromDatabase makes the query read the tables directly rather than any cached result.
        SmSimpleQuery.RunQueryMode = RunQueryModeEnum.RQFromDatabase

        Sql_Stmt = "select object_id1 from " & SmPMS.TableName & " where class_id = " & SmPMS.ClassId

        Sql_Stmt = Sql_Stmt & " and class_id1 = " & SmSchedule.ClassId
        Sql_Stmt = Sql_Stmt & " and object_id2 = " & ProjectObject.ObjectId

        SmSimpleQuery.SelectStatement = Sql_Stmt

        SmSimpleQuery.Run()
        If SmSimpleQuery.QueryResult.RecordCount > 0 Then
            ' Only the first link row is used when several exist.
            ScheduleObject = SmSession.ObjectStore.RetrieveObject(SmSchedule.ClassId, CLng(SmSimpleQuery.QueryResult.Value("OBJECT_ID1", 0)))
            If ScheduleObject Is Nothing Then
                GetProjectSchedule = 1
            Else
                GetProjectSchedule = 0
            End If
        Else
            GetProjectSchedule = 1
        End If
    End Function

    ''' <summary>
    ''' Resolves the schedule of a task by having pms_tree_imp write the task's ancestor chain into
    ''' tn_pms_imp. It then retrieves the row with the largest ilevel as a Schedule object, which is
    ''' the same row Propagation3 treats as the topmost ancestor. Returns 0 after that retrieval and
    ''' 1 when the procedure produced no rows.
    ''' </summary>
    Public Function GetProjectSchedule2(ByRef SmSession As ISmSession, ByVal TaskObject As ISmObject, ByRef ScheduleObject As ISmObject) As Integer
        Dim Sql_Stmt As String
        Dim rc As DatabaseOperationResultEnum
        Dim ScheduleId As Integer
        Dim SmSimpleQuery As ISmSimpleQuery

        ' Any database type other than 4 or 2 throws here, before any SQL runs.
        If SmSession.Database.DatabaseType = 4 Then

            Sql_Stmt = "exec pms_tree_imp " & TaskObject.ObjectId & "," _
            & SmSession.UserMetaInfo.UserId & ","
            Sql_Stmt = Sql_Stmt & "'" & Replace(SmSession.SessionName, "'", "''") & "'"
        ElseIf SmSession.Database.DatabaseType = 2 Then
            Sql_Stmt = "call pms_tree_imp (" & TaskObject.ObjectId & "," _
            & SmSession.UserMetaInfo.UserId & ","
            Sql_Stmt = Sql_Stmt & "'" & Replace(SmSession.SessionName, "'", "''") & "')"
        Else
            Throw New Exception("SmartProject supports Oracle ans MS SQL Server only")
        End If

        rc = SmSession.DatabaseConnection.ExecSQL3(Sql_Stmt)
        ' Commits the procedure's inserts before the select below reads them.
        SmSession.DatabaseConnection.TransactionCommit()

        Dim SmClassSchedule As ISmClass
        SmClassSchedule = SmSession.MetaInfo.SmClassByName("Schedule")
        ScheduleId = SmClassSchedule.ClassId
        SmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
        SmSimpleQuery.RunQueryMode = RunQueryModeEnum.RQFromDatabase
        SmSimpleQuery.SelectMode = SelectModeEnum.SelectAll

        ' Both branches build the same select, and unsupported types were already rejected above.
        ' Sorting by level descending puts the top ancestor in row 0.
        If SmSession.Database.DatabaseType = 4 Then
            Sql_Stmt = "select ilevel as lvl, par_object_id from tn_pms_imp"
            Sql_Stmt = Sql_Stmt & " where SESSION_NAME = '" & Replace(SmSession.SessionName, "'", "''") & "' "
            Sql_Stmt = Sql_Stmt & " and user_id = " & SmSession.UserMetaInfo.UserId
            Sql_Stmt = Sql_Stmt & " order by lvl desc"
        ElseIf SmSession.Database.DatabaseType = 2 Then
            Sql_Stmt = "select ilevel as lvl, par_object_id from tn_pms_imp"
            Sql_Stmt = Sql_Stmt & " where SESSION_NAME = '" & Replace(SmSession.SessionName, "'", "''") & "' "
            Sql_Stmt = Sql_Stmt & " and user_id = " & SmSession.UserMetaInfo.UserId
            Sql_Stmt = Sql_Stmt & " order by lvl desc"

        End If

        SmSimpleQuery.SelectStatement = Sql_Stmt
        SmSimpleQuery.Run()
        ' With no rows, the function returns 1 and leaves ScheduleObject unchanged, but still
        ' clears this session's temporary rows.
        If SmSimpleQuery.QueryResult.RecordCount < 1 Then
            GetProjectSchedule2 = 1
            SmSimpleQuery.QueryResult.Clear()
            SmSimpleQuery = Nothing

            Remove_Temp_Record(SmSession)
            Exit Function
        End If

        ScheduleObject = SmSession.ObjectStore.RetrieveObject(ScheduleId, SmSimpleQuery.QueryResult.Value("PAR_OBJECT_ID", 0))
        GetProjectSchedule2 = 0
        SmSimpleQuery.QueryResult.Clear()
        SmSimpleQuery = Nothing
        ' Clearing on the success path too means the next call in the same session starts with no
        ' leftover tn_pms_imp rows.
        Remove_Temp_Record(SmSession)
    End Function

    ''' <summary>
    ''' Returns the schema prefix placed before user-defined function calls in the type-4 SQL. The
    ''' login name reported by SYSTEM_USER is used as is, except that "sa" and "SA" become "DBO", as
    ''' does an empty result. The caller's query object is overwritten and run, so the caller must
    ''' set its own statement afterwards.
    ''' </summary>
    Public Function GetDBOwner(ByRef SimpleQuery As ISmSimpleQuery) As String
        SimpleQuery.SelectStatement = "SELECT SYSTEM_USER AS OWNER FROM DUAL"
        SimpleQuery.Run()

        If SimpleQuery.QueryResult.RecordCount > 0 Then
            ' Only these two spellings are mapped, so a mixed-case "Sa" is returned unchanged.
            If SimpleQuery.QueryResult.ValueAsString("OWNER", 0) = "sa" Or SimpleQuery.QueryResult.ValueAsString("OWNER", 0) = "SA" Then
                GetDBOwner = "DBO"
            Else
                GetDBOwner = SimpleQuery.QueryResult.ValueAsString("OWNER", 0)
            End If
        Else
            GetDBOwner = "DBO"
        End If
    End Function

    ''' <summary>
    ''' Asks the database function get_duration for the duration of the range between the two dates
    ''' in the context of ObjectId. Dates are sent as yyyy-MM-dd, so any time of day is ignored.
    ''' Returns 0 when the query yields no row.
    ''' </summary>
    Public Function GetDuration(ByVal SmSession As ISmSession, ByVal ObjectId As Long, ByVal StartDate As Date, ByVal EndDate As Date) As Single
        Dim Sql_Stmt As String
        Dim SmSimpleQuery As ISmSimpleQuery
        SmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
        SmSimpleQuery.RunQueryMode = RunQueryModeEnum.RQFromDatabase

        If SmSession.Database.DatabaseType = 4 Then
            ' GetDBOwner runs on this same query object, so it must be called before
            ' SelectStatement is set for the real query below.
            Sql_Stmt = "SELECT " & GetDBOwner(SmSimpleQuery) & ".get_duration( " & ObjectId
            Sql_Stmt = Sql_Stmt & ", convert( datetime, '" & Format(StartDate, "yyyy-MM-dd") & "', 120 ) "
            Sql_Stmt = Sql_Stmt & ", convert( datetime, '" & Format(EndDate, "yyyy-MM-dd") & "', 120) ) AS DURATION from dual"
        ElseIf SmSession.Database.DatabaseType = 2 Then
            Sql_Stmt = "SELECT get_duration( " & ObjectId
            Sql_Stmt = Sql_Stmt & ", to_date('" & Format(StartDate, "yyyy-MM-dd") & "', 'YYYY-MM-DD') "
            Sql_Stmt = Sql_Stmt & ", to_date('" & Format(EndDate, "yyyy-MM-dd") & "', 'YYYY-MM-DD')) AS DURATION from dual"
        Else
            Throw New Exception("SmartProject supports Oracle ans MS SQL Server only")
        End If
        SmSimpleQuery.SelectStatement = Sql_Stmt

        SmSimpleQuery.Run()
        If SmSimpleQuery.QueryResult.RecordCount > 0 Then
            GetDuration = CSng(SmSimpleQuery.QueryResult.Value("DURATION", 0))
        Else
            GetDuration = 0
        End If
        SmSimpleQuery.QueryResult.Clear()
        SmSimpleQuery = Nothing
    End Function

    ''' <summary>
    ''' Asks the database function get_end_date for the date reached from StartDate after Duration,
    ''' in the context of ObjectId. The start is sent as yyyy-MM-dd, and the Duration value is
    ''' concatenated into the SQL as text.
    ''' </summary>
    Public Function GetEndDate(ByVal SmSession As ISmSession, ByVal ObjectId As Long, ByVal StartDate As Date, ByVal Duration As Single) As Date
        Dim Sql_Stmt As String
        Dim SmSimpleQuery As ISmSimpleQuery
        SmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
        SmSimpleQuery.RunQueryMode = RunQueryModeEnum.RQFromDatabase
        If SmSession.Database.DatabaseType = 4 Then
            Sql_Stmt = "SELECT " & GetDBOwner(SmSimpleQuery) & ".get_end_date( " & ObjectId
            Sql_Stmt = Sql_Stmt & ", convert( datetime, '" & Format(StartDate, "yyyy-MM-dd") & "', 120 )"
            Sql_Stmt = Sql_Stmt & ", " & Duration & ") enddate from dual"
        ElseIf SmSession.Database.DatabaseType = 2 Then
            Sql_Stmt = "SELECT get_end_date( " & ObjectId
            Sql_Stmt = Sql_Stmt & ", to_date('" & Format(StartDate, "yyyy-MM-dd") & "', 'YYYY-MM-DD')"
            Sql_Stmt = Sql_Stmt & ", " & Duration & ") enddate from dual"
        Else
            Throw New Exception("SmartProject supports Oracle ans MS SQL Server only")
        End If
        SmSimpleQuery.SelectStatement = Sql_Stmt

        SmSimpleQuery.Run()
        ' ValueAsDate yields an OLE Automation date number, which FromOADate turns into a Date.
        ' Only row 0 is read.
        GetEndDate = Date.FromOADate(SmSimpleQuery.QueryResult.ValueAsDate("ENDDATE", 0))
        SmSimpleQuery.QueryResult.Clear()
        SmSimpleQuery = Nothing
    End Function

    ''' <summary>
    ''' Returns the object_id of the first lookup row whose description contains the trimmed text
    ''' anywhere, because of the surrounding % wildcards. For example, "Open" also matches
    ''' "Reopened", and with several matches the database's row order decides the result.
    ''' </summary>
    Public Function GetLookupObjectIDFromDescription(ByVal SmSession As ISmSession, ByVal LUTableName As String, ByVal Desc As String) As Integer
        Dim SmSimpleQuery As ISmSimpleQuery

        SmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
        With SmSimpleQuery
            .SelectStatement = "SELECT object_id, value_order, description " _
                                    & " FROM   " & LUTableName & " WHERE  description like '%" _
                                    & Replace(Trim(Desc), "'", "''") & "%'"
            .RunQueryMode = RunQueryModeEnum.RQFromDatabase
            .SelectMode = SelectModeEnum.SelectAll
            .Run()
            GetLookupObjectIDFromDescription = CInt(.QueryResult.Value("object_id", 0))
            .QueryResult.Clear()
        End With

        SmSimpleQuery = Nothing
    End Function

    ''' <summary>
    ''' Returns True when the user belongs to an authorization group whose name equals PMPL exactly,
    ''' by joining user_group memberships to auth_groups names.
    ''' </summary>
    Public Function GetPMPLUser(ByVal SmSession As ISmSession, ByVal UserObjectId As Long, ByVal PMPL As String) As Boolean
        Dim Sql_Stmt As String
        Sql_Stmt = "select a.object_id, a.grp_object_id, b.group_name from user_group a, auth_groups b"
        Sql_Stmt = Sql_Stmt & " where a.grp_object_id = b.object_id"
        Sql_Stmt = Sql_Stmt & " and a.usr_object_id = " & UserObjectId
        ' Here + joins two strings, so it behaves the same as &.
        Sql_Stmt = Sql_Stmt + " and b.group_name = '" & Replace(PMPL, "'", "''") & "'"

        Dim SmSimpleQuery As ISmSimpleQuery
        SmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
        SmSimpleQuery.SelectStatement = Sql_Stmt
        SmSimpleQuery.RunQueryMode = RunQueryModeEnum.RQFromDatabase
        SmSimpleQuery.Run()


        If SmSimpleQuery.QueryResult.RecordCount > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Formats as yyyy-MM-dd, the same text form the SQL builders above use for dates.
    ''' </summary>
    Public Function D2S(ByVal dVal As Date) As String
        D2S = Format(dVal, "yyyy-MM-dd")
    End Function

    Public Function S2D(ByVal ss As String) As Date
        ' Blank or whitespace input is replaced by the unset date before CDate, so CDate never
        ' receives an empty string.
        If Trim(ss) = "" Then
            ss = "0001-01-01"
        End If
        ' Non-blank input goes to CDate unchanged, so text it cannot parse raises an exception.
        S2D = CDate(ss)
    End Function

    ''' <summary>
    ''' Rolls values up the tree from CurObject. Each ancestor's dates, term, weighted progress,
    ''' cost and budget are recomputed from its direct children, level by level and each committed.
    ''' When SCH_UPDATE is on, dates are copied into the schedule's phase columns, and when the top
    ''' ancestor is a Schedule, its values are pushed to linked dependent objects. Returns 0, or 1
    ''' when CurObject has no ancestors, in which case nothing is updated.
    ''' </summary>
    Public Function Propagation3(ByRef SmSession As ISmSession, ByVal CurObject As ISmObject, ByVal TaskClassId As Integer) As Integer
        ' The table of the class configured under PMS_CLASS holds the columns being aggregated.
        Dim PMSTableName As String = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_CLASS")).TableName
        Dim Sql_Stmt As String


        Dim rc As DatabaseOperationResultEnum
        Dim SmSimpleQuery As ISmSimpleQuery
        Dim SmSimpleQueryClone As ISmSimpleQuery

        SmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
        SmSimpleQuery.RunQueryMode = RunQueryModeEnum.RQFromDatabase
        SmSimpleQuery.SelectMode = SelectModeEnum.SelectAll

        ' A second query object used only by GetDBOwner, so the main query's result set stays
        ' intact while the loop reads it.
        SmSimpleQueryClone = SmSession.ObjectStore.NewSimpleQuery
        SmSimpleQueryClone.RunQueryMode = RunQueryModeEnum.RQFromDatabase
        SmSimpleQueryClone.SelectMode = SelectModeEnum.SelectAll

        Dim SmBehavior As ISmBehavior
        ' A clone, so these settings do not change the store's default behavior. Confirmations and
        ' authorization checks stay off for the linked-object updates below, and scripts are off
        ' until those updates switch them on.
        SmBehavior = SmSession.ObjectStore.DefaultBehavior.Clone
        SmBehavior.ConfirmOperations = ConfirmOperationEnum.ConfirmNo
        SmBehavior.CheckAuthorization = False
        SmBehavior.InvokeScripts = False

        If SmSession.Database.DatabaseType = 4 Then
            Sql_Stmt = "exec pms_tree_imp " & CurObject.ObjectId & "," _
            & SmSession.UserMetaInfo.UserId & ",'" & Replace(SmSession.SessionName, "'", "''") & "'"
        ElseIf SmSession.Database.DatabaseType = 2 Then
            Sql_Stmt = "call pms_tree_imp (" & CurObject.ObjectId & "," _
            & SmSession.UserMetaInfo.UserId & ",'" & Replace(SmSession.SessionName, "'", "''") & "')"
        Else
            Throw New Exception("SmartProject supports Oracle ans MS SQL Server only")
        End If

        rc = SmSession.DatabaseConnection.ExecSQL3(Sql_Stmt)
        ' Commits the procedure's rows before the joined select reads them.
        SmSession.DatabaseConnection.TransactionCommit()

        If SmSession.Database.DatabaseType = 4 Then

            Sql_Stmt = "select a.ilevel as lvl,b.class_id as class_id , "
            Sql_Stmt = Sql_Stmt & " a.par_object_id as par_object_id , b.cn_wbs_code as cn_wbs_code, "
            Sql_Stmt = Sql_Stmt & " b.cn_project_id as cn_project_id "
            Sql_Stmt = Sql_Stmt & " from tn_pms_imp a, " & PMSTableName & " b "
            Sql_Stmt = Sql_Stmt & " where SESSION_NAME = '" & Replace(SmSession.SessionName, "'", "''") & "'"
            Sql_Stmt = Sql_Stmt & " and user_id = " & SmSession.UserMetaInfo.UserId
            Sql_Stmt = Sql_Stmt & " and a.par_object_id = b.object_id "
            ' Ascending level puts the nearest ancestor first and the top ancestor last. The loop
            ' relies on this order, because each level must be recomputed before its own parent
            ' reads it.
            Sql_Stmt = Sql_Stmt & " order by lvl"


        ElseIf SmSession.Database.DatabaseType = 2 Then
            Sql_Stmt = "select a.ilevel as lvl,b.class_id as class_id , "
            Sql_Stmt = Sql_Stmt & " a.par_object_id as par_object_id , b.cn_wbs_code as cn_wbs_code, "
            Sql_Stmt = Sql_Stmt & " b.cn_project_id as cn_project_id "
            Sql_Stmt = Sql_Stmt & " from tn_pms_imp a, " & PMSTableName & " b "
            Sql_Stmt = Sql_Stmt & " where SESSION_NAME = '" & Replace(SmSession.SessionName, "'", "''") & "'"
            Sql_Stmt = Sql_Stmt & " and user_id = " & SmSession.UserMetaInfo.UserId
            Sql_Stmt = Sql_Stmt & " and a.par_object_id = b.object_id "
            Sql_Stmt = Sql_Stmt & " order by lvl"
        End If

        SmSimpleQuery.SelectStatement = Sql_Stmt

        SmSimpleQuery.Run()
        ' No ancestor rows means there is nothing to roll up, so the function returns at once.
        If SmSimpleQuery.QueryResult.RecordCount < 1 Then
            Propagation3 = 1
            Exit Function
        End If

        Dim ParentObject As ISmObject
        Dim i As Integer
        ' Stays CurObject when there is only one ancestor, so the phase copy below then reads the
        ' object's own dates.
        Dim LastObjectID As Long = CurObject.ObjectId

        For i = 0 To SmSimpleQuery.QueryResult.RecordCount - 1
            Dim DurationFunction As String
            If SmSession.Database.DatabaseType = 4 Then
                DurationFunction = GetDBOwner(SmSimpleQueryClone) & ".get_duration"
                Sql_Stmt = "Update " & PMSTableName & ""
                Sql_Stmt = Sql_Stmt & " set " & PMSTableName & ".cn_plan_start = x.cn_plan_start,"
                Sql_Stmt = Sql_Stmt & " " & PMSTableName & ".cn_plan_end = x.cn_plan_end,"
                Sql_Stmt = Sql_Stmt & " " & PMSTableName & ".cn_result_start = x.cn_result_start,"
                Sql_Stmt = Sql_Stmt & " " & PMSTableName & ".cn_result_end = x.cn_result_end,"
                Sql_Stmt = Sql_Stmt & " " & PMSTableName & ".cn_term = x.cn_term,"
                Sql_Stmt = Sql_Stmt & " " & PMSTableName & ".cn_progress = x.cn_progress,"
                Sql_Stmt = Sql_Stmt & " " & PMSTableName & ".cn_cost = x.cn_cost,"
                Sql_Stmt = Sql_Stmt & " " & PMSTableName & ".CN_BUDGET = x.CN_BUDGET"
                Sql_Stmt = Sql_Stmt & " from (select min(cn_plan_start) cn_plan_start,"
                Sql_Stmt = Sql_Stmt & " max(cn_plan_end) cn_plan_end,"
                Sql_Stmt = Sql_Stmt & " min(cn_result_start) cn_result_start,"
                Sql_Stmt = Sql_Stmt & " max(cn_result_end) cn_result_end,"
                ' The term comes from get_duration, applied to the largest project id among the
                ' children and to the span from the earliest child start to the latest child end.
                Sql_Stmt = Sql_Stmt & " " & DurationFunction & " ( max(b.cn_project_id)"
                Sql_Stmt = Sql_Stmt & " , min(cn_plan_start), max(cn_plan_end) ) CN_TERM,"
                ' Weighted progress: children with weight 60 at 50% and weight 40 at 100% give 30
                ' + 40 = 70.
                Sql_Stmt = Sql_Stmt & " round(Sum(cn_weight * cn_progress / 100), 0) As cn_progress,"
                Sql_Stmt = Sql_Stmt & " Sum(cn_cost) as cn_cost,"
                Sql_Stmt = Sql_Stmt & " Sum(CN_BUDGET) as CN_BUDGET"
                Sql_Stmt = Sql_Stmt & " from pms_tree a, " & PMSTableName & " b"
                Sql_Stmt = Sql_Stmt & " where a.son_object_id = b.object_id"
                Sql_Stmt = Sql_Stmt & " and par_object_id = " & SmSimpleQuery.QueryResult.Value("PAR_OBJECT_ID", i)
                ' The type-4 form updates from a derived table x, while the type-2 form below sets
                ' the column tuple from a correlated subquery. Both target only this ancestor's
                ' row.
                Sql_Stmt = Sql_Stmt & ") x" & " Where " + PMSTableName & ".object_id = " & SmSimpleQuery.QueryResult.Value("PAR_OBJECT_ID", i)

            ElseIf SmSession.Database.DatabaseType = 2 Then
                Sql_Stmt = "Update " & PMSTableName & ""
                Sql_Stmt = Sql_Stmt & " set (cn_plan_start, cn_plan_end, cn_result_start, cn_result_end, cn_term, cn_progress, cn_cost, CN_BUDGET) ="
                Sql_Stmt = Sql_Stmt & " (select min(cn_plan_start), max(cn_plan_end), min(cn_result_start), max(cn_result_end),"
                Sql_Stmt = Sql_Stmt & " get_duration ( max(b.cn_project_id) , min(cn_plan_start), max(cn_plan_end) ),"
                Sql_Stmt = Sql_Stmt & " round(Sum(cn_weight * cn_progress / 100), 0),"
                Sql_Stmt = Sql_Stmt & " Sum(cn_cost), Sum(CN_BUDGET)"
                Sql_Stmt = Sql_Stmt & " from pms_tree a, " & PMSTableName & " b"
                Sql_Stmt = Sql_Stmt & " where a.son_object_id = b.object_id"
                Sql_Stmt = Sql_Stmt & " and par_object_id = " & SmSimpleQuery.QueryResult.Value("PAR_OBJECT_ID", i) & ")"
                Sql_Stmt = Sql_Stmt & " where " & PMSTableName & ".object_id = " & SmSimpleQuery.QueryResult.Value("PAR_OBJECT_ID", i)
            End If

            rc = SmSession.DatabaseConnection.ExecSQL3(Sql_Stmt)
            ' Committing after each level lets the next level's aggregate read the values just
            ' written.
            SmSession.DatabaseConnection.TransactionCommit()
            ' A parent that cannot be retrieved throws the translated COMMON.MSG1 message, and the
            ' levels already processed stay committed.
            ParentObject = SmSession.ObjectStore.RetrieveObject(CInt(SmSimpleQuery.QueryResult.Value("CLASS_ID", i)), CLng(SmSimpleQuery.QueryResult.Value("PAR_OBJECT_ID", i)))
            If ParentObject Is Nothing Then
                Throw New Exception(MyNlsUtility.GetTranslatedMessage(NLSLoc, "COMMON.MSG1", "Can't retrieve object."))
            End If

            ' Row RecordCount - 2 is the ancestor just below the top. With three rows, that is i =
            ' 1, and its id becomes the source for the phase dates.
            If i = SmSimpleQuery.QueryResult.RecordCount - 2 Then
                LastObjectID = ParentObject.ObjectId
            End If

        Next i

        Dim SchUpdValue As String
        SchUpdValue = GetRealName(SmSession, "SCH_UPDATE")
        If Not SchUpdValue Is Nothing Then
            ' Only these three spellings of the configured value turn the phase update on.
            If SchUpdValue = "True" Or SchUpdValue = "TRUE" Or SchUpdValue = "true" Then

                Dim PhaseCode As String
                ' The WBS code of that same second-to-last row (of the object itself when it lies
                ' right under the top ancestor) selects the phase. Codes 1 to 6
                ' become the column-name fragment in cn_plan_xx_s, cn_plan_xx_e, cn_actual_xx_s
                ' and cn_actual_xx_e.
                Select Case CInt(If(SmSimpleQuery.QueryResult.RecordCount < 2, CurObject.Data.Value("CN_WBS_CODE"), SmSimpleQuery.QueryResult.Value("CN_WBS_CODE", SmSimpleQuery.QueryResult.RecordCount - 2)))
                    Case 1 : PhaseCode = "pl"
                    Case 2 : PhaseCode = "cd"
                    Case 3 : PhaseCode = "pd"
                    Case 4 : PhaseCode = "pa"
                    Case 5 : PhaseCode = "pe"
                    Case 6 : PhaseCode = "pp"
                    ' Any other code skips only the phase update.
                    Case Else : GoTo EndPhase
                End Select
                If SmSession.Database.DatabaseType = 4 Then
                    Sql_Stmt = "update tn_schedule set"
                    Sql_Stmt = Sql_Stmt & " cn_plan_" + PhaseCode + "_s = x.cn_plan_start,"
                    Sql_Stmt = Sql_Stmt & " cn_plan_" + PhaseCode + "_e = x.cn_plan_end,"
                    Sql_Stmt = Sql_Stmt & " cn_actual_" + PhaseCode + "_s = x.cn_result_start,"
                    Sql_Stmt = Sql_Stmt & " cn_actual_" + PhaseCode + "_e = x.cn_result_end"
                    Sql_Stmt = Sql_Stmt & " from ( select cn_plan_start, cn_plan_end, cn_result_start, cn_result_end"
                    ' Copies the plan and result dates of LastObjectID into the tn_schedule row of
                    ' the top ancestor, the last row by level.
                    Sql_Stmt = Sql_Stmt & " from " & PMSTableName & " where object_id = " & LastObjectID & ") x"
                    Sql_Stmt = Sql_Stmt & " where object_id = " & SmSimpleQuery.QueryResult.Value("PAR_OBJECT_ID", SmSimpleQuery.QueryResult.RecordCount - 1)

                ElseIf SmSession.Database.DatabaseType = 2 Then
                    Sql_Stmt = "update tn_schedule set"
                    Sql_Stmt = Sql_Stmt & " (cn_plan_" + PhaseCode + "_s,"
                    Sql_Stmt = Sql_Stmt & " cn_plan_" + PhaseCode + "_e,"
                    Sql_Stmt = Sql_Stmt & " cn_actual_" + PhaseCode + "_s,"
                    Sql_Stmt = Sql_Stmt & " cn_actual_" + PhaseCode + "_e)"
                    Sql_Stmt = Sql_Stmt & " = ( select cn_plan_start, cn_plan_end, cn_result_start, cn_result_end"
                    Sql_Stmt = Sql_Stmt & " from " & PMSTableName & " where object_id = " & LastObjectID & ")"
                    Sql_Stmt = Sql_Stmt & " where object_id = " & SmSimpleQuery.QueryResult.Value("PAR_OBJECT_ID", SmSimpleQuery.QueryResult.RecordCount - 1)
                End If

                rc = SmSession.DatabaseConnection.ExecSQL3(Sql_Stmt)
                SmSession.DatabaseConnection.TransactionCommit()
            End If
        End If
' Also reached when the phase update is off, so the steps below run either way.
EndPhase:

        ' Retrieves the top ancestor again after the updates, so its data carry the values just
        ' aggregated.
        ParentObject = SmSession.ObjectStore.RetrieveObject(SmSimpleQuery.QueryResult.Value("CLASS_ID", SmSimpleQuery.QueryResult.RecordCount - 1), CLng(SmSimpleQuery.QueryResult.Value("PAR_OBJECT_ID", SmSimpleQuery.QueryResult.RecordCount - 1)))
        If ParentObject Is Nothing Then
            Throw New Exception(MyNlsUtility.GetTranslatedMessage(NLSLoc, "COMMON.MSG1", "Can't retrieve object."))
        End If

        SmSimpleQuery.QueryResult.Clear()
        SmSimpleQuery = Nothing
        ' Dependent objects are updated only when the top ancestor is of class Schedule.
        If (ParentObject.ClassId = SmSession.MetaInfo.SmClassByName("Schedule").ClassId) Then
            Dim DepOfClass As ISmClass
            DepOfClass = SmSession.MetaInfo.SmClassByName("PMS Dependent Of")

            If Not DepOfClass Is Nothing Then
                Dim PMSDepOfTableName As String = DepOfClass.TableName
                Dim SmSimpleQueryDepOf As ISmSimpleQuery
                SmSimpleQueryDepOf = SmSession.ObjectStore.NewSimpleQuery
                SmSimpleQueryDepOf.RunQueryMode = RunQueryModeEnum.RQFromDatabase

                Sql_Stmt = "SELECT CLASS_ID1, OBJECT_ID1, CN_WEIGHT FROM " & PMSDepOfTableName
                Sql_Stmt = Sql_Stmt & " WHERE CLASS_ID = " & SmSession.MetaInfo.SmClassByName("PMS Dependent Of").ClassId
                ' Selects links that have the schedule as object 2. The object-1 side of each link
                ' receives the values.
                Sql_Stmt = Sql_Stmt & " AND ((OBJECT_ID2 = " & ParentObject.ObjectId & " AND CLASS_ID2 = " & ParentObject.ClassId & "))"
                SmSimpleQueryDepOf.QueryResult.Clear()
                SmSimpleQueryDepOf.SelectStatement = Sql_Stmt
                SmSimpleQueryDepOf.Run()

                Dim k As Integer
                Dim LinkedObject As ISmObject

                For k = 0 To SmSimpleQueryDepOf.QueryResult.RecordCount - 1

                    LinkedObject = SmSession.ObjectStore.RetrieveObject(SmSimpleQueryDepOf.QueryResult.ValueAsInteger("CLASS_ID1", k), SmSimpleQueryDepOf.QueryResult.ValueAsInteger("OBJECT_ID1", k))
                    If LinkedObject Is Nothing Then
                        Throw New Exception(MyNlsUtility.GetTranslatedMessage(NLSLoc, "COMMON.MSG1", "Can't retrieve object."))
                    End If

                    ' The cost is split evenly over the links: 900 across three links gives 300
                    ' each. The other fields are copied unchanged.
                    LinkedObject.Data.Value("CN_COST") = ParentObject.Data.Value("CN_COST") / SmSimpleQueryDepOf.QueryResult.RecordCount
                    LinkedObject.Data.Value("CN_PROGRESS") = ParentObject.Data.Value("CN_PROGRESS")
                    LinkedObject.Data.Value("CN_RESULT_START") = ParentObject.Data.Value("CN_RESULT_START")
                    LinkedObject.Data.Value("CN_RESULT_END") = ParentObject.Data.Value("CN_RESULT_END")
                    LinkedObject.Data.Value("CN_TERM") = ParentObject.Data.Value("CN_TERM")
                    ' Scripts run for these updates, while confirmations and authorization checks
                    ' stay off.
                    SmBehavior.InvokeScripts = True

                    LinkedObject.UpdateEx(SmBehavior)
                Next
            Else
                ' Thrown after the level aggregates have already been committed.
                Throw New Exception("Your system has not 'PMS Dependent Of' Link. Ask to system adninistrator.")
            End If
        End If

        Propagation3 = 0
        SmSimpleQuery = Nothing

        Sql_Stmt = ""
        ' The temporary rows are removed only on this completed path.
        Remove_Temp_Record(SmSession)
EndFunction:
    End Function

    ''' <summary>
    ''' Compares object ids: the object counts as the latest only when retrieving its latest
    ''' revision yields the same id. If no latest revision is found, the translated COMMON.MSG1
    ''' message is thrown.
    ''' </summary>
    Public Function IsLastRevision(ByRef smSession As ISmSession, ByVal rPMSObject As ISmObject,
          ByVal rFunctionName As String) As Integer
        ' Will check if rPMSObject is latest revision of object
        ' returns :
        '   0   - $true.
        '   1   - $false.
        Dim RevisionObject As ISmObject
        RevisionObject = rPMSObject.RetrieveLastRevisionObject(RevisionFilterEnum.OnlyLatestRevision)
        If RevisionObject Is Nothing Then
            Throw New Exception(MyNlsUtility.GetTranslatedMessage(NLSLoc, "COMMON.MSG1", "Can't retrieve object."))
        End If

        If RevisionObject.ObjectId <> rPMSObject.ObjectId Then
            IsLastRevision = 1
        Else
            IsLastRevision = 0
        End If
    End Function

    ''' <summary>
    ''' Gives the child the next WBS code under the parent. The highest code among the parent's
    ''' current children is found through pms_tree, and the value is set on the child's data only,
    ''' without saving it. A parent with a negative code is treated as a root, so the child gets the
    ''' bare two-digit suffix.
    ''' </summary>
    Public Function SetWbsCode(ByRef SmSession As ISmSession, ByVal pParentObject As ISmObject,
                    ByVal pChildObject As ISmObject) As Integer

        Dim PMSTableName As String = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_CLASS")).TableName
        Dim Sql_Stmt As String
        Dim WbsCode As String

        Dim SmSimpleQuery As ISmSimpleQuery
        SmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
        SmSimpleQuery.RunQueryMode = RunQueryModeEnum.RQFromDatabase

        Sql_Stmt = "select "
        Sql_Stmt = Sql_Stmt & " c.son_wbs_code  as cn_wbs_code from"
        ' The aggregates collapse all children into one row holding the highest code. The join to
        ' d keeps that row only when the parent exists in the PMS table.
        Sql_Stmt = Sql_Stmt & " ( select max(a.par_object_id) as par_object_id, max(b.cn_wbs_code)"
        Sql_Stmt = Sql_Stmt & " as son_wbs_code"
        Sql_Stmt = Sql_Stmt & " from pms_tree a, " & PMSTableName & " b"
        Sql_Stmt = Sql_Stmt & " Where par_object_id = " & pParentObject.ObjectId
        Sql_Stmt = Sql_Stmt & " and a.son_object_id = b.object_id ) c, " + PMSTableName & " d"
        Sql_Stmt = Sql_Stmt & " where c.par_object_id = d.object_id"

        SmSimpleQuery.SelectStatement = Sql_Stmt
        SmSimpleQuery.Run()
        ' A negative highest sibling code counts as no sibling yet and gives "01". Otherwise the
        ' next code is the highest sibling's own part (what follows a non-negative parent code) plus
        ' one, padded to at least two digits: a highest of 7 gives "08", and 99 gives "100".
        If SmSimpleQuery.QueryResult.ValueAsInteger("CN_WBS_CODE", 0) < 0 Then
            WbsCode = "01"
        Else
            WbsCode = SmSimpleQuery.QueryResult.ValueAsString("CN_WBS_CODE", 0)
            ' For example, a parent "0102" whose highest child is "010207" gives Mid from position
            ' 5, which is "07". That becomes "08", and the child's code becomes "010208".
            If pParentObject.Data.ValueAsInteger("CN_WBS_CODE") >= 0 Then WbsCode = Mid(WbsCode, Len(pParentObject.Data.ValueAsString("CN_WBS_CODE")) + 1)
            WbsCode = Format(CInt(WbsCode) + 1, "00")
        End If

        If (pParentObject.Data.ValueAsInteger("CN_WBS_CODE") < 0) Then
            pChildObject.Data.Value("CN_WBS_CODE") = WbsCode
        Else
            ' The suffix is appended after the parent's own code.
            pChildObject.Data.Value("CN_WBS_CODE") = pParentObject.Data.Value("CN_WBS_CODE") + WbsCode
        End If

        SetWbsCode = 0

        SmSimpleQuery.QueryResult.Clear()
        SmSimpleQuery = Nothing
    End Function

    Public Function GetRealName(ByVal SmSession As ISmSession, ByVal Key As String) As String
        ' Reads Key from the SmartProject configuration for this session's USID. Callers resolve
        ' class names such as PMS_CLASS and PMS_PRJ_REL and the SCH_UPDATE flag through it, and
        ' Propagation3 checks the result for Nothing.
        GetRealName = SmarTeam.Std.Foundation.Configuration.GetInstance(SmSession.USID)("Ds.Bpc.SmartProject.config", Key)
    End Function

    Public Function GetAPQPRealName(ByVal SmSession As ISmSession, ByVal Key As String) As String
        ' Same lookup as GetRealName, but against the APQP configuration.
        GetAPQPRealName = SmarTeam.Std.Foundation.Configuration.GetInstance(SmSession.USID)("Ds.Dsk.APQP.config", Key)
    End Function

End Module
