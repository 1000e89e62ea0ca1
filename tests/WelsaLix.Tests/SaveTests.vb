''' <summary>
''' Save Image As, through its menu item, with its two dialogs answered: the file and the size.
''' </summary>
Public Class SaveTests

    ''' <summary>
    ''' The Using disposes the image and releases its file before a later save or delete. Size is a
    ''' Structure, so the returned value outlives the image.
    ''' </summary>
    Private Shared Function SizeOf(ByVal fileName As String) As Size
        Using Saved As Image = Image.FromFile(fileName)
            Return Saved.Size
        End Using
    End Function

    <Fact>
    Public Sub JpgAt1024KeepsTheTagsAndTheSizeIsOfferedAgain()
        Dim Folder As String = NewFolder()
        MakeTagged(Folder, "photo.jpg", 2000, 1500)
        Dim Target As String = Path.Combine(NewFolder(), "small.jpg")
        Using View As New Viewer(Folder, "photo.jpg")
            View.FindExifTool()
            Using Answers As New DialogAnswers(DialogAnswers.ChooseFile(Target, "Save"), DialogAnswers.ChooseSize(EncodingType.Size1024X1024Pixels))
                View.Click("SaveImageToolStripMenuItem")
            End Using
            Assert.Equal(New Size(1024, 768), SizeOf(Target))
            ' With -s3 the two values come one per line, so both tags reached the new file.
            Assert.Equal("Ann Example" & vbLf & "2020:01:02 03:04:05", ExifTool("-s3 -Artist -DateTimeOriginal """ & Target & """").Trim())

            ' The second save to the same target takes three answers: the file, then OK for the
            ' dialog in between, then Cancel. The third dialog's text opens with the size chosen
            ' last time.
            Using Answers As New DialogAnswers(DialogAnswers.ChooseFile(Target, "Save"), DialogAnswers.Press("OK"), DialogAnswers.Press("Cancel"))
                View.Key(Keys.Control Or Keys.S)
                Assert.StartsWith("Size1024X1024Pixels" & vbLf, Answers.Texts(2))
            End Using
            Dim Stored As New belronex.ini.Files.IniReader(View.IniPath)
            ' The settings file remembers both the size name and the target's folder.
            Assert.Equal("Size1024X1024Pixels", Stored.ReadString("Settings", "Ssize"))
            Assert.Equal(Path.GetDirectoryName(Target), Stored.ReadString("Settings", "ExpPath"))
        End Using
    End Sub

    <Fact>
    Public Sub PngBmpAndTifAreWrittenAtTheChosenSize()
        ' 1200 by 900 becomes 600 by 450 at the 600 option and 800 by 600 at the 800 option. The
        ' no-resize option keeps 1200 by 900, and the TIF still keeps its Artist.
        Dim Folder As String = NewFolder()
        MakeTagged(Folder, "photo.jpg", 1200, 900)
        Using View As New Viewer(Folder, "photo.jpg")
            View.FindExifTool()
            For Each Choice As KeyValuePair(Of String, EncodingType) In {
                    New KeyValuePair(Of String, EncodingType)("out.png", EncodingType.Size600X600Pixels),
                    New KeyValuePair(Of String, EncodingType)("out.bmp", EncodingType.Size800X800Pixels),
                    New KeyValuePair(Of String, EncodingType)("out.tif", EncodingType.SizeNoResPixels)}
                Using Answers As New DialogAnswers(DialogAnswers.ChooseFile(Path.Combine(Folder, Choice.Key), "Save"), DialogAnswers.ChooseSize(Choice.Value))
                    View.Click("SaveImageToolStripMenuItem")
                End Using
            Next
            Assert.Equal(New Size(600, 450), SizeOf(Path.Combine(Folder, "out.png")))
            Assert.Equal(New Size(800, 600), SizeOf(Path.Combine(Folder, "out.bmp")))
            Assert.Equal(New Size(1200, 900), SizeOf(Path.Combine(Folder, "out.tif")))
            Assert.Equal("Ann Example", ExifTool("-s3 -Artist """ & Path.Combine(Folder, "out.tif") & """").Trim())
            ' Saved beside the image shown, the new files join the folder's list.
            Assert.Equal(4, CType(View("ArrDirectoryFNames"), ArrayList).Count)
        End Using
    End Sub

    <Fact>
    Public Sub SavingOverTheOriginalKeepsItsTagsThroughASidecar()
        Dim Folder As String = NewFolder()
        Dim Original As String = MakeTagged(Folder, "photo.jpg", 1600, 1200)
        Using View As New Viewer(Folder, "photo.jpg")
            View.FindExifTool()
            ' Saving over the shown file takes an OK between the file and size answers, and Left
            ' at 0 shows all three were used.
            Using Answers As New DialogAnswers(DialogAnswers.ChooseFile(Original, "Save"), DialogAnswers.Press("OK"), DialogAnswers.ChooseSize(EncodingType.Size800X800Pixels))
                View.Click("SaveImageToolStripMenuItem")
                Assert.Equal(0, Answers.Left)
            End Using
        End Using
        ' These checks run after the viewer is closed. 1600 by 1200 halves to 800 by 600 with its
        ' tags kept, and only the original is left in the folder, with no extra file beside it.
        Assert.Equal(New Size(800, 600), SizeOf(Original))
        Assert.Equal("Ann Example" & vbLf & "2020:01:02 03:04:05", ExifTool("-s3 -Artist -DateTimeOriginal """ & Original & """").Trim())
        Assert.Equal({Original}, Directory.GetFiles(Folder))
    End Sub

    <Fact>
    Public Sub CancelAtEitherStepWritesNothing()
        Dim Folder As String = NewFolder()
        Make(Folder, "photo.png", 100, 100, Color.Red)
        Dim Target As String = Path.Combine(Folder, "copy.png")
        Using View As New Viewer(Folder, "photo.png")
            ' Cancel in the file dialog ends the save at once.
            Using Answers As New DialogAnswers(DialogAnswers.Press("Cancel"))
                View.Click("SaveImageToolStripMenuItem")
            End Using
            Using Answers As New DialogAnswers(DialogAnswers.ChooseFile(Target, "Save"), DialogAnswers.Press("Cancel"))
                View.Click("SaveImageToolStripMenuItem")
                ' Left at 0 shows the size dialog was reached and cancelled.
                Assert.Equal(0, Answers.Left)
            End Using
        End Using
        ' After either cancel, only the source image is in the folder.
        Assert.Equal({Path.Combine(Folder, "photo.png")}, Directory.GetFiles(Folder))
    End Sub

End Class
