' Stand-in for LEADTOOLS Multimedia (AxLTMMLib, LTMMLib, LMDSKernelLib2): the capture and play
' ActiveX controls and the toolkit's unlock kernel. There are no capture devices here: every
' device, input, compressor and size list is empty (Count 0, Find -1) and keeps only the Selection
' it is given; there is no TV tuner (TVTuner is Nothing). The controls render nothing and keep the
' values they are given. Unlocking and locking the kernel does nothing.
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
        ''' <summary>No tuner here: always Nothing.</summary>
        Public ReadOnly Property TVTuner As Object = Nothing
        Public ReadOnly Property VideoInputs As New LTMMLib.IltmmDevices
        Public ReadOnly Property VideoDevices As New LTMMLib.IltmmDevices
        Public ReadOnly Property AudioDevices As New LTMMLib.IltmmDevices
        Public ReadOnly Property VideoCompressors As New LTMMLib.IltmmCompressors
        Public ReadOnly Property AudioCompressors As New LTMMLib.IltmmCompressors
        Public ReadOnly Property VideoCaptureSizes As New LTMMLib.IltmmCaptureSizes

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

    ''' <summary>An empty list: no entries, Find gives -1, Selection keeps what it is given.</summary>
    Public Class IltmmDevices
        Public Property Selection As Integer = -1

        Public ReadOnly Property Count As Integer
            Get
                Return 0
            End Get
        End Property

        Public Function Item(ByVal index As Integer) As Object
            Throw New System.ArgumentOutOfRangeException("index")
        End Function

        Public Function Find(ByVal ParamArray keys() As Object) As Integer
            Return -1
        End Function
    End Class

    Public Class IltmmCompressors
        Inherits IltmmDevices
    End Class

    Public Class IltmmCaptureSizes
        Inherits IltmmDevices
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
