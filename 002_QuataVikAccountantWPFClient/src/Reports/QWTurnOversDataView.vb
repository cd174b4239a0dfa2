' Builds a turnover report grid whose filters are kept in the base class's named Parameters
' collection and wrapped by typed properties. A nested dialog fills these properties from its
' controls, but only when the user confirms. ApplyParametersToDataProvider then copies them into
' the typed data provider and turns employee and item codes into numeric IDs. BeforeLoadData uses
' the same properties to shape the grid: which party columns are shown, subtotal grouping, and a
' default sort. ShowByDifferentParties is the switch that changes the report's name, its caption
' and its visible columns together.
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.LayoutControl

Imports Mats = QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Namespace Reports

    ''' <summary>
    ''' A DataView over Mats.QWTurnOversRow rows served by BusinessObjectsServer; all report
    ''' settings live in Parameters, so the view itself holds no other state.
    ''' </summary>
    Public Class QWTurnOversDataView
        Inherits DataView(Of Mats.QWTurnOversRow, QuataVik.Accountant.BusinessObjects.BusinessObjectsServer)

        Public Sub New()
            MyBase.New()

            ' ApplyParametersToDataProvider casts this provider to Mats.QWTurnOversDataProvider,
            ' so whatever this call returns must be of that type.
            DataProvider = Main.BOS.Data.GetQWTurnOversDataProvider

            'Add Parameters
            AddParameter("DateBegin", Core.Resources.DatePeriodBegin, HostingEnvironment().DateBegin, "dd/MM/yy")
            ' Both period bounds start from the hosting environment's current period and show as
            ' "dd/MM/yy"; the properties below read them back with CType, so they must stay
            ' DateTime values.
            AddParameter("DateEnd", Core.Resources.DatePeriodEnd, HostingEnvironment().DateEnd, "dd/MM/yy")
            ' An empty string means no filter; for EmployeeCode and QWCode,
            ' ApplyParametersToDataProvider turns a blank value into ID -1.
            AddParameter("Department", Core.Resources.Storage, "")
            AddParameter("EmployeeCode", QuataVik.Accountant.BusinessObjects.Resources.Resources.FAPersonInCharge, "")

            AddParameter("MaterialGroup", Core.Resources.group, "")
            AddParameter("QWCode", QuataVik.Accountant.BusinessObjects.Resources.Resources.MaterialValue, "")
            AddParameter("ShowByDifferentParties", Core.Resources.ByDiffParties, False)
            AddParameter("SubTotalType", Core.Resources.ShowSubTotals, False)


            'Add Columns
            With Columns

                ' These column keys are the names that BeforeLoadData passes to ColumnVisible,
                ' GroupByColumns and ColumnSortOrder, so renaming one here means renaming it there
                ' too.
                .Add("QWCode", Core.Resources.Code)
                .Add("Caption", Core.Resources.Name)
                .Add("Department", QuataVik.Accountant.BusinessObjects.Resources.Resources.Department)
                .Add("EmployeeCode", Core.Resources.Respons)
                .Add("EmployeeName", Core.Resources.Name)

                .Add("UnitBrief", QuataVik.Accountant.BusinessObjects.Resources.Resources.QntUnit)
                .Add("Cost", QuataVik.Accountant.BusinessObjects.Resources.Resources.MatRepCurrentCost).Format = DecimalExtension.GetCurrencyFormat(18, 4)

                ' FooterSum here does more than add a footer total: BeforeLoadData reads it back
                ' through ColumnFooterSum to decide which columns get group sums when subtotals
                ' are on. Quantity columns also get the 14,4 format, while the matching sum
                ' columns keep the default format.
                With .Add("StartRemQuantity", QuataVik.Accountant.BusinessObjects.Resources.Resources.MatRepStartQty)
                    .FooterSum = True
                    .Format = DecimalExtension.GetCurrencyFormat(14, 4)
                End With
                .Add("StartRemSum", QuataVik.Accountant.BusinessObjects.Resources.Resources.MatRepStartSum).FooterSum = True

                With .Add("TurnOverDbQuantity", QuataVik.Accountant.BusinessObjects.Resources.Resources.MatOperInput)
                    .FooterSum = True
                    .Format = DecimalExtension.GetCurrencyFormat(14, 4)
                End With
                .Add("TurnOverDbSum", QuataVik.Accountant.BusinessObjects.Resources.Resources.MatRepDebitSum).FooterSum = True


                With .Add("TurnOverCrQuantity", QuataVik.Accountant.BusinessObjects.Resources.Resources.MatOperExpense)
                    .FooterSum = True
                    .Format = DecimalExtension.GetCurrencyFormat(14, 4)
                End With
                .Add("TurnOverCrSum", QuataVik.Accountant.BusinessObjects.Resources.Resources.MatRepCreditSum).FooterSum = True

                With .Add("EndRemQuantity", QuataVik.Accountant.BusinessObjects.Resources.Resources.MatRepEndQty)
                    .FooterSum = True
                    .Format = DecimalExtension.GetCurrencyFormat(14, 4)
                End With
                .Add("EndRemSum", QuataVik.Accountant.BusinessObjects.Resources.Resources.MatRepEndSum).FooterSum = True


                ' Account, group and specification stay visible whatever the mode; BeforeLoadData
                ' never touches their visibility.
                .Add("QWAccCode", Core.Resources.Account)

                .Add("MaterialGroup", Core.Resources.Group)
                .Add("Description", Core.Resources.Specification)

                ' The columns from IncomeDate through DocNum, plus Cost, are shown only when
                ' ShowByDifferentParties is True (see BeforeLoadData).
                .Add("IncomeDate", QuataVik.Accountant.BusinessObjects.Resources.Resources.ExploitationDateShort)
                .Add("PartyPartCode", Core.Resources.Supplier)
                .Add("PartyPartCaption", Core.Resources.Name)
                .Add("PartyCost", QuataVik.Accountant.BusinessObjects.Resources.Resources.MTIncomeCost).Format = DecimalExtension.GetCurrencyFormat(18, 4)
                .Add("PartyCostVAT", QuataVik.Accountant.BusinessObjects.Resources.Resources.MTIncomeCost & " " & Core.Resources.CostWithoutVAT).Format = DecimalExtension.GetCurrencyFormat(18, 4)
                .Add("PartyVAT", Core.Resources.OptionsVAT)
                .Add("DocType", Core.Resources.DocumentType)
                .Add("DocNum", Core.Resources.DocNumber)
            End With
        End Sub


