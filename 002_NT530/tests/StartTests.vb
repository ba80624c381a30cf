''' <summary>What Form1_Load leaves on screen and on disk.</summary>
Public Class StartTests

    ''' <summary>
    ''' The backslash path is taken as written, relative to the working folder that StartForm makes
    ''' fresh, so each test reads its own database. Each call opens and disposes its own connection.
    ''' </summary>
    Public Shared Function SqliteTable(sql As String) As DataTable
        Using db As New DbExecutor(DbExecutor.DbTypeEnum.Sqlite, "Data Source=C:\NT2406_Tool\SQlitedb\test.db")
            db.Open()
            Return db.ExecuteDataTable(sql, False)
        End Using
    End Function

    <Fact>
    Public Sub Start_LoadsTablesAndHidesTheAdvancedView()
        Dim f = Ui.StartForm()
        Try
            ' Control properties are read inside Ui.Run, on the thread that owns the form.
            Ui.Run(Sub()
                       Assert.Equal("NT530校时工具(1.0.0)", f.Text)
                       ' Form1_Load leaves the command table at this forward-slash path, and
                       ' StartForm links the backslash name to it.
                       Assert.True(System.IO.File.Exists("C:/NT2406_Tool/CommandSetDic.flx"))
                       Assert.Equal("4800", f.ComboBox9.Text)
                       Assert.Equal("3500", f.TextBox7.Text)
                       Assert.Equal(50, f.Grid_table.Cols)
                       For i = 0 To 49
                           ' Header row 0 names all 50 columns after TableEnum, in its order.
                           Assert.Equal([Enum].GetName(GetType(Form1.TableEnum), i), f.Grid_table.Cell(0, i).Text)
                       Next
                       Assert.Equal(5, f.ProcessTable.Cols)
                       Assert.Equal("命令别名", f.ProcessTable.Cell(0, 2).Text)
                       Assert.Equal(FlexCell.CellTypeEnum.CheckBox, f.ProcessTable.Column(1).CellType)
                       Assert.Equal(FlexCell.CellTypeEnum.ComboBox, f.ProcessTable.Column(2).CellType)
                       Assert.True(f.ProcessTable.Column(3).Locked)
                       Assert.True(f.CommandSetDic.ContainsKey("获取服务器key"))
                       Assert.Equal(">>", f.ToolStripButton2.Text)
                       Assert.False(f.GroupBox1.Visible)
                       ' The advanced view's tab page is taken off its tab control, not only
                       ' hidden.
                       Assert.Null(f.TabPage1.Parent)
                       Assert.True(f.Grid_table.Column(6).Visible)
                       Assert.False(f.Grid_table.Column(7).Visible)
                   End Sub)
            Assert.Equal(1, SqliteTable("SELECT name FROM sqlite_master WHERE name = 'calibrationtest'").Rows.Count)
            ' Label40 may be filled after loading, so it is polled for up to three seconds.
            Assert.True(Ui.WaitFor(Function() f.Label40.Text <> "", 3))
        Finally
            Ui.Close(f)
        End Try
    End Sub
End Class
