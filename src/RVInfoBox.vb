''' <summary>
''' A small modal message box: the message's lines and one button with the given text, which
''' closes it with DialogResult.OK.
''' </summary>
Public Class RVInfoBox
    Inherits System.Windows.Forms.Form

    Public Sub New(ByVal message As String, ByVal buttonText As String)
        Dim MessageLabel As New Label()
        Dim CloseButton As New Button()
        ' The message may break its lines with CR alone; the label is given CRLF.
        MessageLabel.Text = message.Replace(vbCrLf, vbCr).Replace(vbCr, vbCrLf)
        MessageLabel.AutoSize = True
        MessageLabel.Location = New Point(15, 15)
        CloseButton.Text = buttonText
        CloseButton.DialogResult = DialogResult.OK
        Me.Controls.AddRange(New Control() {MessageLabel, CloseButton})
        Me.AcceptButton = CloseButton
        Me.CancelButton = CloseButton
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Text = "WelsaLix"
        Dim TextSize As Size = MessageLabel.PreferredSize
        CloseButton.SetBounds(15 + Math.Max(0, TextSize.Width - 75), TextSize.Height + 30, 75, 25)
        Me.ClientSize = New Size(Math.Max(TextSize.Width, 75) + 30, TextSize.Height + 70)
    End Sub
End Class
