' Loads and tracks the pictures shown for one file on disk, at increasing quality levels: icon,
' thumbnail, preview and full. Callers ask for a level through load, load_thumbnail,
' pre_load_thumbnail, load_preview or try_load_something_fast. These try cheap sources first: a
' cached bitmap, then images embedded in the file's metadata. Only then do they decode the file
' through the shared throttled _load function. Each success pushes images onto the images stack,
' and Mode reads that stack against the original dimensions to report the level reached. Loading
' is serialized per file by image_load_lock, and writing the discovered dimensions to the cache is
' bracketed by i_will_write_cache and i_no_more_write_cache.
Option Compare Text

Imports viewer_core.pic
Imports viewer_core.image.extension
Imports viewer_core.meta_images.image._type
Imports core.extensions
Imports core.IOF.common
Imports core.extensions._string
Imports viewer_core.cache
Imports viewer_core.icon.icon
Imports viewer_core.hardware
Imports core.extensions._size
Imports viewer_core.image
Imports core
Imports core.background
Imports System.Threading

Public Class file
    Implements IDisposable

#Region "properties"
    Public parent As queue.store.element
    ''' <summary>
    ''' Held by load, pre_load_thumbnail, load_preview and Dispose, so only one of these touches
    ''' images for a file at a time.
    ''' </summary>
    Friend image_load_lock As New Object 'handles main processing main function load picture
    ''' <summary>
    ''' Zero means the dimensions are not known yet; load_full fills them in after the first full
    ''' decode, and Mode and the buffer checks treat zero specially.
    ''' </summary>
    Public originalWidth As Integer = 0
    Public originalHeight As Integer = 0
    ''' <summary>
    ''' Only the values 5 to 8 are acted on here: they make load_meta_and_check swap width and
    ''' height, as in EXIF orientations that turn the picture a quarter turn.
    ''' </summary>
    Public orientation As Integer = 0
    ''' <summary>
    ''' Set only by the icon fallback in load_full; once set, Mode reports icon whatever size the
    ''' icon has.
    ''' </summary>
    Public is_icon As Boolean = False 'for icon only
    Public ReadOnly path As String
    Public ReadOnly properties As file_properties
    Public file_info As _file_information
    ''' <summary>
    ''' Live object count, raised in the private constructor and lowered once in Dispose.
    ''' </summary>
    Private Shared instances As Int64
    Public ReadOnly images As New stack(Me)
#End Region

#Region "Load"
    ''' <summary>
    ''' Shared by every file, so full decodes across all files are funneled through one
    ''' locked_function built on load_image_threads; the worker is __load.
    ''' </summary>
    Friend Shared _load As New locked_function(Of file, load_options, pic_loader.pic)(load_image_threads, AddressOf __load)

    ''' <summary>
    ''' Takes ownership of pic: on success its images are rotated to the file's orientation and
    ''' pushed, and its method and properties are merged into the file; on failure it is disposed,
    ''' so the caller must not use it afterward.
    ''' </summary>
    Private Function try_apply_pic(ByVal pic As pic_loader.pic, ByVal method_tag As String) As Boolean
        If pic_loader.can_use(pic) Then
            For Each img In pic.extract
                img.rotate_for_file(Me)
                images.add(img)
            Next
            properties.extract_GPS_link()
            properties(method_tag) = pic.method
            properties.append_items(pic.properties)

            Return True
        Else
            If pic IsNot Nothing Then pic.dispose()
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns whether the file ended up fully loaded, not whether this call decoded anything;
    ''' options is ByRef so the caller can see is_unload_by_check_buffer when the decode was refused
    ''' for lack of buffer room.
    ''' </summary>
    Public Function load(ByRef options As load_options) As Boolean
        SyncLock image_load_lock
            If Mode <> file_view_mode.full Then
                load_full(options)
            End If
            Return Mode = file_view_mode.full
        End SyncLock
    End Function

    ''' <summary>
    ''' Single bits that callers combine with Or; load_full and __load test them with And.
    ''' </summary>
    <Flags()>
    Public Enum load_options As UInteger
        disable_full_load_if_need = 1

        high_priority_full_load = 8

        want_thumbnail = 64
        want_preview = 512

        check_buffer_before_full_load = 4096
        check_buffer_after_full_load = 32768

        is_unload_by_check_buffer = 262144

        enable_load_icon = 2097152

        ''' <summary>Full load with no buffer checks, for a file no view holds.</summary>
        without_hd = 0

        ''' <summary>
        ''' Checks the buffer both before decoding and again once the decoded size is known.
        ''' </summary>
        default_options = check_buffer_before_full_load Or check_buffer_after_full_load
    End Enum

    ''' <summary>
    ''' Decodes the whole file through the shared _load queue, optionally refuses to keep it if the
    ''' cache buffer cannot hold it, stores it as a full image or as a preview depending on its
    ''' size, and falls back to the system icon when nothing could be decoded.
    ''' </summary>
    Private Function load_full(ByRef options As load_options) As Boolean
        Dim pic As pic_loader.pic
        Try
            If (options And load_options.high_priority_full_load) Then
                pic = _load.run_priority(Me, options)
            Else
                pic = _load.run(Me, options)
            End If
        Catch ex As cancel_exception
            options = options Or load_options.is_unload_by_check_buffer
            Return False
        End Try

        If pic_loader.can_use(pic) Then
            ' The decoder's own width and height entries are removed before the properties are
            ' merged, so they cannot overwrite the file's recorded values; those are written below
            ' only when still unknown.
            If pic.properties IsNot Nothing Then
                With pic.properties
                    .Remove("viewer_general.image_width")
                    .Remove("viewer_general.image_height")
                End With
            End If

            If (options And load_options.check_buffer_after_full_load) Then
                ' The size the buffer can hold is compared against a different target per purpose:
                ' the thumbnail size, the HD preview size, or the decoded picture itself.
                Dim current_buffer As Size = buffer.manager.get_max_cached_dimensions(Me)
                If options And load_options.want_thumbnail Then
                    If current_buffer.Width < thumbnail256_size_width OrElse current_buffer.Height < thumbnail256_size_height Then
                        pic.dispose()
                        options = options Or load_options.is_unload_by_check_buffer
                        Return False
                    End If
                ElseIf options And load_options.want_preview Then
                    If current_buffer.Width < preview_hd_width OrElse current_buffer.Height < preview_hd_height Then
                        pic.dispose()
                        options = options Or load_options.is_unload_by_check_buffer
                        Return False
                    End If
                Else
                    If current_buffer.Width < pic.size.Width OrElse current_buffer.Height < pic.size.Height Then
                        pic.dispose()
                        options = options Or load_options.is_unload_by_check_buffer
                        Return False
                    End If
                End If
            End If

            Dim pic_size As Size = pic.size
            ' Either side reaching the original counts as full; when the original is still unknown
            ' (0), any decode passes this test and is treated as full.
            If pic_size.Width >= originalWidth OrElse pic_size.Height >= originalHeight Then 'full
                If try_apply_pic(pic, "viewer_load.method") Then
                    ' The first full decode is what reveals the true dimensions, so they are
                    ' written into properties and saved while holding the cache write reference.
                    If originalHeight = 0 OrElse originalWidth = 0 Then
                        i_will_write_cache()
                        properties("viewer_general.image_width") = pic_size.Width
                        properties("viewer_general.image_height") = pic_size.Height
                        properties.call_size_updated()
                        save_important_properties(Me)
                        i_no_more_write_cache()
                    End If

                    Return True
                Else
                    GoTo load_other_method
                End If
            Else 'preview
                ' Smaller than the known original, so it is kept but tagged as a preview method.
                Return try_apply_pic(pic, "viewer_load.method_preview")
            End If
        Else
load_other_method:
            If pic IsNot Nothing Then
                pic.dispose()
                pic = Nothing
            End If

            ' The icon is a last resort: it is skipped when the decode was refused by a buffer
            ' check, when icons were not enabled in options, or when the file already holds some
            ' image.
            If (options And load_options.is_unload_by_check_buffer) = 0 AndAlso (options And load_options.enable_load_icon) <> 0 AndAlso images.images.Count = 0 Then 'if fail get preview4/thumbnail, exists - icon
                Dim img As New image.universal(get_icon(path))
                If img.can_use Then
                    images.add(img)
                    is_icon = True
                    Return True
                End If
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Runs inside the _load queue. It tries decoders in a fixed order and returns the first
    ''' picture it gets: the plugin when plugins have priority, the JPEG embedded in a RAW, the
    ''' plugin for extensions not on the without-plugin list, the system codec, then a chained
    ''' attempt with plugin, GDI and system codec. It returns Nothing when every attempt fails or
    ''' the buffer check refuses.
    ''' </summary>
    Private Shared Function __load(ByVal file As file, ByRef options As load_options) As pic_loader.pic
        If options And load_options.check_buffer_before_full_load Then
            Dim current_buffer As Size = buffer.manager.get_max_cached_dimensions(file)
            ' Refuses only when both sides of the buffer are below the original; with unknown (0)
            ' dimensions this never refuses.
            If current_buffer.Width < file.originalWidth AndAlso current_buffer.Height < file.originalHeight Then
                options = options Or load_options.is_unload_by_check_buffer
                Return Nothing
            End If
        End If

        Dim pic As pic_loader.pic = Nothing
        If settings.plug_in_priority Then
            pic = pic_loader.load(file.path, pic_loader.pic_load_method.plugin)
            If pic IsNot Nothing Then Return pic
        End If

        ' Metadata is needed before the embedded RAW preview can be looked up, so it is read only
        ' after the plugin-priority attempt has failed.
        file.properties.check(True)
        file.check_metaimages()

        Dim meta_image As meta_images.image = Nothing
        If file.properties.meta_images.try_get_by_type(jpeg_from_raw, meta_image) Then
            pic = pic_loader.load(meta_image)
            If pic IsNot Nothing Then Return pic
        End If

        If formats.common.images_extensions_without_plugin.Contains(file.file_info.extension) = False Then
            pic = pic_loader.load(file.path, pic_loader.pic_load_method.plugin)
            If pic IsNot Nothing Then Return pic
        End If

        pic = pic_loader.load(file.path, pic_loader.pic_load_method.system_codec)
        If pic IsNot Nothing Then Return pic

        pic = pic_loader.multi_load(file.path, {pic_loader.pic_load_method.plugin, pic_loader.pic_load_method.gdi, pic_loader.pic_load_method.system_codec})
        If pic IsNot Nothing Then Return pic

        Return Nothing
    End Function
