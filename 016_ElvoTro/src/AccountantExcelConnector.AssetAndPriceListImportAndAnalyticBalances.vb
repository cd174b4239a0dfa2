' Takes exchange documents built by the caller (supplier returns, fixed-asset state changes and
' revaluations, complectations, complect parts and price lists), fills in the fields left blank,
' and saves each one through its own Import call. The blanks are filled from BOS parameters,
' directories and the asset's last recorded state. Each Import method defaults the document
' number, derives its values, runs Import between BOS.BeginTrans and BOS.CommitTrans, and then
' advances the stored counter when the default number was used. Failures do not propagate: the
' exception message goes into mLastErrorMessage, RollBackTrans is called and False is returned,
' while success clears mLastErrorMessage. The formula functions return balances and names from
' MyCalcEngine for worksheet cells and yield 0 when CalcMode is nonzero, there is no connection or
' the engine cannot be initialised.
Imports System.ComponentModel.Design

Imports QuataVik.Core
Imports QuataVik.Core.Exchange

Partial Public Class AccountantExcelConnector
    Implements IAccountantExcelConnector

#Region " Declarations "

#End Region

#Region " Imports "

    ''' <summary>
    ''' Completes a return-to-supplier document before saving it. The partner and transit accounts
    ''' and every buyer field are always overwritten from company parameters. Supplier fields come
    ''' from the partner directory. AmountVAT and TotalAmount are recomputed from the specification
    ''' instead of being taken from the caller.
    ''' </summary>
    Public Function ImportMTReturnToSupplier(MTRetToSupDoc As QuataVik.Accountant.BusinessObjects.Exchange.MTReturnToSupplierGE) As Boolean Implements IAccountantExcelConnector.ImportMTReturnToSupplier
        Try
            With MTRetToSupDoc
                ' A blank number takes the current counter value. The comparison after the commit
                ' relies on this, so only a defaulted number moves the counter on.
                If String.IsNullOrWhiteSpace(.DocumentNumber) Then
                    .DocumentNumber = BOS.Params.MTReturnToSupNumber
                End If
                ' A blank currency or one equal to BOS.NCC forces base and rate to 1. For any
                ' other currency, a rate of 1 or less counts as not supplied, and GetExchangeRates
                ' is called with the document currency and date. A caller rate above 1 is kept as
                ' given.
                If String.IsNullOrWhiteSpace(.CurrencyCode) Then
                    .CurrencyCode = BOS.NCC
                    .CurrencyExchangeBase = 1
                    .CurrencyExchangeRate = 1
                Else
                    If .CurrencyCode = BOS.NCC Then
                        .CurrencyExchangeBase = 1
                        .CurrencyExchangeRate = 1
                    Else
                        If .CurrencyExchangeRate <= 1 Then
                            BOS.CS.GetExchangeRates(.CurrencyCode, .DocumentDate, .CurrencyExchangeRate, .CurrencyExchangeBase, Date.MinValue)
                        End If
                    End If
                End If

                .PartnerAccount = BOS.Params.CreditForMTAcc
                .TransitSyntAccount = BOS.Params.VarianceAcc

                .BuyerName = BOS.Params.CompanyName
                .BuyerLegalAddress = BOS.Params.CompanyAddress
                .BuyerBusinessAddress = BOS.Params.CompanyBusAddr
                ' The buyer settlement account is chosen by currency code, so it depends on the
                ' currency block above having already run.
                .BuyerSettlementAccount = BOS.CS.GetDefaultSettlementAccount(.CurrencyCode)
                .BuyerTaxCode = BOS.Params.TaxCode
                .BuyerManagerPost = BOS.Params.ManagerPost
                .BuyerManagerName = BOS.Params.ManagerName
                .BuyerChiefAccountantPost = BOS.Params.ChiefAccountantPost
                .BuyerChiefAccountantName = BOS.Params.ChiefAccountantName

                ' Without a partner code, the supplier fields keep whatever the caller put in
                ' them.
                If Not String.IsNullOrWhiteSpace(.PartnerCode) Then
                    Dim PartnerObj As New QuataVik.Accountant.BusinessObjects.Partner(BOS, .PartnerCode, True)
                    .SupplierName = PartnerObj.Caption
                    .SupplierLegalAddress = PartnerObj.Address
                    .SupplierBusinessAddress = PartnerObj.BusinessAddress
                    .SupplierSettlementAccount = PartnerObj.DefaultSettlementAccount
                    .SupplierTaxCode = PartnerObj.TaxCode
                    .SupplierManagerPost = PartnerObj.ManagerPost
                    .SupplierManagerName = PartnerObj.ManagerFIO
                    .SupplierChiefAccountantPost = PartnerObj.ChiefaccPost
                    .SupplierChiefAccountantName = PartnerObj.ChiefaccFIO
                End If

                ' Both totals are reset, so sums already on the object are not carried into the
                ' new total.
                .AmountVAT = 0
                .TotalAmount = 0

                ' Every row adds its Amount to TotalAmount. VAT is accumulated only for rows
                ' flagged VAT, and only when VATType is "1" or "2". Example with VATType "1": rows
                ' of 100 (VAT) and 50 (no VAT) give TotalAmount 150 before the VAT step below.
                For Each SpecRow In .Specification
                    If SpecRow.VAT Then
                        If .VATType = CStr(1) OrElse .VATType = CStr(2) Then
                            .AmountVAT += BOS.CS.CalcVATAmountByType(SpecRow.Amount, .VATType, CType(2, Byte))
                        End If
                    End If
                    .TotalAmount += SpecRow.Amount
                Next

                ' Only VATType "1" adds the VAT, rounded to 2 places, on top of the row amounts.
                ' With "2", AmountVAT is filled but TotalAmount stays the plain sum of rows.
                If .VATType = CStr(1) Then
                    .TotalAmount += .AmountVAT.RoundAs(2)
                End If


                BOS.BeginTrans()
                .Import(BOS, ImportMode.PreserveState)
                BOS.CommitTrans()

                ' After the commit, the counter advances only when the saved number equals the
                ' current counter value, ignoring surrounding spaces. A number supplied by the
                ' caller leaves the counter unchanged.
                If BOS.Params.MTReturnToSupNumber.Trim = .DocumentNumber.Trim Then BOS.Params.MTReturnToSupNumber = .DocumentNumber.NextDocNum(13)

            End With

            mLastErrorMessage = ""
            Return True

        Catch ex As Exception
            ' Any exception ends here, whether it comes from the partner lookup, the rate lookup
            ' or Import. The caller reads the reason from mLastErrorMessage.
            BOS.RollBackTrans()
            mLastErrorMessage = ex.Message
            Return False
        End Try
    End Function


    Public Function CreateFASTR() As QuataVik.Accountant.BusinessObjects.Exchange.FASTR Implements IAccountantExcelConnector.CreateFASTR
        CreateFASTR = New QuataVik.Accountant.BusinessObjects.Exchange.FASTR
    End Function
    ''' <summary>
    ''' Saves a fixed-asset state change. In each specification row, the bits of EmptyArgs mark
    ''' which fields the caller left empty, and those fields are filled from the inventory number's
    ''' last recorded state.
    ''' </summary>
    Public Function ImportFASTR(FASTRDoc As QuataVik.Accountant.BusinessObjects.Exchange.FASTR) As Boolean Implements IAccountantExcelConnector.ImportFASTR
        Try
            With FASTRDoc
                If String.IsNullOrWhiteSpace(.DocumentNumber) Then
                    .DocumentNumber = BOS.Params.FASTRNumber
                End If

                For Each SpecRow In FASTRDoc.Specification
                    ' The last state is looked up for every row, through an InvNum built from the
                    ' row's InvNumCode, even when none of the row's EmptyArgs bits is set.
                    Dim FAStLastState As QuataVik.Accountant.BusinessObjects.FAInvNumState = BOS.CS.GetFAInvNumLastState((New QuataVik.Accountant.BusinessObjects.InvNum(BOS, SpecRow.InvNumCode)).InvNumID)
                    ' Bit 1 sets financial useful life to the remaining life. When the asset is
                    ' being depreciated, that life is then shortened by the calendar months
                    ' between the last calculation date and the document date, never below 0.
                    ' Example: 24 remaining, last calculation in January, document in April gives
                    ' a DateDiff of 3 and a life of 21. With 2 remaining, the life becomes 0.
                    If (SpecRow.EmptyArgs And 1) <> 0 Then
                        SpecRow.FinUsefulLife = FAStLastState.FinUslLifeRem
                        If FAStLastState.FinIsDepreciate Then
                            Dim CYMDiff As Long = DateDiff(DateInterval.Month, FAStLastState.FinCalcLastDate, FASTRDoc.DocumentDate)
                            ' A month difference of zero or less, as with a document dated in the
                            ' same month as the last calculation or earlier, leaves the remaining
                            ' life as is.
                            If CYMDiff > 0 Then
                                SpecRow.FinUsefulLife = CShort(If(SpecRow.FinUsefulLife > CYMDiff, SpecRow.FinUsefulLife - CYMDiff, 0))
                            End If
                        End If
                    End If
                    ' Bit 2 fills the financial liquidation sum and bit 4 the financial
                    ' depreciation flag, both copied straight from the last state.
                    If (SpecRow.EmptyArgs And 2) <> 0 Then
                        SpecRow.FinLiqSum = FAStLastState.FinLiqRem
                    End If
                    If (SpecRow.EmptyArgs And 4) <> 0 Then
                        SpecRow.FinIsDepreciate = FAStLastState.FinIsDepreciate
                    End If

                    ' Bits 8, 16 and 32 apply the same rules to the tax side, using the tax
                    ' calculation date and tax remainders.
                    If (SpecRow.EmptyArgs And 8) <> 0 Then
                        SpecRow.TaxUsefulLife = FAStLastState.TaxUslLifeRem
                        If FAStLastState.TaxIsDepreciate Then
                            Dim CYMDiff As Long = DateDiff(DateInterval.Month, FAStLastState.TaxCalcLastDate, FASTRDoc.DocumentDate)
                            If CYMDiff > 0 Then
                                SpecRow.TaxUsefulLife = CShort(If(SpecRow.TaxUsefulLife > CYMDiff, SpecRow.TaxUsefulLife - CYMDiff, 0))
                            End If
                        End If
                    End If
                    If (SpecRow.EmptyArgs And 16) <> 0 Then
                        SpecRow.TaxLiqSum = FAStLastState.TaxLiqRem
                    End If
                    If (SpecRow.EmptyArgs And 32) <> 0 Then
                        SpecRow.TaxIsDepreciate = FAStLastState.TaxIsDepreciate
                    End If
                Next

                BOS.BeginTrans()
                .Import(BOS, ImportMode.PreserveState)
                BOS.CommitTrans()

                If BOS.Params.FASTRNumber.Trim = .DocumentNumber.Trim Then BOS.Params.FASTRNumber = .DocumentNumber.NextDocNum(13)

            End With

            mLastErrorMessage = ""
            Return True

        Catch ex As Exception
            BOS.RollBackTrans()
            mLastErrorMessage = ex.Message
            Return False
        End Try
    End Function

    Public Function CreateFARevaluation() As QuataVik.Accountant.BusinessObjects.Exchange.FARevaluation Implements IAccountantExcelConnector.CreateFARevaluation
        CreateFARevaluation = New QuataVik.Accountant.BusinessObjects.Exchange.FARevaluation
    End Function
    ''' <summary>
    ''' Revalues one inventory number. The Old values are always rebuilt from the last recorded
    ''' state plus depreciation up to the document date. The emptyArgs bits then copy Old values
    ''' into the New fields the caller left empty.
    ''' </summary>
    Public Function ImportFARevaluation(FARevaluationDoc As QuataVik.Accountant.BusinessObjects.Exchange.FARevaluation, emptyArgs As Int32) As Boolean Implements IAccountantExcelConnector.ImportFARevaluation
        Try
            With FARevaluationDoc
                If String.IsNullOrWhiteSpace(.DocumentNumber) Then
                    .DocumentNumber = BOS.Params.FARVLNumber
                End If

                Dim FAStLastState As QuataVik.Accountant.BusinessObjects.FAInvNumState = BOS.CS.GetFAInvNumLastState((New QuataVik.Accountant.BusinessObjects.InvNum(BOS, FARevaluationDoc.InvNumCode)).InvNumID)

                With FAStLastState
                    ' DateDiff with month intervals counts calendar month boundaries and ignores
                    ' the day, so 31 January to 1 February is 1 month.
                    Dim CYMDiffFin As Long = DateDiff(DateInterval.Month, .FinCalcLastDate, FARevaluationDoc.DocumentDate)
                    Dim CYMDiffTax As Long = DateDiff(DateInterval.Month, .TaxCalcLastDate, FARevaluationDoc.DocumentDate)

                    ' Department and responsible person are always taken from the last state,
                    ' replacing caller values. An employee ID of -1, or an ID the cache does not
                    ' return, gives an empty code.
                    FARevaluationDoc.Department = FAStLastState.Department
                    If FAStLastState.EmplIDResp = -1 Then
                        FARevaluationDoc.ResponsePersonCode = ""
                    Else
                        Dim EmployeeCache As QuataVik.Accountant.BusinessObjects.Directories.EmployeesCacheRow = BOS.Cache.Employees.GetEmployeeByID(FAStLastState.EmplIDResp, True)
                        FARevaluationDoc.ResponsePersonCode = If(EmployeeCache Is Nothing, "", EmployeeCache.EmployeeCode)
                    End If

                    FARevaluationDoc.OldFinUsefulLife = .FinUslLifeRem
                    ' Remaining life shrinks by the elapsed months only while the asset is
                    ' depreciating and the difference is positive, with a floor of 0.
                    If .FinIsDepreciate AndAlso CYMDiffFin > 0 Then
                        FARevaluationDoc.OldFinUsefulLife = CShort(If(FARevaluationDoc.OldFinUsefulLife > CYMDiffFin, FARevaluationDoc.OldFinUsefulLife - CYMDiffFin, 0))
                    End If

                    FARevaluationDoc.OldFinBalSum = .FinBalRem
                    FARevaluationDoc.OldFinDepSum = .FinFullDepRem
                    FARevaluationDoc.OldFinLiqSum = .FinLiqRem
                    FARevaluationDoc.OldTaxUsefulLife = .TaxUslLifeRem
                    If .TaxIsDepreciate AndAlso CYMDiffTax > 0 Then
                        FARevaluationDoc.OldTaxUsefulLife = CShort(If(FARevaluationDoc.OldTaxUsefulLife > CYMDiffTax, FARevaluationDoc.OldTaxUsefulLife - CYMDiffTax, 0))
                    End If
                    FARevaluationDoc.OldTaxBalSum = .TaxBalRem
                    FARevaluationDoc.OldTaxDepSum = .TaxFullDepRem
                    FARevaluationDoc.OldTaxLiqSum = .TaxLiqRem

                    Dim CalcedFinDepr As Decimal = 0
                    Dim CalcedTaxDepr As Decimal = 0

                    ' CalcedFinDepr and CalcedTaxDepr start at 0 and are passed to
                    ' CalcDepreciation with the document date and the last state. Whatever they
                    ' hold afterwards is added to the remaining depreciation sums, so the Old sums
                    ' cover the period up to the document date.
                    BOS.CS.CalcDepreciation(FARevaluationDoc.DocumentDate, .InvNumID, FAStLastState, CalcedFinDepr, CalcedTaxDepr)

                    FARevaluationDoc.OldFinDepSum += CalcedFinDepr
                    FARevaluationDoc.OldTaxDepSum += CalcedTaxDepr
                End With

                ' Bits 1, 2, 4 and 8 cover the financial useful life, balance, depreciation and
                ' liquidation; bits 16 to 128 cover the same four on the tax side. They are
                ' applied after the depreciation step, so a copied depreciation sum already
                ' includes it. Example: emptyArgs 6 copies only the financial balance and
                ' depreciation.
                If (emptyArgs And 1) <> 0 Then
                    .NewFinUsefulLife = .OldFinUsefulLife
                End If
                If (emptyArgs And 2) <> 0 Then
                    .NewFinBalSum = .OldFinBalSum
                End If
                If (emptyArgs And 4) <> 0 Then
                    .NewFinDepSum = .OldFinDepSum
                End If
                If (emptyArgs And 8) <> 0 Then
                    .NewFinLiqSum = .OldFinLiqSum
                End If
                If (emptyArgs And 16) <> 0 Then
                    .NewTaxUsefulLife = .OldTaxUsefulLife
                End If
                If (emptyArgs And 32) <> 0 Then
                    .NewTaxBalSum = .OldTaxBalSum
                End If
                If (emptyArgs And 64) <> 0 Then
                    .NewTaxDepSum = .OldTaxDepSum
                End If
                If (emptyArgs And 128) <> 0 Then
                    .NewTaxLiqSum = .OldTaxLiqSum
                End If

                BOS.BeginTrans()
                .Import(BOS, ImportMode.PreserveState)
                BOS.CommitTrans()

                ' Same counter rule as the other imports: it advances only when the document used
                ' the current FARVLNumber.
                If BOS.Params.FARVLNumber.Trim = .DocumentNumber.Trim Then BOS.Params.FARVLNumber = .DocumentNumber.NextDocNum(13)

            End With

            mLastErrorMessage = ""
            Return True

        Catch ex As Exception
            BOS.RollBackTrans()
            mLastErrorMessage = ex.Message
            Return False
        End Try
    End Function


    Public Function CreateMTComplectation() As QuataVik.Accountant.BusinessObjects.Exchange.MTComplectation Implements IAccountantExcelConnector.CreateMTComplectation
        CreateMTComplectation = New QuataVik.Accountant.BusinessObjects.Exchange.MTComplectation
    End Function
    Public Function CreateMTComplectPart() As QuataVik.Accountant.BusinessObjects.Exchange.MTComplectPart Implements IAccountantExcelConnector.CreateMTComplectPart
        CreateMTComplectPart = New QuataVik.Accountant.BusinessObjects.Exchange.MTComplectPart
    End Function
    ''' <summary>
    ''' Импорт комплектации
    ''' </summary>
    ''' <param name="mtComplectation">Объект комплектации</param>
    ''' <returns>True/False</returns>
    Public Function ImportMTComplectation(mtComplectation As QuataVik.Accountant.BusinessObjects.Exchange.MTComplectation) As Boolean Implements IAccountantExcelConnector.ImportMTComplectation
        Try
            With mtComplectation
                If String.IsNullOrWhiteSpace(.DocumentNumber) Then
                    .DocumentNumber = BOS.Params.ComplectNumber
                End If

                ' Checking and expansion happen only for a specification with exactly one row. A
                ' missing or longer specification is imported as given.
                If .Specification IsNot Nothing AndAlso .Specification.Count = 1 Then
                    If Not String.IsNullOrWhiteSpace(.MTComplectCode) Then
                        ' A non-blank MTComplectCode that the complects directory does not return
                        ' raises ASException with the trimmed code in its message. The Catch below
                        ' turns this into a False result.
                        If New QuataVik.Accountant.BusinessObjects.Directories.ComplectsDataProvider(BOS, .MTComplectCode).Execute(Nothing).FirstOrDefault Is Nothing Then
                            Throw New QuataVik.Core.ASException(String.Format(QuataVik.Core.Resources.CodeNotExistDir,
                                                                             .MTComplectCode.Trim,
                                                                             QuataVik.Core.Resources.Complects))
                        End If
                    End If

                    ' A single row with no item code triggers expansion. The material whose code
                    ' equals MTComplectCode supplies its component list, which replaces the
                    ' specification. If no such material exists, the specification keeps its one
                    ' blank row.
                    If String.IsNullOrWhiteSpace(.Specification.First.ItemCode) Then
                        Dim mat As QuataVik.Accountant.BusinessObjects.Directories.MaterialsCacheRow = BOS.Cache.Materials.GetMaterialByCode(.MTComplectCode, True)

                        If mat IsNot Nothing Then
                            Dim comp As List(Of QuataVik.Accountant.BusinessObjects.Directories.MTComplectsPartsRow) = BOS.Data.GetMTComplectsPartsDataProvider(mat.MTID).Execute(Nothing)
                            .Specification.Clear()
                            For Each row As QuataVik.Accountant.BusinessObjects.Directories.MTComplectsPartsRow In comp
                                Dim r As QuataVik.Accountant.BusinessObjects.Exchange.MTComplectationSpecificationRow = mtComplectation.AddRow()
                                r.ItemType = row.Type
                                r.ItemCode = row.MTSource
                                ' Component quantity is the document quantity times the part
                                ' quantity, then divided by ComplectQTY and rounded to 4 places
                                ' when ComplectQTY is nonzero. Example: Quantity 10, QTY 3 and
                                ' ComplectQTY 4 give 30 / 4 = 7.5. With ComplectQTY 0 the quantity
                                ' stays 30.
                                r.Quantity = .Quantity * row.QTY

                                If row.ComplectQTY <> 0 Then
                                    r.Quantity = (r.Quantity / row.ComplectQTY).RoundAs(4)
                                End If
                            Next
                        End If
                    End If
                End If

                BOS.BeginTrans()
                .Import(BOS, ImportMode.PreserveState)
                BOS.CommitTrans()

                If BOS.Params.ComplectNumber.Trim = .DocumentNumber.Trim Then BOS.Params.ComplectNumber = .DocumentNumber.NextDocNum(13)

            End With

            mLastErrorMessage = String.Empty
            Return True

        Catch ex As Exception
            BOS.RollBackTrans()
            mLastErrorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Saves a complect part exactly as given, with no defaults and no numbering, inside its own
    ''' transaction.
    ''' </summary>
    Public Function ImportMTComplectPart(mtComplectPart As QuataVik.Accountant.BusinessObjects.Exchange.MTComplectPart) As Boolean Implements IAccountantExcelConnector.ImportMTComplectPart
        Try
            BOS.BeginTrans()
            mtComplectPart.Import(BOS, ImportMode.PreserveState)
            BOS.CommitTrans()

            mLastErrorMessage = ""
            Return True

        Catch ex As Exception
            BOS.RollBackTrans()
            mLastErrorMessage = ex.Message
            Return False
        End Try
    End Function

    Public Function CreatePriceList() As QuataVik.Accountant.BusinessObjects.Exchange.PriceList Implements IAccountantExcelConnector.CreatePriceList
        CreatePriceList = New QuataVik.Accountant.BusinessObjects.Exchange.PriceList
    End Function
    ''' <summary>
    ''' Импорт прайс-листа
    ''' </summary>
    ''' <param name="priceList">Объект прайс-листа</param>
    ''' <returns>True/False</returns>
    Public Function ImportPriceList(priceList As QuataVik.Accountant.BusinessObjects.Exchange.PriceList) As Boolean Implements IAccountantExcelConnector.ImportPriceList
        ' The price list is saved as given. There is no document number to default or advance,
        ' only the transaction and error handling shared with the other imports.
        Try
            BOS.BeginTrans()
            priceList.Import(BOS, ImportMode.PreserveState)
            BOS.CommitTrans()

            mLastErrorMessage = ""
            Return True

        Catch ex As Exception
            BOS.RollBackTrans()
            mLastErrorMessage = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region " Form Functions "

    ''' <summary>
    ''' Returns the currency credit balance by first analytic. The guard returns 0 before any other
    ''' work when CalcMode is nonzero or there is no connection, and the Else branch returns 0 when
    ''' InitFormulaEngine fails.
    ''' </summary>
    Public Function CurRemCrAn1(ByVal CurrCode As String, ByVal Analytic1s As String, Optional ByVal SyntAccount As String = "", Optional ByVal RemDate As Object = Nothing) As Decimal Implements IAccountantExcelConnector.CurRemCrAn1
        If CalcMode <> 0 OrElse Not IsConnected() Then Return 0

        ' A RemDate that CDate cannot convert throws here, before the engine is reached, and
        ' nothing in this method catches it.
        Dim CurrDate As Date = CDate(If(IsNothing(RemDate), gCurrentDate, RemDate))

        If InitFormulaEngine() Then
            Return CDec(MyCalcEngine.CurRemCrAn1(CurrCode, Analytic1s, SyntAccount, RemDate))
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Uses the same guard, date conversion and fallback to 0 as CurRemCrAn1, for the second
    ''' analytic.
    ''' </summary>
    Public Function CurRemCrAn2(ByVal CurrCode As String, ByVal Analytic2s As String, Optional ByVal SyntAccount As String = "", Optional ByVal RemDate As Object = Nothing) As Decimal Implements IAccountantExcelConnector.CurRemCrAn2
        If CalcMode <> 0 OrElse Not IsConnected() Then Return 0

        Dim CurrDate As Date = CDate(If(IsNothing(RemDate), gCurrentDate, RemDate))

        If InitFormulaEngine() Then
            Return CDec(MyCalcEngine.CurRemCrAn2(CurrCode, Analytic2s, SyntAccount, RemDate))
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Debit counterpart of CurRemCrAn1, with the same guard and the same return of 0.
    ''' </summary>
    Public Function CurRemDbAn1(ByVal CurrCode As String, ByVal Analytic1s As String, Optional ByVal SyntAccount As String = "", Optional ByVal RemDate As Object = Nothing) As Decimal Implements IAccountantExcelConnector.CurRemDbAn1
        If CalcMode <> 0 OrElse Not IsConnected() Then Return 0
        Dim CurrDate As Date = CDate(If(IsNothing(RemDate), gCurrentDate, RemDate))

        If InitFormulaEngine() Then
            Return CDec(MyCalcEngine.CurRemDbAn1(CurrCode, Analytic1s, SyntAccount, RemDate))
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Debit counterpart of CurRemCrAn2, with the same guard and the same return of 0.
    ''' </summary>
    Public Function CurRemDbAn2(ByVal CurrCode As String, ByVal Analytic2s As String, Optional ByVal SyntAccount As String = "", Optional ByVal RemDate As Object = Nothing) As Decimal Implements IAccountantExcelConnector.CurRemDbAn2
        If CalcMode <> 0 OrElse Not IsConnected() Then Return 0
        Dim CurrDate As Date = CDate(If(IsNothing(RemDate), gCurrentDate, RemDate))

        If InitFormulaEngine() Then
            Return CDec(MyCalcEngine.CurRemDbAn2(CurrCode, Analytic2s, SyntAccount, RemDate))
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Name lookup runs through the same connection check, CalcMode check and engine initialisation
    ''' as the balance functions.
    ''' </summary>
    Public Function GetAnalytic1NameByCode(ByVal Analytic1Code As String) As String Implements IAccountantExcelConnector.GetAnalytic1NameByCode
        If CalcMode <> 0 OrElse Not IsConnected() Then Return 0
        If InitFormulaEngine() Then
            Return MyCalcEngine.GetAnalytic1NameByCode(Analytic1Code)
        Else
            Return 0
        End If
    End Function

    Public Function GetAnalytic2NameByCode(ByVal Analytic2Code As String) As String Implements IAccountantExcelConnector.GetAnalytic2NameByCode
        If CalcMode <> 0 OrElse Not IsConnected() Then Return 0
        If InitFormulaEngine() Then
            Return MyCalcEngine.GetAnalytic2NameByCode(Analytic2Code)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' A missing RemDate is replaced by gCurrentDate, and that converted date is what the engine
    ''' receives. CurrCode defaults to an empty string and is passed last.
    ''' </summary>
    Public Function RemCrAn1(ByVal Analytic1s As String, Optional ByVal SyntAccounts As String = "", Optional ByVal RemDate As Object = Nothing, Optional ByVal CurrCode As String = "") As Decimal Implements IAccountantExcelConnector.RemCrAn1
        If CalcMode <> 0 OrElse Not IsConnected() Then Return 0
        Dim CurrDate As Date = CDate(If(IsNothing(RemDate), gCurrentDate, RemDate))

        If InitFormulaEngine() Then
            Return CDec(MyCalcEngine.RemCrAn1(Analytic1s, SyntAccounts, CurrDate, CurrCode))
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Same date handling and guards as RemCrAn1, for the second analytic.
    ''' </summary>
    Public Function RemCrAn2(ByVal Analytic2s As String, Optional ByVal SyntAccounts As String = "", Optional ByVal RemDate As Object = Nothing, Optional ByVal CurrCode As String = "") As Decimal Implements IAccountantExcelConnector.RemCrAn2
        If CalcMode <> 0 OrElse Not IsConnected() Then Return 0
        Dim CurrDate As Date = CDate(If(IsNothing(RemDate), gCurrentDate, RemDate))

        If InitFormulaEngine() Then
            Return CDec(MyCalcEngine.RemCrAn2(Analytic2s, SyntAccounts, CurrDate, CurrCode))
        Else
            Return 0
        End If
    End Function

#End Region

End Class
