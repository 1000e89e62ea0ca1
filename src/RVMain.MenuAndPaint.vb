' Menu handlers and painting for the viewer form. The alpha, full-screen and zoom toggles flip a
' flag and its check mark, then reload the current file. They set ForceRefresh and BusyLoading and
' call Go, or call Rescan on CurrentPath if the file has gone. BusyLoading gates most handlers, so
' clicks during a load are ignored. Deleting a file updates the directory list and the
' loaded-image cache, then moves to a neighbouring file. ShowMeta reads metadata from a cache,
' ExifTool or basic file info. The removal handlers run ExifTool and then reload. OnPaint draws
' the splash, an error placeholder or the centred image, with an optional file-position caption.
Imports FreeImageAPI
Imports System.IO

Partial Public Class RVMain
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Puts the full path of the current file on the clipboard as text, kept after the application
    ''' exits. With an empty name, an empty DataObject is still set. Any clipboard error is
    ''' swallowed.
    ''' </summary>
    Private Sub CopyPathToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CopyPathToolStripMenuItem.Click
        If Not BusyLoading Then
            Try
                Dim CustomClipboardData = New DataObject()
                If Me.Nfilename.Length > 0 Then
                    CustomClipboardData.SetData(DataFormats.Text, Me.Nfilename)
                End If
                Clipboard.SetDataObject(CustomClipboardData, True)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Flag and menu check mark are flipped together so they always agree, then the current image
    ''' is reloaded so the new alpha setting shows.
    ''' </summary>
    Private Sub AlphaTransparentToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AlphaTransparentToolStripMenuItem.Click
        If Not BusyLoading Then
            If Me.AlphaTransparent = True Then
                Me.AlphaTransparentToolStripMenuItem.Checked = False
                Me.AlphaTransparent = False
            Else
                Me.AlphaTransparentToolStripMenuItem.Checked = True
                Me.AlphaTransparent = True
            End If
            Try
                ' A file that vanished since it was listed is not reloaded; the folder is
                ' rescanned instead and ForceRefresh stays untouched.
                If File.Exists(Nfilename) = False Then
                    Rescan(CurrentPath)
                    Exit Sub
                End If

                Me.ForceRefresh = True

                ' Setting BusyLoading before Go makes the guard in these handlers reject further
                ' clicks until something clears it.
                Me.BusyLoading = True
                Go()
            Catch ex As Exception
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Leaving full screen sizes the form to the primary screen's working area; entering uses the
    ''' primary screen's whole bounds. Both cases move the form to 0,0 of that area, whichever
    ''' monitor it was on.
    ''' </summary>
    Private Sub FullScrToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FullScrToolStripMenuItem.Click
        If Not BusyLoading Then
            If Me.FullScrMode = True Then
                Me.FullScrToolStripMenuItem.Checked = False
                Me.FullScrMode = False
                Me.Width = Screen.PrimaryScreen.WorkingArea.Width
                Me.Height = Screen.PrimaryScreen.WorkingArea.Height
            Else
                Me.FullScrToolStripMenuItem.Checked = True
                Me.FullScrMode = True
                Me.Width = Screen.PrimaryScreen.Bounds.Width
                Me.Height = Screen.PrimaryScreen.Bounds.Height
            End If
            Me.Left = 0
            Me.Top = 0

            Try
                ' Same reload path as the alpha toggle: rescan if the file is gone, otherwise
                ' force a redraw through Go.
                If File.Exists(Nfilename) = False Then
                    Rescan(CurrentPath)
                    Exit Sub
                End If

                Me.ForceRefresh = True

                Me.BusyLoading = True
                Go()
            Catch ex As Exception
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Toggles ZoomAllRequest and its check mark, then reloads the current image the same way as
    ''' the other toggles.
    ''' </summary>
    Private Sub ZoomToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ZoomToolStripMenuItem.Click
        If Not BusyLoading Then
            If ZoomAllRequest = True Then
                ZoomToolStripMenuItem.Checked = False
                ZoomAllRequest = False
            Else
                ZoomToolStripMenuItem.Checked = True
                ZoomAllRequest = True
            End If

            Try
                If File.Exists(Nfilename) = False Then
                    Rescan(CurrentPath)
                    Exit Sub
                End If

                Me.ForceRefresh = True

                Me.BusyLoading = True
                Go()
            Catch ex As Exception

            End Try
        End If
    End Sub


    ''' <summary>
    ''' Loads the file through FreeImage and turns it into a GDI+ bitmap on the clipboard. Images
    ''' that are not plain bitmaps are converted to 24 bits per pixel first. The clipboard is
    ''' cleared first, so any failure leaves it empty rather than holding older data.
    ''' </summary>
    Public Sub CopyImgFileToClipBoard(FileNam As String)
        Dim bmp As FIBITMAP
        Try
            Clipboard.Clear()
            Try
                bmp = LoadFreeImage(FileNam, False)

                ' A file FreeImage cannot load ends here. The clipboard is already cleared and
                ' FlushRAM is skipped.
                If bmp.IsNull Then
                    Exit Sub
                End If

                Dim img As System.Drawing.Bitmap
                ' Conversion runs only when the type is not FIT_BITMAP and the depth is not 24. A
                ' FIT_BITMAP of any depth, or a 24-bit image of another type, goes straight to
                ' GetBitmap.
                If (FreeImage.GetImageType(bmp) <> FREE_IMAGE_TYPE.FIT_BITMAP) Then
                    If (FreeImage.GetBPP(bmp) <> 24) Then
                        Try
                            ' The True argument asks the wrapper to unload the source image, so
                            ' bmp is replaced by the converted one without leaking the original.
                            bmp = FreeImage.ConvertColorDepth(bmp, FREE_IMAGE_COLOR_DEPTH.FICD_24_BPP, True)

                            Try
                                If (FreeImage.GetImageType(bmp) <> FREE_IMAGE_TYPE.FIT_BITMAP) Then
                                    'Bitmap is in a format that we can't work with
                                    bmp = FreeImage.ConvertTo24Bits(bmp)
                                    ' If even ConvertTo24Bits cannot produce a standard bitmap,
                                    ' the image is released and memory flushed, and nothing is
                                    ' copied.
                                    If (FreeImage.GetImageType(bmp) <> FREE_IMAGE_TYPE.FIT_BITMAP) Then

                                        FreeImage.UnloadEx(bmp)
                                        Pause(50)
                                        WinApi.FlushRAM(False)
                                        Exit Sub
                                    End If
                                End If
                            Catch ex3 As Exception
                                ' A failed conversion only restores the cursor; execution
                                ' continues to GetBitmap with whatever bmp then holds, and the
                                ' outer handlers catch any error.
                                Me.Cursor = Cursors.Default
                            End Try
                        Catch ex4 As Exception
                            Me.Cursor = Cursors.Default
                        End Try
                    End If
                End If

                ' img is taken before the FreeImage handle is unloaded; swapping these two lines
                ' would read from a released image.
                img = FreeImage.GetBitmap(bmp)
                FreeImage.UnloadEx(bmp)
                Pause(50)
                ' With True as the second argument, the image stays on the clipboard after the
                ' application exits. The Bitmap format is named, as Mono files a bare object under
                ' its type's name, which no reader asks for; and img is left undisposed, as Mono's
                ' clipboard keeps this very bitmap to hand it to whoever asks for it.
                Clipboard.SetDataObject(New DataObject(DataFormats.Bitmap, img), True)
            Catch ex2 As Exception

            End Try
            ' UnloadEx resets the handle it is given, so this second release acts only when an
            ' exception skipped the earlier UnloadEx.
            If Not bmp.IsNull Then
                FreeImage.UnloadEx(bmp)
                Pause(50)
            End If
        Catch ex As Exception
        End Try

        ' Reached by every path except the early exits above.
        WinApi.FlushRAM(False)
    End Sub


    ''' <summary>
    ''' Asks for confirmation, frees any animated image on screen, and deletes the file. It then
    ''' drops the name from the directory list and the loaded-image cache and shows a neighbouring
    ''' file. Any failure falls back to a full Rescan of CurrentPath.
    ''' </summary>
    Sub DeleteFile(FileNam As String)
        Dim DeleteFailed As Boolean = False
        Dim CacheUpdateFailed As Boolean

        Dim msgboxanswer As DialogResult


        Try
            ' vbCr puts the file name on its own line in the dialog.
            msgboxanswer = MessageBox.Show("Delete" & vbCr & FileNam, "Confirm Delete", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
            If msgboxanswer = Windows.Forms.DialogResult.No Then
                Exit Sub
            End If

            ' The animated picture box is emptied and hidden, and the form repainted, before the
            ' file is deleted, so the control no longer holds that image.
            If PicAnimate.Visible Then
                If PicAnimate.Image IsNot Nothing Then
                    PicAnimate.Image.Dispose()
                    PicAnimate.Image = Nothing
                End If
                PicAnimate.Visible = False
                Me.Invalidate()
                Me.Refresh()
            End If

            File.Delete(FileNam)
        Catch ex As Exception
            DeleteFailed = True
        End Try
        ' Success is judged by whether the file still exists after a short pause, not only by
        ' whether File.Delete threw.
        Pause(300)

        If File.Exists(FileNam) Then
            MsgBox("Could not delete" & vbCr & FileNam, MsgBoxStyle.Exclamation)
            DeleteFailed = True
        End If

        ' On failure the form is repainted and the folder rescanned, so the list matches what is
        ' actually on disk.
        If DeleteFailed Then
            Me.Invalidate()
            Me.Refresh()
            Rescan(CurrentPath)
            Exit Sub
        Else
            Try
                If Not File.Exists(FileNam) Then
                    ' With fewer than two names there is no other file to move to once this one is
                    ' gone, so the folder is rescanned instead.
                    If ArrDirectoryFNames.Count >= 2 Then
                        Dim NextFileID As Integer = 0
                        ' Finds the deleted name, remembers its index for choosing the next file,
                        ' and removes it from the directory list.
                        For y As Integer = 0 To ArrDirectoryFNames.Count - 1
                            If CStr(ArrDirectoryFNames.Item(y)) = FileNam Then
                                NextFileID = y
                                ArrDirectoryFNames.Remove(y.ToString)
                                ArrDirectoryFNames.RemoveAt(y)
                                Exit For
                            End If
                        Next

                        CacheUpdateFailed = False
                        Try
                            ' ArrLoadedFNames and ArrImages are removed at the same index y,
                            ' keeping the name cache and image cache aligned entry for entry. The
                            ' cache is touched only when it holds at least two names.
                            If ArrLoadedFNames.Count >= 2 Then
                                For y As Integer = 0 To ArrLoadedFNames.Count - 1
                                    If FileNam = ArrLoadedFNames.Item(y).ToString Then
                                        ArrLoadedFNames.Remove(y.ToString)
                                        ArrLoadedFNames.RemoveAt(y)
                                        ArrImages.Remove(ArrImages.Item(y))
                                        Exit For
                                    End If
                                Next
                            End If
                        Catch ex As Exception
                            CacheUpdateFailed = True
                        End Try

                        ' If the cache could not be updated, a rescan rebuilds the state rather
                        ' than leaving the two lists out of step.
                        If CacheUpdateFailed Then
                            Me.Invalidate()
                            Me.Refresh()
                            Rescan(CurrentPath)
                            Exit Sub
                        Else
                            ' Picks the file before the deleted one. For example, deleting index 5
                            ' shows the new item 4, the file that preceded it. An index of 0 or 1,
                            ' or a name that was never found (NextFileID left at 0), shows item 0.
                            If NextFileID >= 2 And Not (NextFileID = 0) Then
                                Me.Nfilename = ArrDirectoryFNames.Item(NextFileID - 1).ToString
                                Go()
                                Exit Sub
                            Else
                                Me.Nfilename = ArrDirectoryFNames.Item(0).ToString
                                Go()
                                Exit Sub
                            End If
                        End If
                    Else
                        Me.Invalidate()
                        Me.Refresh()
                        Rescan(CurrentPath)
                        Exit Sub
                    End If
                End If
            Catch ex As Exception

            End Try

        End If
    End Sub

    ''' <summary>
    ''' Opens a colour dialog preset with sixteen custom colours and the current background. A
    ''' chosen colour is applied to the form and stored in the ini file.
    ''' </summary>
    Private Sub SelectBColor()

        Dim MyDialog As New ColorDialog()

        MyDialog.AllowFullOpen = True

        MyDialog.SolidColorOnly = True
        MyDialog.AnyColor = True
        MyDialog.FullOpen = True

        Try
            ' CustomColors takes sixteen entries here, filling every custom slot of the dialog;
            ' errors leave the dialog defaults.
            MyDialog.CustomColors = New Integer(15) {&H6D6D6D, &H595959, &H454545, &H313131, &HAAAAAA, &HBBBBBB, &HCCCCCC, &HDDDDDD, &HEEEEEE, &HAAA0A0, &HBBB0B0, &HCCC0C0, &HDDD0D0, &H111111, &H333333, &H888888}
            MyDialog.Color = BackColor
        Catch ex As Exception

        End Try

        If MyDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Try
                ' Rebuilding the colour from its ARGB value drops any named-colour identity. It is
                ' stored as a signed integer string under Settings/BColor; opaque black, for
                ' example, is written as -16777216.
                Me.BackColor = Color.FromArgb(MyDialog.Color.ToArgb())
                Me.ini.Write("Settings", "BColor", MyDialog.Color.ToArgb.ToString)
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' The menu item only opens the background colour dialog.
    ''' </summary>
    Private Sub BackColorToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles BackColorToolStripMenuItem.Click
        SelectBColor()
    End Sub

#Region "Help"


    ''' <summary>
    ''' Paints one of three states: a one-time splash, an error placeholder with a message, or
    ''' CurrentImage centred on the form. It then optionally overlays the file name and its position
    ''' in the folder.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)

        MyBase.OnPaint(e) ' Call the base class implementation of OnPaint.
        If ShowSplash = True Then
            ' ShowSplash is cleared on the first paint, so the splash appears once and returns
            ' before any image or caption is drawn.
            ShowSplash = False
            Try
                Dim sb As New SolidBrush(InvertMeAColour(BackColor))
                Dim VersionFormat As String = "Version {0}.{1:00}"
                ' The minor version is padded to two digits, so version 1.5 reads "Version 1.05".
                Dim tmsg As String = "WelsaLix " + String.Format(VersionFormat, My.Application.Info.Version.Major, My.Application.Info.Version.Minor) + "  Loading..."

                Dim txtFont As New Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Point)

                Dim g As Graphics = e.Graphics ' point your current graphics to the parameter e
                Dim fontSize As SizeF = g.MeasureString(tmsg, txtFont)
                ' The text is centred horizontally with its top at mid-height. For an 800-wide
                ' form and 200-wide text, x is 300.
                Dim myY = CSng(Me.Height / 2)
                Dim myX = CSng((Me.Width / 2) - (fontSize.Width / 2))

                ' Text wider than the form is not drawn at all rather than clipped.
                If fontSize.Width < Me.Width Then
                    g.DrawString(tmsg, txtFont, sb, myX, myY)
                End If

                Try
                    ' CurrentImage sits directly above the text, left-aligned with it: its top is
                    ' the mid-height minus the image height minus the text height.
                    e.Graphics.DrawImage(CurrentImage, myX, myY - CurrentImage.Height - fontSize.Height, CurrentImage.Width, CurrentImage.Height)
                Catch ex As Exception
                End Try
                Exit Sub
            Catch ex As Exception
                Exit Sub
            End Try
        End If

        If WeGotERROR = True Then
            ' NoImage is drawn at CurrentImage's size and centred using CurrentImage's dimensions,
            ' so the placeholder takes the shape of the current image.
            e.Graphics.DrawImage(NoImage, CInt((Me.Width / 2)) - CInt((CurrentImage.Width / 2)), CInt((Me.Height / 2)) - CInt((CurrentImage.Height / 2)), CurrentImage.Width, CurrentImage.Height)

            Try
                If Not Nfilename = "" Then
                    Dim sb As New SolidBrush(InvertMeAColour(BackColor))
                    Dim tmsg As String = "WelsaLix Can't show '" & Path.GetFileName(Nfilename).ToString & "'"
                    ' The access-error wording is used for one paint only; clearing the flag makes
                    ' later repaints fall back to "Can't show".
                    If WeGotACCESSERROR = True Then
                        tmsg = "WelsaLix Can't access '" & Path.GetFileName(Nfilename).ToString & "'"
                        WeGotACCESSERROR = False
                    End If

                    Dim txtFont As New Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Point)

                    Dim g As Graphics = e.Graphics ' point your current graphics to the parameter e
                    Dim fontSize As SizeF = g.MeasureString(tmsg, txtFont)
                    Dim myY = CSng(Me.Height / 2)
                    Dim myX = CSng((Me.Width / 2) - (fontSize.Width / 2))

                    If fontSize.Width < Me.Width Then
                        g.DrawString(tmsg, txtFont, sb, myX, myY)
                    End If
                    txtFont.Dispose()
                    sb.Dispose()
                End If
            Catch ex As Exception
            End Try
        Else
            ' CInt rounds halves to even. On an 801-wide form with a 301-wide image, 400.5 becomes
            ' 400 and 150.5 becomes 150, so x is 250.
            e.Graphics.DrawImage(CurrentImage, CInt((Me.Width / 2)) - CInt((CurrentImage.Width / 2)), CInt((Me.Height / 2)) - CInt((CurrentImage.Height / 2)), CurrentImage.Width, CurrentImage.Height)
        End If

        ' The caption shows the file name and its 1-based position in ArrDirectoryFNames, for
        ' example "a.jpg  (3/40)".
        If ShowScreenInfo = True Then
            If Nfilename <> "" Then
                Dim tmsg As String = ""

                'SHOW IMAGE NUMBER   
                Try
                    ' A name missing from the list leaves ImageNumber at 0, so the caption reads
                    ' "(0/count)".
                    Dim ImageNumber As Integer = 0
                    Dim ImageCount As Integer = 0
                    ImageCount = ArrDirectoryFNames.Count
                    For x = 0 To ArrDirectoryFNames.Count - 1
                        If ArrDirectoryFNames(x).ToString = Nfilename Then
                            ImageNumber = x + 1
                            Exit For
                        End If
                    Next

                    tmsg = Path.GetFileName(Nfilename).ToString & "  (" & ImageNumber.ToString & "/" & ImageCount.ToString & ")"
                Catch ex As Exception
                End Try

                Try
                    ' Create font and brush.
                    Dim drawFont As New Font("Arial", (10.0F * CurrScaleFactor), FontStyle.Regular, GraphicsUnit.Point)

                    Dim g As Graphics = e.Graphics ' point your current graphics to the parameter e
                    Dim fontSize As SizeF = g.MeasureString(tmsg, drawFont)
                    Dim myY = 5.0F
                    Dim myX = 5.0F

                    ' ScreentxtColor values 1 to 7 choose the caption colour; any other value
                    ' falls back to GreenYellow, the same as 1.
                    Select Case ScreentxtColor
                        Case 1
                            g.DrawString(tmsg, drawFont, Brushes.GreenYellow, myX, myY)
                        Case 2
                            ' Case 2 draws in the inverse of the background; Exit Select skips the
                            ' DarkOliveGreen line, which runs only if the inverse brush fails.
                            Try
                                Dim sb As New SolidBrush(InvertMeAColour(BackColor))
                                g.DrawString(tmsg, drawFont, sb, myX, myY)
                                sb.Dispose()
                                Exit Select
                            Catch ex As Exception
                            End Try
                            g.DrawString(tmsg, drawFont, Brushes.DarkOliveGreen, myX, myY)
                        Case 3
                            g.DrawString(tmsg, drawFont, Brushes.Turquoise, myX, myY)
                        Case 4
                            g.DrawString(tmsg, drawFont, Brushes.Wheat, myX, myY)
                        Case 5
                            g.DrawString(tmsg, drawFont, Brushes.Goldenrod, myX, myY)
                        Case 6
                            g.DrawString(tmsg, drawFont, Brushes.OrangeRed, myX, myY)
                        Case 7
                            g.DrawString(tmsg, drawFont, Brushes.WhiteSmoke, myX, myY)
                        Case Else
                            g.DrawString(tmsg, drawFont, Brushes.GreenYellow, myX, myY)
                    End Select
                    drawFont.Dispose()
                Catch ex As Exception
                End Try

            End If
        End If

        ' Every paint that gets past the splash ends by restoring the default cursor.
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub InfoToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles InfoToolStripMenuItem.Click
        ShowHelp()
    End Sub


    ''' <summary>
    ''' Lines are joined with vbCr only, and RVInfoBox shows them as a modal dialog.
    ''' </summary>
    Public Sub ShowHelp()
        'help
        Try
            Dim helpmsg As String = ""
            helpmsg = "Navigate with arrow, page or mousewheel-notch up/down." & vbCr
            helpmsg = helpmsg & "ESC = Exit." & vbCr
            helpmsg = helpmsg & "DEL = Delete Image" & vbCr
            helpmsg = helpmsg & "Ctrl + C = Copy Image." & vbCr
            helpmsg = helpmsg & "Ctrl + S = Save Image As." & vbCr
            helpmsg = helpmsg & "F2 = Info (This Info)" & vbCr
            helpmsg = helpmsg & "F5 = Refresh" & vbCr
            helpmsg = helpmsg & "F8 = Change Filename color (7 colors)." & vbCr
            helpmsg = helpmsg & "F12 = Toggle fileinfo/metadata window."

            Dim infomsg As New RVInfoBox(helpmsg, "OK")
            infomsg.ShowDialog()
            helpmsg = Nothing
        Catch ex As Exception
            'ERROR showing Info
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Shows metadata for a file in RVMeta, trying a cached entry first, then ExifTool, then basic
    ''' file info. ArrMetainfoFNAME and ArrMetainfo are parallel lists: the text at index y belongs
    ''' to the name at index y.
    ''' </summary>
    Sub ShowMeta(FileNam As String)

        Dim metamsg As String = ""
        Dim tmpstring As String
        Dim fileExtUpper As String
        Dim StatusBarString As String
        ' The cache and ExifTool steps are skipped while a load is running or while the worker is
        ' still checking for ExifTool.
        If Me.BusyLoading = False Then
            If Not Me.BackgroundWorker1.IsBusy Then

                If File.Exists(FileNam) = False Then
                    Me.Rescan(CurrentPath)
                    Exit Sub
                End If

                If Me.ArrMetainfoFNAME.Count >= 1 Then
                    For y = 0 To Me.ArrMetainfoFNAME.Count - 1
                        ' An empty cached text stops the search so the metadata is rebuilt. If
                        ' showing a cached entry fails, the loop goes on to any later entry with
                        ' the same name.
                        If ArrMetainfoFNAME(y).ToString = FileNam Then
                            If Me.ArrMetainfo(y).ToString = "" Then
                                Exit For
                            Else
                                Try
                                    Me.Metainfo = Me.ArrMetainfo(y).ToString
                                    RVMeta.Show()
                                Catch ex As Exception
                                    Continue For
                                End Try

                                Exit Sub
                            End If
                        End If
                    Next
                End If


                Me.Metainfo = ""
                If Me.IsexiftoolAvailable = True Then
                    fileExtUpper = ""
                    tmpstring = ""
                    Try
                        ' tmpstring ends up as the bare extension, so "photo.jpg" gives "JPG".
                        ' ExifTool is used only when it is not empty.
                        fileExtUpper = Path.GetExtension(FileNam).ToUpper()
                        If fileExtUpper = "" Then
                            Me.Metainfo = ""
                        Else
                            tmpstring = Path.GetExtension(fileExtUpper.Replace("""", "")).ToUpper()
                            tmpstring = tmpstring.Replace(".", "").Trim
                            If tmpstring = "" Then
                                Me.Metainfo = ""
                            End If
                        End If

                    Catch ex As Exception
                        Exit Sub
                    End Try

                    If tmpstring <> "" Then
                        ' When ExifTool finds nothing, a note is kept in metamsg and appended to
                        ' the basic file info gathered below.
                        StatusBarString = InfoExif(FileNam, False)
                        If StatusBarString = "" Then
                            metamsg = "---- ExifTool - No useful metadata found ----" & vbCrLf
                        Else
                            Me.Metainfo = StatusBarString
                            Try
                                ' Only new, non-empty results are cached, so a file appears at
                                ' most once in the parallel lists.
                                If Me.ArrMetainfoFNAME.Contains(FileNam) = False And Me.Metainfo <> "" Then
                                    Me.ArrMetainfoFNAME.Add(FileNam)
                                    Me.ArrMetainfo.Add(Me.Metainfo)
                                End If

                                RVMeta.Show()
                            Catch ex As Exception
                                Me.Metainfo = ""
                            End Try
                        End If
                    End If
                End If
            End If
        End If

        'If someting is wroing with the EXIF - taKe the basic info from the file itself.
        If Me.BusyLoading = False Then
            ' Also reached when ExifTool is unavailable, the extension is empty, or the worker was
            ' busy, whenever no text has been found yet.
            If String.IsNullOrEmpty(Me.Metainfo) Then
                Try
                    Me.Metainfo = GetFileInfo(FileNam)
                    If Me.ArrMetainfoFNAME.Contains(FileNam) = False And Me.Metainfo <> "" Then
                        If metamsg <> "" Then
                            Me.Metainfo = Metainfo & vbCr & metamsg
                        End If

                        'MAKE SURE THAT THE THREAD IS NOT WORKING
                        If Not Me.BackgroundWorker1.IsBusy Then
                            ' Cache entries are added only while the worker is idle.
                            Me.ArrMetainfoFNAME.Add(FileNam)
                            Me.ArrMetainfo.Add(Me.Metainfo)
                        End If
                    End If

                    ' RVMeta is shown even when the info was not cached.
                    RVMeta.Show()
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    Private Sub MetadataToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MetadataToolStripMenuItem.Click
        ' The wait cursor covers the whole ShowMeta call and is restored afterwards.
        Cursor.Current = Cursors.WaitCursor
        ShowMeta(Me.Nfilename)
        Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' Strips all writable metadata, Adobe APP14 segment included, by running ExifTool on the
    ''' current file in place. It then reloads the image and shows its new metadata.
    ''' </summary>
    Private Sub MetadataRemToolStripMenuItemALL_Click(sender As System.Object, e As System.EventArgs) Handles MetadataRemToolStripMenuItemALL.Click

        Dim msgboxanswer As DialogResult
        msgboxanswer = MessageBox.Show("Remove Metadata From:" & vbCr & Me.Nfilename & vbCr & vbCr & "NOTE:" & vbCr & "This might not remove all the metadata from TIFF-based RAW file such as DNG, CR2, NEF, etc. The orientation of some images may change." & vbCr & vbCr & "The ICC Profile and The JPEG APP14 are also deleted this may affect the image appearance.", "Confirm Remove Metadata", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If msgboxanswer = Windows.Forms.DialogResult.No Then
            Exit Sub
        End If
        If Me.IsexiftoolAvailable = True Then
            Cursor.Current = Cursors.WaitCursor

            ' The metadata cache is cleared because cached text for this file no longer matches it
            ' after rewriting.
            Me.ArrMetainfo.Clear()
            Me.ArrMetainfoFNAME.Clear()
            Dim argument As String = ""
            ' -overwrite_original rewrites the file without keeping a backup copy;
            ' DoubleQuoteString keeps paths with spaces as one argument.
            argument = " -overwrite_original -adobe:all= -all= " & DoubleQuoteString(Me.Nfilename)

            Try
                ' A GIF shown in the animated picture box is released before ExifTool rewrites the
                ' file.
                If (Me.PicAnimate.Visible = True) And (Path.GetExtension(Me.Nfilename.ToLower()) = ".gif") Then
                    Me.PicAnimate.Visible = False
                    Me.PicAnimate.Image.Dispose()
                    Me.PicAnimate.Image = Nothing
                End If
            Catch ex As Exception
            End Try

            Try
                Dim proc As New Process()

                ' The tool's path is passed as it is: a program name in quotes cannot be started
                ' under Mono, and the file name alone needs none.
                Dim StartInfo As New ProcessStartInfo(Me.exiftoolPath, argument)
                StartInfo.UseShellExecute = False
                StartInfo.CreateNoWindow = True ' True = Hide Console Window
                StartInfo.RedirectStandardOutput = False
                StartInfo.RedirectStandardError = False
                proc.EnableRaisingEvents = True
                proc.StartInfo = StartInfo

                proc.Start() 'Start The Process
                ' WaitForExit blocks the UI thread until ExifTool finishes, so the reload below
                ' sees the rewritten file.
                proc.WaitForExit() 'Wait For The Process To Finish
                proc.Dispose()
                ' Same reload flags as the toggles, followed by a fresh metadata view built from
                ' the cleared cache.
                Me.ForceRefresh = True
                Me.BusyLoading = True
                Go()
                ShowMeta(Me.Nfilename)
            Catch ex As Exception
            End Try
            Cursor.Current = Cursors.Default
        End If
    End Sub


    ''' <summary>
    ''' Same as the remove-all handler, except that ExifTool keeps the ICC profile.
    ''' </summary>
    Private Sub MetadataRemToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MetadataRemToolStripMenuItem.Click

        Dim msgboxanswer As DialogResult
        msgboxanswer = MessageBox.Show("Remove Metadata From:" & vbCr & Me.Nfilename & vbCr & vbCr & "NOTE:" & vbCr & "This might not remove all the metadata from TIFF-based RAW file such as DNG, CR2, NEF, etc. The orientation of some images may change." & vbCr & vbCr & "Also, The ICC Profile and The JPEG APP14 are not deleted since they may affect the image appearance if deleted.", "Confirm Remove Metadata", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If msgboxanswer = Windows.Forms.DialogResult.No Then
            Exit Sub
        End If

        If Me.IsexiftoolAvailable = True Then
            Cursor.Current = Cursors.WaitCursor

            Me.ArrMetainfo.Clear()
            Me.ArrMetainfoFNAME.Clear()
            Dim argument As String = ""
            ' --icc_profile:all excludes the ICC profile group from the -all= deletion.
            argument = " -overwrite_original -all= --icc_profile:all " & DoubleQuoteString(Me.Nfilename)

            Try
                If (Me.PicAnimate.Visible = True) And (Path.GetExtension(Me.Nfilename.ToLower()) = ".gif") Then
                    Me.PicAnimate.Visible = False
                    Me.PicAnimate.Image.Dispose()
                    Me.PicAnimate.Image = Nothing
                End If
            Catch ex As Exception
            End Try

            Try
                Dim proc As New Process()

                Dim StartInfo As New ProcessStartInfo(Me.exiftoolPath, argument)
                StartInfo.UseShellExecute = False
                StartInfo.CreateNoWindow = True ' True = Hide Console Window
                StartInfo.RedirectStandardOutput = False
                StartInfo.RedirectStandardError = False
                proc.EnableRaisingEvents = True
                proc.StartInfo = StartInfo

                proc.Start() 'Start The Process
                ' The call waits for ExifTool to exit before reloading, as in the remove-all
                ' handler.
                proc.WaitForExit() 'Wait For The Process To Finish
                proc.Dispose()
                Me.ForceRefresh = True
                Me.BusyLoading = True
                Go()
                ShowMeta(Me.Nfilename)
            Catch ex As Exception
            End Try
            Cursor.Current = Cursors.Default
        End If
    End Sub


    ''' <summary>
    ''' Runs CheckForExifTool on the worker thread and returns its result through e.Result.
    ''' Cancellation is checked only after the check finishes, and ShowMeta avoids the ExifTool path
    ''' while the worker is busy.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(sender As System.Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        Try
            e.Result = CheckForExifTool()
            If BackgroundWorker1.CancellationPending Then
                e.Cancel = True
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
