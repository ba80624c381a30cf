/*
 * Builds fixed 8-byte command frames for a serial device from buttons and checkboxes, and keeps a
 * list of command aliases mapped to byte frames that the user edits and picks in ProcessTable.
 * InitLoadProcessTable has to run before InitCommandSetDic, because the command list is read back
 * as JSON from the tag of ProcessTable's cell (0,0), which SaveCommandSetDic writes before it
 * saves the table file. Pressing 开始校时 copies the checked rows into SendNodes and starts
 * StartSendThreadRunning, which runs them one by one in the background, reports to the UI through
 * Invoke and stores results at the end. Timer1 drives repeated server log requests through
 * Button5.
 */
using FlexCell;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;

namespace NT318校时工具
{
    public partial class Form1 : Form
    {
        /// <summary>
        /// Sends a local-module function 0x04 frame. The button label names the action of the next
        /// click, so once reporting is turned on it reads 关闭上报 in red.
        /// </summary>
        private void Button2_Click(object sender, EventArgs e) //切换上报开关
        { 
          
          // Each frame here is built in a 21-byte buffer, but only the first 8 bytes are
          // checksummed and passed to SendPortData.
          byte[] bytes = new byte[21];

                // The switch is flipped before sending, so the frame carries the new state. The
                // button only changes once SendPortData reports success; a failed send flips it back.
                if (this.periodic_reporting_switch == 1)
                    this.periodic_reporting_switch = 0;
                else
                    this.periodic_reporting_switch = 1;
                    
                 // All short frames in this file share this layout: head 0xAE, length 8, checksum
                 // in byte 2, module type, function, parameter in bytes 5 and 6, and tail 0xEA.
                 bytes[0] = 0xAE;//包头
                 bytes[1] = 0x08;//包长度
                 bytes[2] = 0;  //校验和
                 bytes[3] = 1;  //模块类型 1---表示本地模块
                 bytes[4] = 0x04; //本地模块功能 0x04 周期上报，盗入侵报警，盗开启/关闭， 布防/撤防
                 bytes[5] = periodic_reporting_switch; //周期上报开关 0x01---开启；0x00---关闭
                 bytes[6] = 0;   //长帧时，数据区1分段 2分段 。。。。
                 bytes[7] = 0xEA; //包尾
            
              // GetSumCheckMod runs over all 8 bytes while byte 2 still holds 0, so the checksum
              // is taken with a zero in its own slot. The result then replaces that zero.
              bytes[2] = GetSumCheckMod(bytes, 8);
              if (SendPortData(bytes, 8))
              {
                 // The label is changed only after SendPortData returns true, so a failed send
                 // leaves the old text and color in place.
                 if (this.periodic_reporting_switch == 1) 
                    {
                        this.Button2.Text = "关闭上报";
                        this.Button2.ForeColor = System.Drawing.Color.Red;     
                    }
                 else
                    {
                        this.Button2.Text = "开启上报";
                        this.Button2.ForeColor = System.Drawing.Color.Black;     
                    }
              }
              else
                  this.periodic_reporting_switch = (byte)(1 - this.periodic_reporting_switch);
        }
        
        /// <summary>
        /// Sends a remote-module frame (type 2, function 0x01) with zero parameters. The result of
        /// SendPortData is ignored.
        /// </summary>
        private void Button3_Click(object sender, EventArgs e)    //发送模块属性
        {
          byte[] bytes =new byte[21];

             bytes[0] = 0xAE;//包头
             bytes[1] = 0x08;//包长度
             bytes[2] = 0;  //校验和
             bytes[3] = 2;  //模块类型 2---表示远程模块
             bytes[4] = 1;  //远程模块功能 0x01模块属性
             bytes[5] = 0; //周期上报开关 0x01---开启；0x00---关闭
             bytes[6] = 0;   //长帧时，数据区1分段 2分段 。。。。
             bytes[7] = 0xEA; //包尾

              bytes[2] = GetSumCheckMod(bytes, 8);
              SendPortData(bytes, 8);
        }
        
        /// <summary>
        /// Builds the same frame as Button3_Click except that the function byte is 0x02. As there,
        /// a failed send leaves no trace in this handler.
        /// </summary>
        private void Button1_Click(object sender, EventArgs e)    //查询模块属性
        {
         
          byte[] bytes = new byte[21];

                 bytes[0] = 0xAE;//包头
                 bytes[1] = 0x08;//包长度
                 bytes[2] = 0;  //校验和
                 bytes[3] = 2;  //模块类型 2---表示远程模块
                 bytes[4] = 2; //远程模块功能 0x02模块属性
                 bytes[5] = 0; //周期上报开关 0x01---开启；0x00---关闭
                 bytes[6] = 0;   //长帧时，数据区1分段 2分段 。。。。
                 bytes[7] = 0xEA; //包尾
                 
             bytes[2] = GetSumCheckMod(bytes, 8);
             SendPortData(bytes, 8);
        }
        
        /// <summary>
        /// Runs on every change of CheckBox3.Checked, including changes made from code. Checked
        /// sends 0xFF in byte 5 under local function 0x06, and unchecked sends 0x00.
        /// </summary>
        private void CheckBox3_CheckedChanged(object sender, EventArgs e) //框架隔离开关
        {
           byte[] bytes = new byte[21];
                 bytes[0] = 0xAE;//包头
                 bytes[1] = 0x08;//包长度
                 bytes[2] = 0;  //校验和
                 bytes[3] = 1;  //模块类型 1---表示本地模块
                 bytes[4] = 0x06; //0x06--框架帧命令隔离开关

                 if(CheckBox3.Checked == true)
                    bytes[5] = 0xff;
                 else
                    bytes[5] = 0x00;
                    
                 bytes[6] = 0;   //长帧时，数据区1分段 2分段 。。。。
                 bytes[7] = 0xEA; //包尾
                  
             bytes[2] = GetSumCheckMod(bytes, 8);
             SendPortData(bytes, 8);         
        }
        
