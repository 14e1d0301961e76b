' Collects log entries in memory, writes them to the log database in batches through HSDBLog, and
' renders database rows as text or HTML for the web log page. Add only queues an entry on the
' incoming queue. A background thread started by the constructor moves pending entries into the
' in-memory history queue and into a batch saved with AddLogRecords. It then drops the oldest
' history entries until the running character total fits the configured maximum, and
' ShutdownLogging runs the same flush one last time. HTML reads query the database using the
' shared Web_UI_Log_Globals filter, and colors come from error/warning checks, an entry's own
' style or numbered filter/color pairs kept in the settings file.
Option Strict On

Imports System.Collections.Generic
Imports System.IO
Imports System.Text
Imports System.Threading
Imports HomeSeerAPI
Imports System.Data
Imports Scheduler
Imports Scheduler.Classes
Imports System.ComponentModel
Imports SyvoNia.AlvoTra

Namespace SyvoNia
Friend Class clsLogging

    ' Local Storage Vars
    Private mvarMaxLen As Integer

    ''' <summary>
    ''' Running sum of LogLength for entries passed to Add. It is counted when an entry joins the
    ''' incoming queue, not when it moves to history, and it shrinks as CheckLen_Work drops history
    ''' entries. It is compared with mvarMaxLen, the budget the constructor clamps to 100 through
    ''' 199999999.
    ''' </summary>
    Private mvarCurLen As Integer
    ''' <summary>
    ''' Number of entries trimmed since the last reset. It carries over between passes; once it
    ''' passes 49, or is forced to 99 when the total goes negative, CheckLen_Work recomputes
    ''' mvarCurLen from the history queue.
    ''' </summary>
    Private mvarRecount As Integer

    ''' <summary>
    ''' Culture of the constructing thread; its short time pattern is the starting point for
    ''' LogTimeFormat.
    ''' </summary>
    Private mvarCulture As System.Globalization.CultureInfo

    ''' <summary>
    ''' Delimiter GetLog puts between time, type and text on each line.
    ''' </summary>
    Private mvarSeparator As String = "~!~"

#Region " Properties "
    ''' <summary>
    ''' Underlying queues. After creation every access goes through the Queue.Synchronized wrappers,
    ''' so the background thread and callers of Add can use them at once. colLog holds entries
    ''' already moved into history; colLogAdd holds entries waiting for the next flush.
    ''' </summary>
    Private colLog_Real As Queue
    Private colLog As Queue
    Private colLogAdd As Queue
    Private colLogAdd_Real As Queue

    ''' <summary>
    ''' 24-hour pattern for short-time HTML output, replaced in the constructor by one derived from
    ''' the culture.
    ''' </summary>
    Private LogTimeFormat As String = "HH:mm:ss"

    ''' <summary>
    ''' Color filters from the settings file, keyed "K001", "K002" and so on to ColorPair values.
    ''' The three-digit padding keeps sorted key order equal to numeric order for up to 999 pairs,
    ''' and ApplyFilters depends on that order because the last match wins.
    ''' </summary>
    Public KeyPairs As SortedList

    ''' <summary>
    ''' Flush thread; CheckLen starts a new one only when none exists or the previous one has ended.
    ''' </summary>
    Private CheckLenThread As Thread
    ''' <summary>
    ''' Set by ShutdownLogging; makes the background loop flush even when both queues hold four or
    ''' fewer entries.
    ''' </summary>
    Friend ShuttingDown As Boolean = False

    ''' <summary>
    ''' Alternates between 0 and 1 to build striped class names such as "LOGEntry0" and "LOGEntry1".
    ''' As a field, the stripe carries on from one GetLogHTML call to the next.
    ''' </summary>
    Private row As Integer = 0 'used for coloring the log

    ''' <summary>
    ''' Database batch for the current flush. Nothing means no batch is pending. After AddLogRecords
    ''' returns False the list stays filled, so the next flush retries it before draining new
    ''' entries.
    ''' </summary>
    Private colLogHist As List(Of AlvoTra.LogDatabase.clsAddLog)
    ' the background loop and ShutdownLogging both flush: one at a time, or a batch is written twice
    Private CheckLenWorkLock As New Object

#End Region

