Imports System.Data.Common
Imports System.Data.SQLite
Imports System.Linq
Imports System.Text

Namespace SyvoNia.AlvoTra
Partial Friend Class EnergyDatabase

    ''' <summary>
    ''' Returns the number of rows in EnergyData, or -1 when no connection can be opened or the
    ''' query fails.
    ''' </summary>
    Public Function CountEnergyDetail() As Integer
        'We are being called from this sub
        If (gDebug And 256) = 256 Then WriteDebugLog("CountEnergyDetail", 256, False, False, False, False, False)

        ' DBLock is held while the connection is open, so the count does not run at the same time
        ' as locked writes.
        SyncLock DBLock

            Dim DBAddCon As SQLiteConnection = Nothing
            Dim comm As SQLiteCommand = Nothing
            Dim rdr As SQLiteDataReader = Nothing

            Dim cnt As Integer = 0

            DBAddCon = GetConnectionADODB(DBOpenMode.ReadWrite)
            If DBAddCon Is Nothing Then
                Return -1
            End If
            Try

                comm = DBAddCon.CreateCommand()
                comm.CommandText = "SELECT Count(*) from [EnergyData]"
                rdr = comm.ExecuteReader
                If rdr.HasRows Then
                    Do While rdr.Read()
                        For x = 0 To rdr.FieldCount - 1 'Just a counter
                            ' The value is taken from the column named count(*), matched
                            ' case-insensitively.
                            If rdr.GetName(x).ToString.Trim.ToLower = "count(*)" Then
                                ReadDB(cnt, rdr, x)
                                Exit For 'Exit the loop because we found the correct field
                            End If
                        Next
                    Loop
                    rdr.Close()
                Else
                    rdr.Close()
                End If

                Return cnt

            Catch ex As Exception
                WriteMon("Error", "CountEnergyDetail Error: " & ex.Message)
                Return -1
            Finally
                comm.Dispose()
                DBAddCon.Close()
                DBAddCon.Dispose()
            End Try

        End SyncLock

    End Function

    Friend Function Compact_Energy_Data() As Integer
        ' This is a re-entry guard: a second call while compaction runs returns -1 at once. The
        ' flag is cleared on both the normal and the exception exit.
        If In_Compact Then Return -1
        In_Compact = True

        Dim Now_offset As DateTime
        Dim EndDate As DateTime
        Dim StartDate As DateTime
        Dim Refs As Integer
        Dim ED_Array As List(Of EnergyAPIModule.EnergyData) = Nothing
        Dim Total_Count_Before As Integer = 0
        Dim Total_Count_After As Integer = 0

        WriteMon("Energy DB Info", "Energy database compaction initiated.")
        Try

            Total_Count_Before = CountEnergyDetail()
            If Total_Count_Before < 1 Then
                'There are no records
                WriteMon("Energy DB Info", "No Records. Vacuuming database to condense.")
                VacuumEnergyDB()
                ' An empty table or a failed count skips every tier. The method then returns that
                ' count (0 or -1).
                GoTo All_3s_Complete
            End If

            'Need to start at the bottom up here
            '**************************************************************************************************************************
            '50 Years Down - 10 Years Down
            WriteMon("Energy DB Info", "Compacting data older than 10 years...")
            'Our From is X time period down
            Now_offset = Now.AddYears(-10)
            'Our To is the start of the month 10 years ago
            EndDate = New DateTime(Now_offset.Year, Now_offset.Month, 1)
            'We want the start of everything -50 years
            StartDate = Now.AddYears(-50)
            'We only want data between our From and To dates we do not want the current time period.
            ED_Array = GetEnergyDataMatch_byDevice_Date("-1", StartDate, EndDate)
            ' A tier is skipped when no rows fall in its date range.
            If ED_Array Is Nothing OrElse ED_Array.Count < 1 Then GoTo Next_Part
            'Calculate the number of refs we have
            Refs = GetEnergyRefs(StartDate, EndDate)
            '480 values in (1 per month for 40 years) 
            Refs = (Refs * 480)
            ' Compaction runs only when stored rows exceed the expected count per device times the
            ' device count. For example, 3 devices allow 3*480 = 1440 rows before month blocks are
            ' built.
            If ED_Array.Count <= Refs Then GoTo Next_Part
            'Look for data at least 30 days in length (months)
            If Not Compact_Energy_Data_Util(ED_Array, New TimeSpan(30, 0, 0, 0)) Then GoTo All_3s_Complete

            '**************************************************************************************************************************
            '10 Years Down - 5 Years Down
