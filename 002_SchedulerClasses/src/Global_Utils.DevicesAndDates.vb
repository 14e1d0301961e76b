' Helpers of the event and device model: strings and paths, the log and save calls handed to the
' server through the SyvoNiaEvents seam, the device list, and the date rules of the date/day trigger.
Imports System.Globalization
Imports HomeSeer.PluginSdk.Systems
Imports Scheduler.Classes

Namespace Global.Scheduler

''' <summary>
''' Bits of gDebug that turn on a debug log.
''' </summary>
<Flags>
Public Enum DebugFlags As Integer
    DF_EVENTS = 1
    DF_EMAIL = 2
    DF_CONDITIONS = 4
    DF_STATUS_CHANGES = 8
    DF_SCRIPTS = &H10
    DF_PI_CALLS = &H20
    DF_VR = &H40
    DF_TRACE = &H80
    DF_DATABASE = &H100
    dbDBI = &H100
    DF_SERVER = &H200
    DF_THREADPOOL = &H400
End Enum

Partial Public Module Global_Utils

    Private GenDevRefLock As New Object
    Public GenDevRef_LastUsed As Integer

    Public Function StringIsNullOrEmpty(ByVal s As String) As Boolean
        Return s Is Nothing OrElse s.Trim.Length = 0
    End Function

    ''' <summary>
    ''' The code builds Windows paths ("\"); on other systems they get the system's separator,
    ''' with doubled separators made single.
    ''' </summary>
    Public Function FixPath(ByVal sPath As String) As String
        If sPath Is Nothing Then Return ""
        If IO.Path.DirectorySeparatorChar = "\"c Then Return sPath
        sPath = sPath.Replace("\"c, IO.Path.DirectorySeparatorChar)
        Dim dbl As String = IO.Path.DirectorySeparatorChar & IO.Path.DirectorySeparatorChar
        Do While sPath.Contains(dbl)
            sPath = sPath.Replace(dbl, IO.Path.DirectorySeparatorChar)
        Loop
        Return sPath
    End Function

#Region "Handed to the server"

    Public Sub WriteMon(ByVal mtype As String, ByVal msg As String, Optional ByVal color As String = "", Optional ByVal Pri As Integer = 0, Optional ByVal sFrom As String = "HomeSeer", Optional ByVal ErrorCode As Integer = 0, Optional ByVal DoSetEvent As Boolean = True)
        SyvoNiaEvents.WriteMon(mtype, msg, color, Pri, sFrom, ErrorCode, DoSetEvent)
    End Sub

    Public Sub fDEBUG_EVENTS(ByVal txt As String)
        If (gDebug And DebugFlags.DF_EVENTS) <> 0 Then WriteMon("EVENT DEBUG", Format(Now, "HH:mm:ss:ffff") & ": " & txt)
    End Sub

    Public Sub fDEBUG_EMAIL(ByVal txt As String)
        If (gDebug And DebugFlags.DF_EMAIL) <> 0 Then WriteMon("EMAIL DEBUG", Format(Now, "HH:mm:ss:ffff") & ": " & txt)
    End Sub

    Public Sub fDEBUG_DATABASE(ByVal txt As String)
        If (gDebug And DebugFlags.DF_DATABASE) <> 0 Then WriteMon("DATABASE DEBUG", Format(Now, "HH:mm:ss:ffff") & ": " & txt)
    End Sub

    Public Sub SetConfigChangeEvent(ByVal cond_type As EConfigChangeTarget, ByVal id As Integer, ByVal dev_or_ev_ref As Integer, ByVal DAC As EConfigChangeAction, ByVal WhatChanged As String)
        SyvoNiaEvents.SetConfigChangeEvent(cond_type, id, dev_or_ev_ref, DAC, WhatChanged)
    End Sub

    Public Sub DoDBConfigItem(ByVal DoWhat As DBDoWhat, Optional ByVal SaveThis As Object = Nothing, Optional ByVal ref As Integer = 0)
        SyvoNiaEvents.DoDBConfigItem(DoWhat, SaveThis, ref)
    End Sub

    Public Sub SetDevValue(ByVal Ref As Integer, ByVal Value As Double, ByVal trigger_event As Boolean)
        SyvoNiaEvents.SetDevValue(Ref, Value, trigger_event)
    End Sub

    Public Sub SetDevValue(ByVal dv As DeviceClass, ByVal Value As Double, ByVal trigger_event As Boolean)
        If dv IsNot Nothing Then SyvoNiaEvents.SetDevValue(dv.HSRef, Value, trigger_event)
    End Sub

    ''' <summary>
    ''' Takes the device out of the device list and out of the devices associated with it, and has
    ''' the server save the list and tell its clients. False when the device is not in the list.
    ''' </summary>
    Public Function RemoveDeviceFromHomeSeer(ByRef dv As DeviceClass) As Boolean
        If dv Is Nothing Then Return False
        SyncLock DeviceListSL.SyncRoot
            If Not DeviceListSL.ContainsKey("K" & dv.HSRef.ToString) Then Return False
            DeviceListSL.Remove("K" & dv.HSRef.ToString)
        End SyncLock
        For Each r As Integer In dv.AssociatedDevices(Nothing)
            GetDeviceByRef(r)?.HSAssociatedDevice_Remove(dv.HSRef)
        Next
        SyvoNiaEvents.QueueDeviceSave(DBDoWhat.RemoveOneItem, dv)
        SyvoNiaEvents.SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Device, 0, dv.HSRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Delete, "")
        Return True
    End Function

    ''' <summary>
    ''' Sets the device's status string and has the server save it and tell its clients.
    ''' </summary>
    Public Sub SetDevString(ByVal dv As DeviceClass, ByVal s As String, Optional ByVal trigger_event As Boolean = True)
        If dv Is Nothing Then Exit Sub
        dv.HSdevString = s
        dv.NewDevString = s
        dv.HSLast_Change = Now
        SyvoNiaEvents.QueueDeviceSave(DBDoWhat.SaveOneItem, dv)
    End Sub

