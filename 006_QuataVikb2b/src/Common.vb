' Defines COM-visible, XML-serializable location and address types that copy their data out of the
' proxy types of the two service namespaces, b2b and b2bSubscriber. Each type has a public
' parameterless constructor, which XmlSerializer and COM creation require. It also has one Friend
' constructor per proxy type; that constructor copies the fields across and returns at once when
' handed Nothing. Address also stores the service's two preformatted address strings in private
' properties, which XmlSerializer skips, and the ToString overloads hand those strings back.
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization


<ComVisible(True), _
Guid("2DE66634-1B67-4E97-B310-64BF43A990D2"), _
ClassInterface(ClassInterfaceType.AutoDual), _
XmlRoot> _
Public Class GeoLocation
    Public Property Latitude As Double
    Public Property Longitude As Double
    Public Sub New()
        Latitude = 0
        Longitude = 0
    End Sub
    Friend Sub New(loc As b2b.GeoLocation)
        ' On Nothing both coordinates keep the Double default of zero.
        If loc Is Nothing Then Return
        Latitude = loc.Latitude
        Longitude = loc.Longitude
    End Sub
    Friend Sub New(loc As b2bSubscriber.GeoLocation)
        If loc Is Nothing Then Return
        Latitude = loc.Latitude
        Longitude = loc.Longitude
    End Sub
End Class

<ComVisible(True), _
Guid("9A0FA1FB-1614-4B08-925D-61A1D73AAD2C"), _
ClassInterface(ClassInterfaceType.AutoDual), _
XmlRoot> _
Public Class Address
    
    <XmlElement> _
    Public Property Country As String
    
    <XmlElement> _
    Public Property Region As String
    
    <XmlElement> _
    Public Property Commune As String
    
    <XmlElement> _
    Public Property City As String
    
    <XmlElement> _
    Public Property IsCity As Boolean
    
    <XmlElement> _
    Public Property Street As String
    
    <XmlElement> _
    Public Property House As String
    
    <XmlElement> _
    Public Property Apartment As String
    
    <XmlElement> _
    Public Property PostCode As String
    
    <XmlElement> _
    Public Property Latitude As Double
    
    <XmlElement> _
    Public Property Longitude As Double
    
    Private Property FullPath As String
    
    Private Property FullPathWithoutCommune As String
    
    Public Overrides Function ToString() As String
        Return FullPathWithoutCommune
    End Function
    
    Public Overloads Function ToString(includeCommune As Boolean) As String
        If Not includeCommune Then Return FullPathWithoutCommune
        Return FullPath
    End Function
    
    ''' <summary>
    ''' Strings start empty rather than Nothing, so ToString on a new address returns an empty
    ''' string, while IsCity, Latitude and Longitude keep False and zero.
    ''' </summary>
    Public Sub New()
        Country = String.Empty
        Region = String.Empty
        Commune = String.Empty
        City = String.Empty
        Street = String.Empty
        House = String.Empty
        Apartment = String.Empty
        PostCode = String.Empty
        FullPath = String.Empty
        FullPathWithoutCommune = String.Empty
    End Sub
    
    Friend Sub New(addr As b2b.Address)
        ' This constructor does not chain to New(), so on Nothing every string stays Nothing and
        ' both ToString overloads return Nothing.
        If addr Is Nothing Then Return
        Country = addr.Country
        Region = addr.Region
        ' The service's District becomes Commune, and its AsStringWithoutDistrict feeds the
        ' default ToString.
        Commune = addr.District
        City = addr.City
        ' IsCity is read through Value and Location is dereferenced, so the service object must
        ' carry both; if either is missing this line or the next throws instead of leaving a
        ' default.
        IsCity = addr.IsCity.Value
        Street = addr.Street
        House = addr.House
        Apartment = addr.Apartment
        PostCode = addr.PostCode
        Latitude = addr.Location.Latitude
        Longitude = addr.Location.Longitude
        FullPath = addr.AsString
        FullPathWithoutCommune = addr.AsStringWithoutDistrict
    End Sub
    
    ''' <summary>
    ''' Same mapping as the b2b overload, applied to the subscriber service's address type.
    ''' </summary>
    Friend Sub New(addr As b2bSubscriber.Address)
        If addr Is Nothing Then Return
        Country = addr.Country
        Region = addr.Region
        City = addr.City
        IsCity = addr.IsCity.Value
        Commune = addr.District
        Street = addr.Street
        House = addr.House
        Apartment = addr.Apartment
        PostCode = addr.PostCode
        Latitude = addr.Location.Latitude
        Longitude = addr.Location.Longitude
        FullPath = addr.AsString
        FullPathWithoutCommune = addr.AsStringWithoutDistrict
    End Sub
    
End Class
