Imports HSCF.Communication.ScsServices.Service
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports Scheduler

Namespace SyvoNia
Class clsREMSpeechService
    Private Shared serviceApplication As IScsServiceApplication

    ''' <summary>
    ''' Init must have run first; before that, serviceApplication is Nothing and Stop throws.
    ''' </summary>
    Shared Sub DisconnectAll()
        serviceApplication.Stop()
    End Sub

    ''' <summary>
    ''' Hosts a new clsREMSpeech on gHostIP and gSpeechPort as the ISpeechAPI service. The instance
    ''' is stored in gSpeech.REMSpeech before registration, so the served object and the global one
    ''' are the same. On any failure it logs the message and returns False.
    ''' </summary>
    Shared Function Init() As Boolean
        Try
            serviceApplication = ScsServiceBuilder.CreateService(New ScsTcpEndPoint(Global_Vars2.gHostIP, gSpeechPort))

            Global_Vars2.gSpeech.REMSpeech = New clsREMSpeech
            serviceApplication.AddService(Of HomeSeerAPI.ISpeechAPI, clsREMSpeech)(Global_Vars2.gSpeech.REMSpeech)
            serviceApplication.Start()
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Unable to start remote speech API: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Return False
        End Try
        Return True
    End Function

End Class
End Namespace
