' Shows a depreciation calculation report for fixed assets, split by asset group, in either a
' summary mode or a details mode chosen by the Details constructor argument. In summary mode the
' period, group and calculation come from the view's parameters, which the nested dialog fills
' before loading. In details mode they come from values fixed in the constructor, and no dialog
' appears. ApplyParametersToDataProvider copies whichever set applies into the data provider, and
' BeforeLoadData shows only the columns that suit the mode. From a summary row the user can open a
' details view for its group, or write the groups' end values back as opening values for the end
' year.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports QuataVik.Core.Common
Imports QuataVik.Core.UI
Imports QuataVik.Core.WPFClient.Common
Imports QuataVik.Core.WPFClient.Controls
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Data
Imports QuataVik.Core
Imports QuataVik.Core.Reporting
Imports QuataVik.Accountant.BusinessObjects.Reports

Namespace Reports
Public Class FANewDepCalcDataView : Inherits DataView(Of FANewDepCalcRow, BusinessObjectsServer)

#Region "Fields"

    'Ֆայլ->Նոր->Տեսակներին բաժանված ամորտիզացիոն հաշվարկ
    'Ֆայլ->Նոր->Տեսակների մանրամասն ամորտիզացիոն հաշվարկ

    Private Shared mFACalculationsDataView As FACalculationsDataView 'Shared -ի պահատում է միայն մեկ տեղում անկախ նրանից նախորդ օբյեկտը կա թե ոչ
    ''' <summary>
    ''' Supplies the choices both for the FAGroup parameter and for the dialog's multi-select group
    ''' list.
    ''' </summary>
    Private mFAGroupDataView As Directories.FAGroupsDataView
    ''' <summary>
    ''' mFAGroup, mCalc, mStartDate and mEndDate are read only in details mode; a date passed as
    ''' Nothing leaves the field at Date's default value.
    ''' </summary>
    Private mFAGroup As String = ""
    Private mCalc As String = ""
    Private mDetails As Boolean
    Private mStartDate, mEndDate As Date

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Summary mode is constructed with no arguments. myFuncShowFADetails passes a group, True and
    ''' the current period and calculation to build a details view.
    ''' </summary>
    Public Sub New(Optional ByVal FAGroup As String = "", Optional ByVal Details As Boolean = False, Optional ByVal Calc As String = "", Optional ByVal StartDate As Date? = Nothing, Optional ByVal EndDate As Date? = Nothing)
        MyBase.New()
        mDetails = Details
        mFAGroup = FAGroup
        mCalc = Calc
        If StartDate IsNot Nothing Then
            mStartDate = StartDate
        End If
        If EndDate IsNot Nothing Then
            mEndDate = EndDate
        End If
        mFAGroupDataView = New FAGroupsDataView
        ' Each new instance replaces the shared calculations view, and the nested dialog reads
        ' this shared field directly for its Calc list.
        mFACalculationsDataView = New FACalculationsDataView
        mFACalculationsDataView.GetRowByValue("1")
        ' The provider is requested with the same Details flag, so the row source differs between
        ' the two modes.
        DataProvider = _
            BOS.Data().GetFANewDepCalcDataProvider(Details)

        ' Both dates start as today until the dialog or the StartDate and EndDate properties
        ' change them.
        AddParameter("StartDate", Core.Resources.DatePeriodBegin, Date.Today)
        AddParameter("EndDate", Core.Resources.DatePeriodEnd, Date.Today)
        ' The FAGroup parameter exists only when no fixed group was given. That is why details
        ' mode reads mFAGroup instead of the FAGroup property, which would look up a parameter
        ' that is not registered.
        If String.IsNullOrWhiteSpace(mFAGroup) Then
            AddParameter("FAGroup", BusinessObjects.Resources.Resources.FAGroup, "", "", , mFAGroupDataView)
        End If
        AddParameter("Calc", BusinessObjects.Resources.Resources.FACalculation, "", "", , mFACalculationsDataView)

        ' FooterSum adds a total under each quantity or sum column. All columns are registered
        ' here, and BeforeLoadData decides which are visible.
        With Columns
            .Add("InvNum", BusinessObjects.Resources.Resources.FAInvNum)
            .Add("FAGroup", BusinessObjects.Resources.Resources.FAGroup)
            .Add("Caption", Core.Resources.Name)
            .Add("DepPercent", BusinessObjects.Resources.Resources.FADepPercentShort)
            .Add("NewFAQty", BusinessObjects.Resources.Resources.FAInitQty).FooterSum = True
            .Add("InitValue", BusinessObjects.Resources.Resources.FAInitSumm).FooterSum = True
            .Add("FAGroupIncomeSumm", BusinessObjects.Resources.Resources.FAGroupIncomeSumm).FooterSum = True
            .Add("FAGroupRecSumm", BusinessObjects.Resources.Resources.FAGroupRecSumm).FooterSum = True
            .Add("FAGroupOffQty", BusinessObjects.Resources.Resources.FAGroupOffQty).FooterSum = True
            .Add("FAGroupOffSumm", BusinessObjects.Resources.Resources.FAGroupOffSumm).FooterSum = True
            .Add("FAGroupOffSumm1", BusinessObjects.Resources.Resources.FAGroupOffSumm1).FooterSum = True
            .Add("FAGroupPrtLIQSumm", BusinessObjects.Resources.Resources.FAGroupPrtLiqSumm).FooterSum = True
            .Add("FAGroupPrtLIQSumm1", BusinessObjects.Resources.Resources.FAGroupPrtLiqSumm1).FooterSum = True
            .Add("FAGroupPrtLIQQty", BusinessObjects.Resources.Resources.FAGroupPrtLiqQty).FooterSum = True
            .Add("FAGroupPrtLIQInitSum", BusinessObjects.Resources.Resources.FAGroupPrtLiqInitSumm).FooterSum = True
            .Add("FAGroupDepSumm", BusinessObjects.Resources.Resources.FAGroupDepSumm).FooterSum = True
            .Add("EndVAlue", BusinessObjects.Resources.Resources.FAGroupEndValue).FooterSum = True
        End With
    End Sub


