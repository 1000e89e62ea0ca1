' Stand-in for WPF's PresentationCore (System.Windows.Media and System.Windows.Media.Imaging).
' WPF does not run under Mono and is not rebuilt here: this assembly holds only the types and
' members that RVMain.LoadFreeImage names, so that Mono can compile that method. Every decoder
' refuses with NotSupportedException, and LoadFreeImage's own Catch then hands the file on to
' its FreeImage loads, as it does whenever a decoder fails.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.IO

Namespace Global.System.Windows.Media

    Public Structure PixelFormat
        ''' <summary>
        ''' BitsPerPixel is always 0 in this stub, unlike WPF, where it gives the format's bit
        ''' depth, such as 32 for Bgra32.
        ''' </summary>
        Public ReadOnly Property BitsPerPixel As Integer
    End Structure

    Public NotInheritable Class PixelFormats
        ''' <summary>
        ''' All three formats return the same default PixelFormat here, so they compare equal,
        ''' unlike WPF, where each is a distinct format.
        ''' </summary>
        Public Shared ReadOnly Property Bgr32 As PixelFormat
        Public Shared ReadOnly Property Bgra32 As PixelFormat
        Public Shared ReadOnly Property Pbgra32 As PixelFormat
    End Class

    Public Class ColorContext
        Public Sub New(format As PixelFormat)
            Throw New NotSupportedException("WPF colour management is not available.")
        End Sub
    End Class

    Public MustInherit Class Transform
    End Class

    Public Class ScaleTransform
        Inherits Transform
        Public Sub New(scaleX As Double, scaleY As Double)
            Throw New NotSupportedException("WPF transforms are not available.")
        End Sub
    End Class

End Namespace

Namespace Global.System.Windows.Media.Imaging

    Public Enum BitmapCreateOptions
        None = 0
        PreservePixelFormat = 1
    End Enum

    Public Enum BitmapCacheOption
        [Default] = 0
        None = 2
    End Enum

    Public Class BitmapSource
        Public ReadOnly Property Format As PixelFormat
        ''' <summary>
        ''' Format, PixelWidth and PixelHeight always keep their default values here, unlike WPF,
        ''' where they report the decoded image.
        ''' </summary>
        Public ReadOnly Property PixelWidth As Integer
        Public ReadOnly Property PixelHeight As Integer
    End Class

    Public Class BitmapMetadata
        Public Function GetQuery(query As String) As Object
            Throw New NotSupportedException("WPF metadata is not available.")
        End Function
    End Class

    Public Class BitmapFrame
        Inherits BitmapSource
        Public ReadOnly Property ColorContexts As ReadOnlyCollection(Of ColorContext)
        Public ReadOnly Property Metadata As BitmapMetadata

        Public Shared Function Create(source As BitmapSource) As BitmapFrame
            Throw New NotSupportedException("WPF imaging is not available.")
        End Function
    End Class

    Public Class TransformedBitmap
        Inherits BitmapSource
        Public Property Source As BitmapSource
        Public Property Transform As Transform

        Public Sub New()
            Throw New NotSupportedException("WPF imaging is not available.")
        End Sub
        ''' <summary>
        ''' BeginInit and EndInit do nothing here, unlike WPF, where EndInit builds the transformed
        ''' bitmap from Source and Transform.
        ''' </summary>
        Public Sub BeginInit()
        End Sub
        Public Sub EndInit()
        End Sub
    End Class

    Public Class ColorConvertedBitmap
        Inherits BitmapSource
        Public Property DestinationFormat As PixelFormat

        Public Sub New(source As BitmapSource, sourceColorContext As ColorContext, destinationColorContext As ColorContext, format As PixelFormat)
            Throw New NotSupportedException("WPF colour management is not available.")
        End Sub
    End Class

    Public Class BmpBitmapEncoder
        Public ReadOnly Property Frames As IList(Of BitmapFrame)

        Public Sub New()
            Throw New NotSupportedException("WPF imaging is not available.")
        End Sub
        Public Sub Save(stream As Stream)
        End Sub
    End Class

    ''' <summary>
    ''' Every decoder refuses here: WPF's codecs are not available.
    ''' </summary>
    Public MustInherit Class BitmapDecoder
        Public ReadOnly Property Frames As ReadOnlyCollection(Of BitmapFrame)

        Protected Sub New(stream As Stream, createOptions As BitmapCreateOptions, cacheOption As BitmapCacheOption)
            Throw New NotSupportedException("WPF decoders are not available.")
        End Sub
    End Class

    Public Class JpegBitmapDecoder
        Inherits BitmapDecoder
        Public Sub New(stream As Stream, createOptions As BitmapCreateOptions, cacheOption As BitmapCacheOption)
            MyBase.New(stream, createOptions, cacheOption)
        End Sub
    End Class

    Public Class TiffBitmapDecoder
        Inherits BitmapDecoder
        Public Sub New(stream As Stream, createOptions As BitmapCreateOptions, cacheOption As BitmapCacheOption)
            MyBase.New(stream, createOptions, cacheOption)
        End Sub
    End Class

    Public Class BmpBitmapDecoder
        Inherits BitmapDecoder
        Public Sub New(stream As Stream, createOptions As BitmapCreateOptions, cacheOption As BitmapCacheOption)
            MyBase.New(stream, createOptions, cacheOption)
        End Sub
    End Class

    Public Class PngBitmapDecoder
        Inherits BitmapDecoder
        Public Sub New(stream As Stream, createOptions As BitmapCreateOptions, cacheOption As BitmapCacheOption)
            MyBase.New(stream, createOptions, cacheOption)
        End Sub
    End Class

    Public Class WmpBitmapDecoder
        Inherits BitmapDecoder
        Public Sub New(stream As Stream, createOptions As BitmapCreateOptions, cacheOption As BitmapCacheOption)
            MyBase.New(stream, createOptions, cacheOption)
        End Sub
    End Class

End Namespace
