Imports ValneRio.iPoint.clsLocalDatabase


Imports System
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Data.OleDb
Imports System.Threading
Imports System.ComponentModel
Imports WMPLib
Imports System.Windows
Imports System.Windows.Media
Imports AxWMPLib

Partial Public Class frmViewer
    Inherits System.Windows.Forms.Form

#Region "Main Member Variables"

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread unless SynchronizingObject is
    ''' set, so handlers that touch controls must marshal to the UI thread.
    ''' </summary>
    Dim WithEvents _tmrWatchDog As System.Timers.Timer
    ''' <summary>
    ''' Stop and StopDelPowerPoint both stop, dispose and clear this timer, and SetTimers builds a
    ''' new one on each Start.
    ''' </summary>
    Dim WithEvents _tmrMoveMouse As System.Timers.Timer
    Dim WithEvents _tmrScreenCapture As System.Timers.Timer
    ''' <summary>
    ''' Neither stop path touches this timer; each Start replaces it through SetTimers and leaves it
    ''' stopped.
    ''' </summary>
    Dim WithEvents _tmrMonitorEnergy As System.Timers.Timer

    Dim WithEvents _tmrScreenSaver As System.Timers.Timer

    Dim WithEvents _tmrFlashWatch As System.Timers.Timer

    Dim WithEvents _tmrImageSwitch As System.Timers.Timer

    Dim WithEvents _tmrDataPointErrors As System.Timers.Timer

    ''' <summary>
    ''' Neither stop path disposes this one; SetTimers replaces it on each Start.
    ''' </summary>
    Dim WithEvents _tmrStop As System.Timers.Timer

    ''' <summary>
    ''' The high bit of the returned Short is set while the key is down.
    ''' </summary>
    Private Declare Function GetAsyncKeyState Lib "user32" (ByVal vKey As Integer) As Short
    ''' <summary>
    ''' FormUIStartup calls this while TopMost is briefly True, to pull the viewer in front of an
    ''' app that holds the focus.
    ''' </summary>
    Private Declare Function SetForegroundWindow Lib "user32" (ByVal hwnd As Integer) As Integer

    ''' <summary>
    ''' Start sets it True before loading and back to False if loading throws; Stop clears it near
    ''' the end of teardown.
    ''' </summary>
    Public Running As Boolean = False

    Private WithWPF As Boolean = False


    ''' <summary>
    ''' Bound 2 gives three slots, 0 to 2; each stays Nothing until a schedule is assigned.
    ''' </summary>
    Public _CurrentPlaylist() As clsLocalDatabase.Schedule = New clsLocalDatabase.Schedule(2) {} '0=Primary; 1=Secondary; 2=Tertiary
    ''' <summary>
    ''' Each Microsoft.VisualBasic.Collection is 1-based, unlike the 0-based channel index of this
    ''' array; all three slots start as Nothing.
    ''' </summary>
    Public CurrentPlaylistItems() As Collection = New Collection(2) {} '0=Primary; 1=Secondary; 2=Tertiary

    ''' <summary>
    ''' Set True in FormClosed, which runs after the full Stop called from FormClosing.
    ''' </summary>
    Public CompletelyStopped As Boolean = False

    ''' <summary>
    ''' Bound 2 gives three entries each, sized like the channel arrays above.
    ''' </summary>
    Private PlaylistItemIndex(2) As Double
    ''' <summary>
    ''' Start sets the video and audio entries to Nothing and their indexes to 0 before the layers
    ''' are built.
    ''' </summary>
    Private CurrentPlaylistItem(2) As PlaylistItemDetail
    Private NextPlaylistItem(2) As PlaylistItemDetail

    ''' <summary>
    ''' FormClosed disposes _pptv and _ppmms and sets them to Nothing, while Stop only calls their
    ''' Stop, so both survive a stop made for a restart.
    ''' </summary>
    Public _pptv As frmTV
    Public _ppmms As frmMMS
    Private _tTickerThread As System.Threading.Thread
    ''' <summary>
    ''' Stop calls its Stop, but FormClosed does not dispose it, unlike _pptv and _ppmms.
    ''' </summary>
    Public _ppTicker As clsTicker
