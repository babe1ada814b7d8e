''' <summary>
''' Abstract base for equalizers that counts processed samples, tracks the largest absolute sample
''' and raises per-bin and end-of-run events for subclasses. Subclasses call base Run for each
''' sample, call OnBinDone when a bin finishes, which reports the current sample count, and call
''' OnRunCompleted to publish the tracked maxima. GetInstance picks the concrete subclass from the
''' layout's bank ratio, and Reset zeroes the counter and every maximum.
''' </summary>
Public MustInherit Class Equalizer

    Private _layout As EqualizerLayout
    Private _samcnt As Integer
    Private _maxsam As Double
    Private _maxq As Double
    Private _maxmag As Double
    Private _maxip As Double

    Public Event BinDone As EventHandler(Of BinDoneEventArgs)
    Public Event RunCompleted As EventHandler(Of RunCompletedEventArgs)

    Protected Sub New()

    End Sub


    ''' <summary>
    ''' Lets subclasses replace the count that OnBinDone reports and SampleNumber returns.
    ''' </summary>
    Protected Sub SetSampleCounter(Counter As Integer)
        _samcnt = Counter
    End Sub


    Protected Sub OnBinDone(BinIndex As Integer, Magnitude As Double)
        ' DoneSample is the count at the moment of the call, so it includes the current sample
        ' only if base Run has already counted it.
        Dim e As New BinDoneEventArgs(BinIndex, _samcnt, Magnitude)
        RaiseEvent BinDone(Me, e)
    End Sub

    Protected Sub OnRunCompleted()
        ' Arguments follow the constructor's order, with IP before Mag, which differs from the
        ' field order.
        Dim e As New RunCompletedEventArgs(_maxsam, _maxq, _maxip, _maxmag)
        RaiseEvent RunCompleted(Me, e)
    End Sub

    Protected Overridable Sub SetLayout(Layout As EqualizerLayout)
        _layout = Layout
    End Sub


    Public ReadOnly Property Layout As EqualizerLayout
        Get
            Return _layout
        End Get
    End Property

    Public ReadOnly Property SampleNumber As Integer
        Get
            Return _samcnt
        End Get
    End Property



    ''' <summary> Reset equalizer </summary>
    Public Overridable Sub Reset()
        _samcnt = 0
        _maxsam = 0
        _maxq = 0
        _maxmag = 0
        _maxip = 0
    End Sub

    ''' <summary> Execute equalizer algorithm </summary>
    Public Overridable Sub Run(Sample As Double)
        ' The count rises before anything else, so after the first sample SampleNumber is 1. The
        ' peak uses absolute values: samples -0.8 then 0.5 leave it at 0.8.
        _samcnt += 1
        Dim x = Math.Abs(Sample)
        If x > _maxsam Then _maxsam = x
    End Sub


    ''' <summary> Make instance </summary>
    ''' <param name="Layout">Desired equalizer layout</param>
    Public Shared Function GetInstance(Layout As EqualizerLayout) As Equalizer
        Dim eq As Equalizer = Nothing
        ' Only a bank ratio of 2 is supported; any other ratio throws, so Nothing is never
        ' returned.
        Select Case Layout.BankRatio
            Case 2
                eq = New FastEqualizer
                ' SetLayout is overridable, so the subclass's version runs here.
                eq.SetLayout(Layout)
            Case Else
                Throw New ArgumentException("Layout not supported")
        End Select
        Return eq
    End Function

End Class

Public Class BinDoneEventArgs
    Inherits EventArgs
    Public ReadOnly BinIndex As Integer
    Public ReadOnly DoneSample As Integer
    Public ReadOnly Magnitude As Double

    Public Sub New(BinIndex As Integer, DoneSample As Integer, Magnitude As Double)
        Me.BinIndex = BinIndex
        Me.DoneSample = DoneSample
        Me.Magnitude = Magnitude
    End Sub
End Class


Public Class RunCompletedEventArgs
    Inherits EventArgs

    Public ReadOnly MaxSam As Double
    Public ReadOnly MaxQ As Double
    Public ReadOnly MaxMag As Double
    Public ReadOnly MaxIP As Double

    Public Sub New(MaxSam As Double, MaxQ As Double, MaxIP As Double, MaxMag As Double)
        Me.MaxSam = MaxSam
        Me.MaxQ = MaxQ
        Me.MaxIP = MaxIP
        Me.MaxMag = MaxMag
    End Sub

End Class
