/*
 * Declares the state of CommandProvider, which derives from the DevExpress MVVM ViewModelBase and
 * implements IDisposable. It holds a readonly SpreadsheetControl reference, an initialization
 * flag, and a long run of Lazy<SpreadsheetUICommand> fields plus five
 * Lazy<SpreadsheetCategoryUICommand> fields. None of the lazy fields has an initializer, so each
 * stays null until code in CommandProvider assigns it. Once assigned, each Lazy builds its command
 * the first time Value is read and returns that same instance on every later read. All fields lack
 * an access modifier and so are private to the class.
 */
namespace DevExpress.Xpf.Spreadsheet {
    using System;
    #region Using Directives
    using DevExpress.Xpf.Core;
    using DevExpress.Xpf.Spreadsheet.Commands;
    using DevExpress.Xpf.Spreadsheet.Internal;
    using DevExpress.Mvvm;
    using DevExpress.Data.Linq.Helpers;
    using DevExpress.Office.Utils;
    #endregion
    #region CommandProvider & friends

    public partial class CommandProvider : ViewModelBase, IDisposable {

        /// <summary>
        /// Because it is readonly, only a field initializer or a CommandProvider constructor can
        /// assign it, so the reference stays fixed for the object's lifetime; the control it points
        /// to can still change state.
        /// </summary>
        readonly SpreadsheetControl control;

        /// <summary>
        /// The explicit false matches the default a bool field gets anyway. Unlike control it is
        /// not readonly, so methods of the class can change it after construction.
        /// </summary>
        bool isInitialized = false;

        /// <summary>
        /// These five use Lazy&lt;SpreadsheetCategoryUICommand&gt; rather than
        /// Lazy&lt;SpreadsheetUICommand&gt;. Lazy&lt;T&gt; is a class and therefore invariant in T,
        /// so one of these fields cannot be stored in or passed as a
        /// Lazy&lt;SpreadsheetUICommand&gt;, whatever the relation between the two command types.
        /// Code that walks both kinds must handle them separately.
        /// </summary>
        Lazy<SpreadsheetCategoryUICommand> chartToolsCommandGroup;
        Lazy<SpreadsheetCategoryUICommand> pictureToolsCommandGroup;
        Lazy<SpreadsheetCategoryUICommand> drawingToolsCommandGroup;
        Lazy<SpreadsheetCategoryUICommand> tableToolsCommandGroup;
        Lazy<SpreadsheetCategoryUICommand> pivotTableToolsCommandGroup;
        
        /// <summary>
        /// Reading Value on any of these before it is assigned throws NullReferenceException,
        /// because the field itself is still null, not an empty Lazy.
        /// </summary>
        Lazy<SpreadsheetUICommand> cellsFont;
        Lazy<SpreadsheetUICommand> cellsAlignment;
        Lazy<SpreadsheetUICommand> cellsNumber;

        Lazy<SpreadsheetUICommand> pageLayoutPage;
        Lazy<SpreadsheetUICommand> pageLayoutSheet;
        /// <summary>
        /// dataOutlineSetting is declared here beside the page layout fields, not with the
        /// dataOutline fields under the data marker, so look it up by name rather than by position.
        /// </summary>
        Lazy<SpreadsheetUICommand> dataOutlineSetting;

        /// <summary>
        /// Each of these is its own Lazy, so pairs such as undo and redo, or fileSave and
        /// fileSaveAs, keep separate command instances; creating one does not create the other.
        /// </summary>
        Lazy<SpreadsheetUICommand> fileNew;
        Lazy<SpreadsheetUICommand> fileOpen;
        Lazy<SpreadsheetUICommand> fileSave;
        Lazy<SpreadsheetUICommand> fileSaveAs;
        Lazy<SpreadsheetUICommand> quickPrint;
        Lazy<SpreadsheetUICommand> print;
        Lazy<SpreadsheetUICommand> printPreview;
        Lazy<SpreadsheetUICommand> undo;
        Lazy<SpreadsheetUICommand> redo;
        Lazy<SpreadsheetUICommand> encrypt;
        Lazy<SpreadsheetUICommand> documentProperties;

        //home
        Lazy<SpreadsheetUICommand> paste;
        /// <summary>
        /// Lazy&lt;T&gt;.IsValueCreated reports whether Value has been read successfully. Code can
        /// use it to check, for example, whether cut or copy was ever built without forcing
        /// creation.
        /// </summary>
        Lazy<SpreadsheetUICommand> cut;
        Lazy<SpreadsheetUICommand> copy;
        Lazy<SpreadsheetUICommand> pasteSpecial;

        Lazy<SpreadsheetUICommand> fontName;
        Lazy<SpreadsheetUICommand> fontSize;
        Lazy<SpreadsheetUICommand> increaseFontSize;
        Lazy<SpreadsheetUICommand> decreaseFontSize;
        Lazy<SpreadsheetUICommand> fontBold;
        Lazy<SpreadsheetUICommand> fontItalic;
        Lazy<SpreadsheetUICommand> fontUnderline;
        Lazy<SpreadsheetUICommand> fontStrikeout;
        Lazy<SpreadsheetUICommand> fontColor;
        Lazy<SpreadsheetUICommand> fillColor;

        /// <summary>
        /// bordersCommandGroup has the same Lazy&lt;SpreadsheetUICommand&gt; type as the border
        /// items after it, so at the type level a group entry and an item are interchangeable
        /// wherever a SpreadsheetUICommand is expected; only the name marks it as a group. The same
        /// holds for every CommandGroup field from here to the end.
        /// </summary>
        Lazy<SpreadsheetUICommand> bordersCommandGroup;
        Lazy<SpreadsheetUICommand> bottomBorder;
        Lazy<SpreadsheetUICommand> topBorder;
        Lazy<SpreadsheetUICommand> leftBorder;
        Lazy<SpreadsheetUICommand> rightBorder;
        Lazy<SpreadsheetUICommand> noBorders;
        Lazy<SpreadsheetUICommand> allBorders;
        Lazy<SpreadsheetUICommand> outsideBorders;
        Lazy<SpreadsheetUICommand> thickBorder;
        Lazy<SpreadsheetUICommand> bottomDoubleBorder;
        Lazy<SpreadsheetUICommand> bottomThickBorder;
        Lazy<SpreadsheetUICommand> topAndBottomBorder;
        Lazy<SpreadsheetUICommand> topAndThickBottomBorder;
        Lazy<SpreadsheetUICommand> topAndDoubleBottomBorder;

        /// <summary>
        /// These two follow the border items after a blank line and carry no Border suffix, so a
        /// search for names ending in Border misses them.
        /// </summary>
        Lazy<SpreadsheetUICommand> changeBorderLineColor;
        Lazy<SpreadsheetUICommand> changeBorderLineStyle;

