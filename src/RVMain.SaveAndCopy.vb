' Handles the Save Image, Quit and Copy menu commands of the main viewer form. Saving asks for a
' destination through an encoding-aware save dialog, reloads the current file Nfilename with
' FreeImage, rescales it to fit a square preset, the screen size or its own size, and writes JPG,
' PNG, BMP or TIF. For JPG and TIF, exiftool then copies metadata onto the new file, either from
' the source or from a temporary .MIE sidecar when the source itself is being overwritten. The
' last export folder and size preset are stored in the ini settings, so the next save starts from
' them. Copy passes the current file to the clipboard helper while the BusyLoading flag blocks
' overlapping loads.
Imports System.IO
Imports System.Drawing.Imaging
Imports FreeImageAPI
Imports System.Text
Imports System.Windows.Forms.ListView
Imports Microsoft.Win32

Partial Public Class RVMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The steps run in a fixed order: build a default name, preset the dialog from SaveSize, show
    ''' the dialog, load and rescale, normalise the bit depth, make an optional sidecar, write by
    ''' extension, run exiftool, clean up, remember the folder and rescan. givenImage and
    ''' fullOutputImage are native FreeImage handles. The IsNull checks rely on UnloadEx resetting a
    ''' handle to null, so a handle that was already freed is not unloaded a second time.
    ''' </summary>
    Private Sub SaveImageToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveImageToolStripMenuItem.Click
        Dim fullOutputImage As FIBITMAP
        ' Only a failure while loading or rescaling sets this flag. When it is set, nothing is
        ' written and one general "Error saving file" message replaces the per-format messages.
        Dim ErrorOccurred As Boolean = False

        Dim OrgExt As String
        OrgExt = ""
        Try
            OrgExt = Path.GetExtension(Nfilename).ToUpper
        Catch ex As Exception
        End Try

        Dim saveFileDialog1 As New SaveFileDialogWithEncoding
        Try
            ' The default name is the source's base name without its extension. Example: a source
            ' at C:\Pics\cat.png with the export folder D:\Out gives D:\Out\cat.
            Dim DestinationName As String = System.IO.Path.GetFileNameWithoutExtension(Nfilename)
            Try
                ' ExpPath is written after every accepted dialog further down, so a second export
                ' opens where the first one went. If the value is empty or names a folder that no
                ' longer exists, the user's Personal (Documents) folder is used. An exception here
                ' leaves the bare base name in place.
                Dim Exportpath As String = ini.ReadString("Settings", "ExpPath")
                If Exportpath <> "" Then
                    If System.IO.Directory.Exists(Exportpath) Then
                        DestinationName = System.IO.Path.Combine(Exportpath, DestinationName)
                    Else
                        DestinationName = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), DestinationName)
                    End If
                Else
                    DestinationName = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), DestinationName)
                End If
            Catch ex As Exception
            End Try

            ' DestinationName is empty only when Nfilename yields no file name. In that case a
            ' fixed name in Documents is offered instead.
            If DestinationName <> "" Then
                ' If the dialog already holds exactly this name, ArrDirectoryFNames and
                ' ArrLoadedFNames are both emptied before the name is assigned again.
                If saveFileDialog1.FileName = DestinationName Then
                    ArrDirectoryFNames.Clear()
                    ArrLoadedFNames.Clear()
                End If
                saveFileDialog1.FileName = DestinationName
            Else
                saveFileDialog1.FileName = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "WelsaLix")
            End If
        Catch ex As Exception
        End Try

        Dim ImageWidth As Integer
        Dim Imageheight As Integer
        Dim newWidth As Integer
        Dim newheight As Integer

        ' Maps the remembered preset string onto the dialog's EncodingType, so the dialog opens on
        ' the last size used. Any unknown or empty string, for example a missing ini value, is
        ' reset to the 1024 preset both in SaveSize and in the dialog.
        Select Case SaveSize
            Case "Size600X600Pixels"
                saveFileDialog1.EncodingType = EncodingType.Size600X600Pixels
            Case "Size800X800Pixels"
                saveFileDialog1.EncodingType = EncodingType.Size800X800Pixels
            Case "Size1024X1024Pixels"
                saveFileDialog1.EncodingType = EncodingType.Size1024X1024Pixels
            Case "Size1400X1400Pixels"
                saveFileDialog1.EncodingType = EncodingType.Size1400X1400Pixels
            Case "Size2000X2000Pixels"
                saveFileDialog1.EncodingType = EncodingType.Size2000X2000Pixels
            Case "Size4096X4096Pixels"
                saveFileDialog1.EncodingType = EncodingType.Size4096X4096Pixels
            Case "Size6000X6000Pixels"
                saveFileDialog1.EncodingType = EncodingType.Size6000X6000Pixels
            Case "ScreenPixels"
                saveFileDialog1.EncodingType = EncodingType.ScreenPixels
            Case "SizeNoResPixels"
                saveFileDialog1.EncodingType = EncodingType.SizeNoResPixels
            Case Else
                SaveSize = "Size1024X1024Pixels"
                saveFileDialog1.EncodingType = EncodingType.Size1024X1024Pixels
        End Select

        ' The output format is decided later only from the extension of the chosen name. A name
        ' whose extension matches none of the four cases falls through the format selection and
        ' writes no image.
        saveFileDialog1.DefaultExt = "jpg"
        saveFileDialog1.Filter = "JPG Image (*.jpg)|*.jpg|PNG image (*.png)|*.png|BMP image (*.bmp)|*.bmp|TIF image (*.tif)|*.tif"

        ' Cancelling the dialog skips everything below, so no image is loaded and the ini keeps
        ' its old values.
        If (saveFileDialog1.ShowDialog() = DialogResult.OK) Then
            Me.Cursor = Cursors.WaitCursor
            Dim ImgOWidth As String
            Dim ImgOheight As String
            ImgOWidth = ""
            ImgOheight = ""
            Try
                Try
                    Dim givenImage As FIBITMAP
                    ' The picture is reloaded from the file rather than taken from the display, so
                    ' the output is built from the file's own pixels at full size.
                    givenImage = LoadFreeImage(Nfilename, False)

                    ImageWidth = FreeImage.GetWidth(givenImage)
                    Imageheight = FreeImage.GetHeight(givenImage)
                    newWidth = ImageWidth
                    newheight = Imageheight

                    ' Reads back the preset the user picked in the dialog, stores its name in
                    ' SaveSize and sets the bounding box. The presets are squares, so in effect
                    ' they bound the longer side. ScreenPixels uses the screen size instead:
                    ' 4000x3000 on a 1920x1080 screen gives RatioW 0.48 and RatioH 0.36, so the
                    ' output is 1440x1080.
                    Select Case saveFileDialog1.EncodingType
                        Case EncodingType.Size600X600Pixels
                            SaveSize = "Size600X600Pixels"
                            newWidth = 600
                            newheight = 600
                        Case EncodingType.Size800X800Pixels
                            SaveSize = "Size800X800Pixels"
                            newWidth = 800
                            newheight = 800
                        Case EncodingType.Size1024X1024Pixels
                            SaveSize = "Size1024X1024Pixels"
                            newWidth = 1024
                            newheight = 1024
                        Case EncodingType.Size1400X1400Pixels
                            SaveSize = "Size1400X1400Pixels"
                            newWidth = 1400
                            newheight = 1400
                        Case EncodingType.Size2000X2000Pixels
                            SaveSize = "Size2000X2000Pixels"
                            newWidth = 2000
                            newheight = 2000
                        Case EncodingType.Size4096X4096Pixels
                            SaveSize = "Size4096X4096Pixels"
                            newWidth = 4096
                            newheight = 4096
                        Case EncodingType.Size6000X6000Pixels
                            SaveSize = "Size6000X6000Pixels"
                            newWidth = 6000
                            newheight = 6000
                        Case EncodingType.ScreenPixels
                            SaveSize = "ScreenPixels"
                            newWidth = ScreenPixelsW
                            newheight = ScreenPixelsH
                        ' This preset keeps the source size. Both ratios then come out as 1, and
                        ' the rescale below is a same-size pass.
                        Case EncodingType.SizeNoResPixels
                            SaveSize = "SizeNoResPixels"
                            newWidth = ImageWidth
                            newheight = Imageheight
                        Case Else
                            SaveSize = "Size1024X1024Pixels"
                            newWidth = 1024
                            newheight = 1024
                    End Select
                    ' The choice is saved under Ssize before any pixel work, so it is kept even
                    ' when the later load or write fails.
                    ini.Write("Settings", "Ssize", SaveSize)

                    Try
                        ' Scale by the smaller of the two ratios so the picture fits inside the
                        ' bound and keeps its aspect ratio. Example: 4000x3000 with a 1024 bound
                        ' gives RatioW 0.256 and RatioH 0.341, so 0.256 is used and the result is
                        ' 1024x768. A picture smaller than the bound is enlarged: 500x400 becomes
                        ' 1024x819.
                        Dim RatioW As Single = CSng(newWidth) / CSng(ImageWidth)
                        ' If the loaded width or height is zero, the matching ratio is infinite.
                        ' Multiplying zero by it gives NaN, CInt then throws, and the catch below
                        ' sets ErrorOccurred.
                        Dim RatioH As Single = CSng(newheight) / CSng(Imageheight)
                        Dim FitRatio As Single
                        Dim SizeFactor As Integer

                        If RatioH < RatioW Then
                            FitRatio = RatioH
                        Else
                            FitRatio = RatioW
                        End If
                        ' CInt rounds to the nearest integer, with ties going to the even value,
                        ' rather than truncating. A side can therefore land on either side of the
                        ' exact product.
                        newWidth = CInt(ImageWidth * FitRatio)
                        newheight = CInt(Imageheight * FitRatio)
                        SizeFactor = 1
                        ' SizeFactor stays 1 when any side is zero, so the ratio below is never
                        ' taken with a zero divisor. The area products are Integer, which is enough
                        ' for the 6000x6000 preset.
                        If ImageWidth >= 1 And Imageheight >= 1 And newWidth >= 1 And newheight >= 1 Then
                            ' Compare the square roots of the two areas to get one size ratio.
                            ' SizeFactor is that ratio rounded up, minus one. Example: 4000x3000
                            ' to 1024x768 gives 3465 and 887, a ratio of 3.9, so SizeFactor is 3.
                            ' Bicubic is chosen only when the size changes by more than a factor
                            ' of two.
                            ' Equal sizes keep SizeFactor at 1.
                            Dim NewSide As Integer = Convert.ToInt32(System.Math.Ceiling(Math.Sqrt(newWidth * newheight)))
                            Dim OriginalSide As Integer = Convert.ToInt32(System.Math.Ceiling(Math.Sqrt(ImageWidth * Imageheight)))
                            If NewSide > OriginalSide Then
                                ' When the size is kept, enlargement skips the ratio and leaves
                                ' SizeFactor at 1, so Catmull-Rom is used.
                                If SaveSize = "SizeNoResPixels" Then
                                    GoTo NoRes
                                End If
                                SizeFactor = Convert.ToInt32(System.Math.Ceiling(NewSide / OriginalSide) - 1)
                            ElseIf OriginalSide > NewSide Then
                                SizeFactor = Convert.ToInt32(System.Math.Ceiling(OriginalSide / NewSide) - 1)
                            End If
                        End If
NoRes:
                        Dim MyFilter As FREE_IMAGE_FILTER
                        ' Example: 2000x1500 scaled to 1024x768 gives sides of 1733 and 887. Their
                        ' ratio is 1.95, which rounds up to 2, and subtracting one leaves
                        ' SizeFactor at 1, so Catmull-Rom is used.
                        If SizeFactor >= 2 Then
                            MyFilter = FREE_IMAGE_FILTER.FILTER_BICUBIC
                        Else
                            MyFilter = FREE_IMAGE_FILTER.FILTER_CATMULLROM
                        End If
                        ' Rescale returns a new bitmap. The source is unloaded and RAM is flushed
                        ' right away, so only the output stays in memory while it is encoded.
                        fullOutputImage = FreeImage.Rescale(givenImage, newWidth, newheight, MyFilter)
                        FreeImage.UnloadEx(givenImage)
                        WinApi.FlushRAM(False)
                        ImgOWidth = FreeImage.GetWidth(fullOutputImage).ToString
                        ImgOheight = FreeImage.GetHeight(fullOutputImage).ToString
                    Catch ex As Exception
                        ' Failures from the ratio, Rescale or the size reads land here. The source
                        ' is freed, and ErrorOccurred stops the write step.
                        If Not givenImage.IsNull Then FreeImage.UnloadEx(givenImage)
                        ErrorOccurred = True
                    End Try

                    If Not givenImage.IsNull Then FreeImage.UnloadEx(givenImage)
                Catch ex As Exception
                    ErrorOccurred = True
                End Try
                Try
                    ' Only non-standard FreeImage types are converted, meaning anything other than
                    ' FIT_BITMAP, such as 16-bit or floating point images; ordinary bitmaps of any
                    ' depth skip this block. ConvertColorDepth is called with its source-unload
                    ' argument set, and ConvertTo24Bits is tried if the type is still not a plain
                    ' bitmap. A failure here only resets the cursor, and the write step still
                    ' runs.
                    If FreeImage.GetImageType(fullOutputImage) <> FREE_IMAGE_TYPE.FIT_BITMAP Then
                        If FreeImage.GetBPP(fullOutputImage) <> 24 Then
                            Try
                                fullOutputImage = FreeImage.ConvertColorDepth(fullOutputImage, FREE_IMAGE_COLOR_DEPTH.FICD_24_BPP, True)
                                Try
                                    If FreeImage.GetImageType(fullOutputImage) <> FREE_IMAGE_TYPE.FIT_BITMAP Then
                                        fullOutputImage = FreeImage.ConvertTo24Bits(fullOutputImage)
                                    End If
                                Catch er As Exception
                                    Me.Cursor = Cursors.Default
                                End Try
                            Catch ex As Exception
                                Me.Cursor = Cursors.Default
                            End Try
                        End If
                    End If
                Catch ex As Exception
                End Try

                If Not ErrorOccurred Then
                    ' The extension is lowercased, so ".JPG" and ".jpg" select the same case.
                    Dim SaveExt As String 'lcase pour les comparaisons plus loin
                    SaveExt = LCase(Path.GetExtension(saveFileDialog1.FileName))
                    Dim SideCarToDelete As String
                    SideCarToDelete = ""
                    ' The comparison with Nfilename is an exact string match. When the source is
                    ' overwritten as JPG or TIF, its tags are first copied to a .MIE sidecar named
                    ' through GetAvailableFileName in the same folder, so exiftool can still read
                    ' them after the pixels are replaced. If MakeSideCarFile returns False, the
                    ' name is cleared and the source path is used as the tag source.
                    If saveFileDialog1.FileName = Nfilename AndAlso (SaveExt = ".jpg" Or SaveExt = ".tif") Then
                        Dim savefilePath As String
                        Dim savefileName As String
                        savefilePath = System.IO.Path.GetDirectoryName(saveFileDialog1.FileName)
                        savefileName = GetAvailableFileName(savefilePath, System.IO.Path.GetFileNameWithoutExtension(saveFileDialog1.FileName), ".MIE")
                        SideCarToDelete = Path.Combine(savefilePath, savefileName)
                        If MakeSideCarFile(Nfilename, SideCarToDelete) = False Then
                            SideCarToDelete = ""
                        End If
                    End If
                    Select Case SaveExt
                        Case ".jpg"
                            Try
                                ' JPEG stores no alpha channel. A transparent result is therefore
                                ' drawn over a white canvas through GDI+ and turned back into a
                                ' FreeImage bitmap, so transparent areas come out white. A failure
                                ' here is ignored, and the original handle is written.
                                If FreeImage.IsTransparent(fullOutputImage) = True Then
                                    Dim bmp As Bitmap = FreeImage.GetBitmap(fullOutputImage)
                                    Dim result As New Bitmap(bmp.Width, bmp.Height)
                                    Dim bounds As New Rectangle(Point.Empty, bmp.Size)
                                    Using g As Graphics = Graphics.FromImage(result)
                                        g.Clear(Color.White)
                                        g.DrawImageUnscaledAndClipped(bmp, bounds)
                                    End Using
                                    bmp.Dispose()
                                    FreeImage.Unload(fullOutputImage)
                                    fullOutputImage = FreeImage.CreateFromBitmap(result)
                                    result.Dispose()
                                End If
                            Catch ex As Exception
                            End Try
                            Try
                                ' The FreeImage JPEG writer accepts at most 24 bits per pixel, so
                                ' deeper results, such as 32-bit images, are reduced first. The
                                ' conversion unloads the previous handle.
                                If FreeImage.GetBPP(fullOutputImage) > 24 Then
                                    fullOutputImage = FreeImage.ConvertColorDepth(fullOutputImage, FREE_IMAGE_COLOR_DEPTH.FICD_24_BPP, True)
                                    If FreeImage.GetBPP(fullOutputImage) > 24 Then
                                        fullOutputImage = FreeImage.ConvertTo24Bits(fullOutputImage)
                                    End If
                                End If
                            Catch ex As Exception
                            End Try
                            Try
                                ' FreeImage writes a baseline, optimised JPEG with 4:2:2 chroma
                                ' subsampling. The 96 OR-ed into the flags is the JPEG quality,
                                ' which FreeImage reads from the low bits of the save flags.
                                ' Success unloads the handle. A False return falls back to the
                                ' GDI+ JPEG encoder at the same quality of 96.
                                If FreeImage.Save(FREE_IMAGE_FORMAT.FIF_JPEG, fullOutputImage, saveFileDialog1.FileName, FREE_IMAGE_SAVE_FLAGS.JPEG_BASELINE Or FREE_IMAGE_SAVE_FLAGS.JPEG_OPTIMIZE Or FREE_IMAGE_SAVE_FLAGS.JPEG_SUBSAMPLING_422 Or CType(96, FREE_IMAGE_SAVE_FLAGS)) Then
                                    FreeImage.UnloadEx(fullOutputImage)
                                Else
                                    Dim bmp As Bitmap = FreeImage.GetBitmap(fullOutputImage)
                                    FreeImage.UnloadEx(fullOutputImage)
                                    Dim myEncoder As System.Drawing.Imaging.Encoder = System.Drawing.Imaging.Encoder.Quality
                                    Dim myEncoderParameters As New EncoderParameters(1)
                                    Dim myEncoderParameter As New EncoderParameter(myEncoder, 96) '96 is best at conserving the psychedelic colours
                                    myEncoderParameters.Param(0) = myEncoderParameter
                                    Dim myImageCodecInfo As ImageCodecInfo = GetEncoder(ImageFormat.Jpeg)
                                    bmp.Save(saveFileDialog1.FileName, myImageCodecInfo, myEncoderParameters)
                                    bmp.Dispose()
                                End If
                                ' Both branches above have already unloaded the handle. This check
                                ' and the one in the catch only matter when an exception hit
                                ' before the unload.
                                If Not fullOutputImage.IsNull Then FreeImage.UnloadEx(fullOutputImage)
                            Catch ex As Exception
                                If Not fullOutputImage.IsNull Then FreeImage.UnloadEx(fullOutputImage)
                                Me.Cursor = Cursors.Default
                                MsgBox("Image was Not saved", MsgBoxStyle.Exclamation)
                                Exit Sub
                            End Try
                            ' exiftool copies tags from the tag source onto the new file. The
                            ' -overwrite_original option leaves no backup copy next to it. Each
                            ' "-tag=" in the list deletes that tag from the result, which removes
                            ' the dimensions, resolution, orientation, previews and software
                            ' entries carried over from the source.
                            If IsexiftoolAvailable Then
                                If File.Exists(saveFileDialog1.FileName) = True Then  'exiftool=TRUE
                                    Try
                                        Dim myCommand As String
                                        myCommand = String.Empty
                                        ' The sidecar replaces the source as the tag source only
                                        ' if it was actually created and still exists. Paths are
                                        ' quoted so names with spaces stay single arguments.
                                        Dim StartPicItem As String = DoubleQuoteString(Nfilename)
                                        Try
                                            If SideCarToDelete <> "" Then
                                                If File.Exists(SideCarToDelete) Then StartPicItem = DoubleQuoteString(SideCarToDelete)
                                            End If
                                        Catch ex As Exception
                                        End Try

                                        Dim DestPicItem As String = DoubleQuoteString(saveFileDialog1.FileName)

                                        Dim ExiftAdd As String
                                        Dim ExiftAdd2OverWrite As String = ""

                                        ExiftAdd2OverWrite = " -all:Colorspace= -adobe:all= -icc_profile:all -exif:ExifImageWidth= -exif:ExifImageHeight= -EXIF:XResolution= -EXIF:YResolution= -EXIF:ResolutionUnit= " +
                                                                "-EXIF:YCbCrPositioning=  -EXIF:ComponentsConfiguration= -EXIF:Software= -HostComputer= -EXIF:FlashpixVersion= -EXIF:Orientation= " +
                                                                "-exif:ModifyDate= -exif:ImageUniqueID=  -CompositeImage= -CompositeImageCount= -CompositeImageExposureTimes= -TileWidth= -TileLength= -Trailer= " +
                                                                "-PreviewImage= -Comment=  -xmp:all= -IPTC:all= -JFIF:all= -MPF:All= -Trailer:All= -makernotes:all= " +
                                                                "-QuickTime:All= -photoshop:all= Unsafe:all= "
                                        ' The tags to copy are listed from the tag source too:
                                        ' after a save over the original, Nfilename already holds
                                        ' the new image, and only the sidecar has its tags.
                                        ExiftAdd = ExifToolAddCmdStr(StartPicItem, exiftoolPath, False)
                                        ' Argument order matters to exiftool: -TagsFromFile names
                                        ' the source, the tag options follow, and the destination
                                        ' file comes last.
                                        myCommand = " -overwrite_original -TagsFromFile " + StartPicItem + ExiftAdd2OverWrite + ExiftAdd + DestPicItem

                                        Dim ExifToolreplaceProcess As Process = New Process()
                                        Try
                                            ' The executable path is passed unquoted: as the file
                                            ' name it needs no quotes, and Mono cannot start a
                                            ' quoted one.
                                            Dim psiReplace As New ProcessStartInfo(exiftoolPath, myCommand)
                                            psiReplace.UseShellExecute = False
                                            psiReplace.CreateNoWindow = True
                                            psiReplace.RedirectStandardOutput = True
                                            psiReplace.RedirectStandardError = True
                                            psiReplace.StandardErrorEncoding = System.Text.Encoding.UTF8
                                            psiReplace.StandardOutputEncoding = System.Text.Encoding.UTF8

                                            ExifToolreplaceProcess.EnableRaisingEvents = True
                                            ExifToolreplaceProcess.StartInfo = psiReplace
                                            ExifToolreplaceProcess.Start()
                                            ' The wait lasts at most ten seconds. A process still
                                            ' running after that is killed below, and the process
                                            ' object is disposed only once it reports that it has
                                            ' exited.
                                            ExifToolreplaceProcess.WaitForExit(10000)
                                        Catch ex As Exception
                                        End Try
                                        Try
                                            If Not ExifToolreplaceProcess.HasExited Then
                                                ExifToolreplaceProcess.Kill()
                                            End If
                                        Catch ex As Exception
                                        End Try
                                        If ExifToolreplaceProcess.HasExited Then
                                            ExifToolreplaceProcess.Dispose()
                                        End If
                                    Catch ex2 As Exception
                                    End Try
                                End If
                            End If
                        ' TIFF is written by the GDI+ encoder rather than FreeImage, with a
                        ' quality parameter of 100. The FreeImage handle is unloaded right after
                        ' GetBitmap, so the catch only has a null handle left to check.
                        Case ".tif"
                            Try
                                Dim bitmap3 As Bitmap = FreeImage.GetBitmap(fullOutputImage)
                                FreeImage.UnloadEx(fullOutputImage)
                                Dim myEncoder As System.Drawing.Imaging.Encoder = System.Drawing.Imaging.Encoder.Quality
                                Dim myEncoderParameters As New EncoderParameters(1)
                                Dim myEncoderParameter2 As New EncoderParameter(myEncoder, 100)
                                myEncoderParameters.Param(0) = myEncoderParameter2
                                Dim myImageCodecInfo As ImageCodecInfo = GetEncoder(ImageFormat.Tiff)
                                bitmap3.Save(saveFileDialog1.FileName, myImageCodecInfo, myEncoderParameters)
                                bitmap3.Dispose()
                                If IsexiftoolAvailable = True Then
                                    If File.Exists(saveFileDialog1.FileName) Then
                                        Try
                                            Dim myCommand As String
                                            myCommand = String.Empty
                                            Dim StartPicItem As String = DoubleQuoteString(Nfilename)
                                            Try
                                                If SideCarToDelete <> "" Then
                                                    If File.Exists(SideCarToDelete) Then StartPicItem = DoubleQuoteString(SideCarToDelete)
                                                End If
                                            Catch ex As Exception
                                            End Try
                                            Dim DestPicItem As String = DoubleQuoteString(saveFileDialog1.FileName)
                                            Dim ExiftAddArgs As String = String.Empty
                                            Dim ExiftAdd2ndPart As String = String.Empty
                                            Dim ExiftAddtoCopy As String
                                            Dim ExiftAdd2OverWrite As String

                                            ' The JPG path takes its tag list from
                                            ' ExifToolAddCmdStr, but this path names a fixed set
                                            ' of description and camera exposure tags to copy,
                                            ' plus the MWG group. It then deletes software, colour
                                            ' space, components, orientation, description,
                                            ' dimension, GPS, XMP and preview tags from the
                                            ' result.
                                            ExiftAdd2OverWrite = " -EXIF:Software= -EXIF:ColorSpace= -EXIF:ComponentsConfiguration= -EXIF:Orientation= -exif:ImageDescription=  -exif:ExifImageWidth= -exif:ExifImageHeight= -gps:all= -XMP:all= -PreviewImage= "
                                            ExiftAddtoCopy = " -exif:UserComment -exif:Artist -exif:XPComment -exif:XPAuthor  -exif:XPSubject -exif:XPKeywords -exif:XPTitle -exif:Make -exif:Model -exif:ExposureTime -exif:ExposureCompensation -exif:FNumber -exif:MaxApertureValue -exif:ISO -exif:LightSource -exif:Flash -exif:FocalLength -exif:FocalLengthIn35mmFormat -exif:MeteringMode -exif:ShutterSpeedValue"
                                            ExiftAdd2ndPart = ExiftAddtoCopy + ExiftAdd2OverWrite
                                            ExiftAddArgs = " -MWG:ALL -MWG:Orientation= " + ExiftAdd2ndPart
                                            myCommand = " -overwrite_original -TagsFromFile " + StartPicItem + ExiftAddArgs + DestPicItem

                                            ' This runs exiftool exactly as the JPG path does: a
                                            ' ten-second wait, a kill if the process is still
                                            ' running, and disposal only after exit. Unlike the
                                            ' JPG path, no UTF-8 encoding is set for the
                                            ' redirected streams.
                                            Dim ExifTooladdProcess As Process = New Process()
                                            Try
                                                Dim psiAdd As New ProcessStartInfo(exiftoolPath, myCommand)
                                                psiAdd.UseShellExecute = False
                                                psiAdd.CreateNoWindow = True
                                                psiAdd.RedirectStandardOutput = True
                                                psiAdd.RedirectStandardError = True

                                                ExifTooladdProcess.EnableRaisingEvents = True
                                                ExifTooladdProcess.StartInfo = psiAdd
                                                ExifTooladdProcess.Start()
                                                ExifTooladdProcess.WaitForExit(10000)
                                            Catch ex As Exception
                                            End Try
                                            Try
                                                If Not ExifTooladdProcess.HasExited Then
                                                    ExifTooladdProcess.Kill()
                                                End If
                                            Catch ex As Exception
                                            End Try
                                            If ExifTooladdProcess.HasExited Then
                                                ExifTooladdProcess.Dispose()
                                            End If
                                        Catch ex As Exception
                                        End Try
                                    End If
                                End If
                            Catch ex As Exception
                                ' Any failure while converting or encoding the TIFF ends the
                                ' handler with a message. The sidecar is then left on disk,
                                ' because its deletion comes after the format selection.
                                If Not fullOutputImage.IsNull Then FreeImage.UnloadEx(fullOutputImage)
                                Me.Cursor = Cursors.Default
                                MsgBox("Image was Not saved", MsgBoxStyle.Exclamation)
                                Exit Sub
                            End Try
                        ' BMP and PNG have no metadata step. The FreeImage pixels are handed to
                        ' the GDI+ encoder together with a quality parameter of 100.
                        Case ".bmp"
                            Try
                                Dim bitmap1 As Bitmap = FreeImage.GetBitmap(fullOutputImage)
                                FreeImage.UnloadEx(fullOutputImage)
                                Dim myEncoder As System.Drawing.Imaging.Encoder = System.Drawing.Imaging.Encoder.Quality
                                Dim myEncoderParameters As New EncoderParameters(1)
                                Dim myEncoderParameter1 As New EncoderParameter(myEncoder, 100)
                                myEncoderParameters.Param(0) = myEncoderParameter1
                                Dim myImageCodecInfo As ImageCodecInfo = GetEncoder(ImageFormat.Bmp)
                                bitmap1.Save(saveFileDialog1.FileName, myImageCodecInfo, myEncoderParameters)
                                bitmap1.Dispose()
                            Catch ex As Exception
                                If Not fullOutputImage.IsNull Then FreeImage.UnloadEx(fullOutputImage)
                                Me.Cursor = Cursors.Default
                                MsgBox("Image was Not saved", MsgBoxStyle.Exclamation)
                                Exit Sub
                            End Try
                        Case ".png"
                            Try
                                Dim bitmap2 As Bitmap = FreeImage.GetBitmap(fullOutputImage)
                                FreeImage.UnloadEx(fullOutputImage)
                                'png
                                Dim myEncoder As System.Drawing.Imaging.Encoder = System.Drawing.Imaging.Encoder.Quality
                                Dim myEncoderParameters As New EncoderParameters(1)
                                Dim myEncoderParameter As New EncoderParameter(myEncoder, 100)
                                myEncoderParameters.Param(0) = myEncoderParameter
                                Dim myImageCodecInfo As ImageCodecInfo = GetEncoder(ImageFormat.Png)
                                bitmap2.Save(saveFileDialog1.FileName, myImageCodecInfo, myEncoderParameters)
                                bitmap2.Dispose()
                            Catch ex As Exception
                                If Not fullOutputImage.IsNull Then FreeImage.UnloadEx(fullOutputImage)
                                Me.Cursor = Cursors.Default
                                MsgBox("Image was Not saved", MsgBoxStyle.Exclamation)
                                Exit Sub
                            End Try
                    End Select
                    ' The sidecar exists only as a tag source, so it is removed after the write
                    ' whether or not exiftool ran or succeeded.
                    Try
                        If SideCarToDelete <> "" Then
                            If File.Exists(SideCarToDelete) Then
                                Dim MyFileinfo As New FileInfo(SideCarToDelete)
                                MyFileinfo.Delete()
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                Else
                    ' Reached only when loading or rescaling failed. The dialog's folder is still
                    ' stored below.
                    MsgBox("Error saving file", MsgBoxStyle.Exclamation)
                End If
                ' On the normal paths every format case has already unloaded the output handle, so
                ' this check is a no-op there.
                If Not fullOutputImage.IsNull Then FreeImage.UnloadEx(fullOutputImage)
                Try
                    ' The destination folder is remembered as ExpPath even after an error message.
                    ' Rescan is run on CurrentPath only when the output went into the source's own
                    ' folder.
                    ini.Write("Settings", "ExpPath", System.IO.Directory.GetParent(saveFileDialog1.FileName).ToString())
                    If Not fullOutputImage.IsNull Then FreeImage.UnloadEx(fullOutputImage)
                    If System.IO.Directory.GetParent(Nfilename).ToString() = System.IO.Directory.GetParent(saveFileDialog1.FileName).ToString() Then
                        Rescan(CurrentPath)
                    End If
                Catch ex As Exception
                End Try
                Me.Cursor = Cursors.Default
            Catch ex As Exception
                Me.Cursor = Cursors.Default
                MsgBox("Error saving file", MsgBoxStyle.Exclamation)
            End Try
            ' FlushRAM and the cursor reset run on every path that did not exit early, including
            ' the outer catch.
            WinApi.FlushRAM(False)
            Me.Cursor = Cursors.Default
        End If
    End Sub

    Private Sub QuitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles QuitToolStripMenuItem.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Copying happens only when Save is enabled, no load is under way and the animation control is
    ''' hidden. BusyLoading is held True for the duration of the copy, so handlers that check the
    ''' flag do not start a load at the same time.
    ''' </summary>
    Private Sub CopyToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CopyToolStripMenuItem.Click
        If SaveImageToolStripMenuItem.Enabled = True Then
            If BusyLoading = False Then
                If PicAnimate.Visible = False Then
                    Me.Cursor = Cursors.WaitCursor
                    BusyLoading = True
                    CopyImgFileToClipBoard(Nfilename)
                    Me.Cursor = Cursors.Default
                    BusyLoading = False
                End If
            End If
        End If
    End Sub

End Class
