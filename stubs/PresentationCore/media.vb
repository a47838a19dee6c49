' Stand-in for WPF's System.Windows.Media types (PresentationCore). Nothing here renders:
' drawing and rendering members throw NotSupportedException.
Namespace System.Windows.Media

    ''' <summary>A WPF pixel format: a name and its bits per pixel.</summary>
    Public Structure PixelFormat : Implements IEquatable(Of PixelFormat)
        Private ReadOnly format_name As String
        Private ReadOnly bits As Integer

        Friend Sub New(name As String, bits_per_pixel As Integer)
            format_name = name : bits = bits_per_pixel
        End Sub

        Public ReadOnly Property BitsPerPixel As Integer
            Get
                Return bits
            End Get
        End Property

        Public Overloads Function Equals(other As PixelFormat) As Boolean Implements IEquatable(Of PixelFormat).Equals
            Return String.Equals(format_name, other.format_name)
        End Function
        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is PixelFormat AndAlso Equals(DirectCast(obj, PixelFormat))
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return If(format_name, "").GetHashCode()
        End Function
        Public Overrides Function ToString() As String
            Return If(format_name, "Default")
        End Function
        Public Shared Operator =(left As PixelFormat, right As PixelFormat) As Boolean
            Return left.Equals(right)
        End Operator
        Public Shared Operator <>(left As PixelFormat, right As PixelFormat) As Boolean
            Return Not left.Equals(right)
        End Operator
    End Structure

    ''' <summary>
    ''' Only these formats exist here. WPF's PixelFormats also has Gray8, Cmyk32, Bgr565 and other
    ''' gray, CMYK and 16-bit formats.
    ''' </summary>
    Public NotInheritable Class PixelFormats
        Private Sub New()
        End Sub
        Public Shared ReadOnly Property [Default] As PixelFormat = New PixelFormat(Nothing, 0)
        Public Shared ReadOnly Property Indexed1 As PixelFormat = New PixelFormat("Indexed1", 1)
        Public Shared ReadOnly Property Indexed2 As PixelFormat = New PixelFormat("Indexed2", 2)
        Public Shared ReadOnly Property Indexed4 As PixelFormat = New PixelFormat("Indexed4", 4)
        Public Shared ReadOnly Property Indexed8 As PixelFormat = New PixelFormat("Indexed8", 8)
        Public Shared ReadOnly Property Bgr24 As PixelFormat = New PixelFormat("Bgr24", 24)
        Public Shared ReadOnly Property Rgb24 As PixelFormat = New PixelFormat("Rgb24", 24)
        Public Shared ReadOnly Property Bgr32 As PixelFormat = New PixelFormat("Bgr32", 32)
        Public Shared ReadOnly Property Bgra32 As PixelFormat = New PixelFormat("Bgra32", 32)
        Public Shared ReadOnly Property Pbgra32 As PixelFormat = New PixelFormat("Pbgra32", 32)
        Public Shared ReadOnly Property Rgb48 As PixelFormat = New PixelFormat("Rgb48", 48)
        Public Shared ReadOnly Property Rgba64 As PixelFormat = New PixelFormat("Rgba64", 64)
        Public Shared ReadOnly Property Prgba64 As PixelFormat = New PixelFormat("Prgba64", 64)
        Public Shared ReadOnly Property Prgba128Float As PixelFormat = New PixelFormat("Prgba128Float", 128)
    End Class

    ''' <summary>Base of the image types. Freezing only marks the object.</summary>
    Public MustInherit Class ImageSource
        Private frozen As Boolean
        Public MustOverride ReadOnly Property Width As Double
        Public MustOverride ReadOnly Property Height As Double
        Public ReadOnly Property IsFrozen As Boolean
            Get
                Return frozen
            End Get
        End Property
        Public ReadOnly Property CanFreeze As Boolean
            Get
                Return True
            End Get
        End Property
        Public Sub Freeze()
            frozen = True
        End Sub
        ''' <summary>No WPF dispatcher owns these objects.</summary>
        Public ReadOnly Property Dispatcher As System.Windows.Threading.Dispatcher
            Get
                Return Nothing
            End Get
        End Property
    End Class

    Public MustInherit Class Transform
    End Class

    Public NotInheritable Class RotateTransform : Inherits Transform
        Public Sub New()
        End Sub
        Public Sub New(angle As Double)
            Me.Angle = angle
        End Sub
        Public Property Angle As Double
    End Class

    Public MustInherit Class Drawing
        ''' <summary>
        ''' Freeze does nothing here, and Drawing has no IsFrozen. In WPF, Freeze makes the drawing
        ''' unmodifiable, and later changes to it throw.
        ''' </summary>
        Public Sub Freeze()
        End Sub
    End Class

    Public NotInheritable Class DrawingGroup : Inherits Drawing
        Public ReadOnly Property Children As New List(Of Drawing)
    End Class

    Public NotInheritable Class ImageDrawing : Inherits Drawing
        Public Sub New(image_source As ImageSource, rect As System.Windows.Rect)
            ImageSource = image_source : Me.Rect = rect
        End Sub
        Public Property ImageSource As ImageSource
        Public Property Rect As System.Windows.Rect
    End Class

    Public MustInherit Class Visual
    End Class

    Public Class DrawingVisual : Inherits Visual
        Public Property Effect As Effects.Effect
        Public Function RenderOpen() As DrawingContext
            Throw New NotSupportedException("WPF rendering is not available.")
        End Function
    End Class

    Public MustInherit Class DrawingContext : Implements IDisposable
        Public MustOverride Sub DrawImage(image_source As ImageSource, rectangle As System.Windows.Rect)
        Public MustOverride Sub DrawDrawing(drawing As Drawing)
        Public MustOverride Sub Close()
        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    Public Enum BitmapScalingMode
        Unspecified = 0
        LowQuality = 1
        HighQuality = 2
        Linear = 1
        Fant = 2
        NearestNeighbor = 3
    End Enum

    Public Enum EdgeMode
        Unspecified = 0
        Aliased = 1
    End Enum

    ''' <summary>Render hints; nothing renders, so they are not kept.</summary>
    Public NotInheritable Class RenderOptions
        Private Sub New()
        End Sub
        ''' <summary>
        ''' target may be any object, even Nothing, and is ignored here. WPF takes a
        ''' DependencyObject and throws ArgumentNullException for null.
        ''' </summary>
        Public Shared Sub SetBitmapScalingMode(target As Object, value As BitmapScalingMode)
        End Sub
        Public Shared Sub SetEdgeMode(target As Object, value As EdgeMode)
        End Sub
    End Class

End Namespace

Namespace System.Windows.Media.Effects
    Public MustInherit Class Effect
    End Class

    Public NotInheritable Class BlurEffect : Inherits Effect
        Public Property Radius As Double = 5.0
    End Class
End Namespace