        Lazy<SpreadsheetUICommand> alignmentTop;
        Lazy<SpreadsheetUICommand> alignmentMiddle;
        Lazy<SpreadsheetUICommand> alignmentBottom;

        Lazy<SpreadsheetUICommand> alignmentLeft;
        Lazy<SpreadsheetUICommand> alignmentCenter;
        Lazy<SpreadsheetUICommand> alignmentRight;
        Lazy<SpreadsheetUICommand> decreaseIndent;
        Lazy<SpreadsheetUICommand> increaseIndent;

        Lazy<SpreadsheetUICommand> wrapText;

        /// <summary>
        /// mergeCellsCommandGroup and mergeCells differ only by the suffix. Picking the wrong one
        /// yields a different Lazy and a different command instance.
        /// </summary>
        Lazy<SpreadsheetUICommand> mergeCellsCommandGroup;
        Lazy<SpreadsheetUICommand> mergeAndCenterCells;
        Lazy<SpreadsheetUICommand> mergeCellsAcross;
        Lazy<SpreadsheetUICommand> mergeCells;
        Lazy<SpreadsheetUICommand> unmergeCells;

        Lazy<SpreadsheetUICommand> selectNumberFormat;
        /// <summary>
        /// numberAccountingCommandGroup and the numberAccounting field a few declarations below are
        /// distinct fields with distinct holders. Likewise, selectNumberFormat is separate from
        /// cellsNumber near the top.
        /// </summary>
        Lazy<SpreadsheetUICommand> numberAccountingCommandGroup;
        Lazy<SpreadsheetUICommand> numberAccountingDefault;
        Lazy<SpreadsheetUICommand> numberAccountingUS;
        Lazy<SpreadsheetUICommand> numberAccountingUK;
        Lazy<SpreadsheetUICommand> numberAccountingEuro;
        Lazy<SpreadsheetUICommand> numberAccountingPRC;
        Lazy<SpreadsheetUICommand> numberAccountingSwiss;

        Lazy<SpreadsheetUICommand> numberPercent;
        Lazy<SpreadsheetUICommand> numberAccounting;

        Lazy<SpreadsheetUICommand> numberIncreaseDecimal;
        Lazy<SpreadsheetUICommand> numberDecreaseDecimal;

        /// <summary>
        /// The conditional formatting groups nest by declaration order and name only: highlight
        /// cells, top/bottom, data bars with gradient and solid sub-groups, color scales, icon sets
        /// with four sub-groups, and remove. The type is the same at every level, so the order and
        /// names are the only record of the nesting.
        /// </summary>
        Lazy<SpreadsheetUICommand> conditionalFormattingCommandGroup;

        Lazy<SpreadsheetUICommand> conditionalFormattingHighlightCellsCommandGroup;
        Lazy<SpreadsheetUICommand> conditionalFormattingGreaterThan;
        Lazy<SpreadsheetUICommand> conditionalFormattingLessThan;
        Lazy<SpreadsheetUICommand> conditionalFormattingBetween;
        Lazy<SpreadsheetUICommand> conditionalFormattingEqual;
        Lazy<SpreadsheetUICommand> conditionalFormattingTextContains;
        Lazy<SpreadsheetUICommand> conditionalFormattingDateOccurring;
        Lazy<SpreadsheetUICommand> conditionalFormattingDuplicateValues;

        Lazy<SpreadsheetUICommand> conditionalFormattingTopBottomCommandGroup;
        Lazy<SpreadsheetUICommand> conditionalFormattingTop10Items;
        Lazy<SpreadsheetUICommand> conditionalFormattingTop10Percent;
        Lazy<SpreadsheetUICommand> conditionalFormattingBottom10Items;
        Lazy<SpreadsheetUICommand> conditionalFormattingBottom10Percent;
        Lazy<SpreadsheetUICommand> conditionalFormattingAboveAverage;
        Lazy<SpreadsheetUICommand> conditionalFormattingBelowAverage;

        Lazy<SpreadsheetUICommand> conditionalFormattingDataBarsCommandGroup;

        Lazy<SpreadsheetUICommand> conditionalFormattingDataBarsGradientFillCommandGroup;
        /// <summary>
        /// The gradient and solid data bar runs repeat the same six colour names. A DataBarGradient
        /// field and a DataBarSolid field with the same colour are still separate commands.
        /// </summary>
        Lazy<SpreadsheetUICommand> conditionalFormattingDataBarGradientBlue;
        Lazy<SpreadsheetUICommand> conditionalFormattingDataBarGradientGreen;
        Lazy<SpreadsheetUICommand> conditionalFormattingDataBarGradientRed;
        Lazy<SpreadsheetUICommand> conditionalFormattingDataBarGradientOrange;
        Lazy<SpreadsheetUICommand> conditionalFormattingDataBarGradientLightBlue;
        Lazy<SpreadsheetUICommand> conditionalFormattingDataBarGradientPurple;

        Lazy<SpreadsheetUICommand> conditionalFormattingDataBarsSolidFillCommandGroup;
        Lazy<SpreadsheetUICommand> conditionalFormattingDataBarSolidBlue;
        Lazy<SpreadsheetUICommand> conditionalFormattingDataBarSolidGreen;
        Lazy<SpreadsheetUICommand> conditionalFormattingDataBarSolidRed;
        Lazy<SpreadsheetUICommand> conditionalFormattingDataBarSolidOrange;
        Lazy<SpreadsheetUICommand> conditionalFormattingDataBarSolidLightBlue;
        Lazy<SpreadsheetUICommand> conditionalFormattingDataBarSolidPurple;

        Lazy<SpreadsheetUICommand> conditionalFormattingColorScalesCommandGroup;
        /// <summary>
        /// Reversed colour orders such as GreenYellowRed and RedYellowGreen are separate fields, so
        /// each direction has its own command instance.
        /// </summary>
        Lazy<SpreadsheetUICommand> conditionalFormattingColorScaleGreenYellowRed;
        Lazy<SpreadsheetUICommand> conditionalFormattingColorScaleRedYellowGreen;
        Lazy<SpreadsheetUICommand> conditionalFormattingColorScaleGreenWhiteRed;
        Lazy<SpreadsheetUICommand> conditionalFormattingColorScaleRedWhiteGreen;
        Lazy<SpreadsheetUICommand> conditionalFormattingColorScaleBlueWhiteRed;
        Lazy<SpreadsheetUICommand> conditionalFormattingColorScaleRedWhiteBlue;
        Lazy<SpreadsheetUICommand> conditionalFormattingColorScaleWhiteRed;
        Lazy<SpreadsheetUICommand> conditionalFormattingColorScaleRedWhite;
        Lazy<SpreadsheetUICommand> conditionalFormattingColorScaleGreenWhite;
        Lazy<SpreadsheetUICommand> conditionalFormattingColorScaleWhiteGreen;
        Lazy<SpreadsheetUICommand> conditionalFormattingColorScaleGreenYellow;
        Lazy<SpreadsheetUICommand> conditionalFormattingColorScaleYellowGreen;