#End Region

#Region "Power Point Properties"


    ''' <summary>
    ''' True to indicate that a Power Point Slideshow is running, othewise false
    ''' </summary>
    Private Shared _PowerPointSlideShowRunning As Boolean
#End Region


    ''' <summary>
    ''' Both stop paths reset it to False.
    ''' </summary>
    Private _MouseLocationSet As Boolean
    Private _MouseLocation As System.Drawing.Point
    Private _threadfrmUI As System.Threading.Thread

    Private _htVideoNameList As Hashtable
    Private _htAudioNameList As Hashtable

    ''' <summary>
    ''' Shared, so one flag spans every frmViewer instance.
    ''' </summary>
    Private Shared _StoppingPlaylist As Boolean

    ''' <summary>
    ''' Either stop path disposes each layer and sets it to Nothing, so a timer handler running on a
    ''' pool thread during a stop may find Nothing here.
    ''' </summary>
    Public VideoLayer As clsPlayerLayer
    Public AudioLayer As clsPlayerLayer
    Public MMSLayer As clsPlayerLayer
    Public TelevisionLayer As clsPlayerLayer
    Public TickerLayer As clsPlayerLayer

    ''' <summary>
    ''' Both stop paths set it True and Start sets it False; the server wait in FormUIStartup polls
    ''' it, so a stop ends that wait.
    ''' </summary>
    Public Stopping As Boolean = False
    Public RestartingPowerPointAfterError As Boolean = False
    Friend myPowerPoint As Microsoft.Office.Interop.PowerPoint.Application
    Public PowerPointManualOperation As Boolean

    ''' <summary>
    ''' Field initializers run before the constructor body, so this object exists before
    ''' InitializeComponent creates the controls.
    ''' </summary>
    Public WithEvents PowerPointSpecific As clsPowerPointSpecific = New clsPowerPointSpecific()

    ''' <summary>
    ''' FormClosed sets it back to False when it disposes the TV and streaming windows.
    ''' </summary>
    Private bshown As Boolean
    ''' <summary>
    ''' The StopFromRemote wait on this flag has no timeout, so it returns only once
    ''' StopDelPowerPoint or Stop clears the flag.
    ''' </summary>
    Public StopDelPowerPointRunning As Boolean
    Public StartPowerPointRunning As Boolean

    ''' <summary>
    ''' Only builds the controls; Load sets the title, icon and splash, and Start does the rest.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Get returns the same array as the public field, so changes to its elements show through
    ''' both; Set replaces the whole array.
    ''' </summary>
    Public Property CurrentPlaylist() As clsLocalDatabase.Schedule()
        Get
            Return _CurrentPlaylist
        End Get
        Set(ByVal value As clsLocalDatabase.Schedule())
            _CurrentPlaylist = value
        End Set
    End Property

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally makes the base Dispose run even if components.Dispose throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows Form Designer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmViewer))
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar
        Me.lblCompanyName = New System.Windows.Forms.Label
        Me.lblStatus = New System.Windows.Forms.Label
        Me.wmvideo = New AxWMPLib.AxWindowsMediaPlayer
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.PictureBox2 = New System.Windows.Forms.PictureBox
        Me.wmAudio = New AxWMPLib.AxWindowsMediaPlayer
        Me.PictureBoxLogo = New System.Windows.Forms.PictureBox
        Me.ContextMenuStrip1.SuspendLayout()
        CType(Me.wmvideo, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.wmAudio, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBoxLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ExitToolStripMenuItem})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(126, 26)
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.ShortcutKeyDisplayString = "ESC"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(125, 22)
        Me.ExitToolStripMenuItem.Text = "Stop"
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.ProgressBar1.Location = New System.Drawing.Point(303, 357)
        Me.ProgressBar1.Maximum = 10
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(182, 23)
        Me.ProgressBar1.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        Me.ProgressBar1.TabIndex = 4
        Me.ProgressBar1.Value = 5
        '
        'lblCompanyName
        '
        Me.lblCompanyName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCompanyName.Font = New System.Drawing.Font("Segoe UI", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCompanyName.ForeColor = System.Drawing.Color.White
        Me.lblCompanyName.Location = New System.Drawing.Point(6, 405)
        Me.lblCompanyName.Name = "lblCompanyName"
        Me.lblCompanyName.Size = New System.Drawing.Size(778, 27)
        Me.lblCompanyName.TabIndex = 3
        Me.lblCompanyName.Text = "©"
        Me.lblCompanyName.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        '
        'lblStatus
        '
        Me.lblStatus.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblStatus.Font = New System.Drawing.Font("Segoe UI", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus.ForeColor = System.Drawing.Color.White
        Me.lblStatus.Location = New System.Drawing.Point(7, 530)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(778, 27)
        Me.lblStatus.TabIndex = 21
        Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        '
        'wmvideo
        '
        Me.wmvideo.Enabled = True
        Me.wmvideo.Location = New System.Drawing.Point(34, 372)
        Me.wmvideo.Name = "wmvideo"
        Me.wmvideo.OcxState = CType(resources.GetObject("wmvideo.OcxState"), System.Windows.Forms.AxHost.State)
        Me.wmvideo.Size = New System.Drawing.Size(242, 168)
        Me.wmvideo.TabIndex = 22
        Me.wmvideo.TabStop = False
        Me.wmvideo.Visible = False
        '
        'PictureBox1
        '
        Me.PictureBox1.Location = New System.Drawing.Point(52, 241)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(100, 50)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox1.TabIndex = 24
        Me.PictureBox1.TabStop = False
        '
        'PictureBox2
        '
        Me.PictureBox2.Location = New System.Drawing.Point(158, 241)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(100, 50)
        Me.PictureBox2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox2.TabIndex = 25
        Me.PictureBox2.TabStop = False
        '
        'wmAudio
        '
        Me.wmAudio.Enabled = True
        Me.wmAudio.Location = New System.Drawing.Point(43, 23)
        Me.wmAudio.Name = "wmAudio"
        Me.wmAudio.OcxState = CType(resources.GetObject("wmAudio.OcxState"), System.Windows.Forms.AxHost.State)
        Me.wmAudio.Size = New System.Drawing.Size(87, 75)
        Me.wmAudio.TabIndex = 26
        Me.wmAudio.TabStop = False
        Me.wmAudio.Visible = False
        '
        'PictureBoxLogo
        '
        Me.PictureBoxLogo.Location = New System.Drawing.Point(107, 279)
        Me.PictureBoxLogo.Name = "PictureBoxLogo"
        Me.PictureBoxLogo.Size = New System.Drawing.Size(100, 50)
        Me.PictureBoxLogo.TabIndex = 27
        Me.PictureBoxLogo.TabStop = False
        Me.PictureBoxLogo.Visible = False
        '
        'frmViewer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(792, 566)
        Me.ContextMenuStrip = Me.ContextMenuStrip1
        Me.Controls.Add(Me.PictureBoxLogo)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.PictureBox2)
        Me.Controls.Add(Me.wmvideo)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.lblCompanyName)
        Me.Controls.Add(Me.wmAudio)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmViewer"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Player"
        Me.ContextMenuStrip1.ResumeLayout(False)
        CType(Me.wmvideo, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.wmAudio, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBoxLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Load shows this bar with lblCompanyName as a splash, and FormUIStartup hides both once the
    ''' server wait ends.
    ''' </summary>
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents lblCompanyName As System.Windows.Forms.Label
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents wmvideo As AxWMPLib.AxWindowsMediaPlayer
    ''' <summary>
    ''' Load makes this box the parent of PictureBoxLogo, so hiding it for a background image also
    ''' hides the logo.
    ''' </summary>
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents wmAudio As AxWMPLib.AxWindowsMediaPlayer
    Friend WithEvents PictureBoxLogo As System.Windows.Forms.PictureBox

End Class
