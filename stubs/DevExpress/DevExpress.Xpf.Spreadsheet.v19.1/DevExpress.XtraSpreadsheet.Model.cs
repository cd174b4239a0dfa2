// Stand-in for DevExpress.XtraSpreadsheet.Model (DevExpress.XtraSpreadsheet.v19.1.Core): the workbook model behind the
// spreadsheet control: sheets, selection, drawings, tables, cell and table styles, as values that the code reads.
using System;
using System.Collections.Generic;
using System.Drawing;
using DevExpress.Export.Xl;
using DevExpress.Office.Drawing;
using DevExpress.Office.Model;

namespace DevExpress.XtraSpreadsheet.Model
{
    public enum ChartPlaceType { Object, New }
    public enum IconSetType { None, Arrows3, ArrowsGray3, Flags3, TrafficLights13, TrafficLights23, Signs3, Symbols3, Symbols23, Arrows4, ArrowsGray4, RedToBlack4, Rating4, TrafficLights4, Arrows5, ArrowsGray5, Rating5, Quarters5, Stars3, Triangles3, Boxes5 }
    public enum GenericFilterOperator { None, Equal, DoesNotEqual, BeginsWith, DoesNotBeginWith, EndsWith, DoesNotEndWith, Contains, DoesNotContain, IsGreaterThan, IsGreaterThanOrEqualTo, IsLessThan, IsLessThanOrEqualTo }
    public enum StyleCategory { CustomStyles, GoodBadAndNeutral, DataAndModel, TitlesAndHeadings, ThemedCellStyles, NumberFormat }
    public enum TextureAlignment { TopLeft, Top, TopRight, Left, Center, Right, BottomLeft, Bottom, BottomRight }
    public enum DocumentModelChangeType { None }

    public static class HighDpiUnitCalculator
    {
        /// <summary>The scale of a resolution against 96 dpi.</summary>
        public static float GetScaleFactor(float dpi) { return dpi / 96f; }
    }

    public class ActiveSheetChangedEventArgs : EventArgs
    {
        public ActiveSheetChangedEventArgs(string oldActiveSheetName, string newActiveSheetName) { OldActiveSheetName = oldActiveSheetName; NewActiveSheetName = newActiveSheetName; }
        public string OldActiveSheetName { get; private set; }
        public string NewActiveSheetName { get; private set; }
    }
    public delegate void ActiveSheetChangedEventHandler(object sender, ActiveSheetChangedEventArgs e);

    /// <summary>The workbook model: sheets, the active one, styles and colors.</summary>
    public class DocumentModel : DocumentModelBase<DevExpress.Spreadsheet.DocumentFormat>
    {
        int activeSheetIndex = -1;
        public List<InternalSheetBase> Sheets { get; } = new List<InternalSheetBase>();
        public DocumentCache Cache { get; } = new DocumentCache();
        public StyleSheet StyleSheet { get; } = new StyleSheet();
        public WorkbookDataContext DataContext { get; } = new WorkbookDataContext();
        public Color SkinBackColor { get; set; } = Color.White;
        public bool IsSetContentMode { get; private set; }
        public event EventHandler DocumentCleared;
        public event EventHandler InnerSelectionChanged;
        public event EventHandler InnerChartTypeChanged;
        public event ActiveSheetChangedEventHandler ActiveSheetChanged;

