' Builds a report describing the connected database: a fixed seven-row summary of identity, path,
' size and version, optionally followed by row-count tables for directories, documents and
' journals. The caller fills the public properties before the report is shown. BeforeShowReport
' clears ReportPanel and writes the summary table, and when the constructor flag is set it calls
' the three private table builders. Each builder declares its own named table, adds a blank spacer
' row, a bold title row and a bordered header row, then one data row per entry of a fixed, ordered
' list that is found in the matching dictionary with a non-zero count. GetDirectoryName and
' GetJournalName turn database table names into localized captions for those rows.
Imports System.Windows
Imports QuataVik.Core
Imports QuataVik.Core.UI
Namespace Directories
Public Class DatabaseSystemInfoReport
    Inherits QuataVik.Core.UI.AsReport

    ''' <summary>
    ''' These text properties are printed exactly as supplied in the second column of the summary
    ''' table. Each defaults to an empty string, so a value the caller never sets prints as an empty
    ''' cell.
    ''' </summary>
    Public Property DBName As String = ""
    Public Property DBSize As String = ""
    Public Property UnallocatedSpace As String = ""
    ''' <summary>
    ''' ServerName is also passed to GetBackupDirectory when the summary is built, so it must be set
    ''' before the report is shown.
    ''' </summary>
    Public Property ServerName As String = ""
    Public Property DBFullPath As String = ""

    ''' <summary>
    ''' Printed in the last row of the summary table, under the VersionCapital caption.
    ''' </summary>
    Public Property DatabaseVersionNumber As String = ""
    ''' <summary>
    ''' Row counts keyed by database table name. CreateTableDirectoryInfo looks entries up with the
    ''' exact upper-case names in its dirList, so keys that are not in that list are never shown.
    ''' </summary>
    Public Property DirectoryInfo As Dictionary(Of String, Long)
    ''' <summary>
    ''' Per-document statistics keyed by Byte. CreateTableDocumentsInfo looks them up with
    ''' DocumentType values converted to Byte, and takes each row's caption from the DocInfo itself.
    ''' </summary>
    Public Property DocumentsInfo As Dictionary(Of Byte, BusinessObjects.Directories.DocInfo)
    ''' <summary>
    ''' Per-journal statistics keyed by journal table name, looked up with the upper-case names in
    ''' the journalsList of CreateTableJournalsInfo.
    ''' </summary>
    Public Property JournalsInfo As Dictionary(Of String, BusinessObjects.Directories.JournalInfo)
    ''' <summary>
    ''' Set only in the constructor. It decides whether the three statistic tables follow the
    ''' summary.
    ''' </summary>
    Private ShowStatisticInfo As Boolean

    ''' <summary>
    ''' With the default of False the report contains only the seven-row summary, and the three
    ''' dictionaries are not read.
    ''' </summary>
    Sub New(Optional ShowStatisticInfo As Boolean = False)
        Me.ShowStatisticInfo = ShowStatisticInfo
    End Sub

    ''' <summary>
    ''' Localized title of the report.
    ''' </summary>
    Public Overrides Function Caption() As String
        Return QuataVik.Core.Resources.DatabaseSystemInfo
    End Function

    ''' <summary>
    ''' A fixed identifier string, unlike the localized Caption.
    ''' </summary>
    Public Overrides ReadOnly Property Name As String
        Get
            Return "DatabaseSystemInfoReport"
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds the whole report content from the current property values and returns True
    ''' unconditionally. ClearAll runs first, so showing the report again replaces the earlier
    ''' tables instead of adding to them.
    ''' </summary>
    Public Overrides Function BeforeShowReport() As Boolean
        Dim colDef As List(Of AsRepColumn) = New List(Of AsRepColumn)
        ' In VB the bound 6 is the upper index, so this array holds seven rows (0 to 6), one per
        ' summary line.
        Dim rows(6) As List(Of Object)
        ' The label column is 330 wide, the same first-column width used by all three statistic
        ' tables. The value column is wider (500) so it can hold full paths.
        Const wCol1 As Short = 330, wCol2 As Short = 500
        colDef.Add(New AsRepColumn(wCol1))
        colDef.Add(New AsRepColumn(wCol2))
        ' Every row is a two-item list: a localized label, then the value.
        With ReportPanel
            .ClearAll()
            .AddTableDefinition("DatabaseSystemInfo", colDef)

            For i As Integer = 0 To 6
                rows(i) = New List(Of Object)
            Next
            rows(0).Add(QuataVik.Core.Resources.Database)
            rows(0).Add(DBName)
            rows(1).Add(QuataVik.Core.Resources.Server)
            rows(1).Add(ServerName)
            rows(2).Add(QuataVik.Core.Resources.DatabasePath)
            rows(2).Add(DBFullPath)
            rows(3).Add(QuataVik.Core.Resources.BackupPath)
            ' The backup directory is not a property of this class. It is queried at show time
            ' from Main.BOS.CS for ServerName.
            rows(3).Add(Main.BOS.CS.GetBackupDirectory(ServerName))
            rows(4).Add(QuataVik.Core.Resources.Size)
            rows(4).Add(DBSize)
            rows(5).Add(QuataVik.Core.Resources.UnallocSpace)
            rows(5).Add(UnallocatedSpace)
            rows(6).Add(QuataVik.Core.Resources.VersionCapital)
            rows(6).Add(DatabaseVersionNumber)
            ' Rows are added in array order, which fixes the display order from database name down
            ' to version.
            For i As Integer = 0 To 6
                Dim r = rows(i)
                .AddTableRow("DatabaseSystemInfo", r)
            Next
            ' The statistic tables are appended after the summary in a fixed order: directories,
            ' documents, journals. Each one is built only when its dictionary has entries, because
            ' a non-zero Count converts to True.
            If ShowStatisticInfo Then
                If DirectoryInfo.Count Then
                    CreateTableDirectoryInfo()
                End If
                If DocumentsInfo.Count Then
                    CreateTableDocumentsInfo()
                End If
                If JournalsInfo.Count Then
                    CreateTableJournalsInfo()
                End If
            End If
            ' Even/odd row styling is switched on after every table has been added to the panel.
            .EvenOddStyle = True
        End With
        Return True
    End Function

    ''' <summary>
    ''' Appends the directory table: a name column and a right-aligned count column. Only tables
    ''' named in dirList that have a non-zero count produce data rows.
    ''' </summary>
    Private Sub CreateTableDirectoryInfo()
        Dim colDef As List(Of AsRepColumn) = New List(Of AsRepColumn)
        Dim dirList As New List(Of String)
        Dim r As List(Of Object)
        ' The first width matches the summary label column. The count column is numeric with zero
        ' decimals, so counts print as whole numbers.
        Const wCol1 As Short = 330, wCol2 As Short = 160
        colDef.Add(New AsRepColumn(wCol1))
        colDef.Add(New AsRepColumn(wCol2) With {.ValuesStyle = AsRepColStyle.NumericStyle,
                                                .CurrencyPrecision = 0,
                                                .DataAlignment = TextAlignment.Right})
        ReportPanel.AddTableDefinition("DatabaseDirectoryInfo", colDef)
        ' The order of this list is the order of rows in the report. A name missing from
        ' DirectoryInfo is skipped.
        dirList.Add("CHARTOFACC")
        dirList.Add("PARTNERS")
        dirList.Add("PARTTYPE")
        dirList.Add("PARTACCOUNTSINBANK")
        dirList.Add("SERVICES")
        dirList.Add("SERVPRICELIST")
        dirList.Add("QNTUNIT")
        dirList.Add("CURR")
        dirList.Add("CURREXCHG")
        dirList.Add("BANKAM")
        dirList.Add("ACCOUNTSINBANK")
        dirList.Add("CASHES")
        dirList.Add("STDCOMM")
        dirList.Add("PATTERNS")
        dirList.Add("FORMULAS")
        dirList.Add("ACCCORRS")
        dirList.Add("MATERIALS")
        dirList.Add("MATERGRP")
        dirList.Add("CPACODES")
        dirList.Add("PARTNERSMT")
        dirList.Add("MTPRICELIST")
        dirList.Add("MTCOMPLECTS")
        dirList.Add("MTCOMPLECTSPART")
        dirList.Add("STORAGE")
        dirList.Add("FADEPARTMENTS")
        dirList.Add("EMPLOYEES")
        dirList.Add("WORDERS")
        dirList.Add("DEPARTMENTS")
        dirList.Add("POSITIONS")
        dirList.Add("PROFESSIONS")
        dirList.Add("WFEESHOLDS1")
        dirList.Add("WFEESHOLDS2")
        dirList.Add("WFEESHOLDS9")
        dirList.Add("WTABELS")
        dirList.Add("INCOMETAX")
        dirList.Add("FAINVNUM")
        dirList.Add("FATYPES")
        ' An empty row that separates this table from the one above it.
        ReportPanel.AddTableRow("DatabaseDirectoryInfo", New List(Of Object))

        Dim rowCells As List(Of AsRepRowCell) = New List(Of AsRepRowCell)
        Dim rowCell As AsRepRowCell = New AsRepRowCell()
        rowCell.sValue = QuataVik.Core.Resources.Directories
        ' Spanning both columns lets the title stretch across the full table width.
        rowCell.ColumnSpan = 2
        rowCell.FontSize = 12
        rowCell.FontWeight = FontWeights.Bold
        rowCells.Add(rowCell)
        ' Added with AddTableSpanRow rather than AddTableRow, so the cell's span, font and weight
        ' settings apply.
        ReportPanel.AddTableSpanRow("DatabaseDirectoryInfo", rowCells, AsRepRowStyle.TableRow)

        ' Header cells get top, bottom and left borders and bold text to set them apart from the
        ' data rows below.
        rowCell = New AsRepRowCell()
        rowCell.sValue = QuataVik.Core.Resources.Name
        With rowCell
            .Borders.Add(BorderType.BottomBorder)
            .Borders.Add(BorderType.TopBorder)
            .Borders.Add(BorderType.LeftBorder)
            .FontWeight = FontWeights.Bold
        End With
        rowCells = New List(Of AsRepRowCell)
        rowCells.Add(rowCell)
        rowCell = New AsRepRowCell()
        rowCell.sValue = QuataVik.Core.Resources.RowCount
        With rowCell
            .Borders.Add(BorderType.BottomBorder)
            .Borders.Add(BorderType.LeftBorder)
            .Borders.Add(BorderType.TopBorder)
            .FontWeight = FontWeights.Bold
        End With
        rowCells.Add(rowCell)
        ReportPanel.AddTableSpanRow("DatabaseDirectoryInfo", rowCells, AsRepRowStyle.TableRow)

        With ReportPanel
            For i As Integer = 0 To dirList.Count - 1
                ' Rows need both a key in DirectoryInfo and a non-zero count. For example,
                ' PARTNERS = 125 yields the row (Partners caption, 125), while PARTNERS = 0 or a
                ' missing key yields no row.
                If Me.DirectoryInfo.ContainsKey(dirList(i)) Then
                    If Me.DirectoryInfo(dirList(i)) <> 0 Then
                        r = New List(Of Object)
                        ' The caption comes from GetDirectoryName. The raw count goes in the
                        ' numeric column, where the column style formats it.
                        r.Add(GetDirectoryName(dirList(i)))
                        r.Add(Me.DirectoryInfo(dirList(i)))
                        .AddTableRow("DatabaseDirectoryInfo", r)
                    End If
                End If
            Next
        End With
    End Sub

    ''' <summary>
    ''' Maps a database table name to its localized caption, drawn from either the core or the
    ''' business-object resources. Matching is case-insensitive because the name is upper-cased
    ''' first, for example "partners" gives the Partners caption. A name with no case returns
    ''' Nothing.
    ''' </summary>
    Private Function GetDirectoryName(tableName As String) As String
        Select Case tableName.ToUpper
            Case "CHARTOFACC"
                Return BusinessObjects.Resources.Resources.ChartOfAccount
            Case "PARTNERS"
                Return QuataVik.Core.Resources.Partners
            Case "PARTTYPE"
                Return QuataVik.Core.Resources.PartnersGroups
            Case "PARTACCOUNTSINBANK"
                Return QuataVik.Core.Resources.PartnerAccountsInBank
            Case "SERVICES"
                Return QuataVik.Core.Resources.Services
            Case "SERVPRICELIST"
                Return BusinessObjects.Resources.Resources.ServPrices
            Case "QNTUNIT"
                Return QuataVik.Core.Resources.MeasureUnits
            Case "CURR"
                Return QuataVik.Core.Resources.Currencies
            Case "CURREXCHG"
                Return QuataVik.Core.Resources.ExchangeRates
            Case "BANKAM"
                Return QuataVik.Core.Resources.Banks
            Case "ACCOUNTSINBANK"
                Return QuataVik.Core.Resources.AccountInBank
            Case "CASHES"
                Return QuataVik.Core.Resources.Cashes
            Case "STDCOMM"
                Return QuataVik.Core.Resources.StandartComments
            Case "PATTERNS"
                Return BusinessObjects.Resources.Resources.Patterns
            Case "FORMULAS"
                Return QuataVik.Core.Resources.Formulas
            Case "ACCCORRS"
                Return BusinessObjects.Resources.Resources.AccCorrs
            Case "MATERIALS"
                Return BusinessObjects.Resources.Resources.Materials
            Case "MATERGRP"
                Return BusinessObjects.Resources.Resources.MaterGrpsShort
            Case "CPACODES"
                Return QuataVik.Core.Resources.CPAClassifications
            Case "PARTNERSMT"
                Return BusinessObjects.Resources.Resources.PartnersMTAndServices
            Case "MTPRICELIST"
                Return BusinessObjects.Resources.Resources.MTPricesShort
            Case "STORAGE"
                Return QuataVik.Core.Resources.Storages
            Case "FADEPARTMENTS"
                Return BusinessObjects.Resources.Resources.FAStructDepartment
            Case "WORDERS"
                Return BusinessObjects.Resources.Resources.WOrdersList
            Case "DEPARTMENTS"
                Return BusinessObjects.Resources.Resources.Departments
            Case "POSITIONS"
                Return QuataVik.Core.Resources.Positions
            Case "PROFESSIONS"
                Return BusinessObjects.Resources.Resources.Professions
            Case "EMPLOYEES"
                Return QuataVik.Core.Resources.Employees
            Case "WTABELS"
                Return BusinessObjects.Resources.Resources.Tabels
            Case "INCOMETAX"
                Return BusinessObjects.Resources.Resources.IncomeTax
            Case "FAINVNUM"
                Return BusinessObjects.Resources.Resources.FixedAssets
            Case "FATYPES"
                Return BusinessObjects.Resources.Resources.FATypes
            Case "FAGROUPS"
                Return BusinessObjects.Resources.Resources.FAGroups
            Case "FAINITVALUES"
                Return BusinessObjects.Resources.Resources.FAInitSumms
            Case "MTCOMPLECTS"
                Return QuataVik.Core.Resources.Complects
            Case "MTCOMPLECTSPART"
                Return BusinessObjects.Resources.Resources.MTComplectsParts
            Case "WFEESHOLDS1"
                Return BusinessObjects.Resources.Resources.Fees
            Case "WFEESHOLDS2"
                Return BusinessObjects.Resources.Resources.Holds
            Case "WFEESHOLDS9"
                Return BusinessObjects.Resources.Resources.SysFeesHolds
            ' An unknown table name gives Nothing, which would become the name cell of that row.
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Appends the documents table with four columns: caption, row count, list-of-rows count and
    ''' date period. A row is added only for document types in docList whose DocInfo has a non-zero
    ''' rowsCount.
    ''' </summary>
    Private Sub CreateTableDocumentsInfo()
        ' The two count columns are numeric with zero decimals. The last column is right-aligned
        ' text, because the period arrives already formatted from DocInfo.
        Const wCol1 As Short = 330, wCol2 As Short = 160, wCol3 As Short = 200, wCol4 As Short = 200
        Dim colDef As List(Of AsRepColumn) = New List(Of AsRepColumn)
        colDef.Add(New AsRepColumn(wCol1))
        colDef.Add(New AsRepColumn(wCol2) With {.ValuesStyle = AsRepColStyle.NumericStyle,
                                                .CurrencyPrecision = 0,
                                                .DataAlignment = TextAlignment.Right})
        colDef.Add(New AsRepColumn(wCol3) With {.ValuesStyle = AsRepColStyle.NumericStyle,
                                                .CurrencyPrecision = 0,
                                                .DataAlignment = TextAlignment.Right})
        colDef.Add(New AsRepColumn(wCol4) With {.DataAlignment = TextAlignment.Right,
                                                .ValuesStyle = AsRepColStyle.TextStyle})
        ReportPanel.AddTableDefinition("DatabaseDocumentsInfo", colDef)
        ' The order of this list fixes the order of rows in the report. Types that have no entry
        ' in DocumentsInfo are skipped.
        Dim docList As New List(Of BusinessObjects.DocumentType)
        docList.Add(BusinessObjects.DocumentType.MemOrderDoc)
        docList.Add(BusinessObjects.DocumentType.InvoiceForPayDoc)
        docList.Add(BusinessObjects.DocumentType.CashInDoc)
        docList.Add(BusinessObjects.DocumentType.CashOutDoc)
        docList.Add(BusinessObjects.DocumentType.MTInvoiceDoc)
        docList.Add(BusinessObjects.DocumentType.ReconciliationDoc)
        docList.Add(BusinessObjects.DocumentType.ReceivedServiceDoc)
        docList.Add(BusinessObjects.DocumentType.WG_AbsencesDoc)
        docList.Add(BusinessObjects.DocumentType.WG_VacationCalcDoc)
        docList.Add(BusinessObjects.DocumentType.WG_PaymentDoc)
        docList.Add(BusinessObjects.DocumentType.PayOrdDoc)
        docList.Add(BusinessObjects.DocumentType.WG_ConstFeeHoldDoc)
        docList.Add(BusinessObjects.DocumentType.WG_AutoFeeHoldDoc)
        docList.Add(BusinessObjects.DocumentType.WG_PaymentsFromAccDoc)
        docList.Add(BusinessObjects.DocumentType.WG_SyntEntriesDoc)
        docList.Add(BusinessObjects.DocumentType.WG_SocBenefitCalcDoc)
        docList.Add(BusinessObjects.DocumentType.MTInvoiceRetailDoc)
        docList.Add(BusinessObjects.DocumentType.MTMoveDoc)
        docList.Add(BusinessObjects.DocumentType.MTIncomeDoc)
        docList.Add(BusinessObjects.DocumentType.MTExpenseDoc)
        docList.Add(BusinessObjects.DocumentType.MTReturnFromCustomerDoc)
        docList.Add(BusinessObjects.DocumentType.MTReturnToSupplierDoc)
        docList.Add(BusinessObjects.DocumentType.MTOverheadExpDoc)
        docList.Add(BusinessObjects.DocumentType.MTImportDeclarationDoc)
        docList.Add(BusinessObjects.DocumentType.MTComplectationDoc)
        docList.Add(BusinessObjects.DocumentType.MTVATCorrectionDoc)
        docList.Add(BusinessObjects.DocumentType.MTDeComplectationDoc)
        docList.Add(BusinessObjects.DocumentType.MTRevaluationDoc)
        docList.Add(BusinessObjects.DocumentType.MTInvoiceUnitGEDoc)
        docList.Add(BusinessObjects.DocumentType.MTStockTakingDoc)
        docList.Add(BusinessObjects.DocumentType.PartnerRevaluationDoc)
        docList.Add(BusinessObjects.DocumentType.QWIncomeDoc)
        docList.Add(BusinessObjects.DocumentType.SyntAccRevaluationDoc)
        docList.Add(BusinessObjects.DocumentType.QWOffDoc)
        docList.Add(BusinessObjects.DocumentType.QWIncomeRemDoc)
        docList.Add(BusinessObjects.DocumentType.QWExploitDoc)
        docList.Add(BusinessObjects.DocumentType.QWMoveDoc)
        docList.Add(BusinessObjects.DocumentType.SyntAccPartGroupRevaluationDoc)
        docList.Add(BusinessObjects.DocumentType.QWMoveDoc)
        docList.Add(BusinessObjects.DocumentType.CurrencyConversionDoc)
        docList.Add(BusinessObjects.DocumentType.FAMOV_MovementDoc)
        docList.Add(BusinessObjects.DocumentType.FAPRT_PartialLiquidationDoc)
        docList.Add(BusinessObjects.DocumentType.FARVL_RevaluationDoc)
        docList.Add(BusinessObjects.DocumentType.FAREC_ReconstructionDoc)
        docList.Add(BusinessObjects.DocumentType.FAOFF_WriteOffDoc)
        docList.Add(BusinessObjects.DocumentType.FARIO_ReturnInOperationDoc)
        docList.Add(BusinessObjects.DocumentType.FATMP_TemporaryDemountingDoc)
        docList.Add(BusinessObjects.DocumentType.FAAMT_AmortisationDoc)
        docList.Add(BusinessObjects.DocumentType.FAPUR_PurchaseDoc)
        docList.Add(BusinessObjects.DocumentType.FAStockTakingDoc)
        docList.Add(BusinessObjects.DocumentType.FASTR_StartDateDoc)
        ' A blank spacer row before the title, the same as in the other statistic tables.
        ReportPanel.AddTableRow("DatabaseDocumentsInfo", New List(Of Object))

        Dim rowCells As List(Of AsRepRowCell) = New List(Of AsRepRowCell)
        Dim rowCell As AsRepRowCell = New AsRepRowCell()
        rowCell.sValue = QuataVik.Core.Resources.Documents
        ' The title spans the first two of the four columns.
        rowCell.ColumnSpan = 2
        rowCell.FontSize = 12
        rowCell.FontWeight = FontWeights.Bold
        rowCells.Add(rowCell)
        ReportPanel.AddTableSpanRow("DatabaseDocumentsInfo", rowCells, AsRepRowStyle.TableRow)

        ' A new list is started so the header row does not carry over the title cell added above.
        rowCells = New List(Of AsRepRowCell)
        rowCell = New AsRepRowCell()
        rowCell.sValue = QuataVik.Core.Resources.Name
        With rowCell
            .Borders.Add(BorderType.BottomBorder)
            .Borders.Add(BorderType.TopBorder)
            .Borders.Add(BorderType.LeftBorder)
            .FontWeight = FontWeights.Bold
        End With
        rowCells.Add(rowCell)
        rowCell = New AsRepRowCell()
        rowCell.sValue = QuataVik.Core.Resources.RowCount
        With rowCell
            .Borders.Add(BorderType.BottomBorder)
            .Borders.Add(BorderType.LeftBorder)
            .Borders.Add(BorderType.TopBorder)
            .FontWeight = FontWeights.Bold
        End With
        rowCells.Add(rowCell)
        rowCell = New AsRepRowCell()
        rowCell.sValue = QuataVik.Core.Resources.ListOfRowsCount
        With rowCell
            .Borders.Add(BorderType.BottomBorder)
            .Borders.Add(BorderType.LeftBorder)
            .Borders.Add(BorderType.TopBorder)
            .FontWeight = FontWeights.Bold
        End With
        rowCells.Add(rowCell)
        rowCell = New AsRepRowCell()
        rowCell.sValue = QuataVik.Core.Resources.DatePeriod
        With rowCell
            .Borders.Add(BorderType.BottomBorder)
            .Borders.Add(BorderType.LeftBorder)
            .Borders.Add(BorderType.TopBorder)
            .FontWeight = FontWeights.Bold
        End With
        rowCells.Add(rowCell)
        ReportPanel.AddTableSpanRow("DatabaseDocumentsInfo", rowCells, AsRepRowStyle.TableRow)
        ' docInfo is reused on every pass. TryGetValue overwrites it on each lookup, so it only
        ' holds a valid value inside the branch where the lookup succeeded.
        Dim r As List(Of Object), docInfo As BusinessObjects.Directories.DocInfo = Nothing
        With ReportPanel
            For i As Integer = 0 To docList.Count - 1
                If DocumentsInfo.TryGetValue(docList(i), docInfo) Then
                    ' A document type whose rowsCount is zero produces no row, even when it has an
                    ' entry in the dictionary.
                    If docInfo.rowsCount <> 0 Then
                        r = New List(Of Object)
                        ' Unlike the directory and journal tables, the caption here comes from
                        ' DocInfo rather than from a local name lookup.
                        r.Add(docInfo.DocCaption)
                        r.Add(docInfo.rowsCount)
                        r.Add(docInfo.listOfRowsCount)
                        r.Add(docInfo.dataPeriod)
                        .AddTableRow("DatabaseDocumentsInfo", r)
                    End If
                End If
            Next
        End With
    End Sub

    ''' <summary>
    ''' Maps a journal table name to a localized caption, case-insensitively through ToUpper. For
    ''' example "sales" gives the Sales caption, and an unrecognized name returns Nothing.
    ''' </summary>
    Private Function GetJournalName(dbJournalName As String) As String
        Select Case dbJournalName.ToUpper
            Case "ENTRIES"
                Return BusinessObjects.Resources.Resources.Transactions
            Case "DRAFTENTRIES"
                Return BusinessObjects.Resources.Resources.DraftEntries
            Case "SALES"
                Return BusinessObjects.Resources.Resources.Sales
            Case "ACCREST1"
                Return BusinessObjects.Resources.Resources.InitialRems
            Case "ACCREST2"
                Return BusinessObjects.Resources.Resources.PartnerInitialRems
            Case "MTHI"
                Return BusinessObjects.Resources.Resources.MTOperations
            Case "QWHI"
                Return BusinessObjects.Resources.Resources.QWOperations
            Case "WENTRIES"
                Return BusinessObjects.Resources.Resources.WgRepEntries
            Case "FAOPERATIONS"
                Return BusinessObjects.Resources.Resources.FAOperation
            Case "IBTRANSACTIONS"
                Return QuataVik.Core.Resources.IBImportedTransactionsShort
            Case "BANKTRANSACTIONS"
                Return BusinessObjects.Resources.Resources.ImportedTransactions
            Case "DOCUMENTS"
                Return Core.Resources.Documents
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Appends the journals table with three columns: journal caption, row count and date period.
    ''' Only journals in journalsList with a non-zero count produce rows.
    ''' </summary>
    Private Sub CreateTableJournalsInfo()
        ' The count column is numeric with zero decimals. The period column is right-aligned text
        ' taken as supplied.
        Const wCol1 As Short = 330, wCol2 As Short = 160, wCol3 As Short = 200
        Dim colDef As List(Of AsRepColumn) = New List(Of AsRepColumn)
        colDef.Add(New AsRepColumn(wCol1))
        colDef.Add(New AsRepColumn(wCol2) With {.ValuesStyle = AsRepColStyle.NumericStyle,
                                                .CurrencyPrecision = 0,
                                                .DataAlignment = TextAlignment.Right})
        colDef.Add(New AsRepColumn(wCol3) With {.ValuesStyle = AsRepColStyle.TextStyle,
                                                .DataAlignment = TextAlignment.Right})
        ReportPanel.AddTableDefinition("DatabaseJournalsInfo", colDef)

        ' Every name in this list has a matching case in GetJournalName. The list order is the
        ' order of rows in the report.
        Dim journalsList As New List(Of String)
        journalsList.Add("ENTRIES")
        journalsList.Add("DRAFTENTRIES")
        journalsList.Add("SALES")
        journalsList.Add("ACCREST1")
        journalsList.Add("ACCREST2")
        journalsList.Add("MTHI")
        journalsList.Add("QWHI")
        journalsList.Add("WENTRIES")
        journalsList.Add("FAOPERATIONS")
        journalsList.Add("IBTRANSACTIONS")
        journalsList.Add("BANKTRANSACTIONS")
        journalsList.Add("DOCUMENTS")
        ReportPanel.AddTableRow("DatabaseJournalsInfo", New List(Of Object))

        Dim rowCells As List(Of AsRepRowCell) = New List(Of AsRepRowCell)
        Dim rowCell As AsRepRowCell = New AsRepRowCell()
        rowCell.sValue = QuataVik.Core.Resources.Journals
        rowCell.ColumnSpan = 2
        rowCell.FontSize = 12
        rowCell.FontWeight = FontWeights.Bold
        rowCells.Add(rowCell)
        ReportPanel.AddTableSpanRow("DatabaseJournalsInfo", rowCells, AsRepRowStyle.TableRow)

        ' The header row is built in a fresh list, separate from the title row above it.
        rowCells = New List(Of AsRepRowCell)
        rowCell = New AsRepRowCell()
        rowCell.sValue = QuataVik.Core.Resources.Name
        With rowCell
            .Borders.Add(BorderType.BottomBorder)
            .Borders.Add(BorderType.TopBorder)
            .Borders.Add(BorderType.LeftBorder)
            .FontWeight = FontWeights.Bold
        End With
        rowCells.Add(rowCell)
        rowCell = New AsRepRowCell()
        rowCell.sValue = QuataVik.Core.Resources.RowCount
        With rowCell
            .Borders.Add(BorderType.BottomBorder)
            .Borders.Add(BorderType.LeftBorder)
            .Borders.Add(BorderType.TopBorder)
            .FontWeight = FontWeights.Bold
        End With
        rowCells.Add(rowCell)
        rowCell = New AsRepRowCell()
        rowCell.sValue = QuataVik.Core.Resources.DatePeriod
        With rowCell
            .Borders.Add(BorderType.BottomBorder)
            .Borders.Add(BorderType.LeftBorder)
            .Borders.Add(BorderType.TopBorder)
            .FontWeight = FontWeights.Bold
        End With
        rowCells.Add(rowCell)
        ReportPanel.AddTableSpanRow("DatabaseJournalsInfo", rowCells, AsRepRowStyle.TableRow)
        ' journalInfo is reused on every pass and overwritten by each TryGetValue call.
        Dim r As List(Of Object), journalInfo As BusinessObjects.Directories.JournalInfo = Nothing
        With ReportPanel
            For i As Integer = 0 To journalsList.Count - 1
                ' For example, ENTRIES with a rowsCount of 3400 gives the row (Transactions
                ' caption, 3400, its dataPeriod text), while a count of 0 or a missing key skips
                ' the journal.
                If Me.JournalsInfo.TryGetValue(journalsList(i), journalInfo) Then
                    If journalInfo.rowsCount <> 0 Then
                        r = New List(Of Object)
                        r.Add(GetJournalName(journalsList(i)))
                        r.Add(journalInfo.rowsCount)
                        r.Add(journalInfo.dataPeriod)
                        .AddTableRow("DatabaseJournalsInfo", r)
                    End If
                End If
            Next
        End With
    End Sub

End Class
End Namespace