#Region " Methods "
    ''' <summary>
    ''' Resets the web log filter to its defaults: entries from application start onward, any
    ''' priority including none, any type, source and text, no error-code filter, and paging at the
    ''' first page. The start date becomes AppStartDateTime rather than DateTime.MinValue, so
    ''' GetDBLogDataMatch still takes its filtered query path after this reset.
    ''' </summary>
    Public Sub ClearFilter()
        Web_UI_Log_Globals.Log_Date_Start = SC_Main.AppStartDateTime
        Web_UI_Log_Globals.Log_Date_End = DateTime.MaxValue
        Web_UI_Log_Globals.Log_Time_Start_HR = SC_Main.AppStartDateTime.Hour
        Web_UI_Log_Globals.Log_Time_End_HR = 23
        Web_UI_Log_Globals.Log_Time_Start_MN = SC_Main.AppStartDateTime.Minute
        Web_UI_Log_Globals.Log_Time_End_MN = 59
        Web_UI_Log_Globals.Log_Priority = 0
        Web_UI_Log_Globals.Log_Show_NoPri = True
        Web_UI_Log_Globals.Log_Type = ""
        Web_UI_Log_Globals.Log_ErrorCode = 0
        Web_UI_Log_Globals.Log_ErrorCode_ShowAll = False
        Web_UI_Log_Globals.Log_From = ""
        Web_UI_Log_Globals.Log_Entry_Text = ""
        Web_UI_Log_Globals.Log_Entry_Regex = False
        Web_UI_Log_Globals.Log_Page_Filtered_Start_Index = 0
        Web_UI_Log_Globals.GetLogHTML_LastID = 0
        Web_UI_Log_Globals.Log_Page_Index = 0
        Web_UI_Log_Globals.Log_Page_Start_Col = New SortedList
    End Sub

    Public Property Separator() As String
        Get
            Return mvarSeparator
        End Get
        Set(ByVal Value As String)
            ' A Nothing value is stored as an empty string so GetLog can concatenate it without a
            ' check.
            If Value Is Nothing Then Value = ""
            mvarSeparator = Value
        End Set
    End Property

    ''' <summary>
    ''' Sets up the filter defaults, time format, queues and color pairs, then starts the flush
    ''' thread; iLen is the history budget in characters.
    ''' </summary>
    Public Sub New(ByVal iLen As Integer)
        mvarCulture = System.Threading.Thread.CurrentThread.CurrentCulture

        ClearFilter()

        Dim sFmt As String = mvarCulture.DateTimeFormat.ShortTimePattern
        Dim sSep As String = mvarCulture.DateTimeFormat.TimeSeparator

        ' Turns the culture's short time pattern into a 24-hour pattern with seconds. Example:
        ' "h:mm tt" becomes "HH:mm tt" here, loses " tt" below, keeps "mm", and, having no "ss",
        ' gets the separator and "ss" after the minutes, giving "HH:mm:ss". Contains is
        ' case-sensitive, so a pattern already using "HH" is left alone by these two steps.
        If sFmt.Contains("h") And sFmt.Contains("hh") = False Then sFmt = sFmt.Replace("h", "HH")
        If sFmt.Contains("hh") Then sFmt = sFmt.Replace("hh", "HH")

        ' The spaced form is removed first so no trailing space is left; the next Replace catches
        ' an AM/PM marker with no leading space.
        If sFmt.Contains("tt") Then sFmt = sFmt.Replace(" tt", "")
        If sFmt.Contains("tt") Then sFmt = sFmt.Replace("tt", "")

        If sFmt.Contains("mm") = False Then sFmt = sFmt.Replace("m", "mm")

        If sFmt.Contains("s") And sFmt.Contains("ss") = False Then sFmt = sFmt.Replace("s", "ss")
        ' Seconds go right after the minutes, joined with the culture's own time separator.
        If sFmt.Contains("ss") = False Then sFmt = sFmt.Replace("mm", "mm" & sSep & "ss")

        LogTimeFormat = sFmt

        'Create the collection to work with
        colLog_Real = New Queue
        colLog = Queue.Synchronized(colLog_Real)

        colLogAdd_Real = New Queue
        colLogAdd = Queue.Synchronized(colLogAdd_Real)

        KeyPairs = New SortedList

        ' Fills KeyPairs from the "LogColorPairs" settings section.
        LoadKeys()

        'Limit the user to between 100 chars and the integer max value
        If iLen < 100 Then iLen = 100
        ' The budget is set before CheckLen starts the thread that reads it. Example: 50 becomes
        ' 100 and 500000000 becomes 199999999.
        If iLen > 199999999 Then iLen = 199999999
        mvarMaxLen = iLen

        Try
            ' A failure to start the thread is swallowed. Add then keeps queuing entries with no
            ' thread running to move them.
            CheckLen()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Runs a final flush for shutdown. ShuttingDown is set before the lock is taken, so any
    ''' background pass already holding the lock finishes first, and any later pass also flushes
    ''' whatever the queue sizes are.
    ''' </summary>
    Friend Sub ShutdownLogging()
        Try
            ShuttingDown = True
            SyncLock CheckLenWorkLock
                CheckLen_Work()
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reads numbered pairs (001_Filter with 001_Color, 002_Filter with 002_Color, and so on) and
    ''' stops at the first index whose filter is missing, so a gap ends the list. "!XxX!" is the
    ''' default returned for a missing setting and marks the end. A missing or unreadable color
    ''' becomes black "#000000".
    ''' </summary>
    Private Sub LoadKeys()
        If KeyPairs IsNot Nothing Then
            KeyPairs.Clear()
        Else
            KeyPairs = New SortedList
        End If
        Dim idx As Integer = 0
        Dim pair As ColorPair
        Dim sIDX As String = ""

        Try
            'Pull Filters and Colors from the INI file
            Do
                idx += 1
                sIDX = idx.ToString("000")
                pair = New ColorPair

                Try
                    pair.Filter = GetConfigSetting("HomeSeer", "LogColorPairs", sIDX & "_Filter", "!XxX!")
                Catch ex As Exception
                    pair.Filter = "!XxX!"
                End Try

                If pair.Filter = "!XxX!" Then
                    'If this filter doesn't exist in the settings file, stop reading
                    Exit Do
                End If

                Try
                    pair.ColorStyle = GetConfigSetting("HomeSeer", "LogColorPairs", sIDX & "_Color", "!XxX!")
                Catch ex As Exception
                    pair.ColorStyle = "#000000"
                End Try
                If pair.ColorStyle = "!XxX!" Then pair.ColorStyle = "#000000"

                Try
                    ' Keys come from a rising counter, so they cannot collide; if Add fails
                    ' anyway, that pair is dropped silently.
                    KeyPairs.Add("K" & sIDX, pair)
                Catch
                End Try
            Loop
        Catch ex As Exception
            WriteMon("Error", "Exception loading LOG color preferances (" & Erl.ToString & "): " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites the whole section from KeyPairs. The section is cleared first, and the pairs that
    ''' remain are renumbered from 001 with no gaps, which LoadKeys needs because it stops at the
    ''' first missing index. Example: K001, K002, K003 where K002 has an empty filter are saved as
    ''' 001 and 002. With an empty KeyPairs the section is left cleared.
    ''' </summary>
    Public Sub SaveKeys()
        'Writes the Sorted List Object to the settings file
        Try
            Dim itemCount As Integer
            Dim pair As ColorPair
            Dim sIDX As String
            gSettingsINI.ClearSection("LogColorPairs")

            If KeyPairs Is Nothing Then KeyPairs = New SortedList
            If KeyPairs.Count = 0 Then Exit Sub

            sIDX = ""
            itemCount = 0
            For Idx As Integer = 0 To KeyPairs.Count - 1
                pair = DirectCast(KeyPairs.GetByIndex(Idx), ColorPair)
                If pair Is Nothing Then Continue For
                If String.IsNullOrEmpty(pair.Filter) Then Continue For

                itemCount += 1
                sIDX = itemCount.ToString("000")

                ' An empty color is replaced with black in the stored ColorPair itself, not only
                ' in the file.
                If String.IsNullOrEmpty(pair.ColorStyle) Then pair.ColorStyle = "#000000"

                SaveConfigSetting("HomeSeer", "LogColorPairs", sIDX & "_Filter", pair.Filter, False, "")
                SaveConfigSetting("HomeSeer", "LogColorPairs", sIDX & "_Color", pair.ColorStyle, False, "")
            Next
        Catch ex As Exception
            WriteMon("Error", "Saving log colors settings to settings.ini file: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Escapes control characters (below 32), ';', '&lt;' and '&gt;'. Each run of them goes into
    ''' one brace group that holds their hex codes back to back, without padding. Example:
    ''' "a&lt;&gt;b" gives "a{0x3C3E}b", and a lone character 7 gives "{0x7}". Text that is empty or
    ''' blank after trimming is returned unchanged, so a string made only of tabs or line breaks is
    ''' not escaped.
    ''' </summary>
    Private Function CheckEntryText(ByVal sIN As String) As String
        'Checks a log entry for acceptable characters only
        'If it detects an unaceptable character (like a character 7 "beep") it encloses in {} with the hex value for that char

        If sIN Is Nothing Then Return ""
        If String.IsNullOrEmpty(sIN.Trim()) Then Return sIN

        Dim aFlag As Boolean = False
        Dim fTruncated As Boolean = False
        Dim sChar As String
        Dim iChar As Integer
        Dim sOUT As New StringBuilder
        Dim sTruncLog As String = ""
        Dim sBadText As Boolean = False

        For i1 As Integer = 0 To sIN.Length - 1
            sChar = sIN.Substring(i1, 1)
            aFlag = False
            iChar = Asc(sChar)

            If iChar < 32 Or iChar = 60 Or iChar = 62 Or iChar = 59 Then
                'Characters below 32 are ctrl chars, 59 is a semicolin " ; ", 60 and 62 are < and >
                aFlag = True
                If sBadText Then
                    sChar = Hex(iChar)
                Else
                    sChar = "{0x" & Hex(iChar)
                    sBadText = True
                End If
            End If

            ' The first acceptable character after a run closes the brace group before it is
            ' appended.
            If aFlag = False And sBadText = True Then
                sBadText = False
                sOUT.Append("}")
            End If

            sOUT.Append(sChar)

        Next

        ' Closes a group that is still open when the string ends.
        If sBadText Then
            sOUT.Append("}")
        End If

        If fTruncated Then sTruncLog = "[Log Entry Truncated to 2000]"
        Return sTruncLog & sOUT.ToString

    End Function

    ''' <summary>
    ''' Queues one entry for the background thread. Nothing reaches the history queue or the
    ''' database until the next flush. Type, text and source pass through StripHTMLScript before
    ''' storage, and any exception is reported through WriteMon rather than thrown.
    ''' </summary>
    Public Sub Add(ByVal LTime As Date, ByVal LType As String, ByVal LEntry As String, ByVal LColorStyle As String, ByVal LPriority As Integer, ByVal LFrom As String, ByVal LErrorCode As Integer, ByVal LDevID As Integer, ByVal LEventID As Integer)

        Try
            If StringIsNullOrEmpty(LType) Then LType = ""
            If StringIsNullOrEmpty(LEntry) Then LEntry = ""
            If StringIsNullOrEmpty(LFrom) Then LFrom = ""
            LEntry = StripHTMLScript(LEntry, False)
            LType = StripHTMLScript(LType, False)
            LFrom = StripHTMLScript(LFrom, False)
            If StringIsNullOrEmpty(LColorStyle) Then LColorStyle = ""

            'Make sure we have a live queue to add to
            If colLog Is Nothing Then
                colLog_Real = New Queue
                colLog = Queue.Synchronized(colLog_Real)
            End If

            If colLogAdd Is Nothing Then
                colLogAdd_Real = New Queue
                colLogAdd = Queue.Synchronized(colLogAdd_Real)
            End If

            Dim aLE As New LogEntry
            aLE.LogTime = LTime
            aLE.LogType = LType
            aLE.LogText = LEntry
            aLE.LogPriority = LPriority
            aLE.LogErrorCode = LErrorCode
            If StringIsNullOrEmpty(LFrom) Then aLE.LogFrom = "" Else aLE.LogFrom = LFrom

            If StringIsNullOrEmpty(LColorStyle) Then aLE.LogStyleColor = "" Else aLE.LogStyleColor = LColorStyle

            aLE.LogDevID = LDevID
            aLE.LogEventID = LEventID
            ' Counts the default-formatted time, the type and the text, but not the source; this
            ' is the unit of the mvarMaxLen budget. Example: a 20-character time string, type
            ' "Event" and a 30-character text give 55.
            aLE.LogLength = LTime.ToString.Length + LType.Length + LEntry.Length

            'Add the entry
            colLogAdd.Enqueue(aLE)

            ' Counted at enqueue time, so StringLength includes entries still waiting in
            ' colLogAdd.
            mvarCurLen += aLE.LogLength

        Catch ex As Exception
            WriteMon("Error", "Exception adding log entry (" & Erl.ToString & ") : " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

    End Sub

#Region "Filters"
    ''' <summary>
    ''' Picks a color for an entry by testing every pair in key order. A pair matches when its
    ''' filter appears, ignoring case, in the text or the type, and the last matching pair wins.
    ''' Example: with K001 "error" to red and K002 "zwave" to blue, type "Z-Wave Error" and text
    ''' "zwave node" match both, so blue is returned. An empty filter matches every entry. The entry
    ''' is ByRef, and a Nothing type or text on it is replaced by an empty string.
    ''' </summary>
    Public Function ApplyFilters(ByRef LE As LogEntry) As String

        ' A failing statement is skipped and execution goes on with the next, so a pair that
        ' cannot be tested leaves the color found so far.
        On Error Resume Next

        'Checks the The LOG Filters and returns the correct color for this log entry
        'Returns the default color "#000000" if no filters exist
        If StringIsNullOrEmpty(LE.LogType) And StringIsNullOrEmpty(LE.LogText) Then Return "#000000"
        If StringIsNullOrEmpty(LE.LogType) Then LE.LogType = ""
        If StringIsNullOrEmpty(LE.LogText) Then LE.LogText = ""
        If LE.LogType.Trim = "" And LE.LogText.Trim = "" Then Return "#000000"

        If KeyPairs Is Nothing Then KeyPairs = New SortedList
        If KeyPairs.Count = 0 Then Return "#000000"

        Dim curPair As ColorPair
        Dim RetColor As String = "#000000"

        For i1 As Integer = 0 To KeyPairs.Count - 1
            curPair = DirectCast(KeyPairs.GetByIndex(i1), ColorPair)

            If curPair Is Nothing Then Continue For

            If LE.LogText.ToLower.Contains(curPair.Filter.ToLower) Then RetColor = curPair.ColorStyle
            If LE.LogType.ToLower.Contains(curPair.Filter.ToLower) Then RetColor = curPair.ColorStyle

        Next

        Return RetColor

    End Function

    ''' <summary>
    ''' ColorStyle is either a "#RRGGBB" value, used as a font color, or any other text, which
    ''' FormatLogHTML_Util uses as the cell's class name.
    ''' </summary>
    Public Class ColorPair
        Public Filter As String = ""
        Public ColorStyle As String = "#000000"
    End Class
