' Helpers of the event and device model, module Scheduler.Global_Utils. The members moved here from
' 001's Global_Utils keep their lines; 001's own work (log, saving, device values) is reached through
' the SyvoNiaEvents seam.
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports Scheduler.Classes

Namespace Global.Scheduler

Partial Public Module Global_Utils

        ''' <summary>
        ''' Built the first time a pattern is checked and reused by every later check, so the
        ''' assembly name is not rebuilt on each call.
        ''' </summary>
        Private assemName As AssemblyName

    ''' <summary>
    ''' A pattern is valid only if Regex.CompileToAssembly accepts it, or, where the runtime cannot
    ''' write that assembly (Mono), if Regex parses it. Any other exception counts as invalid. Nothing, empty or whitespace-only patterns are rejected
    ''' before compiling, and Pattern is never modified.
    ''' </summary>
    Public Function RegExPatternValid(ByRef Pattern As String) As Boolean

        If Pattern Is Nothing Then Return False
        If String.IsNullOrEmpty(Pattern) Then Return False
        If String.IsNullOrEmpty(Pattern.Trim) = True Then Return False

        Try
            ' The pattern is described as a single non-public type in a one-element array, which
            ' is the form CompileToAssembly takes; RegexOptions.Compiled makes it compile the
            ' pattern as well as parse it.
            Dim regexNetInfo As New RegexCompilationInfo(Pattern, RegexOptions.Compiled, "RegExTest", "HomeSeer.Scheduler.Events.RegExTest", False)
            Dim regexNetCompilationInfo(0) As RegexCompilationInfo
            regexNetCompilationInfo(0) = regexNetInfo
            If assemName Is Nothing Then
                assemName = New System.Reflection.AssemblyName("HomeSeerRegexLib, Version=1.0.0.1001, Culture=neutral, PublicKeyToken=null")
            End If
            ' Compiling parses the pattern first, so a malformed pattern such as "(abc" raises
            ' ArgumentException here and the next Catch returns False.
            Regex.CompileToAssembly(regexNetCompilationInfo, assemName)
        Catch ex As ArgumentException   ' pattern is not compiled
            Return False
        Catch ex As PlatformNotSupportedException
            ' On a runtime that cannot compile to an assembly, the pattern is instead checked by
            ' constructing a Regex; if that raises anything the result is False, otherwise control
            ' leaves the Try and reaches Return True.
            Try : Dim r As New Regex(Pattern) : Catch : Return False : End Try
        Catch ex As Exception
            Return False
        End Try
        ' Reached only after the compile succeeded or, on the fallback path, after the Regex
        ' constructor accepted the pattern.
        Return True
    End Function

    Public Function EventName(ByVal ev As EventClass) As String
        ' this returns the name of a given event object

        If ev Is Nothing Then Return "(Event Not Found)"
        ' The group name comes first, joined by one space; an event "Porch On" in group "Lights"
        ' gives "Lights Porch On". EvGroup resolves the group from its stored Ref on first use.
        Return (ev.EvGroup.Group & " " & ev.Name)

    End Function

    Public Function EventName(ByVal evRef As Integer) As String
        ' this returns the name of a given event object
        If EventManager Is Nothing Then Return "(Could not determine name)"
        Dim ev As EventClass = Nothing
        ' Looked up through the event manager by reference; the null check above keeps this from
        ' running before the manager exists.
        ev = EventManager.GetEvent(evRef)
        If ev Is Nothing Then Return "(Event Not Found)"
        Return (ev.EvGroup.Group & " " & ev.Name)

    End Function

        ''' <summary>
        ''' Units are written largest first, and the ShowDay flag records that a larger unit has
        ''' already been written; from then on every smaller unit is written even when zero. With
        ''' Scales and LongScales, 1 day 2 h 3 m 4 s gives "1 Day, 2 Hours, 3 Minutes, 4 Seconds";
        ''' short scales give "1d, 2h, 3m, 4s". Without Scales it gives "1.2:03:04". A zero span
        ''' gives "0" with IncludeSeconds and "" without.
        ''' </summary>
        Public Function FormatTimeSpan(ByVal TS As TimeSpan, ByVal IncludeSeconds As Boolean, ByVal Scales As Boolean, ByVal LongScales As Boolean) As String
            Dim Result As String = ""
            Dim ShowDay As Boolean = False

            If TS.Days > 0 Then
                ' Years are whole 365.25-day blocks: 400 days gives 1 year.
                Dim TSYears As Integer = Convert.ToInt32(Math.Floor(TS.Days / 365.25))
                Dim TSDays As Integer
                If TSYears > 0 Then
                    ShowDay = True
                    ' Mod on the Double leaves 34.75 for 400 days, and Convert.ToInt32 rounds that
                    ' to 35 days.
                    TSDays = Convert.ToInt32(TS.Days Mod 365.25)

                    Result = TSYears.ToString
                    If Scales Then
                        If LongScales Then
                            If TSYears = 1 Then
                                Result &= " Year"
                            Else
                                Result &= " Years"
                            End If
                        Else
                            Result &= "y"
                        End If
                    Else
                        ' Without scales, years end with "-", so 400 days starts as "1-" and then
                        ' "35." from the padded day count below.
                        Result &= "-"
                    End If
                Else
                    TSDays = TS.Days
                End If
                ' Days are written when years were written, even as 0, or when any days remain.
                If (ShowDay = True) Or (TSDays > 0) Then
                    If Scales Then
                        Result &= IIf(ShowDay, ", ", "") & TSDays.ToString & IIf(LongScales, IIf(TSDays = 1, " Day", " Days"), "d")
                        ShowDay = True
                    Else
                        If ShowDay = True Then
                            Result &= TSDays.ToString("00") & "."
                        Else
                            ShowDay = True
                            Result &= TSDays.ToString & "."
                        End If
                    End If
                End If
            End If

            If (ShowDay = True) Or (TS.Hours > 0) Then
                If Scales Then
                    Result &= IIf(ShowDay, ", ", "") & TS.Hours.ToString & IIf(LongScales, IIf(TS.Hours = 1, " Hour", " Hours"), "h")
                    ShowDay = True
                Else
                    ' Hours are never zero-padded in the plain form, so the result reads "1.2:"
                    ' rather than "1.02:".
                    Result &= TS.Hours.ToString & ":"
                    ShowDay = True
                End If
            End If

            If (ShowDay = True) Or (TS.Minutes > 0) Then
                If Scales Then
                    Result &= IIf(ShowDay, ", ", "") & TS.Minutes.ToString & IIf(LongScales, IIf(TS.Minutes = 1, " Minute", " Minutes"), "m")
                    ShowDay = True
                Else
                    ' Minutes are padded to two digits only after a larger unit was written: 65
                    ' seconds gives "1:05", but 5 seconds gives "5".
                    If ShowDay = True Then
                        Result &= TS.Minutes.ToString("00") & IIf(IncludeSeconds, ":", "")
                    Else
                        ShowDay = True
                        Result &= TS.Minutes.ToString & IIf(IncludeSeconds, ":", "")
                    End If
                End If
            End If

            If IncludeSeconds = True Then
                If Scales Then
                    Result &= IIf(ShowDay, ", ", "") & TS.Seconds.ToString & IIf(LongScales, IIf(TS.Seconds = 1, " Second", " Seconds"), "s")
                    ShowDay = True
                Else
                    If ShowDay = True Then
                        Result &= TS.Seconds.ToString("00")
                    Else
                        Result &= TS.Seconds.ToString
                    End If
                End If
            End If
            Return Result

        End Function

        Public Function ValidEmailAddress(ByRef eAddress As String) As Boolean

            If eAddress Is Nothing Then Return False
            If String.IsNullOrEmpty(eAddress) Then Return False
            If String.IsNullOrEmpty(eAddress.Trim) Then Return False

            Dim regexString As String = "^([0-9a-zA-Z]([-\.\w]*[0-9a-zA-Z])*@([0-9a-zA-Z][-\w]*[0-9a-zA-Z]\.)+[a-zA-Z]{2,9})$"

            If System.Text.RegularExpressions.Regex.IsMatch(eAddress, regexString) Then

                Return True

            End If

            Return False

        End Function

    ''' <summary>
    ''' Blank Host or Instance are replaced with "*" on the object passed in, so the caller's object
    ''' is changed too. Host "Kitchen" with an empty Instance gives "Kitchen:*"; HSTouch is not
    ''' written.
    ''' </summary>
    Public Function SCString(ByVal SC As clsSpeakerClientInfo) As String
        SCString = ""
        If SC Is Nothing Then Exit Function

        If SC.Host Is Nothing Then SC.Host = ""
        If String.IsNullOrEmpty(SC.Host.Trim) Then SC.Host = "*"

        If SC.Instance Is Nothing Then SC.Instance = ""
        If String.IsNullOrEmpty(SC.Instance.Trim) Then SC.Instance = "*"

        Return SC.Host.Trim & ":" & SC.Instance.Trim
    End Function

    ''' <summary>
    ''' Reads the "host:instance" form that SCString writes, plus an optional third field. Text
    ''' without a colon becomes that host with instance "*". More than three fields give Nothing.
    ''' </summary>
    Public Function SCStringDecode(ByVal sIN As String) As clsSpeakerClientInfo

        Dim sc As clsSpeakerClientInfo = Nothing
        If sIN Is Nothing Then Return sc
        If String.IsNullOrEmpty(sIN.Trim) Then Return sc

        sc = New clsSpeakerClientInfo

        If sIN.Contains(":") = False Then
            sc.Host = sIN.Trim
            sc.Instance = "*"
            sc.HSTouch = False
            Return sc
        End If

        Dim args() As String = Split(sIN, ":")
        If args Is Nothing Then Return Nothing

        If args.Length = 1 Then
            sc.Host = args(0).Trim
            sc.Instance = "*"
            sc.HSTouch = False
            Return sc
        End If

        If args.Length = 2 Then
            sc.Host = args(0).Trim
            ' An empty second field, as in "Den:", stays empty here rather than becoming "*".
            sc.Instance = args(1).Trim
            sc.HSTouch = False
            Return sc
        End If

        If args.Length = 3 Then
            sc.Host = args(0).Trim
            sc.Instance = args(1).Trim
            If args(2) Is Nothing Then args(2) = ""
            ' The third field marks an HSTouch client only when it is "hst" in any case;
            ' "Den:1:HST" gives Host "Den", Instance "1", HSTouch True.
            sc.HSTouch = IIf(args(2).Trim.ToLower = "hst", True, False)
            Return sc
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Runs the group's shared conditions for the event at timeval. Consecutive conditions with the
    ''' same TriggerGroupID form a group whose members must all hold; the groups are alternatives,
    ''' so the first group that holds makes the result True. True when the event has no group or the
    ''' group has no conditions.
    ''' </summary>
    Public Function CheckGlobalConditions(ByRef ev As Classes.EventClass, timeval As Date) As Boolean


        If ev Is Nothing Then Return False

        Dim evt As Classes.EvTrig_BASE = Nothing


        'Return True If we have no group, no Global Condition triggers
        If ev.EvGroup Is Nothing Then
            Return True
        End If

        'Check Group Conditions
        With ev.EvGroup

            Dim triggers() As EvTrig_BASE = Nothing
            Dim etdd As EvTrig_BASE = Nothing
            Dim test_is_true As Boolean = False
            Dim trigger_group As Short = -1

            Try
                ' Gives a group saved without conditions an empty collection, so the Count check
                ' below returns True.
                If .GlobalConditions Is Nothing Then .GlobalConditions = New clsTriggersInEvent(TriggerGroupID:=-1, GlobalCondition:=True)

                If .GlobalConditions.Count = 0 Then
                    Return True
                End If

                'Check the date in the timeval passed
                If DateTime.Compare(timeval.Date, #1/1/2000#) < 0 Then
                    ' Times dated before 1 January 2000 never pass.
                    Return False
                End If

                'Check the time in the timeval passed
                If DateTime.Compare(timeval, DateTime.MinValue) = 0 Then
                    Return False
                End If

                triggers = .GlobalConditions.GetAll()

                If triggers Is Nothing Then
                    Return True
                End If

                If triggers.Count < 1 Then
                    Return True
                End If

                For Each etdd In triggers
                    If etdd Is Nothing Then Continue For

                    ' A changed group ID starts a new group. If the group just finished held, the
                    ' result is True and the new group is not evaluated. For IDs 1, 1, 2 where
                    ' both 1s hold, the 2 is never checked.
                    If Not etdd.TriggerGroupID = trigger_group Then
                        If test_is_true Then Return True
                        'We checked all the sub triggers and they all were true, event should fire!
                        'oops, we started a new group on the next sub trigger so we are done 
                        trigger_group = etdd.TriggerGroupID
                        test_is_true = True
                    Else
                        ' Once a member of the current group fails, its remaining members are
                        ' skipped until the next group ID.
                        If Not test_is_true Then Continue For
                    End If

                    Try


                        ' A condition can only fail its group when HasConditions and Condition are
                        ' both set; otherwise it leaves the outcome alone. An exception inside a
                        ' case is swallowed, and the group keeps the outcome it had before.
                        Select Case etdd.TriggerType
                            Case Classes.TRIGGER_TYPE.trigCount

                                Dim eval_data As EvTrig_COUNTER = etdd
                                If eval_data.HasConditions Then
                                    If eval_data.Condition Then
                                        If eval_data.TriggerTrue() = False Then test_is_true = False
                                    End If
                                End If

                            Case Classes.TRIGGER_TYPE.trigDateDay

                                Dim eval_data As EvTrig_DATE_DAY = etdd
                                If eval_data.HasConditions(eval_data.TriggerSubType) Then
                                    If eval_data.Condition Then
                                        If eval_data.TriggerTrue(timeval) = False Then test_is_true = False
                                    End If
                                End If

                            Case Classes.TRIGGER_TYPE.trigMOON_PHASE

                                Dim eval_data As EvTrig_MOON_PHASE = etdd
                                If eval_data.HasConditions Then
                                    If eval_data.Condition Then
                                        If eval_data.TriggerTrue(timeval) = False Then test_is_true = False
                                    End If
                                End If

                            Case Classes.TRIGGER_TYPE.trigManual
                                ' Manual triggers never take part in the group's outcome.
                                Continue For
                            Case Classes.TRIGGER_TYPE.trigPLUGIN

                                Dim eval_data As EvTrig_PLUGIN = etdd
                                If eval_data.HasConditions(eval_data.PlugTriggerType) Then
                                    If eval_data.Condition Then
                                        ' A plugin condition without an event reference is given
                                        ' this event's ref before it is evaluated.
                                        If eval_data.evRef = -1 Then eval_data.evRef = ev.evRef
                                        If eval_data.TriggerTrue(eval_data.mvarTI) = False Then test_is_true = False
                                    End If
                                End If

                            Case Classes.TRIGGER_TYPE.trigTIME

                                Dim eval_data As EvTrig_TIME = etdd
                                If eval_data.HasConditions Then
                                    If eval_data.Condition Then
                                        eval_data.evRef = ev.evRef 'set the ref so that we can link to it for the start time to end time conditions (if set - otherwise we'll compare to 00:00)
                                        If eval_data.TriggerTrue(timeVal:=timeval) = False Then test_is_true = False
                                    End If
                                End If

                            Case Classes.TRIGGER_TYPE.trigTimer

                                Dim eval_data As EvTrig_TIMER = etdd
                                If eval_data.HasConditions Then
                                    If eval_data.Condition Then
                                        If eval_data.TriggerTrue(timeval) = False Then test_is_true = False
                                    End If
                                End If

                            Case Classes.TRIGGER_TYPE.trigDevice
                                Dim eval_data As EvTrig_DEVICE_VALUE = etdd

                                If eval_data.HasConditions(eval_data.TriggerSubType) Then
                                    If eval_data.Condition Then
                                        ' For AnyDevice, no device is read; TriggerTrue gets the
                                        ' stored reference with zero values and false invalid
                                        ' flags.
                                        If eval_data.AnyDevice = False Then
                                            'RunEvent from Timer Process (for time, duration etc)
                                            Dim dv As DeviceClass = Nothing
                                            Try
                                                ' Devices are keyed "K" plus their reference, so ref
                                                ' 12 is read as "K12". A missing device fails the
                                                ' group.
                                                dv = DeviceListSL.Item("K" & eval_data.ev_trig_dvRef.ToString)
                                            Catch ex As Exception
                                                dv = Nothing
                                            End Try
                                            If dv Is Nothing Then test_is_true = False : Continue For

                                            ' The trigger receives both the current and the
                                            ' pending value and invalid flags, so it can judge a
                                            ' value change.
                                            If eval_data.TriggerTrue(dv.HSRef, dv.HSdevValue, dv.NewDevValue, dv.InvalidValue, dv.NEW_InvalidValue, timeval) = False Then
                                                test_is_true = False
                                            End If
                                        Else
                                            'RunEvent from Timer Process (for time, duration etc)
                                            If eval_data.TriggerTrue(eval_data.ev_trig_dvRef, 0, 0, False, False, timeval) = False Then
                                                test_is_true = False
                                            End If
                                        End If
                                    End If
                                End If
                            ' Trigger types not listed leave the group's outcome unchanged.
                            Case Else

                        End Select
                    Catch ex As Exception

                    End Try
                Next
                ' After the last condition, the result is whether the final group held.
                If test_is_true Then
                    Return True
                Else
                    Return False
                End If

            Catch ex As Exception
                WriteMon("Error", "Exception checking the group conditions for event " & EventName(ev) & ": " & ex.Message)
            End Try

        End With

        ' Reached when checking the conditions raised an exception, which has been logged above.
        Return False

    End Function

End Module

End Namespace
