Imports HomeSeerAPI
Imports HomeSeerAPI.VSVGPairs

''' <summary>
''' The value/status pairs of a device: what each value (or range) shows and which values a control
''' offers. A pair is a status pair, a control pair or both.
''' </summary>
<Serializable()> Public Class clsVSPairs
    Public Pairs As New List(Of VSPair)
    Public PairsProtected As Boolean

    Private Shared Function IsRole(p As VSPair, Role As ePairStatusControl) As Boolean
        Return Role = ePairStatusControl.Both OrElse p.ControlStatus = Role OrElse p.ControlStatus = ePairStatusControl.Both
    End Function

    ''' <summary>
    ''' Adds the pair; a pair of the same value and role is replaced.
    ''' </summary>
    Public Function SetValue(Pair As VSPair) As Boolean
        If Pair Is Nothing Then Return False
        SyncLock Pairs
            Pairs.RemoveAll(Function(p) p.PairType = Pair.PairType AndAlso p.Value = Pair.Value AndAlso p.ControlStatus = Pair.ControlStatus)
            Pairs.Add(Pair)
        End SyncLock
        Return True
    End Function

    Public Function GetAllPairs() As VSPair()
        SyncLock Pairs
            Return Pairs.ToArray
        End SyncLock
    End Function

    Public Function GetStatusPairs() As VSPair()
        SyncLock Pairs
            Return Pairs.Where(Function(p) IsRole(p, ePairStatusControl.Status)).ToArray
        End SyncLock
    End Function

    Public Function GetStatusOnlyPairs() As VSPair()
        SyncLock Pairs
            Return Pairs.Where(Function(p) p.ControlStatus = ePairStatusControl.Status).ToArray
        End SyncLock
    End Function

    Public Function GetControlPairs() As VSPair()
        SyncLock Pairs
            Return Pairs.Where(Function(p) IsRole(p, ePairStatusControl.Control)).ToArray
        End SyncLock
    End Function

    Public Function Count() As Integer
        Return Pairs.Count
    End Function

    Public Function CountStatus() As Integer
        Return GetStatusPairs.Length
    End Function

    Public Function CountControl() As Integer
        Return GetControlPairs.Length
    End Function

    ''' <summary>
    ''' The first pair of the role whose value or range holds Value, or Nothing.
    ''' </summary>
    Public Function GetPairByValue(Value As Double, Optional Role As ePairStatusControl = ePairStatusControl.Both) As VSPair
        SyncLock Pairs
            Return Pairs.FirstOrDefault(Function(p) IsRole(p, Role) AndAlso p.IsValueInPair(Value))
        End SyncLock
    End Function

    ''' <summary>
    ''' What the control of a value is used for (on, off, dim, ...), Not_Specified when no control
    ''' pair holds it.
    ''' </summary>
    Public Function GetControlUse(Value As Double) As ePairControlUse
        Dim p As VSPair = GetPairByValue(Value, ePairStatusControl.Control)
        Return If(p Is Nothing, ePairControlUse.Not_Specified, p.ControlUse)
    End Function

    ''' <summary>
    ''' The status text of a value, "" when no status pair holds it.
    ''' </summary>
    Public Function GetString(Value As Double, ScaleText As String, AdditionalData As String()) As String
        Dim p As VSPair = GetPairByValue(Value, ePairStatusControl.Status)
        If p Is Nothing Then Return ""
        Return p.GetPairString(Value, ScaleText, AdditionalData)
    End Function

    ''' <summary>
    ''' The label a control shows for a value, "" when no control pair holds it.
    ''' </summary>
    Public Function GetStringControl(Value As Double, ScaleText As String, AdditionalData As String()) As String
        Dim p As VSPair = GetPairByValue(Value, ePairStatusControl.Control)
        If p Is Nothing Then Return ""
        Return p.GetPairString(Value, ScaleText, AdditionalData)
    End Function

    ''' <summary>
    ''' Removes the pairs of the value that pass Test; True when any was removed.
    ''' </summary>
    Private Function ClearWhere(Value As Double, Test As Func(Of VSPair, Boolean)) As Boolean
        SyncLock Pairs
            Return Pairs.RemoveAll(Function(p) p.Value = Value AndAlso Test(p)) > 0
        End SyncLock
    End Function

    Public Function ClearValue(Value As Double) As Boolean
        Return ClearWhere(Value, Function(p) True)
    End Function

    Public Function ClearStatusOnlyValue(Value As Double) As Boolean
        Return ClearWhere(Value, Function(p) p.ControlStatus = ePairStatusControl.Status)
    End Function

    Public Function ClearControlOnlyValue(Value As Double) As Boolean
        Return ClearWhere(Value, Function(p) p.ControlStatus = ePairStatusControl.Control)
    End Function

    Public Function ClearBothOnlyValue(Value As Double) As Boolean
        Return ClearWhere(Value, Function(p) p.ControlStatus = ePairStatusControl.Both)
    End Function

    Public Sub ClearAll()
        SyncLock Pairs
            Pairs.Clear()
        End SyncLock
    End Sub

    Public Function ChangePairStatusControl(Existing As VSPair, NewType As ePairStatusControl) As Boolean
        If Existing Is Nothing Then Return False
        Existing.ControlStatus = NewType
        Return True
    End Function
End Class

''' <summary>
''' The value/graphic pairs of a device: the image shown for each value or range.
''' </summary>
<Serializable()> Public Class clsVGPairs
    Public Pairs As New List(Of VGPair)
    Public PairsProtected As Boolean

    ''' <summary>
    ''' Adds the pair; a pair of the same value is replaced.
    ''' </summary>
    Public Function SetValue(Pair As VGPair) As Boolean
        If Pair Is Nothing Then Return False
        SyncLock Pairs
            Pairs.RemoveAll(Function(p) p.PairType = Pair.PairType AndAlso p.Value = Pair.Value)
            Pairs.Add(Pair)
        End SyncLock
        Return True
    End Function

    Public Function GetAllPairs() As VGPair()
        SyncLock Pairs
            Return Pairs.ToArray
        End SyncLock
    End Function

    Public Function Count() As Integer
        Return Pairs.Count
    End Function

    Public Function GetPairByValue(Value As Double) As VGPair
        SyncLock Pairs
            Return Pairs.FirstOrDefault(Function(p) p.IsValueInPair(Value))
        End SyncLock
    End Function

    ''' <summary>
    ''' The image for a value, "" when no pair holds it.
    ''' </summary>
    Public Function GetGraphic(Value As Double) As String
        Dim p As VGPair = GetPairByValue(Value)
        Return If(p Is Nothing, "", p.GetGraphic(Value))
    End Function

    Public Function ClearValue(Value As Double) As Boolean
        SyncLock Pairs
            Return Pairs.RemoveAll(Function(p) p.Value = Value) > 0
        End SyncLock
    End Function

    Public Sub ClearAll()
        SyncLock Pairs
            Pairs.Clear()
        End SyncLock
    End Sub
End Class
