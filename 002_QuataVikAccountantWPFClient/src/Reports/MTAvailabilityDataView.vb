Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.DirectoriesInner
Imports QuataVik.Accountant.BusinessObjects.Engines
Imports QuataVik.Core

Namespace Reports

    ''' <summary>
    ''' This view reports stock availability as of a date, for a single database or, when built with
    ''' a database list, across several databases. Values live in the base Parameters collection and
    ''' are mirrored by typed properties. The dialog writes them, and ApplyParametersToDataProvider
    ''' copies them to the provider.
    ''' </summary>
    Public Class MTAvailabilityDataView
        Inherits DataView(Of MTAvailabilityDataProvider.DataRow, BusinessObjectsServer)

        ''' <summary>
        ''' Stays False unless ShowForReval is set before the dialog is built, so a view that never
        ''' sets it opens the normal dialog name and passes True to the controls that take Not
        ''' isRevalMode.
        ''' </summary>
        Dim _isShowForReval As Boolean = False
        ''' <summary>
        ''' Built once in the constructor and never replaced afterwards. PotentiallyColumns hands
        ''' out this same list instance, so any change a caller makes to it is seen by every later
        ''' caller.
        ''' </summary>
        Dim _potentiallyColumns As List(Of DataViewColumn)
        ''' <summary>
        ''' Fixed for the view's lifetime. Name, HelpID, ApplyParametersToDataProvider,
        ''' InitContextFunctions and the dialog's Prepare all branch on it, so every mode-specific
        ''' behaviour is keyed to this one flag.
        ''' </summary>
        Dim _isFromDatabasesDataView As Boolean

        ''' <summary>
        ''' Passing a database list switches the view to by-databases mode for its whole lifetime.
        ''' It chooses the provider, adds the DatabaseName column, skips the material directory
        ''' columns and disables context functions.
        ''' </summary>
        Public Sub New(Optional listOfDatabases As List(Of Core.Directories.DatabasesRow) = Nothing)

            ' Only Nothing selects single-database mode. An empty list that is not Nothing still
            ' switches the view to by-databases mode and its provider.
            _isFromDatabasesDataView = Not listOfDatabases Is Nothing
            If _isFromDatabasesDataView Then
                ' The database list goes only to this provider. The view itself keeps no reference
                ' to it, and only the flag above records the mode.
                MyBase.DataProvider = New MTAvailabilityByDatabasesDataProvider(BOS, listOfDatabases)
            Else
                MyBase.DataProvider = New MTAvailabilityDataProvider(BOS)
            End If

            ' These keys must match the strings used by the property accessors and by
            ' BeforeLoadData. The defaults ("" for codes, False for flags, "1" for display
            ' options) are what a fresh view starts with.
            AddParameter("AsOfDate", Core.Resources.DateWord, Settings.HostingEnvironment.CurrentDate, "dd/MM/yy", True, Nothing)
            ' Storage, MaterialGroup and MaterialCode start blank. ApplyParametersToDataProvider
            ' turns a blank MaterialCode into MTID -1 in single-database mode and passes the other
            ' two through unchanged.
            AddParameter("Storage", Core.Resources.Storage, "", "", True, Nothing)
            AddParameter("MaterialGroup", Core.Resources.Group, "", "", True, Nothing)
            AddParameter("MaterialCode", BusinessObjects.Resources.Resources.MaterialValue, "", "", True, Nothing)
            ' Both breakdown flags start False. With both off, the Xor test in
            ' InitContextFunctions is False, so a fresh view already offers CreateDoc, though
            ' without revaluation or VAT correction.
            AddParameter("ShowByDifferentAcc", BusinessObjects.Resources.Resources.ByDiffAcc, False, "", True, Nothing)
            AddParameter("AccountCode", Core.Resources.Account, "", "", True, Nothing)
            AddParameter("ShowByDifferentParties", Core.Resources.ByDiffParties, False, "", True, Nothing)
            AddParameter("ShowVATSumma", BusinessObjects.Resources.Resources.ShowVATSumma, False, "", True, Nothing)
            ' This is the multi-select string. An empty default makes every Contains test in
            ' BeforeLoadData fail, so no sale, currency or retail columns show until kinds are
            ' chosen.
            AddParameter("PriceListType", BusinessObjects.Resources.Resources.MatRepShowPrices, "", "", True, Nothing)
            AddParameter("CurrCode", Core.Resources.Currency, "", "", True, Nothing)
            ' When blank, BeforeLoadData hides MinQty and DiffQty. Any non-blank code shows both
            ' columns.
            AddParameter("MinQtys", Core.Resources.MinQtys, "", "", True, Nothing)
            ' When blank, BeforeLoadData adds no grouping and no group summaries; only the footer
            ' sums remain.
            AddParameter("SubTotalType", Core.Resources.ShowSubTotals, "", "", True, Nothing)
            ' With "1", BeforeLoadData shows MTCode and Caption as separate columns and hides the
            ' combined MTCodeCaption column.
            AddParameter("MTCodeCaptionOption", BusinessObjects.Resources.Resources.ShowMTCodeCaption, "1", "", True, Nothing)
            ' With "1", GroupCaption stays hidden, because only "2" shows it.
            AddParameter("MTGroupCodeCaptionOption", BusinessObjects.Resources.Resources.ShowMTGroupCodeCaption, "1", "", True, Nothing)
            ' With "1", only the Storage column shows; StorageCaption needs "2" and
            ' StorageAndCaption needs "3".
            AddParameter("StorageCodeCaptionOption", BusinessObjects.Resources.Resources.ShowStorageCodeCaption, "1", "", True, Nothing)
            ' Not read by BeforeLoadData. It only reaches the provider through
            ' ApplyParametersToDataProvider.
            AddParameter("ShowAlsoBadRows", BusinessObjects.Resources.Resources.ShowAlsoBadRows, False, "", True, Nothing)

            ' Both variables come from the same call with the same arguments, so the money and
            ' quantity columns are formatted identically. Changing one variable's arguments
            ' affects only the columns assigned that variable.
            Dim RoundedRoundedMoneyFormat = GetCurrencyFormat(18, 4)
            Dim RoundedRoundedSquareFormat = GetCurrencyFormat(18, 4)

            With MyBase.Columns
                If _isFromDatabasesDataView Then
                    ' Added before every other column and only in by-databases mode.
                    ' BeforeLoadData never changes its visibility.
                    .Add("DatabaseName", Core.Resources.Database).isSystem = True
                End If
                .Add("MTCode", Core.Resources.Code).isSystem = True
                .Add("Caption", Core.Resources.Name).isSystem = True
                ' BeforeLoadData shows this column only when MTCodeCaptionOption is "2", and hides
                ' it for every other value, including "1".
                .Add("MTCodeCaption", $"{Core.Resources.Code} - {Core.Resources.Name}").isSystem = True
                ' UnitBrief is the only column placed in a column group. The CType casts here and
                ' below expect Add to return a DataColumn, and they throw if it returns any other
                ' DataViewColumn.
                With CType(.Add("UnitBrief", BusinessObjects.Resources.Resources.QntUnit), DataColumn)
                    .Group = BusinessObjects.Resources.Resources.MaterialValue
                End With
                .Add("Storage", Core.Resources.Storage).isSystem = True
                ' The combined storage column shares the Storage caption. BeforeLoadData shows it
                ' only for StorageCodeCaptionOption "3", and in that case hides Storage.
                .Add("StorageAndCaption", Core.Resources.Storage).isSystem = True
                .Add("StorageCaption", Core.Resources.Name).isSystem = True
                ' Visible only when ShowByDifferentParties is on. This is the per-lot unit cost
                ' that GetCurrentPartiesListRow copies into PartyRow.Cost.
                CType(.Add("Cost", BusinessObjects.Resources.Resources.MatRepCurrentCost), DataColumn).Format = RoundedRoundedMoneyFormat
                ' Quantity is summed in the footer, and when SubTotalType is set it is also summed
                ' per group. Its visibility is not touched in BeforeLoadData.
                Dim c As DataViewColumn = .Add("Quantity", Core.Resources.Quantity)
                c.FooterSum = True
                CType(c, DataColumn).Format = RoundedRoundedSquareFormat
                ' MinQty and DiffQty become visible together whenever MinQtys is non-blank.
                Dim mq As DataViewColumn = .Add("MinQty", Core.Resources.MinQty)
                CType(mq, DataColumn).Format = RoundedRoundedSquareFormat
                mq.isSystem = True
                Dim dq As DataViewColumn = .Add("DiffQty", Core.Resources.VarianceQty)
                CType(dq, DataColumn).Format = RoundedRoundedSquareFormat
                dq.isSystem = True
                ' Summed in the footer, and also per group when subtotals are on.
                ' GetCurrentPartiesListRow copies this value into PartyRow.Summa, which becomes
                ' ExpSumma when filling.
                .Add("CostSumma", Core.Resources.Summa).FooterSum = True
                ' Both VAT columns follow ShowVATSumma. Only CostVATSumm gets a group sum, and
                ' only when subtotals are on.
                Dim ma As DataViewColumn = .Add("CostVATPrice", Core.Resources.PriceVAT)
                ma.FooterSum = True
                ma.isSystem = True
                Dim cv As DataViewColumn = .Add("CostVATSumm", Core.Resources.SummaVAT)
                cv.FooterSum = True
                cv.isSystem = True
                ' SalePrice and SaleSumm are shown together whenever PriceListType contains "1". A
                ' group sum is added only to SaleSumm.
                Dim sp As DataViewColumn = .Add("SalePrice", Core.Resources.MTTAccSalePrice)
                sp.FooterSum = True
                CType(sp, DataColumn).Format = RoundedRoundedSquareFormat
                sp.isSystem = True
                Dim ss As DataViewColumn = .Add("SaleSumm", BusinessObjects.Resources.Resources.MatRepSaleTotalSum)
                ss.FooterSum = True
                ss.isSystem = True
                ' CurrCode belongs with the currency pair below. All three are shown only when
                ' PriceListType contains "3".
                .Add("CurrCode", Core.Resources.Curr).isSystem = True
                Dim spc As DataViewColumn = .Add("SalePriceCur", BusinessObjects.Resources.Resources.MatRepSalePriceCur)
                spc.FooterSum = True
                CType(spc, DataColumn).Format = RoundedRoundedMoneyFormat
                spc.isSystem = True
                Dim ssc As DataViewColumn = .Add("SaleSummCur", BusinessObjects.Resources.Resources.MatRepSaleTotalSumCur)
                ssc.FooterSum = True
                ssc.isSystem = True
                ' The retail pair follows kind "2". For example, with PriceListType containing "1"
                ' and "2" but not "3", both the sale and retail pairs show and all three currency
                ' columns stay hidden.
                Dim rsp As DataViewColumn = .Add("RetailSalePrice", BusinessObjects.Resources.Resources.MTTAccSaleRetailPrice)
                rsp.FooterSum = True
                CType(rsp, DataColumn).Format = RoundedRoundedMoneyFormat
                rsp.isSystem = True
                Dim rss As DataViewColumn = .Add("RetailSaleSumm", BusinessObjects.Resources.Resources.MatRepSaleRetailTotalSum)
                rss.FooterSum = True
                rss.isSystem = True
                ' Visible only with ShowByDifferentAcc, and it is the grouping column for
                ' SubTotalType "4". The dialog therefore forces ShowByDifferentAcc on when "4" is
                ' chosen.
                .Add("MTAccCode", Core.Resources.Account).isSystem = True
                ' Group is the grouping column for SubTotalType "2". BeforeLoadData never sets its
                ' visibility.
                .Add("Group", Core.Resources.Group).isSystem = True
                .Add("GroupCaption", Core.Resources.Name).isSystem = True
                ' This column and every Party*, DocType and DocNum column below are shown only
                ' with ShowByDifferentParties. They describe the lot that each row belongs to.
                .Add("IncomeDate", Core.Resources.IncomeDateShort).isSystem = True
                .Add("PartyPartCode", Core.Resources.Supplier).isSystem = True
                .Add("PartyPartCaption", Core.Resources.Name).isSystem = True
                ' The tax-code column is added only when the company parameter is on.
                ' BeforeLoadData still sets its visibility by name without checking that the
                ' column exists.
                If BOS.Params().ShowPartnerTaxCode Then
                    .Add("PartyPartTaxCode", Core.Resources.SupplierTaxCode).isSystem = True
                End If
                Dim ia As DataViewColumn = .Add("PartyCost", BusinessObjects.Resources.Resources.MTIncomeCost)
                CType(ia, DataColumn).Format = RoundedRoundedMoneyFormat
                ia.isSystem = True
                Dim ib As DataViewColumn = .Add("PartyCostVAT", BusinessObjects.Resources.Resources.MTIncomeCost + " " + Core.Resources.WithoutVAT)
                CType(ib, DataColumn).Format = RoundedRoundedMoneyFormat
                ib.isSystem = True
                .Add("DocType", Core.Resources.DocumentType).isSystem = True
                .Add("DocNum", Core.Resources.DocNumber).isSystem = True
                ' Rendered through the converter with the "Image" format. ToolTipContent builds
                ' the hover content for Image controls whose Tag holds a row.
                Dim imEx As DataViewColumn = .Add("ImageExists", Core.Resources.Image)
                imEx.Converter = New Core.UI.Converters.BooleanToImageExists
                CType(imEx, DataColumn).Format = "Image"
                ' This snapshots the columns added so far. A column added after this point is not
                ' offered in PotentiallyColumns.
                _potentiallyColumns = New List(Of DataViewColumn)
                _potentiallyColumns.AddRange(.ViewList)
                If Not _isFromDatabasesDataView Then
                    ' Material directory columns are offered only for a single database.
                    For Each dc In BOS.Cache.Materials.GetDataViewColumns(BusinessObjects.Resources.Resources.MaterialValue, "", "", False, False, False)
                        ' Each directory column is wrapped in a new DataViewColumn and added only
                        ' to the offered list, not to Columns, so these columns appear only if
                        ' chosen.
                        _potentiallyColumns.Add(New DataViewColumn(dc, True))
                    Next
                End If
            End With
        End Sub

        ''' <summary>
        ''' Returns the list built in the constructor. In by-databases mode it holds only the view's
        ''' own columns.
        ''' </summary>
        Public Overrides ReadOnly Property PotentiallyColumns As List(Of DataViewColumn)
            Get
                Return _potentiallyColumns
            End Get
        End Property

        ''' <summary>
        ''' Grouping is driven by SubTotalType: BeforeLoadData clears it and reapplies it on every
        ''' load.
        ''' </summary>
        Public Overrides ReadOnly Property AllowChangeGrouping As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property AllowChangeSorting As Boolean
            Get
                ' Sort order is not user-changeable here. BeforeLoadData sets MTCode then Storage
                ' ascending, but only while the panel has no sort.
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Only the parameters dialog reads this flag. It gives the dialog a separate name and
        ''' passes Not isRevalMode to several controls.
        ''' </summary>
        Public WriteOnly Property ShowForReval As Boolean
            Set(value As Boolean)
                _isShowForReval = value
            End Set
        End Property


        Public Overrides Function ToolTipContent(sender As Object) As Controls.ToolTip
            ' CType throws for a sender that is not an Image, so this method must only be wired to
            ' image cells.
            Dim imgSender As Controls.Image = CType(sender, Controls.Image)
            ' The image control's Tag must carry the data row; any other Tag yields no tooltip.
            Dim row As MTAvailabilityDataProvider.DataRow = TryCast(imgSender.Tag, MTAvailabilityDataProvider.DataRow)
            If IsNothing(row) Then
                Return Nothing
            End If
            ' MTID is the key LoadMTImage uses. The row's caption becomes the tooltip label.
            Dim MTID As Integer = row.MTID
            ' The image is loaded on first hover and kept on the row. A Nothing result is retried
            ' on the next hover. An empty array is kept and shows the no-image text without
            ' reloading.
            If IsNothing(row.Image) Then
                row.Image = BOS.CS.LoadMTImage(MTID)
            End If
            If Not IsNothing(row.Image) AndAlso row.Image.Length > 0 Then
                ' The tooltip shows a labelled, read-only, fixed 200 by 200 image editor, with the
                ' material caption above it. ShowLoadDialogOnClickMode.Never keeps a click from
                ' opening a file picker.
                Dim lid As New LayoutItemWithRequired
                lid.LabelPosition = DevExpress.Xpf.LayoutControl.LayoutItemLabelPosition.Top
                lid.Label = row.Caption
                Dim iEdit As New DevExpress.Xpf.Editors.ImageEdit
                iEdit.IsReadOnly = True
                iEdit.ShowLoadDialogOnClickMode = DevExpress.Xpf.Editors.ShowLoadDialogOnClickMode.Never
                iEdit.EditMode = DevExpress.Xpf.Editors.EditMode.InplaceActive
                iEdit.EditValue = row.Image
                iEdit.Width = 200
                iEdit.Height = 200
                iEdit.VerticalAlignment = VerticalAlignment.Stretch
                iEdit.HorizontalAlignment = HorizontalAlignment.Stretch
                lid.Content = iEdit
                Return New Controls.ToolTip With {.Content = lid}
            Else
                ' Reached both for an empty array and for a Nothing result from LoadMTImage. A
                ' Nothing result is fetched again on the next hover.
                Return New Controls.ToolTip With {.Content = Core.Resources.NoImage}
            End If
        End Function

