Imports System.IO

Public Class MusicTests
    ''' <summary>An MP3 of a sine, made with sox and lame.</summary>
    Private Shared Function MakeTone(Frequency As Double, Seconds As Double, Channels As Integer) As String
        ' File names carry the frequency rounded to a whole number, so tones whose frequencies
        ' round alike share one file.
        Dim Wav As String = Path.Combine(Path.GetTempPath(), $"tone{Frequency:0}.wav")
        Dim Mp3 As String = Path.ChangeExtension(Wav, ".mp3")
        ' sox writes a sine at 44.1 kHz, 16 bits and half volume, with Channels channels, for
        ' Seconds seconds; lame then encodes it.
        Run("sox", $"-n -r 44100 -c {Channels} -b 16 ""{Wav}"" synth {Seconds} sine {Frequency:0.###} vol 0.5")
        Run("lame", $"--silent ""{Wav}"" ""{Mp3}""")
        Return Mp3
    End Function

    Private Shared Sub Run(Program As String, Arguments As String)
        Using P As Process = Process.Start(New ProcessStartInfo(Program, Arguments) With {.UseShellExecute = False})
            P.WaitForExit()
            ' A nonzero exit code fails the test before a missing output file can be used.
            Assert.Equal(0, P.ExitCode)
        End Using
    End Sub

    <Fact>
    Sub MusicPreviewPlaysAnMP3UntilItsEnd()
        Dim Form = StartDesigner()
        Try
            Dim Layout As EqualizerLayout = GetPrivate(Form, "_el")
            Dim Column As Integer = 6
            ' Columns run opposite to bin indices: with 11 bins, column 6 is bin 11 - 6 - 1 = 4,
            ' and the tone sits at that bin's centre frequency.
            Dim Mp3 As String = MakeTone(Layout.BinProperties(Layout.BinCount - Column - 1).CenterFrequency, 1.5, 2)
            Dim Player As MP3TeePlayer = Form.tpMP3
            Dim Peaks(Layout.BinCount - 1) As Integer
            Dim Buffers As Integer, Started As Boolean, Stopped As Boolean
            ' Each Buffer event samples the levels at that moment, so Peaks ends up with each
            ' column's highest level over the whole playback.
            AddHandler Player.TeeEvent,
                Sub(sender, e)
                    Select Case e.EventType
                        Case TeePlayerEventType.Started : Started = True
                        Case TeePlayerEventType.Stopped : Stopped = True
                        Case TeePlayerEventType.Buffer
                            Buffers += 1
                            Dim Levels As Byte() = GetPrivate(Form, "_levels")
                            For i As Integer = 0 To Levels.Length - 1
                                Peaks(i) = Math.Max(Peaks(i), Levels(i))
                            Next
                    End Select
                End Sub

            CallPrivate(Player, "RenderFile", Mp3)
            Assert.True(Player.btnPlay.Enabled)
            Player.btnPlay.PerformClick()
            ' Started is already set when the click returns.
            Assert.True(Started)
            Assert.False(Form.cbLayout.Enabled)
            Assert.True(PumpUntil(Function() Stopped, 15))

            Assert.True(Buffers > 10)
            ' The column with the highest peak must be the one whose band the tone was made for.
            Assert.Equal(Column, Array.IndexOf(Peaks, Peaks.Max()))
            Assert.True(Form.cbLayout.Enabled)
            Assert.True(Player.btnPlay.Enabled)

            ' A mono file is connected to the same tee once its outputs are disconnected.
            Dim Tee As Object = GetPrivate(Player, "_tee")
            CallPrivate(Player, "RenderFile", MakeTone(1000, 0.5, 1))
            Assert.Same(Tee, GetPrivate(Player, "_tee"))
            Stopped = False
            Player.btnPlay.PerformClick()
            Assert.True(PumpUntil(Function() Stopped, 15))
        Finally
            CloseDesigner(Form)
        End Try
    End Sub
End Class
