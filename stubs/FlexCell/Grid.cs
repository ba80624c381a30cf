// Stand-in for the FlexCell grid control (a vendor control no registry serves): only the members the forms call, doing the real work.
//
// Row 0 is the header row and column 0 the row-number column; both stay in place while the rest scrolls.
// A user's click on a data cell makes it the ActiveCell and, unless its column is Locked, edits it:
// a CheckBox cell toggles between "1" and "0", a ComboBox cell opens ComboBox(col) over the cell after
// raising ComboDropDown, a TextBox cell opens a text editor (Enter or leaving commits, Escape cancels).
// CellChange follows each user edit; the program's own writes raise nothing.
//
// SaveFile/OpenFile format: UTF-8 text, one record a line, fields separated by tabs:
//   FlexCell stand-in grid file
//   Rows              <n>
//   Cols              <n>
//   DisplayRowNumber  <True|False>
//   ExtendLastCol     <True|False>
//   Column            <col> <width> <AlignmentEnum name> <CellTypeEnum name> <Locked> <Visible>   (one per column)
//   Cell              <row> <col> <text> <tag>   (only cells whose text or tag is not empty)
// In text and tag a backslash, tab, carriage return and newline are written \\, \t, \r and \n.
// Cell colours and boldness are not saved.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Text;
using System.Windows.Forms;

namespace FlexCell
{
    public enum CellTypeEnum { TextBox, CheckBox, ComboBox }

    public enum AlignmentEnum { GeneralCenter, LeftCenter, CenterCenter, RightCenter, CellCenterCenter, CellCenterBottom }

    public enum SelectionModeEnum { Free, ByRow }

    /// <summary>One cell, addressed by row and column; Text and Tag live in the grid.</summary>
    public class Cell
    {
        readonly Grid grid;

        internal Cell(Grid grid, int row, int col) { this.grid = grid; Row = row; Col = col; }

        public int Row { get; }
        public int Col { get; }

        public string Text
        {
            get { return grid.Data(Row, Col).Text; }
            set { grid.Data(Row, Col).Text = value ?? ""; grid.Changed(); }
        }

        public string Tag
        {
            get { return grid.Data(Row, Col).Tag; }
            set { grid.Data(Row, Col).Tag = value ?? ""; }
        }
    }

    /// <summary>The settings of one column.</summary>
    public class Column
    {
        readonly Grid grid;
        int width;
        AlignmentEnum alignment = AlignmentEnum.GeneralCenter;
        CellTypeEnum cellType = CellTypeEnum.TextBox;
        bool locked, visible = true;

        internal Column(Grid grid, int width) { this.grid = grid; this.width = width; }

        public int Width { get { return width; } set { width = Math.Max(0, value); grid.Changed(); } }
        public AlignmentEnum Alignment { get { return alignment; } set { alignment = value; grid.Changed(); } }
        public CellTypeEnum CellType { get { return cellType; } set { cellType = value; grid.Changed(); } }
        public bool Locked { get { return locked; } set { locked = value; } }
        public bool Visible { get { return visible; } set { visible = value; grid.Changed(); } }

        /// <summary>Sets the width to fit the widest text of the column.</summary>
        public void AutoFit() { grid.AutoFit(this); }
    }

    /// <summary>One row, for deleting it.</summary>
    public class Row
    {
        readonly Grid grid;
        readonly int index;

        internal Row(Grid grid, int index) { this.grid = grid; this.index = index; }

        /// <summary>Removes the row; the rows below move up. The header row is never removed.</summary>
        public void Delete() { grid.DeleteRow(index); }
    }

    /// <summary>A block of cells whose colour and boldness are set together.</summary>
    public class Range
    {
        readonly Grid grid;
        readonly int row1, col1, row2, col2;

        internal Range(Grid grid, int row1, int col1, int row2, int col2)
        {
            this.grid = grid;
            this.row1 = Math.Min(row1, row2); this.row2 = Math.Max(row1, row2);
            this.col1 = Math.Min(col1, col2); this.col2 = Math.Max(col1, col2);
        }

