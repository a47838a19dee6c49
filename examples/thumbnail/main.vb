''' <summary>
''' Explorer's part: creates the provider, hands it the path (IInitializeWithFile.Initialize), asks
''' for a thumbnail of the given size (IThumbnailProvider.GetThumbnail) and saves the HBITMAP it
''' returns as PNG. Usage: thumbnail.exe image size out.png
''' </summary>
Module main
    Sub Main(args As String())
        Dim provider As New viewer_core.explorer.viewer_thumbnail_provider()
        provider.Initialize(IO.Path.GetFullPath(args(0)), 0)
        Dim hbmp As IntPtr
        provider.GetThumbnail(CUInt(args(1)), hbmp, Nothing)
        Image.FromHbitmap(hbmp).Save(args(2), Imaging.ImageFormat.Png)
    End Sub
End Module
