Imports HomeSeerAPI.EnergyAPIModule

Namespace SyvoNia
Module EnergyMod


    ''' <summary>
    ''' Holds one device's readings and its named calculators. mvarCol keeps readings in memory for
    ''' the calculators, and mvarNotSaved holds those still to be written to the energy database.
    ''' DataProc empties that queue on its own thread.
    ''' </summary>
    <Serializable()> Public Class Energy
        ''' <summary>
        ''' Keyed by calculator name. AddCalculator refuses a duplicate name because SortedList.Add
        ''' throws ArgumentException.
        ''' </summary>
        Private mvInstances As SortedList ''All the EnergyCalculators for a device
        Public dvRef As Integer
        Private mvarName As String = ""
        Private mvarLocation As String = ""
        Private mvarLocation2 As String = ""
        Public EnergyType As enumEnergyDevice

        'New ones
        Public DateAdded As DateTime
        ''' <summary>
        ''' Every EnergyCalc of this device is given this same List instance. Empty it with Clear
        ''' rather than replacing it, or the calculators would go on totalling the old list.
        ''' </summary>
        Private mvarCol As List(Of EnergyData) '' This is a LIST OF ENERGY Values for this particular device
        Private mvarNotSaved As Queue ''This is the list to be archived in the db
        ''' <summary>
        ''' A time-only date literal falls on 1 January of year 1, so the first DataProc pass always
        ''' runs the half-hourly pruning.
        ''' </summary>
        Private mvarLastCheck As DateTime = #12:00:00 AM# '' checking of EnergyCalculators - we don't want to check everytime but every half hour, for example
        ''' <summary>
        ''' DataProcMonitor sets this to wake DataProc early. With no signal the thread still wakes
        ''' every 30 seconds.
        ''' </summary>
        Public Energy_ARE As New Threading.AutoResetEvent(False)
        Private Energy_DataProc_Thread As System.Threading.Thread = Nothing

        '' added for the Collection - constructor
        Public Sub New()
            mvarCol = New List(Of EnergyData)
            mvInstances = New SortedList
            mvarNotSaved = New Queue
        End Sub

        ''' <summary>
        ''' Null, empty and whitespace-only names all read back as "", and stored names are trimmed.
        ''' Location and Location2 follow the same rule.
        ''' </summary>
        Public Property Name() As String
            Get
                If String.IsNullOrEmpty(mvarName) Then
                    Return ""
                End If
                Return mvarName
            End Get
            Set
                If String.IsNullOrEmpty(Value) Then
                    mvarName = ""
                Else
                    mvarName = Value.Trim
                End If
            End Set
        End Property


        Public Property Location() As String
            Get
                If String.IsNullOrEmpty(mvarLocation) Then
                    Return ""
                End If
                Return mvarLocation
            End Get
            Set
                If String.IsNullOrEmpty(Value) Then
                    mvarLocation = ""
                Else
                    mvarLocation = Value.Trim
                End If
            End Set
        End Property

        Public Property Location2() As String
            Get
                If String.IsNullOrEmpty(mvarLocation2) Then
                    Return ""
                End If
                Return mvarLocation2
            End Get
            Set
                If String.IsNullOrEmpty(Value) Then
                    mvarLocation2 = ""
                Else
                    mvarLocation2 = Value.Trim
                End If
            End Set
        End Property

        ''' <summary>
        ''' This adds some Energy Data information
        ''' </summary>
        ''' <param name="Data"></param>
        ''' <returns>True is successful or false if failure</returns>
        ''' <remarks></remarks>
        Public Function AddData(Data As EnergyData) As Boolean
            If mvarCol Is Nothing Then mvarCol = New List(Of EnergyData)

            ' A Nothing reading counts as success and nothing is queued.
            If Data Is Nothing Then Return True

            'Make sure there is a start date and an end date
            'It would be difficult to process Energy if a start time was requested, but none was given
            'or the allowed ranges were exceeded due to a missing end time (most often when the Type is Incremental)
            'Even if a duration was provided
            If Data.Amount_Start = Date.MinValue Then Data.Amount_Start = Now()
            ' Missing or open dates become the current time. A reading with no end then spans from
            ' its start to now, and one with neither date covers zero time.
            If Data.Amount_Start = Date.MaxValue Then Data.Amount_Start = Now()
            If Data.Amount_End = Date.MinValue Then Data.Amount_End = Now()
            If Data.Amount_End = Date.MaxValue Then Data.Amount_End = Now()

            If mvarNotSaved Is Nothing Then mvarNotSaved = New Queue
            If mvarCol Is Nothing Then mvarCol = New List(Of EnergyData)

            Try
                ' The same object goes into the save queue and the in-memory list, so a Duration
                ' that EnergyCalc.Update fills in later also changes the queued object.
                SyncLock mvarCol
                    mvarNotSaved.Enqueue(Data)
                    mvarCol.Add(Data)
                End SyncLock
            Catch ex As Exception
                WriteMon("Error", "Exception adding energy data: " & ex.Message, "#FF0000", 0, "HomeSeer", 0, True, 0, 0)
                Return False
            End Try

            ' Wakes the processing thread, or starts it if it is not running, unless energy is
            ' disabled.
            DataProcMonitor()

            Return True
        End Function

        ''' <summary>
        ''' This adds an array of Energy Data values
        ''' </summary>
        ''' <param name="colData"></param>
        ''' <returns>True if all data was added. False will be returned if any data points failed to be added</returns>
        ''' <remarks></remarks>
        Public Function AddDataArray(colData As EnergyData()) As Boolean
            If mvarCol Is Nothing Then mvarCol = New List(Of EnergyData)

            ' A Nothing array counts as success, and Nothing elements are skipped.
            If colData Is Nothing Then Return True

            If mvarNotSaved Is Nothing Then mvarNotSaved = New Queue
            If mvarCol Is Nothing Then mvarCol = New List(Of EnergyData)

            Dim bError As Boolean = False

            ' A failing element is logged and skipped so the rest of the batch is still added. Any
            ' failure makes the result False.
            For Each objData As EnergyData In colData
                Try

                    If objData Is Nothing Then Continue For

                    'Make sure there is a start date and an end date
                    'It would be difficult to process Energy if a start time was requested, but none was given
                    'or the allowed ranges were exceeded due to a missing end time (most often when the Type is Incremental)
                    'Even if a duration was provided
                    If objData.Amount_Start = Date.MinValue Then objData.Amount_Start = Now()
                    If objData.Amount_Start = Date.MaxValue Then objData.Amount_Start = Now()
                    If objData.Amount_End = Date.MinValue Then objData.Amount_End = Now()
                    If objData.Amount_End = Date.MaxValue Then objData.Amount_End = Now()

                    ' A zero Rate would make every cost zero in EnergyCalc.Update, so it is taken
                    ' as 1 here. AddData keeps the Rate it is given.
                    If objData.Rate = 0 Then objData.Rate = 1

                    SyncLock mvarCol
                        mvarNotSaved.Enqueue(objData)
                        mvarCol.Add(objData)
                    End SyncLock
                Catch ex As Exception
                    WriteMon("Error", "Exception adding energy data element from array: " & ex.Message, "#FF0000", 0, "HomeSeer", 0, True, 0, 0)
                    bError = True
                End Try
            Next

            ' One signal covers the whole batch.
            DataProcMonitor()

            If bError Then
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Starts a new thread when none exists or the previous one has ended, whether by an
        ''' exception or by the Exit Sub in DataProc. Setting the event before the start leaves it
        ''' signalled, so a new thread's first WaitOne returns at once and it runs a second pass.
        ''' </summary>
        Private Sub DataProcMonitor()
            Try
                If gEnableEnergy = False Then
                    Exit Sub
                End If

                If Not Energy_ARE Is Nothing Then
                    Energy_ARE.Set()
                Else
                    Energy_ARE = New Threading.AutoResetEvent(False)
                    Energy_ARE.Set()
                End If

                Dim bStartThread As Boolean = False

                If Energy_DataProc_Thread Is Nothing Then
                    bStartThread = True
                Else
                    If Energy_DataProc_Thread.IsAlive = False Then
                        bStartThread = True
                    End If
                End If

                If bStartThread = True Then
                    Energy_DataProc_Thread = New System.Threading.Thread(AddressOf DataProc)
                    Energy_DataProc_Thread.Name = "EnergyDataProc_" & GTS()
                    Energy_DataProc_Thread.Start()
                End If

            Catch ex As Exception
                fDEBUG_EVENTS("Exception in DataProcMonitor of the Energy class for " & Scheduler.Global_Utils.DeviceName(dvRef) & " :=" & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Runs until the thread is aborted or an exception escapes the loop. Each pass saves
        ''' queued readings, recalculates all calculators and prunes old readings at most every 30
        ''' minutes. It then waits up to 30 seconds or until Energy_ARE is set.
        ''' </summary>
        Friend Sub DataProc()
            Dim bDBError As Boolean = False
            Try
                Dim EC As EnergyCalc = Nothing

                Do
                    ' While the system is paused, queued readings and totals are left untouched.
                    If SyvoNia.Global_Vars.gPauseSystem = False Then

                        bDBError = False

                        If mvarNotSaved Is Nothing = False Then
                            If mvarNotSaved.Count > 0 Then
                                ' Readings are only written when a database size is configured and
                                ' the energy database exists. Otherwise they stay queued.
                                If gEnergySizeMB > 0 Then
                                    If HSDBEnergy Is Nothing = False Then

                                        Dim ColSave As New List(Of EnergyData)
                                        Dim oData As EnergyData = Nothing

                                        ' This loop is entered only when Count is above zero, so
                                        ' the first Dequeue cannot find the queue empty. Continue
                                        ' Do jumps to the Until test, so Nothing entries are
                                        ' dropped without ending the loop.
                                        SyncLock mvarCol
                                        Do
                                            'Process the dequeue now
                                            oData = DirectCast(mvarNotSaved.Dequeue, EnergyData)
                                            If oData Is Nothing Then
                                                Continue Do
                                            Else
                                                ColSave.Add(oData)
                                            End If
                                        Loop Until mvarNotSaved.Count < 1
                                        End SyncLock

                                        ' Everything taken from the queue is written as one batch.
                                        If HSDBEnergy.AddDataRecords(ColSave) = False Then
                                            If bDBError = False Then
                                                WriteMon("Error", "Energy data failed to be added to the energy database - see the log for possible reasons.", "#FF0000", 0, "HomeSeer", 0, True, 0, 0)
                                                ' This flag also stops the pass from looping
                                                ' straight back at Dispose_Finished. A failing
                                                ' database is retried on the next signal or after 30
                                                ' seconds.
                                                bDBError = True
                                            End If

                                            SyncLock mvarCol
                                                For Each oFailed As EnergyData In ColSave
                                                    mvarNotSaved.Enqueue(oFailed)
                                                Next
                                            End SyncLock

                                        End If
                                    End If
                                End If
                            End If
                        End If

                        'Check / Update the EnergyCalculators every so often
                        If mvInstances Is Nothing = False Then

                            If mvInstances.Count < 1 Then
                                ' With no calculators there is nothing to recalculate and no
                                ' window to prune by.
                                GoTo Dispose_Finished
                            End If

                            SyncLock mvInstances.SyncRoot
                                ' Every pass recalculates every calculator over the in-memory
                                ' readings.
                                For x As Integer = 0 To mvInstances.Count - 1
                                    EC = DirectCast(mvInstances.GetByIndex(x), EnergyCalc)
                                    If EC Is Nothing = True Then Continue For
                                    EC.Update()
                                Next
                            End SyncLock

                            ' Pruning runs at most once per half hour.
                            If Now.Subtract(mvarLastCheck).TotalMinutes > 29.9999 Then

                                mvarLastCheck = Now

                                Dim dteLimit As Date = Now
                                SyncLock mvInstances.SyncRoot
                                    For x As Integer = 0 To mvInstances.Count - 1
                                        ' ECD.LateDate holds the start of each calculator's
                                        ' window, so dteLimit ends up as the oldest time any
                                        ' calculator still needs.
                                        EC = DirectCast(mvInstances.GetByIndex(x), EnergyCalc)
                                        If EC Is Nothing = True Then Continue For

                                        'Remove any data that is prior to the earliest date of all energy calculators
                                        If DateTime.Compare(EC.ECD.LateDate, dteLimit) < 0 Then dteLimit = EC.ECD.LateDate

                                    Next
                                End SyncLock

                                ' Exit Sub ends DataProc and its thread, not just this pass, and
                                ' DataProcMonitor starts a new thread on the next add. This
                                ' happens when no window reaches back more than 10 seconds.
                                If Now.Subtract(dteLimit).TotalSeconds < 10 Then Exit Sub

                                ' One hour of margin is kept. Example: with a 7-day and a 1-day
                                ' window at 12:00, readings ending before 11:00 seven days earlier
                                ' are dropped from memory and passed to DeleteEnergyDetail.
                                RemoveData(dteLimit.Subtract(New TimeSpan(1, 0, 0)))
                            End If
                        End If

Dispose_Finished:
                        If Not mvarNotSaved Is Nothing Then
                            ' After a database failure the loop waits instead of retrying at once.
                            If mvarNotSaved.Count > 0 And bDBError = False And gEnergySizeMB > 0 And HSDBEnergy Is Nothing = False Then
                                'More data is waiting to be saved - process it right away
                                Continue Do
                            End If
                        End If
                    End If

                    ' Returns after 30 seconds or as soon as Energy_ARE is set, whichever comes
                    ' first.
                    Energy_ARE.WaitOne(30000, False)

                Loop

            Catch TE As Threading.ThreadAbortException
                'Do nothing because it's a normal shutdown
            Catch Ex As Exception
                WriteMon("Error", "Energy Data Processing Thread encountered an exception: " & Ex.Message, "#FF0000", 0, "HomeSeer", 0, True, 0, 0)
            End Try
        End Sub

        ''' <summary>
        ''' Use to remove all data older than dteStart
        ''' </summary>
        ''' <param name="dteStart"></param>
        Public Function RemoveData(dteStart As Date) As Integer
            ' Removes in-memory readings whose Amount_End is before dteStart, then calls
            ' DeleteEnergyDetail with the same cutoff for this device. Exceptions in the in-memory
            ' part are swallowed. Returns -1 with no database or on an exception; otherwise
            ' returns the database result, which is logged when negative.
            Dim x As Integer

            Try
                SyncLock mvarCol
                    ' The index only advances when nothing is removed, because RemoveAt shifts the
                    ' next item into position x. Nothing entries are kept.
                    Do Until x > mvarCol.Count - 1
                        Dim oData As EnergyData = mvarCol.Item(x)
                        If oData Is Nothing = True Then
                            x += 1
                        Else
                            If DateTime.Compare(oData.Amount_End, dteStart) < 0 Then
                                mvarCol.RemoveAt(x)
                            Else
                                x += 1
                            End If
                        End If
                    Loop

                End SyncLock
            Catch ex As Exception

            End Try

            Try
                If HSDBEnergy Is Nothing = True Then Return -1

                Dim lResult As Integer = HSDBEnergy.DeleteEnergyDetail(dteStart, dvRef)
                If lResult < 0 Then
                    WriteMon("Error", "Operation to remove energy data for device " & Scheduler.Global_Utils.DeviceName(dvRef) & " failed.", "", 0, "HomeSeer", 0, True, 0, 0)
                    Return lResult
                End If

                Return lResult

            Catch ex As Exception
                WriteMon("Error", "Exception in RemoveData (Energy) for device " & Scheduler.Global_Utils.DeviceName(dvRef) & ": = " & ex.Message, "#FF0000", 0, "HomeSeer", 0, True, 0, 0)
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' Returns readings lying wholly inside the range, with both ends inclusive. Readings that
        ''' only overlap it are left out, unlike the proration in EnergyCalc.Update. The list is
        ''' new, but its items are the stored objects.
        ''' </summary>
        Public Function GetData(ByVal dteStart As DateTime, ByVal dteEnd As DateTime) As List(Of EnergyData)
            Dim col As New List(Of EnergyData)

            SyncLock mvarCol
                For Each jData As EnergyData In mvarCol
                    If jData Is Nothing Then Continue For

                    If DateTime.Compare(jData.Amount_Start, dteStart) >= 0 And DateTime.Compare(jData.Amount_End, dteEnd) <= 0 Then col.Add(jData)
                Next
            End SyncLock

            Return col
        End Function

        ''' <summary>
        ''' This will return a collection of EnergyData found in the db
        ''' </summary>
        ''' <param name="dteStart">Start of the range</param>
        ''' <param name="dteEnd">End of the Range</param>
        ''' <param name="dvRefs">A Device Reference number or a List of Device References (1,2,3,4) Leave blank to use all devices assigned to this Energy Device Instance</param>
        ''' <returns>Collection of EnergyData items that were found within the range provided</returns>
        ''' <remarks>Will only return results if Energy logging has been enabled</remarks>
        Public Function GetArchiveData(ByVal dteStart As DateTime, ByVal dteEnd As DateTime, Optional ByVal dvRefs As String = "") As List(Of EnergyData)
            ' With energy disabled an empty list is returned without touching the database.
            If gEnableEnergy = False Then Return New List(Of EnergyData)

            If dvRefs = "" Then dvRefs = dvRef.ToString

            Dim col As List(Of EnergyData) = HSDBEnergy.GetEnergyDataMatch_byDate(dvRefs, dteStart, dteEnd)

            Return col

        End Function

        ''' <summary>
        ''' Add an EnergyCalculator to this Energy Device Collection
        ''' </summary>
        ''' <param name="Name">Name of this calculator</param>
        ''' <param name="Range">Your Allowed Timespan</param>
        ''' <param name="StartBack">Optional: provide to return data starting back a certain amount of time (1 month back for example)</param>
        ''' <param name="RoundDay">If time span is greater than 24 hours - this will cause the start and end times to begin at midnight</param>
        ''' <returns>Empty string on success - error information otherwise</returns>
        ''' <remarks></remarks>
        Public Function AddCalculator(ByVal Name As String, ByVal Range As TimeSpan, ByVal StartBack As TimeSpan,
                                      Optional ByVal RoundDay As Boolean = False) As String
            ' Only a blank name or a zero Range is rejected.
            If String.IsNullOrEmpty(Name) = True Then
                Return "Error, name not provided."
            ElseIf String.IsNullOrEmpty(Name.Trim) = True Then
                Return "Error, name not provided."
            ElseIf Range.TotalSeconds = 0 Then
                Return "Error, Range must be greater than zero."
            End If

            ' The calculator shares mvarCol, so it sees later adds and removals without copying.
            Dim NewCalc As New EnergyCalc(mvarCol)
            NewCalc.ECD.Range = Range
            NewCalc.ECD.StartBack = StartBack
            NewCalc.ECD.RoundDay = RoundDay
            NewCalc.ECD.Name = Name

            Try
                SyncLock mvInstances.SyncRoot
                    mvInstances.Add(NewCalc.ECD.Name, NewCalc)
                End SyncLock
            Catch ex1 As ArgumentException
                Return "Error, Name appears to already be in use: " & Name
            Catch ex2 As Exception
                Return "Error, Exception adding EnergyCalc " & Name & " to the collection: " & ex2.Message
            End Try

            ' Pruning is done here, so the half-hourly check in DataProc starts counting again.
            mvarLastCheck = Now

            Dim dteLimit As Date = Now
            Dim EC As EnergyCalc
            SyncLock mvInstances.SyncRoot
                ' Each calculator is updated first so that its window start is current before the
                ' oldest one is taken.
                For x As Integer = 0 To mvInstances.Count - 1
                    EC = DirectCast(mvInstances.GetByIndex(x), EnergyCalc)
                    If EC Is Nothing = True Then Continue For

                    'Remove any data that is prior to the earliest date of all energy calculators
                    EC.Update()

                    If DateTime.Compare(EC.ECD.LateDate, dteLimit) < 0 Then dteLimit = EC.ECD.LateDate

                Next
            End SyncLock

            ' A window reaching back less than 10 seconds needs no reload or pruning.
            If Now.Subtract(dteLimit).TotalSeconds < 10 Then Return ""

            'See if we have this data in our Energy Data
            Dim bDataMatch As Boolean = False
            ' If some reading already starts at or before the oldest window start, memory covers
            ' the window and is only pruned. Otherwise it is reloaded from the database.
            SyncLock mvarCol
            For Each oData As EnergyData In mvarCol
                If oData Is Nothing Then
                Else
                    If DateTime.Compare(oData.Amount_Start, dteLimit) <= 0 Then
                        bDataMatch = True
                        Exit For
                    End If
                End If
            Next
            End SyncLock

            If bDataMatch = False Then
                'we need to re-fill in our mvarCol
                If HSDBEnergy Is Nothing Then Return ""
                ' Loads from one hour before the oldest window start up to now, the same margin
                ' DataProc keeps when pruning.
                Dim colD As List(Of EnergyData) = HSDBEnergy.GetEnergyDataMatch_byDate(dvRef.ToString(), dteLimit.Subtract(New TimeSpan(1, 0, 0)), Now)
                ' When the database returns nothing, the in-memory readings are kept as they are.
                If colD Is Nothing Then Return ""
                If colD.Count < 1 Then Return ""

                SyncLock mvarCol

                    ' Cleared in place because every calculator holds this same list. Readings
                    ' still waiting in mvarNotSaved stay queued.
                    mvarCol.Clear()

                    For Each oData As EnergyData In colD
                        If oData Is Nothing Then Continue For
                        mvarCol.Add(oData)
                    Next

                    For Each oData As EnergyData In mvarNotSaved
                        If oData Is Nothing Then Continue For
                        mvarCol.Add(oData)
                    Next


                End SyncLock

            Else
                RemoveData(dteLimit.Subtract(New TimeSpan(1, 0, 0)))
            End If

            Return ""
        End Function

        Public Function CalcCount() As Integer
            If mvInstances Is Nothing Then Return 0
            Return mvInstances.Count
        End Function

        ''' <summary>
        ''' Returns Nothing for a blank or unknown name.
        ''' </summary>
        Public Function GetCalc(ByVal Name As String) As EnergyCalc
            If String.IsNullOrEmpty(Name) Then
                Return Nothing
            ElseIf String.IsNullOrEmpty(Name.Trim) Then
                Return Nothing
            End If

            Dim objFound As EnergyCalc

            Try
                SyncLock mvInstances.SyncRoot
                    objFound = DirectCast(mvInstances(Name), EnergyCalc)
                End SyncLock
            Catch ex As Exception
                objFound = Nothing
            End Try

            Return objFound

        End Function

        ''' <summary>
        ''' Index is a position in the list's name order. An out-of-range index gives Nothing.
        ''' </summary>
        Public Function GetCalc(ByVal Index As Integer) As EnergyCalc
            Dim objFound As EnergyCalc

            Try
                SyncLock mvInstances.SyncRoot
                    objFound = DirectCast(mvInstances.GetByIndex(Index), EnergyCalc)
                End SyncLock
            Catch ex As Exception
                objFound = Nothing
            End Try

            Return objFound
        End Function

    End Class

    ''' <summary>
    ''' Totals the Amount and cost of this device's readings over one time window described by ECD.
    ''' </summary>
    <Serializable()> Public Class EnergyCalc
        Private mvarCol As List(Of EnergyData)
        Public ECD As EnergyCalcData = Nothing

        ''' <summary>
        ''' col must be the owning device's list. It is kept by reference, not copied. StartBack
        ''' defaults to zero, which makes the window end now.
        ''' </summary>
        Public Sub New(ByRef col As List(Of EnergyData))
            If col Is Nothing Then
                Throw New Exception("Energy Calculator MUST be provided a collection of EnergyData upon initialization.")
            End If

            mvarCol = col

            ECD = New EnergyCalcData
            ECD.StartBack = New TimeSpan(0)
        End Sub

        Friend Sub Update()
            'Update our calculations

            Dim Early As DateTime
            Dim Late As DateTime

            ' With StartBack zero the window ends now and starts Range earlier. Otherwise it
            ' starts StartBack ago and runs for Range. RoundDay with a Range of at least one day
            ' anchors the window to midnight. Examples at 15:30: Range 1 day with RoundDay gives
            ' yesterday 00:00 to today 00:00. StartBack 30 days, Range 7 days with RoundDay gives
            ' midnight 30 days ago to midnight 23 days ago.
            If ECD.StartBack.TotalSeconds = 0 Then
                If ECD.RoundDay = True And ECD.Range.TotalDays >= 1 Then
                    Early = Now.Date.Subtract(ECD.Range)
                    ' LateDate is given the window start, Early, and Energy uses it as the oldest
                    ' time a calculator needs.
                    ECD.LateDate = Early
                    Late = Now.Date
                Else
                    Early = Now.Subtract(ECD.Range)
                    ECD.LateDate = Early
                    Late = Now
                End If
            Else
                If ECD.RoundDay = True And ECD.Range.TotalDays >= 1 Then
                    Early = Now.Date.Subtract(ECD.StartBack)
                    ECD.LateDate = Early
                    Late = Early.Add(ECD.Range)
                Else
                    Early = Now.Subtract(ECD.StartBack)
                    ECD.LateDate = Early
                    Late = Early.Add(ECD.Range)
                End If
            End If

            ' Totals are cleared before the empty checks, so no readings gives zero, not the
            ' previous result.
            ECD.mvAmount = 0
            ECD.mvCost = 0

            If mvarCol Is Nothing Then Exit Sub
            If mvarCol.Count < 1 Then Exit Sub

            Dim cost As Double = 0

            SyncLock mvarCol
            For Each data As EnergyData In mvarCol
                If data Is Nothing Then Continue For

                'Make sure that data does not end before it starts
                If DateTime.Compare(data.Amount_Start, data.Amount_End) > 0 Then Continue For

                'We have three possibilities
                'A - StartAt is greater than or equal to Early and StartAt is less than or equal to Late
                'B - Endat is less than or equal to Late and EndAt is greater than or equal to Early
                'C - StartAt < Early and EndAt > Late

                'Case A
                If (DateTime.Compare(data.Amount_Start, Early) >= 0 And DateTime.Compare(data.Amount_Start, Late) <= 0) Then
                    'we are good
                ElseIf (DateTime.Compare(data.Amount_End, Late) <= 0 And DateTime.Compare(data.Amount_End, Early) >= 0) Then
                    'good
                ElseIf (DateTime.Compare(data.Amount_Start, Early) < 0 And DateTime.Compare(data.Amount_End, Late) > 0) Then
                    'good
                Else
                    ' Readings wholly outside the window do not reach the totals.
                    Continue For
                End If

                '-----so we have at least one qualifier
                Dim amt As Double

                ' Example: Amount 100 over 2 hours gives amt 200. With Rate 0.15 the cost is 200 /
                ' 1000 * 0.15 = 0.03.
                If DateTime.Compare(data.Amount_Start, Early) >= 0 And DateTime.Compare(data.Amount_End, Late) <= 0 Then
                    'start and end are both within range - easiest to handle
                    If data.Duration = 0 Then
                        ' A zero Duration is filled in with the span in seconds and written back
                        ' onto the shared reading object. A failed conversion leaves it zero.
                        Try
                            data.Duration = Convert.ToInt64(data.Amount_End.Subtract(data.Amount_Start).TotalSeconds)
                        Catch
                        End Try
                    End If
                    If data.Duration = 0 Then
                        amt = data.Amount * data.Amount_End.Subtract(data.Amount_Start).TotalHours
                    Else
                        ' Duration in seconds overrides the span, so 1800 seconds counts as half
                        ' an hour whatever the dates say.
                        amt = data.Amount * (data.Duration / 3600)
                    End If

                    cost = ((amt / 1000) * data.Rate)

                    ' Only positive amounts count. Consumed adds to the totals and every other
                    ' direction subtracts, so a device that produces more than it uses shows a
                    ' negative total.
                    If amt > 0 Then
                        If data.Direction = enumEnergyDirection.Consumed Then
                            ECD.mvAmount += amt
                            ECD.mvCost += cost
                        Else
                            ECD.mvAmount -= amt
                            ECD.mvCost -= cost
                        End If
                    End If
                Else
                    ' In the partial cases below, Duration is filled in but the clipped span is
                    ' used instead.
                    If data.Duration = 0 Then
                        Try
                            data.Duration = Convert.ToInt64(data.Amount_End.Subtract(data.Amount_Start).TotalSeconds)
                        Catch
                        End Try
                    End If
                    If DateTime.Compare(data.Amount_Start, Early) >= 0 And DateTime.Compare(data.Amount_End, Late) > 0 Then
                        ' Only the part before Late counts, at the full Amount rate. Amount 100
                        ' starting one hour before Late gives 100, however long after Late it
                        ' runs.
                        amt = data.Amount * (Late.Subtract(data.Amount_Start).TotalHours)
                        cost = ((amt / 1000) * data.Rate)

                        If amt > 0 Then
                            If data.Direction = enumEnergyDirection.Consumed Then
                                ECD.mvAmount += amt
                                ECD.mvCost += cost
                            Else
                                ECD.mvAmount -= amt
                                ECD.mvCost -= cost
                            End If
                        End If
                    ElseIf DateTime.Compare(data.Amount_Start, Early) < 0 And DateTime.Compare(data.Amount_End, Late) > 0 Then
                        ' Only the part between Early and Late counts.
                        amt = data.Amount * (Late.Subtract(Early).TotalHours)
                        cost = ((amt / 1000) * data.Rate)

                        If amt > 0 Then
                            If data.Direction = enumEnergyDirection.Consumed Then
                                ECD.mvAmount += amt
                                ECD.mvCost += cost
                            Else
                                ECD.mvAmount -= amt
                                ECD.mvCost -= cost
                            End If
                        End If
                    ElseIf DateTime.Compare(data.Amount_Start, Early) < 0 And DateTime.Compare(data.Amount_End, Late) <= 0 Then
                        ' Only the part after Early counts. A reading ending 30 minutes after
                        ' Early gives half its Amount.
                        amt = data.Amount * (data.Amount_End.Subtract(Early).TotalHours)
                        cost = ((amt / 1000) * data.Rate)

                        If amt > 0 Then
                            If data.Direction = enumEnergyDirection.Consumed Then
                                ECD.mvAmount += amt
                                ECD.mvCost += cost
                            Else
                                ECD.mvAmount -= amt
                                ECD.mvCost -= cost
                            End If
                        End If
                    End If
                End If
            Next
            End SyncLock
        End Sub

    End Class

End Module
End Namespace