        Lazy<SpreadsheetUICommand> conditionalFormattingIconSetsCommandGroup;

        Lazy<SpreadsheetUICommand> conditionalFormattingIconSetsDirectionalCommandGroup;
        Lazy<SpreadsheetUICommand> conditionalFormattingIconSetArrows3Colored;
        Lazy<SpreadsheetUICommand> conditionalFormattingIconSetArrows3Grayed;
        Lazy<SpreadsheetUICommand> conditionalFormattingIconSetArrows4Colored;
        Lazy<SpreadsheetUICommand> conditionalFormattingIconSetArrows4Grayed;
        Lazy<SpreadsheetUICommand> conditionalFormattingIconSetArrows5Colored;
        Lazy<SpreadsheetUICommand> conditionalFormattingIconSetArrows5Grayed;
        Lazy<SpreadsheetUICommand> conditionalFormattingIconSetTriangles3;

        Lazy<SpreadsheetUICommand> conditionalFormattingIconSetsShapesCommandGroup;
        Lazy<SpreadsheetUICommand> conditionalFormattingIconSetTrafficLights3;
        Lazy<SpreadsheetUICommand> conditionalFormattingIconSetTrafficLights3Rimmed;
        Lazy<SpreadsheetUICommand> conditionalFormattingIconSetTrafficLights4;
        Lazy<SpreadsheetUICommand> conditionalFormattingIconSetSigns3;
        Lazy<SpreadsheetUICommand> conditionalFormattingIconSetRedToBlack;

        Lazy<SpreadsheetUICommand> conditionalFormattingIconSetsIndicatorsCommandGroup;
        Lazy<SpreadsheetUICommand> conditionalFormattingIconSetSymbols3Circled;
        Lazy<SpreadsheetUICommand> conditionalFormattingIconSetSymbols3;
        Lazy<SpreadsheetUICommand> conditionalFormattingIconSetFlags3;

        Lazy<SpreadsheetUICommand> conditionalFormattingIconSetsRatingsCommandGroup;
        Lazy<SpreadsheetUICommand> conditionalFormattingIconSetStars3;
        Lazy<SpreadsheetUICommand> conditionalFormattingIconSetRatings4;
        Lazy<SpreadsheetUICommand> conditionalFormattingIconSetRatings5;
        Lazy<SpreadsheetUICommand> conditionalFormattingIconSetQuarters5;
        Lazy<SpreadsheetUICommand> conditionalFormattingIconSetBoxes5;

        /// <summary>
        /// newConditionalFormattingRule stands alone between the icon set groups and the remove
        /// group, outside any CommandGroup run, as does conditionalFormattingRulesManager after the
        /// remove fields.
        /// </summary>
        Lazy<SpreadsheetUICommand> newConditionalFormattingRule;

        Lazy<SpreadsheetUICommand> conditionalFormattingRemoveCommandGroup;
        /// <summary>
        /// conditionalFormattingRemove is not the group for conditionalFormattingRemoveFromSheet;
        /// both are items, and the group is conditionalFormattingRemoveCommandGroup.
        /// </summary>
        Lazy<SpreadsheetUICommand> conditionalFormattingRemoveFromSheet;
        Lazy<SpreadsheetUICommand> conditionalFormattingRemove;

        Lazy<SpreadsheetUICommand> conditionalFormattingRulesManager;

        /// <summary>
        /// formatAsTable and cellStyle are separate from tableStyle and pivotTableStyle in the
        /// table and pivot blocks further down; each of the four has its own Lazy.
        /// </summary>
        Lazy<SpreadsheetUICommand> formatAsTable;
        Lazy<SpreadsheetUICommand> cellStyle;

        /// <summary>
        /// Spelling switches between Rows and Row and between Columns and Column in these names
        /// (insertTableRowsAbove, insertTableRowBelow). C# names are case- and spelling-exact, so
        /// copy them as written. insertSheetRows and the insertTable row fields are distinct
        /// fields.
        /// </summary>
        Lazy<SpreadsheetUICommand> insertCellsCommandGroup;
        Lazy<SpreadsheetUICommand> insertSheetRows;
        Lazy<SpreadsheetUICommand> insertSheetColumns;
        Lazy<SpreadsheetUICommand> insertTableRowsAbove;
        Lazy<SpreadsheetUICommand> insertTableRowBelow;
        Lazy<SpreadsheetUICommand> insertTableColumnsToTheLeft;
        Lazy<SpreadsheetUICommand> insertTableColumnToTheRight;
        Lazy<SpreadsheetUICommand> insertSheet;

        /// <summary>
        /// Unlike the insert run, the remove run has no above/below or left/right split;
        /// removeTableRows and removeTableColumns are single fields.
        /// </summary>
        Lazy<SpreadsheetUICommand> removeCellsCommandGroup;
        Lazy<SpreadsheetUICommand> removeSheetRows;
        Lazy<SpreadsheetUICommand> removeSheetColumns;
        Lazy<SpreadsheetUICommand> removeTableRows;
        Lazy<SpreadsheetUICommand> removeTableColumns;
        Lazy<SpreadsheetUICommand> removeSheet;

        /// <summary>
        /// defaultColumnWidth has no row counterpart in this run, while the height and width fields
        /// each have an autoFit partner.
        /// </summary>
        Lazy<SpreadsheetUICommand> formatCommandGroup;
        Lazy<SpreadsheetUICommand> rowHeight;
        Lazy<SpreadsheetUICommand> autoFitRowHeight;
        Lazy<SpreadsheetUICommand> columnWidth;
        Lazy<SpreadsheetUICommand> autoFitColumnWidth;
        Lazy<SpreadsheetUICommand> defaultColumnWidth;

        /// <summary>
        /// The hide and unhide pairs are followed without a break by renameSheet, moveOrCopySheet,
        /// tabColor, protectSheet, cellLocked and cells, so the name of the run's first field does
        /// not describe all of them.
        /// </summary>
        Lazy<SpreadsheetUICommand> hideAndUnhideCommandGroup;
        Lazy<SpreadsheetUICommand> hideRows;
        Lazy<SpreadsheetUICommand> hideColumns;
        Lazy<SpreadsheetUICommand> hideSheet;
        Lazy<SpreadsheetUICommand> unhideRows;
        Lazy<SpreadsheetUICommand> unhideColumns;
        Lazy<SpreadsheetUICommand> unhideSheet;
        Lazy<SpreadsheetUICommand> renameSheet;
        Lazy<SpreadsheetUICommand> moveOrCopySheet;
        Lazy<SpreadsheetUICommand> tabColor;
        Lazy<SpreadsheetUICommand> protectSheet;
        Lazy<SpreadsheetUICommand> cellLocked;
        Lazy<SpreadsheetUICommand> cells;

