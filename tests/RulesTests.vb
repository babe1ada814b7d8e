Imports System.IO
Imports System.Text

''' <summary>
''' The rules the jobs rest on: Intel HEX, number formatting, the equalizer, the LED behaviour,
''' the gauge gradients and the resampler.
''' </summary>
Public Class RulesTests
    ''' <summary>
    ''' This is the sample rate the bands are laid out for, also used to turn a band's centre
    ''' frequency into a phase step.
    ''' </summary>
    Private Const Samplerate As Double = 38461.53846153846

    Private Shared Function Load(Records As String) As Hex
        Dim Loaded As New Hex()
        Using Stream As New MemoryStream(Encoding.ASCII.GetBytes(Records))
            Loaded.LoadFromStream(Stream)
        End Using
        Return Loaded
    End Function

    <Theory>
    <InlineData(":020000040000FA|:0100000055AB|:00000001FF")>
    <InlineData(":0100000055AA|:00000001FF")>
    <InlineData(":020000040000FA|:020000020000FC|:00000001FF")>
    Sub HexRefusesABadRecord(Records As String)
        Dim Loaded As Hex = Nothing
        ' In the data, "|" stands for a line break. Each record set must be refused with exactly
        ' this message, leaving the Hex with no chunks.
        Assert.Equal("Error while reading", AnswerMessageBox(Sub() Loaded = Load(Records.Replace("|", vbCrLf)), DialogResult.OK))
        Assert.Empty(Loaded)
    End Sub

    <Fact>
    Sub HexOptimizesAndRoundTrips()
        ' Three chunks share base &H10000: offset &H20 with 2 bytes, &H41 with 1 byte, and &H22
        ' with 30 bytes.
        Dim Program As New Hex(MemModel.Linear) From {New Chunk(&H10000, &H20, {1, 2}), New Chunk(&H10000, &H41, {9}), New Chunk(&H10000, &H22, Enumerable.Range(3, 30).Select(Function(b) CByte(b)).ToArray())}
        ' &H20 plus 2 reaches &H22, so those two chunks merge into 32 bytes ending at &H3F. &H41
        ' lies one byte further on and stays separate, and the chunks come out ordered by offset.
        Program.Optimize()
        Assert.Equal({&H20, &H41}, Program.Select(Function(c) c.StartOffs))
        Assert.Equal(32, Program(0).Size)

        Using Stream As New MemoryStream()
            Program.SaveToStream(Stream)
            Dim Loaded As Hex = Load(Encoding.ASCII.GetString(Stream.ToArray()))
            Assert.Equal(MemModel.Linear, Loaded.MemoryModel)
            ' The memory model and each chunk's base and offset survive a save followed by a load.
            Assert.Equal(Program.Select(Function(c) (c.BaseAddr, c.StartOffs)), Loaded.Select(Function(c) (c.BaseAddr, c.StartOffs)))
            Assert.Equal(Program(0).Content, Loaded(0).Content)
        End Using

        ' Flash at 0 and external RAM at &H60000000 are far apart, but the file holds their bytes
        ' alone.
        Dim TwoRegions As New Hex(MemModel.Linear) From {New Chunk(0, 0, {1}), New Chunk(&H60000000, 0, {2})}
        Using Stream As New MemoryStream()
            ' Null means the save showed no message box.
            Assert.Null(AnswerMessageBox(Sub() TwoRegions.SaveToStream(Stream), DialogResult.OK))
            Assert.Equal({0, &H60000000}, Load(Encoding.ASCII.GetString(Stream.ToArray())).Select(Function(c) c.BaseAddr))
        End Using
    End Sub

    <Fact>
    Sub UserFriendlyFormatSnapsToE12WithPrefix()
        Dim Format As New UserFriendlyFormat("Ω")
        ' 817 snaps to the E12 value 820, 9600 becomes 10 with the k prefix, and 0.047 becomes 47
        ' with m. 1E+30 is beyond every prefix, so it keeps plain units and exponent form.
        For Each Value In {(817.0, "820", "Ω"), (9600.0, "10", "kΩ"), (0.047, "47", "mΩ"), (1.0E+30, "1E+30", "Ω")}
            Assert.Equal(Value.Item2, Format.ValueStr(Value.Item1))
            Assert.Equal(Value.Item3, Format.UnitStr(Value.Item1))
        Next
    End Sub

    <Fact>
    Sub LowerLimitSetsTheBandCount()
        ' Lowering the lower limit from 20 Hz to 10 Hz adds one band. Bin 10 is then the lowest,
        ' centred near 12.5 Hz.
        Assert.Equal(10, New EqualizerLayout(Samplerate, 1 / 3, 20.0).BinCount)
        Dim Eleven As New EqualizerLayout(Samplerate, 1 / 3, 10.0)
        Assert.Equal(11, Eleven.BinCount)
        Assert.Equal(12.5, Eleven.BinProperties(10).CenterFrequency, 1)
    End Sub

    <Fact>
    Sub EqualizerFindsATone()
        Dim Layout As New EqualizerLayout(Samplerate, 1 / 3, 20.0)
        Dim Bin As Integer = 3
        Dim Analyzer As Equalizer = Equalizer.GetInstance(Layout)
        Dim Peaks(Layout.BinCount - 1) As Double
        Dim Results As New List(Of (Integer, Double))
        AddHandler Analyzer.BinDone,
            Sub(sender, e)
                Peaks(e.BinIndex) = Math.Max(Peaks(e.BinIndex), e.Magnitude)
                Results.Add((e.BinIndex, e.Magnitude))
            End Sub
        ' This is the phase advance per sample for a sine at bin 3's centre frequency.
        Dim Phase As Double = 2 * Math.PI * Layout.BinProperties(Bin).CenterFrequency / Samplerate
        ' The first pass ends while bin 0 is mid-window. A reset starts every bin afresh, so the
        ' second pass repeats the first.
        For Pass As Integer = 1 To 2
            For i As Integer = 0 To 38191
                ' The sine is scaled around 127.5 to fill the byte range 0 to 255.
                Analyzer.Run(CByte(Math.Sin(i * Phase) * 127.5 + 127.5))
            Next
            Analyzer.Reset()
        Next
        Assert.Equal(Bin, Array.IndexOf(Peaks, Peaks.Max()))
        ' Equal halves show that Reset makes the same input give the same bins and magnitudes
        ' again.
        Assert.Equal(Results.Take(Results.Count \ 2), Results.Skip(Results.Count \ 2))
    End Sub

    <Theory>
    <InlineData(True, "7 7 7 7 6 6 5 5 4 4 3 3 2 2 1 1 0 0 0 0")>
    <InlineData(False, "7 7 7 7 6 6 5 5 4 4 3 3 2 2 1 1 0 0 -1 -1")>
    Sub PeakHoldsThenFalls(Sticky As Boolean, Expected As String)
        Dim Form = StartDesigner()
        Try
            Enter(Form, Form.tbPeakDecay, "1")
            Enter(Form, Form.tbPeakHold, "2")
            If Sticky Then CallPrivate(Form.cbSticky, "OnClick", EventArgs.Empty)
            Form.btnApply.PerformClick()
            Dim Peaks = Enumerable.Range(0, 20).Select(Function(Frame)
                                                            CallPrivate(Form, "SetLevel", 0, Gauge(Form, 0), CByte(If(Frame = 0, 255, 0)))
                                                            Return CType(GetPrivate(Form, "_peakindices"), SByte())(0).ToString()
                                                        End Function)
            ' The 255 frame lifts the peak to LED 7, where it is held for four frames, then it
            ' falls one LED every two frames. With sticky it stops at 0; otherwise it reaches -1,
            ' meaning no peak.
            Assert.Equal(Expected, String.Join(" ", Peaks))
        Finally
            CloseDesigner(Form)
        End Try
    End Sub

    <Fact>
    Sub GradientsFillOnlyBoundedGaps()
        Using Gauge As New DesignerGauge With {.NumGauges = 8}
            Gauge(0) = Color.FromArgb(0, 0, 0)
            ' With only one LED coloured, there is no gap bounded on both sides.
            Assert.False(Gauge.CanCreateGradients())
            Gauge(2) = Color.FromArgb(100, 0, 0)
            Gauge(6) = Color.FromArgb(100, 200, 0)
            ' The gap from LED 0 to 2 gives LED 1 red 50. In the gap from 2 to 6, red stays 100
            ' while green climbs from 0 to 200 in four steps, giving LED 5 green 150. LED 7 lies
            ' past the last set colour and stays empty.
            Gauge.CreateGradients()
            Assert.Equal({0, 50, 100, 100, 100, 100, 100}, Enumerable.Range(0, 7).Select(Function(i) CInt(Gauge(i).R)))
            Assert.Equal(150, Gauge(5).G)
            Assert.Equal(Color.Empty, Gauge(7))
        End Using
    End Sub

    <Fact>
    Sub ResamplerRefusesUnsetParameters()
        Using Resampler As New Resampler()
            Dim Settings As Action() = {
                Sub() Resampler.InputChannels = 2, Sub() Resampler.OutputChannels = 1,
                Sub() Resampler.InputBitsPerSample = 16, Sub() Resampler.OutputBitsPerSample = 8,
                Sub() Resampler.InputRate = 44100, Sub() Resampler.OutputRate = 44100 * 300}
            ' Each pass checks that starting fails before the next setting is made, so every one
            ' of the six settings is required.
            For Each Setting In Settings
                Assert.Contains("not set", Assert.Throws(Of Exception)(Sub() Resampler.StartResampling()).Message)
                Setting()
            Next
            ' With everything set, an output rate 300 times the input rate is still refused.
            Assert.Contains("ratio is out", Assert.Throws(Of Exception)(Sub() Resampler.StartResampling()).Message)
            Resampler.OutputRate = 38461
            Resampler.Quality = CType(5, ResamplerQuality)
            ' The undefined quality value reaches the converter, and the converter's own error
            ' text ends the message.
            Assert.EndsWith("reported error: Bad converter number.", Assert.Throws(Of Exception)(Sub() Resampler.StartResampling()).Message)
            Resampler.Quality = ResamplerQuality.SINC_FASTEST
            Resampler.StartResampling()
            ' Once resampling has started, the settings can no longer be changed.
            Assert.Throws(Of Exception)(Sub() Resampler.InputChannels = 1)
        End Using
    End Sub

    <Fact>
    Sub ResamplerTurnsStereoIntoMono8Bit()
        Using Resampler As New Resampler With {.InputChannels = 2, .OutputChannels = 1, .InputBitsPerSample = 16, .OutputBitsPerSample = 8, .InputRate = 44100, .OutputRate = 38461}
            Resampler.StartResampling()
            Dim Stereo(2 * 4410 - 1) As Short
            For i As Integer = 0 To Stereo.Length - 1
                ' 4410 stereo frames at 44.1 kHz last 0.1 s. Both channels of a frame share one
                ' sample (i \ 2), and 441 Hz gives ten whole cycles.
                Stereo(i) = CShort(Math.Sin((i \ 2) * 2 * Math.PI * 441 / 44100) * 16000)
            Next
            ' Ten blocks make one second of input, so roughly 38461 samples should come out at
            ' 38461 Hz.
            Dim Output = Enumerable.Range(0, 10).SelectMany(Function(n) Resampler.Resample(Stereo)).ToArray()
            Assert.InRange(Output.Length, 38461 - 500, 38461)
            ' An amplitude of 16000 is about 0.49 of 16-bit full scale, so the 8-bit output swings
            ' about 62 around 128, to near 190 and 66. The first 1000 samples are left out.
            Assert.InRange(Output.Skip(1000).Max(), 185, 195)
            Assert.InRange(Output.Skip(1000).Min(), 61, 71)
        End Using
    End Sub
End Class
