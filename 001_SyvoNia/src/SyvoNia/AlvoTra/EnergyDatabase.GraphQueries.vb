' Reads and writes the graph configuration of the energy database and builds usage and cost
' figures from its EnergyData table. Each public query method follows the same pattern: take
' DBLock, open a connection through GetConnectionADODB, run one SQL statement, copy the rows into
' a list, then log any failure through WriteMon and close the connection in Finally.
' SaveDefaultGraphData differs because it uses a connection supplied by the caller. It seeds the
' GraphData, Graphs and LinkedGraphs rows that GetGraphIDs, both GetGraphDataIDs overloads and
' SetDefaultGraph later read or change. GetGraphStats builds one UNION ALL query covering several
' time frames and turns its rows into rounded or projected usage and cost pairs.
Imports System.Data.SQLite
Imports System.Web
Imports Scheduler

Namespace SyvoNia.AlvoTra
Partial Friend Class EnergyDatabase

#Region "Energy Graphs"

    ''' <summary>
    ''' Returns a SortedList of Graphs, sorted by default bit and ID number
    ''' </summary>
    ''' <returns>SortedList(Of Integer, String)</returns>
    Public Function GetGraphIDs(Optional ByVal IncludeHidden As Boolean = False) As SortedList(Of Integer, String)

        Dim sql As String
        Dim dbCmd As SQLiteCommand = Nothing
        Dim rs As SQLiteDataReader = Nothing
        Dim dbConn As SQLiteConnection = Nothing
        ' Maps each graph ID to its Name. Because it is keyed by ID, callers look names up by ID
        ' rather than by position.
        Dim colList As New SortedList(Of Integer, String)

        ' DBLock serializes every method here that takes it, so only one of them uses the database
        ' at a time. Returning from inside SyncLock still releases the lock.
        SyncLock DBLock
            dbConn = GetConnectionADODB(DBOpenMode.Read)

            ' A missing connection returns Nothing, while a query failure returns the list as
            ' filled so far. Callers can therefore tell "no database" apart from "no rows".
            If dbConn Is Nothing Then Return Nothing

            Try

                sql = "SELECT Name, ID FROM Graphs "
                ' With IncludeHidden left False, rows whose IsVisible is not 1 are skipped.
                ' SaveDefaultGraphData creates every Graphs row with IsVisible=1.
                If Not IncludeHidden Then sql += "WHERE IsVisible=1 "

                ' The SortedList orders its entries by key. Enumerating colList therefore yields
                ' ascending ID whatever order SQLite returns, and the DefaultGraph ordering
                ' affects only the order in which rows are added.
                sql += "ORDER BY DefaultGraph DESC, ID"

                dbCmd = dbConn.CreateCommand
                dbCmd.CommandText = sql

                rs = dbCmd.ExecuteReader
                If rs.HasRows Then
                    Do While rs.Read
                        ' SortedList.Add throws on a repeated key. That would stop the loop in the
                        ' Catch below, leaving only the rows read before it.
                        colList.Add(CInt(rs("ID")), CStr(rs("Name")))
                    Loop
                    rs.Close()
                Else
                    rs.Close()
                End If

            Catch ex As Exception
                ' The exception is logged and not rethrown, so a failed read returns a partial or
                ' empty list instead of Nothing.
                WriteMon("Error", "Failed to retrieve Energy Graph IDs : " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Finally
                ' The connection is closed and disposed on every path, so no open connection
                ' outlives the call.
                dbCmd.Dispose()

                dbConn.Close()
                dbConn.Dispose()
            End Try

            Return colList

        End SyncLock

    End Function

    ''' <summary>
    ''' Retrieves a list of the IDs of available graph data sets stored in GraphData.
    ''' </summary>
    ''' <returns></returns>
    Public Function GetGraphDataIDs(Optional ByVal IncludeHidden As Boolean = False) As SortedList(Of Integer, String)

        Dim sql As String
        Dim dbCmd As SQLiteCommand = Nothing
        Dim rs As SQLiteDataReader = Nothing
        Dim dbConn As SQLiteConnection = Nothing
        ' Same shape as GetGraphIDs but reads the GraphData table. In SaveDefaultGraphData only
        ' the first two GraphData rows get IsVisible=1, so by default this returns just those two
        ' unless IncludeHidden is True.
        Dim colList As New SortedList(Of Integer, String)

        SyncLock DBLock
            dbConn = GetConnectionADODB(DBOpenMode.Read)

            If dbConn Is Nothing Then Return Nothing

            Try

                sql = "SELECT Name, ID FROM GraphData "
                If Not IncludeHidden Then sql += "WHERE IsVisible=1 "

                ' GraphData has its own DefaultGraph column. As in GetGraphIDs, the SortedList
                ' re-sorts the result by ID.
                sql += "ORDER BY DefaultGraph DESC, ID"

                dbCmd = dbConn.CreateCommand
                dbCmd.CommandText = sql

                rs = dbCmd.ExecuteReader
                If rs.HasRows Then
                    Do While rs.Read
                        colList.Add(CInt(rs("ID")), CStr(rs("Name")))
                    Loop
                    rs.Close()
                Else
                    rs.Close()
                End If

            Catch ex As Exception
                WriteMon("Error", "Failed to retrieve Energy GraphData IDs : " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Finally
                dbCmd.Dispose()

                dbConn.Close()
                dbConn.Dispose()
            End Try

            Return colList

        End SyncLock

    End Function

    ''' <summary>
    ''' Retrieve a list of linked/secondary Graph IDs for a comparison graph
    ''' </summary>
    ''' <param name="ID">ID of the Primary/parent graph</param>
    ''' <returns>List(Of Integer) with the IDs of Secondary/child graphs</returns>
    Public Function GetGraphDataIDs(ByVal ID As Integer) As List(Of Integer)

        Dim sql As String
        Dim dbCmd As SQLiteCommand = Nothing
        Dim rs As SQLiteDataReader = Nothing
        Dim dbConn As SQLiteConnection = Nothing
        ' Returns the GraphData IDs attached to one Graphs row through LinkedGraphs.
        ' SaveDefaultGraphData links one ID for single graphs and two for the comparison graphs.
        Dim graphList As New List(Of Integer)

        SyncLock DBLock
            dbConn = GetConnectionADODB(DBOpenMode.Read)

            If dbConn Is Nothing Then Return Nothing

            Try

                ' ID is an Integer, so the concatenated text is only an optional sign and digits.
                ' An ID with no LinkedGraphs rows yields an empty list.
                sql = "SELECT LinkedID FROM LinkedGraphs WHERE PrimaryID=" & ID

                dbCmd = dbConn.CreateCommand
                dbCmd.CommandText = sql

                rs = dbCmd.ExecuteReader
                If rs.HasRows Then
                    Do While rs.Read()
                        graphList.Add(CInt(rs("LinkedID")))
                    Loop
                    rs.Close()
                Else
                    rs.Close()
                End If

            Catch ex As Exception
                WriteMon("Error", "Failed to retrieve Energy GraphData IDs : " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Finally
                dbCmd.Dispose()

                dbConn.Close()
                dbConn.Dispose()
            End Try

            ' The list follows the reader's row order, since no ORDER BY is given and a List does
            ' not sort.
            Return graphList

        End SyncLock

    End Function

    ''' <summary>
    ''' This returns the number of unique references in EnergyData between the start and end dates
    ''' </summary>
    ''' <param name="StartDate">formatted date as a string, eg: "23/12/2010 23:56:44"</param>
    ''' <param name="EndDate">formatted date as a string, eg: "23/12/2010 23:56:44"</param>
    ''' <returns>int</returns>
    Public Function GetEnergyRefs(ByVal StartDate As String, ByVal EndDate As String) As Integer

        Dim sql As String
        Dim dbCmd As SQLiteCommand = Nothing
        Dim rs As SQLiteDataReader = Nothing
        Dim dbConn As SQLiteConnection = Nothing
        ' Stays 0 when the connection is missing, the dates fail to parse, or the query fails.
        Dim total As Integer = 0

        SyncLock DBLock
            dbConn = GetConnectionADODB(DBOpenMode.Read)

            If dbConn Is Nothing Then Return 0

            Try

                sql = "SELECT Count(DISTINCT(dvref)) as Total FROM EnergyData "
                ' CDate parses the incoming strings with the current culture. They are then
                ' rewritten as yyyy-MM-dd HH:mm:ss so SQLite's text comparison orders them
                ' chronologically. The bounds are strict, so a row starting exactly at StartDate
                ' or ending exactly at EndDate is not counted.
                sql += "where Amount_Start > '" & CDate(StartDate).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' AND Amount_End < '" & CDate(EndDate).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"

                dbCmd = dbConn.CreateCommand
                dbCmd.CommandText = sql

                rs = dbCmd.ExecuteReader
                If rs.HasRows Then
                    Do While rs.Read
                        ' COUNT(DISTINCT) returns exactly one row, so the loop runs once and total
                        ' takes that value.
                        total = CInt(rs("Total"))
                    Loop
                    rs.Close()
                Else
                    rs.Close()
                End If

            Catch ex As Exception
                WriteMon("Error", "Failed to retrieve Energy Data in GetEnergyRefs : " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Finally
                dbCmd.Dispose()

                dbConn.Close()
                dbConn.Dispose()
            End Try

            Return total

        End SyncLock

    End Function

    ''' <summary>
    ''' This returns a list of unique device references and names
    ''' </summary>
    ''' <returns></returns>
    Public Function GetEnergyRefs(Optional ByVal GetParentRefs As Boolean = False) As SortedList(Of Integer, String)

        Dim sql As String
        Dim dbCmd As SQLiteCommand = Nothing
        Dim rs As SQLiteDataReader = Nothing
        Dim dbConn As SQLiteConnection = Nothing
        ' Maps each dvRef to a "Location-Location2-name" label built in SQL with the || operator.
        Dim colDevRefs As New SortedList(Of Integer, String) '1 = DeviceName

        SyncLock DBLock
            dbConn = GetConnectionADODB(DBOpenMode.Read)

            If dbConn Is Nothing Then Return Nothing

            Try

                ' DISTINCT applies to the pair of dvRef and FullName. This matters in the joined
                ' branch, where a device with many EnergyData rows would otherwise appear once per
                ' row.
                sql = "SELECT DISTINCT Energy.dvRef, Location || '-' || Location2 || '-' || name AS FullName FROM Energy "
                If GetParentRefs Then
                    ' In the parent branch devices are filtered by EnergyType and EnergyData is
                    ' not consulted. In the other branch only devices that have at least one
                    ' EnergyData row are returned.
                    sql += "WHERE EnergyType = " & 98
                Else
                    sql += "INNER JOIN [EnergyData] ON Energy.dvRef = EnergyData.dvRef "
                End If

                dbCmd = dbConn.CreateCommand
                dbCmd.CommandText = sql

                rs = dbCmd.ExecuteReader
                If rs.HasRows Then
                    Do While rs.Read
                        ' dvRef becomes the key, so the result is enumerated in ascending device
                        ' reference order.
                        colDevRefs.Add(CInt(rs("dvRef")), CStr(rs("FullName")))
                    Loop
                    rs.Close()
                Else
                    rs.Close()
                End If

            Catch ex As Exception
                WriteMon("Error", "Failed to retrieve Energy Data in GetEnergyRefs : " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Finally
                dbCmd.Dispose()

                dbConn.Close()
                dbConn.Dispose()
            End Try

            Return colDevRefs

        End SyncLock

    End Function

    ''' <summary>
    ''' This returns a list of unique device references and names
    ''' </summary>
    ''' <returns></returns>
    Public Function GetEnergyRefs(ByVal ParentRefs As String) As SortedList(Of Integer, String)

        Dim sql As String = ""
        Dim dbCmd As SQLiteCommand = Nothing
        Dim rs As SQLiteDataReader = Nothing
        Dim dbConn As SQLiteConnection = Nothing
        Dim colDevRefs As New SortedList(Of Integer, String) '1 = DeviceName

        SyncLock DBLock
            dbConn = GetConnectionADODB(DBOpenMode.Read)

            If dbConn Is Nothing Then Return Nothing

            Try

                ' The caller's comma separated text is rebuilt from its whole numbers only, and
                ' the same list is used in both IN clauses.
                Dim safeRefs As String = ToSafeRefList(ParentRefs)
                sql = "SELECT DISTINCT Energy.dvRef, Location || '-' || Location2 || '-' || name AS FullName FROM Energy "
                ' Matches the listed devices themselves and every device whose ParentRef is one of
                ' them. Passing "10" returns device 10 together with its children.
                sql += "WHERE (ParentRef IN (" & safeRefs & ")) OR (dvRef IN (" & safeRefs & "))"

                dbCmd = dbConn.CreateCommand
                dbCmd.CommandText = sql

                rs = dbCmd.ExecuteReader
                If rs.HasRows Then
                    Do While rs.Read
                        colDevRefs.Add(CInt(rs("dvRef")), CStr(rs("FullName")))
                    Loop
                    rs.Close()
                Else
                    rs.Close()
                End If

            Catch ex As Exception
                ' The generated SQL is appended to the log message so the exact statement can be
                ' read after a failure.
                WriteMon("Error", "Failed to retrieve Energy Data in GetEnergyRefs2 : " & ex.Message & ": " & sql, "", 0, "HomeSeer", 0, True, 0, 0)
            Finally
                dbCmd.Dispose()

                dbConn.Close()
                dbConn.Dispose()
            End Try

            Return colDevRefs

        End SyncLock

    End Function

    ''' <summary>
    ''' Rebuilds a comma separated list of device references from its whole numbers only.
    ''' </summary>
    Private Shared Function ToSafeRefList(ByVal refs As String) As String
        ' Converts comma separated text to a list of integers and back. For example, " 1, 5,abc,
        ' 012" gives "1,5,12": the blank-padded entries are trimmed, "abc" is dropped, and "012"
        ' is reformatted as 12.
        Dim safeRefs As New List(Of String)
        ' Nothing gives an empty string, as does input with no parsable entries, because
        ' String.Join over an empty list is empty.
        If refs Is Nothing Then Return ""
        For Each item As String In refs.Split(","c)
            Dim refValue As Integer
            If Integer.TryParse(item.Trim, refValue) Then
                ' InvariantCulture keeps the output to plain digits and a leading minus sign,
                ' whatever the user's number format.
                safeRefs.Add(refValue.ToString(System.Globalization.CultureInfo.InvariantCulture))
            End If
        Next
        Return String.Join(",", safeRefs)
    End Function

    ''' <summary>
    ''' Seeds the default graph set on a connection the caller opens and keeps: eight GraphData
    ''' rows, then nine Graphs rows, each linked to one or two GraphData rows through LinkedGraphs.
    ''' No lock, transaction, Close or Dispose is applied to aConn here.
    ''' </summary>
    Public Sub SaveDefaultGraphData(ByRef aConn As SQLiteConnection)
        Dim sql, sqlVals As String, sqlFields() As String
        Dim dbcmd As SQLiteCommand = Nothing
        Dim rs As SQLiteDataReader = Nothing
        Dim firstID As Integer
        Dim gdIDs(7) As Integer, graphDataIDs() As Integer
        Dim graphID As Integer = 0
        Dim i As Integer, z As Integer
        Dim sCurrency As String

        ' The currency symbol of the current culture is used only in the first Graphs name. The
        ' first GraphData name keeps a literal '$'.
        Dim userCultureInformation As New System.Globalization.CultureInfo(System.Globalization.CultureInfo.CurrentCulture.Name)
        sCurrency = userCultureInformation.NumberFormat.CurrencySymbol

        Try
            'Create new graphdata
            '''''''''''''''''Type = 1: rolling graph, 2 = fixed interval graph
            '''''''''''''''''Interval: 1=hours,2-days,3=months,4=years
            '''''''''''''''gbInterval: goBack by x hours/days/months?
            ''''''''''''''tsInterval: timespan x hours/days/months?
            '''''''''''''FirstOf=1 means display as hours rather than just hour,minute (1 min grouping)
            sqlVals = "INSERT INTO GraphData (Name,Type,Interval,StartDate,EndDate,GoBack,gbInterval,Timespan,tsInterval,FirstOf,DynamicCalc,dvRefs,Width,Height,MobileWidth,MobileHeight,DefaultGraph,YAxis,IsLocked,IsVisible) VALUES ("
            ' Each "This"/"Last" pair differs only in GoBack (0 versus 1) and the last four flags.
            ' The first two rows carry DefaultGraph=1 and IsVisible=1, and the rest are hidden.
            ReDim sqlFields(7)
            sqlFields(0) = "'Today $',1,1,'','',0,2,1,2,1,1,'',950,300,300,200,1,1,1,1);"
            sqlFields(1) = "'Today',1,1,'','',0,2,1,2,1,1,'',950,300,300,200,1,0,1,1);"
            sqlFields(2) = "'Yesterday',1,1,'','',1,2,1,2,1,1,'',950,300,300,200,0,0,1,0);"
            sqlFields(3) = "'This Week',1,2,'','',0,3,1,3,1,1,'',950,300,300,200,0,0,1,0);"
            sqlFields(4) = "'Last Week',1,2,'','',1,3,1,3,1,1,'',950,300,300,200,0,0,1,0);"
            sqlFields(5) = "'This Month',1,2,'','',0,4,1,4,1,1,'',950,300,300,200,0,0,1,0);"
            sqlFields(6) = "'Last Month',1,2,'','',1,4,1,4,1,1,'',950,300,300,200,0,0,1,0);"
            sqlFields(7) = "'This Year',1,4,'','',0,6,1,6,1,1,'',950,300,300,200,0,0,1,0);"
            ' After each insert, MAX(ID) is read back as that row's ID. gdIDs(z) thus keeps the
            ' same index as sqlFields(z), which the Select Case below depends on.
            For z = 0 To sqlFields.GetUpperBound(0)
                dbcmd = aConn.CreateCommand
                dbcmd.CommandText = sqlVals & sqlFields(z)
                dbcmd.ExecuteNonQuery()

                ' This relies on the row just inserted holding the highest ID in GraphData.
                sql = "SELECT MAX(ID) as NewID FROM GraphData"
                dbcmd = aConn.CreateCommand
                dbcmd.CommandText = sql

                rs = dbcmd.ExecuteReader
                If rs.HasRows Then
                    rs.Read()

                    gdIDs(z) = CInt(rs("NewID"))
                    rs.Close()
                Else
                    rs.Close()
                End If

                If z = 0 Then
                    firstID = gdIDs(z)
                End If
            Next z

            'Create new graphs
            sqlVals = "INSERT INTO Graphs (Name,DefaultGraph,IsLocked,IsVisible,MultiLayered,dvrefs) VALUES ("
            ' Nine graphs are created, all locked and visible. Only the first is marked as the
            ' default, and the three "v." graphs set MultiLayered=1.
            ReDim sqlFields(8)
            sqlFields(0) = "'Today " & sCurrency & "',1,1,1,0,'');"
            sqlFields(1) = "'Today KWH',0,1,1,0,'');"
            sqlFields(2) = "'Yesterday',0,1,1,0,'');"
            sqlFields(3) = "'This Week',0,1,1,0,'');"
            sqlFields(4) = "'This Month',0,1,1,0,'');"
            sqlFields(5) = "'Today v. Yesterday',0,1,1,1,'');"
            sqlFields(6) = "'This Week v. Last Week',0,1,1,1,'');"
            sqlFields(7) = "'This Month v. Last Month',0,1,1,1,'');"
            sqlFields(8) = "'This Year',0,1,1,0,'');"
            ' graphID receives each new Graphs ID the same way. If the MAX query returns no row,
            ' that graph gets no LinkedGraphs rows.
            For z = 0 To sqlFields.GetUpperBound(0)
                dbcmd = aConn.CreateCommand
                dbcmd.CommandText = sqlVals & sqlFields(z)
                dbcmd.ExecuteNonQuery()

                sql = "SELECT MAX(ID) as NewID FROM Graphs"
                dbcmd = aConn.CreateCommand
                dbcmd.CommandText = sql
                rs = dbcmd.ExecuteReader
                If rs.HasRows Then
                    rs.Read()
                    graphID = CInt(rs("NewID"))
                    rs.Close()

                    ' Maps each graph index to the GraphData indexes it shows: 0→0, 1→1, 2→2, 3→3,
                    ' 4→5, 5→1 and 2, 6→3 and 4, 7→5 and 6, 8→7.
                    Select Case z
                        Case 0
                            ReDim graphDataIDs(0)
                            graphDataIDs(0) = gdIDs(0)
                        Case 1
                            ReDim graphDataIDs(0)
                            graphDataIDs(0) = gdIDs(1)
                        Case 2
                            ReDim graphDataIDs(0)
                            graphDataIDs(0) = gdIDs(2)
                        Case 3
                            ReDim graphDataIDs(0)
                            graphDataIDs(0) = gdIDs(3)
                        Case 4
                            ReDim graphDataIDs(0)
                            ' The "This Month" graph is linked to the sixth GraphData row ('This
                            ' Month'), not the fifth ('Last Week'). 'Last Week' and 'Last Month'
                            ' are reached only through the comparison graphs.
                            graphDataIDs(0) = gdIDs(5)
                        Case 5
                            'First Let's create some comparison graphs for today/yesterday
                            ReDim graphDataIDs(1)
                            graphDataIDs(0) = gdIDs(1)
                            graphDataIDs(1) = gdIDs(2)
                        Case 6
                            'This week v. last week
                            ReDim graphDataIDs(1)
                            graphDataIDs(0) = gdIDs(3)
                            graphDataIDs(1) = gdIDs(4)
                        Case 7
                            'This month v. last month
                            ReDim graphDataIDs(1)
                            graphDataIDs(0) = gdIDs(5)
                            graphDataIDs(1) = gdIDs(6)
                        Case Else
                            'This year
                            ReDim graphDataIDs(0)
                            graphDataIDs(0) = gdIDs(7)
                    End Select

                    'Add keys/values to the database.
                    For i = 0 To graphDataIDs.GetUpperBound(0)
                        ' One LinkedGraphs row is written per GraphData ID. For a comparison graph
                        ' such as "Today v. Yesterday", that is two rows sharing one PrimaryID.
                        sql = "INSERT INTO LinkedGraphs (PrimaryID,LinkedID) VALUES (" & graphID & "," & graphDataIDs(i) & ")"
                        dbcmd = aConn.CreateCommand
                        dbcmd.CommandText = sql
                        dbcmd.ExecuteNonQuery()
                    Next i
                Else
                    rs.Close()
                End If
            Next z

        Catch ex As Exception
            ' The error is logged and not rethrown. Rows inserted before the failure remain unless
            ' the caller has wrapped the call in a transaction.
            WriteMon("ERROR", "Error in SaveDefaultGraphData:" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        Finally
            dbcmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Clears DefaultGraph on every Graphs row, then, when SetNewDefault is True, sets it on the
    ''' row with the given ID. At most one default remains.
    ''' </summary>
    Public Sub SetDefaultGraph(ByVal ID As Integer, Optional ByVal SetNewDefault As Boolean = True)

        Dim sql As String
        Dim dbCmd As SQLiteCommand = Nothing
        Dim dbConn As SQLiteConnection = Nothing

        SyncLock DBLock
            Try

                dbConn = GetConnectionADODB(DBOpenMode.ReadWrite)
                If dbConn Is Nothing Then Exit Sub

                ' This runs first so the later update leaves a single default. Passing
                ' SetNewDefault False leaves no default at all.
                sql = "UPDATE Graphs SET DefaultGraph = 0"
                dbCmd = dbConn.CreateCommand
                dbCmd.CommandText = sql
                dbCmd.ExecuteNonQuery()

                If SetNewDefault Then
                    ' An ID with no matching row updates nothing, so the table is left with no
                    ' default graph.
                    sql = "UPDATE Graphs SET DefaultGraph = 1 WHERE ID = " & ID
                    dbCmd = dbConn.CreateCommand
                    dbCmd.CommandText = sql
                    dbCmd.ExecuteNonQuery()
                End If

            Catch ex As Exception
                ' The two updates are separate statements with no transaction. A failure in the
                ' second leaves every DefaultGraph at 0.
                WriteMon("ERROR", "Error in SetDefaultGraphData:" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Finally
                If dbCmd IsNot Nothing Then dbCmd.Dispose()

                If dbConn IsNot Nothing Then
                    dbConn.Close()
                    dbConn.Dispose()
                End If
            End Try
        End SyncLock

    End Sub

    ''' <summary>
    ''' Returns a string of stats for the given time frames.
    ''' </summary>
    ''' <param name="stats"></param>
    ''' <param name="dvRefs">Optional value to return stats for only particular devices. Format is 1,5,12,23</param>
    ''' <returns>Array of strings: rows = stats in the requested order, cols = usage (0) and cost (1)</returns>
    Public Function GetGraphStats(ByVal stats As List(Of eGraphStat), Optional ByVal dvRefs As String = "", Optional ByVal Month As Integer = 1) As String(,)

        ' Works out a date range per requested stat, combines one SELECT per stat with UNION ALL,
        ' then rounds each result or projects it to the end of its period. The result is returned
        ' as text in a rows-by-two array.
        Dim sql As String
        Dim dbCmd As SQLiteCommand = Nothing
        Dim rs As SQLiteDataReader = Nothing
        Dim dbConn As SQLiteConnection = Nothing
        ' Rows 0 to 4 hold results in the order they are read. Column 0 holds usage and column 1
        ' holds cost, both stored as strings.
        Dim statsArray(4, 1) As String '0 = Usage, 1 = Cost
        Dim dtStartDate, dtEndDate As Date
        Dim sStartDate, sEndDate As String
        Dim dUsage As Double
        Dim fCost As Single
        Dim minUsage As Single = 0
        Dim minCost As Single = 0
        Dim nProcDate As Integer = 0
        Dim nSamplesRemaining As Integer = 0
        Dim stat As eGraphStat
        Dim i As Integer = 0

        ' These two patterns format the range labels placed in the SQL. CDate later parses those
        ' labels back with the same culture when projecting.
        Dim userCultureInformation As New System.Globalization.CultureInfo(System.Globalization.CultureInfo.CurrentCulture.Name)
        Dim sDateFmt As String = userCultureInformation.DateTimeFormat.ShortDatePattern
        Dim sTimeFmt As String = userCultureInformation.DateTimeFormat.LongTimePattern
        'This algorithm generates the start and end dates over the full length of the stat time frames being requested,
        'relative to "Now" (rounded down to the hour), which is the best overall fixed marker for all stat time frames.
        'It then reads the stats back, processing for projected values and rounding.

        Dim dtRoundedNow As Date
        Try

            dbConn = GetConnectionADODB(DBOpenMode.Read)
            If dbConn Is Nothing Then Return Nothing

            sql = ""
            ' Now is captured once, so every stat and every projection measures from the same
            ' instant.
            Dim dtNow As Date = Now

            dtEndDate = dtNow
            'Round the end time down to just get this hours stats. (2am to 2:59am) This is important so projected values match up properly.
            'Note that we generate an actual datetime and then a string because using the formatting gets the param ordered incorrectly,
            'but using this var it works correctly.
            dtEndDate = DateAdd(DateInterval.Second, -dtEndDate.Second, dtEndDate)
            ' Drops the minutes and seconds. At 14:37:22, for example, dtRoundedNow becomes
            ' 14:00:00, and every range below is computed from that value.
            dtEndDate = DateAdd(DateInterval.Minute, -dtEndDate.Minute, dtEndDate)

            dtRoundedNow = dtEndDate

            For Each stat In stats
                ' Every stat starts from the same rounded time, because the cases below overwrite
                ' dtEndDate.
                dtEndDate = dtRoundedNow
                'Next, calculate the start date based on the specified Stat timeframe
                Select Case stat
                    ' From here on, dtEndDate holds the lower bound of the range and dtStartDate
                    ' the upper bound. With a rounded time of 14:00:00, LastHour covers 13:00:00
                    ' to 13:59:59.
                    Case EnergyDatabase.eGraphStat.LastHour
                        dtStartDate = DateAdd(DateInterval.Second, -1, dtEndDate)
                        dtEndDate = DateAdd(DateInterval.Hour, -1, dtEndDate)
                    Case EnergyDatabase.eGraphStat.Today, EnergyDatabase.eGraphStat.ProjectedDay
                        ' Subtracting the hour gives midnight, because minutes and seconds are
                        ' already zero. At 14:00 the range runs from 00:00:00 to 23:59:59 of the
                        ' same day.
                        dtEndDate = DateAdd(DateInterval.Hour, -dtEndDate.Hour, dtEndDate)
                        dtStartDate = DateAdd(DateInterval.Second, -1, DateAdd(DateInterval.Day, 1, dtEndDate))
                    Case EnergyDatabase.eGraphStat.Yesterday
                        ' .Date yields midnight, and one day back gives the start of yesterday.
                        ' The upper bound is one second before today's midnight.
                        dtEndDate = DateAdd(DateInterval.Day, -1, dtEndDate.Date)
                        dtStartDate = DateAdd(DateInterval.Second, -1, DateAdd(DateInterval.Day, 1, dtEndDate))
                    Case EnergyDatabase.eGraphStat.ThisMonth, EnergyDatabase.eGraphStat.ProjectedMonth
                        ' The lower bound is the first of the month at 00:00:00. The upper bound
                        ' is one second before the first of the next month, so months of any
                        ' length are covered.
                        dtEndDate = New Date(dtEndDate.Year, dtEndDate.Month, 1)
                        dtStartDate = DateAdd(DateInterval.Second, -1, DateAdd(DateInterval.Month, 1, dtEndDate))
                    Case EnergyDatabase.eGraphStat.LastMonth
                        ' The current month's first day is moved back one month, then the same
                        ' one-second-before-next-month rule gives the last second of the previous
                        ' month.
                        dtEndDate = New Date(dtEndDate.Year, dtEndDate.Month, 1)
                        dtEndDate = DateAdd(DateInterval.Month, -1, dtEndDate)
                        dtStartDate = DateAdd(DateInterval.Second, -1, DateAdd(DateInterval.Month, 1, dtEndDate))
                    Case EnergyDatabase.eGraphStat.ThisYear
                        ' Covers 1 January 00:00:00 to 31 December 23:59:59 of the current year.
                        dtEndDate = New Date(dtEndDate.Year, 1, 1)
                        dtStartDate = DateAdd(DateInterval.Second, -1, DateAdd(DateInterval.Year, 1, dtEndDate))
                End Select

                ' The WHERE clause uses the invariant text of the bounds, while the StartDate and
                ' EndDate columns carry culture-formatted labels. The stat number returned with
                ' each row lets the reader pick the projection rule per row.
                sStartDate = dtEndDate.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
                sEndDate = dtStartDate.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)

                'Generate the SQL for all selected stats.

                sql &= "SELECT " & stat.ToInt & " as stat, '" & dtEndDate.ToString(sDateFmt & " " & sTimeFmt) _
                & "' as StartDate, '" & dtStartDate.ToString(sDateFmt & " " & sTimeFmt) _
                & "' as EndDate, Sum(Amount) as Usage, Sum(Amount * Rate) as Cost FROM EnergyData " & _
                "WHERE Amount_Start >= '" & sStartDate & "' AND Amount_End <= '" & sEndDate & "' "

                ' When dvRefs is empty, every device's EnergyData rows are summed.
                If dvRefs <> "" Then
                    'We've requested only stats for particular devices for different power zones.
                    sql &= "AND dvRef IN (" & ToSafeRefList(dvRefs) & ") "
                End If

                ' Each SELECT ends with this 10-character separator, and the Substring below
                ' removes the last one.
                sql &= "UNION ALL "

            Next

            ' With an empty stats list, sql is empty, so Substring throws and the outer Catch
            ' zeroes row 0.
            sql = sql.Substring(0, sql.Length - 10)
            dbCmd = dbConn.CreateCommand
            dbCmd.CommandText = sql

            rs = dbCmd.ExecuteReader
            If rs.HasRows Then
                Do While rs.Read

                    'The following block ensures that no null values are stored
                    dUsage = IIf(IsDBNull(rs("Usage")), 0, rs("Usage"))
                    ' SUM over no matching rows returns NULL, which is replaced with 0 here so the
                    ' arithmetic below stays numeric.
                    fCost = IIf(IsDBNull(rs("Cost")), 0, rs("Cost"))

                    ' For projected stats
                    Select Case rs("stat")

                        ' Projected stats share their ranges with Today and ThisMonth. The usage
                        ' so far is scaled to the whole period.
                        Case EnergyDatabase.eGraphStat.ProjectedDay, EnergyDatabase.eGraphStat.ProjectedMonth
                            'we need to extrapolate forward until the end of the period the data is in.

                            Try

                                ' Minutes elapsed from the range's start to the captured Now. At
                                ' 06:00 for ProjectedDay this is 360, and with 12 of usage the
                                ' per-minute rate is 0.0333.
                                nProcDate = CInt(DateDiff(DateInterval.Minute, CDate(rs("StartDate")), dtNow))
                                If nProcDate > 0 Then
                                    minUsage = dUsage / nProcDate
                                    minCost = fCost / nProcDate

                                    'Here we can work out how many samples are remaining in the date range and extrapolate data to the period's end.
                                    nSamplesRemaining = CInt(DateDiff(DateInterval.Minute, dtNow, CDate(rs("EndDate"))))
                                    ' Continuing that example, 06:00 to 23:59:59 leaves 1079
                                    ' minutes, so usage becomes 12 + 0.0333 × 1079 ≈ 48.0 after
                                    ' rounding to one decimal. Cost follows the same path, rounded
                                    ' to two decimals.
                                    dUsage = Math.Round(dUsage + (minUsage * nSamplesRemaining), 1)
                                    fCost = Math.Round(fCost + (minCost * nSamplesRemaining), 2)
                                Else
                                    ' Zero elapsed minutes would divide by zero, so the projection
                                    ' is reported as 0 instead.
                                    dUsage = 0
                                    fCost = 0
                                End If

                            Catch ex As Exception
                                WriteMon("Error", "Failed to process Energy GraphData Stat : " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                                dUsage = 0
                                fCost = 0
                            End Try
                        Case Else
                            'Non projected stat
                            Try
                                ' Non-projected stats are only rounded: usage to one decimal place
                                ' and cost to two.
                                dUsage = Math.Round(dUsage, 1)
                                fCost = Math.Round(fCost, 2)
                            Catch ex As Exception
                                Dim msg As String = ex.Message
                                dUsage = 0
                                fCost = 0
                            End Try
                    End Select

                    ' i advances once per row read. Results therefore fill rows in read order, not
                    ' by the stat's position in the stats list.
                    statsArray(i, 0) = dUsage
                    statsArray(i, 1) = fCost
                    i += 1
                Loop
                rs.Close()
            Else

                'No rows
                statsArray(0, 0) = 0
                ' With no rows, only row 0 is set to 0, and the other cells remain Nothing.
                statsArray(0, 1) = 0
                rs.Close()
            End If

        Catch ex As Exception
            WriteMon("Error", "Failed to retrieve Energy GraphData Stat : " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            ' Any failure in building or running the query leaves row 0 as zeros. Rows filled
            ' before the failure keep their values.
            statsArray(0, 0) = 0
            statsArray(0, 1) = 0
        Finally
            If dbCmd IsNot Nothing Then dbCmd.Dispose()
            If dbConn IsNot Nothing Then
                dbConn.Close()
                dbConn.Dispose()
            End If
        End Try

        ' The array always has five rows, even when fewer stats were requested.
        Return statsArray

    End Function

#End Region

End Class
End Namespace
