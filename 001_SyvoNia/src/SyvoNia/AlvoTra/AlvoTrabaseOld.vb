' Loads a SQLite configuration file with an .hsd extension into the device list and the event
' manager. LoadConfig hands a cleaned path to LoadConfig_HSD. That method first checks integrity
' and, if needed, restores from a backup. It then stores the path with SetDB and checks the
' version stored in the Control table. Finally it loads devices, event groups, events, counters
' and timers, in that order. Has_DB_Integrity and GetDBVersion each open their own short-lived
' connection through GetConnectionADODB, which retries failed opens and builds its connection
' string with GetConnectString. GetDBVersion reads the file named in mDBFileName, so SetDB has to
' run before it.
#Region "Imports"
Imports System.IO
Imports System.Data.SQLite
Imports System.Text.RegularExpressions
Imports HomeSeerAPI
Imports SyvoNia.Database_Utils
Imports Scheduler
Imports Scheduler.Classes

#End Region

#Region "Homeseer Database"
Namespace SyvoNia.AlvoTra

    Partial Public Class AlvoTrabaseOld

#Region "Module Variables"

#End Region

        ''' <summary>
        ''' Returns whatever LoadConfig_HSD returns; the name goes through FixPath and Trim first,
        ''' so trailing spaces cannot hide the extension that LoadConfig_HSD tests.
        ''' </summary>
        Public Function LoadConfig(ByVal FileName As String) As Boolean
            Dim rVal As Boolean = False
            Dim bIsXML As Boolean = False

            FileName = FixPath(FileName).Trim
            rVal = LoadConfig_HSD(FileName)
            Return rVal
        End Function

        Friend BadDevices As List(Of Integer)

