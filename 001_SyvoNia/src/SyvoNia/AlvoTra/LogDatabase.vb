' Keeps application log entries in one SQLite database file whose path is held per instance. It
' creates that file, inserts entries, runs filtered queries and distinct-value lookups, purges
' entries by age and compacts the file. Each method that touches the database takes the instance
' lock, opens a new connection through GetConnectionADODB, does its work and closes the connection
' in a Finally block. The path must be set first, by SetDB or CreateLogDB, because
' GetConnectionADODB reads it on every open and creates the file when it is missing. Times are
' stored and compared as invariant "yyyy-MM-dd HH:mm:ss" text, with the sub-second part in a
' separate integer column.
Imports System.IO
Imports System.Text
Imports Scheduler
Imports System.Text.RegularExpressions
Imports System.Globalization

Namespace SyvoNia.AlvoTra
    ''' <summary>
    ''' Each instance has its own file name and lock object, so two instances pointing at the same
    ''' file do not serialize against each other.
    ''' </summary>
    Friend Class LogDatabase
        ''' <summary>
        ''' Only Read changes anything in GetConnectionADODB, where it produces a read-only
        ''' connection string; Unknown, ReadWrite and Exclusive all open the file read/write.
        ''' </summary>
        Public Enum DBOpenMode
            Unknown = 0
            Read = 1
            ReadWrite = 2
            Exclusive = 3
        End Enum
        ''' <summary>
        ''' Becomes True after the first "Opening" monitor message, which GetConnectionADODB writes
        ''' only while this is False or when gDBFileNamePrev holds a different, non-empty name.
        ''' </summary>
        Private bWroteDBName As Boolean = False
        Private gDBFileNamePrev As String = ""
        ''' <summary>
        ''' Path of the database file, assigned by SetDB or CreateLogDB and passed through FixPath
        ''' on each connection open.
        ''' </summary>
        Private mDBFileName As String = ""
        Private NameSet As Boolean = False
        ''' <summary>
        ''' Schema version that CreateLogDB writes into the single Control row and GetDBVersion
        ''' later reads back.
        ''' </summary>
        Public DBVER As Integer = 302
        ''' <summary>
        ''' Invariant culture for numbers spliced into SQL text, so integers render as plain digits
        ''' whatever the regional settings are.
        ''' </summary>
        Private P As CultureInfo = CultureInfo.InvariantCulture

        ''' <summary>
        ''' Lock held around each connection in this class, so only one connection per instance is
        ''' open at a time. Visual Basic SyncLock is re-entrant, so a method holding it can call
        ''' another that locks it again on the same thread without blocking.
        ''' </summary>
        Private SyncOBJ As Object
        Sub New()
            SyncOBJ = New Object
        End Sub

        ''' <summary>
        ''' Builds the schema in a new file and returns either the fixed success text or the
        ''' exception message, so callers must compare the string rather than catch an exception.
        ''' The path also becomes the instance's database for all later calls.
        ''' </summary>
        Public Function CreateLogDB(ByVal dbname As String) As String

            Dim ret As String = "Log Database Created."
            Dim sqstring As String = ""

            dbname = FixPath(dbname)
            mDBFileName = dbname

            fDEBUG_DATABASE("Create Log DB: " & dbname)

            SyncLock SyncOBJ
                Dim ADO As SQLite.SQLiteConnection = Nothing
                Dim ADOCMD As SQLite.SQLiteCommand = Nothing

                ' When the file is absent, GetConnectionADODB creates the directory and an empty
                ' file. When it already exists, the file is simply opened, the CREATE TABLE below
                ' fails, and the SQLite message becomes the return value.
                ADO = GetConnectionADODB(DBOpenMode.Exclusive)
                If ADO Is Nothing Then
                    Return "Error creating/opening exclusive access to the log database."
                Else
                    Try

                        ' create control table
                        sqstring = "CREATE TABLE [Control]("
                        ' Control holds one row with ID 1, which GetDBVersion looks up; both
                        ' columns are UNIQUE.
                        sqstring = sqstring & "[ID] integer NOT NULL UNIQUE,"
                        sqstring = sqstring & "[Database_Version] integer NOT NULL UNIQUE"
                        sqstring = sqstring & ");"

                        ADOCMD = ADO.CreateCommand
                        ADOCMD.CommandText = sqstring
                        ADOCMD.ExecuteNonQuery()

                        ' add initial values
                        sqstring = "INSERT INTO [Control] ("
                        sqstring = sqstring & "[ID],[Database_Version]"
                        sqstring = sqstring & ") VALUES ("
                        ' DBVER is concatenated as digits, so with the default of 302 the
                        ' statement ends "VALUES (1, 302);".
                        sqstring = sqstring & "1, " & DBVER.ToString
                        sqstring = sqstring & ");"

                        ADOCMD = ADO.CreateCommand
                        ADOCMD.CommandText = sqstring
                        ADOCMD.ExecuteNonQuery()

                        ' Create the Log table and all the indexes.
                        sqstring = "CREATE TABLE [Log] ("
                        ' Log_DateTime receives whole-second text and Log_Time_Fraction the seven
                        ' fraction digits from AddLogRecords; sorting on the pair orders entries
                        ' within the same second.
                        sqstring = sqstring & "[Log_DateTime] datetime NOT NULL,"
                        sqstring = sqstring & "[Log_Time_Fraction] integer,"
                        sqstring = sqstring & "[Log_Type] text,"
                        sqstring = sqstring & "[Log_Entry] text,"
                        sqstring = sqstring & "[Log_From] text,"
                        sqstring = sqstring & "[Log_Priority] integer,"
                        sqstring = sqstring & "[ErrorCode] integer,"
                        sqstring = sqstring & "[Log_ClassColor] text,"
                        sqstring = sqstring & "[Log_DevID] integer,"
                        sqstring = sqstring & "[Log_EventID] integer,"
                        ' AUTOINCREMENT keeps SQLite from handing out the IDs of deleted rows
                        ' again, so IDs keep rising across purges.
                        sqstring = sqstring & "[ID] integer PRIMARY KEY AUTOINCREMENT NOT NULL"
                        sqstring = sqstring & ");"

                        ' create the indexes for the log table

                        sqstring = sqstring & "CREATE INDEX [IX_TimeComplete] ON [Log] ([Log_DateTime], [Log_Time_Fraction]);"
                        ' The CREATE TABLE and all nine CREATE INDEX statements go out as one
                        ' command text, which the provider runs statement by statement; there is
                        ' no transaction, so statements before a failing one stay applied.
                        sqstring = sqstring & "CREATE INDEX [IX_Log_DateTime] ON [Log] ([Log_DateTime]);"
                        sqstring = sqstring & "CREATE INDEX [IX_Log_Type] ON [Log] ([Log_Type]);"
                        sqstring = sqstring & "CREATE INDEX [IX_Log_From] ON [Log] ([Log_From]);"
                        sqstring = sqstring & "CREATE INDEX [IX_Log_Priority] ON [Log] ([Log_Priority]);"
                        sqstring = sqstring & "CREATE INDEX [IX_ErrorCode] ON [Log] ([ErrorCode]);"
                        sqstring = sqstring & "CREATE INDEX [IX_Log_ClassColor] ON [Log] ([Log_ClassColor]);"
                        sqstring = sqstring & "CREATE INDEX [IX_Log_DevID] ON [Log] ([Log_DevID]);"
                        sqstring = sqstring & "CREATE INDEX [IX_Log_EventID] ON [Log] ([Log_EventID]);"

                        ADOCMD = ADO.CreateCommand
                        ADOCMD.CommandText = sqstring
                        ADOCMD.ExecuteNonQuery()

                    Catch mySQLiteException As SQLite.SQLiteException
                        ' Both handlers log to the monitor and turn the message into the return
                        ' value, so no exception leaves this method.
                        WriteMon("Database", "SQL Error creating LOG database on " & Erl() & ", = " & mySQLiteException.Message)
                        ret = mySQLiteException.Message
                    Catch ex As Exception
                        WriteMon("Database", "General Exception Error creating LOG database on " & Erl() & ", = " & ex.Message)
                        ret = ex.Message
                    Finally
                        ADOCMD.Dispose()
                        ADO.Close()
                        ADO.Dispose()
                    End Try

                End If

            End SyncLock

            Return ret

        End Function
        Public Function GetSizeWithoutFreePages() As Long

            Dim ret As Long = 0

            If (gDebug And 256) = 256 Then
                WriteDebugLog("GetActualSize)", 256)
            End If

            SyncLock SyncOBJ

                Dim ADO As SQLite.SQLiteConnection = Nothing
                Dim ADOCMD As SQLite.SQLiteCommand = Nothing
                Dim ADOReader As SQLite.SQLiteDataReader = Nothing

                Dim PageCountValue As Long = 0
                Dim PageSizeValue As Long = 0
                Dim FreeListValue As Long = 0

                ADO = GetConnectionADODB(DBOpenMode.Read)
                If ADO Is Nothing Then Return 0

                Try

                    ADOCMD = ADO.CreateCommand
                    ADOCMD.CommandText = "PRAGMA page_count"
                    ADOReader = ADOCMD.ExecuteReader
                    If ADOReader.HasRows Then
                        ADOReader.Read()
                        PageCountValue = ADOReader.GetInt64(0)
                        ADOReader.Close()
                    End If
                    ADOCMD.Dispose()

                    ADOCMD = ADO.CreateCommand
                    ADOCMD.CommandText = "PRAGMA freelist_count"
                    ADOReader = ADOCMD.ExecuteReader
                    If ADOReader.HasRows Then
                        ADOReader.Read()
                        FreeListValue = ADOReader.GetInt64(0)
                        ADOReader.Close()
                    End If
                    ADOCMD.Dispose()

                    ADOCMD = ADO.CreateCommand
                    ADOCMD.CommandText = "PRAGMA page_size"
                    ADOReader = ADOCMD.ExecuteReader
                    If ADOReader.HasRows Then
                        ADOReader.Read()
                        PageSizeValue = ADOReader.GetInt64(0)
                        ADOReader.Close()
                    End If

                    ' Example: page_count 1000, freelist_count 200 and page_size 4096 give (1000 -
                    ' 200) * 4096 = 3,276,800 bytes.
                    ret = (PageCountValue - FreeListValue) * PageSizeValue

                Catch ex As Exception
                    WriteMon("Error", "Log Database Get Size Without Free Pages Error: " & ex.Message)
                Finally
                    ADOCMD.Dispose()
                    ADO.Close()
                    ADO.Dispose()
                End Try

            End SyncLock

            Return ret

        End Function
        ''' <summary>
        ''' Rebuilds the database file so that pages freed by DeleteLog are given back to the file
        ''' system. Returns True when the statement completes and False when the open or the
        ''' statement fails.
        ''' </summary>
        Public Function VacuumLogDB() As Boolean

            If (gDebug And 256) = 256 Then
                WriteDebugLog("VacuumLogDB)", 256)
            End If

            SyncLock SyncOBJ

                Dim ADO As SQLite.SQLiteConnection = Nothing
                Dim ADOCMD As SQLite.SQLiteCommand = Nothing

                ADO = GetConnectionADODB(DBOpenMode.ReadWrite)
                If ADO Is Nothing Then
                    Return False
                Else
                    Try

                        ADOCMD = ADO.CreateCommand
                        ' VACUUM rewrites the whole file, so its run time grows with the database,
                        ' and the instance lock is held throughout, blocking every other call on
                        ' this instance.
                        ADOCMD.CommandText = "VACUUM"
                        ADOCMD.ExecuteNonQuery()
                        Return True

                    Catch ex As Exception
                        WriteMon("Error", "Log Database Vacuum Error: " & ex.Message)
                        Return False
                    Finally
                        ADOCMD.Dispose()
                        ADO.Close()
                        ADO.Dispose()
                    End Try

                End If

            End SyncLock

        End Function
        ''' <summary>
        ''' Removes entries older than the cutoff. The cutoff is rendered in the same zero-padded
        ''' invariant form that AddLogRecords stores, so a plain text comparison follows time order;
        ''' day 05 sorts before day 15 character by character.
        ''' </summary>
        Public Function DeleteLog(ByVal EarlierThan As Date) As Boolean

            If (gDebug And 256) = 256 Then
                WriteDebugLog("DeleteLog(Date=" & EarlierThan.ToString & ")", 256)
            End If

            SyncLock SyncOBJ

                Dim ADO As SQLite.SQLiteConnection = Nothing
                Dim ADOCMD As SQLite.SQLiteCommand = Nothing

                ADO = GetConnectionADODB(DBOpenMode.ReadWrite)
                If ADO Is Nothing Then
                    Return False
                Else
                    Try

                        ADOCMD = ADO.CreateCommand
                        ' Only whole seconds are compared, so an entry stored in the cutoff second
                        ' itself is kept, whatever its fraction.
                        ADOCMD.CommandText = "DELETE from [Log] where [Log_DateTime] < '" & EarlierThan.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
                        ADOCMD.ExecuteNonQuery()
                        Return True

                    Catch ex As Exception
                        WriteMon("Error", "Delete (Log/Date) Error: " & ex.Message)
                        Return False
                    Finally
                        ADOCMD.Dispose()
                        ADO.Close()
                        ADO.Dispose()
                    End Try
                End If

            End SyncLock

        End Function
        ''' <summary>
        ''' Applies the same age cutoff but only to priorities from StartPri to EndPri inclusive;
        ''' when StartPri exceeds EndPri no row meets both bounds, so nothing is deleted.
        ''' </summary>
        Public Function DeleteLog(ByVal EarlierThan As Date, ByVal StartPri As Integer, ByVal EndPri As Integer) As Boolean

            If (gDebug And 256) = 256 Then
                WriteDebugLog("DeleteLog(Date=" & EarlierThan.ToString & ", StartPri=" & StartPri.ToString & ", EndPri=" & EndPri.ToString & ")", 256)
            End If

            SyncLock SyncOBJ

                Dim ADO As SQLite.SQLiteConnection = Nothing
                Dim ADOCMD As SQLite.SQLiteCommand = Nothing

                ADO = GetConnectionADODB(DBOpenMode.ReadWrite)
                If ADO Is Nothing Then
                    Return False
                Else
                    Try

                        ADOCMD = ADO.CreateCommand
                        ' The priority bounds are rendered with P so they appear as plain digits
                        ' in the statement text.
                        ADOCMD.CommandText = "DELETE from [Log] where [Log_DateTime] < '" & EarlierThan.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "' AND [Log_Priority] >= " & StartPri.ToString(P) & " AND [Log_Priority] <= " & EndPri.ToString(P)
                        ADOCMD.ExecuteNonQuery()
                        Return True

                    Catch ex As Exception
                        WriteMon("Error", "Delete (Log/Pri) Error: " & ex.Message)
                        Return False
                    Finally
                        ADOCMD.Dispose()
                        ADO.Close()
                        ADO.Dispose()
                    End Try
                End If

            End SyncLock

        End Function
        ''' <summary>
        ''' Applies the same age cutoff but only to entries whose Log_From equals the given text
        ''' exactly.
        ''' </summary>
        Public Function DeleteLog(ByVal EarlierThan As Date, ByVal Log_From As String) As Boolean

            If (gDebug And 256) = 256 Then
                WriteDebugLog("DeleteLog(Date=" & EarlierThan.ToString & ", From=" & Log_From & ")", 256)
            End If

            SyncLock SyncOBJ

                Dim ADO As SQLite.SQLiteConnection = Nothing
                Dim ADOCMD As SQLite.SQLiteCommand = Nothing

                ADO = GetConnectionADODB(DBOpenMode.ReadWrite)
                If ADO Is Nothing Then
                    Return False
                Else
                    Try

                        ADOCMD = ADO.CreateCommand
                        ADOCMD.CommandText = "DELETE from [Log] where [Log_DateTime] < '" & EarlierThan.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "' AND [Log_From] = @from"
                        ' The source is bound as a parameter rather than spliced into the text.
                        ' Nothing is replaced by "", which matches the empty string that
                        ' AddLogRecords stores for a missing source.
                        ADOCMD.Parameters.AddWithValue("@from", If(Log_From, ""))
                        ADOCMD.ExecuteNonQuery()
                        Return True

                    Catch ex As Exception
                        WriteMon("Error", "Delete (Log/Pri) Error: " & ex.Message)
                        Return False
                    Finally
                        ADOCMD.Dispose()
                        ADO.Close()
                        ADO.Dispose()
                    End Try
                End If

            End SyncLock

        End Function
        ''' <summary>
        ''' Opens a connection to the instance's file, creating the file and its directory when they
        ''' are absent. Returns Nothing instead of throwing when it cannot, and the caller owns and
        ''' closes the returned connection.
        ''' </summary>
        Private Function GetConnectionADODB(ByVal Mode As DBOpenMode) As SQLite.SQLiteConnection

            Dim tmp As String = ""

            Dim bReadOnly As Boolean

            Dim myADO2 As SQLite.SQLiteConnection = Nothing

            If Mode = DBOpenMode.Read Then
                bReadOnly = True
            Else
                bReadOnly = False
            End If

            ' FixPath runs on every open, so a raw path stored by SetDB is normalized here.
            tmp = FixPath(mDBFileName)

            If (gDebug And 256) = 256 Then
                WriteDebugLog("GetADOConnection: " & tmp, 256)
            End If

            ' The loop serves only the retries below. Each Continue While starts a new attempt
            ' with a new connection object, and every other path leaves through Return.
            While (True)
                Try

                    myADO2 = New SQLite.SQLiteConnection

                    If FileExists(tmp) = True Then    ' Open existing datbase file

                        ' The open message is logged at most until bWroteDBName is set, keeping
                        ' repeated opens of the same file out of the monitor.
                        If bWroteDBName = False Or ((gDBFileNamePrev <> mDBFileName) And gDBFileNamePrev <> "") Then
                            WriteMon("Database", "Opening (Mode=" & IIf(bReadOnly, "Read Only", "Read/Write") & ") up BravoBex LOG database " & tmp)
                            bWroteDBName = True
                        End If

                        ' A Visual Basic local declared without an initializer keeps its value for
                        ' the whole procedure call, so these two are not reset when Continue While
                        ' loops back; they count across attempts.
                        Dim iExceptionCount As Integer
                        Dim JPresent As Boolean

                        Try

                            myADO2.ConnectionString = GetConnectString(tmp, bReadOnly)
                            myADO2.Open()

                        Catch ex As Exception

                            ' Retry schedule: failures one to four each sleep 5 seconds and retry,
                            ' about 20 seconds in all. The fifth failure leads to a one-time
                            ' deletion of the "-journal" file beside the database and another try,
                            ' and a sixth failure logs the error and returns Nothing.
                            If iExceptionCount < 4 Then
                                WriteMon("Warning", "Log Database failed to open, waiting then retrying..." & ex.Message)
                                Threading.Thread.Sleep(5000)
                                iExceptionCount += 1
                                Continue While
                            End If

                            ' Errors from the delete are swallowed, for example when there is no
                            ' journal file, and the extra attempt runs anyway; JPresent records
                            ' that this step has been used.
                            If Not JPresent Then
                                Try
                                    File.Delete(tmp & "-journal")
                                Catch ex4 As Exception
                                End Try
                                JPresent = True
                                Continue While
                            End If

                            WriteMon("Error", "Log Database failed to open.  File: " & mDBFileName & ", Exception=" & ex.Message)
                            Return Nothing

                        End Try

                        Return myADO2

                    Else    '  need to create a new database file, set read only false
                        ' The connection string is built read/write whatever Mode was asked for,
                        ' so a Read call that lands here gets a writable connection to a new,
                        ' empty file that has no tables yet.
                        Try

                            myADO2.ConnectionString = GetConnectString(tmp, False)

                            ' If the directory in the data file path doesn't exit, create it
                            Dim path As String
                            ' GetDirectoryName gives the folder part of the path, and
                            ' CreateDirectory also builds any missing parent folders.
                            path = System.IO.Path.GetDirectoryName(tmp)
                            If Not Directory.Exists(path) Then
                                Directory.CreateDirectory(path)
                            End If

                            ' Create the new database file
                            SQLite.SQLiteConnection.CreateFile(tmp)

                            ' Failures in this branch are not retried: the error is logged and
                            ' Nothing is returned.
                            myADO2.Open()

                            Return myADO2

                        Catch ex As Exception
                            WriteMon("Error", "Database failed to be created or opened. File: " & mDBFileName & ", Exception=" & ex.Message)
                            Return Nothing
                        End Try
                    End If

                Catch ex As Exception
                    WriteMon("Error", "GetConnection error " & ex.Message)
                    Return Nothing
                End Try

            End While

            Return Nothing

        End Function
        ''' <summary>
        ''' Builds the provider connection string. Both forms use UTF-16 text and full synchronous
        ''' flushing; read/write connections also turn the rollback journal off, so writes go
        ''' straight to the database file.
        ''' </summary>
        Private Function GetConnectString(ByVal DBFile As String,
                                        ByVal bReadOnly As Boolean) As String

            ' A Nothing or empty name yields an empty connection string after logging to both the
            ' monitor and the database debug output.
            If String.IsNullOrEmpty(DBFile) Then
                WriteMon("Error", "LOG DB Connection string cannot be generated with a null file name.")
                fDEBUG_DATABASE("LOG DB Connection string was called with a null database file name.")
                Return ""
            End If

            If (bReadOnly = True) Then
                Return "data source=" & FixPath(DBFile) & ";useutf16encoding=True;synchronous=Full;read only=True"
            Else
                Return "data source=" & FixPath(DBFile) & ";useutf16encoding=True;synchronous=Full;read only=False;Journal Mode=Off"
            End If

        End Function
        ''' <summary>
        ''' Returns the path as stored, before FixPath is applied.
        ''' </summary>
        Public Function GetDB() As String
            Return mDBFileName
        End Function
        ''' <summary>
        ''' Returns the earliest (True) or latest (False) entry time. When no value can be read, the
        ''' result is Date.MinValue for the minimum and Date.MaxValue for the maximum.
        ''' </summary>
        Public Function GetLog_Date(ByVal MinTrueMaxFalse As Boolean) As Date

            Dim myDate As Date = Date.MinValue
            If Not MinTrueMaxFalse Then myDate = Date.MaxValue

            ' get the dataset from the Log table
            Dim ADO As SQLite.SQLiteConnection = Nothing
            Dim ADOCMD As SQLite.SQLiteCommand = Nothing
            Dim ADOReader As SQLite.SQLiteDataReader = Nothing

            SyncLock SyncOBJ

                ' The connection is read-only, but GetConnectionADODB still creates the file if it
                ' is missing.
                ADO = GetConnectionADODB(DBOpenMode.Read)
                If ADO Is Nothing Then Return myDate

                Try

                    ADOCMD = ADO.CreateCommand
                    If MinTrueMaxFalse Then
                        ADOCMD.CommandText = "select min([Log_DateTime]) from [Log];"
                    Else
                        ADOCMD.CommandText = "select max([Log_DateTime]) from [Log];"
                    End If
                    ADOReader = ADOCMD.ExecuteReader
                    If ADOReader.HasRows Then
                        While ADOReader.Read
                            Dim I As Integer
                            For I = 0 To (ADOReader.FieldCount - 1)
                                ' An aggregate column without an alias is named after its
                                ' expression, here "min([Log_DateTime])", which contains
                                ' "log_datetime" once lowered, so this test picks it.
                                If ADOReader.GetName(I).ToLower.Contains("log_datetime") Then
                                    ' On an empty Log table the aggregate returns NULL, CDate
                                    ' throws on it, and the Catch logs the error and returns the
                                    ' default date.
                                    myDate = CDate(ADOReader(I))
                                End If
                            Next
                        End While
                        ADOReader.Close()
                        Return myDate
                    End If
                    ADOReader.Close()
                    Return myDate

                Catch ex As Exception
                    WriteMon("Error", "Failed to retrieve " & IIf(MinTrueMaxFalse, "minimum", "maximum") & " log date in the Log database: " & ex.Message)
                    Return myDate
                Finally
                    ADOCMD.Dispose()
                    ADO.Close()
                    ADO.Dispose()
                End Try

            End SyncLock

        End Function
        ''' <summary>
        ''' Chooses the column that GetLog_Unique lists; these values are separate from
        ''' eGetDistinct's.
        ''' </summary>
        Public Enum enumGetLogUnique
            Log_Type = 0
            Error_Code = 1
            Priority = 2
            Log_From = 3
        End Enum
        ''' <summary>
        ''' Returns the distinct values of one column, sorted ascending by SQLite, as strings. An
        ''' empty array means the table has no rows, while Nothing means the open or the query
        ''' failed.
        ''' </summary>
        Public Function GetLog_Unique(ByVal GetWhat As enumGetLogUnique) As String()

            Dim answer As New List(Of String)

            ' get the dataset from the Log table
            Dim ADO As SQLite.SQLiteConnection = Nothing
            Dim ADOCMD As SQLite.SQLiteCommand = Nothing
            Dim ADOReader As SQLite.SQLiteDataReader = Nothing

            SyncLock SyncOBJ

                ADO = GetConnectionADODB(DBOpenMode.Read)
                If ADO Is Nothing Then Return Nothing

                Try

                    ADOCMD = ADO.CreateCommand
                    Select Case GetWhat
                        Case enumGetLogUnique.Error_Code
                            ADOCMD.CommandText = "SELECT DISTINCT [ErrorCode] FROM [Log] ORDER BY [ErrorCode] ASC"
                        Case enumGetLogUnique.Log_Type
                            ADOCMD.CommandText = "SELECT DISTINCT [Log_Type] FROM [Log] ORDER BY [Log_Type] ASC"
                        Case enumGetLogUnique.Priority
                            ' Integer columns sort numerically before the values are turned into
                            ' strings, so priority 2 comes before 10 even though "10" would sort
                            ' first as text.
                            ADOCMD.CommandText = "SELECT DISTINCT [Log_Priority] FROM [Log] ORDER BY [Log_Priority] ASC"
                        Case enumGetLogUnique.Log_From
                            ADOCMD.CommandText = "SELECT DISTINCT [Log_From] FROM [Log] ORDER BY [Log_From] ASC"
                    End Select

                    ADOReader = ADOCMD.ExecuteReader
                    If ADOReader.HasRows Then
                        While ADOReader.Read
                            Dim I As Integer
                            For I = 0 To (ADOReader.FieldCount - 1)
                                ' ToString turns a NULL value into an empty string, so NULLs
                                ' appear in the result as "".
                                answer.Add(ADOReader(I).ToString)
                            Next
                        End While
                        ADOReader.Close()
                        Return answer.ToArray
                    End If
                    ADOReader.Close()
                    Return answer.ToArray

                Catch ex As Exception
                    WriteMon("Error", "Failed to retrieve highest ID in the Log database: " & ex.Message)
                    Return Nothing
                Finally
                    ADOCMD.Dispose()
                    ADO.Close()
                    ADO.Dispose()
                End Try

            End SyncLock

        End Function
        ''' <summary>
        ''' Returns the highest ID in the Log table, or -1 when the table is empty, the file cannot
        ''' be opened or the query fails.
        ''' </summary>
        Public Function GetLogLastID() As Integer

            Dim answer As Integer = -1

            ' get the dataset from the Log table
            Dim ADO As SQLite.SQLiteConnection = Nothing
            Dim ADOCMD As SQLite.SQLiteCommand = Nothing
            Dim ADOReader As SQLite.SQLiteDataReader = Nothing

            SyncLock SyncOBJ

                ADO = GetConnectionADODB(DBOpenMode.Read)
                If ADO Is Nothing Then Return answer

                Try

                    ADOCMD = ADO.CreateCommand
                    ' The alias gives the MAX column the fixed name that the loop below checks.
                    ADOCMD.CommandText = "SELECT MAX([ID]) AS [last_insert_rowid()] FROM [Log]"
                    ADOReader = ADOCMD.ExecuteReader
                    If ADOReader.HasRows Then
                        While ADOReader.Read
                            Dim I As Integer
                            For I = 0 To (ADOReader.FieldCount - 1)
                                If ADOReader.GetName(I).ToLower = "last_insert_rowid()" Then
                                    ' On an empty table MAX returns NULL, which is not numeric, so
                                    ' the answer stays -1. Convert.ToInt32 throws for an ID beyond
                                    ' the Integer range, and the Catch also maps that to -1.
                                    If IsNumeric(ADOReader.Item(I)) Then
                                        answer = Convert.ToInt32(ADOReader.Item(I))
                                    Else
                                        answer = -1
                                    End If
                                End If
                            Next
                        End While
                        ADOReader.Close()
                        Return answer
                    End If
                    ADOReader.Close()
                    Return answer

                Catch ex As Exception
                    WriteMon("Error", "Failed to retrieve highest ID in the Log database: " & ex.Message)
                    Return -1
                Finally
                    ADOCMD.Dispose()
                    ADO.Close()
                    ADO.Dispose()
                End Try

            End SyncLock

        End Function
        ''' <summary>
        ''' Reads the schema version from the Control row with ID 1. InvalidDatabase starts True and
        ''' turns False only when a database_version column is found, so a file with no Control
        ''' table, or no row 1, reports invalid along with -1.
        ''' </summary>
        Public Function GetDBVersion(ByRef InvalidDatabase As Boolean) As Short

            Dim ret As Short = -1
            InvalidDatabase = True

            ' get the dataset from the Log table
            Dim ADO As SQLite.SQLiteConnection = Nothing
            Dim ADOCMD As SQLite.SQLiteCommand = Nothing
            Dim ADOReader As SQLite.SQLiteDataReader = Nothing

            SyncLock SyncOBJ

                ADO = GetConnectionADODB(DBOpenMode.Read)
                If ADO Is Nothing Then Return ret

                Try

                    ADOCMD = ADO.CreateCommand
                    ADOCMD.CommandText = "select * from Control WHERE ID = 1"
                    ADOReader = ADOCMD.ExecuteReader
                    If ADOReader.HasRows Then
                        While ADOReader.Read
                            Dim I As Integer
                            For I = 0 To (ADOReader.FieldCount - 1)
                                If ADOReader.GetName(I).ToLower = "database_version" Then
                                    InvalidDatabase = False
                                    If IsNumeric(ADOReader.Item(I)) Then
                                        ret = CShort(ADOReader.Item(I))
                                        ' A stored 0, or a value that is not numeric, gives -1
                                        ' while InvalidDatabase stays False, which separates an
                                        ' unreadable version in a valid file from a file with no
                                        ' Control table.
                                        If ret = 0 Then ret = -1
                                    Else
                                        ret = -1
                                    End If
                                End If
                            Next
                        End While
                        ADOReader.Close()
                        Return ret
                    End If
                    ADOReader.Close()
                    Return ret

                Catch ex As Exception
                    ' Errors return -1 with no monitor message, including a version too large for
                    ' Short; InvalidDatabase keeps whatever the loop had set.
                    Return -1
                Finally
                    ADOCMD.Dispose()
                    ADO.Close()
                    ADO.Dispose()
                End Try

            End SyncLock

        End Function
        ''' <summary>
        ''' Replaces each run of control characters (codes below 32) and of '&lt;', '&gt;' and ';'
        ''' with a brace group of their hex codes, then strips HTML from the result. Example:
        ''' "a&lt;;b" becomes "a{0x3C3B}b", and a CR LF pair becomes "{0xDA}" because Hex adds no
        ''' leading zero for codes below 16.
        ''' </summary>
        Private Function CheckEntryText(ByVal sIN As String) As String
            ' This checks a string to see if it contains any characters that may be
            ' problematic.  If it does it keeps these in an object that has a descriptor
            ' to use it in the 'Entry_Text'
            Dim chr As String
            Dim bProblem As Boolean = False
            Dim bWasTruncated As Boolean = False
            Dim sbOUT As New StringBuilder
            Dim ascCode As Integer
            Dim descriptorText As String = ""

            ' Nothing becomes "", but blank or whitespace-only text comes back unchanged, with no
            ' HTML stripping.
            If sIN Is Nothing Then
                Return ""
            ElseIf String.IsNullOrEmpty(sIN.Trim) Then
                Return sIN
            End If

            Try
                Dim isInTag As Boolean
                isInTag = False

                For i As Integer = 0 To sIN.Length - 1

                    chr = sIN.Substring(i, 1)
                    bProblem = False
                    ascCode = Asc(chr)

                    If ascCode < 32 Or ascCode = 60 Or ascCode = 62 Or ascCode = 59 Then
                        bProblem = True
                        ' Inside a run only the hex digits are added, so consecutive problem
                        ' characters share one "{0x" prefix and one closing brace.
                        If isInTag Then
                            chr = Hex(ascCode)
                        Else
                            chr = "{0x" & Hex(ascCode)
                            isInTag = True
                        End If
                    End If
                    If (bProblem = False) Then
                        ' char was not a problem, if we were in a tag 
                        ' then end the tag
                        If (isInTag = True) Then
                            isInTag = False
                            sbOUT.Append("}")
                        End If
                    End If
                    sbOUT.Append(chr)

                Next

                ' Closes a group left open when the text ends on a problem character, so "x;"
                ' becomes "x{0x3B}".
                If (isInTag = True) Then
                    sbOUT.Append("}")
                End If

                If (bWasTruncated = True) Then
                    descriptorText = "[Log Entry Truncated to 2000]"
                End If
                Return Global_Utils.StripHTML(descriptorText & sbOUT.ToString(), True)
            Catch ex As Exception
                ' When anything throws, the original text is only stripped of HTML, with no hex
                ' substitution.
                Return Global_Utils.StripHTML(sIN, True)
            End Try
        End Function
        ''' <summary>
        ''' One entry for AddLogRecords; each field maps to the Log column of the same name, and
        ''' SQLite assigns the ID.
        ''' </summary>
        Public Class clsAddLog
            ''' <summary>
            ''' Defaults to the moment the object is built, not the moment it is written, so queued
            ''' entries keep their own times.
            ''' </summary>
            Public Log_DateTime As DateTime = Now
            Public Log_Type As String = ""
            Public Log_Entry As String = ""
            Public Log_From As String = ""
            Public Log_Priority As Integer
            Public ErrorCode As Integer
            Public Log_ClassColor As String = ""
            Public Log_DevID As Integer
            Public Log_EventID As Integer
        End Class
        ''' <summary>
        ''' Posts one or more records to the log database
        ''' </summary>
        ''' <param name="colLogEntries">List of records to add to the log.  List cleared upon completion.</param>
        ''' <returns>True if success, else false</returns>
        Friend Function AddLogRecords(ByRef colLogEntries As List(Of clsAddLog)) As Boolean

            ' Nothing or an empty list counts as success, and the database is not opened.
            If colLogEntries Is Nothing Then Return True
            If colLogEntries.Count = 0 Then Return True

            ' Supplies a lock object if none exists; the constructor normally creates it.
            If SyncOBJ Is Nothing Then SyncOBJ = New Object

            Dim ADO As SQLite.SQLiteConnection = Nothing
            Dim ADOCMD As SQLite.SQLiteCommand = Nothing

            Dim myLogEntry As clsAddLog = Nothing

            SyncLock SyncOBJ
                ' If the connection cannot be opened the method returns False, and the entries
                ' stay in the list.
                ADO = GetConnectionADODB(DBOpenMode.ReadWrite)
                If ADO Is Nothing Then Return False

                Dim sq As String = ""

                ' This re-enters the lock the thread already holds, so it adds no blocking.
                SyncLock SyncOBJ

                    Dim myTransaction As SQLite.SQLiteTransaction = Nothing

                    Try
                        ADOCMD = ADO.CreateCommand
                        ' All inserts share one transaction, and Commit runs once after the last
                        ' entry; an exception skips Commit and goes straight to the handlers.
                        myTransaction = ADO.BeginTransaction

                        Dim sb As New System.Text.StringBuilder

                        ' Nothing items are skipped without failing the batch.
                        For Each myLogEntry In colLogEntries
                            If myLogEntry Is Nothing Then Continue For

                            ' The builder and the parameter collection are reused across entries,
                            ' so both are emptied before each one is bound.
                            sb.Length = 0
                            ADOCMD.Parameters.Clear()

                            ' build the insert statement.
                            sb.Append("INSERT INTO [Log] (")
                            sb.Append("[Log_DateTime],")
                            sb.Append("[Log_Time_Fraction],")
                            sb.Append("[Log_Type],")
                            sb.Append("[Log_Entry],")
                            sb.Append("[Log_From],")
                            sb.Append("[Log_Priority],")
                            sb.Append("[ErrorCode],")
                            sb.Append("[Log_ClassColor],")
                            sb.Append("[Log_DevID],")
                            sb.Append("[Log_EventID]")
                            sb.Append(") VALUES (")
                            sb.Append("@dt, @dtf, @type, @entry, @from, @priority, @ec, @lcc, @devid, @eventid)")

                            ' The caller's objects are changed in place: empty or Nothing strings
                            ' become "", and Log_Type and Log_Entry are replaced by their
                            ' HTML-stripped text, so the list holds the cleaned values afterwards.
                            If StringIsNullOrEmpty(myLogEntry.Log_Type) Then myLogEntry.Log_Type = ""
                            If StringIsNullOrEmpty(myLogEntry.Log_Entry) Then myLogEntry.Log_Entry = ""
                            If StringIsNullOrEmpty(myLogEntry.Log_From) Then myLogEntry.Log_From = ""
                            If StringIsNullOrEmpty(myLogEntry.Log_ClassColor) Then myLogEntry.Log_ClassColor = ""

                            ' Strip out all the HTML and script
                            Try
                                ' A failure in StripHTMLScript leaves that field as it was, and
                                ' the entry is still written.
                                myLogEntry.Log_Type = StripHTMLScript(myLogEntry.Log_Type, False)
                            Catch
                            End Try

                            Try
                                myLogEntry.Log_Entry = StripHTMLScript(myLogEntry.Log_Entry, False)
                            Catch
                            End Try

                            ' Whole seconds are stored as invariant "yyyy-MM-dd HH:mm:ss" text,
                            ' the same form the delete and query filters compare against.
                            ADOCMD.Parameters.AddWithValue("@dt", myLogEntry.Log_DateTime.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture))
                            ' The seven "f" digits are ten-millionths of a second. For a time
                            ' 0.0012345 s past the second this gives "0012345", which the integer
                            ' column stores as 12345; the string always has seven digits, so
                            ' comparing the stored integers orders entries within a second
                            ' correctly.
                            ADOCMD.Parameters.AddWithValue("@dtf", Format(myLogEntry.Log_DateTime, "%fffffff"))
                            ADOCMD.Parameters.AddWithValue("@type", myLogEntry.Log_Type)
                            ADOCMD.Parameters.AddWithValue("@entry", myLogEntry.Log_Entry)
                            ADOCMD.Parameters.AddWithValue("@from", myLogEntry.Log_From)
                            ' Priority and error code are bound as invariant strings, and the
                            ' integer columns store them as numbers; device and event IDs are
                            ' bound as integers.
                            ADOCMD.Parameters.AddWithValue("@priority", myLogEntry.Log_Priority.ToString(P))
                            ADOCMD.Parameters.AddWithValue("@ec", myLogEntry.ErrorCode.ToString(P))
                            ADOCMD.Parameters.AddWithValue("@lcc", myLogEntry.Log_ClassColor)
                            ADOCMD.Parameters.AddWithValue("@devid", myLogEntry.Log_DevID)
                            ADOCMD.Parameters.AddWithValue("@eventid", myLogEntry.Log_EventID)

                            ADOCMD.CommandText = sb.ToString
                            ADOCMD.ExecuteNonQuery()
                        Next

                        ' Reached only when every insert in the batch has succeeded.
                        myTransaction.Commit()

                        Return True

                    Catch mySQLiteException As SQLite.SQLiteException
                        WriteMon("Error", "SQL Exception adding record(s) to the LOG database(" & Erl() & "): " & mySQLiteException.Message & ", Code=" & mySQLiteException.ErrorCode.ToString & " SQL=" & sq)
                        Return False
                    Catch ex As Exception
                        WriteMon("Error", "Exception adding record(s) to the LOG database(" & Erl() & "): " & ex.Message & " SQL=" & sq)
                        Return False
                    Finally
                        myTransaction.Dispose()
                        ADOCMD.Dispose()
                        ADO.Close()
                        ADO.Dispose()

                    End Try

                End SyncLock

            End SyncLock

        End Function
        ''' <summary>
        ''' Supplies the REGEXP function that the regex text filters of GetLogMatch and GetLogMatch2
        ''' call. For "X REGEXP Y" SQLite passes Y first and X second, so args(0) is the pattern and
        ''' args(1) the column value.
        ''' </summary>
        <SQLite.SQLiteFunction(Name:="REGEXP", Arguments:=2, FuncType:=SQLite.FunctionType.Scalar)>
        Public Class MyRegEx
            Inherits SQLite.SQLiteFunction
            Public Overrides Function Invoke(args As Object()) As Object
                ' Convert.ToString turns a NULL entry into "", so NULL text is tested as empty. An
                ' invalid pattern throws from Regex, which fails the whole query.
                Return Regex.IsMatch(Convert.ToString(args(1)), Convert.ToString(args(0)))
            End Function
        End Class

        ''' <summary>
        ''' Builds one SELECT from the filters that differ from their defaults, joins them with AND,
        ''' and hands the text to GetLogUtil; returns Nothing on failure. The defaults (-1, the two
        ''' fixed dates, empty strings) mean "no filter", so those exact values cannot be used as
        ''' filters. With CountOnly the DataSet holds one Total column instead of entries.
        ''' </summary>
        Public Function GetLogMatch(Optional ByVal StartID As Integer = -1,
                            Optional ByVal EndID As Integer = -1,
                            Optional ByVal StartDate As Date = #1/1/1900#,
                            Optional ByVal EndDate As Date = #12/31/2999#,
                            Optional ByVal Log_Type As String = "",
                            Optional ByVal Log_From As String = "",
                            Optional ByVal Log_Pri_Start As Integer = -1,
                            Optional ByVal Log_Pri_End As Integer = -1,
                            Optional ByVal Log_Pri_Show_Zero As Boolean = True,
                            Optional ByVal ErrorCode As Integer = -1,
                            Optional ByVal Log_ClassColor As String = "",
                            Optional ByVal Entry_Text As String = "",
                            Optional ByVal Entry_Text_Regex As Boolean = False,
                            Optional ByVal NumEntries As Integer = -1,
                            Optional ByVal CountOnly As Boolean = False,
                            Optional ByVal Reverse As Boolean = False) As DataSet

            Dim sq1 As String = ""
            Dim sq2 As String = ""

            ' With CountOnly the ORDER BY and LIMIT below are still appended, and the single count
            ' row comes back unchanged.
            If CountOnly Then
                sq2 = "SELECT COUNT(ID) AS Total from [Log]"
            Else
                sq2 = "SELECT * from [Log]"
            End If

            Dim where As String = ""

            ' Each clause starts the WHERE when where is still empty and is otherwise joined with
            ' AND; the same pattern repeats for every filter below.
            If (StartID > -1) Then
                If Reverse Then
                    where = " WHERE [ID] <= " & StartID.ToString(P)
                Else
                    where = " WHERE [ID] >= " & StartID.ToString(P)
                End If
            End If

            ' EndID is applied only when it is set and, unless Reverse, not below StartID. With
            ' Reverse the two bounds swap roles: StartID becomes the upper ID limit and EndID the lower.
            If EndID > -1 And (EndID >= StartID Or Reverse) Then
                If StringIsNullOrEmpty(where) Then
                    where = " WHERE "
                Else
                    where &= " AND "
                End If
                If Reverse Then
                    where &= "[ID] >= " & EndID.ToString(P)
                Else
                    where &= "[ID] <= " & EndID.ToString(P)
                End If
            End If

            ' Dates are compared as text against the stored whole-second form, so EndDate covers
            ' its whole final second.
            If StartDate <> #1/1/1900# Then
                If StringIsNullOrEmpty(where) Then
                    where = " WHERE "
                Else
                    where &= " AND "
                End If
                where &= "[Log_DateTime] >= '" & StartDate.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
            End If

            If (EndDate <> #12/31/2999#) Then
                If StringIsNullOrEmpty(where) Then
                    where = " WHERE "
                Else
                    where &= " AND "
                End If
                where &= "[Log_DateTime] <= '" & EndDate.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
            End If

            ' Type, source and class are exact-match filters, and DBText is applied to each value
            ' before it goes inside the quotes.
            If Not (StringIsNullOrEmpty(Log_Type)) Then
                If StringIsNullOrEmpty(where) Then
                    where = " WHERE "
                Else
                    where &= " AND "
                End If
                where &= "[Log_Type] = '" & DBText(Log_Type) & "'"
            End If

            If Not (StringIsNullOrEmpty(Log_From)) Then
                If StringIsNullOrEmpty(where) Then
                    where = " WHERE "
                Else
                    where &= " AND "
                End If
                where &= "[Log_From] = '" & DBText(Log_From) & "'"
            End If

            If Not (StringIsNullOrEmpty(Log_ClassColor)) Then
                If StringIsNullOrEmpty(where) Then
                    where = " WHERE "
                Else
                    where &= " AND "
                End If
                where &= "[Log_ClassColor] = '" & DBText(Log_ClassColor) & "'"
            End If

            ' When either priority bound is set and Log_Pri_Show_Zero is True, an opening
            ' "([Log_Priority] = 0" is emitted and closed after the bounds, so priority-0 entries
            ' always pass. With start 2 and end 4 the clause is "([Log_Priority] = 0 OR
            ' [Log_Priority] >= 2 AND [Log_Priority] <= 4)", which SQLite reads as 0 OR (2 to 4),
            ' because AND binds tighter than OR.
            If Log_Pri_Start < 0 And Log_Pri_End < 0 Then
                ' no range of priorities
            Else
                If Log_Pri_Show_Zero Then
                    If StringIsNullOrEmpty(where) Then
                        where = " WHERE "
                    Else
                        where &= " AND "
                    End If
                    where &= "([Log_Priority] = 0"
                End If
            End If

            ' where can be empty here only when Log_Pri_Show_Zero is False, so the OR branch
            ' always follows the "= 0" opening.
            If (Log_Pri_Start > -1) Then
                If StringIsNullOrEmpty(where) Then
                    where = " WHERE "
                Else
                    If Log_Pri_Show_Zero Then
                        where &= " OR "
                    Else
                        where &= " AND "
                    End If
                End If
                where &= "[Log_Priority] >= " & Log_Pri_Start.ToString(P)
            End If

            ' The upper bound is dropped when it is below a set lower bound. With no lower bound
            ' (start -1) any non-negative end is still added, because it is at least -1.
            If Log_Pri_End > -1 And Log_Pri_End >= Log_Pri_Start Then
                If StringIsNullOrEmpty(where) Then
                    where = " WHERE "
                Else
                    where &= " AND "
                End If
                where &= "[Log_Priority] <= " & Log_Pri_End.ToString(P)
            End If
            ' Closes the group opened above; the test mirrors the opening condition, so the
            ' parentheses stay balanced.
            If Log_Pri_Show_Zero And Not (Log_Pri_Start < 0 And Log_Pri_End < 0) Then where &= ")"

            ' An ErrorCode above 0 matches that code exactly, 0 selects every entry with a
            ' positive error code, and the default -1 adds no filter.
            If (ErrorCode > 0) Then
                If StringIsNullOrEmpty(where) Then
                    where = " WHERE "
                Else
                    where &= " AND "
                End If
                where &= "[ErrorCode] = " & ErrorCode.ToString(P)
            ElseIf ErrorCode = 0 Then
                If StringIsNullOrEmpty(where) Then
                    where = " WHERE "
                Else
                    where &= " AND "
                End If
                where &= "[ErrorCode] > 0"
            End If

            If Not (StringIsNullOrEmpty(Entry_Text)) Then
                If StringIsNullOrEmpty(where) Then
                    where = " WHERE "
                Else
                    where &= " AND "
                End If
                If Entry_Text_Regex Then
                    where &= "[Log_Entry] REGEXP '" & DBText(Entry_Text) & "'"
                Else
                    ' Plain text search uses LIKE in three ways. Text containing a double quote
                    ' has the quotes removed and must match the whole entry. Text containing % is
                    ' used as the caller's own pattern. Anything else is wrapped, so disk becomes
                    ' %disk% and matches anywhere in the entry.
                    Dim parm As String = Entry_Text
                    If parm.Contains("""") Then
                        parm = parm.Replace("""", "")
                    ElseIf Not parm.Contains("%") Then
                        parm = "%" & parm & "%"
                    End If
                    where &= "[Log_Entry] LIKE '" & DBText(parm) & "'"
                End If
            End If

            ' Reverse lists the newest entries first; together with the swapped ID bounds above,
            ' StartID is then the highest ID returned.
            If Reverse Then
                sq1 = sq2 & where & " order by [Log_DateTime] DESC,[Log_Time_Fraction] DESC"
            Else
                sq1 = sq2 & where & " order by [Log_DateTime],[Log_Time_Fraction]"
            End If

            ' LIMIT applies after ordering, so it keeps the newest NumEntries matches with Reverse
            ' and the oldest otherwise.
            If (NumEntries > 0) Then
                sq1 &= " LIMIT " & NumEntries.ToString
            End If

            Try
                ' GetLogUtil takes the lock and opens its own read-only connection for this
                ' statement.
                Return GetLogUtil(sq1)
            Catch ex As Exception
                WriteMon("Error", "Exception retrieving log entries using statement: //" & sq1 & "//, Exception=" & ex.Message)
                Return Nothing
            End Try

        End Function
        ''' <summary>
        ''' Filters like GetLogMatch but pages by position. The filtered, ordered rows are copied
        ''' into a temporary table, and StartID and EndID select rows by their ROWID there, which
        ''' counts from 1 in insertion order, not by Log ID. CountOnly skips the temporary table and
        ''' returns the count through GetLogUtil.
        ''' </summary>
        Public Function GetLogMatch2(Optional ByVal StartID As Integer = -1,
                            Optional ByVal EndID As Integer = -1,
                            Optional ByVal StartDate As Date = #1/1/1900#,
                            Optional ByVal EndDate As Date = #12/31/2999#,
                            Optional ByVal Log_Type As String = "",
                            Optional ByVal Log_From As String = "",
                            Optional ByVal Log_Pri_Start As Integer = -1,
                            Optional ByVal Log_Pri_End As Integer = -1,
                            Optional ByVal Log_Pri_Show_Zero As Boolean = True,
                            Optional ByVal ErrorCode As Integer = -1,
                            Optional ByVal Log_ClassColor As String = "",
                            Optional ByVal Entry_Text As String = "",
                            Optional ByVal Entry_Text_Regex As Boolean = False,
                            Optional ByVal NumEntries As Integer = -1,
                            Optional ByVal CountOnly As Boolean = False) As DataSet

            Dim sq1 As String = ""
            Dim sq2 As String = ""

            If CountOnly Then
                sq2 = "SELECT COUNT(ID) AS Total from [Log]"
            Else
                sq2 = "SELECT * from [Log]"
            End If

            ' Every clause is added with a leading " AND ", and the first one is trimmed at the
            ' end instead of checking whether where is empty.
            Dim where As String = ""
            If (StartDate <> #1/1/1900#) Then
                where = where & " AND [Log_DateTime] >= '" & StartDate.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
            End If
            If (EndDate <> #12/31/2999#) Then
                where = where & " AND [Log_DateTime] <= '" & EndDate.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
            End If

            If Not (StringIsNullOrEmpty(Log_Type)) Then
                where = where & " AND [Log_Type] = '" & DBText(Log_Type) & "'"
            End If

            If Not (StringIsNullOrEmpty(Log_From)) Then
                where = where & " AND [Log_From] = '" & DBText(Log_From) & "'"
            End If

            If Not (StringIsNullOrEmpty(Log_ClassColor)) Then
                where = where & " AND [Log_ClassColor] = '" & DBText(Log_ClassColor) & "'"
            End If

            ' Uses the same priority grouping as GetLogMatch, so priority-0 entries pass whenever
            ' a bound is set and Log_Pri_Show_Zero is True.
            If Log_Pri_Start < 0 And Log_Pri_End < 0 Then
                ' no range of priorities
            Else
                If Log_Pri_Show_Zero Then
                    where = where & " AND ([Log_Priority] = 0"
                End If
            End If

            If (Log_Pri_Start > -1) Then
                If Log_Pri_Show_Zero Then
                    where = where & "  OR "
                Else
                    where = where & " AND "
                End If
                where = where & "[Log_Priority] >= " & Log_Pri_Start.ToString(P)
            End If

            If (Log_Pri_End > -1 And Log_Pri_End >= Log_Pri_Start) Then
                where = where & " AND [Log_Priority] <= " & Log_Pri_End.ToString(P)
            End If
            If Log_Pri_Show_Zero And Not (Log_Pri_Start < 0 And Log_Pri_End < 0) Then where = where & ")"

            ' A positive ErrorCode matches exactly, 0 means any positive code, and negative values
            ' add no filter.
            If (ErrorCode > 0) Then
                where = where & " AND [ErrorCode] = " & ErrorCode.ToString(P)
            ElseIf (ErrorCode = 0) Then
                where = where & " AND [ErrorCode] > 0"
            End If

            If Not (StringIsNullOrEmpty(Entry_Text)) Then
                If Entry_Text_Regex Then
                    where = where & " AND [Log_Entry] REGEXP '" & DBText(Entry_Text) & "'"
                Else
                    Dim parm As String = Entry_Text
                    If parm.Contains("""") Then
                        parm = parm.Replace("""", "")
                    ElseIf Not parm.Contains("%") Then
                        parm = "%" & parm & "%"
                    End If
                    where = where & " AND [Log_Entry] LIKE '" & DBText(parm) & "'"
                End If

            End If

            ' Drops the first four characters, " AND", of the leading clause, and the remaining
            ' space separates it from WHERE. Example: " AND [Log_Type] = 'x'" becomes " WHERE
            ' [Log_Type] = 'x'".
            If Not (StringIsNullOrEmpty(where)) Then
                where = " WHERE " & where.Substring(4, where.Length - 4)
            End If

            sq1 = sq2 & where & " order by [Log_DateTime],[Log_Time_Fraction]"

            If (NumEntries > 0) Then
                sq1 = sq1 & " LIMIT " & NumEntries.ToString
            End If

            SyncLock SyncOBJ

                Dim ADO As SQLite.SQLiteConnection = Nothing
                Dim ADOCMD As SQLite.SQLiteCommand = Nothing

                ' A read/write connection is opened for the temporary table; temporary tables last
                ' only as long as the connection that creates them.
                ADO = GetConnectionADODB(DBOpenMode.ReadWrite)
                If ADO Is Nothing Then Return Nothing

                Try

                    Dim ds As DataSet
                    If Not CountOnly Then
                        ADOCMD = ADO.CreateCommand
                        ADOCMD.CommandText = "CREATE TEMP TABLE FILTEREDLOG AS " & sq1
                        ADOCMD.ExecuteNonQuery()
                        ' StartID and EndID are spliced in as given, and BETWEEN is inclusive.
                        ' Passing 51 and 100 returns the 51st to 100th filtered entries, while the
                        ' defaults of -1 select no rows.
                        sq1 = "SELECT * FROM FILTEREDLOG WHERE ROWID BETWEEN " & StartID & " AND " & EndID
                        ds = New DataSet
                        Using dTemp As New SQLite.SQLiteDataAdapter(sq1, ADO)
                            dTemp.MissingSchemaAction = MissingSchemaAction.AddWithKey
                            dTemp.Fill(ds, "Log")
                        End Using
                        ' The temporary table is dropped before the connection closes; closing the
                        ' connection in Finally also discards it if Fill throws first.
                        ADOCMD.CommandText = "DROP TABLE IF EXISTS FILTEREDLOG"
                        ADOCMD.ExecuteNonQuery()
                    Else
                        ' GetLogUtil re-enters the lock held here and opens a second, read-only
                        ' connection for the count.
                        ds = GetLogUtil(sq1)
                    End If

                    Return ds

                Catch ex As Exception
                    WriteMon("Error", "Exception retrieving log entries using statement: //" & sq1 & "//, Exception=" & ex.Message)
                    Return Nothing
                Finally
                    If ADOCMD IsNot Nothing Then ADOCMD.Dispose()
                    ADO.Close()
                    ADO.Dispose()
                End Try

            End SyncLock

        End Function
        ''' <summary>
        ''' Runs any SELECT on a read-only connection and fills a DataSet table named "Log". Returns
        ''' Nothing for empty SQL, an unopenable file or a query error, and logs the query error.
        ''' </summary>
        Private Function GetLogUtil(ByVal sq1 As String) As DataSet

            If (gDebug And 256) = 256 Then
                WriteDebugLog("GetLog", 256)
            End If

            If StringIsNullOrEmpty(sq1) Then Return Nothing

            SyncLock SyncOBJ
                ' get the dataset from the Log table
                Dim ADO1 As SQLite.SQLiteConnection = Nothing

                ADO1 = GetConnectionADODB(DBOpenMode.Read)
                If ADO1 Is Nothing Then Return Nothing

                ' Create a DataSet object.
                Dim dTemp1 As SQLite.SQLiteDataAdapter
                dTemp1 = New SQLite.SQLiteDataAdapter(sq1, ADO1)

                Try

                    Dim DS As New DataSet

                    ' AddWithKey also loads key information, so rows read from the Log table carry
                    ' its ID primary key in the DataTable.
                    dTemp1.MissingSchemaAction = MissingSchemaAction.AddWithKey
                    dTemp1.Fill(DS, "Log")
                    Return DS

                Catch ex As Exception
                    WriteMon("Error", "GetLog Error: " & ex.Message)
                    Return Nothing
                Finally
                    dTemp1.Dispose()
                    ADO1.Close()
                    ADO1.Dispose()
                End Try

            End SyncLock

        End Function
        ''' <summary>
        ''' Loads the whole Log table ordered by whole-second time only, so SQLite does not
        ''' guarantee the order of entries within the same second.
        ''' </summary>
        Public Function GetLog() As DataSet

            If (gDebug And 256) = 256 Then
                WriteDebugLog("GetLog", 256)
            End If

            SyncLock SyncOBJ
                ' get the dataset from the Log table
                Dim ADO1 As SQLite.SQLiteConnection = Nothing

                ADO1 = GetConnectionADODB(DBOpenMode.Read)
                If ADO1 Is Nothing Then Return Nothing

                ' Create a DataSet object.
                Dim DS As New DataSet

                Dim sq1 As String = ""
                sq1 = "SELECT * from Log order by Log_DateTime"
                Dim dTemp1 As SQLite.SQLiteDataAdapter
                dTemp1 = New SQLite.SQLiteDataAdapter(sq1, ADO1)

                Try

                    dTemp1.MissingSchemaAction = MissingSchemaAction.AddWithKey
                    dTemp1.Fill(DS, "Log")
                    Return DS

                Catch ex As Exception
                    WriteMon("Error", "GetLog Error: " & ex.Message)
                    Return Nothing
                Finally
                    dTemp1.Dispose()
                    ADO1.Close()
                    ADO1.Dispose()
                End Try

            End SyncLock

        End Function
        ''' <summary>
        ''' Columns that FieldName can name; Log_DevID and Log_EventID have no member here.
        ''' </summary>
        Public Enum eFieldName
            Log_DateTime = 0
            Log_Time_Fraction = 1
            Log_Type = 2
            Log_Entry = 3
            Log_From = 4
            Log_Priority = 5
            Log_ClassColor = 6
            ErrorCode = 7
            ID = 8
        End Enum
        ''' <summary>
        ''' Maps an eFieldName member to its column name; any other value yields "Log_INVALID_NAME",
        ''' which names no column in the Log table.
        ''' </summary>
        Friend Function FieldName(ByVal Field As eFieldName) As String
            Select Case Field
                Case eFieldName.Log_DateTime : Return "Log_DateTime"
                Case eFieldName.Log_Time_Fraction : Return "Log_Time_Fraction"
                Case eFieldName.Log_Type : Return "Log_Type"
                Case eFieldName.Log_Entry : Return "Log_Entry"
                Case eFieldName.Log_From : Return "Log_From"
                Case eFieldName.Log_Priority : Return "Log_Priority"
                Case eFieldName.Log_ClassColor : Return "Log_ClassColor"
                Case eFieldName.ErrorCode : Return "ErrorCode"
                Case eFieldName.ID : Return "ID"
            End Select
            Return "Log_INVALID_NAME"
        End Function
        Public Enum eGetDistinct
            Log_Type = 0
            Log_From = 1
            Log_Priority = 2
            Log_ClassColor = 3
        End Enum
        ''' <summary>
        ''' Returns the distinct values of one column, in no particular order, for filter dropdowns.
        ''' Unlike GetLog_Unique it returns Nothing when the table has no rows, on any error
        ''' (without logging), and for an enum value outside the four cases.
        ''' </summary>
        Public Function GetDistinct(ByVal DistinctWhat As eGetDistinct) As List(Of String)

            ' for the dropdown controls on the filters we need the distinct values for
            ' each of the levels of info in the database
            If (gDebug And 256) = 256 Then
                WriteDebugLog("GetDistinct " & DistinctWhat.ToString, 256)
            End If

            Dim sField As String

            Select Case DistinctWhat
                Case eGetDistinct.Log_ClassColor : sField = FieldName(eFieldName.Log_ClassColor)
                Case eGetDistinct.Log_From : sField = FieldName(eFieldName.Log_From)
                Case eGetDistinct.Log_Priority : sField = FieldName(eFieldName.Log_Priority)
                Case eGetDistinct.Log_Type : sField = FieldName(eFieldName.Log_Type)
                Case Else
                    Return Nothing
            End Select

            SyncLock SyncOBJ
                Dim ADO As SQLite.SQLiteConnection = Nothing
                Dim ADOCMD As SQLite.SQLiteCommand = Nothing
                Dim ADOReader As SQLite.SQLiteDataReader = Nothing

                ADO = GetConnectionADODB(DBOpenMode.Read)
                If ADO Is Nothing Then Return Nothing

                Try

                    ADOCMD = ADO.CreateCommand
                    Dim List As New List(Of String)
                    ' The column name always comes from FieldName, never from caller text, and is
                    ' bracketed to match the schema.
                    ADOCMD.CommandText = "Select DISTINCT [" & sField & "] from Log"
                    ADOReader = ADOCMD.ExecuteReader
                    If ADOReader.HasRows Then
                        While ADOReader.Read
                            Dim I As Integer
                            For I = 0 To (ADOReader.FieldCount - 1)
                                If ADOReader.GetName(I).ToLower = sField.ToLower Then
                                    ' CStr throws on a NULL value, so one NULL makes the whole
                                    ' call return Nothing through the Catch; integer priorities
                                    ' become their decimal text.
                                    List.Add(CStr(ADOReader.Item(I)))
                                End If
                            Next
                        End While
                        ADOReader.Close()
                        Return List
                    End If
                    ADOReader.Close()
                    Return Nothing

                Catch ex As Exception
                    Return Nothing
                Finally
                    ADOCMD.Dispose()
                    ADO.Close()
                    ADO.Dispose()
                End Try

            End SyncLock

        End Function
        ''' <summary>
        ''' Points the instance at a database file without opening or checking it; the next
        ''' operation opens the file and creates it if it is missing.
        ''' </summary>
        Public Sub SetDB(ByVal sDatapath As String)

            If ((gDebug And 256) = 256) Then
                WriteDebugLog("SetDB(" & sDatapath & ")", 256)
            End If

            mDBFileName = sDatapath
            NameSet = True

        End Sub
        ''' <summary>
        ''' Groups three data adapters with one DataSet so they can be passed around as a single
        ''' object.
        ''' </summary>
        Public Class DSDAObjects
            Public DA1 As SQLite.SQLiteDataAdapter
            Public DA2 As SQLite.SQLiteDataAdapter
            Public DA3 As SQLite.SQLiteDataAdapter
            Public DS As DataSet
        End Class
    End Class
End Namespace