        public Color ForeColor
        {
            get { return grid.Data(row1, col1).ForeColor; }
            set { Each(d => d.ForeColor = value); }
        }

        public bool FontBold
        {
            get { return grid.Data(row1, col1).Bold; }
            set { Each(d => d.Bold = value); }
        }

        void Each(Action<CellData> action)
        {
            for (int r = row1; r <= row2; r++)
                for (int c = col1; c <= col2; c++)
                    action(grid.Data(r, c));
            grid.Changed();
        }
    }

    internal sealed class CellData
    {
        public string Text = "", Tag = "";
        public Color ForeColor = Color.Empty;
        public bool Bold;
    }

    public class Grid : Control
    {
        public class ComboDropDownEventArgs : EventArgs
        {
            public ComboDropDownEventArgs(int row, int col) { Row = row; Col = col; }
            public int Row { get; }
            public int Col { get; }
        }

        public class CellChangeEventArgs : EventArgs
        {
            public CellChangeEventArgs(int row, int col) { Row = row; Col = col; }
            public int Row { get; }
            public int Col { get; }
        }

        public delegate void ComboDropDownEventHandler(object Sender, ComboDropDownEventArgs e);
        public delegate void CellChangeEventHandler(object Sender, CellChangeEventArgs e);

        /// <summary>Raised before a ComboBox cell's editor drops down; the handler fills ComboBox(e.Col).</summary>
        public event ComboDropDownEventHandler ComboDropDown;
        /// <summary>Raised after a user's edit of a cell is committed.</summary>
        public event CellChangeEventHandler CellChange;

        const string FileHeader = "FlexCell stand-in grid file";
        const int DefaultCols = 5, DefaultColWidth = 70, DefaultRowNumberWidth = 40, CheckSize = 13;
        static readonly Color HeaderBack = Color.FromArgb(228, 228, 228), ActiveRowBack = Color.FromArgb(204, 226, 248);

        enum EditKind { None, Text, Combo }

        sealed class EditBox : TextBox
        {
            protected override bool IsInputKey(Keys keyData)
            {
                Keys key = keyData & Keys.KeyCode;
                return key == Keys.Enter || key == Keys.Escape || base.IsInputKey(keyData);
            }
        }

        readonly List<List<CellData>> cells = new List<List<CellData>>();
        readonly List<Column> columns = new List<Column>();
        readonly Dictionary<int, ComboBox> combos = new Dictionary<int, ComboBox>();
        readonly HScrollBar hBar = new HScrollBar { Visible = false, TabStop = false };
        readonly VScrollBar vBar = new VScrollBar { Visible = false, TabStop = false };
        readonly EditBox textEditor = new EditBox { Visible = false, BorderStyle = BorderStyle.None };
        ComboBox comboEditor;
        EditKind editing;
        int editRow, editCol, activeRow, activeCol, hOffset, vOffset, viewW, viewH;
        bool autoRedraw = true, extendLastCol, displayRowNumber, syncingBars;
        Font font, boldFont;
        Color backColor1 = SystemColors.Window, gridColor = Color.Silver;
        SelectionModeEnum selectionMode = SelectionModeEnum.Free;

        public Grid()
        {
            SetStyle(ControlStyles.UserPaint | ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer
                | ControlStyles.ResizeRedraw | ControlStyles.Selectable, true);
            BackColor = SystemColors.Window;
            hBar.ValueChanged += (s, e) => Scrolled();
            vBar.ValueChanged += (s, e) => Scrolled();
            textEditor.KeyDown += TextEditorKeyDown;
            textEditor.LostFocus += (s, e) => { if (editing == EditKind.Text) EndEdit(true); };
            Controls.Add(hBar);
            Controls.Add(vBar);
            Controls.Add(textEditor);
            DefaultFont = Control.DefaultFont;
            NewFile();
        }

        // ---- properties ----

        /// <summary>False suspends repainting; setting True repaints.</summary>
        public bool AutoRedraw { get { return autoRedraw; } set { autoRedraw = value; Changed(); } }

