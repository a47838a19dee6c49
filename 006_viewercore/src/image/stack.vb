' Keeps the resampled versions of one file's image, with at most one image for each longest-side
' length. It finds an existing image or resamples a larger one into the size asked for, and tracks
' the biggest image in a lazily rebuilt cache. It raises events that let handlers veto adds and
' removals. When thumbnail caching is on, it writes thumbnail-sized images into the parent file's
' cache. rotate turns every image and then updates the parent's orientation, dimensions and cached
' thumbnail while holding the parent's image lock.
Imports viewer_core.base
Imports viewer_core.contract
Imports viewer_core.image.operation
Imports viewer_core.universal
Imports System.Collections.Concurrent
Imports core.extensions
Namespace image
Public Class stack
    Shared Sub New()
        ensure_loaded()
    End Sub
    Public ReadOnly parent As viewer_core.file
    Public Event maximum_size_image_update As EventHandler(Of image_stack_event_arguments)
    Public Event image_update As EventHandler(Of image_stack_event_arguments)
    Public Event image_remove As EventHandler(Of image_stack_event_arguments)
    ''' <summary>
    ''' Keyed by max_side, so 800x600 and 600x800 share key 800 and the later push replaces the
    ''' earlier one.
    ''' </summary>
    Private _images As New ConcurrentDictionary(Of Integer, universal)
    ''' <summary>
    ''' Cached result of biggest. Every change to the set resets it to Nothing so that biggest
    ''' rescans.
    ''' </summary>
    Private _max As universal
    Public Sub New(ByVal parent As viewer_core.file)
        Me.parent = parent
    End Sub
    Public ReadOnly Property image As universal
        Get
            Return biggest
        End Get
    End Property
    Public ReadOnly Property images As List(Of universal)
        Get
            ' A new list each call, so changes to it do not reach the stack.
            Return _images.Values.ToList
        End Get
    End Property
    Public ReadOnly Property count As Integer
        Get
            Return _images.Count
        End Get
    End Property
    Public Overrides Function ToString() As String
        Dim a = _images.Values.ToArray
        ' Sorted with compare_images and joined as "WxH" entries separated by three spaces.
        Array.Sort(a, AddressOf compare_images)
        Dim tmp() As String = Nothing
        For Each i In a
            _String.push(tmp, i.width & "x" & i.height)
        Next
        Return Join(tmp, "   ")
    End Function
    Private ReadOnly Property biggest As universal
        Get
            SyncLock Me
                ' A cached value is returned without scanning. If the stack is empty the scan
                ' leaves _max Nothing.
                If Not _max Is Nothing Then Return _max
                For Each a In _images
                    If _max Is Nothing OrElse _max.max_side < a.Value.max_side Then _max = a.Value
                Next
                Return _max
            End SyncLock
        End Get
    End Property
    Public Function is_size_present(ByVal size As Drawing.Size) As Boolean
        Dim result As universal
        ' Looks up by the longer side and then needs an exact match. Asking for 600x800 when
        ' 800x600 is stored returns False.
        If _images.TryGetValue(Math.Max(size.Width, size.Height), result) Then
            Return result.size = size
        End If
        Return False
    End Function
    Private Function remove(ByVal images As IEnumerable(Of universal)) As Boolean
        Dim result = False
        For Each i In images
            ' remove(i) comes before OrElse so it runs for every image, even after an earlier one
            ' returned True.
            result = remove(i) OrElse result
        Next
        Return result
    End Function
    Public Function remove(ByVal image As universal) As Boolean
        If image Is Nothing Then Return False
        Dim p As universal
        Dim a As New image_stack_event_arguments(image)
        ' Raised before membership is checked, so handlers also see images that are not in the
        ' stack. Setting cancel keeps the image.
        RaiseEvent image_remove(Me, a)
        ' Only the exact stored instance is removed, not another image of the same max_side.
        If Not a.cancel AndAlso _images.TryGetValue(image.max_side, p) AndAlso p Is image Then
            ' biggest is read before removal so the code can tell whether the removed image was
            ' the maximum. In that case a new maximum is announced, unless the stack is now empty.
            Dim max = biggest
            _images.TryRemove(image.max_side, Nothing)
            If max Is image Then
                _max = Nothing
                If Not biggest Is Nothing Then
                    RaiseEvent maximum_size_image_update(Me, New image_stack_event_arguments(biggest))
                End If
            End If
            ' The stack disposes every image it removes, so callers must not keep using it.
            image.Dispose()
            Return True
        Else
            Return False
        End If
    End Function
    Public Function add(ByVal image As universal) As Boolean
        If image Is Nothing Then Return False
        Return collection_push(image)
    End Function
    Public Function contains(ByVal image As universal) As Boolean
        If image Is Nothing Then Return False
        Dim p As universal
        ' Membership is by reference, not by size.
        If _images.TryGetValue(image.max_side, p) Then
            Return p Is image
        Else
            Return False
        End If
    End Function
    Public Function get_image_by_max_side(ByVal max_width As Integer, ByVal max_height As Integer) As universal
        ' Returns the first image that fills one limit exactly and fits the other. With limits
        ' 1024x768, both 1024x500 and 1000x768 qualify, and the dictionary's enumeration order
        ' decides which is returned.
        For Each i In _images
            Dim a = i.Value
            If a.height = max_height AndAlso a.width <= max_width Then Return i.Value
            If a.width = max_width AndAlso a.height <= max_height Then Return i.Value
            a = Nothing
        Next
        Return Nothing
    End Function
    Public Function get_or_make_image_by_max_side(ByVal max_width As Integer, ByVal max_height As Integer) As universal
        Dim _a = get_image_by_max_side(max_width, max_height)
        If _a.can_use Then Return _a
        ' If nothing fits, a new size is derived from the biggest image and produced through
        ' make_image.
        Return make_image(image.size.get_size_to_resample(max_width, max_height), bitmap_resample_quality.Standart)
    End Function
    Public Function get_image_by_size(ByVal size As Drawing.Size) As universal
        Dim mini As universal
        If _images.TryGetValue(Math.Max(size.Width, size.Height), mini) AndAlso mini.size = size Then Return mini
        Return Nothing
    End Function
    Public Function get_image_smaller(ByRef size As Drawing.Size) As universal
        Dim current As universal
        Dim winer As universal
        ' An exact size match wins at once. Otherwise an image sharing either dimension is
        ' returned as soon as it is found.
        If _images.TryGetValue(Math.Max(size.Width, size.Height), winer) AndAlso winer.size = size Then
            Return winer
        Else
            Dim max_width As Integer
            For Each d In _images
                current = d.Value
                If size.Width = current.size.Width OrElse size.Height = current.size.Height Then Return current
                If current.width <= size.Width AndAlso current.height <= size.Height Then
                    ' Among images that fit inside size, the widest is kept. For 500x400 with
                    ' 800x600, 400x300 and 200x150 stored, the result is 400x300.
                    If winer Is Nothing OrElse max_width < current.width Then
                        winer = current
                        max_width = current.width
                    End If
                End If
            Next
            If Not winer Is Nothing Then
                Return winer
            Else
                Return Nothing
            End If
        End If
    End Function
    Public Function get_image_bigger(ByRef size As Drawing.Size, Optional ByVal resampled_from As Integer = -1) As universal
        Dim current As universal
        Dim winer As universal
        For Each d In _images
            current = d.Value
            ' An image qualifies when either its source side or its own longest side reaches
            ' resampled_from. The default -1 accepts every image.
            If current.info.resampled_from >= resampled_from OrElse current.max_side >= resampled_from Then
                If current.width > size.Width AndAlso current.height > size.Height Then
                    ' A VB local declared without an initializer inside a loop keeps its value
                    ' between iterations, so min_width tracks the narrowest candidate so far.
                    Dim min_width As Integer
                    ' Picks the narrowest image that is strictly larger in both dimensions, and an
                    ' exact size match returns at once.
                    If winer Is Nothing OrElse min_width > current.width Then
                        winer = current
                        min_width = current.width
                    End If
                ElseIf size = current.size Then
                    Return current
                End If
            End If
        Next
        If Not winer Is Nothing Then
            Return winer
        Else
            Return Nothing
        End If
    End Function
    Private Function get_image_to_resize(ByRef size As Drawing.Size, Optional ByVal resampled_from As Integer = -1) As universal
        Dim current As universal
        Dim winer As universal
        For Each d In _images
            current = d.Value
            If current.info.resampled_from >= resampled_from OrElse current.max_side >= resampled_from Then
                ' A source must exceed the target by 30% on both sides. For 400x300 that means
                ' wider than 520 and taller than 390, which leaves room for downscaling.
                If current.width > size.Width * 1.3 AndAlso current.height > size.Height * 1.3 Then
                    Dim min_width As Integer
                    If winer Is Nothing OrElse min_width > current.width Then
                        winer = current
                        min_width = current.width
                    End If
                ElseIf size = current.size Then
                    Return current
                End If
            End If
        Next
        If Not winer Is Nothing Then
            Return winer
        Else
            Return Nothing
        End If
    End Function
    Public Function max_side() As Integer
        If _images.Count > 0 Then
            Dim m = biggest
            If Not m Is Nothing Then
                Return m.max_side
            End If
        End If
        ' An empty stack reports 0.
        Return 0
    End Function
    Private Function resample(ByVal Item As universal, ByVal Size As Drawing.Size, ByVal Quality As bitmap_resample_quality) As universal
        ' The function's return variable is used directly, so an unusable result is still
        ' returned, just not pushed. A push can also be refused, and the new image is returned
        ' anyway.
        Resample = New universal(Item, Size, Quality)
        If Resample.can_use Then
            Me.collection_push(Resample)
        Else
            Exit Function
        End If
    End Function
    Public Function make_image(ByVal size As Drawing.Size, ByVal quality As bitmap_resample_quality) As universal
        Dim m = get_image_by_size(size)
        ' An exact-size resample is reused only if its source was at least as large as today's
        ' biggest, so a copy made from a smaller source gets rebuilt.
        If m.can_use AndAlso m.info.is_resampled AndAlso m.info.resampled_from >= max_side() Then
            Return m
        End If
        m = get_image_to_resize(size, max_side)
        ' With no source 30% larger, the biggest image is the source.
        If Not m.can_use Then m = biggest
        If m.can_use Then
            If (m.size = size) Then Return m
            ' Downscaling only: a source narrower than the target gives Nothing, and upsample
            ' covers enlarging.
            If m.size.Width < size.Width Then Return Nothing
            SyncLock Me
                ' Checked again under the lock because another thread may have produced this size
                ' after the first check.
                Dim i = get_image_by_size(size)
                If i.can_use AndAlso i.info.is_resampled AndAlso i.info.resampled_from >= Math.Max(m.max_side, m.info.resampled_from) Then
                    Return i
                End If
                ' Not binds tighter than And, so BitmapSource is called when the content flags
                ' lack the bitmap bit.
                If Not m.content And universal.universal_content_type.bitmap Then m.BitmapSource()
                Dim r = Me.resample(m, size, quality)
                If r.can_use Then
                    Return r
                Else
                    Return Nothing
                End If
            End SyncLock
        Else
            Return Nothing
        End If
    End Function
    Public Function upsample(ByVal new_size As Drawing.Size, ByVal Quality As bitmap_resample_quality) As universal
        Dim r = get_image_smaller(new_size)
        If r.can_use Then
            ' The enlarged image is not pushed into the stack, so the caller owns it.
            Return New universal(r, new_size, Quality)
        Else
            Return Nothing
        End If
    End Function
    Public Function make_image(ByVal width As Integer, ByVal height As Integer, ByVal quality As bitmap_resample_quality) As universal
        If _images.Count = 0 Then
            Return Nothing
        ElseIf biggest.width < width AndAlso biggest.height < height Then
            Return biggest
        Else
            Return make_image(New Drawing.Size(width, height), quality)
        End If
    End Function
    Public Function make_image(ByVal max_side As Integer, ByVal Quality As bitmap_resample_quality) As universal
        If _images.Count = 0 Then
            Return Nothing
        ElseIf Me.max_side() < max_side Then
            Return biggest
        Else
            Return make_image(image.size.get_size_to_resample(max_side, 0), Quality)
        End If
    End Function
    Public Function make_image_in_dimension(ByVal MaxWidth As Integer, ByVal MaxHeight As Integer, ByVal Quality As bitmap_resample_quality) As universal
        Dim l = biggest
        If Not l Is Nothing Then
            ' The target size is derived from the biggest image only when that image reaches the
            ' box in at least one dimension.
            If Not (l.width < MaxWidth AndAlso l.height < MaxHeight) Then
                Return make_image(l.size.get_size_to_resample(MaxWidth, MaxHeight), Quality)
            Else
                Return l
            End If
        Else
            Return Nothing
        End If
    End Function
    Public Sub rotate(ByVal type As Drawing.RotateFlipType)
        If type = Drawing.RotateFlipType.RotateNoneFlipNone Then Exit Sub
        If Not Me.parent Is Nothing Then
            ' The parent's image lock is held from here until the end, across the rotation and all
            ' cache writes, and the parent's cache-write flag is raised.
            Threading.Monitor.Enter(Me.parent.image_load_lock)
            Me.parent.i_will_write_cache()
        End If
        SyncLock Me
            For Each img In _images.Values
                img.rotate(type)
            Next
        End SyncLock
        If Not Me.parent Is Nothing Then
            Dim Orientation = Me.parent.orientation
            ' Indexed by the current orientation value and giving the value after one 90-degree
            ' turn or an X flip. Larger turns apply the 90-degree table two or three times, and
            ' the flip variants apply the rotation first and then the flip.
            Static Darwing_Orientation_Rotate90 As Integer() = {6, 6, 7, 8, 5, 2, 3, 4, 1}
            Static Darwing_Orientation_Rotate_X As Integer() = {2, 2, 1, 4, 3, 6, 5, 8, 7}
            Select Case type
                Case Drawing.RotateFlipType.Rotate90FlipNone : Orientation = Darwing_Orientation_Rotate90(Orientation)
                Case Drawing.RotateFlipType.Rotate180FlipNone : Orientation = Darwing_Orientation_Rotate90(Darwing_Orientation_Rotate90(Orientation))
                Case Drawing.RotateFlipType.Rotate270FlipNone : Orientation = Darwing_Orientation_Rotate90(Darwing_Orientation_Rotate90(Darwing_Orientation_Rotate90(Orientation)))
                Case Drawing.RotateFlipType.RotateNoneFlipX : Orientation = Darwing_Orientation_Rotate_X(Orientation)
                Case Drawing.RotateFlipType.Rotate90FlipX : Orientation = Darwing_Orientation_Rotate_X(Darwing_Orientation_Rotate90(Orientation))
                Case Drawing.RotateFlipType.Rotate180FlipX : Orientation = Darwing_Orientation_Rotate_X(Darwing_Orientation_Rotate90(Darwing_Orientation_Rotate90(Orientation)))
                Case Drawing.RotateFlipType.Rotate270FlipX : Orientation = Darwing_Orientation_Rotate_X(Darwing_Orientation_Rotate90(Darwing_Orientation_Rotate90(Darwing_Orientation_Rotate90(Orientation))))
                Case Else : Throw New Exception("Попытка повернуть изображение как то не так")
            End Select
            With Me.parent
                Select Case type
                    ' Quarter turns swap the stored original width and height.
                    Case Drawing.RotateFlipType.Rotate90FlipNone, Drawing.RotateFlipType.Rotate270FlipNone, _
                        Drawing.RotateFlipType.Rotate90FlipX, Drawing.RotateFlipType.Rotate270FlipX
                        Dim width = .originalWidth
                        Dim height = .originalHeight
                        width.swap(height)
                        .properties("viewer_general.image_width") = width
                        .properties("viewer_general.image_height") = height
                End Select
                .properties("viewer_general.orientation") = Orientation
                .properties.call_size_updated()
                ' Saves a high-quality thumbnail-sized image from the rotated stack and then the
                ' properties, before the cache-write flag is released.
                cache.common.save_bitmap(make_image(biggest.size.get_size_to_resample(thumbnail256_size_width, thumbnail256_size_height), bitmap_resample_quality.HighQuality), .path)
                cache.common.save_important_properties(Me.parent)
                cache.common.save_properties(Me.parent)
                .i_no_more_write_cache()
            End With
            Threading.Monitor.Exit(Me.parent.image_load_lock)
        End If
    End Sub
    Private Function collection_push(ByVal image As universal) As Boolean
        Dim m As Drawing.Size
        SyncLock Me
            Dim max = max_side()
            Dim n = image.max_side
            Dim p As universal = Nothing
            If _images.TryGetValue(n, p) Then
                ' Pushing the same instance again counts as success and changes nothing.
                If p Is image Then Return True
                ' An existing entry resampled from a larger source is kept, and the new image is
                ' refused.
                If p.can_use AndAlso p.info.resampled_from > image.info.resampled_from Then Return False
            End If
            image.parent = Me
            _images(n) = image
            _max = Nothing
            Dim a As New image_stack_event_arguments(image)
            ' An image at least as long as the old maximum becomes _max, and the maximum event
            ' fires before image_update and before any cancel.
            If n >= max Then
                _max = image
                RaiseEvent maximum_size_image_update(Me, a)
            End If
            RaiseEvent image_update(Me, a)
            ' A handler can cancel, which puts back the entry it replaced (or takes it out) and
            ' makes push report False.
            If a.cancel Then
                If p Is Nothing Then _images.TryRemove(n, Nothing) Else _images(n) = p
                _max = Nothing
                Return False
            End If
            m = biggest.size
        End SyncLock
        ' Everything below only writes the thumbnail cache, so it is skipped when caching is off
        ' or there is no parent file.
        If Not viewer_core.globals.settings.make_cached_thumbnails OrElse Me.parent Is Nothing Then Return True
        If is_thumbnail256(image.size) Then
            ' A thumbnail-sized resample is cached only if its source is no larger than the
            ' current biggest and the cache judges it better. The write flag is taken only when
            ' the caller does not already hold it.
            If image.info.is_resampled AndAlso image.info.resampled_from <= max_side() AndAlso cache.common.is_my_image_better_than_cached(Me.parent.path, image) Then
                With Me.parent
                    If Not .is_cache_write_lock Then
                        .i_will_write_cache()
                        cache.common.save_bitmap(image, .path)
                        .i_no_more_write_cache()
                    Else
                        cache.common.save_bitmap(image, .path)
                    End If
                End With
            End If
        ElseIf _max Is image AndAlso _SIZE.compare_sides(thumbnail256_size, m) < 0 AndAlso cache.common.is_my_image_better_than_cached(Me.parent.path, image) Then
            If Threading.Thread.CurrentThread.IsBackground Then
                Me.update_thumbnail()
            Else
                Threading.ThreadPool.QueueUserWorkItem(Sub() Me.update_thumbnail())
            End If
        End If
        Return True
    End Function
    Private Sub update_thumbnail()
        If Not Threading.Thread.CurrentThread.IsBackground Then wait_UI()
        ' Produces the thumbnail size through make_image. A new resample is pushed back through
        ' collection_push, whose thumbnail branch then saves it to the cache.
        Me.make_image_in_dimension(thumbnail256_size_width, thumbnail256_size_height, bitmap_resample_quality.HighQuality)
    End Sub
    Public Sub clear()
        Dim mass As ICollection(Of universal)
        SyncLock Me
            ' ConcurrentDictionary.Values returns a copy, so the images can still be disposed
            ' after Clear empties the dictionary.
            mass = _images.Values
            _images.Clear()
            For Each i In mass
                i.Dispose()
            Next
            _max = Nothing
        End SyncLock
    End Sub
    Public Sub clear(ByVal save As IEnumerable(Of universal))
        SyncLock Me
            ' Goes through remove, so the events fire and each removed image is disposed. A
            ' handler's cancel keeps an image.
            remove(_images.Values.Except(save))
            _max = Nothing
        End SyncLock
    End Sub
    Public Sub clear(ByVal max_side As Integer)
        SyncLock Me
            ' Drops the images whose longest side exceeds max_side.
            remove(_images.Values.Where(Function(i) i.max_side > max_side))
            _max = Nothing
        End SyncLock
    End Sub
    Public Sub clear(ByVal max_size As Drawing.Size)
        SyncLock Me
            ' Drops the images larger than max_size in either dimension.
            remove(_images.Values.Where(Function(i) i.width > max_size.Width OrElse i.height > max_size.Height))
            _max = Nothing
        End SyncLock
    End Sub
#Region "inner class"
    Public Class image_stack_event_arguments
        Inherits EventArgs
        Public image As universal
        ''' <summary>
        ''' Read by remove and collection_push after the event. Setting it to True vetoes the
        ''' removal or the push.
        ''' </summary>
        Public cancel As Boolean = False
        Public Sub New(ByVal img As universal)
            Me.image = img
        End Sub
    End Class
#End Region
End Class
End Namespace
