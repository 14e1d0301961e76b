Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Namespace SyvoNia
''' <summary>
''' Small conversions the pages and the energy database call on enum values.
''' </summary>
Module EnumExtensions

    <Extension()>
    Public Function ToInt(ByVal value As [Enum]) As Integer
        Return Convert.ToInt32(value)
    End Function

    ''' <summary>
    ''' The member's Description attribute, or its name when it has none.
    ''' </summary>
    <Extension()>
    Public Function Description(ByVal value As [Enum]) As String
        Dim fi = value.GetType().GetField(value.ToString())
        If fi IsNot Nothing Then
            Dim attr = CType(Attribute.GetCustomAttribute(fi, GetType(DescriptionAttribute)), DescriptionAttribute)
            If attr IsNot Nothing Then Return attr.Description
        End If
        Return value.ToString()
    End Function

    ''' <summary>
    ''' Length of one interval in seconds (months 30 days, quarters 91, years 365).
    ''' </summary>
    <Extension()>
    Public Function ToSeconds(ByVal value As DateInterval) As Integer
        Select Case value
            Case DateInterval.Second
                Return 1
            Case DateInterval.Minute
                Return 60
            Case DateInterval.Hour
                Return 3600
            Case DateInterval.Day, DateInterval.DayOfYear, DateInterval.Weekday
                Return 86400
            Case DateInterval.WeekOfYear
                Return 604800
            Case DateInterval.Month
                Return 2592000
            Case DateInterval.Quarter
                Return 7862400
            Case Else
                Return 31536000
        End Select
    End Function

End Module
End Namespace