        /// <summary>Number of rows, header row included.</summary>
        public int Rows
        {
            get { return cells.Count; }
            set
            {
                if (value < 1) throw new ArgumentOutOfRangeException(nameof(value), "A grid keeps its header row.");
                if (value < cells.Count) { EndEdit(false); cells.RemoveRange(value, cells.Count - value); }
                while (cells.Count < value) cells.Add(NewRow());
                ClampActive();
                Changed();
            }
        }

        /// <summary>Number of columns, row-number column included.</summary>
        public int Cols
        {
            get { return columns.Count; }
            set
            {
                if (value < 1) throw new ArgumentOutOfRangeException(nameof(value), "A grid keeps its row-number column.");
                if (value < columns.Count)
                {
                    EndEdit(false);
                    columns.RemoveRange(value, columns.Count - value);
                    foreach (List<CellData> row in cells) row.RemoveRange(value, row.Count - value);
                }
                while (columns.Count < value)
                {
                    columns.Add(new Column(this, columns.Count == 0 ? DefaultRowNumberWidth : DefaultColWidth));
                    foreach (List<CellData> row in cells) row.Add(new CellData());
                }
                ClampActive();
                Changed();
            }
        }

        public new Font DefaultFont
        {
            get { return font; }
            set
            {
                font = value ?? Control.DefaultFont;
                boldFont?.Dispose();
                boldFont = new Font(font, FontStyle.Bold);
                Font = font;
                Changed();
            }
        }

        /// <summary>When set, the last visible column widens to fill the client area.</summary>
        public bool ExtendLastCol { get { return extendLastCol; } set { extendLastCol = value; Changed(); } }

        /// <summary>Back colour of the even data rows (the odd ones use BackColor).</summary>
        public Color BackColor1 { get { return backColor1; } set { backColor1 = value; Changed(); } }

        public Color GridColor { get { return gridColor; } set { gridColor = value; Changed(); } }

        /// <summary>ByRow highlights the whole active row.</summary>
        public SelectionModeEnum SelectionMode { get { return selectionMode; } set { selectionMode = value; Changed(); } }

        /// <summary>When set, column 0 shows 1, 2, 3 ... for the data rows.</summary>
        public bool DisplayRowNumber { get { return displayRowNumber; } set { displayRowNumber = value; Changed(); } }

        /// <summary>The cell the user last clicked; Row 0 until a data row is clicked.</summary>
        public Cell ActiveCell { get { return new Cell(this, activeRow, activeCol); } }

        // ---- cells, rows, columns ----

        public Cell Cell(int row, int col) { Data(row, col); return new Cell(this, row, col); }

        public Column Column(int col) { CheckCol(col); return columns[col]; }

        public Row Row(int row) { CheckRow(row); return new Row(this, row); }

        public Range Range(int row1, int col1, int row2, int col2)
        {
            CheckRow(row1); CheckRow(row2); CheckCol(col1); CheckCol(col2);
            return new Range(this, row1, col1, row2, col2);
        }

        /// <summary>Appends a row; text is split on tabs into the cells from column 1 on.</summary>
        public void AddItem(string text, bool redraw)
        {
            List<CellData> row = NewRow();
            string[] parts = (text ?? "").Split('\t');
            for (int i = 0; i < parts.Length && i + 1 < row.Count; i++) row[i + 1].Text = parts[i];
            cells.Add(row);
            if (redraw) Changed();
        }

        /// <summary>Inserts count empty rows before the given data row (Rows appends).</summary>
        public void InsertRow(int row, int count)
        {
            if (row < 1 || row > cells.Count) throw new ArgumentOutOfRangeException(nameof(row));
            EndEdit(false);
            for (int i = 0; i < count; i++) cells.Insert(row, NewRow());
            Changed();
        }

        internal void DeleteRow(int row)
        {
            CheckRow(row);
            if (row == 0) return;
            EndEdit(false);
            cells.RemoveAt(row);
            ClampActive();
            Changed();
        }

