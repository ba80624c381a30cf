/*
 * Runs Form1 against a Device process on its own serial link and checks what the user's actions
 * send and what the form shows. Each device action is judged from the traffic log in RichTextBox1.
 * DoAndWait clears the log, performs the action on the UI thread and polls for up to five seconds
 * for a regex, so a pattern must match a Com-TX or Com-RX line in spaced hex. WithDevice starts
 * the device before the form and disposes of it only after the form is closed. It opens the port
 * unless a test asks otherwise.
 */
using System;
using System.Linq;
using System.IO.Ports;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using NT318校时工具;
using Xunit;

namespace NT318.Tests
{
    /// <summary>The port, the device commands and the log records, with the device stand-in.</summary>
    public class DeviceTests
    {
        /// <summary>
        /// Reads the log on the UI thread, which owns the RichTextBox.
        /// </summary>
        private static string Txt(Form1 f) => Ui.Run(() => f.RichTextBox1.Text);

        /// <summary>Clears the traffic log, does the user's action and waits for a log line that matches.</summary>
        private static bool DoAndWait(Form1 f, Action act, string pattern)
        {
            Ui.Run(() => f.RichTextBox1.Clear());
            Ui.Run(act);
            return Ui.WaitFor(() => Regex.IsMatch(f.RichTextBox1.Text, pattern), 5);
        }

        /// <summary>The TX line of a frame sent and the RX line of the device's reply.</summary>
        private static string Sent(string hex) => "Com-TX:[^\n]*: AE " + hex;
        /// <summary>
        /// [^\n]* keeps a match inside one log line, so the prefix and the frame bytes must share a
        /// line; a ".." in the hex then matches any one byte.
        /// </summary>
        private static string Reply(string hex) => "Com-RX:[^\n]*: AE " + hex;

        /// <summary>
        /// With open false the port stays closed so the test can open it itself. The IsOpen check
        /// fails before body runs if opening did or did not happen as asked.
        /// </summary>
        private static void WithDevice(Action<Form1, Device> body, bool open = true)
        {
            using (var d = new Device())
            {
                var f = Ui.StartForm();
                try
                {
                    if (open) d.OpenIn(f);
                    Assert.Equal(open, Ui.Run(() => f.SerialPort.IsOpen));
                    body(f, d);
                }
                finally
                {
                    Ui.Close(f);
                }
            }
        }

        /// <summary>
        /// Whether ComboBox8 lists the port is only checked after the protected OnDropDown has been
        /// raised through reflection, as a user's drop-down would raise it. Opening must use 8 data
        /// bits, even parity, one stop bit and the chosen 9600 baud, and it must disable both
        /// combos. A second press of Button19 closes the port and enables them again.
        /// </summary>
        [Fact]
        public void PortListed_OpenedAt8E1AndChosenBaud_Closed()
        {
            WithDevice((f, d) =>
            {
                var onDropDown = typeof(ComboBox).GetMethod("OnDropDown", BindingFlags.Instance | BindingFlags.NonPublic);
                Ui.Run(() =>
                {
                    onDropDown.Invoke(f.ComboBox8, new object[] { EventArgs.Empty });
                    Assert.Contains(d.Port, f.ComboBox8.Items.Cast<string>());
                    f.ComboBox8.SelectedItem = d.Port;
                    f.ComboBox9.SelectedItem = "9600";
                });
                Ui.Press(f.Button19);
                Ui.Run(() =>
                {
                    Assert.Equal(("关闭串口", false, false), (f.Button19.Text, f.ComboBox8.Enabled, f.ComboBox9.Enabled));
                    var p = f.SerialPort;
                    Assert.Equal((true, d.Port, 9600, 8, Parity.Even, StopBits.One), (p.IsOpen, p.PortName, p.BaudRate, p.DataBits, p.Parity, p.StopBits));
                });
                Ui.Press(f.Button19);
                Assert.Equal(("打开串口", true, true, false), Ui.Run(() => (f.Button19.Text, f.ComboBox8.Enabled, f.ComboBox9.Enabled, f.SerialPort.IsOpen)));
            }, open: false);
        }

