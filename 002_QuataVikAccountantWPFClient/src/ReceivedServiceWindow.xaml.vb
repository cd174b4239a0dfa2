' Provides the editing window for a bought-services document: a header with date, number,
' currency, exchange rate, supplier and accounts, a grid of service rows, a VAT total and a
' transactions tab. ConstructUI builds the controls once, and OnNew, OnEdit or OnView then fill
' them from Doc through LoadDataToControls; on save, FillDocument copies them back and AfterStore
' advances the number series. Change handlers keep the rate, VAT fields, grid headers and account
' lists in step with one another. They also push date, currency, rate and analytic codes into the
' shared DocParams object that the entries control reads.
Imports System.Windows
Imports QuataVik.Core

Public Class ReceivedServiceWindow
    Inherits POEntriesDocumentWindow(Of QuataVik.Accountant.BusinessObjects.ReceivedService)

    ''' <summary>
    ''' Document number editor; its magic button proposes the next number from the parameter series.
    ''' </summary>
    Private WithEvents BE_DocNum As QuataVik.Core.UI.ButtonEditExt

    Private WithEvents DC_Date As QuataVik.Core.UI.DateEditControl

    Private WithEvents DD_CurrCode As QuataVik.Core.UI.DropDownControl

    Private WithEvents DD_CurrExChngRate As QuataVik.Core.UI.ExchangeRateControl

    Private WithEvents DD_PartnerCode As QuataVik.Core.UI.DropDownControl

    ''' <summary>
    ''' The supplier account and prepayment account drop-downs always share one data view instance,
    ''' rebuilt by BindPartnerSyntAccDataView whenever the currency or supplier changes.
    ''' </summary>
    Private DD_PartnerSyntAcc As QuataVik.Core.UI.DropDownControl
    Private DD_PrePaymentSyntAcc As QuataVik.Core.UI.DropDownControl

    ''' <summary>
    ''' The analytic drop-downs are created only when Doc.ParamAnalyticsCount allows it, so every
    ''' access to them sits behind the same count check.
    ''' </summary>
    Private WithEvents DD_AnalyticGroup1 As QuataVik.Core.UI.DropDownControl

    Private WithEvents DD_AnalyticGroup2 As QuataVik.Core.UI.DropDownControl

    Private TE_InvoiceNumber As QuataVik.Core.UI.TextEditExt
    Private DC_InvoiceDate As QuataVik.Core.UI.DateEditControl
    Private CB_Comment As QuataVik.Core.UI.ComboBoxEditExt

    Private WithEvents DD_ReceivedType As QuataVik.Core.UI.DropDownControl

    Private WithEvents DD_VATType As QuataVik.Core.UI.DropDownControl

    Private WithEvents CEC_IncludeVATInExpense As QuataVik.Core.UI.CheckEditExt

    Private WithEvents ReceivedServiceGrid As QuataVik.Core.UI.DocumentGridControl
    Private WithEvents ReceivedServiceTableView As DevExpress.Xpf.Grid.TableView
    ''' <summary>
    ''' Working copy of the specification rows bound to the grid; FillDocument copies its rows back
    ''' into Doc.ReceivedServiceList, so edits reach the document only on save.
    ''' </summary>
    Private ReceivedServicesList As System.ComponentModel.BindingList(Of QuataVik.Accountant.BusinessObjects.ReceivedService.ReceivedServiceSpecificationRow)
    Private ServCodeCol As QuataVik.Core.UI.DocumentGridColumn
    Private QuantityCol As QuataVik.Core.UI.DocumentGridColumn
    Private PriceCol As QuataVik.Core.UI.DocumentGridColumn
    Private SummaCol As QuataVik.Core.UI.DocumentGridColumn
    Private VATCol As QuataVik.Core.UI.DocumentGridColumn

    Private WithEvents CE_SummVAT As QuataVik.Core.UI.PopupCalcEditExt

    Private WithEvents GLE_Entries As EntriesControl

    ''' <summary>
    ''' Pattern parameters shared with the entries control; the date, currency, rate and analytic
    ''' handlers update it as the header changes.
    ''' </summary>
    Private DocParams As QuataVik.Accountant.BusinessObjects.PatternParams

    Private WithEvents BarButtonCreateBasedOnDoc As DevExpress.Xpf.Bars.BarButtonItem

    Private WithEvents BarButtonJumpTo As DevExpress.Xpf.Bars.BarButtonItem

    ''' <summary>
    ''' True while controls are being filled from code; DD_CurrCodeValueChanged reads it to stay
    ''' silent when an exchange-rate lookup fails during loading.
    ''' </summary>
    Private IsProcessingLoadDataToControls As Boolean = False

    ''' <summary>
    ''' When set and the document has a BaseISN, AfterStore refreshes the base document's row in the
    ''' list panel instead of this document's row.
    ''' </summary>
    Public Property IsCreateFromReceivedTaxInvoiceDoc As Boolean = False

    Protected Overrides ReadOnly Property Caption As String
        Get
            Return QuataVik.Core.Resources.BoughtServices
        End Get
    End Property

    Public Overrides ReadOnly Property HelpID As String
        Get
            Return "Accounting_Documents_BoughtServices"
        End Get
    End Property

    ''' <summary>
    ''' Builds the whole layout once; the mode methods only fill or lock these controls afterwards.
    ''' </summary>
    Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()
        ' The ribbon items come first because BarButtonJumpTo must exist before the next lines
        ' disable it for a document not yet stored.
        AddItemsToRibbon()

        If Not Doc.StoredInDb Then
            BarButtonJumpTo.IsEnabled = False
        End If

        Dim partnersSyntAccDataView As QuataVik.Accountant.WPFClient.Directories.ChartOfAccountsListDataView
        ' The same data view object is passed to both the supplier account and prepayment account
        ' drop-downs below.
        partnersSyntAccDataView = New QuataVik.Accountant.WPFClient.Directories.ChartOfAccountsListDataView(, , 6)
        Dim grd As DevExpress.Xpf.LayoutControl.LayoutGroup = AddLayoutGroup()

        DC_Date = AddDateControl(grd, QuataVik.Core.Resources.DateWord, True)
        DC_Date.Margin = New System.Windows.Thickness(0.0, 0.0, 10.0, 0.0)
        ' The number length is limited to CommonConst.gLenDocNum, the same length AfterStore
        ' passes to NextDocNum when advancing the series.
        BE_DocNum = AddButtonEditControl(grd, QuataVik.Core.Resources.DocNumber, True, CommonConst.gLenDocNum, 1)
        BE_DocNum.AllowMagicButton = True
        BE_DocNum.MagicToolTip = QuataVik.Core.Resources.DocNextNumbers
        Dim _tabControl As DevExpress.Xpf.Core.DXTabControl = AddTabControl()

        Dim grdGeneral As DevExpress.Xpf.LayoutControl.LayoutGroup = AddTabedGroup(_tabControl, QuataVik.Core.Resources.General)

        DD_CurrCode = AddDropDownControl(grdGeneral, QuataVik.Core.Resources.Curr, True, New QuataVik.Core.UI.Directories.CurrencyDataView(True, False))
        DD_CurrExChngRate = AddExchangeRateControl(grdGeneral, QuataVik.Core.Resources.ExchangeRate, True)
        DD_PartnerCode = AddDropDownControl(grdGeneral, QuataVik.Core.Resources.Supplier, False, New QuataVik.Accountant.WPFClient.Directories.PartnersDataView(, True), True)

        DD_PartnerSyntAcc = AddDropDownControl(grdGeneral, QuataVik.Accountant.BusinessObjects.Resources.Resources.MatakararAccount, , partnersSyntAccDataView)
        DD_PrePaymentSyntAcc = AddDropDownControl(grdGeneral, QuataVik.Accountant.BusinessObjects.Resources.Resources.GivedPrePayment, , partnersSyntAccDataView)
        ' Any nonzero analytic count adds the first group, and only a count of exactly 2 adds the
        ' second.
        If Doc.ParamAnalyticsCount Then
            DD_AnalyticGroup1 = AddDropDownControl(grdGeneral, QuataVik.Accountant.BusinessObjects.Resources.Resources.AnalyticGroup1, , New Directories.AnalyticGroup1ListDataView())
            If Doc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2 = AddDropDownControl(grdGeneral, QuataVik.Accountant.BusinessObjects.Resources.Resources.AnalyticGroup2, , New Directories.AnalyticGroup2ListDataView())
            End If
        End If

        Dim invoiceGroup As DevExpress.Xpf.LayoutControl.LayoutGroup = AddLayoutGroup(grdGeneral)
        TE_InvoiceNumber = AddStringControl(invoiceGroup, QuataVik.Accountant.BusinessObjects.Resources.Resources.InvoiceNumber, , 20)
        DC_InvoiceDate = AddDateControl(invoiceGroup, QuataVik.Core.Resources.DateShort, , )

        ' The comment box offers the captions cached under "STDCOMM" as suggestions, with free
        ' text up to 255 characters.
        CB_Comment = AddComboBoxControl(grdGeneral, QuataVik.Core.Resources.Comment, 255, , (From row In Main.BOS.Cache.CodeCaptionCache("STDCOMM").GetList Select row.Caption))

        Dim grdItemList As DevExpress.Xpf.LayoutControl.LayoutGroup = AddTabedGroup(_tabControl, QuataVik.Core.Resources.ItemList)

        Dim mTIncomeTypesDataView As New QuataVik.Accountant.WPFClient.DirectoriesInner.MTIncomeTypesDataView(QuataVik.Accountant.WPFClient.ReceivedTypeCaption.ServiceIncomType, False)
        DD_ReceivedType = AddDropDownControl(grdItemList, QuataVik.Accountant.BusinessObjects.Resources.Resources.ServiceIncomType, True, mTIncomeTypesDataView)
        DD_VATType = AddDropDownControl(grdItemList, QuataVik.Core.Resources.AAH, True, New QuataVik.Accountant.WPFClient.DirectoriesInner.VATTypesDataView)
        CEC_IncludeVATInExpense = AddBooleanControl(grdItemList, QuataVik.Accountant.BusinessObjects.Resources.Resources.IncludeVATInExpense)

        ' The grid is required, so at least one service row must be present; rows can be moved up
        ' and down through the MovingRow handlers.
        ReceivedServiceGrid = AddGrid(grdItemList, QuataVik.Core.Resources.Services, , , False)
        With ReceivedServiceGrid
            .IsRequired = True
            .AllowMoveUp = True
            .AllowMoveDown = True
            ReceivedServiceTableView = .View
            ServCodeCol = .AddDropDownColumn("ServCode", QuataVik.Core.Resources.Code, New QuataVik.Accountant.WPFClient.Directories.ServicesDataView(), True)
            ServCodeCol.Width = 100
            .AddStringColumn("ServName", QuataVik.Core.Resources.Name, 200, True).Width = 225
            ' The unit column is forced editable, while its value is also overwritten whenever a
            ' service code is chosen.
            .AddStringColumn("UnitBrief", QuataVik.Core.Resources.Unit, 6, True).AllowEditing = DevExpress.Utils.DefaultBoolean.True
            QuantityCol = .AddNumberColumn("Quantity", QuataVik.Core.Resources.Quantity)
            PriceCol = .AddNumberColumn("Price", QuataVik.Core.Resources.Price)
            ' The sum column keeps two decimals, matching the rounding used when quantity or price
            ' change.
            SummaCol = .AddNumberColumn("Summa", QuataVik.Core.Resources.Summa, , 2, , True)
            VATCol = .AddBooleanColumn("VAT", QuataVik.Core.Resources.OptionsVAT)
            VATCol.Width = 45

            ' A new instance is created so the grid's account column does not share the data view
            ' that the header drop-downs hold.
            partnersSyntAccDataView = New QuataVik.Accountant.WPFClient.Directories.ChartOfAccountsListDataView(, , 6)
            .AddDropDownColumn("SyntAcc", QuataVik.Core.Resources.Account, partnersSyntAccDataView)
        End With

        ReceivedServicesList = New System.ComponentModel.BindingList(Of QuataVik.Accountant.BusinessObjects.ReceivedService.ReceivedServiceSpecificationRow)

        CE_SummVAT = AddNumericControl(grdItemList, QuataVik.Core.Resources.SummaVAT)

        ' Default VAT type depends on localization: "1" for Armenia, "2" otherwise; both codes
        ' count as VAT-bearing in the handlers below.
        If QuataVik.Core.SettingsHelper.Localization = Core.Localizations.Armenia Then
            DD_VATType.Code = "1"
        Else
            DD_VATType.Code = "2"
        End If

        Dim grdEntries As DevExpress.Xpf.LayoutControl.LayoutGroup = AddTabedGroup(_tabControl, QuataVik.Accountant.BusinessObjects.Resources.Resources.Transactions, "Tab_Transactions")

        GLE_Entries = AddEntriesControl(grdEntries)

        ' Starts with the current date and BOS.NCC as the currency; the same object is given to
        ' the entries control so later handler updates reach it.
        DocParams = New QuataVik.Accountant.BusinessObjects.PatternParams(QuataVik.Core.UI.Settings.HostingEnvironment.CurrentDate, BOS.NCC)
        GLE_Entries.DocParams = DocParams

        MinWidth = QuataVik.Core.UI.SizeCalculator.Width(620)
        MinHeight = QuataVik.Core.UI.SizeCalculator.Height(250)

        ' The document type name is the key under which the window's size and layout settings are
        ' saved and restored.
        RegistryKey = QuataVik.Accountant.BusinessObjects.DocumentType.ReceivedServiceDoc.ToString()

        ' 700 by 370 is the default size when no saved settings exist.
        RestoreSettings(700, 370)
    End Sub

    ''' <summary>
    ''' Prepares a new document: empty entries, controls from Doc, then defaults for values the
    ''' document does not already carry.
    ''' </summary>
    Protected Overrides Sub OnNew()
        MyBase.OnNew()

        GLE_Entries.EntriesRows = New System.ComponentModel.BindingList(Of QuataVik.Accountant.BusinessObjects.EntriesEngine.EntriesRow)

        LoadDataToControls()
        ' An empty BaseISN means the document is not built from another one, so today's date
        ' replaces whatever LoadDataToControls put there.
        If Doc.BaseISN = Guid.Empty Then
            DC_Date.EditValue = QuataVik.Core.UI.Settings.HostingEnvironment.CurrentDate
        End If
        SetNextDocumentNumber()
        ' Defaults for invoice date and accounts apply only when Doc arrived with no service rows;
        ' a document pre-filled with rows keeps its own values.
        If ReceivedServicesList.Count = 0 Then
            If Doc.BaseISN = Guid.Empty Then
                DC_InvoiceDate.EditValue = QuataVik.Core.UI.Settings.HostingEnvironment.CurrentDate
            End If

            ' Account defaults come from parameters and are applied only when set, so a blank
            ' parameter never clears the drop-down.
            Dim partnerSyntAccount As String = Main.BOS.Params.CreditForServAcc
            If Not String.IsNullOrWhiteSpace(partnerSyntAccount) Then
                DD_PartnerSyntAcc.Code = partnerSyntAccount
            End If
            Dim prePaymentSyntAccount As String = Main.BOS.Params.DepositServAcc
            If Not String.IsNullOrWhiteSpace(prePaymentSyntAccount) Then
                DD_PrePaymentSyntAcc.Code = prePaymentSyntAccount
            End If
        End If
        ' For a document dated today the exchange rate is fetched again, with the loading flag
        ' raised so a failed lookup shows no error dialog.
        If Doc.DocDate = QuataVik.Core.UI.Settings.HostingEnvironment.CurrentDate Then
            IsProcessingLoadDataToControls = True
            DD_CurrCodeValueChanged()
            IsProcessingLoadDataToControls = False
        End If
    End Sub

    ''' <summary>
    ''' Starts the next document after a save while keeping header choices such as currency,
    ''' supplier and accounts on screen, since LoadDataToControls is not called.
    ''' </summary>
    Protected Overrides Sub OnNewAfterSave()
        ' The fresh document is in place before the base call runs, so the base works with the new
        ' instance.
        Doc = New QuataVik.Accountant.BusinessObjects.ReceivedService(BOS)
        MyBase.OnNewAfterSave()

        SetNextDocumentNumber()
        ReceivedServicesList.Clear()
        CE_SummVAT.EditValue = 0D

        ' The rate is editable only for a currency other than BOS.NCC, the same rule the currency
        ' handler applies.
        DD_CurrExChngRate.IsReadOnly = (DD_CurrCode.Code = BOS.NCC)

        GLE_Entries.EntriesRows = New System.ComponentModel.BindingList(Of QuataVik.Accountant.BusinessObjects.EntriesEngine.EntriesRow)
        ' Clearing the pattern code stops the next document from starting with the previous
        ' document's transaction pattern.
        GLE_Entries.cmbPatterns.Code = ""

        ' A new unsaved document has nothing to locate in the journal; AfterStore enables the
        ' button again.
        BarButtonJumpTo.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Edit mode loads the document, puts focus on the number field and records the visit in
    ''' history.
    ''' </summary>
    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()

        LoadDataToControls()

        SetFocusOnActivation = BE_DocNum

        WriteInHistory()
    End Sub

    ''' <summary>
    ''' View mode loads the document and then locks every editor, including the grid and entries.
    ''' </summary>
    Protected Overrides Sub OnView()
        MyBase.OnView()

        LoadDataToControls()

        BE_DocNum.IsReadOnly = True
        DC_Date.IsReadOnly = True
        DD_CurrCode.IsReadOnly = True
        DD_CurrExChngRate.IsReadOnly = True
        DD_PartnerCode.IsReadOnly = True
        DD_PartnerSyntAcc.IsReadOnly = True
        DD_PrePaymentSyntAcc.IsReadOnly = True
        ' The analytic controls exist only under these conditions, so the same checks guard them
        ' here to avoid touching a control that was never created.
        If Doc.ParamAnalyticsCount Then
            DD_AnalyticGroup1.IsReadOnly = True
            If Doc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2.IsReadOnly = True
            End If
        End If
        TE_InvoiceNumber.IsReadOnly = True
        DC_InvoiceDate.IsReadOnly = True
        CB_Comment.IsReadOnly = True
        DD_ReceivedType.IsReadOnly = True
        DD_VATType.IsReadOnly = True
        CEC_IncludeVATInExpense.IsReadOnly = True
        ReceivedServiceGrid.IsReadOnly = True
        CE_SummVAT.IsReadOnly = True
        GLE_Entries.IsReadOnly = True
    End Sub

    ''' <summary>
    ''' Copies every document field into its control while the loading flag is raised, and rebuilds
    ''' the grid list and entries list from the document.
    ''' </summary>
    Private Sub LoadDataToControls()
        IsProcessingLoadDataToControls = True

        With Doc
            BE_DocNum.EditValue = .DocNum
            DC_Date.EditValue = .DocDate
            DD_CurrCode.Code = .CurrCode
            DD_CurrExChngRate.Rate = Doc.CurrExChngRate
            DD_CurrExChngRate.Base = Doc.CurrExChngBase
            DD_PartnerCode.Code = Doc.PartnerCode
            DD_PartnerSyntAcc.Code = Doc.PartnerSyntAcc
            DD_PrePaymentSyntAcc.Code = Doc.PrePaymentSyntAcc
            If Doc.ParamAnalyticsCount Then
                DD_AnalyticGroup1.Code = Doc.AnalyticGroup1
                If Doc.ParamAnalyticsCount = 2 Then
                    DD_AnalyticGroup2.Code = Doc.AnalyticGroup2
                End If
            End If
            TE_InvoiceNumber.EditValue = .InvoiceNumber
            DC_InvoiceDate.EditValue = .InvoiceDate
            CB_Comment.EditValue = .Comment
            DD_ReceivedType.Code = Doc.ReceivedType
            DD_VATType.Code = Doc.VATType
            CEC_IncludeVATInExpense.IsChecked = Doc.IncludeVATInExpense

            ' The grid list is cleared and refilled so that rows from an earlier load are not left
            ' behind; the row objects themselves are the document's own, added as they are.
            ReceivedServicesList.Clear()

            For Each f As QuataVik.Accountant.BusinessObjects.ReceivedService.ReceivedServiceSpecificationRow In Doc.ReceivedServiceList
                ReceivedServicesList.Add(f)
            Next

            ' The source is assigned again after the refill so the grid is bound to this list.
            ReceivedServiceGrid.ItemsSource = ReceivedServicesList

            CE_SummVAT.EditValue = Doc.SummVAT

            Dim entriesList As New System.Collections.Generic.List(Of QuataVik.Accountant.BusinessObjects.EntriesEngine.EntriesRow)

            ' Each stored entry passes through Clone(Doc) before it reaches the control, unlike
            ' the specification rows above.
            For Each en As QuataVik.Accountant.BusinessObjects.EntriesEngine.EntriesRow In Doc.GetStoredEntriesList
                entriesList.Add(en.Clone(Doc))
            Next
            GLE_Entries.EntriesRows = entriesList
        End With

        IsProcessingLoadDataToControls = False
    End Sub

#Region "Top Part"

    ''' <summary>
    ''' A date that fails validation or is cleared changes nothing; a valid date refreshes the
    ''' exchange rate for the currency and becomes DocParams.ParamDate.
    ''' </summary>
    Private Sub DC_Date_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DC_Date.EditValueChanged
        If Not DC_Date.DoValidate() Then
            Return
        End If

        If DC_Date.EditValue.HasValue Then
            DD_CurrCodeValueChanged()
            DocParams.ParamDate = DC_Date.EditValue.Value
        Else
            Return
        End If
    End Sub

    ''' <summary>
    ''' An empty, invalid or BOS.NCC currency locks the rate at 1 per 1 and shows the plain price
    ''' and sum headers; any other currency unlocks the rate, switches to the foreign-currency
    ''' headers and fetches that day's rate.
    ''' </summary>
    Private Sub DD_CurrCode_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_CurrCode.EditValueChanged
        If String.IsNullOrWhiteSpace(DD_CurrCode.Code) OrElse DD_CurrCode.Code = BOS.NCC OrElse Not DD_CurrCode.DoValidate Then
            DD_CurrExChngRate.IsReadOnly = True
            PriceCol.Header = QuataVik.Core.Resources.Price
            SummaCol.Header = QuataVik.Core.Resources.Summa
            DD_CurrExChngRate.Rate = 1
            DD_CurrExChngRate.Base = 1
        Else
            DD_CurrExChngRate.IsReadOnly = False
            PriceCol.Header = QuataVik.Core.Resources.FCPrice
            SummaCol.Header = QuataVik.Core.Resources.FCSumma

            DD_CurrCodeValueChanged()
        End If

        DD_CurrExChngRate.DoValidate()

        ' The account lists depend on the currency, so they are rebuilt and the current selections
        ' revalidated.
        BindPartnerSyntAccDataView()

        ' When the code is blank or invalid, ParamCURCode falls back to BOS.NCC, so the entries
        ' control always receives a currency code.
        DocParams.ParamCURCode = If(String.IsNullOrWhiteSpace(CType(DD_CurrCode.InnerCodeEdit.EditValue, String)) OrElse Not DD_CurrCode.DoValidate, BOS.NCC, CType(DD_CurrCode.InnerCodeEdit.EditValue, String))
    End Sub

    ''' <summary>
    ''' Fetches the rate and unit for the selected currency on the document date, but only when the
    ''' currency is foreign, both fields validate and the rate is editable.
    ''' </summary>
    Private Sub DD_CurrCodeValueChanged()
        If Not String.IsNullOrWhiteSpace(DD_CurrCode.Code) AndAlso DD_CurrCode.Code <> BOS.NCC AndAlso DC_Date.DoValidate AndAlso
            DD_CurrCode.DoValidate AndAlso Not DD_CurrExChngRate.IsReadOnly Then

            Try
                Dim rate As Decimal
                Dim unit As Decimal
                ' The rate and unit come back through the two ByRef arguments; for example a rate
                ' of 480 with a unit of 100 shows as 480 per 100 in the control.
                BOS.CS.GetExchangeRates(DD_CurrCode.Code, DC_Date.EditValue.Value, rate, unit)

                DD_CurrExChngRate.Rate = rate
                DD_CurrExChngRate.Base = unit
            Catch ex As Exception
                ' During loading a failed lookup is swallowed and the stored rate stays; at any
                ' other time the error is reported.
                If Not IsProcessingLoadDataToControls Then
                    QuataVik.Core.UI.Settings.ErrorHandler(ex)
                End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The magic button writes the proposed number and selects it so the user can type over it.
    ''' </summary>
    Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
        SetNextDocumentNumber()
        BE_DocNum.SelectAll()
    End Sub

    ''' <summary>
    ''' Proposes the next number from the parameter series; AfterStore advances the series only when
    ''' the saved number equals this proposal.
    ''' </summary>
    Private Sub SetNextDocumentNumber()
        BE_DocNum.EditValue = Main.BOS.Params.ReceivedSerNum
    End Sub

    ''' <summary>
    ''' Choosing a supplier adjusts the VAT type while it is editable: VAT payers move off codes "3"
    ''' and "4" to "2", and other suppliers move to "3" unless already on "3" or "4".
    ''' </summary>
    Private Sub DD_PartnerCode_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_PartnerCode.EditValueChanged
        If Not DD_VATType.IsReadOnly AndAlso Not String.IsNullOrWhiteSpace(DD_PartnerCode.Code) Then
            Dim partnersCacheRow As QuataVik.Accountant.BusinessObjects.Directories.PartnersCacheRow
            ' A supplier missing from the cache leaves the VAT type untouched.
            partnersCacheRow = Main.BOS.Cache.Partners.GetPartnerByCode(DD_PartnerCode.Code, True)
            If partnersCacheRow IsNot Nothing Then
                If partnersCacheRow.VATPayer Then
                    If DD_VATType.Code.Inlist("3", "4") Then
                        DD_VATType.Code = "2"
                    End If
                Else
                    If Not DD_VATType.Code.Inlist("3", "4") Then
                        DD_VATType.Code = "3"
                    End If
                End If
            End If
        End If

        BindPartnerSyntAccDataView()
    End Sub

    ''' <summary>
    ''' Rebuilds the shared account view with the document currency; the third argument is 6 when no
    ''' supplier is chosen and 0 when one is.
    ''' </summary>
    Private Sub BindPartnerSyntAccDataView()
        If String.IsNullOrWhiteSpace(DD_PartnerCode.Code) Then
            DD_PartnerSyntAcc.DataView = New QuataVik.Accountant.WPFClient.Directories.ChartOfAccountsListDataView(, , 6, , DD_CurrCode.Code)
        Else
            DD_PartnerSyntAcc.DataView = New QuataVik.Accountant.WPFClient.Directories.ChartOfAccountsListDataView(, , 0, , DD_CurrCode.Code)
        End If
        ' Both drop-downs keep pointing at the same view object after each rebuild.
        DD_PrePaymentSyntAcc.DataView = DD_PartnerSyntAcc.DataView

        ' Revalidation flags an account code that the rebuilt view no longer accepts.
        DD_PartnerSyntAcc.DoValidate()
        DD_PrePaymentSyntAcc.DoValidate()
    End Sub

#End Region

#Region "Item List"

    ''' <summary>
    ''' Only received type "1" uses VAT: the VAT type becomes required and editable, with the
    ''' localization default filled in when empty; any other type clears and locks it.
    ''' </summary>
    Private Sub DD_ReceivedType_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_ReceivedType.EditValueChanged
        If DD_ReceivedType.Code = "1" Then
            DD_VATType.IsRequired = True
            DD_VATType.IsReadOnly = False
            If String.IsNullOrWhiteSpace(DD_VATType.Code) Then
                If QuataVik.Core.SettingsHelper.Localization = Core.Localizations.Armenia Then
                    DD_VATType.Code = "1"
                Else
                    DD_VATType.Code = "2"
                End If
            End If
        Else
            DD_VATType.IsRequired = False
            DD_VATType.IsReadOnly = True
            DD_VATType.Code = ""
        End If
        DD_VATType.DoValidate()
    End Sub

    ''' <summary>
    ''' Codes "1" and "2" enable the VAT total, the per-row VAT column and the include-in-expense
    ''' option; any other code, including blank, hides and locks them.
    ''' </summary>
    Private Sub DD_VATType_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_VATType.EditValueChanged
        Dim vatTypeIsVat As Boolean = DD_VATType.Code.Inlist("1", "2")

        CE_SummVAT.IsReadOnly = Not vatTypeIsVat
        ReceivedServiceGrid.Grid.Columns("VAT").Visible = vatTypeIsVat
        ReceivedServiceGrid.Grid.Columns("VAT").ShowInColumnChooser = vatTypeIsVat

        ' The total is recalculated before validation so the check sees the amount that matches
        ' the new type.
        CalcSummVAT()
        CE_SummVAT.DoValidate()

        ' The option is cleared before it is locked, so a non-VAT document never saves it as
        ' checked.
        If Not vatTypeIsVat Then
            CEC_IncludeVATInExpense.IsChecked = False
        End If

        CEC_IncludeVATInExpense.IsReadOnly = Not vatTypeIsVat
    End Sub

    ''' <summary>
    ''' Sums VAT over rows with a nonzero sum and the VAT flag, each amount computed by
    ''' CalcVATAmountByType with 2 decimals; because each row is rounded first, the total can differ
    ''' slightly from the VAT on the combined sum.
    ''' </summary>
    Private Sub CalcSummVAT()
        If DD_VATType.Code.Inlist("1", "2") Then
            Dim summVat As Decimal = 0
            For Each srr As QuataVik.Accountant.BusinessObjects.ReceivedService.ReceivedServiceSpecificationRow In ReceivedServicesList
                If srr.Summa <> 0 AndAlso srr.VAT Then
                    summVat = summVat + BOS.CS.CalcVATAmountByType(srr.Summa, DD_VATType.Code, 2)
                End If
            Next
            CE_SummVAT.EditValue = summVat
        Else
            CE_SummVAT.EditValue = 0D
        End If
    End Sub

    Private Sub ReceivedServiceGrid_AddingRow(sender As Object, e As QuataVik.Core.UI.DocumentGridAddingRowEventArgs) Handles ReceivedServiceGrid.AddingRow
        ' A new row starts with its VAT flag on only when the current VAT type is "1" or "2", and
        ' rowNumber tells the grid where it was appended.
        ReceivedServicesList.Add(New QuataVik.Accountant.BusinessObjects.ReceivedService.ReceivedServiceSpecificationRow(Doc) With {.VAT = DD_VATType.Code.Inlist("1", "2")})
        e.rowNumber = ReceivedServicesList.Count - 1
    End Sub

    ''' <summary>
    ''' The copy is a new row owned by Doc, filled through the source row's Clone and appended at
    ''' the end of the list rather than next to the source.
    ''' </summary>
    Private Sub ReceivedServiceGrid_DublicatingRow(sender As Object, e As QuataVik.Core.UI.DocumentGridDublicatingRowEventArgs) Handles ReceivedServiceGrid.DublicatingRow
        Dim drr As QuataVik.Accountant.BusinessObjects.ReceivedService.ReceivedServiceSpecificationRow = CType(ReceivedServiceGrid.Grid.GetRow(e.rowHandle), QuataVik.Accountant.BusinessObjects.ReceivedService.ReceivedServiceSpecificationRow)

        ' No row under the handle means there is nothing to copy.
        If drr Is Nothing Then
            Exit Sub
        End If
        Dim srr As New QuataVik.Accountant.BusinessObjects.ReceivedService.ReceivedServiceSpecificationRow(Doc)
        drr.Clone(srr)
        ReceivedServicesList.Add(srr)
        e.newRowNumber = ReceivedServicesList.Count - 1

        CalcSummVAT()
    End Sub

    ''' <summary>
    ''' Deleting a row changes the rows summed, so the VAT total is recalculated.
    ''' </summary>
    Private Sub ReceivedServiceGrid_DeletedRow(sender As Object) Handles ReceivedServiceGrid.DeletedRow
        CalcSummVAT()
    End Sub

    Private Sub ReceivedServiceGrid_MovingRowUp(sender As Object, e As QuataVik.Core.UI.DocumentGridMovingRowUpOrDownEventArgs) Handles ReceivedServiceGrid.MovingRowUp
        ' Row handles are turned into list indexes, and the move is made only while the grid shows
        ' every row. With a filter or grouping active, the counts differ and the move is skipped
        ' rather than reordering the wrong items.
        If ReceivedServiceTableView.Grid.VisibleRowCount = ReceivedServicesList.Count Then
            Dim item = CType(ReceivedServiceGrid.Grid.GetRow(e.rowHandle), QuataVik.Accountant.BusinessObjects.ReceivedService.ReceivedServiceSpecificationRow)
            If item IsNot Nothing Then
                Dim listIndex As Integer = ReceivedServiceGrid.Grid.GetListIndexByRowHandle(e.rowHandle)
                ' The row above supplies the target index: with four rows, moving handle 2 up
                ' removes index 2 and inserts at 1, so the two rows swap places.
                Dim targetIndex As Integer = ReceivedServiceGrid.Grid.GetListIndexByRowHandle(e.rowHandle - 1)
                ReceivedServicesList.RemoveAt(listIndex)
                ReceivedServicesList.Insert(targetIndex, item)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirror of the upward move, with the same guard on the visible row count.
    ''' </summary>
    Private Sub ReceivedServiceGrid_MovingRowDown(sender As Object, e As QuataVik.Core.UI.DocumentGridMovingRowUpOrDownEventArgs) Handles ReceivedServiceGrid.MovingRowDown
        If ReceivedServiceTableView.Grid.VisibleRowCount = ReceivedServicesList.Count Then
            Dim item = CType(ReceivedServiceGrid.Grid.GetRow(e.rowHandle), QuataVik.Accountant.BusinessObjects.ReceivedService.ReceivedServiceSpecificationRow)
            If item IsNot Nothing Then
                Dim listIndex As Integer = ReceivedServiceGrid.Grid.GetListIndexByRowHandle(e.rowHandle)
                ' With four rows, moving handle 1 down removes index 1 so the next row shifts to
                ' 1, and inserting at 2 puts the moved row just after it.
                Dim targetIndex As Integer = ReceivedServiceGrid.Grid.GetListIndexByRowHandle(e.rowHandle + 1)
                ReceivedServicesList.RemoveAt(listIndex)
                ReceivedServicesList.Insert(targetIndex, item)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keeps each row consistent after a cell edit: a service code fills the row's service details,
    ''' while quantity, price and sum recalculate one another; every path that changes amounts or
    ''' VAT flags recalculates the VAT total.
    ''' </summary>
    Private Sub ReceivedServiceTableView_CellValueChanged(sender As Object, e As DevExpress.Xpf.Grid.CellValueChangedEventArgs) Handles ReceivedServiceTableView.CellValueChanged
        Dim drr As QuataVik.Accountant.BusinessObjects.ReceivedService.ReceivedServiceSpecificationRow = CType(ReceivedServiceGrid.Grid.GetRow(e.RowHandle), QuataVik.Accountant.BusinessObjects.ReceivedService.ReceivedServiceSpecificationRow)

        If drr Is Nothing Then
            Exit Sub
        End If

        If e.Column Is ServCodeCol Then
            Try
                ' A cleared code blanks the service fields and sets ServID to -1 but keeps
                ' quantity, price, sum and the VAT flag.
                If e.Value Is Nothing Then
                    drr.ServID = -1
                    drr.ServName = ""
                    drr.UnitBrief = ""
                    drr.UnitFraction = False
                    drr.SyntAcc = ""
                Else
                    Dim newCode As String = e.Value.ToString
                    ' Service details, including the account and VAT flag, are read for the new
                    ' code; if loading fails, the catch resets the row and also sets quantity to 1
                    ' and price and sum to 0.
                    Dim serv As New QuataVik.Accountant.BusinessObjects.Service(BOS, newCode)
                    drr.ServID = serv.ServID
                    drr.ServName = serv.Caption
                    drr.UnitBrief = serv.UnitBrief
                    drr.UnitFraction = serv.UnitFraction
                    drr.SyntAcc = serv.SyntAcc
                    drr.VAT = serv.VAT
                End If
            Catch ex As Exception
                drr.ServName = ""
                drr.ServID = -1
                drr.UnitBrief = ""
                drr.UnitFraction = False
                drr.Quantity = 1.0
                drr.Summa = 0
                drr.Price = 0
                QuataVik.Core.UI.Settings.ErrorHandler(ex)
            End Try
            CalcSummVAT()

        ElseIf e.Column Is QuantityCol Then
            ' The new quantity comes from e.Value and the stored price from the row; quantity 3 at
            ' price 12.5 gives a sum of 37.50.
            drr.Summa = RoundAs(CType(e.Value, Decimal) * drr.Price, 2)
            CalcSummVAT()
        ElseIf e.Column Is PriceCol Then
            ' The new price comes from e.Value, multiplied by the row's quantity and rounded to 2
            ' decimals.
            drr.Summa = RoundAs(CType(e.Value, Decimal) * drr.Quantity, 2)
            CalcSummVAT()
        ElseIf e.Column Is SummaCol Then
            ' Editing the sum back-calculates the price to 4 decimals, so a sum of 100 over
            ' quantity 3 gives 33.3333; with zero quantity the price is left as it was to avoid
            ' dividing by zero.
            If drr.Quantity <> 0 Then
                drr.Price = RoundAs(CType(e.Value, Decimal) / drr.Quantity, 4)
            End If
            CalcSummVAT()
        ElseIf e.Column Is VATCol Then
            CalcSummVAT()
        End If
    End Sub
#End Region

#Region "Entries"
    ''' <summary>
    ''' Passes the rate per one unit to the entries parameters: rate 480 with base 100 gives a
    ''' ParamCourse of 4.8; an invalid rate leaves the previous value.
    ''' </summary>
    Private Sub DD_CurrExChngRate_EditValueChanged(sender As Object, isRateChanged As Boolean, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_CurrExChngRate.EditValueChanged
        If Not DD_CurrExChngRate.DoValidate Then
            Return
        End If

        DocParams.ParamCourse = DD_CurrExChngRate.Rate / DD_CurrExChngRate.Base
    End Sub

    ''' <summary>
    ''' Analytic codes flow straight into DocParams, where the entries control reads them.
    ''' </summary>
    Private Sub DD_AnalyticGroup1_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_AnalyticGroup1.EditValueChanged
        DocParams.ParamAnalyticGroup1 = DD_AnalyticGroup1.Code
    End Sub

    Private Sub DD_AnalyticGroup2_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_AnalyticGroup2.EditValueChanged
        DocParams.ParamAnalyticGroup2 = DD_AnalyticGroup2.Code
    End Sub
