' The tests share one display and My.Forms' default instances, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The main window as a test drives it: My.Forms' default RVMain, made anew and left as
''' RVMain_Load leaves it (settings file, cache size, folder list, first image shown), without
''' running RVMain_Load itself, which ends the process on the test runner's command line.
''' </summary>
Public NotInheritable Class Viewer
    Implements IDisposable

    Private Const Members As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
    Public ReadOnly Form As RVMain
    Public ReadOnly Folder As String
    Public ReadOnly IniPath As String

    Public Sub New(ByVal folder As String, ByVal file As String)
        SetDefaultInstance("RVMain", Nothing)
        Form = CType(DefaultInstance("RVMain"), RVMain)
        Me.Folder = folder
        IniPath = Path.Combine(Path.GetDirectoryName(folder), Path.GetFileName(folder) & ".ini")
        Me("ini") = New belronex.ini.Files.IniReader(IniPath)
        Me("CacheImgs") = 40
        Me("CurrentPath") = folder
        Form.Width = 800
        Form.Height = 600
        Form.Nfilename = Path.Combine(folder, file)
        Form.Rescan(folder)
    End Sub

    Private Shared Function Forms() As Object
        Dim MyProject As Type = GetType(RVMain).Assembly.GetType("WelsaLix.My.MyProject")
        Return MyProject.GetProperty("Forms", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing)
    End Function

    ''' <summary>
    ''' My.Forms' default instance of the named form, made when there is none, as RVMeta.Show
    ''' makes it.
    ''' </summary>
    Public Shared Function DefaultInstance(ByVal name As String) As Form
        Dim Instances As Object = Forms()
        Return CType(Instances.GetType().GetProperty(name).GetValue(Instances), Form)
    End Function

    Private Shared Sub SetDefaultInstance(ByVal name As String, ByVal value As Form)
        Dim Instances As Object = Forms()
        Instances.GetType().GetProperty(name).SetValue(Instances, value)
    End Sub

    ''' <summary>
    ''' A private field of the form, or a control of its designer.
    ''' </summary>
    Default Public Property Item(ByVal name As String) As Object
        Get
            Dim Field As FieldInfo = GetType(RVMain).GetField(name, Members)
            If Field IsNot Nothing Then Return Field.GetValue(Form)
            Return GetType(RVMain).GetProperty(name, Members).GetValue(Form)
        End Get
        Set(ByVal value As Object)
            GetType(RVMain).GetField(name, Members).SetValue(Form, value)
        End Set
    End Property

    Public Function [Call](ByVal name As String, ByVal ParamArray args() As Object) As Object
        Return GetType(RVMain).GetMethod(name, Members).Invoke(Form, args)
    End Function

    ''' <summary>
    ''' The name of the file shown.
    ''' </summary>
    Public ReadOnly Property Shown As String
        Get
            Return Path.GetFileName(Form.Nfilename)
        End Get
    End Property

    Public ReadOnly Property Image As Bitmap
        Get
            Return CType(Me("CurrentImage"), Bitmap)
        End Get
    End Property

    ''' <summary>
    ''' A key pressed on the window, as the form raises KeyDown.
    ''' </summary>
    Public Sub Key(ByVal keyData As Keys)
        GetType(Control).GetMethod("OnKeyDown", Members).Invoke(Form, New Object() {New KeyEventArgs(keyData)})
    End Sub

    ''' <summary>
    ''' One notch of the mouse wheel: a negative delta steps forward.
    ''' </summary>
    Public Sub Wheel(ByVal delta As Integer)
        GetType(Control).GetMethod("OnMouseWheel", Members).Invoke(Form, New Object() {New MouseEventArgs(MouseButtons.None, 0, 0, 0, delta)})
    End Sub

    ''' <summary>
    ''' A click on a menu item of the right-click menu.
    ''' </summary>
    Public Sub Click(ByVal item As String)
        CType(Me(item), ToolStripItem).PerformClick()
    End Sub

    ''' <summary>
    ''' Runs BackgroundWorker1, which looks for ExifTool, and waits for its result to be handed on.
    ''' </summary>
    Public Sub FindExifTool()
        Dim Worker As ComponentModel.BackgroundWorker = CType(Me("BackgroundWorker1"), ComponentModel.BackgroundWorker)
        Dim Done As Boolean = False
        AddHandler Worker.RunWorkerCompleted, Sub() Done = True
        Worker.RunWorkerAsync()
        Dim Watch As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        While Not Done AndAlso Watch.ElapsedMilliseconds < 20000
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>
    ''' Shows the window on the display, double-buffered as RVMain_Load sets it (Load itself
    ''' left out), and returns what the display then shows of it.
    ''' </summary>
    Public Function OnScreen() As Bitmap
        GetType(Form).GetEvent("Load").RemoveEventHandler(Form, [Delegate].CreateDelegate(GetType(EventHandler), Form, GetType(RVMain).GetMethod("RVMain_Load", Members)))
        [Call]("SetStyle", ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.DoubleBuffer, True)
        Form.Show()
        Form.Pause(1000)
        Dim Shot As New Bitmap(Form.Width, Form.Height)
        Using g As Graphics = Graphics.FromImage(Shot)
            g.CopyFromScreen(Form.Location, Point.Empty, Form.Size)
        End Using
        Return Shot
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        SetDefaultInstance("RVMeta", Nothing)
        SetDefaultInstance("RVMain", Nothing)
    End Sub
End Class

''' <summary>
''' Answers the modal dialogs that the code under test opens, one answer a dialog in order, as a
''' person would; a timer of the test's own thread looks for them while their modal loop runs.
''' </summary>
Public NotInheritable Class DialogAnswers
    Implements IDisposable

    Private ReadOnly Answers As Queue(Of Action(Of Form))
    Private WithEvents Poll As New Timer()
    Private ReadOnly Dialogs As New List(Of Form)
    ''' <summary>
    ''' The texts of each dialog answered, in order: its controls' texts joined by new lines.
    ''' </summary>
    Public ReadOnly Texts As New List(Of String)

    Public Sub New(ByVal ParamArray answers() As Action(Of Form))
        Me.Answers = New Queue(Of Action(Of Form))(answers)
        Poll.Interval = 150
        Poll.Start()
    End Sub

    Public ReadOnly Property Left As Integer
        Get
            Return Answers.Count
        End Get
    End Property

    Private Sub Poll_Tick(sender As Object, e As EventArgs) Handles Poll.Tick
        For Each Dialog As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If Answers.Count > 0 AndAlso Dialog.Modal AndAlso Dialog.Visible AndAlso Not Dialogs.Contains(Dialog) Then
                Dialogs.Add(Dialog)
                Texts.Add(String.Join(vbLf, AllControls(Dialog).Select(Function(c) c.Text)))
                ' Answered after this tick, so that a dialog the answer opens finds the timer free.
                Dialog.BeginInvoke(Answers.Dequeue(), Dialog)
                Exit For
            End If
        Next
    End Sub

    Public Shared Function AllControls(ByVal parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    ''' <summary>
    ''' Clicks the dialog's button with this text.
    ''' </summary>
    Public Shared Function Press(ByVal buttonText As String) As Action(Of Form)
        Return Sub(dialog) AllControls(dialog).OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = buttonText).PerformClick()
    End Function

    ''' <summary>
    ''' Types a path into a file dialog's name box and presses its Save or Open button.
    ''' </summary>
    Public Shared Function ChooseFile(ByVal fileName As String, ByVal buttonText As String) As Action(Of Form)
        Return Sub(dialog)
                   AllControls(dialog).OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown AndAlso c.GetType() Is GetType(ComboBox)).Text = fileName
                   Press(buttonText)(dialog)
               End Sub
    End Function

    ''' <summary>
    ''' Picks a size preset in Save Image As and presses OK.
    ''' </summary>
    Public Shared Function ChooseSize(ByVal preset As EncodingType) As Action(Of Form)
        Return Sub(dialog)
                   AllControls(dialog).OfType(Of ListBox)().First().SelectedItem = preset
                   Press("OK")(dialog)
               End Sub
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Poll.Dispose()
    End Sub
