''' <summary>
''' ExifTool and metadata: finding the tool, Show Metadata in RVMeta, and both removals.
''' </summary>
Public Class MetadataTests

    ''' <summary>
    ''' RVMeta's MetaText is a non-public instance property that returns a TextBox, so reflection
    ''' reads it to get the report text.
    ''' </summary>
    Private Shared Function MetaText() As String
        Dim Meta As Form = Viewer.DefaultInstance("RVMeta")
        Return CType(Meta.GetType().GetProperty("MetaText", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(Meta), TextBox).Text
    End Function

    <Fact>
    Public Sub ExifToolIsFoundOnThePathAndMissedWithoutIt()
        Dim Folder As String = NewFolder()
        Make(Folder, "a.png", 10, 10, Color.Red)
        Using View As New Viewer(Folder, "a.png")
            ' This first half needs exiftool on the test machine's PATH. The version must be two
            ' digit groups joined by one dot.
            View.FindExifTool()
            Assert.True(CBool(View("IsexiftoolAvailable")))
            Assert.Equal("exiftool", Path.GetFileName(View.Form.exiftoolPath))
            Assert.Matches("^\d+\.\d+$", View.Form.ExifToolVersion)
        End Using

        Dim SearchPath As String = Environment.GetEnvironmentVariable("PATH")
        ' PATH is narrowed to the test folder, which holds only a.png, so the search must fail.
        ' Finally restores PATH so later tests still find the tool.
        Environment.SetEnvironmentVariable("PATH", Folder)
        Try
            Using View As New Viewer(Folder, "a.png")
                View.FindExifTool()
                Assert.False(CBool(View("IsexiftoolAvailable")))
            End Using
        Finally
            Environment.SetEnvironmentVariable("PATH", SearchPath)
        End Try
    End Sub

    <Fact>
    Public Sub ShowMetadataListsTheTagsAndF12OrFocusClosesIt()
        Dim Folder As String = NewFolder()
        Dim Tagged As String = MakeTagged(Folder, "tagged.jpg", 40, 30)
        Using View As New Viewer(Folder, "tagged.jpg")
            View.FindExifTool()
            View.Click("MetadataToolStripMenuItem")
            Assert.True(Viewer.DefaultInstance("RVMeta").Visible)
            ' The report pads each label to a fixed column, and the File Name line carries the
            ' full path, not just the name.
            Assert.Matches("Artist +: Ann Example", MetaText())
            Assert.Contains("File Name                       : " & Tagged, MetaText())

            ' F12 toggles RVMeta: the first press hides it and the second shows it again. Focus
            ' returning to the main form hides it once more.
            View.Key(Keys.F12)
            Assert.False(Viewer.DefaultInstance("RVMeta").Visible)
            View.Key(Keys.F12)
            Assert.True(Viewer.DefaultInstance("RVMeta").Visible)
            View.Call("OnGotFocus", EventArgs.Empty)
            Assert.False(Viewer.DefaultInstance("RVMeta").Visible)
        End Using
    End Sub

    <Fact>
    Public Sub WithoutExifToolOrItsAnswerTheFileInfoIsShown()
        Dim Folder As String = NewFolder()
        Make(Folder, "plain.png", 10, 10, Color.Red)
        ' This writes 1024 bytes that are not a valid JPEG, for the second half; it sorts before
        ' plain.png.
        File.WriteAllBytes(Path.Combine(Folder, "broken.jpg"), Enumerable.Range(0, 1024).Select(Function(i) CByte(i Mod 256)).ToArray())
        Using View As New Viewer(Folder, "plain.png")
            ' Before FindExifTool, Show Metadata falls back to file info: a wider-padded FileName
            ' label and no mention of ExifTool.
            View.Click("MetadataToolStripMenuItem")
            Assert.Contains("FileName                              : " & View.Form.Nfilename, MetaText())
            Assert.DoesNotContain("ExifTool", MetaText())
            ' This press hides RVMeta so that the F12 below shows it again.
            View.Key(Keys.F12)

            View.FindExifTool()
            ' Left moves from plain.png to broken.jpg. ExifTool is found now, but it gives only a
            ' File group and the "No useful metadata" note.
            View.Key(Keys.Left)
            View.Key(Keys.F12)
            Assert.Contains("---- File ----", MetaText())
            Assert.Contains("No useful metadata found", MetaText())
        End Using
    End Sub

    <Fact>
    Public Sub InfoExifAndTheCopyListReadTheTaggedFile()
        Dim Folder As String = NewFolder()
        Dim Tagged As String = MakeTagged(Folder, "tagged.jpg", 40, 30)
        Using View As New Viewer(Folder, "tagged.jpg")
            View.FindExifTool()
            ' By default InfoExif leaves out the ExifTool Version line; passing True as the second
            ' argument keeps it.
            Dim Report As String = View.Form.InfoExif(Tagged)
            Assert.Contains("File Type                       : Joint Photographic Experts Group", Report)
            Assert.DoesNotContain("ExifTool Version", Report)
            Assert.Contains("ExifTool Version", View.Form.InfoExif(Tagged, True))

            ' The returned argument string names one copy option for each tag found: EXIF Artist
            ' and DateTimeOriginal, and IPTC Keywords mapped to XPKeywords. A file that does not
            ' exist gives an empty string.
            Dim Copies As String = CStr(View.Call("ExifToolAddCmdStr", Tagged, View.Form.exiftoolPath, False))
            Assert.Contains(" -EXIF:Artist ", Copies)
            Assert.Contains(" -EXIF:DateTimeOriginal ", Copies)
            Assert.Contains(" -IPTC:Keywords>exif:XPKeywords ", Copies)
            Assert.Equal("", CStr(View.Call("ExifToolAddCmdStr", Tagged & ".missing", View.Form.exiftoolPath, False)))
        End Using
    End Sub

    <Fact>
    Public Sub RemoveMetadataAllEmptiesTheTagsAfterYesOnly()
        Dim Folder As String = NewFolder()
        Dim Tagged As String = MakeTagged(Folder, "tagged.jpg", 40, 30)
        Using View As New Viewer(Folder, "tagged.jpg")
            View.FindExifTool()
            Using Answers As New DialogAnswers(DialogAnswers.Press("No"))
                View.Click("MetadataRemToolStripMenuItemALL")
            End Using
            ' With -s3, exiftool prints bare values, one line per tag found, so Ann Example still
            ' being there shows that No changed nothing.
            Assert.Contains("Ann Example", ExifTool("-s3 -Artist """ & Tagged & """"))

            Using Answers As New DialogAnswers(DialogAnswers.Press("Yes"))
                View.Click("MetadataRemToolStripMenuItemALL")
            End Using
            ' After Yes, Artist, Keywords and the ICC ProfileClass all print nothing, so the ALL
            ' removal drops the colour profile too. RVMeta then reopens on the stripped file.
            Assert.Equal("", ExifTool("-s3 -Artist -Keywords -ProfileClass """ & Tagged & """").Trim())
            Assert.True(Viewer.DefaultInstance("RVMeta").Visible)
            Assert.DoesNotContain("Ann Example", MetaText())
        End Using
    End Sub

    <Fact>
    Public Sub RemoveMetadataColorSafeKeepsTheIccProfile()
        Dim Folder As String = NewFolder()
        Dim Tagged As String = MakeTagged(Folder, "tagged.jpg", 40, 30)
        Using View As New Viewer(Folder, "tagged.jpg")
            View.FindExifTool()
            Using Answers As New DialogAnswers(DialogAnswers.Press("Yes"))
                View.Click("MetadataRemToolStripMenuItem")
            End Using
            ' Of the three tags, only the ICC profile's class is still printed, so this removal
            ' clears Artist and Keywords but keeps the profile.
            Assert.Equal("Display Device Profile", ExifTool("-s3 -Artist -Keywords -ProfileClass """ & Tagged & """").Trim())
        End Using
    End Sub

End Class
