/*
 * Drives Form1 end to end and in parts: the one-key run against a Device opened in the form, the
 * IoT key fetch, the storing of replies into Grid_table, SQLite and MariaDB, the reply checks in
 * SendNodesParsing, and what closing saves and the next start restores. Frames are built as hex
 * text by Frame and read back by Bytes. The same text both fills the form's command table and is
 * searched for in the traffic log. Each test opens its own form and closes it in a finally block,
 * whatever the outcome.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using MySql.Data.MySqlClient;
using NT318校时工具;
using Xunit;

namespace NT318.Tests
{
    /// <summary>
    /// The one-key calibration (开始校时) against the device stand-in with NT318's reply
    /// layouts, the rules that store and check its replies, and the state saved on closing.
    /// </summary>
    public class CalibrationTests
    {
        /// <summary>An AE frame as hex text: AE, length, the sum that makes all bytes add to FF, body, EA.</summary>
        private static string Frame(params byte[] body)
        {
            // The check byte starts at zero so that the sum below covers every other byte; the
            // length counts the body plus AE, length, check and EA.
            var f = new List<byte> { 0xAE, (byte)(body.Length + 4), 0 };
            f.AddRange(body);
            f.Add(0xEA);
            // Subtraction binds tighter than &, so this is (0xFF - sum) & 0xFF, which brings the
            // total to FF modulo 256. For body 02 03 00 00: AE+08+02+03+EA is 421, 255-421 masked
            // is 0x5A, and 421+0x5A is 0x1FF.
            f[2] = (byte)(0xFF - f.Sum(b => b) & 0xFF);
            // Single spaces match the split in Bytes and, with a leading space added, the text
            // ByteToString writes to the log.
            return string.Join(" ", f.Select(b => b.ToString("X2")));
        }

        /// <summary>The bytes of hex text, padded with zeros to size (the receive buffer holds 255).</summary>
        private static byte[] Bytes(string hex, int size = 0)
        {
            // Each token is read as one hex byte, so a double or trailing space gives an empty
            // token and throws.
            var b = hex.Split(' ').Select(x => Convert.ToByte(x, 16)).ToList();
            // Math.Max keeps the pad from going negative, so a size of 0, or one below the frame's
            // length, adds nothing and never truncates.
            b.AddRange(new byte[Math.Max(size - b.Count, 0)]);
            return b.ToArray();
        }

        /// <summary>
        /// Only these four aliases are entered by BuildTable; 读取未知's sub-command 05 is the one the
        /// no-answer test sends three times.
        /// </summary>
        private static readonly Dictionary<string, string> Commands = new Dictionary<string, string> {
            { "读取软件版本号", Frame(2, 3, 0, 0) }, { "读取实时值", Frame(2, 4, 0, 0) }, { "读取参数", Frame(2, 2, 0, 0) }, { "读取未知", Frame(2, 5, 0, 0) } };

        /// <summary>As a user: adds the aliases with their commands, then a row per alias, checked, with the alias picked.</summary>
        private static void BuildTable(Form1 f, params string[] aliases)
        {
            // One alias and its frame text per ToolStripButton1 press; the closing test shows the
            // entry then sits in CommandSetDic as bytes.
            foreach (var pair in Commands)
            {
                Ui.Run(() =>
                {
                    f.T_CommandAlias.Text = pair.Key;
                    f.ToolStripTextBox2.Text = pair.Value;
                });
                Ui.Press(f.ToolStripButton1);
            }
            // One ToolStripButton5 press per alias, one new ProcessTable row each.
            foreach (var a in aliases)
                Ui.Press(f.ToolStripButton5);
            // Rows count from 1 because row 0 is the header; clicking column 1 checks the row
            // before the alias of the same index is picked.
            for (int row = 1; row <= aliases.Length; row++)
            {
                Ui.ClickCell(f.ProcessTable, row, 1);
                Ui.PickCombo(f, row, aliases[row - 1]);
            }
        }

        /// <summary>Presses 开始校时 and waits until the button reads 开始校时 again.</summary>
        private static void RunTable(Form1 f)
        {
            Ui.Press(f.ToolStripButton3);
            // The text returning to 开始校时 marks the end of the run, pass or fail; the assertion
            // fails if that does not happen within the wait.
            Assert.True(Ui.WaitFor(() => f.ToolStripButton3.Text == "开始校时", 30));
        }

        /// <summary>The last row of Grid_table by column name.</summary>
        private static Dictionary<string, string> LastRow(Form1 f) =>
            Ui.Run(() => Enumerable.Range(1, 49).ToDictionary(c => f.Grid_table.Cell(0, c).Text, c => f.Grid_table.Cell(f.Grid_table.Rows - 1, c).Text));

        /// <summary>
        /// The store paints the whole last row, columns 1 to 49, green for a pass and red for a
        /// failure.
        /// </summary>
        private static bool LastRowIs(Form1 f, Color color) =>
            Ui.Run(() => f.Grid_table.Range(f.Grid_table.Rows - 1, 1, f.Grid_table.Rows - 1, 49).ForeColor == color);

        /// <summary>
        /// The column name is the assertion message, so a mismatch names the column.
        /// </summary>
        private static void AssertSameRow(Dictionary<string, string> grid, DataRow db)
        {
            foreach (var pair in grid)
                Assert.True(pair.Value == Convert.ToString(db[pair.Key]), pair.Key);
        }

        [Fact]
        public void Run_OfTheCheckedRows_EndsInAGreenRowInGridSqliteAndMariaDb()
        {
            // A fresh 24-digit UUID, 12 bytes, so the MariaDB query by UUID is expected to return
            // a single row.
            var uuid = Guid.NewGuid().ToString("N").Substring(0, 24).ToUpper();
            // The twelve steps in run order: the device key is read before and after 设置设备key, and
            // 读取RTC时间 comes last, so the parser's RTC check applies to it.
            string[] run = { "读取软件版本号", "开启上报", "获取服务器key", "读取设备key", "设置设备key", "读取设备key", "设置RTC时间", "延时", "读取实时值", "关闭上报", "读取参数", "读取RTC时间" };
            var f = Ui.StartForm();
            try
            {
                using (var d = new Device($"--uuid {uuid}"))
                {
                    d.OpenIn(f);
                    BuildTable(f, run.Concat(new[] { "读取未知" }).ToArray());
                    Ui.ClickCell(f.ProcessTable, run.Length + 1, 1);   // unchecked again: not sent
                    RunTable(f);
                }
                // Two rows means the header plus exactly one result row for the run.
                Assert.Equal(("成功", 2), Ui.Run(() => (f.Label38.Text, f.Grid_table.Rows)));
                Assert.True(LastRowIs(f, Color.Green));
                var row = LastRow(f);
                Assert.Equal(("1", "成功"), (row["测试结果"], row["测试信息"]));
                // The stored RTC time must lie within the ten seconds before this check.
                Assert.InRange(DateTime.Parse(row["RTC时间"]), DateTime.Now.AddSeconds(-10), DateTime.Now);
                // NT318's 02 02 layout: 26 fields from byte 6, the production time at bytes 58..61
                // (made 45 days ago at 09:00 by the stand-in, stored as UTC).
                var produced = DateTime.Now.AddDays(-45).Date.AddHours(9).ToUniversalTime().ToString("yyyy-MM-dd HH:mm:ss");
                Assert.Equal(new[] { "0", "1", "50", "4000", "60", "1000", "15", "120", produced },
                             new[] { row["校准结果"], row["温度校准算法选择"], row["回差"], row["传感器极大值"], row["IHIOT_心跳包上报间隔"],
                                     row["自定义LEV_0_对应的ADC"], row["泄露恢复正常_条件2"], row["泄露恢复正常_条件2消抖时间_分"], row["设备生产时间"] });
                // The UUID column holds each byte's two hex digits followed by a space, so 24
                // digits become 12 pairs with a trailing space.
                Assert.Equal(new[] { "12", "318", string.Concat(Enumerable.Range(0, 12).Select(i => uuid.Substring(2 * i, 2) + " ")) },
                             new[] { row["软件版本号"], row["设备类型ID"], row["UUID"] });
                // Either state-machine value passes.
                Assert.Matches("^[12]_(预热|正常监控)$", row["状态机"]);

                // Single fails unless SQLite holds exactly the one row this run stored.
                var sqlite = StartTests.SqliteTable("SELECT * FROM calibrationtest").Rows.Cast<DataRow>().Single();
                AssertSameRow(row, sqlite);
                // The second 读取设备key, after 设置设备key, replaced the first one's empty key.
                var api = Form1.API_AllocationBarCode(uuid, 318, 1).Response;
                // A second fetch for the same UUID returns the same allocation, as the KeyFetch
                // test checks, so both the server and the device columns must hold its key and
                // client id.
                Assert.Equal(new[] { api.SecretKey, api.SecretKey, api.ClientId.ToString(), api.ClientId.ToString() },
                             new[] { "服务器key", "设备key", "服务器ClientId", "设备ClientId" }.Select(c => Convert.ToString(sqlite[c])));
                using (var db = new MySqlConnection(f.DbConnString))
                {
                    db.Open();
                    var cmd = new MySqlCommand("SELECT * FROM calibrationtest WHERE UUID = @uuid", db);
                    // The UUID is matched in the spaced form the grid shows.
                    cmd.Parameters.AddWithValue("@uuid", row["UUID"]);
                    var table = new DataTable();
                    table.Load(cmd.ExecuteReader());
                    AssertSameRow(row, table.Rows.Cast<DataRow>().Single());
                }
            }
            finally
            {
                Ui.Close(f);
            }
        }

        /// <summary>获取服务器key three times in one session: each fetch gets its reply.</summary>
        [Fact]
        public void KeyFetch_ThreeInARow_EachAnswered()
        {
            // A full 32-digit UUID, fetched three times in a row on a worker task.
            var uuid = Guid.NewGuid().ToString("N").ToUpper();
            var fetches = Task.Run(() => Enumerable.Range(1, 3).Select(i => Form1.API_AllocationBarCode(uuid, 318, 1).Response.ClientId).ToArray());
            // Wait returns false after 20000 ms, failing the test instead of hanging it.
            Assert.True(fetches.Wait(20000));
            // One distinct value means every fetch returned the same ClientId for the UUID.
            Assert.Single(fetches.Result.Distinct());
        }

        [Fact]
        public void Run_OfACommandTheDeviceNeverAnswers_SendsItThreeTimesAndEndsInARedRow()
        {
            var f = Ui.StartForm();
            try
            {
                using (var d = new Device())
                {
                    d.OpenIn(f);
                    BuildTable(f, "读取软件版本号", "读取未知", "读取RTC时间");
                    RunTable(f);
                }
                // The run stops at 读取未知, so the third node, 读取RTC时间, keeps SendStatus 0 and is
                // never sent.
                Assert.Equal(("失败", 0), Ui.Run(() => (f.Label38.Text, f.SendNodes[2].Item2.SendStatus)));
                // Splitting the log on the frame's text with its leading space counts its TX
                // lines: three sends, NeedResend's limit before the node is marked failed.
                Assert.Equal(3, Ui.Run(() => f.RichTextBox1.Text).Split(new[] { " " + Frame(2, 5, 0, 0) }, StringSplitOptions.None).Length - 1);
                Assert.True(LastRowIs(f, Color.Red));
                // The version read before the failure still reaches the red row, so a failed run
                // keeps what it had already parsed.
                Assert.Equal(("0", "节点:读取未知 :发送失败！", "12"), (LastRow(f)["测试结果"], LastRow(f)["测试信息"], LastRow(f)["软件版本号"]));
            }
            finally
            {
                Ui.Close(f);
            }
        }

        [Fact]
        public void Run_OfAKeyFetchWithNoVersionRead_EndsInARedRow()
        {
            var f = Ui.StartForm();
            try
            {
                using (var d = new Device())
                {
                    d.OpenIn(f);
                    BuildTable(f, "获取服务器key", "读取RTC时间");
                    RunTable(f);
                }
                Assert.Equal("失败", Ui.Run(() => f.Label38.Text));
                Assert.True(LastRowIs(f, Color.Red));
                // The failure is charged to the fetch node as 执行失败, not as a send failure.
                Assert.Equal(("0", "节点:获取服务器key :执行失败！"), (LastRow(f)["测试结果"], LastRow(f)["测试信息"]));
            }
            finally
            {
                Ui.Close(f);
            }
        }

        [Fact]
        public void Stop_AndAnEmptyTable_StoreNothing()
        {
            var f = Ui.StartForm();
            try
            {
                using (var d = new Device())
                {
                    d.OpenIn(f);
                    BuildTable(f, "读取软件版本号", "延时", "读取RTC时间");
                    Ui.Press(f.ToolStripButton3);
                    Assert.True(Ui.WaitFor(() => f.SendNodes[1].Item2.SendCount == 1, 5));   // in 延时
                    // A second press during the run stops it, and the button reads 开始校时 at once.
                    Ui.Press(f.ToolStripButton3);
                    Assert.Equal("开始校时", Ui.Run(() => f.ToolStripButton3.Text));
                    // The run's thread must end within 5000 ms of the stop.
                    Assert.True(f.StartSendThread.Join(5000));
                    // A stopped run stores no result row: Grid_table keeps only its header, and
                    // the third node was never sent.
                    Assert.Equal(("失败", 0, 1), Ui.Run(() => (f.Label38.Text, f.SendNodes[2].Item2.SendStatus, f.Grid_table.Rows)));
                    // 重置流程 leaves no rows: the run is refused.
                    Ui.Press(f.ToolStripButton4);
                    var before = f.StartSendThread;
                    Ui.Press(f.ToolStripButton3);
                    Assert.Equal("命令列表为空！！！", Ui.Run(() => f.Label38.Text));
                    // The same thread object after the refused press shows that no new run was
                    // started.
                    Assert.Same(before, f.StartSendThread);
                }
                // Neither the stopped run nor the refused one wrote to SQLite.
                Assert.Equal(0, StartTests.SqliteTable("SELECT * FROM calibrationtest").Rows.Count);
            }
            finally
            {
                Ui.Close(f);
            }
        }

        /// <summary>A node that was sent with the frame given and got the replies given.</summary>
        private static SendNode Sent(string frameHex, params string[] replies)
        {
            var n = new SendNode();
            // SetSendData then ResendRefresh leaves the node sent once and unanswered (SendStatus
            // 1, SendCount 1, RecvStatus 0); each reply then sets RecvStatus 1 and joins
            // RecvDataList.
            n.SetSendData(Bytes(frameHex));
            n.ResendRefresh();
            foreach (var r in replies)
                n.RecvRefresh(Bytes(r));
            return n;
        }

        [Fact]
        public void Store_FailsTheRowOnRepliesItCannotRead_AndSqliteRefusesARowWithEmptyColumns()
        {
            var f = Ui.StartForm();
            try
            {
                // Each case is the alias, the sent frame, its one reply and the expected 测试信息: a
                // 02 05 reply has no parser, a 02 04 reply to a 02 03 read is flagged as abnormal,
                // and a well-formed 02 01 reply passes.
                foreach (var c in new[] {
                    new[] { "读取未知", Frame(2, 5, 0, 0), Frame(2, 5, 0), "节点:读取未知 :接收数据未找到对应解析方式！" },
                    new[] { "读取软件版本号", Frame(2, 3, 0, 0), Frame(2, 4, 0), "节点:读取软件版本号 :接收数据异常！" },
                    new[] { "读取RTC时间", Frame(2, 1, 0, 0), Frame(2, 1, 0, 0x26, 0x12, 0x16, 0x10, 0x20, 0x30, 3), "成功" } })
                {
                    var result = Ui.Run(() =>
                    {
                        // SendNodes is replaced by the one node before each store, so earlier
                        // cases leave no nodes behind.
                        f.SendNodes.Clear();
                        f.SendNodes.Add((c[0], Sent(c[1], c[2])));
                        return f.StoreTestDataInTheDatabase();
                    });
                    // The grid shows the row with its node's result; SQLite's NOT NULL columns left
                    // empty refuse it, and that message is the one returned.
                    Assert.Equal(c[3], LastRow(f)["测试信息"]);
                    Assert.StartsWith("Sqlite入库失败！", result);
                    Assert.Contains("NOT NULL", result);
                }
                // The last case's RTC column is its reply's BCD bytes 6..11 read as decimal
                // digits.
                Assert.Equal("2026-12-16 10:20:30", LastRow(f)["RTC时间"]);
                // No case got past SQLite's refusal, so the table stays empty.
                Assert.Equal(0, StartTests.SqliteTable("SELECT * FROM calibrationtest").Rows.Count);
            }
            finally
            {
                Ui.Close(f);
            }
        }

        /// <summary>The seconds of a production time, 2024-05-01 00:00:00.</summary>
        private static readonly int Produced = (int)(new DateTime(2024, 5, 1) - new DateTime(1970, 1, 1)).TotalSeconds;

        /// <summary>NT318's 02 02 reply: status 0, 26 fields, then a production time at bytes 58..61.</summary>
        private static string ParamsReply(int production)
        {
            // Body bytes 2, 2 and 0 land at frame bytes 3, 4 and 5: class, sub-command and a
            // status of 0, which sets IsCalibrated.
            var body = new List<byte> { 2, 2, 0 };
            for (int i = 1; i <= 26; i++)
                body.AddRange(new byte[] { (byte)i, 0 });
            // On a little-endian machine BitConverter puts the low byte first, so bytes 58..61 run
            // low to high, the order the parser recombines with byte 61 highest.
            body.AddRange(BitConverter.GetBytes(production));
            return Frame(body.ToArray());
        }

        private static string RtcReply(DateTime t)
        {
            // The two decimal digits are read as hex, so 45 becomes 0x45, the BCD form the parser
            // turns back with Hex2.
            Func<int, byte> bcd = v => Convert.ToByte(v.ToString("00"), 16);
            // Year without century, then month through second at frame bytes 6..11; the weekday
            // after them is not read by the parser.
            return Frame(2, 1, 0, bcd(t.Year % 100), bcd(t.Month), bcd(t.Day), bcd(t.Hour), bcd(t.Minute), bcd(t.Second), (byte)t.DayOfWeek);
        }

        [Fact]
        public void Parsing_FailsTheRunOnAnotherProductionTime_OrAnRtcThatIsOffOrStoodStill()
        {
            var f = Ui.StartForm();
            try
            {
                // Padded to 255 bytes like the receive buffer, since the parser reads fixed
                // indexes up to 61.
                Action<string> parse = hex => Ui.CallPrivate(f, "SendNodesParsing", Bytes(hex, 255));
                // 01 08 with the production seconds at frame bytes 5..8, which the parser compares
                // with bytes 58..61 of the 02 02 reply.
                var write = Frame(new byte[] { 1, 8 }.Concat(BitConverter.GetBytes(Produced)).ToArray());
                // An equal production time passes; one 3600 s later sets IsSetTimeFailed and ends
                // the run.
                foreach (var (production, failed) in new[] { (Produced, false), (Produced + 3600, true) })
                {
                    Ui.Run(() =>
                    {
                        f.SendNodes.Clear();
                        // 读取参数 is second-to-last of three nodes, so its reply triggers the check
                        // against the 01 08 node before it; the unsent last node is skipped.
                        f.SendNodes.AddRange(new[] { ("写生产时间", Sent(write)), ("读取参数", Sent(Frame(2, 2, 0, 0))), ("读取RTC时间", new SendNode()) });
                        f.IsRunningTest = true;
                    });
                    parse(write);   // the command's own echo is not its answer
                    Assert.Equal(0, f.SendNodes[0].Item2.RecvStatus);
                    // A 01 08 reply that differs from the sent frame answers the first node, which
                    // the check requires to be answered.
                    parse(Frame(1, 8, 0));
                    parse(ParamsReply(production));
                    Assert.Equal((1, 1, failed, !failed), (f.SendNodes[0].Item2.RecvStatus, f.SendNodes[1].Item2.RecvStatus, f.IsSetTimeFailed, f.IsRunningTest));
                }

                // The last node's RTC reply: set 3 s ago and running, the very second of its
                // setting, or 5 s behind or ahead of the PC (more than MaxTimeDiff, 2 s).
                var now = DateTime.Now;
                foreach (var (rtc, setAt, failed) in new[] { (now, now.AddSeconds(-3), false), (now, now, true), (now.AddSeconds(-5), now.AddSeconds(-8), true), (now.AddSeconds(5), now.AddSeconds(2), true) })
                {
                    Ui.Run(() =>
                    {
                        f.SendNodes.Clear();
                        f.SendNodes.Add(("读取RTC时间", Sent(Frame(2, 1, 0, 0))));
                        f.RTC_Time = setAt;
                        f.IsRunningTest = true;
                    });
                    // The device time has no milliseconds, so the first case's difference rounds
                    // to 0 or 1 s, within MaxTimeDiff.
                    parse(RtcReply(rtc));
                    Assert.Equal((failed, !failed), (f.IsRtcTimeFailed, f.IsRunningTest));
                }
            }
            finally
            {
                Ui.Close(f);
            }
        }

        [Fact]
        public void Close_SavesTheTablesUnderItsOwnFolder_AndTheNextStartRestoresThem()
        {
            Form1 f = Ui.StartForm(), g = null;
            try
            {
                BuildTable(f, "读取软件版本号", "延时");
                // One second back, because the log file's name has whole seconds only.
                var closing = DateTime.Now.AddSeconds(-1);
                Ui.Close(f);
                // Single requires exactly one .flx file in the log folder under ToolFolder.
                var log = Directory.GetFiles("C:/NT318_Tool/Log", "*.flx").Single();
                Assert.InRange(DateTime.ParseExact(Path.GetFileNameWithoutExtension(log), "yyyyMMddHHmmss", null), closing, DateTime.Now);
                Ui.Run(() =>
                {
                    var saved = new FlexCell.Grid();
                    saved.OpenFile(log);
                    // With no run, the saved Grid_table has its 50 columns and only the header
                    // row; column 4 is RTC时间.
                    Assert.Equal((50, 1, "RTC时间"), (saved.Cols, saved.Rows, saved.Cell(0, 4).Text));
                });

                g = Ui.StartForm(false);
                Ui.Run(() =>
                {
                    // The restored ProcessTable has the header and both rows, the second still
                    // checked and holding 延时.
                    Assert.Equal((3, "1", "延时", "02"), (g.ProcessTable.Rows, g.ProcessTable.Cell(2, 1).Text, g.ProcessTable.Cell(2, 2).Text, g.ProcessTable.Cell(2, 3).Text));
                    // The command frames entered as text come back as bytes in CommandSetDic.
                    Assert.Equal(Bytes(Frame(2, 3, 0, 0)), g.CommandSetDic["读取软件版本号"]);
                    Assert.True(g.CommandSetDic.ContainsKey("设置设备key"));
                });
            }
            finally
            {
                // g is null if the second start never happened; only a form not yet disposed is
                // closed.
                foreach (var x in new[] { f, g })
                    if (x != null && !x.IsDisposed)
                        Ui.Close(x);
            }
        }
    }
}
