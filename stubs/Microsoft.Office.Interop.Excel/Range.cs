// Stand-in for the Excel object model's Range (Microsoft.Office.Interop.Excel.Range): one or more blocks of cells of a
// worksheet, with their formulas and values, Find/FindNext over them, and calculation of their formulas.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;

namespace Microsoft.Office.Interop.Excel
{
    public class Range : IEnumerable
    {
        internal readonly Worksheet Sheet;
        internal readonly List<Area> Areas;

        internal Range(Worksheet sheet, params Area[] areas)
        {
            Sheet = sheet;
            Areas = areas.ToList();
        }

        internal Area First { get { return Areas[0]; } }

        /// <summary>Whether Count and Item(n) go by cells, rows or columns.</summary>
        internal RangeKind Kind;
        private Cell FirstCell { get { return Sheet.CellAt(First.Row1, First.Col1, false); } }

        public Application Application { get { return Sheet.Application; } }
        public Worksheet Worksheet { get { return Sheet; } }

        /// <summary>Absolute, for example "$B$2" or "$A$1:$C$3"; blocks are separated by commas.</summary>
        public string Address { get { return string.Join(",", Areas.Select(a => a.ToString())); } }

        /// <summary>
        /// The formula of the first cell, or the text of its constant ("" when empty). Setting a text that starts with
        /// "=" enters a formula, which is calculated at once; any other text enters a constant, a number where it reads
        /// as one.
        /// </summary>
        public object Formula
        {
            get { return FirstCell == null ? "" : FirstCell.FormulaText; }
            set { foreach (Cell c in AllCells(true)) c.Set(value); }
        }

        public object Value
        {
            get { return FirstCell == null ? null : FirstCell.Value; }
            set { foreach (Cell c in AllCells(true)) c.Set(value); }
        }

        /// <summary>Enters one formula as an array formula over the whole block.</summary>
        public object FormulaArray
        {
            get { return Formula; }
            set
            {
                foreach (Cell c in AllCells(true))
                {
                    c.Set(value);
                    c.Array = First;
                }
            }
        }

        /// <summary>Cells are locked until told otherwise; the lock counts only on a protected sheet.</summary>
        public object Locked
        {
            get { return FirstCell == null || FirstCell.Locked; }
            set { foreach (Cell c in AllCells(true)) c.Locked = Convert.ToBoolean(value); }
        }

        public object HasArray { get { return FirstCell != null && FirstCell.Array != null; } }

        public Range CurrentArray
        {
            get
            {
                if (FirstCell == null || FirstCell.Array == null) throw new InvalidOperationException("The cell is not part of an array formula.");
                return new Range(Sheet, FirstCell.Array);
            }
        }

        public Range Cells { get { return new Range(Sheet, Areas.ToArray()); } }

        /// <summary>Cells(row, column), counted from the first cell of the range.</summary>
        public Range this[object RowIndex, object ColumnIndex]
        {
            get
            {
                int r = First.Row1 + Convert.ToInt32(RowIndex) - 1, c = First.Col1 + Convert.ToInt32(ColumnIndex) - 1;
                return new Range(Sheet, new Area(r, c, r, c));
            }
        }

        /// <summary>The first row and column of the range.</summary>
        public int Row { get { return First.Row1; } }
        public int Column { get { return First.Col1; } }

        public Range Rows { get { return new Range(Sheet, Areas.ToArray()) { Kind = RangeKind.Rows }; } }
        public Range Columns { get { return new Range(Sheet, Areas.ToArray()) { Kind = RangeKind.Columns }; } }

        /// <summary>The rows, the columns or the cells of the first block, as the range was taken.</summary>
        public int Count
        {
            get
            {
                int rows = First.Row2 - First.Row1 + 1, cols = First.Col2 - First.Col1 + 1;
                return Kind == RangeKind.Rows ? rows : Kind == RangeKind.Columns ? cols : rows * cols;
            }
        }

