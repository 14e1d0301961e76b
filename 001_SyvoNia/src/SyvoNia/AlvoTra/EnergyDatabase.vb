' Manages a SQLite database of energy readings: it creates the schema, upgrades older files in
' place, compacts the file, reads the schema version and looks up the per-kWh rate for a given
' moment. Every operation gets its own connection from GetConnectionADODB. That method resolves
' the path held in mDBFileName, creates a missing file, and retries or sets aside a file that will
' not open. Each method that opens a connection closes it before returning. SetDB or
' CreateEnergyDB must set the file name before any database call, because the connection code
' reads it. The rate lookup, malformation check, upgrade, vacuum and version read hold DBLock for
' their whole body, so only one of them uses the file at a time; CreateEnergyDB and the table
' helpers do not take the lock.
Option Strict Off
Option Explicit On
Imports System.Data.SQLite
Imports Scheduler
Imports System.IO
Imports HomeSeerAPI

Namespace SyvoNia.AlvoTra
Partial Friend Class EnergyDatabase
    ''' <summary>
    ''' Set once the "Opening ... database" monitor line has been written, so GetConnectionADODB
    ''' logs the file name only on the first open.
    ''' </summary>
    Private bWroteDBName As Boolean = False
    ''' <summary>
    ''' Compared with mDBFileName in GetConnectionADODB; when it is nonblank and differs, the
    ''' opening line is logged again even after bWroteDBName is set.
    ''' </summary>
    Private gDBFileNamePrev As String = ""
    ''' <summary>
    ''' Path of the database file used by every connection. CreateEnergyDB stores it after FixPath
    ''' and SetDB stores it as given; FixPath runs on it again whenever a connection is built.
    ''' </summary>
    Private mDBFileName As String = ""
    Private NameSet As Boolean = False
    ''' <summary>
    ''' Shared lock object that serializes the methods using SyncLock on it, so their connections to
    ''' the one file never overlap.
    ''' </summary>
    Private DBLock As New Object
    Private ExceptCount As Integer = 0
    Private In_Compact As Boolean = False

    ''' <summary>
    ''' Looks up a Rates row whose day range, or Everyday flag, covers the start time's weekday and
    ''' whose time range covers its time of day. The weekday is passed as the DayOfWeek number
    ''' (Sunday 0 to Saturday 6) and the time as TimeSpan text, so a Tuesday at 14:30 queries with 2
    ''' and "14:30:00". When several rows match, each Read overwrites Rate, so the last row read
    ''' wins. Connection or query failures return 0, not the global rate.
    ''' </summary>
    Public Function GetEnergyRate(ByVal StartTime As DateTime, Optional ByVal EndTime As DateTime = Nothing) As Double
        'Returns the current electrical rate per KwH based on the start time
        'If no match is found in the rates database the global energy rate is returned
        Dim Rate As Double = Global_Vars.gEnergyRatekwh
        Dim SQLCommand As String = ""
        Dim SQLconnect As SQLiteConnection = Nothing
        Dim SQLcommand2 As SQLiteCommand = Nothing
        Dim SQLreader2 As SQLiteDataReader = Nothing
        Dim DayOftheWeek As DayOfWeek
        Dim TimeofDay As TimeSpan
        SyncLock (DBLock)
            Try
                ' Exclusive mode maps to a read/write open in GetConnectionADODB. The connection
                ' is closed in Finally on every path, including the early return below.
                SQLconnect = GetConnectionADODB(DBOpenMode.Exclusive)
                If SQLconnect Is Nothing Then
                    fDEBUG_DATABASE("Failed to get an exclusive connection to the Energy database in CreateEnergyDB")
                    Return 0
                End If
                DayOftheWeek = StartTime.DayOfWeek
                TimeofDay = StartTime.TimeOfDay
                SQLcommand2 = SQLconnect.CreateCommand
                SQLCommand = "SELECT * FROM Rates WHERE ((@DayOfWeek BETWEEN Day_Start AND Day_End) OR Everyday = 1 ) "
                SQLCommand &= "AND (@TimeOfDay BETWEEN Time_Start AND Time_End);"
                SQLcommand2.CommandText = SQLCommand
                SQLcommand2.Parameters.AddWithValue("@DayOfWeek", CInt(DayOftheWeek))
                SQLcommand2.Parameters.AddWithValue("@TimeOfDay", TimeofDay.ToString)
                SQLreader2 = SQLcommand2.ExecuteReader
                If SQLreader2.HasRows = False Then
                    'no match on rates table so just assume a flat rate
                Else
                    While SQLreader2.Read()
                        Rate = SQLreader2.Item("Rate")
                    End While
                End If
                SQLreader2.Close()
            Catch SQLex As SQLiteException
                WriteMon("Database", "SQL Error in getting energy rate: " & Erl() & ", = " & SQLex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                Return 0
            Catch ex As Exception
                WriteMon("Database", "General Exception Error getting energy rate: " & Erl() & ", = " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                Return 0
            Finally
                If SQLcommand2 IsNot Nothing Then SQLcommand2.Dispose()
                If SQLconnect IsNot Nothing Then
                    SQLconnect.Close()
                    SQLconnect.Dispose()
                End If
            End Try
            ' Reached only after the Try completes without error; the catches return 0 themselves.
            Return Rate
        End SyncLock
    End Function

    ''' <summary>
    ''' Builds a fresh schema in the file named by dbname: a Control row with ID 1 and version 102,
    ''' the Energy device table with three name/location indexes, and the EnergyData readings table
    ''' with indexes on device and start/end times. The path is stored in mDBFileName first because
    ''' GetConnectionADODB reads it; for a missing file that call creates the directory and an empty
    ''' file. Any failure, such as a table that already exists, is logged and returns False, and
    ''' tables made before it remain. Rates and graph tables come later from AlterEnergyDB, which
    ''' raises the version to 103.
    ''' </summary>
    Public Function CreateEnergyDB(ByVal dbname As String) As Boolean
        Dim SQLCommand As String = ""
        dbname = FixPath(dbname)
        mDBFileName = dbname
        Dim SQLconnect As SQLiteConnection = Nothing
        Dim SQLcommand2 As SQLiteCommand = Nothing
        fDEBUG_DATABASE("Create Energy DB: " & dbname)
        Try
            SQLconnect = GetConnectionADODB(DBOpenMode.Exclusive)
            If SQLconnect Is Nothing Then
                fDEBUG_DATABASE("Failed to get an exclusive connection to the Energy database in CreateEnergyDB")
                Return False
            End If
            ' Control holds a single row (ID 1) whose Database_Version is what GetDBVersion reads
            ' back.
            SQLCommand = "CREATE TABLE [Control]("
            SQLCommand &= "[ID] integer NOT NULL UNIQUE,"
            SQLCommand &= "[Database_Version] integer NOT NULL UNIQUE"
            SQLCommand &= ");"
            SQLcommand2 = SQLconnect.CreateCommand
            SQLcommand2.CommandText = SQLCommand
            SQLcommand2.ExecuteNonQuery()
            SQLcommand2.Dispose()

            SQLCommand = "INSERT INTO [Control] ("
            SQLCommand &= "[ID],[Database_Version]"
            SQLCommand &= ") VALUES ("
            SQLCommand &= "1, 102"
            SQLCommand &= ");"
            SQLcommand2 = SQLconnect.CreateCommand
            SQLcommand2.CommandText = SQLCommand
            SQLcommand2.ExecuteNonQuery()
            SQLcommand2.Dispose()

            ' The command text holds the CREATE TABLE and three CREATE INDEX statements together,
            ' and ExecuteNonQuery runs each statement in turn.
            SQLCommand = "CREATE TABLE [Energy] ("
            ' Seven columns in total; AlterEnergyDB treats an Energy table with six as an older
            ' layout lacking ParentRef.
            SQLCommand &= "[dvRef] integer PRIMARY KEY NOT NULL,"
            SQLCommand &= "[Name] text,"
            SQLCommand &= "[Location] text,"
            SQLCommand &= "[Location2] text,"
            SQLCommand &= "[DateAdded] datetime NOT NULL,"
            SQLCommand &= "[EnergyType] integer,"
            SQLCommand &= "[ParentRef] integer"
            SQLCommand &= ");"
            SQLCommand &= "CREATE INDEX [IX_Name] ON [Energy] ([Name]);"
            SQLCommand &= "CREATE INDEX [IX_Location] ON [Energy] ([Location]);"
            SQLCommand &= "CREATE INDEX [IX_Location_2] ON [Energy] ([Location2]);"
            SQLcommand2 = SQLconnect.CreateCommand
            SQLcommand2.CommandText = SQLCommand
            SQLcommand2.ExecuteNonQuery()
            SQLcommand2.Dispose()

            ' Each EnergyData row is one reading for a device (dvRef) over Amount_Start to
            ' Amount_End, with its own Rate column that AlterEnergyDB may backfill.
            SQLCommand = "CREATE TABLE [EnergyData] ("
            SQLCommand &= "[ID] integer PRIMARY KEY AUTOINCREMENT NOT NULL,"
            SQLCommand &= "[dvRef] integer,"
            SQLCommand &= "[Direction] integer,"
            SQLCommand &= "[Amount] real,"
            SQLCommand &= "[Amount_Start] datetime NOT NULL,"
            SQLCommand &= "[Amount_End] datetime NOT NULL,"
            SQLCommand &= "[Duration] integer,"
            SQLCommand &= "[Rate] real,"
            SQLCommand &= "[UserCode] integer"
            SQLCommand &= ");"
            SQLCommand &= "CREATE INDEX [IX_Ref] ON [EnergyData] ([dvRef]);"
            SQLCommand &= "CREATE INDEX [IX_AStart] ON [EnergyData] ([Amount_Start]);"
            SQLCommand &= "CREATE INDEX [IX_AEnd] ON [EnergyData] ([Amount_End]);"
            SQLcommand2 = SQLconnect.CreateCommand
            SQLcommand2.CommandText = SQLCommand
            ' This last command is left for the Finally block to dispose, unlike the earlier ones,
            ' which are disposed inline.
            SQLcommand2.ExecuteNonQuery()

            Return True
        Catch SQLex As SQLiteException
            WriteMon("Database", "SQL Error creating ENERGY database on " & Erl() & ", = " & SQLex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Return False
        Catch ex As Exception
            WriteMon("Database", "General Exception Error creating ENERGY database on " & Erl() & ", = " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Return False
        Finally
            If SQLcommand2 IsNot Nothing Then SQLcommand2.Dispose()
            If SQLconnect IsNot Nothing Then
                SQLconnect.Close()
                SQLconnect.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Adds the Rates table that GetEnergyRate queries, using the caller's open connection, which
    ''' it neither opens nor closes. Any error, including the table already existing, is caught and
    ''' ignored, so the caller cannot tell whether the table was created.
    ''' </summary>
    Public Sub CreateRateTable(ByRef SQLconnect As SQLiteConnection)
        Dim SQLCommand As String = ""
        Dim SQLcommand2 As SQLiteCommand = Nothing
        Try
            ' Day_Start and Day_End bound the weekday numbers matched with BETWEEN, and Time_Start
            ' and Time_End bound the time of day. Everyday = 1 makes a row match any weekday.
            SQLCommand = "CREATE TABLE [Rates] ("
            SQLCommand &= "[ID] integer PRIMARY KEY AUTOINCREMENT NOT NULL,"
            SQLCommand &= "[Day_Start] integer,"
            SQLCommand &= "[Day_End] integer,"
            SQLCommand &= "[Time_Start] datetime NOT NULL,"
            SQLCommand &= "[Time_End] datetime NOT NULL,"
            SQLCommand &= "[Rate] real,"
            SQLCommand &= "[Everyday] integer"
            SQLCommand &= ");"
            SQLcommand2 = SQLconnect.CreateCommand
            SQLcommand2.CommandText = SQLCommand
            SQLcommand2.ExecuteNonQuery()
        Catch ex As Exception
        Finally
            SQLcommand2.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same pattern as CreateRateTable: it creates GraphData on the caller's connection
    ''' and ignores any error. AlterEnergyDB calls it only when sqlite_master lacks the table, then
    ''' stores default graph data through the same connection.
    ''' </summary>
    Public Sub CreateGraphDataTable(ByRef SQLconnect As SQLiteConnection)
        Dim SQLCommand As String = ""
        Dim SQLcommand2 As SQLiteCommand = Nothing
        Try
            SQLCommand = "CREATE TABLE [GraphData] ("
            SQLCommand &= "[ID] integer PRIMARY KEY AUTOINCREMENT NOT NULL,"
            SQLCommand &= "[Name] text,"
            SQLCommand &= "[Type] integer,"
            SQLCommand &= "[Interval] integer,"
            SQLCommand &= "[StartDate] text,"
            SQLCommand &= "[EndDate] text,"
            SQLCommand &= "[GoBack] integer,"
            SQLCommand &= "[gbInterval] integer,"
            SQLCommand &= "[Timespan] integer,"
            SQLCommand &= "[tsInterval] integer,"
            SQLCommand &= "[FirstOf] integer,"
            SQLCommand &= "[DynamicCalc] integer,"
            SQLCommand &= "[dvRefs] text,"
            SQLCommand &= "[Width] integer,"
            SQLCommand &= "[Height] integer,"
            SQLCommand &= "[MobileWidth] integer,"
            SQLCommand &= "[MobileHeight] integer,"
            SQLCommand &= "[DefaultGraph] integer,"
            SQLCommand &= "[YAxis] integer,"
            SQLCommand &= "[IsLocked] integer,"
            SQLCommand &= "[IsVisible] integer"
            SQLCommand &= ");"
            SQLcommand2 = SQLconnect.CreateCommand
            SQLcommand2.CommandText = SQLCommand
            SQLcommand2.ExecuteNonQuery()
        Catch ex As Exception
        Finally
            SQLcommand2.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Creates the Graphs table on the caller's connection and ignores any error; AlterEnergyDB
    ''' runs it only when the table is absent.
    ''' </summary>
    Public Sub CreateGraphsTable(ByRef SQLconnect As SQLiteConnection)
        Dim SQLCommand As String = ""
        Dim SQLcommand2 As SQLiteCommand = Nothing
        Try
            SQLCommand = "CREATE TABLE [Graphs] ("
            SQLCommand &= "[ID] integer PRIMARY KEY AUTOINCREMENT NOT NULL,"
            SQLCommand &= "[Name] text,"
            SQLCommand &= "[DefaultGraph] integer,"
            SQLCommand &= "[IsLocked] integer,"
            SQLCommand &= "[IsVisible] integer,"
            SQLCommand &= "[MultiLayered] integer,"
            SQLCommand &= "[dvRefs] text"
            SQLCommand &= ");"
            SQLcommand2 = SQLconnect.CreateCommand
            SQLcommand2.CommandText = SQLCommand
            SQLcommand2.ExecuteNonQuery()
        Catch ex As Exception
        Finally
            SQLcommand2.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Creates LinkedGraphs, whose rows pair a PrimaryID with a LinkedID. Like the other helpers,
    ''' it uses the caller's connection and swallows errors.
    ''' </summary>
    Public Sub CreateLinkedGraphsTable(ByRef SQLconnect As SQLiteConnection)
        Dim SQLCommand As String = ""
        Dim SQLcommand2 As SQLiteCommand = Nothing
        Try
            SQLCommand = "CREATE TABLE [LinkedGraphs] ("
            SQLCommand &= "[ID] integer PRIMARY KEY AUTOINCREMENT NOT NULL,"
            SQLCommand &= "[PrimaryID] integer,"
            SQLCommand &= "[LinkedID] integer"
            SQLCommand &= ");"
            SQLcommand2 = SQLconnect.CreateCommand
            SQLcommand2.CommandText = SQLCommand
            SQLcommand2.ExecuteNonQuery()
        Catch ex As Exception
        Finally
            SQLcommand2.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Reports True when no read/write connection can be obtained. GetConnectionADODB retries,
    ''' deletes the journal and may then rename an unopenable file to its "-bad.hsd" name, so a True
    ''' result can leave the original file moved aside. A missing file is created rather than
    ''' reported. On success the probe connection is closed immediately.
    ''' </summary>
    Public Function DB_Is_Malformed() As Boolean
        'called multiple times at start up.  Creates the connection and tests if malformed.
        Dim SQLconnect As SQLiteConnection = Nothing

        SyncLock (DBLock)
            SQLconnect = GetConnectionADODB(DBOpenMode.ReadWrite)
            If SQLconnect Is Nothing Then
                Return True
            Else
                SQLconnect.Close()
                SQLconnect.Dispose()
                Return False
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Adds missing columns and tables to the current Energy database
    ''' </summary>
    ''' <remarks></remarks>
    Public Function AlterEnergyDB() As String
        Dim SQLCommand As String
        Dim sResult As String = ""

        Dim SQLconnect As SQLiteConnection = Nothing
        Dim SQLCommand1 As SQLiteCommand = Nothing
        Dim SQLcommand2 As SQLiteCommand = Nothing
        Dim SQLreader As SQLiteDataReader = Nothing

        ' Each flag starts True and is cleared when sqlite_master shows that its table already
        ' exists, so only missing tables are created.
        Dim CreateRatesTable As Boolean = True
        Dim bCreateGraphDataTable As Boolean = True
        Dim bCreateLinkedGraphsTable As Boolean = True
        Dim bCreateGraphsTable As Boolean = True
        Dim RateUpdated As Boolean = False

        fDEBUG_DATABASE("AlterEnergyDB")

        SyncLock (DBLock)
            SQLconnect = GetConnectionADODB(DBOpenMode.ReadWrite)
            Try
                'check for parent column
                Try
                    SQLCommand1 = SQLconnect.CreateCommand
                    SQLCommand = "SELECT * FROM Energy LIMIT 1"
                    SQLCommand1.CommandText = SQLCommand
                    SQLreader = SQLCommand1.ExecuteReader
                    ' The Energy table made by CreateEnergyDB has seven columns; six means an
                    ' older file without ParentRef, so the column is appended. Errors from the
                    ' check or the ALTER are ignored and the upgrade continues.
                    If SQLreader.FieldCount = 6 Then 'does not have parent ref
                        Try
                            SQLCommand = "ALTER TABLE Energy ADD COLUMN ParentRef integer;"
                            SQLcommand2 = SQLconnect.CreateCommand
                            SQLcommand2.CommandText = SQLCommand
                            SQLcommand2.ExecuteNonQuery()
                            sResult &= "|Altered|"
                        Catch ex As Exception
                        Finally
                            SQLcommand2.Dispose()
                        End Try
                    End If
                Catch ex As Exception
                Finally
                    ' The reader is closed before the next query reuses the connection and the
                    ' SQLreader variable.
                    If SQLreader IsNot Nothing Then SQLreader.Close()
                    SQLCommand1.Dispose()
                End Try

                'check for missing column in control table
                Try
                    SQLCommand1 = SQLconnect.CreateCommand
                    SQLCommand = "SELECT * FROM control LIMIT 1"
                    SQLCommand1.CommandText = SQLCommand
                    SQLreader = SQLCommand1.ExecuteReader
                    ' A Control table with only ID and Database_Version gains CCUpdated. A table
                    ' that already has it returns three fields and is left alone.
                    If SQLreader.FieldCount = 2 Then 'does not have the CCUpdated column
                        Try
                            SQLCommand = "ALTER TABLE control ADD COLUMN CCUpdated integer;"
                            SQLcommand2 = SQLconnect.CreateCommand
                            SQLcommand2.CommandText = SQLCommand
                            SQLcommand2.ExecuteNonQuery()
                            sResult &= "|Control Altered|"
                        Catch ex As Exception
                        Finally
                            SQLcommand2.Dispose()
                        End Try
                    End If
                Catch ex As Exception
                Finally
                    If SQLreader IsNot Nothing Then SQLreader.Close()
                    SQLCommand1.Dispose()
                End Try

                Try
                    ' The RateUpdated config flag makes the following backfill a one-time step;
                    ' once it is saved as True, later runs skip the backfill.
                    RateUpdated = CBool(SyvoNia.Global_Utils.GetConfigSetting("", "Settings", "RateUpdated", CStr(False)))
                    If RateUpdated = False Then 'check for updating rates from config file
                        Dim gEnergyRate As Double = Convert.ToDouble(SyvoNia.Global_Utils.GetConfigSetting("", "Settings", "gEnergyRatekwh", ".13"))
                        SQLCommand1 = SQLconnect.CreateCommand
                        ' Readings stored with a rate of 0 or 1 take the configured kWh rate, read
                        ' with ".13" passed as the fallback value; all other rows keep their rate.
                        SQLCommand = "UPDATE EnergyData SET Rate = @Rate WHERE Rate = 1 OR Rate = 0"
                        SQLCommand1.CommandText = SQLCommand
                        SQLCommand1.Parameters.AddWithValue("@Rate", gEnergyRate)
                        SQLCommand1.ExecuteNonQuery()
                        ' The flag is saved only after the UPDATE succeeds. An exception skips the
                        ' save, so the backfill runs again on the next call.
                        SyvoNia.Global_Utils.SaveConfigSetting("", "Settings", "RateUpdated", True, False, "")
                    End If
                Catch ex As Exception
                Finally
                    SQLCommand1.Dispose()
                End Try

                Try
                    SQLCommand1 = SQLconnect.CreateCommand
                    ' Lists which of the four optional tables exist; each name found clears its
                    ' create flag below.
                    SQLCommand = "SELECT name FROM sqlite_master WHERE type='table' AND name='Rates' or name='GraphData' or name='LinkedGraphs' or name='Graphs';"
                    SQLCommand1.CommandText = SQLCommand
                    SQLreader = SQLCommand1.ExecuteReader
                    If SQLreader.HasRows Then
                        While SQLreader.Read()
                            Select Case SQLreader.Item("name")
                                Case "Rates"
                                    CreateRatesTable = False
                                Case "Graphs"
                                    bCreateGraphsTable = False
                                Case "GraphData"
                                    bCreateGraphDataTable = False
                                Case "LinkedGraphs"
                                    bCreateLinkedGraphsTable = False
                            End Select
                        End While
                    End If
                Catch ex As Exception
                Finally
                    SQLreader.Close()
                    SQLCommand1.Dispose()
                End Try

                ' The creates run in this order on one connection. Each helper swallows its own
                ' errors, so the "|Added ...|" markers are appended even if a create failed.
                If CreateRatesTable = True Then
                    CreateRateTable(SQLconnect)
                    sResult &= "|Added Rates|"
                End If

                If bCreateGraphsTable = True Then
                    CreateGraphsTable(SQLconnect)
                    sResult &= "|Added Graphs|"
                End If

                If bCreateLinkedGraphsTable = True Then
                    CreateLinkedGraphsTable(SQLconnect)
                    sResult &= "|Added LinkedGraphs|"
                End If

                If bCreateGraphDataTable = True Then
                    CreateGraphDataTable(SQLconnect)
                    sResult &= "|Added GraphData|"

                    ' Default graph rows are written only when GraphData was just created, so
                    ' existing graph data is not duplicated on later upgrades.
                    SaveDefaultGraphData(SQLconnect)
                End If

                Try
                    ' The version is set to 103 on every call, whether or not anything changed.
                    SQLCommand = "UPDATE control SET database_version=103;"
                    SQLCommand1 = SQLconnect.CreateCommand
                    SQLCommand1.CommandText = SQLCommand
                    SQLCommand1.ExecuteNonQuery()
                Catch ex As Exception
                Finally
                    SQLCommand1.Dispose()
                End Try

            Catch SQLex As SQLiteException
                WriteMon("Database", "SQLite Exception altering ENERGY database: " & SQLex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                sResult &= "|Error|"
            Catch ex As Exception
                WriteMon("Database", "General Exception Error altering ENERGY database: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                sResult &= "|Error|"
            Finally
                If SQLconnect IsNot Nothing Then
                    SQLconnect.Close()
                    SQLconnect.Dispose()
                End If
            End Try
            ' The result is a string of pipe-wrapped markers, e.g. "|Altered||Added Rates|" when
            ' ParentRef and Rates were both missing. An empty string means no change was made, and
            ' "|Error|" marks a failure caught by the outer handlers.
            Return sResult
        End SyncLock
    End Function

    ''' <summary>
    ''' Runs SQLite VACUUM, which rebuilds the file to reclaim free pages. It holds DBLock, so none
    ''' of the other locked methods opens the file meanwhile. It returns False when no connection
    ''' can be made or the command fails, and logs the error only in the latter case.
    ''' </summary>
    Public Function VacuumEnergyDB() As Boolean
        ' Bit 256 of gDebug enables database debug logging, the same test GetConnectionADODB uses.
        If (gDebug And 256) = 256 Then WriteDebugLog("VacuumEnergyDB)", 256, False, False, False, False, False)
        Dim SQLconnect As SQLiteConnection = Nothing
        Dim SQLcommand1 As SQLiteCommand = Nothing

        SyncLock (DBLock)
            SQLconnect = GetConnectionADODB(DBOpenMode.ReadWrite)
            If SQLconnect Is Nothing Then Return False
            Try
                SQLcommand1 = SQLconnect.CreateCommand
                SQLcommand1.CommandText = "VACUUM"
                SQLcommand1.ExecuteNonQuery()
                Return True
            Catch ex As Exception
                WriteMon("Error", "Energy Database Vacuum Error: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                Return False
            Finally
                SQLcommand1.Dispose()
                SQLconnect.Close()
                SQLconnect.Dispose()
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Reads Database_Version from the Control row with ID 1. InvalidDatabase starts True and is
    ''' cleared only when that column appears in a returned row, so a missing row leaves it True and
    ''' returns -1. A stored 0 or a non-numeric value also yields -1, as do connection or query
    ''' failures. A file made by CreateEnergyDB returns 102, and 103 after AlterEnergyDB.
    ''' </summary>
    Public Function GetDBVersion(ByRef InvalidDatabase As Boolean) As Integer
        Dim DBVersion As Int16 = -1
        InvalidDatabase = True

        Dim SQLconnect As SQLiteConnection = Nothing
        Dim SQLCommand1 As SQLiteCommand = Nothing
        Dim SQLreader As SQLiteDataReader = Nothing
        SyncLock (DBLock)
            ' Opened read-only, since the version check writes nothing.
            SQLconnect = GetConnectionADODB(DBOpenMode.Read)
            If SQLconnect Is Nothing Then Return -1
            Try
                SQLCommand1 = SQLconnect.CreateCommand
                SQLCommand1.CommandText = "select database_version from Control WHERE ID = 1"
                SQLreader = SQLCommand1.ExecuteReader
                If SQLreader.HasRows Then
                    While SQLreader.Read()
                        ' The column is located by name, case-insensitively, rather than by
                        ' position.
                        For i As Integer = 0 To SQLreader.FieldCount - 1
                            If SQLreader.GetName(i).ToLower = "database_version" Then
                                InvalidDatabase = False
                                'Integers in sqlite can have different byte sizes
                                If IsNumeric(SQLreader(i)) Then
                                    DBVersion = SQLreader.GetInt32(i)
                                    If DBVersion = 0 Then
                                        DBVersion = -1
                                    End If
                                Else
                                    DBVersion = -1
                                End If
                            End If
                        Next
                    End While

                    SQLreader.Close()
                    Return DBVersion
                Else
                    SQLreader.Close()
                    Return DBVersion
                End If
            Catch ex As Exception
                Return -1
            Finally
                SQLCommand1.Dispose()
                SQLconnect.Close()
                SQLconnect.Dispose()
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Builds and opens a new connection to mDBFileName on each call; callers own the returned
    ''' connection and must close it. If opening an existing file fails, it waits 5 seconds and
    ''' retries once, then deletes the "-journal" file beside it and retries again. On a third
    ''' failure it renames the file by replacing ".hsd" with "-bad.hsd" and returns Nothing. A
    ''' missing file is created, along with its directory, and opened read/write whatever mode was
    ''' asked.
    ''' </summary>
    Private Function GetConnectionADODB(ByVal Mode As DBOpenMode) As SQLiteConnection
        Dim connection_string As String = ""
        Dim DBFile As String
        Dim DeltaTime As New TimeSpan

        Dim bReadOnly As Boolean
        ' Only Read maps to a read-only connection; Exclusive and ReadWrite both open read/write,
        ' with no extra locking in the connection string.
        If Mode = DBOpenMode.Read Then
            bReadOnly = True
        Else
            bReadOnly = False
        End If
        DBFile = FixPath(mDBFileName)

        If (gDebug And 256) = 256 Then WriteDebugLog("GetADOConnection: " & DBFile, 256, False, False, False, False, False)

        Dim RetryCount As Integer
        Dim TryDelete As Boolean
        Dim SQLconnect As SQLiteConnection = Nothing
        While True
            Try
                SQLconnect = New SQLiteConnection
                If FileExists(DBFile) Then
                    If bWroteDBName = False Or (gDBFileNamePrev <> mDBFileName And gDBFileNamePrev <> "") Then
                        WriteMon("Database", "Opening (Mode=" & IIf(bReadOnly, "Read Only", "Read/Write") & ") up HomeSeer Energy database " & DBFile, "", 0, "HomeSeer", 0, True, 0, 0)
                        bWroteDBName = True
                    End If

                    Try
                        connection_string = GetConnectString(DBFile, bReadOnly)
                        SQLconnect.ConnectionString = connection_string
                        SQLconnect.Open()
                    Catch ex As Exception
                        ' RetryCount and TryDelete persist across loop passes, giving three
                        ' attempts in all: a plain retry after a 5 second pause, one after
                        ' removing the rollback journal, and then giving up.
                        If RetryCount < 1 Then
                            WriteMon("Warning", "Energy Database failed to open, waiting then retrying..." & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                            System.Threading.Thread.Sleep(5000)
                            RetryCount += 1
                            Continue While
                        ElseIf Not TryDelete Then
                            Try
                                File.Delete(DBFile & "-journal")
                            Catch
                            End Try
                            TryDelete = True
                            Continue While
                        Else
                            WriteMon("Error", "Energy Database failed to open.  File: " & mDBFileName & ", Exception=" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                            WriteMon("Error", "Saving malformed Energy Database.  File: " & mDBFileName.Replace(".hsd", "-bad.hsd") & ", Exception=" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                            ' The unopenable file is moved aside, so the next call finds no file
                            ' and creates an empty database in its place.
                            File.Move(DBFile, DBFile.Replace(".hsd", "-bad.hsd"))
                            Return Nothing
                        End If
                    End Try
                    Return SQLconnect
                Else 'create database
                    Try
                        connection_string = GetConnectString(DBFile, False)
                        SQLconnect.ConnectionString = connection_string
                        Dim DBPath As String = Path.GetDirectoryName(DBFile)
                        If Not Directory.Exists(DBPath) Then
                            Directory.CreateDirectory(DBPath)
                        End If

                        ' CreateFile writes an empty file; the tables are added afterwards by the
                        ' caller, as CreateEnergyDB does.
                        SQLiteConnection.CreateFile(DBFile)

                        SQLconnect.Open()
                        Return SQLconnect
                    Catch ex As Exception
                        WriteMon("Error", "Energy failed to be created or opened. File: " & mDBFileName & ", Exception=" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                        Return Nothing
                    End Try
                End If
            Catch ex As Exception
                ' Any failure outside the open attempt, such as building the connection object,
                ' returns Nothing with no retry.
                WriteMon("Error", "GetConnection error " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                Return Nothing
            End Try
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the System.Data.SQLite connection string with UTF-16 text encoding, full synchronous
    ''' writes and the requested read-only flag. A blank file name is logged and yields an empty
    ''' string.
    ''' </summary>
    Private Function GetConnectString(ByVal DBFile As String, ByVal bReadOnly As Boolean) As String
        If String.IsNullOrEmpty(DBFile) Then
            WriteMon("Error", "DB Connection string for Energy database cannot be generated with a null file name.", "", 0, "HomeSeer", 0, True, 0, 0)
            fDEBUG_DATABASE("DB Connection string for Energy database was called with a null database file name.")
            Return ""
        End If
        If bReadOnly Then
            Return "data source=" & FixPath(DBFile) & ";useutf16encoding=True;synchronous=Full;read only=True"
        Else
            Return "data source=" & FixPath(DBFile) & ";useutf16encoding=True;synchronous=Full;read only=False"
        End If
    End Function

    ''' <summary>
    ''' Returns the stored path, which CreateEnergyDB has already passed through FixPath but SetDB
    ''' has not.
    ''' </summary>
    Public Function GetDB() As String
        Return mDBFileName
    End Function

    ''' <summary>
    ''' Stores the path as given and marks the name as set; FixPath is applied later, when each
    ''' connection is built.
    ''' </summary>
    Public Sub SetDB(sDatapath As String)
        fDEBUG_DATABASE("SetDB Energy (" & sDatapath & ")")
        mDBFileName = sDatapath
        NameSet = True
    End Sub

End Class
End Namespace
