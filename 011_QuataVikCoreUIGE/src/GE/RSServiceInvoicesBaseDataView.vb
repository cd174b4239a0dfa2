' Lists invoices fetched from the RS service, either received or sent depending on the constructor
' flag, filtered by a registration period and an optional operation period. The constructor picks
' the data provider and declares the four date parameters and the grid columns, and the typed date
' properties read and write those parameters. ShowDialog lets the user edit them and
' ParametersDialogValidation checks the periods. ApplyParametersToDataProvider then turns them
' into a fresh InvoicesRequest on the provider, and BeforeLoadData sets a default sort when the
' user has none.
Namespace GE
''' <summary>
''' Declared MustInherit, so a concrete subclass is needed to show the journal.
''' </summary>
Public MustInherit Class RSServiceInvoicesBaseDataView
    Inherits DataView(Of eInvoicing.InvoicesResponseRow, QuataVik.Core.BusinessObjectsServerBase)
    ''' <summary>
    ''' When False, the first ShowDialog call skips the dialog and loads with the constructor's
    ''' default period; a refresh still shows the dialog.
    ''' </summary>
    Private mShowIntialDialog As Boolean
    ''' <summary>
    ''' Selects received (True) or sent (False) invoices; it drives the provider, the tax ID column
    ''' label and both captions.
    ''' </summary>
    Private mReceivedInvoices As Boolean

    Public Sub New(IdentityProvider As RSIdentityProvider, Optional ShowIntialDialog As Boolean = True, Optional ReceivedInvoices As Boolean = False)
        MyBase.New()
        mShowIntialDialog = ShowIntialDialog
        mReceivedInvoices = ReceivedInvoices

        ' The identity getter is passed as a delegate and not called here, so the provider can
        ' obtain the RS identity itself when it needs it.
        DataProvider = QuataVik.Core.GE.Common.GECommon.BOSExtension.GetRSServiceInvoicesDataProvider(ReceivedInvoices, AddressOf IdentityProvider.GetRSIdentity)
        ' The registration period defaults to the hosting environment's working period; the
        ' operation period starts empty, which later means no operation-date filter.
        AddParameter("RegDateBegin", QuataVik.Core.Resources.DatePeriodBegin, Settings.HostingEnvironment.DateBegin, "dd/MM/yy", True)
        AddParameter("RegDateEnd", QuataVik.Core.Resources.DatePeriodEnd, Settings.HostingEnvironment.DateEnd, "dd/MM/yy", True)
        AddParameter("OpDateBegin", QuataVik.Core.Resources.DatePeriodBegin, Nothing, "dd/MM/yy", True)
        AddParameter("OpDateEnd", QuataVik.Core.Resources.DatePeriodEnd, Nothing, "dd/MM/yy", True)

        With Columns
            .Add("RegistrationDate", QuataVik.Core.GE.Resources.RegistrationDate).Format = "dd/MM/yy HH:mm"
            .Add("OperationDate", QuataVik.Core.GE.Resources.OperationDate).Format = "dd/MM/yy HH:mm"
            .Add("Series", QuataVik.Core.Resources.TaxInvoiceSeries)
            .Add("InvoiceNumber", QuataVik.Core.GE.Resources.InvoiceN)
            .Add("InvoiceID", QuataVik.Core.GE.Resources.InvoiceID)
            .Add("StatusCaption", QuataVik.Core.GE.Resources.RSInvoiceStatus)
            ' The counterparty tax ID column is labelled supplier for received invoices and buyer
            ' for sent ones.
            .Add("saIdentNo", If(mReceivedInvoices, QuataVik.Core.GE.Resources.SupplierTaxID, QuataVik.Core.GE.Resources.BuyerTaxID))
            .Add("OrgName", QuataVik.Core.Resources.Name)
            ' Only the amount column gets a footer total.
            .Add("FullAmount", QuataVik.Core.Resources.Summa).FooterSum = True
            .Add("IsImportedToOurSystemFromRS", QuataVik.Core.GE.Resources.IsImportedToOurSystemFromRS)
            .Add("WasRefused", QuataVik.Core.GE.Resources.RSRefused)
            .Add("Notes", QuataVik.Core.Resources.Comment)
            .Add("AgreemDate", QuataVik.Core.GE.Resources.AgreemDate).Format = "dd/MM/yy HH:mm"
        End With
    End Sub

    Public Overrides Function Caption() As String
        ' The caption is the journal name followed by the current registration period, so it
        ' changes after each dialog.
        Return If(mReceivedInvoices, QuataVik.Core.GE.Resources.RSServiceReceivedInvoicesJournal, QuataVik.Core.GE.Resources.RSServiceSentInvoicesJournal) & " " & RegDateBegin.FormatDDMMYY & " - " & RegDateEnd.FormatDDMMYY
    End Function
    Public Overrides ReadOnly Property Name As String
        Get
            Return "RSServiceInvoicesJournal"
        End Get
    End Property
    Public Overrides ReadOnly Property HelpID As String
        Get
            Return "Documents_RSGEImportInvoice"
        End Get
    End Property

    Public Overrides ReadOnly Property LoadingIndication As LoadIndication
        Get
            Return LoadIndication.Allways
        End Get
    End Property

    ''' <summary>
    ''' Typed wrappers over the parameter collection: ShowDialog writes through them and
    ''' ApplyParametersToDataProvider reads them, so the parameter names here must match those added
    ''' in the constructor.
    ''' </summary>
    Public Property RegDateBegin As DateTime
        Get
            Return Parameters("RegDateBegin").Value
        End Get
        Set(ByVal value As DateTime)
            Parameters("RegDateBegin").Value = value
        End Set
    End Property
    Public Property RegDateEnd As DateTime
        Get
            Return Parameters("RegDateEnd").Value
        End Get
        Set(ByVal value As DateTime)
            Parameters("RegDateEnd").Value = value
        End Set
    End Property
    ''' <summary>
    ''' Nullable because an empty operation date means no filter on that end.
    ''' </summary>
    Public Property OpDateBegin As Date?
        Get
            Return Parameters("OpDateBegin").Value
        End Get
        Set(ByVal value As Date?)
            Parameters("OpDateBegin").Value = value
        End Set
    End Property
    Public Property OpDateEnd As Date?
        Get
            Return Parameters("OpDateEnd").Value
        End Get
        Set(ByVal value As Date?)
            Parameters("OpDateEnd").Value = value
        End Set
    End Property


    Public Overrides ReadOnly Property DialogSupported As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Function ShowDialog(ByVal UseParamValues As Boolean, ByVal IsRefreshMode As Boolean) As Boolean
        ' On the first load with the initial dialog disabled, this returns True without asking, so
        ' the constructor defaults are used; refreshes always show the dialog.
        If Not IsRefreshMode AndAlso Not mShowIntialDialog Then Return True
        Dim DlgWin As New DialogWindow
        With DlgWin
            .Caption = If(mReceivedInvoices, QuataVik.Core.GE.Resources.RSServiceReceivedInvoicesJournal, QuataVik.Core.GE.Resources.RSServiceSentInvoicesJournal)
            .Name = Name
            .HelpId = HelpID
            Dim RegPeriodGroup = .AddHorizontalLayoutGroup(Nothing)
            ' The store-values button is offered only on the first opening, not on refresh.
            If Not IsRefreshMode Then
                .AddStoreValuesButton(RegPeriodGroup)
            End If
            Dim RegBegin = .AddDateControl(RegPeriodGroup, "RegDateBegin", QuataVik.Core.GE.Resources.RegistrationPeriod)
            ' UseParamValues chooses between the current parameter values and the hosting
            ' environment defaults; the operation dates fall back to empty instead.
            RegBegin.EditValue = If(UseParamValues, RegDateBegin, Settings.HostingEnvironment.DateBegin)
            Dim RegEnd = .AddDateControl(RegPeriodGroup, "RegDateEnd")
            RegEnd.EditValue = If(UseParamValues, RegDateEnd, Settings.HostingEnvironment.DateEnd)
            .AddSpecialDateButton(RegPeriodGroup, RegBegin, RegEnd)

            Dim OpPeriodGroup = .AddHorizontalLayoutGroup
            Dim OpBegin = .AddDateControl(OpPeriodGroup, "OpDateBegin", QuataVik.Core.GE.Resources.OperationPeriod, , False, True)
            OpBegin.EditValue = If(UseParamValues, OpDateBegin, Nothing)
            Dim OpEnd = .AddDateControl(OpPeriodGroup, "OpDateEnd", , , False, True)
            OpEnd.EditValue = If(UseParamValues, OpDateEnd, Nothing)
            .AddSpecialDateButton(OpPeriodGroup, OpBegin, OpEnd)

            ' Validation runs on confirm. The values are copied back to the parameters only if the
            ' dialog returns True, so a cancel leaves them untouched.
            AddHandler .WindowValidation, AddressOf ParametersDialogValidation
            If DlgWin.ShowDialog Then
                RegDateBegin = .Value("RegDateBegin")
                RegDateEnd = .Value("RegDateEnd")
                OpDateBegin = .Value("OpDateBegin")
                OpDateEnd = .Value("OpDateEnd")
                Return True
            Else
                Return False
            End If

        End With
    End Function

    Private Sub ParametersDialogValidation(dialog As DialogWindow, args As DialogWindowValidationArgs)
        ' The registration period is always checked; the operation period only when both ends are
        ' filled, matching ApplyParametersToDataProvider, which ignores a half-filled operation
        ' period.
        Settings.ValidateWrongPeriod(dialog.Value("RegDateBegin"), dialog.Value("RegDateEnd"), True)

        If (dialog.Value("OpDateBegin") IsNot Nothing AndAlso dialog.Value("OpDateEnd") IsNot Nothing) Then
            Settings.ValidateWrongPeriod(dialog.Value("OpDateBegin"), dialog.Value("OpDateEnd"), True)
        End If
    End Sub

    Protected Overrides Sub ApplyParametersToDataProvider()
        With DirectCast(DataProvider, QuataVik.Core.GE.RSServiceInvoicesDataProvider)
            ' A new request is built on each apply, so no value from an earlier load carries over.
            .Request = New eInvoicing.InvoicesRequest
            .Request.DateStart = RegDateBegin
            ' The end is moved one day later so that registrations during the chosen last day fall
            ' inside the range; for example, an end on the 15th at 00:00 becomes the 16th at
            ' 00:00.
            .Request.DateEnd = RegDateEnd.AddDays(1)
            If OpDateBegin.HasValue AndAlso OpDateEnd.HasValue Then
                ' Operation dates are widened to whole months. A start on the 17th of month 3
                ' becomes the 1st of month 3, and an end in month 5 becomes the 1st of month 6
                ' minus one second, the last second of month 5. DateSerial rolls month 13 into
                ' January of the next year, so December works.
                .Request.OperationDateStart = DateSerial(OpDateBegin.Value.Year, OpDateBegin.Value.Month, 1)
                .Request.OperationDateEnd = DateSerial(OpDateEnd.Value.Year, OpDateEnd.Value.Month + 1, 1).AddSeconds(-1)
            Else
                ' With either operation date empty, the request gets the full range given by
                ' minOPDate and maxOPDate.
                .Request.OperationDateStart = CommonConstants.minOPDate
                .Request.OperationDateEnd = CommonConstants.maxOPDate
            End If
        End With

    End Sub

    Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
        With dvp
            ' The newest invoice IDs come first by default, but a sort the user has already set is
            ' kept.
            If Not .IsSorted Then
                .ColumnSortOrder("InvoiceID") = DevExpress.Data.ColumnSortOrder.Descending
            End If
        End With
    End Sub


End Class
End Namespace