#Region "Parameters"
        ''' <summary>
        ''' Every property in this region reads and writes Parameters by the same key string passed
        ''' to AddParameter in the constructor. A key renamed on only one side fails at run time.
        ''' </summary>
        Public Property AsOfDate() As Date
            Get
                ' CDate converts the stored value, so the parameter must hold a date or a value
                ' convertible to one.
                Return CDate(Parameters("AsOfDate").Value)
            End Get
            Set(ByVal Value As Date)
                Parameters("AsOfDate").Value = Value
            End Set
        End Property

        Public Property Storage() As String
            Get
                ' Copied to the provider as is. The dialog fills it from the control named
                ' "Storage", so the key matches the parameter name here.
                Return CStr(Parameters("Storage").Value)
            End Get
            Set(ByVal Value As String)
                Parameters("Storage").Value = Value
            End Set
        End Property

        Public Property MaterialGroup() As String
            Get
                ' Passed to the provider unchanged. A blank value is sent as blank, not converted.
                Return CStr(Parameters("MaterialGroup").Value)
            End Get
            Set(ByVal Value As String)
                Parameters("MaterialGroup").Value = Value
            End Set
        End Property

        Public Property MaterialCode() As String
            Get
                ' Resolved to an MTID through the materials cache in single-database mode. In
                ' by-databases mode it is passed to the provider as text instead.
                Return CStr(Parameters("MaterialCode").Value)
            End Get
            Set(ByVal Value As String)
                Parameters("MaterialCode").Value = Value
            End Set
        End Property

        Public Property AccountCode() As String
            Get
                ' Copied to the provider regardless of ShowByDifferentAcc. The dialog only makes
                ' its control read-only and does not clear it.
                Return CStr(Parameters("AccountCode").Value)
            End Get
            Set(ByVal Value As String)
                Parameters("AccountCode").Value = Value
            End Set
        End Property

        Public Property ShowByDifferentParties() As Boolean
            Get
                ' Drives Name, InnerCaption, lot-column visibility and the PartyMethod chosen for
                ' new documents. It also decides whether lot identifiers go to the account report
                ' and to documents.
                Return CBool(Parameters("ShowByDifferentParties").Value)
            End Get
            Set(ByVal Value As Boolean)
                Parameters("ShowByDifferentParties").Value = Value
            End Set
        End Property

        Public Property ShowByDifferentAcc() As Boolean
            Get
                ' Shows MTAccCode. Together with ShowByDifferentParties it decides which
                ' create-document entries are offered.
                Return CBool(Parameters("ShowByDifferentAcc").Value)
            End Get
            Set(ByVal Value As Boolean)
                Parameters("ShowByDifferentAcc").Value = Value
            End Set
        End Property

        Public Property ShowVATSumma() As Boolean
            Get
                ' Controls the two VAT columns and their group sum. It is also passed to
                ' MTTAccountReportViewer.
                Return CBool(Parameters("ShowVATSumma").Value)
            End Get
            Set(ByVal Value As Boolean)
                Parameters("ShowVATSumma").Value = Value
            End Set
        End Property

        Public Property MinQtys() As String
            Get
                ' A non-blank value shows MinQty and DiffQty. The dialog clears it whenever the
                ' lot breakdown is checked.
                Return CStr(Parameters("MinQtys").Value)
            End Get
            Set(ByVal Value As String)
                Parameters("MinQtys").Value = Value
            End Set
        End Property

        Public Property SubTotalType() As String
            Get
                ' Only "1" to "4" select a grouping column. Any non-blank value turns on group
                ' summaries.
                Return CStr(Parameters("SubTotalType").Value)
            End Get
            Set(ByVal Value As String)
                Parameters("SubTotalType").Value = Value
            End Set
        End Property

        Public Property PriceListType() As String
            Get
                ' Tested with Contains for "1", "2" and "3" in BeforeLoadData. Passed to the
                ' provider unchanged.
                Return CStr(Parameters("PriceListType").Value)
            End Get
            Set(ByVal Value As String)
                Parameters("PriceListType").Value = Value
            End Set
        End Property

        Public Property CurrCode() As String
            Get
                ' The dialog clears this value unless price kind "3" is selected, so it is
                ' normally blank unless currency prices are shown.
                Return CStr(Parameters("CurrCode").Value)
            End Get
            Set(ByVal Value As String)
                Parameters("CurrCode").Value = Value
            End Set
        End Property

        Public Property MTCodeCaptionOption() As String
            Get
                ' Compared with "1" and "2" in BeforeLoadData. The dialog reads it from the
                ' control named "MTCodeCaption".
                Return CStr(Parameters("MTCodeCaptionOption").Value)
            End Get
            Set(ByVal Value As String)
                Parameters("MTCodeCaptionOption").Value = Value
            End Set
        End Property

        Public Property MTGroupCodeCaptionOption() As String
            Get
                ' Only "2" shows GroupCaption. The dialog reads it from the control named
                ' "MTGroupCodeCaption".
                Return CStr(Parameters("MTGroupCodeCaptionOption").Value)
            End Get
            Set(ByVal Value As String)
                Parameters("MTGroupCodeCaptionOption").Value = Value
            End Set
        End Property

        Public Property StorageCodeCaptionOption() As String
            Get
                ' "3" switches Storage to the combined column and "2" adds StorageCaption. The
                ' dialog reads it from "StorageCodeCaption".
                Return CStr(Parameters("StorageCodeCaptionOption").Value)
            End Get
            Set(ByVal Value As String)
                Parameters("StorageCodeCaptionOption").Value = Value
            End Set
        End Property

        Public Property ShowAlsoBadRows() As Boolean
            Get
                ' Affects only the provider; no column visibility depends on it.
                Return CBool(Parameters("ShowAlsoBadRows").Value)
            End Get
            Set(ByVal Value As Boolean)
                Parameters("ShowAlsoBadRows").Value = Value
            End Set
        End Property

#End Region

        ''' <summary>
        ''' There is one name for each combination of by-databases mode and lot breakdown. The
        ''' dialog appends "Reval" in revaluation mode.
        ''' </summary>
        Public Overrides ReadOnly Property Name As String
            Get
                ' Read when the dialog opens, before ApplyParams runs, so the dialog name reflects
                ' the previous ShowByDifferentParties value. For example, by-databases mode with
                ' lots gives "MTAvailabilityByPartiesByDatabases".
                If _isFromDatabasesDataView Then
                    Return If(ShowByDifferentParties, "MTAvailabilityByPartiesByDatabases", "MTAvailabilityByDatabases")
                End If
                Return If(ShowByDifferentParties, "MTAvailabilityByParties", "MTAvailability")
            End Get
        End Property

        Public Overrides ReadOnly Property DataViewGroup As String
            Get
                ' A constant group key shared by both modes.
                Return "ProductsRems"
            End Get
        End Property

        Public Overrides ReadOnly Property HelpID As String
            Get
                ' The dialog copies this value as its HelpId, so the dialog and the view always
                ' point at the same help topic.
                If _isFromDatabasesDataView Then
                    Return "Warehouse_Reports_Remains_By_Databases"
                End If
                Return "Warehouse_Reports_Remains"
            End Get
        End Property

        Public Overrides Function Caption() As String
            ' A schema extension replaces the built-in caption; the as-of date is appended in both
            ' cases.
            If String.IsNullOrWhiteSpace(MyBase.DataProvider.Schema.DataViewExtensionName) Then
                ' For example, without an extension and without lots, the caption is the
                ' MatRepAvail text, then " - ", then the as-of date formatted by FormatDDMMYY.
                Return InnerCaption + " - " + AsOfDate.FormatDDMMYY
            Else
                Return MyBase.DataProvider.Schema.Caption + " - " + AsOfDate.FormatDDMMYY
            End If
        End Function

        ''' <summary>
        ''' Private, but the nested dialog reads it for its own caption, so the dialog title never
        ''' includes the schema-extension caption.
        ''' </summary>
        Private ReadOnly Property InnerCaption As String
            Get
                If Not ShowByDifferentParties Then
                    Return BusinessObjects.Resources.Resources.MatRepAvail
                Else
                    Return BusinessObjects.Resources.Resources.MatRepAvailByParties
                End If
            End Get
        End Property

