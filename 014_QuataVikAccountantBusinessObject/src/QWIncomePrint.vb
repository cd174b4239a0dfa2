' Builds a print-ready snapshot of a QWIncome document: header fields, supplier and department
' details, and a numbered list of specification rows whose amounts are converted with the
' document's exchange rate and base. The constructor does all the work in one pass. It copies
' document fields, resolves captions through the BOS caches (partners, departments, employees,
' materials), fills QWList, and only then sums the totals from the finished rows. Later changes to
' QWList do not update the totals.
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.PrintUtils


Public Class QWIncomePrint
    Implements IAnalyticable
    ''' <summary>
    ''' Holds one printed specification line; every value is filled by the outer constructor, and
    ''' Price stays 0 when Quantity is 0.
    ''' </summary>
    Public Class QWIncomeGridRow
        Private mRowNumber As Integer = 0
        Private mCode As String = String.Empty
        Private mName As String = String.Empty
        Private mFullName As String = String.Empty
        Private mQuantity As Decimal = 0D
        Private mUnitBrief As String = String.Empty
        Private mPrice As Decimal = 0D
        Private mSumm As Decimal = 0D
        Public Property RowNumber() As Integer
            Get
                Return Me.mRowNumber
            End Get
            Set(ByVal value As Integer)
                Me.mRowNumber = value
            End Set
        End Property
        Public Property Name() As String
            Get
                Return Me.mName
            End Get
            Set(ByVal value As String)
                Me.mName = value
            End Set
        End Property
        Public Property FullName() As String
            Get
                Return Me.mFullName
            End Get
            Set(ByVal value As String)
                Me.mFullName = value
            End Set
        End Property
        Public Property Code() As String
            Get
                Return Me.mCode
            End Get
            Set(ByVal value As String)
                Me.mCode = value
            End Set
        End Property
        Public Property UnitBrief() As String
            Get
                Return Me.mUnitBrief
            End Get
            Set(ByVal value As String)
                Me.mUnitBrief = value
            End Set
        End Property
        Public Property Quantity() As Decimal
            Get
                Return Me.mQuantity
            End Get
            Set(ByVal value As Decimal)
                Me.mQuantity = value
            End Set
        End Property
        Public Property Price() As Decimal
            Get
                Return Me.mPrice
            End Get
            Set(ByVal value As Decimal)
                Me.mPrice = value
            End Set
        End Property
        Public Property Summ() As Decimal
            Get
                Return Me.mSumm
            End Get
            Set(ByVal value As Decimal)
                Me.mSumm = value
            End Set
        End Property
    End Class
    Public Property Company As CompanyRequisites
    Public Property DocNum As String = String.Empty
    Public Property DocDate As String = String.Empty
    Public Property Comment As String = String.Empty
    Public Property Supplier As SupplierInfo
    Public Property Department As String = String.Empty
    Public Property Mediator As String = String.Empty
    Public Property Allower As String = String.Empty
    Public Property Respons As String = String.Empty
    Public Property PersonInChargeCaption As String = String.Empty
    Public Property ChiefAccountantFIO As String = String.Empty
    Public Property TotalSumm As Decimal = 0D
    Public Property TotalQty As Decimal = 0D
    Public Property TotalPrice As Decimal = 0D
    Public Property AnalyticGroup1Code As String = String.Empty Implements IAnalyticable.AnalyticGroup1Code
    Public Property AnalyticGroup1Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup1Caption
    Public Property AnalyticGroup2Code As String = String.Empty Implements IAnalyticable.AnalyticGroup2Code
    Public Property AnalyticGroup2Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup2Caption
    ''' <summary>
    ''' Filled in Doc.MTList order with RowNumber starting at 1.
    ''' </summary>
    Public Property QWList As New ComponentModel.BindingList(Of QWIncomeGridRow)

    Sub New(ByVal Doc As QWIncome, ByVal BOS As BusinessObjectsServer)
        Supplier = New SupplierInfo
        ' Used in the conversion Summ * Rate / Base; if MTList has rows and Base is zero, that
        ' Decimal division throws DivideByZeroException.
        Dim Rate As Decimal = 0D, Base As Decimal = 0D
        Me.Company = New CompanyRequisites(BOS)
        Base = Doc.CurrExChngBase
        Rate = Doc.CurrExChngRate
        DocNum = Doc.DocNum.Trim
        AnalyticGroup1Code = Doc.AnalyticGroup1
        AnalyticGroup2Code = Doc.AnalyticGroup2
        AnalyticGroup1Caption = Utils.GetAnalyticCaptionByCode(BOS, Doc.AnalyticGroup1, True)
        AnalyticGroup2Caption = Utils.GetAnalyticCaptionByCode(BOS, Doc.AnalyticGroup2, False)
        ' When the document date equals its type's default value, DocDate stays an empty string.
        If Doc.DocDate <> Nothing Then
            DocDate = Doc.DocDate.FormatDDMMYY()
        End If
        Comment = Doc.Comment.Trim

        'Partner
        If Not String.IsNullOrWhiteSpace(Doc.PartnerCode) Then
            Dim _cachePartner As Directories.PartnersCacheRow = Nothing
            ' A PartnerID of -1 selects lookup by code; any other ID is looked up directly.
            If Doc.PartnerID = -1 Then _cachePartner = BOS.Cache.Partners.GetPartnerByCode(Doc.PartnerCode, True) Else _cachePartner = BOS.Cache.Partners.GetPartnerByID(Doc.PartnerID, True)
            If _cachePartner IsNot Nothing Then
                ' FullCaption is preferred and falls back to Caption when blank; both name and
                ' phone stay unset if the cache returns nothing.
                Supplier.FullName = If(String.IsNullOrWhiteSpace(_cachePartner.FullCaption), _cachePartner.Caption, _cachePartner.FullCaption)
                Supplier.PhoneNumber = _cachePartner.Phone
            End If
        End If
        ' Code, name and account come from the document whether or not the cache lookup succeeded.
        Supplier.Code = Doc.PartnerCode
        Supplier.Name = Doc.PartnerName
        Supplier.SyntAcc = Doc.PartnerSyntAcc


        'Department
        Dim result = (
                    From FD In BOS.Cache.FADepartments().GetList(True)
                    Group Join E In BOS.Cache.Employees().GetList(String.Empty) On FD.EmplCode Equals E.EmployeeCode Into Employees = Group
                    Where FD.Code.Trim = Doc.Department.Trim
                    Select FD, Employees
                )
        ' The group join keeps departments with no matching employee, so Employees may be empty.
        ' Count and result(0) each run the deferred query over the caches. The first department
        ' whose trimmed code matches is used, and its first employee becomes the person in charge.
        If result.Count > 0 Then
            Me.Department = result(0).FD.Caption.Trim
            If result(0).Employees.Count > 0 Then
                Me.PersonInChargeCaption = result(0).Employees(0).Caption
            End If
        End If

        Me.Mediator = Doc.Mediator.Trim
        Me.Allower = Doc.Allower.Trim
        Me.ChiefAccountantFIO = Doc.Chief.Trim
        Me.Respons = Doc.Response

        ' Spec
        Dim RowIndex As Integer = 1
        Dim NewRow As QWIncomeGridRow
        Dim cacheEMT As Directories.MaterialsCacheRow
        ' Each specification row becomes one grid row; RowIndex numbers them 1, 2, 3 in list
        ' order.
        For Each curMT As MTIncome.MTIncomeSpecificationRow In Doc.MTList
            NewRow = New QWIncomeGridRow() With {.RowNumber = RowIndex,
                                              .Code = curMT.MTCode,
                                              .Name = curMT.MTName,
                                              .UnitBrief = curMT.UnitBrief
                                             }
            With NewRow
                ' A blank FullName on the specification row is filled from the material cache by
                ' MTID, with the same FullCaption-then-Caption fallback; it stays empty if the
                ' material is not found.
                If String.IsNullOrWhiteSpace(curMT.FullName) Then
                    cacheEMT = BOS.Cache.Materials.GetMaterialByID(curMT.MTID, True)
                    If cacheEMT IsNot Nothing Then
                        .FullName = If(String.IsNullOrWhiteSpace(cacheEMT.FullCaption), cacheEMT.Caption, cacheEMT.FullCaption)
                    End If
                Else
                    .FullName = curMT.FullName
                End If

                ' Rounding applies only to saved documents that are neither draft nor deleted.
                ' Fractional units keep 4 places (3.14159 becomes 3.1416), other units are rounded
                ' to whole numbers, and unsaved or draft quantities print as entered.
                If Doc.StoredInDb AndAlso Not Doc.IsDraftOrDeleted Then
                    If curMT.UnitFraction Then
                        .Quantity = curMT.Quantity.RoundAs(4)
                    Else
                        .Quantity = curMT.Quantity.RoundAs(0)
                    End If
                Else
                    .Quantity = curMT.Quantity
                End If

                ' For VAT type "2" on rows flagged with VAT, the VAT amount computed by
                ' CalcVATAmountByType is subtracted, so Summ excludes VAT before conversion.
                If Doc.VATType = "2" AndAlso curMT.VAT Then
                    .Summ = curMT.Summa - BOS.CS.CalcVATAmountByType(curMT.Summa, Doc.VATType, 2)
                Else
                    .Summ = curMT.Summa
                End If

                ' Conversion happens after VAT removal. For example, Summ 1000, Rate 75.5, Base 1
                ' gives 75500.00; Rate 2, Base 100 gives 20.00.
                .Summ = ((.Summ * Rate) / Base).RoundAs(2)
                ' Price is derived from the converted, rounded sum rather than the document's own
                ' price. For example, 75500.00 / 3 gives 25166.6667.
                If .Quantity <> 0 Then
                    .Price = (.Summ / .Quantity).RoundAs(4)
                End If

            End With
            QWList.Add(NewRow)
            RowIndex += 1
        Next

        ' Totals add the already-rounded row values. TotalPrice is therefore the plain sum of unit
        ' prices, not TotalSumm / TotalQty. TotalSumm can also differ slightly from converting the
        ' document total, because each row is rounded first.
        TotalPrice = QWList.Sum(Function(row As QWIncomeGridRow) As Decimal
                                    Return row.Price
                                End Function).RoundAs(4)
        TotalQty = QWList.Sum(Function(row As QWIncomeGridRow) As Decimal
                                  Return row.Quantity
                              End Function).RoundAs(4)
        TotalSumm = QWList.Sum(Function(row As QWIncomeGridRow) As Decimal
                                   Return row.Summ
                               End Function).RoundAs(2)

    End Sub

End Class