        public Worksheet CreateWorksheet() { return new Worksheet(this, "Sheet" + (Sheets.Count + 1)); }
        public int ActiveSheetIndex
        {
            get { return activeSheetIndex; }
            set
            {
                if (value == activeSheetIndex) return;
                var old = GetActiveSheetCore();
                activeSheetIndex = value;
                var current = GetActiveSheetCore();
                ActiveSheetChanged?.Invoke(this, new ActiveSheetChangedEventArgs(old?.Name, current?.Name));
            }
        }
        public InternalSheetBase GetActiveSheetCore() { return activeSheetIndex >= 0 && activeSheetIndex < Sheets.Count ? Sheets[activeSheetIndex] : null; }
        public Worksheet ActiveSheet { get { return GetActiveSheetCore() as Worksheet; } }
        public void BeginSetContent() { IsSetContentMode = true; }
        /// <summary>
        /// The change type is ignored here, so ending set-content mode only clears the flag; the
        /// library's model uses the change type to report what changed in the document.
        /// </summary>
        public void EndSetContent(DocumentModelChangeType changeType) { IsSetContentMode = false; }
        /// <summary>Empties the workbook.</summary>
        public void Clear() { Sheets.Clear(); activeSheetIndex = -1; DocumentCleared?.Invoke(this, EventArgs.Empty); }
        internal void RaiseInnerSelectionChanged() { InnerSelectionChanged?.Invoke(this, EventArgs.Empty); }
        public void RaiseInnerChartTypeChanged() { InnerChartTypeChanged?.Invoke(this, EventArgs.Empty); }
    }
    public class DocumentCache { public ColorModelInfoCache ColorModelInfoCache { get; } = new ColorModelInfoCache(); }
    /// <summary>
    /// Empty in this stub, while the library's data context carries what formulas need when they
    /// are worked out, such as the culture and the current sheet.
    /// </summary>
    public class WorkbookDataContext { }
    public class StyleSheet
    {
        public Palette Palette { get; } = new Palette();
        public TableStyleCollection TableStyles { get; } = new TableStyleCollection();
        public CellStyleCollection CellStyles { get; } = new CellStyleCollection();
    }

    /// <summary>A block of cells by zero-based columns and rows.</summary>
    public class CellRange
    {
        public CellRange(int leftColumn, int topRow, int rightColumn, int bottomRow) { LeftColumn = leftColumn; TopRow = topRow; RightColumn = rightColumn; BottomRow = bottomRow; }
        public int LeftColumn { get; private set; }
        public int TopRow { get; private set; }
        public int RightColumn { get; private set; }
        public int BottomRow { get; private set; }
        public bool ContainsCell(int column, int row) { return column >= LeftColumn && column <= RightColumn && row >= TopRow && row <= BottomRow; }
        static string ColumnName(int column) { string s = ""; for (column++; column > 0; column = (column - 1) / 26) s = (char)('A' + (column - 1) % 26) + s; return s; }
        /// <summary>The absolute A1 reference, e.g. $A$1:$C$5.</summary>
        public string ToAbsoluteReference()
        {
            string first = "$" + ColumnName(LeftColumn) + "$" + (TopRow + 1), last = "$" + ColumnName(RightColumn) + "$" + (BottomRow + 1);
            return first == last ? first : first + ":" + last;
        }
    }

    public class SheetViewSelectionBase
    {
        readonly InternalSheetBase sheet;
        public SheetViewSelectionBase(InternalSheetBase sheet) { this.sheet = sheet; }
        public CellRange ActiveRange { get; set; } = new CellRange(0, 0, 0, 0);
        public List<int> SelectedDrawingIndexes { get; } = new List<int>();
        /// <summary>The chart among the selected drawings, or null.</summary>
        public Chart SelectedChart
        {
            get
            {
                foreach (int i in SelectedDrawingIndexes)
                    if (i >= 0 && i < sheet.DrawingObjects.Count && sheet.DrawingObjects[i] is Chart) return (Chart)sheet.DrawingObjects[i];
                return null;
            }
        }
    }

    public abstract class InternalSheetBase
    {
        protected InternalSheetBase(DocumentModel workbook, string name) { Workbook = workbook; Name = name; Selection = new SheetViewSelectionBase(this); }
        public DocumentModel Workbook { get; private set; }
        public string Name { get; set; }
        public List<IDrawingObject> DrawingObjects { get; } = new List<IDrawingObject>();
        public SheetViewSelectionBase Selection { get; private set; }
    }
    public class Worksheet : InternalSheetBase
    {
        public Worksheet(DocumentModel workbook, string name) : base(workbook, name) { }
        public List<Table> Tables { get; } = new List<Table>();
        public List<PivotTable> PivotTables { get; } = new List<PivotTable>();
        /// <summary>The pivot table or table under the top left cell of the selection, or null.</summary>
        public ITableBase TryGetActiveTableBase()
        {
            var r = Selection.ActiveRange;
            foreach (var t in PivotTables) if (t.Range.ContainsCell(r.LeftColumn, r.TopRow)) return t;
            foreach (var t in Tables) if (t.Range.ContainsCell(r.LeftColumn, r.TopRow)) return t;
            return null;
        }
    }
    public class Chartsheet : InternalSheetBase { public Chartsheet(DocumentModel workbook, string name) : base(workbook, name) { } }

