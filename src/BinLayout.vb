''' <summary>
''' Derives one bin's sampling and Goertzel parameters from a root sample rate: bin 0 centres at a
''' third of that rate, while bin k≥1 centres at root/(6·2^(k−1)) and samples at six times its
''' centre, so N (rounded) is 6/relative bandwidth; e.g. root 48000, relative 0.1 gives bin 1 centre
''' 8000, N 60, and bin 0 centre 16000, N 30.
''' </summary>
Public Class BinLayout
    Public ReadOnly BinIndex As Integer
    Public ReadOnly BankIndex As Integer
    Public ReadOnly SampleRate As Double
    Public ReadOnly BandWidth As Double

    Public ReadOnly GoertzelN As Integer

    Public ReadOnly CenterFrequency As Double
    Public ReadOnly Alpha As Double

    Public Sub New(BinIndex As Integer, RootSampleRate As Double, DesignatedRelativeBandWidth As Double)
        Me.BinIndex = BinIndex

        If (BinIndex = 0) Then
            BankIndex = 0
            CenterFrequency = RootSampleRate * 2 / 6
            SampleRate = RootSampleRate
            Alpha = -1
        Else
            BankIndex = BinIndex - 1
            CenterFrequency = RootSampleRate / (6 * 2 ^ BankIndex)
            SampleRate = CenterFrequency * 6
            Alpha = 1
        End If

        BandWidth = CenterFrequency * DesignatedRelativeBandWidth

        GoertzelN = SampleRate / BandWidth
    End Sub
End Class
