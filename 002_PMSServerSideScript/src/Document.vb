' After a document is released, this adds the CN_WEIGHT of each PMS_DOC_REL link to its PMS
' object's CN_PROGRESS, capped at 100, and stamps CN_RESULT_END with the current time. One
' relation query reads both progress and weight; each PMS object is then saved without invoking
' scripts and passed to Propagation3.
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic

Imports SmarTeam.Std.Interop.SmarTeam.SmartServerHook
Module Document


    Public Function After_Release_Doc(ByVal SmSession As ISmSession, ByVal ClassId As Integer, ByVal Operation As ISmOperation, ByVal Stage As HookStageEnum, ByVal Str As String, ByVal FirstPar As SmRecordList, ByVal SecondPar As SmRecordList, ByVal ThirdPar As SmRecordList) As ErrorCodeEnum
        Dim progressReportRelationClass As ISmClass = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_DOC_REL"))
        Dim pmsClass As ISmClass = SmSession.MetaInfo.SmClassByName("PMS")
        ' Cloned so the script-suppressing and propagating settings apply only to these updates,
        ' not to the session's default behavior.
        Dim Behavior As ISmBehavior = SmSession.ObjectStore.DefaultBehavior.Clone
        Behavior.ConfirmOperations = ConfirmOperationEnum.CnfPropagate
        Behavior.InvokeScripts = False
        ' The released document is identified by CLASS_ID and OBJECT_ID in row 0 of the first
        ' record list.
        Dim DocObject As ISmObject = SmSession.ObjectStore.RetrieveObject(FirstPar.ValueAsInteger("CLASS_ID", 0), FirstPar.ValueAsInteger("OBJECT_ID", 0))
        Dim def As ISmQueryDefinition = DocObject.ObjectStore.NewQueryDefinition
        Dim selects = def.Select
        Dim roles = def.Roles
        roles.Add(pmsClass.ClassId, "S")
        roles.Add(progressReportRelationClass.ClassId, "L")
        selects.Add("CN_PROGRESS", "S", False)
        selects.Add("CN_RESULT_END", "S", False)
        selects.Add("CN_WEIGHT", "L", False)
        Dim compObjs As ISmCompositeObjects = DocObject.RetrieveRelationsAndLinks(def)
        For index As Integer = 0 To compObjs.Count - 1
            Dim compObj As ISmCompositeObject = compObjs(index)
            Dim oFeedObj As ISmObject = compObj.ItemByClassId(progressReportRelationClass.ClassId)
            Dim pmsDummyObj As ISmObject = compObj.ItemByClassId(pmsClass.ClassId)
            ' A zero weight aborts the whole hook, but PMS objects handled in earlier iterations
            ' stay updated.
            If oFeedObj.Data.Value("CN_WEIGHT") = 0 Then
                Throw New Exception("Can't get Weight")
            End If
            Dim obj As ISmObject = SmSession.ObjectStore.RetrieveObject(pmsDummyObj.ClassId, pmsDummyObj.ObjectId)
            ' Example: progress 80 plus weight 30 exceeds 100, so progress becomes 100; 60 plus 30
            ' gives 90 through the next line.
            If pmsDummyObj.Data.Value("CN_PROGRESS") + oFeedObj.Data.Value("CN_WEIGHT") > 100 Then obj.Data.Value("CN_PROGRESS") = 100 : GoTo ResultEnd
            obj.Data.Value("CN_PROGRESS") = pmsDummyObj.Data.Value("CN_PROGRESS") + oFeedObj.Data.Value("CN_WEIGHT")
ResultEnd:
            obj.Data.ValueAsDate("CN_RESULT_END") = Now.ToOADate
            obj.UpdateEx(Behavior)
            Propagation3(SmSession, obj, obj.ClassId)

        Next

        Return ErrorCodeEnum.err_OK
    End Function
End Module
