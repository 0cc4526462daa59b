' Polls a USB-CUnet device and mirrors its switch inputs onto outputs and form labels. Start opens
' and initialises the device, then launches five tasks that share one cancellation token.
' GetInPorts samples an input word and an output word into the shared arrays. Three switch tasks
' and OtherJobs read only those cached arrays, through the cu_* helpers, and drive outputs with
' cunet_on/cunet_off. Stop or closing the form cancels the token and pumps messages until every
' task ends, because the tasks update controls through Me.Invoke, which needs the UI thread to
' keep running.
Imports System.Threading

Public Class Form1
    ''' <summary>
    ''' Press counters shown on the form. The switch tasks raise them with Interlocked; OtherJobs
    ''' zeroes them with plain assignment.
    ''' </summary>
    Dim GreenCount As Integer = 0
    Dim YellowCount As Integer = 0
    Dim RedCount As Integer = 0

    ''' <summary>
    ''' Two bytes and sixteen bits of the last sampled input word. GetInPorts writes them and other
    ''' threads read them without locking.
    ''' </summary>
    Dim in_bank(1) As Integer
    Dim in_bit(15) As Boolean
    ''' <summary>
    ''' The same layout for the last sampled output word. The LED buttons and OtherJobs read it
    ''' through cu_on.
    ''' </summary>
    Dim out_bank(1) As Integer
    Dim out_bit(15) As Boolean

    'タスク制御用
    Dim cts As CancellationTokenSource
    Dim Task_GetInPorts As Task
    Dim Task_GreenSW As Task
    Dim Task_YellowSW As Task
    Dim Task_RedSW As Task
    Dim Task_OtherJobs As Task

    ''' <summary>
    ''' Clears the input caches and shows zero counts. Panel1 stays disabled until the device has
    ''' started.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Array.Clear(in_bank, 0, in_bank.Length)
        Array.Clear(in_bit, 0, in_bit.Length)

        Panel1.Enabled = False
        ToolStripStatusLabel1.Text = ""
        ToolStripStatusLabel2.Text = ""
        ToolStripStatusLabel3.Text = ""
        Label_GreenSw.ForeColor = Color.Black
        Label_YellowSw.ForeColor = Color.Black
        Label_RedSw.ForeColor = Color.Black

        Label_SelectSw.Text = ""
        Label_Dsw.Text = ""
        DispCount()
    End Sub

    Private Sub Button_Start_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Start.Click
        Dim ret As Integer

        ' The device is opened on every click, both Start and Stop. Only the Start branch checks
        ' the result, and 1 is treated as success.
        ret = cunet_usb_open() 'はじめに

        If Button_Start.Text = "Start" Then
            If ret = 1 Then
                ' Initialises the device in two steps with a 500 ms pause between them. The timer
                ' and sleep combo boxes are locked afterwards because each task reads its interval
                ' only once, at start.
                cunet_init(255, 0, 0)
                System.Threading.Thread.Sleep(500)
                cunet_init(0, 1, 9)

                ToolStripStatusLabel1.Text = "FW Ver:" & cunet_fw_ver() & " DLL Ver:" & cunet_dll_ver()

                Button_Start.Text = "Stop"
                Panel1.Enabled = True
                ComboBox_TimerInt.Enabled = False
                ComboBox_SwSleep.Enabled = False

                Dim workerThreads As Integer
                Dim completionPortThreads As Integer

                'スレッドプールで使用可能なスレッド数の取得を行う
                ThreadPool.GetMinThreads(workerThreads, completionPortThreads)

                'スレッドプールで使用可能なスレッド数を設定する(5)
                ThreadPool.SetMinThreads(5, completionPortThreads)

                ' A token that is already cancelled when Start is called stops the task from
                ' running, and the task counts as completed.
                cts = New CancellationTokenSource()
                Task_GetInPorts = New Task(AddressOf GetInPorts, cts.Token)
                Task_GetInPorts.Start()
                Task_GreenSW = New Task(AddressOf GreenSW, cts.Token)
                Task_GreenSW.Start()
                Task_YellowSW = New Task(AddressOf YellowSW, cts.Token)
                Task_YellowSW.Start()
                Task_RedSW = New Task(AddressOf RedSW, cts.Token)
                Task_RedSW.Start()
                Task_OtherJobs = New Task(AddressOf OtherJobs, cts.Token)
                Task_OtherJobs.Start()
            Else
                MessageBox.Show("failed to open USB-CUnet", "CUIO SwBox")
            End If
        Else
            TaskCancel()
            Button_Start.Text = "Start"
            Panel1.Enabled = False
            ComboBox_TimerInt.Enabled = True
            ComboBox_SwSleep.Enabled = True
        End If
    End Sub

    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' cts is Nothing if Start never succeeded. After a Stop, the tasks are already complete,
        ' so the wait loops in TaskCancel exit at once.
        If Not (cts Is Nothing) Then
            TaskCancel()
        End If
    End Sub

    Private Sub TaskCancel()
        '要求が来ているものは、すべてキャンセルする 
        cts.Cancel()
        ' The wait must pump messages: a task blocked in Me.Invoke can only finish once the UI
        ' thread handles that call.
        While Not Task_GetInPorts.IsCompleted
            Application.DoEvents()
        End While
        While Not Task_GreenSW.IsCompleted
            Application.DoEvents()
        End While
        While Not Task_YellowSW.IsCompleted
            Application.DoEvents()
        End While
        While Not Task_RedSW.IsCompleted
            Application.DoEvents()
        End While
        While Not Task_OtherJobs.IsCompleted
            Application.DoEvents()
        End While
    End Sub


    Private Sub GetInPorts(ByVal token As CancellationToken)
        Dim timerint As Integer
        ' Controls belong to the UI thread, so the interval is read through Invoke. The combo text
        ' is converted implicitly, so non-numeric text throws here.
        Me.Invoke(Sub()
                      timerint = Me.ComboBox_TimerInt.Text
                  End Sub)

        While True
            If token.IsCancellationRequested Then
                Exit While
            End If

            Dim ret As Integer
            Dim i As Integer
            ' The low 16 bits of the input word are split into bytes and bits. For example, ret =
            ' &H0105 gives in_bank = {5, 1} and sets in_bit 0, 2 and 8.
            ret = cunet_in(2072, 4)
            in_bank(0) = ret And &HFF
            in_bank(1) = (ret >> 8) And &HFF
            For i = 0 To 15
                in_bit(i) = ((ret >> i) And &H1) <> 0
            Next
            ' The output word is cached the same way. cu_on indexes these bits from 2048, so
            ' output 2052 is out_bit(4).
            ret = cunet_in(2006, 4)
            out_bank(0) = ret And &HFF
            out_bank(1) = (ret >> 8) And &HFF
            For i = 0 To 15
                out_bit(i) = ((ret >> i) And &H1) <> 0
            Next

            ' This sets the sampling rate. The switch tasks see a change only after the next
            ' sample.
            System.Threading.Thread.Sleep(timerint)
        End While
    End Sub

    ''' <summary>
    ''' These helpers turn device addresses into array indexes. The valid ranges are cu_sw
    ''' 2576–2591, cu_in 2072–2073, cu_on 2048–2063 and cu_out 2006–2007; any other value throws
    ''' IndexOutOfRangeException.
    ''' </summary>
    Private Function cu_sw(ByVal n As Integer) As Boolean
        cu_sw = in_bit(n - 2576)
    End Function

    Private Function cu_in(ByVal n As Integer) As Integer
        cu_in = in_bank(n - 2072)
    End Function

    Private Function cu_on(ByVal n As Integer) As Boolean
        cu_on = out_bit(n - 2048)
    End Function

    Private Function cu_out(ByVal n As Integer) As Integer
        cu_out = out_bank(n - 2006)
    End Function

    Private Sub DispCount()
        Label_GreenCount.Text = CStr(GreenCount)
        Label_YellowCount.Text = CStr(YellowCount)
        Label_RedCount.Text = CStr(RedCount)
    End Sub

    Private Sub GreenSW(ByVal token As CancellationToken)
        Dim GreenSwSleep As Integer
        Me.Invoke(Sub()
                      GreenSwSleep = Me.ComboBox_SwSleep.Text
                  End Sub)

        While True
            ' Waits for either of two inputs, bit 0 (2576) or bit 8 (2584). Holding a switch
            ' counts as one press, because the loop below waits for both inputs to be released
            ' before it looks for the next press.
            While Not (cu_sw(2576) Or cu_sw(2584))
                If token.IsCancellationRequested Then
                    Exit Sub
                End If
                System.Threading.Thread.Sleep(GreenSwSleep)
            End While
            Me.Invoke(Sub()
                          Label_GreenSw.ForeColor = Color.Lime
                      End Sub)
            ' Output 2048 stays on while a switch is held. If cancellation arrives during the
            ' hold, Exit Sub returns without calling cunet_off.
            cunet_on(2048)

            Interlocked.Increment(GreenCount)
            Me.Invoke(Sub()
                          Label_GreenCount.Text = CStr(GreenCount)
                      End Sub)

            While (cu_sw(2576) Or (cu_sw(2584)))
                If token.IsCancellationRequested Then
                    Exit Sub
                End If
                System.Threading.Thread.Sleep(GreenSwSleep)
            End While
            Me.Invoke(Sub()
                          Label_GreenSw.ForeColor = Color.Black
                      End Sub)
            cunet_off(2048)
        End While
    End Sub

    Private Sub YellowSW(ByVal token As CancellationToken)
        Dim YellowSwSleep As Integer
        Me.Invoke(Sub()
                      YellowSwSleep = Me.ComboBox_SwSleep.Text
                  End Sub)

        While True
            ' Same press/hold/release cycle as GreenSW. This task uses input bits 1 and 9 and
            ' output 2049.
            While Not (cu_sw(2577) Or cu_sw(2585))
                If token.IsCancellationRequested Then
                    Exit Sub
                End If
                System.Threading.Thread.Sleep(YellowSwSleep)
            End While
            Me.Invoke(Sub()
                          Label_YellowSw.ForeColor = Color.Orange
                      End Sub)
            cunet_on(2049)

            Interlocked.Increment(YellowCount)
            Me.Invoke(Sub()
                          Label_YellowCount.Text = CStr(YellowCount)
                      End Sub)

            While (cu_sw(2577)) Or (cu_sw(2585))
                If token.IsCancellationRequested Then
                    Exit Sub
                End If
                System.Threading.Thread.Sleep(YellowSwSleep)
            End While
            Me.Invoke(Sub()
                          Label_YellowSw.ForeColor = Color.Black
                      End Sub)
            cunet_off(2049)
        End While
    End Sub

    Private Sub RedSW(ByVal token As CancellationToken)
        Dim RedSwSleep As Integer
        Me.Invoke(Sub()
                      RedSwSleep = Me.ComboBox_SwSleep.Text
                  End Sub)

        While True
            ' Same cycle again, using input bits 2 and 10 and output 2050.
            While Not (cu_sw(2578) Or cu_sw(2586))
                If token.IsCancellationRequested Then
                    Exit Sub
                End If
                System.Threading.Thread.Sleep(RedSwSleep)
            End While
            Me.Invoke(Sub()
                          Label_RedSw.ForeColor = Color.Red
                      End Sub)
            cunet_on(2050)

            Interlocked.Increment(RedCount)
            Me.Invoke(Sub()
                          Label_RedCount.Text = CStr(RedCount)
                      End Sub)

            While (cu_sw(2578)) Or (cu_sw(2586))
                If token.IsCancellationRequested Then
                    Exit Sub
                End If
                System.Threading.Thread.Sleep(RedSwSleep)
            End While
            Me.Invoke(Sub()
                          Label_RedSw.ForeColor = Color.Black
                      End Sub)
            cunet_off(2050)
        End While
    End Sub

    Private Sub OtherJobs(ByVal token As CancellationToken)
        ' Static keeps idx across runs, so the blink phase carries over from one Start to the
        ' next.
        Static idx As Integer = 0
        While True
            Dim DswIn As Integer
            If token.IsCancellationRequested Then
                Exit While
            End If
            ' The DIP value is the upper nibble of input byte 0. For example, in_bank(0) = &H35
            ' gives 3.
            DswIn = (cu_in(2072) >> 4) And &HF
            Me.Invoke(Sub()
                          Label_Dsw.Text = CStr(DswIn)
                      End Sub)
            ' The reset switch is input bit 3 or 11. While it is held, the reset repeats on every
            ' pass. Values 1–3 clear one counter; 0 and 4–15 clear all three.
            If cu_sw(2579) Or cu_sw(2587) Then
                Me.Invoke(Sub()
                              Label_SelectSw.Text = "ON"
                          End Sub)
                Select Case DswIn
                    Case 1
                        GreenCount = 0
                    Case 2
                        YellowCount = 0
                    Case 3
                        RedCount = 0
                    Case Else
                        GreenCount = 0
                        YellowCount = 0
                        RedCount = 0
                End Select
                Me.Invoke(Sub()
                              DispCount()
                          End Sub)
            Else
                Me.Invoke(Sub()
                              Label_SelectSw.Text = "OFF"
                          End Sub)
            End If

            ' Reads the cached output bits 4, 5, 6 and 3 in one Invoke so the indicator labels
            ' follow the device, including changes made by the buttons.
            Me.Invoke(Sub()
                          If cu_on(2052) Then
                              Label_Led1.ForeColor = Color.Aqua
                          Else
                              Label_Led1.ForeColor = Color.Black
                          End If

                          If cu_on(2053) Then
                              Label_Led2.ForeColor = Color.Aqua
                          Else
                              Label_Led2.ForeColor = Color.Black
                          End If

                          If cu_on(2054) Then
                              Label_Led3.ForeColor = Color.Aqua
                          Else
                              Label_Led3.ForeColor = Color.Black
                          End If

                          If cu_on(2051) Then
                              Label_buzzer.ForeColor = Color.Red
                          Else
                              Label_buzzer.ForeColor = Color.Black
                          End If
                      End Sub)

            idx += 1
            ' idx goes up by one about every 10 ms, and bit 3 of idx flips every 8 passes. Output
            ' 2055 is on for idx 8–15, off for 16–23 and so on, which makes a blink of about 160
            ' ms plus the Invoke time.
            If idx And 8 Then
                cunet_on(2055)
            Else
                cunet_off(2055)
            End If

            System.Threading.Thread.Sleep(10)
        End While
    End Sub

    ''' <summary>
    ''' End stops the process at once without passing through FormClosing, so the tasks are not
    ''' cancelled first.
    ''' </summary>
    Private Sub Button_Exit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Exit.Click
        End
    End Sub


    Private Sub Button_Led1_On_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Led1_On.Click
        ' Toggles output 2052 based on its last sampled state. Two clicks before the next sample
        ' both see the same state and send the same command.
        If cu_on(2052) Then
            cunet_off(2052)
        Else
            cunet_on(2052)
        End If
    End Sub

    Private Sub Button_Led2_On_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Led2_On.Click
        If cu_on(2053) Then
            cunet_off(2053)
        Else
            cunet_on(2053)
        End If
    End Sub

    Private Sub Button_Led3_On_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Led3_On.Click
        If cu_on(2054) Then
            cunet_off(2054)
        Else
            cunet_on(2054)
        End If
    End Sub

    Private Sub Button_Buzzer_On_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Buzzer_On.Click
        If cu_on(2051) Then
            cunet_off(2051)
        Else
            cunet_on(2051)
        End If
    End Sub

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' Swallowing a right-button press in the non-client area stops the title-bar menu from
        ' opening.
        If (m.Msg = &HA4) Then
            'Ignore Command Menu
            Return
        End If
        If (m.Msg = &H112) Then
            If Panel1.Enabled Then
                ' The low four bits of a system command's wParam are used by Windows itself, so
                ' they are masked off before comparing. While running, move and resize are
                ' blocked.
                Select Case (m.WParam.ToInt64() And &HFFF0&)    'システムコマンド種別のみ取得
                    Case &HF010&, &HF030&, &HF020&    'SC_MOVE、SC_MAXIMIZE、SC_MINIMIZE
                        'Ignore Command Resize or Move
                        Return
                End Select
            End If
        End If

        MyBase.WndProc(m)
    End Sub

End Class
