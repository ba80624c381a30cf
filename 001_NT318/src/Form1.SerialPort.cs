using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO.Ports;
using System.Threading;
using System.Windows.Forms;

namespace NT318校时工具
{
    public partial class Form1 : Form
    {
        /// <summary>
        /// The receive buffer holds one frame of at most 255 bytes, indexes 0..254.
        /// </summary>
        private byte[] _recvBuffer = new byte[255];
        private int _recvOffset;
        private DateTime _lastTime;
        private string[] _baudItems = { "4800", "9600", "14400", "19200", "38400", "56000", "57600", "115200", "256000", "512000", "600000", "750000" };
        public string DbConnString = "Server=db-host.example;Port=3307;Database=productionline_test;Uid=db_user;Pwd=YOUR_PASSWORD;charset=utf8;";

        private byte periodic_reporting_switch;
        public bool TextBox2check;
        public Dictionary<string, byte[]> CommandSetDic;
        /// <summary>
        /// A list of tuples rather than a dictionary: insertion order is kept and an alias may
        /// appear more than once.
        /// </summary>
        public List<(string, SendNode)> SendNodes;
        public Thread StartSendThread;
        /// <summary>
        /// The PC time that the last 设置RTC时间 frame carried.
        /// </summary>
        public DateTime RTC_Time;

        public bool IsCalibrated = false;
        public bool IsSetTimeFailed = false;
        public bool IsRtcTimeFailed = false;

        private bool g_Auto_Log_Query_Enable = false;
        private int g_Auto_Log_Query_Cnt = 0;
        private List<LOG_Data_List> Log_Data = new List<LOG_Data_List>();

        // NT318's own folder, so that its SQLite table (same name, other columns than NT530's)
        // and its saved tables stay apart from NT530's.
        public string ToolFolder = @"C:\NT318_Tool";

        public bool IsRunningTest = false;
        public bool IsStopTest = false;
        public string Sqlitedbpath = @"C:\NT318_Tool\SQlitedb\test.db";
        public string SqliteTableName = "calibrationtest";

        /// <summary>
        /// This is the allowed lag in seconds between PC time and device RTC time.
        /// </summary>
        public int MaxTimeDiff = 2;

        public Form1()
        {
            InitializeComponent();
        }

        private void Form1_Load(object sender, EventArgs e)
        {
            InitSerialPortBaud();
            Grid_Format_initial();

            CreateResultTable();
            InitGrid_table();
            InitLoadProcessTable(true);
            InitCommandSetDic();
        }

        private void Form1_FormClosed(object sender, FormClosedEventArgs e)
        {
            SaveCommandSetDic();
        }

        private string GetTableEnumName(TableEnum tableEnum)
        {
            return Enum.GetName(typeof(TableEnum), tableEnum);
        }

        private void InitSerialPortBaud()
        {
            ComboBox9.Items.Clear();
            ComboBox9.Items.AddRange(_baudItems);

            // The first baud rate (4800) is selected by default.
            if (ComboBox9.Items.Count > 1)
                ComboBox9.SelectedIndex = 0;
        }

        private void ComboBox8_DropDown(object sender, EventArgs e)
        {
            string[] sysPorts = IO.Ports.SerialPort.GetPortNames();
            Array.Sort(sysPorts);

            ComboBox8.Items.Clear();
            ComboBox8.Items.AddRange(sysPorts);
        }

        private void Button19_Click(object sender, EventArgs e)
        {
            if (string.IsNullOrWhiteSpace(ComboBox8.Text))
                Interaction.MsgBox("请先选择有效串口!");
            else if (string.IsNullOrWhiteSpace(ComboBox9.Text))
                Interaction.MsgBox("请先选择有效波特率!");
            else
                SerialPortCommSwitch(ComboBox8.Text, ComboBox9.Text);
        }

        private void SerialPortCommSwitch(string portName, string portBaud)
        {
            if (SerialPort.IsOpen)
            {
                SerialPort.Close();
                ShowPortState(false);
            }
            else
            {
                ConfigSerialPort(portName, portBaud);
                try
                {
                    SerialPort.Open();
                    ShowPortState(true);
                }
                catch (Exception ex)
                {
                    Interaction.MsgBox($"串口打开失败,原因:{ex.Message}");

                    // After a failed open, the port is closed and the controls are unlocked, so the
                    // user can pick another port.
                    SerialPort.Close();
                    ShowPortState(false);
                }
            }
        }

