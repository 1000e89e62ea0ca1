' Maps file extensions to format facts and turns files and images into data for display and
' saving. IsFreeImageRAW and IsGDIImage each check a lowercased, dot-prefixed extension against a
' fixed list, and FileFormatInfo turns an extension into a readable format name. GetFileInfo joins
' the file's attributes, its scaled size, the FileFormatInfo name and its timestamps into one
' aligned text block. It passes the form member WeGotERROR as FileFormatInfo's skip flag.
' ImageToByteArray and ByteArrayToImage move images to and from PNG bytes, and GetEncoder finds
' the installed GDI+ encoder for an ImageFormat.
Imports System.Runtime.InteropServices
Imports System.Security
Imports WelsaLix.RVSettings
Imports System.Drawing.Imaging
Imports System.Text
Imports System.IO
Imports System.Reflection
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

Partial Public Class RVMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True only for the listed camera RAW extensions. The input is first given a leading
    ''' dot if it lacks one and then lowercased, so "NEF", ".NEF" and "nef" all become ".nef" and
    ''' match. An empty string becomes "." and returns False. The caller must pass a non-Nothing
    ''' string, because StartsWith is called on it directly.
    ''' </summary>
    Public Function IsFreeImageRAW(ByVal Extension As String) As Boolean
        ' ---- Decide from extension if it is a RAW image ----
        If Not Extension.StartsWith(".") Then Extension = "." + Extension
        ' Only the lowercased copy is compared, so the list entries must be written in lowercase
        ' to ever match.
        Dim ZeExtension As String = Extension.ToLower
        If ZeExtension = ".bay" Then Return True
        If ZeExtension = ".bmq" Then Return True
        If ZeExtension = ".cr2" Then Return True
        If ZeExtension = ".crw" Then Return True
        If ZeExtension = ".cs1" Then Return True
        If ZeExtension = ".dc2" Then Return True
        If ZeExtension = ".dcr" Then Return True
        If ZeExtension = ".dng" Then Return True
        If ZeExtension = ".erf" Then Return True
        If ZeExtension = ".fff" Then Return True
        If ZeExtension = ".k25" Then Return True
        If ZeExtension = ".kdc" Then Return True
        If ZeExtension = ".mdc" Then Return True
        If ZeExtension = ".mos" Then Return True
        If ZeExtension = ".mrw" Then Return True
        If ZeExtension = ".nef" Then Return True
        If ZeExtension = ".orf" Then Return True
        If ZeExtension = ".pef" Then Return True
        If ZeExtension = ".pxn" Then Return True
        If ZeExtension = ".raf" Then Return True
        If ZeExtension = ".raw" Then Return True
        If ZeExtension = ".rdc" Then Return True
        If ZeExtension = ".sr2" Then Return True
        If ZeExtension = ".srf" Then Return True
        If ZeExtension = ".arw" Then Return True
        If ZeExtension = ".3fr" Then Return True
        If ZeExtension = ".cine" Then Return True
        If ZeExtension = ".ia" Then Return True
        If ZeExtension = ".kc2" Then Return True
        If ZeExtension = ".mef" Then Return True
        If ZeExtension = ".nrw" Then Return True
        If ZeExtension = ".qtk" Then Return True
        If ZeExtension = ".rw2" Then Return True
        If ZeExtension = ".sti" Then Return True
        If ZeExtension = ".drf" Then Return True
        If ZeExtension = ".dsc" Then Return True
        If ZeExtension = ".ptx" Then Return True
        If ZeExtension = ".cap" Then Return True
        If ZeExtension = ".iiq" Then Return True
        If ZeExtension = ".rwz" Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Uses the same normalisation as IsFreeImageRAW and returns True for exactly nine extensions:
    ''' bmp, gif, jpeg, jpg, tif, tiff, emf, png and exif. For example, "JPG" becomes ".jpg" and
    ''' returns True. "webp" and ".jpe" return False even though FileFormatInfo has names for them.
    ''' </summary>
    Public Function IsGDIImage(ByVal Extension As String) As Boolean
        ' ---- Decide from extension if it is GDI or other libs (FreeImage?) ----
        If Not Extension.StartsWith(".") Then Extension = "." + Extension
        Dim ZeExtension As String = Extension.ToLower
        If ZeExtension = ".bmp" Then Return True
        If ZeExtension = ".gif" Then Return True
        If ZeExtension = ".jpeg" Then Return True
        If ZeExtension = ".jpg" Then Return True
        If ZeExtension = ".tif" Then Return True
        If ZeExtension = ".tiff" Then Return True
        If ZeExtension = ".emf" Then Return True
        If ZeExtension = ".png" Then Return True
        If ZeExtension = ".exif" Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Gives the folder of the assembly file that contains this code, taken from Assembly.Location,
    ''' rather than the process's current directory.
    ''' </summary>
    Public Function GetApplicationPath() As String
        Return System.IO.Path.GetDirectoryName([Assembly].GetExecutingAssembly().Location)
    End Function

    ''' <summary>
    ''' Always re-encodes as PNG, whatever format the image was loaded from. Any exception, such as
    ''' a Nothing image or a failed save, makes the function return Nothing instead of throwing, so
    ''' callers must check the result.
    ''' </summary>
    Public Shared Function ImageToByteArray(ByVal img As Image) As Byte()
        Try
            Dim stream As New IO.MemoryStream()
            img.Save(stream, Imaging.ImageFormat.Png)
            stream.Close()
            ' ToArray is called after Close because a MemoryStream still hands back its buffer
            ' once it is closed, so the bytes survive the Close.
            Dim result As Byte() = stream.ToArray()
            stream.Dispose()
            Return result
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Decodes any format GDI+ can read from the bytes, so it reads PNG arrays from
    ''' ImageToByteArray. Invalid data or a Nothing array makes it return Nothing instead of
    ''' throwing. The caller owns the returned image and disposes it.
    ''' </summary>
    Public Function ByteArrayToImage(ByVal byteArrayIn As Byte()) As Image
        Try
            Dim ms As New IO.MemoryStream(byteArrayIn)
            ' The stream is left open: the image reads from it for as long as it lives.
            Dim returnImage As Image = Image.FromStream(ms)
            Return returnImage
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' With SkipThisFile set, the lookup is skipped and the extension comes back with every dot
    ''' removed, uppercased and trimmed. For example, ".jpg" gives "JPG". Otherwise the normalised
    ''' extension is matched against the table below, and an unknown one such as ".xyz" falls
    ''' through to the same "XYZ" form. An empty extension gives "" on both paths.
    ''' </summary>
    Public Function FileFormatInfo(ByVal Extension As String, Optional ByVal SkipThisFile As Boolean = False) As String
        If SkipThisFile Then Return Trim(Extension.Replace(".", "").ToUpper)
        If Not Extension.StartsWith(".") Then Extension = "." + Extension
        ' The checks run top to bottom and the first match returns, so the first line for an
        ' extension decides its description.
        Dim ZeExtension As String = Extension.ToLower

        '---- File Format descriptions is done with help from Wikipedia (http://en.wikipedia.org) ----

        If ZeExtension = ".hdp" Then Return "HD Photo Image Format"
        If ZeExtension = ".wdp" Then Return "Windows Media Photo Image Format"
        If ZeExtension = ".jxr" Then Return "JPEG XR Image Format"
        If ZeExtension = ".bmp" Then Return "Windows or OS/2 Bitmap File"
        If ZeExtension = ".cut" Then Return "Dr. Halo"
        If ZeExtension = ".dds" Then Return "DirectDraw Surface"
        If ZeExtension = ".exr" Then Return "OpenEXR format"
        If ZeExtension = ".g3" Then Return "Raw Fax format CCITT G3"
        If ZeExtension = ".gif" Then Return "Graphics Interchange Format"
        If ZeExtension = ".hdr" Then Return "High Dynamic Range"
        If ZeExtension = ".mos" Then Return "Leaf Raw Image File"
        If ZeExtension = ".ico" Then Return "Windows Icon"
        If ZeExtension = ".iff" Then Return "Amiga IFF"
        If ZeExtension = ".lbm" Then Return "Amiga IFF"
        If ZeExtension = ".j2k" Then Return "JPEG-2000 format"
        If ZeExtension = ".j2c" Then Return "JPEG-2000 format"
        If ZeExtension = ".jng" Then Return "JPEG Network Graphics"
        If ZeExtension = ".jp2" Then Return "JPEG-2000 format"
        If ZeExtension = ".jpeg" Then Return "Joint Photographic Experts Group"
        If ZeExtension = ".jpg" Then Return "Joint Photographic Experts Group"
        If ZeExtension = ".jpe" Then Return "Joint Photographic Experts Group"
        If ZeExtension = ".jif" Then Return "Joint Photographic Experts Group"
        If ZeExtension = ".koala" Then Return "Commodore 64 Koala format"
        If ZeExtension = ".mng" Then Return "Multiple Network Graphics"
        If ZeExtension = ".pcd" Then Return "Kodak PhotoCD"
        If ZeExtension = ".pcx" Then Return "Zsoft Paintbrush PCX bitmap format"
        If ZeExtension = ".pfm" Then Return "Portable FloatMap"
        If ZeExtension = ".pict" Then Return "Macintosh PICT"
        If ZeExtension = ".png" Then Return "Portable Network Graphics"
        If ZeExtension = ".pgm" Then Return "Portable Graymap (ASCII) - Portable Graymap (BINARY)"
        If ZeExtension = ".pbm" Then Return "Portable Bitmap (ASCII) - Portable Bitmap (BINARY)"
        If ZeExtension = ".ppm" Then Return "Portable Pixelmap (ASCII) - Portable Pixelmap (BINARY)"
        If ZeExtension = ".psd" Then Return "Adobe Photoshop Document"
        If ZeExtension = ".ras" Then Return "Sun Rasterfile"
        If ZeExtension = ".raw" Then Return "Direct output from a CCD in a digital camera. Usually camera makers uses different extensions."
        If ZeExtension = ".sgi" Then Return "Silicon Graphics SGI image format"
        If ZeExtension = ".targa" Then Return "Truevision Targa files"
        If ZeExtension = ".tga" Then Return "Truevision Targa files"
        If ZeExtension = ".tif" Then Return "Tagged Image File Format"
        If ZeExtension = ".tiff" Then Return "Tagged Image File Format"
        If ZeExtension = ".wbmp" Then Return "Wireless Bitmap"
        If ZeExtension = ".webp" Then Return "Google web image"
        If ZeExtension = ".xbm" Then Return "X11 Bitmap Format"
        If ZeExtension = ".xpm" Then Return "X11 Pixmap Format"
        If ZeExtension = ".bay" Then Return "Casio Digital Camera Raw File Format"
        If ZeExtension = ".bmq" Then Return "NuCore Raw Image File"
        If ZeExtension = ".cr2" Then Return "Canon Digital Camera RAW Image Format version 2.0"
        If ZeExtension = ".crw" Then Return "Canon Digital Camera RAW Image Format version 1.0"
        If ZeExtension = ".cs1" Then Return "Capture Shop Raw Image File"
        If ZeExtension = ".dc2" Then Return "Kodak DC25 Digital Camera File"
        If ZeExtension = ".dcr" Then Return "Kodak Digital Camera Raw Image Format"
        If ZeExtension = ".dng" Then Return "Adobe Digital Negative"
        If ZeExtension = ".erf" Then Return "Epson Digital Camera Raw Image Format"
        If ZeExtension = ".emf" Then Return "Enhanced Windows Metafile"
        If ZeExtension = ".fff" Then Return "Imacon Digital Camera Raw Image Format"
        If ZeExtension = ".k25" Then Return "Kodak DC25 Digital Camera Raw Image Format"
        If ZeExtension = ".kdc" Then Return "Kodak Digital Camera Raw Image Format"
        If ZeExtension = ".mdc" Then Return "Minolta RD175 Digital Camera Raw Image Format"
        If ZeExtension = ".mos" Then Return "Mamiya Digital Camera Raw Image Format"
        If ZeExtension = ".mrw" Then Return "Minolta Dimage Digital Camera Raw Image Format"
        If ZeExtension = ".nef" Then Return "Nikon Digital Camera Raw Image Format"
        If ZeExtension = ".orf" Then Return "Olympus Digital Camera Raw Image Format"
        If ZeExtension = ".pef" Then Return "Pentax Digital Camera Raw Image Format"
        If ZeExtension = ".pxn" Then Return "Logitech Digital Camera Raw Image Format"
        If ZeExtension = ".raf" Then Return "Fuji Digital Camera Raw Image Format"
        If ZeExtension = ".raw" Then Return "Panasonic Digital Camera Image Format"
        If ZeExtension = ".rdc" Then Return "Digital Foto Maker Raw Image File"
        If ZeExtension = ".sr2" Then Return "Sony Digital Camera Raw Image Format"
        If ZeExtension = ".srf" Then Return "Sony Digital Camera Raw Image Format for DSC-F828 8 megapixel digital camera or Sony DSC-R1"
        If ZeExtension = ".arw" Then Return "Sony Digital Camera Raw Image Format for Alpha devices"
        If ZeExtension = ".3fr" Then Return "Hasselblad Digital Camera Raw Image Format"
        If ZeExtension = ".cine" Then Return "Phantom Software Raw Image File"
        If ZeExtension = ".ia" Then Return "Sinar Raw Image File"
        If ZeExtension = ".kc2" Then Return "Kodak DCS200 Digital Camera Raw Image Format"
        If ZeExtension = ".mef" Then Return "Mamiya Digital Camera Raw Image Format"
        If ZeExtension = ".nrw" Then Return "Nikon Digital Camera Raw Image Format"
        If ZeExtension = ".qtk" Then Return "Apple Quicktake 100/150 Digital Camera Raw Image Format"
        If ZeExtension = ".rw2" Then Return "Panasonic LX3 Digital Camera Raw Image Format"
        If ZeExtension = ".sti" Then Return "Sinar Capture Shop Raw Image File"
        If ZeExtension = ".drf" Then Return "Kodak Digital Camera Raw Image Format"
        If ZeExtension = ".dsc" Then Return "Kodak Digital Camera Raw Image Format"
        If ZeExtension = ".ptx" Then Return "Pentax Digital Camera Raw Image Format"
        If ZeExtension = ".cap" Then Return "Phase One Digital Camera Raw Image Format"
        If ZeExtension = ".iiq" Then Return "Phase One Digital Camera Raw Image Format"
        If ZeExtension = ".rwz" Then Return "Rawzor Digital Camera Raw Image Format"
        If ZeExtension = ".x3f" Then Return "Sigma Digital Camera Raw Image"
        If ZeExtension = ".heic" Then Return "High Efficiency Image Format"
        If ZeExtension = ".txt" Then Return "Text Document"
        If ZeExtension = ".svg" Then Return "Scalable Vector Graphic"
        ' The fallback uses Extension, which already has a dot added, but Replace strips every
        ' dot, so "xyz" and ".xyz" both give "XYZ".
        Return Trim(Extension.Replace(".", "").ToUpper)
    End Function

    ''' <summary>
    ''' Builds a multi-line report from four steps in order: attributes, size, format name, then the
    ''' text itself. Each step has its own Try, so a failure leaves that value empty but later steps
    ''' still run. The final block adds lines as it goes. If FileVersionInfo.GetVersionInfo throws,
    ''' for example because the file does not exist, the method returns "". A failure part way
    ''' through returns the lines added so far.
    ''' </summary>
    Public Function GetFileInfo(Filename As String) As String
        ' Version Info
        Dim VersionInfo As FileVersionInfo
        Dim AttributeLetters As String
        Dim FileType As String
        Dim MoreInfo As String
        Dim FinalExtension As String
        ' GetExtension keeps the dot, so "photo.JPG" gives ".jpg". A name without an extension
        ' gives "", and then the FileType and File Type Extension lines are both left out below.
        FinalExtension = System.IO.Path.GetExtension(Filename).ToLower
        Dim CheckExtension As String = FinalExtension
        FileType = ""
        MoreInfo = ""
        AttributeLetters = ""
        ' If the attributes cannot be read, AttributeLetters stays "" and the Attributes line is
        ' printed empty.
        ' Letters are appended in the fixed order r, a, h, s, c, n.
        Try
            ' Attributes of FI
            Dim attr As FileAttributes = File.GetAttributes(Filename)
            ' Read-only
            If (attr And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                ' A read-only file that also has its archive bit set gives "ra".
                AttributeLetters += "r"
            End If
            If (attr And FileAttributes.Archive) = FileAttributes.Archive Then
                AttributeLetters += "a"
            End If
            If (attr And FileAttributes.Hidden) = FileAttributes.Hidden Then
                AttributeLetters += "h"
            End If
            If (attr And FileAttributes.System) = FileAttributes.System Then
                AttributeLetters += "s"
            End If
            If (attr And FileAttributes.Compressed) = FileAttributes.Compressed Then
                AttributeLetters += "c"
            End If
            ' Windows reports Normal only when no other attribute is set, so "n" is expected to
            ' appear on its own.
            If (attr And FileAttributes.Normal) = FileAttributes.Normal Then
                AttributeLetters += "n"
            End If
        Catch ex As Exception
        End Try

        ' FileInfo
        Dim FI As New FileInfo(Filename)
        ' If the length cannot be read, for example because the file is missing, FileSize stays ""
        ' and is printed empty.
        Dim FileSize As String
        FileSize = ""
        Try
            Dim Size As Long = FI.Length
            ' The thresholds are powers of 1024: 1024^4, 1024^3, 1024^2 and 1024. For example,
            ' 1,572,864 bytes is at least 1,048,576, so it is divided by 1024 twice to get 1.5,
            ' which is shown as "1.50 MB". The "#0.00" format always shows at least one whole
            ' digit and two decimals, and it uses the current culture's decimal separator.
            If Size >= 1099511627776 Then
                FileSize = Format((Size / 1024 / 1024 / 1024 / 1024), "#0.00") + " TB"
            ElseIf Size >= 1073741824 Then
                FileSize = Format((Size / 1024 / 1024 / 1024), "#0.00") + " GB"
            ElseIf Size >= 1048576 Then
                FileSize = Format((Size / 1024 / 1024), "#0.00") + " MB"
            ElseIf Size >= 1024 Then
                FileSize = Format((Size / 1024), "#0.00") + " KB"
            ElseIf Size > 0 And Size < 1024 Then
                FileSize = CStr(Fix(Size)) + " Bytes"
            Else
                FileSize = "0 Bytes"
            End If
        Catch ex As Exception
        End Try

        Try
            ' When WeGotERROR is True, FileFormatInfo skips its table and returns only the
            ' uppercased extension, so the report shows "JPG" instead of the format name.
            FileType = FileFormatInfo(FinalExtension, WeGotERROR)
        Catch ex As Exception
        End Try
        ' FileFormatInfo returns "" only for an empty extension. In that case CheckExtension is
        ' also "", so FileType stays empty and its line is omitted.
        If FileType.Length <= 0 Then FileType = CheckExtension.ToLower

        Dim Summary As String = ""
        Try
            ' GetVersionInfo is the first call in this block that touches the file, so a missing
            ' or unreadable file ends the block before any line is added.
            VersionInfo = FileVersionInfo.GetVersionInfo(Filename)

            Summary += "---- File ----" + vbCrLf
            ' Each label is padded so that its colon lines up in one column. A new line should
            ' keep the same width to stay aligned.
            Summary += "FileName                              : " + VersionInfo.FileName + vbCrLf
            ' The directory is taken from the full path in VersionInfo.FileName, not from the
            ' Filename argument as passed in.
            Summary += "Directory                             : " + System.IO.Path.GetDirectoryName(VersionInfo.FileName) + vbCrLf
            If Not FileType = "" Then
                Summary += "FileType                              : " + FileType + vbCrLf
            End If

            If Not CheckExtension = "" Then
                ' The label shows the bare extension in uppercase, for example ".tif" as "TIF",
                ' next to the longer FileType description.
                Summary += "File Type Extension                   : " + CheckExtension.Replace(".", "").ToUpper + vbCrLf
            End If

            If Not MoreInfo = "" Then
                Summary += MoreInfo + vbCrLf
            End If

            Summary += "FileSize                              : " + FileSize + vbCrLf
            ' CStr formats each timestamp with the current culture's date and time settings. The
            ' values are local times.
            Summary += "CreationTime                          : " + CStr(System.IO.File.GetCreationTime(Filename)) + vbCrLf
            Summary += "LastAccessTime                        : " + CStr(System.IO.File.GetLastAccessTime(Filename)) + vbCrLf
            Summary += "LastWriteTim                          : " + CStr(System.IO.File.GetLastWriteTime(Filename)) + vbCrLf
            ' Here AttributeLetters is "" if GetAttributes failed earlier, or if the file has none
            ' of the six checked flags.
            Summary += "Attributes                            : " + AttributeLetters + vbCrLf
        Catch ex As Exception
        End Try
        Return Summary
    End Function

    ' used with saving  
    Private Function GetEncoder(ByVal format As ImageFormat) As ImageCodecInfo

        ' Searches the GDI+ encoders installed on this machine, in the order GetImageEncoders
        ' returns them. It compares each FormatID with the format's Guid and returns the first
        ' match. If no encoder handles the format, the loop finishes and the function returns
        ' Nothing, so a save path using it must check for that before building encoder parameters.
        Dim codecs As ImageCodecInfo() = ImageCodecInfo.GetImageEncoders()

        Dim codec As ImageCodecInfo
        For Each codec In codecs
            If codec.FormatID = format.Guid Then
                Return codec
            End If
        Next codec
        Return Nothing

    End Function

End Class