        /// <summary>
        /// Works like CheckBox3_CheckedChanged but uses function 0x05, and "on" is 0x01 here
        /// instead of 0xFF.
        /// </summary>
        private void CheckBox4_CheckedChanged(object sender, EventArgs e) //三防功能开关
        {

           byte[] bytes = new byte[21];
                 bytes[0] = 0xAE;//包头
                 bytes[1] = 0x08;//包长度
                 bytes[2] = 0;  //校验和
                 bytes[3] = 1;  //模块类型 1---表示本地模块
                 bytes[4] = 0x05; //0x05—三防功能开关命令（仅在N218A、N318A生效）

                 if(CheckBox4.Checked == true)
                    bytes[5] = 0x01;
                 else
                    bytes[5] = 0x00;
                    
                 bytes[6] = 0;   //长帧时，数据区1分段 2分段 。。。。
                 bytes[7] = 0xEA; //包尾
                  
             bytes[2] = GetSumCheckMod(bytes, 8);
             SendPortData(bytes, 8);

        }

        /// <summary>
        /// Sends local function 0x07 with parameter 0x01 on each click. Nothing here waits for a
        /// result.
        /// </summary>
        private void Button7_Click(object sender, EventArgs e)   //立即测量
        {
          byte[] bytes =new byte[21];
             bytes[0] = 0xAE;//包头
             bytes[1] = 0x08;//包长度
             bytes[2] = 0;  //校验和
             bytes[3] = 1;//模块类型 1---表示本地模块
             bytes[4] = 0x07; //0x07—立即测量
             bytes[5] = 0x01;
             bytes[6] = 0;   //长帧时，数据区1分段 2分段 。。。。
             bytes[7] = 0xEA; //包尾
             
             bytes[2] = GetSumCheckMod(bytes, 8);
             SendPortData(bytes, 8);

        }
        
        /// <summary>
        /// Requests one server log entry (module type 3, function 0x01) whose number comes from
        /// TextBox10. Timer1_Tick also calls this through PerformClick after it writes the next
        /// number into that box.
        /// </summary>
        private void Button5_Click(object sender, EventArgs e) //读取服务器日志
        {
          byte[] bytes = new byte[21];
                // Val reads an empty or non-numeric TextBox10 as 0. BitConverter
                // gives little-endian bytes on Windows, so byteArray[0] is the low byte.
                byte[] byteArray =  BitConverter.GetBytes(Conversions.ToInteger(Conversion.Val(this.TextBox10.Text)));

             bytes[0] = 0xAE;//包头
             bytes[1] = 0x08;//包长度
             bytes[2] = 0;  //校验和
             bytes[3] = 3;  //模块类型 3---表示服务器日志
             bytes[4] = 1;//0x01----请求日志
             // The log number goes into the frame high byte first. For TextBox10 = 300 (0x012C),
             // byte 5 is 0x01 and byte 6 is 0x2C. For values above 65535 only the two low bytes
             // are sent.
             bytes[5] = byteArray[1];//日志序号
             bytes[6] = byteArray[0];
             bytes[7] = 0xEA; //包尾
              
              bytes[2] = GetSumCheckMod(bytes, 8);
              SendPortData(bytes, 8);
        }
        
        /// <summary>
        /// Starts or stops the automatic log walk. Starting sets TextBox10 to 0 and clears the tick
        /// counter, so the first request that Timer1_Tick sends is for log 1.
        /// </summary>
        private void Button6_Click(object sender, EventArgs e)                      // 一键查询LOG
        { 
            if (g_Auto_Log_Query_Enable == false)
            {
                this.Timer1.Interval = 10;
                this.Timer1.Enabled = true;
                
                this.g_Auto_Log_Query_Cnt = 0;
                this.g_Auto_Log_Query_Enable = true;
                
                this.TextBox10.Text ="0";
                this.Button6.ForeColor = System.Drawing.Color.Red;
                this.Button6.Text = "停止查询";
                
            }
            else
            {
                // Stopping disables Timer1 and clears both the flag and the counter, so a later
                // start begins with a fresh ten-tick wait.
                this.Timer1.Interval = 10;
                this.Timer1.Enabled = false;
                
                this.g_Auto_Log_Query_Cnt = 0;
                this.g_Auto_Log_Query_Enable = false;
                
                this.Button6.ForeColor = System.Drawing.Color.Black;
                this.Button6.Text = "一键查询";

            }
        }
        