        /// <summary>
        /// The port and baud boxes are locked while the port is open.
        /// </summary>
        private void ShowPortState(bool open)
        {
            ComboBox8.Enabled = !open;
            ComboBox9.Enabled = !open;
            Button19.Text = open ? "关闭串口" : "打开串口";
            Button19.ForeColor = open ? Color.Red : Color.Green;
        }

        /// <summary>
        /// The port is set to 8 data bits, even parity, 1 stop bit.
        /// </summary>
        public void ConfigSerialPort(string portName, string portBaud)
        {
            SerialPort.PortName = portName;
            SerialPort.BaudRate = Conversions.ToInteger(portBaud);
            SerialPort.DataBits = 8;
            SerialPort.StopBits = StopBits.One;
            SerialPort.Parity = Parity.Even;
            SerialPort.RtsEnable = true;
            // The event fires on the first byte. The receive loop then collects the rest of the
            // frame.
            SerialPort.ReceivedBytesThreshold = 1;
        }

        /// <summary>
        /// Only the first dataLen bytes are sent and logged. It returns true if the write succeeded
        /// and false after a write error.
        /// </summary>
        private bool SendPortData(byte[] dataBuff, int dataLen)
        {
            try
            {
                SerialPort.Write(dataBuff, 0, dataLen);
                AppendTrafficLine("Com-TX:", Color.Green, ByteToString(dataBuff, dataLen));
            }
            catch (Exception ex)
            {
                Interaction.MsgBox($"串口发送错误！原因:{ex.Message}");
                AppendTipText($"串口发送错误！原因:{ex.Message}", Color.Red);
                return false;
            }
            return true;
        }

        /// <summary>
        /// One traffic-log line: direction, time, milliseconds since the last frame in either
        /// direction, and the bytes.
        /// </summary>
        private void AppendTrafficLine(string head, Color color, string dataString)
        {
            DateTime now = DateTime.Now;
            // The interval is padded to six characters so the log columns stay aligned.
            string intervalString = $"{Math.Round((now - _lastTime).TotalMilliseconds, 0)}".PadRight(6);
            _lastTime = now;

            AppendTipText(head, color);
            AppendTipText("(" + now.ToString("HH:mm:ss:fff") + "-", Color.Black);
            AppendTipText(intervalString, Color.BlueViolet);
            AppendTipText("):", Color.Black);
            AppendTipText(dataString + "\r\n", color);
        }

        private void SerialPort_DataReceived(object sender, SerialDataReceivedEventArgs e)
        {
            // Each DataReceived event starts a new frame at offset 0. The 10 ms sleep inside the
            // loop lets the rest of a frame arrive within the same event.
            _recvOffset = 0;
            try
            {
                do
                {
                    int available = SerialPort.BytesToRead;
                    if (available <= 0)
                        return;
                    // Once the frame fills the 255-byte buffer, only the bytes that fit are read and
                    // handled as one frame; the rest start the next one.
                    if (available + _recvOffset >= 255)
                    {
                        SerialPort.Read(_recvBuffer, _recvOffset, 255 - _recvOffset);
                        ReceiveFrame(255);
                        _recvOffset = 0;
                    }
                    else
                    {
                        SerialPort.Read(_recvBuffer, _recvOffset, available);
                        _recvOffset += available;
                    }
                    Thread.Sleep(10);
                }
                while (SerialPort.BytesToRead > 0);

                if (_recvOffset > 0)
                    ReceiveFrame(_recvOffset);
            }
            catch (Exception ex)
            {
                AppendTipText($"串口接收数据失败,原因:{ex.Message}", Color.Red);
            }
        }

        /// <summary>
        /// Logs the bytes received, then hands an AE frame to the run's nodes during a run, or a
        /// 03 01 log record to the log grid outside one. The run's parser gets the whole 255-byte
        /// buffer, so its fixed indexes such as 61 stay in range even for short replies.
        /// </summary>
        private void ReceiveFrame(int length)
        {
            AppendTrafficLine("Com-RX:", Color.Blue, ByteToString(_recvBuffer, length));
            if (_recvBuffer[0] != 0xAE)
                return;
            if (IsRunningTest)
                SendNodesParsing(_recvBuffer);
            else if (_recvBuffer[3] == 3 && _recvBuffer[4] == 1)
                Device_Log_Data_Parsing(Slice(_recvBuffer, 0, length));
        }

