' Starts the image viewer and handles its mouse input. RVMain_Load finds or creates the ini
' settings file, checks that the FreeImage libraries are present, and reads saved options into
' fields and menu checks. It then picks the file to show from the command line or a file dialog,
' lists the supported images in that folder and calls Go. BusyLoading is set before each Go call,
' and every mouse handler returns early while it is set. The wheel handlers step through
' ArrDirectoryFNames relative to Nfilename, and FormClosing writes changed options back to the
' same ini.
Imports WelsaLix.belronex.ini.Files
Imports FreeImageAPI

Partial Public Class RVMain
    Inherits System.Windows.Forms.Form

    ' app_startup
    Private Sub RVMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' get our ini

        Try

            ' AppName becomes both the ini file name and the per-user folder name, so it is taken
            ' from the product name, or from the executable name when that is blank.
            Dim AppName As String = ""
            ' We will create the directory where the ini file is.
            Dim CompanyFolder As String = "Galvania"

            ' A product name of only spaces counts as blank, because of the Trim.
            If Application.ProductName.Trim = "" Then
                Dim fiEXE As New System.IO.FileInfo(Application.ExecutablePath)
                ' Without a product name, the executable name minus its extension is used. For
                ' example, "WelsaLix.exe" gives "WelsaLix".
                AppName = System.IO.Path.Combine(fiEXE.Name.Substring(0, fiEXE.Name.Length - fiEXE.Extension.Length).Trim)
            Else
                AppName = Application.ProductName.Trim
            End If

            ' Characters not allowed in paths are removed so that AppName can be combined into
            ' folder and file paths below.
            For Each InvalidChar As Char In System.IO.Path.GetInvalidPathChars()
                AppName = AppName.Replace(InvalidChar, "")
            Next

            Dim IniFileName As String = AppName & ".ini"
            ' With a debugger attached a separate file is used, so a "WelsaLix" build run in the
            ' debugger reads and writes "WelsaLix-Debug.ini" and leaves the normal settings alone.
            If Debugger.IsAttached Then IniFileName = AppName & "-Debug.ini"

            ' A settings file beside the executable is opened as ini. Only when there is none is
            ' the per-user folder under LocalApplicationData built, created and used instead.
            If Not System.IO.File.Exists(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Application.ExecutablePath), IniFileName)) Then

                ' The per-user path is LocalApplicationData, then the company folder, then
                ' AppName.
                Dim AppFolder As String = System.IO.Path.Combine(CompanyFolder, AppName)
                Dim iniPath As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), AppFolder)
                If iniPath <> "" Then
                    Dim iniDir As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(iniPath)
                    ' CreateDirectory also creates any missing parent folders, so both levels are
                    ' made in one call.
                    If iniDir.Exists = False Then System.IO.Directory.CreateDirectory(iniPath)
                    CurrIni = System.IO.Path.Combine(iniPath, IniFileName)
                Else
                    CurrIni = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Application.ExecutablePath), IniFileName)
                End If

            Else
                CurrIni = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Application.ExecutablePath), IniFileName)
            End If
            ' Any exception in this block is swallowed, so ini may not be assigned when later
            ' blocks read from it. Those reads sit inside their own Try blocks.
            ini = New IniReader(CurrIni)

        Catch ex As Exception

        End Try

        'get our scale factor

        Try
            ' Automatic form scaling is turned off. The factor from GetScaleFactor is applied by
            ' hand to the menu font further down.
            AutoScaleMode = Windows.Forms.AutoScaleMode.None
            CurrScaleFactor = GetScaleFactor(1.0F)

        Catch ex As Exception

        End Try

        ' The mouse handlers ignore clicks and wheel input while this flag is set.
        BusyLoading = True

        Dim screenSize As System.Drawing.Rectangle = System.Windows.Forms.Screen.PrimaryScreen.Bounds

        ScreenPixelsW = screenSize.Width.ToString
        ScreenPixelsH = screenSize.Height.ToString
        ' A 1920 by 1080 primary screen gives "Size1920X1080Pixels", the same shape as the
        ' "SizeNoResPixels" default read for SaveSize.
        EncScreenPixels = "Size" & ScreenPixelsW & "X" & ScreenPixelsH & "Pixels"

        Try
            ' Command() holds everything after the executable name, so the file dialog opens at
            ' once when the program is started with no arguments.
            If Command() = "" Then OpenFiledlg()
        Catch ex As Exception

        End Try
        ' StartTime is taken only under a debugger and is paired with the elapsed-time step after
        ' the folder scan.
        If System.Diagnostics.Debugger.IsAttached Then StartTime = My.Computer.Clock.TickCount

        Try
            Dim AppPath As String = GetApplicationPath()
            ' The following code should never happen in Release mode but better save then sorry.
            ' This should not be here since it will bloat the start up time. 
            If Not System.IO.File.Exists(System.IO.Path.Combine(AppPath, "FreeImage.dll")) Then
                ' End stops the program at once, so a viewer without its imaging library never
                ' reaches the settings or the file loading.
                MsgBox("FreeImage.dll seems to be missing. Aborting.", CType(MsgBoxStyle.Exclamation + _
       MsgBoxStyle.OkOnly, MsgBoxStyle), Nothing)
                End
            End If
            If Not System.IO.File.Exists(System.IO.Path.Combine(AppPath, "FreeImageNET.dll")) Then
                MsgBox("FreeImageNET.dll seems to be missing. Aborting.", CType(MsgBoxStyle.Exclamation + _
       MsgBoxStyle.OkOnly, MsgBoxStyle), Nothing)
                End
            End If

            ' Retrieves the version of the FreeImage library.
            FreeImageVersion = FreeImage.GetVersion().ToString()
            AppPath = ""

        Catch ex As Exception

        End Try

        ' Double buffering, with all painting done in WM_PAINT by the form itself, avoids flicker
        ' when large images are redrawn.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.DoubleBuffer, True)

        Try
            ' The hex literal is the Integer -16777216, which is opaque black in ARGB, so a
            ' missing key gives a black background.
            BackColor = Color.FromArgb(ini.ReadInteger("Settings", "BColor", &HFF000000))
            ScreentxtColor = ini.ReadInteger("Settings", "Scolor", 1)
            AlphaTransparent = ini.ReadBoolean("Settings", "PNGAlphaW", True)
            AlphaTransparentToolStripMenuItem.Checked = AlphaTransparent
            LoopMode = ini.ReadBoolean("Settings", "Loop", True)
            LoopToolStripMenuItem.Checked = LoopMode

            ShowScreenInfo = ini.ReadBoolean("Settings", "ShowFileinfo", True)
            ShowFilenameToolStripMenuItem.Checked = ShowScreenInfo

            ZoomAllRequest = ini.ReadBoolean("Settings", "Zoom", False)
            ZoomToolStripMenuItem.Checked = ZoomAllRequest

            SaveSize = ini.ReadString("Settings", "Ssize", "SizeNoResPixels")

            FullScrMode = ini.ReadBoolean("Settings", "FullScr", False)
            FullScrToolStripMenuItem.Checked = FullScrMode
            ' Full screen mode covers the whole primary screen. Otherwise the working area is
            ' used, which leaves out the taskbar. In both cases the window is placed at the
            ' top-left corner.
            If FullScrMode Then
                Me.Width = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width
                Me.Height = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height
            Else
                Me.Width = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width
                Me.Height = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height
            End If
            Me.Left = 0
            Me.Top = 0
        Catch ex As Exception

        End Try

        Try
            ' Each argument is split at its first "=", so "a=b=c" gives key "a" and value "b=c".
            ' Only the key is tested as a file. The first existing file becomes Nfilename and ends
            ' the loop, and each argument before it that is not a file opens the dialog again.
            For Each sArgument As String In My.Application.CommandLineArgs

                Dim iEqPos As Integer = sArgument.IndexOf("=")
                Dim sKey As String
                Dim sValue As String
                If (iEqPos < 0) Then
                    sKey = sArgument
                    sValue = ""
                Else
                    sKey = sArgument.Substring(0, iEqPos)
                    sValue = sArgument.Substring(iEqPos + 1)
                End If
                Try
                    If System.IO.File.Exists(sKey) Then
                        Nfilename = sKey
                        Exit For
                    Else : OpenFiledlg()
                    End If
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception

        End Try



        Try
            ' An empty or invalid Nfilename, such as one left after a cancelled dialog, makes
            ' GetParent throw, and the program stops here with a message.
            CurrentPath = System.IO.Directory.GetParent(Nfilename).ToString()
        Catch eax As Exception
            MsgBox("Useless path given!", CType(MsgBoxStyle.Exclamation + _
        MsgBoxStyle.OkOnly, MsgBoxStyle), "WelsaLix Aborting.")
            End
        End Try

        ' The extension is lowercased first, so "Photo.JPG" is tested as ".jpg". The two empty
        ' branches only accept a RAW or normal FreeImage type, and any other extension ends the
        ' program.
        If IsFreeImageRAW(System.IO.Path.GetExtension(Nfilename.ToLower)) Then
        ElseIf IsFreeImageNormal(System.IO.Path.GetExtension(Nfilename.ToLower)) Then
        Else : End
        End If
        ' RunWorkerAsync throws if the worker is already running, so it is started only this once,
        ' here.
        Me.BackgroundWorker1.RunWorkerAsync()
        Try
            ' The 128-pixel splash is chosen for windows at least 1920 pixels wide and the
            ' 64-pixel one otherwise. Show and Refresh paint it before the folder scan, which may
            ' be slow.
            If Me.Width >= 1920 Then
                CurrentImage = My.Resources.GarletraV128
            Else
                CurrentImage = My.Resources.GarletraV64
            End If
            ShowSplash = True
            Me.Show()
            Me.Refresh()
        Catch e2 As Exception
        End Try

        Try
            ' The folder listing is appended to ArrDirectoryFNames, and the wheel handlers step
            ' through it in this order. NoImage then replaces the splash before Go loads the real
            ' file.
            ArrDirectoryFNames.AddRange(GetSupportedImageFiles(CurrentPath))
            CurrentImage = NoImage
        Catch e3 As Exception

        End Try

        ' This is the elapsed tick count since StartTime. It is computed only when a debugger is
        ' attached.
        If System.Diagnostics.Debugger.IsAttached Then Dim total As Int32 = My.Computer.Clock.TickCount - StartTime

        ' The point size scales with CurrScaleFactor, so a factor of 1.5 gives a 13.5-point
        ' Tahoma.
        Dim MenuFont As New Font("Tahoma", 9 * CurrScaleFactor, FontStyle.Regular, GraphicsUnit.Point)

        ContextMenuStrip1.Font = MenuFont
        Me.Font = MenuFont

        ' Dividing bytes by 1048576 gives megabytes. A 16 GiB machine reports 16384, which is
        ' above 16000, so 60 images are cached. An 8 GiB machine gives 8192, so 50 are cached, and
        ' smaller machines get 40.
        Dim MemoryMB = CType(My.Computer.Info.TotalPhysicalMemory / 1048576, Integer)
        ' create cached images
        If MemoryMB > 16000 Then
            CacheImgs = 60
        ElseIf MemoryMB > 8000 Then
            CacheImgs = 50
        Else
            CacheImgs = 40
        End If

        Go()

        Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' Each option is written only when it differs from the stored value, read with the default
    ''' RVMain_Load uses, so an unchanged settings file is not rewritten.
    ''' </summary>
    Private Sub RVMain_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' save our profiles
        If ini.ReadBoolean("Settings", "PNGAlphaW", True) <> AlphaTransparent Then ini.Write("Settings", "PNGAlphaW", AlphaTransparent)
        ' The stored value is read here without an explicit default before it is compared with the
        ' current one.
        If ini.ReadBoolean("Settings", "FullScr") <> FullScrMode Then ini.Write("Settings", "FullScr", FullScrMode)
        If ini.ReadBoolean("Settings", "Loop", True) <> LoopMode Then ini.Write("Settings", "Loop", LoopMode)
        If ini.ReadBoolean("Settings", "ShowFileinfo", True) <> ShowScreenInfo Then ini.Write("Settings", "ShowFileinfo", ShowScreenInfo)
        If ini.ReadBoolean("Settings", "Zoom") <> ZoomAllRequest Then ini.Write("Settings", "Zoom", ZoomAllRequest)
        If ini.ReadString("Settings", "Ssize") <> SaveSize Then ini.Write("Settings", "Ssize", SaveSize)
        If ini.ReadInteger("Settings", "Scolor") <> ScreentxtColor Then ini.Write("Settings", "Scolor", ScreentxtColor)
        ' CurrentPath is the folder of the file opened at startup, and it is saved as OpenPath.
        If ini.ReadString("Settings", "OpenPath") <> CurrentPath Then ini.Write("Settings", "OpenPath", CurrentPath)
    End Sub

    ''' <summary>
    ''' This one handler serves focus events from both the picture and the form.
    ''' </summary>
    Private Sub PicAnimate_GotFocus(sender As Object, e As System.EventArgs) Handles PicAnimate.GotFocus, Me.GotFocus
        Try
            ' Focus returning to the picture or the window closes RVMeta. Any failure there is ignored.
            RVMeta.Close()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Any click stops Timer1 and resets its interval to 200, even while loading, because this runs
    ''' before the BusyLoading check. A right click then shows the context menu at the mouse
    ''' position.
    ''' </summary>
    Private Sub PicAnimate_MouseClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles PicAnimate.MouseClick
        If Timer1.Enabled = True Then
            Timer1.Interval = 200
            Timer1.Enabled = False
        End If
        If BusyLoading Then Exit Sub
        If e.Button = Windows.Forms.MouseButtons.Right Then ContextMenuStrip1.Show(Me, New Point(Control.MousePosition.X, Control.MousePosition.Y))
    End Sub

    ''' <summary>
    ''' This mirrors the picture click handler for clicks on the form outside the picture.
    ''' </summary>
    Private Sub RVMain_MouseClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseClick
        If Timer1.Enabled = True Then
            Timer1.Interval = 200
            Timer1.Enabled = False
        End If
        If BusyLoading Then Exit Sub
        If e.Button = Windows.Forms.MouseButtons.Right Then ContextMenuStrip1.Show(Me, New Point(Control.MousePosition.X, Control.MousePosition.Y))
    End Sub

    ''' <summary>
    ''' Any wheel turn stops Timer1 before the busy check, in the same way as a click.
    ''' </summary>
    Private Sub PicAnimate_MouseWheel(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles PicAnimate.MouseWheel
        If Timer1.Enabled = True Then
            Timer1.Interval = 200
            Timer1.Enabled = False
        End If
        If BusyLoading Then Exit Sub
        Dim FoundCurrent As Boolean
        Dim FileCount As Integer = 0
        ContextMenuStrip1.Hide()
        Try
            ' If the list cannot be read, FileCount stays 0 and the next check leaves the handler.
            FileCount = ArrDirectoryFNames.Count
        Catch exa As Exception

        End Try

        ' With one file or none there is nothing to step to.
        If FileCount <= 1 Then Exit Sub
        FoundCurrent = False
        ' Wheel up scans from the end of the list toward the start, so it moves to the previous
        ' entry. With [a, b, c] and b shown, index 2 does not match, index 1 matches, and index 0
        ' loads a. With a shown and LoopMode on, it wraps to c. With LoopMode off, a is matched at
        ' index 0 and the loop ends without loading anything.
        If e.Delta > 0 Then
            'if busy can't go but if we didn't load .ToArray yet then no
            If Not BusyLoading And FileCount >= 2 Then
                For c As Integer = FileCount - 1 To 0 Step -1

                    If FoundCurrent Then
                        Nfilename = ArrDirectoryFNames(c)
                        BusyLoading = True
                        Go()
                        Exit For
                    End If

                    ' Entries are compared to Nfilename as exact, case-sensitive strings, so
                    ' Nfilename must be spelled exactly as the list stores it or the wheel does
                    ' nothing. Matching sets FoundCurrent, and the next pass loads the entry one
                    ' step back.
                    If Nfilename = ArrDirectoryFNames(c) And c <= FileCount - 1 Then
                        If LoopMode And Nfilename = ArrDirectoryFNames(0) Then
                            Nfilename = ArrDirectoryFNames(FileCount - 1)
                            BusyLoading = True
                            Go()
                            FoundCurrent = True
                            Exit For
                        Else
                            FoundCurrent = True
                        End If
                    End If
                Next
            End If
        Else
            ' Wheel down scans forward and moves to the next entry. With [a, b, c] and c shown,
            ' LoopMode wraps to a, and without it nothing loads.
            If Not BusyLoading And FileCount >= 2 Then
                For c As Integer = 0 To FileCount - 1
                    If FoundCurrent Then
                        Nfilename = ArrDirectoryFNames(c)
                        BusyLoading = True
                        Go()
                        Exit For
                    End If
                    If Nfilename = ArrDirectoryFNames(c) And c <= FileCount - 1 Then
                        If LoopMode And Nfilename = ArrDirectoryFNames(FileCount - 1) Then
                            Nfilename = ArrDirectoryFNames(0)
                            BusyLoading = True
                            Go()
                            FoundCurrent = True
                            Exit For
                        Else
                            FoundCurrent = True
                        End If
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' This has the same stepping logic as PicAnimate_MouseWheel, for a wheel turned over the form
    ''' itself. The two must be changed together or the direction and wrap behaviour will differ.
    ''' </summary>
    Private Sub RVMain_MouseWheel(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseWheel
        If Timer1.Enabled = True Then
            Timer1.Interval = 200
            Timer1.Enabled = False
        End If
        If BusyLoading Then Exit Sub
        Dim FoundCurrent As Boolean
        Dim FileCount As Integer = 0
        ContextMenuStrip1.Hide()

        Try
            FileCount = ArrDirectoryFNames.Count
        Catch exa As Exception

        End Try

        If FileCount <= 1 Then Exit Sub
        FoundCurrent = False

        If e.Delta > 0 Then
            'if busy can't go but if we didn't load .ToArray yet then no
            If Not BusyLoading And FileCount >= 2 Then
                ' This is the backward scan: a match sets FoundCurrent, and the following index,
                ' one entry earlier, is loaded. With LoopMode on, a match at index 0 wraps to the
                ' last entry.
                For c As Integer = FileCount - 1 To 0 Step -1

                    If FoundCurrent Then
                        Nfilename = ArrDirectoryFNames(c)
                        BusyLoading = True
                        Go()
                        Exit For
                    End If

                    If Nfilename = ArrDirectoryFNames(c) And c <= FileCount - 1 Then
                        If LoopMode And Nfilename = ArrDirectoryFNames(0) Then
                            Nfilename = ArrDirectoryFNames(FileCount - 1)
                            BusyLoading = True
                            Go()
                            FoundCurrent = True
                            Exit For
                        Else
                            FoundCurrent = True
                        End If
                    End If
                Next
            End If
        Else
            If Not BusyLoading And FileCount >= 2 Then
                For c As Integer = 0 To FileCount - 1
                    If FoundCurrent Then
                        Nfilename = ArrDirectoryFNames(c)
                        BusyLoading = True
                        Go()
                        Exit For
                    End If
                    ' The match test is the same exact string comparison with Nfilename that the
                    ' picture handler uses.
                    If Nfilename = ArrDirectoryFNames(c) And c <= FileCount - 1 Then
                        If LoopMode And Nfilename = ArrDirectoryFNames(FileCount - 1) Then
                            Nfilename = ArrDirectoryFNames(0)
                            BusyLoading = True
                            Go()
                            FoundCurrent = True
                            Exit For
                        Else
                            FoundCurrent = True
                        End If
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' This deletes the file currently shown, using Nfilename as it stands. DeleteFile decides what
    ''' happens to the display and to the list afterwards.
    ''' </summary>
    Private Sub DeleteImgToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles DeleteImgToolStripMenuItem.Click
        DeleteFile(Nfilename)
    End Sub

End Class
