' The seven jobs of Form1, clicked on a shown Form1 over the PACNET stand-in of stubs/PACNET.
' Each test uses a port of its own, so each has its own module stand-ins.
Public Class Form1Tests
    Implements IDisposable

    Private ReadOnly form As New Form1()
    ' What the stand-in prints on standard error: the calls that reached a module.
    Private ReadOnly sent As New IO.StringWriter()

    Public Sub New()
        ' The activation flag and the start flags are shared: start each test as a new program.
        GetType(Form1).GetField("formActivated", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, False)
        Array.Clear(GetType(Form1).GetField("pwmStartBit", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), 0, 8)
        Console.SetError(sent)
        form.Show()
        Application.DoEvents()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
        Console.SetError(New IO.StreamWriter(Console.OpenStandardError()) With {.AutoFlush = True})
        Environment.SetEnvironmentVariable("PACNET_STUB_DI", Nothing)
    End Sub

    Private Function Find(ByVal name As String) As Control
        Return form.Controls.Find(name, True)(0)
    End Function

    ' What a window manager does when it gives the window the focus.
    Private Sub Activate()
        GetType(Form).GetMethod("OnActivated", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {EventArgs.Empty})
    End Sub

    Private Sub OpenCom(ByVal port As String)
        Find("txtPort").Text = port
        Assert.Null(Click("btnOpen"))
    End Sub

    ' What a click on a channel's Start PWM box does.
    Private Sub Tick(ByVal ch As Integer)
        CType(Find("ckEnPWM" & ch), CheckBox).CheckState = CheckState.Checked
    End Sub

    Private Sub SetChannel(ByVal ch As Integer, ByVal hz As String, ByVal duty As String, ByVal count As String, ByVal mode As Integer)
        Find("txtHz" & ch).Text = hz
        Find("txtDuty" & ch).Text = duty
        Find("txtCnt" & ch).Text = count
        CType(Find("cboMode" & ch), ComboBox).SelectedIndex = mode
    End Sub

    ' Clicks the button and gives the text of the first message box that the click opened; a timer
    ' started before the click closes each one. Nothing when no message box opened.
    Private Function Click(ByVal name As String) As String
        Dim text As String = Nothing
        Dim timer As New Timer With {.Interval = 20}
        AddHandler timer.Tick,
            Sub()
                For Each f As Form In Application.OpenForms
                    If f.GetType().Name = "MessageBoxForm" Then
                        If text Is Nothing Then text = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)
                        f.Close()
                        Exit For
                    End If
                Next
            End Sub
        timer.Start()
        CType(Find(name), Button).PerformClick()
        timer.Dispose()
        Return text
    End Function

    <Fact>
    Public Sub StartCreatesForm1AsMainWindow()
        Dim app As Object = Activator.CreateInstance(GetType(Form1).Assembly.GetType("I7k_pwm.My.MyApplication"))
        app.GetType().GetMethod("OnCreateMainForm", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(app, Nothing)
        Dim main As Form = app.GetType().GetProperty("MainForm", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(app)
        Assert.IsType(Of Form1)(main)
        Assert.Equal("7k_pwm", main.Text)
        main.Dispose()
    End Sub

    <Fact>
    Public Sub OpenComShowsTheErrorOfAMalformedPort()
        Find("txtPort").Text = "x"
        Assert.Equal("InvalidPortName" & vbLf & "Error Code: 0x10", Click("btnOpen"))
        OpenCom("11")
        Assert.Null(Click("btnRead"))
    End Sub

    <Fact>
    Public Sub ApplyBeforeOpenComAndAfterCloseComShowsTheError()
        Assert.Equal("PortNotOpen" & vbLf & "Error Code: 0x11", Click("btnPWM0"))
        OpenCom("12")
        Click("btnClose")
        Assert.Equal("PortNotOpen" & vbLf & "Error Code: 0x11", Click("btnPWM0"))
    End Sub

    <Fact>
    Public Sub ApplyReadsTheChannelBackFromTheModule()
        OpenCom("13")
        SetChannel(2, "2000", "7.5", "500", 1)
        Assert.Null(Click("btnPWM2"))
        Assert.Equal({"2000", "07.5", "500", "Continuos"}, {Find("txtHz2").Text, Find("txtDuty2").Text, Find("txtCnt2").Text, Find("cboMode2").Text})
        ' The module refuses a duty out of range and keeps 7.5: the error shows, the box what it holds.
        Find("txtDuty2").Text = "150"
        Assert.Equal("DutyOutOfRange" & vbLf & "Error Code: 0x31", Click("btnPWM2"))
        Assert.Equal("07.5", Find("txtDuty2").Text)
    End Sub

    <Fact>
    Public Sub ApplyWithFrequencyZeroShowsTheErrorAndStops()
        OpenCom("14")
        SetChannel(1, "0", "20", "5", 1)
        Assert.Equal("FrequencyOutOfRange" & vbLf & "Error Code: 0x30", Click("btnPWM1"))
        Assert.DoesNotContain("SetPWMDuty", sent.ToString())
        Dim hPort As IntPtr = PACNET.UART.Open("COM14:,9600")
        Dim hz As UInteger
        Assert.True(PACNET.PWM.GetPWMFrequency(hPort, PACNET.PAC_IO.PAC_REMOTE_IO(1), 1, hz))
        Assert.Equal(1000UI, hz)
    End Sub

    <Fact>
    Public Sub StartPwmSendsTheMaskOnlyOnceActivated()
        OpenCom("15")
        Tick(5)
        Assert.DoesNotContain("SetPWMStart", sent.ToString())
        Activate()
        Tick(0)
        Tick(3)
        Assert.Contains("SetPWMStart(mask 1) -> OK", sent.ToString())
        Assert.Contains("SetPWMStart(mask 9) -> OK", sent.ToString())
    End Sub

    <Fact>
    Public Sub ReadShowsPwmAndDiStatus()
        Environment.SetEnvironmentVariable("PACNET_STUB_DI", "5")
        OpenCom("16")
        Activate()
        Tick(0)
        Assert.Null(Click("btnRead"))
        Assert.Equal({"ON", "OFF", "ON", "OFF", "ON", "OFF"}, {Find("pwm0").Text, Find("pwm1").Text, Find("lbDI0").Text, Find("lbDI1").Text, Find("lbDI2").Text, Find("lbDI3").Text})
        Assert.Equal({Color.Red, Color.Gray, Color.Green, Color.Gray}, {Find("pwm0").BackColor, Find("pwm1").BackColor, Find("lbDI0").BackColor, Find("lbDI1").BackColor})
    End Sub

    <Fact>
    Public Sub ReadStopsTheEndedBurstOnlyAndSendsNothing()
        OpenCom("17")
        SetChannel(1, "1000", "50", "1", 0)
        SetChannel(2, "1000", "50", "1", 1)
        Click("btnPWM1")
        Click("btnPWM2")
        Activate()
        Tick(1)
        Tick(2)
        Threading.Thread.Sleep(50)
        ' Another program on the port keeps channel 2 running and starts channel 4.
        PACNET.PWM.SetPWMStart(PACNET.UART.Open("COM17:,9600"), PACNET.PAC_IO.PAC_REMOTE_IO(1), 20)
        sent.GetStringBuilder().Clear()
        Click("btnRead")
        Assert.Equal({"OFF", "ON"}, {Find("pwm1").Text, Find("pwm2").Text})
        Assert.False(CType(Find("ckEnPWM1"), CheckBox).Checked)
        Assert.True(CType(Find("ckEnPWM2"), CheckBox).Checked)
        Assert.DoesNotContain("SetPWMStart", sent.ToString())
        ' A box ticked after Read sends the flags that Read found: 2, 3 and 4 on, 1 off.
        Tick(3)
        Assert.Contains("SetPWMStart(mask 28) -> OK", sent.ToString())
    End Sub

    <Fact>
    Public Sub SaveKeepsThePresentSettings()
        Assert.Equal("PortNotOpen" & vbLf & "Error Code: 0x11", Click("btnSavePWM"))
        OpenCom("18")
        SetChannel(4, "3000", "25", "7", 1)
        Click("btnPWM4")
        Assert.Null(Click("btnSavePWM"))
        Assert.Contains("4: 3000 Hz, duty 25 %, count 7, mode 1", sent.ToString())
    End Sub

End Class
