''' <summary>
''' The ticker the viewer shows over its layers: its schedule and running text, shown by frmTicker
''' on the ticker's own thread (StartTicker runs Start there) until Stop. frmTicker is WPF: where
''' it can't be made (under Mono) Start logs why, and the ticker keeps its schedule and text while
''' the viewer's other layers go on. The display is reached only in the methods below that name
''' it, so no other path shares a method with it.
''' </summary>
Public Class clsTicker
    Public Schedule As clsLocalDatabase.Schedule
    Private _text As String
    Private _frm As frmTicker

    Public Property TickerText As String
        Get
            Return _text
        End Get
        Set(ByVal value As String)
            _text = value
            If _frm IsNot Nothing Then ShowText()
        End Set
    End Property

    ''' <summary>Shows the ticker on this thread until Stop closes it.</summary>
    Public Sub Start()
        Try
            ShowTicker()
        Catch ex As Exception
            myLogging.LogEvent("Ticker " & Schedule.Name & " cannot be shown: " & ex.Message, EventLogEntryType.Error)
        End Try
        _frm = Nothing
    End Sub

    ''' <summary>
    ''' The text is the server's running text of the ticker; without one, the ticker's own: its
    ''' fixed text, or the rows of its database. The look comes from the schedule.
    ''' </summary>
    Public Sub ResetProperties()
        If Schedule.TickerText IsNot Nothing Then
            TickerText = Schedule.TickerText
        Else
            For Each t As Server.Ticker In myLocalDatabase.Tickers
                If t.DBID = Schedule.TickerID Then
                    If t.Mode = Server.TickerDisplayMode.DatabaseText Then
                        TickerText = GetDatabaseTickerText(t.Database, t.DataObject, t.DataField, t.RecordSeparator)
                    Else
                        TickerText = t.Text
                    End If
                End If
            Next
        End If
        If _frm IsNot Nothing Then ShowProperties()
    End Sub

    Public Sub BringToFront()
        If _frm IsNot Nothing Then ShowInFront()
    End Sub

    Public Sub [Stop]()
        If _frm IsNot Nothing Then CloseTicker()
    End Sub

    Private Sub ShowTicker()
        _frm = New frmTicker
        ResetProperties()
        _frm.Show()
        _frm.Start()
        Application.Run(_frm)
    End Sub

    Private Sub ShowText()
        _frm.TickerText = _text
    End Sub

    Private Sub ShowProperties()
        _frm.Background = Schedule.TickerBackColor
        _frm.ForeGround = Schedule.TickerFontColor
        _frm.FontFamily = Schedule.TickerFont
        _frm.FontSize = Schedule.TickerSize
        _frm.Speed = Schedule.TickerSpeed
        _frm.Direction = Schedule.TickerDirection
        _frm.Ticker1.TickerLocation = Schedule.TickerLocation
    End Sub

    Private Sub ShowInFront()
        _frm.BeginInvoke(New MethodInvoker(AddressOf _frm.BringToFront))
    End Sub

    Private Sub CloseTicker()
        Try
            _frm.Ticker1.StopTicker()
            _frm.BeginInvoke(New MethodInvoker(AddressOf _frm.Close))
        Catch ex As Exception
            myLogging.LogDebug("Ticker stop: " & ex.Message)
        End Try
    End Sub
End Class
