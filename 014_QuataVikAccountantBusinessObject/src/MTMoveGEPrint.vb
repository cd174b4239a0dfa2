' Builds a printable waybill model for an internal material move from an MTMoveGE document. The
' constructor loads lookup lists from the BusinessObjectsServer, copies and formats the document
' header, then applies transport-type rules that overwrite driver, vehicle and cost fields. It
' then turns each specification row into a numbered grid row and totals them. The remaining
' members read this state after construction.
Imports System.ComponentModel
Imports QuataVik.Accountant.BusinessObjects.PrintUtils
Imports QuataVik.Core
Imports QuataVik.Core.DirectoriesInner
Imports QuataVik

Public Class MTMoveGEPrint
    Inherits MTMovePrint

#Region "Properties"

    ''' <summary>
    ''' Created up front so the constructor can assign its fields directly without a null check.
    ''' </summary>
    Public Property Supplier As New InvSupplierInfo
    Public Property Buyer As New InvBuyerInfo
    Public Property DocDateDay As String = ""
    Public Property DocDateMonthInWords As String = ""
    Public Property DocDateYear As String = ""
    Public Property WayBillTotalDSumm As Decimal = 0
    Public Property WayBillTotalSumm As String = ""
    Public Property WayBillSumm As Decimal = 0
    Public Property DocumentsTotalLabel As String = ""
    Public Property SuppDate As New DateSeparated


    'Ձևագրի Սեփակահատկություններ
    Public Property WaybillNumber As String = ""
    Public Property StartAddress As String = ""
    Public Property ShippingStartDate As String = ""
    Public Property ShippingStartDateDay As String = ""
    Public Property ShippingStartDateMonthInWords As String = ""
    Public Property ShippingStartDateYear As String = ""
    Public Property ShippingStartTime As String = ""
    Public Property EndAddress As String = ""
    Public Property TransportType As String = ""
    Public Property CarNumber As String = ""
    Public Property DriverID As String = ""
    Public Property DriverName As String = ""
    Public Property Trailer As String = ""
    Public Property ShippingCostType As String = ""
    Public Property ShippingCostAmount As Decimal = 0
    Public Property SubmitPerson As String = ""
    Public Property ReceiverPerson As String = ""


    ''' <summary>
    ''' Filled once in the constructor in document order, one entry per specification row.
    ''' </summary>
    Public Property WayBillMTList As New BindingList(Of MTMoveGridRow)

#End Region

#Region "Private fields"

    ''' <summary>
    ''' Reused as scratch for each loop iteration; every pass assigns a new instance before it is
    ''' added to the list.
    ''' </summary>
    Private ListRow As MTMoveGridRow
    Private mVATPercent As Decimal = 0
    Private mShippingTypes As List(Of CodeCaptionPairsRow)
    Private mShippingCostTypes As List(Of CodeCaptionPairsRow)
    Private mTransportTypes As List(Of CodeCaptionPairsRow)
