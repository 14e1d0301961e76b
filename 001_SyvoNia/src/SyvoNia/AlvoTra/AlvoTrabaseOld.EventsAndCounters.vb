' Loads and saves the serialized event, counter and timer objects kept in SQLite tables. Each row
' carries a name or key column, an object_version number and an object_data blob. Loading compares
' the stored version with the Version of a freshly constructed object, then deserializes the blob
' with DeSerializeObject. Saving goes through CounterAddUpdate, which checks for an existing row
' and then calls CounterAdd or CounterUpdate. Each database call opens its own connection through
' GetConnectionADODB and closes it in a Finally block, so these methods share no open connection.
Imports System.Data
Imports System.Data.SQLite
Imports SyvoNia.Database_Utils
Imports SyvoNia.Extensions
Imports Scheduler.Classes
Imports HomeSeerAPI


Namespace SyvoNia.AlvoTra
  Partial Public Class AlvoTrabaseOld

#Region "Events Table"

    ''' <summary>
    ''' Returns the event whose evref matches, or Nothing when the connection cannot be opened, no
    ''' row matches, the row cannot be decoded or an exception occurs. Decoding is delegated to
    ''' SQLReader_Event.
    ''' </summary>
    Private Function GetEvent(evRef As Integer) As EventClass

      ' Debug bit 256 in gDebug turns on the per-call trace.
      If (gDebug And 256) = 256 Then WriteDebugLog("GetEvent, evRef=" & evRef.ToString, 256, False, False, False, False, False)

      Dim theevent As EventClass = Nothing

      Dim SQLconnection As SQLiteConnection = Nothing
      Dim SQLcommand As SQLiteCommand = Nothing
      Dim SQLreader As SQLiteDataReader = Nothing

      SQLconnection = GetConnectionADODB(DBOpenMode.Read, "")
      If SQLconnection Is Nothing Then Return Nothing

      Try

        SQLcommand = SQLconnection.CreateCommand
        ' evRef is an Integer, so the concatenated WHERE value is always a plain number. LIMIT 1
        ' caps the result at one row even if evref were duplicated.
        SQLcommand.CommandText = "SELECT * from Events" _
                               & " WHERE evref=" & evRef.ToString(P) _
                               & " LIMIT 1"

        'check table for this event, read using reader
        SQLreader = SQLcommand.ExecuteReader()

        ' The first row that decodes to a non-Nothing event is returned at once. A row that fails
        ' to decode is logged, and the loop moves on, which with LIMIT 1 ends in Return Nothing.
        If SQLreader.HasRows Then
          While SQLreader.Read
            If SQLReader_Event(theevent, SQLreader) Then
              If theevent IsNot Nothing Then
                Return theevent
              End If
            Else
              fDEBUG_DATABASE("Error reading EVENT from database, evRef=" & evRef.ToString)
            End If
          End While
          SQLreader.Close()
          Return Nothing
        Else
          SQLreader.Close()
          Return Nothing
        End If

      Catch ex As Exception
        fDEBUG_DATABASE("Exception in GetEvent, evRef=" & evRef.ToString & ": " & ex.Message)
        Return Nothing
      Finally
        ' Finally also runs after the early Returns inside Try, so the reader, command and
        ' connection are released on every path that got past the connection check.
        If SQLreader IsNot Nothing Then SQLreader.Close()
        SQLcommand.Dispose()
        SQLconnection.Close()
        SQLconnection.Dispose()
      End Try

    End Function

    ''' <summary>
    ''' Decodes the current reader row into evRet and returns True when the row was accepted. It
    ''' makes three passes over the columns: key fields, then the version check, then the
    ''' object_data blob. Only the blob pass fills evRet. theev only supplies the name and evRef for
    ''' messages and the reference Version.
    ''' </summary>
    Private Function SQLReader_Event(ByRef evRet As EventClass, ByRef SQLreader As SQLiteDataReader) As Boolean

      ' x keeps 0 when the row has no object_version column. In that case it is compared with
      ' evRet.Version further down.
      Dim x As Double

      Try

        Dim theev As New EventClass

        Dim b As Byte() = Nothing
        theev = New EventClass
        Dim test_Ev_Group As String
        Dim trig_PI As List(Of EvTrig_BASE) = Nothing
        Dim this_trig_PI As EvTrig_PLUGIN = Nothing
        Dim bResave As Boolean = False

        ' The first pass fills only evRef, Name and sType, in whatever column order the table
        ' uses.
        For i = 0 To SQLreader.FieldCount - 1
          Select Case SQLreader.GetName(i).ToLower
            Case "evref"
              ReadDB(theev.evRef, SQLreader, i)
            Case "name"
              ReadDB(theev.Name, SQLreader, i)
            Case "type"
              ReadDB(theev.sType, SQLreader, i)
          End Select
        Next

        For i = 0 To SQLreader.FieldCount - 1
          Select Case SQLreader.GetName(i).ToLower
            Case "object_version"
              Try
                ' theev is freshly constructed, so EvGroup can be Nothing here. Any failure while
                ' building the label falls back to "(Unknown)".
                If theev.EvGroup IsNot Nothing Then
                  test_Ev_Group = theev.EvGroup.Group & " " & theev.sType & " " & theev.Name
                Else
                  test_Ev_Group = "(Unknown)"
                End If
              Catch ex As Exception
                test_Ev_Group = "(Unknown)"
              End Try
              ReadDB(x, SQLreader, i)
              ' A version mismatch is only reported here and the row is still decoded. The resave
              ' step near the end of the method reacts to the same mismatch.
              If x <> theev.Version Then
                fDEBUG_DATABASE("There is an Event with an unsupported version in the database - it MAY NOT be loaded! Event: " & test_Ev_Group)
                WriteMon("Error", "There is an Event with an unsupported version in the database - it MAY NOT be loaded! Event: " & test_Ev_Group, "#FF0000", 0, "SQLReader_Event", 0, True, 0, 0)
              End If
              Exit For
          End Select
        Next

        ' evRet is reset before deserialization. If the row has no object_data column, this empty
        ' EventClass is what the method returns with True.
        evRet = New EventClass

        'Now we have the key, read in and deserialize all the blobs
        For i = 0 To SQLreader.FieldCount - 1
          Select Case SQLreader.GetName(i).ToLower
            Case "object_data"
              ReadDB(b, SQLreader, i)
              ' A missing or zero-length blob counts as a failed row: evRet becomes Nothing and
              ' GetEvent logs the failure.
              If b Is Nothing Then
                evRet = Nothing
                Return False
              End If
              If b.Length < 1 Then
                evRet = Nothing
                Return False
              End If
              Try
                ' DeSerializeObject writes its result into evRet through the ByRef argument. When
                ' it reports failure, the event's evRef is recorded in BadEventsList. Any
                ' exception from that Add, for example a duplicate key, is ignored so the failure
                ' report still completes.
                If Not SyvoNia.Global_Utils.DeSerializeObject(b, evRet) Then
                  WriteMon("Warning", "Could not load event " & theev.Name & " due to an error.", "", 0, "HomeSeer", 0, True, 0, 0)
                  Try
                    BadEventsList.Add(theev.evRef, theev.evRef)
                  Catch ex As Exception
                  End Try
                  Return False
                End If
              Catch ex As Exception
                fDEBUG_DATABASE("Exception deserializing Event from the database: " & ex.Message)
                WriteMon("Error", "Exception deserializing Event from the database: " & ex.Message & "->" & ex.StackTrace, "", 0, "HomeSeer", 0, True, 0, 0)
                evRet = Nothing
                Return False
              End Try
              Exit For
          End Select
        Next

        'further processing needed here if it is a PLUGIN trigger
        'Even Triggers
        trig_PI = Nothing
        this_trig_PI = Nothing
        bResave = False

        ' For plugin triggers whose mvarPlugName contains a colon, the two colon-delimited parts
        ' from MidString (positions 1 and 2) are trimmed and copied into mvarPIName and
        ' mvarPIInstance. The event is then queued for resaving.
        If Not evRet Is Nothing Then
          bResave = False
          If Not evRet.Triggers Is Nothing Then
            trig_PI = evRet.Triggers.GetAllOf(TRIGGER_TYPE.Plugin)
            If Not trig_PI Is Nothing AndAlso trig_PI.Count > 0 Then
              For Each it In trig_PI
                If it Is Nothing Then Continue For
                Try
                  ' A trigger that cannot be cast to EvTrig_PLUGIN is skipped rather than failing
                  ' the whole event.
                  this_trig_PI = CType(it, EvTrig_PLUGIN)
                Catch ex As Exception
                  this_trig_PI = Nothing
                End Try
                If this_trig_PI Is Nothing Then Continue For
                If this_trig_PI.mvarPlugName Is Nothing Then Continue For
                If this_trig_PI.mvarPlugName.Contains(":") Then
                  Try
                    bResave = True
                    this_trig_PI.mvarPIName = MidString(this_trig_PI.mvarPlugName, 1, ":").Trim
                    this_trig_PI.mvarPIInstance = MidString(this_trig_PI.mvarPlugName, 2, ":").Trim
                  Catch ex As Exception
                  End Try
                End If
              Next
            End If
          End If
          If bResave Then
            Try
              ' colEventReSave is created on first use. An event that needs both the trigger
              ' rewrite and a version update is added twice.
              If colEventReSave Is Nothing Then colEventReSave = New List(Of EventClass)
              colEventReSave.Add(evRet)
            Catch ex As Exception
            End Try
          End If
        End If

        ' tell DB to resave
        If x <> evRet.Version Then
          Try
            If colEventReSave Is Nothing Then colEventReSave = New List(Of EventClass)
            colEventReSave.Add(evRet)
          Catch ex As Exception
          End Try
        End If

        Return True

      Catch ex As Exception
        fDEBUG_DATABASE("Exception in SQLReader for Event Record: " & ex.Message)
        evRet = Nothing
        Return False
      End Try

    End Function

#End Region

#Region "Counters Table"

    ''' <summary>
    ''' Returns every counter row that passes the version and blob checks. It returns Nothing, not
    ''' an empty array, when the table is empty, the connection fails, any row lacks a name, or an
    ''' exception occurs.
    ''' </summary>
    Private Function GetAllCounters() As clsCOUNTER()

      fDEBUG_DATABASE("GetAllCounters called.")

      Dim SQLconnection As SQLiteConnection = Nothing
      Dim SQLcommand As SQLiteCommand = Nothing
      Dim SQLreader As SQLiteDataReader = Nothing

      SQLconnection = GetConnectionADODB(DBOpenMode.Read, "")
      If SQLconnection Is Nothing Then Return Nothing

      Try

        Dim theret As clsCOUNTER
        ' thecounter is built only to supply the current Version for comparison with each row's
        ' object_version.
        Dim thecounter As New clsCOUNTER("Unnamed DB Test")
        Dim counter_col As New List(Of clsCOUNTER)
        Dim current_version As Double
        Dim temp_countername As String
        Dim b As Byte() = Nothing

        SQLcommand = SQLconnection.CreateCommand
        SQLcommand.CommandText = "select * from Counters"

        'check table for the counters, read using reader
        SQLreader = SQLcommand.ExecuteReader()

        If SQLreader.HasRows Then
          While SQLreader.Read
            ' The name is reset for each row. If object_version comes before countername in the
            ' column order, the mismatch message reports "(Unknown)".
            temp_countername = ""
            For i = 0 To SQLreader.FieldCount - 1
              Select Case SQLreader.GetName(i).ToLower
                Case "countername"
                  ReadDB(temp_countername, SQLreader, i)
                Case "object_version"
                  ReadDB(current_version, SQLreader, i)
                  If current_version <> thecounter.Version Then
                    If StringIsNullOrEmpty(temp_countername) Then
                      temp_countername = "(Unknown)"
                    End If
                    fDEBUG_DATABASE("There is a counter with an unsupported version in the database - it will NOT be loaded! TimerName: " & temp_countername)
                    WriteMon("Error", "There is a counter with an unsupported version in the database - it will NOT be loaded! TimerName: " & temp_countername, "#FF0000", 0, "GetCounterTriggers", 0, True, 0, 0)
                    ' Continue While skips the rest of this row, including its blob, and moves to
                    ' the next record.
                    Continue While
                  End If
              End Select
            Next

            ' One nameless row aborts the whole load, discarding counters already collected in
            ' counter_col.
            If StringIsNullOrEmpty(temp_countername) Then
              fDEBUG_DATABASE("A counter was read from the database that does not have a name - it cannot be used.")
              WriteMon("Error", "A counter was read from the database that does not have a name - it cannot be used.", "#FF0000", 0, "GetCounterTriggers", 0, True, 0, 0)
              Return Nothing
            End If

            'Now we have the key, read in and deserialize all the blobs
            theret = New clsCOUNTER(temp_countername.Trim)
            For i = 0 To SQLreader.FieldCount - 1
              Select Case SQLreader.GetName(i).ToLower
                Case "object_data"
                  ReadDB(b, SQLreader, i)
                  ' An empty or missing blob silently skips the row, with no log entry.
                  If b Is Nothing Then
                    Continue While
                  End If
                  If b.Length < 1 Then
                    Continue While
                  End If
                  Try
                    If Not SyvoNia.Global_Utils.DeSerializeObject(b, theret) Then
                      WriteMon("Warning", "Unable to counter from event, name: " & temp_countername, "", 0, "HomeSeer", 0, True, 0, 0)
                      theret = Nothing
                      Continue While
                    End If
                  Catch ex As Exception
                    fDEBUG_DATABASE("Exception deserializing Counter from the database: " & ex.Message)
                    WriteMon("Error", "Exception deserializing Counter from the database: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                    ' After a deserialization exception, the column loop finishes and the Nothing
                    ' check below leaves this counter out.
                    theret = Nothing
                  End Try
              End Select
            Next

            If theret IsNot Nothing Then
              If StringIsNullOrEmpty(theret.CounterName) = False Then
                counter_col.Add(theret)
              End If
            End If

          End While
          SQLreader.Close()
          Return counter_col.ToArray
        Else
          SQLreader.Close()
          Return Nothing
        End If


      Catch ex As Exception
        fDEBUG_DATABASE("Exception in GetAllCounters: " & ex.Message)
        Return Nothing
      Finally
        If SQLreader IsNot Nothing Then SQLreader.Close()
        SQLcommand.Dispose()
        SQLconnection.Close()
        SQLconnection.Dispose()
      End Try

    End Function

    ''' <summary>
    ''' Saves each counter one at a time through CounterAddUpdate, each in its own connection and
    ''' transaction. A failure does not stop the loop or undo counters already written. The result
    ''' is False if any counter failed, True for an empty array, and False for a Nothing array.
    ''' Nothing entries are skipped without affecting the result.
    ''' </summary>
    Private Function SaveCounters(ByRef CT() As clsCOUNTER) As Boolean

      If CT Is Nothing Then Return False
      If CT.Count < 1 Then Return True

      Dim bRet As Boolean
      bRet = True

      Try

        For Each STimer As clsCOUNTER In CT
          If STimer Is Nothing Then Continue For

          If Not CounterAddUpdate(STimer) Then
            bRet = False
            fDEBUG_DATABASE("Updating Counter " & STimer.CounterName & " in the database FAILED.")
            WriteMon("Database", "ERROR, Counter " & STimer.CounterName & " failed to be updated or added to the database.", "", 0, "HomeSeer", 0, True, 0, 0)
          End If

        Next

        Return bRet

      Catch ex As Exception
        fDEBUG_DATABASE("Exception in SaveCounters: " & ex.Message)
        WriteMon("Database", "ERROR, Exception in SaveCounters: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        Return False
      End Try

    End Function

    ''' <summary>
    ''' Chooses insert or update from CounterExistsInDB's answer. An exception from that check is
    ''' treated as Error_Occurred. Any answer other than No or Yes returns False without writing
    ''' anything.
    ''' </summary>
    Private Function CounterAddUpdate(ByRef COUNTER As clsCOUNTER) As Boolean

      'Adds or updates a counter in sqlite.

      If COUNTER Is Nothing Then Return False
      If StringIsNullOrEmpty(COUNTER.CounterName) Then Return False

      fDEBUG_DATABASE("CounterAddUpdate(Counter=" & COUNTER.CounterName & ")")

      Dim exists As enumExistsDB

      'check if the counter exists in the database, if NO then add it, if YES then update
      Try
        exists = CounterExistsInDB(COUNTER.CounterName)
      Catch ex As Exception
        exists = enumExistsDB.Error_Occurred
      End Try

      If exists = enumExistsDB.No Then
        fDEBUG_DATABASE("CounterAddUpdate(Counter=" & COUNTER.CounterName & ") CALLING ADD")
        Return CounterAdd(COUNTER)
      ElseIf exists = enumExistsDB.Yes Then
        fDEBUG_DATABASE("CounterAddUpdate(Counter=" & COUNTER.CounterName & ") CALLING UPDATE")
        Return CounterUpdate(COUNTER)
      Else
        fDEBUG_DATABASE("CounterAddUpdate(Counter=" & COUNTER.CounterName & ") ERROR GETTING COUNTER IN THE DATABASE")
        Return False
      End If

    End Function

    ''' <summary>
    ''' Inserts one counter row inside a transaction. The name is stored twice: trimmed and
    ''' upper-cased as the lookup key, and trimmed as the display value. For example, " Pool Pump "
    ''' is stored as "POOL PUMP" and "Pool Pump".
    ''' </summary>
    Private Function CounterAdd(ByRef Counter As clsCOUNTER) As Boolean

      If Counter Is Nothing Then Return False

      fDEBUG_DATABASE("CounterAdd(Counter=" & Counter.CounterName & ")")

      Dim SQLconnection As SQLiteConnection = Nothing
      Dim SQLcommand As SQLiteCommand = Nothing

      SQLconnection = GetConnectionADODB(DBOpenMode.ReadWrite, "")
      If SQLconnection Is Nothing Then Return False

      Dim SQLTransaction As SQLiteTransaction = Nothing

      Try

        SQLcommand = SQLconnection.CreateCommand
        SQLTransaction = SQLconnection.BeginTransaction

        Dim eventBlobParam As New SQLiteParameter("@ByteArray")
        Dim bytedata() As Byte = Nothing

        ' If serialization fails, the method returns before Commit. Disposing the transaction in
        ' Finally then ends it without writing anything.
        If Not SerializeObject(Counter, bytedata) Then
          Return False
        End If

        eventBlobParam.DbType = DbType.Binary
        eventBlobParam.Value = bytedata

        Dim sql As New System.Text.StringBuilder()
        sql.Append("INSERT INTO [Counters] (")
        sql.Append("[CounterNameUCASE],") '1
        sql.Append("[CounterName],") '2
        sql.Append("[object_version],") '3
        sql.Append("[object_data]") '4
        sql.Append(") VALUES (")
        sql.Append("@CounterNameUCASE,")
        sql.Append("@CounterName,")
        ' The version is inlined as a numeric literal formatted with P, while the name and blob go
        ' in as parameters.
        sql.Append(Counter.Version.ToString(P) & ",")
        sql.Append("@ByteArray")
        sql.Append(");")
        SQLcommand.CommandText = sql.ToString

        SQLcommand.Parameters.Add(eventBlobParam)
        SQLcommand.Parameters.AddWithValue("@CounterNameUCASE", Counter.CounterName.Trim.ToUpper)
        SQLcommand.Parameters.AddWithValue("@CounterName", Counter.CounterName.Trim)

        SQLcommand.ExecuteNonQuery()

        SQLTransaction.Commit()

        Return True

      Catch Sex As SQLiteException
        ' An insert failure, such as a constraint violation on an existing key, is reported to the
        ' monitor and returns False. The uncommitted transaction is discarded in Finally.
        WriteMon("Error", "SQL Exception adding counter record to the database: " & Sex.Message & ", Code=" & Sex.ErrorCode.ToString & ", Link=" & Sex.HelpLink, "", 0, "HomeSeer", 0, True, 0, 0)
        Return False
      Catch ex As Exception
        WriteMon("Error", "Exception adding counter record to the database: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        Return False
      Finally
        SQLTransaction.Dispose()
        SQLcommand.Dispose()
        SQLconnection.Close()
        SQLconnection.Dispose()
      End Try

    End Function

    ''' <summary>
    ''' Rewrites the row whose upper-cased key matches the counter's trimmed, upper-cased name, so
    ''' matching ignores case and surrounding spaces. The number of affected rows is not checked, so
    ''' True is returned even when no row matched.
    ''' </summary>
    Private Function CounterUpdate(ByRef Counter As clsCOUNTER) As Boolean

      If Counter Is Nothing Then Return False
      If StringIsNullOrEmpty(Counter.CounterName) Then Return False

      fDEBUG_DATABASE("CounterUpdate(Counter=" & Counter.CounterName & ")")

      Dim SQLconnection As SQLiteConnection = Nothing
      Dim SQLcommand As SQLiteCommand = Nothing

      SQLconnection = GetConnectionADODB(DBOpenMode.ReadWrite, "")
      If SQLconnection Is Nothing Then Return False

      Dim SQLTransaction As SQLiteTransaction = Nothing

      Try

        SQLcommand = SQLconnection.CreateCommand
        SQLTransaction = SQLconnection.BeginTransaction

        Dim eventBlobParam As New SQLiteParameter("@ByteArray")
        Dim bytedata() As Byte = Nothing

        ' As in CounterAdd, a serialization failure returns before Commit, so the disposed
        ' transaction writes nothing.
        If Not SerializeObject(Counter, bytedata) Then
          Return False
        End If

        eventBlobParam.DbType = DbType.Binary
        eventBlobParam.Value = bytedata

        'update existing counter record with new binary data
        Dim sql As New System.Text.StringBuilder
        sql.Append("UPDATE [Counters] SET ")
        sql.Append("[CounterNameUCASE]=")
        sql.Append("@CounterNameUCASE,")
        sql.Append("[CounterName]=")
        sql.Append("@CounterName,")
        sql.Append("[object_version]=")
        sql.Append(Counter.Version.ToString(P) & ",")
        sql.Append("[object_data]=@ByteArray")
        ' The same @CounterNameUCASE parameter both sets the key and selects the row, so the key
        ' value itself never changes. Only the display casing, version and blob are replaced.
        sql.Append(" WHERE [CounterNameUCASE]=@CounterNameUCASE")
        sql.Append(";")
        SQLcommand.CommandText = sql.ToString

        'add the blob parameter to the sqlcommand
        SQLcommand.Parameters.Add(eventBlobParam)
        SQLcommand.Parameters.AddWithValue("@CounterNameUCASE", Counter.CounterName.Trim.ToUpper)
        SQLcommand.Parameters.AddWithValue("@CounterName", Counter.CounterName.Trim)

        'run the query
        SQLcommand.ExecuteNonQuery()

        SQLTransaction.Commit()

        Return True

      Catch Sex As SQLiteException
        ' A SQLite error is reported with its code and help link and returns False.
        WriteMon("Error", "SQL Exception updating counter record in the database: " & Sex.Message & ", Code=" & Sex.ErrorCode.ToString & ", Link=" & Sex.HelpLink, "", 0, "HomeSeer", 0, True, 0, 0)
        Return False
      Catch ex As Exception
        WriteMon("Error", "Exception updating counter record in the database: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        Return False
      Finally
        SQLTransaction.Dispose()
        SQLcommand.Dispose()
        SQLconnection.Close()
        SQLconnection.Dispose()
      End Try

    End Function

#End Region

#Region "Timers Table"

    ''' <summary>
    ''' Same loading rules as GetAllCounters, applied to the Timers table and clsTIMER. It returns
    ''' Nothing when the table is empty, the connection fails, any row is nameless or an exception
    ''' occurs.
    ''' </summary>
    Private Function GetAllTimers() As clsTIMER()

      fDEBUG_DATABASE("GetAllTimers called.")

      Dim SQLconnection As SQLiteConnection = Nothing
      Dim SQLcommand As SQLiteCommand = Nothing
      Dim SQLreader As SQLiteDataReader = Nothing

      SQLconnection = GetConnectionADODB(DBOpenMode.Read, "")
      If SQLconnection Is Nothing Then Return Nothing

      Try

        Dim theret As clsTIMER
        ' thetimer is used only for its Version, and the time in its name has no effect on
        ' loading.
        Dim thetimer As New clsTIMER("Test at " & Now.ToString)
        Dim timer_col As New List(Of clsTIMER)
        Dim current_version As Double
        Dim temp_timername As String
        Dim b As Byte() = Nothing

        SQLcommand = SQLconnection.CreateCommand
        SQLcommand.CommandText = "select * from Timers"

        'check table for the timers, read using reader
        SQLreader = SQLcommand.ExecuteReader()

        If SQLreader.HasRows Then
          While SQLreader.Read
            temp_timername = ""
            For i = 0 To SQLreader.FieldCount - 1
              Select Case SQLreader.GetName(i).ToLower
                Case "timername"
                  ReadDB(temp_timername, SQLreader, i)
                Case "object_version"
                  ReadDB(current_version, SQLreader, i)
                  If current_version <> thetimer.Version Then
                    If StringIsNullOrEmpty(temp_timername) Then
                      temp_timername = "(Unknown)"
                    End If
                    fDEBUG_DATABASE("There is a timer with an unsupported version in the database - it will NOT be loaded! TimerName: " & temp_timername)
                    WriteMon("Error", "There is a timer with an unsupported version in the database - it will NOT be loaded! TimerName: " & temp_timername, "#FF0000", 0, "GetTimerTriggers", 0, True, 0, 0)
                    ' A version mismatch skips only this timer. Loading continues with the next
                    ' row.
                    Continue While
                  End If
              End Select
            Next

            ' A nameless timer closes the reader and aborts the whole load, discarding timers
            ' already gathered.
            If StringIsNullOrEmpty(temp_timername) Then
              fDEBUG_DATABASE("A timer was read from the database that does not have a name - it cannot be used.")
              WriteMon("Error", "A timer was read from the database that does not have a name - it cannot be used.", "#FF0000", 0, "GetCounterTriggers", 0, True, 0, 0)
              SQLreader.Close()
              Return Nothing
            End If

            'Now we have the key, read in and deserialize all the blobs
            theret = New clsTIMER(temp_timername.Trim)
            For i = 0 To SQLreader.FieldCount - 1
              Select Case SQLreader.GetName(i).ToLower
                Case "object_data"
                  ReadDB(b, SQLreader, i)
                  If b Is Nothing Then
                    Continue While
                  End If
                  If b.Length < 1 Then
                    Continue While
                  End If
                  Try
                    ' DeSerializeObject replaces theret through ByRef. A failed or throwing
                    ' deserialization leaves theret as Nothing, so the check below drops the
                    ' timer.
                    If Not SyvoNia.Global_Utils.DeSerializeObject(b, theret) Then
                      WriteMon("Warning", "Unable to load timer, name: " & temp_timername, "", 0, "HomeSeer", 0, True, 0, 0)
                      theret = Nothing
                      Continue While
                    End If
                  Catch ex As Exception
                    fDEBUG_DATABASE("Exception deserializing Timer from the database: " & ex.Message)
                    WriteMon("Error", "Exception deserializing Timer from the database: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                    theret = Nothing
                  End Try
              End Select
            Next

            If theret IsNot Nothing Then
              ' A timer whose deserialized TimerName is empty is dropped silently.
              If StringIsNullOrEmpty(theret.TimerName) = False Then
                timer_col.Add(theret)
              End If
            End If

          End While
          SQLreader.Close()
          Return timer_col.ToArray
        Else
          SQLreader.Close()
          Return Nothing
        End If


      Catch ex As Exception
        fDEBUG_DATABASE("Exception in GetAllTimers: " & ex.Message)
        Return Nothing
      Finally
        SQLcommand.Dispose()
        SQLconnection.Close()
        SQLconnection.Dispose()
      End Try

    End Function

#End Region

  End Class
End Namespace
