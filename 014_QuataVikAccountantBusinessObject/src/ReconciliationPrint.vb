' Builds a print-ready snapshot of a reconciliation document. The constructor copies the header
' fields, fills in partner and currency details from the BOS caches, splits the opening and
' closing remainders into debit and credit parts, and numbers the calculation rows. Account rows
' are first copied into UncompressedAccList. Compact then groups them by account type, using
' captions from mReconciliationAccTypes, and each grouped line lands in MyAccList or
' PartnerAccList. The account type provider must be executed before Compact runs, because Compact
' reads its captions.
Option Strict On
Imports System.Collections.Generic
Imports System.ComponentModel
Imports QuataVik.Accountant.BusinessObjects.DirectoriesInner
Imports QuataVik.Accountant.BusinessObjects.PrintUtils


Public Class ReconciliationPrint
    Public Property Company As CompanyRequisites
    Public Property DocNum As String = ""
    Public Property DocDate As String = ""
    Public Property CurrencyCode As String = ""
    Public Property CurrencyName As String = ""
    Public Property Partner As PartnerInfo
    Public Property PeriodStartDate As Date?
    Public Property PeriodEndDate As Date?
    Public Property Comment As String = ""

    Public Property StartRem As Decimal = 0
    Public Property EndRem As Decimal = 0
    Public Property StartDbRem As Decimal = 0
    Public Property EndDbRem As Decimal = 0
    Public Property StartCrRem As Decimal = 0
    Public Property EndCrRem As Decimal = 0
    Public Property VarianceSumm As Decimal = 0
    ''' <summary>
    ''' Staging list of copied account rows, filled in the constructor and read only by Compact.
    ''' </summary>
    Private Property UncompressedAccList As List(Of Reconciliation.ReconcilationAccountSpecificationRow) = New List(Of Reconciliation.ReconcilationAccountSpecificationRow)
    Public Property MyAccList As BindingList(Of PrintUtils.ReconciliationAccGridRow)
    Public Property PartnerAccList As BindingList(Of PrintUtils.ReconciliationAccGridRow)
    Public Property OurCalcList As BindingList(Of ReconciliationCalcGridRow)
    Private mReconciliationAccTypes As DirectoriesInner.ReconciliationAccTypesDataProvider

    Public Sub New(Doc As Reconciliation, BOS As BusinessObjectsServer)
        Dim Line As Reconciliation.ReconcilationAccountSpecificationRow
        Dim CalcLine As PrintUtils.ReconciliationCalcGridRow
        mReconciliationAccTypes = BOS.Data.GetReconciliationAccTypesDataProviderInnerDir()
        ' Loads the account type directory here, before Compact calls GetValueByKey for captions.
        mReconciliationAccTypes.Execute(Nothing)
        MyAccList = New BindingList(Of PrintUtils.ReconciliationAccGridRow)
        PartnerAccList = New BindingList(Of PrintUtils.ReconciliationAccGridRow)
        OurCalcList = New BindingList(Of PrintUtils.ReconciliationCalcGridRow)
        Company = New CompanyRequisites(BOS)
        Partner = New PartnerInfo

        With Doc
            ' An unset document date leaves DocDate as an empty string.
            If .DocDate <> Nothing Then
                DocDate = .DocDate.FormatDDMMYY
            End If
            DocNum = .DocNum
            Partner.Code = .PartnerCode
            Partner.Name = .PartnerName

            If Not String.IsNullOrWhiteSpace(.PartnerCode) Then
                Dim PartnerRow As Directories.PartnersCacheRow = Nothing
                ' With PartnerID -1 the partner is looked up by its code, otherwise by ID; when no
                ' row comes back, Partner keeps only the code and name set above.
                If .PartnerID = -1 Then
                    PartnerRow = BOS.Cache.Partners.GetPartnerByCode(.PartnerCode, True)
                Else
                    PartnerRow = BOS.Cache.Partners.GetPartnerByID(.PartnerID, True)
                End If
                If PartnerRow IsNot Nothing Then
                    With PartnerRow
                        ' Falls back to the short Caption when FullCaption is blank.
                        Partner.FullName = If(String.IsNullOrWhiteSpace(.FullCaption), .Caption, .FullCaption)
                        Partner.TaxCode = .TaxCode.Trim()
                        Partner.ChiefAccountantFIO = .ChiefaccFIO
                        Partner.ChiefAccountantPost = .ChiefaccPost
                        Partner.ManagerName = .ManagerFIO
                        Partner.ManagerPost = .ManagerPost
                        Partner.Address = .Address
                        Partner.BusAddress = .BusinessAddress
                        Partner.PhoneNumber = .Phone
                        Partner.SettlementAccount = .DefaultSettlAcc
                    End With
                End If
            End If

            CurrencyCode = .CurrCode
            ' When the currency is found in the cache, both the name and the code come from the
            ' cache row; otherwise the document's code stays and CurrencyName remains empty.
            Dim CurrencyRow As Core.Directories.CurrencyRow = BOS.Cache.Currencies().GetCurrencyByCode(.CurrCode, True)
            If CurrencyRow IsNot Nothing Then
                CurrencyName = CurrencyRow.Caption
                CurrencyCode = CurrencyRow.Curr
            End If

            PeriodStartDate = .PeriodStart
            PeriodEndDate = .PeriodEnd

            StartRem = .OurStartRem
            EndRem = .OurEndRem
            VarianceSumm = .OurVarianceSumm
            Comment = .Comment.Trim

            'Делаем "разворотку" строк дебеторки и кредиторки
            For Each Line In Doc.ReconcilationAccountsList
                ' Each row is copied with only its type, account and the two remainders, so
                ' grouping works on a separate list.
                Dim GridLine As New Reconciliation.ReconcilationAccountSpecificationRow(Doc)
                GridLine.AccType = Line.AccType
                GridLine.Account = Line.Account
                GridLine.DBRem = Line.DBRem
                GridLine.CRRem = Line.CRRem
                UncompressedAccList.Add(GridLine)
            Next

            'Строки расчета
            For Each CalcRow As Reconciliation.ReconcilationSpecificationRow In Doc.OurCalcsList
                ' RowNumber is shifted by one, so RowNum 0 prints as 1.
                CalcLine = New PrintUtils.ReconciliationCalcGridRow With {
                      .RowNumber = CalcRow.RowNum + 1,
                      .Date = CalcRow.Date,
                      .DocDescr = CalcRow.BaseDocDescr,
                      .TransComment = CalcRow.TransactionComment,
                      .DBSumm = CalcRow.DBSumm,
                      .CRSumm = CalcRow.CRSumm
                    }
                OurCalcList.Add(CalcLine)
            Next

            ' A positive remainder is shown as debit and a negative one as credit, using its
            ' absolute value. For example, StartRem -150 gives StartDbRem 0 and StartCrRem 150,
            ' and zero gives 0 on both sides.
            StartDbRem = CType(IIf(StartRem >= 0, StartRem, 0), Decimal)
            StartCrRem = CType(IIf(StartRem <= 0, Math.Abs(StartRem), 0), Decimal)
            EndDbRem = CType(IIf(EndRem >= 0, EndRem, 0), Decimal)
            EndCrRem = CType(IIf(EndRem <= 0, Math.Abs(EndRem), 0), Decimal)
            Company = New CompanyRequisites(BOS)
            'Разворачиваем счета
            For Each AccLine As PrintUtils.ReconciliationAccGridRow In Compact(UncompressedAccList)
                ' Grouped lines of types "1" and "3" go to MyAccList, and every other type goes to
                ' PartnerAccList.
                If AccLine.AccType = CStr(1) OrElse AccLine.AccType = CStr(3) Then
                    MyAccList.Add(AccLine)
                Else
                    PartnerAccList.Add(AccLine)
                End If
            Next
        End With
    End Sub

    ''' <summary>
    ''' Returns an empty list for Nothing or empty input. Otherwise it returns one line per distinct
    ''' AccType, in order of first appearance, whose Summ adds DBRem and CRRem of every row in the
    ''' group; for example, type 1 rows (100, 0) and (0, 40) give Summ 140.
    ''' </summary>
    Private Function Compact(ByVal ListToCompact As List(Of Reconciliation.ReconcilationAccountSpecificationRow)) As List(Of PrintUtils.ReconciliationAccGridRow)
        Dim Result As New List(Of PrintUtils.ReconciliationAccGridRow)
        Dim Line As PrintUtils.ReconciliationAccGridRow
        If IsNothing(ListToCompact) = False AndAlso ListToCompact.Count > 0 Then
            Dim GroupList = (From Row In ListToCompact
                             Group By AccType = Row.AccType Into GroupRow = Group)
            For Each Item In GroupList
                Line = New PrintUtils.ReconciliationAccGridRow
                For Each Sz As Reconciliation.ReconcilationAccountSpecificationRow In Item.GroupRow
                    Line.AccType = Sz.AccType
                    Line.AccTypeCaption = mReconciliationAccTypes.GetValueByKey(Sz.AccType)
                    Line.Summ += Sz.DBRem + Sz.CRRem
                Next
                Result.Add(Line)
            Next
        End If
        Return Result
    End Function

End Class
