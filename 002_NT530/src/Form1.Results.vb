' Builds one test record from the serial replies held in SendNodes, shows it as a coloured row in
' Grid_table, and inserts it into a SQLite file and a MySQL database. It also builds outgoing
' serial frames and toggles an administrator view of the form. Outgoing work runs from
' SendPortData1 through GetSendPortData1 to a frame builder or the CommandSetDic lookup.
' SetDeviceKey reads the latest key-fetch reply back out of SendNodes, so that fetch must have a
' reply before the key frame can be built. On the result side, the dictionary keys that
' StoreTestDataInTheDatabase fills must match the grid header texts and the columns that
' CreateResultTable creates. Shared state includes SendNodes, the IsStopTest, IsSetTimeFailed and
' IsRtcTimeFailed flags, Sqlitedbpath, SqliteTableName and DbConnString.
Imports System.Data.Common
Imports System.IO

Partial Public Class Form1
    Inherits Form


#Region "数据库操作"
    ''' <summary>
    ''' This builds one result row from the replies in SendNodes, shows it in the grid, and
    ''' inserts it into SQLite and then MySQL. It returns an empty string when nothing failed.
    ''' Otherwise it returns the last failure message, so a database error replaces an earlier test
    ''' failure in the returned text.
    ''' </summary>
    Public Function StoreTestDataInTheDatabase() As String
        ' Result stays empty only if no branch below assigns it, so an empty return means the row
        ' was built and both inserts succeeded.
        Dim Result As String = String.Empty

        ' A stopped test returns before any row is built, so nothing reaches the grid or either
        ' database.
        If IsStopTest Then
            Result = "测试被停止！"
            Return Result
        End If

        '该台检测数据需入库的内容
        Dim RowData_Dic As New Dictionary(Of String, String)

        ' The row starts as a success. Failure branches overwrite only 测试结果 and 测试信息, so keys
        ' decoded before a failure are still stored.
        RowData_Dic.Add("测试时间", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
        RowData_Dic.Add("测试结果", "1")
        RowData_Dic.Add("测试信息", "成功")

        ' The time flags mark the row failed but do not stop the node walk, so replies are still
        ' decoded and stored. If both flags are set, the RTC message is the one left in the row.
        If IsSetTimeFailed Then
            RowData_Dic("测试结果") = "0"
            RowData_Dic("测试信息") = "失败：设置生产时间失败！"
            Result = "失败：设置生产时间失败！"
            RefreshCaptureText(Color.Red, "失败：设置生产时间失败！")

        End If

        If IsRtcTimeFailed Then
            RowData_Dic("测试结果") = "0"
            RowData_Dic("测试信息") = "失败：设备RTC时钟故障"
            Result = "失败：设备RTC时钟故障"
            RefreshCaptureText(Color.Red, "失败：设备RTC时钟故障")
        End If


        ' Nodes are walked in send order. The first failing node ends the walk with Exit For, so
        ' data from later nodes is absent from the row, but the row is still written below.
        For i As Integer = 0 To SendNodes.Count - 1
            Dim item = SendNodes(i)
            ' Delay nodes send nothing and have no reply to decode.
            If item.Item1.Equals("延时") Then
                Continue For
            End If

            If item.Item1.Equals("获取服务器key") Then
                ' The key-fetch reply is a parsed object rather than a byte frame, and it is
                ' stored without checking the send status. A fetch that got no reply fails the row.
                Dim model As Program = item.Item2.ApiReply
                ' A key fetch with no parsed reply fails the row and ends the walk.
                If IsNothing(model) Then
                    RowData_Dic("测试结果") = "0"
                    RowData_Dic("测试信息") = $"节点:{item.Item1} :执行失败！"
                    Result = $"节点:{item.Item1} :执行失败！"
                    Exit For
                End If
                ' These use Add, so a second key-fetch node with a reply would raise a
                ' duplicate-key ArgumentException here, outside any Try.
                RowData_Dic.Add("服务器key", model.Response.SecretKey)
                RowData_Dic.Add("服务器ClientId", model.Response.ClientId)
                Continue For
            End If
            ' Only completed sends are decoded. Completed frames whose byte 3 is not 2 are skipped
            ' silently and do not fail the row.
            If item.Item2.SendStatus = SendNode.SendStateEnumeration.完成 Then
                If 2 = item.Item2.SendData(3) Then
                    ' Only the first received frame, RecvDataList(0), is decoded.
                    If item.Item2.RecvStatus = SendNode.RecvStatusEnum.Recv Then
                        Dim bytes = item.Item2.RecvDataList(0)
                        Dim typeX = bytes(3)
                        Dim [type] = bytes(4)
                        ' The reply must echo bytes 3 and 4 of the sent frame. Byte 4 then selects
                        ' the reply layout below.
                        If item.Item2.SendData(3) = typeX AndAlso item.Item2.SendData(4) = [type] Then

                            Try
                                ' Each case reads fixed offsets. A reply shorter than its layout
                                ' raises IndexOutOfRangeException, which the Catch turns into a
                                ' 接收数据异常 failure.
                                Select Case [type]
                                    Case 1
                                        ' Each RTC field goes through Hex2 rather than being
                                        ' formatted as a decimal number, and the year gets a
                                        ' literal "20" prefix.
                                        RowData_Dic.Add("RTC时间", $"20{Hex2(bytes(6))}-{Hex2(bytes(7))}-{Hex2(bytes(8))} {Hex2(bytes(9))}:{Hex2(bytes(10))}:{Hex2(bytes(11))}")
                                        ' Hex without padding, so a byte of 5 gives "5".
                                        RowData_Dic.Add("RTC星期", $"{Hex(bytes(12))}")
                                    Case 2
                                        ' The type-2 reply can arrive more than once. The first
                                        ' arrival stores only the raw status number, for example
                                        ' "1". A later arrival overwrites every field and labels
                                        ' the status, so 1 becomes "1_未校准".
                                        If RowData_Dic.ContainsKey("校准结果") Then
                                            '重复获取
                                            Select Case bytes(5)
                                                ' Status values other than 0, 1 and 2 leave the
                                                ' earlier 校准结果 text unchanged on a repeat read.
                                                Case 0
                                                    RowData_Dic("校准结果") = $"{bytes(5)}_OK"
                                                Case 1
                                                    RowData_Dic("校准结果") = $"{bytes(5)}_未校准"
                                                Case 2
                                                    RowData_Dic("校准结果") = $"{bytes(5)}_校验错误"
                                            End Select
                                            ' The parameters are little-endian 16-bit pairs from
                                            ' offset 6 through 49. For example, bytes 0x2C,0x01
                                            ' give 300.
                                            RowData_Dic("稳定消抖时间_秒") = CombineTwoBytesToDecimal(bytes(6), bytes(7))
                                            RowData_Dic("背景值滤波长度_秒") = CombineTwoBytesToDecimal(bytes(8), bytes(9))
                                            RowData_Dic("传感器极大值") = CombineTwoBytesToDecimal(bytes(10), bytes(11))
                                            RowData_Dic("传感器极小值") = CombineTwoBytesToDecimal(bytes(12), bytes(13))
                                            RowData_Dic("预热时间_分") = CombineTwoBytesToDecimal(bytes(14), bytes(15))
                                            RowData_Dic("ADC_LEV_10") = CombineTwoBytesToDecimal(bytes(16), bytes(17))
                                            RowData_Dic("ADC_LEV_0") = CombineTwoBytesToDecimal(bytes(18), bytes(19))
                                            RowData_Dic("触发_消抖次数") = CombineTwoBytesToDecimal(bytes(20), bytes(21))
                                            RowData_Dic("释放_消抖次数") = CombineTwoBytesToDecimal(bytes(22), bytes(23))
                                            RowData_Dic("稳定阈值") = CombineTwoBytesToDecimal(bytes(24), bytes(25))
                                            RowData_Dic("报警点提前量") = CombineTwoBytesToDecimal(bytes(26), bytes(27))
                                            RowData_Dic("校准超时_秒") = CombineTwoBytesToDecimal(bytes(28), bytes(29))
                                            RowData_Dic("校准最小值_LEV_0") = CombineTwoBytesToDecimal(bytes(30), bytes(31))
                                            RowData_Dic("校准最大值_LEV_0") = CombineTwoBytesToDecimal(bytes(32), bytes(33))
                                            RowData_Dic("校准最小值_LEV_10") = CombineTwoBytesToDecimal(bytes(34), bytes(35))
                                            RowData_Dic("校准最大值_LEV_10") = CombineTwoBytesToDecimal(bytes(36), bytes(37))
                                            RowData_Dic("校准最小值_差值") = CombineTwoBytesToDecimal(bytes(38), bytes(39))
                                            RowData_Dic("校准最大值_差值") = CombineTwoBytesToDecimal(bytes(40), bytes(41))
                                            RowData_Dic("泄露恢复正常_条件1") = CombineTwoBytesToDecimal(bytes(42), bytes(43))
                                            RowData_Dic("泄露恢复正常_条件1消抖时间_秒") = CombineTwoBytesToDecimal(bytes(44), bytes(45))
                                            RowData_Dic("泄露恢复正常_条件2") = CombineTwoBytesToDecimal(bytes(46), bytes(47))
                                            RowData_Dic("泄露恢复正常_条件2消抖时间_分") = CombineTwoBytesToDecimal(bytes(48), bytes(49))
                                            ' Bytes 50..53 are passed in reverse, so byte 53 is
                                            ' the most significant. The four bytes are read as a
                                            ' little-endian count of seconds since 1970.
                                            RowData_Dic("设备生产时间") = CombineFourBytesToLong(bytes(53), bytes(52), bytes(51), bytes(50))
                                        Else
                                            ' Keep this branch's keys and offsets in step with the
                                            ' repeat branch above. Both must match the columns
                                            ' created in CreateResultTable.
                                            RowData_Dic.Add("校准结果", $"{bytes(5)}")
                                            RowData_Dic.Add("稳定消抖时间_秒", CombineTwoBytesToDecimal(bytes(6), bytes(7)))
                                            RowData_Dic.Add("背景值滤波长度_秒", CombineTwoBytesToDecimal(bytes(8), bytes(9)))
                                            RowData_Dic.Add("传感器极大值", CombineTwoBytesToDecimal(bytes(10), bytes(11)))
                                            RowData_Dic.Add("传感器极小值", CombineTwoBytesToDecimal(bytes(12), bytes(13)))
                                            RowData_Dic.Add("预热时间_分", CombineTwoBytesToDecimal(bytes(14), bytes(15)))
                                            RowData_Dic.Add("ADC_LEV_10", CombineTwoBytesToDecimal(bytes(16), bytes(17)))
                                            RowData_Dic.Add("ADC_LEV_0", CombineTwoBytesToDecimal(bytes(18), bytes(19)))
                                            RowData_Dic.Add("触发_消抖次数", CombineTwoBytesToDecimal(bytes(20), bytes(21)))
                                            RowData_Dic.Add("释放_消抖次数", CombineTwoBytesToDecimal(bytes(22), bytes(23)))
                                            RowData_Dic.Add("稳定阈值", CombineTwoBytesToDecimal(bytes(24), bytes(25)))
                                            RowData_Dic.Add("报警点提前量", CombineTwoBytesToDecimal(bytes(26), bytes(27)))
                                            RowData_Dic.Add("校准超时_秒", CombineTwoBytesToDecimal(bytes(28), bytes(29)))
                                            RowData_Dic.Add("校准最小值_LEV_0", CombineTwoBytesToDecimal(bytes(30), bytes(31)))
                                            RowData_Dic.Add("校准最大值_LEV_0", CombineTwoBytesToDecimal(bytes(32), bytes(33)))
                                            RowData_Dic.Add("校准最小值_LEV_10", CombineTwoBytesToDecimal(bytes(34), bytes(35)))
                                            RowData_Dic.Add("校准最大值_LEV_10", CombineTwoBytesToDecimal(bytes(36), bytes(37)))
                                            RowData_Dic.Add("校准最小值_差值", CombineTwoBytesToDecimal(bytes(38), bytes(39)))
                                            RowData_Dic.Add("校准最大值_差值", CombineTwoBytesToDecimal(bytes(40), bytes(41)))
                                            RowData_Dic.Add("泄露恢复正常_条件1", CombineTwoBytesToDecimal(bytes(42), bytes(43)))
                                            RowData_Dic.Add("泄露恢复正常_条件1消抖时间_秒", CombineTwoBytesToDecimal(bytes(44), bytes(45)))
                                            RowData_Dic.Add("泄露恢复正常_条件2", CombineTwoBytesToDecimal(bytes(46), bytes(47)))
                                            RowData_Dic.Add("泄露恢复正常_条件2消抖时间_分", CombineTwoBytesToDecimal(bytes(48), bytes(49)))
                                            RowData_Dic.Add("设备生产时间", CombineFourBytesToLong(bytes(53), bytes(52), bytes(51), bytes(50)))
                                        End If


                                    Case 3
                                        ' Version bytes are shown in hex, so 0x12 is stored as
                                        ' "12".
                                        RowData_Dic.Add("软件版本号", $"{Hex(bytes(5))}")
                                        RowData_Dic.Add("硬件版本号", $"{Hex(bytes(6))}")
                                        RowData_Dic.Add("设备类型ID", CombineTwoBytesToDecimal(bytes(7), bytes(8)))
                                        RowData_Dic.Add("厂牌ID", CombineTwoBytesToDecimal(bytes(9), bytes(10)))
                                        RowData_Dic.Add("机型ID", CombineTwoBytesToDecimal(bytes(11), bytes(12)))
                                        ' Byte 13 holds the UUID length and the bytes follow from
                                        ' index 14. For example, a length of 3 reads bytes 14..16
                                        ' as "AA BB CC " with a trailing space. A length of 0
                                        ' stores an empty string.
                                        Dim uuidStr As String = ""
                                        Dim uuidlen As Integer = bytes(13)
                                        For ui = 1 To uuidlen
                                            uuidStr &= $"{Hex2(bytes(13 + ui))} "
                                        Next
                                        RowData_Dic.Add("UUID", $"{uuidStr}")
                                    Case 4
                                        ' ReadTheStatus takes a Byte, so the 16-bit value is
                                        ' narrowed. A value above 255 raises OverflowException,
                                        ' which the Catch reports as 接收数据异常.
                                        RowData_Dic.Add("状态机", ReadTheStatus(CombineTwoBytesToDecimal(bytes(5), bytes(6))))
                                        RowData_Dic.Add("实时值", CombineTwoBytesToDecimal(bytes(7), bytes(8)))
                                        RowData_Dic.Add("背景值", CombineTwoBytesToDecimal(bytes(9), bytes(10)))
                                        RowData_Dic.Add("基底值", CombineTwoBytesToDecimal(bytes(11), bytes(12)))
                                        ' 差值 is decoded as signed, so it can be negative. The
                                        ' other fields are unsigned.
                                        RowData_Dic.Add("差值", CombineTwoBytesToShort(bytes(13), bytes(14)))
                                        RowData_Dic.Add("LEL百分比", CombineTwoBytesToDecimal(bytes(15), bytes(16)))
                                        RowData_Dic.Add("稳定状态", CombineTwoBytesToDecimal(bytes(17), bytes(18)))
                                        ' These two pairs are passed high byte first, unlike their
                                        ' neighbours. For bytes 19=0x01 and 20=0x02 the result is
                                        ' 0x0102 = 258.
                                        RowData_Dic.Add("基底值差值百分比1", CombineTwoBytesToDecimal(bytes(20), bytes(19)))
                                        RowData_Dic.Add("基底值差值百分比2", CombineTwoBytesToDecimal(bytes(22), bytes(21)))
                                        RowData_Dic.Add("温度", CombineTwoBytesToDecimal(bytes(23), bytes(24)))

                                    Case 9
                                        ' The device ClientId is little-endian at offsets 5..8.
                                        ' The same order is written by IntTo4BytesLE in
                                        ' SetDeviceKey.
                                        Dim clientIdBytes As Byte() = Slice(bytes, 5, 4)
                                        RowData_Dic.Add("设备ClientId", BytesLE4ToInt(clientIdBytes))
                                        ' bytes(1) holds the whole frame length, the same field
                                        ' SetDeviceKey fills. Five header bytes, four ClientId
                                        ' bytes and one trailing byte leave length - 10 for the
                                        ' key. For example, a 30-byte frame gives a 20-byte key at
                                        ' indices 9..28. Slice returns an empty array when the
                                        ' range does not fit, which yields an empty string.
                                        Dim keyBytes As Byte() = Slice(bytes, 9, bytes(1) - 10)
                                        RowData_Dic.Add("设备key", BytesToString(keyBytes).Trim)
                                    ' An unknown reply type fails the row rather than being
                                    ' skipped.
                                    Case Else
                                        RowData_Dic("测试结果") = "0"
                                        RowData_Dic("测试信息") = $"节点:{item.Item1} :接收数据未找到对应解析方式！"
                                        Result = $"节点:{item.Item1} :接收数据未找到对应解析方式！"
                                        Exit For
                                End Select
                            Catch ex As Exception
                                RowData_Dic("测试结果") = "0"
                                RowData_Dic("测试信息") = $"节点:{item.Item1} :接收数据异常！"
                                Result = $"节点:{item.Item1} :接收数据异常！"
                                Exit For
                            End Try
                        Else
                            ' The reply's bytes 3 and 4 do not echo the request.
                            RowData_Dic("测试结果") = "0"
                            RowData_Dic("测试信息") = $"节点:{item.Item1} :接收数据异常！"
                            Result = $"节点:{item.Item1} :接收数据异常！"
                            Exit For
                        End If
                    Else
                        ' The send completed but no reply was recorded.
                        RowData_Dic("测试结果") = "0"
                        RowData_Dic("测试信息") = $"节点:{item.Item1} :接收失败！"
                        Result = $"节点:{item.Item1} :接收失败！"
                        Exit For
                    End If
                End If
            ElseIf item.Item2.SendStatus = SendNode.SendStateEnumeration.空 Then
                ' This branch does not use the node name. Any node left in the 空 state produces
                ' the calibration-parameter message.
                RowData_Dic("测试结果") = "0"
                RowData_Dic("测试信息") = $"失败 :设备无校准参数信息！"
                Result = $"失败 :设备无校准参数信息！"
                Exit For
            ElseIf item.Item2.SendStatus = SendNode.SendStateEnumeration.发送失败 Then
                RowData_Dic("测试结果") = "0"
                RowData_Dic("测试信息") = $"节点:{item.Item1} :发送失败！"
                Result = $"节点:{item.Item1} :发送失败！"
                Exit For
            Else
                ' Any other send state ends the walk without marking a failure, so the row keeps
                ' whatever result it had.
                Exit For
            End If
        Next

        ' The grid row is added before either insert, so it appears even when both database writes
        ' fail.
        WriteToTable(RowData_Dic)
        ' This yields a "Data Source=<path>" connection string for the SQLite file.
        Dim sb As New DbConnectionStringBuilder
        sb.Add("Data Source", Sqlitedbpath)
        Using db As New DbExecutor(DbExecutor.DbTypeEnum.Sqlite, sb.ToString)

            Try
                db.Open()
                ' The insert is built from RowData_Dic. A key with no matching column in
                ' CreateResultTable makes the insert fail. Zero affected rows is also treated as a
                ' failure.
                Dim sqlins = db.CmdHelper.Insert(SqliteTableName, RowData_Dic)
                Dim cc = db.ExecuteNonQuery(sqlins)
                If cc = 0 Then
                    Result = "Sqlite入库失败！"
                End If
                db.Close()
            Catch ex As Exception
                Result = $"Sqlite入库失败！{ex.Message}"
            End Try

        End Using
        ' The MySQL insert runs even if SQLite failed, and it uses the same table name. Its
        ' failure message replaces any SQLite message in Result.
        Using db As New DbExecutor(DbExecutor.DbTypeEnum.Mysql, DbConnString)
            Try
                db.Open()


                Dim sql = db.CmdHelper.Insert(SqliteTableName, RowData_Dic)

                Dim rowsAffected = db.ExecuteNonQuery(sql)
                If rowsAffected = 0 Then
                    Result = "Mysql入库失败！"
                End If
                db.Close()

            Catch ex As Exception
                Result = $"Mysql入库失败！{ex.Message}"
            End Try
        End Using


        Return Result
    End Function

    ''' <summary>
    ''' Nothing gives an empty string. Other input is decoded as UTF-8, and the caller trims
    ''' surrounding whitespace.
    ''' </summary>
    Public Function BytesToString(buf As Byte()) As String
        If buf Is Nothing Then Return ""
        Return System.Text.Encoding.UTF8.GetString(buf)

    End Function
    ''' <summary>
    ''' A Nothing source returns Nothing. A negative start, a non-positive length or a range past
    ''' the end returns an empty array rather than throwing. For example, Slice(b, 5, 4) on a
    ''' 10-byte array copies indices 5..8.
    ''' </summary>
    Public Function Slice(Of T)(source As T(), start As Integer, length As Integer) As T()
        If source Is Nothing Then Return Nothing
        If start < 0 OrElse length <= 0 OrElse start + length > source.Length Then Return New T(-1) {}
        Dim result(length - 1) As T
        Array.Copy(source, start, result, 0, length)
        Return result
    End Function
    ''' <summary>
    ''' Little-endian: {1,0,0,0} gives 1 and {0,1,0,0} gives 256. A fourth byte of 0x80 or more sets
    ''' bit 31 and gives a negative result. Fewer than 4 bytes give 0.
    ''' </summary>
    Public Function BytesLE4ToInt(buf As Byte()) As Integer
        If buf Is Nothing OrElse buf.Length < 4 Then Return 0
        Return CInt(buf(0)) Or (CInt(buf(1)) << 8) Or (CInt(buf(2)) << 16) Or (CInt(buf(3)) << 24)
    End Function

    ''' <summary>
    ''' The SQlitedb folder under ToolFolder is created first, then the result table. Failures are
    ''' shown in a message box and returned as False rather than thrown.
    ''' </summary>
    Public Function CreateResultTable() As Boolean
        Dim sb As New DbConnectionStringBuilder
        sb.Add("Data Source", Sqlitedbpath)
        Dim str As String = sb.ToString

        If Not Directory.Exists(ToolFolder & "\SQlitedb\") Then
            Directory.CreateDirectory(ToolFolder & "\SQlitedb\")
        End If

        ' IF NOT EXISTS leaves an existing table untouched. A key added to
        ' StoreTestDataInTheDatabase later also needs its column added to any existing file, or
        ' inserts fail.
        Dim _Deviceformsql As String = $"CREATE TABLE  IF NOT EXISTS [{SqliteTableName}] (
	                                                                [ID] integer COLLATE BINARY NOT NULL PRIMARY KEY AUTOINCREMENT,                                                             
                                                                    [测试时间] TEXT NOT NULL,
                                                                    [测试结果] TEXT,
                                                                    [测试信息] TEXT,
                                                                    [RTC时间] TEXT,
                                                                    [RTC星期] TEXT,
                                                                    [校准结果] TEXT,
                                                                    [稳定消抖时间_秒] TEXT,
                                                                    [背景值滤波长度_秒] TEXT,
                                                                    [传感器极大值] TEXT,
                                                                    [传感器极小值] TEXT,
                                                                    [预热时间_分] TEXT,
                                                                    [ADC_LEV_10] TEXT,
                                                                    [ADC_LEV_0] TEXT,
                                                                    [触发_消抖次数] TEXT,
                                                                    [释放_消抖次数] TEXT,
                                                                    [稳定阈值] TEXT,
                                                                    [报警点提前量] TEXT,
                                                                    [校准超时_秒] TEXT,
                                                                    [校准最小值_LEV_0] TEXT,
                                                                    [校准最小值_LEV_10] TEXT,
                                                                    [校准最小值_差值] TEXT,
                                                                    [校准最大值_LEV_0] TEXT,
                                                                    [校准最大值_LEV_10] TEXT,
                                                                    [校准最大值_差值] TEXT,
                                                                    [泄露恢复正常_条件1] TEXT,
                                                                    [泄露恢复正常_条件2] TEXT,
                                                                    [泄露恢复正常_条件1消抖时间_秒] TEXT,
                                                                    [泄露恢复正常_条件2消抖时间_分] TEXT,
                                                                    [设备生产时间] TEXT,
                                                                    [软件版本号] TEXT,
                                                                    [硬件版本号] TEXT,
                                                                    [设备类型ID] TEXT,
                                                                    [厂牌ID] TEXT,
                                                                    [机型ID] TEXT,   
                                                                    [UUID] TEXT,
                                                                    [状态机] TEXT,
                                                                    [实时值] TEXT,
                                                                    [背景值] TEXT,
                                                                    [基底值] TEXT,
                                                                    [差值] TEXT,
                                                                    [LEL百分比] TEXT,
                                                                    [稳定状态] TEXT,
                                                                    [基底值差值百分比1] TEXT,
                                                                    [基底值差值百分比2] TEXT,
                                                                    [温度] TEXT,
                                                                    [服务器key] TEXT,
                                                                    [服务器ClientId] TEXT,
                                                                    [设备key] TEXT,
                                                                    [设备ClientId] TEXT  
                                                                        )"


        Try

            Dim dv As DataTable
            Using db As New DbExecutor(DbExecutor.DbTypeEnum.Sqlite, str)
                db.Open()
                ' A Nothing result from ExecuteDataTable is treated as a failed creation.
                dv = db.ExecuteDataTable(_Deviceformsql, True)
                db.Close()
                If IsNothing(dv) Then
                    MsgBox($"数据表创建失败！！！{vbCrLf}", MsgBoxStyle.OkOnly)
                    Return False
                End If
                Return True
            End Using
        Catch ex As Exception
            MsgBox($"数据表创建失败！！！{vbCrLf}原因:{vbCrLf}{ex.Message}", MsgBoxStyle.OkOnly)
            Return False
        End Try


    End Function


    ''' <summary>
    ''' Calls from another thread are marshalled with Invoke, which blocks the caller until the UI
    ''' thread has added the row.
    ''' </summary>
    Private Sub WriteToTable(dic As Dictionary(Of String, String))
        If Me.InvokeRequired Then
            Dim d As New DelegateWriteToTable(AddressOf WriteToTable)
            Me.Invoke(d, New Object() {dic})
        Else
            ' The new row is the last one, so Rows - 1 addresses it below.
            Grid_table.AddItem("", True)
            Dim _titlestr As String = String.Empty

            ' Column 0 is skipped. Each other column takes the value whose key equals its header
            ' text in row 0. Headers with no key stay blank.
            For j As Integer = 1 To Grid_table.Cols - 1

                _titlestr = Grid_table.Cell(0, j).Text
                If dic.ContainsKey(_titlestr) Then
                    Grid_table.Cell(Grid_table.Rows - 1, j).Text = dic(_titlestr)
                End If
            Next

            ' 测试结果 is always present because it is added before any failure branch can run. "1"
            ' colours the row green and anything else red.
            If dic("测试结果") = "1" Then
                Grid_table.Range(Grid_table.Rows - 1, 1, Grid_table.Rows - 1, Grid_table.Cols - 1).ForeColor = Color.Green
                Grid_table.Range(Grid_table.Rows - 1, 1, Grid_table.Rows - 1, Grid_table.Cols - 1).FontBold = True
            Else
                Grid_table.Range(Grid_table.Rows - 1, 1, Grid_table.Rows - 1, Grid_table.Cols - 1).ForeColor = Color.Red
                Grid_table.Range(Grid_table.Rows - 1, 1, Grid_table.Rows - 1, Grid_table.Cols - 1).FontBold = True
            End If

        End If
    End Sub

    ' 4个字节合并为长整型
    Private Function CombineFourBytesToLong(b1 As Byte, b2 As Byte, b3 As Byte, b4 As Byte) As String
        ' b1 is the most significant byte. For example, bytes 0,0,0x0E,0x10 give 3600 seconds,
        ' which becomes "1970-01-01 01:00:00".
        Dim result As Long = (b1 * 256 * 256 * 256) + (b2 * 256 * 256) + (b3 * 256) + b4

        Dim dateNumber As Double = result

        ' 基准日期设为1970年1月1日
        Dim referenceDate As Date = DateSerial(1970, 1, 1)

        ' 将基准日期加上对应的秒数得到目标日期
        referenceDate = referenceDate.AddSeconds(dateNumber)
        Return $"{referenceDate.ToString("yyyy-MM-dd HH:mm:ss")}"
    End Function

    ' 2个字节合并为整数
    Private Function CombineTwoBytesToDecimal(b1 As Byte, b2 As Byte) As Integer
        ' Little-endian and unsigned: (0x34, 0x12) gives 0x1234 = 4660. The range is 0..65535.
        Return (CInt(b2) * 256) + CInt(b1)
    End Function
    ''' <summary>
    ''' This is the same byte order as CombineTwoBytesToDecimal, but held in a Short, so the top bit
    ''' gives a sign. For example, (0xFF, 0xFF) gives -1 and (0x00, 0x80) gives -32768.
    ''' </summary>
    Private Function CombineTwoBytesToShort(b1 As Byte, b2 As Byte) As Short
        Dim sample As Short

        sample = b2
        sample = sample << 8
        sample = sample + b1
        Return sample
    End Function

    ''' <summary>
    ''' 0 returns "0_校准成功" and any other value returns the number with 校准失败, so 3 gives "3_校准失败".
    ''' </summary>
    Private Function ReadTheCalibrationResult(Statebyte As Byte) As String

        Return If(Statebyte = 0, "0_校准成功", $"{Statebyte}_校准失败")
    End Function


    ''' <summary>
    ''' Known codes 0..B are returned as the hex digit plus a label, such as "A_自检模式". Any other
    ''' value returns Nothing, which leaves 状态机 stored as Nothing.
    ''' </summary>
    Private Function ReadTheStatus(Statebyte As Byte) As String
        Select Case (Statebyte)
            Case &H0
                Return $"{Hex(Statebyte)}_上电启动"
            Case &H1
                Return $"{Hex(Statebyte)}_预热"
            Case &H2
                Return $"{Hex(Statebyte)}_正常监控"
            Case &H3
                Return $"{Hex(Statebyte)}_检测到泄露"
            Case &H4
                Return $"{Hex(Statebyte)}_报警"
            Case &H5
                Return $"{Hex(Statebyte)}_故障"
            Case &H6
                Return $"{Hex(Statebyte)}_寿命到期"
            Case &H7
                Return $"{Hex(Statebyte)}_校准模式"
            Case &H8
                Return $"{Hex(Statebyte)}_未校准"
            Case &H9
                Return $"{Hex(Statebyte)}_220V电源断开"
            Case &HA
                Return $"{Hex(Statebyte)}_自检模式"
            Case &HB
                Return $"{Hex(Statebyte)}_无线配对模式"
        End Select
        Return Nothing
    End Function

#End Region
#Region "发送"
    ''' <summary>
    ''' Errors are returned as text rather than thrown. An empty return means the frame was written
    ''' to the serial port.
    ''' </summary>
    Private Function SendPortData1(ByVal Name As String, node As SendNode) As String
        Dim errorText As String = String.Empty
        Dim send_hex() As Byte

        Try
            send_hex = GetSendPortData1(Name)
            If send_hex Is Nothing OrElse send_hex.Length = 0 Then

                errorText = $"节点:{Name} :发送数据为空！"
            End If
            ' An empty frame sets errorText but does not stop the write. The retry reset runs only
            ' after Write returns.
            node.SetSendData(send_hex)

            SerialPort.Write(node.SendData, 0, node.SendData.Length)
            '延时等待时间和次数重置
            node.ResendRefresh()

        Catch ex As Exception
            ' An exception replaces any earlier message, including the empty-frame text.
            errorText = $"发送：【{Name}】失败！{vbCrLf}详情：{vbCrLf}{ex.Message}"
        End Try
        Return errorText


    End Function
    ''' <summary>
    ''' 发送串口数据段
    ''' </summary>
    ''' <param name="name">变量名称</param>
    ''' <returns></returns>
    Private Function GetSendPortData1(name As String) As Byte()

        ' Two names build frames at call time. 设置生产时间 has no frame. Other names are looked up in
        ' CommandSetDic, and an unknown name gives Nothing.
        If name.Equals("设置RTC时间") Then
            '设置RTC时间
            Return GetSetRTCTime()
        ElseIf name.Equals("设置生产时间") Then
            ' Because this returns Nothing, SendPortData1 reports 发送数据为空 for this node.
            Return Nothing
        ElseIf name.Equals("设置设备key") Then
            '设置设备key
            Return SetDeviceKey()

        Else
            If CommandSetDic.ContainsKey(name) Then
                Return CommandSetDic(name)
            End If

        End If

        Return Nothing
    End Function


    ''' <summary>
    ''' The frame is 0xAE, a length placeholder, a checksum placeholder, 0x01 and 0x09, then the
    ''' ClientId, the key bytes and 0xEA. Bytes 3 and 4 match the type-9 reply layout that
    ''' StoreTestDataInTheDatabase decodes.
    ''' </summary>
    Private Function SetDeviceKey() As Byte()
        Dim DataPackage As New List(Of Byte)

        DataPackage.Add(&HAE)
        DataPackage.Add(&H0)
        DataPackage.Add(&H0)
        DataPackage.Add(&H1)
        DataPackage.Add(&H9)

        Dim keyNode As (String, SendNode)

        ' The search runs backwards so the most recent key fetch with a reply is used. If nothing
        ' matches, keyNode ends holding element 0, which is why the name and status are checked
        ' again below.
        For i As Integer = SendNodes.Count - 1 To 0 Step -1
            keyNode = SendNodes.Item(i)
            If keyNode.Item1.Equals("获取服务器key") AndAlso keyNode.Item2.RecvStatus = SendNode.RecvStatusEnum.Recv Then
                Exit For
            End If
        Next

        If Not IsNothing(keyNode) AndAlso keyNode.Item1.Equals("获取服务器key") AndAlso keyNode.Item2.RecvStatus = SendNode.RecvStatusEnum.Recv Then
            Dim resModel As Program = keyNode.Item2.ApiReply
            ' ClientId goes out little-endian, and the key bytes follow it.
            DataPackage.AddRange(IntTo4BytesLE(resModel.Response.ClientId))
            DataPackage.AddRange(StringToBytes(resModel.Response.SecretKey))
            DataPackage.Add(&HEA)


            ' The length byte counts the whole frame including header and trailer. For example, a
            ' 20-byte key gives 5 + 4 + 20 + 1 = 30.
            DataPackage(1) = DataPackage.Count
            ' The checksum is computed after the length is set and while byte 2 is still 0, over
            ' the whole frame.
            DataPackage(2) = GetSumCheckMod(DataPackage.ToArray, DataPackage.Count)
            Return DataPackage.ToArray
        End If

        Return Nothing


    End Function

#End Region

    ''' <summary>
    ''' This toggles the administrator view. Showing it needs the entered text, after trimming, to
    ''' equal a fixed string; cancelling InputBox returns an empty string and leaves the view
    ''' hidden. Hiding it needs no check.
    ''' </summary>
    Private Sub ToolStripButton2_Click(sender As Object, e As EventArgs) Handles ToolStripButton2.Click
        Dim IsVisible As Boolean = False
        If ToolStripButton2.Text.Equals(">>") Then
            Dim pwd As String = InputBox("请输入密码：", "密码验证")

            If Not pwd.Trim.Equals("<ADMIN_PASSWORD>") Then
                Return
            End If

            IsVisible = True

            ToolStripButton2.Text = "<<"
        Else
            IsVisible = False
            ToolStripButton2.Text = ">>"
        End If
        GroupBox1.Visible = IsVisible
        ToolStripLabel1.Visible = IsVisible
        T_CommandAlias.Visible = IsVisible
        ToolStripLabel2.Visible = IsVisible
        ToolStripTextBox2.Visible = IsVisible
        ToolStripButton1.Visible = IsVisible
        ToolStripComboBox1.Visible = IsVisible
        SplitContainer4.Panel1Collapsed = Not IsVisible

        ComboBox9.Visible = IsVisible
        LblSerialPortBaud.Visible = IsVisible
        ToolStripButton4.Visible = IsVisible
        ToolStripButton5.Visible = IsVisible
        ToolStripButton6.Visible = IsVisible
        ToolStripLabel3.Visible = IsVisible
        ToolStripTextBox1.Visible = IsVisible

        ' Setting Parent to Nothing removes the tabs. Restoring them appends them to the end of
        ' TabControl1's tab order.
        If IsVisible Then
            TabPage1.Parent = TabControl1
            TabPage2.Parent = TabControl1
        Else
            TabPage1.Parent = Nothing
            TabPage2.Parent = Nothing


        End If


        ' Grid columns 0..6 always stay visible. Columns from index 7 on are shown or hidden with
        ' the administrator view.
        For ix As Integer = 0 To Grid_table.Cols - 1
            If ix > 6 Then
                Grid_table.Column(ix).Visible = IsVisible

            End If
        Next


    End Sub
End Class
