Imports System.IO
Imports System.Text
Imports System.Threading
Imports HomeSeer.PluginSdk
Imports HomeSeerAPI
Imports HSCF.Communication.ScsServices.Service
Imports SyvoNia
Imports Scheduler
Imports Scheduler.Classes
Imports HomeSeer.PluginSdk.Logging

Namespace Scheduler
Partial Public Class hsapplication
  Inherits ScsService
  Implements IHSApplication
  Implements IHsController

#Region "Private Structures"

  Public Structure IcmpPacket
    Public type_message As Byte ' icmp packet message type (1 byte)
    Public subCode_type As Byte ' icmp packet code (1 byte)
    Public complement_checkSum As UShort ' checksum ( set to zero before compute checksum)
    Public identifier As UShort ' identifier
    Public sequenceNumber As UShort ' sequence number
    Public data() As Byte ' this datafield must be previously initialized

    ''' <summary>
    ''' Initializes the packet
    ''' </summary>
    ''' <param name="type">type of message specified in the rfc</param>
    ''' <param name="subCode">subcode of message</param>
    ''' <param name="payload">array of bytes, which specifies the payload of message</param>
    Public Sub Initialize(type As Byte, subCode As Byte, payload As Byte())
      Dim i As Integer
      Dim pos As Integer = 0
      type_message = type
      subCode_type = subCode
      complement_checkSum = UShort.Parse("0")
      identifier = UShort.Parse("45")
      sequenceNumber = UShort.Parse("0")
      data = payload
      ' The checksum field is zero at this point, so the sum covers the header with an empty
      ' checksum. The bytes are read back as 16-bit words with the same BitConverter byte order
      ' that Serialize used to write them.
      Dim bmessage As Byte() = Serialize()
      Dim umessage(bmessage.Length \ 2 - 1) As UShort
      For i = 0 To umessage.Length - 1
        umessage(i) = BitConverter.ToUInt16(bmessage, pos)
        pos += 2
      Next
      ' Initialize must run after the payload is set. Size and Serialize both read data.Length and
      ' need data to be non-Nothing.
      complement_checkSum = MCheckSum.Calculate(umessage, umessage.Length)
    End Sub

    ''' <summary>
    ''' Computes the lenght of the packet
    ''' </summary>
    ''' <returns>An integer, which specifies the size of the packet</returns>
    Public Function Size() As Integer
      ' The header is 8 bytes: type 1, code 1, checksum 2, identifier 2 and sequence 2. A 32-byte
      ' payload gives 40.
      Return 8 + data.Length
    End Function

    ''' <summary>
    ''' Serializes the packet
    ''' </summary>
    ''' <returns>An array of bytes</returns>
    Public Function Serialize() As Byte()
      Dim byteCheckSum() As Byte
      Dim byteSequenceNumber() As Byte
      Dim byteIdentifier() As Byte

      byteSequenceNumber = BitConverter.GetBytes(sequenceNumber)
      byteCheckSum = BitConverter.GetBytes(complement_checkSum)
      byteIdentifier = BitConverter.GetBytes(identifier)

      Dim off As Integer = 0
      Dim dgram(Size() - 1) As Byte

      ' Set header and copy 2 bytes
      dgram(0) = type_message
      dgram(1) = subCode_type
      off += 2

      ' Set check sum
      Array.Copy(byteCheckSum, 0, dgram, off, 2)
      off += 2

      ' Set identifier
      Array.Copy(byteIdentifier, 0, dgram, off, 2)
      off += 2

      ' Set sequence Number
      Array.Copy(byteSequenceNumber, 0, dgram, off, 2)
      off += 2

      ' Copy data
      If (data.Length > 0) Then
        Dim byteData() As Byte
        byteData = data
        Array.Copy(byteData, 0, dgram, off, byteData.Length)
      End If
      Return dgram
    End Function

  End Structure

#End Region