#End Region

#Region "Device list"

    Public Function GetDeviceByRef(ByVal ref As Integer) As DeviceClass
        Return TryCast(DeviceListSL("K" & ref.ToString), DeviceClass)
    End Function

    ''' <summary>
    ''' The device's name after its locations (Location2 first). IncludeRoot puts the name of the
    ''' device's parent before it, or gives the parent's name alone with RootOnly.
    ''' </summary>
    Public Function DeviceName(ByVal dv As DeviceClass, Optional ByVal IncludeRoot As Boolean = False, Optional ByVal RootOnly As Boolean = False, Optional ByVal ExcludeLocation As Boolean = False) As String
        If dv Is Nothing Then Return "(Device Not Found)"
        Dim sName As String = If(dv.HSName, "")
        If IncludeRoot Then
            Dim p As DeviceClass = dv.HSGetParent
            If p IsNot Nothing Then sName = If(RootOnly, p.HSName, p.HSName & " " & sName)
        End If
        If Not ExcludeLocation Then
            For Each sLoc As String In {dv.HSLocation, dv.HSLocation2}
                If Not StringIsNullOrEmpty(sLoc) Then sName = sLoc.Trim & " " & sName
            Next
        End If
        Return sName.Trim
    End Function

    Public Function DeviceName(ByVal dvRef As Integer) As String
        Return DeviceName(GetDeviceByRef(dvRef))
    End Function

    ''' <summary>
    ''' A device reference that no device uses and that was not handed out before.
    ''' </summary>
    Public Function GenDevRef() As Integer
        SyncLock GenDevRefLock
            Dim r As Integer = GenDevRef_LastUsed
            SyncLock DeviceListSL.SyncRoot
                For Each dv As DeviceClass In DeviceListSL.Values
                    If dv IsNot Nothing AndAlso dv.HSRef > r Then r = dv.HSRef
                Next
            End SyncLock
            GenDevRef_LastUsed = r + 1
            Return GenDevRef_LastUsed
        End SyncLock
    End Function

    ''' <summary>
    ''' Adds a device (Add), empties the list (Clear), or returns an enumeration of the devices:
    ''' all of them, or the root and standalone devices for Root.
    ''' </summary>
    Public Function DV_Request(ByVal Request As DeviceList_Request, Optional ByVal arg As Object = "") As Object
        Select Case Request
            Case DeviceList_Request.Add_Device
                Dim dv As DeviceClass = TryCast(arg, DeviceClass)
                If dv Is Nothing Then Return False
                If dv.HSRef < 1 Then dv.HSRef = GenDevRef()
                DeviceListSL("K" & dv.HSRef.ToString) = dv
                Return True
            Case DeviceList_Request.clear
                DeviceListSL.Clear()
                Return True
            Case DeviceList_Request.root_devices_for_main_page
                Return New clsDeviceEnumeration(Function(dv) dv.HSRelationshipRaw <> HomeSeerAPI.Enums.eRelationship.Child AndAlso dv.HSRelationshipRaw <> HomeSeerAPI.Enums.eRelationship.Feature)
            Case Else
                Return New clsDeviceEnumeration(Nothing)
        End Select
    End Function

#End Region

    ''' <summary>
    ''' The speaker clients that are connected.
    ''' </summary>
    Public Function GetSpeakerClientList() As List(Of clsSpeakerClientInfo)
        SyncLock SpeakerClientList
            Return New List(Of clsSpeakerClientInfo)(SpeakerClientList)
        End SyncLock
    End Function

