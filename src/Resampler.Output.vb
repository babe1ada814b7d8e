Partial Public Class Resampler
    ''' <summary>
    ''' Turns Frames frames of float output into integer PCM of OutputBitsPerSample bits. Mono
    ''' output is spread to both channels first when the output has two channels and the input
    ''' one. The caller owns and must dispose the returned buffer; Buffer stays the caller's.
    ''' </summary>
    Private Function ProcessOutput(Buffer As NativeBuffer, Frames As Integer) As NativeBuffer
        Dim Source As NativeBuffer = Buffer
        Dim Stereo As NativeBuffer = Nothing
        Dim NumSamples As Integer = Frames * Math.Min(_inputchannels, _outputchannels)
        Try
            If _outputchannels = 2 AndAlso _inputchannels = 1 Then
                NumSamples = Frames * 2
                Stereo = New NativeBuffer(NumSamples * SizeOfSingle)
                MonoToStereo.Invoke(Buffer.Ptr, Stereo.Ptr, Frames)
                Source = Stereo
            End If
            Dim Result As NativeBuffer
            Select Case _outputbps
                Case 8
                    Result = New NativeBuffer(NumSamples)
                    SingleToByteArray.Invoke(Source.Ptr, Result.Ptr, NumSamples)
                Case Else
                    Result = New NativeBuffer(NumSamples * 2)
                    SingleToShortArray.Invoke(Source.Ptr, Result.Ptr, NumSamples)
            End Select
            Return Result
        Finally
            Stereo.Dispose()
        End Try
    End Function
End Class
