Option Explicit On

Imports FlexCell
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "字段定义"

#End Region

    'Windows 窗体设计器所必需的

#Region "命令集委托函数"
    Private Sub ToolStripComboBox1_DropDown(sender As Object, e As EventArgs) Handles ToolStripComboBox1.DropDown

        If IsNothing(CommandSetDic) OrElse CommandSetDic.Count = 0 Then
            Exit Sub
        End If

        ToolStripComboBox1.Items.Clear()
        ToolStripComboBox1.Items.AddRange(CommandSetDic.Keys.ToArray)

    End Sub

    Private Sub ProcessTable_CellChange(Sender As Object, e As Grid.CellChangeEventArgs) Handles ProcessTable.CellChange
        If e.Row = 0 Then Return

        Select Case e.Col
            Case 2
                If CommandSetDic.ContainsKey(ProcessTable.Cell(e.Row, 2).Text.Trim) Then
                    Dim commandbuff = CommandSetDic(ProcessTable.Cell(e.Row, 2).Text.Trim)
                    Dim commandStr = ByteArrayToHexString(commandbuff)
                    ProcessTable.Cell(e.Row, 3).Text = commandStr
                ElseIf ProcessTable.Cell(e.Row, 2).Text.Trim <> "" Then
                    MsgBox("命令别名不存在,请先添加别名和对应命令到命令集，再调用！！")
                    ProcessTable.Cell(e.Row, 2).Text = ""
                End If
        End Select
    End Sub
#End Region

#Region "菜单和工具栏事件"
    Private Sub ToolStripButton5_Click(sender As Object, e As EventArgs) Handles ToolStripButton5.Click
        If ProcessTable.ActiveCell.Row < 1 Then
            ProcessTable.AddItem("", True)
        Else
            ProcessTable.InsertRow(ProcessTable.ActiveCell.Row, 1)
        End If
    End Sub

    Private Sub ToolStripButton6_Click(sender As Object, e As EventArgs) Handles ToolStripButton6.Click
        If ProcessTable.ActiveCell.Row < 1 Then
            ProcessTable.Row(ProcessTable.Rows - 1).Delete()
        Else
            ProcessTable.Row(ProcessTable.ActiveCell.Row).Delete()
        End If
    End Sub

    Private Sub ToolStripButton4_Click(sender As Object, e As EventArgs) Handles ToolStripButton4.Click
        InitLoadProcessTable(False)
    End Sub

#End Region

#Region "保存当前配置信息"

    Private Sub Form1_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        My.Settings.SerialPortName = ComboBox8.Text
        My.Settings.SInTime = CInt(ToolStripTextBox1.Text)
        My.Settings.Save()

        Timer2.Stop()
        Timer1.Stop()

        SaveCommandSetDic()
    End Sub
#End Region

#Region "实时更新时间定时器事件"


    Private Sub Timer2_Tick(sender As Object, e As EventArgs) Handles Timer2.Tick
        Label39.Text = Now.ToString("yyyy-MM-dd")
        Label40.Text = Now.ToString("HH:mm:ss")
        Select Case Now.DayOfWeek
            Case DayOfWeek.Sunday, 7 : Label41.Text = "星期日"
            Case DayOfWeek.Monday : Label41.Text = "星期一"
            Case DayOfWeek.Tuesday : Label41.Text = "星期二"
            Case DayOfWeek.Wednesday : Label41.Text = "星期三"
            Case DayOfWeek.Thursday : Label41.Text = "星期四"
            Case DayOfWeek.Friday : Label41.Text = "星期五"
            Case DayOfWeek.Saturday : Label41.Text = "星期六"
        End Select
    End Sub

#End Region


    Private Sub ToolStripTextBox1_KeyPress(sender As Object, e As KeyPressEventArgs) Handles ToolStripTextBox1.KeyPress
        If (e.KeyChar < "0" OrElse e.KeyChar > "9") Then
            e.Handled = True
        End If
    End Sub

    Private Sub ToolStripTextBox1_TextChanged(sender As Object, e As EventArgs) Handles ToolStripTextBox1.TextChanged
        If Integer.TryParse(ToolStripTextBox1.Text, MaxTimeDiff) Then

        Else
            ToolStripTextBox1.Text = "2"
            MaxTimeDiff = 2
        End If
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
End Class