        /// <summary>
        /// Each tick adds one to the counter, and only every tenth tick sends a request. With the
        /// 10 ms interval, requests are therefore spaced about ten intervals apart.
        /// </summary>
        private void Timer1_Tick(object sender, EventArgs e)
        {
            this.g_Auto_Log_Query_Cnt++; 
            if(this.g_Auto_Log_Query_Cnt >= 10)  //读取服务器日志
            {
                  this.g_Auto_Log_Query_Cnt = 0;
                  // Val reads an empty or non-numeric box as 0, so a blank max stops after log 1.
                  int start = Conversions.ToInteger(Conversion.Val(this.TextBox10.Text));
                  int max = Conversions.ToInteger(Conversion.Val(this.TextBox9.Text));                 
                  if(this.SerialPort.IsOpen==true)
                  {
                      // The number is raised before the send, and TextBox10 is written first
                      // because Button5_Click reads the log number from that box. For example,
                      // TextBox9 = 3 sends logs 1, 2 and 3 on successive rounds, and the third
                      // round shuts the walk down because start has reached max.
                      start++;
                      this.TextBox10.Text = Conversions.ToString(start);
                       Button5.PerformClick();
                       
                       if (start >= max)
                        {
                            this.Timer1.Interval = 10;
                            this.Timer1.Enabled = false;

                            this.g_Auto_Log_Query_Cnt = 0;
                            this.g_Auto_Log_Query_Enable = false;

                            this.Button6.ForeColor = System.Drawing.Color.Black;
                            this.Button6.Text = "一键查询";
                        }
                  }
                  else
                    {
                        // A closed port ends the walk the same way as the stop branch of
                        // Button6_Click, then tells the user to open the port.
                        this.Timer1.Interval = 10;
                        this.Timer1.Enabled = false;

                        this.g_Auto_Log_Query_Cnt = 0;
                        this.g_Auto_Log_Query_Enable = false;

                        this.Button6.ForeColor = System.Drawing.Color.Black;
                        this.Button6.Text = "一键查询";

                       Interaction.MsgBox("请打开串口！");
                    }
            }

        }
        
        /// <summary>
        /// Sets up Grid1 for log entries as a header row plus five empty rows with three text
        /// columns. AutoRedraw is off while the settings change and back on before a single
        /// Refresh, so the grid repaints once.
        /// </summary>
        private void Grid_Format_initial()
        {
            Grid tgrid = this.Grid1;

            tgrid.AutoRedraw = false;

            tgrid.Rows = 6;
            tgrid.Cols = 4;

            tgrid.DefaultFont = new Font("Tahoma", 8F);
            tgrid.ExtendLastCol = true;

            tgrid.BackColor1 = Color.FromArgb(231, 235, 247);
            tgrid.GridColor = Color.FromArgb(148, 190, 231);

            tgrid.Cell(0, 1).Text = " 序号 ";
            tgrid.Cell(0, 2).Text = "             时间            ";
            tgrid.Cell(0, 3).Text = "内容";

            tgrid.Column(1).CellType = CellTypeEnum.TextBox;
            tgrid.Column(2).CellType = CellTypeEnum.TextBox;
            tgrid.Column(3).CellType = CellTypeEnum.TextBox;

            tgrid.Column(1).AutoFit();
            tgrid.Column(2).AutoFit();
            tgrid.Column(3).AutoFit();

            tgrid.Column(1).Alignment = AlignmentEnum.CellCenterBottom;
            tgrid.Column(2).Alignment = AlignmentEnum.CellCenterBottom;
            tgrid.Column(3).Alignment = AlignmentEnum.CellCenterBottom;

            tgrid.SelectionMode = SelectionModeEnum.ByRow;
            tgrid.DisplayRowNumber = true;

            tgrid.AutoRedraw = true;
            tgrid.Refresh();
        }

        //data_list 数据集合、show_grid 展示的数据表格
        public void Grid_ADD_LOG_Data(List<LOG_Data_List> data_list, Grid show_grid)
        {
            // Row 0 is the header, so the k-th entry (counting from 1) lands on grid row k. The
            // grid grows by one row only when the list outgrows the data rows: with the initial 6
            // rows, entries 1 to 5 fit and entry 6 triggers AddItem.
            if (data_list.Count > show_grid.Rows - 1)
                show_grid.AddItem(" ", true);
            // i is the 0-based index of the newest entry, and only that entry is written. The
            // method therefore has to be called after each Add, or the entries in between never
            // reach the grid.
            int i = data_list.Count - 1;
            show_grid.Cell(data_list.Count, 1).Text = Conversions.ToString(data_list[i].sn);
            show_grid.Cell(data_list.Count, 2).Text = Conversions.ToString(data_list[i].time);
            show_grid.Cell(data_list.Count, 3).Text = data_list[i].parsing;
        }

        //data_list 数据集合、show_grid 展示的数据表格
        public void Grid_Refresh_LOG_Data(List<LOG_Data_List> data_list, int row, Grid show_grid)
        {
            // Rewrites grid row row from data_list[row - 1]. row must be at least 1 and no larger
            // than the list count, and the grid grows by at most one row per call.
            if (row > show_grid.Rows - 1)
                show_grid.AddItem(" ", true);

            int i = row - 1;
            show_grid.Cell(row, 1).Text = Conversions.ToString(data_list[i].sn);
            show_grid.Cell(row, 2).Text = Conversions.ToString(data_list[i].time);
            show_grid.Cell(row, 3).Text = data_list[i].parsing;
        }