#End Region

#Region "Shared Functions"

    ''' <summary>
    ''' The summary caption joins the group-report title, the formatted period and a suffix: " ("
    ''' plus FAFinancial when Calc is "1", FATax for any other non-empty code, and nothing when Calc
    ''' is blank. The details caption is only the FADetails text.
    ''' </summary>
    Public Overrides Function Caption() As String
        If mDetails Then
            Return BusinessObjects.Resources.Resources.FADetails
        Else
            Return InnerCaption & " " & StartDate.FormatDDMMYY & " - " & EndDate.FormatDDMMYY & If(String.IsNullOrWhiteSpace(Calc), "", " (" & If(Calc = "1", BusinessObjects.Resources.Resources.FAFinancial, BusinessObjects.Resources.Resources.FATax) & ")")
        End If
    End Function

#End Region

#Region "Properties"

    Private ReadOnly Property InnerCaption() As String
        Get
            Return BusinessObjects.Resources.Resources.FANewDepCalcByGroup
        End Get
    End Property

    Public Overrides ReadOnly Property HelpID() As String
        Get
            Return "FixedAssets_Reports_AmortisationByGroups"
        End Get
    End Property

    ''' <summary>
    ''' Each mode gets its own name, which MyShowDialog also gives to the dialog window.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            If mDetails Then
                'Ֆայլ->Նոր->Տեսակների մանրամասն ամորտիզացիոն հաշվարկ
                Return "FANewDepCalcDetails"
            Else
                'Ֆայլ->Նոր->Տեսակներին բաժանված ամորտիզացիոն հաշվարկ
                Return "FANewDepCalc"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property DialogSupported() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property LoadingIndication() As LoadIndication
        Get
            Return LoadIndication.Allways
        End Get
    End Property

#End Region

#Region "Public Properies & Functions"

    ''' <summary>
    ''' These four properties read and write the Parameters collection directly, so they work only
    ''' after the constructor has added the matching parameter.
    ''' </summary>
    Public Property StartDate() As Date
        Get
            Return Parameters("StartDate").Value
        End Get
        Set(ByVal value As Date)
            Parameters("StartDate").Value = value
        End Set
    End Property

    Public Property EndDate() As Date
        Get
            Return Parameters("EndDate").Value
        End Get
        Set(ByVal value As Date)
            Parameters("EndDate").Value = value
        End Set
    End Property

    Public Property FAGroup() As String
        Get
            Return Parameters("FAGroup").Value
        End Get
        Set(ByVal Value As String)
            Parameters("FAGroup").Value = Value
        End Set
    End Property

    Public Property Calc() As String
        Get
            Return Parameters("Calc").Value
        End Get
        Set(ByVal Value As String)
            Parameters("Calc").Value = Value
        End Set
    End Property

#End Region

#Region "Protected Properties & Functions"

    ''' <summary>
    ''' In details mode no dialog is shown and True is returned, so loading goes ahead with the
    ''' constructor values. The dialog object is still created, but only summary mode uses it.
    ''' </summary>
    Protected Overloads Overrides Function ShowDialog( _
        ByVal UseParamValues As Boolean, ByVal IsRefreshMode As Boolean) As Boolean
        Dim D As New FANewDepCalcDialog(Me)
        If Not mDetails Then
            Return D.MyShowDialog(UseParamValues, IsRefreshMode)
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' The provider is cast to FANewDepCalcReportDataProvider, so GetFANewDepCalcDataProvider must
    ''' return that type in both modes.
    ''' </summary>
    Protected Overrides Sub ApplyParametersToDataProvider()
        With CType(DataProvider, FANewDepCalcReportDataProvider)
            If mDetails Then
                .StartDate = mStartDate
                .EndDate = mEndDate
                .FAGroup = mFAGroup
                .Calc = mCalc
            Else
                .StartDate = StartDate
                .EndDate = EndDate
                .FAGroup = FAGroup
                .Calc = Calc
            End If
        End With
    End Sub

    ''' <summary>
    ''' Details mode shows InvNum and hides the quantity, write-off, partial liquidation,
    ''' depreciation and end value columns. Summary mode does the reverse. FAGroup, Caption,
    ''' DepPercent, FAGroupIncomeSumm and FAGroupRecSumm are never toggled here.
    ''' </summary>
    Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
        With dvp
            .ColumnVisible("InvNum") = mDetails
            .ColumnVisible("NewFAQty") = Not mDetails
            .ColumnVisible("InitValue") = Not mDetails
            .ColumnVisible("FAGroupOffQty") = Not mDetails
            .ColumnVisible("FAGroupOffSumm") = Not mDetails
            .ColumnVisible("FAGroupOffSumm1") = Not mDetails
            .ColumnVisible("FAGroupPrtLIQSumm") = Not mDetails
            .ColumnVisible("FAGroupPrtLIQSumm1") = Not mDetails
            .ColumnVisible("FAGroupPrtLIQQty") = Not mDetails
            .ColumnVisible("FAGroupPrtLIQInitSum") = Not mDetails
            .ColumnVisible("FAGroupDepSumm") = Not mDetails
            .ColumnVisible("EndVAlue") = Not mDetails
            ' A default sort on InvNum is applied only while the user has no sort of their own, so
            ' a user-chosen order survives reloads.
            If Not .IsSorted Then .ColumnSortOrder("InvNum") = DevExpress.Data.ColumnSortOrder.Ascending
        End With
    End Sub

    ''' <summary>
    ''' Add, Edit, View and CreateCopy are overridden with empty bodies, so these base commands do
    ''' nothing for the report's rows.
    ''' </summary>
    Public Overrides Sub Add()
    End Sub

    Public Overrides Sub Edit()
    End Sub

    Public Overrides Sub View()
    End Sub

    Public Overrides Sub CreateCopy()
    End Sub

    Protected Overrides ReadOnly Property DropDownSupported() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Context functions exist only in summary mode and only once a panel exists. Each one is added
    ''' only if the user has access to the matching navigation command, and the separator is added
    ''' only together with ShowDetails.
    ''' </summary>
    Protected Overrides Sub InitContextFunctions()
        If mDetails OrElse CurrentViewPanel Is Nothing Then Exit Sub
        With CurrentViewPanel
            If BOS.UserAccess(SubSystemTypes.FixedAssetsSS, NavigationBarCommands.FADocumentsJournal, True) Then
                .AddContextSeparator("ContextFunctions")
                .AddContextFunction("ContextFunctions", "ShowDetails", BusinessObjects.Resources.Resources.FADetails, AddressOf myFuncShowFADetails)
            End If
            If BOS.UserAccess(SubSystemTypes.FixedAssetsSS, NavigationBarCommands.FAInitValues, True) Then
                .AddContextFunction("ContextFunctions", "FillFAGroupsInitValues", BusinessObjects.Resources.Resources.FillFAGroupsInitValuesFromDepCalc, AddressOf myFuncFillFAGroupsInitValues)
            End If
        End With
    End Sub

#End Region

#Region "Private Procedures & Functions"

    ''' <summary>
    ''' Opens a details view for the focused row's group. It uses this view's current Calc,
    ''' StartDate and EndDate parameter values, and its operations are allowed only with access to
    ''' the FANewDepCalcReport command.
    ''' </summary>
    Private Sub myFuncShowFADetails()
        Dim r As FANewDepCalcRow = CurrentViewPanel.FocusedRow
        If r Is Nothing Then Exit Sub
        Dim p As FANewDepCalcReportDataProvider = DataProvider
        Dim c As String = p.Calc
        Dim sd As Date = p.StartDate
        Dim ed As Date = p.EndDate
        Dim f As New FANewDepCalcDataView(r.FAGroup, True, Calc, StartDate, EndDate)
        f.AllowOperation = BOS.UserAccess(SubSystemTypes.FixedAssetsSS, NavigationBarCommands.FANewDepCalcReport, False)
        f.Show(False, True)
    End Sub

    ''' <summary>
    ''' Builds a map from group to end value and passes it to the server with the end date's year.
    ''' For example, an EndDate in 2024 fills the opening values for 2024.
    ''' </summary>
    Private Sub myFuncFillFAGroupsInitValues()
        If CurrentViewPanel Is Nothing Then Exit Sub
        Dim p As FANewDepCalcReportDataProvider = DataProvider
        Dim dicFAGroupInitValues As New Dictionary(Of String, Decimal)
        Dim FAGroupEndValueList As List(Of FANewDepCalcRow)
        Dim Key As FANewDepCalcRow.FANewDepCalcRowKey
        Dim vnum As Integer = EndDate.Year
        With CurrentViewPanel
            If .GetSelectedAny Then
                ' Each selected row's group is looked up through GetUpdatedRows, and the first
                ' returned row with the same group supplies EndVAlue. Two selected rows with the
                ' same group would make Dictionary.Add throw an ArgumentException.
                For Each r As FANewDepCalcRow In .GetSelectedRows(Of FANewDepCalcRow)
                    Key = New FANewDepCalcRow.FANewDepCalcRowKey()
                    Key.FAGroup = r.FAGroup
                    FAGroupEndValueList = p.GetUpdatedRows(Key)
                    If FAGroupEndValueList Is Nothing Then Continue For
                    For Each e As FANewDepCalcRow In FAGroupEndValueList
                        If e.FAGroup = r.FAGroup Then
                            dicFAGroupInitValues.Add(e.FAGroup, e.EndVAlue)
                            Exit For
                        End If
                    Next
                Next
            Else
                ' With nothing selected, only the focused row is used. If there is no focused row,
                ' the map stays empty.
                Dim r As FANewDepCalcRow = .FocusedRow
                If r IsNot Nothing Then
                    Key = New FANewDepCalcRow.FANewDepCalcRowKey()
                    Key.FAGroup = r.FAGroup
                    FAGroupEndValueList = p.GetUpdatedRows(Key)
                    If FAGroupEndValueList IsNot Nothing Then
                        For Each e As FANewDepCalcRow In FAGroupEndValueList
                            If e.FAGroup = r.FAGroup Then
                                dicFAGroupInitValues.Add(e.FAGroup, e.EndVAlue)
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If
            ' This runs even when the map is empty, for example when no row was found.
            BOS.CS().FillFAGroupsInitValues(dicFAGroupInitValues, vnum)
        End With
    End Sub

