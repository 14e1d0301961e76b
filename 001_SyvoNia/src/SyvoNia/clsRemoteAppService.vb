' Hosts the remote application API. Init opens a TCP service on the configured host IP and default
' client port and publishes the shared hsiface object as the IHSApplication service; if startup
' fails it logs the error and returns False. Connections are logged by the ClientConnected
' handler. DisconnectAll stops the whole service, so it needs an earlier successful Init to have a
' service to stop.
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Service
Namespace SyvoNia
Public Class clsRemoteAppService
    Private Shared WithEvents serviceApplication As IScsServiceApplication
    Public Shared Sub DisconnectAll()
        serviceApplication.Stop()
    End Sub
    Public Shared Function Init() As Boolean
        ' Create and start the service
        Try
            serviceApplication = ScsServiceBuilder.CreateService(New ScsTcpEndPoint(Global_Vars2.gHostIP, Global_Vars2.CLIENT_PORT_DEFAULT))
            serviceApplication.AddService(Of HomeSeerAPI.IHSApplication, Scheduler.hsapplication)(Global_Vars2.hsiface)
            serviceApplication.Start()
        Catch ex As Exception
            WriteMon("Error", "Unable to start remote application API: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Return False
        End Try
        Return True
    End Function
    Private Shared Sub serviceApplication_ClientConnected(ByVal sender As Object, ByVal e As ServiceClientEventArgs) Handles serviceApplication.ClientConnected
        WriteMon("Info", "Remote application connected", "", 0, "HomeSeer", 0, True, 0, 0)
    End Sub

End Class
End Namespace
