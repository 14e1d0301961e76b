' Lists the device and global-variable pages build on: a sorted list that keeps equal keys, and the kinds of global variable.
Imports Scheduler.Classes

Namespace SyvoNia

''' <summary>
''' Values sorted by a text key (case ignored); values with equal keys stay in the order they were added.
''' </summary>
Public Class MySortedListWDupes
    Private mKeys As New List(Of String)
    Private mValues As New List(Of Object)

    Public Sub Add(ByVal Key As String, ByVal Value As Object)
        If Key Is Nothing Then Key = ""
        Dim i As Integer = mKeys.Count
        While i > 0 AndAlso String.Compare(mKeys(i - 1), Key, True) > 0
            i -= 1
        End While
        mKeys.Insert(i, Key)
        mValues.Insert(i, Value)
    End Sub

    Public Function Count() As Integer
        Return mValues.Count
    End Function

    Public ReadOnly Property CountMinusOne As Integer
        Get
            Return mValues.Count - 1
        End Get
    End Property

    Public Function GetByIndex(ByVal index As Integer) As Object
        Return mValues(index)
    End Function

    Public Function GetKey(ByVal index As Integer) As String
        Return mKeys(index)
    End Function
End Class

Partial Module Global_Utils

    ''' <summary>
    ''' The kind of a global variable's value.
    ''' </summary>
    Public Function GlobalVariableType(ByVal obj As Object) As GlobalVariableTypes
        If obj Is Nothing Then Return GlobalVariableTypes.System_Object
        Select Case obj.GetType().Name
            Case "Boolean" : Return GlobalVariableTypes.System_Boolean
            Case "DateTime" : Return GlobalVariableTypes.System_DateTime
            Case "Object" : Return GlobalVariableTypes.System_Object
            Case "String" : Return GlobalVariableTypes.System_String
            Case "SByte" : Return GlobalVariableTypes.System_SByte
            Case "Byte" : Return GlobalVariableTypes.System_Byte
            Case "Int16" : Return GlobalVariableTypes.System_Short
            Case "UInt16" : Return GlobalVariableTypes.System_UShort
            Case "Int32" : Return GlobalVariableTypes.System_Integer
            Case "UInt32" : Return GlobalVariableTypes.System_UInteger
            Case "Int64" : Return GlobalVariableTypes.System_Long
            Case "UInt64" : Return GlobalVariableTypes.System_ULong
            Case "Single" : Return GlobalVariableTypes.System_Single
            Case "Double" : Return GlobalVariableTypes.System_Double
            Case "Decimal" : Return GlobalVariableTypes.System_Decimal
        End Select
        Return GlobalVariableTypes.Invalid
    End Function

    ''' <summary>
    ''' The kinds a new global variable may take, for the type drop list (name shown, number posted).
    ''' </summary>
    Public Function GlobalVariableTypesList() As HomeSeerAPI.Pair()
        Dim l As New List(Of HomeSeerAPI.Pair)
        For Each t As GlobalVariableTypes In [Enum].GetValues(GetType(GlobalVariableTypes))
            If t = GlobalVariableTypes.Invalid Then Continue For
            Dim p As New HomeSeerAPI.Pair
            p.Name = t.ToString.Replace("System_", "")
            p.Value = CInt(t).ToString
            l.Add(p)
        Next
        Return l.ToArray
    End Function

    ''' <summary>
    ''' The kind of a global variable's value as the page shows it (Integer, String, ...).
    ''' </summary>
    Public Function GlobalVariableTypeName(ByVal obj As Object) As String
        Return GlobalVariableType(obj).ToString.Replace("System_", "")
    End Function

    ''' <summary>
    ''' The timers page's box for a new timer (posted as NewTimer plus id) with its add button.
    ''' </summary>
    Friend Function TimerOverlay(ByVal id As String, ByVal label As String, ByVal PageName As String, ByVal submit As Boolean) As String
        Return NewNameBox("NewTimer" & id, If(StringIsNullOrEmpty(label), "New Timer", label), PageName, submit)
    End Function

    Friend Function CounterOverlay(ByVal id As String, ByVal label As String, ByVal PageName As String, ByVal submit As Boolean) As String
        Return NewNameBox("NewCounter" & id, If(StringIsNullOrEmpty(label), "New Counter", label), PageName, submit)
    End Function

    Private Function NewNameBox(ByVal name As String, ByVal label As String, ByVal PageName As String, ByVal submit As Boolean) As String
        Dim tb As New clsJQuery.jqTextBox(name, "text", "", PageName, 30, submit)
        Dim bt As New clsJQuery.jqButton(name & "_add", "Add", PageName, submit)
        Return label & ": " & tb.Build & bt.Build & "<br>" & vbCrLf
    End Function

    ''' <summary>
    ''' The line number of the last error (Err.Erl), for the pages' error messages.
    ''' </summary>
    Public Function Erl() As Integer
        Return Microsoft.VisualBasic.Information.Erl
    End Function

    Public Function IsVBNetScript(ByVal scr As String) As Boolean
        Return ScriptExt(scr) = ".vb"
    End Function

    Public Function IsCSharpScript(ByVal scr As String) As Boolean
        Return ScriptExt(scr) = ".cs"
    End Function

    ' The extension of a script name, its parameters ("name.vb(""Main"",...)") cut off.
    Private Function ScriptExt(ByVal scr As String) As String
        If StringIsNullOrEmpty(scr) Then Return ""
        scr = scr.Trim
        If scr.Contains("(") Then scr = scr.Substring(0, scr.IndexOf("("))
        Try
            Return IO.Path.GetExtension(scr.Trim).ToLower
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The value rounded to the decimals of the device's range pair for it (unchanged when it has none).
    ''' </summary>
    Public Function SetDecPlacesForDouble(ByVal dvRef As Integer, ByVal Value As Double) As Double
        Dim dv As DeviceClass = GetDeviceByRef(dvRef)
        If dv Is Nothing OrElse dv.VSPairs Is Nothing Then Return Value
        Dim vs As HomeSeerAPI.VSVGPairs.VSPair = dv.VSPairs.GetPairByValue(Value)
        If vs Is Nothing OrElse vs.PairType <> HomeSeerAPI.VSVGPairs.VSVGPairType.Range Then Return Value
        Return Math.Round(Value, Math.Max(0, Math.Min(15, vs.RangeStatusDecimals)))
    End Function

    ''' <summary>
    ''' The values a range control's drop list offers: each whole value from start to end.
    ''' </summary>
    Public Function DropListRangeCalculator(ByVal RangeStart As Double, ByVal RangeEnd As Double, ByVal Divisor As Double) As Double()
        Dim l As New List(Of Double)
        For v As Double = Math.Ceiling(RangeStart) To RangeEnd
            l.Add(v)
        Next
        Return l.ToArray
    End Function

    ''' <summary>
    ''' Sets a device's value from a control; with DoUpdate the change is committed and its triggers run.
    ''' </summary>
    Public Sub UpdateValueMarkChange(ByVal dv As DeviceClass, ByVal Value As Double, ByVal DoUpdate As Boolean)
        If dv Is Nothing Then Exit Sub
        SetDevValue(dv, Value, DoUpdate)
    End Sub

    ''' <summary>
    ''' True when a device of that name stands in those locations (case ignored).
    ''' </summary>
    Public Function DeviceExistsLocationName(ByVal Location As String, ByVal Location2 As String, ByVal Name As String) As Boolean
        SyncLock DeviceListSync.SyncRoot
            For Each dc As DeviceClass In DeviceListSync.Values
                If dc Is Nothing Then Continue For
                If String.Equals(dc.HSName, Name, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(dc.HSLocation, Location, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(dc.HSLocation2, Location2, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
        End SyncLock
        Return False
    End Function

End Module

''' <summary>
''' The user kind CheckUserAccess tests for the device list's hidden devices (administrators see them).
''' </summary>
Public Enum UserAccess_Admin_Rankings As Integer
    DevicesPage = 2
End Enum

End Namespace
