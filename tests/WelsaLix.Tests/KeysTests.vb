''' <summary>
''' Keys, slideshow, copy, delete and the Info box, through the handlers as the form joins them.
''' </summary>
Public Class KeysTests

    ''' <summary>
    ''' Each call makes a fresh folder with three 20 by 20 grey PNGs, so the folder order is a, b, c
    ''' and the tests cannot disturb one another.
    ''' </summary>
    Private Shared Function ThreeImages() As String
        Dim Folder As String = NewFolder()
        For Each Name As String In {"a.png", "b.png", "c.png"}
            Make(Folder, Name, 20, 20, Color.Gray)
        Next
        Return Folder
    End Function

    <Fact>
    Public Sub ArrowAndPageKeysStepButNotWhileLoading()
        ' Starting on a.png, Right and PageDown each step forward and Up steps back: a to b to c
        ' to b.
        Using View As New Viewer(ThreeImages(), "a.png")
            View.Key(Keys.Right)
            Assert.Equal("b.png", View.Shown)
            View.Key(Keys.PageDown)
            Assert.Equal("c.png", View.Shown)
            View.Key(Keys.Up)
            Assert.Equal("b.png", View.Shown)
            ' With the loading flag set, Left is ignored and b.png stays shown.
            View("BusyLoading") = True
            View.Key(Keys.Left)
            Assert.Equal("b.png", View.Shown)
        End Using
    End Sub

    <Fact>
    Public Sub SlideshowStepsEachTickWrapsOnlyWithLoopAndAKeyStopsIt()
        ' Starting on b.png with Loop on, the first tick shows c.png. The second tick wraps round
        ' to a.png, and the timer keeps running at 7000 ms.
        Using View As New Viewer(ThreeImages(), "b.png")
            Dim Timer1 As Timer = CType(View("Timer1"), Timer)
            View("LoopMode") = True
            View.Click("SlideshowToolStripMenuItem")
            Assert.True(Timer1.Enabled)
            View.Call("Timer1_Tick", Timer1, EventArgs.Empty)
            Assert.Equal("c.png", View.Shown)
            View.Call("Timer1_Tick", Timer1, EventArgs.Empty)
            Assert.Equal("a.png", View.Shown)
            Assert.True(Timer1.Enabled)
            Assert.Equal(7000, Timer1.Interval)

            ' F8 stops the slideshow without changing the image shown.
            View.Key(Keys.F8)
            Assert.False(Timer1.Enabled)
            Assert.Equal("a.png", View.Shown)

            View("LoopMode") = False
            ' With Loop off, the current file is set to c.png, the last of the three. The next
            ' tick then has nowhere to go: c.png stays and the timer is switched off.
            View.Form.Nfilename = Path.Combine(View.Folder, "c.png")
            View.Click("SlideshowToolStripMenuItem")
            View.Call("Timer1_Tick", Timer1, EventArgs.Empty)
            Assert.Equal("c.png", View.Shown)
            Assert.False(Timer1.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub F8CyclesTheFilenameColourThroughSeven()
        Using View As New Viewer(ThreeImages(), "a.png")
            ' The colour index runs from 1 to 7: 6 goes to 7, and 7 wraps to 1, not to 0 or 8.
            View("ScreentxtColor") = 6
            View.Key(Keys.F8)
            Assert.Equal(7, CInt(View("ScreentxtColor")))
            View.Key(Keys.F8)
            Assert.Equal(1, CInt(View("ScreentxtColor")))
        End Using
    End Sub

    <Fact>
    Public Sub F2ShowsTheKeysInTheInfoBox()
        Using View As New Viewer(ThreeImages(), "a.png")
            ' Left at 0 means the one queued OK was used, so the Info box did open. Texts(0) is
            ' the text that box showed.
            Using Answers As New DialogAnswers(DialogAnswers.Press("OK"))
                View.Key(Keys.F2)
                Assert.Equal(0, Answers.Left)
                Assert.Contains("F12 = Toggle fileinfo/metadata window.", Answers.Texts(0))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub CopyImagePutsABitmapOnTheClipboard()
        Using View As New Viewer(ThreeImages(), "b.png")
            ' Text is put on the clipboard first, so finding no text afterwards proves the copy
            ' replaced it with the bitmap.
            Clipboard.SetText("before")
            View.Key(Keys.Control Or Keys.C)
            Assert.False(Clipboard.ContainsText())
            Assert.True(Clipboard.ContainsImage())
        End Using
    End Sub

    <Fact>
    Public Sub CopyAsPathPutsThePathOnTheClipboard()
        Using View As New Viewer(ThreeImages(), "b.png")
            ' The clipboard text is the full path of the shown file, folder and name together.
            View.Click("CopyPathToolStripMenuItem")
            Assert.Equal(Path.Combine(View.Folder, "b.png"), Clipboard.GetText())
        End Using
    End Sub

    <Fact>
    Public Sub DeleteAsksFirstAndThenShowsTheNeighbour()
        Using View As New Viewer(ThreeImages(), "c.png")
            ' The path is kept before the delete, because Nfilename moves to the neighbour
            ' afterwards.
            Dim Shown As String = View.Form.Nfilename
            Using Answers As New DialogAnswers(DialogAnswers.Press("No"))
                ' No is used up, so the question was asked, and the file survives.
                View.Key(Keys.Delete)
                Assert.Equal(0, Answers.Left)
            End Using
            Assert.True(File.Exists(Shown))

            Using Answers As New DialogAnswers(DialogAnswers.Press("Yes"))
                View.Click("DeleteImgToolStripMenuItem")
            End Using
            Assert.False(File.Exists(Shown))
            ' c.png was last, so after Yes the previous file, b.png, is shown and the list drops
            ' from 3 to 2.
            Assert.Equal("b.png", View.Shown)
            Assert.Equal(2, CType(View("ArrDirectoryFNames"), ArrayList).Count)
        End Using
    End Sub

End Class
