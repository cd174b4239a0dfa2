// Stand-in for the DevExpress.Spreadsheet namespace (DevExpress.Spreadsheet.v19.1.Core): a workbook of worksheets
// whose cells hold values, formulas and formatting, with ranges, merging, protection, print settings and page
// breaks. Values are kept as given (formulas are kept as text, not calculated). A workbook saves to and loads
// from a plain .xlsx package (cell values only).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Printing;
using System.Globalization;
using System.IO;
using System.IO.Packaging;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using DevExpress.Spreadsheet.Functions;

namespace DevExpress.Spreadsheet
{
    /// <summary>
    /// Cell values, formulas kept as text, and per-cell formats are stored in a dictionary keyed by
    /// row and column, with an entry created on first access. Unlike DevExpress, this stub
    /// calculates nothing: Calculate, BeginUpdate and EndUpdate do nothing. Files are always
    /// written and read as .xlsx packages holding only sheet names, cell values, formulas and
    /// defined names, whatever format is passed. Fonts, fills, borders, widths, merges and print
    /// settings are neither saved nor loaded.
    /// </summary>
    public enum DocumentFormat { Undefined, Xlsx, Xlsm, Xls, Csv, Text }
    public enum CalculationMode { Automatic, AutomaticExceptTables, Manual }
    public enum SpreadsheetHorizontalAlignment { General, Left, Center, Right, Fill, Justify, CenterContinuous, Distributed }
    public enum SpreadsheetVerticalAlignment { Top, Center, Bottom, Justify, Distributed }
    public enum BorderLineStyle { None, Thin, Medium, Dashed, Dotted, Thick, Double, Hair }
    public enum MergeCellsMode { Default, ByRows, ByColumns, IgnoreIntersections }
    public enum PageOrientation { Default, Portrait, Landscape }
    public enum PageOrder { DownThenOver, OverThenDown }
    public enum CellValueType { None, Boolean, Numeric, DateTime, Text, Error, Unknown }
    [Flags] public enum WorksheetProtectionPermissions { Default = 0 }

    /// <summary>A cell value: empty, number, text, boolean or date.</summary>
    public class CellValue
    {
        public static readonly CellValue Empty = new CellValue(null);
        readonly object value;
        CellValue(object value) { this.value = value; }
        public CellValueType Type
        {
            get
            {
                if (value == null) return CellValueType.None;
                if (value is string) return CellValueType.Text;
                if (value is bool) return CellValueType.Boolean;
                if (value is DateTime) return CellValueType.DateTime;
                return CellValueType.Numeric;
            }
        }
        public bool IsEmpty { get { return value == null; } }
        public bool IsNumeric { get { return Type == CellValueType.Numeric; } }
        public bool IsText { get { return Type == CellValueType.Text; } }
        public double NumericValue { get { return IsNumeric ? Convert.ToDouble(value) : 0; } }
        public string TextValue { get { return value as string; } }
        public bool BooleanValue { get { return value is bool && (bool)value; } }
        public DateTime DateTimeValue { get { return value is DateTime ? (DateTime)value : DateTime.MinValue; } }
        public object ToObject() { return value; }
        public override string ToString() { return value == null ? "" : Convert.ToString(value, CultureInfo.CurrentCulture); }
        public static CellValue FromObject(object value)
        {
            if (value == null || value is DBNull) return Empty;
            if (value is CellValue) return (CellValue)value;
            if (value is string || value is bool || value is DateTime) return new CellValue(value);
            if (value is char) return new CellValue(value.ToString());
            if (value is IConvertible) return new CellValue(Convert.ToDouble(value, CultureInfo.InvariantCulture));
            return new CellValue(value.ToString());
        }
        public static implicit operator CellValue(double v) { return new CellValue(v); }
        public static implicit operator CellValue(decimal v) { return new CellValue((double)v); }
        public static implicit operator CellValue(int v) { return new CellValue((double)v); }
        public static implicit operator CellValue(string v) { return v == null ? Empty : new CellValue(v); }
        public static implicit operator CellValue(bool v) { return new CellValue(v); }
        public static implicit operator CellValue(DateTime v) { return new CellValue(v); }
    }

    public class SpreadsheetFont
    {
        public string Name { get; set; } = "Calibri";
        public double Size { get; set; } = 11;
        public bool Bold { get; set; }
        public bool Italic { get; set; }
        public Color Color { get; set; } = Color.Black;
    }

    public class Alignment
    {
        public SpreadsheetHorizontalAlignment Horizontal { get; set; }
        public SpreadsheetVerticalAlignment Vertical { get; set; }
        public bool WrapText { get; set; }
        public int Indent { get; set; }
    }

    public class Protection
    {
        public bool Locked { get; set; } = true;
        public bool Hidden { get; set; }
    }

    public class Fill
    {
        public Color BackgroundColor { get; set; } = Color.Empty;
    }

    public class Border
    {
        public BorderLineStyle LineStyle { get; set; }
        public Color Color { get; set; }
    }

