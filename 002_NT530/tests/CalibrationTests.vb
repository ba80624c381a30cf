Imports System.IO
Imports System.Reflection

''' <summary>
''' The one-key calibration (开始校时) against the device stand-in, the branches that fail
''' its result, and the state saved on closing. The command set and the process table only as
''' far as the run needs them.
''' </summary>
Public Class CalibrationTests
    ''' <summary>Seconds of the production time the user command 01 08 writes, 设备生产时间 2024-05-01 00:00:00.</summary>
    Private Shared ReadOnly Produced As Integer = CInt((New Date(2024, 5, 1) - New Date(1970, 1, 1)).TotalSeconds)

    ''' <summary>An AE frame as hex text: AE, length, the sum that makes all bytes add to FF, body, EA.</summary>
    Private Shared Function Frame(ParamArray body As Byte()) As String
        ' Worked example: Frame(2, 3, 0, 0) starts as AE 08 00 02 03 00 00 EA. The length byte is
        ' the body plus the four framing bytes, and the check slot stays 0 while the sum below is
        ' taken.
        Dim f As New List(Of Byte) From {&HAE, CByte(body.Length + 4), 0}
        f.AddRange(body)
        f.Add(&HEA)
        ' In that example the other bytes sum to 421, so 255 - 421 = -166, masked to 90 (5A). The
        ' whole frame then sums to 511 (1FF), whose low byte is FF.
        f(2) = CByte((&HFF - f.Sum(Function(b) CInt(b))) And &HFF)
        Return String.Join(" ", f.Select(Function(b) b.ToString("X2")))
    End Function

    ''' <summary>The bytes of hex text, padded with zeros to size (the receive buffer holds 255).</summary>
    Private Shared Function Bytes(hex As String, Optional size As Integer = 0) As Byte()
        Dim b = hex.Split(" "c).Select(Function(x) Convert.ToByte(x, 16)).ToList()
        ' New Byte(n - 1) {} holds n zero bytes. When size is 0 or already reached, n is 0 and New
        ' Byte(-1) {} adds nothing, so the array keeps the exact length of the hex.
        b.AddRange(New Byte(Math.Max(size - b.Count, 0) - 1) {})
        Return b.ToArray()
    End Function

    ''' <summary>The device's 02 02 reply: status 0, the default fields, then a production time.</summary>
    Private Shared Function ParamsReply(production As Integer) As String
        Dim body As New List(Of Byte) From {2, 2, 0}
        ' Twenty-two two-byte fields with values 1 to 22, each followed by 0. With the three head
        ' bytes and four time bytes the body is 51 bytes, so the length byte is 55.
        For i = 1 To 22 : body.AddRange({CByte(i), 0}) : Next
        ' BitConverter writes the seconds in the machine's byte order, as WriteProduction does, so
        ' a reply built from Produced carries the same four bytes the write sent.
        body.AddRange(BitConverter.GetBytes(production))
        Return Frame(body.ToArray())
    End Function

    ''' <summary>
    ''' Command 01 08 followed by the four bytes of Produced. The parsing test feeds this same frame
    ''' back as an echo that must not count as the answer.
    ''' </summary>
    Private Shared ReadOnly WriteProduction As String = Frame({CByte(1), CByte(8)}.Concat(BitConverter.GetBytes(Produced)).ToArray())
    ''' <summary>
    ''' Only these six aliases are added through the UI. The row combo must still list every other
    ''' alias the tests pick, such as 设置RTC时间 or 开启上报.
    ''' </summary>
    Private Shared ReadOnly Commands As New Dictionary(Of String, String) From {
        {"读取软件版本号", Frame(2, 3, 0, 0)}, {"读取实时值", Frame(2, 4, 0, 0)}, {"读取参数", Frame(2, 2, 0, 0)},
        {"写生产时间", WriteProduction}, {"读取未知", Frame(2, 5, 0, 0)}, {"读取设备key", Frame(2, 9, 0, 0)}}
    ''' <summary>
    ''' Ten aliases in run order. The full-run test appends 读取未知 as an eleventh row and then
    ''' unchecks it.
    ''' </summary>
    Private Shared ReadOnly FullRun As String() = {"读取软件版本号", "获取服务器key", "设置设备key", "读取设备key", "设置RTC时间", "延时",
        "读取实时值", "写生产时间", "读取参数", "读取RTC时间"}

    ''' <summary>As a user in the advanced view (its table pane shown without the password InputBox):
    ''' adds the aliases with their commands, then a row per alias, checked, with the alias picked.</summary>
    Private Shared Sub BuildTable(f As Form1, ParamArray aliases As String())
        Ui.Run(Sub() f.SplitContainer4.Panel1Collapsed = False)
        For Each pair In Commands
            Ui.Run(Sub()
                       f.T_CommandAlias.Text = pair.Key
                       f.ToolStripTextBox2.Text = pair.Value
                   End Sub)
            ' ToolStripButton1 adds the current alias with its frame text; text it cannot read is
            ' refused, as CommandSetTests shows.
            Ui.Press(f.ToolStripButton1)
        Next
        For Each a In aliases
            ' One empty row per alias. The rows are then filled by position, so row 1 gets the
            ' first alias.
            Ui.Press(f.ToolStripButton5)
        Next
        ' SelectionChangeCommitted is raised for user picks, not when SelectedIndex is set in
        ' code. The protected raiser is therefore invoked by reflection so the table takes the
        ' pick.
        Dim commit = GetType(ComboBox).GetMethod("OnSelectionChangeCommitted", BindingFlags.Instance Or BindingFlags.NonPublic)
        For row = 1 To aliases.Length
            ' Copying row into r gives each lambda a value of its own instead of the loop
            ' variable.
            Dim a = aliases(row - 1), r = row
            ' Clicking column 1 checks the row; clicking column 2 opens its alias combo.
            Ui.ClickCell(f.ProcessTable, r, 1)
            Ui.ClickCell(f.ProcessTable, r, 2)
            Ui.Run(Sub()
                       Dim combo = f.ProcessTable.ComboBox(2)
                       combo.SelectedIndex = combo.Items.IndexOf(a)
                       commit.Invoke(combo, {EventArgs.Empty})
                   End Sub)
            ' Column 2 shows the alias only once the commit has gone through.
            Assert.True(Ui.WaitFor(Function() f.ProcessTable.Cell(r, 2).Text = a, 5))
        Next
    End Sub

    ''' <summary>Presses 开始校时 and waits until the button reads 开始校时 again.</summary>
    Private Shared Sub RunTable(f As Form1)
        ' The same button starts and stops a run. Its caption changes while running and reads 开始校时
        ' again when the run has ended.
        Ui.Press(f.ToolStripButton3)
        Assert.True(Ui.WaitFor(Function() f.ToolStripButton3.Text = "开始校时", 30))
    End Sub

    ''' <summary>The last row of Grid_table by column name.</summary>
    Private Shared Function LastRow(f As Form1) As Dictionary(Of String, String)
        ' Columns 1 to 49 are TableEnum values 测试时间 through 设备ClientId. Column 0 (ID) is left out,
        ' and with it the grid has the 50 columns that TableEnum.MAX counts.
        Return Ui.Run(Function() Enumerable.Range(1, 49).ToDictionary(
            Function(c) [Enum].GetName(GetType(Form1.TableEnum), c), Function(c) f.Grid_table.Cell(f.Grid_table.Rows - 1, c).Text))
    End Function

    Private Shared Function LastRowIs(f As Form1, color As Color) As Boolean
        ' The color is read over the row's whole range, so the row counts as green or red only as
        ' a whole.
        Return Ui.Run(Function() f.Grid_table.Range(f.Grid_table.Rows - 1, 1, f.Grid_table.Rows - 1, 49).ForeColor = color)
    End Function

    Private Shared Sub AssertSameRow(grid As Dictionary(Of String, String), db As DataRow)
        For Each pair In grid
            ' A DBNull in the database counts as empty text. The column name is passed as the
            ' failure message so a mismatch names its column.
            Assert.True(pair.Value = If(IsDBNull(db(pair.Key)), "", CStr(db(pair.Key))), pair.Key)
        Next
    End Sub

    <Fact>
    Public Sub Run_OfTheCheckedRows_EndsInAGreenRowInGridSqliteAndMariaDb()
        ' A fresh uuid for each run lets the MariaDB query below select this run's row by UUID
        ' alone.
        Dim uuid = Guid.NewGuid().ToString("N").Substring(0, 24).ToUpper()
        Dim f = Ui.StartForm()
        Try
            ' The device clock runs 600 seconds ahead, so the RTC read passes only because the
            ' run's 设置RTC时间 node sets that clock.
            Using d As New Device($"--offset 600 --uuid {uuid}")
                d.OpenIn(f)
                BuildTable(f, FullRun.Concat({"读取未知"}).ToArray())
                ' A second click on column 1 clears the check of the last row, 读取未知, which never
                ' gets an answer. The green result therefore shows that unchecked rows are not
                ' sent.
                Ui.ClickCell(f.ProcessTable, FullRun.Length + 1, 1)   ' unchecked again: not sent
                ' Column 3 holds the frame of the alias picked in column 2.
                Assert.Equal(Frame(2, 3, 0, 0), Ui.Run(Function() f.ProcessTable.Cell(1, 3).Text))
                RunTable(f)
            End Using
            Assert.Equal("成功", Ui.Run(Function() f.Label38.Text))
            ' The header row plus one result row.
            Assert.Equal(2, Ui.Run(Function() f.Grid_table.Rows))
            Assert.True(LastRowIs(f, Color.Green))
            Dim row = LastRow(f)
            Assert.Equal({"1", "成功"}, {row("测试结果"), row("测试信息")})
            ' KeyFetch_ThreeInARow_EachAnswered shows that repeated fetches for one uuid return
            ' the same ClientId. That is why a second fetch here can be compared with what the run
            ' stored.
            Dim api = Form1.API_AllocationBarCode(uuid, 530, 1).Response
            Assert.Equal({api.SecretKey, CStr(api.ClientId)}, {row("服务器key"), row("服务器ClientId")})
            ' The device's clock, 10 minutes ahead, was set; its parameters and the production time it was given.
            Assert.InRange(Date.Parse(row("RTC时间")), Now.AddSeconds(-10), Now)
            ' These are the device's parameter fields as 读取参数 read them, and 设备生产时间 shows the
            ' Produced date that 写生产时间 wrote.
            Assert.Equal({"0", "30", "3500", "3400", "12", "120", "2024-05-01 00:00:00"},
                         {row("校准结果"), row("稳定消抖时间_秒"), row("传感器极大值"), row("校准最大值_LEV_10"),
                          row("泄露恢复正常_条件1"), row("泄露恢复正常_条件2消抖时间_分"), row("设备生产时间")})
            ' The UUID column shows the 24 hex digits as twelve pairs, each followed by a space,
            ' e.g. "AB CD ... EF ".
            Assert.Equal({"12", "530", String.Concat(Enumerable.Range(0, 12).Select(Function(i) uuid.Substring(2 * i, 2) & " "))},
                         {row("软件版本号"), row("设备类型ID"), row("UUID")})
            Assert.NotEqual("", row("实时值"))
            ' Single fails unless the run stored exactly one row.
            Dim sqlite = StartTests.SqliteTable("SELECT * FROM calibrationtest").Rows.Cast(Of DataRow).Single()
            AssertSameRow(row, sqlite)
            ' 读取设备key, after 设置设备key, gives back the key and the ClientId the API gave.
            Assert.Equal({api.SecretKey, CStr(api.ClientId)}, {CStr(sqlite("设备key")), CStr(sqlite("设备ClientId"))})
            ' The same row must also be found, once, through the form's connection string, by its
            ' UUID.
            Using db As New DbExecutor(DbExecutor.DbTypeEnum.Mysql, f.DbConnString)
                db.Open()
                AssertSameRow(row, db.ExecuteDataTable($"SELECT * FROM calibrationtest WHERE UUID = '{row("UUID")}'", False).Rows.Cast(Of DataRow).Single())
            End Using
        Finally
            Ui.Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub Run_EndingWithReportOff_EndsInAGreenRow()
        Dim f = Ui.StartForm()
        Try
            Using d As New Device()
                d.OpenIn(f)
                BuildTable(f, "开启上报", "关闭上报")
                RunTable(f)
            End Using
            Assert.Equal("成功", Ui.Run(Function() f.Label38.Text))
            Assert.True(LastRowIs(f, Color.Green))
        Finally
            Ui.Close(f)
        End Try
    End Sub

    ''' <summary>获取服务器key three times in one session: each fetch gets its reply.</summary>
    <Fact>
    Public Sub KeyFetch_ThreeInARow_EachAnswered()
        Dim uuid = Guid.NewGuid().ToString("N").ToUpper()
        ' The three fetches run one after another inside a task, so the wait can cap them at 20
        ' seconds in all.
        Dim fetches = Task.Run(Function() Enumerable.Range(1, 3).Select(Function(i) Form1.API_AllocationBarCode(uuid, 530, 1).Response.ClientId).ToArray())
        Assert.True(fetches.Wait(20000))
        ' Distinct leaves one value only when every fetch gave the same ClientId.
        Assert.Single(fetches.Result.Distinct())
    End Sub

    ''' <summary>A device whose clock is behind or ahead and not set, and one that never answers a command.</summary>
    <Theory>
    <InlineData("--offset -600", "读取参数", "失败：设备RTC时钟故障")>
    <InlineData("--offset 600", "读取参数", "失败：设备RTC时钟故障")>
    <InlineData("", "读取未知", "节点:读取未知 :发送失败！")>
    Public Sub Run_WithAFaultyDevice_EndsInARedRow(deviceArgs As String, second As String, info As String)
        ' No 设置RTC时间 is in the table, so a clock 600 seconds behind or ahead fails the RTC check.
        ' The third case puts a command that gets no reply in second place.
        Dim f = Ui.StartForm()
        Try
            Using d As New Device(deviceArgs)
                d.OpenIn(f)
                ' 读取软件版本号 runs first, so the red row still carries 软件版本号 12 whatever fails after
                ' it.
                BuildTable(f, "读取软件版本号", second, "读取RTC时间")
                RunTable(f)
            End Using
            Assert.Equal("失败", Ui.Run(Function() f.Label38.Text))
            Assert.True(LastRowIs(f, Color.Red))
            Dim row = LastRow(f)
            Assert.Equal({"0", info, "12"}, {row("测试结果"), row("测试信息"), row("软件版本号")})
            ' A failed run still stores its row, with 测试结果 0.
            Assert.Equal(1, StartTests.SqliteTable("SELECT * FROM calibrationtest WHERE 测试结果 = '0'").Rows.Count)
            If second = "读取未知" Then
                ' Sent three times, then the run ends before the next row is sent.
                Dim log = Ui.Run(Function() f.RichTextBox1.Text)
                ' Splitting on the frame with its leading space gives one piece more than there
                ' are occurrences, e.g. 4 pieces for 3 sends.
                Assert.Equal(3, log.Split({" " & Frame(2, 5, 0, 0)}, StringSplitOptions.None).Length - 1)
                ' Status 0 on the RTC node means the run ended before sending the row after the
                ' failed one.
                Assert.Equal(0, Ui.Run(Function() f.SendNodes(2).SendNode.SendStatus))
            Else
                ' The RTC read went through and shows the device's own clock, about 600 seconds
                ' off the PC in either direction.
                Assert.InRange(Math.Abs((Date.Parse(row("RTC时间")) - Now).TotalSeconds), 590, 610)
            End If
        Finally
            Ui.Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub Run_OfAKeyFetchWithNoVersionRead_EndsInARedRow()
        Dim f = Ui.StartForm()
        Try
            Using d As New Device()
                d.OpenIn(f)
                BuildTable(f, "获取服务器key", "读取RTC时间")
                RunTable(f)
            End Using
            Assert.Equal("失败", Ui.Run(Function() f.Label38.Text))
            Assert.True(LastRowIs(f, Color.Red))
            ' The key fetch fails when no 读取软件版本号 comes before it in the table.
            Assert.Equal({"0", "节点:获取服务器key :执行失败！"}, {LastRow(f)("测试结果"), LastRow(f)("测试信息")})
        Finally
            Ui.Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub Stop_AndAnEmptyTable_StoreNothing()
        Dim f = Ui.StartForm()
        Try
            Using d As New Device()
                d.OpenIn(f)
                BuildTable(f, "读取软件版本号", "延时", "读取RTC时间")
                Ui.Press(f.ToolStripButton3)
                ' SendNodes(1) is the 延时 row. A SendCount of 1 means the run is inside its delay,
                ' so the second press stops it mid-run.
                Assert.True(Ui.WaitFor(Function() f.SendNodes(1).SendNode.SendCount = 1, 5))   ' in 延时
                Ui.Press(f.ToolStripButton3)
                ' Stopping restores the caption at once, before the thread has ended.
                Assert.Equal("开始校时", Ui.Run(Function() f.ToolStripButton3.Text))
                ' Join waits up to 5 seconds for the send thread to finish.
                Assert.True(f.StartSendThread.Join(5000))
                ' After the stop the label reads 失败, the RTC node was never sent, and the grid
                ' keeps only its header row, so no result row was added.
                Assert.Equal({"失败", "0", "1"}, Ui.Run(Function() {f.Label38.Text, CStr(f.SendNodes(2).SendNode.SendStatus), CStr(f.Grid_table.Rows)}))
                ' 重置 leaves no rows: the run is refused.
                Ui.Press(f.ToolStripButton4)
                Dim before = f.StartSendThread
                ' With only the header row left, the run is refused before any thread starts, so
                ' the field still holds the old thread object.
                Ui.Press(f.ToolStripButton3)
                Assert.Equal("命令列表为空！！！", Ui.Run(Function() f.Label38.Text))
                Assert.Same(before, f.StartSendThread)
            End Using
            ' Neither the stopped run nor the refused one wrote a row to SQLite.
            Assert.Equal(0, StartTests.SqliteTable("SELECT * FROM calibrationtest").Rows.Count)
        Finally
            Ui.Close(f)
        End Try
    End Sub

    ''' <summary>A node that was sent with the frame given and got the replies given.</summary>
    Private Shared Function Sent(frameHex As String, ParamArray replies As String()) As SendNode
        ' The frames here are exact length, not the 255-byte buffers the receive path uses.
        Dim n As New SendNode()
        n.SetSendData(Bytes(frameHex))
        n.ResendRefresh()
        For Each r In replies : n.RecvRefresh(Bytes(r)) : Next
        Return n
    End Function

    <Fact>
    Public Sub Store_FailsTheRowOnRepliesItCannotRead()
        Dim f = Ui.StartForm()
        Try
            ' Each case holds an alias, the sent frame, the reply and the expected info text. The
            ' first reply, 02 05 00, has no parser; the second answers 02 03 with a 02 04 reply.
            For Each c In {({"读取未知", Frame(2, 5, 0, 0), Frame(2, 5, 0), "节点:读取未知 :接收数据未找到对应解析方式！"}),
                           ({"读取软件版本号", Frame(2, 3, 0, 0), Frame(2, 4, 0), "节点:读取软件版本号 :接收数据异常！"})}
                Ui.Run(Sub()
                           ' The store reads only SendNodes, so replacing them sets up each case
                           ' without a run.
                           f.SendNodes.Clear()
                           f.SendNodes.Add((c(0), Sent(c(1), c(2))))
                           ' StoreTestDataInTheDatabase returns the same info text it writes into
                           ' the row.
                           Assert.Equal(c(3), f.StoreTestDataInTheDatabase())
                       End Sub)
                Assert.Equal({"0", c(3)}, {LastRow(f)("测试结果"), LastRow(f)("测试信息")})
                Assert.True(LastRowIs(f, Color.Red))
            Next
        Finally
            Ui.Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub Parsing_FailsTheRunOnAnotherProductionTimeOrAnRtcReadInTheSecondOfItsSetting()
        Dim f = Ui.StartForm()
        Try
            ' The parser works on a 255-byte buffer, so each frame is padded with zeros to that
            ' size.
            Dim parse = Sub(hex As String) Ui.CallPrivate(f, "SendNodesParsing", Bytes(hex, 255))
            Ui.Run(Sub()
                       f.SendNodes.Clear()
                       ' The nodes are the write, the params read, and an RTC read that was never
                       ' sent. IsRunningTest is set so the test can see a mismatch turn it off.
                       f.SendNodes.AddRange({("写生产时间", Sent(WriteProduction)), ("读取参数", Sent(Frame(2, 2, 0, 0))), ("读取RTC时间", New SendNode())})
                       f.IsRunningTest = True
                   End Sub)
            parse(WriteProduction)   ' the command's own echo is not its answer
            Assert.Equal(0, f.SendNodes(0).SendNode.RecvStatus)
            ' A 01 08 reply with status 0 is the real answer and sets RecvStatus to 1.
            parse(Frame(1, 8, 0))
            Assert.Equal(1, f.SendNodes(0).SendNode.RecvStatus)
            ' The params reply carries a production time 3600 seconds after the one written. It is
            ' received, but the mismatch sets IsSetTimeFailed and ends the run.
            parse(ParamsReply(Produced + 3600))
            Assert.Equal({True, True, False}, {f.SendNodes(1).SendNode.RecvStatus = 1, f.IsSetTimeFailed, f.IsRunningTest})
            ' Storing after that mismatch gives a failed row.
            Ui.Run(Sub() f.StoreTestDataInTheDatabase())
            Assert.Equal("0", LastRow(f)("测试结果"))

            ' rtc drops the milliseconds, so it equals to the second the time the device reports.
            Dim n = Now, rtc = New Date(n.Year, n.Month, n.Day, n.Hour, n.Minute, n.Second)
            ' The decimal digits are read as hex digits, e.g. 59 gives "59" and then byte 59 hex,
            ' which is the BCD form of the reply's time fields.
            Dim bcd = Function(v As Integer) Convert.ToByte(v.ToString("00"), 16)
            Ui.Run(Sub()
                       f.SendNodes.Clear()
                       f.SendNodes.Add(("读取RTC时间", Sent(Frame(2, 1, 0, 0))))
                       ' RTC_Time is the time the form set, and the reply below matches it to the
                       ' second.
                       f.RTC_Time = rtc
                       f.IsRunningTest = True
                   End Sub)
            ' The reply is 02 01 with status 0, then year within the century, month, day, hour,
            ' minute and second in BCD, then DayOfWeek with Sunday as 0.
            parse(Frame(2, 1, 0, bcd(rtc.Year Mod 100), bcd(rtc.Month), bcd(rtc.Day), bcd(rtc.Hour), bcd(rtc.Minute), bcd(rtc.Second), CByte(rtc.DayOfWeek)))
            ' A read equal to the very second of the setting counts as a failed RTC and ends the
            ' run.
            Assert.Equal({True, False}, {f.IsRtcTimeFailed, f.IsRunningTest})
        Finally
            Ui.Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub Close_SavesPortToleranceTableAndResultGrid_AndTheNextStartRestoresThem()
        Dim f = Ui.StartForm(), g As Form1 = Nothing
        Try
            Ui.Run(Sub()
                       f.ComboBox8.Text = "/dev/ttyVsaved"
                       f.ToolStripTextBox1.Text = "5"
                   End Sub)
            BuildTable(f, "读取软件版本号", "写生产时间")
            ' The log's file name holds whole seconds only, so the lower bound starts one second
            ' back. E.g. with Now at 10:00:00.400, the file named 100000 would fail a bound of
            ' 10:00:00.400 but passes 09:59:59.400.
            Dim closing = Now.AddSeconds(-1)
            Ui.Close(f)
            ' Single requires exactly one .flx file in the folder after the close.
            Dim log = Directory.GetFiles("C:/NT2406_Tool/Log", "*.flx").Single()
            Assert.InRange(Date.ParseExact(Path.GetFileNameWithoutExtension(log), "yyyyMMddHHmmss", Nothing), closing, Now)
            Ui.Run(Sub()
                       Dim saved As New FlexCell.Grid()
                       saved.OpenFile(log)
                       ' The saved grid has 50 columns, as TableEnum.MAX, and only its header row,
                       ' since no run was made.
                       Assert.Equal({50, 1}, {saved.Cols, saved.Rows})
                       Assert.Equal("服务器ClientId", saved.Cell(0, Form1.TableEnum.服务器ClientId).Text)
                   End Sub)

            ' The second start reads back what the first form saved on closing.
            g = Ui.StartForm(False)
            Ui.Run(Sub()
                       Assert.Equal({"/dev/ttyVsaved", "5", "5"}, {g.ComboBox8.Text, g.ToolStripTextBox1.Text, CStr(g.MaxTimeDiff)})
                       ' The header plus the two rows built before closing.
                       Assert.Equal(3, g.ProcessTable.Rows)
                       ' Row 2 kept its check, its alias and its frame.
                       Assert.Equal({"1", "写生产时间", WriteProduction}, {g.ProcessTable.Cell(2, 1).Text, g.ProcessTable.Cell(2, 2).Text, g.ProcessTable.Cell(2, 3).Text})
                       Assert.Equal(WriteProduction, String.Join(" ", g.CommandSetDic("写生产时间").Select(Function(b) b.ToString("X2"))))
                       ' 设置设备key is not among the aliases this test added, yet the restored
                       ' command set holds it.
                       Assert.True(g.CommandSetDic.ContainsKey("设置设备key"))
                       ' The tolerance is saved on close, so it is set back to 2 before this form
                       ' closes.
                       g.ToolStripTextBox1.Text = "2"   ' the default again for later starts
                   End Sub)
        Finally
            ' f is already closed and disposed unless the test failed before closing it, and g may
            ' still be Nothing.
            For Each x In {f, g}.Where(Function(y) y IsNot Nothing AndAlso Not y.IsDisposed) : Ui.Close(x) : Next
        End Try
    End Sub
End Class
