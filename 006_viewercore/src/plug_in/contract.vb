Namespace plug_in
    ''' <summary>
    ''' A picture loader. plug_in.common finds a type as a loader by this interface's full name.
    ''' </summary>
    Public Interface load_image
        Inherits IDisposable
        ReadOnly Property name As String
        ReadOnly Property details_about As String
        ''' <summary>
        ''' Extensions without a dot; "*" takes every extension.
        ''' </summary>
        Function file_extensions() As String()
        ''' <summary>
        ''' Extension to format name.
        ''' </summary>
        Function file_extensions_names() As Dictionary(Of String, String)
        ''' <summary>
        ''' A BitmapSource or Bitmap, an array of them, or Nothing when the file is not read.
        ''' </summary>
        Function load_image(file_name As String) As Object
        Sub open_settings()
    End Interface

    ''' <summary>
    ''' A loader that also reads every picture of a file with many pictures.
    ''' </summary>
    Public Interface load_image_2
        Inherits load_image
        Function load_images(file_name As String) As Object
    End Interface

    Public Interface filter
        Inherits IDisposable
        ReadOnly Property name As String
    End Interface

    Public Interface load_metadata
        Inherits IDisposable
        ReadOnly Property name As String
        Function load_metadata(file_name As String) As Object
    End Interface
End Namespace
