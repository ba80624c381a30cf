Imports System.IO
Imports System.Text
Imports System.Threading
Imports FlexCell
Imports Newtonsoft.Json

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "定义变量"

#End Region

    ''' <summary>
    ''' Flips periodic_reporting_switch and sends command 4 with the new state in byte 5. If
    ''' SendPortData reports failure, the flip is undone, so the flag and the button caption only
    ''' change when the frame went out. The caption names what the next click will do.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ' The buffer holds 21 bytes, but only the first 8 are passed to SendPortData; byte 1
        ' matches that frame size.
        Dim data = New Byte(20) {}
        If periodic_reporting_switch = 1 Then
            periodic_reporting_switch = 0
        Else
            periodic_reporting_switch = 1
        End If
        data(0) = &HAE
        data(1) = 8 ' Key
        data(2) = 0 'cs
        data(3) = 1 ' len
        data(4) = 4 ' 指令
        data(5) = periodic_reporting_switch
        data(6) = 0 'cs
        data(7) = 234
        ' The check is worked out over the 8 sent bytes while byte 2 still holds zero and is then
        ' stored in byte 2. Any change to the frame bytes has to come before this line.
        data(2) = GetSumCheckMod(data, 8)
        If SendPortData(data, 8) = True Then
            If periodic_reporting_switch = 1 Then
                Button2.Text = "关闭上报"
                Button2.ForeColor = Color.Red
            Else
                Button2.Text = "开启上报"
                Button2.ForeColor = Color.Black
            End If
        Else
            ' 1 - x swaps 0 and 1, which restores the value held before the click.
            periodic_reporting_switch = 1 - periodic_reporting_switch
        End If
    End Sub

#Region "RTC-读取，设置"

    ''' <summary>
    ''' Sends command 1 with byte 3 set to 2 and an empty two-byte body.
    ''' Device_Read_Set_Info_Parsing decodes a reply whose byte 4 is 1 as an RTC read.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        Dim data = New Byte(20) {}
        data(0) = &HAE
        data(1) = 8
        data(2) = 0
        data(3) = 2
        data(4) = &H1
        data(5) = 0
        data(6) = 0
        data(7) = &HEA
        data(2) = GetSumCheckMod(data, 8)
        SendPortData(data, 8)
    End Sub

#End Region

    ''' <summary>
    ''' Same frame as Button3 except for command byte 2, the reply kind that
    ''' Device_Read_Set_Info_Parsing passes to Show_Device_SetInfo.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim data = New Byte(20) {}
        data(0) = &HAE
        data(1) = 8
        data(2) = 0
        data(3) = 2
        data(4) = &H2
        data(5) = 0
        data(6) = 0
        data(7) = &HEA
        data(2) = GetSumCheckMod(data, 8)
        SendPortData(data, 8)
    End Sub

