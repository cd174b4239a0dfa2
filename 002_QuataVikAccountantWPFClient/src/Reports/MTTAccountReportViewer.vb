' Builds a material T-account report. For one material, or for each entry in a caller's list of
' material, storage and account selections, it prints title rows, an opening-balance row, one row
' per stock movement in the period and closing turnover and balance rows. Movement rows can be
' grouped by corresponding object or broken up by daily balances. Settings live in the inherited
' Parameters collection: the typed properties wrap it, the nested dialog fills it through them,
' and BeforeShowReport reads it when laying out tables. Column definitions from
' GetListOfRepColumns and the span widths computed in MTTAccountForOneItem depend on the same
' flags, so they must change together. Each movement row carries its journal row, which the Edit,
' View, Delete, preview and history overrides use to open the underlying document.
Imports System.Windows
Imports System.Windows.Controls
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects.Reports

Namespace Reports

''' <summary>
''' Report viewer with two modes fixed at construction. Single-material mode is driven by the
''' MaterialCode, Storage and AccountCode parameters. Multi-material mode is driven by a
''' caller-supplied selection list, and each entry becomes its own section separated by page breaks.
''' </summary>
Public Class MTTAccountReportViewer : Inherits AsReport

    ''' <summary>
    ''' Party filter used only in single-material mode, where both values go unchanged to the
    ''' turnover and journal providers. Guid.Empty and -1 are what the providers receive when the
    ''' caller sets nothing; in multi-material mode each selection entry supplies its own party
    ''' values instead.
    ''' </summary>
    Public Property PartyBase As Guid = Guid.Empty
    Public Property PartyRow As Integer = -1

    ''' <summary>
    ''' Set once by the constructor. When True, the dialog skips the material, storage and account
    ''' pickers, those three parameters are registered with Not bMiniDialog, and Name becomes
    ''' MiniMTTAccount.
    ''' </summary>
    Private bMiniDialog As Boolean
    ''' <summary>
    ''' Reaches the providers only through bSelectedRows And bShowByParties, so it has an effect
    ''' only in multi-material mode; in single-material mode the providers always get False.
    ''' </summary>
    Private bShowByParties As Boolean

    ''' <summary>
    ''' Caller's selection list. Only Nothing versus non-Nothing decides the mode, so an empty but
    ''' non-Nothing list still selects multi-material mode and then makes BeforeShowReport return
    ''' False.
    ''' </summary>
    Private mSelectedRows As List(Of BusinessObjects.ListOfSelectedMaterialStorageCostAndSyntheticAcc)
    Private bSelectedRows As Boolean


    ''' <summary>
    ''' Refilled from BOS.Cache on every BeforeShowReport and read only for the captions in the
    ''' storage and account title rows; a code missing from either dictionary just yields an empty
    ''' caption.
    ''' </summary>
    Private mStoragesDict As Dictionary(Of String, BusinessObjects.Directories.StoragesRow)
    Private mAccountsDict As Dictionary(Of String, BusinessObjects.Directories.AccountsCacheRow)

    ''' <summary>
    ''' Names under which the two table definitions are registered with ReportPanel; every row of a
    ''' section is added under one of them, chosen by whether the material's unit is fractional.
    ''' </summary>
    Private Const sListOfRepColumnNameNotUnitFraction As String = "HeadTable"
    Private sListOfRepColumnNameUnitFraction As String = "HeadTableFraction"
    ''' <summary>
    ''' Both lists come from GetListOfRepColumns with the same columns in the same order and differ
    ''' only in quantity precision. Their counts are therefore equal, which is why
    ''' MTTAccountForOneItem uses ListOfRepColumnForUnitFraction.Count as the column total for
    ''' either table.
    ''' </summary>
    Private ListOfRepColumnForNotUnitFraction As List(Of AsRepColumn)
    Private ListOfRepColumnForUnitFraction As List(Of AsRepColumn)

    ''' <summary>
    ''' Every argument is optional, so New() gives single-material mode with the full dialog. The
    ''' parameters registered here are what the typed properties below index by name, so the names
    ''' must match exactly.
    ''' </summary>
    Public Sub New(Optional MiniDialog As Boolean = False, Optional ShowByDiffParties As Boolean = False, Optional SelectedRows As List(Of BusinessObjects.ListOfSelectedMaterialStorageCostAndSyntheticAcc) = Nothing)
        bMiniDialog = MiniDialog
        mSelectedRows = SelectedRows
        bShowByParties = ShowByDiffParties

        ' The list's contents are not checked here; BeforeShowReport handles the empty case.
        bSelectedRows = mSelectedRows IsNot Nothing

        DialogSupported = True

        ' Both dates default to the hosting environment's working period and use a two-digit-year
        ' display format.
        AddParameter("DateBegin", Core.Resources.DatePeriodBegin,
                     Settings.HostingEnvironment.DateBegin, "dd/MM/yy", True)
        AddParameter("DateEnd", Core.Resources.DatePeriodEnd,
                     Settings.HostingEnvironment.DateEnd, "dd/MM/yy", True)
        ' These three filters pass Not bMiniDialog as their last argument, while every other
        ' parameter passes True.
        AddParameter("MaterialCode", BusinessObjects.Resources.Resources.MaterialValue, "", , Not bMiniDialog)
        AddParameter("Storage", Core.Resources.Storage, "", , Not bMiniDialog)
        AddParameter("AccountCode", Core.Resources.Account, "", , Not bMiniDialog)
        AddParameter("ShowParties", Core.Resources.ByDiffParties, False, , True)

        AddParameter("GroupByCorrObject", BusinessObjects.Resources.Resources.MTTAccDlgGroupByCorObj, False, , True)
        AddParameter("ShowDailyRems", BusinessObjects.Resources.Resources.MTTAccDlgShowDailyRem, False, , True)

        AddParameter("ShowVATSumma", BusinessObjects.Resources.Resources.ShowVATSumma, False, , True)

        ' Stored as a string code. The layout code treats "2" as adding a storage-name column next
        ' to the storage code, "3" as a wider storage column, and any other value, including the
        ' default "1", as the narrow code-only column.
        AddParameter("StorageCodeCaptionOption", BusinessObjects.Resources.Resources.ShowStorageCodeCaption, "1", , True)
        HelpId = "Warehouse_Reports_TAccount"

    End Sub

    ''' <summary>
    ''' Write-only switch that the dialog reads through IsShowFromTurns; when True the date pickers
    ''' are created without the report-period set.
    ''' </summary>
    Public WriteOnly Property ShowFromTurns As Boolean
        Set
            IsShowFromTurns = Value
        End Set
    End Property

    Private IsShowFromTurns As Boolean = False

    ''' <summary>
    ''' This property and the typed properties below are thin wrappers over Parameters entries.
    ''' Values set here, by the dialog, or by calling code before BeforeShowReport all land in the
    ''' same store and need no separate syncing.
    ''' </summary>
    Public Property DateBegin As Date
        Get
            Return Parameters("DateBegin").Value
        End Get
        Set(Value As Date)
            Parameters("DateBegin").Value = Value
        End Set
    End Property

    Public Property DateEnd As Date
        Get
            Return Parameters("DateEnd").Value
        End Get
        Set(Value As Date)
            Parameters("DateEnd").Value = Value
        End Set
    End Property

    Public Property MaterialCode As String
        Get
            Return Parameters("MaterialCode").Value
        End Get
        Set(Value As String)
            Parameters("MaterialCode").Value = Value
        End Set
    End Property

    Public Property Storage As String
        Get
            Return Parameters("Storage").Value
        End Get
        Set(Value As String)
            Parameters("Storage").Value = Value
        End Set
    End Property

    Public Property AccountCode As String
        Get
            Return Parameters("AccountCode").Value
        End Get
        Set(Value As String)
            Parameters("AccountCode").Value = Value
        End Set
    End Property

    Public Property ShowParties As Boolean
        Get
            Return Parameters("ShowParties").Value
        End Get
        Set(Value As Boolean)
            Parameters("ShowParties").Value = Value
        End Set
    End Property

    Public Property GroupByCorrObject As Boolean
        Get
            Return Parameters("GroupByCorrObject").Value
        End Get
        Set(Value As Boolean)
            Parameters("GroupByCorrObject").Value = Value
        End Set
    End Property

    Public Property ShowDailyRems As Boolean
        Get
            Return Parameters("ShowDailyRems").Value
        End Get
        Set(Value As Boolean)
            Parameters("ShowDailyRems").Value = Value
        End Set
    End Property

    Public Property ShowVATSumma As Boolean
        Get
            Return Parameters("ShowVATSumma").Value
        End Get
        Set(Value As Boolean)
            Parameters("ShowVATSumma").Value = Value
        End Set
    End Property


    Public Property StorageCodeCaptionOption As String
        Get
            Return Parameters("StorageCodeCaptionOption").Value
        End Get
        Set(value As String)
            Parameters("StorageCodeCaptionOption").Value = value
        End Set
    End Property

    ''' <summary>
    ''' Worked cases: mini mode gives MiniMTTAccount whatever MaterialCode holds. Otherwise an empty
    ''' or whitespace MaterialCode gives MTTAccount and a filled one gives MTTAccountByMaterial. The
    ''' dialog copies this value as its own Name.
    ''' </summary>
    Public Overrides ReadOnly Property Name As String
        Get
            Return If(bMiniDialog, "MiniMTTAccount", "MTTAccount" & If(String.IsNullOrWhiteSpace(MaterialCode), "", "ByMaterial"))
        End Get
    End Property

    ''' <summary>
    ''' Single-material mode formats the trimmed MaterialCode into the title, so MaterialCode must
    ''' not be Nothing there; multi-material mode uses one fixed title for all sections.
    ''' </summary>
    Public Overrides Function Caption() As String
        If Not bSelectedRows Then
            Return String.Format(BusinessObjects.Resources.Resources.TAccountByMaterial, MaterialCode.Trim)
        Else
            Return BusinessObjects.Resources.Resources.MaterialTAccount
        End If
    End Function

    ''' <summary>
    ''' Rebuilds the whole report. It refreshes the caption dictionaries, clears the panel,
    ''' registers both table definitions from the current parameter values and lays out one section
    ''' per material. It returns False only for an empty selection list; a cancel during
    ''' multi-material layout returns True and keeps the sections built so far.
    ''' </summary>
    Public Overrides Function BeforeShowReport() As Boolean

        mStoragesDict = BOS.Cache.Storages.GetDictionary
        mAccountsDict = BOS.Cache.Accounts.GetDictionary
        With ReportPanel

            .ClearAll()

            ' Column definitions read GroupByCorrObject, ShowVATSumma, StorageCodeCaptionOption
            ' and ShowParties. They are rebuilt on every run so they match the dialog's latest
            ' choices.
            ListOfRepColumnForNotUnitFraction = GetListOfRepColumns(False)
            .AddTableDefinition(sListOfRepColumnNameNotUnitFraction, ListOfRepColumnForNotUnitFraction)

            ListOfRepColumnForUnitFraction = GetListOfRepColumns(True)
            .AddTableDefinition(sListOfRepColumnNameUnitFraction, ListOfRepColumnForUnitFraction)

            Dim oMaterial As BusinessObjects.Material

            If bSelectedRows Then
                ' An empty selection produces no report at all.
                If mSelectedRows.Count = 0 Then
                    Return False
                End If
                For Each oList In mSelectedRows
                    oMaterial = New BusinessObjects.Material(BOS, oList.MaterialID, False, True)
                    ' Each entry supplies its own storage, party and account, so the report-level
                    ' Storage, AccountCode, PartyBase and PartyRow are not used in this mode.
                    MTTAccountForOneItem(True, oMaterial, oList.Storage, oList.PartyBase, oList.PartyRow, oList.AccCode)
                    ' IsCanceled is checked after each section, so a long selection can stop
                    ' between materials.
                    If IsCanceled Then
                        Return True
                    End If
                    ' A reference comparison with the last element puts a blank line and a page
                    ' break between sections but not after the final one. The break title joins
                    ' the material code, storage and caption.
                    If Not oList Is mSelectedRows(mSelectedRows.Count - 1) Then
                        .AddString("")
                        .AddPageBreak(oMaterial.MTCode & " / " & oList.Storage & " " & oMaterial.Caption)
                    End If
                Next

            Else 'Not bSelectedRows
                ' Single-material mode uses the report-level filters and PartyBase/PartyRow. It
                ' passes False for the mode flag, so neither provider is asked for the by-parties
                ' variant.
                oMaterial = New BusinessObjects.Material(BOS, MaterialCode, False, True)
                MTTAccountForOneItem(False, oMaterial, Storage, PartyBase, PartyRow, AccountCode)
            End If 'bSelectedRows
            ' Alternating row shading is applied only to a single-material report without
            ' daily-balance rows, where the table holds only plain movement rows.
            .EvenOddStyle = Not ShowDailyRems AndAlso Not bSelectedRows
        End With

        Return True
    End Function

    ''' <summary>
    ''' Lays out one material section. Opening figures come from MTTurnOversDataProvider and
    ''' movements from MTOperationsJournalDataProvider. It then adds three title rows, a group
    ''' header, the opening-balance row, the column header, the movements, and the turnover and
    ''' closing-balance rows. The bSelectedRows parameter hides the field of the same name, and
    ''' every span width below comes from the same option flags as GetListOfRepColumns.
    ''' </summary>
    Private Sub MTTAccountForOneItem(ByVal bSelectedRows As Boolean,
                                     ByVal TAccMaterial As BusinessObjects.Material,
                                     ByVal TAccStorage As String,
                                     ByVal TAccPartyBase As Guid,
                                     ByVal TAccPartyRow As Integer,
                                     ByVal TAccAccountCode As String)

        With ReportPanel

            ' Column span of the title rows. Worked cases: ungrouped, option "1", no VAT gives 7,
            ' covering date, object, name, storage, price and both quantity columns. Option "2"
            ' gives 8 for the extra storage-name column. Grouped gives 6, which is every grouped
            ' column without VAT. ShowVATSumma adds 2 in each case, and the rest of the width is
            ' padded by a filler cell.
            Dim iColumnChar As Short = (If(GroupByCorrObject, 6, 7) + If(GroupByCorrObject OrElse StorageCodeCaptionOption <> "2", 0, 1) + If(ShowVATSumma, 2, 0))

            'Start Total
            Dim TAccStartTotal As New MTTurnOversDataProvider.DataRow(Nothing)
            ' The turnover provider always runs with ShowByDifferentParties True, so it can return
            ' several rows for one material, and they are summed into TAccStartTotal below. Its
            ' constructor flag is True only in multi-material mode with bShowByParties set,
            ' because the local bSelectedRows is False for a single material.
            Dim TAccStartTotals = New MTTurnOversDataProvider(BOS, bSelectedRows And bShowByParties) With {
                    .DateBegin = DateBegin,
                    .DateEnd = DateEnd,
                    .MTID = TAccMaterial.MTID,
                    .Storage = TAccStorage,
                    .PartyBase = TAccPartyBase,
                    .PartyRow = TAccPartyRow,
                    .AccountCode = TAccAccountCode,
                    .ShowByDifferentParties = True,
                    .ShowVATSumma = ShowVATSumma
            }.Execute

            ' TAccStartTotal starts as a fresh DataRow. It accumulates the opening, turnover and
            ' closing figures, and further down it also holds the journal rows in MTTAccountRows.
            With TAccStartTotal
                For Each resRow In TAccStartTotals
                    .TurnAllDbQuantity += resRow.TurnAllDbQuantity
                    .TurnAllCrQuantity += resRow.TurnAllCrQuantity
                    .TurnAllDbSum += resRow.TurnAllDbSum
                    .TurnAllCrSum += resRow.TurnAllCrSum

                    .StartRemQuantity += resRow.StartRemQuantity
                    .StartRemSum += resRow.StartRemSum

                    .EndRemQuantity += resRow.EndRemQuantity
                    .EndRemSum += resRow.EndRemSum

                    ' VAT figures are added only when ShowVATSumma is set; otherwise they are left
                    ' as the new DataRow holds them and no VAT cell is ever built from them.
                    If ShowVATSumma Then
                        .TurnAllDbSumVAT += resRow.TurnAllDbSumVAT
                        .TurnAllCrSumVAT += resRow.TurnAllCrSumVAT

                        .StartRemSumVAT += resRow.StartRemSumVAT
                        .EndRemSumVAT += resRow.EndRemSumVAT
                    End If
                Next
            End With
            'End Total

            'Operations List
            Dim oMTTOperationsJournalDataProvider As MTOperationsJournalDataProvider
            ' The journal provider comes from BOS.Data with the same by-parties flag and the same
            ' material, storage, party and account filters as the turnover provider, so both
            ' describe the same slice of stock.
            oMTTOperationsJournalDataProvider = BOS.Data.GetMTOperationsJournalDataProvider(bSelectedRows And bShowByParties)

            With oMTTOperationsJournalDataProvider
                .DateBegin = DateBegin
                .DateEnd = DateEnd
                .MTID = TAccMaterial.MTID
                .Storage = TAccStorage
                .PartyBase = TAccPartyBase
                .PartyRow = TAccPartyRow
                .AccountCode = TAccAccountCode
                .ShowSalePrice = True
                .ShowParties = ShowParties
                .ShowVATSumma = ShowVATSumma
                ' Material group captions are always requested in form "1". The storage caption
                ' form follows the report option, the same option that decides whether the row
                ' builder adds StorageCaption.
                .MTGroupCodeCaptionOption = "1"
                .StorageCodeCaptionOption = StorageCodeCaptionOption

                ' Execute's result is stored on TAccStartTotal so that its GroupByCorrObject
                ' method can be applied later. The result may be Nothing or empty, which the
                ' movement section checks.
                TAccStartTotal.MTTAccountRows = .Execute
            End With
            'End Operations List

            .UnmovableHeaderLinesCount = If(bSelectedRows, 0, 2)

            Dim sListOfRepColumnName As String

            ' Fractional units pick the table whose quantity columns show four decimals, and whole
            ' units pick the one with zero decimals. Column counts are identical, so all span
            ' arithmetic works for either table.
            sListOfRepColumnName = If(TAccMaterial.UnitFraction, sListOfRepColumnNameUnitFraction, sListOfRepColumnNameNotUnitFraction)

            'Caption
            Dim cell As AsRepRowCell
            Dim cells As List(Of AsRepRowCell)

            cells = New List(Of AsRepRowCell)
            ' Material title row: bold, centered, four points above the settings font size,
            ' spanning iColumnChar columns.
            cell = New AsRepRowCell With {
                .ColumnSpan = iColumnChar,
                .sValue = String.Format(BusinessObjects.Resources.Resources.MTTAccCaptionMaterial, TAccMaterial.Caption.Trim, TAccMaterial.MTCode.Trim),
                .Alignment = TextAlignment.Center,
                .FontWeight = FontWeights.Bold,
                .FontSize = CInt(Settings.GetFontSize()) + 4
            }
            cells.Add(cell)
            ' Filler cell so the row covers every column: for 13 columns and iColumnChar 7 it
            ' spans 6. When iColumnChar already equals the column count (grouped, no parties) no
            ' filler is added.
            If ListOfRepColumnForUnitFraction.Count - iColumnChar > 0 Then
                cell = New AsRepRowCell With {
                    .ColumnSpan = ListOfRepColumnForUnitFraction.Count - iColumnChar,
                    .sValue = ""
                }
                cells.Add(cell)
            End If
            .AddTableSpanRow(sListOfRepColumnName, cells, AsRepRowStyle.TableRow)
            ' In single-material mode the pinned header count starts at 2, and each title row and
            ' the group-header row add one, ending at 6. In multi-material mode every increment
            ' adds 0.
            .UnmovableHeaderLinesCount += If(bSelectedRows, 0, 1)
            'End Caption

            'Storage
            cells = New List(Of AsRepRowCell)
            ' Storage title: the all-storages text for an empty or whitespace storage. Otherwise
            ' it shows the trimmed code plus the caption looked up by TAccStorage.LeftAlign(3),
            ' and an unknown code gives an empty caption.
            cell = New AsRepRowCell With {
                .ColumnSpan = iColumnChar,
                    .sValue = If(String.IsNullOrWhiteSpace(TAccStorage),
                    BusinessObjects.Resources.Resources.MTTAccByAllStorages,
                    String.Format(BusinessObjects.Resources.Resources.MTTAccByTheStorage, TAccStorage.Trim,
                    If(mStoragesDict.ContainsKey(TAccStorage.LeftAlign(3)), mStoragesDict(TAccStorage.LeftAlign(3)).Caption, ""))),
                    .Alignment = TextAlignment.Center,
                    .FontWeight = FontWeights.Bold,
                    .FontSize = CInt(Settings.GetFontSize()) + 3
            }
            cells.Add(cell)
            If ListOfRepColumnForUnitFraction.Count - iColumnChar > 0 Then
                cell = New AsRepRowCell With {
                    .ColumnSpan = ListOfRepColumnForUnitFraction.Count - iColumnChar,
                    .sValue = ""
                }
                cells.Add(cell)
            End If
            .AddTableSpanRow(sListOfRepColumnName, cells, AsRepRowStyle.TableRow)
            .UnmovableHeaderLinesCount += If(bSelectedRows, 0, 1)
            'End Storage

            ' Account
            cells = New List(Of AsRepRowCell)
            ' Account title follows the same pattern, except that the dictionary key is the
            ' trimmed account code.
            cell = New AsRepRowCell With {
                .ColumnSpan = iColumnChar,
                    .sValue = If(String.IsNullOrWhiteSpace(TAccAccountCode),
                    BusinessObjects.Resources.Resources.MTTAccByAllAccounts,
                    String.Format(BusinessObjects.Resources.Resources.MTTAccByTheAccount, TAccAccountCode.Trim,
                    If(mAccountsDict.ContainsKey(TAccAccountCode.Trim), mAccountsDict(TAccAccountCode.Trim).Caption, ""))),
                    .Alignment = TextAlignment.Center,
                    .FontWeight = FontWeights.Bold,
                    .FontSize = CInt(Settings.GetFontSize()) + 2
            }
            cells.Add(cell)
            If ListOfRepColumnForUnitFraction.Count - iColumnChar > 0 Then
                cell = New AsRepRowCell With {
                    .ColumnSpan = ListOfRepColumnForUnitFraction.Count - iColumnChar,
                    .sValue = ""
                }
                cells.Add(cell)
            End If
            .AddTableSpanRow(sListOfRepColumnName, cells, AsRepRowStyle.TableRow)
            .UnmovableHeaderLinesCount += If(bSelectedRows, 0, 1)
            'End Account

            'Header
            cells = New List(Of AsRepRowCell)

            ' Unit-and-price label spanning the columns before the quantity pair. Worked cases:
            ' ungrouped without VAT gives 7-2-0 = 5 (date through price), and with VAT 9-2-2 = 5.
            ' Grouped gives 6-4 = 2 (object and name), and with VAT 8-4-2 = 2.
            cell = New AsRepRowCell With {
                .ColumnSpan = iColumnChar - If(GroupByCorrObject, 4, 2) - If(ShowVATSumma, 2, 0),
                .sValue = String.Format(Core.Resources.MTTAccCaptionUnit,
                                        TAccMaterial.UnitBrief.Trim) & " / " & BusinessObjects.Resources.Resources.MTTAccPrice,
                .FontWeight = FontWeights.Bold,
                .FontSize = CInt(Settings.GetFontSize()) + 1
            }
            cells.Add(cell)

            ' Group header over the input and expense quantity columns.
            cell = New AsRepRowCell With {
                .ColumnSpan = 2,
                .sValue = BusinessObjects.Resources.Resources.MTTAccQuantitative,
                .Alignment = TextAlignment.Center,
                .FontWeight = FontWeights.Bold,
                .FontSize = CInt(Settings.GetFontSize()) + 1
            }
            ' In multi-material mode the group headers get a top border; in single-material mode
            ' they get a bottom border. The same swap repeats on the sum and VAT headers.
            cell.Borders.Add(If(bSelectedRows, BorderType.TopBorder, BorderType.BottomBorder))
            cells.Add(cell)

            ' Blank two-column span over the document-number and sale-price columns, which exist
            ' only in the ungrouped layout; every total row repeats this gap.
            If Not GroupByCorrObject Then
                cell = New AsRepRowCell With {
                    .ColumnSpan = 2,
                    .sValue = ""
                }
                cells.Add(cell)
            End If

            cell = New AsRepRowCell With {
                .ColumnSpan = 2,
                .sValue = Core.Resources.Summarized,
                .Alignment = TextAlignment.Center,
                .FontWeight = FontWeights.Bold,
                .FontSize = CInt(Settings.GetFontSize()) + 1
            }
            cell.Borders.Add(If(bSelectedRows, BorderType.TopBorder, BorderType.BottomBorder))
            cells.Add(cell)

            If ShowVATSumma Then
                cell = New AsRepRowCell With {
                    .ColumnSpan = 2,
                    .sValue = Core.Resources.SummaVAT,
                    .Alignment = TextAlignment.Center,
                    .FontWeight = FontWeights.Bold,
                    .FontSize = CInt(Settings.GetFontSize()) + 1
                }
                cell.Borders.Add(If(bSelectedRows, BorderType.TopBorder, BorderType.BottomBorder))

                cells.Add(cell)
            End If

            ' Filler width is the column count minus what this row has used: the leading label,
            ' four columns for the quantity and sum headers, and two more for the gap when
            ' ungrouped. Worked cases: 13 columns and iColumnChar 7 give 13-(5+4+2) = 2, covering
            ' operation and comment. With VAT, 15-(9-2+4+2) = 2, because the VAT pair is already
            ' counted inside iColumnChar.
            If ListOfRepColumnForUnitFraction.Count -
             (iColumnChar - If(GroupByCorrObject, 4, 2) + 4 + If(GroupByCorrObject, 0, 2)) > 0 Then
                cell = New AsRepRowCell With {
                    .ColumnSpan = ListOfRepColumnForUnitFraction.Count - (iColumnChar - If(GroupByCorrObject, 4, 2) + 4 + If(GroupByCorrObject, 0, 2)),
                    .sValue = ""
                }

                cells.Add(cell)
            End If

            .AddTableSpanRow(sListOfRepColumnName, cells, AsRepRowStyle.TableRow)
            .UnmovableHeaderLinesCount += If(bSelectedRows, 0, 1)
            'End Header

            'Start Total
            cells = New List(Of AsRepRowCell)

            'DateAsRemSaldo
            cell = New SimpleCurrencyRepRowCell With {
                    .ColumnSpan = 2 + If(GroupByCorrObject, 0, 3) + If(GroupByCorrObject OrElse StorageCodeCaptionOption <> "2", 0, 1),
                    .sValue = String.Format(Core.Resources.RemInStartDay, DateToSymbol(DateBegin, False, False)),
                    .Alignment = TextAlignment.Right
            }
            ' The label span equals the leading columns before the quantity pair: 5 ungrouped, 6
            ' with storage option "2", and 2 grouped. This keeps the figures below under the
            ' quantity, sum and VAT columns.
            cells.Add(cell)
            'DateAsRemSaldo

            'DateAsRemSaldoQuantity
            Dim DateAsRemSaldoValue As Decimal
            Dim DateAsRemSaldoNegativ As Boolean

            ' Each balance is split into a pair of cells so it falls under the input or expense
            ' column. A zero or positive value goes into the first cell; a negative value goes
            ' into the second with its sign kept. Worked cases: StartRemQuantity -3 gives "" and
            ' -3, and 0 gives 0 and "".
            DateAsRemSaldoValue = TAccStartTotal.StartRemQuantity
            ' Holds True when the value is zero or above; every IIf in this row keys off it.
            DateAsRemSaldoNegativ = DateAsRemSaldoValue >= 0

            cell = New SimpleCurrencyRepRowCell With {
                .sValue = IIf(DateAsRemSaldoNegativ, DateAsRemSaldoValue, "")
            }
            cell.Borders.Add(BorderType.BottomBorder)
            cells.Add(cell)

            cell = New SimpleCurrencyRepRowCell With {
                 .sValue = IIf(DateAsRemSaldoNegativ, "", DateAsRemSaldoValue)
            }
            cell.Borders.Add(BorderType.BottomBorder)
            cells.Add(cell)
            'End DateAsRemSaldoQuantity

            If Not GroupByCorrObject Then
                ' The gap over document number and sale price keeps the sum cells under the sum
                ' columns.
                cell = New AsRepRowCell With {
                    .ColumnSpan = 2,
                    .sValue = ""
                }
                cells.Add(cell)
            End If

            'DateAsRemSaldoSum
            DateAsRemSaldoValue = TAccStartTotal.StartRemSum
            ' Same split for the opening sum, reusing the two locals.
            DateAsRemSaldoNegativ = DateAsRemSaldoValue >= 0

            cell = New SimpleCurrencyRepRowCell With {
                    .sValue = IIf(DateAsRemSaldoNegativ, DateAsRemSaldoValue, "")
            }
            cell.Borders.Add(BorderType.BottomBorder)
            cells.Add(cell)

            cell = New SimpleCurrencyRepRowCell With {
                    .sValue = IIf(DateAsRemSaldoNegativ, "", DateAsRemSaldoValue)
            }
            cell.Borders.Add(BorderType.BottomBorder)
            cells.Add(cell)
            'End DateAsRemSaldoSum

            If ShowVATSumma Then
                'DateAsRemSaldoSumVAT
                DateAsRemSaldoValue = TAccStartTotal.StartRemSumVAT
                DateAsRemSaldoNegativ = DateAsRemSaldoValue >= 0

                cell = New SimpleCurrencyRepRowCell With {
                     .sValue = IIf(DateAsRemSaldoNegativ, DateAsRemSaldoValue, "")
                }
                cell.Borders.Add(BorderType.BottomBorder)
                cells.Add(cell)

                cell = New SimpleCurrencyRepRowCell With {
                        .sValue = IIf(DateAsRemSaldoNegativ, "", DateAsRemSaldoValue)
                }
                cell.Borders.Add(BorderType.BottomBorder)
                cells.Add(cell)
                'End DateAsRemSaldoSumVAT
            End If

            ' Trailing gap over the operation and comment columns in the ungrouped layout.
            If Not GroupByCorrObject Then
                cell = New AsRepRowCell With {
                    .ColumnSpan = 2,
                    .sValue = ""
                }
                cells.Add(cell)
            End If

            ' The opening-balance row is added before the column header, so it sits above the
            ' column titles, and AddTableColumnsHeader places the titles directly before the
            ' movement rows.
            .AddTableSpanRow(sListOfRepColumnName, cells, AsRepRowStyle.TableRow)
            'End Start Total

            .AddTableColumnsHeader(sListOfRepColumnName)

            ' Running state for daily-balance rows. It is given starting values only when the
            ' layout is ungrouped, ShowDailyRems is set and rows exist.
            Dim PrevDate As Date
            Dim DailyRemsQuantity As Decimal
            Dim DailyRemsSum As Decimal
            Dim DailyRemsSumVAT As Decimal

            ' With no movements a blank line stands in for the body, and the turnover and closing
            ' rows still follow.
            If TAccStartTotal.MTTAccountRows Is Nothing OrElse TAccStartTotal.MTTAccountRows.Count = 0 Then
                .AddString("")
            Else

                ' TAccStartTotal.GroupByCorrObject is called before the loop. In this mode the
                ' loop reads each row's QuantityDb/QuantityCr and SummaDb/SummaCr instead of Date
                ' and DbCr.
                If GroupByCorrObject Then
                    TAccStartTotal.GroupByCorrObject()
                Else
                    If ShowDailyRems Then
                        ' PrevDate starts at the first row's date, so no break row appears before
                        ' the first day. The running balances start from the summed opening
                        ' balances.
                        PrevDate = TAccStartTotal.MTTAccountRows(0).Date
                        DailyRemsQuantity = TAccStartTotal.StartRemQuantity
                        DailyRemsSum = TAccStartTotal.StartRemSum
                        DailyRemsSumVAT = TAccStartTotal.StartRemSumVAT
                    End If
                End If
                ' Each journal row yields one table row. When daily balances are on, a balance row
                ' comes first whenever the row's date is later than the previous one.
                For Each TAccRow In TAccStartTotal.MTTAccountRows
                    With TAccRow

                        If ShowDailyRems Then

                            ' A break fires only when the date increases, which relies on the rows
                            ' arriving in date order. The balance shown is the total before this
                            ' row's movement is added. Worked case: opening 10, a debit of 5 and a
                            ' credit of 3 on day 1, then a debit of 2 on day 2. The day-2 row
                            ' first emits a day-1 balance of 12, then the running total becomes
                            ' 14.
                            If PrevDate < .Date Then

                                cells = New List(Of AsRepRowCell)

                                ' The daily-balance label spans date through price: 5 columns, or
                                ' 6 with storage option "2". The span assumes the ungrouped
                                ' layout.
                                cell = New ShowDailyRemsCurrencyRepRowCell With {
                                        .ColumnSpan = 5 + If(StorageCodeCaptionOption <> "2", 0, 1),
                                        .sValue = String.Format(Core.Resources.RemInEndDay, FormatDDMMYY(PrevDate))
                                }
                                cells.Add(cell)

                                cell = New ShowDailyRemsCurrencyRepRowCell With {
                                        .sValue = IIf(DailyRemsQuantity >= 0, DailyRemsQuantity, "")
                                }
                                cells.Add(cell)

                                ' Daily balances put a negative value into the second cell as its
                                ' absolute amount: -4 gives "" and 4.
                                cell = New ShowDailyRemsCurrencyRepRowCell With {
                                        .sValue = IIf(DailyRemsQuantity >= 0, "", Math.Abs(DailyRemsQuantity))
                                }
                                cells.Add(cell)

                                cell = New ShowDailyRemsCurrencyRepRowCell With {
                                        .ColumnSpan = 2,
                                        .sValue = ""
                                }
                                cells.Add(cell)

                                cell = New ShowDailyRemsCurrencyRepRowCell With {
                                        .sValue = IIf(DailyRemsSum >= 0, DailyRemsSum, "")
                                }
                                cells.Add(cell)

                                cell = New ShowDailyRemsCurrencyRepRowCell With {
                                        .sValue = IIf(DailyRemsSum >= 0, "", Math.Abs(DailyRemsSum))
                                }
                                cells.Add(cell)

                                If ShowVATSumma Then
                                    cell = New ShowDailyRemsCurrencyRepRowCell With {
                                        .sValue = IIf(DailyRemsSumVAT >= 0, DailyRemsSumVAT, "")
                                }
                                    cells.Add(cell)

                                    cell = New ShowDailyRemsCurrencyRepRowCell With {
                                            .sValue = IIf(DailyRemsSumVAT >= 0, "", Math.Abs(DailyRemsSumVAT))
                                }
                                    cells.Add(cell)
                                End If

                                cell = New ShowDailyRemsCurrencyRepRowCell With {
                                        .ColumnSpan = 2,
                                        .sValue = ""
                                    }
                                cells.Add(cell)

                                ' Added with StringRow style through AddTableSpanRow, which takes
                                ' no row info, so these lines carry no journal row.
                                ReportPanel.AddTableSpanRow(sListOfRepColumnName, cells, AsRepRowStyle.StringRow)

                                ' PrevDate changes only on a break, so all rows on the same day
                                ' share one balance line.
                                PrevDate = .Date

                            End If

                            ' Debit rows add and credit rows subtract. This runs after any break
                            ' row for the date, so each day's balance line includes all of that
                            ' day's rows. No balance line follows the last date; the closing row
                            ' after the loop covers the end of the period.
                            DailyRemsQuantity += If(.DbCr, 1, -1) * .Quantity
                            DailyRemsSum += If(.DbCr, 1, -1) * .CostSumm
                            DailyRemsSumVAT += If(.DbCr, 1, -1) * .CostVATSumm

                        End If

                        ' Values must follow the column order of GetListOfRepColumns exactly,
                        ' including the optional columns, because each value fills the next column
                        ' in sequence.
                        Dim ListOfObjectsForMTTAcc As New List(Of Object)

                        'Add
                        If GroupByCorrObject Then
                            ' Grouped layout: object code and name, then the quantity and sum
                            ' pairs already split into debit and credit, plus the VAT pair when
                            ' shown. This matches the six (or eight) grouped columns.
                            ListOfObjectsForMTTAcc.Add(.CorrObjectCode)
                            ListOfObjectsForMTTAcc.Add(.CorrObjectCaption)
                            ListOfObjectsForMTTAcc.Add(.QuantityDb)
                            ListOfObjectsForMTTAcc.Add(.QuantityCr)
                            ListOfObjectsForMTTAcc.Add(.SummaDb)
                            ListOfObjectsForMTTAcc.Add(.SummaCr)
                            If ShowVATSumma Then
                                ListOfObjectsForMTTAcc.Add(.VATSummaDb)
                                ListOfObjectsForMTTAcc.Add(.VATSummaCr)
                            End If
                        Else
                            ' Ungrouped layout, 13 values in the base case: date, object, name,
                            ' storage, optional storage name, price, two quantities, document
                            ' number, sale price, two sums, optional two VAT sums, operation and
                            ' comment.
                            ListOfObjectsForMTTAcc.Add(FormatDDMMYY(.Date))
                            ' Credit rows get the object code indented by four spaces, which sets
                            ' them apart from debit rows in the same column.
                            ListOfObjectsForMTTAcc.Add(If(.DbCr, "", Space(4)) & .CorrObjectCode)
                            ListOfObjectsForMTTAcc.Add(.CorrObjectCaption)
                            ListOfObjectsForMTTAcc.Add(.Storage)
                            If StorageCodeCaptionOption = "2" Then
                                ListOfObjectsForMTTAcc.Add(.StorageCaption)
                            End If
                            ' A cost or sale price that is not positive is shown blank. A debit
                            ' quantity is treated the same way, while a credit quantity is always
                            ' shown.
                            ListOfObjectsForMTTAcc.Add(IIf(.Cost > 0, .Cost, ""))
                            'Input
                            If .DbCr Then
                                ListOfObjectsForMTTAcc.Add(IIf(.Quantity > 0, .Quantity, ""))
                                ListOfObjectsForMTTAcc.Add("")
                            Else
                                'Here is Expense
                                ListOfObjectsForMTTAcc.Add("")
                                ListOfObjectsForMTTAcc.Add(.Quantity)
                            End If

                            ListOfObjectsForMTTAcc.Add(.DocNum) 'ДокНомер

                            ListOfObjectsForMTTAcc.Add(IIf(.SalePrice > 0, .SalePrice, "")) 'Цена Реализации

                            ' The sum goes to the input or expense sum column by the row's DbCr
                            ' flag, the same rule as for quantity; the VAT sums below follow it
                            ' too.
                            If .DbCr Then
                                ListOfObjectsForMTTAcc.Add(.CostSumm)
                                ListOfObjectsForMTTAcc.Add("")
                            Else
                                ListOfObjectsForMTTAcc.Add("")
                                ListOfObjectsForMTTAcc.Add(.CostSumm)
                            End If

                            If ShowVATSumma Then
                                If .DbCr Then
                                    ListOfObjectsForMTTAcc.Add(.CostVATSumm)
                                    ListOfObjectsForMTTAcc.Add("")
                                Else
                                    ListOfObjectsForMTTAcc.Add("")
                                    ListOfObjectsForMTTAcc.Add(.CostVATSumm)
                                End If
                            End If

                            ListOfObjectsForMTTAcc.Add(.OperationCaption)
                            ListOfObjectsForMTTAcc.Add(.Comment)
                        End If

                        ' Party values are appended last in both layouts. They match the five
                        ' columns GetListOfRepColumns adds when ShowParties is set.
                        If ShowParties Then
                            ' A missing income date is shown as an empty string.
                            If IsNothing(.IncomeDate) Then
                                ListOfObjectsForMTTAcc.Add("")
                            Else
                                ListOfObjectsForMTTAcc.Add(.IncomeDate)
                            End If
                            ListOfObjectsForMTTAcc.Add(.PartyPartCode)
                            ListOfObjectsForMTTAcc.Add(.PartyPartCaption)
                            ListOfObjectsForMTTAcc.Add(.PartyDocNum)
                            ListOfObjectsForMTTAcc.Add(.DocType)
                        End If

                        ' TAccRow is passed as the row's info object. Edit, View, CreateCopy,
                        ' Delete, CreatePreview and DocumentHistory later receive it and cast it
                        ' to MTOperationsJournalRow to get the document's Base.
                        ReportPanel.AddTableRow(sListOfRepColumnName, ListOfObjectsForMTTAcc, TAccRow)

                    End With
                Next TAccRow
            End If

            ' In single-material mode the two rows that follow, turnover and closing balance, are
            ' pinned at the bottom.
            .UnmovableFooterLinesCount = If(bSelectedRows, 0, 2)

            'Turn Total
            cells = New List(Of AsRepRowCell)

            'DateAsRemSaldo
            cell = New SimpleCurrencyRepRowCell With {
                    .ColumnSpan = 2 + If(GroupByCorrObject, 0, 3) + If(GroupByCorrObject OrElse StorageCodeCaptionOption <> "2", 0, 1),
                    .sValue = Core.Resources.TheTurn,
                    .Alignment = TextAlignment.Right
            }
            cells.Add(cell)
            'DateAsRemSaldo

            'DateAsRemSaldoQuantity
            cell = New SimpleCurrencyRepRowCell With {
                    .sValue = TAccStartTotal.TurnAllDbQuantity
            }
            ' Each turnover cell gets two borders: left and top in multi-material mode, or bottom
            ' twice in single-material mode. Turnover figures are shown as they are, debit and
            ' credit each in its own cell, without the sign split used for balances.
            cell.Borders.Add(If(bSelectedRows, BorderType.LeftBorder, BorderType.BottomBorder))
            cell.Borders.Add(If(bSelectedRows, BorderType.TopBorder, BorderType.BottomBorder))
            cells.Add(cell)

            cell = New SimpleCurrencyRepRowCell With {
                    .sValue = TAccStartTotal.TurnAllCrQuantity
            }
            cell.Borders.Add(If(bSelectedRows, BorderType.LeftBorder, BorderType.BottomBorder))
            cell.Borders.Add(If(bSelectedRows, BorderType.TopBorder, BorderType.BottomBorder))
            cells.Add(cell)
            'End DateAsRemSaldoQuantity

            If Not GroupByCorrObject Then
                cell = New AsRepRowCell With {
                .ColumnSpan = 2,
                .sValue = ""
                }
                cells.Add(cell)
            End If

            'DateAsRemSaldoSum
            cell = New SimpleCurrencyRepRowCell With {
                    .sValue = TAccStartTotal.TurnAllDbSum
            }
            cell.Borders.Add(If(bSelectedRows, BorderType.LeftBorder, BorderType.BottomBorder))
            cell.Borders.Add(If(bSelectedRows, BorderType.TopBorder, BorderType.BottomBorder))
            cells.Add(cell)

            cell = New SimpleCurrencyRepRowCell With {
                    .sValue = TAccStartTotal.TurnAllCrSum
            }
            cell.Borders.Add(If(bSelectedRows, BorderType.LeftBorder, BorderType.BottomBorder))
            cell.Borders.Add(If(bSelectedRows, BorderType.TopBorder, BorderType.BottomBorder))
            cells.Add(cell)
            'End DateAsRemSaldoSum

            If ShowVATSumma Then
                'DateAsRemSaldoSumVAT
                cell = New SimpleCurrencyRepRowCell With {
                    .sValue = TAccStartTotal.TurnAllDbSumVAT
                }

                cell.Borders.Add(If(bSelectedRows, BorderType.LeftBorder, BorderType.BottomBorder))
                cell.Borders.Add(If(bSelectedRows, BorderType.TopBorder, BorderType.BottomBorder))
                cells.Add(cell)

                cell = New SimpleCurrencyRepRowCell With {
                    .sValue = TAccStartTotal.TurnAllCrSumVAT
                }
                cell.Borders.Add(If(bSelectedRows, BorderType.LeftBorder, BorderType.BottomBorder))
                cell.Borders.Add(If(bSelectedRows, BorderType.TopBorder, BorderType.BottomBorder))
                cells.Add(cell)
                'End DateAsRemSaldoSumVAT
            End If

            If Not GroupByCorrObject Then
                cell = New AsRepRowCell With {
                    .ColumnSpan = 2,
                    .sValue = ""
                }
                cells.Add(cell)
            End If

            ' The turnover row is complete; the closing-balance row below uses the same column
            ' layout.
            .AddTableSpanRow(sListOfRepColumnName, cells, AsRepRowStyle.TableRow)
            'End Turn Total

            cells = New List(Of AsRepRowCell)

            'DateAsRemSaldo
            cell = New SimpleCurrencyRepRowCell With {
                .ColumnSpan = 2 + If(GroupByCorrObject, 0, 3) + If(GroupByCorrObject OrElse StorageCodeCaptionOption <> "2", 0, 1),
                .sValue = String.Format(Core.Resources.RemInEndDay, DateToSymbol(DateEnd, False, False)),
                .Alignment = TextAlignment.Right
            }
            ' The closing label shows the end date formatted by DateToSymbol, mirroring the
            ' opening label.
            cells.Add(cell)
            'DateAsRemSaldo

            'DateAsRemSaldoQuantity
            DateAsRemSaldoValue = TAccStartTotal.EndRemQuantity
            DateAsRemSaldoNegativ = DateAsRemSaldoValue >= 0

            ' Closing balances use the same zero-or-above split as the opening row, applied to the
            ' summed EndRem figures. Cells get a left border in multi-material mode and a bottom
            ' border otherwise.
            cell = New SimpleCurrencyRepRowCell With {
                .sValue = IIf(DateAsRemSaldoNegativ, DateAsRemSaldoValue, "")
            }
            cell.Borders.Add(If(bSelectedRows, BorderType.LeftBorder, BorderType.BottomBorder))
            cells.Add(cell)

            cell = New SimpleCurrencyRepRowCell With {
                 .sValue = IIf(DateAsRemSaldoNegativ, "", DateAsRemSaldoValue)
            }
            cell.Borders.Add(If(bSelectedRows, BorderType.LeftBorder, BorderType.BottomBorder))
            cells.Add(cell)
            'End DateAsRemSaldoQuantity

            If Not GroupByCorrObject Then
                cell = New AsRepRowCell With {
                    .ColumnSpan = 2,
                    .sValue = ""
                }
                cells.Add(cell)
            End If

            'DateAsRemSaldoSum
            DateAsRemSaldoValue = TAccStartTotal.EndRemSum
            DateAsRemSaldoNegativ = DateAsRemSaldoValue >= 0

            cell = New SimpleCurrencyRepRowCell With {
                    .sValue = IIf(DateAsRemSaldoNegativ, DateAsRemSaldoValue, "")
            }
            cell.Borders.Add(If(bSelectedRows, BorderType.LeftBorder, BorderType.BottomBorder))
            cells.Add(cell)

            cell = New SimpleCurrencyRepRowCell With {
                    .sValue = IIf(DateAsRemSaldoNegativ, "", DateAsRemSaldoValue)
            }
            cell.Borders.Add(If(bSelectedRows, BorderType.LeftBorder, BorderType.BottomBorder))
            cells.Add(cell)
            'End DateAsRemSaldoSum

            If ShowVATSumma Then
                'DateAsRemSaldoSumVAT
                DateAsRemSaldoValue = TAccStartTotal.EndRemSumVAT
                DateAsRemSaldoNegativ = DateAsRemSaldoValue >= 0

                cell = New SimpleCurrencyRepRowCell With {
                    .sValue = IIf(DateAsRemSaldoNegativ, DateAsRemSaldoValue, "")
                }
                cell.Borders.Add(If(bSelectedRows, BorderType.LeftBorder, BorderType.BottomBorder))
                cells.Add(cell)

                cell = New SimpleCurrencyRepRowCell With {
                    .sValue = IIf(DateAsRemSaldoNegativ, "", DateAsRemSaldoValue)
            }
                cell.Borders.Add(If(bSelectedRows, BorderType.LeftBorder, BorderType.BottomBorder))
                cells.Add(cell)
                'End DateAsRemSaldoSumVAT
            End If

            If Not GroupByCorrObject Then
                cell = New AsRepRowCell With {
                    .ColumnSpan = 2,
                    .sValue = ""
                }
                cells.Add(cell)
            End If

            ' Last row of the section. In multi-material mode BeforeShowReport follows it with a
            ' blank line and a page break unless this was the final entry.
            .AddTableSpanRow(sListOfRepColumnName, cells, AsRepRowStyle.TableRow)
            'End End Total

        End With

    End Sub

    ''' <summary>
    ''' Builds the column list for one table; ForUnitFraction changes only the precision of the two
    ''' quantity columns (4 decimals versus 0). It reads GroupByCorrObject,
    ''' StorageCodeCaptionOption, ShowVATSumma and ShowParties, so the result reflects the values at
    ''' call time. Counts: 13 ungrouped, +1 for storage option "2", +2 for VAT, +5 for parties;
    ''' grouped starts from 6.
    ''' </summary>
    Private Function GetListOfRepColumns(ByVal ForUnitFraction As Boolean) As List(Of AsRepColumn)
        GetListOfRepColumns = New List(Of AsRepColumn)

        Dim repCol As AsRepColumn

        ' The date column exists only in the ungrouped layout.
        If Not GroupByCorrObject Then
            repCol = New AsRepColumn(Core.Resources.DateWord, 120) With {
                .ValuesStyle = AsRepColStyle.DateStyle,
                .CaptionAlignment = TextAlignment.Left,
                .DataAlignment = TextAlignment.Left
            }
            GetListOfRepColumns.Add(repCol)
        End If

        repCol = New AsRepColumn(BusinessObjects.Resources.Resources.MTTAccCorObject, 120)
        GetListOfRepColumns.Add(repCol)

        repCol = New AsRepColumn(BusinessObjects.Resources.Resources.MTTAccCorObjectName, 150)
        GetListOfRepColumns.Add(repCol)

        If Not GroupByCorrObject Then

            ' Option "3" widens the storage column to 150; other options keep it at 63.
            If StorageCodeCaptionOption <> "3" Then
                repCol = New AsRepColumn(Core.Resources.Storage, 63)
            Else
                repCol = New AsRepColumn(Core.Resources.Storage, 150)
            End If
            GetListOfRepColumns.Add(repCol)

            If StorageCodeCaptionOption = "2" Then
                repCol = New AsRepColumn(Core.Resources.Name, 150)
                GetListOfRepColumns.Add(repCol)
            End If

            repCol = New AsRepColumn(BusinessObjects.Resources.Resources.MTTAccPrice, 160) With {
                .ValuesStyle = AsRepColStyle.CurrencyStyle,
                .CaptionAlignment = TextAlignment.Right,
                .CurrencyPrecision = 4
            }
            GetListOfRepColumns.Add(repCol)

        End If

        ' The first input/expense pair holds quantities. Input gets a right data border and
        ' expense a left one.
        repCol = New AsRepColumn(BusinessObjects.Resources.Resources.MatOperInput, 160) With {
            .ValuesStyle = AsRepColStyle.CurrencyStyle,
            .CaptionAlignment = TextAlignment.Right,
            .DataBorders = New ObjectModel.ObservableCollection(Of BorderType) From {BorderType.RightBorder},
            .CurrencyPrecision = CShort(If(ForUnitFraction, 4, 0))
        }
        GetListOfRepColumns.Add(repCol)

        repCol = New AsRepColumn(BusinessObjects.Resources.Resources.MatOperExpense, 160) With {
            .ValuesStyle = AsRepColStyle.CurrencyStyle,
            .CaptionAlignment = TextAlignment.Right,
            .DataBorders = New ObjectModel.ObservableCollection(Of BorderType) From {BorderType.LeftBorder},
            .CurrencyPrecision = CShort(If(ForUnitFraction, 4, 0))
        }
        GetListOfRepColumns.Add(repCol)

        If Not GroupByCorrObject Then

            repCol = New AsRepColumn(Core.Resources.DocNumber, 130)
            GetListOfRepColumns.Add(repCol)

            repCol = New AsRepColumn(Core.Resources.MTTAccSalePrice, 160) With {
            .ValuesStyle = AsRepColStyle.CurrencyStyle,
            .CaptionAlignment = TextAlignment.Right,
            .CurrencyPrecision = 4
        }
            GetListOfRepColumns.Add(repCol)

        End If

        ' The second input/expense pair holds sums; it sets no CurrencyPrecision, so it keeps the
        ' column's default.
        repCol = New AsRepColumn(BusinessObjects.Resources.Resources.MatOperInput, 160) With {
            .ValuesStyle = AsRepColStyle.CurrencyStyle,
            .CaptionAlignment = TextAlignment.Right,
            .DataBorders = New ObjectModel.ObservableCollection(Of BorderType) From {BorderType.RightBorder}
        }
        GetListOfRepColumns.Add(repCol)

        repCol = New AsRepColumn(BusinessObjects.Resources.Resources.MatOperExpense, 160) With {
            .ValuesStyle = AsRepColStyle.CurrencyStyle,
            .CaptionAlignment = TextAlignment.Right,
            .DataBorders = New ObjectModel.ObservableCollection(Of BorderType) From {BorderType.LeftBorder}
        }
        GetListOfRepColumns.Add(repCol)

        ' Optional third input/expense pair for the VAT sums.
        If ShowVATSumma Then

            repCol = New AsRepColumn(BusinessObjects.Resources.Resources.MatOperInput, 160) With {
                .ValuesStyle = AsRepColStyle.CurrencyStyle,
                .CaptionAlignment = TextAlignment.Right,
                .DataBorders = New ObjectModel.ObservableCollection(Of BorderType) From {BorderType.RightBorder}
            }
            GetListOfRepColumns.Add(repCol)

            repCol = New AsRepColumn(BusinessObjects.Resources.Resources.MatOperExpense, 160) With {
                .ValuesStyle = AsRepColStyle.CurrencyStyle,
                .CaptionAlignment = TextAlignment.Right,
                .DataBorders = New ObjectModel.ObservableCollection(Of BorderType) From {BorderType.LeftBorder}
            }
            GetListOfRepColumns.Add(repCol)

        End If

        If Not GroupByCorrObject Then

            repCol = New AsRepColumn(Core.Resources.Operation, 150)
            GetListOfRepColumns.Add(repCol)

            repCol = New AsRepColumn(Core.Resources.Comment, 250)
            GetListOfRepColumns.Add(repCol)
        End If

        ' Five party columns: income date, supplier code, name, document number and document type.
        ' The row builder's ShowParties branch fills them.
        If ShowParties Then
            repCol = New AsRepColumn(Core.Resources.IncomeDateShort, 120) With {
                .ValuesStyle = AsRepColStyle.DateStyle,
                .CaptionAlignment = TextAlignment.Left,
                .DataAlignment = TextAlignment.Left
            }
            GetListOfRepColumns.Add(repCol)

            repCol = New AsRepColumn(Core.Resources.Supplier, 120)
            GetListOfRepColumns.Add(repCol)

            repCol = New AsRepColumn(Core.Resources.Name, 500)
            GetListOfRepColumns.Add(repCol)

            repCol = New AsRepColumn(Core.Resources.DocNumber, 130)
            GetListOfRepColumns.Add(repCol)

            repCol = New AsRepColumn(Core.Resources.DocumentType, 250)
            GetListOfRepColumns.Add(repCol)

        End If
    End Function

    ''' <summary>
    ''' Cell style for daily-balance rows: currency formatting in bold italic.
    ''' </summary>
    Private Class ShowDailyRemsCurrencyRepRowCell : Inherits AsRepRowCell
        Public Sub New()
            ValueStyle = AsRepColStyle.CurrencyStyle
            FontStyle = FontStyles.Italic
            FontWeight = FontWeights.Bold
        End Sub
    End Class

    ''' <summary>
    ''' Bold currency cell used for the labels and figures of the opening, turnover and closing
    ''' rows.
    ''' </summary>
    Private Class SimpleCurrencyRepRowCell : Inherits AsRepRowCell
        Public Sub New()
            ValueStyle = AsRepColStyle.CurrencyStyle
            FontWeight = FontWeights.Bold
        End Sub
    End Class

    ''' <summary>
    ''' Runs the parameter dialog. True means the user accepted it and the new values are already
    ''' stored in Parameters through the viewer's properties.
    ''' </summary>
    Public Overrides Function ShowDialog(ByVal UseParamValues As Boolean, ByVal IsRefreshMode As Boolean) As Boolean
        ShowDialog = New TAccountShowDialog(Me).MyShowDialog(UseParamValues, IsRefreshMode)
    End Function

    ''' <summary>
    ''' Dialog window bound to one viewer. It builds the controls, seeds them from the viewer or
    ''' from defaults, and on acceptance writes the results back through the viewer's properties.
    ''' </summary>
    Private Class TAccountShowDialog : Inherits DialogWindow
        Private MTTAccountRepViewer As MTTAccountReportViewer

        Public Sub New(ByVal RepViewer As MTTAccountReportViewer)
            MyBase.New(Nothing)
            MTTAccountRepViewer = RepViewer
        End Sub

        ''' <summary>
        ''' With UseParamValues, controls are seeded from the viewer's current parameters. Otherwise
        ''' they get defaults: the environment period, empty codes, unchecked boxes and storage
        ''' option "1". IsRefreshMode suppresses the store-values button.
        ''' </summary>
        Friend Function MyShowDialog(ByVal UseParamValues As Boolean, ByVal IsRefreshMode As Boolean) As Boolean
            Caption = BusinessObjects.Resources.Resources.MaterialTAccount
            Name = MTTAccountRepViewer.Name
            HelpId = MTTAccountRepViewer.HelpId

            Dim TAccountDialogGroup As DevExpress.Xpf.LayoutControl.LayoutGroup
            TAccountDialogGroup = AddHorizontalLayoutGroup()

            If Not IsRefreshMode Then
                AddStoreValuesButton(TAccountDialogGroup)
            End If

            Dim dateControlBegin, dateControlEnd As Core.UI.DateEditControl

            ' When the viewer was opened with ShowFromTurns set, the date controls are created
            ' without the report-period set.
            Dim bHideReportSetOfPeriods As Boolean = MTTAccountRepViewer.IsShowFromTurns

            dateControlBegin = AddDateControl(TAccountDialogGroup, "DateBegin", Core.Resources.DatePeriod, False, True, Not bHideReportSetOfPeriods)
            dateControlBegin.EditValue = If(UseParamValues, MTTAccountRepViewer.DateBegin, Settings.HostingEnvironment.DateBegin)
            dateControlEnd = AddDateControl(TAccountDialogGroup, "DateEnd", "", False, True, Not bHideReportSetOfPeriods)
            dateControlEnd.EditValue = If(UseParamValues, MTTAccountRepViewer.DateEnd, Settings.HostingEnvironment.DateEnd)
            AddSpecialDateButton(TAccountDialogGroup, dateControlBegin, dateControlEnd)

            ' Mini mode skips the material, storage and account pickers, and on acceptance those
            ' three parameters are left as they were.
            If Not MTTAccountRepViewer.bMiniDialog Then
                Dim materialDropDown As Core.UI.DropDownControl
                materialDropDown = AddDropDownControl("MaterialCode", BusinessObjects.Resources.Resources.MaterialValue, New Directories.MaterialsDataView(False, True, False), True, False, Not UseParamValues, True, 12)
                materialDropDown.Code = If(UseParamValues, MTTAccountRepViewer.MaterialCode, String.Empty)

                Dim oDropDownStorage As Core.UI.DropDownControl
                oDropDownStorage = AddDropDownControl("Storage", Core.Resources.Storage, New Directories.StoragesDataView, False, False, Not UseParamValues, True, -1)
                oDropDownStorage.Code = If(UseParamValues, MTTAccountRepViewer.Storage, String.Empty)

                Dim oDropDownAccount As Core.UI.DropDownControl
                oDropDownAccount = AddDropDownControl("AccountCode", Core.Resources.Account,
                    New Directories.ChartOfAccountsListDataView(True, BusinessObjects.Directories.ChartOfAccountsNodeType.All,
                        If(BOS.Params.ShowPartIdentAccounts, BusinessObjects.Directories.ChartOfAccountsPartnerIdentType.PartnerIdent, BusinessObjects.Directories.ChartOfAccountsPartnerIdentType.AllExceptPartnerIdent),
                        "", "", False, True),
                    False, False, Not UseParamValues, True, -1)
                oDropDownAccount.Code = If(UseParamValues, MTTAccountRepViewer.AccountCode, String.Empty)
            End If

            AddLine()

            Dim CheckEditShowParties, CE_ShowVATSumma As DevExpress.Xpf.Editors.CheckEdit

            ' ShowParties and ShowVATSumma controls carry their parameter names, so their results
            ' are read back with Value(...) on acceptance.
            CheckEditShowParties = AddBooleanControl("ShowParties", Core.Resources.ShowParties, True)
            CheckEditShowParties.IsChecked = If(UseParamValues, MTTAccountRepViewer.ShowParties, False)

            CE_GroupByCorrObject = AddBooleanControl("GroupByCorrObject", BusinessObjects.Resources.Resources.MTTAccDlgGroupByCorObj, True)

            CE_ShowDailyRems = AddBooleanControl("ShowDailyRems", BusinessObjects.Resources.Resources.MTTAccDlgShowDailyRem, True)

            CE_ShowVATSumma = AddBooleanControl("ShowVATSumma", BusinessObjects.Resources.Resources.ShowVATSumma, True)
            CE_ShowVATSumma.IsChecked = If(UseParamValues, MTTAccountRepViewer.ShowVATSumma, False)

            Dim gGroup As DevExpress.Xpf.LayoutControl.LayoutGroup
            gGroup = AddVerticalLayoutGroup(, DevExpress.Xpf.LayoutControl.LayoutGroupView.GroupBox, Core.Resources.Additional)
            gGroup.Orientation = Orientation.Vertical
            gGroup.HorizontalAlignment = HorizontalAlignment.Left
            gGroup.Width = 650
            gGroup.IsCollapsible = True
            gGroup.IsCollapsed = True

            ' The storage-option dropdown sits in a collapsible Additional group that starts
            ' collapsed. It is named StorageCodeCaption rather than the parameter's name, so its
            ' result is read from the control instead of from Value.
            DD_StorageCodeCaption = AddDropDownControl(gGroup, "StorageCodeCaption", BusinessObjects.Resources.Resources.ShowStorageCodeCaption, New DirectoriesInner.CodeAndCaptionReviewOptionDataView, True, False, True, True, -1)
            DD_StorageCodeCaption.Code = If(UseParamValues, MTTAccountRepViewer.StorageCodeCaptionOption, "1")

            ' These two boxes are checked only after DD_StorageCodeCaption exists, because
            ' checking CE_GroupByCorrObject fires a handler that reads both CE_ShowDailyRems and
            ' DD_StorageCodeCaption.
            CE_GroupByCorrObject.IsChecked = If(UseParamValues, MTTAccountRepViewer.GroupByCorrObject, False)
            CE_ShowDailyRems.IsChecked = If(UseParamValues, MTTAccountRepViewer.ShowDailyRems, False)

            ' Period validation is attached to the window's validation event.
            AddHandler WindowValidation, AddressOf ParametersDialogValidation

            ' Only an accepted dialog changes the viewer; on cancel the parameters keep their
            ' previous values.
            If ShowDialog() Then
                MTTAccountRepViewer.DateBegin = Value("DateBegin")
                MTTAccountRepViewer.DateEnd = Value("DateEnd")
                If Not MTTAccountRepViewer.bMiniDialog Then
                    MTTAccountRepViewer.MaterialCode = Value("MaterialCode")
                    MTTAccountRepViewer.Storage = Value("Storage")
                    MTTAccountRepViewer.AccountCode = Value("AccountCode")
                End If
                MTTAccountRepViewer.ShowParties = Value("ShowParties")
                ' Grouping and daily balances are read from the check boxes through
                ' IsChecked.Value, so each box must hold a definite value here.
                MTTAccountRepViewer.GroupByCorrObject = CE_GroupByCorrObject.IsChecked.Value
                MTTAccountRepViewer.ShowDailyRems = CE_ShowDailyRems.IsChecked.Value
                MTTAccountRepViewer.ShowVATSumma = Value("ShowVATSumma")
                MTTAccountRepViewer.StorageCodeCaptionOption = DD_StorageCodeCaption.Code
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Passes the entered period to Settings.ValidateWrongPeriod.
        ''' </summary>
        Private Sub ParametersDialogValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
            With dialog
                Settings.ValidateWrongPeriod(.Value("DateBegin"), .Value("DateEnd"), True)
            End With
        End Sub

        ''' <summary>
        ''' Declared WithEvents so the Handles clauses below attach their EditValueChanged handlers
        ''' as soon as the fields are assigned.
        ''' </summary>
        Private WithEvents CE_GroupByCorrObject, CE_ShowDailyRems As CheckEditExt
        Private DD_StorageCodeCaption As Core.UI.DropDownControl
        ''' <summary>
        ''' Checking grouping makes daily balances read-only, and it hides and resets the storage
        ''' option, since the grouped layout has no storage columns. Unchecking reverses the
        ''' read-only state and the visibility. Exceptions are passed to Settings.ErrorHandler and
        ''' do not leave the event.
        ''' </summary>
        Private Sub CE_GroupByCorrObject_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles CE_GroupByCorrObject.EditValueChanged
            Try

                CE_ShowDailyRems.IsReadOnly = CE_GroupByCorrObject.IsChecked.Value

                ' The dropdown's read-only state copies CE_ShowDailyRems.IsReadOnly, which was
                ' just set from the grouping box.
                DD_StorageCodeCaption.IsReadOnly = CE_ShowDailyRems.IsReadOnly
                ' Collapses or shows the layout group two levels above the dropdown, which relies
                ' on the control sitting at exactly that depth.
                CType(CType(DD_StorageCodeCaption.Parent, Control).Parent, DevExpress.Xpf.LayoutControl.LayoutGroup).Visibility = If(DD_StorageCodeCaption.IsReadOnly, Visibility.Collapsed, Visibility.Visible)

                ' Resetting to "1" means an accepted grouped run always stores option "1".
                If DD_StorageCodeCaption.IsReadOnly Then
                    DD_StorageCodeCaption.Code = "1"
                End If

            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try

        End Sub

        ''' <summary>
        ''' Mirror rule: checking daily balances makes grouping read-only, so the dialog does not
        ''' let the user switch both on together.
        ''' </summary>
        Private Sub CE_ShowDailyRems_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles CE_ShowDailyRems.EditValueChanged
            CE_GroupByCorrObject.IsReadOnly = CE_ShowDailyRems.IsChecked.Value
        End Sub

    End Class

    ''' <summary>
    ''' Row actions are disabled for grouped output. In the ungrouped layout each movement row
    ''' carries its journal row, which the actions below cast.
    ''' </summary>
    Public Overrides ReadOnly Property AllowView As Boolean
        Get
            Return Not GroupByCorrObject
        End Get
    End Property

    ''' <summary>
    ''' Editing-type actions also require AllowOperation from the base class, besides the ungrouped
    ''' layout.
    ''' </summary>
    Public Overrides ReadOnly Property AllowEdit As Boolean
        Get
            Return AllowOperation And Not GroupByCorrObject
        End Get
    End Property

    Public Overrides ReadOnly Property AllowCreateCopy As Boolean
        Get
            Return AllowOperation And Not GroupByCorrObject
        End Get
    End Property

    Public Overrides ReadOnly Property AllowDelete As Boolean
        Get
            Return AllowOperation And Not GroupByCorrObject
        End Get
    End Property

    Public Overrides ReadOnly Property AllowPreview As Boolean
        Get
            Return Not GroupByCorrObject
        End Get
    End Property

    Public Overrides ReadOnly Property AllowDocumentHistory As Boolean
        Get
            Return AllowOperation And Not GroupByCorrObject
        End Get
    End Property

    ''' <summary>
    ''' Each row action returns early on Nothing. Otherwise it casts the row info attached in
    ''' MTTAccountForOneItem to MTOperationsJournalRow to reach the document's Base.
    ''' </summary>
    Public Overrides Sub Edit(RowInfo As Object)
        If RowInfo Is Nothing Then Exit Sub
        ShowDocument(CType(RowInfo, BusinessObjects.Reports.MTOperationsJournalRow).Base)
    End Sub

    Public Overrides Sub View(RowInfo As Object)
        If RowInfo Is Nothing Then Exit Sub
        ShowDocument(CType(RowInfo, BusinessObjects.Reports.MTOperationsJournalRow).Base, , True)
    End Sub

    Public Overrides Sub CreateCopy(RowInfo As Object)
        If RowInfo Is Nothing Then Exit Sub
        ShowDocument(CType(RowInfo, BusinessObjects.Reports.MTOperationsJournalRow).Base, , , True)
    End Sub

    Public Overrides Sub Delete(RowInfo As Object)
        If RowInfo Is Nothing Then Exit Sub
        DeleteDocument(CType(RowInfo, BusinessObjects.Reports.MTOperationsJournalRow).Base)
    End Sub

    ''' <summary>
    ''' Returns the first item of the preview template tuple, or Nothing when no row is given.
    ''' </summary>
    Public Overrides Function CreatePreview(RowInfo As Object) As Object
        If RowInfo Is Nothing Then Return Nothing
        Return GetDocumentPreviewTemplate(CType(RowInfo, BusinessObjects.Reports.MTOperationsJournalRow).Base).Item1
    End Function

    ''' <summary>
    ''' Opens the document log view for the row's document Base.
    ''' </summary>
    Public Overrides Sub DocumentHistory(RowInfo As Object)
        If RowInfo Is Nothing Then Exit Sub
        Dim DocGuid As Guid = CType(RowInfo, BusinessObjects.Reports.MTOperationsJournalRow).Base
        Call New Core.UI.Reports.DocumentLogDataView(DocGuid).Show(False, True)
    End Sub

End Class

End Namespace
