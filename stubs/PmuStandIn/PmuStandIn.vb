' PMU stand-in: not part of the program. The 250 W power management unit is a device that can't
' be had here, so this console program plays the unit's side of the serial line protocol that
' Form1 uses, on the device end of the virtual serial port that stubs/pmu.sh makes. Its readings
' are made up from its own state; its boot loader takes a firmware image by XMODEM-CRC and writes
' it to the file named by its second argument.
' Usage: PmuStandIn.exe <device port> <image file>
Module PmuStandIn

    ' The twelve settings in the order and widths that the Configuration line reports.
    ReadOnly SettingKeys() As String = {"Va", "Vp", "Vs", "Vb", "Pp", "T0", "Tu", "CT", "Ca", "S0", "Ps", "Cbrp"}
    ReadOnly Settings As New Dictionary(Of String, String) From {
        {"Va", "13.8"}, {"Vp", "12.0"}, {"Vs", "06.0"}, {"Vb", "14.4"}, {"Pp", "11.5"}, {"T0", "060"},
        {"Tu", "030"}, {"CT", "05.0"}, {"Ca", "05000"}, {"S0", "005"}, {"Ps", "003"}, {"Cbrp", "3"}}
    ReadOnly OutputNames() As String = {"Avi", "Ser", "Pay", "BCA", "BCB", "Gen"}
    ReadOnly Outputs As New Dictionary(Of String, Boolean) From {
        {"Avi", True}, {"Ser", True}, {"Pay", False}, {"BCA", True}, {"BCB", True}, {"Gen", True}}

    Dim Port As SerialPort
    Dim ImagePath As String
    Dim EngineRunning As Boolean
    Dim EnergyA As Double
    Dim EnergyB As Double
    ReadOnly Noise As New Random()

    ' Boot loader state: BootLoader is set from Reset until EOT or until it gives up.
    Dim BootLoader As Boolean
    Dim BlockNumber As Byte
    Dim Image As New List(Of Byte)
    Dim LastBootActivity As Long
    Dim LastRequest As Long

    Sub Main(Args As String())
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        ImagePath = Args(1)
        Port = New SerialPort(Args(0))
        Port.Open()
        Console.WriteLine("PMU stand-in on " & Args(0) & ", firmware images are written to " & ImagePath)

        Dim Received As New List(Of Byte)
        Dim Clock As Stopwatch = Stopwatch.StartNew()
        Dim NextReport As Long = 1000
        Do
            If Port.BytesToRead > 0 Then
                Dim Bytes(Port.BytesToRead - 1) As Byte
                Received.AddRange(Bytes.Take(Port.Read(Bytes, 0, Bytes.Length)))
            Else
                Threading.Thread.Sleep(5)
            End If

            If BootLoader Then
                ReceiveXmodem(Received, Clock.ElapsedMilliseconds)
            Else
                Dim LineEnd As Integer = Received.IndexOf(10)
                Do While LineEnd >= 0
                    Command(Text.Encoding.ASCII.GetString(Received.ToArray(), 0, LineEnd).TrimEnd(ChrW(13)))
                    Received.RemoveRange(0, LineEnd + 1)
                    If BootLoader Then
                        LastBootActivity = Clock.ElapsedMilliseconds
                        LastRequest = LastBootActivity
                        Port.Write("C")
                        Exit Do
                    End If
                    LineEnd = Received.IndexOf(10)
                Loop
                If Clock.ElapsedMilliseconds >= NextReport Then
                    NextReport = Clock.ElapsedMilliseconds + 1000
                    SendTelemetry()
                End If
            End If
        Loop
    End Sub

    Sub SendLine(Line As String)
        Port.Write(Line & vbCrLf)
    End Sub

    Sub Command(Line As String)
        Dim Words() As String = Line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If Words.Length = 0 Then Exit Sub
        Select Case Words(0)
            Case "Show"
                SendLine("Telvedor PMU stand-in")
                SendLine("Firmware 1.17 (stand-in)")
                SendLine("Serial 000001")
                SendLine("Configuration: " & String.Join(" ", SettingKeys.Select(Function(Key) Key & "=" & Settings(Key))))
                SendOutputs()
            Case "Set"
                Dim Setting() As String = Words(1).Split("="c)
                If Settings.ContainsKey(Setting(0)) Then Settings(Setting(0)) = Setting(1)
            Case "Enable", "Disable"
                For Each Name As String In If(Words(1) = "A+S", {"Avi", "Ser"}, {Words(1)})
                    If Outputs.ContainsKey(Name) Then Outputs(Name) = (Words(0) = "Enable")
                Next
            Case "Start"
                EngineRunning = True
            Case "Stop"
                EngineRunning = False
            Case "Reset"
                Console.WriteLine("Reset: boot loader waiting for a firmware image")
                BootLoader = True
                BlockNumber = 1
                Image.Clear()
        End Select
    End Sub

    Sub SendOutputs()
        SendLine("Enabled " & String.Join(" ", OutputNames.Select(Function(Name) Name & ":" & If(Outputs(Name), "Enabled", "Disabled"))))
    End Sub

    ''' <summary>
    ''' One report a second. Enabled outputs draw current; the batteries share the load, or are
    ''' charged while the engine runs the generator, and their energy counts in mAH.
    ''' </summary>
    Sub SendTelemetry()
        Dim Ia As Double = If(Outputs("Avi"), 2.1, 0)
        Dim Is_ As Double = If(Outputs("Ser"), 1.5, 0)
        Dim Ip As Double = If(Outputs("Pay"), 3.2, 0)
        Dim Charging As Boolean = EngineRunning And Outputs("Gen")
        Dim Iba As Double = If(Charging, If(Outputs("BCA"), 2.0, 0), -(Ia + Is_ + Ip) / 2)
        Dim Ibb As Double = If(Charging, If(Outputs("BCB"), 2.0, 0), -(Ia + Is_ + Ip) / 2)
        EnergyA += Iba * 1000 / 3600
        EnergyB += Ibb * 1000 / 3600

        SendLine("Va=" & If(Outputs("Avi"), Settings("Va"), "00.0") & " Vs=" & If(Outputs("Ser"), Settings("Vs"), "00.0") &
                 " Vp=" & If(Outputs("Pay"), Settings("Vp"), "00.0") & " Vba=" & If(Iba > 0, "13.6", "12.4") &
                 " Vbb=" & If(Ibb > 0, "13.6", "12.4") & " Vg=" & If(Charging, "28.0", "00.0") & " V28=28.0")
        SendLine("Ia=" & Ia.ToString("0.0") & " Is=" & Is_.ToString("0.0") & " Ip=" & Ip.ToString("0.0") &
                 " Iba=" & Iba.ToString("0.0") & " Ibb=" & Ibb.ToString("0.0") & " I28=" & (Ia + Is_ + Ip).ToString("0.0"))
        SendLine("Eba=" & CInt(EnergyA) & " Ebb=" & CInt(EnergyB))
        SendLine("T=" & Noise.Next(34, 37) & " Tba=" & Noise.Next(24, 27) & " Tbb=" & Noise.Next(24, 27) &
                 " Tg=" & If(EngineRunning, Noise.Next(60, 63), 25) & " Te=" & If(EngineRunning, Noise.Next(70, 73), 25) &
                 " Sg=" & If(EngineRunning, Noise.Next(5900, 6100), 0))
        SendLine("R0=000 R1=128")
        SendOutputs()
    End Sub

    ''' <summary>
    ''' XMODEM-CRC receiver: 'C' asks for the image, each 133-byte block is answered with ACK or
    ''' NAK, and EOT ends the transfer. Without a first block for 3 seconds, or any byte for 3
    ''' seconds after it, the unit returns to normal operation.
    ''' </summary>
    Sub ReceiveXmodem(Received As List(Of Byte), Now As Long)
        If Received.Count = 0 Then
            If Now - LastBootActivity > 3000 Then
                Console.WriteLine("Boot loader: no transfer, back to normal operation")
                BootLoader = False
            ElseIf Image.Count = 0 AndAlso Now - LastRequest > 500 Then
                LastRequest = Now
                Port.Write("C")
            End If
            Exit Sub
        End If
        LastBootActivity = Now
        Select Case Received(0)
            Case 4
                IO.File.WriteAllBytes(ImagePath, Image.ToArray())
                Console.WriteLine("Boot loader: " & Image.Count & " bytes written to " & ImagePath)
                BootLoader = False
                Received.Clear()
                Port.Write(New Byte() {6}, 0, 1)
            Case 1
                If Received.Count < 133 Then Exit Sub
                Dim Block() As Byte = Received.GetRange(0, 133).ToArray()
                Received.RemoveRange(0, 133)
                Dim Valid As Boolean = Block(2) = (255 - Block(1)) AndAlso Crc16(Block, 3, 128) = (CInt(Block(131)) << 8 Or Block(132))
                If Valid AndAlso Block(1) = BlockNumber Then
                    Image.AddRange(Block.Skip(3).Take(128))
                    BlockNumber = CByte((BlockNumber + 1) And 255)
                End If
                ' A resent copy of the block already taken (its ACK was lost) is acknowledged again.
                Port.Write(New Byte() {If(Valid AndAlso (Block(1) + 1) Mod 256 = BlockNumber, 6, 21)}, 0, 1)
            Case Else
                Received.RemoveAt(0)
        End Select
    End Sub

    ''' <summary>CRC-16/XMODEM: polynomial &amp;H1021, start value 0.</summary>
    Function Crc16(Data() As Byte, Start As Integer, Count As Integer) As Integer
        Dim Crc As Integer = 0
        For I As Integer = Start To Start + Count - 1
            Crc = Crc Xor (CInt(Data(I)) << 8)
            For Bit As Integer = 0 To 7
                Crc = If((Crc And &H8000) <> 0, (Crc << 1) Xor &H1021, Crc << 1) And &HFFFF
            Next
        Next
        Return Crc
    End Function

End Module
