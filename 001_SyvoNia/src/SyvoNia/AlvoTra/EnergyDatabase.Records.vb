' Stores and reads energy records in a SQLite database under a shared DBLock, opening and closing
' one connection per call. AddUpdateEnergy is the entry point for device rows in the Energy table.
' It asks EnergyExistsInDB whether the dvRef is present, then routes to AddEnergyRecord or
' UpdateEnergyRecord. AddDataRecords appends readings to EnergyData in one transaction, first
' filling in a missing duration and a default rate. The query methods build SELECT text from
' optional bounds, where the default dates and a dvRef of "-1" mean no filter, and pass it to
' GetEnergyDataUtil.
Imports Scheduler
Imports Scheduler.Classes
Imports HomeSeerAPI
Imports System.Text
Imports System.Data.SQLite

Namespace SyvoNia.AlvoTra
    Partial Friend Class EnergyDatabase

#Region "Public Interface"

        ''' <summary>
        ''' Returns True without touching the database when the configured energy size is 0, so
        ''' callers see a disabled database as success. A False result means a Nothing argument, a
        ''' failed existence check, or a failed add or update.
        ''' </summary>
        Public Function AddUpdateEnergy(ByRef E As EnergyMod.Energy) As Boolean

            If (E Is Nothing) Then Return False

            If gEnergySizeMB = 0 Then
                fDEBUG_DATABASE("AddUpdateEnergy called for dvRef=" & E.dvRef & ", but the energy database size is set to 0 by the user - nothing to do.")
                Return True
            End If

            fDEBUG_DATABASE("AddUpdateEnergy called with dvRef=" & E.dvRef)

            ' Any exception from the existence check becomes Error_Occurred, so the final Else
            ' handles it the same way as an error reported by EnergyExistsInDB itself.
            Dim ExistsStatus As enumExistsDB
            Try
                ExistsStatus = EnergyExistsInDB(E.dvRef)
            Catch ex As Exception
                ExistsStatus = enumExistsDB.Error_Occurred
            End Try

            ' Yes and No choose update or add; any other status falls through to the Else and
            ' returns False without writing anything.
            If ExistsStatus = enumExistsDB.No Then
                fDEBUG_DATABASE("EnergyAddUpdate(Ref=" & E.dvRef & ") CALLING ADD")
                Return AddEnergyRecord(E)
            ElseIf ExistsStatus = enumExistsDB.Yes Then
                fDEBUG_DATABASE("EnergyAddUpdate(Ref=" & E.dvRef & ") CALLING UPDATE")
                Return UpdateEnergyRecord(E)
            Else
                fDEBUG_DATABASE("EnergyAddUpdate(Ref=" & E.dvRef & ") ERROR GETTING STATUS OF ENERGY RECORD IN THE DATABASE")
                Return False

            End If

        End Function
        ''' <summary>
        ''' Reports whether a row with this dvRef exists in Energy, using a read-mode connection.
        ''' Error_Occurred covers both a connection that could not be opened and any exception while
        ''' querying.
        ''' </summary>
        Public Function EnergyExistsInDB(ByVal ref As Integer) As enumExistsDB

            Dim conn As SQLiteConnection = Nothing
            Dim cmd As SQLiteCommand = Nothing
            Dim reader As SQLiteDataReader = Nothing

            fDEBUG_DATABASE("EnergyExistsInDB(Ref=" & ref & ")")

            ' DBLock serialises this check with the writers below. Returning inside the SyncLock
            ' still runs the Finally first, so the command and connection are released before the
            ' lock is.
            SyncLock DBLock
                conn = GetConnectionADODB(DBOpenMode.Read)
                If conn Is Nothing Then Return enumExistsDB.Error_Occurred

                Try
                    cmd = conn.CreateCommand
                    ' LIMIT 1 stops at the first match because only presence matters; HasRows is
                    ' then enough to decide between Yes and No.
                    cmd.CommandText = "SELECT * from Energy WHERE dvRef = " & ref.ToString(P) & " LIMIT 1"
                    reader = cmd.ExecuteReader()

                    If reader.HasRows Then
                        reader.Close()
                        Return enumExistsDB.Yes
                    Else
                        reader.Close()
                        Return enumExistsDB.No
                    End If


                Catch ex As Exception
                    fDEBUG_DATABASE("Exception in EnergyExistsInDB (Ref=" & ref & "): " & ex.Message)
                    Return enumExistsDB.Error_Occurred
                Finally

                    cmd.Dispose()
                    conn.Close()
                    conn.Dispose()
                End Try
            End SyncLock

        End Function
        ''' <summary>
        ''' Inserts the device's row into Energy and, when the device has a parent, a row for the
        ''' parent as well. No transaction is used, so if the second insert fails, the first stays
        ''' written while the method still returns False.
        ''' </summary>
        Private Function AddEnergyRecord(ByRef E As EnergyMod.Energy) As Boolean

            If (E Is Nothing) Then Return False

            If gEnergySizeMB = 0 Then
                fDEBUG_DATABASE("AddEnergyRecord for device " & DeviceName(E.dvRef) & ", but the energy database is disabled by the user.")
                Return True
            End If

            fDEBUG_DATABASE("AddEnergyRecord for device " & DeviceName(E.dvRef))

            Dim conn As SQLiteConnection = Nothing
            Dim cmd As SQLiteCommand = Nothing

            ' The parent is looked up before DBLock is taken. parentRef defaults to the text "0",
            ' which is written as ParentRef when there is no parent.
            Dim dev As DeviceClass = GetDeviceByRef(E.dvRef)
            Dim devParent As DeviceClass = dev.HSGetParent
            Dim parentRef As String = "0"
            If devParent IsNot Nothing Then
                parentRef = devParent.Ref(Nothing).ToString
            End If


            SyncLock DBLock
                conn = GetConnectionADODB(DBOpenMode.ReadWrite)
                If conn Is Nothing Then Return False

                Dim trans As SQLiteTransaction = Nothing

                Dim sSQL As String = ""
                Try

                    cmd = conn.CreateCommand

                    Dim sSQLa As String = ""
                    sSQLa = "INSERT INTO [" & "Energy" & "] ("
                    sSQLa &= "[" & "dvRef" & "],"
                    sSQLa &= "[" & "Name" & "],"
                    sSQLa &= "[" & "Location" & "],"
                    sSQLa &= "[" & "Location2" & "],"
                    sSQLa &= "[" & "DateAdded" & "],"
                    sSQLa &= "[" & "EnergyType" & "],"
                    sSQLa &= "[" & "ParentRef" & "]"
                    sSQLa &= ") VALUES ("

                    Dim sb As New Text.StringBuilder
                    sb.Append(sSQLa)
                    sb.Append(E.dvRef.ToString(P) & ",")
                    sb.Append(DBTextQ(E.Name) & ",")
                    sb.Append(DBTextQ(E.Location) & ",")
                    sb.Append(DBTextQ(E.Location2) & ",")
                    sb.Append(DBDateQ(E.DateAdded) & ",")
                    sb.Append(CInt(E.EnergyType).ToString(P) & ",")
                    sb.Append(parentRef)
                    ' new parentref field

                    sb.Append(");")

                    sSQL = sb.ToString
                    cmd.CommandText = sSQL
                    cmd.ExecuteNonQuery()

                    ' parentRef is a string compared to 0, so the parent row is added only when
                    ' the parent's ref is positive. For a device with no parent it stays "0" and
                    ' this block is skipped.
                    If parentRef > 0 Then
                        ' OR IGNORE makes SQLite drop the parent row rather than raise an error
                        ' when the row breaks a constraint, so a parent that is already stored can
                        ' be skipped without failing the child's add.
                        sSQLa = "INSERT OR IGNORE INTO [" & "Energy" & "] ("
                        sSQLa &= "[" & "dvRef" & "],"
                        sSQLa &= "[" & "Name" & "],"
                        sSQLa &= "[" & "Location" & "],"
                        sSQLa &= "[" & "Location2" & "],"
                        sSQLa &= "[" & "DateAdded" & "],"
                        sSQLa &= "[" & "EnergyType" & "],"
                        sSQLa &= "[" & "ParentRef" & "]"
                        sSQLa &= ") VALUES ("
                        Dim sSQLEnd = ") ;"
                        sb = New Text.StringBuilder
                        sb.Append(sSQLa)
                        sb.Append(devParent.Ref(Nothing).ToString & ",")
                        sb.Append(DBTextQ(devParent.Name(Nothing)) & ",")
                        sb.Append(DBTextQ(devParent.Location(Nothing)) & ",")
                        sb.Append(DBTextQ(devParent.Location2(Nothing)) & ",")
                        ' The parent gets the current time as DateAdded, the fixed EnergyType
                        ' value 98 and ParentRef 0, none of them taken from the child.
                        sb.Append(DBDateQ(Now) & ",")
                        sb.Append(CInt(98).ToString(P) & ",")
                        sb.Append("0")
                        sb.Append(sSQLEnd)
                        cmd = conn.CreateCommand
                        sSQL = sb.ToString
                        cmd.CommandText = sSQL
                        cmd.ExecuteNonQuery()
                    End If

                    Return True

                Catch ex As SQLiteException
                    ' Both catch blocks log the statement built last, so a failure on the parent
                    ' row shows the parent INSERT rather than the child's.
                    WriteMon("Error", "SQL Exception adding energy record to the ENERGY database(" & Erl().ToString & "): " & ex.Message & ", Code=" & ex.ErrorCode.ToString & " SQL=" & sSQL)
                    Return False
                Catch ex As Exception
                    WriteMon("Error", "Exception adding energy record to the ENERGY database(" & Erl().ToString & "): " & ex.Message & " SQL=" & sSQL)
                    Return False
                Finally

                    If Not trans Is Nothing Then
                        trans.Dispose()
                    End If
                    If Not cmd Is Nothing Then
                        cmd.Dispose()
                        cmd = Nothing
                    End If

                    If Not conn Is Nothing Then
                        conn.Close()
                        conn.Dispose()
                    End If
                End Try
            End SyncLock


        End Function
        ''' <summary>
        ''' Appends each reading in colEntries to EnergyData. A Nothing list returns False; an empty
        ''' list, a paused system or a disabled database returns True with nothing written.
        ''' </summary>
        Friend Function AddDataRecords(ByRef colEntries As List(Of EnergyAPIModule.EnergyData)) As Boolean

            Dim rate As Double = GetConfigSetting("", "Settings", "gEnergyRatekwh", ToDouble(".13"))

            If colEntries Is Nothing Then Return False
            If colEntries.Count = 0 Then Return True

            If gPauseSystem Then Return True

            If gEnergySizeMB = 0 Then
                fDEBUG_DATABASE("AddDataRecords to the Energy Database, but the energy database is disabled by the user, nothing to do.")
                Return True
            End If

            fDEBUG_DATABASE("AddDataRecords for the Energy Database, collection count = " & colEntries.Count.ToString)

            Dim conn As SQLiteConnection = Nothing
            Dim cmd As SQLiteCommand = Nothing
            SyncLock DBLock
                conn = GetConnectionADODB(DBOpenMode.ReadWrite)
                If (conn Is Nothing) Then Return False

                Dim trans As SQLiteTransaction = Nothing
                Dim sSQL As String = ""
                Try

                    cmd = conn.CreateCommand
                    ' All inserts share one transaction that is committed after the loop. An
                    ' exception on any row skips Commit, and disposing the uncommitted transaction
                    ' in Finally rolls back the rows already inserted in this call, so a batch is
                    ' written whole or not at all.
                    trans = conn.BeginTransaction
                    Dim sSQLa As String
                    sSQLa = ""

                    sSQLa = "INSERT INTO [" & "EnergyData" & "] ("
                    sSQLa &= "[" & "dvRef" & "],"
                    sSQLa &= "[" & "Direction" & "],"
                    sSQLa &= "[" & "Amount" & "],"
                    sSQLa &= "[" & "Amount_Start" & "],"
                    sSQLa &= "[" & "Amount_End" & "],"
                    sSQLa &= "[" & "Duration" & "],"
                    sSQLa &= "[" & "Rate" & "],"
                    sSQLa &= "[" & "UserCode" & "]"
                    sSQLa &= ") VALUES ("

                    For Each E As EnergyAPIModule.EnergyData In colEntries

                        ' Nothing entries are skipped rather than failing the batch.
                        If E Is Nothing Then Continue For
                        ' A zero Duration is filled from Amount_End minus Amount_Start in seconds;
                        ' for example, a start of 10:00:00 and an end of 10:15:30 gives 930. Dates
                        ' at MinValue or MaxValue count as unset and leave Duration at 0. A
                        ' conversion failure is swallowed with the same result.
                        If E.Duration = 0 Then
                            Try
                                If CDate(E.Amount_Start) <> Date.MinValue AndAlso
                                    CDate(E.Amount_Start) <> Date.MaxValue AndAlso
                                    CDate(E.Amount_End) <> Date.MinValue AndAlso
                                    CDate(E.Amount_End) <> Date.MaxValue Then
                                    Dim temp As TimeSpan = CDate(E.Amount_End).Subtract(CDate(E.Amount_Start))
                                    E.Duration = CLng(temp.TotalSeconds)
                                End If
                            Catch ex As Exception
                            End Try
                        End If
                        Dim sb As New Text.StringBuilder
                        sb.Append(sSQLa)
                        sb.Append(E.dvRef.ToString(P) & ",")
                        sb.Append(CInt(E.Direction).ToString(P) & ",")
                        sb.Append(E.Amount.ToString(P) & ",")
                        sb.Append(DBDateQ(E.Amount_Start) & ",")
                        sb.Append(DBDateQ(E.Amount_End) & ",")
                        sb.Append(E.Duration.ToString(P) & ",")
                        ' A rate of exactly 1.0 or 0.0 is taken as not supplied and replaced by
                        ' the configured base rate; for example, 0.0 becomes 0.13 when the setting
                        ' is absent.
                        If E.Rate = 1.0 Or E.Rate = 0.0 Then ' replace with base rate
                            E.Rate = rate
                        End If
                        Dim tmp = E.Rate.ToString(P)
                        ' Any comma in the formatted rate becomes a dot, so a culture with a
                        ' decimal comma still yields one numeric literal such as 0.13. Left as
                        ' 0,13, it would split into two values in the VALUES list.
                        tmp = tmp.Replace(",", ".")
                        sb.Append(tmp & ",")
                        sb.Append(E.UserCode.ToString(P))

                        sb.Append(");")

                        ' sSQL keeps the statement being tried, so the error log below shows the
                        ' row that failed.
                        sSQL = sb.ToString
                        cmd.CommandText = sSQL
                        cmd.ExecuteNonQuery()

                    Next

                    trans.Commit()

                    Return True

                Catch ex As SQLiteException
                    WriteMon("Error", "SQL Exception adding record(s) to the ENERGY database(" & Erl().ToString & "): " & ex.Message & ", Code=" & ex.ErrorCode.ToString & " SQL=" & sSQL)
                    Return False
                Catch ex As Exception
                    WriteMon("Error", "Exception adding record(s) to the ENERGY database(" & Erl().ToString & "): " & ex.Message & " SQL=" & sSQL)
                    Return False
                Finally
                    If Not trans Is Nothing Then trans.Dispose()
                    If Not cmd Is Nothing Then cmd.Dispose()
                    If Not conn Is Nothing Then conn.Close()
                    If Not conn Is Nothing Then conn.Dispose()
                End Try
            End SyncLock

        End Function
        ''' <summary>
        ''' Rewrites every column of the Energy row matching dvRef except ParentRef, inside a
        ''' transaction. Unlike the add path, it does not check gEnergySizeMB, relying on
        ''' AddUpdateEnergy to have done so. If no row matches, the UPDATE changes nothing and the
        ''' method still returns True.
        ''' </summary>
        Private Function UpdateEnergyRecord(ByRef E As EnergyMod.Energy) As Boolean

            If (E Is Nothing) Then Return False

            fDEBUG_DATABASE("UpdateEnergyRecord(Ref=" & E.dvRef & ")")

            Dim conn As SQLiteConnection = Nothing
            Dim cmd As SQLiteCommand = Nothing
            Dim reader As SQLiteDataReader = Nothing
            SyncLock DBLock
                conn = GetConnectionADODB(DBOpenMode.ReadWrite)
                If conn Is Nothing Then Return False

                Dim trans As SQLiteTransaction = Nothing

                Try

                    cmd = conn.CreateCommand
                    trans = conn.BeginTransaction


                    Dim SQL As New Text.StringBuilder
                    SQL.Append("UPDATE [" & "Energy" & "] SET ")
                    SQL.Append("[" & "dvRef" & "]=")
                    SQL.Append(E.dvRef.ToString(P) & ",")
                    SQL.Append("[" & "Name" & "]=")
                    SQL.Append(DBTextQ(E.Name) & ",")
                    SQL.Append("[" & "Location" & "]=")
                    SQL.Append(DBTextQ(E.Location) & ",")
                    SQL.Append("[" & "Location2" & "]=")
                    SQL.Append(DBTextQ(E.Location2) & ",")
                    SQL.Append("[" & "DateAdded" & "]=")
                    SQL.Append(DBDateQ(E.DateAdded) & ",")
                    SQL.Append("[" & "EnergyType" & "]=")
                    SQL.Append(CInt(E.EnergyType).ToString(P))
                    ' dvRef is set to the same value it is matched on in the WHERE clause, so the
                    ' key itself never changes.
                    SQL.Append(" WHERE [" & "dvRef" & "]=" & E.dvRef.ToString(P))
                    SQL.Append(";")

                    cmd.CommandText = SQL.ToString
                    cmd.ExecuteNonQuery()

                    trans.Commit()

                    Return True

                Catch ex As SQLiteException
                    WriteMon("Error", "SQL Exception updating energy record in the ENERGY database: " & ex.Message & ", Code=" & ex.ErrorCode.ToString & ", Link=" & ex.HelpLink)
                    Return False
                Catch ex As Exception
                    WriteMon("Error", "Exception updating energy record in the ENERGY database: " & ex.Message)
                    Return False
                Finally

                    If Not trans Is Nothing Then trans.Dispose()
                    If Not cmd Is Nothing Then cmd.Dispose()

                    If Not conn Is Nothing Then
                        conn.Close()
                        conn.Dispose()
                    End If
                End Try
            End SyncLock

        End Function
        ''' <summary>
        ''' Returns the EnergyData row with the highest id. It returns Nothing when the table is
        ''' empty, when GetEnergyDataUtil returns Nothing, or when the query throws.
        ''' </summary>
        Public Function GetEnergyLast() As EnergyAPIModule.EnergyData
            Dim sSQL As String = ""
            Try
                Dim colEnergyData As List(Of EnergyAPIModule.EnergyData)

                ' Columns are named explicitly here while the other queries use SELECT *, so
                ' GetEnergyDataUtil is handed both shapes of result.
                sSQL = "SELECT id, dvref, amount, duration, amount_start, amount_end, rate, usercode, direction FROM EnergyData ORDER BY id DESC LIMIT 1"

                colEnergyData = GetEnergyDataUtil(sSQL)

                If colEnergyData Is Nothing Then Return Nothing
                If (colEnergyData.Count = 0) Then Return Nothing

                Return colEnergyData.Item(0)
            Catch ex As Exception
                WriteMon("Error", "Exception retrieving energy data last record, Exception=" & ex.Message)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Passes dvRef "-1" so that no device filter applies. Each date bound becomes a WHERE
        ''' condition only if it differs from the default marker that GetEnergyDataMatch_byDate
        ''' checks for.
        ''' </summary>
        Public Function GetAllEnergyData() As List(Of EnergyAPIModule.EnergyData)
            Return GetEnergyDataMatch_byDate("-1", New Date(620171424000000000), New Date(946391904000000000))
        End Function
        ''' <summary>
        ''' Returns EnergyData rows filtered by optional device refs and date bounds, ordered by
        ''' Amount_Start. The defaults 1/1/1900, 1/1/2030 and "-1" act as markers for "no filter",
        ''' so those exact values cannot be used as real bounds.
        ''' </summary>
        Public Function GetEnergyDataMatch_byDate(Optional ByVal dvRef As String = "-1",
                                     Optional ByVal StartDate As Date = #1/1/1900#,
                                     Optional ByVal EndDate As Date = #1/1/2030#) As List(Of EnergyAPIModule.EnergyData)

            ' With every argument at its default there is no filter at all, and the method returns
            ' an empty list without querying instead of the whole table.
            If (StartDate = #1/1/1900# And EndDate = #1/1/2030# And dvRef = "-1") Then Return New List(Of EnergyAPIModule.EnergyData)

            Dim sSQL As String = ""
            Dim sSQLa As String = "SELECT * from [" & "EnergyData" & "]"

            'Build the where clause portion of the sql statement
            Dim sSQLWhere As String = ""
            If StartDate <> #1/1/1900# Then
                If StringIsNullOrEmpty(sSQLWhere) Then
                    sSQLWhere = " WHERE "
                Else
                    sSQLWhere &= " AND "
                End If
                ' Dates are written in the fixed invariant pattern yyyy-MM-dd HH:mm:ss and
                ' compared as text. In this zero-padded form, text order matches time order; for
                ' example, month 03 sorts before month 11 because both have two digits.
                sSQLWhere &= "[Amount_Start] >= '" & StartDate.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "'"
            End If
            If EndDate <> #1/1/2030# Then
                If StringIsNullOrEmpty(sSQLWhere) Then
                    sSQLWhere = " WHERE "
                Else
                    sSQLWhere &= " AND "
                End If
                sSQLWhere &= "[Amount_End] <= '" & EndDate.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "'"
            End If
            ' After trimming spaces and single or double quotes, each comma-separated part must
            ' parse as an integer, or the method returns Nothing rather than an empty list. For
            ' example, "12, '34'" passes while "12;34" fails. The untrimmed dvRef text is what
            ' goes into the SQL.
            If dvRef <> "-1" Then
                For Each refPart As String In dvRef.Split(","c)
                    Dim refNum As Integer
                    If Not Integer.TryParse(refPart.Trim().Trim("'"c, """"c), refNum) Then Return Nothing
                Next
                If StringIsNullOrEmpty(sSQLWhere) Then
                    sSQLWhere = " WHERE "
                Else
                    sSQLWhere &= " AND "
                End If

                ' need to see if a comma is contained, that would mean the list is already single quoted, etc. and ready to go
                If dvRef.Contains(",") Then
                    ' A list becomes an IN clause and a single ref an equality test; for example,
                    ' "5,7" gives [dvRef] IN (5,7) and "5" gives [dvRef] = 5.
                    sSQLWhere &= "[dvRef] IN (" & dvRef.ToString(P) & ")"
                Else
                    sSQLWhere &= "[dvRef] = " & dvRef.ToString(P)
                End If

            End If

            sSQL = sSQLa & sSQLWhere & " order by [Amount_Start]"
            ' Exceptions from GetEnergyDataUtil are logged with the full statement and turned into
            ' Nothing. Callers therefore have to tell Nothing (an error or a rejected dvRef) apart
            ' from an empty list (no matches).
            Try
                Return GetEnergyDataUtil(sSQL)

            Catch ex As Exception
                WriteMon("Error", "Exception retrieving energy data entries using statement: //" & sSQL & "//, Exception=" & ex.Message)
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Uses the same sentinels, validation and date filtering as GetEnergyDataMatch_byDate. The
        ''' device condition is always an IN clause, which also accepts a single ref, and rows come
        ''' back grouped by device and direction.
        ''' </summary>
        Public Function GetEnergyDataMatch_byDevice_Date(Optional ByVal dvRef As String = "-1",
                                     Optional ByVal StartDate As Date = #1/1/1900#,
                                     Optional ByVal EndDate As Date = #1/1/2030#) As List(Of EnergyAPIModule.EnergyData)

            If (StartDate = #1/1/1900# And EndDate = #1/1/2030# And dvRef = "-1") Then Return New List(Of EnergyAPIModule.EnergyData)

            Dim sSQL As String = ""
            Dim sSQLa As String = "SELECT * from [" & "EnergyData" & "]"

            'Build the where clause portion of the sql statement
            Dim sSQLWhere As String = ""
            If StartDate <> #1/1/1900# Then
                If StringIsNullOrEmpty(sSQLWhere) Then
                    sSQLWhere = " WHERE "
                Else
                    sSQLWhere &= " AND "
                End If
                sSQLWhere &= "[Amount_Start] >= '" & StartDate.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "'"
            End If
            If EndDate <> #1/1/2030# Then
                If StringIsNullOrEmpty(sSQLWhere) Then
                    sSQLWhere = " WHERE "
                Else
                    sSQLWhere &= " AND "
                End If
                sSQLWhere &= "[Amount_End] <= '" & EndDate.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "'"
            End If
            If dvRef <> "-1" Then
                For Each refPart As String In dvRef.Split(","c)
                    Dim refNum As Integer
                    If Not Integer.TryParse(refPart.Trim().Trim("'"c, """"c), refNum) Then Return Nothing
                Next
                If StringIsNullOrEmpty(sSQLWhere) Then
                    sSQLWhere = " WHERE "
                Else
                    sSQLWhere &= " AND "
                End If
                sSQLWhere &= "[dvRef] IN (" & dvRef.ToString(P) & ")"
            End If

            ' Ordering by dvRef, then Direction, then Amount_Start keeps each device's readings
            ' for one direction together in time order. For example, device 5's rows with the
            ' lower Direction value all come before those with the higher one.
            sSQL = sSQLa & sSQLWhere & " order by [dvRef], [Direction], [Amount_Start] ASC"
            Try
                ' Returns Nothing instead of throwing when the query fails, after logging the
                ' statement that was run.
                Return GetEnergyDataUtil(sSQL)

            Catch ex As Exception
                WriteMon("Error", "Exception retrieving energy data entries using statement: //" & sSQL & "//, Exception=" & ex.Message)
                Return Nothing
            End Try
        End Function
#End Region

    End Class
End Namespace
