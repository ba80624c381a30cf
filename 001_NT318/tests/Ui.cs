using System;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using NT318校时工具;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace NT318.Tests
{
    /// <summary>
    /// Runs the forms on one UI thread with its own message loop, as Program.Main's Application.Run
    /// does, each form in a fresh working folder that holds C:/NT318_Tool/Log.
    /// </summary>
    public static class Ui
    {
        private static readonly Control Invoker = StartUiThread();

        private static Control StartUiThread()
        {
            var ready = new ManualResetEventSlim();
            Control c = null;
            var t = new Thread(() =>
            {
                c = new Control();
                c.CreateControl();
                ready.Set();
                Application.Run();
            });
            t.SetApartmentState(ApartmentState.STA);
            t.IsBackground = true;
            t.Start();
            ready.Wait();
            return c;
        }

        public static T Run<T>(Func<T> f) => (T)Invoker.Invoke(f);

        public static void Run(Action a) => Invoker.Invoke(a);

        /// <summary>Polls cond on the UI thread until it holds or the time is up.</summary>
        public static bool WaitFor(Func<bool> cond, int seconds = 10)
        {
            var until = DateTime.Now.AddSeconds(seconds);
            do
            {
                if (Run(cond)) return true;
                Thread.Sleep(50);
            } while (DateTime.Now < until);
            return false;
        }

        /// <summary>Creates and shows Form1 in the current working folder, as Program.Main does.</summary>
        public static Form1 StartForm(bool newFolder = true)
        {
            if (newFolder)
            {
                var folder = Path.Combine(Path.GetTempPath(), "nt318-tests", Guid.NewGuid().ToString("N"));
                Directory.CreateDirectory(Path.Combine(folder, "C:", "NT318_Tool", "Log"));
                Directory.SetCurrentDirectory(folder);
            }
            // As run.sh does: File.Exists takes a relative path as written, so once the saved table
            // exists the form's own "C:\NT318_Tool\CommandSetDic.flx" is made a link to it.
            if (File.Exists("C:/NT318_Tool/CommandSetDic.flx") && !File.Exists(@"C:\NT318_Tool\CommandSetDic.flx"))
                Process.Start(new ProcessStartInfo("ln", @"-s C:/NT318_Tool/CommandSetDic.flx 'C:\NT318_Tool\CommandSetDic.flx'") { UseShellExecute = false }).WaitForExit();
            return Run(() =>
            {
                var f = new Form1();
                f.Show();
                return f;
            });
        }

        public static void Close(Form1 f) => Run(() => f.Close());

        /// <summary>Calls one of Form1's private members on the UI thread.</summary>
        public static object CallPrivate(Form1 f, string name, params object[] args)
        {
            var m = typeof(Form1).GetMethod(name, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public);
            return Run(() => m.Invoke(f, args));
        }

        /// <summary>A press of a button or tool-strip button, raising its Click as the user's press does.</summary>
        public static void Press(object control)
        {
            var onClick = control.GetType().GetMethod("OnClick", BindingFlags.Instance | BindingFlags.NonPublic, null, new[] { typeof(EventArgs) }, null);
            Run(() => onClick.Invoke(control, new object[] { EventArgs.Empty }));
        }

        /// <summary>A user's left click on a grid cell, at a point the grid maps to that cell.</summary>
        public static void ClickCell(FlexCell.Grid grid, int row, int col)
        {
            var hitTest = typeof(FlexCell.Grid).GetMethod("HitTest", BindingFlags.Instance | BindingFlags.NonPublic);
            var mouseDown = typeof(Control).GetMethod("OnMouseDown", BindingFlags.Instance | BindingFlags.NonPublic);
            Run(() =>
            {
                for (int y = 1; y < grid.Height; y += 4)
                    for (int x = 1; x < grid.Width; x += 4)
                    {
                        var args = new object[] { new Point(x, y), 0, 0 };
                        if ((bool)hitTest.Invoke(grid, args) && (int)args[1] == row && (int)args[2] == col)
                        {
                            mouseDown.Invoke(grid, new object[] { new MouseEventArgs(MouseButtons.Left, 1, x, y, 0) });
                            return;
                        }
                    }
                throw new InvalidOperationException($"cell {row},{col} is not on screen");
            });
        }

        /// <summary>Picks an item of a combo cell's list as the user's click in the list does.</summary>
        public static void PickCombo(Form1 f, int row, string item)
        {
            ClickCell(f.ProcessTable, row, 2);
            Run(() =>
            {
                var combo = f.ProcessTable.ComboBox(2);
                combo.SelectedIndex = combo.Items.IndexOf(item);
                typeof(ComboBox).GetMethod("OnSelectionChangeCommitted", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(combo, new object[] { EventArgs.Empty });
            });
            Assert.True(WaitFor(() => f.ProcessTable.Cell(row, 2).Text == item, 5));
        }

        public static string RepoRoot
        {
            get
            {
                var d = AppDomain.CurrentDomain.BaseDirectory;
                while (!File.Exists(Path.Combine(d, "stubs", "device", "device.py")))
                    d = Path.GetDirectoryName(d);
                return d;
            }
        }
    }

    /// <summary>
    /// The device stand-in with NT318's reply layout on a link of its own, started for a test and
    /// stopped after it; extra arguments go to the simulator (for example "--uuid 0A0B").
    /// </summary>
    public sealed class Device : IDisposable
    {
        /// <summary>A name the port list shows (tty, a known kind, digits), so a test can pick it there.</summary>
        public readonly string Port = "/dev/ttyV" + (80000 + Process.GetCurrentProcess().Id);
        private readonly Process _process;

        public Device(string args = "")
        {
            var script = Path.Combine(Ui.RepoRoot, "stubs", "device", "device.py");
            _process = Process.Start(new ProcessStartInfo("python3", $"\"{script}\" --layout nt318 --link {Port} {args}")
            { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true });
            _process.BeginErrorReadLine();
            _process.StandardOutput.ReadLine();
        }

        /// <summary>Chooses this port in Form1 and opens it with Button19, as a user does.</summary>
        public void OpenIn(Form1 f)
        {
            Ui.Run(() =>
            {
                f.ComboBox8.Text = Port;
                f.Button19.PerformClick();
            });
        }

        public void Dispose()
        {
            _process.Kill();
            _process.WaitForExit();
            File.Delete(Port); // killed, the stand-in leaves its link behind, which the port list would show
        }
    }
}
