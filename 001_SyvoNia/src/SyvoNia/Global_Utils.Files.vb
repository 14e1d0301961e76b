' Shared helpers for device names, event lookups, reading text and script files, the startup log,
' size-based pruning of the log and energy databases, and gated debug output. Every size check
' goes through GetFileSize, which reports 0 for any file it cannot measure, so the callers treat a
' size below 1 as unknown and stop. The prune routines each use a module flag (In_PruneHSLog,
' In_PruneEnergyLog) so that a call made while one is running returns at once. They also use a
' last-run timestamp (LastLogPrune, LastEnergyPrune) so their informational monitor messages
' appear at most about once an hour. Debug helpers write only when their bit is set in gDebug.
Imports System.IO
Imports System.Text

Namespace SyvoNia
Partial Module Global_Utils

#Region "DeviceManagement"
    ''' <summary>
    ''' Returns the device's name as built by DeviceName with all three options off. Any exception
    ''' while building it gives an empty string, so callers never see an error from here.
    ''' </summary>
    Function GetDeviceNameLocation(ByRef dv As Scheduler.Classes.DeviceClass) As String
        Try
            GetDeviceNameLocation = DeviceName(dv, False, False, False)
        Catch ex As Exception
            GetDeviceNameLocation = ""
        End Try
    End Function