        /// <summary>
        /// autoSumCommandGroup here and functionsAutoSumCommandGroup under the formulas marker are
        /// two different fields, each with its own Lazy. The functionsInsert items follow only this
        /// one.
        /// </summary>
        Lazy<SpreadsheetUICommand> autoSumCommandGroup;
        Lazy<SpreadsheetUICommand> functionsInsertSum;
        Lazy<SpreadsheetUICommand> functionsInsertAverage;
        Lazy<SpreadsheetUICommand> functionsInsertCountNumbers;
        Lazy<SpreadsheetUICommand> functionsInsertMax;
        Lazy<SpreadsheetUICommand> functionsInsertMin;

        /// <summary>
        /// fillCommandGroup shares only a name prefix with fillColor in the font run; the fields
        /// are unrelated in the code.
        /// </summary>
        Lazy<SpreadsheetUICommand> fillCommandGroup;
        Lazy<SpreadsheetUICommand> fillDown;
        Lazy<SpreadsheetUICommand> fillRight;
        Lazy<SpreadsheetUICommand> fillUp;
        Lazy<SpreadsheetUICommand> fillLeft;

        /// <summary>
        /// clearHyperlinks and removeHyperlinks both sit in the clear run and are separate fields.
        /// </summary>
        Lazy<SpreadsheetUICommand> clearCommandGroup;
        Lazy<SpreadsheetUICommand> clearAll;
        Lazy<SpreadsheetUICommand> clearFormatting;
        Lazy<SpreadsheetUICommand> clearContents;
        Lazy<SpreadsheetUICommand> clearComments;
        Lazy<SpreadsheetUICommand> clearHyperlinks;
        Lazy<SpreadsheetUICommand> removeHyperlinks;

        /// <summary>
        /// dataFilterReApply keeps its capital A. Because identifiers are case-sensitive, a
        /// different casing names nothing.
        /// </summary>
        Lazy<SpreadsheetUICommand> sortAndFilterCommandGroup;
        Lazy<SpreadsheetUICommand> dataSortAscending;
        Lazy<SpreadsheetUICommand> dataSortDescending;
        Lazy<SpreadsheetUICommand> dataFilterToggle;
        Lazy<SpreadsheetUICommand> dataFilterClear;
        Lazy<SpreadsheetUICommand> dataFilterReApply;

        /// <summary>
        /// find and replace are the only names in this run without a select prefix. The select
        /// fields here are separate from the pivot fields such as selectValuesPivotTable.
        /// </summary>
        Lazy<SpreadsheetUICommand> findAndSelectCommandGroup;
        Lazy<SpreadsheetUICommand> find;
        Lazy<SpreadsheetUICommand> replace;
        Lazy<SpreadsheetUICommand> selectFormulas;
        Lazy<SpreadsheetUICommand> selectComments;
        Lazy<SpreadsheetUICommand> selectConditionalFormatting;
        Lazy<SpreadsheetUICommand> selectConstants;
        Lazy<SpreadsheetUICommand> selectDataValidation;