#End Region

#Region "Ribbon Settings"
    ''' <summary>
    ''' Adds the create-based-on button only for users who may work with payment orders or cash-out
    ''' orders; the jump-to button is always created, so other code can set its IsEnabled, but it is
    ''' shown only with access to the all-documents journal.
    ''' </summary>
    Private Sub AddItemsToRibbon()
        AddRibbonPageGroupActions()

        If (BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.PaymentOrder, True) OrElse
            BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.CashOutputOrder, True)) Then

            BarButtonCreateBasedOnDoc = New DevExpress.Xpf.Bars.BarButtonItem
            With BarButtonCreateBasedOnDoc
                .Content = QuataVik.Core.Resources.CreateBasedOnDoc
                ' The create-based-on command is also bound to Ctrl+Shift+Y.
                .KeyGesture = New Input.KeyGesture(Input.Key.Y, Input.ModifierKeys.Shift Or Input.ModifierKeys.Control)
                .Glyph = QuataVik.Core.UI.Settings.GetImage("doc_based_on_16.png")
                .LargeGlyph = QuataVik.Core.UI.Settings.GetImage("doc_based_on_32.png")
            End With
            BarManager.Items.Add(BarButtonCreateBasedOnDoc)
            RibbonPageGroupActions.ItemLinks.Add(BarButtonCreateBasedOnDoc.CreateLink)
            Ribbon.ToolbarItemLinks.Add(BarButtonCreateBasedOnDoc.CreateLink)
        End If

        BarButtonJumpTo = New DevExpress.Xpf.Bars.BarButtonItem
        If BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.AllDocumentsJournal, True) Then
            With BarButtonJumpTo
                .Content = QuataVik.Core.Resources.JumpTo
                .Glyph = QuataVik.Core.UI.Settings.GetImage("doc_JumpTo_16.png")
                .LargeGlyph = QuataVik.Core.UI.Settings.GetImage("doc_JumpTo_32.png")
            End With
            RibbonPageGroupActions.ItemLinks.Add(BarButtonJumpTo.CreateLink)
            Ribbon.ToolbarItemLinks.Add(BarButtonJumpTo.CreateLink)
        End If
    End Sub

#Region "CreateBasedOnDocumnetButton"

    ''' <summary>
    ''' The source document must be stored and unchanged first; the user is asked to save, No is the
    ''' default, and declining or a failed save stops the command.
    ''' </summary>
    Private Sub BarButtonCreateBasedOnDoc_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonCreateBasedOnDoc.ItemClick
        Try
            If Not Doc.StoredInDb OrElse IsChanged Then
                If QuataVik.Core.UI.MessageBox.Show(QuataVik.Core.Resources.ForActionMustSaveDoc, QuataVik.Accountant.BusinessObjects.Common.CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                    If Not SaveDocument(False) Then
                        Return
                    End If
                Else
                    Return
                End If
            End If

            Dim menu As New System.Windows.Controls.ContextMenu
            menu.FontFamily = New Windows.Media.FontFamily(QuataVik.Core.UI.Settings.GetFontFamily())
            menu.FontSize = QuataVik.Core.UI.Settings.GetFontSize()

            ' Offers only the payment order and cash-out document types from the document-type
            ' list, each menu item carrying its type in Tag for CreateNewDocuments.
            Dim dt As List(Of QuataVik.Accountant.BusinessObjects.DirectoriesInner.DocumentTypesRow) = Main.BOS.Data.GetDocumentTypesDataProviderInnerDir(False, "DOCUMENT").Execute(Nothing)

            For Each rowDT As QuataVik.Accountant.BusinessObjects.DirectoriesInner.DocumentTypesRow In dt
                Select Case rowDT.fType
                    Case Accountant.BusinessObjects.DocumentType.PayOrdDoc, Accountant.BusinessObjects.DocumentType.CashOutDoc
                        Dim mnu As New System.Windows.Controls.MenuItem
                        mnu.Header = rowDT.fComment
                        mnu.Tag = rowDT.fType
                        AddHandler mnu.Click, AddressOf CreateNewDocuments
                        menu.Items.Add(mnu)
                End Select
            Next
            menu.ToolTip = QuataVik.Core.Resources.NewDocuments
            ' The menu opens centred on this window rather than at the mouse position.
            menu.PlacementTarget = Me
            menu.Placement = System.Windows.Controls.Primitives.PlacementMode.Center
            menu.VerticalOffset = 0
            menu.HorizontalOffset = 0
            menu.IsOpen = True
        Catch ex As Exception
            QuataVik.Core.UI.Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the chosen type back from the menu item's Tag and opens the matching new document
    ''' built from this one, passing zero amounts and empty strings.
    ''' </summary>
    Private Sub CreateNewDocuments(sender As Object, e As RoutedEventArgs)
        Try
            Select Case CType(CType(sender, System.Windows.Controls.MenuItem).Tag, QuataVik.Accountant.BusinessObjects.DocumentType)
                Case Accountant.BusinessObjects.DocumentType.PayOrdDoc
                    modDocumentWindow.CreateNewPayOrdDocCommon(Doc, 0.0, 0.0, "")

                Case Accountant.BusinessObjects.DocumentType.CashOutDoc
                    modDocumentWindow.CreateNewCashOutDocCommon(Doc, "", 0.0, 0.0, "")
            End Select
        Catch ex As Exception
            QuataVik.Core.UI.Settings.ErrorHandler(ex)
        End Try
    End Sub

#End Region

#Region "JumpToButton"

    ''' <summary>
    ''' Opens the all-documents journal limited to this document's date on both ends and positioned
    ''' on its ISN.
    ''' </summary>
    Private Sub BarButtonJumpTo_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
        JumpToDocInJournal(Doc.ISN, QuataVik.Accountant.BusinessObjects.DocumentType.ReceivedServiceDoc, Doc.DocDate, Doc.DocDate, "ALLDOCUMENT")
    End Sub

#End Region

#End Region

#Region "Store"

    ''' <summary>
    ''' Copies every control back into Doc before storing; a cleared date is saved as Date.MinValue.
    ''' </summary>
    Protected Overrides Sub FillDocument(sr As Core.StoreRequest)
        With Doc
            .DocNum = BE_DocNum.Text
            If DC_Date.EditValue.HasValue Then
                .DocDate = DC_Date.EditValue.Value
            Else
                .DocDate = Date.MinValue
            End If
            .CurrCode = DD_CurrCode.Code
            .CurrExChngRate = DD_CurrExChngRate.Rate
            .CurrExChngBase = DD_CurrExChngRate.Base
            .PartnerCode = DD_PartnerCode.Code
            .PartnerSyntAcc = DD_PartnerSyntAcc.Code
            .PrePaymentSyntAcc = DD_PrePaymentSyntAcc.Code
            If Doc.ParamAnalyticsCount Then
                Doc.AnalyticGroup1 = DD_AnalyticGroup1.Code
                If Doc.ParamAnalyticsCount = 2 Then
                    Doc.AnalyticGroup2 = DD_AnalyticGroup2.Code
                End If
            End If
            .InvoiceNumber = TE_InvoiceNumber.Text
            .InvoiceDate = DC_InvoiceDate.EditValue
            .Comment = CB_Comment.Text
            .ReceivedType = DD_ReceivedType.Code
            .VATType = DD_VATType.Code
            .IncludeVATInExpense = CEC_IncludeVATInExpense.IsChecked
            ' The document's row list is emptied and refilled from the grid list, so deleted rows
            ' disappear and the grid order becomes the saved order.
            .ReceivedServiceList.Clear()
            For Each rsr As QuataVik.Accountant.BusinessObjects.ReceivedService.ReceivedServiceSpecificationRow In ReceivedServicesList
                .ReceivedServiceList.Add(rsr)
            Next

            .SummVAT = CE_SummVAT.Value

            ' Entries the user edited by hand replace the document's entry list; otherwise the
            ' store request is flagged to regenerate entries from the pattern.
            If GLE_Entries.EntriesState = EntriesStates.ManualEdited Then
                Doc.SetNewEntryList()
                For Each e As QuataVik.Accountant.BusinessObjects.EntriesEngine.EntriesRow In GLE_Entries.EntriesRows
                    Doc.AddNewEntry(e)
                Next
            Else
                sr.RegenerateEntries = True
            End If
        End With
    End Sub

    ''' <summary>
    ''' After a successful save, advances the number series, records history, refreshes the list
    ''' panel and enables jump-to.
    ''' </summary>
    Protected Overrides Sub AfterStore(sr As Core.StoreRequest, isNewDocument As Boolean)
        With Doc
            ' The series moves on only when the saved number equals the proposed one, so a
            ' hand-typed number leaves the series as it is.
            If Main.BOS.Params.ReceivedSerNum.Trim = .DocNum.Trim Then
                Main.BOS.Params.ReceivedSerNum = QuataVik.Core.StringExtension.NextDocNum(.DocNum, CommonConst.gLenDocNum)
            End If

            WriteInHistory()

            Dim dvp As QuataVik.Core.UI.DataViewPanel = QuataVik.Core.UI.Settings.HostingEnvironment.FindDataViewPanel(dvpID)
            If dvp IsNot Nothing Then
                ' When this document was created from a received tax invoice, the panel refreshes
                ' the base document's row instead of this one.
                If IsCreateFromReceivedTaxInvoiceDoc AndAlso .BaseISN <> Guid.Empty Then
                    dvp.Update(.BaseISN)
                Else
                    dvp.Update(.ISN)
                End If
            End If
        End With

        BarButtonJumpTo.IsEnabled = True
    End Sub

