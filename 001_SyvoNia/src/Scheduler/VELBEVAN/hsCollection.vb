Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports SyvoNia

Namespace Scheduler.VELBEVAN
    ''' <summary>
    ''' Values by key, saved with an event's action (BinaryFormatter). Add(value, key) replaces
    ''' the value a key already has.
    ''' </summary>
    <Serializable()>
    Public Class hsCollection
        Private ReadOnly Values As New Dictionary(Of String, Object)

        Public Sub Add(ByVal value As Object, ByVal key As String)
            Values(key) = value
        End Sub

        Default Public Property Item(ByVal key As String) As Object
            Get
                Dim v As Object = Nothing
                Values.TryGetValue(key, v)
                Return v
            End Get
            Set(ByVal value As Object)
                Values(key) = value
            End Set
        End Property

        Public ReadOnly Property Keys As ICollection(Of String)
            Get
                Return Values.Keys
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Values.Count
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The fields of one touch-panel action of an event.
    ''' </summary>
    <Serializable()>
    Public Class action
        Inherits hsCollection
    End Class

    Partial Public Module Module1
        Public Const vbStx As String = Chr(2)

        ''' <summary>
        ''' The numbers of the touch clients' player commands (playercommand).
        ''' </summary>
        Public Enum music_commands
            PLAY = 1
            PAUSE = 2
            PLAYIFPAUSED = 3
            [STOP] = 4
            [NEXT] = 5
            PREV = 6
            START = 7
            VOLUP = 8
            VOLDN = 9
            MUTE = 10
            UNMUTE = 11
            SHUFFLE = 12
            SHUFFLE_MODE = 13
            REPEAT_MODE = 14
            VOL = 15
            TRACK_TITLE = 16
            TRACK_POSITION = 17
            ADD_TRACK = 18
            CLEAR_CURRENT_PLAYLIST = 19
            INPUTSOURCE = 20
        End Enum

        ''' <summary>
        ''' The touch server logs through the server's log (with its device and event arguments);
        ''' unqualified calls in the Scheduler namespace would otherwise reach the model's shorter
        ''' one.
        ''' </summary>
        Public Sub WriteMon(ByVal mtype As String, ByVal msg As String, Optional ByVal color As String = "", Optional ByVal Pri As Integer = 0, Optional ByVal sFrom As String = "HomeSeer", Optional ByVal ErrorCode As Integer = 0, Optional ByVal DoSetEvent As Boolean = True, Optional ByVal DeviceID As Integer = 0, Optional ByVal EventID As Integer = 0)
            SyvoNia.Global_Utils.WriteMon(mtype, msg, color, Pri, sFrom, ErrorCode, DoSetEvent, DeviceID, EventID)
        End Sub

        ''' <summary>
        ''' Reads back an action saved by SerializeObject; the context names it in the log when the
        ''' data can't be read (the exception is passed on).
        ''' </summary>
        Public Sub DeSerializeObjectHST(ByRef bteIn() As Byte, ByRef ObjOut As Object, ByVal context As String)
            Try
                Using ms As New MemoryStream(bteIn)
                    ObjOut = New BinaryFormatter().Deserialize(ms)
                End Using
            Catch ex As Exception
                WriteDebug("Error reading saved action data " & context & ": " & ex.Message)
                Throw
            End Try
        End Sub
    End Module
End Namespace
