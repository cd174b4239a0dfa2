/*
 * Walks a group shape tree depth first and records a GroupShapeInfo for each group and a ShapeInfo
 * for each picture, shape and connector, with bounds scaled from each group's child coordinate
 * space into layout units. Calculate fills both flat lists in visiting order: parents before their
 * children, and drawings in z-order. GetNextGroupInfo and GetNextInfo then hand the entries out in
 * that same order. Their indices are never reset, and reading past the end throws from the list
 * indexer. Charts, form controls, SmartArt, slicers, ChartEx and simple text boxes produce no
 * entry.
 */
using System;
using System.Windows;
using System.Windows.Media;
using System.Collections.Generic;
using DevExpress.Office.Drawing;
using DevExpress.XtraSpreadsheet.Model;

namespace DevExpress.Xpf.Spreadsheet.Internal {
	class GroupShapeInfoProvider : IDrawingObjectVisitor {
		readonly Stack<GroupShapeInfo> parentGroups;
		readonly List<GroupShapeInfo> groupShapeInfos;
		readonly List<ShapeInfo> shapeInfos;
		int groupShapeIndex;
		int shapeIndex;
		float totalRotationAngle;
		public GroupShapeInfoProvider() {
			this.parentGroups = new Stack<GroupShapeInfo>();
			this.groupShapeInfos = new List<GroupShapeInfo>();
			this.shapeInfos = new List<ShapeInfo>();
		}
		public void Calculate(GroupShape groupShape, Rect bounds) {
			// The root starts with a rotation argument of 0. Once its children are processed, its
			// per-group list is cleared, while the flat lists keep every entry.
			GroupShapeInfo groupShapeInfo = new GroupShapeInfo(groupShape, bounds, 0);
			CalculateCore(groupShapeInfo);
			groupShapeInfo.ShapeInfos.Clear();
		}
		public GroupShapeInfo GetNextGroupInfo() {
			GroupShapeInfo result = groupShapeInfos[groupShapeIndex];
			groupShapeIndex++;
			return result;
		}
		public ShapeInfo GetNextInfo() {
			ShapeInfo result = shapeInfos[shapeIndex];
			shapeIndex++;
			return result;
		}
		GroupShapeInfo CurrentParentGroup { get { return parentGroups.Peek(); } }
		/// <summary>
		/// The group is listed before its children are visited, so the root is always at index 0.
		/// The finally block pops the stack and restores the running angle even if a visit throws.
		/// </summary>
		void CalculateCore(GroupShapeInfo groupShapeInfo) {
			float rotationAngle = groupShapeInfo.RotationAngle;
			groupShapeInfos.Add(groupShapeInfo);
			try {
				totalRotationAngle += rotationAngle;
				parentGroups.Push(groupShapeInfo);
				foreach (IDrawingObject drawingObject in groupShapeInfo.Shape.DrawingObjectsByZOrderCollections)
					drawingObject.Visit(this);
				CalculateTransformedBounds(groupShapeInfo);
			}
			finally {
				parentGroups.Pop();
				totalRotationAngle -= rotationAngle;
			}
		}
		/// <summary>
		/// Runs after all direct children exist: each child's transformed geometry bounds widen the
		/// group's bounds, and the child is then updated against the group.
		/// </summary>
		void CalculateTransformedBounds(GroupShapeInfo groupShapeInfo) {
			List<ShapeInfo> shapeInfos = groupShapeInfo.ShapeInfos;
			for (int i = 0; i < shapeInfos.Count; i++) {
				ShapeInfo shapeInfo = shapeInfos[i];
				Rect transformedBounds = shapeInfo.GetTransformedGeometryBounds();
				Rect offsetBounds = shapeInfo.GetBoundsWithOffset();
				groupShapeInfo.UpdateTransformedBounds(transformedBounds, offsetBounds.TopLeft);
				shapeInfo.Update(groupShapeInfo, offsetBounds);
			}
		}
		public void Visit(Picture picture) {
			Rect bounds = CalculateDrawingBounds(picture);
			// Renderers get the rotation summed over all enclosing groups and the black-and-white
			// flag of the root group only.
			PictureRenderer renderer = new PictureRenderer(picture, bounds.Size, totalRotationAngle, this.groupShapeInfos[0].Shape.GroupShapeProperties.BlackAndWhitePrintMode);
			AddShapeInfoCore(picture, renderer, bounds);
		}
		public void Visit(ModelShape shape) {
			AddShapeInfo(shape);
		}
		public void Visit(ConnectionShape connectionShape) {
			AddShapeInfo(connectionShape);
		}
		public void Visit(GroupShape groupShape) {
			Rect groupBounds = CalculateDrawingBounds(groupShape);
			GroupShapeInfo groupShapeInfo = new GroupShapeInfo(groupShape, groupBounds, totalRotationAngle);
			CalculateCore(groupShapeInfo);
			// The nested group's results are folded into its parent before its own list is
			// cleared.
			CurrentParentGroup.UpdateFrom(groupShapeInfo);
			groupShapeInfo.ShapeInfos.Clear();
		}
		void AddShapeInfo(ModelShapeBase shape) {
			Rect bounds = CalculateDrawingBounds(shape);
			ShapeRenderer renderer = new ShapeRenderer(shape, bounds.Size, totalRotationAngle, this.groupShapeInfos[0].Shape.GroupShapeProperties.BlackAndWhitePrintMode);
			AddShapeInfoCore(shape, renderer, bounds);
		}
		void AddShapeInfoCore(IDrawingObject drawing, DrawingRendererBase renderer, Rect bounds) {
			Matrix transformMatrix = DrawingTransformHelper.GetTransformMatrix(bounds, drawing.DrawingObject.Transform2D);
			ShapeInfo shapeInfo = new ShapeInfo(renderer, transformMatrix, bounds);
			shapeInfos.Add(shapeInfo);
			// Each entry goes to the flat list and to the current parent group's list, which
			// CalculateTransformedBounds later uses.
			CurrentParentGroup.ShapeInfos.Add(shapeInfo);
		}
		public void Visit(Chart chart) {
		}
		public void Visit(FormControlBase formControl) {
		}
		public void Visit(SmartArtDiagram smartArt) {
		}
		public void Visit(SlicerFloatingObject slicerFloatingObject) {
		}
		public void Visit(ChartEx chartEx) {
		}
		public void Visit(SimpleTextBox simpleTextBox) {
		}
		Rect CalculateDrawingBounds(IDrawingObject drawing) {
			return CalculateDrawingBounds(drawing, CurrentParentGroup);
		}
		/// <summary>
		/// The group rectangle is rebuilt at (0,0), so results are relative to the group. The
		/// child's offset is taken from the group's child-transform origin and then scaled. When
		/// the rotation needs a swap, width and height are exchanged around the scaling so each one
		/// is scaled along the axis it ends up on. Example: scale X 2 and Y 1 with a 100x50 child
		/// gives 50x100, then 100x100, then 100x100, instead of 200x50.
		/// </summary>
		public Rect CalculateDrawingBounds(IDrawingObject drawing, GroupShapeInfo groupInfo) {
			GroupShape currGroupShape = groupInfo.Shape;
			Rect groupBounds = new Rect(groupInfo.Bounds.Size);
			DrawingObject drawingObj = drawing.DrawingObject;
			DocumentModelUnitToLayoutUnitConverter converter = drawingObj.DocumentModel.ToDocumentLayoutUnitConverter;
			float groupWidthModelUnits = converter.ToModelUnits((float)groupBounds.Width);
			float groupHeightModelUnits = converter.ToModelUnits((float)groupBounds.Height);
			float groupScaleX = currGroupShape.CalculateChildScaleX(groupWidthModelUnits);
			float groupScaleY = currGroupShape.CalculateChildScaleY(groupHeightModelUnits);
			float origX = drawingObj.Transform2D.OffsetX - currGroupShape.GroupShapeProperties.ChildTransform2D.OffsetX;
			float origY = drawingObj.Transform2D.OffsetY - currGroupShape.GroupShapeProperties.ChildTransform2D.OffsetY;
			float origW = drawingObj.Transform2D.Cx;
			float origH = drawingObj.Transform2D.Cy;
			System.Drawing.RectangleF transformed = new System.Drawing.RectangleF(origX, origY, origW, origH);
			bool swap = AnchorData.NeedToSwap(drawingObj.Transform2D.GetRotationAngleInDegrees());
			if (swap)
				transformed = DevExpress.Office.Utils.RectangleUtils.SwapWidthAndHeight(transformed);
			transformed = new System.Drawing.RectangleF(transformed.X * groupScaleX, transformed.Y * groupScaleY, transformed.Width * groupScaleX, transformed.Height * groupScaleY);
			if (swap)
				transformed = DevExpress.Office.Utils.RectangleUtils.SwapWidthAndHeight(transformed);
			double x = groupBounds.Left + converter.ToLayoutUnits(transformed.X);
			double y = groupBounds.Top + converter.ToLayoutUnits(transformed.Y);
			double w = converter.ToLayoutUnits(transformed.Width);
			double h = converter.ToLayoutUnits(transformed.Height);
			// Negative sizes are clamped to zero.
			return new Rect(new Point(x, y), new Size(Math.Max(0.0, w), Math.Max(0.0, h)));
		}
	}
}
