// Stand-in for the DevExpress.Xpf.Map namespace (DevExpress.Xpf.Map.v19.1): the map control with image (tile)
// and vector layers, pushpins, tile providers and options. No tile is fetched or drawn: the map keeps its layers,
// items, centre and zoom, and a tile source answers the tile address it is asked for.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Windows.Media;
using DevExpress.Map;

[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/map", "DevExpress.Xpf.Map")]

namespace DevExpress.Xpf.Map
{
    public enum NavigationElementHorizontalAlignment { Left, Right }
    public enum NavigationElementVerticalAlignment { Top, Bottom }

    /// <summary>A point in latitude (Y) and longitude (X).</summary>
    public class GeoPoint : CoordPoint
    {
        public GeoPoint() : base(0, 0) { }
        public GeoPoint(double latitude, double longitude) : base(longitude, latitude) { }
        public double Latitude { get { return GetY(); } set { Y = value; } }
        public double Longitude { get { return GetX(); } set { X = value; } }
    }

    public abstract class MapDependencyObject : Freezable
    {
        protected abstract MapDependencyObject CreateObject();
        protected override Freezable CreateInstanceCore() { return CreateObject(); }
    }

    public abstract class ProjectionBase : MapDependencyObject { }

    public class EllipticalMercatorProjection : ProjectionBase
    {
        protected override MapDependencyObject CreateObject() { return new EllipticalMercatorProjection(); }
    }

    public class SphericalMercatorProjection : ProjectionBase
    {
        protected override MapDependencyObject CreateObject() { return new SphericalMercatorProjection(); }
    }

    /// <summary>Gives the address of each tile of a tiled map.</summary>
    public abstract class MapTileSourceBase
    {
        protected MapTileSourceBase(int imageWidth, int imageHeight, int tileWidth, int tileHeight)
        { ImageWidth = imageWidth; ImageHeight = imageHeight; TileWidth = tileWidth; TileHeight = tileHeight; }
        public int ImageWidth { get; private set; }
        public int ImageHeight { get; private set; }
        public int TileWidth { get; private set; }
        public int TileHeight { get; private set; }
        public abstract Uri GetTileByZoomLevel(int zoomLevel, long tilePositionX, long tilePositionY);
    }

    public class MapWebRequestEventArgs : EventArgs
    {
        public MapWebRequestEventArgs(Uri uri) { Uri = uri; }
        public Uri Uri { get; private set; }
        public string Referer { get; set; }
        public string UserAgent { get; set; }
    }
    public delegate void MapWebRequestEventHandler(object sender, MapWebRequestEventArgs e);

    public abstract class MapDataProviderBase : MapDependencyObject
    {
        public MapTileSourceBase TileSource { get; private set; }
        public abstract ProjectionBase Projection { get; }
        protected void SetTileSource(MapTileSourceBase source) { TileSource = source; }
        public virtual Size GetMapSizeInPixels(double zoomLevel) { return new Size(Math.Pow(2, zoomLevel) * 256, Math.Pow(2, zoomLevel) * 256); }
    }

    /// <summary>OpenStreetMap tiles: the address comes from TileUriTemplate; WebRequest lets handlers set the request headers.</summary>
    public class OpenStreetMapDataProvider : MapDataProviderBase
    {
        readonly ProjectionBase projection = new SphericalMercatorProjection();
        public string TileUriTemplate { get; set; } = "http://{subdomain}.tile.openstreetmap.org/{tileLevel}/{tileX}/{tileY}.png";
        public override ProjectionBase Projection { get { return projection; } }
        public event MapWebRequestEventHandler WebRequest;
        protected override MapDependencyObject CreateObject() { return new OpenStreetMapDataProvider(); }

        /// <summary>The tile's address, after the WebRequest handlers had their say.</summary>
        public MapWebRequestEventArgs RequestTile(int zoomLevel, long x, long y)
        {
            var uri = new Uri(TileUriTemplate.Replace("{subdomain}", "abc".Substring((int)((x + y) % 3), 1))
                .Replace("{tileLevel}", zoomLevel.ToString()).Replace("{tileX}", x.ToString()).Replace("{tileY}", y.ToString()));
            var e = new MapWebRequestEventArgs(uri);
            WebRequest?.Invoke(this, e);
            return e;
        }
    }

    public abstract class LayerBase : Control
    {
        public MapControl Map { get; internal set; }
    }

    public class ImageLayer : LayerBase
    {
        public MapDataProviderBase DataProvider { get; set; }
    }

    public class MapItem : DependencyObject
    {
        public object Information { get; set; }
        public bool Visible { get; set; } = true;
    }

    public class MapPushpin : MapItem
    {
        public GeoPoint Location { get; set; }
        public string Text { get; set; }
        public Brush Brush { get; set; }
    }

    public class MapItemCollection : ObservableCollection<MapItem> { }

    public class MapItemStorage : DependencyObject
    {
        public MapItemCollection Items { get; } = new MapItemCollection();
    }

    public class VectorLayer : LayerBase
    {
        /// <summary>The map point under a point of the layer, by the owning map's centre and zoom (spherical Mercator, 256-pixel tiles).</summary>
        public GeoPoint ScreenToGeoPoint(Point point)
        {
            var map = Map;
            var c = map == null ? new GeoPoint() : map.CenterPoint;
            double zoom = map == null ? 1 : map.ZoomLevel, size = 256 * Math.Pow(2, zoom);
            double cx = (c.Longitude + 180) / 360 * size;
            double sin = Math.Sin(c.Latitude * Math.PI / 180);
            double cy = (0.5 - Math.Log((1 + sin) / (1 - sin)) / (4 * Math.PI)) * size;
            double x = cx + point.X - ActualWidth / 2, y = cy + point.Y - ActualHeight / 2;
            double lon = x / size * 360 - 180;
            double lat = 90 - 360 * Math.Atan(Math.Exp((y / size - 0.5) * 2 * Math.PI)) / Math.PI;
            return new GeoPoint(lat, lon);
        }
        public MapItemStorage Data { get; set; }
    }

    public class LayerCollection : ObservableCollection<LayerBase> { }

    public class ScalePanelOptions
    {
        public bool Visible { get; set; } = true;
        public bool ShowMilesScale { get; set; } = true;
        public bool ShowKilometersScale { get; set; } = true;
        public NavigationElementHorizontalAlignment HorizontalAlignment { get; set; }
        public NavigationElementVerticalAlignment VerticalAlignment { get; set; }
        public Thickness Margin { get; set; }
    }

    public class CoordinatesPanelOptions
    {
        public bool Visible { get; set; } = true;
    }

    public class MapItemSelectionChangedEventArgs : RoutedEventArgs
    {
        public MapItemSelectionChangedEventArgs(List<object> selection) { Selection = selection; }
        public List<object> Selection { get; private set; }
    }
    public delegate void MapItemSelectionChangedEventHandler(object sender, MapItemSelectionChangedEventArgs e);

    public class MapHitInfo
    {
        public MapHitInfo(Point point, object item) { HitPoint = point; HitObjects = item == null ? new object[0] : new[] { item }; }
        public Point HitPoint { get; private set; }
        public object[] HitObjects { get; private set; }
        public bool InMapPushpin { get { return HitObjects.Length > 0 && HitObjects[0] is MapPushpin; } }
        public MapPushpin MapPushpin { get { return InMapPushpin ? (MapPushpin)HitObjects[0] : null; } }
    }

    /// <summary>The map: its layers, centre, zoom and selected items.</summary>
    [ContentProperty("Layers")]
    public class MapControl : Control
    {
        readonly List<object> selected = new List<object>();
        public MapControl() { Layers.CollectionChanged += (s, e) => { if (e.NewItems != null) foreach (LayerBase l in e.NewItems) l.Map = this; }; }
        public LayerCollection Layers { get; } = new LayerCollection();
        /// <summary>
        /// CenterPoint and ZoomLevel are plain properties in this stub, so a XAML Binding cannot
        /// target them and nothing is told when they change, unlike DevExpress, where they are
        /// dependency properties.
        /// </summary>
        public GeoPoint CenterPoint { get; set; } = new GeoPoint();
        public double ZoomLevel { get; set; } = 1;
        public double MinZoomLevel { get; set; } = 1;
        public double MaxZoomLevel { get; set; } = 20;
        public bool EnableScrolling { get; set; } = true;
        public bool EnableZooming { get; set; } = true;
        /// <summary>Nothing is drawn, so a point hits the selected item, if any.</summary>
        public MapHitInfo CalcHitInfo(Point point) { return new MapHitInfo(point, selected.Count > 0 ? selected[0] : null); }
        public ScalePanelOptions ScalePanelOptions { get; set; } = new ScalePanelOptions();
        public CoordinatesPanelOptions CoordinatesPanelOptions { get; set; } = new CoordinatesPanelOptions();
        public IList<object> SelectedItems { get { return selected; } }
        public event MapItemSelectionChangedEventHandler SelectionChanged;

        /// <summary>Makes the item the selection and raises SelectionChanged.</summary>
        public void SelectItem(object item)
        {
            selected.Clear();
            if (item != null) selected.Add(item);
            SelectionChanged?.Invoke(this, new MapItemSelectionChangedEventArgs(new List<object>(selected)));
        }

        public void ZoomToFit(IEnumerable<MapItem> items) { ZoomToFit(items, 0); }

        /// <summary>Centres the map on the pushpins of the items.</summary>
        public void ZoomToFit(IEnumerable<MapItem> items, double paddingFactor)
        {
            // Unlike DevExpress, which also changes the zoom level so the items fit in view, this
            // stub leaves ZoomLevel as it is and ignores paddingFactor. It only moves CenterPoint
            // to the mean latitude and longitude of the pushpins that have a location, and it does
            // nothing when there are none.
            var pts = System.Linq.Enumerable.ToList(System.Linq.Enumerable.Where(System.Linq.Enumerable.OfType<MapPushpin>(items), p => p.Location != null));
            if (pts.Count == 0) return;
            CenterPoint = new GeoPoint(System.Linq.Enumerable.Average(pts, p => p.Location.Latitude), System.Linq.Enumerable.Average(pts, p => p.Location.Longitude));
        }
    }
}
