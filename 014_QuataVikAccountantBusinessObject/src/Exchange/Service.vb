' Carries a service directory entry through the exchange contract and writes it into the Service
' business object. Import builds a Service from the server, copies every contract field onto it,
' copies the Extension nodes only when the object reports an extension, stores it flagged as
' imported and then reads back the ServID. Edit loads the stored service by Code and merges into
' it: blank inputs keep the stored values, and the price and VAT arguments arrive as strings and
' are applied only when they parse. Both paths call DoAttributeValidations before Store.
Imports System.ServiceModel
Imports System.Runtime.Serialization

Imports QuataVik.Core.Exchange

Imports QuataVik.Core.BusinessObjectsServerBase

Namespace Exchange

    <DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")>
    Public Class Service
        Inherits ExchangeBase

        ''' <summary>
        ''' With these defaults an unfilled contract imports with VAT True, zero prices and empty
        ''' strings, and ServID stays -1 until Import copies back the stored ID.
        ''' </summary>
        Public Sub New()
            _Code = ""
            _Name = ""
            _LongName = ""
            _Unit = ""
            _CPACode = ""
            _Acc = ""
            _BarCode = ""
            _Price = 0
            _RetailPrice = 0
            _CurrencyCode = ""
            _CurrencyPrice = 0
            _VAT = True
            _ServID = -1
        End Sub

        Private _Code As String
        ''' <summary>
        ''' Order values 0 to 13 fix the element sequence on the wire, and Code, Name, Unit and VAT
        ''' are the only members marked IsRequired:=True.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=0)>
        <StringValidator(20, True)>
        Public Property Code As String
            Get
                Return _Code
            End Get
            Set(ByVal value As String)
                _Code = value
            End Set
        End Property

        Private _Name As String
        <DataMember(IsRequired:=True, Order:=1)>
        <StringValidator(200, True)>
        Public Property Name As String
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                _Name = value
            End Set
        End Property

        Private _LongName As String
        <DataMember(IsRequired:=False, Order:=2)>
        <StringValidator(255, False)>
        Public Property LongName As String
            Get
                Return _LongName
            End Get
            Set(ByVal value As String)
                _LongName = value
            End Set
        End Property

        Private _Unit As String
        <DataMember(IsRequired:=True, Order:=3)>
        <StringValidator(3, True)>
        Public Property Unit As String
            Get
                Return _Unit
            End Get
            Set(ByVal value As String)
                _Unit = value
            End Set
        End Property

        Private _CPACode As String
        <DataMember(IsRequired:=False, Order:=4)>
        <StringValidator(10, False)>
        Public Property CPACode As String
            Get
                Return _CPACode
            End Get
            Set(ByVal value As String)
                _CPACode = value
            End Set
        End Property

        Private _Acc As String
        <DataMember(IsRequired:=False, Order:=5)>
        <StringValidator(12, False)>
        Public Property Acc As String
            Get
                Return _Acc
            End Get
            Set(ByVal value As String)
                _Acc = value
            End Set
        End Property

        Private _BarCode As String
        ''' <summary>
        ''' BarCode is the only string member with no validator attribute.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=6)>
        Public Property BarCode As String
            Get
                Return _BarCode
            End Get
            Set(ByVal value As String)
                _BarCode = value
            End Set
        End Property

        Private _Price As Decimal
        <DataMember(IsRequired:=False, Order:=7)>
        <NumberValidator(18, 4, False, False)>
        Public Property Price As Decimal
            Get
                Return _Price
            End Get
            Set(ByVal value As Decimal)
                _Price = value
            End Set
        End Property

        Private _RetailPrice As Decimal
        <DataMember(IsRequired:=False, Order:=8)>
        <NumberValidator(18, 4, False, False)>
        Public Property RetailPrice As Decimal
            Get
                Return _RetailPrice
            End Get
            Set(ByVal value As Decimal)
                _RetailPrice = value
            End Set
        End Property

        Private _CurrencyCode As String
        <DataMember(IsRequired:=False, Order:=9)>
        <StringValidator(3, False)>
        Public Property CurrencyCode As String
            Get
                Return _CurrencyCode
            End Get
            Set(ByVal value As String)
                _CurrencyCode = value
            End Set
        End Property

        Private _CurrencyPrice As Decimal
        <DataMember(IsRequired:=False, Order:=10)>
        <NumberValidator(18, 4, False, False)>
        Public Property CurrencyPrice As Decimal
            Get
                Return _CurrencyPrice
            End Get
            Set(ByVal value As Decimal)
                _CurrencyPrice = value
            End Set
        End Property

        Private _VAT As Boolean
        <DataMember(IsRequired:=True, Order:=11)>
        Public Property VAT As Boolean
            Get
                Return _VAT
            End Get
            Set(ByVal value As Boolean)
                _VAT = value
            End Set
        End Property

        Private _ServID As Integer
        ''' <summary>
        ''' Import overwrites this value with the ID of the stored service, so a caller can read it
        ''' after the call.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=12)>
        Public Property ServID As Integer
            Get
                Return _ServID
            End Get
            Set(ByVal value As Integer)
                _ServID = value
            End Set
        End Property

        Private _Extension As System.Xml.XmlNode()
        ''' <summary>
        ''' These extra XML nodes reach the business object only when it has an extension, and
        ''' otherwise Import ignores them.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=13)>
        Public Property Extension As System.Xml.XmlNode()
            Get
                Return _Extension
            End Get
            Set(ByVal value As System.Xml.XmlNode())
                _Extension = value
            End Set
        End Property

        ''' <summary>
        ''' Maps contract names onto the business object's own names, such as Acc to SyntAcc and
        ''' CurrencyCode to CurrCode.
        ''' </summary>
        Public Overrides Sub Import(ByVal BOS As Core.BusinessObjectsServerBase, ByVal mode As Core.Exchange.ImportMode)
            DoAttributeValidations()

            Dim s As New QuataVik.Accountant.BusinessObjects.Service(DirectCast(BOS, BusinessObjectsServer))

            s.ServCode = Code
            s.Caption = Name
            s.FullCaption = LongName
            s.Unit = Unit
            s.CPACode = CPACode
            s.SyntAcc = Acc
            s.VAT = VAT
            s.Price = Price
            s.BarCode = BarCode
            s.RetailPrice = RetailPrice
            s.CurrCode = CurrencyCode
            s.CurrPrice = CurrencyPrice
            If s.HasExtension Then
                s.Extension.FromExchange(Extension, False)
            End If
            ' ServID is read only after Store because it is taken from the business object once
            ' that object has been stored.
            s.Store(New Core.StoreRequest() With {.IsImported = True})
            ServID = s.ServID
        End Sub

        ''' <summary>
        ''' Inside this method the string parameters Price, VAT and RetailPrice hide the properties
        ''' of the same names, which is why the write-backs use Me.
        ''' </summary>
        Public Sub Edit(ByVal BOS As Core.BusinessObjectsServerBase, ByVal Price As String, ByVal VAT As String, ByVal RetailPrice As String, ByVal CurrPrice As String)
            Dim s As New QuataVik.Accountant.BusinessObjects.Service(DirectCast(BOS, BusinessObjectsServer), Code, True, True)
            Dim intValue As Decimal
            Dim BoolValue As Boolean
            ' A blank Name or Unit keeps the stored value and copies it into this object, so these
            ' required fields are filled by the time DoAttributeValidations(True) runs.
            If Not String.IsNullOrWhiteSpace(Name) Then
                s.Caption = Name
            Else
                Name = s.Caption
            End If
            If Not String.IsNullOrWhiteSpace(Unit) Then
                s.Unit = Unit
            Else
                Unit = s.Unit
            End If
            If Not String.IsNullOrWhiteSpace(VAT) Then
                ' TryParse guards CBool, so "true" or "FALSE" in any case is applied, while "yes"
                ' or "1" is ignored and the stored VAT is kept.
                If Boolean.TryParse(VAT, BoolValue) Then
                    s.VAT = CBool(VAT)
                End If
            End If
            ' The property mirrors whatever VAT the service now holds, whether it came from the
            ' argument or from the loaded record.
            Me.VAT = s.VAT
            ' Unlike Name and Unit, a blank LongName, CPACode, Acc, BarCode or CurrencyCode keeps
            ' the stored value but is not copied back, so this object keeps its blank value for
            ' those fields.
            If Not String.IsNullOrWhiteSpace(LongName) Then
                s.FullCaption = LongName
            End If
            If Not String.IsNullOrWhiteSpace(CPACode) Then
                s.CPACode = CPACode
            End If
            If Not String.IsNullOrWhiteSpace(Acc) Then
                s.SyntAcc = Acc
            End If
            If Not String.IsNullOrWhiteSpace(RetailPrice) Then
                ' Each price uses the same parse-then-convert steps with the current culture. With
                ' a dot as the decimal separator, "12.5" sets 12.5, while "abc" leaves the stored
                ' price, which is then copied into Me.RetailPrice.
                If Decimal.TryParse(RetailPrice, intValue) Then
                    s.RetailPrice = CType(RetailPrice, Decimal)
                End If
            End If
            Me.RetailPrice = s.RetailPrice
            If Not String.IsNullOrWhiteSpace(Price) Then
                If Decimal.TryParse(Price, intValue) Then
                    s.Price = CType(Price, Decimal)
                End If
            End If
            Me.Price = s.Price
            If Not String.IsNullOrWhiteSpace(BarCode) Then
                s.BarCode = BarCode
            End If
            If Not String.IsNullOrWhiteSpace(CurrencyCode) Then
                s.CurrCode = CurrencyCode
            End If
            If Not String.IsNullOrWhiteSpace(CurrPrice) Then
                If Decimal.TryParse(CurrPrice, intValue) Then
                    s.CurrPrice = CType(CurrPrice, Decimal)
                End If
            End If
            Me.CurrencyPrice = s.CurrPrice
            ' Validation runs on the merged values, after blank required inputs have been filled
            ' from the stored service, and Store follows it.
            DoAttributeValidations(True)
            s.Store(New Core.StoreRequest() With {.IsImported = True})
        End Sub
    End Class
End Namespace