        /// <summary>The n-th row, column or cell (row by row) of the first block, counted from 1.</summary>
        public Range this[object Index]
        {
            get
            {
                Area a = First;
                int i = Convert.ToInt32(Index) - 1;
                if (Kind == RangeKind.Rows) return new Range(Sheet, new Area(a.Row1 + i, a.Col1, a.Row1 + i, a.Col2)) { Kind = RangeKind.Rows };
                if (Kind == RangeKind.Columns) return new Range(Sheet, new Area(a.Row1, a.Col1 + i, a.Row2, a.Col1 + i)) { Kind = RangeKind.Columns };
                int width = a.Col2 - a.Col1 + 1, r = a.Row1 + i / width, c = a.Col1 + i % width;
                return new Range(Sheet, new Area(r, c, r, c));
            }
        }

        /// <summary>Empties the values and formulas; formats stay.</summary>
        public object ClearContents()
        {
            foreach (Cell c in AllCells(false).ToList()) { c.Value = null; c.Formula = null; c.Array = null; }
            return true;
        }

        public Font Font { get { return new Font(this); } }
        public Interior Interior { get { return new Interior(this); } }
        public Borders Borders { get { return new Borders(this); } }

        /// <summary>
        /// The format of the first cell, else of its column ("General" when none). Set on whole columns it is kept
        /// for the columns, otherwise for each cell.
        /// </summary>
        public object NumberFormat
        {
            get
            {
                string f = FirstCell == null ? null : FirstCell.NumberFormat;
                if (f == null) Sheet.ColumnFormats.TryGetValue(First.Col1, out f);
                return f ?? "General";
            }
            set
            {
                foreach (Area a in Areas)
                    if (a.Row1 == 1 && a.Row2 == 1048576)
                        for (int c = a.Col1; c <= a.Col2; c++) Sheet.ColumnFormats[c] = Convert.ToString(value);
                    else
                        foreach (Cell c in new Range(Sheet, a).AllCells(true)) c.NumberFormat = Convert.ToString(value);
            }
        }

        public object Select()
        {
            Sheet.Activate();
            Application.Selection = this;
            return true;
        }

        /// <summary>Puts the range on the clipboard for the next Insert (copy mode).</summary>
        public object Copy()
        {
            Application.Clipboard = this;
            return true;
        }

        /// <summary>
        /// Moves the cells at and below the first block, in its columns, down by its height (the only shift made here)
        /// and, in copy mode, fills the freed block with the copied cells.
        /// </summary>
        public object Insert(object Shift = null, object CopyOrigin = null)
        {
            Area a = First;
            int n = a.Row2 - a.Row1 + 1;
            Range copied = Application.Clipboard;
            var pattern = copied == null ? new List<Cell>() : copied.AllCells(false).Select(c => c.Clone(c.Row - copied.First.Row1, c.Col - copied.First.Col1)).ToList();
            var moved = Sheet.CellsInOrder().Select(kv => kv.Value).Where(c => c.Row >= a.Row1 && c.Col >= a.Col1 && c.Col <= a.Col2).ToList();
            foreach (Cell c in moved) Sheet.cells.Remove(Tuple.Create(c.Row, c.Col));
            foreach (Cell c in moved) Sheet.cells[Tuple.Create(c.Row + n, c.Col)] = c.Clone(c.Row + n, c.Col);
            foreach (Cell c in pattern)
                if (c.Row < n && a.Contains(a.Row1 + c.Row, a.Col1 + c.Col))
                    Sheet.cells[Tuple.Create(a.Row1 + c.Row, a.Col1 + c.Col)] = c.Clone(a.Row1 + c.Row, a.Col1 + c.Col);
            return true;
        }

        /// <summary>Widths are not kept here, so there is nothing to fit.</summary>
        public object AutoFit() { return true; }

        /// <summary>Calculates the formulas of the range, row by row.</summary>
        public object Calculate()
        {
            foreach (Cell c in AllCells(false)) c.Calculate();
            return true;
        }

        /// <summary>
        /// The next cell after After (by default the first cell, so that it is looked at last) whose formula
        /// (xlFormulas, the default) or value (xlValues) holds What, ignoring case, going round to the start; null when
        /// none does. FindNext repeats the search.
        /// </summary>
        public Range Find(object What, object After = null, object LookIn = null)
        {
            Application.FindWhat = What;
            Application.FindLookIn = LookIn == null ? XlFindLookIn.xlFormulas : (XlFindLookIn)Convert.ToInt32(LookIn);
            return FindNext(After);
        }

