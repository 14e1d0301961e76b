' Applies posted settings for the current user's dashboard cards and for notifications.
' HandleCardCommonSettings applies a card's size, border and background fields and can move the
' card to another dashboard. When asked, it calls CopyAppearanceSettings to spread the border and
' background look to the other cards there. It rolls the card back if a field fails to parse, and
' sets need_page_refresh when anything changed. CopyDisplaySettingsToAllCards spreads device text
' settings, or a custom card's listed saved values, to matching cards and then saves the
' dashboards. NotificationPost and SetClearDvMisc turn posted form fields into notification
' actions and device misc flags.
Imports System.IO
Imports System.Web
Imports HomeSeerAPI
Imports HomeSeerAPI.Constants
Imports HomeSeerUtil
Imports HomeSeerUtil.Logger
Imports HomeSeerAPI.Experimental
Imports HomeSeerMobile.Model.Dashboards
Imports HomeSeerMobile.Model.Dashboards.Widgets
Imports HomeSeerUtil.Models.Auth
Imports Scheduler
Imports Scheduler.Classes
Imports Scheduler.Web_UI_Util
Imports BlockSpecs = Scheduler.PageBuilderAndMenu.clsPageBuilder.clsJQueryJSDropDownList.BlockSpecs
Imports Hs = Scheduler.Web_UI_Util.JavascriptHelpers
Imports Newtonsoft.Json
Imports HomeSeer.PluginSdk.Logging
Imports Microsoft.VisualBasic.CompilerServices
Imports SyvoNia.Global_UtilsHS4.functions


