' Data items of the template functions (the pages read their fields through Scriban) and device status look-ups.
Namespace SyvoNia
Partial Module Global_UtilsHS4
    Partial Public Class functions

        ''' <summary>The device's status text ("" for no device).</summary>
        Public Shared Function status_text(ByVal ref As String) As String
            ' The If operator evaluates only the branch it picks, so d.status is never read when
            ' the look-up yields Nothing.
            Dim d As device = device_by_ref(ref)
            Return If(d Is Nothing, "", d.status)
        End Function

        ''' <summary>The device's status image ("" for no device).</summary>
        Public Shared Function status_image_file(ByVal ref As String) As String
            Dim d As device = device_by_ref(ref)
            Return If(d Is Nothing, "", d.status_image)
        End Function

        ''' <summary>
        ''' Name and Value start as "", so code that trims or compares them meets Nothing only if a
        ''' caller assigns it.
        ''' </summary>
        Public Class NameValue
            Public Name As String = ""
            Public Value As String = ""
            Public Selected As Boolean
        End Class

        ''' <summary>
        ''' The fields are set independently and nothing here normalizes them, so hours above 23 or
        ''' negative values are kept as given.
        ''' </summary>
        Public Class timespanvalues
            Public days As Integer
            Public hours As Integer
            Public minutes As Integer
            Public seconds As Integer
        End Class

        ''' <summary>
        ''' Each instance creates its own save_items list, so keys can be added at once and two
        ''' cards never share one list.
        ''' </summary>
        Public Class cards_list_item
            Public name As String = ""
            Public description As String = ""
            Public file As String = ""
            Public version As String = ""
            Public author As String = ""
            ' the setting keys a copy of the card keeps
            Public save_items As New List(Of String)
        End Class

        ''' <summary>
        ''' lifetime_ms is an Integer, so the longest lifetime it holds is 2147483647 ms, about 24.8
        ''' days.
        ''' </summary>
        Private Class download_cache_entry
            Public entry_time As DateTime
            Public lifetime_ms As Integer
            Public item As Object
        End Class

        Public Class port
            Public port_name As String = ""
            Public selected As Boolean
        End Class

        ''' <summary>
        ''' Strings start as "" and flags as False, so an item filled only in part reads as not
        ''' loaded, not included and with no update.
        ''' </summary>
        Public Class plug_item
            Public hs3index As Integer
            Public id As String = ""
            Public Name As String = ""
            Public Version As String = ""
            Public LoadedRemotely As Boolean
            Public Loaded As Boolean
            Public HasCOMPort As Boolean
            Public Included As Boolean
            Public License As String = ""
            Public Status As String = ""
            Public is_beta As Boolean
            Public hs3ulinekey As String = ""
            Public icon As String = ""
            Public UpdateAvailable As Boolean
            Public VersionAvailable As String = ""
            Public BetaUpdateAvailable As Boolean
            Public BetaVersionAvailable As String = ""
            Public supports_multiple_instances As Boolean
            Public instance_name As String = ""
            Public instance_single_exe As Boolean
        End Class

        Public Class evgroupitem
            Public id As String = ""
            Public name As String = ""
            ''' <summary>
            ''' The list is created per instance, so a new group has an empty event list rather than
            ''' Nothing.
            ''' </summary>
            Public events As New List(Of Scheduler.Classes.EventClass)
        End Class

        ''' <summary>
        ''' As a Structure it is copied on assignment, so each copy carries its own evref.
        ''' </summary>
        Private Structure thread_parms
            Public evref As Integer
        End Structure

        ''' <summary>
        ''' Numbering starts at 1, so a default value of 0 matches no member.
        ''' </summary>
        Public Enum search_result_type
            device_ref = 1
            device_name = 2
            device_location = 3
            device_location2 = 4
            device_category = 5
            events = 6
            event_group = 7
            event_group_global_actions = 8
            event_group_global_conditions = 9
            counter = 10
            timer = 11
        End Enum

        ''' <summary>
        ''' none is 0, so an unset value reads as none.
        ''' </summary>
        Public Enum search_result_sub_type
            none = 0
            event_reference_trigger = 1
            event_reference_action = 2
        End Enum

        ''' <summary>
        ''' Ascending modes are even and descending odd, so value \ 2 gives the field and value Mod
        ''' 2 the direction; 7 gives field 3, last change, descending.
        ''' </summary>
        Public Enum sort_mode
            sort_on_device_asc = 0
            sort_on_device_dec = 1
            sort_on_location_asc = 2
            sort_on_location_dec = 3
            sort_on_location2_asc = 4
            sort_on_location2_dec = 5
            sort_on_last_change_asc = 6
            sort_on_last_change_dec = 7
        End Enum
    End Class
End Module
End Namespace
