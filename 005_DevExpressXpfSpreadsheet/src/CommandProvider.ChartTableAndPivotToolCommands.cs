/*
 * Exposes chart, table and pivot-table spreadsheet commands as read-only ICommand properties on a
 * view model derived from DevExpress.Mvvm.ViewModelBase, so a view can bind to each one by
 * property name. Every getter follows one pattern: it reads Value from the private field named
 * like the property with a lower-case first letter, and returns that on each call. The properties
 * share no state with each other and need no call order. Whatever creates the commands lies behind
 * those fields, not in these getters.
 */
using System;
using System.Windows.Input;

namespace DevExpress.Xpf.Spreadsheet {
	public partial class CommandProvider : DevExpress.Mvvm.ViewModelBase, IDisposable {
		#region Properties
		/// <summary>
		/// Each getter dereferences its field, so reading a property whose field is still null
		/// throws NullReferenceException rather than returning null. The first six properties cover
		/// the primary vertical axis, and each scale variant is a property of its own.
		/// </summary>
		public ICommand ChartPrimaryVerticalAxisHideLabels { get { return chartPrimaryVerticalAxisHideLabels.Value; } }
		public ICommand ChartPrimaryVerticalAxisDefault { get { return chartPrimaryVerticalAxisDefault.Value; } }
		public ICommand ChartPrimaryVerticalAxisScaleLogarithm { get { return chartPrimaryVerticalAxisScaleLogarithm.Value; } }
		public ICommand ChartPrimaryVerticalAxisScaleThousands { get { return chartPrimaryVerticalAxisScaleThousands.Value; } }
		public ICommand ChartPrimaryVerticalAxisScaleMillions { get { return chartPrimaryVerticalAxisScaleMillions.Value; } }
		public ICommand ChartPrimaryVerticalAxisScaleBillions { get { return chartPrimaryVerticalAxisScaleBillions.Value; } }
		/// <summary>
		/// Properties whose names end in CommandGroup or Group use the same ICommand getter pattern
		/// as the leaf commands, so the code gives them no separate type or behaviour.
		/// </summary>
		public ICommand ChartGridlinesCommandGroup { get { return chartGridlinesCommandGroup.Value; } }
		/// <summary>
		/// The horizontal and vertical gridline blocks expose the same four options: None, Major,
		/// Minor and MajorAndMinor. When an option is added to one block, keep the other block in
		/// step.
		/// </summary>
		public ICommand ChartPrimaryHorizontalGridlinesCommandGroup { get { return chartPrimaryHorizontalGridlinesCommandGroup.Value; } }
		public ICommand ChartPrimaryHorizontalGridlinesNone { get { return chartPrimaryHorizontalGridlinesNone.Value; } }
		public ICommand ChartPrimaryHorizontalGridlinesMajor { get { return chartPrimaryHorizontalGridlinesMajor.Value; } }
		public ICommand ChartPrimaryHorizontalGridlinesMinor { get { return chartPrimaryHorizontalGridlinesMinor.Value; } }
		public ICommand ChartPrimaryHorizontalGridlinesMajorAndMinor { get { return chartPrimaryHorizontalGridlinesMajorAndMinor.Value; } }
		public ICommand ChartPrimaryVerticalGridlinesCommandGroup { get { return chartPrimaryVerticalGridlinesCommandGroup.Value; } }
		public ICommand ChartPrimaryVerticalGridlinesNone { get { return chartPrimaryVerticalGridlinesNone.Value; } }
		public ICommand ChartPrimaryVerticalGridlinesMajor { get { return chartPrimaryVerticalGridlinesMajor.Value; } }
		public ICommand ChartPrimaryVerticalGridlinesMinor { get { return chartPrimaryVerticalGridlinesMinor.Value; } }
		public ICommand ChartPrimaryVerticalGridlinesMajorAndMinor { get { return chartPrimaryVerticalGridlinesMajorAndMinor.Value; } }
		/// <summary>
		/// Line options are one None command plus separate drop-line, high-low-line, combined and
		/// series-line commands, rather than a single command per line kind with an on/off state.
		/// </summary>
		public ICommand ChartLinesCommandGroup { get { return chartLinesCommandGroup.Value; } }
		public ICommand ChartLinesNone { get { return chartLinesNone.Value; } }
		public ICommand ChartShowDropLines { get { return chartShowDropLines.Value; } }
		public ICommand ChartShowHighLowLines { get { return chartShowHighLowLines.Value; } }
		public ICommand ChartShowDropLinesAndHighLowLines { get { return chartShowDropLinesAndHighLowLines.Value; } }
		public ICommand ChartShowSeriesLines { get { return chartShowSeriesLines.Value; } }
		/// <summary>
		/// Up/down bars have only a hide and a show command.
		/// </summary>
		public ICommand ChartUpDownBarsCommandGroup { get { return chartUpDownBarsCommandGroup.Value; } }
		public ICommand ChartHideUpDownBars { get { return chartHideUpDownBars.Value; } }
		public ICommand ChartShowUpDownBars { get { return chartShowUpDownBars.Value; } }
		/// <summary>
		/// Error-bar options are None, Percentage, StandardError and StandardDeviation, each bound
		/// as its own command.
		/// </summary>
		public ICommand ChartErrorBarsCommandGroup { get { return chartErrorBarsCommandGroup.Value; } }
		public ICommand ChartErrorBarsNone { get { return chartErrorBarsNone.Value; } }
		public ICommand ChartErrorBarsPercentage { get { return chartErrorBarsPercentage.Value; } }
		public ICommand ChartErrorBarsStandardError { get { return chartErrorBarsStandardError.Value; } }
		public ICommand ChartErrorBarsStandardDeviation { get { return chartErrorBarsStandardDeviation.Value; } }
		/// <summary>
		/// Table commands start here: a conversion to a plain range, then one toggle property per
		/// table element (header row, total row, banded columns, first column, last column, banded
		/// rows).
		/// </summary>
		public ICommand TableConvertToRange { get { return tableConvertToRange.Value; } }
		public ICommand TableToggleHeaderRow { get { return tableToggleHeaderRow.Value; } }
		public ICommand TableToggleTotalRow { get { return tableToggleTotalRow.Value; } }
		public ICommand TableToggleBandedColumns { get { return tableToggleBandedColumns.Value; } }
		public ICommand TableToggleFirstColumn { get { return tableToggleFirstColumn.Value; } }
		public ICommand TableToggleLastColumn { get { return tableToggleLastColumn.Value; } }
		public ICommand TableToggleBandedRows { get { return tableToggleBandedRows.Value; } }
		/// <summary>
		/// TableStyle closes the table block; pivot-table commands run from the next property to
		/// the end of the region.
		/// </summary>
		public ICommand TableStyle { get { return tableStyle.Value; } }
		/// <summary>
		/// The options and field-type commands are standalone pivot-table commands with no group
		/// property of their own.
		/// </summary>
		public ICommand OptionsPivotTable { get { return optionsPivotTable.Value; } }
		public ICommand SelectFieldTypePivotTable { get { return selectFieldTypePivotTable.Value; } }
		public ICommand PivotTableExpandField { get { return pivotTableExpandField.Value; } }
		public ICommand PivotTableCollapseField { get { return pivotTableCollapseField.Value; } }
		/// <summary>
		/// Grouping commands come as selection, ungroup and field variants, listed side by side.
		/// </summary>
		public ICommand PivotTableGroupSelection { get { return pivotTableGroupSelection.Value; } }
		public ICommand PivotTableUngroup { get { return pivotTableUngroup.Value; } }
		public ICommand PivotTableGroupField { get { return pivotTableGroupField.Value; } }
		/// <summary>
		/// The refresh group holds two commands, one for the current pivot table and one for all of
		/// them, followed by a data-source change command.
		/// </summary>
		public ICommand PivotTableDataRefreshCommandGroup { get { return pivotTableDataRefreshCommandGroup.Value; } }
		public ICommand RefreshPivotTable { get { return refreshPivotTable.Value; } }
		public ICommand RefreshAllPivotTable { get { return refreshAllPivotTable.Value; } }
		public ICommand ChangeDataSourcePivotTable { get { return changeDataSourcePivotTable.Value; } }
		/// <summary>
		/// Clear and select actions each have a group property followed by their leaf commands: two
		/// under clear, three under select.
		/// </summary>
		public ICommand PivotTableActionsClearGroup { get { return pivotTableActionsClearGroup.Value; } }
		public ICommand ClearAllPivotTable { get { return clearAllPivotTable.Value; } }
		public ICommand ClearFiltersPivotTable { get { return clearFiltersPivotTable.Value; } }
		public ICommand PivotTableActionsSelectGroup { get { return pivotTableActionsSelectGroup.Value; } }
		public ICommand SelectValuesPivotTable { get { return selectValuesPivotTable.Value; } }
		public ICommand SelectLabelsPivotTable { get { return selectLabelsPivotTable.Value; } }
		public ICommand SelectEntirePivotTable { get { return selectEntirePivotTable.Value; } }
		/// <summary>
		/// MovePivotTable sits between the select and calculation blocks with no group property of
		/// its own.
		/// </summary>
		public ICommand MovePivotTable { get { return movePivotTable.Value; } }
		/// <summary>
		/// Calculation commands are a group plus calculated field, calculated item, solve order and
		/// formula listing.
		/// </summary>
		public ICommand PivotTableCalculationFieldsItemsSetsGroup { get { return pivotTableCalculationFieldsItemsSetsGroup.Value; } }
		public ICommand PivotTableCalculatedField { get { return pivotTableCalculatedField.Value; } }
		public ICommand PivotTableCalculatedItem { get { return pivotTableCalculatedItem.Value; } }
		public ICommand PivotTableCalculatedItemSolveOrder { get { return pivotTableCalculatedItemSolveOrder.Value; } }
		public ICommand PivotTableListFormulas { get { return pivotTableListFormulas.Value; } }
		/// <summary>
		/// The field list panel and the two show commands (expand/collapse buttons and field
		/// headers) stand outside any group property.
		/// </summary>
		public ICommand FieldListPanelPivotTable { get { return fieldListPanelPivotTable.Value; } }
		public ICommand ShowPivotTableExpandCollapseButtons { get { return showPivotTableExpandCollapseButtons.Value; } }
		public ICommand ShowPivotTableFieldHeaders { get { return showPivotTableFieldHeaders.Value; } }
		/// <summary>
		/// Subtotal layout offers three exclusive-sounding choices: none, all at bottom, all at
		/// top.
		/// </summary>
		public ICommand PivotTableLayoutSubtotalsGroup { get { return pivotTableLayoutSubtotalsGroup.Value; } }
		public ICommand PivotTableDoNotShowSubtotals { get { return pivotTableDoNotShowSubtotals.Value; } }
		public ICommand PivotTableShowAllSubtotalsAtBottom { get { return pivotTableShowAllSubtotalsAtBottom.Value; } }
		public ICommand PivotTableShowAllSubtotalsAtTop { get { return pivotTableShowAllSubtotalsAtTop.Value; } }
		/// <summary>
		/// Grand totals cover the four on/off combinations of rows and columns.
		/// </summary>
		public ICommand PivotTableLayoutGrandTotalsGroup { get { return pivotTableLayoutGrandTotalsGroup.Value; } }
		public ICommand PivotTableGrandTotalsOffRowsColumns { get { return pivotTableGrandTotalsOffRowsColumns.Value; } }
		public ICommand PivotTableGrandTotalsOnRowsColumns { get { return pivotTableGrandTotalsOnRowsColumns.Value; } }
		public ICommand PivotTableGrandTotalsOnRowsOnly { get { return pivotTableGrandTotalsOnRowsOnly.Value; } }
		public ICommand PivotTableGrandTotalsOnColumnsOnly { get { return pivotTableGrandTotalsOnColumnsOnly.Value; } }
		/// <summary>
		/// Report layout groups the three forms (compact, outline, tabular) with the two item-label
		/// repeat choices.
		/// </summary>
		public ICommand PivotTableLayoutReportLayoutGroup { get { return pivotTableLayoutReportLayoutGroup.Value; } }
		public ICommand PivotTableShowCompactForm { get { return pivotTableShowCompactForm.Value; } }
		public ICommand PivotTableShowOutlineForm { get { return pivotTableShowOutlineForm.Value; } }
		public ICommand PivotTableShowTabularForm { get { return pivotTableShowTabularForm.Value; } }
		public ICommand PivotTableRepeatAllItemLabels { get { return pivotTableRepeatAllItemLabels.Value; } }
		public ICommand PivotTableDoNotRepeatItemLabels { get { return pivotTableDoNotRepeatItemLabels.Value; } }
		/// <summary>
		/// Blank rows have one insert command and one remove command.
		/// </summary>
		public ICommand PivotTableLayoutBlankRowsGroup { get { return pivotTableLayoutBlankRowsGroup.Value; } }
		public ICommand PivotTableInsertBlankLineEachItem { get { return pivotTableInsertBlankLineEachItem.Value; } }
		public ICommand PivotTableRemoveBlankLineEachItem { get { return pivotTableRemoveBlankLineEachItem.Value; } }
		/// <summary>
		/// These four toggles mirror the banded and header toggles in the table block, but with
		/// their own pivot-table fields.
		/// </summary>
		public ICommand PivotTableToggleRowHeaders { get { return pivotTableToggleRowHeaders.Value; } }
		public ICommand PivotTableToggleColumnHeaders { get { return pivotTableToggleColumnHeaders.Value; } }
		public ICommand PivotTableToggleBandedRows { get { return pivotTableToggleBandedRows.Value; } }
		public ICommand PivotTableToggleBandedColumns { get { return pivotTableToggleBandedColumns.Value; } }
		/// <summary>
		/// A new property here needs a matching field that exposes Value, or the getter will not
		/// compile.
		/// </summary>
		public ICommand PivotTableStyle { get { return pivotTableStyle.Value; } }
		#endregion
	}
}