#Region "Parameters Properties"

        ''' <summary>
        ''' Each property reads and writes one Parameters entry under the key registered in the
        ''' constructor; a key that was never registered would fail only at run time.
        ''' </summary>
        Public Property DateBegin() As DateTime
            Get
                Return CType(Parameters("DateBegin").Value, DateTime)
            End Get
            Set(ByVal Value As DateTime)
                Parameters("DateBegin").Value = Value
            End Set
        End Property

        Public Property DateEnd() As DateTime
            Get
                Return CType(Parameters("DateEnd").Value, DateTime)
            End Get
            Set(ByVal Value As DateTime)
                Parameters("DateEnd").Value = Value
            End Set
        End Property

        Public Property Department() As String
            Get
                Return CStr(Parameters("Department").Value)
            End Get
            Set(ByVal Value As String)
                Parameters("Department").Value = Value
            End Set
        End Property

        Public Property EmployeeCode() As String
            Get
                Return CStr(Parameters("EmployeeCode").Value)
            End Get
            Set(ByVal Value As String)
                Parameters("EmployeeCode").Value = Value
            End Set
        End Property

        Public Property MaterialGroup() As String
            Get
                Return CStr(Parameters("MaterialGroup").Value)
            End Get
            Set(ByVal Value As String)
                Parameters("MaterialGroup").Value = Value
            End Set
        End Property

        Public Property QWCode() As String
            Get
                Return CStr(Parameters("QWCode").Value)
            End Get
            Set(ByVal Value As String)
                Parameters("QWCode").Value = Value
            End Set
        End Property

        ''' <summary>
        ''' This flag drives Name, Caption, which party columns are visible, and the provider's
        ''' ShowByDifferentParties.
        ''' </summary>
        Public Property ShowByDifferentParties() As Boolean
            Get
                Return CBool(Parameters("ShowByDifferentParties").Value)
            End Get
            Set(ByVal Value As Boolean)
                Parameters("ShowByDifferentParties").Value = Value
            End Set
        End Property

        ''' <summary>
        ''' Holds a subtotal code from MTSubTotalsTypesDataView; BeforeLoadData acts on "1" to "4",
        ''' and a blank value turns subtotals off. The provider never receives it.
        ''' </summary>
        Public Property SubTotalType() As String
            Get
                Return CStr(Parameters("SubTotalType").Value)
            End Get
            Set(ByVal Value As String)
                Parameters("SubTotalType").Value = Value
            End Set
        End Property

