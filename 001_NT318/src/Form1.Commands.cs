using FlexCell;
using Microsoft.VisualBasic;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace NT318校时工具
{
    public partial class Form1 : Form
    {
        /// <summary>
        /// Returns an empty string on success, otherwise the failure text.
        /// </summary>
        private string SendPortData1(string Name, SendNode node)
        {
            string errorText = string.Empty;
            try
            {
                byte[] send_hex = GetSendPortData1(Name);
                if (send_hex == null || send_hex.Length == 0)
                    errorText = $"节点:{Name} :发送数据为空！";
                node.SetSendData(send_hex);

                SerialPort.Write(node.SendData, 0, node.SendData.Length);
                node.ResendRefresh();
            }
            catch (Exception ex)
            {
                errorText = $"发送：【{Name}】失败！\r\n详情：\r\n{ex.Message}";
            }
            return errorText;
        }

        /// <summary>
        /// RTC and device-key frames are built at send time from the current state. Other names
        /// come from CommandSetDic. Unknown names and 设置生产时间 return null.
        /// </summary>
        private byte[] GetSendPortData1(string name)
        {
            if (name.Equals("设置RTC时间"))
                return GetSetRTCTime();
            if (name.Equals("设置生产时间"))
                return null;
            if (name.Equals("设置设备key"))
                return SetDeviceKey();
            if (CommandSetDic.ContainsKey(name))
                return CommandSetDic[name];
            return null;
        }

        /// <summary>
        /// The 13-byte 01 01 frame that sets the device clock to the PC clock, which is also kept in
        /// RTC_Time. Each field is sent as BCD: its decimal digits are read as hex, so minute 59
        /// gives 0x59. DayOfWeek counts Sunday as 0.
        /// </summary>
        public byte[] GetSetRTCTime()
        {
            byte[] txBuff = new byte[13];
            txBuff[0] = 0xAE;
            txBuff[1] = 13;
            txBuff[3] = 1;
            txBuff[4] = 1;

            RTC_Time = DateTime.Now;
            int[] fields = { RTC_Time.Year % 100, RTC_Time.Month, RTC_Time.Day, RTC_Time.Hour, RTC_Time.Minute, RTC_Time.Second, (int)RTC_Time.DayOfWeek };
            for (int i = 0; i < fields.Length; i++)
                txBuff[5 + i] = Convert.ToByte(fields[i].ToString(), 16);
            txBuff[12] = 0xEA;
            txBuff[2] = GetSumCheckMod(txBuff, 13);
            return txBuff;
        }

        /// <summary>
        /// The 01 09 frame from the most recent successful key fetch: AE, length, checksum, 01, 09,
        /// the client id as 4 little-endian bytes, the secret key's bytes, EA. Null without one.
        /// </summary>
        private byte[] SetDeviceKey()
        {
            for (int i = SendNodes.Count - 1; i >= 0; i--)
            {
                (string, SendNode) keyNode = SendNodes[i];
                if (!keyNode.Item1.Equals("获取服务器key") || keyNode.Item2.RecvStatus != 1)
                    continue;

                Program resModel = (Program)keyNode.Item2.ApiReply;
                List<byte> DataPackage = new List<byte> { 0xAE, 0, 0, 0x01, 0x09 };
                DataPackage.AddRange(BitConverter.GetBytes(resModel.Response.ClientId));
                DataPackage.AddRange(StringToBytes(resModel.Response.SecretKey));
                DataPackage.Add(0xEA);

                // The length is set before the checksum so that the checksum covers it. A frame
                // longer than 255 bytes throws here.
                DataPackage[1] = checked((byte)DataPackage.Count);
                byte[] frame = DataPackage.ToArray();
                frame[2] = GetSumCheckMod(frame, frame.Length);
                return frame;
            }
            return null;
        }

        private static readonly string[] StatusNames = { "上电启动", "预热", "正常监控", "检测到泄露", "报警", "故障", "寿命到期", "校准模式", "未校准", "220V电源断开", "自检模式", "无线配对模式" };

        /// <summary>
        /// This maps device state codes 0..B to labels, e.g. 2 gives "2_正常监控". Any other code
        /// returns null.
        /// </summary>
        private string ReadTheStatus(byte Statebyte)
        {
            if (Statebyte >= StatusNames.Length)
                return null;
            return $"{Conversion.Hex(Statebyte)}_{StatusNames[Statebyte]}";
        }

        private void ProcessTable_CellChange(object Sender, Grid.CellChangeEventArgs e)
        {
            if (e.Row == 0 || e.Col != 2)
                return;
            // Choosing an alias fills its command, as hex, into column 3. An unknown alias is refused;
            // a cleared cell is not.
            string alias = ProcessTable.Cell(e.Row, 2).Text.Trim();
            if (CommandSetDic.ContainsKey(alias))
                ProcessTable.Cell(e.Row, 3).Text = ByteArrayToHexString(CommandSetDic[alias]);
            else if (alias.Length > 0)
            {
                Interaction.MsgBox("命令别名不存在,请先添加别名和对应命令到命令集，再调用！！");
                ProcessTable.Cell(e.Row, 2).Text = "";
            }
        }

        /// <summary>
        /// Adds a row at the end, or inserts one before the active row.
        /// </summary>
        private void ToolStripButton5_Click(object sender, EventArgs e)
        {
            if (ProcessTable.ActiveCell.Row < 1)
                ProcessTable.AddItem("", true);
            else
                ProcessTable.InsertRow(ProcessTable.ActiveCell.Row, 1);
        }

        /// <summary>
        /// Deletes the active row, or the last row when no data row is active.
        /// </summary>
        private void ToolStripButton6_Click(object sender, EventArgs e)
        {
            if (ProcessTable.ActiveCell.Row < 1)
                ProcessTable.Row(ProcessTable.Rows - 1).Delete();
            else
                ProcessTable.Row(ProcessTable.ActiveCell.Row).Delete();
        }

        private void ToolStripButton4_Click(object sender, EventArgs e)
        {
            InitLoadProcessTable(false);
        }

        /// <summary>
        /// One log entry: the fields taken from the record and the parsed text.
        /// </summary>
        public class LOG_Data_List
        {
            public byte sn;
            public DateTime time;
            public string parsing;
        }

        /// <summary>
        /// The result grid's columns in order, each named after the key StoreTestDataInTheDatabase
        /// writes. InitGrid_table shows the first 50.
        /// </summary>
        public enum TableEnum
        {
            ID,
            测试时间,
            测试结果,
            测试信息,

            RTC时间,
            RTC星期,
            校准结果,

            温度校准算法选择,
            回差,
            传感器极大值,
            传感器极小值,
            预热时间_分,
            ADC_LEV_10,
            ADC_LEV_0,
            触发_消抖次数,
            释放_消抖次数,
            稳定阈值,
            报警点提前量,
            校准超时_秒,
            IHIOT_心跳包上报间隔,
            OSD显示模式,
            检测故障最小值,
            检测故障最大值,
            校准最小值_LEV_0,
            校准最大值_LEV_0,
            校准最小值_LEV_10,
            校准最大值_LEV_10,
            校准最小值_差值,
            校准最大值_差值,
            自定义LEV_10_对应的ADC,
            自定义LEV_0_对应的ADC,
            泄露恢复正常_条件2,
            泄露恢复正常_条件2消抖时间_分,
            设备生产时间,

            软件版本号,
            硬件版本号,
            设备类型ID,
            厂牌ID,
            机型ID,
            UUID,

            状态机,
            实时值,
            背景值,
            基底值,
            差值,
            LEL百分比,
            稳定状态,
            基底值差值百分比1,
            基底值差值百分比2,
            温度,

            服务器key,
            服务器ClientId,
            设备key,
            设备ClientId
        }

        public delegate void delegateRefreshCaptureText(Color Textcolor, string Textstr);
    }
}