        //校验输入的文本
        private void ToolStripTextBox2_TextChanged(object sender, EventArgs e)
        {
            // The flag starts true, and it becomes false for blank text, an odd number of hex
            // digits (HexStringToByteArray reads them in pairs) or if any character is not a hex
            // digit or a space.
            TextBox2check = true;
            if (String.IsNullOrEmpty(ToolStripTextBox2.Text.Trim()) || ToolStripTextBox2.Text.Replace(" ", "").Length % 2 == 1)
                TextBox2check = false;

            String name;
            int loopTo = ToolStripTextBox2.Text.Length - 1;
            for (int i = 0; i <= loopTo; i++)
            {
                // Ordinal comparison of one-character strings works as a character-range test.
                // Because & binds tighter than |, the condition reads as a digit, or A to F after
                // ToUpper, or a space.
                name = ToolStripTextBox2.Text.Substring(i, 1);
                //数字i： %48 ~ %57
                //大写英文字母A： %65 ~ %90            
                //小写英文字母a： %97 ~ %122            
                if (!((string.CompareOrdinal(name, "0") >= 0) & (string.CompareOrdinal(name, "9") <= 0) | (string.CompareOrdinal(name.ToUpper(), "A") >= 0) & (string.CompareOrdinal(name.ToUpper(), "F") <= 0) | name.Equals(" ")))
                {
                    // The check stops at the first character that is not a hex digit or a space, so
                    // the text stays red.
                    ToolStripTextBox2.ForeColor = Color.Red;
                    TextBox2check = false;
                    break;
                }
                else
                    ToolStripTextBox2.ForeColor = Color.Black;
            }
        }

        /// <summary>
        /// Builds the alias-to-frame dictionary. Without saved JSON it fills in defaults whose hex
        /// strings already include their checksum byte. StartSendThreadRunning reads 延时[0] as a
        /// delay in seconds (2 here) and treats 获取服务器key and 设置设备key by name, while 设置RTC时间 and
        /// 设置生产时间 hold empty arrays.
        /// </summary>
        public void InitCommandSetDic()
        {
            String jsonstr = this.ProcessTable.Cell(0, 0).Tag;
            // IsNullOrEmpty already covers the Length check, so the second test adds nothing.
            if (string.IsNullOrEmpty(jsonstr) || jsonstr.Length == 0)
            {
                this.CommandSetDic = new Dictionary<string, byte[]>();
                this.CommandSetDic.Add("开启上报", HexStringToByteArray("AE 08 59 01 04 01 00 EA"));
                this.CommandSetDic.Add("关闭上报", HexStringToByteArray("AE 08 5A 01 04 00 00 EA"));
                this.CommandSetDic.Add("读取RTC时间", HexStringToByteArray("AE 08 5C 02 01 00 00 EA"));
                this.CommandSetDic.Add("设置RTC时间", new byte[] { });
                this.CommandSetDic.Add("设置生产时间", new byte[] { });
                this.CommandSetDic.Add("延时", new byte[] { 2 });
                this.CommandSetDic.Add("获取服务器key", new byte[1]);
                this.CommandSetDic.Add("设置设备key", new byte[1]);
                this.CommandSetDic.Add("读取设备key", HexStringToByteArray("AE 08 54 02 09 00 00 EA"));

            }
            else
            {
                // The saved JSON replaces the defaults as a whole, and none of the defaults are
                // merged back in.
                this.CommandSetDic = Newtonsoft.Json.JsonConvert.DeserializeObject<Dictionary<string, byte[]>>(jsonstr);
            }

            // SendNodes starts empty, and ToolStripButton3_Click fills it at the start of each
            // run.
            this.SendNodes = new List<(string, SendNode)>();
        }

        public void SaveCommandSetDic()
        {
            // The dictionary is written into the tag before SaveFile, so the saved file carries
            // both the table rows and the command list that InitCommandSetDic reads back.
            this.ProcessTable.Cell(0, 0).Tag = Newtonsoft.Json.JsonConvert.SerializeObject(this.CommandSetDic);
            if (!Directory.Exists(this.ToolFolder + @"\CommandSetDic"))
                Directory.CreateDirectory(this.ToolFolder + @"\CommandSetDic");
            this.ProcessTable.SaveFile(this.ToolFolder + @"\CommandSetDic.flx");

            if (!Directory.Exists(this.ToolFolder + @"\Log"))
                Directory.CreateDirectory(this.ToolFolder + @"\Log");

            // Each call also saves Grid_table as a new file under Log, named with 14 digits
            // running from the year down to the second.
            this.Grid_table.SaveFile(this.ToolFolder + string.Format(@"\Log\{0}.flx", DateAndTime.Now.ToString("yyyyMMddHHmmss")));
        }

        public void InitLoadProcessTable(bool isFile = true)
        {
            // When isFile is true and the file exists, the saved table is opened and the layout
            // setup below is skipped, because the file already holds it. Otherwise a blank table
            // with only the header row is built.
            if (isFile)
                if (File.Exists(this.ToolFolder + @"\CommandSetDic.flx"))
                {
                    this.ProcessTable.OpenFile(this.ToolFolder + @"\CommandSetDic.flx");
                    return;
                }

            this.ProcessTable.NewFile();
            this.ProcessTable.Cols = 5;
            this.ProcessTable.Rows = 1;

            this.ProcessTable.DisplayRowNumber = true;
            this.ProcessTable.ExtendLastCol = true;

            this.ProcessTable.Cell(0, 0).Text = "序号";
            this.ProcessTable.Cell(0, 1).Text = "勾选";
            this.ProcessTable.Cell(0, 2).Text = "命令别名";
            this.ProcessTable.Cell(0, 3).Text = "命令";
            this.ProcessTable.Cell(0, 4).Text = "发送状态";

            this.ProcessTable.Column(0).Width = 50;
            this.ProcessTable.Column(1).Width = 20;
            this.ProcessTable.Column(2).Width = 120;
            this.ProcessTable.Column(3).Width = 200;
            this.ProcessTable.Column(4).Width = 100;

            this.ProcessTable.Column(0).Alignment = AlignmentEnum.CellCenterCenter;
            this.ProcessTable.Column(1).Alignment = AlignmentEnum.CellCenterCenter;
            this.ProcessTable.Column(2).Alignment = AlignmentEnum.CellCenterCenter;
            this.ProcessTable.Column(3).Alignment = AlignmentEnum.CellCenterCenter;
            this.ProcessTable.Column(4).Alignment = AlignmentEnum.CellCenterCenter;
            // ToolStripButton3_Click treats the text "1" in column 1 as a checked row and takes
            // the alias from column 2. That column's list is filled in ProcessTable_ComboDropDown.
            this.ProcessTable.Column(1).CellType = CellTypeEnum.CheckBox;
            this.ProcessTable.Column(2).CellType = CellTypeEnum.ComboBox;
            this.ProcessTable.Column(3).Locked = true;

        }

