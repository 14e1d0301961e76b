' Implements the mail, media, speech, web-fetch, device-state and page-header members of the
' IHSApplication and IHsController interfaces for the partial hsapplication class, mostly by
' forwarding to shared global objects such as gSpeech, gPOPMail, gSendEmail, gclsComPorts and the
' device list. The class keeps almost no state of its own: it reads and writes module-level
' globals (cached media file name, last event names, per-thread NoLog entries, voice-recognition
' fields on gLegacyVR), so a value set through one member is what another member later reads. In
' MEDIAFilename and MEDIAPlay an empty host or "*" means the local player with its cached file
' name, and any other host is asked directly. Web fetches start a helper and then block the
' calling thread, pumping messages every 10 ms until the helper reports it has finished. Device
' creation always goes through NewDeviceEx, which NewDevice and NewDeviceRef wrap.
Option Strict Off
Option Explicit On

Imports HomeSeerAPI
Imports System.Runtime.InteropServices
Imports System.Web
Imports System.Web.HttpUtility
Imports System.Threading
Imports System.Collections.Generic
Imports HSCF.Communication.ScsServices.Service
Imports System.Reflection
Imports System.Security.Cryptography.X509Certificates
Imports Scheduler.Classes
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Imports SyvoNia
Imports SyvoNia.AlvoTra