        //insert
		Lazy<SpreadsheetUICommand> insertPivotTable;
        /// <summary>
        /// After insertPivotTable and insertTable come the chart families, each under a
        /// CommandGroup field. Column, line, pie, bar and area also have 2D and 3D CommandGroup
        /// fields below their family group.
        /// </summary>
        Lazy<SpreadsheetUICommand> insertTable;
        Lazy<SpreadsheetUICommand> insertChartColumnCommandGroup;
        Lazy<SpreadsheetUICommand> insertChartColumn2DCommandGroup;
        Lazy<SpreadsheetUICommand> insertChartColumnClustered2D;
        Lazy<SpreadsheetUICommand> insertChartColumnStacked2D;
        Lazy<SpreadsheetUICommand> insertChartColumnPercentStacked2D;
        Lazy<SpreadsheetUICommand> insertChartColumn3DCommandGroup;
        Lazy<SpreadsheetUICommand> insertChartColumnClustered3D;
        Lazy<SpreadsheetUICommand> insertChartColumnStacked3D;
        Lazy<SpreadsheetUICommand> insertChartColumnPercentStacked3D;
        /// <summary>
        /// insertChartColumn3D is an item and insertChartColumn3DCommandGroup a group, differing
        /// only by the suffix. The same pattern holds for insertChartLine3D, insertChartArea3D,
        /// insertChartPie2D, insertChartPie3D and insertChartDoughnut2D against their groups.
        /// </summary>
        Lazy<SpreadsheetUICommand> insertChartColumn3D;
        Lazy<SpreadsheetUICommand> insertChartCylinderCommandGroup;
        Lazy<SpreadsheetUICommand> insertChartCylinderClustered;
        Lazy<SpreadsheetUICommand> insertChartCylinderStacked;
        Lazy<SpreadsheetUICommand> insertChartCylinderPercentStacked;
        Lazy<SpreadsheetUICommand> insertChartCylinder;
        Lazy<SpreadsheetUICommand> insertChartConeCommandGroup;
        Lazy<SpreadsheetUICommand> insertChartConeClustered;
        Lazy<SpreadsheetUICommand> insertChartConeStacked;
        Lazy<SpreadsheetUICommand> insertChartConePercentStacked;
        Lazy<SpreadsheetUICommand> insertChartCone;
        Lazy<SpreadsheetUICommand> insertChartPyramidCommandGroup;
        Lazy<SpreadsheetUICommand> insertChartPyramidClustered;
        Lazy<SpreadsheetUICommand> insertChartPyramidStacked;
        Lazy<SpreadsheetUICommand> insertChartPyramidPercentStacked;
        Lazy<SpreadsheetUICommand> insertChartPyramid;
        Lazy<SpreadsheetUICommand> insertChartLineCommandGroup;
        Lazy<SpreadsheetUICommand> insertChartLine2DCommandGroup;
        Lazy<SpreadsheetUICommand> insertChartLine;
        Lazy<SpreadsheetUICommand> insertChartStackedLine;
        Lazy<SpreadsheetUICommand> insertChartPercentStackedLine;
        Lazy<SpreadsheetUICommand> insertChartLineWithMarkers;
        Lazy<SpreadsheetUICommand> insertChartStackedLineWithMarkers;
        Lazy<SpreadsheetUICommand> insertChartPercentStackedLineWithMarkers;
        Lazy<SpreadsheetUICommand> insertChartLine3DCommandGroup;
        Lazy<SpreadsheetUICommand> insertChartLine3D;
        Lazy<SpreadsheetUICommand> insertChartPieCommandGroup;
        Lazy<SpreadsheetUICommand> insertChartPie2DCommandGroup;
        Lazy<SpreadsheetUICommand> insertChartPie2D;
        Lazy<SpreadsheetUICommand> insertChartPieExploded2D;
        Lazy<SpreadsheetUICommand> insertChartPie3DCommandGroup;
        Lazy<SpreadsheetUICommand> insertChartPie3D;
        Lazy<SpreadsheetUICommand> insertChartPieExploded3D;
        Lazy<SpreadsheetUICommand> insertChartDoughnut2DCommandGroup;
        Lazy<SpreadsheetUICommand> insertChartDoughnut2D;
        Lazy<SpreadsheetUICommand> insertChartDoughnutExploded2D;
        Lazy<SpreadsheetUICommand> insertChartBarCommandGroup;
        Lazy<SpreadsheetUICommand> insertChartBar2DCommandGroup;
        Lazy<SpreadsheetUICommand> insertChartBarClustered2D;
        Lazy<SpreadsheetUICommand> insertChartBarStacked2D;
        Lazy<SpreadsheetUICommand> insertChartBarPercentStacked2D;
        Lazy<SpreadsheetUICommand> insertChartBar3DCommandGroup;
        Lazy<SpreadsheetUICommand> insertChartBarClustered3D;
        Lazy<SpreadsheetUICommand> insertChartBarStacked3D;
        Lazy<SpreadsheetUICommand> insertChartBarPercentStacked3D;
        /// <summary>
        /// The horizontal cylinder, cone and pyramid groups come after the bar groups and hold only
        /// Clustered, Stacked and PercentStacked items. The cylinder, cone and pyramid groups after
        /// the column fields add a fourth, unsuffixed field: insertChartCylinder, insertChartCone
        /// and insertChartPyramid.
        /// </summary>
        Lazy<SpreadsheetUICommand> insertChartHorizontalCylinderCommandGroup;
        Lazy<SpreadsheetUICommand> insertChartHorizontalCylinderClustered;
        Lazy<SpreadsheetUICommand> insertChartHorizontalCylinderStacked;
        Lazy<SpreadsheetUICommand> insertChartHorizontalCylinderPercentStacked;
        Lazy<SpreadsheetUICommand> insertChartHorizontalConeCommandGroup;
        Lazy<SpreadsheetUICommand> insertChartHorizontalConeClustered;
        Lazy<SpreadsheetUICommand> insertChartHorizontalConeStacked;
        Lazy<SpreadsheetUICommand> insertChartHorizontalConePercentStacked;
        Lazy<SpreadsheetUICommand> insertChartHorizontalPyramidCommandGroup;
        Lazy<SpreadsheetUICommand> insertChartHorizontalPyramidClustered;
        Lazy<SpreadsheetUICommand> insertChartHorizontalPyramidStacked;
        Lazy<SpreadsheetUICommand> insertChartHorizontalPyramidPercentStacked;
        Lazy<SpreadsheetUICommand> insertChartAreaCommandGroup;
        Lazy<SpreadsheetUICommand> insertChartArea2DCommandGroup;
        Lazy<SpreadsheetUICommand> insertChartArea;
        Lazy<SpreadsheetUICommand> insertChartStackedArea;
        Lazy<SpreadsheetUICommand> insertChartPercentStackedArea;
        Lazy<SpreadsheetUICommand> insertChartArea3DCommandGroup;
        Lazy<SpreadsheetUICommand> insertChartArea3D;
        Lazy<SpreadsheetUICommand> insertChartStackedArea3D;
        Lazy<SpreadsheetUICommand> insertChartPercentStackedArea3D;
        Lazy<SpreadsheetUICommand> insertChartScatterCommandGroup;
        Lazy<SpreadsheetUICommand> insertChartScatterMarkers;
        Lazy<SpreadsheetUICommand> insertChartScatterSmoothLinesAndMarkers;
        Lazy<SpreadsheetUICommand> insertChartScatterSmoothLines;
        Lazy<SpreadsheetUICommand> insertChartScatterLinesAndMarkers;
        Lazy<SpreadsheetUICommand> insertChartScatterLines;
        Lazy<SpreadsheetUICommand> insertChartBubbleCommandGroup;
        Lazy<SpreadsheetUICommand> insertChartBubble;
        Lazy<SpreadsheetUICommand> insertChartBubble3D;
        /// <summary>
        /// The stock and radar groups follow insertChartOtherCommandGroup with no blank line.
        /// insertPicture, insertHyperlink and insertSymbol come directly after the radar items.
        /// </summary>
        Lazy<SpreadsheetUICommand> insertChartOtherCommandGroup;
        Lazy<SpreadsheetUICommand> insertChartStockCommandGroup;
        Lazy<SpreadsheetUICommand> insertChartStockHighLowClose;
        Lazy<SpreadsheetUICommand> insertChartStockOpenHighLowClose;
        Lazy<SpreadsheetUICommand> insertChartStockVolumeHighLowClose;
        Lazy<SpreadsheetUICommand> insertChartStockVolumeOpenHighLowClose;
        Lazy<SpreadsheetUICommand> insertChartRadarCommandGroup;
        Lazy<SpreadsheetUICommand> insertChartRadar;
        Lazy<SpreadsheetUICommand> insertChartRadarWithMarkers;
        Lazy<SpreadsheetUICommand> insertChartRadarFilled;
        Lazy<SpreadsheetUICommand> insertPicture;
        Lazy<SpreadsheetUICommand> insertHyperlink;
        Lazy<SpreadsheetUICommand> insertSymbol;


		// page layout
		Lazy<SpreadsheetUICommand> pageLayoutMarginsCommandGroup;
        Lazy<SpreadsheetUICommand> pageLayoutNormalMargins;
        Lazy<SpreadsheetUICommand> pageLayoutWideMargins;
        Lazy<SpreadsheetUICommand> pageLayoutNarrowMargins;
        Lazy<SpreadsheetUICommand> pageLayoutCustomMargins;

        Lazy<SpreadsheetUICommand> pageLayoutOrientationCommandGroup;
        Lazy<SpreadsheetUICommand> pageLayoutPortraitOrientation;
        Lazy<SpreadsheetUICommand> pageLayoutLandscapeOrientation;

        /// <summary>
        /// pageLayoutPaperKindCommandGroup is followed by a single field, pageLayoutMorePaperSizes.
        /// </summary>
        Lazy<SpreadsheetUICommand> pageLayoutPaperKindCommandGroup;
        Lazy<SpreadsheetUICommand> pageLayoutMorePaperSizes;

