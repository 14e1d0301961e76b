' Helper functions for the web interface. They read culture date patterns by property name through
' reflection and format the current time. They report registration, version, update and
' release-note values held in module-level fields, map page keys to relative page URLs, and look
' up posted form values. They also expose shared postback data and a query dictionary, and read a
' license text embedded in the assembly. Most functions catch every exception and return a
' fallback such as "MM/dd/yyyy", "" or "None". postback_val only finds values after
' _postback_name_values has been filled.
Imports System.Runtime.Serialization
Imports System.IO
Imports System.Xml.Serialization
Imports System.Reflection
Imports Scheduler
Imports System.Net.WebRequestMethods
Imports HomeSeerAPI
Imports System.Web

Namespace SyvoNia
Partial Module Global_UtilsHS4

#Region "Web Interface Utilities"

    Partial Public Class functions

        ''' <summary>
        ''' Scans the DateTimeFormatInfo properties whose names end in "Pattern" and compares each
        ''' lowercased name with format_name, so the caller must pass a lowercase name such as
        ''' "shortdatepattern". If nothing matches, or reflection fails, the result is the fixed
        ''' pattern "MM/dd/yyyy".
        ''' </summary>
        Public Shared Function system_date_format(ByVal format_name As String) As String
            Try
                Dim elem As Object
                Dim ci As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentCulture
                Dim info As System.Globalization.DateTimeFormatInfo = ci.DateTimeFormat
                For Each elem In info.GetType().GetProperties().Where(Function(P) P.Name.EndsWith("Pattern"))
                    ' elem is declared as Object, so GetValue and name are resolved late, at run
                    ' time, against the PropertyInfo.
                    Dim v As String = TryCast(elem.GetValue(info), String)
                    If elem.name.ToLower = format_name Then
                        Return v
                    End If
                Next
            Catch ex As Exception
            End Try
            Return "MM/dd/yyyy"
        End Function

        Public Shared Function system_date_format_date_picker(ByVal format_name As String) As String
            Try
                Dim elem As Object
                Dim ci As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentCulture
                Dim info As System.Globalization.DateTimeFormatInfo = ci.DateTimeFormat
                For Each elem In info.GetType().GetProperties().Where(Function(P) P.Name.EndsWith("Pattern"))
                    Dim v As String = TryCast(elem.GetValue(info), String)
                    If elem.name.ToLower = format_name Then
                        ' Every capital M is lowered, so "M/d/yyyy" becomes "m/d/yyyy" and "MMMM"
                        ' becomes "mmmm".
                        v = v.Replace("M", "m") ' date function uses mm as minutes, datepicker as month
                        Return v
                    End If
                Next
            Catch ex As Exception
            End Try
            Return "MM/dd/yyyy"
        End Function

        Public Shared Function format_date_to_string(ByVal modifier As String) As String
            Try
                ' modifier is a .NET date format string; a format that ToString rejects falls
                ' through to an empty string.
                Return DateTime.Now.ToString(modifier)
            Catch ex As Exception

            End Try
            Return ""
        End Function

        Public Shared Function registration_server() As String
            Return regserver
        End Function

        Public Shared Function platform() As String
            ' Fixed value; the host operating system is not inspected.
            Return "linux"
        End Function

        Public Shared Function compare_file_version(ByVal v1 As String, ByVal v2 As String) As Integer
            Return CompareFileVersion(v1, v2)
        End Function

        Public Shared Function hs_version() As String
            Try
                Return GetAssemblyFileVersion()
            Catch ex As Exception

            End Try
        End Function

        Public Shared Function beta_version_available() As String
            Try
                Dim ret As String = UpdateAvailableBeta
                ' An empty update value is turned into "None" so the page has text to show.
                If ret = "" Then
                    ret = "None"
                End If
                Return ret
            Catch ex As Exception

            End Try
            Return "None"
        End Function

        Public Shared Function release_version_available() As String
            ' y starts empty, so if reading UpdateAvailable throws, the result is "" rather than
            ' the "None" that beta_version_available returns in that case.
            Dim y As String = ""
            Try
                If UpdateAvailable = "" Then
                    y = "None"
                Else
                    y = UpdateAvailable
                End If
            Catch ex As Exception

            End Try
            Return y
        End Function

        Public Shared Function release_notes_url() As String
            Try
                Return ReleaseNotesURL
            Catch ex As Exception

            End Try
            Return ""
        End Function

        Public Shared Function release_notes_url_beta() As String
            Try
                Return ReleaseNotesURLBeta
            Catch ex As Exception

            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Instance method, unlike its Shared neighbours. The key is lowercased, so matching
        ''' ignores case. An unknown key gives "", and a Nothing page throws inside the Try, which
        ''' also gives "".
        ''' </summary>
        Public Function gethsurl(ByVal page As String) As String
            Try
                Select Case page.ToLower
                    Case "devices"
                        Return "devices.html"
                    Case "events"
                        Return "events.html"
                    Case "setup"
                        Return "setup.html"
                    Case "setup_general"
                        Return "setup.html?tab=general"
                    Case "setup_users"
                        Return "setup.html?tab=users"
                    Case "setup_categories"
                        Return "setup.html?tab=categories"
                    Case "setup_network"
                        Return "setup.html?tab=network"
                    Case "setup_email"
                        Return "setup.html?tab=email"
                    Case "setup_cameras"
                        Return "setup.html?tab=cameras"
                    Case "setup_voice"
                        Return "setup.html?tab=voice"
                    Case "setup_custom"
                        Return "setup.html?tab=custom"
                    Case "setup_labs"
                        Return "setup.html?tab=labs"
                    Case "cameras_live"
                        Return "cameras.html"
                    Case "cameras_recordings"
                        Return "recordings.html"
                    Case "tools_help"
                        Return "help.html"
                    Case "tools_timerscounters"
                        Return "timerscounters.html"
                    Case "tools_runscript"
                        Return "runscript.html"
                    Case "tools_energy"
                        Return "energy.html"
                    Case "tools_log"
                        Return "log.html"
                    Case "tools_about"
                        Return "about.html"
                    Case "plugins_add"
                        Return "shop.html"
                    Case "plugins_installed"
                        Return "plugins.html"
                    Case "shutdown"
                        ' The shutdown, restart and tools keys all point to the linuxtools page; a
                        ' query flag picks which view it shows.
                        Return "linuxtools?show_shutdown_system=yes"
                    Case "restart"
                        Return "linuxtools?show_restart_system=yes"
                    Case "linuxtools"
                        Return "linuxtools?show_tools=yes"
                    Case "linuxchangepw"
                        Return "newpass.html"
                End Select
            Catch ex As Exception

            End Try
            Return ""
        End Function
        Public Shared Function postback_val(ByVal varname As String) As String
            Try
                ' Linear scan where the first matching name wins, so duplicate names after it are
                ' ignored. Matching is case-sensitive, and the value is trimmed. If the array is
                ' Nothing, the exception is caught and "" is returned.
                For i As Integer = 0 To _postback_name_values.Length - 1
                    If _postback_name_values(i).Name = varname Then
                        Return _postback_name_values(i).Value.Trim
                    End If
                Next
            Catch ex As Exception

            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Backed by a shared field, so every caller reads and writes the same value.
        ''' </summary>
        Public Shared Property postback_data As String
            Get
                Return _postback_data
            End Get
            Set(value As String)
                _postback_data = value
            End Set
        End Property

        ''' <summary>
        ''' Shared like postback_data, so one dictionary instance is seen by all callers until it is
        ''' replaced.
        ''' </summary>
        Public Shared Property queries As Dictionary(Of String, String)
            Get
                Return _queries
            End Get
            Set(value As Dictionary(Of String, String))
                _queries = value
            End Set
        End Property

        Public Shared Function license_agreement() As String
            Try
                Dim selfAsm As Assembly = Assembly.GetExecutingAssembly()
                ' The resource name is the assembly's simple name followed by ".license.txt". A
                ' missing resource yields no stream, the StreamReader constructor then throws, and
                ' the exception is caught.
                Dim asmstm As Stream = selfAsm.GetManifestResourceStream(selfAsm.GetName.Name & ".license.txt")
                Dim readr As New StreamReader(asmstm)
                Dim s As String = readr.ReadToEnd()
                ' Closing the reader also closes the resource stream it wraps.
                readr.Close()
                Return s
            Catch ex As Exception

            End Try
        End Function


    End Class

#End Region

End Module
End Namespace