        /// <summary>Sets the column's ComboBox editor, made once per column.</summary>
        public ComboBox ComboBox(int col)
        {
            CheckCol(col);
            ComboBox combo;
            if (!combos.TryGetValue(col, out combo))
            {
                combo = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Visible = false, TabStop = false };
                combo.SelectionChangeCommitted += ComboCommitted;
                combo.DropDownClosed += (s, e) => BeginInvoke((MethodInvoker)delegate
                {
                    if (editing == EditKind.Combo && (object)comboEditor == s) EndEdit(false);
                });
                Controls.Add(combo);
                combos[col] = combo;
            }
            return combo;
        }

        /// <summary>Resets to an empty grid: header row only, default columns, no tags.</summary>
        public void NewFile()
        {
            EndEdit(false);
            cells.Clear();
            columns.Clear();
            displayRowNumber = extendLastCol = false;
            activeRow = activeCol = hOffset = vOffset = 0;
            bool redraw = autoRedraw;
            autoRedraw = false;
            Cols = DefaultCols;
            Rows = 1;
            autoRedraw = redraw;
            Changed();
        }

        public void SaveFile(string path)
        {
            var lines = new List<string>
            {
                FileHeader,
                "Rows\t" + Rows.ToString(CultureInfo.InvariantCulture),
                "Cols\t" + Cols.ToString(CultureInfo.InvariantCulture),
                "DisplayRowNumber\t" + displayRowNumber,
                "ExtendLastCol\t" + extendLastCol,
            };
            for (int c = 0; c < columns.Count; c++)
            {
                Column col = columns[c];
                lines.Add(string.Join("\t", "Column", c.ToString(CultureInfo.InvariantCulture),
                    col.Width.ToString(CultureInfo.InvariantCulture), col.Alignment, col.CellType, col.Locked, col.Visible));
            }
            for (int r = 0; r < cells.Count; r++)
                for (int c = 0; c < columns.Count; c++)
                {
                    CellData d = cells[r][c];
                    if (d.Text.Length > 0 || d.Tag.Length > 0)
                        lines.Add(string.Join("\t", "Cell", r.ToString(CultureInfo.InvariantCulture),
                            c.ToString(CultureInfo.InvariantCulture), Escape(d.Text), Escape(d.Tag)));
                }
            File.WriteAllLines(path, lines, new UTF8Encoding(false));
        }

        public void OpenFile(string path)
        {
            string[] lines = File.ReadAllLines(path, Encoding.UTF8);
            if (lines.Length == 0 || lines[0] != FileHeader) throw new InvalidDataException("Not a grid file: " + path);
            bool redraw = autoRedraw;
            NewFile();
            autoRedraw = false;
            try
            {
                for (int i = 1; i < lines.Length; i++)
                {
                    string[] f = lines[i].Split('\t');
                    switch (f[0])
                    {
                        case "Rows": Rows = Int(f, 1); break;
                        case "Cols": Cols = Int(f, 1); break;
                        case "DisplayRowNumber": displayRowNumber = bool.Parse(f[1]); break;
                        case "ExtendLastCol": extendLastCol = bool.Parse(f[1]); break;
                        case "Column":
                            Column col = Column(Int(f, 1));
                            col.Width = Int(f, 2);
                            col.Alignment = (AlignmentEnum)Enum.Parse(typeof(AlignmentEnum), f[3]);
                            col.CellType = (CellTypeEnum)Enum.Parse(typeof(CellTypeEnum), f[4]);
                            col.Locked = bool.Parse(f[5]);
                            col.Visible = bool.Parse(f[6]);
                            break;
                        case "Cell":
                            CellData d = Data(Int(f, 1), Int(f, 2));
                            d.Text = Unescape(f[3]);
                            d.Tag = Unescape(f[4]);
                            break;
                        case "": break;
                        default: throw new InvalidDataException("Unknown record on line " + (i + 1) + " of " + path);
                    }
                }
            }
            catch (Exception ex) when (ex is IndexOutOfRangeException || ex is FormatException || ex is ArgumentException)
            {
                throw new InvalidDataException("Bad grid file: " + path, ex);
            }
            finally
            {
                autoRedraw = redraw;
                Changed();
            }
        }

