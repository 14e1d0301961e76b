' Connects an HSTouch server to HomeSeer as a plug-in, so that a HomeSeer event can run one
' configurable action: send a message, show or close a screen, set an element's URL, or simulate a
' press or release on an element. The action's settings travel between calls as a serialized keyed
' collection in the action info's DataIn and DataOut. ActionProcessPostUI turns the posted editor
' form into that collection and serializes it. ActionBuildUI and ActionFormatUI read it back to
' draw the editor and a one-line summary, ActionConfigured checks that it is complete, and
' HandleAction reads it and passes the work to HST_Server. Each of these methods rebuilds the
' shared action field from DataIn before using it, and each stored key carries the action's UID,
' which is how a key is tied to its action.
Imports HomeSeerAPI
Imports SyvoNia
Imports System.Management
Imports System.Text
Imports Scheduler.clsJQuery
Imports System.Collections.Generic
Imports System.Security.Cryptography

Namespace Scheduler.VELBEVAN
    ''' <summary>
    ''' HomeSeer's plug-in object for HSTouch. It provides the action editor and the code that runs
    ''' the action, passes remote API calls such as broadcast, speak and client actions on to
    ''' HST_Server, and reports itself as an I/O plug-in named HSTouch Server with one action and no
    ''' triggers. Most device, trigger and media-player members of the interfaces return fixed
    ''' values or throw NotImplementedException.
    ''' </summary>
    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Public Class HSTouchHSPI
        Implements HomeSeerAPI.IAllRemoteAPI

        Public OurInstanceFriendlyName As String

        Public Shared bShutDown As Boolean

        Private AlreadyDisplayedError As Boolean
        Private lPairs As Integer
        Private tPair() As Pair


        ''' <summary>
        ''' Working collection of the current action's settings, keyed by form field name. Every
        ''' action method assigns a new instance before filling it, so its contents always come from
        ''' the most recent call and never carry over between calls.
        ''' </summary>
        Dim action As New action
        Dim actions As New hsCollection

        ''' <summary>
        ''' Page name given to every jQuery control that ActionBuildUI creates.
        ''' </summary>
        Const Pagename = "Events"

        ''' <summary>
        ''' The kinds of HSTouch action. Their integer values, from not_set 0 through close_screen
        ''' 7, are what the drop-down posts and what is saved under the HSType key. Reordering the
        ''' members would change the meaning of actions that are already saved.
        ''' </summary>
        Private Enum ActionSubType
            not_set
            message
            screen
            screen_top
            set_url
            sim_press
            sim_release
            close_screen
        End Enum

        ''' <summary>
        ''' Calls a public method of this class, chosen by name at run time, with parms as its
        ''' arguments, and returns that method's result. An unknown name is logged and gives
        ''' Nothing. Any exception from the lookup or from the called method is logged with its
        ''' stack trace and also gives Nothing. GetMethod is given only a name, so a name shared by
        ''' overloads raises an ambiguity error, which ends up in the same handler.
        ''' </summary>
        Public Function PluginFunction(ByVal proc As String, ByVal parms() As Object) As Object
            Try
                Dim ty As Type = Me.GetType()
                Dim mi As System.Reflection.MethodInfo = ty.GetMethod(proc)

                If mi Is Nothing Then
                    WriteMon("HSTouch Server", "Method " & proc & " does not exist in this plugin.", "", 0, "HomeSeer", 0, True, 0, 0)
                    Return Nothing
                End If

                Return mi.Invoke(Me, parms)

            Catch ex As Exception
                WriteMon("HSTouch Server", "Error in PluginProc: " & ex.Message & "->" & ex.StackTrace, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try

            Return Nothing
        End Function

        ''' <summary>
        ''' Reads a public property by name and ignores parms. An unknown name, or any exception,
        ''' returns Nothing and writes nothing to the log.
        ''' </summary>
        Public Function PluginPropertyGet(ByVal proc As String, ByVal parms() As Object) As Object
            Try
                Dim ty As Type = Me.GetType()
                Dim pi As System.Reflection.PropertyInfo = ty.GetProperty(proc)

                If pi Is Nothing Then
                    Return Nothing
                End If

                Return pi.GetValue(Me, Nothing)

            Catch ex As Exception

            End Try

            Return Nothing
        End Function

        ''' <summary>
        ''' Writes value to the public property named proc. Exceptions are swallowed, so the caller
        ''' gets no signal when a write fails.
        ''' </summary>
        Public Sub PluginPropertySet(ByVal proc As String, ByVal value As Object)
            Try
                Dim ty As Type = Me.GetType()
                Dim pi As System.Reflection.PropertyInfo = ty.GetProperty(proc)

                If pi Is Nothing Then
                End If

                pi.SetValue(Me, value, Nothing)

            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Returns a fixed string. Any value assigned to the property is ignored.
        ''' </summary>
        Public Property HSOwned() As String Implements HomeSeerAPI.IHSPI.HSOwned
            Get
                HSOwned = "HSENC2xp79vS13GreByWgMMXB6Lg=="
            End Get
            Set(ByVal value As String)
            End Set
        End Property

        ''' <summary>
        ''' Remote API entry points from here to Speak pass their arguments straight to HST_Server,
        ''' with no checking or conversion here.
        ''' </summary>
        Public Sub BroadcastMessage(ByVal msg As String, ByVal duration As String, ByVal client As String)
            HST_Server.Broadcast(msg, duration, client)
        End Sub

        Public Sub ClientAction(ByVal action_type As Integer, ByVal destination As String, ByVal parm1 As String, ByVal parm2 As String)
            HST_Server.ClientAction(action_type, destination, parm1, parm2)
        End Sub
        Public Sub RestartClient(ByVal destination As String)
            HST_Server.RestartClientFromAPI(destination)
        End Sub

        ''' <summary>
        ''' Uses the same ClientList(True) call that ActionBuildUI uses to build its client check
        ''' boxes.
        ''' </summary>
        Public Function ClientList() As SortedList
            Return HST_Server.ClientList(True)
        End Function
        Public Sub Speak(ByVal txt As String, ByVal destination As String)
            HST_Server.Speak(txt, destination)
        End Sub

        Public Function AccessLevel() As Integer Implements HomeSeerAPI.IPlugInAPI.AccessLevel
            Return 1
        End Function

        ''' <summary>
        ''' Always False. The setter discards the value, so HomeSeer cannot switch this plug-in into
        ''' advanced mode.
        ''' </summary>
        Public Property ActionAdvancedMode() As Boolean Implements HomeSeerAPI.IPlugInAPI.ActionAdvancedMode
            Get
                Return False
            End Get
            Set(ByVal value As Boolean)
            End Set
        End Property

        ''' <summary>
        ''' Builds the HTML editor for one action. It reloads the saved settings from DataIn and
        ''' picks each field out by its key. It then renders the type drop-down and, once a type is
        ''' chosen, the client check boxes and the text boxes that type needs. Every control name
        ''' ends in UID &amp; sUnique, so a post from this form yields keys that the InStr tests
        ''' here, in ActionConfigured and in HandleAction can find by UID. A DataIn that throws
        ''' while being deserialized is logged to the debug output.
        ''' </summary>
        Public Function ActionBuildUI(ByVal sUnique As String, ByVal ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As String Implements HomeSeerAPI.IPlugInAPI.ActionBuildUI
            Dim UID As String = ActInfo.UID
            action = New action
            ' actions is typed Object, so its Keys property and its item lookups are late bound on
            ' whatever collection the deserializer returns.
            Dim actions As Object = New Object

            If ActInfo.DataIn IsNot Nothing Then
                Try
                    DeSerializeObjectHST(ActInfo.DataIn, actions, "")
                Catch ex0 As Exception
                    WriteDebug("Error in ActionBuildUI: " & ex0.Message)
                    action = New action
                End Try
                If Not actions Is Nothing Then
                    ' Copies each deserialized entry into action. Add takes the value first and
                    ' the key second.
                    For Each act As String In actions.Keys
                        action.Add(actions(act), act)
                    Next
                End If
            Else
                action = New action
            End If

            Dim stb As New StringBuilder
            Dim client As String = ""
            Dim screen As String = ""
            Dim message As String = ""
            Dim elementname As String = ""
            Dim url As String = ""
            Dim duration As String = ""
            Dim camera As String = ""
            Dim hstype As ActionSubType = ActionSubType.not_set

            ' Select Case True runs only the first Case whose test is true. InStr finds the prefix
            ' plus UID anywhere in the key, so a stored key such as HSType-<UID><sUnique> is found
            ' whatever suffix follows it. Keys that belong to another UID match no Case and are
            ' skipped.
            For Each key As String In action.Keys
                Select Case True
                    Case InStr(key, "HSType-" & UID) > 0
                        ' The stored type is the drop-down's numeric text. For example, "4" goes
                        ' through Convert.ToInt32 and becomes set_url.
                        hstype = Convert.ToInt32(action.Item(key))
                    Case InStr(key, "client-" & UID) > 0
                        client = action.Item(key)
                    Case InStr(key, "screen-" & UID) > 0
                        screen = action.Item(key)
                    Case InStr(key, "message-" & UID) > 0
                        message = action.Item(key)
                    Case InStr(key, "element-" & UID) > 0
                        elementname = action.Item(key)
                    Case InStr(key, "url-" & UID) > 0
                        url = action.Item(key)
                    Case InStr(key, "duration-" & UID) > 0
                        duration = action.Item(key)
                    Case InStr(key, "camera-" & UID) > 0
                        camera = action.Item(key)
                End Select
            Next

            ' The drop-down's name starts with HSType-<UID>, so its posted value is saved under a
            ' key the loops can find again. Each option's value is the enum number as text, and
            ' IIf marks the saved type as the selected option.
            Dim dl As New jqDropList("HSType-" & UID & sUnique, Pagename, True)
            dl.className = "mdb-select md-form"
            dl.AddItem("(Choose an HSTouch Action)", CStr(ActionSubType.not_set), IIf(hstype = ActionSubType.not_set, True, False))
            dl.AddItem("Send Message to Client(s)", CStr(ActionSubType.message), IIf(hstype = ActionSubType.message, True, False))
            dl.AddItem("Display a Screen by itself", CStr(ActionSubType.screen), IIf(hstype = ActionSubType.screen, True, False))
            dl.AddItem("Display a Screen on Top of Another Screen", CStr(ActionSubType.screen_top), IIf(hstype = ActionSubType.screen_top, True, False))
            dl.AddItem("Close a Screen", CStr(ActionSubType.close_screen), IIf(hstype = ActionSubType.close_screen, True, False))
            dl.AddItem("Set URL property of an Element", CStr(ActionSubType.set_url), IIf(hstype = ActionSubType.set_url, True, False))
            dl.AddItem("Simulate a Press of an Element", CStr(ActionSubType.sim_press), IIf(hstype = ActionSubType.sim_press, True, False))
            dl.AddItem("Simulate a Release of an Element", CStr(ActionSubType.sim_release), IIf(hstype = ActionSubType.sim_release, True, False))
            stb.Append(dl.Build())
            stb.Append("<br>")

            ' A value above 0 means a type other than not_set has been chosen. Until then the
            ' editor shows only the drop-down.
            If hstype > 0 Then
                stb.Append("Client(s):")
                Dim cs As String = ""
                ' The All box starts checked only when the saved client value is exactly "All
                ' Clients", the text ActionProcessPostUI stores when the all box was posted.
                If client = "All Clients" Then cs = "checked"
                stb.Append("<div class='list-group' id='clientselector" & UID & "'>")
                stb.Append("<div class='row'>")
                stb.Append("<div class='col'>")
                stb.Append("<div class='hs-toggle'>")
                stb.Append("<span class='hs-toggle-control'>")
                stb.Append("<span class='form-check form-check-inline hs-toggle-checkbox'>")
                ' Checking All clears every checked box inside this client list, including All
                ' itself, and then checks the All box again through its checkall class. Its name,
                ' client_all-<UID><sUnique>, gives the client name "all" when posted.
                stb.Append("<input type='checkbox' onclick='if (this.checked){ $(""#clientselector" & UID & """).find(""input[type=checkbox]:checked"").prop(""checked"",false); $("".checkall" & UID & """).prop(""checked"", true);}' class='form-check-input checkall" & UID & "' id='all" & UID & "' name='client_all-" & UID & sUnique & "' " & cs & ">")
                stb.Append("<label class='form-check-label hs-toggle-checkbox-label' for='all" & UID & "'></label>")
                stb.Append("</input>")
                stb.Append("</span>")
                stb.Append("</span>")
                stb.Append("<label class='hs-toggle-text' for='all'>All</label>")
                stb.Append("</div>")
                stb.Append("</div>")
                stb.Append("</div>")

                ' Each connected client gets its own check box named client_<name>-<UID><sUnique>.
                ' Checking any single client clears the All box, so the two kinds of choice are
                ' not both left ticked in the browser.
                Dim clients As SortedList = HST_Server.ClientList(True)
                If clients.Count > 0 Then
                    Dim de As DictionaryEntry
                    Dim cname As String
                    Dim checkitem As String = ""
                    For Each de In clients
                        checkitem = ""
                        cs = ""
                        cname = de.Value
                        If client <> "" Then
                            ' Splitting on "|" makes the test a whole-name match. A saved value
                            ' "Kitchen|Den" checks the Kitchen and Den boxes, but a saved "Den2"
                            ' does not check a client named "Den".
                            If client.Split("|"c).Contains(cname) Then
                                checkitem = "checkitem"
                                cs = "checked"
                            End If
                        End If
                        stb.Append("<div class='row'>")
                        stb.Append("<div class='col'>")
                        stb.Append("<div class='hs-toggle'>")
                        stb.Append("<span class='hs-toggle-control'>")
                        stb.Append("<span class='form-check form-check-inline hs-toggle-checkbox'>")
                        stb.Append("<input type='checkbox' onclick='if (this.checked) $("".checkall" & UID & """).prop(""checked"", false);' class='form-check-input " & checkitem & "' id='" & cname & UID & "' name='client_" & cname & "-" & UID & sUnique & "' " & cs & ">")
                        stb.Append("<label class='form-check-label hs-toggle-checkbox-label' for='" & cname & UID & "'></label>")
                        stb.Append("</input>")
                        stb.Append("</span>")
                        stb.Append("</span>")
                        stb.Append("<label class='hs-toggle-text' for='" & cname & UID & "'>" & cname & "</label>")
                        stb.Append("</div>")
                        stb.Append("</div>")
                        stb.Append("</div>")
                    Next
                End If
                stb.Append("</div>")
                stb.Append("<br>")

                ' Draws only the fields the chosen type needs: message and duration; a screen
                ' name; element and URL; or element alone. These are the same fields that
                ' ActionConfigured requires for each type.
                Select Case hstype
                    Case ActionSubType.message
                        ' The text box name begins with message-<UID>, the prefix the key scans
                        ' above look for when the form is reloaded.
                        Dim tbMessage As New jqTextBoxBootstrap("message-" & UID & sUnique, "text", message, Pagename, 40, True)
                        tbMessage.label = "Message"
                        stb.Append(tbMessage.Build())
                        stb.Append("<br>")
                        stb.Append("Duration in the format 0:0:00 (hours:minutes:seconds) (0 to display until it is cleared by the user)")
                        Dim tbDuration As New jqTextBoxBootstrap("duration-" & UID & sUnique, "text", duration, Pagename, 10, True)
                        stb.Append(tbDuration.Build())
                    Case ActionSubType.screen, ActionSubType.screen_top, ActionSubType.close_screen
                        Dim tbScreen As New jqTextBoxBootstrap("screen-" & UID & sUnique, "text", screen, Pagename, 40, True)
                        tbScreen.label = "Screen Name"
                        stb.Append(tbScreen.Build())
                    Case ActionSubType.set_url
                        Dim tbElement As New jqTextBoxBootstrap("element-" & UID & sUnique, "text", elementname, Pagename, 40, True)
                        ' The element name is entered as Screen:Name and HandleAction passes it to
                        ' HST_Server unchanged.
                        tbElement.label = "Element Name (Screen:Name)"
                        stb.Append(tbElement.Build())
                        stb.Append("<br>")
                        Dim tbUrl As New jqTextBoxBootstrap("url-" & UID & sUnique, "text", url, Pagename, 40, True)
                        tbUrl.label = "URL"
                        stb.Append(tbUrl.Build())
                    Case ActionSubType.sim_press, ActionSubType.sim_release
                        Dim tbElement As New jqTextBoxBootstrap("element-" & UID & sUnique, "text", elementname, Pagename, 40, True)
                        tbElement.label = "Element Name (Screen:Name)"
                        stb.Append(tbElement.Build())
                End Select
            End If

            Return stb.ToString
        End Function

        ''' <summary>
        ''' Tells HomeSeer whether the saved action is complete. It returns False when DataIn is
        ''' missing, when deserializing throws, or when no settings are stored. Otherwise it reads
        ''' the fields by their UID-based keys and applies the rules for the chosen type.
        ''' </summary>
        Public Function ActionConfigured(ByVal ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean Implements HomeSeerAPI.IPlugInAPI.ActionConfigured
            Dim UID As String = ActInfo.UID
            action = New action

            Dim actions As New Object
            actions = New Object

            If ActInfo.DataIn IsNot Nothing Then
                Try
                    Dim EventRef As String = ""
                    Try
                        ' The event name is used only as context text for the deserializer. A
                        ' failed lookup leaves it empty and does not stop the check.
                        If ActInfo.evRef <> 0 Then EventRef = EventManager.GetEvent(ActInfo.evRef).Name
                    Catch ex0 As Exception

                    End Try
                    DeSerializeObjectHST(ActInfo.DataIn, actions, "Event: " & EventRef)
                    If Not actions Is Nothing Then
                        For Each act As String In actions.Keys
                            action.Add(actions(act), act)
                        Next
                    End If
                Catch ex As Exception
                    Return False
                End Try
            Else
                Return False
            End If

            If action Is Nothing Then Return False
            If action.Keys Is Nothing Then
                Return False
            ElseIf action.Keys.Count = 0 Then
                Return False
            End If

            Dim client As String = ""
            Dim screen As String = ""
            Dim message As String = ""
            Dim elementname As String = ""
            Dim url As String = ""
            Dim duration As String = ""

            Dim hstype As ActionSubType

            Dim configured As Boolean = True
            For Each Key As String In action.Keys
                ' An empty client or screen value clears configured as soon as it is read,
                ' whatever the type. The Select that follows can only clear the flag further and
                ' never sets it back to True.
                If InStr(Key, "client-" & UID) > 0 Then
                    client = action(Key)
                    If client = "" Then
                        configured = False
                    End If
                ElseIf InStr(Key, "screen-" & UID) > 0 Then
                    screen = action(Key)
                    If screen = "" Then
                        configured = False
                    End If
                ElseIf InStr(Key, "message-" & UID) > 0 Then
                    message = action(Key)
                ElseIf InStr(Key, "element-" & UID) > 0 Then
                    elementname = action(Key)
                ElseIf InStr(Key, "url-" & UID) > 0 Then
                    url = action(Key)
                ElseIf InStr(Key, "duration-" & UID) > 0 Then
                    duration = action(Key)
                ElseIf InStr(Key, "HSType-" & UID) > 0 Then
                    hstype = Convert.ToInt32(action(Key))
                End If
            Next

            ' Each type has its own required fields. A message needs text, clients and a duration.
            ' The screen types need clients and a screen name. set_url needs clients, an element
            ' and a URL. Press and release need clients and an element. Here the duration is only
            ' checked for presence; its format is checked when the form is posted. With no HSType
            ' key, hstype stays not_set and the action counts as not configured.
            Select Case hstype
                Case ActionSubType.message
                    If message = "" Or client = "" Or duration = "" Then configured = False
                Case ActionSubType.screen, ActionSubType.screen_top, ActionSubType.close_screen
                    If client = "" Or screen = "" Then configured = False
                Case ActionSubType.set_url
                    If client = "" Or url = "" Or elementname = "" Then configured = False
                Case ActionSubType.sim_press, ActionSubType.sim_release
                    If client = "" Or elementname = "" Then configured = False
                Case Else
                    configured = False
            End Select

            Return configured
        End Function
        Public Function ActionCount() As Integer Implements HomeSeerAPI.IPlugInAPI.ActionCount
            Return 1
        End Function

        ''' <summary>
        ''' Builds the one-line text HomeSeer shows for a saved action, such as "Switch to Screen
        ''' Main on client(s) Kitchen|Den". A failure during the key scan or while building the text
        ''' is logged, and whatever text was built so far is returned. A not_set or unknown type
        ''' gives an empty string.
        ''' </summary>
        Public Function ActionFormatUI(ByVal ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As String Implements HomeSeerAPI.IPlugInAPI.ActionFormatUI
            Dim stb As New StringBuilder
            Dim key As String
            Dim client As String = ""
            Dim screen As String = ""
            Dim message As String = ""
            Dim elementname As String = ""
            Dim url As String = ""
            Dim duration As String = ""
            Dim hstype As ActionSubType

            Dim uid As String = ActInfo.UID
            action = New action
            Dim actions As New Object
            actions = New Object

            If ActInfo.DataIn IsNot Nothing Then
                Try
                    DeSerializeObjectHST(ActInfo.DataIn, actions, "")
                Catch ex0 As Exception
                    action = New action
                    WriteDebug("Error in ActionFormatUI:" & ex0.Message)
                End Try
                If Not actions Is Nothing Then
                    For Each act As String In actions.Keys
                        action.Add(actions(act), act)
                    Next
                End If
            End If

            Try
                For Each key In action.Keys
                    Dim seekval As Boolean = True
                    Select Case True
                        ' Each field is matched either as <field>-<UID> or as <field>_<evRef>, so
                        ' settings stored under either naming are read.
                        Case (key.Contains("HSType-" & uid) Or key.Contains("HSType_" & ActInfo.evRef.ToString))
                            hstype = Convert.ToInt32(action.Item(key))
                        Case (key.Contains("client-" & uid) Or key.Contains("client_" & ActInfo.evRef.ToString))
                            client = action.Item(key)
                        Case (key.Contains("screen-" & uid) Or key.Contains("screen_" & ActInfo.evRef.ToString))
                            screen = action.Item(key)
                        Case (key.Contains("message-" & uid) Or key.Contains("message_" & ActInfo.evRef.ToString))
                            message = action.Item(key)
                        Case (key.Contains("element-" & uid) Or key.Contains("element_" & ActInfo.evRef.ToString))
                            elementname = action.Item(key)
                        Case (key.Contains("url-" & uid) Or key.Contains("url_" & ActInfo.evRef.ToString))
                            url = action.Item(key)
                        Case (key.Contains("duration-" & uid) Or key.Contains("duration_" & ActInfo.evRef.ToString))
                            duration = action.Item(key)
                    End Select
                Next

                Select Case hstype
                    Case ActionSubType.screen
                        stb.Append("Switch to Screen " & screen & " on client(s) " & client)
                    Case ActionSubType.close_screen
                        stb.Append("Close Screen " & screen & " on client(s) " & client)
                    Case ActionSubType.screen_top
                        stb.Append("Switch to Screen " & screen & " on top on client(s) " & client)
                    Case ActionSubType.message
                        ' The duration is shown as it was entered, for example "0:0:30", without
                        ' being parsed.
                        stb.Append("Send Message  on client(s) " & client & " for " & duration & ". Message:" & message)
                    Case ActionSubType.set_url
                        stb.Append("Set Element " & elementname & " to url " & url & " on client(s) " & client)
                    Case ActionSubType.sim_press
                        stb.Append("Simulate press on Element " & elementname & " on client(s) " & client)
                    Case ActionSubType.sim_release
                        stb.Append("Simulate release on Element " & elementname & " on client(s) " & client)
                End Select
            Catch ex As Exception
                WriteMon("HSTouch Server", "Error in HSTouch ActionFormatUI:" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try
            Return stb.ToString
        End Function

        ''' <summary>
        ''' Returns the same name for every ActionNumber, since ActionCount reports a single action.
        ''' </summary>
        Public ReadOnly Property ActionName(ByVal ActionNumber As Integer) As String Implements HomeSeerAPI.IPlugInAPI.ActionName
            Get
                Return "HSTouch Actions"
            End Get
        End Property

        ''' <summary>
        ''' Turns the posted editor form into the saved action. It starts from the saved settings,
        ''' adds one combined client value, copies the type, duration, screen, message, element and
        ''' URL fields under their posted names, serializes the result into DataOut, and finally
        ''' checks the duration of a message action. An empty sResult is returned on success; on
        ''' failure sResult holds the error text.
        ''' </summary>
        Public Function ActionProcessPostUI(ByVal PostData As System.Collections.Specialized.NameValueCollection, ByVal ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As HomeSeerAPI.IPlugInAPI.strMultiReturn Implements HomeSeerAPI.IPlugInAPI.ActionProcessPostUI
            Dim mRet As New HomeSeerAPI.IPlugInAPI.strMultiReturn
            Dim UID As String = ActInfo.UID
            Dim subtype As ActionSubType
            Dim destination As String = ""

            mRet.sResult = ""
            ' DataOut starts as the old data, so the early returns for a missing or empty post
            ' keep the saved action as it was.
            mRet.DataOut = ActInfo.DataIn
            mRet.TrigActInfo = ActInfo

            If PostData Is Nothing Then
                Return mRet
            End If

            If PostData.Count < 1 Then
                Return mRet
            End If

            action = New action
            Dim actions As New Object
            actions = New Object

            If ActInfo.DataIn IsNot Nothing Then
                Try
                    DeSerializeObjectHST(ActInfo.DataIn, actions, "")
                Catch ex0 As Exception
                    action = New action
                End Try
                If Not actions Is Nothing Then
                    For Each act As String In actions.Keys
                        action.Add(actions(act), act)
                    Next
                End If
            End If

            Dim oPostData As Collections.Specialized.NameValueCollection = PostData
            Dim val As String = ""
            Dim ActionTarget As String = ""
            ' Checkbox names have the form client_<name>-<UID><sUnique>. The text after the "-"
            ' that precedes UID is the action target, and the client name is the text between
            ' "client_" and that "-". For "client_Kitchen-7ab" the target is "7ab" and the name is
            ' "Kitchen".
            For Each sKey As String In oPostData.Keys
                If sKey.StartsWith("client_") Then
                    Dim sepPos As Integer = sKey.LastIndexOf("-" & UID)
                    ' When the key has no "-" followed by UID, the first hyphen in the key is used
                    ' as the separator instead.
                    If sepPos < 0 Then sepPos = sKey.IndexOf("-")
                    ActionTarget = sKey.Substring(sepPos + 1)
                    ' 7 is the length of "client_", so the client name begins right after that
                    ' prefix.
                    Dim clientname As String = sKey.Substring(7, sepPos - 7)
                    ' The All box takes priority. Its key stores "All Clients" and ends the scan,
                    ' so client boxes that come later in the post are not collected.
                    If clientname = "all" Then
                        action.Add("All Clients", "client-" & ActionTarget)
                        Exit For
                    Else
                        If val = "" Then
                            val = clientname
                        Else
                            val = val & "|" & clientname
                        End If
                    End If
                End If
            Next

            ' Several ticked clients are saved as one pipe-joined value, such as "Kitchen|Den",
            ' under client-<target>. ActionBuildUI splits this value again to re-tick the boxes.
            If val <> "" Then action.Add(val, "client-" & ActionTarget)

            Try
                For Each sKey As String In oPostData.Keys
                    If sKey Is Nothing Then Continue For
                    If String.IsNullOrEmpty(sKey.Trim) Then Continue For
                    ' Only keys for this action's fields are copied; other posted fields are
                    ' ignored. Client boxes were already handled by the loop above and match none
                    ' of these Cases.
                    Select Case True
                        Case (sKey.Contains("HSType-" & UID) Or sKey.Contains("HSType_" & ActInfo.evRef.ToString))
                            action.Add(oPostData.Item(sKey), sKey)
                            ' subtype and destination come from the post itself, so the duration
                            ' check below applies to what was just submitted. destination holds
                            ' the duration text.
                            subtype = Convert.ToInt32(action.Item(sKey))
                        Case (sKey.Contains("duration-" & UID) Or sKey.Contains("duration_" & ActInfo.evRef.ToString))
                            action.Add(oPostData.Item(sKey), sKey)
                            destination = action.Item(sKey)
                        Case (sKey.Contains("screen-" & UID) Or sKey.Contains("screen_" & ActInfo.evRef.ToString)) Or
                             (sKey.Contains("message-" & UID) Or sKey.Contains("message_" & ActInfo.evRef.ToString)) Or
                             (sKey.Contains("element-" & UID) Or sKey.Contains("element_" & ActInfo.evRef.ToString)) Or
                             (sKey.Contains("url-" & UID) Or sKey.Contains("url_" & ActInfo.evRef.ToString))
                            action.Add(oPostData.Item(sKey), sKey)
                    End Select
                Next

                ' Serialization runs before the duration check. A message action with a bad
                ' duration is therefore still written to DataOut, while sResult carries the format
                ' error.
                If Not SerializeObject(action, mRet.DataOut) Then
                    mRet.sResult = "HSTouch Server Error, Serialization failed. Signal Action not added."
                    Return mRet
                End If
                If subtype = ActionSubType.message Then
                    Dim ts As New TimeSpan
                    ' TimeSpan.TryParse accepts forms such as "0:0:30" (30 seconds) or "1:30" (one
                    ' hour thirty minutes). A lone number such as "5" parses as five days.
                    Dim isospan As Boolean = TimeSpan.TryParse(destination, ts)
                    If isospan = False Then
                        mRet.sResult = "Duration is not in the correct format, format is 0:0."
                        Return mRet
                    End If
                End If
            Catch ex As Exception
                mRet.sResult = "ERROR, Exception in Action UI of HSTouch Server: " & ex.Message
                Return mRet
            End Try

            mRet.sResult = ""
            Return mRet
        End Function
        Public Function Capabilities() As Integer Implements HomeSeerAPI.IPlugInAPI.Capabilities
            ' Reports the plug-in as an I/O interface to HomeSeer.
            Return Enums.eCapabilities.CA_IO
        End Function

        ''' <summary>
        ''' The getter returns Nothing, which as a Boolean is False. The setter ignores the value.
        ''' </summary>
        Public Property Condition(ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean Implements HomeSeerAPI.IPlugInAPI.Condition
            Get
                Return Nothing
            End Get
            Set(ByVal value As Boolean)
            End Set
        End Property

        Public Function ConfigDevice(ByVal ref As Integer, ByVal user As String, ByVal userRights As Integer, ByVal newDevice As Boolean) As String Implements HomeSeerAPI.IPlugInAPI.ConfigDevice

            Return ""
        End Function

        Public Function ConfigDevicePost(ByVal ref As Integer, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As HomeSeerAPI.Enums.ConfigDevicePostReturn Implements HomeSeerAPI.IPlugInAPI.ConfigDevicePost

            Return Enums.ConfigDevicePostReturn.CallbackOnce
        End Function


        Public Function GenPage(ByVal link As String) As String Implements HomeSeerAPI.IPlugInAPI.GenPage
            Return ""
        End Function

        Public Function GetPagePlugin(ByVal page As String, ByVal user As String, ByVal userRights As Integer, ByVal queryString As String) As String Implements HomeSeerAPI.IPlugInAPI.GetPagePlugin
            Return ""
        End Function

        ''' <summary>
        ''' Runs a saved action when its event fires. It rebuilds the settings from DataIn, reads
        ''' each field as ActionFormatUI does, and maps the type to an HST_Server call. The screen
        ''' types and element types go through ClientAction with a matching action code, and a
        ''' message goes through Broadcast. A missing DataIn returns False. Otherwise the method
        ''' returns True, even when the type is not_set, the duration is bad, or an exception was
        ''' logged.
        ''' </summary>
        Public Function HandleAction(ByVal ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean Implements HomeSeerAPI.IPlugInAPI.HandleAction
            Dim UID As String = ActInfo.UID
            Dim client As String = ""
            Dim screen As String = ""
            Dim message As String = ""
            Dim elementname As String = ""
            Dim url As String = ""
            Dim duration As String = ""
            Dim hstype As ActionSubType
            action = New action
            Dim actions As New Object
            actions = New Object


            Try
                If ActInfo.DataIn IsNot Nothing Then
                    ' Here a deserialization failure is caught by the outer handler. It is logged,
                    ' no action is sent, and the method still returns True.
                    DeSerializeObjectHST(ActInfo.DataIn, actions, "")
                    If Not actions Is Nothing Then
                        For Each act As String In actions.Keys
                            action.Add(actions(act), act)
                        Next
                    End If
                Else
                    Return False
                End If

                For Each key In action.Keys
                    Dim seekval As Boolean = True
                    Select Case True
                        Case (key.Contains("HSType-" & UID) Or key.Contains("HSType_" & ActInfo.evRef.ToString))
                            hstype = Convert.ToInt32(action.Item(key))
                        Case (key.Contains("client-" & UID) Or key.Contains("client_" & ActInfo.evRef.ToString))
                            client = action.Item(key)
                        Case (key.Contains("screen-" & UID) Or key.Contains("screen_" & ActInfo.evRef.ToString))
                            screen = action.Item(key)
                        Case (key.Contains("message-" & UID) Or key.Contains("message_" & ActInfo.evRef.ToString))
                            message = action.Item(key)
                        Case (key.Contains("element-" & UID) Or key.Contains("element_" & ActInfo.evRef.ToString))
                            elementname = action.Item(key)
                        Case (key.Contains("url-" & UID) Or key.Contains("url_" & ActInfo.evRef.ToString))
                            url = action.Item(key)
                        Case (key.Contains("duration-" & UID) Or key.Contains("duration_" & ActInfo.evRef.ToString))
                            duration = action.Item(key)
                    End Select
                Next
                ' A saved "All Clients" is replaced with an empty string before being passed as
                ' the client argument. Named clients are passed as their pipe-joined list, for
                ' example "Kitchen|Den".
                If client = "All Clients" Then client = ""
                Select Case hstype
                    Case ActionSubType.close_screen
                        HST_Server.ClientAction(HSTServer.Actions.Screen_Close, client, screen)
                    Case ActionSubType.screen
                        HST_Server.ClientAction(HSTServer.Actions.Screen_Show_Only, client, screen)
                    Case ActionSubType.screen_top
                        HST_Server.ClientAction(HSTServer.Actions.Screen_Show_Also, client, screen)
                    Case ActionSubType.message
                        Dim ts As New TimeSpan
                        ' The duration is parsed again here because the saved text is not
                        ' guaranteed to be valid. A bad value is logged and no message is sent.
                        Dim isospan As Boolean = TimeSpan.TryParse(duration, ts)
                        If isospan = False Then
                            WriteMon("HSTouch Server", "Error executing HSTouch action: duration is not in the correct format: " & duration, "", 0, "HomeSeer", 0, True, 0, 0)
                            Exit Select
                        End If
                        ' Rebuilds the duration as days.hours:minutes:seconds without zero
                        ' padding. For example, "1:30:00" gives Days 0, Hours 1, Minutes 30 and
                        ' Seconds 0, so "0.1:30:0" is sent.
                        HST_Server.Broadcast(message, ts.Days.ToString & "." & ts.Hours.ToString & ":" & ts.Minutes.ToString & ":" & ts.Seconds.ToString, client)
                    Case ActionSubType.set_url
                        HST_Server.ClientAction(HSTServer.Actions.Control_Set_URL_Norm, client, elementname, url)
                    Case ActionSubType.sim_press
                        HST_Server.ClientAction(HSTServer.Actions.Control_Activate, client, elementname)
                    Case ActionSubType.sim_release
                        HST_Server.ClientAction(HSTServer.Actions.Control_DeActivate, client, elementname)
                End Select
            Catch ex As Exception
                WriteMon("HSTouch Server", "Error executing HSTouch action: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try
            Return True
        End Function

        Public ReadOnly Property HasConditions(ByVal TriggerNumber As Integer) As Boolean Implements HomeSeerAPI.IPlugInAPI.HasConditions
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property HasTriggers() As Boolean Implements HomeSeerAPI.IPlugInAPI.HasTriggers
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property HSCOMPort() As Boolean Implements HomeSeerAPI.IHSPI.HSCOMPort
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Passes the parameters of every HomeSeer event to the HSTouch event queue. EventType is
        ''' not passed on. Any exception is swallowed, so the call from HomeSeer always returns
        ''' normally.
        ''' </summary>
        Public Sub HSEvent(ByVal EventType As Enums.HSEvent, ByVal parms() As Object) Implements HomeSeerAPI.IHSPI.HSEvent
            Try
                HST_Server.EventQueueAddEvent(parms)
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' There is no Return statement, so the function returns Nothing to HomeSeer.
        ''' </summary>
        Public Function InitIO(ByVal port As String) As String Implements HomeSeerAPI.IHSPI.InitIO

        End Function

        Public Function InstanceFriendlyName() As String
            Return ""
        End Function


        ''' <summary>
        ''' Always reports OK, without asking HST_Server about its state.
        ''' </summary>
        Public Function InterfaceStatus() As HomeSeerAPI.IPlugInAPI.strInterfaceStatus Implements HomeSeerAPI.IHSPI.InterfaceStatus
            Dim es As New IPlugInAPI.strInterfaceStatus
            es.intStatus = IPlugInAPI.enumInterfaceStatus.OK
            Return es

        End Function
        Public ReadOnly Property Name() As String Implements HomeSeerAPI.IPlugInAPI.Name
            Get
                Name = "HSTouch Server"
            End Get
        End Property

        Public Function PagePut(ByVal data As String) As String Implements HomeSeerAPI.IPlugInAPI.PagePut
            Return ""
        End Function

        ''' <summary>
        ''' There is no Return statement, so the result is the default value of PollResultInfo.
        ''' </summary>
        Public Function PollDevice(ByVal dvref As Integer) As HomeSeerAPI.IPlugInAPI.PollResultInfo Implements HomeSeerAPI.IHSPI.PollDevice

        End Function

        Public Function PostBackProc(ByVal page As String, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As String Implements HomeSeerAPI.IPlugInAPI.PostBackProc
            Return ""
        End Function

        Public Function RaisesGenericCallbacks() As Boolean Implements HomeSeerAPI.IHSPI.RaisesGenericCallbacks

            Return False
        End Function

        Public Sub SetIOMulti(ByVal colSend As System.Collections.Generic.List(Of HomeSeerAPI.CAPI.CAPIControl)) Implements HomeSeerAPI.IHSPI.SetIOMulti
        End Sub

        Public Sub ShutdownIO() Implements HomeSeerAPI.IHSPI.ShutdownIO
        End Sub

        ''' <summary>
        ''' Returns Nothing, which as an Integer is 0.
        ''' </summary>
        Public ReadOnly Property SubTriggerCount(ByVal TriggerNumber As Integer) As Integer Implements HomeSeerAPI.IPlugInAPI.SubTriggerCount
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property SubTriggerName(ByVal TriggerNumber As Integer, ByVal SubTriggerNumber As Integer) As String Implements HomeSeerAPI.IPlugInAPI.SubTriggerName
            Get
                Return ""
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing, which as a Boolean is False.
        ''' </summary>
        Public Function SupportsAddDevice() As Boolean Implements HomeSeerAPI.IPlugInAPI.SupportsAddDevice
            Return Nothing
        End Function

        Public Function SupportsConfigDevice() As Boolean Implements HomeSeerAPI.IPlugInAPI.SupportsConfigDevice
            Return False
        End Function

        Public Function SupportsConfigDeviceAll() As Boolean Implements HomeSeerAPI.IPlugInAPI.SupportsConfigDeviceAll
            Return False
        End Function

        Public Function SupportsMultipleInstances() As Boolean Implements HomeSeerAPI.IHSPI.SupportsMultipleInstances
            Return False
        End Function

        ''' <summary>
        ''' With TriggerCount 0 and HasTriggers False, this and the following trigger members return
        ''' empty or fixed values.
        ''' </summary>
        Public Function TriggerBuildUI(ByVal sUnique As String, ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As String Implements HomeSeerAPI.IPlugInAPI.TriggerBuildUI
            Return ""
        End Function

        Public ReadOnly Property TriggerConfigured(ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean Implements HomeSeerAPI.IPlugInAPI.TriggerConfigured
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property TriggerCount() As Integer Implements HomeSeerAPI.IPlugInAPI.TriggerCount
            Get
                Return 0
            End Get
        End Property

        Public Function TriggerFormatUI(ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As String Implements HomeSeerAPI.IPlugInAPI.TriggerFormatUI
            Return ""
        End Function

        Public ReadOnly Property TriggerName(ByVal TriggerNumber As Integer) As String Implements HomeSeerAPI.IPlugInAPI.TriggerName
            Get
                Return ""
            End Get
        End Property

        ''' <summary>
        ''' This and the six media-player properties that follow throw NotImplementedException
        ''' whenever they are read.
        ''' </summary>
        ReadOnly Property State As player_state_values
            Get
                Throw New NotImplementedException
            End Get
        End Property

        ReadOnly Property Shuffled As shuffle_modes Implements IPlugInAPI.Shuffled
            Get
                Throw New NotImplementedException
            End Get
        End Property

        ReadOnly Property Repeating As repeat_modes Implements IPlugInAPI.Repeating
            Get
                Throw New NotImplementedException
            End Get
        End Property

        ReadOnly Property Muted As mute_modes Implements IPlugInAPI.Muted
            Get
                Throw New NotImplementedException
            End Get
        End Property

        ReadOnly Property Volume As Integer Implements IPlugInAPI.Volume
            Get
                Throw New NotImplementedException
            End Get
        End Property

        ReadOnly Property PlayerPosition As Integer Implements IPlugInAPI.PlayerPosition
            Get
                Throw New NotImplementedException
            End Get
        End Property

        ReadOnly Property LibLoading As Boolean Implements IPlugInAPI.LibLoading
            Get
                Throw New NotImplementedException
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing for any post, because this plug-in defines no triggers.
        ''' </summary>
        Public Function TriggerProcessPostUI(ByVal PostData As System.Collections.Specialized.NameValueCollection, ByVal TrigInfoIN As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As HomeSeerAPI.IPlugInAPI.strMultiReturn Implements HomeSeerAPI.IPlugInAPI.TriggerProcessPostUI
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns True for any trigger info.
        ''' </summary>
        Public Function TriggerTrue(ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean Implements HomeSeerAPI.IPlugInAPI.TriggerTrue
            Return True
        End Function

        Public Function ActionReferencesDevice(ByVal ActInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo, ByVal dvRef As Integer) As Boolean Implements HomeSeerAPI.IPlugInAPI.ActionReferencesDevice
            Return False
        End Function

        ''' <summary>
        ''' Returns Nothing rather than an empty array, so callers get no search results.
        ''' </summary>
        Public Function Search(ByVal SearchString As String, ByVal RegEx As Boolean) As HomeSeerAPI.SearchReturn() Implements HomeSeerAPI.IPlugInAPI.Search
            Return Nothing
        End Function

        Public Function TriggerReferencesDevice(ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo, ByVal dvRef As Integer) As Boolean Implements HomeSeerAPI.IPlugInAPI.TriggerReferencesDevice
            Return False
        End Function

        Public Function SupportsMultipleInstancesSingleEXE() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Accepts speak requests and does nothing with them. Speak, further up, is the path that
        ''' reaches HST_Server.
        ''' </summary>
        Public Sub SpeakIn(ByVal device As Integer, ByVal txt As String, ByVal w As Boolean, ByVal host As String) Implements IAllRemoteAPI.SpeakIn
        End Sub

        ''' <summary>
        ''' From here to the end of the class, every member throws NotImplementedException when
        ''' called.
        ''' </summary>
        Sub SetPlugin(plugin_name As String, plugin_instance As String) Implements IPlugInAPI.SetPlugin
            Throw New NotImplementedException
        End Sub

        Sub Pause() Implements IPlugInAPI.Pause
            Throw New NotImplementedException
        End Sub

        Sub Halt() Implements IPlugInAPI.Halt
            Throw New NotImplementedException
        End Sub

        Sub SkipTracks(SkipValue As Integer) Implements IPlugInAPI.SkipTracks
            Throw New NotImplementedException
        End Sub

        Sub SkipToTrack(TrackName As String) Implements IPlugInAPI.SkipToTrack
            Throw New NotImplementedException
        End Sub

        Sub SelectTrack(TrackKey As Integer, Optional PlaylistKey As Integer = -1) Implements IPlugInAPI.SelectTrack
            Throw New NotImplementedException
        End Sub

        Sub AdjustVolume(Amount As Integer, Optional Direction As eVolumeDirection = eVolumeDirection.Absolute) Implements IPlugInAPI.AdjustVolume
            Throw New NotImplementedException
        End Sub

        Sub Mute(Mode As mute_modes) Implements IPlugInAPI.Mute
            Throw New NotImplementedException
        End Sub

        Sub Shuffle(Mode As shuffle_modes) Implements IPlugInAPI.Shuffle
            Throw New NotImplementedException
        End Sub

        Sub [Repeat](Mode As repeat_modes) Implements IPlugInAPI.Repeat
            Throw New NotImplementedException
        End Sub

        Function GetMatch(QData As Query_Object) As Response_Object Implements IPlugInAPI.GetMatch
            Throw New NotImplementedException
        End Function

        Function Playlist_Add_Matched_Tracks(Playlist As Playlist_Entry, MatchInfo As Play_Match_Info) As Boolean Implements IPlugInAPI.Playlist_Add_Matched_Tracks
            Throw New NotImplementedException
        End Function

        Sub PlayMatch(MatchInfo As Play_Match_Info) Implements IPlugInAPI.PlayMatch
            Throw New NotImplementedException
        End Sub

        Sub Play(Key As Lib_Entry_Key) Implements IPlugInAPI.Play
            Throw New NotImplementedException
        End Sub

        Sub PlayPlaylist(Playlist As Playlist_Entry) Implements IPlugInAPI.PlayPlaylist
            Throw New NotImplementedException
        End Sub

        Sub PlayPlaylistAt(Playlist As Playlist_Entry, Start_Key As Lib_Entry_Key) Implements IPlugInAPI.PlayPlaylistAt
            Throw New NotImplementedException
        End Sub

        Sub PlayGenre(GenreName As String, Lib_Type As UShort, EntryType As eLib_Media_Type) Implements IPlugInAPI.PlayGenre
            Throw New NotImplementedException
        End Sub

        Sub PlayGenreAt(GenreName As String, Lib_Type As UShort, EntryType As eLib_Media_Type, Start_Track As Lib_Entry_Key) Implements IPlugInAPI.PlayGenreAt
            Throw New NotImplementedException
        End Sub

        Function LibGetPlaylists(Optional Lib_Type As UShort = 0) As Playlist_Entry() Implements IPlugInAPI.LibGetPlaylists
            Throw New NotImplementedException
        End Function

        Function LibGetPlaylistTracks(Playlist As Playlist_Entry) As Lib_Entry() Implements IPlugInAPI.LibGetPlaylistTracks
            Throw New NotImplementedException
        End Function

        Function LibGetTracks(artist As String, album As String, genre As String, Lib_Type As UShort) As Lib_Entry_Key() Implements IPlugInAPI.LibGetTracks
            Throw New NotImplementedException
        End Function

        Function LibGetAlbums(artist As String, genre As String, Lib_Type As UShort) As String() Implements IPlugInAPI.LibGetAlbums
            Throw New NotImplementedException
        End Function

        Function LibGetArtists(album As String, genre As String, Lib_Type As UShort) As String() Implements IPlugInAPI.LibGetArtists
            Throw New NotImplementedException
        End Function

        Function LibGetGenres(Lib_Type As UShort) As String() Implements IPlugInAPI.LibGetGenres
            Throw New NotImplementedException
        End Function

        Function LibGetLibraryCount() As Integer Implements IPlugInAPI.LibGetLibraryCount
            Throw New NotImplementedException
        End Function

        Function LibGetLibraryCountbyEntryType(EntryType As eLib_Media_Type) As Integer Implements IPlugInAPI.LibGetLibraryCountbyEntryType
            Throw New NotImplementedException
        End Function

        Function LibGetLibraryCountbyLibType(Lib_Type As UShort) As Integer Implements IPlugInAPI.LibGetLibraryCountbyLibType
            Throw New NotImplementedException
        End Function

        Function LibGetLibraryCountbyType(Lib_Type As UShort, EntryType As eLib_Media_Type) As Integer Implements IPlugInAPI.LibGetLibraryCountbyType
            Throw New NotImplementedException
        End Function

        Function LibGetEntry(Key As Lib_Entry_Key) As Lib_Entry Implements IPlugInAPI.LibGetEntry
            Throw New NotImplementedException
        End Function

        Function LibGetLibrary() As Lib_Entry() Implements IPlugInAPI.LibGetLibrary
            Throw New NotImplementedException
        End Function

        Function LibGetLibrarybyLibType(Lib_Type As UShort) As Lib_Entry() Implements IPlugInAPI.LibGetLibrarybyLibType
            Throw New NotImplementedException
        End Function

        Function LibGetLibraryRange(Start As Integer, Count As Integer) As Lib_Entry() Implements IPlugInAPI.LibGetLibraryRange
            Throw New NotImplementedException
        End Function

        Function LibGetLibraryRangebyEntryType(Start As Integer, Count As Integer, EntryType As eLib_Media_Type) As Lib_Entry() Implements IPlugInAPI.LibGetLibraryRangebyEntryType
            Throw New NotImplementedException
        End Function

        Function LibGetLibraryRangebyLibType(Start As Integer, Count As Integer, LibType As UShort) As Lib_Entry() Implements IPlugInAPI.LibGetLibraryRangebyLibType
            Throw New NotImplementedException
        End Function

        Function LibGetLibraryRangebyType(Start As Integer, Count As Integer, LibType As UShort, EntryType As eLib_Media_Type) As Lib_Entry() Implements IPlugInAPI.LibGetLibraryRangebyType
            Throw New NotImplementedException
        End Function

        Function LibGetLibraryTypes() As Lib_Type() Implements IPlugInAPI.LibGetLibraryTypes
            Throw New NotImplementedException
        End Function

        Function CurrentPlayListCount() As Integer Implements IPlugInAPI.CurrentPlayListCount
            Throw New NotImplementedException
        End Function

        Function CurrentPlayList() As Lib_Entry_Key() Implements IPlugInAPI.CurrentPlayList
            Throw New NotImplementedException
        End Function

        Function CurrentPlayListRange(Start As Integer, Count As Integer) As Lib_Entry_Key() Implements IPlugInAPI.CurrentPlayListRange
            Throw New NotImplementedException
        End Function

        Function CurrentPlayListSet(TrackKeys() As Lib_Entry_Key) As Boolean Implements IPlugInAPI.CurrentPlayListSet
            Throw New NotImplementedException
        End Function

        Function CurrentPlayListAdd(TrackKeys() As Lib_Entry_Key) As Boolean Implements IPlugInAPI.CurrentPlayListAdd
            Throw New NotImplementedException
        End Function

        Sub CurrentPlayListClear() Implements IPlugInAPI.CurrentPlayListClear
            Throw New NotImplementedException
        End Sub

        Function CurrentlyPlaying() As Lib_Entry_Key Implements IPlugInAPI.CurrentlyPlaying
            Throw New NotImplementedException
        End Function

        Function Playlist_Add(Playlist As Playlist_Entry) As Boolean Implements IPlugInAPI.Playlist_Add
            Throw New NotImplementedException
        End Function

        Function Playlist_Delete(Playlist As Playlist_Entry) As Boolean Implements IPlugInAPI.Playlist_Delete
            Throw New NotImplementedException
        End Function

        Function Playlist_Delete_Track(Playlist As Playlist_Entry, TrackKey As Lib_Entry_Key) As Boolean Implements IPlugInAPI.Playlist_Delete_Track
            Throw New NotImplementedException
        End Function

        Function Playlist_Add_Track(Playlist As Playlist_Entry, TrackKey As Lib_Entry_Key) As Boolean Implements IPlugInAPI.Playlist_Add_Track
            Throw New NotImplementedException
        End Function

        Function Playlist_Delete_Tracks(Playlist As Playlist_Entry, TrackKeys() As Lib_Entry_Key) As Boolean Implements IPlugInAPI.Playlist_Delete_Tracks
            Throw New NotImplementedException
        End Function

        Function Playlist_Add_Tracks(Playlist As Playlist_Entry, TrackKeys() As Lib_Entry_Key) As Boolean Implements IPlugInAPI.Playlist_Add_Tracks
            Throw New NotImplementedException
        End Function
    End Class
End Namespace
