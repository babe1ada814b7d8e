' Stand-in for the DirectShowLib library and for DirectShow, which this machine lacks: the types and
' members that MP3TeePlayer uses, written from its calls. Filters.vb holds the filter graph.
Imports System.Runtime.InteropServices

Namespace DirectShowLib

    Public Enum PinDirection
        Input
        Output
    End Enum

    Public Enum FilterState
        Stopped
        Paused
        Running
    End Enum

    Public Enum EventCode
        Complete = 1
        UserAbort = 2
        ErrorAbort = 3
    End Enum

    <Flags()>
    Public Enum AMSeekingSeekingFlags
        NoPositioning = 0
        AbsolutePositioning = 1
    End Enum

    Public Class DsLong
        Public Value As Long
        Public Sub New(Value As Long)
            Me.Value = Value
        End Sub
    End Class

    Public NotInheritable Class FilterCategory
        Public Shared ReadOnly LegacyAmFilterCategory As New Guid("083863f1-70de-11d0-bd40-00a0c911ce86")
        Public Shared ReadOnly AudioRendererCategory As New Guid("e0f158e1-cb04-11d0-bd4e-00a0c911ce86")
    End Class

    Public NotInheritable Class MediaType
        Public Shared ReadOnly Audio As New Guid("73647561-0000-0010-8000-00aa00389b71")
        Public Shared ReadOnly Stream As New Guid("e436eb83-524f-11ce-9f53-0020af0ba770")
    End Class

    Public NotInheritable Class MediaSubType
        Public Shared ReadOnly PCM As New Guid("00000001-0000-0010-8000-00aa00389b71")
        Public Shared ReadOnly MPEG1AudioPayload As New Guid("00000050-0000-0010-8000-00aa00389b71")
    End Class

    Public NotInheritable Class FormatType
        Public Shared ReadOnly WaveEx As New Guid("05589f81-c356-11ce-bf01-00aa0055595a")
    End Class

    Public Class AMMediaType
        Public majorType As Guid
        Public subType As Guid
        Public formatType As Guid
        Public formatSize As Integer
        Public formatPtr As IntPtr
    End Class

    <StructLayout(LayoutKind.Sequential, Pack:=2)>
    Public Class WaveFormatEx
        Public wFormatTag As Short
        Public nChannels As Short
        Public nSamplesPerSec As Integer
        Public nAvgBytesPerSec As Integer
        Public nBlockAlign As Short
        Public wBitsPerSample As Short
        Public cbSize As Short
    End Class

    Public NotInheritable Class DsUtils
        Public Shared Sub FreeAMMediaType(mt As AMMediaType)
            If mt.formatPtr <> IntPtr.Zero Then Marshal.FreeCoTaskMem(mt.formatPtr)
            mt.formatPtr = IntPtr.Zero
            mt.formatSize = 0
        End Sub
    End Class

    Public NotInheritable Class DsError
        ''' <summary>
        ''' Any failure code gives a COMException with one fixed message. DirectShowLib looks up the
        ''' DirectShow error text for the code instead.
        ''' </summary>
        Public Shared Sub ThrowExceptionForHR(hr As Integer)
            If hr < 0 Then Throw New COMException("DirectShow call failed", hr)
        End Sub
    End Class

    ''' <summary>
    ''' There is no Running Object Table here, so nothing is registered.
    ''' </summary>
    Public Class DsROTEntry
        Implements IDisposable
        Public Sub New(Graph As Object)
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' Names a registered filter; the graph makes the filter from it.
    ''' </summary>
    Public Class FilterMoniker
        Friend ReadOnly Create As Func(Of String, Filter)
        Friend Sub New(Create As Func(Of String, Filter))
            Me.Create = Create
        End Sub
    End Class

    Public Class DsDevice
        Implements IDisposable
        Public ReadOnly Name As String
        Public ReadOnly Mon As FilterMoniker

        Private Sub New(Name As String, Create As Func(Of String, Filter))
            Me.Name = Name
            Mon = New FilterMoniker(Create)
        End Sub

        ''' <summary>
        ''' Each category gets a fixed list, not the filters registered on the machine, and any
        ''' other category gives an empty array.
        ''' </summary>
        Public Shared Function GetDevicesOfCat(Category As Guid) As DsDevice()
            If Category = FilterCategory.AudioRendererCategory Then
                Return {New DsDevice("Default DirectSound Device", Function(n) New AudioRenderer(n))}
            ElseIf Category = FilterCategory.LegacyAmFilterCategory Then
                Return {New DsDevice("File Source (Async.)", Function(n) New FileSource(n)),
                        New DsDevice("MPEG-I Stream Splitter", Function(n) New StreamSplitter(n)),
                        New DsDevice("MP3 Decoder DMO", Function(n) New MP3Decoder(n)),
                        New DsDevice("Infinite Pin Tee Filter", Function(n) New InfiniteTee(n)),
                        New DsDevice("SampleGrabber", Function(n) New SampleGrabber(n)),
                        New DsDevice("Null Renderer", Function(n) New NullRenderer(n))}
            End If
            Return New DsDevice() {}
        End Function

        ''' <summary>
        ''' Empty here. DirectShowLib's DsDevice releases its moniker's COM object on Dispose.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Interface IBaseFilter
    End Interface

    Public Interface IReferenceClock
    End Interface

    Public Interface IMediaSample
    End Interface

    Public Interface IPin
        Function ConnectedTo(ByRef Other As IPin) As Integer
        Function ConnectionMediaType(mt As AMMediaType) As Integer
    End Interface

    Public Interface IGraphBuilder
        Function AddSourceFilterForMoniker(Moniker As FilterMoniker, BindContext As Object, Name As String, ByRef Filter As IBaseFilter) As Integer
        Function ConnectDirect(Output As IPin, Input As IPin, mt As AMMediaType) As Integer
        Function Disconnect(Pin As IPin) As Integer
        Function RemoveFilter(Filter As IBaseFilter) As Integer
    End Interface

    Public Interface IFilterGraph2
        Inherits IGraphBuilder
    End Interface

    Public Interface IMediaFilter
        Function SetSyncSource(Clock As IReferenceClock) As Integer
    End Interface

    Public Interface IMediaControl
        Function Run() As Integer
        Function [Stop]() As Integer
        Function GetState(Timeout As Integer, ByRef State As FilterState) As Integer
    End Interface

    Public Interface IMediaEventEx
        Function GetEvent(ByRef Code As EventCode, ByRef Param1 As IntPtr, ByRef Param2 As IntPtr, Timeout As Integer) As Integer
        Function FreeEventParams(Code As EventCode, Param1 As IntPtr, Param2 As IntPtr) As Integer
        Function SetNotifyWindow(hwnd As IntPtr, Msg As Integer, InstanceData As IntPtr) As Integer
        Function SetNotifyFlags(Flags As Integer) As Integer
    End Interface

    Public Interface IMediaSeeking
        Function SetPositions(Current As DsLong, CurrentFlags As AMSeekingSeekingFlags, [Stop] As DsLong, StopFlags As AMSeekingSeekingFlags) As Integer
    End Interface

    Public Interface ICaptureGraphBuilder2
        Function SetFiltergraph(Graph As IGraphBuilder) As Integer
        Function FindPin(Source As Object, Direction As PinDirection, Category As Object, MajorType As Object, Unconnected As Boolean, Index As Integer, ByRef Pin As IPin) As Integer
    End Interface

    Public Interface IFileSourceFilter
        Function Load(FileName As String, mt As AMMediaType) As Integer
    End Interface

    Public Interface ISampleGrabberCB
        Function SampleCB(SampleTime As Double, Sample As IMediaSample) As Integer
        Function BufferCB(SampleTime As Double, Buffer As IntPtr, BufferLen As Integer) As Integer
    End Interface

    Public Interface ISampleGrabber
        Function SetMediaType(mt As AMMediaType) As Integer
        Function SetCallback(Callback As ISampleGrabberCB, WhichMethodToCallback As Integer) As Integer
    End Interface

    Public Class CaptureGraphBuilder2
        Implements ICaptureGraphBuilder2

        ''' <summary>
        ''' The graph is not kept: FindPin works on the filter it is given. DirectShowLib's
        ''' CaptureGraphBuilder2 stores this graph for its later calls.
        ''' </summary>
        Public Function SetFiltergraph(Graph As IGraphBuilder) As Integer Implements ICaptureGraphBuilder2.SetFiltergraph
            Return HR.S_OK
        End Function

        ''' <summary>
        ''' The Index-th pin of that direction, among the unconnected ones only when asked.
        ''' </summary>
        Public Function FindPin(Source As Object, Direction As PinDirection, Category As Object, MajorType As Object, Unconnected As Boolean, Index As Integer, ByRef Pin As IPin) As Integer Implements ICaptureGraphBuilder2.FindPin
            ' Category and MajorType are ignored, so only direction and connection state select
            ' the pin. In DirectShow, these arguments narrow the search, and Source can also be a
            ' pin.
            Dim Found = CType(Source, Filter).Pins.Where(Function(p) p.Direction = Direction AndAlso Not (Unconnected AndAlso p.Peer IsNot Nothing)).ToList()
            If Index >= Found.Count Then Pin = Nothing : Return HR.E_FAIL
            Pin = Found(Index)
            Return HR.S_OK
        End Function
    End Class

    Friend NotInheritable Class HR
        Public Const S_OK As Integer = 0
        Public Const E_FAIL As Integer = &H80004005
        Public Const E_ABORT As Integer = &H80004004
        Public Const E_FILE_NOT_FOUND As Integer = &H80070002
        Public Const VFW_E_ALREADY_CONNECTED As Integer = &H80040204
        Public Const VFW_E_NOT_CONNECTED As Integer = &H80040209
        Public Const VFW_E_TYPE_NOT_ACCEPTED As Integer = &H8004022A
        Public Const VFW_E_NOT_IN_GRAPH As Integer = &H8004025F
    End Class

End Namespace