#Region "debug,LOG输出"

    ''' <summary>
    ''' Sends command 6 with 255 in byte 5 when the box is checked and 0 when it is not. Setting
    ''' Checked from code also raises this event and sends the frame.
    ''' </summary>
    Private Sub CheckBox3_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox3.CheckedChanged
        Dim data = New Byte(20) {}
        data(0) = &HAE
        data(1) = 8 ' Key
        data(2) = 0 'cs
        data(3) = 1 ' len
        data(4) = 6 ' 指令
        If CheckBox3.Checked = True Then
            data(5) = 255
        Else
            data(5) = 0
        End If
        data(6) = 0 'cs
        data(7) = 234
        data(2) = GetSumCheckMod(data, 8)
        SendPortData(data, 8)
    End Sub

    ''' <summary>
    ''' Sends command 5 with byte 5 set to 1 or 0 to match the box.
    ''' </summary>
    Private Sub CheckBox4_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox4.CheckedChanged
        Dim data = New Byte(20) {}
        data(0) = &HAE
        data(1) = 8 ' Key
        data(2) = 0 'cs
        data(3) = 1 ' len
        data(4) = 5 ' 指令
        If CheckBox4.Checked = True Then
            data(5) = 1
        Else
            data(5) = 0
        End If
        data(6) = 0 'cs
        data(7) = 234
        data(2) = GetSumCheckMod(data, 8)
        SendPortData(data, 8)
    End Sub

    ''' <summary>
    ''' Sends command 7 with a fixed argument of 1 in byte 5.
    ''' </summary>
    Private Sub Button7_Click(sender As Object, e As EventArgs) Handles Button7.Click
        Dim data = New Byte(20) {}
        data(0) = &HAE
        data(1) = 8
        data(2) = 0
        data(3) = 1
        data(4) = &H7
        data(5) = &H1
        data(6) = 0
        data(7) = &HEA
        data(2) = GetSumCheckMod(data, 8)
        SendPortData(data, 8)
    End Sub

    ''' <summary>
    ''' Asks for one log record by its number in TextBox10. Device_Log_Data_Parsing reads TextBox10
    ''' again when the reply arrives to choose the list slot, so the box must not change between
    ''' request and reply.
    ''' </summary>
    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        Dim data = New Byte(20) {}
        ' Val turns blank or non-numeric text into 0. Only the low two bytes of the Integer are
        ' used below.
        Dim arr = BitConverter.GetBytes(CInt(Val(TextBox10.Text)))
        data(0) = &HAE
        data(1) = 8 ' Key
        data(2) = 0 'cs
        data(3) = 3 ' len
        data(4) = 1 ' 索引
        ' BitConverter gives the lowest byte first, so arr(1) is the high byte and the number goes
        ' out highest byte first. For example, 300 = 0x012C gives 0x01 then 0x2C, and 70000 keeps
        ' only 0x1170.
        data(5) = arr(1)
        data(6) = arr(0)
        data(7) = &HEA
        data(2) = GetSumCheckMod(data, 8)
        SendPortData(data, 8)
    End Sub

#End Region

    ''' <summary>
    ''' Starts or stops the automatic log query that Timer1_Tick drives. Both branches reset the
    ''' tick counter, so a restart always waits a full ten ticks before the first request.
    ''' </summary>
    Private Sub Button6_Click(sender As Object, e As EventArgs) Handles Button6.Click
        If g_Auto_Log_Query_Enable = True Then
            Timer1.Interval = 10
            Timer1.Enabled = False
            g_Auto_Log_Query_Cnt = 0
            g_Auto_Log_Query_Enable = False
            Button6.ForeColor = Color.Black
            Button6.Text = "一键查询"
        Else
            Timer1.Interval = 10
            Timer1.Enabled = True
            g_Auto_Log_Query_Cnt = 0
            g_Auto_Log_Query_Enable = True
            ' Zero is written so that the tick's first increment asks for record 1.
            TextBox10.Text = 0
            Button6.ForeColor = Color.Red
            Button6.Text = "停止查询"
        End If
    End Sub

    ''' <summary>
    ''' Acts on every tenth tick, so requests at the 10 ms interval go out about 100 ms apart. Each
    ''' request raises TextBox10 by one and sends it through Button5. The run stops when the number
    ''' reaches the count in TextBox9, which Device_LogInfo_Data_Parsing fills from the log-info
    ''' reply. With TextBox9 at 3, records 1, 2 and 3 are requested and the run then stops.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        g_Auto_Log_Query_Cnt += 1
        If g_Auto_Log_Query_Cnt >= 10 Then
            g_Auto_Log_Query_Cnt = 0
            ' Val reads an empty or non-numeric box as 0, so a blank count stops after record 1.
            Dim n1 = CInt(Val(TextBox10.Text))
            Dim n2 = CInt(Val(TextBox9.Text))
            If SerialPort.IsOpen = True Then
                n1 += 1
                ' The box is written before PerformClick because Button5_Click reads the record
                ' number from it.
                TextBox10.Text = n1
                Button5.PerformClick()
                ' The test comes after the send, so record n2 itself is still requested. A count
                ' of 0 stops the run after record 1.
                If n1 >= n2 Then
                    Timer1.Interval = 10
                    Timer1.Enabled = False
                    g_Auto_Log_Query_Cnt = 0
                    g_Auto_Log_Query_Enable = False
                    Button6.ForeColor = Color.Black
                    Button6.Text = "一键查询"
                End If
            Else
                ' A closed port ends the run in the same way as reaching the count, and then
                ' alerts the user.
                Timer1.Interval = 10
                Timer1.Enabled = False
                g_Auto_Log_Query_Cnt = 0
                g_Auto_Log_Query_Enable = False
                Button6.ForeColor = Color.Black
                Button6.Text = "一键查询"
                MsgBox("请打开串口！")
            End If
        End If
        Console.WriteLine($"Timer1_Tick {g_Auto_Log_Query_Cnt}")
    End Sub