Next_Part:
            WriteMon("Energy DB Info", "Compacting data older than 5 years...")
            'Our From is X time period down
            Now_offset = Now.AddYears(-5)
            'Our To is start of the the next full work week down
            EndDate = New DateTime(Now_offset.Year, Now_offset.Month, 1)
            ' EndDate is moved to the nearest Sunday. Monday to Wednesday go back to the previous
            ' Sunday, and Thursday to Saturday go forward to the next one, so the range ends on a
            ' whole-week boundary.
            Select Case EndDate.DayOfWeek
                Case DayOfWeek.Sunday
                Case DayOfWeek.Monday
                    EndDate = EndDate.AddDays(-1)
                Case DayOfWeek.Tuesday
                    EndDate = EndDate.AddDays(-2)
                Case DayOfWeek.Wednesday
                    EndDate = EndDate.AddDays(-3)
                Case DayOfWeek.Thursday
                    EndDate = EndDate.AddDays(3)
                Case DayOfWeek.Friday
                    EndDate = EndDate.AddDays(2)
                Case DayOfWeek.Saturday
                    EndDate = EndDate.AddDays(1)
            End Select
            'We want the start of everything -10 ago
            Now_offset = Now.AddYears(-10)
            StartDate = New DateTime(Now_offset.Year, Now_offset.Month, 1)
            'We only want data between our From and To dates we do not want the current time period.
            ED_Array = GetEnergyDataMatch_byDevice_Date("-1", StartDate, EndDate)
            If ED_Array Is Nothing OrElse ED_Array.Count < 1 Then GoTo Next_Part5
            'Calculate the number of refs we have
            Refs = GetEnergyRefs(StartDate, EndDate)
            '260 values in (1 per week for 5 years)
            Refs = (Refs * 260)
            If ED_Array.Count <= Refs Then GoTo Next_Part5
            'Look for data at least 7 days in length (weeks)
            If Not Compact_Energy_Data_Util(ED_Array, New TimeSpan(7, 0, 0, 0)) Then GoTo All_3s_Complete

            '**************************************************************************************************************************
            '5 Years Down - 3 Years Down
Next_Part5:
            WriteMon("Energy DB Info", "Compacting data older than 3 years...")
            'Our From is X time period down
            Now_offset = Now.AddYears(-3)
            'Our To is the start of the month 3 years ago
            EndDate = New DateTime(Now_offset.Year, Now_offset.Month, 1)
            'We want the start of everything -5 years
            Now_offset = Now.AddYears(-5)
            StartDate = New DateTime(Now_offset.Year, Now_offset.Month, 1)
            'We only want data between our From and To dates we do not want the current time period.
            ED_Array = GetEnergyDataMatch_byDevice_Date("-1", StartDate, EndDate)
            If ED_Array Is Nothing OrElse ED_Array.Count < 1 Then GoTo Next_Part2
            'Calculate the number of refs we have
            Refs = GetEnergyRefs(StartDate, EndDate)
            '731 values (365*2 days in 2 years) 
            Refs = (Refs * 731)
            If ED_Array.Count <= Refs Then GoTo Next_Part2
            'Look for data at least 1 day in length
            If Not Compact_Energy_Data_Util(ED_Array, New TimeSpan(1, 0, 0, 0)) Then GoTo All_3s_Complete

            '**************************************************************************************************************************
            '3 Years Down - 2 Years Down
