<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class WindowTests

    <Fact>
    Public Sub StartsWithPortListAndClosedPortState()
        Using Window = ShowWindow()
            ' ComboBox2 starts at its first entry before any configuration is read.
            Assert.Equal(0, Window.ComboBox2.SelectedIndex)
            ' The port list holds exactly the names that GetPortNames returns, in the same order.
            Assert.Equal(System.IO.Ports.SerialPort.GetPortNames(), Window.ComboBox3.Items.Cast(Of String).ToArray())
            Assert.Equal("Open", Window.Button28.Text)
            ' Open stays disabled until a port is selected.
            Assert.False(Window.Button28.Enabled)
            For Each PortControl As Control In New Control() {Window.Button2, Window.Button3, Window.Button4, Window.Button5, _
                                                              Window.Panel1, Window.Panel2, Window.Panel3, Window.Panel4, Window.GroupBox3}
                Assert.False(PortControl.Enabled, PortControl.Text)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub RescanRefillsPortListAndDisablesOpen()
        Using Window = ShowWindow()
            ' An added name that is not a real port is enough to enable Open without any device.
            Window.ComboBox3.Items.Add("/dev/ttyUSB9")
            Window.ComboBox3.SelectedItem = "/dev/ttyUSB9"
            Assert.True(Window.Button28.Enabled)
            ' Button1 rescans: the list is refilled, the selection is cleared and Open is disabled
            ' again.
            Click(Window.Button1)
            Assert.Equal(System.IO.Ports.SerialPort.GetPortNames(), Window.ComboBox3.Items.Cast(Of String).ToArray())
            Assert.Null(Window.ComboBox3.SelectedItem)
            Assert.False(Window.Button28.Enabled)
        End Using
    End Sub

End Class
