' Keeps the web server's registries of plug-in page links: a list of general links, a keyed
' collection of config links, a keyed collection of help links and a per-plugin map of
' device-include pages. It also has small helpers that read cookies and headers or set redirect
' and stop flags on a request's StateObject, and a routine that stops the server threads.
' Registration methods check for an existing entry before adding a descriptor, and removal methods
' match entries by plug-in name and instance, where the UnRegister methods treat an instance of
' "*" as every instance. Entries removed during a walk are handled by restarting the walk after
' each removal, or by walking backwards, so a matching rule and its restart point must be changed
' together.
Option Strict Off
Option Explicit On
Imports System.Web.HttpUtility
Imports System.Net.Sockets
Imports Scheduler
Imports System.Collections.Generic
Imports System.Diagnostics.Eventing
Imports System.Security.Cryptography.X509Certificates
Imports System.Web


Namespace SyvoNia
Partial Friend Class Web_Server

    ''' <summary>
    ''' Searches the parsed cookie pairs in order and returns the value of the first pair whose name
    ''' matches exactly, including case. A missing cookie, and any exception such as an unset array,
    ''' both give an empty string, so callers cannot tell these apart from a cookie whose value is
    ''' empty.
    ''' </summary>
    Public Function GetCookieValue(ByVal cookie_name As String) As String
        Try
            Dim I As Integer
            For I = 0 To UBound(gCookiePairs)
                If gCookiePairs(I).Name = cookie_name Then Return gCookiePairs(I).Value
            Next I

        Catch ex As Exception

        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Hands back the header collection held by the state object itself, so anything the caller
    ''' changes in it changes that request's state.
    ''' </summary>
    Public Function GetHeaders(ByRef state As StateObject) As Collection
        Return state.hdrs
    End Function


    ''' <summary>
    ''' Only records the target page on the state; nothing is sent from here, so it has effect only
    ''' where request processing reads state.redirect.
    ''' </summary>
    Public Sub SetRedirect(ByRef page As String, ByRef state As StateObject)
        state.redirect = page
    End Sub

    ''' <summary>
    ''' Sets the flag that tells the rest of request processing to stop; the current code path is
    ''' not interrupted by this call.
    ''' </summary>
    Public Sub TerminateASP(ByRef state As StateObject)
        state.end_processing = True
    End Sub


    ''' <summary>
    ''' Routes the descriptor by page type when it carries a PluginID, then adds it to the general
    ''' link list unless an entry with the same link and instance already exists. Because cbo is
    ''' ByRef, the plug-in ID prefix written into cbo.link is also seen by the caller.
    ''' </summary>
    Public Sub RegisterLinkEx(ByRef cbo As HomeSeerAPI.WebPageDesc)
        Dim o As RegLinks
        Dim found As Boolean
        Dim newlink As String = ""
        Dim curinst As String = ""
        If cbo.PluginID <> "" Then

            Select Case cbo.JUIPageType

                Case HomeSeerAPI.WebPageDesc.WebPageType.PluginDeviceIncludeConditionDOM
                    ' Keeps one device-include page per PluginID; a later registration replaces
                    ' the earlier one instead of adding a second.
                    If gRegDeviceIncLinks.ContainsKey(cbo.PluginID) Then
                        gRegDeviceIncLinks(cbo.PluginID) = cbo
                    Else
                        gRegDeviceIncLinks.Add(cbo.PluginID, cbo)
                    End If
                    ' Prefixes the link with the plug-in ID, for example link "dev.html" from ID
                    ' "Z1" becomes "Z1/dev.html"; the duplicate check below then compares the
                    ' prefixed form.
                    cbo.link = $"{cbo.PluginID}/{cbo.link}"

                Case HomeSeerAPI.WebPageDesc.WebPageType.ConfigLink
                    'make sure we don't have the link already.
                    For Each rl As RegLinks In gRegLinks
                        ' An older entry with the same PluginID and link text is replaced; the
                        ' loop exits right after Remove so the For Each is not continued over a
                        ' changed list.
                        If rl.wpdObj.PluginID = cbo.PluginID And rl.wpdObj.linktext = cbo.linktext Then
                            gRegLinks.Remove(rl)
                            Exit For
                        End If
                    Next

                    ' The entry added here is then found by the duplicate check below, which
                    ' compares the same link and instance, so a config link ends up in the list
                    ' once.
                    o = New RegLinks
                    o.wpdObj = cbo
                    gRegLinks.Add(o)

                Case HomeSeerAPI.WebPageDesc.WebPageType.UserPage
                    cbo.link = $"{cbo.PluginID}/{cbo.link}"

            End Select

        End If

        ' first check for duplicates must have unique link
        Dim I As Integer = 0
        For I = 0 To gRegLinks.Count - 1
            If gRegLinks(I) Is Nothing Then Continue For
            newlink = gRegLinks(I).wpdObj.link
            curinst = gRegLinks(I).wpdObj.plugInInstance
            ' Link and instance are compared exactly, so the same link with a different instance
            ' or different letter case counts as new.
            If newlink = cbo.link And curinst = cbo.plugInInstance Then
                found = True
                Exit For
            End If
        Next

        If found Then Exit Sub

        o = New RegLinks
        o.wpdObj = cbo
        gRegLinks.Add(o)
    End Sub

    ''' <summary>
    ''' True when some registered link belongs to the plug-in, matched by exact non-empty PluginID
    ''' or by name ignoring case, and its page name equals page ignoring case. Any exception during
    ''' the walk makes the result False.
    ''' </summary>
    Public Function CheckPluginPageRegistered(pluginNameOrID As String, page As String) As Boolean
        Try
            Dim tmpWebPageDesc As RegLinks
            For I As Integer = 0 To gRegLinks.Count - 1
                If gRegLinks(I) Is Nothing Then Continue For
                tmpWebPageDesc = gRegLinks(I)
                Dim link = tmpWebPageDesc.wpdObj.link
                ' Keeps only the page part: "Z1/config.html?tab=2" becomes "config.html" after
                ' this step and the query strip below.
                If link.Contains("/") Then
                    link = link.Substring(link.LastIndexOf("/") + 1)
                End If
                If link.Contains("?") Then
                    link = link.Substring(0, link.IndexOf("?"))
                End If
                If ((tmpWebPageDesc.wpdObj.PluginID <> "" And tmpWebPageDesc.wpdObj.PluginID = pluginNameOrID) Or tmpWebPageDesc.wpdObj.plugInName.ToLower = pluginNameOrID.ToLower) And link.ToLower = page.ToLower Then
                    Return True
                End If
            Next
        Catch ex As Exception

        End Try
        Return False
    End Function

    ' Unregisters the webpage descriptor object connected to the calling plugin.
    Public Sub UnRegisterLinks(ByVal pluginName As String, ByVal pluginInstance As String)
        Dim I As Integer
        Dim lnk As RegLinks
        Try
