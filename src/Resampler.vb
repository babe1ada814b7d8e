' Wraps a native sample-rate converter loaded at run time from an x86 or x64 DLL whose exports are
' bound to shared delegates. A caller sets channels, bits per sample and both rates while no
' converter is open, calls StartResampling, passes chunks to Resample and ends with StopResampling
' or Dispose. Each Resample call turns 8 or 16 bit integer input into 32-bit floats in native
' buffers, downmixes stereo to mono if the output is mono, runs the converter and returns the
' bytes ProcessOutput makes from the generated frames. The handle in _resampler both drives the
' converter and locks the format properties while it is open.
Imports System.Runtime.InteropServices

''' <summary>
''' The numeric values go unchanged to src_new as the converter type, so they must stay as listed.
''' </summary>
Public Enum ResamplerQuality
    SINC_BEST_QUALITY = 0 ''/**<  Band limited sinc interpolation, best quality, 97dB SNR, 96% BW. */
    SINC_MEDIUM_QUALITY = 1 ''/**<  Band limited sinc interpolation, medium quality, 97dB SNR, 90% BW. */
    SINC_FASTEST = 2 ''/**<  Band limited sinc interpolation, fastest, 97dB SNR, 80% BW. */
    ZERO_ORDER_HOLD = 3 ''/**<  Zero order hold interpolator, very fast, poor quality, 0dB SNR, 50% BW. */
    LINEAR = 4 ''/**<  Linear interpolator, very fast, poor quality, 25dB, 50% BW. */
End Enum

Partial Public Class Resampler
    Implements IDisposable
    ''' <summary>
    ''' Zero is success; any other code from src_new or src_process is turned into text with
    ''' src_strerror and thrown.
    ''' </summary>
    Private Const SRC_ERR_NO_ERROR = 0

    ''' <summary>
    ''' Entry points are bound in LoadDLL through these delegates instead of static imports, so the
    ''' DLL file can be chosen by process bitness.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Private Delegate Function src_new(converter_type As ResamplerQuality, channels As Integer, ByRef [error] As Integer) As IntPtr
    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Private Delegate Function src_delete(State As IntPtr) As IntPtr
    ''' <summary>
    ''' Marshalled sequentially and passed ByRef to src_process, so field order and types must stay
    ''' as declared, and values the call writes, such as output_frames_gen, are read back
    ''' afterwards.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure SRC_DATA
        Public data_in As IntPtr, data_out As IntPtr
        Public input_frames As Integer, output_frames As Integer
        Public input_frames_used As Integer, output_frames_gen As Integer
        Public end_of_input As Integer
        Public src_ratio As Double
    End Structure
    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Private Delegate Function src_process(State As IntPtr, ByRef Data As SRC_DATA) As Integer
    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Private Delegate Function src_reset(State As IntPtr) As Integer
    ''' <summary>
    ''' Returns the library's own static text, which is read with PtrToStringAnsi and never freed.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Private Delegate Function src_strerror(Error_Number As Integer) As IntPtr

    ''' <summary>
    ''' ProcessInput passes a sample count to the format converters and a frame count to the stereo
    ''' and mono converters.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Private Delegate Sub src_uchar_to_float_array([In] As IntPtr, [Out] As IntPtr, Len As Integer)
    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Private Delegate Sub src_short_to_float_array([In] As IntPtr, [Out] As IntPtr, Len As Integer)
    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Private Delegate Sub src_float_to_uchar_array([In] As IntPtr, [Out] As IntPtr, Len As Integer)
    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Private Delegate Sub src_float_to_short_array([In] As IntPtr, [Out] As IntPtr, Len As Integer)
    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Private Delegate Sub src_stereo_to_mono([In] As IntPtr, [Out] As IntPtr, frames As Integer)
    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Private Delegate Sub src_mono_to_stereo([In] As IntPtr, [Out] As IntPtr, frames As Integer)


    Private Declare Function LoadLibrary Lib "kernel32.dll" (lpLibFileName As String) As IntPtr
    Private Declare Function GetProcAddress Lib "kernel32.dll" (hModule As IntPtr, procedureName As String) As IntPtr
    <DllImport("kernel32.dll")>
    Private Shared Function FreeLibrary(hModule As IntPtr) As Integer
    End Function
    ''' <summary>
    ''' Module handle shared by every instance; zero means not loaded, and LoadDLL returns early
    ''' once it is set.
    ''' </summary>
    Private Shared DLL As IntPtr

    ''' <summary>
    ''' Bound together in LoadDLL and usable only while DLL is loaded.
    ''' </summary>
    Private Shared ByteToSingleArray As src_uchar_to_float_array
    Private Shared ShortToSingleArray As src_short_to_float_array
    Private Shared SingleToByteArray As src_float_to_uchar_array
    Private Shared SingleToShortArray As src_float_to_short_array
    Private Shared StereoToMono As src_stereo_to_mono
    Private Shared MonoToStereo As src_mono_to_stereo
    Private Shared GetErrorString As src_strerror
    Private Shared OpenResampler As src_new
    Private Shared CloseResampler As src_delete
    Private Shared ResetResampler As src_reset
    Private Shared ProcessBuffer As src_process

    ''' <summary>
    ''' The converter works on 32-bit floats, so every intermediate buffer holds 4 bytes per sample.
    ''' </summary>
    Private Const SizeOfSingle = 4
    ''' <summary>
    ''' _ratio is output rate divided by input rate, or 0 when unset or out of range; _resampler is
    ''' the native converter handle and IntPtr.Zero while closed.
    ''' </summary>
    Private _quality As ResamplerQuality, _inputchannels As Integer, _outputchannels As Integer, _inputbps As Integer, _outputbps As Integer, _inputrate As Double, _outputrate As Double, _ratio As Double, _resampler As IntPtr

    Public Sub New()

    End Sub

    Private Shared Function IsNull(Ref As IntPtr) As Boolean
        Return Object.Equals(Ref, IntPtr.Zero)
    End Function

    ''' <summary>
    ''' Declare statements record the last Win32 error, so the code reported after LoadLibrary or
    ''' GetProcAddress belongs to that call.
    ''' </summary>
    Private Shared Sub ThrowLastWin32Error(Msg As String)
        Throw New Exception(Msg & ", errorcode: " & Marshal.GetLastWin32Error().ToString())
    End Sub

    ''' <summary>
    ''' Either returns a nonzero address or throws, so callers never receive a null function
    ''' pointer.
    ''' </summary>
    Private Shared Function LoadFunction(FunctionName As String) As IntPtr
        Dim proc As IntPtr = GetProcAddress(DLL, FunctionName)
        If Not IsNull(proc) Then Return proc
        ThrowLastWin32Error("GetProcAddress failed for " & FunctionName)
    End Function

    Private Shared Sub LoadDLL()
        If Not IsNull(DLL) Then Return
        ' The placeholder becomes x86 when IntPtr is 4 bytes, in a 32-bit process, and x64
        ' otherwise.
        Dim libFile As String = "Resampler_@platform.dll"
        If Runtime.InteropServices.Marshal.SizeOf(Of IntPtr)(DLL) = 4 Then
            libFile = libFile.Replace("@platform", "x86")
        Else
            libFile = libFile.Replace("@platform", "x64")
        End If
        DLL = LoadLibrary(libFile)
        If Not Object.Equals(DLL, IntPtr.Zero) Then
            ' If any export is missing, the library is freed and DLL cleared before rethrowing, so
            ' a later call loads again rather than finding a half-bound set of delegates behind a
            ' nonzero handle.
            Try
                ByteToSingleArray = Marshal.GetDelegateForFunctionPointer(Of src_uchar_to_float_array)(LoadFunction("src_uchar_to_float_array"))
                ShortToSingleArray = Marshal.GetDelegateForFunctionPointer(Of src_short_to_float_array)(LoadFunction("src_short_to_float_array"))
                SingleToByteArray = Marshal.GetDelegateForFunctionPointer(Of src_float_to_uchar_array)(LoadFunction("src_float_to_uchar_array"))
                SingleToShortArray = Marshal.GetDelegateForFunctionPointer(Of src_float_to_short_array)(LoadFunction("src_float_to_short_array"))
                StereoToMono = Marshal.GetDelegateForFunctionPointer(Of src_stereo_to_mono)(LoadFunction("src_stereo_to_mono"))
                MonoToStereo = Marshal.GetDelegateForFunctionPointer(Of src_mono_to_stereo)(LoadFunction("src_mono_to_stereo"))
                GetErrorString = Marshal.GetDelegateForFunctionPointer(Of src_strerror)(LoadFunction("src_strerror"))
                OpenResampler = Marshal.GetDelegateForFunctionPointer(Of src_new)(LoadFunction("src_new"))
                CloseResampler = Marshal.GetDelegateForFunctionPointer(Of src_delete)(LoadFunction("src_delete"))
                ResetResampler = Marshal.GetDelegateForFunctionPointer(Of src_reset)(LoadFunction("src_reset"))
                ProcessBuffer = Marshal.GetDelegateForFunctionPointer(Of src_process)(LoadFunction("src_process"))
            Catch
                FreeLibrary(DLL)
                DLL = IntPtr.Zero
                Throw
            End Try
        Else
            ThrowLastWin32Error("LoadLibrary failed for " & libFile)
        End If
    End Sub

    ''' <summary>
    ''' Both rates must be nonzero and their quotient within 1/256 to 256: 44100 to 22050 gives 0.5,
    ''' while 1000 to 512000 gives 512 and stores 0, which CheckParams later rejects.
    ''' </summary>
    Private Sub SetRatio()
        If (_inputrate <> 0 AndAlso _outputrate <> 0) Then
            Dim ratio As Double = _outputrate / _inputrate
            If ratio <= 256 AndAlso ratio >= 1 / 256 Then
                _ratio = ratio
            Else
                _ratio = 0
            End If
        Else
            _ratio = 0
        End If
    End Sub

    Private Function IsOpen() As Boolean
        Return Not IsNull(_resampler)
    End Function

    ''' <summary>
    ''' A zero field means the property was never set; this check runs only before a converter is
    ''' opened.
    ''' </summary>
    Private Sub CheckParams()
        If _inputchannels = 0 Then Throw New Exception("Number of input channels not set")
        If _outputchannels = 0 Then Throw New Exception("Number of output channels not set")
        If _inputbps = 0 Then Throw New Exception("Number of bits per sample for input not set")
        If _outputbps = 0 Then Throw New Exception("Number of bits per sample for output not set")
        If _ratio = 0 Then Throw New Exception("Either input or output rate is not set or the ratio is out of allowed range")
    End Sub

    ''' <summary>
    ''' Converts Length bytes of integer PCM into a new float NativeBuffer that the caller must
    ''' dispose, and returns the frame count through Frames. For 16-bit stereo, 1000 bytes give 250
    ''' frames and 500 floats (2000 bytes), or 250 floats after a mono downmix. Mono input is never
    ''' widened here, matching the converter's channel count of the smaller of the two; an unset bit
    ''' depth leaves an empty buffer and zero frames.
    ''' </summary>
    Private Function ProcessInput(Inbuf As IntPtr, Length As Integer, ByRef Frames As Integer) As NativeBuffer
        Dim Temp As NativeBuffer = Nothing
        Frames = 0
        Select Case _inputbps
            Case 8
                Select Case _inputchannels
                    Case 1
                        ' One byte per sample, so the frame count equals the byte count.
                        Frames = Length
                        Dim NumSamples As Integer = Frames
                        Temp = New NativeBuffer(NumSamples * SizeOfSingle)
                        ByteToSingleArray.Invoke(Inbuf, Temp.Ptr, NumSamples)
                    Case 2
                        Frames = Length \ 2
                        Dim NumSamples As Integer = Frames * 2
                        Temp = New NativeBuffer(NumSamples * SizeOfSingle)
                        ByteToSingleArray.Invoke(Inbuf, Temp.Ptr, NumSamples)
                        Select Case _outputchannels
                            Case 1
                                NumSamples = Frames
                                ' The stereo buffer is kept only to be freed once StereoToMono has
                                ' filled the smaller mono buffer that is returned instead.
                                Dim Source As NativeBuffer = Temp
                                Temp = New NativeBuffer(NumSamples * SizeOfSingle)
                                StereoToMono.Invoke(Source.Ptr, Temp.Ptr, Frames)
                                Source.Dispose()
                        End Select
                End Select
            Case 16
                Select Case _inputchannels
                    Case 1
                        ' Integer division drops a trailing partial sample or frame.
                        Frames = Length \ 2
                        Dim NumSamples As Integer = Frames
                        Temp = New NativeBuffer(NumSamples * SizeOfSingle)
                        ShortToSingleArray.Invoke(Inbuf, Temp.Ptr, NumSamples)
                    Case 2
                        Frames = Length \ 4
                        Dim NumSamples As Integer = Frames * 2
                        Temp = New NativeBuffer(NumSamples * SizeOfSingle)
                        ShortToSingleArray.Invoke(Inbuf, Temp.Ptr, NumSamples)
                        Select Case _outputchannels
                            Case 1
                                NumSamples = Frames
                                Dim Source As NativeBuffer = Temp
                                Temp = New NativeBuffer(NumSamples * SizeOfSingle)
                                StereoToMono.Invoke(Source.Ptr, Temp.Ptr, Frames)
                                Source.Dispose()
                        End Select
                End Select
        End Select
        Return Temp
    End Function

    ''' <summary>
    ''' Quality is read only by src_new, so it is locked once a converter is open.
    ''' </summary>
    Public Property Quality As ResamplerQuality
        Get
            Return _quality
        End Get
        Set(value As ResamplerQuality)
            If Not IsOpen() Then _quality = value Else Throw New Exception("Cannot change quality after resampling started")
        End Set
    End Property

    Public Property InputChannels As Integer
        Get
            Return _inputchannels
        End Get
        Set(value As Integer)
            If Not IsOpen() Then
                Select Case value
                    Case 1, 2
                        _inputchannels = value
                    Case Else
                        Throw New ArgumentException("Can deal with mono and stereo only")
                End Select
            Else
                Throw New Exception("Cannot change channel number after resampling started")
            End If
        End Set
    End Property

    Public Property OutputChannels As Integer
        Get
            Return _outputchannels
        End Get
        Set(value As Integer)
            If Not IsOpen() Then
                Select Case value
                    Case 1, 2
                        _outputchannels = value
                    Case Else
                        Throw New ArgumentException("Can deal with mono and stereo only")
                End Select
            Else
                Throw New Exception("Cannot change channel number after resampling started")
            End If
        End Set
    End Property

    Public Property InputBitsPerSample As Integer
        Get
            Return _inputbps
        End Get
        Set(value As Integer)
            If Not IsOpen() Then
                Select Case value
                    Case 8, 16
                        _inputbps = value
                    Case Else
                        Throw New ArgumentException("Can deal with 8 and 16 bit integer formats only")
                End Select
            Else
                Throw New Exception("Cannot change sample format after resampling started")
            End If
        End Set
    End Property

    Public Property OutputBitsPerSample As Integer
        Get
            Return _outputbps
        End Get
        Set(value As Integer)
            If Not IsOpen() Then
                Select Case value
                    Case 8, 16
                        _outputbps = value
                    Case Else
                        Throw New ArgumentException("Can deal with 8 and 16 bit integer formats only")
                End Select
            Else
                Throw New Exception("Cannot change sample format after resampling started")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unlike the format properties, rates can change while open, because Resample passes the
    ''' current _ratio with every call.
    ''' </summary>
    Public Property InputRate As Double
        Get
            Return _inputrate
        End Get
        Set(value As Double)
            _inputrate = value
            SetRatio()
        End Set
    End Property

    Public Property OutputRate As Double
        Get
            Return _outputrate
        End Get
        Set(value As Double)
            _outputrate = value
            SetRatio()
        End Set
    End Property

    ''' <summary>
    ''' LoadDLL must come first so the delegates exist; when a converter is already open nothing
    ''' else happens. The converter runs on the smaller channel count because stereo input is
    ''' downmixed before it when the output is mono.
    ''' </summary>
    Public Sub StartResampling()
        LoadDLL()
        Dim Err As Integer
        If Not IsOpen() Then
            CheckParams()
            _resampler = OpenResampler.Invoke(_quality, Math.Min(_outputchannels, _inputchannels), Err)
            If Err <> SRC_ERR_NO_ERROR Then
                ' Clearing the handle keeps IsOpen false so a later call can try again.
                _resampler = IntPtr.Zero
                Throw New Exception("Could not start resampling, reported error: " & Marshal.PtrToStringAnsi(GetErrorString.Invoke(Err)))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reuses an open handle with its settings and resets it through src_reset; without one it
    ''' behaves as StartResampling.
    ''' </summary>
    Public Sub RestartResampling()
        If IsOpen() Then
            ResetResampler.Invoke(_resampler)
        Else
            StartResampling()
        End If
    End Sub

    ''' <summary>
    ''' Length is in bytes. Returns Nothing when no converter is open or the chunk holds no whole
    ''' frame.
    ''' </summary>
    Public Function Resample(Input As IntPtr, Length As Integer) As Byte()
        Dim Frames As Integer
        If IsOpen() Then
            Dim Temp As NativeBuffer = ProcessInput(Input, Length, Frames)    ' Store the current chunk converted
            If Frames > 0 Then
                Try
                    ' Capacity for the generated frames: 441 frames at ratio 0.5 give
                    ' Ceiling(220.5) = 221 frames, times the converter's channel count and 4
                    ' bytes.
                    Dim OutputFrames As Integer = CInt(Math.Ceiling(_ratio * Frames))
                    Dim Buffer As New NativeBuffer(OutputFrames * Math.Min(_inputchannels, _outputchannels) * SizeOfSingle)
                    Try
                        Dim Data As New SRC_DATA With {.data_in = Temp.Ptr, .data_out = Buffer.Ptr, .input_frames = Frames, .output_frames = OutputFrames, .src_ratio = _ratio}
                        Dim Err As Integer = ProcessBuffer.Invoke(_resampler, Data)
                        If Err = SRC_ERR_NO_ERROR Then
                            ' Only output_frames_gen frames are valid; the final buffer is copied
                            ' into a managed array and freed at once.
                            Dim FinalBuffer As NativeBuffer = ProcessOutput(Buffer, Data.output_frames_gen)
                            Resample = FinalBuffer.ToByteArray
                            FinalBuffer.Dispose()
                        Else
                            Throw New Exception("Error while processing buffer, reported error: " & Marshal.PtrToStringAnsi(GetErrorString.Invoke(Err)))
                        End If
                    Finally
                        Buffer.Dispose()
                    End Try
                Finally
                    ' The nested Finally blocks free both native buffers whether processing
                    ' succeeds or throws.
                    Temp.Dispose()
                End Try
            Else
                Temp.Dispose()
            End If
        End If
    End Function

    ''' <summary>
    ''' The array is copied into native memory and its byte length passed on; a null or empty array
    ''' leaves Len 0, so Resample returns Nothing.
    ''' </summary>
    Public Function Resample(Input As Byte()) As Byte()
        Dim Temp As New NativeBuffer(Input)
        Try
            Return Resample(Temp.Ptr, Temp.Len)
        Finally
            Temp.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Len counts bytes, two per element, which is the unit Resample expects.
    ''' </summary>
    Public Function Resample(Input As Short()) As Byte()
        Dim Temp As New NativeBuffer(Input)
        Try
            Return Resample(Temp.Ptr, Temp.Len)
        Finally
            Temp.Dispose()
        End Try
    End Function

    Public Sub StopResampling()
        ' The handle is overwritten with the delete call's result; when that is zero, IsOpen turns
        ' false and the format properties can be set again.
        If IsOpen() Then _resampler = CloseResampler.Invoke(_resampler)
    End Sub

    ''' <summary>
    ''' Closes the converter but leaves the shared DLL loaded for other instances.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        StopResampling()
        GC.SuppressFinalize(Me)
    End Sub
End Class
