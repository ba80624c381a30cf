Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>The device jobs through Form1 with the device stand-in, then the frame rules under them.</summary>
Public Class DeviceTests
    ''' <summary>
    ''' This is the prefix of a sent frame's log line. The tests append the length, a wildcard for
    ''' the check byte, and the body.
    ''' </summary>
    Private Const Tx = "Com-TX:.*: AE "

    Private Shared Function Txt(f As Form1) As String
        Return Ui.Run(Function() f.RichTextBox1.Text)
    End Function

    ''' <summary>Clears the traffic log, does the user's action on the UI thread and waits for text in the log.</summary>
    Private Shared Function DoAndWait(f As Form1, act As Action, text As String) As Boolean
        ' Clearing first means the wait can match only text logged after this action.
        Ui.Run(Sub() f.RichTextBox1.Clear())
        Ui.Run(act)
        Return Ui.WaitFor(Function() f.RichTextBox1.Text.Contains(text), 5)
    End Function

    Private Shared Function PressAndWait(f As Form1, control As Object, text As String) As Boolean
        Return DoAndWait(f, Sub() Ui.Press(control), text)
    End Function

    ''' <summary>A fresh form with a device stand-in of its own, on a port opened with Button19 unless open is False.</summary>
    Private Shared Sub WithDevice(args As String, body As Action(Of Form1, Device), Optional open As Boolean = True)
        ' The device is created before the form and disposed only after the form is closed.
        Using d As New Device(args)
            Dim f = Ui.StartForm()
            Try
                If open Then d.OpenIn(f)
                ' The port is open exactly when OpenIn was used.
                Assert.Equal(open, Ui.Run(Function() f.SerialPort.IsOpen))
                body(f, d)
            Finally
                Ui.Close(f)
            End Try
        End Using
    End Sub

    ''' <summary>Reads the device clock with Button3 into DateTimePicker1.</summary>
    Private Shared Function ReadRtc(f As Form1) As Date
        ' The year 2001 marks the picker as not yet read, so the wait below sees the reply change
        ' it.
        Ui.Run(Sub() f.DateTimePicker1.Value = New Date(2001, 1, 1))
        Assert.True(PressAndWait(f, f.Button3, "读取RTC时间成功"))
        Assert.True(Ui.WaitFor(Function() f.DateTimePicker1.Value.Year <> 2001, 3))
        Return Ui.Run(Function() f.DateTimePicker1.Value)
    End Function

    <Fact>
    Public Sub PortListed_OpenedAt8E1AndChosenBaud_Closed()
        WithDevice("", Sub(f, d)
            ' OnDropDown is the protected raiser of the DropDown event; invoking it fills the port
            ' list as opening the list would.
            Dim onDropDown = GetType(ComboBox).GetMethod("OnDropDown", BindingFlags.Instance Or BindingFlags.NonPublic)
            Ui.Run(Sub()
                onDropDown.Invoke(f.ComboBox8, {EventArgs.Empty})
                Assert.Contains(d.Port, f.ComboBox8.Items.Cast(Of String)())
                f.ComboBox8.SelectedItem = d.Port
                f.ComboBox9.SelectedItem = "9600"
            End Sub)
            ' Opening uses the chosen 9600 baud with 8 data bits, even parity and one stop bit,
            ' and locks both combos.
            Ui.Press(f.Button19)
            Ui.Run(Sub()
                Assert.Equal(("关闭串口", False, False), (f.Button19.Text, f.ComboBox8.Enabled, f.ComboBox9.Enabled))
                Dim p = f.SerialPort
                Assert.Equal((True, d.Port, 9600, 8, System.IO.Ports.Parity.Even, System.IO.Ports.StopBits.One), (p.IsOpen, p.PortName, p.BaudRate, p.DataBits, p.Parity, p.StopBits))
            End Sub)
            Ui.Press(f.Button19)
            ' Closing turns the caption back and unlocks both combos.
            Assert.Equal(("打开串口", True, True, False), Ui.Run(Function() (f.Button19.Text, f.ComboBox8.Enabled, f.ComboBox9.Enabled, f.SerialPort.IsOpen)))
        End Sub, open:=False)
    End Sub

    <Fact>
    Public Sub ReportOn_StatusFillsLabels_ReportOff_FramesStop()
        WithDevice("--offset 600", Sub(f, d)
            Assert.True(PressAndWait(f, f.Button2, "设置成功"))
            ' Command 01 04 with 01 turns reporting on; the same command with 00, further down,
            ' turns it off.
            Assert.Matches(Tx & "08 .. 01 04 01 00 EA", Txt(f))
            Assert.Equal("关闭上报", Ui.Run(Function() f.Button2.Text))
            ' The labels are filled from the first status frame that arrives.
            Assert.True(Ui.WaitFor(Function() f.Lab_DeviceTime.Text <> "--", 8))
            Ui.Run(Sub()
                Assert.Equal("预热", f.Lab_DeviceState.Text) ' the stand-in warms up for its first 20 s
                Assert.Matches("^\d+ mV$", f.Lab_mol.Text)
                Assert.Matches("^4[45] 天$", f.Lab_WorkTime.Text) ' produced 45 days ago at 09:00
                Dim shown = Date.ParseExact(f.Lab_DeviceTime.Text, "yyyy-MM-dd HH:mm:ss", Nothing)
                ' The shown clock is the device's, 600 seconds ahead of the PC, within -5 to 2
                ' seconds.
                Assert.InRange((shown - Now.AddSeconds(600)).TotalSeconds, -5, 2)
            End Sub)
            Assert.True(PressAndWait(f, f.Button2, "设置成功"))
            Assert.Matches(Tx & "08 .. 01 04 00 00 EA", Txt(f))
            Assert.Equal("开启上报", Ui.Run(Function() f.Button2.Text))
            Ui.Run(Sub() f.RichTextBox1.Clear())
            ' After clearing the log, four seconds must pass without any status frame starting F0
            ' F0 F0 F0.
            Thread.Sleep(4000)
            Assert.DoesNotContain("F0 F0 F0 F0", Txt(f))
        End Sub)
    End Sub

    <Fact>
    Public Sub ReadRtc_SetsPickerToDeviceClock()
        WithDevice("--offset 600", Sub(f, d)
            Dim read = ReadRtc(f)
            ' Button3 sends read command 02 01.
            Assert.Matches(Tx & "08 .. 02 01 00 00 EA", Txt(f))
            ' The log line shows the date, the time and a weekday from 0 to 6.
            Assert.Matches("RTC: 20\d\d-\d+-\d+ \d+:\d+:\d+ [0-6] ", Txt(f))
            ' The device clock, 600 seconds ahead, is read back within -3 to 1 seconds.
            Assert.InRange((read - Now.AddSeconds(600)).TotalSeconds, -3, 1)
        End Sub)
    End Sub

    <Fact>
    Public Sub SetRtc_FromPcClockOrPicker()
        WithDevice("--offset 600", Sub(f, d)
            ' CheckBox2 (PC clock) is the default: the device, 600 s ahead, is set to the PC time.
            Assert.True(Ui.Run(Function() f.CheckBox2.Checked And Not f.CheckBox1.Checked))
            ' Setting the clock from the PC removes the 600-second offset.
            Assert.True(PressAndWait(f, f.But_SetRTCTime, "设置成功"))
            Assert.InRange((ReadRtc(f) - Now).TotalSeconds, -3, 1)
            Dim chosen As New Date(2031, 5, 6, 7, 8, 9)
            Ui.Run(Sub()
                ' Checking CheckBox1 clears CheckBox2, and checking CheckBox2 further down clears
                ' CheckBox1 again.
                f.CheckBox1.Checked = True
                Assert.False(f.CheckBox2.Checked)
                f.DateTimePicker1.Value = chosen
            End Sub)
            Assert.True(PressAndWait(f, f.But_SetRTCTime, "设置成功"))
            ' 0D is a 13-byte frame: AE, length, check, 01 01, then BCD 31 05 06 07 08 09 for
            ' 2031-05-06 07:08:09, weekday 02 for that Tuesday, and EA.
            Assert.Matches(Tx & "0D .. 01 01 31 05 06 07 08 09 02 EA", Txt(f))
            ' The device clock keeps running after it is set, so the read comes back 0 to 4
            ' seconds after the chosen time.
            Assert.InRange((ReadRtc(f) - chosen).TotalSeconds, 0, 4)
            Ui.Run(Sub()
                f.CheckBox2.Checked = True
                Assert.False(f.CheckBox1.Checked)
            End Sub)
        End Sub)
    End Sub

    ''' <summary>Types text into a box as the user does and closes the cap message it shows; returns the box's text.</summary>
    Private Shared Function TypePastCap(f As Form1, box As TextBox, text As String) As String
        ' Typing over the cap shows a modal message that blocks the UI thread. The text is
        ' therefore set through BeginInvoke, and this thread closes the message.
        Dim typing = f.BeginInvoke(Sub() box.Text = text)
        ' The message is whichever open form is not a Form1.
        Assert.True(Ui.WaitFor(Function() Application.OpenForms.Cast(Of Form).Any(Function(x) TypeOf x IsNot Form1), 5))
        Ui.Run(Sub() Application.OpenForms.Cast(Of Form).First(Function(x) TypeOf x IsNot Form1).Close())
        ' The BeginInvoke call completes only once the message is closed.
        Assert.True(typing.AsyncWaitHandle.WaitOne(5000))
        Return Ui.Run(Function() box.Text)
    End Function

    <Fact>
    Public Sub WrittenSettingsReadBack()
        WithDevice("", Sub(f, d)
            ' Values over the caps are cut down to 4095 and 4999.
            Assert.Equal({"4095", "4999"}, {TypePastCap(f, f.TextBox20, "4096"), TypePastCap(f, f.TextBox3, "5000")})
            ' Text that is not a number becomes 0, as empty text does.
            Ui.Run(Sub()
                f.TextBox20.Text = "3a"
                f.TextBox3.Text = "3a"
            End Sub)
            Assert.Equal({"0", "0"}, Ui.Run(Function() {f.TextBox20.Text, f.TextBox3.Text}))
            Dim boxes = Ui.Run(Function() {f.TextBox6, f.TextBox13, f.TextBox7, f.TextBox8, f.TextBox14, f.TextBox1, f.TextBox2, f.TextBox3, f.TextBox4, f.TextBox5, f.TextBox11,
                                          f.TextBox12, f.TextBox15, f.TextBox16, f.TextBox19, f.TextBox20, f.TextBox17, f.TextBox18, f.TextBox21, f.TextBox22, f.TextBox23, f.TextBox24})
            ' TextBox22 is left empty; 2.5 and 1.7 keep their decimal point.
            Dim values = {"31", "301", "3501", "501", "4", "2801", "1001", "151", "4999", "31", "101", "181", "101", "2201", "1001", "4095", "1002", "2501", "2.5", "", "1.7", "121"}
            Dim relDate As New Date(2024, 3, 5, 10, 20, 30)
            Ui.Run(Sub()
                For i = 0 To boxes.Length - 1
                    boxes(i).Text = values(i)
                Next
                f.DateTimeP_RelDate.Value = relDate
            End Sub)
            ' An empty box shows 0, so 0 is the expected read-back.
            values(19) = "0" ' TextBox22 left empty
            Assert.Equal(values, Ui.Run(Function() boxes.Select(Function(b) b.Text).ToArray()))
            Assert.True(PressAndWait(f, f.But_ReleaseDate, "设置成功"))
            ' 36 marks a 54-byte frame. After 01 02 come 31 as 1F 00 and 301 as 2D 01: two bytes
            ' each, low byte first.
            Assert.Matches(Tx & "36 .. 01 02 1F 00 2D 01 ", Txt(f))
            Ui.Run(Sub()
                For Each b In boxes
                    ' Every box and the date are overwritten, so the read below must restore them
                    ' from the device.
                    b.Text = "1"
                Next
                f.DateTimeP_RelDate.Value = New Date(2001, 1, 1)
            End Sub)
            ' Button1 reads the settings back, and its log ends with the production time.
            Assert.True(PressAndWait(f, f.Button1, "生产时间"))
            Assert.Contains("读取 设置参数 成功", Txt(f))
            Assert.Equal(values, Ui.Run(Function() boxes.Select(Function(b) b.Text).ToArray()))
            Assert.Equal(relDate, Ui.Run(Function() f.DateTimeP_RelDate.Value))
        End Sub)
    End Sub

    <Fact>
    Public Sub Switches_Confirmed_DebugTextLogged()
        WithDevice("", Sub(f, d)
            Assert.True(DoAndWait(f, Sub() f.CheckBox3.Checked = True, "设置成功"))
            ' Command 01 06 with FF turns debug on; with 00, further down, it turns debug off.
            Assert.Matches(Tx & "08 .. 01 06 FF 00 EA", Txt(f))
            ' With debug on the device sends text lines: data that is neither AE nor F0 shows as text.
            Assert.True(Ui.WaitFor(Function() Regex.IsMatch(f.RichTextBox1.Text, "\nDBG adc=\d+ base=\d+ mv=\d+ st=\d"), 8))
            Assert.True(DoAndWait(f, Sub() f.CheckBox3.Checked = False, "设置成功"))
            Assert.Matches(Tx & "08 .. 01 06 00 00 EA", Txt(f))
            Assert.True(DoAndWait(f, Sub() f.CheckBox4.Checked = True, "设置成功"))
            ' CheckBox4 sends 01 05 01.
            Assert.Matches(Tx & "08 .. 01 05 01 00 EA", Txt(f))
            Assert.True(PressAndWait(f, f.Button7, "设置成功"))
            ' Button7 sends 01 07 01.
            Assert.Matches(Tx & "08 .. 01 07 01 00 EA", Txt(f))
        End Sub)
    End Sub

    <Fact>
    Public Sub LogCount_WalkIntoGrid1_SlotRedrawn_Stop()
        WithDevice("", Sub(f, d)
            ' But_QueryLogInfo asks for the record count, which is shown in TextBox9.
            Ui.Press(f.But_QueryLogInfo)
            Assert.True(Ui.WaitFor(Function() f.TextBox9.Text <> "", 5))
            Dim n = CInt(Ui.Run(Function() f.TextBox9.Text))
            Assert.InRange(n, 6, 100) ' the stand-in holds 8 records, more than Grid1's 5 blank rows
            Assert.Contains($"日志数量：{n} ", Txt(f))
            ' Timer1 asks by Button5.PerformClick, which needs Button5 on screen: tab 2 (advanced view) is shown.
            Ui.Run(Sub()
                f.TabPage2.Parent = f.TabControl1
                f.TabControl1.SelectedTab = f.TabPage2
            End Sub)
            ' Button6 starts the walk, and its caption reads 停止查询 until the walk ends.
            Ui.Press(f.Button6)
            Assert.Equal("停止查询", Ui.Run(Function() f.Button6.Text))
            Assert.True(Ui.WaitFor(Function() f.Button6.Text = "一键查询", 30))
            ' The walk puts record r in row r, so row n holding n means the walk reached the last
            ' record.
            Assert.True(Ui.WaitFor(Function() f.Grid1.Rows > n AndAlso f.Grid1.Cell(n, 1).Text = n.ToString(), 3))
            Ui.Run(Sub()
                Assert.False(f.Timer1.Enabled)
                Assert.Equal(n.ToString(), f.TextBox10.Text)
                ' The grid ends with the header plus one row per record, n + 1 rows in all.
                Assert.Equal(n + 1, f.Grid1.Rows)
                For r = 1 To n
                    Assert.Equal(r.ToString(), f.Grid1.Cell(r, 1).Text)
                    Assert.NotEqual("", f.Grid1.Cell(r, 2).Text.Trim())
                Next
                ' Record 1 is a calibration with both levels; record 2 is a power-on with no
                ' detail text.
                Assert.Equal("传感器校准  LEL_0:1000  LEL_10:2200", f.Grid1.Cell(1, 3).Text)
                Assert.Equal("产品上电 ", f.Grid1.Cell(2, 3).Text)
                ' TextBox10 selects the record that Button5 reads.
                f.TextBox10.Text = "2"
            End Sub)
            ' Button5 reads record 2 again into its own row: row 2 is redrawn over a blanked row, none added.
            Ui.Run(Sub() f.Grid1.Cell(2, 3).Text = "")
            Ui.Press(f.Button5)
            Assert.True(Ui.WaitFor(Function() f.Grid1.Cell(2, 3).Text <> "", 5))
            ' Row 2 is refilled, while row 3 and the row count stay unchanged.
            Assert.Equal(("产品上电 ", "3", n + 1), Ui.Run(Function() (f.Grid1.Cell(2, 3).Text, f.Grid1.Cell(3, 1).Text, f.Grid1.Rows)))
            Ui.Press(f.Button6)
            ' The first press starts a walk and the second stops it at once.
            Ui.Press(f.Button6)
            Assert.Equal(("一键查询", False), Ui.Run(Function() (f.Button6.Text, f.Timer1.Enabled)))
            ' A blank count reads as 0: the walk asks for record 1 and stops.
            Ui.Run(Sub() f.TextBox9.Text = "")
            Ui.Press(f.Button6)
            Assert.True(Ui.WaitFor(Function() f.Button6.Text = "一键查询" AndAlso Not f.Timer1.Enabled, 3))
            ' With a count of 0 the walk asked for record 1 only.
            Assert.Equal("1", Ui.Run(Function() f.TextBox10.Text))
        End Sub)
    End Sub

    <Fact>
    Public Sub TxRxLines_ClearedAt256AndByButton24()
        WithDevice("", Sub(f, d)
            ' 300 lines exceed 256, so the next logged line clears the box first.
            Ui.Run(Sub() f.RichTextBox1.Text = String.Concat(Enumerable.Repeat("old" & vbLf, 300)))
            Ui.Press(f.Button3)
            Assert.True(Ui.WaitFor(Function() f.RichTextBox1.Text.Contains("RTC: "), 5))
            Dim log = Txt(f)
            Assert.DoesNotContain("old", log)
            ' A timestamp to the millisecond, with group 1 capturing the milliseconds since the
            ' last TX line.
            Dim head = "\(\d\d:\d\d:\d\d:\d{3}-(\d+) *\): "
            Assert.Matches("^Com-TX:" & head & "AE 08 .. 02 01 00 00 EA\r?\n", log)
            ' The reply is 0E long and carries status 00 and seven time bytes.
            Dim rx = Regex.Match(log, "\nCom-RX:" & head & "AE 0E .. 02 01 00( ..){7} EA\r?\n")
            Assert.True(rx.Success, log)
            Assert.InRange(CInt(rx.Groups(1).Value), 0, 1000) ' milliseconds since the TX line
            ' Button24 empties the log.
            Ui.Press(f.Button24)
            Assert.Equal("", Txt(f))
        End Sub)
    End Sub

    ''' <summary>Hands a frame to the form's receive-side parser in a 255-byte buffer, as the receive path does.</summary>
    Private Shared Sub Feed(f As Form1, ParamArray frame As Byte())
        ' buf(254) declares 255 bytes, all zero after the frame.
        Dim buf(254) As Byte
        frame.CopyTo(buf, 0)
        ' AnalyticalData is private, so it is called by reflection.
        Ui.CallPrivate(f, "AnalyticalData", buf)
    End Sub

    <Fact>
    Public Sub StatusFrame_FieldsFillTheLabels()
        Dim f = Ui.StartForm()
        Try
            ' 48 报警, 07 34 = 1844 mV, 01 02 = 258 days, 65 53 F1 00 = 1700000000 (shown at UTC+8).
            Feed(f, &HF0, &HF0, &HF0, &HF0, &H48, &H7, &H34, &H1, &H2, &H65, &H53, &HF1, &H0)
            Assert.Equal(("报警", Color.Red, "1844 mV", "258 天", "2023-11-15 06:13:20"),
                         Ui.Run(Function() (f.Lab_DeviceState.Text, f.Lab_DeviceState.ForeColor, f.Lab_mol.Text, f.Lab_WorkTime.Text, f.Lab_DeviceTime.Text)))
            ' After the red 报警, 0B gives 正常 and 2F gives 预热, and 01 then leaves 预热 on the label.
            For Each c In {(&HB, "正常"), (&H2F, "预热"), (&H1, "预热")} ' an unknown state keeps the label
                ' Bytes 00 07 give 7 mV, and the day and time fields are zero.
                Feed(f, &HF0, &HF0, &HF0, &HF0, c.Item1, 0, 7, 0, 0, 0, 0, 0, 0)
                Assert.Equal((c.Item2, "7 mV"), Ui.Run(Function() (f.Lab_DeviceState.Text, f.Lab_mol.Text)))
            Next
        Finally
            Ui.Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub LogRecord_WrongCheckByte_NotAdded()
        Dim f = Ui.StartForm()
        Try
            ' 03 01 reply, status 0, record: 1A sn 0E 00, time (BE), type 5 (上电), 4 data bytes, check byte.
            Dim frame As Byte() = {&HAE, 21, 0, 3, 1, 0, &H1A, 1, &HE, 0, &H65, &H53, &HF1, 0, 5, 0, 0, 0, 0, 0, &HEA}
            ' The record's check byte makes the bytes from 1A through the data, check included,
            ' sum to a low byte of FF.
            Dim sum = 0
            For i = 6 To 18
                sum += frame(i)
            Next
            ' Flipping bit 0 makes the check byte wrong by one.
            frame(19) = CByte((&HFF - sum) And &HFF) Xor CByte(1)
            Feed(f, frame)
            ' The reply is still logged as read even though the record is refused.
            Assert.Contains("读取日志成功", Txt(f))
            Assert.Equal("", Ui.Run(Function() f.Grid1.Cell(1, 1).Text.Trim()))
            ' Flipping bit 0 again restores the right check byte.
            frame(19) = frame(19) Xor CByte(1)
            Feed(f, frame)
            Assert.Equal(("1", "产品上电 "), Ui.Run(Function() (f.Grid1.Cell(1, 1).Text, f.Grid1.Cell(1, 3).Text)))
        Finally
            Ui.Close(f)
        End Try
    End Sub
End Class
