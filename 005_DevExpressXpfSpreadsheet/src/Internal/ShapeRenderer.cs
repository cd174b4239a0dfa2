/*
 * Renders a spreadsheet shape model as a WPF visual, including connectors, shapes with arrowheads
 * and shape text. The constructor flags connectors before Initialize, because Initialize picks one
 * of three geometry setups from that flag and from whether the outline has arrows. Each setup
 * hands a geometry-info object, brush, pen and a white or black brush to InitializeCore.
 * CreateVisualCore draws the geometry unless the parent has already drawn it. For non-connector
 * ModelShape instances it also lays out text: the text rectangle comes from the geometry, minus
 * the inset, and the formatting of the first non-blank run is applied to all paragraphs. The text
 * is rotated for vertical modes and anchored vertically. Clone snapshots an existing container
 * into a single DrawingVisual.
 */
using System;
using System.Windows;
using System.Windows.Media;
using System.Text;
using DevExpress.Office.Drawing;
using DevExpress.XtraSpreadsheet.Model;
using DevExpress.Export.Xl;
using DevExpress.Office.Extensions;
using DevExpress.Office.Model;
using DevExpress.Office.Utils;
using DevExpress.Office.DrawingML;
using System.Collections.Generic;
using System.Globalization;
using DevExpress.Office;

