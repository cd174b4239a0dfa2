/*
 * Builds the WPF visual tree for one drawing object: a subclass supplies geometry, brush and pen
 * through InitializeCore, and CreateVisual then either draws the shape alone or layers it with
 * effects. With effects, a lazily created WPFShapeEffectRenderVisitor collects the shape's effect
 * list, and the result nests reflection behind shadow behind the effect visuals and the shape
 * itself. Because the visitor is cached with the geometry and pen it saw first, InitializeCore has
 * to run before EffectVisitor is first read.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Media;

using DevExpress.Office.Drawing;
using DevExpress.XtraSpreadsheet.Model;
using DevExpress.Spreadsheet.Drawing;
using DevExpress.Office;
using DevExpress.Office.Model;

namespace DevExpress.Xpf.Spreadsheet.Internal {
	/// <summary>
	/// Bounds always start at (0,0) with the size given at construction, so every visual is drawn
	/// in the shape's local space.
	/// </summary>
	public abstract class DrawingRendererBase {
		readonly Rect bounds;
		IShapeGeometryInfo geometryInfo;
		Brush brush;
		Pen pen;
		WPFShapeEffectRenderVisitor visitor;
		ContainerVisual mainVisual;
		float rotationAngle;
		float containerRotationAngle;
		bool groupShapeBlackAndWhitePrintMode;
		#region Properties
		protected Rect Bounds { get { return bounds; } }
		/// <summary>
		/// Created on first read and then reused, so later InitializeCore calls do not reach its
		/// geometry, pen or transform.
		/// </summary>
		internal protected WPFShapeEffectRenderVisitor EffectVisitor {
			get {
				if (visitor == null)
					visitor = CreateEffectsVisitor();
				return visitor;
			}
		}
		internal protected ContainerVisual MainVisual { get { return mainVisual; } }
		internal protected Brush Brush { get { return brush; } set { brush = value; } }
		protected abstract DrawingObject DrawingObject { get; }
		protected abstract ShapeProperties ShapeProperties { get; }
		protected abstract ShapeStyle ShapeStyle {get;}
		/// <summary>
		/// Connectors never take the group fill, even if their fill type is Group.
		/// </summary>
		internal protected virtual bool ApplyGroupFill {
			get {
				if (IsConnectorShape)
					return false;
				IDrawingFill fill = ShapeProperties.Fill;
				return fill != null && fill.FillType == DrawingFillType.Group;
			}
		}
		protected virtual bool IsConnectorShape { get { return false; } }
		protected float RotationAngle { get { return rotationAngle; } }
		/// <summary>
		/// True when either the shape's own flag or the flag passed in from an enclosing group is
		/// set.
		/// </summary>
		protected bool IsBlackAndWhitePrintMode { get { return ShapeProperties.BlackAndWhitePrintMode || this.groupShapeBlackAndWhitePrintMode; } } 
		protected bool GroupShapeBlackAndWhitePrintMode { get { return this.groupShapeBlackAndWhitePrintMode; } }
		#endregion
		protected DrawingRendererBase(Size size, float rotationAngle, float containerRotationAngle, bool groupShapeBlackAndWhitePrintMode) {
			this.bounds = new Rect(size);
			this.rotationAngle = rotationAngle;
			this.containerRotationAngle = containerRotationAngle;
			this.groupShapeBlackAndWhitePrintMode = groupShapeBlackAndWhitePrintMode;
		}
		/// <summary>
		/// Bounds are in layout units; the callback receives the width and height converted back to
		/// document model units.
		/// </summary>
		protected ModelShapeCustomGeometry GetCalculatedGeometry(IDrawingObject drawing, Func<float, float, ModelShapeCustomGeometry> calculate) {
			DocumentModelUnitToLayoutUnitConverter converter = drawing.DrawingObject.DocumentModel.ToDocumentLayoutUnitConverter;
			float widthModelUnits = converter.ToModelUnits((float)Bounds.Width);
			float heightModelUnits = converter.ToModelUnits((float)Bounds.Height);
			return calculate(widthModelUnits, heightModelUnits);
		}
		/// <summary>
		/// In black-and-white print mode a null brush or pen stays null, so "no fill" or "no
		/// outline" survives. Otherwise the brush becomes the given substitute and the pen becomes
		/// black at its original thickness.
		/// </summary>
		protected void InitializeCore(IShapeGeometryInfo geometryInfo, Brush brush, Pen pen, Brush blackAndWhiteModeBrush) {
			if (IsBlackAndWhitePrintMode) {
				if (brush != null)
					brush = blackAndWhiteModeBrush;
				if (pen != null)
					pen = new Pen(Brushes.Black, pen.Thickness);
			}
			InitializeCore(geometryInfo, brush, pen);
		}
		protected void InitializeCore(IShapeGeometryInfo geometryInfo, Brush brush, Pen pen) {
			this.geometryInfo = geometryInfo;
			this.brush = brush;
			this.pen = pen;
		}
		/// <summary>
		/// Without effects the visual is the core drawing alone. With effects, the EffectVisitor
		/// read here creates the visitor field that CreateMainEffectsVisual and
		/// CreateReflectionVisual read directly.
		/// </summary>
		public ContainerVisual CreateVisual(bool renderEffects) {
			Brush brush = GetFinalBrush(this.bounds);
			if (renderEffects)
				return CreateVisualWithEffects(brush, EffectVisitor);
			return CreateVisualCore(this.bounds, brush, this.pen, this.geometryInfo, false);
		}
		protected virtual Brush GetFinalBrush(Rect bounds) {
			return brush;
		}
		protected abstract DrawingVisual CreateVisualCore(Rect bounds, Brush brush, Pen pen, IShapeGeometryInfo geometryInfo, bool parentIsRendered);
		WPFShapeEffectRenderVisitor CreateEffectsVisitor() {
			Transform2D transform = DrawingObject.Transform2D;
			// The shape and container angles are summed and wrapped, e.g. 300 + 90 = 390, which %
			// 360 gives 30.
			float combinedRotationAngle = (rotationAngle + containerRotationAngle) % 360;
			Matrix transformMatrix = DrawingTransformHelper.GetTransformMatrix(bounds, combinedRotationAngle, transform.FlipH, transform.FlipV);
			WPFShapeEffectRenderVisitor visitor = new WPFShapeEffectRenderVisitor(transform.DocumentModel, geometryInfo, pen, transformMatrix);
			visitor.IsConnectorShape = IsConnectorShape;
			return visitor;
		}
		/// <summary>
		/// The shape's own effect list wins when ApplyEffectList is set. Otherwise the theme effect
		/// style picked by the shape style's EffectReferenceIdx is used. With neither, no effect is
		/// visited.
		/// </summary>
		void PopulateEffects(WPFShapeEffectRenderVisitor effectVisitor, ShapeProperties shapeProperties, ShapeStyle shapeStyle) {
			DrawingEffectCollection effects = null;
			ContainerEffect containerEffect = shapeProperties.EffectStyle.ContainerEffect;
			if (containerEffect.ApplyEffectList)
				effects = containerEffect.Effects;
			else if (shapeStyle != null) {
				DrawingEffectStyle style = shapeProperties.DocumentModel.OfficeTheme.FormatScheme.GetEffectStyle(shapeStyle.EffectReferenceIdx);
				if (style != null && style.ContainerEffect.ApplyEffectList)
					effects = style.ContainerEffect.Effects;
			}
			if (effects == null)
				return;
			PopulateEffects(effectVisitor, effects);
		}
		internal void PopulateEffects(WPFShapeEffectRenderVisitor effectVisitor, DrawingEffectCollection effects) {
			// Sorting a copy leaves the document's effect order untouched while the comparer
			// decides the visiting order.
			List<IDrawingEffect> sortedEffects = new List<IDrawingEffect>(effects.InnerList);
			sortedEffects.Sort(new ShapeEffectComparer());
			foreach (IDrawingEffect effect in sortedEffects)
				effect.Visit(effectVisitor);
		}
		ContainerVisual CreateVisualWithEffects(Brush brush, WPFShapeEffectRenderVisitor visitor) {
			// The visitor needs the fill brush and print mode before the effects are visited.
			visitor.ParentFillBrush = brush;
			visitor.BlackAndWhitePrintMode = IsBlackAndWhitePrintMode;
			PopulateEffects(visitor, ShapeProperties, ShapeStyle);
			this.mainVisual = CreateMainVisual(brush);
			ContainerVisual shadowContainer = new ContainerVisual();
			// The shadow is added first, so it sits beneath the main visual.
			Visual shadowVisual = visitor.CalculateShadow(mainVisual);
			if (shadowVisual != null)
				shadowContainer.Children.Add(shadowVisual);
			shadowContainer.Children.Add(mainVisual);
			return CreateReflectionVisual(shadowContainer);
		}
		protected virtual ContainerVisual CreateReflectionVisual(ContainerVisual shadowContainer) {
			ContainerVisual reflectContainer = new ContainerVisual();
			// Reflects the shadow container, so the reflection includes the shadow. It is added
			// first and so lies behind.
			Visual reflectVisual = this.visitor.CalculateReflection(shadowContainer);
			if (reflectVisual != null)
				reflectContainer.Children.Add(reflectVisual);
			reflectContainer.Children.Add(shadowContainer);
			return reflectContainer;
		}
		ContainerVisual CreateMainVisual(Brush brush) {
			ContainerVisual container = new ContainerVisual();
			ContainerVisual main = CreateMainEffectsVisual();
			if (main != null)
				container.Children.Add(main);
			// Effect visuals go in first and render underneath the shape. ParentIsRendered, as set
			// by the visited effects, is passed on to the core drawing.
			container.Children.Add(CreateVisualCore(bounds, brush, pen, geometryInfo, visitor.ParentIsRendered));
			return container; 
		}
		internal protected ContainerVisual CreateMainEffectsVisual() {
			if (this.visitor.Effects.Count == 0)
				return null;
			ContainerVisual mainVisual = new ContainerVisual();
			foreach (Visual visual in this.visitor.Effects)
				mainVisual.Children.Add(visual);
			return mainVisual;	
		}
	}
}
