' Handles the posted actions of a bulk device edit page. It keeps a per-session set of checked
' device references and applies one chosen operation to every device in that set. The session key
' comes from the "sessionlocal" header and indexes functions.SessionsList. Selection actions
' (checkroot, checkfeature, check_all, clear_all) only change the set and return without a
' refresh. check_one and uncheck_one fall through to the Select, and every other action first
' saves the form's checkboxes through SaveCheckedDevices. Bulk operations look each device up in
' DeviceListSync by "K" plus its ref, change fields or Misc bits and persist them through
' Global_Utils.SaveDevice, and most paths end by queuing REFRESH in pageCommands.
Imports System.Web
Imports HomeSeerAPI
Imports HomeSeer.PluginSdk
Imports Scheduler
Imports SyvoNia.Global_UtilsHS4


Namespace SyvoNia
Partial Public Class Web_UI_BootstrapDefault
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' Dispatches one posted action using the form fields in parts (action, Name, id and
    ''' per-operation fields). The method returns nothing, so its results are the changed session
    ''' selection, changed or created or deleted devices, and commands added to pageCommands. Most
    ''' failures inside an action are caught and swallowed, so the page still gets its refresh
    ''' command with whatever partial work was done.
    ''' </summary>
    Private Sub BulkEditPost(state As StateObject, parts As Collections.Specialized.NameValueCollection)

        Dim action As String = parts("action")
        ' Starts empty so that a failed header lookup leaves the empty key, which the guard below
        ' treats as "no session".
        Dim sess_local As String = ""

        ' A missing header or lookup error is swallowed here, and the empty-key check then ends
        ' the call quietly.
        Try
            sess_local = gWebServer.GetHeaderByName(state, "sessionlocal")
        Catch ex As Exception

        End Try

        ' Without a session key there is no checked set to read or change, so the post is ignored
        ' and no refresh is queued.
        If sess_local = "" Then Return


        If parts("action") Is Nothing Then Return

        ' Clicking a root name toggles the root and then toggles each associated device on its
        ' own, rather than forcing the children to the root's new state. Example: root 10
        ' unchecked, child 11 checked, child 12 unchecked; after one click 10 and 12 are checked
        ' and 11 is unchecked.
        If action = "checkroot" Then
            'they clicked a device name to select it in the bulk edit page
            Try
                ' A non-numeric Name makes Convert.ToInt32 throw, and the catch below swallows it,
                ' so a malformed click changes nothing.
                Dim href As Integer = Convert.ToInt32(parts("Name"))
                Dim dv As Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(href)
                If dv IsNot Nothing Then
                    ' Contains followed by Add or Remove makes each click a toggle and keeps one
                    ' entry per ref.
                    If Not functions.SessionsList(sess_local).checkedDevices.Contains(dv.HSRef) Then
                        functions.SessionsList(sess_local).checkedDevices.Add(dv.HSRef)
                    Else
                        functions.SessionsList(sess_local).checkedDevices.Remove(dv.HSRef)
                    End If

                    ' also add/remove any child devices
                    If Not dv.HSAssociatedDevices Is Nothing AndAlso dv.HSAssociatedDevices.Count > 0 Then
                        ' The refs come from the live device's association list, so children are
                        ' toggled even if the page did not show them.
                        For Each ref As Integer In dv.HSAssociatedDevices
                            If Not functions.SessionsList(sess_local).checkedDevices.Contains(ref) Then
                                functions.SessionsList(sess_local).checkedDevices.Add(ref)
                            Else
                                functions.SessionsList(sess_local).checkedDevices.Remove(ref)
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception

            End Try
            Return
        ElseIf action = "checkfeature" Then
            'they clicked a feature name to select it in the bulk edit page
            Try
                ' Features are toggled by ref alone, with no device lookup, so a ref is recorded
                ' even if no device exists for it.
                Dim href As Integer = Convert.ToInt32(parts("Name"))
                If Not functions.SessionsList(sess_local).checkedDevices.Contains(href) Then
                    functions.SessionsList(sess_local).checkedDevices.Add(href)
                Else
                    functions.SessionsList(sess_local).checkedDevices.Remove(href)
                End If

            Catch ex As Exception

            End Try
            Return
        ElseIf action = "check_all" Then
            ' Rebuilds the selection from the session's filtered device list, so anything checked
            ' before and not matching the filter ends up unchecked.
            functions.SessionsList(sess_local).checkedDevices.Clear()
            For Each dvp As device In functions.SessionsList(sess_local).Devices
                Try
                    ' A root counts if it matches the filter itself or if any one of its children
                    ' does; Exit For stops at the first matching child.
                    Dim expand As Boolean = False
                    If dvp.filter_match_root Then expand = True

                    If Not expand Then
                        For Each dvc As child In dvp.children
                            If dvc.filter_match_child Then
                                expand = True
                                Exit For
                            End If
                        Next
                    End If

                    If expand Then
                        ' After the root, its children are taken from the live device's
                        ' associations, so children that did not match the filter are still
                        ' checked along with their matching root.
                        functions.SessionsList(sess_local).checkedDevices.Add(dvp.primary_ref)

                        Dim root_dv As Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(dvp.primary_ref)
                        If root_dv IsNot Nothing Then

                            ' also check any child devices
                            If Not root_dv.HSAssociatedDevices Is Nothing AndAlso root_dv.HSAssociatedDevices.Count > 0 Then
                                For Each ref As Integer In root_dv.HSAssociatedDevices
                                    ' The Contains guard keeps each child ref in the set once,
                                    ' even when the same ref is reached from more than one root.
                                    If Not functions.SessionsList(sess_local).checkedDevices.Contains(ref) Then
                                        functions.SessionsList(sess_local).checkedDevices.Add(ref)
                                    End If
                                Next
                            End If
                        End If
                    End If
                Catch ex As Exception

                End Try
            Next
            ' Selection changes only; the return skips the refresh at the end.
            Return
        ElseIf action = "clear_all" Then
            functions.SessionsList(sess_local).checkedDevices.Clear()
            Return
        ElseIf action = "check_one" Or action = "uncheck_one" Then
            'nop
        Else
            ' these guys all have forms, so save the boxes that are checked
            SaveCheckedDevices(parts, sess_local)

            ' If user has no devices checked, they just want page refresh and don’t care about doing anything to zero devices
            Try
                ' An empty saved selection means nothing to act on, so only a refresh is queued.
                ' If the session entry itself cannot be read, the catch returns with no refresh at
                ' all.
                If functions.SessionsList(sess_local).checkedDevices.Count = 0 Then
                    pageCommands.Add("REFRESH", "TRUE")
                    Return
                End If
            Catch ex As Exception
                Return
            End Try
        End If

        ' find the action they want (bulk_delete, bulk_change_loc1, bulk_disable_nolog, etc)
        Select Case action

            ' An id of "chk_all" clears the whole selection and the all-checked flag. Any other id
            ' carries a four-character prefix before the ref, so "chk_25" gives 25. Unlike
            ' checkroot this only removes, so repeating it leaves the set unchanged.
            Case "uncheck_one"
                Try
                    If parts("id") IsNot Nothing Then
                        If parts("id") = "chk_all" Then
                            ' uncheck all entering devices
                            functions.SessionsList(sess_local).checkedDevices.Clear()
                            functions.bulk_all_checked = False
                        Else
                            Dim href As Integer = Convert.ToInt32(parts("id").Substring(4))
                            Dim dv As Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(href)
                            If dv IsNot Nothing Then
                                ' A parent root takes its associated children out with it; any
                                ' other relationship removes just its own ref.
                                If dv.HSRelationship = Enums.eRelationship.Parent_Root Then
                                    functions.SessionsList(sess_local).checkedDevices.Remove(dv.HSRef)
                                    If Not dv.HSAssociatedDevices Is Nothing AndAlso dv.HSAssociatedDevices.Count > 0 Then
                                        For Each ref As Integer In dv.HSAssociatedDevices
                                            functions.SessionsList(sess_local).checkedDevices.Remove(ref)
                                        Next
                                    End If
                                Else
                                    functions.SessionsList(sess_local).checkedDevices.Remove(dv.HSRef)
                                End If
                            End If
                            ' Unchecking any single device means the set is no longer
                            ' "everything", so the global flag is dropped.
                            If functions.bulk_all_checked Then functions.bulk_all_checked = False
                        End If
                    End If
                Catch ex As Exception

                End Try
                Exit Select
            ' With "chk_all" every device in the global DeviceListSync is checked, not just the
            ' filtered session list that check_all uses. Other ids are parsed like uncheck_one and
            ' add the device, plus its children when it is a parent root.
            Case "check_one"
                Try
                    If parts("id") IsNot Nothing Then
                        If parts("id") = "chk_all" Then
                            ' check all entering devices
                            functions.SessionsList(sess_local).checkedDevices.Clear()
                            functions.bulk_all_checked = True
                            For Each entry As DictionaryEntry In Scheduler.Global_Lists.DeviceListSync
                                Dim dv As Classes.DeviceClass = entry.Value
                                If dv Is Nothing Then Continue For
                                Try
                                    ' Each Add has its own Try, so one failing entry does not stop
                                    ' the rest of the devices from being checked.
                                    functions.SessionsList(sess_local).checkedDevices.Add(dv.HSRef)
                                Catch ex As Exception

                                End Try
                            Next
                        Else
                            Dim href As Integer = Convert.ToInt32(parts("id").Substring(4))
                            Dim dv As Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(href)
                            If dv IsNot Nothing Then
                                functions.bulk_all_checked = False ' this changes after one entry, page is visually correct but databack is off


                                ' Adds here are not guarded by Contains, unlike the toggles above.
                                If dv.HSRelationship = Enums.eRelationship.Parent_Root Then
                                    functions.SessionsList(sess_local).checkedDevices.Add(dv.HSRef)
                                    If Not dv.HSAssociatedDevices Is Nothing AndAlso dv.HSAssociatedDevices.Count > 0 Then
                                        For Each ref As Integer In dv.HSAssociatedDevices
                                            functions.SessionsList(sess_local).checkedDevices.Add(ref)
                                        Next
                                    End If
                                Else
                                    functions.SessionsList(sess_local).checkedDevices.Add(dv.HSRef)
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception

                End Try
                Exit Select
            ' Copies every checked root or standalone device as a new device with a fresh ref, a "
            ' Copy" suffix, a blank interface and no associations. Each copy is registered in the
            ' device list, added to the database and recorded as a config change, in that order.
            ' Checked children are copied either with their copied root or, when their parent is
            ' not checked, on their own under the original parent.
            Case "bulk_copy"
                Try
                    For Each devRef As String In functions.SessionsList(sess_local).checkedDevices
                        ' Refs are read from the selection as strings and converted back to
                        ' integers for the lookup.
                        If devRef Is Nothing Then Continue For

                        Dim dv As Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(Convert.ToInt32(devRef))
                        If dv Is Nothing Then Continue For

                        ' targets the main device of dv
                        If dv.HSRelationship = Enums.eRelationship.Parent_Root Or dv.HSRelationship = Enums.eRelationship.Standalone Then
                            Global_Utils.WriteMon("MultiDevice Copy", "Source: " & Scheduler.Global_Utils.DeviceName(dv) & ", Destination location: " & "Copy", "")


                            Dim dv_new As New Classes.DeviceClass()
                            ' CopyDeviceClass fills dv_new from dv, and the ref is then replaced
                            ' so the copy cannot collide with the source.
                            CopyDeviceClass(dv_new, dv)
                            dv_new.HSRef = Scheduler.Global_Utils.GenDevRef()
                            dv_new.HSName &= " Copy"
                            dv_new.HSInterface = ""


                            ' The associations copied from the source are cleared so the new root
                            ' does not claim the source's children; only the copied children are
                            ' linked back below.
                            dv_new.HSAssociatedDevice_ClearAll() ' removes any associations
                            Scheduler.Global_Utils.DV_Request(Classes.DeviceList_Request.AddDevice, dv_new)

                            ' update the database with this change
                            AlvoTra.Database_Utils.DoDBConfigItem(Classes.DBDoWhat.Add, dv_new)

                            ' record the config change
                            SetConfigChangeEvent(Systems.EConfigChangeTarget.Device, 0, dv_new.HSRef, Systems.EConfigChangeAction.Added, "Device Added")


                            ' The relationship was copied from the source, so only copies of
                            ' parent roots take this branch, and standalone copies stop here.
                            If dv_new.HSRelationship = Enums.eRelationship.Parent_Root Then
                                ' also copy any child devices
                                For Each ref As Integer In dv.HSAssociatedDevices
                                    ' Only children that are themselves checked are copied, so
                                    ' unchecked children of a copied root are not duplicated.
                                    If functions.SessionsList(sess_local).checkedDevices.Contains(ref) Then
                                        Dim dv_c_new As New Classes.DeviceClass()
                                        Dim dv_c As Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(ref)
                                        If dv_c IsNot Nothing Then
                                            CopyDeviceClass(dv_c_new, dv_c)
                                            dv_c_new.HSRef = Scheduler.Global_Utils.GenDevRef()
                                            dv_c_new.HSInterface = ""
                                            ' Child copies keep the source name without the "
                                            ' Copy" suffix and are forced to Child before being
                                            ' linked.
                                            dv_c_new.HSRelationship = Enums.eRelationship.Child
                                            dv_c_new.HSAssociatedDevice_ClearAll() ' removes any associations
                                            ' and set parent_ref values for this child device.
                                            dv_c_new.HSAssociatedDevice_Add(dv_new.HSRef)
                                            dv_new.HSAssociatedDevice_Add(dv_c_new.HSRef)
                                            Scheduler.Global_Utils.DV_Request(Classes.DeviceList_Request.AddDevice, dv_c_new)
                                            AlvoTra.Database_Utils.DoDBConfigItem(Classes.DBDoWhat.Add, dv_c_new)
                                            SetConfigChangeEvent(Systems.EConfigChangeTarget.Device, 0, dv_c_new.HSRef, Systems.EConfigChangeAction.Added, "Device Added")
                                        End If
                                    End If
                                Next
                                ' The root was added before its children existed, so it is saved
                                ' again once all child refs have been added to its associations.
                                Global_Utils.SaveDevice(dv_new)
                            End If

                        ElseIf dv.HSRelationship = Enums.eRelationship.Child Then
                            ' A child whose single parent is also checked is skipped here, because
                            ' the parent's branch copies it and links it to the new root.
                            If dv.HSAssociatedDevices IsNot Nothing AndAlso dv.HSAssociatedDevices.Count = 1 AndAlso functions.SessionsList(sess_local).checkedDevices.Contains(dv.HSAssociatedDevices(0)) Then Continue For

                            Global_Utils.WriteMon("MultiDevice Copy", "Source: " & Scheduler.Global_Utils.DeviceName(dv) & ", Destination location: " & "Copy", "")

                            Dim dv_new As Classes.DeviceClass
                            dv_new = New Classes.DeviceClass()
                            ' Associations are kept this time, so the copy still points at the
                            ' original parent through HSAssociatedDevices(0).
                            CopyDeviceClass(dv_new, dv)
                            dv_new.HSRef = Scheduler.Global_Utils.GenDevRef()
                            dv_new.HSName &= " Copy"
                            dv_new.HSInterface = ""

                            ' The copy joins the original parent and is placed after the existing
                            ' children. Example: a parent with 3 children gives the copy
                            ' DisplayIndex 4, and the parent's association list then holds 4 refs.
                            Dim p_root As Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(dv_new.HSAssociatedDevices(0))
                            If p_root IsNot Nothing Then
                                dv_new.DisplayIndex = p_root.HSAssociatedDevices.Count + 1
                                p_root.HSAssociatedDevice_Add(dv_new.HSRef)
                            End If

                            Scheduler.Global_Utils.DV_Request(Classes.DeviceList_Request.AddDevice, dv_new)

                            ' update the database with this change
                            AlvoTra.Database_Utils.DoDBConfigItem(Classes.DBDoWhat.Add, dv_new)

                            ' record the config change
                            SetConfigChangeEvent(Systems.EConfigChangeTarget.Device, 0, dv_new.HSRef, Systems.EConfigChangeAction.Added, "Device Added")

                        End If
                    Next

                    ' The selection is cleared after copying so a following action does not act on
                    ' the same devices again; an exception skips this and leaves it in place.
                    functions.SessionsList(sess_local).checkedDevices.Clear()
                Catch ex As Exception
                    ' Copies made before the failure stay in place; only the message is written to
                    ' the console.
                    Console.WriteLine("Error copying device: " & ex.Message)
                End Try
                Exit Select

            ' Collects categories from checkbox fields named with the "bulk_category_" prefix
            ' whose value is "on" in any case. Substring(14) strips the 14-character prefix, so
            ' "bulk_category_Lights" gives "Lights". Each such category is then added to every
            ' checked device that still resolves to a device.
            Case "bulk_add_category"

                Try
                    Dim key As String
                    Dim s As String
                    Dim new_cat As New ArrayList()
                    Dim add_cats As New List(Of String)
                    For i As Integer = 0 To parts.Count - 1
                        key = parts.GetKey(i)
                        ' GetKey returns Nothing for values posted without a name, and those are
                        ' skipped.
                        If key Is Nothing Then Continue For

                        s = parts.Item(key).Trim()
                        If key.StartsWith("bulk_category_") And s.ToLower = "on" Then add_cats.Add(key.Substring(14))
                    Next

                    If add_cats.Count > 0 Then
                        ' the user is editing multiple devices
                        ' loop thru all the devices and add the user entered categories
                        For Each devRef As String In functions.SessionsList(sess_local).checkedDevices
                            ' Device list keys are "K" followed by the ref, so ref 42 is looked up
                            ' as "K42"; refs that give no device are skipped.
                            Dim dv_root As Classes.DeviceClass = Scheduler.Global_Lists.DeviceListSync.Item("K" & devRef)
                            If dv_root IsNot Nothing Then
                                For Each category As String In add_cats
                                    ' An empty name, as from a field named exactly with the
                                    ' prefix, is not added.
                                    If category <> "" Then gCategories.AddCategoryToDevice(dv_root.HSRef, category)
                                Next
                            End If
                        Next
                    End If
                Catch ex As Exception

                End Try
                Exit Select
            ' Same collection as bulk_add_category, but with the "bulk_category_remove_" prefix.
            ' Substring(21) strips those 21 characters, so "bulk_category_remove_Lights" gives
            ' "Lights".
            Case "bulk_remove_category"
                Try
                    Dim key As String
                    Dim s As String
                    Dim new_cat As New ArrayList()
                    Dim add_cats As New List(Of String)
                    For i As Integer = 0 To parts.Count - 1
                        key = parts.GetKey(i)
                        If key Is Nothing Then Continue For
                        s = parts.Item(key).Trim()
                        If key.StartsWith("bulk_category_remove_") And s.ToLower = "on" Then add_cats.Add(key.Substring(21))
                    Next

                    If add_cats.Count > 0 Then
                        ' the user is editing multiple devices
                        ' loop thru all the devices and remove the user entered categories
                        For Each devRef As String In functions.SessionsList(sess_local).checkedDevices
                            Dim dv_root As Classes.DeviceClass = Scheduler.Global_Lists.DeviceListSync.Item("K" & devRef)
                            If dv_root IsNot Nothing Then
                                For Each category As String In add_cats
                                    If category <> "" Then
                                        gCategories.AddCategoryToDevice(dv_root.HSRef, category) ' need to pass the add catgory or RemoveCate which  will toggle the category and remove the device from this page if the user wanted to keep the category
                                        gCategories.RemoveCategoryFromDevice(dv_root.HSRef, category)
                                    End If
                                Next
                            End If
                        Next
                    End If

                    ' since the devices are no longer the same kind we deselect all
                    functions.SessionsList(sess_local).checkedDevices.Clear()

                Catch ex As Exception

                End Try
                Exit Select
            ' Warns and returns without queuing a refresh when nothing is selected.
            Case "bulk_set_user_access"

                If functions.SessionsList(sess_local).checkedDevices.Count = 0 Then
                    pageCommands.Add("popwarningmessage", "No devices selected!")
                    Return
                End If


                ' take them from the UI and set them into the device's user access field
                Try

                    Dim key As String
                    Dim s As String
                    Dim new_access As New ArrayList()
                    Dim new_user_access As String

                    For i As Integer = 0 To parts.Count - 1
                        key = parts.GetKey(i)
                        If key Is Nothing Then Continue For

                        s = parts.Item(key).Trim()
                        ' Every key starting with "user_" becomes an access name after its
                        ' 5-character prefix is stripped, whatever its value. The "Any" check runs
                        ' after each key, so later names collapse too. Example: user_Admin,
                        ' user_Any, user_Guest leave just "Any".
                        If key.StartsWith("user_") Then new_access.Add(key.Substring(5))
                        If new_access.Contains("Any") Then
                            new_access.Clear()
                            new_access.Add("Any")
                        End If
                    Next

                    ' Names are joined with "|", so Admin and Guest give "Admin|Guest". No
                    ' matching keys give an empty string, which leaves every device unchanged.
                    new_user_access = String.Join("|", new_access.ToArray())

                    If new_user_access <> "" Then
                        For Each devRef As String In functions.SessionsList(sess_local).checkedDevices
                            Dim dv_root As Classes.DeviceClass = Scheduler.Global_Lists.DeviceListSync.Item("K" & devRef)
                            If dv_root IsNot Nothing Then
                                ' The whole access string is replaced, not merged with what the
                                ' device had.
                                dv_root.HSUserAccess = new_user_access
                                Global_Utils.SaveDevice(dv_root)
                            End If
                        Next
                    End If

                Catch ex As Exception
                    ' nothing to do
                End Try

                Exit Select
            ' Deletes each checked device. A parent root has its associated children deleted first
            ' and then itself. dBool records whether any deleted device had the VOICE_COMMAND bit,
            ' so the voice command rebuild runs at most once.
            Case "bulk_delete"
                ' delete all the checked devices
                Dim dBool As Boolean
                Dim deviceCounter As Integer
                Try
                    For Each devRef As String In functions.SessionsList(sess_local).checkedDevices
                        If devRef IsNot Nothing Then
                            Dim dv As Classes.DeviceClass = Scheduler.Global_Lists.DeviceListSync.Item("K" & devRef)
                            If dv Is Nothing Then
                                Continue For
                            End If

                            ' The bit is read before deletion, while the device object is still at
                            ' hand.
                            If (dv.Misc And Enums.dvMISC.VOICE_COMMAND) = Enums.dvMISC.VOICE_COMMAND Then dBool = True ' only create voice commands if one was deleted
                            If dv.HSRelationship = Enums.eRelationship.Parent_Root Then ' it's the master, so kill all children
                                For Each ref As Integer In dv.HSAssociatedDevices
                                    hsiface.DeleteDevice(Convert.ToInt32(ref))
                                Next
                            End If
                            hsiface.DeleteDevice(dv.HSRef)
                            deviceCounter += 1
                        End If
                    Next

                    ' If any deletion throws, the catch skips this rebuild.
                    If dBool Then gSpeech.CreateVoiceCommands() ' done once after the loop, VERY expensive process
                Catch ex As Exception

                End Try
                Exit Select
            ' Devices that already have VOICE_COMMAND are skipped, so only devices that change are
            ' logged and saved.
            Case "bulk_enable_voice"
                ' enable this device to be controlled by Local Voice
                For Each devRef As String In functions.SessionsList(sess_local).checkedDevices
                    Dim dv As Classes.DeviceClass = Scheduler.Global_Lists.DeviceListSync.Item("K" & devRef)
                    If dv Is Nothing Then Continue For

                    If (dv.Misc And Enums.dvMISC.VOICE_COMMAND) > 0 Then
                        ' already done, nothing to do
                        Continue For
                    Else
                        Global_Utils.WriteMon("MultiDevice Enable Local Voice Control", "Device: " & Scheduler.Global_Utils.DeviceName(dv) & " is enabled.", "")
                        dv.MISC_Set(Nothing, Enums.dvMISC.VOICE_COMMAND)
                        Global_Utils.SaveDevice(dv)
                    End If
                Next
                Exit Select
            ' Sets ALEXA together with VOICE_COMMAND. There is no already-set check, so every
            ' checked device is logged and saved each time.
            Case "bulk_enable_amazon_access"
                ' enable amazon access
                For Each devRef As String In functions.SessionsList(sess_local).checkedDevices
                    Dim dv As Classes.DeviceClass = Scheduler.Global_Lists.DeviceListSync.Item("K" & devRef)
                    If dv Is Nothing Then Continue For

                    Global_Utils.WriteMon("MultiDevice Enable Amazon Alexa Discovery", "Device: " & Scheduler.Global_Utils.DeviceName(dv) & " is enabled.", "")
                    dv.MISC_Set(Nothing, Enums.dvMISC.ALEXA)
                    dv.MISC_Set(Nothing, Enums.dvMISC.VOICE_COMMAND)
                    Global_Utils.SaveDevice(dv)
                Next
                Exit Select
            ' Clears only ALEXA; VOICE_COMMAND stays as it was.
            Case "bulk_disable_amazon_access"
                ' remove amazon access
                For Each devRef As String In functions.SessionsList(sess_local).checkedDevices
                    Dim dv As Classes.DeviceClass = Scheduler.Global_Lists.DeviceListSync.Item("K" & devRef)
                    If dv Is Nothing Then Continue For

                    Global_Utils.WriteMon("MultiDevice Disable Amazon Alexa Discovery", "Device: " & Scheduler.Global_Utils.DeviceName(dv) & " is disabled.", "")
                    dv.MISC_Clear(Nothing, Enums.dvMISC.ALEXA)
                    Global_Utils.SaveDevice(dv)
                Next
                Exit Select
            ' Like the Alexa case, GOOGLE is set together with VOICE_COMMAND, with no already-set
            ' check.
            Case "bulk_enable_google_access"
                ' enable google access
                For Each devRef As String In functions.SessionsList(sess_local).checkedDevices
                    Dim dv As Classes.DeviceClass = Scheduler.Global_Lists.DeviceListSync.Item("K" & devRef)
                    If dv Is Nothing Then Continue For

                    Global_Utils.WriteMon("MultiDevice Enable Google Home Discovery", "Device: " & Scheduler.Global_Utils.DeviceName(dv) & " is enabled.", "")
                    dv.MISC_Set(Nothing, Enums.dvMISC.GOOGLE)
                    dv.MISC_Set(Nothing, Enums.dvMISC.VOICE_COMMAND)
                    Global_Utils.SaveDevice(dv)
                Next
                Exit Select
            ' Clears the GOOGLE bit with a direct And Not on Misc and leaves VOICE_COMMAND set.
            Case "bulk_disable_google_access"
                ' remove google access
                For Each devRef As String In functions.SessionsList(sess_local).checkedDevices
                    Dim dv As Classes.DeviceClass = Scheduler.Global_Lists.DeviceListSync.Item("K" & devRef)
                    If dv Is Nothing Then Continue For

                    Global_Utils.WriteMon("MultiDevice Disable Google Home Discovery", "Device: " & Scheduler.Global_Utils.DeviceName(dv) & " is disabled.", "")
                    dv.Misc = dv.Misc And Not Enums.dvMISC.GOOGLE
                    Global_Utils.SaveDevice(dv)
                Next
                Exit Select
            ' Acts only on devices that have VOICE_COMMAND and then clears GOOGLE and ALEXA too. A
            ' device with GOOGLE or ALEXA set but no VOICE_COMMAND is left unchanged.
            Case "bulk_disable_voice"
                ' prevent this device from being controlled by Local Voice
                For Each devRef As String In functions.SessionsList(sess_local).checkedDevices
                    Dim dv As Classes.DeviceClass = Scheduler.Global_Lists.DeviceListSync.Item("K" & devRef)
                    If dv Is Nothing Then Continue For

                    If (dv.Misc And Enums.dvMISC.VOICE_COMMAND) > 0 Then
                        Global_Utils.WriteMon("MultiDevice Disable Local Voice Control (disables Google/Amazon discovery also)", "Device: " & Scheduler.Global_Utils.DeviceName(dv) & " is disable.", "")
                        dv.MISC_Clear(Nothing, Enums.dvMISC.VOICE_COMMAND)
                        dv.MISC_Clear(Nothing, Enums.dvMISC.GOOGLE)  ' also turn off google and amazon
                        dv.MISC_Clear(Nothing, Enums.dvMISC.ALEXA)
                        Global_Utils.SaveDevice(dv)
                    Else
                        ' already done, nothing to do
                        Continue For
                    End If
                Next
                Exit Select
            ' Setting SHOW_MOBILE is what this action treats as hiding from mobile;
            ' bulk_show_in_mobile clears it. Devices already in the target state are skipped
            ' without a log entry or save.
            Case "bulk_hide_from_mobile"
                'hide from mobile
                For Each devRef As String In functions.SessionsList(sess_local).checkedDevices
                    Dim dv As Classes.DeviceClass = Scheduler.Global_Lists.DeviceListSync.Item("K" & devRef)
                    If dv Is Nothing Then Continue For

                    If (dv.Misc And Enums.dvMISC.SHOW_MOBILE) > 0 Then
                        Continue For
                    Else
                        Global_Utils.WriteMon("MultiDevice Hide from Mobile", "Device: " & Scheduler.Global_Utils.DeviceName(dv) & " is being hidden from mobile views.", "")
                        dv.Misc = dv.Misc Or Enums.dvMISC.SHOW_MOBILE
                        Global_Utils.SaveDevice(dv)
                    End If
                Next
                Exit Select

            ' Only devices that have SHOW_MOBILE set are changed, logged and saved.
            Case "bulk_show_in_mobile"
                'show in mobile
                For Each devRef As String In functions.SessionsList(sess_local).checkedDevices
                    Dim dv As Classes.DeviceClass = Scheduler.Global_Lists.DeviceListSync.Item("K" & devRef)
                    If dv Is Nothing Then Continue For

                    If (dv.Misc And Enums.dvMISC.SHOW_MOBILE) > 0 Then
                        Global_Utils.WriteMon("MultiDevice Show in Mobile", "Device: " & Scheduler.Global_Utils.DeviceName(dv) & " is being shown in mobile views.", "")
                        dv.Misc = dv.Misc And Not (Enums.dvMISC.SHOW_MOBILE)
                        Global_Utils.SaveDevice(dv)
                    End If
                Next
                Exit Select

            ' Sets HIDDEN on devices that lack it; devices already hidden are skipped.
            Case "bulk_hide"
                ' hide from main
                For Each devRef As String In functions.SessionsList(sess_local).checkedDevices
                    Dim dv As Classes.DeviceClass = Scheduler.Global_Lists.DeviceListSync.Item("K" & devRef)
                    If dv Is Nothing Then Continue For

                    If (dv.Misc And Enums.dvMISC.HIDDEN) > 0 Then
                        Continue For
                    Else
                        Global_Utils.WriteMon("MultiDevice Hide", "Device: " & Scheduler.Global_Utils.DeviceName(dv) & " is being hidden.", "")
                        dv.Misc = dv.Misc Or Enums.dvMISC.HIDDEN
                        Global_Utils.SaveDevice(dv)
                    End If
                Next
                Exit Select
            ' Clears HIDDEN only where it is set, so untouched devices are not saved.
            Case "bulk_unhide"
                ' show from main
                For Each devRef As String In functions.SessionsList(sess_local).checkedDevices
                    Dim dv As Classes.DeviceClass = Scheduler.Global_Lists.DeviceListSync.Item("K" & devRef)
                    If dv Is Nothing Then Continue For

                    If (dv.Misc And Enums.dvMISC.HIDDEN) > 0 Then
                        Global_Utils.WriteMon("MultiDevice UnHide", "Device: " & Scheduler.Global_Utils.DeviceName(dv) & " is being unhidden.", "")
                        dv.Misc = dv.Misc And Not (Enums.dvMISC.HIDDEN)
                        Global_Utils.SaveDevice(dv)
                    Else
                        Continue For
                    End If
                Next
                Exit Select

            ' Clearing NO_LOG lets the device be logged; only devices that had the bit are saved.
            Case "bulk_disable_nolog"
                ' allow it to be logged
                For Each devRef As String In functions.SessionsList(sess_local).checkedDevices
                    Dim dv As Classes.DeviceClass = Scheduler.Global_Lists.DeviceListSync.Item("K" & devRef)
                    If dv Is Nothing Then Continue For

                    If (dv.Misc And Enums.dvMISC.NO_LOG) > 0 Then
                        Global_Utils.WriteMon("MultiDevice Disable No Log", "Device: " & Scheduler.Global_Utils.DeviceName(dv) & " is being set to log.", "")
                        dv.Misc = dv.Misc And Not (Enums.dvMISC.NO_LOG)
                        Global_Utils.SaveDevice(dv)
                    Else
                        Continue For
                    End If
                Next
                Exit Select
            ' Setting NO_LOG stops logging; devices that already have it are skipped.
            Case "bulk_enable_nolog"
                ' prevent it from being logged
                For Each devRef As String In functions.SessionsList(sess_local).checkedDevices
                    Dim dv As Classes.DeviceClass = Scheduler.Global_Lists.DeviceListSync.Item("K" & devRef)
                    If dv Is Nothing Then Continue For

                    If (dv.Misc And Enums.dvMISC.NO_LOG) > 0 Then
                        Continue For
                    Else
                        Global_Utils.WriteMon("MultiDevice Enable No Log", "Device: " & Scheduler.Global_Utils.DeviceName(dv) & " is being set to not log.", "")
                        dv.Misc = dv.Misc Or Enums.dvMISC.NO_LOG
                        Global_Utils.SaveDevice(dv)
                    End If
                Next
                Exit Select
            ' Clears PWR_FAIL on devices that have it, which removes them from the power fail
            ' handling.
            Case "bulk_disable_powerfail"
                ' take out of power fail list
                For Each devRef As String In functions.SessionsList(sess_local).checkedDevices
                    Dim dv As Classes.DeviceClass = Scheduler.Global_Lists.DeviceListSync.Item("K" & devRef)
                    If dv Is Nothing Then Continue For

                    If (dv.Misc And Enums.dvMISC.PWR_FAIL) > 0 Then
                        Global_Utils.WriteMon("MultiDevice Disable Powerfail", "Device: " & Scheduler.Global_Utils.DeviceName(dv) & " is being excluded from powerfail.", "")
                        dv.Misc = dv.Misc And Not (Enums.dvMISC.PWR_FAIL)
                        Global_Utils.SaveDevice(dv)
                    Else
                        Continue For
                    End If
                Next
                Exit Select
            ' Sets PWR_FAIL on devices that lack it.
            Case "bulk_enable_powerfail"
                ' add to power fail list
                For Each devRef As String In functions.SessionsList(sess_local).checkedDevices
                    Dim dv As Classes.DeviceClass = Scheduler.Global_Lists.DeviceListSync.Item("K" & devRef)
                    If dv Is Nothing Then Continue For

                    If (dv.Misc And Enums.dvMISC.PWR_FAIL) > 0 Then
                        Continue For
                    Else
                        Global_Utils.WriteMon("MultiDevice Enable Powerfail", "Device: " & Scheduler.Global_Utils.DeviceName(dv) & " is included in powerfail.", "")
                        dv.Misc = dv.Misc Or Enums.dvMISC.PWR_FAIL
                        Global_Utils.SaveDevice(dv)
                    End If
                Next
                Exit Select
            ' Clearing LAST_CHANGE_EVENT_ONSTATUSCHANGE makes last change update on both set and
            ' change, according to the log text; only devices that had the bit are saved.
            Case "bulk_disable_last_change_update"
                'remove  last change toggle (event when device is set or status changes)
                For Each devRef As String In functions.SessionsList(sess_local).checkedDevices
                    Dim dv As Classes.DeviceClass = Scheduler.Global_Lists.DeviceListSync.Item("K" & devRef)
                    If dv Is Nothing Then Continue For

                    If (dv.Misc And Enums.dvMISC.LAST_CHANGE_EVENT_ONSTATUSCHANGE) > 0 Then
                        Global_Utils.WriteMon("MultiDevice Disable Powerfail", "Device: " & Scheduler.Global_Utils.DeviceName(dv) & " last change updates on change or set.", "")
                        dv.Misc = dv.Misc And Not (Enums.dvMISC.LAST_CHANGE_EVENT_ONSTATUSCHANGE)
                        Global_Utils.SaveDevice(dv)
                    Else
                        Continue For
                    End If
                Next
                Exit Select
            ' Setting the bit limits last change updates to status changes; devices that already
            ' have it are skipped.
            Case "bulk_enable_last_change_update"
                'set  last change toggle (event when device status changes only)
                For Each devRef As String In functions.SessionsList(sess_local).checkedDevices
                    Dim dv As Classes.DeviceClass = Scheduler.Global_Lists.DeviceListSync.Item("K" & devRef)
                    If dv Is Nothing Then Continue For

                    If (dv.Misc And Enums.dvMISC.LAST_CHANGE_EVENT_ONSTATUSCHANGE) > 0 Then
                        Continue For
                    Else
                        Global_Utils.WriteMon("MultiDevice Enable Powerfail", "Device: " & Scheduler.Global_Utils.DeviceName(dv) & " last change updates on status change only.", "")
                        dv.Misc = dv.Misc Or Enums.dvMISC.LAST_CHANGE_EVENT_ONSTATUSCHANGE
                        Global_Utils.SaveDevice(dv)
                    End If
                Next
                Exit Select


            ' Runs only when the newloc1 field was posted. An empty value is still applied, which
            ' blanks the location. If the field is absent, nothing changes and the selection is
            ' kept, but the refresh is still queued.
            Case "bulk_change_loc1"
                ' change the location 1
                If parts("newloc1") IsNot Nothing Then
                    Dim newloc1 As String = parts("newloc1")
                    For Each devRef As String In functions.SessionsList(sess_local).checkedDevices
                        Dim dv As Classes.DeviceClass = Scheduler.Global_Lists.DeviceListSync.Item("K" & devRef)
                        If dv IsNot Nothing Then
                            ' The old and new values are logged before the overwrite, using the
                            ' configured location label.
                            Global_Utils.WriteMon("MultiDevice Move", "Old " & gLocLabel & ": " & dv.HSLocation & ", New " & gLocLabel & ": " & newloc1 & ", Device name is: " & dv.HSName, "")
                            dv.HSLocation = newloc1
                            Global_Utils.SaveDevice(dv)
                        End If
                    Next
                    ' The selection is cleared after a move so the moved devices are no longer
                    ' checked.
                    functions.SessionsList(sess_local).checkedDevices.Clear()
                End If
                Exit Select

            ' Same as bulk_change_loc1, but for the second location field and label.
            Case "bulk_change_loc2"
                ' change the location2
                If parts("newloc2") IsNot Nothing Then
                    Dim newloc2 As String = parts("newloc2")
                    For Each devRef As String In functions.SessionsList(sess_local).checkedDevices
                        Dim dv As Classes.DeviceClass = Scheduler.Global_Lists.DeviceListSync.Item("K" & devRef)
                        If dv IsNot Nothing Then
                            Global_Utils.WriteMon("MultiDevice Move", "Old " & gLocLabel2 & ": " & dv.HSLocation2 & ", New " & gLocLabel2 & ": " & newloc2 & ", Device name is: " & dv.HSName, "")

                            dv.HSLocation2 = newloc2
                            Global_Utils.SaveDevice(dv)
                        End If
                    Next
                    functions.SessionsList(sess_local).checkedDevices.Clear()
                End If
                Exit Select


            ' Adds checked devices as widgets to either a new dashboard named in new_dashboard or
            ' an existing one named in select_dashboard. A non-empty message from NewDashboard is
            ' treated as failure: it is shown as a warning and the call returns with no widgets
            ' added and no refresh.
            Case "bulk_add_to_dashboard"
                ' add selected devices to a dashboard
                Try

                    Dim dash_name As String = ""
                    If Not StringIsNullOrEmpty(parts("new_dashboard")) Then
                        ' A new dashboard will be added, then the widgets.
                        dash_name = parts("new_dashboard")
                        If Not StringIsNullOrEmpty(dash_name) Then
                            Dim msg = gDashboardManager.GetUserDashboards(GetUserID(functions.user)).NewDashboard(parts("new_dashboard"))
                            If msg <> "" Then
                                pageCommands.Add("popwarningmessage", msg)
                                Return
                            End If
                        End If

                    Else ' Add to existing dashboard
                        ' With no new name and no selection, dash_name stays empty and no widgets
                        ' are added.
                        If parts("select_dashboard") IsNot Nothing Then dash_name = parts("select_dashboard")
                    End If

                    If Not StringIsNullOrEmpty(dash_name) Then

                        For Each devRef As String In functions.SessionsList(sess_local).checkedDevices
                            Dim dv As Classes.DeviceClass = Scheduler.Global_Lists.DeviceListSync.Item("K" & devRef)
                            ' Only parent roots, standalone devices and devices whose relationship
                            ' is Not_Set get widgets; child devices are skipped.
                            If dv IsNot Nothing AndAlso (dv.HSRelationship = Enums.eRelationship.Parent_Root Or dv.HSRelationship = Enums.eRelationship.Standalone Or dv.HSRelationship = Enums.eRelationship.Not_Set) Then

                                Global_Utils.WriteMon("MultiDevice Add to Dashboard", "Dashboard: " & dash_name & ", Device name is: " & dv.HSName, "")
                                ' An empty widget id means no widget was created, and the display
                                ' settings below are skipped for that device.
                                Dim widgetId = AddDeviceToDashboardHelper(dv.HSRef.ToString, dash_name)

                                ' see which parts of the widget to show
                                If Not StringIsNullOrEmpty(widgetId) Then
                                    ' The widget is looked up in the same user's dashboards that
                                    ' the helper added it to.
                                    Dim w = gDashboardManager.GetUserDashboards(GetUserID(functions.user)).WidgetById(widgetId)
                                    ' Every display part is switched off first and then turned on
                                    ' only for the checkboxes posted as "on", so unchecked boxes,
                                    ' which are not posted, mean hidden.
                                    w.ShowName = False
                                    w.ShowLocation2 = False
                                    w.ShowLocation1 = False
                                    w.ShowFeatureBar = False
                                    If parts("show_feature_bar") = "on" Then
                                        w.ShowFeatureBar = True
                                    End If
                                    If parts("show_name") = "on" Then
                                        w.ShowName = True
                                    End If
                                    If parts("show_location2") = "on" Then
                                        w.ShowLocation2 = True
                                    End If
                                    If parts("show_location1") = "on" Then
                                        w.ShowLocation1 = True
                                    End If
                                End If

                            End If
                        Next
                    End If

                Catch ex As Exception

                End Try
                Exit Select

            ' Unknown actions have already had their checkboxes saved above, but they return
            ' without queuing a refresh.
            Case Else
                ' do nothing
                Return

        End Select

        ' Reached by every case that leaves through Exit Select, including ones whose work failed
        ' and was swallowed, so the page reloads to show the current state.
        pageCommands.Add("REFRESH", "TRUE")
    End Sub




End Class
End Namespace
