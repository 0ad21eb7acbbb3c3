' Part of the main form, this code turns text fields received from the device into label, group
' box and track bar displays. It also loads an Intel HEX firmware image and sends it over the
' serial port with XMODEM-CRC, and it sends one-line text commands from buttons and check boxes.
' Option Compare Text makes string comparisons such as the Select Case on status text
' case-insensitive. Labels keep a second copy of their normal text in Tag: UpdateStatus writes it,
' and DisplayStatusFlags restores it when an alarm bit clears. The firmware path disables Timer1,
' sends a reset, and runs XmodemSend to completion inside the click handler before re-enabling the
' timer.
Option Compare Text

Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Container for designer-created components; Dispose releases it before the base form is
    ''' disposed.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Carries every text command and the XMODEM firmware transfer; the handlers below call
    ''' CloseSerialPort when a write to it throws.
    ''' </summary>
    Friend WithEvents SerialPort1 As System.IO.Ports.SerialPort
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    ''' <summary>
    ''' Disabled for the length of the firmware transfer so that its handler does not run while
    ''' XmodemSend is reading the port.
    ''' </summary>
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents ToolStripProgressBar1 As System.Windows.Forms.ToolStripProgressBar
    ''' <summary>
    ''' Shows the thermostat alarm text set by DisplayStatusFlags, or its Tag text when no alarm bit
    ''' is set.
    ''' </summary>
    Friend WithEvents Label44 As System.Windows.Forms.Label
    Friend WithEvents Label26 As System.Windows.Forms.Label
    ''' <summary>
    ''' Unit caption, mAH or AH, written by the BatteryScale routines.
    ''' </summary>
    Friend WithEvents Label66 As System.Windows.Forms.Label
    ''' <summary>
    ''' Label65 and Label64 are read with CInt by AutoScaleBatteryEnergy to choose the battery
    ''' scale, so their text has to be numeric.
    ''' </summary>
    Friend WithEvents Label65 As System.Windows.Forms.Label
    Friend WithEvents Label64 As System.Windows.Forms.Label
    ''' <summary>
    ''' Label63 down to Label53 are the eleven tick captions of the battery track bars, running from
    ''' the positive end to the negative end.
    ''' </summary>
    Friend WithEvents Label63 As System.Windows.Forms.Label
    Friend WithEvents Label62 As System.Windows.Forms.Label
    Friend WithEvents Label61 As System.Windows.Forms.Label
    Friend WithEvents Label60 As System.Windows.Forms.Label
    Friend WithEvents Label59 As System.Windows.Forms.Label
    Friend WithEvents Label58 As System.Windows.Forms.Label
    Friend WithEvents Label57 As System.Windows.Forms.Label
    Friend WithEvents Label56 As System.Windows.Forms.Label
    Friend WithEvents Label55 As System.Windows.Forms.Label
    Friend WithEvents Label54 As System.Windows.Forms.Label
    Friend WithEvents Label53 As System.Windows.Forms.Label
    ''' <summary>
    ''' TrackBar3 and TrackBar2 are rescaled together by every BatteryScale routine, so they always
    ''' share Minimum, Maximum and TickFrequency.
    ''' </summary>
    Friend WithEvents TrackBar3 As System.Windows.Forms.TrackBar
    Friend WithEvents TrackBar2 As System.Windows.Forms.TrackBar

