Imports System.ComponentModel
Imports System.IO.Ports
Imports System.Threading

Public Class AnalyzerReader
    Inherits RadioButton

    ''' <summary>
    ''' At 4800 baud with 8N1 framing each byte takes about 2.1ms, so a 3ms gap between bytes only
    ''' occurs between frames.
    ''' </summary>
    Private Const MaxByteMS As Integer = 3
    Private Const MinCycleMS As Integer = CycleTimeouts * MaxByteMS
    ''' <summary>
    ''' 18 timeouts of MaxByteMS add up to one MinCycleMS, so NoData follows a whole silent cycle.
    ''' </summary>
    Private Const CycleTimeouts As Integer = 18

    Private _portname As String
    Private _bins As Integer
    'filled in when bins is known with the minimum interval between frames in MS
    Private _mingapms As Integer

    Private _port As SerialPort
    Private _state As ReaderState

    Private _cancel As Boolean
    Private _thread As Thread

    Public Event AnalyzerDataReceived As EventHandler(Of AnalyzerDataReceivedEventArgs)
    Private Sub StateChanged(sender As Object, e As ReaderStateChangedEventArgs)
        RaiseEvent ReaderStateChanged(sender, e)
    End Sub

    Public Event ReaderStateChanged As EventHandler(Of ReaderStateChangedEventArgs)
    ''' <summary>
    ''' Repeated states are dropped, so handlers see only real transitions.
    ''' </summary>
    Private Sub ChangeState(NewState As ReaderState)
        If NewState = _state Then Return
        _state = NewState

        ' BeginInvoke posts and returns; Invoke would deadlock while Close waits in Join on the UI
        ' thread. Only calls from another thread raise the event.
        If InvokeRequired Then BeginInvoke(New EventHandler(Of ReaderStateChangedEventArgs)(AddressOf StateChanged), Me, New ReaderStateChangedEventArgs(_state))
    End Sub

    Private Sub DataReceived(sender As Object, e As AnalyzerDataReceivedEventArgs)
        RaiseEvent AnalyzerDataReceived(sender, e)
    End Sub
    Private Sub DataReceived_Async(Data() As Byte)
        If InvokeRequired Then BeginInvoke(New EventHandler(Of AnalyzerDataReceivedEventArgs)(AddressOf DataReceived), Me, New AnalyzerDataReceivedEventArgs(Data))
    End Sub

    'reads a byte and then discards it
    'this is a replacement for a simple DiscardInput call, so for some reason it's faster than discardinput
    Private Sub DummyRead()
        _port.ReadByte()
    End Sub

    'reads a number of bytes
    'tries to be a bit faster then properly using the read function due to knowing the input size and occurring in a timing sensitive cycle
    Private Sub Read(Buffer() As Byte)
        'specifically using this code as:
        '_port.Read(Buffer, 0, _bins)
        'operated at above 70% cpu usage and resulted in data dropouts, whereas this code sits typically at around 60%

        Dim i As Integer

        ' Reads exactly _bins bytes, so Buffer must hold at least that many; a timeout part way
        ' through throws and the partial frame is never raised.
        While i < _bins
            Buffer(i) = _port.ReadByte
            i += 1
        End While
    End Sub

    Private Sub ThreadProc()
        Dim Timeouts As Integer

        Dim Buf(_bins - 1) As Byte

        Try
            _port.Open()

            'discard whatever's queued in the input buffer, to reduce the chances of
            'misalignment caused by incomplete frames
            _port.DiscardInBuffer()

            'changing this to the time taken for the actual data to be transferred
            'note this means an individual cycle should be completed normally within 2-3ms of waking up from the timeout
            'if the timeout decides to bother us early, we're probably misaligned in the data stream and will fix it
            _port.ReadTimeout = MaxByteMS

            ChangeState(ReaderState.Open)

            ' Close sets _cancel, which is checked only between reads, so exit waits for the
            ' current read to finish or time out (up to MinCycleMS).
            While Not _cancel
                Try
                    Select Case _state
                        Case ReaderState.Open, ReaderState.NoData, ReaderState.PortError
                            'no data, initial entry, temporary port error
                            'try to read a byte

                            'discard then check to see if we're finally getting something
                            DummyRead()

                            'lost it or started it
                            Timeouts = 0
                            ' Longer than the gap between bytes but shorter than the pause between
                            ' frames, so the next timeout marks a frame boundary.
                            _port.ReadTimeout = _mingapms

                            ChangeState(ReaderState.InSeq)

                        Case ReaderState.InSeq
                            'next byte - if we actually got it we're just in the right point in the transmission cycle to read a whole packet
                            'discard data to check if we're aligned
                            DummyRead()

                            'we will either repeatedly read and discard data triggering timeouts at the end of each frame if the data is partial or
                            'eventually hit the end of a frame and be at the end of the frame when the normal end of cycle delay comes round
                            'this should be detected in due course and we'll move into ReadDataCycle as that'll be triggered by the timeout that
                            'signals the end of the cycle and start of a new one.

                        Case ReaderState.Synced
                            'normal read cycle
                            'create a new array (specifying the same upper bound)
                            'apparently this is faster than using Array.Clear
                            '(probably up to about 30% faster which is probably necessary)
                            ReDim Buf(_bins - 1)

                            ' A fresh array per frame means the array already passed with
                            ' BeginInvoke is never overwritten by the next Read.
                            Read(Buf)
                            DataReceived_Async(Buf)
                    End Select
                Catch ex As Exception
                    If TypeOf ex Is TimeoutException Then
                        Select Case _state
                            Case ReaderState.Open
                                ' Timeouts is reset whenever a byte arrives, so only an unbroken
                                ' run of timeouts reaches CycleTimeouts.
                                Timeouts += 1
                                'this is entirely an alternative mechanism to doubling the timeout
                                'recovery is considerably quicker
                                If Timeouts = CycleTimeouts Then ChangeState(ReaderState.NoData)
                            Case ReaderState.InSeq
                                'end of junk frame at start up = new stream of frames should be beginning
                                _port.DiscardInBuffer()
                                ' A full cycle long, so the wait for the next frame's first byte
                                ' does not time out; a timeout here means a cycle went by without
                                ' data.
                                _port.ReadTimeout = MinCycleMS
                                ChangeState(ReaderState.Synced)
                            Case ReaderState.Synced
                                'timeout at end of standard frame reading = back to top of sequence
                                _port.ReadTimeout = MaxByteMS
                                ChangeState(ReaderState.Open)
                            Case Else
                                'no data so do nothing - this is the normal condition when not connected
                        End Select
                    Else
                        'should probably figure out if the port's actually open before deciding to try to re-open it.
                        _port.ReadTimeout = MaxByteMS
                        ' After any other failure the loop keeps running and retries a read from
                        ' the PortError case until cancelled.
                        ChangeState(ReaderState.PortError)
                    End If
                End Try
            End While
            _port.Close()

            'if the state is PortError then the port is not open otherwise it would have hit the _cancel check and exited
            If _state <> ReaderState.PortError Then ChangeState(ReaderState.Closed)
        Catch ex As Exception
            'could be caused by an inaccessible resource (already open, nonexistent) or at least not accessible now
            ChangeState(ReaderState.PortError)
            'we'll just wait and see if this is our lucky day on the next open cycle
        End Try
    End Sub

    ''' <summary>
    ''' Accepts COM1 to COM99 in any case; a leading zero such as COM0 or COM05 is rejected.
    ''' </summary>
    Private Function ValidPortName() As Boolean
        If _portname = "" Then Return False

        Select Case _portname.Length
            Case 4
                Return _portname.ToUpper.StartsWith("COM") AndAlso _portname(3) >= "1"c AndAlso _portname(3) <= "9"c
                'could be COM10 upwards as this definitely isn't one of the tiny embedded style devices
            Case 5
                Return _portname.ToUpper.StartsWith("COM") AndAlso _portname(3) >= "1"c AndAlso _portname(3) <= "9"c AndAlso _
                    _portname(4) >= "0"c AndAlso _portname(4) <= "9"c
            Case Else
                Return False
        End Select
    End Function
    Private Function GetButtonText() As String
        Dim btext As String
        Dim ptext As String

        If _bins = 0 Then
            btext = "?"
        Else
            btext = _bins.ToString
        End If

        If _portname = "" Then
            ptext = "COM?"
        Else
            ptext = _portname
        End If

        Return "HW(" & btext & " bins)@" & ptext
    End Function

    ''' <summary>
    ''' AutoCheck is False, so only Open and Close set Checked; an unchecked button opens and a
    ''' checked one closes.
    ''' </summary>
    Protected Overrides Sub OnClick(e As EventArgs)
        'we can trust Checked has already been toggled to its new state
        If Checked = False Then Open() Else Close()
    End Sub

    Public Sub Close()
        ' Join blocks the caller until the worker thread returns.
        If Not _thread Is Nothing Then
            'tell thread we want to go away and wait for it to do so
            _cancel = True
            _thread.Join()
            _thread = Nothing
            ' Cleared after Join so the next Open's worker is not cancelled at once.
            _cancel = False
        End If
        If Not _port Is Nothing Then
            _port.Dispose()
            _port = Nothing
        End If
        Checked = False
    End Sub

    Public Sub Open()
        'it must be closed before it can be opened
        Close()

        'bins must be set and the com name must be valid
        'note that the port may still be in use elsewhere and the thread procedure copes with that situation
        If _bins <> 0 AndAlso ValidPortName() Then
            'set now so done/not done cycle can re-start as and when required can relies on its proxy value
            Checked = True

            'stream should be 4800,N,1 up to a maximum of about 150 bytes
            'at that rate 150 bytes will hit about 25ms + transmission time at the other end
            _port = New SerialPort

            _port.PortName = _portname
            _port.DataBits = 8
            _port.StopBits = StopBits.One
            _port.Parity = Parity.None
            _port.Handshake = Handshake.None
            _port.BaudRate = 4800

            'the original form of this was using System.Threading.Tasks but the 4.0 framework seems to miss a lot of stuff
            'as the rest of this is ancient and should still be supported, do it the hard way

            _thread = New Thread(AddressOf ThreadProc)
            _thread.Start()
        Else
            ' Thrown after Close, so the button is already unchecked.
            Throw New Exception("Invalid property settings")
        End If
    End Sub

    <Browsable(True), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property PortName As String
        Get
            Return _portname
        End Get
        Set(value As String)
            'safer not to use the property store here
            'happy enough to characterise this as safe to trash and recrate at any point
            'but it must be desiner-serialiseable
            If value <> _portname Then
                _portname = value
                Text = GetButtonText()
            End If
        End Set
    End Property

    <Browsable(True), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property NumBins As AnalyzerBinCount
        Get
            Return _bins
        End Get
        Set(value As AnalyzerBinCount)
            If value <> _bins Then
                _bins = value
                ' Half the idle time left in a MinCycleMS cycle after _bins bytes at MaxByteMS
                ' each, e.g. 10 bins gives (54 - 30) \ 2 = 12ms.
                _mingapms = (MinCycleMS - (_bins * MaxByteMS)) \ 2
                Text = GetButtonText()
            End If
        End Set
    End Property

    Public Sub New()
        Text = GetButtonText()
        Appearance = Appearance.Button
        AutoSize = False
        'when used on a form this will mean that clicks toggle between closed and open
        AutoCheck = False
    End Sub
End Class