#End Region

#Region "MODE"
    ''' <summary>
    ''' Reads a previously cached bitmap for this path; no decoding of the file itself.
    ''' </summary>
    Public Function try_load_cached_thumbnail() As Boolean
        Dim img As universal = load_bitmap(path)
        If img.can_use Then
            images.add(img)
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Returns True when a thumbnail-sized image already exists, or can be made by downscaling the
    ''' current image. It also returns True when the current image is smaller than a thumbnail but
    ''' is the whole original, as with tiny files.
    ''' </summary>
    Private Function check_and_make_thumbnail() As Boolean
        Dim selected As universal
        If images.count > 0 Then
            selected = images.get_image_by_max_side(thumbnail256_size_width, thumbnail256_size_height)
            ' Only a resampled match counts, so a same-sized original does not stop a proper
            ' thumbnail from being made.
            If selected.can_use AndAlso selected.info.is_resampled Then
                Return True
            End If
            Dim current As universal = images.image
            If current IsNot Nothing Then
                Dim current_size As Size = current.size
                If current_size.Width >= thumbnail256_size_width OrElse current_size.Height >= thumbnail256_size_height Then
                    selected = images.make_image_in_dimension(thumbnail256_size_width, thumbnail256_size_height, image.bitmap_resample_quality.HighQuality)
                    Return selected.can_use
                ElseIf originalWidth = current_size.Width AndAlso originalHeight = current_size.Height Then
                    Return True
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Same logic as check_and_make_thumbnail for the HD preview size, plus an extra accept: any
    ''' stored image smaller than the preview limit whose sides exceed 960 by 540.
    ''' </summary>
    Private Function check_hd_preview() As Boolean
        Dim selected As universal
        If images.count > 0 Then
            selected = images.get_image_by_max_side(preview_hd_max, preview_hd_max)
            If selected.can_use Then
                Return True
            Else
                selected = images.get_image_smaller(preview_hd_max_size)
                If selected.can_use AndAlso selected.width > 960 AndAlso selected.height > 540 Then
                    Return True
                End If
                Dim current As universal = images.image
                If current IsNot Nothing Then
                    Dim current_size As Size = current.size
                    If current_size.Width >= preview_hd_max OrElse current_size.Height >= preview_hd_max Then
                        selected = images.make_image_in_dimension(preview_hd_max, preview_hd_max, image.bitmap_resample_quality.HighQuality)
                        Return selected.can_use
                    ElseIf originalWidth = current_size.Width AndAlso originalHeight = current_size.Height Then
                        Return True
                    End If
                End If
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Returns quickly if anything is already held; otherwise it tries the cached thumbnail, then
    ''' the thumbnail-class embedded image, then each embedded image by length. Nothing here decodes
    ''' the full file.
    ''' </summary>
    Public Function try_load_something_fast() As Boolean
        If images.count = 0 Then
            If try_load_cached_thumbnail() Then Return True
            properties.check(True)

            If check_metaimages() Then
                If load_thumbnail_meta() Then Return True

                For Each kvp In properties.meta_images.get_sort_by_length
                    ' Nothing as the minimum size becomes an empty Size, so the smallest usable
                    ' embedded image can satisfy this.
                    If kvp.Value.can_use_to_preview AndAlso load_meta_and_check(kvp.Value, Nothing) Then
                        Return True
                    End If
                Next
            End If

            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' First checks what is already held; only if that fails does it load something and check
    ''' again, so the second check can downscale what pre_load_thumbnail brought in.
    ''' </summary>
    Public Function load_thumbnail() As Boolean
        If check_and_make_thumbnail() = False Then
            Return pre_load_thumbnail() AndAlso check_and_make_thumbnail()
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Files whose original is at or below thumbnail size on either side, or whose size is unknown
    ''' (0), are fully decoded straight away, since no embedded image would be smaller. Other files
    ''' try the cache, then embedded images, and decode only as a last resort.
    ''' </summary>
    Public Function pre_load_thumbnail() As Boolean
        properties.check(True)

        'get full
        SyncLock image_load_lock
            If originalWidth <= thumbnail256_size_width OrElse originalHeight <= thumbnail256_size_height Then
                ' No check_buffer flags are passed, so both buffer checks are skipped; the flag
                ' constant is copied for the ByRef call, so any is_unload_by_check_buffer result
                ' is discarded.
                Return load_full(load_options.want_thumbnail)
            Else
                'get thumbnail
                If try_load_cached_thumbnail() Then Return True

                If check_metaimages() Then
                    For Each kvp In properties.meta_images.get_sort_by_length
                        If kvp.Value.can_use_to_preview AndAlso load_meta_and_check(kvp.Value, thumbnail256_size) Then
                            Return True
                        End If
                    Next
                End If

                Return load_full(load_options.want_thumbnail)
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Steps through ever costlier sources until embedded images are known. An explicit embedded
    ''' count of 0 stops early; only when there are more than 30 properties does it scan what is
    ''' already read. Then it loads the important properties, and finally all properties.
    ''' </summary>
    Private Function check_metaimages() As Boolean
        If properties.meta_images.count > 0 Then Return True

        Dim embeded_count As Int32
        If properties.try_get_int_value("viewer_general.embeded_images", embeded_count) AndAlso embeded_count = 0 Then Return False

        If properties.count > 30 Then
            properties.meta_images.extract_from_properties()
            If properties.meta_images.count > 0 Then Return True
        End If

        load_important_properties(Me)
        If properties.meta_images.count > 0 Then Return True

        load_properties(Me)
        If properties.meta_images.count > 0 Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Returns True at once when the file already holds a preview or better; otherwise it loads one
    ''' and confirms it with check_hd_preview.
    ''' </summary>
    Public Function load_preview(ByVal options As load_options) As Boolean
        SyncLock image_load_lock
            If Mode < file_view_mode.preview Then
                properties.check(True)
                ' AndAlso binds tighter than OrElse, so this is (meta images exist And an embedded
                ' preview loads) OrElse a full decode.
                If check_metaimages() AndAlso load_preview_meta() OrElse load_full(options) Then 'if can load 960x960 or fast-heavy load full
                    Return check_hd_preview()
                Else
                    Return False
                End If
            Else
                Return True
            End If
        End SyncLock
    End Function
#End Region

#Region "IMAGES"
    ''' <summary>
    ''' Returns True only when the embedded image meets min_target_size after orientation;
    ''' compare_sides decides the match.
    ''' </summary>
    Private Function load_meta_and_check(ByVal selected_mi As meta_images.image, ByVal min_target_size As Size) As Boolean
        If selected_mi IsNot Nothing Then
            Dim img As pic_loader.pic = pic_loader.load(selected_mi)
            If pic_loader.can_use(img) Then
                Dim actual_size As Size = If((orientation >= 5 AndAlso orientation <= 8), img.size.rotate, img.size)
                If actual_size.compare_sides(min_target_size) >= 0 Then
                    Return try_apply_pic(img, "meta")
                ElseIf selected_mi.type > 1 AndAlso images.max_side < Math.Max(actual_size.Width, actual_size.Height) Then 'bad match but bigger
                    try_apply_pic(img, "meta")
                Else
                    img.dispose()
                End If
            End If
        End If

        Return False
    End Function

    Private Function load_preview_meta() As Boolean
        Dim selected_mi As meta_images.image = select_meta_image(file_view_mode.preview)
        Return load_meta_and_check(selected_mi, New Size(960, 960))
    End Function

    Private Function load_thumbnail_meta() As Boolean
        Dim selected_mi As meta_images.image = select_meta_image(file_view_mode.thumbnail)
        Return load_meta_and_check(selected_mi, thumbnail256_size)
    End Function

    ''' <summary>
    ''' Preference per mode: for preview the HD preview then the plain preview; for thumbnail the
    ''' preview, then thumbnail, then small thumbnail; for full only the JPEG from a RAW. Other
    ''' modes get Nothing.
    ''' </summary>
    Private Function select_meta_image(ByVal type_size As file_view_mode) As meta_images.image
        Dim selected_mi As meta_images.image
        If properties.meta_images.count = 0 Then
            Return Nothing
        Else
            Select Case type_size
                Case file_view_mode.preview
                    If properties.meta_images.try_get_by_type(preview_hd, selected_mi) Then
                        Return selected_mi
                    ElseIf properties.meta_images.try_get_by_type(preview, selected_mi) Then
                        Return selected_mi
                    End If
                Case file_view_mode.thumbnail
                    If properties.meta_images.try_get_by_type(preview, selected_mi) Then
                        Return selected_mi
                    ElseIf properties.meta_images.try_get_by_type(thumbnail, selected_mi) Then
                        Return selected_mi
                    ElseIf properties.meta_images.try_get_by_type(small_thumbnail, selected_mi) Then
                        Return selected_mi
                    End If
                Case file_view_mode.full
                    If properties.meta_images.try_get_by_type(jpeg_from_raw, selected_mi) Then
                        Return selected_mi
                    End If
            End Select
            Return Nothing
        End If
    End Function