    public interface ITableBase { CellRange Range { get; } }
    public class Table : ITableBase
    {
        public Table(CellRange range) { Range = range; }
        public CellRange Range { get; private set; }
        public string StyleName { get; set; }
    }
    public class PivotTable : ITableBase
    {
        public PivotTable(CellRange range) { Range = range; }
        public CellRange Range { get; private set; }
        public string StyleName { get; set; }
    }

    public class TableStyle
    {
        public TableStyle(string name, bool isPivot, bool isCustom) { Name = name; IsPivot = isPivot; IsCustom = isCustom; }
        public string Name { get; private set; }
        public bool IsPivot { get; private set; }
        public bool IsCustom { get; private set; }
        public bool IsHidden { get; set; }
    }
    public class TableStyleCollection
    {
        readonly List<TableStyle> styles = new List<TableStyle>();
        public event EventHandler CollectionChanged;
        public int Count { get { return styles.Count; } }
        public TableStyle this[int index] { get { return styles[index]; } }
        public void Add(TableStyle style) { styles.Add(style); CollectionChanged?.Invoke(this, EventArgs.Empty); }
        public bool Remove(TableStyle style) { bool r = styles.Remove(style); if (r) CollectionChanged?.Invoke(this, EventArgs.Empty); return r; }
        public IList<string> GetExistingNonHiddenCustomTableStyleNames() { return Names(false); }
        public IList<string> GetExistingNonHiddenCustomPivotStyleNames() { return Names(true); }
        IList<string> Names(bool pivot) { var r = new List<string>(); foreach (var s in styles) if (s.IsCustom && !s.IsHidden && s.IsPivot == pivot) r.Add(s.Name); return r; }
    }

    public class CellFill { public Color BackColor { get; set; } }
    public class CellFontInfo { public Font Font { get; set; } }
    public class CellFont
    {
        public string Name { get; set; } = "Calibri";
        public float Size { get; set; } = 11f;
        public bool Bold { get; set; }
        public bool Italic { get; set; }
        public Color Color { get; set; }
        public CellFontInfo GetFontInfo()
        {
            var style = (Bold ? System.Drawing.FontStyle.Bold : 0) | (Italic ? System.Drawing.FontStyle.Italic : 0);
            return new CellFontInfo { Font = new Font(Name, Size, style) };
        }
    }
    public class CellAlignment { public XlHorizontalAlignment Horizontal { get; set; } }
    /// <summary>A cell style: its index in the collection, name and the formats it applies.</summary>
    public class CellStyleBase
    {
        public CellStyleBase(string name) { Name = name; }
        public int StyleIndex { get; internal set; }
        public string Name { get; private set; }
        public virtual bool IsBuiltIn { get { return false; } }
        public bool ApplyFill { get; set; }
        public CellFill ActualFill { get; } = new CellFill();
        public bool ApplyFont { get; set; }
        public CellFont Font { get; } = new CellFont();
        public CellFont ActualFont { get { return Font; } }
        public bool ApplyAlignment { get; set; }
        public CellAlignment Alignment { get; } = new CellAlignment();
    }
    public class BuiltInCellStyle : CellStyleBase
    {
        public BuiltInCellStyle(int builtInId, string name, StyleCategory category) : base(name) { BuiltInId = builtInId; Category = category; }
        public int BuiltInId { get; private set; }
        public StyleCategory Category { get; private set; }
        public override bool IsBuiltIn { get { return true; } }
    }
    public class CellStyleCollection : List<CellStyleBase>
    {
        public new void Add(CellStyleBase style) { style.StyleIndex = Count; base.Add(style); }
        /// <summary>The built-in Normal style (built-in id 0), or null.</summary>
        public CellStyleBase Normal { get { return Find(s => s is BuiltInCellStyle && ((BuiltInCellStyle)s).BuiltInId == 0); } }
    }
    public static class BuiltInCellStyleCalculator
    {
        public static StyleCategory GetStyleCategory(CellStyleBase style) { var b = style as BuiltInCellStyle; return b == null ? StyleCategory.CustomStyles : b.Category; }
    }
    public static class Cell
    {
        public static Color GetBackgroundColor(CellFill fill) { return fill == null ? Color.Empty : fill.BackColor; }
    }

