' The program's licence check. No licence is kept here and no key is made for one: the registration
' server (regserver, a placeholder that reaches nothing) is stood in for in code and always refuses,
' so the program runs as its code says it runs unregistered.
Imports HomeSeerAPI

Namespace Scheduler

Public Class clsRegister

    Public Enum editions As Integer
        Standard = 1
        Professional = 2
        proSuper = 3
    End Enum

    Public Enum ProcessRegResponse As Integer
        rrSuccessful = 0
        rrFail = 1
        rrUpgrade_Ready = 2
        rrUpgrade_RawReady = 3
    End Enum

    Public Const REFUSED As String = "The registration server refused the request."

    Public Shared LastErrorString As String = ""
    Public Shared UserInfoRegistrationStatusText As String = ""

    ''' <summary>
    ''' The licence state of the program or of a plug-in: unregistered, as the registration server
    ''' granted no licence.
    ''' </summary>
    Public Shared Function GetRegistrationStatus(Optional ByVal sProduct As String = "hs4", Optional ByVal bDisplay As Boolean = False, Optional ByVal bRecheck As Boolean = False, Optional ByVal HSOwned As Boolean = False, Optional ByVal sID As String = "") As Enums.REGISTRATION_MODES
        Return Enums.REGISTRATION_MODES.NOT_REGISTERED
    End Function

    Public Shared Function GetLicenseID(Optional ByVal sProduct As String = "hs4") As Integer
        Return 0
    End Function

    Public Shared Function GetRegPassword(Optional ByVal sProduct As String = "hs4") As String
        Return ""
    End Function

    Public Shared Function DaysLeftOnTrial(Optional ByVal sProduct As String = "hs4") As Integer
        Return 0
    End Function

    Public Shared Function GetHSEdition() As editions
        Return editions.Standard
    End Function

    Public Shared Function GetHSEditionString() As String
        Return GetHSEdition.ToString
    End Function

    ''' <summary>
    ''' Sends a registration to the registration server; it refuses.
    ''' </summary>
    Public Shared Function DoRegisterInternet(ByVal Action As Object, ByVal sProduct As String, ByVal sLicenseID As String, ByVal sPassword As String, ByVal sVersion As String, ByVal sOldLicense As String, ByVal sOldPassword As String, ByVal sArg8 As String, ByVal sArg9 As String, ByVal sPluginID As String, ByVal AccessLevel As Integer, ByRef UpgradeFromRaw As Boolean, ByVal sWebUser As String, ByVal sWebPassword As String, ByVal oExtra As Object) As ProcessRegResponse
        LastErrorString = REFUSED
        Return ProcessRegResponse.rrFail
    End Function

    ''' <summary>
    ''' "" when the server made the plug-in's licence, else the reason: it refuses.
    ''' </summary>
    Public Shared Function CreatePluginLicense(ByVal sPluginName As String) As String
        LastErrorString = REFUSED
        Return REFUSED
    End Function

    Public Shared Sub RegisterUserInfo(ByVal sProduct As String, ByVal s2 As String, ByVal sFirstName As String, ByVal sLastName As String, ByVal s5 As String, ByVal s6 As String, ByVal s7 As String, ByVal sEmail As String, ByVal s9 As String, ByVal s10 As String, ByVal s11 As String, ByVal s12 As String, ByVal s13 As String, ByVal sNotify As String, ByVal sPassword As String, ByVal sLicenseID As String)
        UserInfoRegistrationStatusText = REFUSED
    End Sub

End Class

''' <summary>
''' What a registration asks the registration server for.
''' </summary>
Public Enum eHSJSON_Action As Integer
    RegisterHS3 = 1
    RegisterPI = 2
    RegOldMyHS = 3
End Enum

End Namespace

Namespace SyvoNia

Partial Module Global_Utils
    ''' <summary>
    ''' Asks the registration server to check the licence file again; it refuses.
    ''' </summary>
    Public Sub Recheck_LF(ByVal bForce As Boolean)
        WriteMon("Warning", "Licence recheck: " & Scheduler.clsRegister.REFUSED)
    End Sub
End Module

End Namespace
