' Copies a project's name onto a linked schedule object after the project is updated.
' After_Update_Pjt builds the project from the first record of FirstPar and reloads it. Then, only
' when that record list has the PRJ_NAME column, it writes the name into PMS_NAME of the object
' from GetProjectSchedule and saves it. It returns err_OK on every path.
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.Interop.SmarTeam.SmartServerHook

Module Project

    Public Function After_Update_Pjt(ByVal SmSession As ISmSession, ByVal ClassId As Integer, _
        ByVal Operation As ISmOperation, ByVal Stage As HookStageEnum, ByVal Str As String, _
        ByVal FirstPar As SmRecordList, ByVal SecondPar As SmRecordList, ByVal ThirdPar As SmRecordList) As ErrorCodeEnum
        '***************************************************
        'PM-200001 20/09/2009 Update Pjt Name in Pms
        '16.01.2011 Adding after retrieval of the Project we need to check if the header exists,
        'If not we will not do anything (BugStar 289)
        '*******************************************************************************
        Dim prjNewName As String
        Dim Project As ISmObject
        Dim PMSProject As ISmObject
        Dim harmoniBehave As ISmBehavior

        Project = SmSession.ObjectStore.ObjectFromData(FirstPar.GetRecord(0), True)
        Project.Retrieve()

        ' The copy is changed rather than the session default, so skipping confirmations,
        ' authorization checks and scripts applies only to the schedule save.
        harmoniBehave = SmSession.ObjectStore.DefaultBehavior.Clone
        harmoniBehave.ConfirmOperations = ConfirmOperationEnum.conNone
        harmoniBehave.CheckAuthorization = False
        harmoniBehave.InvokeScripts = False


        ' Without a PRJ_NAME column there is no name to copy, so the hook leaves early.
        If Not FirstPar.Headers.HeaderExists(GetRealName(SmSession, "PRJ_NAME")) Then
            Return ErrorCodeEnum.err_OK
        End If
        prjNewName = Project.Data.Value(GetRealName(SmSession, "PRJ_NAME"))

        ' The schedule is loaded and written only when this call returns zero.
        If GetProjectSchedule(SmSession, PMSProject, Project) = 0 Then
            PMSProject.Retrieve()
            PMSProject.Data.Value(GetRealName(SmSession, "PMS_NAME")) = Project.Data.Value(GetRealName(SmSession, "PRJ_NAME"))
            PMSProject.UpdateEx(harmoniBehave)
        End If
        Return ErrorCodeEnum.err_OK

    End Function
End Module
