// Stand-in for DevExpress.Office.Drawing (DevExpress.Office.v19.1.Core): the drawing model of shapes and pictures
// (transform, fill, outline, effects, text body, theme) as values; nothing is drawn here.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using DevExpress.Export.Xl;
using DevExpress.Office.Model;

namespace DevExpress.Office.Drawing
{
    /// <summary>Model units are twips (1440 per inch), layout units device-independent pixels (96 per inch).</summary>
    public class DocumentModelUnitToLayoutUnitConverter
    {
        public float ToLayoutUnits(float value) { return value * 96f / 1440f; }
        public float ToModelUnits(float value) { return value * 1440f / 96f; }
    }

    /// <summary>Place, size, rotation (in 60000ths of a degree) and flips of a drawing.</summary>
    public class Transform2D
    {
        public Transform2D(DocumentModelBase documentModel) { DocumentModel = documentModel; }
        public DocumentModelBase DocumentModel { get; private set; }
        public float OffsetX { get; set; }
        public float OffsetY { get; set; }
        public float Cx { get; set; }
        public float Cy { get; set; }
        public int Rotation { get; set; }
        public bool FlipH { get; set; }
        public bool FlipV { get; set; }
        public float GetRotationAngleInDegrees() { return Rotation / 60000f; }
    }

    public enum DrawingFillType { Automatic, None, Solid, Gradient, Pattern, Picture, Group }
    public enum ShapePreset { Rect, TextBox, Line, StraightConnector1 }
    public enum SchemeColorValues { Empty, Bg1, Tx1, Bg2, Tx2, Accent1 }
    public enum DrawingTextAlignmentType { Left, Center, Right, Justified, JustifiedLow, Distributed, ThaiDistributed }
    public enum DrawingTextAnchoringType { Top, Center, Bottom, Justified, Distributed }
    public enum DrawingTextVerticalTextType { Horizontal, Vertical, Vertical270, WordArtVertical, EastAsianVertical, MongolianVertical, WordArtVerticalRightToLeft }
    public enum DrawingTextWrappingType { None, Square }

    public interface IDrawingFillVisitor
    {
        void Visit(DrawingSolidFill fill);
        void Visit(DrawingBlipFill fill);
    }
    public interface IDrawingFill
    {
        DrawingFillType FillType { get; }
        void Visit(IDrawingFillVisitor visitor);
    }
    /// <summary>No fill of its own: Automatic (the style's), None or Group (the group's).</summary>
    public class DrawingFill : IDrawingFill
    {
        public DrawingFill(DrawingFillType fillType) { FillType = fillType; }
        public DrawingFillType FillType { get; private set; }
        public void Visit(IDrawingFillVisitor visitor) { }
    }
    public class DrawingSolidFill : IDrawingFill
    {
        public DrawingSolidFill(Color color) { Color = color; }
        public Color Color { get; set; }
        public DrawingFillType FillType { get { return DrawingFillType.Solid; } }
        public void Visit(IDrawingFillVisitor visitor) { visitor.Visit(this); }
    }
    /// <summary>A picture fill: the image bytes.</summary>
    public class DrawingBlipFill : IDrawingFill
    {
        public byte[] Image { get; set; }
        public DrawingFillType FillType { get { return DrawingFillType.Picture; } }
        public void Visit(IDrawingFillVisitor visitor) { visitor.Visit(this); }
    }

    public interface IDrawingEffectVisitor { }
    public interface IDrawingEffect { void Visit(IDrawingEffectVisitor visitor); }
    public class DrawingEffectCollection { public List<IDrawingEffect> InnerList { get; } = new List<IDrawingEffect>(); }
    public class ContainerEffect
    {
        public bool ApplyEffectList { get; set; }
        public DrawingEffectCollection Effects { get; } = new DrawingEffectCollection();
    }
    public class DrawingEffectStyle { public ContainerEffect ContainerEffect { get; } = new ContainerEffect(); }