Next_Part2:
            'Our From is X time period down
            Now_offset = Now.AddYears(-2)
            'Our To is the start of the month 2 years ago
            EndDate = New DateTime(Now_offset.Year, Now_offset.Month, 1)
            'We want the start of everything -3 years
            Now_offset = Now.AddYears(-3)
            StartDate = New DateTime(Now_offset.Year, Now_offset.Month, 1)
            'We only want data between our From and To dates we do not want the current time period.
            ED_Array = GetEnergyDataMatch_byDevice_Date("-1", StartDate, EndDate)
            If ED_Array Is Nothing OrElse ED_Array.Count < 1 Then GoTo Next_Part3
            'Calculate the number of refs we have
            Refs = GetEnergyRefs(StartDate, EndDate)
            '4 hour blocks = 2196 per year
            Refs = (Refs * 2196)
            If ED_Array.Count <= Refs Then GoTo Next_Part3
            'Look for data at least 4 hours in length
            If Not Compact_Energy_Data_Util(ED_Array, New TimeSpan(4, 0, 0)) Then GoTo All_3s_Complete

            '**************************************************************************************************************************
            '2 Years Down - 1 Year Down
Next_Part3:
            WriteMon("Energy DB Info", "Compacting data older than 1 year...")
            'Our From is X time period down
            Now_offset = Now.AddYears(-1)
            'Our To is the start of the month 1 year ago
            EndDate = New DateTime(Now_offset.Year, Now_offset.Month, 1)
            'We want the start of everything -2 years
            Now_offset = Now.AddYears(-2)
            StartDate = New DateTime(Now_offset.Year, Now_offset.Month, 1)
            'We only want data between our From and To dates we do not want the current time period.
            ED_Array = GetEnergyDataMatch_byDevice_Date("-1", StartDate, EndDate)
            If ED_Array Is Nothing OrElse ED_Array.Count < 1 Then GoTo Next_Part4
            'Calculate the number of refs we have
            Refs = GetEnergyRefs(StartDate, EndDate)
            '8784 values in (1 per hour for 1 year) 
            Refs = (Refs * 8784)
            If ED_Array.Count <= Refs Then GoTo Next_Part4
            'Look for data at least 1 hour in length
            If Not Compact_Energy_Data_Util(ED_Array, New TimeSpan(1, 0, 0)) Then GoTo All_3s_Complete

            '**************************************************************************************************************************
            '1 Year Down - 4 Months Down
Next_Part4:
            WriteMon("Energy DB Info", "Compacting data older than 4 months...")
            'Our To is 4 months ago
            EndDate = Now.AddMonths(-4)
            'We want the start of everything -1 year
            Now_offset = Now.AddYears(-1)
            StartDate = New DateTime(Now_offset.Year, Now_offset.Month, 1)
            'We only want data between our From and To dates we do not want the current time period.
            ED_Array = GetEnergyDataMatch_byDevice_Date("-1", StartDate, EndDate)
            If ED_Array Is Nothing OrElse ED_Array.Count < 1 Then GoTo Next_Part6
            'Calculate the number of refs we have
            Refs = GetEnergyRefs(StartDate, EndDate)
            '26352 values in (3 per hour for 1 year) 
            Refs = (Refs * 26352)
            If ED_Array.Count <= Refs Then GoTo Next_Part6
            'Look for data at least 20 minutes duration length
            If Not Compact_Energy_Data_Util(ED_Array, New TimeSpan(0, 20, 0)) Then GoTo All_3s_Complete

Next_Part6:
            WriteMon("Energy DB Info", "Compacting remaining data...")
            ' The size-driven pass always runs after the age-based tiers unless one of them
            ' returned False.
            CEDU()

