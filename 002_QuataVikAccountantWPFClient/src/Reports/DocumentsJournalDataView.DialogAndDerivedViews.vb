' Applies the documents journal's dialog values to its view, and defines three views built on the
' same data-view framework. ApplyParams copies dialog values into the journal view. Each filter is
' copied only when the view's journal-kind flags show that filter applies. A validation handler
' checks each date period before the dialog closes. ChildDocsDataView and
' DocumentsJournalDataViewWithJumpTo reuse the journal with fixed constructor arguments.
' QWAvailabilityListDataView keeps its filters as named parameters, pushes them to its provider
' before loading and can act as a drop-down source keyed by MTCode.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common.CommonConst
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports DevExpress.Data
Imports DevExpress.Data.Filtering

Namespace Reports
Partial Public Class DocumentsJournalDataView
    Inherits DataView(Of DocumentsJournalDataProvider.DataRow, BusinessObjectsServer)

#Region " Dialog class "

    Partial Private Class DocumentsJournalShowDialog
        Inherits DataViewParametersDialogWindow

        ''' <summary>
        ''' The base call runs first. Each value is then read by its dialog key and assigned only
        ''' when the flags say the dialog offers that filter, so properties of filters that don't
        ''' apply keep their earlier values.
        ''' </summary>
        Public Overrides Sub ApplyParams(useParamValues As Boolean, isRefreshMode As Boolean)
            MyBase.ApplyParams(useParamValues, isRefreshMode)
            With mDataView
                .DateBegin = DirectCast(MyBase.Value("DateBegin"), Date?)
                .DateEnd = DirectCast(MyBase.Value("DateEnd"), Date?)
                ' The deletion period is read only for the deleted-documents journal.
                If .IsDeletedDocJournal Then
                    .DelStartDate = DirectCast(MyBase.Value("DelStartDate"), Date?)
                    .DelEndDate = DirectCast(MyBase.Value("DelEndDate"), Date?)
                End If
                ' With bBlackList set, only the document period and any deletion period are
                ' applied; every other filter is skipped.
                If Not .bBlackList Then
                    ' DocType comes from "DocTypes" only when no flag excludes it. For example, a
                    ' view with both bInvoicesDocument and IsReceivedTaxInvoices set keeps its
                    ' current DocType.
                    If Not .bInvoicesDocument OrElse Not .IsReceivedTaxInvoices Then
                        If Not .bWGPayments AndAlso Not .bMTIncomeAndMTOverheadExp AndAlso Not .IsFASystemAmortDocs AndAlso Not .bTransportationDocuments AndAlso Not .IsECRCheckDocuments AndAlso Not .IsPurchaseOrderDocs AndAlso Not .IsSentInvoicesForPayment AndAlso Not .IsReconciliationStatementDoc Then
                            .DocType = DirectCast(MyBase.Value("DocTypes"), String)
                        End If
                    End If
                    If .IsShowFilterByCurrCode Then
                        .CurrCode = DirectCast(MyBase.Value("CurrCode"), String)
                    End If
                    ' Partner and state filters belong to the general journals. Purchase orders,
                    ' sent invoices and reconciliation statements are excluded here and take
                    ' PartnerCode in a later step, without DocState.
                    If Not .bWGPayments AndAlso Not .IsReceivedTaxInvoices AndAlso Not .IsPurchaseOrderDocs AndAlso Not .IsSentInvoicesForPayment AndAlso Not .IsReconciliationStatementDoc Then
                        If Not .IsFASystemAmortDocs AndAlso Not .bTransportationDocuments AndAlso Not .bWGDocument AndAlso Not .bHRDocument Then
                            .PartnerCode = DirectCast(MyBase.Value("PartnerCode"), String)
                        End If
                        ' The deleted-documents journal has no state filter. Extended is read only
                        ' for invoice or transportation journals.
                        If Not .IsDeletedDocJournal Then
                            .DocState = DirectCast(MyBase.Value("DocStates"), String)
                            If .bInvoicesDocument OrElse .bTransportationDocuments Then
                                .Extended = DirectCast(MyBase.Value("Extended"), Boolean)
                            End If
                        End If
                    End If
                    If .IsPurchaseOrderDocs OrElse .IsSentInvoicesForPayment OrElse .IsReconciliationStatementDoc Then
                        .PartnerCode = DirectCast(MyBase.Value("PartnerCode"), String)
                    End If
                    If .IsShowFilteringByMT Then
                        .MTCode = DirectCast(MyBase.Value("MTCode"), String)
                    End If
                    If .IsShowFilteringByEmplID Then
                        .EmplCode = DirectCast(MyBase.Value("EmplCode"), String)
                    End If
                    If .IsShowFilterByInvNum Then
                        .InvNumCode = DirectCast(MyBase.Value("InvNumCode"), String)
                    End If
                    ' ShowDC is read only on the first opening, not on a refresh, so a refresh
                    ' keeps the current ShowDC setting.
                    If Not isRefreshMode AndAlso .AllowOperation AndAlso Not .IsReceivedTaxInvoices Then
                        .ShowDC = CBool(MyBase.Value("ShowDC"))
                    End If
                End If
            End With
        End Sub

        ''' <summary>
        ''' Each period is checked only when both of its ends are filled in, so a period with an
        ''' open end passes without a check.
        ''' </summary>
        Private Sub ParametersDialogValidation(dialog As DialogWindow, args As DialogWindowValidationArgs) Handles Me.WindowValidation
            If dialog.Value("DateBegin") IsNot Nothing AndAlso dialog.Value("DateEnd") IsNot Nothing Then
                Settings.ValidateWrongPeriod(DirectCast(dialog.Value("DateBegin"), Date), DirectCast(dialog.Value("DateEnd"), Date), True)
            End If
            If mDataView.IsDeletedDocJournal AndAlso dialog.Value("DelStartDate") IsNot Nothing AndAlso dialog.Value("DelEndDate") IsNot Nothing Then
                Settings.ValidateWrongPeriod(DirectCast(dialog.Value("DelStartDate"), Date), DirectCast(dialog.Value("DelEndDate"), Date), True)
            End If
        End Sub

    End Class

#End Region

End Class

''' <summary>
''' Journal of documents linked to one base document. It shows no dialog and has no parameters, so
''' its only filter is the BaseISN placed on the provider.
''' </summary>
Public Class ChildDocsDataView
    Inherits DocumentsJournalDataView

    Private mBaseISN As System.Guid = New System.Guid()

    Public Sub New(BaseISN As System.Guid)
        MyBase.New("ALLDOCUMENT", "", TaxInvoiceTypes.ReturnBase, False)
        ' Clearing the inherited parameters leaves nothing for the user to set, which matches
        ' DialogSupported returning False.
        Parameters.Clear()
        mBaseISN = BaseISN
        ' BaseISN is written straight to the provider, because the empty
        ' ApplyParametersToDataProvider below never copies anything to it.
        DirectCast(DataProvider, DocumentsJournalDataProvider).BaseISN = mBaseISN
    End Sub

    Public Overrides Function Caption() As String
        ' The caption joins the base-document label with that document's type, date and number
        ' from the server.
        Return String.Format("{0}({1})", QuataVik.Core.Resources.BaseDoc, Main.BOS.CS().GetDocumentDescription(mBaseISN, DocumentDescriptionMode.TypeDateNum))
    End Function

    Public Overrides ReadOnly Property Name As String
        Get
            Return "ChildDocs"
        End Get
    End Property

    Public Overrides ReadOnly Property DialogSupported As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property AllowAdd As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Left empty so no parameter logic overwrites the provider state set in the constructor.
    ''' </summary>
    Protected Overrides Sub ApplyParametersToDataProvider()
    End Sub