#End Region

    ''' <summary>
    ''' Shadows rather than overrides, so only calls through a file-typed reference return the path.
    ''' </summary>
    Public Shadows Function ToString() As String
        Return path
    End Function

    ''' <summary>
    ''' Ordered so that load_preview can test Mode below preview with a plain less-than.
    ''' </summary>
    Public Enum file_view_mode As Byte
        not_set = 0
        icon = 1
        thumbnail = 2
        preview = 3
        full = 4
    End Enum

    ''' <summary>
    ''' Works out the level from the top image of the stack, not from which loader ran.
    ''' </summary>
    Public ReadOnly Property Mode As file_view_mode
        Get
            Dim img As universal = images.image
            If img Is Nothing OrElse images.max_side = 0 OrElse properties Is Nothing OrElse properties.count = 0 Then
                Return file_view_mode.not_set
            ElseIf is_icon Then
                Return file_view_mode.icon
            ElseIf (originalWidth = 0 OrElse originalHeight = 0) AndAlso is_image(file_info.extension) Then
                Return file_view_mode.thumbnail
            Else
                Dim target_size As New Size(originalWidth, originalHeight)
                Dim current_size As Size = img.size
                ' Reported as full when compare_square of the original against the current image
                ' is not positive.
                If target_size.compare_square(current_size) <= 0 Then
                    Return file_view_mode.full
                ElseIf Math.Max(current_size.Width, current_size.Height) < (preview_hd_max - thumbnail256_max) \ 2 + thumbnail256_max Then
                    Return file_view_mode.thumbnail
                Else
                    Return file_view_mode.preview
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' 0 while alive, -1 after Dispose; is_disposed turns the Integer into a Boolean, so -1 reads
    ''' as True.
    ''' </summary>
    Private disposed_flag As Integer = 0

    Public Function is_disposed() As Boolean
        Return disposed_flag
    End Function

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Exchange makes the cleanup and the instance decrement run once even if Dispose is called
        ' concurrently or repeatedly.
        If Interlocked.Exchange(disposed_flag, -1) = 0 Then
            If disposing Then
                ' Taken so images are not cleared in the middle of a load on another thread.
                SyncLock image_load_lock
                    images.clear()
                End SyncLock
            End If

            Interlocked.Decrement(instances)
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Every public path goes through this so that the instance count stays accurate.
    ''' </summary>
    Private Sub New() 'no spoof
        Interlocked.Increment(instances)
    End Sub

    ''' <summary>
    ''' When the path does not exist, file_info stays a default structure with Nothing strings and
    ''' zero length.
    ''' </summary>
    Friend Sub New(ByVal path As String)
        Me.New()

        Me.path = path
        properties = New file_properties(Me)
        properties.item("directory") = path

        Dim inf As New System.IO.FileInfo(path)
        If inf.Exists Then file_info = New _file_information(path, inf.Length, inf.LastWriteTime, inf.CreationTime)
        inf = Nothing
    End Sub

    ''' <summary>
    ''' Builds file_info from directory-listing data, so no extra disk query is made per file.
    ''' </summary>
    Friend Sub New(ByVal FileData As core.IOF.common.WIN32_FIND_DATA)
        Me.New()

        Me.path = FileData.file_name_with_path
        Me.properties = New file_properties(Me)
        Me.properties.item("directory") = path
        Me.file_info = New _file_information(path, FileData.attribute.lenght, FileData.attribute.LastWriteTime.to_date, FileData.attribute.CreationTime.to_date)
    End Sub

    Public Shared Function from_file(ByVal file_name As String) As file
        Return New file(file_name)
    End Function

#Region "cache writers"
    ''' <summary>
    ''' Set only while this file holds a writer reference on the cache entry for its path.
    ''' </summary>
    Private cache_holder As cache.cache_file = Nothing

    ''' <summary>
    ''' True when the cache entry currently registered for this path is the one this file holds as
    ''' writer.
    ''' </summary>
    Friend Function is_cache_write_lock() As Boolean
        Return ReferenceEquals(cache.holders.get(path), cache_holder)
    End Function

    ''' <summary>
    ''' Registers as writer on the path's cache entry, then spins until this file's slot is empty
    ''' before claiming it; callers must pair it with i_no_more_write_cache.
    ''' </summary>
    Friend Sub i_will_write_cache()
        Dim cc As cache_file = cache.holders.get(path)
        cc.add_writer_reference()

        SpinWait.SpinUntil(Function() Interlocked.CompareExchange(cache_holder, cc, Nothing) Is Nothing)
    End Sub

    ''' <summary>
    ''' Releases the writer reference and frees the slot; calling it without a prior claim does
    ''' nothing.
    ''' </summary>
    Friend Sub i_no_more_write_cache()
        If cache_holder IsNot Nothing Then
            cache_holder.remove_writer_reference()
            cache_holder = Nothing
        End If
    End Sub
