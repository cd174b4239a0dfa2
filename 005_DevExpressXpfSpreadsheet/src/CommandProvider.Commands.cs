// Stand-in for the part of CommandProvider that this fragment lacks (same assembly): it builds the commands and
// refreshes their state and the contextual ribbon categories.
using System;
using System.Reflection;
using DevExpress.Xpf.Spreadsheet.Commands;
using DevExpress.XtraSpreadsheet.Model;

namespace DevExpress.Xpf.Spreadsheet {
	public partial class CommandProvider {
		/// <summary>
		/// Gives every Lazy command field its factory: the command is named after its property
		/// (the field name with a capital first letter) and is built on the first read of Value.
		/// </summary>
		void CreateCommands() {
			foreach(FieldInfo field in typeof(CommandProvider).GetFields(BindingFlags.Instance | BindingFlags.NonPublic)) {
				string name = char.ToUpperInvariant(field.Name[0]) + field.Name.Substring(1);
				if(field.FieldType == typeof(Lazy<SpreadsheetUICommand>))
					field.SetValue(this, new Lazy<SpreadsheetUICommand>(() => new SpreadsheetUICommand(control, name)));
				else if(field.FieldType == typeof(Lazy<SpreadsheetCategoryUICommand>))
					field.SetValue(this, new Lazy<SpreadsheetCategoryUICommand>(() => new SpreadsheetCategoryUICommand(control, name)));
			}
		}
		/// <summary>
		/// Tells the bindings of every command built so far to requery CanExecute; commands never read are
		/// left unbuilt.
		/// </summary>
		void RaiseCommandsCanExecuteChanged() {
			foreach(FieldInfo field in typeof(CommandProvider).GetFields(BindingFlags.Instance | BindingFlags.NonPublic)) {
				object value = field.GetValue(this);
				Lazy<SpreadsheetUICommand> command = value as Lazy<SpreadsheetUICommand>;
				if(command != null && command.IsValueCreated)
					command.Value.RaiseCanExecuteChanged();
				Lazy<SpreadsheetCategoryUICommand> category = value as Lazy<SpreadsheetCategoryUICommand>;
				if(category != null && category.IsValueCreated)
					category.Value.RaiseCanExecuteChanged();
			}
		}
		/// <summary>
		/// Shows the chart, picture and drawing tools while such a drawing is selected, and the table and
		/// pivot table tools while the selection is in a table or pivot table.
		/// </summary>
		void UpdateRibbonPageCategoriesState() {
			Worksheet sheet = control.DocumentModel.ActiveSheet;
			bool picture = false, drawing = false;
			ITableBase table = null;
			if(sheet != null) {
				foreach(int index in sheet.Selection.SelectedDrawingIndexes) {
					IDrawingObject drawingObject = index >= 0 && index < sheet.DrawingObjects.Count ? sheet.DrawingObjects[index] : null;
					picture |= drawingObject is Picture;
					drawing |= drawingObject is ModelShapeBase || drawingObject is GroupShape;
				}
				table = sheet.TryGetActiveTableBase();
			}
			chartToolsCommandGroup.Value.IsVisible = sheet != null && sheet.Selection.SelectedChart != null;
			pictureToolsCommandGroup.Value.IsVisible = picture;
			drawingToolsCommandGroup.Value.IsVisible = drawing;
			tableToolsCommandGroup.Value.IsVisible = table is Table;
			pivotTableToolsCommandGroup.Value.IsVisible = table is PivotTable;
		}
	}
}
