' Exchanges settings, clock and log frames with a device over a port, and shows the results on the
' form. Every outgoing request starts with &HAE and ends with &HEA, has its length at byte 1, its
' sequence number at byte 3 and its command at byte 4, and GetSumCheckMod puts a checksum in byte
' 2. Incoming frames are routed by the sub-command at byte 4 and the status at byte 5, where 0
' means success. The settings reply fills a fixed set of text boxes, and But_ReleaseDate_Click
' writes the same boxes back in the same order, so the two field lists must stay in step. Parsed
' log records go into the shared Log_Data list and the Grid1 grid. TextChanged validators cap
' every numeric box so that each value fits in the two bytes it is sent in.
Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Settings reply: 22 unsigned 16-bit fields, low byte first, start at offset 6 and fill bytes
    ''' 6 to 49. A 4-byte timestamp at bytes 50 to 53 follows them. The field order matches the
    ''' order that But_ReleaseDate_Click writes them in.
    ''' </summary>
    Public Sub Show_Device_SetInfo(buff As Byte())
        ' Calls from the port thread are passed to the UI thread through Invoke with the same
        ' buffer, because the text boxes may only be touched on the thread that owns them.
        If Me.InvokeRequired Then
            Dim d = New RefreshBuff_Show(AddressOf Show_Device_SetInfo)
            Me.Invoke(d, New Object() {buff})
        Else
            Dim val As Integer
            ' Offset 6 skips the start byte, length, checksum, sequence number, sub-command and
            ' status.
            Dim index As Integer = 6

            '45,  // 报警电压 0%
            val = buff(index + 1)
            val <<= 8
            val = val Or buff(index)
            index += 2
            ' Writing Text fires the range validators, so a device value above a box's cap is
            ' clipped and a message box is shown.
            TextBox6.Text = val.ToString
            AppendTipText(String.Format("报警电压 ： {0}", val) & vbCrLf, Color.Blue)
            '    110, // 报警电压 1%
            val = buff(index + 1)
            val <<= 8
            val = val Or buff(index)
            index += 2
            TextBox13.Text = val.ToString
            AppendTipText(String.Format("报警电压 ： {0}", val) & vbCrLf, Color.Blue)

            '    180, // 报警电压 10%
            val = buff(index + 1)
            val <<= 8
            val = val Or buff(index)
            index += 2
            TextBox7.Text = val.ToString
            AppendTipText(String.Format("报警电压 ： {0}", val) & vbCrLf, Color.Blue)
            '    220, // 报警电压 15%
            val = buff(index + 1)
            val <<= 8
            val = val Or buff(index)
            index += 2
            TextBox8.Text = val.ToString
            AppendTipText(String.Format("报警电压 ： {0}", val) & vbCrLf, Color.Blue)
            '    250, // 报警电压 20%
            val = buff(index + 1)
            val <<= 8
            val = val Or buff(index)
            index += 2
            TextBox14.Text = val.ToString
            AppendTipText(String.Format("报警电压 ： {0}", val) & vbCrLf, Color.Blue)

            '    45,  // 报警恢复电压 0%
            val = buff(index + 1)
            val <<= 8
            val = val Or buff(index)
            index += 2
            TextBox1.Text = val.ToString
            AppendTipText(String.Format("报警电压 ： {0}", val) & vbCrLf, Color.Blue)
            '    110, // 报警恢复电压 1%
            val = buff(index + 1)
            val <<= 8
            val = val Or buff(index)
            index += 2
            TextBox2.Text = val.ToString
            AppendTipText(String.Format("报警电压 ： {0}", val) & vbCrLf, Color.Blue)
            '    180, // 报警恢复电压 10%
            val = buff(index + 1)
            val <<= 8
            val = val Or buff(index)
            index += 2
            TextBox3.Text = val.ToString
            AppendTipText(String.Format("报警电压 ： {0}", val) & vbCrLf, Color.Blue)
            '    220, // 报警恢复电压 15%
            val = buff(index + 1)
            val <<= 8
            val = val Or buff(index)
            index += 2
            TextBox4.Text = val.ToString
            AppendTipText(String.Format("报警电压 ： {0}", val) & vbCrLf, Color.Blue)
            '    250, // 报警恢复电压 20%
            val = buff(index + 1)
            val <<= 8
            val = val Or buff(index)
            index += 2
            TextBox5.Text = val.ToString
            AppendTipText(String.Format("报警电压 ： {0}", val) & vbCrLf, Color.Blue)


            '    I 0,   // 校准0% LEL 下限
            val = buff(index + 1)
            val <<= 8
            val = val Or buff(index)
            index += 2
            TextBox11.Text = val.ToString
            AppendTipText(String.Format("报警电压 ： {0}", val) & vbCrLf, Color.Blue)
            '    I 10,  // 校准10% LEL 下限
            val = buff(index + 1)
            val <<= 8
            val = val Or buff(index)
            index += 2
            TextBox12.Text = val.ToString
            AppendTipText(String.Format("报警电压 ： {0}", val) & vbCrLf, Color.Blue)
            '    CAL_PT_NoGAS_UPLIMIT,	// Platinum sensor 0% LEL 上限
            val = buff(index + 1)
            val <<= 8
            val = val Or buff(index)
            index += 2
            TextBox15.Text = val.ToString
            AppendTipText(String.Format("校准0% LEL 下限 ： {0}", val) & vbCrLf, Color.Blue)
            '    CAL_PT_NoGAS_LOLIMIT,	// Platinum sensor 0% LEL 下限
            val = buff(index + 1)
            val <<= 8
            val = val Or buff(index)
            index += 2
            TextBox16.Text = val.ToString
            AppendTipText(String.Format("校准0% LEL 下限 ： {0}", val) & vbCrLf, Color.Blue)
            '    CAL_PT_LEL10_UPLIMIT,	// Platinum sensor 10% LEL 上限
            val = buff(index + 1)
            val <<= 8
            val = val Or buff(index)
            index += 2
            TextBox19.Text = val.ToString
            AppendTipText(String.Format("校准10% LEL 下限 ： {0}", val) & vbCrLf, Color.Blue)
            '    CAL_PT_LEL10_LOLIMIT,	// Platinum sensor 10% LEL 下限
            val = buff(index + 1)
            val <<= 8
            val = val Or buff(index)
            index += 2
            TextBox20.Text = val.ToString
            AppendTipText(String.Format("校准10% LEL 下限 ： {0}", val) & vbCrLf, Color.Blue)


            '    CAL_IGBT_NoGAS_UPLIMIT,	// IBGT Sensor 0% LEL 上限
            val = buff(index + 1)
            val <<= 8
            val = val Or buff(index)
            index += 2
            TextBox17.Text = val.ToString
            AppendTipText(String.Format("校准0% LEL 下限 ： {0}", val) & vbCrLf, Color.Blue)
            '    CAL_IGBT_NoGAS_LOLIMIT,	// IBGT Sensor 0% LEL 下限
            val = buff(index + 1)
            val <<= 8
            val = val Or buff(index)
            index += 2
            TextBox18.Text = val.ToString
            AppendTipText(String.Format("校准0% LEL 下限 ： {0}", val) & vbCrLf, Color.Blue)

            val = buff(index + 1)
            val <<= 8
            val = val Or buff(index)
            index += 2
            ' This ratio is stored times ten, so a raw 25 is shown as 2.5. But_ReleaseDate_Click
            ' multiplies by ten again before sending.
            Dim ff As Double = val / 10
            TextBox21.Text = ff.ToString
            AppendTipText(String.Format("泄露条件1 - 基准值的 {0}倍数", ff) & vbCrLf, Color.Blue)

            '    I 6,    // 0日，上传报警消抖时间(秒)
            val = buff(index + 1)
            val <<= 8
            val = val Or buff(index)
            index += 2
            TextBox22.Text = val.ToString
            AppendTipText(String.Format("泄露条件1 - 消抖时间： {0}S", val) & vbCrLf, Color.Blue)

            val = buff(index + 1)
            val <<= 8
            val = val Or buff(index)
            index += 2
            ff = val / 10
            TextBox23.Text = ff.ToString
            AppendTipText(String.Format("泄露条件2 - 基准值的 {0}倍数", ff) & vbCrLf, Color.Blue)

            '    I 10,   // 0日，上传报警消抖时间(分)
            val = buff(index + 1)
            val <<= 8
            val = val Or buff(index)
            index += 2
            TextBox24.Text = val.ToString
            AppendTipText(String.Format("泄露条件2 - 消抖时间： {0}Min", val) & vbCrLf, Color.Blue)

            ' Four bytes are assembled with the last one on top, so the timestamp is
            ' little-endian. For example, bytes 00 00 00 01 become &H01000000.
            val = buff(index + 3)
            val <<= 8
            val = val Or buff(index + 2)
            val <<= 8
            val = val Or buff(index + 1)
            val <<= 8
            val = val Or buff(index + 0)
            DateTimeP_RelDate.Value = ConvertUtcTimestampToDateTime(val)
            AppendTipText("生产时间 ：" & DateTimeP_RelDate.Value & vbCrLf, Color.Blue)

        End If
    End Sub

    ''' <summary>
    ''' Routes a settings-read reply by sub-command at buff(4): 1 is the clock, 2 is the settings. A
    ''' nonzero status at buff(5) only logs a failure. Any other sub-command is ignored.
    ''' </summary>
    Public Sub Device_Read_Set_Info_Parsing(buff As Byte())
        Select Case buff(4)
            Case 1
                If buff(5) = 0 Then
                    AppendTipText("读取RTC时间成功" & vbCrLf, Color.Blue) '读取成功
                    ' The clock bytes are printed with Hex because they are BCD. A byte &H24 shows
                    ' as "24", the same digits that the set-time requests pack in.
                    AppendTipText(String.Format("RTC: 20{0}-{1}-{2} {3}:{4}:{5} {6} ", Hex(buff(6)), Hex(buff(7)),
                                            Hex(buff(8)), Hex(buff(9)), Hex(buff(10)), Hex(buff(11)),
                                            Hex(buff(12))) & vbCrLf, Color.Blue)

                    Show_Device_ReadRtc(buff)
                Else
                    AppendTipText("读取RTC时间失败" & vbCrLf, Color.Red) '读取失败
                End If

            Case 2
                If buff(5) = 0 Then
                    AppendTipText("读取 设置参数 成功" & vbCrLf, Color.Blue) '读取成功
                    Show_Device_SetInfo(buff)

                Else
                    AppendTipText("读取 设置参数 失败" & vbCrLf, Color.Blue) '读取失败
                End If


        End Select
    End Sub

    ''' <summary>
    ''' Shows the log count in TextBox9, first moving to the UI thread if called from another
    ''' thread.
    ''' </summary>
    Public Sub Device_LogInfo_Data_Parsing(data As Integer)
        If Me.InvokeRequired Then
            Dim d = New RefreshVal_Show(AddressOf Device_LogInfo_Data_Parsing)
            Me.Invoke(d, New Object() {data})
        Else
            TextBox9.Text = data.ToString()
        End If
    End Sub

    ''' <summary>
    ''' Parses one 14-byte log record into a LOG_Data_List and stores it in Log_Data. The record is
    ''' dropped without a message when the header or checksum does not match.
    ''' </summary>
    Public Sub Device_Log_Data_Parsing(buff As Byte())
        If Me.InvokeRequired Then
            Dim d = New RefreshBuff_Show(AddressOf Device_Log_Data_Parsing)
            Me.Invoke(d, New Object() {buff})
        Else
            ' A record is accepted only if byte 0 is &H1A and byte 2 is 14, and the checksum over
            ' those 14 bytes comes out 0.
            If buff(0) = &H1A And buff(2) = 14 Then
                If GetSumCheckMod(buff, 14) = 0 Then
                    Dim val As Integer
                    Dim Log_Data_Lists As New LOG_Data_List
                    Log_Data_Lists.sn = buff(1)
                    ' Unlike the settings reply, the log time is big-endian: byte 4 is the most
                    ' significant.
                    val = buff(4)
                    val <<= 8
                    val = val Or buff(5)
                    val <<= 8
                    val = val Or buff(6)
                    val <<= 8
                    val = val Or buff(7)
                    Log_Data_Lists.time = ConvertUtcTimestampToDateTime(val)
                    AppendTipText("LOG ：" & Log_Data_Lists.time & vbCrLf, Color.Blue)
                    Log_Data_Lists.type = buff(8)
                    ' Bytes 9 to 12 mean different things for each record type. A type outside 1
                    ' to 8 still stores the record, but leaves parsing unset.
                    Select Case buff(8)
                        Case 1
                            AppendTipText("记录类型 - 浓度报警记录" & vbCrLf, Color.Blue)
                            ' For types 1 and 2, a big-endian 16-bit value comes from bytes 9 to
                            ' 10. Byte 12 is shown as a percentage and byte 11 as a temperature.
                            val = buff(9)
                            val <<= 8
                            val = val Or buff(10)
                            Log_Data_Lists.parsing = String.Format("浓度报警  {0}  {1}%   {2}℃", val, buff(12), buff(11))
                        Case 2
                            AppendTipText("记录类型 - 浓度恢复记录" & vbCrLf, Color.Blue)
                            val = buff(9)
                            val <<= 8
                            val = val Or buff(10)
                            Log_Data_Lists.parsing = String.Format("浓度恢复  {0}  {1}%  {2}℃", val, buff(12), buff(11))
                        Case 3
                            AppendTipText("记录类型 - 产品故障记录" & vbCrLf, Color.Blue)
                            Log_Data_Lists.parsing = String.Format("产品故障  {0}  {1}℃", buff(9), buff(11))
                        Case 4
                            AppendTipText("记录类型 - 产品故障恢复记录" & vbCrLf, Color.Blue)
                            Log_Data_Lists.parsing = String.Format("产品故障恢复   {0}  {1}℃", buff(9), buff(11))
                        Case 5
                            AppendTipText("记录类型 - 产品上电记录" & vbCrLf, Color.Blue)
                            Log_Data_Lists.parsing = "产品上电 "
                        Case 6
                            AppendTipText("记录类型 - 产品断电记录" & vbCrLf, Color.Blue)
                            Log_Data_Lists.parsing = "产品断电 "
                        Case 7
                            AppendTipText("记录类型 - 传感器失效记录" & vbCrLf, Color.Blue)
                            Log_Data_Lists.parsing = "传感器失效 "
                        Case 8
                            AppendTipText("记录类型 - 传感器校准记录" & vbCrLf, Color.Blue)
                            Dim val2 As Integer
                            ' A calibration record holds two big-endian 16-bit readings: bytes 9
                            ' to 10 for the 0 point and bytes 11 to 12 for the 10 point.
                            val = buff(9)
                            val <<= 8
                            val = val Or buff(10)
                            val2 = buff(11)
                            val2 <<= 8
                            val2 = val2 Or buff(12)
                            Log_Data_Lists.parsing = String.Format("传感器校准  LEL_0:{0}  LEL_10:{1}", val, val2)

                    End Select


                    Dim sn As Integer

                    ' The slot comes from TextBox10, not from the record's own sn byte, and the
                    ' text must parse as an integer. Records count from 1, slots from 0. An
                    ' existing slot is overwritten and its grid row sn + 1 is redrawn. Otherwise
                    ' the record is appended at index Count, which equals sn only when slots
                    ' arrive in order.
                    sn = CInt(TextBox10.Text) - 1
                    Console.WriteLine(String.Format("Log sn:{0} - {1}", sn, Log_Data.Count))
                    If Log_Data.Count > sn Then
                        Log_Data(sn) = Log_Data_Lists
                        Grid_Refresh_LOG_Data(Log_Data, sn + 1, Me.Grid1)
                        Console.WriteLine("Refresh_LOG_Data ")
                    Else
                        Log_Data.Add(Log_Data_Lists)
                        Grid_ADD_LOG_Data(Log_Data, Me.Grid1)
                        Console.WriteLine("Add new line ")
                    End If
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Routes a log reply by sub-command. 0 carries the log count and address, and 1 carries one
    ''' log record to copy out and parse.
    ''' </summary>
    Public Sub Device_Record_Info_Parsing(buff As Byte())
        Select Case buff(4)
            Case 0
                If buff(5) = 0 Then
                    AppendTipText("读取成功" & vbCrLf, Color.Blue)

                    Dim NumofLog As Integer
                    Dim AddrofLog As Integer
                    ' Count and address are big-endian. Adding after each shift gives the same
                    ' result as ORing, because the low 8 bits are zero at that point. For example,
                    ' 01 02 gives 258.
                    NumofLog = buff(6)
                    NumofLog <<= 8
                    NumofLog = NumofLog + buff(7)

                    AddrofLog = buff(8)
                    AddrofLog <<= 8
                    AddrofLog = AddrofLog + buff(9)
                    AddrofLog <<= 8
                    AddrofLog = AddrofLog + buff(10)
                    AddrofLog <<= 8
                    AddrofLog = AddrofLog + buff(11)
                    AppendTipText(String.Format("日志数量：{0} 日志地址：{1}", NumofLog, Hex(AddrofLog)) & vbCrLf, Color.Blue)

                    Device_LogInfo_Data_Parsing(NumofLog)

                Else
                    AppendTipText("读取失败" & vbCrLf, Color.Blue) '读取失败
                End If
            Case 1
                If buff(5) = 0 Then
                    AppendTipText("读取日志成功" & vbCrLf, Color.Blue) '读取成功
                    ' A fixed 101-byte scratch buffer. Device_Log_Data_Parsing reads only the
                    ' first 14 bytes of it.
                    Dim logRecord(100) As Byte
                    ' The payload length is the frame length minus 7 bytes: six header bytes and
                    ' the end byte. A frame length of 21 gives the 14 bytes a log record needs. A
                    ' length below 7 gives a negative Integer, and CByte throws OverflowException
                    ' on it.
                    Dim numbuf = CByte(buff(1) - 7)

                    Array.Copy(buff, 6, logRecord, 0, numbuf)
                    AppendTipText("读取日志数据 ：" & ByteToString(logRecord, numbuf) & vbCrLf, Color.Blue)
                    Device_Log_Data_Parsing(logRecord)
                Else
                    AppendTipText("读取日志失败" & vbCrLf, Color.Blue) '读取失败
                End If

        End Select
    End Sub

    ''' <summary>
    ''' Sends the set-clock command (sequence 1, command 1) as a 13-byte frame. The time comes from
    ''' the PC clock when CheckBox2 is ticked, otherwise from DateTimePicker1.
    ''' </summary>
    Private Sub But_SetRTCTime_Click(sender As Object, e As EventArgs) Handles But_SetRTCTime.Click
        Dim txBuff(20) As Byte
        txBuff(0) = &HAE
        txBuff(1) = 13
        txBuff(2) = 00 'Sum
        txBuff(3) = 1 'Sn
        txBuff(4) = 1 ' cmd
        If CheckBox2.Checked = True Then
            ' Each field is packed as BCD: its decimal digits are wrapped in "&H" text, and the
            ' implicit String-to-Byte conversion parses that as hex. For example, year 2024
            ' becomes 24, then "&H24", then the byte &H24. DayOfWeek runs from 0 (Sunday) to 6.
            txBuff(5) = String.Format("&H{0}", Now.Date.Year Mod 100) '年
            txBuff(6) = String.Format("&H{0}", Now.Date.Month Mod 100) '月
            txBuff(7) = String.Format("&H{0}", Now.Date.Day Mod 100) '日
            txBuff(8) = String.Format("&H{0}", Now.Hour) '时
            txBuff(9) = String.Format("&H{0}", Now.Minute) '分
            txBuff(10) = String.Format("&H{0}", Now.Second) '秒
            txBuff(11) = String.Format("&H{0}", Now.Date.DayOfWeek Mod 100)
        Else
            txBuff(5) = String.Format("&H{0}", DateTimePicker1.Value.Year Mod 100) '年
            txBuff(6) = String.Format("&H{0}", DateTimePicker1.Value.Month Mod 100) '月
            txBuff(7) = String.Format("&H{0}", DateTimePicker1.Value.Day Mod 100) '日
            txBuff(8) = String.Format("&H{0}", DateTimePicker1.Value.Hour) '时
            txBuff(9) = String.Format("&H{0}", DateTimePicker1.Value.Minute) '分
            txBuff(10) = String.Format("&H{0}", DateTimePicker1.Value.Second) '秒
            txBuff(11) = String.Format("&H{0}", DateTimePicker1.Value.DayOfWeek Mod 100)
        End If

        txBuff(12) = &HEA
        ' The checksum is computed while byte 2 still holds 0, and only then stored in byte 2.
        txBuff(2) = GetSumCheckMod(txBuff, 13)

        ' Only 13 bytes are sent, although the buffer holds 21.
        SendPortData(txBuff, 13)
    End Sub

    ''' <summary>
    ''' Builds the same 13-byte set-clock frame as But_SetRTCTime_Click and returns it without
    ''' sending. It also stores the moment it was built in the shared RTC_Time field.
    ''' </summary>
    Public Function GetSetRTCTime() As Byte()
        Dim txBuff(12) As Byte
        txBuff(0) = &HAE
        txBuff(1) = 13
        txBuff(2) = 00 'Sum
        txBuff(3) = 1 'Sn
        txBuff(4) = 1 ' cmd

        ' RTC_Time is read once, so all the fields in the PC-clock case come from the same
        ' instant.
        RTC_Time = Now
        If CheckBox2.Checked = True Then
            txBuff(5) = String.Format("&H{0}", RTC_Time.Date.Year Mod 100) '年
            txBuff(6) = String.Format("&H{0}", RTC_Time.Date.Month Mod 100) '月
            txBuff(7) = String.Format("&H{0}", RTC_Time.Date.Day Mod 100) '日
            txBuff(8) = String.Format("&H{0}", RTC_Time.Hour) '时
            txBuff(9) = String.Format("&H{0}", RTC_Time.Minute) '分
            txBuff(10) = String.Format("&H{0}", RTC_Time.Second) '秒
            txBuff(11) = String.Format("&H{0}", RTC_Time.Date.DayOfWeek Mod 100)
        Else
            txBuff(5) = String.Format("&H{0}", DateTimePicker1.Value.Year Mod 100) '年
            txBuff(6) = String.Format("&H{0}", DateTimePicker1.Value.Month Mod 100) '月
            txBuff(7) = String.Format("&H{0}", DateTimePicker1.Value.Day Mod 100) '日
            txBuff(8) = String.Format("&H{0}", DateTimePicker1.Value.Hour) '时
            txBuff(9) = String.Format("&H{0}", DateTimePicker1.Value.Minute) '分
            txBuff(10) = String.Format("&H{0}", DateTimePicker1.Value.Second) '秒
            txBuff(11) = String.Format("&H{0}", DateTimePicker1.Value.DayOfWeek Mod 100)
        End If
        txBuff(12) = &HEA
        txBuff(2) = GetSumCheckMod(txBuff, 13)
        Return txBuff
    End Function
    ''' <summary>
    ''' Builds a 10-byte frame for command 9 that carries whole seconds since the Unix epoch in
    ''' bytes 5 to 8, least significant byte first on a little-endian host.
    ''' </summary>
    Public Function GetSetUTCTime() As Byte()
        Dim txBuff(9) As Byte
        txBuff(0) = &HAE
        txBuff(1) = 10
        txBuff(2) = 00 'Sum
        txBuff(3) = 1 'Sn
        txBuff(4) = 9 ' cmd

        ' DateTime subtraction ignores Kind, so the time is taken as UtcNow.
        Dim nowtime As Integer = CInt((DateTime.UtcNow - New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds)

        ' BitConverter follows the host's byte order. On the usual little-endian PCs, time(0) is
        ' the lowest byte.
        Dim time() As Byte = BitConverter.GetBytes(nowtime)

        txBuff(5) = time(0)
        txBuff(6) = time(1)
        txBuff(7) = time(2)
        txBuff(8) = time(3)

        txBuff(9) = &HEA
        txBuff(2) = GetSumCheckMod(txBuff, 10)
        Return txBuff
    End Function

    ''' <summary>
    ''' Sends command 2 with every settings box, in the same field order that Show_Device_SetInfo
    ''' reads. The length byte is rewritten at the end to the real size, 54 bytes.
    ''' </summary>
    Private Sub But_ReleaseDate_Click(sender As Object, e As EventArgs) Handles But_ReleaseDate.Click
        Dim txBuff(100) As Byte
        Dim index As Integer = 0
        Dim val As Integer
        txBuff(0) = &HAE
        txBuff(1) = 29
        txBuff(2) = 00 'Sum
        txBuff(3) = 1 'Sn
        txBuff(4) = 2 ' cmd

        ' The payload starts at byte 5, right after the header. Unlike the reply, there is no
        ' status byte.
        index += 5

        ' Subtracting a DateTime ignores Kind. Taking 08:00 on 1 January 1970 as the base
        ' therefore treats the picker's wall-clock time as eight hours ahead of UTC.
        Dim datu As New DateTime(1970, 1, 1, 8, 0, 0, DateTimeKind.Utc)  '日期UTC


        ' Only the two low bytes of each Int32 are sent, low byte first. The range validators keep
        ' every box below 65536, so nothing is lost. CInt throws if a box is not numeric.
        Dim values() As Byte = BitConverter.GetBytes(CInt(TextBox6.Text))
        txBuff(index) = values(0)
        index += 1
        txBuff(index) = values(1)
        index += 1
        values = BitConverter.GetBytes(CInt(TextBox13.Text))
        txBuff(index) = values(0)
        index += 1
        txBuff(index) = values(1)
        index += 1
        values = BitConverter.GetBytes(CInt(TextBox7.Text))
        txBuff(index) = values(0)
        index += 1
        txBuff(index) = values(1)
        index += 1
        values = BitConverter.GetBytes(CInt(TextBox8.Text))
        txBuff(index) = values(0)
        index += 1
        txBuff(index) = values(1)
        index += 1
        values = BitConverter.GetBytes(CInt(TextBox14.Text))
        txBuff(index) = values(0)
        index += 1
        txBuff(index) = values(1)
        index += 1

        values = BitConverter.GetBytes(CInt(TextBox1.Text))
        txBuff(index) = values(0)
        index += 1
        txBuff(index) = values(1)
        index += 1
        values = BitConverter.GetBytes(CInt(TextBox2.Text))
        txBuff(index) = values(0)
        index += 1
        txBuff(index) = values(1)
        index += 1
        values = BitConverter.GetBytes(CInt(TextBox3.Text))
        txBuff(index) = values(0)
        index += 1
        txBuff(index) = values(1)
        index += 1
        values = BitConverter.GetBytes(CInt(TextBox4.Text))
        txBuff(index) = values(0)
        index += 1
        txBuff(index) = values(1)
        index += 1
        values = BitConverter.GetBytes(CInt(TextBox5.Text))
        txBuff(index) = values(0)
        index += 1
        txBuff(index) = values(1)
        index += 1

        values = BitConverter.GetBytes(CInt(TextBox11.Text))
        txBuff(index) = values(0)
        index += 1
        txBuff(index) = values(1)
        index += 1
        values = BitConverter.GetBytes(CInt(TextBox12.Text))
        txBuff(index) = values(0)
        index += 1
        txBuff(index) = values(1)
        index += 1
        values = BitConverter.GetBytes(CInt(TextBox15.Text))
        txBuff(index) = values(0)
        index += 1
        txBuff(index) = values(1)
        index += 1
        values = BitConverter.GetBytes(CInt(TextBox16.Text))
        txBuff(index) = values(0)
        index += 1
        txBuff(index) = values(1)
        index += 1
        values = BitConverter.GetBytes(CInt(TextBox19.Text))
        txBuff(index) = values(0)
        index += 1
        txBuff(index) = values(1)
        index += 1
        values = BitConverter.GetBytes(CInt(TextBox20.Text))
        txBuff(index) = values(0)
        index += 1
        txBuff(index) = values(1)
        index += 1
        values = BitConverter.GetBytes(CInt(TextBox17.Text))
        txBuff(index) = values(0)
        index += 1
        txBuff(index) = values(1)
        index += 1
        values = BitConverter.GetBytes(CInt(TextBox18.Text))
        txBuff(index) = values(0)
        index += 1
        txBuff(index) = values(1)
        index += 1
        ' The implicit text-to-number conversion turns "2.5" into 25 here. CInt rounds halves to
        ' even, so 2.45 becomes 24.
        val = CInt(TextBox21.Text * 10)
        values = BitConverter.GetBytes(val)
        txBuff(index) = values(0)
        index += 1
        txBuff(index) = values(1)
        index += 1
        values = BitConverter.GetBytes(CInt(TextBox22.Text))
        txBuff(index) = values(0)
        index += 1
        txBuff(index) = values(1)
        index += 1
        val = CInt(TextBox23.Text * 10)
        values = BitConverter.GetBytes(val)
        txBuff(index) = values(0)
        index += 1
        txBuff(index) = values(1)
        index += 1
        values = BitConverter.GetBytes(CInt(TextBox24.Text))
        txBuff(index) = values(0)
        index += 1
        txBuff(index) = values(1)
        index += 1

        ' TotalSeconds is a Double, and implicit conversion rounds it to Integer. A date before
        ' the base time gives a negative value.
        val = (DateTimeP_RelDate.Value - datu).TotalSeconds
        Console.WriteLine("DateTimeP_RelDate UTC时间: " & val)
        ' All four bytes of the timestamp are sent, least significant first, to match how
        ' Show_Device_SetInfo reads them.
        values = BitConverter.GetBytes(val)

        txBuff(index) = values(0)
        index += 1
        txBuff(index) = values(1)
        index += 1
        txBuff(index) = values(2)
        index += 1
        txBuff(index) = values(3)
        index += 1

        txBuff(index) = &HEA
        index += 1
        ' Frame length: 5 header bytes, plus 44 bytes for 22 fields, plus 4 timestamp bytes, plus
        ' the end byte, is 54. That replaces the placeholder 29.
        txBuff(1) = CByte(index)

        txBuff(2) = GetSumCheckMod(txBuff, index)

        SendPortData(txBuff, index)
    End Sub

    ''' <summary>
    ''' Caps the box that raised the event. Writing Text here raises TextChanged again, and the new
    ''' value (4095 or 0) passes the check, so the recursion ends. Text that is not a non-negative
    ''' number becomes 0, as empty text does.
    ''' </summary>
    Public Function Judge_Volt_Range(sender As Object, e As EventArgs) As Byte
        Dim tb As TextBox = CType(sender, TextBox)
        If tb.TextLength > 0 AndAlso IsNumeric(tb.Text) AndAlso CDbl(tb.Text) >= 0 Then

            If CDbl(tb.Text) > 4095 Then
                tb.Text = 4095
                MsgBox(String.Format("超出范围:{0} 输入范围：0~4095", CUInt(tb.Text)))
            End If
        Else

            ' Setting Text to 0 raises TextChanged again. "0" passes the check, so the second call
            ' changes nothing.
            tb.Text = 0
        End If
    End Function
    ''' <summary>
    ''' Works the same way as Judge_Volt_Range, but with a cap of 4999. Values over the cap become
    ''' 4999, and text that is empty, non-numeric or negative becomes 0.
    ''' </summary>
    Public Function Judge_Debounce_Range(sender As Object, e As EventArgs) As Byte
        Dim tb As TextBox = CType(sender, TextBox)
        If tb.TextLength > 0 AndAlso IsNumeric(tb.Text) AndAlso CDbl(tb.Text) >= 0 Then
            If CDbl(tb.Text) > 4999 Then
                tb.Text = 4999
                MsgBox(String.Format("超出范围:{0} 输入范围：0~4999", CUInt(tb.Text)))
            End If
        Else

            tb.Text = 0
        End If

    End Function


    ''' <summary>
    ''' These 17 boxes share the 0 to 4095 cap. They include the two ratio boxes, TextBox21 and
    ''' TextBox23, which are checked on their displayed value, before the multiply by ten.
    ''' </summary>
    Private Sub TBox_Volt_TextChanged(sender As Object, e As EventArgs) Handles TextBox2.TextChanged, TextBox1.TextChanged, TextBox5.TextChanged, TextBox11.TextChanged, TextBox13.TextChanged, TextBox12.TextChanged, TextBox7.TextChanged, TextBox20.TextChanged, TextBox18.TextChanged, TextBox16.TextChanged, TextBox19.TextChanged, TextBox17.TextChanged, TextBox15.TextChanged, TextBox21.TextChanged, TextBox24.TextChanged, TextBox22.TextChanged, TextBox23.TextChanged
        Judge_Volt_Range(sender, e)
    End Sub

    ''' <summary>
    ''' These five boxes use the 0 to 4999 cap.
    ''' </summary>
    Private Sub TBox_Debounce_TextChanged(sender As Object, e As EventArgs) Handles TextBox3.TextChanged, TextBox6.TextChanged, TextBox4.TextChanged, TextBox8.TextChanged, TextBox14.TextChanged
        Judge_Debounce_Range(sender, e)
    End Sub

    ''' <summary>
    ''' Sends an 8-byte request with sequence number 3, command 0 and two zero parameter bytes.
    ''' </summary>
    Private Sub But_QueryLogInfo_Click(sender As Object, e As EventArgs) Handles But_QueryLogInfo.Click
        Dim txBuff(20) As Byte
        txBuff(0) = &HAE
        txBuff(1) = 8
        txBuff(2) = 00 'Sum
        txBuff(3) = 3 'Sn
        txBuff(4) = 0 ' cmd
        txBuff(5) = 00
        txBuff(6) = 00
        txBuff(7) = &HEA
        txBuff(2) = GetSumCheckMod(txBuff, 8)
        SendPortData(txBuff, 8)
    End Sub

    ''' <summary>
    ''' CheckBox1 and CheckBox2 are kept opposite. Setting the other box fires its handler, which
    ''' then writes a value this box already has. CheckedChanged does not fire again, so the pair
    ''' settles after one round.
    ''' </summary>
    Private Sub CheckBox1_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox1.CheckedChanged
        If CheckBox1.Checked = True Then
            CheckBox2.Checked = False
        Else
            CheckBox2.Checked = True
        End If
    End Sub

    Private Sub CheckBox2_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox2.CheckedChanged
        If CheckBox2.Checked = True Then
            CheckBox1.Checked = False
        Else
            CheckBox1.Checked = True
        End If
    End Sub


End Class