    public class DrawingColorModelInfo
    {
        public SchemeColorValues SchemeColor { get; private set; }
        public Color Rgb { get; private set; }
        public static DrawingColorModelInfo CreateScheme(SchemeColorValues value) { return new DrawingColorModelInfo { SchemeColor = value }; }
        public static DrawingColorModelInfo CreateRgb(Color rgb) { return new DrawingColorModelInfo { Rgb = rgb }; }
    }
    /// <summary>A color given as RGB or as a theme color; FinalColor resolves it through the theme.</summary>
    public class DrawingColor
    {
        readonly DocumentModelBase documentModel;
        readonly DrawingColorModelInfo info;
        public DrawingColor(DocumentModelBase documentModel, DrawingColorModelInfo info) { this.documentModel = documentModel; this.info = info; }
        public static DrawingColor Create(DocumentModelBase documentModel, DrawingColorModelInfo info) { return new DrawingColor(documentModel, info); }
        public bool IsEmpty { get { return info == null || (info.SchemeColor == SchemeColorValues.Empty && info.Rgb.IsEmpty); } }
        public Color FinalColor
        {
            get
            {
                if (info == null) return Color.Empty;
                if (info.SchemeColor == SchemeColorValues.Empty) return info.Rgb;
                return documentModel == null ? Color.Empty : documentModel.OfficeTheme.Colors.GetColor(info.SchemeColor);
            }
        }
    }

    public class Outline
    {
        public IDrawingFill Fill { get; set; } = new DrawingFill(DrawingFillType.Automatic);
        /// <summary>Width in model units; 0 keeps the style's line.</summary>
        public float Width { get; set; }
        public bool HasHeadArrow { get; set; }
        public bool HasTailArrow { get; set; }
        public bool IsDefault { get { return Fill.FillType == DrawingFillType.Automatic && Width == 0 && !HasHeadArrow && !HasTailArrow; } }
    }

    public class ShapeProperties
    {
        public ShapeProperties(DocumentModelBase documentModel) { DocumentModel = documentModel; }
        public DocumentModelBase DocumentModel { get; private set; }
        public IDrawingFill Fill { get; set; }
        public Outline Outline { get; } = new Outline();
        public DrawingEffectStyle EffectStyle { get; } = new DrawingEffectStyle();
        public ShapePreset ShapeType { get; set; }
        public bool BlackAndWhitePrintMode { get; set; }
        public bool IsConnectionShape() { return ShapeType == ShapePreset.StraightConnector1; }
    }

    public class ShapeStyle
    {
        public ShapeStyle(DocumentModelBase documentModel) { DocumentModel = documentModel; FontColor = new DrawingColor(documentModel, null); }
        public DocumentModelBase DocumentModel { get; private set; }
        public int EffectReferenceIdx { get; set; }
        public XlFontSchemeStyles FontReferenceIdx { get; set; }
        public DrawingColor FontColor { get; set; }
    }

    /// <summary>Theme colors, effect styles and fonts of a document.</summary>
    public class OfficeTheme
    {
        public ThemeColors Colors { get; private set; } = new ThemeColors();
        public ThemeFormatScheme FormatScheme { get; private set; } = new ThemeFormatScheme();
        public ThemeFontScheme FontScheme { get; private set; } = new ThemeFontScheme();
        public OfficeTheme Clone()
        {
            var r = new OfficeTheme();
            foreach (var p in Colors.Colors) r.Colors.Colors[p.Key] = p.Value;
            r.FormatScheme.EffectStyles.AddRange(FormatScheme.EffectStyles);
            r.FontScheme.MajorTypeface = FontScheme.MajorTypeface;
            r.FontScheme.MinorTypeface = FontScheme.MinorTypeface;
            return r;
        }
    }
    public class ThemeColors
    {
        /// <summary>
        /// Only Tx1 and Bg1 are defined in this stub, so Bg2, Tx2 and Accent1 resolve to
        /// Color.Empty. A DrawingML theme color scheme defines all twelve scheme colors, so each of
        /// these resolves to a real color there.
        /// </summary>
        public Dictionary<SchemeColorValues, Color> Colors { get; } = new Dictionary<SchemeColorValues, Color> { { SchemeColorValues.Tx1, Color.Black }, { SchemeColorValues.Bg1, Color.White } };
        public Color GetColor(SchemeColorValues value) { Color c; return Colors.TryGetValue(value, out c) ? c : Color.Empty; }
    }
    public class ThemeFormatScheme
    {
        public List<DrawingEffectStyle> EffectStyles { get; } = new List<DrawingEffectStyle>();
        public DrawingEffectStyle GetEffectStyle(int index) { return index >= 0 && index < EffectStyles.Count ? EffectStyles[index] : null; }
    }
    public class ThemeFontScheme
    {
        public string MajorTypeface { get; set; } = "Calibri Light";
        public string MinorTypeface { get; set; } = "Calibri";
        /// <summary>
        /// The culture argument is ignored here, so every language gets the major or minor Latin
        /// typeface. A DrawingML font scheme also holds East Asian, complex-script and per-script
        /// faces, which are chosen by language.
        /// </summary>
        public string GetTypeface(XlFontSchemeStyles style, CultureInfo culture) { return style == XlFontSchemeStyles.Major ? MajorTypeface : MinorTypeface; }
    }

