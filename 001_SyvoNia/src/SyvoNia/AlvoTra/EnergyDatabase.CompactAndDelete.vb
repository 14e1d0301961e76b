Option Strict On
Option Explicit On

Imports System.Data.SQLite
Imports System.Globalization
Imports HomeSeerAPI

Namespace SyvoNia.AlvoTra
Partial Class EnergyDatabase

    ' Utility used in compacting the database: it scans through existing records
    '   and adds (compacts by borrowing) the provided records to fill in the timeframe
    '   so, no cpu-intensive deletes or tracking of timestamps or keys.
    '  Passed:
    '   a) ordered Energy Data that needs compaction...
    '       must be only a single dvRef, order by start time ascending...
    '   b) interval to "spread" data over, i.e. a new (compact) record gets created every Day, 7 Days, etc.
    Private Function Compact_Energy_Data_Util(ByRef col As List(Of EnergyAPIModule.EnergyData), Interval As TimeSpan) As Boolean
        Dim NewRec As EnergyAPIModule.EnergyData = Nothing
        Dim ED As EnergyAPIModule.EnergyData = Nothing
        Dim ToDelete As List(Of EnergyAPIModule.EnergyData) = Nothing
        Dim reason As String
        Dim bamtIn As Boolean

        Try
            If col Is Nothing Then Return False
            If col.Count < 1 Then Return False

            For Each ED In col
                ' Null entries are skipped without ending the current set.
                If ED Is Nothing Then Continue For

                ' if device, direction or rate different, then new set

                If NewRec Is Nothing Then
                    ' new compacted set
                    Compact_Energy_Data_Util_NewRecSet(NewRec, ED, Interval, ToDelete)
                    ' NewRecSet leaves NewRec as Nothing when the first record lacks dates or has
                    ' dvRef < 1, so the next record gets its own chance to seed the set.
                    Continue For
                End If
                ' Records are grouped on dvRef, Direction and Rate together. A change in any one
                ' of them writes out the current compacted record and seeds a new one from this
                ' record.
                If ED.dvRef <> NewRec.dvRef OrElse ED.Direction <> NewRec.Direction OrElse ED.Rate <> NewRec.Rate Then
                    ' start a new 
                    Compact_Energy_Data_Util_StartNew(NewRec, ED, Interval, ToDelete)
                    Continue For
                End If

                ' same device, direction & rate 
                ' if event starts after the start date of the current compacted record
                '   then pull it in to the compacted record and don't create a new one
                bamtIn = False
                ' A record is refused when it starts before NewRec.Amount_Start, or when it
                ' starts after NewRec.Amount_End. NewRec.Amount_End is never
                ' moved by adding records.
                If ED.Amount_Start.Subtract(NewRec.Amount_Start).Ticks >= 0 Then
                    ' ED start is after compact start
                    If NewRec.Amount_End.Subtract(ED.Amount_Start).Ticks >= 0 Then
                        ' ED start is before NewRec end: add the ED into the NewRec
                        bamtIn = True
                    Else
                        ' ED start is after NewRec end
                        If ED.Amount_End.Subtract(NewRec.Amount_End).Ticks >= 0 Then
                            ' ED lies outside the Compacted record: it starts a new one
                            bamtIn = False
                        End If
                    End If
                End If

                If bamtIn Then
                    reason = ""
                    ' A failed add aborts the whole run. Compacted records already written by
                    ' StartNew, and the detail rows already deleted, stay as they are.
                    If Not Compact_Energy_Data_Util_AddRec(NewRec, ED, ToDelete, reason) Then
                        ' sanity checks should all be good and we're comparing before we add in
                        '   if we get an error it's not just one or two records: probably problems with all the db
                        WriteMon("Warning",
                             "Stopping Energy database compaction due to error adding to the compact record: " & reason,
                             "", 0, "HomeSeer", 0, True, 0, 0)
                        Return False
                    End If
                Else
                    ' start date is before the compact record start. There's a gap in data OR compaction interval changed OR
                    '   EnergyData event change: all are OK to start compaction record anew...
                    Compact_Energy_Data_Util_StartNew(NewRec, ED, Interval, ToDelete)
                    Continue For
                End If
            Next

            Return True
        Catch ex As Exception
            WriteMon("Error", "Exception in main energy database compaction utility for Interval = " &
                     Interval.ToString & ":=" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Return False
        End Try

    End Function

    '  Utility used in compacting the database: it adds the provided compact Energy Data record
    '   into another compaction record...update meter start/end times, volumes, etc.
    '  Passed:
    '   a) Make sure the passed 2 records already compare ok...dont screw around here...
    '   b) the Energy Data that needs compaction
    '   c) return which records to delete
    '
    Private Function Compact_Energy_Data_Util_AddRec(ByRef NewRec As EnergyAPIModule.EnergyData,
                                                     ByRef ED As EnergyAPIModule.EnergyData,
                                                     ByRef ToDelete As List(Of EnergyAPIModule.EnergyData),
                                                     ByRef Reason As String) As Boolean
        Dim t As TimeSpan

        Reason = ""
        Try
            If NewRec Is Nothing Then
                Reason = "NewRec is Nothing"
                Return False
            End If
            If NewRec.Amount_Start = Date.MinValue Then
                Reason = "NewRec.Amount_Start is Date.MinValue"
                Return False
            End If
            If NewRec.Amount_End = Date.MinValue Then
                Reason = "NewRec.Amount_End is Date.MinValue"
                Return False
            End If
            If NewRec.dvRef < 1 Then
                Reason = "NewRec.dvRef < 1"
                Return False
            End If

            If ToDelete Is Nothing Then ToDelete = New List(Of EnergyAPIModule.EnergyData)

            ' sanity chacks
            If NewRec.Direction <> ED.Direction Then
                Reason = "NewRec.Direction <> ED.Direction"
                Return False
            End If

            ' Together with the direction and dvRef checks, this guarantees NewRec and ED have
            ' equal rates before anything is merged.
            If NewRec.Rate <> ED.Rate Then
                Reason = "NewRec.Rate <> ED.Rate"
                Return False
            End If

            If NewRec.dvRef <> ED.dvRef Then
                Reason = "NewRec.dvRef <> ED.dvRef"
                Return False
            End If

            ' record can be added
            ' Compact Record 
            '   add meter count, amount and duration of additional energy data record
            ' add amount: should start and end with continuity but this is often a flaw...
            NewRec.Amount += ED.Amount

            ' add in rate
            If NewRec.Rate = 0 Then
                NewRec.Rate = ED.Rate
            Else
                If ED.Rate <> 0 Then
                    ' Because the rates are equal here, the average leaves the rate unchanged:
                    ' 0.12 and 0.12 give 0.12.
                    NewRec.Rate = CSng((NewRec.Rate + ED.Rate) / 2)
                End If
            End If

            ' Duration is counted in whole seconds. A one-hour record gives 3600. Convert.ToInt64
            ' rounds half to even, so 90.5 s becomes 90.
            If ED.Duration = 0 Then
                ' optional record doesn't have the duration...add it now
                Try
                    ' The Min/Max guards keep the subtraction away from unset dates. Any exception
                    ' is swallowed and leaves Duration at 0.
                    If ED.Amount_Start <> Date.MinValue AndAlso ED.Amount_Start <> Date.MaxValue AndAlso
                    ED.Amount_End <> Date.MinValue AndAlso ED.Amount_End <> Date.MaxValue Then
                        t = ED.Amount_End.Subtract(ED.Amount_Start)
                        ED.Duration = Convert.ToInt64(t.TotalSeconds)
                    End If
                Catch ex As Exception
                End Try
            End If


            ' Durations add up across the set, so NewRec.Duration is the sum of its members'
            ' seconds, not the span of the interval.
            NewRec.Duration += ED.Duration

            ' The first non-zero user code in the set wins; later codes are ignored.
            If NewRec.UserCode = 0 AndAlso ED.UserCode <> 0 Then NewRec.UserCode = ED.UserCode
            ' Rows are removed by StartNew with a date range, not per record; this list only
            ' supplies the expected count for its log message.
            ToDelete.Add(ED)

            Reason = ""
            Return True

        Catch ex As Exception
            WriteMon("Error", "Exception adding energy detail to a new compact record: " & ex.Message,
                     "", 0, "HomeSeer", 0, True, 0, 0)
            Reason = ex.Message
            Return False
        End Try
    End Function

    'Record passed will be the last one added: advance the first value (ED) to the new record
    Private Sub Compact_Energy_Data_Util_StartNew(ByRef NewRec As EnergyAPIModule.EnergyData,
                                                  ByRef ED As EnergyAPIModule.EnergyData, ByRef _
                                                      Interval As TimeSpan,
                                                  ByRef ToDelete As List(Of EnergyAPIModule.EnergyData))
        Dim cnt As Integer = 0
        Try
            If ED Is Nothing Then Exit Sub
            If ED.Amount_Start = Date.MinValue Then Exit Sub
            If ED.Amount_End = Date.MinValue Then Exit Sub
            If ED.dvRef < 1 Then Exit Sub

            ' Save off the current NewRec to the database...
            '  we already have a compaction interval routine which can be used to compact...
            Dim Energylist As New List(Of EnergyAPIModule.EnergyData)

            ' Make sure we haven't already added this record from the percolate down...
            If ToDelete IsNot Nothing AndAlso ToDelete.Count > 0 Then
                ' was == 0...shouldn't occur (table key constraint would prevent add)
                cnt = DeleteEnergyDetail_CompactUtil(NewRec.Amount_Start, NewRec.Amount_End, NewRec.dvRef, NewRec.Direction)
            End If
            Dim msg As String = ""
            ' Only a count of exactly zero logs these warnings. The -1 returned by a failed delete
            ' does not reach this branch.
            If cnt = 0 Then
                msg =
                    "Failed to remove energy database detail records prior to adding a compacted record result. Expected to remove "
                msg &= "approximately " & ToDelete.Count.ToString & " records for device Ref=" &
                       NewRec.dvRef.ToString
                WriteMon("Error", msg, "", 0, "HomeSeer", 0, True, 0, 0)
                msg = "Compacted record to be added has Amount=" & NewRec.Amount.ToString & "W, Starting " &
                      NewRec.Amount_Start.ToString
                msg &= ", Ending " & NewRec.Amount_End.ToString & ", " & NewRec.Direction.ToString & " at rate " &
                       NewRec.Rate.ToString
                msg &= ", for a " & NewRec.Device.ToString & " device with a user code (optional) of " &
                       NewRec.UserCode.ToString
                WriteMon("Warning", msg, "", 0, "HomeSeer", 0, True, 0, 0)
                WriteMon("Warning", "The above record may have duplicate entries in the database for the detail!",
                         "", 0, "HomeSeer", 0, True, 0, 0)
            End If

            ' The range delete above must run before this add: the compacted record's start and
            ' end lie inside that range, so adding it first would let the delete remove it again.
            Energylist.Add(NewRec)
            ' Note: database used to be locked by calling object (do not use Begin Thread to handle this situation since the database
            '   needs to be locked/unlocked here
            If Not AddDataRecords(Energylist) Then
                msg = "Failed to ADD energy database compacted detail record. "
                msg &= "Record for device Ref=" & NewRec.dvRef.ToString
                WriteMon("Error", msg, "", 0, "HomeSeer", 0, True, 0, 0)
                msg = "Compacted record (failure) has Amount=" & NewRec.Amount.ToString & "W, Starting " &
                      NewRec.Amount_Start.ToString
                msg &= ", Ending " & NewRec.Amount_End.ToString & ", " & NewRec.Direction.ToString & " at rate " &
                       NewRec.Rate.ToString
                msg &= ", for a " & NewRec.Device.ToString & " device with a user code (optional) of " &
                       NewRec.UserCode.ToString
                WriteMon("Error", msg, "", 0, "HomeSeer", 0, True, 0, 0)
            End If

            ' create the new...
            Compact_Energy_Data_Util_NewRecSet(NewRec, ED, _
                                               Interval, ToDelete)

        Catch ex As Exception
            WriteMon("Error", "Exception in Energy database compact utility (StartNew): " & ex.Message,
                     "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub

    ' initializes an empty record to fill in compaction records with
    Private Sub Compact_Energy_Data_Util_NewRecSet(ByRef NewRec As EnergyAPIModule.EnergyData,
                                                   ByRef ED As EnergyAPIModule.EnergyData,
                                                   ByRef Interval As TimeSpan,
                                                   ByRef ToDelete As List(Of EnergyAPIModule.EnergyData))
        Dim d As Date
        Dim t As TimeSpan

        Try
            If ED Is Nothing Then Exit Sub
            If ED.Amount_Start = Date.MinValue Then Exit Sub
            If ED.Amount_End = Date.MinValue Then Exit Sub
            If ED.dvRef < 1 Then Exit Sub

            ' The direction is fixed at construction; the other fields are copied from the seed
            ' record below.
            NewRec = New EnergyAPIModule.EnergyData(ED.Direction)
            NewRec.Amount = ED.Amount
            If ED.Duration = 0 Then
                ' optional record doesn't have the duration...add it now
                Try
                    t = ED.Amount_End.Subtract(ED.Amount_Start)
                    ED.Duration = Convert.ToInt64(t.TotalSeconds)
                Catch ex As Exception
                End Try
            End If
            NewRec.Duration = ED.Duration
            NewRec.Amount_Start = ED.Amount_Start

            ' Any interval whose day part is 30 is handled as a calendar month. The end becomes
            ' one millisecond before the first day of the next month, so a start on the 15th of a
            ' 31-day month ends on the 31st at 23:59:59.999.
            If Interval.Days = 30 Then
                ' special handling in case of a month...set o the last day of the month for the compaction interval
                d = NewRec.Amount_Start.AddMonths(1)
                NewRec.Amount_End = New Date(d.Year, d.Month, 1).Subtract(
                    New TimeSpan(0, 0, 0, 0, 1))
            Else
                ' Every other interval ends exactly one interval after the first record's start,
                ' so a 08:00 start with a 1-day interval ends at 08:00 the next day.
                NewRec.Amount_End = NewRec.Amount_Start.Add(Interval)
            End If

            NewRec.Device = ED.Device
            NewRec.dvRef = ED.dvRef
            NewRec.Rate = ED.Rate
            NewRec.UserCode = ED.UserCode

            ' ToDelete is ByRef, so the caller's list is replaced by a fresh one holding just the
            ' seed record.
            ToDelete = New List(Of EnergyAPIModule.EnergyData)
            ToDelete.Add(ED)

        Catch ex As Exception
            WriteMon("Error", "Exception in Energy database compact utility (NewRec Set): " & ex.Message,
                     "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub

    ' Delete records that have startdates before a certain date...
    '  Example use: once a month delete records more than 6 months old
    Function DeleteEnergyDetail(EarlierThan As Date) As Integer
        Dim newCnt As Integer

        ' Bit 256 of gDebug turns on the debug log for the delete calls.
        If (gDebug And 256) = 256 Then WriteDebugLog("DeleteEnergy(Date=" & EarlierThan.ToString & ")",
                                                     256, False, False, False, False, False)
        Dim cn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        SyncLock DBLock
            cn = GetConnectionADODB(DBOpenMode.ReadWrite)
            ' -1 means no connection or a database error; 0 means nothing matched.
            If cn Is Nothing Then Return -1

            Try
                cmd = cn.CreateCommand
                ' The invariant "yyyy-MM-dd HH:mm:ss" text sorts in the same order as time, so a
                ' string comparison works as a date comparison under any locale. The strict <
                ' keeps a row that starts at the cutoff second.
                cmd.CommandText = "DELETE from [EnergyData] where [Amount_Start] < '" &
                                  EarlierThan.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"

                newCnt = cmd.ExecuteNonQuery
                Return newCnt

            Catch ex As Exception
                WriteMon("Error", "Delete (Energy/Date) Error: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                Return -1
            Finally
                cmd.Dispose()
                cn.Close()
                cn.Dispose()
            End Try
        End SyncLock

    End Function

    ' Delete records that have startdates before a certain date with a specific dvRef
    '  Example use: once a month delete records more than 6 months old
    Function DeleteEnergyDetail(EarlierThan As Date, dvRef As Integer) As Integer
        Dim newCnt As Integer

        If (gDebug And 256) = 256 Then WriteDebugLog(
            "DeleteEnergy(Date=" & EarlierThan.ToString & ", dvRef=" & dvRef.ToString & ")",
            256, False, False, False, False, False)
        Dim cn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        SyncLock DBLock
            cn = GetConnectionADODB(DBOpenMode.ReadWrite)
            If cn Is Nothing Then Return -1

            Try
                cmd = cn.CreateCommand
                cmd.CommandText = "DELETE from [EnergyData] where [Amount_Start] < '" &
                                  EarlierThan.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) &
                                  "' AND [dvRef] = " & dvRef.ToString(P)

                newCnt = cmd.ExecuteNonQuery
                Return newCnt

            Catch ex As Exception
                WriteMon("Error", "Delete (Energy/Date/Ref) Error: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                Return -1
            Finally
                cmd.Dispose()
                cn.Close()
                cn.Dispose()
            End Try
        End SyncLock

    End Function

    ' this function is used for the compaction utility: we have to delete exactly the
    ' values that are to be found in the exact starting/ending and direction
    Public Function DeleteEnergyDetail_CompactUtil(StartDate As Date, EndDate As Date, dvRef As Integer, _
                                                   Direction As HomeSeerAPI.EnergyAPIModule.enumEnergyDirection) As _
        Integer
        Dim newCnt As Integer

        If (gDebug And 256) = 256 Then WriteDebugLog("DeleteEnergyDetail_Compact(Start=" & StartDate.ToString & _
                                                     ", End=" & EndDate.ToString & _
                                                     ", dvRef=" & dvRef.ToString & _
                                                     ", Direction=" & Direction.ToString & _
                                                     ")", 256, False, False, False, False, False)

        Dim cn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        SyncLock DBLock
            cn = GetConnectionADODB(DBOpenMode.ReadWrite)
            If cn Is Nothing Then Return -1

            Try
                cmd = cn.CreateCommand
                ' Both bounds are inclusive, and only rows lying wholly inside the range match.
                ' Formatting drops the milliseconds, so a month end of 23:59:59.999 is compared as
                ' 23:59:59.
                cmd.CommandText = "DELETE from [EnergyData] where [Amount_Start] >= '" & _
                                  StartDate.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "' AND " & _
                                  "[Amount_End] <= '" & _
                                  EndDate.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "' AND " & _
                                  "[Direction] = " & Convert.ToInt32(Direction).ToString(P) & " AND " & _
                                  "[dvRef] = " & dvRef.ToString(P)

                newCnt = cmd.ExecuteNonQuery
                Return newCnt

            Catch ex As Exception
                WriteMon("Error", "Delete (Energy/Date/Date/Ref/Direction) Error: " & ex.Message,
                         "", 0, "HomeSeer", 0, True, 0, 0)
                Return -1
            Finally
                cmd.Dispose()
                cn.Close()
                cn.Dispose()
            End Try
        End SyncLock

    End Function

    ' Delete the detail & master record that matches the dvref
    Function DeleteEnergy(dvRef As Integer) As Boolean
        fDEBUG_DATABASE("DeleteEnergy(dvRef=" & dvRef.ToString & ")")

        Dim cn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        SyncLock DBLock
            cn = GetConnectionADODB(DBOpenMode.ReadWrite)
            If cn Is Nothing Then Return False

            Try
                cmd = cn.CreateCommand
                ' Detail rows go first, then the master row, on the same connection with no
                ' transaction. A failure on the second delete leaves the details already removed.
                cmd.CommandText = "DELETE from [EnergyData] where [dvRef] = " & dvRef.ToString(P)

                Dim Cnt = cmd.ExecuteNonQuery
                Dim Cnt2 As Integer
                cmd.CommandText = "DELETE from [Energy] where [dvRef] = " & dvRef.ToString(P)
                Cnt2 = cmd.ExecuteNonQuery()
                fDEBUG_DATABASE("Energy database Delete removed " & Cnt2.ToString & " Master record and " & _
                                Cnt.ToString & " detail records for device with reference " & dvRef.ToString)
                ' True means both statements ran, even if neither removed a row.
                Return True

            Catch ex As Exception
                WriteMon("Error", "Delete (Energy(all)/dvRef) Error: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                Return False
            Finally
                cmd.Dispose()
                cn.Close()
                cn.Dispose()
            End Try
        End SyncLock

    End Function

    ' Get the entire contents of the Energy table, for all meters/time
    '  If it has at least 1 record, function returns the list, else Nothing
    '' Not performing a dump/load until we have a better assessment of the size of the database
    Public Function GetAllEnergy() As List(Of EnergyMod.Energy)
        Dim E As New EnergyMod.Energy
        Dim cn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        Dim dr As SQLiteDataReader = Nothing
        Dim EList As New List(Of EnergyMod.Energy)

        SyncLock DBLock
            cn = GetConnectionADODB(DBOpenMode.Read)
            If cn Is Nothing Then Return Nothing

            Try

                ' next need to store the data of the history item
                cmd = cn.CreateCommand
                cmd.CommandText = "SELECT * FROM [Energy]"

                dr = cmd.ExecuteReader()
                ' An empty table returns Nothing, not an empty list, so callers must test for
                ' Nothing.
                If dr.HasRows Then
                    Do While dr.Read() = True
                        For i = 0 To dr.FieldCount - 1
                            ' Columns are matched by lower-cased name, so column order does not
                            ' matter and unknown columns are skipped.
                            Select Case dr.GetName(i).ToLower
                                Case "dvref"
                                    ReadDB(E.dvRef, dr, i)
                                Case "name"
                                    ReadDB(E.Name, dr, i)
                                Case "location"
                                    ReadDB(E.Location, dr, i)
                                Case "location2"
                                    ReadDB(E.Location2, dr, i)
                                Case "dateadded"
                                    ReadDB(E.DateAdded, dr, i)
                                Case "energytype"
                                    Dim t As Integer
                                    ReadDB(t, dr, i)
                                    E.EnergyType = CType(t, EnergyAPIModule.enumEnergyDevice)
                                Case Else
                            End Select

                        Next
                        EList.Add(E)
                        ' A new instance for every row keeps list entries from sharing one object.
                        E = New EnergyMod.Energy

                    Loop
                    dr.Close()
                    Return EList
                Else
                    dr.Close()
                    Return Nothing
                End If

            Catch ex As Exception
                WriteMon("Error", "Failed to retrieve ALL Energy records: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                Return Nothing

            Finally
                cmd.Dispose()
                cn.Close()
                cn.Dispose()
            End Try
        End SyncLock

    End Function

    ' Get the Energy Master (meter, name) related to the device reference record
    '  If it has at least 1 record, function returns it, else Nothing
    Public Function GetEnergy_Ref(dvRef As Integer) As EnergyMod.Energy
        Dim E As New EnergyMod.Energy
        Dim cn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        Dim dr As SQLiteDataReader = Nothing

        SyncLock DBLock
            cn = GetConnectionADODB(DBOpenMode.Read)
            If cn Is Nothing Then Return Nothing

            Try

                ' next need to store the data of the history item
                cmd = cn.CreateCommand
                ' LIMIT 1 means the loop below reads at most one master row.
                cmd.CommandText = "SELECT * FROM [Energy] WHERE [dvRef] = " & dvRef.ToString(P) & " LIMIT 1"

                dr = cmd.ExecuteReader()
                If dr.HasRows Then
                    Do While dr.Read() = True
                        For i = 0 To dr.FieldCount - 1
                            Select Case dr.GetName(i).ToLower
                                Case "dvref"
                                    ReadDB(E.dvRef, dr, i)
                                Case "name"
                                    ReadDB(E.Name, dr, i)
                                Case "location"
                                    ReadDB(E.Location, dr, i)
                                Case "location2"
                                    ReadDB(E.Location2, dr, i)
                                Case "dateadded"
                                    ReadDB(E.DateAdded, dr, i)
                                Case "energytype"
                                    Dim t As Integer
                                    ReadDB(t, dr, i)
                                    E.EnergyType = CType(t, EnergyAPIModule.enumEnergyDevice)
                                Case Else
                            End Select
                        Next
                    Loop
                    dr.Close()
                    ' I guess there's one entry per meter in the controller db
                    Return E
                Else
                    dr.Close()
                    ' no records found
                    Return Nothing
                End If

            Catch ex As Exception
                WriteMon("Error", "Failed to retrieve Energy record for device with reference ID=" & dvRef.ToString _
                         & " : " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                Return Nothing

            Finally
                cmd.Dispose()
                cn.Close()
                cn.Dispose()
            End Try
        End SyncLock

    End Function

    ' Get a list of the reference IDs in the EnergyData table
    '  If StartDate (and optionally EndDate) specified, only return refs that have activity during the time range specified
    Public Function GetEnergy_Refs(Optional StartDate As String = "", Optional EndDate As String = "") As List(Of Integer)
        Dim cn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        Dim dr As SQLiteDataReader = Nothing
        Dim s As String = ""
        Dim ReturnList As List(Of Integer) = Nothing

        ' This connection is opened before DBLock is taken, unlike the other methods here.
        cn = GetConnectionADODB(DBOpenMode.Read)
        If cn Is Nothing Then Return Nothing

        If StartDate <> "" Then
            ' The string is converted with the current culture. An unparsable value throws here,
            ' outside the Try below, so the caller sees the exception.
            s = " WHERE [Amount_Start] > '" & CType(StartDate, Date).ToString _
                ("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
            ' EndDate is used only when StartDate is given. Both bounds are strict, so a device
            ' counts only for records lying wholly inside the range.
            If EndDate <> "" Then s &= " AND [Amount_End] < '" & CType(EndDate, Date).ToString _
                ("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
        End If

        SyncLock DBLock
            Try

                ' next need to store the data of the history item
                cmd = cn.CreateCommand
                cmd.CommandText = "SELECT Distinct(dvRef) FROM [EnergyData]" & s

                dr = cmd.ExecuteReader()
                If dr.HasRows Then
                    ReturnList = New List(Of Integer)
                    Do While dr.Read() = True
                        ReturnList.Add(CInt(dr.Item("dvRef")))
                    Loop
                    dr.Close()
                Else
                    dr.Close()
                End If

            Catch ex As Exception
                WriteMon("Error", "Failed to retrieve EnergyData Ref IDs : " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)

            Finally
                cmd.Dispose()
                cn.Close()
                cn.Dispose()
            End Try
        End SyncLock

        ' Nothing is returned both when no rows match and after an error.
        Return ReturnList

    End Function


End Class
End Namespace
