' Carries one material record in the exchange contract and writes it into the material business
' object in one of two ways. Import builds a new material from every field, stores it as imported
' and writes the resulting MTID back here. Edit loads the existing material by Code and overwrites
' only the values that were supplied. For the fields it leaves alone, it copies the stored values
' back into this object, then validates and stores. The DataMember orders skip 18, so MTID follows
' Coeff directly.
Imports QuataVik.Core
Imports QuataVik.Core.Exchange
Imports System.Xml.Serialization
Imports System.Runtime.Serialization
Imports Microsoft.VisualBasic
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports System.Runtime.InteropServices

Namespace Exchange
	<DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")> _
	Public Class Material
		Inherits QuataVik.Core.Exchange.ExchangeBase

		<DataMember(Order:=0, IsRequired:=True)> _
		<StringValidator(20, True)> _
		Public Property Code() As String = ""

		<DataMember(Order:=1, IsRequired:=True)> _
		<StringValidator(200, True)> _
		Public Property Name() As String = ""

		<DataMember(Order:=2, IsRequired:=False)> _
		<StringValidator(255, False)> _
		Public Property LongName() As String = ""

		<DataMember(Order:=3, IsRequired:=True)> _
		<StringValidator(3, True)> _
		Public Property Unit() As String = ""

		<DataMember(Order:=4, IsRequired:=False)> _
		<StringValidator(5, False)> _
		Public Property [Group]() As String = ""

		<DataMember(Order:=5, IsRequired:=False)> _
		<StringValidator(10, False)> _
		Public Property CPACode() As String = ""

		<DataMember(Order:=6, IsRequired:=False)> _
		<StringValidator(12, False)> _
		Public Property Acc() As String = ""


		<DataMember(Order:=7, IsRequired:=True)> _
		<StringValidator(1, True)> _
		Public Property ExpMethod() As String = ""

		<DataMember(Order:=8, IsRequired:=False)> _
		<StringValidator(255, False)> _
		Public Property Description() As String = ""

		<DataMember(Order:=9, IsRequired:=False)> _
		<StringValidator(20, False)> _
		Public Property BarCode() As String = ""

		<DataMember(Order:=10, IsRequired:=False)> _
		<NumberValidator(18, 4)> _
		Public Property Price() As Decimal = 0

		<DataMember(Order:=11, IsRequired:=False)> _
		<NumberValidator(18, 4)> _
		Public Property RetailPrice() As Decimal = 0


		<DataMember(Order:=12, IsRequired:=False)> _
		<StringValidator(3, False)> _
		Public Property CurrencyCode() As String = ""

		<DataMember(Order:=13, IsRequired:=False)> _
		<NumberValidator(18, 4)> _
		Public Property CurrencyPrice() As Decimal = 0

		''' <summary>
		''' Defaults to True for objects built in code. As a required member, it is present whenever
		''' the object comes from deserialization.
		''' </summary>
		<DataMember(Order:=14, IsRequired:=True)> _
		Public Property VAT() As Boolean = True

		<DataMember(Order:=15, IsRequired:=False)> _
		<NumberValidator(14, 4)> _
		Public Property MinQTY() As Decimal = 0

		<DataMember(Order:=16, IsRequired:=False)> _
		<NumberValidator(14, 4)> _
		Public Property MaxQTY() As Decimal = 0


		<DataMember(Order:=17, IsRequired:=True)> _
		<NumberValidator(8, 4, True)> _
		Public Property Coeff() As Decimal = 0


		''' <summary>
		''' Stays -1 until Import stores the material and copies its identifier back.
		''' </summary>
		<DataMember(Order:=19, IsRequired:=False)> _
		Public Property MTID() As Integer = -1

		''' <summary>
		''' Raw XML for the material's extension fields, read only when the material reports
		''' HasExtension.
		''' </summary>
		<DataMember(Order:=20, IsRequired:=False)> _
		Public Property Extension() As Xml.XmlNode()

		''' <summary>
		''' Base64 text of the image bytes. Blank means no image is set.
		''' </summary>
		<DataMember(Order:=21, IsRequired:=False)> _
		Public Property Image() As String = ""

		<DataMember(Order:=22, IsRequired:=False)> _
		<StringValidator(12, False)> _
		Public Property MTSaleIncomeAcc() As String = ""

		<DataMember(Order:=23, IsRequired:=False)> _
		<StringValidator(12, False)> _
		Public Property MTRetailSaleIncomeAcc() As String = ""

		<DataMember(Order:=24, IsRequired:=False)> _
		<StringValidator(12, False)> _
		Public Property MTSaleExpenseAcc() As String = ""

		<DataMember(Order:=25, IsRequired:=False)> _
		<StringValidator(20, False)> _
		Public Property ExternalCode() As String = ""

        ''' <summary>
        ''' Import always constructs a new material and does not look one up by Code, unlike Edit.
        ''' </summary>
        Public Overrides Sub Import(ByVal BOS As BusinessObjectsServerBase, ByVal mode As ImportMode)
            ' Validation runs before any material is created, so a rejected record leaves nothing
            ' behind.
            DoAttributeValidations()
            Dim mt As New QuataVik.Accountant.BusinessObjects.Material(BOS)
            mt.MTCode = Code
            mt.Caption = Name
            mt.FullCaption = LongName
            mt.Unit = Unit
            mt.Group = [Group]
            mt.CPACode = CPACode
            mt.SyntAcc = Acc
            mt.MTSaleIncomeAcc = MTSaleIncomeAcc
            mt.MTRetailSaleIncomeAcc = MTRetailSaleIncomeAcc
            mt.MTSaleExpenseAcc = MTSaleExpenseAcc
            mt.ExpenseMethod = ExpMethod
            mt.Description = Description
            mt.BarCode = BarCode
            mt.ExternalCode = ExternalCode
            mt.VAT = VAT
            mt.Price = Price
            mt.RetailPrice = RetailPrice
            mt.CurrCode = CurrencyCode
            mt.CurrPrice = CurrencyPrice
            mt.Coeff = Coeff
            mt.MinQTY = MinQTY
            mt.MaxQTY = MaxQTY
            ' Convert.FromBase64String throws FormatException on malformed text, which happens
            ' before Store is reached.
            If Not String.IsNullOrWhiteSpace(Image) Then
                mt.Img = Convert.FromBase64String(Image)
            End If
            If mt.HasExtension Then
                mt.Extension.FromExchange(Extension, False)
            End If
            mt.Store(New StoreRequest With {.IsImported = True})
            ' MTID is copied from the material after Store, so callers see the stored material's
            ' identifier.
            MTID = mt.MTID
        End Sub

        ''' <summary>
        ''' Price, VAT, RetailPrice, Coeff, MinQTY and MaxQTY arrive as strings that shadow the
        ''' same-named properties. Inside this method, those names mean the parameters, while
        ''' Me.Price and the like mean the properties. String properties already set on this object
        ''' act as the new values, and blank ones keep what the material has.
        ''' </summary>
        Public Sub Edit(ByVal BOS As BusinessObjectsServerBase, ByVal Price As String, ByVal VAT As String, ByVal RetailPrice As String, ByVal CurrPrice As String,
                            ByVal Coeff As String, ByVal EcoFeeRate As String, ByVal MinQTY As String, ByVal MaxQTY As String)
            Dim TempD As Decimal
            ' Loads the existing material identified by Code; Code itself is never changed here.
            Dim mt As New BusinessObjects.Material(DirectCast(BOS, BusinessObjectsServer), Code, True, True)
            ' Name, Unit and ExpMethod are required, so when blank they are filled from the
            ' material rather than left empty for the validation below.
            If Not String.IsNullOrWhiteSpace(Name) Then
                mt.Caption = Name
            Else
                Name = mt.Caption
            End If

            If Not String.IsNullOrWhiteSpace(Unit) Then
                mt.Unit = Unit
            Else
                Unit = mt.Unit
            End If

            ' A numeric parameter is applied only if it parses as Decimal. For example, a Coeff of
            ' "abc" fails TryParse, so mt.Coeff keeps its stored value and the next line copies
            ' that value into Me.Coeff.
            If Not String.IsNullOrWhiteSpace(Coeff) AndAlso Decimal.TryParse(Coeff, TempD) Then
                mt.Coeff = Coeff
            End If
            Me.Coeff = mt.Coeff

            If Not String.IsNullOrWhiteSpace(ExpMethod) Then
                mt.ExpenseMethod = ExpMethod
            Else
                ExpMethod = mt.ExpenseMethod
            End If

            ' VAT is applied whenever it is non-blank, without the Decimal parse check that the
            ' numeric parameters get.
            If Not String.IsNullOrWhiteSpace(VAT) Then
                mt.VAT = VAT
            End If

            Me.VAT = mt.VAT

            If Not String.IsNullOrWhiteSpace(MinQTY) AndAlso Decimal.TryParse(MinQTY, TempD) Then
                mt.MinQTY = MinQTY
            End If
            Me.MinQTY = mt.MinQTY
            If Not String.IsNullOrWhiteSpace(MaxQTY) AndAlso Decimal.TryParse(MaxQTY, TempD) Then
                mt.MaxQTY = MaxQTY
            End If
            Me.MaxQTY = mt.MaxQTY

            ' Optional strings are applied only when non-blank and are not backfilled. A blank
            ' LongName stays blank here while the material keeps its own value.
            If Not String.IsNullOrWhiteSpace(LongName) Then
                mt.FullCaption = LongName
            End If

            If Not String.IsNullOrWhiteSpace([Group]) Then
                mt.Group = [Group]
            End If

            If Not String.IsNullOrWhiteSpace(CPACode) Then
                mt.CPACode = CPACode
            End If

            If Not String.IsNullOrWhiteSpace(Acc) Then
                mt.SyntAcc = Acc
            End If

            If Not String.IsNullOrWhiteSpace(MTSaleIncomeAcc) Then
                mt.MTSaleIncomeAcc = MTSaleIncomeAcc
            End If
            If Not String.IsNullOrWhiteSpace(MTRetailSaleIncomeAcc) Then
                mt.MTRetailSaleIncomeAcc = MTRetailSaleIncomeAcc
            End If
            If Not String.IsNullOrWhiteSpace(MTSaleExpenseAcc) Then
                mt.MTSaleExpenseAcc = MTSaleExpenseAcc
            End If

            If Not String.IsNullOrWhiteSpace(Description) Then
                mt.Description = Description
            End If

            If Not String.IsNullOrWhiteSpace(BarCode) Then
                mt.BarCode = BarCode
            End If

            If Not String.IsNullOrWhiteSpace(ExternalCode) Then
                mt.ExternalCode = ExternalCode
            End If

            If Not String.IsNullOrWhiteSpace(RetailPrice) AndAlso Decimal.TryParse(RetailPrice, TempD) Then
                mt.RetailPrice = RetailPrice
            End If
            Me.RetailPrice = mt.RetailPrice

            If Not String.IsNullOrWhiteSpace(Price) AndAlso Decimal.TryParse(Price, TempD) Then
                mt.Price = Price
            End If
            Me.Price = mt.Price

            If Not String.IsNullOrWhiteSpace(CurrencyCode) Then
                mt.CurrCode = CurrencyCode
            End If

            If Not String.IsNullOrWhiteSpace(CurrPrice) AndAlso Decimal.TryParse(CurrPrice, TempD) Then
                mt.CurrPrice = CurrPrice
            End If
            ' The parameter is named CurrPrice, so CurrencyPrice here is the property and needs no
            ' Me.
            CurrencyPrice = mt.CurrPrice

            ' Runs after every backfill, so the required members hold the material's values. An
            ' exception here stops the method before Store.
            DoAttributeValidations(True)


            ' Saves the modified material with the same imported flag as Import. Edit leaves MTID
            ' on this object unchanged.
            mt.Store(New StoreRequest With {.IsImported = True})

        End Sub
    End Class
End Namespace
