// Stand-in for the shape layout records of group shapes that this fragment lacks (same assembly): a shape's renderer
// with its place and transform, and a group with its children.
using System.Collections.Generic;
using System.Windows;
using System.Windows.Media;
using DevExpress.XtraSpreadsheet.Model;

namespace DevExpress.Xpf.Spreadsheet.Internal {
	public class ShapeInfo {
		public ShapeInfo(DrawingRendererBase renderer, Matrix transformMatrix, Rect bounds) {
			Renderer = renderer;
			TransformMatrix = transformMatrix;
			Bounds = bounds;
		}
		public DrawingRendererBase Renderer { get; private set; }
		public Matrix TransformMatrix { get; private set; }
		/// <summary>The place of the shape in its group.</summary>
		public Rect Bounds { get; private set; }
		public GroupShapeInfo Group { get; private set; }
		/// <summary>The shape's own rectangle after its rotation and flips.</summary>
		public Rect GetTransformedGeometryBounds() {
			Rect result = new Rect(Bounds.Size);
			result.Transform(TransformMatrix);
			return result;
		}
		public Rect GetBoundsWithOffset() {
			return Bounds;
		}
		public void Update(GroupShapeInfo group, Rect bounds) {
			Group = group;
			Bounds = bounds;
		}
	}
	public class GroupShapeInfo {
		readonly List<ShapeInfo> shapeInfos = new List<ShapeInfo>();
		public GroupShapeInfo(GroupShape shape, Rect bounds, float containerRotationAngle) {
			Shape = shape;
			Bounds = bounds;
			ContainerRotationAngle = containerRotationAngle;
			TransformedBounds = Rect.Empty;
		}
		public GroupShape Shape { get; private set; }
		public Rect Bounds { get; private set; }
		public float ContainerRotationAngle { get; private set; }
		public float RotationAngle { get { return Shape.GetRotationAngleInDegrees(); } }
		public List<ShapeInfo> ShapeInfos { get { return shapeInfos; } }
		/// <summary>The union of the children's transformed rectangles, in the group's space.</summary>
		public Rect TransformedBounds { get; private set; }
		public void UpdateTransformedBounds(Rect transformedBounds, Point offset) {
			transformedBounds.Offset(offset.X, offset.Y);
			TransformedBounds = Rect.Union(TransformedBounds, transformedBounds);
		}
		/// <summary>Takes over the shapes of a nested group, so that they are placed with this group's.</summary>
		public void UpdateFrom(GroupShapeInfo nested) {
			shapeInfos.AddRange(nested.ShapeInfos);
			if(!nested.TransformedBounds.IsEmpty)
				TransformedBounds = Rect.Union(TransformedBounds, nested.TransformedBounds);
		}
	}
}