        public void InitGrid_table()
        {
            Grid g = this.Grid_table;
            // Rebuilds Grid_table as a header row of 50 columns. Each header is GetTableEnumName
            // of TableEnum values 0 to 49 in order, so the enum's numeric values decide the column
            // positions.
            g.NewFile();

            g.Rows = 1;
            g.Cols = 50;

            g.DisplayRowNumber = true;
            g.ExtendLastCol = true;

            int i = 0;
            do
            {
                if (i == 0)
                    g.Column(0).Width = 50;
                g.Cell(0, i).Text = GetTableEnumName((TableEnum)i);
                g.Column(i).Alignment = AlignmentEnum.CellCenterCenter;
                g.Column(i).Locked = true;
                i = i + 1;
            }
            while (i <= 49);
        }

        /// <summary>
        /// Adds or replaces an alias in CommandSetDic using T_CommandAlias and ToolStripTextBox2.
        /// Both boxes must be non-blank, and the hex text must have passed the TextChanged check.
        /// That check is what keeps HexStringToByteArray from receiving odd-length or non-hex
        /// input. The change stays in memory until SaveCommandSetDic stores it.
        /// </summary>
        private void ToolStripButton1_Click(object sender, EventArgs e) //添加命令别名
        {
            if (String.IsNullOrEmpty(this.T_CommandAlias.Text.Trim()))
            {
                Interaction.MsgBox("请输入命令别名");
                return;
            }
            if (String.IsNullOrEmpty(this.ToolStripTextBox2.Text.Trim()))
            {
                Interaction.MsgBox("请输入命令");
                return;
            }
            if (!TextBox2check)
                return;
            String pname = this.T_CommandAlias.Text.Trim();
            String pcommand = this.ToolStripTextBox2.Text.Trim();
            if (this.CommandSetDic.ContainsKey(pname))
            {
                // Answering No keeps the existing bytes, and in either case the method returns
                // without adding.
                if (Interaction.MsgBox("该命令别名已存在，是否覆盖？", MsgBoxStyle.YesNo) == MsgBoxResult.Yes)
                    this.CommandSetDic[pname] = this.HexStringToByteArray(pcommand);
                return;
            }
            else
            {
                this.CommandSetDic.Add(pname, this.HexStringToByteArray(pcommand));
            }


        }

        public byte[] StringToBytes(string s)
        {
            // UTF-8 gives more than one byte for each non-ASCII character, so the byte count can
            // exceed the string length.
            return System.Text.Encoding.UTF8.GetBytes(s);
        }

        private byte[] HexStringToByteArray(string hex)
        {
            List<byte> bytes = new List<byte>();
            // Spaces are removed, and the rest is read two characters at a time as hex, so "AE 08"
            // gives {0xAE, 0x08}. An odd digit count makes Substring throw on the last pair, and a
            // non-hex pair makes Convert.ToByte throw.
            hex = hex.Replace(" ", "").Trim().ToUpper();

            for (int i = 0; i < hex.Length; i += 2)
            {
                string hexPair = hex.Substring(i, 2);
                bytes.Add(Convert.ToByte(hexPair, 16));
            }

            return bytes.ToArray();
        }

        private string ByteArrayToHexString(byte[] bytes)
        {
            // This is the display counterpart of HexStringToByteArray: {0xAE, 0x08} becomes "AE
            // 08" once Trim drops the trailing space. Null or empty input gives "".
            if (bytes == null || bytes.Length == 0)
                return "";
            string result = "";
            foreach (byte b in bytes)
            {
                result += b.ToString("X2") + " ";
            }
            return result.Trim();
        }

        private void ProcessTable_ComboDropDown(object Sender, Grid.ComboDropDownEventArgs e)
        {
            // The header row is skipped. For column 2 the list is refilled from the dictionary
            // keys every time it opens, so aliases added since the last drop-down show up.
            if (e.Row == 0)
                return;
            if (e.Col == 2)
            {
                this.ProcessTable.ComboBox(e.Col).Items.Clear();
                this.ProcessTable.ComboBox(e.Col).Items.AddRange(this.CommandSetDic.Keys.ToArray());
            }


        }

