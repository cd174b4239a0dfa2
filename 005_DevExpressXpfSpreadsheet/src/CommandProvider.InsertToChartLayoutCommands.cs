/*
 * Gathers the spreadsheet's commands for chart insertion, page layout, formula functions, defined
 * names, calculation, data tools and outlines, comments and protection, zoom and frozen panes, and
 * chart layout, and exposes each as a read-only ICommand property on the CommandProvider view
 * model. Every getter does one thing: it returns the Value of the field whose name is the property
 * name with a lowercase first letter. This part of the class therefore holds no logic and keeps no
 * state beyond those fields, and no call order is needed here. Properties ending in CommandGroup
 * appear next to the individual commands whose names they share.
 */
#region Using Directives
using System;
using System.Windows.Input;
using DevExpress.Mvvm.UI;
using DevExpress.Xpf.Ribbon;
using DevExpress.Spreadsheet;
using DevExpress.Xpf.Spreadsheet;
#endregion

namespace DevExpress.Xpf.Spreadsheet
{
    public partial class CommandProvider : DevExpress.Mvvm.ViewModelBase, IDisposable
    {
        #region CommandProperties
        #region InsertChartColumn3D
        /// <summary>
        /// All properties below share one shape: a getter-only ICommand that returns .Value of the
        /// matching lowercase-initial field. For example, InsertChartColumnClustered3D reads
        /// insertChartColumnClustered3D. Only this getter ties the two names together, so adding or
        /// renaming a command means changing the property and its field together.
        /// </summary>
        public ICommand InsertChartColumnClustered3D
        {
            // The getter adds no null check, caching or fallback of its own. Whatever the field's
            // Value yields, or throws, reaches the caller unchanged on each read.
            get { return insertChartColumnClustered3D.Value; }
        }
        /// <summary>
        /// A WPF binding that names this property resolves it by reflection at run time. Renaming
        /// the property is therefore not caught by the compiler in binding paths written as
        /// strings.
        /// </summary>
        public ICommand InsertChartColumnStacked3D
        {
            get { return insertChartColumnStacked3D.Value; }
        }
        public ICommand InsertChartColumnPercentStacked3D
        {
            get { return insertChartColumnPercentStacked3D.Value; }
        }
        /// <summary>
        /// Unlike the cylinder, cone and pyramid regions below, the column region has no
        /// CommandGroup property. Its clustered, stacked, percent-stacked and plain-named commands
        /// are four standalone properties.
        /// </summary>
        public ICommand InsertChartColumn3D
        {
            get { return insertChartColumn3D.Value; }
        }
        #endregion
        #region InsertChartCylinder
        /// <summary>
        /// From here the cylinder, cone and pyramid regions share one layout. Each has a
        /// CommandGroup property followed by Clustered, Stacked, PercentStacked and a plain-named
        /// member, giving five properties per shape.
        /// </summary>
        public ICommand InsertChartCylinderCommandGroup
        {
            get { return insertChartCylinderCommandGroup.Value; }
        }
        public ICommand InsertChartCylinderClustered
        {
            get { return insertChartCylinderClustered.Value; }
        }
        public ICommand InsertChartCylinderStacked
        {
            get { return insertChartCylinderStacked.Value; }
        }
        public ICommand InsertChartCylinderPercentStacked
        {
            get { return insertChartCylinderPercentStacked.Value; }
        }
        /// <summary>
        /// The plain-named member stands beside the three stacking variants and is not an alias for
        /// any of them. It reads its own field, insertChartCylinder, so the cylinder set exposes
        /// four separate commands plus the group.
        /// </summary>
        public ICommand InsertChartCylinder
        {
            get { return insertChartCylinder.Value; }
        }
        #endregion
        #region InsertChartCone
        public ICommand InsertChartConeCommandGroup
        {
            get { return insertChartConeCommandGroup.Value; }
        }
        public ICommand InsertChartConeClustered
        {
            get { return insertChartConeClustered.Value; }
        }
        public ICommand InsertChartConeStacked
        {
            get { return insertChartConeStacked.Value; }
        }
        public ICommand InsertChartConePercentStacked
        {
            get { return insertChartConePercentStacked.Value; }
        }
        public ICommand InsertChartCone
        {
            get { return insertChartCone.Value; }
        }
        #endregion
        #region InsertChartPyramid
        public ICommand InsertChartPyramidCommandGroup
        {
            get { return insertChartPyramidCommandGroup.Value; }
        }
        public ICommand InsertChartPyramidClustered
        {
            get { return insertChartPyramidClustered.Value; }
        }
        public ICommand InsertChartPyramidStacked
        {
            get { return insertChartPyramidStacked.Value; }
        }
        public ICommand InsertChartPyramidPercentStacked
        {
            get { return insertChartPyramidPercentStacked.Value; }
        }
        public ICommand InsertChartPyramid
        {
            get { return insertChartPyramid.Value; }
        }
        #endregion
        #region InsertChartLine
        /// <summary>
        /// The line family has an overall group plus two subset groups named for 2-D and 3-D. The
        /// six 2-D variants listed after the 2-D group are plain, stacked and percent stacked, each
        /// with and without markers.
        /// </summary>
        public ICommand InsertChartLineCommandGroup
        {
            get { return insertChartLineCommandGroup.Value; }
        }
        public ICommand InsertChartLine2DCommandGroup
        {
            get { return insertChartLine2DCommandGroup.Value; }
        }
        public ICommand InsertChartLine
        {
            get { return insertChartLine.Value; }
        }
        public ICommand InsertChartStackedLine
        {
            get { return insertChartStackedLine.Value; }
        }
        public ICommand InsertChartPercentStackedLine
        {
            get { return insertChartPercentStackedLine.Value; }
        }
        public ICommand InsertChartLineWithMarkers
        {
            get { return insertChartLineWithMarkers.Value; }
        }
        public ICommand InsertChartStackedLineWithMarkers
        {
            get { return insertChartStackedLineWithMarkers.Value; }
        }
        public ICommand InsertChartPercentStackedLineWithMarkers
        {
            get { return insertChartPercentStackedLineWithMarkers.Value; }
        }
        /// <summary>
        /// The 3-D line subset has a single member, InsertChartLine3D. The last two properties of
        /// the line region are that group and its one command.
        /// </summary>
        public ICommand InsertChartLine3DCommandGroup
        {
            get { return insertChartLine3DCommandGroup.Value; }
        }
        public ICommand InsertChartLine3D
        {
            get { return insertChartLine3D.Value; }
        }
        #endregion
        #region InsertChartPie
        /// <summary>
        /// Pie follows the line layout: an overall group, then a 2-D group and a 3-D group, each
        /// followed by a plain and an exploded member, giving seven properties.
        /// </summary>
        public ICommand InsertChartPieCommandGroup
        {
            get { return insertChartPieCommandGroup.Value; }
        }
        public ICommand InsertChartPie2DCommandGroup
        {
            get { return insertChartPie2DCommandGroup.Value; }
        }
        public ICommand InsertChartPie2D
        {
            get { return insertChartPie2D.Value; }
        }
        public ICommand InsertChartPieExploded2D
        {
            get { return insertChartPieExploded2D.Value; }
        }
        public ICommand InsertChartPie3DCommandGroup
        {
            get { return insertChartPie3DCommandGroup.Value; }
        }
        public ICommand InsertChartPie3D
        {
            get { return insertChartPie3D.Value; }
        }
        public ICommand InsertChartPieExploded3D
        {
            get { return insertChartPieExploded3D.Value; }
        }
        #endregion
        #region InsertChartDoughnut
        /// <summary>
        /// Doughnut has only a 2-D group, with plain and exploded members, and no overall doughnut
        /// group in this region.
        /// </summary>
        public ICommand InsertChartDoughnut2DCommandGroup
        {
            get { return insertChartDoughnut2DCommandGroup.Value; }
        }
        public ICommand InsertChartDoughnut2D
        {
            get { return insertChartDoughnut2D.Value; }
        }
        public ICommand InsertChartDoughnutExploded2D
        {
            get { return insertChartDoughnutExploded2D.Value; }
        }
        #endregion
        #region InsertChartBar
        /// <summary>
        /// The bar region holds six group properties: the overall bar group, the 2-D and 3-D bar
        /// groups, and one each for horizontal cylinder, cone and pyramid. Each of the five subset
        /// groups is followed by clustered, stacked and percent-stacked members, so the region has
        /// 21 properties.
        /// </summary>
        public ICommand InsertChartBarCommandGroup
        {
            get { return insertChartBarCommandGroup.Value; }
        }
        public ICommand InsertChartBar2DCommandGroup
        {
            get { return insertChartBar2DCommandGroup.Value; }
        }
        public ICommand InsertChartBarClustered2D
        {
            get { return insertChartBarClustered2D.Value; }
        }
        public ICommand InsertChartBarStacked2D
        {
            get { return insertChartBarStacked2D.Value; }
        }
        public ICommand InsertChartBarPercentStacked2D
        {
            get { return insertChartBarPercentStacked2D.Value; }
        }
        public ICommand InsertChartBar3DCommandGroup
        {
            get { return insertChartBar3DCommandGroup.Value; }
        }
        public ICommand InsertChartBarClustered3D
        {
            get { return insertChartBarClustered3D.Value; }
        }
        public ICommand InsertChartBarStacked3D
        {
            get { return insertChartBarStacked3D.Value; }
        }
        public ICommand InsertChartBarPercentStacked3D
        {
            get { return insertChartBarPercentStacked3D.Value; }
        }
        /// <summary>
        /// The horizontal shapes have no plain-named member, unlike the vertical cylinder, cone and
        /// pyramid regions above. Each horizontal set is a group plus exactly three stacking
        /// variants.
        /// </summary>
        public ICommand InsertChartHorizontalCylinderCommandGroup
        {
            get { return insertChartHorizontalCylinderCommandGroup.Value; }
        }
        public ICommand InsertChartHorizontalCylinderClustered
        {
            get { return insertChartHorizontalCylinderClustered.Value; }
        }
        public ICommand InsertChartHorizontalCylinderStacked
        {
            get { return insertChartHorizontalCylinderStacked.Value; }
        }
        public ICommand InsertChartHorizontalCylinderPercentStacked
        {
            get { return insertChartHorizontalCylinderPercentStacked.Value; }
        }
        public ICommand InsertChartHorizontalConeCommandGroup
        {
            get { return insertChartHorizontalConeCommandGroup.Value; }
        }
        public ICommand InsertChartHorizontalConeClustered
        {
            get { return insertChartHorizontalConeClustered.Value; }
        }
        public ICommand InsertChartHorizontalConeStacked
        {
            get { return insertChartHorizontalConeStacked.Value; }
        }
        public ICommand InsertChartHorizontalConePercentStacked
        {
            get { return insertChartHorizontalConePercentStacked.Value; }
        }
        public ICommand InsertChartHorizontalPyramidCommandGroup
        {
            get { return insertChartHorizontalPyramidCommandGroup.Value; }
        }
        public ICommand InsertChartHorizontalPyramidClustered
        {
            get { return insertChartHorizontalPyramidClustered.Value; }
        }
        public ICommand InsertChartHorizontalPyramidStacked
        {
            get { return insertChartHorizontalPyramidStacked.Value; }
        }
        public ICommand InsertChartHorizontalPyramidPercentStacked
        {
            get { return insertChartHorizontalPyramidPercentStacked.Value; }
        }
        #endregion
        #region InsertChartArea
        /// <summary>
        /// Area mirrors the line and pie layout, with an overall group and 2-D and 3-D groups. Both
        /// subsets carry plain, stacked and percent-stacked members, giving nine properties in the
        /// region.
        /// </summary>
        public ICommand InsertChartAreaCommandGroup
        {
            get { return insertChartAreaCommandGroup.Value; }
        }
        public ICommand InsertChartArea2DCommandGroup
        {
            get { return insertChartArea2DCommandGroup.Value; }
        }
        public ICommand InsertChartArea
        {
            get { return insertChartArea.Value; }
        }
        public ICommand InsertChartStackedArea
        {
            get { return insertChartStackedArea.Value; }
        }
        public ICommand InsertChartPercentStackedArea
        {
            get { return insertChartPercentStackedArea.Value; }
        }
        public ICommand InsertChartArea3DCommandGroup
        {
            get { return insertChartArea3DCommandGroup.Value; }
        }
        public ICommand InsertChartArea3D
        {
            get { return insertChartArea3D.Value; }
        }
        public ICommand InsertChartStackedArea3D
        {
            get { return insertChartStackedArea3D.Value; }
        }
        public ICommand InsertChartPercentStackedArea3D
        {
            get { return insertChartPercentStackedArea3D.Value; }
        }
        #endregion
        #region InsertChartScatter
        /// <summary>
        /// Scatter has a single group and five members built from markers, straight lines and
        /// smooth lines, with no 2-D or 3-D subset groups.
        /// </summary>
        public ICommand InsertChartScatterCommandGroup
        {
            get { return insertChartScatterCommandGroup.Value; }
        }
        public ICommand InsertChartScatterMarkers
        {
            get { return insertChartScatterMarkers.Value; }
        }
        public ICommand InsertChartScatterSmoothLinesAndMarkers
        {
            get { return insertChartScatterSmoothLinesAndMarkers.Value; }
        }
        public ICommand InsertChartScatterSmoothLines
        {
            get { return insertChartScatterSmoothLines.Value; }
        }
        public ICommand InsertChartScatterLinesAndMarkers
        {
            get { return insertChartScatterLinesAndMarkers.Value; }
        }
        public ICommand InsertChartScatterLines
        {
            get { return insertChartScatterLines.Value; }
        }
        #endregion
        #region InsertChartBubble
        /// <summary>
        /// Bubble keeps its 3-D variant as a sibling of the plain bubble command under one group,
        /// rather than under a separate 3-D group as line, pie, bar and area do.
        /// </summary>
        public ICommand InsertChartBubbleCommandGroup
        {
            get { return insertChartBubbleCommandGroup.Value; }
        }
        public ICommand InsertChartBubble
        {
            get { return insertChartBubble.Value; }
        }
        public ICommand InsertChartBubble3D
        {
            get { return insertChartBubble3D.Value; }
        }
        #endregion
        #region InsertChartOther
        /// <summary>
        /// The other-charts region places a stock group with four members and a radar group with
        /// three beside InsertChartOtherCommandGroup. The link between a group and its members is
        /// shown by the names only. None of these getters connects one property to another, so any
        /// nesting comes from the objects the fields hold.
        /// </summary>
        public ICommand InsertChartOtherCommandGroup
        {
            get { return insertChartOtherCommandGroup.Value; }
        }
        public ICommand InsertChartStockCommandGroup
        {
            get { return insertChartStockCommandGroup.Value; }
        }
        /// <summary>
        /// The four stock variants differ in whether volume, open, or both appear alongside high,
        /// low and close. Each name lists its series in the order volume, open, high, low, close.
        /// </summary>
        public ICommand InsertChartStockHighLowClose
        {
            get { return insertChartStockHighLowClose.Value; }
        }
        public ICommand InsertChartStockOpenHighLowClose
        {
            get { return insertChartStockOpenHighLowClose.Value; }
        }
        public ICommand InsertChartStockVolumeHighLowClose
        {
            get { return insertChartStockVolumeHighLowClose.Value; }
        }
        public ICommand InsertChartStockVolumeOpenHighLowClose
        {
            get { return insertChartStockVolumeOpenHighLowClose.Value; }
        }
        public ICommand InsertChartRadarCommandGroup
        {
            get { return insertChartRadarCommandGroup.Value; }
        }
        public ICommand InsertChartRadar
        {
            get { return insertChartRadar.Value; }
        }
        public ICommand InsertChartRadarWithMarkers
        {
            get { return insertChartRadarWithMarkers.Value; }
        }
        public ICommand InsertChartRadarFilled
        {
            get { return insertChartRadarFilled.Value; }
        }
        #endregion
        #region InsertPicture
        /// <summary>
        /// Picture, hyperlink and symbol commands are single entries with no CommandGroup property,
        /// so a view binds each one directly.
        /// </summary>
        public ICommand InsertPicture
        {
            get { return insertPicture.Value; }
        }
        #endregion
        #region InsertLinks
        public ICommand InsertHyperlink
        {
            get { return insertHyperlink.Value; }
        }
        /// <summary>
        /// InsertSymbol sits in the InsertLinks region next to InsertHyperlink. Regions are only
        /// editor folding labels and do not change the compiled class, so moving a property between
        /// regions has no effect.
        /// </summary>
        public ICommand InsertSymbol
        {
            get { return insertSymbol.Value; }
        }
        #endregion
        #region PageLayout
        #region PageLayoutMargins
        /// <summary>
        /// Margins expose three preset commands and PageLayoutCustomMargins under one group. Each
        /// entry is its own property reading its own field.
        /// </summary>
        public ICommand PageLayoutMarginsCommandGroup
        {
            get { return pageLayoutMarginsCommandGroup.Value; }
        }
        public ICommand PageLayoutNormalMargins
        {
            get { return pageLayoutNormalMargins.Value; }
        }
        public ICommand PageLayoutWideMargins
        {
            get { return pageLayoutWideMargins.Value; }
        }
        public ICommand PageLayoutNarrowMargins
        {
            get { return pageLayoutNarrowMargins.Value; }
        }
        public ICommand PageLayoutCustomMargins
        {
            get { return pageLayoutCustomMargins.Value; }
        }
        #endregion
        /// <summary>
        /// Orientation has a group with exactly two members, portrait and landscape. It sits
        /// directly in the page layout region rather than in a nested one.
        /// </summary>
        public ICommand PageLayoutOrientationCommandGroup
        {
            get { return pageLayoutOrientationCommandGroup.Value; }
        }
        public ICommand PageLayoutPortraitOrientation
        {
            get { return pageLayoutPortraitOrientation.Value; }
        }
        public ICommand PageLayoutLandscapeOrientation
        {
            get { return pageLayoutLandscapeOrientation.Value; }
        }
        /// <summary>
        /// The paper-kind group has one individual command here, PageLayoutMorePaperSizes.
        /// </summary>
        public ICommand PageLayoutPaperKindCommandGroup
        {
            get { return pageLayoutPaperKindCommandGroup.Value; }
        }
        public ICommand PageLayoutMorePaperSizes
        {
            get { return pageLayoutMorePaperSizes.Value; }
        }
        #region PageLayoutPrintArea
        /// <summary>
        /// Setting, clearing and adding to the print area are three separate commands under one
        /// group, each backed by its own field.
        /// </summary>
        public ICommand PageLayoutPrintAreaCommandGroup
        {
            get { return pageLayoutPrintAreaCommandGroup.Value; }
        }
        public ICommand PageLayoutSetPrintArea
        {
            get { return pageLayoutSetPrintArea.Value; }
        }
        public ICommand PageLayoutClearPrintArea
        {
            get { return pageLayoutClearPrintArea.Value; }
        }
        public ICommand PageLayoutAddPrintArea
        {
            get { return pageLayoutAddPrintArea.Value; }
        }
        #endregion
        #region PageLayoutSheetOptions
        /// <summary>
        /// Sheet options are five standalone properties. Showing gridlines or headings on screen
        /// and printing them are separate commands, so each of the four can be bound on its own.
        /// </summary>
        public ICommand PageLayoutPrintTitles
        {
            get { return pageLayoutPrintTitles.Value; }
        }
        public ICommand PageLayoutShowGridlines
        {
            get { return pageLayoutShowGridlines.Value; }
        }
        public ICommand PageLayoutShowHeadings
        {
            get { return pageLayoutShowHeadings.Value; }
        }
        public ICommand PageLayoutPrintGridlines
        {
            get { return pageLayoutPrintGridlines.Value; }
        }
        public ICommand PageLayoutPrintHeadings
        {
            get { return pageLayoutPrintHeadings.Value; }
        }
        #endregion
        #region PageLayoutArrange
        /// <summary>
        /// Arrange pairs each direction with its own group. BringForwardCommandGroup is followed by
        /// BringForward and BringToFront, and SendBackwardCommandGroup by SendBackward and
        /// SendToBack, so the one-step move and the move to the end share a group.
        /// </summary>
        public ICommand BringForwardCommandGroup
        {
            get { return bringForwardCommandGroup.Value; }
        }
        public ICommand BringForward
        {
            get { return bringForward.Value; }
        }
        public ICommand BringToFront
        {
            get { return bringToFront.Value; }
        }
        public ICommand SendBackwardCommandGroup
        {
            get { return sendBackwardCommandGroup.Value; }
        }
        public ICommand SendBackward
        {
            get { return sendBackward.Value; }
        }
        public ICommand SendToBack
        {
            get { return sendToBack.Value; }
        }
        #endregion
        #endregion PageLayout 
        #region Functions
        /// <summary>
        /// Function categories appear only as 13 CommandGroup properties, from AutoSum to Web. This
        /// region exposes no command for any single function.
        /// </summary>
        public ICommand FunctionsAutoSumCommandGroup
        {
            get { return functionsAutoSumCommandGroup.Value; }
        }
        public ICommand FunctionsFinancialCommandGroup
        {
            get { return functionsFinancialCommandGroup.Value; }
        }
        public ICommand FunctionsLogicalCommandGroup
        {
            get { return functionsLogicalCommandGroup.Value; }
        }
        public ICommand FunctionsTextCommandGroup
        {
            get { return functionsTextCommandGroup.Value; }
        }
        public ICommand FunctionsDateAndTimeCommandGroup
        {
            get { return functionsDateAndTimeCommandGroup.Value; }
        }
        public ICommand FunctionsLookupAndReferenceCommandGroup
        {
            get { return functionsLookupAndReferenceCommandGroup.Value; }
        }
        public ICommand FunctionsMathAndTrigonometryCommandGroup
        {
            get { return functionsMathAndTrigonometryCommandGroup.Value; }
        }
        /// <summary>
        /// FunctionsMoreCommandGroup is its own group beside the statistical, engineering,
        /// information, compatibility and web groups, and reads its own field like the rest.
        /// </summary>
        public ICommand FunctionsMoreCommandGroup
        {
            get { return functionsMoreCommandGroup.Value; }
        }
        public ICommand FunctionsStatisticalCommandGroup
        {
            get { return functionsStatisticalCommandGroup.Value; }
        }
        public ICommand FunctionsEngineeringCommandGroup
        {
            get { return functionsEngineeringCommandGroup.Value; }
        }
        public ICommand FunctionsInformationCommandGroup
        {
            get { return functionsInformationCommandGroup.Value; }
        }
        public ICommand FunctionsCompatibilityCommandGroup
        {
            get { return functionsCompatibilityCommandGroup.Value; }
        }
        public ICommand FunctionsWebCommandGroup
        {
            get { return functionsWebCommandGroup.Value; }
        }
        #endregion
        #region FormulasDefinedNames
        /// <summary>
        /// Defined-name commands mix a standalone manager command, a standalone define command, an
        /// insert group and a create-from-selection command.
        /// </summary>
        public ICommand ShowNameManager
        {
            get { return showNameManager.Value; }
        }
        /// <summary>
        /// DefineNameCommand is the only property in this region whose name ends in Command. Its
        /// field, defineNameCommand, follows the same lowercase rule, so a rename must keep the
        /// suffix on both names or neither.
        /// </summary>
        public ICommand DefineNameCommand
        {
            get { return defineNameCommand.Value; }
        }
        public ICommand InsertDefinedNameCommandGroup
        {
            get { return insertDefinedNameCommandGroup.Value; }
        }
        public ICommand CreateDefinedNamesFromSelection
        {
            get { return createDefinedNamesFromSelection.Value; }
        }
        #endregion
        #region FormulasFormulaAuditing
        /// <summary>
        /// ShowFormulas is the only formula-auditing command exposed in this region.
        /// </summary>
        public ICommand ShowFormulas
        {
            get { return showFormulas.Value; }
        }
        #endregion
        #region FormulasCalculation
        /// <summary>
        /// The calculation-options group is followed by the automatic and manual mode commands.
        /// CalculateNow and CalculateSheet come after them as their own properties.
        /// </summary>
        public ICommand CalculationOptionsCommandGroup
        {
            get { return calculationOptionsCommandGroup.Value; }
        }
        public ICommand CalculationModeAutomatic
        {
            get { return calculationModeAutomatic.Value; }
        }
        public ICommand CalculationModeManual
        {
            get { return calculationModeManual.Value; }
        }
        public ICommand CalculateNow
        {
            get { return calculateNow.Value; }
        }
        public ICommand CalculateSheet
        {
            get { return calculateSheet.Value; }
        }
        #endregion FormulasCalculation
        #region Data
        #region DataDataTools
        /// <summary>
        /// The data validation group is followed by three members: the validation command itself,
        /// circling invalid data, and clearing those circles.
        /// </summary>
        public ICommand DataValidationCommandGroup
        {
            get { return dataValidationCommandGroup.Value; }
        }
        public ICommand DataValidation
        {
            get { return dataValidation.Value; }
        }
        public ICommand DataCircleValidationInvalidData
        {
            get { return dataCircleValidationInvalidData.Value; }
        }
        public ICommand DataClearValidationCircles
        {
            get { return dataClearValidationCircles.Value; }
        }
        #endregion
        #region DataOutline
        /// <summary>
        /// Outline splits into a group command group and an ungroup command group, each followed by
        /// two members. Subtotal, show detail and hide detail follow as standalone commands.
        /// </summary>
        public ICommand DataOutlineGroupCommandGroup
        {
            get { return dataOutlineGroupCommandGroup.Value; }
        }
        public ICommand DataGroupOutline
        {
            get { return dataGroupOutline.Value; }
        }
        public ICommand DataAutoOutline
        {
            get { return dataAutoOutline.Value; }
        }
        public ICommand DataOutlineUngroupCommandGroup
        {
            get { return dataOutlineUngroupCommandGroup.Value; }
        }
        public ICommand DataUngroupOutline
        {
            get { return dataUngroupOutline.Value; }
        }
        public ICommand DataClearOutline
        {
            get { return dataClearOutline.Value; }
        }
        public ICommand DataSubtotal
        {
            get { return dataSubtotal.Value; }
        }
        public ICommand DataShowDetail
        {
            get { return dataShowDetail.Value; }
        }
        public ICommand DataHideDetail
        {
            get { return dataHideDetail.Value; }
        }
        #endregion
        #endregion Data
        #region Review
        #region ReviewComments
        /// <summary>
        /// The four comment commands (insert, edit, delete, show or hide) are standalone properties
        /// with no group.
        /// </summary>
        public ICommand InsertComment
        {
            get { return insertComment.Value; }
        }
        public ICommand EditComment
        {
            get { return editComment.Value; }
        }
        public ICommand DeleteComment
        {
            get { return deleteComment.Value; }
        }
        public ICommand ShowHideComment
        {
            get { return showHideComment.Value; }
        }
        #endregion ReviewComments
        #region ReviewChanges
        /// <summary>
        /// Workbook protection has separate protect and unprotect commands rather than one toggle
        /// property. The protected-range manager is a standalone command as well.
        /// </summary>
        public ICommand UnprotectSheet
        {
            get { return unprotectSheet.Value; }
        }
        public ICommand ProtectWorkbook
        {
            get { return protectWorkbook.Value; }
        }
        public ICommand UnprotectWorkbook
        {
            get { return unprotectWorkbook.Value; }
        }
        public ICommand ShowProtectedRangeManager
        {
            get { return showProtectedRangeManager.Value; }
        }
        #endregion ReviewChanges
        #endregion Review
        #region View
        #region ViewZoom
        /// <summary>
        /// Zoom, zoom out, zoom in and 100-percent zoom are four standalone properties with no
        /// CommandGroup.
        /// </summary>
        public ICommand Zoom
        {
            get { return zoom.Value; }
        }
        public ICommand ZoomOut
        {
            get { return zoomOut.Value; }
        }
        public ICommand ZoomIn
        {
            get { return zoomIn.Value; }
        }
        public ICommand Zoom100Percent
        {
            get { return zoom100Percent.Value; }
        }
        #endregion ViewZoom
        #region ViewWindow
        #region ViewWindows
        /// <summary>
        /// The freeze-panes group is followed by four members: freeze panes, unfreeze panes, freeze
        /// top row and freeze first column.
        /// </summary>
        public ICommand FreezePanesCommandGroup
        {
            get { return freezePanesCommandGroup.Value; }
        }
        public ICommand FreezePanes
        {
            get { return freezePanes.Value; }
        }
        public ICommand UnfreezePanes
        {
            get { return unfreezePanes.Value; }
        }
        public ICommand FreezeTopRow
        {
            get { return freezeTopRow.Value; }
        }
        public ICommand FreezeFirstColumn
        {
            get { return freezeFirstColumn.Value; }
        }
        #endregion ViewWindows
        #endregion ViewWindow
        #endregion View
        #region Chart
        /// <summary>
        /// Six chart tools follow as standalone properties: change type, switch row and column,
        /// select data, layout, style and move.
        /// </summary>
        public ICommand ChartChangeType
        {
            get { return chartChangeType.Value; }
        }
        public ICommand ChartSwitchRowColumn
        {
            get { return chartSwitchRowColumn.Value; }
        }
        public ICommand ChartSelectData
        {
            get { return chartSelectData.Value; }
        }
        public ICommand ModifyChartLayout
        {
            get { return modifyChartLayout.Value; }
        }
        public ICommand ModifyChartStyle
        {
            get { return modifyChartStyle.Value; }
        }
        public ICommand MoveChart
        {
            get { return moveChart.Value; }
        }
        #region Chart_Labels
        #region ChartTitle
        /// <summary>
        /// The chart title group has three members: none, centered overlay and above.
        /// </summary>
        public ICommand ChartTitleCommandGroup
        {
            get { return chartTitleCommandGroup.Value; }
        }
        public ICommand ChartTitleNone
        {
            get { return chartTitleNone.Value; }
        }
        public ICommand ChartTitleCenteredOverlay
        {
            get { return chartTitleCenteredOverlay.Value; }
        }
        public ICommand ChartTitleAbove
        {
            get { return chartTitleAbove.Value; }
        }
        #endregion
        #region ChartAxisTitles
        /// <summary>
        /// Axis titles are nested two levels by name: an outer group, then one group per primary
        /// axis. The horizontal axis title offers none and below, and the vertical one offers none
        /// plus rotated, vertical and horizontal.
        /// </summary>
        public ICommand ChartAxisTitlesCommandGroup
        {
            get { return chartAxisTitlesCommandGroup.Value; }
        }
        public ICommand ChartPrimaryHorizontalAxisTitleCommandGroup
        {
            get { return chartPrimaryHorizontalAxisTitleCommandGroup.Value; }
        }
        public ICommand ChartPrimaryHorizontalAxisTitleNone
        {
            get { return chartPrimaryHorizontalAxisTitleNone.Value; }
        }
        public ICommand ChartPrimaryHorizontalAxisTitleBelow
        {
            get { return chartPrimaryHorizontalAxisTitleBelow.Value; }
        }
        public ICommand ChartPrimaryVerticalAxisTitleCommandGroup
        {
            get { return chartPrimaryVerticalAxisTitleCommandGroup.Value; }
        }
        public ICommand ChartPrimaryVerticalAxisTitleNone
        {
            get { return chartPrimaryVerticalAxisTitleNone.Value; }
        }
        public ICommand ChartPrimaryVerticalAxisTitleRotated
        {
            get { return chartPrimaryVerticalAxisTitleRotated.Value; }
        }
        public ICommand ChartPrimaryVerticalAxisTitleVertical
        {
            get { return chartPrimaryVerticalAxisTitleVertical.Value; }
        }
        public ICommand ChartPrimaryVerticalAxisTitleHorizontal
        {
            get { return chartPrimaryVerticalAxisTitleHorizontal.Value; }
        }
        #endregion
        #region ChartLegend
        /// <summary>
        /// The legend group has seven members: none, four plain positions (right, top, left,
        /// bottom) and two overlay positions (right and left).
        /// </summary>
        public ICommand ChartLegendCommandGroup
        {
            get { return chartLegendCommandGroup.Value; }
        }
        public ICommand ChartLegendNone
        {
            get { return chartLegendNone.Value; }
        }
        public ICommand ChartLegendAtRight
        {
            get { return chartLegendAtRight.Value; }
        }
        public ICommand ChartLegendAtTop
        {
            get { return chartLegendAtTop.Value; }
        }
        public ICommand ChartLegendAtLeft
        {
            get { return chartLegendAtLeft.Value; }
        }
        public ICommand ChartLegendAtBottom
        {
            get { return chartLegendAtBottom.Value; }
        }
        public ICommand ChartLegendOverlayAtRight
        {
            get { return chartLegendOverlayAtRight.Value; }
        }
        public ICommand ChartLegendOverlayAtLeft
        {
            get { return chartLegendOverlayAtLeft.Value; }
        }
        #endregion
        #region ChartDataLabels
        /// <summary>
        /// The data-labels group lists eleven members: none, default, center, three inside or
        /// outside placements, best fit, and left, right, above and below.
        /// </summary>
        public ICommand ChartDataLabelsCommandGroup
        {
            get { return chartDataLabelsCommandGroup.Value; }
        }
        public ICommand ChartDataLabelsNone
        {
            get { return chartDataLabelsNone.Value; }
        }
        public ICommand ChartDataLabelsDefault
        {
            get { return chartDataLabelsDefault.Value; }
        }
        public ICommand ChartDataLabelsCenter
        {
            get { return chartDataLabelsCenter.Value; }
        }
        public ICommand ChartDataLabelsInsideEnd
        {
            get { return chartDataLabelsInsideEnd.Value; }
        }
        public ICommand ChartDataLabelsInsideBase
        {
            get { return chartDataLabelsInsideBase.Value; }
        }
        public ICommand ChartDataLabelsOutsideEnd
        {
            get { return chartDataLabelsOutsideEnd.Value; }
        }
        public ICommand ChartDataLabelsBestFit
        {
            get { return chartDataLabelsBestFit.Value; }
        }
        public ICommand ChartDataLabelsLeft
        {
            get { return chartDataLabelsLeft.Value; }
        }
        public ICommand ChartDataLabelsRight
        {
            get { return chartDataLabelsRight.Value; }
        }
        public ICommand ChartDataLabelsAbove
        {
            get { return chartDataLabelsAbove.Value; }
        }
        public ICommand ChartDataLabelsBelow
        {
            get { return chartDataLabelsBelow.Value; }
        }
        #endregion
        #endregion
        #region Chart_Axes
        /// <summary>
        /// The axes region has an outer group and one group per primary axis. The horizontal axis
        /// group carries nine members, and the vertical axis group carries three.
        /// </summary>
        public ICommand ChartAxesCommandGroup
        {
            get { return chartAxesCommandGroup.Value; }
        }
        public ICommand ChartPrimaryHorizontalAxisCommandGroup
        {
            get { return chartPrimaryHorizontalAxisCommandGroup.Value; }
        }
        public ICommand ChartHidePrimaryHorizontalAxis
        {
            get { return chartHidePrimaryHorizontalAxis.Value; }
        }
        public ICommand ChartPrimaryHorizontalAxisLeftToRight
        {
            get { return chartPrimaryHorizontalAxisLeftToRight.Value; }
        }
        public ICommand ChartPrimaryHorizontalAxisRightToLeft
        {
            get { return chartPrimaryHorizontalAxisRightToLeft.Value; }
        }
        public ICommand ChartPrimaryHorizontalAxisHideLabels
        {
            get { return chartPrimaryHorizontalAxisHideLabels.Value; }
        }
        public ICommand ChartPrimaryHorizontalAxisDefault
        {
            get { return chartPrimaryHorizontalAxisDefault.Value; }
        }
        /// <summary>
        /// The last four horizontal-axis members are scale options: logarithmic, and display in
        /// thousands, millions or billions. Each reads its own field like the rest.
        /// </summary>
        public ICommand ChartPrimaryHorizontalAxisScaleLogarithm
        {
            get { return chartPrimaryHorizontalAxisScaleLogarithm.Value; }
        }
        public ICommand ChartPrimaryHorizontalAxisScaleThousands
        {
            get { return chartPrimaryHorizontalAxisScaleThousands.Value; }
        }
        public ICommand ChartPrimaryHorizontalAxisScaleMillions
        {
            get { return chartPrimaryHorizontalAxisScaleMillions.Value; }
        }
        public ICommand ChartPrimaryHorizontalAxisScaleBillions
        {
            get { return chartPrimaryHorizontalAxisScaleBillions.Value; }
        }

        /// <summary>
        /// The vertical axis group offers only hide, left-to-right and right-to-left. It has no
        /// hide-labels, default or scale members like those of the horizontal group.
        /// </summary>
        public ICommand ChartPrimaryVerticalAxisCommandGroup
        {
            get { return chartPrimaryVerticalAxisCommandGroup.Value; }
        }
        public ICommand ChartHidePrimaryVerticalAxis
        {
            get { return chartHidePrimaryVerticalAxis.Value; }
        }
        public ICommand ChartPrimaryVerticalAxisLeftToRight
        {
            get { return chartPrimaryVerticalAxisLeftToRight.Value; }
        }
        public ICommand ChartPrimaryVerticalAxisRightToLeft
        {
            get { return chartPrimaryVerticalAxisRightToLeft.Value; }
        }
        #endregion
        #endregion
        #endregion
    }
}
