' Stand-in for WPF's System.Windows.Media.Imaging and System.Windows.Interop types
' (PresentationCore). Creating, decoding, encoding, converting and rendering bitmaps throw
' NotSupportedException, so callers fall back to System.Drawing.
Imports System.IO

Namespace System.Windows.Media.Imaging

    Friend Module not_supported
        Friend Function wpf() As NotSupportedException
            Return New NotSupportedException("WPF imaging is not available.")
        End Function
    End Module

    Public Enum BitmapCreateOptions
        None = 0
        PreservePixelFormat = 1
        DelayCreation = 2
        IgnoreColorProfile = 4
        IgnoreImageCache = 8
    End Enum

    Public Enum BitmapCacheOption
        [Default] = 0
        OnDemand = 0
        OnLoad = 1
        None = 2
    End Enum

    Public Enum PngInterlaceOption
        [Default] = 0
        [On] = 1
        Off = 2
    End Enum

    Public NotInheritable Class BitmapSizeOptions
        Private Sub New()
        End Sub
        Public Shared Function FromEmptyOptions() As BitmapSizeOptions
            Return New BitmapSizeOptions()
        End Function
    End Class

    Public NotInheritable Class BitmapPalette
        Private Sub New()
        End Sub
    End Class

    Public NotInheritable Class BitmapMetadata
        Private Sub New()
        End Sub
        ''' <summary>
        ''' Both queries throw NotSupportedException here, while WPF reads the metadata: GetQuery
        ''' returns the value stored under the query and ContainsQuery tells whether that query is
        ''' present.
        ''' </summary>
        Public Function GetQuery(query As String) As Object
            Throw wpf()
        End Function
        Public Function ContainsQuery(query As String) As Boolean
            Throw wpf()
        End Function
    End Class

    Public NotInheritable Class BitmapCodecInfo
        Private Sub New()
        End Sub
        Public ReadOnly Property Author As String
        Public ReadOnly Property ContainerFormat As Guid
        Public ReadOnly Property DeviceManufacturer As String
        Public ReadOnly Property DeviceModels As String
        Public ReadOnly Property FileExtensions As String
        Public ReadOnly Property FriendlyName As String
        Public ReadOnly Property MimeTypes As String
        Public ReadOnly Property SpecificationVersion As Version
        Public ReadOnly Property SupportsAnimation As Boolean
    End Class

    ''' <summary>No instance can be made: Create throws, so only the type is here.</summary>
    Public MustInherit Class BitmapSource : Inherits ImageSource
        Public Shared Function Create(pixelWidth As Integer, pixelHeight As Integer, dpiX As Double, dpiY As Double, pixelFormat As PixelFormat, palette As BitmapPalette, buffer As IntPtr, bufferSize As Integer, stride As Integer) As BitmapSource
            Throw wpf()
        End Function
        Public Shared Function Create(pixelWidth As Integer, pixelHeight As Integer, dpiX As Double, dpiY As Double, pixelFormat As PixelFormat, palette As BitmapPalette, pixels As Array, stride As Integer) As BitmapSource
            Throw wpf()
        End Function
        ''' <summary>
        ''' The pixel properties, CopyPixels and Clone all throw here, whereas WPF returns the size,
        ''' format, resolution and palette, and copies the pixels. A FormatConvertedBitmap or
        ''' TransformedBitmap made with New can therefore report none of them.
        ''' </summary>
        Public Overridable ReadOnly Property PixelWidth As Integer
            Get
                Throw wpf()
            End Get
        End Property
        Public Overridable ReadOnly Property PixelHeight As Integer
            Get
                Throw wpf()
            End Get
        End Property
        Public Overridable ReadOnly Property Format As PixelFormat
            Get
                Throw wpf()
            End Get
        End Property
        Public Overrides ReadOnly Property Width As Double
            Get
                Throw wpf()
            End Get
        End Property
        Public Overrides ReadOnly Property Height As Double
            Get
                Throw wpf()
            End Get
        End Property
        Public Overridable ReadOnly Property DpiX As Double
            Get
                Throw wpf()
            End Get
        End Property
        Public Overridable ReadOnly Property DpiY As Double
            Get
                Throw wpf()
            End Get
        End Property
        Public Overridable ReadOnly Property Palette As BitmapPalette
            Get
                Throw wpf()
            End Get
        End Property
        Public Overridable Sub CopyPixels(sourceRect As Int32Rect, buffer As IntPtr, bufferSize As Integer, stride As Integer)
            Throw wpf()
        End Sub
        Public Overridable Sub CopyPixels(sourceRect As Int32Rect, pixels As Array, stride As Integer, offset As Integer)
            Throw wpf()
        End Sub
        Public Function Clone() As BitmapSource
            Throw wpf()
        End Function
    End Class

    Public MustInherit Class BitmapFrame : Inherits BitmapSource
        Public Overloads Shared Function Create(source As BitmapSource) As BitmapFrame
            Throw wpf()
        End Function
        Public Overloads Shared Function Create(bitmapStream As Stream) As BitmapFrame
            Throw wpf()
        End Function
        Public Overridable ReadOnly Property Metadata As BitmapMetadata
            Get
                Throw wpf()
            End Get
        End Property
    End Class

    Public MustInherit Class BitmapDecoder
        Public Shared Function Create(bitmapStream As Stream, createOptions As BitmapCreateOptions, cacheOption As BitmapCacheOption) As BitmapDecoder
            Throw wpf()
        End Function
        Public Shared Function Create(bitmapUri As Uri, createOptions As BitmapCreateOptions, cacheOption As BitmapCacheOption) As BitmapDecoder
            Throw wpf()
        End Function
        Public MustOverride ReadOnly Property Frames As ObjectModel.ReadOnlyCollection(Of BitmapFrame)
        Public MustOverride ReadOnly Property CodecInfo As BitmapCodecInfo
        Public MustOverride ReadOnly Property Metadata As BitmapMetadata
    End Class

    Public MustInherit Class BitmapEncoder
        Public ReadOnly Property Frames As IList(Of BitmapFrame) = New List(Of BitmapFrame)
        Public Sub Save(stream As Stream)
            Throw wpf()
        End Sub
    End Class

    Public NotInheritable Class JpegBitmapEncoder : Inherits BitmapEncoder
        Public Property QualityLevel As Integer = 75
    End Class

    Public NotInheritable Class PngBitmapEncoder : Inherits BitmapEncoder
        Public Property Interlace As PngInterlaceOption
    End Class

    ''' <summary>Filled in through BeginInit / EndInit; converting throws at EndInit.</summary>
    Public NotInheritable Class FormatConvertedBitmap : Inherits BitmapSource : Implements ComponentModel.ISupportInitialize
        Public Property Source As BitmapSource
        Public Property DestinationFormat As PixelFormat
        Public Property DestinationPalette As BitmapPalette
        Public Property AlphaThreshold As Double
        Public Sub BeginInit() Implements ComponentModel.ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ComponentModel.ISupportInitialize.EndInit
            Throw wpf()
        End Sub
    End Class

    Public NotInheritable Class TransformedBitmap : Inherits BitmapSource : Implements ComponentModel.ISupportInitialize
        Public Property Source As BitmapSource
        Public Property Transform As Transform
        Public Sub BeginInit() Implements ComponentModel.ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ComponentModel.ISupportInitialize.EndInit
            Throw wpf()
        End Sub
    End Class

    Public NotInheritable Class CachedBitmap : Inherits BitmapSource
        Public Sub New(source As BitmapSource, createOptions As BitmapCreateOptions, cacheOption As BitmapCacheOption)
            Throw wpf()
        End Sub
    End Class

    Public NotInheritable Class RenderTargetBitmap : Inherits BitmapSource
        Public Sub New(pixelWidth As Integer, pixelHeight As Integer, dpiX As Double, dpiY As Double, pixelFormat As PixelFormat)
            Throw wpf()
        End Sub
        Public Sub Render(visual As Visual)
            Throw wpf()
        End Sub
    End Class

    Public NotInheritable Class WriteableBitmap : Inherits BitmapSource
        Public Sub New(pixelWidth As Integer, pixelHeight As Integer, dpiX As Double, dpiY As Double, pixelFormat As PixelFormat, palette As BitmapPalette)
            Throw wpf()
        End Sub
    End Class

End Namespace

Namespace System.Windows.Interop
    Public NotInheritable Class Imaging
        Private Sub New()
        End Sub
        Public Shared Function CreateBitmapSourceFromHBitmap(bitmap As IntPtr, palette As IntPtr, sourceRect As Int32Rect, sizeOptions As Media.Imaging.BitmapSizeOptions) As Media.Imaging.BitmapSource
            Throw New NotSupportedException("WPF imaging is not available.")
        End Function
    End Class
End Namespace
