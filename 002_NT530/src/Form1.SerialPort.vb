' Runs the serial link to the device from the main form. It fills the port and baud pickers and
' opens or closes the port with fixed framing. Every sent and received frame is logged as hex with
' a clock time and the gap since the previous logged frame. The DataReceived handler gathers
' incoming bytes into a 255-byte buffer and hands them to one of two parsers, chosen by
' IsRunningTest. ProcessAnalyticalData is used during a test run: it matches replies against
' pending SendNodes and sets the IsCalibrated, IsSetTimeFailed and IsRtcTimeFailed flags.
' Otherwise AnalyticalData decodes status and reply frames into labels. That handler runs on a
' worker thread, so each UI update is marshalled to the UI thread.
Imports System.IO
Imports System.IO.Ports
Imports System.Threading

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Holds 255 bytes (indices 0 to 254). The receive loop caps each read at 255 - _recvOffset, so
    ''' it never writes past the end.
    ''' </summary>
    Private _recvBuffer(254) As Byte
    ''' <summary>
    ''' InitSerialPortBaud loads these entries and ConfigSerialPort converts the chosen one with
    ''' CInt, so each entry must be a plain integer.
    ''' </summary>
    Private _baudItems() As String = New String(11) {"4800", "9600", "14400", "19200", "38400", "56000", "57600", "115200", "256000", "512000", "600000", "750000"}
    Public DbConnString As String = "Server=db-host.example;Port=3307;Database=productionline_test;Uid=db_user;Pwd=YOUR_PASSWORD;charset=utf8;"

    ''' <summary>
    ''' Set or cleared from byte 5 of a 02 02 reply in SendNodesParsing.
    ''' </summary>
    Public IsCalibrated As Boolean = False
    ''' <summary>
    ''' Set when the time read back after a 01 08 command differs from the time that was sent.
    ''' Setting it also clears IsRunningTest.
    ''' </summary>
    Public IsSetTimeFailed As Boolean = False
    ''' <summary>
    ''' Set when the device clock equals RTC_Time or is more than MaxTimeDiff seconds away from the
    ''' PC clock. Setting it also clears IsRunningTest.
    ''' </summary>
    Public IsRtcTimeFailed As Boolean = False

    '定义一个自动记录数据读取的，不需要界面暴露给用户设置
    Private g_Auto_Log_Query_Enable As Boolean = False
    Private g_Auto_Log_Query_Cnt As Integer = 0
    Private g_Auto_Log_Query_WriteCnt As Integer = 0


    Private g_Auto_Log_Query_ReplyRev As Integer = 0
    Private Log_Data As New List(Of LOG_Data_List)


    Public ToolFolder = "C:\NT2406_Tool"

    ''' <summary>
    ''' Chooses the parser in SerialPort_DataReceived. SendNodesParsing clears it when a time check
    ''' fails.
    ''' </summary>
    Public IsRunningTest As Boolean = False
    Public IsStopTest As Boolean = False
    ''' <summary>
    ''' Field initializers run in declaration order, so ToolFolder is already assigned when this
    ''' path is built from it.
    ''' </summary>
    Public Sqlitedbpath As String = ToolFolder & "\SQlitedb\test.db"
    Public SqliteTableName As String = "calibrationtest"

    ''' <summary>
    ''' Largest allowed gap in whole seconds between PC and device clocks. A gap of 2 passes and a
    ''' gap of 3 fails.
    ''' </summary>
    Public MaxTimeDiff As Integer = 2

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Appends the product version to the window title.
        Text += "(" + Application.ProductVersion + ")"
        ' Saved settings are reloaded, and the port name and ToolStripTextBox1 restored, only when
        ' a port name was saved before.
        If Not String.IsNullOrEmpty(My.Settings.SerialPortName) Then
            My.Settings.Reload()
            ComboBox8.Text = My.Settings.SerialPortName
            ToolStripTextBox1.Text = My.Settings.SInTime
        End If

        If Not Directory.Exists(ToolFolder) Then
            Directory.CreateDirectory(ToolFolder)
        End If

        ' CommandSetDic.flx must sit beside the executable. It is copied into ToolFolder only when
        ' ToolFolder has no copy yet, so an existing copy there is kept as it is.
        If File.Exists($"{Application.StartupPath}\CommandSetDic.flx") Then

            If File.Exists($"{ToolFolder}\CommandSetDic.flx") Then

            Else
                File.Copy($"{Application.StartupPath}\CommandSetDic.flx", $"{ToolFolder}\CommandSetDic.flx", True)
            End If
        Else
            MessageBox.Show("CommandSetDic.flx 文件损坏")
            Me.Close()
        End If

        Call InitSerialPortBaud()
        Call Grid_Format_initial()

        Call Show_Device_Setinfo_Info()
        Call CreateResultTable()
        Call InitGrid_table()
        Call InitLoadProcessTable(True)
        Call InitCommandSetDic()


        ' Simulates a click so that button's handler runs as part of start-up, after the tables
        ' and command set are ready.
        Call ToolStripButton2.PerformClick()

        Timer2.Start()
    End Sub
    ''' <summary>
    ''' Enum.GetName returns Nothing when the value matches no named member of TableEnum.
    ''' </summary>
    Private Function GetTableEnumName(tableEnum As TableEnum) As String
        Return [Enum].GetName(GetType(TableEnum), tableEnum)
    End Function

    Private Sub InitSerialPortBaud()
        ComboBox9.Items.Clear()
        ComboBox9.Items.AddRange(_baudItems)

        ' Selects the first rate, 4800. The fixed list has twelve entries, so this condition
        ' holds.
        If ComboBox9.Items.Count > 1 Then
            ComboBox9.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' The port list is rebuilt each time the drop-down opens, so adapters plugged in after
    ''' start-up appear.
    ''' </summary>
    Private Sub ComboBox8_DropDown(sender As Object, e As EventArgs) Handles ComboBox8.DropDown
        Call GetSerialPort()
    End Sub

    ''' <summary>
    ''' Both pickers must be non-blank. SerialPortCommSwitch then decides between opening and
    ''' closing from the port's own state, not from the button text.
    ''' </summary>
    Private Sub Button19_Click(sender As Object, e As EventArgs) Handles Button19.Click

        If String.IsNullOrWhiteSpace(ComboBox8.Text) Then

            MsgBox("请先选择有效串口!")
        Else

            If String.IsNullOrWhiteSpace(ComboBox9.Text) Then

                MsgBox("请先选择有效波特率!")
            Else

                Call SerialPortCommSwitch(ComboBox8.Text, ComboBox9.Text)
            End If
        End If
    End Sub

    Private Sub GetSerialPort()
        Dim sysPorts = SerialPort.GetPortNames()
        ' Names are sorted as text, so COM10 comes before COM2.
        Array.Sort(sysPorts)

        ComboBox8.Items.Clear()
        ComboBox8.Items.AddRange(sysPorts)
    End Sub

    ''' <summary>
    ''' When the port is open it is closed and the pickers are unlocked. Otherwise it is configured
    ''' and opened, and the pickers are locked. If opening throws, the port is closed again and the
    ''' UI reset, so the button offers to open once more.
    ''' </summary>
    Private Sub SerialPortCommSwitch(portName As String, portBaud As String)
        If SerialPort.IsOpen() Then

            SerialPort.Close()
            Call CloseSerialPort()
        Else

            Call ConfigSerialPort(portName, portBaud)
            Try

                SerialPort.Open()
                Call OpenSerialPort()
            Catch ex As Exception

                Console.WriteLine($"串口打开失败,原因:{ex.Message}" + vbCrLf, Color.Red)
                MsgBox($"串口打开失败,原因:{ex.Message}")

                SerialPort.Close()
                Call CloseSerialPort()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Only resets the UI: it re-enables both pickers and shows the green open label. The port
    ''' itself is closed by the caller before this runs.
    ''' </summary>
    Private Sub CloseSerialPort()
        ComboBox8.Enabled = True
        ComboBox9.Enabled = True
        Button19.Text = "打开串口"
        Button19.ForeColor = Color.Green
    End Sub

    ''' <summary>
    ''' Fixed framing: 8 data bits, even parity and one stop bit. A threshold of 1 raises
    ''' DataReceived as soon as a single byte arrives.
    ''' </summary>
    Public Sub ConfigSerialPort(portName As String, portBaud As String)
        With SerialPort

            .PortName = portName
            .BaudRate = CInt(portBaud)
            .DataBits = 8
            .StopBits = StopBits.One
            .Parity = Parity.Even
            .RtsEnable = True
            .ReceivedBytesThreshold = 1
        End With
    End Sub

    ''' <summary>
    ''' The pickers stay locked while the port is open, so settings cannot change under an open
    ''' port.
    ''' </summary>
    Private Sub OpenSerialPort()
        ComboBox8.Enabled = False
        ComboBox9.Enabled = False
        Button19.Text = "关闭串口"
        Button19.ForeColor = Color.Red
    End Sub

    ''' <summary>
    ''' Writes the whole buffer and returns True. On failure it shows the error and returns False.
    ''' _nowTime and _lastTime are shared with ShowPortReceData, so the logged gap counts from the
    ''' previous TX or RX entry. For example, a last entry at 10:00:00.000 and a send at
    ''' 10:00:00.250 log "250   ", padded to six characters so the columns line up.
    ''' </summary>
    Private Function SendPortData(ByVal dataBuff() As Byte)
        Dim dataString As String = ByteToString(dataBuff)

        _nowTime = Now
        _timeInterval = _nowTime - _lastTime
        _lastTime = _nowTime

        Dim intervalString = $"{System.Math.Round(_timeInterval.TotalMilliseconds, 0)}"
        intervalString = intervalString.PadRight(6)

        Dim timeString = $"{Now:HH:mm:ss:fff}"

        Try

            ' The TX lines are logged only after Write returns, so a frame that fails to send
            ' never appears as sent.
            SerialPort.Write(dataBuff, 0, dataBuff.Length)

            Call AppendTipText("Com-TX:", Color.Green)
            Call AppendTipText("(" + timeString + "-", Color.Black)
            Call AppendTipText(intervalString, Color.BlueViolet)
            Call AppendTipText("):", Color.Black)
            Call AppendTipText(dataString + vbCrLf, Color.Green)


        Catch ex As Exception

            MsgBox($"串口发送错误！原因:{ex.Message}")

            Call AppendTipText($"串口发送错误！原因:{ex.Message}", Color.Red)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Same as the one-argument form, but only the first dataLen bytes are written and shown.
    ''' dataLen must not exceed the array length.
    ''' </summary>
    Private Function SendPortData(ByVal dataBuff() As Byte, ByVal dataLen As Integer)
        Dim dataString As String = ByteToString(dataBuff, dataLen)

        _nowTime = Now
        _timeInterval = _nowTime - _lastTime
        _lastTime = _nowTime

        Dim intervalString = $"{System.Math.Round(_timeInterval.TotalMilliseconds, 0)}"
        intervalString = intervalString.PadRight(6)

        Dim timeString = $"{Now:HH:mm:ss:fff}"

        Try

            SerialPort.Write(dataBuff, 0, dataLen)

            Call AppendTipText("Com-TX:", Color.Green)
            Call AppendTipText("(" + timeString + "-", Color.Black)
            Call AppendTipText(intervalString, Color.BlueViolet)
            Call AppendTipText("):", Color.Black)
            Call AppendTipText(dataString + vbCrLf, Color.Green)


        Catch ex As Exception

            MsgBox($"串口发送错误！原因:{ex.Message}")

            Call AppendTipText($"串口发送错误！原因:{ex.Message}", Color.Red)
            Return False
        End Try
        Return True
    End Function


    Private Sub SerialPort_DataReceived(sender As Object, e As SerialDataReceivedEventArgs) Handles SerialPort.DataReceived
        ' Static keeps the variable between events, but it is reassigned on each pass before it is
        ' read.
        Static available As Integer


        ' Each event starts filling from index 0, so bytes gathered by an earlier event are not
        ' joined to this one.
        _recvOffset = 0

        Try

            ' Each pass reads what is waiting. If that would fill the buffer, only enough bytes to
            ' reach 255 are read, the full buffer is parsed and filling restarts at 0. Otherwise
            ' the bytes are appended. For example, with offset 250 and 10 bytes waiting, 5 are
            ' read, the buffer is parsed, and the other 5 are read on the next pass.
            Do

                available = SerialPort.BytesToRead

                ' The loop condition already requires waiting bytes, so this exit is taken only on
                ' the first pass, when the event fired with nothing to read.
                If available <= 0 Then

                    Exit Sub
                Else

                    If available + _recvOffset >= 255 Then

                        SerialPort.Read(_recvBuffer, _recvOffset, 255 - _recvOffset)
                        Call ShowPortReceData(_recvBuffer)

                        If IsRunningTest Then

                            Call ProcessAnalyticalData(_recvBuffer)
                        Else

                            ' AnalyticalData returns 1 for frames it does not recognise, and those
                            ' are also shown as UTF-8 text.
                            If AnalyticalData(_recvBuffer) = 1 Then

                                Call AppendTipText(System.Text.Encoding.UTF8.GetString(_recvBuffer) + vbCrLf, Color.Green)
                            End If
                        End If

                        _recvOffset = 0
                    Else

                        SerialPort.Read(_recvBuffer, _recvOffset, available)

                        _recvOffset += available
                    End If
                End If

                ' The 10 ms pause gives the device time to send more bytes before the loop
                ' condition is checked, so a frame arriving in pieces is joined into one buffer.
                Thread.Sleep(10)
            Loop While SerialPort.BytesToRead > 0

            ' Handles a partly filled buffer. The log and the text output use a copy trimmed to
            ' _recvOffset bytes, while both parsers receive the full 255-byte buffer and read it
            ' by fixed index.
            If _recvOffset > 0 Then

                Dim tempBuff(_recvOffset - 1) As Byte
                Array.Copy(_recvBuffer, 0, tempBuff, 0, tempBuff.Length)

                Call ShowPortReceData(tempBuff)

                If IsRunningTest Then

                    Call ProcessAnalyticalData(_recvBuffer)
                Else

                    If AnalyticalData(_recvBuffer) = 1 Then

                        Call AppendTipText(System.Text.Encoding.UTF8.GetString(tempBuff) + vbCrLf, Color.Green)
                    End If
                End If
            End If

        Catch ex As Exception

            ' A read or parse error, including a DateTime.Parse failure in SendNodesParsing, is
            ' logged here, and the next event starts again at offset 0.
            Call AppendTipText($"串口接收数据失败,原因:{ex.Message}", Color.Red)
        End Try
    End Sub

    ''' <summary>
    ''' This parser is used during a test run. A status frame (F0 F0 F0 F0) only refreshes the state
    ''' label. A 0xAE frame goes to SendNodesParsing. It returns 0 only for a status frame, and 1
    ''' otherwise, including after parsing a 0xAE frame.
    ''' </summary>
    Private Function ProcessAnalyticalData(ByVal databuff() As Byte) As Byte

        If databuff(0) = &HF0 Then

            If databuff(1) = &HF0 Then

                If databuff(2) = &HF0 Then

                    If databuff(3) = &HF0 Then

                        ' During a test only the state byte of a status frame is used. The other
                        ' status fields are not shown.
                        Call Show_Device_Work_State(databuff(4))

                    Else

                        Return 1
                    End If
                Else

                    Return 1
                End If
            Else

                Return 1
            End If
        Else

            If databuff(0) = &HAE Then
                SendNodesParsing(databuff)

            Else
                Return 1

            End If

            Return 1
        End If
        Return 0

    End Function

    ''' <summary>
    ''' Matches one reply against every SendNode that was sent but not yet answered. The loop does
    ''' not stop at the first match, so each pending node with the same command bytes receives the
    ''' reply. For 02 replies, bytes 3 and 4 must both equal the sent command. For other replies
    ''' only byte 3 is compared, and a reply identical to the sent frame over its length is skipped.
    ''' </summary>
    Private Sub SendNodesParsing(databuff As Byte())

        Dim previousNode As SendNode
        Dim value1, value2 As String
        ' RecvRefresh gets a copy, so later reads into _recvBuffer cannot change the bytes it was
        ' passed.
        Dim buffinfo As Byte() = New Byte(databuff.Length - 1) {}
        Array.Copy(databuff, 0, buffinfo, 0, buffinfo.Length)
        For i As Integer = 0 To (SendNodes.Count - 1) Step 1

            Dim stateinfo = SendNodes.Item(i).Item2

            If stateinfo.SendStatus = SendNode.SendStatusEnum.Send AndAlso stateinfo.RecvStatus = SendNode.RecvStatusEnum.None Then

                If databuff(3) = &H2 Then

                    If databuff(3) = stateinfo.SendData(3) AndAlso databuff(4) = stateinfo.SendData(4) Then
                        stateinfo.RecvRefresh(buffinfo)
                        If databuff(3) = &H2 AndAlso databuff(4) = &H2 Then
                            ' In a 02 02 reply, byte 5 = 0 sets IsCalibrated, and any other value
                            ' clears it.
                            If databuff(5) = 0 Then

                                IsCalibrated = True
                            Else
                                IsCalibrated = False
                            End If

                            ' This check runs on the second-to-last node. It reads the node before
                            ' it at i - 1, which only works when SendNodes holds at least three
                            ' nodes. That earlier node must be an answered 01 08 command.
                            If i = SendNodes.Count - 2 Then
                                previousNode = SendNodes.Item(i - 1).Item2
                                If previousNode.SendStatus = SendNode.SendStatusEnum.Send AndAlso previousNode.RecvStatus = SendNode.RecvStatusEnum.Recv Then
                                    If previousNode.SendData(3) = 1 AndAlso previousNode.SendData(4) = 8 Then

                                        ' The payload bytes 5..8 that were sent are compared with
                                        ' bytes 50..53 of the first stored reply, both passed in
                                        ' reverse order. A match clears IsSetTimeFailed. A mismatch sets
                                        ' IsSetTimeFailed and ends the test run.
                                        value1 = CombineFourBytesToLong(previousNode.SendData(8), previousNode.SendData(7), previousNode.SendData(6), previousNode.SendData(5))
                                        Dim str = stateinfo.RecvDataList.Item(0)
                                        value2 = CombineFourBytesToLong(str(53), str(52), str(51), str(50))
                                        If value1.Equals(value2) Then
                                            IsSetTimeFailed = False
                                        Else
                                            IsSetTimeFailed = True
                                            IsRunningTest = False
                                        End If
                                    End If
                                End If

                            End If

                        End If

                        ' A 02 01 reply is checked only when its node is the last one in
                        ' SendNodes.
                        If databuff(3) = &H2 AndAlso databuff(4) = &H1 Then
                            If i = SendNodes.Count - 1 Then

                                ' The date text is built from bytes 6 to 11 as year (prefixed with
                                ' 20), month, day, hour, minute and second. DateTime.Parse throws
                                ' on an invalid date, and the caller's Catch logs the error.
                                Dim deviceTime As DateTime = DateTime.Parse($"20{Hex2(databuff(6))}-{Hex2(databuff(7))}-{Hex2(databuff(8))} {Hex2(databuff(9))}:{Hex2(databuff(10))}:{Hex2(databuff(11))}")
                                ' This is PC time minus device time, rounded to whole seconds by
                                ' CLng. For example, PC 10:00:05 against device 10:00:02 gives 3,
                                ' which is more than MaxTimeDiff (2) and is flagged. It is taken
                                ' either way, so a device clock that runs ahead is flagged too.
                                Dim timeDiff As Long = Math.Abs(CLng((Now - deviceTime).TotalSeconds))
                                Call Console.WriteLine($"RTC时间差 {timeDiff}")
                                ' A device time equal to RTC_Time down to the second also sets
                                ' IsRtcTimeFailed and stops the run.
                                If RTC_Time.Year = deviceTime.Year AndAlso RTC_Time.Month = deviceTime.Month AndAlso RTC_Time.Day = deviceTime.Day AndAlso RTC_Time.Hour = deviceTime.Hour AndAlso RTC_Time.Minute = deviceTime.Minute AndAlso RTC_Time.Second = deviceTime.Second Then
                                    IsRtcTimeFailed = True
                                    IsRunningTest = False
                                Else
                                    If timeDiff > MaxTimeDiff Then '设备RT时间不正常，出现很长时间差
                                        IsRtcTimeFailed = True
                                        IsRunningTest = False
                                    Else
                                        IsRtcTimeFailed = False
                                    End If
                                End If

                            End If
                        End If


                    End If


                Else

                    ' Replies other than 02 match on the command byte alone.
                    If databuff(3) = stateinfo.SendData(3) Then
                        If ByteToString(buffinfo, stateinfo.SendData.Length) = ByteToString(stateinfo.SendData, stateinfo.SendData.Length) Then
                            Continue For
                        End If
                        stateinfo.RecvRefresh(buffinfo)
                    End If
                End If


            End If
        Next

    End Sub


    ''' <summary>
    ''' Shares the timing fields with SendPortData, so a reply's gap shows the time since the
    ''' request. For example, TX at .100 and RX at .145 log 45.
    ''' </summary>
    Private Sub ShowPortReceData(ByVal databuff() As Byte)
        Dim dataString As String = ByteToString(databuff)

        _nowTime = Now
        _timeInterval = _nowTime - _lastTime
        _lastTime = _nowTime

        Dim intervalString = $"{System.Math.Round(_timeInterval.TotalMilliseconds, 0)}"
        intervalString = intervalString.PadRight(6)

        Dim timeString = $"{Now:HH:mm:ss:fff}"

        Call AppendTipText("Com-RX:", Color.Blue)
        Call AppendTipText("(" + timeString + "-", Color.Black)
        Call AppendTipText(intervalString, Color.BlueViolet)
        Call AppendTipText("):", Color.Black)
        Call AppendTipText(dataString + vbCrLf, Color.Blue)
    End Sub

    Private Sub Button24_Click(sender As Object, e As EventArgs) Handles Button24.Click
        RichTextBox1.Clear()
    End Sub

    ''' <summary>
    ''' Colours only the newly added text: it selects from the old length over the added length,
    ''' then sets SelectionColor. It must run on the UI thread, and AppendTipText makes sure it
    ''' does.
    ''' </summary>
    Public Sub AppendTextAndSetStyle(str As String, cor As Color)
        Dim oldLen As Integer

        oldLen = RichTextBox1.TextLength
        RichTextBox1.AppendText(str)

        Dim len As Integer = RichTextBox1.TextLength - oldLen
        RichTextBox1.[Select](oldLen, len)

        RichTextBox1.SelectionColor = cor
    End Sub

    Public Sub AppendTipText(ByVal recordString As String, ByVal col As Color)

        ' DataReceived runs on a worker thread, so log text goes through BeginInvoke, which does not
        ' wait for the UI thread: one that is closing the port waits for DataReceived to return.
        If RichTextBox1.InvokeRequired Then

            RichTextBox1.BeginInvoke(
                New Action(
                    Sub()

                        ' Once the box reaches 256 lines it is cleared entirely, not trimmed,
                        ' which keeps the control's size bounded.
                        If RichTextBox1.Lines.Count >= (256) Then

                            RichTextBox1.Clear()
                        End If

                        Call AppendTextAndSetStyle($"{recordString}", col)
                        RichTextBox1.ScrollToCaret()
                    End Sub))
        Else
            If RichTextBox1.Lines.Count >= (256) Then

                RichTextBox1.Clear()
            End If

            Call AppendTextAndSetStyle($"{recordString}", col)
            RichTextBox1.ScrollToCaret()
        End If
    End Sub

    ''' <summary>
    ''' Decodes frames outside a test run and returns 0 when a frame is handled. A status frame F0
    ''' F0 F0 F0 carries: byte 4, the state; bytes 5-6, a big-endian value shown in mV; bytes 7-8, a
    ''' day count; bytes 9-12, big-endian Unix seconds. For example, bytes 5-6 of 01 F4 give 1×256 +
    ''' 244 = 500 mV.
    ''' </summary>
    Private Function AnalyticalData(ByVal databuff() As Byte) As Byte

        If databuff(0) = &HF0 Then

            If databuff(1) = &HF0 Then

                If databuff(2) = &HF0 Then

                    If databuff(3) = &HF0 Then

                        Dim tempVal As Integer = 0

                        Call Show_Device_Work_State(databuff(4))

                        tempVal = databuff(5)
                        tempVal <<= 8

                        tempVal += databuff(6)
                        Call Show_Device_GasMol(tempVal)

                        tempVal = databuff(7)
                        tempVal <<= 8

                        tempVal += databuff(8)
                        Call Show_Device_Work_Time(tempVal)

                        tempVal = databuff(9)
                        tempVal <<= 8

                        tempVal += databuff(10)
                        tempVal <<= 8

                        tempVal += databuff(11)
                        tempVal <<= 8

                        tempVal += databuff(12)
                        Call Show_Device_Present_Time(tempVal)
                    Else

                        Return 1
                    End If
                Else

                    Return 1
                End If
            Else

                Return 1
            End If
        Else


            If databuff(0) = &HAE Then

                ' AE frames are dispatched on command byte 3. Only 1, 2 and 3 return 0, and other
                ' values return 1.
                Select Case databuff(3)

                    Case 1
                        '设置参数回复包，主要是显示设置成功与否
                        Call AppendTipText($"设置成功" + vbCrLf, Color.Blue)
                    Case 2
                        '查询设置参数回复包
                        Call Device_Read_Set_Info_Parsing(databuff)


                    Case 3
                        '日志波形信息回复
                        Call Device_Record_Info_Parsing(databuff)
                    Case Else

                        Return 1
                End Select
            Else

                Return 1
            End If
        End If

        Return 0

    End Function
    ''' <summary>
    ''' Each byte becomes a space and two uppercase hex digits. For example, {&amp;HAE, &amp;H05}
    ''' gives " AE 05". An empty array gives an empty string.
    ''' </summary>
    Public Function ByteToString(ByVal databuff() As Byte)
        Dim temp = String.Empty

        For i As Integer = 0 To databuff.Length - 1

            temp += $" {Hex(databuff(i)).PadLeft(2, "0"c)}"
        Next

        Return temp
    End Function
    ''' <summary>
    ''' Formats only the first dataLen bytes. SendNodesParsing uses this to compare a reply with a
    ''' sent frame over the sent length.
    ''' </summary>
    Public Function ByteToString(ByVal databuff() As Byte, ByVal dataLen As Integer)
        Dim temp = String.Empty

        For i As Integer = 0 To dataLen - 1

            temp += $" {Hex(databuff(i)).PadLeft(2, "0"c)}"
        Next

        Return temp
    End Function

    ''' <summary>
    ''' Fills the setting text boxes with fixed defaults at load. Nothing is read from the device
    ''' here.
    ''' </summary>
    Public Sub Show_Device_Setinfo_Info()
        TextBox6.Text = "30"
        TextBox13.Text = "300"
        TextBox7.Text = "3500"
        TextBox8.Text = "500"
        TextBox14.Text = "3"
        TextBox1.Text = "2800"
        TextBox2.Text = "1000"
        TextBox3.Text = "150"

        TextBox4.Text = "150"
        TextBox5.Text = "30"
        TextBox11.Text = "100"
        TextBox12.Text = "180"
        TextBox15.Text = "100"
        TextBox16.Text = "2200"
        TextBox19.Text = "1000"
        TextBox20.Text = "3400"


        TextBox17.Text = "1000"

        TextBox18.Text = "2500"

        TextBox21.Text = "1.2"
        TextBox22.Text = "5"
        TextBox23.Text = "1.5"

        TextBox24.Text = "120"


    End Sub

    ''' <summary>
    ''' From a worker thread, this calls itself again on the UI thread through Invoke. Codes other
    ''' than the three listed leave the label unchanged.
    ''' </summary>
    Public Sub Show_Device_Work_State(ByVal state As Byte)

        If InvokeRequired Then

            Dim d As RefreshState_Show = New RefreshState_Show(AddressOf Show_Device_Work_State)

            Me.Invoke(d, New Object() {state})
        Else

            Select Case state

                Case &H2F
                    Lab_DeviceState.ForeColor = Color.Orange
                    Lab_DeviceState.Text = "预热"

                Case &HB
                    Lab_DeviceState.ForeColor = Color.Green
                    Lab_DeviceState.Text = "正常"

                Case &H48
                    Lab_DeviceState.ForeColor = Color.Red
                    Lab_DeviceState.Text = "报警"

                Case Else
            End Select
        End If
    End Sub

    Public Sub Show_Device_GasMol(ByVal mol As Integer)

        If InvokeRequired Then

            Dim d As RefreshVal_Show = New RefreshVal_Show(AddressOf Show_Device_GasMol)

            Me.Invoke(d, New Object() {mol})
        Else

            Lab_mol.ForeColor = Color.Black
            Lab_mol.Text = mol.ToString() + " mV"
        End If
    End Sub

    Public Sub Show_Device_Work_Time(ByVal day As Integer)

        If InvokeRequired Then

            Dim d As RefreshVal_Show = New RefreshVal_Show(AddressOf Show_Device_Work_Time)

            Me.Invoke(d, New Object() {day})
        Else

            Lab_WorkTime.ForeColor = Color.Black
            Lab_WorkTime.Text = day.ToString() + " 天"
        End If
    End Sub

    ''' <summary>
    ''' The value is taken as Unix seconds and shown in local time.
    ''' </summary>
    Public Sub Show_Device_Present_Time(ByVal time As Integer)

        If InvokeRequired Then

            Dim d As RefreshVal_Show = New RefreshVal_Show(AddressOf Show_Device_Present_Time)

            Me.Invoke(d, New Object() {time})
        Else

            Dim instance As DateTimeOffset = DateTimeOffset.FromUnixTimeSeconds(time)
            Dim dateTime As DateTime = instance.LocalDateTime
            Lab_DeviceTime.Text = dateTime.ToString("yyyy-MM-dd HH:mm:ss")
        End If
    End Sub
    ''' <summary>
    ''' BitConverter uses the machine's byte order, which is little-endian on x86 and x64. For
    ''' example, &amp;H12345678 gives 78 56 34 12.
    ''' </summary>
    Public Function IntTo4BytesLE(ByVal value As Integer) As Byte()
        Return BitConverter.GetBytes(value)
    End Function

    ''' <summary>
    ''' Keeps the first two bytes from BitConverter and drops the upper 16 bits. On a little-endian
    ''' machine, &amp;H1234 gives {&amp;H34, &amp;H12}.
    ''' </summary>
    Public Function IntToByteHB(ByVal i As Integer) As Byte()
        Dim sValue(1) As Byte
        Dim bValue() As Byte

        bValue = BitConverter.GetBytes(i)
        sValue(0) = bValue(0)
        sValue(1) = bValue(1)

        Return sValue
    End Function

    ''' <summary>
    ''' The sum is cut to 8 bits after each byte, and the result is &amp;HFF minus that sum. For
    ''' example, {&amp;H10, &amp;H20} sums to &amp;H30 and returns &amp;HCF, while {&amp;HF0,
    ''' &amp;H20} wraps to &amp;H10 and returns &amp;HEF.
    ''' </summary>
    Public Function GetSumCheckMod(ByVal dataPacket As Byte()) As Byte
        Dim _sum As Integer

        For i As Integer = 0 To dataPacket.Length - 1

            _sum += dataPacket(i)
            _sum = _sum And &HFF
        Next


        Return &HFF - _sum
    End Function

    ''' <summary>
    ''' Sums only the first dataLen bytes, so a frame can be checksummed without its trailing bytes.
    ''' </summary>
    Public Function GetSumCheckMod(ByVal dataPacket As Byte(), ByVal dataLen As Integer) As Byte
        Dim _sum As Integer

        For i As Integer = 0 To dataLen - 1

            _sum += dataPacket(i)
            _sum = _sum And &HFF
        Next


        Return &HFF - _sum
    End Function
    Public Sub Show_Device_ReadRtc(ByVal buff As Byte())

        If InvokeRequired Then

            Dim d As RefreshBuff_Show = New RefreshBuff_Show(AddressOf Show_Device_ReadRtc)

            Me.Invoke(d, New Object() {buff})
        Else

            ' Each byte's hex digits are read as a decimal number. For example, &H24 gives "24",
            ' which becomes 24. A byte containing a digit from A to F makes CInt throw.
            DateTimePicker1.Value = New DateTime(CInt(String.Format("20{0}", Hex(buff(6)))), CInt(Hex(buff(7))), CInt(Hex(buff(8))), CInt(Hex(buff(9))), CInt(Hex(buff(10))), CInt(Hex(buff(11))))
        End If
    End Sub

    Public Function ConvertUtcTimestampToDateTime(ByVal timestamp As Long) As DateTime
        ' 创建一个UTC时间的DateTime对象
        Dim utcDateTime As DateTime = New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)

        ' 将时间戳添加到UTC时间上
        utcDateTime = utcDateTime.AddSeconds(timestamp)

        ' 将UTC时间转换为本地时间

        Return utcDateTime.ToLocalTime()
    End Function

End Class
