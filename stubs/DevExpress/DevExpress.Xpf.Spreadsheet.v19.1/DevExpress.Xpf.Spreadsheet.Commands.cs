// Stand-in for DevExpress.Xpf.Spreadsheet.Commands (DevExpress.Xpf.Spreadsheet.v19.1): the commands that ribbon and
// menu items bind to. A command is enabled while its control is; the stand-in control runs no UI command.
using System;
using System.Windows.Input;

namespace DevExpress.Xpf.Spreadsheet.Commands
{
    public class SpreadsheetUICommand : ICommand
    {
        public SpreadsheetUICommand(SpreadsheetControl control, string name) { Control = control; Name = name; }
        public SpreadsheetControl Control { get; private set; }
        public string Name { get; private set; }
        public event EventHandler CanExecuteChanged;
        public virtual bool CanExecute(object parameter) { return Control != null && Control.IsEnabled; }
        public virtual void Execute(object parameter) { }
        public void RaiseCanExecuteChanged() { CanExecuteChanged?.Invoke(this, EventArgs.Empty); }
    }

    /// <summary>The command of a contextual ribbon category (chart tools...); IsVisible shows or hides the category.</summary>
    public class SpreadsheetCategoryUICommand : SpreadsheetUICommand
    {
        bool isVisible;
        public SpreadsheetCategoryUICommand(SpreadsheetControl control, string name) : base(control, name) { }
        public bool IsVisible { get { return isVisible; } set { if (isVisible == value) return; isVisible = value; RaiseCanExecuteChanged(); } }
    }
}
