<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFrontend
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.labRg = New System.Windows.Forms.Label()
        Me.tbRg = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.tbExtGain = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.cbUnit = New System.Windows.Forms.ComboBox()
        Me.tbFSL = New System.Windows.Forms.TextBox()
        Me.labUnit = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.gbPreview = New System.Windows.Forms.GroupBox()
        Me.pnlReaderState = New System.Windows.Forms.Panel()
        Me.HWReader = New AnalyzerReader()
        Me.tbSweep = New System.Windows.Forms.TextBox()
        Me.rbSweep = New System.Windows.Forms.RadioButton()
        Me.tlpPreview = New System.Windows.Forms.TableLayoutPanel()
        Me.RadioButton11 = New System.Windows.Forms.RadioButton()
        Me.RadioButton10 = New System.Windows.Forms.RadioButton()
        Me.RadioButton9 = New System.Windows.Forms.RadioButton()
        Me.RadioButton8 = New System.Windows.Forms.RadioButton()
        Me.RadioButton7 = New System.Windows.Forms.RadioButton()
        Me.RadioButton6 = New System.Windows.Forms.RadioButton()
        Me.RadioButton5 = New System.Windows.Forms.RadioButton()
        Me.RadioButton4 = New System.Windows.Forms.RadioButton()
        Me.RadioButton3 = New System.Windows.Forms.RadioButton()
        Me.RadioButton2 = New System.Windows.Forms.RadioButton()
        Me.EqualizerGauge11 = New AnalyzerFrontendDesigner.EqualizerGauge()
        Me.EqualizerGauge10 = New AnalyzerFrontendDesigner.EqualizerGauge()
        Me.EqualizerGauge9 = New AnalyzerFrontendDesigner.EqualizerGauge()
        Me.EqualizerGauge8 = New AnalyzerFrontendDesigner.EqualizerGauge()
        Me.EqualizerGauge7 = New AnalyzerFrontendDesigner.EqualizerGauge()
        Me.EqualizerGauge6 = New AnalyzerFrontendDesigner.EqualizerGauge()
        Me.EqualizerGauge5 = New AnalyzerFrontendDesigner.EqualizerGauge()
        Me.EqualizerGauge4 = New AnalyzerFrontendDesigner.EqualizerGauge()
        Me.EqualizerGauge3 = New AnalyzerFrontendDesigner.EqualizerGauge()
        Me.EqualizerGauge2 = New AnalyzerFrontendDesigner.EqualizerGauge()
        Me.EqualizerGauge1 = New AnalyzerFrontendDesigner.EqualizerGauge()
        Me.RadioButton1 = New System.Windows.Forms.RadioButton()
        Me.tpMP3 = New AnalyzerFrontendDesigner.MP3TeePlayer()
        Me.trbSweep = New System.Windows.Forms.TrackBar()
        Me.ttAll = New System.Windows.Forms.ToolTip(Me.components)
        Me.gbColors = New System.Windows.Forms.GroupBox()
        Me.cdColors = New AnalyzerFrontendDesigner.ColorDesigner()
        Me.gbBehaviour = New System.Windows.Forms.GroupBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cbPeakBand = New System.Windows.Forms.CheckBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.cbSticky = New System.Windows.Forms.CheckBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.tbPeakHold = New System.Windows.Forms.TextBox()
        Me.tbPeakDecay = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.tbLevelDecay = New System.Windows.Forms.TextBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.cbRS232 = New System.Windows.Forms.CheckBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.cbLayout = New System.Windows.Forms.ComboBox()
        Me.tmrSignal = New System.Windows.Forms.Timer(Me.components)
        Me.gbUse = New System.Windows.Forms.GroupBox()
        Me.btnSaveAs = New System.Windows.Forms.Button()
        Me.btnSaveHex = New System.Windows.Forms.Button()
        Me.btnApply = New System.Windows.Forms.Button()
        Me.btnLoad = New System.Windows.Forms.Button()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.ofdSettings = New System.Windows.Forms.OpenFileDialog()
        Me.sfdSettings = New System.Windows.Forms.SaveFileDialog()
        Me.sfdHex = New System.Windows.Forms.SaveFileDialog()
        Me.gbBasic = New System.Windows.Forms.GroupBox()
        Me.GroupBox1.SuspendLayout()
        Me.gbPreview.SuspendLayout()
        Me.tlpPreview.SuspendLayout()
        CType(Me.trbSweep, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gbColors.SuspendLayout()
        Me.gbBehaviour.SuspendLayout()
        Me.gbUse.SuspendLayout()
        Me.gbBasic.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.labRg)
        Me.GroupBox1.Controls.Add(Me.tbRg)
        Me.GroupBox1.Controls.Add(Me.Label12)
        Me.GroupBox1.Controls.Add(Me.Label7)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.tbExtGain)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.cbUnit)
        Me.GroupBox1.Controls.Add(Me.tbFSL)
        Me.GroupBox1.Controls.Add(Me.labUnit)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Location = New System.Drawing.Point(268, 92)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(137, 127)
        Me.GroupBox1.TabIndex = 1
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Levels"
        '
        'labRg
        '
        Me.labRg.AutoSize = True
        Me.labRg.Location = New System.Drawing.Point(106, 100)
        Me.labRg.Name = "labRg"
        Me.labRg.Size = New System.Drawing.Size(16, 13)
        Me.labRg.TabIndex = 19
        Me.labRg.Text = "Ω"
        '
        'tbRg
        '
        Me.tbRg.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbRg.Location = New System.Drawing.Point(65, 97)
        Me.tbRg.Name = "tbRg"
        Me.tbRg.ReadOnly = True
        Me.tbRg.Size = New System.Drawing.Size(40, 20)
        Me.tbRg.TabIndex = 18
        Me.tbRg.TabStop = False
        Me.tbRg.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(6, 100)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(46, 13)
        Me.Label12.TabIndex = 17
        Me.Label12.Text = "Rg(E12)"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(6, 22)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(26, 13)
        Me.Label7.TabIndex = 15
        Me.Label7.Text = "Unit"
        '
        'Label6
        '
        Me.Label6.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(106, 74)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(20, 13)
        Me.Label6.TabIndex = 0
        Me.Label6.Text = "dB"
        '
        'tbExtGain
        '
        Me.tbExtGain.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbExtGain.Location = New System.Drawing.Point(65, 71)
        Me.tbExtGain.Name = "tbExtGain"
        Me.tbExtGain.ReadOnly = True
        Me.tbExtGain.Size = New System.Drawing.Size(40, 20)
        Me.tbExtGain.TabIndex = 12
        Me.tbExtGain.TabStop = False
        Me.tbExtGain.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(6, 74)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(48, 13)
        Me.Label5.TabIndex = 10
        Me.Label5.Text = "Ext. gain"
        '
        'cbUnit
        '
        Me.cbUnit.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbUnit.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbUnit.FormattingEnabled = True
        Me.cbUnit.Items.AddRange(New Object() {"dBu", "dBV", "Veff", "Vpp"})
        Me.cbUnit.Location = New System.Drawing.Point(65, 19)
        Me.cbUnit.Name = "cbUnit"
        Me.cbUnit.Size = New System.Drawing.Size(66, 21)
        Me.cbUnit.TabIndex = 0
        '
        'tbFSL
        '
        Me.tbFSL.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbFSL.Location = New System.Drawing.Point(65, 46)
        Me.tbFSL.Name = "tbFSL"
        Me.tbFSL.Size = New System.Drawing.Size(39, 20)
        Me.tbFSL.TabIndex = 1
        Me.tbFSL.Text = "2"
        Me.tbFSL.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'labUnit
        '
        Me.labUnit.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.labUnit.AutoSize = True
        Me.labUnit.Location = New System.Drawing.Point(106, 48)
        Me.labUnit.Name = "labUnit"
        Me.labUnit.Size = New System.Drawing.Size(27, 13)
        Me.labUnit.TabIndex = 6
        Me.labUnit.Text = "dBV"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(6, 48)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(51, 13)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "Full scale"
        '
        'gbPreview
        '
        Me.gbPreview.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbPreview.Controls.Add(Me.pnlReaderState)
        Me.gbPreview.Controls.Add(Me.HWReader)
        Me.gbPreview.Controls.Add(Me.tbSweep)
        Me.gbPreview.Controls.Add(Me.rbSweep)
        Me.gbPreview.Controls.Add(Me.tlpPreview)
        Me.gbPreview.Controls.Add(Me.tpMP3)
        Me.gbPreview.Controls.Add(Me.trbSweep)
        Me.gbPreview.Location = New System.Drawing.Point(411, 12)
        Me.gbPreview.Name = "gbPreview"
        Me.gbPreview.Size = New System.Drawing.Size(841, 658)
        Me.gbPreview.TabIndex = 5
        Me.gbPreview.TabStop = False
        Me.gbPreview.Text = "Preview"
        '
        'pnlReaderState
        '
        Me.pnlReaderState.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pnlReaderState.Location = New System.Drawing.Point(713, 46)
        Me.pnlReaderState.Name = "pnlReaderState"
        Me.pnlReaderState.Size = New System.Drawing.Size(122, 15)
        Me.pnlReaderState.TabIndex = 10
        '
        'HWReader
        '
        Me.HWReader.Appearance = System.Windows.Forms.Appearance.Button
        Me.HWReader.AutoCheck = False
        Me.HWReader.CheckAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.HWReader.Location = New System.Drawing.Point(713, 22)
        Me.HWReader.Name = "HWReader"
        Me.HWReader.NumBins = AnalyzerBinCount.Unknown
        Me.HWReader.PortName = Nothing
        Me.HWReader.Size = New System.Drawing.Size(122, 23)
        Me.HWReader.TabIndex = 9
        Me.HWReader.Text = "HW(? bins)@COM?"
        Me.HWReader.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tbSweep
        '
        Me.tbSweep.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbSweep.Location = New System.Drawing.Point(713, 72)
        Me.tbSweep.Name = "tbSweep"
        Me.tbSweep.ReadOnly = True
        Me.tbSweep.Size = New System.Drawing.Size(66, 20)
        Me.tbSweep.TabIndex = 8
        Me.tbSweep.TabStop = False
        '
        'rbSweep
        '
        Me.rbSweep.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.rbSweep.Appearance = System.Windows.Forms.Appearance.Button
        Me.rbSweep.AutoCheck = False
        Me.rbSweep.AutoSize = True
        Me.rbSweep.Location = New System.Drawing.Point(785, 70)
        Me.rbSweep.Name = "rbSweep"
        Me.rbSweep.Size = New System.Drawing.Size(50, 23)
        Me.rbSweep.TabIndex = 1
        Me.rbSweep.TabStop = True
        Me.rbSweep.Text = "Sweep"
        Me.rbSweep.UseVisualStyleBackColor = True
        '
        'tlpPreview
        '
        Me.tlpPreview.Anchor = CType(((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right)), System.Windows.Forms.AnchorStyles)
        Me.tlpPreview.BackColor = System.Drawing.Color.Black
        Me.tlpPreview.ColumnCount = 12
        Me.tlpPreview.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 9.090908!))
        Me.tlpPreview.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 9.090908!))
        Me.tlpPreview.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 9.090908!))
        Me.tlpPreview.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 9.090908!))
        Me.tlpPreview.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 9.090908!))
        Me.tlpPreview.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 9.090908!))
        Me.tlpPreview.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 9.090908!))
        Me.tlpPreview.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 9.090908!))
        Me.tlpPreview.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 9.090908!))
        Me.tlpPreview.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 9.090908!))
        Me.tlpPreview.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 9.090908!))
        Me.tlpPreview.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.tlpPreview.Controls.Add(Me.RadioButton11, 10, 1)
        Me.tlpPreview.Controls.Add(Me.RadioButton10, 9, 1)
        Me.tlpPreview.Controls.Add(Me.RadioButton9, 8, 1)
        Me.tlpPreview.Controls.Add(Me.RadioButton8, 7, 1)
        Me.tlpPreview.Controls.Add(Me.RadioButton7, 6, 1)
        Me.tlpPreview.Controls.Add(Me.RadioButton6, 5, 1)
        Me.tlpPreview.Controls.Add(Me.RadioButton5, 4, 1)
        Me.tlpPreview.Controls.Add(Me.RadioButton4, 3, 1)
        Me.tlpPreview.Controls.Add(Me.RadioButton3, 2, 1)
        Me.tlpPreview.Controls.Add(Me.RadioButton2, 1, 1)
        Me.tlpPreview.Controls.Add(Me.EqualizerGauge11, 10, 0)
        Me.tlpPreview.Controls.Add(Me.EqualizerGauge10, 9, 0)
        Me.tlpPreview.Controls.Add(Me.EqualizerGauge9, 8, 0)
        Me.tlpPreview.Controls.Add(Me.EqualizerGauge8, 7, 0)
        Me.tlpPreview.Controls.Add(Me.EqualizerGauge7, 6, 0)
        Me.tlpPreview.Controls.Add(Me.EqualizerGauge6, 5, 0)
        Me.tlpPreview.Controls.Add(Me.EqualizerGauge5, 4, 0)
        Me.tlpPreview.Controls.Add(Me.EqualizerGauge4, 3, 0)
        Me.tlpPreview.Controls.Add(Me.EqualizerGauge3, 2, 0)
        Me.tlpPreview.Controls.Add(Me.EqualizerGauge2, 1, 0)
        Me.tlpPreview.Controls.Add(Me.EqualizerGauge1, 0, 0)
        Me.tlpPreview.Controls.Add(Me.RadioButton1, 0, 1)
        Me.tlpPreview.Location = New System.Drawing.Point(6, 101)
        Me.tlpPreview.Margin = New System.Windows.Forms.Padding(0)
        Me.tlpPreview.Name = "tlpPreview"
        Me.tlpPreview.RowCount = 2
        Me.tlpPreview.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpPreview.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 28.0!))
        Me.tlpPreview.Size = New System.Drawing.Size(829, 551)
        Me.tlpPreview.TabIndex = 4
        '
        'RadioButton11
        '
        Me.RadioButton11.Appearance = System.Windows.Forms.Appearance.Button
        Me.RadioButton11.AutoCheck = False
        Me.RadioButton11.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RadioButton11.Location = New System.Drawing.Point(753, 526)
        Me.RadioButton11.Name = "RadioButton11"
        Me.RadioButton11.Size = New System.Drawing.Size(69, 22)
        Me.RadioButton11.TabIndex = 13
        Me.RadioButton11.TabStop = True
        Me.RadioButton11.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.RadioButton11.UseVisualStyleBackColor = True
        '
        'RadioButton10
        '
        Me.RadioButton10.Appearance = System.Windows.Forms.Appearance.Button
        Me.RadioButton10.AutoCheck = False
        Me.RadioButton10.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RadioButton10.Location = New System.Drawing.Point(678, 526)
        Me.RadioButton10.Name = "RadioButton10"
        Me.RadioButton10.Size = New System.Drawing.Size(69, 22)
        Me.RadioButton10.TabIndex = 12
        Me.RadioButton10.TabStop = True
        Me.RadioButton10.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.RadioButton10.UseVisualStyleBackColor = True
        '
        'RadioButton9
        '
        Me.RadioButton9.Appearance = System.Windows.Forms.Appearance.Button
        Me.RadioButton9.AutoCheck = False
        Me.RadioButton9.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RadioButton9.Location = New System.Drawing.Point(603, 526)
        Me.RadioButton9.Name = "RadioButton9"
        Me.RadioButton9.Size = New System.Drawing.Size(69, 22)
        Me.RadioButton9.TabIndex = 11
        Me.RadioButton9.TabStop = True
        Me.RadioButton9.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.RadioButton9.UseVisualStyleBackColor = True
        '
        'RadioButton8
        '
        Me.RadioButton8.Appearance = System.Windows.Forms.Appearance.Button
        Me.RadioButton8.AutoCheck = False
        Me.RadioButton8.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RadioButton8.Location = New System.Drawing.Point(528, 526)
        Me.RadioButton8.Name = "RadioButton8"
        Me.RadioButton8.Size = New System.Drawing.Size(69, 22)
        Me.RadioButton8.TabIndex = 10
        Me.RadioButton8.TabStop = True
        Me.RadioButton8.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.RadioButton8.UseVisualStyleBackColor = True
        '
        'RadioButton7
        '
        Me.RadioButton7.Appearance = System.Windows.Forms.Appearance.Button
        Me.RadioButton7.AutoCheck = False
        Me.RadioButton7.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RadioButton7.Location = New System.Drawing.Point(453, 526)
        Me.RadioButton7.Name = "RadioButton7"
        Me.RadioButton7.Size = New System.Drawing.Size(69, 22)
        Me.RadioButton7.TabIndex = 9
        Me.RadioButton7.TabStop = True
        Me.RadioButton7.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.RadioButton7.UseVisualStyleBackColor = True
        '
        'RadioButton6
        '
        Me.RadioButton6.Appearance = System.Windows.Forms.Appearance.Button
        Me.RadioButton6.AutoCheck = False
        Me.RadioButton6.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RadioButton6.Location = New System.Drawing.Point(378, 526)
        Me.RadioButton6.Name = "RadioButton6"
        Me.RadioButton6.Size = New System.Drawing.Size(69, 22)
        Me.RadioButton6.TabIndex = 8
        Me.RadioButton6.TabStop = True
        Me.RadioButton6.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.RadioButton6.UseVisualStyleBackColor = True
        '
        'RadioButton5
        '
        Me.RadioButton5.Appearance = System.Windows.Forms.Appearance.Button
        Me.RadioButton5.AutoCheck = False
        Me.RadioButton5.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RadioButton5.Location = New System.Drawing.Point(303, 526)
        Me.RadioButton5.Name = "RadioButton5"
        Me.RadioButton5.Size = New System.Drawing.Size(69, 22)
        Me.RadioButton5.TabIndex = 7
        Me.RadioButton5.TabStop = True
        Me.RadioButton5.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.RadioButton5.UseVisualStyleBackColor = True
        '
        'RadioButton4
        '
        Me.RadioButton4.Appearance = System.Windows.Forms.Appearance.Button
        Me.RadioButton4.AutoCheck = False
        Me.RadioButton4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RadioButton4.Location = New System.Drawing.Point(228, 526)
        Me.RadioButton4.Name = "RadioButton4"
        Me.RadioButton4.Size = New System.Drawing.Size(69, 22)
        Me.RadioButton4.TabIndex = 6
        Me.RadioButton4.TabStop = True
        Me.RadioButton4.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.RadioButton4.UseVisualStyleBackColor = True
        '
        'RadioButton3
        '
        Me.RadioButton3.Appearance = System.Windows.Forms.Appearance.Button
        Me.RadioButton3.AutoCheck = False
        Me.RadioButton3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RadioButton3.Location = New System.Drawing.Point(153, 526)
        Me.RadioButton3.Name = "RadioButton3"
        Me.RadioButton3.Size = New System.Drawing.Size(69, 22)
        Me.RadioButton3.TabIndex = 5
        Me.RadioButton3.TabStop = True
        Me.RadioButton3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.RadioButton3.UseVisualStyleBackColor = True
        '
        'RadioButton2
        '
        Me.RadioButton2.Appearance = System.Windows.Forms.Appearance.Button
        Me.RadioButton2.AutoCheck = False
        Me.RadioButton2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RadioButton2.Location = New System.Drawing.Point(78, 526)
        Me.RadioButton2.Name = "RadioButton2"
        Me.RadioButton2.Size = New System.Drawing.Size(69, 22)
        Me.RadioButton2.TabIndex = 4
        Me.RadioButton2.TabStop = True
        Me.RadioButton2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.RadioButton2.UseVisualStyleBackColor = True
        '
        'EqualizerGauge11
        '
        Me.EqualizerGauge11.Dock = System.Windows.Forms.DockStyle.Fill
        Me.EqualizerGauge11.Location = New System.Drawing.Point(750, 0)
        Me.EqualizerGauge11.Margin = New System.Windows.Forms.Padding(0)
        Me.EqualizerGauge11.MinimumSize = New System.Drawing.Size(10, 64)
        Me.EqualizerGauge11.Name = "EqualizerGauge11"
        Me.EqualizerGauge11.NumGauges = 7
        Me.EqualizerGauge11.Orientation = System.Windows.Forms.Orientation.Vertical
        Me.EqualizerGauge11.PeakBand = True
        Me.EqualizerGauge11.Size = New System.Drawing.Size(75, 523)
        Me.EqualizerGauge11.TabIndex = 32
        Me.EqualizerGauge11.TabStop = False
        Me.EqualizerGauge11.Text = "EqualizerGauge11"
        '
        'EqualizerGauge10
        '
        Me.EqualizerGauge10.Dock = System.Windows.Forms.DockStyle.Fill
        Me.EqualizerGauge10.Location = New System.Drawing.Point(675, 0)
        Me.EqualizerGauge10.Margin = New System.Windows.Forms.Padding(0)
        Me.EqualizerGauge10.MinimumSize = New System.Drawing.Size(10, 64)
        Me.EqualizerGauge10.Name = "EqualizerGauge10"
        Me.EqualizerGauge10.NumGauges = 7
        Me.EqualizerGauge10.Orientation = System.Windows.Forms.Orientation.Vertical
        Me.EqualizerGauge10.PeakBand = True
        Me.EqualizerGauge10.Size = New System.Drawing.Size(75, 523)
        Me.EqualizerGauge10.TabIndex = 31
        Me.EqualizerGauge10.TabStop = False
        Me.EqualizerGauge10.Text = "EqualizerGauge10"
        '
        'EqualizerGauge9
        '
        Me.EqualizerGauge9.Dock = System.Windows.Forms.DockStyle.Fill
        Me.EqualizerGauge9.Location = New System.Drawing.Point(600, 0)
        Me.EqualizerGauge9.Margin = New System.Windows.Forms.Padding(0)
        Me.EqualizerGauge9.MinimumSize = New System.Drawing.Size(10, 64)
        Me.EqualizerGauge9.Name = "EqualizerGauge9"
        Me.EqualizerGauge9.NumGauges = 7
        Me.EqualizerGauge9.Orientation = System.Windows.Forms.Orientation.Vertical
        Me.EqualizerGauge9.PeakBand = True
        Me.EqualizerGauge9.Size = New System.Drawing.Size(75, 523)
        Me.EqualizerGauge9.TabIndex = 30
        Me.EqualizerGauge9.TabStop = False
        Me.EqualizerGauge9.Text = "EqualizerGauge9"
        '
        'EqualizerGauge8
        '
        Me.EqualizerGauge8.Dock = System.Windows.Forms.DockStyle.Fill
        Me.EqualizerGauge8.Location = New System.Drawing.Point(525, 0)
        Me.EqualizerGauge8.Margin = New System.Windows.Forms.Padding(0)
        Me.EqualizerGauge8.MinimumSize = New System.Drawing.Size(10, 64)
        Me.EqualizerGauge8.Name = "EqualizerGauge8"
        Me.EqualizerGauge8.NumGauges = 7
        Me.EqualizerGauge8.Orientation = System.Windows.Forms.Orientation.Vertical
        Me.EqualizerGauge8.PeakBand = True
        Me.EqualizerGauge8.Size = New System.Drawing.Size(75, 523)
        Me.EqualizerGauge8.TabIndex = 29
        Me.EqualizerGauge8.TabStop = False
        Me.EqualizerGauge8.Text = "EqualizerGauge8"
        '
        'EqualizerGauge7
        '
        Me.EqualizerGauge7.Dock = System.Windows.Forms.DockStyle.Fill
        Me.EqualizerGauge7.Location = New System.Drawing.Point(450, 0)
        Me.EqualizerGauge7.Margin = New System.Windows.Forms.Padding(0)
        Me.EqualizerGauge7.MinimumSize = New System.Drawing.Size(10, 64)
        Me.EqualizerGauge7.Name = "EqualizerGauge7"
        Me.EqualizerGauge7.NumGauges = 7
        Me.EqualizerGauge7.Orientation = System.Windows.Forms.Orientation.Vertical
        Me.EqualizerGauge7.PeakBand = True
        Me.EqualizerGauge7.Size = New System.Drawing.Size(75, 523)
        Me.EqualizerGauge7.TabIndex = 28
        Me.EqualizerGauge7.TabStop = False
        Me.EqualizerGauge7.Text = "EqualizerGauge7"
        '
        'EqualizerGauge6
        '
        Me.EqualizerGauge6.Dock = System.Windows.Forms.DockStyle.Fill
        Me.EqualizerGauge6.Location = New System.Drawing.Point(375, 0)
        Me.EqualizerGauge6.Margin = New System.Windows.Forms.Padding(0)
        Me.EqualizerGauge6.MinimumSize = New System.Drawing.Size(10, 64)
        Me.EqualizerGauge6.Name = "EqualizerGauge6"
        Me.EqualizerGauge6.NumGauges = 7
        Me.EqualizerGauge6.Orientation = System.Windows.Forms.Orientation.Vertical
        Me.EqualizerGauge6.PeakBand = True
        Me.EqualizerGauge6.Size = New System.Drawing.Size(75, 523)
        Me.EqualizerGauge6.TabIndex = 27
        Me.EqualizerGauge6.TabStop = False
        Me.EqualizerGauge6.Text = "EqualizerGauge6"
        '
        'EqualizerGauge5
        '
        Me.EqualizerGauge5.Dock = System.Windows.Forms.DockStyle.Fill
        Me.EqualizerGauge5.Location = New System.Drawing.Point(300, 0)
        Me.EqualizerGauge5.Margin = New System.Windows.Forms.Padding(0)
        Me.EqualizerGauge5.MinimumSize = New System.Drawing.Size(10, 64)
        Me.EqualizerGauge5.Name = "EqualizerGauge5"
        Me.EqualizerGauge5.NumGauges = 7
        Me.EqualizerGauge5.Orientation = System.Windows.Forms.Orientation.Vertical
        Me.EqualizerGauge5.PeakBand = True
        Me.EqualizerGauge5.Size = New System.Drawing.Size(75, 523)
        Me.EqualizerGauge5.TabIndex = 26
        Me.EqualizerGauge5.TabStop = False
        Me.EqualizerGauge5.Text = "EqualizerGauge5"
        '
        'EqualizerGauge4
        '
        Me.EqualizerGauge4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.EqualizerGauge4.Location = New System.Drawing.Point(225, 0)
        Me.EqualizerGauge4.Margin = New System.Windows.Forms.Padding(0)
        Me.EqualizerGauge4.MinimumSize = New System.Drawing.Size(10, 64)
        Me.EqualizerGauge4.Name = "EqualizerGauge4"
        Me.EqualizerGauge4.NumGauges = 7
        Me.EqualizerGauge4.Orientation = System.Windows.Forms.Orientation.Vertical
        Me.EqualizerGauge4.PeakBand = True
        Me.EqualizerGauge4.Size = New System.Drawing.Size(75, 523)
        Me.EqualizerGauge4.TabIndex = 25
        Me.EqualizerGauge4.TabStop = False
        Me.EqualizerGauge4.Text = "EqualizerGauge4"
        '
        'EqualizerGauge3
        '
        Me.EqualizerGauge3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.EqualizerGauge3.Location = New System.Drawing.Point(150, 0)
        Me.EqualizerGauge3.Margin = New System.Windows.Forms.Padding(0)
        Me.EqualizerGauge3.MinimumSize = New System.Drawing.Size(10, 64)
        Me.EqualizerGauge3.Name = "EqualizerGauge3"
        Me.EqualizerGauge3.NumGauges = 7
        Me.EqualizerGauge3.Orientation = System.Windows.Forms.Orientation.Vertical
        Me.EqualizerGauge3.PeakBand = True
        Me.EqualizerGauge3.Size = New System.Drawing.Size(75, 523)
        Me.EqualizerGauge3.TabIndex = 24
        Me.EqualizerGauge3.TabStop = False
        Me.EqualizerGauge3.Text = "EqualizerGauge3"
        '
        'EqualizerGauge2
        '
        Me.EqualizerGauge2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.EqualizerGauge2.Location = New System.Drawing.Point(75, 0)
        Me.EqualizerGauge2.Margin = New System.Windows.Forms.Padding(0)
        Me.EqualizerGauge2.MinimumSize = New System.Drawing.Size(10, 64)
        Me.EqualizerGauge2.Name = "EqualizerGauge2"
        Me.EqualizerGauge2.NumGauges = 7
        Me.EqualizerGauge2.Orientation = System.Windows.Forms.Orientation.Vertical
        Me.EqualizerGauge2.PeakBand = True
        Me.EqualizerGauge2.Size = New System.Drawing.Size(75, 523)
        Me.EqualizerGauge2.TabIndex = 23
        Me.EqualizerGauge2.TabStop = False
        Me.EqualizerGauge2.Text = "EqualizerGauge2"
        '
        'EqualizerGauge1
        '
        Me.EqualizerGauge1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.EqualizerGauge1.Location = New System.Drawing.Point(0, 0)
        Me.EqualizerGauge1.Margin = New System.Windows.Forms.Padding(0)
        Me.EqualizerGauge1.MinimumSize = New System.Drawing.Size(10, 64)
        Me.EqualizerGauge1.Name = "EqualizerGauge1"
        Me.EqualizerGauge1.NumGauges = 7
        Me.EqualizerGauge1.Orientation = System.Windows.Forms.Orientation.Vertical
        Me.EqualizerGauge1.PeakBand = True
        Me.EqualizerGauge1.Size = New System.Drawing.Size(75, 523)
        Me.EqualizerGauge1.TabIndex = 22
        Me.EqualizerGauge1.TabStop = False
        Me.EqualizerGauge1.Text = "EqualizerGauge1"
        '
        'RadioButton1
        '
        Me.RadioButton1.Appearance = System.Windows.Forms.Appearance.Button
        Me.RadioButton1.AutoCheck = False
        Me.RadioButton1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RadioButton1.Location = New System.Drawing.Point(3, 526)
        Me.RadioButton1.Name = "RadioButton1"
        Me.RadioButton1.Size = New System.Drawing.Size(69, 22)
        Me.RadioButton1.TabIndex = 3
        Me.RadioButton1.TabStop = True
        Me.RadioButton1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.RadioButton1.UseVisualStyleBackColor = True
        '
        'tpMP3
        '
        Me.tpMP3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tpMP3.Location = New System.Drawing.Point(6, 19)
        Me.tpMP3.MaximumSize = New System.Drawing.Size(1920, 45)
        Me.tpMP3.MinimumSize = New System.Drawing.Size(350, 45)
        Me.tpMP3.Name = "tpMP3"
        Me.tpMP3.Size = New System.Drawing.Size(701, 45)
        Me.tpMP3.TabIndex = 0
        '
        'trbSweep
        '
        Me.trbSweep.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.trbSweep.Enabled = False
        Me.trbSweep.LargeChange = 10
        Me.trbSweep.Location = New System.Drawing.Point(6, 66)
        Me.trbSweep.Maximum = 100
        Me.trbSweep.Name = "trbSweep"
        Me.trbSweep.Size = New System.Drawing.Size(701, 45)
        Me.trbSweep.TabIndex = 2
        '
        'ttAll
        '
        Me.ttAll.AutomaticDelay = 100
        Me.ttAll.AutoPopDelay = 5000
        Me.ttAll.InitialDelay = 100
        Me.ttAll.ReshowDelay = 20
        '
        'gbColors
        '
        Me.gbColors.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.gbColors.Controls.Add(Me.cdColors)
        Me.gbColors.Location = New System.Drawing.Point(12, 12)
        Me.gbColors.Name = "gbColors"
        Me.gbColors.Size = New System.Drawing.Size(250, 658)
        Me.gbColors.TabIndex = 3
        Me.gbColors.TabStop = False
        Me.gbColors.Text = "Colors"
        '
        'cdColors
        '
        Me.cdColors.Dependency = AnalyzerFrontendDesigner.Dependency.None
        Me.cdColors.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cdColors.Location = New System.Drawing.Point(3, 16)
        Me.cdColors.Name = "cdColors"
        Me.cdColors.NumLevels = 7
        Me.cdColors.Size = New System.Drawing.Size(244, 639)
        Me.cdColors.TabIndex = 0
        '
        'gbBehaviour
        '
        Me.gbBehaviour.Controls.Add(Me.Label1)
        Me.gbBehaviour.Controls.Add(Me.cbPeakBand)
        Me.gbBehaviour.Controls.Add(Me.Label11)
        Me.gbBehaviour.Controls.Add(Me.cbSticky)
        Me.gbBehaviour.Controls.Add(Me.Label9)
        Me.gbBehaviour.Controls.Add(Me.Label8)
        Me.gbBehaviour.Controls.Add(Me.tbPeakHold)
        Me.gbBehaviour.Controls.Add(Me.tbPeakDecay)
        Me.gbBehaviour.Controls.Add(Me.Label4)
        Me.gbBehaviour.Controls.Add(Me.tbLevelDecay)
        Me.gbBehaviour.Location = New System.Drawing.Point(268, 225)
        Me.gbBehaviour.Name = "gbBehaviour"
        Me.gbBehaviour.Size = New System.Drawing.Size(137, 149)
        Me.gbBehaviour.TabIndex = 2
        Me.gbBehaviour.TabStop = False
        Me.gbBehaviour.Text = "Behaviour"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(6, 100)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(59, 13)
        Me.Label1.TabIndex = 11
        Me.Label1.Text = "Peak band"
        '
        'cbPeakBand
        '
        Me.cbPeakBand.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbPeakBand.AutoSize = True
        Me.cbPeakBand.Enabled = False
        Me.cbPeakBand.Location = New System.Drawing.Point(116, 100)
        Me.cbPeakBand.Name = "cbPeakBand"
        Me.cbPeakBand.Size = New System.Drawing.Size(15, 14)
        Me.cbPeakBand.TabIndex = 10
        Me.cbPeakBand.UseVisualStyleBackColor = True
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(6, 126)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(68, 13)
        Me.Label11.TabIndex = 9
        Me.Label11.Text = "Sticky peaks"
        '
        'cbSticky
        '
        Me.cbSticky.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbSticky.AutoSize = True
        Me.cbSticky.Enabled = False
        Me.cbSticky.Location = New System.Drawing.Point(116, 126)
        Me.cbSticky.Name = "cbSticky"
        Me.cbSticky.Size = New System.Drawing.Size(15, 14)
        Me.cbSticky.TabIndex = 5
        Me.cbSticky.UseVisualStyleBackColor = True
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(6, 48)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(64, 13)
        Me.Label9.TabIndex = 5
        Me.Label9.Text = "Peak decay"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(6, 74)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(55, 13)
        Me.Label8.TabIndex = 4
        Me.Label8.Text = "Peak hold"
        '
        'tbPeakHold
        '
        Me.tbPeakHold.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbPeakHold.Enabled = False
        Me.tbPeakHold.Location = New System.Drawing.Point(91, 71)
        Me.tbPeakHold.Name = "tbPeakHold"
        Me.tbPeakHold.Size = New System.Drawing.Size(40, 20)
        Me.tbPeakHold.TabIndex = 4
        Me.tbPeakHold.Text = "-1"
        Me.tbPeakHold.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'tbPeakDecay
        '
        Me.tbPeakDecay.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbPeakDecay.Location = New System.Drawing.Point(91, 45)
        Me.tbPeakDecay.Name = "tbPeakDecay"
        Me.tbPeakDecay.Size = New System.Drawing.Size(40, 20)
        Me.tbPeakDecay.TabIndex = 3
        Me.tbPeakDecay.Text = "-1"
        Me.tbPeakDecay.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(6, 22)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(65, 13)
        Me.Label4.TabIndex = 1
        Me.Label4.Text = "Level decay"
        '
        'tbLevelDecay
        '
        Me.tbLevelDecay.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbLevelDecay.Location = New System.Drawing.Point(91, 19)
        Me.tbLevelDecay.Name = "tbLevelDecay"
        Me.tbLevelDecay.Size = New System.Drawing.Size(40, 20)
        Me.tbLevelDecay.TabIndex = 2
        Me.tbLevelDecay.Text = "-1"
        Me.tbLevelDecay.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(6, 50)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(83, 13)
        Me.Label14.TabIndex = 11
        Me.Label14.Text = """RS232""-UART"
        '
        'cbRS232
        '
        Me.cbRS232.AutoSize = True
        Me.cbRS232.Location = New System.Drawing.Point(116, 50)
        Me.cbRS232.Name = "cbRS232"
        Me.cbRS232.Size = New System.Drawing.Size(15, 14)
        Me.cbRS232.TabIndex = 1
        Me.cbRS232.UseVisualStyleBackColor = True
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(6, 22)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(59, 13)
        Me.Label10.TabIndex = 7
        Me.Label10.Text = "LED layout"
        '
        'cbLayout
        '
        Me.cbLayout.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbLayout.FormattingEnabled = True
        Me.cbLayout.Items.AddRange(New Object() {"10 x 7", "11 x 7", "10 x 8", "11 x 8"})
        Me.cbLayout.Location = New System.Drawing.Point(71, 19)
        Me.cbLayout.Name = "cbLayout"
        Me.cbLayout.Size = New System.Drawing.Size(60, 21)
        Me.cbLayout.TabIndex = 0
        '
        'tmrSignal
        '
        Me.tmrSignal.Interval = 60
        '
        'gbUse
        '
        Me.gbUse.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.gbUse.Controls.Add(Me.btnSaveAs)
        Me.gbUse.Controls.Add(Me.btnSaveHex)
        Me.gbUse.Controls.Add(Me.btnApply)
        Me.gbUse.Controls.Add(Me.btnLoad)
        Me.gbUse.Controls.Add(Me.btnSave)
        Me.gbUse.Location = New System.Drawing.Point(268, 380)
        Me.gbUse.Name = "gbUse"
        Me.gbUse.Size = New System.Drawing.Size(137, 287)
        Me.gbUse.TabIndex = 4
        Me.gbUse.TabStop = False
        Me.gbUse.Text = "Use"
        '
        'btnSaveAs
        '
        Me.btnSaveAs.Location = New System.Drawing.Point(6, 126)
        Me.btnSaveAs.Name = "btnSaveAs"
        Me.btnSaveAs.Size = New System.Drawing.Size(122, 23)
        Me.btnSaveAs.TabIndex = 3
        Me.btnSaveAs.Text = "Save design as ..."
        Me.btnSaveAs.UseVisualStyleBackColor = True
        '
        'btnSaveHex
        '
        Me.btnSaveHex.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnSaveHex.Location = New System.Drawing.Point(6, 256)
        Me.btnSaveHex.Name = "btnSaveHex"
        Me.btnSaveHex.Size = New System.Drawing.Size(122, 23)
        Me.btnSaveHex.TabIndex = 4
        Me.btnSaveHex.Text = "Save µC program"
        Me.btnSaveHex.UseVisualStyleBackColor = True
        '
        'btnApply
        '
        Me.btnApply.Location = New System.Drawing.Point(6, 19)
        Me.btnApply.Name = "btnApply"
        Me.btnApply.Size = New System.Drawing.Size(122, 43)
        Me.btnApply.TabIndex = 0
        Me.btnApply.Text = "Apply changes (behaviour/colors)"
        Me.btnApply.UseVisualStyleBackColor = True
        '
        'btnLoad
        '
        Me.btnLoad.Location = New System.Drawing.Point(6, 68)
        Me.btnLoad.Name = "btnLoad"
        Me.btnLoad.Size = New System.Drawing.Size(122, 23)
        Me.btnLoad.TabIndex = 1
        Me.btnLoad.Text = "Load design"
        Me.btnLoad.UseVisualStyleBackColor = True
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(6, 97)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(122, 23)
        Me.btnSave.TabIndex = 2
        Me.btnSave.Text = "Save design"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'ofdSettings
        '
        Me.ofdSettings.DefaultExt = "ads"
        Me.ofdSettings.Filter = "AnalyzerDesignerSettings (*.ads)|*.ads"
        Me.ofdSettings.Title = "Load design"
        '
        'sfdSettings
        '
        Me.sfdSettings.DefaultExt = "ads"
        Me.sfdSettings.Filter = "AnalyzerDesignerSettings (*.ads)|*.ads"
        Me.sfdSettings.Title = "Save design"
        '
        'sfdHex
        '
        Me.sfdHex.DefaultExt = "hex"
        Me.sfdHex.Filter = "Hexfile (*.hex)|*.hex"
        Me.sfdHex.Title = "Save µC program"
        '
        'gbBasic
        '
        Me.gbBasic.Controls.Add(Me.Label10)
        Me.gbBasic.Controls.Add(Me.Label14)
        Me.gbBasic.Controls.Add(Me.cbLayout)
        Me.gbBasic.Controls.Add(Me.cbRS232)
        Me.gbBasic.Location = New System.Drawing.Point(268, 12)
        Me.gbBasic.Name = "gbBasic"
        Me.gbBasic.Size = New System.Drawing.Size(137, 74)
        Me.gbBasic.TabIndex = 0
        Me.gbBasic.TabStop = False
        Me.gbBasic.Text = "Basic design"
        '
        'frmFrontend
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1264, 682)
        Me.Controls.Add(Me.gbBehaviour)
        Me.Controls.Add(Me.gbBasic)
        Me.Controls.Add(Me.gbUse)
        Me.Controls.Add(Me.gbColors)
        Me.Controls.Add(Me.gbPreview)
        Me.Controls.Add(Me.GroupBox1)
        Me.Name = "frmFrontend"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Audio Spectrum Analyzer - FrontendDesigner ©2019 by jdoe"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.gbPreview.ResumeLayout(False)
        Me.gbPreview.PerformLayout()
        Me.tlpPreview.ResumeLayout(False)
        CType(Me.trbSweep, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gbColors.ResumeLayout(False)
        Me.gbBehaviour.ResumeLayout(False)
        Me.gbBehaviour.PerformLayout()
        Me.gbUse.ResumeLayout(False)
        Me.gbBasic.ResumeLayout(False)
        Me.gbBasic.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents tbExtGain As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents cbUnit As System.Windows.Forms.ComboBox
    Friend WithEvents tbFSL As System.Windows.Forms.TextBox
    Friend WithEvents labUnit As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents gbPreview As System.Windows.Forms.GroupBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents tlpPreview As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents ttAll As System.Windows.Forms.ToolTip
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents gbColors As System.Windows.Forms.GroupBox
    Friend WithEvents tpMP3 As MP3TeePlayer
    Friend WithEvents EqualizerGauge11 As EqualizerGauge
    Friend WithEvents EqualizerGauge10 As EqualizerGauge
    Friend WithEvents EqualizerGauge9 As EqualizerGauge
    Friend WithEvents EqualizerGauge8 As EqualizerGauge
    Friend WithEvents EqualizerGauge7 As EqualizerGauge
    Friend WithEvents EqualizerGauge6 As EqualizerGauge
    Friend WithEvents EqualizerGauge5 As EqualizerGauge
    Friend WithEvents EqualizerGauge4 As EqualizerGauge
    Friend WithEvents EqualizerGauge3 As EqualizerGauge
    Friend WithEvents EqualizerGauge2 As EqualizerGauge
    Friend WithEvents EqualizerGauge1 As EqualizerGauge
    Friend WithEvents gbBehaviour As System.Windows.Forms.GroupBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents tbPeakHold As System.Windows.Forms.TextBox
    Friend WithEvents tbPeakDecay As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents tbLevelDecay As System.Windows.Forms.TextBox
    Friend WithEvents RadioButton1 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton11 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton10 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton9 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton8 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton7 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton6 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton5 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton4 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton3 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton2 As System.Windows.Forms.RadioButton
    Friend WithEvents tmrSignal As System.Windows.Forms.Timer
    Friend WithEvents trbSweep As System.Windows.Forms.TrackBar
    Friend WithEvents rbSweep As System.Windows.Forms.RadioButton
    Friend WithEvents tbSweep As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents cbLayout As System.Windows.Forms.ComboBox
    Friend WithEvents cdColors As ColorDesigner
    Friend WithEvents labRg As System.Windows.Forms.Label
    Friend WithEvents tbRg As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents gbUse As System.Windows.Forms.GroupBox
    Friend WithEvents btnSaveHex As System.Windows.Forms.Button
    Friend WithEvents btnApply As System.Windows.Forms.Button
    Friend WithEvents btnLoad As System.Windows.Forms.Button
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents ofdSettings As System.Windows.Forms.OpenFileDialog
    Friend WithEvents sfdSettings As System.Windows.Forms.SaveFileDialog
    Friend WithEvents btnSaveAs As System.Windows.Forms.Button
    Friend WithEvents cbSticky As System.Windows.Forms.CheckBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents cbRS232 As System.Windows.Forms.CheckBox
    Friend WithEvents sfdHex As System.Windows.Forms.SaveFileDialog
    Friend WithEvents gbBasic As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cbPeakBand As System.Windows.Forms.CheckBox
    Friend WithEvents HWReader As AnalyzerReader
    Friend WithEvents pnlReaderState As System.Windows.Forms.Panel
End Class
