' Serves Windows shell thumbnails for image files. The shell first hands over a file path through
' IInitializeWithFile or IPersistFile.Load. It then asks for a bitmap either through IExtractImage
' (GetLocation, then Extract) or through IThumbnailProvider.GetThumbnail. The abstract base keeps
' the path, opens the file through viewer_core's shared file registry, and asks the subclass's
' get_bitmap for a Bitmap at the requested size, turning it into an HBITMAP on demand. The
' concrete provider draws the file's preloaded image fitted to the box and enlarges small images
' by an integer factor. It can add an info strip and a type badge, and draws a text tile for a
' disposed file.
Imports System.Drawing
Imports System.Drawing.Imaging

<System.Runtime.InteropServices.ComVisible(False)>
Public MustInherit Class universal_thumbnail_handler_base
    Implements IExtractImage, System.Runtime.InteropServices.ComTypes.IPersistFile, IThumbnailProvider, IInitializeWithFile
    ''' <summary>
    ''' Set by Load. load_image_x uses it to open the file, and GetLocation copies it into the
    ''' shell's buffer.
    ''' </summary>
    Private _file_name As String
    ''' <summary>
    ''' Obtained from the shared registry via append_global_file. unload_resources returns it with
    ''' remove_global_file.
    ''' </summary>
    Private _file As viewer_core.file
    Private xsize As Size
    ''' <summary>
    ''' Built by load_image_x and reused by Extract and GetThumbnail. Nothing means no load has
    ''' succeeded yet.
    ''' </summary>
    Private bmp As Bitmap
    ''' <summary>
    ''' The last GDI handle created by GetHbitmap and handed to the shell.
    ''' </summary>
    Private hbmp As IntPtr
    ''' <summary>
    ''' Renders a thumbnail that fits the given box. Returning Nothing leaves GetLocation's path and
    ''' size untouched and makes Extract return no handle.
    ''' </summary>
    Public MustOverride Function get_bitmap(file As viewer_core.file, size As Size) As Bitmap
    ''' <summary>
    ''' Для загрузки картинки, вернуть iSIZE структуру с размерами картинки. 
    ''' </summary>
    ''' <param name="pszPathBuffer">Имя файла.</param>
    ''' <param name="cchMax">Размер буфера pszPathBuffer в байтах.</param>
    ''' <param name="pdwPriority">Приоритет обработки. Рекомендуется выставить в IExtractImagePriority.IEIT_PRIORITY_NORMAL </param>
    ''' <param name="prgSize">Рекомендуемый размер миниатюры. Но на самом деле можно сделать и другой. </param>
    ''' <param name="dwRecClrDepth">Рекомендуемая цветовая глубина, обычно 32.</param>
    ''' <param name="pdwFlags">Рекомендуется выставить IEIFLAG_SCREEN. Большое разнообразие режимов, но лучше их не использовать</param>
    Public Sub GetLocation(<Runtime.InteropServices.Out(), Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPWStr)> pszPathBuffer As System.Text.StringBuilder, _
         ByVal cchMax As Integer, ByRef pdwPriority As Integer, ByRef prgSize As iSIZE, ByVal dwRecClrDepth As Integer, <Runtime.InteropServices.Out()> ByRef _flags As IExtractImageFlags) Implements IExtractImage.GetLocation
        ' The bitmap is built here at the size the shell requested. A 0x0 request falls back to
        ' thumbnail256_size inside load_image_x.
        load_image_x(prgSize.get_size)
        ' Reports the real bitmap size, which can differ from the request because get_bitmap keeps
        ' the aspect ratio and may add an info strip.
        If bmp IsNot Nothing Then prgSize = New iSIZE(bmp.Width, bmp.Height)
        ' Copies at most cchMax - 1 characters, leaving room for the terminator; with cchMax 260,
        ' a 300-character path keeps its first 259 characters.
        If bmp IsNot Nothing Then pszPathBuffer.Clear().Append(_file_name, 0, Math.Min(_file_name.Length, cchMax - 1))
        ' These flags are returned whether or not a bitmap was built.
        _flags = IExtractImageFlags.OriginalSize Or IExtractImageFlags.NoStamp Or IExtractImageFlags.NoBorder
    End Sub

    Public Sub Extract(ByRef phBmpThumbnail As IntPtr) Implements IExtractImage.Extract
        ' A bitmap whose pixel format is DontCare is treated as unusable.
        If bmp IsNot Nothing AndAlso bmp.PixelFormat <> PixelFormat.DontCare Then
            ' Each call creates a new GDI bitmap from bmp.
            hbmp = bmp.GetHbitmap
            phBmpThumbnail = hbmp
        End If
    End Sub

    Private Sub load_image_x(size As Size)
        Dim xw = Stopwatch.StartNew
        Try
            ' Open failures are swallowed and _file keeps its earlier value, Nothing on a first
            ' call, so no bitmap is produced.
            _file = viewer_core.com_extended.common.append_global_file(_file_name)
        Catch ex As Exception

        End Try
        If _file IsNot Nothing Then
            Dim t = size
            If t.IsEmpty Then t = viewer_core.image.extension.thumbnail256_size
            Try
                ' Rendering exceptions are swallowed, leaving bmp as it was before the call.
                bmp = get_bitmap(_file, t)
                If bmp IsNot Nothing Then
                    Dim _format = bmp.PixelFormat
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Это реализация IPersistFile.
    ''' </summary>
    Public Sub Load(pszFileName As String, dwMode As Integer) Implements System.Runtime.InteropServices.ComTypes.IPersistFile.Load
        ' Only the path is recorded; nothing is opened until a bitmap is requested. dwMode is not
        ' used.
        Me._file_name = pszFileName
    End Sub
    Public Sub GetClassID(ByRef pClassID As System.Guid) Implements System.Runtime.InteropServices.ComTypes.IPersistFile.GetClassID

    End Sub

    Public Sub GetCurFile(ByRef ppszFileName As String) Implements System.Runtime.InteropServices.ComTypes.IPersistFile.GetCurFile

    End Sub
    Public Sub Save(pszFileName As String, fRemember As Boolean) Implements System.Runtime.InteropServices.ComTypes.IPersistFile.Save

    End Sub
    Public Sub SaveCompleted(pszFileName As String) Implements System.Runtime.InteropServices.ComTypes.IPersistFile.SaveCompleted

    End Sub
    Public Function IsDirty() As Integer Implements System.Runtime.InteropServices.ComTypes.IPersistFile.IsDirty

    End Function

    ''' <summary>
    ''' На данный момент, эта функция НЕ имеет значения в отображении эскизов. 
    ''' Т.е. в системе неважно, что она возвращает. Для которой устанавливается 
    ''' размер thumbnail'а. Сейчас для Windows 7 это 256 пикселей. В то
    ''' время, как эскизы в проводнике обычно не превышают размер 128 пикселей. 
    ''' А обычно размер 48...80.
    ''' </summary>
    Public Sub GetThumbnail(cx As UInteger, <Runtime.InteropServices.Out()> ByRef phbmp As System.IntPtr, <Runtime.InteropServices.Out()> ByRef pdwAlpha As AlphaType) Implements IThumbnailProvider.GetThumbnail
        ' Fast path for when GetLocation or an earlier call already built the bitmap.
        If bmp IsNot Nothing AndAlso bmp.PixelFormat <> PixelFormat.DontCare Then
            hbmp = bmp.GetHbitmap
            phbmp = hbmp
            ' PixelFormat is a bit field, so a nonzero And with Alpha means the format stores
            ' alpha; Format32bppArgb, for example, reports WTSAT_ARGB.
            If bmp.PixelFormat And PixelFormat.Alpha Then
                pdwAlpha = AlphaType.WTSAT_ARGB
            Else
                pdwAlpha = AlphaType.WTSAT_RGB
            End If
        Else
            If Not String.IsNullOrWhiteSpace(_file_name) Then
                ' Loads into a cx-by-cx box. On success the recursive call takes the first branch,
                ' so recursion goes at most one level deep.
                load_image_x(New Size(cx, cx))
                If bmp IsNot Nothing AndAlso bmp.PixelFormat <> PixelFormat.DontCare Then
                    GetThumbnail(cx, phbmp, pdwAlpha)
                Else
                    ' Exceptions reach the COM caller as a failure HRESULT.
                    Throw New Exception("не получилось загрузить")
                End If
            Else
                Throw New Exception("имя файла не получено")
            End If
        End If
    End Sub
    Private Sub unload_resources()
        If _file IsNot Nothing Then
            viewer_core.com_extended.common.remove_global_file(_file)
            _file = Nothing
            bmp = Nothing
        End If
    End Sub
    Public Sub Initialize(<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPWStr)> ByVal pszFilePath As String, ByVal grfMode As UInteger) Implements IInitializeWithFile.Initialize
        ' Goes through the same path as IPersistFile.Load.
        Load(pszFilePath, CInt(grfMode))

    End Sub
