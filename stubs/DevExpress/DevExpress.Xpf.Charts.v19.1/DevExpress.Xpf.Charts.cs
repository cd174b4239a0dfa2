// Stand-in for the DevExpress.Xpf.Charts namespace (DevExpress.Xpf.Charts.v19.1): the chart control with its
// diagrams, axes, series templates, titles, legend and palette. The chart keeps its parts and data; nothing is drawn.
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/charts", "DevExpress.Xpf.Charts")]

namespace DevExpress.Xpf.Charts
{
    public enum HorizontalPosition { Left, LeftOutside, Center, Right, RightOutside }
    public enum VerticalPosition { Top, TopOutside, Center, Bottom, BottomOutside }
    public enum LayoutDirection { Horizontal, Vertical }

    public class ChartElement : ContentControl { }

    public class Title : ChartElement
    {
        public Dock Dock { get; set; }
    }

    public class AxisTitle : ChartElement { }

    public class Legend : ChartElement
    {
        public HorizontalPosition HorizontalPosition { get; set; }
        public VerticalPosition VerticalPosition { get; set; }
        public Orientation Orientation { get; set; }
    }

    public class AxisLabel : ChartElement
    {
        public bool Visible { get; set; } = true;
        public string TextPattern { get; set; }
    }

    public class AxisBase : ChartElement
    {
        public AxisLabel Label { get; set; }
        public AxisTitle Title { get; set; }
        public bool Visible { get; set; } = true;
    }

    public class AxisX2D : AxisBase { }
    public class AxisY2D : AxisBase { }

    public abstract class Marker2DModel { }
    public class CrossMarker2DModel : Marker2DModel { }
    public abstract class Bar2DModel { }
    public class BorderlessSimpleBar2DModel : Bar2DModel { }

    /// <summary>A series: the members of the data rows that give its arguments and values.</summary>
    public class Series : ChartElement
    {
        /// <summary>
        /// These members are plain properties here, so a XAML Binding cannot target them, unlike
        /// DevExpress, where they are dependency properties; literal values and code assignments
        /// still work.
        /// </summary>
        public string ArgumentDataMember { get; set; }
        public string ValueDataMember { get; set; }
        public object DataSource { get; set; }
        public string DisplayName { get; set; }
        public bool ShowInLegend { get; set; } = true;
        public bool LabelsVisibility { get; set; }
    }

    public class LineSeries2D : Series
    {
        public bool MarkerVisible { get; set; }
        public Marker2DModel MarkerModel { get; set; }
    }

    public class BarSideBySideSeries2D : Series
    {
        public double BarWidth { get; set; } = 0.6;
        public Bar2DModel Model { get; set; }
    }

    public class PieSeries2D : Series { }
    public class PieSeries3D : Series { }

    public class SeriesCollection : ObservableCollection<Series> { }

    /// <summary>A diagram: its series, or a template that makes one series per SeriesDataMember value.</summary>
    public class Diagram : ChartElement
    {
        /// <summary>
        /// Nothing here creates series from SeriesTemplate and SeriesDataMember, so Series holds
        /// only the series added to it, whereas DevExpress generates one series for each
        /// SeriesDataMember value.
        /// </summary>
        public SeriesCollection Series { get; } = new SeriesCollection();
        public Series SeriesTemplate { get; set; }
        public string SeriesDataMember { get; set; }
    }

    public class XYDiagram2D : Diagram
    {
        public AxisX2D AxisX { get; set; }
        public AxisY2D AxisY { get; set; }
        public bool Rotated { get; set; }
    }

    public class SimpleDiagram2D : Diagram
    {
        public int Dimension { get; set; } = 3;
        public LayoutDirection LayoutDirection { get; set; }
    }

    public class SimpleDiagram3D : SimpleDiagram2D
    {
        public double ZoomPercent { get; set; } = 100;
    }

    public abstract class Palette { }
    public class Office2013Palette : Palette { }

    public class ChartControl : Control
    {
        public ObservableCollection<Title> Titles { get; } = new ObservableCollection<Title>();
        public Legend Legend { get; set; }
        public Diagram Diagram { get; set; }
        public Palette Palette { get; set; }
        public object DataSource { get; set; }
    }
}