    public class Borders
    {
        public Border LeftBorder { get; } = new Border();
        public Border RightBorder { get; } = new Border();
        public Border TopBorder { get; } = new Border();
        public Border BottomBorder { get; } = new Border();
        /// <summary>
        /// In this stub SetAllBorders sets the same four sides as SetOutsideBorders. DevExpress
        /// also draws the inside borders between the cells of a range.
        /// </summary>
        public void SetAllBorders(Color color, BorderLineStyle style) { SetOutsideBorders(color, style); }
        public void SetOutsideBorders(Color color, BorderLineStyle style)
        {
            foreach (var b in new[] { LeftBorder, RightBorder, TopBorder, BottomBorder }) { b.Color = color; b.LineStyle = style; }
        }
        public void RemoveBorders() { SetOutsideBorders(Color.Empty, BorderLineStyle.None); }
    }

    /// <summary>The look of a cell.</summary>
    public class Formatting
    {
        public SpreadsheetFont Font { get; } = new SpreadsheetFont();
        public Alignment Alignment { get; } = new Alignment();
        public Protection Protection { get; } = new Protection();
        public Fill Fill { get; } = new Fill();
        public Borders Borders { get; } = new Borders();
        public string NumberFormat { get; set; } = "";
        public Color FillColor { get { return Fill.BackgroundColor; } set { Fill.BackgroundColor = value; } }
    }

    sealed class CellData
    {
        public CellValue Value = CellValue.Empty;
        public string Formula;
        public Formatting Format = new Formatting();
    }

    /// <summary>A rectangle of cells of one worksheet. Setting a value, formula or format sets it in every cell.</summary>
    public class Range : IEnumerable<Cell>
    {
        internal Range(Worksheet sheet, int top, int left, int bottom, int right)
        { Worksheet = sheet; TopRowIndex = Math.Min(top, bottom); LeftColumnIndex = Math.Min(left, right); BottomRowIndex = Math.Max(top, bottom); RightColumnIndex = Math.Max(left, right); }
        public Worksheet Worksheet { get; private set; }
        public int TopRowIndex { get; private set; }
        public int BottomRowIndex { get; private set; }
        public int LeftColumnIndex { get; private set; }
        public int RightColumnIndex { get; private set; }
        public int RowCount { get { return BottomRowIndex - TopRowIndex + 1; } }
        public int ColumnCount { get { return RightColumnIndex - LeftColumnIndex + 1; } }
        public Cell this[int index] { get { return Worksheet.Cells[TopRowIndex + index / ColumnCount, LeftColumnIndex + index % ColumnCount]; } }
        public Cell this[int row, int column] { get { return Worksheet.Cells[TopRowIndex + row, LeftColumnIndex + column]; } }

        /// <summary>The cells a setting goes to: every cell of a small range; of a large one (whole rows or columns), the cells in use.</summary>
        IEnumerable<CellData> Data
        {
            get
            {
                // In this stub, a setting applied to a range of more than 100,000 cells reaches
                // only cells already in the dictionary. DevExpress applies it to every cell of the
                // range.
                if ((long)RowCount * ColumnCount <= 100000) return this.Select(c => Worksheet.Data(c.RowIndex, c.ColumnIndex)).ToList();
                return Worksheet.cells.Where(kv => kv.Key.Item1 >= TopRowIndex && kv.Key.Item1 <= BottomRowIndex && kv.Key.Item2 >= LeftColumnIndex && kv.Key.Item2 <= RightColumnIndex).Select(kv => kv.Value).ToList();
            }
        }
        CellData First { get { return Worksheet.Data(TopRowIndex, LeftColumnIndex); } }

        public CellValue Value { get { return First.Value; } set { foreach (var d in Data) { d.Value = value ?? CellValue.Empty; d.Formula = null; } } }
        public string Formula { get { return First.Formula; } set { foreach (var d in Data) d.Formula = value; } }
        /// <summary>
        /// In this stub, Formatting, Font, Alignment, Protection, Borders and Fill return the
        /// top-left cell's own objects, so a change made through them reaches that one cell.
        /// DevExpress applies such changes to every cell of the range.
        /// </summary>
        public Formatting Formatting { get { return First.Format; } }
        public SpreadsheetFont Font { get { return First.Format.Font; } }
        public Alignment Alignment { get { return First.Format.Alignment; } }
        public Protection Protection { get { return First.Format.Protection; } }
        public Borders Borders { get { return First.Format.Borders; } }
        public Fill Fill { get { return First.Format.Fill; } }
        public string NumberFormat { get { return First.Format.NumberFormat; } set { foreach (var d in Data) d.Format.NumberFormat = value; } }
        public Color FillColor { get { return First.Format.Fill.BackgroundColor; } set { foreach (var d in Data) d.Format.Fill.BackgroundColor = value; } }
        public double ColumnWidthInCharacters { get { return Worksheet.Columns[LeftColumnIndex].WidthInCharacters; } set { for (int c = LeftColumnIndex; c <= RightColumnIndex; c++) Worksheet.Columns[c].WidthInCharacters = value; } }
        public double ColumnWidth { get { return Worksheet.Columns[LeftColumnIndex].Width; } set { for (int c = LeftColumnIndex; c <= RightColumnIndex; c++) Worksheet.Columns[c].Width = value; } }
        public bool IsMerged { get { return Worksheet.merged.Any(m => m.Intersect(this) != null); } }

