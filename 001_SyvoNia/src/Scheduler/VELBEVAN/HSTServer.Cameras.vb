' Builds a text listing of every known camera and sends it back to whoever issued the command.
' Each listing holds the camera's view URL and eight pan start/stop URLs. The routine first walks
' the discovered-camera table while holding that table's SyncRoot lock, then walks the manually
' configured camera table, appending everything to Command_Args.sRet. Fields within a record are
' separated by Chr(3) and records end with Chr(4). The finished text is sent once, framed as id, a
' pipe and the records, ending with Chr(2); a reply is also sent after an error.
Imports System.Math
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Web
Imports Scheduler
Imports Newtonsoft.Json
Imports System.Xml.Serialization
Imports HomeSeerAPI
Imports SyvoNia

Namespace Scheduler.VELBEVAN
Partial Public Class HSTServer


    ''' <summary>
    ''' sRet is appended to and never cleared here, so any text it already holds ends up ahead of
    ''' the camera records in the reply.
    ''' </summary>
    Protected Sub OtherCommand_CamerasGetList(ByVal Command_Args As Command_Data)
        Try
            ' Other code that locks the same SyncRoot cannot change the discovered list while it
            ' is being enumerated. The lock is held through the manual-camera loop as well.
            SyncLock HST_Server.FoscamAccess.CamList.SyncRoot
                ' An empty discovered table skips straight to the manual cameras, so the reply can
                ' still list manual cameras alone.
                If (FoscamAccess.CamList.Count > 0) Then

                    For Each de As DictionaryEntry In FoscamAccess.CamList
                        ' A table value that is not a CamDesc makes CType throw. That lands in the
                        ' Catch block with the records gathered so far.
                        Dim CD As FoscamFinder.CamDesc = CType(de.Value, FoscamFinder.CamDesc)
                        ' A REOLINKDUO camera yields two records named with _0 and _1 suffixes, so
                        ' a camera called Porch appears as Porch_0 and Porch_1. Both records are
                        ' built from the same URL calls with the same arguments.
                        If (CD.CamModel = FoscamFinder.CameraTypes.REOLINKDUO) Then
                            ' The record layout is name, view URL, then pan URLs in the order
                            ' right, left, up and down, each as a start/stop pair. That makes ten
                            ' fields, and the tenth ends with Chr(4) instead of Chr(3). Readers of
                            ' the reply depend on this fixed order.
                            Command_Args.sRet &= CD.CamName & "_0" & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURL(CD) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(CD.CamName, FoscamFinder.PanCommand.PAN_RIGHT_START, True, CD.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(CD.CamName, FoscamFinder.PanCommand.PAN_RIGHT_STOP, True, CD.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(CD.CamName, FoscamFinder.PanCommand.PAN_LEFT_START, True, CD.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(CD.CamName, FoscamFinder.PanCommand.PAN_LEFT_STOP, True, CD.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(CD.CamName, FoscamFinder.PanCommand.PAN_UP_START, True, CD.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(CD.CamName, FoscamFinder.PanCommand.PAN_UP_STOP, True, CD.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(CD.CamName, FoscamFinder.PanCommand.PAN_DOWN_START, True, CD.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(CD.CamName, FoscamFinder.PanCommand.PAN_DOWN_STOP, True, CD.CamMAC) & Chr(4)

                            ' The second lens record repeats the first one exactly, apart from the
                            ' _1 suffix on the name.
                            Command_Args.sRet &= CD.CamName & "_1" & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURL(CD) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(CD.CamName, FoscamFinder.PanCommand.PAN_RIGHT_START, True, CD.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(CD.CamName, FoscamFinder.PanCommand.PAN_RIGHT_STOP, True, CD.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(CD.CamName, FoscamFinder.PanCommand.PAN_LEFT_START, True, CD.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(CD.CamName, FoscamFinder.PanCommand.PAN_LEFT_STOP, True, CD.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(CD.CamName, FoscamFinder.PanCommand.PAN_UP_START, True, CD.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(CD.CamName, FoscamFinder.PanCommand.PAN_UP_STOP, True, CD.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(CD.CamName, FoscamFinder.PanCommand.PAN_DOWN_START, True, CD.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(CD.CamName, FoscamFinder.PanCommand.PAN_DOWN_STOP, True, CD.CamMAC) & Chr(4)
                        Else
                            ' Every other model gets a single record under its plain name, using
                            ' the same ten-field layout.
                            Command_Args.sRet &= CD.CamName & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURL(CD) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(CD.CamName, FoscamFinder.PanCommand.PAN_RIGHT_START, True, CD.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(CD.CamName, FoscamFinder.PanCommand.PAN_RIGHT_STOP, True, CD.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(CD.CamName, FoscamFinder.PanCommand.PAN_LEFT_START, True, CD.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(CD.CamName, FoscamFinder.PanCommand.PAN_LEFT_STOP, True, CD.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(CD.CamName, FoscamFinder.PanCommand.PAN_UP_START, True, CD.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(CD.CamName, FoscamFinder.PanCommand.PAN_UP_STOP, True, CD.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(CD.CamName, FoscamFinder.PanCommand.PAN_DOWN_START, True, CD.CamMAC) & Chr(3)
                            Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(CD.CamName, FoscamFinder.PanCommand.PAN_DOWN_STOP, True, CD.CamMAC) & Chr(4)
                        End If
                    Next

                End If

                ' Manual cameras are always appended after all discovered cameras. Their URLs are
                ' looked up by camera name alone, with no MAC argument.
                For Each de As DictionaryEntry In ManualCameraAccess.CamList
                    Dim CD As ManualCamera.CamDescManual = CType(de.Value, ManualCamera.CamDescManual)

                    Command_Args.sRet &= CD.CamName & Chr(3)
                    Command_Args.sRet &= HST_Server.ManualCameraAccess.GetURL(CD.CamName) & Chr(3)
                    Command_Args.sRet &= HST_Server.ManualCameraAccess.GetURLPan(CD.CamName, FoscamFinder.PanCommand.PAN_RIGHT_START, True) & Chr(3)
                    Command_Args.sRet &= HST_Server.ManualCameraAccess.GetURLPan(CD.CamName, FoscamFinder.PanCommand.PAN_RIGHT_STOP, True) & Chr(3)
                    Command_Args.sRet &= HST_Server.ManualCameraAccess.GetURLPan(CD.CamName, FoscamFinder.PanCommand.PAN_LEFT_START, True) & Chr(3)
                    Command_Args.sRet &= HST_Server.ManualCameraAccess.GetURLPan(CD.CamName, FoscamFinder.PanCommand.PAN_LEFT_STOP, True) & Chr(3)
                    Command_Args.sRet &= HST_Server.ManualCameraAccess.GetURLPan(CD.CamName, FoscamFinder.PanCommand.PAN_UP_START, True) & Chr(3)
                    Command_Args.sRet &= HST_Server.ManualCameraAccess.GetURLPan(CD.CamName, FoscamFinder.PanCommand.PAN_UP_STOP, True) & Chr(3)
                    Command_Args.sRet &= HST_Server.ManualCameraAccess.GetURLPan(CD.CamName, FoscamFinder.PanCommand.PAN_DOWN_START, True) & Chr(3)
                    Command_Args.sRet &= HST_Server.ManualCameraAccess.GetURLPan(CD.CamName, FoscamFinder.PanCommand.PAN_DOWN_STOP, True) & Chr(4)
                Next
            End SyncLock
            ' Example: with id 7 and one camera named Gate, the reply is "7|Gate", then the nine
            ' URLs each preceded by Chr(3), then Chr(4), and finally Chr(2).
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
        Catch ex As Exception
            ' Only the message is logged; the exception is not rethrown.
            Module1.WriteDebug("Error getting camera info: " & ex.Message)
            ' The partial text built before the failure is sent with the usual framing. The last
            ' record may therefore lack some fields and its closing Chr(4).
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
        End Try

    End Sub

End Class
End Namespace