namespace DevExpress.Xpf.Spreadsheet.Internal {
	public class ShapeRenderer : DrawingRendererBase {
		readonly ModelShapeBase shape;
		/// <summary>
		/// Text rectangle of the calculated geometry, captured in Initialize and used only by
		/// RenderText.
		/// </summary>
		AdjustableRect textBounds;
		bool isConnectorShape;
		#region Static
		/// <summary>
		/// Unlike the picture renderer, no offset is applied here, so the visual sits at the
		/// container's origin.
		/// </summary>
		public static void Render(ModelShapeBase shape, Rect bounds, VisualCollection container, bool renderEffects) {
			ContainerVisual visual = CreateVisual(shape, bounds.Size, renderEffects);
			container.Add(visual);
		}
		public static ContainerVisual CreateVisual(ModelShapeBase shape, Size size, bool renderEffects) {
			ShapeRenderer renderer = new ShapeRenderer(shape, size);
			return renderer.CreateVisual(renderEffects);
		}
		/// <summary>
		/// Paints the container through a VisualBrush whose absolute Viewbox equals
		/// DescendantBounds, so the result draws the container's content at the same coordinates. A
		/// null container yields an empty visual.
		/// </summary>
		public static DrawingVisual Clone(ContainerVisual container) {
			DrawingVisual result = new DrawingVisual();
			if (container != null) {
				Rect bounds = container.DescendantBounds;
				VisualBrush brush = new VisualBrush(container) {
					Stretch = Stretch.None,
					Viewbox = bounds,
					ViewboxUnits = BrushMappingMode.Absolute
				};
				using (DrawingContext dc = result.RenderOpen())
					dc.DrawRectangle(brush, null, bounds);
			}
			return result;
		}
		#endregion
		public ShapeRenderer(ModelShapeBase shape, Size size) : this(shape, size, 0f, false) { }
		public ShapeRenderer(ModelShapeBase shape, Size size, float containerRotationAngle) : this(shape, size, containerRotationAngle, false) { }
		public ShapeRenderer(ModelShapeBase shape, Size size, float containerRotationAngle, bool groupShapeBlackAndWhitePrintMode)
			: base(size, shape.GetRotationAngleInDegrees(), containerRotationAngle, groupShapeBlackAndWhitePrintMode) {
			this.shape = shape;
			// This must be set before Initialize, which branches on it.
			this.isConnectorShape = shape.ShapeProperties.IsConnectionShape();
			Initialize(Bounds, shape.ShapeProperties, shape.ShapeStyle);
		}
		protected override DrawingObject DrawingObject { get { return shape.DrawingObject; } }
		protected override ShapeProperties ShapeProperties { get { return shape.ShapeProperties; } }
		protected override ShapeStyle ShapeStyle { get { return shape.ShapeStyle; } }
		protected override bool IsConnectorShape { get { return isConnectorShape; } }
		#region Initialize
		void Initialize(Rect bounds, ShapeProperties properties, ShapeStyle style) {
			ModelShapeCustomGeometry geometry = GetCalculatedGeometry(shape, shape.GetCalculatedGeometry);
			PathGeometry pathGeometry = WpfDrawingShapeHelper.CalculateShapeLayoutInfo(properties, geometry, bounds);
			this.textBounds = geometry.ShapeTextRectangle;
			// Shapes without arrows use the plain path; connectors with arrows get an arrow
			// geometry; other shapes with arrows keep their closed outline and add arrowheads to
			// each open subpath.
			if (!WpfDrawingShapeHelper.HasArrows(properties))
				InitializeShape(pathGeometry, bounds, properties, style);
			else if (this.isConnectorShape)
				InitializeConnector(pathGeometry, bounds, properties, style);
			else
				InitializeShapeWithArrows(pathGeometry, geometry, bounds, properties, style);
		}
		void InitializeShape(PathGeometry geometry, Rect bounds, ShapeProperties properties, ShapeStyle style) {
			IShapeGeometryInfo geometryInfo = new ShapeGeometryInfo(geometry);
			Brush brush = WpfDrawingShapeHelper.CalculateFillBrush(properties, properties.ShapeType, style, bounds, RotationAngle, geometry);
			Pen pen = WpfDrawingShapeHelper.CalculateLinePen(properties.Outline, style, bounds, properties.ShapeType);
			InitializeCore(geometryInfo, brush, pen, Brushes.White);
		}
		/// <summary>
		/// The line brush is passed as the fill and the pen is null, so the connector's look comes
		/// entirely from filling the arrow geometry. BoundingGeometry is read after
		/// CreateArrowGeometry because it reflects that call.
		/// </summary>
		void InitializeConnector(PathGeometry geometry, Rect bounds, ShapeProperties properties, ShapeStyle style) {
			WpfHeadTailArrowGeometryCreator arrowCreator = new WpfHeadTailArrowGeometryCreator();
			PathGeometry newGeometry = arrowCreator.CreateArrowGeometry(geometry, properties, style, bounds);
			IShapeGeometryInfo geometryInfo = new ConnectorShapeGeometryInfo(newGeometry, arrowCreator.BoundingGeometry);
			Brush brush = WpfDrawingShapeHelper.CalculateLineBrush(properties.Outline, style, bounds, properties.ShapeType);
			InitializeCore(geometryInfo, brush, null, Brushes.Black);
		}
		/// <summary>
		/// Each open subpath goes through the same arrow creator. The creator's BoundingGeometry is
		/// read straight after each call, before the next call can replace it. The original closed
		/// geometry is kept for filling.
		/// </summary>
		void InitializeShapeWithArrows(PathGeometry geometry, ModelShapeCustomGeometry modelGeometry, Rect bounds, ShapeProperties properties, ShapeStyle style) {
			PathGeometry result = new PathGeometry();
			PathGeometry boundingGeometry = new PathGeometry();
			WpfHeadTailArrowGeometryCreator arrowCreator = new WpfHeadTailArrowGeometryCreator();
			List<PathGeometry> openGeometries = WpfDrawingShapeHelper.CalculateShapeLayoutInfoWithOpenGeometries(properties, modelGeometry, bounds);
			foreach (PathGeometry openGeometry in openGeometries) {
				PathGeometry openGeometry2 = arrowCreator.CreateArrowGeometry(openGeometry, properties, style, bounds);
				// Both accumulators start as empty PathGeometry, so the first union just yields
				// the first subpath's result.
				result = Geometry.Combine(result, openGeometry2, GeometryCombineMode.Union, Transform.Identity);
				boundingGeometry = Geometry.Combine(boundingGeometry, arrowCreator.BoundingGeometry, GeometryCombineMode.Union, Transform.Identity);
			}
			IShapeGeometryInfo geometryInfo = new ShapeGeometryWithArrowsInfo(geometry, result, boundingGeometry);
			Brush brush = WpfDrawingShapeHelper.CalculateFillBrush(properties, properties.ShapeType, style, bounds, RotationAngle, geometry);
			Pen pen = WpfDrawingShapeHelper.CalculateLinePen(properties.Outline, style, bounds, properties.ShapeType);
			InitializeCore(geometryInfo, brush, pen, Brushes.White);
		}
		#endregion
		protected override DrawingVisual CreateVisualCore(Rect bounds, Brush brush, Pen pen, IShapeGeometryInfo geometryInfo, bool parentIsRendered) {
			DrawingVisual result = new DrawingVisual();
			using (DrawingContext dc = result.RenderOpen()) {
				if (!parentIsRendered)
					geometryInfo.Draw(dc, pen, brush);
				// Text is skipped for connectors and for any ModelShapeBase that is not a
				// ModelShape.
				if (shape.HasTextProperties && !this.isConnectorShape) {
					ModelShape modelShape = shape as ModelShape;
					if (modelShape != null)
						RenderText(modelShape, bounds, textBounds, dc);
				}
			}
			return result;
		}
		/// <summary>
		/// Steps: the geometry's text rectangle is mapped into bounds and shrunk by the inset. The
		/// first meaningful run supplies the formatting, and all paragraph text is built into one
		/// FormattedText. That text is rotated, wrapped and anchored, then drawn either as plain
		/// text or as outlined geometry.
		/// </summary>
		void RenderText(ModelShape modelShape, Rect bounds, AdjustableRect textBounds, DrawingContext dc) {
			DrawingTextParagraphCollection paragraphs = modelShape.TextProperties.Paragraphs;
			Rect textRect = ShapeRenderHelper.CalculateTextRect(textBounds, bounds.ToRectangle(), modelShape.DocumentModel).ToRect();
			DrawingTextBodyProperties textBodyProperties = modelShape.TextProperties.BodyProperties;
			textRect = CalculateActualTextBounds(textRect, textBodyProperties.Inset);
			FormattedTextRunProperties firstRunFormatting = GetFirstRunFormatting(paragraphs, modelShape, textRect);
			FormattedText text = BuildText(paragraphs, firstRunFormatting);
			if (text != null) {
				RotateTransform textRotation = null;
				float rotationAngle = CalculateTextRotationAngle(textBodyProperties.VerticalText);
				// The rect is first rotated by minus the angle to get the layout box. For example,
				// 0,0,100,40 at 90° becomes 30,-30,40,100, with width and height swapped. The same
				// transform is then set to plus the angle and pushed, so the text laid out in that
				// box lands back in the original area.
				if (rotationAngle != 0) {
					textRotation = new RotateTransform(-rotationAngle, textRect.X + textRect.Width / 2, textRect.Y + textRect.Height / 2);
					textRect = textRotation.TransformBounds(textRect);
				}
				// Only Square wrapping limits the width. Otherwise lines break only at paragraph
				// ends, and horizontal alignment is handled through the render point.
				bool wrapText = textBodyProperties.TextWrapping == DrawingTextWrappingType.Square;
				if (wrapText)
					text.MaxTextWidth = textRect.Width;
				Point renderPoint = CalculateRenderPoint(text, textRect, textBodyProperties.Anchor, wrapText);
				try {
					if (rotationAngle != 0) {
						textRotation.Angle = rotationAngle;
						dc.PushTransform(textRotation);
					}
					// An outline pen needs the text as geometry so it can be stroked. Foreground
					// still fills it.
					if (firstRunFormatting.OutlinePen != null) {
						Geometry geometry = text.BuildGeometry(renderPoint);
						dc.DrawGeometry(firstRunFormatting.Foreground, firstRunFormatting.OutlinePen, geometry);
					}
					else
						dc.DrawText(text, renderPoint);
				}
				finally {
					// Pop only when a transform was pushed, keeping the DrawingContext stack
					// balanced.
					if (rotationAngle != 0)
						dc.Pop();
				}
			}
		}
		/// <summary>
		/// All runs are concatenated, and each paragraph ends with NewLine, so the string is empty
		/// only when there are no paragraphs. One set of formatting covers the whole text.
		/// </summary>
		FormattedText BuildText(DrawingTextParagraphCollection paragraphs, FormattedTextRunProperties ftRunProperties) {
			if (ftRunProperties == null)
				return null;
			StringBuilder sb = new StringBuilder();
			foreach (DrawingTextParagraph paragraph in paragraphs) {
				DrawingTextRunCollection runs = paragraph.Runs;
				foreach (IDrawingTextRun run in runs)
					sb.Append(run.Text);
				sb.Append(Environment.NewLine);
			}
			string text = sb.ToString();
			if (!string.IsNullOrEmpty(text)) {
				FormattedText result = new FormattedText(text, ftRunProperties.CultureInfo, FlowDirection.LeftToRight,
					new Typeface(new FontFamily(ftRunProperties.FontFamily), ftRunProperties.FontStyle, ftRunProperties.FontWeight, FontStretches.Normal),
					ftRunProperties.FontSize, ftRunProperties.Foreground);
				result.TextAlignment = ftRunProperties.TextAlignment;
				return result;
			}
			return null;
		}
		/// <summary>
		/// Takes the first run whose text is not whitespace. If every run is blank, the last run of
		/// the last paragraph that has runs is kept. Null is returned only when there are no runs
		/// at all, in which case BuildText returns null and nothing is drawn.
		/// </summary>
		FormattedTextRunProperties GetFirstRunFormatting(DrawingTextParagraphCollection paragraphs, ModelShape modelShape, Rect textRect) {
			if (paragraphs == null)
				return null;
			DrawingTextParagraph firstParagraphWithText = null;
			IDrawingTextRun firstRunWithText = null;
			foreach (DrawingTextParagraph paragraph in paragraphs) {
				foreach (IDrawingTextRun run in paragraph.Runs) {
					firstParagraphWithText = paragraph;
					firstRunWithText = run;
					if (!String.IsNullOrWhiteSpace(run.Text))
						break;
				}
				if (firstRunWithText != null && !String.IsNullOrWhiteSpace(firstRunWithText.Text))
					break;
			}
			if (firstParagraphWithText == null || firstRunWithText == null)
				return null;
			return GetFormattedTextRunProperties(firstRunWithText.RunProperties, modelShape, firstParagraphWithText.ParagraphProperties.TextAlignment, textRect);
		}
		FormattedTextRunProperties GetFormattedTextRunProperties(DrawingTextCharacterProperties runProperties, ModelShape modelShape, DrawingTextAlignmentType alignment, Rect textRect) {
			ShapeStyle shapeStyle = modelShape.ShapeStyle;
			FormattedTextRunProperties result = new FormattedTextRunProperties();
			result.FontWeight = runProperties.Bold ? FontWeights.Bold : FontWeights.Normal;
			result.FontStyle = runProperties.Italic ? FontStyles.Italic : FontStyles.Normal;
			// FontSize is stored in hundredths of a point, so 1800 gives 18pt. Without an explicit
			// size 11pt is used, then it is converted to layout units.
			float fontSize = runProperties.Options.HasFontSize ? runProperties.FontSize / 100f : 11f;
			result.FontSize = runProperties.DocumentModel.LayoutUnitConverter.PointsToLayoutUnitsF(fontSize);
			CultureInfo culture = runProperties.Language;
			result.CultureInfo = culture;
			string fontName = runProperties.Latin.Typeface;
			// Empty names and names starting with "+mn" are resolved through the theme font scheme
			// using the style's font reference. None falls back to Minor.
			if (string.IsNullOrEmpty(fontName) || fontName.StartsWith("+mn")) {
				XlFontSchemeStyles fontReferenceIdx = shapeStyle.FontReferenceIdx;
				if (fontReferenceIdx == XlFontSchemeStyles.None)
					fontReferenceIdx = XlFontSchemeStyles.Minor;
				fontName = runProperties.DocumentModel.OfficeTheme.FontScheme.GetTypeface(fontReferenceIdx, culture);
			}
			result.FontFamily = fontName;
			// In black-and-white print mode the outline pen is never null, so text is always drawn
			// as black-stroked geometry.
			if (modelShape.ShapeProperties.BlackAndWhitePrintMode) {
				result.Foreground = Brushes.Black;
				result.OutlinePen = new Pen(Brushes.Black, WpfDrawingShapeHelper.CalculatePenWidth(runProperties.Outline, shapeStyle));
			}
			else {
				result.Foreground = CalculateTextFillBrush(runProperties.Fill, shapeStyle, textRect);
				result.OutlinePen = CalculateTextOutlinePen(runProperties.Outline, shapeStyle, textRect);
			}
			result.TextAlignment = CalculateTextAlignment(alignment);
			return result;
		}
		Brush CalculateTextFillBrush(IDrawingFill fill, ShapeStyle shapeStyle, Rect runBounds) {			
			System.Nullable<Color> textColor = new System.Nullable<Color>();
			// The style's font color counts only when it is set and the style references a theme
			// font.
			if (!shapeStyle.FontColor.IsEmpty && shapeStyle.FontReferenceIdx != XlFontSchemeStyles.None)
				textColor = shapeStyle.FontColor.FinalColor.ToWpfColor();
			// Automatic fill uses the style color, or failing that the scheme Tx1 color, as a
			// frozen solid brush.
			if (fill.FillType == DrawingFillType.Automatic) {
				if (!textColor.HasValue) {
					DrawingColor color = DrawingColor.Create(shapeStyle.DocumentModel, DrawingColorModelInfo.CreateScheme(SchemeColorValues.Tx1));
					textColor = color.FinalColor.ToWpfColor();
				}
				SolidColorBrush result = new SolidColorBrush(textColor.Value);
				result.Freeze();
				return result;
			}
			Color mainColor = System.Drawing.Color.Empty.ToWpfColor();
			// Other fill types go through the fill visitor, with an empty main color and the style
			// text color as the second color.
			WPFShapeFillRenderVisitor visitor = new WPFShapeFillRenderVisitor(mainColor, textColor, runBounds, ShapePreset.TextBox, 0f);
			fill.Visit(visitor);
			return visitor.Result;
		}
		Pen CalculateTextOutlinePen(Outline outline, ShapeStyle shapeStyle, Rect runBounds) {
			// A default outline gives no pen, so RenderText draws plain text instead of geometry.
			if (outline.IsDefault)
				return null;
			return WpfDrawingShapeHelper.CalculateLinePen(outline, shapeStyle, runBounds, ShapePreset.TextBox);
		}
		/// <summary>
		/// Only Center and Right keep their own alignment. Justified and distributed kinds, and any
		/// unlisted value, fall back to Left.
		/// </summary>
		TextAlignment CalculateTextAlignment(DrawingTextAlignmentType alignment) {
			switch (alignment) {
				case DrawingTextAlignmentType.Center:
					return TextAlignment.Center;
				case DrawingTextAlignmentType.Left:
				case DrawingTextAlignmentType.Distributed:
				case DrawingTextAlignmentType.Justified:
				case DrawingTextAlignmentType.JustifiedLow:
				case DrawingTextAlignmentType.ThaiDistributed:	
					return TextAlignment.Left;
				case DrawingTextAlignmentType.Right:
					return TextAlignment.Right;
			}
			return TextAlignment.Left;
		}
		/// <summary>
		/// Insets are converted to layout units. Right and bottom are clamped so size never goes
		/// negative. For example, with width 10 and insets 6 and 6, newLeft is 6 and newRight is
		/// max(6, 4) = 6, giving width 0.
		/// </summary>
		Rect CalculateActualTextBounds(Rect bounds, DrawingTextInset inset) {
			DocumentModelUnitToLayoutUnitConverter converter = inset.DocumentModel.ToDocumentLayoutUnitConverter;
			float left = converter.ToLayoutUnits(inset.Left);
			float top = converter.ToLayoutUnits(inset.Top);
			float right = converter.ToLayoutUnits(inset.Right);
			float bottom = converter.ToLayoutUnits(inset.Bottom);
			double newLeft = bounds.Left + left;
			double newTop = bounds.Top + top;
			double newRight = Math.Max(newLeft, bounds.Right - right);
			double newBottom = Math.Max(newTop, bounds.Bottom - bottom);
			return new Rect(newLeft, newTop, newRight - newLeft, newBottom - newTop);
		}
		Point CalculateRenderPoint(FormattedText fText, Rect textBounds, DrawingTextAnchoringType vAlignment, bool wrapText) {
			double x = textBounds.X;
			double textWidth = fText.Width;
			// Without MaxTextWidth, FormattedText aligns each line relative to the origin x
			// itself, so Center and Right move the origin to the middle or right edge. With
			// wrapping, alignment happens inside MaxTextWidth and x stays at the left.
			if (!wrapText) {
				if (fText.TextAlignment == TextAlignment.Center)
					x += textBounds.Width/2;
				else if (fText.TextAlignment == TextAlignment.Right)
					x = textBounds.Right;
			}
			double y = textBounds.Y;
			double textHeight = fText.Height;
			switch (vAlignment) {
				case DrawingTextAnchoringType.Center:
				case DrawingTextAnchoringType.Justified:
					// Centering never moves the text above the top edge. For height 100 and text
					// height 30, y grows by 35. Bottom anchoring has no such clamp and can start
					// above the top.
					y += Math.Max(0, textBounds.Height / 2 - textHeight / 2);
					break;
				case DrawingTextAnchoringType.Bottom:
					y = textBounds.Bottom - textHeight;
					break;
				case DrawingTextAnchoringType.Top:
					break;
				case DrawingTextAnchoringType.Distributed:
					break;
			}
			return new Point(x, y);
		}
		/// <summary>
		/// Horizontal gives 0, Vertical270 gives 270, and every other listed vertical kind gives
		/// 90. An unlisted value throws ArgumentException.
		/// </summary>
		float CalculateTextRotationAngle(DrawingTextVerticalTextType verticalTextType) {
			switch (verticalTextType) {
				case DrawingTextVerticalTextType.Horizontal:
					return 0f;
				case DrawingTextVerticalTextType.EastAsianVertical:
				case DrawingTextVerticalTextType.MongolianVertical:
				case DrawingTextVerticalTextType.Vertical:
				case DrawingTextVerticalTextType.WordArtVertical:
				case DrawingTextVerticalTextType.WordArtVerticalRightToLeft:
					return 90f;
				case DrawingTextVerticalTextType.Vertical270:
					return 270f;
				default:
					throw new ArgumentException("Unknown DrawingTextVerticalTextType");
			}
		}
		#region FormattedTextRunProperties
		/// <summary>
		/// Formatting derived from the first meaningful run, applied to the entire shape text.
		/// </summary>
		class FormattedTextRunProperties {
			internal FontWeight FontWeight { get; set; }
			internal System.Windows.FontStyle FontStyle { get; set; }
			internal float FontSize { get; set; }
			internal CultureInfo CultureInfo { get; set; }
			internal string FontFamily { get; set; }
			internal Brush Foreground { get; set; }
			internal Pen OutlinePen { get; set; }
			internal TextAlignment TextAlignment { get; set; }
		}
		#endregion
	}
}
