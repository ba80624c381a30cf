/*
 * Checks what Form1 leaves after loading: the window title, the default baud, the layout of its
 * three grids, the built-in command table and the SQLite table it creates. The on-screen checks
 * run on the UI thread. The schema is read afterwards through a separate connection to the
 * database file.
 */
using System;
using System.Data;
using System.Linq;
using NT318校时工具;
using Xunit;

namespace NT318.Tests
{
    /// <summary>What Form1_Load leaves on screen and on disk.</summary>
    public class StartTests
    {
        /// <summary>
        /// Opens a new connection for each query and disposes of it before returning the DataTable.
        /// </summary>
        public static DataTable SqliteTable(string sql)
        {
            using (var db = new DbExecutor(DbExecutor.DbTypeEnum.Sqlite, @"Data Source=C:\NT318_Tool\SQlitedb\test.db"))
            {
                db.Open();
                return db.ExecuteDataTable(sql, false);
            }
        }

        [Fact]
        public void Start_FormatsTheGridsLoadsTheTablesAndCreatesTheSqliteTable()
        {
            var f = Ui.StartForm();
            try
            {
                Ui.Run(() =>
                {
                    Assert.Equal("NT318校时工具", f.Text);
                    Assert.Equal("4800", f.ComboBox9.Text);
                    Assert.Equal((6, 4, "内容"), (f.Grid1.Rows, f.Grid1.Cols, f.Grid1.Cell(0, 3).Text));
                    Assert.Equal(50, f.Grid_table.Cols);
                    // Header row 0 names TableEnum's values 0 to 49, in enum order.
                    for (int i = 0; i < 50; i++)
                        Assert.Equal(Enum.GetName(typeof(Form1.TableEnum), i), f.Grid_table.Cell(0, i).Text);
                    Assert.Equal((1, 5, "命令别名"), (f.ProcessTable.Rows, f.ProcessTable.Cols, f.ProcessTable.Cell(0, 2).Text));
                    Assert.Equal(FlexCell.CellTypeEnum.ComboBox, f.ProcessTable.Column(2).CellType);
                    Assert.Equal("AE 08 54 02 09 00 00 EA", BitConverter.ToString(f.CommandSetDic["读取设备key"]).Replace("-", " "));
                });
                var columns = SqliteTable("PRAGMA table_info(calibrationtest)").Rows.Cast<DataRow>().Select(r => (string)r["name"]).ToList();
                // Every column of the result grid but ID is a column of NT318's own SQLite table.
                Assert.Empty(Enum.GetNames(typeof(Form1.TableEnum)).Skip(1).Except(columns));
            }
            finally
            {
                Ui.Close(f);
            }
        }
    }
}
