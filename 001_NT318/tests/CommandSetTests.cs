/*
 * Drives Form1's command-set editor and process table through Ui's helpers, checking the
 * dictionary and grid the form keeps. Each test starts its own form in a fresh working folder and
 * closes it in finally, so a failed assertion does not leave a form open on the UI thread that
 * every later test shares.
 */
using System.Drawing;
using NT318校时工具;
using Xunit;

namespace NT318.Tests
{
    /// <summary>The command set and the process table, edited as a user edits them.</summary>
    public class CommandSetTests
    {
        /// <summary>
        /// The hex box recolours itself and sets TextBox2check as text is typed, and
        /// ToolStripButton1 adds the alias only for valid hex. Two rejected presses must leave
        /// CommandSetDic without the key before the valid one adds it.
        /// </summary>
        [Fact]
        public void CommandSet_MarksNonHexText_AndAddsAnAlias()
        {
            var f = Ui.StartForm();
            try
            {
                Ui.Run(() =>
                {
                    // The alias has spaces on both sides, yet the key is found below without them,
                    // so the form trims the alias before storing it.
                    f.T_CommandAlias.Text = " 读取软件版本号 ";
                    f.ToolStripTextBox2.Text = "AE 08 5A 0Z";
                    Assert.Equal((Color.Red, false), (f.ToolStripTextBox2.ForeColor, f.TextBox2check));
                });
                Ui.Press(f.ToolStripButton1);   // red text is not added
                Assert.False(f.CommandSetDic.ContainsKey("读取软件版本号"));
                // Every character here is hex, but there are 15 digits (seven pairs and a lone E),
                // so the rejection comes from the odd count alone.
                Ui.Run(() => f.ToolStripTextBox2.Text = "AE 08 5A 02 03 00 00 E");
                Ui.Press(f.ToolStripButton1);   // nor an odd number of digits
                Assert.False(f.CommandSetDic.ContainsKey("读取软件版本号"));
                Ui.Run(() =>
                {
                    // Lower-case digits are accepted and stored as the same bytes, as the array
                    // asserted after the press shows.
                    f.ToolStripTextBox2.Text = "ae 08 5a 02 03 00 00 ea";
                    Assert.Equal((Color.Black, true), (f.ToolStripTextBox2.ForeColor, f.TextBox2check));
                });
                Ui.Press(f.ToolStripButton1);
                Assert.Equal(new byte[] { 0xAE, 8, 0x5A, 2, 3, 0, 0, 0xEA }, Ui.Run(() => f.CommandSetDic["读取软件版本号"]));
            }
            finally
            {
                Ui.Close(f);
            }
        }

        /// <summary>
        /// Two presses of ToolStripButton5 add rows 1 and 2 below the header, so Rows is 3.
        /// Clicking column 1 of row 2 marks it "1", and clicking column 3 makes row 2 the active
        /// row.
        /// </summary>
        [Fact]
        public void ProcessTable_RowsAddedInsertedDeletedAndReset_AnAliasFillsItsCommand()
        {
            var f = Ui.StartForm();
            try
            {
                Ui.Press(f.ToolStripButton5);
                Ui.Press(f.ToolStripButton5);
                Ui.ClickCell(f.ProcessTable, 2, 1);
                Ui.ClickCell(f.ProcessTable, 2, 3);
                Assert.Equal((3, "1", 2), Ui.Run(() => (f.ProcessTable.Rows, f.ProcessTable.Cell(2, 1).Text, f.ProcessTable.ActiveCell.Row)));
                // With row 2 active, a new row goes in before it.
                Ui.Press(f.ToolStripButton5);
                Assert.Equal((4, "", "1"), Ui.Run(() => (f.ProcessTable.Rows, f.ProcessTable.Cell(2, 1).Text, f.ProcessTable.Cell(3, 1).Text)));

                // Picking the alias in row 3's combo fills column 3 with the bytes the start-up
                // table holds for it, in spaced hex.
                Ui.PickCombo(f, 3, "读取设备key");
                Assert.Equal("AE 08 54 02 09 00 00 EA", Ui.Run(() => f.ProcessTable.Cell(3, 3).Text));
                Ui.Press(f.ToolStripButton6);
                // The active row, the checked one with the alias, is the one deleted.
                Assert.Equal((3, ""), Ui.Run(() => (f.ProcessTable.Rows, f.ProcessTable.Cell(1, 1).Text + f.ProcessTable.Cell(2, 1).Text + f.ProcessTable.Cell(2, 2).Text)));
                // ToolStripButton4 leaves only the header row.
                Ui.Press(f.ToolStripButton4);
                Assert.Equal(1, Ui.Run(() => f.ProcessTable.Rows));
            }
            finally
            {
                Ui.Close(f);
            }
        }
    }
}