End Class


''' <summary>
''' This fixed GUID is the CLSID that the COM_class helpers register, through t.GUID.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.Guid("0F66B88C-773D-49AE-9277-A79A07BB5777")>
Public Class viewer_thumbnail_provider
    Inherits universal_thumbnail_handler_base
    Private Shared over_font As Object = System.Drawing.SystemFonts.DefaultFont
    ''' <summary>
    ''' Used only to measure text. Being shared across instances, it is accessed under SyncLock.
    ''' </summary>
    Private Shared measure_graphics As Graphics = Graphics.FromHwnd(core.core.desktop_window)
    Public Overrides Function get_bitmap(file As viewer_core.file, size As Size) As Bitmap
        ' The info strip applies only when the setting is on and the longest side is in [128,
        ' 1024): 256 qualifies, while 96 and 1024 do not.
        Dim _show_file_name_over_image = My.Settings.info_image_overlay AndAlso
            Math.Max(size.Width, size.Height) >= 128 AndAlso Math.Max(size.Width, size.Height) < 1024
        If _show_file_name_over_image Then
            ' It is also suppressed for files under the Windows folder and for extensions listed
            ' in common.not_use_provider_exts.
            _show_file_name_over_image = _show_file_name_over_image AndAlso
                Not file.path.StartsWith(Environment.GetFolderPath(Environment.SpecialFolder.Windows)) AndAlso
                Not common.not_use_provider_exts.Contains(file.file_info.extension)
        End If


        If Not file.is_disposed Then

            ' Only files with a preloaded thumbnail that are not icons produce an image; every
            ' other case returns Nothing.
            If file.pre_load_thumbnail AndAlso Not file.is_icon Then
                Dim bmp = file.images.image
                If bmp IsNot Nothing Then
                    Dim new_size = core.extensions._size.get_size_to_resample(bmp.size, size.Width, size.Height)
                    Dim b = bmp.Bitmap

                    If Not core.extensions._gfx.can_use(b) Then
                        Return Nothing
                    End If
                    ' This is the floor of the smaller box-to-image ratio. If new_size is 40x30 in
                    ' a 256x256 box, 6.4 and 8.53 give 6, so the image becomes 240x180. The factor
                    ' is capped at 20, and factors of 0 or 1 leave the size unchanged.
                    Dim zoom_factor = CInt(Math.Floor(Math.Min(size.Width / new_size.Width, size.Height / new_size.Height)))
                    If zoom_factor >= 2 Then
                        If zoom_factor > 20 Then zoom_factor = 20
                        new_size.Width = new_size.Width * zoom_factor
                        new_size.Height = new_size.Height * zoom_factor
                    End If


                    Dim ns As Size = new_size

                    ' Portrait images get a square canvas, e.g. 180x240 becomes 240x240; landscape
                    ' canvases keep their shape.
                    If ns.Width < ns.Height Then
                        ns.Width = ns.Height
                    End If

                    Dim info As System.Text.StringBuilder = Nothing
                    Dim info_size As Size
                    Dim out_value As String
                    If _show_file_name_over_image Then
                        info = New System.Text.StringBuilder
                        info.Append(file.file_info.extension)
                        ' Produces text like " 40x30 (x6)" from the source size and the zoom
                        ' factor.
                        If zoom_factor > 1 Then info.AppendFormat(" {1}x{2} (x{0})", zoom_factor, b.Width, b.Height)
                        info.Append(" ")
                        info.Append(core.extensions._string.format_bytes(file.file_info.length))
                        If file.properties.try_get_value("viewer_general.f_number", out_value) Then
                            info.Append(" ")
                            info.Append(out_value)
                        End If
                        If file.properties.try_get_value("viewer_general.ISO", out_value) Then
                            info.Append(" ")
                            info.Append(out_value)
                        End If
                        SyncLock measure_graphics
                            info_size = measure_graphics.MeasureString(info.ToString, over_font).ToSize
                        End SyncLock
                        ' The canvas grows by the strip height plus one pixel but is capped at the
                        ' requested height, so a full-height image has the strip drawn over its
                        ' bottom edge.
                        info_size.Height += 1
                        ns.Height = Math.Min(size.Height, ns.Height + info_size.Height)
                    End If
                    ' The 32-bit ARGB format keeps unpainted areas transparent, which makes
                    ' GetThumbnail report WTSAT_ARGB.
                    Dim bmp2 = New Bitmap(ns.Width, ns.Height, PixelFormat.Format32bppArgb)

                    Using graphic = Graphics.FromImage(bmp2)
                        Dim sourceRect = New Rectangle(Point.Empty, b.Size)
                        Dim destRect = New Rectangle(Point.Empty, new_size)
                        If destRect.Width < ns.Width Then
                            ' Centres horizontally: a 180-wide image on a 240-wide canvas starts
                            ' at X = 30. The image stays at the top edge.
                            destRect.X = Math.Max((ns.Width - destRect.Width) \ 2, 0)
                        End If

                        ' Enlarged images use nearest-neighbour sampling so pixels stay as sharp
                        ' blocks.
                        If zoom_factor > 1 Then
                            graphic.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
                        Else
                            graphic.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBilinear
                        End If
                        graphic.SmoothingMode = Drawing2D.SmoothingMode.None
                        graphic.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit
                        graphic.CompositingQuality = Drawing2D.CompositingQuality.HighSpeed
                        graphic.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                        graphic.DrawImage(b, destRect, sourceRect, GraphicsUnit.Pixel)
                        If _show_file_name_over_image Then
                            Dim over_rect = New Rectangle(0, ns.Height - info_size.Height, ns.Width, info_size.Height)
                            ' The alpha byte 0xC0 makes the strip partly transparent. Static
                            ' locals here are created once per provider instance.
                            Static back_brush = New SolidBrush(Color.FromArgb(&HC0212121))
                            Static font_brush = New SolidBrush(Color.White)
                            graphic.FillRectangle(back_brush, over_rect)
                            graphic.DrawString(info.ToString, over_font, font_brush, over_rect)
                        End If

                        If My.Settings.type_image_overlay Then
                            Dim overlay = get_overlay_for_file(file)
                            ' The badge sits at the right edge, centred on the strip but kept
                            ' inside the canvas. Without a strip, info_size is 0x0 and the badge
                            ' lands at the bottom-right corner.
                            Dim p = New Point(ns.Width - overlay.Width, Math.Min(ns.Height - info_size.Height + (info_size.Height - overlay.Height) \ 2, ns.Height - overlay.Height))
                            graphic.DrawImageUnscaled(overlay, p)
                        End If

                    End Using
                    Return bmp2
                End If
                Return Nothing
            Else
                Return Nothing
            End If
        Else
            ' A disposed file yields a full-size tile with a centred warning and the file name.
            Return make_text_square(size, "Файл удалён" & vbCrLf & file.file_info.name, Color.DarkRed, Color.PapayaWhip)
        End If
    End Function
    Private Function get_overlay_for_file(file As viewer_core.file) As Bitmap
        ' The "nef" and "nrw" extensions get one badge and all others get a second. Each bitmap is
        ' prepared once per instance.
        Select Case file.file_info.extension
            Case "nef", "nrw"
                Static bmp1 = prepare_bitmap(My.Resources.overlay_nikon)
                Return bmp1
            Case Else
                Static bmp2 = prepare_bitmap(My.Resources.overlay_1)
                Return bmp2
        End Select
    End Function
    Private Function prepare_bitmap(i As Image) As Bitmap
        Dim bmp = New Bitmap(i)
        Return bmp
    End Function

    Private Function make_text_square(size As Size, over_text As String, back_color As Color, front_color As Color) As Bitmap
        ' The tile fills the whole requested box, and its text is centred on both axes by the
        ' static StringFormat.
        Dim bmp1 = New Bitmap(size.Width, size.Height, PixelFormat.Format32bppArgb)
        Using graphic = Graphics.FromImage(bmp1)
            graphic.Clear(back_color)
            Dim sourceRect = New Rectangle(Point.Empty, size)
            graphic.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
            graphic.InterpolationMode = Drawing2D.InterpolationMode.Bicubic
            graphic.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
            graphic.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            ' A fresh font is created on each call and disposed after drawing.
            Dim font = New Font(FontFamily.GenericSansSerif, 10, FontStyle.Regular)
            Static sf As New StringFormat() With {
                .Alignment = StringAlignment.Center,
                .LineAlignment = StringAlignment.Center
            }

            Using text_brush = New SolidBrush(front_color)
                graphic.DrawString(over_text, font, text_brush, sourceRect, sf)
            End Using
            font.Dispose()
        End Using
        Return bmp1
    End Function
    Public Function version() As String
        Return "1.1"
    End Function
End Class
