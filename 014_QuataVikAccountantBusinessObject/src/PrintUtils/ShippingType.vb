' Supplies print helpers. DateSeparated splits a date into text parts and uses a localized month
' name. CompanyRequisites reads the company's name, addresses, contacts, tax code and signatory
' names from the BusinessObjectsServer handed to its constructor. WayBillGridRow is a plain data
' holder for one waybill grid row. The classes share no state, and only CompanyRequisites depends
' on the server.
Imports QuataVik.Accountant.BusinessObjects.Directories

Namespace PrintUtils
    ''' <summary>
    ''' All three fields start as empty strings and stay that way until DoSeparateDate runs with a
    ''' non-default date.
    ''' </summary>
    Public Class DateSeparated
        Public Property Year As String = ""
        Public Property Month As String = ""
        Public Property Day As String = ""

        Public Sub DoSeparateDate([Date] As Date)
            ' Comparing a Date to Nothing tests for the default value (year 1, January 1,
            ' midnight). Such a date returns early and leaves any values from an earlier call in
            ' place.
            If [Date] = Nothing Then
                Return
            End If

            ' The integer year converts implicitly to text, so 2024 becomes "2024".
            Year = [Date].Year
            ' CStr turns the month number 1–12 into text, so March gives "3", which selects
            ' Resources.March.
            Select Case CStr([Date].Month)
                Case "01", "1"
                    Month = QuataVik.Core.Resources.January
                Case "02", "2"
                    Month = QuataVik.Core.Resources.February
                Case "03", "3"
                    Month = QuataVik.Core.Resources.March
                Case "04", "4"
                    Month = QuataVik.Core.Resources.April
                Case "05", "5"
                    Month = QuataVik.Core.Resources.May
                Case "06", "6"
                    Month = QuataVik.Core.Resources.June
                Case "07", "7"
                    Month = QuataVik.Core.Resources.July
                Case "08", "8"
                    Month = QuataVik.Core.Resources.August
                Case "09", "9"
                    Month = QuataVik.Core.Resources.September
                Case "10"
                    Month = QuataVik.Core.Resources.October
                Case "11"
                    Month = QuataVik.Core.Resources.November
                Case "12"
                    Month = QuataVik.Core.Resources.December
            End Select
            ' The day converts without zero padding, so the 5th becomes "5".
            Day = [Date].Day
        End Sub
    End Class
    Public Class CompanyRequisites
        ''' <summary>
        ''' The Friend constructor sets this once, so only code in the same assembly can create
        ''' CompanyRequisites.
        ''' </summary>
        Protected myBOS As BusinessObjectsServer

        Friend Sub New(ByVal BOS As BusinessObjectsServer)
            myBOS = BOS
        End Sub

        ''' <summary>
        ''' Every getter asks the server again on each read and nothing is cached. Name reads
        ''' CoreParams, while the other properties read Params.
        ''' </summary>
        Public ReadOnly Property Name() As String
            Get
                Return myBOS.CoreParams().CompanyName()
            End Get
        End Property

        Public ReadOnly Property Address() As String
            Get
                Return myBOS.Params.CompanyAddress()
            End Get
        End Property

        Public ReadOnly Property BusAddress() As String
            Get
                Return myBOS.Params.CompanyBusAddr()
            End Get
        End Property

        Public ReadOnly Property PhoneNumber() As String
            Get
                Return myBOS.Params.Phone()
            End Get
        End Property

        Public ReadOnly Property eMail() As String
            Get
                Return myBOS.Params.Email()
            End Get
        End Property

        Public ReadOnly Property TaxPayerID() As String
            Get
                Return myBOS.Params.TaxCode()
            End Get
        End Property

        Public ReadOnly Property Name_TaxPayerID() As String
            Get
                ' This combines the name, a localized short tax-ID label and the code. For a name
                ' "Alpha" and tax code "123", the result is "Alpha (<label> 123)".
                Return String.Format("{0} ({1} {2})", Name, QuataVik.Core.GE.Resources.TaxPayerIDShort, TaxPayerID)
            End Get
        End Property

        Public ReadOnly Property ManagerName() As String
            Get
                Return Me.myBOS.Params.ManagerName
            End Get
        End Property

        Public ReadOnly Property ManagerPost() As String
            Get
                Return Me.myBOS.Params.ManagerPost
            End Get
        End Property

        Public ReadOnly Property ChiefAccountantFIO() As String
            Get
                Return myBOS.Params().ChiefAccountantName()
            End Get
        End Property

        Public ReadOnly Property ChiefAccountantPost() As String
            Get
                Return myBOS.Params().ChiefAccountantPost()
            End Get
        End Property

        Public ReadOnly Property CashierFIO() As String
            Get
                Return myBOS.Params().CashierName()
            End Get
        End Property

    End Class
    ''' <summary>
    ''' Dates and times are kept as preformatted strings, with separate date, time and combined
    ''' fields for each event. Summ is the only numeric field and defaults to 0.
    ''' </summary>
    Public Class WayBillGridRow
        Public Property ShippingType As String = ""
        Public Property ShippingTypeName As String = ""
        Public Property WayBillID As String = ""
        Public Property WayBillN As String = ""
        Public Property RSWayBillState As String = ""
        Public Property RSWayBillStatus As String = ""
        Public Property SpecField As String = ""
        Public Property Summ As Decimal = 0
        Public Property CreatedDate As String = ""
        Public Property CreatedTime As String = ""
        Public Property CreatedDateTime As String = ""
        Public Property ActivatedDate As String = ""
        Public Property ActivatedTime As String = ""
        Public Property ActivatedDateTime As String = ""
        Public Property ShippingStartDate As String = ""
        Public Property ShippingStartTime As String = ""
        Public Property ShippingStartDateTime As String = ""
    End Class

End Namespace
