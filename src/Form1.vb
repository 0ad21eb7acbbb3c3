' Drives a serial-port device from a Windows Forms window: a toggle button opens and closes the
' port, a timer polls for incoming text lines and routes them to status controls, and buttons read
' the device configuration into controls, write the controls back as "Set" commands, or check that
' device and controls agree. All received text passes through GetLine, which keeps unfinished data
' in RxBuffer. Timer1_Tick and GetConfigSettings both consume its lines, so GetConfigSettings
' stops the timer while it waits for a reply. OpenSerialPort and CloseSerialPort switch the same
' group of command controls on and off. Every serial error path ends in CloseSerialPort. Option
' Compare Text makes the string Select Case matches below ignore case, so "va=" takes the same
' branch as "Va=".
Option Compare Text


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Received characters that do not yet form a complete line. GetLine appends to it and cuts
    ''' finished lines off the front, and OpenSerialPort empties it so text left from an earlier
    ''' session is never parsed.
    ''' </summary>
    Dim RxBuffer As String = ""
    ''' <summary>
    ''' Counts consecutive timer ticks that produced no line. Any received line resets it, and so
    ''' does opening the port. The warning text treats 300 ticks as 30 seconds.
    ''' </summary>
    Dim LinkTimeout As Integer = 0

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Closes an open port on exit so the timer stops and the port is released before the form goes
    ''' away.
    ''' </summary>
    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If SerialPort1.IsOpen Then
            CloseSerialPort()
        End If
    End Sub

    Private Sub Form1_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' The default thread culture becomes invariant, so on threads that take the default,
        ' Decimal.TryParse and the "00.0" formats in Button4_Click use a period as the decimal
        ' point.
        System.Globalization.CultureInfo.DefaultThreadCurrentCulture = System.Globalization.CultureInfo.InvariantCulture
        System.Globalization.CultureInfo.DefaultThreadCurrentUICulture = System.Globalization.CultureInfo.InvariantCulture

        ' Index 0 is the first of the four entries that Button4_Click turns into the Cbrp values
        ' 0, 1, 3 and 7.
        ComboBox2.SelectedIndex = 0
        ' The port list is filled once here; Button1 rescans it later.
        ComboBox3.Items.AddRange(System.IO.Ports.SerialPort.GetPortNames())
    End Sub

    ''' <summary>
    ''' The button caption holds the connection state. OpenSerialPort sets it to "Close" only after
    ''' a successful open, and CloseSerialPort sets it back to "Open".
    ''' </summary>
    Private Sub Button28_Click(sender As Object, e As EventArgs) Handles Button28.Click
        Cursor.Current = Cursors.WaitCursor

        'If the serial port is not open
        If Button28.Text.StartsWith("Open") Then
            OpenSerialPort()
        Else
            'The serial port is open, we want to close it
            CloseSerialPort()
            ' PortName still holds the name of the port that was just closed, so it can be
            ' reported.
            ToolStripStatusLabel1.Text = "Serial port " & SerialPort1.PortName & " closed."
        End If
    End Sub

    ''' <summary>
    ''' Needs a selected port, because SelectedItem.ToString fails on Nothing. Button28 is enabled
    ''' only while ComboBox3 has a selection. A bad name, a failed open or a failed write jumps to
    ''' the message box before any control is enabled.
    ''' </summary>
    Private Sub OpenSerialPort()
        Try
            SerialPort1.PortName = ComboBox3.SelectedItem.ToString()
            SerialPort1.Open()

            ' The link counter and receive buffer are reset before the timer starts, so the first
            ' tick counts from zero and parses only new data.
            LinkTimeout = 0
            RxBuffer = ""
            Timer1.Enabled = True

            'Update the UI
            SerialPort1.WriteLine("Show") 'get a status report
            ' These are the controls that send commands or show device settings; CloseSerialPort
            ' disables exactly this set again.
            Button2.Enabled = True
            Button3.Enabled = True
            Button4.Enabled = True
            Button5.Enabled = True
            Panel1.Enabled = True
            Panel2.Enabled = True
            Panel3.Enabled = True
            Panel4.Enabled = True
            GroupBox3.Enabled = True
            ' Port choice and rescan stay locked while connected, so PortName cannot change under
            ' an open port.
            ComboBox3.Enabled = False
            Button1.Enabled = False

            Button28.Text = "Close"
            ToolStripStatusLabel1.Text = "Serial port " & SerialPort1.PortName & " opened."

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the UI and stops the timer before closing, so a tick cannot call GetLine on a port
    ''' that is going away. A failing Close is only reported, and the UI stays in the closed state
    ''' either way. GetLine, GetConfigSettings and Button4_Click call it when serial I/O throws.
    ''' </summary>
    Private Sub CloseSerialPort()
        Button28.Text = "Open"
        Button1.Enabled = True
        ComboBox3.Enabled = True

        GroupBox3.Enabled = False

        Panel3.Enabled = False
        Panel2.Enabled = False
        Panel1.Enabled = False
        Panel4.Enabled = False

        Button5.Enabled = False
        Button4.Enabled = False
        Button3.Enabled = False
        Button2.Enabled = False

        Timer1.Enabled = False

        Try
            SerialPort1.Close()
        Catch ex As Exception
            MessageBox.Show("The serial port " & SerialPort1.PortName & " has become invalid for some reason.  Check your connections, rescan for available ports and try to open the serial port again.", "Communications Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Opening needs a port name, so the open button follows whether anything is selected.
    ''' </summary>
    Private Sub ComboBox3_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox3.SelectedIndexChanged
        If (ComboBox3.SelectedItem Is Nothing) Then
            Button28.Enabled = False
        Else
            Button28.Enabled = True
        End If
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' Clearing the selection first raises SelectedIndexChanged with Nothing, which disables
        ' Button28 until a port is picked from the new list.
        ComboBox3.SelectedItem = Nothing
        ComboBox3.Items.Clear()
        ComboBox3.Items.AddRange(System.IO.Ports.SerialPort.GetPortNames())
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        Dim Results As String
        Dim Index As Integer
        Dim ResultsFound As Integer

        Cursor.Current = Cursors.WaitCursor

        ' The reply starts with "Configuration" and the settings follow its first colon. An empty
        ' string from a failed write has no colon and takes the retry branch.
        Results = GetConfigSettings()
        Index = InStr(Results, ":", CompareMethod.Text)
        If (Index > 0) Then
            ResultsFound = DisplayConfigSettings(Mid(Results, Index + 1))
            ' Twelve is the number of keys DisplayConfigSettings recognises: nine numeric values
            ' plus S0, Ps and Cbrp. A key repeated in the reply is counted each time.
            If ResultsFound >= 12 Then
                ToolStripStatusLabel1.Text = "Configuration settings read from device."
            Else
                ToolStripStatusLabel1.Text = "Some configuration settings not reported by device."
                MessageBox.Show("Some configuration settings were not reported by the PMU." _
                                & vbNewLine _
                                & vbNewLine _
                                & "The most likely cause of unreported settings is older firmware not reporting the CAN interface settings.  Make sure that the PMU is running firmware version 1.17 or later." _
                                , "Incomplete data set", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        Else
            ToolStripStatusLabel1.Text = "Error reading configuration settings - please try again."
        End If
    End Sub

    ''' <summary>
    ''' Returns the first line starting with "Configuration" after sending "Show", and discards any
    ''' other lines that arrive first. The timer is off meanwhile so Timer1_Tick cannot consume the
    ''' reply. After a failed write it returns "" and leaves the timer off, because the port has
    ''' been closed.
    ''' </summary>
    Private Function GetConfigSettings() As String
        Dim Line As String
        Dim StartTime As Date

        Timer1.Enabled = False
        Try
            SerialPort1.WriteLine("Show")
        Catch ex As Exception
            ToolStripStatusLabel1.Text = "Serial communications error - configuration settings not read."
            CloseSerialPort()

            Return ""
        End Try

        Line = ""
        StartTime = Now

        Do
            'Check to see if we have timed out
            If Now.Subtract(StartTime) > TimeSpan.FromMilliseconds(100) Then
                MessageBox.Show("No response received from PMU." _
                                & vbNewLine _
                                & vbNewLine _
                                & "Make sure that a PMU is connected to " & SerialPort1.PortName & ", and that it is turned on.", "Communications Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Do
            End If

            Line = GetLine()
        Loop While Line.StartsWith("Configuration") <> True

        GetConfigSettings = Line

        ' Polling resumes only when the function runs to its end; the early return after a write
        ' failure skips this.
        Timer1.Enabled = True
    End Function

    ''' <summary>
    ''' Splits the reply on spaces and treats each token as key=value, with the key taken up to and
    ''' including the first "=". Each recognised key writes its value into one control and adds 1 to
    ''' the returned count when the value parses. A token with no "=" gets the key "" and matches
    ''' nothing.
    ''' </summary>
    Private Function DisplayConfigSettings(ByVal Parameters As String) As Integer
        Dim Settings As String()
        Dim Parameter As String
        Dim Partcode As String
        Dim ValueToStore As String
        Dim Index As Integer
        Dim ResultsFound As Integer
        Dim ByteValue As Byte

        Settings = Parameters.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)

        ResultsFound = 0
        For Each Parameter In Settings
            ' InStr gives 0 when there is no "=", and Mid with length 0 gives "".
            Partcode = Mid(Parameter, 1, InStr(Parameter, "=", CompareMethod.Text))
            Select Case (Partcode)
                Case "Va="
                    ' Values are read by fixed width from position 4, for example "Va=13.8" gives
                    ' "13.8" and "T0=120" gives "120". Characters past the width are dropped.
                    ValueToStore = Mid(Parameter, 4, 4)
                    ResultsFound = ResultsFound + RangeCheckNumericUpDown(ValueToStore, NumericUpDown1)

                Case "Vp="
                    ValueToStore = Mid(Parameter, 4, 4)
                    ResultsFound = ResultsFound + RangeCheckNumericUpDown(ValueToStore, NumericUpDown2)

                Case "Vs="
                    ValueToStore = Mid(Parameter, 4, 4)
                    ResultsFound = ResultsFound + RangeCheckNumericUpDown(ValueToStore, NumericUpDown3)

                Case "Vb="
                    ValueToStore = Mid(Parameter, 4, 4)
                    ResultsFound = ResultsFound + RangeCheckNumericUpDown(ValueToStore, NumericUpDown4)

                Case "Pp="
                    ValueToStore = Mid(Parameter, 4, 4)
                    ResultsFound = ResultsFound + RangeCheckNumericUpDown(ValueToStore, NumericUpDown5)

                Case "T0="
                    ValueToStore = Mid(Parameter, 4, 3)
                    ResultsFound = ResultsFound + RangeCheckNumericUpDown(ValueToStore, NumericUpDown6)

                Case "Tu="
                    ValueToStore = Mid(Parameter, 4, 3)
                    ResultsFound = ResultsFound + RangeCheckNumericUpDown(ValueToStore, NumericUpDown7)

                Case "CT="
                    ValueToStore = Mid(Parameter, 4, 4)
                    ResultsFound = ResultsFound + RangeCheckNumericUpDown(ValueToStore, NumericUpDown8)

                Case "Ca="
                    ValueToStore = Mid(Parameter, 4, 5)
                    ResultsFound = ResultsFound + RangeCheckNumericUpDown(ValueToStore, NumericUpDown9)

                Case "S0="
                    ' Bits 0 to 6 map to CheckBox1 through CheckBox7, and bit 7 is ignored. For
                    ' example "S0=037" is 32+4+1, which checks CheckBox1, CheckBox3 and CheckBox6.
                    ' A value above 255 or with non-digits fails TryParse and leaves the boxes
                    ' unchanged.
                    If Byte.TryParse(Mid(Parameter, 4, 3), ByteValue) Then
                        CheckBox1.Checked = ((ByteValue And 1) <> 0)
                        CheckBox2.Checked = ((ByteValue And 2) <> 0)
                        CheckBox3.Checked = ((ByteValue And 4) <> 0)
                        CheckBox4.Checked = ((ByteValue And 8) <> 0)
                        CheckBox5.Checked = ((ByteValue And 16) <> 0)
                        CheckBox6.Checked = ((ByteValue And 32) <> 0)
                        CheckBox7.Checked = ((ByteValue And 64) <> 0)
                        ResultsFound = ResultsFound + 1
                    End If

                Case "Ps="
                    ' Only the five low bits are used, mapped to CheckBox10 through CheckBox14.
                    If Byte.TryParse(Mid(Parameter, 4, 3), ByteValue) Then
                        CheckBox10.Checked = ((ByteValue And 1) <> 0)
                        CheckBox11.Checked = ((ByteValue And 2) <> 0)
                        CheckBox12.Checked = ((ByteValue And 4) <> 0)
                        CheckBox13.Checked = ((ByteValue And 8) <> 0)
                        CheckBox14.Checked = ((ByteValue And 16) <> 0)
                        ResultsFound = ResultsFound + 1
                    End If

                Case "Cbrp="
                    ' Only the single character after "Cbrp=" is read. The device values 0, 1, 3
                    ' and 7 (2^n - 1) map back to index n, the inverse of the shift in
                    ' Button4_Click. Any other character leaves ComboBox2 as it was and is not
                    ' counted.
                    ValueToStore = Mid(Parameter, 6, 1)
                    Index = -1
                    Select Case (ValueToStore)
                        Case "0"
                            Index = 0

                        Case "1"
                            Index = 1

                        Case "3"
                            Index = 2

                        Case "7"
                            Index = 3
                    End Select

                    If Index >= 0 Then
                        ComboBox2.SelectedIndex = Index
                        ResultsFound = ResultsFound + 1
                    End If

            End Select
        Next Parameter

        DisplayConfigSettings = ResultsFound
    End Function

    ''' <summary>
    ''' Parses the text and clamps it into the control's Minimum..Maximum before assigning it,
    ''' because NumericUpDown.Value throws outside that range. For example, with Maximum 30, "45.0"
    ''' is stored as 30 and still returns 1. Text that does not parse returns 0 and leaves the
    ''' control unchanged.
    ''' </summary>
    Private Function RangeCheckNumericUpDown(ByVal NumericUpDownValue As String, ByVal NumericUpDownControl As NumericUpDown) As Integer
        Dim Value As Decimal

        If Decimal.TryParse(NumericUpDownValue, Value) Then
            If (Value < NumericUpDownControl.Minimum) Then
                Value = NumericUpDownControl.Minimum
            ElseIf (Value > NumericUpDownControl.Maximum) Then
                Value = NumericUpDownControl.Maximum
            End If

            NumericUpDownControl.Value = Value
            RangeCheckNumericUpDown = 1

        Else
            RangeCheckNumericUpDown = 0
        End If
    End Function

    ''' <summary>
    ''' Sends one "Set key=value" line per setting, in formats that match the widths
    ''' DisplayConfigSettings reads back: 13.8 becomes "13.8", 5.2 becomes "05.2", and 1500 with
    ''' "00000" becomes "01500". No reply is read. If a write throws, the remaining commands are not
    ''' sent, the earlier ones stay sent, and the port is closed.
    ''' </summary>
    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        Dim ByteValue As Byte
        Dim IntValue As Integer

        Cursor.Current = Cursors.WaitCursor
        Try
            SerialPort1.WriteLine("Set Va=" & NumericUpDown1.Value.ToString("00.0"))
            SerialPort1.WriteLine("Set Vp=" & NumericUpDown2.Value.ToString("00.0"))
            SerialPort1.WriteLine("Set Vs=" & NumericUpDown3.Value.ToString("00.0"))
            SerialPort1.WriteLine("Set Vb=" & NumericUpDown4.Value.ToString("00.0"))
            SerialPort1.WriteLine("Set Pp=" & NumericUpDown5.Value.ToString("00.0"))
            SerialPort1.WriteLine("Set T0=" & NumericUpDown6.Value.ToString("000"))
            SerialPort1.WriteLine("Set Tu=" & NumericUpDown7.Value.ToString("000"))
            SerialPort1.WriteLine("Set CT=" & NumericUpDown8.Value.ToString("00.0"))
            SerialPort1.WriteLine("Set Ca=" & NumericUpDown9.Value.ToString("00000"))
            ' Builds the bitmask that DisplayConfigSettings decodes. For example, CheckBox1 and
            ' CheckBox3 checked give 1 Or 4 = 5, which is sent as "005".
            ByteValue = 0
            If (CheckBox1.Checked) Then ByteValue = ByteValue Or 1
            If (CheckBox2.Checked) Then ByteValue = ByteValue Or 2
            If (CheckBox3.Checked) Then ByteValue = ByteValue Or 4
            If (CheckBox4.Checked) Then ByteValue = ByteValue Or 8
            If (CheckBox5.Checked) Then ByteValue = ByteValue Or 16
            If (CheckBox6.Checked) Then ByteValue = ByteValue Or 32
            If (CheckBox7.Checked) Then ByteValue = ByteValue Or 64
            SerialPort1.WriteLine("Set S0=" & ByteValue.ToString("000"))
            ByteValue = 0
            If (CheckBox10.Checked) Then ByteValue = ByteValue Or 1
            If (CheckBox11.Checked) Then ByteValue = ByteValue Or 2
            If (CheckBox12.Checked) Then ByteValue = ByteValue Or 4
            If (CheckBox13.Checked) Then ByteValue = ByteValue Or 8
            If (CheckBox14.Checked) Then ByteValue = ByteValue Or 16
            SerialPort1.WriteLine("Set Ps=" & ByteValue.ToString("000"))
            ' The combo index n becomes 2^n - 1, so indexes 0 to 3 send 0, 1, 3 and 7.
            IntValue = (1 << ComboBox2.SelectedIndex) - 1
            SerialPort1.WriteLine("Set Cbrp=" & IntValue.ToString("0"))

            ToolStripStatusLabel1.Text = "Configuration settings written to device."
        Catch ex As Exception
            ToolStripStatusLabel1.Text = "Serial communications error - configuration settings not written."
            CloseSerialPort()
        End Try
    End Sub

    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        Dim Results As String
        Dim Index As Integer
        Dim ResultsMatched As Integer

        Cursor.Current = Cursors.WaitCursor

        ' Uses the same request and colon split as Button3_Click, but compares the reply with the
        ' controls instead of loading it.
        Results = GetConfigSettings()
        Index = InStr(Results, ":", CompareMethod.Text)
        If (Index > 0) Then
            ResultsMatched = VerifyConfigSettings(Mid(Results, Index + 1))
            ' A result of 12 or more needs every recognised key to be present and equal to its
            ' control.
            If ResultsMatched >= 12 Then
                ToolStripStatusLabel1.Text = "Configuration settings verified (device settings match displayed settings)."
            Else
                ToolStripStatusLabel1.Text = "Device settings do not match displayed settings."
                MessageBox.Show("This is either because the device settings are different to the displayed settings, or some settings were not reported by the PMU." _
                                & vbNewLine _
                                & vbNewLine _
                                & "The most likely cause of unreported settings is older firmware not reporting the CAN interface settings.  Make sure that the PMU is running firmware version 1.17 or later." _
                                , "Settings not verified", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        Else
            ToolStripStatusLabel1.Text = "Error verifying configuration settings - please try again."
        End If
    End Sub

    ''' <summary>
    ''' Uses the same tokenising and fixed-width value slices as DisplayConfigSettings, but counts
    ''' keys whose device value equals the displayed one and changes no control.
    ''' </summary>
    Private Function VerifyConfigSettings(ByVal Parameters As String) As Integer
        Dim Settings As String()
        Dim Parameter As String
        Dim Partcode As String
        Dim ParameterValue As String
        Dim ResultsMatched As Integer
        Dim ByteValue As Byte

        Settings = Parameters.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)

        ResultsMatched = 0
        For Each Parameter In Settings
            Partcode = Mid(Parameter, 1, InStr(Parameter, "=", CompareMethod.Text))
            Select Case (Partcode)
                Case "Va="
                    ParameterValue = Mid(Parameter, 4, 4)
                    ResultsMatched = ResultsMatched + VerifyNumericUpDown(ParameterValue, NumericUpDown1)

                Case "Vp="
                    ParameterValue = Mid(Parameter, 4, 4)
                    ResultsMatched = ResultsMatched + VerifyNumericUpDown(ParameterValue, NumericUpDown2)

                Case "Vs="
                    ParameterValue = Mid(Parameter, 4, 4)
                    ResultsMatched = ResultsMatched + VerifyNumericUpDown(ParameterValue, NumericUpDown3)

                Case "Vb="
                    ParameterValue = Mid(Parameter, 4, 4)
                    ResultsMatched = ResultsMatched + VerifyNumericUpDown(ParameterValue, NumericUpDown4)

                Case "Pp="
                    ParameterValue = Mid(Parameter, 4, 4)
                    ResultsMatched = ResultsMatched + VerifyNumericUpDown(ParameterValue, NumericUpDown5)

                Case "T0="
                    ParameterValue = Mid(Parameter, 4, 3)
                    ResultsMatched = ResultsMatched + VerifyNumericUpDown(ParameterValue, NumericUpDown6)

                Case "Tu="
                    ParameterValue = Mid(Parameter, 4, 3)
                    ResultsMatched = ResultsMatched + VerifyNumericUpDown(ParameterValue, NumericUpDown7)

                Case "CT="
                    ParameterValue = Mid(Parameter, 4, 4)
                    ResultsMatched = ResultsMatched + VerifyNumericUpDown(ParameterValue, NumericUpDown8)

                Case "Ca="
                    ParameterValue = Mid(Parameter, 4, 5)
                    ResultsMatched = ResultsMatched + VerifyNumericUpDown(ParameterValue, NumericUpDown9)

                Case "S0="
                    ' Each checked box flips its bit in the device value, so the result is zero
                    ' only where every bit agrees. For example, device 5 with CheckBox1 and
                    ' CheckBox3 checked gives 5 Xor 1 Xor 4 = 0, a match. Checking CheckBox2 as
                    ' well leaves 2, a mismatch. Masking with 127 ignores bit 7, which has no box.
                    If Byte.TryParse(Mid(Parameter, 4, 3), ByteValue) Then
                        If (CheckBox1.Checked) Then ByteValue = ByteValue Xor 1
                        If (CheckBox2.Checked) Then ByteValue = ByteValue Xor 2
                        If (CheckBox3.Checked) Then ByteValue = ByteValue Xor 4
                        If (CheckBox4.Checked) Then ByteValue = ByteValue Xor 8
                        If (CheckBox5.Checked) Then ByteValue = ByteValue Xor 16
                        If (CheckBox6.Checked) Then ByteValue = ByteValue Xor 32
                        If (CheckBox7.Checked) Then ByteValue = ByteValue Xor 64
                        If ((ByteValue And 127) = 0) Then
                            ResultsMatched = ResultsMatched + 1
                        End If
                    End If

                Case "Ps="
                    If Byte.TryParse(Mid(Parameter, 4, 3), ByteValue) Then
                        If (CheckBox10.Checked) Then ByteValue = ByteValue Xor 1
                        If (CheckBox11.Checked) Then ByteValue = ByteValue Xor 2
                        If (CheckBox12.Checked) Then ByteValue = ByteValue Xor 4
                        If (CheckBox13.Checked) Then ByteValue = ByteValue Xor 8
                        If (CheckBox14.Checked) Then ByteValue = ByteValue Xor 16
                        ' The mask 31 keeps only the five bits that have boxes.
                        If ((ByteValue And 31) = 0) Then
                            ResultsMatched = ResultsMatched + 1
                        End If
                    End If

                Case "Cbrp="
                    ParameterValue = Mid(Parameter, 6, 1)
                    ' Uses the same 0/1/3/7 to index mapping as DisplayConfigSettings; any other
                    ' character counts as not matched.
                    Select Case (ParameterValue)
                        Case "0"
                            If (ComboBox2.SelectedIndex = 0) Then
                                ResultsMatched = ResultsMatched + 1
                            End If

                        Case "1"
                            If (ComboBox2.SelectedIndex = 1) Then
                                ResultsMatched = ResultsMatched + 1
                            End If

                        Case "3"
                            If (ComboBox2.SelectedIndex = 2) Then
                                ResultsMatched = ResultsMatched + 1
                            End If

                        Case "7"
                            If (ComboBox2.SelectedIndex = 3) Then
                                ResultsMatched = ResultsMatched + 1
                            End If

                    End Select
            End Select
        Next Parameter

        VerifyConfigSettings = ResultsMatched
    End Function

    ''' <summary>
    ''' Returns 1 only when the text parses and its Decimal value equals the control's Value, so
    ''' "05.0" matches 5. A device value that DisplayConfigSettings clamped will not match after a
    ''' read.
    ''' </summary>
    Private Function VerifyNumericUpDown(ByVal ParameterValue As String, ByVal NumericUpDownControl As NumericUpDown) As Integer
        Dim Value As Decimal

        VerifyNumericUpDown = 0
        If Decimal.TryParse(ParameterValue, Value) Then
            If (Value = NumericUpDownControl.Value) Then
                VerifyNumericUpDown = 1
            End If
        End If
    End Function

    ''' <summary>
    ''' Non-blocking: returns one complete line, or "" when no full line is buffered, and keeps any
    ''' partial line in RxBuffer for the next call. A read error closes the port and returns "".
    ''' </summary>
    Private Function GetLine() As String
        Dim CRLFPosition As Integer
        Dim Line As String

        Line = ""
        Try
            ' Under Mono, ReadExisting waits for data when none is buffered, so it is called only
            ' when bytes are waiting.
            If SerialPort1.BytesToRead > 0 Then RxBuffer = RxBuffer & SerialPort1.ReadExisting
            ' InStr is 1-based and gives 0 when no LF has arrived yet.
            CRLFPosition = InStr(RxBuffer, vbLf, CompareMethod.Text)
            If (CRLFPosition >= 1) Then
                ' Lines are assumed to end in CR LF, so the character before the LF is dropped
                ' along with it. For example, "Va=13.8" & vbCrLf & "Vs=" has its LF at position 9,
                ' which gives Line "Va=13.8" and leaves "Vs=" buffered. A bare CR LF, or an LF
                ' at the start, gives "", which callers cannot tell apart from "no line yet".
                Line = Mid(RxBuffer, 1, Math.Max(CRLFPosition - 2, 0))
                ' When the LF is the last buffered character, Mid past the end gives "" and the
                ' buffer empties.
                RxBuffer = Mid(RxBuffer, CRLFPosition + 1)
            End If
        Catch ex As Exception
            ToolStripStatusLabel1.Text = "Serial communications error encountered."
            CloseSerialPort()
        End Try

        Return Line
    End Function

    ''' <summary>
    ''' Each tick drains every complete line into Parse, and counts ticks that produce nothing. The
    ''' stale-link warning appears once more than 300 empty ticks pass in a row.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Dim Line As String

        Line = GetLine()
        If Line.Length = 0 Then
            LinkTimeout += 1
            If LinkTimeout > 300 Then
                ToolStripStatusLabel1.Text = "No data received from PMU for > 30 seconds - please check connections."
            End If
        Else
            ' The status text is cleared only if the stale-link warning was showing, so other
            ' messages survive normal traffic.
            If LinkTimeout > 300 Then
                ToolStripStatusLabel1.Text = ""
            End If
            LinkTimeout = 0
            ' Draining stops at the first "". That covers both "no full line yet" and an empty
            ' line, so anything buffered after an empty line waits for the next tick.
            Do While Line.Length <> 0
                Parse(Line)
                Line = GetLine()
            Loop
        End If
    End Sub

    Private Sub Parse(ByVal Parameters As String)
        Dim Settings As String()
        Dim Setting As String
        Dim Parameter As String
        Dim Partcode As String
        Dim Index As Integer

        Settings = Parameters.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)

        ' The first word of a line selects its kind. "Telvedor" replaces the status text, and the
        ' "Firmware" and "Serial" lines append to it, so they must arrive after that line.
        Select Case (Settings(0))
            Case "Telvedor"
                ToolStripStatusLabel1.Text = Parameters

            Case "Firmware"
                ToolStripStatusLabel1.Text &= " | " & Parameters


            Case "Serial"
                ToolStripStatusLabel1.Text &= " | " & Parameters


            ' Configuration lines are ignored here; GetConfigSettings reads them while the timer
            ' is off. The reply to the "Show" sent by OpenSerialPort arrives while the timer runs,
            ' so it is dropped here.
            Case "Configuration"


            ' Tokens are matched on their first four characters. Both "Avi:" and "Ser:" pass
            ' CheckBox20.
            Case "Enabled"
                For Each Parameter In Settings
                    Partcode = Mid(Parameter, 1, 4)
                    Select Case (Partcode)
                        Case "Avi:"
                            UpdateStatus(Parameter, Label24, CheckBox20)

                        Case "Ser:"
                            UpdateStatus(Parameter, Label25, CheckBox20)

                        Case "Pay:"
                            UpdateStatus(Parameter, Label26, CheckBox21)

                        Case "BCA:"
                            UpdateStatus(Parameter, Label42, CheckBox22)

                        Case "BCB:"
                            UpdateStatus(Parameter, Label43, CheckBox23)

                        Case "Gen:"
                            UpdateStatus(Parameter, Label44, CheckBox24)

                    End Select
                Next

            ' Any other line is read as space-separated key=value readings. Plain keys show the
            ' whole token, for example "Va=13.8", in their label. The others pass the token or its
            ' value to a helper.
            Case Else
                For Each Setting In Settings
                    Index = InStr(Setting, "=", CompareMethod.Text)
                    Partcode = Mid(Setting, 1, Index)

                    Select Case (Partcode)
                        Case "Va="
                            Label6.Text = Setting
                        Case "Vs="
                            Label7.Text = Setting
                        Case "Vp="
                            Label8.Text = Setting
                        ' Keys run up to the "=", so "Vba=" and "Va=" are distinct cases.
                        Case "Vba="
                            Label9.Text = Setting
                        Case "Vbb="
                            Label10.Text = Setting
                        Case "Vg="
                            CheckLimits(Setting, 70, Label11)
                        Case "V28="
                            Label12.Text = Setting

                        Case "Ia="
                            CheckLimits(Setting, 7.5, Label13)
                        Case "Is="
                            CheckLimits(Setting, 10, Label14)
                        Case "Ip="
                            CheckLimits(Setting, 7.5, Label15)
                        Case "Iba="
                            Label16.Text = Setting
                        Case "Ibb="
                            Label17.Text = Setting
                        Case "I28="
                            CheckLimits(Setting, 9, Label19)

                        Case "Eba="
                            ' Passes up to six characters after the "=".
                            AutoScaleBatteryEnergy(Mid(Setting, Index + 1, 6), TrackBar2, Label64)
                        Case "Ebb="
                            AutoScaleBatteryEnergy(Mid(Setting, Index + 1, 6), TrackBar3, Label65)

                        Case "T="
                            DisplayTemp(Setting, 85, GroupBox5, TrackBar1)
                        Case "Tba="
                            DisplayTemp(Setting, 50, GroupBox14, TrackBar4)
                        Case "Tbb="
                            DisplayTemp(Setting, 50, GroupBox15, TrackBar5)
                        Case "Tg="
                            DisplayTemp(Setting, 85, GroupBox16, TrackBar6)
                        Case "Te="
                            ' Te readings are dropped while GroupBox17 is disabled.
                            If (GroupBox17.Enabled) Then
                                DisplayTemp(Setting, 85, GroupBox17, TrackBar7)
                            End If
                        Case "Sg="
                            DisplaySpeed(Setting, 25000, GroupBox18, TrackBar8)
                        Case "R0="
                            ' Passes up to three characters after the "=".
                            DisplayStatusFlags(Mid(Setting, Index + 1, 3))
                        Case "R1="
                            DisplayESMStatus(Mid(Setting, Index + 1, 3))
                    End Select
                Next
        End Select
    End Sub

End Class
