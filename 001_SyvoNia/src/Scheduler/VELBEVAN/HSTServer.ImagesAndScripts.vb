Imports System.IO
Imports System.Linq
Imports System.Xml.Serialization
Imports System.Web.HttpUtility
Imports System.Web
Imports System.Net.Sockets
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Imports System.IO.Compression
Imports SyvoNia

Namespace Scheduler.VELBEVAN
Partial Public Class HSTServer

    Protected Sub OtherCommand_GetImage(Command_Args As Command_Data)
        Dim bFromMobile As Boolean = False
        Dim imagebuffer As Byte() = Nothing
        Dim stopper As New Stopwatch
        Dim DeviceNameSender As String = Command_Args.sender.RemoteIPAddress.ToString
        Try
            Try
                Command_Args.dataArray = Strings.Split(Command_Args.parms, "|")
            Catch ex As Exception
                Command_Args.dataArray = Nothing
            End Try
            Dim urlPath As String = ""
            Try
                urlPath = Command_Args.dataArray(0).Trim
                urlPath = urlPath.Replace("&7C", "|")
            Catch ex As Exception

            End Try
            Try
                bFromMobile = CBool(Command_Args.dataArray(3).Trim)
            Catch ex As Exception

            End Try
            If urlPath <> "" Then
                Dim icx, icy As Integer
                icx = 0
                icy = 0
                Try
                    icx = CInt(Command_Args.dataArray(1))
                Catch ex As Exception

                End Try
                Try
                    icy = CInt(Command_Args.dataArray(2))
                Catch ex As Exception

                End Try
                If urlPath.StartsWith("CAMNAME=") Then
                    Dim xName As String = urlPath.Substring(8)
                    Dim sDataX As String = ""
                    Try
                        If HST_Server IsNot Nothing Then
                            If HST_Server.FoscamAccess IsNot Nothing Then
                                If HST_Server.FoscamAccess.CamList.Count > 0 Then
                                    For Each de As DictionaryEntry In HST_Server.FoscamAccess.CamList
                                        Dim agCam As FoscamFinder.CamDesc = CType(de.Value, FoscamFinder.CamDesc)
                                        Dim cMatchName As String = xName.ToLower
                                        Dim CamIndex As Integer = -1
                                        If cMatchName.EndsWith("_0") Then
                                            cMatchName = cMatchName.Substring(0, cMatchName.Length - 2)
                                            CamIndex = 0
                                        End If
                                        If cMatchName.EndsWith("_1") Then
                                            cMatchName = cMatchName.Substring(0, cMatchName.Length - 2)
                                            CamIndex = 1
                                        End If
                                        If agCam.CamName.ToLower = cMatchName Then
                                            If agCam.CamHasMJPEGStream Then
                                                imagebuffer = agCam.GetMJPEGImage("json", 0, 0)
                                            Else
                                                Dim wc As New MyWebDownloadFile
                                                Dim geturl As String = HST_Server.FoscamAccess.GetURL(agCam, CamIndex)
                                                imagebuffer = wc.DownloadData(geturl)
                                            End If
                                            If imagebuffer IsNot Nothing Then
                                                sDataX = Convert.ToBase64String(imagebuffer)
                                            End If
                                            Exit For
                                        End If
                                    Next
                                End If

                                For Each de As DictionaryEntry In HST_Server.ManualCameraAccess.CamList
                                    Dim acam As ManualCamera.CamDescManual = CType(de.Value, ManualCamera.CamDescManual)
                                    If acam.CamName.ToLower = xName.ToLower Then
                                        If acam.CamHasMJPEGStream Then
                                            imagebuffer = acam.GetMJPEGImage("json", 0, 0)
                                        Else
                                            Dim wc As New MyWebDownloadFile
                                            Dim geturl As String = HST_Server.ManualCameraAccess.GetURL(acam.CamName)
                                            imagebuffer = wc.DownloadData(geturl)
                                        End If
                                        If imagebuffer IsNot Nothing Then
                                            sDataX = Convert.ToBase64String(imagebuffer)
                                        End If
                                    End If
                                Next
                            End If
                        End If
                        If sDataX <> "" Then
                            Command_Args.sender.SendData(Command_Args.id & "|FILE" & sDataX & Chr(2))
                            Exit Sub
                        End If
                    Catch ex As Exception

                    End Try
                    Command_Args.sRet = "NOTHING"
                    Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
                    Exit Sub
                End If
                Dim fpath As String = ""
                If urlPath.ToLower.StartsWith("http:") Or urlPath.ToLower.StartsWith("https:") Or urlPath.ToLower.StartsWith("rtsp:") Then
                    Dim bUseMjpegStream As Boolean = False
                    Try
                        stopper.Reset()
                        stopper.Start()
                        WriteDebug("Downloading file for " & Command_Args.sender.Name & " File: " & urlPath)
                        Dim delCam As FoscamFinder.CamDesc = Nothing
                        Dim delCam_Man As ManualCamera.CamDescManual = Nothing
                        For Each delCam_Manx As DictionaryEntry In ManualCameraAccess.CamList
                            delCam_Man = CType(delCam_Manx.Value, ManualCamera.CamDescManual)
                            Dim urla As String = ManualCameraAccess.GetURL(delCam_Man.CamName)
                            If urla = urlPath Then
                                If delCam_Man.CamHasMJPEGStream Then
                                    bUseMjpegStream = True
                                    Exit For
                                End If
                            End If
                        Next
                        If bUseMjpegStream = False Then
                            delCam_Man = Nothing
                            For Each delCamx As DictionaryEntry In FoscamAccess.CamList
                                delCam = CType(delCamx.Value, FoscamFinder.CamDesc)
                                Dim urla As String = FoscamAccess.GetURL(delCam, -1)
                                If urla = urlPath Then
                                    If delCam.CamHasMJPEGStream Then
                                        bUseMjpegStream = True
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                        If bUseMjpegStream Then
                            WriteDebug("Getting image via MJPEG...")
                            If delCam IsNot Nothing Then
                                imagebuffer = delCam.GetMJPEGImage(Command_Args.sender.Name, icx, icy)
                            Else
                                If delCam_Man IsNot Nothing Then
                                    imagebuffer = delCam_Man.GetMJPEGImage(Command_Args.sender.Name, icx, icy)
                                End If
                            End If
                        Else
                            WriteDebug("Getting image via SNAPSHOT...")
                            Dim wc As New MyWebDownloadFile
                            imagebuffer = wc.DownloadData(urlPath)
                        End If
                    Catch ex As Exception
                        WriteDebug("ERROR in GetImage" & ex.Message)
                    End Try
                    If imagebuffer Is Nothing Then
                        WriteDebug("ERROR, unable to download image, no data received")
                        Command_Args.sRet = "NOTHING"
                        Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
                        Exit Sub
                    End If
                    Dim sData = ""
                    Try
                        WriteDebug("Downloaded " & imagebuffer.Length.ToString & " bytes")
                        sData = Convert.ToBase64String(imagebuffer)
                        WriteDebug("Sending image, new size for " & Command_Args.sender.Name & " Size: " & sData.Length.ToString)
                    Catch ex As Exception
                        WriteDebug("ERROR downloading imageL: " & ex.Message)
                        sData = ""
                    End Try
                    If sData <> "" Then
                        Command_Args.sender.SendData(Command_Args.id & "|FILE" & sData & Chr(2))
                        Exit Sub
                    Else
                        Command_Args.sRet = "NOTHING"
                        Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
                        Exit Sub
                    End If
                ElseIf urlPath.StartsWith("/") Then
                    fpath = gExePath & "/html" & urlPath
                Else
                    If Not urlPath.ToUpper.StartsWith((gExePath & "/html/").Trim.ToUpper) Then
                        fpath = gExePath & "/html/" & urlPath
                    Else
                        fpath = urlPath
                    End If
                End If
                fpath = FixPath(fpath)
                Dim htmlRoot As String = Path.GetFullPath(FixPath(gExePath & "/html")).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
                If Not Path.GetFullPath(fpath).StartsWith(htmlRoot, StringComparison.OrdinalIgnoreCase) Then
                    SyvoNia.Global_Utils.WriteMon("Warning", "Image file is outside the html folder: " & fpath, "", 0, "HomeSeer", 0, True, 0, 0)
                    Command_Args.sRet = "NOTHING"
                    Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
                    Exit Sub
                End If
                If Not File.Exists(fpath) Then
                    SyvoNia.Global_Utils.WriteMon("Warning", "Image file does not exist, returning blank image: " & fpath, "", 0, "HomeSeer", 0, True, 0, 0)
                    fpath = FixPath(gExePath & "\html\images\HomeSeer\ui\5-x-5_trans_spacer.gif")
                    imagebuffer = File.ReadAllBytes(fpath)
                    Command_Args.sender.SendData(Command_Args.id & "|FILE" & Convert.ToBase64String(imagebuffer) & Chr(2))
                    Exit Sub
                End If
                Dim dimage As Drawing.Image = Nothing
                Dim fi As New FileStream(fpath, FileMode.Open, FileAccess.Read)
                Dim width As Integer = 0
                Dim height As Integer = 0
                Try
                    dimage = Drawing.Image.FromStream(fi)

                    width = dimage.Width
                    height = dimage.Height
                Finally
                    If dimage IsNot Nothing Then dimage.Dispose()
                    fi.Close()
                End Try
                If icx <> 0 And icy <> 0 And ((width > icx) Or (height > icy)) Then
                    Dim tempPath As String = IO.Path.Combine(IO.Path.GetDirectoryName(fpath), IO.Path.GetFileNameWithoutExtension(fpath) & ".temp." & Guid.NewGuid().ToString("N") & IO.Path.GetExtension(fpath))
                    Using srcbmp As New Drawing.Bitmap(fpath), newBmp As New Drawing.Bitmap(icx, icy)
                        Using dg As Drawing.Graphics = Drawing.Graphics.FromImage(newBmp)
                            dg.InterpolationMode = Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
                            dg.DrawImage(srcbmp, 0, 0, icx, icy)
                        End Using

                        Select Case IO.Path.GetExtension(urlPath).ToLower
                            Case ".jpg then"
                                newBmp.Save(tempPath, Drawing.Imaging.ImageFormat.Jpeg)
                            Case ".png"
                                newBmp.Save(tempPath, Drawing.Imaging.ImageFormat.Png)
                            Case ".gif"
                                newBmp.Save(tempPath, Drawing.Imaging.ImageFormat.Gif)
                            Case ".bmp"
                                newBmp.Save(tempPath, Drawing.Imaging.ImageFormat.Bmp)
                            Case Else
                                newBmp.Save(tempPath, Drawing.Imaging.ImageFormat.Jpeg)
                        End Select
                        imagebuffer = File.ReadAllBytes(tempPath)
                        Try
                            File.Delete(tempPath)
                        Catch ex As Exception

                        End Try
                    End Using
                Else
                    imagebuffer = File.ReadAllBytes(fpath)
                End If
                Command_Args.sender.SendData(Command_Args.id & "|FILE" & Convert.ToBase64String(imagebuffer) & Chr(2))
                Exit Sub
            Else
                Command_Args.sRet = "NOTHING"
                Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
                Exit Sub
            End If
        Catch ex As Exception
            SyvoNia.Global_Utils.WriteMon("Error", "HSTouch Error in GetImage: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Command_Args.sRet = "NOTHING"
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
        End Try
    End Sub

    Protected Sub OtherCommand_Null(Command_Args As Command_Data)
        ReplySuccess(Command_Args)
    End Sub

    Protected Sub OtherCommand_Versions(Command_Args As Command_Data)
        Dim strServerVers As String = "3.0.0.104"
        Dim sVerString As String = Command_Args.id & "|" & strServerVers & "|" & SyvoNia.Global_Vars2.hsiface.Version & Chr(2)
        WriteDebug("Returning version: " & sVerString)
        Command_Args.sender.SendData(sVerString)
    End Sub

    Protected Sub OtherCommand_RunScript(Command_Args As Command_Data)
        Dim result = Nothing
        Dim sPath As String
        Dim sScriptFunction As String
        Try
            Command_Args.dataArray = Strings.Split(Command_Args.parms, "|")
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try
        If Command_Args.dataArray IsNot Nothing Then
            If UBound(Command_Args.dataArray) < 2 Then
                SyvoNia.Global_Utils.WriteMon("HSTouch Server Error", "(1) RunScript was not provided with a complete set of parameters.", "", 0, "HomeSeer", 0, True, 0, 0)
                Command_Args.sender.SendData([Command_Args].id & "|ERROR (1) RunScript was not provided with a complete set of parameters." & Chr(2))
                Exit Sub
            End If
            If Command_Args.dataArray(0) Is Nothing Then
                Command_Args.dataArray(0) = ""
            End If
            If Command_Args.dataArray(1) Is Nothing Then
                Command_Args.dataArray(1) = ""
            End If
            If Command_Args.dataArray(1).Trim = "" Then
                Command_Args.dataArray(1) = "Main"
            End If

            If Command_Args.dataArray(2) Is Nothing Then
                Command_Args.dataArray(2) = ""
            End If
            If Command_Args.dataArray(0).Trim = "" Then
                SyvoNia.Global_Utils.WriteMon("HSTouch Server Error", "(2) RunScript was not provided with a complete set of parameters.", "", 0, "HomeSeer", 0, True, 0, 0)
                Command_Args.sender.SendData([Command_Args].id & "|ERROR (2) RunScript was not provided with a complete set of parameters." & Chr(2))
                Exit Sub
            End If
            If Command_Args.dataArray(0).StartsWith("&") Then
            Else
                If Not File.Exists(FixPath(gExePath & "\scripts\") & Command_Args.dataArray(0)) Then
                    SyvoNia.Global_Utils.WriteMon("HSTouch Server Error", "(4) RunScript was provided with a script file that does not exist: " & Command_Args.dataArray(0), "", 0, "HomeSeer", 0, True, 0, 0)
                    Command_Args.sender.SendData([Command_Args].id & "|ERROR (4) RunScript was provided with a script file that does not exist: " & Command_Args.dataArray(0) & Chr(2))
                    Exit Sub
                End If
            End If
        Else
            SyvoNia.Global_Utils.WriteMon("HSTouch Server Error", "(3) RunScript was not provided with a complete set of parameters.", "", 0, "HomeSeer", 0, True, 0, 0)
            Command_Args.sender.SendData([Command_Args].id & "|ERROR (3) RunScript was not provided with a complete set of parameters." & Chr(2))
            Exit Sub
        End If
        sPath = Command_Args.dataArray(0).Trim
        sScriptFunction = Command_Args.dataArray(1).Trim

        If Command_Args.dataArray(2).Trim = "" Then
            If sScriptFunction.Trim.ToUpper = "MAIN" Then
                WriteDebug("Running script, calling Main: " & sPath)
                Try
                    result = SyvoNia.Global_Vars2.hsiface.RunScript(sPath, True, True)
                Catch ex As Exception
                    Command_Args.sender.SendData([Command_Args].id & "|" & "ERROR (1)Error executing script with hsiface.Run - check the HomeSeer log for more information." & Chr(2))
                    Exit Sub
                End Try
            Else
                Try
                    WriteDebug("Running script, calling " & sScriptFunction & ": " & sPath)
                    result = SyvoNia.Global_Vars2.hsiface.RunScriptFunc(sPath, sScriptFunction, Nothing, True, True)
                Catch ex As Exception
                    Command_Args.sender.SendData([Command_Args].id & "|" & "ERROR (2)Error executing script with hs.RunEx - check the HomeSeer log for more information." + Chr(2))
                    Exit Sub
                End Try
            End If
        Else
            If sPath.Trim.ToUpper.EndsWith(".VB") Or sPath.Trim.ToUpper.EndsWith(".CS") Then
                Dim param() As Object
                param = Strings.Split([Command_Args].dataArray(2), Chr(4))
                Try
                    result = SyvoNia.Global_Vars2.hsiface.RunScriptFunc(sPath, sScriptFunction, param, True, True)
                Catch ex As Exception
                    Command_Args.sender.SendData([Command_Args].id & "|" & "ERROR (3)Error executing script with hs.RunEx - check the HomeSeer log for more information." + Chr(2))
                    Exit Sub
                End Try
            Else
                Dim sParams As String = Command_Args.dataArray(2)
                Try
                    WriteDebug("Running script, calling " & sScriptFunction & ": " & sPath & " Parms:" & sParams)
                    result = SyvoNia.Global_Vars2.hsiface.RunScriptFunc(sPath, sScriptFunction, sParams, True, True)
                Catch ex As Exception
                    Command_Args.sender.SendData([Command_Args].id & "|" & "ERROR (4)Error executing script with hs.RunEx - check the HomeSeer log for more information." + Chr(2))
                    Exit Sub
                End Try
            End If
        End If
        If result Is Nothing Then
            result = 0
        End If
        Command_Args.sender.Last_OK_Trans_ID = Command_Args.id
        Command_Args.sender.SendData([Command_Args].id & "|" & result.ToString & Chr(2))
        WriteDebug("Done running script: " & sPath)
        Exit Sub
    End Sub

End Class
End Namespace