        /// <summary>
        /// Each reply is awaited first. The sent frame is then looked for in the same log, which
        /// DoAndWait cleared just before the action. Setting Checked on CheckBox3 and CheckBox4
        /// sends frames just as the button clicks do.
        /// </summary>
        [Fact]
        public void EachCommandIsSentAndItsReplyLogged()
        {
            WithDevice((f, d) =>
            {
                Assert.True(DoAndWait(f, () => f.Button3.PerformClick(), Reply("0E .. 02 01 00 ")));
                Assert.Matches(Sent("08 5C 02 01 00 00 EA"), Txt(f));
                // NT318's settings reply: status, 26 fields and the production time make 63 bytes.
                Assert.True(DoAndWait(f, () => f.Button1.PerformClick(), Reply("3F .. 02 02 00 ")));
                Assert.Matches(Sent("08 5B 02 02 00 00 EA"), Txt(f));
                Assert.True(DoAndWait(f, () => f.CheckBox3.Checked = true, Reply("07 .. 01 06 00 EA")));
                Assert.Matches(Sent("08 .. 01 06 FF 00 EA"), Txt(f));
                Assert.True(DoAndWait(f, () => f.CheckBox4.Checked = true, Reply("07 .. 01 05 00 EA")));
                Assert.Matches(Sent("08 .. 01 05 01 00 EA"), Txt(f));
                Assert.True(DoAndWait(f, () => f.Button7.PerformClick(), Reply("07 .. 01 07 00 EA")));
                Assert.Matches(Sent("08 .. 01 07 01 00 EA"), Txt(f));

                // After this press the device answers with F0 F0 F0 F0 lines rather than an AE
                // frame, and Button2's text changes. The second press sends the other frame and
                // restores the text.
                Assert.True(DoAndWait(f, () => f.Button2.PerformClick(), "Com-RX:[^\n]*: F0 F0 F0 F0 "));
                Assert.Matches(Sent("08 59 01 04 01 00 EA"), Txt(f));
                Assert.Equal("关闭上报", Ui.Run(() => f.Button2.Text));
                Assert.True(DoAndWait(f, () => f.Button2.PerformClick(), Reply("07 .. 01 04 00 EA")));
                Assert.Matches(Sent("08 5A 01 04 00 00 EA"), Txt(f));
                Assert.Equal("开启上报", Ui.Run(() => f.Button2.Text));
            });
        }

        /// <summary>
        /// Button5 asks for one record, and its text reaches column 3 of row 1 later, so the test
        /// polls for it. Button6 then walks the records with Timer1 up to the number in TextBox9.
        /// </summary>
        [Fact]
        public void RecordsFillGrid1OneByOne_AndTheWalkReadsThemAllAndStops()
        {
            WithDevice((f, d) =>
            {
                Func<int, string> content = row => Ui.Run(() => f.Grid1.Cell(row, 3).Text);
                Assert.True(DoAndWait(f, () => f.Button5.PerformClick(), Sent("08 .. 03 01 00 01 EA")));
                Assert.True(Ui.WaitFor(() => content(1) != "", 5));
                Assert.Equal("传感器校准  LEL_0:1000  LEL_10:2200", content(1));
                // The device's records were made 45 days ago, from 09:00 on its production day.
                Assert.Contains(DateTime.Now.AddDays(-45).ToString("yyyy") + " 09:10:00", Ui.Run(() => f.Grid1.Cell(1, 2).Text));

                // With 3 as the last number, rows 1 to 3 fill, row 4 stays empty, and TextBox10
                // shows 3 when the walk stops.
                Ui.Run(() => f.TextBox9.Text = "3");
                Ui.Press(f.Button6);
                Assert.Equal("停止查询", Ui.Run(() => f.Button6.Text));
                Assert.True(Ui.WaitFor(() => content(3) != "", 5));
                // The walk ends by itself: within three seconds of record 3 showing, the caption
                // returns and Timer1 is off.
                Assert.True(Ui.WaitFor(() => f.Button6.Text == "一键查询" && !f.Timer1.Enabled, 3));
                // Record 1 read again replaced its own row; the walk stopped after record 3.
                Assert.Equal(new[] { "1", "2", "3", "" }, Enumerable.Range(1, 4).Select(r => Ui.Run(() => f.Grid1.Cell(r, 1).Text)));
                Assert.Equal(new[] { "传感器校准  LEL_0:1000  LEL_10:2200", "产品上电 ", "浓度报警  1850  12%   24℃" }, Enumerable.Range(1, 3).Select(content));
                Assert.Equal("3", Ui.Run(() => f.TextBox10.Text));

                // A blank last number reads as 0: the walk asks for record 1 and stops.
                Ui.Run(() => f.TextBox9.Text = "");
                Ui.Press(f.Button6);
                Assert.True(Ui.WaitFor(() => f.Button6.Text == "一键查询" && !f.Timer1.Enabled, 3));
                Assert.Equal("1", Ui.Run(() => f.TextBox10.Text));
            });
        }
    }
}
