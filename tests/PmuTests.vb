''' <summary>The program's work with the unit, each part tested against the PMU stand-in on /dev/ttyUSB0.</summary>
Public Class PmuTests

    <Fact>
    Public Sub OpenAndClosePort()
        Using Window = ShowWindow()
            OpenPort(Window)
            Dim PortControls() As Control = {Window.Button2, Window.Button3, Window.Button4, Window.Button5, _
                                             Window.Panel1, Window.Panel2, Window.Panel3, Window.Panel4, Window.GroupBox3}
            Assert.True(Window.SerialPort1.IsOpen)
            Assert.Equal("Close", Window.Button28.Text)
            Assert.StartsWith("Telvedor", Window.ToolStripStatusLabel1.Text)
            Assert.All(PortControls, Sub(PortControl) Assert.True(PortControl.Enabled))
            ' While the port is open the port list is disabled; closing the port below enables it
            ' again.
            Assert.False(Window.ComboBox3.Enabled)

            Click(Window.Button28)
            Assert.False(Window.SerialPort1.IsOpen)
            Assert.Equal("Open", Window.Button28.Text)
            ' StandInPort is the name put into the port list by OpenPort, so the closed message
            ' names the same port.
            Assert.Equal("Serial port " & StandInPort & " closed.", Window.ToolStripStatusLabel1.Text)
            Assert.All(PortControls, Sub(PortControl) Assert.False(PortControl.Enabled))
            Assert.True(Window.ComboBox3.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub ReadConfiguration()
        Using Window = ShowWindow()
            OpenPort(Window)
            Click(Window.Button3)
            Assert.Equal("Configuration settings read from device.", Window.ToolStripStatusLabel1.Text)
            Assert.Equal({13.8D, 12D, 6D, 14.4D, 11.5D, 60D, 30D, 5D, 5000D}, _
                         {Window.NumericUpDown1.Value, Window.NumericUpDown2.Value, Window.NumericUpDown3.Value, _
                          Window.NumericUpDown4.Value, Window.NumericUpDown5.Value, Window.NumericUpDown6.Value, _
                          Window.NumericUpDown7.Value, Window.NumericUpDown8.Value, Window.NumericUpDown9.Value})
            ' S0=005, Ps=003, Cbrp=3
            Assert.Equal({True, False, True, False}, {Window.CheckBox1.Checked, Window.CheckBox2.Checked, Window.CheckBox3.Checked, Window.CheckBox4.Checked})
            ' Taking the lowest bit first, 5 gives True, False, True, False and 3 gives True,
            ' True, False, which are the states expected here; Cbrp=3 is expected as index 2.
            Assert.Equal({True, True, False}, {Window.CheckBox10.Checked, Window.CheckBox11.Checked, Window.CheckBox12.Checked})
            Assert.Equal(2, Window.ComboBox2.SelectedIndex)
        End Using
    End Sub

    <Fact>
    Public Sub WriteConfigurationAndReadItBack()
        Using Window = ShowWindow()
            OpenPort(Window)
            Click(Window.Button3)
            Window.NumericUpDown1.Value = 12.5D
            Window.NumericUpDown9.Value = 4321
            Window.CheckBox7.Checked = True
            Window.ComboBox2.SelectedIndex = 3
            Click(Window.Button4)
            Assert.Equal("Configuration settings written to device.", Window.ToolStripStatusLabel1.Text)

            ' Zeroing the controls before reading again ensures that the values asserted below
            ' come from the device and are not left over from the edit.
            Window.NumericUpDown1.Value = 0
            Window.NumericUpDown9.Value = 0
            Window.CheckBox7.Checked = False
            Click(Window.Button3)
            Assert.Equal(12.5D, Window.NumericUpDown1.Value)
            Assert.Equal(4321D, Window.NumericUpDown9.Value)
            Assert.True(Window.CheckBox7.Checked)
            Assert.Equal(3, Window.ComboBox2.SelectedIndex)

            ' The stand-in's settings are put back for the other tests.
            Window.NumericUpDown1.Value = 13.8D
            Window.NumericUpDown9.Value = 5000
            Window.CheckBox7.Checked = False
            Window.ComboBox2.SelectedIndex = 2
            Click(Window.Button4)
        End Using
    End Sub

    <Fact>
    Public Sub VerifyMatchingConfiguration()
        Using Window = ShowWindow()
            OpenPort(Window)
            Click(Window.Button3)
            ' Verify is run right after Read, so the displayed settings are exactly the device's
            ' and must match.
            Click(Window.Button5)
            Assert.Equal("Configuration settings verified (device settings match displayed settings).", Window.ToolStripStatusLabel1.Text)
        End Using
    End Sub

    <Fact>
    Public Sub LiveTelemetry()
        Using Window = ShowWindow()
            OpenPort(Window)
            Dim Energy As String = Window.Label64.Text
            Window.Label6.Text = ""
            Window.Label24.Text = ""
            WaitFor(Function() Window.Label6.Text <> "" AndAlso Window.Label24.Text <> "")
            Assert.Equal("Va=13.8", Window.Label6.Text)
            Assert.Equal("Ia=2.1", Window.Label13.Text)
            Assert.Equal("Avi:Enabled", Window.Label24.Text)
            Assert.True(Window.CheckBox20.Checked)
            Assert.Equal("Pay:Disabled", Window.Label26.Text)
            Assert.False(Window.CheckBox21.Checked)
            Assert.Equal("T=" & Window.TrackBar1.Value, Window.GroupBox5.Text)
            Assert.InRange(Window.TrackBar1.Value, 34, 36)
            Assert.Equal("Sg=0", Window.GroupBox18.Text)
            ' The batteries supply the load, so their energy counts down.
            WaitFor(Function() Window.Label64.Text <> Energy, 5000)
            ' With Avi and Ser on and the engine stopped, each battery takes -(2.1 + 1.5) / 2 =
            ' -1.8 A, and EnergyA falls by 0.5 per report; CInt rounds -0.5 to 0, so the shown
            ' value can need two reports to change.
            Assert.True(CInt(Window.Label64.Text) < 0)
            Assert.Equal(CInt(Window.Label64.Text), Window.TrackBar2.Value)
        End Using
    End Sub

    <Fact>
    Public Sub SwitchOutputs()
        Using Window = ShowWindow()
            OpenPort(Window)
            WaitFor(Function() Window.Label26.Text = "Pay:Disabled")
            Click(Window.CheckBox21)
            Assert.Equal("Enable Pay command sent.", Window.ToolStripStatusLabel1.Text)
            WaitFor(Function() Window.CheckBox21.Checked AndAlso Window.Label26.Text = "Pay:Enabled")
            Click(Window.CheckBox21)
            Assert.Equal("Disable Pay command sent.", Window.ToolStripStatusLabel1.Text)
            WaitFor(Function() Not Window.CheckBox21.Checked AndAlso Window.Label26.Text = "Pay:Disabled")

            ' Turning avionics and servo off asks first; answered No, nothing is sent.
            MessageBoxAnswer = DialogResult.No
            Click(Window.CheckBox20)
            ' The watchdog timer in ShowWindow records each modal box's caption and answers it
            ' with MessageBoxAnswer; exactly one box is expected.
            Assert.Equal({"Confirm shutdown of avionics and servo outputs"}, MessageBoxCaptions)
            Assert.DoesNotContain("A+S", Window.ToolStripStatusLabel1.Text)
        End Using
    End Sub

    <Fact>
    Public Sub StartAndStopEngine()
        Using Window = ShowWindow()
            OpenPort(Window)
            MessageBoxAnswer = DialogResult.Yes
            Click(Window.Button7)
            Assert.Equal({"Confirm engine starting"}, MessageBoxCaptions)
            Assert.Equal("Starting the engine.", Window.ToolStripStatusLabel1.Text)
            WaitFor(Function() Window.TrackBar8.Value > 0)
            Assert.Equal("Sg=" & Window.TrackBar8.Value, Window.GroupBox18.Text)

            Click(Window.Button6)
            Assert.Equal("Engine starter de-activated.", Window.ToolStripStatusLabel1.Text)
            ' Stop clears EngineRunning and the next report carries Sg=0.
            WaitFor(Function() Window.GroupBox18.Text = "Sg=0")
        End Using
    End Sub

    <Fact>
    Public Sub ResetUnit()
        Using Window = ShowWindow()
            OpenPort(Window)
            Click(Window.Button8)
            Assert.Equal("Reset command sent.", Window.ToolStripStatusLabel1.Text)
            ' The boot loader sends no telemetry, then the unit returns to normal operation.
            Dim Clock As Stopwatch = Stopwatch.StartNew()
            ' The first 300 ms let any report already on its way before the Reset be taken in
            ' before the label is cleared.
            WaitFor(Function() Clock.ElapsedMilliseconds > 300)
            Window.Label6.Text = ""
            WaitFor(Function() Clock.ElapsedMilliseconds > 2000)
            Assert.Equal("", Window.Label6.Text)
            WaitFor(Function() Window.Label6.Text <> "", 5000)
        End Using
    End Sub

    <Fact>
    Public Sub FirmwareImageGoesAcrossByXmodem()
        Using Window = ShowWindow()
            OpenPort(Window)
            ' Past 255 blocks, so the block number wraps to 0.
            Dim Image(&H10000 - 1) As Byte
            ' &H8100 \ 128 = 258, so the image fills blocks up to 259, past block number 255, and
            ' the progress bar maximum below is (&H8100 >> 7) + 1 = 259.
            Dim LastAddress As Integer = &H8100
            For Address As Integer = 0 To LastAddress
                ' Varying bytes make a dropped, doubled or shifted block change the written file.
                Image(Address) = CByte(Address * 7 And 255)
            Next
            Text.Encoding.ASCII.GetBytes("Telvedor Engineering: 250W Power Management Unit test image" & vbNullChar).CopyTo(Image, &H100)
            ' As Button2_Click does after the file dialog and its confirmation.
            Window.ToolStripProgressBar1.Maximum = CInt(LastAddress >> 7) + 1
            Window.Timer1.Enabled = False
            ' Discarding the input buffer keeps telemetry already received from being read as
            ' XMODEM replies.
            Window.SerialPort1.DiscardInBuffer()
            Window.SerialPort1.WriteLine("Reset")
            Assert.True(CallPrivate(Window, "XmodemSend", Image, LastAddress))
            Assert.Equal(Image.Take((LastAddress \ 128 + 1) * 128), IO.File.ReadAllBytes(Environment.GetEnvironmentVariable("PMU_IMAGE")))
        End Using
    End Sub

    <Fact>
    Public Sub ClosingTheWindowClosesThePort()
        ' No Using block here, because Close on a shown, non-modal form also disposes it.
        Dim Window = ShowWindow()
        OpenPort(Window)
        Window.Close()
        Assert.Equal("Open", Window.Button28.Text)
        Assert.False(Window.SerialPort1.IsOpen)
    End Sub

End Class
