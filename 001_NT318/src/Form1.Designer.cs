namespace NT318校时工具
{
    partial class Form1
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
                components.Dispose();
            base.Dispose(disposing);
        }

        /// <summary>
        /// The window: port bar and device buttons on top; the process table, result grid and log
        /// records on the left; the traffic log on the right. Mono honours SplitterDistance only
        /// once a SplitContainer has its size, so each gets its Size first.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.SplitContainer1 = new System.Windows.Forms.SplitContainer();
            this.LblSerialPortName = new System.Windows.Forms.Label();
            this.ComboBox8 = new System.Windows.Forms.ComboBox();
            this.LblSerialPortBaud = new System.Windows.Forms.Label();
            this.ComboBox9 = new System.Windows.Forms.ComboBox();
            this.Button19 = new System.Windows.Forms.Button();
            this.GroupBox1 = new System.Windows.Forms.GroupBox();
            this.Button2 = new System.Windows.Forms.Button();
            this.Button3 = new System.Windows.Forms.Button();
            this.Button1 = new System.Windows.Forms.Button();
            this.CheckBox3 = new System.Windows.Forms.CheckBox();
            this.CheckBox4 = new System.Windows.Forms.CheckBox();
            this.Button7 = new System.Windows.Forms.Button();
            this.Label38 = new System.Windows.Forms.Label();
            this.SplitContainer2 = new System.Windows.Forms.SplitContainer();
            this.SplitContainer3 = new System.Windows.Forms.SplitContainer();
            this.SplitContainer4 = new System.Windows.Forms.SplitContainer();
            this.ProcessTable = new FlexCell.Grid();
            this.Grid_table = new FlexCell.Grid();
            this.ToolStrip1 = new System.Windows.Forms.ToolStrip();
            this.ToolStripButton3 = new System.Windows.Forms.ToolStripButton();
            this.ToolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
            this.ToolStripButton5 = new System.Windows.Forms.ToolStripButton();
            this.ToolStripButton6 = new System.Windows.Forms.ToolStripButton();
            this.ToolStripButton4 = new System.Windows.Forms.ToolStripButton();
            this.ToolStripSeparator2 = new System.Windows.Forms.ToolStripSeparator();
            this.ToolStripLabel1 = new System.Windows.Forms.ToolStripLabel();
            this.T_CommandAlias = new System.Windows.Forms.ToolStripTextBox();
            this.ToolStripLabel2 = new System.Windows.Forms.ToolStripLabel();
            this.ToolStripTextBox2 = new System.Windows.Forms.ToolStripTextBox();
            this.ToolStripButton1 = new System.Windows.Forms.ToolStripButton();
            this.Grid1 = new FlexCell.Grid();
            this.LogBar = new System.Windows.Forms.Panel();
            this.Label17 = new System.Windows.Forms.Label();
            this.TextBox9 = new System.Windows.Forms.TextBox();
            this.Label18 = new System.Windows.Forms.Label();
            this.TextBox10 = new System.Windows.Forms.TextBox();
            this.Button5 = new System.Windows.Forms.Button();
            this.Button6 = new System.Windows.Forms.Button();
            this.RichTextBox1 = new System.Windows.Forms.RichTextBox();
            this.Button24 = new System.Windows.Forms.Button();
            this.SerialPort = new IO.Ports.SerialPort(this.components);
            this.Timer1 = new System.Windows.Forms.Timer(this.components);
            this.SplitContainer1.SuspendLayout();
            this.SplitContainer2.SuspendLayout();
            this.SplitContainer3.SuspendLayout();
            this.SplitContainer4.SuspendLayout();
            this.GroupBox1.SuspendLayout();
            this.ToolStrip1.SuspendLayout();
            this.LogBar.SuspendLayout();
            this.SuspendLayout();
            //
            // SplitContainer1: port bar and device buttons above, the rest below
            //
            this.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.SplitContainer1.Size = new System.Drawing.Size(1340, 820);
            this.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal;
            this.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel1;
            this.SplitContainer1.SplitterDistance = 110;
            this.SplitContainer1.Name = "SplitContainer1";
            this.SplitContainer1.Panel1.Controls.Add(this.LblSerialPortName);
            this.SplitContainer1.Panel1.Controls.Add(this.ComboBox8);
            this.SplitContainer1.Panel1.Controls.Add(this.LblSerialPortBaud);
            this.SplitContainer1.Panel1.Controls.Add(this.ComboBox9);
            this.SplitContainer1.Panel1.Controls.Add(this.Button19);
            this.SplitContainer1.Panel1.Controls.Add(this.GroupBox1);
            this.SplitContainer1.Panel1.Controls.Add(this.Label38);
            this.SplitContainer1.Panel2.Controls.Add(this.SplitContainer2);
            //
            // LblSerialPortName
            //
            this.LblSerialPortName.AutoSize = true;
            this.LblSerialPortName.Location = new System.Drawing.Point(8, 12);
            this.LblSerialPortName.Text = "串口:";
            this.LblSerialPortName.Name = "LblSerialPortName";
            //
            // ComboBox8
            //
            this.ComboBox8.Location = new System.Drawing.Point(50, 8);
            this.ComboBox8.Size = new System.Drawing.Size(110, 20);
            this.ComboBox8.Name = "ComboBox8";
            this.ComboBox8.DropDown += new System.EventHandler(this.ComboBox8_DropDown);
            //
            // LblSerialPortBaud
            //
            this.LblSerialPortBaud.AutoSize = true;
            this.LblSerialPortBaud.Location = new System.Drawing.Point(168, 12);
            this.LblSerialPortBaud.Text = "波特率:";
            this.LblSerialPortBaud.Name = "LblSerialPortBaud";
            //
            // ComboBox9
            //
            this.ComboBox9.Location = new System.Drawing.Point(222, 8);
            this.ComboBox9.Size = new System.Drawing.Size(90, 20);
            this.ComboBox9.Name = "ComboBox9";
            //
            // Button19
            //
            this.Button19.Location = new System.Drawing.Point(320, 4);
            this.Button19.Size = new System.Drawing.Size(90, 28);
            this.Button19.Text = "打开串口";
            this.Button19.ForeColor = System.Drawing.Color.Green;
            this.Button19.Name = "Button19";
            this.Button19.Click += new System.EventHandler(this.Button19_Click);
            //
            // GroupBox1
            //
            this.GroupBox1.Location = new System.Drawing.Point(8, 38);
            this.GroupBox1.Size = new System.Drawing.Size(620, 64);
            this.GroupBox1.Text = "设备操作";
            this.GroupBox1.Name = "GroupBox1";
            this.GroupBox1.Controls.Add(this.Button2);
            this.GroupBox1.Controls.Add(this.Button3);
            this.GroupBox1.Controls.Add(this.Button1);
            this.GroupBox1.Controls.Add(this.CheckBox3);
            this.GroupBox1.Controls.Add(this.CheckBox4);
            this.GroupBox1.Controls.Add(this.Button7);
            //
            // Button2
            //
            this.Button2.Location = new System.Drawing.Point(8, 24);
            this.Button2.Size = new System.Drawing.Size(80, 28);
            this.Button2.Text = "开启上报";
            this.Button2.Name = "Button2";
            this.Button2.Click += new System.EventHandler(this.Button2_Click);
            //
            // Button3
            //
            this.Button3.Location = new System.Drawing.Point(94, 24);
            this.Button3.Size = new System.Drawing.Size(90, 28);
            this.Button3.Text = "读取RTC时间";
            this.Button3.Name = "Button3";
            this.Button3.Click += new System.EventHandler(this.Button3_Click);
            //
            // Button1
            //
            this.Button1.Location = new System.Drawing.Point(190, 24);
            this.Button1.Size = new System.Drawing.Size(80, 28);
            this.Button1.Text = "读取参数";
            this.Button1.Name = "Button1";
            this.Button1.Click += new System.EventHandler(this.Button1_Click);
            //
            // CheckBox3
            //
            this.CheckBox3.AutoSize = true;
            this.CheckBox3.Location = new System.Drawing.Point(282, 29);
            this.CheckBox3.Text = "框架隔离";
            this.CheckBox3.Name = "CheckBox3";
            this.CheckBox3.CheckedChanged += new System.EventHandler(this.CheckBox3_CheckedChanged);
            //
            // CheckBox4
            //
            this.CheckBox4.AutoSize = true;
            this.CheckBox4.Location = new System.Drawing.Point(368, 29);
            this.CheckBox4.Text = "三防";
            this.CheckBox4.Name = "CheckBox4";
            this.CheckBox4.CheckedChanged += new System.EventHandler(this.CheckBox4_CheckedChanged);
            //
            // Button7
            //
            this.Button7.Location = new System.Drawing.Point(436, 24);
            this.Button7.Size = new System.Drawing.Size(80, 28);
            this.Button7.Text = "立即测量";
            this.Button7.Name = "Button7";
            this.Button7.Click += new System.EventHandler(this.Button7_Click);
            //
            // Label38: the run's state
            //
            this.Label38.AutoSize = true;
            this.Label38.Location = new System.Drawing.Point(660, 40);
            this.Label38.Font = new System.Drawing.Font("Microsoft YaHei", 26F, System.Drawing.FontStyle.Bold);
            this.Label38.Name = "Label38";
            //
            // SplitContainer2: the tables on the left, the traffic log on the right
            //
            this.SplitContainer2.Dock = System.Windows.Forms.DockStyle.Fill;
            this.SplitContainer2.Size = new System.Drawing.Size(1340, 706);
            this.SplitContainer2.SplitterDistance = 960;
            this.SplitContainer2.Name = "SplitContainer2";
            this.SplitContainer2.Panel1.Controls.Add(this.SplitContainer3);
            this.SplitContainer2.Panel2.Controls.Add(this.RichTextBox1);
            this.SplitContainer2.Panel2.Controls.Add(this.Button24);
            //
            // SplitContainer3: the calibration tables above, the log records below
            //
            this.SplitContainer3.Dock = System.Windows.Forms.DockStyle.Fill;
            this.SplitContainer3.Size = new System.Drawing.Size(960, 706);
            this.SplitContainer3.Orientation = System.Windows.Forms.Orientation.Horizontal;
            this.SplitContainer3.SplitterDistance = 440;
            this.SplitContainer3.Name = "SplitContainer3";
            this.SplitContainer3.Panel1.Controls.Add(this.SplitContainer4);
            this.SplitContainer3.Panel1.Controls.Add(this.ToolStrip1);
            this.SplitContainer3.Panel2.Controls.Add(this.Grid1);
            this.SplitContainer3.Panel2.Controls.Add(this.LogBar);
            //
            // SplitContainer4: process table and result grid
            //
            this.SplitContainer4.Dock = System.Windows.Forms.DockStyle.Fill;
            this.SplitContainer4.Size = new System.Drawing.Size(960, 415);
            this.SplitContainer4.SplitterDistance = 400;
            this.SplitContainer4.Name = "SplitContainer4";
            this.SplitContainer4.Panel1.Controls.Add(this.ProcessTable);
            this.SplitContainer4.Panel2.Controls.Add(this.Grid_table);
            //
            // ProcessTable
            //
            this.ProcessTable.Dock = System.Windows.Forms.DockStyle.Fill;
            this.ProcessTable.Name = "ProcessTable";
            this.ProcessTable.ComboDropDown += new FlexCell.Grid.ComboDropDownEventHandler(this.ProcessTable_ComboDropDown);
            this.ProcessTable.CellChange += new FlexCell.Grid.CellChangeEventHandler(this.ProcessTable_CellChange);
            //
            // Grid_table
            //
            this.Grid_table.Dock = System.Windows.Forms.DockStyle.Fill;
            this.Grid_table.Name = "Grid_table";
            //
            // ToolStrip1
            //
            this.ToolStrip1.Font = new System.Drawing.Font("Microsoft YaHei", 9F);
            this.ToolStrip1.Name = "ToolStrip1";
            this.ToolStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] { this.ToolStripButton3, this.ToolStripSeparator1, this.ToolStripButton5, this.ToolStripButton6, this.ToolStripButton4, this.ToolStripSeparator2, this.ToolStripLabel1, this.T_CommandAlias, this.ToolStripLabel2, this.ToolStripTextBox2, this.ToolStripButton1 });
            //
            // ToolStripButton3
            //
            this.ToolStripButton3.Text = "开始校时";
            this.ToolStripButton3.Name = "ToolStripButton3";
            this.ToolStripButton3.Click += new System.EventHandler(this.ToolStripButton3_Click);
            //
            // ToolStripButton5
            //
            this.ToolStripButton5.Text = "添加行";
            this.ToolStripButton5.Name = "ToolStripButton5";
            this.ToolStripButton5.Click += new System.EventHandler(this.ToolStripButton5_Click);
            //
            // ToolStripButton6
            //
            this.ToolStripButton6.Text = "删除行";
            this.ToolStripButton6.Name = "ToolStripButton6";
            this.ToolStripButton6.Click += new System.EventHandler(this.ToolStripButton6_Click);
            //
            // ToolStripButton4
            //
            this.ToolStripButton4.Text = "重置流程";
            this.ToolStripButton4.Name = "ToolStripButton4";
            this.ToolStripButton4.Click += new System.EventHandler(this.ToolStripButton4_Click);
            //
            // ToolStripLabel1
            //
            this.ToolStripLabel1.Text = "命令别名:";
            this.ToolStripLabel1.Name = "ToolStripLabel1";
            //
            // T_CommandAlias: Mono gives an empty tool-strip text box no width of its own
            //
            this.T_CommandAlias.TextBox.MinimumSize = new System.Drawing.Size(100, 0);
            this.T_CommandAlias.Name = "T_CommandAlias";
            //
            // ToolStripLabel2
            //
            this.ToolStripLabel2.Text = "命令:";
            this.ToolStripLabel2.Name = "ToolStripLabel2";
            //
            // ToolStripTextBox2
            //
            this.ToolStripTextBox2.TextBox.MinimumSize = new System.Drawing.Size(200, 0);
            this.ToolStripTextBox2.Name = "ToolStripTextBox2";
            this.ToolStripTextBox2.TextChanged += new System.EventHandler(this.ToolStripTextBox2_TextChanged);
            //
            // ToolStripButton1
            //
            this.ToolStripButton1.Text = "添加命令";
            this.ToolStripButton1.Name = "ToolStripButton1";
            this.ToolStripButton1.Click += new System.EventHandler(this.ToolStripButton1_Click);
            //
            // Grid1: the device's log records
            //
            this.Grid1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.Grid1.Name = "Grid1";
            //
            // LogBar
            //
            this.LogBar.Dock = System.Windows.Forms.DockStyle.Top;
            this.LogBar.Size = new System.Drawing.Size(960, 36);
            this.LogBar.Name = "LogBar";
            this.LogBar.Controls.Add(this.Label17);
            this.LogBar.Controls.Add(this.TextBox9);
            this.LogBar.Controls.Add(this.Label18);
            this.LogBar.Controls.Add(this.TextBox10);
            this.LogBar.Controls.Add(this.Button5);
            this.LogBar.Controls.Add(this.Button6);
            //
            // Label17
            //
            this.Label17.AutoSize = true;
            this.Label17.Location = new System.Drawing.Point(8, 11);
            this.Label17.Text = "日志数量:";
            this.Label17.Name = "Label17";
            //
            // TextBox9
            //
            this.TextBox9.Location = new System.Drawing.Point(76, 7);
            this.TextBox9.Size = new System.Drawing.Size(60, 21);
            this.TextBox9.Text = "0";
            this.TextBox9.Name = "TextBox9";
            //
            // Label18
            //
            this.Label18.AutoSize = true;
            this.Label18.Location = new System.Drawing.Point(148, 11);
            this.Label18.Text = "日志序号:";
            this.Label18.Name = "Label18";
            //
            // TextBox10
            //
            this.TextBox10.Location = new System.Drawing.Point(216, 7);
            this.TextBox10.Size = new System.Drawing.Size(60, 21);
            this.TextBox10.Text = "1";
            this.TextBox10.Name = "TextBox10";
            //
            // Button5
            //
            this.Button5.Location = new System.Drawing.Point(288, 4);
            this.Button5.Size = new System.Drawing.Size(90, 28);
            this.Button5.Text = "读取日志";
            this.Button5.Name = "Button5";
            this.Button5.Click += new System.EventHandler(this.Button5_Click);
            //
            // Button6
            //
            this.Button6.Location = new System.Drawing.Point(384, 4);
            this.Button6.Size = new System.Drawing.Size(90, 28);
            this.Button6.Text = "一键查询";
            this.Button6.Name = "Button6";
            this.Button6.Click += new System.EventHandler(this.Button6_Click);
            //
            // RichTextBox1: the traffic log
            //
            this.RichTextBox1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.RichTextBox1.Name = "RichTextBox1";
            //
            // Button24
            //
            this.Button24.Dock = System.Windows.Forms.DockStyle.Top;
            this.Button24.Size = new System.Drawing.Size(376, 28);
            this.Button24.Text = "清空";
            this.Button24.Name = "Button24";
            this.Button24.Click += new System.EventHandler(this.Button24_Click);
            //
            // SerialPort
            //
            this.SerialPort.DataReceived += new System.IO.Ports.SerialDataReceivedEventHandler(this.SerialPort_DataReceived);
            //
            // Timer1: the automatic log query
            //
            this.Timer1.Tick += new System.EventHandler(this.Timer1_Tick);
            //
            // Form1
            //
            this.ClientSize = new System.Drawing.Size(1340, 820);
            this.Controls.Add(this.SplitContainer1);
            this.Text = "NT318校时工具";
            this.Name = "Form1";
            this.Load += new System.EventHandler(this.Form1_Load);
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.Form1_FormClosed);
            this.SplitContainer1.ResumeLayout(false);
            this.SplitContainer2.ResumeLayout(false);
            this.SplitContainer3.ResumeLayout(false);
            this.SplitContainer4.ResumeLayout(false);
            this.GroupBox1.ResumeLayout(false);
            this.GroupBox1.PerformLayout();
            this.ToolStrip1.ResumeLayout(false);
            this.ToolStrip1.PerformLayout();
            this.LogBar.ResumeLayout(false);
            this.LogBar.PerformLayout();
            this.ResumeLayout(false);
        }

        internal System.Windows.Forms.SplitContainer SplitContainer1;
        internal System.Windows.Forms.Label LblSerialPortName;
        internal System.Windows.Forms.ComboBox ComboBox8;
        internal System.Windows.Forms.Label LblSerialPortBaud;
        internal System.Windows.Forms.ComboBox ComboBox9;
        internal System.Windows.Forms.Button Button19;
        internal System.Windows.Forms.GroupBox GroupBox1;
        internal System.Windows.Forms.Button Button2;
        internal System.Windows.Forms.Button Button3;
        internal System.Windows.Forms.Button Button1;
        internal System.Windows.Forms.CheckBox CheckBox3;
        internal System.Windows.Forms.CheckBox CheckBox4;
        internal System.Windows.Forms.Button Button7;
        internal System.Windows.Forms.Label Label38;
        internal System.Windows.Forms.SplitContainer SplitContainer2;
        internal System.Windows.Forms.SplitContainer SplitContainer3;
        internal System.Windows.Forms.SplitContainer SplitContainer4;
        internal FlexCell.Grid ProcessTable;
        internal FlexCell.Grid Grid_table;
        internal System.Windows.Forms.ToolStrip ToolStrip1;
        internal System.Windows.Forms.ToolStripButton ToolStripButton3;
        internal System.Windows.Forms.ToolStripSeparator ToolStripSeparator1;
        internal System.Windows.Forms.ToolStripButton ToolStripButton5;
        internal System.Windows.Forms.ToolStripButton ToolStripButton6;
        internal System.Windows.Forms.ToolStripButton ToolStripButton4;
        internal System.Windows.Forms.ToolStripSeparator ToolStripSeparator2;
        internal System.Windows.Forms.ToolStripLabel ToolStripLabel1;
        internal System.Windows.Forms.ToolStripTextBox T_CommandAlias;
        internal System.Windows.Forms.ToolStripLabel ToolStripLabel2;
        internal System.Windows.Forms.ToolStripTextBox ToolStripTextBox2;
        internal System.Windows.Forms.ToolStripButton ToolStripButton1;
        internal FlexCell.Grid Grid1;
        internal System.Windows.Forms.Panel LogBar;
        internal System.Windows.Forms.Label Label17;
        internal System.Windows.Forms.TextBox TextBox9;
        internal System.Windows.Forms.Label Label18;
        internal System.Windows.Forms.TextBox TextBox10;
        internal System.Windows.Forms.Button Button5;
        internal System.Windows.Forms.Button Button6;
        internal System.Windows.Forms.RichTextBox RichTextBox1;
        internal System.Windows.Forms.Button Button24;
        internal IO.Ports.SerialPort SerialPort;
        internal System.Windows.Forms.Timer Timer1;
    }
}
