''' <summary>
''' The size presets of Save Image As: the bound, in pixels, that the saved image is scaled to
''' fit; ScreenPixels is the primary screen's size and SizeNoResPixels keeps the image's own.
''' </summary>
Public Enum EncodingType
    Size600X600Pixels
    Size800X800Pixels
    Size1024X1024Pixels
    Size1400X1400Pixels
    Size2000X2000Pixels
    Size4096X4096Pixels
    Size6000X6000Pixels
    ScreenPixels
    SizeNoResPixels
End Enum

''' <summary>
''' The dialog of Save Image As: the standard save dialog for the file's name and format, then a
''' small choice of the size preset. Cancel at either step cancels the whole dialog.
''' </summary>
Public Class SaveFileDialogWithEncoding
    Public Property FileName As String = ""
    Public Property DefaultExt As String = ""
    Public Property Filter As String = ""
    Public Property EncodingType As EncodingType = EncodingType.Size1024X1024Pixels

    Public Function ShowDialog() As DialogResult
        Using FileDialog As New SaveFileDialog()
            FileDialog.InitialDirectory = IO.Path.GetDirectoryName(FileName)
            FileDialog.FileName = IO.Path.GetFileName(FileName)
            FileDialog.DefaultExt = DefaultExt
            FileDialog.Filter = Filter
            If FileDialog.ShowDialog() <> DialogResult.OK Then Return DialogResult.Cancel
            FileName = FileDialog.FileName
        End Using

        Using SizeChoice As New Form()
            Dim Sizes As New ListBox()
            Dim OkButton As New Button()
            Dim CancelButton As New Button()
            For Each Preset As EncodingType In [Enum].GetValues(GetType(EncodingType))
                Sizes.Items.Add(Preset)
            Next
            Sizes.SelectedItem = EncodingType
            Sizes.SetBounds(10, 10, 240, 170)
            OkButton.Text = "OK"
            OkButton.DialogResult = DialogResult.OK
            OkButton.SetBounds(90, 190, 75, 25)
            CancelButton.Text = "Cancel"
            CancelButton.DialogResult = DialogResult.Cancel
            CancelButton.SetBounds(175, 190, 75, 25)
            SizeChoice.Controls.AddRange(New Control() {Sizes, OkButton, CancelButton})
            SizeChoice.AcceptButton = OkButton
            SizeChoice.CancelButton = CancelButton
            SizeChoice.ClientSize = New Size(260, 225)
            SizeChoice.FormBorderStyle = FormBorderStyle.FixedDialog
            SizeChoice.MaximizeBox = False
            SizeChoice.MinimizeBox = False
            SizeChoice.StartPosition = FormStartPosition.CenterScreen
            SizeChoice.Text = "Save Image As - Size"
            If SizeChoice.ShowDialog() <> DialogResult.OK OrElse Sizes.SelectedItem Is Nothing Then Return DialogResult.Cancel
            EncodingType = CType(Sizes.SelectedItem, EncodingType)
        End Using
        Return DialogResult.OK
    End Function
End Class