#Region "GRID"

    ''' <summary>
    ''' Sets up Grid1 with header row 0 and five empty data rows; column 0 shows row numbers.
    ''' Drawing is turned off during the setup and turned back on with a single refresh at the end.
    ''' </summary>
    Private Sub Grid_Format_initial()
        With Grid1
            .AutoRedraw = False
            .Rows = 6 '   设置行数为 6
            .Cols = 4 '   设置列数为 4
            .DefaultFont = New Font("Tahoma", 8) '   设置默认字体为 8磅 Tahoma
            .ExtendLastCol = True
            .BackColor1 = System.Drawing.Color.FromArgb(231, 235, 247)
            .GridColor = System.Drawing.Color.FromArgb(148, 190, 231)
            .Cell(0, 1).Text = " 序号 "
            .Cell(0, 2).Text = "             时间            "
            .Cell(0, 3).Text = "内容"

            .Column(1).CellType = CellTypeEnum.TextBox
            .Column(2).CellType = CellTypeEnum.TextBox
            .Column(3).CellType = CellTypeEnum.TextBox

            .Column(1).AutoFit() '   自适应大小
            .Column(2).AutoFit() '   自适应大小
            .Column(3).AutoFit() '   自适应大小

            .Column(1).Alignment = AlignmentEnum.CenterCenter
            .Column(2).Alignment = AlignmentEnum.CenterCenter
            .Column(3).Alignment = AlignmentEnum.CenterCenter

            .SelectionMode = SelectionModeEnum.ByRow '   整行选择模式

            .DisplayRowNumber = True
            .AutoRedraw = True
            .Refresh() '   刷新控件
        End With
    End Sub

    ''' <summary>
    ''' Writes the newest list entry into grid row Count: entry i sits in row i + 1 because row 0 is
    ''' the header. When the list has outgrown the data rows, one row is appended. With Rows = 6,
    ''' the sixth record gives 6 &gt; 5 and adds row 6. Only one row is added per call, so the list
    ''' may grow by at most one between calls.
    ''' </summary>
    Public Sub Grid_ADD_LOG_Data(data_list As List(Of LOG_Data_List), show_grid As Grid)
        If data_list.Count > show_grid.Rows - 1 Then
            Console.WriteLine("Grid - 添加新行")
            show_grid.AddItem(" ", True)
        End If
        Dim index = data_list.Count - 1
        Dim str = String.Format("List Count:{0} Rows:{1}", index, show_grid.Rows)
        Console.WriteLine(str)
        show_grid.Cell(data_list.Count, 1).Text = data_list(index).sn
        show_grid.Cell(data_list.Count, 2).Text = data_list(index).time
        show_grid.Cell(data_list.Count, 3).Text = data_list(index).parsing
    End Sub

    ''' <summary>
    ''' Redraws the entry for an existing slot. Row must be at least 1, since entry row - 1 is read;
    ''' a row past the end gets one new grid row first.
    ''' </summary>
    Public Sub Grid_Refresh_LOG_Data(data_list As List(Of LOG_Data_List), row As Integer, show_grid As Grid)
        If row > show_grid.Rows - 1 Then
            Console.WriteLine("Grid - 添加新行")
            show_grid.AddItem(" ", True)
        End If
        Dim index = row - 1
        Dim str = String.Format("List Count:{0} Rows:{1}", index, show_grid.Rows)
        Console.WriteLine(str)
        show_grid.Cell(row, 1).Text = data_list(index).sn
        show_grid.Cell(row, 2).Text = data_list(index).time
        show_grid.Cell(row, 3).Text = data_list(index).parsing
    End Sub

