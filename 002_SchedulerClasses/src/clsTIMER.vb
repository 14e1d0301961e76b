''' <summary>
''' A named stopwatch: the time it has run, kept across stops, resumes and resets.
''' </summary>
<Serializable()> Public Class clsTIMER
    Public TimerName As String = ""
    ''' <summary>The version of the saved form, written beside it in the legacy database.</summary>
    <Newtonsoft.Json.JsonIgnore()> Public ReadOnly Property Version As Double = 1
    Public DeviceRef As Integer
    Public Running As Boolean
    ''' <summary>When the timer last started or resumed.</summary>
    Public StartTime As Date
    ''' <summary>The time run before StartTime.</summary>
    Public Elapsed As TimeSpan

    Public Sub New()
    End Sub

    Public Sub New(Name As String)
        TimerName = Name
    End Sub

    Public Function T_Elapsed(TimeVal As Date) As TimeSpan
        If Running Then Return Elapsed + TimeVal.Subtract(StartTime)
        Return Elapsed
    End Function

    Public Function Value(TimeVal As Date) As TimeSpan
        Return T_Elapsed(TimeVal)
    End Function

    Public Sub T_Start_Restart(Optional TimeVal As Date = Nothing)
        If TimeVal = Nothing Then TimeVal = Now
        Elapsed = TimeSpan.Zero
        StartTime = TimeVal
        Running = True
    End Sub

    Public Sub T_Stop(Optional TimeVal As Date = Nothing)
        If TimeVal = Nothing Then TimeVal = Now
        Elapsed = T_Elapsed(TimeVal)
        Running = False
    End Sub

    Public Sub T_Resume(Optional TimeVal As Date = Nothing)
        If TimeVal = Nothing Then TimeVal = Now
        If Running Then Exit Sub
        StartTime = TimeVal
        Running = True
    End Sub

    Public Sub T_ResetTo(TS As TimeSpan, Optional TimeVal As Date = Nothing)
        If TimeVal = Nothing Then TimeVal = Now
        Elapsed = TS
        StartTime = TimeVal
    End Sub
End Class
