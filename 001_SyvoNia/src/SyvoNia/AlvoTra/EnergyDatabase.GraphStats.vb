' Graph statistics and related queries for the energy SQLite database, each run under the shared
' DBLock so these calls never overlap one another. Each public method opens its own connection
' through GetConnectionADODB, does its work, and closes and disposes that connection in a Finally
' block, so no connection outlives a call. GetGraphStat turns an eGraphStat value into a start and
' end time, sums usage and cost from EnergyData over that window, and returns them in a SortedList
' keyed by usage. GetLinkedGraphData reads graph definitions, ProcessSQL runs a caller's
' statement, and ClearEnergyData empties the energy tables. Failures are logged through WriteMon
' rather than thrown to the caller.
Option Strict Off
Option Explicit On

Imports System.Data.SQLite
Imports System.Text.RegularExpressions
Imports HomeSeerAPI

Namespace SyvoNia.AlvoTra
    Partial Friend Class EnergyDatabase

        Public Class DSDAObjects
            Public DA1 As SQLiteDataAdapter
            Public DA2 As SQLiteDataAdapter
            Public DA3 As SQLiteDataAdapter
            Public DS As DataSet
        End Class

        ''' <summary>
        ''' Registers a scalar REGEXP function with SQLite so that queries can use the REGEXP
        ''' operator, which SQLite has no built-in implementation for.
        ''' </summary>
        <SQLiteFunction(Name:="REGEXP", Arguments:=2, FuncType:=FunctionType.Scalar)>
        Public Class MyRegEx
            Inherits SQLiteFunction
            ''' <summary>
            ''' SQLite rewrites "X REGEXP Y" as a call with Y first, so args(0) is the pattern and
            ''' args(1) is the text being tested.
            ''' </summary>
            Public Overrides Function Invoke(args() As Object) As Object
                Return Regex.IsMatch(Convert.ToString(args(1)), Convert.ToString(args(0)))
            End Function
        End Class

        ''' <summary>
        ''' Read is used by the graph queries; ReadWrite is used by ProcessSQL and ClearEnergyData.
        ''' </summary>
        Public Enum DBOpenMode
            Unknown = 0
            Read = 1
            ReadWrite = 2
            Exclusive = 3
        End Enum

        Public Enum enumExistsDB
            Yes = 0
            No = 1
            Error_Occurred = 2
        End Enum

        ''' <summary>
        ''' Current and MultipleStats have no case in GetGraphStat's date switch, so both bounds
        ''' stay at the default DateTime and the window is the single instant at the start of year
        ''' 1.
        ''' </summary>
        Public Enum eGraphStat
            LastHour = 0
            Today = 1
            Yesterday = 2
            Month = 3
            ThisMonth = 4
            LastMonth = 5
            ThisYear = 6
            ProjectedDay = 7
            ProjectedMonth = 8
            Current = 9
            MultipleStats = 10
        End Enum


        ''' <summary>
        ''' Works out a date window from stat, then runs one SUM query over EnergyData, optionally
        ''' limited to the devices in dvRefs. It returns Nothing if no connection can be had,
        ''' otherwise a list holding usage as key and cost as value. Reading the sums relies on late
        ''' binding (Option Strict Off), since Item returns Object.
        ''' </summary>
        Public Function GetGraphStat(stat As eGraphStat, Optional dvRefs As String = "", Optional ByVal Month As Integer = 1) As SortedList(Of Double, Single)
            Dim DBc As SQLiteConnection = Nothing
            Dim command As SQLiteCommand = Nothing
            Dim reader As SQLiteDataReader = Nothing
            Dim SQL As String
            Dim GraphData As New SortedList(Of Double, Single)
            Dim StartDate As DateTime
            Dim EndDate As DateTime
            Dim dtAmtStart As String
            Dim dtAmtEnd As String
            Dim avUsage As Single = 0
            Dim avCost As Single = 0
            Dim timeelasped As Integer = 0
            Dim timeremaining As Integer = 0
            Dim d As String = Now.ToString("yyyy")
            Dim shortDate As String
            Dim longTime As String
            ' The current culture's short date and long time patterns are used to format Now and
            ' parse it straight back with CDate, which drops the time of day or sub-second part.
            Dim dtName As System.Globalization.CultureInfo = New System.Globalization.CultureInfo(System.Globalization.CultureInfo.CurrentCulture.Name)
            shortDate = dtName.DateTimeFormat.ShortDatePattern
            longTime = dtName.DateTimeFormat.LongTimePattern
            SyncLock DBLock
                DBc = GetConnectionADODB(DBOpenMode.Read)
                If DBc Is Nothing Then Return Nothing
                Try
                    Select Case stat
                        Case eGraphStat.LastHour
                            ' Now is round-tripped through text to lose its fractions of a second,
                            ' then the window runs from 60 minutes earlier up to that instant.
                            StartDate = CDate(Now.ToString(shortDate & " " & longTime))
                            EndDate = StartDate
                            StartDate = DateAdd(DateInterval.Minute, -60, StartDate)
                        Case eGraphStat.Today, eGraphStat.ProjectedDay
                            StartDate = CDate(Now.ToString(shortDate))
                            ' One day past midnight minus one second gives 23:59:59 of the same
                            ' day as the inclusive end.
                            EndDate = DateAdd(DateInterval.Second, -1, DateAdd(DateInterval.Day, 1, StartDate))
                        Case eGraphStat.Yesterday
                            StartDate = CDate(Now.ToString(shortDate))
                            StartDate = DateAdd(DateInterval.Day, -1, StartDate)
                            EndDate = DateAdd(DateInterval.Second, -1, DateAdd(DateInterval.Day, 1, StartDate))
                        Case eGraphStat.Month
                            ' Uses the current year with the Month argument; a Month outside 1 to
                            ' 12 makes the DateTime constructor throw, which the outer Catch turns
                            ' into a (0, 0) result.
                            StartDate = New DateTime(CInt(d), Month, 1)
                            EndDate = DateAdd(DateInterval.Second, -1, DateAdd(DateInterval.Month, 1, StartDate))
                        Case eGraphStat.ThisMonth, eGraphStat.ProjectedMonth
                            StartDate = DateTime.Today
                            ' Steps back Day - 1 days to reach the 1st: on the 17th, 1 - 17 = -16
                            ' days.
                            StartDate = DateAdd(DateInterval.Day, 1 - StartDate.Day, StartDate)
                            EndDate = DateAdd(DateInterval.Second, -1, DateAdd(DateInterval.Month, 1, StartDate))
                        Case eGraphStat.LastMonth
                            StartDate = DateTime.Today
                            StartDate = DateAdd(DateInterval.Day, 1 - StartDate.Day, StartDate)
                            ' Moves from the 1st of this month back to the 1st of the previous
                            ' one; the end is one second before the 1st of this month.
                            StartDate = DateAdd(DateInterval.Month, -1, StartDate)
                            EndDate = DateAdd(DateInterval.Second, -1, DateAdd(DateInterval.Month, 1, StartDate))
                        Case eGraphStat.ThisYear
                            StartDate = DateTime.Today
                            ' First steps back to January, then to the 1st, giving midnight on 1
                            ' January; the end is 31 December at 23:59:59.
                            StartDate = DateAdd(DateInterval.Month, 1 - StartDate.Month, StartDate)
                            StartDate = DateAdd(DateInterval.Day, 1 - StartDate.Day, StartDate)
                            EndDate = DateAdd(DateInterval.Second, -1, DateAdd(DateInterval.Year, 1, StartDate))
                    End Select
                    ' Invariant yyyy-MM-dd HH:mm:ss text is compared as strings in SQL, so it
                    ' orders by time only when the stored Amount_Start and Amount_End use this
                    ' same layout.
                    dtAmtStart = StartDate.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
                    dtAmtEnd = EndDate.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
                    ' Only rows lying wholly inside the window count: their start must be at or
                    ' after StartDate and their end at or before EndDate.
                    SQL = "SELECT Sum(Amount) as Usage, Sum(Amount * Rate) as Cost FROM EnergyData WHERE Amount_Start >= '" & dtAmtStart & "' AND Amount_End <= '" & dtAmtEnd & "'"
                    Dim refList() As String = New String() {}
                    ' Each comma-separated reference gets its own placeholder, so "12, 34" adds
                    ' "AND dvRef IN (@dvRef0,@dvRef1)"; an empty dvRefs leaves the query
                    ' unfiltered.
                    If dvRefs <> "" Then
                        refList = Split(dvRefs, ",")
                        Dim refParams As New List(Of String)
                        For idx As Integer = 0 To refList.Length - 1
                            refParams.Add("@dvRef" & idx)
                        Next
                        SQL &= " AND dvRef IN (" & String.Join(",", refParams) & ")"
                    End If
                    command = DBc.CreateCommand()
                    command.CommandText = SQL
                    For idx As Integer = 0 To refList.Length - 1
                        Dim refValue As Long
                        ' Trimmed references that parse as whole numbers are bound as Long and
                        ' others as text, which matters because SQLite compares integers and text
                        ' as different values.
                        If Long.TryParse(Trim(refList(idx)), refValue) Then
                            command.Parameters.AddWithValue("@dvRef" & idx, refValue)
                        Else
                            command.Parameters.AddWithValue("@dvRef" & idx, Trim(refList(idx)))
                        End If
                    Next
                    reader = command.ExecuteReader()
                    ' An aggregate with no GROUP BY returns exactly one row, even when nothing
                    ' matches; then Usage and Cost are NULL.
                    If reader.HasRows Then
                        Do While reader.Read()
                            Dim period As Double
                            Dim cost As Single
                            Select Case stat
                                Case eGraphStat.ProjectedDay, eGraphStat.ProjectedMonth
                                    Try
                                        ' Projection spreads the rate so far over the rest of the
                                        ' window. At 06:00 with usage 3 for ProjectedDay, elapsed
                                        ' is 21600 s, remaining to 23:59:59 is 64799 s, and 3 +
                                        ' 3/21600 * 64799 rounds to 12.0.
                                        timeelasped = CInt(DateDiff(DateInterval.Second, StartDate, DateTime.Now))
                                        Try
                                            avUsage = reader.Item("Usage") / timeelasped
                                        Catch ex As Exception
                                        End Try
                                        Try
                                            avCost = reader.Item("Cost") / timeelasped
                                        Catch ex As Exception
                                        End Try
                                        ' Seconds left until EndDate; the inner Try blocks let a
                                        ' NULL sum leave period and cost at 0 instead of
                                        ' abandoning the whole stat.
                                        timeremaining = CInt(DateDiff(DateInterval.Second, DateTime.Now, EndDate))
                                        Try
                                            period = Math.Round(reader.Item("Usage") + (avUsage * timeremaining), 1)
                                            cost = Math.Round(reader.Item("Cost") + (avCost * timeremaining), 2)
                                        Catch ex As Exception
                                        End Try
                                    Catch ex As Exception
                                        WriteMon("Error", "Failed to process Energy GraphData Stat : " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                                        period = 0
                                        cost = 0
                                    End Try
                                Case Else
                                    Try
                                        ' A NULL sum (no matching rows) makes Math.Round throw
                                        ' here, so the empty Catch leaves period and cost at 0.
                                        period = Math.Round(reader.Item("Usage"), 1)
                                        cost = Math.Round(reader.Item("Cost"), 2)
                                    Catch ex As Exception
                                    End Try
                            End Select
                            ' Usage is the key and cost the value, so callers read the single
                            ' entry rather than look up by key.
                            GraphData.Add(period, cost)
                        Loop
                        reader.Close()
                    Else
                        GraphData.Add(0, 0)
                        reader.Close()
                    End If
                Catch ex As Exception
                    ' Any failure, including an invalid Month, is logged and reported as a (0, 0)
                    ' entry rather than an empty list.
                    WriteMon("Error", "Failed to retrieve Energy GraphData Stat : " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                    GraphData.Add(0, 0)
                Finally
                    command.Dispose()
                    DBc.Close()
                    DBc.Dispose()
                End Try
            End SyncLock
            Return GraphData
        End Function

        ''' <summary>
        ''' Returns every graph definition linked to the primary graph ID through LinkedGraphs, or
        ''' Nothing if no connection can be opened. No match gives an empty list.
        ''' </summary>
        Public Function GetLinkedGraphData(ID As Integer) As List(Of EnergyAPIModule.EnergyGraphData)
            Dim DBc As SQLiteConnection = Nothing
            Dim command As SQLiteCommand = Nothing
            Dim reader As SQLiteDataReader = Nothing
            Dim SQL As String
            Dim GraphDataS As New List(Of EnergyAPIModule.EnergyGraphData)
            Dim GraphData As EnergyAPIModule.EnergyGraphData
            Dim dt As String = ""
            Dim spoint As Integer = 0
            SyncLock DBLock
                DBc = GetConnectionADODB(DBOpenMode.Read)
                If DBc Is Nothing Then Return Nothing
                Try
                    ' ID is an Integer, so concatenating it yields only digits.
                    SQL = "SELECT GraphData.* FROM GraphData INNER JOIN LinkedGraphs ON LinkedGraphs.LinkedID = GraphData.ID WHERE LinkedGraphs.PrimaryID = " & ID
                    command = DBc.CreateCommand()
                    command.CommandText = SQL
                    reader = command.ExecuteReader()
                    If reader.HasRows Then
                        Do While reader.Read()
                            GraphData = New EnergyAPIModule.EnergyGraphData
                            GraphData.ID = reader.Item("ID")
                            GraphData.Name = reader.Item("Name")
                            GraphData.Type = reader.Item("Type")
                            GraphData.Interval = reader.Item("Interval")
                            ' The start and end dates are read by column position 4 and 5 as text,
                            ' so the GraphData column order must keep them there; an empty string
                            ' leaves the date at its default.
                            dt = reader.GetString(4).ToString
                            If dt <> "" Then GraphData.StartDate = CDate(dt)
                            dt = reader.GetString(5).ToString
                            If dt <> "" Then GraphData.EndDate = CDate(dt)
                            GraphData.GoBack = reader.Item("GoBack")
                            GraphData.gbInterval = reader.Item("gbInterval")
                            GraphData.Timespan = reader.Item("Timespan")
                            GraphData.tsInterval = reader.Item("tsInterval")
                            GraphData.FirstOf = reader.Item("FirstOf")
                            GraphData.DynamicCalc = reader.Item("DynamicCalc")
                            GraphData.dvRefs = reader.Item("dvRefs")
                            GraphData.Width = reader.Item("Width")
                            GraphData.Height = reader.Item("Height")
                            GraphData.MobileWidth = reader.Item("MobileWidth")
                            GraphData.MobileHeight = reader.Item("MobileHeight")
                            GraphData.DefaultGraph = reader.Item("DefaultGraph")
                            GraphData.YAxis = reader.Item("YAxis")
                            GraphDataS.Add(GraphData)
                        Loop
                        reader.Close()
                    Else
                        reader.Close()
                    End If
                Catch ex As Exception
                    ' After an error the list still holds whatever rows were read before it, so
                    ' callers can receive a partial result.
                    WriteMon("Error", "Failed to retrieve Energy GraphData : " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                Finally
                    command.Dispose()
                    DBc.Close()
                    DBc.Dispose()
                End Try
            End SyncLock
            Return GraphDataS
        End Function


        ''' <summary>
        ''' Runs any statement on a read-write connection and returns the rows it produced, or an
        ''' empty table for statements that return nothing or fail. It returns Nothing only when no
        ''' connection can be opened.
        ''' </summary>
        Public Function ProcessSQL(SQL As String) As DataTable
            Dim dt As New DataTable
            Dim reader As SQLiteDataReader = Nothing
            Dim DBc As SQLiteConnection = Nothing
            Dim command As SQLiteCommand = Nothing
            SyncLock DBLock
                Try
                    DBc = GetConnectionADODB(DBOpenMode.ReadWrite)
                    If DBc Is Nothing Then Return Nothing
                    command = DBc.CreateCommand()
                    Dim getData As Boolean = True
                    ' getData is always True, so this tests whether the text contains "SELECT";
                    ' InStr here is case-sensitive, so lowercase "select" takes the
                    ' ExecuteNonQuery path.
                    If getData = (InStr(SQL, "SELECT") > 0) Then
                        command.CommandText = SQL
                        reader = command.ExecuteReader()
                        dt.Load(reader)
                        reader.Close()
                    Else
                        command.CommandText = SQL
                        command.ExecuteNonQuery()
                    End If
                Catch ex As Exception
                    ' The failing SQL text is included in the log entry, and the caller still gets
                    ' the table, empty or partly loaded.
                    WriteMon("Error", "Failed to process SQL : " & ex.Message & " : " & SQL, "", 0, "HomeSeer", 0, True, 0, 0)
                Finally
                    If command IsNot Nothing Then command.Dispose()
                    If DBc IsNot Nothing Then
                        DBc.Close()
                        DBc.Dispose()
                    End If
                End Try
            End SyncLock
            Return dt
        End Function

        ''' <summary>
        ''' Deletes every row from Energy and EnergyData together.
        ''' </summary>
        Public Sub ClearEnergyData()
            Dim dt As New DataTable
            Dim reader As SQLiteDataReader = Nothing
            Dim DBc As SQLiteConnection = Nothing
            Dim command As SQLiteCommand = Nothing
            Dim trans As SQLiteTransaction = Nothing
            Dim SQL As String
            SyncLock DBLock
                Try
                    DBc = GetConnectionADODB(DBOpenMode.ReadWrite)
                    If DBc Is Nothing Then Exit Sub
                    ' Both deletes run inside one transaction; if either fails, Commit is never
                    ' reached and the uncommitted work is discarded when the connection closes, so
                    ' neither table is left half-cleared.
                    trans = DBc.BeginTransaction
                    SQL = "DELETE FROM Energy"
                    command = DBc.CreateCommand()
                    command.CommandText = SQL
                    command.ExecuteNonQuery()
                    SQL = "DELETE FROM EnergyData"
                    command.Dispose()
                    command = DBc.CreateCommand()
                    command.CommandText = SQL
                    command.ExecuteNonQuery()
                    trans.Commit()
                Catch ex As Exception
                    WriteMon("Error", "Failed to delete records from Energy Database : " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                Finally
                    If command IsNot Nothing Then command.Dispose()
                    If DBc IsNot Nothing Then
                        DBc.Close()
                        DBc.Dispose()
                    End If
                End Try
            End SyncLock
        End Sub

    End Class

End Namespace