skiploop:
            ' Removing shifts later entries down and shortens the list, so after each removal the
            ' walk starts again from index 0 until a full pass finds no match.
            For I = 0 To gRegLinks.Count - 1
                If gRegLinks(I) Is Nothing Then Continue For
                lnk = gRegLinks(I)
                If lnk.wpdObj.plugInName.ToLower = pluginName.ToLower And (lnk.wpdObj.plugInInstance.ToLower = pluginInstance.ToLower Or pluginInstance = "*") Then
                    gRegLinks.RemoveAt(I)
                    GoTo skiploop
                End If
            Next
' The config links are walked with For Each, which cannot continue once an entry is removed, so
' the walk restarts after every removal.
skiploop2:
            Dim dbEntry As DictionaryEntry
            For Each dbEntry In gRegConfLinks
                lnk = CType(dbEntry.Value, RegLinks)
                Dim Key As String = dbEntry.Key
                If Not (lnk Is Nothing) Then
                    Try
                        If lnk.wpdObj.plugInName.ToLower = pluginName.ToLower And (lnk.wpdObj.plugInInstance.ToLower = pluginInstance.ToLower Or pluginInstance = "*") Then
                            gRegConfLinks.Remove(Key) ' found so remove the registered link from the collection.
                            GoTo skiploop2
                        End If
                    Catch ex As Exception

                    End Try

                End If

            Next
        Catch ex As Exception

        End Try

    End Sub

    ' Unregisters the specified link.
    Public Sub UnRegisterLink(ByVal cbo As HomeSeerAPI.WebPageDesc)
        Try
            Dim I As Integer
            Dim lnk As RegLinks
            ' At most one entry is removed from each collection here. A match is either same
            ' PluginID and exact link, or same name and link ignoring case with a matching or "*"
            ' instance.
            For I = 0 To gRegLinks.Count - 1
                If gRegLinks(I) Is Nothing Then Continue For
                lnk = gRegLinks(I)
                If lnk.wpdObj.PluginID = cbo.PluginID And lnk.wpdObj.link = cbo.link Then
                    gRegLinks.RemoveAt(I)
                    Exit For
                End If
                If lnk.wpdObj.plugInName.ToLower = cbo.plugInName.ToLower And (lnk.wpdObj.plugInInstance.ToLower = cbo.plugInInstance.ToLower Or cbo.plugInInstance = "*") And lnk.wpdObj.link.ToLower = cbo.link.ToLower Then
                    gRegLinks.RemoveAt(I)
                    Exit For
                End If
            Next
            Dim dbEntry As DictionaryEntry
            For Each dbEntry In gRegConfLinks
                lnk = CType(dbEntry.Value, RegLinks)
                Dim Key As String = dbEntry.Key
                If Not (lnk Is Nothing) Then
                    Try
                        If lnk.wpdObj.plugInName.ToLower = cbo.plugInName.ToLower And (lnk.wpdObj.plugInInstance.ToLower = cbo.plugInInstance.ToLower Or cbo.plugInInstance = "*") And lnk.wpdObj.link.ToLower = cbo.link.ToLower Then
                            gRegConfLinks.Remove(Key) ' found so remove the registered link from the collection.
                            Exit For
                        End If
                    Catch ex As Exception

                    End Try

                End If

            Next
        Catch ex As Exception
            ' just ignore, maybe the link isn't in the collection.
        End Try
    End Sub

    ' Used to register HomeSeer help links, including online help links.
    ' App will display link to registered webpage under help icon.
    Public Sub RegisterHelpLink(ByVal cbo As HomeSeerAPI.WebPageDesc)

        If cbo.plugInName.Trim = "" Then
            WriteMon("Error", "Plug-in name is required for RegisterHelpLink - contact the plug-in author.", "", 0, "HomeSeer", 0, True, 0, 0)
            Exit Sub
        End If

        If cbo.link.Trim = "" Then
            WriteMon("Error", "Bad link provided by " & cbo.plugInName & " for RegisterHelpLink.", "", 0, "HomeSeer", 0, True, 0, 0)
            Exit Sub
        End If

        If cbo.linktext.Trim = "" Then
            WriteMon("Error", "Bad link name (description) provided by " & cbo.plugInName & " for RegisterHelpLink.", "", 0, "HomeSeer", 0, True, 0, 0)
            Exit Sub
        End If

        ' need to have a very unique key in order to add to list
        Dim key As String = cbo.plugInName.Trim.ToUpper & "_" & cbo.plugInInstance.Trim.ToUpper & "_" & cbo.order.ToString

        Try
            ' Remove existing link has been added before--store the latest
            If gHelpLinks.ContainsKey(key) Then
                gHelpLinks.Remove(key)
            End If
        Catch ex As Exception
        End Try

        Try
            gHelpLinks.Add(key, cbo)
        Catch ex As Exception
        End Try

    End Sub

    ' Called to remove a help link registered with RegisterHelpLink.
    Public Sub UnRegisterHelpLinks(ByVal plugin_name As String, ByVal plugin_instance As String)
        Dim cbo As HomeSeerAPI.WebPageDesc
        Dim i As Integer

        If plugin_name Is Nothing Then Exit Sub
        If plugin_name.Trim = "" Then Exit Sub

        ' Nothing to remove; this also avoids building the loop over an empty collection.
        If gHelpLinks.Count = 0 Then Exit Sub

