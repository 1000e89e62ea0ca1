' Builds a short report of which date and keyword metadata a picture file carries. It first looks
' for cached metadata text for the file in the parallel ArrMetainfoFNAME and ArrMetainfo lists,
' and calls InfoExif only when nothing usable is found. It then reads that text line by line and
' tracks the current section from its dashed header lines. It records one FOUND- marker for each
' kind of field seen, plus a deduplicated keyword list. Exceptions are swallowed throughout, so
' the caller always gets a string, which may be empty.
Imports System.IO
Partial Public Class RVMain
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Returns CRLF-separated markers such as FOUND-EXIF-Keywords, each at most once and in
    ''' first-seen order, followed by a CollectedKeywords: line when keywords were gathered. For
    ''' example, the lines '---- EXIF ----', 'XP Keywords : cat; dog', '---- IPTC ----' and
    ''' 'Keywords : dog, bird' give FOUND-EXIF-Keywords, FOUND-IPTC-Keywords and
    ''' CollectedKeywords:cat;dog;bird. Returns an empty string when nothing matches or the metadata
    ''' text is empty.
    ''' </summary>
    Private Function CopyMetaToExifString(ByVal FileNam As String) As String
        ' Metadata text for the file, taken from the cache or from InfoExif, with sections
        ' introduced by lines such as '---- EXIF ----'.
        Dim _MetainfoEXIF As String = String.Empty
        ' Keywords from every source, joined by semicolons in order of first appearance. The
        ' dedupe checks split this same string on semicolons.
        Dim _tmpKeywordListAll As String = String.Empty
        ' Marker lines separated by CRLF. This is the value that gets returned.
        Dim KeywordList As String = String.Empty
        Dim foundTitle As Boolean = False
        Dim foundExif As Boolean = False
        Dim foundIPTC As Boolean = False
        Dim foundXMP As Boolean = False
        Try
            Try
                ' Index i of ArrMetainfo is read as the text for the name at index i of
                ' ArrMetainfoFNAME. The scan does not stop at a non-empty match, so a later
                ' non-empty match for the same name replaces an earlier one, and any exception
                ' here simply ends the search.
                If ArrMetainfoFNAME.Count >= 1 Then
                    For i As Integer = 0 To ArrMetainfoFNAME.Count - 1
                        If ArrMetainfoFNAME(i).ToString = FileNam Then
                            ' An empty cached entry stops the search. If no earlier match was
                            ' taken, the text stays empty and InfoExif is used below.
                            If ArrMetainfo(i).ToString = "" Then
                                Exit For
                            End If
                            Try
                                _MetainfoEXIF = ArrMetainfo(i).ToString
                            Catch ex As Exception
                            End Try
                        End If
                    Next
                End If
            Catch ex As Exception
            End Try

            ' Fallback when the cache has no usable text for this file.
            If _MetainfoEXIF = "" Then
                _MetainfoEXIF = InfoExif(FileNam, False)
            End If
            If _MetainfoEXIF <> "" Then
                Dim sr As New StringReader(_MetainfoEXIF)
                While sr.Peek() >= 0
                    Dim line As String = sr.ReadLine
                    If line IsNot Nothing Then
                        ' Each dashed header sets its own flag and, because it also starts with
                        ' '-', clears the other two, so at most one section flag is on at a time.
                        ' Any other line starting with '-' clears all three, while ordinary lines
                        ' leave the flags as they are.
                        If line.StartsWith("---- EXIF ----") Then
                            foundExif = True
                        ElseIf line.StartsWith("-") Then
                            foundExif = False
                        End If
                        If line.StartsWith("---- IPTC ----") Then
                            foundIPTC = True
                        ElseIf line.StartsWith("-") Then
                            foundIPTC = False
                        End If
                        If line.StartsWith("---- XMP ----") Then
                            foundXMP = True
                        ElseIf line.StartsWith("-") Then
                            foundXMP = False
                        End If

                        ' A Title in the EXIF section counts only when the text after its last
                        ' colon is at least two characters long once trimmed. foundTitle is then
                        ' read by the XMP block below.
                        If foundExif = True Then
                            If line.StartsWith("Title") Then
                                Try
                                    Dim sTMP As String = ""
                                    Dim words As String() = line.Split(New Char() {":"})
                                    sTMP = words.Last
                                    If sTMP.Trim.Length >= 2 Then
                                        foundTitle = True
                                    End If
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                        If foundXMP = True Then
                            Try
                                If foundTitle = False Then
                                    Dim sTMP As String = ""
                                    Dim words As String() = line.Split(New Char() {":"})
                                    sTMP = words.Last
                                    If sTMP.Trim.Length >= 2 Then
                                        If CheckUTF8compatible(sTMP.Trim).Contains("?") = True Then

                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                            End Try
                        End If
                        ' Matched in any section, unlike Date Created. The value is whatever
                        ' follows the last colon, so a keyword that itself contains a colon keeps
                        ' only its tail. The marker needs a trimmed value of two or more
                        ' characters, but the token collection after it runs regardless, so a
                        ' one-character keyword is still collected.
                        If line.StartsWith("XP Keywords") Then
                            Try
                                Dim sTMP As String = ""
                                Dim words As String() = line.Split(New Char() {":"})
                                sTMP = words.Last
                                If sTMP.Trim.Length >= 2 Then
                                    ' Both branches keep each marker to a single appearance. The
                                    ' first marker starts the list without a leading CRLF.
                                    If KeywordList = "" Then
                                        If KeywordList.Contains("FOUND-EXIF-Keywords") = False Then
                                            KeywordList = "FOUND-EXIF-Keywords"
                                        End If
                                    Else
                                        If KeywordList.Contains("FOUND-EXIF-Keywords") = False Then
                                            KeywordList = KeywordList.Trim & vbCrLf & "FOUND-EXIF-Keywords"
                                        End If
                                    End If
                                End If
                                sTMP = words.Last
                                Dim _tmpKeywordList As String = sTMP
                                ' Commas, semicolons and equals signs all separate keywords. For
                                ' example, ' cat; dog' becomes the tokens 'cat' and 'dog' after
                                ' trimming.
                                Dim arrTmpKeywordList As String() = _tmpKeywordList.Split(New Char() {",", ";", "="})
                                For Each sLine In arrTmpKeywordList
                                    ' Dedupe is by whole keyword, so one already in the list is
                                    ' not added again. An empty token is never added.
                                    If sLine.Trim <> "" AndAlso _tmpKeywordListAll.Split(";"c).Contains(sLine.Trim) = False Then
                                        If _tmpKeywordListAll = "" Then
                                            _tmpKeywordListAll = sLine.Trim
                                        Else
                                            _tmpKeywordListAll = _tmpKeywordListAll.Trim & ";" & sLine.Trim
                                        End If
                                    End If
                                Next
                            Catch ex As Exception
                            End Try
                        End If
                        '*****EXIF  Date/Time Original*****

                        If line.StartsWith("Date/Time Original") Then
                            ' Any section is accepted here. Because the split is on colons, a
                            ' value such as 12:30:45 leaves only '45', which still passes the
                            ' two-character test, so the test only asks that something follows the
                            ' last colon.
                            Try
                                Dim sTMP As String = ""
                                Dim words As String() = line.Split(New Char() {":"})
                                sTMP = words.Last
                                If sTMP.Trim.Length >= 2 Then
                                    If KeywordList = "" Then
                                        If KeywordList.Contains("FOUND-EXIF-DateTimeOriginal") = False Then
                                            KeywordList = "FOUND-EXIF-DateTimeOriginal"
                                        End If
                                    Else
                                        If KeywordList.Contains("FOUND-EXIF-DateTimeOriginal") = False Then
                                            KeywordList = KeywordList.Trim & vbCrLf & "FOUND-EXIF-DateTimeOriginal"
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                            End Try
                        End If
                        '*****XMP Date Created*****
                        If foundXMP = True AndAlso line.StartsWith("Date Created") Then
                            ' Honoured only inside the XMP section; the same label elsewhere adds
                            ' no marker.
                            Try
                                Dim sTMP As String = ""
                                Dim words As String() = line.Split(New Char() {":"})
                                sTMP = words.Last
                                If sTMP.Trim.Length >= 2 Then
                                    If KeywordList = "" Then
                                        If KeywordList.Contains("FOUND-XMP-CreateDate") = False Then
                                            KeywordList = "FOUND-XMP-CreateDate"
                                        End If
                                    Else
                                        If KeywordList.Contains("FOUND-XMP-CreateDate") = False Then
                                            KeywordList = KeywordList.Trim & vbCrLf & "FOUND-XMP-CreateDate"
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                            End Try
                        End If
                        '*****IPTC Keywords*****
                        If line.StartsWith("Keywords") Then
                            ' 'XP Keywords' does not start with 'Keywords', so neither label is
                            ' caught by the other's branch. Lines starting with Keywords in any
                            ' section add the IPTC marker, and their tokens go into the same
                            ' deduplicated list as XP Keywords.
                            Try
                                Dim sTMP As String = ""
                                Dim words As String() = line.Split(New Char() {":"})
                                sTMP = words.Last
                                If sTMP.Trim.Length >= 2 Then
                                    If KeywordList = "" Then
                                        If KeywordList.Contains("FOUND-IPTC-Keywords") = False Then
                                            KeywordList = "FOUND-IPTC-Keywords"
                                        End If
                                    Else
                                        If KeywordList.Contains("FOUND-IPTC-Keywords") = False Then
                                            KeywordList = KeywordList.Trim & vbCrLf & "FOUND-IPTC-Keywords"
                                        End If
                                    End If
                                End If
                                sTMP = words.Last
                                Dim _tmpKeywordList As String = sTMP
                                Dim arrTmpKeywordList As String() = _tmpKeywordList.Split(New Char() {",", ";", "="})
                                For Each sLine In arrTmpKeywordList
                                    If sLine.Trim <> "" AndAlso _tmpKeywordListAll.Split(";"c).Contains(sLine.Trim) = False Then
                                        If _tmpKeywordListAll = "" Then
                                            _tmpKeywordListAll = sLine.Trim
                                        Else
                                            _tmpKeywordListAll = _tmpKeywordListAll.Trim & ";" & sLine.Trim
                                        End If
                                    End If
                                Next
                            Catch ex As Exception
                            End Try
                        End If
                        '*****XMP Subject*****
                        If line.StartsWith("Subject") Then
                            ' Subject lines in any section add the XMP marker. Their tokens join
                            ' the shared list, so a keyword already taken from XP Keywords or
                            ' Keywords is not repeated.
                            Try
                                Dim sTMP As String = ""
                                Dim words As String() = line.Split(New Char() {":"})
                                sTMP = words.Last
                                If sTMP.Trim.Length >= 2 Then
                                    If KeywordList = "" Then
                                        If KeywordList.Contains("FOUND-XMP-Keywords") = False Then
                                            KeywordList = "FOUND-XMP-Keywords"
                                        End If
                                    Else
                                        If KeywordList.Contains("FOUND-XMP-Keywords") = False Then
                                            KeywordList = KeywordList.Trim & vbCrLf & "FOUND-XMP-Keywords"
                                        End If
                                    End If
                                End If
                                sTMP = words.Last
                                Dim _tmpKeywordList As String = sTMP
                                Dim arrTmpKeywordList As String() = _tmpKeywordList.Split(New Char() {",", ";", "="})
                                For Each sLine In arrTmpKeywordList
                                    If sLine.Trim <> "" AndAlso _tmpKeywordListAll.Split(";"c).Contains(sLine.Trim) = False Then
                                        If _tmpKeywordListAll = "" Then
                                            _tmpKeywordListAll = sLine.Trim
                                        Else
                                            _tmpKeywordListAll = _tmpKeywordListAll.Trim & ";" & sLine.Trim
                                        End If
                                    End If
                                Next
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                End While
                sr.Dispose()
            End If
            ' Collected keywords are reported only alongside at least one marker; when KeywordList
            ' is empty, the gathered list is dropped. Otherwise the result ends with a line such
            ' as CollectedKeywords:cat;dog;bird.
            If _tmpKeywordListAll <> "" AndAlso KeywordList <> "" Then
                KeywordList = KeywordList.Trim & vbCrLf & "CollectedKeywords:" & _tmpKeywordListAll
            End If

        Catch ex As Exception
        End Try

        ' Trim removes any leading or trailing CRLF. If an exception reaches the outer handler,
        ' the markers gathered up to that point are still returned.
        Return KeywordList.Trim

    End Function
End Class
