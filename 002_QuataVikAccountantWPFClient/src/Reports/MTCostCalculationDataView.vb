' Cost-calculation report for one incoming-materials document, listing each material with its own
' cost and the overhead amounts spread onto it by other documents. The base document comes either
' from the constructor, which builds the columns at once, or from a parameter dialog followed by a
' journal picker. AddColumns loads that document, remembers its description and supplier for the
' caption and title, and asks the data provider which overhead documents apply, so the column set
' differs per base document. ApplyParametersToDataProvider hands BaseISN and ShowVATSumma to the
' provider.
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Core.Resources
Imports DevExpress.Xpf.LayoutControl
Imports QuataVik.Core.UI
Imports System.Windows
Imports System.Text
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.IFRS
Imports QuataVik.Accountant.WPFClient.Directories

Namespace Reports
Public Class MTCostCalculationDataView
    Inherits DataView(Of MTIncomeCostCalculationRow, BusinessObjectsServer)

    ''' <summary>
    ''' Empty until AddColumns runs, so the caption has no document text before a base document is
    ''' chosen.
    ''' </summary>
    Private mBaseDocDescription As String = ""
    Private mSupplierCode As String = ""
    Private mSupplierName As String = ""
    ''' <summary>
    ''' Assigned only in AddColumns; Edit and View read its ISN, so they rely on AddColumns having
    ''' run.
    ''' </summary>
    Private mBaseDoc As MTIncomeGE = Nothing
    ''' <summary>
    ''' True only when no base document was passed in, so the user must pick one through ShowDialog.
    ''' </summary>
    Private mDialogSupported As Boolean
    Sub New(Optional ByVal BaseISN As Guid = Nothing)
        MyBase.DataProvider = Main.BOS.Data().GetMTCostCalculationDataProvider()
        ' An omitted Guid argument is Guid.Empty, which marks the interactive mode.
        mDialogSupported = (BaseISN = Guid.Empty)
        AddParameter("BaseISN", BaseDoc, BaseISN, "", False, Nothing)
        AddParameter("DateBegin", DatePeriodBegin, UI.Settings.HostingEnvironment.DateBegin, "dd/MM/yy", True, Nothing)
        AddParameter("DateEnd", DatePeriodEnd, UI.Settings.HostingEnvironment.DateEnd, "dd/MM/yy", True, Nothing)
        AddParameter("ShowVATSumma", QuataVik.Accountant.BusinessObjects.Resources.Resources.ShowVATSumma, False, "", True, Nothing)
        ' With a known base document there is no dialog to set the VAT flag, so it is forced off
        ' before the columns are built from it.
        If BaseISN <> Guid.Empty Then
            ShowVATSumma = False
            AddColumns()
        End If
    End Sub

    Public Overrides Function Caption() As String
        Return String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.MTIncomeCostCalculation, mBaseDocDescription)
    End Function

    Public Overrides ReadOnly Property Name As String
        Get
            Return "MTIncomeCostCalculation"
        End Get
    End Property
    Public Overrides ReadOnly Property HelpID As String
        Get
            Return "Warehouse_Reports_CostCalculationReport"
        End Get
    End Property

    Public Overrides ReadOnly Property DialogSupported As Boolean
        Get
            Return mDialogSupported
        End Get
    End Property


    Public Property BaseISN As Guid
        Get
            Return Parameters("BaseISN").Value
        End Get
        Set(ByVal value As Guid)
            Parameters("BaseISN").Value = value
        End Set
    End Property


    Public Property ShowVATSumma As Boolean
        Get
            Return CType(Parameters("ShowVATSumma").Value, Boolean)
        End Get
        Set(ByVal value As Boolean)
            Parameters("ShowVATSumma").Value = value
        End Set
    End Property

    Public Overrides Function ReportTitle() As String
        Dim Sb As New StringBuilder
        Sb.AppendLine(Caption)
        ' An empty supplier code prints " - " alone; otherwise it prints, for example, "S01 -
        ' Name".
        Sb.AppendLine(QuataVik.Core.Resources.Supplier & vbTab & IIf(mSupplierCode = "", " - ", String.Concat(mSupplierCode, " - ", mSupplierName)))
        Return Sb.ToString
    End Function

    ''' <summary>
    ''' Two steps: a parameter dialog narrows the journal, then a modal browser picks the document.
    ''' It returns True only when a row is chosen and the loaded document is an incoming-materials
    ''' document.
    ''' </summary>
    Protected Overrides Function ShowDialog(ByVal UseParamValues As Boolean, ByVal IsRefreshMode As Boolean) As Boolean

        Dim Dialog As New DialogWindow(Nothing)
        Dialog.Caption = QuataVik.Core.Resources.BaseDoc
        Dialog.HelpId = HelpID
        Dialog.Name = Name


        Dim LayoutGroup As LayoutGroup = Dialog.AddHorizontalLayoutGroup(Nothing, LayoutGroupView.Group, "")
        ' Storing parameter values is offered only on a fresh open, not on refresh.
        If Not IsRefreshMode Then Dialog.AddStoreValuesButton(LayoutGroup)

        Dim BeginDateControl As DateEditControl = Dialog.AddDateControl(LayoutGroup, "DateBegin", QuataVik.Core.Resources.DatePeriod, False, True, Not UseParamValues)
        ' Both date fields start from the host's working period.
        BeginDateControl.EditValue = New Date?(UI.Settings.HostingEnvironment.DateBegin)

        Dim EndDateControl As DateEditControl = Dialog.AddDateControl(LayoutGroup, "DateEnd", "", False, True, Not UseParamValues)
        EndDateControl.EditValue = New Date?(UI.Settings.HostingEnvironment.DateEnd)
        Dialog.AddSpecialDateButton(LayoutGroup, BeginDateControl, EndDateControl)

        Dim PartnerCodeControl = Dialog.AddDropDownControl("PartnerCode", QuataVik.Core.Resources.Partner, New PartnersDataView(ShowPartnersModeType.CodeCaption, True), False, False, Not UseParamValues, True, -1)
        PartnerCodeControl.Code = String.Empty
        Dialog.AddLine()
        ' On a fresh open the VAT box starts unchecked; with UseParamValues it shows the current
        ' flag.
        CType(Dialog.AddBooleanControl("ShowVATSumma", QuataVik.Accountant.BusinessObjects.Resources.Resources.ShowVATSumma, Not UseParamValues), DevExpress.Xpf.Editors.CheckEdit).IsChecked = If(UseParamValues, ShowVATSumma, False)

        AddHandler Dialog.WindowValidation, AddressOf ParametersDialogValidation

        If Dialog.ShowDialog Then
            ' The journal is filtered to processed documents of the chosen period and partner.
            Dim BasedocView As New DocumentsJournalDataView("MTBASEDOCS", "", CommonConst.TaxInvoiceTypes.ReturnBase, False)
            BasedocView.DateBegin = CType(Dialog.Value("DateBegin"), Date)
            BasedocView.DateEnd = CType(Dialog.Value("DateEnd"), Date)
            BasedocView.PartnerCode = CType(Dialog.Value("PartnerCode"), String)
            BasedocView.DocState = CStr(Core.DocumentStates.ProcessedState)
            ' The flag is stored before the picker opens, so AddColumns below sees the user's
            ' choice.
            ShowVATSumma = CType(Dialog.Value("ShowVATSumma"), Boolean)

            Dim Browser = New ModalBrowser(BasedocView, False)
            Browser.Owner = Core.UI.Settings.HostingEnvironment
            Browser.WindowStartupLocation = WindowStartupLocation.CenterScreen

            If Browser.Show(False) Then
                ' The picked key is stored even if the type check below then rejects it.
                BaseISN = CType(BasedocView, IDataView).KeyMember(Browser.SelectedRowIndex)
                If Not (CType(Main.BOS.CS.LoadDocument(BaseISN, False), AccountantPersistableObject).DocType = BusinessObjects.DocumentType.MTIncomeDoc) Then Return False
                AddColumns()
                Return True
            Else
                Return False
            End If

        End If

        Return False

    End Function

    Protected Overrides Sub ApplyParametersToDataProvider()
        ' The provider needs both values: the base document picks the rows, and the flag controls
        ' whether VAT amounts are included.
        With CType(MyBase.DataProvider, MTIncomeCostCalculationDataProvider)
            .BaseISN = BaseISN
            .ShowVATSumma = ShowVATSumma
        End With
    End Sub

    Public Overrides ReadOnly Property AllowEdit As Boolean
        Get
            Return MyBase.AllowOperation()
        End Get
    End Property
    Public Overrides ReadOnly Property AllowView As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Sub Edit()
        ShowDocument(mBaseDoc.ISN, 0, False, False, -1)
    End Sub

    Public Overrides Sub View()
        ShowDocument(mBaseDoc.ISN, 0, True, False, -1)
    End Sub

