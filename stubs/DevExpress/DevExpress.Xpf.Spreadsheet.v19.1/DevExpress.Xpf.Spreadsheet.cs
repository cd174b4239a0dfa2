// Stand-in for the DevExpress.Xpf.Spreadsheet namespace (DevExpress.Xpf.Spreadsheet.v19.1): the spreadsheet control
// over a workbook, its options and formula bar. Nothing is drawn; the control works on its workbook.
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using DevExpress.Spreadsheet;
using DevExpress.XtraSpreadsheet.Commands;
using DevExpress.XtraSpreadsheet.Services;

[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/spreadsheet", "DevExpress.Xpf.Spreadsheet")]

namespace DevExpress.Xpf.Spreadsheet
{
    public enum CommandBarStyle { Empty, Bars, Ribbon }
    public enum ShowCellToolTipMode { Default, Always, Never }
    /// <summary>Kind of a spreadsheet context menu (the full list belongs with part 005).</summary>
    public enum SpreadsheetMenuType { Cell }

    public class SelectionOptions { public bool AllowMultiSelection { get; set; } }
    public class BehaviorOptions { public SelectionOptions Selection { get; } = new SelectionOptions(); }
    public class SaveOptions { public string CurrentFileName { get; set; } }
    public class SpreadsheetControlOptions
    {
        public BehaviorOptions Behavior { get; } = new BehaviorOptions();
        public SaveOptions Save { get; } = new SaveOptions();
    }

    /// <summary>Shows a workbook; loading and saving keep the file name in Options.Save.CurrentFileName.</summary>
    public class SpreadsheetControl : Control, IServiceProvider
    {
        readonly Workbook document = new Workbook();
        readonly CommandFactory commands;
        public SpreadsheetControl() { commands = new CommandFactory(this); }
        public IWorkbook Document { get { return document; } }
        public Worksheet ActiveWorksheet { get { return document.Worksheets.ActiveWorksheet; } }
        public SpreadsheetControlOptions Options { get; } = new SpreadsheetControlOptions();
        public CommandBarStyle CommandBarStyle { get; set; }
        public ShowCellToolTipMode ShowCellToolTipMode { get; set; }
        public bool ReadOnly { get; set; }

        public event EventHandler SelectionChanged;
        public event EventHandler DocumentLoaded;
        public event Menu.PopupMenuShowingEventHandler PopupMenuShowing;
        public event DevExpress.XtraSpreadsheet.SpreadsheetUnhandledExceptionEventHandler UnhandledException;

        public void LoadDocument(string fileName) { LoadDocument(fileName, DocumentFormat.Xlsx); }
        public void LoadDocument(string fileName, DocumentFormat format)
        {
            try { document.LoadDocument(fileName, format); Options.Save.CurrentFileName = fileName; DocumentLoaded?.Invoke(this, EventArgs.Empty); }
            catch (Exception ex) { if (!RaiseUnhandled(ex)) throw; }
        }
        public void SaveDocument(string fileName, DocumentFormat format) { document.SaveDocument(fileName, format); Options.Save.CurrentFileName = fileName; }
        public void CreateNewDocument() { document.CreateNewDocument(); Options.Save.CurrentFileName = null; }

        bool RaiseUnhandled(Exception ex)
        {
            var e = new DevExpress.XtraSpreadsheet.SpreadsheetUnhandledExceptionEventArgs(ex);
            UnhandledException?.Invoke(this, e);
            return e.Handled;
        }

        public IList<Range> GetSelectedRanges() { return ActiveWorksheet.GetSelectedRanges(); }
        public void SetSelection(Range range) { ActiveWorksheet.Selection = range; SelectionChanged?.Invoke(this, EventArgs.Empty); }
        public object GetService(Type serviceType) { return serviceType == typeof(ISpreadsheetCommandFactoryService) ? commands : null; }
        public void ShowMenu(Menu.PopupMenuShowingEventArgs e) { PopupMenuShowing?.Invoke(this, e); }

        DevExpress.XtraSpreadsheet.Model.DocumentModel documentModel;
        DevExpress.XtraSpreadsheet.Internal.InnerSpreadsheetDocumentServer innerControl;
        EventHandler updateUI;
        /// <summary>The workbook model behind the control; it starts with one sheet.</summary>
        public DevExpress.XtraSpreadsheet.Model.DocumentModel DocumentModel
        {
            get
            {
                if (documentModel == null)
                {
                    documentModel = new DevExpress.XtraSpreadsheet.Model.DocumentModel();
                    documentModel.Sheets.Add(documentModel.CreateWorksheet());
                    documentModel.ActiveSheetIndex = 0;
                }
                return documentModel;
            }
        }
        public DevExpress.XtraSpreadsheet.Internal.InnerSpreadsheetDocumentServer InnerControl { get { return innerControl ?? (innerControl = new DevExpress.XtraSpreadsheet.Internal.InnerSpreadsheetDocumentServer(DocumentModel)); } }
        /// <summary>The groups of the table and pivot table style drop-down galleries.</summary>
        public object TableStylePopupGalleryGroups { get; set; }
        public object PivotTableStylePopupGalleryGroups { get; set; }
        public event EventHandler EmptyDocumentCreated;
        /// <summary>Raised when the selection changes or a document loads, for the UI to refresh.</summary>
        public event EventHandler UpdateUI
        {
            add { if (updateUI == null) { SelectionChanged += RaiseUpdateUI; DocumentLoaded += RaiseUpdateUI; } updateUI += value; }
            remove { updateUI -= value; if (updateUI == null) { SelectionChanged -= RaiseUpdateUI; DocumentLoaded -= RaiseUpdateUI; } }
        }
        void RaiseUpdateUI(object sender, EventArgs e) { updateUI?.Invoke(this, EventArgs.Empty); }

        sealed class CommandFactory : ISpreadsheetCommandFactoryService
        {
            readonly SpreadsheetControl owner;
            public CommandFactory(SpreadsheetControl owner) { this.owner = owner; }
            public SpreadsheetCommand CreateCommand(SpreadsheetCommandId id) { return new SpreadsheetCommand(owner, id); }
        }
    }

    public class SpreadsheetFormulaBarControl : Control
    {
        public SpreadsheetControl SpreadsheetControl { get; set; }
    }

    /// <summary>A custom editor is asked for the cell being edited.</summary>
    public class SpreadsheetCustomCellEditEventArgs : RoutedEventArgs
    {
        public object Editor { get; set; }
    }
}