        Lazy<SpreadsheetUICommand> pageLayoutPrintAreaCommandGroup;
        Lazy<SpreadsheetUICommand> pageLayoutSetPrintArea;
        Lazy<SpreadsheetUICommand> pageLayoutClearPrintArea;
        Lazy<SpreadsheetUICommand> pageLayoutAddPrintArea;

        Lazy<SpreadsheetUICommand> pageLayoutPrintTitles;

        /// <summary>
        /// Showing and printing gridlines or headings use four independent fields, so toggling the
        /// on-screen pair does not touch the print pair at the field level.
        /// </summary>
        Lazy<SpreadsheetUICommand> pageLayoutShowGridlines;
        Lazy<SpreadsheetUICommand> pageLayoutShowHeadings;
        Lazy<SpreadsheetUICommand> pageLayoutPrintGridlines;
        Lazy<SpreadsheetUICommand> pageLayoutPrintHeadings;

        //arrange
        Lazy<SpreadsheetUICommand> bringForwardCommandGroup;
        /// <summary>
        /// bringForwardCommandGroup and bringForward are different fields, and so are
        /// sendBackwardCommandGroup and sendBackward; each group name differs from its item only by
        /// the suffix.
        /// </summary>
        Lazy<SpreadsheetUICommand> bringForward;
        Lazy<SpreadsheetUICommand> bringToFront;

        Lazy<SpreadsheetUICommand> sendBackwardCommandGroup;
        Lazy<SpreadsheetUICommand> sendBackward;
        Lazy<SpreadsheetUICommand> sendToBack;

		//formulas
		Lazy<SpreadsheetUICommand> functionsAutoSumCommandGroup;
        /// <summary>
        /// The function category groups after functionsAutoSumCommandGroup have no item fields
        /// between them; the name manager fields follow directly.
        /// </summary>
        Lazy<SpreadsheetUICommand> functionsFinancialCommandGroup;
        Lazy<SpreadsheetUICommand> functionsLogicalCommandGroup;
        Lazy<SpreadsheetUICommand> functionsTextCommandGroup;
        Lazy<SpreadsheetUICommand> functionsDateAndTimeCommandGroup;
        Lazy<SpreadsheetUICommand> functionsLookupAndReferenceCommandGroup;
        Lazy<SpreadsheetUICommand> functionsMathAndTrigonometryCommandGroup;
        Lazy<SpreadsheetUICommand> functionsMoreCommandGroup;
        Lazy<SpreadsheetUICommand> functionsStatisticalCommandGroup;
        Lazy<SpreadsheetUICommand> functionsEngineeringCommandGroup;
        Lazy<SpreadsheetUICommand> functionsInformationCommandGroup;
        Lazy<SpreadsheetUICommand> functionsCompatibilityCommandGroup;
        Lazy<SpreadsheetUICommand> functionsWebCommandGroup;

        Lazy<SpreadsheetUICommand> showNameManager;
        Lazy<SpreadsheetUICommand> defineNameCommand;
        Lazy<SpreadsheetUICommand> insertDefinedNameCommandGroup;
        Lazy<SpreadsheetUICommand> createDefinedNamesFromSelection;

        Lazy<SpreadsheetUICommand> showFormulas;

        /// <summary>
        /// calculateNow and calculateSheet sit in the calculation run after the two mode fields,
        /// without a group field of their own.
        /// </summary>
        Lazy<SpreadsheetUICommand> calculationOptionsCommandGroup;
        Lazy<SpreadsheetUICommand> calculationModeAutomatic;
        Lazy<SpreadsheetUICommand> calculationModeManual;
        Lazy<SpreadsheetUICommand> calculateNow;
        Lazy<SpreadsheetUICommand> calculateSheet;

        //data
        Lazy<SpreadsheetUICommand> dataValidationCommandGroup;
        /// <summary>
        /// dataValidation is distinct from selectDataValidation in the find run. The circle and
        /// clear-circles fields are separate holders beside it.
        /// </summary>
        Lazy<SpreadsheetUICommand> dataValidation;
        Lazy<SpreadsheetUICommand> dataCircleValidationInvalidData;
        Lazy<SpreadsheetUICommand> dataClearValidationCircles;

        Lazy<SpreadsheetUICommand> dataOutlineGroupCommandGroup;
        /// <summary>
        /// Grouping and ungrouping have separate CommandGroup fields, and the outline settings
        /// field is the dataOutlineSetting declared near the top rather than one here.
        /// </summary>
        Lazy<SpreadsheetUICommand> dataGroupOutline;
        Lazy<SpreadsheetUICommand> dataAutoOutline;

        Lazy<SpreadsheetUICommand> dataOutlineUngroupCommandGroup;
        Lazy<SpreadsheetUICommand> dataUngroupOutline;
        Lazy<SpreadsheetUICommand> dataClearOutline;

        Lazy<SpreadsheetUICommand> dataSubtotal;
        Lazy<SpreadsheetUICommand> dataShowDetail;
        Lazy<SpreadsheetUICommand> dataHideDetail;

        //review
        Lazy<SpreadsheetUICommand> insertComment;
        Lazy<SpreadsheetUICommand> editComment;
        Lazy<SpreadsheetUICommand> deleteComment;
        Lazy<SpreadsheetUICommand> showHideComment;
        Lazy<SpreadsheetUICommand> unprotectSheet;
        /// <summary>
        /// protectWorkbook and unprotectWorkbook sit together here, while unprotectSheet is in this
        /// block and its partner protectSheet is in the home run.
        /// </summary>
        Lazy<SpreadsheetUICommand> protectWorkbook;
        Lazy<SpreadsheetUICommand> unprotectWorkbook;
        Lazy<SpreadsheetUICommand> showProtectedRangeManager;

        //view
        Lazy<SpreadsheetUICommand> zoom;
        /// <summary>
        /// The zoom fields have no group field. freezePanesCommandGroup and freezePanes differ only
        /// by the suffix, like the merge and arrange pairs.
        /// </summary>
        Lazy<SpreadsheetUICommand> zoomOut;
        Lazy<SpreadsheetUICommand> zoomIn;
        Lazy<SpreadsheetUICommand> zoom100Percent;

        Lazy<SpreadsheetUICommand> freezePanesCommandGroup;
        Lazy<SpreadsheetUICommand> freezePanes;
        Lazy<SpreadsheetUICommand> unfreezePanes;
        Lazy<SpreadsheetUICommand> freezeTopRow;
        Lazy<SpreadsheetUICommand> freezeFirstColumn;

        //Chart Tools
		Lazy<SpreadsheetUICommand> chartChangeType;
        /// <summary>
        /// The chart fields from here to the error bars use Lazy&lt;SpreadsheetUICommand&gt;; only
        /// chartToolsCommandGroup at the top uses the category type.
        /// </summary>
        Lazy<SpreadsheetUICommand> chartSwitchRowColumn;

