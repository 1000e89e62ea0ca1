Imports System
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Text
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Math
Imports System.Text
Imports System.Net.Sockets
Imports System.Windows.Forms
Imports FreeImageAPI
Imports System.Security.Permissions
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Partial Public Class RVMain
    Inherits System.Windows.Forms.Form

#Region "FreeImage Loading Functions"


    ''' <summary>
    ''' Returns a FreeImage handle for the image at ThePath, or a null handle on any failure. The
    ''' caller checks IsNull.
    ''' </summary>
    Private Function LoadFreeImage(ThePath As String, Optional ByVal PreDownScale As Boolean = True) As FreeImageAPI.FIBITMAP

        ' The handle starts out null, so every path that loads nothing returns IsNull = True.
        LoadFreeImage = Nothing
        ' Cleared at the start of every call, so after any return it is True only when the
        ' existence check or the exclusive-open probe below failed. A decode failure returns a
        ' null handle with this still False.
        WeGotACCESSERROR = False

        Dim TestExt As String
        ' Local result of this call's probe. It is copied to WeGotACCESSERROR only once both the
        ' existence check and the exclusive open have run.
        Dim ACCESSERROR As Boolean = False
        Try
            ' File.Exists returns False rather than throwing when the path is missing, empty or
            ' cannot be checked, so those cases reach the Else branch instead of the Catch.
            If File.Exists(ThePath) Then
                ' Opening with FileShare.None fails if any other handle to the file is open. The
                ' empty Using block only probes whether the file can be opened exclusively, then
                ' closes it at once.
                Using testfile As New IO.FileStream(ThePath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.None)
                End Using
            Else

                ' A path that does not exist counts as an access error, so the caller sees
                ' WeGotACCESSERROR True and no decoder is tried.
                ACCESSERROR = True
            End If
        Catch ex As Exception

            ' Reached when the exclusive open throws, for example because another program still
            ' holds the file open or access is denied. The file is then treated like a missing
            ' one.
            ACCESSERROR = True
        End Try
        ' Missing or unopenable files return a null handle before any decoder runs.
        ' WeGotACCESSERROR being True is what separates this case from a decode failure.
        If ACCESSERROR = True Then

            WeGotACCESSERROR = True
            ' The handle is already null here. SetNull only makes the returned value's state
            ' explicit before the early return.
            LoadFreeImage.SetNull()
            Return LoadFreeImage
        End If


        TestExt = ""
        ' Reset on every call. Only a branch that actually decoded through WIC or GDI+ sets it.
        LoadedByDotNET = False
        ' One flag shared by the JPEG, TIFF, BMP and PNG branches. The WIC block's Catch sets it,
        ' and the check after that block clears it again before the FreeImage attempts.
        Dim LoadFailed As Boolean = False
        Try
            ' A path without an extension, or one GetExtension rejects, leaves TestExt empty and
            ' falls to Case Else.
            TestExt = System.IO.Path.GetExtension(ThePath).ToUpper
        Catch ex As Exception

        End Try

        ' Counts the FreeImage attempts made within a branch. Each branch that uses it starts it
        ' again at 0.
        Dim i As Integer

        ' Outer guard around the whole Select. The inner handlers catch most decoder errors
        ' themselves, so this one only sees exceptions thrown outside them.
        Try
            ' The extension was upper-cased, so "photo.Jpeg" yields ".JPEG" and matches the first
            ' Case. The helper calls further down are given a lower-cased extension instead.
            Select Case TestExt
                Case ".JPG", ".JPEG"


                    ' Everything from opening the file to building the handle through WIC sits in
                    ' this Try, so one failing step abandons the whole WIC result.
                    Try
                        Dim WIC_IsFullDepth As Boolean
                        Dim Firstbmp As BitmapSource
                        Dim UseBmp As BitmapSource
                        ' FileShare.Read lets other readers keep the file open meanwhile, but any
                        ' attempt to open it for writing fails while this stream exists.
                        Using srcStream As Stream = New FileStream(ThePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                            ' With BitmapCacheOption.None the decoder reads pixels from srcStream
                            ' when they are needed. That is why every use of the frames, including
                            ' the BMP encoding below, happens before the stream is closed.
                            Dim decoder = New JpegBitmapDecoder(srcStream, BitmapCreateOptions.None, BitmapCacheOption.None)
                            ' Only the first frame is examined here and decoded below.
                            Firstbmp = decoder.Frames(0)
                            Dim WICBitDepth As Integer = 0
                            ' The decision rests on the decoded pixel format. A greyscale JPEG
                            ' that WIC decodes as Gray8 reports 8 and goes to FreeImage, while a
                            ' colour JPEG decoded as Bgr24 reports 24 and stays on the WIC path.
                            WICBitDepth = Firstbmp.Format.BitsPerPixel
                            WIC_IsFullDepth = True
                            Select Case WICBitDepth
                                ' JPEG frames of 8 bits per pixel or fewer skip the WIC path. The
                                ' handle then stays null and the FreeImage attempts below decode
                                ' them.
                                Case <= 8
                                    WIC_IsFullDepth = False
                                Case Else
                                    WIC_IsFullDepth = True
                            End Select

                            If WIC_IsFullDepth = True Then

                                ' The same first frame again, held as a BitmapFrame because its
                                ' ColorContexts and Metadata are read below. framex stays at full
                                ' size even when UseBmp becomes the scaled copy.
                                Dim framex As BitmapFrame = decoder.Frames(0)
                                UseBmp = framex

                                ' Callers pass PreDownScale False to keep the full pixel size. The
                                ' default True shrinks large images to the form before any colour
                                ' or orientation step.
                                If PreDownScale = True Then

                                    ' A failure anywhere in the scaling is swallowed by this Try.
                                    ' UseBmp then stays the full-size frame and loading continues
                                    ' unscaled.
                                    Try
                                        ' Downscaling happens only when the image is larger than
                                        ' the form in either dimension. The smaller of the two
                                        ' factors is then below 1, so an image is never enlarged.
                                        ' Me.Width and Me.Height are the form's outer size.
                                        If framex.PixelWidth > Me.Width Or framex.PixelHeight > Me.Height Then

                                            Dim twidth As Integer = Me.Width
                                            Dim theight As Integer = Me.Height
                                            Dim twidth2 As Integer = framex.PixelWidth
                                            Dim theight2 As Integer = framex.PixelHeight
                                            ' Each factor is target size over source size. The
                                            ' Single casts keep the fraction, so a 3000-pixel-wide
                                            ' image in a 1024-wide form gives 1024/3000 = 0.3413.
                                            Dim scalefactorX As Single = CSng(twidth) / CSng(twidth2)
                                            Dim scalefactorY As Single = CSng(theight) / CSng(theight2)
                                            ' The smaller factor is used so both sides fit while
                                            ' the aspect ratio is kept.
                                            Dim scalefactor As Single
                                            ' On a tie both factors are equal, so taking the X
                                            ' factor gives the same result.
                                            If scalefactorY < scalefactorX Then
                                                scalefactor = scalefactorY
                                            Else
                                                scalefactor = scalefactorX
                                            End If

                                            ' Assigning a Single to an Integer rounds to the
                                            ' nearest whole pixel.
                                            twidth = twidth2 * scalefactor
                                            ' Rounding goes to the nearest integer, with halves
                                            ' going to the even neighbour. A 3000x2000 image in a
                                            ' 1024x768 form has factor 0.3413, giving 1024 wide
                                            ' and 682.67, so 683 high.
                                            theight = theight2 * scalefactor

                                            ' A TransformedBitmap accepts its Source and Transform
                                            ' only between BeginInit and EndInit. EndInit then
                                            ' fixes the scaled result.
                                            Dim b As New TransformedBitmap
                                            b.BeginInit()
                                            b.Source = framex
                                            ' The scale is taken again from the whole-pixel sizes
                                            ' so the output lands on exact integers. Example: a
                                            ' 4000x2000 image in an 800x600 window gives factors
                                            ' 0.2 and 0.3. The smaller, 0.2, gives 800x400, and
                                            ' the transform is 800/4000 by 400/2000.
                                            b.Transform = New ScaleTransform(CSng(twidth) / CSng(twidth2), CSng(theight) / CSng(theight2))
                                            b.EndInit()
                                            ' Wrapping the scaled bitmap in a BitmapFrame gives
                                            ' the same kind of object as the decoded frame, so the
                                            ' colour and encoding steps below take either one.
                                            Dim nbmp = BitmapFrame.Create(b)
                                            UseBmp = nbmp

                                            ' Only the local references are dropped. UseBmp still
                                            ' refers to the frame just created.
                                            nbmp = Nothing
                                            b = Nothing
                                        End If
                                    Catch ex As Exception

                                    End Try

                                End If


                                ' Decides the useIcm argument of the GDI+ Bitmap below, so colour
                                ' management is applied either by WIC here or by GDI+ there, not
                                ' by both.
                                Dim ProfileConverted As Boolean = False
                                Dim ColorConvertedBmp As ColorConvertedBitmap
                                Try
                                    ' A JPEG with no embedded colour profile has no ColorContexts.
                                    ' It skips conversion, and GDI+ handles colour with useIcm
                                    ' True.
                                    If framex.ColorContexts IsNot Nothing Then
                                        Dim ConvertSucceeded As Boolean = False
                                        Dim ConvertFailed As Boolean = False
                                        ' The destination context uses the standard profile for
                                        ' Bgr32. The first embedded context of the source frame is
                                        ' converted into it.
                                        Dim myRGBColorContext = New ColorContext(PixelFormats.Bgr32)
                                        Try
                                            ' The source profile comes from framex, but the
                                            ' conversion runs on UseBmp, which may already be the
                                            ' downscaled frame. A NotSupportedException is
                                            ' swallowed, which leaves UseBmp unconverted and
                                            ' ProfileConverted False.
                                            ColorConvertedBmp = New ColorConvertedBitmap(UseBmp, framex.ColorContexts(0), myRGBColorContext, UseBmp.Format)
                                            ColorConvertedBmp.DestinationFormat = System.Windows.Media.PixelFormats.Pbgra32
                                            UseBmp = ColorConvertedBmp
                                            ColorConvertedBmp = Nothing

                                            ConvertSucceeded = True
                                            ProfileConverted = True
                                        Catch ex As NotSupportedException

                                        Catch ex2 As System.IO.FileFormatException
                                            ' A malformed embedded profile lands here. UseBmp
                                            ' keeps its value from before the conversion, and
                                            ' ProfileConverted stays False.
                                            ConvertFailed = True

                                        End Try
                                    End If


                                Catch ex As Exception
                                    ' Any other exception from the profile step ends here. The
                                    ' unconverted UseBmp is then encoded as it stands.
                                    ProfileConverted = False
                                End Try

                                ' The WIC result is passed to GDI+ by encoding it as an in-memory
                                ' BMP. A GDI+ Bitmap needs its stream open for as long as the
                                ' bitmap lives, so this stream is disposed only in the Finally,
                                ' after Fbmp.
                                Dim BmpStream As New MemoryStream
                                Try
                                    ' The BMP encoder takes BitmapFrames, so UseBmp, which may be
                                    ' a scaled or converted source, is wrapped once more before
                                    ' being added.
                                    Dim encoder = New BmpBitmapEncoder()
                                    encoder.Frames.Add(BitmapFrame.Create(UseBmp))

                                    ' The pixels are pulled through the decoder chain during this
                                    ' save, so srcStream must still be open at this point.
                                    encoder.Save(BmpStream)
                                    Try
                                        ' Once the BMP bytes are in BmpStream, the encoder and
                                        ' UseBmp references are dropped before the GDI+ bitmap is
                                        ' built.
                                        encoder = Nothing
                                        UseBmp = Nothing
                                    Catch ex As Exception

                                    End Try

                                    Dim Fbmp As Bitmap
                                    If ProfileConverted Then
                                        ' When WIC has already converted from the embedded colour
                                        ' profile, GDI+ is told not to apply colour management
                                        ' again. Otherwise useIcm is True and GDI+ applies it.
                                        Fbmp = New Bitmap(BmpStream, False)
                                    Else
                                        ' Without a converted profile, GDI+ is asked to apply any
                                        ' colour profile it finds in the BMP data.
                                        Fbmp = New Bitmap(BmpStream, True)
                                    End If
                                    Try
                                        ' 1 means the pixels are already upright. It remains the
                                        ' value unless a valid tag says otherwise.
                                        Dim orientation As Integer = 1

                                        Dim imgMetadata As BitmapMetadata = framex.Metadata
                                        If imgMetadata IsNot Nothing Then
                                            ' Reads EXIF tag 274, the Orientation tag, from the
                                            ' JPEG's APP1 block. Orientation is read from framex,
                                            ' the full-size frame, but applied to Fbmp, which may
                                            ' have been downscaled.
                                            Dim OrientationTag As Object = imgMetadata.GetQuery("/app1/ifd/exif:{uint=274}")

                                            ' An absent tag comes back as Nothing, which converts
                                            ' to 0 here and so leaves orientation at 1. A value
                                            ' that cannot convert to Integer throws into the Catch
                                            ' below, and the bitmap is then not rotated.
                                            Dim OrientationValue As Integer = OrientationTag


                                            ' Only EXIF orientations 2 to 8 change the bitmap. A
                                            ' value of 1, 0 or anything out of range leaves it as
                                            ' decoded.
                                            If OrientationValue >= 2 And OrientationValue <= 8 Then
                                                orientation = OrientationValue
                                            End If
                                        End If
                                        ' Each case applies the RotateFlipType that reverses the
                                        ' matching EXIF orientation. For example, 6 rotates 90
                                        ' degrees clockwise and 8 rotates 270. Cases 5 to 8 swap
                                        ' width and height, so an 800x600 bitmap becomes 600x800.
                                        Select Case orientation
                                            Case 2
                                                Fbmp.RotateFlip(RotateFlipType.RotateNoneFlipX)
                                            Case 3
                                                Fbmp.RotateFlip(RotateFlipType.Rotate180FlipNone)
                                            Case 4
                                                Fbmp.RotateFlip(RotateFlipType.Rotate180FlipX)
                                            Case 5
                                                Fbmp.RotateFlip(RotateFlipType.Rotate90FlipX)
                                            Case 6
                                                Fbmp.RotateFlip(RotateFlipType.Rotate90FlipNone)
                                            Case 7
                                                Fbmp.RotateFlip(RotateFlipType.Rotate270FlipX)
                                            Case 8
                                                Fbmp.RotateFlip(RotateFlipType.Rotate270FlipNone)
                                        End Select


                                    Catch ex As Exception

                                    End Try

                                    ' The FreeImage handle is built only after the flip or
                                    ' rotation, so it holds the upright pixels.
                                    LoadFreeImage = FreeImage.CreateFromBitmap(Fbmp)

                                    ' Cleanup errors are swallowed here so that a handle already
                                    ' built is still returned.
                                    Try
                                        If Fbmp IsNot Nothing Then
                                            ' Fbmp is disposed once CreateFromBitmap has returned.
                                            ' Only the FreeImage handle leaves this method.
                                            Fbmp.Dispose()
                                        End If
                                        If srcStream IsNot Nothing Then
                                            ' The source file is closed here, before the Finally
                                            ' disposes BmpStream and before the Using block ends.
                                            srcStream.Dispose()
                                        End If

                                        framex = Nothing
                                    Catch ex2 As Exception

                                    End Try

                                Finally
                                    ' Disposed in the Finally so BmpStream is released even when
                                    ' the encode, the Bitmap constructor or CreateFromBitmap
                                    ' throws. On the normal path Fbmp is already disposed by then,
                                    ' so the stream outlives the bitmap.
                                    If BmpStream IsNot Nothing Then
                                        BmpStream.Dispose()
                                    End If
                                End Try

                            End If

                            ' Reached whether or not the WIC path ran, so the source file is
                            ' closed before the FreeImage attempts open it again by path.
                            srcStream.Dispose()
                            ' LoadedByDotNET is set only when the WIC path produced a handle. A
                            ' skipped or failed WIC path leaves it False for the FreeImage
                            ' fallbacks.
                            If LoadFreeImage.IsNull = False Then
                                LoadedByDotNET = True
                            End If
                        End Using

                    Catch ex As Exception
                        ' Set when WIC cannot read the file at all, for example a corrupt JPEG
                        ' that makes the decoder constructor throw, or when any later WIC step
                        ' throws.
                        LoadFailed = True
                    End Try
                    ' Any exception on the WIC path discards its result and clears LoadedByDotNET
                    ' before FreeImage is tried. The FreeImage attempts also run when the
                    ' bit-depth test skipped WIC, because the handle is still null then.
                    If LoadFailed = True Then

                        LoadedByDotNET = False
                        LoadFreeImage.SetNull()
                        LoadFailed = False
                        ' Pause is called with 50 after a failed WIC attempt and before FreeImage
                        ' opens the file itself.
                        Pause(50)
                    End If




                    ' From here each attempt runs only while the handle is still null. A throw
                    ' resets the handle to null, so the next attempt still runs.
                    i = 0
                    ' Worked case: a greyscale JPEG skips WIC with the handle still null and
                    ' LoadFailed False, so this first attempt runs. If it succeeds, the next two
                    ' checks see a non-null handle and skip their loads.
                    Try
                        If LoadFreeImage.IsNull = True Then
                            i += 1
                            ' The first try lets FreeImage rotate by EXIF. Later tries drop the
                            ' EXIF rotation, then the accurate-decode flag.
                            LoadFreeImage = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_JPEG, ThePath, FREE_IMAGE_LOAD_FLAGS.JPEG_ACCURATE Or FREE_IMAGE_LOAD_FLAGS.JPEG_EXIFROTATE)
                        End If
                    Catch ex As Exception
                        LoadFreeImage.SetNull()
                    End Try
                    Try
                        If LoadFreeImage.IsNull = True Then
                            i = i + 1
                            ' The second attempt keeps JPEG_ACCURATE but drops JPEG_EXIFROTATE, so
                            ' an image that loads only here keeps its stored orientation.
                            LoadFreeImage = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_JPEG, ThePath, FREE_IMAGE_LOAD_FLAGS.JPEG_ACCURATE)
                        End If
                    Catch ex As Exception
                        LoadFreeImage.SetNull()
                    End Try
                    Try
                        If LoadFreeImage.IsNull = True Then
                            i = i + 1
                            ' The third attempt uses FreeImage's default JPEG flags.
                            LoadFreeImage = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_JPEG, ThePath, FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                        End If
                    Catch ex As Exception
                        LoadFreeImage.SetNull()
                    End Try

                    ' GDI+ is the last resort. It is used only when every earlier decoder left the
                    ' handle null and IsGDIImage accepts the lower-case extension.
                    If (LoadFreeImage.IsNull = True And IsGDIImage(System.IO.Path.GetExtension(ThePath.ToLower)) = True) Then

                        Try

                            ' The GDI+ fallback reopens the file by path with read sharing. The
                            ' stream and the bitmap are both disposed by the Using blocks once the
                            ' handle is built.
                            Using fs As New FileStream(ThePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                                ' useIcm True lets GDI+ apply an embedded colour profile while
                                ' decoding.
                                Using NewB As New Bitmap(fs, True)

                                    LoadFreeImage = FreeImage.CreateFromBitmap(NewB)

                                End Using
                            End Using
                            ' Set whenever this block finishes without throwing, so a handle built
                            ' by GDI+ is reported as loaded by .NET.
                            LoadedByDotNET = True
                        Catch ex As Exception
                            LoadFreeImage.SetNull()
                        End Try

                    End If

                ' TIFF follows the JPEG pattern: a WIC round trip through a BMP stream for deep
                ' frames, then FreeImage, then GDI+. Unlike JPEG, it has no colour-profile or EXIF
                ' orientation step.
                Case ".TIF", ".TIFF"


                    Try
                        Dim WIC_IsFullDepth As Boolean
                        Dim Firstbmp As BitmapSource
                        Dim UseBmp As BitmapSource
                        Using srcStream As Stream = New FileStream(ThePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                            ' TIFF decodes with BitmapCacheOption.Default, where the other WIC
                            ' decoders here use None.
                            Dim decoder = New TiffBitmapDecoder(srcStream, BitmapCreateOptions.None, BitmapCacheOption.Default)
                            Firstbmp = decoder.Frames(0)
                            Dim WICBitDepth As Integer = 0
                            ' Example: a 1-bit black-and-white page or an 8-bit greyscale page
                            ' reports fewer than 16 bits and goes to FreeImage. A 24-bit RGB or
                            ' 32-bit page takes the WIC path.
                            WICBitDepth = Firstbmp.Format.BitsPerPixel
                            WIC_IsFullDepth = True
                            Select Case WICBitDepth
                                ' TIFF frames below 16 bits per pixel skip the WIC path and are
                                ' decoded by FreeImage below.
                                Case < 16
                                    WIC_IsFullDepth = False
                                Case Else
                                    WIC_IsFullDepth = True
                            End Select

                            If WIC_IsFullDepth = True Then

                                ' Only the first frame is used, so a multi-page TIFF loads as its
                                ' first page on the WIC path.
                                Dim framex As BitmapFrame = decoder.Frames(0)
                                UseBmp = framex

                                If PreDownScale = True Then

                                    Try
                                        ' Same fit-to-form test as in the JPEG branch. Failures
                                        ' inside are swallowed and the full-size frame is kept.
                                        If framex.PixelWidth > Me.Width Or framex.PixelHeight > Me.Height Then

                                            Dim twidth As Integer = Me.Width
                                            Dim theight As Integer = Me.Height
                                            Dim twidth2 As Integer = framex.PixelWidth
                                            Dim theight2 As Integer = framex.PixelHeight
                                            Dim scalefactorX As Single = CSng(twidth) / CSng(twidth2)
                                            Dim scalefactorY As Single = CSng(theight) / CSng(theight2)
                                            Dim scalefactor As Single
                                            If scalefactorY < scalefactorX Then
                                                scalefactor = scalefactorY
                                            Else
                                                scalefactor = scalefactorX
                                            End If

                                            ' Example: a 1000x3000 page in an 800x600 form has
                                            ' factors 0.8 and 0.2. The smaller, 0.2, gives
                                            ' 200x600, so the transform is 200/1000 by 600/3000.
                                            twidth = twidth2 * scalefactor
                                            theight = theight2 * scalefactor

                                            Dim b As New TransformedBitmap
                                            b.BeginInit()
                                            b.Source = framex
                                            b.Transform = New ScaleTransform(CSng(twidth) / CSng(twidth2), CSng(theight) / CSng(theight2))
                                            b.EndInit()
                                            Dim nbmp = BitmapFrame.Create(b)
                                            UseBmp = nbmp

                                            nbmp = Nothing
                                            b = Nothing
                                        End If
                                    Catch ex As Exception

                                    End Try

                                End If

                                ' TIFF and BMP take no colour conversion step, and the Bitmap is
                                ' created with useIcm True.
                                Dim BmpStream As New MemoryStream
                                Try
                                    Dim encoder = New BmpBitmapEncoder()
                                    encoder.Frames.Add(BitmapFrame.Create(UseBmp))
                                    encoder.Save(BmpStream)
                                    Dim Fbmp As Bitmap
                                    ' Always built with useIcm True, since this branch has no WIC
                                    ' colour conversion.
                                    Fbmp = New Bitmap(BmpStream, True)
                                    ' The handle is created from the GDI+ bitmap before Fbmp is
                                    ' disposed on the next lines.
                                    LoadFreeImage = FreeImage.CreateFromBitmap(Fbmp)
                                    If Fbmp IsNot Nothing Then
                                        Fbmp.Dispose()
                                    End If
                                    If srcStream IsNot Nothing Then
                                        srcStream.Dispose()
                                    End If
                                Finally
                                    If BmpStream IsNot Nothing Then
                                        BmpStream.Dispose()
                                    End If
                                End Try
                            End If

                            ' Closes the source file whether or not the WIC path ran, ahead of the
                            ' FreeImage loads by path.
                            srcStream.Dispose()
                            If LoadFreeImage.IsNull = False Then
                                LoadedByDotNET = True
                            End If
                        End Using

                    Catch ex As Exception
                        ' Any failure on the WIC path, including the decoder rejecting the file,
                        ' sends the load to the FreeImage attempts below with a null handle.
                        LoadFailed = True
                    End Try
                    If LoadFailed = True Then

                        LoadedByDotNET = False
                        LoadFreeImage.SetNull()
                        LoadFailed = False
                        Pause(50)
                    End If


                    ' The attempt counter restarts for the FreeImage loads of this branch.
                    i = 0

                    Try
                        If LoadFreeImage.IsNull = True Then
                            i = i + 1
                            ' TIFF first tries FreeImage's CMYK load flag, then a default load.
                            LoadFreeImage = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_TIFF, ThePath, FREE_IMAGE_LOAD_FLAGS.TIFF_CMYK)
                        End If
                    Catch ex As Exception
                        LoadFreeImage.SetNull()
                    End Try

                    Try
                        If LoadFreeImage.IsNull = True Then
                            i = i + 1
                            ' The default TIFF load runs only if the CMYK-flag attempt left the
                            ' handle null or threw.
                            LoadFreeImage = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_TIFF, ThePath, FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                        End If
                    Catch ex As Exception
                        LoadFreeImage.SetNull()
                    End Try

                    ' Last resort for TIFF, under the same two conditions as in the JPEG branch.
                    If (LoadFreeImage.IsNull = True And IsGDIImage(System.IO.Path.GetExtension(ThePath.ToLower)) = True) Then

                        Try

                            Using fs As New FileStream(ThePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                                Using NewB As New Bitmap(fs, True)

                                    LoadFreeImage = FreeImage.CreateFromBitmap(NewB)

                                End Using
                            End Using
                            ' As with JPEG, set whenever the GDI+ block completes without an
                            ' exception.
                            LoadedByDotNET = True
                        Catch ex As Exception

                        End Try

                    End If


                ' BMP takes the same route as TIFF: a WIC round trip for deep frames, one
                ' FreeImage load, then GDI+.
                Case ".BMP"


                    Try
                        Dim WIC_IsFullDepth As Boolean
                        Dim Firstbmp As BitmapSource
                        Dim UseBmp As BitmapSource
                        Using srcStream As Stream = New FileStream(ThePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                            Dim decoder = New BmpBitmapDecoder(srcStream, BitmapCreateOptions.None, BitmapCacheOption.None)
                            Firstbmp = decoder.Frames(0)
                            Dim WICBitDepth As Integer = 0
                            ' Example: an 8-bit paletted or 4-bit BMP reports fewer than 16 bits
                            ' and goes to FreeImage. A 24-bit or 32-bit BMP is decoded by WIC and
                            ' re-encoded.
                            WICBitDepth = Firstbmp.Format.BitsPerPixel
                            WIC_IsFullDepth = True
                            Select Case WICBitDepth
                                ' BMP frames below 16 bits per pixel skip the WIC path and go
                                ' straight to FreeImage.
                                Case < 16
                                    WIC_IsFullDepth = False
                                Case Else
                                    WIC_IsFullDepth = True
                            End Select

                            If WIC_IsFullDepth = True Then

                                Dim framex As BitmapFrame = decoder.Frames(0)
                                UseBmp = framex

                                If PreDownScale = True Then

                                    Try
                                        ' Same fit-to-form test and rounding as in the JPEG
                                        ' branch, applied to the BMP's first frame.
                                        If framex.PixelWidth > Me.Width Or framex.PixelHeight > Me.Height Then

                                            Dim twidth As Integer = Me.Width
                                            Dim theight As Integer = Me.Height
                                            Dim twidth2 As Integer = framex.PixelWidth
                                            Dim theight2 As Integer = framex.PixelHeight
                                            Dim scalefactorX As Single = CSng(twidth) / CSng(twidth2)
                                            Dim scalefactorY As Single = CSng(theight) / CSng(theight2)
                                            Dim scalefactor As Single
                                            If scalefactorY < scalefactorX Then
                                                scalefactor = scalefactorY
                                            Else
                                                scalefactor = scalefactorX
                                            End If

                                            twidth = twidth2 * scalefactor
                                            theight = theight2 * scalefactor

                                            Dim b As New TransformedBitmap
                                            b.BeginInit()
                                            b.Source = framex
                                            b.Transform = New ScaleTransform(CSng(twidth) / CSng(twidth2), CSng(theight) / CSng(theight2))
                                            b.EndInit()
                                            Dim nbmp = BitmapFrame.Create(b)
                                            UseBmp = nbmp

                                            nbmp = Nothing
                                            b = Nothing
                                        End If
                                    Catch ex As Exception

                                    End Try

                                End If

                                Dim BmpStream As New MemoryStream
                                Try
                                    Dim encoder = New BmpBitmapEncoder()
                                    encoder.Frames.Add(BitmapFrame.Create(UseBmp))
                                    encoder.Save(BmpStream)
                                    Dim Fbmp As Bitmap
                                    ' useIcm True here too, as no colour conversion has run.
                                    Fbmp = New Bitmap(BmpStream, True)
                                    LoadFreeImage = FreeImage.CreateFromBitmap(Fbmp)
                                    If Fbmp IsNot Nothing Then
                                        Fbmp.Dispose()
                                    End If
                                    If srcStream IsNot Nothing Then
                                        srcStream.Dispose()
                                    End If
                                Finally
                                    If BmpStream IsNot Nothing Then
                                        BmpStream.Dispose()
                                    End If
                                End Try
                            End If

                            srcStream.Dispose()
                            If LoadFreeImage.IsNull = False Then
                                LoadedByDotNET = True
                            End If
                        End Using

                    Catch ex As Exception
                        ' The WIC error is swallowed here. The FreeImage and GDI+ attempts below
                        ' still run.
                        LoadFailed = True
                    End Try
                    If LoadFailed = True Then

                        LoadedByDotNET = False
                        LoadFreeImage.SetNull()
                        LoadFailed = False
                        Pause(50)
                    End If

                    Try

                        ' Runs both when WIC was skipped for a shallow frame and when the WIC path
                        ' failed.
                        If LoadFreeImage.IsNull = True Then

                            ' BMP gets a single FreeImage attempt before the GDI+ fallback.
                            LoadFreeImage = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_BMP, ThePath, FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                        End If
                    Catch ex As Exception
                        LoadFreeImage.SetNull()
                    End Try

                    ' GDI+ runs only when FreeImage also left the handle null and IsGDIImage
                    ' accepts the extension.
                    If (LoadFreeImage.IsNull = True And IsGDIImage(System.IO.Path.GetExtension(ThePath.ToLower)) = True) Then

                        Try

                            Using fs As New FileStream(ThePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                                Using NewB As New Bitmap(fs, True)

                                    LoadFreeImage = FreeImage.CreateFromBitmap(NewB)

                                End Using
                            End Using
                            LoadedByDotNET = True
                        Catch ex As Exception

                        End Try

                    End If


                ' PNG reverses the depth test of the other WIC branches. Ordinary depths take WIC,
                ' and only very deep frames go to FreeImage.
                Case ".PNG"

                    Try
                        Dim WIC_IsFullDepth As Boolean
                        Dim Firstbmp As BitmapSource
                        Dim UseBmp As BitmapSource
                        Using srcStream As Stream = New FileStream(ThePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                            Dim decoder = New PngBitmapDecoder(srcStream, BitmapCreateOptions.None, BitmapCacheOption.None)
                            Firstbmp = decoder.Frames(0)
                            Dim WICBitDepth As Integer = 0
                            ' Example: a 16-bit-per-channel RGBA PNG decodes as Rgba64 and reports
                            ' 64, and a 48-bit RGB PNG reports 48. Both exceed 32 and go to
                            ' FreeImage, while paletted, 24-bit and 32-bit PNGs take the WIC path.
                            WICBitDepth = Firstbmp.Format.BitsPerPixel
                            WIC_IsFullDepth = True
                            Select Case WICBitDepth
                                ' PNG frames of more than 32 bits per pixel skip the WIC path and
                                ' go to FreeImage. All others take the WIC path.
                                Case > 32
                                    WIC_IsFullDepth = False
                                Case Else
                                    WIC_IsFullDepth = True
                            End Select

                            If WIC_IsFullDepth = True Then

                                Dim framex As BitmapFrame = decoder.Frames(0)
                                UseBmp = framex

                                If PreDownScale = True Then

                                    Try
                                        ' Example: a 1600x1200 PNG in a 1000x700 form has factors
                                        ' 0.625 and 0.5833. The smaller gives 933.33, so 933 wide
                                        ' and 700 high, and the transform is 933/1600 by 700/1200.
                                        If framex.PixelWidth > Me.Width Or framex.PixelHeight > Me.Height Then

                                            Dim twidth As Integer = Me.Width
                                            Dim theight As Integer = Me.Height
                                            Dim twidth2 As Integer = framex.PixelWidth
                                            Dim theight2 As Integer = framex.PixelHeight

                                            Dim scalefactorX As Single = CSng(twidth) / CSng(twidth2)
                                            Dim scalefactorY As Single = CSng(theight) / CSng(theight2)
                                            Dim scalefactor As Single
                                            If scalefactorY < scalefactorX Then
                                                scalefactor = scalefactorY
                                            Else
                                                scalefactor = scalefactorX
                                            End If

                                            twidth = twidth2 * scalefactor
                                            theight = theight2 * scalefactor

                                            Dim b As New TransformedBitmap
                                            b.BeginInit()
                                            b.Source = framex
                                            b.Transform = New ScaleTransform(CSng(twidth) / CSng(twidth2), CSng(theight) / CSng(theight2))
                                            b.EndInit()
                                            Dim nbmp = BitmapFrame.Create(b)
                                            UseBmp = nbmp

                                            nbmp = Nothing
                                            b = Nothing
                                        End If
                                    Catch ex As Exception

                                    End Try

                                End If


                                ' Only a PNG carrying embedded colour information has
                                ' ColorContexts. Without it, the frame goes to encoding unchanged.
                                If framex.ColorContexts IsNot Nothing Then
                                    ' PNG converts into a Pbgra32 colour context with Bgra32
                                    ' output, so alpha is carried through. It has no ProfileConverted
                                    ' flag, so the Bitmap below always uses ICM.
                                    Dim myRGBColorContext = New ColorContext(PixelFormats.Pbgra32)
                                    Dim ConvertSucceeded As Boolean = False
                                    Dim ConvertFailed As Boolean = False
                                    Try
                                        ' Exceptions of other types are not caught here. They
                                        ' reach this branch's outer Catch, which sets LoadFailed
                                        ' and sends the load to FreeImage.
                                        Dim ColorConvertedBmp = New ColorConvertedBitmap(UseBmp, framex.ColorContexts(0), myRGBColorContext, System.Windows.Media.PixelFormats.Bgra32)
                                        ColorConvertedBmp.DestinationFormat = System.Windows.Media.PixelFormats.Pbgra32
                                        UseBmp = ColorConvertedBmp
                                        ColorConvertedBmp = Nothing

                                        ConvertSucceeded = True
                                    Catch ex As NotSupportedException

                                    Catch ex2 As System.IO.FileFormatException
                                        ' A malformed profile leaves UseBmp as it was, and
                                        ' encoding continues with it.
                                        ConvertFailed = True

                                    End Try

                                End If

                                Dim BmpStream As New MemoryStream
                                Try
                                    Dim encoder = New BmpBitmapEncoder()
                                    encoder.Frames.Add(BitmapFrame.Create(UseBmp))
                                    encoder.Save(BmpStream)
                                    Dim Fbmp As Bitmap
                                    Fbmp = New Bitmap(BmpStream, True)
                                    LoadFreeImage = FreeImage.CreateFromBitmap(Fbmp)
                                    If Fbmp IsNot Nothing Then
                                        Fbmp.Dispose()
                                    End If
                                    If srcStream IsNot Nothing Then
                                        srcStream.Dispose()
                                    End If
                                Finally
                                    If BmpStream IsNot Nothing Then
                                        BmpStream.Dispose()
                                    End If
                                End Try
                            End If

                            srcStream.Dispose()
                            If LoadFreeImage.IsNull = False Then
                                LoadedByDotNET = True
                            End If
                        End Using

                    Catch ex As Exception
                        ' Sends PNG to the FreeImage load below with a null handle and
                        ' LoadedByDotNET cleared.
                        LoadFailed = True
                    End Try
                    If LoadFailed = True Then

                        LoadedByDotNET = False
                        LoadFreeImage.SetNull()
                        LoadFailed = False
                        Pause(50)
                    End If

                    Try

                        If LoadFreeImage.IsNull = True Then
                            ' A single FreeImage load for PNG, made only when the WIC path
                            ' produced no handle.
                            LoadFreeImage = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PNG, ThePath, FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                        End If
                    Catch ex As Exception
                        LoadFreeImage.SetNull()
                    End Try

                    ' GDI+ fallback for PNG, under the same conditions as in the other branches.
                    If (LoadFreeImage.IsNull = True And IsGDIImage(System.IO.Path.GetExtension(ThePath.ToLower)) = True) Then

                        Try

                            Using fs As New FileStream(ThePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                                Using NewB As New Bitmap(fs, True)

                                    LoadFreeImage = FreeImage.CreateFromBitmap(NewB)

                                End Using
                            End Using
                            LoadedByDotNET = True
                        Catch ex As Exception

                        End Try

                    End If


                ' GIF never goes through WIC, so LoadedByDotNET becomes True only if the GDI+
                ' fallback completes.
                Case ".GIF"

                    i = 0
                    Try
                        ' The first load is not guarded by IsNull, because nothing sets the handle
                        ' between the access check and this point, so it is still null.
                        i += 1
                        ' GIF first loads with GIF_LOAD256, then a default load, then GDI+.
                        LoadFreeImage = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_GIF, ThePath, FREE_IMAGE_LOAD_FLAGS.GIF_LOAD256)
                    Catch ex As Exception
                        ' A throw leaves a null handle, so the default load below runs.
                        LoadFreeImage.SetNull()
                    End Try
                    Try
                        If LoadFreeImage.IsNull = True Then
                            i = i + 1
                            ' The default GIF load runs only if the GIF_LOAD256 attempt left the
                            ' handle null or threw.
                            LoadFreeImage = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_GIF, ThePath, FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                        End If
                    Catch ex As Exception
                        LoadFreeImage.SetNull()
                    End Try

                    If (LoadFreeImage.IsNull = True And IsGDIImage(System.IO.Path.GetExtension(ThePath.ToLower)) = True) Then

                        Try

                            Using fs As New FileStream(ThePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                                Using NewB As New Bitmap(fs, True)

                                    LoadFreeImage = FreeImage.CreateFromBitmap(NewB)

                                End Using
                            End Using
                            LoadedByDotNET = True
                        Catch ex As Exception

                        End Try

                    End If


                ' PSD uses FreeImage only. A handle still null after the third attempt is returned
                ' as it is, and LoadedByDotNET stays False.
                Case ".PSD"

                    i = 0
                    Try
                        i += 1
                        ' PSD tries load flag 9, then 1, then DEFAULT, each only while the handle
                        ' is still null. There is no GDI+ fallback for PSD.
                        LoadFreeImage = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PSD, ThePath, 9)
                    Catch ex As Exception
                        LoadFreeImage.SetNull()
                    End Try
                    Try
                        If LoadFreeImage.IsNull = True Then
                            i = i + 1
                            LoadFreeImage = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PSD, ThePath, 1)
                        End If
                    Catch ex As Exception
                        LoadFreeImage.SetNull()
                    End Try
                    Try
                        If LoadFreeImage.IsNull = True Then
                            i = i + 1
                            ' If this last attempt throws, the assignment never happens and the
                            ' handle is returned null.
                            LoadFreeImage = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_PSD, ThePath, FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                        End If

                    Catch ex As Exception

                    End Try

                ' No .NET decoder takes part here, so LoadedByDotNET stays False for WEBP, and
                ' likewise for WBMP below.
                Case ".WEBP"

                    Try
                        ' WEBP has a single FreeImage attempt. A failure leaves the handle null.
                        LoadFreeImage = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_WEBP, ThePath, FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                    Catch ex As Exception

                    End Try

                Case ".WBMP"

                    Try
                        ' WBMP has a single FreeImage attempt. A failure leaves the handle null.
                        LoadFreeImage = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_WBMP, ThePath, FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                    Catch ex As Exception

                    End Try

                ' These three extensions are the JPEG XR family, which WmpBitmapDecoder reads.
                Case ".WDP", ".JXR", ".HDP"


                    Try
                        ' Unlike the other WIC branches, this one opens ThePath itself.
                        Using srcStream As Stream = New FileStream(ThePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                            ' These formats always go through WIC, with no bit-depth test.
                            ' PreservePixelFormat keeps the decoded pixel format, and there is no
                            ' FreeImage or GDI+ fallback.
                            Dim decoder = New WmpBitmapDecoder(srcStream, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.None)
                            ' Only the first frame is decoded, and it feeds the scaling and
                            ' encoding steps directly, with no colour-profile step.
                            Dim frame As BitmapFrame = decoder.Frames(0)
                            Dim bmpsrc As BitmapSource = frame

                            ' Same fit-to-form downscale as the other WIC branches, applied to
                            ' frame, with bmpsrc taking the scaled copy.
                            If PreDownScale = True Then

                                Try
                                    If frame.PixelWidth > Me.Width Or frame.PixelHeight > Me.Height Then

                                        Dim twidth As Integer = Me.Width
                                        Dim theight As Integer = Me.Height
                                        Dim twidth2 As Integer = frame.PixelWidth
                                        Dim theight2 As Integer = frame.PixelHeight
                                        Dim scalefactorX As Single = CSng(twidth) / CSng(twidth2)
                                        Dim scalefactorY As Single = CSng(theight) / CSng(theight2)
                                        Dim scalefactor As Single
                                        If scalefactorY < scalefactorX Then
                                            scalefactor = scalefactorY
                                        Else
                                            scalefactor = scalefactorX
                                        End If

                                        ' Example: a 5000x5000 image in a 1000x700 form has
                                        ' factors 0.2 and 0.14. The smaller gives 700x700, so the
                                        ' transform is 700/5000 both ways.
                                        twidth = twidth2 * scalefactor
                                        theight = theight2 * scalefactor

                                        Dim b As New TransformedBitmap
                                        b.BeginInit()
                                        b.Source = frame
                                        b.Transform = New ScaleTransform(CSng(twidth) / CSng(twidth2), CSng(theight) / CSng(theight2))
                                        b.EndInit()
                                        Dim nbmp = BitmapFrame.Create(b)
                                        bmpsrc = nbmp

                                        nbmp = Nothing
                                        b = Nothing
                                    End If
                                Catch ex As Exception

                                End Try

                            End If

                            ' The frame is re-encoded as BMP in memory and read back by GDI+ with
                            ' useIcm True, as in the TIFF and BMP branches.
                            Dim BmpStream As New MemoryStream
                            Try
                                Dim encoder = New BmpBitmapEncoder()
                                encoder.Frames.Add(BitmapFrame.Create(bmpsrc))
                                encoder.Save(BmpStream)
                                Dim Fbmp As Bitmap
                                Fbmp = New Bitmap(BmpStream, True)
                                ' The handle comes from the GDI+ bitmap, which is disposed
                                ' straight afterwards.
                                LoadFreeImage = FreeImage.CreateFromBitmap(Fbmp)
                                If Fbmp IsNot Nothing Then
                                    Fbmp.Dispose()
                                End If
                                ' The source file is closed inside the Try, before BmpStream is
                                ' disposed in the Finally.
                                If srcStream IsNot Nothing Then
                                    srcStream.Dispose()
                                End If
                            Finally
                                If BmpStream IsNot Nothing Then
                                    BmpStream.Dispose()
                                End If
                            End Try
                        End Using

                        ' Any exception in this branch skips this line and leaves LoadedByDotNET
                        ' False.
                        LoadedByDotNET = True

                    Catch ex As Exception

                    End Try


                ' Case Else also receives an empty TestExt. If the first GetExtension threw, the
                ' GetExtension calls below throw as well, each caught by its own Try, so nothing
                ' is loaded and the handle stays null.
                Case Else

                    Try
                        ' RAW extensions are loaded with flag 2. Exit Select then skips the
                        ' generic and GDI+ loaders even when this load returns null.
                        If IsFreeImageRAW(System.IO.Path.GetExtension(ThePath.ToLower)) Then
                            ' The format is fixed as FIF_RAW rather than detected from the file,
                            ' and the numeric flag 2 is passed as given.
                            LoadFreeImage = FreeImage.Load(FREE_IMAGE_FORMAT.FIF_RAW, ThePath, 2)
                            Exit Select
                        End If
                    Catch ex As Exception

                    End Try
                    Try
                        ' Runs for extensions that IsFreeImageNormal accepts. For any other
                        ' extension, the handle stays null and only the GDI+ test below can load
                        ' the file.
                        If IsFreeImageNormal(System.IO.Path.GetExtension(ThePath.ToLower)) Then
                            ' LoadEx works out the format from the file itself, not from the
                            ' extension.
                            LoadFreeImage = FreeImage.LoadEx(ThePath, FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                        End If
                    Catch ex As Exception
                        LoadFreeImage.SetNull()
                    End Try

                    Try
                        ' The GDI+ fallback runs only if the generic FreeImage load left the
                        ' handle null.
                        If (LoadFreeImage.IsNull = True And IsGDIImage(System.IO.Path.GetExtension(ThePath.ToLower)) = True) Then
                            Try

                                Using fs As New FileStream(ThePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                                    Using NewB As New Bitmap(fs, True)

                                        LoadFreeImage = FreeImage.CreateFromBitmap(NewB)
                                        NewB.Dispose()

                                    End Using
                                End Using
                                ' As in the other branches, set whenever the GDI+ block completes
                                ' without an exception.
                                LoadedByDotNET = True
                            Catch ex As Exception

                            End Try
                        End If
                    Catch ex As Exception

                    End Try

            End Select
        Catch ex As Exception
            ' Anything thrown outside the inner handlers ends with a null handle.
            LoadFreeImage.SetNull()
        End Try


        If LoadFreeImage.IsNull = True Then

        End If

    End Function

#End Region



End Class
