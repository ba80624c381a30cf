Imports System.Reflection

''' <summary>The command set and the process table, edited as a user edits them.</summary>
Public Class CommandSetTests

    ''' <summary>Opens the process table's pane, as the advanced view does.</summary>
    Private Shared Function StartWithTable() As Form1
        Dim f = Ui.StartForm()
        Ui.Run(Sub() f.SplitContainer4.Panel1Collapsed = False)
        Return f
    End Function

    <Fact>
    Public Sub CommandSet_AddsAnAliasThatTheTableFillsIn()
        Dim f = StartWithTable()
        Try
            Ui.Run(Sub()
                       f.T_CommandAlias.Text = "读取软件版本号"
                       ' 0Z is not a hex pair, so the box turns its text red.
                       f.ToolStripTextBox2.Text = "AE 08 5B 0Z"
                       Assert.Equal(Color.Red, f.ToolStripTextBox2.ForeColor)
                   End Sub)
            Ui.Press(f.ToolStripButton1)   ' red text is not added
            Assert.False(f.CommandSetDic.ContainsKey("读取软件版本号"))
            ' Fifteen hex digits leave the last byte half written.
            Ui.Run(Sub() f.ToolStripTextBox2.Text = "AE 08 5B 02 03 00 00 E")
            Ui.Press(f.ToolStripButton1)   ' nor an odd number of digits
            Assert.False(f.CommandSetDic.ContainsKey("读取软件版本号"))
            Ui.Run(Sub()
                       ' Lower-case digits are accepted and turn the text black; the table later
                       ' shows them in upper case.
                       f.ToolStripTextBox2.Text = "ae 08 5b 02 03 00 00 ea"
                       Assert.Equal(Color.Black, f.ToolStripTextBox2.ForeColor)
                   End Sub)
            Ui.Press(f.ToolStripButton1)
            ' The drop-down handler fills ToolStripComboBox1 from the command set, so the new
            ' alias is listed only after it runs.
            Ui.CallPrivate(f, "ToolStripComboBox1_DropDown", Nothing, EventArgs.Empty)
            Assert.Contains("读取软件版本号", Ui.Run(Function() f.ToolStripComboBox1.Items.Cast(Of String)().ToList()))

            Ui.Press(f.ToolStripButton5)
            ' Clicking column 2 of the new row opens its alias combo, and the code below commits
            ' the pick.
            Ui.ClickCell(f.ProcessTable, 1, 2)
            Dim combo = f.ProcessTable.ComboBox(2)
            Ui.Run(Sub()
                       combo.SelectedIndex = combo.Items.IndexOf("读取软件版本号")
                       GetType(ComboBox).GetMethod("OnSelectionChangeCommitted", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(combo, {EventArgs.Empty})
                   End Sub)
            ' Committing the pick writes the alias's frame into column 3.
            Assert.True(Ui.WaitFor(Function() f.ProcessTable.Cell(1, 3).Text = "AE 08 5B 02 03 00 00 EA", 3))
            Assert.Equal("读取软件版本号", Ui.Run(Function() f.ProcessTable.Cell(1, 2).Text))
        Finally
            Ui.Close(f)
        End Try
    End Sub

    <Fact>
    Public Sub ProcessTable_AddsInsertsDeletesAndResetsAroundTheActiveRow()
        Dim f = StartWithTable()
        Try
            Ui.Press(f.ToolStripButton5)
            Ui.Press(f.ToolStripButton5)
            ' The column 1 click checks row 2 and makes it active. The column 3 click keeps it
            ' active without opening the column 2 combo.
            Ui.ClickCell(f.ProcessTable, 2, 1)
            Ui.ClickCell(f.ProcessTable, 2, 3)
            Ui.Run(Sub()
                       Assert.Equal(3, f.ProcessTable.Rows)
                       Assert.Equal("1", f.ProcessTable.Cell(2, 1).Text)
                       Assert.Equal(2, f.ProcessTable.ActiveCell.Row)
                       Assert.False(f.ProcessTable.ComboBox(2).Visible)
                   End Sub)
            ' With row 2 active, the new row goes in at row 2, which moves the checked row to row
            ' 3.
            Ui.Press(f.ToolStripButton5)
            Ui.Run(Sub()
                       Assert.Equal(4, f.ProcessTable.Rows)
                       Assert.Equal("1", f.ProcessTable.Cell(3, 1).Text)
                   End Sub)
            Ui.ClickCell(f.ProcessTable, 3, 3)
            ' Deleting the active checked row leaves the unchecked inserted row at row 2.
            Ui.Press(f.ToolStripButton6)
            Ui.Run(Sub()
                       Assert.Equal(3, f.ProcessTable.Rows)
                       Assert.Equal("", f.ProcessTable.Cell(2, 1).Text)
                   End Sub)
            ' Reset keeps only the header row.
            Ui.Press(f.ToolStripButton4)
            Assert.Equal(1, Ui.Run(Function() f.ProcessTable.Rows))
        Finally
            Ui.Close(f)
        End Try
    End Sub
End Class

''' <summary>ToolStripTextBox1: the RTC tolerance of the run (MaxTimeDiff).</summary>
Public Class ToleranceTests
    <Fact>
    Public Sub Tolerance_TakesDigitsOnlyAndFallsBackToTwo()
        Dim f = Ui.StartForm()
        Try
            Dim letter As New KeyPressEventArgs("a"c)
            ' A letter comes back marked handled, so it never reaches the box.
            Ui.CallPrivate(f, "ToolStripTextBox1_KeyPress", Nothing, letter)
            Assert.True(letter.Handled)
            Ui.Run(Sub() f.ToolStripTextBox1.Text = "5")
            Assert.Equal(5, f.MaxTimeDiff)
            ' Empty text falls back to 2, both in the box and in MaxTimeDiff.
            Ui.Run(Sub() f.ToolStripTextBox1.Text = "")
            Assert.Equal("2", Ui.Run(Function() f.ToolStripTextBox1.Text))
            Assert.Equal(2, f.MaxTimeDiff)
        Finally
            Ui.Close(f)
        End Try
    End Sub
End Class