#Region "LoadingIndication"

        Public Overrides ReadOnly Property LoadingIndication As LoadIndication
            Get
                ' Without a schema extension no loading indication is shown.
                If String.IsNullOrWhiteSpace(MyBase.DataProvider.Schema.DataViewExtensionName) Then
                    Return LoadIndication.None
                Else
                    ' With a schema extension, the base indication applies unchanged.
                    Return MyBase.LoadingIndication
                End If
            End Get
        End Property

#End Region

#Region "ShowDialog"

        Public Overrides ReadOnly Property DialogSupported As Boolean
            Get
                ' Always True, so the base class routes parameter editing through ShowDialog
                ' below.
                Return True
            End Get
        End Property

        Protected Overrides Function ShowDialog(UseParamValues As Boolean, IsRefreshMode As Boolean) As Boolean
            ' A fresh dialog is built on each call, so control state never carries over. Values
            ' come back only through the view's parameters when useParamValues is True.
            Dim dif As New MTAvailShowDialog(Me)
            Return dif.ShowDialog(UseParamValues, IsRefreshMode)
        End Function

#End Region

#Region "GetCardTemplate"

        Public Overrides Function GetCardTemplate() As DataTemplate
            ' FindResource throws when the key is not in the application resources.
            Return Application.Current.FindResource("MtAvailCardTemplate")
        End Function

        Public Overrides Function GetCardPrintTemplate() As DataTemplate
            ' Same lookup rule as the card template. FindResource returns Object, so a resource
            ' under this key that is not a DataTemplate fails the conversion.
            Return Application.Current.FindResource("MtAvailCardPrintTemplate")
        End Function

#End Region

#Region "ApplyParametersToDataProvider"

        ''' <summary>
        ''' Called before loading. It copies every parameter through its typed property, so the
        ''' conversions in those getters run here.
        ''' </summary>
        Protected Overrides Sub ApplyParametersToDataProvider()
            ' The by-databases provider is cast to MTAvailabilityDataProvider here too. It must
            ' stay assignable to that type, or this cast throws.
            With CType(MyBase.DataProvider, MTAvailabilityDataProvider)
                .AsOfDate = AsOfDate
                .Storage = Storage
                .MaterialGroup = MaterialGroup
                ' In by-databases mode MTID is not set here; that provider receives the code text
                ' after this block instead.
                If Not _isFromDatabasesDataView Then
                    ' -1 is passed both when no material code is entered and when the code is not
                    ' found in the cache. An unknown code therefore gives the provider the same
                    ' input as an empty one.
                    If String.IsNullOrWhiteSpace(MaterialCode) Then
                        .MTID = -1
                    Else
                        ' The lookup uses the code text as entered. The cache row supplies the
                        ' MTID that the single-database provider filters on.
                        Dim mt As MaterialsCacheRow = BOS.Cache.Materials.GetMaterialByCode(MaterialCode, True)
                        If mt IsNot Nothing Then
                            .MTID = mt.MTID
                        Else
                            .MTID = -1
                        End If
                    End If
                End If
                ' These fields are copied in both modes. Blank codes reach the provider as blank
                ' strings, not as -1.
                .AccountCode = AccountCode
                .ShowByDifferentAcc = ShowByDifferentAcc
                .ShowByDifferentParties = ShowByDifferentParties
                .PriceListType = PriceListType
                .CurrCode = CurrCode
                .MinQtys = MinQtys
                .MTCodeCaptionOption = MTCodeCaptionOption
                .MTGroupCodeCaptionOption = MTGroupCodeCaptionOption
                .StorageCodeCaptionOption = StorageCodeCaptionOption
                .ShowAlsoBadRows = ShowAlsoBadRows
            End With
            If _isFromDatabasesDataView Then
                ' The code text is passed unresolved, and a blank code is passed blank. This
                ' second cast needs the by-databases provider type and succeeds only in that mode.
                CType(MyBase.DataProvider, MTAvailabilityByDatabasesDataProvider).MaterialCode = MaterialCode
            End If

        End Sub

#End Region

#Region "BeforeLoadData"

        Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
            ' The base runs first, and every visibility and grouping change after it overrides
            ' what the base set.
            MyBase.BeforeLoadData(dvp)
            With dvp
                ' Grouping is cleared first, so a previous load's subtotal grouping does not
                ' survive when SubTotalType changes or becomes empty.
                .RemoveGrouping()
                ' Cost is hidden without lots, because only per-lot rows carry a meaningful unit
                ' cost.
                .ColumnVisible("Cost") = ShowByDifferentParties
                .ColumnVisible("CostVATSumm") = ShowVATSumma
                .ColumnVisible("CostVATPrice") = ShowVATSumma
                ' "1" shows code and name in separate columns and "2" shows the combined column;
                ' any other value hides all three.
                .ColumnVisible("MTCodeCaption") = (MTCodeCaptionOption = "2")
                .ColumnVisible("MTCode") = (MTCodeCaptionOption = "1")
                .ColumnVisible("Caption") = (MTCodeCaptionOption = "1")
                ' With ShowByDifferentParties off, this line and the next eight hide the lot
                ' columns; counting Cost above, nine columns depend on that one flag.
                .ColumnVisible("MTAccCode") = ShowByDifferentAcc
                .ColumnVisible("IncomeDate") = ShowByDifferentParties
                .ColumnVisible("PartyPartCode") = ShowByDifferentParties
                .ColumnVisible("PartyPartCaption") = ShowByDifferentParties
                .ColumnVisible("PartyPartTaxCode") = ShowByDifferentParties
                .ColumnVisible("DocNum") = ShowByDifferentParties
                .ColumnVisible("DocType") = ShowByDifferentParties
                .ColumnVisible("PartyCost") = ShowByDifferentParties
                .ColumnVisible("PartyCostVAT") = ShowByDifferentParties
                ' Both columns follow the same test, so they are never shown apart.
                .ColumnVisible("MinQty") = Not String.IsNullOrWhiteSpace(MinQtys)
                .ColumnVisible("DiffQty") = Not String.IsNullOrWhiteSpace(MinQtys)

                ' PriceListType is the multi-select string from the dialog, and each price kind is
                ' tested with Contains. Several kinds can show at once, and an empty string hides
                ' all three pairs. "1" and "2" are the same codes GetCurrentMTListRow passes to
                ' GetPriceByDate for sale and retail prices.
                If PriceListType.Contains("1") Then
                    .ColumnVisible("SalePrice") = True
                    .ColumnVisible("SaleSumm") = True
                    If Not String.IsNullOrWhiteSpace(SubTotalType) Then
                        ' Only the sum column gets a group summary; SalePrice is summed in the
                        ' footer only.
                        .ColumnGroupSummary("SaleSumm") = DevExpress.Data.SummaryItemType.Sum
                    End If
                Else
                    .ColumnVisible("SalePrice") = False
                    .ColumnVisible("SaleSumm") = False
                End If

                If PriceListType.Contains("3") Then 'Վաճառքի գծով իրական գին
                    ' For example, a PriceListType containing "1" and "3" shows SalePrice,
                    ' SaleSumm, SalePriceCur, SaleSummCur and CurrCode, and hides both retail
                    ' columns.
                    .ColumnVisible("SalePriceCur") = True
                    .ColumnVisible("SaleSummCur") = True
                    .ColumnVisible("CurrCode") = True
                    If Not String.IsNullOrWhiteSpace(SubTotalType) Then
                        .ColumnGroupSummary("SaleSummCur") = DevExpress.Data.SummaryItemType.Sum
                    End If
                Else
                    .ColumnVisible("SalePriceCur") = False
                    .ColumnVisible("SaleSummCur") = False
                    .ColumnVisible("CurrCode") = False
                End If

                ' The retail pair is independent of the other two kinds and can show alongside
                ' either.
                If PriceListType.Contains("2") Then
                    .ColumnVisible("RetailSalePrice") = True
                    .ColumnVisible("RetailSaleSumm") = True
                    If Not String.IsNullOrWhiteSpace(SubTotalType) Then
                        .ColumnGroupSummary("RetailSaleSumm") = DevExpress.Data.SummaryItemType.Sum
                    End If
                Else
                    .ColumnVisible("RetailSalePrice") = False
                    .ColumnVisible("RetailSaleSumm") = False
                End If

                ' Group sums are set only when subtotals are requested, and the sale-price sums
                ' above use the same condition. A SubTotalType outside "1" to "4" sets the
                ' summaries but groups by nothing.
                If Not String.IsNullOrWhiteSpace(SubTotalType) Then

                    ' Quantity and CostSumma always receive group sums when subtotals are on;
                    ' CostVATSumm receives one only with ShowVATSumma.
                    .ColumnGroupSummary("Quantity") = DevExpress.Data.SummaryItemType.Sum
                    .ColumnGroupSummary("CostSumma") = DevExpress.Data.SummaryItemType.Sum
                    If ShowVATSumma Then
                        .ColumnGroupSummary("CostVATSumm") = DevExpress.Data.SummaryItemType.Sum
                    End If

                    ' For example, "2" groups by the Group column even though its visibility is
                    ' not set here, and "4" groups by MTAccCode, which is visible only with
                    ' ShowByDifferentAcc.
                    Select Case SubTotalType
                        Case "1"
                            .GroupByColumns("Storage")
                        Case "2"
                            .GroupByColumns("Group")
                        Case "3"
                            .GroupByColumns("MTCode")
                        Case "4"
                            .GroupByColumns("MTAccCode")
                    End Select
                End If

                ' GroupCaption is shown only for "2"; the visibility of the Group column is not
                ' changed here.
                .ColumnVisible("GroupCaption") = (MTGroupCodeCaptionOption = "2")
                ' "1" shows the code only, "2" shows code plus name, and "3" shows only the
                ' combined StorageAndCaption column.
                .ColumnVisible("Storage") = (StorageCodeCaptionOption <> "3")
                ' Any option other than "3", including blank or "1", keeps Storage visible; only
                ' "2" also adds the name column.
                .ColumnVisible("StorageCaption") = (StorageCodeCaptionOption = "2")
                .ColumnVisible("StorageAndCaption") = (StorageCodeCaptionOption = "3")
                ' The default order (material, then storage) is applied only when the panel has no
                ' sort yet, so an existing sort is kept.
                If Not .IsSorted Then
                    ' The default order is material code first and storage second.
                    .ColumnSortOrder("MTCode") = DevExpress.Data.ColumnSortOrder.Ascending
                    .ColumnSortOrder("Storage") = DevExpress.Data.ColumnSortOrder.Ascending
                End If
            End With
        End Sub

#End Region

#Region "Functions"

        Protected Overrides Function GetDefaultFunction() As String
            ' The same key under which InitContextFunctions registers myFuncShowMTTAccount; that
            ' registration is skipped in by-databases mode.
            Return "ShowMTTAccount"
        End Function

#End Region


