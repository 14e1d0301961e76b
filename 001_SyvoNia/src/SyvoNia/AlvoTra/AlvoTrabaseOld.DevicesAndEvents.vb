' Reads device and event records from a SQLite database and writes events back to it. The methods
' that query the database open a connection through GetConnectionADODB, run their command, and
' close and dispose the connection in a Finally block. GetDevices walks the Devices table and
' hands each row to SQLReader_Device, which reads the identifying columns, checks object_version,
' and deserializes object_data either straight into a DeviceClass or through a DBStore wrapper
' that is converted afterwards. SaveEvents sends each event to EventAddUpdate, which uses
' EventExistsInDB to choose between an INSERT in EventAdd and an UPDATE in EventUpdate. GetEvents
' reads the Events table back through SQLReader_Event.
Imports Scheduler
Imports Scheduler.Classes
Imports System.Data.SQLite
Imports System.Text

Namespace SyvoNia.AlvoTra

Partial Public Class AlvoTrabaseOld

    ''' <summary>
    ''' Returns Nothing when no connection can be opened or when any exception is raised, and
    ''' otherwise returns a list, which may be empty. A row that SQLReader_Device rejects is logged
    ''' and skipped, so the list can hold fewer devices than the table has rows. emessage is written
    ''' only in the exception path.
    ''' </summary>
    Private Function GetDevices(ByRef emessage As String) As List(Of DeviceClass)
        ' The debug line is written only when the dbDBI bit is set in the gDebug bitmask.
        If (gDebug And DebugFlags.dbDBI) = DebugFlags.dbDBI Then WriteDebugLog("GetDevices", DebugFlags.dbDBI, False, False, False, False, False)

        'Returns a list of devices generated from the current database. If error returns nothing.
        Dim dvRet As DeviceClass = Nothing
        ' An empty table still yields this empty list, not Nothing. GetEvents behaves differently
        ' on an empty table.
        Dim dvTemp As New List(Of DeviceClass)   'To return
        Dim cn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        Dim SQLreader As SQLiteDataReader = Nothing
        ' When the connection is Nothing the function returns before the Try block, so the Finally
        ' block never runs against a missing connection.
        cn = GetConnectionADODB(DBOpenMode.Read, "")
        'Lets read the data from the database
        If cn Is Nothing Then Return Nothing
        Try
            cmd = cn.CreateCommand
            cmd.CommandText = "select * from Devices"
            SQLreader = cmd.ExecuteReader
            Dim ReadSuccess As Boolean = False
            If SQLreader.HasRows Then
                While SQLreader.Read()
                    ' dvRet is passed ByRef and refilled on every row. SQLReader_Device assigns a
                    ' new DeviceClass on each call, so each list entry is a separate object.
                    ReadSuccess = SQLReader_Device(dvRet, SQLreader)
                    If ReadSuccess Then
                        ' Only a successful read with a non-null device is added.
                        If dvRet Is Nothing = False Then
                            dvTemp.Add(dvRet)
                        End If
                    Else
                        Try
                            ' The inner Try keeps a failure while logging from ending the read
                            ' loop. The bad row is dropped and reading continues with the next
                            ' row.
                            fDEBUG_DATABASE("Error reading DEVICES row at depth " & SQLreader.Depth.ToString)
                        Catch ex As Exception
                        End Try
                    End If
                End While
                SQLreader.Close()
                Return dvTemp
            Else
                SQLreader.Close()
                Return dvTemp
            End If

        Catch ex As Exception
            ' A partly built list is thrown away here. The caller gets Nothing, which it can tell
            ' apart from an empty result.
            fDEBUG_DATABASE("Exception in GetDevices: " & ex.Message)
            emessage = ex.Message
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Close()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Makes three passes over the row's columns, matching names in lower case, so the column order
    ''' and the case of the names do not matter. The first pass collects the identity fields, the
    ''' second reads object_version, and the third deserializes object_data. The return value, not
    ''' dvRet, tells the caller whether the row is usable.
    ''' </summary>
    Private Function SQLReader_Device(ByRef dvRet As DeviceClass, ByRef SQLreader As SQLiteDataReader) As Boolean
        '*******************************************************************************
        'Purpose: Reads a row from Devices table and returns a device object.
        'Input:   SQLite Reader.
        'Output:  Populated device object.
        'Return:  True if successfull and false if error. dvRET null if error.
        'Modified: 7/28/2011 - Update reads for DBStore
        '          1/6/2011 - Add correct deserialization of .net objects
        '*******************************************************************************

        Dim Ref As Integer
        ' ov stays 0 when the row has no object_version column. In that case no wrapper is used
        ' and the later version check compares 0 with the deserialized Version.
        Dim ov As Double
        Try
            ' BadDevices is created lazily so the Add calls in the failure branches below always
            ' have a list to add to.
            If BadDevices Is Nothing Then BadDevices = New List(Of Integer)
            dvRet = New DeviceClass 'always return a device object
            'First get three fields from the database to use later
            Dim HSName As String = Nothing
            Dim HSLocation As String = Nothing
            Dim HSLocation2 As String = Nothing
            ' dspName keeps "(Unknown)" unless the version-mismatch branch fills it in. The
            ' exception messages further down still include it.
            Dim dspName As String = "(Unknown)"
            Dim bytearraybin() As Byte = Nothing
            ' dvRead is a scratch object that holds only the identity columns, so a device can
            ' still be named in warnings even when its serialized data cannot be read.
            Dim dvRead As New DeviceClass
            'get the Name, location and location 2 fields from Devices and add them to the object
            'even if we encounter an error with the serialized data, then at least we have identified the device.
            For fCount As Integer = 0 To SQLreader.FieldCount - 1
                Select Case SQLreader.GetName(fCount).ToLower
                    Case "ref"
                        ReadDB(dvRead.HSRef, SQLreader, fCount)
                        ' Ref is kept as a plain integer for the BadDevices list. It stays 0 when
                        ' there is no ref column, and the Ref > 0 checks then skip recording it.
                        Ref = dvRead.HSRef
                    Case "name" 'changed 'Name' to 'HSName' 12/10/09
                        ReadDB(dvRead.HSName, SQLreader, fCount)
                        HSName = dvRead.HSName
                    Case "location" 'changed 'Location' to HSLocation 
                        ReadDB(dvRead.HSLocation, SQLreader, fCount)
                        HSLocation = dvRead.HSLocation
                    Case "location2"
                        ReadDB(dvRead.HSLocation2, SQLreader, fCount)
                        HSLocation2 = dvRead.HSLocation2
                End Select
            Next
            ' bDBStore chooses between a DBStore wrapper and direct deserialization in the third
            ' pass.
            Dim bDBStore As Boolean = False
            For fCount As Integer = 0 To SQLreader.FieldCount - 1
                Select Case SQLreader.GetName(fCount).ToLower
                    Case "object_version"
                        ReadDB(ov, SQLreader, fCount)
                        ' Versions above 99 mark wrapped data. For example, ov = 101 sets bDBStore
                        ' and later picks clsDBStoreV2, and ov = 100 picks clsDBStore. ov = 99 is
                        ' deserialized directly and is first compared with dvRead.Version.
                        If ov > 99 Then
                            bDBStore = True
                        ElseIf ov <> dvRead.Version Then
                            'compare the object version to what we know
                            'if different, show error/warning on screen
                            Try
                                ' If building the label fails, it falls back to "(Unknown)" so
                                ' that the warning can still be written.
                                dspName = "Ref=" & dvRead.HSRef.ToString & ", Name=" & dvRead.HSName & ", Location/2=" & dvRead.HSLocation & "/" & dvRead.HSLocation2
                            Catch ex As Exception
                                dspName = "(Unknown)"
                            End Try
                            fDEBUG_DATABASE("There is a device with an unsupported version in the database - it MAY NOT be loaded! Device: " & dspName)
                            ' This is only a warning. The row still goes on to be deserialized.
                            WriteMon("Warning", "There is a device with an unexpected version in the database - if you are updating, it should load ok, if you are downgrading it may not be loaded: " & dspName, "#FF0000", 0, "SQLReader_Device", 0, True, 0, 0)
                        End If
                        ' ObjectVer is class-level state set for each row. The third pass reads it
                        ' to choose between the V1 and V2 wrapper, and the value remains set after
                        ' this call returns.
                        ObjectVer = ov
                        ' Only the first object_version column is used.
                        Exit For
                End Select
            Next

            ' The device is reset to an empty object so that the third pass starts from fresh
            ' state, whatever the earlier passes did.
            dvRet = New DeviceClass 'start with an empty device
            For fCount As Integer = 0 To SQLreader.FieldCount - 1
                Select Case SQLreader.GetName(fCount).ToLower
                    Case "object_data"
                        ReadDB(bytearraybin, SQLreader, fCount) 'read the serialized data out of the table
                        ' Missing serialized data rejects the row with dvRet set to Nothing, and
                        ' GetDevices then skips it.
                        If bytearraybin Is Nothing Then
                            dvRet = Nothing
                            Return False
                        End If
                        ' A zero-length array is treated the same way as missing data.
                        If bytearraybin.Length < 1 Then 'there is something wrong as there is no serialized data
                            dvRet = Nothing
                            Return False
                        End If

                        Try
                            If bDBStore Then
                                'deserialize
                                If ObjectVer > 100 Then
                                    Dim tdbs2 As clsDBStoreV2 = Nothing
                                    tdbs2 = New clsDBStoreV2
                                    ' On failure the device name is reported, the ref is added to
                                    ' BadDevices, and the row is rejected.
                                    If Not SyvoNia.Global_Utils.DeSerializeObject(bytearraybin, tdbs2) Then
                                        WriteMon("Warning", "Unable to load device-1 " & dvRead.HSName, "", 0, "HomeSeer", 0, True, 0, 0)
                                        If Ref > 0 Then
                                            Try
                                                BadDevices.Add(Ref)
                                            Catch ex As Exception

                                            End Try
                                        End If
                                        Return False
                                    End If
                                    ' The conversion can return Nothing, which the check after
                                    ' this branch turns into a rejected row.
                                    dvRet = DBStoreToDeviceV2(tdbs2)
                                Else
                                    Dim tdbs1 As clsDBStore = Nothing
                                    tdbs1 = New clsDBStore
                                    ' This is the same failure handling as the V2 branch, with a
                                    ' different warning text.
                                    If Not SyvoNia.Global_Utils.DeSerializeObject(bytearraybin, tdbs1) Then
                                        WriteMon("Warning", "Unable to load device-2 " & dvRead.HSName, "", 0, "HomeSeer", 0, True, 0, 0)
                                        If Ref > 0 Then
                                            Try
                                                BadDevices.Add(Ref)
                                            Catch ex As Exception

                                            End Try
                                        End If
                                        Return False
                                    End If
                                    dvRet = DBStoreToDevice(tdbs1)
                                End If


                                ' Covers either conversion returning no device.
                                If dvRet Is Nothing Then Return False
                            Else
                                ' Deserializes directly into the empty DeviceClass created before
                                ' this loop. On failure the ref is recorded and the row is
                                ' rejected.
                                If Not SyvoNia.Global_Utils.DeSerializeObject(bytearraybin, dvRet) Then
                                    WriteMon("Warning", "Unable to load device-3 " & dvRead.HSName, "", 0, "HomeSeer", 0, True, 0, 0)
                                    If Ref > 0 Then
                                        Try
                                            BadDevices.Add(Ref)
                                        Catch ex As Exception

                                        End Try
                                    End If
                                    Return False
                                End If
                            End If
                        Catch ex As Exception
                            ' A deserialization exception is logged with a message that depends on
                            ' whether a wrapper was involved. dspName is usually "(Unknown)" here,
                            ' so Ref is added to the message to identify the device.
                            If bDBStore Then
                                fDEBUG_DATABASE("Exception deserializing a device from DBStore object - it will NOT be loaded! Device: " & dspName & ", Ex=" & ex.Message)
                                WriteMon("Error", "Exception deserializing a device from DBStore object - it will NOT be loaded! Device: " & dspName & " Ref:" & Ref.ToString, "#FF0000", 0, "SQLReader_Device", 0, True, 0, 0)
                            Else
                                fDEBUG_DATABASE("Exception deserializing a device - it will NOT be loaded! Device: " & dspName & ", Ex=" & ex.Message)
                                WriteMon("Error", "Exception deserializing a device from the database - it will NOT be loaded! Device: " & dspName & " Ref:" & Ref.ToString, "#FF0000", 0, "SQLReader_Device", 0, True, 0, 0)
                            End If
                            dvRet = Nothing
                            If Ref > 0 Then
                                Try
                                    BadDevices.Add(Ref)
                                Catch ex2 As Exception

                                End Try
                            End If
                            Return False
                        End Try
                        ' Stops after the first object_data column has been handled.
                        Exit For
                End Select
            Next 'now we have set dvRet to the correct data

            ' A device whose stored version differs from its current Version is queued in
            ' colDeviceReSave, but only for stored versions below 101. For example, ov = 3 with
            ' Version 4 is queued, while ov = 101 with a different Version is not.
            If ov <> dvRet.Version Then
                'Don't do anything with the object in the new version
                If ov < 101 Then
                    ' colDeviceReSave is created on first use.
                    If colDeviceReSave Is Nothing Then colDeviceReSave = New List(Of DeviceClass)
                    colDeviceReSave.Add(dvRet)
                End If
            End If

            Return True 'successfull, dvRet is populated
        Catch ex As Exception
            ' Catches any other failure in the row, for example while reading a column, and
            ' rejects the row.
            fDEBUG_DATABASE("Exception in SQLReader for Device Record: " & ex.Message)
            dvRet = Nothing
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns a three-state answer. A missing connection or a query exception gives Error_Occurred
    ''' instead of No, so callers can refuse to insert when the state is unknown.
    ''' </summary>
    Friend Function DeviceExistsInDB(ByVal ref As Integer) As enumExistsDB
        'Check to see if Device ref exists in database
        If (gDebug And DebugFlags.dbDBI) = DebugFlags.dbDBI Then WriteDebugLog("DeviceExistsInDB(Ref=" & ref.ToString & ")", DebugFlags.dbDBI, False, False, False, False, False)

        Dim cn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        Dim SQLreader As SQLiteDataReader = Nothing
        cn = GetConnectionADODB(DBOpenMode.Read, "")
        'Lets read the data from the database
        If cn Is Nothing Then
            Return enumExistsDB.Error_Occurred
        End If

        Try
            cmd = cn.CreateCommand
            ' LIMIT 1 is enough, because only whether a row exists matters, not its contents.
            cmd.CommandText = "SELECT * from Devices WHERE ref = " & ref.ToString(Database_Utils.P) & " LIMIT 1"
            SQLreader = cmd.ExecuteReader
            ' HasRows alone decides the answer, and the row is never read.
            If SQLreader.HasRows Then
                SQLreader.Close()
                Return enumExistsDB.Yes
            Else
                SQLreader.Close()
                Return enumExistsDB.No
            End If
        Catch ex As Exception
            fDEBUG_DATABASE("Exception in DeviceExistsInDB (Ref=" & ref.ToString & "): " & ex.Message)
            Return enumExistsDB.Error_Occurred
        Finally
            cmd.Dispose()
            cn.Close()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the positive refs stored in Devices. The result is an empty list when the table is
    ''' empty, and Nothing when the connection fails or an exception is raised.
    ''' </summary>
    Friend Function DeviceRefsInDB() As List(Of Integer)
        'Get a list of all device refs in the database
        Dim devcount As Long
        If (gDebug And DebugFlags.dbDBI) = DebugFlags.dbDBI Then WriteDebugLog("DeviceRefsInDB", DebugFlags.dbDBI, False, False, False, False, False)

        Dim cn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        Dim SQLreader As SQLiteDataReader = Nothing
        cn = GetConnectionADODB(DBOpenMode.Read, "")
        'Lets read the data from the database
        If cn Is Nothing Then Return Nothing
        Dim ldevs As New List(Of Integer)
        Try
            cmd = cn.CreateCommand
            ' The table is counted first so that the ref query runs only when there is at least
            ' one row.
            cmd.CommandText = "SELECT COUNT(*) from Devices"
            Dim o As Object = cmd.ExecuteScalar
            cmd.Dispose()
            ' SQLite returns COUNT(*) as a 64-bit integer. Any other result type leaves devcount
            ' at 0, which gives an empty list.
            If TypeOf o Is Long Then devcount = CLng(o)
            'select * takes about 4 times as long for 39,000 devices - below takes 0.15 seconds for 39,000, select * 0.6
            If devcount > 0 Then
                cmd = cn.CreateCommand
                ' Only the ref column is selected, which the comment above shows is much faster
                ' than selecting every column.
                cmd.CommandText = "SELECT ref from Devices"
                SQLreader = cmd.ExecuteReader
                If SQLreader.HasRows = True Then
                    While SQLreader.Read
                        ' Column 0 is the single ref column selected above. Refs of 0 or less are
                        ' left out.
                        Dim i As Integer = SQLreader.GetInt32(0)
                        If i > 0 Then ldevs.Add(i)
                    End While
                End If
            End If
            ' The reader is still Nothing when the count was 0, because no query was run.
            If SQLreader IsNot Nothing Then SQLreader.Close()
            Return ldevs
        Catch ex As Exception
            fDEBUG_DATABASE("Exception in DeviceRefsInDB: " & ex.Message)
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Close()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Writes each event through EventAddUpdate and keeps going after a failure. The result is True
    ''' only if every non-null event was saved. For example, with three events where the second
    ''' fails, all three are attempted and False is returned. A Nothing collection returns False and
    ''' an empty one returns True.
    ''' </summary>
    Private Function SaveEvents(ByRef colEvents As List(Of EventClass)) As Boolean

        'Purpose: Save the $EVENTS variable to the database file on the disk
        'Input:   colEvents As collection of events
        'Modified: 7/15/2012

        If colEvents Is Nothing Then Return False
        If colEvents.Count < 1 Then Return True
        Dim all As Boolean = True
        Try
            For Each event1 As EventClass In colEvents
                ' Null entries are skipped and do not count as failures.
                If event1 Is Nothing Then Continue For
                If Not EventAddUpdate(event1) Then
                    all = False
                    fDEBUG_DATABASE("Updating event " & event1.Name & " in the database FAILED.")
                    WriteMon("Database", "ERROR, event " & event1.Name & " failed to be updated or added to the database.", "", 0, "HomeSeer", 0, True, 0, 0)
                End If
            Next

            Return all
        Catch ex As Exception
            fDEBUG_DATABASE("Exception in SaveEvents: " & ex.Message)
            WriteMon("Database", "ERROR, Exception in SaveEvents: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Routes an event to an insert or an update, based on whether its evRef is already in the
    ''' table. An existence check that errors or throws returns False without writing.
    ''' </summary>
    Private Function EventAddUpdate(ByRef ev As EventClass) As Boolean
        'add or update the event object into the database

        If ev Is Nothing Then Return False
        Dim existsDB As enumExistsDB
        fDEBUG_DATABASE("EventAddUpdate(evRef=" & ev.evRef.ToString & ")")
        ' While gPauseSystem is set, nothing is written but True is still returned, so SaveEvents
        ' counts the event as saved.
        If gPauseSystem Then Return True
        Try
            ' Any exception from the existence check is turned into Error_Occurred, so only a
            ' definite Yes or No leads to a write.
            existsDB = EventExistsInDB(ev.evRef)
        Catch
            existsDB = enumExistsDB.Error_Occurred
        End Try
        If existsDB = enumExistsDB.No Then
            fDEBUG_DATABASE("EventAddUpdate(evRef=" & ev.evRef.ToString & ") CALLING ADD")
            Return EventAdd(ev)
        ElseIf existsDB = enumExistsDB.Yes Then
            fDEBUG_DATABASE("EventAddUpdate(evRef=" & ev.evRef.ToString & ") CALLING UPDATE")
            Return EventUpdate(ev)
        Else
            fDEBUG_DATABASE("EventAddUpdate(evRef=" & ev.evRef.ToString & ") ERROR GETTING EVENT IN THE DATABASE")
            Return False
        End If

    End Function

    Private Function EventAdd(ByRef ev As EventClass) As Boolean
        'Adds an event object into the database
        If ev Is Nothing Then Return False
        fDEBUG_DATABASE("AddEvent(evRef=" & ev.evRef.ToString & ")")
        'Make a new connection to write to the database
        Dim cn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        cn = GetConnectionADODB(DBOpenMode.ReadWrite, "")
        Dim cTrans As SQLiteTransaction = Nothing
        If cn Is Nothing Then Return False
        Try
            'The SQLite adapters don't translate parameter names into positional parameters.
            cmd = cn.CreateCommand
            ' The insert runs inside a transaction that is committed only after ExecuteNonQuery
            ' succeeds. On any earlier return or exception, the Finally block disposes the
            ' uncommitted transaction, and SQLite rolls it back.
            cTrans = cn.BeginTransaction()
            Dim pData As New SQLiteParameter("@ByteArray") 'new method - serialize the object and save it
            Dim bytearraybin() As Byte = Nothing
            ' If serialization fails the function returns False with nothing written. The Finally
            ' block still closes the connection.
            If Not SerializeObject(ev, bytearraybin) Then Return False
            pData.DbType = DbType.Binary
            pData.Value = bytearraybin
            Dim sb As New StringBuilder 'Using string builder to minimize fragmentation of memory
            sb.Append("INSERT INTO [Events] (")
            sb.Append("[evref],")
            sb.Append("[name],")
            sb.Append("[group],")
            sb.Append("[type],")
            sb.Append("[object_version],")
            sb.Append("[object_data]")
            sb.Append(") VALUES (")
            ' evRef is written as a numeric literal formatted with P.
            sb.Append(ev.evRef.ToString(P) & ",")
            sb.Append(DBTextQ(ev.Name) & ",")
            If ev.EvGroup IsNot Nothing Then
                sb.Append(DBTextQ(ev.EvGroup.Group) & ",")
            Else
                sb.Append(DBTextQ("") & ",")
            End If
            If StringIsNullOrEmpty(ev.sType) = False Then
                sb.Append(DBTextQ(ev.sType) & ",")
            Else
                sb.Append(DBTextQ("") & ",")
            End If
            ' The event's Version is stored next to the data as its object_version.
            sb.Append(ev.Version.ToString(P) & ",")
            sb.Append("@ByteArray") 'serialized object
            sb.Append(");")
            cmd.CommandText = sb.ToString
            ' The byte array is bound as a parameter, not written into the SQL text.
            cmd.Parameters.Add(pData)
            cmd.ExecuteNonQuery()
            cTrans.Commit()
            Return True
        Catch ex As SQLite.SQLiteException
            ' SQLite errors are caught first so that the error code can be included in the
            ' message.
            WriteMon("Error", "SQL Exception adding event record to the database: " & ex.Message & ", Code=" & ex.ErrorCode.ToString & ", Link=" & ex.HelpLink, "", 0, "HomeSeer", 0, True, 0, 0)
            Return False
        Catch ex As Exception
            WriteMon("Error", "Exception adding event record to the database: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Return False
        Finally
            If cTrans IsNot Nothing Then cTrans.Dispose()
            cmd.Dispose()
            cn.Close()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the row whose evref matches the event, using the same columns and binary parameter
    ''' as EventAdd.
    ''' </summary>
    Private Function EventUpdate(ByRef ev As EventClass) As Boolean

        If ev Is Nothing Then Return False
        Dim bReinsert As Boolean = False
        Dim bTriedReinsert As Boolean = False
        fDEBUG_DATABASE("EventUpdate(evRef=" & ev.evRef.ToString & ")")
        'Make a new connection to write to the database
        Dim cn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        cn = GetConnectionADODB(DBOpenMode.ReadWrite, "")
        Dim cTrans As SQLiteTransaction = Nothing
        If cn Is Nothing Then Return False

        Try
            'The SQLite adapters don't translate parameter names into positional parameters.
            cmd = cn.CreateCommand
            cTrans = cn.BeginTransaction
            Dim pData As New SQLiteParameter("@ByteArray") 'new method - serialize the object and save it
            Dim bytearraybin() As Byte = Nothing
            ' Unlike EventAdd, a serialization failure here also raises a visible warning naming
            ' the event.
            If Not SerializeObject(ev, bytearraybin) Then
                WriteMon("Warning", "Unable to save the event " & ev.Name & " due to an error.", "", 0, "HomeSeer", 0, True, 0, 0)
                Return False
            End If
            pData.DbType = DbType.Binary
            pData.Value = bytearraybin
            Dim sb As New StringBuilder 'Using string builder to minimize fragmentation of memory
            sb.Append("UPDATE [Events] SET ")
            sb.Append("[evref]=" & ev.evRef.ToString(P) & ",")
            sb.Append("[name]=" & DBTextQ(ev.Name) & ",")
            sb.Append("[group]=")
            If ev.EvGroup IsNot Nothing Then
                sb.Append(DBTextQ(ev.EvGroup.Group) & ",")
            Else
                sb.Append(DBTextQ("") & ",")
            End If
            sb.Append("[type]=")
            If StringIsNullOrEmpty(ev.sType) = False Then
                sb.Append(DBTextQ(ev.sType) & ",")
            Else
                sb.Append(DBTextQ("") & ",")
            End If

            sb.Append("[object_version]=" & ev.Version.ToString(P) & ",")
            sb.Append("[object_data]=@ByteArray")
            ' The affected-row count is not checked, so an evRef with no matching row still
            ' returns True. EventAddUpdate calls this method only after EventExistsInDB has
            ' reported Yes.
            sb.Append(" WHERE [evref]=" & ev.evRef.ToString(P))
            sb.Append(";")
            cmd.CommandText = sb.ToString
            cmd.Parameters.Add(pData)
            cmd.ExecuteNonQuery()
            ' Commits only after the update succeeds. Otherwise the Finally block disposes the
            ' uncommitted transaction.
            cTrans.Commit()
            Return True
        Catch ex As SQLite.SQLiteException
            WriteMon("Error", "SQL Exception updating event record in the database: " & ex.Message & ", Code=" & ex.ErrorCode.ToString & ", Link=" & ex.HelpLink, "", 0, "HomeSeer", 0, True, 0, 0)
            Return False
        Catch ex As Exception
            WriteMon("Error", "Exception updating event record in the database: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Return False
        Finally
            If cTrans IsNot Nothing Then cTrans.Dispose()
            cmd.Dispose()
            cn.Close()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds the event list row by row through SQLReader_Event, skipping rows it rejects. It
    ''' returns Nothing when there is no connection, when the table is empty, or when an exception
    ''' is raised, with one exception described at the catch block.
    ''' </summary>
    Private Function GetEvents() As List(Of EventClass)
        'Returns a list of events generated from the current database. If error or no events returns nothing.
        If (gDebug And DebugFlags.dbDBI) = DebugFlags.dbDBI Then WriteDebugLog("GetEvents", DebugFlags.dbDBI, False, False, False, False, False)

        Dim evRet As EventClass = Nothing
        Dim evTemp As New List(Of EventClass)   'To return
        Dim cn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        Dim SQLreader As SQLiteDataReader = Nothing
        'Make a new connection to read from the database
        cn = GetConnectionADODB(DBOpenMode.Read, "")
        'Lets read the data from the database
        If cn Is Nothing Then Return Nothing
        Try
            cmd = cn.CreateCommand
            cmd.CommandText = "select * from Events"
            SQLreader = cmd.ExecuteReader
            Dim ReadSuccess As Boolean = False
            If SQLreader.HasRows = True Then
                While SQLreader.Read
                    ReadSuccess = SQLReader_Event(evRet, SQLreader)
                    If ReadSuccess Then
                        ' Only a successful read with a non-null event is added.
                        If evRet Is Nothing = False Then evTemp.Add(evRet)
                    Else
                        Try
                            ' The inner Try keeps a failure while logging from stopping the read
                            ' loop.
                            fDEBUG_DATABASE("Error reading EVENTS row at depth " & SQLreader.Depth.ToString)
                        Catch
                        End Try
                    End If
                End While
                SQLreader.Close()
                Return evTemp
            Else
                SQLreader.Close()
                ' Unlike GetDevices, an empty table returns Nothing here, not an empty list.
                Return Nothing
            End If
        Catch ex As Exception
            fDEBUG_DATABASE("Exception in GetEvents: " & ex.Message)
            ' When SQLite reports a corrupt database image, the events already read are returned
            ' instead of Nothing. For example, if 40 rows were read before the error, those 40
            ' events are returned.
            If ex.Message.ToLower.Contains("database disk image is malformed") Then Return evTemp
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Close()
            cn.Dispose()
        End Try

    End Function


End Class
End Namespace
