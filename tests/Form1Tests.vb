' Drives the real Form1 through its controls, with the unit's stand-in (stubs/libcunet.so) keeping its
' memory in a temporary file named by CUNET_MEM. Forms live on one thread, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Under xUnit each Fact gets a new instance, so every test builds its own Form1 and its own memory
''' file, and disposes both afterwards.
''' </summary>
Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' The temp file starts empty, and SetByte past its end lengthens it. Byte offsets are bit
    ''' addresses divided by eight, so input 2576 is bit 0 of byte 322.
    ''' </summary>
    Private ReadOnly mem As String = Path.GetTempFileName()
    Private ReadOnly form As New Form1()

    Public Sub New()
        ' As under a debugger on Windows: a control touched off the UI thread throws.
        Control.CheckForIllegalCrossThreadCalls = True
        ' This is set before Start is clicked, so the unit's memory is this test's file. The
        ' variable is process-wide, which is another reason the tests run one at a time.
        Environment.SetEnvironmentVariable("CUNET_MEM", mem)
        form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Close()
        File.Delete(mem)
    End Sub

    Private Function Find(name As String) As Control
        ' This searches nested controls as well and takes the first match; a name with no match
        ' throws rather than returning Nothing.
        Return form.Controls.Find(name, True)(0)
    End Function

    Private Sub Click(name As String)
        ' PerformClick runs the handler synchronously, so any state the click sets directly can be
        ' asserted straight after.
        CType(Find(name), Button).PerformClick()
    End Sub

    ' Pumps the form's messages until the polling tasks have brought the state about.
    Private Sub WaitFor(condition As Func(Of Boolean))
        ' Each wait is bounded by thirty seconds; a condition that is never met fails the test
        ' through the assertion instead of hanging.
        Dim limit = DateTime.Now.AddSeconds(30)
        While Not condition()
            Assert.True(DateTime.Now < limit, "timed out")
            ' DoEvents lets the form handle queued messages, such as control updates coming from
            ' the polling tasks; the 5 ms sleep keeps the loop from spinning.
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        End While
    End Sub

    Private Sub SetByte(index As Integer, value As Integer)
        Using f As New FileStream(mem, FileMode.Open, FileAccess.Write, FileShare.ReadWrite)
            f.Position = index
            f.WriteByte(CByte(value))
        End Using
    End Sub

    ' Output bits 2048 to 2055 are the bits of byte 256.
    Private Function Lamp(bit As Integer) As Boolean
        Using f As New FileStream(mem, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            f.Position = 256
            ' Shifting by the offset from 2048 picks the bit, so lamp 2051 reads bit 3 of byte
            ' 256.
            Return ((f.ReadByte() >> (bit - 2048)) And 1) = 1
        End Using
    End Function

    Private Sub Start()
        Click("Button_Start")
        Assert.Equal("Stop", Find("Button_Start").Text)
    End Sub

    Private Function Counts() As String
        Return Find("Label_GreenCount").Text & " " & Find("Label_YellowCount").Text & " " & Find("Label_RedCount").Text
    End Function

    <Fact>
    Public Sub Launch_ShowsIdlePanelWithCountersAtZero()
        Assert.Equal("CUIO SW BOX2", form.Text)
        Assert.Equal("Start", Find("Button_Start").Text)
        Assert.False(Find("Panel1").Enabled)
        Assert.Equal("0 0 0", Counts())
    End Sub

    <Fact>
    Public Sub Start_ShowsVersionsEnablesPanelAndLocksIntervals()
        Start()
        Assert.Matches("^FW Ver:\d+ DLL Ver:\d+$", CType(Find("StatusStrip1"), StatusStrip).Items(0).Text)
        Assert.True(Find("Panel1").Enabled)
        Assert.False(Find("ComboBox_TimerInt").Enabled)
        Assert.False(Find("ComboBox_SwSleep").Enabled)
    End Sub

    <Fact>
    Public Sub Start_WithoutUnit_ShowsMessageAndStaysStart()
        Environment.SetEnvironmentVariable("CUNET_MEM", Nothing)
        Dim shown As String = Nothing
        ' The modal message box blocks the click, so this timer is started first. It then runs
        ' inside the box's message loop, records the title of each form other than the main one,
        ' and closes it.
        Using closer As New Timer With {.Interval = 100}
            AddHandler closer.Tick, Sub()
                                        For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot form).ToList()
                                            shown = box.Text
                                            box.Close()
                                        Next
                                    End Sub
            closer.Start()
            Click("Button_Start")
        End Using
        Assert.Equal("CUIO SwBox", shown)
        Assert.Equal("Start", Find("Button_Start").Text)
        Assert.False(Find("Panel1").Enabled)
    End Sub

    <Fact>
    Public Sub Stop_GreysPanelFreesIntervalsAndStartsAgain()
        Start()
        Click("Button_Start")
        Assert.Equal("Start", Find("Button_Start").Text)
        Assert.False(Find("Panel1").Enabled)
        Assert.True(Find("ComboBox_TimerInt").Enabled)
        Assert.True(Find("ComboBox_SwSleep").Enabled)

        Start()
        SetByte(322, 1)
        ' A press after the restart still counts, which shows that polling resumed.
        WaitFor(Function() Find("Label_GreenCount").Text = "1")
    End Sub

    <Fact>
    Public Sub CountingSwitches_CountEachPressOnceAndLightWhileHeld()
        Start()
        For press = 1 To 2
            Dim count = CStr(press)
            SetByte(322, 1)
            ' The test waits for both the count and the lamp. After release the count must stay
            ' the same, so a held switch counts only once.
            WaitFor(Function() Find("Label_GreenCount").Text = count AndAlso Lamp(2048))
            Assert.Equal(Color.Lime, Find("Label_GreenSw").ForeColor)
            SetByte(322, 0)
            WaitFor(Function() Not Lamp(2048))
            Assert.Equal(Color.Black, Find("Label_GreenSw").ForeColor)
            Assert.Equal(count, Find("Label_GreenCount").Text)
        Next

        ' The second inputs, 2584 to 2586.
        SetByte(323, 7)
        ' The value 7 sets 2584 to 2586. Bit 2584 also counts green, taking it from 2 to 3, while
        ' yellow and red reach 1.
        WaitFor(Function() Counts() = "3 1 1" AndAlso Lamp(2049) AndAlso Lamp(2050))
        Assert.Equal(Color.Orange, Find("Label_YellowSw").ForeColor)
        Assert.Equal(Color.Red, Find("Label_RedSw").ForeColor)
        SetByte(323, 0)
        WaitFor(Function() Not Lamp(2048) AndAlso Not Lamp(2049) AndAlso Not Lamp(2050))
        Assert.Equal("3 1 1", Counts())
    End Sub

    <Fact>
    Public Sub SelectSwitch_ClearsTheCounterTheDialPicks()
        Start()
        ' The value 7 at byte 322 sets 2576 to 2578, one press on each counter.
        SetByte(322, 7)
        WaitFor(Function() Counts() = "1 1 1")
        SetByte(322, 0)
        WaitFor(Function() Find("Label_SelectSw").Text = "OFF" AndAlso Not Lamp(2048) AndAlso Not Lamp(2049) AndAlso Not Lamp(2050))

        ' Dial 1 with select on at 2579 clears green only.
        SetByte(322, &H18)
        ' &H18 sets bits 3 and 4 of byte 322, which are 2579 and 2580, and the dial reads 1.
        WaitFor(Function() Find("Label_Dsw").Text = "1" AndAlso Find("Label_SelectSw").Text = "ON" AndAlso Counts() = "0 1 1")

        ' Dial 0 with select on at 2587 clears all three.
        SetByte(322, 0)
        ' The value 8 is bit 3 of byte 323, address 2587. Byte 322 was cleared first, so the dial
        ' falls to 0.
        SetByte(323, 8)
        WaitFor(Function() Find("Label_Dsw").Text = "0" AndAlso Counts() = "0 0 0")
        SetByte(323, 0)
        WaitFor(Function() Find("Label_SelectSw").Text = "OFF")
    End Sub

    <Fact>
    Public Sub LedAndBuzzerButtons_ToggleTheirOutputs()
        Start()
        ' Each tuple gives the button name, its output bit and the colour its label takes when on.
        ' The buzzer's label name differs in case.
        For Each output In {("Led1", 2052, Color.Aqua), ("Led2", 2053, Color.Aqua), ("Led3", 2054, Color.Aqua), ("Buzzer", 2051, Color.Red)}
            Dim dot = Find(If(output.Item1 = "Buzzer", "Label_buzzer", "Label_" & output.Item1))
            Click("Button_" & output.Item1 & "_On")
            WaitFor(Function() Lamp(output.Item2) AndAlso dot.ForeColor = output.Item3)
            ' A second click on the same On button switches the output off.
            Click("Button_" & output.Item1 & "_On")
            WaitFor(Function() Not Lamp(output.Item2) AndAlso dot.ForeColor = Color.Black)
        Next
    End Sub

    <Fact>
    Public Sub Blink_FlipsWhileRunning()
        Start()
        ' Bit 2055 goes on and then off with no input, so it changes by itself while running.
        WaitFor(Function() Lamp(2055))
        WaitFor(Function() Not Lamp(2055))
    End Sub
End Class
