Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports FreeImageAPI
Imports FreeImageAPI.FreeImage
Imports FreeImageAPI.FreeImageEngine

Imports System.Windows.Media 
Imports System.Windows.Media.Animation 
Imports System.Runtime.InteropServices
Imports WelsaLix.belronex.ini.Files
Imports System.IO

Imports System.Threading

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class RVMain
    Inherits System.Windows.Forms.Form

#Region "Variables"


    ''' <summary>
    ''' Only declared here. It takes effect only if called before any window is created; after that
    ''' Windows has already chosen whether to scale the process.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("user32.dll")> _
    Private Shared Function SetProcessDPIAware() As Boolean
    End Function


    ''' <summary>
    ''' Starts at 1, the neutral value for a multiplying scale factor, so sizes stay unchanged until
    ''' it is set to something else.
    ''' </summary>
    Private CurrScaleFactor As Single = 1
    Private ini As IniReader
    Private CurrIni As String
    Private StartTime As Integer = 0
    Private IsexiftoolAvailable As Boolean = False
    Public exiftoolPath As String = ""
    Private ExifToolextensions As String = ""
    Public ExifToolVersion As String = ""
    Private IsNEWexiftoolAvailable As Boolean = False
    Private WeGotERROR As Boolean = False
    Private WeGotACCESSERROR As Boolean = False
    Private previmgpath As String = ""
    Public FreeImageVersion As String = ""

    ''' <summary>
    ''' ArrayList returns items as Object, so reading these file names back needs a cast to String,
    ''' unlike the typed ArrImages list below.
    ''' </summary>
    Private ArrDirectoryFNames As New ArrayList ' fnames in directory
    Private ArrLoadedFNames As New ArrayList ' filenames (not fullpath)
    Private ArrImages As New List(Of Byte()) ' raw image data (to display)
    Private ForceRefresh As Boolean = False
    Public Nfilename As String = ""

    ''' <summary>
    ''' Has no initializer, so it is Nothing until an image is assigned; NoImage below is the
    ''' non-Nothing placeholder.
    ''' </summary>
    Private CurrentImage As Bitmap
    ''' <summary>
    ''' A Bitmap needs a width and height of at least 1, so 1x1 is the smallest placeholder
    ''' possible.
    ''' </summary>
    Private NoImage As Bitmap = New Bitmap(1, 1)
    Private BusyLoading As Boolean = False

    Public Metainfo As String = ""
    Private ZoomAllRequest As Boolean = False
    Private LoopMode As Boolean = False


    Private AlphaTransparent As Boolean = False
    Private FullScrMode As Boolean = False

    Private ScreentxtColor As Integer = 1
    Private ShowScreenInfo As Boolean = False

    ''' <summary>
    ''' Holds a name-like string rather than two numbers, so any code that needs the width and
    ''' height must parse them out of it.
    ''' </summary>
    Public SaveSize As String = "Size1024X1024Pixels"
    Private CurrentPath As String = ""
    ''' <summary>
    ''' Typed as List(Of String), while ArrMetainfoFNAME is an untyped ArrayList, so only this one
    ''' gives String items without a cast.
    ''' </summary>
    Private ArrMetainfo As New List(Of String)
    Private ArrMetainfoFNAME As New ArrayList

    Private LoadedByDotNET As Boolean = False
    Private ShowSplash As Boolean = False

    ''' <summary>
    ''' These six dimensions are kept as strings, so arithmetic on them needs a parse, and a string
    ''' that is empty or not a number fails that parse.
    ''' </summary>
    Public ScreenPixelsW As String = ""
    Public ScreenPixelsH As String = ""
    Public EncScreenPixels As String = ""
    Public OriginalPixelsW As String = ""
    Public OriginalPixelsH As String = ""
    Public EncOriginalPixels As String = ""


    ''' <summary>
    ''' Has no initializer, so it is 0 until assigned.
    ''' </summary>
    Private CacheImgs As Integer
    Public relaunch As String = ""

