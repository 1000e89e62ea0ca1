' Collects per-file information for the viewer by running the external exiftool on one file and
' rewriting its text report, and by listing and ordering the image files of one folder by
' extension. The exiftool path relies on class state set elsewhere, IsexiftoolAvailable and
' exiftoolPath, and must only run once the tool is known to be available. It also relies on
' FileFormatInfo to turn an extension into display text. Two small lookups answer case-insensitive
' questions about names and extensions. Every extension accepted by IsFreeImageNormal is also
' accepted by the folder listing, which additionally takes further formats for which
' IsFreeImageNormal returns False.
Imports FreeImageAPI
Imports System.Text


Partial Public Class RVMain
    Inherits Form

    ''' <summary>
    ''' Returns exiftool's report for FileName as lines joined by vbNewLine, with noise lines
    ''' removed and the File Name, Directory and File Type lines rewritten. An empty string means
    ''' there is no usable report: the file is over 1 GiB, the tool is unavailable or fails, an
    ''' error line appears, or there is no File Type line.
    ''' </summary>
    Public Function InfoExif(FileName As String, Optional ShowExifToolVer As Boolean = False) As String
        Dim InfoExifIN As String
        Dim InfoExifOut As String = ""
        Dim InjectFN As Boolean
        Dim InjectDIR As Boolean
        Dim InjectExt As Boolean
        Dim LineBufIN As String
        Dim s As IO.StringReader
        Dim ext As String
        Dim Extformated As String

        Dim FileLength As Long
        ' Quotes are stripped because the path is re-quoted for the command line by
        ' DoubleQuoteString, and it is also written verbatim into the rewritten File Name and
        ' Directory lines.
        If FileName.Contains(ControlChars.Quote) = True Then
            FileName = FileName.Replace(ControlChars.Quote, "")
        End If

        ' Files above 1,073,741,824 bytes (1 GiB) are skipped outright. If FileInfo or Length
        ' throws, for example for a missing file, the error is ignored, FileLength stays 0 and the
        ' tool still runs.
        Try
            Dim fi As New IO.FileInfo(FileName)
            With fi
                FileLength = .Length
            End With
            If FileLength > 1073741824L Then
                InfoExif = ""
                Exit Function
            End If
        Catch ex As Exception
        End Try


        ' exiftoolPath is only used once this flag is True, so this check has to stay ahead of
        ' building the process.
        If IsexiftoolAvailable = False Then Return ""

        InfoExifIN = ""
        Try
            Dim r As IO.StreamReader
            Dim myProcessStartInfo As ProcessStartInfo = _
                New ProcessStartInfo(exiftoolPath, " -m -q -groupHeadings " + DoubleQuoteString(FileName))
            myProcessStartInfo.UseShellExecute = False
            myProcessStartInfo.CreateNoWindow = True
            ' UTF-8 decoding keeps non-ASCII tag values and paths intact in the captured text.
            myProcessStartInfo.StandardOutputEncoding = Encoding.UTF8
            myProcessStartInfo.RedirectStandardOutput = True
            Dim myProcess As Process = New Process()
            myProcess.StartInfo = myProcessStartInfo
            myProcess.Start()
            r = myProcess.StandardOutput
            ' The whole output is read before anything is disposed. A failure to start the process
            ' or to read its output leaves InfoExifIN empty, and the checks below turn that into
            ' an empty result.
            InfoExifIN = r.ReadToEnd
            r.Dispose()
            myProcess.Dispose()
        Catch ex As Exception
        End Try
        ' exiftool pads labels to 32 characters before the colon. A report without this File Type
        ' line is treated as having no usable metadata. The replacement lines below reuse the same
        ' padding so the columns stay aligned.
        If InfoExifIN.Contains("File Type                       :") = False Then Return ""
        If InfoExifIN = "" Then Return ""

        Try
            InjectFN = False
            InjectDIR = False
            InjectExt = False

            s = New IO.StringReader(InfoExifIN)
            ' The report is processed line by line into InfoExifOut. An error-type line aborts the
            ' whole result instead of just being filtered out.
            Do While s.Peek() >= 0
                LineBufIN = s.ReadLine
                If LineBufIN Is Nothing Then Continue Do

                ' Long lines are cut: a 1000-character line becomes its first 795 characters plus
                ' six dots, 801 characters in total.
                If LineBufIN.Length > 800 Then LineBufIN = LineBufIN.Substring(0, 795) + "......"
                ' Each of these three prefixes ends the function with an empty string, even if
                ' useful lines were already collected.
                If LineBufIN.StartsWith("Error") Then
                    InfoExif = ""
                    Exit Function
                End If
                If LineBufIN.StartsWith("Unsupported file type") Then
                    InfoExif = ""
                    Exit Function
                End If
                If LineBufIN.StartsWith("File format error") Then
                    InfoExif = ""
                    Exit Function
                End If

                ' Only the first line starting with each label is replaced, using the caller's
                ' full path and its folder. The flags stop any later line with the same prefix
                ' from being replaced.
                If InjectFN = False Then
                    If LineBufIN.StartsWith("File Name") = True Then
                        LineBufIN = "File Name                       : " + FileName
                        InjectFN = True
                    End If
                End If
                If InjectDIR = False Then
                    If LineBufIN.StartsWith("Directory") = True Then
                        LineBufIN = "Directory                       : " + IO.Path.GetDirectoryName(FileName)
                        InjectDIR = True
                    End If
                End If
                ' Extformated is the lowercase extension without its dot; for example,
                ' 'D:\x\a.JPG' gives 'jpg'. It is recomputed on every line until the File Type
                ' line has been handled.
                If InjectExt = False Then
                    Extformated = IO.Path.GetExtension(FileName)
                    Extformated = Extformated.Replace(".", "").ToLower
                    If LineBufIN.StartsWith("File Type    ") = True Then
                        ' The line is rewritten only when FileFormatInfo maps the extension to
                        ' different text. If exiftool's type ends with the extension
                        ' (case-sensitive), the mapped text is shown; otherwise exiftool's own
                        ' type is looked up instead. For a.jpg with 'File Type : JPEG', 'JPEG'
                        ' does not end with 'jpg', so the line becomes FileFormatInfo('JPEG',
                        ' False). If the mapping returns the extension unchanged, the line stays
                        ' as exiftool wrote it.
                        ext = FileFormatInfo(Extformated, WeGotERROR)
                        If ext <> Extformated Then
                            If LineBufIN.EndsWith(Extformated) = True Then
                                LineBufIN = "File Type                       : " + ext
                            Else
                                Dim ToolType As String = Trim(LineBufIN.Replace("File Type                       : ", ""))
                                If ToolType <> Extformated Then
                                    LineBufIN = "File Type                       : " + FileFormatInfo(ToolType, False)
                                End If
                                ToolType = ""
                            End If
                        End If
                        ext = ""
                        ' Set after the first File Type line whether or not it was rewritten, so
                        ' later lines with that prefix pass through untouched.
                        InjectExt = True
                    End If
                End If


                ' These filters drop group headings, placeholder lines for binary or unextracted
                ' data, warnings, and tags exiftool reports as unknown.
                If LineBufIN.Contains("---- ExifTool ----") Then Continue Do
                If LineBufIN.Contains("option to extract") Then Continue Do
                If LineBufIN.Contains("Binary data") Then Continue Do
                If LineBufIN.StartsWith("Error") Then Continue Do
                If LineBufIN.StartsWith("Warning") Then Continue Do
                If LineBufIN.Contains("Children Children") Then Continue Do
                If LineBufIN.Contains("Unknown (") Then Continue Do

                ' Both branches append the line; the flag only decides whether the ExifTool
                ' Version line is dropped.
                If ShowExifToolVer = False Then
                    If LineBufIN.Contains("ExifTool Version") = True Then
                        Continue Do
                    Else
                        InfoExifOut = InfoExifOut & LineBufIN & vbNewLine
                    End If
                Else
                    InfoExifOut = InfoExifOut & LineBufIN & vbNewLine
                End If
            Loop
            s.Dispose()

        Catch ex As Exception
            InfoExifOut = ""
        End Try

        Return InfoExifOut

    End Function

    ''' <summary>
    ''' Lists files directly inside dir_name, not in subfolders, whose lower-cased extension appears
    ''' in the cases below, then orders them with NaturalComparer. A missing folder gives an empty
    ''' list, and files with other extensions or none are ignored.
    ''' </summary>
    Private Function GetSupportedImageFiles(ByVal dir_name As String) As List(Of String)
        Dim SortedFiles As List(Of String)
        Dim FoundFiles As New List(Of String)
        If IO.Directory.Exists(dir_name) = False Then Return FoundFiles

        Dim SortFailed As Boolean
        Dim FoundFile As String

        ' The Contains guard keeps each path at most once in FoundFiles.
        For Each FoundFile In IO.Directory.EnumerateFiles(dir_name, "*", IO.SearchOption.TopDirectoryOnly)
            Select Case IO.Path.GetExtension(FoundFile).ToLower
                Case ".3fr" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".arw" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".bay" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".bmp" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".bmq" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".cap" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".cine" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".cr2" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".crw" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".cs1" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".cut" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".dc2" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".dcr" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".dds" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".dng" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".drf" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".dsc" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".emf" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".erf" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".exif" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".exr" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".fff" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".g3" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".gif" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".hdp" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".ia" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".iff" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".iiq" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".j2c" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".j2k" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".jif" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".jng" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".jp2" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".jpe" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".jpeg" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".jpg" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".jxr" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".k25" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".kc2" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".kdc" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".koala" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".lbm" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".mdc" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".mef" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".mng" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".mos" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".mrw" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".nef" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".nrw" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".orf" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".pbm" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".pcd" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".pcx" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".pef" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".pfm" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".pgm" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".pict" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".png" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".ppm" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".psd" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".ptx" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".pxn" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".qtk" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".raf" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".ras" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".raw" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".rdc" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".rw2" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".rwz" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".sgi" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".sr2" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".srf" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".sti" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".targa" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".tga" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".tif" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".tiff" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".wbmp" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".wdp" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".webp" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".xbm" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
                Case ".xpm" : If Not FoundFiles.Contains(FoundFile) Then FoundFiles.Add(FoundFile)
            End Select
        Next

        ' SortedFiles refers to the same list object as FoundFiles, so both names see the sort
        ' done below.
        SortedFiles = FoundFiles
        SortFailed = False
        Try
            ' Using requires NaturalComparer to be disposable; it is disposed after the sort
            ' whether or not Sort throws.
            Using Comparer As New NaturalComparer
                FoundFiles.Sort(Comparer)
            End Using
        Catch ex As Exception
            SortFailed = True
        End Try

        ' If the comparer threw, the list falls back to the default string Sort, which uses
        ' culture-sensitive comparison instead of the comparer's ordering.
        If Not (FoundFiles.Count = SortedFiles.Count) Or SortFailed Then
            SortedFiles.Sort()
            Return SortedFiles
        End If
        Return FoundFiles
    End Function

    ''' <summary>
    ''' Returns True when any element of Arr, converted with ToString and upper-cased, equals item
    ''' upper-cased, so 'A.JPG' matches 'a.jpg'. An empty list returns False, and the scan stops at
    ''' the first match.
    ''' </summary>
    Public Function ArrayAllreadyGotName(ByVal Arr As ArrayList, ByVal item As String) As Boolean
        Dim Found As Boolean = False
        Dim StartIndex As Integer = 0
        For i As Integer = StartIndex To Arr.Count - 1
            If Arr(i).ToString.ToUpper = item.ToUpper Then
                Found = True
                Exit For
            End If
        Next
        Return Found
    End Function

    ''' <summary>
    ''' 指定された拡張子が高速デコード対象のフォーマットかどうか
    ''' </summary>
    ''' <param name="Extension">拡張子</param>
    ''' <returns></returns>
    ''' <remarks>4k+更新 FastBMP→PictuerBoxの判定。現在はFreeImageのみ</remarks>
    Public Function IsFreeImageNormal(ByVal Extension As String) As Boolean

        ' The dot is added when missing, so 'jpg', '.jpg' and '.JPG' all match the cases below
        ' after ToLower. An empty string becomes '.' and returns False.
        If Extension.StartsWith(".") = False Then Extension = ("." & Extension)

        ' Every extension listed here also appears in GetSupportedImageFiles. Folder entries not
        ' listed here, such as .cr2, .nef, .dng or .emf, fall through to False.
        Select Case Extension.ToLower
            Case ".hdp" : Return True
            Case ".wdp" : Return True
            Case ".jxr" : Return True
            Case ".bmp" : Return True
            Case ".cut" : Return True
            Case ".dds" : Return True

            Case ".exr" : Return True
            Case ".g3" : Return True
            Case ".gif" : Return True
            Case ".iff" : Return True
            Case ".lbm" : Return True
            Case ".j2k" : Return True
            Case ".j2c" : Return True
            Case ".jng" : Return True
            Case ".jp2" : Return True
            Case ".jpeg" : Return True
            Case ".jpg" : Return True '3TV_DCP ok
            Case ".jpe" : Return True
            Case ".jif" : Return True
            Case ".koala" : Return True  'KLI DCP/SC3000
            Case ".mng" : Return True
            Case ".pcd" : Return True '3TV_DCP ok
            Case ".pcx" : Return True
            Case ".pfm" : Return True
            Case ".pict" : Return True '3TV_DCP ok
            Case ".png" : Return True

            Case ".pgm" : Return True '3TV_DCP ok
            Case ".pbm" : Return True '3TV_DCP ok
            Case ".ppm" : Return True
            Case ".psd" : Return True '3TV_DCP ok
            Case ".ras" : Return True '3TV_DCP ok

            Case ".sgi" : Return True
            Case ".targa" : Return True
            Case ".tga" : Return True '3TV_DCP ok
            Case ".tif" : Return True '3TV_DCP ok
            Case ".tiff" : Return True '3TV_DCP ok
            Case ".wbmp" : Return True '3TV_DCP ok
            Case ".webp" : Return True
            Case ".xbm" : Return True '3TV_DCP ok
            Case ".xpm" : Return True
            Case Else : Return False
        End Select
    End Function

End Class
