Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.LblSerialPortName = New System.Windows.Forms.Label()
        Me.ComboBox8 = New System.Windows.Forms.ComboBox()
        Me.LblSerialPortBaud = New System.Windows.Forms.Label()
        Me.ComboBox9 = New System.Windows.Forms.ComboBox()
        Me.Button19 = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Lab_DeviceState = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Lab_mol = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Lab_WorkTime = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Lab_DeviceTime = New System.Windows.Forms.Label()
        Me.Label39 = New System.Windows.Forms.Label()
        Me.Label40 = New System.Windows.Forms.Label()
        Me.Label41 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.DateTimePicker1 = New System.Windows.Forms.DateTimePicker()
        Me.CheckBox2 = New System.Windows.Forms.CheckBox()
        Me.CheckBox1 = New System.Windows.Forms.CheckBox()
        Me.But_SetRTCTime = New System.Windows.Forms.Button()
        Me.CheckBox3 = New System.Windows.Forms.CheckBox()
        Me.CheckBox4 = New System.Windows.Forms.CheckBox()
        Me.Button7 = New System.Windows.Forms.Button()
        Me.Label38 = New System.Windows.Forms.Label()
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.SplitContainer4 = New System.Windows.Forms.SplitContainer()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.ToolStripButton3 = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripLabel3 = New System.Windows.Forms.ToolStripLabel()
        Me.ToolStripTextBox1 = New System.Windows.Forms.ToolStripTextBox()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripButton5 = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripButton6 = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripButton4 = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripLabel1 = New System.Windows.Forms.ToolStripLabel()
        Me.T_CommandAlias = New System.Windows.Forms.ToolStripTextBox()
        Me.ToolStripLabel2 = New System.Windows.Forms.ToolStripLabel()
        Me.ToolStripTextBox2 = New System.Windows.Forms.ToolStripTextBox()
        Me.ToolStripButton1 = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripComboBox1 = New System.Windows.Forms.ToolStripComboBox()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripButton2 = New System.Windows.Forms.ToolStripButton()
        Me.ProcessTable = New FlexCell.Grid()
        Me.Grid_table = New FlexCell.Grid()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.TextBox6 = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.TextBox13 = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.TextBox7 = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.TextBox8 = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.TextBox14 = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.TextBox2 = New System.Windows.Forms.TextBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.TextBox3 = New System.Windows.Forms.TextBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.TextBox4 = New System.Windows.Forms.TextBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.TextBox5 = New System.Windows.Forms.TextBox()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.TextBox11 = New System.Windows.Forms.TextBox()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.TextBox12 = New System.Windows.Forms.TextBox()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.TextBox15 = New System.Windows.Forms.TextBox()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.TextBox16 = New System.Windows.Forms.TextBox()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.TextBox19 = New System.Windows.Forms.TextBox()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.TextBox20 = New System.Windows.Forms.TextBox()
        Me.Label25 = New System.Windows.Forms.Label()
        Me.TextBox17 = New System.Windows.Forms.TextBox()
        Me.Label26 = New System.Windows.Forms.Label()
        Me.TextBox18 = New System.Windows.Forms.TextBox()
        Me.Label27 = New System.Windows.Forms.Label()
        Me.TextBox21 = New System.Windows.Forms.TextBox()
        Me.Label28 = New System.Windows.Forms.Label()
        Me.TextBox22 = New System.Windows.Forms.TextBox()
        Me.Label29 = New System.Windows.Forms.Label()
        Me.TextBox23 = New System.Windows.Forms.TextBox()
        Me.Label30 = New System.Windows.Forms.Label()
        Me.TextBox24 = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.DateTimeP_RelDate = New System.Windows.Forms.DateTimePicker()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.But_ReleaseDate = New System.Windows.Forms.Button()
        Me.But_QueryLogInfo = New System.Windows.Forms.Button()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.TextBox9 = New System.Windows.Forms.TextBox()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.TextBox10 = New System.Windows.Forms.TextBox()
        Me.Button5 = New System.Windows.Forms.Button()
        Me.Button6 = New System.Windows.Forms.Button()
        Me.Grid1 = New FlexCell.Grid()
        Me.SplitContainer3 = New System.Windows.Forms.SplitContainer()
        Me.RichTextBox1 = New System.Windows.Forms.RichTextBox()
        Me.Button24 = New System.Windows.Forms.Button()
        Me.Label31 = New System.Windows.Forms.Label()
        Me.Label32 = New System.Windows.Forms.Label()
        Me.Label33 = New System.Windows.Forms.Label()
        Me.Label34 = New System.Windows.Forms.Label()
        Me.Label35 = New System.Windows.Forms.Label()
        Me.Label36 = New System.Windows.Forms.Label()
        Me.Label37 = New System.Windows.Forms.Label()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.Button8 = New System.Windows.Forms.Button()
        Me.CheckBox5 = New System.Windows.Forms.CheckBox()
        Me.SerialPort = New IO.Ports.SerialPort(Me.components)
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
        Me.FileSystemWatcher1 = New System.IO.FileSystemWatcher()
        Me.FileSystemWatcher2 = New System.IO.FileSystemWatcher()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.SplitContainer4.Panel1.SuspendLayout()
        Me.SplitContainer4.Panel2.SuspendLayout()
        Me.SplitContainer4.SuspendLayout()
        Me.ToolStrip1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SplitContainer3.Panel1.SuspendLayout()
        Me.SplitContainer3.Panel2.SuspendLayout()
        Me.SplitContainer3.SuspendLayout()
        Me.SuspendLayout()
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Size = New System.Drawing.Size(1340, 820)
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer1.SplitterDistance = 118
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Panel1.Controls.Add(Me.LblSerialPortName)
        Me.SplitContainer1.Panel1.Controls.Add(Me.ComboBox8)
        Me.SplitContainer1.Panel1.Controls.Add(Me.LblSerialPortBaud)
        Me.SplitContainer1.Panel1.Controls.Add(Me.ComboBox9)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Button19)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Label1)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Lab_DeviceState)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Label2)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Lab_mol)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Label3)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Lab_WorkTime)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Label4)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Lab_DeviceTime)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Label39)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Label40)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Label41)
        Me.SplitContainer1.Panel1.Controls.Add(Me.GroupBox1)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Label38)
        Me.SplitContainer1.Panel2.Controls.Add(Me.SplitContainer2)
        '
        'LblSerialPortName
        '
        Me.LblSerialPortName.AutoSize = True
        Me.LblSerialPortName.Location = New System.Drawing.Point(8, 12)
        Me.LblSerialPortName.Text = "串口:"
        Me.LblSerialPortName.Name = "LblSerialPortName"
        '
        'ComboBox8
        '
        Me.ComboBox8.Location = New System.Drawing.Point(50, 8)
        Me.ComboBox8.Size = New System.Drawing.Size(110, 20)
        Me.ComboBox8.Name = "ComboBox8"
        '
        'LblSerialPortBaud
        '
        Me.LblSerialPortBaud.AutoSize = True
        Me.LblSerialPortBaud.Location = New System.Drawing.Point(168, 12)
        Me.LblSerialPortBaud.Text = "波特率:"
        Me.LblSerialPortBaud.Name = "LblSerialPortBaud"
        '
        'ComboBox9
        '
        Me.ComboBox9.Location = New System.Drawing.Point(222, 8)
        Me.ComboBox9.Size = New System.Drawing.Size(90, 20)
        Me.ComboBox9.Name = "ComboBox9"
        '
        'Button19
        '
        Me.Button19.Location = New System.Drawing.Point(320, 4)
        Me.Button19.Size = New System.Drawing.Size(90, 28)
        Me.Button19.Text = "打开串口"
        Me.Button19.ForeColor = System.Drawing.Color.Green
        Me.Button19.Name = "Button19"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(430, 12)
        Me.Label1.Text = "设备状态:"
        Me.Label1.Name = "Label1"
        '
        'Lab_DeviceState
        '
        Me.Lab_DeviceState.AutoSize = True
        Me.Lab_DeviceState.Location = New System.Drawing.Point(500, 12)
        Me.Lab_DeviceState.Text = "--"
        Me.Lab_DeviceState.Name = "Lab_DeviceState"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(560, 12)
        Me.Label2.Text = "浓度:"
        Me.Label2.Name = "Label2"
        '
        'Lab_mol
        '
        Me.Lab_mol.AutoSize = True
        Me.Lab_mol.Location = New System.Drawing.Point(600, 12)
        Me.Lab_mol.Text = "--"
        Me.Lab_mol.Name = "Lab_mol"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(680, 12)
        Me.Label3.Text = "工作时间:"
        Me.Label3.Name = "Label3"
        '
        'Lab_WorkTime
        '
        Me.Lab_WorkTime.AutoSize = True
        Me.Lab_WorkTime.Location = New System.Drawing.Point(750, 12)
        Me.Lab_WorkTime.Text = "--"
        Me.Lab_WorkTime.Name = "Lab_WorkTime"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(820, 12)
        Me.Label4.Text = "设备时间:"
        Me.Label4.Name = "Label4"
        '
        'Lab_DeviceTime
        '
        Me.Lab_DeviceTime.AutoSize = True
        Me.Lab_DeviceTime.Location = New System.Drawing.Point(890, 12)
        Me.Lab_DeviceTime.Text = "--"
        Me.Lab_DeviceTime.Name = "Lab_DeviceTime"
        '
        'Label39
        '
        Me.Label39.AutoSize = True
        Me.Label39.Location = New System.Drawing.Point(1050, 12)
        Me.Label39.Text = ""
        Me.Label39.Name = "Label39"
        '
        'Label40
        '
        Me.Label40.AutoSize = True
        Me.Label40.Location = New System.Drawing.Point(1140, 12)
        Me.Label40.Text = ""
        Me.Label40.Name = "Label40"
        '
        'Label41
        '
        Me.Label41.AutoSize = True
        Me.Label41.Location = New System.Drawing.Point(1210, 12)
        Me.Label41.Text = ""
        Me.Label41.Name = "Label41"
        '
        'GroupBox1
        '
        Me.GroupBox1.Location = New System.Drawing.Point(8, 38)
        Me.GroupBox1.Size = New System.Drawing.Size(1000, 72)
        Me.GroupBox1.Text = "设备操作"
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Controls.Add(Me.Button2)
        Me.GroupBox1.Controls.Add(Me.Button3)
        Me.GroupBox1.Controls.Add(Me.Label16)
        Me.GroupBox1.Controls.Add(Me.DateTimePicker1)
        Me.GroupBox1.Controls.Add(Me.CheckBox2)
        Me.GroupBox1.Controls.Add(Me.CheckBox1)
        Me.GroupBox1.Controls.Add(Me.But_SetRTCTime)
        Me.GroupBox1.Controls.Add(Me.CheckBox3)
        Me.GroupBox1.Controls.Add(Me.CheckBox4)
        Me.GroupBox1.Controls.Add(Me.Button7)
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(8, 26)
        Me.Button2.Size = New System.Drawing.Size(80, 28)
        Me.Button2.Text = "开启上报"
        Me.Button2.Name = "Button2"
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(94, 26)
        Me.Button3.Size = New System.Drawing.Size(80, 28)
        Me.Button3.Text = "读取RTC"
        Me.Button3.Name = "Button3"
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(182, 32)
        Me.Label16.Text = "RTC:"
        Me.Label16.Name = "Label16"
        '
        'DateTimePicker1
        '
        Me.DateTimePicker1.Location = New System.Drawing.Point(216, 29)
        Me.DateTimePicker1.Size = New System.Drawing.Size(160, 21)
        Me.DateTimePicker1.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.DateTimePicker1.CustomFormat = "yyyy-MM-dd HH:mm:ss"
        Me.DateTimePicker1.Name = "DateTimePicker1"
        '
        'CheckBox2
        '
        Me.CheckBox2.AutoSize = True
        Me.CheckBox2.Location = New System.Drawing.Point(384, 31)
        Me.CheckBox2.Text = "电脑时间"
        Me.CheckBox2.Checked = True
        Me.CheckBox2.Name = "CheckBox2"
        '
        'CheckBox1
        '
        Me.CheckBox1.AutoSize = True
        Me.CheckBox1.Location = New System.Drawing.Point(466, 31)
        Me.CheckBox1.Text = "选择时间"
        Me.CheckBox1.Name = "CheckBox1"
        '
        'But_SetRTCTime
        '
        Me.But_SetRTCTime.Location = New System.Drawing.Point(548, 26)
        Me.But_SetRTCTime.Size = New System.Drawing.Size(80, 28)
        Me.But_SetRTCTime.Text = "设置RTC"
        Me.But_SetRTCTime.Name = "But_SetRTCTime"
        '
        'CheckBox3
        '
        Me.CheckBox3.AutoSize = True
        Me.CheckBox3.Location = New System.Drawing.Point(640, 31)
        Me.CheckBox3.Text = "调试输出"
        Me.CheckBox3.Name = "CheckBox3"
        '
        'CheckBox4
        '
        Me.CheckBox4.AutoSize = True
        Me.CheckBox4.Location = New System.Drawing.Point(722, 31)
        Me.CheckBox4.Text = "三防"
        Me.CheckBox4.Name = "CheckBox4"
        '
        'Button7
        '
        Me.Button7.Location = New System.Drawing.Point(790, 26)
        Me.Button7.Size = New System.Drawing.Size(80, 28)
        Me.Button7.Text = "立即测量"
        Me.Button7.Name = "Button7"
        '
        'Label38
        '
        Me.Label38.AutoSize = True
        Me.Label38.Location = New System.Drawing.Point(1020, 48)
        Me.Label38.Text = ""
        Me.Label38.Font = New System.Drawing.Font("Microsoft YaHei", 26.0!, System.Drawing.FontStyle.Bold)
        Me.Label38.Name = "Label38"
        '
        'SplitContainer2
        '
        Me.SplitContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer2.Size = New System.Drawing.Size(1340, 698)
        Me.SplitContainer2.SplitterDistance = 1000
        Me.SplitContainer2.Name = "SplitContainer2"
        Me.SplitContainer2.Panel1.Controls.Add(Me.TabControl1)
        Me.SplitContainer2.Panel2.Controls.Add(Me.SplitContainer3)
        '
        'TabControl1
        '
        Me.TabControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        '
        'TabPage3
        '
        Me.TabPage3.Text = "一键校时"
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Controls.Add(Me.SplitContainer4)
        Me.TabPage3.Controls.Add(Me.ToolStrip1)
        '
        'TabPage1
        '
        Me.TabPage1.Text = "参数设置"
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Controls.Add(Me.GroupBox2)
        '
        'TabPage2
        '
        Me.TabPage2.Text = "日志记录"
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Controls.Add(Me.But_QueryLogInfo)
        Me.TabPage2.Controls.Add(Me.Label17)
        Me.TabPage2.Controls.Add(Me.TextBox9)
        Me.TabPage2.Controls.Add(Me.Label18)
        Me.TabPage2.Controls.Add(Me.TextBox10)
        Me.TabPage2.Controls.Add(Me.Button5)
        Me.TabPage2.Controls.Add(Me.Button6)
        Me.TabPage2.Controls.Add(Me.Grid1)
        Me.TabPage2.Controls.Add(Me.Button4)
        Me.TabPage2.Controls.Add(Me.Button8)
        Me.TabPage2.Controls.Add(Me.CheckBox5)
        '
        'SplitContainer4
        '
        Me.SplitContainer4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer4.Size = New System.Drawing.Size(992, 647)
        Me.SplitContainer4.SplitterDistance = 420
        Me.SplitContainer4.Name = "SplitContainer4"
        Me.SplitContainer4.Panel1.Controls.Add(Me.ProcessTable)
        Me.SplitContainer4.Panel2.Controls.Add(Me.Grid_table)
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Font = New System.Drawing.Font("Microsoft YaHei", 9.0!)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripButton3, Me.ToolStripSeparator1, Me.ToolStripLabel3, Me.ToolStripTextBox1, Me.ToolStripSeparator2, Me.ToolStripButton5, Me.ToolStripButton6, Me.ToolStripButton4, Me.ToolStripSeparator3, Me.ToolStripLabel1, Me.T_CommandAlias, Me.ToolStripLabel2, Me.ToolStripTextBox2, Me.ToolStripButton1, Me.ToolStripComboBox1, Me.ToolStripSeparator4, Me.ToolStripButton2})
        '
        'ToolStripButton3
        '
        Me.ToolStripButton3.Text = "开始校时"
        Me.ToolStripButton3.Name = "ToolStripButton3"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        '
        'ToolStripLabel3
        '
        Me.ToolStripLabel3.Text = "RTC允许误差(秒):"
        Me.ToolStripLabel3.Name = "ToolStripLabel3"
        '
        'ToolStripTextBox1
        '
        Me.ToolStripTextBox1.TextBox.MinimumSize = New System.Drawing.Size(40, 0)
        Me.ToolStripTextBox1.Text = "2"
        Me.ToolStripTextBox1.Name = "ToolStripTextBox1"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        '
        'ToolStripButton5
        '
        Me.ToolStripButton5.Text = "添加行"
        Me.ToolStripButton5.Name = "ToolStripButton5"
        '
        'ToolStripButton6
        '
        Me.ToolStripButton6.Text = "删除行"
        Me.ToolStripButton6.Name = "ToolStripButton6"
        '
        'ToolStripButton4
        '
        Me.ToolStripButton4.Text = "重置流程"
        Me.ToolStripButton4.Name = "ToolStripButton4"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        '
        'ToolStripLabel1
        '
        Me.ToolStripLabel1.Text = "命令别名:"
        Me.ToolStripLabel1.Name = "ToolStripLabel1"
        '
        'T_CommandAlias
        '
        Me.T_CommandAlias.TextBox.MinimumSize = New System.Drawing.Size(80, 0)
        Me.T_CommandAlias.Name = "T_CommandAlias"
        '
        'ToolStripLabel2
        '
        Me.ToolStripLabel2.Text = "命令:"
        Me.ToolStripLabel2.Name = "ToolStripLabel2"
        '
        'ToolStripTextBox2
        '
        Me.ToolStripTextBox2.TextBox.MinimumSize = New System.Drawing.Size(160, 0)
        Me.ToolStripTextBox2.Name = "ToolStripTextBox2"
        '
        'ToolStripButton1
        '
        Me.ToolStripButton1.Text = "添加命令"
        Me.ToolStripButton1.Name = "ToolStripButton1"
        '
        'ToolStripComboBox1
        '
        Me.ToolStripComboBox1.Size = New System.Drawing.Size(120, 25)
        Me.ToolStripComboBox1.Name = "ToolStripComboBox1"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        '
        'ToolStripButton2
        '
        Me.ToolStripButton2.Text = "<<"
        Me.ToolStripButton2.Name = "ToolStripButton2"
        '
        'ProcessTable
        '
        Me.ProcessTable.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ProcessTable.Name = "ProcessTable"
        '
        'Grid_table
        '
        Me.Grid_table.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Grid_table.Name = "Grid_table"
        '
        'GroupBox2
        '
        Me.GroupBox2.Location = New System.Drawing.Point(8, 8)
        Me.GroupBox2.Size = New System.Drawing.Size(640, 420)
        Me.GroupBox2.Text = "设备参数"
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Controls.Add(Me.TextBox6)
        Me.GroupBox2.Controls.Add(Me.Label7)
        Me.GroupBox2.Controls.Add(Me.TextBox13)
        Me.GroupBox2.Controls.Add(Me.Label8)
        Me.GroupBox2.Controls.Add(Me.TextBox7)
        Me.GroupBox2.Controls.Add(Me.Label9)
        Me.GroupBox2.Controls.Add(Me.TextBox8)
        Me.GroupBox2.Controls.Add(Me.Label10)
        Me.GroupBox2.Controls.Add(Me.TextBox14)
        Me.GroupBox2.Controls.Add(Me.Label11)
        Me.GroupBox2.Controls.Add(Me.TextBox1)
        Me.GroupBox2.Controls.Add(Me.Label12)
        Me.GroupBox2.Controls.Add(Me.TextBox2)
        Me.GroupBox2.Controls.Add(Me.Label13)
        Me.GroupBox2.Controls.Add(Me.TextBox3)
        Me.GroupBox2.Controls.Add(Me.Label14)
        Me.GroupBox2.Controls.Add(Me.TextBox4)
        Me.GroupBox2.Controls.Add(Me.Label15)
        Me.GroupBox2.Controls.Add(Me.TextBox5)
        Me.GroupBox2.Controls.Add(Me.Label19)
        Me.GroupBox2.Controls.Add(Me.TextBox11)
        Me.GroupBox2.Controls.Add(Me.Label20)
        Me.GroupBox2.Controls.Add(Me.TextBox12)
        Me.GroupBox2.Controls.Add(Me.Label21)
        Me.GroupBox2.Controls.Add(Me.TextBox15)
        Me.GroupBox2.Controls.Add(Me.Label22)
        Me.GroupBox2.Controls.Add(Me.TextBox16)
        Me.GroupBox2.Controls.Add(Me.Label23)
        Me.GroupBox2.Controls.Add(Me.TextBox19)
        Me.GroupBox2.Controls.Add(Me.Label24)
        Me.GroupBox2.Controls.Add(Me.TextBox20)
        Me.GroupBox2.Controls.Add(Me.Label25)
        Me.GroupBox2.Controls.Add(Me.TextBox17)
        Me.GroupBox2.Controls.Add(Me.Label26)
        Me.GroupBox2.Controls.Add(Me.TextBox18)
        Me.GroupBox2.Controls.Add(Me.Label27)
        Me.GroupBox2.Controls.Add(Me.TextBox21)
        Me.GroupBox2.Controls.Add(Me.Label28)
        Me.GroupBox2.Controls.Add(Me.TextBox22)
        Me.GroupBox2.Controls.Add(Me.Label29)
        Me.GroupBox2.Controls.Add(Me.TextBox23)
        Me.GroupBox2.Controls.Add(Me.Label30)
        Me.GroupBox2.Controls.Add(Me.TextBox24)
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Controls.Add(Me.DateTimeP_RelDate)
        Me.GroupBox2.Controls.Add(Me.Button1)
        Me.GroupBox2.Controls.Add(Me.But_ReleaseDate)
        Me.GroupBox2.Controls.Add(Me.Label31)
        Me.GroupBox2.Controls.Add(Me.Label32)
        Me.GroupBox2.Controls.Add(Me.Label33)
        Me.GroupBox2.Controls.Add(Me.Label34)
        Me.GroupBox2.Controls.Add(Me.Label35)
        Me.GroupBox2.Controls.Add(Me.Label36)
        Me.GroupBox2.Controls.Add(Me.Label37)
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(10, 29)
        Me.Label6.Text = "报警电压 0%:"
        Me.Label6.Name = "Label6"
        '
        'TextBox6
        '
        Me.TextBox6.Location = New System.Drawing.Point(200, 26)
        Me.TextBox6.Size = New System.Drawing.Size(90, 21)
        Me.TextBox6.Name = "TextBox6"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(10, 59)
        Me.Label7.Text = "报警电压 1%:"
        Me.Label7.Name = "Label7"
        '
        'TextBox13
        '
        Me.TextBox13.Location = New System.Drawing.Point(200, 56)
        Me.TextBox13.Size = New System.Drawing.Size(90, 21)
        Me.TextBox13.Name = "TextBox13"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(10, 89)
        Me.Label8.Text = "报警电压 10%:"
        Me.Label8.Name = "Label8"
        '
        'TextBox7
        '
        Me.TextBox7.Location = New System.Drawing.Point(200, 86)
        Me.TextBox7.Size = New System.Drawing.Size(90, 21)
        Me.TextBox7.Name = "TextBox7"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(10, 119)
        Me.Label9.Text = "报警电压 15%:"
        Me.Label9.Name = "Label9"
        '
        'TextBox8
        '
        Me.TextBox8.Location = New System.Drawing.Point(200, 116)
        Me.TextBox8.Size = New System.Drawing.Size(90, 21)
        Me.TextBox8.Name = "TextBox8"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(10, 149)
        Me.Label10.Text = "报警电压 20%:"
        Me.Label10.Name = "Label10"
        '
        'TextBox14
        '
        Me.TextBox14.Location = New System.Drawing.Point(200, 146)
        Me.TextBox14.Size = New System.Drawing.Size(90, 21)
        Me.TextBox14.Name = "TextBox14"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(10, 179)
        Me.Label11.Text = "报警恢复电压 0%:"
        Me.Label11.Name = "Label11"
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(200, 176)
        Me.TextBox1.Size = New System.Drawing.Size(90, 21)
        Me.TextBox1.Name = "TextBox1"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(10, 209)
        Me.Label12.Text = "报警恢复电压 1%:"
        Me.Label12.Name = "Label12"
        '
        'TextBox2
        '
        Me.TextBox2.Location = New System.Drawing.Point(200, 206)
        Me.TextBox2.Size = New System.Drawing.Size(90, 21)
        Me.TextBox2.Name = "TextBox2"
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(10, 239)
        Me.Label13.Text = "报警恢复电压 10%:"
        Me.Label13.Name = "Label13"
        '
        'TextBox3
        '
        Me.TextBox3.Location = New System.Drawing.Point(200, 236)
        Me.TextBox3.Size = New System.Drawing.Size(90, 21)
        Me.TextBox3.Name = "TextBox3"
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(10, 269)
        Me.Label14.Text = "报警恢复电压 15%:"
        Me.Label14.Name = "Label14"
        '
        'TextBox4
        '
        Me.TextBox4.Location = New System.Drawing.Point(200, 266)
        Me.TextBox4.Size = New System.Drawing.Size(90, 21)
        Me.TextBox4.Name = "TextBox4"
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(10, 299)
        Me.Label15.Text = "报警恢复电压 20%:"
        Me.Label15.Name = "Label15"
        '
        'TextBox5
        '
        Me.TextBox5.Location = New System.Drawing.Point(200, 296)
        Me.TextBox5.Size = New System.Drawing.Size(90, 21)
        Me.TextBox5.Name = "TextBox5"
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Location = New System.Drawing.Point(10, 329)
        Me.Label19.Text = "校准0% LEL 下限:"
        Me.Label19.Name = "Label19"
        '
        'TextBox11
        '
        Me.TextBox11.Location = New System.Drawing.Point(200, 326)
        Me.TextBox11.Size = New System.Drawing.Size(90, 21)
        Me.TextBox11.Name = "TextBox11"
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Location = New System.Drawing.Point(325, 29)
        Me.Label20.Text = "校准10% LEL 下限:"
        Me.Label20.Name = "Label20"
        '
        'TextBox12
        '
        Me.TextBox12.Location = New System.Drawing.Point(515, 26)
        Me.TextBox12.Size = New System.Drawing.Size(90, 21)
        Me.TextBox12.Name = "TextBox12"
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.Location = New System.Drawing.Point(325, 59)
        Me.Label21.Text = "铂传感器 0% LEL 上限:"
        Me.Label21.Name = "Label21"
        '
        'TextBox15
        '
        Me.TextBox15.Location = New System.Drawing.Point(515, 56)
        Me.TextBox15.Size = New System.Drawing.Size(90, 21)
        Me.TextBox15.Name = "TextBox15"
        '
        'Label22
        '
        Me.Label22.AutoSize = True
        Me.Label22.Location = New System.Drawing.Point(325, 89)
        Me.Label22.Text = "铂传感器 0% LEL 下限:"
        Me.Label22.Name = "Label22"
        '
        'TextBox16
        '
        Me.TextBox16.Location = New System.Drawing.Point(515, 86)
        Me.TextBox16.Size = New System.Drawing.Size(90, 21)
        Me.TextBox16.Name = "TextBox16"
        '
        'Label23
        '
        Me.Label23.AutoSize = True
        Me.Label23.Location = New System.Drawing.Point(325, 119)
        Me.Label23.Text = "铂传感器 10% LEL 上限:"
        Me.Label23.Name = "Label23"
        '
        'TextBox19
        '
        Me.TextBox19.Location = New System.Drawing.Point(515, 116)
        Me.TextBox19.Size = New System.Drawing.Size(90, 21)
        Me.TextBox19.Name = "TextBox19"
        '
        'Label24
        '
        Me.Label24.AutoSize = True
        Me.Label24.Location = New System.Drawing.Point(325, 149)
        Me.Label24.Text = "铂传感器 10% LEL 下限:"
        Me.Label24.Name = "Label24"
        '
        'TextBox20
        '
        Me.TextBox20.Location = New System.Drawing.Point(515, 146)
        Me.TextBox20.Size = New System.Drawing.Size(90, 21)
        Me.TextBox20.Name = "TextBox20"
        '
        'Label25
        '
        Me.Label25.AutoSize = True
        Me.Label25.Location = New System.Drawing.Point(325, 179)
        Me.Label25.Text = "IGBT传感器 0% LEL 上限:"
        Me.Label25.Name = "Label25"
        '
        'TextBox17
        '
        Me.TextBox17.Location = New System.Drawing.Point(515, 176)
        Me.TextBox17.Size = New System.Drawing.Size(90, 21)
        Me.TextBox17.Name = "TextBox17"
        '
        'Label26
        '
        Me.Label26.AutoSize = True
        Me.Label26.Location = New System.Drawing.Point(325, 209)
        Me.Label26.Text = "IGBT传感器 0% LEL 下限:"
        Me.Label26.Name = "Label26"
        '
        'TextBox18
        '
        Me.TextBox18.Location = New System.Drawing.Point(515, 206)
        Me.TextBox18.Size = New System.Drawing.Size(90, 21)
        Me.TextBox18.Name = "TextBox18"
        '
        'Label27
        '
        Me.Label27.AutoSize = True
        Me.Label27.Location = New System.Drawing.Point(325, 239)
        Me.Label27.Text = "泄露条件1 基准值倍数:"
        Me.Label27.Name = "Label27"
        '
        'TextBox21
        '
        Me.TextBox21.Location = New System.Drawing.Point(515, 236)
        Me.TextBox21.Size = New System.Drawing.Size(90, 21)
        Me.TextBox21.Name = "TextBox21"
        '
        'Label28
        '
        Me.Label28.AutoSize = True
        Me.Label28.Location = New System.Drawing.Point(325, 269)
        Me.Label28.Text = "泄露条件1 消抖时间(秒):"
        Me.Label28.Name = "Label28"
        '
        'TextBox22
        '
        Me.TextBox22.Location = New System.Drawing.Point(515, 266)
        Me.TextBox22.Size = New System.Drawing.Size(90, 21)
        Me.TextBox22.Name = "TextBox22"
        '
        'Label29
        '
        Me.Label29.AutoSize = True
        Me.Label29.Location = New System.Drawing.Point(325, 299)
        Me.Label29.Text = "泄露条件2 基准值倍数:"
        Me.Label29.Name = "Label29"
        '
        'TextBox23
        '
        Me.TextBox23.Location = New System.Drawing.Point(515, 296)
        Me.TextBox23.Size = New System.Drawing.Size(90, 21)
        Me.TextBox23.Name = "TextBox23"
        '
        'Label30
        '
        Me.Label30.AutoSize = True
        Me.Label30.Location = New System.Drawing.Point(325, 329)
        Me.Label30.Text = "泄露条件2 消抖时间(分):"
        Me.Label30.Name = "Label30"
        '
        'TextBox24
        '
        Me.TextBox24.Location = New System.Drawing.Point(515, 326)
        Me.TextBox24.Size = New System.Drawing.Size(90, 21)
        Me.TextBox24.Name = "TextBox24"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(10, 367)
        Me.Label5.Text = "生产时间:"
        Me.Label5.Name = "Label5"
        '
        'DateTimeP_RelDate
        '
        Me.DateTimeP_RelDate.Location = New System.Drawing.Point(200, 364)
        Me.DateTimeP_RelDate.Size = New System.Drawing.Size(160, 21)
        Me.DateTimeP_RelDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.DateTimeP_RelDate.CustomFormat = "yyyy-MM-dd HH:mm:ss"
        Me.DateTimeP_RelDate.Name = "DateTimeP_RelDate"
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(380, 360)
        Me.Button1.Size = New System.Drawing.Size(90, 28)
        Me.Button1.Text = "读取参数"
        Me.Button1.Name = "Button1"
        '
        'But_ReleaseDate
        '
        Me.But_ReleaseDate.Location = New System.Drawing.Point(480, 360)
        Me.But_ReleaseDate.Size = New System.Drawing.Size(90, 28)
        Me.But_ReleaseDate.Text = "写入参数"
        Me.But_ReleaseDate.Name = "But_ReleaseDate"
        '
        'But_QueryLogInfo
        '
        Me.But_QueryLogInfo.Location = New System.Drawing.Point(8, 8)
        Me.But_QueryLogInfo.Size = New System.Drawing.Size(100, 28)
        Me.But_QueryLogInfo.Text = "查询日志信息"
        Me.But_QueryLogInfo.Name = "But_QueryLogInfo"
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(116, 14)
        Me.Label17.Text = "日志数量:"
        Me.Label17.Name = "Label17"
        '
        'TextBox9
        '
        Me.TextBox9.Location = New System.Drawing.Point(180, 11)
        Me.TextBox9.Size = New System.Drawing.Size(60, 21)
        Me.TextBox9.Name = "TextBox9"
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(250, 14)
        Me.Label18.Text = "日志索引:"
        Me.Label18.Name = "Label18"
        '
        'TextBox10
        '
        Me.TextBox10.Location = New System.Drawing.Point(314, 11)
        Me.TextBox10.Size = New System.Drawing.Size(60, 21)
        Me.TextBox10.Text = "1"
        Me.TextBox10.Name = "TextBox10"
        '
        'Button5
        '
        Me.Button5.Location = New System.Drawing.Point(384, 8)
        Me.Button5.Size = New System.Drawing.Size(90, 28)
        Me.Button5.Text = "读取日志"
        Me.Button5.Name = "Button5"
        '
        'Button6
        '
        Me.Button6.Location = New System.Drawing.Point(480, 8)
        Me.Button6.Size = New System.Drawing.Size(90, 28)
        Me.Button6.Text = "一键查询"
        Me.Button6.Name = "Button6"
        '
        'Grid1
        '
        Me.Grid1.Location = New System.Drawing.Point(8, 44)
        Me.Grid1.Size = New System.Drawing.Size(870, 520)
        Me.Grid1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Grid1.Name = "Grid1"
        '
        'SplitContainer3
        '
        Me.SplitContainer3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer3.Size = New System.Drawing.Size(336, 698)
        Me.SplitContainer3.Orientation = System.Windows.Forms.Orientation.Horizontal
        Me.SplitContainer3.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.SplitContainer3.SplitterDistance = 660
        Me.SplitContainer3.Name = "SplitContainer3"
        Me.SplitContainer3.Panel1.Controls.Add(Me.RichTextBox1)
        Me.SplitContainer3.Panel2.Controls.Add(Me.Button24)
        '
        'RichTextBox1
        '
        Me.RichTextBox1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RichTextBox1.Name = "RichTextBox1"
        '
        'Button24
        '
        Me.Button24.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Button24.Text = "清空"
        Me.Button24.Name = "Button24"
        '
        'Label31
        '
        Me.Label31.AutoSize = True
        Me.Label31.Location = New System.Drawing.Point(0, 0)
        Me.Label31.Text = ""
        Me.Label31.Visible = False
        Me.Label31.Name = "Label31"
        '
        'Label32
        '
        Me.Label32.AutoSize = True
        Me.Label32.Location = New System.Drawing.Point(0, 0)
        Me.Label32.Text = ""
        Me.Label32.Visible = False
        Me.Label32.Name = "Label32"
        '
        'Label33
        '
        Me.Label33.AutoSize = True
        Me.Label33.Location = New System.Drawing.Point(0, 0)
        Me.Label33.Text = ""
        Me.Label33.Visible = False
        Me.Label33.Name = "Label33"
        '
        'Label34
        '
        Me.Label34.AutoSize = True
        Me.Label34.Location = New System.Drawing.Point(0, 0)
        Me.Label34.Text = ""
        Me.Label34.Visible = False
        Me.Label34.Name = "Label34"
        '
        'Label35
        '
        Me.Label35.AutoSize = True
        Me.Label35.Location = New System.Drawing.Point(0, 0)
        Me.Label35.Text = ""
        Me.Label35.Visible = False
        Me.Label35.Name = "Label35"
        '
        'Label36
        '
        Me.Label36.AutoSize = True
        Me.Label36.Location = New System.Drawing.Point(0, 0)
        Me.Label36.Text = ""
        Me.Label36.Visible = False
        Me.Label36.Name = "Label36"
        '
        'Label37
        '
        Me.Label37.AutoSize = True
        Me.Label37.Location = New System.Drawing.Point(0, 0)
        Me.Label37.Text = ""
        Me.Label37.Visible = False
        Me.Label37.Name = "Label37"
        '
        'Button4
        '
        Me.Button4.Location = New System.Drawing.Point(0, 0)
        Me.Button4.Size = New System.Drawing.Size(90, 28)
        Me.Button4.Text = ""
        Me.Button4.Visible = False
        Me.Button4.Name = "Button4"
        '
        'Button8
        '
        Me.Button8.Location = New System.Drawing.Point(0, 0)
        Me.Button8.Size = New System.Drawing.Size(90, 28)
        Me.Button8.Text = ""
        Me.Button8.Visible = False
        Me.Button8.Name = "Button8"
        '
        'CheckBox5
        '
        Me.CheckBox5.AutoSize = True
        Me.CheckBox5.Location = New System.Drawing.Point(0, 0)
        Me.CheckBox5.Text = ""
        Me.CheckBox5.Visible = False
        Me.CheckBox5.Name = "CheckBox5"
        '
        'Timer2
        '
        Me.Timer2.Interval = 1000
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1340, 820)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Name = "Form1"
        Me.Text = "NT530校时工具"
        Me.SplitContainer3.Panel1.ResumeLayout(False)
        Me.SplitContainer3.Panel2.ResumeLayout(False)
        Me.SplitContainer3.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.SplitContainer4.Panel1.ResumeLayout(False)
        Me.SplitContainer4.Panel2.ResumeLayout(False)
        Me.SplitContainer4.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage3.PerformLayout()
        Me.TabControl1.ResumeLayout(False)
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        Me.SplitContainer2.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub


    Friend WithEvents LblSerialPortName As Label
    Friend WithEvents LblSerialPortBaud As Label
    Friend WithEvents ComboBox8 As ComboBox
    Friend WithEvents ComboBox9 As ComboBox
    Friend WithEvents Button19 As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents SerialPort As IO.Ports.SerialPort
    Friend WithEvents SplitContainer1 As SplitContainer
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Lab_DeviceTime As Label
    Friend WithEvents Lab_WorkTime As Label
    Friend WithEvents Lab_mol As Label
    Friend WithEvents Lab_DeviceState As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents But_SetRTCTime As Button
    Friend WithEvents DateTimeP_RelDate As DateTimePicker
    Friend WithEvents But_ReleaseDate As Button
    Friend WithEvents Label5 As Label
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents Label8 As Label
    Friend WithEvents Label7 As Label
    Friend WithEvents TextBox2 As TextBox
    Friend WithEvents TextBox3 As TextBox
    Friend WithEvents TextBox1 As TextBox
    Friend WithEvents Label12 As Label
    Friend WithEvents Label11 As Label
    Friend WithEvents TextBox6 As TextBox
    Friend WithEvents TextBox4 As TextBox
    Friend WithEvents TextBox5 As TextBox
    Friend WithEvents Label14 As Label
    Friend WithEvents Label13 As Label
    Friend WithEvents TabControl1 As TabControl
    Friend WithEvents TabPage1 As TabPage
    Friend WithEvents TabPage2 As TabPage
    Friend WithEvents Button1 As Button
    Friend WithEvents DateTimePicker1 As DateTimePicker
    Friend WithEvents CheckBox2 As CheckBox
    Friend WithEvents CheckBox1 As CheckBox
    Friend WithEvents Label17 As Label
    Friend WithEvents Label16 As Label
    Friend WithEvents But_QueryLogInfo As Button
    Friend WithEvents Button2 As Button
    Friend WithEvents Button3 As Button
    Friend WithEvents Button4 As Button
    Friend WithEvents TextBox10 As TextBox
    Friend WithEvents TextBox9 As TextBox
    Friend WithEvents Label18 As Label
    Friend WithEvents Button5 As Button
    Friend WithEvents Button6 As Button
    Friend WithEvents FileSystemWatcher1 As System.IO.FileSystemWatcher
    Friend WithEvents FileSystemWatcher2 As System.IO.FileSystemWatcher
    Friend WithEvents Grid1 As FlexCell.Grid
    Friend WithEvents TextBox11 As TextBox
    Friend WithEvents Label19 As Label
    Friend WithEvents TextBox13 As TextBox
    Friend WithEvents TextBox12 As TextBox
    Friend WithEvents Label21 As Label
    Friend WithEvents Label20 As Label
    Friend WithEvents Label22 As Label
    Friend WithEvents CheckBox3 As CheckBox
    Friend WithEvents Button7 As Button
    Friend WithEvents TextBox8 As TextBox
    Friend WithEvents TextBox14 As TextBox
End Class
