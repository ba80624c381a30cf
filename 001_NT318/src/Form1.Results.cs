/*
 * Holds the form's result-handling code: two HTTP POST helpers, a UI-thread reset of the start
 * button, and the pipeline that turns device replies into one stored record.
 * StoreTestDataInTheDatabase reads the shared flags IsStopTest, IsSetTimeFailed and
 * IsRtcTimeFailed and the step list SendNodes. It decodes each reply frame into a
 * column-name-to-text dictionary using the byte helpers at the bottom. It then hands that
 * dictionary to WriteToTable for the grid and inserts it into SQLite and MySQL. CreateResultTable
 * has to have made a table whose column names match those dictionary keys first. Setting
 * IsStopTest through delToolStripButton3 makes the store step return before anything is written.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using System.IO;
using System.Net;
using System.Text;
using System.Data;
using System.Data.Common;
using Microsoft.VisualBasic;

namespace NT318校时工具
{
    public partial class Form1 : Form
    {
        /// <summary>
        /// Sends data as a UTF-8 JSON body and returns the whole response body as text. Error
        /// statuses raise a WebException from GetResponse rather than returning a body, so callers
        /// see failures as exceptions.
        /// </summary>
        public static string PostData2(string url, string data)
        {
            // ServicePointManager settings are process-wide, so turning off the 100-Continue
            // handshake here also affects every later request in the program. The body is then
            // sent with the headers instead of waiting for a server go-ahead.
            ServicePointManager.Expect100Continue = false;
            HttpWebRequest request = (HttpWebRequest)HttpWebRequest.Create(url);
            request.Method = "POST";
            request.ContentType = "application/json";

            UTF8Encoding encoding = new UTF8Encoding();
            byte[] jsonstr = encoding.GetBytes(data);
            // The length is taken from the encoded bytes, not from the string, so multi-byte text
            // is counted correctly; one Chinese character becomes three UTF-8 bytes.
            request.ContentLength = jsonstr.Length;
            Stream newStream = request.GetRequestStream();
            newStream.Write(jsonstr, 0, jsonstr.Length);
            // The request stream has to be closed before GetResponse so that the body is complete
            // when the response is awaited.
            newStream.Close();

            var response = request.GetResponse();
            StreamReader reader = new StreamReader(response.GetResponseStream());
            string responseData = reader.ReadToEnd();
            // Closing the response frees the connection for reuse. The text has already been read
            // in full, so returning it afterwards is fine.
            response.Close();
            return responseData;
        }

        // POST请求
        public static string PostData(string url, string data)
        {
            // Same flow as PostData2 but declared as a form post. The data string is written
            // exactly as given, so callers must pass it already URL-encoded as key=value pairs.
            ServicePointManager.Expect100Continue = false;
            HttpWebRequest request = (HttpWebRequest)HttpWebRequest.Create(url);
            request.Method = "POST";
            request.ContentType = "application/x-www-form-urlencoded";

            UTF8Encoding encoding = new UTF8Encoding();
            byte[] jsonstr = encoding.GetBytes(data);
            request.ContentLength = jsonstr.Length;
            Stream newStream = request.GetRequestStream();
            newStream.Write(jsonstr, 0, jsonstr.Length);
            newStream.Close();

            var response = request.GetResponse();
            StreamReader reader = new StreamReader(response.GetResponseStream());
            string responseData = reader.ReadToEnd();
            response.Close();
            return responseData;
        }

        /// <summary>
        /// Signature used to re-enter delToolStripButton3 on the UI thread.
        /// </summary>
        public delegate void delegateToolStripButton3();


        /// <summary>
        /// Puts the start button back to its idle look and marks the run as stopped; it can be
        /// called from any thread.
        /// </summary>
        public void delToolStripButton3()
        {
            // Invoke is synchronous, so a worker thread calling this waits until the UI thread has
            // applied the changes and the flags.
            if (InvokeRequired)
            {
                // 将操作委托给主线程
                delegateToolStripButton3 method = new delegateToolStripButton3(delToolStripButton3);
                Invoke(method);
            }
            else
            {
                // 在主线程上安全地更新UI
                ToolStripButton3.Text = "开始校时";
                ToolStripButton3.ForeColor = Color.Black;
                // Clearing IsRunningTest and setting IsStopTest together leaves the run idle. With
                // IsStopTest set, StoreTestDataInTheDatabase returns its stop message without
                // writing a grid row or any database record.
                IsRunningTest = false;
                IsStopTest = true;
            }
        }

        /// <summary>
        /// Formats a byte as exactly two uppercase hex digits. For example, 0x07 gives "07" and
        /// 0xAB gives "AB". The RTC fields rely on this, because each byte's hex digits are printed
        /// directly as the decimal-looking date part.
        /// </summary>
        public string Hex2(byte b)
        {
            return b.ToString("X2");
        }

        /// <summary>
        /// Builds one result record from the replies of the test steps in SendNodes, shows it as
        /// a table row, then inserts it into SQLite and MySQL. It returns an empty string when
        /// everything succeeded, otherwise the last failure message. The record starts as a pass
        /// ("1"/成功), and any later failure overwrites 测试结果, 测试信息 and mssg, so the last failure
        /// written wins.
        /// </summary>
        public string StoreTestDataInTheDatabase()
        {
            // An empty message is the success signal returned to the caller; each failure branch
            // below replaces it.
            string mssg = string.Empty;
            int iRt = 0;
            // A stopped run produces no grid row and no database rows at all.
            if (IsStopTest)
            {
                mssg = "测试被停止！";
                return mssg;
            }
            Dictionary<string, string> dic = new Dictionary<string, string>();

            // Local time in a sortable text form, which fits the TEXT column for this key in the
            // SQLite table.
            dic.Add("测试时间", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
            dic.Add("测试结果", "1");
            dic.Add("测试信息", "成功");

            // The two flags are checked in order, so when both are set the RTC message is the one
            // kept in the record.
            if (IsSetTimeFailed)
            {
                dic["测试结果"] = "0";
                dic["测试信息"] = "失败：设置生产时间失败！";
                mssg = "失败：设置生产时间失败！";
                RefreshCaptureText(System.Drawing.Color.Red, "失败：设置生产时间失败！");
            }
            if (IsRtcTimeFailed)
            {
                dic["测试结果"] = "0";
                dic["测试信息"] = "失败：设备RTC时钟故障";
                mssg = "失败：设备RTC时钟故障";
                RefreshCaptureText(System.Drawing.Color.Red, "失败：设备RTC时钟故障");
            }
            byte[] buf;
            (string, SendNode) tupleNode;
            // A break inside the switch only leaves the switch, so this flag carries an unknown
            // sub-command out to the loop, which then stops.
            bool unknownParse = false;
            for (int i = 0; i < SendNodes.Count; i++)
            {
                tupleNode = SendNodes[i];
                // Delay steps carry no reply and are skipped.
                if (tupleNode.Item1.Equals("延时")) continue;

                // This step is read before the SendStatus check, so its reply is used whatever its
                // send state. The cast requires ApiReply to hold the Program that the key fetch stored.
                if (tupleNode.Item1.Equals("获取服务器key"))
                {
                    Program responseData = (Program)tupleNode.Item2.ApiReply;
                    // A fetch that got no reply fails the record.
                    if (responseData == null)
                    {
                        dic["测试结果"] = "0";
                        dic["测试信息"] = $"节点:{tupleNode.Item1} :执行失败！";
                        mssg = $"节点:{tupleNode.Item1} :执行失败！";
                        break;
                    }
                    // Add is outside the try block below, so a second key-fetch step in SendNodes
                    // would throw ArgumentException out of this method instead of failing the
                    // record.
                    dic.Add("服务器key", responseData.Response.SecretKey);
                    dic.Add("服务器ClientId", Convert.ToString(responseData.Response.ClientId));
                    continue;
                }
                // Only status 1 is parsed further. Any other status ends the loop in the else
                // branch, so the first unsent step stops the whole parse.
                if (tupleNode.Item2.SendStatus == 1)
                {
                    // Byte 3 of the sent frame selects the command group, and only group 0x02 is
                    // decoded. Sent steps in other groups pass through without adding anything to
                    // the record.
                    if (0x02 == tupleNode.Item2.SendData[3])    //查询设备参数信息
                    {
                        if (tupleNode.Item2.RecvStatus == 1)
                        {
                            // Only the first received frame of the step is decoded; any further
                            // frames in RecvDataList are ignored.
                            buf = tupleNode.Item2.RecvDataList[0];
                            // The reply must echo the request's group byte and sub-command byte. A
                            // mismatch counts as a bad reply and stops the loop.
                            if (tupleNode.Item2.SendData[3] == buf[3] && tupleNode.Item2.SendData[4] == buf[4])
                            {
                                try
                                {
                                    // Every decoder below indexes fixed offsets. A frame shorter
                                    // than the highest offset used throws
                                    // IndexOutOfRangeException, and a repeated Add of the same key
                                    // throws ArgumentException; the catch turns both into a failed
                                    // record.
                                    switch (buf[4])
                                    {
                                        case 0x01:
                                            // Each byte is printed as its hex digits, so a byte
                                            // 0x07 becomes "07". The year gets a literal "20"
                                            // prefix in front of its two digits.
                                            dic.Add("RTC时间", $"20{Hex2(buf[6])}-{Hex2(buf[7])}-{Hex2(buf[8])} {Hex2(buf[9])}:{Hex2(buf[10])}:{Hex2(buf[11])}");
                                            // Conversion.Hex does not pad, so a weekday byte 0x03
                                            // is stored as "3".
                                            dic.Add("RTC星期", $"{Conversion.Hex(buf[12])}");
                                            break;
                                        case 0x02:    //读取校时时间信息   不可以从stm32复制这段代码，上发根据校准算法上发的参数格式不一样
                                            // The first 0x02 reply stores the result byte as a
                                            // bare number. A later 0x02 reply in the same run
                                            // finds the key and rewrites it as number plus text,
                                            // for example "1_未校准". Result bytes other than 0, 1
                                            // and 2 leave the earlier value in place.
                                            if (dic.ContainsKey("校准结果"))
                                            {
                                                switch (buf[5])
                                                {
                                                    case 0x00:
                                                        dic["校准结果"] = $"{buf[5]}_OK";
                                                        break;
                                                    case 0x01:
                                                        dic["校准结果"] = $"{buf[5]}_未校准";
                                                        break;
                                                    case 0x02:
                                                        dic["校准结果"] = $"{buf[5]}_校验错误";
                                                        break;
                                                }
                                                // Each pair is little-endian, low byte first: bytes
                                                // 0x34, 0x12 give 0x1234 = 4660. The indexer is used
                                                // instead of Add so a repeated reply overwrites
                                                // values instead of throwing.
                                                dic["温度校准算法选择"] = CombineTwoBytesToDecimal(buf[6], buf[7]).ToString();
                                                dic["回差"] = CombineTwoBytesToDecimal(buf[8], buf[9]).ToString();
                                                dic["传感器极大值"] = CombineTwoBytesToDecimal(buf[10], buf[11]).ToString();
                                                dic["传感器极小值"] = CombineTwoBytesToDecimal(buf[12], buf[13]).ToString();

                                                dic["预热时间_分"] = CombineTwoBytesToDecimal(buf[14], buf[15]).ToString();
                                                dic["ADC_LEV_10"] = CombineTwoBytesToDecimal(buf[16], buf[17]).ToString();
                                                dic["ADC_LEV_0"] = CombineTwoBytesToDecimal(buf[18], buf[19]).ToString();
                                                dic["触发_消抖次数"] = CombineTwoBytesToDecimal(buf[20], buf[21]).ToString();
                                                dic["释放_消抖次数"] = CombineTwoBytesToDecimal(buf[22], buf[23]).ToString();

                                                dic["稳定阈值"] = CombineTwoBytesToDecimal(buf[24], buf[25]).ToString();
                                                dic["报警点提前量"] = CombineTwoBytesToDecimal(buf[26], buf[27]).ToString();
                                                dic["校准超时_秒"] = CombineTwoBytesToDecimal(buf[28], buf[29]).ToString();
                                                dic["IHIOT_心跳包上报间隔"] = CombineTwoBytesToDecimal(buf[30], buf[31]).ToString();
                                                dic["OSD显示模式"] = CombineTwoBytesToDecimal(buf[32], buf[33]).ToString();

                                                dic["检测故障最小值"] = CombineTwoBytesToDecimal(buf[34], buf[35]).ToString();
                                                dic["检测故障最大值"] = CombineTwoBytesToDecimal(buf[36], buf[37]).ToString();
                                                dic["校准最小值_LEV_0"] = CombineTwoBytesToDecimal(buf[38], buf[39]).ToString();
                                                dic["校准最大值_LEV_0"] = CombineTwoBytesToDecimal(buf[40], buf[41]).ToString();
                                                dic["校准最小值_LEV_10"] = CombineTwoBytesToDecimal(buf[42], buf[43]).ToString();

                                                dic["校准最大值_LEV_10"] = CombineTwoBytesToDecimal(buf[44], buf[45]).ToString();
                                                dic["校准最小值_差值"] = CombineTwoBytesToDecimal(buf[46], buf[47]).ToString();
                                                dic["校准最大值_差值"] = CombineTwoBytesToDecimal(buf[48], buf[49]).ToString();
                                                dic["自定义LEV_10_对应的ADC"] = CombineTwoBytesToDecimal(buf[50], buf[51]).ToString();
                                                dic["自定义LEV_0_对应的ADC"] = CombineTwoBytesToDecimal(buf[52], buf[53]).ToString();

                                                dic["泄露恢复正常_条件2"] = CombineTwoBytesToDecimal(buf[54], buf[55]).ToString();
                                                dic["泄露恢复正常_条件2消抖时间_分"] = CombineTwoBytesToDecimal(buf[56], buf[57]).ToString();
                                                // The arguments are passed in reverse, so byte 61 is
                                                // the most significant and bytes 58..61 form a
                                                // little-endian count of seconds. A reply shorter
                                                // than 62 bytes fails at this point.
                                                dic["设备生产时间"] = CombineFourBytesToLong(buf[61], buf[60], buf[59], buf[58]);  //秒
                                            }
                                            else
                                            {
                                                // The 0x02 reply carries the same 26 pair fields and
                                                // production-time field in both branches; only the
                                                // handling of the result byte differs.
                                                dic.Add("校准结果", $"{buf[5]}");
                                                dic["温度校准算法选择"] = CombineTwoBytesToDecimal(buf[6], buf[7]).ToString();
                                                dic["回差"] = CombineTwoBytesToDecimal(buf[8], buf[9]).ToString();
                                                dic["传感器极大值"] = CombineTwoBytesToDecimal(buf[10], buf[11]).ToString();
                                                dic["传感器极小值"] = CombineTwoBytesToDecimal(buf[12], buf[13]).ToString();

                                                dic["预热时间_分"] = CombineTwoBytesToDecimal(buf[14], buf[15]).ToString();
                                                dic["ADC_LEV_10"] = CombineTwoBytesToDecimal(buf[16], buf[17]).ToString();
                                                dic["ADC_LEV_0"] = CombineTwoBytesToDecimal(buf[18], buf[19]).ToString();
                                                dic["触发_消抖次数"] = CombineTwoBytesToDecimal(buf[20], buf[21]).ToString();
                                                dic["释放_消抖次数"] = CombineTwoBytesToDecimal(buf[22], buf[23]).ToString();

                                                dic["稳定阈值"] = CombineTwoBytesToDecimal(buf[24], buf[25]).ToString();
                                                dic["报警点提前量"] = CombineTwoBytesToDecimal(buf[26], buf[27]).ToString();
                                                dic["校准超时_秒"] = CombineTwoBytesToDecimal(buf[28], buf[29]).ToString();
                                                dic["IHIOT_心跳包上报间隔"] = CombineTwoBytesToDecimal(buf[30], buf[31]).ToString();
                                                dic["OSD显示模式"] = CombineTwoBytesToDecimal(buf[32], buf[33]).ToString();

                                                dic["检测故障最小值"] = CombineTwoBytesToDecimal(buf[34], buf[35]).ToString();
                                                dic["检测故障最大值"] = CombineTwoBytesToDecimal(buf[36], buf[37]).ToString();
                                                dic["校准最小值_LEV_0"] = CombineTwoBytesToDecimal(buf[38], buf[39]).ToString();
                                                dic["校准最大值_LEV_0"] = CombineTwoBytesToDecimal(buf[40], buf[41]).ToString();
                                                dic["校准最小值_LEV_10"] = CombineTwoBytesToDecimal(buf[42], buf[43]).ToString();

                                                dic["校准最大值_LEV_10"] = CombineTwoBytesToDecimal(buf[44], buf[45]).ToString();
                                                dic["校准最小值_差值"] = CombineTwoBytesToDecimal(buf[46], buf[47]).ToString();
                                                dic["校准最大值_差值"] = CombineTwoBytesToDecimal(buf[48], buf[49]).ToString();
                                                dic["自定义LEV_10_对应的ADC"] = CombineTwoBytesToDecimal(buf[50], buf[51]).ToString();
                                                dic["自定义LEV_0_对应的ADC"] = CombineTwoBytesToDecimal(buf[52], buf[53]).ToString();

                                                dic["泄露恢复正常_条件2"] = CombineTwoBytesToDecimal(buf[54], buf[55]).ToString();
                                                dic["泄露恢复正常_条件2消抖时间_分"] = CombineTwoBytesToDecimal(buf[56], buf[57]).ToString();
                                                dic["设备生产时间"] = CombineFourBytesToLong(buf[61], buf[60], buf[59], buf[58]);  //秒
                                            }
                                            break;
                                        case 0x03:
                                            dic.Add("软件版本号", $"{Conversion.Hex(buf[5])}");
                                            dic.Add("硬件版本号", $"{Conversion.Hex(buf[6])}");
                                            // IDs are unsigned little-endian pairs in the range
                                            // 0..65535. Versions use unpadded hex, so 0x0A prints
                                            // as "A".
                                            dic.Add("设备类型ID", CombineTwoBytesToDecimal(buf[7], buf[8]).ToString());
                                            dic.Add("厂牌ID", CombineTwoBytesToDecimal(buf[9], buf[10]).ToString());
                                            dic.Add("机型ID", CombineTwoBytesToDecimal(buf[11], buf[12]).ToString());
                                            string read_s = "";
                                            // Byte 13 gives how many UUID bytes follow. For
                                            // example, a value of 3 prints bytes 14, 15 and 16 as
                                            // "AB CD EF " with a trailing space; a value of 0
                                            // stores an empty string.
                                            int len = buf[13];  //打印长度
                                            for (int j = 1; j <= len; j++)
                                                read_s += $"{Hex2(buf[13 + j])} ";
                                            dic.Add("UUID", $"{read_s}");
                                            break;
                                        case 0x04:    //读取实时值
                                            // The pair is joined little-endian and then cast to
                                            // byte in checked mode. Any nonzero high byte (buf[6])
                                            // therefore throws OverflowException, which fails the
                                            // record.
                                            dic.Add("状态机", ReadTheStatus(checked((byte)CombineTwoBytesToDecimal(buf[5], buf[6]))));
                                            dic.Add("实时值", CombineTwoBytesToDecimal(buf[7], buf[8]).ToString());
                                            dic.Add("背景值", CombineTwoBytesToDecimal(buf[9], buf[10]).ToString());
                                            dic.Add("基底值", CombineTwoBytesToDecimal(buf[11], buf[12]).ToString());
                                            // The difference value is the one signed field here:
                                            // bytes 0xFE, 0xFF give -2 instead of 65534.
                                            dic.Add("差值", (CombineTwoBytesToShort(buf[13], buf[14]).ToString()));

                                            dic.Add("LEL百分比", CombineTwoBytesToDecimal(buf[15], buf[16]).ToString());
                                            dic.Add("稳定状态", CombineTwoBytesToDecimal(buf[17], buf[18]).ToString());
                                            // These two percentages pass the higher index first,
                                            // so byte 19 is the high byte. Bytes 0x01, 0x02 at 19
                                            // and 20 give 0x0102 = 258, not 513. Byte 19 is read
                                            // with the next pair in that order as well.
                                            dic.Add("基底值差值百分比1", CombineTwoBytesToDecimal(buf[20], buf[19]).ToString());
                                            dic.Add("基底值差值百分比2", CombineTwoBytesToDecimal(buf[22], buf[21]).ToString());

                                            dic.Add("温度", CombineTwoBytesToDecimal(buf[23], buf[24]).ToString());
                                            break;
                                        case 0x09:
                                            // Bytes 5..8 hold the client id little-endian. The
                                            // ContainsKey checks let a repeated 0x09 reply
                                            // overwrite the earlier values instead of throwing on
                                            // Add.
                                            byte[] array = Slice(buf, 5, 4);    //提取并赋值
                                            if (dic.ContainsKey("设备ClientId"))
                                                dic["设备ClientId"] = BytesLE4ToInt(array).ToString();
                                            else
                                            {
                                                dic.Add("设备ClientId", $"{BytesLE4ToInt(array)}");
                                            }

                                            // The key length is taken as the value of byte 1 minus
                                            // 10. For example, 26 gives 16 bytes starting at
                                            // offset 9. A length of zero or less, or one running
                                            // past the frame, makes Slice return an empty array,
                                            // so the key is stored as an empty string.
                                            array = Slice(buf, 9, buf[1] - 10);    //提取并赋值
                                            if (dic.ContainsKey("设备key"))
                                                dic["设备key"] = BytesToString(array);
                                            else
                                            {
                                                // With one argument, the call binds to the
                                                // BytesToString overload without the optional
                                                // encoding parameter, so the bytes are decoded as
                                                // UTF-8.
                                                dic.Add("设备key", $"{BytesToString(array)}");
                                            }
                                            break;
                                        default:
                                            dic["测试结果"] = "0";
                                            dic["测试信息"] = $"节点:{tupleNode.Item1} :接收数据未找到对应解析方式！";
                                            mssg = $"节点:{tupleNode.Item1} :接收数据未找到对应解析方式！";
                                            // Only marks the failure here. The loop is stopped by
                                            // the flag check after the try, because this break
                                            // only leaves the switch.
                                            unknownParse = true;
                                            break;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    dic["测试结果"] = "0";
                                    dic["测试信息"] = $"节点:{tupleNode.Item1} :接收数据异常！";
                                    mssg = $"节点:{tupleNode.Item1} :接收数据异常！";
                                    // This break is outside the switch, so it ends the loop over
                                    // SendNodes directly.
                                    break;
                                }
                                if (unknownParse) break;
                            }
                            else
                            {
                                dic["测试结果"] = "0";
                                dic["测试信息"] = $"节点:{tupleNode.Item1} :接收数据异常！";
                                mssg = $"节点:{tupleNode.Item1} :接收数据异常！";
                                break;
                            }
                        }
                        else
                        {
                            dic["测试结果"] = "0";
                            dic["测试信息"] = $"节点:{tupleNode.Item1} :接收失败！";
                            mssg = $"节点:{tupleNode.Item1} :接收失败！";
                            break;
                        }
                    }
                }
                else
                {
                    // Status 0 is reported as the device having no parameter data, whatever step
                    // it is. Status 2 names the step as a send failure. Any other value leaves the
                    // record unchanged but still stops the loop.
                    if (tupleNode.Item2.SendStatus == 0)
                    {
                        dic["测试结果"] = "0";
                        dic["测试信息"] = $"失败 :设备无校准参数信息！";
                        mssg = $"失败 :设备无校准参数信息！";
                    }
                    else if (tupleNode.Item2.SendStatus == 2)
                    {
                        dic["测试结果"] = "0";
                        dic["测试信息"] = $"节点:{tupleNode.Item1} :发送失败！";
                        mssg = $"节点:{tupleNode.Item1} :发送失败！";
                    }
                    break;
                }
            }
            // The row is shown before any database work, and failed records are shown and inserted
            // too, marked with result "0". WriteToTable runs synchronously on the UI thread.
            WriteToTable(dic);

            // The builder produces a "Data Source=..." string and quotes the path if it contains
            // characters that need it.
            DbConnectionStringBuilder builder = new DbConnectionStringBuilder();
            builder.Add("Data Source", $"{Sqlitedbpath}");
            string sqliteConn = builder.ToString();
            using (DbExecutor dbSqlite = new DbExecutor(DbExecutor.DbTypeEnum.Sqlite, sqliteConn))
            {
                try
                {
                    dbSqlite.Open();
                    // Both databases receive the same dictionary under SqliteTableName. Its keys
                    // must match the column names made in CreateResultTable.
                    iRt = dbSqlite.ExecuteNonQuery(dbSqlite.CmdHelper.Insert(SqliteTableName, dic));

                    // Zero affected rows is treated as a failed insert even when no exception was
                    // raised.
                    if (iRt == 0)
                        mssg = $"Sqlite入库失败！";
                    dbSqlite.Close();
                }
                catch (Exception ex)
                {
                    // A SQLite failure replaces any test failure message, so the caller then sees
                    // the storage error rather than the test reason, while the stored row still
                    // keeps the test reason.
                    mssg = $"Sqlite入库失败！{ex.Message}";
                }
                // Close is repeated after the try so that the connection is also closed when an
                // exception skipped the inner Close.
                dbSqlite.Close();
            }

            // MySQL is attempted even when SQLite failed. A MySQL success does not clear an
            // earlier message, but a MySQL failure replaces it, so the returned text is the last
            // failure in order.
            using (DbExecutor dbMysql = new DbExecutor(DbExecutor.DbTypeEnum.Mysql, DbConnString))
            {
                // --- 入库
                try
                {
                    dbMysql.Open();
                    // The MySQL table is addressed by the same SqliteTableName, so both databases
                    // need a table of that name with matching columns.
                    iRt = dbMysql.ExecuteNonQuery(dbMysql.CmdHelper.Insert(SqliteTableName, dic));

                    if (iRt == 0)
                        mssg = $"Mysql入库失败！";
                    dbMysql.Close();
                }
                catch (Exception ex)
                {
                    mssg = $"Mysql入库失败！{ex.Message}";
                }
                dbMysql.Close();
            }
            return mssg;
        }

        /// <summary>
        /// Decodes as UTF-8; null gives an empty string. This is the overload chosen for
        /// single-argument calls.
        /// </summary>
        public string BytesToString(byte[] buf)
        {
            if (buf == null) return "";
            return Encoding.UTF8.GetString(buf);
        }

        /// <summary>
        /// Copies length items starting at start. For example, Slice(buf, 5, 4) returns buf[5] to
        /// buf[8]. A null source gives null, while a negative start, a non-positive length or a
        /// range past the end gives an empty array rather than throwing.
        /// </summary>
        public T[] Slice<T>(T[] source, int start, int length)
        {
            if (source == null) return null;
            if (start < 0 || length <= 0 || (start + length) > source.Length) return new T[0];

            var result = new T[length];
            Array.Copy(source, start, result, 0, length);
            return result;
        }

        /// <summary>
        /// Reached when an encoding argument is given explicitly. Null or empty input gives an
        /// empty string, and a null encoding falls back to UTF-8.
        /// </summary>
        public string BytesToString(byte[] bytes, Encoding encoding = null)
        {
            if (bytes == null || bytes.Length == 0)
                return "";
            if (encoding == null) encoding = Encoding.UTF8; // 默认UTF-8
            return encoding.GetString(bytes);
        }

        /// <summary>
        /// Little-endian join of the first four bytes; extra bytes are ignored and fewer than four
        /// give 0. Bytes 01 00 00 00 give 1. A top byte of 0x80 or more sets the sign bit, so 00 00
        /// 00 80 gives int.MinValue.
        /// </summary>
        public int BytesLE4ToInt(byte[] buf)
        {
            if (buf == null || buf.Length < 4)
                return 0;
            return buf[0] | buf[1] << 8 | buf[2] << 16 | buf[3] << 24;
        }

        /// <summary>
        /// Creates the result table on first use and returns whether the statement ran; failures
        /// are shown in a message box as well as returned as false.
        /// </summary>
        public bool CreateResultTable()
        {
            DbConnectionStringBuilder connStrBuilder = new DbConnectionStringBuilder();
            connStrBuilder.Add("Data Source", $"{Sqlitedbpath}");
            string connectionString = connStrBuilder.ToString();

            // Makes sure the SQlitedb folder under ToolFolder exists before connecting. SQLite
            // creates a missing database file on open but not a missing folder.
            if (!Directory.Exists($"{ToolFolder}" + @"\SQlitedb\"))
                Directory.CreateDirectory($"{ToolFolder}" + @"\SQlitedb\");
            // IF NOT EXISTS makes repeat calls harmless, but it also leaves an existing table with
            // an older column set unchanged. Every backquoted column name must equal a dictionary
            // key built in StoreTestDataInTheDatabase for the insert to line up.
            string SQLstr = $@"CREATE TABLE IF NOT EXISTS {SqliteTableName} (
                                                                id INTEGER PRIMARY KEY AUTOINCREMENT,          -- 替代 BIGINT AUTO_INCREMENT
                                                                `测试时间` TEXT NOT NULL,                     -- DATETIME → TEXT (ISO-8601)
                                                                `测试结果` INTEGER NOT NULL,
                                                                `测试信息` TEXT NOT NULL,
                                                                `软件版本号` TEXT NOT NULL,
                                                                `硬件版本号` TEXT NOT NULL,
                                                                `设备类型ID` INTEGER NOT NULL,
                                                                `厂牌ID` INTEGER NOT NULL,
                                                                `机型ID` INTEGER NOT NULL,
                                                                `UUID` TEXT NOT NULL,
                                                                `设备key` TEXT NOT NULL,
                                                                `设备ClientId` INTEGER NOT NULL,
                                                                `服务器key` TEXT NOT NULL,
                                                                `服务器ClientId` INTEGER NOT NULL,
                                                                `状态机` TEXT NOT NULL,
                                                                `实时值` INTEGER NOT NULL,
                                                                `背景值` INTEGER NOT NULL,
                                                                `基底值` INTEGER NOT NULL,
                                                                `差值` INTEGER NOT NULL,
                                                                `LEL百分比` INTEGER NOT NULL,
                                                                `稳定状态` INTEGER NOT NULL,
                                                                `基底值差值百分比1` INTEGER NOT NULL,
                                                                `基底值差值百分比2` INTEGER NOT NULL,
                                                                `温度` INTEGER NOT NULL,
                                                                `校准结果` INTEGER NOT NULL,
                                                                `温度校准算法选择` INTEGER NOT NULL,
                                                                `回差` INTEGER NOT NULL,
                                                                `传感器极大值` INTEGER NOT NULL,
                                                                `传感器极小值` INTEGER NOT NULL,
                                                                `预热时间_分` INTEGER NOT NULL,
                                                                `ADC_LEV_10` INTEGER NOT NULL,
                                                                `ADC_LEV_0` INTEGER NOT NULL,
                                                                `触发_消抖次数` INTEGER NOT NULL,
                                                                `释放_消抖次数` INTEGER NOT NULL,
                                                                `稳定阈值` INTEGER NOT NULL,
                                                                `报警点提前量` INTEGER NOT NULL,
                                                                `校准超时_秒` INTEGER NOT NULL,
                                                                `IHIOT_心跳包上报间隔` INTEGER NOT NULL,
                                                                `OSD显示模式` INTEGER NOT NULL,
                                                                `检测故障最小值` INTEGER NOT NULL,
                                                                `检测故障最大值` INTEGER NOT NULL,
                                                                `校准最小值_LEV_0` INTEGER NOT NULL,
                                                                `校准最大值_LEV_0` INTEGER NOT NULL,
                                                                `校准最小值_LEV_10` INTEGER NOT NULL,
                                                                `校准最大值_LEV_10` INTEGER NOT NULL,
                                                                `校准最小值_差值` INTEGER NOT NULL,
                                                                `校准最大值_差值` INTEGER NOT NULL,
                                                                `自定义LEV_10_对应的ADC` INTEGER NOT NULL,
                                                                `自定义LEV_0_对应的ADC` INTEGER NOT NULL,
                                                                `泄露恢复正常_条件2` INTEGER NOT NULL,
                                                                `泄露恢复正常_条件2消抖时间_分` INTEGER NOT NULL,
                                                                `设备生产时间` TEXT NOT NULL,
                                                                `RTC时间` TEXT NOT NULL,
                                                                `RTC星期` INTEGER NOT NULL,
                                                                created_at TEXT DEFAULT (datetime('now'))
                                                            );";

            // Only the catch path assigns this; both paths inside the try return directly.
            Boolean ret;
            try
            {
                DataTable dt = null;
                using (var db = new DbExecutor(DbExecutor.DbTypeEnum.Sqlite, connectionString))
                {
                    db.Open();
                    dt = db.ExecuteDataTable(SQLstr, true);
                    db.Close();
                    // A null table from the executor counts as failure; any non-null table, even
                    // an empty one, counts as success.
                    if (Information.IsNothing(dt))
                    {
                        Interaction.MsgBox($"数据表创建失败！！！{"\r\n"}", MsgBoxStyle.OkOnly);
                        return false;
                    }
                    else
                    {
                        return true;
                    }
                }
            }
            catch (Exception ex)
            {
                Interaction.MsgBox($"数据表创建失败！！！{"\r\n"}原因:{"\r\n"}{ex.Message}", MsgBoxStyle.OkOnly);
                ret = false;
            }
            return ret;
        }

        /// <summary>
        /// Signature used by WriteToTable to re-enter itself on the UI thread with the same
        /// dictionary.
        /// </summary>
        public delegate void DelegateWriteToTable(Dictionary<string, string> dic);
        /// <summary>
        /// Appends one grid row and fills each cell whose column header text matches a dictionary
        /// key. Keys with no matching column are ignored, and columns with no matching key stay
        /// blank.
        /// </summary>
        private void WriteToTable(Dictionary<string, string> dic)
        {
            if (this.InvokeRequired)
            {
                DelegateWriteToTable method = new DelegateWriteToTable(WriteToTable);
                // Invoke blocks the calling thread until the row is added, so the grid is updated
                // before the database inserts start.
                this.Invoke(method, dic);
            }
            else
            {
                Grid_table.AddItem("", true);
                string colname = string.Empty;

                // Column 0 is skipped and row 0 is read as the header. The new row is the last
                // one, at Rows - 1.
                for (int i = 1; i < Grid_table.Cols; i++)
                {
                    colname = Grid_table.Cell(0, i).Text;
                    if (dic.ContainsKey(colname))
                        Grid_table.Cell(Grid_table.Rows - 1, i).Text = dic[colname];
                }
                // The indexer here needs the result key to be present, which
                // StoreTestDataInTheDatabase ensures by adding it before any parsing. Exactly "1"
                // colours the row green; any other value colours it red.
                if (dic["测试结果"] == "1")
                {
                    this.Grid_table.Range(Grid_table.Rows - 1, 1, Grid_table.Rows - 1, Grid_table.Cols - 1).ForeColor = System.Drawing.Color.Green;
                    this.Grid_table.Range(Grid_table.Rows - 1, 1, Grid_table.Rows - 1, Grid_table.Cols - 1).FontBold = true;
                }
                else
                {
                    this.Grid_table.Range(Grid_table.Rows - 1, 1, Grid_table.Rows - 1, Grid_table.Cols - 1).ForeColor = System.Drawing.Color.Red;
                    this.Grid_table.Range(Grid_table.Rows - 1, 1, Grid_table.Rows - 1, Grid_table.Cols - 1).FontBold = true;
                }
            }
        }

        /// <summary>
        /// Joins four bytes, most significant first, into seconds after the Unix epoch and formats
        /// the result as text. The epoch start is taken as a plain local DateTime with no time-zone
        /// conversion. The checked int product overflows when b1 is 0x80 or more, and the
        /// OverflowException then fails the caller's record.
        /// </summary>
        private string CombineFourBytesToLong(byte b1, byte b2, byte b3, byte b4)
        {
            long timestamp = checked(b1 * 256 * 256 * 256 + b2 * 256 * 256 + b3 * 256 + b4);
            DateTime dateTime = DateAndTime.DateSerial(1970, 1, 1);
            dateTime = dateTime.AddSeconds(timestamp);
            return dateTime.ToString("yyyy-MM-dd HH:mm:ss");
        }
        /// <summary>
        /// Joins b1 as the low byte and b2 as the high byte: 0x34, 0x12 give 4660. The result stays
        /// within 0..65535, so the checked arithmetic cannot overflow.
        /// </summary>
        private int CombineTwoBytesToDecimal(byte b1, byte b2)
        {
            return checked(b2 * 256 + b1);

        }

        /// <summary>
        /// Joins b1 as the low byte and b2 as the high byte into a signed 16-bit value. For
        /// example, 0xFE, 0xFF gives -2 and 0x01, 0x00 gives 1.
        /// </summary>
        private short CombineTwoBytesToShort(byte b1, byte b2)
        {
            short bytes = (short)b2;
            // The shift is done unchecked so a high byte of 0x80 or more wraps into a negative
            // short instead of throwing. The low byte of the result is then zero, so adding b1
            // below never overflows.
            bytes = unchecked((short)(bytes << 8));
            bytes = checked((short)(bytes + b1));
            return bytes;
        }

        /// <summary>
        /// Maps 0 to a success text and any other value to a failure text, each prefixed with the
        /// number, for example "3_校准失败".
        /// </summary>
        private string ReadTheCalibrationResult(byte Statebyte)
        {
            if (Statebyte == 0)
            {
                return $"0_校准成功";
            }
            else
                return $"{Statebyte}_校准失败";
        }
    }
}