        // ---- internals shared with Cell, Column, Row, Range ----

        internal CellData Data(int row, int col)
        {
            CheckRow(row);
            CheckCol(col);
            return cells[row][col];
        }

        internal void Changed()
        {
            if (!autoRedraw) return;
            UpdateScrollBars();
            Invalidate();
        }

        internal void AutoFit(Column column)
        {
            int c = columns.IndexOf(column);
            int width = column.CellType == CellTypeEnum.CheckBox ? CheckSize + 8 : 16;
            for (int r = 0; r < cells.Count; r++)
            {
                CellData d = cells[r][c];
                string text = c == 0 && r > 0 && displayRowNumber ? r.ToString(CultureInfo.InvariantCulture) : d.Text;
                if (text.Length > 0) width = Math.Max(width, TextRenderer.MeasureText(text, d.Bold ? boldFont : font).Width + 8);
            }
            column.Width = width;
        }

        void CheckRow(int row)
        {
            if (row < 0 || row >= cells.Count) throw new ArgumentOutOfRangeException(nameof(row), row, "Rows is " + cells.Count);
        }

        void CheckCol(int col)
        {
            if (col < 0 || col >= columns.Count) throw new ArgumentOutOfRangeException(nameof(col), col, "Cols is " + columns.Count);
        }

        List<CellData> NewRow()
        {
            var row = new List<CellData>(columns.Count);
            for (int c = 0; c < columns.Count; c++) row.Add(new CellData());
            return row;
        }

        void ClampActive()
        {
            activeRow = Math.Min(activeRow, cells.Count - 1);
            activeCol = Math.Min(activeCol, columns.Count - 1);
        }

        static int Int(string[] fields, int i) { return int.Parse(fields[i], CultureInfo.InvariantCulture); }

        static string Escape(string s)
        {
            return s.Replace("\\", "\\\\").Replace("\t", "\\t").Replace("\r", "\\r").Replace("\n", "\\n");
        }

        static string Unescape(string s)
        {
            var sb = new StringBuilder(s.Length);
            for (int i = 0; i < s.Length; i++)
            {
                if (s[i] != '\\' || i + 1 == s.Length) { sb.Append(s[i]); continue; }
                char n = s[++i];
                sb.Append(n == 't' ? '\t' : n == 'r' ? '\r' : n == 'n' ? '\n' : n);
            }
            return sb.ToString();
        }

        // ---- geometry ----

        int RowHeight { get { return font.Height + 6; } }

        /// <summary>Drawn width of each column: 0 when hidden, the last visible one extended when asked.</summary>
        int[] Widths()
        {
            var w = new int[columns.Count];
            int total = 0, last = -1;
            for (int c = 0; c < w.Length; c++)
            {
                w[c] = columns[c].Visible ? columns[c].Width : 0;
                total += w[c];
                if (columns[c].Visible) last = c;
            }
            if (extendLastCol && last >= 0 && total < viewW) w[last] += viewW - total;
            return w;
        }

        Rectangle CellRect(int row, int col, int[] w)
        {
            int x = 0;
            if (col > 0)
            {
                x = w[0] - hOffset;
                for (int c = 1; c < col; c++) x += w[c];
            }
            int y = row == 0 ? 0 : RowHeight * row - vOffset;
            return new Rectangle(x, y, w[col], RowHeight);
        }

        bool HitTest(Point p, out int row, out int col)
        {
            row = col = -1;
            if (p.X < 0 || p.Y < 0 || p.X >= viewW || p.Y >= viewH) return false;
            int[] w = Widths();
            int rh = RowHeight;
            row = p.Y < rh ? 0 : (p.Y + vOffset) / rh;
            if (row >= cells.Count) return false;
            if (p.X < w[0]) { col = 0; return true; }
            int x = p.X - w[0] + hOffset;
            for (int c = 1; c < w.Length; c++)
            {
                if (x < w[c]) { col = c; return true; }
                x -= w[c];
            }
            return false;
        }

