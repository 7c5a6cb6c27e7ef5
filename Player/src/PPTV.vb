' Runs a TV preview on the LTMM capture control `ltmmCapture` and lets callers change the channel,
' input type and volume. `Start` unlocks the toolkit, then wraps all of its setup in
' `EnterEdit`/`LeaveEdit`. That setup picks devices and the tuner input, tunes the scheduled
' channel, applies config-file overrides and sets the capture size. `mnSetupAutoScan_Click` fills
' `gchannelmap` with the channels that tune, and the `Channel` setter snaps requests onto that
' map. `gClose`, set by `Stop` and on dispose, cuts a running scan short. `UnlockSupport` unlocks
' the toolkit modules before use and locks them again afterwards.
Imports AxLTMMLib
Imports LTMMLib
Imports LMDSKernelLib2
Imports System.Windows.Forms


Public Class PPTV

    Enum TVInputMode
        Antenna = 1
        Cable = 2
    End Enum

    ''' <summary>
    ''' Backing field for `TVInput`; it holds the last value assigned and is never read back from
    ''' the tuner.
    ''' </summary>
    Private _tvinput As Integer

    Const SB_STATUS As Short = 1
    Const SB_CHANNEL As Short = 2
    Const SB_VIDEO As Short = 3
    Const SB_AUDIO As Short = 4

    ''' <summary>
    ''' Channels that answered during auto-scan, in ascending order. Only the first
    ''' `gchannelmapsize` entries are valid.
    ''' </summary>
    Dim gchannelmap() As Integer
    Public gchannelmapsize As Integer
    ''' <summary>
    ''' Checked once per channel by the auto-scan loop, so setting it from `Stop` or dispose ends a
    ''' scan early.
    ''' </summary>
    Public gClose As Boolean
    Public gszSettings As String

    ''' <summary>
    ''' The toolkit must be unlocked before the capture control is configured. `value.TVChannel` is
    ''' sent to the tuner as is, without the clamping and map snapping that the `Channel` setter
    ''' applies.
    ''' </summary>
    Sub Start(value As clsLocalDatabase.Schedule)

        'Unlock the LTMM SDK
        gszSettings = "VBTVViewerSettings"

        Dim lRet As Long

        Dim unlocker As New UnlockSupport
        ' An upper bound of -1 makes a zero-length array, so the extra-keys pass in `Unlock2` runs
        ' no iterations.
        Dim ppszExtraKey(-1) As String
        unlocker.Unlock("", ppszExtraKey)

        ' Every setting up to `LeaveEdit` at the end of this method is applied as one batch.
        ltmmCapture.EnterEdit()

        ltmmCapture.ShowDialogPreview = False
        ltmmCapture.PreviewSource = 0

        ltmmCapture.AudioBufferSize() = 0.125
        ltmmCapture.FrameRate = 30
        ltmmCapture.UseFrameRate = True
        ltmmCapture.Preview = True

        ' `BuildVideoInput` reads the inputs of the device chosen here, and `SelectTuner` then
        ' picks the tuner among those inputs, so these three calls keep this order.
        BuildDeviceMenu()

        BuildVideoInput()

        SelectTuner()

        gClose = False

        On Error GoTo TunerError

        If Not ltmmCapture.TVTuner Is Nothing Then
            ltmmCapture.TVTuner.SetChannel(value.TVChannel)
        End If
TunerError:
        DisplayChannel()

        ' A tuner error leaves its handler active, and an active handler traps no further error:
        ' -1 ends it, so the steps below are trapped as they say.
        On Error GoTo -1
        On Error GoTo 0

#If 1 Then
        ' From here a failing step is skipped and the next one runs, so a missing device or tuner
        ' still lets the method reach `LeaveEdit`.
        On Error Resume Next

        ltmmCapture.CloseCaptioning = False
        ltmmCapture.VideoWindowSizeMode = ltmmSizeMode.ltmmSizeModeStretch

        ' A selection of -1 means none is chosen, and input 1 is used as the fallback.
        If ltmmCapture.VideoInputs.Selection = -1 Then
            ltmmCapture.VideoInputs.Selection = 1
        End If

        Dim sz As String = ""
        Dim items As IltmmDevices

        ' Appending "" turns a missing setting into an empty string. The setting is 1-based: "2"
        ' selects device index 1.
        sz = myLogging.GetConfigFileSetting(_configfile, "VideoDeviceIndex") & ""
        If sz <> "" Then

            If IsNumeric(sz) Then
                items = ltmmCapture.VideoDevices
                items.Selection = sz - 1
                myLogging.LogDebug("VideoDeviceIndex " & sz)
            End If
        End If
        ' When no audio device was selected, the first one is used.
        If ltmmCapture.AudioDevices.Selection = -1 Then
            ltmmCapture.AudioDevices.Selection = 0
        End If

        sz = ""

        ' Same 1-based rule as the video setting; for example, "3" gives audio index 2.
        sz = myLogging.GetConfigFileSetting(_configfile, "AudioDevicesIndex") & ""
        If sz <> "" Then
            If IsNumeric(sz) Then
                items = ltmmCapture.AudioDevices
                items.Selection = sz - 1
                myLogging.LogDebug("AudioDevicesIndex " & sz)
            End If
        End If

        myLogging.LogDebug("Video devices selected " & ltmmCapture.VideoInputs.Selection)
        myLogging.LogDebug("Audio devices selected " & ltmmCapture.AudioDevices.Selection)

        items = ltmmCapture.VideoDevices
        myLogging.LogDebug("Video devices selected " & items.Selection)
        items = ltmmCapture.AudioDevices
        myLogging.LogDebug("Audio devices selected " & items.Selection)

        On Error Resume Next

        If Not ltmmCapture.TVTuner Is Nothing Then


            ' Going through the property also calls `SetInputType(0, 1)` on the tuner and logs the
            ' change.
            TVInput = TVInputMode.Antenna
            lRet = ltmmCapture.TVTuner.NumInputConnections
            If lRet = 0 Then

            Else

                ltmmCapture.TVTuner.ConnectInput = 0
            End If
            lRet = ltmmCapture.TVTuner.TVFormat


            lRet = ltmmCapture.TVTuner.NumInputConnections
            If lRet = 0 Then
                ' With no input connections the user is told so, and input 0 is not connected.
                MsgBox("No Input connections")
            Else
                ltmmCapture.TVTuner.ConnectInput = 0
            End If

            lRet = ltmmCapture.TVTuner.TVFormat

        End If

#End If

        ' Done inside the edit block so the chosen capture size is applied together with the
        ' settings above.
        SetDefaultSize()

        ltmmCapture.LeaveEdit()

    End Sub

    ''' <summary>
    ''' `gClose` is set first so a scan in progress stops at its next channel. Setting both
    ''' selections to -1 releases the devices, then the modules are locked again. Errors at any step
    ''' are ignored.
    ''' </summary>
    Sub [Stop]()

        On Error Resume Next

        'Turn off the preview
        gClose = True

        ltmmCapture.VideoDevices.Selection = -1
        ltmmCapture.AudioDevices.Selection = -1

        Dim unlocker As New UnlockSupport
        Dim ppszExtraKey(-1) As String
        ' An empty app ID falls back to the same default ID that `Unlock("")` used in `Start`, so
        ' this locks the same modules.
        unlocker.Lock("")

    End Sub

    Property Volume() As Integer

        Get
            Return ltmmCapture.Volume

        End Get
        Set(ByVal value As Integer)

            ltmmCapture.Volume = value

        End Set
    End Property

    ''' <summary>
    ''' The value is stored even when there is no tuner. With a tuner, input 0 is switched: 1 for
    ''' antenna, 0 for cable.
    ''' </summary>
    Property TVInput() As TVInputMode
        Get
            Return _tvinput
        End Get
        Set(ByVal value As TVInputMode)

            _tvinput = value


            If Not ltmmCapture.TVTuner Is Nothing Then

                Select Case value
                    Case TVInputMode.Antenna


                        ltmmCapture.TVTuner.SetInputType(0, 1)
                        myLogging.LogEvent("TV input set to antenna", EventLogEntryType.Information)

                    Case TVInputMode.Cable
                        ltmmCapture.TVTuner.SetInputType(0, 0)
                        myLogging.LogEvent("TV input set to cable", EventLogEntryType.Information)

                End Select

            End If

        End Set
    End Property


    ''' <summary>
    ''' Reads 0 when no tuner is present.
    ''' </summary>
    Property Channel As Integer
        Get
            Dim lCh As Integer

            If Not ltmmCapture.TVTuner Is Nothing Then
                lCh = ltmmCapture.TVTuner.Channel
            End If

            Return lCh

        End Get
        Set(value As Integer)

            ''Change the channel but within the list
            Dim lChannel As Integer
            Dim lMin As Integer
            Dim lMax As Integer

            If Not ltmmCapture.TVTuner Is Nothing Then

                lChannel = value

                lMin = ltmmCapture.TVTuner.ChannelMin
                lMax = ltmmCapture.TVTuner.ChannelMax

                ' An out-of-range request falls back to the lowest channel; with a range of 2 to
                ' 69, a request for 80 tunes 2.
                If lChannel < lMin Or lChannel > lMax Then
                    lChannel = lMin
                End If
                If gchannelmapsize <> 0 Then
                    Dim a As Integer
                    ' The loop walks back to the last map entry below the request, and the entry
                    ' after it is the smallest mapped channel at or above the request. With a map
                    ' of {3, 5, 9}: a request for 6 stops at index 1 and gives 9; a request for 2
                    ' ends the loop at a = -1 and gives 3.
                    For a = gchannelmapsize - 1 To 0 Step -1

                        If gchannelmap(a) < lChannel Then
                            Exit For
                        End If

                    Next

                    ' A request above every mapped channel wraps to the first one; with the map
                    ' above, 10 gives 3.
                    If a = gchannelmapsize - 1 Then
                        a = 0
                    Else

                        a += 1
                    End If

                    lChannel = gchannelmap(a)

                End If

                ltmmCapture.TVTuner.SetChannel(lChannel)
                myLogging.LogEvent("TV channel set to " & lChannel, EventLogEntryType.Information)

            End If

        End Set
    End Property

    ''' <summary>
    ''' Ends any running auto-scan when the form goes away.
    ''' </summary>
    Private Sub PPTV_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        gClose = True

    End Sub

    ''' <summary>
    ''' `Find` returns -1 when no input has that name, and the current input is then kept. The tuner
    ''' is always set to the antenna input type here, whatever `TVInput` holds.
    ''' </summary>
    Sub SelectTuner()

        Dim items As Integer
        Dim sz As String

        items = ltmmCapture.VideoInputs.Find("Video Tuner")

        If items <> -1 Then
            On Error Resume Next
            ltmmCapture.VideoInputs.Selection = items
        End If

        If Not ltmmCapture.TVTuner Is Nothing Then

            ltmmCapture.TVTuner.SetInputType(0, 1)
        End If

    End Sub

    ''' <summary>
    ''' Selects the first video input whenever at least one exists.
    ''' </summary>
    Sub BuildVideoInput()
        Dim i As Integer, sz As String, ncount As Short

        ncount = ltmmCapture.VideoInputs.Count

        If ncount > 0 Then
            sz = ltmmCapture.VideoInputs.Item(0).Name
            ltmmCapture.VideoInputs.Selection = 0

            For i = 1 To ncount - 1
                sz = ltmmCapture.VideoInputs.Item(i).Name
            Next
        End If

    End Sub
    ''' <summary>
    ''' Each list is cleared, then every device whose friendly name matches the first device's name
    ''' is selected in turn. The last match wins: with names A, B, A, index 2 ends up selected. Once
    ''' reached, `On Error Resume Next` stays active for the rest of the method.
    ''' </summary>
    Sub BuildDeviceMenu()
        Dim i As Short
        Dim sz1, sz2 As String
        Dim ncount As Short

        ncount = ltmmCapture.VideoDevices.Count
        If ncount > 0 Then
            sz1 = ltmmCapture.VideoDevices.Item(0).FriendlyName
            ltmmCapture.VideoDevices.Selection = -1
            For i = 0 To ncount - 1
                sz2 = ltmmCapture.VideoDevices.Item(i).FriendlyName
                If sz1 = sz2 Then
                    On Error Resume Next
                    ltmmCapture.VideoDevices.Selection = i
                End If
            Next i
        End If

        ncount = ltmmCapture.AudioDevices.Count
        If ncount > 0 Then
            sz1 = ltmmCapture.AudioDevices.Item(0).FriendlyName


            ltmmCapture.AudioDevices.Selection = -1
            For i = 0 To ncount - 1
                sz2 = ltmmCapture.AudioDevices.Item(i).FriendlyName
                If sz1 = sz2 Then
                    On Error Resume Next
                    ltmmCapture.AudioDevices.Selection = i
                End If
            Next i
        End If

    End Sub

    Private Sub PPTV_MouseClick(sender As Object, e As MouseEventArgs) Handles Me.MouseClick

        If e.Button = Windows.Forms.MouseButtons.Right Then

        End If

    End Sub

    ''' <summary>
    ''' Tries `AutoTune` on every channel from min to max and records each one that returns nonzero.
    ''' `DoEvents` keeps the form responsive so `gClose` can be set mid-scan. The array gets upper
    ''' bound max - min + 1; for a range of 2 to 69 that is 69 slots for 68 channels.
    ''' </summary>
    Sub mnSetupAutoScan_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)

        Dim lChannel, lChannelStep, i As Integer
        Dim lMin As Integer
        Dim lMax As Integer
        Dim sz As String
        If Not ltmmCapture.TVTuner Is Nothing Then


            lMin = ltmmCapture.TVTuner.ChannelMin
            lMax = ltmmCapture.TVTuner.ChannelMax
            lChannel = ltmmCapture.TVTuner.Channel
            ReDim Preserve gchannelmap(lMax - lMin + 1)
            gchannelmapsize = 0

            On Error GoTo TunerError
            Dim ret As Integer
            For lChannel = lMin To lMax

                ' Leaving here skips `StoreAutoTune`, but the channels found so far stay in the
                ' map with their count.
                If gClose = True Then Exit Sub
                ret = 0
                ret = ltmmCapture.TVTuner.AutoTune(lChannel)

                If ret <> 0 Then
                    gchannelmap(gchannelmapsize) = lChannel
                    gchannelmapsize += 1
                End If

                Application.DoEvents()
            Next
' This point is reached after a full scan or on a tuner error, so the channels found so far are
' stored either way. A tuner error's handling ends here, so the steps below are trapped again.
TunerError:
            On Error GoTo -1
            On Error Resume Next
            ' Saves the tuner's auto-tune results.
            ltmmCapture.TVTuner.StoreAutoTune()

            On Error Resume Next

            For i = 0 To gchannelmapsize - 1

                sz = "ChannelMap" & CStr(i)

            Next

            If gchannelmapsize <> 0 Then
                On Error Resume Next
                ' After a scan, the first channel that answered is tuned.
                ltmmCapture.TVTuner.SetChannel(gchannelmap(0))

            End If


        End If

    End Sub


    Private Sub DisplayChannel()

        Dim lChannel As Integer
        Dim lTuningSpace As Integer
        Dim lErr As Long
        Dim sz As String

        If Not ltmmCapture.TVTuner Is Nothing Then


            lChannel = ltmmCapture.TVTuner.Channel

            sz = "Channel " & CStr(lChannel)

        End If

    End Sub


    ''' <summary>
    ''' `True` clears the compressor selection; `False` selects the named compressor if `Find`
    ''' locates it, otherwise it leaves the selection alone. The return value only reports whether
    ''' the compressor collection exists.
    ''' </summary>
    Private Function AddVideoCompressor(ByVal [remove] As Boolean) As Boolean
        Dim lCount As Long
        Dim nFilterID As Integer

        Dim pCompressors As IltmmCompressors
        pCompressors = ltmmCapture.VideoCompressors
        If pCompressors IsNot Nothing Then
            If [remove] Then
                pCompressors.Selection = -1
            Else
                nFilterID = pCompressors.Find("@device:sw:{33D9A760-90C8-11D0-BD43-00A0C911CE86}\LEAD MCMP/MJPEG Codec (2.0)")
                If nFilterID <> -1 Then
                    pCompressors.Selection = nFilterID
                End If
            End If
            Return True
        End If

        Return False
    End Function
    ''' <summary>
    ''' Works like `AddVideoCompressor`, but on the audio compressor list and entry.
    ''' </summary>
    Private Function AddAudioCompressor([remove] As Boolean) As Boolean
        Dim pCompressors As IltmmCompressors
        pCompressors = ltmmCapture.AudioCompressors
        If pCompressors IsNot Nothing Then
            If [remove] Then
                pCompressors.Selection = -1
            Else
                Dim nFilterID As Integer
                nFilterID = pCompressors.Find("@device:sw:{33D9A761-90C8-11D0-BD43-00A0C911CE86}\LEAD Vorbis Encoder")
                If nFilterID <> -1 Then
                    pCompressors.Selection = nFilterID
                End If
            End If
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Logs every available capture size and defaults to the last one. If both width and height are
    ''' set in the config and `Find` matches them, that size is used instead. Any exception is
    ''' logged rather than rethrown.
    ''' </summary>
    Private Sub SetDefaultSize()
        Try
            Dim nSize As Long
            Dim pSizes As IltmmCaptureSizes
            Dim dSize As Double
            pSizes = ltmmCapture.VideoCaptureSizes
            For dSize = 0 To pSizes.Count - 1
                myLogging.LogEvent(dSize & " " & pSizes.Item(dSize).Width & " " & pSizes.Item(dSize).Height, EventLogEntryType.Information)
            Next

            pSizes = ltmmCapture.VideoCaptureSizes

            If pSizes IsNot Nothing Then

                pSizes.Selection = pSizes.Count - 1

                Dim sz As String
                sz = ""
                Dim a, b As String
                a = myLogging.GetConfigFileSetting(_configfile, "TVTunerWidth") & ""
                b = myLogging.GetConfigFileSetting(_configfile, "TVTunerHeight") & ""
                If (a <> "" And b <> "") Then

                    nSize = pSizes.Find(a, b)
                    ' `Find` returns a negative index when nothing matches, and the last size then
                    ' stays selected.
                    If nSize >= 0 Then
                        myLogging.LogEvent("Sizes set to " & nSize & " " & pSizes.Item(nSize).Width & " " & pSizes.Item(nSize).Height, EventLogEntryType.Information)
                        pSizes.Selection = nSize
                    End If
                End If
            End If

        Catch ex As Exception
            myLogging.LogEvent(ex.Message, EventLogEntryType.Information)

        End Try

    End Sub


    ''' <summary>
    ''' Rounds to two decimals through `CShort`, which rounds halves to even. For example, 3.14159
    ''' gives 314 and then 3.14, and 0.125 gives 12.5, then 12, then 0.12. Values beyond about
    ''' ±327.67 overflow `Short` and throw.
    ''' </summary>
    Function MyCStr(val As Double) As String
        Dim lRet As String
        val = CShort(val * 100) / 100
        lRet = val
        Return lRet
    End Function

End Class
''' <summary>
''' Unlocks and locks the toolkit's modules through the kernel object under one application ID.
''' </summary>
Public Class UnlockSupport
    Public Const IDC_ARROW As Short = 32512
    Public Const IDC_WAIT As Short = 32514
    Public Declare Function SetCursor Lib "user32" (ByVal hCursor As Integer) As Integer
    Public Declare Function LoadCursor Lib "user32" Alias "LoadCursorA" (ByVal hInstance As Integer, ByVal lpCursorName As Integer) As Integer


    ''' <summary>
    ''' Used whenever the caller passes an empty application ID.
    ''' </summary>
    Private Const SZ_DEFAULTAPPID As String = "LEADTOOLS Multimedia Application"
    Public Const LTMM_SERIAL_NUMBER As String = "YOUR-LTMM-SERIAL-NUMBER"

    'Placeholder for additional keys that should be held unlocked
    Public DummyKeys() As String

    'This function returns the base keys needed by this project.  Other functions
    '  in this project will need more keys, and will build on this list
    Function GetBaseKeys() As String()
        ' One-element key list, which `Unlock` passes to `Unlock2` before any extra keys.
        Dim ppszKeys(0) As String

        ppszKeys(0) = LTMM_SERIAL_NUMBER

        GetBaseKeys = ppszKeys

    End Function

    ''' <summary>
    ''' Base keys are applied first, then the extra keys. Any exception from either pass is
    ''' swallowed.
    ''' </summary>
    Sub Unlock(ByVal pszAppID As String, ByVal ppszExtraKeys() As String)

        If pszAppID.Length = 0 Then
            pszAppID = SZ_DEFAULTAPPID
        End If

        Dim kernel As New LMDSKernel2Class()

        Try
            Unlock2(kernel, pszAppID, GetBaseKeys())
            Unlock2(kernel, pszAppID, ppszExtraKeys)
        Catch
        End Try

    End Sub

    Sub Unlock2(ByVal pKernel As LMDSKernel2Class, ByVal pszAppID As String, ByVal ppszKeys() As String)
        Dim i As Integer
        Dim pszKey As String

        On Error Resume Next

        For i = 0 To ppszKeys.Length - 1
            pszKey = ppszKeys(i)
            ' Empty keys are skipped, and errors from a single key do not stop the remaining ones.
            If pszKey.Length > 0 Then
                pKernel.UnlockModule(pszKey, 2, pszAppID)
            End If
        Next i

    End Sub

    ''' <summary>
    ''' Locks every module under the given, or default, application ID; errors are ignored.
    ''' </summary>
    Sub Lock(ByVal pszAppID As String)

        If pszAppID.Length = 0 Then
            pszAppID = SZ_DEFAULTAPPID
        End If

        Dim kernel As New LMDSKernel2Class

        Try
            kernel.LockModules(pszAppID, 2)
        Catch
        End Try

    End Sub

End Class
