' Collects the helper routines shared across the module: logging checks for devices, summaries of
' scheduler events and event groups, small string edits, removal of delayed events, and checks on
' housecode and device code strings. The two logging checks look devices up in DeviceListSync
' under the key "K" followed by the reference number, and default to allowing logging when the
' lookup fails. The public *_Real event functions fetch event groups or events from the shared
' EventManager and pass each one to a private processing function. Those processing functions copy
' names, flags, actions and trigger groups into HomeSeer.PluginSdk.Events data objects.
' FindReplace is reused by RemoveColons, and RemoveDelayedTimer scans every event before removing
' matches from both the database config and EventManager.
Imports System.Text.RegularExpressions
Imports Scheduler
Imports Scheduler.Classes

Namespace SyvoNia
Partial Module Global_Utils 'MODULE holding needed utility functions


    ''' <summary>
    ''' Returns False for Nothing and for any device DeviceIsIO accepts; every other device counts
    ''' as virtual.
    ''' </summary>
    Public Function DeviceIsVirtual(ByRef dv As DeviceClass) As Boolean
        If dv Is Nothing Then Return False
        If SyvoNia.Global_Utils.DeviceIsIO(dv) Then Return False   'not virtual if it's a module
        Return True

    End Function

    ''' <summary>
    ''' Any doubt resolves to True: an empty device list, a reference below 1, a missing entry or a
    ''' failed lookup all allow logging. Only a found device with NO_LOG set returns False.
    ''' </summary>
    Friend Function OKToLog(ByVal ref As Integer) As Boolean
        ' this returns true if a given device is OK to log under normal 
        ' situations.

        If DeviceListSync.Count = 0 Then Return True
        If ref < 1 Then Return True

        Dim dName As DeviceClass = Nothing

        Try
            ' Devices are keyed in DeviceListSync as "K" plus the reference, so ref 42 is looked
            ' up under "K42".
            dName = DirectCast(DeviceListSync(("K" & ref.ToString)), DeviceClass)

            If dName Is Nothing Then Return True

            'see if the NO_LOG flag is set
            If dName.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_LOG) Then
                Return False
            End If
            Return True

        Catch ex As Exception
            ' A bad key or a failed cast lands here and still permits logging, with nothing
            ' written to the monitor.
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Same rule as the reference overload, but it takes the device directly and reports exceptions
    ''' through WriteMon before falling through to True.
    ''' </summary>
    Friend Function OKToLog(ByRef dv As DeviceClass) As Boolean
        ' this returns true if a given device is OK to log under normal 
        ' situations.

        If DeviceListSync.Count = 0 Then Return True
        If dv Is Nothing Then Return True

        Try
            If dv.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_LOG) Then
                Return False
            End If
            Return True

        Catch ex As Exception
            WriteMon("Error", "OKToLog error, " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
        Return True
    End Function

    Public Sub GetDefaultBrowser()
    End Sub

    ''' <summary>
    ''' Returns Nothing when EventManager is not set, when the group lookup throws or finds nothing,
    ''' or when processing throws. Otherwise it returns the summary built by Event_Group_Process.
    ''' </summary>
    Friend Function Event_Group_Info_Real(ByVal GroupRef As Integer) As HomeSeer.PluginSdk.Events.EventGroupData
        If EventManager Is Nothing Then Return Nothing
        Dim tmpEvGroup As EventGroup = Nothing
        Try
            tmpEvGroup = EventManager.GetEvGroup(GroupRef)
        Catch ex As Exception
            tmpEvGroup = Nothing
        End Try
        If tmpEvGroup Is Nothing Then Return Nothing

        Dim tmpData As HomeSeer.PluginSdk.Events.EventGroupData
        Try
            tmpData = Event_Group_Process(tmpEvGroup)
        Catch ex As Exception
            tmpData = Nothing
        End Try
        Return tmpData
    End Function

    ''' <summary>
    ''' Builds a group summary holding counts and the type names of the global actions and
    ''' conditions. Each part sits in its own Try, so a failure reading the actions still lets the
    ''' conditions be filled in.
    ''' </summary>
    Private Function Event_Group_Process(ByRef evGroup As EventGroup) As HomeSeer.PluginSdk.Events.EventGroupData
        If evGroup Is Nothing Then Return Nothing

        Dim rData As New HomeSeer.PluginSdk.Events.EventGroupData
        Dim tStr As List(Of String)

        Try
            If evGroup.GlobalActions IsNot Nothing Then
                ' The count is taken from the collection, but Nothing entries are skipped when
                ' building the array. So a group with 3 global actions, one of them Nothing,
                ' reports a count of 3 and an array of 2 names.
                rData.Global_Actions_Count = evGroup.GlobalActions.Count
                If evGroup.GlobalActions.Count > 0 Then
                    Dim g_actions As EvAct_BASE() = evGroup.GlobalActions.GetAll
                    If g_actions IsNot Nothing Then
                        If g_actions.Count > 0 Then
                            tStr = New List(Of String)
                            For Each act As EvAct_BASE In g_actions
                                If act Is Nothing Then Continue For
                                tStr.Add(act.Action_Type.ToString)
                            Next
                            rData.Global_Actions = tStr.ToArray
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
        End Try

        Try
            If evGroup.GlobalConditions IsNot Nothing Then
                rData.Global_Conditions_Count = evGroup.GlobalConditions.Count
                If evGroup.GlobalConditions.Count > 0 Then
                    Dim g_conditions As EvTrig_BASE() = evGroup.GlobalConditions.GetAll
                    If g_conditions IsNot Nothing Then
                        If g_conditions.Count > 0 Then
                            tStr = New List(Of String)
                            For Each trig As EvTrig_BASE In g_conditions
                                If trig Is Nothing Then Continue For
                                tStr.Add(trig.TriggerType.ToString)
                            Next
                            rData.Global_Conditions = tStr.ToArray
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
        End Try

        ' These assignments are outside any Try, so an exception here reaches the caller. Both
        ' callers catch it.
        rData.GroupID = evGroup.Ref
        rData.GroupName = evGroup.Group

        Return rData
    End Function

    ''' <summary>
    ''' Returns Nothing, not an empty list, when EventManager is unset, the fetch fails or there are
    ''' no groups. Groups that fail processing or fail the ID and name check are dropped silently.
    ''' </summary>
    Friend Function Event_Group_Info_All_Real() As List(Of HomeSeer.PluginSdk.Events.EventGroupData)
        If EventManager Is Nothing Then Return Nothing
        Dim tmpEvGroup As EventGroup = Nothing
        Dim tmpData As HomeSeer.PluginSdk.Events.EventGroupData

        Dim allEvents As List(Of EventGroup) = Nothing
        Try
            allEvents = EventManager.GetAllEvGroups()
        Catch ex As Exception
            allEvents = Nothing
        End Try
        If allEvents Is Nothing Then Return Nothing
        If allEvents.Count < 1 Then Return Nothing

        tmpData = Nothing
        Dim returnValue As New List(Of HomeSeer.PluginSdk.Events.EventGroupData)

        For Each tmpEvGroup In allEvents
            If tmpEvGroup Is Nothing Then Continue For
            tmpData = Nothing
            Try
                tmpData = Event_Group_Process(tmpEvGroup)
                ' Or evaluates both sides, so a Nothing GroupName makes Trim throw even when
                ' GroupID is already below 1. Either way the catch skips the group.
                If tmpData.GroupID < 1 Or String.IsNullOrEmpty(tmpData.GroupName.Trim) Then Continue For

                returnValue.Add(tmpData)
            Catch ex As Exception
                tmpData = Nothing
            End Try

        Next

        Return returnValue
    End Function

    ''' <summary>
    ''' Any exception from EventManager.GetEvent, including EventManager being Nothing, is swallowed
    ''' and yields Nothing.
    ''' </summary>
    Friend Function Event_Info_Real(ByVal evRef As Integer) As HomeSeer.PluginSdk.Events.EventData
        Dim ev As EventClass = Nothing
        Try
            ev = EventManager.GetEvent(evRef)
        Catch ex As Exception
            ev = Nothing
        End Try
        If ev Is Nothing Then Return Nothing

        Return Event_Data_Process(ev)
    End Function

    ''' <summary>
    ''' Fetches every event with the filters "All Groups" and "All Types". Returns Nothing when the
    ''' result is Nothing or empty.
    ''' </summary>
    Friend Function Event_Info_All_Real() As List(Of HomeSeer.PluginSdk.Events.EventData)
        Dim allEvents As List(Of EventClass) = EventManager.GetEvents("All Groups", "All Types")
        If allEvents Is Nothing Then Return Nothing
        If allEvents.Count < 1 Then Return Nothing

        Dim returnValue As New List(Of HomeSeer.PluginSdk.Events.EventData)
        Dim tmpEvData As HomeSeer.PluginSdk.Events.EventData = Nothing

        For Each ev In allEvents
            If ev Is Nothing Then Continue For

            tmpEvData = Event_Data_Process(ev)
            Try
                ' When Event_Data_Process returned Nothing, reading Event_Name throws. The catch
                ' logs the event's name in red and leaves it out of the list. Events with a
                ' Nothing name are skipped without logging.
                If tmpEvData.Event_Name IsNot Nothing Then returnValue.Add(tmpEvData)
            Catch ex As Exception
                WriteMon("Event_Info_All", "Exception generating event information for " & EventName(ev) & ":=" & ex.Message, "#FF0000", 0, "HomeSeer", 0, True, 0, 0)
            End Try

        Next

        Return returnValue

    End Function

    ''' <summary>
    ''' Unlike the all-events version, this adds each processing result as returned, so a Nothing
    ''' from Event_Data_Process ends up as a Nothing entry in the list.
    ''' </summary>
    Friend Function Event_Info_Group_Real(ByVal GroupID As Integer) As List(Of HomeSeer.PluginSdk.Events.EventData)
        Dim allEvents As List(Of EventClass) = EventManager.GetEvents(GroupID, "All Types")
        If allEvents Is Nothing Then Return Nothing
        If allEvents.Count < 1 Then Return Nothing

        Dim returnValue As New List(Of HomeSeer.PluginSdk.Events.EventData)

        For Each ev In allEvents
            If ev Is Nothing Then Continue For
            returnValue.Add(Event_Data_Process(ev))
        Next

        Return returnValue

    End Function

    ''' <summary>
    ''' Returns an ImageDimensions with its default values when the file does not exist or cannot be
    ''' loaded as an image.
    ''' </summary>
    Friend Function GetGraphicDimensions(ByVal GFile As String) As ImageDimensions
        ' this sub will return the graphic dimensions of a graphic file
        Dim tmpImgDIm As New ImageDimensions
        Try
            Dim tmpImage As System.Drawing.Image = Nothing
            If IO.File.Exists(GFile) = False Then
                Return tmpImgDIm
            End If
            tmpImage = System.Drawing.Image.FromFile(GFile)
            If tmpImage Is Nothing Then Return tmpImgDIm
            tmpImgDIm.Width = tmpImage.Width
            tmpImgDIm.Height = tmpImage.Height
            ' Image.FromFile keeps the file open until the image is disposed, so disposing here
            ' releases it once the size has been read.
            tmpImage.Dispose()
            Return tmpImgDIm
        Catch ex As Exception
            Return tmpImgDIm
        End Try
    End Function

    ''' <summary>
    ''' Flattens one event into EventData: identity, group, flags, action descriptions and trigger
    ''' groups. Any exception not caught by an inner Try makes the whole result Nothing.
    ''' </summary>
    Private Function Event_Data_Process(ByRef ev As EventClass) As HomeSeer.PluginSdk.Events.EventData
        If ev Is Nothing Then Return Nothing

        Dim rData As New HomeSeer.PluginSdk.Events.EventData
        Try
            rData.Event_Name = ev.Name
            rData.Event_Ref = ev.evRef
            If ev.EvGroup IsNot Nothing Then
                rData.GroupName = ev.EvGroup.Group
                rData.GroupID = ev.EvGroup.Ref
            End If

            rData.Event_Type = ev.sType
            rData.UserNote = ev.UserNote
            rData.Last_Triggered = ev.Last_Trigger_Time
            Try
                ' The delay is stored as whole seconds, so 90 becomes 00:01:30. If the conversion
                ' throws, Retrigger_Delay keeps its default.
                rData.Retrigger_Delay = New TimeSpan(0, 0, ev.Retrigger_Delay)
            Catch ex As Exception

            End Try

            rData.Flag_Delayed_Event = ev.MiscCheck(evMISC.DelayedEvent)
            rData.Flag_Delete_After_Trigger = ev.MiscCheck(evMISC.DeleteAfterTrigger)
            rData.Flag_Do_Not_Log = ev.MiscCheck(evMISC.DoNotLog)
            ' Enabled is stored inverted, as the IsDisabled flag, so it is negated here.
            rData.Flag_Enabled = Not ev.MiscCheck(evMISC.IsDisabled)
            rData.Flag_Include_in_Powerfail = ev.MiscCheck(evMISC.IncludeInPowerFail)
            rData.Flag_Priority_Event = ev.MiscCheck(evMISC.PriorityEvent)
            rData.Flag_Security = ev.MiscCheck(evMISC.SecurityEvent)
            rData.FlagVoiceCommand = ev.MiscCheck(evMISC.VoiceCommand)

            rData.FlagGoogleDiscoveryEnabled = ev.MiscCheck(evMISC.GoogleSmartHomeDiscoveryEnabled)
            rData.FlagAlexaDiscoveryEnabled = ev.MiscCheck(evMISC.AlexaSmartHomeDiscoveryEnabled)

            Dim tmpstr As String = ""

            'do actions first
            Dim true_acts() As EvAct_BASE = ev.GetEventActions
            If true_acts IsNot Nothing Then
                Dim t_actstrings As New List(Of String)
                ' Action_Count counts Nothing entries too, while Actions lists only the entries
                ' that produced a string. Actions stays unset when the array is empty.
                rData.Action_Count = true_acts.Count

                If true_acts.Count > 0 Then
                    Dim tAct As EvAct_BASE
                    For Each tAct In true_acts
                        Try
                            If tAct Is Nothing Then Continue For
                            ' NULL_Action entries show the type name only. Other actions show
                            ' "Type : Name", and "(Action Name Unavailable)" replaces the name
                            ' when reading it throws.
                            If tAct.Action_Type = ACTION_TYPE.NULL_Action Then
                                tmpstr = tAct.Action_Type.ToString
                            Else
                                tmpstr = tAct.Action_Type.ToString
                                tmpstr &= " : "
                                Try
                                    tmpstr &= tAct.ActionName
                                Catch ex As Exception
                                    tmpstr &= "(Action Name Unavailable)"
                                End Try

                            End If
                            t_actstrings.Add(tmpstr)

                        Catch ex As Exception

                        End Try
                    Next
                    rData.Actions = t_actstrings.ToArray
                End If
            End If

            'Do Conditions next
            Dim tEvTrig As EvTrig_BASE
            Dim tmpTrData As HomeSeer.PluginSdk.Events.EventTriggerGroupData
            Dim tmpTriggerGroupData As New List(Of HomeSeer.PluginSdk.Events.EventTriggerGroupData)
            tEvTrig = Nothing
            Dim tStrs As List(Of String)
            If ev.Triggers IsNot Nothing Then
                rData.Trigger_Count = ev.Triggers.Count
                If rData.Trigger_Count > 0 Then
                    ' Trigger groups are numbered from 0 to GroupCount minus 1. A group with no
                    ' triggers is still added, with its GroupNumber set but Triggers left unset.
                    rData.Trigger_Group_Count = ev.Triggers.GroupCount
                    Dim i As Integer
                    For i = 0 To rData.Trigger_Group_Count - 1
                        Try
                            tmpTrData = Nothing
                            tmpTrData = New HomeSeer.PluginSdk.Events.EventTriggerGroupData
                            tStrs = New List(Of String)

                            tmpTrData.GroupNumber = i
                            If ev.Triggers.CountInGroup(i) > 0 Then
                                Dim c As Integer
                                For c = 0 To ev.Triggers.CountInGroup(i) - 1
                                    Try
                                        ' GetOne takes the index within the group first and the
                                        ' group number second. Its strings follow the same "Type :
                                        ' Name" rule as the actions.
                                        tEvTrig = ev.Triggers.GetOne(c, i)
                                        If tEvTrig Is Nothing Then Continue For
                                        If tEvTrig.TriggerType = TRIGGER_TYPE.NULL_Trigger Then
                                            tmpstr = tEvTrig.TriggerType.ToString
                                        Else
                                            tmpstr = tEvTrig.TriggerType.ToString
                                            tmpstr &= " : "
                                            Try
                                                tmpstr &= tEvTrig.TriggerName
                                            Catch ex As Exception
                                                tmpstr &= "(Trigger Name Unavailable)"
                                            End Try

                                        End If
                                        tStrs.Add(tmpstr)

                                    Catch ex As Exception

                                    End Try
                                Next
                                tmpTrData.Triggers = tStrs.ToArray
                            End If

                            ' A group that throws outside the inner per-trigger Try is left out,
                            ' so Trigger_Groups can hold fewer entries than Trigger_Group_Count.
                            tmpTriggerGroupData.Add(tmpTrData)
                        Catch ex As Exception
                        End Try
                    Next
                    rData.Trigger_Groups = tmpTriggerGroupData.ToArray
                End If
            End If

            'done
            Return rData
        Catch ex As Exception
            ' On failure, the partly built object has its trigger groups cleared and the caller
            ' receives Nothing.
            Dim tmpData() As HomeSeer.PluginSdk.Events.EventTriggerGroupData = Nothing
            rData.Trigger_Groups = tmpData
            rData = Nothing
            Return rData
        End Try

    End Function


    Public Function DeviceAddress(ByRef dv As DeviceClass) As String
        If dv Is Nothing Then Return ""
        Return dv.HSAddress
    End Function

    ''' <summary>
    ''' StartAt is 1-based, and the match ignores case. Example: SearchLine "abcXYdef", SearchFor
    ''' "xy", ReplaceWith "-" gives CharPos 4, Left "abc", then Right of (8-4)-2+1=3 characters
    ''' "def", so the result is "abc-def". SearchLine and SearchFor must not be Nothing, because
    ''' both are uppercased.
    ''' </summary>
    Public Function FindReplace(ByVal SearchLine As String, ByVal SearchFor As String, ByVal ReplaceWith As String, Optional ByVal StartAt As Integer = 1) As String

        ' replaces the first match of SearchFor (ignoring case) with ReplaceWith

        Dim CharPos As Integer = 0
        Dim c, NewLine As String
        NewLine = ""

        ' find character position of match
        CharPos = InStr(StartAt, SearchLine.ToUpper, SearchFor.ToUpper)
        c = SearchLine

        ' With no match the original string is returned unchanged. An empty SearchFor makes InStr
        ' return StartAt, so ReplaceWith is inserted at that position instead.
        If CharPos = 0 Then Return c
        NewLine = ""

        If CharPos > 1 Then NewLine = Left(SearchLine, CharPos - 1)

        NewLine = (NewLine & ReplaceWith)

        ' The tail is appended only when the match ends before the last character, so a match at
        ' the very end produces no Right call.
        If ((CharPos + SearchFor.Length) - 1) < SearchLine.Length Then
            NewLine = (NewLine & Right(SearchLine, (SearchLine.Length - CharPos) - SearchFor.Length + 1))
        End If

        Return NewLine
    End Function

    Public Function GetMachineName() As String
        Dim MachineName As String = ""
        Dim tmp As String = ""
        Dim cnlen As Integer
        Dim space As String = ""
        On Error Resume Next

        space = New String(vbNullChar, 2)

        MachineName = New String(vbNullChar, 255)

        cnlen = InStr(1, MachineName, space)
        tmp = Mid(MachineName, 1, (cnlen - 1))

        Return tmp
    End Function

    ''' <summary>
    ''' Rescans from position 1 after each replacement. The replaced character no longer matches, so
    ''' "a b c" becomes "a_b_c" after three passes and a final pass that finds nothing. A Nothing
    ''' input makes InStr return 0, and Nothing comes back.
    ''' </summary>
    Public Function RemoveSpaces(ByVal st As String) As String
        ' this function replaces all spaces in a string with underlines
        Dim i As Integer = 0

        Do
            i = InStr(1, st, " ")

            If i > 0 Then
                ' The Mid statement overwrites one character in place, so the string length never
                ' changes.
                Mid(st, i, 1) = "_"
            End If
        Loop While i <> 0

        Return st
    End Function

    ''' <summary>
    ''' Works like RemoveSpaces: each pass overwrites the first remaining comma with a period, for
    ''' example "1,5" becomes "1.5".
    ''' </summary>
    Public Function RemoveCommas(ByVal st As String) As String
        ' this function replaces all commas in a string with periods
        Dim i As Integer = 0

        Do
            i = InStr(1, st, ",")

            If i > 0 Then
                Mid(st, i, 1) = "."
            End If
        Loop While i <> 0

        Return st
    End Function

    ''' <summary>
    ''' Each pass finds a colon and then lets FindReplace delete the first one, so "a:b:c" becomes
    ''' "ab:c" and then "abc". Unlike the space and comma versions, the string gets shorter.
    ''' </summary>
    Public Function RemoveColons(ByVal st As String) As String
        ' this function removes all colons from a string
        Dim i As Integer = 0

        Do
            i = InStr(1, st, ":")

            If i <> 0 Then
                st = FindReplace(st, ":", "", 1)
            End If

        Loop While i <> 0

        Return st
    End Function

    ''' <summary>
    ''' Works in two independent passes. The first uses dvRef to find events named "(delayed
    ''' action)" that hold a device action referencing the device. The second uses ev_name to find
    ''' events named "(delayed event)" whose names contain ev_name. Matches from each pass are
    ''' gathered first and then removed from both the database config and EventManager, with each
    ''' removal logged.
    ''' </summary>
    Public Sub RemoveDelayedTimer(ByVal dvRef As Integer, ByRef ev_name As String)
        ' this subroutine removes the delayed timer event associated with 
        ' a device if it exists. It uses the device name to do it
        Dim d As DeviceClass = Nothing
        Dim EvA As EvAct_BASE
        Dim evD As EvACT_DEVICE

        Dim changed As Short = 0
        Dim found As Boolean = False
        Dim EvTmp As EventClass
        Dim evtGroup As New Collection()
        Dim tStr As String = ""
        Try
            d = DirectCast(DeviceListSync(("K" & dvRef.ToString())), DeviceClass)

        Catch ex As Exception
            d = Nothing
        End Try
        If d IsNot Nothing Then
            ' tStr is only used in the monitor message. When the device is not found, the message
            ' shows "(Ref=n)" instead of the device name.
            tStr = Scheduler.Global_Utils.DeviceName(d, False, False, False)
        Else
            tStr = "(Ref=" & dvRef.ToString & ")"
            d = Nothing
        End If

        ' A reference of 0 or below skips the device pass entirely. The name pass still runs if
        ' ev_name is given.
        If dvRef > 0 Then
            found = False

            ' This loop runs once and leaves by Exit Do. An exception throws away any matches, so
            ' this pass then removes nothing (a rescan would throw again).
            Do
                Try
                    Dim allEvents As List(Of EventClass) = EventManager.GetEvents("All Groups", "All Types")
                    For Each EvTmp In allEvents
                        If EvTmp Is Nothing Then Continue For
                        If (InStr(EvTmp.Name.ToLower, "(delayed action)") > 0) Then    'a delayed action event

                            Dim true_acts() As EvAct_BASE = EvTmp.GetEventActions
                            If true_acts Is Nothing Then Continue For

                            For Each EvA In true_acts
                                If EvA.Action_Type = ACTION_TYPE.Device_Action Then
                                    evD = Nothing
                                    Try
                                        evD = DirectCast(EvA, EvACT_DEVICE)
                                    Catch ex As Exception
                                        evD = Nothing
                                    End Try
                                    If evD Is Nothing Then Continue For
                                    If evD.DVRefsContain(dvRef) Then
                                        'found it!
                                        evtGroup.Add(EvTmp)
                                        ' Stops after the first matching device action, so each
                                        ' event is added to evtGroup at most once.
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                    Next
                Catch ex As Exception
                    evtGroup = New Collection()
                    ' If there are errors obtaining the events, move on.
                    Exit Do
                End Try
                Exit Do
            Loop
            ' Removal happens after the scan finishes, so events are not removed while the list
            ' from GetEvents is being enumerated.
            If evtGroup.Count > 0 Then
                For Each EvTmp In evtGroup
                    AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.RemoveEvent, Nothing, EvTmp.evRef)
                    EventManager.RemoveEvent(EvTmp.evRef)
                    WriteMon("Event", "Delayed Device Action Removed For: " & tStr, "", 0, "HomeSeer", 0, True, 0, 0)
                    found = True
                Next
                evtGroup = Nothing
                evtGroup = New Collection()
            End If
        End If

        ' Comparing Nothing with "" is True in Visual Basic, so a Nothing ev_name skips this pass.
        ' This scan has no Try, so exceptions from GetEvents or from a Nothing Name reach the
        ' caller.
        If ev_name <> "" Then
            found = False
            Dim allEvents As List(Of EventClass) = EventManager.GetEvents("All Groups", "All Types")
            For Each EvTmp In allEvents
                If EvTmp Is Nothing Then Continue For
                ' Both tests are lowercased, so matching ignores case. And evaluates both sides,
                ' so every event's name is tested against both substrings.
                If (InStr(EvTmp.Name.ToLower, ev_name.Trim.ToLower) > 0 And InStr(EvTmp.Name.ToLower, "(delayed event)") > 0) Then   'it is a delayed event
                    evtGroup.Add(EvTmp)
                End If
            Next

            If evtGroup.Count > 0 Then
                For Each EvTmp In evtGroup
                    AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.RemoveEvent, Nothing, EvTmp.evRef)
                    EventManager.RemoveEvent(EvTmp.evRef)
                    WriteMon("Event", "Delayed Trigger Event Removed: " & EvTmp.Name, "", 0, "HomeSeer", 0, True, 0, 0)
                    found = True
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Trims and uppercases the value, so " b " is accepted as code 66 ("B"). Strings longer than
    ''' one character after trimming, and anything outside A to Z such as a digit or an accented
    ''' letter, are rejected.
    ''' </summary>
    Public Function CheckValidHC(ByVal hc As String) As Boolean
        Dim tStr As String
        Dim i As Integer
        ' checks the string hc to see that it is a valid housecode.
        ' must be a single ascii alpha character between A and Z
        If hc Is Nothing Then Return False
        If hc.Trim = "" Then Return False
        If Len(hc.Trim) > 1 Then Return False

        Try
            tStr = hc.Trim.ToUpper
            i = Asc(tStr)

            If (i >= Asc("A") And i <= Asc("Z")) Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Val reads only the leading numeric part, so "12abc" passes as 12 and "abc" becomes 0 and
    ''' fails. Nothing compares equal to "" and returns False.
    ''' </summary>
    Public Function CheckValidDC(ByVal dc As String) As Boolean
        Dim i As Integer

        If dc = "" Then Return False
        ' check for null argument
        i = CInt(Val(dc))

        ' CInt rounds before the range test, so "0.6" becomes 1 and passes, while "999.7" becomes
        ' 1000 and fails. A value beyond the Integer range makes CInt throw, and that exception is
        ' not caught here.
        If i >= 1 And i <= 999 Then
            Return True
        Else
            Return False
        End If

    End Function

End Module
End Namespace