loopstart:

        ' Entries are read by position; after a removal the positions shift, so control jumps back
        ' to loopstart and scans again from position 0.
        For i = 0 To gHelpLinks.Count - 1
            cbo = CType(gHelpLinks.GetByIndex(i), HomeSeerAPI.WebPageDesc)

            If cbo.plugInName.Trim.ToUpper() = plugin_name.Trim.ToUpper() And ((cbo.plugInInstance.Trim.ToUpper() = plugin_instance.Trim.ToUpper()) Or plugin_instance = "*") Then
                Try
                    gHelpLinks.RemoveAt(i)
                Catch ex As Exception
                    ' If the positional removal fails, the scan is abandoned instead of retried,
                    ' so the GoTo cannot loop forever on the same entry.
                    Exit For
                End Try

                GoTo loopstart
            End If
        Next

    End Sub

    ' Unregisters a config link connected to the calling plugin.
    Public Sub UnRegisterConfigLink(ByVal plugin_name As String, ByVal plugin_instance As String)
        Dim rl As RegLinks
        Dim dbEntry As DictionaryEntry
        Try
skiploop:
            ' Removes every config link of the plug-in name, ignoring case, for the given instance
            ' or for all instances when it is "*", restarting the For Each after each removal.
            For Each dbEntry In gRegConfLinks
                rl = CType(dbEntry.Value, RegLinks)
                If rl.wpdObj.plugInName.ToLower = plugin_name.ToLower And (rl.wpdObj.plugInInstance.ToLower = plugin_instance.ToLower Or plugin_instance = "*") Then
                    gRegConfLinks.Remove(dbEntry.Key) ' found so remove the registered link from the collection.
                    GoTo skiploop
                End If
            Next
        Catch ex As Exception

        End Try

    End Sub


    ' Registers a config link for a plug-in.
    ' Only one config link is kept per plug-in name and instance.
    Public Sub RegisterConfigLink(ByVal cbo As HomeSeerAPI.WebPageDesc)
        If cbo Is Nothing Then Exit Sub

        Dim rl As RegLinks
        Dim found As Boolean
        Dim dbEntry As DictionaryEntry

        Try
            For Each dbEntry In gRegConfLinks
                rl = CType(dbEntry.Value, RegLinks)
                If Not (rl Is Nothing) Then
                    Try
                        ' A config link already registered for this name and instance is kept and
                        ' the new descriptor is ignored, not swapped in.
                        If rl.wpdObj.plugInName.ToLower = cbo.plugInName.ToLower And rl.wpdObj.plugInInstance.ToLower = cbo.plugInInstance.ToLower Then
                            found = True
                            Exit For ' nothing more to do
                        End If
                    Catch ex As Exception

                    End Try

                End If
            Next
            If found Then Exit Sub

            rl = New RegLinks
            rl.wpdObj = cbo
            ' The key is the plug-in name followed by the seconds since midnight, stepped up by 1
            ' until unused; at 10:00:00.5 the first try is name & "36000.5", then name &
            ' "36001.5".
            Dim Index As Double = Date.Now.TimeOfDay.TotalSeconds  'get unique value for second param
            Do
                If gRegConfLinks.ContainsKey(cbo.plugInName & Index.ToString) = False Then
                    Exit Do
                End If
                Index += 1
            Loop
            gRegConfLinks.Add(cbo.plugInName & Index.ToString, rl)  'add to collection
        Catch ex As Exception
            WriteMon("Error", "In RegisterConfigLink: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

    End Sub

    ' Called by Application, not a plug-in. Used to remove a link from the registered collections, so it can no longer be used.
    Public Sub RemoveLink(ByVal pname As String, ByVal instance As String)
        Dim I As Integer
        Dim rl As RegLinks
        Dim dbEntry As DictionaryEntry

        ' Only the first matching general link is removed, because the loop exits after one
        ' RemoveAt.
        For I = 0 To gRegLinks.Count - 1
            If gRegLinks(I) Is Nothing Then Continue For
            Try
                ' The stored name and instance are compared with pname and instance without regard
                ' to case.
                If (gRegLinks(I).wpdObj.plugInName.ToLower = pname.ToLower And gRegLinks(I).wpdObj.plugInInstance.ToLower = instance.ToLower) Then
                    gRegLinks.RemoveAt(I) ' found so remove the registered link from the collection.
                    Exit For
                End If
            Catch ex As Exception

            End Try

        Next

        ' same thing, but for registered CONFIG links

        If gRegConfLinks Is Nothing Then Exit Sub

        I = 0

nextone:

        For Each dbEntry In gRegConfLinks
            rl = CType(dbEntry.Value, RegLinks)
            Try
                ' Unlike the loop above, name and instance here are compared exactly, including
                ' case.
                If rl.wpdObj.plugInName = pname And rl.wpdObj.plugInInstance = instance Then
                    rl.wpdObj = Nothing
                    gRegConfLinks.RemoveAt(I) ' found so remove the registered link from the collection.
                    I = 0
                    GoTo nextone
                End If
                I += 1
            Catch ex As Exception
                I += 1
            End Try

        Next dbEntry


    End Sub


    ' Used by application to assure there are no invalid links. Though this should not happen anymore.
    Public Sub VerifyPluginLinks()
        Dim rl As RegLinks
        Dim s As String = ""
        Console.WriteLine("Verifying plugin links...")
        Dim I As Integer
        ' Walking from the end means RemoveAt does not shift entries that are still to be checked.
        For I = gRegLinks.Count - 1 To 0 Step -1
            If gRegLinks(I) Is Nothing Then Continue For
            Try
                ' Reading the link throws when the descriptor is missing, and that exception is
                ' the test that marks the entry for removal.
                s = gRegLinks(I).wpdObj.link
            Catch ex As Exception
                gRegLinks.RemoveAt(I)
            End Try
        Next

        If gRegConfLinks Is Nothing Then Exit Sub

verifyconf:
        I = 0

        Dim dbEntry As DictionaryEntry
        For Each dbEntry In gRegConfLinks
            rl = CType(dbEntry.Value, RegLinks)
            Try
                s = rl.wpdObj.link
            Catch ex As Exception
                ' Removes the bad entry by its walk position, then restarts from position 0
                ' because the enumeration is no longer valid.
                gRegConfLinks.RemoveAt(I)
                GoTo verifyconf
            End Try
            I += 1
        Next dbEntry
    End Sub

    Public Sub RemovePluginLinks()
        ' Remove the link from each plugin.
        Try
            ' A new empty list replaces the old one, dropping every general link at once.
            gRegLinks = New List(Of RegLinks)
            If gRegConfLinks Is Nothing Then Exit Sub
            Dim rl As RegLinks
            Dim dbEntry As DictionaryEntry
            For Each dbEntry In gRegConfLinks
                rl = CType(dbEntry.Value, RegLinks)
                ' Each descriptor reference is cleared before the collection is emptied.
                rl.wpdObj = Nothing
            Next dbEntry

            gRegConfLinks.Clear()

        Catch ex As Exception
            WriteMon("Error", "Removing Plug-in Links, " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

    End Sub

    Public Sub StopHTTPServer()

        SecCheckScript = Nothing

        ' Each thread stop has its own Try, so a failure to stop one thread does not keep the
        ' others from being stopped or the stop message from being logged.
        Try

            HTTPServerThread.Abort()

        Catch
        End Try

        Try

            ' The SSL thread is only stopped when it exists.
            If HTTPServerSSLThread Is Nothing Then
            Else
                HTTPServerSSLThread.Abort()
            End If

        Catch
        End Try


        If gHTTPServerRunning Then
            gHTTPServerRunning = False
        End If

        Try

            UPNPThread.Abort()

        Catch
        End Try


        WriteMon("Web Server", "Web Server stopped", "", 0, "HomeSeer", 0, True, 0, 0)

    End Sub


End Class
End Namespace