        /// <summary>
        /// This walks the nodes that were sent but not yet answered (SendStatus 1, RecvStatus 0). It
        /// hands the reply to each node whose command it matches.
        /// </summary>
        private void SendNodesParsing(byte[] databuff)
        {
            // Each node gets its own copy of the frame, because the next read overwrites _recvBuffer.
            byte[] buffinfo = (byte[])databuff.Clone();
            for (int i = 0; i < SendNodes.Count; i++)
            {
                SendNode stateinfo = SendNodes[i].Item2;
                if (stateinfo.SendStatus != 1 || stateinfo.RecvStatus != 0)
                    continue;

                if (databuff[3] == 0x02)
                {
                    // A query reply must match both the command class (byte 3) and the sub-command
                    // (byte 4) of the sent frame. Other classes match on byte 3 only.
                    if (databuff[3] != stateinfo.SendData[3] || databuff[4] != stateinfo.SendData[4])
                        continue;
                    stateinfo.RecvRefresh(buffinfo);
                    if (databuff[4] == 0x02)
                    {
                        // In a 02 02 reply, byte 5 = 0 sets IsCalibrated, and any other value clears it.
                        IsCalibrated = databuff[5] == 0;

                        // On the second-to-last node, the node before it must be an answered 01 08
                        // whose payload bytes 5..8 equal the production time at bytes 58..61 of
                        // this reply. A mismatch sets IsSetTimeFailed and ends the run.
                        if (i == SendNodes.Count - 2)
                        {
                            SendNode previousNode = SendNodes[i - 1].Item2;
                            if (previousNode.SendStatus == 1 && previousNode.RecvStatus == 1 && previousNode.SendData[3] == 1 && previousNode.SendData[4] == 8)
                            {
                                byte[] sent = previousNode.SendData;
                                byte[] str = stateinfo.RecvDataList[0];
                                IsSetTimeFailed = !CombineFourBytesToLong(sent[8], sent[7], sent[6], sent[5]).Equals(CombineFourBytesToLong(str[61], str[60], str[59], str[58]));
                                if (IsSetTimeFailed)
                                    IsRunningTest = false;
                            }
                        }
                    }
                    else if (databuff[4] == 0x01 && i == SendNodes.Count - 1)
                    {
                        // Bytes 6..11 hold year (after "20"), month, day, hour, minute and second in BCD.
                        DateTime deviceTime = DateTime.Parse($"20{Hex2(databuff[6])}-{Hex2(databuff[7])}-{Hex2(databuff[8])} {Hex2(databuff[9])}:{Hex2(databuff[10])}:{Hex2(databuff[11])}");
                        // PC time minus device time, in whole seconds, taken either way, so a device
                        // clock that runs ahead is flagged as one that runs behind.
                        long timeDiff = Math.Abs((long)Math.Round((DateTime.Now - deviceTime).TotalSeconds));
                        // A device time equal to RTC_Time down to the second also fails the run.
                        IsRtcTimeFailed = deviceTime.ToString("yyyy-MM-dd HH:mm:ss") == RTC_Time.ToString("yyyy-MM-dd HH:mm:ss") || timeDiff > MaxTimeDiff;
                        if (IsRtcTimeFailed)
                            IsRunningTest = false;
                    }
                }
                else if (databuff[3] == stateinfo.SendData[3])
                {
                    // A frame equal to the sent command over its length is the command's own echo,
                    // and the node is left waiting for the real reply.
                    if (ByteToString(buffinfo, stateinfo.SendData.Length) == ByteToString(stateinfo.SendData))
                        continue;
                    stateinfo.RecvRefresh(buffinfo);
                }
            }
        }

