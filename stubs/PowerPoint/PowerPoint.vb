' Stand-in for PowerPoint's object model (Microsoft.Office.Interop.PowerPoint and the shared
' Microsoft.Office.Core enums); PowerPoint does not exist here. It shows nothing. It keeps the
' open presentations (Open adds one named after the file, with no slides, shapes or title master)
' and the running slide shows (SlideShowSettings.Run adds a window for its presentation, View.Exit
' takes it away); every other value is kept as it is given. It raises no events.
Namespace Global.Microsoft.Office.Core

    Public Enum MsoTriState
        msoTrue = -1
        msoFalse = 0
    End Enum

    Public Enum MsoShapeType
        msoChart = 3
        msoLinkedOLEObject = 10
        msoLinkedPicture = 11
        msoOLEControlObject = 12
        msoPicture = 13
        msoMedia = 16
    End Enum

End Namespace

Namespace Global.Microsoft.Office.Interop.PowerPoint

    Public Enum PpWindowState
        ppWindowNormal = 1
        ppWindowMinimized = 2
    End Enum

    Public Enum PpAlertLevel
        ppAlertsNone = 1
    End Enum

    Public Enum PpSlideShowPointerType
        ppSlideShowPointerAlwaysHidden = 3
    End Enum

    Public Enum PpSlideShowState
        ppSlideShowRunning = 1
        ppSlideShowPaused = 2
    End Enum

    Public Enum MsoAnimEffect
        msoAnimEffectAppear = 1
    End Enum

    Public Enum MsoAnimateByLevel
        msoAnimateLevelNone = 0
    End Enum

    Public Enum MsoAnimTriggerType
        msoAnimTriggerOnPageClick = 1
    End Enum

    ''' <summary>A 1-based list, as PowerPoint's collections are.</summary>
    Public Class StandInList(Of T)
        Friend ReadOnly List As New System.Collections.Generic.List(Of T)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Object) As T
            Get
                Return List(CInt(index) - 1)
            End Get
        End Property
    End Class

    <System.Runtime.InteropServices.ProgId("PowerPoint.Application")>
    Public Class Application
        Public ReadOnly Property Presentations As New Presentations(Me)
        Public ReadOnly Property SlideShowWindows As New StandInList(Of SlideShowWindow)
        Public Property WindowState As PpWindowState = PpWindowState.ppWindowNormal
        Public Property DisplayAlerts As PpAlertLevel
        Public Property ShowStartupDialog As Core.MsoTriState
    End Class

    Public Class Presentations
        Inherits StandInList(Of Presentation)
        Private ReadOnly _app As Application

        Friend Sub New(ByVal app As Application)
            _app = app
        End Sub

        Public Function Open(ByVal FileName As String, Optional ByVal [ReadOnly] As Core.MsoTriState = Core.MsoTriState.msoFalse, Optional ByVal Untitled As Core.MsoTriState = Core.MsoTriState.msoFalse, Optional ByVal WithWindow As Core.MsoTriState = Core.MsoTriState.msoTrue) As Presentation
            Dim p As New Presentation(_app, FileName)
            List.Add(p)
            Return p
        End Function
    End Class

    Public Class Presentation
        Public ReadOnly Property FullName As String
        Public Property Saved As Core.MsoTriState = Core.MsoTriState.msoTrue
        Public ReadOnly Property SlideShowSettings As SlideShowSettings
        Public ReadOnly Property Slides As New StandInList(Of Slide)
        Public ReadOnly Property HasTitleMaster As Core.MsoTriState = Core.MsoTriState.msoFalse
        Public ReadOnly Property TitleMaster As New Master
        Public ReadOnly Property Tags As New Tags
        Public ReadOnly Property Windows As New StandInList(Of DocumentWindow)

        Friend Sub New(ByVal app As Application, ByVal fileName As String)
            _FullName = fileName
            _SlideShowSettings = New SlideShowSettings(app, Me)
            Windows.List.Add(New DocumentWindow)
        End Sub
    End Class

    Public Class SlideShowSettings
        Private ReadOnly _app As Application
        Private ReadOnly _pres As Presentation
        Public Property LoopUntilStopped As Core.MsoTriState = Core.MsoTriState.msoFalse

        Friend Sub New(ByVal app As Application, ByVal pres As Presentation)
            _app = app
            _pres = pres
        End Sub

        Public Function Run() As SlideShowWindow
            Dim w As New SlideShowWindow(_app, _pres)
            _app.SlideShowWindows.List.Add(w)
            Return w
        End Function
    End Class

    Public Class SlideShowWindow
        Public ReadOnly Property Presentation As Presentation
        Public ReadOnly Property View As SlideShowView
        Public Property Width As Single
        Public Property Height As Single
        Public Property Left As Single
        Public Property Top As Single

        Friend Sub New(ByVal app As Application, ByVal pres As Presentation)
            _Presentation = pres
            _View = New SlideShowView(app, Me)
        End Sub

        Public Sub Activate()
        End Sub
    End Class

    Public Class SlideShowView
        Private ReadOnly _app As Application
        Private ReadOnly _window As SlideShowWindow
        Private ReadOnly _started As Date = Date.Now
        Public Property CurrentShowPosition As Integer = 1
        Public Property PointerType As PpSlideShowPointerType
        Public Property State As PpSlideShowState = PpSlideShowState.ppSlideShowRunning

        Friend Sub New(ByVal app As Application, ByVal window As SlideShowWindow)
            _app = app
            _window = window
        End Sub

        ''' <summary>Seconds since the slide show began.</summary>
        Public ReadOnly Property PresentationElapsedTime As Single
            Get
                Return CSng((Date.Now - _started).TotalSeconds)
            End Get
        End Property

        Public Sub [Exit]()
            _app.SlideShowWindows.List.Remove(_window)
        End Sub
    End Class

    Public Class DocumentWindow
        Public Property WindowState As PpWindowState = PpWindowState.ppWindowNormal
    End Class

    Public Class Master
        Public ReadOnly Property Shapes As New StandInList(Of Shape)
    End Class

    Public Class Slide
        Public ReadOnly Property Shapes As New StandInList(Of Shape)
        Public ReadOnly Property SlideShowTransition As New SlideShowTransition
        Public ReadOnly Property TimeLine As New TimeLine
    End Class

    Public Class SlideShowTransition
        Public Property Hidden As Core.MsoTriState = Core.MsoTriState.msoFalse
    End Class

    Public Class Shape
        Public Property Type As Core.MsoShapeType
    End Class

    Public Class TimeLine
        Public ReadOnly Property MainSequence As New Sequence
    End Class

    Public Class Sequence
        Public Function AddEffect(ByVal Shape As Shape, ByVal effectId As MsoAnimEffect, ByVal Level As MsoAnimateByLevel, ByVal trigger As MsoAnimTriggerType, ByVal Index As Integer) As Effect
            Return New Effect
        End Function
    End Class

    Public Class Effect
        Public ReadOnly Property EffectInformation As New EffectInformation
    End Class

    Public Class EffectInformation
        Public ReadOnly Property PlaySettings As New PlaySettings
    End Class

    Public Class PlaySettings
        Public Property LoopUntilStopped As Core.MsoTriState
        Public Property RewindMovie As Core.MsoTriState
        Public Property PlayOnEntry As Core.MsoTriState
    End Class

    ''' <summary>Name/value tags, 1-based.</summary>
    Public Class Tags
        Private ReadOnly _names As New System.Collections.Generic.List(Of String)
        Private ReadOnly _values As New System.Collections.Generic.List(Of String)

        Public ReadOnly Property Count As Integer
            Get
                Return _names.Count
            End Get
        End Property

        Public Function Name(ByVal index As Integer) As String
            Return _names(index - 1)
        End Function

        Public Function Value(ByVal index As Integer) As String
            Return _values(index - 1)
        End Function

        Public Sub Add(ByVal Name As String, ByVal Value As String)
            Delete(Name)
            _names.Add(Name.ToUpperInvariant)
            _values.Add(Value)
        End Sub

        Public Sub Delete(ByVal Name As String)
            Dim i As Integer = _names.IndexOf(Name.ToUpperInvariant)
            If i >= 0 Then
                _names.RemoveAt(i)
                _values.RemoveAt(i)
            End If
        End Sub
    End Class

End Namespace
