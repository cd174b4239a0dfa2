' Defines an employee-list report grid with a parameter dialog, a context menu of per-employee
' reports, photo tooltips and a per-employee e-mail export of calculation sheets. The constructor
' registers four named parameters and the full column set. The typed properties read and write
' those parameters by the same string keys. The nested dialog fills the parameters through
' ApplyParams before a load. ApplyParametersToDataProvider then pushes three of them into the data
' provider, and BeforeLoadData uses Extended to show or hide columns. Each context-menu handler
' reads the current panel's focused or selected rows and opens another report for one employee or
' a list of employee IDs.
Imports System.Windows
Imports System.Windows.Controls
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.Converters
Imports QuataVik.Core.UI.SendFileTo
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.LayoutControl

Namespace Reports
    ''' <summary>
    ''' Grid view over WRepEmplListRow rows served through Main.BOS; the parameter keys, column
    ''' field names and context-function ids below are matched by string elsewhere in the class.
    ''' </summary>
    Public Class WRepEmplListDataView
        Inherits DataView(Of WRepEmplListRow, BusinessObjectsServer)

        ''' <summary>
        ''' Sets up the provider, the parameters and the columns; the parameter keys must match
        ''' those read by the properties further down.
        ''' </summary>
        Public Sub New()
            DataProvider = New WRepEmplListDataProvider(Main.BOS)
            ' List type defaults to "1", the value Caption maps to the all-employees caption and
            ' the value the dialog falls back to.
            AddParameter("EmplListType", BusinessObjects.Resources.Resources.WgEmplListType, "1")
            ' The date starts empty, and the dialog keeps it read-only unless the list type needs
            ' it.
            AddParameter("EmplListDate", Core.Resources.DateWord, Nothing, "dd/MM/yyyy")
            AddParameter("ContractType", BusinessObjects.Resources.Resources.WagesContractType, "")
            ' Extended is not sent to the provider; BeforeLoadData uses it only to toggle the
            ' personal-data and address columns.
            AddParameter("Extended", Core.Resources.Extended, False)

            'Колонки
            With Columns
                .Add("EmplTabCode", BusinessObjects.Resources.Resources.TabelNum)
                .Add("EmployeeName", Core.Resources.Name)
                .Add("DepartmentCode", BusinessObjects.Resources.Resources.Department)
                .Add("Department", Core.Resources.Name)
                .Add("Position", Core.Resources.Position)
                ' The date columns all share the dd/MM/yyyy display format that the EmplListDate
                ' parameter also uses.
                With .Add("DatePositionStart", BusinessObjects.Resources.Resources.PositionStartDate)
                    .Format = "dd/MM/yyyy"
                End With
                .Add("SocCard", BusinessObjects.Resources.Resources.IDNumber)
                .Add("ContractTypeCaption", BusinessObjects.Resources.Resources.WagesContractType)
                With .Add("DateOn", BusinessObjects.Resources.Resources.EmplDateOn)
                    .Format = "dd/MM/yyyy"
                End With
                .Add("InOrderNum", BusinessObjects.Resources.Resources.InOrderNumber)
                With .Add("DateOff", BusinessObjects.Resources.Resources.EmplDateOff)
                    .Format = "dd/MM/yyyy"
                End With
                .Add("OffOrderNum", BusinessObjects.Resources.Resources.OffOrderNumber)
                .Add("SettlAcc", Core.Resources.SettlementAccount)
                .Add("WGSyntAcc", BusinessObjects.Resources.Resources.EmplSalaryFundAccount)
                .Add("Profession", BusinessObjects.Resources.Resources.Profession)
                ' Private
                .Add("SexCaption", Core.Resources.Sex)
                With .Add("BirthDay", Core.Resources.DateOfBirth)
                    .Format = "dd/MM/yyyy"
                End With
                .Add("Passport", BusinessObjects.Resources.Resources.DocumentNum)
                With .Add("GiveDate", BusinessObjects.Resources.Resources.GiveDate)
                    .Format = "dd/MM/yyyy"
                End With
                .Add("GivenBy", BusinessObjects.Resources.Resources.GiveBy)
                .Add("OtherDocNum", BusinessObjects.Resources.Resources.OtherDocNum)
                .Add("Phone", Core.Resources.Phone)
                .Add("MobilePhone", Core.Resources.MobilePhone)
                .Add("EMail", Core.Resources.Email)
                ' Registration and residence address columns get composite headers built from two
                ' resource words joined by a space; the "1" suffix marks registration fields and
                ' "2" residence fields.
                .Add("Region1", BusinessObjects.Resources.Resources.Registration & " " & Core.Resources.Region)
                .Add("Commune1", BusinessObjects.Resources.Resources.Registration & " " & Core.Resources.Commune)
                .Add("City1", BusinessObjects.Resources.Resources.Registration & " " & Core.Resources.City)
                .Add("Street1", BusinessObjects.Resources.Resources.Registration & " " & Core.Resources.Street)
                .Add("House1", BusinessObjects.Resources.Resources.Registration & " " & BusinessObjects.Resources.Resources.Building)
                .Add("Apt1", BusinessObjects.Resources.Resources.Registration & " " & BusinessObjects.Resources.Resources.Apt)
                .Add("Country2", BusinessObjects.Resources.Resources.Residence & " " & Core.Resources.Country)
                .Add("Region2", BusinessObjects.Resources.Resources.Residence & " " & Core.Resources.Region)
                .Add("Commune2", BusinessObjects.Resources.Resources.Residence & " " & Core.Resources.Commune)
                .Add("City2", BusinessObjects.Resources.Resources.Residence & " " & Core.Resources.City)
                .Add("Street2", BusinessObjects.Resources.Resources.Residence & " " & Core.Resources.Street)
                .Add("House2", BusinessObjects.Resources.Resources.Residence & " " & BusinessObjects.Resources.Resources.Building)
                .Add("Apt2", BusinessObjects.Resources.Resources.Residence & " " & BusinessObjects.Resources.Resources.Apt)
                ' Shows a converted boolean rather than the photo itself; ToolTipContent loads the
                ' actual picture on demand from an Image whose Tag holds the row.
                With .Add("ImageExists", Core.Resources.Image)
                    .Converter = New BooleanToImageExists
                    .Format = "Image"
                End With
            End With
        End Sub
        ''' <summary>
        ''' Builds the caption from the list type unless the schema names a view extension, in which
        ''' case the schema caption is used unchanged.
        ''' </summary>
        Public Overrides Function Caption() As String
            If String.IsNullOrWhiteSpace(DataProvider.Schema.DataViewExtensionName) Then
                Dim S As String = ""
                ' The " - date" suffix is added only with the HR system on and a type other than
                ' "1", and only types "2" and "3" append it. For example, type "3" with HR on
                ' yields the list title, the fired-employees label in parentheses, then " - " and
                ' the date.
                If Main.BOS.Params.WgUseHRSystem AndAlso EmplListType <> "1" Then
                    S = " - " & EmplListDate.FormatDDMMYY()
                End If
                Select Case EmplListType
                    Case "1"
                        Return BusinessObjects.Resources.Resources.WgRepEmployList & " (" & BusinessObjects.Resources.Resources.WgAllEmployees & ")"
                    Case "3"
                        Return BusinessObjects.Resources.Resources.WgRepEmployList & " (" & BusinessObjects.Resources.Resources.WgFiredEmployees & ")" & S
                    Case "2"
                        Return BusinessObjects.Resources.Resources.WgRepEmployList & " (" & BusinessObjects.Resources.Resources.WgNoFiredEmployees & ")" & S
                    ' Type "4" always embeds the date through its own format string, whatever the
                    ' HR setting, so it never takes the suffix.
                    Case "4"
                        Return BusinessObjects.Resources.Resources.WgRepEmployList & " (" & String.Format(BusinessObjects.Resources.Resources.WgEmplListAsOfDateCaption, EmplListDate.FormatDDMMYY()) & ")"
                    ' Any unrecognised type code falls back to the bare report title with no
                    ' parenthesised label.
                    Case Else
                        Return BusinessObjects.Resources.Resources.WgRepEmployList
                End Select
            Else
                Return DataProvider.Schema.Caption
            End If
        End Function

        Public Overrides ReadOnly Property Name As String
            Get
                ' Used as the dialog's Name as well as the view's, so both share one identifier.
                Return "WGRepEmployList"
            End Get
        End Property
        Public Overrides ReadOnly Property HelpID As String
            Get
                Return "Salary_Reports_EmployeeList"
            End Get
        End Property

        ''' <summary>
        ''' Builds the hover tooltip for the image column. The sender must be an Image, since CType
        ''' throws on any other type, and its Tag must hold the row, otherwise no tooltip is shown.
        ''' </summary>
        Public Overrides Function ToolTipContent(sender As Object) As ToolTip
            Dim Тек_Row = TryCast(CType(sender, Image).Tag, QuataVik.Accountant.BusinessObjects.Reports.WRepEmplListRow)
            If IsNothing(Тек_Row) Then Return Nothing
            Dim EmpID As Integer = Тек_Row.EmplID
            ' The photo is loaded lazily and cached on the row, so later hovers skip the server
            ' call. A Nothing result is retried on the next hover, while an empty array stays
            ' cached and keeps showing the no-image text.
            If IsNothing(Тек_Row.Image) Then Тек_Row.Image = Main.BOS.CS.LoadEmployeeImage(EmpID)
            If Not IsNothing(Тек_Row.Image) AndAlso Тек_Row.Image.Length > 0 Then
                ' The employee name becomes the label above a fixed 200x200 read-only image editor
                ' that never opens a file dialog.
                Dim GPRep As New LayoutItemWithRequired
                With GPRep
                    .LabelPosition = LayoutItemLabelPosition.Top
                    .Label = Тек_Row.EmployeeName
                    Dim ImEd As New ImageEdit() With {.IsReadOnly = True,
                                                      .ShowLoadDialogOnClickMode = ShowLoadDialogOnClickMode.Never,
                                                      .EditMode = EditMode.InplaceInactive,
                                                      .EditValue = Тек_Row.Image,
                                                      .Width = 200,
                                                      .Height = 200,
                                                      .VerticalAlignment = VerticalAlignment.Stretch,
                                                      .HorizontalAlignment = HorizontalAlignment.Stretch}
                    .Content = ImEd
                End With
                Return New ToolTip With {.Content = GPRep}
            Else
                ' A row without photo data still gets a tooltip, carrying the no-image text rather
                ' than nothing.
                Return New ToolTip With {.Content = Core.Resources.NoImage}
            End If
        End Function

        Public Overrides ReadOnly Property DialogSupported As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property DataViewGroup As String
            Get
                Return "EmployeeListReport"
            End Get
        End Property
        ''' <summary>
        ''' Views without an extension always show the loading indicator; extended views keep the
        ''' base behaviour.
        ''' </summary>
        Public Overrides ReadOnly Property LoadingIndication As LoadIndication
            Get
                If String.IsNullOrWhiteSpace(DataProvider.Schema.DataViewExtensionName) Then
                    Return LoadIndication.Allways
                Else
                    Return MyBase.LoadingIndication
                End If
            End Get
        End Property

        ''' <summary>
        ''' Copies list type, date and contract type to the provider before loading; Extended stays
        ''' on the view.
        ''' </summary>
        Protected Overrides Sub ApplyParametersToDataProvider()
            Dim DP = CType(DataProvider, WRepEmplListDataProvider)
            DP.EmplListType = EmplListType
            DP.EmplListDate = EmplListDate
            DP.ContractType = ContractType
        End Sub
        ''' <summary>
        ''' Thin typed wrappers over the Parameters collection. Each one's key must equal the name
        ''' given to AddParameter in the constructor, and the stored value is converted implicitly
        ''' on read.
        ''' </summary>
        Public Property EmplListType As String
            Get
                Return Parameters("EmplListType").Value
            End Get
            Set(value As String)
                Parameters("EmplListType").Value = value
            End Set
        End Property
        Public Property EmplListDate As Date?
            Get
                Return Parameters("EmplListDate").Value
            End Get
            Set(value As Date?)
                Parameters("EmplListDate").Value = value
            End Set
        End Property
        Public Property ContractType As String
            Get
                Return Parameters("ContractType").Value
            End Get
            Set(value As String)
                Parameters("ContractType").Value = value
            End Set
        End Property
        Public Property Extended As Boolean
            Get
                Return Parameters("Extended").Value
            End Get
            Set(value As Boolean)
                Parameters("Extended").Value = value
            End Set
        End Property

        ''' <summary>
        ''' Opens a fresh parameter dialog bound to this view each time; its result decides whether
        ''' the view proceeds.
        ''' </summary>
        Protected Overrides Function ShowDialog(UseParamValues As Boolean, IsRefreshMode As Boolean) As Boolean
            Dim Dlg = New WGRepEmplListShowDialog(Me)
            Return Dlg.ShowDialog(UseParamValues, IsRefreshMode)
        End Function

        ''' <summary>
        ''' Names the same id that InitContextFunctions gives the calculation-sheet entry, so the
        ''' default action points at that entry.
        ''' </summary>
        Protected Overrides Function GetDefaultFunction() As String
            Return "WgRepCalcSheet"
        End Function

        ''' <summary>
        ''' Rebuilds the context menu for the current panel, adding nothing when there is no panel
        ''' or no focused row. Each entry is gated by a salary-subsystem permission.
        ''' </summary>
        Protected Overrides Sub InitContextFunctions()
            If Main.CurrentViewPanel Is Nothing Then Exit Sub
            With Main.CurrentViewPanel
                If IsNothing(.FocusedRow) Then Exit Sub

                If Main.BOS.UserAccess(SubSystemTypes.SalarySS, NavigationBarCommands.WG_CalculationSheet) Then
                    .AddContextFunction("ContextFunctions", "WgRepCalcSheet", BusinessObjects.Resources.Resources.WgRepRList, AddressOf myFuncShowWGEmployeesCalcSheet)
                End If
                If Main.BOS.UserAccess(SubSystemTypes.SalarySS, NavigationBarCommands.WG_TotalReport) Then
                    .AddContextFunction("ContextFunctions", "WgRepTotalReport", BusinessObjects.Resources.Resources.WgRepItogi, AddressOf myFuncShowWGEmployeesTotalReport)
                End If
                If Main.BOS.UserAccess(SubSystemTypes.SalarySS, NavigationBarCommands.WGChess) Then
                    .AddContextFunction("ContextFunctions", "WgRepChess", BusinessObjects.Resources.Resources.WgRepChess, AddressOf myFuncShowWGChess)
                End If
                If Main.BOS.UserAccess(SubSystemTypes.SalarySS, NavigationBarCommands.WGEntries) Then
                    .AddContextFunction("ContextFunctions", "WgRepWGEntries", BusinessObjects.Resources.Resources.WgRepEntries, AddressOf myFuncShowWGEmployeeEntries)
                End If

                ' The HR operations journal entry needs both the HR-system setting and its own
                ' permission.
                If Main.BOS.Params.WgUseHRSystem AndAlso Main.BOS.UserAccess(SubSystemTypes.SalarySS, NavigationBarCommands.HR_OperationsJournal) Then
                    .AddContextFunction("ContextFunctions", "WgRepHROperationJournal", BusinessObjects.Resources.Resources.HROperationsJournal, AddressOf myFuncShowHROperationJournal)
                End If

                ' The e-mail entry reuses the calculation-sheet permission, since what it sends is
                ' calculation sheets.
                If Main.BOS.UserAccess(SubSystemTypes.SalarySS, NavigationBarCommands.WG_CalculationSheet) Then
                    .AddContextFunction("ContextFunctions", "SendWgRepRListByEmail", BusinessObjects.Resources.Resources.SendWgRepRListByEmail,
                                        AddressOf SendWgRepRListByEmail, "send_mail_16.png")
                End If
                ' The separator is added regardless of permissions, dividing the viewer entries
                ' above from the Excel exports below.
                .AddContextSeparator("ContextFunctions")
                If Main.BOS.UserAccess(SubSystemTypes.SalarySS, NavigationBarCommands.WgIncomeTax) Then
                    .AddContextFunction("ContextFunctions", "WGIncomeTaxReport", BusinessObjects.Resources.Resources.WgIncomeTaxReport, AddressOf myFuncShowWGIncomeTaxReport, "doc_export_excel_16.png")
                End If
                If Main.BOS.UserAccess(SubSystemTypes.SalarySS, NavigationBarCommands.WgSocialTax) Then
                    .AddContextFunction("ContextFunctions", "WGSocialTaxReport", BusinessObjects.Resources.Resources.WGSocTaxReport, AddressOf myFuncShowWGSocTaxReport, "doc_export_excel_16.png")
                End If
                If Main.BOS.UserAccess(SubSystemTypes.SalarySS, NavigationBarCommands.EmployeeTimeSheet) Then
                    .AddContextFunction("ContextFunctions", "EmployeeTimeSheet", BusinessObjects.Resources.Resources.ShowTemplatesCaption5, AddressOf myFuncShowEmployeeTimeSheet, "doc_export_excel_16.png")
                End If

            End With
        End Sub

        ''' <summary>
        ''' E-mails each chosen employee their calculation sheet as a PDF. Without a selection the
        ''' focused row is used, otherwise every selected row is used. Nothing happens when no
        ''' employee results.
        ''' </summary>
        Private Sub SendWgRepRListByEmail()
            Dim DataList As New List(Of Integer)
            If Not Main.CurrentViewPanel.GetSelectedAny Then
                Dim Тек_Row As QuataVik.Accountant.BusinessObjects.Reports.WRepEmplListRow = Main.CurrentViewPanel.FocusedRow
                If Not IsNothing(Тек_Row) Then DataList.Add(Тек_Row.EmplID)
            Else
                For Each Тек_Row In Main.CurrentViewPanel.GetSelectedRows(Of QuataVik.Accountant.BusinessObjects.Reports.WRepEmplListRow)
                    DataList.Add(Тек_Row.EmplID)
                Next
            End If
            If DataList.Count = 0 Then Exit Sub

            ' Validates every employee before any dialog appears. One missing employee or blank
            ' e-mail throws and aborts the whole batch, so no mail goes out for the rest.
            For Each EmployeeID In DataList
                Dim Empl = Main.BOS.Cache.Employees.GetEmployeeByID(EmployeeID)
                If Empl Is Nothing Then Throw New ASException(String.Format(BusinessObjects.Resources.Resources.EmployeeIDNotExist, EmployeeID))
                If String.IsNullOrWhiteSpace(Empl.Email) Then Throw New ASException(String.Format(BusinessObjects.Resources.Resources.EmployerEmailIsEmpty, Empl.EmployeeCode))
            Next

            ' Month/year, hours and extended options are asked once and applied to every employee
            ' in the batch; the month starts at the current calculation date.
            Dim SendWgRepRListByEmailDialog = New DialogWindow(Nothing) With {.Caption = BusinessObjects.Resources.Resources.SendWgRepRListByEmail, .Name = "SendWgRepRListByEmail"}
            With SendWgRepRListByEmailDialog
                Dim gCtrlGroup = .AddHorizontalLayoutGroup()
                .AddStoreValuesButton(gCtrlGroup)
                .AddMonthYearControl(gCtrlGroup, "RepDate", BusinessObjects.Resources.Resources.MonthYear, True, True).EditValue = Main.BOS.Params.WgCalcDate
                .AddBooleanControl("ShowHours", BusinessObjects.Resources.Resources.ShowHoursInRList).IsChecked = True
                .AddBooleanControl("Extended", Core.Resources.Extended, True).IsChecked = False
                If SendWgRepRListByEmailDialog.ShowDialog() Then
                    Dim TempPath = Core.SettingsHelper.GetTempPath()
                    ' On Windows 8 or later the localized resource texts are used for body and
                    ' subject; otherwise English culture strings are used.
                    Dim win8OrGreater = Core.SettingsHelper.IsOSVersionWindows8OrGreater()
                    Dim SeeAttachedFile As String
                    If win8OrGreater Then
                        SeeAttachedFile = BusinessObjects.Resources.Resources.SeeAttachedFile
                    Else
                        SeeAttachedFile = BusinessObjects.Resources.Resources.ResourceManager.GetString("SeeAttachedFile", SettingsHelper.EN_Culture)
                    End If
                    ' For each employee it builds the report, exports it to the temp folder, then
                    ' opens one mail popup with that file attached.
                    For Each EmployeeID In DataList
                        Dim Empl = Main.BOS.Cache.Employees.GetEmployeeByID(EmployeeID)
                        If Empl Is Nothing Then Throw New ASException(String.Format(BusinessObjects.Resources.Resources.EmployeeIDNotExist, EmployeeID))

                        ' The viewer is never shown; the dialog values are copied into it, and
                        ' BeforeShowReport is called so ReportPanel has content before
                        ' ExportToPdf.
                        Dim CalcSheetReportViewer = New CalcSheetReportViewer(Nothing) _
                            With {.RepDate = SendWgRepRListByEmailDialog.Value("RepDate"), .EmployeeCode = Empl.EmployeeCode, _
                                  .ShowHours = SendWgRepRListByEmailDialog.Value("ShowHours"), .Extended = SendWgRepRListByEmailDialog.Value("Extended"), .ShowDetailedCaption = False}
                        CalcSheetReportViewer.BeforeShowReport()
                        ' The file name is the trimmed employee code, an underscore, and the first
                        ' six characters of RepDate.FormatYYYYMMDD. For example, code " 0042 "
                        ' gives "0042_" followed by those six characters and ".pdf". Two employees
                        ' with the same trimmed code in one batch would share a path.
                        Dim FPath As String = IO.Path.Combine(TempPath, Empl.EmployeeCode.Trim & "_" & Microsoft.VisualBasic.Left(CalcSheetReportViewer.RepDate.FormatYYYYMMDD, 6) & ".pdf")
                        CalcSheetReportViewer.ReportPanel.ExportToPdf(FPath, False)
                        Dim Subj_Text As String
                        If win8OrGreater Then
                            Subj_Text = BusinessObjects.Resources.Resources.WgRepRList & Core.Resources.ArmenianBut & CalcSheetReportViewer.RepDate.MonthName & " " & CStr(Year(CalcSheetReportViewer.RepDate)) & Core.Resources.DtocShortYear
                        Else
                            Subj_Text = String.Format("Salary calculation for {0}.", CalcSheetReportViewer.RepDate.ToString("MMMM yyyy", SettingsHelper.EN_Culture))
                        End If

                        Dim Mapi = New MAPI
                        Mapi.AddAttachment(FPath)
                        ' Always true after the earlier validation; the recipient is added only
                        ' when an address exists.
                        If Not String.IsNullOrWhiteSpace(Empl.Email) Then
                            Mapi.AddRecipientTo(Empl.Email)
                        End If
                        Mapi.SendMailPopup(Subj_Text, SeeAttachedFile)
                    Next
                End If
            End With
        End Sub

        ''' <summary>
        ''' Opens the salary entries view for the current calculation date as a one-date range. For
        ''' zero or one selected row it filters by one table code; for several it passes their IDs.
        ''' </summary>
        Private Sub myFuncShowWGEmployeeEntries()
            Dim StartDate As Date = Main.BOS.Params.WgCalcDate.Value
            If Main.CurrentViewPanel.GetSelectedCount <= 1 Then
                Dim Тек_Row As QuataVik.Accountant.BusinessObjects.Reports.WRepEmplListRow
                ' An explicit single selection takes precedence over the focused row; with nothing
                ' selected the focused row is used, and with no focused row nothing opens.
                If Main.CurrentViewPanel.GetSelectedCount = 1 Then
                    Тек_Row = Main.CurrentViewPanel.GetSelectedRows(Of QuataVik.Accountant.BusinessObjects.Reports.WRepEmplListRow)()(0)
                Else
                    Тек_Row = Main.CurrentViewPanel.FocusedRow
                End If

                If Not IsNothing(Тек_Row) Then
                    Dim EntriesDV As New WEntriesDataView(Nothing) With {.Employee = Тек_Row.EmplTabCode, .StartDate = StartDate,
                                                               .EndDate = StartDate, .AllowOperation = Main.BOS.UserAccess(SubSystemTypes.SalarySS, NavigationBarCommands.WGEntries, False)}
                    EntriesDV.Show(True)
                End If
            Else
                ' Two or more selected rows, for example three, give a list of three EmplIDs and
                ' no table code, leaving the filtering to the viewer.
                Dim DataList As New List(Of Integer)
                For Each Тек_Row In Main.CurrentViewPanel.GetSelectedRows(Of QuataVik.Accountant.BusinessObjects.Reports.WRepEmplListRow)
                    DataList.Add(Тек_Row.EmplID)
                Next
                Dim EntriesDV As New WEntriesDataView(DataList) With {.StartDate = StartDate, .EndDate = StartDate, .AllowOperation = Main.BOS.UserAccess(SubSystemTypes.SalarySS, NavigationBarCommands.WGEntries, False)}
                EntriesDV.Show(True)
            End If
        End Sub
        ''' <summary>
        ''' Same selection rule as the entries view, opening the HR operations journal with
        ''' DateBegin and DateEnd both set to the calculation date.
        ''' </summary>
        Private Sub myFuncShowHROperationJournal()
            Dim StartDate As Date = Main.BOS.Params.WgCalcDate.Value
            If Main.CurrentViewPanel.GetSelectedCount <= 1 Then
                Dim Тек_Row As QuataVik.Accountant.BusinessObjects.Reports.WRepEmplListRow
                If Main.CurrentViewPanel.GetSelectedCount = 1 Then
                    Тек_Row = Main.CurrentViewPanel.GetSelectedRows(Of QuataVik.Accountant.BusinessObjects.Reports.WRepEmplListRow)()(0)
                Else
                    Тек_Row = Main.CurrentViewPanel.FocusedRow
                End If

                If Not IsNothing(Тек_Row) Then
                    Dim HROperationsJournalDataView = New HROperationsJournalDataView(Nothing) With {.Employee = Тек_Row.EmplTabCode, .DateBegin = StartDate,
                                                               .DateEnd = StartDate, .AllowOperation = Main.BOS.UserAccess(SubSystemTypes.SalarySS, NavigationBarCommands.HR_OperationsJournal, False)}
                    HROperationsJournalDataView.Show(True)
                End If
            Else
                Dim DataList As New List(Of Integer)
                For Each Тек_Row In Main.CurrentViewPanel.GetSelectedRows(Of QuataVik.Accountant.BusinessObjects.Reports.WRepEmplListRow)
                    DataList.Add(Тек_Row.EmplID)
                Next
                Dim HROperationsJournalDataView = New HROperationsJournalDataView(DataList) With {.DateBegin = StartDate, .DateEnd = StartDate, .AllowOperation = Main.BOS.UserAccess(SubSystemTypes.SalarySS, NavigationBarCommands.HR_OperationsJournal, False)}
                HROperationsJournalDataView.Show(True)
            End If
        End Sub
        ''' <summary>
        ''' Opens the calculation sheet for the calculation date with hours shown, for one table
        ''' code or for a list of selected IDs.
        ''' </summary>
        Private Sub myFuncShowWGEmployeesCalcSheet()
            Dim RepDate As Date = Main.BOS.Params.WgCalcDate.Value

            If Main.CurrentViewPanel.GetSelectedCount <= 1 Then
                Dim Тек_Row As QuataVik.Accountant.BusinessObjects.Reports.WRepEmplListRow
                If Main.CurrentViewPanel.GetSelectedCount = 1 Then
                    Тек_Row = Main.CurrentViewPanel.GetSelectedRows(Of QuataVik.Accountant.BusinessObjects.Reports.WRepEmplListRow)()(0)
                Else
                    Тек_Row = Main.CurrentViewPanel.FocusedRow
                End If

                If Not IsNothing(Тек_Row) Then
                    Dim CalcSheetReportViewer = New CalcSheetReportViewer(Nothing) With {.EmployeeCode = Тек_Row.EmplTabCode, .RepDate = RepDate, .ShowHours = True}
                    CalcSheetReportViewer.Show(True)
                End If
            Else
                Dim DataList As New List(Of Integer)
                For Each Тек_Row In Main.CurrentViewPanel.GetSelectedRows(Of QuataVik.Accountant.BusinessObjects.Reports.WRepEmplListRow)
                    DataList.Add(Тек_Row.EmplID)
                Next
                Dim CalcSheetReportViewer = New CalcSheetReportViewer(DataList) With {.RepDate = RepDate, .ShowHours = True}
                CalcSheetReportViewer.Show(True)
            End If
        End Sub

        ''' <summary>
        ''' Opens the total report over a single-date range at the calculation date, using the same
        ''' one-versus-many selection rule.
        ''' </summary>
        Private Sub myFuncShowWGEmployeesTotalReport()
            Dim StartDate As Date = Main.BOS.Params.WgCalcDate.Value

            If Main.CurrentViewPanel.GetSelectedCount <= 1 Then
                Dim Тек_Row As QuataVik.Accountant.BusinessObjects.Reports.WRepEmplListRow
                If Main.CurrentViewPanel.GetSelectedCount = 1 Then
                    Тек_Row = Main.CurrentViewPanel.GetSelectedRows(Of QuataVik.Accountant.BusinessObjects.Reports.WRepEmplListRow)()(0)
                Else
                    Тек_Row = Main.CurrentViewPanel.FocusedRow
                End If

                If Not IsNothing(Тек_Row) Then
                    Dim WTotalReportViewer = New WTotalReportViewer(Nothing) With {.EmployeeCode = Тек_Row.EmplTabCode, .StartDate = StartDate, .EndDate = StartDate}
                    WTotalReportViewer.Show(True)
                End If
            Else
                Dim DataList As New List(Of Integer)
                For Each Тек_Row In Main.CurrentViewPanel.GetSelectedRows(Of QuataVik.Accountant.BusinessObjects.Reports.WRepEmplListRow)()
                    DataList.Add(Тек_Row.EmplID)
                Next
                Dim WTotalReportViewer = New WTotalReportViewer(DataList) With {.StartDate = StartDate, .EndDate = StartDate}
                WTotalReportViewer.Show(True)
            End If
        End Sub

        ''' <summary>
        ''' Opens the chess view for the calculation date, using the same selection rule as the
        ''' other viewer handlers.
        ''' </summary>
        Private Sub myFuncShowWGChess()
            Dim StartDate As Date = Main.BOS.Params.WgCalcDate.Value

            If Main.CurrentViewPanel.GetSelectedCount <= 1 Then
                Dim Тек_Row As QuataVik.Accountant.BusinessObjects.Reports.WRepEmplListRow
                If Main.CurrentViewPanel.GetSelectedCount = 1 Then
                    Тек_Row = Main.CurrentViewPanel.GetSelectedRows(Of QuataVik.Accountant.BusinessObjects.Reports.WRepEmplListRow)()(0)
                Else
                    Тек_Row = Main.CurrentViewPanel.FocusedRow
                End If

                If Not IsNothing(Тек_Row) Then
                    Dim WChessDataView = New WChessDataView(Nothing) With {.EmployeeCode = Тек_Row.EmplTabCode, .StartDate = StartDate, .EndDate = StartDate}
                    WChessDataView.Show(True)
                End If
            Else
                Dim DataList As New List(Of Integer)
                For Each Тек_Row In Main.CurrentViewPanel.GetSelectedRows(Of QuataVik.Accountant.BusinessObjects.Reports.WRepEmplListRow)()
                    DataList.Add(Тек_Row.EmplID)
                Next
                Dim WChessDataView = New WChessDataView(DataList) With {.StartDate = StartDate, .EndDate = StartDate}
                WChessDataView.Show(True)
            End If
        End Sub

        ''' <summary>
        ''' Excel exports decide by GetSelectedAny instead of a count. Even one selected row goes to
        ''' the list-based Mini variant; only the focused-row case with no selection uses the single
        ''' table-code report.
        ''' </summary>
        Private Sub myFuncShowWGIncomeTaxReport()
            Dim WExcelReports = New WExcelReports()
            If Not Main.CurrentViewPanel.GetSelectedAny Then
                Dim Тек_Row As QuataVik.Accountant.BusinessObjects.Reports.WRepEmplListRow = Main.CurrentViewPanel.FocusedRow
                If Not IsNothing(Тек_Row) Then
                    WExcelReports.WGIncomeTaxReport(Тек_Row.EmplTabCode)
                End If
            Else
                Dim DataList As New List(Of Integer)
                For Each Тек_Row In Main.CurrentViewPanel.GetSelectedRows(Of QuataVik.Accountant.BusinessObjects.Reports.WRepEmplListRow)
                    DataList.Add(Тек_Row.EmplID)
                Next
                WExcelReports.WGIncomeTaxReportMini(DataList)
            End If
        End Sub

        ''' <summary>
        ''' Social tax export, following the same focused-versus-selected split as the income tax
        ''' export.
        ''' </summary>
        Private Sub myFuncShowWGSocTaxReport()
            Dim WExcelReports = New WExcelReports()
            If Not Main.CurrentViewPanel.GetSelectedAny Then
                Dim Тек_Row As QuataVik.Accountant.BusinessObjects.Reports.WRepEmplListRow = Main.CurrentViewPanel.FocusedRow
                If Not IsNothing(Тек_Row) Then
                    WExcelReports.WGSocialTaxReport(Тек_Row.EmplTabCode)
                End If
            Else
                Dim DataList As New List(Of Integer)
                For Each Тек_Row As QuataVik.Accountant.BusinessObjects.Reports.WRepEmplListRow In Main.CurrentViewPanel.GetSelectedRows(Of QuataVik.Accountant.BusinessObjects.Reports.WRepEmplListRow)
                    DataList.Add(Тек_Row.EmplID)
                Next
                WExcelReports.WGSocialTaxReportMini(DataList)
            End If
        End Sub

        ''' <summary>
        ''' Time sheet export, following the same focused-versus-selected split as the other Excel
        ''' exports.
        ''' </summary>
        Private Sub myFuncShowEmployeeTimeSheet()
            Dim WExcelReports = New WExcelReports()
            If Not Main.CurrentViewPanel.GetSelectedAny Then
                Dim Тек_Row As QuataVik.Accountant.BusinessObjects.Reports.WRepEmplListRow = Main.CurrentViewPanel.FocusedRow
                If Not IsNothing(Тек_Row) Then
                    WExcelReports.EmployeeTimeSheet(Тек_Row.EmplTabCode)
                End If
            Else
                Dim DataList As New List(Of Integer)
                For Each Тек_Row As QuataVik.Accountant.BusinessObjects.Reports.WRepEmplListRow In Main.CurrentViewPanel.GetSelectedRows(Of QuataVik.Accountant.BusinessObjects.Reports.WRepEmplListRow)
                    DataList.Add(Тек_Row.EmplID)
                Next
                WExcelReports.EmployeeTimeSheetMini(DataList)
            End If
        End Sub

        ''' <summary>
        ''' Runs before each load so the personal and address columns follow the current Extended
        ''' value. The base columns listed first in the constructor stay as they are.
        ''' </summary>
        Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
            With dvp
                .ColumnVisible("InOrderNum") = Extended
                .ColumnVisible("OffOrderNum") = Extended
                .ColumnVisible("SexCaption") = Extended
                .ColumnVisible("BirthDay") = Extended
                .ColumnVisible("Passport") = Extended
                .ColumnVisible("GiveDate") = Extended
                .ColumnVisible("GivenBy") = Extended
                .ColumnVisible("Phone") = Extended
                .ColumnVisible("MobilePhone") = Extended
                .ColumnVisible("EMail") = Extended
                .ColumnVisible("Region1") = Extended
                .ColumnVisible("Commune1") = Extended
                .ColumnVisible("City1") = Extended
                .ColumnVisible("Street1") = Extended
                .ColumnVisible("House1") = Extended
                .ColumnVisible("Apt1") = Extended
                .ColumnVisible("Country2") = Extended
                .ColumnVisible("Region2") = Extended
                .ColumnVisible("Commune2") = Extended
                .ColumnVisible("City2") = Extended
                .ColumnVisible("Street2") = Extended
                .ColumnVisible("House2") = Extended
                .ColumnVisible("Apt2") = Extended
                .ColumnVisible("OtherDocNum") = Extended
                ' Applies the default table-code ascending sort only when the user has no sort, so
                ' a chosen sort survives reloads.
                If Not .IsSorted Then
                    .ColumnSortOrder("EmplTabCode") = DevExpress.Data.ColumnSortOrder.Ascending
                End If
            End With
        End Sub

        ''' <summary>
        ''' Parameter dialog for this view. Prepare builds the controls, the list-type change
        ''' handler keeps the date control consistent, and ApplyParams writes the values back into
        ''' the owning view.
        ''' </summary>
        Private Class WGRepEmplListShowDialog
            Inherits DataViewParametersDialogWindow

            ''' <summary>
            ''' Data views that feed the list-type and contract-type drop-downs; they are created
            ''' once per dialog.
            ''' </summary>
            Private mEmplListType As EmployeesStatusDataView
            Private mContracType As WGContractsDataView
            ''' <summary>
            ''' Set by Prepare and read later by the list-type handler to decide whether an existing
            ''' date is kept.
            ''' </summary>
            Private UseParameterValues As Boolean = False
            Private mDataView As WRepEmplListDataView

            Public Sub New(DataView As WRepEmplListDataView)
                MyBase.New(DataView)
                mDataView = DataView
                mEmplListType = New EmployeesStatusDataView()
                mContracType = New WGContractsDataView()
            End Sub

            ''' <summary>
            ''' With useParamValues the controls start from the view's current parameters. Otherwise
            ''' they start from defaults: type "1", no date, empty contract type, Extended off. The
            ''' store-values button is omitted in refresh mode.
            ''' </summary>
            Public Overrides Sub Prepare(useParamValues As Boolean, isRefreshMode As Boolean)
                UseParameterValues = useParamValues

                Caption = BusinessObjects.Resources.Resources.WgRepEmployList
                Name = mDataView.Name
                HelpId = mDataView.HelpID

                With Me
                    Dim cg = .AddHorizontalLayoutGroup()
                    If Not isRefreshMode Then .AddStoreValuesButton(cg)
                    DD_EmplListType = .AddDropDownControl(cg, "EmplListType", BusinessObjects.Resources.Resources.WgEmplListType, mEmplListType)
                    DC_EmplListDate = .AddDateControl("EmplListDate", Core.Resources.DateWord)
                    If useParamValues Then
                        DC_EmplListDate.EditValue = mDataView.EmplListDate
                    Else
                        DC_EmplListDate.EditValue = Nothing
                    End If
                    ' The date starts read-only; only the list-type handler unlocks it.
                    DC_EmplListDate.IsReadOnly = True
                    .AddDropDownControl("ContractType", BusinessObjects.Resources.Resources.WagesContractType, mContracType).Code = If(useParamValues, mDataView.ContractType, String.Empty)
                    .AddBooleanControl("Extended", Core.Resources.Extended).IsChecked = If(useParamValues, mDataView.Extended, False)

                    ' The list type is set last, after the date control exists and holds its
                    ' initial value. Any EditValueChanged raised here can then read and overwrite
                    ' the date control.
                    DD_EmplListType.Code = If(useParamValues, mDataView.EmplListType, "1")
                End With
            End Sub

            ''' <summary>
            ''' The base class applies its part first; then the dialog's values are copied into the
            ''' view's parameters, from which ApplyParametersToDataProvider reads them.
            ''' </summary>
            Public Overrides Sub ApplyParams(useParamValues As Boolean, isRefreshMode As Boolean)
                MyBase.ApplyParams(useParamValues, isRefreshMode)

                With mDataView
                    .EmplListType = DD_EmplListType.Code
                    ' Holds Nothing whenever the handler disabled the date, so non-dated list
                    ' types send no date.
                    .EmplListDate = DC_EmplListDate.EditValue
                    .ContractType = DirectCast(Me.Value("ContractType"), String)
                    .Extended = Me.Value("Extended")
                End With
            End Sub

            ''' <summary>
            ''' Declared WithEvents so the Handles clause below can attach to the drop-down that
            ''' Prepare assigns.
            ''' </summary>
            Private WithEvents DD_EmplListType As DropDownControl
            Private DC_EmplListDate As DateEditControl

            ''' <summary>
            ''' Toggles the date control on list-type changes; any exception goes to ErrorHandler
            ''' instead of escaping the event.
            ''' </summary>
            Private Sub DD_EmplListType_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_EmplListType.EditValueChanged
                Try
                    ' The date is required for type "4" always, and for any type except "1" when
                    ' the HR system is on. For example, HR off with type "2" clears and locks the
                    ' date, while HR off with type "4" demands it.
                    If (Main.BOS.Params.WgUseHRSystem AndAlso DD_EmplListType.Code <> "1") OrElse DD_EmplListType.Code = "4" Then
                        DC_EmplListDate.IsReadOnly = False
                        DC_EmplListDate.IsRequired = True
                        ' Without parameter values the date resets to the calculation date. With
                        ' them an existing date is kept, and only an empty one falls back to the
                        ' calculation date.
                        DC_EmplListDate.EditValue = If(Not UseParameterValues, Main.BOS.Params.WgCalcDate, If(DC_EmplListDate.EditValue IsNot Nothing, DC_EmplListDate.EditValue, Main.BOS.Params.WgCalcDate))
                    Else
                        DC_EmplListDate.IsRequired = False
                        DC_EmplListDate.IsReadOnly = True
                        ' Clearing the value matters because ApplyParams copies EditValue straight
                        ' into EmplListDate.
                        DC_EmplListDate.EditValue = Nothing
                    End If
                Catch ex As Exception
                    ErrorHandler(ex)
                End Try
            End Sub
        End Class
    End Class
End Namespace
