Namespace belronex.ini.Files

    ''' <summary>
    ''' A plain text INI file: "[Section]" lines, each followed by its "Key=Value" lines. Every read
    ''' looks at the file as it is now, and every write rewrites it at once, creating it when it is
    ''' missing. Sections and keys are matched without regard to case.
    ''' </summary>
    Public Class IniReader
        Private ReadOnly FileName As String

        Public Sub New(ByVal file As String)
            FileName = file
        End Sub

        ''' <summary>
        ''' The text after the "=", trimmed, or defVal when the key is missing.
        ''' </summary>
        Public Function ReadString(ByVal section As String, ByVal key As String, Optional ByVal defVal As String = "") As String
            Dim Lines As List(Of String) = ReadLines()
            Dim Index As Integer = FindKey(Lines, section, key)
            If Index < 0 Then Return defVal
            Return Lines(Index).Substring(Lines(Index).IndexOf("="c) + 1).Trim
        End Function

        ''' <summary>
        ''' A signed whole number, or defVal when the key is missing or holds no number.
        ''' </summary>
        Public Function ReadInteger(ByVal section As String, ByVal key As String, Optional ByVal defVal As Integer = 0) As Integer
            Dim Value As Integer
            If Integer.TryParse(ReadString(section, key), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, Value) Then Return Value
            Return defVal
        End Function

        ''' <summary>
        ''' True or False, or defVal when the key is missing or holds neither.
        ''' </summary>
        Public Function ReadBoolean(ByVal section As String, ByVal key As String, Optional ByVal defVal As Boolean = False) As Boolean
            Dim Value As Boolean
            If Boolean.TryParse(ReadString(section, key), Value) Then Return Value
            Return defVal
        End Function

        Public Sub Write(ByVal section As String, ByVal key As String, ByVal value As String)
            Dim Lines As List(Of String) = ReadLines()
            Dim Index As Integer = FindKey(Lines, section, key)
            If Index < 0 Then
                ' A new key goes right under its section's heading, which is added at the end
                ' when the file has none.
                Index = Lines.FindIndex(Function(l) l.Trim.Equals("[" & section & "]", StringComparison.OrdinalIgnoreCase))
                If Index < 0 Then
                    Lines.Add("[" & section & "]")
                    Index = Lines.Count - 1
                End If
                Index += 1
                Lines.Insert(Index, "")
            End If
            Lines(Index) = key & "=" & value
            IO.File.WriteAllLines(FileName, Lines)
        End Sub

        Public Sub Write(ByVal section As String, ByVal key As String, ByVal value As Integer)
            Write(section, key, value.ToString(Globalization.CultureInfo.InvariantCulture))
        End Sub

        Public Sub Write(ByVal section As String, ByVal key As String, ByVal value As Boolean)
            Write(section, key, value.ToString)
        End Sub

        Private Function ReadLines() As List(Of String)
            If Not IO.File.Exists(FileName) Then Return New List(Of String)
            Return New List(Of String)(IO.File.ReadAllLines(FileName))
        End Function

        ''' <summary>
        ''' The index of the key's line inside the section, or -1.
        ''' </summary>
        Private Function FindKey(ByVal Lines As List(Of String), ByVal section As String, ByVal key As String) As Integer
            Dim InSection As Boolean = False
            For i As Integer = 0 To Lines.Count - 1
                Dim Line As String = Lines(i).Trim
                If Line.StartsWith("[") AndAlso Line.EndsWith("]") Then
                    InSection = Line.Substring(1, Line.Length - 2).Trim.Equals(section, StringComparison.OrdinalIgnoreCase)
                ElseIf InSection AndAlso Line.Contains("=") Then
                    If Line.Substring(0, Line.IndexOf("="c)).Trim.Equals(key, StringComparison.OrdinalIgnoreCase) Then Return i
                End If
            Next
            Return -1
        End Function
    End Class

End Namespace
