Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Keeps each part of one timestamp as a separate integer field.
    ''' </summary>
    Public Class LOG_DATE
        Public year As Integer '年
        Public month As Integer '月
        Public day As Integer '日
        Public hour As Integer '时
        Public minute As Integer '分
        Public second As Integer '秒
        Public millisecond As Integer '毫秒
    End Class

    ''' <summary>
    ''' One log entry: the raw bytes as received, then the fields taken from them and the parsed
    ''' text.
    ''' </summary>
    Public Class LOG_Data_List
        Public original_data As Byte()
        Public sn As Byte
        Public time As DateTime
        Public type As Byte
        Public para_data() As Byte
        Public parsing As String
    End Class

    ''' <summary>
    ''' Member order is the grid column index, so inserting a member shifts every later column.
    ''' </summary>
    Public Enum form_grid1
        sn '0
        data_date '1
        data_parsing  '2
    End Enum

    ''' <summary>
    ''' Values count up from 0 in declaration order, so reordering or inserting a member changes
    ''' every later value.
    ''' </summary>
    Public Enum TableEnum
        'TEST_RECORD
        ID '（ID，整数类型）
        测试时间 '（Record_Time，文本类型，格式化为yyyy-MM-dd HH:mm:ss）
        测试结果 '（Result，文本类型）
        测试信息 '（Info，文本类型）

        'DEVICE
        RTC时间 '（Device_Time，文本类型，格式化为yyyy-MM-dd HH:mm:ss）
        RTC星期 '（Device_Week，整数类型）
        校准结果 '（Digital_0，整数类型）

        稳定消抖时间_秒 '（Stable_Debounce_Time，整数类型）
        背景值滤波长度_秒 '（Background_Filter_length，整数类型）
        传感器极大值 '（Sensor_Max，整数类型）
        传感器极小值 '（Sensor_Min，整数类型）
        预热时间_分 '（Digital_34，整数类型）

        ADC_LEV_10 '（ADC_LEV_10，整数类型）
        ADC_LEV_0 '（ADC_LEV_0，整数类型）

        触发_消抖次数 '（Alarm_Trigger_Debounce_Time，整数类型）
        释放_消抖次数 '（Alarm_Release_Debounce_Time，整数类型）
        稳定阈值 '（Stable_Threshold，整数类型）
        报警点提前量 '（Digital_37，整数类型）

        校准超时_秒 '（Calibration_Timeout，整数类型）
        校准最小值_LEV_0 '（Digital_9，整数类型）
        校准最小值_LEV_10 '（Calibiration_Min_Threshold_H，整数类型）
        校准最小值_差值 '（Calibiration_Min_Threshold_L，整数类型）

        校准最大值_LEV_0  '（Digital_10，整数类型）
        校准最大值_LEV_10 '（Calibiration_Max_Threshold_H，整数类型）
        校准最大值_差值 '（Calibiration_Max_Threshold_L，整数类型）

        泄露恢复正常_条件1 '（Digital_23，整数类型）
        泄露恢复正常_条件2 '（Digital_24，整数类型）
        泄露恢复正常_条件1消抖时间_秒 '（Digital_25，整数类型）
        泄露恢复正常_条件2消抖时间_分 '（Digital_26，整数类型）

        设备生产时间 '（ProductTime，文本类型，格式化为"20" + ProductTime.Substring(0, 2) + "年" + ProductTime.Substring(2, 2) + "月" + ProductTime.Substring(4, 2) + "日" + ProductTime.Substring(6, 2) + "时"）
        软件版本号 '（Soft_Ver，文本类型）
        硬件版本号 '（Hw_Ver，文本类型）
        设备类型ID '（Device_type_id，整数类型或文本类型）
        厂牌ID '（brand_id，整数类型或文本类型）
        机型ID '（device_id，整数类型或文本类型）
        UUID '（uuid，文本类型）

        '检测信息
        状态机 '（MainSM，文本类型）
        实时值 '（Real，整数类型）
        背景值 '（ABS，整数类型）
        基底值 '（D0，整数类型）
        差值 '（Delta，整数类型）
        ''' <summary>
        ''' LEL is shown with a percent sign appended, and the percentage items below are multiplied
        ''' by 100 first, e.g. 0.25 shows as 25%.
        ''' </summary>
        LEL百分比 '（LEL，文本类型，格式化为 LEL百分比 + "%"）
        稳定状态 '（Digital_80，文本类型）
        基底值差值百分比1 '（PerAbsBase，文本类型，格式为PerAbsBase * 100 + "%"）
        基底值差值百分比2 '（Digital_81，文本类型，格式为Digital_81 * 100 + "%"）

        '其他

        温度 '（Temperature，浮点数类型，计算公式为Temperature / 10.0）

        服务器key
        服务器ClientId
        设备key
        设备ClientId

        ''' <summary>
        ''' Must stay last: its value equals the number of members above it, e.g. 3 members give MAX
        ''' = 3.
        ''' </summary>
        MAX
    End Enum

    Public Delegate Sub DelegateWriteToTable(ByVal dic As Dictionary(Of String, String))

    Public Delegate Sub delegateToolStripButton3()
    Public Delegate Sub delegateRefreshCaptureText(ByVal Textcolor As System.Drawing.Color, ByVal Textstr As String)

    Public Delegate Sub RefreshBuff_Show(ByVal buff As Byte())
    Public Delegate Sub RefreshState_Show(ByVal state As Byte)
    Public Delegate Sub RefreshVal_Show(ByVal state As Integer)

End Class