#End Region

    ''' <summary>
    ''' File facts gathered once at construction: extension without dot, file name, a name with copy
    ''' markers stripped for grouping, size and timestamps.
    ''' </summary>
    Structure _file_information
        Public [extension], name, crop_name As String
        Public length As Int64
        Public last_write_time, create_time As Date

        ''' <summary>
        ''' Like patterns removed from the end of the name in this order; Option Compare Text makes
        ''' the matching case-insensitive.
        ''' </summary>
        Private Shared crop_pattern As String() = {"_#", "(*)", "[[]*]", "— копия", " копия"}

        Public Sub New(ByVal path As String, ByVal length As Long, ByVal last_write_time As Date, ByVal create_time As Date)
            Me.extension = (core.IOF.common.path.get_extension(path).without_dot)
            Me.name = (core.IOF.common.path.get_file_name(path))
            Me.crop_name = crop_file_name(name)
            Me.length = length
            Me.last_write_time = last_write_time
            Me.create_time = create_time
        End Sub

        Private Shared Function crop_file_name(ByVal path As String) As String
            Dim result As String = core.IOF.common.path.get_file_name_without_extension(path)
            For Each pattern In crop_pattern
                result = delete_from_end(result, pattern)
            Next
            Return result
        End Function

        ''' <summary>
        ''' Finds the earliest start position from which the tail still matches the pattern, then
        ''' keeps the text before it. For "photo_1" with "_#", positions 1 to 6 match and 7 ends the
        ''' loop, so Mid(1, 5) gives "photo"; "img (2)" with "(*)" gives "img" after Trim.
        ''' </summary>
        Private Shared Function delete_from_end(ByVal strd As String, ByVal delete_pattern As String) As String
            Dim pattern As String = ("*" & delete_pattern)
            If strd Like pattern Then
                Dim i As Integer = 1
                Do While i < Len(strd) AndAlso Mid(strd, i) Like pattern
                    i += 1
                Loop
                Return Trim(Mid(strd, 1, i - 2))
            Else
                Return strd
            End If
        End Function
    End Structure
End Class