#End Region

    Public ReadOnly Property StringLength() As Integer
        Get
            Return mvarCurLen
        End Get
    End Property

    ''' <summary>
    ''' Counts only entries the background thread has already moved into history, so it can lag
    ''' behind recent Add calls.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            If colLog Is Nothing Then Return 0
            Return colLog.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns the in-memory history as plain text, not the database: one CRLF-ended line per
    ''' entry, with time, type and text joined by Separator. Entries come oldest first, or newest
    ''' first when Reverse is True. It loops over a ToArray snapshot, so entries moved in or trimmed
    ''' meanwhile do not disturb it. A failing entry is skipped, and if the whole call fails it
    ''' reports the error and returns an error message instead of log text.
    ''' </summary>
    Public Function GetLog(Optional ByVal Reverse As Boolean = False) As String

        Try

            If colLog.Count < 1 Then
                Return ""
            End If

            Dim sb As New StringBuilder
            Dim aLE As LogEntry
            Dim StartIndex As Integer
            Dim EndIndex As Integer
            Dim Direction As Integer

            Dim aLogData As Object() = colLog.ToArray()

            ' Queue order is arrival order, so walking the snapshot from the last index down to 0
            ' gives newest first.
            If Reverse Then
                StartIndex = aLogData.Length - 1
                EndIndex = 0
                Direction = -1
            Else
                StartIndex = 0
                EndIndex = aLogData.Length - 1
                Direction = 1
            End If

            Dim s As String = ""
            For i1 As Integer = StartIndex To EndIndex Step Direction
                Try

                    aLE = DirectCast(aLogData(i1), LogEntry)

                    If StringIsNullOrEmpty(aLE.LogText) Then aLE.LogText = ""
                    If StringIsNullOrEmpty(aLE.LogType) Then aLE.LogType = ""
                    Try
                        s = aLE.LogTime.ToString & aLE.LogType & aLE.LogText
                    Catch
                        s = ""
                    End Try
                    If Not String.IsNullOrEmpty(s) Then sb.Append(aLE.LogTime.ToString & mvarSeparator & aLE.LogType & mvarSeparator & aLE.LogText & vbCrLf)

                Catch
                End Try
            Next
            aLogData = Nothing

            Return sb.ToString

        Catch ex As Exception
            WriteMon("Error", "Exception retrieving current log (GetLog)[" & Erl.ToString & "]: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

        Return "Exception retrieving current log (GetLog)[" & Erl.ToString & "]"

    End Function

    ''' <summary>
    ''' Gets the log
    ''' </summary>
    ''' <param name="Reverse"></param>
    ''' <param name="NoHSDefaults">Set as true to skip the default error and warning colors for the log</param>
    ''' <param name="FirstIDToFetch">Set to 0 or less for most recient, else sets the oldest ID from the DB to fetch</param>
    ''' <param name="LastIDToFetch">Set to 0 or less for most recient, else sets the newest ID from the DB to fetch</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLogHTML(Optional ByVal Reverse As Boolean = False, Optional ByVal NoHSDefaults As Boolean = False, Optional FirstIDToFetch As Integer = -1, Optional LastIDToFetch As Integer = -1, Optional SuppressLogDateHeader As Boolean = False, Optional NumEntries As Integer = -1) As String

        ' Builds HTML for the web log page from the database rows GetDBLogDataMatch selects with
        ' the current Web_UI_Log_Globals filter; the in-memory queues are not read. Each entry
        ' becomes a table from FormatLogHTML, and a bold date header table goes in whenever the
        ' date changes unless SuppressLogDateHeader is set. With no matching rows the result is a
        ' single CRLF.
        Dim sb As StringBuilder

        Try
            sb = New StringBuilder
            Dim aLE As LogEntry
            Dim lastDate As DateTime = DateTime.MinValue

            Dim SBTitle As New StringBuilder

            Dim aLogData() As LogEntry = GetDBLogDataMatch(FirstIDToFetch, LastIDToFetch, NumEntries, Reverse)

            If aLogData IsNot Nothing Then

                ' Keeps the ID of the last row in the order returned by the fetch.
                Web_UI_Log_Globals.GetLogHTML_LastID = aLogData(aLogData.Length - 1).LogId

                Dim StartIndex As Integer
                Dim EndIndex As Integer
                Dim Direction As Integer

                StartIndex = 0
                EndIndex = aLogData.Length - 1
                Direction = 1

                Dim LogItem As String = ""
                For i1 As Integer = StartIndex To EndIndex Step Direction
                    Try

                        aLE = aLogData(i1)

                        If StringIsNullOrEmpty(aLE.LogText) Then aLE.LogText = ""
                        If StringIsNullOrEmpty(aLE.LogType) Then aLE.LogType = ""
                        If StringIsNullOrEmpty(aLE.LogStyleColor) Then aLE.LogStyleColor = ""

                        ' lastDate starts at DateTime.MinValue, so the first entry opens a header
                        ' unless headers are suppressed.
                        If aLE.LogTime.Date <> lastDate And SuppressLogDateHeader = False Then
                            lastDate = aLE.LogTime.Date

                            SBTitle.Append(HTML_StartTable(0, -1, -1, "", "log_table_row", HTML_TableAlign.Center, -1, -1))
                            SBTitle.Append(HTML_StartRow("", "", HTML_Align.Center, "", HTML_VertAlign.Top) & vbCrLf)

                            SBTitle.Append(HTML_StartCell("LOGEntry" & row.ToString, 3, HTML_Align.Left, False, 0, "", HTML_VertAlign.Top, 0, ""))
                            SBTitle.Append("<b>" & lastDate.ToShortDateString & "</b>" & vbCrLf)
                            SBTitle.Append("</td>" & vbCrLf)

                            SBTitle.Append(HTML_StartCell("LOGEntry" & row.ToString, 12, HTML_Align.Left, False, 0, "", HTML_VertAlign.Top, 0, ""))
                            SBTitle.Append(AddNBSP(1) & vbCrLf)
                            SBTitle.Append("</td>" & vbCrLf)

                            SBTitle.Append("</tr>" & vbCrLf & vbCrLf)
                            SBTitle.Append("</table>" & vbCrLf)


                            ' Only forward order emits the header. In Reverse mode it is built
                            ' into SBTitle but never appended, so reverse output has no date
                            ' headers.
                            If Reverse = False Then
                                sb.Append(SBTitle.ToString())
                                SBTitle.Length = 0
                                ' The header takes one stripe value and the following entry takes
                                ' the other.
                                row = row Xor &H1
                            End If
                        End If

                        LogItem = ""

                        ' Text read back from the database is stripped again before it goes into
                        ' HTML.
                        aLE.LogText = StripHTMLScript(aLE.LogText, False)

                        LogItem = FormatLogHTML(aLE, row, NoHSDefaults)

                        ' FormatLogHTML returns an empty string on failure, so a broken entry is
                        ' left out and the page still completes.
                        If Not String.IsNullOrEmpty(LogItem) Then sb.Append(LogItem & vbCrLf)

                    Catch
                    End Try
                Next

            End If

            sb.Append(vbCrLf)

            aLogData = Nothing

            Return sb.ToString

        Catch ex As Exception
            WriteMon("Error", "Exception returning the log HTML (GetLogHTML)[" & Erl.ToString & "]: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

        Return "Exception returning the log HTML (GetLogHTML)[" & Erl.ToString & "]"

    End Function

    ''' <summary>
    ''' Empties both in-memory queues and resets the counters. Rows already in the database are
    ''' untouched, and a batch held in colLogHist after a failed write is still retried by the next
    ''' flush. Entries waiting in colLogAdd are dropped without being written.
    ''' </summary>
    Public Sub ClearLog()
        mvarCurLen = 0
        mvarRecount = 0

        If colLogAdd Is Nothing Then
            colLogAdd_Real = New Queue
            colLogAdd = Queue.Synchronized(colLogAdd_Real)
        Else
            colLogAdd.Clear()
        End If

        'Kill and recreate the log array
        If colLog Is Nothing Then
            colLog_Real = New Queue
            colLog = Queue.Synchronized(colLog_Real)
        Else
            colLog.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Counts the database rows matching the current web filter without fetching them. It maps the
    ''' globals to query arguments the same way GetDBLogDataMatch does and reads the single Total
    ''' value from the "Log" table of the result. Any failure, including a result with no rows,
    ''' returns 0.
    ''' </summary>
    Public Function GetDBLogDataMatchCountOnly() As Integer

        Dim MatchingDS As DataSet
        Dim LE As New List(Of LogEntry)
        Dim MatchingTBL As DataTable
        Dim NewLE As LogEntry = Nothing
        Dim AllItems As Boolean = False
        Dim StartPoint As DateTime
        Dim EndPoint As DateTime
        Dim DecimalMark As String = ""

        StartPoint = #1/1/1900#
        EndPoint = #12/31/2999#
        If Web_UI_Log_Globals.Log_Date_Start > DateTime.MinValue Then StartPoint = Web_UI_Log_Globals.Log_Date_Start
        If Web_UI_Log_Globals.Log_Date_End < DateTime.MaxValue Then EndPoint = Web_UI_Log_Globals.Log_Date_End

        Dim MinPri As Integer = -1
        Dim MaxPri As Integer = -1

        ' Hiding entries without a priority narrows the range to 1 through 9999999, and a chosen
        ' priority then narrows it to that one value. Example: Log_Priority 3 gives MinPri =
        ' MaxPri = 3 either way; with neither setting both stay -1.
        If Web_UI_Log_Globals.Log_Show_NoPri = False Then
            MinPri = 1
            MaxPri = 9999999
        End If

        If Web_UI_Log_Globals.Log_Priority > 0 Then
            MinPri = Web_UI_Log_Globals.Log_Priority
            MaxPri = Web_UI_Log_Globals.Log_Priority
        End If

        If StringIsNullOrEmpty(Web_UI_Log_Globals.Log_Type) Then Web_UI_Log_Globals.Log_Type = ""
        If StringIsNullOrEmpty(Web_UI_Log_Globals.Log_From) Then Web_UI_Log_Globals.Log_From = ""
        If StringIsNullOrEmpty(Web_UI_Log_Globals.Log_Entry_Text) Then Web_UI_Log_Globals.Log_Entry_Text = ""

        ' -1 leaves error codes unfiltered, show-all gives 0, and a positive code selects that
        ' code, overriding show-all.
        Dim ErrorCodeMin As Integer = -1
        If Web_UI_Log_Globals.Log_ErrorCode_ShowAll Then ErrorCodeMin = 0
        If Web_UI_Log_Globals.Log_ErrorCode > 0 Then ErrorCodeMin = Web_UI_Log_Globals.Log_ErrorCode

        If StartPoint = #1/1/1900# And EndPoint = #12/31/2999# And MinPri = -1 And MaxPri = -1 And StringIsNullOrEmpty(Web_UI_Log_Globals.Log_Type) And StringIsNullOrEmpty(Web_UI_Log_Globals.Log_From) And ErrorCodeMin < 0 And StringIsNullOrEmpty(Web_UI_Log_Globals.Log_Entry_Text) Then
            'all entries set, the user wants all entries
            AllItems = True
        End If

        Try

            DecimalMark = Globalization.NumberFormatInfo.CurrentInfo.CurrencyDecimalSeparator

            MatchingDS = HSDBLog.GetLogMatch(-1, -1, StartPoint, EndPoint, Web_UI_Log_Globals.Log_Type, Web_UI_Log_Globals.Log_From, MinPri, MaxPri, Web_UI_Log_Globals.Log_Show_NoPri, ErrorCodeMin, "", Web_UI_Log_Globals.Log_Entry_Text, Web_UI_Log_Globals.Log_Entry_Regex, -1, True, False)

            If MatchingDS IsNot Nothing Then

                MatchingTBL = MatchingDS.Tables("Log")

                ' Disposing the DataSet does not clear a table already taken from it, so
                ' MatchingTBL can still be read after this.
                MatchingDS.Dispose()

                If MatchingTBL IsNot Nothing Then
                    Dim MatchCount As Integer = CInt(MatchingTBL.Rows(0).Item("Total"))
                    MatchingTBL.Dispose()
                    Return MatchCount
                End If

            End If
        Catch
        End Try

        Return 0

    End Function
    ''' <summary>
    ''' Fetches database rows matching the current web filter as LogEntry values. When every filter
    ''' setting is at its unfiltered value it returns GetDBLogData(), called without the ID range,
    ''' count or order arguments. Otherwise it first stores the full match count in
    ''' Log_Page_Filtered_Last_Index for paging, then fetches the rows. It returns Nothing rather
    ''' than an empty array when the query gives no table or no rows, and also after an exception,
    ''' which is reported through WriteMon.
    ''' </summary>
    Public Function GetDBLogDataMatch(Optional ByVal FirstIDToFetch As Integer = -1, Optional LastIDToFetch As Integer = -1, Optional NumEntries As Integer = -1, Optional ByVal reverse As Boolean = False) As LogEntry()

        Dim MatchingDS As DataSet
        Dim LE As New List(Of LogEntry)
        Dim MatchingTBL As DataTable
        Dim LogRow As DataRow
        Dim NewLE As LogEntry = Nothing
        Dim AllItems As Boolean = False
        Dim StartPoint As DateTime
        Dim EndPoint As DateTime
        Dim DecimalMark As String = ""

        StartPoint = #1/1/1900#
        EndPoint = #12/31/2999#
        If Web_UI_Log_Globals.Log_Date_Start > DateTime.MinValue Then StartPoint = Web_UI_Log_Globals.Log_Date_Start
        If Web_UI_Log_Globals.Log_Date_End < DateTime.MaxValue Then EndPoint = Web_UI_Log_Globals.Log_Date_End

        Dim MinPri As Integer = -1
        Dim MaxPri As Integer = -1

        If Web_UI_Log_Globals.Log_Show_NoPri = False Then
            MinPri = 1
            MaxPri = 9999999
        End If

        If Web_UI_Log_Globals.Log_Priority > 0 Then
            MinPri = Web_UI_Log_Globals.Log_Priority
            MaxPri = Web_UI_Log_Globals.Log_Priority
        End If

        ' Nothing strings in the shared globals are replaced with empty strings here, which later
        ' readers of Web_UI_Log_Globals will also see.
        If StringIsNullOrEmpty(Web_UI_Log_Globals.Log_Type) Then Web_UI_Log_Globals.Log_Type = ""
        If StringIsNullOrEmpty(Web_UI_Log_Globals.Log_From) Then Web_UI_Log_Globals.Log_From = ""
        If StringIsNullOrEmpty(Web_UI_Log_Globals.Log_Entry_Text) Then Web_UI_Log_Globals.Log_Entry_Text = ""

        Dim ErrorCodeMin As Integer = -1

        If Web_UI_Log_Globals.Log_ErrorCode_ShowAll = True Then ErrorCodeMin = 0

        If Web_UI_Log_Globals.Log_ErrorCode > 0 Then ErrorCodeMin = Web_UI_Log_Globals.Log_ErrorCode

        ' After ClearFilter the start point is AppStartDateTime rather than the default lower
        ' bound, so this test is False and the filtered path is used.
        If StartPoint = #1/1/1900# And EndPoint = #12/31/2999# And MinPri = -1 And MaxPri = -1 And StringIsNullOrEmpty(Web_UI_Log_Globals.Log_Type) And StringIsNullOrEmpty(Web_UI_Log_Globals.Log_From) And ErrorCodeMin < 0 And StringIsNullOrEmpty(Web_UI_Log_Globals.Log_Entry_Text) Then
            'all entries set, the user wants all entries
            AllItems = True
        End If


        'get the filtered count
        Try

            DecimalMark = Globalization.NumberFormatInfo.CurrentInfo.CurrencyDecimalSeparator

            If AllItems = True Then
                Return GetDBLogData()
            End If

            MatchingDS = HSDBLog.GetLogMatch(-1, -1, StartPoint, EndPoint, Web_UI_Log_Globals.Log_Type, Web_UI_Log_Globals.Log_From, MinPri, MaxPri, Web_UI_Log_Globals.Log_Show_NoPri, ErrorCodeMin, "", Web_UI_Log_Globals.Log_Entry_Text, Web_UI_Log_Globals.Log_Entry_Regex, -1, True, False)

            If MatchingDS IsNot Nothing Then

                MatchingTBL = MatchingDS.Tables("Log")

                MatchingDS.Dispose()

                If MatchingTBL IsNot Nothing Then
                    Web_UI_Log_Globals.Log_Page_Filtered_Last_Index = CInt(MatchingTBL.Rows(0).Item("Total"))
                    MatchingTBL.Dispose()
                End If

            End If

            ' This second query returns rows, not a count, limited by the ID range and entry count
            ' and ordered according to reverse.
            MatchingDS = HSDBLog.GetLogMatch(FirstIDToFetch, LastIDToFetch, StartPoint, EndPoint, Web_UI_Log_Globals.Log_Type, Web_UI_Log_Globals.Log_From, MinPri, MaxPri, Web_UI_Log_Globals.Log_Show_NoPri, ErrorCodeMin, "", Web_UI_Log_Globals.Log_Entry_Text, Web_UI_Log_Globals.Log_Entry_Regex, NumEntries, False, reverse)

            If MatchingDS Is Nothing Then Return Nothing

            MatchingTBL = MatchingDS.Tables("Log")

            MatchingDS.Dispose()

            If MatchingTBL Is Nothing Then Return Nothing
            If MatchingTBL.Rows.Count = 0 Then Return Nothing

            For iRow As Integer = 0 To MatchingTBL.Rows.Count - 1
                LogRow = MatchingTBL.Rows(iRow)

                If LogRow Is Nothing Then Continue For

                NewLE = New LogEntry
                ' Column names must match the "Log" table. A missing column, or a DBNull in a
                ' numeric column, throws and ends the whole fetch in the Catch below.
                NewLE.LogErrorCode = Convert.ToInt32(LogRow.Item("ErrorCode"))
                NewLE.LogFrom = LogRow.Item("Log_From").ToString
                NewLE.LogPriority = Convert.ToInt32(LogRow.Item("Log_Priority"))
                NewLE.LogStyleColor = LogRow.Item("Log_ClassColor").ToString
                NewLE.LogText = LogRow.Item("Log_Entry").ToString
                NewLE.LogType = LogRow.Item("Log_Type").ToString
                NewLE.LogTime = CDate(LogRow.Item("Log_DateTime"))
                ' Same length formula as Add, so entries read back are measured in the same units.
                NewLE.LogLength = NewLE.LogType.Length + NewLE.LogText.Length + NewLE.LogTime.ToString.Length
                NewLE.LogId = Convert.ToInt32(LogRow.Item("ID"))
                NewLE.LogDevID = Convert.ToInt32(LogRow.Item("Log_DevID"))
                NewLE.LogEventID = Convert.ToInt32(LogRow.Item("Log_EventID"))

                LE.Add(NewLE)
            Next

            MatchingTBL.Dispose()

            Return LE.ToArray


        Catch ex As Exception
            WriteMon("Error", "Exception in GetDBLogDataMatch: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Counts every database row timestamped between DateTime.MinValue and OlderThan, ignoring the
    ''' web filter globals. It returns 0 when the query gives nothing or fails.
    ''' </summary>
    Public Function GetDBLogDataMatchCount(OlderThan As DateTime) As Integer

        Dim MatchingDS As DataSet
        Dim MatchingTBL As DataTable
        Dim MatchCount As Integer = 0

        Dim StartPoint As DateTime
        Dim EndPoint As DateTime

        StartPoint = DateTime.MinValue
        EndPoint = OlderThan


        'get the filtered count
        Try

            MatchingDS = HSDBLog.GetLogMatch(-1, -1, StartPoint, EndPoint, "", "", -1, -1, True, -1, "", "", False, -1, True, False)

            If MatchingDS Is Nothing Then Return 0

            MatchingTBL = MatchingDS.Tables("Log")

            MatchingDS.Dispose()

            If MatchingTBL Is Nothing Then Return 0

            MatchCount = CInt(MatchingTBL.Rows(0).Item("Total"))
            MatchingTBL.Dispose()
            Return MatchCount


        Catch ex As Exception
            WriteMon("Error", "Exception in GetDBLogDataMatchCount: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Return 0
        End Try

    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Renders one entry as a one-row table with cells for date and time, priority, type and text,
    ''' spanning 1, 1, 3 and 8 columns; a second table with error code and source may follow. Error
    ''' and warning status come from CheckLogError and CheckLogWarning on the type unless
    ''' NoHSDefaults is set. The color is the entry's own LogStyleColor, or ApplyFilters when it has
    ''' none. The ByRef row stripe is flipped once at the end, so consecutive entries alternate.
    ''' </summary>
    Private Function FormatLogHTML(ByRef LE As LogEntry, ByRef row As Integer, ByRef NoHSDefaults As Boolean) As String

        Dim Warn As Boolean = False
        Dim IsError As Boolean = False
        Dim Filter As String = ""
        Dim LineHTML As New StringBuilder
        Dim sTemp As String = ""

        If StringIsNullOrEmpty(LE.LogText) Then LE.LogText = ""
        If StringIsNullOrEmpty(LE.LogType) Then LE.LogType = ""

        Try
            If NoHSDefaults Then


            Else

                'If it's an error or a warning, set up the colors
                If CheckLogError(LE.LogType) Then IsError = True
                If CheckLogWarning(LE.LogType) Then Warn = True

            End If

            If StringIsNullOrEmpty(LE.LogStyleColor) Then
                Filter = ApplyFilters(LE)
                If String.IsNullOrEmpty(Filter) Then Filter = "#000000"
            Else
                Filter = LE.LogStyleColor
            End If



            LineHTML.Append(HTML_StartTable(0, 0, -1, "", "log_table_row", HTML_TableAlign.Center, -1, -1))
            LineHTML.Append(HTML_StartRow("", "", HTML_Align.Center, "", HTML_VertAlign.Top) & vbCrLf)

            ' Short time uses the culture-derived 24-hour LogTimeFormat; otherwise the culture's
            ' long time pattern is used.
            If gLogShortTime Then
                sTemp = LE.LogTime.ToString("MMM-dd") & " " & LE.LogTime.ToString(LogTimeFormat)
            Else
                sTemp = LE.LogTime.ToString("MMM-dd") & " " & LE.LogTime.ToLongTimeString
            End If

            If gLogShortTime Then
                FormatLogHTML_Util(sTemp, LineHTML, row, 1, HTML_Align.Left, True, "LogDateShort LogDateTime", Filter, IsError, Warn)
            Else
                FormatLogHTML_Util(sTemp, LineHTML, row, 1, HTML_Align.Left, True, "LogDateLong LogDateTime", Filter, IsError, Warn)
            End If

            ' A priority of 0 shows as a non-breaking space rather than "0".
            If LE.LogPriority = 0 Then
                sTemp = AddNBSP(1)
            Else
                sTemp = LE.LogPriority.ToString
            End If
            FormatLogHTML_Util(sTemp, LineHTML, row, 1, HTML_Align.Left, False, "LogPri", Filter, IsError, Warn)

            sTemp = LE.LogType
            FormatLogHTML_Util(sTemp, LineHTML, row, 3, HTML_Align.Left, False, "LogType", Filter, IsError, Warn)


            sTemp = LE.LogText
            FormatLogHTML_Util(sTemp, LineHTML, row, 8, HTML_Align.Left, False, "LogEntry", Filter, IsError, Warn)

            LineHTML.Append("</tr>" & vbCrLf)
            LineHTML.Append("</table>" & vbCrLf)

            ' The second row appears only when Log_Hide_FE is off and the entry has an error code
            ' of 1 or more, or a source. Example: error code 0 with source "Plugin" gives a second
            ' row with a blank error cell and the source indented by four spaces.
            If Not Web_UI_Log_Globals.Log_Hide_FE Then

                If LE.LogErrorCode < 1 And StringIsNullOrEmpty(LE.LogFrom) Then
                Else

                    LineHTML.Append(HTML_StartTable(0, 0, -1, "", "log_table_row", HTML_TableAlign.Center, -1, -1))
                    LineHTML.Append(HTML_StartRow("", "", HTML_Align.Center, "", HTML_VertAlign.Top) & vbCrLf)

                    sTemp = ""
                    ' Empty date and priority cells keep the error code and source lined up under
                    ' the type and text columns of the first row.
                    FormatLogHTML_Util(sTemp, LineHTML, row, 1, HTML_Align.Left, True, "LogDateTime", Filter, IsError, Warn)

                    sTemp = ""
                    FormatLogHTML_Util(sTemp, LineHTML, row, 1, HTML_Align.Left, True, "LogPri", Filter, IsError, Warn)

                    If LE.LogErrorCode = 0 Then
                        sTemp = AddNBSP(1)
                    Else
                        sTemp = LE.LogErrorCode.ToString
                    End If



                    FormatLogHTML_Util(sTemp, LineHTML, row, 3, HTML_Align.Left, False, "LogError", Filter, IsError, Warn)

                    If StringIsNullOrEmpty(LE.LogFrom) Then
                        sTemp = AddNBSP(1)
                    Else
                        sTemp = AddNBSP(4) & LE.LogFrom
                    End If
                    ' With Log_Show_From off the source cell is left out.
                    If Web_UI_Log_Globals.Log_Show_From Then FormatLogHTML_Util(sTemp, LineHTML, row, 8, HTML_Align.Left, False, "LogFrom", Filter, IsError, Warn)

                    LineHTML.Append("</tr>" & vbCrLf & vbCrLf)
                    LineHTML.Append("</table>" & vbCrLf)
                End If

            End If

            row = row Xor &H1

            Return LineHTML.ToString

        Catch ex As Exception
            WriteMon("Error", "Logging error outputting HTML format (" & Erl.ToString & "): " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            ' An empty string tells GetLogHTML to skip this entry.
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Appends one table cell. Error status wins and paints the text red; warning comes next and
    ''' paints it orange. Otherwise a filter starting with "#" becomes the font color, and any other
    ''' filter value replaces the striped class name (ClassPrefix plus row) as the cell's class,
    ''' with no font tag. An empty item becomes a non-breaking space so the cell is not empty.
    ''' </summary>
    Private Sub FormatLogHTML_Util(ByRef sItem As String, ByRef st As StringBuilder, ByRef row As Integer, ByVal Columns As Integer, ByVal ALIGN As Integer, ByVal NoWrap As Boolean, ClassPrefix As String, ByRef sFilter As String, ByRef bError As Boolean, ByRef bWarn As Boolean)

        Try
            If StringIsNullOrEmpty(sItem) Then sItem = AddNBSP(1)

            If StringIsNullOrEmpty(ClassPrefix) Then ClassPrefix = ""
            If StringIsNullOrEmpty(sFilter) Then sFilter = ""

            If bError = True Then
                st.Append(HTML_StartCell(ClassPrefix & row.ToString, Columns, CType(ALIGN, HTML_Align), NoWrap, 0, "", HTML_VertAlign.Top, 0, "") & vbCrLf)
                st.Append(HTML_StartFont("#FF0000") & vbCrLf)
                st.Append(sItem & vbCrLf)
                st.Append("</font>" & vbCrLf)
            Else
                If bWarn = True Then
                    st.Append(HTML_StartCell(ClassPrefix & row.ToString, Columns, CType(ALIGN, HTML_Align), NoWrap, 0, "", HTML_VertAlign.Top, 0, "") & vbCrLf)
                    st.Append(HTML_StartFont("#D58000") & vbCrLf)
                    st.Append(sItem & vbCrLf)
                    st.Append("</font>" & vbCrLf)
                Else
                    If sFilter.StartsWith("#") Then
                        st.Append(HTML_StartCell(ClassPrefix & row.ToString, Columns, CType(ALIGN, HTML_Align), NoWrap, 0, "", HTML_VertAlign.Top, 0, "") & vbCrLf)
                        st.Append(HTML_StartFont(sFilter) & vbCrLf)
                        st.Append(sItem & vbCrLf)
                        st.Append("</font>" & vbCrLf)
                    Else
                        st.Append(HTML_StartCell(sFilter, Columns, CType(ALIGN, HTML_Align), NoWrap, 0, "", HTML_VertAlign.Top, 0, "") & vbCrLf)
                        st.Append(sItem & vbCrLf)
                    End If
                End If
            End If
            st.Append("</td>")

        Catch ex As Exception
            WriteMon("Error", "Exception in log format utility (" & Erl.ToString & "): " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

    End Sub

    ''' <summary>
    ''' Builds a font tag whose color has passed CheckColor, so a blank or invalid value becomes
    ''' black.
    ''' </summary>
    Private Function HTML_StartFont(ByVal color As String) As String

        On Error Resume Next

        If String.IsNullOrEmpty(color) Then color = "#000000"
        If color.Trim = "" Then color = "#000000"
        color = CheckColor(color.Trim)

        Return "<Font Color=" & Chr(34) & color & Chr(34) & ">"

    End Function

    ''' <summary>
    ''' Accepts six hex digits, adding the "#", or seven characters starting with "#". The result is
    ''' upper-cased, and positions 2 to 7 must each be 0-9 or A-F. Example: "ff8800" becomes
    ''' "#FF8800", while "#12345G" or "red" returns "#000000".
    ''' </summary>
    Private Function CheckColor(ByVal Color As String) As String

        On Error Resume Next

        If Color.Length = 6 Then
            Color = "#" & Color
        ElseIf Color.Length = 7 Then
            If Left(Color, 1) <> "#" Then Return "#000000"
        Else
            Return "#000000"
        End If

        Color = Color.ToUpper

        For i1 As Integer = 2 To 7
            Select Case Mid(Color, i1, 1)
                Case "0"
                Case "1"
                Case "2"
                Case "3"
                Case "4"
                Case "5"
                Case "6"
                Case "7"
                Case "8"
                Case "9"
                Case "A"
                Case "B"
                Case "C"
                Case "D"
                Case "E"
                Case "F"
                Case Else
                    Return "#000000"
            End Select
        Next i1

        Return Color

    End Function

    ''' <summary>
    ''' Starts the flush thread only if none exists or the last one has ended. It is a background
    ''' thread, so it does not keep the process alive at exit.
    ''' </summary>
    Private Sub CheckLen()
        Dim LaunchThread As Boolean = False

        If CheckLenThread Is Nothing Then
            LaunchThread = True
        ElseIf CheckLenThread.IsAlive = False Then
            LaunchThread = True
        End If

        If LaunchThread Then
            CheckLenThread = New Thread(AddressOf CheckLen_Proc)
            CheckLenThread.Name = "Logging Class CheckLen"
            CheckLenThread.IsBackground = True
            CheckLenThread.Start()
        End If

    End Sub

    ''' <summary>
    ''' Loops forever with a 2.5 second pause between passes. A flush runs when history holds more
    ''' than four entries, more than four are waiting, or shutdown has begun, and only while
    ''' gPauseSystem is False. Example: three waiting entries with two in history are left until
    ''' more arrive. Errors inside a pass go to the console and the loop goes on; an exception
    ''' outside the inner Try ends the thread.
    ''' </summary>
    Private Sub CheckLen_Proc()
        Try

            Do

                Try

                    If colLogAdd Is Nothing Then
                        colLogAdd_Real = New Queue
                        colLogAdd = Queue.Synchronized(colLogAdd_Real)
                    End If

                    If Not ((colLog Is Nothing OrElse colLog.Count <= 4) AndAlso colLogAdd.Count <= 4) OrElse ShuttingDown Then
                        If gPauseSystem = False Then
                            SyncLock CheckLenWorkLock
                                CheckLen_Work()
                            End SyncLock
                        End If
                    End If

                Catch ex As Exception
                    Console.WriteLine("Error in CheckLen_Proc: " & ex.Message)
                End Try

                Thread.Sleep(2500)

            Loop

        Catch ex As Exception
            Console.WriteLine("Error in CheckLen_Proc, exiting thread: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Does one flush: it retries any batch left from a failed write, moves colLogAdd into both the
    ''' history queue and a new batch, writes the batch with AddLogRecords, then trims history to
    ''' the budget. Callers hold CheckLenWorkLock. If a write fails, the method returns early with
    ''' colLogHist still filled and skips trimming for this pass. The next pass retries that batch
    ''' first and drains nothing new until it succeeds.
    ''' </summary>
    Private Sub CheckLen_Work()
        Dim aLE As New LogEntry
        Dim tmpLen As Integer

        If colLog Is Nothing Then
            mvarCurLen = 0
            mvarRecount = 0
            Exit Sub
        End If

        ' With both queues empty the counters go back to zero and the pass ends before the retry
        ' below.
        If colLog.Count < 1 And colLogAdd.Count < 1 Then
            mvarCurLen = 0
            mvarRecount = 0
            Exit Sub
        End If

        If colLogHist Is Nothing Then
            colLogHist = New List(Of AlvoTra.LogDatabase.clsAddLog)
        Else

            ' A leftover batch is written before new entries are added, so entries reach the
            ' database in arrival order.
            If HSDBLog.AddLogRecords(colLogHist) = False Then Exit Sub
            colLogHist = New List(Of AlvoTra.LogDatabase.clsAddLog)
        End If

        Dim NewLogRec As AlvoTra.LogDatabase.clsAddLog = Nothing

        'Move the queue items to the list
        If colLogAdd.Count > 0 Then
            Dim queueCount As Integer = 0
            Do While colLogAdd.Count > 0
                aLE = CType(colLogAdd.Dequeue, LogEntry)
                NewLogRec = New AlvoTra.LogDatabase.clsAddLog
                NewLogRec.Log_ClassColor = aLE.LogStyleColor
                NewLogRec.Log_DateTime = aLE.LogTime
                NewLogRec.Log_Entry = aLE.LogText
                NewLogRec.Log_From = aLE.LogFrom
                NewLogRec.Log_Priority = aLE.LogPriority
                NewLogRec.Log_Type = aLE.LogType
                NewLogRec.ErrorCode = aLE.LogErrorCode
                NewLogRec.Log_DevID = aLE.LogDevID
                NewLogRec.Log_EventID = aLE.LogEventID

                Try
                    colLogHist.Add(NewLogRec)
                Catch

                End Try
                queueCount += 1

                ' During a large drain, Application.DoEvents is called every 50 entries so pending
                ' messages get processed.
                If queueCount Mod 50 = 0 Then
                    Application.DoEvents()
                    queueCount = 0
                    Application.DoEvents()
                End If

                'Add the entry
                Try
                    ' A failed enqueue is tried once more after 17 ms. If that also fails, the
                    ' entry still goes to the database but is missing from in-memory history.
                    colLog.Enqueue(aLE)
                Catch ex As Exception
                    Try
                        Thread.Sleep(17)
                        colLog.Enqueue(aLE)
                    Catch

                    End Try
                End Try

            Loop

            If HSDBLog IsNot Nothing AndAlso colLogHist IsNot Nothing Then
                If HSDBLog.AddLogRecords(colLogHist) = False Then Exit Sub
            End If

        End If

        ' Reached only after a successful write or when nothing was drained, so Nothing again
        ' means no batch is pending.
        colLogHist = Nothing

        'check to see if there are too many recored for the legnth of history kept
        Try
            ' Drops the oldest history entries until the total fits. Example: with a budget of
            ' 1000, a total of 1200 and entries of 150 characters, two are dropped (1050, then
            ' 900) and mvarRecount rises by 2.
            While mvarCurLen > mvarMaxLen
                If colLog Is Nothing Then
                    colLog_Real = New Queue
                    colLog = Queue.Synchronized(colLog_Real)
                    mvarCurLen = 0
                    mvarRecount = 0
                    Exit Sub
                End If
                If colLog.Count < 1 Then
                    mvarCurLen = 0
                    mvarRecount = 0
                    Exit Sub
                End If

                mvarRecount += 1
                Try
                    aLE = CType(colLog.Dequeue, LogEntry)
                Catch
                    aLE = Nothing
                End Try
                tmpLen = aLE.LogLength
                mvarCurLen -= tmpLen
                'This string length may not be perfect, if it's not, this will ensure we don't barf here
                If mvarCurLen < 0 Then
                    ' A negative total means the running count has drifted, so 99 forces the
                    ' rebuild below.
                    mvarRecount = 99
                    Exit While
                End If
            End While

            'If we're here and recount is > 49 then we had an error
            If mvarRecount > 49 Then
                ' After 50 drops in all, or a negative total, mvarCurLen is rebuilt from the
                ' LogLength of every entry now in history. Entries waiting in colLogAdd are not
                ' part of this sum.
                mvarCurLen = 0
                mvarRecount = 0
                'Rebuild the current length
                If colLog Is Nothing Then
                    colLog_Real = New Queue
                    colLog = Queue.Synchronized(colLog_Real)
                    Exit Sub
                End If
                If colLog.Count < 1 Then Exit Sub

                Dim aLogArr() As Object = colLog.ToArray()
                For i As Integer = 0 To aLogArr.Length - 1
                    Try
                        aLE = DirectCast(aLogArr(i), LogEntry)
                        mvarCurLen += aLE.LogLength
                    Catch ex As Exception

                    End Try
                Next
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception checking log length (" & Erl.ToString & "): " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

    End Sub

#End Region

End Class
End Namespace