#End Region

#Region "Entries"

    Private Sub GLE_Entries_WriteToStatusBarForCurrentRow(sender As Object, msg As String) Handles GLE_Entries.WriteToStatusBarForCurrentRow
        StatusBarCurrentRow.Content = msg
    End Sub

    ''' <summary>
    ''' Regenerates entries without saving the document and shows the result only when regeneration
    ''' succeeded.
    ''' </summary>
    Private Sub GLE_Entries_AutoGenerateEntries(sender As Object) Handles GLE_Entries.AutoGenerateEntries
        If Me.RegenerateEntriesWithoutStore() Then
            RefreshEntriesControlFromDocument()
        End If
    End Sub

    ''' <summary>
    ''' Shows the document's stored entry list directly, without the per-row Clone(Doc) step that
    ''' LoadDataToControls applies.
    ''' </summary>
    Protected Overrides Sub RefreshEntriesControlFromDocument()
        Me.GLE_Entries.EntriesRows = Doc.GetStoredEntriesList
    End Sub

#End Region

    ''' <summary>
    ''' Maps document field names to the controls that edit them; any name not listed returns
    ''' Nothing.
    ''' </summary>
    Protected Overrides Function ControlByName(name As String) As Windows.Controls.Control
        Select Case name
            Case "Date"
                Return DC_Date
            Case "DocNum"
                Return BE_DocNum
            Case "SummVAT"
                Return CE_SummVAT
            Case "PartnerSyntAcc"
                Return DD_PartnerSyntAcc
            Case "ReceivedServiceList"
                Return ReceivedServiceGrid
            Case "EntriesEngine"
                Return GLE_Entries
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' A document that is unsaved, a draft or deleted is previewed with PartnerID set to -1.
    ''' </summary>
    Protected Overrides Sub onPrintPreview(ByVal template As QuataVik.Core.Directories.PrintTemplate, ByVal mode As QuataVik.Core.UI.PrintMode)
        If Not Doc.StoredInDb OrElse Doc.IsDraftOrDeleted Then
            Doc.PartnerID = -1
        End If

        PrintPreview(Doc, template, mode)
    End Sub

    Protected Overrides Function AllowPrint() As Boolean
        Return True
    End Function

    Protected Overrides Function AllowPrintOnNew() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Templates come from the "D" template cache, filtered by this document type's numeric code.
    ''' </summary>
    Protected Overrides Function PrintTemplates() As List(Of QuataVik.Core.Directories.PrintTemplate)
        Return BOS.Cache.Templates("D").GetDocumentPrintTemplates(CByte(QuataVik.Accountant.BusinessObjects.DocumentType.ReceivedServiceDoc))
    End Function

    Protected Overrides Function DefaultPrintTemplate() As Core.Directories.PrintTemplate
        Return BOS.Cache.Templates("D").GetDocumentDefaultPrintTemplate(CByte(QuataVik.Accountant.BusinessObjects.DocumentType.ReceivedServiceDoc))
    End Function
End Class
