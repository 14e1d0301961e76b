' Holds the shared state of the functions helper class, along with the two data classes device and
' child that carry a device's display data and its features. The class cannot be created or
' inherited, so everything in it is used through Shared members, and each field is a single copy
' seen by every caller. Three helpers are shown: one runs a script through the scheduler's trigger
' call, one picks the active style sheet, and one lists the available style sheets in the html
' folder. The remaining fields hold caches, session and filter data, edit state, camera
' recordings, updater postback data and a download cache.
Imports System.Drawing
Imports System.IO
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports HomeSeerAPI
Imports Scheduler

Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Identification
Imports System.Data.SQLite

Namespace SyvoNia
Partial Module Global_UtilsHS4
    Partial Public NotInheritable Class functions
        Public Shared filename As String = ""



        ''' <summary>
        ''' The private constructor, together with NotInheritable, leaves only the Shared members
        ''' usable.
        ''' </summary>
        Private Sub New()
        End Sub

#Region "Plugin functions"

        ''' <summary>
        ''' Passes the caller's script, procedure, parameters and the wait and single-instance flags
        ''' to Trigger.TriggerRunScript, with fixed values for the other arguments. An exception is
        ''' logged as an error and Nothing is returned, so a failure looks the same as a script that
        ''' returned Nothing.
        ''' </summary>
        Public Shared Function run_script_function(script As String, proc As String, params As Object, wait As Boolean, SingleInstance As Boolean) As Object

            Try
                Return Trigger.TriggerRunScript(script, SingleInstance, 1, "", wait, "", "", -1, proc, params, 0, True)
            Catch ex As Exception
                WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Error, "HomeSeer", "Error with HTML tag run_script_function: " & ex.Message)
            End Try
            Return Nothing
        End Function

        Public Shared Function get_style_sheet() As String
            Try
                ' Or evaluates both sides, so the path check runs even when the name is empty. For
                ' example, if gStyleSheetFile is "style2.css" and html\style2.css is missing, the
                ' global is overwritten with "style.css", and later calls keep that value.
                If gStyleSheetFile = "" Or Not IO.File.Exists(FixPath(gExePath & "\html\" & gStyleSheetFile)) Then
                    gStyleSheetFile = "style.css"
                End If
                Return gStyleSheetFile
            Catch ex As Exception
            End Try
            ' Reached only when an exception is thrown above.
            Return Nothing
        End Function


        Public Shared Function stylesheetlist() As List(Of String)
            Dim sslist As New List(Of String)
            Try

                Dim DirInfo As New System.IO.DirectoryInfo(FixPath(gExePath & "\html"))
                Dim Files() As System.IO.FileInfo
                Dim file As System.IO.FileInfo

                ' The pattern matches style.css itself as well as names such as style-dark.css,
                ' and only the file names are kept, without their folder. If the folder is
                ' missing, the exception is swallowed and the empty list is returned.
                Files = DirInfo.GetFiles("style*.css")

                For Each file In Files
                    sslist.Add(file.Name)
                Next

            Catch ex As Exception

            End Try
            Return sslist

        End Function


#End Region


#Region "Functions related to caches of data"


        Private Shared DevicesInEventsCache As New Dictionary(Of Integer, List(Of event_cache_item))
        ''' <summary>
        ''' Starts True, so the cache is marked as needing a build before its first use.
        ''' </summary>
        Public Shared DeviceInEventsCacheNeedsRebuild As Boolean = True
        Private Shared CacheIsBuilding As Boolean

#End Region


#Region "functions related to session persistence"



        ''' <summary>
        ''' Concurrent dictionaries keyed by string allow reads and writes from several threads
        ''' without an outside lock.
        ''' </summary>
        Public Shared SessionsList As New Concurrent.ConcurrentDictionary(Of String, SessionItem)

        Public Shared FiltersList As New Concurrent.ConcurrentDictionary(Of String, filterssave)


#End Region

#Region "functions related to session persistence - sessions"

        Public Shared current_session As String = ""

        Private Shared _session As Integer

        Public Shared search_results As New List(Of search_result_item)

        Public Shared bulk_all_checked As Boolean


#End Region


#Region "Functions and subs related to error handling and logging"


#End Region

#Region "Functions and subs related to pages"


        Friend Shared Property edit_pair_ref As Integer

        Friend Shared Property edit_vgpair_ref As Integer

        Friend Shared Property edit_pair_index As Integer

        Friend Shared Property pair_expanded_ref As Integer


#End Region

#Region "functionalities related to cameras"



        Public Shared _video_to_play As String = ""

        Private Shared recordings As List(Of VELBEVAN.FoscamFinder.FileDesc)

#End Region


#Region "functionalities related to the event log"


        Private Shared EndIndex As Integer


#End Region


#Region "functionalities related to the update browser"


        Public Shared last_updater_download_time As DateTime

        Private Shared _queries As New Dictionary(Of String, String)

        Private Shared _postback_data As String

        Public Shared _postback_name_values As HomeSeerAPI.Pair()


#End Region

#Region "Functions related to User Management"


        Private Shared EventConfiguredCache As New Dictionary(Of Integer, Boolean)


#End Region

#Region "Functions Related to download management"

        Private Shared Property restore_date_selected As String

        ''' <summary>
        ''' Starts one day before the class is first used, so any check of the time since the last
        ''' request sees a day-old value until a request is recorded.
        ''' </summary>
        Private Shared last_request As DateTime = Now.AddDays(-1)


        Private Shared download_cache As New Dictionary(Of String, download_cache_entry)
        ''' <summary>
        ''' Named as the lock for download_cache, which is a plain Dictionary and not safe for
        ''' concurrent writes.
        ''' </summary>
        Shared download_cache_lock As New Object


#End Region

    End Class


    ''' <summary>
    ''' Carries one device for display, with its features in children. A last_change of
    ''' DateTime.MinValue means no change time has been set. DisplayPriority starts as an empty
    ''' list, while DisplayPriorityTemp starts as Nothing.
    ''' </summary>
    Public Class device
        Public Property ref As Integer
        Public Property full_name As String = ""
        Public Property name As String = ""
        Public Property location As String = ""
        Public Property location2 As String = ""
        Public Property status As String = ""
        Public Property status_short As String = ""
        Public Property status_image As String = ""
        Public Property status_suffix As String = ""
        Public Property children As New List(Of child)
        Public Property child_count As Integer
        Public Property primary_ref As Integer
        Public Property device_api As EApiType
        Public Property device_type As Integer
        Public Property edevice_type As EDeviceType
        Public Property device_sub_type As Integer
        Public Property filter_match_root As Boolean
        Public Property marked_hidden As Boolean
        Public Property version As Double
        Public Property last_change As DateTime = DateTime.MinValue
        Public Property DisplayPriority As New List(Of Scheduler.Classes.Model.Devices.FeatureDisplayPriorityCard)
        Public Property DisplayPriorityTemp As List(Of Scheduler.Classes.Model.Devices.FeatureDisplayPriorityCard)
        Public Property DisplayPriorityCount As Integer
        Public Property has_controls As Boolean
    End Class

    ''' <summary>
    ''' Carries one feature of a device for display, with its own status strings, its type
    ''' information and its position in the display order.
    ''' </summary>
    Public Class child
        Public Property ref As Integer
        Public Property full_name As String = ""
        Public Property name As String = ""
        Public Property location As String = ""
        Public Property location2 As String = ""
        Public Property name_short As String = ""
        Public Property status As String = ""
        Public Property status_short As String = ""
        Public Property status_image As String = ""
        Public Property status_suffix As String = ""
        Public Property has_controls As Boolean
        Public Property device_api As HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI
        Public Property device_type As Integer
        Public Property edevice_type As EDeviceType
        Public Property device_sub_type As Integer
        ''' <summary>
        ''' Starts as Nothing until assigned, unlike the string properties, which default to empty
        ''' strings.
        ''' </summary>
        Public Property vspairs As HomeSeerAPI.VSVGPairs.VSPair()
        Public Property filter_match_child As Boolean
        Public Property marked_hidden As Boolean
        Public Property version As Double
        Public Property last_change As DateTime = DateTime.MinValue
        Public Property display_type As Scheduler.Classes.Model.Devices.PriorityDisplayType
        Public Property display_index As Integer
    End Class


End Module
End Namespace
