' Defines the internal data-contract types exchanged through the data-contract serializer: an
' actor, an address with its geo-location, and a price. Each type has a Friend constructor that
' copies from the matching public type. Every setter stores a value only when it differs from the
' current one and then raises PropertyChanged with the property's name. Strings, arrays, lists and
' object members are compared by reference, while numbers, dates and nullables are compared by
' value. ExtensionData keeps unknown incoming elements, and the DataMember Order and IsRequired
' settings fix the element sequence and which elements must be present.
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace b2bSubscriber
    <Serializable()>
    <DebuggerStepThrough()>
    <System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0")>
    <DataContract(Name:="ActorCombined", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/")>
    Friend Class ActorCombined
        Implements IExtensibleDataObject, INotifyPropertyChanged

        ''' <summary>
        ''' NonSerialized keeps this field out of binary serialization. The data-contract serializer
        ''' reaches it through ExtensionData instead: it fills it with unrecognised elements on read
        ''' and writes them back on write, so a round trip does not drop them.
        ''' </summary>
        <NonSerialized()>
        Private extensionDataField As ExtensionDataObject

        ''' <summary>
        ''' Unlike the fields below, this one has no OptionalField mark, so binary deserialization
        ''' expects it to be present, in line with Id being a required contract member.
        ''' </summary>
        Private IdField As Integer

        <OptionalField()>
        Private NameField As String

        <OptionalField()>
        Private TaxCodeField As String

        <OptionalField()>
        Private LogoField As Byte()

        <OptionalField()>
        Private MailAddressesField As List(Of String)

        <OptionalField()>
        Private PhoneNumbersField As List(Of String)

        <OptionalField()>
        Private WebsiteField As String

        <OptionalField()>
        Private BusinessAddressField As Address

        <OptionalField()>
        Private DescriptionField As String

        <OptionalField()>
        Private CommentField As String

        <OptionalField()>
        Private LastUpdateDateField As Nullable(Of DateTime)

        ''' <summary>
        ''' Copies every member from the public actor. The mail and phone arrays become new lists
        ''' through ToList, and Nothing stays Nothing. The argument a is read without a check, so it
        ''' must not be Nothing. Assignments go through the setters, but no handler can be attached
        ''' during construction, so the events they raise reach no one.
        ''' </summary>
        Friend Sub New(a As QuataVik.b2b.ActorCombined)
            Id = a.Id
            Name = a.Name
            TaxCode = a.TaxCode
            Logo = a.Logo
            MailAddresses = If(a.MailAddresses Is Nothing, Nothing, a.MailAddresses.ToList)
            PhoneNumbers = If(a.PhoneNumbers Is Nothing, Nothing, a.PhoneNumbers.ToList)
            Website = a.Website
            Description = a.Description
            Comment = a.Comment
            LastUpdateDate = a.LastUpdateDate

            ' A new Address is always created, even when a.BusinessAddress is Nothing. In that
            ' case the Address constructor copies nothing and leaves every member at its default.
            BusinessAddress = New Address(a.BusinessAddress)
        End Sub

        ''' <summary>
        ''' Set by the serializer on read with elements the contract does not define, and written
        ''' back on the next serialization.
        ''' </summary>
        Public Property ExtensionData() As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set(value As ExtensionDataObject)
                Me.extensionDataField = value
            End Set
        End Property

        ''' <summary>
        ''' IsRequired makes deserialization fail when the Id element is missing. Because it has no
        ''' Order, Id belongs to the unordered group that is written before every ordered member.
        ''' </summary>
        <DataMember(IsRequired:=True)>
        Friend Property Id As Integer
            Get
                Return Me.IdField
            End Get

            Set(value As Integer)
                ' Integers compare by value, so assigning 5 over 5 leaves the field alone and
                ' raises no event.
                If Not Me.IdField.Equals(value) Then
                    Me.IdField = value
                    Me.RaisePropertyChanged("Id")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Name and TaxCode also have no Order, so together with Id they lead the element sequence
        ''' alphabetically as Id, Name, TaxCode, followed by Logo at Order 3.
        ''' </summary>
        <DataMember()>
        Friend Property Name As String
            Get
                Return Me.NameField
            End Get

            Set(value As String)
                ' ReferenceEquals compares identity, not text. A different string instance with
                ' the same characters still replaces the field and raises PropertyChanged, while
                ' assigning Nothing over Nothing raises nothing.
                If Not Object.ReferenceEquals(Me.NameField, value) Then
                    Me.NameField = value
                    Me.RaisePropertyChanged("Name")
                End If
            End Set
        End Property

        <DataMember()>
        Friend Property TaxCode As String
            Get
                Return Me.TaxCodeField
            End Get

            Set(value As String)
                If Not Object.ReferenceEquals(Me.TaxCodeField, value) Then
                    Me.TaxCodeField = value
                    Me.RaisePropertyChanged("TaxCode")
                End If
            End Set
        End Property

        <DataMember(Order:=3)>
        Friend Property Logo As Byte()
            Get
                Return Me.LogoField
            End Get

            Set(value As Byte())
                ' The array is compared by reference. Editing the bytes of the current array and
                ' assigning that same array back counts as no change and raises no event.
                If Not Object.ReferenceEquals(Me.LogoField, value) Then
                    Me.LogoField = value
                    Me.RaisePropertyChanged("Logo")
                End If
            End Set
        End Property

        <DataMember(Order:=4)>
        Friend Property MailAddresses As List(Of String)
            Get
                Return Me.MailAddressesField
            End Get

            Set(value As List(Of String))
                ' Adding to or removing from the current list does not pass through this setter,
                ' so only assigning a different list instance raises PropertyChanged.
                If Not Object.ReferenceEquals(Me.MailAddressesField, value) Then
                    Me.MailAddressesField = value
                    Me.RaisePropertyChanged("MailAddresses")
                End If
            End Set
        End Property

        <DataMember(Order:=5)>
        Friend Property PhoneNumbers As List(Of String)
            Get
                Return Me.PhoneNumbersField
            End Get

            Set(value As List(Of String))
                If Not Object.ReferenceEquals(Me.PhoneNumbersField, value) Then
                    Me.PhoneNumbersField = value
                    Me.RaisePropertyChanged("PhoneNumbers")
                End If
            End Set
        End Property

        <DataMember(Order:=6)>
        Friend Property Website As String
            Get
                Return Me.WebsiteField
            End Get

            Set(value As String)
                If Not Object.ReferenceEquals(Me.WebsiteField, value) Then
                    Me.WebsiteField = value
                    Me.RaisePropertyChanged("Website")
                End If
            End Set
        End Property

        <DataMember(Order:=7)>
        Friend Property BusinessAddress As Address
            Get
                Return Me.BusinessAddressField
            End Get

            Set(value As Address)
                ' A different Address instance always counts as a change, even when all its
                ' members match the current one.
                If Not Object.ReferenceEquals(Me.BusinessAddressField, value) Then
                    Me.BusinessAddressField = value
                    Me.RaisePropertyChanged("BusinessAddress")
                End If
            End Set
        End Property

        <DataMember(Order:=8)>
        Friend Property Description As String
            Get
                Return Me.DescriptionField
            End Get

            Set(value As String)
                If Not Object.ReferenceEquals(Me.DescriptionField, value) Then
                    Me.DescriptionField = value
                    Me.RaisePropertyChanged("Description")
                End If
            End Set
        End Property

        <DataMember(Order:=9)>
        Friend Property Comment As String
            Get
                Return Me.CommentField
            End Get

            Set(value As String)
                If Not Object.ReferenceEquals(Me.CommentField, value) Then
                    Me.CommentField = value
                    Me.RaisePropertyChanged("Comment")
                End If
            End Set
        End Property

        <DataMember(Order:=10)>
        Friend Property LastUpdateDate As Nullable(Of DateTime)
            Get
                Return Me.LastUpdateDateField
            End Get

            Set(value As Nullable(Of DateTime))
                ' Nullable Equals treats two empty values as equal and compares dates by value
                ' when both are set. Going from Nothing to a date, or from a date back to Nothing,
                ' raises the event.
                If Not Me.LastUpdateDateField.Equals(value) Then
                    Me.LastUpdateDateField = value
                    Me.RaisePropertyChanged("LastUpdateDate")
                End If
            End Set
        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' RaiseEvent does nothing when no handler is attached, so setters called during
        ''' construction or deserialization have no visible effect beyond storing the value.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

    End Class

    <Serializable()>
    <DebuggerStepThrough()>
    <System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0")>
    <DataContract(Name:="GeoLocation", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/")>
    Friend Class GeoLocation
        Implements IExtensibleDataObject, INotifyPropertyChanged

        <NonSerialized()>
        Private extensionDataField As ExtensionDataObject

        ''' <summary>
        ''' Latitude and Longitude lack OptionalField and are required contract members, so incoming
        ''' data must contain both.
        ''' </summary>
        Private LatitudeField As Double

        Private LongitudeField As Double

        <OptionalField()>
        Private AccuracyField As Double

        ''' <summary>
        ''' When loc is Nothing, both coordinates stay at 0.0. Accuracy is not copied in either
        ''' case, so it remains 0.0 after this constructor.
        ''' </summary>
        Friend Sub New(ByVal loc As QuataVik.b2b.GeoLocation)
            If loc IsNot Nothing Then
                Latitude = loc.Latitude
                Longitude = loc.Longitude
            End If
        End Sub

        ''' <summary>
        ''' Address uses this constructor to build a location from separate coordinate values. The
        ''' values go through the setters unchanged, with no range check.
        ''' </summary>
        Friend Sub New(ByVal lat As Double, lon As Double)
            Me.Latitude = lat
            Me.Longitude = lon
        End Sub

        Public Property ExtensionData() As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set(value As ExtensionDataObject)
                Me.extensionDataField = value
            End Set
        End Property

        <DataMember(IsRequired:=True)>
        Friend Property Latitude As Double
            Get
                Return Me.LatitudeField
            End Get

            Set(value As Double)
                If Not Me.LatitudeField.Equals(value) Then
                    Me.LatitudeField = value
                    Me.RaisePropertyChanged("Latitude")
                End If
            End Set
        End Property

        <DataMember(IsRequired:=True)>
        Friend Property Longitude As Double
            Get
                Return Me.LongitudeField
            End Get

            Set(value As Double)
                If Not Me.LongitudeField.Equals(value) Then
                    Me.LongitudeField = value
                    Me.RaisePropertyChanged("Longitude")
                End If
            End Set
        End Property

        ''' <summary>
        ''' With Order 2, Accuracy is written after the unordered pair Latitude and Longitude.
        ''' Because it is not required, a missing element leaves it at 0.0.
        ''' </summary>
        <DataMember(Order:=2)>
        Friend Property Accuracy As Double
            Get
                Return Me.AccuracyField
            End Get

            Set(value As Double)
                If Not Me.AccuracyField.Equals(value) Then
                    Me.AccuracyField = value
                    Me.RaisePropertyChanged("Accuracy")
                End If
            End Set
        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    <Serializable()>
    <DebuggerStepThrough()>
    <System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0")>
    <DataContract(Name:="Address", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/")>
    Friend Class Address
        Implements IExtensibleDataObject, INotifyPropertyChanged

        <NonSerialized()>
        Private extensionDataField As ExtensionDataObject

        ''' <summary>
        ''' The copying constructor does not set Id, so it stays 0. It is still written out because
        ''' it is a required member.
        ''' </summary>
        Private IdField As Integer

        Private CountryField As String

        Private RegionField As String

        Private CityField As String

        Private DistrictField As String

        Private StreetField As String

        <OptionalField()>
        Private HouseField As String

        <OptionalField()>
        Private ApartmentField As String

        <OptionalField()>
        Private PostCodeField As String

        <OptionalField()>
        Private LocationField As GeoLocation

        <OptionalField()>
        Private IsCityField As Nullable(Of Boolean)

        <OptionalField()>
        Private AsStringField As String

        <OptionalField()>
        Private AsStringWithoutDistrictField As String

        ''' <summary>
        ''' If addr is Nothing, every member keeps its default: strings are Nothing, IsCity is empty
        ''' and Location is Nothing. The source's Commune goes into District. AsString and
        ''' AsStringWithoutDistrict are not filled here.
        ''' </summary>
        Friend Sub New(addr As QuataVik.b2b.Address)
            If addr IsNot Nothing Then
                Country = addr.Country
                Region = addr.Region
                District = addr.Commune
                City = addr.City
                IsCity = addr.IsCity
                Street = addr.Street
                House = addr.House
                Apartment = addr.Apartment
                PostCode = addr.PostCode
                ' A GeoLocation is created whenever addr exists, even with zero coordinates, so a
                ' non-Nothing addr always produces a non-Nothing Location.
                Location = New GeoLocation(addr.Latitude, addr.Longitude)
            End If
        End Sub

        Public Property ExtensionData() As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set(value As ExtensionDataObject)
                Me.extensionDataField = value
            End Set
        End Property

        ''' <summary>
        ''' The sequence starts with unordered Id, then runs Country (1) through Street (5), which
        ''' are all required, then the optional House (6) through AsStringWithoutDistrict (12).
        ''' </summary>
        <DataMember(IsRequired:=True)>
        Friend Property Id As Integer
            Get
                Return Me.IdField
            End Get

            Set(value As Integer)
                If Not Me.IdField.Equals(value) Then
                    Me.IdField = value
                    Me.RaisePropertyChanged("Id")
                End If
            End Set
        End Property

        ''' <summary>
        ''' If any required element from Country to Street is missing, deserialization fails. A
        ''' Nothing value is still written, as a nil element, so it meets IsRequired on the way out.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=1)>
        Friend Property Country As String
            Get
                Return Me.CountryField
            End Get

            Set(value As String)
                If Not Object.ReferenceEquals(Me.CountryField, value) Then
                    Me.CountryField = value
                    Me.RaisePropertyChanged("Country")
                End If
            End Set
        End Property

        <DataMember(IsRequired:=True, Order:=2)>
        Friend Property Region As String
            Get
                Return Me.RegionField
            End Get

            Set(value As String)
                If Not Object.ReferenceEquals(Me.RegionField, value) Then
                    Me.RegionField = value
                    Me.RaisePropertyChanged("Region")
                End If
            End Set
        End Property

        <DataMember(IsRequired:=True, Order:=3)>
        Friend Property City As String
            Get
                Return Me.CityField
            End Get

            Set(value As String)
                If Not Object.ReferenceEquals(Me.CityField, value) Then
                    Me.CityField = value
                    Me.RaisePropertyChanged("City")
                End If
            End Set
        End Property

        ''' <summary>
        ''' District is filled from the public type's Commune in the copying constructor.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=4)>
        Friend Property District As String
            Get
                Return Me.DistrictField
            End Get

            Set(value As String)
                If Not Object.ReferenceEquals(Me.DistrictField, value) Then
                    Me.DistrictField = value
                    Me.RaisePropertyChanged("District")
                End If
            End Set
        End Property


        <DataMember(IsRequired:=True, Order:=5)>
        Friend Property Street As String
            Get
                Return Me.StreetField
            End Get

            Set(value As String)
                If Not Object.ReferenceEquals(Me.StreetField, value) Then
                    Me.StreetField = value
                    Me.RaisePropertyChanged("Street")
                End If
            End Set
        End Property


        <DataMember(Order:=6)>
        Friend Property House As String
            Get
                Return Me.HouseField
            End Get

            Set(value As String)
                If Not Object.ReferenceEquals(Me.HouseField, value) Then
                    Me.HouseField = value
                    Me.RaisePropertyChanged("House")
                End If
            End Set
        End Property

        <DataMember(Order:=7)>
        Friend Property Apartment As String
            Get
                Return Me.ApartmentField
            End Get

            Set(value As String)
                If Not Object.ReferenceEquals(Me.ApartmentField, value) Then
                    Me.ApartmentField = value
                    Me.RaisePropertyChanged("Apartment")
                End If
            End Set
        End Property

        <DataMember(Order:=8)>
        Friend Property PostCode As String
            Get
                Return Me.PostCodeField
            End Get

            Set(value As String)
                If Not Object.ReferenceEquals(Me.PostCodeField, value) Then
                    Me.PostCodeField = value
                    Me.RaisePropertyChanged("PostCode")
                End If
            End Set
        End Property

        <DataMember(Order:=9)>
        Friend Property Location As GeoLocation
            Get
                Return Me.LocationField
            End Get

            Set(value As GeoLocation)
                ' A new GeoLocation instance with the same coordinates still counts as a change,
                ' because the check is by reference.
                If Not Object.ReferenceEquals(Me.LocationField, value) Then
                    Me.LocationField = value
                    Me.RaisePropertyChanged("Location")
                End If
            End Set
        End Property

        ''' <summary>
        ''' IsCity has three states: True, False, or empty when the source gives no answer. Going
        ''' from empty to False raises the event, because Nullable Equals tells the two apart.
        ''' </summary>
        <DataMember(Order:=10)>
        Friend Property IsCity As Nullable(Of Boolean)
            Get
                Return Me.IsCityField
            End Get

            Set(value As Nullable(Of Boolean))
                If Not Me.IsCityField.Equals(value) Then
                    Me.IsCityField = value
                    Me.RaisePropertyChanged("IsCity")
                End If
            End Set
        End Property

        ''' <summary>
        ''' AsString and AsStringWithoutDistrict are only filled by deserialization or by a direct
        ''' assignment. The copying constructor leaves them as Nothing.
        ''' </summary>
        <DataMember(Order:=11)>
        Friend Property AsString As String
            Get
                Return Me.AsStringField
            End Get

            Set(value As String)
                If Not Object.ReferenceEquals(Me.AsStringField, value) Then
                    Me.AsStringField = value
                    Me.RaisePropertyChanged("AsString")
                End If
            End Set
        End Property

        <DataMember(Order:=12)>
        Friend Property AsStringWithoutDistrict As String
            Get
                Return Me.AsStringWithoutDistrictField
            End Get

            Set(value As String)
                If Not Object.ReferenceEquals(Me.AsStringWithoutDistrictField, value) Then
                    Me.AsStringWithoutDistrictField = value
                    Me.RaisePropertyChanged("AsStringWithoutDistrict")
                End If
            End Set
        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub
    End Class


    <Serializable()>
    <DebuggerStepThrough()>
    <System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0")>
    <DataContract(Name:="Price", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/")>
    Friend Class Price
        Implements IExtensibleDataObject, INotifyPropertyChanged

        <NonSerialized()>
        Private extensionDataField As ExtensionDataObject

        ''' <summary>
        ''' Id, ProductId, UnitId and Val are required and have no Order, so they lead the sequence
        ''' alphabetically as Id, ProductId, UnitId, Val. StartDate (4) and EndDate (5) follow them.
        ''' </summary>
        Private IdField As Integer

        Private ProductIdField As Integer

        Private UnitIdField As Integer

        Private ValField As Decimal

        ''' <summary>
        ''' StartDate is a non-nullable DateTime. When its element is absent from incoming data, it
        ''' keeps the default DateTime.MinValue.
        ''' </summary>
        <OptionalField()>
        Private StartDateField As DateTime

        <OptionalField()>
        Private EndDateField As Nullable(Of DateTime)

        ''' <summary>
        ''' Each member of p is read without a check, so p must not be Nothing. Unlike Address,
        ''' Price copies Id as well.
        ''' </summary>
        Friend Sub New(p As QuataVik.b2b.Price)
            Id = p.Id
            ProductId = p.ProductId
            UnitId = p.UnitId
            Val = p.Val
            StartDate = p.StartDate
            EndDate = p.EndDate
        End Sub

        Public Property ExtensionData() As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set(value As ExtensionDataObject)
                Me.extensionDataField = value
            End Set
        End Property

        <DataMember(IsRequired:=True)>
        Friend Property Id As Integer
            Get
                Return Me.IdField
            End Get

            Set(value As Integer)
                If Not Me.IdField.Equals(value) Then
                    Me.IdField = value
                    Me.RaisePropertyChanged("Id")
                End If
            End Set
        End Property

        <DataMember(IsRequired:=True)>
        Friend Property ProductId As Integer
            Get
                Return Me.ProductIdField
            End Get

            Set(value As Integer)
                If Not Me.ProductIdField.Equals(value) Then
                    Me.ProductIdField = value
                    Me.RaisePropertyChanged("ProductId")
                End If
            End Set
        End Property

        <DataMember(IsRequired:=True)>
        Friend Property UnitId As Integer
            Get
                Return Me.UnitIdField
            End Get

            Set(value As Integer)
                If Not Me.UnitIdField.Equals(value) Then
                    Me.UnitIdField = value
                    Me.RaisePropertyChanged("UnitId")
                End If
            End Set
        End Property

        <DataMember(IsRequired:=True)>
        Friend Property Val As Decimal
            Get
                Return Me.ValField
            End Get

            Set(value As Decimal)
                ' Decimal Equals compares numeric value and ignores scale. Assigning 12.50 over
                ' 12.5 therefore raises nothing and keeps the stored 12.5.
                If Not Me.ValField.Equals(value) Then
                    Me.ValField = value
                    Me.RaisePropertyChanged("Val")
                End If
            End Set
        End Property

        <DataMember(Order:=4)>
        Friend Property StartDate As DateTime
            Get
                Return Me.StartDateField
            End Get

            Set(value As DateTime)
                If Not Me.StartDateField.Equals(value) Then
                    Me.StartDateField = value
                    Me.RaisePropertyChanged("StartDate")
                End If
            End Set
        End Property

        <DataMember(Order:=5)>
        Friend Property EndDate As Nullable(Of DateTime)
            Get
                Return Me.EndDateField
            End Get

            Set(value As Nullable(Of DateTime))
                ' Nothing and a set date are unequal, so clearing EndDate or setting it for the
                ' first time raises the event. Two equal dates raise nothing.
                If Not Me.EndDateField.Equals(value) Then
                    Me.EndDateField = value
                    Me.RaisePropertyChanged("EndDate")
                End If
            End Set
        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

    End Class

End Namespace
