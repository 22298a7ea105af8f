''' <summary>
''' Two server hooks run before an FMEA element is added or updated, and each fills derived fields
''' on the first record of FirstPar. One field is a description joined from the function text and
''' the descriptions of the looked-up failure mode and failure cause. The other two are products of
''' the severity, occurrence and detection ratings, once for the initial ratings and once for the
''' revised ones. The add hook reads every input from the incoming record, while the update hook
''' first loads the stored object and lays the incoming values over it. Both then copy FirstPar into
''' ThirdPar and return SM_OK.
''' </summary>
Module FMEA
    ''' <summary>
    ''' Derives its fields from the stored object after the overlay below, so a partial update still
    ''' yields a description and products that reflect every current value.
    ''' </summary>
    Public Function Before_Update_FMEAElement(ByVal SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByVal ClassId As Integer, ByVal Operation As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmOperation, ByVal Stage As SmarTeam.Std.Interop.SmarTeam.SmartServerHook.HookStageEnum, ByVal Str As String, ByVal FirstPar As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList, ByVal SecondPar As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList, ByVal ThirdPar As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList) As SmarTeam.Std.Interop.SmarTeam.SmartServerHook.ErrorCodeEnum
        Dim ptrObj As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
        Dim FMClass As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmClass
        Dim FCClass As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmClass

        ' Both lookup classes are found by the name GetAPQPRealName returns for each key. Their
        ' ClassId values are used below to retrieve the mode and cause objects by ID.
        FMClass = SmSession.MetaInfo.SmClassByName(GetAPQPRealName(SmSession, "FAILURE_MODE_LOOKUP"))
        FCClass = SmSession.MetaInfo.SmClassByName(GetAPQPRealName(SmSession, "FAILURE_CAUSE_LOOKUP"))
        Dim ptrObjOfFMEA As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject

        Dim iSev, iOcc, iDet As Integer
        ' The update hook reads function, lookups and ratings from the stored entry, found by
        ' CLASS_ID and OBJECT_ID in the first incoming record, each replaced by the value that
        ' FirstPar brings for it.
        ptrObjOfFMEA = SmSession.ObjectStore.RetrieveObject(FirstPar.ValueAsInteger("CLASS_ID", 0), FirstPar.ValueAsInteger("OBJECT_ID", 0))
        ' Only fields whose header is present in the incoming record are overwritten, so fields
        ' left out of an update keep their stored values for the calculations below.
        For Each sName As String In New String() {"CN_FUNCTION", "CN_FAILURE_MODE", "CN_FAILURE_CAUSE", "CN_SEV", "CN_OCC", "CN_DET", "CN_REV_SEV", "CN_REV_OCC", "CN_REV_DET"}
            If FirstPar.GetRecord(0).Headers.HeaderExists(sName) Then ptrObjOfFMEA.Data.Value(sName) = FirstPar.GetRecord(0).Value(sName)
        Next


        ' The derived values are written to these columns further down, so each one is added when
        ' the incoming record lacks it. TDM_DESCRIPTION gets size 255 as a string, and the two
        ' products get size 4 as integers.
        If Not FirstPar.GetRecord(0).Headers.HeaderExists("TDM_DESCRIPTION") Then
            FirstPar.AddHeader("TDM_DESCRIPTION", 255, SmarTeam.Std.Interop.SmarTeam.SmRecList.SmDataTypesEnum.sdtString)
        End If
        If Not FirstPar.GetRecord(0).Headers.HeaderExists("CN_RPN") Then
            FirstPar.AddHeader("CN_RPN", 4, SmarTeam.Std.Interop.SmarTeam.SmRecList.SmDataTypesEnum.sdtInteger)
        End If
        If Not FirstPar.GetRecord(0).Headers.HeaderExists("CN_REV_RPN") Then
            FirstPar.AddHeader("CN_REV_RPN", 4, SmarTeam.Std.Interop.SmarTeam.SmRecList.SmDataTypesEnum.sdtInteger)
        End If


        ' The description is built in parts: the function text, then "-" plus the failure mode's
        ' description, then "-" plus the failure cause's description. A part is skipped when its
        ' lookup object is not found. For example, function "Seal" with mode "Leak" and no cause
        ' found gives "Seal-Leak".
        FirstPar.GetRecord(0).ValueAsString("TDM_DESCRIPTION") = ptrObjOfFMEA.Data.Value("CN_FUNCTION")
        ' The failure mode and failure cause fields hold object IDs within the two lookup classes
        ' resolved above.
        ptrObj = SmSession.ObjectStore.RetrieveObject(FMClass.ClassId, ptrObjOfFMEA.Data.ValueAsInteger("CN_FAILURE_MODE"))
        If Not ptrObj Is Nothing Then
            FirstPar.GetRecord(0).ValueAsString("TDM_DESCRIPTION") += "-" & ptrObj.Data.Value("TDM_DESCRIPTION")
        End If
        ptrObj = SmSession.ObjectStore.RetrieveObject(FCClass.ClassId, ptrObjOfFMEA.Data.Value("CN_FAILURE_CAUSE"))
        If Not ptrObj Is Nothing Then
            FirstPar.GetRecord(0).ValueAsString("TDM_DESCRIPTION") += "-" & ptrObj.Data.Value("TDM_DESCRIPTION")
        End If

        ' RPN
        If ptrObjOfFMEA.Data.Value("CN_SEV") > 0 Then
            iSev = ptrObjOfFMEA.Data.Value("CN_SEV")
        Else
            iSev = 0
        End If
        If ptrObjOfFMEA.Data.Value("CN_OCC") > 0 Then
            iOcc = ptrObjOfFMEA.Data.Value("CN_OCC")
        Else
            iOcc = 0
        End If
        If ptrObjOfFMEA.Data.Value("CN_DET") > 0 Then
            iDet = ptrObjOfFMEA.Data.Value("CN_DET")
        Else
            iDet = 0
        End If

        FirstPar.GetRecord(0).ValueAsInteger("CN_RPN") = iSev * iOcc * iDet
        ' /RPN


        ' Revision RPN
        If ptrObjOfFMEA.Data.Value("CN_REV_SEV") > 0 Then
            iSev = ptrObjOfFMEA.Data.Value("CN_REV_SEV")
        Else
            iSev = 0
        End If
        If ptrObjOfFMEA.Data.Value("CN_REV_OCC") > 0 Then
            iOcc = ptrObjOfFMEA.Data.Value("CN_REV_OCC")
        Else
            iOcc = 0
        End If
        If ptrObjOfFMEA.Data.Value("CN_REV_DET") > 0 Then
            iDet = ptrObjOfFMEA.Data.Value("CN_REV_DET")
        Else
            iDet = 0
        End If

        FirstPar.GetRecord(0).ValueAsInteger("CN_REV_RPN") = iSev * iOcc * iDet

        ' /Revision RPN


        ThirdPar.Copy(FirstPar)
        ' ThirdPar has just received a copy of the completed FirstPar. SM_OK is the only code this
        ' function sets.
        Before_Update_FMEAElement = SmarTeam.Std.Interop.SmarTeam.SmartServerHook.ErrorCodeEnum.SM_OK
    End Function



    ''' <summary>
    ''' No stored object exists before an add, so every input is read directly from the first
    ''' incoming record. Otherwise this hook follows the same steps as the update hook.
    ''' </summary>
    Public Function Before_Add_FMEAElement(ByVal SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByVal ClassId As Integer, ByVal Operation As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmOperation, ByVal Stage As SmarTeam.Std.Interop.SmarTeam.SmartServerHook.HookStageEnum, ByVal Str As String, ByVal FirstPar As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList, ByVal SecondPar As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList, ByVal ThirdPar As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList) As SmarTeam.Std.Interop.SmarTeam.SmartServerHook.ErrorCodeEnum
        Dim ptrObj As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
        Dim FMClass As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmClass
        Dim FCClass As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmClass
        FMClass = SmSession.MetaInfo.SmClassByName(GetAPQPRealName(SmSession, "FAILURE_MODE_LOOKUP"))
        FCClass = SmSession.MetaInfo.SmClassByName(GetAPQPRealName(SmSession, "FAILURE_CAUSE_LOOKUP"))
        Dim iSev, iOcc, iDet As Integer


        If Not FirstPar.GetRecord(0).Headers.HeaderExists("TDM_DESCRIPTION") Then
            FirstPar.AddHeader("TDM_DESCRIPTION", 255, SmarTeam.Std.Interop.SmarTeam.SmRecList.SmDataTypesEnum.sdtString)
        End If
        If Not FirstPar.GetRecord(0).Headers.HeaderExists("CN_RPN") Then
            FirstPar.AddHeader("CN_RPN", 4, SmarTeam.Std.Interop.SmarTeam.SmRecList.SmDataTypesEnum.sdtInteger)
        End If
        If Not FirstPar.GetRecord(0).Headers.HeaderExists("CN_REV_RPN") Then
            FirstPar.AddHeader("CN_REV_RPN", 4, SmarTeam.Std.Interop.SmarTeam.SmRecList.SmDataTypesEnum.sdtInteger)
        End If


        ' The description has the same shape as in the update hook: function, then "-" and the
        ' mode description, then "-" and the cause description, each lookup part added only when
        ' its object is found.
        FirstPar.GetRecord(0).ValueAsString("TDM_DESCRIPTION") = FirstPar.GetRecord(0).Value("CN_FUNCTION")
        ptrObj = SmSession.ObjectStore.RetrieveObject(FMClass.ClassId, FirstPar.GetRecord(0).ValueAsInteger("CN_FAILURE_MODE"))
        If Not ptrObj Is Nothing Then
            FirstPar.GetRecord(0).ValueAsString("TDM_DESCRIPTION") += "-" & ptrObj.Data.Value("TDM_DESCRIPTION")
        End If
        ptrObj = SmSession.ObjectStore.RetrieveObject(FCClass.ClassId, FirstPar.GetRecord(0).Value("CN_FAILURE_CAUSE"))
        If Not ptrObj Is Nothing Then
            FirstPar.GetRecord(0).ValueAsString("TDM_DESCRIPTION") += "-" & ptrObj.Data.Value("TDM_DESCRIPTION")
        End If


        ' RPN
        If FirstPar.GetRecord(0).ValueAsInteger("CN_SEV") > 0 Then
            iSev = FirstPar.GetRecord(0).Value("CN_SEV")
        Else
            iSev = 0
        End If
        If FirstPar.GetRecord(0).ValueAsInteger("CN_OCC") > 0 Then
            iOcc = FirstPar.GetRecord(0).Value("CN_OCC")
        Else
            iOcc = 0
        End If
        If FirstPar.GetRecord(0).ValueAsInteger("CN_DET") > 0 Then
            iDet = FirstPar.GetRecord(0).Value("CN_DET")
        Else
            iDet = 0
        End If

        FirstPar.GetRecord(0).ValueAsInteger("CN_RPN") = iSev * iOcc * iDet
        ' /RPN


        ' Revision RPN
        If FirstPar.GetRecord(0).Value("CN_REV_SEV") > 0 Then
            iSev = FirstPar.GetRecord(0).Value("CN_REV_SEV")
        Else
            iSev = 0
        End If
        If FirstPar.GetRecord(0).Value("CN_REV_OCC") > 0 Then
            iOcc = FirstPar.GetRecord(0).Value("CN_REV_OCC")
        Else
            iOcc = 0
        End If
        If FirstPar.GetRecord(0).Value("CN_REV_DET") > 0 Then
            iDet = FirstPar.GetRecord(0).Value("CN_REV_DET")
        Else
            iDet = 0
        End If

        FirstPar.GetRecord(0).ValueAsInteger("CN_REV_RPN") = iSev * iOcc * iDet

        ' /Revision RPN

        ThirdPar.Copy(FirstPar)
        ' As in the update hook, ThirdPar receives the completed record, and SM_OK is the only
        ' return code set.
        Before_Add_FMEAElement = SmarTeam.Std.Interop.SmarTeam.SmartServerHook.ErrorCodeEnum.SM_OK
    End Function

End Module
