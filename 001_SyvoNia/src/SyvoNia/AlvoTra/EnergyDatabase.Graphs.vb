' Stores and loads energy graph settings and raw energy records in a SQLite database for the
' partial EnergyDatabase class. Graphs rows describe a graph container, GraphData rows describe a
' single data series with its date range, sizes and intervals, and LinkedGraphs rows tie a Graphs
' ID (PrimaryID) to GraphData IDs (LinkedID). Every method takes DBLock, opens its own connection
' through GetConnectionADODB, and closes and disposes it in a Finally block. Errors are caught and
' sent to WriteMon, and the caller gets a neutral result instead: an empty list, 0, Nothing or
' False.
Imports System.Data.SQLite
Imports System.Globalization
Imports HomeSeerAPI

Namespace SyvoNia.AlvoTra
    Partial Friend Class EnergyDatabase

        ''' <summary>
        ''' Runs a caller-built SELECT and turns each row into an EnergyData record. The query must
        ''' return the columns ID, dvRef, Amount, Duration, Rate, UserCode and Direction by name,
        ''' with the start and end times as text at ordinals 4 and 5.
        ''' </summary>
        Private Function GetEnergyDataUtil(sq1 As String) As List(Of EnergyAPIModule.EnergyData)
            Global_Utils.fDEBUG_DATABASE("GetEnergyDataUtil")

            Dim rcdem As New List(Of EnergyAPIModule.EnergyData)

            ' An empty or null query returns the empty list without opening a connection.
            If (Scheduler.Global_Utils.StringIsNullOrEmpty(sq1)) Then Return rcdem

            Dim conn As SQLiteConnection = Nothing
            Dim comm As SQLiteCommand = Nothing
            Dim rs As SQLiteDataReader = Nothing

            Dim rec As EnergyAPIModule.EnergyData
            Dim obj As String = ""

            ' DBLock lets only one of these database methods run at a time, so a read cannot
            ' interleave with a save on another thread.
            SyncLock DBLock

                conn = GetConnectionADODB(DBOpenMode.Read)

                ' When no connection can be opened, the result is the same empty list as for a
                ' query with no rows.
                If (conn Is Nothing) Then Return rcdem

                Try
                    ' The record is created before the loop so the first row has an object to
                    ' fill. Each later row gets a new one after the previous record is added.
                    rec = New EnergyAPIModule.EnergyData(EnergyAPIModule.enumEnergyDirection.Consumed)

                    comm = conn.CreateCommand
                    comm.CommandText = sq1
                    rs = comm.ExecuteReader()
                    If (rs.HasRows) Then
                        While rs.Read
                            rec.ID = CInt(rs.Item("ID"))
                            rec.dvRef = CInt(rs.Item("dvRef"))
                            rec.Amount = CDbl(rs.Item("Amount"))
                            ' Start and end are read by position, not by name, so the query's
                            ' column order matters. The TryParseExact results are ignored, so text
                            ' that does not match yyyy-MM-dd HH:mm:ss is not reported as an error.
                            Date.TryParseExact(rs.GetString(4), "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, rec.Amount_Start)
                            Date.TryParseExact(rs.GetString(5), "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, rec.Amount_End)
                            rec.Duration = CLng(rs.Item("Duration"))
                            rec.Rate = CSng(rs.Item("Rate"))
                            rec.UserCode = CInt(rs.Item("UserCode"))
                            ' The stored integer replaces the Consumed direction given to the
                            ' constructor.
                            rec.Direction = CType(CInt(rs.Item("Direction")), EnergyAPIModule.enumEnergyDirection)

                            rcdem.Add(rec)

                            ' A new record for the next row means no field values carry over from
                            ' the row that was just added.
                            rec = New EnergyAPIModule.EnergyData(EnergyAPIModule.enumEnergyDirection.Consumed)
                        End While
                        rs.Close()
                        Return rcdem
                    Else
                        rs.Close()
                        Return rcdem
                    End If
                Catch ex As Exception
                    ' The failing SQL text is appended to the logged message, so the exact query
                    ' can be seen in the monitor output.
                    Call WriteMon("Error", "(1) Failed to retrieve Energy data records (util) : " & ex.Message & ": " & sq1, "", 0, "HomeSeer", 0, True, 0, 0)
                    ' On any failure the rows read so far are discarded. Callers therefore cannot
                    ' tell a failed query from one that matched nothing.
                    If (Not rcdem Is Nothing) Then
                        rcdem.Clear()
                    End If
                    Return rcdem
                Finally
                    ' The Finally block also runs on the Return paths inside Try. The command and
                    ' connection are released before the lock is given up.
                    comm.Dispose()
                    conn.Close()
                    conn.Dispose()
                End Try

            End SyncLock

        End Function

        ''' <summary>
        ''' Inserts or updates one Graphs row and returns its ID. An ID above zero means update, and
        ''' zero or less means insert. The result is 0 when there is no connection or the save
        ''' fails.
        ''' </summary>
        Public Function SaveGraph(Data As EnergyAPIModule.EnergyGraph) As Integer
            Dim conn As SQLiteConnection = Nothing
            Dim comm As SQLiteCommand = Nothing
            Dim rs As SQLiteDataReader = Nothing

            Dim obj As String
            Dim nID As Integer

            SyncLock DBLock

                conn = GetConnectionADODB(DBOpenMode.ReadWrite)

                If (conn Is Nothing) Then
                    Return 0
                End If

                Try
                    If (Data.ID > 0) Then

                        'update
                        nID = Data.ID
                        obj = "UPDATE Graphs SET "
                        obj = obj & "[Name]=@Name,"
                        ' The flag values are concatenated into the SQL as their text. Only Name
                        ' and dvRefs are passed as bound parameters.
                        obj = obj & "[DefaultGraph]=" & Data.DefaultGraph & ","
                        obj = obj & "[IsLocked]=" & Data.IsLocked & ","
                        obj = obj & "[IsVisible]=" & Data.IsVisible & ","
                        obj = obj & "[MultiLayered]=" & Data.MultiLayered & ","
                        obj = obj & "[dvRefs]=@dvRefs "
                        obj = obj & "WHERE ID = " & Data.ID
                        comm = conn.CreateCommand
                        comm.CommandText = obj
                        ' A Nothing Name or dvRefs is stored as an empty string, so GetGraph's
                        ' CStr reads it back without a DBNull.
                        comm.Parameters.AddWithValue("@Name", If(Data.Name, ""))
                        comm.Parameters.AddWithValue("@dvRefs", If(Data.dvRefs, ""))
                        ' The affected row count is not checked. The update path returns Data.ID
                        ' whether or not a row with that ID exists.
                        comm.ExecuteNonQuery()
                    Else

                        'insert
                        obj = "INSERT INTO Graphs ("
                        obj &= "[Name],"
                        obj &= "[DefaultGraph],"
                        obj &= "[IsLocked],"
                        obj &= "[IsVisible],"
                        obj &= "[MultiLayered],"
                        obj &= "[dvRefs]"
                        obj &= ") VALUES ("
                        obj = obj & "@Name,"
                        obj = obj & Data.DefaultGraph & ","
                        obj = obj & Data.IsLocked & ","
                        obj = obj & Data.IsVisible & ","
                        obj = obj & Data.MultiLayered & ","
                        obj = obj & "@dvRefs"
                        obj &= ")"
                        comm = conn.CreateCommand
                        comm.CommandText = obj
                        comm.Parameters.AddWithValue("@Name", If(Data.Name, ""))
                        comm.Parameters.AddWithValue("@dvRefs", If(Data.dvRefs, ""))
                        comm.ExecuteNonQuery()

                        ' The insert command is disposed before the variable is reused. The
                        ' Finally block only disposes the last command assigned.
                        comm.Dispose()
                        'get maxid
                        obj = "SELECT MAX(ID) as NewID FROM Graphs"

                        ' The new ID is taken as the largest ID in Graphs after the insert. For
                        ' example, rows 1, 2 and 5 followed by an insert that gets ID 6 return 6.
                        comm = conn.CreateCommand
                        comm.CommandText = obj
                        rs = comm.ExecuteReader()
                        If (rs.HasRows) Then
                            rs.Read()
                            nID = CInt(rs.Item("NewID"))
                            rs.Close()
                        Else
                            ' With no row, nID keeps its default of 0, the same value returned on
                            ' failure.
                            rs.Close()
                        End If
                    End If
                Catch ex As Exception
                    Call WriteMon("Error", "Failed to save Energy Graph : " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                    ' A failure on either path returns 0, including an update whose Data.ID was
                    ' positive.
                    nID = 0
                Finally
                    comm.Dispose()
                    conn.Close()
                    conn.Dispose()
                End Try

                Return nID

            End SyncLock

        End Function

        ''' <summary>
        ''' Inserts or updates one GraphData row and returns its ID, following the same rules as
        ''' SaveGraph. It returns 0 on failure, and the update path returns Data.ID.
        ''' </summary>
        Public Function SaveGraphData(Data As EnergyAPIModule.EnergyGraphData) As Integer
            Dim conn As SQLiteConnection = Nothing
            Dim comm As SQLiteCommand = Nothing
            Dim rs As SQLiteDataReader = Nothing

            Dim obj As String
            Dim nID As Integer

            SyncLock DBLock

                conn = GetConnectionADODB(DBOpenMode.ReadWrite)

                If (conn Is Nothing) Then
                    Return 0
                End If

                Try
                    If (Data.ID > 0) Then

                        'update
                        nID = Data.ID
                        obj = "UPDATE GraphData SET "
                        obj = obj & "[Name]=@Name,"
                        ' Enum members are written as their integer values. GetGraphData casts
                        ' these integers back to eGraphType and eGraphInterval.
                        obj = obj & "[Type]=" & CInt(Data.Type).ToString & ","
                        obj = obj & "[Interval]=" & CInt(Data.Interval).ToString & ","
                        ' GetGraphData reads StartDate and EndDate back only in yyyy-MM-dd
                        ' HH:mm:ss form. The text stored here is written in that same form with
                        ' the invariant culture, so both sides agree on that format.
                        obj = obj & "[StartDate]='" & If(Data.StartDate.HasValue, Data.StartDate.Value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture), "") & "',"
                        ' A date without a value is stored as empty text. GetGraphData skips empty
                        ' text and leaves the matching property unset.
                        obj = obj & "[EndDate]='" & If(Data.EndDate.HasValue, Data.EndDate.Value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture), "") & "',"
                        obj = obj & "[GoBack]=" & Data.GoBack & ", "
                        obj = obj & "[gbInterval]=" & CInt(Data.gbInterval).ToString & ","
                        obj = obj & "[Timespan]=" & Data.Timespan & ", "
                        obj = obj & "[tsInterval]=" & CInt(Data.tsInterval).ToString & ","
                        obj = obj & "[FirstOf]=" & Data.FirstOf & ","
                        obj = obj & "[DynamicCalc]=" & Data.DynamicCalc & ","
                        obj = obj & "[dvRefs]=@dvRefs,"
                        obj = obj & "[Width]=" & Data.Width & ","
                        obj = obj & "[Height]=" & Data.Height & ","
                        obj = obj & "[MobileWidth]=" & Data.MobileWidth & ","
                        obj = obj & "[MobileHeight]=" & Data.MobileHeight & ","
                        obj = obj & "[DefaultGraph]=" & Data.DefaultGraph & ","
                        ' The update does not write IsLocked or IsVisible, so those two columns
                        ' keep their stored values. Only the insert sets them.
                        obj = obj & "[YAxis]=" & Data.YAxis & " "
                        obj = obj & "WHERE ID = " & Data.ID
                        comm = conn.CreateCommand
                        comm.CommandText = obj
                        comm.Parameters.AddWithValue("@Name", If(Data.Name, ""))
                        comm.Parameters.AddWithValue("@dvRefs", If(Data.dvRefs, ""))
                        comm.ExecuteNonQuery()
                    Else

                        'insert
                        obj = "INSERT INTO GraphData ("
                        ' The insert column order, read after the ID column, places StartDate at
                        ' ordinal 4 and EndDate at ordinal 5. GetGraphData reads both columns by
                        ' those positions: ID 0, Name 1, Type 2, Interval 3, StartDate 4, EndDate
                        ' 5.
                        obj &= "[Name],"
                        obj &= "[Type],"
                        obj &= "[Interval],"
                        obj &= "[StartDate],"
                        obj &= "[EndDate],"
                        obj &= "[GoBack],"
                        obj &= "[gbInterval],"
                        obj &= "[Timespan],"
                        obj &= "[tsInterval],"
                        obj &= "[FirstOf],"
                        obj &= "[DynamicCalc],"
                        obj &= "[dvRefs],"
                        obj &= "[Width],"
                        obj &= "[Height],"
                        obj &= "[MobileWidth],"
                        obj &= "[MobileHeight],"
                        obj &= "[DefaultGraph],"
                        obj &= "[YAxis],"
                        obj &= "[IsLocked],"
                        obj &= "[IsVisible]"
                        obj &= ") VALUES ("
                        obj = obj & "@Name,"
                        obj = obj & CInt(Data.Type).ToString & ","
                        obj = obj & CInt(Data.Interval).ToString & ","
                        obj = obj & "'" & If(Data.StartDate.HasValue, Data.StartDate.Value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture), "") & "',"
                        obj = obj & "'" & If(Data.EndDate.HasValue, Data.EndDate.Value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture), "") & "',"
                        obj = obj & Data.GoBack & ","
                        obj = obj & CInt(Data.gbInterval).ToString & ","
                        obj = obj & Data.Timespan & ","
                        obj = obj & CInt(Data.tsInterval).ToString & ","
                        obj = obj & Data.FirstOf & ","
                        obj = obj & Data.DynamicCalc & ","
                        obj = obj & "@dvRefs,"
                        obj = obj & Data.Width & ","
                        obj = obj & Data.Height & ","
                        obj = obj & Data.MobileWidth & ","
                        obj = obj & Data.MobileHeight & ","
                        obj = obj & Data.DefaultGraph & ","
                        obj = obj & Data.YAxis & ","
                        obj = obj & Data.IsLocked & ","
                        obj &= Data.IsVisible
                        obj &= ")"
                        comm = conn.CreateCommand
                        comm.CommandText = obj
                        comm.Parameters.AddWithValue("@Name", If(Data.Name, ""))
                        comm.Parameters.AddWithValue("@dvRefs", If(Data.dvRefs, ""))
                        comm.ExecuteNonQuery()

                        ' The insert command is disposed before the same variable holds the
                        ' MAX(ID) query.
                        comm.Dispose()
                        'get maxid
                        obj = "SELECT MAX(ID) as NewID FROM GraphData"

                        comm = conn.CreateCommand
                        comm.CommandText = obj
                        rs = comm.ExecuteReader()
                        If (rs.HasRows) Then
                            rs.Read()
                            ' The largest ID in GraphData becomes the returned ID for the row just
                            ' inserted.
                            nID = CInt(rs.Item("NewID"))
                            rs.Close()
                        Else
                            rs.Close()
                        End If
                    End If
                Catch ex As Exception
                    Call WriteMon("Error", "Failed to save Energy GraphData : " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                    ' Both the update and the insert path return 0 when an exception is caught.
                    nID = 0
                Finally
                    comm.Dispose()
                    conn.Close()
                    conn.Dispose()
                End Try

                Return nID

            End SyncLock

        End Function

        ''' <summary>
        ''' Loads one Graphs row into an EnergyGraph, or returns Nothing when no row matches, no
        ''' connection opens, or the query fails before the object is created.
        ''' </summary>
        Public Function GetGraph(ID As Integer) As EnergyAPIModule.EnergyGraph
            Dim conn As SQLiteConnection = Nothing
            Dim comm As SQLiteCommand = Nothing
            Dim rs As SQLiteDataReader = Nothing

            Dim obj As String
            Dim rcd As EnergyAPIModule.EnergyGraph = Nothing
            Dim sDT As String = ""

            SyncLock DBLock
                conn = GetConnectionADODB(DBOpenMode.Read)

                If (conn Is Nothing) Then
                    Return Nothing
                End If

                Try
                    ' An ID of zero or more selects that row. A negative ID selects the row
                    ' flagged DefaultGraph = 1.
                    If (ID >= 0) Then
                        obj = "SELECT * FROM Graphs WHERE ID=" & ID
                    Else
                        obj = "SELECT * FROM Graphs WHERE DefaultGraph = 1"
                    End If
                    comm = conn.CreateCommand
                    comm.CommandText = obj
                    rs = comm.ExecuteReader()
                    If (rs.HasRows) Then
                        ' Only the first matching row is read. If several rows carry DefaultGraph
                        ' = 1, the rest are ignored.
                        rs.Read()
                        rcd = New EnergyAPIModule.EnergyGraph
                        rcd.ID = CInt(rs.Item("ID"))
                        ' If a column read throws after the object is created, such as CStr on a
                        ' null Name, the error is logged. The partly filled object is still
                        ' returned.
                        rcd.Name = CStr(rs.Item("Name"))
                        rcd.DefaultGraph = CInt(rs.Item("DefaultGraph"))
                        rcd.IsLocked = CInt(rs.Item("IsLocked"))
                        rcd.IsVisible = CInt(rs.Item("IsVisible"))
                        rcd.MultiLayered = CInt(rs.Item("MultiLayered"))
                        rcd.dvRefs = CStr(rs.Item("dvRefs"))

                        rs.Close()
                    Else
                        rs.Close()
                    End If
                Catch ex As Exception
                    Call WriteMon("Error", "Failed to retrieve Energy Graph : " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                Finally
                    comm.Dispose()
                    conn.Close()
                    conn.Dispose()
                End Try

                ' The return sits after the Try block, so it sees whatever rcd held when the block
                ' ended.
                Return rcd

            End SyncLock

        End Function

        ''' <summary>
        ''' Loads one GraphData row into an EnergyGraphData. A negative ID selects the default row,
        ''' and the result is Nothing when no row matches.
        ''' </summary>
        Public Function GetGraphData(ID As Integer) As EnergyAPIModule.EnergyGraphData
            Dim conn As SQLiteConnection = Nothing
            Dim comm As SQLiteCommand = Nothing
            Dim rs As SQLiteDataReader = Nothing

            Dim obj As String
            Dim rcd As EnergyAPIModule.EnergyGraphData = Nothing
            Dim sDT As String = ""
            Dim dtRead As Date

            SyncLock DBLock
                conn = GetConnectionADODB(DBOpenMode.Read)

                If (conn Is Nothing) Then
                    Return Nothing
                End If

                Try
                    If (ID >= 0) Then
                        obj = "SELECT * FROM GraphData WHERE ID=" & ID
                    Else
                        obj = "SELECT * FROM GraphData WHERE DefaultGraph = 1"
                    End If
                    comm = conn.CreateCommand
                    comm.CommandText = obj
                    rs = comm.ExecuteReader()
                    If (rs.HasRows) Then
                        rs.Read()
                        rcd = New EnergyAPIModule.EnergyGraphData
                        rcd.ID = CInt(rs.Item("ID"))
                        rcd.Name = CStr(rs.Item("Name"))
                        rcd.Type = CType(CInt(rs.Item("Type")), EnergyAPIModule.eGraphType)
                        rcd.Interval = CType(CInt(rs.Item("Interval")), EnergyAPIModule.eGraphInterval)
                        ' StartDate is read at ordinal 4 rather than by name, which depends on the
                        ' table's column order matching the insert in SaveGraphData.
                        sDT = rs.GetString(4).ToString
                        If (sDT <> "") Then
                            ' When the text does not parse, StartDate stays unset instead of
                            ' getting a default date.
                            If Date.TryParseExact(sDT, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dtRead) Then rcd.StartDate = dtRead
                        End If
                        sDT = rs.GetString(5).ToString
                        If (sDT <> "") Then
                            ' EndDate follows the same rule, read at ordinal 5.
                            If Date.TryParseExact(sDT, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dtRead) Then rcd.EndDate = dtRead
                        End If
                        rcd.GoBack = CInt(rs.Item("GoBack"))
                        ' Interval columns are cast from their stored integers back to
                        ' eGraphInterval.
                        rcd.gbInterval = CType(CInt(rs.Item("gbInterval")), EnergyAPIModule.eGraphInterval)
                        rcd.Timespan = CInt(rs.Item("Timespan"))
                        rcd.tsInterval = CType(CInt(rs.Item("tsInterval")), EnergyAPIModule.eGraphInterval)
                        rcd.FirstOf = CInt(rs.Item("FirstOf"))
                        rcd.DynamicCalc = CInt(rs.Item("DynamicCalc"))
                        rcd.dvRefs = CStr(rs.Item("dvRefs"))
                        rcd.Width = CInt(rs.Item("Width"))
                        rcd.Height = CInt(rs.Item("Height"))
                        rcd.MobileWidth = CInt(rs.Item("MobileWidth"))
                        rcd.MobileHeight = CInt(rs.Item("MobileHeight"))
                        rcd.DefaultGraph = CInt(rs.Item("DefaultGraph"))
                        rcd.YAxis = CInt(rs.Item("YAxis"))
                        ' IsLocked and IsVisible are read here, although only the insert in
                        ' SaveGraphData ever writes them.
                        rcd.IsLocked = CInt(rs.Item("IsLocked"))
                        rcd.IsVisible = CInt(rs.Item("IsVisible"))

                        rs.Close()
                    Else
                        rs.Close()
                    End If
                Catch ex As Exception
                    Call WriteMon("Error", "Failed to retrieve Energy GraphData : " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                Finally
                    comm.Dispose()
                    conn.Close()
                    conn.Dispose()
                End Try

                ' If a column read fails partway through, the error is logged and the partly
                ' filled record is still returned.
                Return rcd

            End SyncLock

        End Function

        ''' <summary>
        ''' Replaces the full set of GraphData links for graph ID with the IDs in Col. It then sets
        ''' the graph's MultiLayered flag from the number of links and returns False if any step
        ''' fails.
        ''' </summary>
        Public Function SaveGraphLinks(ID As Integer, Col As List(Of Integer)) As Boolean
            Dim conn As SQLiteConnection = Nothing
            Dim comm As SQLiteCommand = Nothing

            Dim obj As String
            Dim ItemID As Integer
            Dim rcBool As Boolean = True

            SyncLock DBLock

                conn = GetConnectionADODB(DBOpenMode.ReadWrite)

                If (conn Is Nothing) Then
                    Return False
                End If

                Try

                    ' The existing links are deleted first, so the result matches Col exactly
                    ' rather than adding to it.
                    obj = "DELETE FROM LinkedGraphs WHERE PrimaryID=" & ID
                    comm = conn.CreateCommand
                    comm.CommandText = obj
                    comm.ExecuteNonQuery()

                    ' One row is inserted per item, and duplicates in Col are inserted and counted
                    ' separately. The steps do not run in a transaction, so a failure partway
                    ' keeps the rows written before it.
                    For Each ItemID In Col
                        obj = "INSERT INTO LinkedGraphs(PrimaryID,LinkedID) VALUES (" & ID & "," & ItemID & ")"
                        ' Each earlier command is disposed before a new one is created. The final
                        ' command is left for the Finally block.
                        comm.Dispose()
                        comm = conn.CreateCommand
                        comm.CommandText = obj
                        comm.ExecuteNonQuery()
                    Next

                    ' More than one link marks the graph as multi-layered. For example, Col {3, 7}
                    ' gives 1, while {3} or an empty list gives 0.
                    If Col.Count > 1 Then
                        obj = "UPDATE Graphs SET MultiLayered = 1 WHERE ID=" & ID
                    Else
                        obj = "UPDATE Graphs SET MultiLayered = 0 WHERE ID=" & ID
                    End If
                    comm.Dispose()
                    comm = conn.CreateCommand
                    comm.CommandText = obj
                    comm.ExecuteNonQuery()

                Catch ex As Exception
                    Call WriteMon("Error", "Failed to Update Energy LinkedGraphs : " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                    ' Rows deleted or inserted before the error are not rolled back.
                    rcBool = False
                Finally
                    comm.Dispose()
                    conn.Close()
                    conn.Dispose()
                End Try

                Return rcBool

            End SyncLock

        End Function

        ''' <summary>
        ''' Deletes the Graphs row and every link that names it as PrimaryID. The linked GraphData
        ''' rows themselves are left in place.
        ''' </summary>
        Public Function DeleteGraph(ID As Integer) As Boolean
            Dim conn As SQLiteConnection = Nothing
            Dim comm As SQLiteCommand = Nothing

            Dim obj As String
            Dim rcBool As Boolean = True

            SyncLock DBLock

                conn = GetConnectionADODB(DBOpenMode.ReadWrite)

                If (conn Is Nothing) Then
                    Return False
                End If

                Try
                    obj = "DELETE FROM Graphs WHERE ID=" & ID
                    comm = conn.CreateCommand
                    comm.CommandText = obj
                    ' The result stays True when no row had that ID, because the row count is not
                    ' checked.
                    comm.ExecuteNonQuery()
                    comm.Dispose()

                    ' Removing these links means no LinkedGraphs row is left pointing at the
                    ' deleted graph.
                    obj = "DELETE FROM LinkedGraphs WHERE PrimaryID=" & ID
                    comm = conn.CreateCommand
                    comm.CommandText = obj
                    comm.ExecuteNonQuery()

                Catch ex As Exception
                    Call WriteMon("Error", "Failed to delete Energy Graphs : " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                    ' False is returned on any exception. If the graph delete succeeded and only
                    ' the link delete failed, the graph row stays deleted.
                    rcBool = False
                Finally
                    comm.Dispose()
                    conn.Close()
                    conn.Dispose()
                End Try

                Return rcBool

            End SyncLock

        End Function

        ''' <summary>
        ''' Deletes the GraphData row and every link that names it as LinkedID, so graphs that used
        ''' this series drop it from their link sets.
        ''' </summary>
        Public Function DeleteGraphData(ID As Integer) As Boolean
            Dim conn As SQLiteConnection = Nothing
            Dim comm As SQLiteCommand = Nothing

            Dim obj As String
            Dim rcBool As Boolean = True

            SyncLock DBLock

                conn = GetConnectionADODB(DBOpenMode.ReadWrite)

                If (conn Is Nothing) Then
                    Return False
                End If

                Try
                    obj = "DELETE FROM GraphData WHERE ID=" & ID
                    comm = conn.CreateCommand
                    comm.CommandText = obj
                    comm.ExecuteNonQuery()

                    ' A graph's MultiLayered flag is not recalculated here, even if this delete
                    ' leaves the graph with one link or none.
                    obj = "DELETE FROM LinkedGraphs WHERE LinkedID=" & ID
                    comm.Dispose()
                    comm = conn.CreateCommand
                    comm.CommandText = obj
                    comm.ExecuteNonQuery()

                Catch ex As Exception
                    Call WriteMon("Error", "Failed to delete Energy GraphData : " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                    rcBool = False
                Finally
                    comm.Dispose()
                    conn.Close()
                    conn.Dispose()
                End Try

                ' The result is True when both deletes ran, even if neither matched any row.
                Return rcBool

            End SyncLock

        End Function
    End Class
End Namespace
