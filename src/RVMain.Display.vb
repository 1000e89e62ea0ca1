Imports FreeImageAPI

Partial Public Class RVMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shows Nfilename. A GIF plays in PicAnimate, centred; any other image is loaded through
    ''' FreeImage, fitted to the form and kept as bytes in the cache of loaded images, so that
    ''' stepping back to it needs no new load. Callers set BusyLoading first; it is cleared here
    ''' once the image is ready, and the form is repainted.
    ''' </summary>
    Public Sub Go()
        Try
            ' The GIF shown before is released, so that its file is no longer held open.
            PicAnimate.Visible = False
            If PicAnimate.Image IsNot Nothing Then
                PicAnimate.Image.Dispose()
                PicAnimate.Image = Nothing
            End If
            If CurrentImage IsNot Nothing AndAlso CurrentImage IsNot NoImage Then CurrentImage.Dispose()
            CurrentImage = NoImage

            Dim CacheIndex As Integer = ArrLoadedFNames.IndexOf(Nfilename)
            ' ForceRefresh drops the cached copy, so that the file is read again.
            If ForceRefresh AndAlso CacheIndex >= 0 Then
                ArrLoadedFNames.RemoveAt(CacheIndex)
                ArrImages.RemoveAt(CacheIndex)
                CacheIndex = -1
            End If

            If System.IO.Path.GetExtension(Nfilename).ToLower = ".gif" Then
                PicAnimate.Image = Image.FromFile(Nfilename)
                PicAnimate.Location = New Point(CInt(Me.Width / 2) - CInt(PicAnimate.Image.Width / 2), CInt(Me.Height / 2) - CInt(PicAnimate.Image.Height / 2))
                PicAnimate.Visible = True
            ElseIf CacheIndex >= 0 Then
                CurrentImage = ByteArrayToImage(ArrImages(CacheIndex))
            Else
                Dim Fimage As FIBITMAP = LoadFreeImage(Nfilename)
                Fimage = MakeFreeImageBitmapCompatible(Fimage)
                ' Large images shrink to the form; small ones grow only with Zoom To Fit.
                Fimage = ReScaleFreeImage(Fimage, Me.Height, Me.Width, ZoomAllRequest)
                If Not Fimage.IsNull Then
                    CurrentImage = FreeImage.GetBitmap(Fimage)
                    If AlphaTransparent AndAlso FreeImage.IsTransparent(Fimage) Then CurrentImage = OverCheckerboard(CurrentImage)
                    FreeImage.UnloadEx(Fimage)
                    ArrLoadedFNames.Add(Nfilename)
                    ArrImages.Add(ImageToByteArray(CurrentImage))
                    ' The oldest cached image makes room for the newest.
                    While ArrLoadedFNames.Count > CacheImgs
                        ArrLoadedFNames.RemoveAt(0)
                        ArrImages.RemoveAt(0)
                    End While
                End If
            End If
            If CurrentImage Is Nothing Then CurrentImage = NoImage
            ' Without a picture OnPaint says "Can't show" (or "Can't access") instead.
            WeGotERROR = CurrentImage Is NoImage AndAlso PicAnimate.Image Is Nothing
        Catch ex As Exception
            WeGotERROR = True
        End Try
        ForceRefresh = False
        BusyLoading = False
        ShowSplash = False
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Returns Img drawn over a checkerboard, which shows its transparent parts; Img is disposed.
    ''' </summary>
    Private Function OverCheckerboard(ByVal Img As Bitmap) As Bitmap
        Dim Result As New Bitmap(Img.Width, Img.Height)
        Using g As Graphics = Graphics.FromImage(Result)
            Using Checker As New Drawing2D.HatchBrush(Drawing2D.HatchStyle.LargeCheckerBoard, Color.Silver, Color.White)
                g.FillRectangle(Checker, 0, 0, Result.Width, Result.Height)
            End Using
            g.DrawImage(Img, 0, 0, Img.Width, Img.Height)
        End Using
        Img.Dispose()
        Return Result
    End Function

    ''' <summary>
    ''' Reads the folder's image list again, drops the cached images, and shows Nfilename if it
    ''' still exists, else the folder's first image; a folder without images shows nothing.
    ''' </summary>
    Public Sub Rescan(ByVal ThePath As String)
        ArrDirectoryFNames.Clear()
        ArrDirectoryFNames.AddRange(GetSupportedImageFiles(ThePath))
        ArrLoadedFNames.Clear()
        ArrImages.Clear()
        If Not System.IO.File.Exists(Nfilename) Then
            Nfilename = If(ArrDirectoryFNames.Count = 0, "", ArrDirectoryFNames(0).ToString)
        End If
        BusyLoading = True
        Go()
    End Sub

    ''' <summary>
    ''' Asks for an image, starting in the folder saved as Settings/OpenPath; OK sets Nfilename,
    ''' Cancel leaves it as it was.
    ''' </summary>
    Private Sub OpenFiledlg()
        Using OpenDialog As New OpenFileDialog()
            OpenDialog.Title = "WelsaLix - Open Image"
            OpenDialog.Filter = "Images|*.3fr;*.arw;*.bay;*.bmp;*.bmq;*.cap;*.cine;*.cr2;*.crw;*.cs1;*.cut;*.dc2;*.dcr;*.dds;*.dng;*.drf;*.dsc;*.emf;*.erf;*.exif;*.exr;*.fff;*.g3;*.gif;*.hdp;*.ia;*.iff;*.iiq;*.j2c;*.j2k;*.jif;*.jng;*.jp2;*.jpe;*.jpeg;*.jpg;*.jxr;*.k25;*.kc2;*.kdc;*.koala;*.lbm;*.mdc;*.mef;*.mng;*.mos;*.mrw;*.nef;*.nrw;*.orf;*.pbm;*.pcd;*.pcx;*.pef;*.pfm;*.pgm;*.pict;*.png;*.ppm;*.psd;*.ptx;*.pxn;*.qtk;*.raf;*.ras;*.raw;*.rdc;*.rw2;*.rwz;*.sgi;*.sr2;*.srf;*.sti;*.targa;*.tga;*.tif;*.tiff;*.wbmp;*.wdp;*.webp;*.xbm;*.xpm"
            Try
                Dim OpenPath As String = ini.ReadString("Settings", "OpenPath")
                If System.IO.Directory.Exists(OpenPath) Then OpenDialog.InitialDirectory = OpenPath
            Catch ex As Exception
            End Try
            If OpenDialog.ShowDialog() = DialogResult.OK Then Nfilename = OpenDialog.FileName
        End Using
    End Sub

    ''' <summary>
    ''' Waits Milliseconds while the window goes on handling its messages.
    ''' </summary>
    Public Sub Pause(ByVal Milliseconds As Integer)
        Dim Watch As Stopwatch = Stopwatch.StartNew()
        While Watch.ElapsedMilliseconds < Milliseconds
            Application.DoEvents()
            System.Threading.Thread.Sleep(5)
        End While
    End Sub

    ''' <summary>
    ''' Value times the display's scale, which is 1 at 96 DPI.
    ''' </summary>
    Private Function GetScaleFactor(ByVal Value As Single) As Single
        Using g As Graphics = Me.CreateGraphics()
            Return g.DpiX / 96.0F * Value
        End Using
    End Function

    ''' <summary>
    ''' The opaque inverse of TheColor, for text that must stand out on it.
    ''' </summary>
    Public Function InvertMeAColour(ByVal TheColor As Color) As Color
        Return Color.FromArgb(255, 255 - TheColor.R, 255 - TheColor.G, 255 - TheColor.B)
    End Function

End Class
