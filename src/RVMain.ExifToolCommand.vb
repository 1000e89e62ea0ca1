Imports FreeImageNET
Imports System.ComponentModel
Imports System.IO
Imports System.Drawing.Drawing2D
Imports System.Management
Imports System.Security.Permissions

Partial Public Class RVMain
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Runs the metadata tool on FileName and returns the tool arguments to use for it: one
    ''' "-EXIF:Tag" entry for each listed EXIF tag that has a value, then "-Source&gt;exif:Target"
    ''' copies that fill EXIF fields that are empty from XMP or IPTC. Returns "" when either file is
    ''' missing, when the tool rejects the photo or gives no usable output, or when parsing throws.
    ''' </summary>
    Private Function ExifToolAddCmdStr(FileName As String, ExiftoolPath As String, Optional DoGPS As Boolean = False) As String

        ' Every double quote is removed before the value is wrapped in quotes, so the path reaches
        ' the tool as a single quoted argument. An inner quote would end the quoted part early and
        ' split the path.
        While FileName.Contains(ControlChars.Quote)
            ' Replace already removes every quote in one pass, so the loop body runs at most once
            ' and the next test of the condition is False. A path such as C:\"My Photos"\a.jpg
            ' becomes C:\My Photos\a.jpg here.
            FileName = FileName.Replace(ControlChars.Quote, "")
        End While
        ' Only the command line uses the quoted form, while File.Exists below gets the bare path.
        ' For C:\My Photos\a.jpg the argument carries the quotes, so the space in the folder name
        ' does not split the path into two arguments for the tool.
        Dim QuotedFileName As String = ControlChars.Quote & FileName & ControlChars.Quote
        ' The tool path goes through the same one-pass removal. ProcessStartInfo takes the program
        ' name apart from the arguments, so the tool path is passed without added quotes, even
        ' when it contains spaces.
        While ExiftoolPath.Contains(ControlChars.Quote)
            ExiftoolPath = ExiftoolPath.Replace(ControlChars.Quote, "")
        End While
        ' Both checks use the paths without quotes, because File.Exists would not find a name that
        ' contains the quote characters.
        If File.Exists(FileName) = False Or File.Exists(ExiftoolPath) = False Then
            ' Or evaluates both File.Exists calls. Either missing file returns "" before any
            ' process starts, so a caller gets the same empty result for a missing photo and for a
            ' missing tool.
            Return ""
        End If
        ' Starting at "" means that if Start or ReadToEnd throws, the Contains checks below still
        ' run on a real string, find nothing, and return "".
        Dim ExiftoolOutput As String = ""
        ' RetStr is first set only after every rejection check has passed. Each earlier exit
        ' returns the literal "".
        Dim RetStr As String
        ' This Try covers only running the tool and reading its output. An exception here, for
        ' example an existing file that cannot be started as a program, is swallowed and leaves
        ' ExiftoolOutput empty.
        Try
            ' -m skips minor errors, -q removes informational messages, and -groupHeadings puts a
            ' "---- Group ----" line before each group of tags. The parser below uses those
            ' heading lines to know which section a tag belongs to.
            Dim psi As New ProcessStartInfo(ExiftoolPath, " -m -q -groupHeadings " & QuotedFileName)
            ' UseShellExecute must be False for RedirectStandardOutput and StandardOutputEncoding
            ' to take effect.
            psi.UseShellExecute = False
            ' With UseShellExecute False, CreateNoWindow keeps a console window from opening for
            ' each photo that is checked.
            psi.CreateNoWindow = True
            ' Output is decoded as UTF-8, so non-ASCII author, title or keyword text is read
            ' correctly. With the system default code page those characters could come out
            ' garbled.
            psi.StandardOutputEncoding = System.Text.Encoding.UTF8
            ' Standard output is sent to the pipe so the report arrives as a string for the
            ' parser, not in a console.
            psi.RedirectStandardOutput = True
            ' The process object is created empty and gets its settings from psi before it starts,
            ' so every option set above applies to this run.
            Dim p As New Process()
            p.StartInfo = psi
            ' Start launches the tool with the quoted photo path. No WaitForExit follows, because
            ' the end of the output stream is what shows that the report is complete.
            p.Start()
            ' Only standard output is read. Messages the tool writes to standard error never reach
            ' ExiftoolOutput, so the text checks below cannot see them.
            Dim sOut As StreamReader = p.StandardOutput
            ' ReadToEnd blocks until the tool closes its output, so the whole report is available
            ' before parsing starts. If the start or the read fails, the catch below leaves
            ' ExiftoolOutput empty, and the checks that follow then return "".
            ExiftoolOutput = sOut.ReadToEnd()
            ' The reader is disposed once ReadToEnd has returned, that is, after the tool has
            ' closed its end of the pipe.
            sOut.Dispose()
            ' Disposing the Process object frees the handle the program holds. It does not stop or
            ' wait for the tool.
            p.Dispose()
        Catch ex As Exception

        End Try

        ' These messages in the output mean the tool could not read the photo, so no argument list
        ' is built.
        If ExiftoolOutput.Contains("Unsupported file type") Then
            ' Contains searches the whole report, not only the start of a line, so the message
            ' matches wherever the tool prints it among the tag lines.
            Return ""
        End If
        ' The format error message is also found anywhere in the report. One such message anywhere
        ' makes the whole photo yield no arguments, even if many tag lines were printed.
        If ExiftoolOutput.Contains("File format error") Then
            Return ""
        End If
        ' Every readable file produces a "File Type" line. The label is padded with spaces to a
        ' fixed column before the colon, so this text has to match that padding exactly or every
        ' file is rejected.
        If ExiftoolOutput.Contains("File Type                       :") = False Then
            Return ""
        End If
        If ExiftoolOutput = "" Then
            Return ""
        End If

        ' RetStr grows as a list of arguments, each with a space in front. Every append trims
        ' trailing space first and adds exactly one space after. For example, "" becomes "
        ' -EXIF:Artist ", and adding Make gives " -EXIF:Artist -EXIF:Make ".
        RetStr = ""

        ' Each Has flag records that a tag was found with a value that is not blank. The flags are
        ' used after the loop to decide which XMP or IPTC values to copy into EXIF.
        Dim HasArtist As Boolean = False
        Dim HasCopyright As Boolean = False
        Dim HasCreateDate As Boolean = False
        Dim HasDTO As Boolean = False
        Dim HasImgDesc As Boolean = False
        Dim HasSubSecTimeOriginal As Boolean = False
        Dim HasSubSecDigitized As Boolean = False
        Dim HasImageTitle As Boolean = False
        Dim HasOffsetTimeOriginal As Boolean = False
        Dim HasOffsetTimeDigitized As Boolean = False

        ' The Rating pair and the XP fields are EXIF tags like the ones above. XPSubject and
        ' XPKeywords decide whether XMP Subject or IPTC Keywords get copied into them after the
        ' loop.
        Dim HasRating As Boolean = False
        Dim HasRatingPercent As Boolean = False
        Dim HasXPTitle As Boolean = False
        Dim HasXPComment As Boolean = False
        Dim HasXPAuthor As Boolean = False
        Dim HasXPKeywords As Boolean = False
        Dim HasXPSubject As Boolean = False
        ' These two flags come from the EXIF GPS reference lines. Those lines only set a flag and
        ' add no argument of their own.
        Dim HasGPSlref As Boolean = False
        Dim HasGPSlonref As Boolean = False

        ' These flags are set only while the XMP heading is active, so an EXIF or IPTC line with
        ' the same label never sets them.
        Dim HasXMPCreator As Boolean = False
        Dim HasXMPRights As Boolean = False
        Dim HasXMPTitle As Boolean = False
        Dim HasXMPDesc As Boolean = False
        Dim HasXMPRating As Boolean = False
        Dim HasXMPRatingPercent As Boolean = False
        Dim HasXMPSubject As Boolean = False

        ' XMP has two separate date tags, CreateDate and DateCreated, and both can fill
        ' DateTimeOriginal. The GPS latitude and longitude flags come from the Composite group,
        ' not from EXIF.
        Dim HasXMPDateCreated As Boolean = False
        Dim HasXMPCreateDate As Boolean = False
        Dim HasIPTCCopyrightNotice As Boolean = False
        Dim HasIPTCKeywords As Boolean = False
        Dim HasGPSlat As Boolean = False
        Dim HasGPSlon As Boolean = False

        ' No more than one section flag is set at a time. Before the first heading, all four are
        ' False, so lines at the start of the output are ignored.
        Dim UseSectionEXIF As Boolean = False
        ' Each heading branch below sets one flag and clears the other three, so the EXIF, XMP,
        ' IPTC and Composite tag blocks never run for the same line.
        Dim UseSectionIPTC As Boolean = False
        Dim UseSectionXMP As Boolean = False
        Dim UseSectionComposite As Boolean = False

        ' This Try is separate from the one around the process. A failure while parsing clears
        ' RetStr, while a failure while running the tool only leaves the report empty and ends at
        ' the checks above.
        Try
            ' Lines are read from the report already held in memory, so no file or process is used
            ' while parsing.
            Dim strReader As StringReader = New StringReader(ExiftoolOutput)

            ' Peek returns -1 only at the end of the string, so every line is read, including a
            ' last line that has no line break.
            While Not strReader.Peek = -1
                ' ReadLine cannot return Nothing here, because Peek has just shown that at least
                ' one character remains. A blank line comes back as "" and matches no label.
                Dim l As String = strReader.ReadLine()
                ' The heading is checked before the tag branches on the same line. A heading line
                ' therefore switches the section and can never match a tag label.
                If l.Trim().StartsWith("---- EXIF ----") Then
                    ' Headings are compared after Trim, so spaces around the dashes are tolerated.
                    ' Tag labels are compared on the untrimmed line, so a tag line must start at
                    ' column 0 to match.
                    UseSectionEXIF = True
                    UseSectionIPTC = False
                    UseSectionXMP = False
                    UseSectionComposite = False
                ElseIf l.Trim().StartsWith("---- IPTC ----") Then
                    UseSectionIPTC = True
                    UseSectionEXIF = False
                    UseSectionXMP = False
                    UseSectionComposite = False
                ElseIf l.Trim().StartsWith("---- XMP ----") Then
                    ' The whole heading text, closing dashes included, has to match. A heading
                    ' with a longer group name skips this branch and ends up in the catch-all
                    ' branch below, which turns all sections off.
                    UseSectionXMP = True
                    UseSectionEXIF = False
                    UseSectionIPTC = False
                    UseSectionComposite = False
                ElseIf l.Trim().StartsWith("---- Composite ----") Then
                    ' The Composite section is read only for the two GPS position lines. Any other
                    ' Composite tag is ignored.
                    UseSectionXMP = False
                    UseSectionEXIF = False
                    UseSectionIPTC = False
                    UseSectionComposite = True
                ElseIf l.Trim().StartsWith("---- ") Then
                    ' Any other group heading, such as a File or maker-note group, turns all four
                    ' sections off. Tags in those groups are then never counted, even when their
                    ' labels match an EXIF label such as Make.
                    UseSectionEXIF = False
                    UseSectionIPTC = False
                    UseSectionXMP = False
                    UseSectionComposite = False
                End If

                ' Tag lines start at column 0 with the label, then spaces up to a fixed column,
                ' then a colon and the value. Each prefix ends in at least two spaces, so a label
                ' cannot match a longer label that begins with the same word.
                If UseSectionEXIF Then
                    ' Example line "Artist" padded to the value column, then ": Someone". The
                    ' prefix "Artist  " is 8 characters, so what is left is the rest of the
                    ' padding, the colon and the value. After Trim this is ": Someone", dropping
                    ' the colon leaves " Someone", and a trimmed length of 7 sets HasArtist.
                    If l.StartsWith("Artist  ") Then
                        ' Substring with length equal to the full length minus the prefix is the
                        ' same as Substring from the prefix on. It cannot throw, because
                        ' StartsWith has just shown that the line is at least as long as the
                        ' prefix.
                        Dim ll As String = l.Substring("Artist  ".Length, l.Length - "Artist  ".Length)
                        ' The part after the label, once trimmed, must begin with the colon.
                        ' Anything else counts as no value, and so does an empty or all-space
                        ' value after the colon. Such a tag is treated as missing and adds no
                        ' argument.
                        If ll.Trim().StartsWith(":") Then
                            ' Substring(1, length - 1) keeps everything after the first character,
                            ' the colon. For ": 2" this gives " 2", and the Trim test counts 1
                            ' character. For a bare ":", the result is "" and the tag counts as
                            ' missing.
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        ' The test is true only when at least one character that is not a space is
                        ' left after the colon.
                        If Not ll.Trim().Length < 1 Then
                            HasArtist = True
                            ' Each matching line adds its argument again. Nothing removes an entry
                            ' that is already in RetStr.
                            RetStr = RetStr.TrimEnd & " -EXIF:Artist "
                        End If
                    ElseIf l.StartsWith("Copyright  ") Then
                        Dim ll As String = l.Substring("Copyright  ".Length, l.Length - "Copyright  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            HasCopyright = True
                            RetStr = RetStr.TrimEnd & " -EXIF:Copyright "
                        End If
                    ElseIf l.StartsWith("Date/Time Original  ") Then
                        ' HasDTO set here stops both XMP date copies into DateTimeOriginal, even
                        ' when the XMP dates differ from this value.
                        Dim ll As String = l.Substring("Date/Time Original  ".Length, l.Length - "Date/Time Original  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            HasDTO = True
                            RetStr = RetStr.TrimEnd & " -EXIF:DateTimeOriginal "
                        End If
                    ElseIf l.StartsWith("Create Date  ") Then
                        ' The same "Create Date" label in the XMP section sets HasXMPCreateDate in
                        ' the XMP block instead. The section flags decide which of the two a line
                        ' counts toward.
                        Dim ll As String = l.Substring("Create Date  ".Length, l.Length - "Create Date  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            HasCreateDate = True
                            RetStr = RetStr.TrimEnd & " -EXIF:CreateDate "
                        End If
                    ElseIf l.StartsWith("Sub Sec Time Original  ") Then
                        ' The two Sub Sec labels share "Sub Sec Time " and differ only in the next
                        ' word. Because each prefix ends in two spaces, neither one can take the
                        ' other's line, whatever order the branches come in.
                        Dim ll As String = l.Substring("Sub Sec Time Original  ".Length, l.Length - "Sub Sec Time Original  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            HasSubSecTimeOriginal = True
                            RetStr = RetStr.TrimEnd & " -EXIF:SubSecTimeOriginal "
                        End If
                    ElseIf l.StartsWith("Sub Sec Time Digitized  ") Then
                        Dim ll As String = l.Substring("Sub Sec Time Digitized  ".Length, l.Length - "Sub Sec Time Digitized  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            HasSubSecDigitized = True
                            RetStr = RetStr.TrimEnd & " -EXIF:SubSecTimeDigitized "
                        End If
                    ElseIf l.StartsWith("Image Title  ") Then
                        ' HasImageTitle set here stops the XMP Title copy into ImageTitle after
                        ' the loop.
                        Dim ll As String = l.Substring("Image Title  ".Length, l.Length - "Image Title  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            HasImageTitle = True
                            RetStr = RetStr.TrimEnd & " -EXIF:ImageTitle "
                        End If
                    ElseIf l.StartsWith("Offset Time Original  ") Then
                        ' The Offset Time labels work like the Sub Sec pair: the word after
                        ' "Offset Time " and the two trailing spaces keep Original and Digitized
                        ' apart.
                        Dim ll As String = l.Substring("Offset Time Original  ".Length, l.Length - "Offset Time Original  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            HasOffsetTimeOriginal = True
                            RetStr = RetStr.TrimEnd & " -EXIF:OffsetTimeOriginal "
                        End If
                    ElseIf l.StartsWith("Offset Time Digitized  ") Then
                        Dim ll As String = l.Substring("Offset Time Digitized  ".Length, l.Length - "Offset Time Digitized  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            HasOffsetTimeDigitized = True
                            RetStr = RetStr.TrimEnd & " -EXIF:OffsetTimeDigitized "
                        End If
                    ElseIf l.StartsWith("Image Title  ") Then
                        Dim ll As String = l.Substring("Image Title  ".Length, l.Length - "Image Title  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            HasImageTitle = True
                            RetStr = RetStr.TrimEnd & " -EXIF:ImageTitle "
                        End If
                    ElseIf l.StartsWith("Image Description  ") Then
                        ' HasImgDesc set here stops XMP Description from being copied into
                        ' ImageDescription.
                        Dim ll As String = l.Substring("Image Description  ".Length, l.Length - "Image Description  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            HasImgDesc = True
                            RetStr = RetStr.TrimEnd & " -EXIF:ImageDescription "
                        End If
                    ElseIf l.StartsWith("Rating  ") Then
                        ' "Rating  " is checked before "Rating Percent  ", yet a Rating Percent
                        ' line cannot match here. After "Rating" that line has one space and then
                        ' "P", not two spaces.
                        Dim ll As String = l.Substring("Rating  ".Length, l.Length - "Rating  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            HasRating = True
                            RetStr = RetStr.TrimEnd & " -EXIF:Rating "
                        End If
                    ElseIf l.StartsWith("Rating Percent  ") Then
                        ' HasRating and HasRatingPercent each block only their own XMP copy. A
                        ' file with EXIF Rating but no EXIF RatingPercent still gets the XMP
                        ' RatingPercent copy.
                        Dim ll As String = l.Substring("Rating Percent  ".Length, l.Length - "Rating Percent  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            HasRatingPercent = True
                            RetStr = RetStr.TrimEnd & " -EXIF:RatingPercent "
                        End If
                    ElseIf l.StartsWith("XP Title  ") Then
                        Dim ll As String = l.Substring("XP Title  ".Length, l.Length - "XP Title  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            HasXPTitle = True
                            RetStr = RetStr.TrimEnd & " -EXIF:XPTitle "
                        End If
                    ElseIf l.StartsWith("XP Comment  ") Then
                        Dim ll As String = l.Substring("XP Comment  ".Length, l.Length - "XP Comment  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            HasXPComment = True
                            RetStr = RetStr.TrimEnd & " -EXIF:XPComment "
                        End If
                    ElseIf l.StartsWith("XP Author  ") Then
                        Dim ll As String = l.Substring("XP Author  ".Length, l.Length - "XP Author  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            HasXPAuthor = True
                            RetStr = RetStr.TrimEnd & " -EXIF:XPAuthor "
                        End If
                    ElseIf l.StartsWith("XP Keywords  ") Then
                        ' HasXPKeywords set here stops both keyword copies after the loop, the one
                        ' from IPTC Keywords and the one from XMP Subject.
                        Dim ll As String = l.Substring("XP Keywords  ".Length, l.Length - "XP Keywords  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            HasXPKeywords = True
                            RetStr = RetStr.TrimEnd & " -EXIF:XPKeywords "
                        End If
                    ElseIf l.StartsWith("XP Subject  ") Then
                        ' HasXPSubject blocks only the XMP Subject copy into XPSubject. It does
                        ' not affect the copy of the same XMP value into XPKeywords.
                        Dim ll As String = l.Substring("XP Subject  ".Length, l.Length - "XP Subject  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            HasXPSubject = True
                            RetStr = RetStr.TrimEnd & " -EXIF:XPSubject "
                        End If
                    ElseIf l.StartsWith("Aperture Value  ") Then
                        ' From here on, most EXIF tags in the list only append their argument.
                        ' They set no flag, and no XMP or IPTC value is copied into them when they
                        ' are missing.
                        Dim ll As String = l.Substring("Aperture Value  ".Length, l.Length - "Aperture Value  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:ApertureValue "
                        End If
                    ElseIf l.StartsWith("Brightness Value  ") Then
                        Dim ll As String = l.Substring("Brightness Value  ".Length, l.Length - "Brightness Value  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:BrightnessValue "
                        End If
                    ElseIf l.StartsWith("Digital Zoom Ratio  ") Then
                        Dim ll As String = l.Substring("Digital Zoom Ratio  ".Length, l.Length - "Digital Zoom Ratio  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:DigitalZoomRatio "
                        End If
                    ElseIf l.StartsWith("Exposure   ") Then
                        ' This prefix has three spaces. "Exposure Compensation", "Exposure Mode"
                        ' and "Exposure Time" have a letter after the first space, so they skip
                        ' this branch and reach their own branches below.
                        Dim ll As String = l.Substring("Exposure   ".Length, l.Length - "Exposure   ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:Exposure "
                        End If
                    ElseIf l.StartsWith("Exposure Compensation  ") Then
                        Dim ll As String = l.Substring("Exposure Compensation  ".Length, l.Length - "Exposure Compensation  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:ExposureCompensation "
                        End If
                    ElseIf l.StartsWith("Exposure Mode  ") Then
                        Dim ll As String = l.Substring("Exposure Mode  ".Length, l.Length - "Exposure Mode  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:ExposureMode "
                        End If
                    ElseIf l.StartsWith("Exposure Time  ") Then
                        Dim ll As String = l.Substring("Exposure Time  ".Length, l.Length - "Exposure Time  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:ExposureTime "
                        End If
                    ElseIf l.StartsWith("File Source  ") Then
                        Dim ll As String = l.Substring("File Source  ".Length, l.Length - "File Source  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:FileSource "
                        End If
                    ElseIf l.StartsWith("Flash   ") Then
                        ' The three-space prefix keeps "Flash Energy" out of this branch. It has a
                        ' letter right after "Flash ", so it reaches the Flash Energy branch
                        ' below.
                        Dim ll As String = l.Substring("Flash   ".Length, l.Length - "Flash   ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:Flash "
                        End If
                    ElseIf l.StartsWith("Flash Energy  ") Then
                        Dim ll As String = l.Substring("Flash Energy  ".Length, l.Length - "Flash Energy  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:FlashEnergy "
                        End If
                    ElseIf l.StartsWith("F Number  ") Then
                        Dim ll As String = l.Substring("F Number  ".Length, l.Length - "F Number  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:FNumber "
                        End If
                    ElseIf l.StartsWith("Focal Length   ") Then
                        ' The three spaces after "Focal Length" keep "Focal Length In 35mm Format"
                        ' from matching here. The longer label is handled by the next branch.
                        Dim ll As String = l.Substring("Focal Length   ".Length, l.Length - "Focal Length   ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:FocalLength "
                        End If
                    ElseIf l.StartsWith("Focal Length In 35mm Format  ") Then
                        Dim ll As String = l.Substring("Focal Length In 35mm Format  ".Length, l.Length - "Focal Length In 35mm Format  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:FocalLengthIn35mmFormat "
                        End If
                    ElseIf l.StartsWith("ISO   ") Then
                        ' "ISO   " needs three spaces right after ISO, so "ISO Speed" skips this
                        ' branch and reaches the one below.
                        Dim ll As String = l.Substring("ISO   ".Length, l.Length - "ISO   ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:ISO "
                        End If
                    ElseIf l.StartsWith("ISO Speed  ") Then
                        Dim ll As String = l.Substring("ISO Speed  ".Length, l.Length - "ISO Speed  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:ISOSpeed "
                        End If
                    ElseIf l.StartsWith("Lens Info  ") Then
                        Dim ll As String = l.Substring("Lens Info  ".Length, l.Length - "Lens Info  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:LensInfo "
                        End If
                    ElseIf l.StartsWith("Lens Make  ") Then
                        Dim ll As String = l.Substring("Lens Make  ".Length, l.Length - "Lens Make  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:LensMake "
                        End If
                    ElseIf l.StartsWith("Lens Model  ") Then
                        Dim ll As String = l.Substring("Lens Model  ".Length, l.Length - "Lens Model  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:LensModel "
                        End If
                    ElseIf l.StartsWith("Light Source  ") Then
                        Dim ll As String = l.Substring("Light Source  ".Length, l.Length - "Light Source  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:LightSource "
                        End If
                    ElseIf l.StartsWith("Make  ") Then
                        ' "Lens Make" starts with "Lens", so it can never match "Make  ". The Lens
                        ' Make branch above takes that line.
                        Dim ll As String = l.Substring("Make  ".Length, l.Length - "Make  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:Make "
                        End If
                    ElseIf l.StartsWith("Max Aperture Value  ") Then
                        Dim ll As String = l.Substring("Max Aperture Value  ".Length, l.Length - "Max Aperture Value  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:MaxApertureValue "
                        End If
                    ElseIf l.StartsWith("Metering Mode  ") Then
                        Dim ll As String = l.Substring("Metering Mode  ".Length, l.Length - "Metering Mode  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:MeteringMode "
                        End If
                    ElseIf l.StartsWith("Camera Model Name  ") Then
                        ' The label in the report differs from the tag name the tool accepts, so
                        ' this line maps "Camera Model Name" to the argument -EXIF:Model.
                        Dim ll As String = l.Substring("Camera Model Name  ".Length, l.Length - "Camera Model Name  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:Model "
                        End If
                    ElseIf l.StartsWith("Saturation  ") Then
                        Dim ll As String = l.Substring("Saturation  ".Length, l.Length - "Saturation  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:Saturation "
                        End If
                    ElseIf l.StartsWith("Scene Capture Type  ") Then
                        Dim ll As String = l.Substring("Scene Capture Type  ".Length, l.Length - "Scene Capture Type  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:SceneCaptureType "
                        End If
                    ElseIf l.StartsWith("Scene Type  ") Then
                        Dim ll As String = l.Substring("Scene Type  ".Length, l.Length - "Scene Type  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:SceneType "
                        End If
                    ElseIf l.StartsWith("Sensing Method  ") Then
                        Dim ll As String = l.Substring("Sensing Method  ".Length, l.Length - "Sensing Method  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:SensingMethod "
                        End If
                    ElseIf l.StartsWith("Sharpness  ") Then
                        Dim ll As String = l.Substring("Sharpness  ".Length, l.Length - "Sharpness  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:Sharpness "
                        End If
                    ElseIf l.StartsWith("Shutter Speed Value  ") Then
                        Dim ll As String = l.Substring("Shutter Speed Value  ".Length, l.Length - "Shutter Speed Value  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:ShutterSpeedValue "
                        End If
                    ElseIf l.StartsWith("Subject Distance  ") Then
                        ' "Subject Distance  " needs two spaces after Distance, so "Subject
                        ' Distance Range" (a single space, then R) falls through to the next
                        ' branch.
                        Dim ll As String = l.Substring("Subject Distance  ".Length, l.Length - "Subject Distance  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:SubjectDistance "
                        End If
                    ElseIf l.StartsWith("Subject Distance Range  ") Then
                        Dim ll As String = l.Substring("Subject Distance Range  ".Length, l.Length - "Subject Distance Range  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:SubjectDistanceRange "
                        End If
                    ElseIf l.StartsWith("White Balance  ") Then
                        Dim ll As String = l.Substring("White Balance  ".Length, l.Length - "White Balance  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:WhiteBalance "
                        End If
                    ElseIf l.StartsWith("Sensitivity Type  ") Then
                        Dim ll As String = l.Substring("Sensitivity Type  ".Length, l.Length - "Sensitivity Type  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:SensitivityType "
                        End If
                    ElseIf l.StartsWith("Subject Area  ") Then
                        Dim ll As String = l.Substring("Subject Area  ".Length, l.Length - "Subject Area  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:SubjectArea "
                        End If
                    ElseIf l.StartsWith("Ambient Temperature  ") Then
                        Dim ll As String = l.Substring("Ambient Temperature  ".Length, l.Length - "Ambient Temperature  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:AmbientTemperature "
                        End If
                    ElseIf l.StartsWith("Humidity  ") Then
                        Dim ll As String = l.Substring("Humidity  ".Length, l.Length - "Humidity  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:Humidity "
                        End If
                    ElseIf l.StartsWith("Pressure  ") Then
                        Dim ll As String = l.Substring("Pressure  ".Length, l.Length - "Pressure  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:Pressure "
                        End If
                    ElseIf l.StartsWith("Water Depth  ") Then
                        Dim ll As String = l.Substring("Water Depth  ".Length, l.Length - "Water Depth  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:WaterDepth "
                        End If
                    ElseIf l.StartsWith("Acceleration  ") Then
                        Dim ll As String = l.Substring("Acceleration  ".Length, l.Length - "Acceleration  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:Acceleration "
                        End If
                    ElseIf l.StartsWith("Camera Elevation Angle  ") Then
                        Dim ll As String = l.Substring("Camera Elevation Angle  ".Length, l.Length - "Camera Elevation Angle  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:CameraElevationAngle "
                        End If
                    ElseIf l.StartsWith("Subject Location  ") Then
                        Dim ll As String = l.Substring("Subject Location  ".Length, l.Length - "Subject Location  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            RetStr = RetStr.TrimEnd & " -EXIF:SubjectLocation "
                        End If
                    ElseIf l.StartsWith("GPS Latitude Ref  ") Then
                        ' Unlike the tag branches above, the two GPS reference branches only set a
                        ' flag and add nothing to RetStr.
                        Dim ll As String = l.Substring("GPS Latitude Ref  ".Length, l.Length - "GPS Latitude Ref  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            HasGPSlref = True
                        End If
                    ElseIf l.StartsWith("GPS Longitude Ref  ") Then
                        Dim ll As String = l.Substring("GPS Longitude Ref  ".Length, l.Length - "GPS Longitude Ref  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            HasGPSlonref = True
                        End If
                    End If
                End If
                ' XMP tags only set flags. They act as sources for the copies after the loop and
                ' are never listed as their own arguments.
                If UseSectionXMP Then
                    ' In the XMP section each match only sets a flag. The XMP value is never
                    ' checked or changed here, and the tool reads it itself when it runs the copy.
                    If l.StartsWith("Creator  ") Then
                        Dim ll As String = l.Substring("Creator  ".Length, l.Length - "Creator  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            HasXMPCreator = True
                        End If
                    ElseIf l.StartsWith("Rights  ") Then
                        Dim ll As String = l.Substring("Rights  ".Length, l.Length - "Rights  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            HasXMPRights = True
                        End If
                    ElseIf l.StartsWith("Title  ") Then
                        ' "Title  " is checked only while the XMP section is on. EXIF's Image
                        ' Title and XP Title lines start with other words and live in the EXIF
                        ' section anyway.
                        Dim ll As String = l.Substring("Title  ".Length, l.Length - "Title  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            HasXMPTitle = True
                        End If
                    ElseIf l.StartsWith("Description  ") Then
                        Dim ll As String = l.Substring("Description  ".Length, l.Length - "Description  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            HasXMPDesc = True
                        End If
                    ElseIf l.StartsWith("Rating  ") Then
                        ' The same "Rating  " label as in EXIF is read here, and the section flag
                        ' decides whether HasRating or HasXMPRating is set. A file with both keeps
                        ' its EXIF value.
                        Dim ll As String = l.Substring("Rating  ".Length, l.Length - "Rating  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            HasXMPRating = True
                        End If
                    ElseIf l.StartsWith("Rating Percent  ") Then
                        Dim ll As String = l.Substring("Rating Percent  ".Length, l.Length - "Rating Percent  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            HasXMPRatingPercent = True
                        End If
                    ElseIf l.StartsWith("Subject  ") Then
                        ' One XMP Subject flag can feed two copies after the loop, one into
                        ' XPSubject and one into XPKeywords.
                        Dim ll As String = l.Substring("Subject  ".Length, l.Length - "Subject  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            HasXMPSubject = True
                        End If
                    ElseIf l.StartsWith("Date Created  ") Then
                        ' "Date Created  " and "Create Date  " are separate XMP labels. Because of
                        ' the word order neither can match the other's prefix.
                        Dim ll As String = l.Substring("Date Created  ".Length, l.Length - "Date Created  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            HasXMPDateCreated = True
                        End If
                    ElseIf l.StartsWith("Create Date  ") Then
                        Dim ll As String = l.Substring("Create Date  ".Length, l.Length - "Create Date  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            HasXMPCreateDate = True
                        End If
                    End If
                End If
                If UseSectionIPTC Then
                    If l.StartsWith("Copyright Notice") Then
                        Dim ll As String = l.Substring("Copyright Notice  ".Length, l.Length - "Copyright Notice  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            HasIPTCCopyrightNotice = True
                        End If
                    ElseIf l.StartsWith("Keywords  ") Then
                        ' "XP Keywords" is an EXIF line and this is the IPTC one. Both end in
                        ' "Keywords", but the section flags keep them from setting each other's
                        ' flag.
                        Dim ll As String = l.Substring("Keywords  ".Length, l.Length - "Keywords  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            HasIPTCKeywords = True
                        End If
                    End If
                End If
                ' Composite tags are values the tool works out from other tags. Here they only
                ' record whether a latitude and a longitude were found.
                If UseSectionComposite Then
                    ' The Composite "GPS Latitude  " prefix needs two spaces, so an EXIF-style
                    ' "GPS Latitude Ref" line would not match it even in this section.
                    If l.StartsWith("GPS Latitude  ") Then
                        Dim ll As String = l.Substring("GPS Latitude  ".Length, l.Length - "GPS Latitude  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            HasGPSlat = True
                        End If
                    ElseIf l.StartsWith("GPS Longitude  ") Then
                        Dim ll As String = l.Substring("GPS Longitude  ".Length, l.Length - "GPS Longitude  ".Length)
                        If ll.Trim().StartsWith(":") Then
                            ll = ll.Trim().Substring(1, ll.Trim().Length - 1)
                        Else
                            ll = ""
                        End If
                        If Not ll.Trim().Length < 1 Then
                            HasGPSlon = True
                        End If
                    End If
                End If
            End While
            ' From here on, copy arguments are added only for EXIF fields that had no value. An
            ' EXIF value that exists is never replaced by an XMP or IPTC one.
            strReader.Dispose()

            ' "-Source>Target" tells the tool to copy the value of Source into Target.
            If HasArtist = False And HasXMPCreator Then
                ' Copies are added after every EXIF argument, in the fixed order of these
                ' statements. A file with EXIF Make and Model lines and an XMP Creator but no EXIF
                ' Artist ends as " -EXIF:Make -EXIF:Model -xmp:Creator>exif:Artist ".
                RetStr = RetStr.TrimEnd & " -xmp:Creator>exif:Artist "
            End If
            If HasCopyright = False And HasXMPRights Then
                RetStr = RetStr.TrimEnd & " -xmp:Rights>exif:Copyright "
            End If
            If HasCopyright = False And HasXMPRights = False And HasIPTCCopyrightNotice Then
                RetStr = RetStr.TrimEnd & " -IPTC:CopyrightNotice>exif:Copyright "
            End If
            If HasImgDesc = False And HasXMPDesc Then
                RetStr = RetStr.TrimEnd & " -XMP:Description>exif:ImageDescription "
            End If

            If HasImgDesc = False And HasXMPDesc Then
                RetStr = RetStr.TrimEnd & " -XMP:Description>exif:ImageDescription "
            End If
            If HasImageTitle = False And HasXMPTitle Then
                ' XMP Title fills ImageTitle only. Its flag does not affect XPTitle, which has no
                ' copy in this list.
                RetStr = RetStr.TrimEnd & " -XMP:Title>exif:ImageTitle "
            End If
            If HasRatingPercent = False And HasXMPRatingPercent Then
                ' RatingPercent is copied on its own test, apart from Rating below. A file can get
                ' one of the two copies, both, or neither.
                RetStr = RetStr.TrimEnd & " -XMP:RatingPercent>exif:RatingPercent "
            End If
            If HasRating = False And HasXMPRating Then
                RetStr = RetStr.TrimEnd & " -XMP:Rating>exif:Rating "
            End If
            ' XMP Subject can fill XPSubject here, and it can also fill XPKeywords further down,
            ' so one XMP value can be written to two EXIF fields.
            If HasXPSubject = False And HasXMPSubject Then
                ' For a file with XMP Subject and no EXIF XPSubject or XPKeywords and no IPTC
                ' Keywords, this line and the XPKeywords copy below both fire, so the subject is
                ' written to two fields.
                RetStr = RetStr.TrimEnd & " -XMP:Subject>exif:XPSubject "
            End If
            ' IPTC Keywords comes before XMP Subject for XPKeywords. XMP Subject is used only when
            ' the file has neither IPTC Keywords nor EXIF XPKeywords.
            If HasXPKeywords = False And HasIPTCKeywords Then
                ' The IPTC copy needs only a missing EXIF XPKeywords. Its condition does not look
                ' at XMP Subject, so IPTC wins when both sources exist.
                RetStr = RetStr.TrimEnd & " -IPTC:Keywords>exif:XPKeywords "
            End If
            If HasXMPSubject And HasXPKeywords = False And HasIPTCKeywords = False Then
                ' These three conditions exclude the IPTC copy above, so at most one argument ever
                ' targets XPKeywords.
                RetStr = RetStr.TrimEnd & " -XMP:Subject>exif:XPKeywords "
            End If

            ' XMP CreateDate comes before XMP DateCreated. DateCreated is used only when the file
            ' has neither EXIF DateTimeOriginal nor XMP CreateDate.
            If HasDTO = False And HasXMPCreateDate Then
                ' XMP CreateDate fills DateTimeOriginal only when EXIF DateTimeOriginal is
                ' missing. EXIF CreateDate has no effect on this choice.
                RetStr = RetStr.TrimEnd & " -XMP:CreateDate>exif:DateTimeOriginal "
            End If
            If HasDTO = False And HasXMPCreateDate = False And HasXMPDateCreated Then
                ' Example: no EXIF DateTimeOriginal, no XMP CreateDate, and an XMP DateCreated
                ' line present. Only this argument is added, so the file still gets exactly one
                ' date argument.
                RetStr = RetStr.TrimEnd & " -XMP:DateCreated>exif:DateTimeOriginal "
            End If

            If DoGPS Then
            End If
        Catch ex As Exception
            ' Any exception while parsing gives an empty result, so a partly built argument list
            ' is never returned.
            RetStr = ""
        End Try
        ' When a value is returned, it either is empty or starts with a space and ends with
        ' exactly one space, so it can be joined directly to other arguments.
        Return RetStr
    End Function


End Class
