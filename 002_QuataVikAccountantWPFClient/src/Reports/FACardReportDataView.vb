' Builds a fixed-asset card report. The constructor registers nine named parameters and the column
' set, and the typed properties read and write those parameters. Before each load,
' ApplyParametersToDataProvider copies the parameters into a FACardReportDataProvider, and
' BeforeLoadData sets column visibility and the default sort. FAGroupBy switches the view between
' a per-card listing (blank) and grouped rows ("1" by type, "2" by state, "3" by both), changing
' the caption, the filters sent to the provider, the visible columns, the sort order and the
' context function offered. From a grouped row, Details opens a new ungrouped copy of this view
' filtered to that row; from a card row, the documents journal opens for its inventory number.
Imports QuataVik.Core.UI
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports Resources = QuataVik.Accountant.BusinessObjects.Resources

Namespace Reports

    Partial Public Class FACardReportDataView
        Inherits DataView(Of BusinessObjects.Reports.FACardReportDataProvider.DataRow, BusinessObjectsServer)

        ''' <summary>
        ''' Shared by every instance and read by the nested dialog for its Calc drop-down; each
        ''' constructor call replaces it with a new FACalculationsDataView.
        ''' </summary>
        Private Shared mFACalculationsDataView As FACalculationsDataView
        ''' <summary>
        ''' Returned as is by DialogSupported; myFuncDetails passes False for the drill-down views
        ''' it opens.
        ''' </summary>
        Private mDialogSupported As Boolean
        ''' <summary>
        ''' Every column the user may pick from: the fixed report columns plus the asset-type and
        ''' department columns from the cache, built once per instance by AddFACardReportColumns.
        ''' </summary>
        Private mPotentiallyColumns As List(Of DataViewColumn)

        Public Sub New(Optional bDialogSupported As Boolean = True)
            ' Created before the Calc parameter, which takes this view as its value source.
            mFACalculationsDataView = New FACalculationsDataView
            mFACalculationsDataView.GetRowByValue("1")
            mDialogSupported = bDialogSupported

            DataProvider = New FACardReportDataProvider(Main.BOS)

            ' These keys are the ones the typed properties below read and write, so a rename must
            ' change both places; Date starts at today, Extended at False and every other
            ' parameter at an empty string, so a new view starts ungrouped.
            AddParameter("Date", Core.Resources.DateWord, Date.Today, "dd/MM/yy", True, Nothing)
            AddParameter("Calc", Resources.Resources.FACalculation, "", "", True, mFACalculationsDataView)
            AddParameter("Department", Resources.Resources.FAWhereabouts, "", "", True, Nothing)
            AddParameter("EmplCode", Resources.Resources.FAPersonInCharge, "", "", True, Nothing)
            AddParameter("FAType", Core.Resources.TypeWord, "", "", True, Nothing)
            AddParameter("InvNumCode", Resources.Resources.FAInvNum, "", "", True, Nothing)
            AddParameter("State", Core.Resources.State, "", "", True, Nothing)
            AddParameter("Extended", Core.Resources.Extended, False, "", True, Nothing)
            AddParameter("FAGroupBy", Resources.Resources.FAGroupBy, "", "", True, Nothing)
            AddFACardReportColumns()
        End Sub


        ''' <summary>
        ''' Each name returned here matches the context function that InitContextFunctions registers
        ''' for the same grouping state.
        ''' </summary>
        Protected Overrides Function GetDefaultFunction() As String
            If Not String.IsNullOrWhiteSpace(FAGroupBy) Then
                Return "Details"
            Else
                Return "ShowFADocumentsJournal"
            End If
        End Function


        ''' <summary>
        ''' Offers one function for the focused row, chosen by grouping: with no grouping, the
        ''' documents journal, and only when the user has access to it in the fixed-assets
        ''' subsystem; with any grouping, the Details drill-down; nothing is added when there is no
        ''' panel or no focused row.
        ''' </summary>
        Protected Overrides Sub InitContextFunctions()
            If Main.CurrentViewPanel Is Nothing Then Exit Sub
            With Main.CurrentViewPanel
                If Not IsNothing(.FocusedRow()) Then
                    If String.IsNullOrWhiteSpace(FAGroupBy) Then
                        If Main.BOS.UserAccess(SubSystemTypes.FixedAssetsSS, NavigationBarCommands.FADocumentsJournal, True) Then
                            .AddContextFunction("ContextFunctions", "ShowFADocumentsJournal", Resources.Resources.FADocumentsJournal, AddressOf myFuncShowFADocumentsJournal, "", "", False, True)
                        End If
                    Else
                        .AddContextFunction("ContextFunctions", "Details", Resources.Resources.FACardRepRowDetails, AddressOf myFuncDetails, "", "", False, True)
                    End If
                End If
            End With
        End Sub

        ''' <summary>
        ''' Opens the documents journal filtered to the focused card's inventory number, with
        ''' AllowOperation following the user's access to that journal.
        ''' </summary>
        Private Sub myFuncShowFADocumentsJournal()
            If Main.CurrentViewPanel Is Nothing Then Exit Sub
            Dim r As FACardReportDataProvider.DataRow = Main.CurrentViewPanel.FocusedRow()
            If r Is Nothing Then Exit Sub

            Dim mDocumentsJournalDataView As New DocumentsJournalDataView("FADOCUMENT", "", CommonConst.TaxInvoiceTypes.ReturnBase, False) With
                {
                    .AllowOperation = Main.BOS.UserAccess(SubSystemTypes.FixedAssetsSS, NavigationBarCommands.FADocumentsJournal, False),
                    .InvNumCode = r.InvNumCode
                }
            mDocumentsJournalDataView.Show(True, True)
        End Sub

        ''' <summary>
        ''' Drill-down from a grouped row: opens a new ungrouped copy of this report with its dialog
        ''' turned off. The copy keeps this view's date, department and employee, takes the
        ''' calculation from the row, and narrows type and state according to the current grouping.
        ''' </summary>
        Private Sub myFuncDetails()
            If Main.CurrentViewPanel Is Nothing Then Exit Sub
            Dim Row As FACardReportDataProvider.DataRow = Main.CurrentViewPanel.FocusedRow()
            If Row Is Nothing Then Exit Sub

            Dim mFACardReportDataView As New FACardReportDataView(False)
            With mFACardReportDataView
                .Date = [Date]
                .Calc = Row.Calc
                .Department = Department
                .EmplCode = EmplCode
                ' With "1" the row's type becomes the type filter and the current state filter
                ' carries over; with "2" the current type filter carries over and the state comes
                ' from the row; with "3" both type and state come from the row.
                Select Case FAGroupBy
                    Case "1"
                        .FAType = Row.Type_GroupBy
                        .State = State
                    Case "2", "3"
                        If FAGroupBy = "2" Then
                            .FAType = FAType
                        Else
                            .FAType = Row.Type_GroupBy
                        End If
                        ' Maps the row's state code to a State parameter code, e.g. a row with
                        ' State "PIO" or "RIO" gives State "2"; a code not listed leaves State at
                        ' its initial empty value.
                        Select Case Row.State
                            Case "PUR" : .State = "1"
                            Case "PIO", "RIO" : .State = "2"
                            Case "TMP" : .State = "3"
                            Case "OFF" : .State = "4"
                        End Select
                End Select
                ' Forced off whatever this view's Extended setting is.
                .Extended = False
                .Show(False, True)
            End With
        End Sub

#Region " Parameters "

        ''' <summary>
        ''' Each property is a typed view over the parameter with the same key registered in the
        ''' constructor; reading converts the stored value to the property's type.
        ''' </summary>
        Public Property [Date]() As Date
            Get
                Return Parameters("Date").Value
            End Get
            Set(ByVal Value As Date)
                Parameters("Date").Value = Value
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

        Public Property Department() As String
            Get
                Return Parameters("Department").Value
            End Get
            Set(ByVal Value As String)
                Parameters("Department").Value = Value
            End Set
        End Property

        Public Property EmplCode() As String
            Get
                Return Parameters("EmplCode").Value
            End Get
            Set(ByVal Value As String)
                Parameters("EmplCode").Value = Value
            End Set
        End Property

        Public Property FAType() As String
            Get
                Return Parameters("FAType").Value
            End Get
            Set(ByVal Value As String)
                Parameters("FAType").Value = Value
            End Set
        End Property

        Public Property InvNumCode() As String
            Get
                Return Parameters("InvNumCode").Value
            End Get
            Set(ByVal Value As String)
                Parameters("InvNumCode").Value = Value
            End Set
        End Property


        Public Property State() As String
            Get
                Return Parameters("State").Value
            End Get
            Set(ByVal Value As String)
                Parameters("State").Value = Value
            End Set
        End Property

        Public Property Extended() As Boolean
            Get
                Return Parameters("Extended").Value
            End Get
            Set(ByVal Value As Boolean)
                Parameters("Extended").Value = Value
            End Set
        End Property

        Public Property FAGroupBy() As String
            Get
                Return Parameters("FAGroupBy").Value
            End Get
            Set(ByVal Value As String)
                Parameters("FAGroupBy").Value = Value
            End Set
        End Property
#End Region

#Region "Public/Protected Methods"

        ''' <summary>
        ''' Example: Calc "1" and FAGroupBy "2" give the report title, the state-grouping suffix, "
        ''' - ", the date formatted by FormatDDMMYY, and the financial label in parentheses; any
        ''' other Calc value, including a multi-selection, adds no label.
        ''' </summary>
        Public Overrides Function Caption() As String
            Dim mCalculation As String = ""
            Select Case Calc
                Case "1"
                    mCalculation = " (" & Resources.Resources.FAFinancial & ")"
                Case Else
                    mCalculation = ""
            End Select
            Return (InnerCaption & " - " & [Date].FormatDDMMYY() & mCalculation)
        End Function

        ''' <summary>
        ''' Report title plus a suffix for grouping "1", "2" or "3" after trimming; blank or any
        ''' other code leaves the plain title, and the dialog also uses this as its window caption.
        ''' </summary>
        Private ReadOnly Property InnerCaption As String
            Get
                Dim mInnerCaption As String = Resources.Resources.FAReportCard
                Select Case FAGroupBy.Trim
                    Case "1"
                        mInnerCaption &= " " & Resources.Resources.FAGroupByTypeCapt
                    Case "2"
                        mInnerCaption &= " " & Resources.Resources.FAGroupByStateCapt
                    Case "3"
                        mInnerCaption &= " " & Resources.Resources.FAGroupByStateTypeCapt
                End Select
                Return mInnerCaption

            End Get
        End Property


        ''' <summary>
        ''' Returns the list built in AddFACardReportColumns; nothing here rebuilds it later.
        ''' </summary>
        Public Overrides ReadOnly Property PotentiallyColumns As List(Of DataViewColumn)
            Get
                Return mPotentiallyColumns
            End Get
        End Property


        ''' <summary>
        ''' Name and DataViewGroup return the same key.
        ''' </summary>
        Public Overrides ReadOnly Property Name() As String
            Get
                Return "FaCardReport"
            End Get
        End Property

        Public Overrides ReadOnly Property DataViewGroup() As String
            Get
                Return "FaCardReport"
            End Get
        End Property

        Public Overrides ReadOnly Property HelpID As String
            Get
                Return "FixedAssets_Reports_Remains"
            End Get
        End Property

        Public Overrides ReadOnly Property DialogSupported() As Boolean
            Get
                Return mDialogSupported
            End Get
        End Property

        Public Overrides ReadOnly Property LoadingIndication As LoadIndication
            Get
                Return LoadIndication.Allways
            End Get
        End Property

        ''' <summary>
        ''' Builds a new dialog bound to this view on each call and returns its result.
        ''' </summary>
        Protected Overrides Function ShowDialog(ByVal UseParamValues As Boolean, IsRefreshMode As Boolean) As Boolean
            Dim mDialog = New FACardReportDialog(Me)
            Return mDialog.ShowDialog(UseParamValues, IsRefreshMode)
        End Function

        ''' <summary>
        ''' Date, Calc, Department, FAType and FAGroupBy always reach the provider; the remaining
        ''' filters depend on the grouping, in step with the controls the dialog locks.
        ''' </summary>
        Protected Overrides Sub ApplyParametersToDataProvider()
            With CType(DataProvider, FACardReportDataProvider)
                .Date = [Date]
                .Calc = Calc
                ' Resolves the employee code through the cache to an ID; a blank code and a code
                ' that is not found both give -1.
                If String.IsNullOrWhiteSpace(EmplCode) Then
                    .EmplID = -1
                Else
                    Dim mEmployee = Main.BOS.Cache.Employees().GetEmployeeByCode(EmplCode, True)
                    If mEmployee IsNot Nothing Then
                        .EmplID = mEmployee.EmployeeID
                    Else
                        .EmplID = -1
                    End If
                End If
                .Department = Department
                .FAType = FAType
                .FAGroupBy = FAGroupBy
                ' Grouping "1" leaves State, InvNumID and Extended unassigned here, grouping "2"
                ' or "3" passes State only, and only the ungrouped report passes all three.
                If FAGroupBy <> "1" Then
                    .State = State
                    If String.IsNullOrWhiteSpace(FAGroupBy) Then
                        If String.IsNullOrWhiteSpace(InvNumCode) Then
                            .InvNumID = -1
                        Else
                            ' Looks up the inventory number by code through a new InvNum object;
                            ' only its ID reaches the provider.
                            Dim mInvNum As New BusinessObjects.InvNum(Main.BOS, InvNumCode)
                            .InvNumID = mInvNum.InvNumID
                        End If
                        .Extended = Extended
                    End If
                End If
            End With

        End Sub

        ''' <summary>
        ''' Sets column visibility first, then applies a default sort only when the panel has none
        ''' yet, so a sort the user chose survives reloads.
        ''' </summary>
        Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
            Me.ManageColumnsVisibility(dvp)

            With dvp
                If Not .IsSorted Then
                    ' Sorts by the grouping columns on show (type, state, or state then type);
                    ' ungrouped rows sort by card, then inventory number.
                    Select Case FAGroupBy.Trim
                        Case "1"
                            .ColumnSortOrder("Type_GroupBy") = DevExpress.Data.ColumnSortOrder.Ascending
                        Case "2"
                            .ColumnSortOrder("State_GroupBy") = DevExpress.Data.ColumnSortOrder.Ascending
                        Case "3"
                            .ColumnSortOrder("State_GroupBy") = DevExpress.Data.ColumnSortOrder.Ascending
                            .ColumnSortOrder("Type_GroupBy") = DevExpress.Data.ColumnSortOrder.Ascending
                        Case Else
                            .ColumnSortOrder("Card") = DevExpress.Data.ColumnSortOrder.Ascending
                            .ColumnSortOrder("InvNumCode") = DevExpress.Data.ColumnSortOrder.Ascending
                    End Select
                End If
            End With
        End Sub

#End Region

#Region "Private Methods"

        ''' <summary>
        ''' Adds the report columns in display order after clearing any earlier ones. Most are
        ''' marked system, while the three cost columns get footer totals instead.
        ''' </summary>
        Private Sub AddFACardReportColumns()
            With Columns
                .Clear()
                .Add("Card", Resources.Resources.FACard).isSystem = True
                .Add("InvNumCode", Resources.Resources.FAInvNum).isSystem = True
                .Add("State_GroupBy", Core.Resources.State).isSystem = True
                .Add("Type_GroupBy", Core.Resources.TypeWord).isSystem = True
                .Add("Caption", Core.Resources.Name).isSystem = True
                .Add("CalcCaption", Resources.Resources.FACalculation)
                .Add("TotalBalCost", Resources.Resources.FATotalBalanceCost).FooterSum = True
                .Add("AmortSumm", Resources.Resources.FAAmortCost).FooterSum = True
                .Add("CurrentBalCost", Resources.Resources.FACurrentBalanceCost).FooterSum = True
                .Add("Type", Core.Resources.TypeWord).isSystem = True
                .Add("Department", Resources.Resources.FAWhereabouts).isSystem = True
                .Add("EmplCode", Resources.Resources.FAPersonInCharge).isSystem = True
                .Add("TotalLiqSumm", Resources.Resources.LiquidationValue).isSystem = True
                .Add("BalAcc", Resources.Resources.FAFirstCostAcc).isSystem = True
                .Add("DepAcc", Resources.Resources.FAAmortAcc).isSystem = True
                .Add("ExpAcc", Resources.Resources.ExpAcc).isSystem = True
                .Add("State", Core.Resources.State).isSystem = True
                .Add("ExpDate", Resources.Resources.FAExpDate).isSystem = True
                .Add("UseFulLife", Resources.Resources.FAUsfulLife).isSystem = True
                .Add("UseFulLifeRem", Resources.Resources.FAUseFulLifeRem).isSystem = True
                With .Add("DateIn", Core.Resources.IncomeDate)
                    .Format = "dd/MM/yyyy"
                    .isSystem = True
                End With
                .Add("PartCode", Core.Resources.Supplier).isSystem = True
                .Add("PartName", Core.Resources.Name).isSystem = True
                .Add("PartAcc", Resources.Resources.MatakararAccount).isSystem = True
                .Add("DocNum", Core.Resources.DocNumber).isSystem = True
                .Add("Maker", Resources.Resources.FAMaker).isSystem = True
                .Add("MakeYear", Resources.Resources.FAMakeYear).isSystem = True
                .Add("SerialNum", Resources.Resources.FASerialNumber).isSystem = True
                .Add("Passport", Resources.Resources.FAPassport).isSystem = True
                .Add("Brand", Resources.Resources.FABrand).isSystem = True
                .Add("Descr", Resources.Resources.FADescr).isSystem = True
                .Add("ExpType", Core.Resources.TaxInvoiceExportForm).isSystem = True
                .Add("InvN", Resources.Resources.InvoiceNumber).isSystem = True
                .Add("InvDate", Resources.Resources.InvoiceDt).isSystem = True

                ' Snapshot of the columns just added, extended with the asset-type and department
                ' columns from the cache, each wrapped in a new DataViewColumn.
                mPotentiallyColumns = New List(Of DataViewColumn)
                mPotentiallyColumns.AddRange(.ViewList)

                For Each dc In Main.BOS.Cache.FATypes().GetDataViewColumns(Resources.Resources.FAType, "", Resources.Resources.FAType & " - ", False, True)
                    mPotentiallyColumns.Add(New DataViewColumn(dc, True))
                Next
                For Each dc In Main.BOS.Cache.FADepartments().GetDataViewColumns(Resources.Resources.FADepartmentShort, "", Resources.Resources.FADepartmentShort & " - ", False, False, True)
                    mPotentiallyColumns.Add(New DataViewColumn(dc, True))
                Next
            End With
        End Sub

        ''' <summary>
        ''' Hands the per-card columns to the layout method for the current grouping, then sets
        ''' CalcCaption separately so the rule applies in every mode.
        ''' </summary>
        Private Sub ManageColumnsVisibility(dvp As DataViewPanel)
            Select Case FAGroupBy.Trim
                Case "1"
                    ManageColumnsFACardReportGroupByType(dvp)

                Case "2"
                    ManageColumnsFACardReportGroupByState(dvp)

                Case "3"
                    ManageColumnsFACardReportGroupByStateType(dvp)

                Case Else
                    'Показываем все колонки в том числе дополнительные
                    ManageColumnsFACardReport(dvp)
            End Select

            Dim mCalculationList As List(Of String) = StringExtension.SplitSelected(Calc)

            ' CalcCaption is hidden when SplitSelected yields exactly one calculation and shown
            ' for any other count.
            dvp.ColumnVisible("CalcCaption") = (1 <> mCalculationList.Count())
        End Sub

        ''' <summary>
        ''' Ungrouped layout: identifying columns on, grouping columns off, the extended detail
        ''' columns following Extended, and the three account columns shown only for the financial
        ''' calculation.
        ''' </summary>
        Private Sub ManageColumnsFACardReport(dvp As DataViewPanel)
            With dvp
                .ColumnVisible("Card") = True
                .ColumnVisible("InvNumCode") = True
                .ColumnVisible("State_GroupBy") = False
                .ColumnVisible("Type_GroupBy") = False
                .ColumnVisible("Caption") = True
                .ColumnVisible("Type") = True
                .ColumnVisible("Department") = True
                .ColumnVisible("EmplCode") = True

                ' True only when the whole Calc string equals "1".
                Dim bIsFinancial As Boolean = (Me.Calc = "1")

                .ColumnVisible("TotalLiqSumm") = Me.Extended
                .ColumnVisible("BalAcc") = bIsFinancial
                .ColumnVisible("DepAcc") = bIsFinancial
                .ColumnVisible("ExpAcc") = bIsFinancial
                .ColumnVisible("State") = True
                .ColumnVisible("ExpDate") = True
                .ColumnVisible("UseFulLife") = Me.Extended
                .ColumnVisible("UseFulLifeRem") = Me.Extended

                ' DateIn
                .ColumnVisible("DateIn") = Me.Extended

                ' PartCode
                .ColumnVisible("PartCode") = Me.Extended

                ' PartName
                .ColumnVisible("PartName") = Me.Extended
                ' PartAcc
                .ColumnVisible("PartAcc") = Me.Extended
                ' DocNum
                .ColumnVisible("DocNum") = Me.Extended
                ' Maker
                .ColumnVisible("Maker") = Me.Extended
                ' MakeYear
                .ColumnVisible("MakeYear") = Me.Extended
                ' SerialNum
                .ColumnVisible("SerialNum") = Me.Extended
                ' Passport
                .ColumnVisible("Passport") = Me.Extended
                ' Brand
                .ColumnVisible("Brand") = Me.Extended
                ' Descr
                .ColumnVisible("Descr") = Me.Extended
                .ColumnVisible("ExpType") = Me.Extended
                .ColumnVisible("InvN") = Me.Extended
                .ColumnVisible("InvDate") = Me.Extended
            End With

        End Sub

        ''' <summary>
        ''' Grouping "1" shows the type group column and names; the shared method then hides the
        ''' per-card columns.
        ''' </summary>
        Private Sub ManageColumnsFACardReportGroupByType(dvp As DataViewPanel)
            With dvp
                .ColumnVisible("State_GroupBy") = False
                .ColumnVisible("Type_GroupBy") = True
                .ColumnVisible("Caption") = True
            End With
            ManageColumnsFACardReportGroupBy(dvp)
        End Sub

        ''' <summary>
        ''' Grouping "2" shows only the state group column and hides names as well.
        ''' </summary>
        Private Sub ManageColumnsFACardReportGroupByState(dvp As DataViewPanel)
            With dvp
                .ColumnVisible("State_GroupBy") = True
                .ColumnVisible("Type_GroupBy") = False
                .ColumnVisible("Caption") = False
            End With
            ManageColumnsFACardReportGroupBy(dvp)
        End Sub

        ''' <summary>
        ''' Grouping "3" shows both group columns and names.
        ''' </summary>
        Private Sub ManageColumnsFACardReportGroupByStateType(dvp As DataViewPanel)
            With dvp
                .ColumnVisible("State_GroupBy") = True
                .ColumnVisible("Type_GroupBy") = True
                .ColumnVisible("Caption") = True
            End With
            ManageColumnsFACardReportGroupBy(dvp)
        End Sub

        ''' <summary>
        ''' Used by all three grouped layouts to hide every per-card column that
        ''' ManageColumnsFACardReport can turn on; the cost columns and CalcCaption are not touched
        ''' here.
        ''' </summary>
        Private Sub ManageColumnsFACardReportGroupBy(dvp As DataViewPanel)
            With dvp
                .ColumnVisible("Card") = False
                .ColumnVisible("InvNumCode") = False
                .ColumnVisible("Type") = False
                .ColumnVisible("Department") = False
                .ColumnVisible("EmplCode") = False
                .ColumnVisible("TotalLiqSumm") = False
                .ColumnVisible("BalAcc") = False
                .ColumnVisible("DepAcc") = False
                .ColumnVisible("ExpAcc") = False
                .ColumnVisible("State") = False
                .ColumnVisible("ExpDate") = False
                .ColumnVisible("UseFulLife") = False
                .ColumnVisible("UseFulLifeRem") = False
                ' DateIn
                .ColumnVisible("DateIn") = False
                ' PartCode
                .ColumnVisible("PartCode") = False
                ' PartName
                .ColumnVisible("PartName") = False
                ' PartAcc
                .ColumnVisible("PartAcc") = False
                ' DocNum
                .ColumnVisible("DocNum") = False
                ' Maker
                .ColumnVisible("Maker") = False
                ' MakeYear
                .ColumnVisible("MakeYear") = False
                ' SerialNum
                .ColumnVisible("SerialNum") = False
                ' Passport
                .ColumnVisible("Passport") = False
                ' Brand
                .ColumnVisible("Brand") = False
                ' Descr
                .ColumnVisible("Descr") = False
                .ColumnVisible("ExpType") = False
                .ColumnVisible("InvN") = False
                .ColumnVisible("InvDate") = False
            End With
        End Sub
#End Region

    End Class

End Namespace
