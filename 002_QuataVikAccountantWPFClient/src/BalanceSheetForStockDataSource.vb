' Collects balance-sheet data for a report. The BalanceForm constructor evaluates every formula
' whose code starts with "01/" twice, once at the start date and once at the end date, and sorts
' the formatted results into bound lists. Detail lines go to the section lists (Assets1, Assets2,
' Capital, Liabilities1, Liabilities2) by code range. Each total or balance code goes to its own
' list. The code boundaries depend on the public-sector setting, and the header strings come from
' the server's parameters.
Imports System.ComponentModel
Imports DevExpress.Data
Imports QuataVik.Core

Public Class BalanceForm
    Public Property Assets1() As New BindingList(Of BalanceRow)
    Public Property TotalAssets1 As New BindingList(Of TotalRow)
    Public Property Assets2 As New BindingList(Of BalanceRow)
    Public Property TotalAssets2 As New BindingList(Of TotalRow)
    Public Property AssetsBalance As New BindingList(Of TotalRow)

    Public Property Capital As New BindingList(Of BalanceRow)
    Public Property TotalCapital As New BindingList(Of TotalRow)

    Public Property Liabilities1 As New BindingList(Of BalanceRow)
    Public Property TotalLiabilities1 As New BindingList(Of TotalRow)
    Public Property Liabilities2 As New BindingList(Of BalanceRow)
    Public Property TotalLiabilities2 As New BindingList(Of TotalRow)
    Public Property LiabilitiesBalance As New BindingList(Of TotalRow)

    Public Property CapitalAndLiabilitiesBalance As New BindingList(Of TotalRow)

    Public Property DocDateToSymbol As String
    Public Property CompanyName As String
    Public Property ManagerName As String
    Public Property AccountantName As String
    Public Property TaxCode As String
    Public Property RegNum As String
    Public Property Address As String
    Public Property BusAddress As String
    Public Property Phone As String
    Public Property RoundRateName As String
    Public Property RoundRateNameEng As String

    ''' <summary>
    ''' All work happens here, so each period needs a new instance. RoundRate divides every non-zero
    ''' value before it is formatted, and Precision is passed to the formula engine.
    ''' </summary>
    Public Sub New(ByVal BOS As BusinessObjects.BusinessObjectsServer, ByVal DateFirst As Date, ByVal DateLast As Date, ByVal RoundRate As Decimal, ByVal Precision As Integer)
        Dim formulae As List(Of BusinessObjects.Directories.FormulasRow) = CType(BOS.Data.GetFormulasDataProvider(), QuataVik.Core.DataProviderBase(Of BusinessObjects.Directories.FormulasRow, BusinessObjects.BusinessObjectsServer)).Execute(Nothing)
        Dim CurrentYearRemainderStr As String = ""
        Dim LastYearRemainderStr As String = ""
        Dim LastYearRemainder As Decimal = 0
        Dim CurrentYearRemainder As Decimal = 0
        Dim FE As BusinessObjects.FormulaEngine
        ' The engine for the whole period is registered with the server first. The end date and
        ' round rate it reports feed the header strings below.
        FE = New BusinessObjects.FormulaEngine(BOS, DateFirst, DateLast, RoundRate, Precision)
        BOS.SetFormulaEngine(FE)
        DocDateToSymbol = DateExtension.DateToSymbol(FE.DateLast)
        RoundRateName = STOC(FE.RoundRate, QuataVik.Accountant.BusinessObjects.Resources.Resources.Dram, QuataVik.Accountant.BusinessObjects.Resources.Resources.Luma)
        RoundRateNameEng = STOC(FE.RoundRate, QuataVik.Accountant.BusinessObjects.Resources.Resources.Dram, QuataVik.Accountant.BusinessObjects.Resources.Resources.Luma,,False)
        CompanyName = BOS.CoreParams.CompanyName
        ManagerName = BOS.Params.ManagerName
        AccountantName = BOS.Params.ChiefAccountantName
        TaxCode = BOS.Params.TaxCode
        Address = BOS.Params.CompanyAddress
        BusAddress = BOS.Params.CompanyBusAddr
        Phone = BOS.Params.Phone
        RegNum = BOS.Params.StateRegister

        ' Section boundary codes. Each section covers the codes from its first row up to, but not
        ' including, its total row.
        Dim AssetsTotal1Row, AssetsTotal2Row, AssetsBalanceRow, CapitalTotalRow, LiabilitiesTotal1Row, LiabilitiesTotal2Row As String
        Dim LiabilitiesBalanceRow, CapitalAndLiabilitiesBalanceRow As String
        Dim Assets2FirstRow, CapitalFirstRow, Liabilities1FirstRow, Liabilities2FirstRow As String

        Dim AssetsFirstRow = "01/010"
        ' The public-sector layout ends with a combined capital and liabilities balance at 01/360.
        ' The other layout has none, so that code is left empty, and since every code handled
        ' below starts with "01/", no formula ever matches it.
        If SettingsHelper.IsPublicSector Then
            AssetsTotal1Row = "01/090"
            Assets2FirstRow = "01/100"
            AssetsTotal2Row = "01/150"
            AssetsBalanceRow = "01/160"
            CapitalFirstRow = "01/170"
            CapitalTotalRow = "01/210"
            Liabilities1FirstRow = "01/220"
            LiabilitiesTotal1Row = "01/270"
            Liabilities2FirstRow = "01/280"
            LiabilitiesTotal2Row = "01/340"
            LiabilitiesBalanceRow = "01/350"
            CapitalAndLiabilitiesBalanceRow = "01/360"
        Else
            AssetsTotal1Row = "01/080"
            Assets2FirstRow = "01/090"
            AssetsTotal2Row = "01/220"
            AssetsBalanceRow = "01/230"
            CapitalFirstRow = "01/240"
            CapitalTotalRow = "01/300"
            Liabilities1FirstRow = "01/310"
            LiabilitiesTotal1Row = "01/360"
            Liabilities2FirstRow = "01/370"
            LiabilitiesTotal2Row = "01/490"
            LiabilitiesBalanceRow = "01/500"
            CapitalAndLiabilitiesBalanceRow = ""
        End If

        ' Formulae are processed in the order the provider returns them, and this is also the
        ' order in which rows appear in each list.
        For Each formula As BusinessObjects.Directories.FormulasRow In formulae
            If Left(formula.Code, 3) = "01/" Then
                ' Each value is evaluated with an engine limited to a single day: DateFirst gives
                ' the last-year column and DateLast gives the current-year column.
                FE = BOS.GetFormulaEngine(DateFirst, DateFirst)
                Try
                    ' Any evaluation error is rethrown as an ASException that carries only the
                    ' original message.
                    LastYearRemainder = CDec(FE.f(formula.Code))
                Catch ex As Exception
                    Throw New QuataVik.Core.ASException(ex.Message)
                End Try
                ' Zero is shown as an empty cell. Otherwise the value is divided by RoundRate, so
                ' 2,500,000 with RoundRate 1000 gives 2500, which is formatted to width 16 with
                ' the engine's precision.
                If LastYearRemainder = 0 Then
                    LastYearRemainderStr = ""
                Else
                    LastYearRemainderStr = DecimalExtension.CurrencyFormat(LastYearRemainder / RoundRate, 16, FE.Precision)
                End If
                FE = BOS.GetFormulaEngine(DateLast, DateLast)
                Try
                    CurrentYearRemainder = CDec(FE.f(formula.Code))
                Catch ex As Exception
                    Throw New QuataVik.Core.ASException(ex.Message)
                End Try
                If CurrentYearRemainder = 0 Then
                    CurrentYearRemainderStr = ""
                Else
                    CurrentYearRemainderStr = DecimalExtension.CurrencyFormat(CurrentYearRemainder / RoundRate, 16, FE.Precision)
                End If
                ' Total and balance codes become TotalRow entries without a caption, and all other
                ' codes become captioned detail rows.
                If StringExtension.Inlist(formula.Code, AssetsTotal1Row, AssetsTotal2Row, AssetsBalanceRow, CapitalTotalRow, LiabilitiesTotal1Row, LiabilitiesTotal2Row, LiabilitiesBalanceRow, CapitalAndLiabilitiesBalanceRow) Then
                    Dim total As New TotalRow With {.LastYearRemainder = LastYearRemainderStr, .CurrentYearRemainder = CurrentYearRemainderStr}
                    Select Case formula.Code
                        Case AssetsTotal1Row
                            TotalAssets1.Add(total)
                        Case AssetsTotal2Row
                            TotalAssets2.Add(total)
                        Case AssetsBalanceRow
                            AssetsBalance.Add(total)
                        Case CapitalTotalRow
                            TotalCapital.Add(total)
                        Case LiabilitiesTotal1Row
                            TotalLiabilities1.Add(total)
                        Case LiabilitiesTotal2Row
                            TotalLiabilities2.Add(total)
                        Case LiabilitiesBalanceRow
                            LiabilitiesBalance.Add(total)
                        Case CapitalAndLiabilitiesBalanceRow
                            CapitalAndLiabilitiesBalance.Add(total)
                    End Select
                Else
                    ' RowCode drops the "01/" prefix, so "01/010" is stored as "010".
                    Dim balance As New BalanceRow With {.RowCode = Mid(formula.Code, 4), .Caption = formula.Caption, .LastYearRemainder = LastYearRemainderStr, .CurrentYearRemainder = CurrentYearRemainderStr}
                    ' The ranges use string comparison, which orders correctly because codes are
                    ' three zero-padded digits. In the non-public layout, "01/150" is >= "01/090"
                    ' and < "01/220", so it lands in Assets2. A code that falls in no range, such
                    ' as one after the last total, is not added anywhere.
                    If formula.Code >= AssetsFirstRow AndAlso formula.Code < AssetsTotal1Row Then
                        Assets1.Add(balance)
                    ElseIf formula.Code >= Assets2FirstRow AndAlso formula.Code < AssetsTotal2Row Then
                        Assets2.Add(balance)
                    ElseIf formula.Code >= CapitalFirstRow AndAlso formula.Code < CapitalTotalRow Then
                        Capital.Add(balance)
                    ElseIf formula.Code >= Liabilities1FirstRow AndAlso formula.Code < LiabilitiesTotal1Row Then
                        Liabilities1.Add(balance)
                    ElseIf formula.Code >= Liabilities2FirstRow AndAlso formula.Code < LiabilitiesTotal2Row Then
                        Liabilities2.Add(balance)
                    End If

                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Detail line of a section. Both amounts are already formatted text and are empty for zero.
    ''' </summary>
    Public Class BalanceRow
        Public Property Caption As String
        Public Property RowCode As String
        Public Property LastYearRemainder() As String
        Public Property CurrentYearRemainder() As String
    End Class

    ''' <summary>
    ''' Total or balance line that holds only the two formatted amounts, each empty for zero.
    ''' </summary>
    Public Class TotalRow
        Public Property LastYearRemainder() As String
        Public Property CurrentYearRemainder() As String
    End Class
End Class
''' <summary>
''' BindingList that reports a fixed data source name and derives field display names through
''' IDisplayNameProvider.
''' </summary>
Public Class DesignerBinding(Of T)
    Inherits BindingList(Of T)
    Implements IDisplayNameProvider

    Private myDisplayName As String
    Public Function GetDataSourceDisplayName() As String Implements IDisplayNameProvider.GetDataSourceDisplayName
        Return myDisplayName
    End Function

    ''' <summary>
    ''' Only the last accessor of the path is passed to GetFieldName. The array must not be empty,
    ''' since UBound of an empty array is -1.
    ''' </summary>
    Public Function GetFieldDisplayName(fieldAccessors() As String) As String Implements IDisplayNameProvider.GetFieldDisplayName
        Return GetFieldName(fieldAccessors(UBound(fieldAccessors)))
    End Function

    ''' <summary>
    ''' The name given here is what GetDataSourceDisplayName returns.
    ''' </summary>
    Public Sub New(ByVal DisplayName As String)
        myDisplayName = DisplayName
    End Sub
End Class
