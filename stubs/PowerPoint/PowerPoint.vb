' Stand-in for PowerPoint's object model (Microsoft.Office.Interop.PowerPoint and the shared
' Microsoft.Office.Core enums); PowerPoint does not exist here. It renders nothing and raises no
' events. It keeps the open presentations with their slides and the running slide shows with
' their positions; every other value is kept as it is given.
' Rule for slides: Presentations.Open reads the file as text, one slide per non-blank line, the
' line giving the seconds after which the show moves on from that slide
' (SlideShowTransition.AdvanceTime, invariant culture). A file that can't be read so is not opened
' (Open throws).
' Rule for shows: SlideShowSettings.Run starts a window on its own clock. Its
' View.CurrentShowPosition is the slide whose time holds the seconds since Run, by the slides'
' AdvanceTime as they stand. Past the last slide a show that loops (LoopUntilStopped when Run was
' called) starts over; one that doesn't has ended and its window leaves SlideShowWindows (a show
' without slides ends at once). View.Exit ends a show, Presentation.Close takes a presentation
' away.
' Rule for Quit: the presentations and shows are gone, and from then on Presentations,
' SlideShowWindows and Quit throw COMException 0x800706BA (the RPC server is unavailable), as a
' PowerPoint that has gone away does.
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
        Private ReadOnly _presentations As New Presentations(Me)
        Private ReadOnly _windows As New SlideShowWindows
        Private _gone As Boolean
        Public Property WindowState As PpWindowState = PpWindowState.ppWindowNormal
        Public Property DisplayAlerts As PpAlertLevel
        Public Property ShowStartupDialog As Core.MsoTriState

        Public ReadOnly Property Presentations As Presentations
            Get
                Answer()
                Return _presentations
            End Get
        End Property

        ''' <summary>The running shows; a show that has ended leaves the list here.</summary>
        Public ReadOnly Property SlideShowWindows As SlideShowWindows
            Get
                Answer()
                SyncLock _windows.List
                    _windows.List.RemoveAll(Function(w) w.View.Ended)
                End SyncLock
                Return _windows
            End Get
        End Property

        Public Sub Quit()
            Answer()
            _gone = True
            _presentations.List.Clear()
            SyncLock _windows.List
                _windows.List.Clear()
            End SyncLock
        End Sub

        Private Sub Answer()
            If _gone Then Throw New System.Runtime.InteropServices.COMException("The RPC server is unavailable. (Exception from HRESULT: 0x800706BA)", &H800706BA)
        End Sub

        Friend Sub AddWindow(ByVal w As SlideShowWindow)
            SyncLock _windows.List
                _windows.List.Add(w)
            End SyncLock
        End Sub

        Friend Sub RemoveWindow(ByVal w As SlideShowWindow)
            SyncLock _windows.List
                _windows.List.Remove(w)
            End SyncLock
        End Sub
    End Class

    Public Class SlideShowWindows
        Inherits StandInList(Of SlideShowWindow)
    End Class

    Public Class Presentations
        Inherits StandInList(Of Presentation)
        Private ReadOnly _app As Application

        Friend Sub New(ByVal app As Application)
            _app = app
        End Sub

        Public Function Open(ByVal FileName As String, Optional ByVal [ReadOnly] As Core.MsoTriState = Core.MsoTriState.msoFalse, Optional ByVal Untitled As Core.MsoTriState = Core.MsoTriState.msoFalse, Optional ByVal WithWindow As Core.MsoTriState = Core.MsoTriState.msoTrue) As Presentation
            Dim p As New Presentation(_app, FileName)
            For Each line As String In System.IO.File.ReadAllLines(FileName)
                If line.Trim <> "" Then
                    Dim s As New Slide
                    s.SlideShowTransition.AdvanceTime = Single.Parse(line, System.Globalization.CultureInfo.InvariantCulture)
                    p.Slides.List.Add(s)
                End If
            Next
            List.Add(p)
            Return p
        End Function
    End Class

    Public Class Presentation
        Private ReadOnly _app As Application
        Public ReadOnly Property FullName As String
        Public Property Saved As Core.MsoTriState = Core.MsoTriState.msoTrue
        Public ReadOnly Property SlideShowSettings As SlideShowSettings
        Public ReadOnly Property Slides As New StandInList(Of Slide)
        Public ReadOnly Property HasTitleMaster As Core.MsoTriState = Core.MsoTriState.msoFalse
        Public ReadOnly Property TitleMaster As New Master
        Public ReadOnly Property Tags As New Tags
        Public ReadOnly Property Windows As New StandInList(Of DocumentWindow)
        Public ReadOnly Property PageSetup As New PageSetup

        Friend Sub New(ByVal app As Application, ByVal fileName As String)
            _app = app
            _FullName = fileName
            _SlideShowSettings = New SlideShowSettings(app, Me)
            Windows.List.Add(New DocumentWindow)
        End Sub

        Public Sub Close()
            _app.Presentations.List.Remove(Me)
        End Sub
    End Class

    ''' <summary>Slide size in points, PowerPoint's 4:3 default.</summary>
    Public Class PageSetup
        Public Property SlideWidth As Single = 720
        Public Property SlideHeight As Single = 540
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
            _app.AddWindow(w)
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
        Private ReadOnly _loops As Boolean
        Private ReadOnly _started As Date = Date.Now
        Private _exited As Boolean
        Public Property PointerType As PpSlideShowPointerType
        Public Property State As PpSlideShowState = PpSlideShowState.ppSlideShowRunning

        Friend Sub New(ByVal app As Application, ByVal window As SlideShowWindow)
            _app = app
            _window = window
            _loops = window.Presentation.SlideShowSettings.LoopUntilStopped <> Core.MsoTriState.msoFalse
        End Sub

        ''' <summary>Seconds since the slide show began.</summary>
        Public ReadOnly Property PresentationElapsedTime As Single
            Get
                Return CSng((Date.Now - _started).TotalSeconds)
            End Get
        End Property

        ''' <summary>The slide whose time holds the seconds since Run; the last once it has ended.</summary>
        Public ReadOnly Property CurrentShowPosition As Integer
            Get
                Dim slides As System.Collections.Generic.List(Of Slide) = _window.Presentation.Slides.List
                Dim t As Double = PresentationElapsedTime
                If _loops AndAlso ShowTime() > 0 Then t = t Mod ShowTime()
                For i As Integer = 1 To slides.Count
                    t -= slides(i - 1).SlideShowTransition.AdvanceTime
                    If t < 0 Then Return i
                Next
                Return slides.Count
            End Get
        End Property

        Friend ReadOnly Property Ended As Boolean
            Get
                Return _exited OrElse ShowTime() <= 0 OrElse (Not _loops AndAlso PresentationElapsedTime >= ShowTime())
            End Get
        End Property

        Private Function ShowTime() As Double
            Dim total As Double = 0
            For Each s As Slide In _window.Presentation.Slides.List
                total += s.SlideShowTransition.AdvanceTime
            Next
            Return total
        End Function

        Public Sub [Exit]()
            _exited = True
            _app.RemoveWindow(_window)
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
        Public Property AdvanceTime As Single
    End Class

    Public Class Shape
        Public Property Type As Core.MsoShapeType
        Public Property LockAspectRatio As Core.MsoTriState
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