        public Range FindNext(object After = null)
        {
            string what = Convert.ToString(Application.FindWhat, CultureInfo.InvariantCulture);
            var after = After as Range;
            int ar = after == null ? First.Row1 : after.First.Row1, ac = after == null ? First.Col1 : after.First.Col1;
            int aArea = Math.Max(0, Areas.FindIndex(a => a.Contains(ar, ac)));
            Cell firstHit = null;
            for (int i = 0; i < Areas.Count; i++)
                foreach (Cell c in CellsOf(Areas[i]))
                {
                    string text = Application.FindLookIn == XlFindLookIn.xlValues ? Cell.Text(c.Value) : c.FormulaText;
                    if (text.IndexOf(what, StringComparison.OrdinalIgnoreCase) < 0) continue;
                    if (i > aArea || (i == aArea && (c.Row > ar || (c.Row == ar && c.Col > ac)))) return c.AsRange();
                    if (firstHit == null) firstHit = c;
                }
            return firstHit == null ? null : firstHit.AsRange();
        }

        internal Range Union(Range other)
        {
            var r = new Range(Sheet, Areas.ToArray());
            foreach (Area a in other.Areas) if (!r.Areas.Contains(a)) r.Areas.Add(a);
            return r;
        }

        /// <summary>The cells of the range that hold something, block by block, row by row; with create, every cell.</summary>
        private IEnumerable<Cell> AllCells(bool create)
        {
            foreach (Area a in Areas)
                if (create)
                {
                    for (int r = a.Row1; r <= a.Row2; r++)
                        for (int c = a.Col1; c <= a.Col2; c++) yield return Sheet.CellAt(r, c, true);
                }
                else foreach (Cell c in CellsOf(a)) yield return c;
        }

        private IEnumerable<Cell> CellsOf(Area a)
        {
            return Sheet.CellsInOrder().Select(kv => kv.Value).Where(c => !c.IsEmpty && a.Contains(c.Row, c.Col));
        }

        /// <summary>Every cell of the range, each as a range of its own, row by row.</summary>
        public IEnumerator GetEnumerator()
        {
            foreach (Area a in Areas)
                for (int r = a.Row1; r <= a.Row2; r++)
                    for (int c = a.Col1; c <= a.Col2; c++) yield return new Range(Sheet, new Area(r, c, r, c));
        }
    }

    /// <summary>One cell: its constant or its formula with the value last calculated.</summary>
    internal class Cell
    {
        internal Cell(Worksheet sheet, int row, int col)
        {
            Sheet = sheet;
            Row = row;
            Col = col;
            Locked = true;
        }

        internal readonly Worksheet Sheet;
        internal readonly int Row, Col;
        internal object Value;
        internal string Formula;
        internal bool Locked;
        internal Area Array;
        internal bool Bold;
        internal string NumberFormat;
        internal object LineStyle;
        internal object InteriorColor;

        /// <summary>A copy of the cell's content and formats placed at another row and column.</summary>
        internal Cell Clone(int row, int col)
        {
            return new Cell(Sheet, row, col) { Value = Value, Formula = Formula, Locked = Locked, Bold = Bold, NumberFormat = NumberFormat, LineStyle = LineStyle, InteriorColor = InteriorColor };
        }

        internal bool IsEmpty { get { return Formula == null && (Value == null || "".Equals(Value)); } }
        internal string FormulaText { get { return Formula ?? Text(Value); } }

        internal void Set(object content)
        {
            string s = content as string;
            Array = null;
            if (s != null && s.Length > 1 && s[0] == '=')
            {
                Formula = s;
                Value = null;
                Calculate();
                return;
            }
            Formula = null;
            double d;
            if (s != null && double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out d)) Value = d;
            else Value = FormulaEvaluator.Normalize(s == "" ? null : content);
        }

        internal void Calculate()
        {
            if (Formula != null) Value = FormulaEvaluator.Evaluate(this);
        }

        internal Range AsRange() { return new Range(Sheet, new Area(Row, Col, Row, Col)); }

