' Stand-in for the FreeImage .NET wrapper (FreeImageNET.dll), which no package registry serves.
' A thin wrapper over the real native FreeImage library (Debian's libfreeimage3, copied beside the
' program as FreeImage.dll), holding only the members WelsaLix calls. Enum values are those of
' FreeImage.h.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Namespace Global.FreeImageAPI

    ''' <summary>
    ''' Handle of a native FreeImage bitmap.
    ''' </summary>
    Public Structure FIBITMAP
        Private data As IntPtr

        Public ReadOnly Property IsNull As Boolean
            Get
                Return data = IntPtr.Zero
            End Get
        End Property

        Public Sub SetNull()
            data = IntPtr.Zero
        End Sub
    End Structure

    Public Enum FREE_IMAGE_FORMAT
        FIF_UNKNOWN = -1
        FIF_BMP = 0
        FIF_JPEG = 2
        FIF_PNG = 13
        FIF_TIFF = 18
        FIF_WBMP = 19
        FIF_PSD = 20
        FIF_GIF = 25
        FIF_RAW = 34
        FIF_WEBP = 35
    End Enum

    Public Enum FREE_IMAGE_TYPE
        FIT_UNKNOWN = 0
        FIT_BITMAP = 1
    End Enum

    Public Enum FREE_IMAGE_COLOR_DEPTH
        FICD_24_BPP = 24
        FICD_32_BPP = 32
    End Enum

    Public Enum FREE_IMAGE_FILTER
        FILTER_BICUBIC = 1
        FILTER_CATMULLROM = 4
    End Enum

    <Flags>
    Public Enum FREE_IMAGE_LOAD_FLAGS
        [DEFAULT] = 0
        GIF_LOAD256 = 1
        TIFF_CMYK = 1
        JPEG_ACCURATE = 2
        JPEG_EXIFROTATE = 8
    End Enum

    <Flags>
    Public Enum FREE_IMAGE_SAVE_FLAGS
        JPEG_SUBSAMPLING_422 = &H8000
        JPEG_OPTIMIZE = &H20000
        JPEG_BASELINE = &H40000
    End Enum

    Public NotInheritable Class FreeImage

        Private Declare Function FreeImage_GetVersion Lib "FreeImage.dll" () As IntPtr
        Private Declare Function FreeImage_GetFileType Lib "FreeImage.dll" (<MarshalAs(UnmanagedType.LPStr)> filename As String, size As Integer) As FREE_IMAGE_FORMAT
        Private Declare Function FreeImage_GetFIFFromFilename Lib "FreeImage.dll" (<MarshalAs(UnmanagedType.LPStr)> filename As String) As FREE_IMAGE_FORMAT
        Private Declare Function FreeImage_FIFSupportsReading Lib "FreeImage.dll" (format As FREE_IMAGE_FORMAT) As Boolean
        Private Declare Function FreeImage_ConvertFromRawBits Lib "FreeImage.dll" (bits As IntPtr, width As Integer, height As Integer, pitch As Integer, bpp As UInteger, redMask As UInteger, greenMask As UInteger, blueMask As UInteger, topDown As Boolean) As FIBITMAP
        Private Declare Sub FreeImage_ConvertToRawBits Lib "FreeImage.dll" (bits As IntPtr, dib As FIBITMAP, pitch As Integer, bpp As UInteger, redMask As UInteger, greenMask As UInteger, blueMask As UInteger, topDown As Boolean)

        Public Declare Function Load Lib "FreeImage.dll" Alias "FreeImage_Load" (format As FREE_IMAGE_FORMAT, <MarshalAs(UnmanagedType.LPStr)> filename As String, flags As FREE_IMAGE_LOAD_FLAGS) As FIBITMAP
        Public Declare Function Save Lib "FreeImage.dll" Alias "FreeImage_Save" (format As FREE_IMAGE_FORMAT, dib As FIBITMAP, <MarshalAs(UnmanagedType.LPStr)> filename As String, flags As FREE_IMAGE_SAVE_FLAGS) As Boolean
        Public Declare Sub Unload Lib "FreeImage.dll" Alias "FreeImage_Unload" (dib As FIBITMAP)
        Public Declare Function Clone Lib "FreeImage.dll" Alias "FreeImage_Clone" (dib As FIBITMAP) As FIBITMAP
        Public Declare Function GetWidth Lib "FreeImage.dll" Alias "FreeImage_GetWidth" (dib As FIBITMAP) As UInteger
        Public Declare Function GetHeight Lib "FreeImage.dll" Alias "FreeImage_GetHeight" (dib As FIBITMAP) As UInteger
        Public Declare Function GetBPP Lib "FreeImage.dll" Alias "FreeImage_GetBPP" (dib As FIBITMAP) As UInteger
        Public Declare Function GetImageType Lib "FreeImage.dll" Alias "FreeImage_GetImageType" (dib As FIBITMAP) As FREE_IMAGE_TYPE
        Public Declare Function IsTransparent Lib "FreeImage.dll" Alias "FreeImage_IsTransparent" (dib As FIBITMAP) As Boolean
        Public Declare Function ConvertTo24Bits Lib "FreeImage.dll" Alias "FreeImage_ConvertTo24Bits" (dib As FIBITMAP) As FIBITMAP
        Public Declare Function ConvertTo32Bits Lib "FreeImage.dll" Alias "FreeImage_ConvertTo32Bits" (dib As FIBITMAP) As FIBITMAP
        Public Declare Function ConvertToType Lib "FreeImage.dll" Alias "FreeImage_ConvertToType" (dib As FIBITMAP, type As FREE_IMAGE_TYPE, scaleLinear As Boolean) As FIBITMAP
        Public Declare Function Rescale Lib "FreeImage.dll" Alias "FreeImage_Rescale" (dib As FIBITMAP, width As Integer, height As Integer, filter As FREE_IMAGE_FILTER) As FIBITMAP

        Private Sub New()
        End Sub

        Public Shared Function GetVersion() As String
            Return Marshal.PtrToStringAnsi(FreeImage_GetVersion())
        End Function

        ''' <summary>
        ''' Loads a file whose format is found from its content, else from its name.
        ''' </summary>
        Public Shared Function LoadEx(filename As String, flags As FREE_IMAGE_LOAD_FLAGS) As FIBITMAP
            Dim format As FREE_IMAGE_FORMAT = FreeImage_GetFileType(filename, 0)
            If format = FREE_IMAGE_FORMAT.FIF_UNKNOWN Then format = FreeImage_GetFIFFromFilename(filename)
            If format = FREE_IMAGE_FORMAT.FIF_UNKNOWN OrElse Not FreeImage_FIFSupportsReading(format) Then Return New FIBITMAP
            Return Load(format, filename, flags)
        End Function

        ''' <summary>
        ''' Frees the bitmap and leaves the handle null.
        ''' </summary>
        Public Shared Sub UnloadEx(ByRef dib As FIBITMAP)
            If Not dib.IsNull Then Unload(dib)
            dib.SetNull()
        End Sub

        ''' <summary>
        ''' Converts to a standard bitmap of the given depth; a bitmap already at that depth is
        ''' returned as it is. With unloadSource the source is freed once a new one exists.
        ''' </summary>
        Public Shared Function ConvertColorDepth(dib As FIBITMAP, depth As FREE_IMAGE_COLOR_DEPTH, unloadSource As Boolean) As FIBITMAP
            If GetImageType(dib) = FREE_IMAGE_TYPE.FIT_BITMAP AndAlso GetBPP(dib) = CUInt(depth) Then Return dib
            Dim result As FIBITMAP = If(depth = FREE_IMAGE_COLOR_DEPTH.FICD_32_BPP, ConvertTo32Bits(dib), ConvertTo24Bits(dib))
            If result.IsNull Then Return dib
            If unloadSource Then Unload(dib)
            Return result
        End Function

        ''' <summary>
        ''' Copies a GDI+ bitmap into a new 32-bit FreeImage bitmap.
        ''' </summary>
        Public Shared Function CreateFromBitmap(bitmap As Bitmap) As FIBITMAP
            Dim data As BitmapData = bitmap.LockBits(New Rectangle(0, 0, bitmap.Width, bitmap.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
            Try
                Return FreeImage_ConvertFromRawBits(data.Scan0, data.Width, data.Height, data.Stride, 32UI, &HFF0000UI, &HFF00UI, &HFFUI, True)
            Finally
                bitmap.UnlockBits(data)
            End Try
        End Function

        ''' <summary>
        ''' Copies the bitmap into a new 32-bit ARGB GDI+ bitmap, which keeps any transparency.
        ''' Every image is handed over at 32 bits: Mono's libgdiplus puts nothing on screen for a
        ''' double-buffered paint that draws a 24-bit bitmap over the whole window.
        ''' </summary>
        Public Shared Function GetBitmap(dib As FIBITMAP) As Bitmap
            Dim source As FIBITMAP = ConvertTo32Bits(dib)
            Dim result As New Bitmap(CInt(GetWidth(source)), CInt(GetHeight(source)), PixelFormat.Format32bppArgb)
            Dim data As BitmapData = result.LockBits(New Rectangle(0, 0, result.Width, result.Height), ImageLockMode.WriteOnly, result.PixelFormat)
            FreeImage_ConvertToRawBits(data.Scan0, source, data.Stride, 32UI, &HFF0000UI, &HFF00UI, &HFFUI, True)
            result.UnlockBits(data)
            Unload(source)
            Return result
        End Function
    End Class

End Namespace