Namespace SyvoNia
Partial Public Class Web_UI_BootstrapDefault
    Inherits PageBuilderAndMenu.clsPageBuilder

	''' <summary>
	''' Copies border color, radius and size, background color and opacity from the source card to
	''' every other card on the destination dashboard; width, height and background image stay as
	''' they are, and SaveDashboards is not called here. Errors are only logged.
	''' </summary>
	Private Sub CopyAppearanceSettings(src_widget_id As String, dest_dashboard_id As String)

		Dim dashMgr As DashboardManager.UserDashboards

		Try
			Dim user_id = GetUserID(user)
			dashMgr = gDashboardManager.GetUserDashboards(user_id)
			Dim selected_dashboard_widgets As List(Of Widget) = dashMgr.WidgetsForDashboard(dest_dashboard_id)
			Dim selected_widget = dashMgr.WidgetById(src_widget_id)
			For Each widget As Widget In selected_dashboard_widgets
				If widget.Id <> src_widget_id Then
					widget.BorderColor = selected_widget.BorderColor
					widget.BorderRadius = selected_widget.BorderRadius
					widget.BackgroundColor = selected_widget.BackgroundColor
					widget.BorderSize = selected_widget.BorderSize
					widget.BackgroundOpacity = selected_widget.BackgroundOpacity
				End If
			Next
		Catch ex As Exception
			WriteMon(ELogType.Error, "HomeSeer", "Error copying dashboard card appearance settings to other cards: " & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Starts with an empty cards_list_item, so if no definition matches, its save_items decides
	''' which custom values may be copied.
	''' </summary>
	Private Sub CopyDisplaySettingsToAllCards(source_widget As Widget)
		Try
			Dim source_card_def = New cards_list_item
			Dim cards = custom_cards_list()
			For Each i In cards
				' File names are compared without folders, so a CardFile of "cards\x.html" matches
				' a definition file "x.html"; if several match, the last one wins.
				If i.file = Path.GetFileName(source_widget.CardFile) Then
					source_card_def = i
				End If
			Next


			Dim dashMgr As DashboardManager.UserDashboards
			Dim user_id = GetUserID(user)
			dashMgr = gDashboardManager.GetUserDashboards(user_id)
			'save the list of widgets for the dashboard
			Dim selected_dashboard_widgets As List(Of Widget) = dashMgr.WidgetsForDashboard(source_widget.DashboardId)
			' Only device cards receive settings from a device card; sizes, colors and show flags
			' are copied together.
			Select Case source_widget.Type
				Case EWidgetType.Device
					Dim w_device As DeviceWidget = CType(source_widget, DeviceWidget)
					For Each widget As Widget In selected_dashboard_widgets
						If widget.Type = EWidgetType.Device And widget.Id <> source_widget.Id Then
							Dim dw As DeviceWidget = CType(widget, DeviceWidget)

							dw.NameColor = w_device.NameColor
							dw.NameSize = w_device.NameSize
							dw.LocationSize = w_device.LocationSize
							dw.LocationColor = w_device.LocationColor
							dw.FeatureNameColor = w_device.FeatureNameColor
							dw.FeatureNameSize = w_device.FeatureNameSize
							dw.FeatureStatusColor = w_device.FeatureStatusColor
							dw.FeatureStatusSize = w_device.FeatureStatusSize
							dw.LastChangeColor = w_device.LastChangeColor
							dw.LastChangeSize = w_device.LastChangeSize

							dw.ShowName = w_device.ShowName
							dw.ShowLocation1 = w_device.ShowLocation1
							dw.ShowLocation2 = w_device.ShowLocation2
							dw.ShowFeatureBar = w_device.ShowFeatureBar

						End If
					Next
				' Audio, Ping and Presence cards copy nothing, but the dashboards are still saved
				' below.
				Case EWidgetType.Audio
				Case EWidgetType.Ping
				Case EWidgetType.Presence
				Case EWidgetType.Custom
					Dim w_cust As CustomWidget = CType(source_widget, CustomWidget)
					For Each widget As Widget In selected_dashboard_widgets
						' Only custom cards built from the same card file receive values, so they
						' share the same set of saved keys.
						If widget.Type = EWidgetType.Custom And widget.Id <> source_widget.Id And widget.CardFile = w_cust.CardFile Then
							Dim cw As CustomWidget = CType(widget, CustomWidget)

							'copy just saved values
							Dim w_cust_values = w_cust.GetSavedValues()
							For Each sv In w_cust_values
								' A key is copied only if the card definition lists it in
								' save_items, and an empty source value never overwrites the
								' target's own value.
								If source_card_def.save_items.Contains(sv.Key) Then
									If Not StringIsNullOrEmpty(sv.Value) Then
										cw.SaveSavedValue(sv.Key, sv.Value)
									End If
								End If
							Next
						End If
					Next
			End Select

			' One save persists all the changes made in the loops above.
			dashMgr.SaveDashboards()
		Catch ex As Exception
			' Failures here go to the console rather than to the monitor log.
			Console.WriteLine("Error copying card display settings to all cards: " & ex.Message)
		End Try
	End Sub

	Friend Class SettingsPostData
		Public plugid As String
		Public devRef As Integer
		Public buttonId As String
		Public changes As JuiViewChange()
	End Class

	''' <summary>
	''' Serialized with the JSON names "tag" and "id"; both default to empty strings.
	''' </summary>
	Private Class chip
		<JsonProperty("tag")>
		Public tag As String = ""

		<JsonProperty("id")>
		Public id As String = ""
	End Class

	Private Class chips
		Public allchips As List(Of chip)
	End Class

	Private Class refsList
		Public refs As New List(Of refItem)
	End Class

	Private Class refItem
		Public ref As String = ""
		Public value As String = ""
	End Class

	''' <summary>
	''' Numbering starts at 1, so an unset value of 0 matches no member.
	''' </summary>
	Private Enum UserAddError
		USER_ADD_OK = 1
		USER_EXISTS = 2
		USER_ADD_FAIL = 3
	End Enum

	''' <summary>
	''' need_page_refresh is only ever set to True here, so a True set earlier by the caller is
	''' kept.
	''' </summary>
	Private Sub HandleCardCommonSettings(widget As Widget, ByRef need_page_refresh As Boolean, ByRef parts As Collections.Specialized.NameValueCollection)
		Dim ow, oh, obs As Integer
		Dim oborr, obcol, obscol, obsc, oso, ob_opa As String
		Try
			Try
				' Any error in reassignment, such as an unknown dashboard name, is swallowed by
				' this inner Try, and the other settings are still applied.
				Dim reassign_to_dashboard = parts("dashboard_reassign")
				If Not StringIsNullOrEmpty(reassign_to_dashboard) Then
					Dim dashMgr = gDashboardManager.GetUserDashboards(GetUserID(user))
					Dim dest_dashboard_id = dashMgr.GetDashboardByName(reassign_to_dashboard).Id
					If widget.DashboardId <> dest_dashboard_id Then
						widget.DashboardId = dest_dashboard_id
						need_page_refresh = True
					End If
				End If
			Catch ex As Exception
			End Try
			'stash old settings
			ow = widget.Width
			oh = widget.Height
			obs = widget.BorderSize
			oborr = widget.BorderRadius
			obcol = widget.BorderColor
			obscol = widget.BackgroundColor
			obsc = widget.BackgroundImage
			oso = widget.StretchBackground
			ob_opa = widget.BackgroundOpacity
			' An absent field converts to 0. Non-numeric text throws, and the outer catch then
			' restores the stashed settings.
			widget.Width = Convert.ToInt32(parts("width"))
			widget.Height = Convert.ToInt32(parts("height"))
			widget.BorderSize = Convert.ToInt32(parts("border_size"))
			widget.BorderRadius = parts("border_radius")
			widget.BorderColor = parts("border_color")
			widget.BackgroundColor = parts("background_color")
			widget.BackgroundImage = parts("background_image")
			widget.BackgroundOpacity = parts("background_opacity")
			' Backslashes become forward slashes, so "images\bg.png" is stored as "images/bg.png".
			If Not widget.BackgroundImage = "" Then
				widget.BackgroundImage = widget.BackgroundImage.Replace("\", "/")
			End If
			' A checkbox field counts only when it is "on"; an absent field turns stretching off.
			widget.StretchBackground = False
			If parts("stretch_background") = "on" Then
				widget.StretchBackground = True
			End If
			' Any field that differs from its stashed value requests a page refresh.
			If widget.BorderSize <> obs Or widget.Width <> ow Or widget.Height <> oh Or widget.BorderRadius <> oborr Or widget.BorderColor <> obcol Or widget.BackgroundColor <> obscol Or widget.BackgroundImage <> obsc Or widget.StretchBackground <> oso Or widget.BackgroundOpacity <> ob_opa Then
				need_page_refresh = True
			End If

			If parts("copy_format") = "on" Then
				' This uses DashboardId after any reassignment above, so the look is copied to the
				' card's new dashboard.
				CopyAppearanceSettings(widget.Id, widget.DashboardId)
				need_page_refresh = True
			End If
		Catch ex As Exception
			widget.Width = ow
			widget.Height = oh
			widget.BorderSize = obs
			widget.BorderRadius = oborr
			widget.BorderColor = obcol
			widget.BackgroundColor = obscol
			widget.BackgroundImage = obsc
			' oso holds the Boolean as text, so a stashed True is "True" and CBool turns it back
			' into True.
			widget.StretchBackground = CBool(oso)
			widget.BackgroundOpacity = ob_opa
			WriteMon(ELogType.Error, "HomeSeer", "Error saving dashboard card settings: " & ex.Message)
		End Try

	End Sub

	''' <summary>
	''' Any action not listed below, or a missing one, changes nothing, but a page refresh is still
	''' requested.
	''' </summary>
	Private Sub NotificationPost(ByRef state As StateObject, querystring As String)
		Dim parts As Collections.Specialized.NameValueCollection = Nothing

		parts = HttpUtility.ParseQueryString(querystring)

		Select Case parts("action")
			Case "mark_all_read"
				gNotificationManager.MarkAllRead()
			Case "mark_read"
				' Marks the single notification named by the posted guid field.
				gNotificationManager.MarkRead(parts("guid"))
			Case "show_read"
				gNotificationManager.ShowingRead = True
			Case "show_unread"
				gNotificationManager.ShowingRead = False
		End Select
		pageCommands.Add("REFRESH", "TRUE")
	End Sub

	''' <summary>
	''' The form field name is "dvmisc_" plus the bit's number, for example "dvmisc_4" for bit 4.
	''' Any non-empty value sets the flag and an absent or empty one clears it. Each flag is changed
	''' only when its current state differs, and errors are ignored.
	''' </summary>
	Private Sub SetClearDvMisc(ByRef dv As DeviceClass, bit As Integer, ByRef parts As Collections.Specialized.NameValueCollection)
		Try
			If Not StringIsNullOrEmpty(parts("dvmisc_" & bit.ToString)) Then
				If Not dv.dvMISC_Check(CType(bit, Enums.dvMISC)) Then dv.dvMISC_Set(CType(bit, Enums.dvMISC))
			Else
				If dv.dvMISC_Check(CType(bit, Enums.dvMISC)) Then dv.dvMISC_Clear(CType(bit, Enums.dvMISC))
			End If
		Catch ex As Exception

		End Try
	End Sub

End Class
End Namespace
