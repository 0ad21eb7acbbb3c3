Partial Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents CheckBox22 As CheckBox
    Friend WithEvents CheckBox23 As CheckBox
    Friend WithEvents CheckBox24 As CheckBox
    Friend WithEvents Label4 As Label
    Friend WithEvents Label32 As Label
    Friend WithEvents TabPage2 As TabPage
    Friend WithEvents Button5 As Button
    Friend WithEvents GroupBox11 As GroupBox
    Friend WithEvents NumericUpDown8 As NumericUpDown
    Friend WithEvents Label38 As Label
    Friend WithEvents Label39 As Label
    Friend WithEvents GroupBox9 As GroupBox
    Friend WithEvents CheckBox14 As CheckBox
    Friend WithEvents CheckBox13 As CheckBox
    Friend WithEvents CheckBox12 As CheckBox
    Friend WithEvents CheckBox11 As CheckBox
    Friend WithEvents CheckBox10 As CheckBox
    Friend WithEvents NumericUpDown5 As NumericUpDown
    Friend WithEvents Label35 As Label
    Friend WithEvents Label33 As Label
    Friend WithEvents Label34 As Label
    Friend WithEvents GroupBox10 As GroupBox
    Friend WithEvents Label40 As Label
    Friend WithEvents NumericUpDown7 As NumericUpDown
    Friend WithEvents Label37 As Label
    Friend WithEvents NumericUpDown6 As NumericUpDown
    Friend WithEvents Label36 As Label
    Friend WithEvents Button4 As Button
    Friend WithEvents GroupBox8 As GroupBox
    Friend WithEvents NumericUpDown4 As NumericUpDown
    Friend WithEvents NumericUpDown3 As NumericUpDown
    Friend WithEvents NumericUpDown2 As NumericUpDown
    Friend WithEvents NumericUpDown1 As NumericUpDown
    Friend WithEvents Label30 As Label
    Friend WithEvents Label31 As Label
    Friend WithEvents Label27 As Label
    Friend WithEvents Label28 As Label
    Friend WithEvents Label22 As Label
    Friend WithEvents Label23 As Label
    Friend WithEvents Label20 As Label
    Friend WithEvents Label21 As Label
    Friend WithEvents Button3 As Button
    Friend WithEvents GroupBox7 As GroupBox
    Friend WithEvents CheckBox4 As CheckBox
    Friend WithEvents CheckBox3 As CheckBox
    Friend WithEvents CheckBox2 As CheckBox
    Friend WithEvents CheckBox1 As CheckBox
    Friend WithEvents Label1 As Label
    Friend WithEvents TabPage1 As TabPage
    Friend WithEvents Label67 As Label
    Friend WithEvents PictureBox2 As PictureBox
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents TabControl1 As TabControl
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents Button6 As Button
    Friend WithEvents Button7 As Button
    Friend WithEvents CheckBox6 As CheckBox
    Friend WithEvents TabPage4 As TabPage
    Friend WithEvents GroupBox18 As GroupBox
    Friend WithEvents Label69 As Label
    Friend WithEvents Panel4 As Panel
    Friend WithEvents GroupBox17 As GroupBox
    Friend WithEvents GroupBox16 As GroupBox
    Friend WithEvents GroupBox15 As GroupBox
    Friend WithEvents GroupBox14 As GroupBox
    Friend WithEvents Label41 As Label
    Friend WithEvents TrackBar7 As TrackBar
    Friend WithEvents TrackBar6 As TrackBar
    Friend WithEvents TrackBar5 As TrackBar
    Friend WithEvents TrackBar4 As TrackBar
    Friend WithEvents TrackBar8 As TrackBar
    Friend WithEvents Button1 As Button
    Friend WithEvents Button28 As Button
    Friend WithEvents Button8 As Button
    Friend WithEvents CheckBox5 As CheckBox
    Friend WithEvents CheckBox7 As CheckBox
    Friend WithEvents CheckBox20 As CheckBox
    Friend WithEvents CheckBox21 As CheckBox
    Friend WithEvents ComboBox2 As ComboBox
    Friend WithEvents ComboBox3 As ComboBox
    Friend WithEvents GroupBox5 As GroupBox
    Friend WithEvents Label6 As Label
    Friend WithEvents Label7 As Label
    Friend WithEvents Label8 As Label
    Friend WithEvents Label9 As Label
    Friend WithEvents Label10 As Label
    Friend WithEvents Label11 As Label
    Friend WithEvents Label12 As Label
    Friend WithEvents Label13 As Label
    Friend WithEvents Label14 As Label
    Friend WithEvents Label15 As Label
    Friend WithEvents Label16 As Label
    Friend WithEvents Label17 As Label
    Friend WithEvents Label19 As Label
    Friend WithEvents Label24 As Label
    Friend WithEvents Label25 As Label
    Friend WithEvents Label42 As Label
    Friend WithEvents Label43 As Label
    Friend WithEvents NumericUpDown9 As NumericUpDown
    Friend WithEvents Panel1 As Panel
    Friend WithEvents Panel2 As Panel
    Friend WithEvents Panel3 As Panel
    Friend WithEvents TrackBar1 As TrackBar
    Friend WithEvents StatusStrip1 As StatusStrip
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.SerialPort1 = New System.IO.Ports.SerialPort(Me.components)
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.StatusStrip1 = New StatusStrip()
        Me.ToolStripStatusLabel1 = New ToolStripStatusLabel()
        Me.ToolStripProgressBar1 = New ToolStripProgressBar()
        Me.Label32 = New Label()
        Me.ComboBox3 = New ComboBox()
        Me.Button1 = New Button()
        Me.Button28 = New Button()
        Me.Button2 = New Button()
        Me.Panel3 = New Panel()
        Me.Button8 = New Button()
        Me.TabControl1 = New TabControl()
        Me.TabPage1 = New TabPage()
        Me.TabPage2 = New TabPage()
        Me.TabPage4 = New TabPage()
        Me.Label6 = New Label()
        Me.Label7 = New Label()
        Me.Label8 = New Label()
        Me.Label9 = New Label()
        Me.Label10 = New Label()
        Me.Label11 = New Label()
        Me.Label12 = New Label()
        Me.Label13 = New Label()
        Me.Label14 = New Label()
        Me.Label15 = New Label()
        Me.Label16 = New Label()
        Me.Label17 = New Label()
        Me.Label19 = New Label()
        Me.GroupBox5 = New GroupBox()
        Me.TrackBar1 = New TrackBar()
        Me.PictureBox1 = New PictureBox()
        Me.PictureBox2 = New PictureBox()
        Me.Label67 = New Label()
        Me.TrackBar2 = New TrackBar()
        Me.TrackBar3 = New TrackBar()
        Me.Label64 = New Label()
        Me.Label65 = New Label()
        Me.Label53 = New Label()
        Me.Label54 = New Label()
        Me.Label55 = New Label()
        Me.Label56 = New Label()
        Me.Label57 = New Label()
        Me.Label58 = New Label()
        Me.Label59 = New Label()
        Me.Label60 = New Label()
        Me.Label61 = New Label()
        Me.Label62 = New Label()
        Me.Label63 = New Label()
        Me.Label66 = New Label()
        Me.Panel1 = New Panel()
        Me.CheckBox20 = New CheckBox()
        Me.Label24 = New Label()
        Me.Label25 = New Label()
        Me.CheckBox21 = New CheckBox()
        Me.Label26 = New Label()
        Me.Panel2 = New Panel()
        Me.CheckBox22 = New CheckBox()
        Me.Label42 = New Label()
        Me.CheckBox23 = New CheckBox()
        Me.Label43 = New Label()
        Me.GroupBox8 = New GroupBox()
        Me.Label20 = New Label()
        Me.NumericUpDown1 = New NumericUpDown()
        Me.Label21 = New Label()
        Me.Label22 = New Label()
        Me.NumericUpDown2 = New NumericUpDown()
        Me.Label23 = New Label()
        Me.Label27 = New Label()
        Me.NumericUpDown3 = New NumericUpDown()
        Me.Label28 = New Label()
        Me.Label30 = New Label()
        Me.NumericUpDown4 = New NumericUpDown()
        Me.Label31 = New Label()
        Me.GroupBox9 = New GroupBox()
        Me.Label33 = New Label()
        Me.NumericUpDown5 = New NumericUpDown()
        Me.Label34 = New Label()
        Me.Label35 = New Label()
        Me.CheckBox10 = New CheckBox()
        Me.CheckBox11 = New CheckBox()
        Me.CheckBox12 = New CheckBox()
        Me.CheckBox13 = New CheckBox()
        Me.CheckBox14 = New CheckBox()
        Me.GroupBox7 = New GroupBox()
        Me.Label1 = New Label()
        Me.CheckBox1 = New CheckBox()
        Me.CheckBox2 = New CheckBox()
        Me.CheckBox3 = New CheckBox()
        Me.CheckBox4 = New CheckBox()
        Me.CheckBox5 = New CheckBox()
        Me.CheckBox6 = New CheckBox()
        Me.CheckBox7 = New CheckBox()
        Me.GroupBox10 = New GroupBox()
        Me.Label36 = New Label()
        Me.NumericUpDown6 = New NumericUpDown()
        Me.Label37 = New Label()
        Me.NumericUpDown7 = New NumericUpDown()
        Me.Label40 = New Label()
        Me.GroupBox11 = New GroupBox()
        Me.Label38 = New Label()
        Me.NumericUpDown8 = New NumericUpDown()
        Me.Label39 = New Label()
        Me.NumericUpDown9 = New NumericUpDown()
        Me.Label4 = New Label()
        Me.ComboBox2 = New ComboBox()
        Me.Button3 = New Button()
        Me.Button4 = New Button()
        Me.Button5 = New Button()
        Me.Label41 = New Label()
        Me.GroupBox14 = New GroupBox()
        Me.TrackBar4 = New TrackBar()
        Me.GroupBox15 = New GroupBox()
        Me.TrackBar5 = New TrackBar()
        Me.GroupBox16 = New GroupBox()
        Me.TrackBar6 = New TrackBar()
        Me.GroupBox17 = New GroupBox()
        Me.TrackBar7 = New TrackBar()
        Me.Label69 = New Label()
        Me.GroupBox18 = New GroupBox()
        Me.TrackBar8 = New TrackBar()
        Me.GroupBox3 = New GroupBox()
        Me.Button7 = New Button()
        Me.Button6 = New Button()
        Me.Panel4 = New Panel()
        Me.CheckBox24 = New CheckBox()
        Me.Label44 = New Label()
        Me.SuspendLayout()
        '
        'Timer1 - 100 ms a tick: 300 ticks without data are reported as 30 seconds
        '
        Me.Timer1.Interval = 100
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.Filter = "Intel HEX files (*.hex)|*.hex|All files (*.*)|*.*"
        '
        'StatusStrip1
        '
        Me.ToolStripProgressBar1.Visible = False
        Me.StatusStrip1.Items.AddRange(New ToolStripItem() {Me.ToolStripStatusLabel1, Me.ToolStripProgressBar1})
        '
        'Port bar
        '
        Me.Label32.AutoSize = True
        Me.Label32.Location = New Point(12, 14)
        Me.Label32.Text = "Serial port"
        Me.ComboBox3.DropDownStyle = ComboBoxStyle.DropDownList
        Me.ComboBox3.Location = New Point(80, 10)
        Me.ComboBox3.Size = New Size(140, 21)
        Me.Button1.Location = New Point(226, 9)
        Me.Button1.Size = New Size(75, 23)
        Me.Button1.Text = "Rescan"
        Me.Button28.Enabled = False
        Me.Button28.Location = New Point(307, 9)
        Me.Button28.Size = New Size(75, 23)
        Me.Button28.Text = "Open"
        Me.Button2.Enabled = False
        Me.Button2.Location = New Point(400, 9)
        Me.Button2.Size = New Size(120, 23)
        Me.Button2.Text = "Update firmware..."
        Me.Panel3.Enabled = False
        Me.Panel3.Location = New Point(526, 9)
        Me.Panel3.Size = New Size(96, 24)
        Me.Button8.Location = New Point(0, 0)
        Me.Button8.Size = New Size(96, 23)
        Me.Button8.Text = "Reset PMU"
        Me.Panel3.Controls.Add(Me.Button8)
        '
        'TabControl1
        '
        Me.TabControl1.Location = New Point(12, 40)
        Me.TabControl1.Size = New Size(610, 390)
        Me.TabControl1.Controls.AddRange(New Control() {Me.TabPage1, Me.TabPage2, Me.TabPage4})
        '
        'TabPage1 - telemetry
        '
        Me.TabPage1.Text = "Telemetry"
        Me.Label6.Text = "Va="
        Me.Label7.Text = "Vs="
        Me.Label8.Text = "Vp="
        Me.Label9.Text = "Vba="
        Me.Label10.Text = "Vbb="
        Me.Label11.Text = "Vg="
        Me.Label12.Text = "V28="
        Me.Label13.Text = "Ia="
        Me.Label14.Text = "Is="
        Me.Label15.Text = "Ip="
        Me.Label16.Text = "Iba="
        Me.Label17.Text = "Ibb="
        Me.Label19.Text = "I28="
        Dim ValueLabels() As Label = {Me.Label6, Me.Label7, Me.Label8, Me.Label9, Me.Label10, Me.Label11, Me.Label12, _
                                      Me.Label13, Me.Label14, Me.Label15, Me.Label16, Me.Label17, Me.Label19}
        For I As Integer = 0 To ValueLabels.Length - 1
            ValueLabels(I).Location = New Point(10 + (I \ 7) * 100, 10 + (I Mod 7) * 24)
            ValueLabels(I).Size = New Size(90, 20)
        Next
        Me.GroupBox5.Text = "T"
        Me.GroupBox5.Location = New Point(220, 6)
        Me.GroupBox5.Size = New Size(200, 70)
        Me.TrackBar1.Minimum = -40
        Me.TrackBar1.Maximum = 125
        Me.TrackBar1.TickFrequency = 10
        Me.TrackBar1.Location = New Point(8, 18)
        Me.TrackBar1.Size = New Size(184, 45)
        Me.GroupBox5.Controls.Add(Me.TrackBar1)
        Me.PictureBox1.Location = New Point(440, 6)
        Me.PictureBox1.Size = New Size(70, 70)
        Me.PictureBox2.Location = New Point(520, 6)
        Me.PictureBox2.Size = New Size(70, 70)
        Me.Label67.AutoSize = True
        Me.Label67.Location = New Point(220, 86)
        Me.Label67.Text = "Battery energy: A (upper), B (lower)"
        ' TrackBar2 and TrackBar3 share one range; Label53 to Label63 are its scale and Label66 its unit.
        Me.TrackBar2.Location = New Point(220, 104)
        Me.TrackBar3.Location = New Point(220, 150)
        For Each TrackBar As TrackBar In New TrackBar() {Me.TrackBar2, Me.TrackBar3}
            TrackBar.Minimum = -100
            TrackBar.Maximum = 100
            TrackBar.TickFrequency = 10
            TrackBar.Size = New Size(330, 45)
        Next
        Me.Label64.Text = "0"
        Me.Label64.Location = New Point(556, 108)
        Me.Label64.Size = New Size(45, 18)
        Me.Label65.Text = "0"
        Me.Label65.Location = New Point(556, 154)
        Me.Label65.Size = New Size(45, 18)
        Dim ScaleLabels() As Label = {Me.Label53, Me.Label54, Me.Label55, Me.Label56, Me.Label57, Me.Label58, _
                                      Me.Label59, Me.Label60, Me.Label61, Me.Label62, Me.Label63}
        For I As Integer = 0 To ScaleLabels.Length - 1
            ScaleLabels(I).Text = (I * 20 - 100).ToString("+0;-0;0")
            ScaleLabels(I).TextAlign = ContentAlignment.TopCenter
            ScaleLabels(I).Location = New Point(216 + I * 30, 196)
            ScaleLabels(I).Size = New Size(40, 15)
        Next
        Me.Label66.Text = "mAH"
        Me.Label66.Location = New Point(556, 196)
        Me.Label66.Size = New Size(45, 15)
        '
        'Panel1 and Panel2 - outputs, sent by CheckBox_Click and reported back by the unit
        '
        Me.Panel1.Enabled = False
        Me.Panel1.Location = New Point(10, 186)
        Me.Panel1.Size = New Size(220, 74)
        Me.CheckBox20.Text = "Avionics and servo"
        Me.CheckBox20.Tag = "A+S"
        Me.CheckBox20.Location = New Point(0, 0)
        Me.Label24.Text = "Avi:"
        Me.Label24.Location = New Point(132, 4)
        Me.Label25.Text = "Ser:"
        Me.Label25.Location = New Point(132, 24)
        Me.CheckBox21.Text = "Payload"
        Me.CheckBox21.Tag = "Pay"
        Me.CheckBox21.Location = New Point(0, 46)
        Me.Label26.Text = "Pay:"
        Me.Label26.Location = New Point(132, 50)
        Me.Panel1.Controls.AddRange(New Control() {Me.CheckBox20, Me.Label24, Me.Label25, Me.CheckBox21, Me.Label26})
        Me.Panel2.Enabled = False
        Me.Panel2.Location = New Point(10, 266)
        Me.Panel2.Size = New Size(220, 50)
        Me.CheckBox22.Text = "Battery charger A"
        Me.CheckBox22.Tag = "BCA"
        Me.CheckBox22.Location = New Point(0, 0)
        Me.Label42.Text = "BCA:"
        Me.Label42.Location = New Point(132, 4)
        Me.CheckBox23.Text = "Battery charger B"
        Me.CheckBox23.Tag = "BCB"
        Me.CheckBox23.Location = New Point(0, 26)
        Me.Label43.Text = "BCB:"
        Me.Label43.Location = New Point(132, 30)
        Me.Panel2.Controls.AddRange(New Control() {Me.CheckBox22, Me.Label42, Me.CheckBox23, Me.Label43})
        Me.TabPage1.Controls.AddRange(ValueLabels)
        Me.TabPage1.Controls.AddRange(ScaleLabels)
        Me.TabPage1.Controls.AddRange(New Control() {Me.GroupBox5, Me.PictureBox1, Me.PictureBox2, Me.Label67, Me.TrackBar2, _
                                      Me.TrackBar3, Me.Label64, Me.Label65, Me.Label66, Me.Panel1, Me.Panel2})
        '
        'TabPage2 - configuration settings
        '
        Me.TabPage2.Text = "Configuration"
        Me.GroupBox8.Text = "Output voltages"
        Me.GroupBox8.Location = New Point(6, 6)
        Me.GroupBox8.Size = New Size(290, 130)
        Me.Label20.Text = "Avionics (Va)"
        Me.Label22.Text = "Payload (Vp)"
        Me.Label27.Text = "Servo (Vs)"
        Me.Label30.Text = "Battery (Vb)"
        Me.GroupBox8.Controls.AddRange(New Control() {Me.Label20, Me.NumericUpDown1, Me.Label21, Me.Label22, Me.NumericUpDown2, Me.Label23, _
                                       Me.Label27, Me.NumericUpDown3, Me.Label28, Me.Label30, Me.NumericUpDown4, Me.Label31})
        Me.GroupBox9.Text = "Payload power shed"
        Me.GroupBox9.Location = New Point(6, 142)
        Me.GroupBox9.Size = New Size(290, 150)
        Me.Label33.Text = "Pp"
        Me.Label35.Text = "Ps"
        Me.Label35.Location = New Point(8, 50)
        Me.Label35.AutoSize = True
        Me.GroupBox9.Controls.AddRange(New Control() {Me.Label33, Me.NumericUpDown5, Me.Label34, Me.Label35})
        Dim PsBoxes() As CheckBox = {Me.CheckBox10, Me.CheckBox11, Me.CheckBox12, Me.CheckBox13, Me.CheckBox14}
        For I As Integer = 0 To PsBoxes.Length - 1
            PsBoxes(I).Text = "Ps bit " & I
            PsBoxes(I).Location = New Point(40 + (I \ 3) * 120, 48 + (I Mod 3) * 24)
            Me.GroupBox9.Controls.Add(PsBoxes(I))
        Next
        Me.GroupBox7.Text = "S0"
        Me.GroupBox7.Location = New Point(302, 6)
        Me.GroupBox7.Size = New Size(290, 130)
        Me.Label1.Text = "S0 bits"
        Me.Label1.Location = New Point(8, 22)
        Me.Label1.AutoSize = True
        Me.GroupBox7.Controls.Add(Me.Label1)
        Dim S0Boxes() As CheckBox = {Me.CheckBox1, Me.CheckBox2, Me.CheckBox3, Me.CheckBox4, Me.CheckBox5, Me.CheckBox6, Me.CheckBox7}
        For I As Integer = 0 To S0Boxes.Length - 1
            S0Boxes(I).Text = "S0 bit " & I
            S0Boxes(I).Location = New Point(70 + (I \ 4) * 110, 20 + (I Mod 4) * 24)
            Me.GroupBox7.Controls.Add(S0Boxes(I))
        Next
        Me.GroupBox10.Text = "T0 and Tu"
        Me.GroupBox10.Location = New Point(302, 142)
        Me.GroupBox10.Size = New Size(290, 74)
        Me.Label36.Text = "T0"
        Me.Label37.Text = "Tu"
        Me.Label40.Text = "0 to 999"
        Me.Label40.Location = New Point(200, 22)
        Me.Label40.AutoSize = True
        Me.GroupBox10.Controls.AddRange(New Control() {Me.Label36, Me.NumericUpDown6, Me.Label37, Me.NumericUpDown7, Me.Label40})
        Me.GroupBox11.Text = "CT and Ca"
        Me.GroupBox11.Location = New Point(302, 222)
        Me.GroupBox11.Size = New Size(290, 74)
        Me.Label38.Text = "CT"
        Me.Label39.Text = "Ca (mAH)"
        Me.GroupBox11.Controls.AddRange(New Control() {Me.Label38, Me.NumericUpDown8, Me.Label39, Me.NumericUpDown9})
        ' Each setting's caption, box and unit (Volts) form one row of its group box.
        For Each Rows As Control()() In New Control()()() { _
            New Control()() {New Control() {Me.Label20, Me.NumericUpDown1, Me.Label21}, New Control() {Me.Label22, Me.NumericUpDown2, Me.Label23}, _
                             New Control() {Me.Label27, Me.NumericUpDown3, Me.Label28}, New Control() {Me.Label30, Me.NumericUpDown4, Me.Label31}}, _
            New Control()() {New Control() {Me.Label33, Me.NumericUpDown5, Me.Label34}}, _
            New Control()() {New Control() {Me.Label36, Me.NumericUpDown6}, New Control() {Me.Label37, Me.NumericUpDown7}}, _
            New Control()() {New Control() {Me.Label38, Me.NumericUpDown8}, New Control() {Me.Label39, Me.NumericUpDown9}}}
            For RowInBox As Integer = 0 To Rows.Length - 1
                Rows(RowInBox)(0).Location = New Point(8, 22 + RowInBox * 26)
                Rows(RowInBox)(0).Size = New Size(100, 18)
                Rows(RowInBox)(1).Location = New Point(110, 20 + RowInBox * 26)
                Rows(RowInBox)(1).Size = New Size(80, 20)
                If Rows(RowInBox).Length > 2 Then
                    Rows(RowInBox)(2).Location = New Point(196, 22 + RowInBox * 26)
                    Rows(RowInBox)(2).Size = New Size(20, 18)
                    Rows(RowInBox)(2).Text = "V"
                End If
            Next
        Next
        ' Va, Vp, Vs, Vb, Pp and CT have one decimal place ("00.0"), T0 and Tu are whole numbers
        ' up to 999 ("000") and Ca is a whole number up to 99999 ("00000").
        For Each Box As NumericUpDown In New NumericUpDown() {Me.NumericUpDown1, Me.NumericUpDown2, Me.NumericUpDown3, _
                                                             Me.NumericUpDown4, Me.NumericUpDown5, Me.NumericUpDown8}
            Box.DecimalPlaces = 1
            Box.Increment = 0.1D
            Box.Maximum = 99.9D
        Next
        Me.NumericUpDown6.Maximum = 999
        Me.NumericUpDown7.Maximum = 999
        Me.NumericUpDown9.Maximum = 99999
        Me.Label4.Text = "CAN bit rate (Cbrp)"
        Me.Label4.Location = New Point(8, 306)
        Me.Label4.AutoSize = True
        ' Index i is sent as Cbrp 2^i - 1.
        Me.ComboBox2.DropDownStyle = ComboBoxStyle.DropDownList
        Me.ComboBox2.Items.AddRange(New Object() {"1000 kbit/s", "500 kbit/s", "250 kbit/s", "125 kbit/s"})
        Me.ComboBox2.Location = New Point(130, 302)
        Me.ComboBox2.Size = New Size(120, 21)
        Me.Button3.Enabled = False
        Me.Button3.Location = New Point(302, 302)
        Me.Button3.Size = New Size(90, 23)
        Me.Button3.Text = "Read"
        Me.Button4.Enabled = False
        Me.Button4.Location = New Point(398, 302)
        Me.Button4.Size = New Size(90, 23)
        Me.Button4.Text = "Write"
        Me.Button5.Enabled = False
        Me.Button5.Location = New Point(494, 302)
        Me.Button5.Size = New Size(90, 23)
        Me.Button5.Text = "Verify"
        Me.TabPage2.Controls.AddRange(New Control() {Me.GroupBox8, Me.GroupBox9, Me.GroupBox7, Me.GroupBox10, Me.GroupBox11, _
                                      Me.Label4, Me.ComboBox2, Me.Button3, Me.Button4, Me.Button5})
        '
        'TabPage4 - temperatures, speed, engine starter and generator
        '
        Me.TabPage4.Text = "Engine"
        Me.Label41.Text = "Temperatures"
        Me.Label41.Location = New Point(10, 8)
        Me.Label41.AutoSize = True
        Me.GroupBox14.Text = "Tba"
        Me.GroupBox15.Text = "Tbb"
        Me.GroupBox16.Text = "Tg"
        Me.GroupBox17.Text = "Te"
        Dim TempBoxes() As GroupBox = {Me.GroupBox14, Me.GroupBox15, Me.GroupBox16, Me.GroupBox17}
        Dim TempBars() As TrackBar = {Me.TrackBar4, Me.TrackBar5, Me.TrackBar6, Me.TrackBar7}
        For I As Integer = 0 To TempBoxes.Length - 1
            TempBoxes(I).Location = New Point(10 + (I Mod 2) * 196, 28 + (I \ 2) * 76)
            TempBoxes(I).Size = New Size(190, 70)
            TempBars(I).Minimum = -40
            TempBars(I).Maximum = 125
            TempBars(I).TickFrequency = 10
            TempBars(I).Location = New Point(8, 18)
            TempBars(I).Size = New Size(174, 45)
            TempBoxes(I).Controls.Add(TempBars(I))
        Next
        Me.Label69.Text = "Speed"
        Me.Label69.Location = New Point(10, 188)
        Me.Label69.AutoSize = True
        Me.GroupBox18.Text = "Sg"
        Me.GroupBox18.Location = New Point(10, 208)
        Me.GroupBox18.Size = New Size(386, 70)
        Me.TrackBar8.Maximum = 30000
        Me.TrackBar8.TickFrequency = 2500
        Me.TrackBar8.Location = New Point(8, 18)
        Me.TrackBar8.Size = New Size(370, 45)
        Me.GroupBox18.Controls.Add(Me.TrackBar8)
        Me.GroupBox3.Enabled = False
        Me.GroupBox3.Text = "Engine starter"
        Me.GroupBox3.Location = New Point(10, 284)
        Me.GroupBox3.Size = New Size(200, 60)
        Me.Button7.Text = "Start"
        Me.Button7.Location = New Point(10, 24)
        Me.Button7.Size = New Size(75, 23)
        Me.Button6.Text = "Stop"
        Me.Button6.Location = New Point(94, 24)
        Me.Button6.Size = New Size(75, 23)
        Me.GroupBox3.Controls.AddRange(New Control() {Me.Button7, Me.Button6})
        Me.Panel4.Enabled = False
        Me.Panel4.Location = New Point(220, 308)
        Me.Panel4.Size = New Size(220, 26)
        Me.CheckBox24.Text = "Generator"
        Me.CheckBox24.Tag = "Gen"
        Me.CheckBox24.Location = New Point(0, 0)
        Me.Label44.Text = "Gen:"
        Me.Label44.Location = New Point(132, 4)
        Me.Panel4.Controls.AddRange(New Control() {Me.CheckBox24, Me.Label44})
        Me.TabPage4.Controls.AddRange(New Control() {Me.Label41, Me.GroupBox14, Me.GroupBox15, Me.GroupBox16, Me.GroupBox17, _
                                      Me.Label69, Me.GroupBox18, Me.GroupBox3, Me.Panel4})
        ' The output boxes show what the unit reports: a click sends a command, and the unit's
        ' report then checks or clears the box.
        For Each Box As CheckBox In New CheckBox() {Me.CheckBox20, Me.CheckBox21, Me.CheckBox22, Me.CheckBox23, Me.CheckBox24}
            Box.AutoCheck = False
            Box.Size = New Size(130, 22)
        Next
        For Each StatusLabel As Label In New Label() {Me.Label24, Me.Label25, Me.Label26, Me.Label42, Me.Label43, Me.Label44}
            StatusLabel.Size = New Size(84, 18)
        Next
        '
        'Form1
        '
        Me.ClientSize = New Size(634, 462)
        Me.Controls.AddRange(New Control() {Me.Label32, Me.ComboBox3, Me.Button1, Me.Button28, Me.Button2, Me.Panel3, _
                             Me.TabControl1, Me.StatusStrip1})
        Me.Text = "250W Power Management Unit"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
End Class