#Region "Telemetry update functions"

    ''' <summary>
    ''' Tag always receives the newest text, even when Text is left unchanged, so a cleared alarm
    ''' can later restore it. The check box only follows the words Enabled or Disabled; any other
    ''' suffix leaves it unchanged.
    ''' </summary>
    Private Sub UpdateStatus(ByVal LabelText As String, ByVal LabelControl As System.Windows.Forms.Label, ByVal CheckBoxControl As System.Windows.Forms.CheckBox)
        LabelControl.Tag = LabelText
        ' A red background means an alarm text is on display; the normal text waits in Tag instead
        ' of overwriting the alarm.
        If LabelControl.BackColor <> Color.Red Then LabelControl.Text = LabelText
        ' Everything from the fifth character on is compared, so "Pay:Enabled" gives "Enabled" and
        ' checks the box. This compare is case-insensitive because of Option Compare Text.
        Select Case Mid(LabelText, 5)
            Case "Enabled"
                CheckBoxControl.Checked = True
            Case "Disabled"
                CheckBoxControl.Checked = False
        End Select
    End Sub

    ''' <summary>
    ''' Parses the number after "=" and paints the label white on red when the number is at or above
    ''' Limit; otherwise it resets the colours.
    ''' </summary>
    Private Sub CheckLimits(ByVal LabelText As String, ByVal Limit As Double, ByVal LabelControl As System.Windows.Forms.Label)
        Dim LabelValue As Double
        ' The search for "=" starts at character 3, and four characters after it are parsed. For
        ' example, "Vb=12.6V" finds "=" at 3 and parses "12.6" as 12.6.
        If Double.TryParse(Mid(LabelText, InStr(3, LabelText, "=", vbTextCompare) + 1, 4), LabelValue) Then
            If LabelValue >= Limit Then
                LabelControl.ForeColor = Color.White
                LabelControl.BackColor = Color.Red
            Else
                LabelControl.ForeColor = Color.FromKnownColor(KnownColor.ControlText)
                LabelControl.BackColor = Color.FromKnownColor(KnownColor.Transparent)
            End If
            ' Text is replaced only when the number parses, so malformed input leaves both the
            ' text and the colours as they were.
            LabelControl.Text = LabelText
        End If
    End Sub

    ''' <summary>
    ''' Parses a temperature from the text, moves the track bar, and shows "No sensor" or the text
    ''' coloured against ColourThreshold.
    ''' </summary>
    Private Sub DisplayTemp(ByVal GroupBoxText As String, ByVal ColourThreshold As Integer, ByVal GroupBoxControl As System.Windows.Forms.GroupBox, ByVal TrackBarControl As System.Windows.Forms.TrackBar)
        Dim GroupBoxValue As Integer
        ' "=" is searched for from character 2, and up to four characters are taken after it. For
        ' example, "T=-128" yields "-128", which parses to -128.
        If Integer.TryParse(Mid(GroupBoxText, InStr(2, GroupBoxText, "=", vbTextCompare) + 1, 4), GroupBoxValue) Then

            ' Update trackbar
            If GroupBoxValue < TrackBarControl.Minimum Then
                ' Setting TrackBar.Value outside Minimum..Maximum throws, so out-of-range readings
                ' are pinned to the nearest end.
                TrackBarControl.Value = TrackBarControl.Minimum
            ElseIf GroupBoxValue > TrackBarControl.Maximum Then
                TrackBarControl.Value = TrackBarControl.Maximum
            Else
                TrackBarControl.Value = GroupBoxValue
            End If

            ' Update group box text and background colour
            If GroupBoxValue < -127 Then
                ' A reading below -127 counts as an absent sensor; the track bar has already been
                ' moved to it, or pinned to Minimum.
                GroupBoxControl.Enabled = False
                GroupBoxControl.Text = "No sensor"
                GroupBoxControl.ForeColor = Color.FromKnownColor(KnownColor.ControlText)
                GroupBoxControl.BackColor = Color.FromKnownColor(KnownColor.Transparent)
            Else
                GroupBoxControl.Enabled = True
                GroupBoxControl.Text = GroupBoxText
                ' The threshold is inclusive, so a reading equal to ColourThreshold already turns
                ' red.
                If GroupBoxValue >= ColourThreshold Then
                    GroupBoxControl.ForeColor = Color.White
                    GroupBoxControl.BackColor = Color.Red
                Else
                    GroupBoxControl.ForeColor = Color.FromKnownColor(KnownColor.ControlText)
                    GroupBoxControl.BackColor = Color.FromKnownColor(KnownColor.Transparent)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Parses a speed from the text, moves the track bar, and colours the group box against
    ''' ColourThreshold.
    ''' </summary>
    Private Sub DisplaySpeed(ByVal GroupBoxText As String, ByVal ColourThreshold As Integer, ByVal GroupBoxControl As System.Windows.Forms.GroupBox, ByVal TrackBarControl As System.Windows.Forms.TrackBar)
        Dim GroupBoxValue As Integer
        ' "=" is searched for from character 3, and five characters are taken. For example,
        ' "RPM=12000" finds "=" at 4 and parses "12000".
        If Integer.TryParse(Mid(GroupBoxText, InStr(3, GroupBoxText, "=", vbTextCompare) + 1, 5), GroupBoxValue) Then

            ' Update trackbar
            If GroupBoxValue < TrackBarControl.Minimum Then
                TrackBarControl.Value = TrackBarControl.Minimum
            ElseIf GroupBoxValue > TrackBarControl.Maximum Then
                TrackBarControl.Value = TrackBarControl.Maximum
            Else
                TrackBarControl.Value = GroupBoxValue
            End If

            ' Update group box text and background colour
            GroupBoxControl.Text = GroupBoxText
            ' A reading of zero or below updates only the text; Enabled and the colours keep
            ' whatever an earlier reading set.
            If GroupBoxValue > 0 Then
                GroupBoxControl.Enabled = True
                If GroupBoxValue >= ColourThreshold Then
                    GroupBoxControl.ForeColor = Color.White
                    GroupBoxControl.BackColor = Color.Red
                Else
                    GroupBoxControl.ForeColor = Color.FromKnownColor(KnownColor.ControlText)
                    GroupBoxControl.BackColor = Color.FromKnownColor(KnownColor.Transparent)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Decodes a decimal status byte into alarm texts on Label44 and Label26, falling back to their
    ''' Tag text when the relevant bits are clear.
    ''' </summary>
    Public Sub DisplayStatusFlags(ByVal ByteString As String)
        Dim StatusByte As Integer
        If Integer.TryParse(ByteString, StatusByte) Then
            ' Bits 4-6 are used for PMU/ESM thermostat
            If StatusByte And 16 Then
                ' Bit 4 (16) gates the thermostat bits, and bit 5 takes precedence over bit 6. For
                ' example, 48 shows Overtemperature, 80 shows SOA management, and 96 shows the
                ' normal text because 16 is clear.
                If StatusByte And 32 Then
                    Label44.ForeColor = Color.White
                    Label44.BackColor = Color.Red
                    Label44.Text = "Overtemperature"
                ElseIf StatusByte And 64 Then
                    Label44.ForeColor = Color.White
                    Label44.BackColor = Color.Red
                    Label44.Text = "SOA management"
                Else
                    Label44.ForeColor = Color.FromKnownColor(KnownColor.ControlText)
                    Label44.BackColor = Color.FromKnownColor(KnownColor.Transparent)
                    ' Restores the text that UpdateStatus last stored in Tag.
                    Label44.Text = Label44.Tag
                End If
            Else
                Label44.ForeColor = Color.FromKnownColor(KnownColor.ControlText)
                Label44.BackColor = Color.FromKnownColor(KnownColor.Transparent)
                Label44.Text = Label44.Tag
            End If
        End If

        ' Bit 7 is used for pay load power shed
        If StatusByte And 128 Then
            ' 128 alone, or any value with bit 7 set such as 200, shows the shed alarm.
            Label26.ForeColor = Color.White
            Label26.BackColor = Color.Red
            Label26.Text = "Pay:Shed"
        Else
            Label26.ForeColor = Color.FromKnownColor(KnownColor.ControlText)
            Label26.BackColor = Color.FromKnownColor(KnownColor.Transparent)
            Label26.Text = Label26.Tag
        End If
    End Sub

    ''' <summary>
    ''' Enables the switch group box only while bit 7 of the decimal status byte is set.
    ''' </summary>
    Public Sub DisplayESMStatus(ByVal ByteString As String)
        Dim StatusByte As Integer
        If Integer.TryParse(ByteString, StatusByte) Then
            ' Enable switches only when ESM is ready
            If StatusByte And 128 Then
                ' Only Enabled changes here; the group box text is left for other code to set once
                ' the ESM is ready.
                GroupBox17.Enabled = True
            Else
                ' When the ESM is not ready, the box is disabled, its text set to "Not ready", and
                ' its colours reset.
                GroupBox17.Enabled = False
                GroupBox17.Text = "Not ready"
                GroupBox17.ForeColor = Color.FromKnownColor(KnownColor.ControlText)
                GroupBox17.BackColor = Color.FromKnownColor(KnownColor.Transparent)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows the raw value, then picks one of four track bar scales from the larger magnitude of
    ''' the numbers shown in Label64 and Label65.
    ''' </summary>
    Private Sub AutoScaleBatteryEnergy(ByVal EbValue As String, ByVal TrackBarControl As System.Windows.Forms.TrackBar, ByVal LabelControl As System.Windows.Forms.Label)
        Dim TrackBarValue As Integer
        If Integer.TryParse(EbValue, TrackBarValue) Then
            LabelControl.Text = EbValue
            ' Example: Label64 "-2500" and Label65 "800" give Max(2500, 800) = 2500, which is over
            ' 1000, so BatteryScale3 applies with a range of ±10000.
            Select Case Math.Max(Math.Abs(CInt(Label64.Text)), Math.Abs(CInt(Label65.Text)))
                Case Is > 10000
                    BatteryScale4(TrackBarValue, TrackBarControl)
                Case Is > 1000
                    BatteryScale3(TrackBarValue, TrackBarControl)
                Case Is > 100
                    BatteryScale2(TrackBarValue, TrackBarControl)
                Case Else
                    BatteryScale1(TrackBarValue, TrackBarControl)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Widest scale, ±100000 with ticks every 10000. Each caption unit is 1000 track bar units,
    ''' shown in AH.
    ''' </summary>
    Private Sub BatteryScale4(ByVal TrackBarValue As Integer, ByVal TrackBarControl As System.Windows.Forms.TrackBar)
        Select Case TrackBarControl.Maximum
            Case Is < 100000
                TrackBar2.TickFrequency = 10000
                TrackBar3.TickFrequency = 10000
                TrackBar2.Minimum = -100000
                TrackBar3.Minimum = -100000
                TrackBar2.Maximum = 100000
                TrackBar3.Maximum = 100000
                ' When growing, the range is widened before Value is set, so the new value fits
                ' the range.
                TrackBarControl.Value = TrackBarValue
            Case 100000
                ' Already at this scale: only the value changes, and the captions are not
                ' rewritten.
                TrackBarControl.Value = TrackBarValue
                Exit Sub
        End Select
        Label53.Text = "-100"
        Label54.Text = "-80"
        Label55.Text = "-60"
        Label56.Text = "-40"
        Label57.Text = "-20"
        Label58.Text = "0"
        Label59.Text = "+20"
        Label60.Text = "+40"
        Label61.Text = "+60"
        Label62.Text = "+80"
        Label63.Text = "+100"
        Label66.Text = "AH"
    End Sub

    ''' <summary>
    ''' ±10000 scale with ticks every 1000; captions run from -10 to +10 AH, so each caption unit is
    ''' 1000 track bar units.
    ''' </summary>
    Private Sub BatteryScale3(ByVal TrackBarValue As Integer, ByVal TrackBarControl As System.Windows.Forms.TrackBar)
        Select Case TrackBarControl.Maximum
            Case Is < 10000
                TrackBar2.TickFrequency = 1000
                TrackBar3.TickFrequency = 1000
                TrackBar2.Minimum = -10000
                TrackBar3.Minimum = -10000
                TrackBar2.Maximum = 10000
                TrackBar3.Maximum = 10000
                TrackBarControl.Value = TrackBarValue
            Case 10000
                TrackBarControl.Value = TrackBarValue
                Exit Sub
            Case Is > 10000
                ' When shrinking, Value is set while the wider range still applies, and the range
                ' is narrowed afterwards; TrackBar pulls Value inside the new limits.
                TrackBarControl.Value = TrackBarValue
                TrackBar2.TickFrequency = 1000
                TrackBar3.TickFrequency = 1000
                TrackBar2.Minimum = -10000
                TrackBar3.Minimum = -10000
                TrackBar2.Maximum = 10000
                TrackBar3.Maximum = 10000
        End Select
        Label53.Text = "-10"
        Label54.Text = "-8"
        Label55.Text = "-6"
        Label56.Text = "-4"
        Label57.Text = "-2"
        Label58.Text = "0"
        Label59.Text = "+2"
        Label60.Text = "+4"
        Label61.Text = "+6"
        Label62.Text = "+8"
        Label63.Text = "+10"
        Label66.Text = "AH"
    End Sub

    ''' <summary>
    ''' ±1000 scale with ticks every 100; caption values equal track bar units, shown in mAH.
    ''' </summary>
    Private Sub BatteryScale2(ByVal TrackBarValue As Integer, ByVal TrackBarControl As System.Windows.Forms.TrackBar)
        Select Case TrackBarControl.Maximum
            Case Is < 1000
                TrackBar2.TickFrequency = 100
                TrackBar3.TickFrequency = 100
                TrackBar2.Minimum = -1000
                TrackBar3.Minimum = -1000
                TrackBar2.Maximum = 1000
                TrackBar3.Maximum = 1000
                TrackBarControl.Value = TrackBarValue
            Case 1000
                TrackBarControl.Value = TrackBarValue
                Exit Sub
            Case Is > 1000
                ' Shrinking from a wider scale: set the value first, then narrow the range.
                TrackBarControl.Value = TrackBarValue
                TrackBar2.TickFrequency = 100
                TrackBar3.TickFrequency = 100
                TrackBar2.Minimum = -1000
                TrackBar3.Minimum = -1000
                TrackBar2.Maximum = 1000
                TrackBar3.Maximum = 1000
        End Select
        Label53.Text = "-1000"
        Label54.Text = "-800"
        Label55.Text = "-600"
        Label56.Text = "-400"
        Label57.Text = "-200"
        Label58.Text = "0"
        Label59.Text = "+200"
        Label60.Text = "+400"
        Label61.Text = "+600"
        Label62.Text = "+800"
        Label63.Text = "+1000"
        Label66.Text = "mAH"
    End Sub

    ''' <summary>
    ''' Narrowest scale, ±100 with ticks every 10. It has no growing case because no smaller range
    ''' exists to grow from.
    ''' </summary>
    Private Sub BatteryScale1(ByVal TrackBarValue As Integer, ByVal TrackBarControl As System.Windows.Forms.TrackBar)
        Select Case TrackBarControl.Maximum
            Case 100
                TrackBarControl.Value = TrackBarValue
                Exit Sub
            Case Is > 100
                TrackBarControl.Value = TrackBarValue
                TrackBar2.TickFrequency = 10
                TrackBar3.TickFrequency = 10
                TrackBar2.Minimum = -100
                TrackBar3.Minimum = -100
                TrackBar2.Maximum = 100
                TrackBar3.Maximum = 100
        End Select
        Label53.Text = "-100"
        Label54.Text = "-80"
        Label55.Text = "-60"
        Label56.Text = "-40"
        Label57.Text = "-20"
        Label58.Text = "0"
        Label59.Text = "+20"
        Label60.Text = "+40"
        Label61.Text = "+60"
        Label62.Text = "+80"
        Label63.Text = "+100"
        Label66.Text = "mAH"
    End Sub

#End Region

#Region "Firmware update functions"

    ''' <summary>
    ''' Loads and validates a HEX file, checks the embedded device description, asks for
    ''' confirmation, and then resets the device and sends the image with XmodemSend.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        If OpenFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' A 64 KiB zero-filled image, matching the 16-bit address field of each record; bytes
            ' that no record writes stay zero.
            Dim PmuFirmware(&H10000 - 1) As Byte
            Dim Address As Integer = 0
            Dim HexByteCount As Byte
            Try

                ' Check that the HEX file is OK, and load firmware data into a byte array
                For Each Line As String In IO.File.ReadAllLines(OpenFileDialog1.FileName)
                    ' The record's bytes after ':' must sum to zero in the low 8 bits. For
                    ' example, ":00000001FF" gives 00+00+00+01+FF = 0x100, whose low byte is 0.
                    Dim CheckSum As Integer = 0
                    For I As Integer = 2 To Line.Length Step 2
                        CheckSum += CInt("&H" & Mid(Line, I, 2))
                    Next
                    If (CheckSum And &HFF) <> 0 Then
                        MessageBox.Show("Hex file corrupt.", "File Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Exit Sub
                    End If
                    ' The record type sits at characters 8-9: "01" ends the file, "00" carries
                    ' data, and any other type is skipped.
                    Select Case Mid(Line, 8, 2)
                        Case "01"
                            Exit For
                        Case "00"
                            ' The byte count is at characters 2-3, the load address at 4-7, and
                            ' the data starts at character 10 (I = 1 gives 1*2+8).
                            HexByteCount = "&H" & Mid(Line, 2, 2)
                            Address = "&H" & Mid(Line, 4, 4)
                            For I As Integer = 1 To HexByteCount
                                PmuFirmware(Address) = "&H" & Mid(Line, I * 2 + 8, 2)
                                Address += 1
                            Next
                    End Select
                Next
                ' Address now holds the last byte written by the final data record in the file,
                ' which XmodemSend uses as its stop point.
                Address -= 1

            Catch ex As InvalidCastException
                ' CInt on "&H" followed by non-hex characters raises InvalidCastException.
                MessageBox.Show("Invalid file format.", "File Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            Catch ex As Exception
                ' Other failures, such as an unreadable file or an address past the 64 KiB buffer,
                ' show their own message.
                MessageBox.Show(ex.Message)
                Exit Sub
            End Try

            ' Check that the firmware is for a PMU, and extract the description
            Dim HexString As String = System.Text.Encoding.UTF8.GetString(PmuFirmware)
            ' The whole image is decoded as text and searched case-sensitively for a fixed marker,
            ' followed by a null that ends the description.
            Dim Startpos As Integer = InStr(HexString, "Telvedor Engineering", CompareMethod.Binary)
            Dim Endpos As Integer = InStr(Startpos + 1, HexString, vbNullChar, CompareMethod.Binary)
            If Startpos = 0 OrElse Endpos = 0 Then
                MessageBox.Show("Wrong hex file for this device.", "File Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
            ' Steps past the 20-character marker and the two characters that follow it, to the
            ' start of the description.
            Startpos = Startpos + 22
            Dim HexDescr As String = Mid(HexString, Startpos, Endpos - Startpos)
            ' The description must start with the expected device text; any other text is shown so
            ' the user can see what the file is for.
            If Not HexDescr.StartsWith("250W Power Management Unit") Then
                MessageBox.Show("This file contains the following description:" & vbNewLine & vbNewLine & HexDescr & vbNewLine & "Wrong hex file for this device.", "File Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If

            ' Confirm firmware update
            Dim Result As DialogResult = MessageBox.Show("This file contains the following description:" & vbNewLine & vbNewLine & HexDescr & vbNewLine & "Update firmware using this file?", _
            "Firmware Update", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
            If Result = Windows.Forms.DialogResult.Yes Then
                ToolStripStatusLabel1.Visible = False
                ToolStripProgressBar1.Value = 0
                ' One progress step per 128-byte block. For example, Address 0x1FFF gives (8191 >>
                ' 7) + 1 = 64.
                ToolStripProgressBar1.Maximum = (Address >> 7) + 1
                ToolStripProgressBar1.Visible = True
                Try

                    ' Launch Xmodem transfer
                    Button2.Enabled = False
                    Cursor.Current = Cursors.WaitCursor
                    Timer1.Enabled = False
                    ' Stale input is discarded so that the boot loader's start request is not
                    ' confused with earlier telemetry.
                    SerialPort1.DiscardInBuffer()
                    SerialPort1.WriteLine("Reset")      ' Reset PMU to boot loader
                    If XmodemSend(PmuFirmware, Address) Then
                        ToolStripStatusLabel1.Text = "Firmware updated."
                    Else
                        ToolStripStatusLabel1.Text = "Firmware update unsuccessful - please try again."
                    End If
                    ' The receive buffer is emptied before the timer resumes, so text received
                    ' before the transfer is not processed afterwards.
                    RxBuffer = ""
                    Timer1.Enabled = True
                    Button2.Enabled = True

                Catch ex As Exception
                    ToolStripStatusLabel1.Text = "Serial communications error - firmware update unsuccessful."
                    ' Any serial exception during the transfer closes the port.
                    CloseSerialPort()
                End Try
                ToolStripProgressBar1.Visible = False
                ToolStripStatusLabel1.Visible = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' XMODEM-CRC sender. It waits for the receiver's 'C', sends 133-byte blocks from address 0 up
    ''' to LastAddress, and then sends EOT. It returns True only after the EOT is acknowledged.
    ''' </summary>
    Private Function XmodemSend(ByVal Data() As Byte, ByVal LastAddress As Integer) As Boolean

        ' Send Xmodem start-of-transfer character
        Dim TimeoutTime As DateTime = Now
        Do
            ' Bytes other than 67 ('C', the XMODEM-CRC start request) are read and dropped; if no
            ' 'C' arrives within 1500 ms, the transfer is abandoned.
            If Now.Subtract(TimeoutTime) > TimeSpan.FromMilliseconds(1500) Then
                MessageBox.Show("Could not establish connection with PMU." & vbNewLine & vbNewLine & _
                "Make sure that a PMU is connected to " & SerialPort1.PortName & ", and that it is turned on.", _
                "Communications Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                XmodemSend = False
                Exit Function
            End If
        Loop While SerialPort1.BytesToRead <= 0 OrElse SerialPort1.ReadByte <> 67

        ' Send PMU firmware in 128-byte blocks
        Dim Address As Integer = 0
        Dim Checksum As Integer
        Dim Retries As Integer
        ' Block layout: SOH, block number, its complement, 128 data bytes in 3..130, and the CRC
        ' high and low bytes in 131..132.
        Dim XmodemBlock(0 To 132) As Byte
        XmodemBlock(0) = 1             ' Start of 128-byte block
        ' The block number is incremented before each send, so the first block goes out as 1.
        XmodemBlock(1) = 0             ' Block number (limited to 255)
        ' Whole 128-byte blocks are sent until Address passes LastAddress, so the last block also
        ' carries whatever Data holds after it (zero where no record wrote).
        Do
            ToolStripProgressBar1.Value = (Address >> 7) + 1

            ' Calculate checksum and copy data into Xmodem block
            Checksum = 0   ' CCITT implementation
            For M As Integer = 3 To 130
                XmodemBlock(M) = Data(Address)
                Address += 1
                Checksum = Checksum Xor (CInt(XmodemBlock(M)) << 8)
                For N As Byte = 0 To 7
                    If Checksum And &H8000 Then
                        Checksum = (Checksum << 1) Xor &H1021
                        ' Masking is needed only here: a plain shift with bit 15 clear cannot
                        ' leave 16 bits.
                        Checksum = Checksum And &HFFFF
                    Else
                        Checksum <<= 1
                    End If
                Next
            Next

            ' Increment block number
            If XmodemBlock(1) = &HFF Then
                ' Block numbers wrap from 255 to 0.
                XmodemBlock(1) = 0
            Else
                XmodemBlock(1) += 1
            End If
            XmodemBlock(2) = Not (XmodemBlock(1))

            ' Append checksum
            XmodemBlock(131) = CByte((Checksum >> 8) And &HFF)
            XmodemBlock(132) = CByte(Checksum And &HFF)

            ' Send block
            Retries = 0
            ' Each block is sent at most 10 times; any reply other than ACK (6), such as NAK,
            ' causes a resend.
            Do
                Retries += 1
                If Retries > 10 Then
                    MessageBox.Show("Xmodem block retransmission limit exceeded." & vbNewLine & vbNewLine & _
                    "Firmware update aborted.", "Communications Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    XmodemSend = False
                    Exit Function
                End If
                ' Old bytes are dropped so that the next byte read is the reply to this block.
                SerialPort1.DiscardInBuffer()
                SerialPort1.Write(XmodemBlock, 0, 133)

                ' Check for acknowledge
                TimeoutTime = Now
                Do
                    ' If no reply byte arrives within 100 ms, the whole transfer is aborted rather
                    ' than the block being retried.
                    If Now.Subtract(TimeoutTime) > TimeSpan.FromMilliseconds(100) Then
                        MessageBox.Show("Xmodem block acknowledge not received." & vbNewLine & vbNewLine & _
                        "Firmware update aborted.", "Communications Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        XmodemSend = False
                        Exit Function
                    End If
                Loop While SerialPort1.BytesToRead <= 0
            Loop While SerialPort1.ReadByte <> 6
        Loop While Address <= LastAddress

        ' Send Xmodem end-of-transfer character
        XmodemBlock(0) = 4
        ' EOT (4) is reused in byte 0 of the block buffer and is sent at most twice, each time
        ' waiting 100 ms for an ACK.
        Retries = 0
        Do
            Retries += 1
            If Retries > 2 Then
                MessageBox.Show("Xmodem EOT retransmission limit exceeded." & vbNewLine & vbNewLine & _
                "Firmware update aborted.", "Communications Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                XmodemSend = False
                Exit Function
            End If
            SerialPort1.DiscardInBuffer()
            SerialPort1.Write(XmodemBlock, 0, 1)

            ' Check for acknowledge
            TimeoutTime = Now
            Do
                If Now.Subtract(TimeoutTime) > TimeSpan.FromMilliseconds(100) Then
                    MessageBox.Show("Xmodem EOT acknowledge not received." & vbNewLine & vbNewLine & _
                    "Firmware update aborted.", "Communications Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    XmodemSend = False
                    Exit Function
                End If
            Loop While SerialPort1.BytesToRead <= 0
        Loop While SerialPort1.ReadByte <> 6
        XmodemSend = True

    End Function

#End Region

#Region "Button and checkbox click handlers"

    ''' <summary>
    ''' Shared handler for five check boxes whose Tag holds the output name sent to the device.
    ''' </summary>
    Private Sub CheckBox_Click(sender As Object, e As EventArgs) Handles CheckBox20.Click, CheckBox21.Click, _
    CheckBox22.Click, CheckBox23.Click, CheckBox24.Click
        Dim CheckBox As CheckBox = DirectCast(sender, CheckBox)
        Try
            If CheckBox.Checked Then
                ' Confirm a shutdown of all solid state outputs
                If CheckBox.Tag.ToString = "A+S" Then
                    ' Turning off the "A+S" outputs needs a Yes; No is the default button.
                    Dim Result As DialogResult = MessageBox.Show("Are you sure that you want to turn the avionics and servo outputs off?" & vbNewLine & vbNewLine & _
                    "If the control link is dependent on avionics power, this action may be irreversible.", _
                    "Confirm shutdown of avionics and servo outputs", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, _
                    MessageBoxDefaultButton.Button2)
                    If Result <> Windows.Forms.DialogResult.Yes Then Exit Sub
                End If
                ' Sends "Disable <tag>" when the box is checked after the click and "Enable <tag>"
                ' when it is unchecked.
                SerialPort1.WriteLine("Disable " & CheckBox.Tag.ToString)
                ToolStripStatusLabel1.Text = "Disable " & CheckBox.Tag.ToString & " command sent."
            Else
                SerialPort1.WriteLine("Enable " & CheckBox.Tag.ToString)
                ToolStripStatusLabel1.Text = "Enable " & CheckBox.Tag.ToString & " command sent."
            End If
        Catch ex As Exception
            ToolStripStatusLabel1.Text = "Serial communications error - command not sent."
            CloseSerialPort()
        End Try
    End Sub

    ''' <summary>
    ''' Sends "Start" only after a warning dialog whose default button is No.
    ''' </summary>
    Private Sub Button7_Click(sender As Object, e As EventArgs) Handles Button7.Click
        Dim Result As DialogResult = MessageBox.Show("The engine is about to be started.  Make sure that the propellor and any other moving parts are clear." & vbNewLine & vbNewLine & "Do you wish to proceed?", _
        "Confirm engine starting", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2)
        If Result = Windows.Forms.DialogResult.Yes Then
            Try
                SerialPort1.WriteLine("Start")
                ToolStripStatusLabel1.Text = "Starting the engine."
            Catch ex As Exception
                ToolStripStatusLabel1.Text = "Serial communications error - engine not started."
                CloseSerialPort()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Sends "Stop" without confirmation.
    ''' </summary>
    Private Sub Button6_Click(sender As Object, e As EventArgs) Handles Button6.Click
        Try
            SerialPort1.WriteLine("Stop")
            ToolStripStatusLabel1.Text = "Engine starter de-activated."
        Catch ex As Exception
            ToolStripStatusLabel1.Text = "Serial communications error - engine starter not de-activated."
            CloseSerialPort()
        End Try
    End Sub

    ''' <summary>
    ''' Sends the same "Reset" line used before a firmware transfer, but no transfer follows and the
    ''' timer stays enabled.
    ''' </summary>
    Private Sub Button8_Click(sender As Object, e As EventArgs) Handles Button8.Click
        Try
            SerialPort1.WriteLine("Reset")
            ToolStripStatusLabel1.Text = "Reset command sent."
        Catch ex As Exception
            ToolStripStatusLabel1.Text = "Serial communications error - command not sent."
            CloseSerialPort()
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' The base Dispose runs in Finally, so the form is disposed even if disposing components
    ''' throws.
    ''' </summary>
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

End Class
