' A user of the server (users.cfg) with its rights and page-access bits, under every name the callers use.
Namespace Scheduler

Public Class Users
    ''' <summary>
    ''' The pages a user may open (bits of page_access): 1 events, 2 timers and counters, 4 log,
    ''' 8 cameras, 16 device control, 32 plug-in management.
    ''' </summary>
    <Flags>
    Public Enum ePAGE_ACCESS As Integer
        EVENTS = 1
        EVENTS_PAGE = 1
        ManageEvents = 1
        TIMERS_PAGE = 2
        LOG_PAGE = 4
        ACCESS_LOG = 4
        CAMERAS_PAGE = 8
        ePAGE_ACCESS_CONTROL_ACCESS = 16
        PLUGINS_PAGE = 32
    End Enum

    Public username As String = ""
    Public password As String = ""
    ''' <summary>
    ''' Bits: 1 guest, 2 admin, 4 local, 8 normal.
    ''' </summary>
    Public Rights As Integer
    Public page_access As Integer = 63
    Public id As Integer
End Class

End Namespace

Namespace SyvoNia

''' <summary>
''' The rights bits of Users.Rights and the page bits of Users.page_access.
''' </summary>
Public Module UserRights
    Public Const USER_RIGHTS_GUEST As Integer = 1
    Public Const USER_RIGHTS_ADMIN As Integer = 2
    Public Const USER_RIGHTS_LOCAL As Integer = 4
    Public Const USER_RIGHTS_NORMAL As Integer = 8

    Public Const VIEW_EVENTS_PAGE As Integer = 1
    Public Const VIEW_COUNTERS_PAGE As Integer = 2
    Public Const VIEW_LOG_PAGE As Integer = 4
    Public Const VIEW_CAMERAS_PAGE As Integer = 8
    Public Const VIEW_DEVICE_PAGE_CONTROL As Integer = 16
    Public Const VIEW_PLUGINMANAGEMENT_PAGE As Integer = 32
End Module

''' <summary>
''' Rights a page asks for (bits of Users.Rights).
''' </summary>
Public Enum ePAGE_ACCESS_LEVEL As Integer
    GUEST = 1
    SYSTEM_ADMINISTRATOR = 2
    LOCAL = 4
    NORMAL = 8
    DEVICE_CONTROL = 10
End Enum

Public Enum eUserAccessMode As Integer
    View = 15
    Modify = 10
End Enum

Public Class Enums_HSSharedFunctions
    Public Enum EUserRights As Integer
        Rights_Monitor_Only = 1
    End Enum
End Class

Partial Module Global_Utils

    ''' <summary>
    ''' True when the user (else the current user) has one of the rights bits asked for.
    ''' </summary>
    Public Function CheckUserAccess(ByVal rights As Integer, Optional ByVal user As String = "") As Boolean
        Dim u As Scheduler.Users = gCurrentUserObj
        If Not StringIsNullOrEmpty(user) Then u = TryCast(UserList(user), Scheduler.Users)
        If u Is Nothing AndAlso Not StringIsNullOrEmpty(user) Then
            For Each de As DictionaryEntry In UserList
                If String.Equals(CType(de.Value, Scheduler.Users).username, user, StringComparison.OrdinalIgnoreCase) Then u = de.Value
            Next
        End If
        If u Is Nothing Then Return False
        Return (u.Rights And rights) <> 0
    End Function

    ''' <summary>
    ''' A device's user list is "Any" or user names joined with "|".
    ''' </summary>
    Public Function CheckUserHasAccess(ByVal user As String, ByVal sUserAccess As String) As Boolean
        If StringIsNullOrEmpty(sUserAccess) Then Return True
        For Each s As String In sUserAccess.Split("|"c)
            If String.Equals(s.Trim, "Any", StringComparison.OrdinalIgnoreCase) Then Return True
            If user IsNot Nothing AndAlso String.Equals(s.Trim, user.Trim, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

End Module

End Namespace
