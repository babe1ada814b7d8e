' Stand-in for DirectShow's filter graph and the filters MP3TeePlayer asks for. The graph really
' plays the file: MP3 decoding is handed on to NLayer, and the sound device is replaced by a clock
' that paces the stream in real time and drops the sound.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows.Forms

Namespace DirectShowLib

    ''' <summary>
    ''' A connection's media type; Wave is set for audio formats only.
    ''' </summary>
    Friend Class MediaFormat
        Public Major As Guid, [Sub] As Guid, Wave As WaveFormatEx

        Public Sub New(Major As Guid, [Sub] As Guid, Optional Wave As WaveFormatEx = Nothing)
            Me.Major = Major : Me.Sub = [Sub] : Me.Wave = Wave
        End Sub

        Public Shared Function FromAMMediaType(mt As AMMediaType) As MediaFormat
            Dim Wave As WaveFormatEx = Nothing
            If mt.formatType = FormatType.WaveEx AndAlso mt.formatPtr <> IntPtr.Zero Then Wave = Marshal.PtrToStructure(Of WaveFormatEx)(mt.formatPtr)
            Return New MediaFormat(mt.majorType, mt.subType, Wave)
        End Function

        Public Sub CopyTo(mt As AMMediaType)
            mt.majorType = Major : mt.subType = [Sub]
            If Wave IsNot Nothing Then
                mt.formatType = FormatType.WaveEx
                mt.formatSize = Marshal.SizeOf(Wave)
                mt.formatPtr = Marshal.AllocCoTaskMem(mt.formatSize)
                Marshal.StructureToPtr(Wave, mt.formatPtr, False)
            End If
        End Sub

        Public Function Matches(Other As MediaFormat) As Boolean
            If Major <> Other.Major OrElse [Sub] <> Other.Sub Then Return False
            If Wave Is Nothing OrElse Other.Wave Is Nothing Then Return Wave Is Other.Wave
            Return Wave.wFormatTag = Other.Wave.wFormatTag AndAlso Wave.nChannels = Other.Wave.nChannels AndAlso
                Wave.nSamplesPerSec = Other.Wave.nSamplesPerSec AndAlso Wave.wBitsPerSample = Other.Wave.wBitsPerSample AndAlso
                Wave.cbSize = Other.Wave.cbSize
        End Function

        Public Shared Function Pcm(Channels As Integer, Rate As Integer) As MediaFormat
            Dim Wave As New WaveFormatEx With {.wFormatTag = 1, .nChannels = Channels, .nSamplesPerSec = Rate, .wBitsPerSample = 16,
                .nBlockAlign = Channels * 2, .nAvgBytesPerSec = Rate * Channels * 2}
            Return New MediaFormat(MediaType.Audio, MediaSubType.PCM, Wave)
        End Function
    End Class

    Friend Class Pin
        Implements IPin
        Public ReadOnly Owner As Filter, Direction As PinDirection
        Public Peer As Pin, Format As MediaFormat

        Public Sub New(Owner As Filter, Direction As PinDirection)
            Me.Owner = Owner : Me.Direction = Direction
        End Sub

        Public Function ConnectedTo(ByRef Other As IPin) As Integer Implements IPin.ConnectedTo
            Other = Peer
            Return If(Peer Is Nothing, HR.VFW_E_NOT_CONNECTED, HR.S_OK)
        End Function

        Public Function ConnectionMediaType(mt As AMMediaType) As Integer Implements IPin.ConnectionMediaType
            If Peer Is Nothing Then Return HR.VFW_E_NOT_CONNECTED
            Format.CopyTo(mt)
            Return HR.S_OK
        End Function
    End Class

    ''' <summary>
    ''' Buffers are pushed downstream with their start time in seconds; Nothing marks the end of
    ''' the stream.
    ''' </summary>
    Friend MustInherit Class Filter
        Implements IBaseFilter
        Public ReadOnly Name As String
        Public Graph As FilterGraph
        Public ReadOnly Pins As New List(Of Pin)

        Protected Sub New(Name As String, Inputs As Integer, Outputs As Integer)
            Me.Name = Name
            For i As Integer = 1 To Inputs : Pins.Add(New Pin(Me, PinDirection.Input)) : Next
            For i As Integer = 1 To Outputs : Pins.Add(New Pin(Me, PinDirection.Output)) : Next
        End Sub

        Protected ReadOnly Property Input As Pin
            Get
                Return Pins.First(Function(p) p.Direction = PinDirection.Input)
            End Get
        End Property

        Public ReadOnly Property IsRenderer As Boolean
            Get
                Return Not Pins.Any(Function(p) p.Direction = PinDirection.Output) AndAlso Input.Peer IsNot Nothing
            End Get
        End Property

        ''' <summary>The type offered on an output pin, or Nothing while there is none.</summary>
        Public Overridable Function OutputFormat(Output As Pin) As MediaFormat
            Return If(Input.Peer Is Nothing, Nothing, Input.Format)
        End Function

        Public Overridable Function Accepts(Input As Pin, Source As Pin, Format As MediaFormat) As Boolean
            Return True
        End Function

        Public Overridable Sub Connected(Pin As Pin)
        End Sub

        Public Overridable Sub Disconnected(Pin As Pin)
        End Sub

        ''' <summary>The byte stream behind this filter, from the file source upstream.</summary>
        Public Overridable Function OpenStream() As Stream
            Return Input.Peer.Owner.OpenStream()
        End Function

        Public Overridable Sub Receive(Input As Pin, Data As Byte(), Time As Double)
            Deliver(Data, Time)
        End Sub

        Protected Sub Deliver(Data As Byte(), Time As Double)
            For Each Output In Pins.Where(Function(p) p.Direction = PinDirection.Output AndAlso p.Peer IsNot Nothing).ToList()
                Output.Peer.Owner.Receive(Output.Peer, Data, Time)
            Next
        End Sub

        Public Overridable Sub Run()
        End Sub

        Public Overridable Sub [Stop]()
        End Sub

        Public Overridable Sub Seek(Position As TimeSpan)
        End Sub
    End Class

    Public Class FilterGraph
        Implements IFilterGraph2, IMediaControl, IMediaEventEx, IMediaSeeking, IMediaFilter

        Private ReadOnly _filters As New List(Of Filter)
        Private ReadOnly _events As New Queue(Of EventCode)
        Private _state As FilterState = FilterState.Stopped
        Private _pending As Integer
        Private _hwnd As IntPtr, _msg As Integer, _data As IntPtr, _notifyflags As Integer
        Friend Clock As IReferenceClock
        ''' <summary>Set while the graph is stopped; streaming and pacing end on it.</summary>
        Friend ReadOnly Halt As New ManualResetEvent(True)

        Public Function AddSourceFilterForMoniker(Moniker As FilterMoniker, BindContext As Object, Name As String, ByRef Filter As IBaseFilter) As Integer Implements IGraphBuilder.AddSourceFilterForMoniker
            Dim NewFilter As Filter = Moniker.Create(Name)
            NewFilter.Graph = Me
            _filters.Add(NewFilter)
            Filter = NewFilter
            Return HR.S_OK
        End Function

        Public Function ConnectDirect(Output As IPin, Input As IPin, mt As AMMediaType) As Integer Implements IGraphBuilder.ConnectDirect
            Dim Out As Pin = Output, [In] As Pin = Input
            If Out.Direction <> PinDirection.Output OrElse [In].Direction <> PinDirection.Input Then Return HR.E_FAIL
            If Out.Owner.Graph IsNot Me OrElse [In].Owner.Graph IsNot Me Then Return HR.VFW_E_NOT_IN_GRAPH
            If Out.Peer IsNot Nothing OrElse [In].Peer IsNot Nothing Then Return HR.VFW_E_ALREADY_CONNECTED
            Dim Format As MediaFormat = Out.Owner.OutputFormat(Out)
            If mt IsNot Nothing AndAlso Format IsNot Nothing AndAlso Not Format.Matches(MediaFormat.FromAMMediaType(mt)) Then Format = Nothing
            If Format Is Nothing OrElse Not [In].Owner.Accepts([In], Out, Format) Then Return HR.VFW_E_TYPE_NOT_ACCEPTED
            Out.Peer = [In] : [In].Peer = Out
            Out.Format = Format : [In].Format = Format
            Out.Owner.Connected(Out)
            [In].Owner.Connected([In])
            Return HR.S_OK
        End Function

        ''' <summary>Breaks the pin's connection on both ends.</summary>
        ''' <summary>As in DirectShow, only this end of the connection is broken.</summary>
        Public Function Disconnect(Pin As IPin) As Integer Implements IGraphBuilder.Disconnect
            Dim This As Pin = Pin
            If This.Peer Is Nothing Then Return 1
            This.Peer = Nothing
            This.Owner.Disconnected(This)
            Return HR.S_OK
        End Function

        Public Function RemoveFilter(Filter As IBaseFilter) As Integer Implements IGraphBuilder.RemoveFilter
            Dim Removed As Filter = Filter
            If Not _filters.Contains(Removed) Then Return HR.VFW_E_NOT_IN_GRAPH
            Removed.Stop()
            For Each Pin In Removed.Pins.ToList()
                If Pin.Peer IsNot Nothing Then Disconnect(Pin.Peer)
                Disconnect(Pin)
            Next
            _filters.Remove(Removed)
            Removed.Graph = Nothing
            Return HR.S_OK
        End Function

        Public Function SetSyncSource(Clock As IReferenceClock) As Integer Implements IMediaFilter.SetSyncSource
            Me.Clock = Clock
            Return HR.S_OK
        End Function

        Public Function Run() As Integer Implements IMediaControl.Run
            If _state = FilterState.Running Then Return HR.S_OK
            _pending = _filters.Where(Function(f) f.IsRenderer).Count()
            _state = FilterState.Running
            Halt.Reset()
            For Each Filter In _filters.ToList()
                Filter.Run()
            Next
            Return HR.S_OK
        End Function

        Public Function [Stop]() As Integer Implements IMediaControl.Stop
            Halt.Set()
            For Each Filter In _filters.ToList()
                Filter.Stop()
            Next
            _state = FilterState.Stopped
            Return HR.S_OK
        End Function

        ''' <summary>
        ''' Timeout is ignored and the stored state comes back at once with S_OK. DirectShow can
        ''' instead report that a state change is still in progress.
        ''' </summary>
        Public Function GetState(Timeout As Integer, ByRef State As FilterState) As Integer Implements IMediaControl.GetState
            State = _state
            Return HR.S_OK
        End Function

        ''' <summary>
        ''' Only an absolute current position is applied, and it goes to every filter. The stop
        ''' position, its flags and relative seeking are ignored, unlike DirectShow's IMediaSeeking,
        ''' which also sets where playback stops.
        ''' </summary>
        Public Function SetPositions(Current As DsLong, CurrentFlags As AMSeekingSeekingFlags, [Stop] As DsLong, StopFlags As AMSeekingSeekingFlags) As Integer Implements IMediaSeeking.SetPositions
            If (CurrentFlags And AMSeekingSeekingFlags.AbsolutePositioning) <> 0 Then
                For Each Filter In _filters
                    Filter.Seek(TimeSpan.FromTicks(Current.Value))
                Next
            End If
            Return HR.S_OK
        End Function

        ''' <summary>
        ''' Called by each renderer at the end of the stream; the last one completes the graph.
        ''' </summary>
        Friend Sub RendererDone()
            SyncLock _events
                _pending -= 1
                If _pending <> 0 Then Return
                _events.Enqueue(EventCode.Complete)
            End SyncLock
            If _hwnd <> IntPtr.Zero AndAlso _notifyflags = 0 Then PostMessage(_hwnd, _msg, IntPtr.Zero, _data)
        End Sub

        ''' <summary>
        ''' Mono has no PostMessage export; its Windows Forms driver queues the message for the
        ''' window's UI thread, which hands it to the control's WndProc.
        ''' </summary>
        Private Shared Sub PostMessage(hwnd As IntPtr, Msg As Integer, wParam As IntPtr, lParam As IntPtr)
            Dim Post As MethodInfo = GetType(Control).Assembly.GetType("System.Windows.Forms.XplatUI").GetMethods(BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic).
                First(Function(m) m.Name = "PostMessage" AndAlso m.GetParameters().Length = 4 AndAlso m.GetParameters()(0).ParameterType Is GetType(IntPtr))
            Post.Invoke(Nothing, {hwnd, [Enum].ToObject(Post.GetParameters()(1).ParameterType, Msg), wParam, lParam})
        End Sub

        ''' <summary>
        ''' Timeout is ignored: an empty queue gives E_ABORT at once. DirectShow's GetEvent first
        ''' waits up to that many milliseconds for an event.
        ''' </summary>
        Public Function GetEvent(ByRef Code As EventCode, ByRef Param1 As IntPtr, ByRef Param2 As IntPtr, Timeout As Integer) As Integer Implements IMediaEventEx.GetEvent
            SyncLock _events
                If _events.Count = 0 Then Return HR.E_ABORT
                Code = _events.Dequeue()
            End SyncLock
            Param1 = IntPtr.Zero : Param2 = IntPtr.Zero
            Return HR.S_OK
        End Function

        Public Function FreeEventParams(Code As EventCode, Param1 As IntPtr, Param2 As IntPtr) As Integer Implements IMediaEventEx.FreeEventParams
            Return HR.S_OK
        End Function

        Public Function SetNotifyWindow(hwnd As IntPtr, Msg As Integer, InstanceData As IntPtr) As Integer Implements IMediaEventEx.SetNotifyWindow
            _hwnd = hwnd : _msg = Msg : _data = InstanceData
            Return HR.S_OK
        End Function

        Public Function SetNotifyFlags(Flags As Integer) As Integer Implements IMediaEventEx.SetNotifyFlags
            _notifyflags = Flags
            Return HR.S_OK
        End Function
    End Class

    Friend Class FileSource
        Inherits Filter
        Implements IFileSourceFilter
        Private _file As String

        Public Sub New(Name As String)
            MyBase.New(Name, 0, 1)
        End Sub

        Public Function Load(FileName As String, mt As AMMediaType) As Integer Implements IFileSourceFilter.Load
            If Not File.Exists(FileName) Then Return HR.E_FILE_NOT_FOUND
            _file = FileName
            Return HR.S_OK
        End Function

        Public Overrides Function OutputFormat(Output As Pin) As MediaFormat
            Return If(_file Is Nothing, Nothing, New MediaFormat(MediaType.Stream, Guid.Empty))
        End Function

        Public Overrides Function OpenStream() As Stream
            Return File.OpenRead(_file)
        End Function
    End Class

    ''' <summary>
    ''' Takes a byte stream that holds MPEG audio and offers its MP3 audio, with the channels and
    ''' rate of its first frame.
    ''' </summary>
    Friend Class StreamSplitter
        Inherits Filter
        Private _audio As MediaFormat

        Public Sub New(Name As String)
            MyBase.New(Name, 1, 1)
        End Sub

        Public Overrides Function Accepts(Input As Pin, Source As Pin, Format As MediaFormat) As Boolean
            If Format.Major <> MediaType.Stream Then Return False
            Try
                Using Mpeg As New NLayer.MpegFile(Source.Owner.OpenStream())
                    Dim Wave As New WaveFormatEx With {.wFormatTag = &H55, .nChannels = Mpeg.Channels, .nSamplesPerSec = Mpeg.SampleRate}
                    _audio = New MediaFormat(MediaType.Audio, MediaSubType.MPEG1AudioPayload, Wave)
                End Using
                Return True
            Catch
                Return False
            End Try
        End Function

        Public Overrides Function OutputFormat(Output As Pin) As MediaFormat
            Return If(Input.Peer Is Nothing, Nothing, _audio)
        End Function
    End Class

    ''' <summary>
    ''' Decodes MP3 to 16-bit PCM with NLayer on a streaming thread of its own.
    ''' </summary>
    Friend Class MP3Decoder
        Inherits Filter
        Private Const FramesPerBuffer As Integer = 2304
        Private _mpeg As NLayer.MpegFile
        Private _thread As Thread

        Public Sub New(Name As String)
            MyBase.New(Name, 1, 1)
        End Sub

        Public Overrides Function Accepts(Input As Pin, Source As Pin, Format As MediaFormat) As Boolean
            Return Format.Major = MediaType.Audio AndAlso Format.Sub = MediaSubType.MPEG1AudioPayload
        End Function

        Public Overrides Function OutputFormat(Output As Pin) As MediaFormat
            If Input.Peer Is Nothing Then Return Nothing
            Return MediaFormat.Pcm(Input.Format.Wave.nChannels, Input.Format.Wave.nSamplesPerSec)
        End Function

        Public Overrides Sub Disconnected(Pin As Pin)
            If Pin.Direction = PinDirection.Input AndAlso _mpeg IsNot Nothing Then _mpeg.Dispose() : _mpeg = Nothing
        End Sub

        Public Overrides Sub Run()
            If _mpeg Is Nothing Then _mpeg = New NLayer.MpegFile(OpenStream())
            _thread = New Thread(AddressOf Stream) With {.IsBackground = True, .Name = "DirectShow streaming"}
            _thread.Start()
        End Sub

        Public Overrides Sub [Stop]()
            If _thread IsNot Nothing AndAlso _thread IsNot Thread.CurrentThread Then _thread.Join()
            _thread = Nothing
        End Sub

        Public Overrides Sub Seek(Position As TimeSpan)
            If _mpeg IsNot Nothing Then _mpeg.Time = Position
        End Sub

        Private Sub Stream()
            Dim Channels As Integer = _mpeg.Channels
            Dim Samples(FramesPerBuffer * Channels - 1) As Single
            Do Until Graph Is Nothing OrElse Graph.Halt.WaitOne(0)
                Dim Time As Double = _mpeg.Time.TotalSeconds
                Dim Count As Integer = _mpeg.ReadSamples(Samples, 0, Samples.Length)
                If Count <= 0 Then
                    Deliver(Nothing, Time)
                    Exit Do
                End If
                Dim Pcm(Count * 2 - 1) As Byte
                For i As Integer = 0 To Count - 1
                    Dim Value As Short = CShort(Math.Max(-32768, Math.Min(32767, Math.Round(Samples(i) * 32768))))
                    Pcm(2 * i) = CByte(Value And &HFF)
                    Pcm(2 * i + 1) = CByte((Value >> 8) And &HFF)
                Next
                Deliver(Pcm, Time)
            Loop
        End Sub
    End Class

    ''' <summary>
    ''' Copies its input to every connected output and always keeps one output pin free.
    ''' </summary>
    Friend Class InfiniteTee
        Inherits Filter

        Public Sub New(Name As String)
            MyBase.New(Name, 1, 1)
        End Sub

        Private Function Outputs() As List(Of Pin)
            Return Pins.Where(Function(p) p.Direction = PinDirection.Output).ToList()
        End Function

        ''' <summary>A type other than the one the connected outputs carry is refused.</summary>
        Public Overrides Function Accepts(Input As Pin, Source As Pin, Format As MediaFormat) As Boolean
            Return Outputs().All(Function(p) p.Peer Is Nothing OrElse p.Format.Matches(Format))
        End Function

        Public Overrides Sub Connected(Pin As Pin)
            If Outputs().All(Function(p) p.Peer IsNot Nothing) Then Pins.Add(New Pin(Me, PinDirection.Output))
        End Sub

        Public Overrides Sub Disconnected(Pin As Pin)
            If Pin.Direction = PinDirection.Output AndAlso Outputs().Where(Function(p) p.Peer Is Nothing).Count() > 1 Then Pins.Remove(Pin)
        End Sub
    End Class

    Friend Class SampleGrabber
        Inherits Filter
        Implements ISampleGrabber
        Private _wanted As MediaFormat
        Private _callback As ISampleGrabberCB
        Private _method As Integer

        Public Sub New(Name As String)
            MyBase.New(Name, 1, 1)
        End Sub

        Public Function SetMediaType(mt As AMMediaType) As Integer Implements ISampleGrabber.SetMediaType
            _wanted = MediaFormat.FromAMMediaType(mt)
            Return HR.S_OK
        End Function

        Public Function SetCallback(Callback As ISampleGrabberCB, WhichMethodToCallback As Integer) As Integer Implements ISampleGrabber.SetCallback
            _callback = Callback : _method = WhichMethodToCallback
            Return HR.S_OK
        End Function

        Public Overrides Function Accepts(Input As Pin, Source As Pin, Format As MediaFormat) As Boolean
            Return _wanted Is Nothing OrElse _wanted.Matches(Format)
        End Function

        Public Overrides Sub Receive(Input As Pin, Data As Byte(), Time As Double)
            ' Only WhichMethodToCallback = 1 reaches the callback, through BufferCB. A value of 0
            ' calls nothing here, while DirectShow's SampleGrabber would call SampleCB with the
            ' media sample.
            If Data IsNot Nothing AndAlso _callback IsNot Nothing AndAlso _method = 1 Then
                Dim Handle As GCHandle = GCHandle.Alloc(Data, GCHandleType.Pinned)
                Try
                    _callback.BufferCB(Time, Handle.AddrOfPinnedObject(), Data.Length)
                Finally
                    Handle.Free()
                End Try
            End If
            Deliver(Data, Time)
        End Sub
    End Class

    Friend Class NullRenderer
        Inherits Filter

        Public Sub New(Name As String)
            MyBase.New(Name, 1, 0)
        End Sub

        Public Overrides Sub Receive(Input As Pin, Data As Byte(), Time As Double)
            If Data Is Nothing Then Graph.RendererDone()
        End Sub
    End Class

    ''' <summary>
    ''' Stands in for the sound device: holds each buffer until its time has come on the clock and
    ''' drops it. It is the reference clock, counting from the first buffer after Run.
    ''' </summary>
    Friend Class AudioRenderer
        Inherits Filter
        Implements IReferenceClock
        Private ReadOnly _clock As New Diagnostics.Stopwatch
        Private _start As Double

        Public Sub New(Name As String)
            MyBase.New(Name, 1, 0)
        End Sub

        Public Overrides Function Accepts(Input As Pin, Source As Pin, Format As MediaFormat) As Boolean
            Return Format.Major = MediaType.Audio AndAlso Format.Sub = MediaSubType.PCM
        End Function

        Public Overrides Sub Receive(Input As Pin, Data As Byte(), Time As Double)
            If Data Is Nothing Then Graph.RendererDone() : Return
            If Graph.Clock Is Nothing Then Return
            If Not _clock.IsRunning Then _start = Time : _clock.Start()
            Dim Wait As Double = Time - _start - _clock.Elapsed.TotalSeconds
            If Wait > 0 Then Graph.Halt.WaitOne(TimeSpan.FromSeconds(Wait))
        End Sub

        Public Overrides Sub [Stop]()
            _clock.Reset()
        End Sub
    End Class

End Namespace