#Region "AddColumns"

    ''' <summary>
    ''' Checks the chosen period before the dialog closes.
    ''' </summary>
    Private Sub ParametersDialogValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
        With dialog
            Core.UI.Settings.ValidateWrongPeriod(CDate(.Value("DateBegin")), CDate(.Value("DateEnd")), True)
        End With
    End Sub

    Private Sub AddColumns()

        ' Also called from the constructor, so it must work without any dialog having run.
        mBaseDocDescription = Main.BOS.CS.GetDocumentDescription(BaseISN, DocumentDescriptionMode.TypeNum)
        mBaseDoc = CType(Main.BOS.CS().LoadDocument(BaseISN, False), MTIncomeGE)
        mSupplierCode = mBaseDoc.PartnerCode.Trim
        mSupplierName = CType(mBaseDoc, Document).PartnerName.Trim

        ' The keys are overhead document ISNs and the values are their document types, which
        ' decide the columns made below.
        Dim OverHeadDocIsns = CType(DataProvider, MTIncomeCostCalculationDataProvider).GetOverheadsDescriptions(BaseISN, ShowVATSumma)

        With Columns
            ' Clearing first lets a repeated dialog rebuild the columns from scratch, so columns
            ' from an earlier base document do not remain.
            If .ViewList.Count <> 0 Then .Clear()

            .Add("MTCode", QuataVik.Core.Resources.Code)
            .Add("MTName", QuataVik.Core.Resources.Name)
            .Add("UnitBrief", QuataVik.Core.Resources.Unit)
            CType(.Add("Cost", QuataVik.Core.Resources.Price), QuataVik.Core.DataColumn).Format = GetCurrencyFormat(18, 4)
            CType(.Add("Quantity", QuataVik.Core.Resources.Quantity), QuataVik.Core.DataColumn).Format = GetCurrencyFormat(18, 4)
            .Add("SyntAcc", QuataVik.Core.Resources.Account)

            ' The base document's own amount column is headed with that document's description.
            .Add("Summ", mBaseDocDescription).FooterSum = True
            If ShowVATSumma Then
                .Add("VATSumm", mBaseDocDescription & ", " & QuataVik.Core.Resources.SummaVAT).FooterSum = True
            End If

            Dim ColumnID As String
            Dim Descr As String
            ' Each overhead document gets a column whose ID comes from its key with hyphens
            ' removed, so a key 1a2b3c4d-… yields Col_1a2b3c4d…, bound to the field
            ' fDISTRSUMMA_Col_1a2b3c4d….
            For Each IsnDoctype In OverHeadDocIsns
                Descr = Main.BOS.CS.GetDocumentDescription(IsnDoctype.Key, DocumentDescriptionMode.TypeNum)

                ' A return-from-customer document gets no amount column, but still gets a VAT
                ' column when VAT is shown.
                If IsnDoctype.Value <> BusinessObjects.DocumentType.MTReturnFromCustomerDoc Then
                    ColumnID = "Col_" & IsnDoctype.Key.ToString().Replace("-", "")
                    .AddDynamic(ColumnID, Descr, "fDISTRSUMMA_" & ColumnID, DataColumnType.Decimal).FooterSum = True
                End If

                If ShowVATSumma Then
                    ' The VAT column uses its own prefix so its ID differs from the amount column
                    ' of the same document.
                    ColumnID = "Col_VAT_" & IsnDoctype.Key.ToString().Replace("-", "")
                    .AddDynamic(ColumnID, Descr & ", " & QuataVik.Core.Resources.SummaVAT, "fDISTRSUMMAVAT_" & ColumnID, DataColumnType.Decimal).FooterSum = True
                End If

            Next

            ' Total and the per-unit cost always come after all the overhead columns.
            .Add("Total", QuataVik.Core.Resources.Total).FooterSum = True
            If ShowVATSumma Then
                .Add("TotalVAT", QuataVik.Core.Resources.Total & " " & QuataVik.Core.Resources.SummaVAT).FooterSum = True
            End If

            CType(.Add("MTUnitCost", QuataVik.Accountant.BusinessObjects.Resources.Resources.MTUnitCost), QuataVik.Core.DataColumn).Format = GetCurrencyFormat(18, 4)
        End With
    End Sub

#End Region

End Class

End Namespace
