/*
 * Builds WPF matrices that flip and rotate a drawing about its own center, and clip geometries
 * that keep an object inside the visible page. ApplyTransform reads degrees and flip flags from
 * the Transform2D and sets the result as the element's RenderTransform.
 */
using System.Windows;
using System.Windows.Media;
using DevExpress.Office.Drawing;
namespace DevExpress.Xpf.Spreadsheet.Internal {
	public static class DrawingTransformHelper {
		public static void ApplyTransform(UIElement child, Rect bounds, Transform2D transform2D) {
			Matrix matrix = GetTransformMatrix(bounds, transform2D);
			child.RenderTransform = new MatrixTransform(matrix);
		}
		public static Matrix GetTransformMatrix(Rect bounds, Transform2D transform2D) {
			double rotationAngle = transform2D.GetRotationAngleInDegrees();
			return GetTransformMatrix(bounds, rotationAngle, transform2D.FlipH, transform2D.FlipV);
		}
		public static Matrix GetTransformMatrix(Rect bounds, double rotationAngle, bool flipH, bool flipV) {
			// The center comes from the size only, not bounds.X or bounds.Y, so the matrix works
			// in the element's local coordinates; bounds 100x40 give center (50,20).
			Point center = new Point(bounds.Width / 2, bounds.Height / 2);
			Matrix moveMatrix = new Matrix();
			// The flip is applied first and the rotation after it, both about the same center, so
			// the center point stays fixed.
			moveMatrix.ScaleAt(flipH ? -1.0 : 1.0, flipV ? -1.0 : 1.0, center.X, center.Y);
			moveMatrix.RotateAt(rotationAngle, center.X, center.Y);
			return moveMatrix;
		}
		public static Matrix GetTransformMatrix(Point center, double rotationAngle, bool flipH, bool flipV) {
			Matrix moveMatrix = new Matrix();
			moveMatrix.ScaleAt(flipH ? -1.0 : 1.0, flipV ? -1.0 : 1.0, center.X, center.Y);
			moveMatrix.RotateAt(rotationAngle, center.X, center.Y);
			return moveMatrix;
		}
	}
	public static class ClipGeometryProvider {
		public static RectangleGeometry GetRectangleGeometry(Rect pageRect, Rect objectRect) {
			Rect intersection = Rect.Intersect(pageRect, objectRect);
			// Rect.Intersect yields Rect.Empty when the rectangles do not overlap, and the clip
			// then hides the whole object.
			if (intersection == Rect.Empty)
				return new RectangleGeometry(Rect.Empty);
			// The clip is shifted into the object's own coordinates: page (0,0,100,100) and object
			// (80,10,50,20) intersect at (80,10,20,20), giving clip (0,0,20,20).
			double x = intersection.X - objectRect.X;
			double y = intersection.Y - objectRect.Y;
			Rect geometryRect = new Rect(x, y, intersection.Width, intersection.Height);
			return new RectangleGeometry(geometryRect);
		}
	}
}
