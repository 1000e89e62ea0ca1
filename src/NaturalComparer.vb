''' <summary>
''' Orders paths by file name the way a person counts: runs of digits compare by their value, so
''' "img2" comes before "img10"; letters compare without regard to case.
''' </summary>
Public Class NaturalComparer
    Implements IComparer(Of String), IDisposable

    Public Function Compare(ByVal x As String, ByVal y As String) As Integer Implements IComparer(Of String).Compare
        Dim NameX As String = IO.Path.GetFileName(x)
        Dim NameY As String = IO.Path.GetFileName(y)
        Dim i As Integer = 0
        Dim j As Integer = 0
        While i < NameX.Length AndAlso j < NameY.Length
            Dim Result As Integer
            If Char.IsDigit(NameX(i)) AndAlso Char.IsDigit(NameY(j)) Then
                Dim StartX As Integer = i
                Dim StartY As Integer = j
                While i < NameX.Length AndAlso Char.IsDigit(NameX(i))
                    i += 1
                End While
                While j < NameY.Length AndAlso Char.IsDigit(NameY(j))
                    j += 1
                End While
                ' Without leading zeros, the longer run of digits is the larger number; runs of
                ' one length compare digit by digit.
                Dim NumberX As String = NameX.Substring(StartX, i - StartX).TrimStart("0"c)
                Dim NumberY As String = NameY.Substring(StartY, j - StartY).TrimStart("0"c)
                Result = NumberX.Length.CompareTo(NumberY.Length)
                If Result = 0 Then Result = String.CompareOrdinal(NumberX, NumberY)
            Else
                Result = Char.ToUpperInvariant(NameX(i)).CompareTo(Char.ToUpperInvariant(NameY(j)))
                i += 1
                j += 1
            End If
            If Result <> 0 Then Return Result
        End While
        ' A name that is the start of the other comes first; names that differ only in case or
        ' leading zeros keep a fixed order.
        If NameX.Length - i <> NameY.Length - j Then Return (NameX.Length - i).CompareTo(NameY.Length - j)
        Return String.CompareOrdinal(x, y)
    End Function

    ''' <summary>
    ''' The comparer holds nothing to release; it is disposable so that it can serve in a Using.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
