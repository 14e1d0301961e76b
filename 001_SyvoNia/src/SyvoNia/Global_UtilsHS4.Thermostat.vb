' Shared helpers that turn a thermostat root device reference, passed as a string, into short
' display strings and HTML fragments. Most helpers look up the root device and then find a child
' device by feature type and subtype through HST_Server.GetThermChildDevice. From that child they
' read a status image, a value or a temperature string. The status image helpers try a
' Thermostat_Status child first and fall back to the matching Thermostat_Control child. The
' control helpers pass the child's reference and current value to BuildControls. The lookup
' helpers catch every exception and return an empty string or "?" instead, and they share no
' state, so they can be called in any order.
#Region "Imports"
Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports System.Drawing.Imaging
Imports System.Text
Imports System.Web
Imports System.Web.HttpUtility

Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports Scheduler

#End Region

Namespace SyvoNia
Partial Module Global_UtilsHS4

    Partial Public NotInheritable Class functions

#Region "HS3 Deprecated Functions - Thermostat "

        ''' <summary>
        ''' Returns the devices most recent last change time
        ''' </summary>
        ''' <param name="sref"></param>
        ''' <returns>Date and Time as a string or empty string if no device found or no last change date</returns>
        ''' <remarks>Returns the highest last change time of the devices associated with the device.</remarks>
        Public Shared Function last_change_root(ByVal sref As String) As String
            ' changedate starts as Nothing, which is Date.MinValue, so any real change time beats
            ' it and the loop keeps the latest one. For example, children changed at 10:00 and
            ' 10:05 give 10:05.
            Dim lchange As String = "", changedate As Date = Nothing
            Try
                Dim dev = GetDeviceByRef(Convert.ToInt32(sref))
                If dev IsNot Nothing Then
                    For Each dc In dev.HSAssociatedDevices
                        Dim d = GetDeviceByRef(dc)
                        ' An associated ref that no longer resolves is skipped and does not stop
                        ' the scan.
                        If d IsNot Nothing AndAlso d.HSLast_Change > changedate Then changedate = d.HSLast_Change
                    Next
                    ' Comparing with Nothing checks against Date.MinValue, so a root with no
                    ' associated devices, or none with a recorded change, returns an empty string.
                    If changedate <> Nothing Then lchange = FormatDate(changedate, True)
                End If
            Catch ex As Exception
            End Try
            ' A non-numeric sref or a failed lookup lands in the empty Catch and returns the empty
            ' string.
            Return lchange
        End Function

        ''' <summary>
        ''' Returns thermostat mode status from the associated Thermostat Status device
        ''' </summary>
        ''' <param name="ref"></param>
        ''' <returns>A graphic for the status of the thermostat (mode)</returns>
        Public Shared Function therm_mode_status_image(ByVal ref As String) As String
            Dim html As String
            Try
                ' Convert.ToInt32 throws on a non-numeric ref, and the Catch below turns that into
                ' an empty string.
                Dim dev As Scheduler.Classes.DeviceClass = GetDeviceByRef(Convert.ToInt32(ref))

                ' The Mode subtype of a Thermostat_Status child is preferred. The fallback looks
                ' for a Mode_Set control child instead, with the -1 moved to the other subtype
                ' position.
                Dim statusDev As Scheduler.Classes.DeviceClass = HST_Server.GetThermChildDevice(dev, HomeSeer.PluginSdk.Devices.Identification.EFeatureType.Thermostat_Status, -1, HomeSeer.PluginSdk.Devices.Identification.EThermostatStatusFeatureSubType.Mode)
                If statusDev Is Nothing Then
                    statusDev = HST_Server.GetThermChildDevice(dev, HomeSeer.PluginSdk.Devices.Identification.EFeatureType.Thermostat_Control, HomeSeer.PluginSdk.Devices.Identification.EThermostatControlFeatureSubType.Mode_Set, -1)
                    If statusDev Is Nothing Then
                        ' With no mode child of either kind there is nothing to show, so the
                        ' result is an empty string rather than an image tag.
                        Return ""
                    End If
                End If
                Dim stat = CAPIGetStatus(statusDev.HSRef)
                Dim imageFile As String = stat.ImageFile
                ' An empty image path is replaced by a transparent placeholder so the 24x24 slot
                ' keeps its place in the layout.
                If imageFile = "" Then imageFile = "/images/HomeSeer/status/transparent.png"
                html = String.Format("<img src='{0}' width='24' height='24' data-toggle='tooltip' data-placement='top' title='{1}'>", imageFile, stat.Status)
            Catch ex As Exception
                html = ""
            End Try
            Return html
        End Function

        ''' <summary>
        ''' Same lookup and rendering as the mode image, but for the fan: a Fan status child first,
        ''' then a Fan_Mode_Set control child.
        ''' </summary>
        Public Shared Function therm_fan_status_image(ByVal ref As String) As String
            Dim html As String
            Try

                Dim dev As Scheduler.Classes.DeviceClass = GetDeviceByRef(Convert.ToInt32(ref))
                Dim statusDev As Scheduler.Classes.DeviceClass = HST_Server.GetThermChildDevice(dev, HomeSeer.PluginSdk.Devices.Identification.EFeatureType.Thermostat_Status, -1, HomeSeer.PluginSdk.Devices.Identification.EThermostatStatusFeatureSubType.Fan)
                If statusDev Is Nothing Then
                    statusDev = HST_Server.GetThermChildDevice(dev, HomeSeer.PluginSdk.Devices.Identification.EFeatureType.Thermostat_Control, HomeSeer.PluginSdk.Devices.Identification.EThermostatControlFeatureSubType.Fan_Mode_Set, -1)
                    If statusDev Is Nothing Then
                        Return ""
                    End If
                End If
                Dim stat = CAPIGetStatus(statusDev.HSRef)
                Dim imageFile As String = stat.ImageFile
                If imageFile = "" Then imageFile = "/images/HomeSeer/status/transparent.png"
                html = String.Format("<img src='{0}' width='24' height='24' data-toggle='tooltip' data-placement='top' title='{1}'>", imageFile, stat.Status)

            Catch ex As Exception
                html = ""
            End Try
            Return html
        End Function

        Public Shared Function therm_current_temp(ByVal ref As String) As String
            Try
                ' Any failure, including a non-numeric ref, displays as "?".
                Return HST_Server.GetTempString(GetDeviceByRef(CInt(ref)))
            Catch ex As Exception
                Return "?"
            End Try
        End Function
        Public Shared Function therm_current_heat_set(ByVal ref As String) As String
            Try
                Dim temp As String = HST_Server.GetHeatSetString(GetDeviceByRef(CInt(ref)))
                ' Trimming first means the space search cannot match at index 0, so i > 0 exactly
                ' when a second token follows.
                temp = temp.Trim

                Dim i As Integer = temp.IndexOf(" ")
                If i > 0 Then
                    ' Only the leading token is kept, so "72 °F" becomes "72". A string with no
                    ' space is returned whole.
                    temp = temp.Substring(0, i)
                End If

                Return temp
            Catch ex As Exception
                Return "?"
            End Try
        End Function
        Public Shared Function therm_current_cool_set(ByVal ref As String) As String
            Try
                ' Same trimming and first-token cut as the heat set point.
                Dim temp As String = HST_Server.GetCoolSetString(GetDeviceByRef(CInt(ref)))
                temp = temp.Trim

                Dim i As Integer = temp.IndexOf(" ")
                If i > 0 Then
                    temp = temp.Substring(0, i)
                End If

                Return temp
            Catch ex As Exception
                Return "?"
            End Try
        End Function

        Public Shared Function therm_current_autochangeover_set(ByVal ref As String) As String
            Try
                ' CDbl followed by ToString turns the returned value into a plain number string in
                ' the current culture. A value that cannot convert throws and yields "?".
                Return CDbl(HST_Server.GetHeatAutoChangeOverSet(GetDeviceByRef(CInt(ref)))).ToString
            Catch ex As Exception
                Return "?"
            End Try
        End Function
        Public Shared Function therm_mode_controls(ByVal ref As String) As String
            Try
                Dim dev As Scheduler.Classes.DeviceClass = GetDeviceByRef(Convert.ToInt32(ref))
                Dim statusDev As Scheduler.Classes.DeviceClass = HST_Server.GetThermChildDevice(dev, HomeSeer.PluginSdk.Devices.Identification.EFeatureType.Thermostat_Control, HomeSeer.PluginSdk.Devices.Identification.EThermostatControlFeatureSubType.Mode_Set, -1)
                If statusDev Is Nothing Then Return ""
                Dim currentValue As Double = statusDev.HSdevValue
                ' This differs from the fan controls only in the fourth argument, which is True
                ' here. The child's current value is passed so the controls can reflect the
                ' present mode.
                Return BuildControls(statusDev.HSRef.ToString, 0, True, True, currentValue, False)
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Public Shared Function therm_fan_controls(ByVal ref As String) As String
            Try
                Dim dev As Scheduler.Classes.DeviceClass = GetDeviceByRef(Convert.ToInt32(ref))
                Dim statusDev As Scheduler.Classes.DeviceClass = HST_Server.GetThermChildDevice(dev, HomeSeer.PluginSdk.Devices.Identification.EFeatureType.Thermostat_Control, HomeSeer.PluginSdk.Devices.Identification.EThermostatControlFeatureSubType.Fan_Mode_Set, -1)
                If statusDev Is Nothing Then Return ""
                Dim currentValue As Double = statusDev.HSdevValue
                Return BuildControls(statusDev.HSRef.ToString, 0, True, False, currentValue, False)
            Catch ex As Exception
                Return ""
            End Try
        End Function

#End Region

        ''' <summary>
        ''' The given ref is used directly, with False and True as the third and fourth arguments
        ''' and -1 as the current value, unlike the thermostat helpers.
        ''' </summary>
        Public Shared Function BuildChildControls(ByVal ref As String) As String
            Try
                Return BuildControls(ref, 0, False, True, -1, False)
            Catch ex As Exception
            End Try
            Return ""
        End Function

        Private Shared Function IsHexRGBColor(color As String) As Boolean
            Dim pattern = "^#?[0-9A-Fa-f]{6}$"
            ' Null or empty input is rejected before the regex runs.
            If String.IsNullOrEmpty(color) Then Return False
            ' The pattern needs exactly six hex digits with an optional leading #. So "#1A2b3C"
            ' and "1A2B3C" pass, while "#FFF" and the eight-digit "#FF00FF00" fail.
            Return Text.RegularExpressions.Regex.IsMatch(color, pattern)
        End Function

    End Class
End Module
End Namespace
