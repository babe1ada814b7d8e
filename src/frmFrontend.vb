' Lets the user design a spectrum-analyzer front end and preview it live. The user picks a layout
' (bins × LEDs per bin), a level unit, a full-scale input level, per-LED colours and level/peak
' decay behaviour; the form derives the external gain and divider resistor from these. Edits go
' into _behavedesign and the colour control, and Apply copies them into _behaviour and the colour
' tables that the preview gauges and the hex export use. The preview is fed by an MP3 player, a
' generated sine or a serial reader, each running through _equalizer and SetLevel. ConfigureLayout
' must run InitializeLayout, which sizes the tables before they are built. The _designdirty,
' _designchanged and _bullshit flags decide which Apply and Save buttons are enabled.
Option Explicit On
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices

Public Class frmFrontend
#Region "Constants"
    Private Const Title As String = "Audio Spectrum Analyzer - FrontendDesigner ©2019 by jdoe"
    Private Const dBuZero As Double = 0.7746    '= sqrt(1mW*600Ω)
    Private Const dBVZero As Double = 1.0       ' = sqrt(1mW*1000Ω)
    ''' <summary>
    ''' Supply voltage: the full-scale check keeps peak-to-peak input between 0.11 and 0.9 of it,
    ''' and ShowExtGain derives the divider ratio from it.
    ''' </summary>
    Private Const Vcc As Double = 5.0
    ''' <summary>
    ''' Fixed gain that ShowExtGain assumes sits after the external divider: ratio = Vcc / (IntGain
    ''' * Vpp).
    ''' </summary>
    Private Const IntGain As Double = 10.0
    Private Const Samplerate As Double = 38461.53846153846
    ''' <summary>
    ''' Load resistance used by ShowExtGain for the divider: Rg = load * ratio / (1 - ratio).
    ''' </summary>
    Private Const VoltageDividerLoad As Double = 5000.0
#End Region

#Region "Types"
    ''' <summary>
    ''' Behaviour values for the display filter, where -1 disables a feature (see tooltips);
    ''' Behaviour_Leave keeps entered values within -1..127.
    ''' </summary>
    Private Class Config
        Public LevelDecay As SByte
        Public PeakHold As SByte
        Public PeakDecay As SByte
        Public Flags As CfgFlags

        ''' <summary>
        ''' Both fields share offset 0, so writing the SByte and reading the Byte reinterprets the
        ''' same bits: -1 comes back as 255 and 127 as 127.
        ''' </summary>
        <StructLayout(LayoutKind.Explicit)> Private Structure ByteConverter
            <FieldOffset(0)> Public ByteValue As Byte
            <FieldOffset(0)> Public SByteValue As SByte
            Public Function ToByte(ByVal SByteValue As SByte) As Byte
                Me.SByteValue = SByteValue
                Return ByteValue
            End Function
        End Structure

        ''' <summary>
        ''' Byte order here is LevelDecay, PeakHold, PeakDecay, Flags, which differs from the
        ''' settings file, where PeakDecay precedes PeakHold.
        ''' </summary>
        Public Function AsByteArray() As Byte()
            Dim ByteArray(0 To 3) As Byte
            Dim ByteConverter As New ByteConverter
            ByteArray(0) = ByteConverter.ToByte(LevelDecay)
            ByteArray(1) = ByteConverter.ToByte(PeakHold)
            ByteArray(2) = ByteConverter.ToByte(PeakDecay)
            ByteArray(3) = Flags
            Return ByteArray
        End Function

        ''' <summary>
        ''' All fields are value types, so the copy is independent; this keeps the edited design and
        ''' the applied behaviour from affecting each other.
        ''' </summary>
        Public Function Clone() As Config
            Dim NewConfig As New Config
            NewConfig.LevelDecay = Me.LevelDecay
            NewConfig.PeakHold = Me.PeakHold
            NewConfig.PeakDecay = Me.PeakDecay
            NewConfig.Flags = Me.Flags
            Return NewConfig
        End Function

        ''' <summary>
        ''' Default is all features off (-1) with no flags.
        ''' </summary>
        Public Sub New()
            LevelDecay = -1
            PeakHold = -1
            PeakDecay = -1
        End Sub
        ''' <summary>
        ''' Parameter order is LevelDecay, PeakDecay, PeakHold, matching the order in which Settings
        ''' writes and reads them, so the positional call in LoadFromStream lines up.
        ''' </summary>
        Public Sub New(LevelDecay As SByte, PeakDecay As SByte, PeakHold As SByte, Flags As CfgFlags)
            Me.LevelDecay = LevelDecay
            Me.PeakHold = PeakHold
            Me.PeakDecay = PeakDecay
            Me.Flags = Flags
        End Sub
    End Class

    Private Class Settings
        Public Magic As UInt32
        Public BinLEDs As Byte
        Public NumBins As Byte
        Public Map() As Color
        Public Dependency As Dependency
        Public Rsvd0 As Byte
        Public Flags As SettingFlags
        Public UnitIndex As Byte
        Public Peak() As Color
        Public Config As Config
        Public FullScale As Double

        ''' <summary>
        ''' Binary layout: UInt32 magic, BinLEDs, NumBins, three RGB bytes per LED, dependency,
        ''' reserved byte, flags, unit index, peak RGB bytes per LED only when Dependency is None,
        ''' three SBytes, a flags byte and a Double full scale. Disposing the BinaryWriter also
        ''' closes the caller's stream.
        ''' </summary>
        Public Sub SaveToStream(ByVal Stream As Stream)
            Dim Writer As New BinaryWriter(Stream)
            Try
                Writer.Write(Magic)
                Writer.Write(BinLEDs)
                Writer.Write(NumBins)
                ' Map must hold at least BinLEDs entries; only that many are written.
                For LEDIndex As Integer = 0 To BinLEDs - 1
                    Dim MapColor As Color = Map(LEDIndex)
                    Writer.Write(MapColor.R)
                    Writer.Write(MapColor.G)
                    Writer.Write(MapColor.B)
                Next
                Writer.Write(CByte(Me.Dependency))
                Writer.Write(Rsvd0)
                Writer.Write(Me.Flags)
                Writer.Write(UnitIndex)
                ' Peak colours are stored only for Dependency.None; LoadFromStream applies the
                ' same test before reading them, so both sides agree on the record length.
                If Me.Dependency = Dependency.None Then
                    For LEDIndex As Integer = 0 To BinLEDs - 1
                        Dim PeakColor As Color = Peak(LEDIndex)
                        Writer.Write(PeakColor.R)
                        Writer.Write(PeakColor.G)
                        Writer.Write(PeakColor.B)
                    Next
                End If
                ' PeakDecay is written before PeakHold, the order the Config constructor expects
                ' on load.
                Writer.Write(Me.Config.LevelDecay)
                Writer.Write(Me.Config.PeakDecay)
                Writer.Write(Me.Config.PeakHold)
                Writer.Write(Me.Config.Flags)
                Writer.Write(FullScale)
            Finally
                Writer.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Reads the layout written by SaveToStream. A plain Exception is thrown for a wrong magic,
        ''' a BinLEDs value outside 1..8, or trailing bytes; a short file fails inside BinaryReader.
        ''' LoadFromFile catches all of these. Disposing the reader closes the stream.
        ''' </summary>
        Public Sub LoadFromStream(Stream As Stream)
            Dim Reader As New BinaryReader(Stream)
            Try
                ' Magic was preset by the constructor, so the file's first four bytes must equal
                ' it.
                If Magic <> Reader.ReadUInt32 Then
                    Throw New Exception
                Else
                    BinLEDs = Reader.ReadByte
                    NumBins = Reader.ReadByte
                    ' BinLEDs is a Byte, so the lower test only catches 0; the upper bound of 8
                    ' keeps the 1 << BinLEDs level table at 256 entries or fewer.
                    If BinLEDs <= 0 OrElse BinLEDs > 8 Then
                        Throw New Exception
                    Else
                        ReDim Me.Map(0 To BinLEDs - 1)
                        For LEDIndex As Integer = 0 To BinLEDs - 1
                            Dim MapColor As Color
                            ' Arguments are evaluated left to right, so the bytes are read in the
                            ' R, G, B order they were written; alpha becomes 255.
                            MapColor = Color.FromArgb(Reader.ReadByte, Reader.ReadByte, Reader.ReadByte)
                            Me.Map(LEDIndex) = MapColor
                        Next
                        Dependency = Reader.ReadByte
                        Rsvd0 = Reader.ReadByte
                        Flags = Reader.ReadByte
                        UnitIndex = Reader.ReadByte
                        If Dependency = Dependency.None Then
                            ReDim Me.Peak(0 To BinLEDs - 1)
                            For LEDIndex As Integer = 0 To BinLEDs - 1
                                Dim PeakColor As Color
                                PeakColor = Color.FromArgb(Reader.ReadByte, Reader.ReadByte, Reader.ReadByte)
                                Me.Peak(LEDIndex) = PeakColor
                            Next
                        End If
                        ' Positional reads map to LevelDecay, PeakDecay, PeakHold, then the flags
                        ' byte.
                        Me.Config = New Config(Reader.ReadSByte, Reader.ReadSByte, Reader.ReadSByte, Reader.ReadByte)
                        FullScale = Reader.ReadDouble
                        ' The record length depends on BinLEDs and Dependency, so any bytes left
                        ' over mean the file does not match this layout.
                        If Reader.BaseStream.Position <> Reader.BaseStream.Length Then
                            Throw New Exception
                        End If
                    End If
                End If
            Finally
                Reader.Dispose()
            End Try
        End Sub

        Public Sub New()
            ' Every new instance carries this magic, both for writing and as the expected value
            ' when reading.
            Me.Magic = &H31534441UI
        End Sub
    End Class

    ''' <summary>
    ''' Stored in the settings file; it is also mirrored by the RS232 checkbox, which picks the 0 or
    ''' 1 suffix of the embedded hex resource.
    ''' </summary>
    <FlagsAttribute()> Private Enum SettingFlags As Byte
        None = 0
        RS232Levels = 1
    End Enum

    ''' <summary>
    ''' Flag bits 6 and 7 share the behaviour flags byte that goes into the settings file and the
    ''' hex image.
    ''' </summary>
    <FlagsAttribute()> Private Enum CfgFlags As Byte
        None = 0
        PeakBand = 64
        StickyPeaks = 128
    End Enum

    ''' <summary>
    ''' One bit per input field that holds invalid content; while any bit is set, EnableUseButtons
    ''' disables Apply and all Save buttons.
    ''' </summary>
    <FlagsAttribute()> Private Enum BullshitFlag As Integer
        None = 0
        LevelDecay = 1
        PeakDecay = 2
        PeakHold = 4
        FullScale = 8
    End Enum

    ''' <summary>
    ''' Selects which source feeds the preview; None means idle, with all layout and load controls
    ''' enabled.
    ''' </summary>
    Private Enum PreviewAction
        None = 0
        Music = 1
        Fixed = 2
        Sweep = 3
        Port = 4
    End Enum
#End Region

#Region "Variables"
    ''' <summary>
    ''' A fixed en-US format makes '.' the decimal point for both parsing and display, regardless of
    ''' the system culture.
    ''' </summary>
    Private Shared NFI As NumberFormatInfo = New CultureInfo("en-US").NumberFormat
    Private Shared Neutral As Color = Color.FromKnownColor(KnownColor.Window)
    Private Shared Bullshit As Color = Color.Tomato
    ''' <summary>
    ''' Indexed directly by the reader state number, so states must stay within 0..5.
    ''' </summary>
    Private Shared StateColors() As Color = {Color.FromKnownColor(KnownColor.Control), Color.Orange, Color.Yellow, Color.Green, Color.Magenta, Color.Red}

    ''' <summary>
    ''' LEDs per bin (7 or 8) and number of bins (10 or 11) of the current layout.
    ''' </summary>
    Private _binleds As Integer
    Private _bins As Integer
    Private _el As EqualizerLayout
    ''' <summary>
    ''' Full-scale level as an RMS voltage; 1.259 V is 20*log10(1.259) ≈ 2 dBV.
    ''' </summary>
    Private _fslveff As Double = 1.259
    Private _unit As String = "dBV"
    ''' <summary>
    ''' Planar level-to-colour table of 3 * 2^_binleds bytes: a G plane, then an R plane, then a B
    ''' plane, each indexed by level value.
    ''' </summary>
    Private _leveltable() As Byte
    ''' <summary>
    ''' Peak colour per LED, interleaved as G, R, B bytes.
    ''' </summary>
    Private _peaktable() As Byte
    ''' <summary>
    ''' Magnitudes collected from BinDone events, in equalizer bin order, until RunCompleted
    ''' consumes them.
    ''' </summary>
    Private _newlevels() As Byte
    ''' <summary>
    ''' _behavedesign holds the values being edited; _behaviour is the applied copy that drives the
    ''' preview, the saved file and the hex export.
    ''' </summary>
    Private _behavedesign As New Config
    Private _behaviour As New Config
    ''' <summary>
    ''' Per-bin preview state: current level, level decay countdown, peak LED index, peak hold
    ''' countdown and peak decay countdown; -1 in a countdown means inactive.
    ''' </summary>
    Private _levels() As Byte
    Private _leveldecays() As SByte
    Private _peakindices() As SByte
    Private _peakholds() As SByte
    Private _peakdecays() As SByte
    Private _action As PreviewAction
    ''' <summary>
    ''' Sine generator frequency, running phase in radians (0 means restart timing) and the tick
    ''' count of the previous generation.
    ''' </summary>
    Private _fsin As Double
    Private _tsin As Double
    Private _lstticks As Integer
    Private _filename As String
    Private _bullshit As BullshitFlag
    ''' <summary>
    ''' _designdirty means edits are not applied yet; _designchanged means the applied state differs
    ''' from the saved file.
    ''' </summary>
    Private _designdirty As Boolean
    Private _designchanged As Boolean

    ''' <summary>
    ''' Name and text of the box that last got focus, compared on Leave to detect a real edit.
    ''' </summary>
    Private _editname As String
    Private _edittext As String
#End Region

#Region "Construction"
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
    End Sub
#End Region

#Region "Conversions"
    ''' <summary>
    ''' Converts a sine's peak-to-peak voltage to RMS: 2.828 Vpp gives 1.0 V.
    ''' </summary>
    Private Shared Function FromVpp(Vpp As Double) As Double
        Return Vpp / (2 * Math.Sqrt(2))
    End Function

    ''' <summary>
    ''' 0 dBu gives 0.7746 V; +6 dBu gives about 1.545 V.
    ''' </summary>
    Private Shared Function FromdBu(dBu As Double) As Double
        Return dBuZero * 10 ^ (dBu / 20)
    End Function

    ''' <summary>
    ''' 2 dBV gives 10^0.1 ≈ 1.259 V.
    ''' </summary>
    Private Shared Function FromdBV(dBV As Double) As Double
        Return dBVZero * 10 ^ (dBV / 20)
    End Function

    Private Shared Function ToVpp(Veff As Double) As Double
        Return 2 * Math.Sqrt(2) * Veff
    End Function

    ''' <summary>
    ''' Inverse of FromdBu; a level of 0 V yields negative infinity.
    ''' </summary>
    Private Shared Function TodBu(Veff As Double) As Double
        Return 20 * Math.Log(Veff / dBuZero, 10)
    End Function

    Private Shared Function TodBV(Veff As Double) As Double
        Return 20 * Math.Log(Veff / dBVZero, 10)
    End Function
#End Region

#Region "Properties"
    Private WithEvents _equalizer As Equalizer
#End Region

#Region "Subs / Functions"
    Private Sub UpdateTitle()
        If _filename = "" Then
            Me.Text = Title
        Else
            Me.Text = Title & " [" & Path.GetFileNameWithoutExtension(_filename) & "]"
        End If
    End Sub

    ''' <summary>
    ''' Refreshes tooltips and back colours of the three behaviour boxes from _bullshit and
    ''' _behavedesign. PeakHold is only coloured when PeakDecay is valid and not -1; in the other
    ''' branches only its tooltip is cleared.
    ''' </summary>
    Private Sub UpdateBehaviourStuff()
        If _bullshit And BullshitFlag.LevelDecay Then
            ttAll.SetToolTip(tbLevelDecay, "Invalid number or number out of valid range")
            tbLevelDecay.BackColor = Bullshit
        Else
            If _behavedesign.LevelDecay = -1 Then
                ttAll.SetToolTip(tbLevelDecay, "A value of -1 will show unfiltered measure values")
            Else
                ttAll.SetToolTip(tbLevelDecay, Nothing)
            End If
            tbLevelDecay.BackColor = Neutral
        End If

        If _bullshit And BullshitFlag.PeakDecay Then
            ttAll.SetToolTip(tbPeakDecay, "Invalid number or number out of valid range")
            tbPeakDecay.BackColor = Bullshit
            ttAll.SetToolTip(tbPeakHold, Nothing)
        Else
            If _behavedesign.PeakDecay = -1 Then
                ttAll.SetToolTip(tbPeakDecay, "A value of -1 disables peakhold functionality")
                tbPeakDecay.BackColor = Neutral
                ttAll.SetToolTip(tbPeakHold, Nothing)
            Else
                ttAll.SetToolTip(tbPeakDecay, Nothing)
                tbPeakDecay.BackColor = Neutral
                If _bullshit And BullshitFlag.PeakHold Then
                    ttAll.SetToolTip(tbPeakHold, "Invalid number or number out of valid range")
                    tbPeakHold.BackColor = Bullshit
                Else
                    If _behavedesign.PeakHold = -1 Then
                        ttAll.SetToolTip(tbPeakHold, "A value of -1 disables peakhold functionality")
                        tbPeakHold.BackColor = Neutral
                    Else
                        ttAll.SetToolTip(tbPeakHold, Nothing)
                        tbPeakHold.BackColor = Neutral
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub AddBullshit(Bullshit As BullshitFlag)
        _bullshit = _bullshit Or Bullshit
    End Sub

    Private Sub RemoveBullshit(Bullshit As BullshitFlag)
        _bullshit = _bullshit And Not Bullshit
    End Sub

    ''' <summary>
    ''' The strings must match the designer names of the text boxes; any other name sets no flag.
    ''' </summary>
    Private Sub AddBehaviourBullshit(Item As String)
        Select Case Item
            Case "tbLevelDecay"
                AddBullshit(BullshitFlag.LevelDecay)
            Case "tbPeakHold"
                AddBullshit(BullshitFlag.PeakHold)
            Case "tbPeakDecay"
                AddBullshit(BullshitFlag.PeakDecay)
        End Select
    End Sub

    ''' <summary>
    ''' Any invalid field disables everything. Unapplied edits allow only Apply, so a save can never
    ''' hold a _behaviour that differs from what is shown. Once applied, Save needs a known file
    ''' name, while Save As and Save Hex stay available.
    ''' </summary>
    Private Sub EnableUseButtons()
        If _bullshit = BullshitFlag.None Then
            If _designdirty Then
                btnApply.Enabled = True
                btnSave.Enabled = False
                btnSaveAs.Enabled = False
                btnSaveHex.Enabled = False
            Else
                If _designchanged Then
                    btnApply.Enabled = False
                    btnSave.Enabled = _filename <> ""
                    btnSaveAs.Enabled = True
                    btnSaveHex.Enabled = True
                Else
                    btnApply.Enabled = False
                    btnSave.Enabled = False
                    btnSaveAs.Enabled = True
                    btnSaveHex.Enabled = True
                End If
            End If
        Else
            btnApply.Enabled = False
            btnSave.Enabled = False
            btnSaveAs.Enabled = False
            btnSaveHex.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' OpenOrCreate followed by SetLength(0) truncates an older, longer file; otherwise stale
    ''' trailing bytes would make LoadFromStream reject it. The inner handler reports write errors
    ''' and the outer one open errors; on failure _designchanged stays set.
    ''' </summary>
    Private Sub SaveToFile(Filename As String)
        Try
            Dim Stream As New FileStream(Filename, FileMode.OpenOrCreate, FileAccess.Write, FileShare.None)
            Try
                Stream.SetLength(0)
                SaveToStream(Stream)
                _designchanged = False
                _filename = Filename
                UpdateTitle()
            Catch
                MsgBox("Couldn't write file", MsgBoxStyle.Critical, "Save settings")
            End Try
        Catch
            MsgBox("Couldn't open file", MsgBoxStyle.Critical, "Save settings")
        End Try
        EnableUseButtons()
    End Sub

    ''' <summary>
    ''' Saves the applied _behaviour rather than _behavedesign, together with the current colours,
    ''' RS232 flag, unit index and full scale. Only the first _binleds entries of each colour array
    ''' are filled and written.
    ''' </summary>
    Private Sub SaveToStream(Stream As Stream)
        Dim Settings As New Settings
        Settings.BinLEDs = _binleds
        Settings.NumBins = _bins
        Settings.Dependency = cdColors.Dependency
        Dim Map(0 To _binleds) As Color
        Dim Peak(0 To _binleds) As Color
        For LEDIndex As Integer = 0 To _binleds - 1
            Map(LEDIndex) = cdColors(LEDIndex)
        Next
        Settings.Map = Map
        For LEDIndex As Integer = 0 To _binleds - 1
            Peak(LEDIndex) = cdColors.PeakColor(LEDIndex)
        Next
        Settings.Peak = Peak
        Settings.Config = _behaviour.Clone
        If cbRS232.Checked Then
            Settings.Flags = SettingFlags.RS232Levels
        Else
            Settings.Flags = SettingFlags.None
        End If
        Settings.UnitIndex = cbUnit.SelectedIndex
        Settings.FullScale = _fslveff
        Settings.SaveToStream(Stream)
    End Sub

    ''' <summary>
    ''' _filename is cleared first, so a failed read leaves the form with no file name and Save
    ''' disabled. On success the invalid-field flags are cleared because ConfigureLayout rewrites
    ''' every field.
    ''' </summary>
    Private Sub LoadFromFile(Filename As String)
        Try
            Dim Stream As New FileStream(Filename, FileMode.Open, FileAccess.Read, FileShare.Read)
            Try
                _filename = Nothing
                LoadFromStream(Stream)
                _filename = Filename
                _bullshit = BullshitFlag.None
                tbFSL.BackColor = Neutral
                EnableUseButtons()
                UpdateTitle()
            Catch
                MsgBox("Couldn't read file", MsgBoxStyle.Critical, "Load settings")
            End Try
        Catch
            MsgBox("Couldn't open file", MsgBoxStyle.Critical, "Load settings")
        End Try
    End Sub

    Private Sub LoadFromStream(Stream As Stream)
        Dim Settings As New Settings
        Settings.LoadFromStream(Stream)
        ConfigureLayout(Settings)
    End Sub

    ''' <summary>
    ''' Scales red and green to 90 % and leaves blue unchanged; for example, 200 becomes 180.
    ''' </summary>
    Private Function WeightedColor(Raw As Color) As Color
        Return Color.FromArgb(CByte(Raw.R * 0.9), CByte(Raw.G * 0.9), CByte(Raw.B * 1.0))
    End Function
    ''' <summary>
    ''' Maps 0..255 onto 64..255: 0 gives 64, 128 gives 96 + 64 = 160, and 255 gives 255.
    ''' </summary>
    Private Function Spread(Component As Integer) As Integer
        Return CInt(191 * Component / 255.0) + 64
    End Function

    ''' <summary>
    ''' Compresses brightness. The spread colour's length L2 is compared with white's length L1
    ''' (442), the ratio is raised to the 4th power, and the weighted colour is scaled by L3/L2.
    ''' White becomes weighted (229,229,255), spread (236,236,255), L2 = 420, L3 = 360, f ≈ 0.857,
    ''' giving about (196,196,219); black stays black.
    ''' </summary>
    Private Function GammaCorrected(Raw As Color) As Color
        Dim Weighted As Color = WeightedColor(Raw)
        Dim r, g, b As Integer
        r = Spread(Weighted.R)
        g = Spread(Weighted.G)
        b = Spread(Weighted.B)

        Dim L1 As Integer = CInt(Math.Sqrt(255 * 255 * 3))
        Dim L2 As Integer = CInt(Math.Sqrt(r * r + g * g + b * b))

        If L2 = 0 Then
            Return Color.FromArgb(0, 0, 0)
        End If

        Dim L3 As Integer = ((L2 / L1) ^ 4) * L1
        Dim f As Double = L3 / L2
        Return Color.FromArgb(Weighted.R * f, Weighted.G * f, Weighted.B * f)
    End Function

    ''' <summary>
    ''' Gamma-corrects a GRB table in either form. With CStride 1, colours are interleaved and vs =
    ''' 3; with CStride equal to the plane size, the table is planar and vs = 1. With 256-entry
    ''' planes, colour 5 reads G at 5, R at 261 and B at 517. Corrected values go back to the same
    ''' positions in a new array.
    ''' </summary>
    Private Function MapColorTable(Table() As Byte, CStride As Integer) As Byte()
        Dim Result(0 To Table.Length - 1) As Byte
        MapColorTable = Result
        Dim nc As Integer = Table.Length \ 3
        Dim vs As Integer
        If CStride = 1 Then
            vs = 3
        Else
            vs = 1
        End If
        For ci As Integer = 0 To nc - 1
            Dim base As Integer = ci * vs
            Dim RawColor As Color = GammaCorrected(Color.FromArgb(Table(base + CStride * 1), Table(base + CStride * 0), Table(base + CStride * 2)))
            Result(base + CStride * 1) = RawColor.R
            Result(base + CStride * 0) = RawColor.G
            Result(base + CStride * 2) = RawColor.B
        Next
    End Function

    ''' <summary>
    ''' Linear blend: a weight of 1 returns Bottom, 0 returns Top, and 0.5 gives the midpoint of
    ''' each channel.
    ''' </summary>
    Private Function GradientColor(BottomWeight As Double, Bottom As Color, Top As Color) As Color
        Dim r, g, b As Integer
        r = CInt((BottomWeight * Bottom.R) + ((1 - BottomWeight) * Top.R))
        g = CInt((BottomWeight * Bottom.G) + ((1 - BottomWeight) * Top.G))
        b = CInt((BottomWeight * Bottom.B) + ((1 - BottomWeight) * Top.B))
        Return Color.FromArgb(255, r, g, b)
    End Function

    ''' <summary>
    ''' Fills the level entries Bottom..Top that light LED LEDIndex, fading from black toward the
    ''' LED colour. For LED 2 the levels are 4..7 with weights 0.25, 0.5, 0.75 and 1, so level 7
    ''' gets the full colour.
    ''' </summary>
    Private Sub CreateLEDEntries(LEDIndex As Integer, Bottom As Integer, Top As Integer, LvlColTabSize As Integer)
        For LevelIndex As Integer = Bottom To Top
            Dim BottomWeight As Double = (LevelIndex - Bottom + 1) / (Top - Bottom + 1)
            Dim LevelColor As Color = GradientColor(BottomWeight, cdColors(LEDIndex), Color.Black)
            _leveltable(LevelIndex) = LevelColor.G
            _leveltable(LevelIndex + LvlColTabSize) = LevelColor.R
            _leveltable(LevelIndex + 2 * LvlColTabSize) = LevelColor.B
        Next
        ' Peak entries are interleaved, three bytes per LED.
        Dim base As Integer = 3 * LEDIndex
        Dim PeakColor As Color = cdColors.PeakColor(LEDIndex)
        _peaktable(base) = PeakColor.G
        _peaktable(base + 1) = PeakColor.R
        _peaktable(base + 2) = PeakColor.B
    End Sub

    ''' <summary>
    ''' A level is a bit mask whose highest set bit picks the LED, so LED i owns the levels
    ''' 2^i..2^(i+1)-1. Entry 0 is never written and stays black. _leveltable and _peaktable must
    ''' already be sized by InitializeLayout.
    ''' </summary>
    Private Sub CreateTables()
        Dim LvlColTabSize As Integer = 1 << _binleds
        For LEDIndex As Integer = 0 To _binleds - 1
            Dim Bottom As Integer = 1 << LEDIndex
            Dim Top As Integer = (1 << (LEDIndex + 1)) - 1
            CreateLEDEntries(LEDIndex, Bottom, Top, LvlColTabSize)
        Next
    End Sub

    ''' <summary>
    ''' 440 gives "440 Hz"; 1500 gives "1.5 kHz".
    ''' </summary>
    Private Function FormatFrequency(Frequency As Double) As String
        If Frequency < 1000 Then
            Return Frequency.ToString("0.# Hz", NFI)
        Else
            Return (Frequency / 1000).ToString("0.# kHz", NFI)
        End If
    End Function

    ''' <summary>
    ''' Columns run in reverse bin order: column 0 labels the last bin of the layout.
    ''' </summary>
    Private Sub ShowFrequencies()
        For BinIndex As Integer = 0 To _el.BinCount - 1
            Dim ctrl As Control = tlpPreview.GetControlFromPosition(BinIndex, 1)
            Dim Frequency As Double = _el.BinProperties(_el.BinCount - BinIndex - 1).CenterFrequency
            ctrl.Text = FormatFrequency(Frequency)
        Next
    End Sub

    Private Function FormatLevel(Level As Double) As String
        Select Case _unit
            Case "dBu", "dBV"
                Return Level.ToString("0", NFI)
            Case Else      ' Veff, Vpp
                Return Level.ToString("0.00", NFI)
        End Select
    End Function

    ''' <summary>
    ''' Reads the unit from the combo box, then labels each LED with the full scale halved once per
    ''' LED step, i.e. 6 dB apart. At 1.259 V in dBV the labels read 2, -4, -10 and so on, matching
    ''' the one-bit-per-LED level mask.
    ''' </summary>
    Private Sub ShowLevels()
        _unit = cbUnit.Items(cbUnit.SelectedIndex)
        labUnit.Text = _unit
        Select Case _unit
            Case "dBu"
                tbFSL.Text = FormatLevel(TodBu(_fslveff))
            Case "dBV"
                tbFSL.Text = FormatLevel(TodBV(_fslveff))
            Case "Vpp"
                tbFSL.Text = FormatLevel(ToVpp(_fslveff))
            Case "Veff"
                tbFSL.Text = FormatLevel(_fslveff)
        End Select
        Dim Level As Double = _fslveff
        For LEDIndex As Integer = 0 To _binleds - 1
            Select Case _unit
                Case "dBu"
                    cdColors.LevelText(LEDIndex) = FormatLevel(TodBu(Level)) & " " & _unit
                Case "dBV"
                    cdColors.LevelText(LEDIndex) = FormatLevel(TodBV(Level)) & " " & _unit
                Case "Vpp"
                    cdColors.LevelText(LEDIndex) = FormatLevel(ToVpp(Level)) & " V"
                Case "Veff"
                    cdColors.LevelText(LEDIndex) = FormatLevel(Level) & " V"
            End Select
            Level /= 2
        Next
    End Sub

    ''' <summary>
    ''' With the default 1.259 V: Vpp = 3.561, ratio = 5 / 35.61 = 0.140, gain ≈ -17 dB, Rg = 5000 *
    ''' 0.140 / 0.860 ≈ 817 Ω. The full-scale range check keeps the ratio at or below 1 / 1.1, so
    ''' the denominator stays positive.
    ''' </summary>
    Private Sub ShowExtGain()
        Dim Vpp As Double = ToVpp(_fslveff) ' Unit independent voltage range
        Dim VdVpp As Double = Vcc / (IntGain * Vpp) ' Voltage after external divider
        Dim ExtGain As Double = 20 * Math.Log(VdVpp, 10) ' Required gain of adapter
        tbExtGain.Text = ExtGain.ToString("0.#", NFI)
        Dim Rg As Double = VoltageDividerLoad * VdVpp / (1 - VdVpp)
        Dim RgFormatter As New UserFriendlyFormat("Ω")
        tbRg.Text = RgFormatter.ValueStr(Rg)
        labRg.Text = RgFormatter.UnitStr(Rg)
    End Sub

    ''' <summary>
    ''' Returns the index of the highest set bit, or -1 for zero; 44 (binary 101100) gives 5.
    ''' </summary>
    Private Function Peak(Level As Byte) As SByte
        If Level = 0 Then
            Return -1
        Else
            Dim mask As Byte = &H80
            Dim index As SByte = 7
            While (Level And mask) = 0
                mask = mask >> 1
                index -= 1
            End While
            Return index
        End If
    End Function

    ''' <summary>
    ''' Runs one decay frame. A positive countdown is decremented. At 0, the peak drops one LED and
    ''' the countdown restarts, but only while the peak is above the floor (LED 0 when sticky,
    ''' otherwise -1) and above the LED of the current level. If the level still reaches the peak,
    ''' the countdown stays 0 so the check repeats next frame. At the floor, decay stops with -1.
    ''' </summary>
    Private Sub HandlePeakDecay(Index As Integer)
        If _peakdecays(Index) > 0 Then
            _peakdecays(Index) -= 1
        Else
            If _peakdecays(Index) = 0 Then
                Dim CurIndex As SByte = Peak(_levels(Index))
                Dim MinIndex As SByte
                If _behaviour.Flags And CfgFlags.StickyPeaks Then
                    MinIndex = 0
                Else
                    MinIndex = -1
                End If
                If _peakindices(Index) > MinIndex Then
                    If _peakindices(Index) > CurIndex Then
                        _peakindices(Index) -= 1
                        _peakdecays(Index) = _behaviour.PeakDecay
                    Else
                        _peakdecays(Index) = 0
                    End If
                Else
                    _peakdecays(Index) = -1
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only acts when peaks are enabled. Without a hold time the peak decays directly. With one,
    ''' the hold counts down; when it hits 0 the decay countdown is loaded and one decay step runs
    ''' in the same frame, and with the hold at -1 the decay continues.
    ''' </summary>
    Private Sub HandlePeakHold(Index As Integer)
        If _behaviour.PeakDecay >= 0 Then
            If _behaviour.PeakHold >= 0 Then
                If _peakholds(Index) > 0 Then
                    _peakholds(Index) -= 1
                Else
                    If _peakholds(Index) = 0 Then
                        _peakholds(Index) = -1
                        _peakdecays(Index) = _behaviour.PeakDecay
                        HandlePeakDecay(Index)
                    Else
                        HandlePeakDecay(Index)
                    End If
                End If
            Else
                HandlePeakDecay(Index)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Updates one bin for one frame. A new level at or above the stored level is taken at once and
    ''' restarts level decay and the peak. A lower level is either taken directly (LevelDecay -1) or
    ''' held for a while and then halved. With LevelDecay 2, a level of 64 followed by silence stays
    ''' for two frames and drops to 32 on the third.
    ''' </summary>
    Private Sub SetLevel(Index As Integer, EG As EqualizerGauge, NewLevel As Byte)
        If NewLevel >= _levels(Index) Then
            _levels(Index) = NewLevel
            If NewLevel > 0 Then
                _leveldecays(Index) = _behaviour.LevelDecay
                If _behaviour.PeakDecay >= 0 Then
                    Dim PeakLED As SByte = Peak(NewLevel)
                    If PeakLED >= _peakindices(Index) Then
                        If PeakLED >= 0 Then
                            _peakindices(Index) = PeakLED
                            ' A sticky peak sitting on LED 0 gets neither a hold nor a decay, so
                            ' it stays there.
                            If (_behaviour.Flags And CfgFlags.StickyPeaks) And PeakLED = 0 Then
                                _peakholds(Index) = -1
                                _peakdecays(Index) = -1
                            Else
                                If _behaviour.PeakHold >= 0 Then
                                    _peakholds(Index) = _behaviour.PeakHold
                                    _peakdecays(Index) = -1
                                Else
                                    _peakholds(Index) = -1
                                    _peakdecays(Index) = _behaviour.PeakDecay
                                End If
                            End If
                        End If
                    Else
                        HandlePeakHold(Index)
                    End If
                End If
            Else
                ' A zero input equal to a zero stored level ends up here: level decay goes idle
                ' while the peak keeps ageing.
                _leveldecays(Index) = -1
                HandlePeakHold(Index)
            End If
        Else
            If _behaviour.LevelDecay >= 0 Then
                If _levels(Index) > 0 Then
                    If _leveldecays(Index) > 0 Then
                        _leveldecays(Index) -= 1
                    Else
                        If _leveldecays(Index) = 0 Then
                            ' Halving clears the highest bit, so the display drops by exactly one
                            ' LED.
                            _levels(Index) = _levels(Index) >> 1
                            If _levels(Index) > 0 Then
                                _leveldecays(Index) = _behaviour.LevelDecay
                            Else
                                _leveldecays(Index) = -1
                            End If
                        End If
                    End If
                End If
                HandlePeakHold(Index)
            Else
                _levels(Index) = NewLevel
                HandlePeakHold(Index)
            End If
        End If
        ' The gauge is updated on every call, including when nothing changed.
        EG.SetValueAndPeak(_levels(Index), _peakindices(Index))
    End Sub

    ''' <summary>
    ''' Makes the edited behaviour effective, resets the per-bin state, and hands the current tables
    ''' and the peak-band flag to every gauge in row 0.
    ''' </summary>
    Private Sub ApplyTables()
        ' Transfer actual to effective behaviour
        _behaviour = _behavedesign.Clone
        InitBehaviour()

        For BinIndex As Integer = 0 To _bins - 1
            Dim EqualizerGauge As EqualizerGauge = CType(tlpPreview.GetControlFromPosition(BinIndex, 0), EqualizerGauge)
            EqualizerGauge.SetMaps(_leveltable, _peaktable)
            EqualizerGauge.PeakBand = (_behaviour.Flags And CfgFlags.PeakBand)
        Next
    End Sub

    ''' <summary>
    ''' Each 10 trackbar steps is one octave above the last bin's centre frequency; a value of 25
    ''' gives 2^2.5 ≈ 5.66 times that frequency. The text box is updated as a side effect.
    ''' </summary>
    Private Function GetSweepFrequency() As Double
        Dim Frequency As Double
        Dim SweepInterval As Double = 2 ^ (trbSweep.Value / 10)
        Frequency = SweepInterval * _el.BinProperties(_el.BinCount - 1).CenterFrequency
        tbSweep.Text = FormatFrequency(Frequency)
        Return Frequency
    End Function

    Private Sub AbleFixed(Enabled As Boolean)
        For BinIndex As Integer = 0 To _el.BinCount - 1
            Dim ctrl As Control = tlpPreview.GetControlFromPosition(BinIndex, 1)
            ctrl.Enabled = Enabled
        Next
    End Sub

    ''' <summary>
    ''' Locks the controls that would conflict with the chosen source. Fixed leaves only the checked
    ''' band button enabled so a second click can stop it, and takes the frequency from the matching
    ''' bin (columns are reversed). Port starts no timer because data arrive from HWReader, which
    ''' stays enabled so it can be unchecked. None stops the timer, clears the preview and
    ''' re-enables everything.
    ''' </summary>
    Private Sub ChangeAction(NewAction As PreviewAction)
        _action = NewAction
        Select Case NewAction
            Case PreviewAction.Music
                rbSweep.Enabled = False
                AbleFixed(False)
                cbLayout.Enabled = False
                btnLoad.Enabled = False
                HWReader.Enabled = False
            Case PreviewAction.Fixed
                rbSweep.Enabled = False
                tpMP3.Enabled = False
                cbLayout.Enabled = False
                btnLoad.Enabled = False
                HWReader.Enabled = False
                For BinIndex As Integer = 0 To _el.BinCount - 1
                    Dim rb As RadioButton = tlpPreview.GetControlFromPosition(BinIndex, 1)
                    If rb.Checked Then
                        ' Phase 0 tells PlaySinus to restart its timing from the timer interval.
                        _tsin = 0
                        _fsin = _el.BinProperties(_el.BinCount - BinIndex - 1).CenterFrequency
                        tmrSignal.Start()
                    Else
                        tlpPreview.GetControlFromPosition(BinIndex, 1).Enabled = False
                    End If
                Next
            Case PreviewAction.Sweep
                tpMP3.Enabled = False
                AbleFixed(False)
                trbSweep.Enabled = True
                cbLayout.Enabled = False
                btnLoad.Enabled = False
                HWReader.Enabled = False
                _tsin = 0
                _fsin = GetSweepFrequency()
                tmrSignal.Start()
            Case PreviewAction.Port
                tpMP3.Enabled = False
                AbleFixed(False)
                rbSweep.Enabled = False
                trbSweep.Enabled = False
                cbLayout.Enabled = False
                btnLoad.Enabled = False
            Case Else
                tmrSignal.Stop()
                Silence()
                tpMP3.Enabled = True
                AbleFixed(True)
                rbSweep.Enabled = True
                trbSweep.Enabled = False
                cbLayout.Enabled = True
                btnLoad.Enabled = True
                HWReader.Enabled = True
        End Select
    End Sub

    ''' <summary>
    ''' Produces as many 8-bit samples as fit the elapsed time at the equalizer's root rate,
    ''' continuing the phase from the previous tick; 50 ms at 40000 samples/s gives 2000 samples.
    ''' The first tick after a start uses the timer interval because no previous tick count exists.
    ''' </summary>
    Private Sub PlaySinus()
        Dim TimeInterval As Integer
        If _tsin = 0 Then
            _lstticks = Environment.TickCount
            TimeInterval = tmrSignal.Interval
        Else
            Dim NowTicks As Integer = Environment.TickCount
            Try
                ' VB subtraction is overflow-checked, so a tick counter that wrapped past
                ' Int32.MaxValue throws, and the handler computes the wrapped difference instead.
                TimeInterval = NowTicks - _lstticks
            Catch ex As Exception
                TimeInterval = Int32.MaxValue - _lstticks + (NowTicks - Int32.MinValue) + 1
            End Try
            _lstticks = NowTicks
        End If
        Dim Nsamples As Integer = _el.RootSampleRate * TimeInterval / 1000
        Dim buff(0 To Nsamples - 1) As Byte
        Dim TwoPi As Double = 2 * Math.PI
        Dim dt As Double = _fsin * TwoPi / _el.RootSampleRate
        For sidx As Integer = 0 To Nsamples - 1
            ' Maps -1..1 onto 0..255 around 127.5; the Double is rounded when stored as a Byte.
            buff(sidx) = Math.Sin(_tsin) * 127.5 + 127.5
            _tsin += dt
            ' Keeping the phase within one period keeps the Double from growing without bound and
            ' losing precision.
            If _tsin > TwoPi Then
                _tsin -= TwoPi
            End If
        Next
        Play(buff)
    End Sub

    Private Sub Play(Buffer() As Byte)
        For Each v As Byte In Buffer
            _equalizer.Run(v)
        Next
    End Sub

    ''' <summary>
    ''' Both overloads size the array to _bins; the SByte form fills it with InitialValue (default
    ''' -1, meaning inactive) and the Byte form leaves zeros.
    ''' </summary>
    Private Sub InitBehaviourArray(ByRef Array() As SByte, Optional InitialValue As SByte = -1)
        ReDim Array(0 To _bins - 1)
        For index As Integer = 0 To _bins - 1
            Array(index) = InitialValue
        Next
    End Sub

    Private Sub InitBehaviourArray(ByRef Array() As Byte)
        ReDim Array(0 To _bins - 1)
    End Sub

    Private Sub InitBehaviourArrays()
        InitBehaviourArray(_levels)
        InitBehaviourArray(_leveldecays)
        ' With sticky peaks the peak index starts on LED 0 rather than -1, so the bottom peak LED
        ' is visible from the start.
        If _behaviour.Flags And CfgFlags.StickyPeaks Then
            InitBehaviourArray(_peakindices, 0)
        Else
            InitBehaviourArray(_peakindices)
        End If
        InitBehaviourArray(_peakholds)
        InitBehaviourArray(_peakdecays)
    End Sub

    Private Sub InitBehaviour()
        _behaviour = _behavedesign.Clone
        InitBehaviourArrays()
    End Sub

    ''' <summary>
    ''' The table holds one column per bin plus a narrow trailing column. Columns are removed and
    ''' inserted at the second-to-last position so the trailing one stays last. Handlers are
    ''' detached before disposal. New band buttons have AutoCheck off so sinusbtn_Click decides
    ''' their state. Each bin column gets 100/_bins percent.
    ''' </summary>
    Private Sub AdjustPreviewLayout()
        tlpPreview.SuspendLayout()

        While tlpPreview.ColumnCount > _bins + 1
            Dim ctrl As Control

            ctrl = tlpPreview.GetControlFromPosition(tlpPreview.ColumnCount - 2, 0)
            tlpPreview.Controls.Remove(ctrl)
            ctrl.Dispose()
            ctrl = tlpPreview.GetControlFromPosition(tlpPreview.ColumnCount - 2, 1)
            tlpPreview.Controls.Remove(ctrl)
            RemoveHandler CType(ctrl, RadioButton).Click, AddressOf sinusbtn_Click
            ctrl.Dispose()
            tlpPreview.ColumnStyles.RemoveAt(tlpPreview.ColumnCount - 2)
            tlpPreview.ColumnCount -= 1
        End While
        For BinIndex As Integer = 0 To tlpPreview.ColumnCount - 2
            tlpPreview.ColumnStyles(BinIndex).Width = 100 / _bins
        Next
        While tlpPreview.ColumnCount < _bins + 1
            Dim ctrl As Control
            tlpPreview.ColumnCount += 1
            tlpPreview.ColumnStyles.Insert(tlpPreview.ColumnCount - 2, New ColumnStyle(SizeType.Percent, 100 / _bins))
            ctrl = New EqualizerGauge With {.BackColor = Color.Black, .Dock = DockStyle.Fill}
            tlpPreview.Controls.Add(ctrl, tlpPreview.ColumnCount - 2, 0)
            ctrl = New RadioButton With {.Dock = DockStyle.Fill, .Appearance = Appearance.Button, .UseVisualStyleBackColor = True, .AutoCheck = False, .TextAlign = ContentAlignment.MiddleCenter}
            AddHandler CType(ctrl, RadioButton).Click, AddressOf sinusbtn_Click
            tlpPreview.Controls.Add(ctrl, tlpPreview.ColumnCount - 2, 1)
        End While
        tlpPreview.ColumnStyles(tlpPreview.ColumnCount - 1).Width = 1
        For CI As Integer = 0 To tlpPreview.ColumnCount - 1
            Dim EqualizerGauge As EqualizerGauge = CType(tlpPreview.GetControlFromPosition(CI, 0), EqualizerGauge)
            If Not EqualizerGauge Is Nothing Then
                EqualizerGauge.Margin = New Padding(0)
                EqualizerGauge.Orientation = Orientation.Vertical
                EqualizerGauge.NumGauges = _binleds
            End If
        Next

        tlpPreview.ResumeLayout()

        ' The sweep range is (bins - 1) octaves; the value is clamped before the maximum is
        ' lowered.
        Dim MaxFreq As Integer = (_bins - 1) * 10
        If trbSweep.Value > MaxFreq Then
            trbSweep.Value = MaxFreq
        End If
        trbSweep.Maximum = MaxFreq

    End Sub

    ''' <summary>
    ''' Order matters here. Arrays are sized before InitBehaviour and the table builders. The
    ''' columns must exist before ShowFrequencies, ApplyTables and InitPreview look them up.
    ''' _equalizer must be set before preview use. The dirty and changed flags are cleared, so
    ''' callers that treat a layout switch as a change set _designchanged afterwards.
    ''' </summary>
    Private Sub InitializeLayout()
        ShowLevels()
        ReDim _leveltable(0 To 3 * (1 << _binleds) - 1)
        ReDim _peaktable(0 To 3 * _binleds - 1)
        ReDim _newlevels(0 To _bins - 1)
        ReDim _levels(0 To _bins - 1)
        InitBehaviour()
        AdjustPreviewLayout()
        ShowFrequencies()
        GetSweepFrequency()
        _equalizer = Equalizer.GetInstance(_el)    ' The analyzer to be cloned
        CreateTables()
        ApplyTables()
        InitPreview()
        UpdateBehaviourStuff()
        _designdirty = False
        _designchanged = False
        EnableUseButtons()
        HWReader.NumBins = _bins
    End Sub

    ''' <summary>
    ''' Feeding 0 to every bin redraws each gauge with the reset level and peak state.
    ''' </summary>
    Private Sub InitPreview()
        For i As Integer = 0 To _el.BinCount - 1
            SetLevel(i, CType(tlpPreview.GetControlFromPosition(i, 0), EqualizerGauge), 0)
        Next
    End Sub

    Private Sub Silence()
        InitBehaviourArrays()
        InitPreview()
    End Sub

    ''' <summary>
    ''' The combo text "bins x LEDs" picks the LED count and an EqualizerLayout; _bins is then taken
    ''' from the layout's bin count rather than from the text.
    ''' </summary>
    Private Sub ConfigureLayout()
        Select Case CStr(cbLayout.Items(cbLayout.SelectedIndex))
            Case "10 x 7"
                _binleds = 7
                _el = New EqualizerLayout(Samplerate, 1 / 3, 20.0)
            Case "11 x 7"
                _binleds = 7
                _el = New EqualizerLayout(Samplerate, 1 / 3, 10.0)
            Case "10 x 8"
                _binleds = 8
                _el = New EqualizerLayout(Samplerate, 1 / 3, 20.0)
            Case "11 x 8"
                _binleds = 8
                _el = New EqualizerLayout(Samplerate, 1 / 3, 10.0)
        End Select
        cdColors.NumLevels = _binleds
        _bins = _el.BinCount
        InitializeLayout()
    End Sub

    ''' <summary>
    ''' Applies a loaded file only when its "bins x LEDs" text is in the layout list and its unit
    ''' index is in range; otherwise nothing changes. The combo boxes are disabled around their
    ''' programmatic selection so their change handlers skip. The loaded behaviour becomes effective
    ''' at once through InitializeLayout.
    ''' </summary>
    Private Sub ConfigureLayout(Settings As Settings)
        Dim LayoutString As String = Settings.NumBins.ToString() & " x " & Settings.BinLEDs.ToString
        Dim Index As Integer = cbLayout.Items.IndexOf(LayoutString)
        If Index >= 0 AndAlso Settings.UnitIndex < cbUnit.Items.Count Then
            cbLayout.Enabled = False
            cbLayout.SelectedIndex = Index
            cbLayout.Enabled = True
            _binleds = Settings.BinLEDs
            Select Case Settings.NumBins
                Case 11
                    _bins = 11
                    _el = New EqualizerLayout(Samplerate, 1 / 3, 10.0)
                Case 10
                    _bins = 10
                    _el = New EqualizerLayout(Samplerate, 1 / 3, 20.0)
            End Select
            ' NumLevels is set before the colours so the colour control has enough LED slots.
            cdColors.NumLevels = Settings.BinLEDs
            cdColors.Dependency = Settings.Dependency
            For LEDIndex As Integer = 0 To _binleds - 1
                cdColors(LEDIndex) = Settings.Map(LEDIndex)
            Next
            If Settings.Dependency = Dependency.None Then
                For LEDIndex As Integer = 0 To _binleds - 1
                    cdColors.PeakColor(LEDIndex) = Settings.Peak(LEDIndex)
                Next
            End If
            tbLevelDecay.Text = Settings.Config.LevelDecay.ToString
            tbPeakDecay.Text = Settings.Config.PeakDecay.ToString
            tbPeakHold.Text = Settings.Config.PeakHold.ToString
            cbSticky.Checked = (Settings.Config.Flags And CfgFlags.StickyPeaks)
            cbPeakBand.Checked = (Settings.Config.Flags And CfgFlags.PeakBand)
            tbLevelDecay.BackColor = Neutral
            tbPeakDecay.BackColor = Neutral
            tbPeakHold.BackColor = Neutral
            tbPeakHold.Enabled = True
            tbPeakHold.Enabled = Settings.Config.PeakDecay > -1
            cbSticky.Enabled = Settings.Config.PeakDecay > -1
            cbPeakBand.Enabled = Settings.Config.PeakDecay > -1
            _behavedesign = Settings.Config.Clone
            cbRS232.Checked = (Settings.Flags And SettingFlags.RS232Levels)
            cbUnit.Enabled = False
            cbUnit.SelectedIndex = Settings.UnitIndex
            cbUnit.Enabled = True
            ' Set before ShowExtGain and InitializeLayout, which both derive displays from it.
            _fslveff = Settings.FullScale

            ShowExtGain()
            InitializeLayout()
        End If
    End Sub

    ''' <summary>
    ''' An odd-length array gains one zero byte, so the next chunk address stays even: 21 peak bytes
    ''' for 7 LEDs become 22, while 24 for 8 LEDs are kept.
    ''' </summary>
    Private Function EvenPadded(Input() As Byte) As Byte()
        If Input Is Nothing Then
            Return Nothing
        Else
            If (Input.Length >> 1) << 1 = Input.Length Then
                Return Input
            Else
                Dim RetVal(0 To Input.Length) As Byte
                Buffer.BlockCopy(Input, 0, RetVal, 0, Input.Length)
                Return RetVal
            End If
        End If
    End Function

    ''' <summary>
    ''' Picks the embedded firmware resource named
    ''' "&lt;assembly&gt;.&lt;bins&gt;_&lt;leds&gt;_&lt;0|1&gt;.hex", then places three contiguous
    ''' chunks at a bin-dependent address: the gamma-corrected planar level table, the padded peak
    ''' table and the 4 behaviour bytes. For 11 × 8 these start at 0x1700, 0x1A00 and 0x1A18. The
    ''' tables come from the last Apply, as does _behaviour.
    ''' </summary>
    Private Sub SaveHexfile(Filename As String)
        Dim RS232Suffix As String
        If cbRS232.Checked Then
            RS232Suffix = "1"
        Else
            RS232Suffix = "0"
        End If
        Dim AsmBly As Assembly = Assembly.GetExecutingAssembly
        Dim PostFix As String = _bins.ToString & "_" & _binleds.ToString & "_" & RS232Suffix & ".hex"
        Dim ResourceName As String = AsmBly.GetName.Name & "." & PostFix
        Dim HexStream As Stream = AsmBly.GetManifestResourceStream(ResourceName)
        Dim Hexfile As New Hex(MemModel.Unknown)
        Hexfile.LoadFromStream(HexStream)
        Dim address As Integer
        Select Case _bins

            Case 10
                address = &H1300
            Case 11
                address = &H1700
        End Select

        Dim ChunkData As Byte()

        ChunkData = MapColorTable(_leveltable, 1 << _binleds)
        Hexfile.Add(New Chunk(0, address, ChunkData))
        address += ChunkData.Length

        ChunkData = EvenPadded(MapColorTable(_peaktable, 1))
        Hexfile.Add(New Chunk(0, address, ChunkData))
        address += ChunkData.Length

        Hexfile.Add(New Chunk(0, address, _behaviour.AsByteArray))

        Hexfile.Optimize()

        Hexfile.SaveToFile(Filename)

    End Sub
#End Region

#Region "Event Handlers"
    ''' <summary>
    ''' The Enabled test skips the programmatic selection made while loading a file. A unit change
    ''' needs no Apply, only a save.
    ''' </summary>
    Private Sub cbUnit_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbUnit.SelectedIndexChanged
        If cbUnit.Enabled Then
            ShowLevels()
            _designchanged = True
            EnableUseButtons()
        End If
    End Sub

    ''' <summary>
    ''' Enter acts as Tab, so the Leave handler validates the box.
    ''' </summary>
    Private Sub tbKeyPress(sender As Object, e As KeyPressEventArgs) Handles tbPeakHold.KeyPress, tbFSL.KeyPress, tbPeakDecay.KeyPress, tbLevelDecay.KeyPress
        If e.KeyChar = Chr(13) Then
            e.Handled = True
            SendKeys.Send("{TAB}")
        End If
    End Sub

    ''' <summary>
    ''' Validates the full-scale text in the current unit and accepts it only if its peak-to-peak
    ''' voltage is 11 %..90 % of Vcc (0.55..4.5 Vpp). The default 3.561 Vpp gives 0.712. Invalid
    ''' input keeps the focus in the box and sets the FullScale flag.
    ''' </summary>
    Private Sub tbFSL_Leave(sender As Object, e As EventArgs) Handles tbFSL.Leave
        Dim tb As TextBox = CType(sender, TextBox)

        ' Invalid value is indicated by a comma
        If tb.Text.Contains(",") Then
            tb.BackColor = Bullshit
            ttAll.SetToolTip(tb, "Invalid number")
            AddBullshit(BullshitFlag.FullScale)
            If tb.CanFocus Then
                tb.Focus()
            End If
        Else
            ' parsable value
            Dim Value As Double
            Try
                Value = Double.Parse(tb.Text, NFI)
                ' Veff needs no conversion, so it has no case.
                Select Case _unit
                    Case "dBu"
                        Value = FromdBu(Value)
                    Case "dBV"
                        Value = FromdBV(Value)
                    Case "Vpp"
                        Value = FromVpp(Value)
                End Select
                Dim fsl As Double = ToVpp(Value) / Vcc
                If fsl > 0.9 OrElse fsl < 0.11 Then
                    tb.BackColor = Bullshit
                    ttAll.SetToolTip(tb, "Out of possible range")
                    AddBullshit(BullshitFlag.FullScale)
                    If tb.CanFocus Then
                        tb.Focus()
                    End If
                Else
                    tb.BackColor = Neutral
                    ttAll.SetToolTip(tb, Nothing)
                    _fslveff = Value
                    ShowExtGain()
                    ShowLevels()
                    RemoveBullshit(BullshitFlag.FullScale)
                End If
            Catch ex As Exception
                tb.BackColor = Bullshit
                ttAll.SetToolTip(tb, "Invalid number")
                AddBullshit(BullshitFlag.FullScale)
                If tb.CanFocus Then
                    tb.Focus()
                End If
            End Try
        End If
        ' Any difference from the snapshot taken on Enter marks the design dirty.
        If tb.Name <> _editname OrElse tb.Text <> _edittext Then
            _designdirty = True
        End If
        EnableUseButtons()
    End Sub

    ''' <summary>
    ''' Colour edits only reach the tables on Apply, so they mark the design dirty.
    ''' </summary>
    Private Sub cdColors_ColorsChanged(sender As Object, e As EventArgs) Handles cdColors.ColorsChanged
        _designdirty = True
        EnableUseButtons()
    End Sub

    Private Sub tpMP3_TeeEvent(sender As Object, e As TeeEventArgs) Handles tpMP3.TeeEvent
        Select Case e.EventType
            Case TeePlayerEventType.Buffer
                Play(e.Buffer)
            Case TeePlayerEventType.Started
                ChangeAction(PreviewAction.Music)
            Case TeePlayerEventType.Stopped
                ChangeAction(PreviewAction.None)
        End Select
    End Sub

    ''' <summary>
    ''' Stores each bin's magnitude until RunCompleted processes all bins together.
    ''' </summary>
    Private Sub _equalizer_BinDone(sender As Object, e As BinDoneEventArgs) Handles _equalizer.BinDone
        _newlevels(e.BinIndex) = e.Magnitude
    End Sub

    ''' <summary>
    ''' Bins are reversed into columns. With 7 LEDs the 8-bit magnitude is halved so the highest bit
    ''' lands on LED 6; 128 becomes 64.
    ''' </summary>
    Private Sub _equalizer_RunCompleted(sender As Object, e As RunCompletedEventArgs) Handles _equalizer.RunCompleted
        For BinIndex As Integer = 0 To _bins - 1
            Dim Magnitude As Byte = _newlevels(_bins - BinIndex - 1)
            If _binleds = 7 Then
                Magnitude >>= 1
            End If
            Dim EG As EqualizerGauge = CType(tlpPreview.GetControlFromPosition(BinIndex, 0), EqualizerGauge)
            SetLevel(BinIndex, EG, Magnitude)
        Next
    End Sub

    Private Sub cbSticky_Click(sender As Object, e As EventArgs) Handles cbSticky.Click
        If cbSticky.Checked Then
            _behavedesign.Flags = _behavedesign.Flags Or CfgFlags.StickyPeaks
        Else
            _behavedesign.Flags = _behavedesign.Flags And Not CfgFlags.StickyPeaks
        End If
        _designdirty = True
        EnableUseButtons()
    End Sub

    Private Sub cbPeakBand_Click(sender As Object, e As EventArgs) Handles cbPeakBand.Click
        If cbPeakBand.Checked Then
            _behavedesign.Flags = _behavedesign.Flags Or CfgFlags.PeakBand
        Else
            _behavedesign.Flags = _behavedesign.Flags And Not CfgFlags.PeakBand
        End If
        _designdirty = True
        EnableUseButtons()
    End Sub

    Private Sub Edit_Enter(sender As Object, e As EventArgs) Handles tbPeakDecay.Enter, tbLevelDecay.Enter, tbFSL.Enter, tbPeakHold.Enter
        Dim tb As TextBox = CType(sender, TextBox)
        _editname = tb.Name
        _edittext = tb.Text
    End Sub

    ''' <summary>
    ''' Accepts integers from -1 to 127. Decimal separators, text outside the SByte range (such as
    ''' "200"), non-numeric text or an empty box set the field's invalid flag. A PeakDecay of -1
    ''' also forces PeakHold to -1 and clears and disables the sticky and peak-band options; a valid
    ''' PeakDecay of 0 or more re-enables them and moves focus to PeakHold.
    ''' </summary>
    Private Sub Behaviour_Leave(sender As Object, e As EventArgs) Handles tbPeakDecay.Leave, tbLevelDecay.Leave, tbPeakHold.Leave
        Dim tb As TextBox = CType(sender, TextBox)
        Dim Content As String = tb.Text
        If Content.Contains(".") OrElse Content.Contains(",") Then
            AddBehaviourBullshit(tb.Name)
        Else
            Dim Value As SByte
            Try
                Value = SByte.Parse(Content)
                If Value >= -1 AndAlso Value <= 127 Then
                    Select Case tb.Name
                        Case "tbLevelDecay"
                            _behavedesign.LevelDecay = Value
                            RemoveBullshit(BullshitFlag.LevelDecay)
                        Case "tbPeakHold"
                            _behavedesign.PeakHold = Value
                            RemoveBullshit(BullshitFlag.PeakHold)
                        Case "tbPeakDecay"
                            _behavedesign.PeakDecay = Value
                            RemoveBullshit(BullshitFlag.PeakDecay)
                            If Value >= 0 Then
                                tbPeakHold.Enabled = True
                                cbSticky.Enabled = True
                                cbPeakBand.Enabled = True
                                If tbPeakHold.CanFocus Then
                                    tbPeakHold.Focus()
                                End If
                            Else
                                tbPeakHold.Enabled = False
                                tbPeakHold.Text = "-1"
                                _behavedesign.PeakHold = -1
                                RemoveBullshit(BullshitFlag.PeakHold)
                                cbSticky.Enabled = False
                                cbSticky.Checked = False
                                cbPeakBand.Enabled = False
                                cbPeakBand.Checked = False
                                _behavedesign.Flags = _behavedesign.Flags And Not CfgFlags.StickyPeaks
                                _behavedesign.Flags = _behavedesign.Flags And Not CfgFlags.PeakBand
                            End If
                    End Select
                Else
                    AddBehaviourBullshit(tb.Name)
                End If
            Catch ex As Exception
                AddBehaviourBullshit(tb.Name)
            End Try
        End If
        UpdateBehaviourStuff()
        ' A change counts only when the same box lost focus with a text different from its
        ' snapshot.
        If tb.Name = _editname AndAlso tb.Text <> _edittext Then
            _designdirty = True
        End If
        EnableUseButtons()
    End Sub

    ''' <summary>
    ''' AutoCheck is off, so the click sets the button itself: checked unless the tone already runs.
    ''' A second click on the active band stops the tone.
    ''' </summary>
    Private Sub sinusbtn_Click(sender As Object, e As EventArgs) Handles RadioButton1.Click, RadioButton9.Click, RadioButton8.Click, RadioButton7.Click, RadioButton6.Click, RadioButton5.Click, RadioButton4.Click, RadioButton3.Click, RadioButton2.Click, RadioButton11.Click, RadioButton10.Click
        Dim Button As RadioButton = CType(sender, RadioButton)
        Button.Checked = _action <> PreviewAction.Fixed
        If Button.Checked Then
            ChangeAction(PreviewAction.Fixed)
        Else
            ChangeAction(PreviewAction.None)
        End If
    End Sub

    ''' <summary>
    ''' Same toggle as the band buttons: a click starts the sweep unless one is running, in which
    ''' case it stops.
    ''' </summary>
    Private Sub rbSweep_Click(sender As Object, e As EventArgs) Handles rbSweep.Click
        rbSweep.Checked = _action <> PreviewAction.Sweep
        If rbSweep.Checked Then
            ChangeAction(PreviewAction.Sweep)
        Else
            ChangeAction(PreviewAction.None)
        End If
    End Sub

    ''' <summary>
    ''' Each tick generates and plays the samples for the time elapsed since the previous tick.
    ''' </summary>
    Private Sub tmrSignal_Tick(sender As Object, e As EventArgs) Handles tmrSignal.Tick
        PlaySinus()
    End Sub

    Private Sub trbSweep_ValueChanged(sender As Object, e As EventArgs) Handles trbSweep.ValueChanged
        ' The trackbar is enabled only during a sweep, so changes at other times just move the
        ' slider.
        If trbSweep.Enabled Then
            _fsin = GetSweepFrequency()
        End If
    End Sub

    ''' <summary>
    ''' A layout switch rebuilds everything and leaves the design unsaved, so _designchanged is set
    ''' after InitializeLayout has cleared it.
    ''' </summary>
    Private Sub cbLayout_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbLayout.SelectedIndexChanged
        If cbLayout.Enabled Then
            ConfigureLayout()
            _designchanged = True
            EnableUseButtons()
        End If
    End Sub

    Private Sub cbRS232_Click(sender As Object, e As EventArgs) Handles cbRS232.Click
        _designchanged = True
        EnableUseButtons()
    End Sub

    ''' <summary>
    ''' Rebuilds the tables from the current colours, makes the edited behaviour effective, and
    ''' resets the preview; the design now needs saving.
    ''' </summary>
    Private Sub btnApply_Click(sender As Object, e As EventArgs) Handles btnApply.Click
        CreateTables()
        ApplyTables()
        InitBehaviour()
        InitPreview()
        _designdirty = False
        _designchanged = True
        EnableUseButtons()
    End Sub

    Private Sub btnLoad_Click(sender As Object, e As EventArgs) Handles btnLoad.Click
        If ofdSettings.ShowDialog() = DialogResult.OK Then
            LoadFromFile(ofdSettings.FileName)
        End If
    End Sub

    ''' <summary>
    ''' Save is only enabled when _filename is known, so the file name is never empty here.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        SaveToFile(_filename)
        EnableUseButtons()
    End Sub

    Private Sub btnSaveAs_Click(sender As Object, e As EventArgs) Handles btnSaveAs.Click
        If sfdSettings.ShowDialog() = DialogResult.OK Then
            SaveToFile(sfdSettings.FileName)
            EnableUseButtons()
        End If
    End Sub

    ''' <summary>
    ''' Suggests a hex file name taken from the settings file name, when one exists.
    ''' </summary>
    Private Sub btnSaveHex_Click(sender As Object, e As EventArgs) Handles btnSaveHex.Click
        If _filename <> "" Then
            sfdHex.FileName = Path.GetFileNameWithoutExtension(_filename) & ".hex"
        End If
        If sfdHex.ShowDialog() = DialogResult.OK Then
            SaveHexfile(sfdHex.FileName)
        End If
    End Sub

#Region "AnalyzerReader Handlers"
    ''' <summary>
    ''' Frames are used only in Port mode; e.Data must hold at least _bins bytes, which are halved
    ''' for 7-LED layouts as in RunCompleted.
    ''' </summary>
    Private Sub HWReader_AnalyzerDataReceived(sender As Object, e As AnalyzerDataReceivedEventArgs) Handles HWReader.AnalyzerDataReceived
        If _action = PreviewAction.Port Then
            For BinIndex As Integer = 0 To _bins - 1
                Dim RawLevel As Byte = e.Data(BinIndex)
                If _binleds = 7 Then
                    RawLevel >>= 1
                End If
                Dim EG As EqualizerGauge = CType(tlpPreview.GetControlFromPosition(BinIndex, 0), EqualizerGauge)
                SetLevel(BinIndex, EG, RawLevel)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Opens the port dialog, centred on the form, when no port is chosen yet or on a right-click.
    ''' </summary>
    Private Sub HWReader_MouseDown(sender As Object, e As MouseEventArgs) Handles HWReader.MouseDown
        If HWReader.Enabled Then
            If HWReader.PortName = "" OrElse e.Button = MouseButtons.Right Then
                Using sp As New frmSelectPort
                    sp.Location = New Point(Me.Left + ((Me.Width - sp.Width) \ 2), Me.Top + ((Me.Height - sp.Height) \ 2))
                    If sp.ShowDialog() = DialogResult.OK Then
                        HWReader.PortName = sp.PortName
                    End If
                End Using
            End If
        End If
    End Sub
    Private Sub HWReader_CheckedChanged(sender As Object, e As EventArgs) Handles HWReader.CheckedChanged
        If HWReader.Checked Then
            ChangeAction(PreviewAction.Port)
        Else
            ChangeAction(PreviewAction.None)
        End If
    End Sub

    Private Sub HWReader_ReaderStateChanged(sender As Object, e As ReaderStateChangedEventArgs) Handles HWReader.ReaderStateChanged
        pnlReaderState.BackColor = StateColors(e.State)
    End Sub

#End Region

    ''' <summary>
    ''' Setting both selections fires their handlers: the layout selection builds the preview
    ''' through ConfigureLayout and marks the design changed, so the flag is cleared afterwards
    ''' because nothing has been edited yet.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        cbUnit.SelectedIndex = 1
        cbLayout.SelectedIndex = 3
        _designchanged = False

        ShowExtGain()
        ttAll.SetToolTip(tbLevelDecay, "A value of -1 will show unfiltered measure values")
        ttAll.SetToolTip(tbPeakDecay, "A value of -1 completely disables peaks")
    End Sub

    ''' <summary>
    ''' Asks before discarding an unsaved design; the reader is closed only when closing goes ahead.
    ''' </summary>
    Protected Overrides Sub OnClosing(e As ComponentModel.CancelEventArgs)
        MyBase.OnClosing(e)
        If _designchanged Then
            If MsgBox("Design not saved. Really close?", MsgBoxStyle.Question Or MsgBoxStyle.OkCancel, Title) <> MsgBoxResult.Ok Then
                e.Cancel = True
            End If
        End If
        If Not e.Cancel Then HWReader.Close()
    End Sub
#End Region
End Class