End Class

''' <summary>
''' Journal that opens on a given period and type and selects one document, identified by ISN, after
''' its first load.
''' </summary>
Public Class DocumentsJournalDataViewWithJumpTo
    Inherits DocumentsJournalDataView

    Private ISN As System.Guid
    ''' <summary>
    ''' Ensures the selection by ISN happens only once; later reloads leave the user's focus alone.
    ''' </summary>
    Private firstTimeLoad As Boolean = True

    Public Sub New(ISN As System.Guid, DocType As DocumentType, StartDate As Date, EndDate As Date, Optional ReportType As String = "ALLDOCUMENT")
        MyBase.New(ReportType, "", TaxInvoiceTypes.ReturnBase, False)
        Me.ISN = ISN
        ' The hidden ISN column lets the "[ISN] = ?" criterion in AfterLoadData match rows.
        Columns.Add("ISN", QuataVik.Core.Resources.DocumentISN).Visible = False
        DateBegin = StartDate
        DateEnd = EndDate
        ' DocType is set only when this report type has a DocType parameter. The document type is
        ' first mapped to its visible type for that report.
        If Parameters.ContainsKey("DocType") Then
            Me.DocType = modDocumentWindow.DocTypeToVisibleType(DocType, ReportType)
        End If
    End Sub

    ''' <summary>
    ''' A refresh goes through the normal dialog. The first opening skips it and returns True, so
    ''' loading goes ahead with the period and type set in the constructor.
    ''' </summary>
    Protected Overrides Function ShowDialog(UseParamValues As Boolean, IsRefreshMode As Boolean) As Boolean
        If IsRefreshMode Then
            Return MyBase.ShowDialog(UseParamValues, IsRefreshMode)
        Else
            If Parameters.ContainsKey("DocType") Then
                mDocumentTypesDataView.LoadData()
            End If
            Return True
        End If
    End Function

    Protected Overrides Sub AfterLoadData(dvp As DataViewPanel)
        If firstTimeLoad Then
            firstTimeLoad = False
            ' The ISN is passed as a criteria parameter, not built into the criteria text.
            dvp.SelectByCondition(CriteriaOperator.Parse("[ISN] = ?", ISN), False, False, True, False)
            dvp.setFocus()
        End If
    End Sub

End Class

''' <summary>
''' Availability list filtered by date, department and responsible employee. It can also serve as a
''' drop-down list of MTCode values.
''' </summary>
Public Class QWAvailabilityListDataView
    Inherits DataView(Of QWAvailabilityListRow, BusinessObjectsServer)

    Public Sub New(AsOfDate As Date, FADep As String, EmplCode As String)
        ' The provider starts with the constructor values. The parameters mirror them, and
        ' ApplyParametersToDataProvider copies them again before each load.
        DataProvider = Main.BOS.Data().GetQWAvailabilityListDataProvider(AsOfDate, FADep, EmplCode)
        AddParameter("AsOfDate", QuataVik.Core.Resources.DateWord, AsOfDate, "", True, Nothing)
        AddParameter("FADep", QuataVik.Accountant.BusinessObjects.Resources.Resources.FADepartmentOut, FADep, "", True, Nothing)
        AddParameter("EmplCode", QuataVik.Core.Resources.Respons, EmplCode, "", True, Nothing)
        With Columns
            .Add("MTCode", QuataVik.Core.Resources.Code)
            .Add("Caption", QuataVik.Core.Resources.Name)
            .Add("UnitBrief", QuataVik.Accountant.BusinessObjects.Resources.Resources.QntUnit)
            Dim quantityColumn As DataViewColumn = .Add("Quantity", QuataVik.Core.Resources.Availability)
            ' The Quantity column shows its total in the footer.
            quantityColumn.FooterSum = True
            DirectCast(quantityColumn, QuataVik.Core.DataColumn).Format = DecimalExtension.GetCurrencyFormat(14, 4)
            ' The Account column is added only when the department or the employee is blank. For
            ' example, FADep "" with an EmplCode filled in still adds it.
            If String.IsNullOrWhiteSpace(FADep) OrElse String.IsNullOrWhiteSpace(EmplCode) Then
                .Add("MTAccCode", QuataVik.Core.Resources.Account)
            End If
            .Add("Group", QuataVik.Core.Resources.Group)
            .Add("Description", QuataVik.Core.Resources.Specification)
        End With
    End Sub

    ''' <summary>
    ''' AsOfDate, FADep and EmplCode read and write the named parameters directly, so the values
    ''' shown in the dialog and those sent to the provider stay in step.
    ''' </summary>
    Public Property AsOfDate As Date
        Get
            Return CDate(Parameters("AsOfDate").Value)
        End Get
        Set(value As Date)
            Parameters("AsOfDate").Value = value
        End Set
    End Property

    Public Property FADep As String
        Get
            Return CStr(Parameters("FADep").Value)
        End Get
        Set(value As String)
            Parameters("FADep").Value = value
        End Set
    End Property

    Public Property EmplCode As String
        Get
            Return CStr(Parameters("EmplCode").Value)
        End Get
        Set(value As String)
            Parameters("EmplCode").Value = value
        End Set
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return "QWAvailabilityList"
        End Get
    End Property

    Public Overrides Function Caption() As String
        Return QuataVik.Accountant.BusinessObjects.Resources.Resources.ShortLifeItems
    End Function

    ''' <summary>
    ''' Copies the current parameter values to the provider, so filters changed since construction
    ''' take effect on the next load.
    ''' </summary>
    Protected Overrides Sub ApplyParametersToDataProvider()
        Dim provider As QWAvailabilityListDataProvider = DirectCast(DataProvider, QWAvailabilityListDataProvider)
        provider.AsOfDate = AsOfDate
        provider.FADep = FADep
        provider.EmplCode = EmplCode
    End Sub

    Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
        With dvp
            ' Sorts by MTCode only when the panel has no sort yet, so a sort the user chose is
            ' kept.
            If Not .IsSorted Then
                .ColumnSortOrder("MTCode") = DevExpress.Data.ColumnSortOrder.Ascending
            End If
        End With
    End Sub

    Protected Overrides ReadOnly Property DropDownSupported As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' As a drop-down, each item's value is MTCode, limited to 20 characters, and its comment is
    ''' Caption, both read from the loaded Data row at the given index.
    ''' </summary>
    Protected Overrides Function ValueMemberLength() As Short
        Return 20
    End Function

    Protected Overrides Function ValueMember(Index As Integer) As String
        Return Data(Index).MTCode
    End Function

    Protected Overrides Function CommentMember(Index As Integer) As String
        Return Data(Index).Caption
    End Function

End Class

End Namespace