        public void Merge() { Merge(MergeCellsMode.Default); }
        /// <summary>
        /// This stub ignores the mode and keeps the values of all merged cells. DevExpress merges
        /// by rows or columns as the mode says and keeps only the top-left cell's data.
        /// </summary>
        public void Merge(MergeCellsMode mode) { Worksheet.MergeCells(this); }
        public void UnMerge() { Worksheet.UnMergeCells(this); }
        public void Clear() { Worksheet.ClearContents(this); Worksheet.ClearFormats(this); }
        public void ClearContents() { Worksheet.ClearContents(this); }
        public void SetValue(object value) { Value = CellValue.FromObject(value); }

        /// <summary>Sets the value from text as typed: "=..." is a formula, a number or date in the current culture becomes one, else text.</summary>
        public void SetValueFromText(string text)
        {
            double d; DateTime dt;
            if (string.IsNullOrEmpty(text)) Value = CellValue.Empty;
            else if (text.StartsWith("=")) Formula = text;
            else if (double.TryParse(text, NumberStyles.Any, CultureInfo.CurrentCulture, out d)) Value = d;
            else if (DateTime.TryParse(text, CultureInfo.CurrentCulture, DateTimeStyles.None, out dt)) Value = dt;
            else Value = text;
        }
        /// <summary>
        /// This stub ignores the flag. DevExpress uses it to decide whether the cell's number
        /// format is kept.
        /// </summary>
        public void SetValueFromText(string text, bool preserveNumberFormat) { SetValueFromText(text); }

        /// <summary>Widens each column to its longest text (7 pixels a character).</summary>
        public void AutoFitColumns()
        {
            for (int c = LeftColumnIndex; c <= RightColumnIndex; c++)
            {
                int col = c;
                var longest = Worksheet.cells.Where(kv => kv.Key.Item2 == col && kv.Key.Item1 >= TopRowIndex && kv.Key.Item1 <= BottomRowIndex).Select(kv => kv.Value.Value.ToString().Length).DefaultIfEmpty(0).Max();
                if (longest > 0) Worksheet.Columns[c].WidthInCharacters = longest + 1;
            }
        }

        /// <summary>Copies values, formulas and formats of the source range to this range's top left corner.</summary>
        public void CopyFrom(Range source)
        {
            foreach (var c in source.ToList())
            {
                var from = source.Worksheet.Data(c.RowIndex, c.ColumnIndex);
                var to = Worksheet.Data(TopRowIndex + c.RowIndex - source.TopRowIndex, LeftColumnIndex + c.ColumnIndex - source.LeftColumnIndex);
                // The target cell gets the source's Formatting object itself, so a later format
                // change to either cell shows in both. DevExpress gives the target its own copy of
                // the format.
                to.Value = from.Value; to.Formula = from.Formula; to.Format = from.Format;
            }
        }

        /// <summary>The common part of two ranges, Nothing when they do not meet.</summary>
        public Range Intersect(Range other)
        {
            if (other == null || other.Worksheet != Worksheet) return null;
            int t = Math.Max(TopRowIndex, other.TopRowIndex), b = Math.Min(BottomRowIndex, other.BottomRowIndex);
            int l = Math.Max(LeftColumnIndex, other.LeftColumnIndex), r = Math.Min(RightColumnIndex, other.RightColumnIndex);
            return t > b || l > r ? null : new Range(Worksheet, t, l, b, r);
        }

        public string GetReferenceA1() { return GetReferenceA1(false); }
        public string GetReferenceA1(bool absolute)
        {
            string a = Worksheet.CellName(TopRowIndex, LeftColumnIndex);
            return RowCount == 1 && ColumnCount == 1 ? a : a + ":" + Worksheet.CellName(BottomRowIndex, RightColumnIndex);
        }

        public IEnumerator<Cell> GetEnumerator()
        {
            for (int r = TopRowIndex; r <= BottomRowIndex; r++)
                for (int c = LeftColumnIndex; c <= RightColumnIndex; c++) yield return new Cell(Worksheet, r, c);
        }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
        public override bool Equals(object obj) { var o = obj as Range; return o != null && o.Worksheet == Worksheet && o.GetReferenceA1() == GetReferenceA1(); }
        public override int GetHashCode() { return GetReferenceA1().GetHashCode(); }
        public override string ToString() { return GetReferenceA1(); }
    }

    public class Cell : Range
    {
        internal Cell(Worksheet sheet, int row, int column) : base(sheet, row, column, row, column) { }
        public int RowIndex { get { return TopRowIndex; } }
        public int ColumnIndex { get { return LeftColumnIndex; } }
        /// <summary>
        /// This stub shows the value with the current culture and ignores NumberFormat. DevExpress
        /// formats the display text by the cell's number format.
        /// </summary>
        public string DisplayText { get { return Value.ToString(); } }
    }