        internal static string Text(object v)
        {
            if (v == null) return "";
            if (v is bool) return (bool)v ? "TRUE" : "FALSE";
            return Convert.ToString(v, CultureInfo.InvariantCulture);
        }
    }

    internal enum RangeKind { Cells, Rows, Columns }

    public class Font
    {
        private readonly Range range;
        internal Font(Range range) { this.range = range; }

        public object Bold
        {
            get { Cell c = range.Sheet.CellAt(range.Row, range.Column, false); return c != null && c.Bold; }
            set { foreach (Range cell in range) range.Sheet.CellAt(cell.Row, cell.Column, true).Bold = Convert.ToBoolean(value); }
        }
    }

    public class Borders
    {
        private readonly Range range;
        internal Borders(Range range) { this.range = range; }

        /// <summary>The line of every cell's edges in the range (xlLineStyleNone when none was set).</summary>
        public object LineStyle
        {
            get { Cell c = range.Sheet.CellAt(range.Row, range.Column, false); return c == null || c.LineStyle == null ? XlLineStyle.xlLineStyleNone : c.LineStyle; }
            set { foreach (Range cell in range) range.Sheet.CellAt(cell.Row, cell.Column, true).LineStyle = value; }
        }
    }

    public class Interior
    {
        private readonly Range range;
        internal Interior(Range range) { this.range = range; }

        /// <summary>The fill colour (an OLE colour) of every cell in the range; null when none was set.</summary>
        public object Color
        {
            get { Cell c = range.Sheet.CellAt(range.Row, range.Column, false); return c == null ? null : c.InteriorColor; }
            set { foreach (Range cell in range) range.Sheet.CellAt(cell.Row, cell.Column, true).InteriorColor = value; }
        }
    }

    /// <summary>A block of cells from (Row1, Col1) to (Row2, Col2), 1-based.</summary>
    internal class Area : IEquatable<Area>
    {
        private static readonly Regex CellPattern = new Regex(@"^\$?([A-Za-z]{1,3})\$?(\d+)$");

        internal Area(int row1, int col1, int row2, int col2)
        {
            Row1 = row1; Col1 = col1; Row2 = row2; Col2 = col2;
        }

        internal readonly int Row1, Col1, Row2, Col2;

        internal bool Contains(int row, int col) { return row >= Row1 && row <= Row2 && col >= Col1 && col <= Col2; }

        /// <summary>"B2", "$B$2" or "A1:C3".</summary>
        internal static Area Parse(string address)
        {
            string[] parts = address.Split(':');
            Area a = ParseCell(parts[0]), b = parts.Length > 1 ? ParseCell(parts[1]) : a;
            return new Area(Math.Min(a.Row1, b.Row1), Math.Min(a.Col1, b.Col1), Math.Max(a.Row1, b.Row1), Math.Max(a.Col1, b.Col1));
        }

        internal static Area ParseCell(string address)
        {
            Match m = CellPattern.Match(address.Trim());
            if (!m.Success) throw new ArgumentException("Not a cell address: " + address);
            int col = 0;
            foreach (char ch in m.Groups[1].Value.ToUpperInvariant()) col = col * 26 + (ch - 'A' + 1);
            int row = int.Parse(m.Groups[2].Value, CultureInfo.InvariantCulture);
            return new Area(row, col, row, col);
        }

        internal static bool IsCell(string text) { return CellPattern.IsMatch(text); }

        private static string CellName(int row, int col)
        {
            string letters = "";
            for (int c = col; c > 0; c = (c - 1) / 26) letters = (char)('A' + (c - 1) % 26) + letters;
            return "$" + letters + "$" + row.ToString(CultureInfo.InvariantCulture);
        }

        public override string ToString()
        {
            string first = CellName(Row1, Col1);
            return Row1 == Row2 && Col1 == Col2 ? first : first + ":" + CellName(Row2, Col2);
        }

        public bool Equals(Area other) { return other != null && other.ToString() == ToString(); }
        public override bool Equals(object obj) { return Equals(obj as Area); }
        public override int GetHashCode() { return ToString().GetHashCode(); }
    }
}
