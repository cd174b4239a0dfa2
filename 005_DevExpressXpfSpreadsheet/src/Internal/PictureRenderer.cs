/*
 * Renders a spreadsheet picture as a WPF visual on top of DrawingRendererBase. The constructor
 * works out the shape's path geometry, fill brush and outline pen, plus a separate brush built
 * from the picture fill, and passes the geometry, fill and pen to InitializeCore. GetFinalBrush
 * layers the picture brush over the shape fill in a single VisualBrush. CreateVisualCore draws the
 * geometry with the brush and pen the base class supplies. The static helpers create a new
 * renderer for each call.
 */
using System.Windows;
using System.Windows.Media;
using DevExpress.Office.Drawing;
using DevExpress.XtraSpreadsheet.Model;

namespace DevExpress.Xpf.Spreadsheet.Internal {
	public class PictureRenderer : DrawingRendererBase {
		readonly Picture picture;
		/// <summary>
		/// Brush produced from picture.PictureFill in Initialize; GetFinalBrush draws it on top of
		/// the base fill brush.
		/// </summary>
		Brush pictureBrush;
		#region Static
		/// <summary>
		/// The renderer works only with a size, so the finished visual is moved to the bounds'
		/// top-left through Offset before it is added.
		/// </summary>
		public static void Render(Picture picture, Rect bounds, VisualCollection container, bool renderEffects) {
			ContainerVisual visual = CreateVisual(picture, bounds.Size, renderEffects);
			visual.Offset = new Vector(bounds.X, bounds.Y);
			container.Add(visual);
		}
		public static ContainerVisual CreateVisual(Picture picture, Size size, bool renderEffects) {
			PictureRenderer renderer = new PictureRenderer(picture, size);
			return renderer.CreateVisual(renderEffects);
		}
		#endregion
		public PictureRenderer(Picture picture, Size size) : this(picture, size, 0f, false) { }
		public PictureRenderer(Picture picture, Size size, float containerRotationAngle) : this(picture, size, containerRotationAngle, false) { }
		/// <summary>
		/// Initialize reads Bounds, so the base constructor must have set it from size before this
		/// body runs.
		/// </summary>
		public PictureRenderer(Picture picture, Size size, float containerRotationAngle, bool groupShapeBlackAndWhitePrintMode)
			: base(size, picture.GetRotationAngleInDegrees(), containerRotationAngle, groupShapeBlackAndWhitePrintMode) {
			this.picture = picture;
			Initialize(Bounds, picture.ShapeProperties, picture.ShapeStyle);
		}
		protected override DrawingObject DrawingObject { get { return picture.DrawingObject; } }
		protected override ShapeProperties ShapeProperties { get { return picture.ShapeProperties; } }
		protected override ShapeStyle ShapeStyle { get { return picture.ShapeStyle; } }
		#region Initialize
		void Initialize(Rect bounds, ShapeProperties properties, ShapeStyle style) {
			ModelShapeCustomGeometry geometry = GetCalculatedGeometry(picture, picture.GetCalculatedGeometry);
			System.Windows.Media.PathGeometry pathGeometry = WpfDrawingShapeHelper.CalculateShapeLayoutInfo(properties, geometry, bounds);
			ShapePreset shapeType = properties.ShapeType;
			float rotationAngle = RotationAngle;
			Brush brush = WpfDrawingShapeHelper.CalculateFillBrush(properties, shapeType, style, bounds, rotationAngle, pathGeometry);
			Pen pen = WpfDrawingShapeHelper.CalculateLinePen(properties.Outline, style, bounds, shapeType);
			this.pictureBrush = CreatePictureBrush(bounds, shapeType, rotationAngle, pathGeometry);
			ShapeGeometryInfo geometryInfo = new ShapeGeometryInfo(pathGeometry);
			InitializeCore(geometryInfo, brush, pen);
		}
		Brush CreatePictureBrush(Rect bounds, ShapePreset shapeType, float rotationAngle, PathGeometry geometry) {
			// Both visitor colors are transparent, so the result depends only on what the picture
			// fill itself supplies.
			WPFShapeFillRenderVisitor visitor = new WPFShapeFillRenderVisitor(Colors.Transparent, Colors.Transparent, bounds, shapeType, rotationAngle, geometry);
			visitor.GroupShapeBlackAndWhitePrintMode = this.GroupShapeBlackAndWhitePrintMode;
			picture.PictureFill.Visit(visitor);
			return visitor.Result;
		}
		#endregion
		/// <summary>
		/// The shape fill is drawn first and the picture second, so opaque parts of the picture
		/// cover the fill. An absolute Viewbox equal to bounds with Stretch.None maps the content
		/// one to one onto the same rectangle.
		/// </summary>
		protected override Brush GetFinalBrush(Rect bounds) {
			DrawingVisual visual = new DrawingVisual();
			using (DrawingContext dc = visual.RenderOpen()) {
				dc.DrawRectangle(this.Brush, null, bounds);
				dc.DrawRectangle(pictureBrush, null, bounds);
			}
			VisualBrush brush = new VisualBrush(visual);
			brush.Stretch = Stretch.None;
			brush.Viewbox = bounds;
			brush.ViewboxUnits = BrushMappingMode.Absolute;
			return brush;
		}
		protected override DrawingVisual CreateVisualCore(Rect bounds, Brush brush, Pen pen, IShapeGeometryInfo geometryInfo, bool parentIsRendered) {
			DrawingVisual result = new DrawingVisual();
			// When the parent is already rendered, an empty visual is returned and nothing is
			// drawn.
			if (!parentIsRendered) {
				using (DrawingContext dc = result.RenderOpen()) {
					geometryInfo.Draw(dc, pen, brush);
				}
			}
			return result;
		}
	}
}