#End Region
#Region "Events"
    ''' <summary>
    ''' True only when EventManager returns an event for the name. If the lookup throws, the error
    ''' is written to the monitor and the function falls through to its default result, False.
    ''' </summary>
    Function EventExists(ByVal Name As String) As Boolean
        Dim i As Classes.EventClass = Nothing
        Try
            i = EventManager.GetEvent(Name)
            If i Is Nothing Then
                Return False
            End If
            Return True
        Catch ex As Exception
            WriteMon("Error", "GU_EventExists error, " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Function

    ''' <summary>
    ''' Defaults to True, so a null event or an exception also gives True. The result is False only
    ''' when the event's DONT_LOG misc flag is set.
    ''' </summary>
    Function EvLog(ByRef ev As Scheduler.Classes.EventClass) As Boolean
        EvLog = True
        Try
            If Not ev Is Nothing Then
                If ev.MiscCheck(Classes.evMISC.DONT_LOG) Then
                    Return False
                Else
                    Return True
                End If
            End If
        Catch ex As Exception

        End Try
    End Function
#End Region

#Region "FileHandling"
    ''' <summary>
    ''' FixPath normalizes the name first. A file that does not exist gives an empty string rather
    ''' than an error.
    ''' </summary>
    Function GetFile(ByVal fname As String) As String
        Dim f As String
        f = FixPath(fname)
        If Not File.Exists(f) Then Return ""
        Dim reader As New StreamReader(f)
        Dim ret As String = reader.ReadToEnd()
        reader.Close()
        Return ret
    End Function

    ''' <summary>
    ''' Return the size (in bytes) of file(fname)
    ''' </summary>
    ''' <param name="filename"></param>
    ''' <returns>the size of the file in bytes</returns>
    ''' <remarks></remarks>
    Function GetFileSize(ByVal filename As String) As Long
        ' A null, blank or missing name gives 0, and so does any failure reading FileInfo. Callers
        ' therefore cannot tell an empty file from an unreadable one, and they test for a size
        ' below 1.
        If filename Is Nothing Then Return 0
        If String.IsNullOrEmpty(filename.Trim) Then Return 0
        If Not File.Exists(filename) Then Return 0
        Try
            Dim fi As New FileInfo(filename)
            Return fi.Length
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Reads a page or script file into one string with every line ending normalized to LF, or to
    ''' CRLF when UseCrLf is set. ErrorCode is set to 200 on success and 404 on an exception. On the
    ''' early empty-string returns for a missing file or a bad encrypted file, ErrorCode is left as
    ''' the caller passed it.
    ''' </summary>
    Function TextFileToString(ByVal fname As String, ByVal absolute As Boolean, ByRef ErrorCode As Integer, Optional ByVal UseCrLf As Boolean = False) As String
        Dim s As String
        Dim f As String = ""
        Dim tmpA() As String
        Dim newLine As String
        Dim line As String = ""
        Dim contents As String = ""
        Dim dcontents As String = ""
        Dim Ext As String
        Dim Encrypted As Boolean
        Dim j As Integer
        Dim tcBuildup As New clsString

        newLine = ""
        Try
            ' A relative name resolves under gExePath\html\, so "x.vbh" with absolute False
            ' becomes gExePath\html\x.vbh.
            f = IIf(absolute = True, fname, gExePath & "\html\" & fname)

            If File.Exists(FixPath(f)) = False Then
                TextFileToString = ""
                Return TextFileToString
            End If

            Ext = IO.Path.GetExtension(FixPath(f)).ToUpper

            ' Only these four extensions take the decryption path, compared in upper case. Every
            ' other file is read as plain text.
            If Ext = ".VBH" OrElse Ext = ".JSH" OrElse Ext = ".ASH" OrElse Ext = ".VBEN" Then
                Encrypted = True
            Else
                Encrypted = False
            End If

            Dim Buf() As Byte
            Dim contentsUni As String = ""
            If Encrypted Then
                Buf = My.Computer.FileSystem.ReadAllBytes(FixPath(f))
                contentsUni = Encoding.Unicode.GetChars(Buf)
                If contentsUni IsNot Nothing Then
                    ' The content is first read as UTF-16. When it is longer than 6 characters and
                    ' lacks the HSENC2 marker, the same bytes are decoded again with code page
                    ' 1252. Content of 6 characters or fewer keeps the UTF-16 reading.
                    If contentsUni.Length > 6 Then
                        If contentsUni.StartsWith("HSENC2") Then
                            'HS4 encrypted text is read as Unicode
                        Else
                            'Assume this is a pre-v4 encrypted text file encoded with Windows-1252
                            contentsUni = Encoding.GetEncoding(1252).GetChars(Buf)
                        End If
                    End If
                End If
            Else
                'HS4 - NON encrypted text files use encoding UTF-8 ANSI WITHOUT BOM
                contentsUni = My.Computer.FileSystem.ReadAllText(FixPath(f), Encoding.Default)
            End If
            If Encrypted = True Then
                ' After decoding, the content must start with ENC or HSENC2, or the file is
                ' rejected with a monitor error and an empty result.
                If (contentsUni.StartsWith("ENC") = False) And (contentsUni.StartsWith("HSENC2") = False) Then
                    WriteMon("Error", "Reading script: " & fname & " Script does not appear to be encrypted properly.", "", 0, "HomeSeer", 0, True, 0, 0)
                    Return ""
                End If

                ' The ENC prefix is stripped and the rest is decrypted with CRYPTO_PW. HSENC2
                ' content is passed whole with an empty password, so the marker stays in the input
                ' given to DecryptData.
                If contentsUni.StartsWith("ENC") Then
                    dcontents = CryptoAPI.DecryptData(contentsUni.Substring(3), CRYPTO_PW, "", "")
                Else
                    dcontents = CryptoAPI.DecryptData(contentsUni, "", "", "")
                End If

                ' Decrypted text of 2 characters or fewer counts as a failure.
                If Len(dcontents) > 2 Then
                    ' The text is split on CR and stray LFs are removed, so CRLF, CR-only and
                    ' LF-after-CR all become one line each. For example, "a" CR LF "b" gives "a"
                    ' LF "b" LF in LF mode. Each piece gets a terminator, including the last one.
                    tmpA = Split(dcontents, vbCr)

                    For j = 0 To UBound(tmpA)
                        line = Replace(tmpA(j), vbLf, "")
                        If UseCrLf = True Then
                            tcBuildup.Add(line & vbCrLf)
                        Else
                            tcBuildup.Add(line & vbLf)
                        End If
                    Next
                Else
                    WriteMon("Error", "Reading script: " & fname & " Length of decrypted script is not valid at length of " & Convert.ToString(Len(dcontents)), "", 0, "HomeSeer", 0, True, 0, 0)
                    Return ""
                End If
            Else
                ' Plain files are split on CRLF only, so a bare LF inside a line is kept as it is.
                ' For example, "x" CRLF "y" becomes "x" LF "y" LF.
                Dim rip() As String = Split(contentsUni, vbCrLf)
                For j = 0 To UBound(rip)
                    If UseCrLf Then
                        tcBuildup.Add(rip(j) & vbCrLf)
                    Else
                        tcBuildup.Add(rip(j) & vbLf)
                    End If
                Next
            End If

            ErrorCode = 200
            Return tcBuildup.value
        Catch ex As Exception
            ' On any exception the caller gets a small HTTP-style response with an HTML error body
            ' in place of file contents, and ErrorCode 404.
            If gWebSvrLogErrorsEnabled Then WriteMon("Web Server Error 404-1", "Cannot serve file: " & f, "", 0, "HomeSeer", 0, True, 0, 0)
            ErrorCode = 404
            s = "HTTP/1.1 404 OK" & vbCrLf

            s = s & "Server: HomeSeer" & vbCrLf & vbCrLf

            s = s & "<HTML><BR><i>HomeSeer internal error</i><br>" & Err.Description & " File: " & fname & "</HTML>" & vbCrLf
            Return s
        End Try
    End Function

    ''' <summary>
    ''' Appends text to Logs\Startup.log under gExePath. The first call in a run rotates the old
    ''' file before appending.
    ''' </summary>
    Sub WriteStartupLog(ByVal txt As String)
        Dim f As String = ""

        ' this will write the startup log to the exe directory

        f = gExePath & "\Logs\Startup.log"
        ' gStartupLog is cleared right away, so the rotation runs only on the first call. If the
        ' move fails, the old file is deleted instead, so at most one previous startup log is
        ' kept.
        If gStartupLog = True Then
            gStartupLog = False
            ' open our log file, if it exists move it to the log folder and rename it
            If File.Exists(FixPath(f)) Then
                Try
                    If File.Exists(FixPath(gExePath & "\Logs\Previous_Startup.log")) Then File.Delete(FixPath(gExePath & "\Logs\Previous_Startup.log"))
                    File.Move(FixPath(f), FixPath(gExePath & "\Logs\Previous_Startup.log"))
                Catch ex As Exception
                    ' we probably havent enough rights to overwrite the last log file or
                    ' the file is open or something like that
                End Try
                ' just in case the move didnt work and it is still there
                ' well just delete it now
                ' we only keep one old log anyway
                If File.Exists(FixPath(f)) Then
                    Try
                        File.Delete(FixPath(f))
                    Catch ex As Exception

                    End Try
                End If
            End If
        End If
        ' Appends are serialized on loglock. Each call opens, writes and closes the file, so
        ' nothing stays open between calls.
        SyncLock loglock
            Try '  create or append
                Dim sw As StreamWriter = File.AppendText(FixPath(f))
                sw.Write(txt)
                sw.Close()
            Catch ex As Exception
                gLogEnabled = False 'To prevent endless recursion
                WriteMon("Error", "Unable to access startup log file (Startup.log): " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try
        End SyncLock

    End Sub

    ''' <summary>
    ''' Skips silently when there is no energy database object or its file is missing. A False
    ''' result from the vacuum is reported as a warning, and exceptions are swallowed.
    ''' </summary>
    Friend Sub VacuumEnergyDB()
        Try
            If HSDBEnergy Is Nothing Then Exit Sub
            If Not File.Exists(HSDBEnergy.GetDB) Then Exit Sub

            If (HSDBEnergy.VacuumEnergyDB() = False) Then
                WriteMon("Warning", "Maintenance (Vacuum) on the Energy database failed.", "", 0, "HomeSeer", 0, True, 0, 0)
            End If
        Catch err As Exception
        End Try
    End Sub

    ''' <summary>
    ''' A gLogSizeMB of 0 turns size pruning off. With a 300 MB file and a 250 MB limit, 300 &gt;
    ''' 250 gives True. An unmeasurable file gives False, and an exception gives True.
    ''' </summary>
    Friend Function DBLogNeedsPrune() As Boolean

        Try
            If gLogSizeMB = 0 Then
                Return False
            End If
            Dim DBSizeBytes As Long = GetFileSize(HSDBLog.GetDB)
            If DBSizeBytes < 1 Then Return False
            Dim DBSizeMB As Double = DBSizeBytes / (1024 * 1024)
            If DBSizeMB > gLogSizeMB Then
                Return True
            End If
            Return False

        Catch
            Return True
        End Try

    End Function

    ''' <summary>
    ''' Same test as DBLogNeedsPrune, against gEnergySizeMB. The existence and limit checks run
    ''' before the Try, so only the measuring step can take the exception path, which gives True.
    ''' </summary>
    Friend Function DBEnergyNeedsPrune() As Boolean

        If HSDBEnergy Is Nothing Then Return False
        If Not File.Exists(HSDBEnergy.GetDB) Then Return False
        If gEnergySizeMB = 0 Then Return False

        Try
            Dim DBSizeBytes As Long = GetFileSize(HSDBEnergy.GetDB)
            If DBSizeBytes < 1 Then Return False
            Dim DBSizeMB As Double = DBSizeBytes / (1024 * 1024)
            If DBSizeMB > gEnergySizeMB Then
                Return True
            End If
            Return False

        Catch
            Return True
        End Try

    End Function

    ''' <summary>
    ''' Prunes the log database of entires that are older than the configured limits
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub PruneHSLog()

        ' A call made while a prune is already running, or with no database object or file,
        ' returns at once without touching LastLogPrune.
        If In_PruneHSLog Then Exit Sub
        If HSDB Is Nothing Then Exit Sub
        If Not File.Exists(HSDBLog.GetDB) Then Exit Sub
        Dim sw As New Stopwatch
        sw.Start()
        Try
            fDEBUG_THREADPOOL("Prune HS log started...")

            ' we keep a lock around the pruning so that we do not have more than one instance running at a time
            In_PruneHSLog = True
            ' The first pass removes every record older than gLogDaysToKeep days. The count is
            ' taken before deleting so that it can be reported.
            Dim PruneTime As DateTime = Now.Subtract(New TimeSpan(gLogDaysToKeep, 0, 0, 0))
            Dim ToDelete As Integer
            Dim Deleted As Integer
            Dim DBSizeBytes As Long
            Dim DBSizeMB As Double
            Dim StartSizeMB As Double
            DBSizeBytes = GetFileSize(HSDBLog.GetDB)
            StartSizeMB = DBSizeBytes / (1024 * 1024)
            ToDelete = gLogSystem.GetDBLogDataMatchCount(PruneTime)
            If ToDelete > 0 Then

                If HSDBLog.DeleteLog(PruneTime) = False Then
                    WriteMon("Log Error", ToDelete.ToString & " failed to be deleted from the logging database - check the log for details or restart HS4 to attempt to resolve this issue.", "", 0, "HomeSeer", 0, True, 0, 0)
                Else
                    ' Informational messages are gated on more than 59 minutes since LastLogPrune.
                    ' That timestamp only moves once this gate has passed, so these messages
                    ' appear about hourly however often pruning runs.
                    If Now.Subtract(LastLogPrune).TotalMinutes > 59 Then WriteMon("Log Maintenance", ToDelete.ToString & " records, selected by date/time, were removed from the log database.", "", 0, "HomeSeer", 0, True, 0, 0)
                End If

            End If
            ' The size is measured without free pages, so rows deleted but not yet reclaimed count
            ' as freed space.
            DBSizeBytes = HSDBLog.GetSizeWithoutFreePages
            DBSizeMB = DBSizeBytes / (1024 * 1024)
            If gLogSizeMB > 0 AndAlso DBSizeMB > gLogSizeMB Then
                ' While the database is still over gLogSizeMB, the cutoff moves forward and older
                ' rows are deleted. Steps are 1 hour while cutoff+1h is before now-1h, then 5
                ' minutes while cutoff+5m is before now. With 30 days kept, that is roughly 718
                ' hourly steps, then 5-minute steps until the cutoff is within 5 minutes of now.
                Do While True
                    If PruneTime.AddHours(1) < Now.AddHours(-1) Then
                        PruneTime = PruneTime.AddHours(1)
                    ElseIf PruneTime.AddMinutes(5) < Now Then
                        PruneTime = PruneTime.AddMinutes(5)
                    Else
                        Exit Do
                    End If
                    ' Deleted adds up the matched counts even when DeleteLog reports failure. A
                    ' step that matches nothing skips the size check and moves on to the next
                    ' cutoff.
                    ToDelete = gLogSystem.GetDBLogDataMatchCount(PruneTime)
                    Deleted += ToDelete
                    If ToDelete > 0 Then
                        If HSDBLog.DeleteLog(PruneTime) = False Then
                            WriteMon("Log Error", ToDelete.ToString & " failed to be deleted from the logging database - check the log for details or restart HS4 to attempt to resolve this issue.", "", 0, "HomeSeer", 0, True, 0, 0)
                        End If
                    Else
                        Continue Do
                    End If
                    DBSizeBytes = HSDBLog.GetSizeWithoutFreePages
                    If DBSizeBytes < 1 Then
                        Exit Do
                    End If
                    DBSizeMB = DBSizeBytes / (1024 * 1024)
                    If DBSizeMB <= gLogSizeMB Then Exit Do
                Loop
                If Deleted > 0 Then
                    If Now.Subtract(LastLogPrune).TotalMinutes > 59 Then WriteMon("Log Maintenance", Deleted.ToString & " additional records were removed from the log database", "", 0, "HomeSeer", 0, True, 0, 0)
                End If
            End If


            ' A vacuum runs only when more than 5 MB was freed. Its errors are ignored so that the
            ' final report still runs.
            If StartSizeMB - DBSizeMB > 5 Then
                Try
                    HSDBLog.VacuumLogDB()
                Catch
                End Try
            End If

            ' This re-measures the real file size after any vacuum. The warning fires when the
            ' file exceeds the limit by more than 5 MB. For example, with a 100 MB limit and a 106
            ' MB file, the warning is written.
            DBSizeBytes = GetFileSize(HSDBLog.GetDB)
            DBSizeMB = DBSizeBytes / (1024 * 1024)
            If Now.Subtract(LastLogPrune).TotalMinutes > 59 Then WriteMon("Log Info", "The log database is currently " & Math.Round(DBSizeMB, 2).ToString & "MB in size.", "", 0, "HomeSeer", 0, True, 0, 0)
            If DBSizeMB > gLogSizeMB + 5 Then
                WriteMon("Log Warning", "Log database maintenance may be needed. (" & CInt(DBSizeMB).ToString & " >= " & gLogSizeMB.ToString & ")", "", 0, "HomeSeer", 0, True, 0, 0)
            End If
        Catch ex As Exception
            WriteMon("Log Error", "Exception pruning log database records: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            In_PruneHSLog = False
        End Try
        ' The guard flag is cleared on both the normal and the exception path, so a failed run
        ' does not block later runs.
        In_PruneHSLog = False
        If Now.Subtract(LastLogPrune).TotalMinutes > 59 Then
            LastLogPrune = Now
        End If
        sw.Stop()
        fDEBUG_THREADPOOL("Prune HS log ended, elapsed time: " & sw.ElapsedMilliseconds.ToString & " milliseconds")
    End Sub

    ''' <summary>
    ''' Energy pruning starts with CompactEnergyDatabase and then deletes detail hour by hour. All
    ''' early exits and finished paths jump to NextStep to report the deleted count.
    ''' </summary>
    Friend Sub PruneEnergyDatabase()
        If In_PruneEnergyLog Then Exit Sub
        If gEnergySizeMB = 0 Then Exit Sub
        If HSDBEnergy Is Nothing Then Exit Sub
        If Not File.Exists(HSDBEnergy.GetDB) Then Exit Sub

        'Only one thread may run at a time

        Dim Deleted As Integer
        Dim ToDelete As Integer
        Dim DBSizeBytes As Long

        Try
            ' This null branch cannot be reached after the guard above. If it were, it would also
            ' stamp LastEnergyPrune.
            If HSDBEnergy Is Nothing Then
                LastEnergyPrune = Now
                Exit Sub
            End If

            Dim prevSizeBytes As Long
            Dim DBSizeMB As Double
            Dim VaccumAttempted As Boolean = False

            In_PruneEnergyLog = True

            DBSizeBytes = GetFileSize(HSDBEnergy.GetDB)
            If DBSizeBytes < 1 Then GoTo NextStep
            DBSizeMB = DBSizeBytes / (1024 * 1024)
            If Now.Subtract(LastEnergyPrune).TotalMinutes > 59 Then WriteMon("Energy DB", "The Energy log database is currently " & Math.Round(DBSizeMB, 2).ToString & "MB in size.", "", 0, "HomeSeer", 0, True, 0, 0)
            ' The Energy DB size message is throttled by LastEnergyPrune. It is written before the
            ' limit check, so it appears even when no pruning is needed.
            If DBSizeMB <= gEnergySizeMB Then GoTo NextStep ' it is not too large yet, do nothing

            ' Compacting comes first. Records are deleted only if the file is still over the limit
            ' afterwards.
            CompactEnergyDatabase()

            DBSizeBytes = GetFileSize(HSDBEnergy.GetDB)
            If DBSizeBytes < 1 Then GoTo NextStep
            DBSizeMB = DBSizeBytes / (1024 * 1024)
            If DBSizeMB <= gEnergySizeMB Then GoTo NextStep

            Dim last As HomeSeerAPI.EnergyAPIModule.EnergyData = HSDBEnergy.GetEnergyLast()
            If last Is Nothing Then GoTo NextStep

            ' The walk starts one hour after Amount_End of the record from GetEnergyLast, moves an
            ' hour per pass, and stops once it reaches the current time.
            Dim SelDate As DateTime = last.Amount_End

            Do While True
                SelDate = SelDate.AddHours(1)
                If SelDate >= Now Then Exit Do
                ToDelete = HSDBEnergy.DeleteEnergyDetail(SelDate)
                Deleted += ToDelete
                ' Any pass that deletes rows clears VaccumAttempted. A vacuum is therefore tried
                ' whenever the file did not shrink after a deletion. Passes that delete nothing
                ' skip the size check.
                If ToDelete > 0 Then
                    VaccumAttempted = False
                Else
                    Continue Do
                End If
                prevSizeBytes = DBSizeBytes
                DBSizeBytes = GetFileSize(HSDBEnergy.GetDB)
                If DBSizeBytes < 1 Then Exit Do
                DBSizeMB = DBSizeBytes / (1024 * 1024)
                If prevSizeBytes <= DBSizeBytes Then
                    If VaccumAttempted = True Then Exit Do
                    VaccumAttempted = True
                    Try
                        HSDBEnergy.VacuumEnergyDB()
                    Catch
                    End Try
                End If
                If DBSizeMB <= gEnergySizeMB Then Exit Do
            Loop
            ' If the walk reaches the current time with the file still over the limit, a warning
            ' reports the size against gEnergySizeMB.
            If DBSizeMB <= gEnergySizeMB Then GoTo NextStep
            WriteMon("Energy DB Warning", "Energy database maintenance may be needed. (" & CInt(DBSizeMB).ToString & " >= " & gEnergySizeMB.ToString & ")", "", 0, "HomeSeer", 0, True, 0, 0)
NextStep:
            ' The deleted count and the new size are reported only when something was removed and
            ' the hourly throttle allows it. DBSizeMB keeps its last value if the file cannot be
            ' measured.
            If Deleted > 0 Then
                If Now.Subtract(LastEnergyPrune).TotalMinutes > 59 Then
                    DBSizeBytes = GetFileSize(HSDBEnergy.GetDB)
                    If DBSizeBytes > 0 Then DBSizeMB = DBSizeBytes / (1024 * 1024)
                    WriteMon("Energy DB Maintenance", Deleted.ToString & " additional records were removed from the energy database to reduce its size to " & Math.Round(DBSizeMB, 2).ToString & "MB.", "", 0, "HomeSeer", 0, True, 0, 0)
                End If
            End If
        Catch ex As Exception
            WriteMon("Energy DB Error", "Exception pruning energy database records: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            In_PruneEnergyLog = False
        End Try
        In_PruneEnergyLog = False

        If Now.Subtract(LastEnergyPrune).TotalMinutes > 59 Then
            LastEnergyPrune = Now
        End If

    End Sub

    ''' <summary>
    ''' An exception inside Compact_Energy_Data is absorbed by the inner handler. The outer handler
    ''' logs other exceptions and clears In_PruneEnergyLog, so a failure during a prune does not
    ''' leave the flag set.
    ''' </summary>
    Friend Sub CompactEnergyDatabase()
        If HSDBEnergy Is Nothing Then Exit Sub
        If Not File.Exists(HSDBEnergy.GetDB) Then Exit Sub

        Try
            Dim ToDelete As Integer = 0

            Try
                ToDelete = HSDBEnergy.Compact_Energy_Data()
            Catch
                ToDelete = -1
            End Try

        Catch ex As Exception
            WriteMon("Energy DB Error", "Exception compacting energy database records: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            In_PruneEnergyLog = False
        End Try
    End Sub

#End Region

#Region "Logging"
    ''' <summary>
    ''' Each of these helpers writes only when its flag bit is set in gDebug. The HH format is a
    ''' 24-hour clock.
    ''' </summary>
    Public Sub fDEBUG_THREADPOOL(ByVal txt As String)
        ' Each helper tests its own DebugFlags bit. Threadpool, event, email and status text goes
        ' to the monitor with a timestamp prefix, while the others go to WriteDebugLog tagged with
        ' their flag.
        If (gDebug And Scheduler.DebugFlags.DF_THREADPOOL) <> 0 Then
            WriteMon("THREADPOOL DEBUG", Format(Now, "HH:mm:ss:ffff") & ": " & txt, "", 0, "HomeSeer", 0, True, 0, 0)
        End If
    End Sub
    Public Sub fDEBUG_SCRIPTS(ByVal txt As String)
        If (gDebug And Scheduler.DebugFlags.DF_SCRIPTS) <> 0 Then
            WriteDebugLog(txt, Scheduler.DebugFlags.DF_SCRIPTS, False, False, False, False, False)
        End If
    End Sub
    Public Sub fDEBUG_EVENTS(ByVal txt As String)
        If (gDebug And Scheduler.DebugFlags.DF_EVENTS) <> 0 Then
            WriteMon("EVENT DEBUG", Format(Now, "HH:mm:ss:ffff") & ": " & txt, "", 0, "HomeSeer", 0, True, 0, 0)
        End If
    End Sub
    Public Sub fDEBUG_EMAIL(ByVal txt As String)
        If (gDebug And Scheduler.DebugFlags.DF_EMAIL) <> 0 Then
            WriteMon("EMAIL DEBUG", Format(Now, "HH:mm:ss:ffff") & ": " & txt, "", 0, "HomeSeer", 0, True, 0, 0)
        End If
    End Sub

    Public Sub fDEBUG_CONDITIONS(ByVal txt As String)
        If (gDebug And Scheduler.DebugFlags.DF_CONDITIONS) <> 0 Then
            WriteDebugLog(txt, Scheduler.DebugFlags.DF_CONDITIONS, False, False, False, False, False)
        End If
    End Sub
    Public Sub fDEBUG_STATUS_CHANGE(ByVal txt As String)
        If (gDebug And Scheduler.DebugFlags.DF_STATUS_CHANGES) <> 0 Then
            WriteMon("STATUS DEBUG", Format(Now, "HH:mm:ss:ffff") & ": " & txt, "", 0, "HomeSeer", 0, True, 0, 0)
        End If
    End Sub
    Public Sub fDEBUG_TRACE(ByVal txt As String)
        If (gDebug And Scheduler.DebugFlags.DF_TRACE) <> 0 Then
            WriteDebugLog(txt, Scheduler.DebugFlags.DF_TRACE, False, False, False, False, False)
        End If
    End Sub
    Public Sub fDEBUG_PI_CALLS(ByVal txt As String)
        If (gDebug And Scheduler.DebugFlags.DF_PI_CALLS) <> 0 Then
            WriteDebugLog(txt, Scheduler.DebugFlags.DF_PI_CALLS, False, False, False, False, False)
        End If
    End Sub
    Public Sub fDEBUG_DATABASE(ByVal txt As String)
        If (gDebug And Scheduler.DebugFlags.DF_DATABASE) <> 0 Then
            WriteDebugLog(txt, Scheduler.DebugFlags.DF_DATABASE, False, False, False, False, False)
        End If
    End Sub
    Public Sub fDEBUG_SERVER(ByVal txt As String)
        If (gDebug And Scheduler.DebugFlags.DF_SERVER) <> 0 Then
            WriteDebugLog(txt, Scheduler.DebugFlags.DF_SERVER, False, False, False, False, False)
        End If
    End Sub
    Public Sub fDEBUG_VR(ByVal txt As String)
        If (gDebug And Scheduler.DebugFlags.DF_VR) <> 0 Then
            WriteDebugLog(txt, Scheduler.DebugFlags.DF_VR, False, False, False, False, False)
        End If
    End Sub

    ''' <summary>
    ''' Appends a hex and text dump of a server data buffer to Debug Logs\Server_Data.log, creating
    ''' the folder if it is missing. The whole call is serialized on ServerDataWriteLock.
    ''' </summary>
    Public Sub WriteServerData(ByVal Index As Integer, ByVal Data() As Byte)
        Dim f As String = "\Server_Data.log"
        Dim d As String = ""
        Dim s As String = ""
        Dim tmp As String = ""
        Dim Notstring As Boolean = False
        Dim webdat As String = ""
        SyncLock ServerDataWriteLock
            ' The DF_SERVER test runs inside the lock, and Exit Sub leaves the SyncLock block
            ' normally.
            If (gDebug And Scheduler.DebugFlags.DF_SERVER) = 0 Then Exit Sub
            If Data Is Nothing Then
                s = "(No Data, Empty)"
                Notstring = True
            ElseIf Data.Length = 0 Then
                s = "(No Data, Empty)"
                Notstring = True
            Else
                s = BytesToDebugString(Data)
            End If
            d = gExePath & "\Debug Logs"
            If Directory.Exists(FixPath(d)) = False Then Directory.CreateDirectory(FixPath(d))
            ' Each dump starts with a separator and a header line giving the date, the time and
            ' the Index.
            tmp = vbCrLf & "-----------------------------------------------" & vbCrLf & Now.Year.ToString & "-" & Now.Month.ToString & "-" & Now.Day.ToString & "_" & Format(Now, "HH:mm:ss:ffff") & ": " & "Index=" & Index.ToString & vbCrLf
            Try
                Dim sw As StreamWriter = File.AppendText(FixPath(d & f))
                sw.Write(tmp)
                sw.Close()
            Catch ex As Exception
                WriteMon("Error", "Error in WriteServerData(1) writing file: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try
            If Notstring Then
                Try
                    Dim sw As StreamWriter = File.AppendText(FixPath(d & f))
                    sw.Write(s & vbCrLf)
                    sw.Close()
                Catch ex As Exception
                    WriteMon("Error", "Error in WriteServerData(2) writing file: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                End Try
            Else
                Dim a() As String
                ' The debug string is split on hyphens. The same indices fi..FinalLength select
                ' both the pieces shown and the bytes that WebEncoding decodes, so each row pairs
                ' pieces with the bytes at those positions.
                a = Split(s, "-")
                If Not a Is Nothing Then
                    If a.Length > 0 Then
                        Dim fi, FinalLength As Integer
                        fi = 0
                        FinalLength = 15
                        ' Rows cover 16 positions. For a 20-byte buffer, the first row is 0..15
                        ' and the second is 16..19, because FinalLength is clamped to UBound(a).
                        ' The loop ends once a row reaches the last index.
                        Do While True
                            If fi > UBound(a) Then fi = UBound(a)
                            If FinalLength > UBound(a) Then FinalLength = UBound(a)
                            tmp = ""
                            For i As Integer = fi To FinalLength
                                If tmp.Trim = "" Then
                                    tmp = a(i)
                                Else
                                    tmp = tmp & " " & a(i)
                                End If
                            Next
                            Try
                                ' A decode failure puts ERROR in that row's text column instead of
                                ' stopping the dump.
                                webdat = WebEncoding.GetString(Data, fi, FinalLength - fi + 1)
                            Catch ex As Exception
                                webdat = "ERROR"
                            End Try
                            tmp = tmp & " : " & webdat
                            Try
                                Dim sw As StreamWriter = File.AppendText(FixPath(d & f))
                                sw.Write(tmp & vbCrLf)
                                sw.Close()
                            Catch ex As Exception
                                WriteMon("Error", "Error in WriteServerData(3) writing file: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                            End Try
                            If FinalLength >= UBound(a) Then Exit Do
                            fi = FinalLength + 1
                            FinalLength = FinalLength + 16
                        Loop
                    End If
                End If
            End If
        End SyncLock
    End Sub
#End Region


End Module
End Namespace