    public class DisplayPatternFill
    {
        public bool ShouldUseForeColor { get; set; }
        public Color ForeColor { get; set; }
        public Color BackColor { get; set; }
    }
    public class DisplayGradientFill { }
    public class DisplayFill
    {
        public DisplayGradientFill GradientFill { get; set; }
        public DisplayPatternFill PatternFill { get; set; } = new DisplayPatternFill();
    }

    public static class AnchorData
    {
        /// <summary>Whether a drawing turned by the angle lies across: turned 45 to 135 or 225 to 315 degrees.</summary>
        public static bool NeedToSwap(float angle)
        {
            float a = ((angle % 360) + 360) % 360;
            return (a >= 45 && a < 135) || (a >= 225 && a < 315);
        }
    }

    /// <summary>How a table style looks, for the gallery's preview.</summary>
    public interface ITableStyleViewInfo
    {
        DocumentModel DocumentModel { get; }
        string StyleName { get; }
    }
    public class TableStyleViewInfo : ITableStyleViewInfo
    {
        public TableStyleViewInfo(DocumentModel documentModel, string styleName) { DocumentModel = documentModel; StyleName = styleName; }
        public DocumentModel DocumentModel { get; private set; }
        public string StyleName { get; private set; }
    }
    public class PivotStyleViewInfo : TableStyleViewInfo { public PivotStyleViewInfo(DocumentModel documentModel, string styleName) : base(documentModel, styleName) { } }

    public interface IDrawingObjectVisitor
    {
        void Visit(Picture picture);
        void Visit(ModelShape shape);
        void Visit(ConnectionShape connectionShape);
        void Visit(GroupShape groupShape);
        void Visit(Chart chart);
        void Visit(FormControlBase formControl);
        void Visit(SmartArtDiagram smartArt);
        void Visit(SlicerFloatingObject slicerFloatingObject);
        void Visit(ChartEx chartEx);
        void Visit(SimpleTextBox simpleTextBox);
    }
    public interface IDrawingObject
    {
        DrawingObject DrawingObject { get; }
        void Visit(IDrawingObjectVisitor visitor);
    }
    /// <summary>Place and size of a drawing in its sheet.</summary>
    public class DrawingObject
    {
        public DrawingObject(DocumentModel documentModel) { DocumentModel = documentModel; Transform2D = new Transform2D(documentModel); }
        public DocumentModel DocumentModel { get; private set; }
        public Transform2D Transform2D { get; private set; }
    }
    /// <summary>What every kind of drawing has: its place, shape properties and style.</summary>
    public abstract class DrawingObjectBase : IDrawingObject
    {
        protected DrawingObjectBase(DocumentModel documentModel)
        {
            DocumentModel = documentModel;
            DrawingObject = new DrawingObject(documentModel);
            ShapeProperties = new ShapeProperties(documentModel);
            ShapeStyle = new ShapeStyle(documentModel);
        }
        public DocumentModel DocumentModel { get; private set; }
        public DrawingObject DrawingObject { get; private set; }
        public ShapeProperties ShapeProperties { get; private set; }
        public ShapeStyle ShapeStyle { get; private set; }
        public float GetRotationAngleInDegrees() { return DrawingObject.Transform2D.GetRotationAngleInDegrees(); }
        /// <summary>The geometry at the size; the text goes in the whole shape.</summary>
        public ModelShapeCustomGeometry GetCalculatedGeometry(float width, float height) { return new ModelShapeCustomGeometry(); }
        public abstract void Visit(IDrawingObjectVisitor visitor);
    }
    public class Picture : DrawingObjectBase
    {
        public Picture(DocumentModel documentModel) : base(documentModel) { }
        public DrawingBlipFill PictureFill { get; } = new DrawingBlipFill();
        public override void Visit(IDrawingObjectVisitor visitor) { visitor.Visit(this); }
    }
    public abstract class ModelShapeBase : DrawingObjectBase
    {
        protected ModelShapeBase(DocumentModel documentModel) : base(documentModel) { }
        public virtual bool HasTextProperties { get { return false; } }
    }
    public class ModelShape : ModelShapeBase
    {
        public ModelShape(DocumentModel documentModel) : base(documentModel) { TextProperties = new DrawingTextProperties(documentModel); }
        public DrawingTextProperties TextProperties { get; private set; }
        public override bool HasTextProperties { get { return TextProperties.Paragraphs.Count > 0; } }
        public override void Visit(IDrawingObjectVisitor visitor) { visitor.Visit(this); }
    }
    public class ConnectionShape : ModelShapeBase
    {
        public ConnectionShape(DocumentModel documentModel) : base(documentModel) { ShapeProperties.ShapeType = ShapePreset.StraightConnector1; }
        public override void Visit(IDrawingObjectVisitor visitor) { visitor.Visit(this); }
    }
    public class GroupShapeProperties
    {
        public GroupShapeProperties(DocumentModel documentModel) { ChildTransform2D = new Transform2D(documentModel); }
        public bool BlackAndWhitePrintMode { get; set; }
        /// <summary>The frame the children's places are given in.</summary>
        public Transform2D ChildTransform2D { get; private set; }
    }
    public class GroupShape : DrawingObjectBase
    {
        public GroupShape(DocumentModel documentModel) : base(documentModel) { GroupShapeProperties = new GroupShapeProperties(documentModel); }
        public GroupShapeProperties GroupShapeProperties { get; private set; }
        public List<IDrawingObject> DrawingObjectsByZOrderCollections { get; } = new List<IDrawingObject>();
        /// <summary>The scale from the children's frame to the group's width (model units).</summary>
        public float CalculateChildScaleX(float width) { float cx = GroupShapeProperties.ChildTransform2D.Cx; return cx > 0 ? width / cx : 1f; }
        public float CalculateChildScaleY(float height) { float cy = GroupShapeProperties.ChildTransform2D.Cy; return cy > 0 ? height / cy : 1f; }
        public override void Visit(IDrawingObjectVisitor visitor) { visitor.Visit(this); }
    }