        void UpdateScrollBars()
        {
            int fixedW = columns.Count > 0 && columns[0].Visible ? columns[0].Width : 0, scrollW = 0;
            for (int c = 1; c < columns.Count; c++) if (columns[c].Visible) scrollW += columns[c].Width;
            int rh = RowHeight, scrollH = (cells.Count - 1) * rh;
            int cw = ClientSize.Width, ch = ClientSize.Height;
            bool needH = false, needV = false;
            for (int i = 0; i < 2; i++)
            {
                needH = fixedW + scrollW > cw - (needV ? vBar.Width : 0);
                needV = rh + scrollH > ch - (needH ? hBar.Height : 0);
            }
            viewW = Math.Max(0, cw - (needV ? vBar.Width : 0));
            viewH = Math.Max(0, ch - (needH ? hBar.Height : 0));
            syncingBars = true;
            hOffset = SetBar(hBar, needH, scrollW, viewW - fixedW, hOffset, 20);
            vOffset = SetBar(vBar, needV, scrollH, viewH - rh, vOffset, rh);
            syncingBars = false;
            if (needH) hBar.SetBounds(0, viewH, viewW, hBar.Height);
            if (needV) vBar.SetBounds(viewW, 0, vBar.Width, viewH);
        }

        static int SetBar(ScrollBar bar, bool need, int content, int view, int offset, int step)
        {
            view = Math.Max(1, view);
            offset = need ? Math.Max(0, Math.Min(offset, content - view)) : 0;
            bar.Visible = need;
            bar.Minimum = 0;
            bar.Value = 0;
            if (!need) return 0;
            bar.Maximum = Math.Max(0, content - 1);
            bar.LargeChange = view;
            bar.SmallChange = step;
            bar.Value = offset;
            return offset;
        }

        void Scrolled()
        {
            if (syncingBars || (hBar.Value == hOffset && vBar.Value == vOffset)) return;
            EndEdit(true);
            if (hBar.Visible) hOffset = hBar.Value;
            if (vBar.Visible) vOffset = vBar.Value;
            Invalidate();
        }

        /// <summary>Scrolls so that the cell lies inside the scrolling part of the view.</summary>
        void EnsureVisible(int row, int col)
        {
            int[] w = Widths();
            Rectangle rc = CellRect(row, col, w);
            if (hBar.Visible)
            {
                if (rc.Right > viewW) hOffset += Math.Min(rc.Right - viewW, rc.Left - w[0]);
                else if (rc.Left < w[0]) hOffset -= w[0] - rc.Left;
            }
            if (vBar.Visible)
            {
                if (rc.Bottom > viewH) vOffset += rc.Bottom - viewH;
                else if (rc.Top < RowHeight) vOffset -= RowHeight - rc.Top;
            }
            UpdateScrollBars();
            Invalidate();
        }

        protected override void OnResize(EventArgs e)
        {
            EndEdit(true);
            UpdateScrollBars();
            base.OnResize(e);
        }

        protected override void OnMouseWheel(MouseEventArgs e)
        {
            base.OnMouseWheel(e);
            if (!vBar.Visible) return;
            int max = Math.Max(0, vBar.Maximum - vBar.LargeChange + 1);
            vBar.Value = Math.Max(0, Math.Min(max, vBar.Value - Math.Sign(e.Delta) * 3 * RowHeight));
        }

