' Stores event groups in a SQLite database, and deletes timers and counters or checks whether
' events, counters, timers or groups exist. Each method that touches the database gets its own
' connection from GetConnectionADODB in the DBOpenMode it needs, then closes and disposes it in
' its Finally block, so no connection or transaction is shared between calls. Saving runs
' SaveEventGroups, then EventGroupAddUpdate, then EventGroupExistsInDB, and then either
' EventGroupAdd or EventGroupUpdate. Each write stores the group as a serialized blob beside its
' trimmed name, its upper-case name and its version. GetEventGroups does the reverse and
' deserializes each row. Failures are reported through WriteMon or fDEBUG_DATABASE and reach
' callers as False, Nothing or enumExistsDB.Error_Occurred.
Option Explicit On
Imports System.Threading
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports Scheduler
Imports Scheduler.Classes
Imports System.Runtime.Serialization.Formatters.Binary
Imports HomeSeerAPI
Imports System.Text.RegularExpressions
Imports HomeSeer.PluginSdk
Imports System.Data.SQLite
Imports HomeSeer.Jui.Views
Imports HomeSeer.Jui.Types
Imports HSCF.Serialization
Imports HomeSeer.PluginSdk.Utility
Imports System.Xml.Serialization

Namespace SyvoNia.AlvoTra
    Partial Public Class AlvoTrabaseOld

        '##########################################################################################################################################
        '##### OLD DATABASE CODES #################################################################################################################
        '##########################################################################################################################################

        Private bWroteDBName As Boolean = False
        Private gDBFileNamePrev As String = ""
        Private mDBFileName As String = ""
        Private ObjectVer As Double = 0
        Private colDeviceReSave As New List(Of Classes.DeviceClass)
        Private colEventReSave As New List(Of Classes.EventClass)
        Public BadEventsList As New SortedList
        Friend DataBaseQ As New List(Of Global_Vars2.SaveDBItem)

        ''' <summary>
        ''' The mode passed to GetConnectionADODB. In this file the lookups and GetEventGroups ask
        ''' for Read, and the deletes, inserts and updates ask for ReadWrite.
        ''' </summary>
        Public Enum DBOpenMode
            Unknown = 0
            Read = 1
            ReadWrite = 2
            Exclusive = 3
        End Enum

        ''' <summary>
        ''' A three-way result, so callers can tell "not there" apart from "could not check".
        ''' EventGroupAddUpdate depends on this: No leads to an insert, Yes leads to an update, and
        ''' Error_Occurred leads to neither.
        ''' </summary>
        Public Enum enumExistsDB
            Yes = 0
            No = 1
            Error_Occurred = 2
        End Enum

        ''' <summary>
        ''' A null or empty name returns False before any connection is opened. The method first
        ''' deletes by the upper-case column using the trimmed, upper-cased name, and falls back to
        ''' the stored-case column only if that removed nothing. For example, "  Porch " is tried as
        ''' "PORCH" against TimerNameUCASE and then as "Porch" against TimerName. True means one of
        ''' the two statements removed at least one row.
        ''' </summary>
        Private Function DeleteTimer(ByVal TimerName As String) As Boolean

            If StringIsNullOrEmpty(TimerName) Then Return False

            ' Logging happens only when bit 256 of gDebug is set. For example, gDebug = 260 (256 +
            ' 4) logs, and gDebug = 4 does not.
            If (gDebug And 256) = 256 Then
                WriteDebugLog("DeleteTimer(Timer=" & TimerName & ")", 256, False, False, False, False, False)
            End If

            Dim dbCon As SQLiteConnection = Nothing
            Dim Cmd As SQLiteCommand = Nothing
            Dim Count As Integer

            dbCon = GetConnectionADODB(DBOpenMode.ReadWrite, "")

            ' This return comes before the Try, so the Finally cleanup does not run for a
            ' connection that was never obtained.
            If dbCon Is Nothing Then Return False

            Try

                Cmd = dbCon.CreateCommand
                Cmd.CommandText = "DELETE from Timers where [TimerNameUCASE] = @Name"
                Cmd.Parameters.AddWithValue("@Name", TimerName.Trim.ToUpper)
                Count = Cmd.ExecuteNonQuery
                ' The fallback lets a row be found by its stored name even when its upper-case
                ' column does not hold the expected value. The parameters are cleared first so the
                ' old @Name value is not reused.
                If Count < 1 Then
                    Cmd.Parameters.Clear()
                    Cmd.CommandText = "DELETE from Timers where [TimerName] = @Name"
                    Cmd.Parameters.AddWithValue("@Name", TimerName.Trim)
                    Count = Cmd.ExecuteNonQuery
                    If Count < 1 Then
                        Return False
                    End If
                End If

                dbCon.Close()
                Return True
            Catch ex As Exception
                ' An exception and "no such timer" both come back as False. The exception is told
                ' apart only by this monitor message.
                WriteMon("Error", "Delete (Timer) Error: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                Return False
            Finally
                Cmd.Dispose()
                dbCon.Close()
                dbCon.Dispose()
            End Try

        End Function

        ''' <summary>
        ''' This follows DeleteTimer step by step against the Counters table: null or empty names
        ''' give False, the upper-case column is tried first, then the stored-case column, and True
        ''' means some row was removed.
        ''' </summary>
        Private Function DeleteCounter(ByVal CounterName As String) As Boolean

            If StringIsNullOrEmpty(CounterName) Then Return False

            If (gDebug And 256) = 256 Then
                WriteDebugLog("DeleteCounter(Timer=" & CounterName & ")", 256, False, False, False, False, False)
            End If

            Dim dbCon As SQLiteConnection = Nothing
            Dim Cmd As SQLiteCommand = Nothing
            Dim Count As Integer

            dbCon = GetConnectionADODB(DBOpenMode.ReadWrite, "")

            If dbCon Is Nothing Then Return False

            Try

                Cmd = dbCon.CreateCommand
                Cmd.CommandText = "DELETE from Counters where [CounterNameUCASE] = @Name"
                Cmd.Parameters.AddWithValue("@Name", CounterName.Trim.ToUpper)
                Count = Cmd.ExecuteNonQuery
                ' This is the second attempt, matching the trimmed name exactly as typed against
                ' the CounterName column.
                If Count < 1 Then
                    Cmd.Parameters.Clear()
                    Cmd.CommandText = "DELETE from Counters where [CounterName] = @Name"
                    Cmd.Parameters.AddWithValue("@Name", CounterName.Trim)
                    Count = Cmd.ExecuteNonQuery
                    If Count < 1 Then
                        Return False
                    End If
                End If

                Return True
            Catch ex As Exception
                WriteMon("Error", "Delete (Counter) Error: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                Return False
            Finally
                Cmd.Dispose()
                dbCon.Close()
                dbCon.Dispose()
            End Try

        End Function

        ''' <summary>
        ''' The check reads only whether any row exists, never the row's contents. A missing
        ''' connection or any exception gives Error_Occurred, not No.
        ''' </summary>
        Private Function EventExistsInDB(ByVal EvRef As Integer) As enumExistsDB

            fDEBUG_DATABASE("EventExistsInDB(EvRef=" & EvRef.ToString & ")")

            Dim dbCon As SQLiteConnection = Nothing
            Dim Cmd As SQLiteCommand = Nothing
            Dim RS As SQLiteDataReader = Nothing

            dbCon = GetConnectionADODB(DBOpenMode.Read, "")

            If dbCon Is Nothing Then Return enumExistsDB.Error_Occurred

            Try

                Cmd = dbCon.CreateCommand
                ' The reference is an Integer, so it is written straight into the SQL text instead
                ' of bound as a parameter. LIMIT 1 lets SQLite stop at the first match, which is
                ' all that HasRows needs.
                Cmd.CommandText = "SELECT * from Events WHERE evref = " & EvRef.ToString(P) & " LIMIT 1"

                RS = Cmd.ExecuteReader
                If RS.HasRows Then
                    RS.Close()
                    Return enumExistsDB.Yes
                Else
                    RS.Close()
                    Return enumExistsDB.No
                End If

            Catch ex As Exception
                fDEBUG_DATABASE("Exception in EventExistsInDB (EvRef=" & EvRef.ToString & "): " & ex.Message)
                Return enumExistsDB.Error_Occurred
            Finally
                Cmd.Dispose()
                dbCon.Close()
                dbCon.Dispose()
            End Try

        End Function

        ''' <summary>
        ''' An empty name gives Error_Occurred, not No, so a caller that adds only on No never
        ''' creates a nameless counter. Matching is case-insensitive through the upper-case column
        ''' alone. Unlike DeleteCounter, there is no fallback to the stored-case column.
        ''' </summary>
        Private Function CounterExistsInDB(ByVal CounterName As String) As enumExistsDB

            If StringIsNullOrEmpty(CounterName) Then Return enumExistsDB.Error_Occurred
            fDEBUG_DATABASE("CounterExistsInDB(Counter=" & CounterName & ")")

            Dim dbCon As SQLiteConnection = Nothing
            Dim Cmd As SQLiteCommand = Nothing
            Dim RS As SQLiteDataReader = Nothing

            dbCon = GetConnectionADODB(DBOpenMode.Read, "")

            If dbCon Is Nothing Then Return enumExistsDB.Error_Occurred

            Try

                Cmd = dbCon.CreateCommand
                Cmd.CommandText = "SELECT * from Counters WHERE CounterNameUCASE = @Name LIMIT 1"
                Cmd.Parameters.AddWithValue("@Name", CounterName.Trim.ToUpper)

                RS = Cmd.ExecuteReader
                If RS.HasRows Then
                    RS.Close()
                    Return enumExistsDB.Yes
                Else
                    RS.Close()
                    Return enumExistsDB.No
                End If

            Catch ex As Exception
                fDEBUG_DATABASE("Exception in CounterExistsInDB (Counter=" & CounterName & "): " & ex.Message)
                Return enumExistsDB.Error_Occurred
            Finally
                Cmd.Dispose()
                dbCon.Close()
                dbCon.Dispose()
            End Try

        End Function

        ''' <summary>
        ''' This works like CounterExistsInDB against the Timers table: the trimmed name is
        ''' upper-cased and compared with TimerNameUCASE, and an empty name or a failure gives
        ''' Error_Occurred.
        ''' </summary>
        Private Function TimerExistsInDB(ByVal TimerName As String) As enumExistsDB

            If StringIsNullOrEmpty(TimerName) Then Return enumExistsDB.Error_Occurred
            fDEBUG_DATABASE("TimerExistsInDB(Timer=" & TimerName & ")")

            Dim dbCon As SQLiteConnection = Nothing
            Dim Cmd As SQLiteCommand = Nothing
            Dim RS As SQLiteDataReader = Nothing

            dbCon = GetConnectionADODB(DBOpenMode.Read, "")

            If dbCon Is Nothing Then Return enumExistsDB.Error_Occurred

            Try

                Cmd = dbCon.CreateCommand
                Cmd.CommandText = "SELECT * from Timers WHERE TimerNameUCASE = @Name LIMIT 1"
                Cmd.Parameters.AddWithValue("@Name", TimerName.Trim.ToUpper)

                RS = Cmd.ExecuteReader
                If RS.HasRows Then
                    RS.Close()
                    Return enumExistsDB.Yes
                Else
                    RS.Close()
                    Return enumExistsDB.No
                End If

            Catch ex As Exception
                fDEBUG_DATABASE("Exception in TimerExistsInDB (Timer=" & TimerName & "): " & ex.Message)
                Return enumExistsDB.Error_Occurred
            Finally
                Cmd.Dispose()
                dbCon.Close()
                dbCon.Dispose()
            End Try

        End Function

        ''' <summary>
        ''' A Nothing array returns False, and an empty array returns True because there is nothing
        ''' to save. Null entries are skipped and do not change the result. A failed group does not
        ''' stop the loop. For example, with three groups where the second fails, the first and
        ''' third are still written, one error is logged and the method returns False.
        ''' </summary>
        Private Function SaveEventGroups(ByRef Groups() As EventGroup) As Boolean

            Dim res As Boolean = True
            If Groups Is Nothing Then Return False
            If Groups.Count < 1 Then Return True

            Try

                For Each o As Classes.EventGroup In Groups
                    If o Is Nothing Then Continue For

                    ' Each group goes through the existence check and then an insert or update on
                    ' its own connection, so groups written earlier stay saved even if a later one
                    ' fails.
                    Dim bres As Boolean = EventGroupAddUpdate(o)
                    If bres = False Then
                        res = False
                        fDEBUG_DATABASE("Updating event group " & o.Group & " in the database FAILED.")
                        WriteMon("Database", "ERROR, event group " & o.Group & " failed to be updated or added to the database.", "", 0, "HomeSeer", 0, True, 0, 0)
                    End If

                Next

                Return res

            Catch ex As Exception
                fDEBUG_DATABASE("Exception in SaveEventGroups: " & ex.Message)
                WriteMon("Database", "ERROR, Exception in SaveEventGroups: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                Return False
            End Try

        End Function

        ''' <summary>
        ''' A null group or a blank Group name returns False before the database is touched. An
        ''' exception thrown by the existence check is treated as Error_Occurred, so only a clear
        ''' Yes or No leads to a write. The check and the write that follows each open their own
        ''' connection.
        ''' </summary>
        Private Function EventGroupAddUpdate(ByRef Group As Classes.EventGroup) As Boolean

            Dim res As enumExistsDB
            If Group Is Nothing Then Return False
            If StringIsNullOrEmpty(Group.Group) Then Return False

            fDEBUG_DATABASE("EventGroupAddUpdate(Group=" & Group.Group & ")")

            Try
                res = EventGroupExistsInDB(Group.Group)
            Catch ex As Exception
                res = enumExistsDB.Error_Occurred
            End Try

            ' Both No and Yes hand over to a method that opens a new ReadWrite connection, and its
            ' result becomes this method's result.
            If res = enumExistsDB.No Then
                fDEBUG_DATABASE("EventGroupAddUpdate(Group=" & Group.Group & ") CALLING ADD")
                Return EventGroupAdd(Group)
            ElseIf res = enumExistsDB.Yes Then
                fDEBUG_DATABASE("EventGroupAddUpdate(Group=" & Group.Group & ") CALLING UPDATE")
                Return EventGroupUpdate(Group)
            Else
                fDEBUG_DATABASE("EventGroupAddUpdate(Group=" & Group.Group & ") ERROR GETTING EVENT GROUP IN THE DATABASE")
                Return False
            End If

        End Function

        ''' <summary>
        ''' The whole group is stored as one serialized blob. The trimmed name and its upper-case
        ''' form go in separate columns, so EventGroupExistsInDB and EventGroupUpdate can match
        ''' without regard to case. The version is stored so GetEventGroups can compare it with a
        ''' new EventGroup's Version when loading.
        ''' </summary>
        Private Function EventGroupAdd(ByRef Group As Classes.EventGroup) As Boolean

            If Group Is Nothing Then Return False

            fDEBUG_DATABASE("AddEventGroup(Group=" & Group.Group & ")")

            Dim ByteArray() As Byte
            Dim P1 As SQLiteParameter
            Dim sSQL As New StringBuilder

            Dim dbCon As SQLiteConnection = Nothing
            Dim Cmd As SQLiteCommand = Nothing
            Dim Trans As SQLiteTransaction = Nothing

            dbCon = GetConnectionADODB(DBOpenMode.ReadWrite, "")

            If dbCon Is Nothing Then Return False

            Try

                Cmd = dbCon.CreateCommand
                ' The insert runs inside a transaction. If anything fails before Commit, the
                ' Finally block disposes the uncommitted SQLiteTransaction, and disposing it rolls
                ' the insert back.
                Trans = dbCon.BeginTransaction

                P1 = New SQLiteParameter("@ByteArray")
                ByteArray = Nothing
                ' If serialization fails, the method returns False before any SQL runs. The
                ' Finally block still disposes the transaction, command and connection.
                If SerializeObject(Group, ByteArray) = False Then Return False
                P1.DbType = DbType.Binary
                P1.Value = ByteArray

                sSQL.Append("INSERT INTO [EventGroups] (")
                sSQL.Append("[GroupUCASE],")
                sSQL.Append("[Group],")
                sSQL.Append("[object_version],")
                sSQL.Append("[object_data]")
                sSQL.Append(") VALUES (")
                sSQL.Append("@GroupUCASE,")
                sSQL.Append("@Group,")
                ' The version is written into the SQL text as a number, while the names and the
                ' blob are bound as parameters.
                sSQL.Append(Group.Version.ToString(P) & ",")
                sSQL.Append("@ByteArray")
                sSQL.Append(");")

                Cmd.CommandText = sSQL.ToString
                ' Both name columns come from the same trimmed value. For example, " Lights " is
                ' stored as GroupUCASE "LIGHTS" and Group "Lights".
                Cmd.Parameters.AddWithValue("@GroupUCASE", Group.Group.Trim.ToUpper)
                Cmd.Parameters.AddWithValue("@Group", Group.Group.Trim)
                Cmd.Parameters.Add(P1)

                Cmd.ExecuteNonQuery()

                Trans.Commit()

                Return True

            Catch ex As System.Data.SQLite.SQLiteException
                ' SQLiteException is caught before the general handler so that its error code can
                ' be added to the monitor message.
                WriteMon("Error", "SQL Exception adding event group record to the database: " & ex.Message & ", Code=" & ex.ErrorCode.ToString & ", Link=" & ex.HelpLink, "", 0, "HomeSeer", 0, True, 0, 0)
                Return False
            Catch ex As Exception
                WriteMon("Error", "Exception adding event group record to the database: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                Return False
            Finally
                If Trans IsNot Nothing Then Trans.Dispose()
                Cmd.Dispose()
                dbCon.Close()
                dbCon.Dispose()
            End Try

        End Function

        ''' <summary>
        ''' Every column of the row whose GroupUCASE equals the trimmed, upper-cased name is
        ''' rewritten. A change of case only, such as "lights" to "Lights", therefore updates the
        ''' same row and stores the new casing in Group. The affected-row count is not checked, so
        ''' True means the statement ran. EventGroupAddUpdate calls this method only after
        ''' EventGroupExistsInDB returned Yes.
        ''' </summary>
        Private Function EventGroupUpdate(ByRef Group As Classes.EventGroup) As Boolean

            If Group Is Nothing Then Return False
            If StringIsNullOrEmpty(Group.Group) Then Return False

            fDEBUG_DATABASE("EventGroupUpdate(Group=" & Group.Group & ")")

            Dim ByteArray() As Byte
            Dim P1 As SQLiteParameter
            Dim sSQL As New StringBuilder

            Dim dbCon As SQLiteConnection = Nothing
            Dim Cmd As SQLiteCommand = Nothing
            Dim Trans As SQLiteTransaction = Nothing

            dbCon = GetConnectionADODB(DBOpenMode.ReadWrite, "")

            If dbCon Is Nothing Then Return False

            Try

                Cmd = dbCon.CreateCommand
                Trans = dbCon.BeginTransaction

                P1 = New SQLiteParameter("@ByteArray")
                ByteArray = Nothing
                ' If serialization fails, the method returns False with no statement run and the
                ' existing row unchanged.
                If SerializeObject(Group, ByteArray) = False Then Return False
                P1.DbType = DbType.Binary
                P1.Value = ByteArray

                sSQL.Append("UPDATE [EventGroups] SET ")
                sSQL.Append("[GroupUCASE]=")
                sSQL.Append("@GroupUCASE,")
                sSQL.Append("[Group]=")
                sSQL.Append("@Group,")
                sSQL.Append("[object_version]=")
                sSQL.Append(Group.Version.ToString(P) & ",")
                sSQL.Append("[object_data]=@ByteArray")

                ' The WHERE clause has its own parameter, even though it carries the same value as
                ' @GroupUCASE in the SET list.
                sSQL.Append(" WHERE [GroupUCASE]=@WhereGroupUCASE")
                sSQL.Append(";")

                Cmd.CommandText = sSQL.ToString
                Cmd.Parameters.AddWithValue("@GroupUCASE", Group.Group.Trim.ToUpper)
                Cmd.Parameters.AddWithValue("@Group", Group.Group.Trim)
                Cmd.Parameters.AddWithValue("@WhereGroupUCASE", Group.Group.Trim.ToUpper)
                Cmd.Parameters.Add(P1)

                Cmd.ExecuteNonQuery()

                Trans.Commit()

                Return True

            Catch ex As System.Data.SQLite.SQLiteException
                WriteMon("Error", "SQL Exception updating event group record in the database: " & ex.Message & ", Code=" & ex.ErrorCode.ToString & ", Link=" & ex.HelpLink, "", 0, "HomeSeer", 0, True, 0, 0)
                Return False
            Catch ex As Exception
                WriteMon("Error", "Exception updating event group record in the database: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                Return False
            Finally
                If Trans IsNot Nothing Then Trans.Dispose()
                Cmd.Dispose()
                dbCon.Close()
                dbCon.Dispose()
            End Try

        End Function

        ''' <summary>
        ''' Every row is read, and each column is found by its lower-cased name. The version test
        ''' and the group name in the messages below work only when those columns come before
        ''' object_data in the row, because bObjField and theGroup are reset for each row. If the
        ''' table has no rows, or an exception occurs, the method returns Nothing rather than an
        ''' empty array, so callers must handle Nothing in both cases.
        ''' </summary>
        Private Function GetEventGroups() As Classes.EventGroup()

            fDEBUG_DATABASE("GetEventGroups called.")

            Dim dbCon As SQLiteConnection = Nothing
            Dim Cmd As SQLiteCommand = Nothing
            Dim RS As SQLiteDataReader = Nothing

            dbCon = GetConnectionADODB(DBOpenMode.Read, "")

            If dbCon Is Nothing Then Return Nothing

            Try
                Dim name As String
                ' obj is a new, default EventGroup whose Version stands as the current version to
                ' compare against each row's object_version.
                Dim obj As New EventGroup, devG As EventGroup = Nothing
                Dim IDs As New List(Of EventGroup)
                Dim theGroup As String
                Dim ByteArray() As Byte = Nothing
                Dim objver As Double
                Dim bObjField As Boolean = False

                Cmd = dbCon.CreateCommand
                Cmd.CommandText = "select * from EventGroups"

                RS = Cmd.ExecuteReader
                If RS.HasRows = True Then
                    Do While RS.Read

                        theGroup = ""
                        devG = New EventGroup
                        bObjField = False

                        For i = 0 To RS.FieldCount - 1
                            name = RS.GetName(i).ToLower
                            Select Case name
                                Case "group"
                                    ReadDB(theGroup, RS, i)
                                Case "object_version"
                                    ReadDB(objver, RS, i)
                                    ' A stored version that differs from the current one marks the
                                    ' row. For example, a stored 2 against a current 3 means the
                                    ' blob is then read inside its own Try, and a read failure
                                    ' skips the row instead of ending the whole load.
                                    If objver <> obj.Version Then bObjField = True
                                Case "object_data"
                                    If bObjField Then
                                        Try
                                            ReadDB(ByteArray, RS, i)
                                        Catch ex As Exception
                                            If StringIsNullOrEmpty(theGroup) Then theGroup = "(Unknown)"
                                            fDEBUG_DATABASE("There is an event group with an unsupported version in the database - it will NOT be loaded! Group: " & theGroup)
                                            WriteMon("Error", "There is an event group with an unsupported version in the database - it will NOT be loaded! Group: " & theGroup, "#FF0000", 0, "GetEventGroups", 0, True, 0, 0)
                                            ' The jump lands on the label at the end of the loop
                                            ' body, so the group is not added and reading
                                            ' continues with the next row.
                                            GoTo skipper
                                        End Try
                                    Else
                                        ReadDB(ByteArray, RS, i)
                                    End If

                                    ' Rows whose blob is missing or zero-length are skipped
                                    ' without any message.
                                    If ByteArray Is Nothing Then GoTo skipper
                                    If ByteArray.Length < 1 Then GoTo skipper
                                    Try
                                        ' A False result from DeSerializeObject only skips the row
                                        ' and logs a warning. The row stays in the database.
                                        If SyvoNia.Global_Utils.DeSerializeObject(ByteArray, devG) = False Then
                                            WriteMon("Warning", "Unable to load event group, name: " & theGroup, "", 0, "HomeSeer", 0, True, 0, 0)
                                            devG = Nothing
                                            GoTo skipper
                                        End If
                                    Catch ex As Exception
                                        ' A deserialization exception is handled more strongly
                                        ' than a False result: the row is deleted by its Group
                                        ' name. DeleteEventGroup opens its own ReadWrite
                                        ' connection while this reader is still open, and any
                                        ' exception from the delete is ignored so the load can go
                                        ' on. Exit For then leaves the column loop. With devG set
                                        ' to Nothing, nothing is added and the next row is read.
                                        fDEBUG_DATABASE("Exception deserializing EventGroup from the database: " & ex.Message)
                                        WriteMon("Error", "Exception deserializing EventGroup from the database: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                                        devG = Nothing
                                        If theGroup Is Nothing = False AndAlso theGroup.Trim <> "" Then
                                            Try
                                                DeleteEventGroup(theGroup)
                                            Catch ex2 As Exception

                                            End Try
                                        End If
                                        Exit For
                                    End Try
                            End Select

                        Next

                        ' Only groups whose deserialized Group name is not empty are returned, so
                        ' a blank-named group in a valid blob is silently dropped.
                        If Not devG Is Nothing Then
                            If StringIsNullOrEmpty(devG.Group) = False Then IDs.Add(devG)
                        End If

' The label is the last statement in the loop body, so each GoTo to it works like moving on to the
' next row.
skipper:
                    Loop
                    RS.Close()
                    Return IDs.ToArray

                Else
                    RS.Close()
                    ' An empty table gives Nothing, the same value as an exception, not a
                    ' zero-length array.
                    Return Nothing
                End If

            Catch ex As Exception
                fDEBUG_DATABASE("Exception in GetEventGroups: " & ex.Message)
                Return Nothing
            Finally
                Cmd.Dispose()
                dbCon.Close()
                dbCon.Dispose()
            End Try

        End Function

        ''' <summary>
        ''' The lookup compares only GroupUCASE with the trimmed, upper-cased name, so " lights" and
        ''' "LIGHTS" count as the same group. An empty name gives Error_Occurred, so
        ''' EventGroupAddUpdate will not write it.
        ''' </summary>
        Private Function EventGroupExistsInDB(ByVal GroupName As String) As enumExistsDB

            If StringIsNullOrEmpty(GroupName) Then Return enumExistsDB.Error_Occurred
            fDEBUG_DATABASE("EventGroupExistsInDB(Group=" & GroupName & ")")

            Dim dbCon As SQLiteConnection = Nothing
            Dim Cmd As SQLiteCommand = Nothing
            Dim RS As SQLiteDataReader = Nothing

            dbCon = GetConnectionADODB(DBOpenMode.Read, "")

            If dbCon Is Nothing Then Return enumExistsDB.Error_Occurred

            Try

                Cmd = dbCon.CreateCommand
                Cmd.CommandText = "select * from EventGroups WHERE GroupUCASE = @Name"
                Cmd.Parameters.AddWithValue("@Name", GroupName.Trim.ToUpper)

                RS = Cmd.ExecuteReader
                ' Only the presence of a first row is tested. Duplicate rows with the same
                ' upper-case name still give Yes.
                If RS.HasRows Then
                    RS.Close()
                    Return enumExistsDB.Yes
                Else
                    RS.Close()
                    Return enumExistsDB.No
                End If

            Catch ex As Exception
                fDEBUG_DATABASE("Exception in EventGroupExistsInDB (Group=" & GroupName & "): " & ex.Message)
                Return enumExistsDB.Error_Occurred
            Finally
                Cmd.Dispose()
                dbCon.Close()
                dbCon.Dispose()
            End Try

        End Function

        ''' <summary>
        ''' The order here is the reverse of DeleteTimer and DeleteCounter. The trimmed name is
        ''' tried as stored against Group first, and the upper-case column is tried only if that
        ''' removed nothing. GetEventGroups calls this with the raw name it read from the Group
        ''' column. The result is False when neither statement removed a row or when an exception
        ''' occurs.
        ''' </summary>
        Private Function DeleteEventGroup(ByVal GroupName As String) As Boolean

            If StringIsNullOrEmpty(GroupName) Then Return False

            If (gDebug And 256) = 256 Then
                WriteDebugLog("DeleteEventGroup(Group=" & GroupName & ")", 256, False, False, False, False, False)
            End If

            Dim dbCon As SQLiteConnection = Nothing
            Dim Cmd As SQLiteCommand = Nothing
            Dim Count As Integer

            dbCon = GetConnectionADODB(DBOpenMode.ReadWrite, "")

            If dbCon Is Nothing Then Return False

            Try

                Cmd = dbCon.CreateCommand
                Cmd.CommandText = "DELETE from EventGroups where [Group] = @Name"
                Cmd.Parameters.AddWithValue("@Name", GroupName.Trim)
                Count = Cmd.ExecuteNonQuery
                ' This second attempt catches a name passed in a different case from the stored
                ' one, such as "LIGHTS" for a row stored as "Lights".
                If Count < 1 Then
                    Cmd.Parameters.Clear()
                    Cmd.CommandText = "DELETE from EventGroups where [GroupUCASE] = @Name"
                    Cmd.Parameters.AddWithValue("@Name", GroupName.Trim.ToUpper)
                    Count = Cmd.ExecuteNonQuery
                    If Count < 1 Then
                        Return False
                    End If
                End If
                Return True
            Catch ex As Exception
                fDEBUG_DATABASE("Exception in DeleteEventGroup (Group=" & GroupName & "): " & ex.Message)
                Return False
            Finally
                Cmd.Dispose()
                dbCon.Close()
                dbCon.Dispose()
            End Try

        End Function

    End Class
End Namespace