#Region "Context Functions"

        Protected Overrides Sub InitContextFunctions()
            ' No context functions are added in by-databases mode or when there is no focused row.
            If CurrentViewPanel IsNot Nothing AndAlso Not _isFromDatabasesDataView Then
                With CurrentViewPanel
                    If Not IsNothing(.FocusedRow) Then
                        ' The T-account entry appears only when UserAccess grants the MTTAccount
                        ' command.
                        If BOS.UserAccess(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTTAccount, True) Then
                            .AddContextFunction("ContextFunctions", "ShowMTTAccount", BusinessObjects.Resources.Resources.MaterialTAccount, AddressOf myFuncShowMTTAccount, "", "", False, True)
                        End If
                        ' This is true when both flags are on or both are off. The both-on case
                        ' also offers revaluation and VAT correction in ShowCreateNewDocuments.
                        If Not (ShowByDifferentParties Xor ShowByDifferentAcc) Then
                            ' For example, lots on and accounts off gives no CreateDoc entry,
                            ' while lots and accounts both off gives one whose menu has only
                            ' invoice, retail invoice, move and expense.
                            .AddContextFunction("ContextFunctions", "CreateDoc", Core.Resources.CreateDoc, AddressOf ShowCreateNewDocuments, "", "", False, True)
                        End If
                    End If
                End With
            End If
        End Sub

        Private Sub myFuncShowMTTAccount()
            If CurrentViewPanel IsNot Nothing Then
                ' Zero or one selected row opens the account report for that row, or for the
                ' focused row when nothing is selected. Several rows open it in list mode, with
                ' one entry per row.
                If CurrentViewPanel.GetSelectedCount <= 1 Then
                    Dim av As MTAvailabilityDataProvider.DataRow
                    If CurrentViewPanel.GetSelectedCount = 1 Then
                        av = CurrentViewPanel.GetSelectedRows(Of MTAvailabilityDataProvider.DataRow)(0)
                    Else
                        av = CurrentViewPanel.FocusedRow()
                    End If
                    If av IsNot Nothing Then
                        ' Single mode passes False, False and no list. The row's code, storage and
                        ' account then identify what the report shows.
                        Dim tAcc As New MTTAccountReportViewer(False, False, Nothing)
                        tAcc.MaterialCode = av.MTCode
                        tAcc.Storage = av.Storage
                        ' Lot identifiers are passed only when rows are split by lots; otherwise
                        ' these fields stay unset.
                        If ShowByDifferentParties Then
                            tAcc.PartyBase = av.PartyBase
                            tAcc.PartyRow = av.PartyRow
                        End If
                        tAcc.ShowVATSumma = ShowVATSumma
                        tAcc.AccountCode = av.MTAccCode
                        ' AllowOperation uses a separate UserAccess call with False as its last
                        ' argument, so it can differ from the check that offered this function.
                        tAcc.AllowOperation = BOS.UserAccess(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTTAccount, False)
                        tAcc.Show(True, True)
                    End If
                Else
                    ' List mode identifies each material by MTID rather than by code, and it
                    ' carries storage, account and, with lots, the lot keys.
                    Dim LST As New List(Of ListOfSelectedMaterialStorageCostAndSyntheticAcc)
                    Dim LI As ListOfSelectedMaterialStorageCostAndSyntheticAcc
                    For Each av In CurrentViewPanel.GetSelectedRows(Of MTAvailabilityDataProvider.DataRow)()
                        LI = New ListOfSelectedMaterialStorageCostAndSyntheticAcc
                        With LI
                            .MaterialID = av.MTID
                            .Storage = av.Storage
                            If ShowByDifferentParties Then
                                .PartyBase = av.PartyBase
                                .PartyRow = av.PartyRow
                            End If
                            .AccCode = av.MTAccCode
                        End With
                        LST.Add(LI)
                    Next
                    ' The viewer receives the list flag, the lot mode and the list. ShowVATSumma
                    ' and AllowOperation are set the same way as in single mode.
                    Dim tAcc As New MTTAccountReportViewer(True, ShowByDifferentParties, LST)
                    tAcc.ShowVATSumma = ShowVATSumma
                    tAcc.AllowOperation = BOS.UserAccess(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTTAccount, False)
                    tAcc.Show(True, True)
                End If

            End If
        End Sub

        Private Sub CreateNewMTRevaluationDoc()
            If CurrentViewPanel IsNot Nothing Then

                Dim Doc As New MTRevaluation(BOS)
                ' Row IDs start at 0 and follow selection order. A single focused row gets 0.
                Dim RowID As Integer = 0
                If CurrentViewPanel.GetSelectedAny Then
                    Dim IsAvgRev As Boolean = False
                    Dim IsOtherMethod As Boolean = False
                    For Each MTAvail As MTAvailabilityDataProvider.DataRow In CurrentViewPanel.GetSelectedRows(Of MTAvailabilityDataProvider.DataRow)()
                        ' For example, methods "5", "5", "1" in selection order add two rows, then
                        ' throw at the third. The document is then discarded without being shown.
                        If MTAvail.MTExpMethod = "5" Then
                            IsAvgRev = True
                        Else
                            IsOtherMethod = True
                        End If
                        ' Rows with MTExpMethod "5" cannot share one revaluation with rows of any
                        ' other method. The check runs per row and throws at the first mix, before
                        ' the document window is shown.
                        If IsAvgRev AndAlso IsOtherMethod Then Throw New ASException(BusinessObjects.Resources.Resources.AvgWeigtItemsRevaluatedSeparately, 64)
                        AddToMTRevaluationMTList(Doc, MTAvail, RowID)
                        RowID += 1
                    Next
                Else
                    ' Used only when nothing is selected. CreateNewDocuments already requires a
                    ' focused row before calling here.
                    If CurrentViewPanel.FocusedRow IsNot Nothing Then
                        Dim MTAvail As MTAvailabilityDataProvider.DataRow = CurrentViewPanel.FocusedRow
                        If MTAvail IsNot Nothing Then
                            AddToMTRevaluationMTList(Doc, MTAvail, RowID)
                        End If
                    End If
                End If
                ' Shown non-modally, so this report stays usable while the document is open.
                GetDocumentWindow(Doc).Show(False)
            End If
        End Sub

        ''' <summary>
        ''' RowID is not advanced here; callers increment it after each row is added. One Material
        ''' is loaded per row.
        ''' </summary>
        Private Sub AddToMTRevaluationMTList(ByRef Doc As MTRevaluation, AvailabilityRow As MTAvailabilityDataProvider.DataRow, ByRef RowID As Integer)
            ' Each specification row is bound to Doc at construction and added to Doc.MTList at
            ' the end.
            Dim NewRow As New MTRevaluation.MTRevaluationSpecificationRow(Doc)
            With NewRow
                .MTCode = AvailabilityRow.MTCode
                .MTID = AvailabilityRow.MTID
                .Storage = AvailabilityRow.Storage
                .MTName = AvailabilityRow.Caption
                ' Quantity and ExpQuantity both take the full row quantity; revaluation never uses
                ' the fill question.
                .Quantity = AvailabilityRow.Quantity
                .UnitBrief = AvailabilityRow.UnitBrief
                .Cost = AvailabilityRow.Cost
                ' NewCost starts equal to the current cost, so a row left unedited changes
                ' nothing.
                .NewCost = AvailabilityRow.Cost
                .CostSumm = AvailabilityRow.CostSumma
                .VATSumm = AvailabilityRow.CostVATSumm
                .ExpQuantity = AvailabilityRow.Quantity
                .SyntAcc = AvailabilityRow.MTAccCode
                ' The nullable income date is unwrapped here, and a missing date is stored as
                ' Nothing.
                If AvailabilityRow.IncomeDate.HasValue Then
                    .IncomeDate = AvailabilityRow.IncomeDate.Value
                Else
                    .IncomeDate = Nothing
                End If
                ' For example, DocType "X" with DocNum "15" gives "X  N 15", with two spaces
                ' before N. A blank number leaves DocType alone.
                .IncomeDoc = AvailabilityRow.DocType + If(String.IsNullOrWhiteSpace(AvailabilityRow.DocNum), "", "  N " + AvailabilityRow.DocNum)
                ' The lot keys are copied even when lots are off; then they hold whatever the
                ' report row carries.
                .PartID = AvailabilityRow.PartyPartID
                .PartyBase = AvailabilityRow.PartyBase
                .PartyRow = AvailabilityRow.PartyRow
                ' The material is loaded by MTID so its expense method and unit fraction come from
                ' the material record, not from the report.
                Dim MT As New Material(BOS, .MTID, False, True)
                .ExpenseMethod = MT.ExpenseMethod
                .UnitFraction = MT.UnitFraction
                .RowID = RowID
            End With
            Doc.MTList.Add(NewRow)
        End Sub


        Private Sub CreateNewMTVATCorrectionDoc()
            If CurrentViewPanel IsNot Nothing Then
                ' The wait cursor is reset only after the document window has been shown.
                System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
                ' The document starts empty and gets one specification row per selected row, or
                ' one for the focused row.
                Dim Doc As New MTVATCorrection(BOS)
                ' The correction is dated on the report's as-of date.
                Doc.DocDate = AsOfDate
                Dim RowID As Integer = 0
                If CurrentViewPanel.GetSelectedAny Then
                    ' Row IDs follow selection order starting at 0, as in the revaluation path.
                    For Each MTAvail As MTAvailabilityDataProvider.DataRow In CurrentViewPanel.GetSelectedRows(Of MTAvailabilityDataProvider.DataRow)()
                        AddToMTVATCorrectionMTList(Doc, MTAvail, RowID)
                        RowID += 1
                    Next
                Else
                    If CurrentViewPanel.FocusedRow IsNot Nothing Then
                        Dim MTAvail As MTAvailabilityDataProvider.DataRow = CurrentViewPanel.FocusedRow
                        If MTAvail IsNot Nothing Then
                            AddToMTVATCorrectionMTList(Doc, MTAvail, RowID)
                        End If
                    End If
                End If
                GetDocumentWindow(Doc).Show(False)
                System.Windows.Input.Mouse.OverrideCursor = Nothing
            End If
        End Sub

        Private Sub AddToMTVATCorrectionMTList(ByRef Doc As MTVATCorrection, AvailabilityRow As MTAvailabilityDataProvider.DataRow, ByRef RowID As Integer)
            ' This mirrors AddToMTRevaluationMTList but copies no cost, new cost or expense
            ' quantity, only quantities, sums, lot keys and account.
            Dim NewRow As New MTVATCorrection.MTVATCorrectionSpecificationRow(Doc)
            With NewRow
                .MTCode = AvailabilityRow.MTCode
                .MTID = AvailabilityRow.MTID
                .Storage = AvailabilityRow.Storage
                .MTName = AvailabilityRow.Caption
                .Quantity = AvailabilityRow.Quantity
                .UnitBrief = AvailabilityRow.UnitBrief
                .CostSumm = AvailabilityRow.CostSumma
                .VATSumm = AvailabilityRow.CostVATSumm
                .SyntAcc = AvailabilityRow.MTAccCode
                ' The nullable date is assigned directly here, while the revaluation path unwraps
                ' it first.
                .IncomeDate = AvailabilityRow.IncomeDate
                ' The same income-document text as for revaluation: DocType alone when DocNum is
                ' blank, otherwise followed by two spaces, "N " and the number.
                .IncomeDoc = AvailabilityRow.DocType + If(String.IsNullOrWhiteSpace(AvailabilityRow.DocNum), "", "  N " + AvailabilityRow.DocNum)
                .PartID = AvailabilityRow.PartyPartID
                .PartyBase = AvailabilityRow.PartyBase
                .PartyRow = AvailabilityRow.PartyRow
                ' As in revaluation, one material record is loaded per row for its expense method
                ' and unit fraction.
                Dim MT As New Material(BOS, .MTID, False, True)
                .ExpenseMethod = MT.ExpenseMethod
                .UnitFraction = MT.UnitFraction
                .RowID = RowID
            End With
            Doc.MTList.Add(NewRow)
        End Sub

        Private Sub ShowCreateNewDocuments()

            Try
                ' The menu uses the application's font settings so it matches the rest of the UI.
                Dim cm As New ContextMenu
                cm.FontFamily = New FontFamily(Settings.GetFontFamily(False))
                cm.FontSize = QuataVik.Core.UI.Settings.GetFontSize(False)
                ' Document types come from the directory, so each menu header is the directory's
                ' fComment text, not a fixed caption.
                Dim docTypes = BOS.Data.GetDocumentTypesDataProviderInnerDir(False, "DOCUMENT", False, False).Execute(Nothing).Where(Function(row)
                                                                                                                                         ' Revaluation and VAT correction are offered only
                                                                                                                                         ' when the report is split by both lots and
                                                                                                                                         ' accounts, because those documents copy each row's
                                                                                                                                         ' lot and account.
                                                                                                                                         Return row.fType = DocumentType.MTInvoiceDoc OrElse
                                                                                                                                             row.fType = DocumentType.MTInvoiceRetailDoc OrElse
                                                                                                                                             row.fType = DocumentType.MTMoveDoc OrElse
                                                                                                                                             row.fType = DocumentType.MTExpenseDoc OrElse
                                                                                                                                             (ShowByDifferentParties AndAlso ShowByDifferentAcc AndAlso
                                                                                                                                             (row.fType = DocumentType.MTRevaluationDoc OrElse row.fType = DocumentType.MTVATCorrectionDoc))
                                                                                                                                     End Function).Select(Function(row) New With {row.fComment, row.fType})
                ' A document type becomes a menu item only if the user has the matching access
                ' right. The item's Tag carries the DocumentType that CreateNewDocuments reads
                ' back.
                For Each docType In docTypes
                    ' Each case repeats the same menu-item build with a different access command.
                    ' Adding a document type here also needs an entry in the filter above and in
                    ' CreateNewDocuments.
                    Select Case docType.fType
                        Case DocumentType.MTInvoiceDoc
                            ' Invoices need the Invoice command right.
                            If BOS.UserAccess(SubSystemTypes.MaterialsSS, NavigationBarCommands.Invoice, True) Then
                                Dim NewDocumentType As New MenuItem
                                NewDocumentType.Header = docType.fComment
                                NewDocumentType.Tag = docType.fType
                                AddHandler NewDocumentType.Click, AddressOf CreateNewDocuments
                                cm.Items.Add(NewDocumentType)
                            End If
                        Case DocumentType.MTInvoiceRetailDoc
                            ' Retail invoices need the InvoiceRetail right.
                            If BOS.UserAccess(SubSystemTypes.MaterialsSS, NavigationBarCommands.InvoiceRetail, True) Then
                                Dim NewDocumentType As New MenuItem
                                NewDocumentType.Header = docType.fComment
                                NewDocumentType.Tag = docType.fType
                                AddHandler NewDocumentType.Click, AddressOf CreateNewDocuments
                                cm.Items.Add(NewDocumentType)
                            End If
                        Case DocumentType.MTMoveDoc
                            ' Moves need the MTMove right.
                            If BOS.UserAccess(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTMove, True) Then
                                Dim NewDocumentType As New MenuItem
                                NewDocumentType.Header = docType.fComment
                                NewDocumentType.Tag = docType.fType
                                AddHandler NewDocumentType.Click, AddressOf CreateNewDocuments
                                cm.Items.Add(NewDocumentType)
                            End If
                        Case DocumentType.MTExpenseDoc
                            ' Expenses need the MTExpense right.
                            If BOS.UserAccess(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTExpense, True) Then
                                Dim NewDocumentType As New MenuItem
                                NewDocumentType.Header = docType.fComment
                                NewDocumentType.Tag = docType.fType
                                AddHandler NewDocumentType.Click, AddressOf CreateNewDocuments
                                cm.Items.Add(NewDocumentType)
                            End If
                        Case DocumentType.MTRevaluationDoc
                            ' Revaluation needs the MTRevaluation right and is listed only after
                            ' the both-flags filter above.
                            If BOS.UserAccess(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTRevaluation, True) Then
                                Dim NewDocumentType As New MenuItem
                                NewDocumentType.Header = docType.fComment
                                NewDocumentType.Tag = docType.fType
                                AddHandler NewDocumentType.Click, AddressOf CreateNewDocuments
                                cm.Items.Add(NewDocumentType)
                            End If
                        Case DocumentType.MTVATCorrectionDoc
                            ' VAT correction needs its own right and is listed only after the same
                            ' both-flags filter.
                            If BOS.UserAccess(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTVATCorrectionDoc, True) Then
                                Dim newDocumentType As New MenuItem
                                newDocumentType.Header = docType.fComment
                                newDocumentType.Tag = docType.fType
                                AddHandler newDocumentType.Click, AddressOf CreateNewDocuments
                                cm.Items.Add(newDocumentType)
                            End If

                    End Select
                Next
                cm.ToolTip = Core.Resources.NewDocuments()
                ' The menu is centred on the hosting layout manager rather than on the clicked
                ' row.
                cm.PlacementTarget = Settings.HostingEnvironment.LayoutManager
                cm.Placement = Primitives.PlacementMode.Center
                cm.VerticalOffset = 0

                cm.HorizontalOffset = 0
                ' The menu opens only when at least one item passed the access checks.
                cm.IsOpen = (cm.Items.Count > 0)
            Catch ex As Exception
                ' A failure while building the menu goes to the shared handler, and the menu is
                ' not opened.
                Settings.ErrorHandler(ex)
            End Try
        End Sub

        Private Sub ShowCreateNewPurchaseOrder()
            Try
                Dim cm As New ContextMenu
                cm.FontFamily = New FontFamily(Settings.GetFontFamily(False))
                cm.FontSize = QuataVik.Core.UI.Settings.GetFontSize(False)
                Dim docTypes = BOS.Data.GetDocumentTypesDataProviderInnerDir(False, "DOCUMENT", False, False).Execute(Nothing).Where(Function(row)
                                                                                                                                         Return row.fType = DocumentType.MTInvoiceDoc OrElse
                                                                                                                                             row.fType = DocumentType.MTInvoiceRetailDoc OrElse
                                                                                                                                             row.fType = DocumentType.MTMoveDoc OrElse
                                                                                                                                             row.fType = DocumentType.MTExpenseDoc
                                                                                                                                     End Function).Select(Function(row) New With {row.fComment, row.fType})
                For Each docType In docTypes
                    Select Case docType.fType
                        Case DocumentType.MTInvoiceDoc
                            If BOS.UserAccess(SubSystemTypes.MaterialsSS, NavigationBarCommands.Invoice, True) Then
                                Dim NewDocumentType As New MenuItem
                                NewDocumentType.Header = docType.fComment
                                NewDocumentType.Tag = docType.fType
                                AddHandler NewDocumentType.Click, AddressOf CreateNewDocuments
                                cm.Items.Add(NewDocumentType)
                            End If
                        Case DocumentType.MTInvoiceRetailDoc
                            If BOS.UserAccess(SubSystemTypes.MaterialsSS, NavigationBarCommands.InvoiceRetail, True) Then
                                Dim NewDocumentType As New MenuItem
                                NewDocumentType.Header = docType.fComment
                                NewDocumentType.Tag = docType.fType
                                AddHandler NewDocumentType.Click, AddressOf CreateNewDocuments
                                cm.Items.Add(NewDocumentType)
                            End If
                        Case DocumentType.MTMoveDoc
                            If BOS.UserAccess(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTMove, True) Then
                                Dim NewDocumentType As New MenuItem
                                NewDocumentType.Header = docType.fComment
                                NewDocumentType.Tag = docType.fType
                                AddHandler NewDocumentType.Click, AddressOf CreateNewDocuments
                                cm.Items.Add(NewDocumentType)
                            End If
                        Case DocumentType.MTExpenseDoc
                            If BOS.UserAccess(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTExpense, True) Then
                                Dim NewDocumentType As New MenuItem
                                NewDocumentType.Header = docType.fComment
                                NewDocumentType.Tag = docType.fType
                                AddHandler NewDocumentType.Click, AddressOf CreateNewDocuments
                                cm.Items.Add(NewDocumentType)
                            End If
                    End Select
                Next
                cm.ToolTip = Core.Resources.NewDocuments()
                cm.PlacementTarget = Settings.HostingEnvironment.LayoutManager
                cm.Placement = Primitives.PlacementMode.Center
                cm.VerticalOffset = 0
                cm.HorizontalOffset = 0
                cm.IsOpen = (cm.Items.Count > 0)
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try
        End Sub


        Private Sub CreateNewDocuments(sender As Object, e As Windows.RoutedEventArgs)
            Try
                ' The menu can outlive the panel, so a missing panel ends the click quietly.
                If CurrentViewPanel Is Nothing Then
                    Exit Sub
                End If
                ' The Tag holds the DocumentType set when the item was built. Both casts throw for
                ' any other sender or Tag, and the catch below handles that.
                Dim dt As DocumentType = CType(CType(sender, MenuItem).Tag, DocumentType)
                Dim fillAvailQty As Boolean = False
                ' Nothing is created without a focused row, even when rows are selected.
                If Not IsNothing(CurrentViewPanel.FocusedRow) Then
                    ' Revaluation and VAT correction always take the full row quantities, so the
                    ' fill question is asked only for the other types.
                    If dt <> DocumentType.MTVATCorrectionDoc AndAlso dt <> DocumentType.MTRevaluationDoc Then
                        ' No is the default button. Yes fills each row with its full quantity, and
                        ' No starts each row at quantity 1.
                        fillAvailQty = MessageBox.Show(BusinessObjects.Resources.Resources.FillAllAvailability, BusinessObjects.Common.CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes
                    End If
                    ' Each builder reads the current selection again. The focused-row check above
                    ' does not guarantee that a selection exists.
                    Select Case dt
                        Case DocumentType.MTInvoiceDoc
                            CreateNewMTInvoiceDoc(fillAvailQty)
                        Case DocumentType.MTInvoiceRetailDoc
                            CreateNewMTInvoiceRetailDoc(fillAvailQty)
                        Case DocumentType.MTMoveDoc
                            CreateNewMTMoveDoc(fillAvailQty)
                        Case DocumentType.MTExpenseDoc
                            CreateNewMTExpenseDoc(fillAvailQty)
                        Case DocumentType.MTRevaluationDoc
                            CreateNewMTRevaluationDoc()
                        Case DocumentType.MTVATCorrectionDoc
                            CreateNewMTVATCorrectionDoc()
                    End Select
                End If
            Catch ex As Exception
                ' ASExceptions thrown by the builders, such as a storage mismatch or mixed expense
                ' methods, arrive here and go to the shared handler.
                Settings.ErrorHandler(ex)
            End Try
        End Sub

        Private Sub CreateNewMTInvoiceDoc(FillAvailQty As Boolean)
            If CurrentViewPanel IsNot Nothing Then

                Dim EnvFeePayer As Boolean = False

                ' The invoice starts empty. Rows and the optional lot list are filled below from
                ' the selection, or from the focused row when nothing is selected.
                Dim Doc As New MTInvoiceGE(BOS)
                Dim RowID As Integer = 0
                With Doc
                    If Not CurrentViewPanel.GetSelectedAny Then
                        Dim Avail As MTAvailabilityDataProvider.DataRow = CurrentViewPanel.FocusedRow
                        If Avail IsNot Nothing Then
                            If ShowByDifferentParties Then
                                ' The lot row and the specification row get the same RowID, which
                                ' is how GetCurrentPartiesListRow's GridRow ties the lot to its
                                ' row.
                                .MTExpDocSelectedPartiesList.Add(GetCurrentPartiesListRow(Avail, FillAvailQty, RowID))
                            End If
                            .MTList.Add(GetCurrentMTListRow(Doc, Avail, FillAvailQty, DocumentType.MTInvoiceDoc, RowID, EnvFeePayer))
                            RowID += 1
                        End If
                    Else
                        ' The selected rows are added in selection order, and each one gets the
                        ' next RowID.
                        For Each Avail As MTAvailabilityDataProvider.DataRow In CurrentViewPanel.GetSelectedRows(Of MTAvailabilityDataProvider.DataRow)()
                            If ShowByDifferentParties Then
                                .MTExpDocSelectedPartiesList.Add(GetCurrentPartiesListRow(Avail, FillAvailQty, RowID))
                            End If
                            .MTList.Add(GetCurrentMTListRow(Doc, Avail, FillAvailQty, DocumentType.MTInvoiceDoc, RowID, EnvFeePayer))
                            RowID += 1
                        Next
                    End If
                    ' MaxRowId is the next free row id, which equals the number of rows added.
                    .MaxRowId = RowID

                    Dim userVAT = BOS.Params.VAT
                    ' VAT is extracted from VAT-inclusive sums. With VAT 20, a total of 120 holds
                    ' 120 × 20 / 120 = 20. Rounding to 2 places applies to the total, not to each
                    ' row.
                    .SummVAT = RoundAs(.MTList.Sum(Function(row) row.Summa * userVAT / (100 + userVAT)), 2)

                    ' Summ is the rounded total of the per-row Summa values, each already rounded
                    ' to 2 places in GetCurrentMTListRow.
                    .Summ = RoundAs(.MTList.Sum(Function(row) row.Summa), 2)
                    ' Supplier details come from company parameters, not from any report row.
                    .SupplierBusinessAddress = BOS.Params.CompanyBusAddr
                    ' The settlement account is chosen by the document's currency; the retail
                    ' invoice uses BOS.NCC instead.
                    .SupplierSettlAcc = modDocumentWindow.GetDefaultSettlementAccount(.CurrCode)
                    .SupplierMngPost = BOS.Params.ManagerPost
                    .SupplierMngName = BOS.Params.ManagerName
                    .SupplierChiefAccPost = BOS.Params.ChiefAccountantPost
                    .SupplierChiefAccName = BOS.Params.ChiefAccountantName
                    ' Buyer, prepayment and VAT accounts all come from company defaults, so every
                    ' new invoice starts with the same posting accounts.
                    .BuyerSyntAcc = BOS.Params.SaleDbAccount
                    .PrePaymentSyntAcc = BOS.Params.GetDepositAcc
                    .VATSyntAcc = BOS.Params.CrVATAccount
                End With

                GetDocumentWindow(Doc).Show(False)
            End If
        End Sub

        Private Sub CreateNewMTInvoiceRetailDoc(FillAvailQty As Boolean)
            If CurrentViewPanel IsNot Nothing Then

                Dim EnvFeePayer As Boolean = False

                Dim Doc As New MTInvoiceRetailGE(BOS)
                Dim RowID As Integer = 0
                With Doc
                    ' This focused row is used only when nothing is selected. The loop below
                    ' declares its own Avail for selected rows.
                    Dim Avail As MTAvailabilityDataProvider.DataRow = CurrentViewPanel.FocusedRow
                    If Not CurrentViewPanel.GetSelectedAny Then
                        If Avail IsNot Nothing Then
                            If ShowByDifferentParties Then
                                .MTExpDocSelectedPartiesList.Add(GetCurrentPartiesListRow(Avail, FillAvailQty, RowID))
                            End If
                            ' The trailing True makes GetCurrentMTListRow price by list "2"
                            ' instead of "1".
                            .MTList.Add(GetCurrentMTListRow(Doc, Avail, FillAvailQty, DocumentType.MTInvoiceRetailDoc, RowID, EnvFeePayer, True))
                            RowID += 1
                        End If
                    Else
                        For Each Avail In CurrentViewPanel.GetSelectedRows(Of MTAvailabilityDataProvider.DataRow)()
                            If ShowByDifferentParties Then
                                .MTExpDocSelectedPartiesList.Add(GetCurrentPartiesListRow(Avail, FillAvailQty, RowID))
                            End If
                            .MTList.Add(GetCurrentMTListRow(Doc, Avail, FillAvailQty, DocumentType.MTInvoiceRetailDoc, RowID, EnvFeePayer, True))
                            RowID += 1
                        Next
                    End If
                    .MaxRowId = RowID

                    ' Under the Georgia localization, VATIncluded is applied as a straight percentage
                    ' of the gross sum. The other branch extracts VAT from the rate, as in
                    ' CreateNewMTInvoiceDoc.
                    If SettingsHelper.Localization = Localizations.Georgia Then
                        'ՌՈՒՍԱՍՏԱՆ
                        .SummVAT = RoundAs(.MTList.Sum(Function(row) row.Summa * BOS.Params.VATIncluded / 100), 2)
                    Else
                        'ՀԱՅԱՍՏԱՆ
                        Dim userVAT = BOS.Params.VAT
                        .SummVAT = RoundAs(.MTList.Sum(Function(row) row.Summa * userVAT / (100 + userVAT)), 2)
                    End If

                    .Summ = RoundAs(.MTList.Sum(Function(row) row.Summa), 2)
                    ' Unlike the wholesale invoice, the settlement account is looked up for
                    ' BOS.NCC rather than for the document's currency.
                    .SupplierSettlAcc = modDocumentWindow.GetDefaultSettlementAccount(BOS.NCC)
                    .SupplierMngPost = BOS.Params.ManagerPost
                    .SupplierMngName = BOS.Params.ManagerName
                    .SupplierChiefAccPost = BOS.Params.ChiefAccountantPost
                    .SupplierChiefAccName = BOS.Params.ChiefAccountantName
                    ' The default buyer is per user. A blank code leaves every buyer field at its
                    ' initial value.
                    .BuyerCode = BOS.Params.DefaultBuyer(BOS.UserId)
                    ' Buyer details are filled only when the user has a default buyer.
                    If Not String.IsNullOrWhiteSpace(.BuyerCode) Then
                        ' The partner is loaded by code, and its address, account, tax code and
                        ' signatories are copied onto the invoice.
                        Dim BuyerInfo As New Partner(BOS, .BuyerCode, True)
                        .BuyerName = BuyerInfo.Caption
                        .BuyerLegalAddress = BuyerInfo.Address
                        .BuyerBusinessAddress = BuyerInfo.BusinessAddress
                        .BuyerSettlAcc = BuyerInfo.DefaultSettlementAccount
                        .BuyerTaxCode = BuyerInfo.TaxCode
                        .BuyerMngPost = BuyerInfo.ManagerPost
                        .BuyerMngName = BuyerInfo.ManagerFIO
                        .BuyerChiefAccPost = BuyerInfo.ChiefaccPost
                        .BuyerChiefAccName = BuyerInfo.ChiefaccFIO
                    End If
                    ' The VAT account is set whether or not a buyer was found.
                    .VATSyntAcc = BOS.Params.CrVATAccount
                End With
                GetDocumentWindow(Doc).Show(False)
            End If
        End Sub

        Private Sub CreateNewMTMoveDoc(FillAvailQty As Boolean)
            If CurrentViewPanel IsNot Nothing Then
                Dim Doc As New MTMoveGE(BOS)
                Dim RowID As Integer = 0
                Dim PartyRow As MTEngine.PartyRow
                Dim MTMoveSpecRow As MTMove.MTMoveSpecificationRow = Nothing
                With Doc
                    ' This holds the last lot sum. Without lots it is never assigned, so every
                    ' move row gets Summa 0.
                    Dim movingSumm As Decimal = 0
                    If Not CurrentViewPanel.GetSelectedAny Then
                        Dim Avail As MTAvailabilityDataProvider.DataRow = CurrentViewPanel.FocusedRow
                        If Avail IsNot Nothing Then
                            If ShowByDifferentParties Then
                                ' The lot row and the move row share RowID, which links them
                                ' through GridRow.
                                PartyRow = GetCurrentPartiesListRow(Avail, FillAvailQty, RowID)
                                movingSumm = PartyRow.ExpSumma
                                .MTExpDocSelectedPartiesList.Add(PartyRow)
                            End If
                            MTMoveSpecRow = GetCurrentMTMoveListRow(Doc, Avail, FillAvailQty, RowID)
                            ' With lots, the move row's Summa is PartyRow.ExpSumma, which follows
                            ' FillAvailQty: the full lot sum or one unit's cost; without lots it stays 0.
                            MTMoveSpecRow.Summa = movingSumm
                            .MTList.Add(MTMoveSpecRow)
                            ' With a single row, the source storage is that row's storage.
                            .StorageExpense = Avail.Storage
                            RowID += 1
                        End If
                    Else
                        ' These are the selected rows, checked below for a single storage before
                        ' anything is built.
                        Dim ls = CurrentViewPanel.GetSelectedRows(Of MTAvailabilityDataProvider.DataRow)
                        ' A move has one source storage, taken from the last row. Selected rows
                        ' from different storages are rejected before any row is added.
                        If ls.Select(Function(row) row.Storage).Distinct.Count > 1 Then
                            Throw New ASException(BusinessObjects.Resources.Resources.RowsMustHaveSameStorage)
                        End If
                        For Each Avail As MTAvailabilityDataProvider.DataRow In ls
                            If ShowByDifferentParties Then
                                PartyRow = GetCurrentPartiesListRow(Avail, FillAvailQty, RowID)
                                movingSumm = PartyRow.ExpSumma
                                .MTExpDocSelectedPartiesList.Add(PartyRow)
                            End If
                            MTMoveSpecRow = GetCurrentMTMoveListRow(Doc, Avail, FillAvailQty, RowID)
                            MTMoveSpecRow.Summa = movingSumm
                            .MTList.Add(MTMoveSpecRow)
                            ' Every row has the same storage after the check above, so overwriting
                            ' on each pass leaves that storage in place.
                            .StorageExpense = Avail.Storage
                            RowID += 1
                        Next
                    End If
                    ' The address and responsible person are filled from the source storage only
                    ' when it is found in the cache.
                    Dim stRow = BOS.Cache.Storages.GetStorageByCode(.StorageExpense, True)
                    If stRow IsNot Nothing Then
                        .ShippingAddressStart = stRow.Address
                        .SubmittPerson = stRow.Response
                    End If

                    ' MaxRowId equals the number of rows added, which is also the next free RowID.
                    .MaxRowId = RowID
                    ' The chief field takes the company's chief accountant name.
                    .Chief = BOS.Params.ChiefAccountantName
                End With
                GetDocumentWindow(Doc).Show(False)
            End If
        End Sub

        Private Sub CreateNewMTExpenseDoc(FillAvailQty As Boolean)
            If CurrentViewPanel IsNot Nothing Then
                Dim Doc As New MTExpense(BOS)
                Dim RowID As Integer = 0
                Dim PartyRow As MTEngine.PartyRow
                Dim MTExpenseSpecRow As MTExpense.MTExpenseSpecificationRow = Nothing
                With Doc
                    ' As in the move path, this stays 0 without lots, so expense rows then start
                    ' with Summa 0.
                    Dim expenseSumm As Decimal = 0
                    If Not CurrentViewPanel.GetSelectedAny Then
                        Dim Avail As MTAvailabilityDataProvider.DataRow = CurrentViewPanel.FocusedRow
                        If Avail IsNot Nothing Then
                            If ShowByDifferentParties Then
                                ' Lot row and expense row share RowID, as the GridRow link
                                ' requires.
                                PartyRow = GetCurrentPartiesListRow(Avail, FillAvailQty, RowID)
                                expenseSumm = PartyRow.ExpSumma
                                .MTExpDocSelectedPartiesList.Add(PartyRow)
                            End If
                            MTExpenseSpecRow = GetCurrentMTExpenseListRow(Doc, Avail, FillAvailQty, RowID)
                            ' The expense row takes ExpSumma, which follows FillAvailQty: the full
                            ' lot sum or one unit's cost. Without lots it stays 0.
                            MTExpenseSpecRow.Summa = expenseSumm
                            .MTList.Add(MTExpenseSpecRow)
                            .Storage = Avail.Storage
                            RowID += 1
                        End If
                    Else
                        ' All selected rows must share one storage before any expense row is
                        ' built.
                        Dim ls = CurrentViewPanel.GetSelectedRows(Of MTAvailabilityDataProvider.DataRow)
                        ' An expense has one storage, taken from the last row. Selected rows from
                        ' different storages are rejected before any row is added.
                        If ls.Select(Function(row) row.Storage).Distinct.Count > 1 Then
                            Throw New ASException(BusinessObjects.Resources.Resources.RowsMustHaveSameStorage)
                        End If
                        For Each Avail As MTAvailabilityDataProvider.DataRow In ls
                            If ShowByDifferentParties Then
                                PartyRow = GetCurrentPartiesListRow(Avail, FillAvailQty, RowID)
                                expenseSumm = PartyRow.ExpSumma
                                .MTExpDocSelectedPartiesList.Add(PartyRow)
                            End If
                            MTExpenseSpecRow = GetCurrentMTExpenseListRow(Doc, Avail, FillAvailQty, RowID)
                            MTExpenseSpecRow.Summa = expenseSumm
                            .MTList.Add(MTExpenseSpecRow)
                            ' Every row's storage is the same after the check, so the last
                            ' assignment equals the first.
                            .Storage = Avail.Storage
                            RowID += 1
                        Next
                    End If
                    ' The next free RowID, equal to the number of rows added.
                    .MaxRowId = RowID
                End With
                GetDocumentWindow(Doc).Show(False)
            End If
        End Sub

        Private Function GetCurrentMTListRow(Doc As MTInvoiceRetail, CurrentRow As MTAvailabilityDataProvider.DataRow, FillAvailQty As Boolean,
                                             DocumentType As DocumentType, RowID As Integer, EnvFeePayer As Boolean, Optional Retail As Boolean = False) As MTInvoiceRetail.MTInvoiceSpecificationRow
            ' A new specification row bound to Doc, plus a material record loaded by MTID for
            ' code, name, unit, VAT and accounts.
            Dim NewRow As New MTInvoiceRetail.MTInvoiceSpecificationRow(Doc)
            Dim MT As New Material(BOS, CurrentRow.MTID, False, True)
            With NewRow
                .RowID = RowID
                ' Every row built here is a material item.
                .ItemType = GoodsItemType.Material
                .Storage = CurrentRow.Storage
                .ItemID = CurrentRow.MTID
                ' Code, name and unit come from the material record, not from the report row.
                .ItemCode = MT.MTCode
                .ItemName = MT.Caption
                .MTID = CurrentRow.MTID
                ' MTCode comes from the report row, while ItemCode comes from the material record.
                ' Both normally hold the same code.
                .MTCode = CurrentRow.MTCode
                .ExpenseMethod = MT.ExpenseMethod
                If ShowByDifferentParties Then
                    ' With lots the row is marked as party-selected, matching the lot rows the
                    ' callers add; otherwise lots are chosen automatically.
                    .PartyMethod = Core.Resources.PartySelected
                Else
                    .PartyMethod = Core.Resources.AutoSelection
                End If
                ' Without filling, each row's quantity starts at 1.
                .Quantity = If(FillAvailQty, CurrentRow.Quantity, 1)
                .UnitFraction = MT.UnitFraction
                ' Unit fraction, unit name and VAT rate all come from the material record.
                .UnitBrief = MT.UnitBrief
                .VAT = MT.VAT
                ' Price list "2" is used for retail and "1" otherwise. These are the same codes
                ' BeforeLoadData tests for the retail and sale columns. For example, price 12.50 ×
                ' quantity 3 gives Summa 37.50.
                .Price = BOS.CS.GetPriceByDate(.MTID, AsOfDate, If(Retail, "2", "1"), Nothing)
                .Summa = RoundAs(.Price * .Quantity, 2)
                ' InitPrice keeps the looked-up price, so the document has the starting price even
                ' after the price is edited.
                .InitPrice = .Price

                ' Accounts set on the material take precedence, and blank ones fall back to the
                ' company defaults. Retail invoices use the retail income account.
                If String.IsNullOrWhiteSpace(MT.MTSaleExpenseAcc) Then
                    .ExpenseSyntAcc = BOS.Params.MTSaleExpenseAcc
                Else
                    .ExpenseSyntAcc = MT.MTSaleExpenseAcc
                End If
                ' Only the income account depends on the document type; the expense account uses
                ' the same rule for both invoice kinds.
                If DocumentType = DocumentType.MTInvoiceRetailDoc Then
                    If String.IsNullOrWhiteSpace(MT.MTRetailSaleIncomeAcc) Then
                        .IncomeSyntAcc = BOS.Params.MTRetailSaleIncomeAcc
                    Else
                        .IncomeSyntAcc = MT.MTRetailSaleIncomeAcc
                    End If
                Else
                    If String.IsNullOrWhiteSpace(MT.MTSaleIncomeAcc) Then
                        .IncomeSyntAcc = BOS.Params.MTSaleIncomeAcc
                    Else
                        .IncomeSyntAcc = MT.MTSaleIncomeAcc
                    End If
                End If
            End With
            Return NewRow
        End Function

        Private Function GetCurrentMTMoveListRow(Doc As MTMove, CurrentRow As MTAvailabilityDataProvider.DataRow, FillAvailQty As Boolean, RowID As Integer) As MTMove.MTMoveSpecificationRow
            ' Move rows carry no price. The caller sets Summa from the lot sum afterwards.
            Dim NewRow As New MTMove.MTMoveSpecificationRow(Doc)
            Dim MT As New Material(BOS, CurrentRow.MTID, False, True)
            With NewRow
                .RowID = RowID
                .MTCode = MT.MTCode
                .MTName = MT.Caption
                .MTID = CurrentRow.MTID
                .ExpenseMethod = MT.ExpenseMethod
                If ShowByDifferentParties Then
                    ' Party method follows ShowByDifferentParties, as in the invoice rows.
                    .PartyMethod = Core.Resources.PartySelected
                Else
                    .PartyMethod = Core.Resources.AutoSelection
                End If
                .Quantity = If(FillAvailQty, CurrentRow.Quantity, 1)
                .UnitFraction = MT.UnitFraction
                .UnitBrief = MT.UnitBrief
                ' The income account is the material's own synthetic account, with no fallback to
                ' a company default.
                .IncomeSyntAcc = MT.SyntAcc
            End With
            Return NewRow
        End Function

        Private Function GetCurrentMTExpenseListRow(Doc As MTExpense, CurrentRow As MTAvailabilityDataProvider.DataRow, FillAvailQty As Boolean, RowID As Integer) As MTExpense.MTExpenseSpecificationRow
            ' Expense rows carry no account and no Summa here. The caller sets Summa from the lot
            ' sum afterwards.
            Dim NewRow As New MTExpense.MTExpenseSpecificationRow(Doc)
            Dim MT As New Material(BOS, CurrentRow.MTID, False, True)
            With NewRow
                .RowId = RowID
                .MTCode = MT.MTCode
                .MTName = MT.Caption
                .MTID = CurrentRow.MTID
                .ExpenseMethod = MT.ExpenseMethod
                If ShowByDifferentParties Then
                    .PartyMethod = Core.Resources.PartySelected
                Else
                    .PartyMethod = Core.Resources.AutoSelection
                End If
                ' The same fill rule as the other builders: full quantity or 1.
                .Quantity = If(FillAvailQty, CurrentRow.Quantity, 1)
                .UnitFraction = MT.UnitFraction
                .UnitBrief = MT.UnitBrief

            End With
            Return NewRow
        End Function

        ''' <summary>
        ''' GridRow is set to the RowID of the specification row built from the same report row,
        ''' which links the lot to that row. Callers must pass the same RowID to both builders.
        ''' </summary>
        Private Function GetCurrentPartiesListRow(CurrentRow As MTAvailabilityDataProvider.DataRow, FillAvailQty As Boolean, RowID As Integer) As MTEngine.PartyRow
            Dim NewRow As New MTEngine.PartyRow
            With NewRow
                ' Base and Row are the lot keys taken from the report row.
                .Base = CurrentRow.PartyBase
                .Row = CurrentRow.PartyRow
                .GridRow = RowID
                If CurrentRow.IncomeDate.HasValue Then
                    .IncomeDate = CurrentRow.IncomeDate.Value
                Else
                    .IncomeDate = Nothing
                End If
                .MTID = CurrentRow.MTID
                ' Qty always holds the full lot quantity. Only ExpQty follows the fill choice.
                .Qty = CurrentRow.Quantity
                ' Rows with zero or negative quantity get ExpQty 0; other rows get the full
                ' quantity or one unit.
                If CurrentRow.Quantity > 0 Then
                    ' For example, quantity 5 gives ExpQty 5 when filling and 1 otherwise, while
                    ' quantity -2 gives 0 either way.
                    .ExpQty = If(FillAvailQty, CurrentRow.Quantity, 1)
                Else
                    .ExpQty = 0
                End If
                .Summa = CurrentRow.CostSumma
                .Cost = CurrentRow.Cost
                ' This is the full lot sum when filling, else one unit's cost. Cost 10 and
                ' CostSumma 50 for five units give 50 or 10.
                .ExpSumma = If(FillAvailQty, .Summa, .Cost)
                ' The lot's account comes from the report row's MTAccCode.
                .SyntAcc = CurrentRow.MTAccCode
            End With
            Return NewRow
        End Function

#End Region

#Region "MTAvailShowDialog"

        ''' <summary>
        ''' This is the parameters dialog; a new one is created for each ShowDialog call.
        ''' </summary>
        Private Class MTAvailShowDialog
            Inherits DataViewParametersDialogWindow

            ''' <summary>
            ''' The view whose parameters this dialog reads in Prepare and writes in ApplyParams.
            ''' </summary>
            Dim _dataView As MTAvailabilityDataView
            ''' <summary>
            ''' Kept without events, because only the checkbox handler changes its read-only state.
            ''' </summary>
            Dim DD_AccCode As DropDownControl
            ''' <summary>
            ''' Kept without events; the price-kind handler sets its read-only, required and code
            ''' state.
            ''' </summary>
            Dim DD_CurCode As DropDownControl
            ''' <summary>
            ''' WithEvents lets the Handles clauses below attach to the controls as soon as Prepare
            ''' assigns them.
            ''' </summary>
            Dim WithEvents DD_SubTotalType As DropDownControl
            Dim WithEvents CE_ShowByDiffAcc As CheckEditExt
            Dim WithEvents CK_SHowByDiffParties As CheckEditExt
            Dim WithEvents DD_PriceListType As MultiSelectDropDownControl
            Dim WithEvents DD_MinQtys As DropDownControl

            Public Sub New(DataView As MTAvailabilityDataView)
                ' The base dialog receives the view, so its value store can be tied to the view's
                ' parameters.
                MyBase.New(DataView, Nothing)
                _dataView = DataView
            End Sub

            ''' <summary>
            ''' Controls are created and filled in a set order because several change handlers write
            ''' to other controls. A handler that fires before its target exists fails, and a later
            ''' assignment can undo an earlier one.
            ''' </summary>
            Public Overrides Sub Prepare(useParamValues As Boolean, isRefreshMode As Boolean)
                Dim isRevalMode = _dataView._isShowForReval

                MyBase.Caption = _dataView.InnerCaption
                ' For example, "MTAvailabilityByParties" becomes "MTAvailabilityByPartiesReval" in
                ' revaluation mode.
                MyBase.Name = _dataView.Name + If(isRevalMode, "Reval", "")
                MyBase.HelpId = _dataView.HelpID
                Dim Main As DevExpress.Xpf.LayoutControl.LayoutGroup = MyBase.AddHorizontalLayoutGroup

                ' Refresh mode hides the store-values button.
                If Not isRefreshMode Then
                    MyBase.AddStoreValuesButton(Main)
                End If
                Dim AsOfDateControl = MyBase.AddDateControl(Main, "AsOfDate", Core.Resources.DateWord)
                ' Without parameter values, the date resets to the environment's current date
                ' rather than the last one used.
                AsOfDateControl.EditValue = If(useParamValues, _dataView.AsOfDate, Settings.HostingEnvironment.CurrentDate)
                MyBase.AddSpecialDateButton(Main, AsOfDateControl, Nothing)

                Dim Tabs As DevExpress.Xpf.Core.DXTabControl = Nothing
                Dim GeneralTabItem As DevExpress.Xpf.LayoutControl.LayoutGroup = Nothing
                ' In by-databases mode no tab control is built and GeneralTabItem stays Nothing.
                ' The Add* calls below then receive Nothing as their container.
                If Not _dataView._isFromDatabasesDataView Then
                    Tabs = MyBase.AddTabControl(Nothing)
                    GeneralTabItem = MyBase.AddTabedGroup(Tabs, Core.Resources.General)
                End If
                ' The control name "Storage" is also the key ApplyParams reads. Without parameter
                ' values every drop-down starts blank.
                Dim DD_StorageCode = MyBase.AddDropDownControl(GeneralTabItem, "Storage", Core.Resources.Storage, New QuataVik.Accountant.WPFClient.Directories.StoragesDataView())
                DD_StorageCode.Code = If(useParamValues, _dataView.Storage, String.Empty)
                Dim DD_GroupCode = MyBase.AddDropDownControl(GeneralTabItem, "MaterialGroup", Core.Resources.Group, New QuataVik.Accountant.WPFClient.Directories.MTGroupDataView())
                DD_GroupCode.Code = If(useParamValues, _dataView.MaterialGroup, String.Empty)
                Dim MTCodeControl = MyBase.AddDropDownControl(GeneralTabItem, "MaterialCode", BusinessObjects.Resources.Resources.MaterialValue, New QuataVik.Accountant.WPFClient.Directories.MaterialsDataView(), False, False, Not useParamValues, True, 12)
                MTCodeControl.Code = If(useParamValues, _dataView.MaterialCode, String.Empty)
                MyBase.AddLine(GeneralTabItem)
                ' The control name matches the parameter name here, unlike the lot checkbox below.
                CE_ShowByDiffAcc = MyBase.AddBooleanControl(GeneralTabItem, "ShowByDifferentAcc", BusinessObjects.Resources.Resources.ByDiffAcc, Not isRevalMode)
                ' The account list includes partner-identified accounts only when the company
                ' parameter allows them.
                DD_AccCode = MyBase.AddDropDownControl(GeneralTabItem, "AccountCode", Core.Resources.Account, New QuataVik.Accountant.WPFClient.Directories.ChartOfAccountsListDataView(StdCOAType:=If(BOS.Params.ShowPartIdentAccounts, ChartOfAccountsPartnerIdentType.All, ChartOfAccountsPartnerIdentType.AllExceptPartnerIdent)))
                DD_AccCode.Code = If(useParamValues, _dataView.AccountCode, String.Empty)
                ' Read-only until the ShowByDifferentAcc checkbox is checked; the code is kept and
                ' applied even while read-only.
                DD_AccCode.IsReadOnly = True
                ' This must stay after DD_AccCode is created, because the checkbox's change
                ' handler writes DD_AccCode.IsReadOnly.
                CE_ShowByDiffAcc.IsChecked = If(useParamValues, _dataView.ShowByDifferentAcc, False)
                MyBase.AddLine(GeneralTabItem)
                ' This control is named "ShowByDiffParties", which ApplyParams maps back to
                ' ShowByDifferentParties.
                CK_SHowByDiffParties = MyBase.AddBooleanControl(GeneralTabItem, "ShowByDiffParties", Core.Resources.ByDiffParties, Not isRevalMode)

                MyBase.AddLine(GeneralTabItem)
                DD_MinQtys = MyBase.AddDropDownControl(GeneralTabItem, "MinQtys", Core.Resources.MinQtys, New QuataVik.Accountant.WPFClient.DirectoriesInner.AvailabilityMinQtysDataView, False, False, Not isRevalMode)
                ' A code that validates fires DD_ShowMinQtys_EditValueChanged, which unchecks
                ' CK_SHowByDiffParties. Minimum quantities and the lot breakdown exclude each
                ' other in both directions.
                DD_MinQtys.Code = If(useParamValues, _dataView.MinQtys, String.Empty)

                DD_PriceListType = MyBase.AddMultiSelectDropDownControl(GeneralTabItem, "PriceListType", BusinessObjects.Resources.Resources.MatRepShowPrices, New QuataVik.Accountant.WPFClient.DirectoriesInner.PriceListTypesDataView(False))
                ' The currency drop-down starts read-only. The price-kind handler unlocks it only
                ' for kind "3".
                DD_CurCode = MyBase.AddDropDownControl(GeneralTabItem, "CurrCode", Core.Resources.Currency, New QuataVik.Core.UI.Directories.CurrencyDataView(True), False, False)
                DD_CurCode.Code = If(useParamValues, _dataView.CurrCode, String.Empty)
                DD_CurCode.IsReadOnly = True
                ' The VAT checkbox is created and set in one expression. Its name matches the
                ' parameter key.
                CType(MyBase.AddBooleanControl(GeneralTabItem, "ShowVATSumma", BusinessObjects.Resources.Resources.ShowVATSumma, Not isRevalMode), DevExpress.Xpf.Editors.CheckEdit).IsChecked = If(useParamValues, _dataView.ShowVATSumma, False)
                ' This is set after the currency code is restored. When the value changes, the
                ' handler makes DD_CurCode editable and required only if "3" is selected, and
                ' clears it otherwise.
                DD_PriceListType.SelectedString = If(useParamValues, _dataView.PriceListType, String.Empty)
                ' This is restored after DD_MinQtys is filled, so a saved lot-breakdown choice
                ' wins. Checking it clears the minimum-quantity code set above.
                CK_SHowByDiffParties.IsChecked = If(useParamValues, _dataView.ShowByDifferentParties, False)
                MyBase.AddLine(GeneralTabItem)
                ' Created after the account checkbox exists, because its handler writes that
                ' checkbox.
                DD_SubTotalType = MyBase.AddDropDownControl(GeneralTabItem, "SubTotalType", Core.Resources.ShowSubTotals, New QuataVik.Accountant.WPFClient.DirectoriesInner.MTSubTotalsTypesDataView(False))
                ' This is set last among the handled controls. Choosing "4" forces
                ' CE_ShowByDiffAcc on, overriding the value restored above.
                DD_SubTotalType.Code = If(useParamValues, _dataView.SubTotalType, String.Empty)

                ' The Additional group starts collapsed, with a fixed width of 650.
                Dim additionalGroup As DevExpress.Xpf.LayoutControl.LayoutGroup = MyBase.AddVerticalLayoutGroup(GeneralTabItem, DevExpress.Xpf.LayoutControl.LayoutGroupView.Tabs, Core.Resources.Additional)
                additionalGroup.Orientation = System.Windows.Controls.Orientation.Vertical
                additionalGroup.HorizontalAlignment = HorizontalAlignment.Left
                additionalGroup.Width = 650
                additionalGroup.IsCollapsible = True
                additionalGroup.IsCollapsed = True
                Dim DD_MTCodeCaptionOption = MyBase.AddDropDownControl(additionalGroup, "MTCodeCaption", BusinessObjects.Resources.Resources.ShowMTCodeCaption, New QuataVik.Accountant.WPFClient.DirectoriesInner.MTCodeAndCaptionReviewOptionDataView, True, False)
                ' The "1" defaults match the constructor's AddParameter defaults, so an unused
                ' dialog keeps the view's starting layout.
                DD_MTCodeCaptionOption.Code = If(useParamValues, _dataView.MTCodeCaptionOption, "1")
                Dim DD_MTGroupCodeCaptionOption = MyBase.AddDropDownControl(additionalGroup, "MTGroupCodeCaption", BusinessObjects.Resources.Resources.ShowMTGroupCodeCaption, New QuataVik.Accountant.WPFClient.DirectoriesInner.CodeAndCaptionReviewOptionDataView, True, False)
                DD_MTGroupCodeCaptionOption.Code = If(useParamValues, _dataView.MTGroupCodeCaptionOption, "1")
                Dim DD_StorageCodeCaptionOption = MyBase.AddDropDownControl(additionalGroup, "StorageCodeCaption", BusinessObjects.Resources.Resources.ShowStorageCodeCaption, New QuataVik.Accountant.WPFClient.DirectoriesInner.CodeAndCaptionReviewOptionDataView, True, False)
                DD_StorageCodeCaptionOption.Code = If(useParamValues, _dataView.StorageCodeCaptionOption, "1")
                ' This checkbox passes True where the others pass Not isRevalMode, so it is
                ' unaffected by revaluation mode.
                CType(MyBase.AddBooleanControl(additionalGroup, "ShowAlsoBadRows", BusinessObjects.Resources.Resources.ShowAlsoBadRows, True), DevExpress.Xpf.Editors.CheckEdit).IsChecked = If(useParamValues, _dataView.ShowAlsoBadRows, False)
                ' Tabs is Nothing in by-databases mode, so the databases check must stay on this
                ' call.
                If Not isRefreshMode AndAlso Not _dataView._isFromDatabasesDataView Then
                    ' The column-selection tab is added only outside refresh mode and only when
                    ' the tab control exists.
                    MyBase.AddColumnsSelectionTab(Tabs, GeneralTabItem, GeneralTabItem)
                End If
            End Sub


            ''' <summary>
            ''' The keys read here are the control names given in Prepare. Several differ from the
            ''' parameter names (ShowByDiffParties, MTCodeCaption, MTGroupCodeCaption,
            ''' StorageCodeCaption), so renaming either side breaks the mapping.
            ''' </summary>
            Public Overrides Sub ApplyParams(useParamValues As Boolean, isRefreshMode As Boolean)
                ' The base runs first, before the typed values are copied to the view.
                MyBase.ApplyParams(useParamValues, isRefreshMode)
                With _dataView
                    ' Each value is read by control name and converted. A control missing under
                    ' its name makes that conversion fail.
                    .AsOfDate = CDate(Value("AsOfDate"))
                    .Storage = CStr(Value("Storage"))
                    .MaterialGroup = CStr(Value("MaterialGroup"))
                    .MaterialCode = CStr(Value("MaterialCode"))
                    .AccountCode = CStr(Value("AccountCode"))
                    .PriceListType = CStr(Value("PriceListType"))
                    .CurrCode = CStr(Value("CurrCode"))
                    .ShowByDifferentAcc = CBool(Value("ShowByDifferentAcc"))
                    .ShowByDifferentParties = CBool(Value("ShowByDiffParties"))
                    .ShowVATSumma = CBool(Value("ShowVATSumma"))
                    .MinQtys = CStr(Value("MinQtys"))
                    .SubTotalType = CStr(Value("SubTotalType"))
                    .MTGroupCodeCaptionOption = CStr(Value("MTGroupCodeCaption"))
                    .MTCodeCaptionOption = CStr(Value("MTCodeCaption"))
                    .StorageCodeCaptionOption = CStr(Value("StorageCodeCaption"))
                    .ShowAlsoBadRows = CBool(Value("ShowAlsoBadRows"))
                End With
            End Sub

            Private Sub CE_ShowByDiffAcc_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles CE_ShowByDiffAcc.EditValueChanged
                Try
                    ' Unchecking only locks the account code and does not clear it, so ApplyParams
                    ' still copies any code already entered.
                    DD_AccCode.IsReadOnly = Not CE_ShowByDiffAcc.IsChecked
                Catch ex As Exception
                    Settings.ErrorHandler(ex)
                End Try
            End Sub

            Private Sub CK_SHowByDiffParties_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles CK_SHowByDiffParties.EditValueChanged
                Try
                    If CK_SHowByDiffParties.IsChecked Then
                        ' Setting the code to blank fires the min-quantity handler, which does
                        ' nothing for a blank code, so the two handlers do not loop.
                        DD_MinQtys.Code = ""
                    End If
                Catch ex As Exception
                    Settings.ErrorHandler(ex)
                End Try
            End Sub

            ''' <summary>
            ''' Only a code that validates unchecks the lot breakdown.
            ''' </summary>
            Private Sub DD_ShowMinQtys_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_MinQtys.EditValueChanged
                Try
                    ' Checking DoValidate means an unknown or invalid code leaves the lot
                    ' breakdown as it was.
                    If Not String.IsNullOrWhiteSpace(DD_MinQtys.Code) AndAlso DD_MinQtys.DoValidate Then
                        CK_SHowByDiffParties.IsChecked = False
                    End If
                Catch ex As Exception
                    Settings.ErrorHandler(ex)
                End Try
            End Sub

            ''' <summary>
            ''' The currency is editable and required only when price kind "3" is selected;
            ''' otherwise it is cleared.
            ''' </summary>
            Private Sub DD_PriceListType_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_PriceListType.EditValueChanged
                Try 'Վաճառքի գծով իրական գին
                    Dim isRealPrice As Boolean = DD_PriceListType.SelectedString.Contains("3")
                    DD_CurCode.IsReadOnly = Not isRealPrice
                    DD_CurCode.IsRequired = isRealPrice
                    If Not isRealPrice Then
                        ' Clearing here means a currency chosen earlier is dropped as soon as kind
                        ' "3" is deselected.
                        DD_CurCode.Code = ""
                    End If
                Catch ex As Exception
                    Settings.ErrorHandler(ex)
                End Try
            End Sub

            Private Sub DD_SubTotalType_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_SubTotalType.EditValueChanged
                Try
                    ' In BeforeLoadData, "4" groups by MTAccCode. That column is visible only with
                    ' ShowByDifferentAcc, so the checkbox is forced on.
                    If DD_SubTotalType.Code = "4" Then
                        CE_ShowByDiffAcc.IsChecked = True
                    End If
                Catch ex As Exception
                    Settings.ErrorHandler(ex)
                End Try
            End Sub
        End Class

#End Region

    End Class

End Namespace