        /// <summary>
        /// A 03 01 reply: status at byte 5, then the 14-byte record 1A, sn, 0E, 0, time (4 bytes,
        /// high byte first), type, 4 data bytes, and a check byte that makes the 14 bytes add to
        /// 0xFF. The record goes into Grid1's row for the index in TextBox10.
        /// </summary>
        public void Device_Log_Data_Parsing(byte[] buff)
        {
            if (InvokeRequired)
            {
                Invoke(new Action<byte[]>(Device_Log_Data_Parsing), buff);
                return;
            }
            if (buff[5] != 0)
            {
                AppendTipText("读取日志失败\r\n", Color.Blue);
                return;
            }
            byte[] rec = Slice(buff, 6, 14);
            if (rec.Length < 14 || rec[0] != 0x1A || rec[2] != 14 || GetSumCheckMod(rec, 14) != 0)
                return;

            LOG_Data_List Log_Data_Lists = new LOG_Data_List();
            Log_Data_Lists.sn = rec[1];
            Log_Data_Lists.time = DateTimeOffset.FromUnixTimeSeconds(rec[4] << 24 | rec[5] << 16 | rec[6] << 8 | rec[7]).LocalDateTime;
            // For alarm, recovery and calibration records, bytes 9-10 and 11-12 are big-endian values.
            int val = rec[9] << 8 | rec[10];
            switch (rec[8])
            {
                case 1:
                    Log_Data_Lists.parsing = string.Format("浓度报警  {0}  {1}%   {2}℃", val, rec[12], rec[11]);
                    break;
                case 2:
                    Log_Data_Lists.parsing = string.Format("浓度恢复  {0}  {1}%  {2}℃", val, rec[12], rec[11]);
                    break;
                case 3:
                    Log_Data_Lists.parsing = string.Format("产品故障  {0}  {1}℃", rec[9], rec[11]);
                    break;
                case 4:
                    Log_Data_Lists.parsing = string.Format("产品故障恢复   {0}  {1}℃", rec[9], rec[11]);
                    break;
                case 5:
                    Log_Data_Lists.parsing = "产品上电 ";
                    break;
                case 6:
                    Log_Data_Lists.parsing = "产品断电 ";
                    break;
                case 7:
                    Log_Data_Lists.parsing = "传感器失效 ";
                    break;
                case 8:
                    Log_Data_Lists.parsing = string.Format("传感器校准  LEL_0:{0}  LEL_10:{1}", val, rec[11] << 8 | rec[12]);
                    break;
            }
            AppendTipText("LOG ：" + Log_Data_Lists.time + " " + Log_Data_Lists.parsing + "\r\n", Color.Blue);

            // Records count from 1 and slots from 0. A record read again replaces its own row;
            // otherwise it is appended.
            int sn = Conversions.ToInteger(TextBox10.Text) - 1;
            if (Log_Data.Count > sn)
            {
                Log_Data[sn] = Log_Data_Lists;
                Grid_Refresh_LOG_Data(Log_Data, sn + 1, Grid1);
            }
            else
            {
                Log_Data.Add(Log_Data_Lists);
                Grid_ADD_LOG_Data(Log_Data, Grid1);
            }
        }

        private void Button24_Click(object sender, EventArgs e)
        {
            RichTextBox1.Clear();
        }

        public void AppendTipText(string recordString, Color col)
        {
            // DataReceived and the run's thread are worker threads, so log text goes through
            // BeginInvoke, which does not wait for the UI thread: one that is closing the port
            // waits for DataReceived to return.
            if (RichTextBox1.InvokeRequired)
            {
                RichTextBox1.BeginInvoke(new Action(() => AppendTipText(recordString, col)));
                return;
            }
            // The log is cleared once it reaches 256 lines, which keeps the RichTextBox small.
            if (RichTextBox1.Lines.Length >= 256)
                RichTextBox1.Clear();

            int oldLen = RichTextBox1.TextLength;
            RichTextBox1.AppendText(recordString);
            // Only the text just appended is coloured, so earlier lines keep their colours.
            RichTextBox1.Select(oldLen, RichTextBox1.TextLength - oldLen);
            RichTextBox1.SelectionColor = col;
            RichTextBox1.ScrollToCaret();
        }

        public string ByteToString(byte[] databuff)
        {
            return ByteToString(databuff, databuff.Length);
        }

        /// <summary>
        /// The first dataLen bytes as " AE 08 ...", each byte two uppercase hex digits after a space.
        /// </summary>
        public string ByteToString(byte[] databuff, int dataLen)
        {
            string temp = string.Empty;
            for (int i = 0; i < dataLen; i++)
                temp += " " + databuff[i].ToString("X2");
            return temp;
        }

        /// <summary>
        /// The byte sum of the first dataLen bytes is kept modulo 256, and the result is 0xFF minus
        /// that sum. For example, 01 02 03 sums to 6 and gives 0xF9.
        /// </summary>
        public byte GetSumCheckMod(byte[] dataPacket, int dataLen)
        {
            int _sum = 0;
            for (int i = 0; i < dataLen; i++)
                _sum = (_sum + dataPacket[i]) & 0xFF;
            return (byte)(0xFF - _sum);
        }
    }
}
