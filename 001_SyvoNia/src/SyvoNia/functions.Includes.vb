' Shared helpers for the plugin's web pages and Scriban templates. Init restores per-user event
' filters from Data\filters_save.json into FiltersList and makes sure the current user has an
' entry. The device helpers resolve a string ref to a DeviceClass and return a value, name,
' category list, misc flag or property, and most of them return an empty or zero result instead of
' throwing. includefile, parse_text and includefileparms render templates with this class imported
' as globals, so a template can call these same helpers, including the include functions
' themselves. html_file_path keeps included names inside the html folder, and the two sort
' functions order a device's pairs or status controls by building string keys and sorting them
' with NumericComparerLocal.
Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.Classes
Imports Newtonsoft.Json
Imports System.Web
Imports System.Reflection
Imports System.Collections.Concurrent
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports Scriban
Imports Scriban.Runtime
Imports HomeSeer.PluginSdk.Logging

Namespace SyvoNia
Partial Module Global_UtilsHS4

    Partial Public NotInheritable Class functions

        ''' <summary>
        ''' Initialized is set before loading, so it is True even when the file is missing or
        ''' corrupt. A missing file, empty text or a null deserialization result leaves FiltersList
        ''' unchanged, and a load exception is only logged.
        ''' </summary>
        Public Shared Sub Init()
            Initialized = True


            Try
                Dim fname As String = FixPath(String.Concat(gExePath, "\Data\filters_save.json"))
                If System.IO.File.Exists(fname) Then
                    Dim jtext As String = System.IO.File.ReadAllText(fname)
                    If Not StringIsNullOrEmpty(jtext) Then
                        Dim settings As New JsonSerializerSettings()
                        ' TypeNameHandling.Auto lets the saved JSON carry type hints for members
                        ' whose declared type differs from the stored object's type, so those
                        ' objects deserialize back to their concrete types.
                        settings.TypeNameHandling = TypeNameHandling.Auto
                        Dim filters_save As ConcurrentDictionary(Of String, filterssave) = JsonConvert.DeserializeObject(Of ConcurrentDictionary(Of String, filterssave))(jtext, settings)
                        If filters_save IsNot Nothing Then
                            FiltersList = filters_save
                        Else
                            WriteMon(ELogType.Debug, "HomeSeer", $"Deserializing content of filters_save.json returned null")
                        End If
                    End If

                End If
            Catch ex As Exception
                Global_Utils.WriteMon(ELogType.Error, "HomeSeer", $"Exception while loading filters from filters_save.json - message  {ex.Message}")
            End Try

            ' Guarantees an entry keyed by the current user, so later lookups by user find one
            ' even on a first run. TryAdd does nothing if the key appeared in the meantime, and
            ' any failure here is silently ignored.
            Try
                If Not FiltersList.ContainsKey(user) Then
                    Dim newone As New filterssave
                    newone.user = user
                    FiltersList.TryAdd(user, newone)
                End If

            Catch ex As Exception

            End Try
        End Sub
        ''' <summary>
        ''' Clears the referencing-device and group selections of every stored filter but keeps the
        ''' per-user entries themselves. An exception stops the loop partway and is swallowed.
        ''' </summary>
        Public Shared Sub ResetAllEventFilters()
            Try
                For Each f As filterssave In FiltersList.Values
                    f.selected_referencing_devices.Clear()
                    f.selected_group_filter.Clear()
                Next
            Catch ex As Exception

            End Try

        End Sub
        ''' <summary>
        ''' ref is converted to Int32 before the lookup. A non-numeric ref throws, is caught, and
        ''' yields an empty list, the same result as a device with no categories.
        ''' </summary>
        Public Shared Function categories(ref As String) As List(Of String)
            Dim colcats As New List(Of String)
            Try
                Dim cats() As String = gCategories.GetCategoriesForDevice(Convert.ToInt32(ref))
                If cats Is Nothing Then Return colcats
                For Each catstr In cats
                    colcats.Add(catstr)
                Next
                Return colcats
            Catch ex As Exception

            End Try


            Return colcats
        End Function
        ''' <summary>
        ''' Copies every known category into a new list; a null array or an exception yields an
        ''' empty list instead.
        ''' </summary>
        Public Shared Function allcategories() As List(Of String)
            Dim colcats As New List(Of String)
            Try
                Dim categories() As String = gCategories.GetAllCategories()
                If categories Is Nothing Then Return colcats
                For Each catstr In categories
                    colcats.Add(catstr)
                Next
                Return colcats
            Catch ex As Exception

            End Try


            Return colcats
        End Function
        ''' <summary>
        ''' Looks through the features listed in the parent's HSAssociatedDevices and returns the
        ''' DisplayType of the first one whose DisplayIndex equals index. If no feature matches, the
        ''' device is missing, or a feature ref does not resolve and throws, the result is Nothing,
        ''' the type's default.
        ''' </summary>
        Public Shared Function device_display_priority_by_index(ref As String, ByVal index As Integer) As Classes.Model.Devices.PriorityDisplayType
            Try
                Dim dev As DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(ref)
                If dev IsNot Nothing Then
                    If dev.HSAssociatedDevices IsNot Nothing AndAlso dev.HSAssociatedDevices.Count > 0 Then
                        For Each featref In dev.HSAssociatedDevices
                            Dim feat As Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(featref)
                            If feat.DisplayIndex = index Then
                                Return feat.DisplayType
                            End If
                        Next
                    End If

                End If
            Catch ex As Exception

            End Try
            Return Nothing
        End Function
        ''' <summary>
        ''' Works like device_display_priority_by_index but matches the feature by its HSRef instead
        ''' of its display index. A miss or any exception gives Nothing.
        ''' </summary>
        Public Shared Function device_display_priority_by_feature(ref As String, ByVal featureref As String) As Classes.Model.Devices.PriorityDisplayType
            Try
                Dim dev As DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(ref)
                If dev IsNot Nothing Then
                    If dev.HSAssociatedDevices IsNot Nothing AndAlso dev.HSAssociatedDevices.Count > 0 Then
                        For Each featref In dev.HSAssociatedDevices
                            Dim feat As Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(featref)
                            If feat.HSRef = featureref Then
                                Return feat.DisplayType
                            End If
                        Next
                    End If

                End If
            Catch ex As Exception

            End Try
            Return Nothing
        End Function
        ''' <summary>
        ''' A missing device and an exception both return 0.0, so a caller cannot tell them apart
        ''' from a device whose real value is zero.
        ''' </summary>
        Public Shared Function device_value(ref As String) As Double
            Try
                Dim dev As DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(Convert.ToInt32(ref))
                If dev IsNot Nothing Then
                    Return dev.HSdevValue
                End If
            Catch ex As Exception
                Console.WriteLine("Error in device_value " & ex.Message)
            End Try
            Return 0.0
        End Function
        ''' <summary>
        ''' A non-numeric ref throws during conversion, is caught, and reports False.
        ''' </summary>
        Public Shared Function device_exists(ref As String) As Boolean
            Try
                If Global_Utils.DeviceExists(Convert.ToInt32(ref)) Then
                    Return True
                End If
            Catch ex As Exception

            End Try
            Return False
        End Function
        ''' <summary>
        ''' Returns the literal "checked" so a template can put the result straight into an HTML
        ''' checkbox. bit is parsed as UInt32 and cast to dvMISC, so "16" tests the flag with value
        ''' 16. Bad input or a missing device gives "".
        ''' </summary>
        Public Shared Function device_misc(ref As String, ByVal bit As String) As String
            Try

                Dim dev As DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(Convert.ToInt32(ref))
                If dev IsNot Nothing Then
                    Dim bitu As UInteger = Convert.ToUInt32(bit)
                    If dev.MISC_Check(Nothing, CType(bitu, Enums.dvMISC)) = True Then
                        Return "checked"
                    Else : Return ""
                    End If
                End If
            Catch ex As Exception
                Global_Utils.WriteMon(ELogType.Error, "HomeSeer", $"Error in device_misc ref={ref} bit={bit} {ex.Message}")
            End Try
            Return ""
        End Function
        ''' <summary>
        ''' Reads the property named prop_name from the device by reflection through
        ''' CallByNameLocal, so templates can reach any DeviceClass property by name. The value is
        ''' returned as a String, and errors are logged and give "".
        ''' </summary>
        Public Shared Function device_prop(ref As String, prop_name As String) As String

            Try
                Dim dev As DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(Convert.ToInt32(ref))
                If dev IsNot Nothing Then
                    Return CallByNameLocal(dev, dev.GetType, prop_name, CallType.Get, {Nothing})
                End If
            Catch ex As Exception
                Global_Utils.WriteMon(ELogType.Error, "HomeSeer", $"Error in device_prop ref={ref} prop_name={prop_name} {ex.Message}")
            End Try

            Return ""
        End Function
        ''' <summary>
        ''' Returns 0 for a missing device or any error.
        ''' </summary>
        Public Shared Function device_version(ref As String) As Double


            Try
                Dim dev As DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(Convert.ToInt32(ref))
                If dev IsNot Nothing Then
                    Return dev.Version
                End If
            Catch ex As Exception

            End Try
            Return 0
        End Function
        ''' <summary>
        ''' Passes include_root and exclude_location through to DeviceName with its third argument
        ''' fixed at False. A missing device or a non-numeric sref gives "".
        ''' </summary>
        Public Shared Function device_name_full(ByVal sref As String, Optional include_root As Boolean = False, Optional exclude_location As Boolean = False) As String
            Try
                Dim dev As DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(Convert.ToInt32(sref))
                If dev IsNot Nothing Then
                    Return Scheduler.Global_Utils.DeviceName(dev, include_root, False, exclude_location)
                End If
            Catch ex As Exception

            End Try
            Return ""
        End Function

        ''' <summary>
        ''' The test is a case-sensitive substring match on user_agent. If user_agent is Nothing,
        ''' Contains throws and the catch makes the result False.
        ''' </summary>
        Public Shared Function on_hsmobile() As Boolean
            Try
                If user_agent.Contains("homeseermobile") Then Return True
            Catch ex As Exception

            End Try
            Return False
        End Function
        Public Shared Property error_page_message As String

        ''' <summary>
        ''' Or, not OrElse, is used, so all three case-sensitive Contains calls run even after a
        ''' match.
        ''' </summary>
        Public Shared Function is_mobile_browser() As Boolean
            Try
                If user_agent.Contains("Android") Or user_agent.Contains("iPhone") Or user_agent.Contains("Mobile") Then Return True
            Catch ex As Exception

            End Try
            Return False
        End Function
        Public Shared Function hs_licensed() As Boolean
            Try
                If hsiface.IsLicensed Then Return True
            Catch ex As Exception

            End Try
            Return False
        End Function
        ''' <summary>
        ''' header.html and navbar.html render as "" inside the HomeSeer mobile app. navbar.html is
        ''' also dropped when the hs4 registration status is Registered. Any other file is read,
        ''' rendered with this class imported, and returned.
        ''' </summary>
        Public Shared Function includefile(ByVal sfile As String) As String
            Try

                If sfile = "header.html" Or sfile = "navbar.html" Then
                    Try
                        If on_hsmobile() Then Return ""
                    Catch ex As Exception

                    End Try
                    If sfile = "navbar.html" And clsRegister.GetRegistrationStatus("hs4", False, False, False, "") = Enums.REGISTRATION_MODES.Registered Then Return ""

                End If

                Dim sfile_text As String = System.IO.File.ReadAllText(html_file_path(sfile))
                Dim script As New ScriptObject
                Dim context As New TemplateContext()
                ' Importing the class exposes its shared functions to the template, which lets an
                ' included file call includefile again for nested includes.
                script.Import(GetType(functions))
                context.PushGlobal(script)
                Dim template As Template = Template.Parse(sfile_text)
                ' A parse error is logged with only its first message, and rendering is still
                ' attempted. If Render then throws, the catch returns "".
                If template.HasErrors Then
                    WriteMon("Error", "Template include parse error " & template.Messages(0).Message)
                End If
                If context IsNot Nothing Then sfile_text = template.Render(context)

                Return sfile_text
            Catch ex As Exception
                Console.WriteLine("Error including file " & sfile & ex.Message)
            End Try
            Return ""
        End Function
        ''' <summary>
        ''' Renders arbitrary template text with the same globals as includefile. On an exception
        ''' the error message itself is returned, so it shows up in the page output instead of an
        ''' empty string.
        ''' </summary>
        Public Shared Function parse_text(ByVal stext As String) As String
            Try
                Dim script As New ScriptObject
                Dim context As New TemplateContext

                script.Import(GetType(functions))
                context.PushGlobal(script)

                Dim template As Template = Template.Parse(stext)
                If template.HasErrors Then
                    WriteMon("Error", "Template include parse error " & template.Messages(0).Message)
                End If
                If context IsNot Nothing Then stext = template.Render(context)
                Return stext
            Catch ex As Exception
                Dim etext As String = "Error parsing text: " + ex.Message
                Console.WriteLine(etext)
                Return etext


            End Try


        End Function
        ''' <summary>
        ''' Each element of args becomes a template global named var1, var2 and so on, in order. For
        ''' args ["a","b"] the template sees var1="a" and var2="b". Every element is read As String,
        ''' so a non-string element throws and the error text is returned.
        ''' </summary>
        Public Shared Function includefileparms(ByVal sfile As String, ByVal args As ScriptArray) As String
            Try
                Dim sfile_text As String = System.IO.File.ReadAllText(html_file_path(sfile))
                'use webserver function to resolve custom "@" file and paths ready for parsing
                sfile_text = gWebServer.IncludeRawFiles(sfile_text)
                Dim script As New ScriptObject
                Dim context As New TemplateContext()
                script.Import(GetType(functions))
                If args IsNot Nothing Then
                    If args.Count > 0 Then
                        Dim cnt As Integer = 1
                        For Each arg As String In args
                            script.Add("var" & cnt.ToString, arg)
                            cnt += 1
                        Next

                    End If

                End If
                ' The global object is pushed only after the var globals are added, so the
                ' template can see them.
                context.PushGlobal(script)
                Dim template As Template = Template.Parse(sfile_text)
                If template.HasErrors Then
                    WriteMon("Error", "Template include parse error in includefileparms " & template.Messages(0).Message)
                End If
                If context IsNot Nothing Then sfile_text = template.Render(context)
                Return sfile_text
            Catch ex As Exception
                ' The error is logged, written to the console, and also returned as the rendered
                ' text, so a broken card shows its own error.
                Dim etext As String = "Error building custom card: " & sfile & ":" & ex.Message
                Global_Utils.WriteMon(ELogType.Error, etext)
                Console.WriteLine("Error including file in includefileparms " & sfile & ex.Message)
                Return etext
            End Try
        End Function
        ''' <summary>
        ''' Both the html base folder and the requested path are made absolute with GetFullPath,
        ''' which collapses ".." segments. Any path that ends up outside the base folder is
        ''' rejected. For example, "../Data/filters_save.json" resolves outside html and throws
        ''' FileNotFoundException, which each caller catches.
        ''' </summary>
        Private Shared Function html_file_path(ByVal sfile As String) As String
            Dim basedir As String = System.IO.Path.GetFullPath(Scheduler.Global_Utils.FixPath(String.Concat(gExePath, "\html\")))
            ' The trailing separator stops a sibling folder whose name starts with "html", such as
            ' "html2", from passing the StartsWith check.
            If Not basedir.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString) Then basedir &= System.IO.Path.DirectorySeparatorChar
            Dim fullpath As String = System.IO.Path.GetFullPath(Scheduler.Global_Utils.FixPath(String.Concat(gExePath, "\html\", sfile)))
            ' The comparison ignores case when the separator is a backslash and is ordinal
            ' otherwise.
            Dim comparison As StringComparison = If(System.IO.Path.DirectorySeparatorChar = "\"c, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
            If Not fullpath.StartsWith(basedir, comparison) Then
                Throw New System.IO.FileNotFoundException("File not found in html folder", sfile)
            End If
            Return fullpath
        End Function
        ''' <summary>
        ''' Includes the file only inside the HomeSeer mobile app and returns "" everywhere else.
        ''' </summary>
        Public Shared Function includefile_if_hsmobile(ByVal sfile As String) As String
            Try
                If on_hsmobile() Then Return includefile(sfile)
                Return ""
            Catch ex As Exception

            End Try
        End Function
        ''' <summary>
        ''' The inverse of includefile_if_hsmobile: it includes the file only outside the mobile
        ''' app.
        ''' </summary>
        Public Shared Function includefile_not_hsmobile(ByVal sfile As String) As String
            Try
                If on_hsmobile() = False Then Return includefile(sfile)
                Return ""
            Catch ex As Exception

            End Try
        End Function
        Public Shared Function page_logo() As String
            Return "/images/HomeSeer/ui/logo.png"
        End Function
        ''' <summary>
        ''' Uses the server's local time in the current culture's default format.
        ''' </summary>
        Public Shared Function date_time() As String
            Return DateTime.Now.ToString
        End Function
        ''' <summary>
        ''' index counts positions in the sorted order produced by sort_vspairs, not in storage
        ''' order. An out-of-range index throws, is caught, and gives "". The pair string is built
        ''' from the pair's own Value together with the device's scale text and additional display
        ''' data.
        ''' </summary>
        Shared Function get_pair_string(ByVal ref As String, ByVal index As Integer) As String
            Try


                Dim iref As Integer = Convert.ToInt32(ref)
                Dim devc As DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(iref)
                If devc IsNot Nothing Then
                    Dim vspairs As List(Of VSVGPairs.VSPair) = sort_vspairs(iref)
                    Dim vsp As VSVGPairs.VSPair = vspairs(index)
                    Return vsp.GetPairString(vsp.Value, devc.HSScaleText, devc.HSAdditionalDisplayData)
                End If
            Catch ex As Exception

            End Try
            Return ""
        End Function
        ''' <summary>
        ''' Builds one key per pair from its Value, or from RangeEnd for a range pair with an extra
        ''' "R" marker. It sorts the keys with NumericComparerLocal and returns the pairs in that
        ''' key order.
        ''' </summary>
        Shared Function sort_vspairs(ByVal ref As Integer) As List(Of VSVGPairs.VSPair)
            Try

                ' The null-conditional makes a missing device yield Nothing here, which the next
                ' line turns into an empty list.
                Dim vspairs As VSVGPairs.VSPair() = Scheduler.Global_Utils.GetDeviceByRef(ref)?.VSPairs.GetAllPairs()

                If vspairs Is Nothing OrElse vspairs.Count = 0 Then Return New List(Of VSVGPairs.VSPair) 'if vspairs is nothing or empty, return a new list

                Dim sorted As New List(Of VSVGPairs.VSPair)
                Dim cnt As Integer
                Dim ssort As New Dictionary(Of String, clsSort)
                For Each vsp As VSVGPairs.VSPair In vspairs
                    Dim nsort As New clsSort
                    Dim skey As String = ""
                    nsort.index = cnt
                    nsort.vsp = vsp
                    ' Duplicates are kept by doubling the suffix until the key is unused. For
                    ' example, two single pairs with value 10 and a range ending at 5 get the keys
                    ' "10_B", "10_BB" and "5_BR".
                    skey = "B"
                    If vsp.PairType = VSVGPairs.VSVGPairType.Range Then
                        While ssort.ContainsKey(vsp.RangeEnd.ToString & "_" & skey & "R")
                            skey &= skey
                        End While
                        ' If the Add fails, the failure is logged and only that pair is left out;
                        ' the loop continues.
                        Try
                            ssort.Add(vsp.RangeEnd.ToString & "_" & skey & "R", nsort)
                        Catch ex As Exception
                            Console.WriteLine("Error in sort_vspairs adding pair " & " Pair value " & vsp.Value.ToString & " :" & ex.Message)
                        End Try
                    Else
                        While ssort.ContainsKey(vsp.Value.ToString & "_" & skey)
                            skey &= skey
                        End While
                        Try
                            ssort.Add(vsp.Value.ToString & "_" & skey, nsort)
                        Catch ex As Exception
                            Console.WriteLine("Error in sort_vspairs adding pair " & " Pair value " & vsp.Value.ToString & " :" & ex.Message)
                        End Try

                    End If
                    cnt += 1
                Next

                ' The order of the result depends entirely on how NumericComparerLocal compares
                ' these composite keys.
                Dim skeys As List(Of String) = ssort.Keys.ToList
                Dim naturalsorter As New NumericComparerLocal
                skeys.Sort(naturalsorter)
                For Each skey As String In skeys
                    Dim nsort As clsSort = ssort(skey)
                    cnt = nsort.index
                    sorted.Add(nsort.vsp)
                Next

                Return sorted
            Catch ex As Exception
                Console.WriteLine("Error in sort_vspairs " & ex.Message)
            End Try
            Return New List(Of VSVGPairs.VSPair)
        End Function

        ''' <summary>
        ''' Orders a device's status controls the same way as sort_vspairs, keyed by TargetRange.Min
        ''' for ranges and TargetValue otherwise. Ranges get no "R" marker, so a range starting at 3
        ''' and a single value of 3 both use the "3_" prefix. The doubling suffix then makes the two
        ''' keys "3_B" and "3_BB".
        ''' </summary>
        Private Shared Function sort_vspairs_controls(ByVal ref As Integer) As List(Of StatusControl)
            Try

                Dim dev As DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(ref)
                Dim svcList As List(Of StatusControl) = If(dev Is Nothing, Nothing, Util.Devices.Controls.GetStatusControlCollection(dev))
                If svcList Is Nothing OrElse svcList.Count = 0 Then Return New List(Of StatusControl) 'if array is nothing or empty, return a new one

                Dim sorted As New List(Of StatusControl)
                Dim cnt As Integer
                Dim ssort As New Dictionary(Of String, clsSort)
                For Each sc As StatusControl In svcList
                    Dim nsort As New clsSort
                    Dim skey As String = ""
                    nsort.index = cnt
                    nsort.sc = sc
                    skey = "B"
                    If sc.IsRange Then
                        While ssort.ContainsKey(sc.TargetRange.Min.ToString & "_" & skey)
                            skey &= skey
                        End While
                        ' There is no per-item try here, so any exception discards the whole
                        ' result and the function returns an empty list.
                        ssort.Add(sc.TargetRange.Min.ToString & "_" & skey, nsort)
                    Else
                        While ssort.ContainsKey(sc.TargetValue.ToString & "_" & skey)
                            skey &= skey
                        End While
                        ssort.Add(sc.TargetValue.ToString & "_" & skey, nsort)

                    End If
                    cnt += 1
                Next

                Dim skeys As List(Of String) = ssort.Keys.ToList
                Dim naturalsorter As New NumericComparerLocal
                skeys.Sort(naturalsorter)
                For Each skey As String In skeys
                    Dim nsort As clsSort = ssort(skey)
                    cnt = nsort.index
                    sorted.Add(nsort.sc)
                Next

                Return sorted
            Catch ex As Exception

            End Try
            Return New List(Of StatusControl)
        End Function



    End Class
End Module
End Namespace
