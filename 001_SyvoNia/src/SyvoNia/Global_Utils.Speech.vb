Imports Scheduler.Classes
Imports System.Text.RegularExpressions

Namespace SyvoNia
Partial Module Global_Utils

    ''' <summary>
    ''' The day names, Sunday first (indexed as DayOfWeek), in lower case when LowerCase. With AsList
    ''' one item holds them all, joined by "|".
    ''' </summary>
    Public Function GetDayNameArray(ByVal LowerCase As Boolean, ByVal AsList As Boolean) As String()
        Return NameArray(Globalization.CultureInfo.InvariantCulture.DateTimeFormat.DayNames, LowerCase, AsList)
    End Function

    ''' <summary>
    ''' The twelve month names, January first, as GetDayNameArray gives the day names.
    ''' </summary>
    Public Function GetMonthNameArray(ByVal LowerCase As Boolean, ByVal AsList As Boolean) As String()
        Return NameArray(Globalization.CultureInfo.InvariantCulture.DateTimeFormat.MonthNames.Take(12).ToArray, LowerCase, AsList)
    End Function

    Private Function NameArray(ByVal names() As String, ByVal LowerCase As Boolean, ByVal AsList As Boolean) As String()
        Dim a() As String = CType(names.Clone, String())
        If LowerCase Then a = Array.ConvertAll(a, Function(n As String) n.ToLower)
        If AsList Then Return New String() {String.Join("|", a)}
        Return a
    End Function

    ''' <summary>
    ''' Text about to be spoken, with its replacement variables filled in.
    ''' </summary>
    Public Function ModifySpeak(ByVal txt As String) As String
        Return ReplacementVariables(txt)
    End Function

    ''' <summary>
    ''' Fills in the replacement variables: $date, $time, $$DVR:ref: (device value) and $$DSR:ref:
    ''' (device status; its markup kept only for html).
    ''' </summary>
    Public Function ReplacementVariables(ByVal sIn As String, Optional ByVal html As Boolean = False) As String
        If String.IsNullOrEmpty(sIn) Then Return sIn
        Dim s As String = Regex.Replace(sIn, "\$\$(DVR|DSR):(\d+):", Function(m As Match)
                                                                         Dim dv As DeviceClass = Nothing
                                                                         Try
                                                                             dv = DeviceListSL("K" & m.Groups(2).Value)
                                                                         Catch ex As Exception
                                                                         End Try
                                                                         If dv Is Nothing Then Return ""
                                                                         If m.Groups(1).Value.ToUpper = "DVR" Then Return dv.HSdevValue.ToString
                                                                         Dim st As String = CAPICode.CAPIGetStatus(dv).Status
                                                                         Return IIf(html, st, StripTags(st))
                                                                     End Function, RegexOptions.IgnoreCase)
        s = Regex.Replace(s, "\$date", Now.ToLongDateString, RegexOptions.IgnoreCase)
        Return Regex.Replace(s, "\$time", Now.ToShortTimeString, RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' The connected speaker clients, host and instance each; also refreshes the list that the
    ''' model's GetSpeakerClientList hands to the event pages.
    ''' </summary>
    Public Function GetSpeakerClientList() As List(Of clsSpeakerClientInfo)
        Dim l As New List(Of clsSpeakerClientInfo)
        For Each rh As HomeSeerAPI.RemoteHost In clsREMSpeech.RemoteHostsList
            If rh Is Nothing OrElse Not rh.valid Then Continue For
            l.Add(New clsSpeakerClientInfo With {.Host = rh.hostname, .Instance = rh.instance})
        Next
        SyncLock Scheduler.Global_Lists.SpeakerClientList
            Scheduler.Global_Lists.SpeakerClientList.Clear()
            Scheduler.Global_Lists.SpeakerClientList.AddRange(l)
        End SyncLock
        Return l
    End Function

    ''' <summary>
    ''' Tells the plug-ins and scripts that asked for it that a speaker client connected (1) or left (0).
    ''' </summary>
    Public Sub SetSpeakerConnectEvent(ByVal host As String, ByVal instance As String, ByVal connected As Integer, ByVal ipaddr As String)
        Try
            If hsiface Is Nothing Then Exit Sub
            hsiface.SendEventCallBack(HomeSeerAPI.Enums.HSEvent.SPEAKER_CONNECT, New Object() {CInt(HomeSeerAPI.Enums.HSEvent.SPEAKER_CONNECT), host, instance, connected, ipaddr})
        Catch ex As Exception
            If gInShutDown = False Then WriteMon("Error", "In SetSpeakerConnectEvent: " & ex.Message, "", 0, "", 0, False, 0, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Tells the plug-ins and scripts that asked for it that audio started or stopped on a speaker
    ''' client (audio type 0 speech, 100 wave file).
    ''' </summary>
    Public Sub SetAudioEvent(ByVal started As Boolean, ByVal audio_type As Integer, ByVal host As String, ByVal instance As String)
        Try
            If hsiface Is Nothing Then Exit Sub
            hsiface.SendEventCallBack(HomeSeerAPI.Enums.HSEvent.AUDIO, New Object() {CInt(HomeSeerAPI.Enums.HSEvent.AUDIO), started, audio_type, host, instance})
        Catch ex As Exception
            If gInShutDown = False Then WriteMon("Error", "In SetAudioEvent: " & ex.Message, "", 0, "", 0, False, 0, 0)
        End Try
    End Sub

End Module
End Namespace