#Region "Date rules"

    ''' <summary>
    ''' The FIRST to FIFTH or LAST given weekday of the month of dtMonth; Date.MinValue when the
    ''' month has no fifth one.
    ''' </summary>
    Public Function GetSpecialDay_Real(ByVal DOW As Integer, ByVal DayType As enumDAY_IS_TYPE, ByVal dtMonth As Date, ByVal bDummy As Boolean) As Date
        Dim first As New Date(dtMonth.Year, dtMonth.Month, 1)
        If DayType = enumDAY_IS_TYPE.LAST Then
            Dim last As Date = first.AddMonths(1).AddDays(-1)
            Return last.AddDays(-((CInt(last.DayOfWeek) - DOW + 7) Mod 7))
        End If
        Dim d As Date = first.AddDays((DOW - CInt(first.DayOfWeek) + 7) Mod 7).AddDays(7 * (CInt(DayType) - 1))
        If d.Month <> first.Month Then Return Date.MinValue
        Return d
    End Function

    ''' <summary>
    ''' Whether the day of the month is even or odd.
    ''' </summary>
    Public Function EvenOddMonth_Real(ByVal dt As Date) As enumDAY_EvenOdd
        Return If(dt.Day Mod 2 = 0, enumDAY_EvenOdd.Even, enumDAY_EvenOdd.Odd)
    End Function

    ''' <summary>
    ''' Whether the day of the year is even or odd.
    ''' </summary>
    Public Function EvenOddDay_Real(ByVal dt As Date) As enumDAY_EvenOdd
        Return If(dt.DayOfYear Mod 2 = 0, enumDAY_EvenOdd.Even, enumDAY_EvenOdd.Odd)
    End Function

    ''' <summary>
    ''' The week of the year, weeks starting on FirstDay (0 = Sunday).
    ''' </summary>
    Public Function WeekNumber_Real(ByVal dt As Date, ByVal FirstDay As Integer) As Integer
        Return CultureInfo.CurrentCulture.Calendar.GetWeekOfYear(dt, CalendarWeekRule.FirstDay, CType(FirstDay, DayOfWeek))
    End Function

    ''' <summary>
    ''' The Monday-to-Friday days from dt1 to dt2, both counted.
    ''' </summary>
    Public Function WeekDays_Real(ByVal dt1 As Date, ByVal dt2 As Date) As Integer
        Dim n As Integer = 0
        Dim d As Date = dt1.Date
        Do While d <= dt2.Date
            If d.DayOfWeek <> DayOfWeek.Saturday AndAlso d.DayOfWeek <> DayOfWeek.Sunday Then n += 1
            d = d.AddDays(1)
        Loop
        Return n
    End Function

    ''' <summary>
    ''' The Saturdays and Sundays from dt1 to dt2, both counted.
    ''' </summary>
    Public Function WeekEndDays_Real(ByVal dt1 As Date, ByVal dt2 As Date) As Integer
        Return CInt((dt2.Date - dt1.Date).TotalDays) + 1 - WeekDays_Real(dt1, dt2)
    End Function

    Public Function DaysLeftInYear_Real() As Integer
        Return New Date(Today.Year, 12, 31).Subtract(Today).Days
    End Function

    Public Function DaysLeftInMonth_Real() As Integer
        Return Date.DaysInMonth(Today.Year, Today.Month) - Today.Day
    End Function

    Public Function WeeksLeftInYear_Real(ByVal FirstDay As Integer) As Integer
        Return WeekNumber_Real(New Date(Today.Year, 12, 31), FirstDay) - WeekNumber_Real(Today, FirstDay)
    End Function

    ''' <summary>
    ''' A date typed with "*" for its day, month or year (in the order of the short date pattern)
    ''' gets today's day, month or year there.
    ''' </summary>
    Public Function DateStringReplaceWildcards(ByVal sDate As String) As String
        If StringIsNullOrEmpty(sDate) OrElse Not sDate.Contains("*") Then Return sDate
        Dim sep As String = CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator
        Dim order() As String = CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.Split(sep.ToCharArray, StringSplitOptions.RemoveEmptyEntries)
        Dim parts() As String = sDate.Split(sep.ToCharArray)
        For i As Integer = 0 To Math.Min(parts.Length, order.Length) - 1
            If parts(i).Trim <> "*" Then Continue For
            Select Case order(i).Trim.ToLower()(0)
                Case "d"c : parts(i) = Today.Day.ToString
                Case "m"c : parts(i) = Today.Month.ToString
                Case "y"c : parts(i) = Today.Year.ToString
            End Select
        Next
        Return String.Join(sep, parts)
    End Function

    ''' <summary>
    ''' A stored date in the short date form of this system (wildcards replaced when asked); text
    ''' that is not a date comes back unchanged.
    ''' </summary>
    Public Function DateStringDisplayFormat(ByVal sDate As String, ByVal ReplaceWildcards As Boolean) As String
        If StringIsNullOrEmpty(sDate) Then Return sDate
        Dim s As String = If(ReplaceWildcards, DateStringReplaceWildcards(sDate.Trim), sDate.Trim)
        Dim d As Date
        If Date.TryParse(s, d) Then Return d.ToShortDateString
        Return s
    End Function

#End Region

End Module

End Namespace
