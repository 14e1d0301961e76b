Imports Newtonsoft.Json

''' <summary>
''' A named counter. A change marks New_Value_Set so that counter triggers see it; the trigger
''' check clears the mark. The plain forms mark only a change of value, the Always forms mark every call.
''' Its virtual device (DeviceRef, when there is one) takes each value.
''' </summary>
<Serializable()> Public Class clsCOUNTER
    Public CounterName As String = ""
    ''' <summary>The version of the saved form, written beside it in the legacy database.</summary>
    <JsonIgnore()> Public ReadOnly Property Version As Double = 1
    Public DeviceRef As Integer
    Public Value As Double
    <JsonIgnore()> Public New_Value_Set As Boolean

    Public Sub New()
    End Sub

    Public Sub New(Name As String)
        CounterName = Name
    End Sub

    Private Sub SetValue(NewValue As Double, Always As Boolean)
        If Always OrElse NewValue <> Value Then New_Value_Set = True
        Value = NewValue
        SyvoNiaEvents.SetDevValue(DeviceRef, Value, True)
    End Sub

    Public Sub Increment(Optional Amount As Double = 1)
        SetValue(Value + Amount, False)
    End Sub

    Public Sub Decrement(Optional Amount As Double = 1)
        SetValue(Value - Amount, False)
    End Sub

    Public Sub Reset(Optional ToValue As Double = 0)
        SetValue(ToValue, False)
    End Sub

    Public Sub IncrementAlways()
        SetValue(Value + 1, True)
    End Sub

    Public Sub DecrementAlways()
        SetValue(Value - 1, True)
    End Sub

    Public Sub ResetAlways()
        SetValue(0, True)
    End Sub

    Public Sub Clear_New_Value_Set()
        New_Value_Set = False
    End Sub
End Class
