Option Strict Off
Option Explicit On


Imports System.Text

Namespace SyvoNia
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)> Partial Public Class clsVR
    'this class is instanced in the global Speech class as gLegacyVR
    'Locks and synchronized queue used to be thread-safe the class

    Public gLastVoiceCommand As String
    Public gLastVoiceCommandOriginal As String
    Public gLastVoiceCommandHost As String
    Public gLastVoiceCommandInstance As String
    Public gLastCommandSelected As String
    Public gCustomCommandsActive As Boolean
    Public gGotVREvents As Boolean = False
    Public gGotVREventsName As Boolean = False
    Public gGotVRDevices As Boolean = False
    Public gGotVRDimDevices As Boolean = False
    Private mHost As String
    Private mLastVRPhrase As String
    Private mGrammarRuleNames As String
    Private mGrammarCommand As String
    Public mPreviousGrammar As String
    Private mCustomGrammar As String
    Private mCustomGrammarID As Integer
    Public mDoIt As Boolean
    Private mLastCommand As String
    Private mLastCommandID As Integer
    Private mLastDeviceVR As String
    Private mLastEventName As String
    Private mGrammarRules As New System.Text.StringBuilder  'holds the grammar temporarily for building
    Private mCurrentCommand As String
    Private mAttentionString As String
    Private mAcknowledgeString As String
    Private mIgnoreString As String
    Private mIngoreAcknowledgeString As String

    Private RecognitionThread As System.Threading.Thread
    ''' <summary>
    ''' Each Set releases one waiting thread and then resets by itself.
    ''' </summary>
    Private MREV_Rec As New System.Threading.AutoResetEvent(False)  'used to trigger recognition queue
    Private RecognitionQueue As Queue

    Private RecognitionQueue_Real As New Queue
    Private DupeQueue As New Queue   'used to detect when we're getting the same voice command repeatedly due to poor grammar recognition values

    Private DupeWarningPresented As Boolean
    Private GrammarSaveLock As New Object

    Public Sub New(ByVal host As String)
        ' Producers and the recognition thread should use this synchronized wrapper, not
        ' RecognitionQueue_Real directly, so enqueue and dequeue stay serialized.
        RecognitionQueue = Queue.Synchronized(RecognitionQueue_Real)
        RecognitionThread = New System.Threading.Thread(AddressOf RecognitionProc)
        ' The host must not be Nothing, because ToUpper runs here. The timestamp keeps names of
        ' threads for the same host distinct.
        RecognitionThread.Name = "(System)_" & Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_Recognition " & host.ToUpper
        RecognitionThread.Start()
    End Sub

    ''' <summary>
    ''' This writes to the shared gLegacyVR instance, not Me, so the last command is global across
    ''' instances. The host and instance must not be Nothing, because Trim runs before the Try.
    ''' </summary>
    Public Sub SetLastVR(ByRef raw_phrase As String, ByRef parsed_phrase As String, ByRef id As Integer, ByRef host As String, ByRef instance As String)
        Dim vrr As HomeSeerAPI.clsLastVR
        Dim hi As String

        Global_Vars2.gLegacyVR.gLastVoiceCommand = raw_phrase
        Global_Vars2.gLegacyVR.gLastVoiceCommandOriginal = raw_phrase  'this one doesn't get blanked out if a voice action is entered
        Global_Vars2.gLegacyVR.gLastVoiceCommandHost = host.Trim.ToUpper
        Global_Vars2.gLegacyVR.gLastVoiceCommandInstance = instance.Trim.ToUpper

        If Global_Vars2.gLegacyVR.gLastVoiceCommandInstance Is Nothing Then Global_Vars2.gLegacyVR.gLastVoiceCommandInstance = "" 'added this check in case gLastVoiceCommandInstance is set to nothing
        If Global_Vars2.gLegacyVR.gLastVoiceCommandOriginal Is Nothing Then Global_Vars2.gLegacyVR.gLastVoiceCommandOriginal = "" 'added this check in case gLastVoiceCommandOriginal is set to nothing
        If Global_Vars2.gLegacyVR.gLastVoiceCommandHost Is Nothing Then Global_Vars2.gLegacyVR.gLastVoiceCommandHost = "" 'added this check in case gLastVoiceCommandHost is set to nothing
        If Global_Vars2.gLegacyVR.gLastVoiceCommand Is Nothing Then Global_Vars2.gLegacyVR.gLastVoiceCommand = "" 'added this check in case gLastVoiceCommand is set to nothing

        Try
            vrr = New HomeSeerAPI.clsLastVR
            vrr.Raw = raw_phrase
            vrr.Parsed = parsed_phrase
            ' The stored Host and Instance keep their original spacing and case; only the key is
            ' normalized.
            vrr.Host = host
            vrr.Instance = instance
            vrr.ID = id
            vrr.Time = Now

            ' The key is trimmed and upper-cased, so " den " with instance "1" gives "DEN:1". This
            ' keeps one record per host and instance pair.
            hi = host.Trim.ToUpper & ":" & instance.Trim.ToUpper

            ' The old record is removed and then the new one is added. Errors are swallowed, so a
            ' failed Add leaves no record for this key.
            If clsSpeech.colLastVR.ContainsKey(hi) Then
                Try
                    clsSpeech.colLastVR.Remove(hi)
                Catch ex As Exception
                End Try
            End If
            Try
                clsSpeech.colLastVR.Add(hi, vrr)
            Catch ex As Exception
            End Try


        Catch ex As Exception
        End Try

    End Sub
    Public Sub SetAttentionPhrases(ByVal attstr As String, attackstr As String, ignorestr As String, ignoreackstr As String)
        mAttentionString = attstr
        mAcknowledgeString = attackstr
        mIgnoreString = ignorestr
        mIngoreAcknowledgeString = ignoreackstr

        ' The menu is rebuilt right away so the new phrases take effect.
        BuildCommandMenu(False, False)

    End Sub

    Public Sub InitVoiceRec(ByRef hostname As String)

        mHost = hostname
        Me.gLastVoiceCommand = ""

        Try
            BuildCommandMenu(True, False)
        Catch ex As Exception
            ' Build errors are logged and not thrown. CreateVoiceCommands has no such catch.
            WriteMon("Error", "In InitVoiceRec BuildCommandMenu: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

    End Sub
    Public Sub CreateVoiceCommands()
        BuildCommandMenu(True, False)
    End Sub

    Public Sub Shutdown()

        Try
            RecognitionThread.Abort()
        Catch ex As Exception
            ' A failed abort is only logged, and shutdown continues.
            WriteMon("Warning", "Error attempting to abort existing recognition thread: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try


    End Sub

    Private Function ConvertNumberToDigit() As String

    End Function

End Class
End Namespace
