Partial Public Class RVMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Looks for ExifTool beside the program, then on the PATH, and asks each candidate for its
    ''' version; the first that answers with one becomes exiftoolPath.
    ''' </summary>
    Private Function CheckForExifTool() As Boolean
        Dim Folders As New List(Of String) From {GetApplicationPath()}
        Folders.AddRange(Environment.GetEnvironmentVariable("PATH").Split(System.IO.Path.PathSeparator))
        For Each Folder As String In Folders
            For Each ToolName As String In {"exiftool.exe", "exiftool"}
                Try
                    Dim Candidate As String = System.IO.Path.Combine(Folder, ToolName)
                    If Not System.IO.File.Exists(Candidate) Then Continue For
                    Dim psi As New ProcessStartInfo(Candidate, "-ver")
                    psi.UseShellExecute = False
                    psi.CreateNoWindow = True
                    psi.RedirectStandardOutput = True
                    Using p As Process = Process.Start(psi)
                        Dim Version As String = p.StandardOutput.ReadToEnd().Trim
                        p.WaitForExit()
                        Dim Number As Double
                        If Double.TryParse(Version, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, Number) Then
                            exiftoolPath = Candidate
                            ExifToolVersion = Version
                            Return True
                        End If
                    End Using
                Catch ex As Exception
                End Try
            Next
        Next
        Return False
    End Function

    Private Sub BackgroundWorker1_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        IsexiftoolAvailable = e.Error Is Nothing AndAlso Not e.Cancelled AndAlso CBool(e.Result)
    End Sub

    ''' <summary>
    ''' Text without any double quote, wrapped in one pair of them, for a command line argument.
    ''' </summary>
    Public Function DoubleQuoteString(ByVal Text As String) As String
        Return ControlChars.Quote & Text.Replace(ControlChars.Quote, "") & ControlChars.Quote
    End Function

    ''' <summary>
    ''' Text after a round trip through UTF-8, with whatever UTF-8 cannot hold turned into "?".
    ''' </summary>
    Public Function CheckUTF8compatible(ByVal Text As String) As String
        Dim Utf8 As System.Text.Encoding = System.Text.Encoding.GetEncoding("utf-8", New System.Text.EncoderReplacementFallback("?"), New System.Text.DecoderReplacementFallback("?"))
        Return Utf8.GetString(Utf8.GetBytes(Text))
    End Function

    ''' <summary>
    ''' A file name, without its folder, that no file in Folder has yet: Name and Extension, or
    ''' Name(1), Name(2) and so on before Extension.
    ''' </summary>
    Public Function GetAvailableFileName(ByVal Folder As String, ByVal Name As String, ByVal Extension As String) As String
        Dim Candidate As String = Name & Extension
        Dim Number As Integer = 0
        While System.IO.File.Exists(System.IO.Path.Combine(Folder, Candidate))
            Number += 1
            Candidate = Name & "(" & Number.ToString & ")" & Extension
        End While
        Return Candidate
    End Function

    ''' <summary>
    ''' Copies all of Source's tags with ExifTool into a new MIE file at SideCar; True when that
    ''' file exists afterwards.
    ''' </summary>
    Public Function MakeSideCarFile(ByVal Source As String, ByVal SideCar As String) As Boolean
        Try
            Dim psi As New ProcessStartInfo(exiftoolPath, " -m -q -TagsFromFile " & DoubleQuoteString(Source) & " -all:all -icc_profile " & DoubleQuoteString(SideCar))
            psi.UseShellExecute = False
            psi.CreateNoWindow = True
            Using p As Process = Process.Start(psi)
                p.WaitForExit(10000)
            End Using
        Catch ex As Exception
        End Try
        Return System.IO.File.Exists(SideCar)
    End Function

End Class
