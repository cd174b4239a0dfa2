' Runs the window that creates, edits and views a memorial order (MemOrder): its header fields,
' currency and exchange rate, up to two analytic groups, a comment, and a grid of entries.
' ConstructUI builds the controls and a shared PatternParams object that is handed to the entries
' control. OnNew, OnEdit and OnView load the document's values into the controls. The edit-value
' handlers keep DocParams in step, so the entries control sees the current date, currency, sums,
' comment and analytics. FillDocument copies the controls back into Doc before storing, and
' AfterStore advances the suggested number and refreshes the journal panel.
Imports System.ComponentModel
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.EntriesEngine
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Core
Imports QuataVik.Core.Directories
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.LayoutControl
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.Editors

Public Class MemOrderWindow
    Inherits POEntriesDocumentWindow(Of MemOrder)

    Public Sub New()
        MyBase.New()
    End Sub

    Private WithEvents BE_DocNum As ButtonEditExt
    Private WithEvents DC_Date As DateEditControl
    Private WithEvents CE_Summ As PopupCalcEditExt
    Private WithEvents DD_CurrCode As DropDownControl
    Private WithEvents DD_CurrExChngRate As ExchangeRateControl
    Private WithEvents DD_AnalyticGroup1 As DropDownControl
    Private WithEvents DD_AnalyticGroup2 As DropDownControl
    Private WithEvents CB_Comment As ComboBoxEditExt
    Private WithEvents GLE_Entries As EntriesControl
    ''' <summary>
    ''' Created in ConstructUI and given to GLE_Entries, so each handler below that writes to it
    ''' changes what the entries control works with; the handlers assume ConstructUI has already
    ''' run.
    ''' </summary>
    Private DocParams As PatternParams

    ''' <summary>
    ''' Raised while values are pushed into controls in code; its only reader is
    ''' DD_CurrCodeValueChanged, which then swallows exchange-rate lookup errors instead of
    ''' reporting them.
    ''' </summary>
    Private IsProcessingLoadDataToControls As Boolean = False

    Private WithEvents BarButtonJumpTo As BarButtonItem

    ''' <summary>
    ''' When set, AllowNewAfterSave returns False and AfterStore refreshes each listed row ID in the
    ''' data view panel instead of the document's own ISN.
    ''' </summary>
    Private _ImpTransIDUpdateList As List(Of Object)

    Public Property ImpTransIDUpdateList() As List(Of Object)
        Get
            Return _ImpTransIDUpdateList
        End Get
        Set(ByVal value As List(Of Object))
            _ImpTransIDUpdateList = value
        End Set
    End Property

    ''' <summary>
    ''' Read only in OnNew; when False the date loaded from Doc is kept.
    ''' </summary>
    Public Property IsSetCurrentDateWhenNewCreating As Boolean = True

    Protected Overrides ReadOnly Property Caption As String
        Get
            Return BusinessObjects.Resources.Resources.MemorialOrder
        End Get
    End Property

    Public Overrides ReadOnly Property HelpID As String
        Get
            Return "Accounting_Documents_MemorialOrder"
        End Get
    End Property

    Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()
        AddItemsToRibbon()

        ' Jumping to the journal needs a stored document; AfterStore enables the button once the
        ' document is saved.
        If Not Doc.StoredInDb Then
            BarButtonJumpTo.IsEnabled = False
        End If

        Dim headerGroup = AddLayoutGroup(Nothing, LayoutGroupView.Group, Orientation.Horizontal, "")
        DC_Date = AddDateControl(headerGroup, Core.Resources.DateWord, True, False, HorizontalAlignment.Left)
        DC_Date.Margin = New Thickness(0, 0, 10, 0)
        BE_DocNum = AddButtonEditControl(headerGroup, Core.Resources.DocNumber, False, CommonConst.gLenDocNum, 1S, HorizontalAlignment.Left)
        BE_DocNum.AllowMagicButton = True
        BE_DocNum.MagicToolTip = Core.Resources.DocNextNumbers

        CE_Summ = AddNumericControl(Nothing, Core.Resources.Summa, False, 16S, 2S, True, True, HorizontalAlignment.Left)
        DD_CurrCode = AddDropDownControl(Nothing, Core.Resources.Curr, False, New Core.UI.Directories.CurrencyDataView(True, False, ""), False, HorizontalAlignment.Stretch)
        DD_CurrExChngRate = AddExchangeRateControl(Nothing, Core.Resources.ExchangeRate, False, HorizontalAlignment.Left)

        ' Captions from the "STDCOMM" code/caption cache become the suggestion list of the comment
        ' combo box.
        Dim commodityDeclarationCodes = Main.BOS.Cache.CodeCaptionCache("STDCOMM").GetList().Select(Function(row) row.Caption)

        ' The analytic dropdowns exist only when ParamAnalyticsCount is nonzero, and the second
        ' only when it is exactly 2; every later use of them repeats this check because otherwise
        ' the fields are Nothing.
        If Doc.ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1 = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.AnalyticGroup1, False, New AnalyticGroup1ListDataView("", ChartOfAccountsNodeType.All, True), False, HorizontalAlignment.Left)

            If Doc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2 = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.AnalyticGroup2, False, New AnalyticGroup2ListDataView("", ChartOfAccountsNodeType.All, True), False, HorizontalAlignment.Left)
            End If
        End If

        CB_Comment = AddComboBoxControl(Nothing, Core.Resources.Comment, 255S, False, commodityDeclarationCodes, HorizontalAlignment.Stretch)
        GLE_Entries = AddEntriesControl(Nothing, HorizontalAlignment.Stretch, VerticalAlignment.Stretch)

        ' Starts with the host's current date and BOS.NCC as currency; the date and currency
        ' handlers overwrite these once the user edits.
        DocParams = New PatternParams(Core.UI.Settings.HostingEnvironment.CurrentDate, BOS.NCC)

        With GLE_Entries
            .AllowMagic = False
            .DocParams = DocParams
        End With

        MinWidth = SizeCalculator.Width(550)
        MinHeight = SizeCalculator.Height(400)

        ' The key is set first so RestoreSettings works with this document type's saved settings;
        ' 1000 and 540 are passed as its size arguments.
        RegistryKey = DocumentType.MemOrderDoc.ToString
        RestoreSettings(1000, 540)
    End Sub

    Protected Overrides Sub OnNew()
        MyBase.OnNew()
        GLE_Entries.EntriesRows = New BindingList(Of EntriesRow)
        LoadDataToControls()

        ' Runs after LoadDataToControls, so it overrides the date taken from Doc.
        If IsSetCurrentDateWhenNewCreating Then
            DC_Date.EditValue = Core.UI.Settings.HostingEnvironment.CurrentDate
        End If

        SetNextDocumentNumber()

        ' Compares Doc.DocDate, not the control; on a match the rate is refreshed with the loading
        ' flag raised, so a failed rate lookup stays silent.
        If Doc.DocDate = Core.UI.Settings.HostingEnvironment.CurrentDate Then
            IsProcessingLoadDataToControls = True
            DD_CurrCodeValueChanged()
            IsProcessingLoadDataToControls = False
        End If
    End Sub

    Protected Overrides Function AllowNewAfterSave() As Boolean
        ' Save-and-new is offered only when ImpTransIDUpdateList is not set.
        Return ImpTransIDUpdateList Is Nothing
    End Function

    Protected Overrides Sub OnNewAfterSave()
        ' Doc is replaced before the base call so the base works with a fresh MemOrder; the
        ' number, sum, entries and pattern code are then reset.
        Doc = New MemOrder(Main.BOS)
        MyBase.OnNewAfterSave()
        SetNextDocumentNumber()
        CE_Summ.EditValue = 0D
        GLE_Entries.EntriesRows = New BindingList(Of EntriesRow)
        GLE_Entries.cmbPatterns.Code = String.Empty
        BarButtonJumpTo.IsEnabled = False
    End Sub

    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()
        LoadDataToControls()
        SetFocusOnActivation = BE_DocNum
        WriteInHistory()
    End Sub

    Protected Overrides Sub OnView()
        MyBase.OnView()
        LoadDataToControls()
        ' After loading, each editable control is made read-only; the analytic dropdowns get the
        ' same guard used when they were created.
        BE_DocNum.IsReadOnly = True
        DC_Date.IsReadOnly = True
        CE_Summ.IsReadOnly = True
        DD_CurrCode.IsReadOnly = True
        DD_CurrExChngRate.IsReadOnly = True

        If Doc.ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1.IsReadOnly = True

            If Doc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2.IsReadOnly = True
            End If
        End If

        CB_Comment.IsReadOnly = True
        GLE_Entries.IsReadOnly = True
    End Sub

    Private Sub LoadDataToControls()
        ' Held for the whole load so an exchange-rate lookup set off by these assignments reports
        ' no error.
        IsProcessingLoadDataToControls = True

        With Doc
            BE_DocNum.EditValue = .DocNum
            DC_Date.EditValue = .DocDate
            CE_Summ.EditValue = .Summ
            DD_CurrCode.Code = .CurrCode
            DD_CurrExChngRate.Rate = .CurrExChngRate
            DD_CurrExChngRate.Base = .CurrExChngBase

            If .ParamAnalyticsCount <> 0 Then
                DD_AnalyticGroup1.Code = .AnalyticGroup1

                If .ParamAnalyticsCount = 2 Then
                    DD_AnalyticGroup2.Code = .AnalyticGroup2
                End If
            End If

            CB_Comment.EditValue = .Comment

            Dim entryList As New List(Of EntriesRow)

            ' Stored entries pass through Clone(Doc) into a new list for the grid; FillDocument
            ' later rebuilds the document's entries from the grid rows.
            For Each row As EntriesRow In .GetStoredEntriesList
                entryList.Add(row.Clone(Doc))
            Next

            GLE_Entries.EntriesRows = entryList
        End With

        IsProcessingLoadDataToControls = False
    End Sub

    Private Sub DC_Date_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DC_Date.EditValueChanged
        ' Only a valid, non-empty date goes on; an invalid or cleared date leaves ParamDate and
        ' the rate as they were.
        If DC_Date.DoValidate Then
            If DC_Date.EditValue.HasValue Then
                DC_DateValueChanged()
            End If
        End If
    End Sub

    Private Sub DC_DateValueChanged()
        ' The rate lookup reads the date from DC_Date directly, so it does not depend on ParamDate
        ' being updated first.
        DD_CurrCodeValueChanged()

        If DC_Date.EditValue.HasValue Then
            DocParams.ParamDate = DC_Date.EditValue.Value
        End If
    End Sub

    Private Sub DD_CurrCode_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_CurrCode.EditValueChanged
        ' An empty code, the code BOS.NCC() returns, or an invalid code locks the rate to 1/1,
        ' shows the plain sum caption and makes ParamSumNDE equal ParamSumCUR; otherwise the rate
        ' becomes editable and a rate is fetched.
        If String.IsNullOrWhiteSpace(DD_CurrCode.Code) OrElse DD_CurrCode.Code = BOS.NCC() OrElse Not DD_CurrCode.DoValidate() Then
            DD_CurrExChngRate.IsReadOnly = True
            ControlCaption(CE_Summ) = Core.Resources.Summa
            DD_CurrExChngRate.Rate = 1D
            DD_CurrExChngRate.Base = 1D
            DocParams.ParamSumNDE = DocParams.ParamSumCUR
        Else
            ' Must come before the call below, because DD_CurrCodeValueChanged skips the lookup
            ' while the rate control is read-only.
            DD_CurrExChngRate.IsReadOnly = False
            ControlCaption(CE_Summ) = BusinessObjects.Resources.Resources.CurrencySumma
            DD_CurrCodeValueChanged()
        End If

        DD_CurrExChngRate.DoValidate()

        ' Falls back to BOS.NCC() when the inner code is empty or fails validation.
        DocParams.ParamCURCode = If(String.IsNullOrWhiteSpace(CStr(DD_CurrCode.InnerCodeEdit.EditValue)) OrElse Not DD_CurrCode.DoValidate(), BOS.NCC(), CStr(DD_CurrCode.InnerCodeEdit.EditValue))
    End Sub

    Private Sub DD_CurrCodeValueChanged()
        ' All five conditions must hold; a read-only rate control means no lookup, which is why
        ' the call from OnNew does nothing for the currency BOS.NCC returns.
        If Not String.IsNullOrWhiteSpace(DD_CurrCode.Code) AndAlso DD_CurrCode.Code <> BOS.NCC() AndAlso DC_Date.DoValidate() AndAlso DD_CurrCode.DoValidate() AndAlso Not DD_CurrExChngRate.IsReadOnly Then
            Dim rate, base As Decimal

            Try
                ' rate and base are passed as variables and read back after the call.
                BOS.CS.GetExchangeRates(DD_CurrCode.Code, DC_Date.EditValue.Value, rate, base, Nothing)
                DD_CurrExChngRate.Rate = rate
                DD_CurrExChngRate.Base = base
                ' Uses the ParamCourse last set by the rate handler, e.g. sum 100 at course
                ' 1.23456 gives 123.456, rounded to 123.46.
                DocParams.ParamSumNDE = (DocParams.ParamSumCUR * DocParams.ParamCourse).RoundAs(2)
            Catch ex As Exception
                ' During loading a failed lookup is ignored and the previous rate stays in the
                ' control.
                If Not IsProcessingLoadDataToControls Then
                    Core.UI.Settings.ErrorHandler(ex)
                End If
            End Try
        End If
    End Sub

    Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
        SetNextDocumentNumber()
        BE_DocNum.SelectAll()
    End Sub

    Private Sub SetNextDocumentNumber()
        ' Reads the stored suggested number; AfterStore advances it after a save.
        BE_DocNum.EditValue = BOS.Params.MemOrderNumber
    End Sub

    Private Sub AddItemsToRibbon()
        BarButtonJumpTo = New BarButtonItem

        ' Ribbon items are added only when the all-documents journal is allowed; the button object
        ' is always created, so IsEnabled can be set either way.
        If Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal, True) Then
            AddRibbonPageGroupActions()

            With BarButtonJumpTo
                .Content = Core.Resources.JumpTo
                .Glyph = Core.UI.Settings.GetImage("doc_JumpTo_16.png", False, "")
                .LargeGlyph = Core.UI.Settings.GetImage("doc_JumpTo_32.png", False, "")
                RibbonPageGroupActions.ItemLinks.Add(.CreateLink)
                Ribbon.ToolbarItemLinks.Add(.CreateLink)
            End With
        End If
    End Sub

    Private Sub BarButtonJumpTo_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
        ' Opens the journal on this document's ISN, with its date as both ends of the range.
        modDocumentWindow.JumpToDocInJournal(Doc.ISN, DocumentType.MemOrderDoc, Doc.DocDate, Doc.DocDate, "ALLDOCUMENT")
    End Sub

    Protected Overrides Sub FillDocument(sr As StoreRequest)
        With Doc
            .DocNum = BE_DocNum.Text

            ' A cleared date is stored as Nothing.
            If DC_Date.EditValue IsNot Nothing Then
                .DocDate = DC_Date.EditValue.Value
            Else
                .DocDate = Nothing
            End If

            .CurrCode = DD_CurrCode.Code
            .CurrExChngRate = DD_CurrExChngRate.Rate
            .CurrExChngBase = DD_CurrExChngRate.Base

            If .ParamAnalyticsCount <> 0 Then
                .AnalyticGroup1 = DD_AnalyticGroup1.Code

                If .ParamAnalyticsCount = 2 Then
                    .AnalyticGroup2 = DD_AnalyticGroup2.Code
                End If
            End If

            .Comment = CB_Comment.Text
            .Summ = CE_Summ.Value
            ' The entry list is reset and then refilled from every grid row, so entries removed in
            ' the grid do not remain.
            .SetNewEntryList()

            For Each row In GLE_Entries.EntriesRows
                .AddNewEntry(row)
            Next

            ' When the grid has rows and the sum is zero, the sum control is filled from the first
            ' row's SummCurr.
            If GLE_Entries.EntriesRows.Count <> 0 AndAlso CE_Summ.Value = 0 Then
                CE_Summ.EditValue = GLE_Entries.EntriesRows(0).SummCurr
            End If
        End With
    End Sub

    Protected Overrides Sub AfterStore(sr As StoreRequest, isNewDocument As Boolean)
        With Doc

            ' Advances the suggested number only when this save used it, ignoring surrounding
            ' spaces; if the stored number is "15" and the user typed "20", it stays "15".
            If BOS.Params.MemOrderNumber.Trim = .DocNum.Trim Then
                BOS.Params.MemOrderNumber = .DocNum.NextDocNum(CommonConst.gLenDocNum)
            End If

            WriteInHistory()

            Dim dvp = Core.UI.Settings.HostingEnvironment.FindDataViewPanel(dvpID)

            If dvp IsNot Nothing Then
                ' Refreshes the panel with ID dvpID, either for this document or for each row in
                ' ImpTransIDUpdateList.
                If ImpTransIDUpdateList Is Nothing Then
                    dvp.Update(.ISN, True)
                Else
                    For Each rowID In ImpTransIDUpdateList
                        dvp.Update(rowID, True)
                    Next
                End If
            End If
        End With

        BarButtonJumpTo.IsEnabled = True
    End Sub

    Private Sub GLE_Entries_WriteToStatusBarForCurrentRow(sender As Object, msg As String) Handles GLE_Entries.WriteToStatusBarForCurrentRow
        StatusBarCurrentRow.Content = msg
    End Sub

    Protected Overrides Function ControlByName(name As String) As Control
        ' Maps a field name to its control; "Date" is a literal key, both rate fields map to the
        ' rate control, and an analytic dropdown that was never created comes back as Nothing.
        Select Case name
            Case "Date"
                Return DC_Date
            Case NameOf(MemOrder.DocNum)
                Return BE_DocNum
            Case NameOf(MemOrder.CurrCode)
                Return DD_CurrCode
            Case NameOf(MemOrder.CurrExChngRate), NameOf(MemOrder.CurrExChngBase)
                Return DD_CurrExChngRate
            Case NameOf(MemOrder.AnalyticGroup1)
                Return DD_AnalyticGroup1
            Case NameOf(MemOrder.AnalyticGroup2)
                Return DD_AnalyticGroup2
            Case NameOf(MemOrder.Comment)
                Return CB_Comment
            Case NameOf(MemOrder.Summ)
                Return CE_Summ
            Case "EntriesEngine", "Entries"
                Return GLE_Entries
            Case Else
                Return Nothing
        End Select
    End Function

    Private Sub CE_Summ_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles CE_Summ.EditValueChanged
        ' The national sum is computed from Rate and Base directly, e.g. 100 at rate 27.5, base 10
        ' gives 275.00; with an invalid rate it simply equals the currency sum.
        DocParams.ParamSumCUR = CDec(CE_Summ.EditValue)

        If DD_CurrExChngRate.DoValidate() Then
            DocParams.ParamSumNDE = (DocParams.ParamSumCUR * DD_CurrExChngRate.Rate / DD_CurrExChngRate.Base).RoundAs(2)
        Else
            DocParams.ParamSumNDE = DocParams.ParamSumCUR
        End If
    End Sub

    Private Sub DD_CurrExChngRate_EditValueChanged(sender As Object, isRateChanged As Boolean, e As EditValueChangedEventArgs) Handles DD_CurrExChngRate.EditValueChanged
        If DD_CurrExChngRate.DoValidate() Then
            ' ParamCourse is stored for DD_CurrCodeValueChanged; rate 27.5 over base 10 gives
            ' 2.75, so a sum of 40 becomes 110.00.
            DocParams.ParamCourse = DD_CurrExChngRate.Rate / DD_CurrExChngRate.Base
            DocParams.ParamSumNDE = (CDec(CE_Summ.EditValue) * DocParams.ParamCourse).RoundAs(2)
        End If
    End Sub

    Private Sub CB_Comment_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles CB_Comment.EditValueChanged
        ' A cleared comment reaches DocParams as an empty string.
        DocParams.ParamComment = If(CB_Comment.EditValue Is Nothing, String.Empty, CB_Comment.EditValue.ToString())
    End Sub

    Private Sub DD_AnalyticGroup1_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_AnalyticGroup1.EditValueChanged
        ' Keeps the entries control's first analytic group in step with the dropdown.
        DocParams.ParamAnalyticGroup1 = DD_AnalyticGroup1.Code
    End Sub

    Private Sub DD_AnalyticGroup2_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_AnalyticGroup2.EditValueChanged
        ' Same for the second analytic group, which exists only when ParamAnalyticsCount is 2.
        DocParams.ParamAnalyticGroup2 = DD_AnalyticGroup2.Code
    End Sub

    Protected Overrides Sub onPrintPreview(ByVal template As PrintTemplate, ByVal mode As PrintMode)
        modDocumentWindow.PrintPreview(Doc, template, mode)
    End Sub

    Protected Overrides Function AllowPrint() As Boolean
        Return True
    End Function

    Protected Overrides Function AllowPrintOnNew() As Boolean
        Return True
    End Function

    Protected Overrides Function PrintTemplates() As List(Of PrintTemplate)
        ' Templates come from the "D" template cache, filtered to memorial order documents.
        Return Main.BOS.Cache.Templates("D").GetDocumentPrintTemplates(DocumentType.MemOrderDoc, "")
    End Function

    Protected Overrides Function DefaultPrintTemplate() As PrintTemplate
        Return Main.BOS.Cache.Templates("D").GetDocumentDefaultPrintTemplate(DocumentType.MemOrderDoc, "")
    End Function
End Class
