Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports Licensing

Namespace Global

''' <summary>
''' Licence, message, rights and settings helpers of the pages.
''' </summary>
Public Module PMSModule
    Public Const NLSLoc As String = "Ds.Bpc.NLS.Controls.SmartProject"

    ''' <summary>
    ''' Asks the licence server for the login: "iTiSoK" when it grants, else its reason.
    ''' </summary>
    Public Function IsItOK(ByVal SmSession As ISmSession, ByVal Login As String) As String
        Dim Reason As String = ""
        If LicenseServer.RequestLicense("PMS", Login, Reason) Then
            Return "iTiSoK"
        End If
        Return Reason
    End Function

    Public Function SmartProjectGetTranslatedMessage(ByVal NlsUtility As NlsUtility, ByVal Key As String, ByVal DefaultText As String) As String
        Return NlsUtility.GetTranslatedMessage(NLSLoc, Key, DefaultText)
    End Function

    ''' <summary>
    ''' Whether the user may run the operation that the access type stands for on the object.
    ''' </summary>
    Public Function CheckAuthorization(ByVal SmSession As ISmSession, ByVal SmObject As ISmObject, ByVal AccessType As AccessTypeEnum) As Boolean
        Return SmSession.UserMetaInfo.OperationAllowedForObject(SmObject, AccessType)
    End Function

    ''' <summary>
    ''' A schedule of a division is open only to users of that division; one of no division to all.
    ''' </summary>
    Public Function CheckDevisionAuthorization(ByVal SmSession As ISmSession, ByVal Schedule As ISmObject) As Boolean
        Dim Division As String = Schedule.Data.ValueAsString("CN_DIVISION")
        If Division = "" Then
            Return True
        End If
        Dim User As ISmObject = SmSession.ObjectStore.RetrieveObject(SmSession.MetaInfo.SmClassByName("User").ClassId, SmSession.UserMetaInfo.UserId)
        Return User.Data.ValueAsString("USER_DIVISION") = Division
    End Function

    Public Function GetRealName(ByVal SmSession As ISmSession, ByVal Key As String) As String
        GetRealName = Configuration.GetInstance(SmSession.USID)("Ds.Bpc.SmartProject.config", Key)
    End Function
End Module

End Namespace
