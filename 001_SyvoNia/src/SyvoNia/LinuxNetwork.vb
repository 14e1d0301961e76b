Namespace SyvoNia
''' <summary>
''' All members are Shared, so the class is used without instances: LoadSettingsFromSystem fills the
''' program's g-prefixed globals from files under SysRoot, and the Post functions write one changed
''' setting back. Two file layouts are handled throughout. When etc/dhcpcd.conf exists, addresses
''' live in its "interface eth0" and "interface wlan0" blocks. Otherwise they live in the iface
''' stanzas of etc/network/interfaces, with Ethernet DNS in etc/resolv.conf.
''' </summary>
Public Class LinuxNetwork

    ''' <summary>
    ''' Set True by GetEthernetSettingsFromFile only when the interfaces file holds a gateway line
    ''' under eth0; nothing here sets it back to False. PostEthernetSettingsChange reads it to
    ''' decide whether the gateway line must be written before a static change, then sets it True so
    ''' that extra write happens only once.
    ''' </summary>
    Private Shared found_gateway As Boolean
    ''' <summary>
    ''' Same rule as found_gateway, for the netmask line of the eth0 stanza.
    ''' </summary>
    Private Shared found_netmask As Boolean
    ''' <summary>
    ''' Same rule as found_gateway, for the address line of the eth0 stanza.
    ''' </summary>
    Private Shared found_ipaddress As Boolean

    ''' <summary>
    ''' Set by GetWIFISettingsFromFile from whether the command output mentions wlan0;
    ''' PostWIFISettingsChange returns it for settings outside the three WIFI address keys.
    ''' </summary>
    Public Shared WIFI_Installed As Boolean = False
    ''' <summary>
    ''' Set in LoadSettingsFromSystem from the device-tree model text. When True,
    ''' GetEthernetSettingsFromFile starts eth0 from DHCP and SaveEthernetSetting does not append an
    ''' "iface eth0" stanza.
    ''' </summary>
    Public Shared IsBPIBoard As Boolean = False
    ''' <summary>
    ''' Set in LoadSettingsFromSystem: False when the interfaces file mentions eth0 anywhere, True
    ''' when it does not, and left unchanged if that file can't be read.
    ''' </summary>
    Public Shared UsingNetworkManager As Boolean = False

    ''' <summary>
    ''' Cleared at the start of each WIFI post and filled from nmcli's output when SaveWIFIIPSetting
    ''' tries to connect; PostWIFISettingsChange shows it in a pop message when not empty.
    ''' </summary>
    Public Shared LinuxCmdResponse As String = ""

    ''' <summary>
    ''' Folder the system files (etc/...) are read and written below: setting gLinuxSystemRoot, "" for
    ''' the machine's own root.
    ''' </summary>
    Friend Shared ReadOnly Property SysRoot As String
        Get
            ' Spaces and trailing slashes are removed so the constant "/etc/..." suffixes join
            ' with a single slash: a setting of " /mnt/img/ " gives "/mnt/img" and so
            ' "/mnt/img/etc/timezone". An empty setting leaves the plain absolute paths.
            Return GetConfigSetting("", "Settings", "gLinuxSystemRoot", "").Trim.TrimEnd("/"c)
        End Get
    End Property

    ''' <summary>
    ''' Reads the board type, the network layout, the time zone, then the Ethernet and WIFI
    ''' settings. The board check must come first because GetEthernetSettingsFromFile reads
    ''' IsBPIBoard. Call it before any Post function, since PostEthernetSettingsChange relies on the
    ''' found_ flags it sets.
    ''' </summary>
    Public Shared Sub LoadSettingsFromSystem()
            Try

            ' Each probe has its own Try so a missing file, such as a board without a device-tree
            ' model, only skips that probe and the later steps still run.
            Try
                Dim b_info = System.IO.File.ReadAllText("/proc/device-tree/model")
                ' "BPI" is matched with case, "banana" without case.
                If (b_info.Contains("BPI") Or b_info.ToLower.Contains("banana")) Then
                    IsBPIBoard = True
                End If
            Catch ex As Exception
            End Try

            Try
                ' Only the presence of "eth0" anywhere in the text is tested, comment lines
                ' included.
                Dim f_data As String = System.IO.File.ReadAllText(SysRoot & "/etc/network/interfaces")
                If f_data.Contains("eth0") Then
                    UsingNetworkManager = False
                Else
                    UsingNetworkManager = True
                End If
            Catch ex As Exception
            End Try

            ' These three run in order inside the outer Try; an exception escaping
            ' GetEthernetSettingsFromFile (its file reads sit outside its own Try) is logged below
            ' and GetWIFISettingsFromFile is then skipped.
            GetTimeZoneSetting()
            GetEthernetSettingsFromFile()
                GetWIFISettingsFromFile()


            Catch ex As Exception
                ' This Catch sees only errors escaping the three Get calls; the probes above
                ' swallow their own.
                WriteMon(CStr(4), "Loading Linux network settings from system: " & ex.Message)
            End Try

    End Sub

    ''' <summary>
    ''' The file is read below SysRoot; on any read error gLocationTimeZone keeps whatever value it
    ''' had.
    ''' </summary>
    Private Shared Sub GetTimeZoneSetting()

        Try
            gLocationTimeZone = System.IO.File.ReadAllText(SysRoot & "/etc/timezone")
            ' Both line-break characters are removed wherever they occur, so "Europe/Paris"
            ' followed by a newline becomes "Europe/Paris".
            gLocationTimeZone = gLocationTimeZone.Replace(vbCr, "")
            gLocationTimeZone = gLocationTimeZone.Replace(vbLf, "")
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Only the gLocationTimeZone key is acted on, and only when post is True; every call returns
    ''' True. The zone name is a path below /usr/share/zoneinfo: /etc/timezone gets the name and
    ''' /etc/localtime gets a copy of that zone file, both under SysRoot.
    ''' </summary>
    Public Shared Function PostTimeZoneChange(ByVal varName As String, ByVal value As String, ByVal post As Boolean, ByRef page As Web_UI_BootstrapDefault) As Boolean

        If post Then
            If varName = "gLocationTimeZone" Then
                Try
                    Dim zoneFile As String = ""
                    If value <> "" Then
                        ' GetFullPath resolves ".." parts, so a value such as "../x" ends outside
                        ' the zoneinfo folder and fails the StartsWith check; the Catch then logs
                        ' it and nothing is written, because the check comes before both writes.
                        ' Adding the separator to zoneBase also rejects the folder itself and any
                        ' sibling whose name merely begins with "zoneinfo".
                        Dim zoneBase As String = System.IO.Path.GetFullPath("/usr/share/zoneinfo")
                        zoneFile = System.IO.Path.GetFullPath(zoneBase & "/" & value)
                        If Not zoneFile.StartsWith(zoneBase & System.IO.Path.DirectorySeparatorChar, StringComparison.Ordinal) Then
                            Throw New ArgumentException("Unknown time zone: " & value)
                        End If
                    End If
                    ' An empty value still writes an empty /etc/timezone but skips the localtime
                    ' copy below.
                    System.IO.File.WriteAllText(SysRoot & "/etc/timezone", value)
                    If value <> "" Then
                        ' Overwrite is allowed; if the resolved zone file doesn't exist Copy
                        ' throws, and the Catch logs it with /etc/timezone already holding the new
                        ' name.
                        System.IO.File.Copy(zoneFile, SysRoot & "/etc/localtime", True)
                    End If
                    If Not page Is Nothing Then
                        ' page may be Nothing here; the message is then dropped.
                        page.pageCommands.Add("popmessage", "The system will need to be restarted before any Time Zone changes will take affect.")
                    End If
                Catch ex As Exception
                    ' Errors are only logged; the function still returns True.
                    WriteMon("Error", "Setting system timezone: " & ex.Message)
                End Try
            End If

            Return True
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' On post, stores the value, rewrites the supplicant file, then the WIFI entry in the
    ''' interfaces file and the dhcpcd.conf entries via SaveEthernetSetting, and returns False.
    ''' Without post, returns True for the three WIFI address keys only when gWIFIDHCP is False, and
    ''' for any other key only when WIFI_Installed.
    ''' </summary>
    Public Shared Function PostWIFISettingsChange(ByVal varName As String, ByVal value As String, ByVal post As Boolean, ByRef page As Web_UI_BootstrapDefault,
                                                  ByVal connect As Boolean) As Boolean

        If post Then
            ' Cleared so the pop message below reflects only this post.
            LinuxCmdResponse = ""
            ' The save routines below build their text mostly from the g-prefixed globals
            ' (gWIFISSID, gWIFIPhrase, gWIFISecurity and the address globals), not only from
            ' value.
            setVar("Settings", varName, value)

            ' Each save sits in its own Try so a failure in one still lets the others run.
            Try
                SaveWIFISettings()
            Catch ex As Exception
                Console.WriteLine("Error in SaveWIFISettings: " & ex.Message)
            End Try

            Try
                SaveWIFIIPSetting(varName, value, connect)
            Catch ex As Exception
                Console.WriteLine("Error in SaveWIFIIPSetting: " & ex.Message)
            End Try

            ' In the dhcpcd.conf layout the WIFI keys (gWIFIIPAddress, gWIFIIPSubnetMask,
            ' gWIFIIPGateway, gWIFIIPDNS, gWIFIDHCP) are written by this call, while
            ' SaveWIFIIPSetting does nothing there; in the interfaces layout this call's branches
            ' match only Ethernet keys.
            Try
                SaveEthernetSetting(varName, value, page)
            Catch ex As Exception
                Console.WriteLine("Error in SaveEthernetSetting: " & ex.Message)
            End Try

            ' Filled only by the nmcli path in SaveWIFIIPSetting; page is used without a Nothing
            ' check here, so a post needs a page.
            If LinuxCmdResponse <> "" Then
                page.pageCommands.Add("popmessage", "System response: " & LinuxCmdResponse)
            End If


            ' The post path always returns False.
            Return False
        Else
            Select Case varName
                ' gWIFIIPDNS is not in this list, so it follows the WIFI_Installed rule below.
                Case "gWIFIIPAddress", "gWIFIIPSubnetMask", "gWIFIIPGateway"
                    If gWIFIDHCP Then
                        Return False
                    Else
                        Return True
                    End If
                Case Else
            End Select
            ' For keys outside the address list the answer depends only on WIFI_Installed.
            If WIFI_Installed Then
                Return True
            Else
                Return False
            End If
        End If

    End Function

    ''' <summary>
    ''' Rebuilds the whole wpa_supplicant.conf from gWIFISSID, gWIFIPhrase and gWIFISecurity on each
    ''' call, with one network block; earlier contents are not kept. Any error, such as a missing
    ''' folder, is swallowed without a message.
    ''' </summary>
    Private Shared Sub SaveWIFISettings()

        Try
            Dim str As New Text.StringBuilder
            ' ctrl_interface and update_config are constant text, and country is always US.
            str.Append("ctrl_interface=DIR=/var/run/wpa_supplicant GROUP=netdev" & vbLf)
            str.Append("update_config=1" & vbLf)
            str.Append("country=US" & vbLf)
            ' For SSID home, phrase secret123 and WPA2-PSK the block is network={, ssid="home",
            ' psk="secret123", } on separate lines. An SSID a"b has UTF-8 bytes 61 22 62, so
            ' BitConverter gives "61-22-62" and the line becomes ssid=612262, unquoted.
            str.Append("network={" & vbLf)
            ' The supplicant takes a quoted value as it stands, up to the line's end: a name with a quote
            ' or a line break goes in hex, and a pass phrase (printable characters only) loses line breaks.
            str.Append("ssid=" & If(gWIFISSID.IndexOfAny({""""c, ControlChars.Cr, ControlChars.Lf}) < 0, Chr(34) & gWIFISSID & Chr(34), BitConverter.ToString(Text.Encoding.UTF8.GetBytes(gWIFISSID)).Replace("-", "")) & vbLf)
            ' An open network (security None) takes no pass phrase line.
            If gWIFISecurity <> "None" Then str.Append("psk=" & Chr(34) & gWIFIPhrase.Replace(vbCr, "").Replace(vbLf, "") & Chr(34) & vbLf)
            ' WPA-PSK and WPA2-PSK add nothing beyond the psk line; a security value other than
            ' these and None also gets the psk line and no key_mgmt line.
            If gWIFISecurity = "WPA-PSK" Or gWIFISecurity = "WPA2-PSK" Then
            ElseIf gWIFISecurity = "None" Then
                str.Append("key_mgmt=NONE" & vbLf)

            End If
            str.Append("}" & vbLf)
            ' WriteAllText replaces the file, under SysRoot.
            System.IO.File.WriteAllText(SysRoot & "/etc/wpa_supplicant/wpa_supplicant.conf", str.ToString)

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' On post, stores the value and, when eth0 is static, writes any address, gateway or netmask
    ''' line the last load did not find, using the current globals, before writing the posted key
    ''' itself; it then adds the restart message and returns False. Without post, returns False for
    ''' the four address keys while gEthDHCP is True, and True otherwise.
    ''' </summary>
    Public Shared Function PostEthernetSettingsChange(ByVal varName As String, ByVal value As String, ByVal post As Boolean, ByRef page As Web_UI_BootstrapDefault) As Boolean

        If post Then
            setVar("Settings", varName, value)

            If gEthDHCP Then
            Else

                ' The found_ flags come from GetEthernetSettingsFromFile's read of the interfaces
                ' file; in the dhcpcd.conf layout they are never set there, so the first static
                ' post rewrites the three dhcpcd lines from the globals.
                If Not found_ipaddress Then
                    SaveEthernetSetting("gIPAddress", gIPAddress, page)
                End If
                If Not found_gateway Then
                    SaveEthernetSetting("gIPGateway", gIPGateway, page)
                End If
                If Not found_netmask Then
                    SaveEthernetSetting("gIPSubnetMask", gIPSubnetMask, page)
                End If
                ' Marking all three found makes these catch-up writes happen once while the
                ' program runs, since nothing else sets the flags back to False.
                found_ipaddress = True
                found_gateway = True
                found_netmask = True

            End If

            ' Runs after the catch-up writes, so the posted key's own write is the last one.
            SaveEthernetSetting(varName, value, page)

            ' page is used without a Nothing check, so a post needs a page.
            page.pageCommands.Add("popmessage", "The system will need to be restarted before any Ethernet settings will take affect.")
            Return False
        Else
            Select Case varName
                Case "gIPAddress", "gIPSubnetMask", "gIPGateway", "gIPDNS"
                    If gEthDHCP Then
                        Return False
                    Else
                        Return True
                    End If
                Case Else
            End Select
            Return True
        End If

    End Function

    ''' <summary>
    ''' Wraps arg in double quotes for the nmcli command line, escaping backslashes first and quotes
    ''' second, so the backslashes added for quotes are not doubled again. Example: my "net" becomes
    ''' "my \"net\"", a\b becomes "a\\b", and Nothing becomes "".
    ''' </summary>
    Private Shared Function QuoteArgument(ByVal arg As String) As String

        If arg Is Nothing Then arg = ""
        Return Chr(34) & arg.Replace("\", "\\").Replace(Chr(34), "\" & Chr(34)) & Chr(34)

    End Function

    ''' <summary>
    ''' Changes WIFI settings in the interfaces layout only; when dhcpcd.conf exists it does nothing
    ''' and SaveEthernetSetting covers WIFI. Each path ends after its first write of the file.
    ''' </summary>
    Private Shared Sub SaveWIFIIPSetting(ByVal setting As String, ByVal value As String, ByVal connect As Boolean)

        Dim hs_data() As String
        Dim hs_line As String
        Dim cur_interface As String = ""
        Dim found_eth As Boolean

        Dim static_ip As Boolean
        Dim static_mask As Boolean
        Dim static_gw As Boolean

        If System.IO.File.Exists(SysRoot & "/etc/dhcpcd.conf") Then
            'we are using Network manager as the default on this version of Armbian
        Else
            ' Read outside the Try below, so a missing file throws to PostWIFISettingsChange,
            ' which logs it.
            hs_data = System.IO.File.ReadAllLines(SysRoot & "/etc/network/interfaces")

            ' An interfaces file that never mentions eth0 is left unedited; the only action is
            ' then the optional nmcli connect below.
            For Each line In hs_data
                If line.Contains("eth0") Then
                    found_eth = True
                    Exit For
                End If
            Next

            If Not found_eth Then
                ' All three must hold: SSID and phrase set and connect requested, so an open
                ' network with an empty phrase does not connect here.
                If gWIFISSID <> "" And gWIFIPhrase <> "" And connect Then
                    'We need to try to connect.
                    Try
                        Dim comm As New Global_Utils.LinuxCommand
                        LinuxCmdResponse = ""
                        ' SSID and phrase pass through QuoteArgument so spaces and quotes stay
                        ' inside one argument.
                        Dim cmd As String = "dev wifi connect " & QuoteArgument(gWIFISSID) & " password " & QuoteArgument(gWIFIPhrase)
                        Dim response As Integer = comm.Execute("nmcli", cmd, True)
                        ' Output and error text are joined with "->"; any result containing
                        ' "successfully", in any case, is replaced by the short message shown to
                        ' the user.
                        LinuxCmdResponse = comm.StandardOutput & "->" & comm.StandardError
                        If LinuxCmdResponse.ToLower.Contains("successfully") Then
                            LinuxCmdResponse = "WIFI initialized successfully"
                        End If

                    Catch ex As Exception
                        Console.WriteLine("Error with wifi setup: " & ex.Message)
                    End Try
                End If
                ' Returns whether or not a connect was tried.
                Exit Sub
            End If

            Try


                If hs_data.Length > 0 Then

                    Dim start_point As Integer = hs_data.Length - 1

                    ' Walks the lines tracking the current stanza: each "iface" line sets
                    ' cur_interface to its second space-separated word, so "iface wlan0 inet
                    ' static" gives wlan0. Lines before the first iface line belong to no stanza.
                    For i As Integer = 0 To start_point
                        Try
                            ' The compared text is trimmed at the start and lower-cased; lines
                            ' replaced below get new unindented text, and other lines are written
                            ' back as read.
                            hs_line = hs_data(i).TrimStart.ToLower
                        Catch ex As Exception
                            hs_line = ""
                        End Try

                        ' Blank lines are skipped, so they neither end a stanza nor are rewritten.
                        If StringIsNullOrEmpty(hs_line) Then Continue For

                        If hs_line.StartsWith("iface") Then
                            Try
                                ' An iface line without a second word throws here; the empty Catch
                                ' keeps the previous interface name.
                                cur_interface = hs_line.Split(" "c)(1).Trim()
                            Catch ex As Exception
                            End Try
                        End If

                        If cur_interface = "wlan0" Then
                            Dim found_wlan As Boolean = True

                            ' The iface line itself selects manual for DHCP and static otherwise;
                            ' the file is then written and the call returns.
                            If hs_line.Contains("iface") And hs_line.Contains("wlan0") Then
                                If gWIFIDHCP Then
                                    hs_line = "iface wlan0 inet manual"
                                Else
                                    hs_line = "iface wlan0 inet static"
                                End If
                                hs_data(i) = hs_line

                                ' Scans the whole file from the top, not just the wlan0 stanza,
                                ' and changes only the first wpa- line that needs switching:
                                ' wpa-roam for DHCP, wpa-conf for static. A line already in the
                                ' wanted form is left and the scan goes on.
                                For k As Integer = 0 To start_point
                                    Try
                                        hs_line = hs_data(k).TrimStart.ToLower
                                    Catch ex As Exception
                                        hs_line = ""
                                    End Try

                                    If StringIsNullOrEmpty(hs_line) Then Continue For

                                    If hs_line.StartsWith("wpa-conf") And gWIFIDHCP Then
                                        ' The path written into the line is the plain /etc path,
                                        ' without SysRoot.
                                        hs_line = "wpa-roam /etc/wpa_supplicant/wpa_supplicant.conf"
                                        hs_data(k) = hs_line
                                        Exit For
                                    End If
                                    If hs_line.StartsWith("wpa-roam") And Not gWIFIDHCP Then
                                        hs_line = "wpa-conf /etc/wpa_supplicant/wpa_supplicant.conf"
                                        hs_data(k) = hs_line
                                        Exit For
                                    End If
                                Next

                                ' The iface and wpa- changes go to disk together in this one
                                ' write.
                                System.IO.File.WriteAllLines(SysRoot & "/etc/network/interfaces", hs_data)
                                Exit Sub
                            End If

                            ' For address keys only the first matching line in the wlan0 stanza is
                            ' replaced before the write; no line is added when none exists.
                            If setting = "gWIFIIPAddress" Then
                                If hs_line.StartsWith("address") Then
                                    static_ip = True
                                    hs_line = "address " & value
                                    hs_data(i) = hs_line
                                    System.IO.File.WriteAllLines(SysRoot & "/etc/network/interfaces", hs_data)
                                    Exit Sub
                                End If
                            End If

                            If setting = "gWIFIIPSubnetMask" Then
                                If hs_line.StartsWith("netmask") Then
                                    static_mask = True
                                    hs_line = "netmask " & value
                                    hs_data(i) = hs_line
                                    System.IO.File.WriteAllLines(SysRoot & "/etc/network/interfaces", hs_data)
                                    Exit Sub
                                End If
                            End If

                            If setting = "gWIFIIPGateway" Then
                                If hs_line.StartsWith("gateway") Then
                                    static_gw = True
                                    hs_line = "gateway " & value
                                    hs_data(i) = hs_line
                                    System.IO.File.WriteAllLines(SysRoot & "/etc/network/interfaces", hs_data)
                                    Exit Sub
                                End If
                            End If

                            ' Any line starting with "dns" in the wlan0 stanza becomes "dns " plus
                            ' the value.
                            If setting = "gWIFIIPDNS" Then
                                If hs_line.StartsWith("dns") Then
                                    static_gw = True
                                    hs_line = "dns " & value
                                    hs_data(i) = hs_line
                                    System.IO.File.WriteAllLines(SysRoot & "/etc/network/interfaces", hs_data)
                                    Exit Sub
                                End If
                            End If

                        End If
                    Next


                Else
                    'Hmm, not good.
                End If


            Catch ex As Exception
                Console.WriteLine("Error in SaveWIFIIPSetting: " & ex.Message)
            End Try

        End If

    End Sub

    Friend Shared Function ConverMask(ByVal subnetmask As String) As String

        Dim slash_mask As String = ""

        Try
            'deal with dotted decimal subnet masks

            Select Case subnetmask
                Case "255.255.255.255"
                    slash_mask = "/32"
                Case "255.255.255.254"
                    slash_mask = "/31"
                Case "255.255.255.252"
                    slash_mask = "/30"
                Case "255.255.255.248"
                    slash_mask = "/29"
                Case "255.255.255.240"
                    slash_mask = "/28"
                Case "255.255.255.224"
                    slash_mask = "/27"
                Case "255.255.255.192"
                    slash_mask = "/26"
                Case "255.255.255.128"
                    slash_mask = "/25"
                Case "255.255.255.0"
                    slash_mask = "/24"
                Case "255.255.254.0"
                    slash_mask = "/23"
                Case "255.255.252.0"
                    slash_mask = "/22"
                Case "255.255.248.0"
                    slash_mask = "/21"
                Case "255.255.240.0"
                    slash_mask = "/20"
                Case "255.255.224.0"
                    slash_mask = "/19"
                Case "255.255.192.0"
                    slash_mask = "/18"
                Case "255.255.128.0"
                    slash_mask = "/17"
                Case "255.255.0.0"
                    slash_mask = "/16"
                Case "255.254.0.0"
                    slash_mask = "/15"
                Case "255.252.0.0"
                    slash_mask = "/14"
                Case "255.248.0.0"
                    slash_mask = "/13"
                Case "255.240.0.0"
                    slash_mask = "/12"
                Case "255.224.0.0"
                    slash_mask = "/11"
                Case "255.192.0.0"
                    slash_mask = "/10"
                Case "255.128.0.0"
                    slash_mask = "/9"
                Case "255.0.0.0"
                    slash_mask = "/8"
                Case "254.0.0.0"
                    slash_mask = "/7"
                Case "252.0.0.0"
                    slash_mask = "/6"
                Case "248.0.0.0"
                    slash_mask = "/5"
                Case "240.0.0.0"
                    slash_mask = "/4"
                Case "224.0.0.0"
                    slash_mask = "/3"
                Case "192.0.0.0"
                    slash_mask = "/2"
                Case "128.0.0.0"
                    slash_mask = "/1"
                Case "0.0.0.0"
                    slash_mask = "/0"

                Case Else

            End Select


        Catch ex As Exception
        End Try

        Return slash_mask

    End Function

    Private Shared Function ConverMaskFromSlash(ByVal slashmask As String) As String

        Dim dotted_mask As String = ""
        slashmask = slashmask.Trim
        Try
            'deal with slash notation subnet masks

            Select Case slashmask
                Case "/32"
                    dotted_mask = "255.255.255.255"
                Case "/31"
                    dotted_mask = "255.255.255.254"
                Case "/30"
                    dotted_mask = "255.255.255.252"
                Case "/29"
                    dotted_mask = "255.255.255.248"
                Case "/28"
                    dotted_mask = "255.255.255.240"
                Case "/27"
                    dotted_mask = "255.255.255.224"
                Case "/26"
                    dotted_mask = "255.255.255.192"
                Case "/25"
                    dotted_mask = "255.255.255.128"
                Case "/24"
                    dotted_mask = "255.255.255.0"
                Case "/23"
                    dotted_mask = "255.255.254.0"
                Case "/22"
                    dotted_mask = "255.255.252.0"
                Case "/21"
                    dotted_mask = "255.255.248.0"
                Case "/20"
                    dotted_mask = "255.255.240.0"
                Case "/19"
                    dotted_mask = "255.255.224.0"
                Case "/18"
                    dotted_mask = "255.255.192.0"
                Case "/17"
                    dotted_mask = "255.255.128.0"
                Case "/16"
                    dotted_mask = "255.255.0.0"
                Case "/15"
                    dotted_mask = "255.254.0.0"
                Case "/14"
                    dotted_mask = "255.252.0.0"
                Case "/13"
                    dotted_mask = "255.248.0.0"
                Case "/12"
                    dotted_mask = "255.240.0.0"
                Case "/11"
                    dotted_mask = "255.224.0.0"
                Case "/10"
                    dotted_mask = "255.192.0.0"
                Case "/9"
                    dotted_mask = "255.128.0.0"
                Case "/8"
                    dotted_mask = "255.0.0.0"
                Case "/7"
                    dotted_mask = "254.0.0.0"
                Case "/6"
                    dotted_mask = "252.0.0.0"
                Case "/5"
                    dotted_mask = "248.0.0.0"
                Case "/4"
                    dotted_mask = "240.0.0.0"
                Case "/3"
                    dotted_mask = "224.0.0.0"
                Case "/2"
                    dotted_mask = "192.0.0.0"
                Case "/1"
                    dotted_mask = "128.0.0.0"
                Case "/0"
                    dotted_mask = "0.0.0.0"

                Case Else

            End Select

        Catch ex As Exception
        End Try

        Return dotted_mask

    End Function

    ''' <summary>
    ''' Writes one Ethernet or WIFI key to the system files. With dhcpcd.conf present, each key has
    ''' one block that rewrites matching lines inside the "interface eth0" or "interface wlan0"
    ''' block and writes the file back; a key matched by no block leaves dhcpcd.conf untouched.
    ''' Otherwise gIPDNS goes to resolv.conf and the eth0 keys go to the interfaces file.
    ''' </summary>
    Private Shared Sub SaveEthernetSetting(ByVal setting As String, ByVal value As String, ByRef page As Web_UI_BootstrapDefault)

        Dim hs_data() As String
        Dim hs_line As String
        Dim cur_interface As String = ""
        Dim found_eth As Boolean = False

        Dim static_ip As Boolean
        Dim static_gw As Boolean

        If System.IO.File.Exists(SysRoot & "/etc/dhcpcd.conf") Then
            Try
                ' Every block below tracks its interface with a flag that changes only on an
                ' "interface eth0" or "interface wlan0" line. Each matching line in range is
                ' replaced, not just the first.
                hs_data = System.IO.File.ReadAllLines(SysRoot & "/etc/dhcpcd.conf")

                If setting = "gIPDNS" Then
                    If hs_data.Length > 0 Then
                        Dim start_point As Integer = hs_data.Length - 1
                        For i As Integer = 0 To start_point
                            hs_line = hs_data(i).TrimStart.ToLower
                            If hs_line.StartsWith("interface eth0") Then
                                static_ip = True
                            Else
                                If hs_line.StartsWith("interface wlan0") Then
                                    static_ip = False
                                End If
                                If static_ip Then
                                    If hs_line.StartsWith("static domain_name_servers") Then
                                        hs_data(i) = "static domain_name_servers=" & gIPDNS
                                    End If
                                End If

                            End If


                        Next
                        ' Lines that don't match keep their original text; only replaced lines get
                        ' new text.
                        System.IO.File.WriteAllLines(SysRoot & "/etc/dhcpcd.conf", hs_data)
                        Exit Sub
                    Else
                        'Hmm, not good.
                    End If
                End If

                ' Same walk as gIPDNS with eth0 and wlan0 swapped; the line is built from
                ' gWIFIIPDNS.
                If setting = "gWIFIIPDNS" Then
                    If hs_data.Length > 0 Then
                        Dim start_point As Integer = hs_data.Length - 1
                        For i As Integer = 0 To start_point
                            hs_line = hs_data(i).TrimStart.ToLower
                            If hs_line.StartsWith("interface wlan0") Then
                                static_gw = True
                            Else
                                If hs_line.StartsWith("interface eth0") Then
                                    static_gw = False
                                End If
                                If static_gw Then
                                    If hs_line.StartsWith("static domain_name_servers") Then
                                        hs_data(i) = "static domain_name_servers=" & gWIFIIPDNS
                                    End If
                                End If

                            End If
                        Next
                        System.IO.File.WriteAllLines(SysRoot & "/etc/dhcpcd.conf", hs_data)
                        Exit Sub
                    Else
                        'Hmm, not good.
                    End If
                End If


                If setting = "gIPSubnetMask" Then
                    If hs_data.Length > 0 Then
                        Dim start_point As Integer = hs_data.Length - 1
                        For i As Integer = 0 To start_point
                            hs_line = hs_data(i).TrimStart.ToLower
                            If hs_line.StartsWith("interface eth0") Then
                                static_ip = True
                            Else
                                If hs_line.StartsWith("interface wlan0") Then
                                    static_ip = False
                                End If
                                If static_ip Then
                                    If hs_line.StartsWith("static ip_address") Then
                                        hs_data(i) = "static ip_address=" & gIPAddress & ConverMask(gIPSubnetMask)
                                    End If
                                End If

                            End If
                        Next
                        System.IO.File.WriteAllLines(SysRoot & "/etc/dhcpcd.conf", hs_data)
                        Exit Sub
                    Else
                        'Hmm, not good.
                    End If
                End If


                ' WIFI counterpart, built from gWIFIIPAddress and gWIFIIPSubnetMask.
                If setting = "gWIFIIPSubnetMask" Then
                    If hs_data.Length > 0 Then
                        Dim start_point As Integer = hs_data.Length - 1
                        For i As Integer = 0 To start_point
                            hs_line = hs_data(i).TrimStart.ToLower
                            If hs_line.StartsWith("interface wlan0") Then
                                static_gw = True
                            Else
                                If hs_line.StartsWith("interface eth0") Then
                                    static_gw = False
                                End If
                                If static_gw Then
                                    If hs_line.StartsWith("static ip_address") Then
                                        hs_data(i) = "static ip_address=" & gWIFIIPAddress & ConverMask(gWIFIIPSubnetMask)
                                    End If
                                End If

                            End If
                        Next
                        System.IO.File.WriteAllLines(SysRoot & "/etc/dhcpcd.conf", hs_data)
                        Exit Sub
                    Else
                        'Hmm, not good.
                    End If
                End If


                ' The gateway line takes value directly.
                If setting = "gIPGateway" Then
                    If hs_data.Length > 0 Then
                        Dim start_point As Integer = hs_data.Length - 1
                        For i As Integer = 0 To start_point
                            hs_line = hs_data(i).TrimStart.ToLower
                            If hs_line.StartsWith("interface eth0") Then
                                static_ip = True
                            Else
                                If hs_line.StartsWith("interface wlan0") Then
                                    static_ip = False
                                End If
                                If static_ip Then
                                    If hs_line.StartsWith("static routers") Then
                                        hs_data(i) = "static routers=" & value
                                    End If
                                End If

                            End If
                        Next
                        System.IO.File.WriteAllLines(SysRoot & "/etc/dhcpcd.conf", hs_data)
                        Exit Sub
                    Else
                        'Hmm, not good.
                    End If
                End If

                ' WIFI counterpart of the gateway block, also from value.
                If setting = "gWIFIIPGateway" Then
                    If hs_data.Length > 0 Then
                        Dim start_point As Integer = hs_data.Length - 1
                        For i As Integer = 0 To start_point
                            hs_line = hs_data(i).TrimStart.ToLower
                            If hs_line.StartsWith("interface wlan0") Then
                                static_gw = True
                            Else
                                If hs_line.StartsWith("interface eth0") Then
                                    static_gw = False
                                End If
                                If static_gw Then
                                    If hs_line.StartsWith("static routers") Then
                                        hs_data(i) = "static routers=" & value
                                    End If
                                End If

                            End If
                        Next
                        System.IO.File.WriteAllLines(SysRoot & "/etc/dhcpcd.conf", hs_data)
                        Exit Sub
                    Else
                        'Hmm, not good.
                    End If
                End If

                If setting = "gIPAddress" Then
                    If hs_data.Length > 0 Then
                        Dim start_point As Integer = hs_data.Length - 1
                        For i As Integer = 0 To start_point
                            hs_line = hs_data(i).TrimStart.ToLower
                            If hs_line.StartsWith("interface eth0") Then
                                static_ip = True
                            Else
                                If hs_line.StartsWith("interface wlan0") Then
                                    static_ip = False
                                End If
                                If static_ip Then
                                    If hs_line.StartsWith("static ip_address") Then
                                        hs_data(i) = "static ip_address=" & value & ConverMask(gIPSubnetMask)
                                    End If
                                End If
                            End If
                        Next
                        System.IO.File.WriteAllLines(SysRoot & "/etc/dhcpcd.conf", hs_data)
                        Exit Sub
                    Else
                        'Hmm, not good.
                    End If
                End If

                ' WIFI counterpart, with the prefix from gWIFIIPSubnetMask.
                If setting = "gWIFIIPAddress" Then
                    If hs_data.Length > 0 Then
                        Dim start_point As Integer = hs_data.Length - 1
                        For i As Integer = 0 To start_point
                            hs_line = hs_data(i).TrimStart.ToLower
                            If hs_line.StartsWith("interface wlan0") Then
                                static_gw = True
                            Else
                                If hs_line.StartsWith("interface eth0") Then
                                    static_gw = False
                                End If
                                If static_gw Then
                                    If hs_line.StartsWith("static ip_address") Then
                                        hs_data(i) = "static ip_address=" & value & ConverMask(gWIFIIPSubnetMask)
                                    End If
                                End If

                            End If

                        Next
                        System.IO.File.WriteAllLines(SysRoot & "/etc/dhcpcd.conf", hs_data)
                        Exit Sub
                    Else
                        'Hmm, not good.
                    End If

                End If

                ' Switching eth0 to DHCP blanks the "interface eth0" line and every line starting
                ' with "static" up to the next "interface wlan0" line; blanked lines stay as empty
                ' lines and the block's other lines are kept. Only the text "true", in any case,
                ' matches.
                If setting = "gEthDHCP" And value.ToLower = "true" Then
                    If hs_data.Length > 0 Then
                        Dim start_point As Integer = hs_data.Length - 1
                        For i As Integer = 0 To start_point
                            hs_line = hs_data(i).TrimStart.ToLower
                            If hs_line.StartsWith("interface eth0") Then
                                hs_data(i) = ""
                                static_ip = True
                            Else
                                If hs_line.StartsWith("interface wlan0") Then
                                    static_ip = False
                                End If
                                If static_ip Then
                                    If hs_line.StartsWith("static") Then
                                        hs_data(i) = ""
                                    End If
                                End If
                            End If
                        Next
                        System.IO.File.WriteAllLines(SysRoot & "/etc/dhcpcd.conf", hs_data)
                        Exit Sub
                    Else
                        'Hmm, not good.
                    End If
                End If

                ' WIFI counterpart, blanking the "interface wlan0" line and its static lines up to
                ' "interface eth0".
                If setting = "gWIFIDHCP" And value.ToLower = "true" Then
                    If hs_data.Length > 0 Then
                        Dim start_point As Integer = hs_data.Length - 1
                        For i As Integer = 0 To start_point
                            hs_line = hs_data(i).TrimStart.ToLower
                            If hs_line.StartsWith("interface wlan0") Then
                                hs_data(i) = ""
                                static_gw = True
                            Else
                                If hs_line.StartsWith("interface eth0") Then
                                    static_gw = False
                                End If
                                If static_gw Then
                                    If hs_line.StartsWith("static") Then
                                        hs_data(i) = ""
                                    End If
                                End If
                            End If
                        Next
                        System.IO.File.WriteAllLines(SysRoot & "/etc/dhcpcd.conf", hs_data)
                        Exit Sub
                    Else
                        'Hmm, not good.
                    End If
                End If


                ' Switching eth0 to static appends a new "interface eth0" block at the end without
                ' removing an existing one, and every existing line is written back trimmed at the
                ' start and lower-cased. An empty dhcpcd.conf falls to the empty branch and
                ' nothing is written.
                If setting = "gEthDHCP" And value.ToLower = "false" Then
                    Dim my_list As New ArrayList
                    If hs_data.Length > 0 Then
                        Dim start_point As Integer = hs_data.Length - 1
                        For i As Integer = 0 To start_point
                            hs_line = hs_data(i).TrimStart.ToLower
                            my_list.Add(hs_line)
                        Next
                        my_list.Add("interface eth0")
                        If gIPAddress = "" Then
                            gIPAddress = gHostIP
                        End If
                        If gIPGateway = "" Then
                            gIPGateway = "192.168.1.1"
                        End If
                        If gIPDNS = "" Then
                            gIPDNS = "8.8.8.8"
                        End If
                        If gIPSubnetMask = "" Then
                            gIPSubnetMask = "255.255.255.0"
                        End If
                        my_list.Add("static ip_address=" & gIPAddress & ConverMask(gIPSubnetMask))
                        my_list.Add("static routers=" & gIPGateway)
                        my_list.Add("static domain_name_servers=" & gIPDNS)
                        ' ArrayList.ToArray with the String type returns an Array that DirectCast
                        ' turns into String() for WriteAllLines.
                        System.IO.File.WriteAllLines(SysRoot & "/etc/dhcpcd.conf", DirectCast(my_list.ToArray(GetType(String)), String()))
                        Exit Sub
                    Else
                        'Hmm, not good.
                    End If
                End If

                ' WIFI counterpart, appending an "interface wlan0" block from the gWIFI globals
                ' with the same fallbacks.
                If setting = "gWIFIDHCP" And value.ToLower = "false" Then
                    Dim my_list As New ArrayList
                    If hs_data.Length > 0 Then
                        Dim start_point As Integer = hs_data.Length - 1
                        For i As Integer = 0 To start_point
                            hs_line = hs_data(i).TrimStart.ToLower
                            my_list.Add(hs_line)
                        Next

                        my_list.Add("interface wlan0")
                        If gWIFIIPAddress = "" Then
                            gWIFIIPAddress = gHostIP
                        End If
                        If gWIFIIPGateway = "" Then
                            gWIFIIPGateway = "192.168.1.1"
                        End If
                        If gWIFIIPDNS = "" Then
                            gWIFIIPDNS = "8.8.8.8"
                        End If
                        If gWIFIIPSubnetMask = "" Then
                            gWIFIIPSubnetMask = "255.255.255.0"
                        End If
                        my_list.Add("static ip_address=" & gWIFIIPAddress & ConverMask(gWIFIIPSubnetMask))
                        my_list.Add("static routers=" & gWIFIIPGateway)
                        my_list.Add("static domain_name_servers=" & gWIFIIPDNS)
                        System.IO.File.WriteAllLines(SysRoot & "/etc/dhcpcd.conf", DirectCast(my_list.ToArray(GetType(String)), String()))
                        Exit Sub
                    Else
                        'Hmm, not good.
                    End If
                End If

            Catch ex As Exception
                ' Errors are logged with the stack trace; a failure before the write leaves the
                ' file unchanged.
                Console.WriteLine("Error saving Ethernet settings: " & ex.Message & "->" & ex.StackTrace)
            End Try
        Else
            Try
                ' In this layout DNS lives in resolv.conf: the first nameserver line is replaced
                ' and the rest are kept, and with no nameserver line one is appended. A missing
                ' resolv.conf throws and is logged below.
                If setting = "gIPDNS" Then
                    hs_data = System.IO.File.ReadAllLines(SysRoot & "/etc/resolv.conf")
                    If hs_data.Length > 0 Then
                        Dim start_point As Integer = hs_data.Length - 1
                        For i As Integer = 0 To start_point
                            Try
                                hs_line = hs_data(i).TrimStart.ToLower
                            Catch ex As Exception
                                hs_line = ""
                            End Try
                            If hs_line.StartsWith("nameserver") Then
                                hs_line = "nameserver " & value
                                hs_data(i) = hs_line
                                System.IO.File.WriteAllLines(SysRoot & "/etc/resolv.conf", hs_data)
                                Exit Sub
                            End If
                        Next
                    End If
                    ' The leading line feed keeps the new entry off an unterminated last line.
                    System.IO.File.AppendAllText(SysRoot & "/etc/resolv.conf", vbLf & "nameserver " & value)
                    Exit Sub
                End If

                ' Two passes follow: the first cleans the file, the second applies the key to the
                ' eth0 stanza.
                hs_data = System.IO.File.ReadAllLines(SysRoot & "/etc/network/interfaces")

                ' First pass: notes whether an eth0 stanza exists and blanks each "iface default"
                ' line.
                If hs_data.Length > 0 Then
                    Dim start_point As Integer = hs_data.Length - 1
                    For i As Integer = 0 To start_point
                        Try
                            hs_line = hs_data(i).TrimStart.ToLower
                        Catch ex As Exception
                            hs_line = ""
                        End Try
                        ' Blank lines are skipped and do not change the current stanza.
                        If StringIsNullOrEmpty(hs_line) Then Continue For

                        If hs_line.StartsWith("iface") Then

                            ' An iface line without a second word throws, and the outer Catch
                            ' abandons the whole save.
                            cur_interface = hs_line.Split(" "c)(1).Trim()
                            If cur_interface = "eth0" Then found_eth = True
                            If cur_interface = "default" Then
                                'Erase any activity on default, it will lock ethernet into off in the ifup settings.
                                hs_data(i) = ""
                            End If
                        End If

                    Next

                End If

                If Not found_eth And Not IsBPIBoard Then
                    ' ReDim Preserve to hs_data.Count keeps all lines and adds one slot at the end
                    ' for a DHCP stanza header. This line and the blanked default lines reach the
                    ' disk only when a later step writes the array.
                    ReDim Preserve hs_data(hs_data.Count)
                    hs_data(hs_data.Count - 1) = "iface eth0 inet dhcp"
                End If

                ' These start True, meaning no existing line was replaced; every replacement below
                ' writes and returns, so they are all still True at the fallback.
                Dim is_address As Boolean = True
                Dim is_netmask As Boolean = True
                Dim is_gateway As Boolean = True

                If hs_data.Length > 0 Then

                    Dim start_point As Integer = hs_data.Length - 1

                    For i As Integer = 0 To start_point
                        Try
                            hs_line = hs_data(i).TrimStart.ToLower
                        Catch ex As Exception
                            hs_line = ""
                        End Try

                        If StringIsNullOrEmpty(hs_line) Then Continue For

                        ' Same stanza tracking as the first pass, continuing from the name that
                        ' pass ended on.
                        If hs_line.StartsWith("iface") Then cur_interface = hs_line.Split(" "c)(1).Trim()
                        If cur_interface = "eth0" Then
                            If setting = "gEthDHCP" Then
                                ' The iface eth0 line is rewritten to dhcp or static; CBool takes
                                ' "True" or "False" and throws on other text, which the outer
                                ' Catch logs.
                                If hs_line.Contains("iface") And hs_line.Contains("eth0") Then
                                    If CBool(value) Then
                                        hs_line = "iface eth0 inet dhcp"
                                    Else
                                        hs_line = "iface eth0 inet static"
                                    End If
                                    hs_data(i) = hs_line
                                    System.IO.File.WriteAllLines(SysRoot & "/etc/network/interfaces", hs_data)
                                    Exit Sub
                                End If
                            End If

                            If setting = "gIPAddress" Then
                                ' Both "address" and "ipaddress" lines become an "address" line;
                                ' the file is written before the checks below, so the warnings
                                ' never stop the change.
                                If hs_line.StartsWith("address") Or hs_line.StartsWith("ipaddress") Then
                                    hs_line = "address " & value
                                    hs_data(i) = hs_line
                                    is_address = False
                                    System.IO.File.WriteAllLines(SysRoot & "/etc/network/interfaces", hs_data)
                                    Try
                                        Dim temp() As String = Split(value, ".")
                                        If temp.Count <> 4 Then
                                            If Not page Is Nothing Then
                                                page.pageCommands.Add("popwarningmessage", "The given IP address appears to formatted incorrectly, you may not be able to access the unit if you proceed. An example IP is 192.168.1.50.")
                                            End If
                                        End If
                                        Dim temp2() As String = Split(gHostIP, ".")
                                        If temp(0) <> temp2(0) Or temp(1) <> temp2(1) Or temp(2) <> temp2(2) Then
                                            If Not page Is Nothing Then
                                                page.pageCommands.Add("popwarningmessage", "The given IP address is not on the same subnet as this system, you may not be able to access the unit if you proceed. The system IP is " & gHostIP & ".")
                                            End If
                                        End If
                                    Catch ex As Exception
                                    End Try

                                    Exit Sub
                                End If
                            End If

                            If setting = "gIPSubnetMask" Then
                                If hs_line.StartsWith("netmask") Then
                                    hs_line = "netmask " & value
                                    hs_data(i) = hs_line
                                    is_netmask = False
                                    System.IO.File.WriteAllLines(SysRoot & "/etc/network/interfaces", hs_data)
                                    Dim temp() As String = Split(value, ".")
                                    ' OrElse keeps the part checks from running unless there are
                                    ' exactly four parts; "255.255.255." splits into four with an
                                    ' empty last part and warns.
                                    If temp.Count <> 4 OrElse (temp(0) = "" Or temp(1) = "" Or temp(2) = "" Or temp(3) = "") Then
                                        If Not page Is Nothing Then
                                            page.pageCommands.Add("popwarningmessage", "The given subnet mask appears to be formatted incorrectly, you may not be able to access the system if you proceed. An example subnet is 255.255.255.0.")
                                        End If
                                    End If
                                    Exit Sub
                                End If
                            End If

                            If setting = "gIPGateway" Then
                                If hs_line.StartsWith("gateway") Then
                                    hs_line = "gateway " & value
                                    hs_data(i) = hs_line
                                    is_gateway = False
                                    System.IO.File.WriteAllLines(SysRoot & "/etc/network/interfaces", hs_data)
                                    Exit Sub
                                End If
                            End If

                        End If
                    Next

                    ' Fallback when the key's line was not found: the new line is added after the
                    ' first line at which cur_interface reads eth0, and cur_interface keeps its
                    ' value from the previous pass. When an eth0 stanza exists, any key reaching
                    ' here, even one no branch matches, rewrites the file and so saves the
                    ' first-pass edits.
                    If is_address Or is_gateway Or is_netmask Then
                        If hs_data.Length > 0 Then
                            start_point = hs_data.Length - 1
                            For i As Integer = 0 To start_point
                                hs_line = hs_data(i).TrimStart.ToLower
                                If hs_line.StartsWith("iface") Then cur_interface = hs_line.Split(" "c)(1).Trim()
                                If cur_interface = "eth0" Then
                                    If setting = "gIPAddress" And is_address Then
                                        hs_line = hs_line & vbLf & "address " & value & vbLf
                                    End If
                                    If setting = "gIPSubnetMask" And is_netmask Then
                                        hs_line = hs_line & vbLf & "netmask " & value & vbLf
                                    End If
                                    If setting = "gIPGateway" And is_gateway Then
                                        hs_line = hs_line & vbLf & "gateway " & value & vbLf
                                    End If

                                    hs_data(i) = hs_line
                                    System.IO.File.WriteAllLines(SysRoot & "/etc/network/interfaces", hs_data)
                                    Exit For
                                End If

                            Next
                        End If
                    End If
                End If

            Catch ex As Exception
                Console.WriteLine("Error in SaveEthernetSetting: " & ex.Message)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Fills the WIFI globals only when the command output mentions wlan0; otherwise it sets
    ''' WIFI_Installed False and leaves them as they were. Addresses come from the wlan0 stanza of
    ''' the interfaces file, a step skipped in the dhcpcd.conf layout where
    ''' GetEthernetSettingsFromFile reads them, and SSID, phrase and security come from
    ''' wpa_supplicant.conf.
    ''' </summary>
    Private Shared Sub GetWIFISettingsFromFile()

        'First determine if we have WIFI at all.
        Dim l_command As New Global_Utils.LinuxCommand
        ' Only the standard output is searched, for the text wlan0 anywhere in it.
        Dim result As Integer = l_command.Execute("ifconfig", "", True)
        Dim intext = l_command.StandardOutput
        If intext.Contains("wlan0") Then
            WIFI_Installed = True
        Else
            WIFI_Installed = False
            Exit Sub
        End If

        Try
            Dim hs_data() As String
            Dim hs_line As String
            Dim cur_interface As String = ""
            ' The interfaces file is read even in the dhcpcd.conf layout; if it is missing the
            ' Catch logs the error and the supplicant file is not read either.
            hs_data = System.IO.File.ReadAllLines(SysRoot & "/etc/network/interfaces")
            If System.IO.File.Exists(SysRoot & "/etc/dhcpcd.conf") Then
                'we are using Network manager as the default on this version of Armbian
            Else
                ' Defaults to DHCP; an iface wlan0 line containing "static" turns it off, and a
                ' later iface line containing manual or dhcp turns it back on.
                gWIFIDHCP = True

                If hs_data.Length > 0 Then
                    Dim start_point As Integer = hs_data.Length - 1
                    For i As Integer = 0 To start_point
                        hs_line = hs_data(i).TrimStart.ToLower
                        If hs_line.StartsWith("iface") Then
                            cur_interface = hs_line.Split(" "c)(1).Trim()
                        End If
                        If cur_interface.Trim = "wlan0" Then
                            ' Contains is used, so "manual", "dhcp" or "static" anywhere in the
                            ' iface line counts.
                            If hs_line.Contains("iface") And (hs_line.Contains("manual") Or hs_line.Contains("dhcp")) Then
                                gWIFIDHCP = True
                            End If
                            If hs_line.Contains("iface") And hs_line.Contains("static") Then
                                gWIFIDHCP = False
                            End If
                            'Static IP settings are here.
                            If hs_line.StartsWith("address") Then
                                Try
                                    gWIFIIPAddress = hs_line.Substring(hs_line.IndexOf(" ")).TrimStart
                                Catch ex As Exception
                                End Try
                            End If
                            If hs_line.StartsWith("netmask") Then
                                Try
                                    gWIFIIPSubnetMask = hs_line.Substring(hs_line.IndexOf(" ")).TrimStart
                                Catch ex As Exception
                                End Try
                            End If
                            If hs_line.StartsWith("gateway") Then
                                Try
                                    gWIFIIPGateway = hs_line.Substring(hs_line.IndexOf(" ")).TrimStart
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                    Next
                Else
                    'Hmm, not good.
                End If
            End If
            'Wifi SSID and security settings are here.
            If System.IO.File.Exists(SysRoot & "/etc/wpa_supplicant/wpa_supplicant.conf") Then
                hs_data = System.IO.File.ReadAllLines(SysRoot & "/etc/wpa_supplicant/wpa_supplicant.conf")

                ' Defaults used when the file lacks these lines; with all three defaults the
                ' mapping below gives WPA2-PSK.
                Dim key_mgmt As String = "WPA_PSK"
                Dim pairwise As String = "TKIP"
                Dim proto As String = "WPA2"

                If Not hs_data Is Nothing Then
                    If hs_data.Count > 0 Then
                        Dim start_point As Integer = hs_data.Length - 1
                        For i As Integer = 0 To start_point
                            ' Only leading space is trimmed and values keep their case, while the
                            ' keys are matched without case.
                            hs_line = hs_data(i).TrimStart
                            If hs_line.ToLower.StartsWith("ssid") Then
                                Try
                                    ' Everything after the first "=" is trimmed and all quotes are
                                    ' removed, so ssid="home" gives home; a hex SSID written by
                                    ' SaveWIFISettings is read back as its hex digits.
                                    gWIFISSID = hs_line.Substring(hs_line.IndexOf("=") + 1).Trim
                                    gWIFISSID = gWIFISSID.Replace(Chr(34), "")
                                Catch ex As Exception
                                End Try
                            End If
                            If hs_line.ToLower.StartsWith("psk") Then
                                Try
                                    ' Same parsing as the SSID, so any quote inside the phrase is
                                    ' removed too.
                                    gWIFIPhrase = hs_line.Substring(hs_line.IndexOf("=") + 1).Trim
                                    gWIFIPhrase = gWIFIPhrase.Replace(Chr(34), "")
                                Catch ex As Exception
                                End Try
                            End If
                            If hs_line.ToLower.StartsWith("key_mgmt") Then
                                Try
                                    key_mgmt = hs_line.Substring(hs_line.IndexOf("=") + 1).Trim
                                Catch ex As Exception
                                End Try
                            End If
                            If hs_line.ToLower.StartsWith("pairwise") Then
                                Try
                                    pairwise = hs_line.Substring(hs_line.IndexOf("=") + 1).Trim
                                Catch ex As Exception
                                End Try
                            End If
                            If hs_line.ToLower.StartsWith("proto") Then
                                Try
                                    proto = hs_line.Substring(hs_line.IndexOf("=") + 1).Trim
                                Catch ex As Exception
                                End Try
                            End If

                        Next
                    End If
                End If

                ' Values are compared with case. proto=WPA with pairwise=TKIP gives WPA-PSK,
                ' proto=RSN with CCMP gives WPA2-PSK, and every other mix gives WPA2-PSK. A file
                ' written by SaveWIFISettings has no proto or pairwise lines, so it reads back as
                ' None or WPA2-PSK.
                If key_mgmt = "NONE" Then
                    gWIFISecurity = "None"
                ElseIf proto = "WPA" And pairwise = "TKIP" Then
                    gWIFISecurity = "WPA-PSK"
                ElseIf proto = "RSN" And pairwise = "CCMP" Then
                    gWIFISecurity = "WPA2-PSK"
                Else
                    gWIFISecurity = "WPA2-PSK"
                End If

            End If


        Catch ex As Exception
            WriteMon("Error", "In GetWIFISettingsFromFile: " & ex.Message & "->" & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Fills the Ethernet globals, and in the dhcpcd.conf layout the WIFI address globals too. The
    ''' file reads sit outside the Try, so a missing file throws to LoadSettingsFromSystem, which
    ''' logs it and skips the WIFI read.
    ''' </summary>
    Private Shared Sub GetEthernetSettingsFromFile()

        Dim hs_data() As String
        Dim hs_line As String
        Dim static_ip As Boolean

        If System.IO.File.Exists(SysRoot & "/etc/dhcpcd.conf") Then

            hs_data = System.IO.File.ReadAllLines(SysRoot & "/etc/dhcpcd.conf")
            Dim cur_adapter As String = ""
            Try
                If hs_data.Length > 0 Then
                    Dim start_point As Integer = hs_data.Length - 1
                    For i As Integer = 0 To start_point
                        ' The line is lower-cased before parsing, so stored values are lower-case.
                        hs_line = hs_data(i).TrimStart.ToLower
                        ' The current adapter changes only on "interface eth0" or "interface
                        ' wlan0" lines; lines before either belong to neither.
                        If hs_line.StartsWith("interface eth0") Then
                            cur_adapter = "eth0"
                        Else
                            If hs_line.StartsWith("interface wlan0") Then
                                cur_adapter = "wlan0"
                            Else
                                If cur_adapter = "eth0" Then
                                    If hs_line.StartsWith("static ip_address") Then
                                        static_ip = True
                                        gIPAddress = hs_line.Substring(hs_line.IndexOf("=") + 1).Trim
                                        If gIPAddress.Contains("/") Then
                                            gIPAddress = gIPAddress.Substring(0, gIPAddress.IndexOf("/"))
                                            gIPSubnetMask = ConverMaskFromSlash(hs_line.Substring(hs_line.IndexOf("/")))
                                        Else
                                            gIPSubnetMask = "255.255.255.255"
                                        End If
                                    End If
                                    If hs_line.StartsWith("static routers") Then
                                        ' The routers value is trimmed; the DNS value below is
                                        ' kept whole after "=", several space-separated servers
                                        ' included.
                                        gIPGateway = hs_line.Substring(hs_line.IndexOf("=") + 1).Trim
                                    End If
                                    If hs_line.StartsWith("static domain_name_servers") Then
                                        gIPDNS = hs_line.Substring(hs_line.IndexOf("=") + 1)
                                    End If
                                End If
                            End If
                        End If

                    Next
                    ' eth0 counts as static only when its block has a static ip_address line; a
                    ' routers line alone leaves DHCP on.
                    If static_ip Then
                        gEthDHCP = False
                    Else
                        gEthDHCP = True
                    End If

                    'here get the wlan setting.

                    static_ip = False

                    ' Second pass over the same lines, collecting the wlan0 block into the gWIFI
                    ' globals.
                    For i As Integer = 0 To start_point
                        hs_line = hs_data(i).TrimStart.ToLower
                        If hs_line.StartsWith("interface wlan0") Then
                            cur_adapter = "wlan0"
                        Else
                            If hs_line.StartsWith("interface eth0") Then
                                cur_adapter = "eth0"
                            Else
                                If cur_adapter = "wlan0" Then
                                    If hs_line.StartsWith("static ip_address") Then
                                        static_ip = True
                                        gWIFIIPAddress = hs_line.Substring(hs_line.IndexOf("=") + 1).Trim
                                        If gWIFIIPAddress.Contains("/") Then
                                            gWIFIIPAddress = gWIFIIPAddress.Substring(0, gWIFIIPAddress.IndexOf("/"))
                                            gWIFIIPSubnetMask = ConverMaskFromSlash(hs_line.Substring(hs_line.IndexOf("/")))
                                        Else
                                            gWIFIIPSubnetMask = "255.255.255.255"
                                        End If
                                    End If
                                    If hs_line.StartsWith("static routers") Then
                                        gWIFIIPGateway = hs_line.Substring(hs_line.IndexOf("=") + 1).Trim
                                    End If
                                    If hs_line.StartsWith("static domain_name_servers") Then
                                        gWIFIIPDNS = hs_line.Substring(hs_line.IndexOf("=") + 1)
                                    End If
                                End If
                            End If
                        End If

                    Next

                    ' Same rule as eth0: WIFI counts as static only with a static ip_address line
                    ' in its block.
                    If static_ip Then
                        gWIFIDHCP = False
                    Else
                        gWIFIDHCP = True
                    End If

                End If

            Catch ex As Exception
            End Try

        Else

            ' Interfaces layout: only the eth0 stanza is read, and the found_ flags record which
            ' static lines exist for PostEthernetSettingsChange.
            hs_data = System.IO.File.ReadAllLines(SysRoot & "/etc/network/interfaces")

            Dim cur_adapter As String = ""
            ' On this board DHCP is the starting value; elsewhere gEthDHCP keeps its earlier value
            ' unless an eth0 iface line says dhcp or static.
            If IsBPIBoard Then gEthDHCP = True
            Try
                If hs_data.Length > 0 Then
                    Dim start_point As Integer = hs_data.Length - 1
                    For i As Integer = 0 To start_point
                        hs_line = hs_data(i).TrimStart.ToLower
                        ' The second space-separated word names the stanza, as in the save
                        ' routines.
                        If hs_line.StartsWith("iface") Then cur_adapter = hs_line.Split(" "c)(1).Trim()
                        If cur_adapter.Trim = "eth0" Then
                            ' "iface eth0 inet dhcp" sets DHCP and "iface eth0 inet static" clears
                            ' it; other methods leave it unchanged.
                            If hs_line.Contains("iface") And hs_line.Contains("eth0") And hs_line.Contains("dhcp") Then
                                gEthDHCP = True
                            End If
                            If hs_line.Contains("iface") And hs_line.Contains("static") Then
                                gEthDHCP = False
                            End If
                            'Static IP settings are here.
                            If hs_line.StartsWith("address") Then
                                Try
                                    ' Same parsing as the WIFI stanza: the text after the first
                                    ' space, lower-cased.
                                    gIPAddress = hs_line.Substring(hs_line.IndexOf(" ")).TrimStart
                                    found_ipaddress = True
                                Catch ex As Exception
                                End Try
                            End If
                            If hs_line.StartsWith("netmask") Then
                                Try
                                    gIPSubnetMask = hs_line.Substring(hs_line.IndexOf(" ")).TrimStart
                                    found_netmask = True
                                Catch ex As Exception
                                End Try
                            End If
                            If hs_line.StartsWith("gateway") Then
                                Try
                                    gIPGateway = hs_line.Substring(hs_line.IndexOf(" ")).TrimStart
                                    found_gateway = True
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                    Next
                End If

                ' Missing lines fall back to the host address, a constant gateway and
                ' 255.255.255.0.
                If Not found_ipaddress Then gIPAddress = gHostIP
                If Not found_netmask Then gIPSubnetMask = "255.255.255.0"
                If Not found_gateway Then gIPGateway = "192.168.1.1"

                ' DNS is read from resolv.conf; the loop does not stop, so the last nameserver
                ' line wins, and with no nameserver line gIPDNS keeps its value.
                hs_data = System.IO.File.ReadAllLines(SysRoot & "/etc/resolv.conf")
                If hs_data.Length > 0 Then
                    Dim start_point As Integer = hs_data.Length - 1
                    For i As Integer = 0 To start_point
                        hs_line = hs_data(i).TrimStart.ToLower
                        If hs_line.StartsWith("nameserver") Then
                            gIPDNS = hs_line.Substring(hs_line.IndexOf(" ")).TrimStart
                        End If
                    Next
                End If

            Catch ex As Exception
                ' Values read before an error stay set; only the message and stack trace are
                ' logged.
                WriteMon("Error", "In GetEthernetSettingsFromFile: " & ex.Message & "->" & ex.StackTrace)
            End Try

        End If

    End Sub

End Class
End Namespace