#Region "HSD loading functions"

        ''' <summary>
        ''' Returns False on a missing or non-.hsd file, on an unreadable or unsupported version, or
        ''' when a whole loading stage throws. A failure on one device or one event is only logged
        ''' and loading carries on. DBLoaded is cleared before loading and set again only after the
        ''' timers stage.
        ''' </summary>
        Private Function LoadConfig_HSD(ByVal filename As String) As Boolean
            Dim result As Boolean = False
            Dim dvc As DeviceClass = Nothing
            Dim colDevices As List(Of DeviceClass)
            Dim evt As EventClass = Nothing
            Dim colEvents As List(Of EventClass)
            Dim where As String = ""
            Dim colEvGroups As EventGroup()
            Dim bTempbool As Boolean
            Dim tempint16 As Short
            Dim Status As Boolean = True
            Dim LCSec As String = ""
            Dim bFatalError As Boolean = False
            Dim sError As String = ""
            Dim sLastStep As String = ""
            Dim iTry As Integer = 0
            Dim bInvalidDB As Boolean

            Dim LCSecCurr As String = "Load Config"

            ' The FileExists guard matters because GetConnectionADODB creates a file that is
            ' missing, so without it the integrity check would create an empty database. If the
            ' file is corrupt and no backup exists, loading continues with the damaged file and
            ' the version check decides.
            If FileExists(filename) AndAlso Not Has_DB_Integrity(filename) Then
                WriteMon("Error", "Configuration file is corrupt, attempting to restore from backup", "", 0, "HomeSeer", 0, True, 0, 0)
                ' Example: house.hsd gives the backup name house.last.hsd. Replace ignores case,
                ' so ".HSD" matches as well.
                Dim backup As String = Microsoft.VisualBasic.Replace(filename, ".hsd", ".last.hsd", 1, -1, Microsoft.VisualBasic.CompareMethod.Text)
                If File.Exists(backup) Then
                    Try
                        ' Saving the damaged copy and deleting the original are each wrapped so
                        ' that a failure does not stop the restore; File.Copy without overwrite
                        ' throws if a ".bad" file already exists.
                        File.Copy(filename, filename & ".bad")
                    Catch ex As Exception
                    End Try
                    Try
                        File.Delete(filename)
                    Catch ex As Exception
                    End Try
                    ' File.Copy is called without overwrite, so it relies on the delete above
                    ' having removed the original; this call sits outside any Try in this method.
                    File.Copy(backup, filename)
                End If
            End If

            iTry += 1 '1
            DBLoaded = False
            result = False
            Dim dbVer As String = ""
            Dim DBFile As String = ""
            Dim bIsSQLite As Boolean = False
            Try
                'Look for file
                where = filename.Trim
                ' The last four characters are uppercased, so both "x.hsd" and "x.HSD" pass; any
                ' other extension logs an error and returns False before any database access.
                If Microsoft.VisualBasic.Right(where.ToUpper, 4) = ".HSD" Then
                    If Not File.Exists(FixPath(where)) Then
                        WriteMon("Warning", "Cannot load configuration, file is missing: " & FixPath(where) & " (File will be created)", "", 0, "HomeSeer", 0, True, 0, 0)
                        result = False
                        Exit Function
                    End If
                    bIsSQLite = True
                    ' SetDB records the path in mDBFileName; GetDBVersion passes an empty name to
                    ' GetConnectionADODB and so opens this path.
                    SetDB(FixPath(where))
                    Try
                    Catch ex As Exception
                        'trap else do here
                    End Try
                Else
                    WriteMon("Error", "LoadConfig was passed a filename that does not appear to have an HSD extension: " & filename, "", 0, "HomeSeer", 0, True, 0, 0)
                    result = False
                    Exit Function
                End If
            Catch ex As Exception
                WriteMon("LoadConfigDB", "Exception error accessing configuration database: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                result = False
                Exit Function
            End Try

            'We got the database (hopefully)

            'VERSION CHECK FIRST
            DBVersion_from_DB = GetDBVersion(bInvalidDB)

            ' InvalidDatabase stays True when the query fails or when row 1 of Control has no
            ' database_version column, so loading stops before any device or event is touched.
            If bInvalidDB Then
                WriteMon("Error", "Failed to get version information from configuration database (invalid database), data NOT loaded.", "", 0, "HomeSeer", 0, True, 0, 0)
                result = False
                Exit Function
            End If

            If DBVersion_from_DB < 1 Then
                WriteMon("Error", "Failed to get version information from configuration database, data NOT loaded.", "", 0, "HomeSeer", 0, True, 0, 0)
                result = False
                Exit Function
            End If

            ' Only the exact value 20130227 gets through: for example 20130226 stops here,
            ' 20130228 stops at the Case > branch below, and -1 from a failed read already stopped
            ' at the check above.
            If DBVersion_from_DB < 20130227 Then
                WriteMon("Error", "The configuration database is an older version, please update HS3 first, cannot load this database.", "", 0, "HomeSeer", 0, True, 0, 0)
                result = False
                Exit Function
            End If

            Select Case DBVersion_from_DB
                Case 20130227 'Current Version
                Case > 20130227
                    WriteMon("Error", "You cannot use a newer version of the HomeSeer database with this version of this software.", "", 0, "HomeSeer", 0, True, 0, 0)
                    WriteMon("Error", "Your HomeSeer database is newer than what this version of HomeSeer expected.", "", 0, "HomeSeer", 0, True, 0, 0)
                    WriteMon("Error", "Your HomeSeer database is version " & DBVersion_from_DB.ToString & " and this version of this program expected " & 20130227.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
                    result = False
                    Exit Function
            End Select

            LCSec = ""
            ' A Nothing result is replaced by an empty list, so the warning and the loop below
            ' behave the same for a null or an empty device set.
            colDevices = GetDevices(LCSec)
            Try
            Catch ex As Exception
                'trap else do here
            End Try
            If colDevices Is Nothing Then
                colDevices = New List(Of DeviceClass)
            End If
            If colDevices.Count = 0 Then
                WriteMon("Warning", "Configuration database has no devices in it: " & where, "", 0, "HomeSeer", 0, True, 0, 0)
            End If
            ' The device list is cleared before loading even when no devices were read, so nothing
            ' from an earlier load survives.
            DV_Request(DeviceList_Request.clear, "")
            WriteMon("Database", "Loading Devices...", "", 0, "HomeSeer", 0, True, 0, 0)

            Try
                tempint16 = 0

                Dim bDevErrorFlagged(255) As Boolean
                For n As Integer = 0 To 254
                    bDevErrorFlagged(n) = False
                Next

                ' Every non-null entry is counted, including ones rejected for a bad reference or
                ' a failed create; with three devices of which one has HSRef 0, the log still
                ' reports 3 total devices loaded.
                For Each dvc In colDevices
                    If dvc Is Nothing Then
                        Continue For
                    End If
                    tempint16 = tempint16 + 1
                    If dvc.HSRef < 1 Then
                        WriteMon("Error", "Bad device found in database - reference is null. ", "", 0, "HomeSeer", 0, True, 0, 0)
                    Else
                        sLastStep = "dv.name"
                        ' A blank name is replaced before create so the device never enters the
                        ' list nameless; sLastStep lets the outer Catch report which step threw.
                        If StringIsNullOrEmpty(dvc.HSName) Then dvc.HSName = "no name in config"
                        If Not DV_Request(DeviceList_Request.create, dvc) Then
                            WriteMon("Error", "Device " & DeviceName(dvc, False, False, False) & " encountered an error being loaded from the database.  Check the log for additional details if available.", "", 0, "HomeSeer", 0, True, 0, 0)
                        End If
                    End If
                Next
                WriteMon(LCSecCurr, tempint16.ToString & " total devices loaded.", "", 0, "HomeSeer", 0, True, 0, 0)
            Catch ex As Exception
                WriteMon(LCSecCurr, "Exception error loading devices (" & sLastStep & "): " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                result = False
                Exit Function
            End Try

            ' Existing events are removed before groups and events are read, so the database
            ' replaces the event set rather than merging into it; this must come before
            ' DBSetGroups and AddEvent.
            EventManager.RemoveAllEventsIHopeYouKnowWhatYouAreDoing()       'this calls rebuildACCesslist
            WriteMon(LCSecCurr, "Loading Event Groups...", "", 0, "HomeSeer", 0, True, 0, 0)

            Try
                ' Groups are loaded before events so that events can be added against them;
                ' DBSetGroups runs only for a non-empty array, and its returned Status is not
                ' checked afterwards.
                colEvGroups = GetEventGroups()
                If colEvGroups IsNot Nothing Then
                    If colEvGroups.Count > 0 Then
                        Status = EventManager.DBSetGroups(colEvGroups)
                    End If
                End If
            Catch ex As Exception
                WriteMon("LoadConfigDB", "Exception error loading EVENT GROUP data: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                result = False
                Exit Function
            End Try

            WriteMon(LCSecCurr, "Loading Events...", "", 0, "HomeSeer", 0, True, 0, 0)
            Try
                ' A Nothing or empty result skips the loop, and the log then reports 0 events.
                colEvents = GetEvents()
                Try
                Catch ex As Exception

                End Try


                tempint16 = 0

                If colEvents Is Nothing Then
                Else
                    If colEvents.Count < 1 Then
                    Else
                        ' loop through and add all events from hsd file to the event manager
                        ' get the new events from the database instead
                        Dim evGroup As EventGroup = Nothing
                        Dim evName As String = ""
                        For Each evt In colEvents
                            Try
                                If evt Is Nothing Then
                                    Continue For
                                End If
                                tempint16 = tempint16 + 1
                                bTempbool = True
                                Dim bAdjusted As Boolean = False

                                ' There are three reference cases. A reference below 1 gets a new
                                ' one and is logged as invalid further down, because bTempbool
                                ' stays True while bAdjusted stays False. A reference already in
                                ' use, for example a second event with evRef 5, also gets a new
                                ' one but is not logged. An unused positive reference is kept.
                                If evt.evRef < 1 Then
                                    evt.evRef = EventManager.GenEvRef()
                                ElseIf Not CheckEvRefUnused(evt.evRef) Then
                                    evt.evRef = EventManager.GenEvRef()
                                    bAdjusted = True
                                Else
                                    bTempbool = False
                                End If

                                sLastStep = "ev.Recurring_Last"
                                evName = evt.Name
                                'lets look for recurring events and convert the mvarRI value to RecurringInterval
                                For Each recevTrig As EvTrig_BASE In evt.Triggers.GetAllOf(TRIGGER_TYPE.periodic)
                                    ' A periodic trigger that is not an EvTrig_RECURRING fails the
                                    ' CType and is skipped.
                                    If recevTrig Is Nothing Then Continue For
                                    If recevTrig.TriggerType = TRIGGER_TYPE.periodic Then
                                        Dim pTrig As EvTrig_RECURRING = Nothing
                                        Try
                                            pTrig = CType(recevTrig, EvTrig_RECURRING)
                                        Catch ex As Exception
                                            pTrig = Nothing
                                        End Try
                                        ' This moves the old interval into RecurringInterval and
                                        ' zeroes it. For example, mvarRI of 90 seconds becomes a
                                        ' RecurringInterval of 90 seconds and mvarRI becomes 0, so
                                        ' a later load finds nothing left to convert.
                                        If pTrig IsNot Nothing Then 'need to adjust the recurring interval
                                            If pTrig.mvarRI.TotalSeconds > 0 Then 'does it have the old recurring interval value are we upgrading it?
                                                pTrig.RecurringInterval = pTrig.mvarRI 'use the newer system
                                                pTrig.mvarRI = New TimeSpan(0) 'reset the old value
                                            End If
                                        End If

                                    End If
                                Next

                                'lets look for recurring global conditions and convert the mvarRI value to RecurringInterval
                                If evt.EvGroup IsNot Nothing AndAlso evt.EvGroup.GlobalConditions IsNot Nothing Then
                                    ' The same conversion runs for the group's global conditions;
                                    ' if several events point to the same group object, only the
                                    ' first pass changes anything because mvarRI is already zero
                                    ' afterwards.
                                    For Each recevTrig As EvTrig_BASE In evt.EvGroup.GlobalConditions.GetAllOf(TRIGGER_TYPE.periodic)
                                        If recevTrig Is Nothing Then Continue For
                                        If recevTrig.TriggerType = TRIGGER_TYPE.periodic Then
                                            Dim pTrig As EvTrig_RECURRING = Nothing
                                            Try
                                                pTrig = CType(recevTrig, EvTrig_RECURRING)
                                            Catch ex As Exception
                                                pTrig = Nothing
                                            End Try
                                            If pTrig IsNot Nothing Then 'need to adjust the recurring interval
                                                If pTrig.mvarRI.TotalSeconds > 0 Then 'does it have the old recurring interval value are we upgrading it?
                                                    pTrig.RecurringInterval = pTrig.mvarRI 'use the newer system
                                                    pTrig.mvarRI = New TimeSpan(0) 'reset the old value
                                                End If
                                            End If

                                        End If
                                    Next

                                End If

                                ' Every trigger is scanned here rather than only the periodic
                                ' subset. A recurring trigger whose last run still holds the
                                ' default Date value (#12:00:00 AM#) gets Now, so its interval
                                ' counts from load time.
                                For Each recevTrig As EvTrig_BASE In evt.Triggers.GetAll
                                    If recevTrig Is Nothing Then Continue For
                                    If recevTrig.TriggerType = TRIGGER_TYPE.periodic Then
                                        Dim pTrig As EvTrig_RECURRING = Nothing
                                        Try
                                            pTrig = CType(recevTrig, EvTrig_RECURRING)
                                        Catch ex As Exception
                                            pTrig = Nothing
                                        End Try
                                        If pTrig IsNot Nothing Then 'need to adjust the recurring interval
                                            If pTrig.Recurring_Last = #12:00:00 AM# Then
                                                pTrig.Recurring_Last = Now 'default to now
                                            End If
                                        End If
                                    End If
                                Next

                                ' Only the below-1 case from the reference check reaches this log;
                                ' reassigned duplicates have bAdjusted set and kept references
                                ' cleared bTempbool.
                                If bTempbool And Not bAdjusted Then
                                    WriteMon(LCSecCurr, "Error: An event was found with an invalid event reference.  --- Event: " & EventName(evt), "", 0, "HomeSeer", 0, True, 0, 0)
                                End If
                                'have to always override the adding action into the event manager object with db actions so make sure we clear the
                                ' action data first and make sure that we get saving ennabled in the event while we are at it (and it is ok to save it)
                                evt.ConditionalActions = New List(Of clsActionsInEvent)
                                evt.ConditionalActions.Add(New clsActionsInEvent(-1))
                                If evt.Actions.Count() > 0 Then evt.ConditionalActions(0) = evt.Actions
                                ' The True argument is passed on every event, after the actions
                                ' list has been rebuilt.
                                EventManager.AddEvent(evt, True)
                            Catch ex As Exception
                                WriteMon(LCSecCurr, "Exception error loading event named " & evName & ": " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                            End Try
                        Next

                        Try
                            ' Orphan groups can only be found once every event has been added;
                            ' this runs only when at least one event was read, and a failure
                            ' returns False although the events are already in the manager.
                            EventManager.RemoveOrphanGroups()
                        Catch ex As Exception
                            WriteMon("LoadConfigDB", "Exception error loading secondary EVENT GROUP data: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                            result = False
                            Exit Function
                        End Try
                    End If
                End If

                ' The reported total is the number of non-null events attempted, not the number
                ' added without error.
                WriteMon(LCSecCurr, tempint16.ToString & " total events loaded.", "", 0, "HomeSeer", 0, True, 0, 0)

            Catch ex As Exception
                WriteMon(LCSecCurr, "Exception error loading events (" & sLastStep & "): " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                result = False
                Exit Function
            End Try

            WriteMon(LCSecCurr, "Loading COUNTERS...", "", 0, "HomeSeer", 0, True, 0, 0)
            Try
                ' Counters and then timers are handed over only when the arrays are non-empty; an
                ' exception in either stage returns False with DBLoaded still False.
                Dim oCounters() As clsCOUNTER = GetAllCounters()
                If oCounters IsNot Nothing Then
                    If oCounters.Count > 0 Then
                        Status = EventManager.DBSetCounters(oCounters)
                    End If
                End If
            Catch ex As Exception
                WriteMon("LoadConfigDB", "Exception error loading COUNTER data: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                result = False
                Exit Function
            End Try

            WriteMon(LCSecCurr, "Loading TIMERS...", "", 0, "HomeSeer", 0, True, 0, 0)
            Try
                Dim oTimers() As clsTIMER = GetAllTimers()
                If oTimers IsNot Nothing Then
                    If oTimers.Count > 0 Then
                        Status = EventManager.DBSetTimers(oTimers)
                    End If
                End If
            Catch ex As Exception
                WriteMon("LoadConfigDB", "Exception error loading TIMER data: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                result = False
                Exit Function
            End Try

            ' This is the only place DBLoaded becomes True, so every early exit above leaves it
            ' False from the reset at the start.
            DBLoaded = True
            result = True
            Return result
        End Function

        Friend Function Has_DB_Integrity(sFile As String) As Boolean

            Dim Result As String = ""
            Dim bStatus As Boolean = True
            Dim con As SQLiteConnection = Nothing
            Dim cmd As SQLiteCommand = Nothing
            Dim dr As SQLiteDataReader = Nothing

            ' Read mode gives a read-only connection string, unless GetConnectionADODB switches to
            ' read/write on its retry path.
            con = GetConnectionADODB(AlvoTrabaseOld.DBOpenMode.Read, sFile)
            If con Is Nothing Then Return False

            Try
                cmd = con.CreateCommand()
                cmd.CommandText = "PRAGMA integrity_check"
                dr = cmd.ExecuteReader
                If dr.HasRows Then
                    While dr.Read()
                        Result = dr.GetString(0)
                        Select Case True
                            Case Result.Contains("ok")
                                bStatus = True
                            Case Else
                                bStatus = False
                        End Select
                        Exit While
                    End While
                    dr.Close()
                Else
                    bStatus = False
                End If
            Catch ex As Exception
                bStatus = False
            Finally
                cmd.Dispose()
                con.Close()
                con.Dispose()
            End Try
            Return bStatus
        End Function

        ''' <summary>
        ''' Reads row ID 1 of the Control table from the file in mDBFileName and finds the column
        ''' whose lowercased name is database_version. For example, "Database_Version" matches.
        ''' ReadDB is then handed rVal and that column's index. InvalidDatabase is set True on entry
        ''' and cleared only when the column is found. A missing connection, no row or an exception
        ''' gives -1.
        ''' </summary>
        Public Function GetDBVersion(ByRef InvalidDatabase As Boolean) As Integer
            Dim rVal As Integer = -1
            InvalidDatabase = True
            Dim con As SQLiteConnection = Nothing
            Dim cmd As SQLiteCommand = Nothing
            Dim dr As SQLiteDataReader = Nothing

            con = GetConnectionADODB(AlvoTrabaseOld.DBOpenMode.Read, "")
            If con Is Nothing Then Return -1
            Try
                cmd = con.CreateCommand()
                cmd.CommandText = "select * from Control WHERE ID = 1"

                dr = cmd.ExecuteReader
                If dr.HasRows Then
                    While dr.Read()
                        For i As Integer = 0 To dr.FieldCount - 1
                            If dr.GetName(i).ToLower = "database_version" Then
                                ReadDB(rVal, dr, i)
                                InvalidDatabase = False
                                Exit For
                            End If
                        Next
                    End While
                    dr.Close()
                    Return rVal
                Else
                    dr.Close()
                    'Cannot read the control object at all
                    Return -1
                End If
            Catch ex As Exception
                fDEBUG_DATABASE("Exception in GetDBVersion: " & ex.Message)
                InvalidDatabase = True
                Return -1
            Finally
                cmd.Dispose()
                con.Close()
                con.Dispose()
            End Try
        End Function


#End Region

        ''' <summary>
        ''' Read mode opens read-only (read/write on the last retry), but a missing file is
        ''' created and opened read/write regardless of Mode.
        ''' </summary>
        Private Function GetConnectionADODB(ByVal Mode As DBOpenMode, Optional ByVal sDBFilename As String = "") As SQLiteConnection

            Dim dbfile As String = ""
            Dim iTimes As Integer = 0
            Dim IsReadOnly As Boolean
            Dim DelayTime As TimeSpan
            Dim bKilledJournal As Boolean

            If Mode = DBOpenMode.Read Then
                IsReadOnly = True
            Else
                IsReadOnly = False
            End If

            ' An empty name falls back to the path stored by SetDB; either way the name passes
            ' through FixPath.
            If sDBFilename <> "" Then
                dbfile = FixPath(sDBFilename)
            Else
                dbfile = FixPath(mDBFileName)
            End If

            ' The debug line is written only when bit 256 of gDebug is set.
            If (gDebug And 256) = 256 Then WriteDebugLog("GetADOConnection: " & dbfile, 256, False, False, False, False, False)

            Dim con As SQLiteConnection = Nothing

            ' Open retries: the first four failures each wait 5 seconds (20 s in all), the fifth
            ' retries once read/write so SQLite can roll back a leftover "-journal" file itself,
            ' and the sixth returns Nothing.
            Do
                Try
                    con = New SQLiteConnection
                    If FileExists(dbfile) Then
                        'Existing database
                        If Not bWroteDBName Or
                            (gDBFileNamePrev <> mDBFileName And gDBFileNamePrev <> "") Then
                            ' The opening message is written once through the shared bWroteDBName
                            ' flag. It is written again while gDBFileNamePrev is non-empty and
                            ' differs from mDBFileName.
                            WriteMon("Database", "Opening (Mode=" & IIf(IsReadOnly, "Read Only", "Read/Write") & ") up HomeSeer database " & dbfile, "", 0, "HomeSeer", 0, True, 0, 0)
                            bWroteDBName = True
                        End If
                        Try
                            con.ConnectionString = GetConnectString(dbfile, IsReadOnly)
                            con.Open()
                        Catch ex As Exception
                            ' iTimes counts only the waiting retries; Continue Do starts the next
                            ' pass with a fresh SQLiteConnection and a connection string rebuilt
                            ' from the current IsReadOnly.
                            If iTimes < 4 Then
                                WriteMon("Warning", "Database failed to open, waiting then retrying..." & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                                Threading.Thread.Sleep(5000)
                                iTimes += 1
                            ElseIf Not bKilledJournal Then
                                IsReadOnly = False
                                bKilledJournal = True
                            Else
                                WriteMon("Error", "Database failed to open.  File: " & dbfile & ", Exception=" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                                Return Nothing
                            End If
                            Continue Do
                        End Try
                    Else
                        ' A file that does not exist has its directory created if needed, is
                        ' created empty by SQLiteConnection.CreateFile and is then opened; any
                        ' failure here returns Nothing without retrying.
                        Try
                            Dim CreateDBPath As String
                            con.ConnectionString = GetConnectString(dbfile, False)
                            CreateDBPath = Path.GetDirectoryName(dbfile)
                            If Directory.Exists(CreateDBPath) = False Then
                                Directory.CreateDirectory(CreateDBPath)
                            End If
                            SQLiteConnection.CreateFile(dbfile)
                            con.Open()
                        Catch ex As Exception
                            WriteMon("Error", "Database failed to be created or opened. File: " & dbfile & ", Exception=" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                            Return Nothing
                        End Try
                    End If
                    Return con
                Catch ex As Exception
                    WriteMon("Error", "GetConnection error " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                    Return Nothing
                End Try
            Loop
            Return Nothing
        End Function


        ''' <summary>
        ''' Builds the SQLite connection string with UTF-16 encoding, full synchronous writes and
        ''' the read-only flag. For example, "x.hsd" with True gives "data
        ''' source=x.hsd;useutf16encoding=True;synchronous=Full;read only=True". An empty name is
        ''' logged and gives "".
        ''' </summary>
        Private Function GetConnectString(ByVal DBFile As String, ByVal bReadOnly As Boolean) As String
            If String.IsNullOrEmpty(DBFile) Then
                WriteMon("Error", "DB Connection string cannot be generated with a null file name.", "", 0, "HomeSeer", 0, True, 0, 0)
                fDEBUG_DATABASE("DB Connection string was called with a null database file name.")
                Return ""
            End If

            If bReadOnly Then
                Return "data source=" & DBFile & ";useutf16encoding=True;synchronous=Full;read only=True"
            Else
                Return "data source=" & DBFile & ";useutf16encoding=True;synchronous=Full;read only=False"
            End If
        End Function


        ''' <summary>
        ''' Returns the path last stored by SetDB, the same one GetDBVersion and GetConnectionADODB
        ''' fall back to.
        ''' </summary>
        Public Function GetDB() As String
            Return mDBFileName
        End Function
        ''' <summary>
        ''' Stores the path after FixPath so that later comparisons and opens use the normalised
        ''' form; it logs only when bit 256 of gDebug is set.
        ''' </summary>
        Public Sub SetDB(ByVal sDatapath As String)
            If (gDebug And 256) = 256 Then WriteDebugLog("SetDB(" & sDatapath & ")", 256, False, False, False, False, False)
            mDBFileName = FixPath(sDatapath)
        End Sub
        ''' <summary>
        ''' Applies FixPath before testing, so callers may pass names that have not been normalised
        ''' yet.
        ''' </summary>
        Private Function FileExists(ByVal fpath As String) As Boolean
            If File.Exists(FixPath(fpath)) Then Return True
            Return False
        End Function


    End Class

End Namespace


#End Region