#Region "Public Members"

  Public Delegate Sub dummyEventHandler()

  Public Sub WriteLogDetail(mType As String, Message As String, Color As String, Priority As Integer, mFrom As String, ErrorCode As Integer)
    'This sub writes one line to the event log

    Dim NoLog As New clsNoLog
    Dim tid As Integer

    If String.IsNullOrWhiteSpace(mFrom) Then mFrom = "Legacy-Plugin"

    Try
      tid = Thread.CurrentThread.ManagedThreadId
      ' Priority 1 messages are always written and bypass the per-thread suppression below.
      If Priority = 1 Then
        WriteMon(mType, Message, Color, Priority, mFrom, ErrorCode, True, 0, 0)
      ElseIf gcolNoLog.ContainsKey("K" & tid.ToString) Then
        NoLog = gcolNoLog.Item("K" & tid.ToString)
        If NoLog.bNoLog = False Then WriteMon(mType, Message, Color, Priority, mFrom, ErrorCode, True, 0, 0)
      Else
        WriteMon(mType, Message, Color, Priority, mFrom, ErrorCode, True, 0, 0)
      End If
    Catch ex As Exception
      WriteMon("Error", "Application WriteLogEX ThreadID: " & ex.Message, "", 0, mFrom, 0, True, 0, 0)
      ' If the lookup fails, the failure is logged and the original message is still written, so
      ' it is not lost.
      WriteMon(mType, Message, Color, Priority, mFrom, ErrorCode, True, 0, 0)
    End Try
  End Sub

  Public ReadOnly Property SolarNoon As Date Implements IHSApplication.SolarNoon, IHsController.SolarNoon
    Get
      On Error Resume Next

      Return gSolarNoon
    End Get
  End Property

  Public ReadOnly Property TimeZoneName As String

    Get
      On Error Resume Next

      Return gTimeZone
    End Get
  End Property

  Public ReadOnly Property Sunrise() As String
    Get
      On Error Resume Next

      Return gSunrise
    End Get
  End Property

  Public ReadOnly Property SunriseDt() As Date Implements IHSApplication.SunriseDt, IHsController.Sunrise
    Get
      On Error Resume Next

      Return gSunriseDt
    End Get
  End Property

  Public ReadOnly Property Sunset() As String
    Get
      On Error Resume Next

      Return gSunset
    End Get
  End Property

  Public ReadOnly Property SunsetDt() As Date Implements IHSApplication.SunsetDt, IHsController.Sunset
    Get
      On Error Resume Next

      Return gSunsetDt
    End Get
  End Property

  Public Function LocalTimeZone() As Integer
    'This returns the local time zone as an integer of the number of hours behind or ahead from GMT
    Return CurrentTimeZone()

  End Function

  Public Function DaysLeftInYear() As Integer 'This returns the number of days left in the year.
    Return DaysLeftInYear_Real()
  End Function

  Public Function DaysLeftInMonth() As Integer 'This returns the number of days left in the current month.
    Return DaysLeftInMonth_Real()
  End Function

  Public Function WeeksLeftInYear() As Integer 'This returns the number of weeks left in the year.
    Return WeeksLeftInYear_Real(0)
  End Function

  Public Function WeeksLeftInYearEx(ByVal WeekMode As Integer) As Integer Implements IHSApplication.WeeksLeftInYearEx
    Return WeeksLeftInYear_Real(WeekMode)
  End Function

  Public Function WeekNumber(ByVal inDate As Date) As Integer Implements IHSApplication.WeekNumber 'This returns the week number for the specified date.
    Return WeekNumber_Real(inDate, 0)
  End Function

  Public Function WeekNumberEx(ByVal inDate As Date, ByVal WeekMode As Integer) As Integer Implements IHSApplication.WeekNumberEx
    Return WeekNumber_Real(inDate, WeekMode)
  End Function

  Public Function DaysInMonth(ByVal inDate As Date) As Integer Implements IHSApplication.DaysInMonth
    'This function returns the number of days in the specified months.
    Return DaysInMonth_Real(inDate)

  End Function

  Public Function EvenOddDay(ByVal inDate As Date) As HomeSeerAPI.CD_DAY_EvenOdd Implements IHSApplication.EvenOddDay
    'This function returns whether the day is ODD (returns 1) or EVEN (returns 2).
    Return CType(EvenOddDay_Real(inDate), HomeSeerAPI.CD_DAY_EvenOdd)
  End Function

  Public Function EvenOddMonth(indate As Date) As HomeSeerAPI.CD_DAY_EvenOdd Implements IHSApplication.EvenOddMonth
    'This function returns whether the month is ODD (returns 1) or EVEN (returns 2).
    Return CType(EvenOddMonth_Real(indate), HomeSeerAPI.CD_DAY_EvenOdd)
  End Function

  Public Function IsSpecialDay(ByVal inDate As Date, ByVal DOW As DayOfWeek, ByVal inst As HomeSeerAPI.CD_DAY_IS_TYPE, ByVal ForMonth As Date) As Boolean Implements IHSApplication.IsSpecialDay
    Return IsSpecialDay_Real(inDate, DOW, inst, ForMonth)
  End Function ' This function returns whether the date is in the calculated result for the day of the week and instance in the month for the month of the ForMonth date.

  Public Function GetSpecialDay(ByVal DOW As DayOfWeek, ByVal inst As HomeSeerAPI.CD_DAY_IS_TYPE, ByVal ForMonth As Date, ByVal GetNext As Boolean) As Date Implements IHSApplication.GetSpecialDay
    Return GetSpecialDay_Real(DOW, inst, ForMonth, GetNext)
  End Function ' this strange function will return the first, last, or nth DOW  date for the month provided in ForMonth. put GetNext to false and it returns backwards instead of forwards.

  Public Function IsWeekend(ByVal inDate As Date) As Boolean Implements IHSApplication.IsWeekend
    Return IsWeekend_Real(inDate)
  End Function ' Is it Sunday or Saturday

  Public Function IsWeekday(ByVal inDate As Date) As Boolean Implements IHSApplication.IsWeekday
    Return IsWeekday_Real(inDate)
  End Function ' Is it Monday through Friday

  Public Function GetLastWeekday(ByVal ForMonth As Date) As Date Implements IHSApplication.GetLastWeekday
    Return GetLastWeekday_Real(ForMonth)
  End Function ' Returns the last weekday of the specified month

  Public Function WeekEndDays(ByVal dtStart As Date, ByVal dtEnd As Date) As Integer Implements IHSApplication.WeekEndDays
    Return WeekEndDays_Real(dtStart, dtEnd)
  End Function

  Public Function WeekDays(ByVal dtStart As Date, ByVal dtEnd As Date) As Integer Implements IHSApplication.WeekDays
    Return WeekDays_Real(dtStart, dtEnd)
  End Function

  Public Sub Moon(ByVal dtStart As Date, ByRef NMoon As Date, ByRef FMoon As Date, ByRef CurCycle As Double, ByRef Desc As String) Implements IHSApplication.Moon 'this gives info about the current moon phase
    Moon_Real(dtStart, NMoon, FMoon, CurCycle, Desc)
  End Sub

  Public Sub AddActionRunScript(ByVal ref As Integer, ByVal script As String, ByVal method As String, ByVal parms As String) Implements IHsController.AddActionRunScript, IHSApplication.AddActionRunScript
    Dim ev As EventClass
    Dim EA As EvACT_SCRIPT

    ev = EventManager.GetEvent(ref) ' get the event to add the action to.
    ' An unknown event ref is ignored and nothing is reported to the caller.
    If ev Is Nothing Then
      Exit Sub
    End If
    EA = New EvACT_SCRIPT
    ' The script name is taken relative to the scripts folder under the program path.
    EA.ScriptFileOnly = FixPath(gExePath & "\scripts\" & script)
    EA.ScriptMethod = method
    EA.ScriptParms = parms
    EA.evRef = ev.evRef
    EA.Action_Order = 0
    EA.script_single_instance = False
    ' make sure to get rid of any last run or conditions so this one can run
    Dim eas As EvAct_BASE()
    ' Only the first AT_LAST_RUN action is removed, because the loop exits after the first
    ' removal.
    If (ev.ConditionalActions(0).Count > 0) Then
      eas = ev.ConditionalActions(0).GetAll
      For Each act As EvAct_BASE In eas
        If act Is Nothing Then Continue For
        If act.Action_Type = ACTION_TYPE.AT_LAST_RUN Then
          ev.ConditionalActions(0).Remove(act.Action_Order)
          Exit For
        End If
      Next
    End If
    ev.ConditionalActions(0).Add(EA)
  End Sub

  Public Sub AddNotification(ByVal category As HomeSeerUtil.NotificationManager.NotificationCategory, Title As String, Message As String, AllowDupilcate As Boolean)
    gNotificationManager.AddNotification(category, Title, Message, AllowDupilcate)

  End Sub

  Public Function PluginLicenseMode(IfaceName As String) As HomeSeerAPI.Enums.REGISTRATION_MODES Implements HomeSeerAPI.IHSApplication.PluginLicenseMode
    Return clsRegister.GetRegistrationStatus(IfaceName, False, False, False, "")
  End Function

  Public Function TimerValue(TimerName As String) As TimeSpan Implements HomeSeerAPI.IHSApplication.TimerValue
    Dim tms As clsTIMER()

    tms = EventManager.GetTimers
    If tms IsNot Nothing Then
      If tms.Count > 0 Then
        ' find this timer
        For Each t As clsTIMER In tms
          If t Is Nothing Then Continue For
          ' The name match ignores case, and the first match wins. A Nothing TimerName throws at
          ' ToLower.
          If t.TimerName.ToLower = TimerName.ToLower Then
            Return t.T_Elapsed(Now)
          End If
        Next
      End If
    End If
    ' An unknown timer returns a zero TimeSpan, so the caller cannot tell it apart from a timer
    ' that has just restarted.
    Return New TimeSpan
  End Function

  Public Sub TimerReset(TimerName As String) Implements HomeSeerAPI.IHSApplication.TimerReset
    Dim tms As clsTIMER()

    tms = EventManager.GetTimers
    If tms IsNot Nothing Then
      If tms.Count > 0 Then
        ' find this timer
        For Each t As clsTIMER In tms
          If t Is Nothing Then Continue For
          If t.TimerName.ToLower = TimerName.ToLower Then
            t.T_Start_Restart(Now)
          End If
        Next
      End If
    End If
  End Sub

  Public Function CounterValue(ByVal CounterName As String) As Double Implements IHSApplication.CounterValue
    Dim Counters As clsCOUNTER()

    Counters = EventManager.GetCounters
    If Counters IsNot Nothing Then
      If Counters.Count > 0 Then
        ' find this Counter
        For Each C As clsCOUNTER In Counters
          If C Is Nothing Then Continue For
          If C.CounterName.ToLower = CounterName.ToLower Then
            Return C.Value
          End If
        Next
      End If
    End If
    ' An unknown counter returns 0, the same as a counter whose value is zero.
    Return 0
  End Function

  Public Sub CounterReset(ByVal CounterName As String) Implements IHSApplication.CounterReset
    Dim Counters As clsCOUNTER()
    Dim ETTE As clsEventTriggerEval_COUNTER
    Counters = EventManager.GetCounters
    If Counters IsNot Nothing Then
      If Counters.Count > 0 Then
        ' find this Counter
        For Each C As clsCOUNTER In Counters
          If C Is Nothing Then Continue For
          If C.CounterName.ToLower = CounterName.ToLower Then
            ' Only the first counter with a matching name is reset. The trigger check is queued
            ' after the change so it sees the new value.
            C.ResetAlways()
            ETTE = New clsEventTriggerEval_COUNTER
            ETTE.TimeVal = Now
            ' The caller's spelling of the name is queued, not the stored name.
            ETTE.CounterName = CounterName
            TriggerEvalEnqueue(ETTE, False)
            Exit For
          End If
        Next
      End If
    End If
  End Sub

  Public Sub CounterIncrement(ByVal CounterName As String) Implements IHSApplication.CounterIncrement
    Dim Counters As clsCOUNTER()
    Dim ETTE As clsEventTriggerEval_COUNTER

    Counters = EventManager.GetCounters
    If Counters IsNot Nothing Then
      If Counters.Count > 0 Then
        ' find this Counter
        For Each C As clsCOUNTER In Counters
          If C Is Nothing Then Continue For
          If C.CounterName.ToLower = CounterName.ToLower Then
            C.IncrementAlways()
            ETTE = New clsEventTriggerEval_COUNTER
            ETTE.TimeVal = Now
            ETTE.CounterName = CounterName
            TriggerEvalEnqueue(ETTE, False)
          End If
        Next
      End If
    End If

  End Sub

  Public Sub CounterDecrement(ByVal CounterName As String) Implements IHSApplication.CounterDecrement
    Dim Counters As clsCOUNTER()
    Dim ETTE As clsEventTriggerEval_COUNTER

    Counters = EventManager.GetCounters
    If Counters IsNot Nothing Then
      If Counters.Count > 0 Then
        ' find this Counter
        For Each C As clsCOUNTER In Counters
          If C Is Nothing Then Continue For
          If C.CounterName.ToLower = CounterName.ToLower Then
            C.DecrementAlways()
            ETTE = New clsEventTriggerEval_COUNTER
            ETTE.TimeVal = Now
            ETTE.CounterName = CounterName
            TriggerEvalEnqueue(ETTE, False)
          End If
        Next
      End If
    End If
  End Sub

  Public Function DeleteImageFile(ByVal DeleteFile As String) As Boolean Implements IHSApplication.DeleteImageFile
    'This function deletes the specified Image file from the elements\images folder. Put the subfolder/image.gif as the inp ut image name.

    If Not CheckPrivateImagePathOk(DeleteFile) Then Return False
    Try
      ' File.Delete does not throw for a missing file, so deleting a file that is not there still
      ' returns True.
      File.Delete(FixPath(gExePath & "\html\images\" & DeleteFile))
    Catch ex As Exception
      Return False
    End Try
    Return True
  End Function

  ''' <summary>
  ''' Accepts only a relative path with at least one folder part that stays inside html\images. A
  ''' colon (drive letter or stream) or a leading slash is refused, and so is a bare file name such
  ''' as "cam.jpg", which has no directory part; "cams\cam.jpg" passes.
  ''' </summary>
  Private Function CheckPrivateImagePathOk(ByVal Dest As String) As Boolean


    If Dest.Contains(":") Then
      Return False
    End If
    If Dest.StartsWith("\") Or Dest.StartsWith("/") Then
      Return False
    End If

    Dim strPath = Path.GetDirectoryName(Dest)

    If strPath = "" Then
      'no directory passed
      Return False
    End If

    Try
      ' Both paths are resolved with GetFullPath, so ".." segments are collapsed before the prefix
      ' test. For example, "cams\..\..\x.jpg" resolves outside the base and is refused.
      Dim basePath As String = Path.GetFullPath(FixPath(gExePath & "\html\images\"))
      Dim fullPath As String = Path.GetFullPath(FixPath(gExePath & "\html\images\" & Dest))
      ' The trailing separator makes a sibling folder such as "images2" fail the prefix test
      ' instead of matching "images". The comparison ignores case.
      If Not basePath.EndsWith(Path.DirectorySeparatorChar.ToString) Then basePath &= Path.DirectorySeparatorChar
      If Not fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase) Then
        Return False
      End If
    Catch ex As Exception
      Return False
    End Try
    Return True
  End Function

  Public Function WriteHTMLImage(ByVal Image As Drawing.Image, ByVal Dest As String, ByVal OverWrite As Boolean) As Boolean Implements IHSApplication.WriteHTMLImage
    'This sub provides a method to write a System.Drawing.Image to disk.

    If Not CheckPrivateImagePathOk(Dest) Then Return False

    Dim strPath = FixPath(gExePath & "\html\images\" & Dest)

    Try
      ' The folder is created before the overwrite and extension checks. A call refused by those
      ' checks can still leave a new folder behind.
      If Not Directory.Exists(Path.GetDirectoryName(strPath)) Then
        Directory.CreateDirectory(Path.GetDirectoryName(strPath))
      End If

    Catch ex As Exception
      Return False
    End Try

    ' With OverWrite False, an existing file is left untouched and False is returned.
    If File.Exists(strPath) And OverWrite = False Then Return False

    Dim extension As String = Path.GetExtension(strPath)

    Try
      ' The extension match ignores case here. An extension outside the five listed returns False
      ' without writing anything.
      Select Case extension.ToLower
        Case ".jpg"
          Image.Save(strPath, System.Drawing.Imaging.ImageFormat.Jpeg)
        Case ".png"
          Image.Save(strPath, System.Drawing.Imaging.ImageFormat.Png)
        Case ".gif"
          Image.Save(strPath, System.Drawing.Imaging.ImageFormat.Gif)
        Case ".tif"
          Image.Save(strPath, System.Drawing.Imaging.ImageFormat.Tiff)
        Case ".bmp"
          Image.Save(strPath, System.Drawing.Imaging.ImageFormat.Bmp)
        Case Else
          Return False
      End Select
    Catch ex As Exception
      Return False
    End Try

    Return True
  End Function

  Public Function WriteHTMLImageFile(ByVal ImageFile() As Byte, ByVal Dest As String, ByVal OverWrite As Boolean) As Boolean Implements IHSApplication.WriteHTMLImageFile
    'This sub provides a method to write a byte array of image file data to disk.

    If Not CheckPrivateImagePathOk(Dest) Then Return False

    Dim strPath As String = FixPath(gExePath & "\html\images\" & Dest)
    Dim extension As String

    Try
      If Not Directory.Exists(Path.GetDirectoryName(strPath)) Then
        Directory.CreateDirectory(Path.GetDirectoryName(strPath))
      End If
    Catch ex As Exception
      Return False
    End Try

    extension = Path.GetExtension(strPath)

    ' This test is case-sensitive, unlike WriteHTMLImage. ".JPG" returns False. The bytes are
    ' written as given and their format is not checked against the extension.
    Select Case extension
      Case ".jpg", ".png", ".gif", ".tif", ".bmp"
      Case Else
        Return False
    End Select

    If File.Exists(strPath) And OverWrite = False Then Return False
    Try
      File.WriteAllBytes(strPath, ImageFile)
    Catch ex As Exception
      Return False
    End Try
    Return True
  End Function

#End Region

End Class
End Namespace

#Region "Classes"

Namespace Scheduler
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Friend Class proxyPage
  Inherits PageBuilderAndMenu.clsPageBuilder

  ''' <summary>
  ''' This must be set before any page request. GetPage and postBackProc use it to reach the plugin.
  ''' </summary>
  Public RemAppObj As HomeSeerAPI.IPlugInAPI

  Dim _pagename As String = ""

  Public Sub New(ByVal pagename As String)
    MyBase.New(pagename)
    ' The constructor name is kept only for the error log lines below.
    _pagename = pagename
  End Sub

  Public Overrides Function GetPage(ByRef state As StateObject, queryString As String) As String

    Dim s As String
    Dim partparent As String
    Dim link As String

    Try

      ' hand these back

      partparent = ""
      ' The part before the first colon names the plugin page. A name without a colon is used
      ' whole.
      If PageName.Contains(":") Then
        partparent = PageName.Substring(0, PageName.IndexOf(":"))
      Else
        partparent = PageName
      End If

      link = state.Link
      ' remove the instance string
      link = link.Substring(1)
      ' remove the possible query string
      If link.Contains("?") Then link = link.Substring(0, link.IndexOf("?"))
      ' change the parent if needed
      If link.Contains("/") Then
        link = link.Substring(link.IndexOf("/"))
        partparent = partparent & link.ToString
      End If
      ' When RemAppObj is Nothing this returns Nothing rather than "".
      s = RemAppObj?.GetPagePlugin(partparent, state.UserName, state.UserRights, queryString)
      Return s
    Catch ex As Exception
      SyvoNia.Global_Utils.WriteMon("Error", "Getting web page from plugin page " & _pagename & ":" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
    End Try
    Return ""

  End Function

  Public Overrides Function postBackProc(ByRef state As StateObject, Data As String) As String

    Dim s As String

    Try
      If RemAppObj Is Nothing Then
        SyvoNia.Global_Utils.WriteMon("Error", "Posting back to plugin web page " & _pagename & " RemAppObj is nothing", "", 0, "HomeSeer", 0, True, 0, 0)
      Else
        ' PageName is passed whole here, while GetPage strips the part after the colon and appends
        ' the link path.
        s = RemAppObj?.PostBackProc(PageName, Data, state.UserName, state.UserRights)
        Return s
      End If
    Catch ex As Exception
      SyvoNia.Global_Utils.WriteMon("Error", "Posting back to plugin web page " & _pagename & ": " & ex.Message & "->" & ex.StackTrace, "", 0, "HomeSeer", 0, True, 0, 0)

    End Try
    Return ""

  End Function

End Class
End Namespace

#End Region