        private void ToolStripButton3_Click(object sender, EventArgs e) //开始发送
        {

            // The button text decides the direction. Starting needs an open port and at least one
            // data row, resets the run flags, and fills SendNodes with a fresh SendNode for each
            // row marked "1", in table order. Stopping only clears IsRunningTest and sets
            // IsStopTest. The thread sees this at its next check and then goes through its exit
            // path.
            if (string.CompareOrdinal(ToolStripButton3.Text, "开始校时") == 0)
            {
                if (!this.SerialPort.IsOpen)
                {
                    Interaction.MsgBox("串口未打开");
                    return;
                }
                ToolStripButton3.Text = "停止校时";
                ToolStripButton3.ForeColor = Color.Red;
                IsRunningTest = true;
                IsStopTest = false;
                IsCalibrated = true;
                IsSetTimeFailed = false;
                IsRtcTimeFailed = false;
                SendNodes.Clear();
                Label38.ForeColor = Color.Yellow;
                // Rows holds only the header here, so there is nothing to run, and the button goes
                // back to 开始校时.
                if (ProcessTable.Rows == 1)
                {
                    Label38.Text = "命令列表为空！！！";
                    Label38.ForeColor = Color.Red;
                    delToolStripButton3();
                    return;
                }
                else
                { 
                    int row = ProcessTable.Rows - 1;
                    for (int i = 1; i <= row; i++)
                        if (string.CompareOrdinal(ProcessTable.Cell(i, 1).Text, "1") == 0)
                            this.SendNodes.Add((this.ProcessTable.Cell(i, 2).Text, new SendNode()));
                    Button24.PerformClick();
                    // A new thread is started directly only when none exists yet or the last one
                    // has stopped.
                    if (StartSendThread == null || StartSendThread.ThreadState == System.Threading.ThreadState.Stopped)
                    {
                        StartSendThread = new Thread(new ThreadStart(StartSendThreadRunning));
                        StartSendThread.Start();
                    }
                    else
                    {
                        // An existing thread that has not stopped is aborted before a new one
                        // starts, so only one run walks SendNodes.
                        StartSendThread.Abort();
                        StartSendThread = new Thread(new ThreadStart(StartSendThreadRunning));
                        StartSendThread.Start();
                    }

                }
            }
            else
            {
                ToolStripButton3.Text = "开始校时";
                ToolStripButton3.ForeColor = Color.Black;
                IsRunningTest = false;
                IsStopTest = true;
            }

        }

        public void RefreshCaptureText(Color Textcolor, string Textstr)
        {

            // Called from the send thread, so it calls itself again on the UI thread through
            // Invoke. Red shows 失败. Green shows 成功 only when the text contains 校时完成, and 校时中
            // otherwise. Any other color changes nothing, and Textstr itself is never displayed.
            if (this.InvokeRequired)
            {
                var f = new delegateRefreshCaptureText(RefreshCaptureText);
                this.Invoke(f, Textcolor, Textstr);
            }
            else
            {
                if (Textcolor == Color.Red)
                {
                    Label38.Text = "失败";
                    Label38.ForeColor = Textcolor;
                }
                else if (Textcolor == Color.Green)
                {
                    if (Textstr.Contains("校时完成"))
                    {
                        Label38.Text = "成功";
                        Label38.ForeColor = Textcolor;
                    }
                    else
                    {
                        Label38.Text = "校时中";
                        Label38.ForeColor = Color.Yellow;
                    }
                }
            }


        }

        public void RefreshCaptureRichText(Color Textcolor, string Textstr)
        {
            // Uses the same delegate type as RefreshCaptureText. It replaces the whole
            // RichTextBox1 text and colors Label38.
            if (this.InvokeRequired)
            {
                var f = new delegateRefreshCaptureText(RefreshCaptureRichText);
                this.Invoke(f, Textcolor, Textstr);
            }
            else
            {
                RichTextBox1.Text = Textstr;
                Label38.ForeColor = Textcolor;
            }
        }

