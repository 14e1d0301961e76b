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
