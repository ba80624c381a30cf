''' <summary>The rules the calibration run rests on: resends, the check byte and storing a result.</summary>
Public Class RuleTests

    <Fact>
    Public Sub SendNode_ResendsAfterTimeoutAndGivesUpAfterThreeSends()
        ' A fresh node has not been sent yet, so it already asks for a send.
        Dim node As New SendNode({&HAE})
        Assert.True(node.NeedResend())
        node.SendRefresh()
        node.ResendRefresh()
        Assert.Equal(1, node.SendCount)
        Assert.False(node.NeedResend())
        ' Backdating SendTime by two seconds puts the node past its resend wait, which turns
        ' NeedResend back on.
        node.SendTime = Date.Now.AddSeconds(-2)
        Assert.True(node.NeedResend())
        ' Two more sends make three. After that NeedResend stays false, and the node reports 发送失败
        ' with RecvStatus 2.
        node.ResendRefresh()
        node.ResendRefresh()
        Assert.False(node.NeedResend())
        Assert.Equal(SendNode.SendStateEnumeration.发送失败, CType(node.SendStatus, SendNode.SendStateEnumeration))
        Assert.Equal(2, node.RecvStatus)
        ' Once a reply has come in through RecvRefresh, the node does not ask to resend, even with
        ' SendTime past the wait.
        Dim answered As New SendNode({&HAE})
        answered.ResendRefresh()
        answered.SendTime = Date.Now.AddSeconds(-2)
        answered.RecvRefresh({1})
        Assert.False(answered.NeedResend())
    End Sub

    <Fact>
    Public Sub GetSumCheckMod_MakesTheFrameAddUpToFF()
        Dim f = Ui.Run(Function() New Form1())
        ' 1 + 2 + 3 = 6, and 6 + &HF9 = &HFF, so the check byte is 255 minus the byte sum mod 256.
        Assert.Equal(CByte(&HF9), f.GetSumCheckMod({1, 2, 3}))
        Dim frame As Byte() = {&HAE, 8, 0, 2, 1, 0, 0, &HEA, &H55}
        ' Only the first 8 bytes count, which leaves &H55 out. With slot 2 still zero they add to
        ' 419; 419 mod 256 = 163, and 255 − 163 = 92 = &H5C, the check byte the RTC frame below
        ' carries.
        frame(2) = f.GetSumCheckMod(frame, 8)
        Assert.Equal(&HFF, frame.Take(8).Sum(Function(b) CInt(b)) Mod 256)
    End Sub

    ''' <summary>
    ''' Builds a node that was sent once and answered with reply.
    ''' </summary>
    Private Shared Function Answered(sent As Byte(), reply As Byte()) As SendNode
        Dim node As New SendNode(sent)
        node.ResendRefresh()
        node.RecvRefresh(reply)
        Return node
    End Function

    <Fact>
    Public Sub StoreTestData_StoppedRunStoresNothingAndACompletedRunLandsInSqlite()
        Dim f = Ui.StartForm()
        Try
            ' The reply bytes &H26 &H12 &H16 &H10 &H20 &H30 are read digit for digit as 2026-12-16
            ' 10:20:30, and the 3 after them becomes RTC星期.
            f.SendNodes.Add(("读取RTC时间", Answered({&HAE, 8, &H5C, 2, 1, 0, 0, &HEA}, {&HAE, 14, 0, 2, 1, 0, &H26, &H12, &H16, &H10, &H20, &H30, 3, &HEA})))
            f.SendNodes.Add(("读取软件版本号", Answered({&HAE, 8, &H5B, 2, 3, 0, 0, &HEA}, {&HAE, 18, 0, 2, 3, &H12, 3, &H12, 2, 1, 0, &H12, 2, 2, &HAB, &HCD, &HEA})))
            ' With IsStopTest set, nothing is stored and the grid keeps only its header row.
            f.IsStopTest = True
            Assert.Equal("测试被停止！", f.StoreTestDataInTheDatabase())
            Assert.Equal(1, Ui.Run(Function() f.Grid_table.Rows))

            f.IsStopTest = False
            f.StoreTestDataInTheDatabase()
            Ui.Run(Sub()
                       Assert.Equal(2, f.Grid_table.Rows)
                       Assert.Equal("1", f.Grid_table.Cell(1, Form1.TableEnum.测试结果).Text)
                       Assert.Equal("2026-12-16 10:20:30", f.Grid_table.Cell(1, Form1.TableEnum.RTC时间).Text)
                   End Sub)
            Dim row = StartTests.SqliteTable("SELECT * FROM calibrationtest").Rows(0)
            Assert.Equal("成功", row("测试信息"))
            Assert.Equal("2026-12-16 10:20:30", row("RTC时间"))
            Assert.Equal("3", row("RTC星期"))
            Assert.Equal("12", row("软件版本号"))
            Assert.Equal("530", row("设备类型ID"))
            Assert.Equal("AB CD ", row("UUID"))
        Finally
            Ui.Close(f)
        End Try
    End Sub
End Class
