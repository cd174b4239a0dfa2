' Map data provider for the DevExpress map control that serves Yandex road tiles on an elliptical
' Mercator projection. The constructor creates the projection and a YandexTileSource; the tile
' source builds one tile URL per position and zoom, spreading requests over numbered servers.
Imports System.Globalization
Imports DevExpress.Xpf.Map
Imports System.ComponentModel
Imports System.Windows
Imports DevExpress.Xpf.Utils

Public Class YandexMapDataProvider
    Inherits MapDataProviderBase
    Private ReadOnly _projection As EllipticalMercatorProjection

    Public Overrides ReadOnly Property Projection As ProjectionBase
        Get
            Return _projection
        End Get
    End Property

    Public Sub New()
        _projection = New EllipticalMercatorProjection()
        SetTileSource(New YandexTileSource())
    End Sub

    Protected Overrides Function CreateObject() As MapDependencyObject
        Return New YandexMapDataProvider()
    End Function

    ''' <summary>
    ''' The map is square, 256 pixels per tile times 2 to the zoom: zoom 3 gives 8 × 256 = 2048
    ''' pixels per side.
    ''' </summary>
    Public Overrides Function GetMapSizeInPixels(zoomLevel As Double) As Size
        Return New Size(Math.Pow(2, zoomLevel) * YandexTileSource.tileSize, Math.Pow(2, zoomLevel) * YandexTileSource.tileSize)
    End Function
End Class

Public Class YandexTileSource
    Inherits MapTileSourceBase

    Const roadUrlTemplate As String = "http://{0}.maps.yandex.net/tiles?v=4.6.9&lang={2}&x={3}&y={4}&z={5}&l=map"
    Public Const maxZoomLevel As Integer = 17
    Public Const tileSize As Integer = 256

    ''' <summary>
    ''' Full size at the maximum zoom of 17: 131072 tiles × 256 = 33,554,432 pixels per side.
    ''' </summary>
    Private Shared imageWidth As Integer = CInt(Math.Pow(2, YandexTileSource.maxZoomLevel)) * tileSize
    Private Shared imageHeight As Integer = CInt(Math.Pow(2, YandexTileSource.maxZoomLevel)) * tileSize
    Public Property Language As String

    Public Sub New()
        MyBase.New(imageWidth, imageHeight, YandexTileSource.tileSize, YandexTileSource.tileSize)
        Language = "hy"
    End Sub


    Public Overrides Function GetTileByZoomLevel(zoomLevel As Integer, tilePositionX As Long, tilePositionY As Long) As Uri
        Dim uriString As String = roadUrlTemplate

        ' Placeholders are filled by plain text replacement with invariant-culture numbers; the
        ' host gets "vec0" plus a server number from 1 to 4.
        uriString = uriString.Replace("{0}", "vec0" + (GetServerNum(tilePositionX, tilePositionY, 4) + 1).ToString(CultureInfo.InvariantCulture))
        uriString = uriString.Replace("{2}", Me.Language)
        uriString = uriString.Replace("{3}", tilePositionX.ToString(CultureInfo.InvariantCulture))
        uriString = uriString.Replace("{4}", tilePositionY.ToString(CultureInfo.InvariantCulture))
        uriString = uriString.Replace("{5}", zoomLevel.ToString(CultureInfo.InvariantCulture))

        Return New Uri(uriString)
    End Function

    ''' <summary>
    ''' Computes (x + 2y) mod max; e.g. x=3, y=2, max=4 gives 7 mod 4 = 3, so the URL uses server 4
    ''' after the +1.
    ''' </summary>
    Protected Shared Function GetServerNum(tilePositionX As Long, tilePositionY As Long, max As Integer) As Integer
        Return CInt((tilePositionX + (2 * tilePositionY))) Mod max

    End Function
End Class
