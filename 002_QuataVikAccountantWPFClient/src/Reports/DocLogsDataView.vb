' Shows the document log as a filterable grid, with filters for the document date range, the
' operation date range, document types and user. The constructor registers the filter parameters
' and columns. ShowDialog lets the user edit the filters and writes the results back through the
' typed properties. ApplyParametersToDataProvider turns those values into the provider's filter
' fields: document type codes become a comma-separated list of numeric types, and the user name
' becomes a user id looked up over a master-database connection. Edit, DocumentHistory and
' PrepareToExport all act on the ISN of the focused row.
Option Compare Text

Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports DevExpress.Xpf

Namespace Reports
    Public Class DocLogsDataView
        Inherits DataView(Of BusinessObjects.Reports.DocLogsRow, BusinessObjects.BusinessObjectsServer)
        ''' <summary>
        ''' One instance serves as the source of the DocType parameter, as the source of the
        ''' multi-select dropdown in ShowDialog, and as the lookup in ApplyParametersToDataProvider,
        ''' so the codes a user can pick are the ones the lookup is asked to resolve.
        ''' </summary>
        Private mDocumentTypesDataView As New DirectoriesInner.DocumentTypesDataView(False, "ALLDOCUMENT", False, False)
        Public Sub New()
            ' ApplyParametersToDataProvider casts DataProvider to DocLogsDataProvider, so the
            ' provider set here must be of that type or that cast throws.
            DataProvider = Main.BOS.Data.GetDocLogsDataProvider
            ' The parameter keys registered here are the same strings the typed properties below
            ' use with Parameters(...), so a key renamed in one place must be renamed in the
            ' other. The document period starts from the hosting environment's dates, while the
            ' operation period starts with no value.
            AddParameter("DocStartDate", Core.Resources.DatePeriodBegin, Settings.HostingEnvironment.DateBegin, "dd/MM/yy", True, Nothing)
            AddParameter("DocEndDate", Core.Resources.DatePeriodEnd, Settings.HostingEnvironment.DateEnd, "dd/MM/yy", True, Nothing)
            AddParameter("OpStartDate", Core.Resources.OperationDatePeriodBegin, Nothing, "dd/MM/yy", True, Nothing)
            AddParameter("OpEndDate", Core.Resources.OperationDatePeriodEnd, Nothing, "dd/MM/yy", True, Nothing)
            AddParameter("DocType", Core.Resources.TypeWord, String.Empty, "", True, mDocumentTypesDataView)
            AddParameter("UserName", Core.Resources.User, String.Empty, "", True, Nothing)
            ' Five of these column keys (Date, DocDate, OrderNum, DocType, DocNum) are also used
            ' by BeforeLoadData to set the default sort.
            With Columns
                .Add("Date", Core.Resources.DateWord).Format = "dd/MM/yy H:mm:ss"
                .Add("UserName", Core.Resources.UserName)
                .Add("StateName", Core.Resources.State)
                .Add("OpName", Core.Resources.Operation)
                .Add("CompName", Core.Resources.CompName)
                .Add("Comment", Core.Resources.Comment)
                .Add("DocDate", Core.Resources.DocDateShort)
                .Add("OrderNum", Core.Resources.OrderNumber).Format = DecimalExtension.GetNumberFormat(3, 0)
                .Add("DocNum", Core.Resources.DocNumber)
                .Add("DocType", Core.Resources.TypeWord)
                .Add("CurrCode", Core.Resources.Curr)
                .Add("Summ", Core.Resources.Summa)
                .Add("DocComment", Core.Resources.DocComment)
            End With
        End Sub
        Public Overrides Function Caption() As String
            Return Core.Resources.DocumentsLog
        End Function
        Public Overrides ReadOnly Property Name As String
            Get
                Return "DocLogs"
            End Get
        End Property
        Public Overrides ReadOnly Property HelpID As String
            Get
                Return "AdminTools_DocumentsHistory"
            End Get
        End Property
        Public Overrides ReadOnly Property DialogSupported As Boolean
            Get
                Return True
            End Get
        End Property
        ''' <summary>
        ''' Each typed property reads and writes the matching registered parameter, so the dialog
        ''' and ApplyParametersToDataProvider work from one shared store.
        ''' </summary>
        Public Property DocStartDate As Date?
            Get
                Return Parameters("DocStartDate").Value
            End Get
            Set(value As Date?)
                Parameters("DocStartDate").Value = value
            End Set
        End Property
        Public Property DocEndDate As Date?
            Get
                Return Parameters("DocEndDate").Value
            End Get
            Set(value As Date?)
                Parameters("DocEndDate").Value = value
            End Set
        End Property
        Public Property OpStartDate As Date?
            Get
                Return Parameters("OpStartDate").Value
            End Get
            Set(value As Date?)
                Parameters("OpStartDate").Value = value
            End Set
        End Property
        Public Property OpEndDate As Date?
            Get
                Return Parameters("OpEndDate").Value
            End Get
            Set(value As Date?)
                Parameters("OpEndDate").Value = value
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
        Public Property UserName As String
            Get
                Return Parameters("UserName").Value
            End Get
            Set(value As String)
                Parameters("UserName").Value = value
            End Set
        End Property
        ''' <summary>
        ''' Copies the current filter values into the provider before it loads. The two date ranges
        ''' pass straight through, while the document types and the user name are translated first.
        ''' </summary>
        Protected Overrides Sub ApplyParametersToDataProvider()
            With CType(DataProvider, BusinessObjects.Reports.DocLogsDataProvider)
                .DocStartDate = DocStartDate
                .DocEndDate = DocEndDate
                .OpStartDate = OpStartDate
                .OpEndDate = OpEndDate
                ' A blank or whitespace-only selection is sent as an empty string rather than as a
                ' list.
                If String.IsNullOrWhiteSpace(DocType) Then
                    .DocType = ""
                Else
                    Dim lDocType As String = ""
                    ' DocType holds comma-separated codes, and each code must resolve to a row of
                    ' mDocumentTypesDataView. For example, if codes "A,B" map to fType 1 and 5,
                    ' the loop builds ",1,5".
                    Dim DocTypeStrings = Split(DocType, ",")
                    For i As Integer = 0 To DocTypeStrings.Count - 1
                        lDocType &= "," & CType(mDocumentTypesDataView.GetRowByValue(DocTypeStrings(i)).fType, Byte)
                    Next
                    ' Mid from position 2 drops the leading comma that the loop adds before every
                    ' item, so ",1,5" becomes "1,5".
                    .DocType = Mid(lDocType, 2)
                End If
                ' The name is turned into an id over a master-database connection that the Using
                ' block closes as soon as the lookup returns. A blank name sends -1 instead.
                If Not String.IsNullOrWhiteSpace(UserName) Then
                    Dim lDataProvider As BusinessObjects.Directories.UsersDataProvider = Main.BOS.Data().GetUsersDataProvider()
                    Using lConnection As SqlClient.SqlConnection = Main.BOS.ConnectionManager.CreateSQLMasterDBConnection
                        .UserId = lDataProvider.GetUserIDbyName(UserName, lConnection)
                    End Using
                Else
                    .UserId = -1
                End If
            End With
        End Sub
        Public Overrides ReadOnly Property AllowEdit As Boolean
            Get
                Return AllowOperation
            End Get
        End Property
        Public Overrides ReadOnly Property AllowDocumentHistory As Boolean
            Get
                Return True
            End Get
        End Property
        Public Overrides ReadOnly Property AllowExport As Boolean
            Get
                Return True
            End Get
        End Property
        ''' <summary>
        ''' Opens the per-document log view for the focused row, and returns silently when there is
        ''' no current panel or no focused row.
        ''' </summary>
        Public Overrides Sub DocumentHistory()
            If Main.CurrentViewPanel Is Nothing Then Return
            Dim lRow As BusinessObjects.Reports.DocLogsRow = CType(Main.CurrentViewPanel.FocusedRow(), BusinessObjects.Reports.DocLogsRow)
            If lRow Is Nothing Then Return
            Dim lDataView As New Core.UI.Reports.DocumentLogDataView(lRow.ISN)
            lDataView.Show(False, True)
        End Sub
        ''' <summary>
        ''' Export works from the row's ISN alone and hands it to the base PrepareDocumentToExport.
        ''' </summary>
        Public Overrides Function PrepareToExport(row As BusinessObjects.Reports.DocLogsRow) As Core.Exchange.ExchangeBase()
            Return PrepareDocumentToExport(row.ISN)
        End Function
        ''' <summary>
        ''' UseParamValues chooses between the current property values and defaults: the hosting
        ''' environment's dates for the document period, and empty values for the operation period,
        ''' types and user. The store-values button is added only outside refresh mode. Controls are
        ''' read back by their keys only after the user confirms, and the function returns True only
        ''' in that case.
        ''' </summary>
        Protected Overrides Function ShowDialog(UseParamValues As Boolean, IsRefreshMode As Boolean) As Boolean
            Dim lDialog As New DialogWindow(Nothing)
            lDialog.Caption = Caption()
            lDialog.Name = Name
            lDialog.HelpId = HelpID
            Dim lGroup As LayoutControl.LayoutGroup = lDialog.AddHorizontalLayoutGroup(Nothing, LayoutControl.LayoutGroupView.Group, "")
            If Not IsRefreshMode Then lDialog.AddStoreValuesButton(lGroup)
            Dim lStartDate As Core.UI.DateEditControl = lDialog.AddDateControl(lGroup, "DocStartDate", Core.Resources.DatePeriod, False, False, Not UseParamValues)
            lStartDate.EditValue = If(UseParamValues, DocStartDate, Settings.HostingEnvironment.DateBegin)
            Dim lEndDate As Core.UI.DateEditControl = lDialog.AddDateControl(lGroup, "DocEndDate", "", False, False, Not UseParamValues)
            lEndDate.EditValue = If(UseParamValues, DocEndDate, Settings.HostingEnvironment.DateEnd)
            lDialog.AddSpecialDateButton(lGroup, lStartDate, lEndDate)
            ' lStartDate and lEndDate are reused for the operation-date controls, so the
            ' AddSpecialDateButton call that follows binds to the operation period, not the
            ' document period.
            lGroup = lDialog.AddHorizontalLayoutGroup(Nothing, LayoutControl.LayoutGroupView.Group, "")
            lStartDate = lDialog.AddDateControl(lGroup, "OpStartDate", Core.Resources.OperationDatePeriod, False, False, Not UseParamValues)
            lStartDate.EditValue = If(UseParamValues, OpStartDate, Nothing)
            lEndDate = lDialog.AddDateControl(lGroup, "OpEndDate", "", False, False, Not UseParamValues)
            lEndDate.EditValue = If(UseParamValues, OpEndDate, Nothing)
            lDialog.AddSpecialDateButton(lGroup, lStartDate, lEndDate)
            ' This control is keyed "DocTypes" while the parameter is "DocType", which is why the
            ' value is read back under "DocTypes" after the dialog closes.
            lDialog.AddMultiSelectDropDownControl("DocTypes", Core.Resources.TypeWord, mDocumentTypesDataView, False, True).SelectedString =
                If(UseParamValues, DocType, String.Empty)
            ' The users dropdown exchanges the user name through its Code property, and an empty
            ' string means no user filter.
            lDialog.AddDropDownControl("UserName", Core.Resources.User, New Directories.UsersDataView(), False, False, True, True, -1).Code =
                If(UseParamValues, UserName, String.Empty)
            If lDialog.ShowDialog() Then
                DocStartDate = lDialog.Value("DocStartDate")
                DocEndDate = lDialog.Value("DocEndDate")
                OpStartDate = lDialog.Value("OpStartDate")
                OpEndDate = lDialog.Value("OpEndDate")
                DocType = lDialog.Value("DocTypes")
                UserName = lDialog.Value("UserName")
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Each period is checked only when both of its bounds are set, so an open-ended range
        ''' passes without a check.
        ''' </summary>
        Private Sub ParametersDialogValidation(dialog As DialogWindow, args As DialogWindowValidationArgs)
            If dialog.Value("DocStartDate") IsNot Nothing AndAlso
               dialog.Value("DocEndDate") IsNot Nothing Then _
                Settings.ValidateWrongPeriod(CDate(dialog.Value("DocStartDate")), CDate(dialog.Value("DocEndDate")), True)
            If dialog.Value("OpStartDate") IsNot Nothing AndAlso
               dialog.Value("OpEndDate") IsNot Nothing Then _
                Settings.ValidateWrongPeriod(CDate(dialog.Value("OpStartDate")), CDate(dialog.Value("OpEndDate")), True)
        End Sub
        ''' <summary>
        ''' Editing opens the source document of the focused log row through ShowDoc with its
        ''' default flags.
        ''' </summary>
        Public Overrides Sub Edit()
            ShowDoc()
        End Sub
        ''' <summary>
        ''' Passes the row's ISN, its fDocType, the two flags and the panel Id to ShowDocument.
        ''' Nothing happens when there is no current panel or no focused row.
        ''' </summary>
        Private Sub ShowDoc(Optional IsReadOnly As Boolean = False, Optional forCreateCopy As Boolean = False)
            If Main.CurrentViewPanel IsNot Nothing Then
                With Main.CurrentViewPanel
                    If Not IsNothing(.FocusedRow) Then
                        Dim lDocumentRow As BusinessObjects.Reports.DocLogsRow = CType(.FocusedRow(), BusinessObjects.Reports.DocLogsRow)
                        If lDocumentRow IsNot Nothing Then ShowDocument(lDocumentRow.ISN, lDocumentRow.fDocType, IsReadOnly, forCreateCopy, .Id)
                    End If
                End With
            End If
        End Sub
        ''' <summary>
        ''' The default sort applies only while the panel is unsorted, so a sort the user has chosen
        ''' is left in place. The columns are set in the order Date, DocDate, OrderNum, DocType,
        ''' DocNum.
        ''' </summary>
        Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
            With dvp
                If .IsSorted = False Then
                    .ColumnSortOrder("Date") = DevExpress.Data.ColumnSortOrder.Ascending
                    .ColumnSortOrder("DocDate") = DevExpress.Data.ColumnSortOrder.Ascending
                    .ColumnSortOrder("OrderNum") = DevExpress.Data.ColumnSortOrder.Ascending
                    .ColumnSortOrder("DocType") = DevExpress.Data.ColumnSortOrder.Ascending
                    .ColumnSortOrder("DocNum") = DevExpress.Data.ColumnSortOrder.Ascending
                End If
            End With
        End Sub

    End Class
End Namespace
