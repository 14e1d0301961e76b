' Helpers of the event and device model, module Scheduler.Global_Utils. The members moved here from
' 001's Global_Utils keep their lines; 001's own work (log, saving, device values) is reached through
' the SyvoNiaEvents seam.
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports Scheduler.Classes

Namespace Global.Scheduler

Partial Public Module Global_Utils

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
            Dim regexNetInfo As New RegexCompilationInfo(Pattern, RegexOptions.Compiled, "RegExTest", "HomeSeer.Scheduler.Events.RegExTest", False)
            Dim regexNetCompilationInfo(0) As RegexCompilationInfo
            regexNetCompilationInfo(0) = regexNetInfo
            ' The assembly name is built once and reused by later calls through the module field.
            If assemName Is Nothing Then
                assemName = New System.Reflection.AssemblyName("HomeSeerRegexLib, Version=1.0.0.1001, Culture=neutral, PublicKeyToken=null")
            End If
            Regex.CompileToAssembly(regexNetCompilationInfo, assemName)
        Catch ex As ArgumentException   ' pattern is not compiled
            Return False
        Catch ex As PlatformNotSupportedException
            Try : Dim r As New Regex(Pattern) : Catch : Return False : End Try
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Builds the group name, a space, then the event name, e.g. group "Lights" and event "Night"
    ''' -&gt; "Lights Night".
    ''' </summary>
    Public Function EventName(ByVal ev As EventClass) As String
        ' this returns the name of a given event object

        If ev Is Nothing Then Return "(Event Not Found)"
        Return (ev.EvGroup.Group & " " & ev.Name)

    End Function

    ''' <summary>
    ''' Returns a placeholder text instead of throwing when EventManager is unset or the reference
    ''' is unknown.
    ''' </summary>
    Public Function EventName(ByVal evRef As Integer) As String
        ' this returns the name of a given event object
        If EventManager Is Nothing Then Return "(Could not determine name)"
        Dim ev As EventClass = Nothing
        ev = EventManager.GetEvent(evRef)
        If ev Is Nothing Then Return "(Event Not Found)"
        Return (ev.EvGroup.Group & " " & ev.Name)

    End Function

        ''' <summary>
        ''' Example without scales and with seconds: 1 h 2 m 3 s gives "1:02:03", and 45 s gives
        ''' "45". With long scales, 90 minutes gives "1 Hour, 30 Minutes". A zero span without
        ''' seconds gives "".
        ''' </summary>
        Public Function FormatTimeSpan(ByVal TS As TimeSpan, ByVal IncludeSeconds As Boolean, ByVal Scales As Boolean, ByVal LongScales As Boolean) As String
            Dim Result As String = ""
            Dim ShowDay As Boolean = False

            If TS.Days > 0 Then
                ' Years are whole days divided by 365.25 and rounded down, so 400 days count as
                ' one year.
                Dim TSYears As Integer = Convert.ToInt32(Math.Floor(TS.Days / 365.25))
                Dim TSDays As Integer
                If TSYears > 0 Then
                    ShowDay = True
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
                        ' Without scales the year is followed by "-", and the days after it are
                        ' padded to two digits.
                        Result &= "-"
                    End If
                Else
                    TSDays = TS.Days
                End If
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

            ' ShowDay means a larger unit has already been written. From then on every smaller
            ' unit is written even when it is zero, and it gets a separator or zero padding.
            ' Leading zero units are dropped.
            If (ShowDay = True) Or (TS.Hours > 0) Then
                If Scales Then
                    Result &= IIf(ShowDay, ", ", "") & TS.Hours.ToString & IIf(LongScales, IIf(TS.Hours = 1, " Hour", " Hours"), "h")
                    ShowDay = True
                Else
                    Result &= TS.Hours.ToString & ":"
                    ShowDay = True
                End If
            End If

            If (ShowDay = True) Or (TS.Minutes > 0) Then
                If Scales Then
                    Result &= IIf(ShowDay, ", ", "") & TS.Minutes.ToString & IIf(LongScales, IIf(TS.Minutes = 1, " Minute", " Minutes"), "m")
                    ShowDay = True
                Else
                    If ShowDay = True Then
                        ' Without seconds the minutes get no trailing colon, so 1 h 5 m reads
                        ' "1:05".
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
    ''' A blank host or instance is written back as "*" on the passed object itself, so the caller's
    ''' instance is changed. Host " pc1 " with an empty instance gives "pc1:*".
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
    ''' Blank input gives Nothing. "pc1" and "pc1:2" give HSTouch False, while "pc1:2:HST" gives
    ''' True because the third part is lower-cased. Four or more parts give Nothing, so a host or
    ''' instance containing ":" cannot round-trip.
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

        ' Unlike SCString, an empty part is not turned into "*", so "pc1:" yields an empty
        ' Instance.
        If args.Length = 2 Then
            sc.Host = args(0).Trim
            sc.Instance = args(1).Trim
            sc.HSTouch = False
            Return sc
        End If

        If args.Length = 3 Then
            sc.Host = args(0).Trim
            sc.Instance = args(1).Trim
            If args(2) Is Nothing Then args(2) = ""
            sc.HSTouch = IIf(args(2).Trim.ToLower = "hst", True, False)
            Return sc
        End If

        Return Nothing

    End Function

End Module

End Namespace
