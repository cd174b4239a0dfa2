' Shows the materials operations journal limited to one document, found by its GUID, instead of to
' a date range. The constructor registers a DocISN report parameter, stores the GUID in it and
' turns VAT sums on. Later, ApplyParametersToDataProvider lets the base class push its parameters,
' then blanks the dates and passes the GUID to the data provider. The parameter dialog is skipped
' on first display and appears only on refresh. There the nested window fills its controls from
' the view and copies the edited values back, matching them by control key.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.WPFClient.Reports
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.LayoutControl
Imports System.Windows
Imports System.Windows.Controls
Imports QuataVik.Accountant.WPFClient.Directories

Namespace Reports
    Public Class MTOperationsJournalByISNDataView
        Inherits MTOperationsJournalDataView
        ''' <summary>
        ''' Starts as the resource caption. The constructor may extend it once with a suffix, and
        ''' both Caption and CaptionToolTip return it.
        ''' </summary>
        Private JournalCaption As String = BusinessObjects.Resources.Resources.MTOperationsJournal

        Public Sub New(ByVal ISN As Guid, Optional ByVal sCaption As String = "")
            ' No base argument is supplied here; the document GUID assigned below is what selects
            ' the rows.
            MyBase.New(Nothing)

            'Параметры отчета
            MyBase.AddParameter("DocISN", QuataVik.Core.Resources.DocumentISN, Guid.Empty)
            ShowVATSumma = True 'переопределеяем дефолтное значение параметра ShowVATSumma
            ' This must come after AddParameter, because the DocISN property reads and writes
            ' Parameters("DocISN"), which does not exist before that call.
            DocISN = ISN
            ' A blank or whitespace-only caption leaves the title as it is; a caption of "Invoice
            ' 5" gives the resource caption followed by " - Invoice 5".
            If Not String.IsNullOrWhiteSpace(sCaption) Then JournalCaption += " - " & sCaption
        End Sub

        Private Property DocISN As Guid
            Get
                ' The cast expects a Guid in the parameter; AddParameter seeds it with Guid.Empty,
                ' so it holds a Guid even before the constructor assigns the real one.
                Return CType(Parameters("DocISN").Value, Guid)
            End Get
            Set(ByVal value As Guid)
                Parameters("DocISN").Value = value
            End Set
        End Property

        Public Overrides ReadOnly Property Name As String
            Get
                Return "MTOperationsJournalByISN"
            End Get
        End Property

        Public Overrides Function Caption() As String
            Return JournalCaption
        End Function

        Public Overrides Function CaptionToolTip() As String
            Return JournalCaption
        End Function

        Protected Overrides Function ShowDialog(ByVal UseParamValues As Boolean, ByVal IsRefreshMode As Boolean) As Boolean
            ' On first open the report runs at once with the values set in the constructor. Only a
            ' refresh shows the dialog, and the dialog's result decides whether to go on.
            If Not IsRefreshMode Then
                Return True
            Else
                Dim Dlg As MTOperationsByISNShowDialog = New MTOperationsByISNShowDialog(Me)
                Return Dlg.ShowDialog(UseParamValues, IsRefreshMode)
            End If
        End Function

        Protected Overrides Sub ApplyParametersToDataProvider()
            ' The base call comes first so that the assignments below override whatever it set on
            ' the provider.
            MyBase.ApplyParametersToDataProvider()
            With CType(DataProvider, MTOperationsJournalDataProvider)
                ' Clearing both dates stops a date range from narrowing the result, so the
                ' document GUID alone filters the journal.
                .DateBegin = Nothing
                .DateEnd = Nothing
                .DocISN = DocISN
            End With
        End Sub

        ''' <summary>
        ''' Parameter window used on refresh. It keeps the view so that Prepare can read its current
        ''' settings and ApplyParams can write them back.
        ''' </summary>
        Public Class MTOperationsByISNShowDialog
            Inherits DataViewParametersDialogWindow
            Private mDataView As MTOperationsJournalByISNDataView

            Public Sub New(ByVal DataView As MTOperationsJournalByISNDataView)
                MyBase.New(DataView)
                mDataView = DataView
            End Sub

            Public Overrides Sub Prepare(ByVal useParamValues As Boolean, ByVal isRefreshMode As Boolean)
                Caption = BusinessObjects.Resources.Resources.MTOperationsJournal
                Name = mDataView.Name
                HelpId = mDataView.HelpID

                'Параметры отчета
                AddDropDownControl("Storage", QuataVik.Core.Resources.Storage, New StoragesDataView()).Code = If(useParamValues, mDataView.Storage, String.Empty)
                AddDropDownControl("MaterialGroup", QuataVik.Core.Resources.Group, New MTGroupDataView()).Code = If(useParamValues, mDataView.MaterialGroup, String.Empty)
                AddDropDownControl("MaterialCode", BusinessObjects.Resources.Resources.MaterialValue, New MaterialsDataView(False, True, False), False, False, Not useParamValues).Code = If(useParamValues, mDataView.MaterialCode, String.Empty)

                AddDropDownControl("AccountCode", QuataVik.Core.Resources.Account, New ChartOfAccountsListDataView(True,,, Main.BOS.Params().ShowPartIdentAccounts), False, False, Not useParamValues).Code = If(useParamValues, mDataView.AccountCode, String.Empty)
                CType(AddBooleanControl("ShowParties", QuataVik.Core.Resources.ShowParties), CheckEdit).IsChecked = If(useParamValues, mDataView.ShowParties, False)
                AddDropDownControl("CurrCode", QuataVik.Core.Resources.Currency, New QuataVik.Core.UI.Directories.CurrencyDataView(True, False)).Code = If(useParamValues, mDataView.CurrCode, String.Empty)
                AddLine()
                CType(AddBooleanControl("ShowCurrencies", BusinessObjects.Resources.Resources.ShowCurrencies), CheckEdit).IsChecked = If(useParamValues, mDataView.ShowCurrencies, False)
                CType(AddBooleanControl("ShowSalePrice", BusinessObjects.Resources.Resources.MatRepShowPrices), CheckEdit).IsChecked = If(useParamValues, mDataView.ShowSalePrice, False)
                CType(AddBooleanControl("ShowVATSumma", BusinessObjects.Resources.Resources.ShowVATSumma), CheckEdit).IsChecked = If(useParamValues, mDataView.ShowVATSumma, False)

                Dim groupOther As LayoutGroup = AddVerticalLayoutGroup(Nothing, LayoutGroupView.GroupBox, QuataVik.Core.Resources.Additional)
                groupOther.Orientation = Orientation.Vertical
                groupOther.HorizontalAlignment = HorizontalAlignment.Left
                groupOther.Width = 650
                groupOther.IsCollapsible = True
                ' The Additional group starts expanded only when values are reused and additional
                ' columns were already on; a dialog opened without reused values always starts
                ' collapsed.
                groupOther.IsCollapsed = If(useParamValues AndAlso mDataView.ShowMTAdditionalColumns = True, False, True)
                ' When values are not reused, each caption option dropdown here starts at code
                ' "1".
                AddDropDownControl(groupOther, "MTCodeCaption", BusinessObjects.Resources.Resources.ShowMTCodeCaption, New DirectoriesInner.MTCodeAndCaptionReviewOptionDataView(), True).Code = If(useParamValues, mDataView.MTCodeCaptionOption, "1")
                AddDropDownControl(groupOther, "MTGroupCodeCaption", BusinessObjects.Resources.Resources.ShowMTGroupCodeCaption, New DirectoriesInner.CodeAndCaptionReviewOptionDataView(), True).Code = If(useParamValues, mDataView.MTGroupCodeCaptionOption, "1")
                AddDropDownControl(groupOther, "StorageCodeCaption", BusinessObjects.Resources.Resources.ShowStorageCodeCaption, New DirectoriesInner.CodeAndCaptionReviewOptionDataView(), True).Code = If(useParamValues, mDataView.StorageCodeCaptionOption, "1")
                CType(AddBooleanControl(groupOther, "ShowMTAdditionalColumns", BusinessObjects.Resources.Resources.ShowMTAdditionalColumns), CheckEdit).IsChecked = If(useParamValues, mDataView.ShowMTAdditionalColumns, False)
            End Sub

            Public Overrides Sub ApplyParams(useParamValues As Boolean, isRefreshMode As Boolean)
                ' The base runs first, and then the control values are copied into the view, which
                ' later hands them to the data provider.
                MyBase.ApplyParams(useParamValues, isRefreshMode)

                With mDataView
                    ' Each key read here must match a name given in Prepare. The "MTCodeCaption",
                    ' "MTGroupCodeCaption" and "StorageCodeCaption" controls feed the properties
                    ' ending in Option.
                    .Storage = CStr(Value("Storage"))
                    .MaterialGroup = CStr(Value("MaterialGroup"))
                    .MaterialCode = CStr(Value("MaterialCode"))
                    .AccountCode = CStr(Value("AccountCode"))
                    .ShowParties = CBool(Value("ShowParties"))
                    .CurrCode = CStr(Value("CurrCode"))
                    .ShowCurrencies = CBool(Value("ShowCurrencies"))
                    .ShowSalePrice = CBool(Value("ShowSalePrice"))
                    .ShowVATSumma = CBool(Value("ShowVATSumma"))
                    .MTCodeCaptionOption = CStr(Value("MTCodeCaption"))
                    .MTGroupCodeCaptionOption = CStr(Value("MTGroupCodeCaption"))
                    .StorageCodeCaptionOption = CStr(Value("StorageCodeCaption"))
                    .ShowMTAdditionalColumns = CBool(Value("ShowMTAdditionalColumns"))
                End With
            End Sub
        End Class
    End Class
End Namespace
