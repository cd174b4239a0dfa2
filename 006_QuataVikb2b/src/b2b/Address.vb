' Holds an address record with an optional geographic position and two stored text forms,
' exchanged through data-contract serialization with change notification. Id through Street are
' required in incoming data. House, Apartment, PostCode, Location, IsCity and both text forms may
' be missing. Setters raise PropertyChanged only when the value differs: reference types are
' compared by identity and value types by Equals. AsString and AsStringWithoutDistrict are stored
' exactly as given and are not rebuilt when Country, City, District or other parts change. They
' can therefore disagree with those parts until they are set again.
Imports System.CodeDom.Compiler
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace b2b
''' <summary>
''' Հասցե
''' </summary>
<Serializable> _
<DebuggerStepThrough> _
<GeneratedCode("System.Runtime.Serialization", "4.0.0.0")> _
<DataContract(Name:="Address", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/")> _
Friend Class Address
    Implements IExtensibleDataObject, INotifyPropertyChanged

    <NonSerialized> _
    Private extensionDataField As ExtensionDataObject
    ''' <summary>
    ''' Id has no Order and is written first. Country through Street follow with Orders 1 to 5, and
    ''' all six are IsRequired, so deserializing data that lacks any of them throws. The optional
    ''' members continue at Orders 6 to 12.
    ''' </summary>
    Private IdField As Integer
    Private CountryField As String
    Private RegionField As String
    Private CityField As String
    Private DistrictField As String
    Private StreetField As String
    <OptionalField> _
    Private HouseField As String
    <OptionalField> _
    Private ApartmentField As String
    <OptionalField> _
    Private PostCodeField As String
    ''' <summary>
    ''' Holds a reference to a separate GeoLocation. Changes inside that object raise events on the
    ''' GeoLocation, not on this Address.
    ''' </summary>
    <OptionalField> _
    Private LocationField As GeoLocation
    ''' <summary>
    ''' Nothing, False and True are three distinct states here; a missing element leaves Nothing.
    ''' </summary>
    <OptionalField> _
    Private IsCityField As Boolean?
    <OptionalField> _
    Private AsStringField As String
    <OptionalField> _
    Private AsStringWithoutDistrictField As String

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Kept by the serializer for elements outside this contract and written back on output;
    ''' assigning it raises no PropertyChanged.
    ''' </summary>
    Public Property ExtensionData As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
        Get
            Return extensionDataField
        End Get
        Set(value As ExtensionDataObject)
            extensionDataField = value
        End Set
    End Property

    ''' <summary>
    ''' Նույնականացումը
    ''' </summary>
    <DataMember(IsRequired:=True)> Friend Property Id As Integer
        Get
            Return IdField
        End Get
        Set(value As Integer)
            ' Integer Equals compares values, so reassigning the same Id raises nothing.
            If Not IdField.Equals(value) Then
                IdField = value
                RaisePropertyChanged("Id")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Պետություն
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=1)> Friend Property Country As String
        Get
            Return CountryField
        End Get
        Set(value As String)
            ' Reference comparison: assigning a new string instance with the same text as before
            ' still raises the event.
            If Not Object.ReferenceEquals(CountryField, value) Then
                CountryField = value
                RaisePropertyChanged("Country")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Մարզ 
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=2)> Friend Property Region As String
        Get
            Return RegionField
        End Get
        Set(value As String)
            If Not Object.ReferenceEquals(RegionField, value) Then
                RegionField = value
                RaisePropertyChanged("Region")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Քաղաք
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=3)> Friend Property City As String
        Get
            Return CityField
        End Get
        Set(value As String)
            If Not Object.ReferenceEquals(CityField, value) Then
                CityField = value
                RaisePropertyChanged("City")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Շրջան
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=4)> Friend Property District As String
        Get
            Return DistrictField
        End Get
        Set(value As String)
            If Not Object.ReferenceEquals(DistrictField, value) Then
                DistrictField = value
                RaisePropertyChanged("District")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Փողոց
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=5)> Friend Property Street As String
        Get
            Return StreetField
        End Get
        Set(value As String)
            If Not Object.ReferenceEquals(StreetField, value) Then
                StreetField = value
                RaisePropertyChanged("Street")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Տուն
    ''' </summary>
    <DataMember(Order:=6)> Friend Property House As String
        Get
            Return HouseField
        End Get
        Set(value As String)
            If Not Object.ReferenceEquals(HouseField, value) Then
                HouseField = value
                RaisePropertyChanged("House")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Բնակարան
    ''' </summary>
    <DataMember(Order:=7)> Friend Property Apartment As String
        Get
            Return ApartmentField
        End Get
        Set(value As String)
            If Not Object.ReferenceEquals(ApartmentField, value) Then
                ApartmentField = value
                RaisePropertyChanged("Apartment")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Փոստային դասիչ
    ''' </summary>
    <DataMember(Order:=8)> Friend Property PostCode As String
        Get
            Return PostCodeField
        End Get
        Set(value As String)
            If Not Object.ReferenceEquals(PostCodeField, value) Then
                PostCodeField = value
                RaisePropertyChanged("PostCode")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Տեղորոշման տվյալներ
    ''' </summary>
    <DataMember(Order:=9)> Friend Property Location As GeoLocation
        Get
            Return LocationField
        End Get
        Set(value As GeoLocation)
            ' Compared by identity. A different GeoLocation with identical coordinates counts as a
            ' change, while editing the current one raises nothing here.
            If Not Object.ReferenceEquals(LocationField, value) Then
                LocationField = value
                RaisePropertyChanged("Location")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Օբյեկտը քաղաք էլ է:
    ''' </summary>
    <DataMember(Order:=10)> Friend Property IsCity As Boolean?
        Get
            Return IsCityField
        End Get
        Set(value As Boolean?)
            ' Nullable Equals: going from Nothing to False raises an event; going from False to
            ' False does not.
            If Not IsCityField.Equals(value) Then
                IsCityField = value
                RaisePropertyChanged("IsCity")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Սքրինգ հայտարարագիր
    ''' </summary>
    <DataMember(Order:=11)> Friend Property AsString As String
        Get
            Return AsStringField
        End Get
        Set(value As String)
            ' Reference comparison here too. Rebuilding the same text into a new string raises a
            ' notification even though the content is unchanged.
            If Not Object.ReferenceEquals(AsStringField, value) Then
                AsStringField = value
                RaisePropertyChanged("AsString")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Սքրինգ հայտարարագիր առանց շրջանի
    ''' </summary>
    <DataMember(Order:=12)> Friend Property AsStringWithoutDistrict As String
        Get
            Return AsStringWithoutDistrictField
        End Get
        Set(value As String)
            ' Set on its own; District changes do not update it.
            If Not Object.ReferenceEquals(AsStringWithoutDistrictField, value) Then
                AsStringWithoutDistrictField = value
                RaisePropertyChanged("AsStringWithoutDistrict")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Every setter funnels through here. The passed name must match the property name for bound
    ''' consumers to refresh the right value.
    ''' </summary>
    Protected Sub RaisePropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

End Class

End Namespace