All_3s_Complete:
            WriteMon("Energy DB Info", "All energy database compacting routines completed.")

            In_Compact = False

            ' The result is the number of records removed, or the before or after count when that
            ' is below 1 (0 or -1).
            If Total_Count_Before < 1 Then Return Total_Count_Before

            Total_Count_After = CountEnergyDetail()

            If Total_Count_After < 1 Then Return Total_Count_After

            Return Total_Count_Before - Total_Count_After

        Catch ex As Exception
            In_Compact = False
            ' Only every tenth exception reaches the monitor log. The others go to the database
            ' debug output.
            ExceptCount += 1
            If ExceptCount < 10 Then
                fDEBUG_DATABASE("Exception in Compact_Energy_Data: " & ex.Message)
            Else
                ExceptCount = 0
                WriteMon("Error", "Exception compacting the energy database data: " & ex.Message, "", , "Database_Energy/Compact_Energy_Data", Err.Number)
            End If
            Return -1
        End Try

    End Function

    Private Function CEDU() As Boolean
        Dim CED As EnergyAPIModule.EnergyData
        Dim Start_Of_Period As DateTime
        Dim StartOfHour As DateTime
        Dim LongTime As String
        Dim DateSeparator As String
        Dim ShortDate As String

        Dim OverAmount As Single = 0
        Dim NeedSTARTOfPeriod As DateTime = Nothing
        Dim CEDAmount As Single
        Dim CEDDuration As Single = 0
        Dim CEDRate As Single = 0
        Dim Adjustment As Single
        Dim CED_Period As Integer
        Dim dt As DataTable
        Dim CED_List As List(Of EnergyAPIModule.EnergyData)
        Dim ED_Refs As List(Of Integer)
        Dim sql As String
        Dim Ref As Integer
        Dim sql_txt As StringBuilder
        Dim ReWrite_Count As Integer = 0
        Dim Force_Wite As Boolean = True
        Dim Finish_Statment As Boolean = False
        Dim RecordCounter As Integer = 0
        Dim DBAddCon As SQLiteConnection = Nothing
        Dim Add_Comm As SQLiteCommand = Nothing
        Dim DBtrans As SQLiteTransaction = Nothing
        Dim CurSize_Acct, CurSize_Bytes, CurSize_MBytes As Single
        Dim All_done As Boolean = False
        Dim line_ender As String = ""

        '1. Reprocess dates
        '2. Vacuum the db to start
        '3. Get our size from the db
        '4. Compact Years

        'If our data is NOT tmDuration we need to reprocess all the date strings for EnergyData
        ReProcessEnergyDates()



        ' The loop repeats until the file is no larger than gEnergySizeMB. It also leaves on a
        ' connection or query failure, or when a pass does not shrink the file.
        Do While Not All_done

            ' Vacuuming first makes the file size reflect space freed by the previous pass.
            VacuumEnergyDB()

            'Lets get the size of our current DB
            CurSize_Bytes = GetFileSize(HSDBEnergy.GetDB)
            'convert to MB
            CurSize_MBytes = CurSize_Bytes / 1024 / 1024

            If CurSize_MBytes <= Global_Vars.gEnergySizeMB Then
                WriteMon("Energy DB", "Database is " & CurSize_MBytes & " MB in size. No further compaction needed.")
                Exit Function
            End If

            If CurSize_Acct > 0 And CurSize_MBytes >= CurSize_Acct Then Exit Do
            CurSize_Acct = CurSize_MBytes

            WriteMon("Energy DB", "Database is " & (CurSize_MBytes - Global_Vars.gEnergySizeMB) & " MB larger than required and will have the data compacted.")

            Dim c As New Global.System.Globalization.CultureInfo(System.Globalization.CultureInfo.CurrentCulture.Name)

            ShortDate = c.DateTimeFormat.ShortDatePattern
            LongTime = c.DateTimeFormat.LongTimePattern
            DateSeparator = c.DateTimeFormat.DateSeparator
            Dim NewSD As String = ShortDate
            NewSD = NewSD.Replace("y", "")
            NewSD = NewSD.Replace("Y", "")

            If NewSD.Substring(0, 1) = DateSeparator Then
                NewSD = NewSD.Substring(1, NewSD.Length - 1)
            ElseIf NewSD.Substring(NewSD.Length - 1, 1) = DateSeparator Then
                NewSD = NewSD.Substring(0, NewSD.Length - 1)
            ElseIf NewSD.Contains(DateSeparator & DateSeparator) Then
                NewSD.Replace(DateSeparator & DateSeparator, DateSeparator)
            End If

            WriteMon("Energy DB", "Calculating compact ratio.")

            Start_Of_Period = DateAdd(DateInterval.Month, -4, Now)
            sql = "SELECT COUNT(ID) as Total, SUM(Duration) as TimeTotal FROM [EnergyData] WHERE [Amount_Start] >= '" & Start_Of_Period.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"
            dt = ProcessSQL(sql)
            If dt.Rows.Count > 0 AndAlso Not IsDBNull(dt.Rows(0)("TimeTotal")) Then
                ' This is the average Duration per record for readings from the last 4 months. It
                ' is recomputed on every size pass, so it grows as earlier passes merge records.
                Adjustment = dt.Rows(0)("TimeTotal") / dt.Rows(0)("Total")

                ' Block length in seconds is twice the average record duration, rounded up to
                ' whole minutes. For example, an average of 50 s gives ceil(100/60) = 2, so 120 s.
                ' Because rows already at or above this length are not selected again, each size
                ' pass roughly doubles the block length.
                CED_Period = Math.Ceiling(Adjustment * 2 / 60) * 60

            Else
                WriteMon("Error", "Exception in the ENERGY database retrieving data from the EnergyData table")
                Exit Do
            End If

            WriteMon("Energy DB", "Records will be compacted to " & CED_Period / 60 & " minute blocks of data.")

            Start_Of_Period = DateAdd(DateInterval.Month, -4, Now)
            'Lets get a list of all the devices
            ED_Refs = GetEnergy_Refs(Start_Of_Period.ToString, "")

            WriteMon("Energy Database", "Generating compaction records.")

            Try

                ' Accumulators are reset per device so that blocks never mix devices.
                For Each Ref In ED_Refs
                    CEDAmount = 0
                    CEDDuration = 0
                    CEDRate = 0
                    ReWrite_Count = 0
                    RecordCounter = 0

                    'grab our data
                    sql = "SELECT * FROM [EnergyData] WHERE dvRef =" & Ref & " AND [Amount_Start] >= '" & Start_Of_Period.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' AND [Direction] = 1 AND [Duration] < " & CED_Period & " AND [Duration] >= 0"

                    CED_List = GetEnergyDataUtil(sql)
                    If CED_List.Count > 0 Then
                        ReWrite_Count = 0
                        sql_txt = New StringBuilder
                        sql_txt.Append("BEGIN TRANSACTION;")
                        Finish_Statment = True

                        NeedSTARTOfPeriod = Nothing
                        line_ender = ""
                        'Delete all the rows that need compaction. We will add new ones back in.
                        'This also starts our transaction.
                        sql_txt.Append("DELETE FROM [EnergyData] WHERE [dvRef] = " & Ref & " AND [Amount_Start] >= '" & Start_Of_Period.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' AND [Amount_Start] < '" & CED_List.Max(Function(x) x.Amount_Start).AddSeconds(1).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' AND [Direction] = 1 AND [Duration] < " & CED_Period & " AND [Duration] >= 0;")
                        For Each CED In CED_List

                            ' Formatting with the culture's short-date and long-time patterns and
                            ' converting back gives the record start without fractions of a
                            ' second.
                            StartOfHour = CED.Amount_Start.ToString(ShortDate & " " & LongTime)

                            ' NeedSTARTOfPeriod was reset to Nothing, which is DateTime.MinValue
                            ' in year 1. This marks that no block is open yet.
                            If NeedSTARTOfPeriod.Date.Year = 1 Then NeedSTARTOfPeriod = StartOfHour

                            ' A record after a gap closes the open block before it is added.
                            Force_Wite = StartOfHour > (DateAdd(DateInterval.Second, CED_Period, NeedSTARTOfPeriod))
                            If Force_Wite And CEDDuration = 0 And RecordCounter = 0 Then
                                NeedSTARTOfPeriod = StartOfHour
                                Force_Wite = False
                            End If
                            If Not Force_Wite Then
                                CEDAmount += CED.Amount
                                CEDDuration += CED.Duration

                                CEDRate += CED.Rate
                                RecordCounter += 1
                            End If

                            ' A block closes when its summed duration reaches CED_Period, or when
                            ' the current record starts more than CED_Period seconds after the
                            ' block start. The second test stops a gap in the data from being
                            ' folded into one block.
                            If CEDDuration >= CED_Period Or Force_Wite Then
                                OverAmount = CEDDuration - CED_Period
                                ' Rate is the plain mean of the records in the block, not weighted
                                ' by duration.
                                If RecordCounter > 0 Then CEDRate = CEDRate / RecordCounter


                                If OverAmount > 0 Then
                                    ' The part of the last record that runs past the block is
                                    ' split off in proportion to its duration. For example, with
                                    ' CED_Period 120, CEDDuration 150 and a last record of 60 s
                                    ' and amount 6, OverAmount is 30 and Adjustment is 6*30/60 =
                                    ' 3.
                                    Adjustment = CED.Amount * (OverAmount / CED.Duration)
                                Else
                                    OverAmount = 0
                                    Adjustment = 0
                                End If
                                CEDAmount = CEDAmount - Adjustment
                                CEDDuration = CEDDuration - OverAmount

                                ' Tuples are grouped 100 to an INSERT statement. A new INSERT
                                ' keyword is written when ReWrite_Count is 0 or a multiple of 100.
                                If ReWrite_Count Mod 100 = 0 Or ReWrite_Count = 0 Then sql_txt.Append("INSERT INTO [EnergyData] ([dvRef],[Direction],[Amount],[Amount_Start],[Amount_End],[Duration],[Rate],[UserCode]) VALUES ")
                                sql_txt.Append("(" & Ref & ",1," & CEDAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",'" & NeedSTARTOfPeriod.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','" & DateAdd(DateInterval.Second, CED_Period, NeedSTARTOfPeriod).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'," & CEDDuration.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & CEDRate.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",0)")

                                ReWrite_Count += 1
                                'Must multipule inserts into a single statement, comma separate but do not use one csv list.
                                If ReWrite_Count Mod 100 = 0 Or ReWrite_Count = CED_List.Count Then
                                    line_ender = ";"
                                Else
                                    line_ender = ","
                                End If
                                sql_txt.Append(line_ender)

                                ' The split-off remainder seeds the next block. Its start is moved
                                ' back OverAmount seconds from the current record's start, and it
                                ' carries Adjustment as amount and OverAmount as duration. Rate
                                ' and record count restart at zero.
                                NeedSTARTOfPeriod = DateAdd(DateInterval.Second, (-OverAmount), StartOfHour)
                                CEDAmount = Adjustment
                                CEDDuration = OverAmount
                                CEDRate = 0
                                RecordCounter = 0
                                ' After a gap close, the current record seeds the next block.
                                If Force_Wite Then
                                    CEDAmount = CED.Amount
                                    CEDDuration = CED.Duration
                                    CEDRate = CED.Rate
                                    RecordCounter = 1
                                End If
                            End If

                        Next

                        ' The leftover part block is written as a final row. It continues the open
                        ' INSERT when the previous tuple ended with ",", and starts a new INSERT
                        ' otherwise.
                        If CEDDuration > 0 Then
                            If Not line_ender = "," Then sql_txt.Append("INSERT INTO [EnergyData] ([dvRef],[Direction],[Amount],[Amount_Start],[Amount_End],[Duration],[Rate],[UserCode]) VALUES ")
                            sql_txt.Append("(" & Ref & ",1," & CEDAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",'" & NeedSTARTOfPeriod.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','" & DateAdd(DateInterval.Second, CED_Period, NeedSTARTOfPeriod).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'," & CEDDuration.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & If(RecordCounter > 0, CEDRate / RecordCounter, CEDRate).ToString(System.Globalization.CultureInfo.InvariantCulture) & ",0);")
                        ElseIf line_ender = "," Then
                            'Remove the last comma and ; needed for the next sql statement
                            sql_txt.Remove(sql_txt.Length - 1, 1)
                            sql_txt.Append(";")
                        End If
                        sql_txt.Append("END TRANSACTION;")

                        If Finish_Statment Then
                            WriteMon("Energy DB", "SQL statments completed. Modifying database for Ref " & Ref & ".")
                            DBAddCon = GetConnectionADODB(DBOpenMode.ReadWrite)
                            If DBAddCon IsNot Nothing Then
                                ' Writes hold DBLock so they do not run at the same time as other
                                ' locked access to the energy database.
                                SyncLock DBLock
                                    Try
                                        Add_Comm = DBAddCon.CreateCommand()
                                        Add_Comm.CommandText = sql_txt.ToString
                                        Add_Comm.ExecuteNonQuery()
                                    Catch ex As Exception
                                        WriteMon("Error", "Exception adding record(s) to the ENERGY database(" & Erl.ToString & "): " & ex.Message)
                                    Finally
                                        Add_Comm.Dispose()
                                        DBAddCon.Close()
                                        DBAddCon.Dispose()
                                    End Try
                                End SyncLock
                            Else
                                WriteMon("Error", "Exception opening connection to the ENERGY database for consolidation.")
                                Exit Do
                            End If

                            Finish_Statment = False
                        End If
                    End If
                Next
            Catch ex As Exception
                WriteMon("Energy DB", "Compaction had an issue: " & ex.Message)
                Exit Do
            End Try
            WriteMon("Energy DB", "Compaction of remaining data completed, rechecking database size...")
        Loop

    End Function
    ''' <summary>
    ''' Rows whose Amount_Start contains "/" are re-inserted with dates in invariant "yyyy-MM-dd
    ''' HH:mm:ss" form, and the originals are then deleted by ID. Direction is written as 1 and
    ''' UserCode as 0.
    ''' </summary>
    Private Sub ReProcessEnergyDates()

        Dim sql As String
        Dim _List As DataTable
        Dim Edit_Comm As SQLiteCommand = Nothing
        Dim DBEdittCon As SQLiteConnection = Nothing
        Dim Update_Dates As StringBuilder
        Dim dr As Global.System.Data.DataRow
        Dim Finished As Boolean = False
        Dim RowCount As Integer = 0
        Dim Del_RowCount As Integer = 0
        Dim line_ender As String = ""
        Dim HasData As Boolean = False
        Dim Deleted_rows As New Collection

        Do While Not Finished
            'Selects only times that need modifing (Some 12 Hour times)
            'ChrW(47) is '/'
            sql = "SELECT ID, dvRef,Direction,Amount, cast(Amount_Start as nvarchar(10)) as Amount_Start, cast(Amount_End as nvarchar(10)) as Amount_End, Duration, Rate, UserCode FROM [EnergyData] WHERE  cast(Amount_Start as nvarchar(10)) LIKE '%" & ChrW(47) & "%'"
            _List = ProcessSQL(sql)
            If _List.Rows.Count > 0 Then
                Update_Dates = New StringBuilder
                Update_Dates.Append("BEGIN TRANSACTION;")

                For Each dr In _List.Rows
                    ' Tuples are grouped 100 to an INSERT statement, as in the compaction pass.
                    If RowCount Mod 100 = 0 Or RowCount = 0 Then Update_Dates.Append("INSERT INTO [EnergyData] ([dvRef],[Direction],[Amount],[Amount_Start],[Amount_End],[Duration],[Rate],[UserCode]) VALUES ")
                    If InStr(dr.Item("Amount_Start"), ChrW(47)) <> 0 Then
                        HasData = True
                        Deleted_rows.Add(dr.Item("ID"))

                        ' CDate parses the old text using the current culture, so the session's
                        ' culture decides the day and month order.
                        Update_Dates.Append("(" & dr.Item("dvRef") & ",1," & Convert.ToString(dr.Item("Amount"), System.Globalization.CultureInfo.InvariantCulture) & ",'" & CDate(dr.Item("Amount_Start")).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','" & CDate(dr.Item("Amount_End")).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'," & Convert.ToString(dr.Item("Duration"), System.Globalization.CultureInfo.InvariantCulture) & "," & Convert.ToString(dr.Item("Rate"), System.Globalization.CultureInfo.InvariantCulture) & ",0)")


                    End If
                    RowCount += 1

                    If RowCount Mod 100 = 0 Or RowCount = _List.Rows.Count Then
                        line_ender = ";"
                    Else
                        line_ender = ","
                    End If
                    Update_Dates.Append(line_ender)
                Next
                Update_Dates.Append("END TRANSACTION;")

                ' No connection is opened unless at least one row was queued.
                If HasData Then
                    DBEdittCon = GetConnectionADODB(DBOpenMode.ReadWrite)
                    If DBEdittCon IsNot Nothing Then
                        SyncLock DBLock
                            Try
                                Edit_Comm = DBEdittCon.CreateCommand()
                                Edit_Comm.CommandText = Update_Dates.ToString
                                ' New rows are inserted before the old ones are deleted, in a
                                ' separate transaction. A failure between the two leaves both
                                ' copies in the table.
                                Edit_Comm.ExecuteNonQuery()
                            Catch ex As Exception
                                WriteMon("Error", "Exception editing record(s) in the ENERGY database(" & Erl.ToString & "): " & ex.Message)
                                Deleted_rows.Clear()
                            Finally
                                Edit_Comm.Dispose()
                                DBEdittCon.Close()
                                DBEdittCon.Dispose()
                            End Try
                        End SyncLock
                        'delete our rows

                        Update_Dates = New StringBuilder
                        Update_Dates.Append("BEGIN TRANSACTION;")
                        Del_RowCount = 0
                        For Each idi As String In Deleted_rows
                            ' IDs are deleted in groups of up to 100 per IN list. ");" closes each
                            ' group.
                            If Del_RowCount Mod 100 = 0 Or Del_RowCount = 0 Then Update_Dates.Append("DELETE FROM [EnergyData] WHERE ID IN(")

                            Update_Dates.Append(idi)

                            Del_RowCount += 1

                            If Del_RowCount Mod 100 = 0 Or Del_RowCount = Deleted_rows.Count Then
                                line_ender = ");"
                            Else
                                line_ender = ","
                            End If
                            Update_Dates.Append(line_ender)
                        Next

                        Update_Dates.Append("END TRANSACTION;")

                        DBEdittCon = GetConnectionADODB(DBOpenMode.ReadWrite)
                        If DBEdittCon IsNot Nothing Then
                            SyncLock DBLock
                                Try
                                    Edit_Comm = DBEdittCon.CreateCommand()
                                    Edit_Comm.CommandText = Update_Dates.ToString
                                    Edit_Comm.ExecuteNonQuery()
                                Catch ex As Exception
                                    WriteMon("Error", "Exception deleting record(s) from the ENERGY database(" & Erl.ToString & "): " & ex.Message)
                                Finally
                                    Edit_Comm.Dispose()
                                    DBEdittCon.Close()
                                    DBEdittCon.Dispose()
                                End Try
                            End SyncLock
                        Else
                            WriteMon("Error", "Exception opening connection to the ENERGY database for deleting dates.")
                        End If

                    Else
                        WriteMon("Error", "Exception opening connection to the ENERGY database for editing dates.")
                    End If
                End If
            End If
            ' The loop body always runs exactly once.
            Finished = True
        Loop

    End Sub


End Class
End Namespace