    /// <summary>A rectangle inside a shape, in layout units from the shape's top left.</summary>
    public class AdjustableRect
    {
        public Rectangle Bounds { get; set; }
    }
    /// <summary>The geometry of a shape at a size: where its text goes.</summary>
    public class ModelShapeCustomGeometry
    {
        public AdjustableRect ShapeTextRectangle { get; set; }
    }
    public static class ShapeRenderHelper
    {
        /// <summary>The text rectangle placed in the shape bounds; without one, the whole shape.</summary>
        public static Rectangle CalculateTextRect(AdjustableRect textRect, Rectangle shapeBounds, DocumentModelBase documentModel)
        {
            if (textRect == null || textRect.Bounds.IsEmpty) return shapeBounds;
            var r = textRect.Bounds;
            r.Offset(shapeBounds.Location);
            r.Intersect(shapeBounds);
            return r;
        }
    }

    public class DrawingTextFont { public string Typeface { get; set; } }
    public class DrawingTextCharacterOptions { public bool HasFontSize { get; set; } }
    public class DrawingTextCharacterProperties
    {
        public DrawingTextCharacterProperties(DocumentModelBase documentModel) { DocumentModel = documentModel; }
        public DocumentModelBase DocumentModel { get; private set; }
        public bool Bold { get; set; }
        public bool Italic { get; set; }
        public DrawingTextCharacterOptions Options { get; } = new DrawingTextCharacterOptions();
        /// <summary>In hundredths of a point; Options.HasFontSize says whether it is set.</summary>
        public int FontSize { get { return fontSize; } set { fontSize = value; Options.HasFontSize = true; } }
        int fontSize;
        public CultureInfo Language { get; set; } = CultureInfo.InvariantCulture;
        public DrawingTextFont Latin { get; } = new DrawingTextFont();
        public Outline Outline { get; } = new Outline();
        public IDrawingFill Fill { get; set; } = new DrawingFill(DrawingFillType.Automatic);
    }
    public interface IDrawingTextRun
    {
        string Text { get; }
        DrawingTextCharacterProperties RunProperties { get; }
    }
    public class DrawingTextRun : IDrawingTextRun
    {
        public DrawingTextRun(string text, DrawingTextCharacterProperties runProperties) { Text = text; RunProperties = runProperties; }
        public string Text { get; private set; }
        public DrawingTextCharacterProperties RunProperties { get; private set; }
    }
    public class DrawingTextRunCollection : List<IDrawingTextRun> { }
    public class DrawingTextParagraphProperties { public DrawingTextAlignmentType TextAlignment { get; set; } }
    public class DrawingTextParagraph
    {
        public DrawingTextRunCollection Runs { get; } = new DrawingTextRunCollection();
        public DrawingTextParagraphProperties ParagraphProperties { get; } = new DrawingTextParagraphProperties();
    }
    public class DrawingTextParagraphCollection : List<DrawingTextParagraph> { }
    /// <summary>Insets of the text from the shape's edges, in model units.</summary>
    public class DrawingTextInset
    {
        public DrawingTextInset(DocumentModelBase documentModel) { DocumentModel = documentModel; }
        public DocumentModelBase DocumentModel { get; private set; }
        public float Left { get; set; }
        public float Top { get; set; }
        public float Right { get; set; }
        public float Bottom { get; set; }
    }
    public class DrawingTextBodyProperties
    {
        public DrawingTextBodyProperties(DocumentModelBase documentModel) { Inset = new DrawingTextInset(documentModel); }
        public DrawingTextInset Inset { get; private set; }
        public DrawingTextVerticalTextType VerticalText { get; set; }
        public DrawingTextWrappingType TextWrapping { get; set; } = DrawingTextWrappingType.Square;
        public DrawingTextAnchoringType Anchor { get; set; }
    }
    public class DrawingTextProperties
    {
        public DrawingTextProperties(DocumentModelBase documentModel) { BodyProperties = new DrawingTextBodyProperties(documentModel); }
        public DrawingTextParagraphCollection Paragraphs { get; } = new DrawingTextParagraphCollection();
        public DrawingTextBodyProperties BodyProperties { get; private set; }
    }

    /// <summary>Paints a document on a drawing surface.</summary>
    public abstract class Painter { }
    /// <summary>Measures text with the fonts of a layout.</summary>
    public abstract class FontCacheManager
    {
        protected FontCacheManager(DocumentLayoutUnitConverter unitConverter) { UnitConverter = unitConverter; }
        public DocumentLayoutUnitConverter UnitConverter { get; private set; }
    }
}
