Imports System.IO

''' <summary>
''' The design jobs, each run through the main form's own controls and handlers.
''' </summary>
Public Class DesignerTests
    ''' <summary>
    ''' Each column of the preview has one byte in the form's _levels array. The array is read
    ''' afresh on every call, so callers see the values as they are at that moment.
    ''' </summary>
    Private Shared Function Levels(Form As frmFrontend) As Byte()
        Return GetPrivate(Form, "_levels")
    End Function

    ''' <summary>Pumps for a while and returns the column whose gauge rose highest.</summary>
    Private Shared Function HighestColumn(Form As frmFrontend) As Integer
        ' There is one peak slot per column. The condition below never returns True, so PumpUntil
        ' runs for its full one second and each pass raises every slot to the highest level seen
        ' so far. Array.IndexOf then gives the first column holding the overall maximum.
        Dim Peaks(Levels(Form).Length - 1) As Integer
        PumpUntil(Function()
                      For i As Integer = 0 To Peaks.Length - 1
                          Peaks(i) = Math.Max(Peaks(i), Levels(Form)(i))
                      Next
                      Return False
                  End Function, 1)
        Return Array.IndexOf(Peaks, Peaks.Max())
    End Function

    ''' <summary>A left click on an LED, answered in the colour dialog with Color.</summary>
    Private Shared Sub PickColor(Designer As GaugeDesigner, LEDIndex As Integer, Color As Color)
        ' The LED click handler shows the colour dialog modally and blocks until it closes. This
        ' timer ticks inside the dialog's message loop, where it fills in the colour and closes
        ' the dialog with OK. It stops after the first hit, so a later modal form is left alone.
        Using Watch As New Timer With {.Interval = 50}
            AddHandler Watch.Tick,
                Sub()
                    Dim Dialog = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Modal)
                    If Dialog IsNot Nothing Then
                        Watch.Stop()
                        Designer.dlgColor.Color = Color
                        Dialog.DialogResult = DialogResult.OK
                    End If
                End Sub
            Watch.Start()
            ' This call must come after Watch.Start, because it does not return until the dialog
            ' has been answered.
            CallPrivate(Designer, "egDesign_LEDClick", Designer.egDesign, New LEDClickEventArgs(MouseButtons.Left, LEDIndex))
        End Using
    End Sub

    <Fact>
    Sub StartShowsTheDefaultDesign()
        Dim Form = StartDesigner()
        Try
            Assert.Equal("11 x 8", Form.cbLayout.Text)
            Assert.Equal("dBV", Form.cbUnit.Text)
            Assert.Equal("2", Form.tbFSL.Text)
            Assert.Equal("-17.1", Form.tbExtGain.Text)
            Assert.Equal("820", Form.tbRg.Text)
        Finally
            CloseDesigner(Form)
        End Try
    End Sub

    <Fact>
    Sub LayoutSetsBandsAndLEDs()
        Dim Form = StartDesigner()
        Try
            ' Each tuple is the layout text, the band count, the LEDs per gauge and the sweep
            ' track bar's maximum. The maximum is ten times the band count in both band counts (90
            ' and 100).
            For Each Shape In {("10 x 7", 10, 7, 90), ("11 x 7", 11, 7, 100), ("10 x 8", 10, 8, 90), ("11 x 8", 11, 8, 100)}
                Form.cbLayout.SelectedItem = Shape.Item1
                ' The preview table holds one column more than there are bands, so the band count
                ' is ColumnCount minus one.
                Assert.Equal(Shape.Item2, Form.tlpPreview.ColumnCount - 1)
                For Column As Integer = 0 To Shape.Item2 - 1
                    Assert.Equal(Shape.Item3, Gauge(Form, Column).NumGauges)
                    Assert.NotEqual("", ToneButton(Form, Column).Text)
                Next
                Assert.Equal(Shape.Item3, Form.cdColors.NumLevels)
                Assert.Equal(Shape.Item4, Form.trbSweep.Maximum)
            Next
            ' The loop leaves the 11-band layout selected; its column 0 is the lowest band and
            ' column 10 the highest.
            Assert.Equal("12.5 Hz", ToneButton(Form, 0).Text)
            Assert.Equal("12.8 kHz", ToneButton(Form, 10).Text)
        Finally
            CloseDesigner(Form)
        End Try
    End Sub

    <Fact>
    Sub UnitAndFullScaleShowLevelsGainAndRg()
        Dim Form = StartDesigner()
        Try
            ' Each tuple is a unit, the default full scale shown in it and the text of level 1. In
            ' every row, level 1 is half the full-scale voltage, 6 dB down: 1.26 V gives 0.63 V,
            ' and 4 dBu gives -2 dBu.
            For Each Unit In {("Veff", "1.26", "0.63 V"), ("Vpp", "3.56", "1.78 V"), ("dBu", "4", "-2 dBu"), ("dBV", "2", "-4 dBV")}
                Form.cbUnit.SelectedItem = Unit.Item1
                Assert.Equal(Unit.Item2, Form.tbFSL.Text)
                Assert.Equal(Unit.Item3, Form.cdColors.LevelText(1))
            Next

            Form.cbUnit.SelectedItem = "Veff"
            Enter(Form, Form.tbFSL, "1")
            ' Full scale drops from 1.26 V (2 dBV) to 1 V, about 2 dB lower. The external gain
            ' therefore rises from -17.1 to -15.1, and Rg is recomputed as 1 kΩ.
            Assert.Equal("-15.1", Form.tbExtGain.Text)
            Assert.Equal("1", Form.tbRg.Text)
            Assert.Equal("kΩ", Form.labRg.Text)
            ' Level 1 is half of 1 V; Replace lets the text pass whether it has one or two
            ' decimals.
            Assert.Equal("0.5 V", Form.cdColors.LevelText(1).Replace("0.50", "0.5"))

            ' A comma is not taken as a decimal point, and 1.6 and 0.1 both lie outside the
            ' accepted range. Any of these marks the field red and disables Apply and all three
            ' save buttons.
            For Each Bad In {("1,5", "Invalid number"), ("1.6", "Out of possible range"), ("0.1", "Out of possible range"), ("abc", "Invalid number")}
                Enter(Form, Form.tbFSL, Bad.Item1)
                Assert.Equal(Color.Tomato, Form.tbFSL.BackColor)
                Assert.Equal(Bad.Item2, Form.ttAll.GetToolTip(Form.tbFSL))
                Assert.False(Form.btnApply.Enabled OrElse Form.btnSave.Enabled OrElse Form.btnSaveAs.Enabled OrElse Form.btnSaveHex.Enabled)
            Next
            Enter(Form, Form.tbFSL, "1")
            Assert.Equal(SystemColors.Window, Form.tbFSL.BackColor)
            Assert.True(Form.btnApply.Enabled)
        Finally
            CloseDesigner(Form)
        End Try
    End Sub

    <Fact>
    Sub ColoursAreSetClearedFilledAndDerived()
        Dim Form = StartDesigner()
        Try
            ' This is the designer inside the colour control, whose LED click handler is driven
            ' directly below.
            Dim Designer As GaugeDesigner = Form.cdColors.gdLevels
            PickColor(Designer, 1, Color.FromArgb(0, 0, 200))
            PickColor(Designer, 5, Color.FromArgb(200, 0, 0))
            Assert.Equal(Color.FromArgb(0, 0, 200).ToArgb(), Form.cdColors(1).ToArgb())
            Assert.True(Form.btnApply.Enabled)

            Assert.True(Designer.btnGradients.Enabled)
            ' LEDs 1 and 5 bound a gap, so gradients can be made. LED 3, midway, becomes (100, 0,
            ' 100), half of blue 200 and half of red 200. Nothing is left to fill afterwards,
            ' which disables the button.
            Designer.btnGradients.PerformClick()
            Assert.Equal(Color.FromArgb(100, 0, 100).ToArgb(), Form.cdColors(3).ToArgb())
            Assert.False(Designer.btnGradients.Enabled)

            ' A right click clears an LED to Color.Empty instead of opening the dialog.
            CallPrivate(Designer, "egDesign_LEDClick", Designer.egDesign, New LEDClickEventArgs(MouseButtons.Right, 3))
            Assert.Equal(Color.Empty, Form.cdColors(3))

            Form.cdColors.PeakColor(1) = Color.Lime
            Assert.Equal(Color.Lime, Form.cdColors.PeakColor(1))
            ' With IdenticCopy the peak colour follows the level colour, and a peak colour
            ' assigned afterwards is overridden by it.
            Form.cdColors.Dependency = Dependency.IdenticCopy
            Assert.Equal(Color.FromArgb(0, 0, 200).ToArgb(), Form.cdColors.PeakColor(1).ToArgb())
            Form.cdColors.PeakColor(1) = Color.Lime
            Assert.Equal(Color.FromArgb(0, 0, 200).ToArgb(), Form.cdColors.PeakColor(1).ToArgb())
            ' DoubledBrightness doubles each channel and caps it at 255: blue 200 becomes 255, and
            ' (50, 100, 0) becomes (100, 200, 0).
            Form.cdColors.Dependency = Dependency.DoubledBrightness
            Assert.Equal(Color.FromArgb(0, 0, 255).ToArgb(), Form.cdColors.PeakColor(1).ToArgb())
            Form.cdColors(2) = Color.FromArgb(50, 100, 0)
            Assert.Equal(Color.FromArgb(100, 200, 0).ToArgb(), Form.cdColors.PeakColor(2).ToArgb())
        Finally
            CloseDesigner(Form)
        End Try

        ' A dependency set before the designer first loads is kept.
        Using Host As New Form, Fresh As New ColorDesigner With {.Dependency = Dependency.IdenticCopy}
            ' The dependency is set in the initializer, before the control is added and shown. Its
            ' load therefore runs later and must keep the value.
            Host.Controls.Add(Fresh)
            Host.Show()
            Assert.Equal(Dependency.IdenticCopy, Fresh.Dependency)
        End Using
    End Sub

    <Fact>
    Sub BehaviourIsValidated()
        Dim Form = StartDesigner()
        Try
            ' Level decay accepts whole numbers: 127 and -1 pass, while 1.5, 200, -2 and text
            ' fail.
            Enter(Form, Form.tbLevelDecay, "127")
            Assert.Equal(SystemColors.Window, Form.tbLevelDecay.BackColor)
            For Each Bad In {"1.5", "200", "-2", "x"}
                Enter(Form, Form.tbLevelDecay, Bad)
                Assert.Equal(Color.Tomato, Form.tbLevelDecay.BackColor)
                Assert.False(Form.btnApply.Enabled OrElse Form.btnSaveAs.Enabled)
            Next
            Enter(Form, Form.tbLevelDecay, "-1")
            Assert.Equal(SystemColors.Window, Form.tbLevelDecay.BackColor)
            Assert.True(Form.btnApply.Enabled)

            Enter(Form, Form.tbPeakDecay, "3")
            ' A peak decay other than -1 enables peak hold, sticky and peak band.
            Assert.True(Form.tbPeakHold.Enabled AndAlso Form.cbSticky.Enabled AndAlso Form.cbPeakBand.Enabled)
            Enter(Form, Form.tbPeakHold, "x")
            Assert.Equal(Color.Tomato, Form.tbPeakHold.BackColor)
            ' OnClick is protected, so it is reached by reflection to toggle each box as a click
            ' would.
            CallPrivate(Form.cbSticky, "OnClick", EventArgs.Empty)
            CallPrivate(Form.cbPeakBand, "OnClick", EventArgs.Empty)
            Assert.True(Form.cbSticky.Checked AndAlso Form.cbPeakBand.Checked)

            ' Peak decay -1 disables the three peak controls, unchecks both boxes and resets hold
            ' to -1. After that, the invalid hold text entered above no longer blocks Apply.
            Enter(Form, Form.tbPeakDecay, "-1")
            Assert.False(Form.tbPeakHold.Enabled OrElse Form.cbSticky.Enabled OrElse Form.cbPeakBand.Enabled)
            Assert.False(Form.cbSticky.Checked OrElse Form.cbPeakBand.Checked)
            Assert.Equal("-1", Form.tbPeakHold.Text)
            Assert.True(Form.btnApply.Enabled)
        Finally
            CloseDesigner(Form)
        End Try
    End Sub

    <Fact>
    Sub ApplyBringsTablesAndBehaviourToThePreview()
        Dim Form = StartDesigner()
        Try
            ' Apply rebuilds each gauge's brush map. With the default 8 LEDs, designer LED 2 lands
            ' at map entry 7 in all 11 gauges.
            Form.cdColors(2) = Color.Red
            Enter(Form, Form.tbLevelDecay, "3")
            Form.btnApply.PerformClick()
            ' Apply disables itself until the next change and enables the save buttons.
            Assert.False(Form.btnApply.Enabled)
            Assert.True(Form.btnSaveAs.Enabled AndAlso Form.btnSaveHex.Enabled)
            For Column As Integer = 0 To 10
                Dim Map As Brush() = GetPrivate(Gauge(Form, Column), "m_levelmap")
                Assert.Equal(Color.Red.ToArgb(), CType(Map(7), SolidBrush).Color.ToArgb())
            Next

            ' A level decay of 3 holds a level four frames before it halves.
            Dim Frames() As Byte = {200, 0, 0, 0, 0}
            Dim Shown = Frames.Select(Function(Level)
                                          ' Each frame goes to column 0 through the form's own
                                          ' level path, and the level the form then keeps is read
                                          ' back.
                                          CallPrivate(Form, "SetLevel", 0, Gauge(Form, 0), Level)
                                          Return Levels(Form)(0)
                                      End Function).ToArray()
            Assert.Equal(New Byte() {200, 200, 200, 200, 100}, Shown)
        Finally
            CloseDesigner(Form)
        End Try
    End Sub

    <Fact>
    Sub DesignIsSavedAndLoadedBack()
        Dim Form = StartDesigner()
        Dim Design As String = Path.Combine(Path.GetTempPath(), "design.ads")
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "designs")
        Try
            ' The design differs from the defaults in every group it stores, so a successful load
            ' can be told apart from the state set just before it.
            Form.cbLayout.SelectedItem = "10 x 7"
            Form.cdColors(2) = Color.Red
            Form.cdColors.PeakColor(2) = Color.Lime
            Enter(Form, Form.tbLevelDecay, "3")
            Enter(Form, Form.tbPeakDecay, "4")
            Enter(Form, Form.tbPeakHold, "5")
            CallPrivate(Form.cbSticky, "OnClick", EventArgs.Empty)
            CallPrivate(Form.cbRS232, "OnClick", EventArgs.Empty)
            Form.cbUnit.SelectedItem = "Veff"
            Enter(Form, Form.tbFSL, "1")
            Form.btnApply.PerformClick()
            CallPrivate(Form, "SaveToFile", Design)
            ' The title takes the saved file's name without its extension.
            Assert.EndsWith("[design]", Form.Text)

            ' These changes are made after saving, and the load must undo them.
            Form.cbLayout.SelectedItem = "11 x 8"
            Form.cbUnit.SelectedItem = "dBV"
            CallPrivate(Form.cbRS232, "OnClick", EventArgs.Empty)
            CallPrivate(Form, "LoadFromFile", Design)

            Assert.Equal("10 x 7", Form.cbLayout.Text)
            Assert.Equal(7, Form.cdColors.NumLevels)
            Assert.Equal(Color.Red.ToArgb(), Form.cdColors(2).ToArgb())
            Assert.Equal(Color.Lime.ToArgb(), Form.cdColors.PeakColor(2).ToArgb())
            Assert.Equal(Dependency.None, Form.cdColors.Dependency)
            Assert.Equal({"3", "4", "5"}, {Form.tbLevelDecay.Text, Form.tbPeakDecay.Text, Form.tbPeakHold.Text})
            Assert.True(Form.cbSticky.Checked AndAlso Form.cbRS232.Checked)
            Assert.Equal("Veff", Form.cbUnit.Text)
            ' The reloaded full scale is shown with two decimals.
            Assert.Equal("1.00", Form.tbFSL.Text)

            ' Save writes the loaded file again.
            CallPrivate(Form.cbRS232, "OnClick", EventArgs.Empty)
            ' Toggling RS232 after the load marks the design changed, which enables Save. Save
            ' writes to the loaded path, so the second load sees RS232 off.
            Assert.True(Form.btnSave.Enabled)
            Form.btnSave.PerformClick()
            CallPrivate(Form, "LoadFromFile", Design)
            Assert.False(Form.cbRS232.Checked)

            ' A save that fails leaves the design unsaved.
            Directory.CreateDirectory(Folder)
            ' The folder is deleted right after this save, so the next Save, aimed at that
            ' remembered path, cannot open its file.
            CallPrivate(Form, "SaveToFile", Path.Combine(Folder, "design.ads"))
            Directory.Delete(Folder, True)
            CallPrivate(Form.cbRS232, "OnClick", EventArgs.Empty)
            Assert.Equal("Couldn't open file", AnswerMessageBox(Sub() Form.btnSave.PerformClick(), DialogResult.OK))
            ' After the failed write, the design still counts as unsaved.
            Assert.True(Form.btnSave.Enabled)

            ' This is the file Save wrote before the failing save. Four altered copies follow:
            ' first byte flipped, byte 4 set to 9, last byte cut and one byte added. Each must be
            ' refused.
            Dim Saved As Byte() = File.ReadAllBytes(Design)
            Dim WrongMagic As Byte() = Saved.ToArray()
            WrongMagic(0) = WrongMagic(0) Xor 1
            Dim TooManyLEDs As Byte() = Saved.ToArray()
            TooManyLEDs(4) = 9
            For Each Bad In {WrongMagic, TooManyLEDs, Saved.Take(Saved.Length - 1).ToArray(), Saved.Concat({0}).ToArray()}
                File.WriteAllBytes(Design, Bad)
                Assert.Equal("Couldn't read file", AnswerMessageBox(Sub() CallPrivate(Form, "LoadFromFile", Design), DialogResult.OK))
            Next
        Finally
            CloseDesigner(Form)
            File.Delete(Design)
        End Try
    End Sub

    <Fact>
    Sub MicrocontrollerProgramHoldsTablesAndBehaviour()
        Dim Form = StartDesigner()
        Dim Program As String = Path.Combine(Path.GetTempPath(), "design.hex")
        Try
            Enter(Form, Form.tbLevelDecay, "5")
            Enter(Form, Form.tbPeakDecay, "2")
            Enter(Form, Form.tbPeakHold, "3")
            CallPrivate(Form.cbSticky, "OnClick", EventArgs.Empty)
            CallPrivate(Form.cbPeakBand, "OnClick", EventArgs.Empty)
            Form.btnApply.PerformClick()
            ' Each tuple is a layout, the expected start offset, and two sizes that, plus four
            ' trailing bytes, give the chunk size.
            For Each Shape In {("10 x 7", &H1300, 384, 22), ("11 x 8", &H1700, 768, 24)}
                Form.cbLayout.SelectedItem = Shape.Item1
                ' Apply is enabled by hand so that the click applies the new layout before the
                ' program is written.
                Form.btnApply.Enabled = True
                Form.btnApply.PerformClick()
                CallPrivate(Form, "SaveHexfile", Program)

                Dim Loaded As New Hex()
                Using Stream = File.OpenRead(Program)
                    Loaded.LoadFromStream(Stream)
                End Using
                ' Single fails unless the program holds exactly one chunk.
                Dim Tables As Chunk = Loaded.Single()
                Assert.Equal(Shape.Item2, Tables.StartOffs)
                Assert.Equal(Shape.Item3 + Shape.Item4 + 4, Tables.Size)
                ' The last four bytes hold level decay 5, peak hold 3 and peak decay 2, in that
                ' order. They are followed by a byte expected to be 192 while both sticky and peak
                ' band are checked.
                Assert.Equal(New Byte() {5, 3, 2, 192}, Tables.Content.Skip(Shape.Item3 + Shape.Item4).ToArray())
            Next
        Finally
            CloseDesigner(Form)
            File.Delete(Program)
        End Try
    End Sub

    <Fact>
    Sub ToneLightsItsBandUntilClickedAgain()
        Dim Form = StartDesigner()
        Try
            ToneButton(Form, 4).PerformClick()
            Assert.True(ToneButton(Form, 4).Checked)
            ' While a tone plays, the other tone buttons, the sweep button and the layout are
            ' locked.
            Assert.False(ToneButton(Form, 3).Enabled OrElse Form.rbSweep.Enabled OrElse Form.cbLayout.Enabled)
            Assert.Equal(4, HighestColumn(Form))

            ToneButton(Form, 4).PerformClick()
            Assert.False(ToneButton(Form, 4).Checked)
            Assert.True(ToneButton(Form, 3).Enabled AndAlso Form.cbLayout.Enabled)
            ' Stopping the tone drops every column's level to zero.
            Assert.All(Levels(Form), Sub(Level) Assert.Equal(0, Level))
        Finally
            CloseDesigner(Form)
        End Try
    End Sub

    <Fact>
    Sub SweepFollowsTheTrackBar()
        Dim Form = StartDesigner()
        Try
            Form.rbSweep.PerformClick()
            Assert.True(Form.rbSweep.Checked)
            ' The track bar runs ten steps per band, so 70 selects band 7 and shows that band's
            ' tone text.
            Form.trbSweep.Value = 70
            Assert.Equal(ToneButton(Form, 7).Text, Form.tbSweep.Text)
            Assert.Equal(7, HighestColumn(Form))

            Form.rbSweep.PerformClick()
            Assert.False(Form.rbSweep.Checked)
            Assert.True(ToneButton(Form, 0).Enabled)

            ' Once sweep is off, the track bar no longer steers the tone: column 4 stays highest
            ' after the bar moves to 20.
            ToneButton(Form, 4).PerformClick()
            Form.trbSweep.Value = 20
            Assert.Equal(4, HighestColumn(Form))
        Finally
            CloseDesigner(Form)
        End Try
    End Sub

    <Fact>
    Sub ClosingAnUnsavedDesignAsksFirst()
        Dim Form = StartDesigner()
        ' An applied change leaves the design unsaved, which makes Close ask first.
        Enter(Form, Form.tbLevelDecay, "3")
        Form.btnApply.PerformClick()
        ' Cancel keeps the form open.
        Assert.Equal("Design not saved. Really close?", AnswerMessageBox(Sub() Form.Close(), DialogResult.Cancel))
        Assert.True(Form.Visible)
        AnswerMessageBox(Sub() Form.Close(), DialogResult.OK)
        ' OK closes and disposes the form, so CloseDesigner is not needed here.
        Assert.True(Form.IsDisposed)
    End Sub
End Class