Namespace Scheduler
    Partial Public Class hsapplication
        Inherits ScsService
        Implements IHsController
        Implements IHSApplication


        ''' <summary>
        ''' Returns the global set elsewhere when a remote user logs in; nothing is computed here.
        ''' </summary>
        Public Function GetLastRemoteIP() As String Implements HomeSeerAPI.IHSApplication.GetLastRemoteIP
            GetLastRemoteIP = gLastLoggedInRemoteIP
        End Function

        ''' <summary>
        ''' Reads the global name of the most recently triggered event. Any error while reading is
        ''' skipped, leaving the default Nothing as the result.
        ''' </summary>
        Public Function GetLastEvent() As String Implements HomeSeerAPI.IHSApplication.GetLastEvent

            On Error Resume Next
            GetLastEvent = gLastEventTriggered

        End Function

        ''' <summary>
        ''' Speech status members pass the host straight to gSpeech; an empty host is handed on
        ''' unchanged.
        ''' </summary>
        Public Function GetListenStatus(Optional ByVal host As String = "") As Boolean Implements HomeSeerAPI.IHSApplication.GetListenStatus
            Return gSpeech.GetListenStatus(host)
        End Function

        Public Function GetMuteStatus(Optional ByVal host As String = "") As Boolean Implements HomeSeerAPI.IHSApplication.GetMuteStatus
            Return gSpeech.GetMuteStatus(host)
        End Function

        Public Function GetOSVersion() As String Implements HomeSeerAPI.IHSApplication.GetOSVersion

            Return Environment.OSVersion.Version.ToString()

        End Function

        ''' <summary>
        ''' Reports windows regardless of the platform actually running, so callers branching on OS
        ''' type always take the Windows path.
        ''' </summary>
        Public Function GetOSType() As HomeSeerAPI.eOSType Implements HomeSeerAPI.IHSApplication.GetOSType
            Return eOSType.windows
        End Function

        ''' <summary>
        ''' Gets the web page footer includes tags for docking in page builder and finishing off the document
        ''' </summary>
        ''' <param name="NoEndTags">Indicates if the end body/html tags should be included</param>
        ''' <returns>A string containing the entire page footer</returns>
        Public Function GetPageFooter(Optional ByVal NoEndTags As Boolean = False) As String _
            Implements HomeSeerAPI.IHSApplication.GetPageFooter
            ' Passes an empty second argument to PageFooter. NoEndTags=False lets the footer close
            ' the body and html tags that GetPageHeaderRaw opens and leaves open.
            Return PageFooter(NoEndTags, "")
        End Function

        ''' <summary>
        ''' Gets the page header for inclusion in the page
        ''' </summary>
        ''' <param name="pageName">Current name of the web page (ignored...just pass "")</param>
        ''' <param name="title">title you want on the page</param>
        ''' <param name="extra_meta">extra html tags for the header</param>
        ''' <param name="HSOnload">extra onload commands for the page body</param>
        ''' <param name="ExcludeNavLinks">set to true if you do not want navigation links displayed</param>
        ''' <param name="NoHeader">set to true to block the display of the current page header from the page</param>
        ''' <returns>The page header as a string</returns>
        Public Function GetPageHeader(ByVal pageName As String, ByVal title As String, ByVal extra_meta As String, ByVal HSOnload As String, _
                                    ByVal ExcludeNavLinks As Boolean, ByVal NoHeader As Boolean, _
                                    Optional ByVal HeadContentOnly As Boolean = False, _
                                    Optional ByVal BodyContentOnly As Boolean = False, _
                                    Optional ByVal BodyOnLoadOnly As Boolean = False) As String _
            Implements HomeSeerAPI.IHSApplication.GetPageHeader

            Dim stemp As String

            ' other plugin don't know how to add the navigation links so we will do it here automatically

            stemp = Web_Server.confPage.AddTitleBar(title, gCurrentUserObj.username.Trim.ToLower, True, extra_meta, NoHeader, HeadContentOnly, BodyContentOnly, BodyOnLoadOnly)
            ' Head-only output gets the jQuery includes and common script appended here because
            ' the caller will not request a separate head section.
            If HeadContentOnly Then
                stemp &= Web_Server.confPage.AddJqIncludes()
                stemp &= clsJQuery.AddCommonJavaScript()
            End If

            ' The menu bar belongs in the body, so it is skipped both when navigation is excluded
            ' and when only head content was asked for.
            If ExcludeNavLinks = False And HeadContentOnly = False Then
                stemp &= Web_Server.confPage.AddMenuBar()
            End If

            Return stemp

        End Function

        ''' <summary>
        ''' Gets the page header as a string without adjustments for plugin docking
        ''' </summary>
        ''' <param name="pageName">The page name, not used anymore. HomeSeer determines the page name by the call stack</param>
        ''' <param name="title">The title for the page</param>
        ''' <param name="extra_meta">Extra meta tags (example "<meta http-equiv="refresh" content="2">")</param>
        ''' <param name="HSOnload">The on load function for the web page. Can be used to set a page to draw a certain way as it is loading. Example: onload="myfunction()"</param>
        ''' <param name="ExcludeNavLinks">When true, navigation links are NOT added. If false or omitted, the menu bar is added.</param>
        ''' <param name="NoHeader">When true and html page divs are NOT added If false or omitted, the standard HomeSeer page divs are added.</param>
        ''' <param name="HeadContentOnly">When true, *ONLY* the header content is returned in the result (including style sheet tags, common JS, etc.), if false, the tags needed for plugin docking and other web page content is not provided</param>
        ''' <returns>A string containing the page header</returns>
        Public Function GetPageHeaderRaw(ByVal pageName As String, ByVal title As String, ByVal extra_meta As String, ByVal HSOnload As String, _
                                ByVal ExcludeNavLinks As Boolean, ByVal NoHeader As Boolean, _
                                Optional ByVal HeadContentOnly As Boolean = False, _
                                Optional ByVal BodyContentOnly As Boolean = False, _
                                Optional ByVal BodyOnLoadOnly As Boolean = False) As String Implements HomeSeerAPI.IHSApplication.GetPageHeaderRaw

            Dim stemp As String
            Dim sRaw As String

            ' Same title-bar call as GetPageHeader; its output becomes the first body content of
            ' the raw page.
            stemp = Web_Server.confPage.AddTitleBar(title, gCurrentUserObj.username.Trim.ToLower, True, extra_meta, NoHeader, HeadContentOnly, BodyContentOnly, BodyOnLoadOnly)

            ' Unlike GetPageHeader, the head section is built unconditionally: stored headers,
            ' jQuery includes and common script are emitted whatever HeadContentOnly says, then
            ' the head is closed.
            sRaw = "<html><head>" & Web_Server.confPage.Headers.ToString
            sRaw &= Web_Server.confPage.AddJqIncludes()
            sRaw &= clsJQuery.AddCommonJavaScript()
            sRaw &= "</head>"

            ' The body is opened but never closed here; the page footer supplies the closing tags.
            sRaw &= "<body>" & stemp

            If ExcludeNavLinks = False And HeadContentOnly = False Then
                sRaw &= Web_Server.confPage.AddMenuBar()
            End If

            Return sRaw

        End Function


        Public Function GetPauseStatus(Optional ByVal host As String = "") As Integer Implements HomeSeerAPI.IHSApplication.GetPauseStatus
            Return gSpeech.GetPauseStatus(host)
        End Function

        Public Function GetPlugLinks() As String Implements HomeSeerAPI.IHSApplication.GetPlugLinks
            GetPlugLinks = PlugLinks()
        End Function

        Public Function GetScriptPath() As String Implements HomeSeerAPI.IHSApplication.GetScriptPath
            GetScriptPath = gLastScriptPath
        End Function

        ''' <summary>
        ''' Produces a suffix for log messages: "" when the calling thread has no name, otherwise "
        ''' Source: " plus the thread name. The leading space lets callers such as GetUsers append
        ''' it directly to a sentence.
        ''' </summary>
        Private Function GetSource() As String Implements HomeSeerAPI.IHSApplication.GetSource
            Dim sSource As String
            sSource = ""
            sSource = Thread.CurrentThread.Name
            If sSource = "" Then
            Else
                sSource = " Source: " & sSource
            End If
            Return sSource
        End Function

        ''' <summary>
        ''' Synchronous wrapper around the GetURLHelper: the request parameters are copied onto the
        ''' helper, the fetch is started, and the calling thread then waits for the helper's result.
        ''' </summary>
        Public Function GetURL(ByVal host_str As String, ByVal page As String, ByVal strip_tags As Boolean, ByVal port As Integer, _
                                Optional ByVal UTF8 As Boolean = False) As String Implements HomeSeerAPI.IHSApplication.GetURL
            Dim h As New GetURLHelper
            Dim rval As String = ""

            h.host_str = host_str
            h.page = page
            h.strip_tags = strip_tags
            h.port = port
            h.UTF8 = UTF8

            h.GetURL()

            ' Polls every 10 ms while calling Application.DoEvents so window messages keep being
            ' processed; the wait ends only when the helper sets done to True.
            Do
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            Loop While h.done = False

            rval = h.rval
            h = Nothing
            GetURL = rval
        End Function

        ''' <summary>
        ''' Blocking fetch through clsWebRetrieval. An empty or Nothing host returns the error text
        ''' instead of an object, so callers must check the result type; a Nothing page is
        ''' normalized to "" before it is passed on.
        ''' </summary>
        Public Function GetURLEx(ByVal Host As String, ByVal WebPage As String, ByVal ElapsedTime As String, _
                           Optional ByVal Port As Integer = 80, Optional ByVal Strip_Tags As Boolean = False, _
                           Optional ByVal ByteArray As Boolean = False, Optional ByVal FileName As String = "") As Object _
                    Implements HomeSeerAPI.IHSApplication.GetURLEx
            ElapsedTime = ""
            If String.IsNullOrEmpty(Host) = True Then Return "Error, Host parameter is empty."
            If String.IsNullOrEmpty(WebPage) = True Then WebPage = ""

            Dim clsWR As New clsWebRetrieval
            clsWR.ByteArray = ByteArray
            clsWR.FileName = FileName
            clsWR.Host = Host
            clsWR.Port = Port
            clsWR.Strip_Tags = Strip_Tags
            clsWR.WebPage = WebPage

            clsWR.GetURL()
            ' Same blocking pattern as GetURL: pump messages and sleep 10 ms until Finished
            ' becomes True, then read the elapsed time and return value from the retrieval object.
            Do
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            Loop While clsWR.Finished = False
            ElapsedTime = clsWR.ElapsedTime
            Return clsWR.ReturnValue
        End Function

        Public Function GetURLIE(ByVal host As String, ByVal strip_tags As Boolean) As String Implements HomeSeerAPI.IHSApplication.GetURLIE

        End Function

        Public Function GetURLImage(ByVal host_str As String, ByVal page As String, ByVal strip_tags As Boolean, ByVal port As Integer, _
                                        Optional ByVal filename As String = "") As Object Implements HomeSeerAPI.IHSApplication.GetURLImage

            ' Both image members share GetURLImageReal; this one passes True as the fourth
            ' argument, GetURLImageEx passes False.
            GetURLImage = GetURLImageReal(host_str, page, port, True, filename)
        End Function

        ''' <summary>
        ''' Gets a URL Image from a website
        ''' </summary>
        ''' <param name="Host">Host to connect to</param>
        ''' <param name="WebPage">Webpage to get</param>
        ''' <param name="FileName">FileName to save to</param>
        ''' <param name="Port">Optional - Defaults to port 80</param>
        ''' <returns>Returns error message. To return data consider using Byte GetURLEx()</returns>
        Public Function GetURLImageEx(ByVal host_str As String, ByVal page As String, ByVal filename As String, _
                    Optional ByVal port As Integer = 80) As String Implements HomeSeerAPI.IHSApplication.GetURLImageEx
            ' A file name is mandatory here; without one the call returns an error string before
            ' any connection is attempted.
            If String.IsNullOrEmpty(filename) Then Return "Error, you must provide a filename."
            Return GetURLImageReal(host_str, page, port, False, filename)
        End Function


        ''' <summary>
        ''' Builds a comma-separated list of name|rights pairs, e.g. two users give "alice|5,bob|1"
        ''' style output with no trailing comma. Returns "" when script access to the user list is
        ''' disabled.
        ''' </summary>
        Public Function GetUsers() As String Implements HomeSeerAPI.IHSApplication.GetUsers, IHsController.GetUsers
            Dim u As Users
            Dim de As DictionaryEntry

            GetUsers = ""

            If gUserListScriptAccess = False Then
                ' The warning names the calling thread through GetSource so the log shows which
                ' script or plugin asked.
                WriteMon("Warning", "Script or plugin is attempting to get user access list, access is disabled, call failed." & GetSource())
                GetUsers = ""
                Exit Function
            End If

            For Each de In UserList
                u = DirectCast(de.Value, Users)
                ' A comma is added only when something is already in the result, which keeps the
                ' first entry unprefixed.
                If Not GetUsers = "" Then GetUsers &= ","
                GetUsers &= u.username & "|" & u.Rights.ToString
            Next
        End Function

        Public Function GetVoiceName(Optional ByVal host As String = "") As String Implements HomeSeerAPI.IHSApplication.GetVoiceName
            Return gSpeech.GetVoiceName(host)
        End Function

        Public Function GetVolume(Optional ByVal host As String = "") As Integer Implements HomeSeerAPI.IHSApplication.GetVolume
            Return gSpeech.GetVolume(host)
        End Function

        ''' <summary>
        ''' Runs the named script's install entry point by building a call string. For scr_name
        ''' "setup.vb" and param abc the text passed to TriggerRunScript is
        ''' setup.vb("hs_install","abc").
        ''' </summary>
        Public Function InstallScript(ByVal scr_name As String, ByVal param As Object) As String Implements HomeSeerAPI.IHSApplication.InstallScript
            Dim r As String = ""

            Try
                ' Nothing and blank names are rejected separately because Trim cannot be called on
                ' Nothing; Exit Try skips the run and returns the error text.
                If scr_name Is Nothing Then
                    r = "Error, invalid script name provided."
                    Exit Try
                End If

                If String.IsNullOrEmpty(scr_name.Trim) Then
                    r = "Error, invalid script name provided."
                    Exit Try
                End If

                Dim ret As Object = TriggerRunScript(scr_name & "(" & Chr(34) & "hs_install" & Chr(34) & "," & Chr(34) & param & Chr(34) & ")", False, 0, "", True)

                ' If the script returns Nothing, ToString throws; the Catch logs it and the method
                ' returns "" rather than failing the caller.
                r = ret.ToString()

            Catch ex As Exception
                WriteMon("Error", "In InstallScript: " & ex.Message)
            End Try

            Return r

        End Function

        Public Function InterfaceVersion() As Integer Implements HomeSeerAPI.IHSApplication.InterfaceVersion
            Return 4
        End Function

        ''' <summary>
        ''' Licensed covers both licensed and keyed registration states, while IsRegistered below
        ''' accepts only the keyed state, so a licensed-but-unkeyed system is licensed but not
        ''' registered.
        ''' </summary>
        Public Function IsLicensed() As Boolean Implements HomeSeerAPI.IHSApplication.IsLicensed, IHsController.IsLicensed
            Select Case clsRegister.GetRegistrationStatus("hs4")
                Case Enums.REGISTRATION_MODES.REG_LICENSED, Enums.REGISTRATION_MODES.REG_KEYED
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Treats anything that cannot be found as off: references below 1, missing devices and
        ''' lookup exceptions all return True, and an existing device is off only when its value is
        ''' exactly 0.
        ''' </summary>
        Public Function IsOff(ByVal dvRef As Integer) As Boolean Implements HomeSeerAPI.IHSApplication.IsOff
            Dim dv As classes.DeviceClass

            If dvRef < 1 Then Return True

            dv = Nothing
            Try
                ' Device list keys are "K" followed by the reference number, e.g. reference 42 is
                ' looked up as "K42".
                dv = DeviceListSync("K" & dvRef.ToString)
            Catch ex As Exception
                dv = Nothing
            End Try

            If dv Is Nothing Then Return True
            If dv.HSdevValue = 0 Then Return True

            Return False
        End Function

        Public Function IsOffByName(ByVal dev_name As String) As Boolean Implements HomeSeerAPI.IHSApplication.IsOffByName
            ' Defined as the negation of IsOnByName, so unlike IsOff an unknown or empty name
            ' reports True and a value of 150 also counts as off.
            Return Not IsOnByName(dev_name)
        End Function

        ''' <summary>
        ''' A device is on when its value is 1 to 100 or exactly 255. A value of 150 is neither on
        ''' here nor off in IsOff, so the two checks are not opposites for every value.
        ''' </summary>
        Public Function IsON(ByVal dvRef As Integer) As Boolean Implements HomeSeerAPI.IHSApplication.IsON
            Dim dv As Scheduler.Classes.DeviceClass

            If dvRef < 1 Then Return False

            dv = Nothing
            Try
                dv = DeviceListSync("K" & dvRef.ToString)
            Catch ex As Exception
                dv = Nothing
            End Try

            If dv Is Nothing Then Return False
            If dv.HSdevValue > 0 And (dv.HSdevValue < 101 Or dv.HSdevValue = 255) Then Return True

            Return False
        End Function

        ''' <summary>
        ''' Name-based variant of the same on-range test as IsON; a Nothing or empty name, an
        ''' unknown device, or any lookup exception all give False.
        ''' </summary>
        Public Function IsOnByName(ByVal dev_name As String) As Boolean Implements HomeSeerAPI.IHSApplication.IsOnByName
            Dim dv As Scheduler.Classes.DeviceClass

            If (StringIsNullOrEmpty(dev_name)) Then
                Return False
            End If
            dv = Nothing
            Try
                dv = GetDeviceRefUsingName(dev_name)
                If dv Is Nothing Then Return False
                If dv.HSdevValue > 0 And (dv.HSdevValue < 101 Or dv.HSdevValue = 255) Then Return True
                Return False
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Function IsRegistered() As Boolean Implements HomeSeerAPI.IHSApplication.IsRegistered, IHsController.IsRegistered
            Select Case clsRegister.GetRegistrationStatus("hs4")
                Case Enums.REGISTRATION_MODES.REG_KEYED
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Nothing or a blank name leaves the function with its default False; only real names
        ''' reach CheckScriptRunning.
        ''' </summary>
        Public Function IsScriptRunning(ByVal scr As String) As Boolean Implements HomeSeerAPI.IHSApplication.IsScriptRunning

            If scr Is Nothing Then
                Exit Function
            End If

            If String.IsNullOrEmpty(scr.Trim) Then
                Exit Function
            End If

            Return CheckScriptRunning(scr)
        End Function

        Public Function IsSpeakerBusy(Optional ByVal host As String = "") As Boolean Implements HomeSeerAPI.IHSApplication.IsSpeakerBusy
            Return gSpeech.IsBusy(host)
        End Function

        Public Sub Keys(ByVal k As String, ByVal title As String, ByVal waitf As Boolean) Implements HomeSeerAPI.IHSApplication.Keys
        End Sub

        Public Property LastCommandSelected() As String Implements HomeSeerAPI.IHSApplication.LastCommandSelected
            Get
                On Error Resume Next
                LastCommandSelected = gLegacyVR.gLastCommandSelected
            End Get
            Set(Value As String)

            End Set
        End Property

        ''' <summary>
        ''' LastVoiceCommand and LastVoiceCommandPhone share the same gLegacyVR field, so writing
        ''' either one changes what both return.
        ''' </summary>
        Public Property LastVoiceCommand() As String Implements HomeSeerAPI.IHSApplication.LastVoiceCommand
            Get
                LastVoiceCommand = gLegacyVR.gLastVoiceCommand
            End Get
            Set(ByVal Value As String)
                gLegacyVR.gLastVoiceCommand = Value
            End Set
        End Property

        Public Property LastVoiceCommandPhone() As String Implements HomeSeerAPI.IHSApplication.LastVoiceCommandPhone
            Get
                LastVoiceCommandPhone = gLegacyVR.gLastVoiceCommand
            End Get
            Set(ByVal Value As String)
                gLegacyVR.gLastVoiceCommand = Value
            End Set
        End Property

        Public Property LastVoiceCommandHost() As String Implements HomeSeerAPI.IHSApplication.LastVoiceCommandHost
            Get
                LastVoiceCommandHost = gLegacyVR.gLastVoiceCommandHost
            End Get
            Set(ByVal value As String)
                gLegacyVR.gLastVoiceCommandHost = value
            End Set
        End Property

        Public Property LastVoiceCommandInstance() As String Implements HomeSeerAPI.IHSApplication.LastVoiceCommandInstance
            Get
                LastVoiceCommandInstance = gLegacyVR.gLastVoiceCommandInstance
            End Get
            Set(value As String)
                gLegacyVR.gLastVoiceCommandInstance = value
            End Set
        End Property

        Public Property LastVoiceCommandRaw As String Implements HomeSeerAPI.IHSApplication.LastVoiceCommandRaw
            Get
                LastVoiceCommandRaw = gLegacyVR.gLastVoiceCommandOriginal
            End Get
            Set(value As String)
                gLegacyVR.gLastVoiceCommandOriginal = value
            End Set
        End Property

        ''' <summary>
        ''' Looks up the last recognition result for one host and instance. The key is both parts
        ''' trimmed and upper-cased joined by a colon, e.g. " kitchen " and "1" become "KITCHEN:1";
        ''' a missing entry or lookup exception returns Nothing.
        ''' </summary>
        Public Function GetLastVRInfo(host As String, instance As String) As clsLastVR Implements IHSApplication.GetLastVRInfo
            If host Is Nothing Then
                Return Nothing
            End If
            If instance Is Nothing Then
                Return Nothing
            End If
            Dim hostandinstance As String = host.Trim.ToUpper & ":" & instance.Trim.ToUpper
            Dim oVR As clsLastVR = Nothing
            Try
                oVR = clsSpeech.colLastVR(hostandinstance)
            Catch ex As Exception
                Return Nothing
            End Try
            Return oVR
        End Function
        ''' <summary>
        ''' Returns Nothing, not an empty array, when the collection is absent or has no entries, so
        ''' callers must test for Nothing.
        ''' </summary>
        Public Function GetLastVRCollection() As clsLastVR() Implements IHSApplication.GetLastVRCollection
            If clsSpeech.colLastVR Is Nothing Then Return Nothing
            If clsSpeech.colLastVR.Count < 1 Then Return Nothing

            Dim newList As New List(Of clsLastVR)
            Dim oVR As clsLastVR = Nothing
            ' Walks the collection by position and skips Nothing entries, so the returned array
            ' can be shorter than Count.
            For i As Integer = 0 To clsSpeech.colLastVR.Count - 1
                oVR = clsSpeech.colLastVR.GetByIndex(i)
                If oVR Is Nothing Then Continue For
                newList.Add(oVR)
            Next
            Return newList.ToArray()

        End Function

        Public Function Launch(ByVal Name As String, ByVal params As String, ByVal direc As String, ByVal LaunchPri As Integer) As Integer Implements HomeSeerAPI.IHSApplication.Launch

        End Function

        ''' <summary>
        ''' Any failure reading the culture falls through the empty Catch and returns the Integer
        ''' default 0.
        ''' </summary>
        Public Function LCID() As Integer Implements HomeSeerAPI.IHSApplication.LCID
            Try
                Return Thread.CurrentThread.CurrentCulture.LCID
            Catch ex As Exception

            End Try
        End Function

        ''' <summary>
        ''' True arms recognition for a single capture rather than continuous listening; False turns
        ''' capture off. Errors from gSpeech are ignored.
        ''' </summary>
        Public Sub ListenForCommands(ByVal action As Boolean, ByVal host As String) Implements HomeSeerAPI.IHSApplication.ListenForCommands

            On Error Resume Next
            If action = True Then
                gSpeech.SetListenMode(clsSpeech.Listen_CaptureOnce, host)
            Else
                gSpeech.SetListenMode(clsSpeech.Listen_CaptureOff, host)
            End If

        End Sub

        ''' <summary>
        ''' Maps the internal listen constants onto the enum values. A mode matching none of the
        ''' three cases falls out of the Select and returns the Integer default 0.
        ''' </summary>
        Public Function ListenMode(ByVal host As String) As Integer Implements HomeSeerAPI.IHSApplication.ListenMode

            Select Case gSpeech.GetListenMode(host)
                Case clsSpeech.Listen_CaptureOff
                    Return Enums.VRListenMode.VR_OFF
                Case clsSpeech.Listen_CaptureAlways
                    Return Enums.VRListenMode.VR_CONTINUOUS
                Case clsSpeech.Listen_CaptureOnce
                    Return Enums.VRListenMode.VR_ONCED
            End Select

        End Function

        ''' <summary>
        ''' Mail accessors are thin pass-throughs to gPOPMail, using the same message index the POP
        ''' client uses.
        ''' </summary>
        Public Function MailDate(ByVal index As Integer) As String Implements HomeSeerAPI.IHSApplication.MailDate

            Return gPOPMail.GetMessageDate(index)

        End Function

        Public Sub MailDelete(ByVal index As Short) Implements HomeSeerAPI.IHSApplication.MailDelete

            ' The Short index is widened to Integer because the mail client's delete takes an
            ' Integer.
            gPOPMail.MessageDelete(CInt(index))

        End Sub

        Public Function MailFrom(ByVal index As Integer) As String Implements HomeSeerAPI.IHSApplication.MailFrom

            Return gPOPMail.GetMessageFrom(index)

        End Function

        Public Function MailFromDisplay(ByVal index As Integer) As String Implements HomeSeerAPI.IHSApplication.MailFromDisplay

            Return gPOPMail.GetMessageFromDisplay(index)

        End Function

        Public Function MailMsgCount() As Integer Implements HomeSeerAPI.IHSApplication.MailMsgCount

            Return gPOPMail.GetMessageCount()

        End Function


        Public Function MailSubject(ByVal index As Integer) As String Implements HomeSeerAPI.IHSApplication.MailSubject

            Return gPOPMail.GetmessageSubject(index)

        End Function

        Public Function MailText(ByVal index As Integer) As String Implements HomeSeerAPI.IHSApplication.MailText

            Return gPOPMail.GetMessageText(index)

        End Function

        Public Function MailTo(ByVal index As Integer) As String Implements HomeSeerAPI.IHSApplication.MailTo

            Return gPOPMail.GetMessageTo(index)

        End Function

        Public Function MailToDisplay(ByVal index As Integer) As String Implements HomeSeerAPI.IHSApplication.MailToDisplay

            Return gPOPMail.GetMessageToDisplay(index)

        End Function

        ''' <summary>
        ''' Returns the global mail trigger value maintained elsewhere.
        ''' </summary>
        Public Function MailTrigger() As Integer Implements HomeSeerAPI.IHSApplication.MailTrigger

            Return gMailTrigger

        End Function

        Public Sub SendEmail(ByVal mto As String, ByVal mfrom As String, ByVal mCC As String, ByVal mBCC As String, ByVal msubject As String, ByVal message As String, ByVal attach As String) Implements HomeSeerAPI.IHSApplication.SendEmail
            ' The argument order differs from this method's signature: ap takes subject and
            ' message before the CC and BCC lists.
            gSendEmail.ap(mto, mfrom, msubject, message, mCC, mBCC, attach)
        End Sub
        Public Property MEDIAFilename(Optional ByVal Host As String = "") As String Implements IHsController.MEDIAFilename
            Get
                ' A Nothing host is treated as local. Only a named host other than "*" is asked
                ' for its current track; otherwise the locally cached file name is returned.
                If Host Is Nothing Then Host = ""
                If Host <> "" And Host <> "*" Then
                    Return gSpeech.REMSpeech.MEDIAFunction(media_operation_values.GetTrack, , Host)
                Else
                    Return gMEDIAFilename
                End If

            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then Exit Property
                ' The load command is sent for every host, including local, but only a local or
                ' "*" host updates the cached name read by the getter and by MEDIAPlay.
                Call gSpeech.REMSpeech.MEDIAFunction(media_operation_values.Load, Value, Host)
                If Host <> "" And Host <> "*" Then Exit Property
                gMEDIAFilename = Value
            End Set
        End Property

        Public Function MEDIAIsPlaying(Optional ByVal Host As String = "") As Boolean Implements IHsController.MEDIAIsPlaying
            Try
                Dim s As String
                ' The remote state comes back as text; only "true" in any case and with any
                ' padding counts as playing. On exception the error is logged and the default
                ' False is returned.
                s = gSpeech.REMSpeech.MEDIAFunction(media_operation_values.GetState, , Host)
                If s.Trim.ToLower = "true" Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                WriteMon("Error", "Exception in MediaIsPlaying: " & ex.Message)
            End Try
        End Function

        Public Sub MEDIAMute(ByVal Mode As Boolean, Optional ByVal Host As String = "") Implements IHsController.MEDIAMute
            If Mode = True Then
                gSpeech.REMSpeech.MEDIAFunction(media_operation_values.Mute, , Host)
            Else
                gSpeech.REMSpeech.MEDIAFunction(media_operation_values.Unmute, , Host)
            End If
        End Sub

        Public Sub MEDIAPause(Optional ByVal Host As String = "") Implements IHsController.MEDIAPause
            gSpeech.REMSpeech.MEDIAFunction(media_operation_values.Pause, , Host)
        End Sub

        ''' <summary>
        ''' Resolves which file to play and keeps the local cache current. For example, an empty
        ''' file name with host "" plays gMEDIAFilename, while an empty name with host "den" plays
        ''' whatever track that host reports.
        ''' </summary>
        Public Sub MEDIAPlay(Optional ByVal FileName As String = "", Optional ByVal Host As String = "") Implements IHsController.MEDIAPlay
            Dim s As String = ""
            Dim sExtra As String = ""

            ' Both arguments are normalized to "" so the Trim and comparisons below cannot hit
            ' Nothing.
            If Host Is Nothing Then Host = ""
            If FileName Is Nothing Then FileName = ""

            If String.IsNullOrEmpty(FileName.Trim) Then
                'use the cached filename
                If Host <> "" And Host.Trim <> "*" Then
                    s = gSpeech.REMSpeech.MEDIAFunction(media_operation_values.GetTrack, sExtra, Host)
                Else
                    s = gMEDIAFilename
                End If
            Else
                s = FileName
                ' An explicit file for a remote host is played but not cached, since the cache
                ' describes only the local player.
                If Host <> "" And Host.Trim <> "*" Then
                Else
                    gMEDIAFilename = FileName
                End If
            End If

            gSpeech.REMSpeech.MEDIAPlay(s, Host)
        End Sub

        Public Sub MEDIAStop(Optional ByVal Host As String = "") Implements IHsController.MEDIAStop
            gSpeech.REMSpeech.MEDIAFunction(media_operation_values.[Stop], , Host)
        End Sub

        Public Sub MEDIAUnPause(Optional ByVal Host As String = "") Implements IHsController.MEDIAUnPause
            gSpeech.REMSpeech.MEDIAFunction(media_operation_values.Unpause, , Host)
        End Sub

        Public Property MEDIAVolume(Optional ByVal Host As String = "") As Integer Implements IHsController.MEDIAVolume
            Get
                ' The media function returns text, which Option Strict Off converts implicitly to
                ' the Integer volume; a non-numeric reply raises a conversion error to the caller.
                Return gSpeech.REMSpeech.MEDIAFunction(media_operation_values.GetVolume, , Host)
            End Get
            Set(ByVal Value As Integer)
                ' The volume travels to the media function as its decimal string form.
                gSpeech.REMSpeech.MEDIAFunction(media_operation_values.SetVolume, Convert.ToString(Value), Host)
            End Set
        End Property

        Public Sub MuteAudio(Optional ByVal Host As String = "") Implements IHsController.MuteAudio
            gSpeech.MuteAudio(Host)
        End Sub

        ''' <summary>
        ''' A single flag on gSpeech; this property just reads and writes it with no host argument.
        ''' </summary>
        Public Property MuteSpeech As Boolean Implements IHsController.MuteSpeech
            Get
                Return gSpeech.gMuteSpeech
            End Get
            Set(ByVal Value As Boolean)
                gSpeech.gMuteSpeech = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns a one-based position of the new device in DeviceListSync instead of its
        ''' reference, computed as the key's index plus 1.
        ''' </summary>
        Public Function NewDevice(ByVal Name As String) As Integer Implements HomeSeerAPI.IHSApplication.NewDevice
            Dim d As Scheduler.Classes.DeviceClass = Nothing
            Dim dref As Integer = -1

            On Error Resume Next

            d = NewDeviceEx(Name)
            ' Under On Error Resume Next, if NewDeviceEx returned Nothing the HSRef access fails,
            ' the line is skipped and dref stays -1, which leads to the 999 result.
            dref = DeviceListSync.IndexOfKey(("K" & d.HSRef.ToString))

            If dref = -1 Then
                WriteMon("Error", "NewDevice got an index return value of -1")
                Return 999 'return an invalid number so it may not crash scripts
            End If

            Return dref + 1
        End Function
        ''' <summary>
        ''' Creates a device with empty locations and registers it under a freshly generated
        ''' reference, retrying with a new reference when the request is refused.
        ''' </summary>
        Public Function NewDeviceEx(ByVal Name As String) As Object Implements HomeSeerAPI.IHSApplication.NewDeviceEx

            Dim d As Scheduler.Classes.DeviceClass = Nothing
            Dim dres As Boolean
            Dim cnt As Integer

            On Error Resume Next
            d = New Scheduler.Classes.DeviceClass
            d.HSName = Name
            d.HSLocation = ""
            d.HSLocation2 = ""

            cnt = 0
            ' Each refused request increments cnt; after the tenth refusal cnt reaches 10, passes
            ' the limit and the method returns Nothing, so at most ten references are tried.
            Do
                d.HSRef = GenDevRef()
                dres = DV_Request(DeviceList_Request.NewDevice, d)
                If dres = True Then Exit Do
                cnt = cnt + 1
                If cnt > 9 Then
                    WriteMon("Error", "NewDeviceEx failed to create and add a new device.")
                    Return Nothing
                End If
            Loop

            ' The device is written to the database only after the list accepted it, so a failed
            ' creation leaves nothing persisted.
            Database_Utils.DoDBConfigItem(DBDoWhat.AddNewDevice, d)
            Return d

        End Function

        ''' <summary>
        ''' Returns the new device's reference. If NewDeviceEx returned Nothing, the error on HSRef
        ''' is skipped by Resume Next and the function ends with the Integer default 0.
        ''' </summary>
        Public Function NewDeviceRef(ByVal Name As String) As Integer Implements HomeSeerAPI.IHSApplication.NewDeviceRef
            Dim d As Scheduler.Classes.DeviceClass = Nothing
            On Error Resume Next
            d = NewDeviceEx(Name)
            Return d.HSRef
        End Function

        ''' <summary>
        ''' Marks an event to be removed after it next triggers. An unknown reference or lookup
        ''' exception is silently ignored; the Clear variant below follows the same rule.
        ''' </summary>
        Public Sub DeleteAfterTrigger_Set(evRef As Integer) Implements HomeSeerAPI.IHSApplication.DeleteAfterTrigger_Set, IHsController.DeleteAfterTrigger_Set
            Dim ev As EventClass = Nothing

            Try
                ev = EventManager.GetEvent(evRef)
            Catch ex As Exception
                ev = Nothing
            End Try
            If ev Is Nothing Then Exit Sub

            ev.Misc_Set(evMISC.DeleteAfterTrigger)
        End Sub
        Public Sub DeleteAfterTrigger_Clear(evRef As Integer) Implements HomeSeerAPI.IHSApplication.DeleteAfterTrigger_Clear, IHsController.DeleteAfterTrigger_Clear
            Dim ev As EventClass = Nothing

            Try
                ev = EventManager.GetEvent(evRef)
            Catch ex As Exception
                ev = Nothing
            End Try
            If ev Is Nothing Then Exit Sub

            ev.Misc_Clear(evMISC.DeleteAfterTrigger)

        End Sub

        ''' <summary>
        ''' Returns the previously triggered event name and time through the ByRef arguments. sEvent
        ''' is cleared first so a caller never keeps a stale value if the read fails.
        ''' </summary>
        Public Sub GetPreviousEventRan(ByRef sEvent As String, ByRef dtEvent As Date) Implements HomeSeerAPI.IHSApplication.GetPreviousEventRan
            sEvent = "" 'just in case
            Try
                sEvent = gPRELastEventTriggered
                dtEvent = gPRELastEventTriggeredTime
                ' When no previous event is cached yet, SetLastEventVariables is asked to fill the
                ' two globals, and they are read again.
                If sEvent = "" Then
                    SetLastEventVariables(gPRELastEventTriggered, gPRELastEventTriggeredTime)
                    sEvent = gPRELastEventTriggered
                    dtEvent = gPRELastEventTriggeredTime
                End If
            Catch ex As Exception
                WriteMon("Error", "GetPreviousEventRan error " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' NoLog is a per-thread flag stored in gcolNoLog under "K" plus the managed thread id,
        ''' e.g. thread 17 uses key "K17". A thread with no entry reads False.
        ''' </summary>
        Public Property NoLog As Boolean Implements IHsController.NoLog
            Get
                Dim pt As Integer = Thread.CurrentThread.ManagedThreadId
                Dim nlpt As New clsNoLog

                Try
                    If gcolNoLog.ContainsKey("K" & pt.ToString) Then
                        nlpt = gcolNoLog("K" & pt.ToString)
                        Return nlpt.bNoLog
                    End If

                    Return False
                Catch ex As Exception
                    WriteMon("Error", "NoLog GET, " & ex.Message)
                    Return False
                End Try
            End Get
            Set(Value As Boolean)
                Dim pt As Integer = Thread.CurrentThread.ManagedThreadId
                Dim nlpt As New clsNoLog

                Try
                    ' The first set on a thread creates the entry and stamps dteDate with the
                    ' current time; later sets only change the flag and keep the original
                    ' timestamp.
                    If gcolNoLog.ContainsKey("K" & pt.ToString) Then
                        nlpt = gcolNoLog("K" & pt.ToString)
                        nlpt.bNoLog = Value
                    Else
                        nlpt.bNoLog = Value
                        nlpt.dteDate = Date.Now
                        gcolNoLog.Add("K" & pt.ToString, nlpt)
                    End If

                Catch ex As Exception
                    WriteMon("Error", "NoLog SET, " & ex.Message)
                End Try
            End Set
        End Property

        Public Function OpenComPort(ByVal port As Integer, ByVal Config As String, ByVal mode As Integer, ByVal cb_script As String, ByVal cb_func As String) As String Implements HomeSeerAPI.IHSApplication.OpenComPort
            'same as openComPortTerm but with built in term characters of carriage return and line feed

            Return OpenComPortTerm(port, Config, mode, cb_script, cb_func, vbCrLf)

        End Function

        ''' <summary>
        ''' Passes everything, including the terminator string, to gclsComPorts and returns its
        ''' result text unchanged.
        ''' </summary>
        Public Function OpenComPortTerm(ByVal port As Integer, ByVal Config As String, ByVal mode As Integer, ByVal cb_script As String, ByVal cb_func As String, ByVal term As String) As String Implements HomeSeerAPI.IHSApplication.OpenComPortTerm

            OpenComPortTerm = gclsComPorts.OpenComPort(port, Config, mode, cb_script, cb_func, term)

        End Function

        ''' <summary>
        ''' Pauses speech audio through gSpeech for the given host, separate from MEDIAPause, which
        ''' targets the media player.
        ''' </summary>
        Public Sub PauseAudio(Optional ByVal Host As String = "") Implements IHsController.PauseAudio
            gSpeech.PauseAudio(Host)
        End Sub


    End Class
End Namespace
