' Plain data holder bundling phrase text, a target device or event, a response kind and two flags;
' it has no logic of its own.
Namespace SyvoNia
    Friend Class SpeechResponse
        Public InitialPhrase As String = ""
        Public QualifyingPhrase_Pre As String = ""
        Public QualifyingPhrase_Post As String = ""
        Public CommandPhrase As String = ""
        ''' <summary>
        ''' Unlike the phrase fields, this starts as Nothing, not an empty string.
        ''' </summary>
        Public DeviceName As String
        Public dv As Scheduler.Classes.DeviceClass = Nothing
        Public ev As Scheduler.Classes.EventClass = Nothing
        Public CustomResponse As String = ""
        Public ResponseType As eResponseType = eResponseType.NO_RESULT
        Public StatusOnly As Boolean
        Public Errored As Boolean = False

    End Class
End Namespace