End Class

''' <summary>
''' Test folders with images made on the spot.
''' </summary>
Public Module TestImages

    ''' <summary>
    ''' A new empty folder under the temporary folder.
    ''' </summary>
    Public Function NewFolder() As String
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "WelsaLix.Tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        Return Folder
    End Function

    ''' <summary>
    ''' An image of one colour, in the format its extension names; a colour with alpha 0 in its
    ''' middle third makes a PNG with transparency.
    ''' </summary>
    Public Function Make(ByVal folder As String, ByVal name As String, ByVal width As Integer, ByVal height As Integer, ByVal colour As Color, Optional ByVal middle As Color = Nothing) As String
        Dim FileName As String = Path.Combine(folder, name)
        Using Picture As New Bitmap(width, height)
            Using g As Graphics = Graphics.FromImage(Picture)
                g.Clear(colour)
                If middle <> Nothing Then
                    g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
                    Using Fill As New SolidBrush(middle)
                        g.FillRectangle(Fill, width \ 3, height \ 3, width \ 3, height \ 3)
                    End Using
                End If
            End Using
            Select Case Path.GetExtension(name).ToLower
                Case ".jpg" : Picture.Save(FileName, Imaging.ImageFormat.Jpeg)
                Case ".gif" : Picture.Save(FileName, Imaging.ImageFormat.Gif)
                Case ".bmp" : Picture.Save(FileName, Imaging.ImageFormat.Bmp)
                Case ".tif" : Picture.Save(FileName, Imaging.ImageFormat.Tiff)
                Case Else : Picture.Save(FileName, Imaging.ImageFormat.Png)
            End Select
        End Using
        Return FileName
    End Function

    ''' <summary>
    ''' Runs ExifTool with these arguments and returns what it prints.
    ''' </summary>
    Public Function ExifTool(ByVal arguments As String) As String
        Dim Info As New Diagnostics.ProcessStartInfo("exiftool", arguments)
        Info.UseShellExecute = False
        Info.RedirectStandardOutput = True
        Using Tool As Diagnostics.Process = Diagnostics.Process.Start(Info)
            Dim Output As String = Tool.StandardOutput.ReadToEnd()
            Tool.WaitForExit()
            Return Output
        End Using
    End Function

    ''' <summary>
    ''' A JPG with an Artist, a date taken, two IPTC keywords and a small ICC profile.
    ''' </summary>
    Public Function MakeTagged(ByVal folder As String, ByVal name As String, ByVal width As Integer, ByVal height As Integer) As String
        Dim FileName As String = Make(folder, name, width, height, Color.SteelBlue)
        ' The smallest profile ExifTool takes: a 128-byte header and one copyright tag.
        Dim Profile(155) As Byte
        Profile(3) = 156
        Profile(8) = 2
        Profile(9) = &H10
        Text.Encoding.ASCII.GetBytes("mntrRGB XYZ ").CopyTo(Profile, 12)
        Text.Encoding.ASCII.GetBytes("acsp").CopyTo(Profile, 36)
        Profile(131) = 1
        Text.Encoding.ASCII.GetBytes("cprt").CopyTo(Profile, 132)
        Profile(139) = 144
        Profile(143) = 12
        Text.Encoding.ASCII.GetBytes("text").CopyTo(Profile, 144)
        Text.Encoding.ASCII.GetBytes("ab").CopyTo(Profile, 152)
        Dim ProfileFile As String = FileName & ".icc"
        File.WriteAllBytes(ProfileFile, Profile)
        ExifTool("-q -overwrite_original -Artist=""Ann Example"" -DateTimeOriginal=""2020:01:02 03:04:05"" -Keywords=cat -Keywords=dog ""-icc_profile<=" & ProfileFile & """ """ & FileName & """")
        File.Delete(ProfileFile)
        Return FileName
    End Function

End Module
