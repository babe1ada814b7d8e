''' <summary>
''' Splits the span from LowerFrequencyLimit to half the root sample rate into banks whose sample
''' rates halve (BankRatio 2) and into bins. The constructor picks the bank and bin counts from the
''' ratio of root rate to lower limit, builds one BinLayout per bin, and records each bank's rate
''' from its bins.
''' </summary>
Public Class EqualizerLayout 'Describes complete equalizer resolution and relationships between individual bands

    Dim _bankrates() As Double, _bins() As BinLayout
    Public ReadOnly BankRatio As Integer 'Should be a power of 2 greater than zero
    Public ReadOnly RootSampleRate, UpperFrequencyLimit, LowerFrequencyLimit As Double
    Public ReadOnly RelativeBandwidth As Double 'Rb = (F2 - F1) / Fo
    Public ReadOnly BinCount, BankCount, MaxBankBins As Integer

    Default Public ReadOnly Property BankSampleRate(ByVal BankIndex As Integer) As Double
        Get
            Return _bankrates(BankIndex)
        End Get
    End Property

    Public ReadOnly Property BinProperties(ByVal BinIndex As Integer) As BinLayout
        Get
            Return _bins(BinIndex)
        End Get
    End Property

    Public Sub New(ByVal RootSampleRate As Double, ByVal DesignatedRelativeBandwidth As Double, ByVal LowerFrequencyLimit As Double)
        Me.RootSampleRate = RootSampleRate : UpperFrequencyLimit = RootSampleRate / 2
        Me.LowerFrequencyLimit = LowerFrequencyLimit
        RelativeBandwidth = DesignatedRelativeBandwidth 'Full relative bandwidth B
        BankRatio = 2

        Dim lowerfreqrelative As Double = LowerFrequencyLimit / RootSampleRate
        ' With root 44100 and lower 20, log2(2205) floors to 11, giving 10 before adjustment.
        BankCount = CInt(Math.Floor(Math.Log(RootSampleRate / LowerFrequencyLimit, 2))) - 1
        Select Case BankCount
            Case 0
                ' If the lower limit is a third of the root rate or more, both counts stay 0 and
                ' the arrays are empty.
                If lowerfreqrelative < 1 / 3 Then
                    BankCount = 1 : BinCount = 1
                End If
            Case 1
                If lowerfreqrelative < 1 / 6 Then BinCount = 2 Else BinCount = 1
            Case Else
                ' In the example, 20/44100 is above 1/(2^9*6), so this gives 9 banks and 10 bins.
                If lowerfreqrelative >= 1 / (2 ^ (BankCount - 1) * 6) Then BankCount -= 1
                BinCount = BankCount + 1
        End Select
        ReDim _bins(BinCount - 1)
        ReDim _bankrates(BankCount - 1)

        Dim i As Integer
        For i = 0 To BinCount - 1
            _bins(i) = New BinLayout(i, RootSampleRate, RelativeBandwidth)
            ' Each bin writes its rate into its bank's slot, and a later bin overwrites an earlier
            ' one that shares the same bank.
            _bankrates(_bins(i).BankIndex) = _bins(i).SampleRate
        Next
        If BinCount = 1 Then
            MaxBankBins = 1
        Else
            MaxBankBins = 2
        End If
    End Sub

End Class
