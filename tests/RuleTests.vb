''' <summary>The rules that the telemetry display rests on, fed through the program's own Parse.</summary>
Public Class RuleTests

    Private Shared Sub Parse(Window As WindowsApplication1.Form1, Line As String)
        ' Parse is private to Form1 and is reached by reflection, so each line goes through the
        ' same code as a line from the port.
        CallPrivate(Window, "Parse", Line)
    End Sub

    <Fact>
    Public Sub CurrentAtItsLimitTurnsRedAndBackBelowIt()
        Using Window = ShowWindow()
            ' Ia at 7.5 turns red while Is at 9.9 does not, so the two currents are held to
            ' different limits.
            Parse(Window, "Ia=7.5 Is=9.9")
            Assert.Equal(Color.Red, Window.Label13.BackColor)
            Assert.NotEqual(Color.Red, Window.Label14.BackColor)
            Parse(Window, "Ia=7.4")
            Assert.NotEqual(Color.Red, Window.Label13.BackColor)
            ' A value that does not parse as a number leaves the last good reading on the label.
            Parse(Window, "Ia=high")
            Assert.Equal("Ia=7.4", Window.Label13.Text)
        End Using
    End Sub

    <Fact>
    Public Sub TemperatureBelowMinus127IsNoSensorAndTeWaitsForEsm()
        Using Window = ShowWindow()
            ' -128 is below -127, so it reads as no sensor: the group is disabled and the track
            ' bar sits at its minimum.
            Parse(Window, "T=-128")
            Assert.Equal("No sensor", Window.GroupBox5.Text)
            Assert.False(Window.GroupBox5.Enabled)
            Assert.Equal(Window.TrackBar1.Minimum, Window.TrackBar1.Value)
            Parse(Window, "T=90")
            Assert.Equal("T=90", Window.GroupBox5.Text)
            Assert.True(Window.GroupBox5.Enabled)
            Assert.Equal(Color.Red, Window.GroupBox5.BackColor)

            ' One line can carry several fields; Te is shown only once R1=128 has been parsed, and
            ' "Not ready" stands in its place for R1=000.
            Parse(Window, "R1=000 Te=50")
            Assert.Equal("Not ready", Window.GroupBox17.Text)
            Parse(Window, "R1=128 Te=50")
            Assert.Equal("Te=50", Window.GroupBox17.Text)
        End Using
    End Sub

    <Fact>
    Public Sub BatteryScaleFollowsTheLargerEnergy()
        Using Window = ShowWindow()
            ' Widening, then narrowing from the widest scale, then widening from the narrowest.
            For Each Expected In {Tuple.Create("Eba=4500", 10000, "+10"), Tuple.Create("Eba=20000", 100000, "+100"), _
                               Tuple.Create("Eba=50", 100, "+100"), Tuple.Create("Eba=-500", 1000, "+1000")}
                Parse(Window, Expected.Item1)
                Assert.Equal(Expected.Item2, Window.TrackBar2.Maximum)
                Assert.Equal(Expected.Item2, Window.TrackBar3.Maximum)
                Assert.Equal(CInt(Window.Label64.Text), Window.TrackBar2.Value)
                Assert.Equal(Expected.Item3, Window.Label63.Text)
            Next
            Assert.Equal("mAH", Window.Label66.Text)
            ' Ebb=20 keeps the scale at 1000, set by the larger magnitude of Eba=-500.
            Parse(Window, "Ebb=20")
            Assert.Equal(1000, Window.TrackBar3.Maximum)
            Assert.Equal(20, Window.TrackBar3.Value)
        End Using
    End Sub

    <Fact>
    Public Sub StatusFlagsCoverOutputLabelsAndRestoreThemFromTag()
        Using Window = ShowWindow()
            Parse(Window, "Enabled Pay:Enabled Gen:Enabled")
            Parse(Window, "R0=128")
            ' R0=128 covers Pay's label with "Shed" over the state last reported.
            Assert.Equal("Pay:Shed", Window.Label26.Text)
            Parse(Window, "Enabled Pay:Disabled")
            ' While the flag is set, a new Enabled line does not overwrite the label; R0=000 then
            ' restores the latest reported state, "Pay:Disabled".
            Assert.Equal("Pay:Shed", Window.Label26.Text)
            Parse(Window, "R0=000")
            Assert.Equal("Pay:Disabled", Window.Label26.Text)
            Assert.NotEqual(Color.Red, Window.Label26.BackColor)

            ' Label44, Gen's label, shows "Overtemperature" for R0=048 and "SOA management" for
            ' R0=080, and R0=016 puts its reported state back.
            Parse(Window, "R0=048")
            Assert.Equal("Overtemperature", Window.Label44.Text)
            Parse(Window, "R0=080")
            Assert.Equal("SOA management", Window.Label44.Text)
            Parse(Window, "R0=016")
            Assert.Equal("Gen:Enabled", Window.Label44.Text)
        End Using
    End Sub

    <Fact>
    Public Sub GetLineSplitsOneCrLfLineAndKeepsTheRest()
        Using Window = ShowWindow()
            OpenPort(Window)
            Window.Timer1.Enabled = False
            ' RxBuffer is a private field, reached by reflection so that a partial line can be
            ' placed in it directly.
            Dim RxBuffer = GetType(WindowsApplication1.Form1).GetField("RxBuffer", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            RxBuffer.SetValue(Window, "Va=13.8" & vbCrLf & "Vs=")
            Assert.Equal("Va=13.8", CallPrivate(Window, "GetLine"))
            ' Only the first CR LF line is taken; the text after it stays in the buffer for the
            ' next call.
            Assert.StartsWith("Vs=", CStr(RxBuffer.GetValue(Window)))
            ' A port opened just after a line's CR leaves its LF first in the buffer.
            RxBuffer.SetValue(Window, vbLf & "Va=13.8" & vbCrLf)
            ' The first call takes the lone LF, so the second returns the whole line.
            CallPrivate(Window, "GetLine")
            Assert.Equal("Va=13.8", CallPrivate(Window, "GetLine"))
        End Using
    End Sub

End Class
