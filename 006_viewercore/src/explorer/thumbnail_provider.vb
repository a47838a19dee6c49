' Registers a managed COM thumbnail handler and attaches it to file types in the registry, and
' renders the thumbnails that handler returns to the shell. append_thumbnail_provider runs
' register once per process, then writes the handler's CLSID as the default value of the type's
' ShellEx handler key and keeps any previous CLSID under old_provider. remove_thumbnail_provider
' reverses those writes. The shell passes the path through Initialize or Load, then calls
' GetLocation and Extract, or GetThumbnail. These go through load_image_x, which obtains a shared
' file object and calls get_bitmap. viewer_thumbnail_provider's get_bitmap scales the image and
' can add an info strip and a type badge.
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.Text
Imports ShellLib
Imports core
Imports core.extensions
Imports viewer_core.com_extended
Imports viewer_core.image
Imports viewer_core.interchange

Namespace explorer
Public Module thumbnail_provider
#Region "registration"

    Private Const ShellEx As String = "ShellEx"

    Private Const Treatment As String = "Treatment"
    Private Const TypeOverlay As String = "TypeOverlay"

    Private Const old_provider As String = "old_provider"
    ''' <summary>
    ''' Extensions are held without a dot and in lower case. get_bitmap also checks this list to
    ''' suppress the info text.
    ''' </summary>
    Public ReadOnly not_use_provider_exts As String() = "ico|icon|icn|png".Split("|"c)
    ''' <summary>
    ''' Braced "B" format, the same form used for the CLSID key name and the ShellEx default values
    ''' written below.
    ''' </summary>
    Private GUID_viewer_thumbnail As String = GetType(viewer_thumbnail_provider).GUID.ToString("B")

    '! не ввязываться в обработку .ico
    Public Function append_thumbnail_provider(for_HKCR_entry As String) As Boolean
        ' Types in not_use_provider_exts are never claimed and the registry is not touched. The
        ' extension after the entry's last dot (".png" or the class entry "build.png") is compared lower-cased.
        If not_use_provider_exts.Contains(LCase(Mid(for_HKCR_entry, InStrRev(for_HKCR_entry, ".") + 1))) Then Return False

        ' A Static local keeps its value between calls, so assembly registration runs at most once
        ' before the first type is claimed.
        Static ok As Boolean = False
        If Not ok Then
            register()
            ok = True
        End If

        Using rkey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(for_HKCR_entry, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            If rkey Is Nothing Then Return False
            ' remove_thumbnail_provider deletes these two values only while they still hold
            ' exactly 0 and "".
            rkey.SetValue(Treatment, 0, Microsoft.Win32.RegistryValueKind.DWord)
            rkey.SetValue(TypeOverlay, "", Microsoft.Win32.RegistryValueKind.String)

            Dim rk As Microsoft.Win32.RegistryKey
            ' Vista and later shells look up the IThumbnailProvider interface GUID under ShellEx;
            ' older shells use IExtractImage. remove_thumbnail_provider makes the same choice, so
            ' the two functions stay paired.
            If core.globals.os_type >= windows_version.Vista Then
                rk = rkey.CreateSubKey(ShellEx & "\" & GetType(IThumbnailProvider).GUID.ToString("B"), Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Else
                rk = rkey.CreateSubKey(ShellEx & "\" & GetType(IExtractImage).GUID.ToString("B"), Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            End If
            If rk Is Nothing Then Return False
            Using rk
            ' The default value names the CLSID of the handler currently serving the type, or is
            ' Nothing when none is set.
            Dim current_guid = CStr(rk.GetValue(Nothing))
            ' Returning here when the handler is already ours keeps a repeated call from
            ' overwriting old_provider with our own GUID.
            If current_guid = GUID_viewer_thumbnail Then Return True
            ' For example, a foreign CLSID in the default value is copied to old_provider and then
            ' replaced by ours.
            If Not String.IsNullOrWhiteSpace(current_guid) Then rk.SetValue(old_provider, current_guid, Microsoft.Win32.RegistryValueKind.String)
            rk.SetValue(Nothing, GUID_viewer_thumbnail, Microsoft.Win32.RegistryValueKind.String)
            Return True
            End Using
        End Using
    End Function

    ''' <summary>
    ''' restore thumbnail provider from registry
    ''' </summary>
    Public Function remove_thumbnail_provider(for_HKCR_entry As String) As Boolean
        ' Returns False only when the HKCR entry does not exist; otherwise True, whatever was
        ' found under it.
        Using rkey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(for_HKCR_entry, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            If rkey IsNot Nothing Then
                Dim rk As Microsoft.Win32.RegistryKey
                If core.globals.os_type >= windows_version.Vista Then
                    rk = rkey.OpenSubKey(ShellEx & "\" & GetType(IThumbnailProvider).GUID.ToString("B"), Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
                Else
                    rk = rkey.OpenSubKey(ShellEx & "\" & GetType(IExtractImage).GUID.ToString("B"), Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
                End If

                If rk IsNot Nothing Then
                    Dim old_provider_value = CStr(rk.GetValue(old_provider))
                    Dim current_guid = CStr(rk.GetValue(Nothing))
                    ' If a previous handler was saved, it is restored and old_provider removed. If
                    ' the default is ours, the whole handler subkey is deleted. A foreign handler
                    ' is left untouched.
                    If Not String.IsNullOrWhiteSpace(old_provider_value) Then
                        rk.DeleteValue(old_provider)
                        rk.SetValue(Nothing, old_provider_value, Microsoft.Win32.RegistryValueKind.String)
                        rk.Close()
                    ElseIf current_guid = GUID_viewer_thumbnail Then
                        rk.Close()
                        rkey.DeleteSubKeyTree(ShellEx & "\" & If(core.globals.os_type >= windows_version.Vista, GetType(IThumbnailProvider), GetType(IExtractImage)).GUID.ToString("B"))
                    Else
                        rk.Close()
                    End If
                End If
                ' ShellEx is deleted only when no subkeys remain, so other shell extensions
                ' registered for the type survive.
                rk = rkey.OpenSubKey(ShellEx)
                If rk IsNot Nothing AndAlso rk.GetSubKeyNames.Length = 0 Then
                    rk.Close()
                    rkey.DeleteSubKeyTree(ShellEx)
                ElseIf rk IsNot Nothing Then
                    rk.Close()
                End If

                Dim val_names = rkey.GetValueNames
                If val_names.Contains(Treatment) AndAlso rkey.GetValue(Treatment) = 0 Then rkey.DeleteValue(Treatment)
                If val_names.Contains(TypeOverlay) AndAlso rkey.GetValue(TypeOverlay) = "" Then rkey.DeleteValue(TypeOverlay)

                Return True
            Else
                Return False
            End If
        End Using
    End Function

    Public Function register() As Boolean
        Dim asm = GetType(thumbnail_provider).Assembly
        Dim rs As New RegistrationServices
        ' SetCodeBase writes the assembly's file location into the COM registration of its
        ' ComVisible classes, so COM can load it from where it sits.
        rs.RegisterAssembly(asm, AssemblyRegistrationFlags.SetCodeBase)

        Using key = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("CLSID\" & GetType(viewer_thumbnail_provider).GUID.ToString("B"), Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            ' Asks the shell to load this handler in its own process rather than an isolated host
            ' process.
            If key IsNot Nothing Then key.SetValue("DisableProcessIsolation", 1, Microsoft.Win32.RegistryValueKind.DWord)
        End Using

        ' Adds the CLSID to the shell's approved extension list when that key opens; either way
        ' the function returns True.
        Using key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Shell Extensions\Approved", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            If key IsNot Nothing Then
                key.SetValue(GetType(viewer_thumbnail_provider).GUID.ToString("B"), GetType(viewer_thumbnail_provider).FullName)
                Return True
            Else
                Return True
            End If

        End Using
    End Function

    Public Function unregister() As Boolean
        Dim asm = GetType(thumbnail_provider).Assembly
        Dim rs As New RegistrationServices
        rs.UnregisterAssembly(asm)

        ' Errors while deleting the CLSID tree are ignored, so the Approved-list cleanup below
        ' still runs. The False argument means a missing value is not an error.
        Try
            Microsoft.Win32.Registry.ClassesRoot.DeleteSubKeyTree("CLSID\" & GUID_viewer_thumbnail, False)
        Catch ex As Exception
            'nothing to do
        End Try
        Using key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Shell Extensions\Approved", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            If key IsNot Nothing Then
                key.DeleteValue(GUID_viewer_thumbnail, False)
            End If
        End Using

        Return True
    End Function
#End Region

End Module

#Region "Extracttion"

''' <summary>
''' Shared COM plumbing for thumbnail handlers, not itself exposed to COM. The path comes in through
''' Load or Initialize. load_image_x fills bmp lazily, and both GetThumbnail and IExtractImage reuse
''' it, so only get_bitmap must be supplied.
''' </summary>
<ComVisible(False)>
Public MustInherit Class universal_thumbnail_handler_base
    Implements IExtractImage, System.Runtime.InteropServices.ComTypes.IPersistFile, IThumbnailProvider, IInitializeWithFile

    Private _file_name As String
    Private _file As file

    Private xsize As Size

    Public MustOverride Function get_bitmap(file As file, size As Size) As Bitmap

#Region "IExtractImage"

    ''' <summary>
    ''' bmp is the rendered thumbnail, reused across calls; hbmp is the last GDI handle given to the
    ''' shell.
    ''' </summary>
    Private bmp As Bitmap
    Private hbmp As IntPtr
#End Region


#Region "IExtractImage"

    Public Sub GetLocation(<System.Runtime.InteropServices.MarshalAs(UnmanagedType.LPWStr), System.Runtime.InteropServices.Out()> pszPathBuffer As Text.StringBuilder, cchMax As Integer, ByRef pdwPriority As Integer, ByRef prgSize As iSIZE, dwRecClrDepth As Integer, <System.Runtime.InteropServices.Out()> ByRef _flags As IExtractImageFlags) Implements IExtractImage.GetLocation
        ' Loads at the size the shell asks for. On success it reports the bitmap's real size back
        ' and copies the path, cut to cchMax - 1 characters to leave room for the terminator (259
        ' for a 260 buffer).
        load_image_x(prgSize.get_size)

        If bmp IsNot Nothing Then prgSize = New iSIZE(bmp.Width, bmp.Height)
        If bmp IsNot Nothing Then pszPathBuffer.Clear().Append(_file_name, 0, Math.Min(_file_name.Length, cchMax - 1))

        ' These flags are returned even when loading failed.
        _flags = IExtractImageFlags.NoBorder Or IExtractImageFlags.NoStamp Or IExtractImageFlags.OriginalSize
    End Sub

    Public Sub Extract(ByRef phBmpThumbnail As IntPtr) Implements IExtractImage.Extract
        ' Extract relies on GetLocation having loaded bmp. With no bitmap, or a PixelFormat of 0,
        ' the out handle is left unset.
        If bmp Is Nothing OrElse bmp.PixelFormat = 0 Then
            Exit Sub

        End If
        ' GetHbitmap creates a new GDI bitmap on each call, and that handle goes to the shell.
        hbmp = bmp.GetHbitmap()
        phBmpThumbnail = hbmp

    End Sub

    Private Sub load_image_x(size As Size)
        Dim sw = Stopwatch.StartNew
        Try
            ' Failures are swallowed; _file then stays as it was (Nothing on the first call), and
            ' the method exits below.
            _file = com_extended.common.append_global_file(_file_name)
        Catch ex As Exception

        End Try

        If _file Is Nothing Then Exit Sub

        ' An empty request (0x0) falls back to thumbnail256_size.
        If size.IsEmpty Then size = thumbnail256_size

        Try
            ' Exceptions from get_bitmap are swallowed, and bmp keeps its earlier value, Nothing
            ' at first.
            bmp = get_bitmap(_file, size)
            If bmp IsNot Nothing Then Dim bt = bmp.PixelFormat
        Catch ex As Exception

        End Try
    End Sub
#End Region

    Public Sub Load(pszFileName As String, dwMode As Integer) Implements System.Runtime.InteropServices.ComTypes.IPersistFile.Load
        ' Only records the path; rendering is deferred to GetLocation or GetThumbnail.
        _file_name = pszFileName
    End Sub

#Region "IThumbnailProvider"
    Public Sub GetClassID(ByRef pClassID As Guid) Implements System.Runtime.InteropServices.ComTypes.IPersistFile.GetClassID
    End Sub
    Public Sub GetCurFile(ByRef ppszFileName As String) Implements System.Runtime.InteropServices.ComTypes.IPersistFile.GetCurFile

    End Sub

    Public Sub Save(pszFileName As String, fRemember As Boolean) Implements System.Runtime.InteropServices.ComTypes.IPersistFile.Save
    End Sub

    Public Sub SaveCompleted(pszFileName As String) Implements System.Runtime.InteropServices.ComTypes.IPersistFile.SaveCompleted
    End Sub

    Public Function IsDirty() As Integer Implements System.Runtime.InteropServices.ComTypes.IPersistFile.IsDirty
        Return Nothing
    End Function

    Public Sub GetThumbnail(cx As UInteger, <System.Runtime.InteropServices.Out()> ByRef phbmp As IntPtr, <System.Runtime.InteropServices.Out()> ByRef pdwAlpha As AlphaType) Implements IThumbnailProvider.GetThumbnail
        ' A bitmap already loaded, for instance by GetLocation, is reused. The alpha type follows
        ' the Alpha bit of the pixel format, so get_bitmap's 32bpp ARGB output is reported as
        ' WTSAT_ARGB.
        If bmp IsNot Nothing AndAlso bmp.PixelFormat <> 0 Then
            hbmp = bmp.GetHbitmap()
            phbmp = hbmp
            If (bmp.PixelFormat And System.Drawing.Imaging.PixelFormat.Alpha) <> 0 Then
                pdwAlpha = AlphaType.WTSAT_ARGB
            Else
                pdwAlpha = AlphaType.WTSAT_RGB
            End If
        Else
            If Not String.IsNullOrWhiteSpace(_file_name) Then
                ' Renders into a cx by cx box, then recurses once; the second call takes the first
                ' branch. On failure an exception is thrown, which COM interop hands to the shell
                ' as an error HRESULT.
                load_image_x(New Size(cx, cx))
                If bmp IsNot Nothing AndAlso bmp.PixelFormat <> 0 Then
                    GetThumbnail(cx, phbmp, pdwAlpha)
                Else
                    Throw New Exception("не получилось загрузить")
                End If
            Else
                Throw New Exception("имя файла не получено")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Releases the shared file object and drops the bitmap, but only when a file is held.
    ''' </summary>
    Private Sub unload_resources()
        If _file IsNot Nothing Then
            viewer_core.com_extended.common.remove_global_file(_file)
            _file = Nothing
            bmp = Nothing
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Delegates to Load so the IInitializeWithFile and IPersistFile paths share the same stored
    ''' path.
    ''' </summary>
    Public Sub Initialize(<System.Runtime.InteropServices.MarshalAs(UnmanagedType.LPWStr)> pszFilePath As String, grfMode As UInteger) Implements IInitializeWithFile.Initialize
        Load(pszFilePath, grfMode)
    End Sub
End Class


''' <summary>
''' Two Int32 fields in cx, cy order, the layout used to marshal the shell's size argument in
''' GetLocation.
''' </summary>
<ComVisible(False)>
Public Structure iSIZE

    Sub New(cx As Integer, cy As Integer)
        Me.cx = cx
        Me.cy = cy
    End Sub

    Public Overrides Function ToString() As String
        Return "size = {" & cx & "x" & cy & "}"
    End Function

    Public Function get_size() As Size
        Return New Size(cx, cy)
    End Function

    Public cx As Int32
    Public cy As Int32
End Structure

''' <summary>
''' Its fixed GUID is the CLSID that register and append_thumbnail_provider write into the registry.
''' </summary>
<ComVisible(True)>
<System.Runtime.InteropServices.Guid("0F66B88C-773D-49AE-9277-A79A07BB5777")>
Public Class viewer_thumbnail_provider
    Inherits universal_thumbnail_handler_base

    Private Shared over_font As Object = SystemFonts.DefaultFont


    ''' <summary>
    ''' A single shared Graphics used only to measure text; MeasureString calls on it are wrapped in
    ''' SyncLock.
    ''' </summary>
    Private Shared measure_graphics As Graphics = Graphics.FromHwnd(core.globals.desktop_window)

    Public Overrides Function get_bitmap(f As file, size As Size) As Bitmap
        Dim overlay_info_text = globals.settings.info_image_overlay
        Dim m = Math.Max(size.Width, size.Height)
        ' The text strip is drawn only when the setting is on, the larger requested side is 128 to
        ' 1023 px, the file is outside the Windows folder, and its extension is not excluded. A
        ' 256x256 request qualifies; 96x96 does not.
        overlay_info_text =
            overlay_info_text AndAlso
            m >= 128 AndAlso
            m < 1024 AndAlso
            Not (Environment.GetFolderPath(Environment.SpecialFolder.Windows) <> "" AndAlso f.path.StartsWith(Environment.GetFolderPath(Environment.SpecialFolder.Windows))) AndAlso
            Not thumbnail_provider.not_use_provider_exts.Contains(f.file_info.extension)

        ' A disposed file yields a dark red square with a message and its name instead of image
        ' content.
        If f.is_disposed Then Return make_text_square(size, "Файл удалён" & vbCrLf & f.file_info.name, Color.DarkRed, Color.PapayaWhip)

        ' Returning Nothing leaves bmp unset, so GetThumbnail throws and Extract returns no
        ' handle.
        If Not f.pre_load_thumbnail() OrElse f.is_icon Then Return Nothing
        Dim im = f.images.image
        If im Is Nothing Then Return Nothing

        Dim r_size = im.size.get_size_to_resample(size.Width, size.Height)
        Dim bmp = im.Bitmap()

        If Not bmp.can_use() Then Return Nothing

        ' mul is the largest whole factor by which r_size still fits the request. If r_size is
        ' 32x32 in a 256 box, mul is 8 and the image becomes 256x256. A 10x10 result gives
        ' floor(25.6) = 25, capped to 20, so 200x200.
        Dim mul = CInt(Math.Floor(Math.Min(size.Width / CDbl(r_size.Width), size.Height / CDbl(r_size.Height)))) 'мультипликатор

        If mul >= 2 Then
            If mul > 20 Then mul = 20
            r_size.Width *= mul
            r_size.Height *= mul
        End If

        Dim t_size = r_size 'новый размер

        ' Portrait images get a canvas as wide as it is tall; landscape canvases keep their width.
        If t_size.Width < t_size.Height Then t_size.Width = t_size.Height

        Dim txt As String
        Dim txt_size As Size
        If overlay_info_text Then
            Dim sb = New StringBuilder
            sb.Append(f.file_info.extension)
            ' Adds bitmap width x height, then the factor, e.g. " 32x32 (x8)", only when the image
            ' was enlarged.
            If mul > 1 Then sb.AppendFormat(" {1}x{2} (x{0})", mul, bmp.Width, bmp.Height)
            sb.Append(" ")
            sb.Append(format_bytes(f.file_info.length))

            Dim v As String
            If f.properties.try_get_value("viewer_general.f_number", v) Then
                sb.Append(" ")
                sb.Append(v)
            End If
            If f.properties.try_get_value("viewer_general.ISO", v) Then
                sb.Append(" ")
                sb.Append(v)
            End If
            txt = sb.ToString
            SyncLock measure_graphics
                txt_size = measure_graphics.MeasureString(txt, over_font).ToSize
            End SyncLock
            txt_size.Height += 1
            ' The strip is added below the image plus one pixel of spacing, but the height is
            ' capped at the request. When capped, the strip covers the bottom of the image.
            t_size.Height = Math.Min(size.Height, t_size.Height + txt_size.Height)
        End If
        Dim obmp = New Bitmap(t_size.Width, t_size.Height, PixelFormat.Format32bppArgb)
        Using g = Graphics.FromImage(obmp)
            Dim source_rect = New Rectangle(Point.Empty, bmp.Size)
            Dim dest_rect = New Rectangle(Point.Empty, r_size)

            ' Centres the image horizontally. For example, 150 wide on a 200 canvas gives X = 25.
            If dest_rect.Width < t_size.Width Then dest_rect.X = Math.Max((t_size.Width - dest_rect.Width) \ 2, 0)

            ' Whole-number enlargement uses nearest neighbour, so source pixels stay sharp blocks;
            ' otherwise bilinear filtering is used.
            If mul > 1 Then
                g.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
            Else
                g.InterpolationMode = InterpolationMode.HighQualityBilinear
            End If
            g.SmoothingMode = SmoothingMode.None
            g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit
            g.CompositingQuality = Drawing2D.CompositingQuality.HighSpeed
            g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality

            g.DrawImage(bmp, dest_rect, source_rect, GraphicsUnit.Pixel)

            If overlay_info_text Then
                Dim text_rect = New Rectangle(0, t_size.Height - txt_size.Height, t_size.Width, txt_size.Height)
                ' Static brushes are created once and shared by later calls. The background has
                ' alpha 192 over dark grey.
                Static back_brush = New SolidBrush(Color.FromArgb(192, 33, 33, 33))
                Static font_brush = New SolidBrush(Color.White)
                g.FillRectangle(back_brush, text_rect)
                g.DrawString(txt, over_font, font_brush, text_rect)
            End If

            If globals.settings.type_image_overlay Then
                Dim overlay = get_overlay_for_file(f)
                ' The badge sits at the right edge, vertically centred in the text strip but never
                ' below the canvas. With no text, txt_size is 0x0 and the formula reduces to the
                ' bottom-right corner.
                Dim p As New Point(t_size.Width - overlay.Width, Math.Min(t_size.Height - txt_size.Height + (txt_size.Height - overlay.Height) \ 2, t_size.Height - overlay.Height))
                g.DrawImageUnscaled(overlay, p)
            End If
        End Using
        Return obmp
    End Function

    Private Function get_overlay_for_file(f As file) As Bitmap
        ' Raw nef/nrw files get their own badge; every other type shares the neutral one. Each is
        ' copied from resources once through a Static. The match is case-sensitive.
        Select Case f.file_info.extension
            Case "nef", "nrw"
                Static nikon = prepare_bitmap(My.Resources.overlay_nikon)
                Return nikon
            Case Else
                Static neutral = prepare_bitmap(My.Resources.overlay_1)
                Return neutral
        End Select
    End Function

    Private Function prepare_bitmap(i As System.Drawing.Image) As Bitmap
        ' Copies the resource image into a new Bitmap so the cached badge is a separate object.
        Return New Bitmap(i)
    End Function

    ''' <summary>
    ''' Fills the whole requested size with back_color and centres the text both ways. The font and
    ''' brush are created and disposed on each call; the StringFormat is shared.
    ''' </summary>
    Private Function make_text_square(size As Size, over_text As String, back_color As Color, front_color As Color) As Bitmap
        Dim bmp = New Bitmap(size.Width, size.Height, PixelFormat.Format32bppArgb)
        Using g = Graphics.FromImage(bmp)
            g.Clear(back_color)
            Dim rst = New Rectangle(Point.Empty, size)

            g.CompositingQuality = CompositingQuality.HighQuality
            g.InterpolationMode = InterpolationMode.Bicubic
            g.SmoothingMode = SmoothingMode.HighQuality
            g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit

            Static format = New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
            Using font = New Font(FontFamily.GenericSansSerif, 10, FontStyle.Regular), text_brush = New SolidBrush(front_color)
                g.DrawString(over_text, font, text_brush, rst, format)
            End Using
        End Using
        Return bmp
    End Function

    Public Function version() As String
        Return "1.1"
    End Function
End Class

#End Region

End Namespace
