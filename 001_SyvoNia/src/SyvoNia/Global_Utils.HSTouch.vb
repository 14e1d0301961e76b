Namespace SyvoNia
Partial Module Global_Vars
    ''' <summary>
    ''' The touch server's in-process plug-in (HSTouchHSPI), set when the touch server starts.
    ''' </summary>
    Friend gHSTouchPlug As Scheduler.PluginHolder
End Module

Partial Module Global_Utils
    ''' <summary>
    ''' Speaks text into a wave file with the host's speech (the touch server plays it on its
    ''' clients). True when the file was written.
    ''' </summary>
    Public Function SpeakToFilelocal(ByVal Text As String, ByVal Voice As String, ByVal FileName As String) As Boolean
        Try
            If String.IsNullOrEmpty(FileName) OrElse gSpeech Is Nothing Then Return False
            If Voice Is Nothing Then Voice = ""
            gSpeech.SpeakToFile(Text, FileName, Voice)
            Return IO.File.Exists(FileName)
        Catch ex As Exception
            WriteMon("Speech", "Error speaking to file " & FileName & ": " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The bytes sent to a touch client; the text is encoded as received lines are decoded
    ''' (Encoding.Default).
    ''' </summary>
    Public Function StringToBytes(ByVal Data As String) As Byte()
        Return Text.Encoding.Default.GetBytes(Data)
    End Function
End Module
End Namespace

Namespace Scheduler.Util
''' <summary>
''' A user's rights as the touch server checks them at login: the user's rights bits (1 guest,
''' 2 admin, 4 local, 8 normal). Reserved is a user without rights.
''' </summary>
<Flags>
Public Enum UserRight As Integer
    Reserved = 0
    Guest = 1
    Admin = 2
    Local = 4
    Normal = 8
    ChangeConfig = 16
End Enum

Public Module UserRightLookup
    ''' <summary>
    ''' The rights of the named user, -1 when there is no such user.
    ''' </summary>
    Public Function GetUserRight(ByVal user As String) As UserRight
        For Each de As DictionaryEntry In SyvoNia.Global_Lists.UserList
            Dim u As Scheduler.Users = TryCast(de.Value, Scheduler.Users)
            If u IsNot Nothing AndAlso String.Equals(u.username, user, StringComparison.OrdinalIgnoreCase) Then Return CType(u.Rights, UserRight)
        Next
        Return CType(-1, UserRight)
    End Function
End Module
End Namespace
