' Wraps the DevExpress map control with an OpenStreetMap tile background, a vector layer for
' pushpins, and a read-only coordinates dialog. The constructor builds the layer stack once.
' AddPushpin then puts items into the shared Storage, which the vector layer draws. Selection
' changes are cached in mSelection, so opening the context menu with exactly one item selected
' shows that item's name and latitude/longitude. Every tile request passes through the WebRequest
' handler, which sets its referer and user-agent headers.
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Map
Imports DevExpress.Xpf.Map

Public Class MapControlExt
    Inherits MapControl

    Private VectorLayer As VectorLayer
    Public Storage As MapItemStorage
    Dim mSelection As List(Of Object)
    ''' <summary>
    ''' Declared WithEvents so that the WebRequest handler at the end of the class is wired to this
    ''' provider.
    ''' </summary>
    Private WithEvents OSMDataProvider As OpenStreetMapDataProvider

    Public Sub New()
        MyBase.New()

        IsManipulationEnabled = True
        Dim coordinatesOptions As New CoordinatesPanelOptions()
        coordinatesOptions.Visible = False
        CoordinatesPanelOptions = coordinatesOptions

        Dim parameters As New ScalePanelOptions()
        parameters.ShowMilesScale = False
        parameters.VerticalAlignment = NavigationElementVerticalAlignment.Bottom
        parameters.HorizontalAlignment = NavigationElementHorizontalAlignment.Left
        parameters.Margin = New Thickness(16, 16, 16, 0)

        ScalePanelOptions = parameters


        OSMDataProvider = New OpenStreetMapDataProvider() With {
            .TileUriTemplate = "http://{subdomain}.tile.openstreetmap.org/{tileLevel}/{tileX}/{tileY}.png"
        }
        ' The tile layer is added before the vector layer, so pushpins are drawn above the map
        ' imagery.
        Dim imageLayer As New ImageLayer() With {
            .DataProvider = OSMDataProvider
        }
        Layers.Add(imageLayer)

        VectorLayer = New VectorLayer()

        Storage = New MapItemStorage()

        ' Because the vector layer is bound to Storage, anything added to Storage.Items appears on
        ' the map, whether it comes from AddPushpin or from outside callers through the public
        ' field.
        VectorLayer.Data = Storage

        Layers.Add(VectorLayer)


        CenterPoint = New GeoPoint(CommonConstants.CapitalLatitude(), CommonConstants.CapitalLongitude())

        ZoomLevel = 15
    End Sub

    ''' <summary>
    ''' Returns the new pushpin so callers can change or remove it later. When Information is set,
    ''' it takes priority over Text as the name shown in the coordinates dialog.
    ''' </summary>
    Public Function AddPushpin(colorBrush As System.Windows.Media.Brush, Latitude As Double, Longitude As Double, ByVal Text As String, ByVal Information As Object) As MapPushpin
        Dim Pushpin = New MapPushpin()
        Pushpin.Brush = colorBrush
        Pushpin.Location = New GeoPoint(Latitude, Longitude)
        Pushpin.Text = Text
        Pushpin.Information = Information
        Storage.Items.Add(Pushpin)

        Return Pushpin
    End Function

    Private Sub mSelectionChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Map.MapItemSelectionChangedEventArgs) Handles MyBase.SelectionChanged
        mSelection = e.Selection
    End Sub

    Private Sub mContextMenuOpening(ByVal sender As System.Object, ByVal e As ContextMenuEventArgs) Handles Me.ContextMenuOpening
        ' The dialog opens only when exactly one item is selected; with no selection or several,
        ' the context menu opens without it.
        If Not mSelection Is Nothing AndAlso mSelection.Count = 1 Then
            ShowGeoCoordinates(mSelection(0))
        End If
    End Sub

    Private Sub ShowGeoCoordinates(ByVal pp As MapPushpin)
        If pp Is Nothing OrElse pp.Location Is Nothing Then Return
        Dim w As DialogWindow = New DialogWindow(Nothing)
        w.Caption = QuataVik.Core.Resources.GeoCoordinates
        w.Mode = DialogWindowMode.ViewMode

        ' The name row appears only when there is Information or non-blank Text, so a pin whose
        ' Text is only whitespace gets just the coordinates row.
        If (pp.Information IsNot Nothing OrElse Not String.IsNullOrWhiteSpace(pp.Text)) Then
            Dim NameControl = w.AddStringControl("Name", QuataVik.Core.Resources.Name, 100, False, False)
            NameControl.IsReadOnly = True
            NameControl.Text = If(pp.Information IsNot Nothing, pp.Information.ToString(), pp.Text)
        End If

        Dim GeoCoordinatesControl = w.AddStringControl("GeoCoordinates", String.Format("{0}, {1}", QuataVik.Core.Resources.Latitude, QuataVik.Core.Resources.Longitude), 30, False, False)
        GeoCoordinatesControl.IsReadOnly = True
        ' On a GeoPoint, GetY is latitude and GetX is longitude, so a pin at latitude 52.5,
        ' longitude 13.4 shows "52.5, 13.4", matching the label order.
        GeoCoordinatesControl.Text = pp.Location.GetY().ToString() + ", " + pp.Location.GetX().ToString()

        w.SetFocusOnActivation = GeoCoordinatesControl

        w.ShowDialog()
        w = Nothing
    End Sub

    Private Sub OSMDataProvider_WebRequest(ByVal sender As Object, ByVal e As MapWebRequestEventArgs) Handles OSMDataProvider.WebRequest
        e.Referer = "https://www.openstreetmap.org/"
        e.UserAgent = "mapclient.example"
    End Sub

End Class