#End Region

    Public Sub New(ByVal Doc As MTMoveGE, ByVal BOS As BusinessObjectsServer)
        MyBase.New(Doc, BOS)
        mShippingTypes = BOS.GetShippingTypesDataProviderInnerDir(True, False).Execute(Nothing)
        ' Must be loaded before GetTransportType runs further down, because that lookup queries
        ' this list.
        mTransportTypes = BOS.GetTransportTypesDataProviderInnerDir(True, False).Execute(Nothing)
        mShippingCostTypes = BOS.GetShippingCostsTypesDataProviderInnerDir(False).Execute(Nothing)
        Supplier.TaxCodeSeparated = New TaxCodeSeparatedClass(BOS.Params.TaxCode)
        With Doc
            DocNum = .DocNum.Trim
            ' When DocDate holds the default Date value, this block is skipped and DocDate,
            ' SuppDate and the day, month and year strings keep their initial values.
            If .DocDate <> Nothing Then
                DocDate = .DocDate.FormatDDMMYY()
                SuppDate.DoSeparateDate(.DocDate)
                DocDateDay = Day(.DocDate)
                DocDateMonthInWords = .DocDate.MonthName(False, True)
                DocDateYear = Year(.DocDate)
            End If

            Comment = .Comment.Trim
            WaybillNumber = .WayBillN
            StartAddress = .ShippingAddressStart

            ' CDate converts the value to a Date only when one is present; otherwise the four
            ' start-date strings stay empty.
            If .ShippingStartDate IsNot Nothing Then
                Dim startDate As Date = CDate(.ShippingStartDate)
                ShippingStartDate = startDate.FormatDDMMYY()
                ShippingStartDateDay = Day(startDate)
                ShippingStartDateMonthInWords = startDate.MonthName(False, True)
                ShippingStartDateYear = Year(startDate)
            End If

            ShippingStartTime = .ShippingStartTime
            EndAddress = .ShippingAddressEnd
            ' Trims the source document's code in place, so the exact comparisons against "1" to
            ' "4" below match codes that carry padding.
            .TransportType = .TransportType.Trim
            TransportType = GetTransportType(.TransportType)
            CarNumber = .CarNumber
            DriverID = .DriverID
            DriverName = .DriverPerson
            Trailer = .ShippingTrailer
            ShippingCostAmount = .ShippingCostsSumm
            SubmitPerson = .SubmittPerson
            ReceiverPerson = .ReceiverPerson

            DocumentsTotalLabel = QuataVik.Core.Resources.DocumentsInvoiceItogo
            Supplier.Name = BOS.CoreParams.CompanyName
            Supplier.TaxPayerID = BOS.Params.TaxCode
            Supplier.PhoneNumber = BOS.Params.Phone

            ' Buyer takes the company's own name, tax ID and phone, so both parties on the
            ' printout are the same company.
            Buyer.Name = Supplier.Name
            Buyer.TaxPayerID = Supplier.TaxPayerID
            Buyer.PhoneNumber = Supplier.PhoneNumber
            Buyer.TaxCodeSeparated = New TaxCodeSeparatedClass(Buyer.TaxPayerID)



            ShippingCostType = QuataVik.Core.Resources.Buyer

            ' For codes 2, 3 and 4, the driver ID becomes "X" and the name is cleared; any other
            ' code keeps the document's driver data.
            If .TransportType = "2" OrElse .TransportType = "3" OrElse .TransportType = "4" Then
                DriverID = "X"
                DriverName = ""
            Else
                ShippingCostType = QuataVik.Core.Resources.Buyer
                ShippingCostAmount = .ShippingCostsSumm
            End If

            ' Every code except "1" marks the car and trailer as "X" and zeroes the cost amount.
            ' For example, code "3" passes both checks and ends with driver, car and trailer all
            ' "X" and an amount of 0.
            If .TransportType <> "1" Then
                CarNumber = "X"
                Trailer = "X"
                ShippingCostType = QuataVik.Core.Resources.Buyer
                ShippingCostAmount = 0
            End If

            ' A blank trailer on the document prints as "X" even for transport code "1".
            If String.IsNullOrWhiteSpace(.ShippingTrailer) Then
                Trailer = "X"
            End If

        End With


        Dim I As Integer = 1
        For Each Row As MTMove.MTMoveSpecificationRow In Doc.MTList
            ListRow = New MTMoveGridRow()
            With ListRow
                .RowNumber = I
                .Code = Row.MTCode
                .Name = Row.MTName
                .FullName = Row.FullName
                .Quantity = Row.Quantity
                .UnitBrief = Row.UnitBrief
                .Summ = 0
                .Price = 0
                ' Skipping zero quantities avoids division by zero. The price is Summ divided by
                ' Quantity, rounded to 4 places, and is 0 here because Summ is set to 0 above.
                If .Quantity <> 0 Then
                    .Price = (.Summ / .Quantity).RoundAs(4)
                End If
                I += 1
            End With
            WayBillMTList.Add(ListRow)
        Next


        ' The total is rounded to 2 places before formatting, so the numeric and text totals
        ' agree.
        WayBillTotalDSumm = WayBillMTList.Sum(Function(row) row.Summ).RoundAs(2)
        WayBillTotalSumm = WayBillTotalDSumm.CurrencyFormat(0, 2)

    End Sub

    Public ReadOnly Property WayBillSumInWordsAMD() As String
        Get

            ' Derived from the rounded WayBillTotalDSumm via the STOC extension, using the Dram
            ' and Luma resource strings.
            Return WayBillTotalDSumm.STOC(Resources.Resources.Dram, Resources.Resources.Luma, True, True)
        End Get
    End Property

    ''' <summary>
    ''' Returns the trimmed caption of the first transport type whose trimmed code equals Code, or
    ''' an empty string when none matches.
    ''' </summary>
    Private Function GetTransportType(ByVal Code As String) As String
        Dim Result As String = ""

        Dim ListRow = From Row In mTransportTypes
                    Where Row.Code.Trim = Code.Trim
                    Select Row

        If ListRow.Count <> 0 Then
            Result = ListRow(0).Caption.Trim
        End If

        Return Result
    End Function

End Class
