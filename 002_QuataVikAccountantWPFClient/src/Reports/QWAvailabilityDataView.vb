' Builds a report of item rows with quantity, cost and sum per item code, department and employee
' as of a chosen date. The rows can be filtered by department, employee, group and item code, and
' can optionally be split by incoming parties. Typed properties wrap the string-keyed Parameters
' collection. ShowDialog writes user input into those properties, ApplyParametersToDataProvider
' turns codes into IDs for the data provider, and BeforeLoadData shapes the grid. A context
' function on a focused row opens a menu that builds a prefilled QWOff or QWMove document from the
' focused row or from the selected rows.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Reports

Namespace Reports
    ''' <summary>
    ''' Every parameter and column is looked up by its string key. The keys registered in the
    ''' constructor must stay identical to those used by the property wrappers, BeforeLoadData and
    ''' the dialog code.
    ''' </summary>
    Public Class QWAvailabilityDataView
        Inherits DataView(Of QWAvailabilityRow, BusinessObjectsServer)

        ''' <summary>
        ''' Sets the defaults that apply before any dialog runs. AsOfDate starts at the hosting
        ''' environment's current date, the code filters start empty, both flags start False, and
        ''' SubTotalType starts empty, which BeforeLoadData treats as no grouping.
        ''' </summary>
        Public Sub New()
            DataProvider = BOS.Data.GetQWAvailabilityDataProvider()

            With Me
                .AddParameter("AsOfDate", Core.Resources.DateWord, Core.UI.Settings.HostingEnvironment.CurrentDate, "dd/MM/yy")
                .AddParameter("Department", BusinessObjects.Resources.Resources.FAWhereabouts, "", "")
                .AddParameter("EmployeeCode", BusinessObjects.Resources.Resources.FAPersonInCharge, "", "")
                .AddParameter("MaterialGroup", Core.Resources.Group, "", "")
                .AddParameter("QWCode", BusinessObjects.Resources.Resources.QuickWearing, "", "")
                ' These three parameters are registered without the display-format argument that
                ' the date and code parameters receive.
                .AddParameter("ShowByDifferentParties", Core.Resources.ByDiffParties, False)
                .AddParameter("ShowAlsoBadRows", BusinessObjects.Resources.Resources.ShowAlsoBadRows, False)
                .AddParameter("SubTotalType", Core.Resources.ShowSubTotals, "")

                ' The column keys added here are the names BeforeLoadData uses to toggle
                ' visibility, add group summaries, group and sort. Renaming a column here requires
                ' the same change there.
                With .Columns
                    .Add("QWCode", Core.Resources.Code)
                    .Add("Caption", Core.Resources.Name)
                    .Add("UnitBrief", BusinessObjects.Resources.Resources.QntUnit)
                    .Add("Department", BusinessObjects.Resources.Resources.FAWhereabouts)
                    .Add("EmployeeCode", BusinessObjects.Resources.Resources.PersonInChargeCode)
                    .Add("EmployeeName", BusinessObjects.Resources.Resources.PersonInChargeCaption)
                    ' Cost, PartyCost and PartyCostVAT share the GetCurrencyFormat(18, 4) format,
                    ' while Quantity uses GetCurrencyFormat(14, 4).
                    .Add("Cost", BusinessObjects.Resources.Resources.MatRepCurrentCost).Format = DecimalExtension.GetCurrencyFormat(18, 4)
                    With .Add("Quantity", Core.Resources.Quantity)
                        ' Quantity and CostSumma are the only two columns with footer totals. They
                        ' are also the two columns that get group sums when subtotals are on.
                        .FooterSum = True
                        .Format = DecimalExtension.GetCurrencyFormat(14, 4)
                    End With
                    .Add("CostSumma", Core.Resources.Summa).FooterSum = True
                    .Add("QWAccCode", Core.Resources.Account)
                    .Add("Group", Core.Resources.Group)
                    .Add("Description", Core.Resources.Specification)
                    .Add("IncomeDate", BusinessObjects.Resources.Resources.ExploitationDateShort)

                    ' The party columns from here down, plus Cost and IncomeDate, are shown only
                    ' when ShowByDifferentParties is True; see BeforeLoadData.
                    .Add("PartyPartCode", Core.Resources.Supplier)
                    .Add("PartyPartCaption", Core.Resources.Name)
                    .Add("PartyCost", BusinessObjects.Resources.Resources.MTIncomeCost).Format = DecimalExtension.GetCurrencyFormat(18, 4)
                    .Add("PartyCostVAT", BusinessObjects.Resources.Resources.MTIncomeCost & " " & Core.Resources.CostWithoutVAT).Format = DecimalExtension.GetCurrencyFormat(18, 4)
                    .Add("PartyVAT", Core.Resources.OptionsVAT)
                    .Add("DocType", Core.Resources.DocumentType)
                    .Add("DocNum", Core.Resources.DocNumber)
                End With
            End With
        End Sub

        ''' <summary>
        ''' The getter applies CDate to the stored object, so the stored value must always be
        ''' convertible to Date. The constructor default and the dialog both store a date.
        ''' </summary>
        Public Property AsOfDate() As Date
            Get
                Return CDate(Parameters("AsOfDate").Value)
            End Get
            Set(value As Date)
                Parameters("AsOfDate").Value = value
            End Set
        End Property

        ''' <summary>
        ''' This code is handed to the data provider unchanged, unlike EmployeeCode and QWCode,
        ''' which are resolved to IDs first.
        ''' </summary>
        Public Property Department() As String
            Get
                Return CStr(Parameters("Department").Value)
            End Get
            Set(value As String)
                Parameters("Department").Value = value
            End Set
        End Property

        Public Property EmployeeCode() As String
            Get
                Return CStr(Parameters("EmployeeCode").Value)
            End Get
            Set(value As String)
                Parameters("EmployeeCode").Value = value
            End Set
        End Property

        Public Property MaterialGroup() As String
            Get
                Return CStr(Parameters("MaterialGroup").Value)
            End Get
            Set(value As String)
                Parameters("MaterialGroup").Value = value
            End Set
        End Property

        Public Property QWCode() As String
            Get
                Return CStr(Parameters("QWCode").Value)
            End Get
            Set(value As String)
                Parameters("QWCode").Value = value
            End Set
        End Property

        ''' <summary>
        ''' This flag drives the report Name, both captions, column visibility, and whether document
        ''' creation also fills party rows.
        ''' </summary>
        Public Property ShowByDifferentParties() As Boolean
            Get
                Return CBool(Parameters("ShowByDifferentParties").Value)
            End Get
            Set(value As Boolean)
                Parameters("ShowByDifferentParties").Value = value
            End Set
        End Property

        ''' <summary>
        ''' BeforeLoadData maps the codes to grouping columns: "1" groups by Department, "2" by
        ''' EmployeeCode, "3" by Group and "4" by QWCode. An empty value means no subtotals. Any
        ''' other non-empty value turns on group sums but groups by nothing.
        ''' </summary>
        Public Property SubTotalType() As String
            Get
                Return CStr(Parameters("SubTotalType").Value)
            End Get
            Set(value As String)
                Parameters("SubTotalType").Value = value
            End Set
        End Property

        Public Property ShowAlsoBadRows() As Boolean
            Get
                Return CBool(Parameters("ShowAlsoBadRows").Value)
            End Get
            Set(value As Boolean)
                Parameters("ShowAlsoBadRows").Value = value
            End Set
        End Property

        ''' <summary>
        ''' This name is also given to the dialog window. Example: with ShowByDifferentParties True
        ''' it returns "QWAvailabilityByParties", otherwise "QWAvailability", so the two modes carry
        ''' different names.
        ''' </summary>
        Public Overrides ReadOnly Property Name() As String
            Get
                Dim S As String = "QWAvailability"

                If ShowByDifferentParties Then
                    S = S + "ByParties"
                End If

                Return S
            End Get
        End Property

        Public Overrides ReadOnly Property HelpID() As String
            Get
                Return "ShortLifeItems_Reports_Remains"
            End Get
        End Property

        ''' <summary>
        ''' The caption combines the mode-dependent InnerCaption with AsOfDate formatted by
        ''' FormatDDMMYY, so it reflects the last parameter values.
        ''' </summary>
        Public Overrides Function Caption() As String
            Return InnerCaption & " - " & AsOfDate.FormatDDMMYY()
        End Function

        Private ReadOnly Property InnerCaption() As String
            Get
                Dim S As String = BusinessObjects.Resources.Resources.QWRepAvailability

                If ShowByDifferentParties Then
                    S = BusinessObjects.Resources.Resources.QWRepAvailByParties
                End If

                Return S
            End Get
        End Property

        ''' <summary>
        ''' Returns LoadIndication.Allways for every load.
        ''' </summary>
        Public Overrides ReadOnly Property LoadingIndication() As LoadIndication
            Get
                Return LoadIndication.Allways
            End Get
        End Property

        Public Overrides ReadOnly Property DialogSupported() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' When UseParamValues is True, the controls are prefilled from the current parameters.
        ''' Otherwise they get the defaults: today's date, empty codes, unchecked flags and no
        ''' subtotal. It returns True only when the dialog is accepted, and only then are the
        ''' parameters overwritten.
        ''' </summary>
        Protected Overrides Function ShowDialog(ByVal UseParamValues As Boolean, IsRefreshMode As Boolean) As Boolean
            With New DialogWindow
                .Caption = InnerCaption
                .Name = Name
                .HelpId = HelpID

                Dim LG As DevExpress.Xpf.LayoutControl.LayoutGroup

                LG = .AddHorizontalLayoutGroup

                ' The store-values button is added only outside refresh mode.
                If Not IsRefreshMode Then
                    .AddStoreValuesButton(LG)
                End If

                Dim DC = .AddDateControl(LG, "AsOfDate", Core.Resources.DateWord)
                ' The CType to Date? gives both branches of If() a common nullable type, because
                ' the non-nullable AsOfDate widens to it.
                DC.EditValue = If(UseParamValues, AsOfDate, CType(Settings.HostingEnvironment.CurrentDate, Date?))
                .AddSpecialDateButton(LG, DC)

                .AddDropDownControl("Department", BusinessObjects.Resources.Resources.FAWhereabouts,
                                  New Directories.FADepartmentsListDataView(True)).Code = If(UseParamValues, Department, String.Empty)

                .AddDropDownControl("EmployeeCode", BusinessObjects.Resources.Resources.FAPersonInCharge,
                                  New Directories.EmployeesDataView(True)).Code = If(UseParamValues, EmployeeCode, String.Empty)

                .AddDropDownControl("MaterialGroup", Core.Resources.Group, New Directories.MTGroupDataView("", True)).Code = If(UseParamValues, MaterialGroup, String.Empty)

                .AddDropDownControl("QWCode", BusinessObjects.Resources.Resources.QuickWearing, New Directories.MaterialsDataView(False, True, False), False, False, True, True, 12).Code = If(UseParamValues, QWCode, String.Empty)

                .AddLine()

                ' The control key "ShowByDiffParties" differs from the parameter name
                ' "ShowByDifferentParties". The read-back below uses the control key, so both
                ' spellings must change together.
                .AddBooleanControl("ShowByDiffParties", Core.Resources.ByDiffParties).IsChecked = If(UseParamValues, ShowByDifferentParties, False)

                .AddBooleanControl("ShowAlsoBadRows", BusinessObjects.Resources.Resources.ShowAlsoBadRows).IsChecked = If(UseParamValues, ShowAlsoBadRows, False)

                .AddLine()

                .AddDropDownControl("SubTotalType", Core.Resources.ShowSubTotals, New DirectoriesInner.MTSubTotalsTypesDataView(True)).Code = If(UseParamValues, SubTotalType, "")

                ' Values are read back by the same control keys used above. A cancelled dialog
                ' leaves every parameter as it was.
                If .ShowDialog Then
                    AsOfDate = CDate(.Value("AsOfDate"))
                    Department = CStr(.Value("Department"))
                    EmployeeCode = CStr(.Value("EmployeeCode"))
                    MaterialGroup = CStr(.Value("MaterialGroup"))
                    QWCode = CStr(.Value("QWCode"))
                    ShowByDifferentParties = CBool(.Value("ShowByDiffParties"))
                    ShowAlsoBadRows = CBool(.Value("ShowAlsoBadRows"))
                    SubTotalType = CStr(.Value("SubTotalType"))

                    Return True
                Else
                    Return False
                End If
            End With
        End Function

        ''' <summary>
        ''' Requires DataProvider to be the QWAvailabilityDataProvider set in the constructor,
        ''' otherwise the CType throws. Department, MaterialGroup and the two flags pass straight
        ''' through. Employee and item codes become IDs, where -1 is the no-ID value.
        ''' </summary>
        Protected Overrides Sub ApplyParametersToDataProvider()
            Dim DP = CType(DataProvider, QWAvailabilityDataProvider)

            With DP
                .AsOfDate = AsOfDate
                .Department = Department

                ' A blank or whitespace-only code gives EmplID = -1. A code that the employee
                ' cache cannot resolve also gives -1, so both cases reach the provider the same
                ' way.
                If String.IsNullOrWhiteSpace(EmployeeCode) Then
                    .EmplID = -1
                Else
                    Dim EmpRow As EmployeesCacheRow = BOS.Cache.Employees.GetEmployeeByCode(EmployeeCode, True)

                    If EmpRow IsNot Nothing Then
                        .EmplID = EmpRow.EmployeeID
                    Else
                        .EmplID = -1
                    End If
                End If

                .MaterialGroup = MaterialGroup

                ' Works the same way for the item code: blank or unresolved gives MTID = -1, and
                ' otherwise the cached material's MTID is used.
                If String.IsNullOrWhiteSpace(QWCode) Then
                    .MTID = -1
                Else
                    Dim Mat = BOS.Cache.Materials.GetMaterialByCode(QWCode, True)

                    If Mat IsNot Nothing Then
                        .MTID = Mat.MTID
                    Else
                        .MTID = -1
                    End If
                End If

                .ShowByDifferentParties = ShowByDifferentParties
                .ShowAlsoBadRows = ShowAlsoBadRows
            End With
        End Sub

        ''' <summary>
        ''' Runs before each load. Existing grouping is removed first so a changed SubTotalType does
        ''' not stack a new group on the old one. Example: SubTotalType "2" groups by EmployeeCode,
        ''' and each group shows summed Quantity and CostSumma.
        ''' </summary>
        Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
            With dvp
                .RemoveGrouping()

                If ShowByDifferentParties Then
                    .ColumnVisible("Cost") = True
                Else
                    .ColumnVisible("Cost") = False
                End If

                .ColumnVisible("IncomeDate") = ShowByDifferentParties
                .ColumnVisible("PartyPartCode") = ShowByDifferentParties
                .ColumnVisible("PartyPartCaption") = ShowByDifferentParties
                .ColumnVisible("DocNum") = ShowByDifferentParties
                .ColumnVisible("DocType") = ShowByDifferentParties
                .ColumnVisible("PartyCost") = ShowByDifferentParties
                .ColumnVisible("PartyCostVAT") = ShowByDifferentParties
                .ColumnVisible("PartyVAT") = ShowByDifferentParties

                If Not String.IsNullOrWhiteSpace(SubTotalType) Then

                    .ColumnGroupSummary("Quantity") = DevExpress.Data.SummaryItemType.Sum
                    .ColumnGroupSummary("CostSumma") = DevExpress.Data.SummaryItemType.Sum

                    Select Case SubTotalType
                        Case "1"
                            .GroupByColumns("Department")
                        Case "2"
                            .GroupByColumns("EmployeeCode")
                        Case "3"
                            .GroupByColumns("Group")
                        Case "4"
                            .GroupByColumns("QWCode")
                    End Select
                End If

                ' The default sort, QWCode then Department ascending, is applied only when the
                ' panel has no sort yet, so a sort the user chose survives reloads.
                If Not .IsSorted Then
                    .ColumnSortOrder("QWCode") = DevExpress.Data.ColumnSortOrder.Ascending
                    .ColumnSortOrder("Department") = DevExpress.Data.ColumnSortOrder.Ascending
                End If
            End With
        End Sub

        ''' <summary>
        ''' The CreateDoc function is offered only when a panel exists and has a focused row. Its
        ''' handler opens the document-type menu.
        ''' </summary>
        Protected Overrides Sub InitContextFunctions()
            If CurrentViewPanel IsNot Nothing Then
                With CurrentViewPanel
                    If Not IsNothing(.FocusedRow) Then
                        .AddContextFunction("ContextFunctions", "CreateDoc", Core.Resources.CreateDoc, New ButtonClickFunction(AddressOf ShowCreateNewDocuments))
                    End If
                End With
            End If
        End Sub

        ''' <summary>
        ''' Builds a popup menu from the document-type list, keeping only QWOffDoc and QWMoveDoc.
        ''' Each entry is added only if BOS.UserAccess allows the matching command. The entry's Tag
        ''' holds its DocumentType so that CreateNewDocuments can dispatch on it. Any exception goes
        ''' to Settings.ErrorHandler instead of propagating.
        ''' </summary>
        Private Sub ShowCreateNewDocuments()
            Dim menu As System.Windows.Controls.ContextMenu

            Try
                menu = New System.Windows.Controls.ContextMenu
                menu.FontFamily = New System.Windows.Media.FontFamily(Settings.GetFontFamily)
                menu.FontSize = Settings.GetFontSize
                Dim query = From row In BOS.Data.GetDocumentTypesDataProviderInnerDir(False, "DOCUMENT", False, False).Execute()
                            Where row.fType = DocumentType.QWOffDoc OrElse row.fType = DocumentType.QWMoveDoc
                            Select row.fComment, row.fType
                Dim mi As System.Windows.Controls.MenuItem

                For Each row In query
                    Select Case row.fType
                        Case DocumentType.QWMoveDoc
                            If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.ShortLifeItemsSS, NavigationBarCommands.QWMove, True) Then
                                mi = New System.Windows.Controls.MenuItem
                                mi.Header = row.fComment
                                mi.Tag = row.fType
                                AddHandler mi.Click, AddressOf CreateNewDocuments
                                menu.Items.Add(mi)
                            End If
                        Case DocumentType.QWOffDoc
                            If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.ShortLifeItemsSS, NavigationBarCommands.QWOff, True) Then
                                mi = New System.Windows.Controls.MenuItem
                                mi.Header = row.fComment
                                mi.Tag = row.fType
                                AddHandler mi.Click, AddressOf CreateNewDocuments
                                menu.Items.Add(mi)
                            End If
                    End Select
                Next

                menu.ToolTip = Core.Resources.NewDocuments
                menu.PlacementTarget = Settings.HostingEnvironment.LayoutManager
                menu.Placement = System.Windows.Controls.Primitives.PlacementMode.Center
                menu.VerticalOffset = 0
                menu.HorizontalOffset = 0
                ' The menu opens only when at least one entry passed the access checks. Example:
                ' if the user may use neither command, nothing appears.
                menu.IsOpen = menu.Items.Count > 0
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Asks once, with No as the default, whether quantities should be the full available
        ''' amount instead of 1. It then dispatches on the DocumentType stored in the clicked item's
        ''' Tag. A focused row is required even when the document will be built from a multi-row
        ''' selection.
        ''' </summary>
        Private Sub CreateNewDocuments(sender As Object, e As Windows.RoutedEventArgs)
            Try
                If CurrentViewPanel Is Nothing Then Return

                Dim FillAvailQty As Boolean = False

                If Not IsNothing(CurrentViewPanel.FocusedRow) Then
                    FillAvailQty = Core.UI.MessageBox.Show(BusinessObjects.Resources.Resources.FillAllAvailability, Common.CommonConst.ProgramName,
                                                   MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes

                    Select Case CType(CType(sender, System.Windows.Controls.MenuItem).Tag, DocumentType)
                        Case DocumentType.QWMoveDoc
                            CreateNewQWMoveDoc(FillAvailQty)
                        Case DocumentType.QWOffDoc
                            CreateNewQWOffDoc(FillAvailQty)
                    End Select
                End If
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try
        End Sub

        ''' <summary>
        ''' gridRow is the shared counter that gives each specification row its RowID and each party
        ''' row its GridRow, which keeps the two lists paired. Example: three selected rows get IDs
        ''' 0, 1 and 2, and MaxRowId ends at 3.
        ''' </summary>
        Private Sub CreateNewQWOffDoc(FillAvailQty As Boolean)
            If CurrentViewPanel Is Nothing Then Return

            Dim Doc As New QWOff(BOS)
            Dim gridRow As Integer = 0

            With Doc
                ' GetSelectedAny False means only the focused row is used.
                If CurrentViewPanel.GetSelectedAny = False Then 'Работаем только с текущей записью - тоесть в фокусе

                    Dim CurrentRow = CType(CurrentViewPanel.FocusedRow, QWAvailabilityRow)

                    If CurrentRow IsNot Nothing Then
                        If ShowByDifferentParties Then
                            Dim CurrentPartiesListRow As Engines.MTEngine.PartyRow = GetCurrentPartiesListRow(CurrentRow, FillAvailQty, gridRow)
                            .QWExpDocSelectedPartiesList.Add(CurrentPartiesListRow)
                        End If

                        .QWList.Add(GetCurrentQWOffListRow(Doc, CurrentRow, FillAvailQty, gridRow))
                        .Department = CurrentRow.Department
                        .ResponsePersonCode = CurrentRow.EmployeeCode
                        gridRow += 1
                    End If
                Else
                    'Тут добавляем на основе выделеных строк
                    Dim selRows = CurrentViewPanel.GetSelectedRows(Of QWAvailabilityRow)()
                    ' Department and employee go on the document header once, so all selected rows
                    ' must share one distinct pair. Example: two rows in one department with
                    ' different employees give two pairs and raise ASException. The selection is
                    ' non-empty in this branch, so Pls(0) exists.
                    Dim Pls = From row In selRows
                              Select row.Department, row.EmployeeCode Distinct

                    If Pls.Count > 1 Then
                        Throw New ASException(BusinessObjects.Resources.Resources.RowsMustHaveSameDepartmentAndEmployee)
                    End If

                    .Department = Pls(0).Department
                    .ResponsePersonCode = Pls(0).EmployeeCode

                    For Each CurrentRow In selRows

                        If ShowByDifferentParties Then
                            Dim CurrentPartiesListRow As Engines.MTEngine.PartyRow = GetCurrentPartiesListRow(CurrentRow, FillAvailQty, gridRow)
                            .QWExpDocSelectedPartiesList.Add(CurrentPartiesListRow)
                        End If

                        .QWList.Add(GetCurrentQWOffListRow(Doc, CurrentRow, FillAvailQty, gridRow))
                        gridRow += 1
                    Next
                End If

                .MaxRowId = gridRow
            End With

            ' The document is only built and shown in a document window; this method does not save
            ' it.
            modDocumentWindow.GetDocumentWindow(Doc).Show(False)
        End Sub

        ''' <summary>
        ''' Mirrors CreateNewQWOffDoc with the same row numbering and selection check. The
        ''' difference is that it fills DepartmentOut and ResponsePersonOutCode, the outgoing side,
        ''' instead of Department and ResponsePersonCode.
        ''' </summary>
        Private Sub CreateNewQWMoveDoc(FillAvailQty As Boolean)
            If CurrentViewPanel Is Nothing Then Return

            Dim Doc As New QWMove(BOS)
            Dim gridRow As Integer = 0

            With Doc
                If CurrentViewPanel.GetSelectedAny = False Then 'Работаем только с текущей записью - тоесть в фокусе

                    Dim CurrentRow = CType(CurrentViewPanel.FocusedRow, QWAvailabilityRow)

                    If CurrentRow IsNot Nothing Then
                        If ShowByDifferentParties Then
                            Dim CurrentPartiesListRow As Engines.MTEngine.PartyRow = GetCurrentPartiesListRow(CurrentRow, FillAvailQty, gridRow)
                            .QWExpDocSelectedPartiesList.Add(CurrentPartiesListRow)
                        End If

                        .QWList.Add(GetCurrentQWMoveListRow(Doc, CurrentRow, FillAvailQty, gridRow))
                        .DepartmentOut = CurrentRow.Department
                        .ResponsePersonOutCode = CurrentRow.EmployeeCode
                        gridRow += 1
                    End If
                Else
                    'Тут добавляем на основе выделеных строк
                    Dim selRows = CurrentViewPanel.GetSelectedRows(Of QWAvailabilityRow)()
                    Dim Pls = From row In selRows
                              Select row.Department, row.EmployeeCode Distinct

                    If Pls.Count > 1 Then
                        Throw New ASException(BusinessObjects.Resources.Resources.RowsMustHaveSameDepartmentAndEmployee)
                    End If

                    .DepartmentOut = Pls(0).Department
                    .ResponsePersonOutCode = Pls(0).EmployeeCode

                    For Each CurrentRow In selRows
                        If ShowByDifferentParties Then
                            Dim CurrentPartiesListRow As Engines.MTEngine.PartyRow = GetCurrentPartiesListRow(CurrentRow, FillAvailQty, gridRow)
                            .QWExpDocSelectedPartiesList.Add(CurrentPartiesListRow)
                        End If

                        .QWList.Add(GetCurrentQWMoveListRow(Doc, CurrentRow, FillAvailQty, gridRow))
                        gridRow += 1
                    Next
                End If

                .MaxRowId = gridRow
            End With

            modDocumentWindow.GetDocumentWindow(Doc).Show(False)
        End Sub

        ''' <summary>
        ''' Loads the Material by the row's QWID and copies its code, caption, expense method, unit
        ''' fraction and unit brief. PartyMethod is PartySelected in party mode, because explicit
        ''' party rows are added alongside, and AutoSelection otherwise. Quantity is the row's full
        ''' quantity or 1.
        ''' </summary>
        Private Function GetCurrentQWMoveListRow(Doc As QWMove, CurrentRow As QWAvailabilityRow, FillAvailQty As Boolean, RowID As Integer) As QWMove.QWMoveSpecificationRow
            Dim Result As New QWMove.QWMoveSpecificationRow(Doc)
            Dim M As New Material(BOS, CurrentRow.QWID, False, True)

            With Result
                .RowID = RowID
                .MTCode = M.MTCode
                .MTName = M.Caption

                If ShowByDifferentParties Then
                    .PartyMethod = Core.Resources.PartySelected
                Else
                    .PartyMethod = Core.Resources.AutoSelection
                End If

                .MTID = CurrentRow.QWID
                .ExpenseMethod = M.ExpenseMethod
                .Quantity = If(FillAvailQty, CurrentRow.Quantity, Decimal.One)
                .UnitFraction = M.UnitFraction
                .UnitBrief = M.UnitBrief
            End With

            Return Result
        End Function

        ''' <summary>
        ''' Fills a QWOff specification row exactly as GetCurrentQWMoveListRow fills a QWMove row.
        ''' Only the row and document types differ.
        ''' </summary>
        Private Function GetCurrentQWOffListRow(Doc As QWOff, CurrentRow As QWAvailabilityRow, FillAvailQty As Boolean, RowID As Integer) As QWOff.QWOffSpecificationRow
            Dim Result As New QWOff.QWOffSpecificationRow(Doc)
            Dim M As New Material(BOS, CurrentRow.QWID, False, True)

            With Result
                .RowID = RowID
                .MTCode = M.MTCode
                .MTName = M.Caption

                If ShowByDifferentParties Then
                    .PartyMethod = Core.Resources.PartySelected
                Else
                    .PartyMethod = Core.Resources.AutoSelection
                End If

                .MTID = CurrentRow.QWID
                .ExpenseMethod = M.ExpenseMethod
                .Quantity = If(FillAvailQty, CurrentRow.Quantity, Decimal.One)
                .UnitFraction = M.UnitFraction
                .UnitBrief = M.UnitBrief
            End With

            Return Result
        End Function

        ''' <summary>
        ''' Identifies the party through the row's PartyBase and PartyRow, and links it to the
        ''' specification row through GridRow = RowID. Example: with Quantity 5, Cost 2 and
        ''' CostSumma 10, filling gives Qty = ExpQty = 5 and ExpSumma 10. Otherwise it gives Qty =
        ''' ExpQty = 1 and ExpSumma 2, while Summa stays 10.
        ''' </summary>
        Private Function GetCurrentPartiesListRow(CurrentRow As QWAvailabilityRow, FillAvailQty As Boolean, RowID As Integer) As Engines.MTEngine.PartyRow
            Dim Result As New Engines.MTEngine.PartyRow

            With Result
                .Base = CurrentRow.PartyBase
                .Row = CurrentRow.PartyRow
                .GridRow = RowID
                .IncomeDate = CurrentRow.IncomeDate.Value
                .MTID = CurrentRow.QWID
                .Qty = If(FillAvailQty, CurrentRow.Quantity, Decimal.One)
                .ExpQty = If(FillAvailQty, CurrentRow.Quantity, Decimal.One)
                .Summa = CurrentRow.CostSumma
                .Cost = CurrentRow.Cost
                .ExpSumma = If(FillAvailQty, .Summa, .Cost)
            End With

            Return Result
        End Function
    End Class
End Namespace
