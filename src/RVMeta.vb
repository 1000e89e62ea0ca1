''' <summary>
''' The metadata window: RVMain.Metainfo, read-only, in a fixed-width font so that ExifTool's
''' columns line up, sized to its text but never beyond the screen's working area.
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class RVMeta
    Inherits System.Windows.Forms.Form

    Friend WithEvents MetaText As System.Windows.Forms.TextBox

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.MetaText = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'MetaText
        '
        Me.MetaText.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MetaText.Font = New System.Drawing.Font(System.Drawing.FontFamily.GenericMonospace, 9.0!)
        Me.MetaText.Multiline = True
        Me.MetaText.Name = "MetaText"
        Me.MetaText.ReadOnly = True
        Me.MetaText.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.MetaText.WordWrap = False
        '
        'RVMeta
        '
        Me.Controls.Add(Me.MetaText)
        Me.KeyPreview = True
        Me.Name = "RVMeta"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "WelsaLix - Metadata"
        Me.ResumeLayout(False)
    End Sub

    Private Sub RVMeta_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        ' Metainfo joins its lines with CRLF, CR or LF; the text box is given CRLF throughout.
        MetaText.Text = RVMain.Metainfo.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(vbLf, vbCrLf)
        MetaText.Select(0, 0)
        Dim TextWidth As Integer = TextRenderer.MeasureText(MetaText.Text, MetaText.Font).Width
        Dim TextHeight As Integer = MetaText.Lines.Length * MetaText.Font.Height
        Dim Area As Rectangle = Screen.PrimaryScreen.WorkingArea
        Me.ClientSize = New Size(Math.Min(TextWidth + 40, Area.Width - 40), Math.Min(TextHeight + 40, Area.Height - 40))
    End Sub

    ''' <summary>
    ''' F12 toggles the window: pressed here, where the focus is once it is shown, it closes it.
    ''' </summary>
    Private Sub RVMeta_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.F12 Then Me.Close()
    End Sub
End Class