        Lazy<SpreadsheetUICommand> chartSelectData;
        Lazy<SpreadsheetUICommand> modifyChartLayout;
        Lazy<SpreadsheetUICommand> modifyChartStyle;

        Lazy<SpreadsheetUICommand> moveChart;

        Lazy<SpreadsheetUICommand> chartTitleCommandGroup;
        Lazy<SpreadsheetUICommand> chartTitleNone;
        Lazy<SpreadsheetUICommand> chartTitleCenteredOverlay;
        Lazy<SpreadsheetUICommand> chartTitleAbove;

        Lazy<SpreadsheetUICommand> chartAxisTitlesCommandGroup;
        /// <summary>
        /// The horizontal axis title group has two items (None, Below) and the vertical one has
        /// four (None, Rotated, Vertical, Horizontal), so the two runs are not mirror images.
        /// </summary>
        Lazy<SpreadsheetUICommand> chartPrimaryHorizontalAxisTitleCommandGroup;
        Lazy<SpreadsheetUICommand> chartPrimaryHorizontalAxisTitleNone;
        Lazy<SpreadsheetUICommand> chartPrimaryHorizontalAxisTitleBelow;

        Lazy<SpreadsheetUICommand> chartPrimaryVerticalAxisTitleCommandGroup;
        Lazy<SpreadsheetUICommand> chartPrimaryVerticalAxisTitleNone;
        Lazy<SpreadsheetUICommand> chartPrimaryVerticalAxisTitleRotated;
        Lazy<SpreadsheetUICommand> chartPrimaryVerticalAxisTitleVertical;
        Lazy<SpreadsheetUICommand> chartPrimaryVerticalAxisTitleHorizontal;

        Lazy<SpreadsheetUICommand> chartLegendCommandGroup;
        Lazy<SpreadsheetUICommand> chartLegendNone;
        Lazy<SpreadsheetUICommand> chartLegendAtRight;
        Lazy<SpreadsheetUICommand> chartLegendAtTop;
        Lazy<SpreadsheetUICommand> chartLegendAtLeft;
        Lazy<SpreadsheetUICommand> chartLegendAtBottom;
        Lazy<SpreadsheetUICommand> chartLegendOverlayAtRight;
        Lazy<SpreadsheetUICommand> chartLegendOverlayAtLeft;

        Lazy<SpreadsheetUICommand> chartDataLabelsCommandGroup;
        Lazy<SpreadsheetUICommand> chartDataLabelsNone;
        Lazy<SpreadsheetUICommand> chartDataLabelsDefault;
        Lazy<SpreadsheetUICommand> chartDataLabelsCenter;
        Lazy<SpreadsheetUICommand> chartDataLabelsInsideEnd;
        Lazy<SpreadsheetUICommand> chartDataLabelsInsideBase;
        Lazy<SpreadsheetUICommand> chartDataLabelsOutsideEnd;
        Lazy<SpreadsheetUICommand> chartDataLabelsBestFit;
        Lazy<SpreadsheetUICommand> chartDataLabelsLeft;
        Lazy<SpreadsheetUICommand> chartDataLabelsRight;
        Lazy<SpreadsheetUICommand> chartDataLabelsAbove;
        Lazy<SpreadsheetUICommand> chartDataLabelsBelow;

        Lazy<SpreadsheetUICommand> chartAxesCommandGroup;
        /// <summary>
        /// The horizontal and vertical axis groups each have nine items with matching suffixes. The
        /// hide field puts Hide before Primary (chartHidePrimaryHorizontalAxis), unlike the other
        /// eight, so a prefix search on chartPrimary misses it.
        /// </summary>
        Lazy<SpreadsheetUICommand> chartPrimaryHorizontalAxisCommandGroup;
        Lazy<SpreadsheetUICommand> chartHidePrimaryHorizontalAxis;
        Lazy<SpreadsheetUICommand> chartPrimaryHorizontalAxisLeftToRight;
        Lazy<SpreadsheetUICommand> chartPrimaryHorizontalAxisRightToLeft;
        Lazy<SpreadsheetUICommand> chartPrimaryHorizontalAxisHideLabels;
        Lazy<SpreadsheetUICommand> chartPrimaryHorizontalAxisDefault;
        Lazy<SpreadsheetUICommand> chartPrimaryHorizontalAxisScaleLogarithm;
        Lazy<SpreadsheetUICommand> chartPrimaryHorizontalAxisScaleThousands;
        Lazy<SpreadsheetUICommand> chartPrimaryHorizontalAxisScaleMillions;
        Lazy<SpreadsheetUICommand> chartPrimaryHorizontalAxisScaleBillions;

        Lazy<SpreadsheetUICommand> chartPrimaryVerticalAxisCommandGroup;
        Lazy<SpreadsheetUICommand> chartHidePrimaryVerticalAxis;
        Lazy<SpreadsheetUICommand> chartPrimaryVerticalAxisLeftToRight;
        Lazy<SpreadsheetUICommand> chartPrimaryVerticalAxisRightToLeft;
        Lazy<SpreadsheetUICommand> chartPrimaryVerticalAxisHideLabels;
        Lazy<SpreadsheetUICommand> chartPrimaryVerticalAxisDefault;
        Lazy<SpreadsheetUICommand> chartPrimaryVerticalAxisScaleLogarithm;
        Lazy<SpreadsheetUICommand> chartPrimaryVerticalAxisScaleThousands;
        Lazy<SpreadsheetUICommand> chartPrimaryVerticalAxisScaleMillions;
        Lazy<SpreadsheetUICommand> chartPrimaryVerticalAxisScaleBillions;

        Lazy<SpreadsheetUICommand> chartGridlinesCommandGroup;
        Lazy<SpreadsheetUICommand> chartPrimaryHorizontalGridlinesCommandGroup;
        Lazy<SpreadsheetUICommand> chartPrimaryHorizontalGridlinesNone;
        Lazy<SpreadsheetUICommand> chartPrimaryHorizontalGridlinesMajor;
        Lazy<SpreadsheetUICommand> chartPrimaryHorizontalGridlinesMinor;
        Lazy<SpreadsheetUICommand> chartPrimaryHorizontalGridlinesMajorAndMinor;

        Lazy<SpreadsheetUICommand> chartPrimaryVerticalGridlinesCommandGroup;
        Lazy<SpreadsheetUICommand> chartPrimaryVerticalGridlinesNone;
        Lazy<SpreadsheetUICommand> chartPrimaryVerticalGridlinesMajor;
        Lazy<SpreadsheetUICommand> chartPrimaryVerticalGridlinesMinor;
        Lazy<SpreadsheetUICommand> chartPrimaryVerticalGridlinesMajorAndMinor;

