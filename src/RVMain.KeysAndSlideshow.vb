Partial Public Class RVMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The keys ShowHelp lists. Any key stops a running slideshow, and keys are ignored while an
    ''' image is loading, as clicks are. Stepping goes through the wheel handler.
    ''' </summary>
    Private Sub RVMain_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If Timer1.Enabled = True Then
            Timer1.Interval = 200
            Timer1.Enabled = False
        End If
        If BusyLoading Then Exit Sub
        Select Case e.KeyCode
            Case Keys.Left, Keys.Up, Keys.PageUp
                RVMain_MouseWheel(Me, New MouseEventArgs(MouseButtons.None, 0, 0, 0, 120))
            Case Keys.Right, Keys.Down, Keys.PageDown
                RVMain_MouseWheel(Me, New MouseEventArgs(MouseButtons.None, 0, 0, 0, -120))
            Case Keys.Escape
                Me.Close()
            Case Keys.Delete
                DeleteFile(Nfilename)
            Case Keys.C
                If e.Control Then CopyToolStripMenuItem_Click(Me, EventArgs.Empty)
            Case Keys.S
                If e.Control Then SaveImageToolStripMenuItem_Click(Me, EventArgs.Empty)
            Case Keys.F2
                ShowHelp()
            Case Keys.F5
                Rescan(CurrentPath)
            Case Keys.F8
                ScreentxtColor = If(ScreentxtColor >= 7, 1, ScreentxtColor + 1)
                Me.Invalidate()
            Case Keys.F12
                If RVMeta.Visible Then
                    RVMeta.Close()
                Else
                    ShowMeta(Nfilename)
                End If
        End Select
    End Sub

    Private Sub SlideshowToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SlideshowToolStripMenuItem.Click
        Timer1.Enabled = True
    End Sub

    ''' <summary>
    ''' One slideshow step: the next image, as the wheel steps forward. At the last image the
    ''' show wraps with Loop on and stops with Loop off.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        If BusyLoading Then Exit Sub
        If Not LoopMode AndAlso ArrDirectoryFNames.IndexOf(Nfilename) = ArrDirectoryFNames.Count - 1 Then
            Timer1.Enabled = False
            Exit Sub
        End If
        ' The wheel handler stops the show as any wheel does, so it is started again at the
        ' designer's interval.
        RVMain_MouseWheel(Me, New MouseEventArgs(MouseButtons.None, 0, 0, 0, -120))
        Timer1.Interval = 7000
        Timer1.Enabled = True
    End Sub

    Private Sub LoopToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LoopToolStripMenuItem.Click
        LoopMode = Not LoopMode
        LoopToolStripMenuItem.Checked = LoopMode
    End Sub

    Private Sub ShowFilenameToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ShowFilenameToolStripMenuItem.Click
        ShowScreenInfo = Not ShowScreenInfo
        ShowFilenameToolStripMenuItem.Checked = ShowScreenInfo
        Me.Invalidate()
    End Sub

End Class
