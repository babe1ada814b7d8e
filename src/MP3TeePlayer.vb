' Plays an MP3 file through a DirectShow graph and also hands its decoded audio to listeners as
' resampled bytes. The graph runs a file source, splitter and decoder into a tee. The tee feeds
' the default DirectSound renderer and a sample grabber that ends in a null renderer. The
' GraphState flags record which parts exist or are connected, and the build and teardown methods
' check and update them under one lock, so repeated calls do nothing. Grabbed buffers move from
' the streaming thread to the form thread with BeginInvoke, are resampled there and are raised
' through TeeEvent, which also signals start and stop.
Imports DirectShowLib
Imports System.Runtime.InteropServices
Imports System.IO
Public Class MP3TeePlayer
    Implements ISampleGrabberCB


    ''' <summary>
    ''' Raised with a Boolean when playback starts or stops, and with a byte array for each
    ''' resampled buffer; every raise happens on the form thread.
    ''' </summary>
    Public Event TeeEvent As EventHandler(Of TeeEventArgs)

    'For constants, see MSDN or qedit.h
    Private Const WM_APP As Int32 = &H8000
    ''' <summary>
    ''' Posted to the form by the graph's event interface, which ConnectOutput sets up, and drained
    ''' in WndProc.
    ''' </summary>
    Private Const WM_GRAPHNOTIFY As Int32 = WM_APP + 1
    Private Const WAVE_FORMAT_PCM As Int16 = 1
    ''' <summary>
    ''' Filters are found by exact display name within a device category, so these strings must
    ''' match the names the system registers.
    ''' </summary>
    Private Const SrcName As String = "File Source (Async.)"
    Private Const SplitName As String = "MPEG-I Stream Splitter"
    Private Const DecName As String = "MP3 Decoder DMO"
    Private Const TeeName As String = "Infinite Pin Tee Filter"
    Private Const OutName As String = "Default DirectSound Device"
    Private Const GrabName As String = "SampleGrabber"
    Private Const NullName As String = "Null Renderer"

    ''' <summary>
    ''' Signature used to pass a grabbed buffer from the streaming thread to ProcessBuffer on the
    ''' form thread.
    ''' </summary>
    Private Delegate Sub ProcessBufferProc(ByVal Buffer As NativeBuffer)

    ''' <summary>
    ''' Bit flags that build steps set and teardown steps clear. InputMask groups the input kinds,
    ''' at present only MP3Input, so ContainsState(InputMask) asks whether any input chain exists.
    ''' </summary>
    <Flags()>
    Private Enum GraphState As Integer
        None = 0
        Infra = 1
        Output = 2
        MP3Input = 4
        InputMask = 0 Or MP3Input
        InputConnected = 4096
        OutputConnected = 8192
        Playing = 16384
        Failed = 32768
    End Enum

    ''' <summary>
    ''' Current combination of GraphState bits; for example 4101 is InputConnected (4096) plus
    ''' MP3Input (4) plus Infra (1).
    ''' </summary>
    Private _graphstate As GraphState
    ''' <summary>
    ''' The build, connect, play and teardown methods hold this lock around their checks and changes
    ''' of _graphstate.
    ''' </summary>
    Private _lock As Object = New Object
    Private _graph As IFilterGraph2
    Private _ctrl As IMediaControl
    Private _evnt As IMediaEventEx
    Private _seek As IMediaSeeking
    Private _builder As ICaptureGraphBuilder2
    ''' <summary>
    ''' Registers the graph in the running object table, so external graph viewers can inspect it
    ''' while it exists.
    ''' </summary>
    Private _rot As DsROTEntry

    ''' <summary>
    ''' Output side, created by CreateOutput: the tee, audio renderer, sample grabber and null
    ''' renderer.
    ''' </summary>
    Private _tee As IBaseFilter
    Private _out As IBaseFilter
    Private _grab As IBaseFilter
    Private _null As IBaseFilter
    ''' <summary>
    ''' Input side, created by CreateMP3Input.
    ''' </summary>
    Private _src As IBaseFilter
    Private _split As IBaseFilter
    Private _dec As IBaseFilter

    ''' <summary>
    ''' Converts each grabbed PCM buffer to the fixed output format set in ConfigureResampler.
    ''' </summary>
    Private _resam As Resampler = New Resampler()

    Public Sub New()


        InitializeComponent()
    End Sub

    ''' <summary>
    ''' True only when every bit of Mask is set; with state Infra Or Output (3), HasState(Output Or
    ''' Playing) is False because bit 16384 is clear.
    ''' </summary>
    Private Function HasState(ByVal Mask As GraphState) As Boolean
        Return ((_graphstate And Mask) = Mask)
    End Function

    ''' <summary>
    ''' True when any bit of Mask is set; with state 3, ContainsState(Output Or Playing) is True.
    ''' </summary>
    Private Function ContainsState(ByVal Mask As GraphState) As Boolean
        Return ((_graphstate And Mask) > 0)
    End Function

    Private Sub IncludeState(ByVal Mask As GraphState)
        _graphstate = (_graphstate Or Mask)
    End Sub

    Private Sub ExcludeState(ByVal Mask As GraphState)
        _graphstate = (_graphstate And Not Mask)
    End Sub

    ''' <summary>
    ''' Finds the device in Category whose name equals Name exactly, adds it to the graph through
    ''' its moniker and returns the new filter. Every enumerated device is disposed before the
    ''' HRESULT is checked, so they are released on success and on failure alike. If no name
    ''' matches, an exception is thrown.
    ''' </summary>
    Private Function AddFilter(ByVal Name As String, ByVal Category As Guid) As IBaseFilter

        Dim hr As Integer
        Dim ret As IBaseFilter = Nothing
        Dim Found As DsDevice
        Dim Devices As DsDevice() = DsDevice.GetDevicesOfCat(Category)

        Found = Nothing

        For Each Device In Devices
            If Device.Name = Name Then
                Found = Device
                Exit For
            End If
        Next
        If Found IsNot Nothing Then
            hr = _graph.AddSourceFilterForMoniker(Found.Mon, Nothing, Found.Name, ret)
            For Each Device In Devices
                Device.Dispose()
            Next
            DsError.ThrowExceptionForHR(hr)
            Return ret
        Else
            For Each Device In Devices
                Device.Dispose()
            Next
            Throw New Exception("Filter not found")
        End If

    End Function

    ''' <summary>
    ''' Most filters used here come from the legacy DirectShow filter category.
    ''' </summary>
    Private Function AddFilter(ByVal Name As String) As IBaseFilter
        Return AddFilter(Name, FilterCategory.LegacyAmFilterCategory)
    End Function

    Private Sub ReleaseComObject(ByRef ComObject As Object)
        If ComObject IsNot Nothing Then
            ' Only a COM object has a reference count to release.
            If Marshal.IsComObject(ComObject) Then Marshal.ReleaseComObject(ComObject)
            ComObject = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Unhooks a filter's first input pin from its upstream neighbour. The test against 0 checks
    ''' for S_OK from ConnectedTo, so for an unconnected pin the upstream step is skipped and only
    ''' its own Disconnect runs.
    ''' </summary>
    Private Sub DisconnectInputPin(ByVal Filter As IBaseFilter)
        Dim hr As Integer
        Dim input As IPin = Nothing
        Dim output As IPin = Nothing

        ' Takes the first input pin whether or not it is connected. Disconnect breaks one end
        ' only, so the upstream output pin it is connected to is disconnected as well.
        hr = _builder.FindPin(Filter, PinDirection.Input, Nothing, Nothing, False, 0, input)
        DsError.ThrowExceptionForHR(hr)
        If input.ConnectedTo(output) = 0 Then
            hr = _graph.Disconnect(output)
            DsError.ThrowExceptionForHR(hr)
            ReleaseComObject(CObj(output))
        End If
        hr = _graph.Disconnect(input)
        DsError.ThrowExceptionForHR(hr)

        ReleaseComObject(CObj(input))
    End Sub

    ''' <summary>
    ''' Removes the filter from the graph before releasing it; Nothing is skipped, so teardown also
    ''' works on a partly built graph.
    ''' </summary>
    Private Sub RemoveFilter(ByRef Filter As IBaseFilter)
        If Filter IsNot Nothing Then
            _graph.RemoveFilter(Filter)
            ReleaseComObject(CObj(Filter))
        End If

    End Sub

    ''' <summary>
    ''' Connects the first unconnected output pin of Source directly to the first unconnected input
    ''' pin of Sink, with no intermediate filters and no fixed media type. Because only free pins
    ''' are chosen, the second connection from the tee in ConnectOutput uses a different output pin
    ''' from the first.
    ''' </summary>
    Private Sub Connect(ByVal Source As IBaseFilter, ByVal Sink As IBaseFilter)
        Dim hr As Integer
        Dim input As IPin = Nothing
        Dim output As IPin = Nothing

        hr = _builder.FindPin(Source, PinDirection.Output, Nothing, Nothing, True, 0, output)
        DsError.ThrowExceptionForHR(hr)
        hr = _builder.FindPin(Sink, PinDirection.Input, Nothing, Nothing, True, 0, input)
        DsError.ThrowExceptionForHR(hr)

        hr = _graph.ConnectDirect(output, input, Nothing)
        DsError.ThrowExceptionForHR(hr)

        ReleaseComObject(CObj(output))
        ReleaseComObject(CObj(input))

    End Sub

    ''' <summary>
    ''' Unhooks the output filters' inputs, downstream first, ending with the tee's input so the
    ''' decoder is freed from the tee too; the filters stay in the graph for a later reconnect.
    ''' </summary>
    Private Sub DisconnectOutput()
        SyncLock (_lock)
            If HasState(GraphState.OutputConnected) Then
                DisconnectInputPin(_null)
                DisconnectInputPin(_grab)
                DisconnectInputPin(_out)
                DisconnectInputPin(_tee)
                ExcludeState(GraphState.OutputConnected)
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Stops a running graph and rewinds it to position 0, so the next Play starts from the
    ''' beginning. GetState with a timeout of -1 waits for any pending state change; a non-zero
    ''' result skips the stop, but Playing is still cleared.
    ''' </summary>
    Private Sub StopGraph()
        Dim FState As FilterState
        SyncLock (_lock)
            If HasState(GraphState.Playing) Then
                If _ctrl.GetState(-1, FState) = 0 Then
                    If FState = FilterState.Running Then
                        _ctrl.Stop()
                        _seek.SetPositions(New DsLong(0), AMSeekingSeekingFlags.AbsolutePositioning, Nothing, AMSeekingSeekingFlags.NoPositioning)
                        _resam.StopResampling()

                    End If
                End If
                ExcludeState(GraphState.Playing)
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' The resampler is started before the graph runs so it is ready for the first grabbed buffer;
    ''' if the graph is already running, only the Playing flag is set.
    ''' </summary>
    Private Sub PlayGraph()
        Dim FState As FilterState
        SyncLock (_lock)
            If Not HasState(GraphState.Playing Or GraphState.Failed) Then
                If _ctrl.GetState(-1, FState) = 0 Then
                    If FState <> FilterState.Running Then
                        _resam.StartResampling()
                        _ctrl.Run()
                    End If
                End If
                IncludeState(GraphState.Playing)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Unhooks the tee input first if it is connected, then removes the filters of the input kind
    ''' named by the mask bits, and clears both that kind and InputConnected.
    ''' </summary>
    Private Sub RemoveInput()
        SyncLock (_lock)
            If ContainsState(GraphState.InputMask) Then
                If HasState(GraphState.InputConnected) Then DisconnectInputPin(_tee)
                Select Case _graphstate And GraphState.InputMask
                    Case GraphState.MP3Input
                        RemoveFilter(_dec)
                        RemoveFilter(_split)
                        RemoveFilter(_src)
                End Select
                ExcludeState(GraphState.InputMask Or GraphState.InputConnected)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removes the output filters and detaches the notify window so no more graph events are posted
    ''' to the form; OutputConnected is cleared with Output because removed filters keep no
    ''' connections.
    ''' </summary>
    Private Sub RemoveOutput()
        Dim hr As Integer
        SyncLock (_lock)
            If HasState(GraphState.Output) Then
                RemoveFilter(_null)
                RemoveFilter(_grab)
                RemoveFilter(_out)
                RemoveFilter(_tee)
                _resam.StopResampling()
                hr = _evnt.SetNotifyWindow(IntPtr.Zero, 0, IntPtr.Zero)
                DsError.ThrowExceptionForHR(hr)

                ExcludeState(GraphState.Output Or GraphState.OutputConnected)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Control, seeking and event interfaces are casts of the same graph object. SetFiltergraph
    ''' binds the builder to this graph, which FindPin in Connect and DisconnectInputPin relies on.
    ''' </summary>
    Private Sub CreateInfrastructure()
        Dim hr As Integer
        SyncLock (_lock)
            If Not HasState(GraphState.Infra) Then
                'Create Interfaces
                _graph = CType(New FilterGraph(), IFilterGraph2)
                _ctrl = CType(_graph, IMediaControl)
                _seek = CType(_graph, IMediaSeeking)
                _evnt = CType(_graph, IMediaEventEx)
                _builder = CType(New CaptureGraphBuilder2(), ICaptureGraphBuilder2)
                _rot = New DsROTEntry(_graph)

                hr = _builder.SetFiltergraph(CType(_graph, IGraphBuilder))
                DsError.ThrowExceptionForHR(hr)

                IncludeState(GraphState.Infra)
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Only the builder and graph are released; the interface fields are just cleared because they
    ''' share the graph object.
    ''' </summary>
    Private Sub RemoveInfrastructure()
        SyncLock (_lock)
            If HasState(GraphState.Infra) Then
                _rot.Dispose()
                _rot = Nothing

                ReleaseComObject(CObj(_builder))
                ReleaseComObject(CObj(_graph))

                _ctrl = Nothing
                _seek = Nothing
                _evnt = Nothing

                ExcludeState(GraphState.Infra)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Select file is disabled while playing, and Play needs a connected input with no Failed bit;
    ''' with state 0 at load, only Select file is enabled.
    ''' </summary>
    Private Sub EnableControls()
        If HasState(GraphState.Playing) Then
            btnSelectFile.Enabled = False
            btnPlay.Enabled = False
            btnStop.Enabled = True
        Else
            btnSelectFile.Enabled = True
            btnPlay.Enabled = HasState(GraphState.Failed) = False AndAlso HasState(GraphState.InputConnected)
            btnStop.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Loads Filename into the async file source and chains it through the splitter into the
    ''' decoder; ConnectInput later ties the decoder's output to the tee.
    ''' </summary>
    Private Sub CreateMP3Input(ByVal Filename As String)
        Dim hr As Integer
        SyncLock (_lock)
            If Not HasState(GraphState.MP3Input) Then

                _src = AddFilter(SrcName)
                hr = CType(_src, IFileSourceFilter).Load(Filename, Nothing)
                DsError.ThrowExceptionForHR(hr)

                _split = AddFilter(SplitName)
                _dec = AddFilter(DecName)
                ' Set before connecting, so RemoveInput also removes a chain that fails to connect.
                IncludeState(GraphState.MP3Input)

                Connect(_src, _split)
                Connect(_split, _dec)
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Returns the wave format on the first output pin of InputEnd, which must already be connected
    ''' because the connection's media type is read. Only plain PCM with no extra format bytes
    ''' (cbSize 0) is accepted; anything else throws after the media type and pin are freed.
    ''' </summary>
    Private Function GetSourceFormat(ByVal InputEnd As IBaseFilter) As WaveFormatEx
        Dim hr As Integer
        Dim pin As IPin = Nothing
        Dim mt As AMMediaType
        Dim wf As WaveFormatEx = Nothing

        hr = _builder.FindPin(InputEnd, PinDirection.Output, Nothing, Nothing, False, 0, pin)
        DsError.ThrowExceptionForHR(hr)

        mt = New AMMediaType

        hr = pin.ConnectionMediaType(mt)
        DsError.ThrowExceptionForHR(hr)

        If mt.formatType = FormatType.WaveEx Then
            wf = CType(Marshal.PtrToStructure(mt.formatPtr, GetType(WaveFormatEx)), WaveFormatEx)

            If wf.cbSize <> 0 OrElse wf.wFormatTag <> WAVE_FORMAT_PCM Then
                wf = Nothing
            End If
        End If

        DsUtils.FreeAMMediaType(mt)

        ReleaseComObject(CObj(pin))

        If wf Is Nothing Then
            Throw New Exception("No useable input format found")
        Else
            Return wf
        End If
    End Function

    ''' <summary>
    ''' Restricts the grabber to the exact PCM format the decoder delivers, then registers this form
    ''' as callback; mode 1 makes the grabber call BufferCB with a raw pointer rather than SampleCB.
    ''' </summary>
    Private Sub ConfigureSampleGrabber(ByVal InputEnd As IBaseFilter)
        Dim hr As Integer
        Dim mt As AMMediaType

        Dim wf As WaveFormatEx = GetSourceFormat(InputEnd)
        mt = New AMMediaType()

        mt.majorType = MediaType.Audio
        mt.subType = MediaSubType.PCM
        mt.formatType = FormatType.WaveEx
        mt.formatSize = Marshal.SizeOf(wf)
        mt.formatPtr = Marshal.AllocCoTaskMem(mt.formatSize)
        Marshal.StructureToPtr(wf, mt.formatPtr, False)

        hr = CType(_grab, ISampleGrabber).SetMediaType(mt)
        ' The format block is freed before the HRESULT check, so it is released even when
        ' SetMediaType fails.
        DsUtils.FreeAMMediaType(mt)
        DsError.ThrowExceptionForHR(hr)

        hr = CType(_grab, ISampleGrabber).SetCallback(Me, 1)
        DsError.ThrowExceptionForHR(hr)

    End Sub

    ''' <summary>
    ''' The resampler's input mirrors the decoder's PCM format, while its output is fixed at 8 bits,
    ''' one channel and 38461 samples per second; a 16-bit stereo 44100 Hz file is converted to
    ''' that.
    ''' </summary>
    Private Sub ConfigureResampler(ByVal InputEnd As IBaseFilter)
        Dim wf As WaveFormatEx = GetSourceFormat(InputEnd)

        _resam.InputBitsPerSample = wf.wBitsPerSample
        _resam.InputChannels = wf.nChannels
        _resam.InputRate = wf.nSamplesPerSec

        _resam.OutputBitsPerSample = 8
        _resam.OutputChannels = 1
        _resam.OutputRate = 38461

    End Sub

    ''' <summary>
    ''' Adds the four output filters unconnected; the audio renderer is looked up in the audio
    ''' renderer category rather than the legacy one.
    ''' </summary>
    Private Sub CreateOutput()
        SyncLock (_lock)
            If Not HasState(GraphState.Output) Then

                _tee = AddFilter(TeeName)
                _out = AddFilter(OutName, FilterCategory.AudioRendererCategory)
                _grab = AddFilter(GrabName)
                _null = AddFilter(NullName)

                IncludeState(GraphState.Output)
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' The grabber and resampler are configured first because both read the format on InputEnd's
    ''' output, which exists only after ConnectInput has succeeded. The renderer then becomes the
    ''' graph's reference clock, and graph events are routed to this window as WM_GRAPHNOTIFY.
    ''' </summary>
    Private Sub ConnectOutput(ByVal InputEnd As IBaseFilter)
        Dim hr As Integer
        SyncLock (_lock)
            If Not HasState(GraphState.OutputConnected) Then
                ConfigureSampleGrabber(InputEnd)
                ConfigureResampler(InputEnd)
                Connect(_tee, _out)
                Connect(_tee, _grab)
                Connect(_grab, _null)

                hr = CType(_graph, IMediaFilter).SetSyncSource(CType(_out, IReferenceClock))
                DsError.ThrowExceptionForHR(hr)

                hr = _evnt.SetNotifyFlags(0)
                DsError.ThrowExceptionForHR(hr)

                hr = _evnt.SetNotifyWindow(Me.Handle, WM_GRAPHNOTIFY, IntPtr.Zero)
                DsError.ThrowExceptionForHR(hr)

                IncludeState(GraphState.OutputConnected)
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Tries to connect InputEnd to the tee; an exception is caught and leaves InputConnected
    ''' clear, which RenderFile checks to decide whether to retry.
    ''' </summary>
    Private Sub ConnectInput(ByVal InputEnd As IBaseFilter)
        SyncLock (_lock)
            If Not HasState(GraphState.InputConnected) Then
                Try
                    Connect(InputEnd, _tee)
                    IncludeState(GraphState.InputConnected)
                Catch
                End Try
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Replaces any current input with the selected file and builds the output if needed. Only a
    ''' name ending in .mp3, in any letter case, gets an input chain; other files leave no input, so
    ''' Play stays disabled. If the decoder won't connect to the tee, the output is disconnected and
    ''' the link retried, then the output is rebuilt and tried once more. Any exception shows a
    ''' message and tears the whole graph down.
    ''' </summary>
    Private Sub RenderFile(ByVal Filename As String)

        tbPreviewFile.Text = Filename

        Try
            Dim lastfilter As IBaseFilter = Nothing
            RemoveInput()
            CreateInfrastructure()
            If IO.Path.HasExtension(Filename) Then
                Dim ext As String
                ext = IO.Path.GetExtension(Filename).ToLower()
                If ext = ".mp3" Then
                    CreateMP3Input(Filename)
                    lastfilter = _dec
                End If
            End If

            If ContainsState(GraphState.MP3Input) Then
                CreateOutput()
                ConnectInput(lastfilter)
                If Not HasState(GraphState.InputConnected) Then
                    DisconnectOutput()
                    ConnectInput(lastfilter)
                    If Not HasState(GraphState.InputConnected) Then
                        RemoveOutput()
                        CreateOutput()
                        ConnectInput(lastfilter)
                    End If
                End If
                If HasState(GraphState.InputConnected) Then
                    ConnectOutput(lastfilter)
                End If
            End If
        Catch ex As Exception
            MsgBox("Couldn't render file")
            Cleanup()
        End Try

        EnableControls()

    End Sub

    ''' <summary>
    ''' Listeners receive the start signal before the graph runs.
    ''' </summary>
    Private Sub Play()
        RaiseEvent TeeEvent(Me, New TeeEventArgs(True))
        PlayGraph()
        EnableControls()
    End Sub

    ''' <summary>
    ''' The stop signal is raised only after the graph has stopped and the buttons are updated.
    ''' </summary>
    Private Sub [Stop]()
        StopGraph()
        EnableControls()
        RaiseEvent TeeEvent(Me, New TeeEventArgs(False))
    End Sub

    ''' <summary>
    ''' Tears down in dependency order: stop first, then the input and output filters, and the graph
    ''' itself last.
    ''' </summary>
    Private Sub Cleanup()
        StopGraph()
        RemoveInput()
        RemoveOutput()
        RemoveInfrastructure()
    End Sub

    ''' <summary>
    ''' Runs on the form thread; the native buffer is disposed right after resampling, and the
    ''' resampled bytes go out through TeeEvent.
    ''' </summary>
    Private Sub ProcessBuffer(ByVal Buffer As NativeBuffer)
        Dim ra As Byte() = _resam.Resample(Buffer.Ptr, Buffer.Len)
        Buffer.Dispose()

        RaiseEvent TeeEvent(Me, New TeeEventArgs(ra))
    End Sub

    ''' <summary>
    ''' Called by the grabber on a streaming thread. Non-empty buffers are wrapped and queued to
    ''' ProcessBuffer with BeginInvoke, so the callback returns without waiting for the form thread;
    ''' a call already on the form thread is not forwarded.
    ''' </summary>
    Public Function BufferCB(ByVal SampleTime As Double, ByVal pBuffer As IntPtr, ByVal BufferLen As Integer) As Integer Implements ISampleGrabberCB.BufferCB
        If Not (Equals(pBuffer, IntPtr.Zero)) AndAlso BufferLen > 0 AndAlso InvokeRequired Then
            Dim nb As NativeBuffer = New NativeBuffer(pBuffer, BufferLen)
            Me.BeginInvoke(New ProcessBufferProc(AddressOf ProcessBuffer), nb)
        End If
        Return 0
    End Function

    Public Function SampleCB(ByVal SampleTime As Double, ByVal pSample As IMediaSample) As Integer Implements ISampleGrabberCB.SampleCB
        '		The sample grabber is configured only to return pointers
        '		Return code is ignored anyway
        Marshal.ReleaseComObject(pSample)
        Return 0
    End Function

    ''' <summary>
    ''' The graph is torn down only on an explicit dispose, not on finalization.
    ''' </summary>
    Private Sub DisposeGraph(ByVal Disposing As Boolean)
        If (Disposing) Then
            Cleanup()
        End If
    End Sub

    Private Sub btnSelectFile_Click(sender As Object, e As EventArgs) Handles btnSelectFile.Click
        If dlgPreviewFile.ShowDialog() = DialogResult.OK Then
            RenderFile(dlgPreviewFile.FileName)
        End If
    End Sub

    Private Sub btnPlay_Click(sender As Object, e As EventArgs) Handles btnPlay.Click
        Play()
    End Sub

    Private Sub btnStop_Click(sender As Object, e As EventArgs) Handles btnStop.Click
        [Stop]()
    End Sub

    ''' <summary>
    ''' On WM_GRAPHNOTIFY, drains every queued graph event with a zero timeout until GetEvent fails,
    ''' and stops playback on completion or abort. The Infra check keeps the loop off the event
    ''' interface after teardown. Each event's parameters are freed after it is handled.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        Dim hr As Integer
        If (m.Msg = WM_GRAPHNOTIFY) Then
            Dim EvCode As EventCode
            Dim p1, p2 As IntPtr
            While (HasState(GraphState.Infra) AndAlso _evnt.GetEvent(EvCode, p1, p2, 0) >= 0)
                Select Case EvCode
                    Case EventCode.ErrorAbort, EventCode.UserAbort, EventCode.Complete
                        [Stop]()
                End Select
                hr = _evnt.FreeEventParams(EvCode, p1, p2)
            End While
        End If
        MyBase.WndProc(m)
    End Sub

    ''' <summary>
    ''' Sets the initial button state once the base form has loaded.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        EnableControls()
    End Sub


End Class
