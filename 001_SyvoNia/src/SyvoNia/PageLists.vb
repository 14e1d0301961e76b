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

End Module

End Namespace