        // ---- painting ----

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            Graphics g = e.Graphics;
            int[] w = Widths();
            int rh = RowHeight, first = Math.Max(1, vOffset / rh), last = Math.Min(cells.Count - 1, (vOffset + viewH) / rh);
            Rectangle data = Rectangle.FromLTRB(w[0], rh, viewW, viewH);
            g.SetClip(data);
            for (int r = first; r <= last; r++) PaintRow(g, r, w);
            g.SetClip(Rectangle.FromLTRB(w[0], 0, viewW, Math.Min(rh, viewH)));
            PaintRow(g, 0, w);
            g.SetClip(Rectangle.FromLTRB(0, rh, w[0], viewH));
            for (int r = first; r <= last; r++) PaintCell(g, r, 0, CellRect(r, 0, w));
            g.SetClip(new Rectangle(0, 0, Math.Min(w[0], viewW), Math.Min(rh, viewH)));
            PaintCell(g, 0, 0, CellRect(0, 0, w));
            if (activeRow > 0 && activeCol > 0 && w[activeCol] > 0)
            {
                g.SetClip(data);
                Rectangle rc = CellRect(activeRow, activeCol, w);
                using (var pen = new Pen(Color.Black, 2)) g.DrawRectangle(pen, rc.X + 1, rc.Y + 1, rc.Width - 2, rc.Height - 2);
            }
            g.ResetClip();
            if (hBar.Visible && vBar.Visible) g.FillRectangle(SystemBrushes.Control, viewW, viewH, vBar.Width, hBar.Height);
        }

        void PaintRow(Graphics g, int row, int[] w)
        {
            int x = w[0] - hOffset, y = row == 0 ? 0 : RowHeight * row - vOffset;
            for (int c = 1; c < w.Length && x < viewW; x += w[c], c++)
                if (w[c] > 0 && x + w[c] > w[0]) PaintCell(g, row, c, new Rectangle(x, y, w[c], RowHeight));
        }

        void PaintCell(Graphics g, int row, int col, Rectangle rc)
        {
            if (rc.Width <= 0) return;
            bool isFixed = row == 0 || col == 0;
            CellData d = cells[row][col];
            Color back = isFixed ? HeaderBack
                : selectionMode == SelectionModeEnum.ByRow && row == activeRow ? ActiveRowBack
                : row % 2 == 0 ? backColor1 : BackColor;
            using (var brush = new SolidBrush(back)) g.FillRectangle(brush, rc);
            using (var pen = new Pen(gridColor))
            {
                g.DrawLine(pen, rc.Right - 1, rc.Top, rc.Right - 1, rc.Bottom - 1);
                g.DrawLine(pen, rc.Left, rc.Bottom - 1, rc.Right - 1, rc.Bottom - 1);
            }
            Color fore = d.ForeColor.IsEmpty ? ForeColor : d.ForeColor;
            if (!isFixed && columns[col].CellType == CellTypeEnum.CheckBox)
            {
                PaintCheck(g, rc, d.Text == "1", fore);
                return;
            }
            string text = col == 0 && row > 0 && displayRowNumber ? row.ToString(CultureInfo.InvariantCulture) : d.Text;
            if (text.Length == 0) return;
            AlignmentEnum align = isFixed ? AlignmentEnum.CenterCenter : columns[col].Alignment;
            using (var format = new StringFormat(StringFormatFlags.LineLimit))
            using (var brush = new SolidBrush(fore))
            {
                format.Trimming = StringTrimming.EllipsisCharacter;
                format.Alignment = align == AlignmentEnum.RightCenter ? StringAlignment.Far
                    : align == AlignmentEnum.GeneralCenter || align == AlignmentEnum.LeftCenter ? StringAlignment.Near
                    : StringAlignment.Center;
                format.LineAlignment = align == AlignmentEnum.CellCenterBottom ? StringAlignment.Far : StringAlignment.Center;
                var textRect = new RectangleF(rc.X + 3, rc.Y + 1, Math.Max(1, rc.Width - 6), rc.Height - 2);
                g.DrawString(text, d.Bold ? boldFont : font, brush, textRect, format);
            }
        }

        static void PaintCheck(Graphics g, Rectangle rc, bool check, Color fore)
        {
            var box = new Rectangle(rc.X + (rc.Width - CheckSize) / 2, rc.Y + (rc.Height - CheckSize) / 2, CheckSize - 1, CheckSize - 1);
            g.FillRectangle(SystemBrushes.Window, box);
            g.DrawRectangle(SystemPens.ControlDarkDark, box);
            if (!check) return;
            using (var pen = new Pen(fore, 2))
                g.DrawLines(pen, new[] { new Point(box.X + 3, box.Y + 6), new Point(box.X + 5, box.Y + 9), new Point(box.X + 10, box.Y + 3) });
        }

        // ---- user editing ----

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            EndEdit(true);
            Focus();
            int row, col;
            if (e.Button != MouseButtons.Left || !HitTest(e.Location, out row, out col) || row < 1) return;
            activeRow = row;
            activeCol = col;
            Invalidate();
            if (col < 1 || columns[col].Locked) return;
            EnsureVisible(row, col);
            CellData d = cells[row][col];
            switch (columns[col].CellType)
            {
                case CellTypeEnum.CheckBox:
                    d.Text = d.Text == "1" ? "0" : "1";
                    Invalidate();
                    OnCellChange(row, col);
                    break;
                case CellTypeEnum.ComboBox:
                    BeginComboEdit(row, col);
                    break;
                default:
                    BeginTextEdit(row, col);
                    break;
            }
        }

        void BeginTextEdit(int row, int col)
        {
            CellData d = cells[row][col];
            Rectangle rc = CellRect(row, col, Widths());
            editing = EditKind.Text;
            editRow = row;
            editCol = col;
            textEditor.Font = d.Bold ? boldFont : font;
            textEditor.Text = d.Text;
            textEditor.SetBounds(rc.X + 2, rc.Y + (rc.Height - textEditor.Height) / 2, Math.Max(1, rc.Width - 4), textEditor.Height);
            textEditor.Visible = true;
            textEditor.Focus();
            textEditor.SelectAll();
        }

        void BeginComboEdit(int row, int col)
        {
            ComboBox combo = ComboBox(col);
            Rectangle rc = CellRect(row, col, Widths());
            comboEditor = combo;
            editing = EditKind.Combo;
            editRow = row;
            editCol = col;
            combo.Font = font;
            combo.SetBounds(rc.X, rc.Y, rc.Width, combo.Height);
            combo.Visible = true;
            combo.BringToFront();
            combo.Focus();
            ComboDropDown?.Invoke(this, new ComboDropDownEventArgs(row, col));
            if (editing != EditKind.Combo || comboEditor != combo) return;
            string text = cells[row][col].Text;
            combo.SelectedIndex = -1;
            for (int i = 0; i < combo.Items.Count; i++)
                if (combo.GetItemText(combo.Items[i]) == text) { combo.SelectedIndex = i; break; }
            combo.DroppedDown = true;
        }

        void ComboCommitted(object sender, EventArgs e)
        {
            var combo = (ComboBox)sender;
            if (combo != comboEditor || combo.SelectedIndex < 0) return;
            int row = editRow, col = editCol;
            string text = combo.GetItemText(combo.SelectedItem);
            // Finish after the drop-down list has closed, so a CellChange handler may show dialogs.
            BeginInvoke((MethodInvoker)delegate
            {
                if (comboEditor == combo && editing == EditKind.Combo) EndEdit(false);
                if (row >= cells.Count || col >= columns.Count) return;
                cells[row][col].Text = text;
                Invalidate();
                OnCellChange(row, col);
            });
        }

        void TextEditorKeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode != Keys.Enter && e.KeyCode != Keys.Escape) return;
            e.Handled = e.SuppressKeyPress = true;
            EndEdit(e.KeyCode == Keys.Enter);
        }

        /// <summary>Closes the open editor; a text edit is stored (raising CellChange if it differs) when commit is set.</summary>
        void EndEdit(bool commit)
        {
            EditKind kind = editing;
            if (kind == EditKind.None) return;
            editing = EditKind.None;
            Control editor = kind == EditKind.Text ? (Control)textEditor : comboEditor;
            if (editor.ContainsFocus) Focus();
            editor.Visible = false;
            if (kind != EditKind.Text || !commit || editRow >= cells.Count || editCol >= columns.Count) return;
            CellData d = cells[editRow][editCol];
            if (d.Text == textEditor.Text) return;
            d.Text = textEditor.Text;
            Invalidate();
            OnCellChange(editRow, editCol);
        }

        void OnCellChange(int row, int col)
        {
            CellChange?.Invoke(this, new CellChangeEventArgs(row, col));
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) boldFont?.Dispose();
            base.Dispose(disposing);
        }
    }
}
