' Helpers of the application object declared nowhere: device look-ups by address and code, and the date rules of its calendar calls.
Namespace SyvoNia
Partial Module Global_Utils
    ''' <summary>The first device (by ref) with this address, or Nothing.</summary>
    Public Function GetDeviceByAddress(ByVal sAddress As String) As Scheduler.Classes.DeviceClass
        SyncLock Scheduler.Global_Lists.DeviceListSL.SyncRoot
            For Each dv As Scheduler.Classes.DeviceClass In Scheduler.Global_Lists.DeviceListSL.Values
                If dv IsNot Nothing AndAlso dv.HSAddress = sAddress Then Return dv
            Next
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>The first device (by ref) with this code, or Nothing.</summary>
    Public Function GetDeviceByCode(ByVal sCode As String) As Scheduler.Classes.DeviceClass
        SyncLock Scheduler.Global_Lists.DeviceListSL.SyncRoot
            For Each dv As Scheduler.Classes.DeviceClass In Scheduler.Global_Lists.DeviceListSL.Values
                If dv IsNot Nothing AndAlso dv.HSCode = sCode Then Return dv
            Next
        End SyncLock
        Return Nothing
    End Function
End Module
End Namespace

Namespace SyvoNia
Partial Module Global_Utils
    Public Function DaysInMonth_Real(ByVal inDate As Date) As Integer
        Return Date.DaysInMonth(inDate.Year, inDate.Month)
    End Function

    ''' <summary>Whether inDate is the FIRST to FIFTH or LAST given weekday of the month of ForMonth.</summary>
    Public Function IsSpecialDay_Real(ByVal inDate As Date, ByVal DOW As DayOfWeek, ByVal inst As HomeSeerAPI.CD_DAY_IS_TYPE, ByVal ForMonth As Date) As Boolean
        Return inDate.Date = Scheduler.Global_Utils.GetSpecialDay_Real(CInt(DOW), CType(CInt(inst), Scheduler.Classes.enumDAY_IS_TYPE), ForMonth, False).Date
    End Function

    Public Function IsWeekend_Real(ByVal inDate As Date) As Boolean
        Return inDate.DayOfWeek = DayOfWeek.Saturday OrElse inDate.DayOfWeek = DayOfWeek.Sunday
    End Function

    Public Function IsWeekday_Real(ByVal inDate As Date) As Boolean
        Return Not IsWeekend_Real(inDate)
    End Function

    ''' <summary>The last Monday-to-Friday day of the month of ForMonth.</summary>
    Public Function GetLastWeekday_Real(ByVal ForMonth As Date) As Date
        Dim d As New Date(ForMonth.Year, ForMonth.Month, Date.DaysInMonth(ForMonth.Year, ForMonth.Month))
        Do While IsWeekend_Real(d)
            d = d.AddDays(-1)
        Loop
        Return d
    End Function

    ''' <summary>
    ''' The next new and full moon after dtStart, the days into the current cycle and the name of the
    ''' phase (the eight phases of the moon-phase trigger).
    ''' </summary>
    Public Sub Moon_Real(ByVal dtStart As Date, ByRef NMoon As Date, ByRef FMoon As Date, ByRef CurCycle As Double, ByRef Desc As String)
        Const SynodicMonth As Double = 29.530588853
        Dim names() As String = {"New Moon", "Waxing Crescent", "First Quarter", "Waxing Gibbous", "Full Moon", "Waning Gibbous", "Last Quarter", "Waning Crescent"}
        CurCycle = Scheduler.Classes.EvTrig_MOON_PHASE.MoonAge(dtStart)
        NMoon = dtStart.AddDays(SynodicMonth - CurCycle)
        FMoon = dtStart.AddDays(If(CurCycle < SynodicMonth / 2, SynodicMonth / 2 - CurCycle, SynodicMonth * 1.5 - CurCycle))
        Desc = names(Scheduler.Classes.EvTrig_MOON_PHASE.MoonPhase(dtStart) - 1)
    End Sub
End Module
End Namespace

Namespace SyvoNia
Partial Module Global_Utils
    ''' <summary>
    ''' Fetches an image from http://host:port/page (host may carry its scheme). With a file name it is saved there (under the
    ''' install root when the name is relative). Gives the image when ReturnImage is set, else "" or the error.
    ''' </summary>
    Public Function GetURLImageReal(ByVal host_str As String, ByVal page As String, ByVal port As Integer, ByVal ReturnImage As Boolean, ByVal filename As String) As Object
        Try
            Dim url As String = If(host_str.Contains("://"), host_str, "http://" & host_str)
            If port > 0 AndAlso port <> 80 Then url &= ":" & port.ToString
            url &= "/" & page.TrimStart("/"c)
            Dim data() As Byte
            Using wc As New System.Net.WebClient
                data = wc.DownloadData(url)
            End Using
            If Not String.IsNullOrEmpty(filename) Then
                If Not System.IO.Path.IsPathRooted(filename) Then filename = Scheduler.Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\" & filename)
                System.IO.File.WriteAllBytes(filename, data)
            End If
            If ReturnImage Then Return System.Drawing.Image.FromStream(New System.IO.MemoryStream(data))
            Return ""
        Catch ex As Exception
            WriteMon("Warning", "Getting image from " & host_str & " " & page & ": " & ex.Message)
            If ReturnImage Then Return Nothing
            Return "Error: " & ex.Message
        End Try
    End Function
End Module

''' <summary>An ICMP echo to a host, as the application object's ping uses it.</summary>
Public Module ICMP_Packet
    Public Class CPing
        Public HostName As String = ""
        Public Timeout As Integer = 1000
        Private addr As System.Net.IPAddress

        ''' <summary>Resolves the host; False when it can't be found.</summary>
        Public Function Open() As Boolean
            Try
                If Not System.Net.IPAddress.TryParse(HostName, addr) Then addr = System.Net.Dns.GetHostAddresses(HostName)(0)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>True (-1) when the host answers.</summary>
        Public Function Ping() As Integer
            Using p As New System.Net.NetworkInformation.Ping
                Return CInt(p.Send(addr, Timeout).Status = System.Net.NetworkInformation.IPStatus.Success)
            End Using
        End Function
    End Class
End Module
End Namespace