    public interface IChartViewVisitor { void Visit(IChartView view); }
    /// <summary>One plot of a chart (bars, lines...).</summary>
    public interface IChartView
    {
        void Visit(IChartViewVisitor visitor);
        IChartView CloneTo(Chart chart);
    }
    public class Chart : DrawingObjectBase
    {
        int updateLevel;
        public Chart(InternalSheetBase sheet) : base(sheet.Workbook) { Sheet = sheet; }
        public InternalSheetBase Sheet { get; private set; }
        public List<IChartView> Views { get; } = new List<IChartView>();
        public int Style { get; set; }
        public bool IsUpdateLocked { get { return updateLevel > 0; } }
        public void BeginUpdate() { updateLevel++; }
        public void EndUpdate() { if (updateLevel > 0) updateLevel--; }
        public override void Visit(IDrawingObjectVisitor visitor) { visitor.Visit(this); }
    }
    /// <summary>Copies a chart's view into a thumbnail chart.</summary>
    public class ChartViewThumbnailFactory : IChartViewVisitor
    {
        readonly Chart chart;
        public ChartViewThumbnailFactory(Chart chart) { this.chart = chart; }
        public IChartView Result { get; private set; }
        public void Visit(IChartView view) { Result = view.CloneTo(chart); }
        /// <summary>Gives the thumbnail chart the first style.</summary>
        public void SetupChart() { chart.Style = 1; }
    }
    public class ChartEx : DrawingObjectBase { public ChartEx(DocumentModel documentModel) : base(documentModel) { } public override void Visit(IDrawingObjectVisitor visitor) { visitor.Visit(this); } }
    public class FormControlBase : DrawingObjectBase { public FormControlBase(DocumentModel documentModel) : base(documentModel) { } public override void Visit(IDrawingObjectVisitor visitor) { visitor.Visit(this); } }
    public class SmartArtDiagram : DrawingObjectBase { public SmartArtDiagram(DocumentModel documentModel) : base(documentModel) { } public override void Visit(IDrawingObjectVisitor visitor) { visitor.Visit(this); } }
    public class SlicerFloatingObject : DrawingObjectBase { public SlicerFloatingObject(DocumentModel documentModel) : base(documentModel) { } public override void Visit(IDrawingObjectVisitor visitor) { visitor.Visit(this); } }
    public class SimpleTextBox : DrawingObjectBase { public SimpleTextBox(DocumentModel documentModel) : base(documentModel) { } public override void Visit(IDrawingObjectVisitor visitor) { visitor.Visit(this); } }
}
