' Stand-in for LEADTOOLS Multimedia (AxLTMMLib, LTMMLib, LMDSKernelLib2): the capture and play
' ActiveX controls and the toolkit's unlock kernel. It captures and renders nothing. The capture
' control has one plain device set: one video capture device ("Video Capture") with two inputs
' ("Video Tuner", "Video Composite") and two capture sizes (320 x 240, 640 x 480), one audio
' capture device ("Audio Capture"), no compressors. Each list keeps the Selection it is given (-1:
' none). TVTuner is the video device's tuner while that device is selected, else Nothing: channels
' 2 to 69 and one input connection; it keeps the channel it is set to and refuses one outside its
' range with an error, as a tuner does; it keeps the connected input and the type given to its
' input (0 cable, 1 antenna); AutoTune finds a station on every channel. The controls keep the
' other values they are given (volume, preview, frame rate...). Unlocking and locking the kernel
' does nothing.
Namespace Global.AxLTMMLib

    Public Class AxltmmCaptureCtrl
        Inherits System.Windows.Forms.Control
        Implements System.ComponentModel.ISupportInitialize

        Public Property OcxState As System.Windows.Forms.AxHost.State
        Public Property ShowDialogPreview As Boolean
        Public Property PreviewSource As Integer
        Public Property AudioBufferSize As Double
        Public Property FrameRate As Double
        Public Property UseFrameRate As Boolean
        Public Property Preview As Boolean
        Public Property CloseCaptioning As Boolean
        Public Property VideoWindowSizeMode As LTMMLib.ltmmSizeMode
        Public Property Volume As Integer
        Public ReadOnly Property VideoInputs As New LTMMLib.IltmmDevices("Video Tuner", "Video Composite")
        Public ReadOnly Property VideoDevices As New LTMMLib.IltmmDevices("Video Capture")
        Public ReadOnly Property AudioDevices As New LTMMLib.IltmmDevices("Audio Capture")
        Public ReadOnly Property VideoCompressors As New LTMMLib.IltmmCompressors
        Public ReadOnly Property AudioCompressors As New LTMMLib.IltmmCompressors
        Public ReadOnly Property VideoCaptureSizes As New LTMMLib.IltmmCaptureSizes(New LTMMLib.IltmmCaptureSize(320, 240), New LTMMLib.IltmmCaptureSize(640, 480))
        Private ReadOnly _tuner As New LTMMLib.IltmmTVTuner

        ''' <summary>The video device's tuner while that device is selected, else Nothing.</summary>
        Public ReadOnly Property TVTuner As LTMMLib.IltmmTVTuner
            Get
                If VideoDevices.Selection < 0 Then Return Nothing
                Return _tuner
            End Get
        End Property

        Public Sub EnterEdit()
        End Sub

        Public Sub LeaveEdit()
        End Sub

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class AxltmmPlayCtrl
        Inherits System.Windows.Forms.Control
        Implements System.ComponentModel.ISupportInitialize

        Public Property OcxState As System.Windows.Forms.AxHost.State

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace

Namespace Global.LTMMLib

    Public Enum ltmmSizeMode
        ltmmSizeModeStretch = 1
    End Enum

    Public Class IltmmDevice
        Public ReadOnly Name As String
        Public ReadOnly FriendlyName As String

        Public Sub New(ByVal name As String)
            Me.Name = name
            FriendlyName = name
        End Sub

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Public Class IltmmCaptureSize
        Public ReadOnly Width As Integer
        Public ReadOnly Height As Integer

        Public Sub New(ByVal width As Integer, ByVal height As Integer)
            Me.Width = width
            Me.Height = height
        End Sub

        Public Overrides Function ToString() As String
            Return Width & " " & Height
        End Function
    End Class

    ''' <summary>
    ''' A list: Count, Item by index, Find by an entry's name (a size by its width and height) giving
    ''' its index or -1; Selection keeps what it is given.
    ''' </summary>
    Public Class IltmmDevices
        Protected ReadOnly Entries As New System.Collections.Generic.List(Of Object)
        Public Property Selection As Integer = -1

        Public Sub New(ByVal ParamArray names() As String)
            For Each name As String In names
                Entries.Add(New IltmmDevice(name))
            Next
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Entries.Count
            End Get
        End Property

        Public Function Item(ByVal index As Integer) As Object
            Return Entries(index)
        End Function

        Public Function Find(ByVal ParamArray keys() As Object) As Integer
            Return Entries.FindIndex(Function(e) e.ToString() = String.Join(" ", keys))
        End Function
    End Class

    Public Class IltmmCompressors
        Inherits IltmmDevices
    End Class

    Public Class IltmmCaptureSizes
        Inherits IltmmDevices

        Public Sub New(ByVal ParamArray sizes() As IltmmCaptureSize)
            Entries.AddRange(sizes)
        End Sub
    End Class

    Public Class IltmmTVTuner
        Public ReadOnly Property Channel As Integer
        Public ReadOnly Property ChannelMin As Integer = 2
        Public ReadOnly Property ChannelMax As Integer = 69
        Public ReadOnly Property NumInputConnections As Integer = 1
        Public Property ConnectInput As Integer
        Public ReadOnly Property TVFormat As Integer
        ''' <summary>The type last given to the input: 0 cable, 1 antenna.</summary>
        Public ReadOnly Property InputType As Integer

        Public Sub SetChannel(ByVal channel As Integer)
            If channel < ChannelMin Or channel > ChannelMax Then Throw New System.ArgumentOutOfRangeException("channel")
            _Channel = channel
        End Sub

        Public Sub SetInputType(ByVal index As Integer, ByVal type As Integer)
            _InputType = type
        End Sub

        Public Function AutoTune(ByVal channel As Integer) As Integer
            Return 1
        End Function

        Public Sub StoreAutoTune()
        End Sub
    End Class

End Namespace

Namespace Global.LMDSKernelLib2

    Public Class LMDSKernel2Class
        Public Sub UnlockModule(ByVal key As String, ByVal flags As Integer, ByVal appId As String)
        End Sub

        Public Sub LockModules(ByVal appId As String, ByVal flags As Integer)
        End Sub
    End Class

End Namespace
