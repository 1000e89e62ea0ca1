''' <summary>
''' View and browse: Go, Rescan, OpenFiledlg and the settings file.
''' </summary>
Public Class ViewTests

    <Fact>
    Public Sub LargeImageShrinksToTheWindowAndSmallOneGrowsOnlyWithZoomToFit()
        Dim Folder As String = NewFolder()
        Make(Folder, "a.jpg", 2000, 1000, Color.Red)
        Make(Folder, "b.png", 200, 100, Color.Green)
        Using View As New Viewer(Folder, "a.jpg")
            Assert.False(CBool(View("WeGotERROR")))
            ' 2000 by 1000 is shrunk to 800 by 400, keeping its 2 to 1 ratio.
            Assert.Equal(New Size(800, 400), View.Image.Size)
            ' Ranges, not exact red, allow for JPEG compression shifting the colour.
            Assert.True(View.Image.GetPixel(400, 200).R > 240 AndAlso View.Image.GetPixel(400, 200).G < 15)

            View.Wheel(-120)
            Assert.Equal("b.png", View.Shown)
            ' The 200 by 100 image is shown at its own size until Zoom to fit scales it up to the
            ' same 800 by 400.
            Assert.Equal(New Size(200, 100), View.Image.Size)
            View.Click("ZoomToolStripMenuItem")
            Assert.Equal(New Size(800, 400), View.Image.Size)
        End Using
    End Sub

    <Fact>
    Public Sub ImageThatFillsTheWindowIsDrawnOnTheDisplayWithItsName()
        Dim Folder As String = NewFolder()
        Make(Folder, "full.jpg", 400, 300, Color.Red)
        Using View As New Viewer(Folder, "full.jpg")
            ' The window is made the image's size, and Rescan reloads so that the name setting
            ' takes effect.
            View.Form.Size = New Size(400, 300)
            View("ShowScreenInfo") = True
            View.Form.Rescan(Folder)
            Using Shot As Bitmap = View.OnScreen()
                ' OnScreen is read from the display itself. The picture's centre is red, with
                ' green below 15, so any pixel on rows 10 or 12 between x 5 and 64 with green
                ' above 150 must belong to the drawn name.
                Assert.True(Shot.GetPixel(200, 150).R > 240 AndAlso Shot.GetPixel(200, 150).G < 15)
                ' The name is drawn in GreenYellow over the red picture, at the top left.
                Assert.Contains(Enumerable.Range(5, 60).SelectMany(Function(x) {Shot.GetPixel(x, 10), Shot.GetPixel(x, 12)}), Function(c) c.G > 150)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub CorruptFileShowsNothingAndSetsTheError()
        Dim Folder As String = NewFolder()
        ' 3000 bytes of 7 are no image format; broken.jpg sorts before good.png.
        File.WriteAllBytes(Path.Combine(Folder, "broken.jpg"), Enumerable.Repeat(CByte(7), 3000).ToArray())
        Make(Folder, "good.png", 50, 50, Color.Blue)
        Using View As New Viewer(Folder, "broken.jpg")
            Assert.True(CBool(View("WeGotERROR")))
            ' A failed load leaves a 1 by 1 image and the error flag set, and stepping to a good
            ' file clears the flag.
            Assert.Equal(New Size(1, 1), View.Image.Size)
            View.Wheel(-120)
            Assert.False(CBool(View("WeGotERROR")))
        End Using
    End Sub

    <Fact>
    Public Sub TransparencyShowsTheCheckerboardOnlyWhenItIsOn()
        Dim Folder As String = NewFolder()
        Make(Folder, "hole.png", 90, 90, Color.Red, Color.FromArgb(0, 0, 0, 0))
        Using View As New Viewer(Folder, "hole.png")
            View("AlphaTransparent") = True
            View.Form.Rescan(Folder)
            ' With transparency on, the clear centre shows an opaque light checkerboard: full
            ' alpha and every channel above 150.
            Dim Middle As Color = View.Image.GetPixel(45, 45)
            Assert.Equal(255, CInt(Middle.A))
            Assert.True(Middle.R > 150 AndAlso Middle.G > 150 AndAlso Middle.B > 150)

            View.Click("AlphaTransparentToolStripMenuItem")
            Assert.False(CBool(View("AlphaTransparent")))
            ' After the toggle, the centre keeps alpha 0 and the red corner is exact.
            Assert.Equal(0, CInt(View.Image.GetPixel(45, 45).A))
            Assert.Equal(Color.Red.ToArgb(), View.Image.GetPixel(5, 5).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub WheelStepsInNaturalOrderAndWrapsOnlyWithLoop()
        Dim Folder As String = NewFolder()
        For Each Name As String In {"img10.png", "img2.png", "IMG1.png"}
            Make(Folder, Name, 20, 20, Color.Gray)
        Next
        Using View As New Viewer(Folder, "IMG1.png")
            View("LoopMode") = False
            View.Wheel(-120)
            Assert.Equal("img2.png", View.Shown)
            View.Wheel(-120)
            Assert.Equal("img10.png", View.Shown)
            ' Without loop, stepping past the last file leaves img10.png shown.
            View.Wheel(-120)
            Assert.Equal("img10.png", View.Shown)

            ' LoopMode was False, so this click turns Loop on. Down then wraps to IMG1.png, and up
            ' (+120) wraps back to img10.png.
            View.Click("LoopToolStripMenuItem")
            View.Wheel(-120)
            Assert.Equal("IMG1.png", View.Shown)
            View.Wheel(120)
            Assert.Equal("img10.png", View.Shown)
        End Using
    End Sub

    <Fact>
    Public Sub GifPlaysInItsOwnBoxAndIsLetGoForTheNextImage()
        Dim Folder As String = NewFolder()
        Make(Folder, "a.gif", 60, 40, Color.Yellow)
        Make(Folder, "b.png", 60, 40, Color.Yellow)
        Using View As New Viewer(Folder, "a.gif")
            ' The GIF goes into the separate PicAnimate box, which is emptied when the next image
            ' loads.
            Dim Box As PictureBox = CType(View("PicAnimate"), PictureBox)
            Assert.NotNull(Box.Image)
            Assert.Equal(New Point(370, 280), Box.Location)
            Assert.False(CBool(View("WeGotERROR")))

            View.Wheel(-120)
            Assert.Null(Box.Image)
        End Using
    End Sub

    <Fact>
    Public Sub CacheKeepsTheNewestImagesAndRefreshReadsTheFileAgain()
        Dim Folder As String = NewFolder()
        Make(Folder, "1.png", 30, 30, Color.Red)
        Make(Folder, "2.png", 30, 30, Color.Red)
        Make(Folder, "3.png", 30, 30, Color.Red)
        Using View As New Viewer(Folder, "1.png")
            ' With room for two, viewing 1, 2 and 3 drops 1.png, the oldest, and keeps 2 and 3 in
            ' load order.
            View("CacheImgs") = 2
            View.Wheel(-120)
            View.Wheel(-120)
            Dim Cached As ArrayList = CType(View("ArrLoadedFNames"), ArrayList)
            Assert.Equal({Path.Combine(Folder, "2.png"), Path.Combine(Folder, "3.png")}, Cached.Cast(Of String)())

            ' A changed file is shown from the cache until a refresh reads it again.
            Make(Folder, "2.png", 30, 30, Color.Blue)
            ' Going back to 2.png still shows the cached red picture, and F5 reads the new blue
            ' file.
            View.Wheel(120)
            Assert.Equal(Color.Red.ToArgb(), View.Image.GetPixel(1, 1).ToArgb())
            View.Key(Keys.F5)
            Assert.Equal(Color.Blue.ToArgb(), View.Image.GetPixel(1, 1).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub RescanShowsTheFirstImageWhenTheShownOneIsGoneAndNothingInAnEmptyFolder()
        Dim Folder As String = NewFolder()
        Make(Folder, "a.png", 10, 10, Color.Red)
        Dim Last As String = Make(Folder, "b.png", 10, 10, Color.Red)
        Using View As New Viewer(Folder, "b.png")
            ' The shown file is deleted, so Rescan falls back to the first file left.
            File.Delete(Last)
            View.Form.Rescan(Folder)
            Assert.Equal("a.png", View.Shown)

            File.Delete(Path.Combine(Folder, "a.png"))
            View.Form.Rescan(Folder)
            ' An emptied folder leaves no current file and an empty list.
            Assert.Equal("", View.Form.Nfilename)
            Assert.Empty(CType(View("ArrDirectoryFNames"), ArrayList))
        End Using
    End Sub

    <Fact>
    Public Sub OpenDialogSetsTheChosenFileAndCancelKeepsTheOldOne()
        Dim Folder As String = NewFolder()
        Dim Chosen As String = Make(Folder, "chosen.png", 10, 10, Color.Red)
        Using View As New Viewer(Folder, "chosen.png")
            ' The current file is cleared first, so the check proves the dialog set it.
            View.Form.Nfilename = ""
            Using Answers As New DialogAnswers(DialogAnswers.ChooseFile(Chosen, "Open"))
                View.Call("OpenFiledlg")
            End Using
            Assert.Equal(Chosen, View.Form.Nfilename)

            View.Form.Nfilename = "before"
            ' Cancel leaves Nfilename at whatever it held before.
            Using Answers As New DialogAnswers(DialogAnswers.Press("Cancel"))
                View.Call("OpenFiledlg")
            End Using
            Assert.Equal("before", View.Form.Nfilename)
        End Using
    End Sub

    <Fact>
    Public Sub SettingsChangedInOneRunAreReadBackByTheNext()
        Dim Folder As String = NewFolder()
        Make(Folder, "a.png", 10, 10, Color.Red)
        Dim IniPath As String
        Using View As New Viewer(Folder, "a.png")
            IniPath = View.IniPath
            ' RVMain_Load's defaults: Loop and Show Filename on, Full Screen off.
            View("LoopMode") = True
            View("ShowScreenInfo") = True
            View.Click("LoopToolStripMenuItem")
            View.Click("ShowFilenameToolStripMenuItem")
            View.Click("FullScrToolStripMenuItem")
            Assert.Equal(Screen.PrimaryScreen.Bounds.Size, View.Form.Size)
            View.Form.BackColor = Color.White
            Using Answers As New DialogAnswers(DialogAnswers.Press("OK"))
                ' OK accepts the colour dialog, and the white background is what gets saved.
                View.Click("BackColorToolStripMenuItem")
            End Using
            ' Settings are written when the form closes.
            View.Call("OnFormClosing", New FormClosingEventArgs(CloseReason.UserClosing, False))
        End Using

        Dim Saved As New belronex.ini.Files.IniReader(IniPath)
        ' Each default here is the opposite of the value expected, so a missing key fails the
        ' test.
        Assert.False(Saved.ReadBoolean("Settings", "Loop", True))
        Assert.False(Saved.ReadBoolean("Settings", "ShowFileinfo", True))
        Assert.True(Saved.ReadBoolean("Settings", "FullScr", False))
        Assert.Equal(Color.White.ToArgb(), Saved.ReadInteger("Settings", "BColor", &HFF000000))
        Assert.Equal(Folder, Saved.ReadString("Settings", "OpenPath"))

        ' A settings file beside the program is the one that the program, started on an image,
        ' reads: its white background fills the window, whose corner is read off the display.
        Dim Program As String = GetType(RVMain).Assembly.Location
        Dim Beside As String = Path.ChangeExtension(Program, ".ini")
        ' -1 is the signed ARGB value of opaque white, 0xFFFFFFFF.
        File.WriteAllText(Beside, "[Settings]" & vbLf & "BColor=-1" & vbLf)
        Dim Corner As New Bitmap(20, 20)
        ' Index i from 0 to 399 covers the 20 by 20 square, with x = i Mod 20 and y = i \ 20.
        Dim AllWhite As Func(Of Boolean) = Function() Enumerable.Range(0, 400).All(Function(i) Corner.GetPixel(i Mod 20, i \ 20).ToArgb() = Color.White.ToArgb())
        Try
            ' The program is started under mono with the image path as its argument.
            Using Run As Diagnostics.Process = Diagnostics.Process.Start("mono", """" & Program & """ """ & Path.Combine(Folder, "a.png") & """")
                Dim Watch As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
                Do
                    Threading.Thread.Sleep(250)
                    Using g As Graphics = Graphics.FromImage(Corner)
                        ' Every 250 ms this copies a 20 by 20 square from 40 pixels inside the
                        ' screen's bottom-right corner. Polling stops once the square is all white
                        ' or after 20 seconds.
                        g.CopyFromScreen(Screen.PrimaryScreen.Bounds.Right - 40, Screen.PrimaryScreen.Bounds.Bottom - 40, 0, 0, Corner.Size)
                    End Using
                Loop Until AllWhite() OrElse Watch.ElapsedMilliseconds > 20000
                Run.Kill()
            End Using
        Finally
            ' The settings file is deleted even when the run fails, so no later run reads it.
            File.Delete(Beside)
        End Try
        Assert.True(AllWhite())
    End Sub

End Class
