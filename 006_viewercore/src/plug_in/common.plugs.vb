' Finds plugin classes by reflection and creates one instance of each concrete type implementing
' filter, load_image or load_metadata. It keeps them in all, with ond holding only those not named
' in the plug_in_block setting. The module constructor loads from the plugins folder, refresh
' reloads and unload disposes everything. block and unblock edit the setting and rebuild ond,
' together with the extension index that get_load_images reads, and raise the on_change events for
' the affected kinds.
Imports core.IOF
Imports core.extensions._string
Imports viewer_core.plug_in.contract

Namespace plug_in

    Public Module common

        ''' <summary>
        ''' The folder sits beside the assembly that contains globals; reload falls back to already
        ''' loaded assemblies when it does not exist.
        ''' </summary>
        Public path As String = core.IOF.common.path.get_parent(GetType(globals).Assembly.Location).with_slash & "plugins"
        'На каждый тип объекта, реализующий контракт, выполняется следующая проверка FullName + Assembly(Name,Module)
        Private interfaces As String() = New String() {GetType(load_image).FullName, GetType(filter).FullName, GetType(load_metadata).FullName}

        Public ReadOnly all As New elements
        Public ReadOnly ond As New elements

        ''' <summary>
        ''' Index rebuilt by recreate_ond: ext_to_plugin maps each normalized extension to the
        ''' loaders declaring it, and uni holds loaders declaring "*", which get_load_images adds
        ''' for every extension.
        ''' </summary>
        Private NotInheritable Class load_image_collection
            Public ReadOnly ext_to_plugin As New Dictionary(Of String, List(Of load_image))
            Public ReadOnly uni As New List(Of load_image)

            Friend Sub add_entry(ext As String, obj As load_image)
                Dim list As List(Of load_image)
                If Not (ext_to_plugin.TryGetValue(ext, list)) Then
                    list = New List(Of load_image)
                    ext_to_plugin.Item(ext) = list
                End If
                list.Add(obj)
            End Sub
        End Class
        Private ReadOnly load As New load_image_collection

        Private loaded As Boolean = False

        ''' <summary>
        ''' Runs on first use of the module. globals is loaded first because reload and recreate_ond
        ''' read its settings, and loaded is set only after the index has been built.
        ''' </summary>
        Sub New()
            Call globals.ensure_loaded()
            Call reload(path)
            loaded = True
        End Sub

        Public Function object_name(obj As Object) As String
            Return object_name(obj.GetType)
        End Function

        ''' <summary>
        ''' This "module name/full type name" string is what the block setting stores, for example
        ''' "a.dll/ns.Loader".
        ''' </summary>
        Public Function object_name(tp As Type) As String
            Return tp.Module.Name & "/" & tp.FullName
        End Function

        Public Sub refresh()
            SyncLock all
                Call reload(path)
                loaded = True
            End SyncLock
        End Sub

        ''' <summary>
        ''' Disposes and empties both sets but leaves the extension index as it was; with loaded
        ''' False, get_load_images returns Nothing until refresh.
        ''' </summary>
        Friend Sub unload()
            SyncLock all
                For Each i In all.load_image
                    i.Dispose()
                Next
                For Each i In all.filter
                    i.Dispose()
                Next
                For Each i In all.load_metadata
                    i.Dispose()
                Next
                all.filter.Clear()
                all.load_image.Clear()
                all.load_metadata.Clear()
                ond.filter.Clear()
                ond.load_image.Clear()
                ond.load_metadata.Clear()
                loaded = False
            End SyncLock
        End Sub

        ''' <summary>
        ''' Does nothing unless obj is currently blocked. Every copy of its name is removed because
        ''' Remove drops one entry per call, and an emptied setting becomes Nothing, which is_block
        ''' treats as nothing blocked.
        ''' </summary>
        Public Sub unblock(obj As Object)
            If Not (globals.settings.plug_in_block Is Nothing OrElse obj Is Nothing) AndAlso (is_block(obj)) Then
                Dim name As String = object_name(obj)
                Do While (globals.settings.plug_in_block.Contains(name))
                    globals.settings.plug_in_block.Remove(name)
                Loop
                If (globals.settings.plug_in_block.Count = 0) Then
                    globals.settings.plug_in_block = Nothing
                End If
                Call recreate_ond(obj)
            End If
        End Sub

        Public Sub block(obj As Object)
            If Not (obj Is Nothing) AndAlso Not (is_block(obj)) Then
                If (globals.settings.plug_in_block Is Nothing) Then globals.settings.plug_in_block = New Specialized.StringCollection
                globals.settings.plug_in_block.Add(object_name(obj))
                Call recreate_ond(obj)
            End If
        End Sub

        Public Function is_block(obj As Object) As Boolean
            If (globals.settings.plug_in_block Is Nothing OrElse obj Is Nothing) Then Return False
            Return (globals.settings.plug_in_block.Contains(object_name(obj)))
        End Function

        ''' <summary>
        ''' ond is refilled from all in all's order, so load_image keeps reload's sort by extension
        ''' count. When obj is Nothing, all three change events are raised; otherwise only the event
        ''' for obj's kind is raised.
        ''' </summary>
        Private Sub recreate_ond(obj As Object)
            load.ext_to_plugin.Clear()
            load.uni.Clear()
            With ond 'create ond-object
                .filter.Clear()
                .load_image.Clear()
                .load_metadata.Clear()
                For Each i In all.load_image
                    If Not (is_block(i)) Then Call ond.load_image.Add(i)
                Next
                For Each i In all.load_metadata
                    If Not (is_block(i)) Then Call ond.load_metadata.Add(i)
                Next
                For Each i In all.filter
                    If Not (is_block(i)) Then Call ond.filter.Add(i)
                Next
            End With
            For Each plug_in As load_image In ond.load_image
                For Each ext As String In plug_in.file_extensions
                    ' Extensions pass through without_dot and LCase before they are used as keys;
                    ' empty results are skipped and "*" marks a universal loader.
                    Dim cur_ext As String = LCase(ext.without_dot)
                    If Not (String.IsNullOrEmpty(cur_ext)) Then
                        If (cur_ext = "*") Then
                            Call load.uni.Add(plug_in)
                        Else
                            Call load.add_entry(cur_ext, plug_in)
                        End If
                    End If
                Next
            Next
            If obj Is Nothing Then
                Call ond.on_change_load_image()
                Call ond.on_change_filter()
                Call ond.on_change_load_metadata()
            Else
                If TypeOf obj Is load_image Then
                    Call ond.on_change_load_image()
                ElseIf TypeOf obj Is filter Then
                    Call ond.on_change_filter()
                ElseIf TypeOf obj Is load_metadata Then
                    Call ond.on_change_load_metadata()
                End If
            End If
        End Sub

        ''' <summary>
        ''' When the folder exists, every *.dll found there is loaded and files that fail to load
        ''' are skipped. Otherwise it uses assemblies already in the domain whose full name contains
        ''' "plugin" or matches "*plug?in*".
        ''' </summary>
        Private Sub reload(path As String)
            Static obj As Type = GetType(load_image)

            Dim Assemblies As New Generic.List(Of System.Reflection.Assembly)

            If (core.IOF.common.directory.exists(path)) Then

                Dim all_file As List(Of core.IOF.common.WIN32_FIND_DATA) = core.IOF.common.file.get_list(path, "*.dll", False)
                For Each find_data As core.IOF.common.WIN32_FIND_DATA In all_file
                    Try
                        Dim item As System.Reflection.Assembly = System.Reflection.Assembly.Load(System.Reflection.AssemblyName.GetAssemblyName(find_data.file_name_with_path))
                        Call Assemblies.Add(item)
                    Catch ex As Exception

                    End Try
                Next

            Else

                For Each cs In AppDomain.CurrentDomain.GetAssemblies
                    If (cs.FullName.Contains("plugin") OrElse (cs.FullName Like "*plug?in*")) Then
                        Call Assemblies.Add(cs)
                    End If
                Next

            End If

            For Each i In all.filter
                i.Dispose()
            Next
            all.filter.Clear()
            For Each i In all.load_image
                i.Dispose()
            Next
            all.load_image.Clear()
            For Each i In all.load_metadata
                i.Dispose()
            Next
            all.load_metadata.Clear()

            For Each asm In Assemblies
                If Not (asm Is Nothing) Then
                    ' The Try wraps the whole type loop, so an exception from GetTypes or from
                    ' creating any instance skips the rest of that assembly, while types already
                    ' added stay.
                    Try
                        For Each tp In asm.GetTypes

                            ' A type implementing several contracts goes only into the first
                            ' matching list, checked in the order filter, load_image,
                            ' load_metadata; each is created through its parameterless
                            ' constructor.
                            If Not (tp.IsInterface OrElse tp.IsAbstract) Then

                                If Not (tp.GetInterface(GetType(filter).FullName) Is Nothing) Then
                                    Call all.filter.Add(CType(Activator.CreateInstance(tp), filter))
                                    Continue For
                                End If
                                If Not (tp.GetInterface(GetType(load_image).FullName) Is Nothing) Then
                                    Call all.load_image.Add(CType(Activator.CreateInstance(tp), load_image))
                                    Continue For
                                End If
                                If Not (tp.GetInterface(GetType(load_metadata).FullName) Is Nothing) Then
                                    Call all.load_metadata.Add(CType(Activator.CreateInstance(tp), load_metadata))
                                    Continue For
                                End If

                            End If

                        Next
                    Catch ex As Exception

                    End Try
                End If
            Next

            ' Loaders declaring fewer extensions come first, so a loader with 1 extension precedes
            ' one with 5 in all, in ond and in each per-extension list.
            Call all.load_image.Sort(AddressOf plugin_sort)
            Call all.on_change_filter()
            Call all.on_change_load_image()
            Call all.on_change_load_metadata()
            Call recreate_ond(Nothing)
        End Sub

        Private Function plugin_sort(x As load_image, y As load_image) As Integer
            Return x.file_extensions.Count.CompareTo(y.file_extensions.Count)
        End Function

        ''' <summary>
        ''' Возвращает список доступных для расширения плагинов ввода.
        ''' </summary>
        Public Function get_load_images(extension As String) As List(Of load_image)
            ' Returns Nothing after unload until refresh. The extension is looked up exactly as
            ' passed, and the result is a new list with that extension's loaders first, then
            ' universal ones not already present: "jpg" with [A] and universal [B, A] gives [A,
            ' B].
            If (loaded = False) Then Return Nothing
            Dim plugins As List(Of load_image)
            If Not (extension Is Nothing) Then
                Call load.ext_to_plugin.TryGetValue(extension, plugins)
            End If
            Dim list As List(Of load_image)
            If Not (plugins Is Nothing) Then
                list = New List(Of load_image)(plugins)
            Else
                list = New List(Of load_image)
            End If
            For Each i In load.uni
                If Not (list.Contains(i)) Then Call list.Add(i)
            Next
            Return list
        End Function

        ''' <summary>
        ''' Returns the live ond list, not a copy; block, unblock and refresh clear and refill it.
        ''' </summary>
        Public Function get_filters() As List(Of filter)
            Return ond.filter
        End Function

    End Module

End Namespace