#End Region

    ''' <summary>
    ''' Sets TextBox2check, the gate that ToolStripButton1_Click tests before it converts the text
    ''' with HexStringToByteArray.
    ''' </summary>
    Private Sub ToolStripTextBox2_TextChanged(sender As Object, e As EventArgs) Handles ToolStripTextBox2.TextChanged
        TextBox2check = True
        ' HexStringToByteArray reads the digits in pairs, so an odd number of them is refused too.
        If String.IsNullOrEmpty(ToolStripTextBox2.Text.Trim()) OrElse ToolStripTextBox2.Text.Replace(" ", "").Length Mod 2 = 1 Then
            ' Blank text or an odd digit count fails the check, although the text colour stays
            ' black.
            TextBox2check = False
        End If

        ' Each valid character resets the colour to black. The loop stops at the first non-hex
        ' character, which leaves the text red and the check false.
        For i = 0 To ToolStripTextBox2.Text.Length - 1
            Dim intCheck = ToolStripTextBox2.Text.Substring(i, 1)
            If (intCheck >= "0" And intCheck <= "9") Or (intCheck.ToUpper() >= "A" And intCheck.ToUpper() <= "F") Or intCheck.Equals(" ") Then
                ToolStripTextBox2.ForeColor = System.Drawing.Color.Black
            Else
                '字符串不为16进制的内容时，给出提示
                ToolStripTextBox2.ForeColor = System.Drawing.Color.Red
                TextBox2check = False
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Loads the alias-to-bytes command set from the JSON kept in the Tag of ProcessTable cell (0,
    ''' 0). When the Tag is empty, a built-in set is used instead. SendNodes always starts empty
    ''' afterward.
    ''' </summary>
    Public Sub InitCommandSetDic()
        Dim tag_str = ProcessTable.Cell(0, 0).Tag
        If String.IsNullOrEmpty(tag_str) OrElse tag_str.Length = 0 Then
            CommandSetDic = New Dictionary(Of String, Byte())()
            CommandSetDic.Add("开启上报", HexStringToByteArray("AE 08 59 01 04 01 00 EA"))
            CommandSetDic.Add("关闭上报", HexStringToByteArray("AE 08 5A 01 04 00 00 EA"))
            CommandSetDic.Add("读取RTC时间", HexStringToByteArray("AE 08 5C 02 01 00 00 EA"))
            ' The time-setting entries carry no bytes here.
            CommandSetDic.Add("设置RTC时间", {})
            CommandSetDic.Add("设置生产时间", {})
            ' Byte 0 of this entry is the wait in seconds that StartSendThreadRunning sleeps, so
            ' {2} gives a 2000 ms pause.
            CommandSetDic.Add("延时", {2})
            CommandSetDic.Add("获取服务器key", New Byte(0) {})
            CommandSetDic.Add("设置设备key", New Byte(0) {})
        Else
            ' Json.NET writes a Byte() as a base64 string, the same form that SaveCommandSetDic
            ' stores, so the dictionary reads back unchanged.
            CommandSetDic = JsonConvert.DeserializeObject(Of Dictionary(Of String, Byte()))(tag_str)
        End If
        SendNodes = New List(Of (Alias_ As String, SendNode As SendNode))
    End Sub

    ''' <summary>
    ''' Saves the command set inside the .flx file by putting its JSON in the cell (0, 0) Tag before
    ''' SaveFile. InitLoadProcessTable and InitCommandSetDic read it back on the next load.
    ''' Grid_table is also written to a new Log file named by the current second, so two saves
    ''' within one second share the same file name.
    ''' </summary>
    Public Sub SaveCommandSetDic()
        ProcessTable.Cell(0, 0).Tag = JsonConvert.SerializeObject(CommandSetDic)
        If Not Directory.Exists(ToolFolder & "\CommandSetDic") Then
            Directory.CreateDirectory(ToolFolder & "\CommandSetDic")
        End If
        ProcessTable.SaveFile(ToolFolder & "\CommandSetDic.flx")

        If Not Directory.Exists(ToolFolder & "\Log") Then
            Directory.CreateDirectory(ToolFolder & "\Log")
        End If
        Grid_table.SaveFile(ToolFolder & $"\Log\{Now.ToString("yyyyMMddHHmmss")}.flx")
    End Sub

    ''' <summary>
    ''' With isFile True and a saved file present, the saved table with its own layout is opened and
    ''' nothing else is set. Otherwise an empty five-column table with only a header row is built.
    ''' </summary>
    Public Sub InitLoadProcessTable(Optional isFile As Boolean = True)
        If isFile Then
            If File.Exists(ToolFolder & "\CommandSetDic.flx") Then
                ProcessTable.OpenFile(ToolFolder & "\CommandSetDic.flx")
                Exit Sub
            End If
        End If
        ProcessTable.NewFile()
        ProcessTable.Cols = 5
        ProcessTable.Rows = 1
        ProcessTable.DisplayRowNumber = True
        ProcessTable.ExtendLastCol = True
        ProcessTable.Cell(0, 0).Text = "序号"
        ProcessTable.Cell(0, 1).Text = "勾选"
        ProcessTable.Cell(0, 2).Text = "命令别名"
        ProcessTable.Cell(0, 3).Text = "命令"
        ProcessTable.Cell(0, 4).Text = "发送状态"

        ProcessTable.Column(0).Width = 50
        ProcessTable.Column(1).Width = 20
        ProcessTable.Column(2).Width = 120
        ProcessTable.Column(3).Width = 200
        ProcessTable.Column(4).Width = 100

        ProcessTable.Column(0).Alignment = AlignmentEnum.GeneralCenter
        ProcessTable.Column(1).Alignment = AlignmentEnum.GeneralCenter
        ProcessTable.Column(2).Alignment = AlignmentEnum.GeneralCenter
        ProcessTable.Column(3).Alignment = AlignmentEnum.GeneralCenter
        ProcessTable.Column(4).Alignment = AlignmentEnum.GeneralCenter

        ' A checked cell reads "1", which ToolStripButton3_Click tests when it picks the commands
        ' to run.
        ProcessTable.Column(1).CellType = CellTypeEnum.CheckBox
        ' The combo list is filled on each drop-down from the keys of CommandSetDic.
        ProcessTable.Column(2).CellType = CellTypeEnum.ComboBox
        ProcessTable.Column(3).Locked = True
    End Sub

    ''' <summary>
    ''' Builds the result table with TableEnum.MAX columns, one per enum value, each headed by
    ''' GetTableEnumName and locked against editing.
    ''' </summary>
    Public Sub InitGrid_table()
        With Grid_table
            .NewFile()
            .Rows = 1
            .Cols = TableEnum.MAX
            .DisplayRowNumber = True
            .ExtendLastCol = True

            For i = 0 To TableEnum.MAX - 1
                If i = 0 Then
                    .Column(0).Width = 50
                End If
                .Cell(0, i).Text = GetTableEnumName(i)
                .Column(i).Alignment = AlignmentEnum.GeneralCenter
                .Column(i).Locked = True
            Next
        End With
    End Sub

    ''' <summary>
    ''' Adds a command under an alias, or replaces one after the user confirms. Answering No keeps
    ''' the old bytes. The change lives only in CommandSetDic until SaveCommandSetDic writes it out.
    ''' </summary>
    Private Sub ToolStripButton1_Click(sender As Object, e As EventArgs) Handles ToolStripButton1.Click
        If String.IsNullOrEmpty(T_CommandAlias.Text.Trim()) Then
            MsgBox("请输入命令别名")
            Exit Sub
        End If
        If String.IsNullOrEmpty(ToolStripTextBox2.Text.Trim()) Then
            MsgBox("请输入命令")
            Exit Sub
        End If
        ' Without this check, odd-length or non-hex text would make HexStringToByteArray throw.
        If Not TextBox2check Then Exit Sub
        Dim key_ = T_CommandAlias.Text.Trim()
        Dim value_ = ToolStripTextBox2.Text.Trim()

        If CommandSetDic.ContainsKey(key_) Then
            If MsgBox("该命令别名已存在，是否覆盖？", vbYesNo) = MsgBoxResult.Yes Then
                CommandSetDic(key_) = HexStringToByteArray(value_)
            End If
        Else
            CommandSetDic.Add(key_, HexStringToByteArray(value_))
        End If
    End Sub


    ''' <summary>
    ''' Returns the UTF-8 bytes of the text; a Chinese character becomes three bytes.
    ''' </summary>
    Function StringToBytes(s As String) As Byte()
        Return System.Text.Encoding.UTF8.GetBytes(s)
    End Function
    ''' <summary>
    ''' Removes spaces and then reads two characters per byte. "AE 08" becomes "AE08" and then
    ''' {0xAE, 0x08}, and empty text gives an empty array. A lone last digit makes Substring throw,
    ''' and a non-hex pair makes Convert.ToByte throw.
    ''' </summary>
    Private Function HexStringToByteArray(hex As String) As Byte()
        Dim bytes As New List(Of Byte)()
        hex = hex.Replace(" ", "").Trim().ToUpper() ' 去除空格
        For i As Integer = 0 To hex.Length - 1 Step 2
            Dim byteValue As String = hex.Substring(i, 2)
            bytes.Add(Convert.ToByte(byteValue, 16))
        Next

        Return bytes.ToArray()
    End Function
    ''' <summary>
    ''' The reverse of HexStringToByteArray: {0xAE, 0x08} gives "AE 08", and Nothing or an empty
    ''' array gives "".
    ''' </summary>
    Private Function ByteArrayToHexString(bytes As Byte()) As String
        If bytes Is Nothing OrElse bytes.Length = 0 Then
            Return ""
        End If

        Dim hexString As String = ""
        For Each b As Byte In bytes
            hexString &= b.ToString("X2") & " " ' 将每个字节转换为两位十六进制数，并用空格分隔
        Next

        Return hexString.Trim()
    End Function

    ''' <summary>
    ''' The header row gets no list. Refilling on every drop-down lets aliases added since the last
    ''' one appear.
    ''' </summary>
    Private Sub ProcessTable_ComboDropDown(Sender As Object, e As Grid.ComboDropDownEventArgs) Handles ProcessTable.ComboDropDown
        If e.Row = 0 Then
            Exit Sub
        End If
        If e.Col = 2 Then
            With ProcessTable
                .ComboBox(e.Col).Items.Clear()
                .ComboBox(e.Col).Items.AddRange(CommandSetDic.Keys.ToArray)
            End With
        End If
    End Sub

#Region "一键校时工作"

    ''' <summary>
    ''' Starts or stops a time-setting run. Starting needs an open port; it resets the run flags and
    ''' queues one fresh SendNode per checked row in table order. A table with only its header row
    ''' ends the run at once. Stopping only clears the flags; the worker notices them at its next
    ''' check and then finishes.
    ''' </summary>
    Private Sub ToolStripButton3_Click(sender As Object, e As EventArgs) Handles ToolStripButton3.Click
        If ToolStripButton3.Text = "开始校时" Then
            If Not SerialPort.IsOpen Then
                MsgBox("串口未打开")
                Exit Sub
            End If
            ToolStripButton3.Text = "停止校时"
            ToolStripButton3.ForeColor = Color.Red
            IsRunningTest = True
            IsStopTest = False
            ' The worker tests this before each node and ends the run as failed once it is False.
            IsCalibrated = True
            IsSetTimeFailed = False
            IsRtcTimeFailed = False
            SendNodes.Clear()
            Label38.ForeColor = Color.Yellow
            If ProcessTable.Rows = 1 Then
                Label38.Text = "命令列表为空！！！"
                Label38.ForeColor = Color.Red
                delToolStripButton3()
                Exit Sub
            End If
            ' Row 0 is the header, so data rows start at 1.
            For i = 1 To ProcessTable.Rows - 1
                If ProcessTable.Cell(i, 1).Text = "1" Then
                    SendNodes.Add((ProcessTable.Cell(i, 2).Text, New SendNode()))
                End If
            Next
            Button24.PerformClick()
            ' A worker that is still alive is aborted and replaced, so only one thread walks
            ' SendNodes at a time.
            If StartSendThread Is Nothing OrElse StartSendThread.ThreadState = System.Threading.ThreadState.Stopped Then
                StartSendThread = New Thread(AddressOf StartSendThreadRunning)
                StartSendThread.Start()
            Else
                StartSendThread.Abort()
                StartSendThread = New Thread(AddressOf StartSendThreadRunning)
                StartSendThread.Start()
            End If
        Else
            ToolStripButton3.Text = "开始校时"
            ToolStripButton3.ForeColor = Color.Black
            IsRunningTest = False
            IsStopTest = True
        End If
    End Sub

    ''' <summary>
    ''' Updates Label38 on the UI thread from any thread. Red always shows the failure text. Green
    ''' shows success only when the message contains "校时完成" and otherwise shows the in-progress text
    ''' in yellow. Other colours change nothing, and Textstr is never displayed.
    ''' </summary>
    Public Sub RefreshCaptureText(ByVal Textcolor As Color, ByVal Textstr As String)
        If Me.InvokeRequired Then
            Dim d As New delegateRefreshCaptureText(AddressOf RefreshCaptureText)
            Me.Invoke(d, New Object() {Textcolor, Textstr})
        Else
            If Textcolor = Color.Red Then
                Label38.Text = "失败"
                Label38.ForeColor = Textcolor
            ElseIf Textcolor = Color.Green Then
                If Textstr.Contains("校时完成") Then
                    Label38.Text = "成功"
                    Label38.ForeColor = Textcolor
                Else
                    Label38.Text = "校时中"
                    Label38.ForeColor = Color.Yellow
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Replaces all of RichTextBox1's text instead of appending, and recolours Label38.
    ''' </summary>
    Public Sub RefreshCaptureRichText(ByVal Textcolor As Color, ByVal Textstr As String)
        If Me.InvokeRequired Then
            Dim d As New delegateRefreshCaptureText(AddressOf RefreshCaptureRichText)
            Me.Invoke(d, New Object() {Textcolor, Textstr})
        Else
            RichTextBox1.Text = Textstr
            Label38.ForeColor = Textcolor
        End If
    End Sub

    ''' <summary>
    ''' Worker thread that takes the queued commands in order. Each node is retried until its
    ''' RecvStatus leaves None or the run stops. Any failure clears IsRunningTest, which ends the
    ''' remaining nodes. The results are stored afterward, whether the run succeeded, failed or was
    ''' stopped.
    ''' </summary>
    Public Sub StartSendThreadRunning()
        Dim Result As String = String.Empty
        ' A copy is walked, as a new run clears and refills SendNodes before it aborts this thread.
        For Each entry In SendNodes.ToArray()

            ' Set to False by the stop button or by an earlier failure.
            If Not IsRunningTest Then
                Exit For
            End If
            If Not IsCalibrated Then
                RefreshCaptureText(Color.Red, "校时失败!!")
                IsRunningTest = False
                Exit For
            End If
            '处理本节点内容

            While entry.SendNode.RecvStatus = SendNode.RecvStatusEnum.None
                ' Each pass through this While first tests the run flag, so a stop or a failure
                ' ends the whole For Each, not just this node.
                If Not IsRunningTest Then
                    Exit For
                End If
                ' A delay node goes out on no port. It is marked received after sleeping, and Exit
                ' While moves to the next node.
                If entry.Alias_.Equals("延时") Then
                    entry.SendNode.AddRecvData(CommandSetDic("延时"))
                    entry.SendNode.ResendRefresh()
                    Thread.Sleep(CommandSetDic("延时")(0) * 1000)
                    entry.SendNode.RecvRefresh(CommandSetDic("延时"))
                    Exit While
                ElseIf entry.Alias_.Equals("获取服务器key") Then
                    entry.SendNode.AddRecvData(New Byte(0) {})
                    entry.SendNode.ResendRefresh()
                    AppendTipText($"Com-TX:( {Now:HH:mm:ss:fff}):获取服务器key" & vbCrLf, Color.Green)
                    Dim versionEntry As (Alias_ As String, SendNode As SendNode)
                    ' When nothing matches, the loop leaves versionEntry at index 0, which is why
                    ' the match is tested again below.
                    For ii = SendNodes.Count - 1 To 0 Step -1
                        versionEntry = SendNodes(ii)
                        If versionEntry.Alias_.Equals("读取软件版本号") AndAlso versionEntry.SendNode.RecvStatus = SendNode.RecvStatusEnum.Recv Then
                            Exit For
                        End If
                    Next
                    If Not IsNothing(versionEntry) AndAlso versionEntry.Alias_.Equals("读取软件版本号") AndAlso versionEntry.SendNode.RecvStatus = SendNode.RecvStatusEnum.Recv Then
                        Dim buffer = versionEntry.SendNode.RecvDataList(0)
                        ' Reply layout as read here: bytes 7-8 and 9-10 are two-byte values, byte
                        ' 13 is the id length, and the id bytes follow from byte 14.
                        Dim MachineType = CombineTwoBytesToDecimal(buffer(7), buffer(8))
                        Dim BrandId = CombineTwoBytesToDecimal(buffer(9), buffer(10))
                        Dim Mcu_Uuid As String = ""
                        Dim Mcu_Uuid_len As Integer = buffer(13)
                        For ii = 1 To Mcu_Uuid_len
                            Mcu_Uuid &= $"{Hex2(buffer(13 + ii))} "
                        Next
                        ' For example, an id of 4 bytes 0A 1B 2C 3D becomes "0A1B2C3D".
                        Mcu_Uuid = Mcu_Uuid.Replace(" ", "")
                        Dim data As Program = API_AllocationBarCode(Mcu_Uuid, MachineType, BrandId)
                        ' A Nothing result leaves RecvStatus at None, so a later pass asks the
                        ' server again for as long as the run lasts.
                        If IsNothing(data) Then
                        Else
                            AppendTipText($"Com-TX:( {Now:HH:mm:ss:fff}):获取服务器ClientId：{data.Response.ClientId}key:{data.Response.SecretKey}" & vbCrLf, Color.Blue)
                            entry.SendNode.ApiReply = data
                            entry.SendNode.RecvRefresh(New Byte(0) {})
                        End If
                    Else
                        IsRunningTest = False
                        RefreshCaptureText(Color.Red, $"节点:{entry.Alias_} :执行失败！")
                        Exit While
                    End If
                End If
                ' SendPortData1 returns an empty string on success and the error text otherwise.
                If entry.SendNode.SendStatus = SendNode.SendStatusEnum.None Then
                    Result = SendPortData1(entry.Alias_, entry.SendNode)
                    AppendTipText("Com-TX:", Color.Green)
                    AppendTipText("(" & Now.ToString("yyyy-MM-dd HH:mm:ss") & "):", Color.Black)
                    AppendTipText(ByteToString(entry.SendNode.SendData) & vbCrLf, Color.Green)
                    If String.IsNullOrEmpty(Result) Then
                        Result = $"节点:{entry.Alias_} :发送成功！"
                        RefreshCaptureText(Color.Green, Result)
                    Else
                        IsRunningTest = False
                        RefreshCaptureText(Color.Red, Result)
                    End If
                Else
                    '如果达到重发时限
                    If entry.SendNode.NeedResend() Then
                        Result = SendPortData1(entry.Alias_, entry.SendNode)
                        AppendTipText("Com-TX:", Color.Green)
                        AppendTipText("(" & Now.ToString("yyyy-MM-dd HH:mm:ss") & "):", Color.Black)
                        AppendTipText(ByteToString(entry.SendNode.SendData) & vbCrLf, Color.Green)
                        If String.IsNullOrEmpty(Result) Then
                            Result = $"节点:{entry.Alias_} :重发[{entry.SendNode.SendCount}] 送成功！"
                            RefreshCaptureText(Color.Green, Result)
                        Else
                            IsRunningTest = False
                            RefreshCaptureText(Color.Red, Result)
                        End If
                    ElseIf entry.SendNode.SendCount >= 3 Then
                        IsRunningTest = False
                        RefreshCaptureText(Color.Red, $"节点:{entry.Alias_} :发送失败！")
                    End If
                End If

                Thread.Sleep(100)  '防止UI卡顿
            End While

        Next

        ' A non-empty save result replaces any earlier status with a red failure.
        Dim save_info = StoreTestDataInTheDatabase()
        If String.IsNullOrEmpty(save_info) Then
            ' Success is shown only when the run was still active after the last node, so a
            ' stopped or failed run gets no success message.
            If IsRunningTest Then
                RefreshCaptureText(Color.Green, "校时完成！")
            End If
        Else
            RefreshCaptureText(Color.Red, save_info)
        End If
        ' The button is reset even after a success.
        delToolStripButton3()
    End Sub

    ''' <summary>
    ''' Reports the device id and two numbers to the server. The reply is returned only when it
    ''' parses and its IsOk is true. A network error (after a message box), an empty reply, invalid
    ''' JSON or a false IsOk all give Nothing.
    ''' </summary>
    Public Shared Function API_AllocationBarCode(Mcu_Uuid As String, MachineType As Integer, BrandId As Integer) As Program
        Dim result = String.Empty
        ' The dictionary holds strings, so the two numbers are sent as JSON strings, for example
        ' "MachineType":"3".
        Dim data_ = New Dictionary(Of String, String) From
    {{"Mcu_Uuid", Mcu_Uuid},
     {"MachineType", MachineType},
     {"Brandld", BrandId}}
        Dim datajson = JsonConvert.SerializeObject(data_)
        Try
            result = PostData2("https://iot.example:8086/api/Deviceinfoes/GetOrUpdateDevice", $"{datajson}")
        Catch ex As Exception
            MsgBox("网络API调用错误，请联系管理员。")
            Return Nothing
        End Try
        ' Comparing a String with Nothing in VB also matches "", so an empty reply returns Nothing
        ' here.
        If result = Nothing Then
            Return Nothing
        Else
            Try
                Dim postreturn = JsonConvert.DeserializeObject(Of Program)(result)
                If Not IsNothing(postreturn) AndAlso Not IsNothing(postreturn.IsOk) Then
                    If postreturn.IsOk Then
                        Return postreturn
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End If
    End Function

    ''' <summary>
    ''' Posts a JSON body and returns the response text. Errors from the request or response,
    ''' including HTTP error statuses that HttpWebRequest raises as WebException, reach the caller.
    ''' </summary>
    Public Shared Function PostData2(url As String, data As String) As String
        '设置HttpWebRequest请求
        System.Net.ServicePointManager.Expect100Continue = False
        ' Expect100Continue is set on ServicePointManager, so it applies to every later request in
        ' the process.
        Dim request As System.Net.HttpWebRequest = DirectCast(System.Net.HttpWebRequest.Create(url), System.Net.HttpWebRequest)
        request.Method = "POST"
        request.ContentType = "application/json"
        '构造HTTP请求的消息主体
        Dim utf8 As New UTF8Encoding()
        Dim postBytes As Byte() = utf8.GetBytes(data)
        ' This is the byte count, not the character count, since UTF-8 can use several bytes for
        ' one character.
        request.ContentLength = postBytes.Length
        Dim requestStream As System.IO.Stream = request.GetRequestStream()
        '发送请求
        requestStream.Write(postBytes, 0, postBytes.Length)
        requestStream.Close()

        '读取服务器返回信息
        Dim responseReader As System.IO.StreamReader = New System.IO.StreamReader(request.GetResponse().GetResponseStream())
        Dim responseData As String = responseReader.ReadToEnd()
        responseReader.Close()
        Return responseData
    End Function

    ''' <summary>
    ''' Same as PostData2 except for the form content type; the caller must supply body text already
    ''' encoded for a form.
    ''' </summary>
    Public Shared Function PostData(url As String, data As String) As String
        '设置HttpWebRequest请求
        System.Net.ServicePointManager.Expect100Continue = False
        Dim request As System.Net.HttpWebRequest = DirectCast(System.Net.HttpWebRequest.Create(url), System.Net.HttpWebRequest)
        request.Method = "POST"
        request.ContentType = "application/x-www-form-urlencoded"
        '构造HTTP请求的消息主体
        Dim utf8 As New UTF8Encoding()
        Dim postBytes As Byte() = utf8.GetBytes(data)
        request.ContentLength = postBytes.Length
        Dim requestStream As System.IO.Stream = request.GetRequestStream()
        '发送请求
        requestStream.Write(postBytes, 0, postBytes.Length)
        requestStream.Close()

        '读取服务器返回信息
        Dim responseReader As System.IO.StreamReader = New System.IO.StreamReader(request.GetResponse().GetResponseStream())
        Dim responseData As String = responseReader.ReadToEnd()
        responseReader.Close()
        Return responseData
    End Function

    ''' <summary>
    ''' Resets the start button and the run flags on the UI thread; the worker calls it when a run
    ''' ends.
    ''' </summary>
    Public Sub delToolStripButton3()
        If Me.InvokeRequired Then
            Dim d As New delegateToolStripButton3(AddressOf delToolStripButton3)
            Me.Invoke(d)
        Else
            ToolStripButton3.Text = "开始校时"
            ToolStripButton3.ForeColor = Color.Black
            IsRunningTest = False
            IsStopTest = True
        End If
    End Sub

    ''' <summary>
    ''' Always two uppercase digits: 10 gives "0A".
    ''' </summary>
    Public Function Hex2(b As Byte) As String
        Return b.ToString("X2")
    End Function

#End Region

End Class
