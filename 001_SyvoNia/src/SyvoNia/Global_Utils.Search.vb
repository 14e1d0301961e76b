' Searches scheduler events for text, and supplies small helpers for comma-separated lists and IP
' subnet checks. SearchEvents walks every event returned by EventManager and tests its group,
' name, note and selected trigger and action fields through SearchUtil. It records the label of
' each matching field in a SearchResult, keyed by group, name and reference. Device actions are
' resolved through DeviceListSync and handed to SearchDevices, so a matching device counts as an
' event match. FixSubnet turns a partial IPv4 address into an address and prefix pair, SameSubnet
' compares two addresses under a prefix, and GetIPv4_6 picks a host address of the wanted family.
Imports System.Net
Imports System.Threading
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Management
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Reflection
Imports System.Web.HttpUtility
Imports Scheduler
Imports System.Web
Imports System.Text.RegularExpressions

Imports HomeSeerAPI
Imports System.Net.Mail
Imports Newtonsoft.Json
Imports Scriban
Imports Scriban.Runtime
Imports System.Collections.Generic

Namespace SyvoNia
Partial Module Global_Utils

    ''' <summary>
    ''' Returns a SortedList of SearchResult values, one per event with at least one matching field,
    ''' keyed "Group_Name_Ref". CaseSensitive and RegExpression go unchanged to every SearchUtil
    ''' call and to SearchDevices, so one flag pair governs all fields, including the nested device
    ''' search.
    ''' </summary>
    Public Function SearchEvents(ByVal LookFor As String, Optional ByVal CaseSensitive As Boolean = False, Optional ByVal RegExpression As Boolean = False) As SortedList
        Dim slFound As New SortedList
        ' A null or blank search term returns an empty list before any event is read.
        If LookFor Is Nothing Then Return slFound
        If LookFor.Trim = "" Then Return slFound
        Dim evRoot As EventClass = Nothing
        Dim dvRoot As DeviceClass = Nothing
        Dim OutStr As String = ""
        Try

            Dim SRRec As SearchResult
            ' "All Groups" and "All Types" fetch every event; a null or empty list ends the search
            ' with an empty result.
            Dim eventList As List(Of EventClass) = EventManager.GetEvents("All Groups", "All Types")
            If eventList Is Nothing Then Return slFound

            If eventList.Count < 1 Then Return slFound

            Dim trigger_root As EvTrig_BASE = Nothing 'event trigger structure
            Dim ev_list As Scheduler.Classes.EventClass
            Dim FoundIt As Boolean
            Dim triggers() As Scheduler.Classes.EvTrig_BASE
            For Each ev_list In eventList
                If ev_list Is Nothing Then Continue For
                SRRec = New SearchResult
                FoundIt = False
                ' Null group and name are replaced by "" on the event object itself, so these
                ' writes persist on the event and keep the key built below free of missing parts.
                If ev_list.EvGroup.Group Is Nothing Then ev_list.EvGroup.Group = ""
                If ev_list.Name Is Nothing Then ev_list.Name = ""
                ' Key example: group "Lights", name "Porch On" and reference 12 give "Lights_Porch
                ' On_12". The key is built before any matching, so it does not depend on what was
                ' found.
                OutStr = ev_list.EvGroup.Group & "_" & ev_list.Name & "_" & ev_list.evRef.ToString
                ' Each match hands SearchWhereFrom a label ending in ", ". Several hits in one
                ' event all go to the same SRRec, and the trailing separator is removed after all
                ' checks.
                If SearchUtil(LookFor, ev_list.EvGroup.Group, CaseSensitive, RegExpression) Then SearchWhereFrom(SRRec, "Group, ")
                If SearchUtil(LookFor, ev_list.IOMisc, CaseSensitive, RegExpression) Then SearchWhereFrom(SRRec, "IOMisc, ")
                If SearchUtil(LookFor, ev_list.Name, CaseSensitive, RegExpression) Then SearchWhereFrom(SRRec, "Name, ")
                If SearchUtil(LookFor, ev_list.UserNote, CaseSensitive, RegExpression) Then SearchWhereFrom(SRRec, "Note, ")

                'search event triggers
                triggers = ev_list.Triggers.GetAll
                If triggers IsNot Nothing AndAlso triggers.Count > 0 Then
                For Each trigger_root In triggers
                    ' Only counter, timer, time and voice triggers have a field searched; the
                    ' other listed trigger types are matched by the Select but add no label.
                    Select Case trigger_root.TriggerType
                        Case TRIGGER_TYPE.trigCount
                            ' The cast relies on TriggerType agreeing with the runtime class.
                            ' Trigger casts have no Try of their own, so an exception here reaches
                            ' the outer handler, which ends the whole search.
                            Dim tCount As EvTrig_COUNTER = CType(trigger_root, EvTrig_COUNTER)
                            If SearchUtil(LookFor, tCount.CounterName, CaseSensitive, RegExpression) Then SearchWhereFrom(SRRec, "Trigger Counter Name, ")
                        Case TRIGGER_TYPE.trigTimer
                            Dim tTimer As EvTrig_TIMER = CType(trigger_root, EvTrig_TIMER)
                            If SearchUtil(LookFor, tTimer.TimerName, CaseSensitive, RegExpression) Then SearchWhereFrom(SRRec, "Trigger Timer Name, ")
                        Case TRIGGER_TYPE.trigTime
                            Dim tTime As EvTrig_TIME = CType(trigger_root, EvTrig_TIME)
                            If SearchUtil(LookFor, tTime.ev_time, CaseSensitive, RegExpression) Then SearchWhereFrom(SRRec, "Time, ")
                        Case TRIGGER_TYPE.trigRecurring
                            Dim tRecur As EvTrig_RECURRING = CType(trigger_root, EvTrig_RECURRING)

                        Case TRIGGER_TYPE.trigPlugIn
                            Dim tPlugIn As EvTrig_PLUGIN = CType(trigger_root, EvTrig_PLUGIN)
                        Case TRIGGER_TYPE.trigVoiceRecognition
                            Dim voice As EvTrig_VOICE_REC = CType(trigger_root, EvTrig_VOICE_REC)
                            If SearchUtil(LookFor, voice.VoiceCommand, CaseSensitive, RegExpression) Then SearchWhereFrom(SRRec, "Voice Cmd, ")

                        Case TRIGGER_TYPE.trigDevice
                        Case TRIGGER_TYPE.trigDevice_Value_Changes
                        Case TRIGGER_TYPE.trigControlProgress
                        Case TRIGGER_TYPE.trigAny_Device_Change
                        Case TRIGGER_TYPE.trigHSEvent
                    End Select
                Next
                End If

                'search event actions 
                Dim e_actions() As EvAct_BASE = ev_list.GetAllEventActionsForSearch
                Dim action_root As EvAct_BASE = Nothing
                ' Null actions are skipped. Each action type is cast inside its own Try, so a
                ' failed cast only skips that action and the search goes on.
                If e_actions IsNot Nothing AndAlso e_actions.Count > 0 Then 'any actions are defined
                    For Each action_root In e_actions
                        If action_root Is Nothing Then Continue For
                        Select Case action_root.Action_Type
                            Case ACTION_TYPE.eDevice_Action

                                Dim device_list As SortedList
                                Dim eaDevice As EvACT_DEVICE = Nothing

                                Try
                                    eaDevice = CType(action_root, EvACT_DEVICE)
                                Catch ex As Exception
                                    eaDevice = Nothing
                                End Try

                                If eaDevice Is Nothing Then Continue For

                                Try
                                    Dim refs() As Integer = Nothing
                                    Dim refList As List(Of Integer)
                                    Dim dvaction As EvACT_DEVICE.clsDevAction = Nothing
                                    Dim dvActions As EvACT_DEVICE.clsDevAction() = Nothing
                                    ' Device references below 1 are dropped while collecting, so
                                    ' only positive references reach the device lookup.
                                    dvActions = eaDevice.DVGetAll
                                    If dvActions IsNot Nothing AndAlso dvActions.Count > 0 Then
                                        refList = New List(Of Integer)
                                        For Each dvaction In dvActions
                                            If dvaction Is Nothing Then Continue For
                                            If dvaction.dvRef < 1 Then Continue For
                                            Try
                                                refList.Add(dvaction.dvRef)
                                            Catch ex As Exception

                                            End Try
                                        Next
                                        refs = refList.ToArray
                                    End If
                                    If refs IsNot Nothing AndAlso refs.Count > 0 Then
                                        For Each RefN As Integer In refs
                                            If RefN < 1 Then Continue For
                                            dvRoot = Nothing

                                            Try
                                                ' Devices are looked up in DeviceListSync under "K"
                                                ' followed by the reference; for example, reference
                                                ' 57 uses key "K57". A missing or wrongly typed
                                                ' entry leaves dvRoot Nothing, and that reference is
                                                ' skipped.
                                                dvRoot = CType(DeviceListSync("K" & RefN.ToString), DeviceClass)
                                            Catch ex As Exception
                                                dvRoot = Nothing
                                            End Try

                                            If dvRoot Is Nothing Then Continue For
                                            ' SearchDevices is given just this one device, so a
                                            ' non-empty result means that device matched. Any
                                            ' exception in this block is swallowed, and only the
                                            ' device-action part of this event is lost.
                                            device_list = SearchDevices(LookFor, CaseSensitive, RegExpression, dvRoot)
                                            If device_list.Count > 0 Then SearchWhereFrom(SRRec, "Device Action, ")

                                        Next
                                    End If
                                Catch ex As Exception

                                End Try

                            ' eAdvancedThermSet has an empty body; a VB Case does not fall through
                            ' into eLaunchApp, so it adds nothing.
                            Case ACTION_TYPE.eAdvancedThermSet
                            Case ACTION_TYPE.eLaunchApp

                                Dim eaLaunch As EvACT_LAUNCH = Nothing

                                Try
                                    eaLaunch = CType(action_root, EvACT_LAUNCH)
                                Catch ex As Exception
                                    eaLaunch = Nothing
                                End Try

                                If eaLaunch Is Nothing Then Continue For
                                ' The application path and its parameters are tested separately,
                                ' so one action can add both labels.
                                If SearchUtil(LookFor, eaLaunch.launch_application, CaseSensitive, RegExpression) Then SearchWhereFrom(SRRec, "Launch App, ")
                                If SearchUtil(LookFor, eaLaunch.launch_application_params, CaseSensitive, RegExpression) Then SearchWhereFrom(SRRec, "Launch App Params, ")

                            ' Change-audio, plug-in, play-file, cancel-event and
                            ' remove/delete-device actions are only cast and checked for Nothing.
                            ' None of their fields is searched, so they never add a label.
                            Case ACTION_TYPE.eChangeAudioPerc

                                Dim eaChangeAudio As EvACT_CHANGE_AUDIO = Nothing

                                Try
                                    eaChangeAudio = CType(action_root, EvACT_CHANGE_AUDIO)
                                Catch ex As Exception
                                    eaChangeAudio = Nothing
                                End Try

                                If eaChangeAudio Is Nothing Then Continue For
                            Case ACTION_TYPE.ePlugIn

                                Dim ePlugIn As EvACT_PLUGIN = Nothing

                                Try
                                    ePlugIn = CType(action_root, EvACT_PLUGIN)
                                Catch ex As Exception
                                    ePlugIn = Nothing
                                End Try

                                If ePlugIn Is Nothing Then Continue For


                            Case ACTION_TYPE.eRunScript

                                Dim eaScript As EvACT_SCRIPT = Nothing

                                Try
                                    eaScript = CType(action_root, EvACT_SCRIPT)
                                Catch ex As Exception
                                    eaScript = Nothing
                                End Try

                                If eaScript Is Nothing Then Continue For
                                ' The label reads "Script Name", and the value searched is the
                                ' action's Script field.
                                If SearchUtil(LookFor, eaScript.Script, CaseSensitive, RegExpression) Then SearchWhereFrom(SRRec, "Script Name, ")

                            Case ACTION_TYPE.eSendEmail

                                Dim eaEMail As EvACT_SEND_EMAIL = Nothing

                                Try
                                    eaEMail = CType(action_root, EvACT_SEND_EMAIL)
                                Catch ex As Exception
                                    eaEMail = Nothing
                                End Try

                                If eaEMail Is Nothing Then Continue For
                                ' Subject, body and recipient are each tested, so one e-mail
                                ' action can add up to three labels.
                                If SearchUtil(LookFor, eaEMail.email_subject, CaseSensitive, RegExpression) Then SearchWhereFrom(SRRec, "EMail Subject, ")
                                If SearchUtil(LookFor, eaEMail.email_body, CaseSensitive, RegExpression) Then SearchWhereFrom(SRRec, "EMail Body, ")
                                If SearchUtil(LookFor, eaEMail.email_to, CaseSensitive, RegExpression) Then SearchWhereFrom(SRRec, "EMail To, ")

                            Case ACTION_TYPE.eSpeak_This

                                Dim eaSpeak As EvACT_SPEAK = Nothing

                                Try
                                    eaSpeak = CType(action_root, EvACT_SPEAK)
                                Catch ex As Exception
                                    eaSpeak = Nothing
                                End Try

                                If eaSpeak Is Nothing Then Continue For
                                If SearchUtil(LookFor, eaSpeak.speak_string, CaseSensitive, RegExpression) Then SearchWhereFrom(SRRec, "Speak Text, ")

                            Case ACTION_TYPE.ePlay_WAV_File

                                Dim eaPlaySnd As EvACT_PLAYAUDIOFILE = Nothing

                                Try
                                    eaPlaySnd = CType(action_root, EvACT_PLAYAUDIOFILE)
                                Catch ex As Exception
                                    eaPlaySnd = Nothing
                                End Try

                                If eaPlaySnd Is Nothing Then Continue For

                            Case ACTION_TYPE.eControlCounter
                                Dim eaCounter As EvACT_COUNTER = Nothing

                                Try
                                    eaCounter = CType(action_root, EvACT_COUNTER)
                                Catch ex As Exception
                                    eaCounter = Nothing
                                End Try

                                If eaCounter Is Nothing Then Continue For
                                If SearchUtil(LookFor, eaCounter.CounterName, CaseSensitive, RegExpression) Then SearchWhereFrom(SRRec, "Counter Name, ")
                                ' CounterAction is searched through its ToString text, so the
                                ' action type is matched as text by the same rules as the other
                                ' fields.
                                If SearchUtil(LookFor, eaCounter.CounterAction.ToString, CaseSensitive, RegExpression) Then SearchWhereFrom(SRRec, "Counter Action Type, ")
                            Case ACTION_TYPE.eCancelEvent
                                Dim eaCancelEvent As EvACT_CANCEL_EVENT = Nothing

                                Try
                                    eaCancelEvent = CType(action_root, EvACT_CANCEL_EVENT)
                                Catch ex As Exception
                                    eaCancelEvent = Nothing
                                End Try

                                If eaCancelEvent Is Nothing Then Continue For
                            Case ACTION_TYPE.eREM_DEL_DEVICE

                                Dim eaRemDelDevice As EvACT_REM_DEL_DEVICE = Nothing

                                Try
                                    eaRemDelDevice = CType(action_root, EvACT_REM_DEL_DEVICE)
                                Catch ex As Exception
                                    eaRemDelDevice = Nothing
                                End Try

                                If eaRemDelDevice Is Nothing Then Continue For
                            Case ACTION_TYPE.eControlTimer
                                Dim eaTimer As EvACT_TIMER = Nothing

                                Try
                                    eaTimer = CType(action_root, EvACT_TIMER)
                                Catch ex As Exception
                                    eaTimer = Nothing
                                End Try

                                If eaTimer Is Nothing Then Continue For
                                ' Timer name and action type are handled like the counter fields
                                ' above; the action type is matched through its ToString text.
                                If SearchUtil(LookFor, eaTimer.TimerName, CaseSensitive, RegExpression) Then SearchWhereFrom(SRRec, "Timer Name, ")
                                If SearchUtil(LookFor, eaTimer.TimerAction.ToString, CaseSensitive, RegExpression) Then SearchWhereFrom(SRRec, "Timer Action Type, ")

                            ' These action types, and the global-condition block below, add no
                            ' labels.
                            Case ACTION_TYPE.eHTTP
                            Case ACTION_TYPE.eMCIcmd
                            Case ACTION_TYPE.eSetVar
                            Case ACTION_TYPE.eSetVar_fromAdvStat
                            Case ACTION_TYPE.eShowMessage
                            Case ACTION_TYPE.eWaitFor

                        End Select

                    Next
                End If

                'search event condtions
                If ev_list.EvGroup IsNot Nothing AndAlso ev_list.EvGroup.GlobalConditions IsNot Nothing AndAlso ev_list.EvGroup.GlobalConditions.Count > 0 Then

                End If
                'Check if there's a comma and space on the end of the "FoundIn" string; clear it if so
                If SRRec.WhereFrom.EndsWith(", ") Then
                    ' Example: "Name, Note, " becomes "Name, Note".
                    SRRec.WhereFrom = SRRec.WhereFrom.Substring(0, SRRec.WhereFrom.Length - 2)
                End If
                ' Events with no label are not added, so the result holds only matching events.
                If SRRec.WhereFrom.Trim = "" Then Continue For
                Try
                    SRRec.ev = ev_list
                    ' SortedList.Add throws on a duplicate key and the exception is swallowed. A
                    ' second event with the same group, name and reference text is therefore left
                    ' out.
                    slFound.Add(OutStr, SRRec)
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception
            ' Any other exception is logged, and the results gathered so far are returned, so a
            ' failure partway through gives a partial list.
            WriteMon("Error", "Exception processing devices in SearchDevices" & " (" & Erl().ToString & "): " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Return slFound
        End Try
        Return slFound
    End Function

    ''' <summary>
    ''' Returns True when LookFor occurs in LookIn; a null or whitespace-only value for either gives
    ''' False. In regex mode LookFor is used untrimmed as the pattern, and an invalid pattern gives
    ''' False instead of an error. In plain mode LookFor is trimmed and matched as a substring,
    ''' lower-casing both sides unless CaseSensitive.
    ''' </summary>
    Private Function SearchUtil(ByVal LookFor As String, ByVal LookIn As String, Optional ByVal CaseSensitive As Boolean = False, Optional ByVal RegExpression As Boolean = False) As Boolean
        Dim found As Boolean = False
        Dim ro As RegexOptions = Nothing
        If LookFor Is Nothing Then Return False
        If LookIn Is Nothing Then Return False
        If LookFor.Trim = "" Then Return False
        If LookIn.Trim = "" Then Return False
        If CaseSensitive Then
            ro = RegexOptions.None
        Else
            ro = RegexOptions.IgnoreCase
        End If
        If RegExpression Then
            Try
                ' Example: the pattern "^Porch" matches "Porch Light" but not "Back Porch".
                Dim LookForRegEx As New Regex(LookFor, ro)
                Return LookForRegEx.IsMatch(LookIn)
            Catch ex As Exception
                Return False
            End Try
        Else
            If CaseSensitive Then
                If LookIn.Contains(LookFor.Trim) Then Return True
            Else
                ' Example: a plain search for " porch " in "Back Porch" is trimmed to "porch" and
                ' matches after lower-casing.
                If LookIn.ToLower.Contains(LookFor.Trim.ToLower) Then Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Items are trimmed and compared case-sensitively with the trimmed name. For example, list "a,
    ''' b ,c" with name "b" gives 1, and name "B" gives 0.
    ''' </summary>
    Public Function SearchList(ByVal str_list As String, ByVal str_name As String) As Integer
        ' looks for a value in a comma separated list
        ' returns 0 if nothing found, 1 if something found

        Dim s() As String
        Dim i As Integer

        If String.IsNullOrEmpty(str_list) Then Return 0
        If String.IsNullOrEmpty(str_name) Then Return 0

        Try
            s = str_list.Split(",")

            For i = 0 To UBound(s)
                If s(i).Trim = str_name.Trim Then
                    Return 1
                End If
            Next i
            Return 0
        Catch
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Items exactly equal to str_search are replaced, with no trimming, and the list is then
    ''' rebuilt without empty items. Example: "a,b,,c" with "b" replaced by "" gives "a,c". On an
    ''' exception, such as a null list, the input is returned unchanged.
    ''' </summary>
    Public Function ReplaceInList(ByVal str_list As String, ByVal str_search As String, ByVal str_replace As String) As String
        ' replaces a value in a comma separated list

        Dim s() As String
        Dim i As Integer
        Dim out_string As String = ""

        Try
            s = str_list.Split(",")

            For i = 0 To UBound(s)
                If (s(i) = str_search) Then
                    s(i) = str_replace
                End If

            Next i

            For i = 0 To UBound(s)
                If s(i) <> "" Then
                    If out_string = "" Then
                        out_string = s(i)
                    Else
                        out_string = out_string & "," & s(i)
                    End If
                End If

            Next i
        Catch ex As Exception
            Return str_list
        End Try

        Return out_string
    End Function
    Public Function FixSubnet(ByRef AddressIn As String) As Array
        ' formats an IP address into a standard format for setting subnets
        ' examples :
        ' 1 -> 1.0.0.0/8
        ' 192.168 -> 192.168.0.0/16
        ' 10.1.104.1 -> 10.1.104.1/32

        Dim parts() As String
        Dim iT As Short

        Dim v(1) As Object
        Try
            v(0) = "0.0.0.0"
            v(1) = 32

            Dim FixedSubnet As Object()
            FixedSubnet = New Object(1) {}
            ' FixedSubnet starts as a copy of v, so filling it never alters the fallback pair
            ' returned on failure.
            v.CopyTo(FixedSubnet, 0)

            'Validates 'AddressIn' and checks patterns that are not accepted.
            If IsNothing(AddressIn) OrElse AddressIn = "" OrElse AddressIn.Contains(":") Then
                Return v
            End If
            ' IPv6 text (any colon), input that already carries a prefix, and null or empty input
            ' all return the default pair.
            If AddressIn.Contains("/") Then
                Return v
            End If

            parts = Split(AddressIn, ".")

            For iT = 0 To CShort(UBound(parts))
                ' Each part goes through Val, which reads the leading number and gives 0 for text
                ' without one. So "192.abc" becomes "192.0", and leading zeros are dropped ("010"
                ' becomes "10").
                parts(iT) = Convert.ToInt32(Val(parts(iT).Trim)).ToString
            Next

            ' Case numbers are UBound values, one less than the number of dotted parts.
            Select Case UBound(parts)
                Case 3
                    FixedSubnet(0) = Join(parts, ".")
                    If parts(3) = "0" Or parts(3) = "255" Then
                        FixedSubnet(1) = 24 ' /24 subnet 
                    Else
                        FixedSubnet(1) = 32 ' /32 subnet 
                    End If

                Case 2
                    FixedSubnet(0) = Join(parts, ".") & ".0"
                    FixedSubnet(1) = 24 ' /24 subnet 

                Case 1
                    FixedSubnet(0) = Join(parts, ".") & ".0.0"
                    FixedSubnet(1) = 16 ' /16 subnet 

                Case 0
                    FixedSubnet(0) = parts(0) & ".0.0.0"
                    FixedSubnet(1) = 8 ' /8 subnet 

                ' Five or more parts fall through to the default pair.
                Case Else
                    Return v 'incoming doesn't contain anything valid
            End Select

            'Checks 'FixedSubnet(0)' to determine whether or not an IP address consists of valid formatting.
            Dim sIp As String = CStr(FixedSubnet(0))
            Dim success As IPAddress = Nothing
            If Not System.Net.IPAddress.TryParse(sIp, success) Then
                Return v
            Else
                Return FixedSubnet
            End If

        Catch ex As Exception
            WriteMon("Error", "Exception in FixSubnet (" & Erl().ToString & "):" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Return v
        End Try

    End Function

    ''' <summary>
    ''' Returns True when LocalAddress and RemoteAddress agree on their first IPPrefix bits.
    ''' Unparsable addresses and a prefix of 0 or less give False. A loopback remote address then
    ''' gives True before the family and range checks; different families, or a prefix above 32
    ''' (IPv4) or 64 (IPv6), give False.
    ''' </summary>
    Public Function SameSubnet(ByVal LocalAddress As String, ByVal IPPrefix As Integer, ByVal RemoteAddress As String) As Boolean

        Try
            Dim localIP As IPAddress = Nothing        ' local address
            Dim remoteIP As IPAddress = Nothing       ' remote address

            If IsNothing(LocalAddress) OrElse Not (System.Net.IPAddress.TryParse(LocalAddress, localIP)) Then Return False
            If IsNothing(RemoteAddress) OrElse Not (System.Net.IPAddress.TryParse(RemoteAddress, remoteIP)) Then Return False

            If IsNothing(IPPrefix) OrElse IPPrefix <= 0 Then Return False

            ' Remote address will be IPV4 or IPV6 loopback: Return True
            If remoteIP.Equals(IPAddress.Loopback) Or remoteIP.Equals(IPAddress.IPv6Loopback) Then Return True

            ' Addresses must be in the same address family (ie. IPV4 or IPV6)
            If Not localIP.AddressFamily = remoteIP.AddressFamily Then Return False

            Dim maxPossibleIPPrefix As Integer   ' max possible IPPrefix to match length of PC's selected IP
            If remoteIP.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then         ' IP V4 Adress
                maxPossibleIPPrefix = 32
            ElseIf remoteIP.AddressFamily = Net.Sockets.AddressFamily.InterNetworkV6 Then   ' IP V6 Address
                ' Both the mask and the address bit arrays are sized to this limit, so for IPv6
                ' only the first 64 bits of the address take part.
                maxPossibleIPPrefix = 64
            Else
                Return False
            End If

            If IPPrefix > maxPossibleIPPrefix Or IPPrefix < 0 Then Return False

            ' The mask starts all false; the first IPPrefix address bits are then set true, most
            ' significant bit first within each byte, matching the bit order of the address arrays.
            Dim netRemote As New BitArray(maxPossibleIPPrefix, False) ' remote subnet BitArray
            netRemote.Length = maxPossibleIPPrefix  ' use entire length of BitArray for subnet mask
            For K As Integer = 0 To IPPrefix - 1
                ' A BitArray built from bytes puts each byte's least significant bit at the lowest
                ' index, so mask bit K maps to (K\8)*8+7-(K Mod 8); for example, K=0 gives index 7
                ' and K=9 gives index 14.
                netRemote((K \ 8) * 8 + 7 - (K Mod 8)) = True
            Next
            Dim arrWork As New BitArray(localIP.GetAddressBytes) 'get bytes of pc IP address
            ' Both address arrays are cut or padded to the mask length so the And operations below
            ' line up bit for bit.
            arrWork.Length = maxPossibleIPPrefix  ' use entire length of BitArray for local address
            Dim arrWork2 As New BitArray(remoteIP.GetAddressBytes)
            arrWork2.Length = maxPossibleIPPrefix  ' use entire length of BitArray for remote address

            ' BitArray.And changes arrWork in place and returns it, so locSub is the same object
            ' as arrWork, and remSub the same as arrWork2.
            Dim locSub As BitArray = arrWork.And(netRemote) 'determine subnet of local pc bitwise
            Dim remSub As BitArray = arrWork2.And(netRemote) ' Determine subnet of remote client bitwise

            For J As Integer = 0 To remoteIP.GetAddressBytes.Length - 1
                For I As Integer = J * 8 + 7 To J * 8 Step -1
                    If netRemote(I) Then    'once we are outside the network mask bits we are done
                        'check for equality of current bit...if different subnets, return false. (can have at most one iteration for IP v4)
                        If locSub(I) <> remSub(I) Then Return False
                    Else
                        Return True         ' MATCH !!!
                    End If
                Next
            Next
            Return True
        Catch ex As Exception
            ' Any exception is logged and reported as not in the same subnet.
            WriteMon("Error", "In SameSubnet: " & ex.Message & " Line: " & Err.Erl.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The first address is read before the loop as a fallback, so AddressList must be non-empty.
    ''' For IPv4, the first in-family address accepted by IPV4AppearsValid wins, and loopback is
    ''' returned if none is accepted. For IPv6, the first in-family address is returned unchecked,
    ''' or the first address of any family if none exists.
    ''' </summary>
    Public Function GetIPv4_6(ByVal ipHostInfo As System.Net.IPHostEntry, ByVal AddrFamily As Sockets.AddressFamily) As IPAddress
        ' This will return the first address that matches the Address Family (IPV4 or IPV6)
        Dim i As Integer
        Dim ValidIP As Boolean = False
        Dim retAddress As System.Net.IPAddress
        retAddress = ipHostInfo.AddressList(0)

        For i = 0 To UBound(ipHostInfo.AddressList)
            If ipHostInfo.AddressList(i) Is Nothing Then Continue For
            If ipHostInfo.AddressList(i).AddressFamily = AddrFamily Then
                ' Each candidate is logged only when bit 512 of gDebug is set.
                If (Scheduler.Global_Vars2.gDebug And 512) <> 0 Then fDEBUG_SERVER("Found IP Address: " & ipHostInfo.AddressList(i).ToString)
                ' check to ensure only a valid IPV4 or V6 (same as address family)
                If AddrFamily = Sockets.AddressFamily.InterNetwork Then
                    ' IPV4 Checks
                    If IPV4AppearsValid(ipHostInfo.AddressList(i).ToString) Then
                        retAddress = ipHostInfo.AddressList(i) ' give up trying to find valid later on as we have one !
                        ValidIP = True
                        Exit For
                    End If
                Else
                    ' IPV6 Checks
                    retAddress = ipHostInfo.AddressList(i)
                    Exit For
                End If
            Else
                If (Scheduler.Global_Vars2.gDebug And 512) <> 0 Then fDEBUG_SERVER("Found IP Address (Out of Family): " & ipHostInfo.AddressList(i).ToString)
            End If
        Next
        ' Because of this check, an IPv4 request never falls back to AddressList(0), even when
        ' that entry is itself IPv4.
        If AddrFamily = Sockets.AddressFamily.InterNetwork And Not ValidIP Then
            Return IPAddress.Loopback
        End If
        Return retAddress
    End Function
End Module
End Namespace