        /// <summary>
        /// Runs on StartSendThread. Each node stays in the inner while loop until its RecvStatus
        /// turns nonzero, being sent, resent or failed on a poll of about 100 ms. Any failure
        /// clears IsRunningTest, which ends the run at the next check. Stop, failure and normal
        /// completion all reach exit, which stores the data and resets the button.
        /// </summary>
        public void StartSendThreadRunning()
        {
            string strerr = string.Empty;
            // The nodes run strictly one after another. The next node starts only after the
            // current one has a nonzero RecvStatus or the loop breaks out. The loop walks a copy,
            // as a new run clears and refills SendNodes before it aborts this thread.
            foreach ((string,SendNode) keyValuePair in SendNodes.ToArray())
            {
                
                //等待节点发送完成
                Console.WriteLine(keyValuePair.Item1);
                if (keyValuePair.Item1.Equals("读取RTC时间"))
                    Console.WriteLine(keyValuePair.Item1);
                if (IsRunningTest == false)
                    break;
                // If IsCalibrated has become false, the run fails before the next node.
                if (IsCalibrated == false)
                {
                    RefreshCaptureText(Color.Red, "校时失败!!");
                    IsRunningTest = false;
                    break;
                }
                while (keyValuePair.Item2.RecvStatus == 0)
                {
                    if (IsRunningTest == false)
                        goto exit;
                    // A 延时 node sleeps on this thread for value[0] seconds (2000 ms with the
                    // default of 2). It then marks the node received with the same bytes and
                    // breaks out, so nothing goes to the port for it. A stop pressed during the
                    // sleep is seen only afterwards.
                    if (keyValuePair.Item1.Equals("延时"))
                    {
                        keyValuePair.Item2.AddRecvData(CommandSetDic["延时"]);
                        keyValuePair.Item2.ResendRefresh();
                        Thread.Sleep(CommandSetDic["延时"][0] * 1000);
                        keyValuePair.Item2.RecvRefresh(CommandSetDic["延时"]);
                        break;
                    }
                    else if (keyValuePair.Item1.Equals("获取服务器key"))
                    {
                        // This node needs an earlier 读取软件版本号 node that already holds a reply, and
                        // without one the run fails below.
                        keyValuePair.Item2.AddRecvData(new byte[1]);
                        keyValuePair.Item2.ResendRefresh();
                        AppendTipText(string.Format("Com-TX:( {0:HH:mm:ss:fff}):获取服务器key", Microsoft.VisualBasic.DateAndTime.Now) + "\r\n", Color.Green);
                        (string, SendNode) versionEntry = default;
                        
                        // This scans backward for the latest "读取软件版本号" node that has received a
                        // reply. If none matches, versionEntry ends as the first node and the check
                        // below rejects it.
                        for (int p = SendNodes.Count - 1; p >= 0; p -= 1) 
                        {
                           versionEntry = SendNodes[p];
                           if (versionEntry.Item1.Equals("读取软件版本号") && (versionEntry.Item2.RecvStatus == 1))
                           {
                                break;
                           }
                        }
                        if (versionEntry.Item1 != null && versionEntry.Item1.Equals("读取软件版本号") && versionEntry.Item2.RecvStatus == 1)
                        { 
                         // The reply is read as bytes 7-8 for machine type, 9-10 for brand id,
                         // byte 13 for the UUID length n, and bytes 14 to 13+n for the UUID. With
                         // n = 12 the UUID spans bytes 14 to 25, so a shorter reply makes the
                         // indexing throw.
                         byte[] versionReply = versionEntry.Item2.RecvDataList[0];
                          int  machineType = CombineTwoBytesToDecimal(versionReply[7], versionReply[8]);
                          int brandId = CombineTwoBytesToDecimal(versionReply[9], versionReply[10]);
                          string hex_mcuUuid = "";

                        for (int t = 1; t <= versionReply[13]; t++)
                               hex_mcuUuid += string.Format("{0} ", Hex2(versionReply[13 + t]));
                               // Spaces added by the format are removed again, leaving one
                               // continuous hex string to send to the API.
                               hex_mcuUuid = hex_mcuUuid.Replace(" ", "");
                          
                        // The HTTP call blocks this thread until it returns. When it returns null,
                        // RecvRefresh is not called here, so the node's status is not refreshed on
                        // this pass.
                        Program program = API_AllocationBarCode(hex_mcuUuid, machineType, brandId);
                        if (program != null)
                        {
                            AppendTipText(string.Format("Com-TX:( {0:HH:mm:ss:fff}):获取服务器ClientId：{1}key:{2}", Microsoft.VisualBasic.DateAndTime.Now, program.Response.ClientId, program.Response.SecretKey) + "\r\n", Color.Blue);
                            // The reply object is kept on the node, so a later 设置设备key node can
                            // read ClientId and SecretKey from it.
                            keyValuePair.Item2.ApiReply = program;
                            keyValuePair.Item2.RecvRefresh(new byte[1]);
                        }
                        }
                        else
                        {
                            // break leaves only the while loop. The foreach then stops at the
                            // IsRunningTest check of the next node, or ends at once if this was
                            // the last node, and both paths reach exit.
                            IsRunningTest = false;
                            RefreshCaptureText(Color.Red, string.Format("节点:{0} :执行失败！", keyValuePair.Item1));
                            break;
                        }
                    }                   
                    else if (keyValuePair.Item1.Equals("设置设备key"))
                    {
                        
                         (string, SendNode) keyFetchEntry = default;   
                         (string, SendNode) keyReadEntry = default;   
                        // Scans nodes from last to first. Each entry takes the latest node in list
                        // order whose alias matches and whose RecvStatus is 1, and once set it is
                        // never reassigned. On any other node it is reset to default.
                        for (int p = SendNodes.Count - 1; p >= 0; p -= 1)
                        {
                         if (keyFetchEntry.Item1 == null )  
                           {
                              keyFetchEntry = SendNodes[p];
                              if (keyFetchEntry.Item1.Equals("获取服务器key") && (keyFetchEntry.Item2.RecvStatus == 1))
                                  continue;
                              else
                                 keyFetchEntry = default((string, SendNode));
                           }
                                     
                        if (keyReadEntry.Item1 == null)
                        {
                            keyReadEntry = SendNodes[p];
                            if (keyReadEntry.Item1.Equals("读取设备key") && (keyReadEntry.Item2.RecvStatus == 1))
                                continue;
                            else
                                keyReadEntry = default((string, SendNode));
                        }
                        }
                        // The device reply is parsed and compared only when both nodes were found.
                        // Otherwise nothing here marks the node as received.
                        if (keyFetchEntry.Item2 != null && keyReadEntry.Item2 != null )
                        {
                            int deviceClientId;
                            string deviceKey;
                            byte[] keyReply = keyReadEntry.Item2.RecvDataList[0];
                            byte[] field = Slice<byte>(keyReply, 5, 4);
                            // Bytes 5-8 of the device reply are read as a little-endian 4-byte
                            // client id.
                            deviceClientId = BytesLE4ToInt(field);
                            // The key runs from byte 9 up to just before the tail. Its
                            // length is the frame length byte minus 10. For example, length 26
                            // gives 16 bytes.
                            field = Slice<byte>(keyReply, 9, keyReply[1]-10);
                            deviceKey = BytesToString(field).Trim();

                         // ApiReply holds the object stored by the 获取服务器key node, so it is cast
                         // back to Program.
                         Program program = (Program)keyFetchEntry.Item2.ApiReply;

                        if (program.Response.SecretKey.Equals(deviceClientId.ToString()) && program.Response.ClientId.Equals(deviceKey) )
                        {
                            AppendTipText(string.Format("Com-TX:( {0:HH:mm:ss:fff}):获取服务器ClientId：{1}key:{2}", Microsoft.VisualBasic.DateAndTime.Now, program.Response.ClientId, program.Response.SecretKey) + "\r\n", Color.Blue);
                            // On a match the node is marked received and the while loop exits
                            // without anything being sent to the port.
                            keyValuePair.Item2.RecvRefresh(new byte[1]);
                            break;
                        }
                    }
                    }
                    #region 命令发送
                    // SendStatus 0 takes the first-send path. The log shows the alias, the time
                    // and the frame bytes as three separately colored pieces.
                    if (keyValuePair.Item2.SendStatus == 0)
                    {
                        strerr = SendPortData1(keyValuePair.Item1, keyValuePair.Item2);
                        AppendTipText(string.Format("Com-TX:【{0}】", keyValuePair.Item1), Color.Green);
                        AppendTipText("(" + DateAndTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + "):", Color.Black);
                        AppendTipText(ByteToString(keyValuePair.Item2.SendData) + "\r\n", Color.Green);
                        if (string.IsNullOrEmpty(strerr))
                        {
                            strerr = string.Format("节点:{0} :发送成功！", keyValuePair.Item1);
                            RefreshCaptureText(Color.Green, strerr);
                        }
                       
                        else
                        {
                            IsRunningTest = false;
                            RefreshCaptureText(Color.Red, strerr);
                        }

                    }
                    else
                    {
                        // On later passes the node is resent only when NeedResend allows it. When
                        // it doesn't, a SendCount of 3 or more fails the node, and below that the
                        // loop just waits another 100 ms.
                        if (keyValuePair.Item2.NeedResend())
                        {
                            strerr = SendPortData1(keyValuePair.Item1, keyValuePair.Item2);
                            AppendTipText("Com-TX:", Color.Green);
                            AppendTipText("(" + DateAndTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + "):", Color.Black);
                            AppendTipText(ByteToString(keyValuePair.Item2.SendData) + "\r\n", Color.Green);
                            if (string.IsNullOrEmpty(strerr))
                            {
                                strerr = string.Format("节点:{0} :重发[{1}] 送成功！", keyValuePair.Item1, keyValuePair.Item2.SendCount);
                                RefreshCaptureText(Color.Green, strerr);
                            }
                            else
                            {
                                IsRunningTest = false;
                                RefreshCaptureText(Color.Red, strerr);
                            }

                        }
                        else
                        {
                            if (keyValuePair.Item2.SendCount < 3)
                            { 
                            
                            }
                            else
                            {
                                IsRunningTest = false;
                                RefreshCaptureText(Color.Red, string.Format("节点:{0} :发送失败！", keyValuePair.Item1));
                            }
                        }

                    }
                    #endregion
                    // This sets the pace of the wait, so a node waiting for its reply is checked
                    // about ten times a second.
                    Thread.Sleep(100);
                }

            }
        exit:
            strerr = StoreTestDataInTheDatabase();
            if (String.IsNullOrEmpty(strerr))
            {
                if (IsRunningTest)
                    RefreshCaptureText(Color.Green, "校时完成！");
            }
            else
            {
                RefreshCaptureText(Color.Red, strerr);
            }
            delToolStripButton3();
        }

