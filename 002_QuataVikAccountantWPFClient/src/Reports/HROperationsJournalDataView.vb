' Builds a report view that lists HR document operations over a period, filtered by employee,
' department, position and document type, plus a subclass that lists the operations for one
' document ISN. The constructor registers the parameters and grid columns. The typed properties
' read and write those parameters. ShowDialog fills them from user input, and
' ApplyParametersToDataProvider copies them into the data provider before data loads. Edit, view,
' delete, preview and history actions all work on the focused row's underlying document
' (Row.Base). When built with a list of selected employees, the dialog leaves out the employee and
' department pickers and never overwrites those two parameters.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core
Imports QuataVik.Core.Directories
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.Documents
Imports QuataVik.Core.UI.Reports
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports System.Windows
Imports DevExpress.Data
Namespace Reports

    ''' <summary>
    ''' Journal grid over HROperationsJournalRow items; each row carries its source document in
    ''' Base, which every row action uses.
    ''' </summary>
    Public Class HROperationsJournalDataView : Inherits DataView(Of BusinessObjects.Reports.HROperationsJournalRow, BusinessObjectsServer)
        ''' <summary>
        ''' Set once in the constructor; decides whether the employee and department filters appear
        ''' in the dialog and are written back after it closes.
        ''' </summary>
        Private IsForSelectedEmployees As Boolean = False
        Private ListOfSelectedEmployeesID As List(Of Integer)
        Private ParamsAnalyticsCount As Integer = BOS.Params.AnalyticsCount

        ''' <summary>
        ''' Passing Nothing gives a journal over all employees; any non-Nothing list, even an empty
        ''' one, marks the view as limited to selected employees.
        ''' </summary>
        Public Sub New(Optional ByVal SelectedRows As List(Of Integer) = Nothing)
            ListOfSelectedEmployeesID = SelectedRows
            IsForSelectedEmployees = SelectedRows IsNot Nothing
            ' The provider is created once with the selection; the other filters reach it later
            ' through ApplyParametersToDataProvider.
            DataProvider = BOS.Data.GetHROperationsJournalDataProvider(SelectedRows)

            ' The default period comes from the hosting environment's begin and end dates,
            ' displayed with a two-digit year.
            AddParameter("DateBegin", Core.Resources.DatePeriodBegin, Settings.HostingEnvironment().DateBegin, "dd/MM/yy")
            AddParameter("DateEnd", Core.Resources.DatePeriodEnd, Settings.HostingEnvironment().DateEnd, "dd/MM/yy")
            ' The extra argument Not IsForSelectedEmployees makes these two parameters register
            ' differently when the view is limited to selected employees.
            AddParameter("Employee", Core.Resources.Employee, "", "", Not IsForSelectedEmployees)
            AddParameter("Department", BusinessObjects.Resources.Resources.Department, "", "", Not IsForSelectedEmployees)
            AddParameter("Position", Core.Resources.Position, "")
            ' Holds the string produced by the multi-select document type dropdown, which the
            ' dialog stores under the key "DocTypes" rather than "DocType".
            AddParameter("DocType", BusinessObjects.Resources.Resources.MatRepOperationType, "")
            With Columns
                .Add("Date", Core.Resources.DateWord)
                .Add("DocNum", Core.Resources.DocNumber)
                .Add("DocType", Core.Resources.TypeWord)
                .Add("EmplCode", BusinessObjects.Resources.Resources.TabelNum)
                .Add("EmplCaption", Core.Resources.Name)
                .Add("Department", BusinessObjects.Resources.Resources.Department)
                .Add("DepartmentCaption", Core.Resources.Name)
                .Add("Position", Core.Resources.Position)
                .Add("PositionCaption", Core.Resources.Name)
                .Add("FHCode", BusinessObjects.Resources.Resources.FeeHoldCode)
                .Add("FHCaption", BusinessObjects.Resources.Resources.FeeHoldName)
                ' FooterSum makes the grid show the total of Summ in the footer.
                .Add("Summ", BusinessObjects.Resources.Resources.CalcSumm).FooterSum = True
                .Add("Comment", Core.Resources.Comment)
            End With
        End Sub

        ''' <summary>
        ''' These properties are typed wrappers over Parameters entries and rely on implicit
        ''' conversion of Value, so each key must match a name registered in the constructor.
        ''' </summary>
        Public Property DateBegin As Date
            Get
                Return Parameters("DateBegin").Value
            End Get
            Set(value As Date)
                Parameters("DateBegin").Value = value
            End Set
        End Property

        Public Property DateEnd As Date
            Get
                Return Parameters("DateEnd").Value
            End Get
            Set(value As Date)
                Parameters("DateEnd").Value = value
            End Set
        End Property

        Public Property Employee As String
            Get
                Return Parameters("Employee").Value
            End Get
            Set(value As String)
                Parameters("Employee").Value = value
            End Set
        End Property

        Public Property Department As String
            Get
                Return Parameters("Department").Value
            End Get
            Set(value As String)
                Parameters("Department").Value = value
            End Set
        End Property

        Public Property Position As String
            Get
                Return Parameters("Position").Value
            End Get
            Set(value As String)
                Parameters("Position").Value = value
            End Set
        End Property

        Public Property DocType As String
            Get
                Return Parameters("DocType").Value
            End Get
            Set(value As String)
                Parameters("DocType").Value = value
            End Set
        End Property

        Public Overrides ReadOnly Property Name As String
            Get
                Return "HROperationsJournal"
            End Get
        End Property

        Public Overrides ReadOnly Property DataViewGroup() As String
            Get
                Return BusinessObjects.Resources.Resources.HROperationsJournal
            End Get
        End Property

        ''' <summary>
        ''' The caption embeds the current period, so it changes whenever the dialog stores new
        ''' dates.
        ''' </summary>
        Public Overrides Function Caption() As String
            Return String.Format(BusinessObjects.Resources.Resources.HROperationsJournalReport, DateBegin.FormatDDMMYY(), DateEnd.FormatDDMMYY())
        End Function

        Public Overrides ReadOnly Property HelpID() As String
            Get
                Return "Salary_Reports_HROperations"
            End Get
        End Property

        ''' <summary>
        ''' Edit and delete depend on AllowOperation, while view, preview and document history are
        ''' always offered.
        ''' </summary>
        Public Overrides ReadOnly Property AllowEdit As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        Public Overrides ReadOnly Property AllowView As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property AllowPreview() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property AllowDelete As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        Public Overrides ReadOnly Property AllowDocumentHistory() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property LoadingIndication As LoadIndication
            Get
                Return Core.UI.LoadIndication.Allways
            End Get
        End Property

        Public Overrides ReadOnly Property DialogSupported As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' With UseParamValues true, the controls are prefilled from the current parameters;
        ''' otherwise they get the environment's default dates and blank filters. In refresh mode
        ''' the store-values button is left out. The method returns True only when the user
        ''' confirms, and only then are the parameters overwritten.
        ''' </summary>
        Protected Overrides Function ShowDialog(ByVal UseParamValues As Boolean, ByVal IsRefreshMode As Boolean) As Boolean
            Dim EmployeeView = New EmployeesDataView(True, "", True)
            Dim DepartmentView = New CodeCaptionPairsDataView("DEPARTMENTS")
            Dim PositionView = New CodeCaptionPairsDataView("POSITIONS")
            Dim DocTypeView = New DocumentTypesDataView(False, "HRDOCUMENT", False, False)

            Dim Dialog As New DialogWindow(Nothing)
            Dialog.Caption = Caption()
            Dialog.Name = Name
            Dialog.HelpId = HelpID
            Dim PeriodLayout As DevExpress.Xpf.LayoutControl.LayoutGroup = Dialog.AddHorizontalLayoutGroup()
            If Not IsRefreshMode Then
                Dialog.AddStoreValuesButton(PeriodLayout)
            End If
            Dim dateBeginControl = Dialog.AddDateControl(PeriodLayout, "DateBegin", Core.Resources.DatePeriod,
                                                         False, True, Not UseParamValues)
            dateBeginControl.EditValue = If(UseParamValues, DateBegin, Settings.HostingEnvironment.DateBegin)

            Dim dateEndControl = Dialog.AddDateControl(PeriodLayout, "DateEnd", "", False, True, Not UseParamValues)
            dateEndControl.EditValue = If(UseParamValues, DateEnd, Settings.HostingEnvironment.DateEnd)

            Dialog.AddSpecialDateButton(PeriodLayout, dateBeginControl, dateEndControl)

            If Not IsForSelectedEmployees Then
                Dim vdEmployee = Dialog.AddDropDownControl("Employee", Core.Resources.Employee, EmployeeView)
                vdEmployee.Code = If(UseParamValues, Employee, String.Empty)
                Dim vdDepartment = Dialog.AddDropDownControl("Department", BusinessObjects.Resources.Resources.Department, DepartmentView)
                vdDepartment.Code = If(UseParamValues, Department, String.Empty)
            End If
            Dim vdPosition = Dialog.AddDropDownControl("Position", Core.Resources.Position, PositionView)
            vdPosition.Code = If(UseParamValues, Position, String.Empty)
            ' Document types accept several selections joined into one string; that string is read
            ' back under the same "DocTypes" key.
            Dim MultiSelectDropdown = Dialog.AddMultiSelectDropDownControl("DocTypes", Core.Resources.TypeWord, DocTypeView, False, True)
            MultiSelectDropdown.SelectedString = If(UseParamValues, DocType, String.Empty)

            ' Each time the dialog validates, the handler passes both chosen dates to
            ' Settings.ValidateWrongPeriod.
            AddHandler Dialog.WindowValidation, AddressOf ParametersDialogValidation
            Dim DialogResult = Dialog.ShowDialog

            If DialogResult Then
                DateBegin = Dialog.Value("DateBegin")
                DateEnd = Dialog.Value("DateEnd")
                If Not IsForSelectedEmployees Then
                    Employee = Dialog.Value("Employee")
                    Department = Dialog.Value("Department")
                End If
                Position = Dialog.Value("Position")
                DocType = Dialog.Value("DocTypes")
                Return True
            Else
                Return False
            End If
        End Function

        Private Sub ParametersDialogValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
            Settings.ValidateWrongPeriod(dialog.Value("DateBegin"), dialog.Value("DateEnd"), True)
        End Sub

        ''' <summary>
        ''' Copies every filter into the provider. The employee code is turned into an ID through
        ''' the employee cache. Both a blank code and a code missing from the cache produce EmplID
        ''' -1; for example, a code with no cached employee is sent exactly like an empty filter.
        ''' </summary>
        Protected Overrides Sub ApplyParametersToDataProvider()
            With DirectCast(DataProvider, BusinessObjects.Reports.HROperationsJournalDataProvider)
                .DateBegin = DateBegin
                .DateEnd = DateEnd
                .Department = Department
                .Position = Position
                .DocType = DocType
                If Not String.IsNullOrWhiteSpace(Employee) Then
                    ' The cache returns a general row, which is cast to EmployeesCacheRow to reach
                    ' EmployeeID.
                    Dim row = BOS.Cache.Employees.GetEmployeeByCode(Employee, True)

                    If row IsNot Nothing Then
                        .EmplID = CType(row, EmployeesCacheRow).EmployeeID
                    Else
                        .EmplID = -1
                    End If
                Else
                    .EmplID = -1
                End If
            End With
        End Sub

        ''' <summary>
        ''' Sorts by date and then by personnel number only when the user has not already sorted the
        ''' panel, so a user's own sort order is kept.
        ''' </summary>
        Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
            With dvp
                If Not .IsSorted Then
                    .ColumnSortOrder("Date") = DevExpress.Data.ColumnSortOrder.Ascending
                    .ColumnSortOrder("EmplCode") = DevExpress.Data.ColumnSortOrder.Ascending
                End If
            End With
        End Sub

        ''' <summary>
        ''' Edit and View share ShowDoc and differ only in the read-only flag.
        ''' </summary>
        Public Overrides Sub Edit()
            ShowDoc()
        End Sub

        Public Overrides Sub View()
            ShowDoc(True)
        End Sub

        ''' <summary>
        ''' Does nothing when there is no current panel or no focused row. Otherwise it opens the
        ''' row's base document, passing the panel Id so the document window is tied to this panel.
        ''' </summary>
        Private Sub ShowDoc(Optional ByVal IsReadOnly As Boolean = False)
            If CurrentViewPanel IsNot Nothing Then
                With CurrentViewPanel
                    If Not IsNothing(.FocusedRow) Then
                        Dim Row As BusinessObjects.Reports.HROperationsJournalRow = .FocusedRow
                        If Row IsNot Nothing Then
                            modDocumentWindow.ShowDocument(Row.Base, 0, IsReadOnly,,
                                                           .Id)
                        End If
                    End If
                End With
            End If
        End Sub

        ''' <summary>
        ''' The base document is captured before deletion so that, if DeleteDocument reports
        ''' success, the panel can update the row for that same document.
        ''' </summary>
        Public Overrides Sub Delete()
            If CurrentViewPanel IsNot Nothing Then
                With CurrentViewPanel
                    If Not IsNothing(.FocusedRow) Then
                        Dim Row = CType(.FocusedRow, Accountant.BusinessObjects.Reports.HROperationsJournalRow)
                        If Row IsNot Nothing Then
                            Dim tmpBase = Row.Base
                            If DeleteDocument(tmpBase, 0,) Then
                                .Update(tmpBase, True)
                            End If
                        End If
                    End If
                End With
            End If
        End Sub

        ''' <summary>
        ''' A RowHandle of -1 means the focused row; any other handle is looked up in the panel. The
        ''' preview is the first item of the tuple from GetDocumentPreviewTemplate, and Nothing
        ''' comes back when there is no panel or no row.
        ''' </summary>
        Public Overrides Function Preview(Optional ByVal RowHandle As Integer = -1,
                                          Optional ByVal Template As PrintTemplate = Nothing) As Object
            If CurrentViewPanel Is Nothing Then Return Nothing
            Dim Row As BusinessObjects.Reports.HROperationsJournalRow
            If RowHandle = -1 Then
                Row = CType(CurrentViewPanel.FocusedRow, BusinessObjects.Reports.HROperationsJournalRow)
            Else
                Row = CType(CurrentViewPanel.Row(RowHandle), BusinessObjects.Reports.HROperationsJournalRow)
            End If
            If Row IsNot Nothing Then
                Return GetDocumentPreviewTemplate(Row.Base).Item1
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Opens a separate document log view for the focused row's base document.
        ''' </summary>
        Public Overrides Sub DocumentHistory()
            If CurrentViewPanel IsNot Nothing Then
                Dim Row As QuataVik.Accountant.BusinessObjects.Reports.HROperationsJournalRow =
                        CurrentViewPanel.FocusedRow
                If Row IsNot Nothing Then
                    Dim DocumentLogDataView As New Core.UI.Reports.DocumentLogDataView(Row.Base)
                    DocumentLogDataView.Show(, True)
                End If
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Variant fixed to the operations of one document ISN, with no parameter dialog and a caption
    ''' built from a resource plus an optional suffix.
    ''' </summary>
    Public Class HROperationsJournalByISNDataView : Inherits HROperationsJournalDataView
        Private JournalCaption As String = BusinessObjects.Resources.Resources.HROperationsJournal

        Public Sub New(ByVal ISN As Guid, Optional ByVal sCaption As String = "")
            ' Calls the base constructor without a selection, so the dialog-related filters exist
            ' but are never edited here because DialogSupported is False.
            MyBase.New()
            ' Clears IncludeCaptionToolTip for the inherited parameters only; DocISN is added
            ' after the loop and keeps its default setting.
            For Each Key In Parameters
                Parameters(Key.Key).IncludeCaptionToolTip = False
            Next
            AddParameter("DocISN", Core.Resources.DocumentISN, Guid.Empty,)
            DocISN = ISN
            ' For example, an sCaption of "Order 5" gives the journal resource text followed by "
            ' - Order 5"; a blank sCaption leaves the resource text alone.
            If Not String.IsNullOrWhiteSpace(sCaption) Then JournalCaption += " - " & sCaption
        End Sub

        Private Property DocISN As Guid
            Get
                Return Parameters("DocISN").Value
            End Get
            Set(value As Guid)
                Parameters("DocISN").Value = value
            End Set
        End Property

        Public Overrides ReadOnly Property Name As String
            Get
                Return "HROperationsJournalByISN"
            End Get
        End Property

        Public Overrides Function Caption() As String
            Return JournalCaption
        End Function

        Public Overrides Function CaptionToolTip() As String
            Return JournalCaption
        End Function

        Public Overrides ReadOnly Property DialogSupported As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' The base call runs first and then the dates are cleared and DocISN is set. In the
        ''' reverse order, the base call would put the period dates back and the journal would be
        ''' limited by period as well as by ISN.
        ''' </summary>
        Protected Overrides Sub ApplyParametersToDataProvider()
            MyBase.ApplyParametersToDataProvider()
            With DirectCast(DataProvider, BusinessObjects.Reports.HROperationsJournalDataProvider)
                .DateBegin = Nothing
                .DateEnd = Nothing
                .DocISN = DocISN
            End With
        End Sub

    End Class
End Namespace
