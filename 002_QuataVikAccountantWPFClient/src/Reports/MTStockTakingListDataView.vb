' Shows a report grid of stock-taking documents for a date range, filtered by storage and document
' state. The constructor registers four named parameters and the grid columns. The typed
' properties read and write those parameter values, ShowDialog fills them from a dialog, and
' ApplyParametersToDataProvider copies them to the data provider before data loads. The row
' actions (edit, view, delete, preview and history) take the row's ISN and pass it to
' document-window helpers or the document log.
Imports QuataVik.Core.UI
Imports QuataVik.Core
Imports DevExpress.Xpf.LayoutControl

Namespace Reports

    Public Class MTStockTakingListDataView : Inherits DataView(Of BusinessObjects.Reports.MTStockTakingListDataProvider.DataRow, BusinessObjects.BusinessObjectsServer)
        Public Sub New()
            Me.DataProvider = New BusinessObjects.Reports.MTStockTakingListDataProvider(Main.BOS)
            ' Kept in a field because the same instance serves as the DocState parameter's source
            ' and as the state dropdown's list in ShowDialog.
            mDocumentStatesTypesDataView = New DirectoriesInner.DocumentStatesTypesDataView(True, True, False)

            ' These parameter names are the keys that the typed properties below look up. The
            ' period defaults come from the hosting environment settings.
            Me.AddParameter("DateBegin", Core.Resources.DatePeriodBegin, Settings.HostingEnvironment().DateBegin, "dd/MM/yy", True, Nothing)
            Me.AddParameter("DateEnd", Core.Resources.DatePeriodEnd, Settings.HostingEnvironment().DateEnd, "dd/MM/yy", True, Nothing)
            ' Storage and DocState start as empty strings, and the dialog later replaces them.
            Me.AddParameter("Storage", Core.Resources.Storage, "", "", True, Nothing)

            Me.AddParameter("DocState", Core.Resources.State, "", "", True, mDocumentStatesTypesDataView)

            DecimalExtension.GetCurrencyFormat(18, 4)
            ' The currency format built with 18 and 4 is applied only to the three quantity
            ' columns. The two sum columns get footer totals instead of this format.
            Dim CurrencyFormat As String = DecimalExtension.GetCurrencyFormat(18, 4)
            With Me.Columns
                .Add("DocDate", Core.Resources.DateWord)
                .Add("DocNum", Core.Resources.DocNumber)
                .Add("MTCode", Core.Resources.Code)
                .Add("MTCaption", Core.Resources.Name)
                .Add("UnitBrief", BusinessObjects.Resources.Resources.QntUnit)
                .Add("Storage", Core.Resources.Storage)
                .Add("AccQuantity", Core.Resources.AccQTY).Format = CurrencyFormat
                .Add("ActualQuantity", Core.Resources.ActualQTY).Format = CurrencyFormat
                .Add("VarianceQuantity", Core.Resources.VarianceQty).Format = CurrencyFormat

                ' FooterSum makes the grid show a total for this column, and for ActualSumma
                ' below, in its footer.
                .Add("AccSumma", Core.Resources.AccSumm).FooterSum = True
                .Add("ActualSumma", Core.Resources.ActualSumm).FooterSum = True

                .Add("Comment", Core.Resources.Comment)
                .Add("DocState", Core.Resources.State)
                .Add("UserName", Core.Resources.UserName)
                ' Unlike the dd/MM/yy date parameters, the last-change column also shows hours,
                ' minutes and seconds.
                .Add("ChangeDate", Core.Resources.LastChange).Format = "dd/MM/yy H:mm:ss"
            End With
        End Sub

        ''' <summary>
        ''' The getter unboxes with DirectCast, so the stored parameter value must be a Date or the
        ''' read throws. DateEnd follows the same rule.
        ''' </summary>
        Public Property DateBegin As Date
            Get
                Return DirectCast(Parameters("DateBegin").Value, Date)
            End Get
            Set(value As Date)
                Parameters("DateBegin").Value = value
            End Set
        End Property

        Public Property DateEnd As Date
            Get
                Return DirectCast(Parameters("DateEnd").Value, Date)
            End Get
            Set(value As Date)
                Parameters("DateEnd").Value = value
            End Set
        End Property

        ''' <summary>
        ''' CStr converts the stored value, so an empty parameter reads back as an empty string.
        ''' </summary>
        Public Property DocState As String
            Get
                Return CStr(Parameters("DocState").Value)
            End Get
            Set(value As String)
                Parameters("DocState").Value = value
            End Set
        End Property

        Public Property Storage As String
            Get
                Return CStr(Parameters("Storage").Value)
            End Get
            Set(value As String)
                Parameters("Storage").Value = value
            End Set
        End Property

        Private mDocumentStatesTypesDataView As DirectoriesInner.DocumentStatesTypesDataView

        Public Overrides ReadOnly Property Name As String
            Get
                Return "MTStockTakingList"
            End Get
        End Property

        Public Overrides ReadOnly Property HelpID As String
            Get
                Return "Warehouse_Reports_InventoryJournal"
            End Get
        End Property

        Public Overrides Function Caption() As String
            ' The period goes into the caption, for example "<report title> 01/03/24 - 31/03/24"
            ' for March 2024.
            Return BusinessObjects.Resources.Resources.MTStockTakingRep & " " & DateBegin.FormatDDMMYY & " - " & DateEnd.FormatDDMMYY
        End Function

        Public Overrides ReadOnly Property LoadingIndication As LoadIndication
            Get
                Return LoadIndication.Allways
            End Get
        End Property

        Public Overrides ReadOnly Property DialogSupported As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property AllowEdit As Boolean
            Get
                ' Editing and deleting depend on AllowOperation, while view, preview and history
                ' are always allowed.
                Return AllowOperation
            End Get
        End Property

        Public Overrides ReadOnly Property AllowView As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property AllowPreview As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property AllowDelete As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        Public Overrides ReadOnly Property AllowDocumentHistory As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' UseParamValues picks between the current parameter values and the defaults (hosting
        ''' dates, empty storage, draft-or-processed state). The return value tells the caller
        ''' whether the user accepted the dialog.
        ''' </summary>
        Protected Overrides Function ShowDialog(UseParamValues As Boolean, IsRefreshMode As Boolean) As Boolean
            Dim Dialog As New DialogWindow(Nothing)
            Dialog.Caption = BusinessObjects.Resources.Resources.MTStockTakingRep
            Dialog.Name = Me.Name
            Dialog.HelpId = Me.HelpID

            Dim HorizontalGroup As LayoutGroup =
                Dialog.AddHorizontalLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, "")


            ' In refresh mode the dialog gets no store-values button.
            If IsRefreshMode = False Then
                Dialog.AddStoreValuesButton(HorizontalGroup)
            End If

            Dim dcBeginDate As DateEditControl = Dialog.AddDateControl(HorizontalGroup,
                                                                             "DateBegin",
                                                                             Core.Resources.DatePeriod,
                                                                             False,
                                                                             True, True)
            ' When UseParamValues is False, the dialog ignores the current DateBegin and starts
            ' from the hosting environment date, and the end date does the same.
            dcBeginDate.EditValue = If(UseParamValues, Me.DateBegin, Settings.HostingEnvironment().DateBegin)

            Dim dcEndDate As DateEditControl = Dialog.AddDateControl(HorizontalGroup,
                                                                     "DateEnd",
                                                                     "", False, True, True)
            dcEndDate.EditValue = If(UseParamValues, Me.DateEnd, Settings.HostingEnvironment().DateEnd)

            ' The special-date button is tied to both date controls so that it can set the begin
            ' and end together.
            Dialog.AddSpecialDateButton(HorizontalGroup, dcBeginDate, dcEndDate)


            Dim dcStorage As DropDownControl = Dialog.AddDropDownControl("Storage", Core.Resources.Storage,
                                                                                  New Directories.StoragesDataView(),
                                                                                  False, False, True, True, -1)
            ' When the dialog does not reuse parameter values, the storage filter starts empty.
            dcStorage.Code = If(UseParamValues, Storage, "")


            ' The control key "DocStates" differs from the parameter name "DocState", so the
            ' read-back below must use "DocStates".
            Dim dcDocState As DropDownControl = Dialog.AddDropDownControl("DocStates", Core.Resources.State, mDocumentStatesTypesDataView, False, False, True, True, -1)
            ' DraftOrProcessedState is converted to a string because the dropdown Code and the
            ' DocState parameter both hold strings.
            dcDocState.Code = If(UseParamValues, Me.DocState, CStr(Core.DocumentStates.DraftOrProcessedState))


            ' The period check runs on window validation, so it runs before the values are read
            ' back.
            AddHandler Dialog.WindowValidation, AddressOf ParametersDialogValidation
            ' The properties are overwritten only when the dialog is accepted. On cancel the
            ' parameters keep their old values and False is returned.
            If Dialog.ShowDialog Then
                Me.DateBegin = DirectCast(Dialog.Value("DateBegin"), Date)
                Me.DateEnd = DirectCast(Dialog.Value("DateEnd"), Date)
                Me.Storage = DirectCast(Dialog.Value("Storage"), String)
                Me.DocState = DirectCast(Dialog.Value("DocStates"), String)
                Return True
            Else
                Return False
            End If
        End Function

        Private Sub ParametersDialogValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
            ' The begin and end dates are passed to the shared period check, together with the
            ' flag True.
            Settings.ValidateWrongPeriod(DirectCast(dialog.Value("DateBegin"), Date),
                                         DirectCast(dialog.Value("DateEnd"), Date), True)
        End Sub

        Protected Overrides Sub ApplyParametersToDataProvider()
            ' The provider gets its filters only here, so parameter changes take effect when this
            ' runs before loading.
            With CType(Me.DataProvider, BusinessObjects.Reports.MTStockTakingListDataProvider)
                .DateBegin = DateBegin
                .DateEnd = DateEnd
                .Storage = Storage
                .DocState = DocState
            End With
        End Sub

        Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
            With dvp
                ' A default order of date, then document number, is applied only if the user has
                ' not already sorted the panel.
                If .IsSorted = False Then
                    .ColumnSortOrder("DocDate") = DevExpress.Data.ColumnSortOrder.Ascending
                    .ColumnSortOrder("DocNum") = DevExpress.Data.ColumnSortOrder.Ascending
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

        Private Sub ShowDoc(Optional IsReadOnly As Boolean = False)
            ' Every row action exits quietly when there is no panel or no focused row.
            If CurrentViewPanel Is Nothing Then Exit Sub
            With CurrentViewPanel
                If IsNothing(.FocusedRow) Then Exit Sub
                Dim CurrentRow As BusinessObjects.Reports.MTStockTakingListDataProvider.DataRow = .FocusedRow

                If CurrentRow Is Nothing Then Exit Sub

                ' The panel Id is passed along with the document key, type and read-only flag.
                modDocumentWindow.ShowDocument(CurrentRow.ISN, BusinessObjects.DocumentType.MTStockTakingDoc, IsReadOnly, False, .Id)
            End With
        End Sub

        Public Overrides Sub Delete()
            If CurrentViewPanel Is Nothing Then Exit Sub
            With CurrentViewPanel

                If IsNothing(.FocusedRow) Then Exit Sub
                Dim CurrentRow As BusinessObjects.Reports.MTStockTakingListDataProvider.DataRow = .FocusedRow
                If CurrentRow Is Nothing Then Exit Sub
                Dim KeyValue As Guid = CurrentRow.ISN
                ' The panel row is refreshed with Update only when DeleteDocument returns True. A
                ' cancelled or failed delete leaves the grid as it is.
                If modDocumentWindow.DeleteDocument(KeyValue, BusinessObjects.DocumentType.MTStockTakingDoc, False) Then
                    .Update(KeyValue, True)
                End If
            End With
        End Sub

        Public Overrides Function Preview(Optional ByVal RowHandle As Integer = -1, Optional ByVal Template As Core.Directories.PrintTemplate = Nothing) As Object
            If CurrentViewPanel Is Nothing Then Return Nothing
            Dim CurrentRow As BusinessObjects.Reports.MTStockTakingListDataProvider.DataRow
            ' A RowHandle of -1 means the focused row. Any other value picks that row from the
            ' panel.
            If RowHandle = -1 Then
                CurrentRow = CurrentViewPanel.FocusedRow
            Else
                CurrentRow = CurrentViewPanel.Row(RowHandle)
            End If
            If CurrentRow Is Nothing Then Return Nothing
            ' Only the first item of the returned tuple, the preview template, is handed back. The
            ' result is Nothing when there is no panel or row.
            Return modDocumentWindow.GetDocumentPreviewTemplate(CurrentRow.ISN).Item1
        End Function

        Public Overrides Sub DocumentHistory()
            If CurrentViewPanel Is Nothing Then Exit Sub
            Dim CurrentRow As BusinessObjects.Reports.MTStockTakingListDataProvider.DataRow = Main.CurrentViewPanel.FocusedRow
            If CurrentRow IsNot Nothing Then
                ' The document log view is built for the row's ISN and shown with the flags False
                ' and True.
                Call New Core.UI.Reports.DocumentLogDataView(CurrentRow.ISN).Show(False, True)
            End If
        End Sub

    End Class

End Namespace
