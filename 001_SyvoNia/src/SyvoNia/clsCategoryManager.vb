' Keeps named device categories in memory and persists them as JSON in Data\Categories.json under
' the executable path. Categories live in AllCategories, keyed by their upper-cased name, and each
' holds a generated GUID, a display name, an image file name and a set of integer device refs.
' LoadCategories fills the dictionary at startup and falls back to the default set when the file
' is missing, empty or unreadable. The mutating methods then write the whole dictionary back
' through SaveCategories after a change. Lookups go either by key or by scanning values for a
' GUID, and a device's categories are found by scanning every category's include set.
Imports System.Collections.Concurrent
Imports System.Collections.Specialized
Imports System.IO
Imports HomeScriptLibrarys
Imports Newtonsoft.Json
Imports Scheduler.Classes

Namespace SyvoNia
Class clsCategoryManager

    <Serializable>
    Public Class category
        ''' <summary>
        ''' Set by AddCategoryByName to a 32-hex-digit "N" format GUID; a category created by
        ''' AddCategoryToDevice keeps the empty default.
        ''' </summary>
        Public guid As String = ""
        Public Name As String = ""
        ''' <summary>
        ''' Device refs that belong to this category; being a HashSet, adding a ref that is already
        ''' present changes nothing.
        ''' </summary>
        Public ExplicitIncludeList As New Generic.HashSet(Of Integer)
        Public image As String = ""
    End Class

    ''' <summary>
    ''' The key is the category name upper-cased, so lookups by key are case-insensitive, while Name
    ''' keeps the casing it was given.
    ''' </summary>
    Public AllCategories As New ConcurrentDictionary(Of String, category)

    ''' <summary>
    ''' Each AddCategoryByName call skips a name whose key already exists and saves on its own, so
    ''' calling this on a populated set only adds the missing defaults.
    ''' </summary>
    Public Sub DefaultCategories()

        AddCategoryByName("Appliances", "tumble-dryer.svg")
        AddCategoryByName("Audio-Video", "audio-video.svg")
        AddCategoryByName("Climate", "thermometer.svg")
        AddCategoryByName("Counters", "counter.svg")
        AddCategoryByName("Door Locks", "lock-smart.svg")
        AddCategoryByName("Emergency", "ambulance.svg")
        AddCategoryByName("Energy", "solar-power.svg")
        AddCategoryByName("Fans", "fan.svg")
        AddCategoryByName("Favorites", "cards-heart.svg")
        AddCategoryByName("Garage Door", "garage.svg")
        AddCategoryByName("Lights", "lightbulb-on-outline.svg")
        AddCategoryByName("Security", "shield-home.svg")
        AddCategoryByName("Sensors", "leak.svg")
        AddCategoryByName("Timers", "timer-sand.svg")
        AddCategoryByName("Water", "water-pump.svg")
        AddCategoryByName("Weather", "weather-lightning-rainy.svg")

        SaveCategories()
    End Sub


    ''' <summary>
    ''' Replaces AllCategories with the file contents; if the file holds JSON null, the Count check
    ''' throws, the catch takes it, and the defaults are created.
    ''' </summary>
    Public Sub LoadCategories()
        Dim bCreateDefaults As Boolean
        Try
            Dim fname = Scheduler.Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\Data\Categories.json")
            If File.Exists(fname) Then
                Dim json = File.ReadAllText(Scheduler.Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\Data\Categories.json"))

                Dim settings = New JsonSerializerSettings()
                ' Auto writes and reads type names only where a runtime type differs from the
                ' declared one, so loading uses the same setting as SaveCategories.
                settings.TypeNameHandling = TypeNameHandling.Auto

                AllCategories = JsonConvert.DeserializeObject(Of ConcurrentDictionary(Of String, category))(json, settings)
                If AllCategories.Count = 0 Then bCreateDefaults = True
            Else
                bCreateDefaults = True
            End If
        Catch ex As Exception
            bCreateDefaults = True
        End Try

        ' The new empty dictionary must be assigned before DefaultCategories runs, because its
        ' duplicate check and the adds both work on AllCategories.
        If bCreateDefaults Then
            'something didn't work. We either had no collection or the load borked. Create one anew.
            AllCategories = New ConcurrentDictionary(Of String, category)
            DefaultCategories()
            SaveCategories()
        End If

    End Sub


    ''' <summary>
    ''' Overwrites the whole file with the current dictionary; a write failure is only printed to
    ''' the console, so callers still report success.
    ''' </summary>
    Public Sub SaveCategories()
        Try
            Dim json As String = ""
            Dim settings = New JsonSerializerSettings()
            settings.TypeNameHandling = TypeNameHandling.Auto

            json = JsonConvert.SerializeObject(AllCategories, settings)
            Dim fname = Scheduler.Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\Data\Categories.json")

            File.WriteAllText(fname, json)
        Catch ex As Exception
            Console.WriteLine("Error saving categories: " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' The name is trimmed and upper-cased to form the key; a missing key makes Item throw, which
    ''' is caught so the method returns Nothing.
    ''' </summary>
    Public Function GetCategoryByName(name As String) As category
        Try
            Return AllCategories.Item(name.Trim.ToUpper)
        Catch
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Linear scan with an exact, case-sensitive GUID comparison; the first matching value is
    ''' returned.
    ''' </summary>
    Public Function GetCategoryByGUID(guid As String) As category
        Try
            For Each pair As KeyValuePair(Of String, category) In AllCategories
                Dim item As category = pair.Value
                If item.guid = guid Then
                    Return item
                End If
            Next
        Catch
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' SortedList orders entries by Name with its default comparer, so "Water" and "Fans" come out
    ''' as Fans, Water. Two categories with the same Name under different keys make Add throw, and
    ''' only the first one met is kept.
    ''' </summary>
    Public Function GetAllCategoriesSorted() As OrderedDictionary
        Dim sortedList As New SortedList
        Dim response As New OrderedDictionary
        Try
            For Each _pair As KeyValuePair(Of String, category) In AllCategories
                Dim ThisCat As String = _pair.Value.Name
                Try
                    sortedList.Add(ThisCat, _pair.Value)
                Catch ex As Exception
                    'dupe - ignore
                End Try

            Next
        Catch
        End Try
        If sortedList.Count > 0 Then
            For Each foo As DictionaryEntry In sortedList
                Try
                    response.Add(foo.Key, foo.Value)
                Catch ex As Exception
                    'dupe - ignore
                End Try

            Next
        Else
            'nothing currently displayed
        End If

        Return response
    End Function
    ''' <summary>
    ''' Returns the sorted distinct names, or Nothing rather than an empty array when there are no
    ''' categories.
    ''' </summary>
    Public Function GetAllCategories() As String()
        Dim sortedList As New SortedList
        Try
            For Each _pair As KeyValuePair(Of String, category) In AllCategories
                Dim ThisCat As String = _pair.Value.Name
                Try
                    sortedList.Add(ThisCat, ThisCat)
                Catch ex As Exception
                    'dupe - ignore
                End Try

            Next
        Catch
        End Try
        If sortedList.Count > 0 Then
            Dim cats(sortedList.Count - 1) As String
            sortedList.Values.CopyTo(cats, 0)
            Return cats
        Else
            'nothing currently displayed
        End If


        Return Nothing
    End Function
    ''' <summary>
    ''' Maps GUID to Name; several categories with an empty GUID collide on Add, so only the first
    ''' of them appears.
    ''' </summary>
    Public Function GetAllCategoriesByID() As Dictionary(Of String, String)
        Dim sortThis As New Dictionary(Of String, String)
        Try
            For Each _pair As KeyValuePair(Of String, category) In AllCategories
                Try

                        sortThis.Add(_pair.Value.guid, _pair.Value.Name)
                Catch ex As Exception
                    'dupe - ignore
                End Try

            Next
        Catch
        End Try
        Return sortThis
    End Function
    ''' <summary>
    ''' Compares in lower case: with partial_match, "li" matches "Lights"; without it, only "lights"
    ''' in any casing matches. A device with no categories gives False.
    ''' </summary>
    Public Function CategoryMatch(ByVal ref As Integer, ByVal search_string As String, ByVal partial_match As Boolean) As Boolean

        Try
            Dim cats As String() = GetCategoriesForDevice(ref)
            If cats Is Nothing Then Return False
            search_string = search_string.ToLower
            For Each cat As String In cats
                If partial_match Then
                    If cat.ToLower.Contains(search_string) Then Return True
                Else
                    If cat.ToLower = search_string Then Return True
                End If
            Next
        Catch
        End Try
        Return False
    End Function
    ''' <summary>
    ''' The device must resolve through GetDeviceByRef before any category is checked. The result is
    ''' the sorted distinct names of categories whose include set holds ref.
    ''' </summary>
    Public Function GetCategoriesForDevice(ByVal ref As Integer) As String()
        Try
            Dim sortedList As New SortedList
            Dim dv As DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(ref)

            If dv IsNot Nothing Then
                For Each element As KeyValuePair(Of String, category) In AllCategories
                    Dim FoundIt As Boolean = False
                    Dim cat As category = element.Value
                    If cat Is Nothing Then Continue For
                    ' Categories with an empty Name are never reported, even if they list the
                    ' device.
                    If cat.Name = "" Then Continue For 'skip blank cats.

                    'check for explicit includes
                    For Each DeviceRef As Integer In cat.ExplicitIncludeList
                        Try
                            If DeviceRef = ref Then
                                Try
                                    If Not sortedList.ContainsKey(cat.Name) Then sortedList.Add(cat.Name, cat.Name)
                                Catch
                                End Try
                                FoundIt = True
                                ' One match per category is enough, so the scan of that include
                                ' set stops here.
                                Exit For
                            End If
                        Catch
                        End Try
                    Next

                Next
            End If

            If sortedList.Count > 0 Then
                Dim cats(sortedList.Count - 1) As String
                sortedList.Values.CopyTo(cats, 0)
                Return cats
            Else
                'nothing currently displayed
            End If
            ' Both an unknown device and a device in no category reach this return of Nothing; the
            ' empty array below is returned only after an exception.
            Return Nothing


        Catch ex As Exception
            Console.WriteLine("error in GetCategoriesForDevice:" & ex.Message)
        End Try

        Return New String() {}

    End Function

    ''' <summary>
    ''' Returns False only when no category has the key; otherwise it saves and returns True, even
    ''' if an exception was swallowed.
    ''' </summary>
    Public Function SetImageForCategoryByName(ByVal name As String, ByVal path As String) As Boolean
        Try

            Dim cat As category = GetCategoryByName(name)
            If cat IsNot Nothing Then
                cat.image = path
            Else
                Return False
            End If
        Catch
        End Try
        SaveCategories()
        Return True
    End Function
    ''' <summary>
    ''' Every category whose GUID matches is updated, and the file is saved only when at least one
    ''' changed.
    ''' </summary>
    Public Function SetImageForCategoryByGUID(ByVal image As String, guid As String) As Boolean
        Dim updatedSomething As Boolean
        Try
            For Each pair As KeyValuePair(Of String, category) In AllCategories
                Dim item As category = pair.Value
                If item.guid = guid Then
                    item.image = image
                    updatedSomething = True
                End If
            Next
        Catch
        End Try
        If updatedSomething Then
            SaveCategories()
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Changes only Name, not the dictionary key, so name-keyed lookups still use the old name
    ''' until RenameCategoryUsingGUID re-keys the entry.
    ''' </summary>
    Public Function SetNameForCategoryByGUID(ByVal name As String, guid As String) As Boolean
        Dim updatedSomething As Boolean
        Try
            For Each pair As KeyValuePair(Of String, category) In AllCategories
                Dim item As category = pair.Value
                If item.guid = guid Then
                    item.Name = name
                    updatedSomething = True
                End If
            Next
        Catch
        End Try
        If updatedSomething Then
            SaveCategories()
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Replaces the include set with a copy of devRefs, dropping duplicates; later changes to the
    ''' caller's list do not affect the category.
    ''' </summary>
    Public Function SetRefsForCategoryByGUID(ByVal devRefs As List(Of Integer), guid As String) As Boolean
        Dim updatedSomething As Boolean
        Try
            For Each pair As KeyValuePair(Of String, category) In AllCategories
                Dim item As category = pair.Value
                If item.guid = guid Then
                    item.ExplicitIncludeList = New Generic.HashSet(Of Integer)(devRefs)
                    updatedSomething = True
                End If
            Next
        Catch
        End Try
        If updatedSomething Then
            SaveCategories()
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Matches on Name, ignoring case, rather than on the key. With no match the function ends
    ''' without a Return and yields Nothing.
    ''' </summary>
    Public Function GetImageForCategoryByName(ByVal name As String) As String
        Try
            For Each pair As KeyValuePair(Of String, category) In AllCategories
                Dim item As category = pair.Value
                If item.Name.ToLower = name.ToLower Then
                    Return item.image
                End If
            Next
        Catch
        End Try

    End Function
    ''' <summary>
    ''' If no key matches, a new category is created for this device, with an empty GUID and image,
    ''' because it does not go through AddCategoryByName. The method saves and returns True in every
    ''' case.
    ''' </summary>
    Public Function AddCategoryToDevice(ByVal ref As Integer, ByVal CategoryName As String) As Boolean

        If AllCategories.ContainsKey(CategoryName.ToUpper) Then
            Try
                If Not AllCategories.Item(CategoryName.ToUpper).ExplicitIncludeList.Contains(ref) Then AllCategories.Item(CategoryName.ToUpper).ExplicitIncludeList.Add(ref)
            Catch ex As Exception
            End Try
        Else
            Dim cat As New category()
            cat.Name = CategoryName
            Try
                cat.ExplicitIncludeList.Add(ref)
                AllCategories.TryAdd(CategoryName.ToUpper, cat)
            Catch
            End Try

        End If
        SaveCategories()
        Return True

    End Function
    ''' <summary>
    ''' Returns False when no category has the GUID; adding a ref that is already present still
    ''' saves and returns True.
    ''' </summary>
    Public Function AddCategoryToDeviceByGUID(ByVal ref As Integer, ByVal guid As String) As Boolean

        Dim cat As category = GetCategoryByGUID(guid)
        If cat IsNot Nothing Then
            Try
                cat.ExplicitIncludeList.Add(ref)
                SaveCategories()
                Return True
            Catch

            End Try
        End If
        Return False

    End Function
    ''' <summary>
    ''' Removes ref from every category and saves only if at least one set actually held it; the
    ''' result is True either way.
    ''' </summary>
    Public Function RemoveAllCategoriesFromDevice(ByVal ref As Integer) As Boolean
        'this can be error prone on plugin install/modify...
        'to repair, just send a RemoveCategoryFromDevice message for the appropriate device and category (especially deprecated ones..)
        Dim didWork As Boolean = False
        Try
            For Each element As KeyValuePair(Of String, category) In AllCategories
                Dim cat As category = element.Value
                If cat.ExplicitIncludeList.Remove(ref) Then didWork = True
            Next
        Catch
        End Try
        If didWork Then SaveCategories()
        Return True
    End Function
    ''' <summary>
    ''' An unknown name is ignored, but the file is still rewritten and True returned.
    ''' </summary>
    Public Function RemoveCategoryFromDevice(ByVal ref As Integer, ByVal CategoryName As String) As Boolean

        If AllCategories.ContainsKey(CategoryName.ToUpper) Then
            Try
                AllCategories.Item(CategoryName.ToUpper).ExplicitIncludeList.Remove(ref)
            Catch
            End Try
        End If
        SaveCategories()
        Return True

    End Function
    ''' <summary>
    ''' Unlike the name-based variant, an unknown GUID returns False and nothing is saved.
    ''' </summary>
    Public Function RemoveCategoryFromDeviceByGUID(ByVal ref As Integer, ByVal guid As String) As Boolean


        Dim cat As category = GetCategoryByGUID(guid)
        If cat IsNot Nothing Then
            cat.ExplicitIncludeList.Remove(ref)
            SaveCategories()
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Returns the new GUID, or an empty string when the name already exists.
    ''' </summary>
    Public Function AddCategoryByName(ByVal CategoryName As String, Optional ByVal image As String = "") As String
        Dim cat As New category()
        Dim duplicate As Boolean
        Dim response As String = ""

        cat.Name = CategoryName.Trim
        cat.guid = Guid.NewGuid.ToString("N")
        ' The image must exist under html\images\Categories. An empty image name points at the
        ' folder itself, which File.Exists reports as missing, so both cases fall back to
        ' folder.svg.
        Dim path = Scheduler.Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\html\images\Categories\" & image)
        If Not File.Exists(path) Then image = ""
        If image = "" Then image = "folder.svg"
        cat.image = image

        Try
            For Each element As KeyValuePair(Of String, category) In AllCategories
                Try
                    ' The key is the trimmed name in upper case, matching Name, so
                    ' "Lights " and "Lights" share one key.
                    If element.Key.ToUpper = CategoryName.Trim.ToUpper Then
                        duplicate = True
                        Exit For
                    End If
                Catch
                End Try
            Next
            If Not duplicate Then
                AllCategories.TryAdd(CategoryName.Trim.ToUpper, cat)
                response = cat.guid
            End If
        Catch
        End Try

        ' Saves even when the name was a duplicate and nothing changed.
        SaveCategories()
        Return response
    End Function

    ''' <summary>
    ''' Only the first category with the GUID is removed; the result is True whether or not anything
    ''' matched.
    ''' </summary>
    Public Function DeleteCategoryUsingGUID(ByVal guid As String) As Boolean
        Try

            For Each element As KeyValuePair(Of String, category) In AllCategories
                Try
                    If element.Value.guid = guid Then
                        AllCategories.TryRemove(element.Key, Nothing)
                        Exit For
                    End If
                Catch
                End Try


            Next
            SaveCategories()
        Catch
        End Try

        Return True
    End Function
    Public Function DeleteCategoryUsingName(ByVal name As String) As Boolean

        Try

            ' Item throws for an unknown name, and the catch turns that into False; the Nothing
            ' check only catches a stored null value.
            Dim cat As category = AllCategories.Item(name.ToUpper)
            If cat Is Nothing Then Return False
            AllCategories.TryRemove(name.ToUpper, Nothing)
            SaveCategories()
        Catch
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' The old name is matched against keys ignoring case. If the new name belongs to a different
    ''' category, the method returns False before anything changes.
    ''' </summary>
    Public Function RenameCategoryUsingName(ByVal oldname As String, ByVal newname As String) As Boolean

        Dim found As Boolean
        Dim cat As category = Nothing
        Try

            For Each element As KeyValuePair(Of String, category) In AllCategories
                Try
                    If element.Key.ToUpper = oldname.ToUpper Then
                        found = True
                        ' Renaming to the same key, such as "lights" to "LIGHTS", skips the clash
                        ' test, then removes and re-adds under the same key with the new casing in
                        ' Name.
                        If newname.ToUpper <> element.Key AndAlso AllCategories.ContainsKey(newname.ToUpper) Then Return False
                        AllCategories.TryRemove(oldname.ToUpper, cat)
                        If cat Is Nothing Then Return False
                        cat.Name = newname
                        AllCategories.TryAdd(newname.ToUpper, cat)
                        SaveCategories()
                        Return True
                    End If

                Catch ex As Exception
                    Return False
                End Try

            Next
            If Not found Then Return False
        Catch ex As Exception
            Return False
        End Try

        Return found
    End Function
    Public Function RenameCategoryUsingGUID(ByVal newname As String, guid As String) As Boolean
        Dim found As Boolean
        Dim cat As category = Nothing
        Try

            For Each element As KeyValuePair(Of String, category) In AllCategories

                Try
                    ' Unlike the other GUID lookups, this comparison ignores case.
                    If element.Value.guid.ToLower = guid.ToLower Then
                        found = True
                        ' The entry is removed by its own key, so this also works after
                        ' SetNameForCategoryByGUID has changed Name. A new name already used by
                        ' another category returns False without changing anything.
                        If newname.ToUpper <> element.Key AndAlso AllCategories.ContainsKey(newname.ToUpper) Then Return False
                        AllCategories.TryRemove(element.Key, cat)
                        If cat Is Nothing Then Return False
                        ' Name is set to newname as given, untrimmed, while the key is its
                        ' upper-cased form.
                        cat.Name = newname
                        AllCategories.TryAdd(newname.ToUpper, cat)
                        SaveCategories()
                        Return True
                    End If

                Catch ex As Exception
                    Return False
                End Try

            Next
            If Not found Then Return False
        Catch ex As Exception
            Return False
        End Try

        Return found
    End Function
End Class
End Namespace
