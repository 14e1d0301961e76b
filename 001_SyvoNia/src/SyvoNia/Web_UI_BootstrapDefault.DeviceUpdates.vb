' Renders the device page's main and filter HTML templates from the program's html\includes
' folder, and adds each result to divToUpdate under a fixed element key for a partial page update.
Imports System.IO
Imports System.Web
Imports HomeSeerAPI
Imports HSCF
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu

Namespace SyvoNia
Partial Public Class Web_UI_BootstrapDefault
    Inherits clsPageBuilder

#Region "Partial Page Updates"

    Private Sub UpdateDevicesMain(ByRef state As StateObject, querystring As String)
        Dim sData As String = ""
        ' Any failure, such as a missing template file, is swallowed, so divToUpdate gets no entry
        ' under this key.
        Try

            sData = gWebServer.TemplateFile(state, File.ReadAllText(Scheduler.Global_Utils.FixPath(gExePath & "\html\includes\devices_main.html")), querystring, "")

            divToUpdate.Add("devices-main-html", sData)
        Catch ex As Exception

        End Try

    End Sub

    Private Sub UpdateDevicesFilters(ByRef state As StateObject, querystring As String)
        Dim sData As String = ""
        Try

            ' This follows the same steps as UpdateDevicesMain, but uses the filters template and
            ' the "devices-filters-html" key.
            sData = gWebServer.TemplateFile(state, File.ReadAllText(Scheduler.Global_Utils.FixPath(gExePath & "\html\includes\devices_filters.html")), querystring, "")

            divToUpdate.Add("devices-filters-html", sData)
        Catch ex As Exception

        End Try

    End Sub

#End Region


End Class
End Namespace
