''' <summary>
''' Drives the main window from a test's own thread: the window is shown as the program shows it,
''' and its events, timer ticks and serial replies are pumped until a condition holds. A message
''' box is modal and would hang the run, so a timer on the same thread answers it and records its
''' caption; a test fails on a box that it did not expect.
''' </summary>
Friend Module TestWindow

    Friend Const StandInPort As String = "/dev/ttyUSB0"
    Friend MessageBoxAnswer As DialogResult
    Friend MessageBoxCaptions As New List(Of String)

    Friend Function ShowWindow() As WindowsApplication1.Form1
        Dim Window As New WindowsApplication1.Form1()
        Dim Watchdog As New Timer() With {.Interval = 100, .Enabled = True}
        AddHandler Watchdog.Tick, Sub()
                                      For Each Box As Form In Application.OpenForms.Cast(Of Form).Where(Function(F) F.Modal).ToArray()
                                          MessageBoxCaptions.Add(Box.Text)
                                          Box.DialogResult = If(MessageBoxAnswer = DialogResult.None, DialogResult.Cancel, MessageBoxAnswer)
                                      Next
                                  End Sub
        AddHandler Window.Disposed, Sub() Watchdog.Dispose()
        MessageBoxAnswer = DialogResult.None
        MessageBoxCaptions.Clear()
        Window.Show()
        Application.DoEvents()
        Return Window
    End Function

    ''' <summary>Raises the control's Click event, as a user's click does.</summary>
    Friend Sub Click(ClickedControl As Control)
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(ClickedControl, {EventArgs.Empty})
        If MessageBoxAnswer = DialogResult.None Then Assert.Empty(MessageBoxCaptions)
    End Sub

    Friend Function CallPrivate(Window As WindowsApplication1.Form1, Name As String, ParamArray Args() As Object) As Object
        Return GetType(WindowsApplication1.Form1).GetMethod(Name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Window, Args)
    End Function

    Friend Sub WaitFor(Condition As Func(Of Boolean), Optional Milliseconds As Integer = 3000)
        Dim Clock As Stopwatch = Stopwatch.StartNew()
        Do Until Condition()
            If Clock.ElapsedMilliseconds > Milliseconds Then Assert.Fail("Timed out waiting for the window's state.")
            Threading.Thread.Sleep(10)
            Application.DoEvents()
        Loop
        If MessageBoxAnswer = DialogResult.None Then Assert.Empty(MessageBoxCaptions)
    End Sub

    ''' <summary>Opens the stand-in's port and waits for the reply to the "Show" sent on open.</summary>
    Friend Sub OpenPort(Window As WindowsApplication1.Form1)
        Window.ComboBox3.SelectedItem = StandInPort
        Click(Window.Button28)
        WaitFor(Function() Window.ToolStripStatusLabel1.Text.Contains("| Serial"))
    End Sub

End Module