    public class CellCollection : IEnumerable<Cell>
    {
        readonly Worksheet sheet;
        internal CellCollection(Worksheet sheet) { this.sheet = sheet; }
        public Cell this[int row, int column] { get { return new Cell(sheet, row, column); } }
        public Cell this[string reference] { get { var r = sheet.Range[reference]; return new Cell(sheet, r.TopRowIndex, r.LeftColumnIndex); } }
        public IEnumerator<Cell> GetEnumerator() { return sheet.cells.Keys.Select(k => new Cell(sheet, k.Item1, k.Item2)).ToList().GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    /// <summary>Finds ranges by A1 reference ("A1", "B2:C5", "$A:$XFD", "3:5") or by corners.</summary>
    public class RangeProvider
    {
        readonly Worksheet sheet;
        internal RangeProvider(Worksheet sheet) { this.sheet = sheet; }
        public Range this[string reference] { get { return sheet.Parse(reference); } }
        public Range FromLTRB(int leftColumnIndex, int topRowIndex, int rightColumnIndex, int bottomRowIndex) { return new Range(sheet, topRowIndex, leftColumnIndex, bottomRowIndex, rightColumnIndex); }
        public Range Parse(string reference) { return sheet.Parse(reference); }
    }

    public class Row : Range
    {
        internal Row(Worksheet sheet, int index) : base(sheet, index, 0, index, Worksheet.MaxColumn) { }
        public int Index { get { return TopRowIndex; } }
        /// <summary>
        /// Rows[index] builds a new Row each time and Height lives only on that object, so a height
        /// set here is not kept. DevExpress stores row heights in the worksheet.
        /// </summary>
        public double Height { get; set; }
    }

    public class RowCollection
    {
        readonly Worksheet sheet;
        internal RowCollection(Worksheet sheet) { this.sheet = sheet; }
        public Row this[int index] { get { return new Row(sheet, index); } }
        public int Count { get { return sheet.cells.Count == 0 ? 0 : sheet.cells.Keys.Max(k => k.Item1) + 1; } }
        public int LastUsedIndex { get { return Count - 1; } }
        public void Insert(int index) { Insert(index, 1); }
        public void Insert(int index, int count) { sheet.ShiftRows(index, count); }
        public void Remove(int index) { Remove(index, 1); }
        public void Remove(int index, int count) { sheet.ShiftRows(index + count, -count); }
        public void Hide(int first, int last) { for (int i = first; i <= last; i++) sheet.hiddenRows.Add(i); }
        public void Unhide(int first, int last) { for (int i = first; i <= last; i++) sheet.hiddenRows.Remove(i); }
    }

    /// <summary>A whole column; its width (pixels, 7 to a character) is kept by the worksheet.</summary>
    public class Column : Range
    {
        readonly ColumnCollection owner;
        internal Column(Worksheet sheet, ColumnCollection owner, int index) : base(sheet, 0, index, Worksheet.MaxRow, index) { this.owner = owner; }
        public int Index { get { return LeftColumnIndex; } }
        public double Width { get { double w; return owner.widths.TryGetValue(Index, out w) ? w : 64; } set { owner.widths[Index] = value; } }
        public double WidthInCharacters { get { return Width / 7.0; } set { Width = value * 7.0; } }
        public bool Visible { get { return !owner.hidden.Contains(Index); } set { if (value) owner.hidden.Remove(Index); else owner.hidden.Add(Index); } }
        public void AutoFit() { AutoFitColumns(); }
    }

    public class ColumnCollection
    {
        readonly Worksheet sheet;
        internal readonly Dictionary<int, double> widths = new Dictionary<int, double>();
        internal readonly HashSet<int> hidden = new HashSet<int>();
        internal ColumnCollection(Worksheet sheet) { this.sheet = sheet; }
        public Column this[int index] { get { return new Column(sheet, this, index); } }
        public Column this[string name] { get { return this[Worksheet.ColumnIndex(name.Trim('$'))]; } }
        public int Count { get { return sheet.cells.Count == 0 ? 0 : sheet.cells.Keys.Max(k => k.Item2) + 1; } }
        public void AutoFit(int first, int last) { for (int i = first; i <= last; i++) this[i].AutoFit(); }
    }

    public class PageBreaksCollection : List<int> { }

    public class WorksheetPrintOptions
    {
        public bool AutoPageBreaks { get; set; } = true;
        public bool PrintGridlines { get; set; }
        public bool FitToPage { get; set; }
        public int FitToWidth { get; set; } = 1;
        public int FitToHeight { get; set; } = 1;
        public bool PrintTitles { get; set; }
        public PageOrder PageOrder { get; set; }
        public int Scale { get; set; } = 100;
    }

    public class Margins
    {
        public float Left { get; set; }
        public float Right { get; set; }
        public float Top { get; set; }
        public float Bottom { get; set; }
        public float Header { get; set; }
        public float Footer { get; set; }
    }

    public class WorksheetView
    {
        public bool ShowGridlines { get; set; } = true;
        public PaperKind PaperKind { get; set; } = PaperKind.A4;
        public PageOrientation Orientation { get; set; }
        public Margins Margins { get; } = new Margins();
        public float Zoom { get; set; } = 100;
    }

    public class HeaderFooterSection
    {
        public string Left { get; set; }
        public string Center { get; set; }
        public string Right { get; set; }
    }

    public class WorksheetHeaderFooterOptions
    {
        public bool AlignWithMargins { get; set; }
        public bool DifferentFirst { get; set; }
        public bool DifferentOddEven { get; set; }
        public HeaderFooterSection OddHeader { get; } = new HeaderFooterSection();
        public HeaderFooterSection OddFooter { get; } = new HeaderFooterSection();
        public HeaderFooterSection EvenHeader { get; } = new HeaderFooterSection();
        public HeaderFooterSection EvenFooter { get; } = new HeaderFooterSection();
        public HeaderFooterSection FirstHeader { get; } = new HeaderFooterSection();
        public HeaderFooterSection FirstFooter { get; } = new HeaderFooterSection();
    }

    public class AutoFilter
    {
        public Range Range { get; private set; }
        public void Apply(Range range) { Range = range; }
        public void Disable() { Range = null; }
    }

    /// <summary>A sheet of cells: values, formulas and formats by row and column.</summary>
    public class Worksheet
    {
        internal const int MaxColumn = 16383, MaxRow = 1048575;
        internal readonly Dictionary<Tuple<int, int>, CellData> cells = new Dictionary<Tuple<int, int>, CellData>();
        internal readonly List<Range> merged = new List<Range>();
        internal readonly HashSet<int> hiddenRows = new HashSet<int>();
        readonly List<Range> printRanges = new List<Range>();
        string password;

        internal Worksheet(IWorkbook workbook, string name)
        {
            Workbook = workbook; Name = name;
            Cells = new CellCollection(this); Range = new RangeProvider(this); Rows = new RowCollection(this); Columns = new ColumnCollection(this);
        }

        public IWorkbook Workbook { get; private set; }
        public string Name { get; set; }
        public int Index { get { return Workbook.Worksheets.IndexOf(this); } }
        public CellCollection Cells { get; private set; }
        public RangeProvider Range { get; private set; }
        public RowCollection Rows { get; private set; }
        public ColumnCollection Columns { get; private set; }
        public Range this[string reference] { get { return Parse(reference); } }
        public PageBreaksCollection HorizontalPageBreaks { get; } = new PageBreaksCollection();
        public PageBreaksCollection VerticalPageBreaks { get; } = new PageBreaksCollection();
        public WorksheetPrintOptions PrintOptions { get; } = new WorksheetPrintOptions();
        public WorksheetView ActiveView { get; } = new WorksheetView();
        public WorksheetHeaderFooterOptions HeaderFooterOptions { get; } = new WorksheetHeaderFooterOptions();
        public AutoFilter AutoFilter { get; } = new AutoFilter();
        public Range PrintRange { get; private set; }
        public bool IsProtected { get; private set; }
        public WorksheetProtectionPermissions ProtectionPermissions { get; private set; }
        public int FrozenRows { get; private set; }
        public Range Selection { get; set; }
        public Cell SelectedCell { get { var s = Selection; return new Cell(this, s == null ? 0 : s.TopRowIndex, s == null ? 0 : s.LeftColumnIndex); } }
        public bool Visible { get; set; } = true;
        public IList<Range> GetSelectedRanges() { return Selection == null ? new List<Range> { SelectedCell } : new List<Range> { Selection }; }

        internal CellData Data(int row, int column)
        {
            var key = Tuple.Create(row, column);
            CellData d;
            if (!cells.TryGetValue(key, out d)) cells[key] = d = new CellData();
            return d;
        }

        /// <summary>The range from A1 to the last cell that holds a value.</summary>
        public Range GetUsedRange()
        {
            // This stub's used range always starts at A1 and counts only cells with a value or
            // formula. DevExpress starts it at the first used cell and also counts formatted
            // cells.
            var used = cells.Where(kv => !kv.Value.Value.IsEmpty || kv.Value.Formula != null).Select(kv => kv.Key).ToList();
            if (used.Count == 0) return new Range(this, 0, 0, 0, 0);
            return new Range(this, 0, 0, used.Max(k => k.Item1), used.Max(k => k.Item2));
        }

        public void ClearContents(Range range) { foreach (var c in range.ToList()) { CellData d; if (cells.TryGetValue(Tuple.Create(c.RowIndex, c.ColumnIndex), out d)) { d.Value = CellValue.Empty; d.Formula = null; } } }
        public void ClearFormats(Range range) { foreach (var c in range.ToList()) { CellData d; if (cells.TryGetValue(Tuple.Create(c.RowIndex, c.ColumnIndex), out d)) d.Format = new Formatting(); } }
        public void Clear(Range range) { ClearContents(range); ClearFormats(range); }
        public void MergeCells(Range range) { UnMergeCells(range); merged.Add(range); }
        public void UnMergeCells(Range range) { merged.RemoveAll(m => m.Intersect(range) != null); }
        public void SetPrintRange(Range range) { printRanges.Clear(); printRanges.Add(range); PrintRange = range; }
        public void AddPrintRange(Range range) { printRanges.Add(range); if (PrintRange == null) PrintRange = range; }
        public void ClearPrintRange() { printRanges.Clear(); PrintRange = null; }
        public IList<Range> GetPrintRanges() { return printRanges; }
        public void FreezeRows(int rowOffset) { FrozenRows = rowOffset + 1; }
        public void UnfreezePanes() { FrozenRows = 0; }
        public void Protect(string password, WorksheetProtectionPermissions permissions) { this.password = password; ProtectionPermissions = permissions; IsProtected = true; }

        /// <summary>Lifts the protection when the password matches.</summary>
        public bool Unprotect(string password)
        {
            if (IsProtected && (this.password ?? "") != (password ?? "")) return false;
            IsProtected = false; return true;
        }

        /// <summary>Moves the rows from fromRow down (count > 0) or up over the removed rows (count < 0).</summary>
        internal void ShiftRows(int fromRow, int count)
        {
            // Only cell entries move. Merged ranges, hidden rows, page breaks and formulas that
            // refer to moved cells stay as they were, whereas DevExpress adjusts them on insert
            // and delete.
            if (count < 0) foreach (var k in cells.Keys.Where(k => k.Item1 >= fromRow + count && k.Item1 < fromRow).ToList()) cells.Remove(k);
            var moved = cells.Where(kv => kv.Key.Item1 >= fromRow).ToList();
            foreach (var kv in moved) cells.Remove(kv.Key);
            foreach (var kv in moved) cells[Tuple.Create(kv.Key.Item1 + count, kv.Key.Item2)] = kv.Value;
        }

        internal static int ColumnIndex(string letters)
        {
            int n = 0;
            foreach (char ch in letters.ToUpperInvariant()) n = n * 26 + (ch - 'A' + 1);
            return n - 1;
        }

        internal string CellName(int row, int column)
        {
            string s = ""; int c = column + 1;
            while (c > 0) { int m = (c - 1) % 26; s = (char)('A' + m) + s; c = (c - 1) / 26; }
            return s + (row + 1).ToString(CultureInfo.InvariantCulture);
        }

        internal Range Parse(string reference)
        {
            var parts = reference.Replace("$", "").Split(':');
            var a = Regex.Match(parts[0], @"^([A-Za-z]*)(\d*)$");
            var b = Regex.Match(parts.Length > 1 ? parts[1] : parts[0], @"^([A-Za-z]*)(\d*)$");
            if (!a.Success || !b.Success) throw new ArgumentException("Invalid reference " + reference);
            int l = a.Groups[1].Value == "" ? 0 : ColumnIndex(a.Groups[1].Value), t = a.Groups[2].Value == "" ? 0 : int.Parse(a.Groups[2].Value) - 1;
            int r = b.Groups[1].Value == "" ? MaxColumn : ColumnIndex(b.Groups[1].Value), bo = b.Groups[2].Value == "" ? MaxRow : int.Parse(b.Groups[2].Value) - 1;
            return new Range(this, t, l, bo, r);
        }
    }

    public class WorksheetCollection : IEnumerable<Worksheet>
    {
        readonly List<Worksheet> sheets = new List<Worksheet>();
        readonly IWorkbook owner;
        Worksheet active;
        internal WorksheetCollection(IWorkbook owner) { this.owner = owner; }
        public Worksheet this[int index] { get { return sheets[index]; } }
        public Worksheet this[string name] { get { return sheets.FirstOrDefault(s => string.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase)); } }
        public int Count { get { return sheets.Count; } }
        public Worksheet ActiveWorksheet { get { return active ?? sheets.FirstOrDefault(); } set { active = value; } }
        public Worksheet Add() { return Add("Sheet" + (sheets.Count + 1)); }
        public Worksheet Add(string name) { var s = new Worksheet(owner, name); sheets.Add(s); return s; }
        public void Remove(Worksheet sheet) { sheets.Remove(sheet); if (active == sheet) active = null; }
        public void Clear() { sheets.Clear(); active = null; }
        public int IndexOf(Worksheet sheet) { return sheets.IndexOf(sheet); }
        public IEnumerator<Worksheet> GetEnumerator() { return sheets.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    /// <summary>A name for a range of the workbook ("Sheet1!$A$1:$B$3").</summary>
    public class DefinedName
    {
        readonly IWorkbook workbook;
        internal DefinedName(IWorkbook workbook, string name, string refersTo) { this.workbook = workbook; Name = name; RefersTo = refersTo; }
        public string Name { get; set; }
        public string RefersTo { get; set; }
        public string Comment { get; set; }
        /// <summary>The range the name refers to; Nothing when it names no sheet of the workbook.</summary>
        public Range Range
        {
            get
            {
                var text = (RefersTo ?? "").TrimStart('=');
                int bang = text.LastIndexOf('!');
                var sheet = bang < 0 ? workbook.Worksheets.ActiveWorksheet : workbook.Worksheets[text.Substring(0, bang).Trim('\'')];
                return sheet == null ? null : sheet.Range[text.Substring(bang + 1)];
            }
        }
    }

    public class DefinedNameCollection : IEnumerable<DefinedName>
    {
        readonly List<DefinedName> names = new List<DefinedName>();
        readonly IWorkbook workbook;
        internal DefinedNameCollection(IWorkbook workbook) { this.workbook = workbook; }
        public int Count { get { return names.Count; } }
        public DefinedName this[int index] { get { return names[index]; } }
        public DefinedName Add(string name, string refersTo)
        {
            Remove(name);
            var n = new DefinedName(workbook, name, refersTo); names.Add(n); return n;
        }
        public DefinedName GetDefinedName(string name) { return names.FirstOrDefault(n => string.Equals(n.Name, name, StringComparison.OrdinalIgnoreCase)); }
        public bool Contains(string name) { return GetDefinedName(name) != null; }
        public bool Remove(string name) { return names.RemoveAll(n => string.Equals(n.Name, name, StringComparison.OrdinalIgnoreCase)) > 0; }
        public void Clear() { names.Clear(); }
        public IEnumerator<DefinedName> GetEnumerator() { return names.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    public class CalculationOptions
    {
        public CalculationMode Mode { get; set; }
    }

    public class DocumentSettings
    {
        public CalculationOptions Calculation { get; } = new CalculationOptions();
    }

    public class DocumentOptions
    {
        public CultureInfo Culture { get; set; } = CultureInfo.CurrentCulture;
    }

    public interface IWorkbook
    {
        WorksheetCollection Worksheets { get; }
        DefinedNameCollection DefinedNames { get; }
        CustomFunctionCollection CustomFunctions { get; }
        DocumentSettings DocumentSettings { get; }
        DocumentOptions Options { get; }
        void LoadDocument(string fileName);
        void LoadDocument(string fileName, DocumentFormat format);
        void SaveDocument(string fileName);
        void LoadDocument(Stream stream, DocumentFormat format);
        void SaveDocument(string fileName, DocumentFormat format);
        void SaveDocument(Stream stream, DocumentFormat format);
        void CreateNewDocument();
        void BeginUpdate();
        void EndUpdate();
        void Calculate();
    }

    /// <summary>A workbook; files are plain .xlsx packages with the cell values of each sheet.</summary>
    public class Workbook : IWorkbook
    {
        const string Ns = "http://schemas.openxmlformats.org/spreadsheetml/2006/main";
        const string RelNs = "http://schemas.openxmlformats.org/officeDocument/2006/relationships";

        public Workbook() { Worksheets = new WorksheetCollection(this); DefinedNames = new DefinedNameCollection(this); Worksheets.Add(); }
        public WorksheetCollection Worksheets { get; private set; }
        public DefinedNameCollection DefinedNames { get; private set; }
        public CustomFunctionCollection CustomFunctions { get; } = new CustomFunctionCollection();
        public DocumentSettings DocumentSettings { get; } = new DocumentSettings();
        public DocumentOptions Options { get; } = new DocumentOptions();
        public string CurrentFileName { get; private set; }
        public void BeginUpdate() { }
        public void EndUpdate() { }
        public void Calculate() { }
        public void CreateNewDocument() { Worksheets.Clear(); DefinedNames.Clear(); Worksheets.Add(); CurrentFileName = null; }

        /// <summary>
        /// This stub always reads the file as .xlsx. DevExpress picks the format from the file
        /// name's extension.
        /// </summary>
        public void LoadDocument(string fileName) { LoadDocument(fileName, DocumentFormat.Xlsx); }
        public void SaveDocument(string fileName) { SaveDocument(fileName, DocumentFormat.Xlsx); }
        public void SaveDocument(string fileName, DocumentFormat format) { using (var f = File.Create(fileName)) SaveDocument(f, format); CurrentFileName = fileName; }
        public void LoadDocument(string fileName, DocumentFormat format) { using (var f = File.OpenRead(fileName)) LoadDocument(f, format); CurrentFileName = fileName; }

        public void SaveDocument(Stream stream, DocumentFormat format)
        {
            XNamespace x = Ns, r = RelNs;
            using (var pkg = Package.Open(stream, FileMode.Create))
            {
                var wbUri = new Uri("/xl/workbook.xml", UriKind.Relative);
                var wb = pkg.CreatePart(wbUri, "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml");
                pkg.CreateRelationship(wbUri, TargetMode.Internal, "http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument");
                var sheetsEl = new XElement(x + "sheets");
                int n = 0;
                foreach (var sheet in Worksheets)
                {
                    n++;
                    var uri = new Uri("/xl/worksheets/sheet" + n + ".xml", UriKind.Relative);
                    var part = pkg.CreatePart(uri, "application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml");
                    var rel = wb.CreateRelationship(new Uri("worksheets/sheet" + n + ".xml", UriKind.Relative), TargetMode.Internal, "http://schemas.openxmlformats.org/officeDocument/2006/relationships/worksheet");
                    sheetsEl.Add(new XElement(x + "sheet", new XAttribute("name", sheet.Name), new XAttribute("sheetId", n), new XAttribute(r + "id", rel.Id)));
                    var data = new XElement(x + "sheetData");
                    foreach (var row in sheet.cells.Where(kv => !kv.Value.Value.IsEmpty || kv.Value.Formula != null).GroupBy(kv => kv.Key.Item1).OrderBy(g => g.Key))
                    {
                        var rowEl = new XElement(x + "row", new XAttribute("r", row.Key + 1));
                        foreach (var kv in row.OrderBy(k => k.Key.Item2))
                        {
                            var c = new XElement(x + "c", new XAttribute("r", sheet.CellName(kv.Key.Item1, kv.Key.Item2)));
                            var v = kv.Value.Value;
                            if (kv.Value.Formula != null) c.Add(new XElement(x + "f", kv.Value.Formula.TrimStart('=')));
                            if (v.Type == CellValueType.Numeric) c.Add(new XElement(x + "v", v.NumericValue.ToString("R", CultureInfo.InvariantCulture)));
                            else if (v.Type == CellValueType.Boolean) { c.Add(new XAttribute("t", "b")); c.Add(new XElement(x + "v", v.BooleanValue ? 1 : 0)); }
                            else if (v.Type == CellValueType.DateTime) c.Add(new XElement(x + "v", v.DateTimeValue.ToOADate().ToString("R", CultureInfo.InvariantCulture)));
                            else if (v.Type == CellValueType.Text) { c.Add(new XAttribute("t", "inlineStr")); c.Add(new XElement(x + "is", new XElement(x + "t", v.TextValue))); }
                            rowEl.Add(c);
                        }
                        data.Add(rowEl);
                    }
                    using (var s = part.GetStream()) new XDocument(new XElement(x + "worksheet", data)).Save(s);
                }
                var names = new XElement(x + "definedNames", DefinedNames.Select(d => new XElement(x + "definedName", new XAttribute("name", d.Name), (d.RefersTo ?? "").TrimStart('='))));
                using (var s = wb.GetStream()) new XDocument(new XElement(x + "workbook", new XAttribute(XNamespace.Xmlns + "r", RelNs), sheetsEl, DefinedNames.Count > 0 ? names : null)).Save(s);
            }
        }

        public void LoadDocument(Stream stream, DocumentFormat format)
        {
            XNamespace x = Ns, r = RelNs;
            Worksheets.Clear();
            DefinedNames.Clear();
            using (var pkg = Package.Open(stream, FileMode.Open, FileAccess.Read))
            {
                var wbRel = pkg.GetRelationshipsByType("http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument").First();
                var wbUri = PackUriHelper.ResolvePartUri(new Uri("/", UriKind.Relative), wbRel.TargetUri);
                var wb = pkg.GetPart(wbUri);
                XDocument wbDoc; using (var s = wb.GetStream()) wbDoc = XDocument.Load(s);
                var strings = new List<string>();
                var sst = wb.GetRelationships().FirstOrDefault(rel => rel.RelationshipType.EndsWith("/sharedStrings"));
                if (sst != null)
                    using (var s = pkg.GetPart(PackUriHelper.ResolvePartUri(wbUri, sst.TargetUri)).GetStream())
                        strings.AddRange(XDocument.Load(s).Root.Elements(x + "si").Select(si => string.Concat(si.Descendants(x + "t").Select(t => t.Value))));
                foreach (var d in wbDoc.Root.Descendants(x + "definedName")) DefinedNames.Add((string)d.Attribute("name"), "=" + d.Value);
                foreach (var sheetEl in wbDoc.Root.Element(x + "sheets").Elements(x + "sheet"))
                {
                    var sheet = Worksheets.Add((string)sheetEl.Attribute("name"));
                    var rel = wb.GetRelationship((string)sheetEl.Attribute(r + "id"));
                    XDocument doc; using (var s = pkg.GetPart(PackUriHelper.ResolvePartUri(wbUri, rel.TargetUri)).GetStream()) doc = XDocument.Load(s);
                    foreach (var c in doc.Descendants(x + "c"))
                    {
                        var cell = sheet.Cells[(string)c.Attribute("r")];
                        string t = (string)c.Attribute("t"), v = (string)c.Element(x + "v");
                        var f = (string)c.Element(x + "f");
                        if (t == "inlineStr") cell.Value = string.Concat(c.Descendants(x + "t").Select(e => e.Value));
                        else if (t == "s" && v != null) cell.Value = strings[int.Parse(v)];
                        else if (t == "str") cell.Value = v;
                        else if (t == "b") cell.Value = v == "1";
                        else if (v != null) cell.Value = double.Parse(v, CultureInfo.InvariantCulture);
                        if (f != null) cell.Formula = "=" + f;
                    }
                }
            }
            if (Worksheets.Count == 0) Worksheets.Add();
        }
    }
}