        /// <summary>
        /// 设备上传 API 鉴权 ，获取“客户端ID/密钥”
        /// </summary>  
        public static Program API_AllocationBarCode(String Mcu_Uuid, int MachineType, int BrandId)
        {
            // Posts a JSON object with three string fields: the MCU UUID hex, and the machine type
            // and brand id as decimal text. It returns the parsed reply only when IsOk is true.
            // Every failure yields null. A network exception or a reply that isn't valid JSON also
            // shows a message box, while an empty or not-OK reply returns null silently.
            String retStr = string.Empty;
            Dictionary<string, string> dic = new Dictionary<string, string>();

            dic.Add("Mcu_Uuid", Mcu_Uuid);
            dic.Add("MachineType", Conversions.ToString(MachineType));
            dic.Add("Brandld", Conversions.ToString(BrandId));

            String jsonstr = Newtonsoft.Json.JsonConvert.SerializeObject(dic);
            try
            {
                retStr = PostData2(@"https://iot.device-platform.example:8086/api/Deviceinfoes/GetOrUpdateDevice", string.Format("{0}", jsonstr));
            }
            catch (Exception ex)
            {
                Interaction.MsgBox("网络API调用错误，请联系管理员。");
                return null;
            }

            if (string.IsNullOrEmpty(retStr))
                return null;
            try
            {

                var data = Newtonsoft.Json.JsonConvert.DeserializeObject<Program>(retStr);
                // A reply that deserializes to null, such as the JSON literal null, falls to the
                // else branch and returns null.
                if ((data != null) && (data.IsOk != null))
                {
                    if (data.IsOk)
                        return data;
                    return null;
                }
                else
                {
                    return null;
                }
            }
            catch (Exception ex)
            {
                Interaction.MsgBox("Json数据转换错误，请联系管理员。详情 ：Json data to AllocationAPI  error");
                return null;
            }
        }

    }
}
