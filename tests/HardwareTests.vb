Imports System.IO

''' <summary>
''' The analyzer stand-in's ports are pseudo-terminals linked as COMn in the working folder.
''' </summary>
Public Class HardwareTests
    ''' <summary>
    ''' These eleven bytes are what the analyzer program is given to send as each frame; received
    ''' levels are compared with them byte for byte.
    ''' </summary>
    Private Shared ReadOnly Frame As Byte() = {255, 128, 64, 32, 16, 8, 4, 2, 1, 0, 255}

    Private Shared Function StartAnalyzer(PortName As String) As Process
        ' The analyzer program runs from the test output folder with the port name and a band
        ' count of 11. Frame is written to its standard input as space-separated numbers, and the
        ' input is then closed.
        Dim Analyzer = Process.Start(New ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "analyzer"), PortName & " 11") With {
            .UseShellExecute = False, .RedirectStandardInput = True})
        Analyzer.StandardInput.WriteLine(String.Join(" ", Frame))
        Analyzer.StandardInput.Close()
        ' The program creates a file named after the port in the working folder. Waiting up to
        ' five seconds for that file keeps a test from opening a port that is not there yet.
        Assert.True(PumpUntil(Function() File.Exists(PortName), 5))
        Return Analyzer
    End Function

    Private Shared Sub StopAnalyzer(Analyzer As Process, PortName As String)
        Analyzer.Kill()
        Analyzer.WaitForExit()
        ' Removing the port file after the process exits takes the name away, so later tests and
        ' the device list no longer find it.
        File.Delete(PortName)
    End Sub

    <Fact>
    Sub HardwarePreviewShowsTheFramesSent()
        Dim Analyzer = StartAnalyzer("COM7")
        Dim Form = StartDesigner()
        Try
            Form.HWReader.PortName = "COM7"
            Form.HWReader.PerformClick()
            ' The panel turns green once the reader is open; the next wait holds until _levels
            ' equals the frame that was sent.
            Assert.True(PumpUntil(Function() Form.pnlReaderState.BackColor = Color.Green))
            Assert.True(PumpUntil(Function() CType(GetPrivate(Form, "_levels"), Byte()).SequenceEqual(Frame)))
            ' The layout stays locked while the hardware preview runs.
            Assert.False(Form.cbLayout.Enabled)

            Form.HWReader.PerformClick()
            Assert.True(PumpUntil(Function() Form.pnlReaderState.BackColor = SystemColors.Control))
            Assert.False(Form.HWReader.Checked)
            Assert.True(Form.cbLayout.Enabled)
        Finally
            CloseDesigner(Form)
            StopAnalyzer(Analyzer, "COM7")
        End Try
    End Sub

    <Fact>
    Sub DeviceListNamesTheStandInPorts()
        Dim First = StartAnalyzer("COM7"), Second = StartAnalyzer("COM12")
        Try
            Dim Ports = DeviceList.GetDeviceInfoList("Ports")
            ' Ports are listed in the order their programs were started, COM7 then COM12.
            Assert.Equal({"COM7", "COM12"}, Ports.Select(Function(p) p.DeviceMapping))
            Assert.Equal("Analyzer stand-in port (COM12)", Ports(1).FriendlyName)
            Assert.StartsWith("\\?\STUB#ANALYZER#COM7#", Ports(0).DeviceInterfacePath)

            Using Dialog As New frmSelectPort
                Dialog.Show()
                Assert.Equal({"Analyzer stand-in port (COM7)", "Analyzer stand-in port (COM12)"}, Dialog.lbPorts.Items.Cast(Of String))
                ' OK stays disabled until a port is selected, and PortName gives the selected
                ' entry's mapping.
                Assert.False(Dialog.btnOK.Enabled)
                Dialog.lbPorts.SelectedIndex = 1
                Assert.True(Dialog.btnOK.Enabled)
                Assert.Equal("COM12", Dialog.PortName)

                StopAnalyzer(Second, "COM12")
                ' Raising the changed event by hand makes the dialog rebuild its list, which then
                ' lacks COM12 and has no selection.
                DeviceList.RaiseChangedEvent(New DeviceChangeEventArgs(False, Guid.Empty, ""))
                Assert.Equal({"Analyzer stand-in port (COM7)"}, Dialog.lbPorts.Items.Cast(Of String))
                Assert.False(Dialog.btnOK.Enabled)
                Dialog.Close()
            End Using
        Finally
            StopAnalyzer(First, "COM7")
            ' Second is already stopped inside the test when it passes; HasExited keeps it from
            ' being stopped twice.
            If Not Second.HasExited Then StopAnalyzer(Second, "COM12")
        End Try
    End Sub

    <Fact>
    Sub ReaderSyncsOnThePausesBetweenFrames()
        Dim Analyzer = StartAnalyzer("COM7")
        ' Bins11 matches the band count of 11 passed to the analyzer program.
        Using Host As New Form, Reader As New AnalyzerReader With {.NumBins = AnalyzerBinCount.Bins11, .PortName = "COM7"}
            Dim States As New List(Of ReaderState), Data As Byte() = Nothing
            AddHandler Reader.ReaderStateChanged, Sub(sender, e) States.Add(e.State)
            AddHandler Reader.AnalyzerDataReceived, Sub(sender, e) Data = e.Data
            Host.Controls.Add(Reader)
            Host.Show()
            Try
                Reader.Open()
                Assert.True(PumpUntil(Function() Data IsNot Nothing))
                Assert.Equal(Frame, Data)
                ' Only the first three state changes are checked: open, then in sequence, then
                ' synced.
                Assert.Equal({ReaderState.Open, ReaderState.InSeq, ReaderState.Synced}, States.Take(3).ToArray())
            Finally
                Reader.Close()
                StopAnalyzer(Analyzer, "COM7")
            End Try
        End Using
    End Sub

    <Theory>
    <InlineData("COM0")>
    <InlineData("COM05")>
    <InlineData("LPT1")>
    <InlineData("")>
    Sub ReaderRefusesAnInvalidPortName(PortName As String)
        Using Reader As New AnalyzerReader With {.NumBins = AnalyzerBinCount.Bins10, .PortName = PortName}
            ' Each of these names must fail to open, and the reader must remain unchecked.
            Assert.ThrowsAny(Of Exception)(Sub() Reader.Open())
            Assert.False(Reader.Checked)
        End Using
    End Sub
End Class