        Lazy<SpreadsheetUICommand> chartLinesCommandGroup;
        Lazy<SpreadsheetUICommand> chartLinesNone;
        Lazy<SpreadsheetUICommand> chartShowDropLines;
        Lazy<SpreadsheetUICommand> chartShowHighLowLines;
        Lazy<SpreadsheetUICommand> chartShowDropLinesAndHighLowLines;
        Lazy<SpreadsheetUICommand> chartShowSeriesLines;

        Lazy<SpreadsheetUICommand> chartUpDownBarsCommandGroup;
        Lazy<SpreadsheetUICommand> chartHideUpDownBars;
        Lazy<SpreadsheetUICommand> chartShowUpDownBars;

        Lazy<SpreadsheetUICommand> chartErrorBarsCommandGroup;
        Lazy<SpreadsheetUICommand> chartErrorBarsNone;
        Lazy<SpreadsheetUICommand> chartErrorBarsPercentage;
        Lazy<SpreadsheetUICommand> chartErrorBarsStandardError;
        Lazy<SpreadsheetUICommand> chartErrorBarsStandardDeviation;

        //Table commands
        Lazy<SpreadsheetUICommand> tableConvertToRange;
        /// <summary>
        /// tableToggleBandedColumns and tableToggleBandedRows are not adjacent. The pivot block has
        /// its own banded toggles, so table and pivot toggles never share a field.
        /// </summary>
        Lazy<SpreadsheetUICommand> tableToggleHeaderRow;
        Lazy<SpreadsheetUICommand> tableToggleTotalRow;
        Lazy<SpreadsheetUICommand> tableToggleBandedColumns;
        Lazy<SpreadsheetUICommand> tableToggleFirstColumn;
        Lazy<SpreadsheetUICommand> tableToggleLastColumn;
        Lazy<SpreadsheetUICommand> tableToggleBandedRows;
        Lazy<SpreadsheetUICommand> tableStyle;

        //PivotTable commands

        Lazy<SpreadsheetUICommand> optionsPivotTable;

        /// <summary>
        /// Some pivot fields end in PivotTable (selectFieldTypePivotTable, refreshPivotTable,
        /// movePivotTable) while others start with pivotTable, so a search needs both patterns.
        /// </summary>
        Lazy<SpreadsheetUICommand> selectFieldTypePivotTable;

        Lazy<SpreadsheetUICommand> pivotTableExpandField;
        Lazy<SpreadsheetUICommand> pivotTableCollapseField;
        Lazy<SpreadsheetUICommand> pivotTableGroupSelection;
        Lazy<SpreadsheetUICommand> pivotTableUngroup;
        Lazy<SpreadsheetUICommand> pivotTableGroupField;

        Lazy<SpreadsheetUICommand> pivotTableDataRefreshCommandGroup;
        Lazy<SpreadsheetUICommand> refreshPivotTable;
        Lazy<SpreadsheetUICommand> refreshAllPivotTable;
        Lazy<SpreadsheetUICommand> changeDataSourcePivotTable;

        /// <summary>
        /// pivotTableActionsClearGroup and pivotTableActionsSelectGroup end in Group, not
        /// CommandGroup, as do the calculation and layout group fields below; a search for
        /// CommandGroup misses them, though pivotTableDataRefreshCommandGroup uses the longer
        /// suffix.
        /// </summary>
        Lazy<SpreadsheetUICommand> pivotTableActionsClearGroup;
        Lazy<SpreadsheetUICommand> clearAllPivotTable;
        Lazy<SpreadsheetUICommand> clearFiltersPivotTable;

        Lazy<SpreadsheetUICommand> pivotTableActionsSelectGroup;
        Lazy<SpreadsheetUICommand> selectValuesPivotTable;
        Lazy<SpreadsheetUICommand> selectLabelsPivotTable;
        Lazy<SpreadsheetUICommand> selectEntirePivotTable;

        Lazy<SpreadsheetUICommand> movePivotTable;

        Lazy<SpreadsheetUICommand> pivotTableCalculationFieldsItemsSetsGroup;
        Lazy<SpreadsheetUICommand> pivotTableCalculatedField;
        Lazy<SpreadsheetUICommand> pivotTableCalculatedItem;
        Lazy<SpreadsheetUICommand> pivotTableCalculatedItemSolveOrder;
        Lazy<SpreadsheetUICommand> pivotTableListFormulas;

        Lazy<SpreadsheetUICommand> fieldListPanelPivotTable;

        Lazy<SpreadsheetUICommand> showPivotTableExpandCollapseButtons;

        Lazy<SpreadsheetUICommand> showPivotTableFieldHeaders;

        Lazy<SpreadsheetUICommand> pivotTableLayoutSubtotalsGroup;
        Lazy<SpreadsheetUICommand> pivotTableDoNotShowSubtotals;
        Lazy<SpreadsheetUICommand> pivotTableShowAllSubtotalsAtBottom;
        Lazy<SpreadsheetUICommand> pivotTableShowAllSubtotalsAtTop;

        Lazy<SpreadsheetUICommand> pivotTableLayoutGrandTotalsGroup;
        Lazy<SpreadsheetUICommand> pivotTableGrandTotalsOffRowsColumns;
        Lazy<SpreadsheetUICommand> pivotTableGrandTotalsOnRowsColumns;
        Lazy<SpreadsheetUICommand> pivotTableGrandTotalsOnRowsOnly;
        Lazy<SpreadsheetUICommand> pivotTableGrandTotalsOnColumnsOnly;

        Lazy<SpreadsheetUICommand> pivotTableLayoutReportLayoutGroup;
        Lazy<SpreadsheetUICommand> pivotTableShowCompactForm;
        Lazy<SpreadsheetUICommand> pivotTableShowOutlineForm;
        Lazy<SpreadsheetUICommand> pivotTableShowTabularForm;
        Lazy<SpreadsheetUICommand> pivotTableRepeatAllItemLabels;
        Lazy<SpreadsheetUICommand> pivotTableDoNotRepeatItemLabels;

        Lazy<SpreadsheetUICommand> pivotTableLayoutBlankRowsGroup;
        Lazy<SpreadsheetUICommand> pivotTableInsertBlankLineEachItem;
        Lazy<SpreadsheetUICommand> pivotTableRemoveBlankLineEachItem;


        /// <summary>
        /// These toggles and pivotTableStyle follow the layout groups without a group field of
        /// their own and are the last fields of the class.
        /// </summary>
        Lazy<SpreadsheetUICommand> pivotTableToggleRowHeaders;
        Lazy<SpreadsheetUICommand> pivotTableToggleColumnHeaders;
        Lazy<SpreadsheetUICommand> pivotTableToggleBandedRows;
        Lazy<SpreadsheetUICommand> pivotTableToggleBandedColumns;
        Lazy<SpreadsheetUICommand> pivotTableStyle;
    }

    #endregion
}
