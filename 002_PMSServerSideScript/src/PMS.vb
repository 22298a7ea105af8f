' Server-side hooks for SmarTeam PMS schedule objects. They fill in cost and duration fields
' before adds and updates, enforce date, revision and state rules, copy task-user assignments onto
' a task after a lifecycle operation, and delete a whole schedule subtree. Hooks share state
' through SmSession.GlobalData. Before_Add_PMS sets LAST_OPER_NAME and After_Add_PMS sets
' LAST_OPER_CLASSID and LAST_OPER_OBJECTID, while Before_Add_PMSTree reads LAST_OPER_NAME to skip
' its checks during schedule adds. Before_Delete_PMSTree saves the link's parent as M1PAR_CLASS_ID
' and M1PAR_OBJECT_ID so After_Delete_PMSTree can find it later. Instead_Delete_PMS hands
' schedules with children to RemoveSchedule and then clears the pms_expand rows RemoveSchedule
' walked, and After_Update_Task, After_Add_PMSTree and After_Delete_PMSTree each end by calling
' Propagation3 and then Remove_Temp_Record.
Imports PMSServerSideScript.MantainableContent
Imports PMSServerSideScript.General
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmServerHookInt
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.Interop.SmarTeam.SmartServerHook
Imports SmarTeam.Std.Foundation
''' <summary>
''' Hooks here read the object's data from the first record of FirstPar. Before_Add_PMS,
''' Before_Lifecycle_PMS and, for Task objects only, Before_Update_PMS copy FirstPar into ThirdPar
''' after editing or checking it. SQL that differs by database is built only for DatabaseType 4 (MS
''' SQL) and 2 (Oracle), and any other type throws.
''' </summary>
Module PMS

    ''' <summary>
    ''' Runs before a PMS object is added. It tags the operation in GlobalData and, when the
    ''' incoming record carries CN_ADDITIONAL_COST, derives CN_COST from it so the total is stored
    ''' with the new object.
    ''' </summary>
    Public Function Before_Add_PMS _
      (ByVal SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession, _
        ByVal ClassId As Integer, _
        ByVal Operation As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmOperation, _
        ByVal Stage As SmarTeam.Std.Interop.SmarTeam.SmartServerHook.HookStageEnum, _
        ByVal Str As String, _
        ByVal FirstPar As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList, _
        ByVal SecondPar As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList, _
        ByVal ThirdPar As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList) _
      As SmarTeam.Std.Interop.SmarTeam.SmartServerHook.ErrorCodeEnum

        Dim ScheduleClassId As Integer
        ScheduleClassId = SmSession.MetaInfo.SmClassByName("Schedule").ClassId

        ' A Schedule object starts a new schedule, so it is tagged ADD_SCHEDULE_ROOT and its
        ' parent ids in GlobalData are blanked. Any other PMS class is tagged ADD_SCHEDULE, which
        ' Before_Add_PMSTree takes as a reason to skip its parent checks. That branch leaves
        ' LAST_OPER_PAR_CLASSID and LAST_OPER_PAR_OBJECTID as they were.
        If (FirstPar.GetRecord(0).Value("CLASS_ID") = ScheduleClassId) Then
            SmSession.GlobalData.Value("LAST_OPER_NAME") = "ADD_SCHEDULE_ROOT"
            SmSession.GlobalData.Value("LAST_OPER_PAR_CLASSID") = ""
            SmSession.GlobalData.Value("LAST_OPER_PAR_OBJECTID") = ""
        Else
            SmSession.GlobalData.Value("LAST_OPER_NAME") = "ADD_SCHEDULE"
        End If
        ' CN_COST is derived only when the record has CN_ADDITIONAL_COST. If the record also has
        ' CN_LABOR_COST, the two are summed, so labor 300 and additional 50 give CN_COST 350.
        ' Without labor cost, CN_COST equals the additional cost alone.
        If (FirstPar.GetRecord(0).Headers.HeaderExists("CN_ADDITIONAL_COST") = True) Then
            If (FirstPar.GetRecord(0).Headers.HeaderExists("CN_COST") = False) Then
                ' Throughout this module, each write to a CN_ field the record may lack is
                ' preceded by a HeaderExists check and AddHeader, so the column exists before its
                ' value is set.
                FirstPar.AddHeader("CN_COST", 8, 4)
            End If
            If (FirstPar.GetRecord(0).Headers.HeaderExists("CN_LABOR_COST") = False) Then
                FirstPar.GetRecord(0).Value("CN_COST") = FirstPar.GetRecord(0).Value("CN_ADDITIONAL_COST")
            Else
                FirstPar.GetRecord(0).Value("CN_COST") = FirstPar.GetRecord(0).Value("CN_LABOR_COST") + FirstPar.GetRecord(0).Value("CN_ADDITIONAL_COST")
            End If
        End If

        ' ThirdPar receives the edited record, including the CN_COST header and value added above.
        ThirdPar.Copy(FirstPar)

        Before_Add_PMS = ReturnValueEnum.SM_SUCCESS
        Exit Function

    End Function

    ''' <summary>
    ''' After the add, stores the new object's class and object ids in GlobalData beside the
    ''' LAST_OPER_NAME tag set by Before_Add_PMS. Later hooks in the same session can then tell
    ''' which object the last add produced.
    ''' </summary>
    Public Function After_Add_PMS _
                (ByVal Session As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession, _
                ByVal ClassId As Integer, _
                ByVal Operation As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmOperation, _
                ByVal Stage As SmarTeam.Std.Interop.SmarTeam.SmartServerHook.HookStageEnum, _
                ByVal Str As String, _
                ByVal FirstPar As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList, _
                ByVal SecondPar As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList, _
                ByVal ThirdPar As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList) _
      As SmarTeam.Std.Interop.SmarTeam.SmartServerHook.ErrorCodeEnum



        Session.GlobalData.Value("LAST_OPER_CLASSID") = FirstPar.Value("CLASS_ID", 0)
        Session.GlobalData.Value("LAST_OPER_OBJECTID") = FirstPar.Value("OBJECT_ID", 0)

        Return ReturnValueEnum.SM_SUCCESS
    End Function


    ''' <summary>
    ''' Before an update, clamps progress and checks both date ranges. For Task objects only, it
    ''' also recomputes CN_TERM, CN_LABOR_COST and CN_COST. Fields missing from the incoming record
    ''' are taken from the stored object, so a partial update is still checked and costed against
    ''' the object's full data.
    ''' </summary>
    Public Function Before_Update_PMS _
      (ByVal SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession, _
        ByVal ClassId As Integer, _
        ByVal Operation As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmOperation, _
        ByVal Stage As SmarTeam.Std.Interop.SmarTeam.SmartServerHook.HookStageEnum, _
        ByVal Str As String, _
        ByVal FirstPar As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList, _
        ByVal SecondPar As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList, _
        ByVal ThirdPar As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList) _
      As SmarTeam.Std.Interop.SmarTeam.SmartServerHook.ErrorCodeEnum
        Dim objTask As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
        ' The stored object is fetched first because the incoming record may hold only the changed
        ' columns; it supplies the fallback for every date and cost field below.
        objTask = SmSession.ObjectStore.RetrieveObject(FirstPar.GetRecord(0).Value("CLASS_ID"), FirstPar.GetRecord(0).Value("OBJECT_ID"))

        If (FirstPar.GetRecord(0).Headers.HeaderExists("CN_PROGRESS") = True) Then
            ' A negative progress such as -5 is written back as 0; there is no upper clamp.
            If (FirstPar.GetRecord(0).Value("CN_PROGRESS") < 0) Then
                FirstPar.GetRecord(0).Value("CN_PROGRESS") = 0
            End If
        End If

        Dim tmpPlanStart, tmpPlanEnd, tmpResultStart, tmpResultEnd As Object
        ' Each date comes from the incoming record when present and from the stored task
        ' otherwise. An update that changes only CN_PLAN_END is therefore still compared against
        ' the saved CN_PLAN_START.
        If (FirstPar.GetRecord(0).Headers.HeaderExists("CN_PLAN_START") = True) Then
            tmpPlanStart = FirstPar.GetRecord(0).Value("CN_PLAN_START")
        Else
            tmpPlanStart = objTask.Value("CN_PLAN_START")
        End If

        If (FirstPar.GetRecord(0).Headers.HeaderExists("CN_PLAN_END") = True) Then
            tmpPlanEnd = FirstPar.GetRecord(0).Value("CN_PLAN_END")
        Else
            tmpPlanEnd = objTask.Value("CN_PLAN_END")
        End If

        If (FirstPar.GetRecord(0).Headers.HeaderExists("CN_RESULT_START") = True) Then
            tmpResultStart = FirstPar.GetRecord(0).Value("CN_RESULT_START")
        Else
            tmpResultStart = objTask.Value("CN_RESULT_START")
        End If

        If (FirstPar.GetRecord(0).Headers.HeaderExists("CN_RESULT_END") = True) Then
            tmpResultEnd = FirstPar.GetRecord(0).Value("CN_RESULT_END")
        Else
            tmpResultEnd = objTask.Value("CN_RESULT_END")
        End If

        ' Plan and result ranges are checked separately. A start after its end aborts the update
        ' with the translated message; an unset result end (DateTime.MinValue) is not checked.
        If (tmpPlanStart > tmpPlanEnd) Then
            Throw New Exception(MyNlsUtility.GetTranslatedMessage(NLSLoc, "LBLLICENSE", "End date can't be earlier than start date") & " : ")
        End If

        If (tmpResultStart > tmpResultEnd AndAlso tmpResultEnd > DateTime.MinValue) Then
            Throw New Exception(MyNlsUtility.GetTranslatedMessage(NLSLoc, "LBLLICENSE", "End date can't be earlier than start date") & " : ")
        End If

        '' Changes To Duration
        ''##########################################################################################
        If (FirstPar.Value("CLASS_ID", 0) = SmSession.MetaInfo.SmClassByName("Task").ClassId) Then
            If (FirstPar.GetRecord(0).Headers.HeaderExists("CN_TERM") = False) Then
                FirstPar.AddHeader("CN_TERM", 8, 4)
            End If
            ' CN_TERM is computed by GetDuration from the plan dates, not the result dates, after
            ' the header is added if the update did not include it.
            FirstPar.GetRecord(0).Value("CN_TERM") = GetDuration(SmSession, FirstPar.GetRecord(0).Value("OBJECT_ID"), tmpPlanStart, tmpPlanEnd)

            Dim query As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery
            Dim sqlstr As String
            query = SmSession.ObjectStore.NewSimpleQuery()
            query.RunQueryMode = RunQueryModeEnum.RQFromDatabase
            ' The two queries differ only in the operator that prefixes the login with L: + for MS
            ' SQL (type 4) and || for Oracle (type 2). The join returns every user assigned to
            ' this task in pms_taskuser, together with that user's daily rate and the assignment's
            ' prate.
            If (SmSession.Database.DatabaseType = 4) Then
                sqlstr = "select a.cn_reluser_id, 'L' + b.login login ,b.cn_korean_name, b.first_name, b.last_name, b.user_title, b.user_division, b.cn_daily_rate, a.cn_prate, a.cn_delegate"
                sqlstr = sqlstr & " from pms_taskuser a, users b"
                sqlstr = sqlstr & " where cn_task_id = " & objTask.ObjectId
                sqlstr = sqlstr & " and a.cn_reluser_id = b.object_id"
            ElseIf (SmSession.Database.DatabaseType = 2) Then
                sqlstr = "select a.cn_reluser_id, 'L' || b.login login ,b.cn_korean_name, b.first_name, b.last_name, b.user_title, b.user_division, b.cn_daily_rate, a.cn_prate, a.cn_delegate"
                sqlstr = sqlstr & " from pms_taskuser a, users b"
                sqlstr = sqlstr & " where cn_task_id = " & objTask.ObjectId
                sqlstr = sqlstr & " and a.cn_reluser_id = b.object_id"
            Else
                Throw New Exception("SmartProject supports Oracle ans MS SQL Server only")
            End If

            query.SelectStatement = sqlstr
            query.Run()
            ' With no assigned users, CN_LABOR_COST is left as it came in. The cost step below
            ' then falls back to the stored labor cost if the header is absent.
            If (query.QueryResult.RecordCount > 0) Then
                If (FirstPar.GetRecord(0).Headers.HeaderExists("CN_LABOR_COST") = False) Then
                    FirstPar.AddHeader("CN_LABOR_COST", 8, 4)
                End If

                ' Labor cost is rebuilt from zero, so it reflects the current assignments rather
                ' than adding to an earlier total.
                FirstPar.GetRecord(0).Value("CN_LABOR_COST") = 0
                Dim duration As Integer
                Dim RowIndex As Integer
                For RowIndex = 0 To query.QueryResult.RecordCount - 1
                    ' Each assigned user adds duration × CN_PROGRESS × CN_PRATE × CN_DAILY_RATE /
                    ' 10000, with duration taken from the result dates and progress read from the
                    ' stored objTask rather than the clamped incoming value. For example, duration
                    ' 5, progress 50, prate 100 and daily rate 200 add 5×50×100×200/10000 = 500.
                    ' If neither result date is later than DateTime.MinValue, no row adds anything
                    ' and labor cost stays 0.
                    If (tmpResultStart > DateTime.MinValue Or tmpResultEnd > DateTime.MinValue) Then
                        duration = GetDuration(SmSession, FirstPar.GetRecord(0).Value("OBJECT_ID"), tmpResultStart, tmpResultEnd)
                        FirstPar.GetRecord(0).Value("CN_LABOR_COST") += duration * objTask.Value("CN_PROGRESS") * query.QueryResult.ValueAsString("CN_PRATE", RowIndex) * query.QueryResult.ValueAsString("CN_DAILY_RATE", RowIndex) / 10000
                    End If
                Next
            End If
            ' The result set is cleared before the cost step, which does not use it.
            query.QueryResult.Clear()
            query = Nothing

            ''cost headers default
            ''##########################################################
            sqlstr = ""
            If (FirstPar.GetRecord(0).Headers.HeaderExists("CN_COST") = False) Then
                FirstPar.AddHeader("CN_COST", 8, 4)
            End If

            ' CN_COST is always labor plus additional cost, with each part taken from the incoming
            ' record when its header exists and from the stored task otherwise. An update carrying
            ' CN_ADDITIONAL_COST 80 and a recomputed labor cost of 500 gives 580. An update with
            ' neither header sums the two stored values.
            If ((FirstPar.GetRecord(0).Headers.HeaderExists("CN_ADDITIONAL_COST")) = False) Then
                If (FirstPar.GetRecord(0).Headers.HeaderExists("CN_LABOR_COST") = False) Then
                    FirstPar.GetRecord(0).Value("CN_COST") = objTask.Value("CN_LABOR_COST") + objTask.Value("CN_ADDITIONAL_COST")
                Else
                    FirstPar.GetRecord(0).Value("CN_COST") = FirstPar.GetRecord(0).Value("CN_LABOR_COST") + objTask.Value("CN_ADDITIONAL_COST")
                End If
            Else
                If (FirstPar.GetRecord(0).Headers.HeaderExists("CN_LABOR_COST") = False) Then
                    FirstPar.GetRecord(0).Value("CN_COST") = objTask.Value("CN_LABOR_COST") + FirstPar.GetRecord(0).Value("CN_ADDITIONAL_COST")
                Else
                    FirstPar.GetRecord(0).Value("CN_COST") = FirstPar.GetRecord(0).Value("CN_LABOR_COST") + FirstPar.GetRecord(0).Value("CN_ADDITIONAL_COST")
                End If
            End If

            ' Only this Task branch passes the edited record, with its new CN_TERM, CN_LABOR_COST
            ' and CN_COST values, on through ThirdPar.
            ThirdPar.Copy(FirstPar)
        End If
    End Function

    ''' <summary>
    ''' After a task update, runs Propagation3 from the updated task and returns its result as the
    ''' hook's error code, then calls Remove_Temp_Record for the session.
    ''' </summary>
    Public Function After_Update_Task _
        (ByVal SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession, _
                ByVal ClassId As Integer, _
                ByVal Operation As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmOperation, _
                ByVal Stage As SmarTeam.Std.Interop.SmarTeam.SmartServerHook.HookStageEnum, _
                ByVal Str As String, _
                ByVal FirstPar As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList, _
                ByVal SecondPar As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList, _
                ByVal ThirdPar As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList) _
      As SmarTeam.Std.Interop.SmarTeam.SmartServerHook.ErrorCodeEnum

        Dim taskObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
        taskObject = SmSession.ObjectStore.RetrieveObject(FirstPar.Value("CLASS_ID", 0), FirstPar.Value("OBJECT_ID", 0))

        After_Update_Task = Propagation3(SmSession, taskObject, taskObject.ClassId)

        Remove_Temp_Record(SmSession)

    End Function

    ''' <summary>
    ''' Deletes every object listed under RootObject, then RootObject itself, using the rows the
    ''' get_expand_pms procedure writes to pms_expand for this user and session. The pms_expand rows
    ''' are left in place for the caller; Instead_Delete_PMS removes them after this returns. The
    ''' return value is always 0.
    ''' </summary>
    Public Function RemoveSchedule(ByRef SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByRef RootObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject) As Integer

        Dim Beh As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmBehavior

        ' The default behavior is cloned so these settings apply only to the deletes here: no
        ' confirmation prompts, no authorization check and no scripts invoked.
        Beh = SmSession.ObjectStore.DefaultBehavior.Clone
        Beh.ConfirmOperations = ConfirmOperationEnum.ConfirmNo
        Beh.CheckLinksOnDelete = 2
        Beh.CheckAuthorization = False
        Beh.InvokeScripts = False

        Dim taskclassid As Integer
        taskclassid = SmSession.MetaInfo.SmClassByName("Task").ClassId

        Dim query As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery
        query = SmSession.ObjectStore.NewSimpleQuery()
        query.RunQueryMode = RunQueryModeEnum.RQFromDatabase

        Dim sqlstr As String

        ' The session name is embedded as a quoted literal with each single quote doubled, so a
        ' name like ab'c becomes 'ab''c'. The same quoting is used for every session_name
        ' comparison in this module.
        If (SmSession.Database.DatabaseType = 4) Then '' MS Sql
            sqlstr = "exec get_expand_pms " & RootObject.ObjectId & ","
            sqlstr = sqlstr & SmSession.UserMetaInfo.UserId & ","
            sqlstr = sqlstr & "'" & Replace(SmSession.SessionName, "'", "''") & "'"
        ElseIf (SmSession.Database.DatabaseType = 2) Then '' Oracle
            sqlstr = "call get_expand_pms (" & RootObject.ObjectId & ","
            sqlstr = sqlstr & SmSession.UserMetaInfo.UserId & ","
            sqlstr = sqlstr & "'" & Replace(SmSession.SessionName, "'", "''") & "')"
        Else
            Throw New Exception("SmartProject supports Oracle ans MS SQL Server only")
        End If

        Dim result As Integer
        result = SmSession.DatabaseConnection.ExecSQL3(sqlstr)

        ' The commit comes before the select on pms_expand, so the rows written by the procedure
        ' are in place when they are read.
        SmSession.DatabaseConnection.TransactionCommit()

        If (SmSession.Database.DatabaseType = 4) Then '' MS Sql
            sqlstr = "select son_object_id, son_class_id from pms_expand"
            sqlstr = sqlstr & " where current_id = " & SmSession.UserMetaInfo.UserId
            sqlstr = sqlstr & " and session_name = '" & Replace(SmSession.SessionName, "'", "''") & "'"
            ' Rows come back in descending ilevel order, and the sons are deleted in that order
            ' before RootObject is touched.
            sqlstr = sqlstr & " order by ilevel desc"
        ElseIf (SmSession.Database.DatabaseType = 2) Then '' Oracle
            sqlstr = "select son_object_id, son_class_id from pms_expand"
            sqlstr = sqlstr & " where current_id = " & SmSession.UserMetaInfo.UserId
            sqlstr = sqlstr & " and session_name = '" & Replace(SmSession.SessionName, "'", "''") & "'"
            sqlstr = sqlstr & " order by ilevel desc"
        End If
        Dim RowIndex, RecordCount, ClassId As Integer
        Dim lngObjId As Long
        Dim oSon As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject

        query.SelectStatement = sqlstr
        query.Run()

        RecordCount = query.QueryResult.RecordCount
        If RecordCount > 0 Then
            For RowIndex = 0 To RecordCount - 1
                ClassId = query.QueryResult.Value("SON_CLASS_ID", RowIndex)
                lngObjId = query.QueryResult.Value("SON_OBJECT_ID", RowIndex)

                oSon = SmSession.ObjectStore.RetrieveObject(ClassId, lngObjId)
                ' Rows whose object can no longer be retrieved are skipped. For Task sons, the
                ' pms_taskuser and pms_prectask rows are deleted first, each committed only when
                ' ExecSQL3 reports success; if a delete does not succeed, the son is still
                ' deleted.
                If Not oSon Is Nothing Then
                    If ClassId = taskclassid Then
                        sqlstr = "delete from pms_taskuser where cn_task_id = " & lngObjId
                        If SmSession.DatabaseConnection.ExecSQL3(sqlstr) = DatabaseOperationResultEnum.DBOperationsSuccess Then
                            SmSession.DatabaseConnection.TransactionCommit()
                        End If

                        sqlstr = "delete from pms_prectask where cn_task_id = " & lngObjId
                        If SmSession.DatabaseConnection.ExecSQL3(sqlstr) = DatabaseOperationResultEnum.DBOperationsSuccess Then
                            SmSession.DatabaseConnection.TransactionCommit()
                        End If
                    End If
                    oSon.DeleteChildrenEx(, Beh)
                    oSon.DeleteEx(Beh)

                End If
            Next
            query.QueryResult.Clear()
        End If

        ' The root goes last, after every listed son, and is removed from the desktop before its
        ' own delete.
        RootObject.DeleteChildrenEx(, Beh)
        RootObject.RemoveFromDesktopEx(Beh)
        RootObject.DeleteEx(Beh)

        Return 0

    End Function

    ''' <summary>
    ''' Replaces the normal delete of a PMS object. A schedule with children in pms_tree is removed
    ''' as a whole through RemoveSchedule, while an object without children is deleted alone with
    ''' the cloned behavior.
    ''' </summary>
    Public Function Instead_Delete_PMS _
      (ByVal SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession, _
        ByVal ClassId As Integer, _
        ByVal Operation As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmOperation, _
        ByVal Stage As SmarTeam.Std.Interop.SmarTeam.SmartServerHook.HookStageEnum, _
        ByVal Str As String, _
        ByVal FirstPar As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList, _
        ByVal SecondPar As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList, _
        ByVal ThirdPar As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList) _
      As SmarTeam.Std.Interop.SmarTeam.SmartServerHook.ErrorCodeEnum

        Dim Beh As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmBehavior
        Beh = SmSession.ObjectStore.DefaultBehavior.Clone

        Beh.CheckAuthorization = False
        Beh.CheckLinksOnDelete = 2
        Beh.ConfirmOperations = ConfirmOperationEnum.ConfirmNo
        Beh.InvokeScripts = False

        Dim sqlstr As String
        Dim result As Integer
        Dim oExpObj As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
        ' The object is rebuilt from the hook's record and then re-read, so ObjectId and SmClass
        ' reflect the stored object.
        oExpObj = SmSession.ObjectStore.ObjectFromData(FirstPar.GetRecord(0), True)

        If oExpObj Is Nothing Then
            Throw New Exception("Failed to create object")
        End If
        oExpObj.Retrieve()

        Dim query As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery
        query = SmSession.ObjectStore.NewSimpleQuery()
        query.RunQueryMode = RunQueryModeEnum.RQFromDatabase

        ' The child count is built for classes whose direct superclass is PMS, counting pms_tree
        ' rows whose par_object_id is this object.
        If oExpObj.SmClass.SuperClassId = SmSession.MetaInfo.SmClassByName("PMS").ClassId Then
            sqlstr = "select count(son_object_id) as cnt from pms_tree"
            sqlstr = sqlstr & " where par_object_id = " & oExpObj.ObjectId
        End If

        query.SelectStatement = sqlstr
        query.Run()

        If query.QueryResult.Value("CNT", 0) > 0 Then
            ' RemoveSchedule runs only when the engine is in server mode. The pms_expand rows for
            ' this user and session are deleted either way and then committed.
            If SmSession.Engine.ServerMode = True Then
                RemoveSchedule(SmSession, oExpObj)
            End If

            sqlstr = "delete from pms_expand"
            sqlstr = sqlstr & " where current_id = " & SmSession.UserMetaInfo.UserId
            sqlstr = sqlstr & " and session_name = '" & Replace(SmSession.SessionName, "'", "''") & "'"
            result = SmSession.DatabaseConnection.ExecSQL3(sqlstr)
            SmSession.DatabaseConnection.TransactionCommit()
        Else
            ' With no children, only this object is deleted; no pms_taskuser or pms_prectask rows
            ' are removed on this path.
            oExpObj.DeleteEx(Beh)
        End If

        Return ReturnValueEnum.SM_SUCCESS

    End Function

    ''' <summary>
    ''' Before a lifecycle operation, stops with an exception when IsLastRevision returns 1 for the
    ''' "Life Cycle" check. Otherwise it copies FirstPar into ThirdPar unchanged.
    ''' </summary>
    Public Function Before_Lifecycle_PMS _
                    (ByVal SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession, _
                    ByVal ClassId As Integer, _
                    ByVal Operation As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmOperation, _
                    ByVal Stage As SmarTeam.Std.Interop.SmarTeam.SmartServerHook.HookStageEnum, _
                    ByVal Str As String, _
                    ByVal FirstPar As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList, _
                    ByVal SecondPar As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList, _
                    ByVal ThirdPar As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList) _
            As SmarTeam.Std.Interop.SmarTeam.SmartServerHook.ErrorCodeEnum

        Dim senderobject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject

        ' ObjectFromData is followed by Retrieve so the revision check works on the stored object,
        ' not only on the record passed in.
        senderobject = SmSession.ObjectStore.ObjectFromData(FirstPar.GetRecord(0), True)
        senderobject.Retrieve()
        If IsLastRevision(SmSession, senderobject, "Life Cycle") = 1 Then
            Throw New Exception("Current object is not last revision. Please check revision.")
        End If

        ThirdPar.Copy(FirstPar)

        Before_Lifecycle_PMS = ReturnValueEnum.SM_SUCCESS
    End Function

    ''' <summary>
    ''' After a lifecycle operation on a Task, copies the user assignments of a related task onto
    ''' this one. The related task is the row in the PMS_CLASS table that shares this task's PMS_ID
    ''' column value and whose revision equals this task's par_revision.
    ''' </summary>
    Public Function After_LifeCycle_PMS _
                (ByVal SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession, _
                    ByVal ClassId As Integer, _
                    ByVal Operation As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmOperation, _
                    ByVal Stage As SmarTeam.Std.Interop.SmarTeam.SmartServerHook.HookStageEnum, _
                    ByVal Str As String, _
                    ByVal FirstPar As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList, _
                    ByVal SecondPar As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList, _
                    ByVal ThirdPar As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList) _
            As SmarTeam.Std.Interop.SmarTeam.SmartServerHook.ErrorCodeEnum
        Dim query As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery
        query = SmSession.ObjectStore.NewSimpleQuery()
        query.RunQueryMode = RunQueryModeEnum.RQFromDatabase

        Dim sqlstr, tablename As String

        Dim taskclassid As Short, result As SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseOperationResultEnum

        taskclassid = SmSession.MetaInfo.SmClassByName("Task").ClassId

        ' Table and column names are resolved through GetRealName, so the SQL follows whatever
        ' names PMS_CLASS and PMS_ID map to.
        tablename = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_CLASS")).TableName

        If taskclassid = FirstPar.GetRecord(0).Value("CLASS_ID") Then
            sqlstr = "select count(*) user_count from pms_taskuser "
            sqlstr = sqlstr & " where cn_task_id in ( select b.object_id from "
            sqlstr = sqlstr & tablename & " a, "
            sqlstr = sqlstr & tablename & " b"
            sqlstr = sqlstr & " where a.object_id = " & FirstPar.GetRecord(0).Value("OBJECT_ID")
            sqlstr = sqlstr & " and a." & GetRealName(SmSession, "PMS_ID") & " = b." & GetRealName(SmSession, "PMS_ID") & " and a.par_revision = b.revision) "

            query.SelectStatement = sqlstr
            query.Run()

            ' The insert runs only when the related task has at least one assignment. For example,
            ' task 501 with par_revision A, paired with task 480 that has the same PMS id at
            ' revision A and holds two pms_taskuser rows, gets two new rows with cn_task_id 501
            ' and the same user, prate and delegate values.
            If query.QueryResult.Value("USER_COUNT", 0) > 0 Then
                sqlstr = "insert into pms_taskuser (CN_TASK_ID, CN_RELUSER_ID, CN_PRATE, CN_DELEGATE )"
                sqlstr = sqlstr & " select " & FirstPar.GetRecord(0).Value("OBJECT_ID") & " as cn_task_id , "
                sqlstr = sqlstr & " cn_reluser_id, cn_prate, cn_delegate from pms_taskuser"
                sqlstr = sqlstr & " where cn_task_id in (select b.object_id from "
                sqlstr = sqlstr & tablename & " a, "
                sqlstr = sqlstr & tablename & " b"
                sqlstr = sqlstr & " where a.object_id = " & FirstPar.GetRecord(0).Value("OBJECT_ID")
                sqlstr = sqlstr & " and a." & GetRealName(SmSession, "PMS_ID") & " = b." & GetRealName(SmSession, "PMS_ID") & " and a.par_revision = b.revision) "

                result = SmSession.DatabaseConnection.ExecSQL3(sqlstr)
                SmSession.DatabaseConnection.TransactionCommit()
            End If
        End If
        query.QueryResult.Clear()
        After_LifeCycle_PMS = ReturnValueEnum.SM_SUCCESS
        query = Nothing
    End Function

    ''' <summary>
    ''' Before a tree link is added, checks the parent unless the current operation is a schedule
    ''' add. A LAST_OPER_NAME of ADD_SCHEDULE (set by Before_Add_PMS) or ADDASCOPY_SCHEDULE skips
    ''' every check. ADD_SCHEDULE_ROOT, an empty value or any other value does not.
    ''' </summary>
    Public Function Before_Add_PMSTree _
        (ByVal SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession, _
        ByVal ClassId As Integer, _
        ByVal Operation As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmOperation, _
        ByVal Stage As SmarTeam.Std.Interop.SmarTeam.SmartServerHook.HookStageEnum, _
        ByVal Str As String, _
        ByVal FirstPar As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList, _
        ByVal SecondPar As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList, _
        ByVal ThirdPar As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList) _
        As SmarTeam.Std.Interop.SmarTeam.SmartServerHook.ErrorCodeEnum

        Dim txtoperation As String
        Dim oPar As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject

        If SmSession.GlobalData.Value("LAST_OPER_NAME") = "" Then
            txtoperation = ""
        Else
            txtoperation = SmSession.GlobalData.Value("LAST_OPER_NAME")
        End If

        If txtoperation = "ADD_SCHEDULE" Or txtoperation = "ADDASCOPY_SCHEDULE" Then
            Return ReturnValueEnum.SM_SUCCESS
        Else
            ' The parent is located with PAR_CLASS_ID and PAR_OBJECT_ID from the link record and
            ' re-read, so STATE and CN_PROJECT_ID are current.
            oPar = SmSession.ObjectStore.RetrieveObject(FirstPar.Value("PAR_CLASS_ID", 0), FirstPar.Value("PAR_OBJECT_ID", 0))
            oPar.Retrieve()

            ' STATE 3 and 4 are refused with the Released and Obsoleted messages. A negative
            ' CN_PROJECT_ID is refused next, and its message names the parent through the PRJ_NAME
            ' column resolved by GetRealName.
            If CInt(oPar.Data.Value("STATE")) = 3 Then
                Throw New Exception("You cannot change WBS of Released status.")
            End If
            If CInt(oPar.Data.Value("STATE")) = 4 Then
                Throw New Exception("You cannot change WBS of Obsoleted status.")
            End If

            If oPar.Data.Value("CN_PROJECT_ID") < 0 Then
                Throw New Exception("No project was retrieved related with " & oPar.Data.ValueAsString(GetRealName(SmSession, "PRJ_NAME")) & ". Please, synchronize project.")
            End If
            Return ReturnValueEnum.SM_SUCCESS
        End If
    End Function

    ''' <summary>
    ''' Par is the link's object 1, its parent (read with PAR_CLASS_ID), and Son is object 2, its
    ''' child (read with SON_CLASS_ID). Par becomes non-leaf, and Son takes over its reference PMS id
    ''' and project id.
    ''' </summary>
    Public Function After_Add_PMSTree _
        (ByVal SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession, _
        ByVal ClassId As Integer, _
        ByVal Operation As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmOperation, _
        ByVal Stage As SmarTeam.Std.Interop.SmarTeam.SmartServerHook.HookStageEnum, _
        ByVal Str As String, _
        ByVal FirstPar As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList, _
        ByVal SecondPar As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList, _
        ByVal ThirdPar As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList) _
        As SmarTeam.Std.Interop.SmarTeam.SmartServerHook.ErrorCodeEnum

        Dim Beh As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmBehavior

        ' The same cloned behavior as in RemoveSchedule is used: no prompts, no authorization
        ' check and no scripts for the updates and unlinks below.
        Beh = SmSession.ObjectStore.DefaultBehavior.Clone
        Beh.ConfirmOperations = ConfirmOperationEnum.ConfirmNo
        Beh.CheckLinksOnDelete = 2
        Beh.CheckAuthorization = False
        Beh.InvokeScripts = False

        Dim Par, Son As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject

        Par = SmSession.ObjectStore.RetrieveObject(FirstPar.Value("PAR_CLASS_ID", 0), FirstPar.Value("OBJECT_ID1", 0))
        Par.Retrieve()

        Son = SmSession.ObjectStore.RetrieveObject(FirstPar.Value("SON_CLASS_ID", 0), FirstPar.Value("OBJECT_ID2", 0))
        Son.Retrieve()

        ' Par is saved before SetWbsCode runs and before Son copies its reference and project ids
        ' from Par's data.
        Par.Data.Value("CN_IS_LEAF") = False
        ' A negative CN_REF_PMS_ID is replaced by Par's own id, and Son below takes over that id.
        If Par.Data.Value("CN_REF_PMS_ID") < 0 Then
            Par.Data.Value("CN_REF_PMS_ID") = Par.ObjectId
        End If
        Par.UpdateEx(Beh)

        ''Son의 WBS Code를 생성하기 위해 Son - OBJECT_ID2를 사용.
        SetWbsCode(SmSession, Par, Son)

        Son.Data.Value("CN_REF_PMS_ID") = Par.Data.Value("CN_REF_PMS_ID")
        Son.Data.Value("CN_PROJECT_ID") = Par.Data.Value("CN_PROJECT_ID")
        Son.UpdateEx(Beh)

        Dim oOtherPar As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
        Dim otherParQuery As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery
        Dim otherParStr As String
        Dim i, rCnt As Integer
        ' The PMS_CLASS table is joined with pms_tree so that each other parent's class id is
        ' known, since RetrieveObject needs it to load that parent.
        Dim strDbTable As String = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_CLASS")).TableName

        otherParQuery = SmSession.ObjectStore.NewSimpleQuery()
        otherParQuery.RunQueryMode = RunQueryModeEnum.RQFromDatabase

        ' Finds Son's other parents in pms_tree besides Par.
        otherParStr = "select a.par_object_id, b.class_id from pms_tree a, " & strDbTable & " b"
        otherParStr = otherParStr & " where a.son_object_id = " & Son.ObjectId
        otherParStr = otherParStr & " and a.par_object_id = b.object_id and a.par_object_id <> " & Par.ObjectId

        otherParQuery.SelectStatement = otherParStr


        otherParQuery.Run()

        rCnt = otherParQuery.QueryResult.RecordCount
        ' Every returned row is unlinked, so Par stays Son's only parent.
        If rCnt > 0 Then
            For i = 0 To rCnt - 1
                oOtherPar = SmSession.ObjectStore.RetrieveObject(otherParQuery.QueryResult.Value("CLASS_ID", i), otherParQuery.QueryResult.Value("PAR_OBJECT_ID", i))
                ' Each unlink uses the cloned behavior, so linking a son under Par drops its
                ' earlier parents without prompts.
                Son.UnlinkParentEx(0, oOtherPar, Beh)
            Next
        End If
        otherParQuery.QueryResult.Clear()
        otherParQuery = Nothing

        ''##Progress
        Dim obj As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
        ' The rollup starts from the object given by CLASS_ID2 and OBJECT_ID2, the same object id
        ' used for Son, and the result of Propagation3 is not used. Remove_Temp_Record then runs,
        ' as after a task update.
        obj = SmSession.ObjectStore.RetrieveObject(FirstPar.Value("CLASS_ID2", 0), FirstPar.Value("OBJECT_ID2", 0))
        Propagation3(SmSession, obj, obj.ClassId)
        Remove_Temp_Record(SmSession)

    End Function

    ''' <summary>
    ''' Before a tree link is deleted, records the link's parent in GlobalData so
    ''' After_Delete_PMSTree can run Propagation3 from it.
    ''' </summary>
    Public Function Before_Delete_PMSTree _
        (ByVal SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession, _
        ByVal ClassId As Integer, _
        ByVal Operation As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmOperation, _
        ByVal Stage As SmarTeam.Std.Interop.SmarTeam.SmartServerHook.HookStageEnum, _
        ByVal Str As String, _
        ByVal FirstPar As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList, _
        ByVal SecondPar As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList, _
        ByVal ThirdPar As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList) _
        As SmarTeam.Std.Interop.SmarTeam.SmartServerHook.ErrorCodeEnum

        Dim oTree, oM1Par, oM1Link As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject

        ' If the record cannot be turned into an object, the delete is stopped with a message
        ' before anything is stored in GlobalData.
        oTree = SmSession.ObjectStore.ObjectFromData(FirstPar.GetRecord(0), True)
        If oTree Is Nothing Then
            Throw New Exception("Could not retrieve link info. Please, retry or contact the System Admin.")
        End If


        oM1Link = SmSession.ObjectStore.RetrieveObject(FirstPar.Value("CLASS_ID", 0), FirstPar.Value("OBJECT_ID", 0))
        ' The parent is read through the link's CLASS_ID1 and OBJECT_ID1 while the link still
        ' exists. Both ids are then stored as strings, or both as "" when the parent is not found,
        ' which After_Delete_PMSTree treats as nothing to propagate.
        oM1Par = SmSession.ObjectStore.RetrieveObject(oM1Link.Value("CLASS_ID1"), oM1Link.Value("OBJECT_ID1"))

        If oM1Par Is Nothing Then
            SmSession.GlobalData.Value("M1PAR_OBJECT_ID") = ""
        Else
            SmSession.GlobalData.Value("M1PAR_OBJECT_ID") = CStr(oM1Par.ObjectId)
        End If

        If oM1Par Is Nothing Then
            SmSession.GlobalData.Value("M1PAR_CLASS_ID") = ""
        Else
            SmSession.GlobalData.Value("M1PAR_CLASS_ID") = CStr(oM1Par.ClassId)
        End If


        Return ReturnValueEnum.SM_SUCCESS
    End Function

    ''' <summary>
    ''' After a tree link is deleted, reruns Propagation3 from the former parent saved by
    ''' Before_Delete_PMSTree, then calls Remove_Temp_Record.
    ''' </summary>
    Public Function After_Delete_PMSTree _
        (ByVal SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession, _
        ByVal ClassId As Integer, _
        ByVal Operation As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmOperation, _
        ByVal Stage As SmarTeam.Std.Interop.SmarTeam.SmartServerHook.HookStageEnum, _
        ByVal Str As String, _
        ByVal FirstPar As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList, _
        ByVal SecondPar As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList, _
        ByVal ThirdPar As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList) _
        As SmarTeam.Std.Interop.SmarTeam.SmartServerHook.ErrorCodeEnum

        Dim obj As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject

        ' Values saved by Before_Delete_PMSTree for this session; with no parent kept, there is
        ' nothing to roll up.
        If SmSession.GlobalData.Value("M1PAR_OBJECT_ID") = "" Then
            Return ReturnValueEnum.SM_SUCCESS
        End If
        ' The ids saved as strings are passed to RetrieveObject as they are. GlobalData keeps them
        ' until the next Before_Delete_PMSTree overwrites them.
        obj = SmSession.ObjectStore.RetrieveObject(SmSession.GlobalData.Value("M1PAR_CLASS_ID"), SmSession.GlobalData.Value("M1PAR_OBJECT_ID"))

        Propagation3(SmSession, obj, obj.ClassId)
        Remove_Temp_Record(SmSession)

    End Function


End Module