#End Region

    ''' <summary>
    ''' InitializeComponent must run first: it creates every control and menu item and assigns the
    ''' WithEvents fields, which is also when any Handles clauses get attached.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally makes the base Dispose run even when disposing the components throws.
        Try
            ' components is set by InitializeComponent, so it is Nothing only if that call never
            ' ran or failed first.
            If disposing AndAlso components IsNot Nothing Then
                ' ContextMenuStrip1 and Timer1 were built with this container, so disposing it
                ' stops the timer and frees the menu.
                components.Dispose()
            End If
        Finally
            ' The base Form disposes the controls in Controls, which includes PicAnimate.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RVMain))
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.MetadataToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MetadataRemToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MetadataRemToolStripMenuItemALL = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.CopyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CopyPathToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.SaveImageToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DeleteImgToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.BackColorToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.AlphaTransparentToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FullScrToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LoopToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ZoomToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ShowFilenameToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.InfoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SlideshowToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.QuitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.PicAnimate = New System.Windows.Forms.PictureBox()
        Me.ContextMenuStrip1.SuspendLayout()
        CType(Me.PicAnimate, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MetadataToolStripMenuItem, Me.MetadataRemToolStripMenuItem, Me.MetadataRemToolStripMenuItemALL, Me.ToolStripSeparator4, Me.CopyToolStripMenuItem, Me.CopyPathToolStripMenuItem, Me.ToolStripSeparator6, Me.SaveImageToolStripMenuItem, Me.DeleteImgToolStripMenuItem, Me.ToolStripSeparator1, Me.BackColorToolStripMenuItem, Me.ToolStripSeparator5, Me.AlphaTransparentToolStripMenuItem, Me.FullScrToolStripMenuItem, Me.LoopToolStripMenuItem, Me.ZoomToolStripMenuItem, Me.ShowFilenameToolStripMenuItem, Me.ToolStripSeparator2, Me.InfoToolStripMenuItem, Me.SlideshowToolStripMenuItem, Me.ToolStripSeparator3, Me.QuitToolStripMenuItem})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(257, 424)
        '
        'MetadataToolStripMenuItem
        '
        Me.MetadataToolStripMenuItem.Image = My.Resources.Resources.application_view_list
        Me.MetadataToolStripMenuItem.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.MetadataToolStripMenuItem.Name = "MetadataToolStripMenuItem"
        Me.MetadataToolStripMenuItem.Size = New System.Drawing.Size(256, 24)
        Me.MetadataToolStripMenuItem.Text = "Show Metadata"
        Me.MetadataToolStripMenuItem.ToolTipText = "Show Fileinfo/Metadata/Exif"
        '
        'MetadataRemToolStripMenuItem
        '
        Me.MetadataRemToolStripMenuItem.Image = My.Resources.Resources.application_delete
        Me.MetadataRemToolStripMenuItem.Name = "MetadataRemToolStripMenuItem"
        Me.MetadataRemToolStripMenuItem.Size = New System.Drawing.Size(256, 24)
        Me.MetadataRemToolStripMenuItem.Text = "Remove Metadata Color Safe"
        Me.MetadataRemToolStripMenuItem.ToolTipText = "Delete Metadata(Exif) Except The ICC Profile and The JPEG APP14."
        '
        'MetadataRemToolStripMenuItemALL
        '
        Me.MetadataRemToolStripMenuItemALL.Image = My.Resources.Resources.application_delete
        Me.MetadataRemToolStripMenuItemALL.Name = "MetadataRemToolStripMenuItemALL"
        Me.MetadataRemToolStripMenuItemALL.Size = New System.Drawing.Size(256, 24)
        Me.MetadataRemToolStripMenuItemALL.Text = "Remove Metadata All"
        Me.MetadataRemToolStripMenuItemALL.ToolTipText = "Delete All Metadata(Exif) All Possible."
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(253, 6)
        '
        'CopyToolStripMenuItem
        '
        Me.CopyToolStripMenuItem.Image = My.Resources.Resources.Copy_16x16
        Me.CopyToolStripMenuItem.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.CopyToolStripMenuItem.Name = "CopyToolStripMenuItem"
        Me.CopyToolStripMenuItem.Size = New System.Drawing.Size(256, 24)
        Me.CopyToolStripMenuItem.Text = "Copy Image"
        '
        'CopyPathToolStripMenuItem
        '
        Me.CopyPathToolStripMenuItem.Image = My.Resources.Resources.Text_Document_16x16
        Me.CopyPathToolStripMenuItem.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.CopyPathToolStripMenuItem.Name = "CopyPathToolStripMenuItem"
        Me.CopyPathToolStripMenuItem.Size = New System.Drawing.Size(256, 24)
        Me.CopyPathToolStripMenuItem.Text = "Copy As Path"
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(253, 6)
        '
        'SaveImageToolStripMenuItem
        '
        Me.SaveImageToolStripMenuItem.Image = My.Resources.Resources.disk
        Me.SaveImageToolStripMenuItem.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.SaveImageToolStripMenuItem.Name = "SaveImageToolStripMenuItem"
        Me.SaveImageToolStripMenuItem.Size = New System.Drawing.Size(256, 24)
        Me.SaveImageToolStripMenuItem.Text = "Save Image As..."
        '
        'DeleteImgToolStripMenuItem
        '
        Me.DeleteImgToolStripMenuItem.Image = My.Resources.Resources.delete
        Me.DeleteImgToolStripMenuItem.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.DeleteImgToolStripMenuItem.Name = "DeleteImgToolStripMenuItem"
        Me.DeleteImgToolStripMenuItem.Size = New System.Drawing.Size(256, 24)
        Me.DeleteImgToolStripMenuItem.Text = "Delete Image"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(253, 6)
        '
        'BackColorToolStripMenuItem
        '
        Me.BackColorToolStripMenuItem.Image = My.Resources.Resources.color_wheel
        Me.BackColorToolStripMenuItem.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.BackColorToolStripMenuItem.Name = "BackColorToolStripMenuItem"
        Me.BackColorToolStripMenuItem.Size = New System.Drawing.Size(256, 24)
        Me.BackColorToolStripMenuItem.Text = "Background Color..."
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(253, 6)
        '
        'AlphaTransparentToolStripMenuItem
        '
        Me.AlphaTransparentToolStripMenuItem.CheckOnClick = True
        Me.AlphaTransparentToolStripMenuItem.Name = "AlphaTransparentToolStripMenuItem"
        Me.AlphaTransparentToolStripMenuItem.Size = New System.Drawing.Size(256, 24)
        Me.AlphaTransparentToolStripMenuItem.Text = "Checkerboard Background"
        Me.AlphaTransparentToolStripMenuItem.ToolTipText = "Use checkerboard pattern background for transparent images."
        '
        'FullScrToolStripMenuItem
        '
        Me.FullScrToolStripMenuItem.CheckOnClick = True
        Me.FullScrToolStripMenuItem.Name = "FullScrToolStripMenuItem"
        Me.FullScrToolStripMenuItem.Size = New System.Drawing.Size(256, 24)
        Me.FullScrToolStripMenuItem.Text = "Full Screen"
        Me.FullScrToolStripMenuItem.ToolTipText = "No Taskbar"
        '
        'LoopToolStripMenuItem
        '
        Me.LoopToolStripMenuItem.CheckOnClick = True
        Me.LoopToolStripMenuItem.Name = "LoopToolStripMenuItem"
        Me.LoopToolStripMenuItem.Size = New System.Drawing.Size(256, 24)
        Me.LoopToolStripMenuItem.Text = "Loop"
        Me.LoopToolStripMenuItem.ToolTipText = "Loop when First/Last file is reached."
        '
        'ZoomToolStripMenuItem
        '
        Me.ZoomToolStripMenuItem.CheckOnClick = True
        Me.ZoomToolStripMenuItem.Name = "ZoomToolStripMenuItem"
        Me.ZoomToolStripMenuItem.Size = New System.Drawing.Size(256, 24)
        Me.ZoomToolStripMenuItem.Text = "Zoom To Fit"
        Me.ZoomToolStripMenuItem.ToolTipText = "Zoom small  images to fit."
        '
        'ShowFilenameToolStripMenuItem
        '
        Me.ShowFilenameToolStripMenuItem.CheckOnClick = True
        Me.ShowFilenameToolStripMenuItem.Name = "ShowFilenameToolStripMenuItem"
        Me.ShowFilenameToolStripMenuItem.Size = New System.Drawing.Size(256, 24)
        Me.ShowFilenameToolStripMenuItem.Text = "Show Filename"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(253, 6)
        '
        'InfoToolStripMenuItem
        '
        Me.InfoToolStripMenuItem.Image = My.Resources.Resources.Info
        Me.InfoToolStripMenuItem.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.InfoToolStripMenuItem.Name = "InfoToolStripMenuItem"
        Me.InfoToolStripMenuItem.Size = New System.Drawing.Size(256, 24)
        Me.InfoToolStripMenuItem.Text = "Info"
        '
        'SlideshowToolStripMenuItem
        '
        Me.SlideshowToolStripMenuItem.Image = My.Resources.Resources.Picture_16x16
        Me.SlideshowToolStripMenuItem.Name = "SlideshowToolStripMenuItem"
        Me.SlideshowToolStripMenuItem.Size = New System.Drawing.Size(256, 24)
        Me.SlideshowToolStripMenuItem.Text = "Slideshow"
        Me.SlideshowToolStripMenuItem.ToolTipText = "Start Slideshow interval = ca. 7 sec. Press/Click anything to stop."
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(253, 6)
        '
        'QuitToolStripMenuItem
        '
        Me.QuitToolStripMenuItem.Image = My.Resources.Resources.Actions_application_exit_icon16
        Me.QuitToolStripMenuItem.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.QuitToolStripMenuItem.Name = "QuitToolStripMenuItem"
        Me.QuitToolStripMenuItem.Size = New System.Drawing.Size(256, 24)
        Me.QuitToolStripMenuItem.Text = "Exit"
        Me.QuitToolStripMenuItem.ToolTipText = "Terminate WelsaLix (Esc)."
        '
        'BackgroundWorker1
        '
        '
        'Timer1
        '
        Me.Timer1.Interval = 7000
        '
        'PicAnimate
        '
        Me.PicAnimate.BackColor = System.Drawing.Color.Transparent
        Me.PicAnimate.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.PicAnimate.Location = New System.Drawing.Point(0, 0)
        Me.PicAnimate.Margin = New System.Windows.Forms.Padding(0)
        Me.PicAnimate.Name = "PicAnimate"
        Me.PicAnimate.Size = New System.Drawing.Size(220, 152)
        Me.PicAnimate.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PicAnimate.TabIndex = 0
        Me.PicAnimate.TabStop = False
        Me.PicAnimate.Visible = False
        '
        'RVMain
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(436, 368)
        Me.Controls.Add(Me.PicAnimate)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "RVMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "WelsaLix"
        Me.ContextMenuStrip1.ResumeLayout(False)
        CType(Me.PicAnimate, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    ''' <summary>
    ''' It starts hidden at 0,0, and with AutoSize it takes the size of whatever image it is given.
    ''' </summary>
    Friend WithEvents PicAnimate As System.Windows.Forms.PictureBox
    ''' <summary>
    ''' Items show in the order of the AddRange array in InitializeComponent, so reordering the menu
    ''' means editing that array.
    ''' </summary>
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents SaveImageToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' No ShortcutKeys are set on this item, so the Esc key named in its tooltip is not bound
    ''' through this item.
    ''' </summary>
    Friend WithEvents QuitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    ''' <summary>
    ''' With CheckOnClick, the item flips its own Checked before Click is raised, so a Click handler
    ''' reads the new state; Show Filename and Loop behave the same way.
    ''' </summary>
    Friend WithEvents ZoomToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BackColorToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents InfoToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MetadataToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ShowFilenameToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LoopToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' The designer sets no properties on it, so WorkerReportsProgress and
    ''' WorkerSupportsCancellation stay False.
    ''' </summary>
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    ''' <summary>
    ''' This item and the ALL variant below share one image and differ only in text and tooltip, so
    ''' any difference in what they remove must come from their handlers.
    ''' </summary>
    Friend WithEvents MetadataRemToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Also uses CheckOnClick, so Checked has already toggled when Click fires, as with the
    ''' Checkerboard Background item below.
    ''' </summary>
    Friend WithEvents FullScrToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AlphaTransparentToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CopyToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CopyPathToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents DeleteImgToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MetadataRemToolStripMenuItemALL As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Its Interval of 7000 ms is the roughly 7 second slideshow step named in the Slideshow
    ''' tooltip.
    ''' </summary>
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    ''' <summary>
    ''' No ShortcutKeys are set on this item either; the slideshow step length comes from Timer1's
    ''' Interval and not from this item.
    ''' </summary>
    Friend WithEvents SlideshowToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

End Class
