// Stand-in for DevExpress.Office.Model (DevExpress.Office.v19.1.Core): the base of document models (unit converters,
// theme, services) and the colors of the model's color cache.
using System;
using System.Collections.Generic;
using System.Drawing;
using DevExpress.Office.Drawing;

namespace DevExpress.Office.Model
{
    public enum FontStyle { Regular, Bold, Italic, BoldItalic }

    public abstract class DocumentModelBase
    {
        readonly Dictionary<Type, object> services = new Dictionary<Type, object>();
        public DocumentLayoutUnitConverter LayoutUnitConverter { get; } = new DocumentLayoutUnitConverter();
        public DocumentModelUnitToLayoutUnitConverter ToDocumentLayoutUnitConverter { get; } = new DocumentModelUnitToLayoutUnitConverter();
        public bool AllowCjkCorrection { get; set; }
        public bool UseSystemFontQuality { get; set; }
        public OfficeTheme OfficeTheme { get; set; } = new OfficeTheme();
        public T GetService<T>() where T : class { object s; return services.TryGetValue(typeof(T), out s) ? (T)s : null; }
        public void AddService(Type serviceType, object service) { services[serviceType] = service; }
        public void RemoveService(Type serviceType) { services.Remove(serviceType); }
    }

    public abstract class DocumentModelBase<TFormat> : DocumentModelBase
    {
        /// <summary>The resolution the model lays out at.</summary>
        public static float Dpi { get { return 96f; } }
    }

    /// <summary>A color of the model: an RGB value.</summary>
    public class ColorModelInfo
    {
        public ColorModelInfo(Color rgb) { Rgb = rgb; }
        public Color Rgb { get; private set; }
        public Color ToRgb(Palette palette, ThemeColors colors) { return Rgb; }
        /// <summary>The index of the color in the cache, added when new.</summary>
        public static int GetColorIndex(ColorModelInfoCache cache, Color color)
        {
            int i = cache.FindIndex(c => c.Rgb == color);
            if (i >= 0) return i;
            cache.Add(new ColorModelInfo(color));
            return cache.Count - 1;
        }
        /// <summary>The default background is the empty color (no fill).</summary>
        public static int GetDefaultBackgroundColorIndex(ColorModelInfoCache cache) { return GetColorIndex(cache, Color.Empty); }
    }
    public class ColorModelInfoCache : List<ColorModelInfo> { }
    public class Palette { }
}
