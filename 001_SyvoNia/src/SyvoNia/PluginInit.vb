Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Service
Imports HSCF.Communication.ScsServices
Imports HomeSeerAPI

Imports Scheduler.Global_Utils

Namespace SyvoNia
Class PluginInit

    ''' <summary>
    ''' Shared so that Init and ShutDown act on the same service host. WithEvents lets the
    ''' ClientConnected handler below receive its events.
    ''' </summary>
    Public Shared WithEvents serviceApplication As HSCF.Communication.ScsServices.Service.IScsServiceApplication

    ''' <summary>
    ''' Creates the plug-in API service on gHostIP and PLUGINAPI_PORT, registers the objects clients
    ''' can call, then starts it. If any step throws, it logs the message and returns False;
    ''' otherwise it returns True.
    ''' </summary>
    Shared Function Init() As Boolean
        Try
            serviceApplication = ScsServiceBuilder.CreateService(New ScsTcpEndPoint(Global_Vars2.gHostIP, Global_Vars2.PLUGINAPI_PORT))

            ' The setting comes back as text and is converted to Boolean. When it is true, the
            ' idle timeout is 900000 ms (15 minutes) instead of 480000 ms (8 minutes).
            If GetConfigSetting("HomeSeer", "Settings", "PluginDebug", "False") Then
                serviceApplication.ConnectionTimeout = 900000
                Global_Utils.WriteMon("Warning", "Plug-in developer mode is enabled and connection time out is set to " & serviceApplication.ConnectionTimeout.ToString & " milliseconds.", "", 0, "HomeSeer", 0, True, 0, 0)
            Else
                serviceApplication.ConnectionTimeout = 480000
            End If

            ' All services must be added before Start. The same hsiface object is exposed under
            ' both IHSApplication and IHsController, so clients of either contract reach one
            ' instance.
            serviceApplication.AddService(Of IHSApplication, Scheduler.hsapplication)(Global_Vars2.hsiface)
            serviceApplication.AddService(Of IAppCallbackAPI, clsHSPI)(Global_Vars2.gHSPI)
            serviceApplication.AddService(Of IMediaAPI_HS, clsHSMedia)(Global_Vars2.gHSMedia)
            serviceApplication.AddService(Of HomeSeer.PluginSdk.IHsController, Scheduler.hsapplication)(Global_Vars2.hsiface)
            serviceApplication.Start()
            Global_Utils.WriteMon("Info", "Remote plug-in API interface started on port " & Global_Vars2.PLUGINAPI_PORT.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Unable to start plug-in API: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Stops the service. Any exception from Stop is ignored, including the one raised when Init
    ''' never created the service.
    ''' </summary>
    Shared Sub ShutDown()
        Try
            serviceApplication.Stop()
        Catch ex As Exception
        End Try
    End Sub


    Private Shared Sub serviceApplication_ClientConnected(sender As Object, e As HSCF.Communication.ScsServices.Service.ServiceClientEventArgs) Handles serviceApplication.ClientConnected
        Dim app As HSCF.Communication.ScsServices.Service.IScsServiceApplication = sender
    End Sub
End Class
End Namespace
