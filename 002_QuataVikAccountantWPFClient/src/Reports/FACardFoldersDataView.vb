' Shows a filterable list of fixed-asset cards, where the constructor's folder state code
' ("1"–"4", "9", or blank) fixes the caption, help ID, form name, columns, permissions and context
' menu. When the code is blank, the user picks states through an extra State filter instead.
' ShowDialog copies the dialog's choices into the named parameters. ApplyParametersToDataProvider
' then turns those parameters into provider fields, resolving the employee code and inventory
' number code to IDs. Context-menu commands use GetInvNumsRowsList to take the selected or focused
' rows, read each asset's last state, and open a prefilled operation document window linked back
' to this panel by its Id.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports Resources_Accountant = QuataVik.Accountant.BusinessObjects.Resources.Resources

Namespace Reports
    ''' <summary>
    ''' Parameters, Columns, Data(Index), DataProvider, CurrentViewPanel and AllowOperation are used
    ''' here without being declared, so they come from the generic DataView base typed by
    ''' FACardFoldersRow and BusinessObjectsServer.
    ''' </summary>
    Public Class FACardFoldersDataView
        Inherits DataView(Of FACardFoldersRow, BusinessObjectsServer)

        ''' <summary>
        ''' Состояние ОС:
        ''' 1 - не введенные в эксплуатацию
        ''' 2 - введенные в эксплуатацию
        ''' 3 - временно переданные другим предприятиям
        ''' 4 - списанные ОС
        ''' 9 - все ОС
        ''' Если же состояние не задано мы задаем его пустым ("")
        ''' </summary>
        Private mFolderState As String
        ''' <summary>
        ''' One lookup list of fixed-asset states, created once in New. The same instance serves as
        ''' the State parameter's list and as the source of the multi-select control in ShowDialog.
        ''' </summary>
        Private mFAStatesDataView As FAStatesDataView

        ''' <summary>
        ''' При создании формы журнала всех ОС при запуске..
        ''' </summary>
        ''' <param name="folderState">..или указываем состояние, допустим, "9"</param>
        ''' <remarks></remarks>
        Public Sub New(Optional ByVal folderState As String = "9", Optional ByVal shortMode As Boolean = True)
            MyBase.New()
            ' Kept as given; the default is "9". A value that IsNullOrWhiteSpace treats as empty
            ' (Nothing, "" or spaces) switches on the free-state mode that every later
            ' IsNullOrWhiteSpace(mFolderState) check tests.
            mFolderState = folderState
            mFAStatesDataView = New FAStatesDataView
            ' Despite the m prefix this is a local: True exactly in free-state mode. It is passed
            ' to the provider factory and reused below to decide the StateCaption, Passport and
            ' Descr columns.
            Dim mFilterState = String.IsNullOrWhiteSpace(mFolderState)
            DataProvider = BOS.Data.GetFACardFoldersDataProvider(mFilterState)

            ' The State parameter exists only in free-state mode. Every read or write of the State
            ' property below sits behind the same IsNullOrWhiteSpace(mFolderState) test, so the
            ' parameter is touched only when it was registered.
            If String.IsNullOrWhiteSpace(mFolderState) Then
                AddParameter("State", Core.Resources.State, "", "", True, mFAStatesDataView)
            End If
            ' These four parameters are always registered. Their keys must match the strings used
            ' in the Department, EmplCode, Type and InvNumCode properties.
            AddParameter("Department", Resources_Accountant.FAWhereabouts, "", "", True, Nothing)
            AddParameter("EmplCode", Resources_Accountant.FAPersonInCharge, "", "", True, Nothing)
            AddParameter("Type", Resources_Accountant.FAType, "", "", True, Nothing)
            AddParameter("InvNumCode", Resources_Accountant.FAInvNum, "", "", True, Nothing)

            With Columns
                ' Column order depends on shortMode. With shortMode True only InvNumCode, Caption,
                ' Card and Type appear, in that order. With False, Card comes first, followed by
                ' InvNumCode, Caption, Type and the accounting columns.
                If Not shortMode Then
                    .Add("Card", Resources_Accountant.FACard)
                End If
                .Add("InvNumCode", Resources_Accountant.FAInvNum)
                .Add("Caption", Core.Resources.Name)
                If shortMode Then
                    .Add("Card", Resources_Accountant.FACard)
                End If
                .Add("Type", Resources_Accountant.FAType)
                If Not shortMode Then
                    .Add("Department", Resources_Accountant.FAWhereabouts)
                    .Add("EmplCode", Resources_Accountant.FAPersonInCharge)
                    .Add("AMTLastDate", Resources_Accountant.FAOperLastDate)
                    .Add("BalAcc", Resources_Accountant.FAFirstCostAcc)
                    .Add("DepAcc", Resources_Accountant.FAAmortAcc)
                    .Add("ExpAcc", Resources_Accountant.ExpAcc)
                    .Add("FinIsDepreciate", Resources_Accountant.FAFinIsDepreciate)
                    .Add("TaxIsDepreciate", Resources_Accountant.FATaxIsDepreciate)
                    ' StateCaption is added in free-state mode and for folder "9"; folders "1" to
                    ' "4" leave it out.
                    If (mFilterState) OrElse (mFolderState = "9") Then
                        .Add("StateCaption", Core.Resources.State)
                    End If
                    .Add("Group", Resources_Accountant.FAGroup)
                    ' Passport and Descr columns appear only in free-state mode, and only when
                    ' shortMode is False.
                    If mFilterState Then
                        .Add("Passport", Resources_Accountant.FAPassport)
                        .Add("Descr", Resources_Accountant.FADescr)
                    End If
                    ' Add returns the new column, so the date format is set on it in the same
                    ' statement.
                    .Add("DateIn", Core.Resources.IncomeDate).Format = "dd/MM/yyyy"
                End If
            End With ' Columns
        End Sub 'New

        ''' <summary>
        ''' Наименование журнала без обработки строки соединения БД
        ''' </summary>
        Private ReadOnly Property InnerCaption() As String
            Get
                ' Caption text per folder state. Blank and any unlisted code fall to Case Else, so
                ' free-state mode gets FACardsFolderALL, while "9" gets FAFixedAssets.
                Select Case mFolderState
                    Case "1"
                        Return Resources_Accountant.FACardsFolderPUR
                    Case "2"
                        Return Resources_Accountant.FACardsFolderPIO
                    Case "3"
                        Return Resources_Accountant.FACardsFolderTMP
                    Case "4"
                        Return Resources_Accountant.FACardsFolderOFF
                    Case "9"
                        Return Resources_Accountant.FAFixedAssets
                    Case Else
                        Return Resources_Accountant.FACardsFolderALL
                End Select
            End Get
        End Property

        Public Overrides Function Caption() As String
            ' The public caption is the same text ShowDialog puts on the dialog window.
            Caption = Me.InnerCaption
        End Function

        ' Помощь
        Public Overrides ReadOnly Property HelpID() As String
            Get
                ' Folder "9" returns an empty help ID. Blank and any other unlisted code fall to
                ' Case Else and get the all-assets help topic.
                Select Case mFolderState
                    Case "1"
                        Return "FixedAssets_Journals_NotPuttedInCommision"
                    Case "2"
                        Return "FixedAssets_Journals_PuttedIntoOperation"
                    Case "3"
                        Return "FixedAssets_Journals_PuttedOutOperation"
                    Case "4"
                        Return "FixedAssets_Journals_WrittenOff"
                    Case "9"
                        Return ""
                    Case Else
                        Return "FixedAssets_Journals_AllFixedAssets"
                End Select
            End Get
        End Property

        ' Возвращает уникальное имя экранной формы
        Public Overrides ReadOnly Property Name() As String
            Get
                ' The state code is appended, so each folder gets its own form name, for example
                ' "2" gives "FAFolderState2". In free-state mode Nothing or "" concatenates as
                ' empty, giving "FAFolderState". ShowDialog hands this name to the dialog, so
                ' stored filter values are kept per folder.
                Name = "FAFolderState" & mFolderState
            End Get
        End Property

        ' Поддержка Dialog-а
        Public Overrides ReadOnly Property DialogSupported() As Boolean
            Get
                ' Returning True lets the base class use the ShowDialog override below.
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property LoadingIndication() As LoadIndication
            Get
                Return LoadIndication.Allways
            End Get
        End Property

        ''' <summary>
        ''' Reads and writes the State parameter, which exists only in free-state mode; callers in
        ''' this class use it only there.
        ''' </summary>
        Public Property State() As String
            Get
                Return Parameters("State").Value
            End Get
            Set(ByVal Value As String)
                Parameters("State").Value = Value
            End Set
        End Property

        ''' <summary>
        ''' Department, EmplCode, Type and InvNumCode wrap their parameters in the same way as
        ''' State. The values are plain strings that ApplyParametersToDataProvider converts.
        ''' </summary>
        Public Property Department() As String
            Get
                Return Parameters("Department").Value
            End Get
            Set(ByVal Value As String)
                Parameters("Department").Value = Value
            End Set
        End Property

        ''' <summary>
        ''' Holds an employee code, not an ID; ApplyParametersToDataProvider looks it up in the
        ''' employee cache.
        ''' </summary>
        Public Property EmplCode() As String
            Get
                Return Parameters("EmplCode").Value
            End Get
            Set(ByVal Value As String)
                Parameters("EmplCode").Value = Value
            End Set
        End Property

        Public Property Type() As String
            Get
                Return Parameters("Type").Value
            End Get
            Set(ByVal Value As String)
                Parameters("Type").Value = Value
            End Set
        End Property

        ''' <summary>
        ''' Holds an inventory number code; ApplyParametersToDataProvider turns it into an InvNumID
        ''' through an InvNum object.
        ''' </summary>
        Public Property InvNumCode() As String
            Get
                Return Parameters("InvNumCode").Value
            End Get
            Set(ByVal Value As String)
                Parameters("InvNumCode").Value = Value
            End Set
        End Property

        ''' <summary>
        ''' Builds the filter dialog, preloads each control from the current parameters when
        ''' UseParamValues is True (otherwise with String.Empty), and on confirmation writes the
        ''' chosen values back into the parameters. The return value tells the caller whether the
        ''' user confirmed.
        ''' </summary>
        Protected Overrides Function ShowDialog(ByVal UseParamValues As Boolean, ByVal IsRefreshMode As Boolean) As Boolean
            Dim DlgWindow As New DialogWindow(Nothing)

            DlgWindow.Caption = Me.InnerCaption
            DlgWindow.Name = Name ' для автоподстановки пареметров
            DlgWindow.HelpId = HelpID
            ' This horizontal group holds the store-values button and, in free-state mode, the
            ' State and Department controls side by side.
            Dim mHorizontalParLayoutGroup = DlgWindow.AddHorizontalLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, "")

            ' The button for storing parameter values is offered only on a first open, not when
            ' the dialog is shown in refresh mode.
            If Not IsRefreshMode Then
                DlgWindow.AddStoreValuesButton(mHorizontalParLayoutGroup)
            End If

            If String.IsNullOrWhiteSpace(mFolderState) Then
                ' State uses a multi-select control whose SelectedString is set from the State
                ' parameter, so one parameter value can carry several states.
                DlgWindow.AddMultiSelectDropDownControl(mHorizontalParLayoutGroup, "State", Core.Resources.State, mFAStatesDataView, False, True).SelectedString = If(UseParamValues, State, String.Empty)
            End If
            ' Department joins the horizontal group only when the State control is also there;
            ' otherwise Nothing is passed as the group.
            DlgWindow.AddDropDownControl(If(String.IsNullOrWhiteSpace(mFolderState), Nothing, mHorizontalParLayoutGroup), "Department", Resources_Accountant.FAWhereabouts, New FADepartmentsListDataView(False), False, False, True, True, -1).Code = If(UseParamValues, Department, String.Empty)
            ' The dialog key "Employee" differs from the parameter key "EmplCode"; the read-back
            ' below must use "Employee".
            DlgWindow.AddDropDownControl("Employee", Resources_Accountant.FAPersonInCharge, New EmployeesDataView(True, "", True), False, False, True, True, -1).Code = If(UseParamValues, EmplCode, String.Empty)
            DlgWindow.AddDropDownControl("Type", Resources_Accountant.FAType, New FATypesListDataView("", True), False, False, True, True, -1).Code = If(UseParamValues, Type, String.Empty)
            DlgWindow.AddDropDownControl("InvNumCode", Resources_Accountant.FAInvNum, New FAInvNumsDataView(True), False, False, True, True, -1).Code = If(UseParamValues, InvNumCode, String.Empty)
            ' On cancel no parameter is changed and the function returns False.
            If DlgWindow.ShowDialog() Then
                If String.IsNullOrWhiteSpace(mFolderState) Then
                    ' Read back only when the State control was added above.
                    State = DlgWindow.Value("State")
                End If
                Department = DlgWindow.Value("Department")
                EmplCode = DlgWindow.Value("Employee")
                Type = DlgWindow.Value("Type")
                InvNumCode = DlgWindow.Value("InvNumCode")

                ShowDialog = True
            Else
                ShowDialog = False
            End If
        End Function

        ''' <summary>
        ''' Copies the filter parameters into the provider before loading. The DirectCast assumes
        ''' the provider created in New is a FACardFoldersDataProvider.
        ''' </summary>
        Protected Overrides Sub ApplyParametersToDataProvider()
            With DirectCast(DataProvider, FACardFoldersDataProvider)
                ' In free-state mode the provider's FolderState comes from the user's State
                ' choice; otherwise it is the fixed code from the constructor.
                If String.IsNullOrWhiteSpace(mFolderState) Then
                    .FolderState = Me.State
                Else
                    .FolderState = Me.mFolderState
                End If

                .Department = Me.Department

                ' An empty employee code and a code missing from the cache both give the provider
                ' -1.
                If String.IsNullOrWhiteSpace(EmplCode) Then
                    .EmplID = -1
                Else
                    Dim Row As BusinessObjects.Directories.EmployeesCacheRow
                    Row = BOS.Cache.Employees.GetEmployeeByCode(EmplCode, True)
                    If Row IsNot Nothing Then
                        .EmplID = Row.EmployeeID
                    Else
                        .EmplID = -1
                    End If
                End If

                .Type = Me.Type

                ' An empty code gives -1. A non-empty code is resolved by constructing an InvNum
                ' from it and taking its InvNumID, with no -1 fallback here.
                If String.IsNullOrWhiteSpace(InvNumCode) Then
                    .InvNumberID = -1
                Else
                    Dim InvNumDoc As New InvNum(BOS, InvNumCode)
                    .InvNumberID = InvNumDoc.InvNumID
                End If
            End With ' DirectCast(DataProvider, FACardFoldersDataProvider)
        End Sub 'ApplyParametersToDataProvider

        ''' <summary>
        ''' Sets InvNumCode ascending as the default sort only when the panel has no sort yet, so a
        ''' sort the user chose survives reloads.
        ''' </summary>
        Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
            With dvp
                If Not .IsSorted Then
                    .ColumnSortOrder("InvNumCode") = DevExpress.Data.ColumnSortOrder.Ascending
                End If
            End With ' Dvp
        End Sub ' BeforeLoadData

        Public Overrides ReadOnly Property AllowAdd() As Boolean
            Get
                ' Requires AllowOperation and a folder where Add can build a document: "1", "2" or
                ' free-state mode. For example, folder "3" gives False even when AllowOperation is
                ' True.
                Return Me.AllowOperation AndAlso (mFolderState = "1" OrElse mFolderState = "2" OrElse String.IsNullOrWhiteSpace(mFolderState))
            End Get
        End Property

        Public Overrides ReadOnly Property AllowEdit() As Boolean
            Get
                ' Edit and create-copy follow AllowAdd, so they are enabled in the same folders.
                Return AllowAdd
            End Get
        End Property

        Public Overrides ReadOnly Property AllowView() As Boolean
            Get
                Return True ' Просмотр документов по всем объектам доступен всегда
            End Get
        End Property

        Public Overrides ReadOnly Property AllowCreateCopy() As Boolean
            Get
                Return Me.AllowAdd
            End Get
        End Property

        Public Overrides ReadOnly Property AllowExport() As Boolean
            Get
                ' Export depends only on AllowOperation, so unlike adding it is also available in
                ' folders "3", "4" and "9".
                Return Me.AllowOperation
            End Get
        End Property

        ''' <summary>
        ''' Opens an inventory number document window for a new card. Folder "1" and free-state mode
        ''' get a new InvNum in the FolderPUR folder; folder "2" gets a new FAPPP_PurchasePutting in
        ''' FolderPIO.
        ''' </summary>
        Public Overrides Sub Add()
            Dim doc As New InvNumDocumentWindow()

            If mFolderState = "1" OrElse String.IsNullOrWhiteSpace(mFolderState) Then
                doc.PUR_InvNumDoc = New BusinessObjects.InvNum(BOS)
                doc.Folder = InvNumDocumentWindow.CardFolder.FolderPUR
            ElseIf mFolderState = "2" Then
                doc.PPP_InvNumDoc = New BusinessObjects.FAPPP_PurchasePutting(BOS)
                doc.Folder = InvNumDocumentWindow.CardFolder.FolderPIO
            End If
            ' dvpID ties the document window to the panel it was opened from; Add also works
            ' without a panel.
            If CurrentViewPanel IsNot Nothing Then doc.dvpID = CurrentViewPanel.Id
            doc.Show(False)
        End Sub ' Add

        ''' <summary>
        ''' Loads the document behind the focused row (row.Base). A FAPPP_PurchasePuttingDoc opens
        ''' in the FolderPIO folder; any other type opens in FolderPUR. Nothing happens without a
        ''' panel or focused row.
        ''' </summary>
        Public Overrides Sub Edit()
            If CurrentViewPanel IsNot Nothing Then
                Dim row = DirectCast(CurrentViewPanel.FocusedRow(), FACardFoldersRow)
                If row IsNot Nothing Then
                    Dim doc As New InvNumDocumentWindow()
                    ' The second argument of LoadDocument is False here and in View, and True in
                    ' CreateCopy; that is the only difference between Edit and CreateCopy.
                    Dim tmpDoc = BOS.CS.LoadDocument(row.Base, False)
                    If tmpDoc.DocType = DocumentType.FAPPP_PurchasePuttingDoc Then
                        doc.PPP_InvNumDoc = tmpDoc
                        doc.Folder = InvNumDocumentWindow.CardFolder.FolderPIO
                    Else
                        doc.PUR_InvNumDoc = tmpDoc
                        doc.Folder = InvNumDocumentWindow.CardFolder.FolderPUR
                    End If
                    doc.dvpID = CurrentViewPanel.Id
                    doc.Show(False)
                End If ' row IsNot Nothing
            End If ' CurrentViewPanel IsNot Nothing
        End Sub 'Edit

        ''' <summary>
        ''' Same steps as Edit, except the window is shown with Show(True) instead of Show(False).
        ''' </summary>
        Public Overrides Sub View()
            If CurrentViewPanel IsNot Nothing Then
                Dim row = DirectCast(CurrentViewPanel.FocusedRow(), FACardFoldersRow)
                If row IsNot Nothing Then
                    Dim doc As New InvNumDocumentWindow()
                    Dim tmpDoc = BOS.CS.LoadDocument(row.Base, False)
                    If tmpDoc.DocType = DocumentType.FAPPP_PurchasePuttingDoc Then
                        doc.PPP_InvNumDoc = tmpDoc
                        doc.Folder = InvNumDocumentWindow.CardFolder.FolderPIO
                    Else
                        doc.PUR_InvNumDoc = tmpDoc
                        doc.Folder = InvNumDocumentWindow.CardFolder.FolderPUR
                    End If
                    doc.dvpID = CurrentViewPanel.Id
                    doc.Show(True)
                End If ' row IsNot Nothing
            End If ' CurrentViewPanel IsNot Nothing
        End Sub ' View

        ''' <summary>
        ''' Same steps as Edit, but LoadDocument is called with True, and the window opens with
        ''' Show(False).
        ''' </summary>
        Public Overrides Sub CreateCopy()
            If CurrentViewPanel IsNot Nothing Then
                Dim row = DirectCast(CurrentViewPanel.FocusedRow(), FACardFoldersRow)
                If row IsNot Nothing Then
                    Dim doc As New InvNumDocumentWindow()
                    Dim tmpDoc = BOS.CS.LoadDocument(row.Base, True)
                    If tmpDoc.DocType = DocumentType.FAPPP_PurchasePuttingDoc Then
                        doc.PPP_InvNumDoc = tmpDoc
                        doc.Folder = InvNumDocumentWindow.CardFolder.FolderPIO
                    Else
                        doc.PUR_InvNumDoc = tmpDoc
                        doc.Folder = InvNumDocumentWindow.CardFolder.FolderPUR
                    End If
                    doc.dvpID = CurrentViewPanel.Id
                    doc.Show(False)
                End If ' row IsNot Nothing
            End If ' CurrentViewPanel IsNot Nothing
        End Sub 'CreateCopy

        ''' <summary>
        ''' Exports the document the row is based on, not the row itself.
        ''' </summary>
        Public Overrides Function PrepareToExport(ByVal row As BusinessObjects.Reports.FACardFoldersRow) As Core.Exchange.ExchangeBase()
            Return PrepareDocumentToExport(row.Base)
        End Function ' PrepareToExport

        ''' <summary>
        ''' Lets this view serve as a drop-down lookup: ValueMember supplies the inventory number
        ''' code and CommentMember the caption for each row.
        ''' </summary>
        Protected Overrides ReadOnly Property DropDownSupported() As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides Function ValueMemberLength() As Short
            Return 12
        End Function

        Protected Overrides Function ValueMember(ByVal Index As Integer) As String
            Return Data(Index).InvNumCode
        End Function

        Protected Overrides Function CommentMember(ByVal Index As Integer) As String
            Return Data(Index).Caption
        End Function

        ''' <summary>
        ''' Finds the row for a typed value. On success it sets Comment to the caption and RealValue
        ''' to the stored InvNumCode and returns True. On a miss it returns False and leaves both
        ''' ByRef arguments untouched.
        ''' </summary>
        Protected Overrides Function Validate(ByVal Value As String, ByRef Comment As String, ByRef RealValue As String) As Boolean
            Dim Row As FACardFoldersRow = GetRowByValue(Value)
            If Row Is Nothing Then
                Return False
            Else
                Comment = Row.Caption
                RealValue = Row.InvNumCode
                Return True
            End If 'If Row Is Nothing
        End Function ' Validate

        Public Overrides Function GetRowByValue(ByVal Value As String) As FACardFoldersRow
            ' RTrim removes only trailing spaces, so a value with leading spaces is looked up as
            ' typed.
            Value = RTrim(Value)
            Dim mData As FACardFoldersDataProvider = DirectCast(DataProvider, FACardFoldersDataProvider)
            ' Sets the provider's FolderState to the fixed code before the lookup. In free-state
            ' mode this replaces the user's State selection that ApplyParametersToDataProvider
            ' stored, until it runs again.
            mData.FolderState = mFolderState
            Return mData.GetRowByCode(Value)
        End Function ' GetRowByValue

        Protected Overrides Function AddNew(ByRef Value As String, ByRef Comment As String, ByVal Owner As System.Windows.Window, ByVal Top As Double, ByVal Left As Double) As Boolean
            ' Adding an inventory number from the drop-down is refused with an information-style
            ' exception.
            Throw New ASException(Resources_Accountant.CannotAddWriteOffInvNumAtOnce, MsgBoxStyle.Information)
        End Function ' AddNew

        Protected Overrides Function Edit(ByRef Value As String, ByRef Comment As String, ByVal Owner As System.Windows.Window, ByVal Top As Double, ByVal Left As Double) As Boolean
            ' Editing from the drop-down is likewise refused with an information-style exception.
            Throw New ASException(Resources_Accountant.EditWriteOffInvNumAbsurd, MsgBoxStyle.Information)
        End Function ' Edit

        ''' <summary>
        ''' Функции контекстного меню
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub InitContextFunctions()
            ' The menu is built only when there is a panel with a focused row.
            If CurrentViewPanel Is Nothing Then Exit Sub
            With CurrentViewPanel
                If Not IsNothing(.FocusedRow) Then
                    Dim mAddAccess As Boolean = False
                    ' Folders "1" to "4" check the user's access to the matching navigation
                    ' command. Folder "9" and free-state mode take Case Else and skip the check.
                    Select Case mFolderState
                        Case "1"
                            mAddAccess = BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.FixedAssetsSS, NavigationBarCommands.FACardsFolderPUR, False)
                        Case "2"
                            mAddAccess = BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.FixedAssetsSS, NavigationBarCommands.FACardsFolderPIO, False)
                        Case "3"
                            mAddAccess = BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.FixedAssetsSS, NavigationBarCommands.FACardsFolderTMP, False)
                        Case "4"
                            mAddAccess = BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.FixedAssetsSS, NavigationBarCommands.FACardsFolderOFF, False)
                        Case Else
                            mAddAccess = True
                    End Select
                    If mAddAccess Then
                        ' Menu items by folder, traced through the conditions below. "1" gets PUR,
                        ' PIO, AMT, MOVE and the five REC to OFF items. "2" gets PPP, AMT, MOVE,
                        ' TMP and the five. "3" gets AMT, MOVE, RIO and the five. "4" gets none of
                        ' them. "9" gets AMT, MOVE and the five. Free-state mode gets all of them
                        ' except PPP.
                        If mFolderState = "1" OrElse String.IsNullOrWhiteSpace(mFolderState) Then
                            ' Both "CreateNewFAPUR" and "CreateNewFAPPP" call CreateNewFAPUR_PPP,
                            ' which calls Add; Add then picks the document type from the folder
                            ' state.
                            .AddContextFunction("ContextFunctions", "CreateNewFAPUR", Resources_Accountant.FAPUROp, AddressOf CreateNewFAPUR_PPP, "", "", False, True)
                            .AddContextFunction("ContextFunctions", "CreateNewFAPIO", Resources_Accountant.FAPIOOp, AddressOf CreateNewFAPIO, "", "", False, True)
                        End If
                        If mFolderState = "2" Then
                            .AddContextFunction("ContextFunctions", "CreateNewFAPPP", Resources_Accountant.FAPPPOp, AddressOf CreateNewFAPUR_PPP, "", "", False, True)
                        End If 'If mFolderState = "2" Then
                        If mFolderState <> "4" Then
                            .AddContextFunction("ContextFunctions", "CreateNewFAAMT", Resources_Accountant.FAAMTOp, AddressOf CreateNewFAAMT, "", "", False, True)
                            .AddContextFunction("ContextFunctions", "CreateNewFAMOVE", Resources_Accountant.FAMOVOp, AddressOf CreateNewFAMOVE, "", "", False, True)
                        End If 'If mFolderState <> "4" Then
                        If mFolderState = "2" OrElse String.IsNullOrWhiteSpace(mFolderState) Then
                            .AddContextFunction("ContextFunctions", "CreateNewFATMP", Resources_Accountant.FATMPOp, AddressOf CreateNewFATMP, "", "", False, True)
                        End If
                        If mFolderState = "3" OrElse String.IsNullOrWhiteSpace(mFolderState) Then
                            .AddContextFunction("ContextFunctions", "CreateNewFARIO", Resources_Accountant.FARIOOp, AddressOf CreateNewFARIO, "", "", False, True)
                        End If
                        ' --Доступные операции
                        If mFolderState <> "4" Then
                            .AddContextFunction("ContextFunctions", "CreateNewFAREC", Resources_Accountant.FARECOp, AddressOf CreateNewFAREC, "", "", False, True)
                            .AddContextFunction("ContextFunctions", "CreateNewFARVL", Resources_Accountant.FARVLOp, AddressOf CreateNewFARVL, "", "", False, True)
                            .AddContextFunction("ContextFunctions", "CreateNewFAPRT", Resources_Accountant.FAPRTOp, AddressOf CreateNewFAPRT, "", "", False, True)
                            .AddContextFunction("ContextFunctions", "CreateNewFASTR", Resources_Accountant.FASTROp, AddressOf CreateNewFASTR, "", "", False, True)
                            .AddContextFunction("ContextFunctions", "CreateNewFAOFF", Resources_Accountant.FAOFFOp, AddressOf CreateNewFAOFF, "", "", False, True)
                        End If 'If mFolderState <> "4" Then
                    End If ' mAddAccess

                    ' Получение списка  "Все ОС" ( у лица, ответственного за ОС есть роль "Аккаунтинг ОС - Отчеты - Журналы - Журналы учета ОС - Все ОС - Работа с ОС пользователя - Просмотр объектов по документам" 
                    If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.FixedAssetsSS, NavigationBarCommands.FADocumentsJournal, True) Then
                        .AddContextSeparator("ContextFunctions")
                        .AddContextFunction("ContextFunctions", "ShowFADocumentsJournal", Resources_Accountant.FADocumentsJournal, AddressOf myFuncShowFADocumentsJournal, "", "", False, True)
                    End If

                End If
            End With ' .CurrentViewPanel
        End Sub ' InitContextFunctions

        ''' <summary>
        ''' Opens the fixed-asset documents journal filtered to the focused row's inventory number
        ''' code. The journal's AllowOperation comes from the same navigation command, checked with
        ''' False as the last argument.
        ''' </summary>
        Private Sub myFuncShowFADocumentsJournal()
            If CurrentViewPanel IsNot Nothing Then
                Dim fa = DirectCast(CurrentViewPanel.FocusedRow(), FACardFoldersRow)
                If fa IsNot Nothing Then
                    Dim dvp As New DocumentsJournalDataView("FADOCUMENT", "", BusinessObjects.Common.CommonConst.TaxInvoiceTypes.ReturnBase, False) With {.AllowOperation = BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.FixedAssetsSS, NavigationBarCommands.FADocumentsJournal, False)}
                    dvp.InvNumCode = fa.InvNumCode
                    dvp.Show(True, True)
                End If ' .FocusedRow() Is Nothing
            End If ' .CurrentViewPanel Is Nothing
        End Sub ' myFuncShowFADocumentsJournal

        ''' <summary>
        ''' Создание доку-та FAPUR
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub CreateNewFAPUR_PPP()
            ' The document created depends on mFolderState, as described in Add.
            Add()
        End Sub 'CreateNewFAPUR_PPP

        ''' <summary>
        ''' Создание доку-та FAPIO
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub CreateNewFAPIO()
            ' CreateNewFAPIO, CreateNewFAMOVE, CreateNewFARIO, CreateNewFATMP and CreateNewFAOFF
            ' differ only in the document type passed to CreateNewFAMoveInner.
            CreateNewFAMoveInner(DocumentType.FAPIO_PuttingIntoOperationDoc)
        End Sub 'CreateNewFAPIO

        ''' <summary>
        ''' Создание доку-та Внутреннего перемещения
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub CreateNewFAMOVE()
            CreateNewFAMoveInner(DocumentType.FAMOV_MovementDoc)
        End Sub 'CreateNewFAMOVE

        ''' <summary>
        ''' Создание доку-та Возврата в эксплуатацию
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub CreateNewFARIO()
            CreateNewFAMoveInner(DocumentType.FARIO_ReturnInOperationDoc)
        End Sub ' CreateNewFARIO

        ''' <summary>
        ''' Создание доку-та Временного выбытия
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub CreateNewFATMP()
            CreateNewFAMoveInner(DocumentType.FATMP_TemporaryDemountingDoc)
        End Sub 'CreateNewFATMP

        ''' <summary>
        ''' Создание доку-та Списания
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub CreateNewFAOFF()
            CreateNewFAMoveInner(DocumentType.FAOFF_WriteOffDoc)
        End Sub 'CreateNewFAOFF

        ''' <summary>
        ''' Создание доку-та Начисления амортизации
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub CreateNewFAAMT()
            ' Builds one amortisation document for all selected rows, or the focused row.
            ' GetInvNumsRowsList throws when there are none.
            Dim invNumsRowsList = GetInvNumsRowsList()
            Dim mFAAmortSpecificationRowsList As New List(Of FAAMT_Amortisation.FAAmortSpecificationRow)
            Dim mFARow As FAAMT_Amortisation.FAAmortSpecificationRow
            Dim mLastState As FAInvNumState
            ' The document date starts at the current date and is raised to the latest AMTLastDate
            ' among the included assets. For example, with current date D and last dates D-5 and
            ' D+3, the document is dated D+3.
            Dim mAMTLastDate As Date = Settings.HostingEnvironment.CurrentDate
            Dim mFAAMT_Amortisation = New FAAMT_Amortisation(BOS)
            For Each mInvNumRow In invNumsRowsList
                ' One last-state query is made per selected asset.
                mLastState = BOS.CS.GetFAInvNumLastState(mInvNumRow.InvNumID)
                ' Assets in state "4" are skipped without a message. If every selected asset is in
                ' state "4", the window opens with an empty list dated the current date.
                If mLastState.State <> "4" Then
                    mFARow = New FAAMT_Amortisation.FAAmortSpecificationRow(mFAAMT_Amortisation)
                    mFARow.InvNumID = mLastState.InvNumID
                    mFARow.InvNumCode = mLastState.InvNumCode
                    mFARow.InvNumCaption = mLastState.InvNumCaption
                    mFARow.ExpSyntAccount = mLastState.ExpSyntAccount
                    mFAAmortSpecificationRowsList.Add(mFARow)

                    If mAMTLastDate < mLastState.AMTLastDate Then
                        mAMTLastDate = mLastState.AMTLastDate
                    End If
                End If
            Next 'For Each mInvNumRow In invNumsRowsList
            mFAAMT_Amortisation.DocDate = mAMTLastDate
            mFAAMT_Amortisation.FAAmortList = mFAAmortSpecificationRowsList
            Dim FAAmortDocumentWindow As New FAAMT_AmortisationDocumentWindow()
            FAAmortDocumentWindow.FAAMT_AmortisationDoc = mFAAMT_Amortisation
            ' The amortisation window always opens in the FolderPIO folder, whatever this view's
            ' folder is.
            FAAmortDocumentWindow.Folder = FAAMT_AmortisationDocumentWindow.CardFolder.FolderPIO
            If CurrentViewPanel IsNot Nothing Then FAAmortDocumentWindow.dvpID = CurrentViewPanel.Id
            FAAmortDocumentWindow.Show(False)
        End Sub 'CreateNewFAAMT

        ''' <summary>
        ''' Создание доку-та Перемещения
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub CreateNewFAMoveInner(ByVal mDoctype As DocumentType)
            ' Holds the responsible employee ID of the first selected asset not in state "4";
            ' every later row must have the same one.
            Dim EmplID As Integer
            Dim invNumsRowsList = GetInvNumsRowsList()
            Dim mFAMoveSpecificationRowsList As New List(Of FAMOV_Movement.FAMoveSpecificationRow)
            Dim mFARow As FAMOV_Movement.FAMoveSpecificationRow
            Dim departmentOut = ""
            Dim employeeOutCode = ""
            Dim mAMTLastDate As Date = Settings.HostingEnvironment.CurrentDate
            ' The state every row must have for the chosen document type: "1" for PIO, "3" for RIO
            ' and "2" for TMP. MOVE and OFF leave it empty, which turns the state check off.
            Dim mLastState As String = ""
            Dim mUseTaxIsDepreciate As Boolean = True
            Dim mFirstRow As Boolean = True
            ' This instance is only the owner passed to the specification rows built in the loop.
            ' It is replaced after the loop by an instance of the concrete document type.
            Dim mFAMOV_Movement = New FAMOV_Movement(BOS)
            Select Case mDoctype
                Case DocumentType.FAPIO_PuttingIntoOperationDoc 'Ввода в эксплуатацию (в состояние 1)
                    mLastState = "1"
                Case DocumentType.FARIO_ReturnInOperationDoc 'Перемещение по объектам в эксплуатации (из состояния 3)
                    mLastState = "3"
                Case DocumentType.FATMP_TemporaryDemountingDoc 'временно выбывших (из состояния 2)
                    mLastState = "2"
                    mUseTaxIsDepreciate = False
            End Select
            Dim mInvNumRow As FACardFoldersRow

            For Each mInvNumRow In invNumsRowsList
                Dim mInvNumState As FAInvNumState
                mInvNumState = BOS.CS.GetFAInvNumLastState(mInvNumRow.InvNumID)
                ' Assets in state "4" that come before the first one in another state are skipped,
                ' because mFirstRow stays True and the block at 607 does not run for them. The
                ' reference asset itself falls through into that block once mFirstRow turns False,
                ' so it is checked and added like the rest.
                If mFirstRow AndAlso mInvNumState.State <> "4" Then
                    departmentOut = mInvNumState.Department
                    EmplID = mInvNumState.EmplIDResp
                    Dim mEmp As QuataVik.Accountant.BusinessObjects.Directories.EmployeesCacheRow = BOS.Cache.Employees.GetEmployeeByID(EmplID, True)
                    If mEmp Is Nothing Then
                        ' An unknown responsible employee ID stops the whole document creation
                        ' with an exception.
                        Throw New ASException(String.Format(Resources_Accountant.EmployeeIDNotExist, EmplID))
                    Else
                        employeeOutCode = mEmp.EmployeeCode
                    End If
                    mFirstRow = False
                End If
                If Not mFirstRow Then
                    ' This check runs before the state "4" skip below. For PIO, RIO or TMP, a
                    ' later asset in state "4" therefore throws FAIsOFF instead of being skipped,
                    ' while for MOVE or OFF it is skipped. States outside "1" to "4" reach the
                    ' generic FAInvNonCorrectState message.
                    If Not String.IsNullOrWhiteSpace(mLastState) AndAlso mLastState <> mInvNumState.State Then
                        Select Case mInvNumState.State
                            Case "1"
                                Throw New ASException(String.Format(Resources_Accountant.FAIsPur, mInvNumState.InvNumCode))
                            Case "2"
                                Throw New ASException(String.Format(Resources_Accountant.FAIsPIO, mInvNumState.InvNumCode))
                            Case "3"
                                Throw New ASException(String.Format(Resources_Accountant.FAIsTmp, mInvNumState.InvNumCode))
                            Case "4"
                                Throw New ASException(String.Format(Resources_Accountant.FAIsOFF, mInvNumState.InvNumCode))
                        End Select
                        Throw New ASException(String.Format(Resources_Accountant.FAInvNonCorrectState, mInvNumState.InvNumCode))
                    End If 'If mLastState <> "" Then

                    If mInvNumState.State <> "4" Then
                        ' Every included asset must share the reference department and responsible
                        ' employee; the message appends both values after the resource text.
                        If mInvNumState.Department <> departmentOut Then
                            Throw New ASException(String.Format(Resources_Accountant.FAOpDepartMatch & ", " & departmentOut & ", " & mInvNumState.Department))
                        End If
                        If mInvNumState.EmplIDResp <> EmplID Then
                            Dim mEmp As QuataVik.Accountant.BusinessObjects.Directories.EmployeesCacheRow = BOS.Cache.Employees.GetEmployeeByID(mInvNumState.EmplIDResp, True)
                            ' The other asset's employee code is shown as empty when it is not in
                            ' the cache.
                            Throw New ASException(String.Format(Resources_Accountant.FAOpEmloyeeMatch & ", " & employeeOutCode & ", " & If(mEmp Is Nothing, "", mEmp.EmployeeCode)))
                        End If
                        mFARow = New FAMOV_Movement.FAMoveSpecificationRow(mFAMOV_Movement)
                        With mFARow
                            .InvNumID = mInvNumState.InvNumID
                            .InvNumCode = mInvNumState.InvNumCode
                            .InvNumCaption = mInvNumState.InvNumCaption
                            .BalSyntAccount = mInvNumState.BalSyntAccount
                            .DepSyntAccount = mInvNumState.DepSyntAccount
                            .ExpSyntAccount = mInvNumState.ExpSyntAccount
                            ' The depreciation flags are set only for PIO, RIO and TMP, not for
                            ' OFF or MOVE. PIO and RIO get both flags True; TMP gets
                            ' FinIsDepreciate True and TaxIsDepreciate False, through
                            ' mUseTaxIsDepreciate.
                            If Not CShort(mDoctype).Inlist(DocumentType.FAOFF_WriteOffDoc, DocumentType.FAMOV_MovementDoc) Then
                                .FinIsDepreciate = True
                                .TaxIsDepreciate = mUseTaxIsDepreciate
                            End If
                        End With 'With mFARow
                        mFAMoveSpecificationRowsList.Add(mFARow)
                        ' Same rule as in CreateNewFAAMT: the date becomes the latest of the
                        ' current date and the assets' AMTLastDate values.
                        If mAMTLastDate < mInvNumState.AMTLastDate Then
                            mAMTLastDate = mInvNumState.AMTLastDate
                        End If
                    End If ' mInvNumState.State <> "4"
                End If ' If Not mFirstRow Then
            Next 'For Each mInvNumRow In invNumsRowsList

            ' Case Else creates a FAOFF_WriteOff, so any type not listed here becomes a write-off
            ' document.
            Select Case mDoctype
                Case DocumentType.FAPIO_PuttingIntoOperationDoc 'Ввода в эксплуатацию
                    mFAMOV_Movement = New FAPIO_PuttingIntoOperation(BOS)
                Case DocumentType.FAMOV_MovementDoc 'Перемещения внутри ПФ
                    mFAMOV_Movement = New FAMOV_Movement(BOS)
                Case DocumentType.FARIO_ReturnInOperationDoc ' From ТТ to ТТ No Operation
                    mFAMOV_Movement = New FARIO_ReturnInOperation(BOS)

                Case DocumentType.FATMP_TemporaryDemountingDoc 'временно выбывших
                    mFAMOV_Movement = New FATMP_TemporaryDemounting(BOS)
                Case Else
                    mFAMOV_Movement = New FAOFF_WriteOff(BOS)
            End Select
            mFAMOV_Movement.DocDate = mAMTLastDate
            mFAMOV_Movement.DepartmentOut = departmentOut
            mFAMOV_Movement.ResponsePersonOutCode = employeeOutCode
            mFAMOV_Movement.FAMoveList = mFAMoveSpecificationRowsList
            Dim FAMoveDocumentWindow As New FAMOV_MovementDocumentWindow()
            FAMoveDocumentWindow.FAMOV_MovementDoc = mFAMOV_Movement
            ' The move window always opens in the FolderPIO folder.
            FAMoveDocumentWindow.Folder = FAMOV_MovementDocumentWindow.CardFolder.FolderPIO
            If CurrentViewPanel IsNot Nothing Then FAMoveDocumentWindow.dvpID = CurrentViewPanel.Id
            FAMoveDocumentWindow.Show(False)
        End Sub 'CreateNewFAMoveInner

        ''' <summary>
        ''' Создание доку-та Реконструкции
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub CreateNewFAREC()
            CreateNewFAREC_RVL_PRTInner(DocumentType.FAREC_ReconstructionDoc)
        End Sub 'CreateNewFAREC

        ''' <summary>
        ''' Создание доку-та Переоценки
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub CreateNewFARVL()
            CreateNewFAREC_RVL_PRTInner(DocumentType.FARVL_RevaluationDoc)
        End Sub 'CreateNewFARVL

        ''' <summary>
        ''' Создание доку-та ЧИЛКВ
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub CreateNewFAPRT()
            CreateNewFAREC_RVL_PRTInner(DocumentType.FAPRT_PartialLiquidationDoc)
        End Sub ' CreateNewFAPRT

        ''' <summary>
        ''' Создание доку-та Реконструкции
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub CreateNewFAREC_RVL_PRTInner(ByVal mDoctype As DocumentType)
            ' mOpName is used only to name the operation in the one-row error message.
            Dim mOpName = ""
            Dim mREC_RVL_PRTDoc As FAREC_RVL_PRTInner = Nothing
            Select Case mDoctype
                Case DocumentType.FAREC_ReconstructionDoc
                    mREC_RVL_PRTDoc = New FAREC_Reconstruction(BOS)
                    mOpName = Resources_Accountant.FARECOp
                Case DocumentType.FARVL_RevaluationDoc
                    mREC_RVL_PRTDoc = New FARVL_Revaluation(BOS)
                    mOpName = Resources_Accountant.FARVLOp
                Case DocumentType.FAPRT_PartialLiquidationDoc
                    mREC_RVL_PRTDoc = New FAPRT_PartialLiquidation(BOS)
                    mOpName = Resources_Accountant.FAPRTOp
            End Select
            ' Exactly one asset is required. With no multi-selection the focused row is used, and
            ' with exactly one selected row that row is used. With two or more selected rows
            ' mOneRow stays Nothing and the method throws FAOpIsForOneRow.
            Dim mOneRow As FACardFoldersRow = Nothing
            If CurrentViewPanel IsNot Nothing Then
                If Not CurrentViewPanel.GetSelectedAny Then
                    mOneRow = CurrentViewPanel.FocusedRow()
                ElseIf CurrentViewPanel.GetSelectedCount = 1 Then
                    mOneRow = CurrentViewPanel.GetSelectedRows(Of FACardFoldersRow)()(0)
                End If 'If .GetSelectedAny()
            End If ' .CurrentViewPanel Is Nothing
            If mOneRow Is Nothing Then
                Throw New ASException(String.Format(Resources_Accountant.FAOpIsForOneRow, mOpName))
            End If 'mOneRow Is Nothing

            With mREC_RVL_PRTDoc
                Dim mDocDate = Settings.HostingEnvironment.CurrentDate
                Dim mLastState = BOS.CS.GetFAInvNumLastState(mOneRow.InvNumID)

                ' A written-off asset cannot be reconstructed, revalued or partly liquidated.
                If mLastState.State = "4" Then
                    Throw New ASException(String.Format(Resources_Accountant.FAInvNumAlreadyIsOFF, mLastState.InvNumCode))
                End If ' If mLastState.State = "4" Then

                ' Old values come from the asset's remaining useful life, balance and depreciation
                ' in its last state. The New values start equal to them, so the user edits only
                ' what the operation changes.
                .InvNumID = mLastState.InvNumID
                .InvNumCode = mLastState.InvNumCode
                .OldFinUslLife = mLastState.FinUslLifeRem
                .OldFinBalSum = mLastState.FinBalRem
                .OldFinDepSum = mLastState.FinFullDepRem ' не считаем, что остаток всегда равен нулю
                .NewFinUslLife = .OldFinUslLife
                .NewFinBalSum = .OldFinBalSum
                .NewFinDepSum = .OldFinDepSum
                .OldTaxUslLife = mLastState.TaxUslLifeRem
                .OldTaxBalSum = mLastState.TaxBalRem
                .OldTaxDepSum = mLastState.TaxFullDepRem ' не считаем, что остаток всегда равен нулю
                .NewTaxUslLife = .OldTaxUslLife
                .NewTaxBalSum = .OldTaxBalSum
                .NewTaxDepSum = .OldTaxDepSum

                ' проверки на пересечение принимаем равными последнего в текущем состоянии начисления амортизации
                If mDocDate < mLastState.AMTLastDate Then
                    ' For example, with current date D and last amortisation at D+2, the document
                    ' is dated D+2.
                    mDocDate = mLastState.AMTLastDate
                End If

                .DocDate = mDocDate
                .Department = mLastState.Department

                ' Unlike CreateNewFAMoveInner, an employee missing from the cache gives an empty
                ' code instead of an exception.
                Dim mResponsePerson As BusinessObjects.Directories.EmployeesCacheRow = BOS.Cache.Employees.GetEmployeeByID(mLastState.EmplIDResp, True)
                .ResponsePersonCode = If(mResponsePerson Is Nothing, "", mResponsePerson.EmployeeCode)
            End With

            Dim ReconstructionDocumentWindow As New FAREC_RVL_PRTDocumentWindow()
            ReconstructionDocumentWindow.REC_RVL_PRTDoc = mREC_RVL_PRTDoc
            ' This window also always opens in the FolderPIO folder.
            ReconstructionDocumentWindow.Folder = FAREC_RVL_PRTDocumentWindow.CardFolder.FolderPIO
            If CurrentViewPanel IsNot Nothing Then ReconstructionDocumentWindow.dvpID = CurrentViewPanel.Id
            ReconstructionDocumentWindow.Show(False)
        End Sub ' CreateNewFAREC_RVL_PRTInner

        ''' <summary>
        ''' Builds a start-date document for the selected or focused assets. It copies each asset's
        ''' remaining useful life, liquidation remainder and depreciation flags, skips state "4",
        ''' and dates the document like CreateNewFAAMT.
        ''' </summary>
        Private Sub CreateNewFASTR()
            Dim invNumsRowsList = GetInvNumsRowsList()
            Dim mSTRSpecificationRowsList As New List(Of FASTR_StartDate.FASTRSpecificationRow)
            Dim mFAStateRow As FAInvNumState
            Dim mFASTR_Row As FASTR_StartDate.FASTRSpecificationRow
            Dim mDocDate As Date = Settings.HostingEnvironment.CurrentDate
            Dim mFAStartDate = New FASTR_StartDate(BOS)
            For Each mInvNumRow In invNumsRowsList
                mFAStateRow = BOS.CS.GetFAInvNumLastState(mInvNumRow.InvNumID)
                If mFAStateRow.State <> "4" Then
                    mFASTR_Row = New FASTR_StartDate.FASTRSpecificationRow(mFAStartDate)
                    mFASTR_Row.InvNumID = mFAStateRow.InvNumID
                    mFASTR_Row.InvNumCode = mFAStateRow.InvNumCode
                    mFASTR_Row.InvNumCaption = mFAStateRow.InvNumCaption
                    ' суммы времени работы
                    mFASTR_Row.FinUslLife = mFAStateRow.FinUslLifeRem
                    ' The liquidation sums come from the remainders in the asset's last state, not
                    ' from its original values.
                    mFASTR_Row.FinLiqSum = mFAStateRow.FinLiqRem
                    mFASTR_Row.FinIsDepreciate = mFAStateRow.FinIsDepreciate
                    mFASTR_Row.TaxUslLife = mFAStateRow.TaxUslLifeRem
                    mFASTR_Row.TaxLiqSum = mFAStateRow.TaxLiqRem
                    mFASTR_Row.TaxIsDepreciate = mFAStateRow.TaxIsDepreciate
                    mSTRSpecificationRowsList.Add(mFASTR_Row)

                    If mDocDate < mFAStateRow.AMTLastDate Then
                        mDocDate = mFAStateRow.AMTLastDate
                    End If
                End If
            Next 'For Each mInvNumRow In invNumsRowsList
            mFAStartDate.DocDate = mDocDate
            mFAStartDate.FASTRList = mSTRSpecificationRowsList
            Dim FASTR_SDDocumentWindow As New FASTR_StartDateDocumentWindow()
            FASTR_SDDocumentWindow.FASTR_StartDateDoc = mFAStartDate
            FASTR_SDDocumentWindow.Folder = FASTR_StartDateDocumentWindow.CardFolder.FolderPIO
            If CurrentViewPanel IsNot Nothing Then FASTR_SDDocumentWindow.dvpID = CurrentViewPanel.Id
            FASTR_SDDocumentWindow.Show(False)
        End Sub 'CreateNewFASTR

        ''' <summary>
        ''' Multi-selection takes priority over focus: with any selection the selected rows are
        ''' returned, otherwise the focused row. An empty result throws WgNoInform, so callers never
        ''' receive an empty list.
        ''' </summary>
        Private Function GetInvNumsRowsList() As List(Of FACardFoldersRow)
            Dim invNumsRowsList = New List(Of FACardFoldersRow)
            If CurrentViewPanel IsNot Nothing Then
                If CurrentViewPanel.GetSelectedAny Then 'Если установлена мультиселекция
                    ' Replaces the empty list with the panel's list of selected rows.
                    invNumsRowsList = CurrentViewPanel.GetSelectedRows(Of FACardFoldersRow)
                Else
                    Dim InvNumRow = DirectCast(CurrentViewPanel.FocusedRow(), FACardFoldersRow)
                    If InvNumRow IsNot Nothing Then
                        invNumsRowsList.Add(InvNumRow)
                    End If
                End If 'If .GetSelectedAny()
            End If ' .CurrentViewPanel Is Nothing
            If invNumsRowsList.Count = 0 Then
                Throw New ASException(Resources_Accountant.WgNoInform)
            End If
            Return invNumsRowsList
        End Function 'GetInvNumsRowsList

    End Class 'FACardFoldersDataView

End Namespace ' QuataVik.Accountant.WPFClient.Reports
