// Stand-in for the Excel object model (Microsoft.Office.Interop.Excel): Application, Workbooks, Workbook, Sheets and
// Worksheet, held in memory. A new Application has no workbook; Workbooks.Add makes one with one sheet.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.Excel
{
    /// <summary>What every Application answers, itself included as its own Application.</summary>
    public abstract class _Application
    {
        public Application Application { get { return (Application)this; } }
    }

    public class Application : _Application
    {
        private XlCalculation calculation = XlCalculation.xlCalculationAutomatic;

        public Application()
        {
            Workbooks = new Workbooks(this);
            COMAddIns = new COMAddIns();
        }

        public Workbooks Workbooks { get; private set; }
        public COMAddIns COMAddIns { get; private set; }
        public Workbook ActiveWorkbook { get { return Workbooks.Active; } }
        public Window ActiveWindow { get; } = new Window();
        public object StatusBar { get; set; } = false;
        public bool DisplayAlerts { get; set; } = true;
        public bool ScreenUpdating { get; set; } = true;

        /// <summary>Switching back to automatic recalculates every open workbook.</summary>
        public XlCalculation Calculation
        {
            get { return calculation; }
            set
            {
                calculation = value;
                if (value == XlCalculation.xlCalculationAutomatic)
                    foreach (Workbook wb in Workbooks)
                        foreach (Worksheet ws in wb.Worksheets) ws.UsedRange.Calculate();
            }
        }

        public Range Union(Range Arg1, Range Arg2) { return Arg1.Union(Arg2); }

        /// <summary>The installed add-ins; an instance made here loads none.</summary>
        public AddIns AddIns { get; } = new AddIns();
        public bool Visible { get; set; }

        /// <summary>Ends this Excel: its workbooks are closed unsaved, with no prompt.</summary>
        public void Quit() { Workbooks.Close(); }

        /// <summary>Runs a VBA macro of an open workbook. The stand-in holds no macros and has no VBA engine, so it refuses.</summary>
        public object Run(object Macro, params object[] Args)
        {
            throw new NotSupportedException("The Excel stand-in runs no macros: " + Macro);
        }

        /// <summary>What Select picked last.</summary>
        public object Selection { get; internal set; }

        /// <summary>The range that Copy put on the clipboard, while in copy mode.</summary>
        internal Range Clipboard;

        /// <summary>xlCopy while a copied range waits; setting False empties the clipboard.</summary>
        public object CutCopyMode
        {
            get { return Clipboard == null ? (object)false : XlCutCopyMode.xlCopy; }
            set { if (!Convert.ToBoolean(value)) Clipboard = null; }
        }

        // The settings of the last Find, which FindNext repeats.
        internal object FindWhat;
        internal XlFindLookIn FindLookIn = XlFindLookIn.xlFormulas;
    }

    public class Workbooks : IEnumerable
    {
        private readonly Application application;
        private readonly List<Workbook> items = new List<Workbook>();
        private int made;

        internal Workbooks(Application application) { this.application = application; }

        internal Workbook Active { get; set; }

        public int Count { get { return items.Count; } }

        /// <summary>A 1-based position or a name.</summary>
        public Workbook this[object Index]
        {
            get { return Index is string ? items.First(w => string.Equals(w.Name, (string)Index, StringComparison.OrdinalIgnoreCase)) : items[Convert.ToInt32(Index) - 1]; }
        }

        /// <summary>A new workbook, "Book1", "Book2"..., with one sheet; it becomes the active one.</summary>
        public Workbook Add()
        {
            var wb = new Workbook(application, "Book" + (++made));
            items.Add(wb);
            Active = wb;
            return wb;
        }

        public IEnumerator GetEnumerator() { return items.GetEnumerator(); }

        /// <summary>Closes every open workbook, unsaved; only SaveAs writes a file.</summary>
        public void Close() { items.Clear(); Active = null; }

        /// <summary>Opens a file that SaveAs wrote (a cell a line: address, a tab, then its formula or constant); it becomes the active workbook. ReadOnly changes nothing: only SaveAs writes; no links are updated.</summary>
        public Workbook Open(string Filename, object UpdateLinks = null, object ReadOnly = null)
        {
            var wb = new Workbook(application, System.IO.Path.GetFileName(Filename)) { FullName = Filename };
            var ws = (Worksheet)wb.Worksheets[1];
            foreach (string line in System.IO.File.ReadAllLines(Filename))
            {
                int tab = line.IndexOf('\t');
                if (tab < 0 || !Area.IsCell(line.Substring(0, tab))) throw new System.IO.InvalidDataException("Not a workbook file: " + Filename);
                ws.Range(line.Substring(0, tab)).Formula = line.Substring(tab + 1);
            }
            items.Add(wb);
            Active = wb;
            return wb;
        }
    }

    /// <summary>The window the workbooks show in.</summary>
    public class Window
    {
        public XlWindowState WindowState { get; set; } = XlWindowState.xlNormal;
    }

    public class AddIn
    {
        public string Name { get; set; }
        public bool Installed { get; set; }
    }

    public class AddIns : IEnumerable
    {
        private readonly List<AddIn> items = new List<AddIn>();
        public int Count { get { return items.Count; } }
        public IEnumerator GetEnumerator() { return items.GetEnumerator(); }
    }

    public class Workbook
    {
        internal Workbook(Application application, string name)
        {
            Application = application;
            Name = name;
            Worksheets = new Sheets(this);
            Worksheets.Add();
        }

        public Application Application { get; private set; }
        public string Name { get; set; }
        public Sheets Worksheets { get; private set; }
        public object ActiveSheet { get { return Worksheets.Active; } }
        public bool IsAddin { get; set; }

        public void Activate() { Application.Workbooks.Active = this; }

        /// <summary>The file it was opened from or saved to.</summary>
        public string FullName { get; internal set; }

        /// <summary>
        /// Writes the first sheet's cells, a line each: the address, a tab, then the formula or constant. The format
        /// number is taken as given; the file is always written this way. No password, backup or sharing is kept.
        /// </summary>
        public void SaveAs(string Filename, object FileFormat = null, object Password = null, object WriteResPassword = null,
            object ReadOnlyRecommended = null, object CreateBackup = null, XlSaveAsAccessMode AccessMode = XlSaveAsAccessMode.xlNoChange)
        {
            var lines = new List<string>();
            foreach (Cell cell in ((Worksheet)Worksheets[1]).CellsInOrder().Select(c => c.Value))
                if (!cell.IsEmpty) lines.Add(cell.AsRange().Address.Replace("$", "") + "\t" + cell.FormulaText);
            System.IO.File.WriteAllLines(Filename, lines);
            FullName = Filename;
            Name = System.IO.Path.GetFileName(Filename);
        }

        /// <summary>
        /// The files that the formulas of every sheet link to (a 1-based array), or null when there is none. Only Type 1,
        /// links to other workbooks and add-ins, is known here.
        /// </summary>
        public object LinkSources(object Type = null)
        {
            if (Type != null && Convert.ToInt32(Type) != (int)XlLinkType.xlLinkTypeExcelLinks) return null;
            var sources = new List<string>();
            foreach (Worksheet ws in Worksheets)
                foreach (Cell cell in ws.CellsInOrder().Select(c => c.Value))
                    if (cell.Formula != null)
                        foreach (string s in FormulaEvaluator.LinksOf(cell.Formula))
                            if (!sources.Contains(s, StringComparer.OrdinalIgnoreCase)) sources.Add(s);
            if (sources.Count == 0) return null;
            Array result = Array.CreateInstance(typeof(object), new[] { sources.Count }, new[] { 1 });
            for (int i = 0; i < sources.Count; i++) result.SetValue(sources[i], i + 1);
            return result;
        }

        /// <summary>Every formula that uses the link Name is replaced by its value.</summary>
        public void BreakLink(string Name, XlLinkType Type)
        {
            foreach (Worksheet ws in Worksheets)
                foreach (Cell cell in ws.CellsInOrder().Select(c => c.Value))
                    if (cell.Formula != null && FormulaEvaluator.LinksOf(cell.Formula).Contains(Name, StringComparer.OrdinalIgnoreCase))
                        cell.Formula = null;
        }
    }

    public class Sheets : IEnumerable
    {
        private readonly Workbook workbook;
        private readonly List<Worksheet> items = new List<Worksheet>();

        internal Sheets(Workbook workbook) { this.workbook = workbook; }

        internal Worksheet Active { get; set; }

        public int Count { get { return items.Count; } }

        /// <summary>A 1-based position or a name.</summary>
        public Worksheet this[object Index]
        {
            get { return Index is string ? items.First(w => string.Equals(w.Name, (string)Index, StringComparison.OrdinalIgnoreCase)) : items[Convert.ToInt32(Index) - 1]; }
        }

        /// <summary>A new sheet at the end, "Sheet1", "Sheet2"...; it becomes the active one.</summary>
        public Worksheet Add()
        {
            var ws = new Worksheet(workbook, "Sheet" + (items.Count + 1));
            items.Add(ws);
            Active = ws;
            return ws;
        }

        public IEnumerator GetEnumerator() { return items.GetEnumerator(); }
    }

    public class Worksheet
    {
        internal readonly SortedDictionary<Tuple<int, int>, Cell> cells = new SortedDictionary<Tuple<int, int>, Cell>();
        internal readonly Dictionary<int, string> ColumnFormats = new Dictionary<int, string>();

        internal Worksheet(Workbook workbook, string name)
        {
            Parent = workbook;
            Name = name;
        }

        public Workbook Parent { get; private set; }
        public Application Application { get { return Parent.Application; } }
        public string Name { get; set; }
        public bool ProtectContents { get; private set; }

        public void Protect() { ProtectContents = true; }

        public void Activate()
        {
            Parent.Worksheets.Active = this;
            Parent.Activate();
        }

        /// <summary>The smallest block holding every cell with a value or a formula; A1 on an empty sheet.</summary>
        public Range UsedRange
        {
            get
            {
                var used = cells.Where(c => !c.Value.IsEmpty).Select(c => c.Key).ToList();
                if (used.Count == 0) return new Range(this, new Area(1, 1, 1, 1));
                return new Range(this, new Area(used.Min(k => k.Item1), used.Min(k => k.Item2), used.Max(k => k.Item1), used.Max(k => k.Item2)));
            }
        }

        /// <summary>Every row of the sheet; Rows(n) picks one.</summary>
        public Range Rows { get { return new Range(this, new Area(1, 1, 1048576, 16384)) { Kind = RangeKind.Rows }; } }

        /// <summary>Every column of the sheet; Columns(n) picks one.</summary>
        public Range Columns { get { return new Range(this, new Area(1, 1, 1048576, 16384)) { Kind = RangeKind.Columns }; } }

        /// <summary>Every cell of the sheet; Cells(row, column) picks one.</summary>
        public Range Cells { get { return new Range(this, new Area(1, 1, 1048576, 16384)); } }

        /// <summary>An address such as "B2" or "A1:C3", or the block between two cells.</summary>
        public Range Range(object Cell1, object Cell2 = null)
        {
            Area a = Cell1 is Range ? ((Range)Cell1).First : Area.Parse((string)Cell1);
            if (Cell2 != null)
            {
                Area b = Cell2 is Range ? ((Range)Cell2).First : Area.Parse((string)Cell2);
                a = new Area(Math.Min(a.Row1, b.Row1), Math.Min(a.Col1, b.Col1), Math.Max(a.Row2, b.Row2), Math.Max(a.Col2, b.Col2));
            }
            return new Range(this, a);
        }

        internal Cell CellAt(int row, int col, bool create)
        {
            var key = Tuple.Create(row, col);
            Cell cell;
            if (!cells.TryGetValue(key, out cell) && create) cells[key] = cell = new Cell(this, row, col);
            return cell;
        }

        internal IEnumerable<KeyValuePair<Tuple<int, int>, Cell>> CellsInOrder() { return cells.ToList(); }
    }
}