#End Region

#Region "Nested Types"

    ''' <summary>
    ''' Holds the date controls and the validation state for one run of MyShowDialog. The window
    ''' actually shown is the separate DialogWindow built inside that method.
    ''' </summary>
    Private Class FANewDepCalcDialog : Inherits DialogWindow

#Region "Fields"

        Private FANewDepCalcDataView As FANewDepCalcDataView
        Private DStart As DateEditControl
        Private WithEvents DEnd As DateEditControl
        ''' <summary>
        ''' This is read once, when the dialog object is created. It is the earliest end date
        ''' allowed, and its year is checked for first-year opening values.
        ''' </summary>
        Private dNewDepCalcDate As Date = BOS.Params.FANewDepCalcDate.Value
        ''' <summary>
        ''' This flag is False after a validation that found missing opening values. MyShowDialog
        ''' reads it when the dialog is cancelled.
        ''' </summary>
        Private bExistFAInitValues As Boolean

#End Region

#Region "Constructors"

        Public Sub New(ByVal DataView As FANewDepCalcDataView)
            MyBase.New()
            Me.FANewDepCalcDataView = DataView
        End Sub

#End Region

#Region "Public Functions"

        ''' <summary>
        ''' On OK, writes the chosen values back into the view's parameters and returns True. On
        ''' cancel, returns False, and first opens the opening-values view if validation had found
        ''' them missing.
        ''' </summary>
        Friend Overloads Function MyShowDialog(ByVal UseParamValues As Boolean, ByVal IsRefreshMode As Boolean) As Boolean
            Dim dlg As New DialogWindow()
            dlg.Caption = FANewDepCalcDataView.InnerCaption
            dlg.Name = FANewDepCalcDataView.Name
            dlg.HelpId = FANewDepCalcDataView.HelpID
            Dim G As LayoutGroup = dlg.AddHorizontalLayoutGroup()
            If Not IsRefreshMode Then
                ' The store-values button is offered only on a first show, not when refreshing.
                dlg.AddStoreValuesButton(G)
            End If
            DStart = dlg.AddDateControl(G, "StartDate", Core.Resources.DatePeriod)
            With DStart
                ' The start date cannot be edited by hand. DEnd_EditValueChanged sets it to 1
                ' January of the end date's year.
                .EditValue = If(UseParamValues, FANewDepCalcDataView.StartDate, Settings.HostingEnvironment.DateBegin)
                .IsReadOnly = True
            End With
            DEnd = dlg.AddDateControl(G, "EndDate", "")
            With DEnd
                .EditValue = If(UseParamValues, FANewDepCalcDataView.EndDate, Settings.HostingEnvironment.DateEnd)
            End With
            With dlg
                .AddMultiSelectDropDownControl("FAGroup", BusinessObjects.Resources.Resources.FAGroup, FANewDepCalcDataView.mFAGroupDataView).SelectedString = If(UseParamValues, FANewDepCalcDataView.FAGroup, String.Empty)
                ' Without stored parameter values, the group starts empty and the calculation
                ' defaults to code "1".
                .AddDropDownControl("Calc", BusinessObjects.Resources.Resources.FACalculation, mFACalculationsDataView).Code = If(UseParamValues, FANewDepCalcDataView.Calc, "1")
            End With
            ' The flag is reset before each show, so a cancel without a failed validation does not
            ' open the opening-values view.
            Me.bExistFAInitValues = True
            AddHandler dlg.WindowValidation, AddressOf Me.StartRemExistValidatetion

            If dlg.ShowDialog() Then
                FANewDepCalcDataView.StartDate = dlg.Value("StartDate")
                FANewDepCalcDataView.EndDate = dlg.Value("EndDate")
                ' The chosen group is copied back only when the view has no fixed group, because
                ' only then does the FAGroup parameter exist.
                If String.IsNullOrWhiteSpace(FANewDepCalcDataView.mFAGroup) Then
                    FANewDepCalcDataView.FAGroup = dlg.Value("FAGroup")
                End If
                FANewDepCalcDataView.Calc = dlg.Value("Calc")
                Return True
            Else
                ' A failed end-date check leaves the flag True. Only a failed opening-value check
                ' leads to the opening-values view on cancel.
                If Me.bExistFAInitValues = False Then
                    With New FAInitValuesDataView()
                        .AllowOperation = BOS.UserAccess(SubSystemTypes.FixedAssetsSS, NavigationBarCommands.FAInitValues, False)
                        .Show(False, False)
                    End With
                End If

                Return False
            End If
        End Function

        ''' <summary>
        ''' Runs when the user confirms. Checks in order: the end date must not be before the
        ''' FANewDepCalcDate parameter, opening values must exist for the
        ''' start date's year, then for the year of the FANewDepCalcDate parameter. Any exception
        ''' blocks the dialog from closing, and the flag remembers the failure for MyShowDialog.
        ''' </summary>
        Private Sub StartRemExistValidatetion(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)

            ' The end-date check runs first. If it throws, the opening-value checks and the flag
            ' are left untouched.
            If DEnd.EditValue < dNewDepCalcDate Then
                Throw New ASException(String.Format(BusinessObjects.Resources.Resources.ValidFANewDepCalcDate, dNewDepCalcDate.FormatDDMMYY))
            End If

            'Ստուգվում է նախորդ տարվա միջինացված տարեսկզբի փաստագրի գոյությունը
            bExistFAInitValues = BOS.CS.ExistFAGroupInitValueByYear(CShort(DStart.EditValue.Value.Year))

            If Not bExistFAInitValues Then
                Throw New ASException(String.Format(BusinessObjects.Resources.Resources.ValidFAInitValues, DStart.EditValue.Value.Year))
            Else
                ' This second check runs only after the start year's opening values were found, so
                ' a False here means only the first-year values are missing.
                bExistFAInitValues = BOS.CS.ExistFAGroupInitValueForFirstYear(CShort(dNewDepCalcDate.Year))

                If Not bExistFAInitValues Then
                    Throw New ASException(String.Format(BusinessObjects.Resources.Resources.ValidFAFirstYearInitValues, dNewDepCalcDate.Year))
                Else
                    Exit Sub
                End If
            End If
        End Sub

        ''' <summary>
        ''' When a valid end date is not earlier than dNewDepCalcDate, the start date follows it to
        ''' 1 January of the same year. For example, an end of 15.06.2024 gives a start of
        ''' 01.01.2024. An earlier end date is reported and leaves the start date unchanged.
        ''' </summary>
        Private Sub DEnd_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DEnd.EditValueChanged

            Try
                If Me.DEnd.DoValidate Then
                    If DEnd.EditValue IsNot Nothing Then

                        If DEnd.EditValue < dNewDepCalcDate Then
                            Throw New ASException(String.Format(BusinessObjects.Resources.Resources.ValidFANewDepCalcDate, dNewDepCalcDate.FormatDDMMYY))
                        Else
                            DStart.EditValue = DateSerial(DEnd.EditValue.Value.Year, 1, 1)
                        End If

                    End If
                End If

            Catch ex As Exception
                ' The error is reported through the shared handler instead of being thrown out of
                ' the event, so the dialog stays open.
                Settings.ErrorHandler(ex)
            End Try
        End Sub

#End Region

    End Class

#End Region

End Class
End Namespace