#End Region


        ''' <summary>
        ''' Gives one of two identifiers depending on mode, so each mode has its own name; the
        ''' dialog copies this into its own Name, using the mode in effect when the dialog opens.
        ''' </summary>
        Public Overrides ReadOnly Property Name() As String
            Get
                If (Me.ShowByDifferentParties = False) Then Return "QWTurnOver"
                Return "QWTurnOverByParties"
            End Get
        End Property

        Public Overrides ReadOnly Property HelpID() As String
            Get
                Return "ShortLifeItems_Reports_TurnOver"
            End Get
        End Property

        Public Overrides Function Caption() As String
            ' Joins the mode-specific title, a space, the formatted DateBegin, " - " and the
            ' formatted DateEnd, so the caption always shows the period last loaded into the
            ' parameters.
            Return If(Me.ShowByDifferentParties, BusinessObjects.Resources.Resources.QWRepTurnOverByParties, BusinessObjects.Resources.Resources.QWRepTurnOver) & " " & DateBegin.FormatDDMMYY & " - " & DateEnd.FormatDDMMYY
        End Function


        ''' <summary>
        ''' None is returned here as the report's load indication.
        ''' </summary>
        Public Overrides ReadOnly Property LoadingIndication() As QuataVik.Core.UI.LoadIndication
            Get
                Return QuataVik.Core.UI.LoadIndication.None
            End Get
        End Property

        Public Overrides ReadOnly Property DialogSupported() As Boolean
            Get
                Return True
            End Get
        End Property


        ''' <summary>
        ''' A new dialog is built on each call, and it returns True only after the user confirms and
        ''' the values have been written back into this view.
        ''' </summary>
        Protected Overrides Function ShowDialog(ByVal UseParamValues As Boolean, ByVal IsRefreshMode As Boolean) As Boolean
            Dim winDialog As New QWTurnOverShowDialog(Me)
            Return winDialog.MyShowDialog(UseParamValues, IsRefreshMode)
        End Function

        ''' <summary>
        ''' Keeps a reference to the owning view so that, on confirm, it can write the values
        ''' straight into that view's parameter properties.
        ''' </summary>
        Private Class QWTurnOverShowDialog
            Inherits DialogWindow
            Private QWTurnsDataView As QWTurnOversDataView
            Sub New(ByVal DataView As QWTurnOversDataView)
                MyBase.New(Nothing)
                QWTurnsDataView = DataView
            End Sub
            ''' <summary>
            ''' UseParamValues chooses between the view's current values and defaults (the
            ''' environment period, empty codes, False); IsRefreshMode leaves out the store-values
            ''' button. Each control key is the name that Value(...) reads back after confirmation.
            ''' </summary>
            Friend Function MyShowDialog(ByVal UseParamValues As Boolean, ByVal IsRefreshMode As Boolean) As Boolean

                Dim layout As DevExpress.Xpf.LayoutControl.LayoutGroup
                Dim DateBegin As DateEditControl, DateEnd As DateEditControl
                ' The title is always the plain turnover title, even in by-parties mode, unlike
                ' the view's Caption.
                Caption = BusinessObjects.Resources.Resources.QWRepTurnOver
                Name = QWTurnsDataView.Name
                HelpId = QWTurnsDataView.HelpID
                layout = AddHorizontalLayoutGroup()
                If Not IsRefreshMode Then
                    AddStoreValuesButton(layout)
                End If
                'Specify controls and their parameters
                DateBegin = AddDateControl(layout, "DateBegin", Core.Resources.DatePeriod)
                DateBegin.EditValue = If(UseParamValues, QWTurnsDataView.DateBegin, Settings.HostingEnvironment.DateBegin)
                DateEnd = AddDateControl(layout, "DateEnd")
                DateEnd.EditValue = If(UseParamValues, QWTurnsDataView.DateEnd, Settings.HostingEnvironment.DateEnd)

                ' The special-date button is given both date controls so it can set the two bounds
                ' together.
                AddSpecialDateButton(layout, DateBegin, DateEnd)

                AddDropDownControl("Department", QuataVik.Accountant.BusinessObjects.Resources.Resources.FAWhereabouts, New FADepartmentsListDataView).Code = If(UseParamValues, QWTurnsDataView.Department, String.Empty)
                AddDropDownControl("EmployeeCode", QuataVik.Accountant.BusinessObjects.Resources.Resources.FAPersonInCharge, New EmployeesDataView).Code = If(UseParamValues, QWTurnsDataView.EmployeeCode, String.Empty)
                ' Only the item drop-down gets DirectoryConst.ItemSmallCodeLength, passed in the
                ' eighth argument position after five skipped optional arguments.
                AddDropDownControl("QWCode", QuataVik.Accountant.BusinessObjects.Resources.Resources.QuickWearing, New MaterialsDataView, , , , , DirectoryConst.ItemSmallCodeLength).Code = If(UseParamValues, QWTurnsDataView.QWCode, String.Empty)

                AddDropDownControl("MaterialGroup", Core.Resources.Group, New MTGroupDataView).Code = If(UseParamValues, QWTurnsDataView.MaterialGroup, String.Empty)

                AddLine()
                With AddBooleanControl("ShowByDifferentParties", Core.Resources.ByDiffParties, True)
                    .IsChecked = If(UseParamValues, QWTurnsDataView.ShowByDifferentParties, False)
                End With

                AddLine()

                AddDropDownControl("SubTotalType", Core.Resources.ShowSubTotals, New DirectoriesInner.MTSubTotalsTypesDataView).Code = If(UseParamValues, QWTurnsDataView.SubTotalType, String.Empty)

                ' The period check is attached before the window is shown, so it applies to the
                ' values the user is about to confirm.
                AddHandler MyBase.WindowValidation, AddressOf ParametersDialogValidation

                ' ShowDialog returns a nullable Boolean; GetValueOrDefault treats Nothing as
                ' False, so a closed or cancelled window writes nothing and leaves the view's
                ' parameters unchanged.
                If MyBase.ShowDialog().GetValueOrDefault Then
                    QWTurnsDataView.DateBegin = CDate(Value("DateBegin"))
                    QWTurnsDataView.DateEnd = CDate(Value("DateEnd"))
                    QWTurnsDataView.Department = CStr(Value("Department"))
                    QWTurnsDataView.EmployeeCode = CStr(Value("EmployeeCode"))
                    QWTurnsDataView.MaterialGroup = CStr(Value("MaterialGroup"))
                    QWTurnsDataView.QWCode = CStr(Value("QWCode"))

                    QWTurnsDataView.ShowByDifferentParties = CBool(Value("ShowByDifferentParties"))
                    QWTurnsDataView.SubTotalType = CStr(Value("SubTotalType"))


                    Return True
                End If
                Return False
            End Function

            ''' <summary>
            ''' Passes the two entered dates to ValidateWrongPeriod; what counts as a wrong period
            ''' is decided there.
            ''' </summary>
            Private Sub ParametersDialogValidation(ByVal dialog As QuataVik.Core.UI.DialogWindow, ByVal args As QuataVik.Core.UI.DialogWindowValidationArgs)
                With dialog
                    ValidateWrongPeriod(CDate(.Value("DateBegin")), CDate(.Value("DateEnd")))
                End With
            End Sub

        End Class


        ''' <summary>
        ''' Copies the filters into the typed provider. The dates, Department and MaterialGroup pass
        ''' through unchanged, while the employee and item codes are looked up in the cache to get
        ''' their IDs.
        ''' </summary>
        Protected Overrides Sub ApplyParametersToDataProvider()
            With CType(DataProvider, Mats.QWTurnOversDataProvider)
                .DateBegin = DateBegin
                .DateEnd = DateEnd
                .Department = Department
                ' A blank or whitespace-only code gives EmplID -1. A code that is not found in the
                ' cache also gives -1, so the provider receives exactly what it would for no
                ' filter.
                If String.IsNullOrWhiteSpace(Me.EmployeeCode) Then
                    .EmplID = -1
                Else
                    Dim Empl As QuataVik.Accountant.BusinessObjects.Directories.EmployeesCacheRow = Main.BOS.Cache.Employees.GetEmployeeByCode(Me.EmployeeCode, True)
                    If (Empl IsNot Nothing) Then
                        .EmplID = Empl.EmployeeID
                    Else
                        .EmplID = -1
                    End If
                End If
                .MaterialGroup = MaterialGroup
                If String.IsNullOrWhiteSpace(Me.QWCode) Then
                    .QWID = -1
                Else
                    ' Same lookup as for employees: for example, QWCode "" or a code that is not
                    ' in Materials gives QWID -1, and a code that is found gives its MTID.
                    Dim mt As QuataVik.Accountant.BusinessObjects.Directories.MaterialsCacheRow = Main.BOS.Cache.Materials.GetMaterialByCode(Me.QWCode, True)
                    If (mt IsNot Nothing) Then
                        .QWID = mt.MTID
                    Else
                        .QWID = -1
                    End If
                End If
                .ShowByDifferentParties = Me.ShowByDifferentParties
            End With
        End Sub



        ''' <summary>
        ''' Sets up the grid before each load. Grouping is removed first so that changing the
        ''' subtotal type does not add a new grouping on top of the previous one.
        ''' </summary>
        Protected Overloads Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
            With dvp

                .RemoveGrouping()
                ' Every party-level column follows the mode flag, so switching modes shows or
                ' hides them all at once.
                .ColumnVisible("Cost") = Me.ShowByDifferentParties
                .ColumnVisible("IncomeDate") = Me.ShowByDifferentParties
                .ColumnVisible("PartyPartCode") = Me.ShowByDifferentParties
                .ColumnVisible("PartyPartCaption") = Me.ShowByDifferentParties
                .ColumnVisible("DocNum") = Me.ShowByDifferentParties
                .ColumnVisible("DocType") = Me.ShowByDifferentParties
                .ColumnVisible("PartyCost") = Me.ShowByDifferentParties
                .ColumnVisible("PartyCostVAT") = Me.ShowByDifferentParties
                .ColumnVisible("PartyVAT") = Me.ShowByDifferentParties


                If String.IsNullOrWhiteSpace(Me.SubTotalType) = False Then ' then beginning of the subtotals block
                    Dim c As DataViewColumn
                    ' Gives a group Sum only to columns that both carry FooterSum and are visible
                    ' now. In by-parties mode with the user's column choices untouched, all eight
                    ' quantity and sum columns qualify.
                    For Each c In Me.Columns.ViewList
                        If .ColumnFooterSum(c.Name) AndAlso .ColumnVisible(c.Name) Then
                            .ColumnGroupSummary(c.Name) = DevExpress.Data.SummaryItemType.Sum
                        End If
                    Next
                    ' For example, "2" groups by EmployeeCode. Any code other than "1" to "4"
                    ' still sets the group sums above but adds no grouping.
                    Select Case Me.SubTotalType
                        Case "1"
                            .GroupByColumns("Department")
                        Case "2"
                            .GroupByColumns("EmployeeCode")
                        Case "3"
                            .GroupByColumns("MaterialGroup")
                        Case "4"
                            .GroupByColumns("QWCode")

                    End Select
                End If   ' end  of the Subtotals

                ' The default order, QWCode and Department both ascending, applies only when the
                ' grid has no sort yet, so a sort the user chose is kept across reloads.
                If .IsSorted = False Then
                    .ColumnSortOrder("QWCode") = DevExpress.Data.ColumnSortOrder.Ascending
                    .ColumnSortOrder("Department") = DevExpress.Data.ColumnSortOrder.Ascending

                End If
            End With
        End Sub

    End Class

End Namespace
