' Device control and status through CAPI: the controls of a device from its control pairs, carrying a control out,
' the status text and graphic of a device's value, and its image paths.
Imports HomeSeerAPI
Imports HomeSeerAPI.CAPI
Imports HomeSeerAPI.VSVGPairs
Imports Scheduler
Imports Scheduler.Classes

Namespace SyvoNia
Module CAPICode

    ''' <summary>
    ''' The controls of a device, one per control pair, numbered by CCIndex in pair order. A range pair gives one
    ''' control holding the range when SingleRangeEntry is set, else one control per whole value of the range.
    ''' </summary>
    Public Function CAPIGetAllControls(ByVal dv As DeviceClass, ByVal SingleRangeEntry As Boolean) As List(Of CAPIControl)
        Dim col As New List(Of CAPIControl)
        If dv Is Nothing OrElse dv.VSPairs Is Nothing Then Return col
        Try
            Dim idx As Integer = 0
            For Each vs As VSPair In dv.VSPairs.GetControlPairs
                If vs Is Nothing Then Continue For
                If vs.PairType = VSVGPairType.Range AndAlso Not SingleRangeEntry Then
                    For v As Double = Math.Ceiling(vs.RangeStart) To vs.RangeEnd
                        Dim cc As CAPIControl = NewControl(dv, vs, idx)
                        cc.ControlValue = v
                        cc.Label = vs.GetPairString(v, dv.HSScaleText, dv.HSAdditionalDisplayData)
                        col.Add(cc)
                        idx += 1
                    Next
                Else
                    col.Add(NewControl(dv, vs, idx))
                    idx += 1
                End If
            Next
        Catch ex As Exception
            WriteMon("Error", "Getting the controls of device " & dv.HSRef.ToString & ": " & ex.Message)
        End Try
        Return col
    End Function

    Public Function CAPIGetAllControls(ByVal dvRef As Integer, ByVal SingleRangeEntry As Boolean) As List(Of CAPIControl)
        Return CAPIGetAllControls(GetDeviceByRef(dvRef), SingleRangeEntry)
    End Function

    Private Function NewControl(ByVal dv As DeviceClass, ByVal vs As VSPair, ByVal idx As Integer) As CAPIControl
        Dim cc As New CAPIControl(dv.HSRef)
        cc.CCIndex = idx
        cc.ControlUse = vs.ControlUse
        cc.ControlType = vs.Render
        cc.ControlLoc_Row = vs.Render_Location.Row
        cc.ControlLoc_Column = vs.Render_Location.Column
        cc.ControlLoc_ColumnSpan = vs.Render_Location.ColumnSpan
        cc.ControlButtonCustom = vs.PairButtonImage
        cc.ControlButtonType = vs.PairButtonImageType
        If vs.PairType = VSVGPairType.Range Then
            cc.Range = vs
            cc.ControlValue = vs.RangeStart
            cc.Label = vs.RangeStatusPrefix & vs.RangeStatusSuffix
            If cc.ControlType = Enums.CAPIControlType.Not_Specified Then cc.ControlType = Enums.CAPIControlType.ValuesRange
        Else
            cc.ControlValue = vs.Value
            cc.Label = vs.GetPairString(vs.Value, dv.HSScaleText, dv.HSAdditionalDisplayData)
            If cc.ControlType = Enums.CAPIControlType.Not_Specified Then cc.ControlType = Enums.CAPIControlType.Button
        End If
        Return cc
    End Function

    ''' <summary>
    ''' The control of the device with that index (as CAPIGetAllControls numbers them with single range entries).
    ''' </summary>
    Public Function CAPIGetControlByRefAndIndex(ByVal dvRef As Integer, ByVal CCIndex As Integer) As CAPIControl
        For Each cc As CAPIControl In CAPIGetAllControls(dvRef, True)
            If cc.CCIndex = CCIndex Then Return cc
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Carries the control out: plug-in devices through their plug-in, the others by setting the device value
    ''' (both through the device executive, ControlDevice).
    ''' </summary>
    Public Function CAPIControlHandler(ByVal CC As CAPIControl) As CAPIControlResponse
        If CC Is Nothing Then Return CAPIControlResponse.All_Failed
        If GetDeviceByRef(CC.Ref) Is Nothing Then Return CAPIControlResponse.All_Failed
        Try
            ControlDevice(CC, True, "")
        Catch ex As Exception
            WriteMon("Error", "Controlling device " & CC.Ref.ToString & ": " & ex.Message)
            Return CAPIControlResponse.All_Failed
        End Try
        Return CAPIControlResponse.All_Success
    End Function

    Public Function CAPIControlHandler(ByVal CC() As CAPIControl) As CAPIControlResponse
        If CC Is Nothing OrElse CC.Length = 0 Then Return CAPIControlResponse.All_Failed
        Dim failed As Integer = 0
        For Each c As CAPIControl In CC
            If CAPIControlHandler(c) <> CAPIControlResponse.All_Success Then failed += 1
        Next
        If failed = 0 Then Return CAPIControlResponse.All_Success
        If failed = CC.Length Then Return CAPIControlResponse.All_Failed
        Return CAPIControlResponse.Some_Failed
    End Function

    ''' <summary>
    ''' The status of the device's value: the device string when one is set, else the text of the status pair
    ''' for the value; the graphic of the value; both together as HTML.
    ''' </summary>
    Public Function CAPIGetStatus(ByVal dv As DeviceClass) As CAPIStatus
        If dv Is Nothing Then Return Nothing
        Dim cs As New CAPIStatus
        cs.Value = dv.HSdevValue
        If Not StringIsNullOrEmpty(dv.HSdevString) Then
            cs.Status = dv.HSdevString
        ElseIf dv.VSPairs IsNot Nothing AndAlso dv.VSPairs.GetPairByValue(dv.HSdevValue, ePairStatusControl.Status) IsNot Nothing Then
            cs.Status = dv.VSPairs.GetString(dv.HSdevValue, dv.HSScaleText, dv.HSAdditionalDisplayData)
        Else
            cs.Status = dv.HSdevValue.ToString
        End If
        If dv.VGPairs IsNot Nothing Then cs.ImageFile = dv.VGPairs.GetGraphic(dv.HSdevValue)
        If StringIsNullOrEmpty(cs.ImageFile) Then
            cs.StatusHTML = System.Net.WebUtility.HtmlEncode(cs.Status)
        Else
            cs.StatusHTML = "<img src='" & cs.ImageFile.Replace("\", "/") & "' alt=''>&nbsp;" & System.Net.WebUtility.HtmlEncode(cs.Status)
        End If
        If dv.InvalidValue Then cs.ClassName = "device_status_invalid"
        Return cs
    End Function

    Public Function CAPIGetStatus(ByVal dvRef As Integer) As CAPIStatus
        Return CAPIGetStatus(GetDeviceByRef(dvRef))
    End Function

    ''' <summary>
    ''' The large and the small image of the device: file paths under the install root, or web paths when AsURL
    ''' is set. Images given as http addresses stay as they are.
    ''' </summary>
    Public Sub GetDeviceImagePaths(ByVal dv As DeviceClass, ByRef LargePath As String, ByRef SmallPath As String, ByVal Refresh As Boolean, ByVal AsURL As Boolean)
        LargePath = ""
        SmallPath = ""
        If dv Is Nothing Then Exit Sub
        LargePath = ImagePath(If(StringIsNullOrEmpty(dv.HSImageLarge), dv.HSImage, dv.HSImageLarge), AsURL)
        SmallPath = ImagePath(If(StringIsNullOrEmpty(dv.HSImage), dv.HSImageLarge, dv.HSImage), AsURL)
    End Sub

    ''' <summary>
    ''' Web paths of the device's large image and of the image the list shows (its small image, else the graphic
    ''' of its value).
    ''' </summary>
    Public Sub GetDeviceImagePathsForHTML(ByVal dv As DeviceClass, ByRef ImagePathOut As String, ByRef ImagePathAlternate As String)
        Dim small As String = ""
        GetDeviceImagePaths(dv, ImagePathOut, small, False, True)
        ImagePathAlternate = small
        If dv IsNot Nothing AndAlso StringIsNullOrEmpty(ImagePathAlternate) AndAlso dv.VGPairs IsNot Nothing Then
            ImagePathAlternate = ImagePath(dv.VGPairs.GetGraphic(dv.HSdevValue), True)
        End If
    End Sub

    Private Function ImagePath(ByVal img As String, ByVal AsURL As Boolean) As String
        If StringIsNullOrEmpty(img) Then Return ""
        img = img.Trim
        If img.ToLower.StartsWith("http") Then Return img
        Dim rel As String = img.Replace("\", "/")
        Dim root As String = FixPath(gExePath & "\html").Replace("\", "/")
        If rel.ToLower.StartsWith(root.ToLower) Then rel = rel.Substring(root.Length)
        If Not rel.StartsWith("/") Then rel = "/" & rel
        If AsURL Then Return rel
        Return FixPath(gExePath & "\html" & rel.Replace("/", "\"))
    End Function

End Module
End Namespace
