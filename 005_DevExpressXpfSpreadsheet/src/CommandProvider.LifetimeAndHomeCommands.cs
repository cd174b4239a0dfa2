/*
 * Wraps a spreadsheet control's commands as read-only ICommand properties on a view model that UI
 * elements can bind to. The constructor rejects a null control, stores it, and then calls
 * CreateCommands. Each property getter returns the Value of a field with the same name. Initialize
 * attaches OnUpdateUI to the control's UpdateUI event only once, Release detaches it and clears
 * the flag so Initialize can attach it again, and Dispose detaches it as well. While the handler
 * is attached, every UpdateUI raise runs RaiseCommandsCanExecuteChanged and then
 * UpdateRibbonPageCategoriesState.
 */
using DevExpress.Mvvm;
using DevExpress.Utils;
using System;
using System.Windows.Input;

namespace DevExpress.Xpf.Spreadsheet {
	#region CommandProvider
	public partial class CommandProvider : ViewModelBase, IDisposable {
		/// <summary>
		/// Guard.ArgumentNotNull throws for a null control, so an instance built here always leaves
		/// the constructor with a non-null control field, and the event wiring in the methods below
		/// has a source to attach to.
		/// </summary>
		public CommandProvider(SpreadsheetControl control) {
			Guard.ArgumentNotNull(control, "control");
			this.control = control;
			// CreateCommands runs after the control field is assigned, so anything it does can
			// already use the control; moving this call above the assignment would give it a null
			// control.
			CreateCommands();
		}
		/// <summary>
		/// Makes repeated calls harmless. The isInitialized check returns early, so a second or
		/// third call does not attach OnUpdateUI again. Without the check, each call would add one
		/// more copy of the handler, and one UpdateUI raise would then run the refresh once per
		/// copy: three calls would mean three refreshes per raise.
		/// </summary>
		internal void Initialize() {
			if(isInitialized)
				return;
			SubscribeControlEvents();
			// The flag is set only after the subscription has been made, so it records that the
			// handler is attached.
			this.isInitialized = true;
		}
		/// <summary>
		/// Unlike Initialize, this checks nothing: it always removes the handler and clears the
		/// flag. The sequence Initialize, Release, Initialize therefore ends with exactly one
		/// attached handler. With the default event accessors, removing a handler that was never
		/// added leaves the event unchanged.
		/// </summary>
		internal void Release() {
			UnsubscribeControlEvents();
			this.isInitialized = false;
		}
		/// <summary>
		/// Subscribing and unsubscribing both use the same instance method, and delegates compare
		/// equal by target and method, so the -= in UnsubscribeControlEvents removes the delegate
		/// that was added here even though each line creates a new delegate.
		/// </summary>
		void SubscribeControlEvents() {
			control.UpdateUI += OnUpdateUI;
		}
		/// <summary>
		/// Shared by Release and Dispose(bool), so both paths detach the provider from the control
		/// in the same way.
		/// </summary>
		void UnsubscribeControlEvents() {
			control.UpdateUI -= OnUpdateUI;
		}
		/// <summary>
		/// Ignores sender and e: every UpdateUI raise, whatever caused it, triggers the same
		/// two-step refresh. RaiseCommandsCanExecuteChanged runs before
		/// UpdateRibbonPageCategoriesState, and these two calls are this handler's only work.
		/// </summary>
		void OnUpdateUI(object sender, EventArgs e) {
			RaiseCommandsCanExecuteChanged();
			UpdateRibbonPageCategoriesState();
		}
		 /// <summary>
		 /// Does work only when disposing is true and the control is set; with disposing false the
		 /// method returns without touching the event. It detaches the handler but leaves the
		 /// isInitialized field as it was.
		 /// </summary>
		 void Dispose(bool disposing) {
			if(disposing && control != null) 
				UnsubscribeControlEvents();
		}
		/// <summary>
		/// Every property below follows one pattern: a get-only accessor that reads the Value of
		/// the field with the same name each time it is called. None has a setter and none raises a
		/// change notification in this class, so a binding can only read the command. These first
		/// five are the tools groups for charts, pictures, drawings, tables and pivot tables.
		/// </summary>
		public ICommand ChartToolsCommandGroup { get { return chartToolsCommandGroup.Value; } }
		public ICommand PictureToolsCommandGroup { get { return pictureToolsCommandGroup.Value; } }
		public ICommand DrawingToolsCommandGroup { get { return drawingToolsCommandGroup.Value; } }
		public ICommand TableToolsCommandGroup { get { return tableToolsCommandGroup.Value; } }
		public ICommand PivotTableToolsCommandGroup { get { return pivotTableToolsCommandGroup.Value; } }
		/// <summary>
		/// The font, alignment and number entries for cells and the page-layout and outline entries
		/// are exposed as separate commands, each with its own backing field.
		/// </summary>
		public ICommand CellsFont { get { return cellsFont.Value; } }
		public ICommand CellsAlignment { get { return cellsAlignment.Value; } }
		public ICommand CellsNumber { get { return cellsNumber.Value; } }
		public ICommand PageLayoutPage { get { return pageLayoutPage.Value; } }
		public ICommand PageLayoutSheet { get { return pageLayoutSheet.Value; } }
		public ICommand DataOutlineSetting { get { return dataOutlineSetting.Value; } }
		/// <summary>
		/// File commands come first, then the three print commands. Each one reads its own field,
		/// so the same ICommand can be bound from several places.
		/// </summary>
		public ICommand FileNew { get { return fileNew.Value; } }
		public ICommand FileOpen { get { return fileOpen.Value; } }
		public ICommand FileSave { get { return fileSave.Value; } }
		public ICommand FileSaveAs { get { return fileSaveAs.Value; } }
		public ICommand QuickPrint { get { return quickPrint.Value; } }
		public ICommand Print { get { return print.Value; } }
		public ICommand PrintPreview { get { return printPreview.Value; } }
		/// <summary>
		/// Undo and Redo are plain commands like the rest; whether they are enabled is refreshed
		/// through the UpdateUI handler above, not by anything in these getters.
		/// </summary>
		public ICommand Undo { get { return undo.Value; } }
		public ICommand Redo { get { return redo.Value; } }
		public ICommand Encrypt { get { return encrypt.Value; } }
		public ICommand DocumentProperties { get { return documentProperties.Value; } }
		/// <summary>
		/// The clipboard commands, and PasteSpecial next to them, are separate properties, so
		/// binding one does not expose any of the others.
		/// </summary>
		public ICommand Paste { get { return paste.Value; } }
		public ICommand Cut { get { return cut.Value; } }
		public ICommand Copy { get { return copy.Value; } }
		public ICommand PasteSpecial { get { return pasteSpecial.Value; } }
		/// <summary>
		/// Font name and size, the size steps, the style toggles and the two color commands each
		/// read their own field. Adding a new command here needs both the property and a same-named
		/// field whose Value it returns.
		/// </summary>
		public ICommand FontName { get { return fontName.Value; } }
		public ICommand FontSize { get { return fontSize.Value; } }
		public ICommand IncreaseFontSize { get { return increaseFontSize.Value; } }
		public ICommand DecreaseFontSize { get { return decreaseFontSize.Value; } }
		public ICommand FontBold { get { return fontBold.Value; } }
		public ICommand FontItalic { get { return fontItalic.Value; } }
		public ICommand FontUnderline { get { return fontUnderline.Value; } }
		public ICommand FontStrikeout { get { return fontStrikeout.Value; } }
		public ICommand FontColor { get { return fontColor.Value; } }
		public ICommand FillColor { get { return fillColor.Value; } }
		/// <summary>
		/// The borders group has its own property and field, separate from the individual border
		/// commands that follow it, so the group and each member must be bound on their own.
		/// </summary>
		public ICommand BordersCommandGroup { get { return bordersCommandGroup.Value; } }
		public ICommand BottomBorder { get { return bottomBorder.Value; } }
		public ICommand TopBorder { get { return topBorder.Value; } }
		public ICommand LeftBorder { get { return leftBorder.Value; } }
		public ICommand RightBorder { get { return rightBorder.Value; } }
		public ICommand NoBorders { get { return noBorders.Value; } }
		public ICommand AllBorders { get { return allBorders.Value; } }
		public ICommand OutsideBorders { get { return outsideBorders.Value; } }
		public ICommand ThickBorder { get { return thickBorder.Value; } }
		public ICommand BottomDoubleBorder { get { return bottomDoubleBorder.Value; } }
		public ICommand BottomThickBorder { get { return bottomThickBorder.Value; } }
		public ICommand TopAndBottomBorder { get { return topAndBottomBorder.Value; } }
		public ICommand TopAndThickBottomBorder { get { return topAndThickBottomBorder.Value; } }
		public ICommand TopAndDoubleBottomBorder { get { return topAndDoubleBottomBorder.Value; } }
		public ICommand ChangeBorderLineColor { get { return changeBorderLineColor.Value; } }
		public ICommand ChangeBorderLineStyle { get { return changeBorderLineStyle.Value; } }
		/// <summary>
		/// The vertical alignments come first, then the horizontal ones, then indent and wrap; each
		/// is an independent command.
		/// </summary>
		public ICommand AlignmentTop { get { return alignmentTop.Value; } }
		public ICommand AlignmentMiddle { get { return alignmentMiddle.Value; } }
		public ICommand AlignmentBottom { get { return alignmentBottom.Value; } }
		public ICommand AlignmentLeft { get { return alignmentLeft.Value; } }
		public ICommand AlignmentCenter { get { return alignmentCenter.Value; } }
		public ICommand AlignmentRight { get { return alignmentRight.Value; } }
		public ICommand DecreaseIndent { get { return decreaseIndent.Value; } }
		public ICommand IncreaseIndent { get { return increaseIndent.Value; } }
		public ICommand WrapText { get { return wrapText.Value; } }
		/// <summary>
		/// The merge group again precedes its members. The group command is an ICommand like any
		/// other here, with no code in this file linking it to the four merge commands.
		/// </summary>
		public ICommand MergeCellsCommandGroup { get { return mergeCellsCommandGroup.Value; } }
		public ICommand MergeAndCenterCells { get { return mergeAndCenterCells.Value; } }
		public ICommand MergeCellsAcross { get { return mergeCellsAcross.Value; } }
		public ICommand MergeCells { get { return mergeCells.Value; } }
		public ICommand UnmergeCells { get { return unmergeCells.Value; } }
		/// <summary>
		/// The accounting group precedes its regional variants. NumberAccounting, listed after
		/// them, is a separate property with its own field, distinct from NumberAccountingDefault.
		/// </summary>
		public ICommand SelectNumberFormat { get { return selectNumberFormat.Value; } }
		public ICommand NumberAccountingCommandGroup { get { return numberAccountingCommandGroup.Value; } }
		public ICommand NumberAccountingDefault { get { return numberAccountingDefault.Value; } }
		public ICommand NumberAccountingUS { get { return numberAccountingUS.Value; } }
		public ICommand NumberAccountingUK { get { return numberAccountingUK.Value; } }
		public ICommand NumberAccountingEuro { get { return numberAccountingEuro.Value; } }
		public ICommand NumberAccountingPRC { get { return numberAccountingPRC.Value; } }
		public ICommand NumberAccountingSwiss { get { return numberAccountingSwiss.Value; } }
		public ICommand NumberPercent { get { return numberPercent.Value; } }
		public ICommand NumberAccounting { get { return numberAccounting.Value; } }
		public ICommand NumberIncreaseDecimal { get { return numberIncreaseDecimal.Value; } }
		public ICommand NumberDecreaseDecimal { get { return numberDecreaseDecimal.Value; } }
		/// <summary>
		/// The conditional-formatting commands nest two levels deep: a top group, then sub-groups
		/// such as highlight cells and top/bottom, each listed ahead of its own members. The
		/// listing order follows that nesting, but the grouping exists only in the names; every
		/// entry is an independent property.
		/// </summary>
		public ICommand ConditionalFormattingCommandGroup { get { return conditionalFormattingCommandGroup.Value; } }
		public ICommand ConditionalFormattingHighlightCellsCommandGroup { get { return conditionalFormattingHighlightCellsCommandGroup.Value; } }
		public ICommand ConditionalFormattingGreaterThan { get { return conditionalFormattingGreaterThan.Value; } }
		public ICommand ConditionalFormattingLessThan { get { return conditionalFormattingLessThan.Value; } }
		public ICommand ConditionalFormattingBetween { get { return conditionalFormattingBetween.Value; } }
		public ICommand ConditionalFormattingEqual { get { return conditionalFormattingEqual.Value; } }
		public ICommand ConditionalFormattingTextContains { get { return conditionalFormattingTextContains.Value; } }
		public ICommand ConditionalFormattingDateOccurring { get { return conditionalFormattingDateOccurring.Value; } }
		public ICommand ConditionalFormattingDuplicateValues { get { return conditionalFormattingDuplicateValues.Value; } }
		public ICommand ConditionalFormattingTopBottomCommandGroup { get { return conditionalFormattingTopBottomCommandGroup.Value; } }
		public ICommand ConditionalFormattingTop10Items { get { return conditionalFormattingTop10Items.Value; } }
		public ICommand ConditionalFormattingTop10Percent { get { return conditionalFormattingTop10Percent.Value; } }
		public ICommand ConditionalFormattingBottom10Items { get { return conditionalFormattingBottom10Items.Value; } }
		public ICommand ConditionalFormattingBottom10Percent { get { return conditionalFormattingBottom10Percent.Value; } }
		public ICommand ConditionalFormattingAboveAverage { get { return conditionalFormattingAboveAverage.Value; } }
		public ICommand ConditionalFormattingBelowAverage { get { return conditionalFormattingBelowAverage.Value; } }
		/// <summary>
		/// The data bars group holds two sub-groups, gradient fill and solid fill, each listed
		/// ahead of the same six colors.
		/// </summary>
		public ICommand ConditionalFormattingDataBarsCommandGroup { get { return conditionalFormattingDataBarsCommandGroup.Value; } }
		public ICommand ConditionalFormattingDataBarsGradientFillCommandGroup { get { return conditionalFormattingDataBarsGradientFillCommandGroup.Value; } }
		public ICommand ConditionalFormattingDataBarGradientBlue { get { return conditionalFormattingDataBarGradientBlue.Value; } }
		public ICommand ConditionalFormattingDataBarGradientGreen { get { return conditionalFormattingDataBarGradientGreen.Value; } }
		public ICommand ConditionalFormattingDataBarGradientRed { get { return conditionalFormattingDataBarGradientRed.Value; } }
		public ICommand ConditionalFormattingDataBarGradientOrange { get { return conditionalFormattingDataBarGradientOrange.Value; } }
		public ICommand ConditionalFormattingDataBarGradientLightBlue { get { return conditionalFormattingDataBarGradientLightBlue.Value; } }
		public ICommand ConditionalFormattingDataBarGradientPurple { get { return conditionalFormattingDataBarGradientPurple.Value; } }
		public ICommand ConditionalFormattingDataBarsSolidFillCommandGroup { get { return conditionalFormattingDataBarsSolidFillCommandGroup.Value; } }
		public ICommand ConditionalFormattingDataBarSolidBlue { get { return conditionalFormattingDataBarSolidBlue.Value; } }
		public ICommand ConditionalFormattingDataBarSolidGreen { get { return conditionalFormattingDataBarSolidGreen.Value; } }
		public ICommand ConditionalFormattingDataBarSolidRed { get { return conditionalFormattingDataBarSolidRed.Value; } }
		public ICommand ConditionalFormattingDataBarSolidOrange { get { return conditionalFormattingDataBarSolidOrange.Value; } }
		public ICommand ConditionalFormattingDataBarSolidLightBlue { get { return conditionalFormattingDataBarSolidLightBlue.Value; } }
		public ICommand ConditionalFormattingDataBarSolidPurple { get { return conditionalFormattingDataBarSolidPurple.Value; } }
		/// <summary>
		/// Color scales have a single group followed by twelve scale commands, and each pair of
		/// reversed colors is a separate command.
		/// </summary>
		public ICommand ConditionalFormattingColorScalesCommandGroup { get { return conditionalFormattingColorScalesCommandGroup.Value; } }
		public ICommand ConditionalFormattingColorScaleGreenYellowRed { get { return conditionalFormattingColorScaleGreenYellowRed.Value; } }
		public ICommand ConditionalFormattingColorScaleRedYellowGreen { get { return conditionalFormattingColorScaleRedYellowGreen.Value; } }
		public ICommand ConditionalFormattingColorScaleGreenWhiteRed { get { return conditionalFormattingColorScaleGreenWhiteRed.Value; } }
		public ICommand ConditionalFormattingColorScaleRedWhiteGreen { get { return conditionalFormattingColorScaleRedWhiteGreen.Value; } }
		public ICommand ConditionalFormattingColorScaleBlueWhiteRed { get { return conditionalFormattingColorScaleBlueWhiteRed.Value; } }
		public ICommand ConditionalFormattingColorScaleRedWhiteBlue { get { return conditionalFormattingColorScaleRedWhiteBlue.Value; } }
		public ICommand ConditionalFormattingColorScaleWhiteRed { get { return conditionalFormattingColorScaleWhiteRed.Value; } }
		public ICommand ConditionalFormattingColorScaleRedWhite { get { return conditionalFormattingColorScaleRedWhite.Value; } }
		public ICommand ConditionalFormattingColorScaleGreenWhite { get { return conditionalFormattingColorScaleGreenWhite.Value; } }
		public ICommand ConditionalFormattingColorScaleWhiteGreen { get { return conditionalFormattingColorScaleWhiteGreen.Value; } }
		public ICommand ConditionalFormattingColorScaleGreenYellow { get { return conditionalFormattingColorScaleGreenYellow.Value; } }
		public ICommand ConditionalFormattingColorScaleYellowGreen { get { return conditionalFormattingColorScaleYellowGreen.Value; } }
		/// <summary>
		/// The icon sets group is followed by four sub-groups: directional, shapes, indicators and
		/// ratings. Each sub-group property is listed before its own icon-set commands.
		/// </summary>
		public ICommand ConditionalFormattingIconSetsCommandGroup { get { return conditionalFormattingIconSetsCommandGroup.Value; } }
		public ICommand ConditionalFormattingIconSetsDirectionalCommandGroup { get { return conditionalFormattingIconSetsDirectionalCommandGroup.Value; } }
		public ICommand ConditionalFormattingIconSetArrows3Colored { get { return conditionalFormattingIconSetArrows3Colored.Value; } }
		public ICommand ConditionalFormattingIconSetArrows3Grayed { get { return conditionalFormattingIconSetArrows3Grayed.Value; } }
		public ICommand ConditionalFormattingIconSetArrows4Colored { get { return conditionalFormattingIconSetArrows4Colored.Value; } }
		public ICommand ConditionalFormattingIconSetArrows4Grayed { get { return conditionalFormattingIconSetArrows4Grayed.Value; } }
		public ICommand ConditionalFormattingIconSetArrows5Colored { get { return conditionalFormattingIconSetArrows5Colored.Value; } }
		public ICommand ConditionalFormattingIconSetArrows5Grayed { get { return conditionalFormattingIconSetArrows5Grayed.Value; } }
		public ICommand ConditionalFormattingIconSetTriangles3 { get { return conditionalFormattingIconSetTriangles3.Value; } }
		public ICommand ConditionalFormattingIconSetsShapesCommandGroup { get { return conditionalFormattingIconSetsShapesCommandGroup.Value; } }
		public ICommand ConditionalFormattingIconSetTrafficLights3 { get { return conditionalFormattingIconSetTrafficLights3.Value; } }
		public ICommand ConditionalFormattingIconSetTrafficLights3Rimmed { get { return conditionalFormattingIconSetTrafficLights3Rimmed.Value; } }
		public ICommand ConditionalFormattingIconSetTrafficLights4 { get { return conditionalFormattingIconSetTrafficLights4.Value; } }
		public ICommand ConditionalFormattingIconSetSigns3 { get { return conditionalFormattingIconSetSigns3.Value; } }
		public ICommand ConditionalFormattingIconSetRedToBlack { get { return conditionalFormattingIconSetRedToBlack.Value; } }
		public ICommand ConditionalFormattingIconSetsIndicatorsCommandGroup { get { return conditionalFormattingIconSetsIndicatorsCommandGroup.Value; } }
		public ICommand ConditionalFormattingIconSetSymbols3Circled { get { return conditionalFormattingIconSetSymbols3Circled.Value; } }
		public ICommand ConditionalFormattingIconSetSymbols3 { get { return conditionalFormattingIconSetSymbols3.Value; } }
		public ICommand ConditionalFormattingIconSetFlags3 { get { return conditionalFormattingIconSetFlags3.Value; } }
		public ICommand ConditionalFormattingIconSetsRatingsCommandGroup { get { return conditionalFormattingIconSetsRatingsCommandGroup.Value; } }
		public ICommand ConditionalFormattingIconSetStars3 { get { return conditionalFormattingIconSetStars3.Value; } }
		public ICommand ConditionalFormattingIconSetRatings4 { get { return conditionalFormattingIconSetRatings4.Value; } }
		public ICommand ConditionalFormattingIconSetRatings5 { get { return conditionalFormattingIconSetRatings5.Value; } }
		public ICommand ConditionalFormattingIconSetQuarters5 { get { return conditionalFormattingIconSetQuarters5.Value; } }
		public ICommand ConditionalFormattingIconSetBoxes5 { get { return conditionalFormattingIconSetBoxes5.Value; } }
		/// <summary>
		/// The rule creation, removal group and rules manager close the conditional-formatting
		/// block; the remove group precedes its two removal scopes.
		/// </summary>
		public ICommand NewConditionalFormattingRule { get { return newConditionalFormattingRule.Value; } }
		public ICommand ConditionalFormattingRemoveCommandGroup { get { return conditionalFormattingRemoveCommandGroup.Value; } }
		public ICommand ConditionalFormattingRemoveFromSheet { get { return conditionalFormattingRemoveFromSheet.Value; } }
		public ICommand ConditionalFormattingRemove { get { return conditionalFormattingRemove.Value; } }
		public ICommand ConditionalFormattingRulesManager { get { return conditionalFormattingRulesManager.Value; } }
		/// <summary>
		/// FormatAsTable and CellStyle are plain commands with no group property of their own.
		/// </summary>
		public ICommand FormatAsTable { get { return formatAsTable.Value; } }
		public ICommand CellStyle { get { return cellStyle.Value; } }
		/// <summary>
		/// The insert group covers both sheet and table insertions; the table row and column
		/// commands are separate from the sheet ones.
		/// </summary>
		public ICommand InsertCellsCommandGroup { get { return insertCellsCommandGroup.Value; } }
		public ICommand InsertSheetRows { get { return insertSheetRows.Value; } }
		public ICommand InsertSheetColumns { get { return insertSheetColumns.Value; } }
		public ICommand InsertTableRowsAbove { get { return insertTableRowsAbove.Value; } }
		public ICommand InsertTableRowBelow { get { return insertTableRowBelow.Value; } }
		public ICommand InsertTableColumnsToTheLeft { get { return insertTableColumnsToTheLeft.Value; } }
		public ICommand InsertTableColumnToTheRight { get { return insertTableColumnToTheRight.Value; } }
		public ICommand InsertSheet { get { return insertSheet.Value; } }
		/// <summary>
		/// The remove group mirrors the insert group: sheet rows and columns, table rows and
		/// columns, and the whole sheet.
		/// </summary>
		public ICommand RemoveCellsCommandGroup { get { return removeCellsCommandGroup.Value; } }
		public ICommand RemoveSheetRows { get { return removeSheetRows.Value; } }
		public ICommand RemoveSheetColumns { get { return removeSheetColumns.Value; } }
		public ICommand RemoveTableRows { get { return removeTableRows.Value; } }
		public ICommand RemoveTableColumns { get { return removeTableColumns.Value; } }
		public ICommand RemoveSheet { get { return removeSheet.Value; } }
		/// <summary>
		/// The format group covers sizing, hide and unhide (which has its own nested group), sheet
		/// naming, moving, tab color, protection and cell locking, and ends with Cells.
		/// </summary>
		public ICommand FormatCommandGroup { get { return formatCommandGroup.Value; } }
		public ICommand RowHeight { get { return rowHeight.Value; } }
		public ICommand AutoFitRowHeight { get { return autoFitRowHeight.Value; } }
		public ICommand ColumnWidth { get { return columnWidth.Value; } }
		public ICommand AutoFitColumnWidth { get { return autoFitColumnWidth.Value; } }
		public ICommand DefaultColumnWidth { get { return defaultColumnWidth.Value; } }
		public ICommand HideAndUnhideCommandGroup { get { return hideAndUnhideCommandGroup.Value; } }
		public ICommand HideRows { get { return hideRows.Value; } }
		public ICommand HideColumns { get { return hideColumns.Value; } }
		public ICommand HideSheet { get { return hideSheet.Value; } }
		public ICommand UnhideRows { get { return unhideRows.Value; } }
		public ICommand UnhideColumns { get { return unhideColumns.Value; } }
		public ICommand UnhideSheet { get { return unhideSheet.Value; } }
		public ICommand RenameSheet { get { return renameSheet.Value; } }
		public ICommand MoveOrCopySheet { get { return moveOrCopySheet.Value; } }
		public ICommand TabColor { get { return tabColor.Value; } }
		public ICommand ProtectSheet { get { return protectSheet.Value; } }
		public ICommand CellLocked { get { return cellLocked.Value; } }
		public ICommand Cells { get { return cells.Value; } }
		/// <summary>
		/// The AutoSum group precedes the five function-insert commands.
		/// </summary>
		public ICommand AutoSumCommandGroup { get { return autoSumCommandGroup.Value; } }
		public ICommand FunctionsInsertSum { get { return functionsInsertSum.Value; } }
		public ICommand FunctionsInsertAverage { get { return functionsInsertAverage.Value; } }
		public ICommand FunctionsInsertCountNumbers { get { return functionsInsertCountNumbers.Value; } }
		public ICommand FunctionsInsertMax { get { return functionsInsertMax.Value; } }
		public ICommand FunctionsInsertMin { get { return functionsInsertMin.Value; } }
		/// <summary>
		/// The fill group precedes its four directions.
		/// </summary>
		public ICommand FillCommandGroup { get { return fillCommandGroup.Value; } }
		public ICommand FillDown { get { return fillDown.Value; } }
		public ICommand FillRight { get { return fillRight.Value; } }
		public ICommand FillUp { get { return fillUp.Value; } }
		public ICommand FillLeft { get { return fillLeft.Value; } }
		/// <summary>
		/// The clear group precedes its five clear commands. RemoveHyperlinks is a separate
		/// property from ClearHyperlinks, with its own field.
		/// </summary>
		public ICommand ClearCommandGroup { get { return clearCommandGroup.Value; } }
		public ICommand ClearAll { get { return clearAll.Value; } }
		public ICommand ClearFormatting { get { return clearFormatting.Value; } }
		public ICommand ClearContents { get { return clearContents.Value; } }
		public ICommand ClearComments { get { return clearComments.Value; } }
		public ICommand ClearHyperlinks { get { return clearHyperlinks.Value; } }
		public ICommand RemoveHyperlinks { get { return removeHyperlinks.Value; } }
		/// <summary>
		/// The sort and filter group covers the two sort directions and the three filter commands.
		/// </summary>
		public ICommand SortAndFilterCommandGroup { get { return sortAndFilterCommandGroup.Value; } }
		public ICommand DataSortAscending { get { return dataSortAscending.Value; } }
		public ICommand DataSortDescending { get { return dataSortDescending.Value; } }
		public ICommand DataFilterToggle { get { return dataFilterToggle.Value; } }
		public ICommand DataFilterClear { get { return dataFilterClear.Value; } }
		public ICommand DataFilterReApply { get { return dataFilterReApply.Value; } }
		/// <summary>
		/// The find and select group precedes Find, Replace and the five selection commands.
		/// </summary>
		public ICommand FindAndSelectCommandGroup { get { return findAndSelectCommandGroup.Value; } }
		public ICommand Find { get { return find.Value; } }
		public ICommand Replace { get { return replace.Value; } }
		public ICommand SelectFormulas { get { return selectFormulas.Value; } }
		public ICommand SelectComments { get { return selectComments.Value; } }
		public ICommand SelectConditionalFormatting { get { return selectConditionalFormatting.Value; } }
		public ICommand SelectConstants { get { return selectConstants.Value; } }
		public ICommand SelectDataValidation { get { return selectDataValidation.Value; } }
		/// <summary>
		/// InsertPivotTable and InsertTable stand alone. The chart-column group, its 2D sub-group
		/// with three chart types, and the 3D sub-group come last.
		/// </summary>
		public ICommand InsertPivotTable { get { return insertPivotTable.Value; } }
		public ICommand InsertTable { get { return insertTable.Value; } }
		public ICommand InsertChartColumnCommandGroup { get { return insertChartColumnCommandGroup.Value; } }
		public ICommand InsertChartColumn2DCommandGroup { get { return insertChartColumn2DCommandGroup.Value; } }
		public ICommand InsertChartColumnClustered2D { get { return insertChartColumnClustered2D.Value; } }
		public ICommand InsertChartColumnStacked2D { get { return insertChartColumnStacked2D.Value; } }
		public ICommand InsertChartColumnPercentStacked2D { get { return insertChartColumnPercentStacked2D.Value; } }
		public ICommand InsertChartColumn3DCommandGroup { get { return insertChartColumn3DCommandGroup.Value; } }		
		/// <summary>
		/// Runs the disposing path, then calls GC.SuppressFinalize so the runtime does not call a
		/// finalizer for this object. A second call repeats the unsubscription, and with the
		/// default event accessors that second removal changes nothing.
		/// </summary>
		public void Dispose() {
			Dispose(true);
			GC.SuppressFinalize(this);
		}
	}
	#endregion
}
