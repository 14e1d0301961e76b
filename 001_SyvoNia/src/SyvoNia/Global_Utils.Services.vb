Imports System.Net

Imports Scheduler
Imports Scheduler.Classes

Namespace SyvoNia
Partial Module Global_Utils

    ''' <summary>Seconds a remote request may take (scripts set it through SetRemoteTimeout).</summary>
    Public gRemoteTimeout As Integer = 30

    ''' <summary>
    ''' Current draw in watts of a root device: the value of each of its features (and of the root
    ''' itself) whose type is the power feature the energy page's "Current" total counts.
    ''' </summary>
    Public Function EnergyGetWattsByRef(ByVal dvRef As Integer) As Double
        Dim total As Double = 0
        Try
            Dim root As DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(dvRef)
            If root Is Nothing Then Return 0
            Dim refs As New List(Of Integer)
            refs.Add(root.HSRef)
            If root.HSAssociatedDevices IsNot Nothing Then refs.AddRange(root.HSAssociatedDevices)
            For Each r As Integer In refs.Distinct()
                Dim dv As DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(r)
                If dv Is Nothing OrElse dv.HSDeviceType Is Nothing Then Continue For
                Dim tt = HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv.HSDeviceType)
                If tt.Type = 256 AndAlso tt.SubType = 1 Then total += dv.HSdevValue
            Next
        Catch ex As Exception
            WriteMon("Error", "Getting the current watts of device " & dvRef.ToString & ": " & ex.Message)
        End Try
        Return total
    End Function

    ''' <summary>
    ''' The first Length bytes as text, decoded as the web server decodes a request it reads.
    ''' </summary>
    Public Function ByteArrayToString(ByVal Bytes As Byte(), ByVal Length As Integer) As String
        If Bytes Is Nothing Then Return ""
        Return System.Text.Encoding.UTF8.GetString(Bytes, 0, Math.Min(Length, Bytes.Length))
    End Function

    ''' <summary>
    ''' The address this system is seen from on the internet, as the page at the URL in setting
    ''' gWANIPLookupURL returns it ("" when the setting is empty or the answer is not an address).
    ''' </summary>
    Public Function GetMyWANIP() As String
        Dim url As String = GetConfigSetting("", "Settings", "gWANIPLookupURL", "").Trim
        If url = "" Then Return ""
        Try
            Using wc As New WebClient
                Dim s As String = wc.DownloadString(url).Trim
                Dim ip As IPAddress = Nothing
                If IPAddress.TryParse(s, ip) Then Return ip.ToString
            End Using
        Catch ex As Exception
            WriteMon("Warning", "Unable to get the WAN IP address: " & ex.Message)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Downloads the server update (the beta one when Beta) named by the update control file,
    ''' checks it against the control file's MD5 sum, and shuts down so update.sh installs it.
    ''' Returns "" when the update is under way, else the reason it is not.
    ''' </summary>
    Friend Function UpdateNow(ByVal Beta As Boolean) As String
        Dim err As String = ""
        CheckUpdateAvailable(err)
        If err <> "" Then Return err
        Dim url As String = If(Beta, UpdateFileURLBeta, UpdateFileURL)
        Dim dest As String = If(Beta, UpdateFileBeta, UpdateFile)
        If (If(Beta, UpdateAvailableBeta, UpdateAvailable)) = "" OrElse url = "" OrElse dest = "" Then Return "No update is available"
        Try
            dest = FixPath(dest)
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(dest))
            Using wc As New WebClient
                wc.DownloadFile(url, dest)
            End Using
        Catch ex As Exception
            WriteMon("Error", "Downloading update: " & ex.Message)
            Return "Error downloading update: " & ex.Message
        End Try
        If Not Beta AndAlso UpdateFileMD5SUM <> "" AndAlso Not String.Equals(MD5Gen(dest), UpdateFileMD5SUM.Trim, StringComparison.OrdinalIgnoreCase) Then
            WriteMon("Error", "The downloaded update does not match its checksum, update cancelled.")
            Return "The downloaded update is damaged (checksum mismatch)"
        End If
        WriteMon("Info", "Update downloaded, shutting down to install it.")
        gPISC_Ref.gUpdateFile = dest
        gPISC_Ref.ShutDown(False, True)
        Return ""
    End Function

    ''' <summary>
    ''' The configuration as bytes: the file itself, or, for a configuration kept as a folder of JSON
    ''' files, that folder zipped.
    ''' </summary>
    Public Function ReadConfigBytes(ByVal ConfigPath As String) As Byte()
        If Not IO.Directory.Exists(ConfigPath) Then Return IO.File.ReadAllBytes(ConfigPath)
        Using ms As New IO.MemoryStream
            Using za As New IO.Compression.ZipArchive(ms, IO.Compression.ZipArchiveMode.Create, True)
                For Each f As String In IO.Directory.GetFiles(ConfigPath, "*", IO.SearchOption.AllDirectories)
                    IO.Compression.ZipFileExtensions.CreateEntryFromFile(za, f, f.Substring(ConfigPath.Length).TrimStart("/"c, "\"c).Replace("\"c, "/"c))
                Next
            End Using
            Return ms.ToArray()
        End Using
    End Function

End Module
End Namespace
