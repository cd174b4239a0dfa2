' Lists opening balances per account and currency, optionally broken down by partner and by up to
' two analytic groups, and lets the user add, edit, view, delete and export them. The constructor
' fixes the mode flags, masks the analytic flags by the configured analytics count, creates the
' data provider and builds the grid columns; Name, Caption and HelpID are all derived from those
' same flags. The nested InitialRemsEditDialog copies the view's flags, fills its controls in
' Invoke, recomputes national-currency amounts and editor read-only states in its change handlers,
' and saves in WindowValidation. Delete and save both write inside BeginTrans/CommitTrans and then
' refresh the grid row through a composite key of account, partner, currency and both analytic
' codes. The context menu opens a second instance of this view, scoped to the dimensions that the
' focused row's account requires.
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.Directories
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Accountant.WPFClient.Directories

Namespace Reports

    ''' <summary>
    ''' Справочник начальных остатков по счетам и субсчетам, используемый: с последующим обновлением и перед началом ведения учета
    ''' Компонент предназначен для начальных остатков субсчетами или счетами
    ''' </summary>
    Public Class AccountsInitialRemsDataView
        Inherits DataView(Of AccountsInitialRemsRow, BusinessObjectsServer)


#Region "Описание режимов работы справочника"

        ''' <summary>
        ''' Mode flags, set once in the constructor and copied field by field into the edit dialog.
        ''' The two analytic flags are True only when the caller asked for them and the matching
        ''' analytic group is enabled by the parameters.
        ''' </summary>
        Private mByPartnerRem As Boolean
        Private mByAnalytic1Rem As Boolean
        Private mByAnalytic2Rem As Boolean
        ''' <summary>
        ''' An empty or whitespace account means any account. A non-blank value sets
        ''' bForSpecifiedSyntheticAcc, which locks the account picker in the dialog and adds the
        ''' account to the caption.
        ''' </summary>
        Private mSyntheticAcc As String
        ''' <summary>
        ''' A value of 0 means all partners. A nonzero ID clears bShowPartColumn, which hides the
        ''' partner columns, adds the partner to the caption and locks the partner picker in the
        ''' dialog.
        ''' </summary>
        Private mPartnerID As Integer

        Private bForSpecifiedSyntheticAcc As Boolean ' Переменная устанавливается в случае если указывается определенный субсчет, для которого будут вводится начальные остатки
        Private bShowPartColumn As Boolean ' Переменная отвечает за отображение колонки "Партнер"
        ''' <summary>
        ''' Derived from AnalyticsCount in the constructor: a count of 0 enables neither group, 1
        ''' enables only group 1, and 2 enables both.
        ''' </summary>
        Private bAnalytic1Enabled As Boolean
        Private bAnalytic2Enabled As Boolean

#End Region

#Region "Строка заголовка по режимам"

        ''' <summary>
        ''' Chooses the caption resource from the flags. For example, partner mode with PartnerID 5
        ''' gives bShowPartColumn False and therefore PartInitialRems. Analytic group 2 mode without
        ''' group 1 and without partners takes the first branch and returns InitialRems.
        ''' </summary>
        Private ReadOnly Property InnerCaption As String
            Get
                ' The analytic-1 flag is tested first. Partner mode only changes the caption when
                ' analytic group 1 mode is off; otherwise partner or analytic-2 mode gives the
                ' combined analytics caption.
                If Not mByAnalytic1Rem Then
                    ' режим не предусматривает выбор по аналитикам

                    If mByPartnerRem Then
                        ' режим выбора по партнерам - для вывода остатков по одному контрагенту или по всем

                        If bShowPartColumn Then
                            Return BusinessObjects.Resources.Resources.PartnerInitialRems
                        Else
                            Return BusinessObjects.Resources.Resources.PartInitialRems
                        End If
                    Else
                        ' режим выбора только по проводкам
                        Return BusinessObjects.Resources.Resources.InitialRems
                    End If
                Else
                    ' режим выбора по аналитикам

                    If mByPartnerRem OrElse mByAnalytic2Rem Then
                        ' режим выбора по партнерам, а также по аналитикам
                        Return BusinessObjects.Resources.Resources.AnalyticsInitialRems
                    Else
                        ' режим выбора для обычного (без партнера)
                        Return BusinessObjects.Resources.Resources.InitialRems
                    End If
                End If
            End Get
        End Property

#End Region

#Region "Конструктор"

        ''' <summary>
        ''' Параметры в конструкторы передаются при создание контролов в "DataView-ях" (в списках), в диалоговых в окнах параметры имеют значение по умолчанию
        ''' </summary>
        ''' <param name="ByPartnerRem">Если True, то отображаем остатки по партнерам давая возможность добавлят/изменять начальные остатки партнерам</param>
        ''' <param name="ByAnalytic1Rem">Если True, то отображаем остатки по аналитической группе 1</param>
        ''' <param name="ByAnalytic2Rem">Если True, то отображаем остатки по аналитической группе 2</param>
        ''' <param name="SyntheticAcc">Синтетический счет, для которого осуществляются работы со справочником начальных остатков</param>
        ''' <param name="PartnerID">Код партнера/контрагента, по которому будет фильтроваться начальные обороты (для расчета взаимных расчетов)</param>
        Public Sub New(Optional ByVal ByPartnerRem As Boolean = False, Optional ByVal ByAnalytic1Rem As Boolean = False, Optional ByVal ByAnalytic2Rem As Boolean = False, Optional ByVal SyntheticAcc As String = "", Optional ByVal PartnerID As Integer = 0)
            ' BOS is used right after this call, so the base construction must come first.
            MyBase.New()

            ' The enabled flags are read before the requested flags are masked. With
            ' AnalyticsCount 1, a request for ByAnalytic2Rem becomes False, and no analytic-2
            ' column is added.
            bAnalytic1Enabled = (BOS.Params().AnalyticsCount <> 0)
            bAnalytic2Enabled = (BOS.Params().AnalyticsCount = 2)

            mByPartnerRem = ByPartnerRem
            ' The masked values, not the raw arguments, drive the provider, the columns, the
            ' caption and the dialog.
            mByAnalytic1Rem = ByAnalytic1Rem AndAlso bAnalytic1Enabled
            mByAnalytic2Rem = ByAnalytic2Rem AndAlso bAnalytic2Enabled
            mSyntheticAcc = SyntheticAcc
            mPartnerID = PartnerID

            ' An account made only of whitespace counts as no account, so the caption gets no
            ' parenthesised suffix and the dialog leaves the account picker editable.
            bForSpecifiedSyntheticAcc = Not String.IsNullOrWhiteSpace(mSyntheticAcc)

            ' True exactly when no single partner was given. The value is stored so that Caption,
            ' BeforeLoadData and the dialog all agree on it.
            bShowPartColumn = mPartnerID = 0

            ' The provider gets the same masked flags, account and partner that the columns use,
            ' so the row fields match the columns built below.
            DataProvider = BOS.Data.GetAccountsInitialRemsDataProvider(mByPartnerRem, mByAnalytic1Rem, mByAnalytic2Rem, mSyntheticAcc, mPartnerID)

            ' Column order: account, name and currency first, then the dimension columns for the
            ' active mode, then the four amount columns. The amount columns always come last,
            ' whatever the mode.
            With Columns
                .Add("SyntAcc", Core.Resources.Account)
                .Add("AccCaption", Core.Resources.Name)
                .Add("CurrCode", Core.Resources.CurrShort)

                ' In plain mode (no partner and no analytic breakdown) each row shows its Ident
                ' field under the partner caption instead of separate partner columns.
                If Not mByPartnerRem AndAlso Not mByAnalytic1Rem AndAlso Not mByAnalytic2Rem Then
                    .Add("Ident", Core.Resources.Partner)
                End If

                ' Partner code, name and group appear only when listing all partners in partner
                ' mode. For a single partner they would repeat the value already shown in the
                ' caption. The tax code column also depends on a global parameter.
                If mByPartnerRem AndAlso bShowPartColumn Then
                    .Add("PartCode", Core.Resources.Partner)
                    .Add("PartCaption", Core.Resources.Name)
                    If BOS.Params().ShowPartnerTaxCode Then
                        .Add("PartTaxCode", Core.Resources.OptionsTaxCode)
                    End If
                    .Add("PartGroup", Core.Resources.Group)
                End If

                ' When a group is enabled, plain mode shows the row's single Analytic1 or
                ' Analytic2 field. A breakdown mode shows the code and name columns only if that
                ' group's own mode flag is set. For example, partner-only mode with AnalyticsCount
                ' 2 adds no analytic columns.
                If bAnalytic1Enabled Then
                    If Not mByPartnerRem AndAlso Not mByAnalytic1Rem AndAlso Not mByAnalytic2Rem Then
                        .Add("Analytic1", BusinessObjects.Resources.Resources.AnalyticGroup1Short)
                    Else
                        If mByAnalytic1Rem Then
                            .Add("Analytic1Code", BusinessObjects.Resources.Resources.AnalyticGroup1Short)
                            .Add("Analytic1Caption", Core.Resources.Name)
                        End If
                    End If

                    If bAnalytic2Enabled Then
                        If Not mByPartnerRem AndAlso Not mByAnalytic1Rem AndAlso Not mByAnalytic2Rem Then
                            .Add("Analytic2", BusinessObjects.Resources.Resources.AnalyticGroup2Short)
                        Else
                            If mByAnalytic2Rem Then
                                .Add("Analytic2Code", BusinessObjects.Resources.Resources.AnalyticGroup2Short)
                                .Add("Analytic2Caption", Core.Resources.Name)
                            End If
                        End If
                    End If
                End If

                ' Currency and national-currency amounts for each side, each totalled in the grid
                ' footer.
                .Add("InitCurrRemDb", BusinessObjects.Resources.Resources.InitRemDb).FooterSum = True
                .Add("InitCurrRemCr", BusinessObjects.Resources.Resources.InitRemCr).FooterSum = True
                .Add("InitNCCRemDb", BusinessObjects.Resources.Resources.InitRemDbNC).FooterSum = True
                .Add("InitNCCRemCr", BusinessObjects.Resources.Resources.InitRemCrNC).FooterSum = True
            End With

        End Sub

#End Region

#Region "Реализация абстрактных и переопределяемых членов"

#Region "Шаблоны 'DataViews'"

        ''' <summary>
        ''' Only partner mode changes the name; the analytic-only modes share the non-partner name.
        ''' </summary>
        Public Overrides ReadOnly Property Name As String
            Get
                If Not mByPartnerRem Then
                    Return "InitalRems"
                Else
                    Return "PartInitalRems"
                End If
            End Get
        End Property

        ''' <summary>
        ''' Builds InnerCaption, then adds ", code - name" when one partner is fixed and that
        ''' partner is found in the cache, then the trimmed account in parentheses. For example,
        ''' partner P01 named Alpha with account 401 gives "&lt;caption&gt;, P01 - Alpha (401)". An
        ''' unknown partner ID adds nothing.
        ''' </summary>
        Public Overrides Function Caption() As String
            Dim res As String = ""
            res = InnerCaption
            If Not bShowPartColumn Then
                Dim part = BOS.Cache.Partners.GetPartnerByID(mPartnerID, True)
                If part IsNot Nothing Then
                    res &= ", " & part.PartCode & " - " & part.Caption
                End If
            End If
            Return res & If(bForSpecifiedSyntheticAcc, " (" & mSyntheticAcc.Trim & ")", "")
        End Function

        ''' <summary>
        ''' The dialog copies this value as its own help ID, so the view and its dialog always open
        ''' the same topic.
        ''' </summary>
        Public Overrides ReadOnly Property HelpID As String
            Get
                If mByPartnerRem Then
                    Return "Accounting_Reports_PartnerOpeningBalances"
                Else
                    Return "Accounting_Reports_OpeningBalances"
                End If
            End Get
        End Property

#End Region

#Region "Провайдер-источник данных"

        ''' <summary>
        ''' Typed access to the provider created in the constructor. Delete, ValidateDelete and the
        ''' dialog's Add all go through it.
        ''' </summary>
        Public ReadOnly Property InnerDataProvider As AccountsInitialRemsDataProvider
            Get
                Return DirectCast(DataProvider, AccountsInitialRemsDataProvider)
            End Get
        End Property

#End Region

#Region "Режимы - доступность операций"

        ''' <summary>
        ''' Add, edit, delete and export all follow AllowOperation, while view is always allowed.
        ''' The view opened from the context menu sets AllowOperation from the user's access rights.
        ''' </summary>
        Public Overrides ReadOnly Property AllowAdd As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        Public Overrides ReadOnly Property AllowView As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property AllowEdit As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        Public Overrides ReadOnly Property AllowDelete As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        Public Overrides ReadOnly Property AllowExport As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        ''' <summary>
        ''' Asks the base view to show the load indicator on every load.
        ''' </summary>
        Public Overrides ReadOnly Property LoadingIndication As LoadIndication
            Get
                Return LoadIndication.Allways
            End Get
        End Property

#End Region

#End Region

#Region "Реализация виртуальных членов"

        ''' <summary>
        ''' Переопределение сортировкии
        ''' </summary>
        Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
            ' A default sort is applied only while the panel has no sort of its own, so a sort the
            ' user chose is kept. Partner code leads when partner columns exist, then account,
            ' then currency.
            With dvp
                If Not .IsSorted Then
                    If mByPartnerRem AndAlso bShowPartColumn Then
                        .ColumnSortOrder("PartCode") = DevExpress.Data.ColumnSortOrder.Ascending
                    End If
                    .ColumnSortOrder("SyntAcc") = DevExpress.Data.ColumnSortOrder.Ascending
                    .ColumnSortOrder("CurrCode") = DevExpress.Data.ColumnSortOrder.Ascending
                End If
            End With
        End Sub

#End Region

#Region "Диалоги 'DataViews'"

        ''' <summary>
        ''' Add, Edit and View differ only in the dialog mode. Invoke builds the controls from the
        ''' focused row and shows the dialog.
        ''' </summary>
        Public Overrides Sub Add()
            Dim dialog As New InitialRemsEditDialog(DialogWindowMode.NewMode, Me)
            dialog.Invoke()
        End Sub

        Public Overrides Sub Edit()
            Dim dialog As New InitialRemsEditDialog(DialogWindowMode.EditMode, Me)
            dialog.Invoke()
        End Sub

        Public Overrides Sub View()
            Dim dialog As New InitialRemsEditDialog(DialogWindowMode.ViewMode, Me)
            dialog.Invoke()
        End Sub

        Public Overrides Sub Delete()
            ' With no panel or no focused row, nothing is deleted and no message is shown.
            If Main.CurrentViewPanel Is Nothing Then
                Return
            End If

            Dim row = DirectCast(Main.CurrentViewPanel.FocusedRow, AccountsInitialRemsRow)
            If row Is Nothing Then
                Return
            End If

            ' The key values are taken from the focused row before any checks. The analytic codes
            ' are trimmed, so the same trimmed values go to validation, deletion, the message and
            ' the refresh key.
            Dim accCode As String = row.SyntAcc
            Dim partID As Integer = row.PartID
            Dim analytic1Code As String = row.Analytic1Code.Trim
            Dim analytic2Code As String = row.Analytic2Code.Trim
            Dim currCode As String = row.CurrCode
            ' Can return Nothing, for example for a row without a partner; the message then simply
            ' has no partner part.
            Dim part = BOS.Cache.Partners.GetPartnerByID(partID, True)

            ' The account must still exist in the cache; otherwise deletion stops with
            ' AccNotExist.
            Dim acc = BOS.Cache.Accounts.GetAccountByCode(accCode, True)
            If acc Is Nothing Then
                Throw New ASException(String.Format(BusinessObjects.Resources.Resources.AccNotExist, accCode))
            End If
            ' Deletion is refused when the account needs a partner or analytic breakdown that this
            ' view does not show. For example, an account with Ident set, viewed in plain mode,
            ' raises ValidateAnalyticRemDel. Such rows can be handled from the scoped view opened
            ' through the context menu.
            If (acc.Ident AndAlso Not mByPartnerRem) OrElse (acc.Analytic1 AndAlso Not mByAnalytic1Rem) OrElse (acc.Analytic2 AndAlso Not mByAnalytic2Rem) Then
                Throw New ASException(String.Format(BusinessObjects.Resources.Resources.ValidateAnalyticRemDel, accCode))
            End If

            Dim msg As String = ""
            ' The provider returns a code that selects the confirmation text: 0 for a plain
            ' confirmation, 1 and 2 for the zero-balance and has-balance warnings. Any other code
            ' leaves msg empty.
            Dim ValidCode As Int16 = InnerDataProvider.ValidateDelete(accCode, partID, analytic1Code, analytic2Code, currCode)
            Select Case ValidCode
                Case 0 '	Удаление разрешено
                    msg = Core.Resources.ConfRecordDel
                Case 1 '	Нулевые остатки по счету
                    msg = BusinessObjects.Resources.Resources.ValidateAccHaveZRemains
                Case 2 '	По счету есть остатки
                    msg = BusinessObjects.Resources.Resources.ValidateAccHaveRemDel
            End Select

            ' Fills the message placeholder with a comma-joined description of the row. For
            ' example, partner P01, account 401, currency USD, analytic 1 A7 and no analytic 2
            ' gives "P01,401,USD,A7". Blank analytic codes and a missing partner are left out.
            msg = String.Format(msg, (If(part Is Nothing, "", part.PartCode.Trim & ",")) & accCode & "," & currCode & (If(String.IsNullOrWhiteSpace(analytic1Code), "", "," & analytic1Code) & (If(String.IsNullOrWhiteSpace(analytic2Code), "", "," & analytic2Code))))
            ' The default button is No, so the row is deleted only when the user explicitly
            ' chooses Yes.
            If MessageBox.Show(msg, CommonConst.ProgramName, System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question, System.Windows.MessageBoxResult.No) = System.Windows.MessageBoxResult.Yes Then
                ' The delete runs inside a transaction. The grid is refreshed only after the
                ' commit, so the panel reloads data that is already stored.
                BOS.BeginTrans()
                InnerDataProvider.Delete(accCode, partID, analytic1Code, analytic2Code, currCode)
                BOS.CommitTrans()

                ' The key must carry all five parts of the row identity, because rows with the
                ' same account and currency differ by partner and analytic codes.
                Dim key As New AccountsInitialRemsRow.AccountsInitialRemsRowKey()
                key.SyntAcc = accCode
                key.PartID = partID
                key.CurrCode = currCode
                key.Analytic1 = analytic1Code
                key.Analytic2 = analytic2Code

                ' Asks the current panel to update the row identified by the key built above.
                Main.CurrentViewPanel.Update(key, True)
            End If
        End Sub

#End Region

#Region "Контекстное меню 'DataViews'"

        ''' <summary>
        ''' Offers one extra command only when a row is focused, operations are allowed, and the row
        ''' needs a dimension this view does not break down.
        ''' </summary>
        Protected Overrides Sub InitContextFunctions()
            If Main.CurrentViewPanel Is Nothing Then
                Return
            End If

            With Main.CurrentViewPanel
                If IsNothing(.FocusedRow) Then
                    Return
                End If

                Dim r = DirectCast(.FocusedRow, AccountsInitialRemsRow)
                If r Is Nothing Then
                    Return
                End If

                If Not AllowOperation Then
                    Return
                End If

                ' For example, in plain mode a row with Ident True, or in partner mode a row with
                ' Analytic1 True, gets the command. A row whose dimensions all match the view's
                ' flags gets nothing.
                If (Not mByPartnerRem AndAlso r.Ident) OrElse (Not mByAnalytic1Rem AndAlso r.Analytic1) OrElse (Not mByAnalytic2Rem AndAlso r.Analytic2) Then
                    .AddContextFunction("ContextFunctions", "ShowInitRemIn", BusinessObjects.Resources.Resources.InitRemIn, _
                            New ButtonClickFunction(AddressOf myFuncShowInitRemIn), "", "", False, True)
                End If
            End With
        End Sub

        ''' <summary>
        ''' Opens a new instance of this view scoped to the focused row's account. The new view's
        ''' flags are taken from the account itself, so its columns and dialog cover exactly the
        ''' dimensions that account needs.
        ''' </summary>
        Private Sub myFuncShowInitRemIn()
            If Main.CurrentViewPanel Is Nothing Then
                Return
            End If

            Dim r = DirectCast(Main.CurrentViewPanel.FocusedRow, AccountsInitialRemsRow)
            If r Is Nothing Then
                Return
            End If

            Dim accCode As String = r.SyntAcc
            Dim acc = BOS.Cache.Accounts.GetAccountByCode(accCode, True)
            If acc Is Nothing Then
                Throw New ASException(String.Format(BusinessObjects.Resources.Resources.AccNotExist, accCode))
            End If

            ' Only leaf accounts hold balances in this view; for a parent account, an error is
            ' raised instead of opening a view.
            If Not acc.Leaf Then
                Throw New ASException(BusinessObjects.Resources.Resources.ValidateParentAcc)
            End If

            ' PartnerID 0 lists all partners of the account. The access check runs for this
            ' command and is stored as AllowOperation, which the new view's add, edit, delete and
            ' export permissions follow.
            Dim accph As New AccountsInitialRemsDataView(acc.Ident, acc.Analytic1, acc.Analytic2, acc.Acc, 0) With {
                .AllowOperation = BOS.UserAccess(SubSystemTypes.AccountantSS, NavigationBarCommands.AnalyticsInitialRems, False)
            }

            accph.Show(False, True)
        End Sub

#End Region

#Region "Диалог 'Начальные остатки'"

        ''' <summary>
        ''' Modal editor for one opening-balance record. It takes its mode flags from the owning
        ''' view and its defaults from the panel's focused row, and it writes through the owning
        ''' view's provider or through BOS.
        ''' </summary>
        Private Class InitialRemsEditDialog
            Inherits DialogWindow

            ''' <summary>
            ''' Copies of the owning view's state, taken in the constructor, so the dialog keeps the
            ''' flags it was opened with.
            ''' </summary>
            Private provider As AccountsInitialRemsDataProvider
            Private mByPartnerRem As Boolean
            Private mByAnalytic1Rem As Boolean
            Private mByAnalytic2Rem As Boolean
            Private mSyntheticAcc As String
            Private mPartnerID As Integer

            Private bForSpecifiedSyntheticAcc As Boolean ' Переменная устанавливается в случае если указывается определенный субсчет, для которого будут вводится начальные остатки
            Private bShowPartColumn As Boolean ' Переменная отвечает за отображение колонки "Партнер"

            ''' <summary>
            ''' The WithEvents controls have change handlers below; the analytic pickers and the
            ''' national-currency editors do not. As a result, a national-currency amount typed by
            ''' hand stays until the matching currency amount or the currency changes.
            ''' </summary>
            Private WithEvents DD_PartCode As DropDownControl
            Private DD_Analytic1Code As DropDownControl
            Private DD_Analytic2Code As DropDownControl
            Private WithEvents DD_SyntheticAcc As DropDownControl
            Private WithEvents DD_CurrCode As DropDownControl 'Элемент управления для выбора валюты субсчета
            Private WithEvents CE_InitCurrRemDb As PopupCalcEditExt 'Начальные остатки со счета, выраженный в валюто
            Private WithEvents CE_InitCurrRemCr As PopupCalcEditExt 'Начальные остатки по счету, выраженные в валюте
            Private CE_InitNCCRemDb As PopupCalcEditExt 'Начальные остатки по счету, выраженные в национальной валюте
            Private CE_InitNCCRemCr As PopupCalcEditExt
            ''' <summary>
            ''' True only while Invoke loads an existing record in Edit or View mode. Every change
            ''' handler returns at once while it is set, so loading account, currency and partner
            ''' does not zero or recompute the amounts being loaded. It is reset just before
            ''' ShowDialog.
            ''' </summary>
            Private IsNotNewModeAndFromLoaded As Boolean = False

            ''' <summary>
            ''' The nested class can read the owning view's private fields directly. These values
            ''' are copied here, before any control is created in Invoke.
            ''' </summary>
            Public Sub New(ByVal mode As DialogWindowMode, ByVal idv As AccountsInitialRemsDataView)
                MyBase.New(CType(Nothing, System.Windows.Window))
                Me.Mode = mode

                Dim idvt As AccountsInitialRemsDataView = idv
                HelpId = idvt.HelpID
                provider = idvt.InnerDataProvider

                mByPartnerRem = idvt.mByPartnerRem
                mByAnalytic1Rem = idvt.mByAnalytic1Rem
                mByAnalytic2Rem = idvt.mByAnalytic2Rem
                mSyntheticAcc = idvt.mSyntheticAcc
                mPartnerID = idvt.mPartnerID

                bForSpecifiedSyntheticAcc = idvt.bForSpecifiedSyntheticAcc
                bShowPartColumn = idvt.bShowPartColumn

                Caption = BusinessObjects.Resources.Resources.InitRemIn
            End Sub

            Friend Sub Invoke()

                ' The focused row supplies defaults in New mode and the record in Edit and View
                ' mode; it stays Nothing when there is no panel.
                Dim r As AccountsInitialRemsRow = Nothing
                If Not Main.CurrentViewPanel Is Nothing Then
                    r = DirectCast(Main.CurrentViewPanel.FocusedRow, AccountsInitialRemsRow)
                End If

                ' Lists leaf accounts only. Breakdown modes use the NotSyntAcc filter and plain
                ' mode uses SyntAcc. The same choice is repeated in DD_CurrCode_EditValueChanged
                ' when the list is filtered by currency.
                DD_SyntheticAcc = AddDropDownControl("SyntheticAcc", Core.Resources.Account, New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.Leaf, If(mByPartnerRem OrElse mByAnalytic1Rem OrElse mByAnalytic2Rem, ChartOfAccountsPartnerIdentType.NotSyntAcc, ChartOfAccountsPartnerIdentType.SyntAcc), "", "", False, True), True, False, False, True, -1)
                ' The account is the record key, so it can change only when a new record is
                ' created and no account is fixed by the view.
                DD_SyntheticAcc.IsReadOnly = Mode <> DialogWindowMode.NewMode OrElse bForSpecifiedSyntheticAcc
                DD_CurrCode = AddDropDownControl("CurrCode", Core.Resources.Curr, New CurrencyDataView(True, False, ""), True, False, False, True, -1)
                DD_CurrCode.IsReadOnly = Mode <> DialogWindowMode.NewMode

                If mByPartnerRem Then
                    DD_PartCode = AddDropDownControl("PartCode", Core.Resources.Partner, New PartnersDataView(ShowPartnersModeType.CodeCaption, True), False, True, False, True, -1)
                    ' When the view is fixed to one partner, the partner cannot be changed.
                    ' Otherwise the picker is locked outside New mode, just as the account and
                    ' currency are.
                    DD_PartCode.IsReadOnly = Mode <> DialogWindowMode.NewMode OrElse Not bShowPartColumn
                End If

                If mByAnalytic1Rem Then
                    DD_Analytic1Code = AddDropDownControl("Analytic1Code", BusinessObjects.Resources.Resources.AnalyticGroup1, New AnalyticGroup1ListDataView("", ChartOfAccountsNodeType.Leaf, False), False, False, False, True, -1)
                    ' The analytic pickers use the same lock rule as the partner picker, including
                    ' the fixed-partner test.
                    DD_Analytic1Code.IsReadOnly = Mode <> DialogWindowMode.NewMode OrElse Not bShowPartColumn
                End If

                If mByAnalytic2Rem Then
                    DD_Analytic2Code = AddDropDownControl("Analytic2Code", BusinessObjects.Resources.Resources.AnalyticGroup2, New AnalyticGroup2ListDataView("", ChartOfAccountsNodeType.Leaf, False), False, False, False, True, -1)
                    DD_Analytic2Code.IsReadOnly = Mode <> DialogWindowMode.NewMode OrElse Not bShowPartColumn
                End If

                ' A horizontal group holds a Debit box and a Credit box. Each box has a currency
                ' amount editor above a national-currency amount editor.
                Dim IncomingRemLayoutGroup As LayoutGroup = AddHorizontalLayoutGroup(Nothing, LayoutGroupView.Group, "")
                Dim DebetLayoutGroup As LayoutGroup = AddVerticalLayoutGroup(IncomingRemLayoutGroup, LayoutGroupView.GroupBox, Core.Resources.Debit)
                Dim CreditLayoutGroup As LayoutGroup = AddVerticalLayoutGroup(IncomingRemLayoutGroup, LayoutGroupView.GroupBox, Core.Resources.Credit)

                CE_InitCurrRemDb = AddNumericControl(DebetLayoutGroup, "InitCurrRemDb", BusinessObjects.Resources.Resources.InitRemWithCurr, 16, 2, False, False, True, False)
                ' In View mode all four amount editors are read-only. In the other modes, their
                ' editable state is decided later from the account type and the currency.
                CE_InitCurrRemDb.IsReadOnly = Mode = DialogWindowMode.ViewMode
                CE_InitNCCRemDb = AddNumericControl(DebetLayoutGroup, "InitNCCRemDb", BusinessObjects.Resources.Resources.InitRemWithNCC, 16, 2, False, False, True, False)
                CE_InitNCCRemDb.IsReadOnly = Mode = DialogWindowMode.ViewMode
                CE_InitCurrRemCr = AddNumericControl(CreditLayoutGroup, "InitCurrRemCr", "", 16, 2, False, False, True, False)
                CE_InitCurrRemCr.IsReadOnly = Mode = DialogWindowMode.ViewMode
                CE_InitNCCRemCr = AddNumericControl(CreditLayoutGroup, "InitNCCRemCr", "", 16, 2, False, False, True, False)
                CE_InitNCCRemCr.IsReadOnly = Mode = DialogWindowMode.ViewMode

                ' Edit and View always load from the focused row. New mode also prefills from the
                ' focused row when one exists. The else branch covers New mode with no focused
                ' row.
                If Mode <> DialogWindowMode.NewMode OrElse (Not IsNothing(Main.CurrentViewPanel) AndAlso Not IsNothing(Main.CurrentViewPanel.FocusedRow)) Then

                    ' Set only for Edit and View. In New mode the change handlers still run while
                    ' prefilling, so choosing the account there also resets amounts and dependent
                    ' pickers.
                    IsNotNewModeAndFromLoaded = (Mode <> DialogWindowMode.NewMode)

                    Dim acc As String = If(Not r Is Nothing, r.SyntAcc, "")
                    Dim ch = BOS.Cache.Accounts.GetAccountByCode(acc, True)
                    If ch Is Nothing Then
                        Throw New ASException(String.Format(BusinessObjects.Resources.Resources.AccNotExist, acc))
                    End If
                    ' The account needs a breakdown the view lacks. New mode just clears the
                    ' account so the user must pick another one. Edit and View raise an error
                    ' whose text depends on whether any analytic groups are configured.
                    If (ch.Ident AndAlso Not mByPartnerRem) OrElse (ch.Analytic1 AndAlso Not mByAnalytic1Rem) OrElse (ch.Analytic2 AndAlso Not mByAnalytic2Rem) Then
                        If Mode = DialogWindowMode.NewMode Then
                            acc = ""
                        Else
                            If BOS.Params.AnalyticsCount = 0 Then
                                Throw New ASException(String.Format(BusinessObjects.Resources.Resources.ValidateAccEditWithPart, ch.Acc))
                            Else
                                Throw New ASException(String.Format(BusinessObjects.Resources.Resources.ValidateAccEditWithAnalytics, ch.Acc))
                            End If
                        End If
                    Else
                        ' In New mode the prefilled account is also cleared when, with all three
                        ' breakdowns on, the account has none of partner, analytic 1 or analytic
                        ' 2.
                        If mByPartnerRem AndAlso Not ch.Ident AndAlso mByAnalytic1Rem AndAlso Not ch.Analytic1 AndAlso mByAnalytic2Rem AndAlso Not ch.Analytic2 AndAlso Mode = DialogWindowMode.NewMode Then
                            acc = ""
                        End If
                    End If
                    ' In New mode this fires DD_SyntheticAcc_EditValueChanged, which sets up
                    ' currencies and read-only states. In Edit and View the handler returns at
                    ' once because of the load flag.
                    DD_SyntheticAcc.Code = acc
                    If IsNotNewModeAndFromLoaded Then
                        ' Only Edit and View copy the currency from the row. A New-mode prefill
                        ' takes just the account and lets the user choose the currency.
                        DD_CurrCode.Code = If(Not r Is Nothing, r.CurrCode, "")
                    End If
                    ' A value of -1 stands for "no partner" here and in WindowValidation. It is
                    ' passed on to GetInitRem unless partner mode found the row's partner.
                    Dim part As Integer = -1
                    If mByPartnerRem AndAlso IsNotNewModeAndFromLoaded Then
                        If Not r Is Nothing Then
                            Dim partner = BOS.Cache.Partners.GetPartnerByID(r.PartID, True)
                            If partner IsNot Nothing Then
                                DD_PartCode.Code = partner.PartCode
                                part = partner.PartID
                            Else
                                DD_PartCode.Code = ""
                            End If
                        Else
                            DD_PartCode.Code = ""
                        End If
                    End If

                    ' Analytic codes are read back from the pickers after assignment, so the
                    ' balance lookup uses exactly what the pickers hold.
                    Dim analytic1 As String = ""
                    Dim analytic2 As String = ""
                    If IsNotNewModeAndFromLoaded Then
                        If mByAnalytic1Rem AndAlso Not r Is Nothing Then
                            DD_Analytic1Code.Code = r.Analytic1Code
                            analytic1 = DD_Analytic1Code.Code
                        End If
                        If mByAnalytic2Rem AndAlso Not r Is Nothing Then
                            DD_Analytic2Code.Code = r.Analytic2Code
                            analytic2 = DD_Analytic2Code.Code
                        End If
                    End If

                    ' Skipped when the account was cleared above. Otherwise the currency list is
                    ' limited to the account's currencies, and the stored balance is read in Edit
                    ' and View.
                    If Not String.IsNullOrWhiteSpace(acc) Then
                        DD_CurrCode.DataView = New CurrencyDataView(True, False, ch.CurrString)

                        Dim InitialRemNC As Decimal = 0
                        Dim InitialRem As Decimal = 0
                        Dim isReadOnlyCr As Boolean = False
                        Dim isReadOnlyDb As Boolean = False
                        ' Computed from the currency already set. In Edit and View this decides
                        ' whether the national-currency editors stay editable.
                        Dim isCurrNational As Boolean = (DD_CurrCode.Code = BOS.NCC())
                        If Mode <> DialogWindowMode.NewMode Then
                            ' Returns the national and currency balances by reference; both stay 0
                            ' in New mode. The sign convention is debit positive and credit
                            ' negative, the same one used by New-mode saving and by
                            ' PrepareToExport.
                            BOS.CS.GetInitRem(ch.Acc, part, analytic1, analytic2, DD_CurrCode.Code, InitialRemNC, InitialRem, Nothing, Nothing, False)
                        End If

                        ' The account type decides which side is shown and which side is locked:
                        ' "1" is debit only, "2" is credit only, "3" allows either side.
                        Select Case ch.Type
                            Case "1" 'Активный
                                isReadOnlyCr = True
                                CE_InitCurrRemDb.EditValue = InitialRem
                                CE_InitNCCRemDb.EditValue = InitialRemNC
                                CE_InitCurrRemCr.IsReadOnly = True
                                CE_InitNCCRemCr.IsReadOnly = True
                            Case "2" 'Пассивный
                                isReadOnlyDb = True
                                CE_InitCurrRemCr.EditValue = Math.Abs(InitialRem)
                                CE_InitNCCRemCr.EditValue = Math.Abs(InitialRemNC)
                                CE_InitCurrRemDb.IsReadOnly = True
                                CE_InitNCCRemDb.IsReadOnly = True
                            Case "3" 'Активно-пассивный
                                ' Both balances must be positive for the debit side. For example,
                                ' 100 and 250 go to debit, while -100 and -250 go to credit as 100
                                ' and 250. Any other mix is shown as magnitudes on the credit
                                ' side.
                                If InitialRemNC > 0 AndAlso InitialRem > 0 Then 'Переписываем сальдо в дебет
                                    CE_InitCurrRemDb.EditValue = InitialRem
                                    CE_InitCurrRemCr.EditValue = 0D
                                    CE_InitNCCRemDb.EditValue = InitialRemNC
                                    CE_InitNCCRemCr.EditValue = 0D
                                Else
                                    CE_InitCurrRemCr.EditValue = Math.Abs(InitialRem)
                                    CE_InitCurrRemDb.EditValue = 0D
                                    CE_InitNCCRemCr.EditValue = Math.Abs(InitialRemNC)
                                    CE_InitNCCRemDb.EditValue = 0D
                                End If
                        End Select

                        ' Outside View mode, the side locked by the account type stays locked. A
                        ' national-currency editor is also locked when the currency is the
                        ' national one. Edit mode focuses the currency amount on the open side.
                        If Mode <> DialogWindowMode.ViewMode Then
                            CE_InitCurrRemDb.IsReadOnly = isReadOnlyDb
                            CE_InitNCCRemDb.IsReadOnly = If(isReadOnlyDb = True, True, isCurrNational)
                            CE_InitCurrRemCr.IsReadOnly = isReadOnlyCr
                            CE_InitNCCRemCr.IsReadOnly = If(isReadOnlyCr = True, True, isCurrNational)
                            If Mode = DialogWindowMode.EditMode Then
                                If isReadOnlyDb Then
                                    SetFocusOnActivation = CE_InitCurrRemCr
                                Else
                                    SetFocusOnActivation = CE_InitCurrRemDb
                                End If
                            End If
                        End If
                    End If
                Else
                    ' New mode with no focused row: prefill the fixed account, or else the fixed
                    ' partner. Both prefills fire their change handlers.
                    If bForSpecifiedSyntheticAcc Then
                        DD_SyntheticAcc.Code = mSyntheticAcc
                    Else
                        If mByPartnerRem AndAlso Not bShowPartColumn Then
                            Dim partner_acct = BOS.Cache.Partners.GetPartnerByID(mPartnerID, True)
                            If partner_acct IsNot Nothing Then
                                DD_PartCode.Code = partner_acct.PartCode
                            Else
                                DD_PartCode.Code = ""
                            End If
                        End If
                    End If
                End If

                IsNotNewModeAndFromLoaded = False
                ShowDialog()

            End Sub

            ''' <summary>
            ''' Runs when the user picks an account in New mode. It zeroes the amounts, applies the
            ''' account's breakdown requirements to the pickers, limits and possibly auto-selects
            ''' the currency, and sets which amount editors are editable.
            ''' </summary>
            Private Sub DD_SyntheticAcc_EditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_SyntheticAcc.EditValueChanged
                Try

                    If IsNotNewModeAndFromLoaded Then
                        Return
                    End If

                    ' Amounts entered for the previous account are cleared first, so they cannot
                    ' be saved against the new one.
                    CE_InitCurrRemDb.EditValue = 0D
                    CE_InitNCCRemDb.EditValue = 0D
                    CE_InitCurrRemCr.EditValue = 0D
                    CE_InitNCCRemCr.EditValue = 0D

                    ' The rest of the setup runs only for a non-blank account that passes the
                    ' picker's own validation.
                    If Not String.IsNullOrWhiteSpace(DD_SyntheticAcc.Code) AndAlso DD_SyntheticAcc.DoValidate Then
                        Dim acc = BOS.Cache.Accounts.GetAccountByCode(DD_SyntheticAcc.Code, True)
                        If acc Is Nothing Then
                            Throw New ASException(String.Format(BusinessObjects.Resources.Resources.AccNotExist, DD_SyntheticAcc.Code))
                        End If
                        ' The same rule as in Delete and Invoke: an account that needs a dimension
                        ' this view does not break down cannot be used here.
                        If (acc.Ident AndAlso Not mByPartnerRem) OrElse (acc.Analytic1 AndAlso Not mByAnalytic1Rem) OrElse (acc.Analytic2 AndAlso Not mByAnalytic2Rem) Then
                            If BOS.Params.AnalyticsCount = 0 Then
                                Throw New ASException(String.Format(BusinessObjects.Resources.Resources.ValidateAccEditWithPart, acc.Acc))
                            Else
                                Throw New ASException(String.Format(BusinessObjects.Resources.Resources.ValidateAccEditWithAnalytics, acc.Acc))
                            End If
                        Else

                            ' The partner is required and editable only when the account has
                            ' Ident. Otherwise it is cleared and revalidated without the required
                            ' check, so an earlier value is not saved with the account.
                            If mByPartnerRem Then
                                If Not acc.Ident Then
                                    DD_PartCode.Code = ""
                                    DD_PartCode.DoValidateWithoutRequired()
                                End If
                                DD_PartCode.IsReadOnly = Not acc.Ident
                                DD_PartCode.IsRequired = acc.Ident
                            End If

                            If mByAnalytic1Rem Then
                                If Not acc.Analytic1 Then
                                    DD_Analytic1Code.Code = ""
                                    DD_Analytic1Code.DoValidateWithoutRequired()
                                End If
                                DD_Analytic1Code.IsReadOnly = Not acc.Analytic1
                                DD_Analytic1Code.IsRequired = acc.Analytic1
                            End If

                            If mByAnalytic2Rem Then
                                If Not acc.Analytic2 Then
                                    DD_Analytic2Code.Code = ""
                                    DD_Analytic2Code.DoValidateWithoutRequired()
                                End If
                                DD_Analytic2Code.IsReadOnly = Not acc.Analytic2
                                DD_Analytic2Code.IsRequired = acc.Analytic2
                            End If


                            ' With the national currency already selected, the national amounts
                            ' only mirror the currency amounts, which are zero after the reset
                            ' above.
                            If DD_CurrCode.Code = BOS.NCC() Then
                                CE_InitNCCRemDb.IsReadOnly = True
                                CE_InitNCCRemCr.IsReadOnly = True
                                CE_InitNCCRemDb.EditValue = CE_InitCurrRemDb.Value
                                CE_InitNCCRemCr.EditValue = CE_InitCurrRemCr.Value
                            End If

                            DD_CurrCode.DataView = New CurrencyDataView(True, False, acc.CurrString)
                            ' When the account allows exactly one currency, it is selected
                            ' automatically. That fires DD_CurrCode_EditValueChanged, which
                            ' reapplies the read-only states.
                            Dim lst = BOS.Cache.Currencies.GetList(False, acc.CurrString)
                            If lst.Count = 1 Then
                                DD_CurrCode.Code = lst(0).Curr
                            End If
                            ' Same type rules as in Invoke: type "1" opens debit only, "2" opens
                            ' credit only, "3" opens both. The national-currency editors are
                            ' locked whenever the national currency is selected.
                            Select Case acc.Type

                                Case "1" 'Активный
                                    CE_InitCurrRemDb.IsReadOnly = False
                                    CE_InitNCCRemDb.IsReadOnly = (DD_CurrCode.Code = BOS.NCC())
                                    CE_InitCurrRemCr.IsReadOnly = True
                                    CE_InitNCCRemCr.IsReadOnly = True
                                Case "2" 'Пассивный
                                    CE_InitCurrRemCr.IsReadOnly = False
                                    CE_InitNCCRemCr.IsReadOnly = (DD_CurrCode.Code = BOS.NCC())
                                    CE_InitCurrRemDb.IsReadOnly = True
                                    CE_InitNCCRemDb.IsReadOnly = True
                                Case "3" 'Активно-пассивный
                                    CE_InitCurrRemDb.IsReadOnly = False
                                    CE_InitCurrRemCr.IsReadOnly = False
                                    CE_InitNCCRemDb.IsReadOnly = (DD_CurrCode.Code = BOS.NCC())
                                    CE_InitNCCRemCr.IsReadOnly = (DD_CurrCode.Code = BOS.NCC())

                            End Select

                        End If
                    Else
                        ' With no valid account, the currency list is no longer limited to any
                        ' account's currencies.
                        DD_CurrCode.DataView = New CurrencyDataView(True, False, "")
                    End If
                Catch ex As Exception
                    Settings.ErrorHandler(ex)
                End Try
            End Sub

            ''' <summary>
            ''' When the currency changes, both national-currency amounts are recomputed and the
            ''' account list is filtered by the new currency. A national or invalid currency makes
            ''' the national fields read-only copies of the currency amounts.
            ''' </summary>
            Private Sub DD_CurrCode_EditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_CurrCode.EditValueChanged
                Try

                    If IsNotNewModeAndFromLoaded Then
                        Return
                    End If

                    If DD_CurrCode.Code = BOS.NCC() OrElse Not DD_CurrCode.DoValidate Then
                        CE_InitNCCRemDb.IsReadOnly = True
                        CE_InitNCCRemCr.IsReadOnly = True
                        CE_InitNCCRemDb.EditValue = CE_InitCurrRemDb.Value
                        CE_InitNCCRemCr.EditValue = CE_InitCurrRemCr.Value
                    Else
                        If Not String.IsNullOrWhiteSpace(DD_CurrCode.Code) Then
                            Dim dCurrExRate As Decimal, dCurrExMultiplicity As Decimal
                            Dim dRateDate As DateTime = DateTime.MinValue
                            ' Rates are taken for the environment's current date. The national
                            ' amount is rate × amount ÷ multiplicity, rounded to 2 places. For
                            ' example, rate 30, multiplicity 100 and amount 200 give 60.00.
                            BOS.CS.GetExchangeRates(DD_CurrCode.Code, Settings.HostingEnvironment.CurrentDate, dCurrExRate, dCurrExMultiplicity, dRateDate)
                            CE_InitNCCRemDb.EditValue = ((dCurrExRate * CE_InitCurrRemDb.Value) / dCurrExMultiplicity).RoundAs(2)
                            CE_InitNCCRemCr.EditValue = ((dCurrExRate * CE_InitCurrRemCr.Value) / dCurrExMultiplicity).RoundAs(2)
                        End If
                    End If

                    ' The read-only states are reapplied here because the lock on the
                    ' national-currency editors depends on the currency that was just chosen.
                    If Not String.IsNullOrWhiteSpace(DD_SyntheticAcc.Code) Then
                        Dim acc = BOS.Cache.Accounts.GetAccountByCode(DD_SyntheticAcc.Code, True)
                        If acc Is Nothing Then
                            Throw New ASException(String.Format(BusinessObjects.Resources.Resources.AccNotExist, DD_SyntheticAcc.Code))
                        End If
                        Select Case acc.Type

                            Case "1" 'Активный
                                CE_InitCurrRemDb.IsReadOnly = False
                                CE_InitNCCRemDb.IsReadOnly = (DD_CurrCode.Code = BOS.NCC())
                                CE_InitCurrRemCr.IsReadOnly = True
                                CE_InitNCCRemCr.IsReadOnly = True
                            Case "2" 'Пассивный
                                CE_InitCurrRemCr.IsReadOnly = False
                                CE_InitNCCRemCr.IsReadOnly = (DD_CurrCode.Code = BOS.NCC())
                                CE_InitCurrRemDb.IsReadOnly = True
                                CE_InitNCCRemDb.IsReadOnly = True
                            Case "3" 'Активно-пассивный
                                CE_InitCurrRemDb.IsReadOnly = False
                                CE_InitCurrRemCr.IsReadOnly = False
                                CE_InitNCCRemDb.IsReadOnly = (DD_CurrCode.Code = BOS.NCC())
                                CE_InitNCCRemCr.IsReadOnly = (DD_CurrCode.Code = BOS.NCC())
                        End Select
                    End If

                    ' The account list is limited to accounts for this currency, using the same
                    ' NotSyntAcc or SyntAcc choice as in Invoke. The current account is then
                    ' validated against the new list.
                    If mByPartnerRem OrElse mByAnalytic1Rem OrElse mByAnalytic2Rem Then
                        DD_SyntheticAcc.DataView = New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.Leaf, ChartOfAccountsPartnerIdentType.NotSyntAcc, "", DD_CurrCode.Code, False, True)
                    Else
                        DD_SyntheticAcc.DataView = New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.Leaf, ChartOfAccountsPartnerIdentType.SyntAcc, "", DD_CurrCode.Code, False, True)
                    End If

                    DD_SyntheticAcc.DoValidate()

                Catch ex As Exception
                    Settings.ErrorHandler(ex)
                End Try
            End Sub

            ''' <summary>
            ''' Changing the partner clears all four amounts. When the currency is national or
            ''' invalid, the national fields are first locked as copies.
            ''' </summary>
            Private Sub DD_PartCode_EditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_PartCode.EditValueChanged
                Try

                    If IsNotNewModeAndFromLoaded Then
                        Return
                    End If

                    If DD_CurrCode.Code = BOS.NCC() OrElse Not DD_CurrCode.DoValidate Then
                        CE_InitNCCRemDb.IsReadOnly = True
                        CE_InitNCCRemCr.IsReadOnly = True
                        CE_InitNCCRemDb.EditValue = CE_InitCurrRemDb.Value
                        CE_InitNCCRemCr.EditValue = CE_InitCurrRemCr.Value
                    End If
                    CE_InitCurrRemDb.EditValue = 0D
                    CE_InitNCCRemDb.EditValue = 0D
                    CE_InitCurrRemCr.EditValue = 0D
                    CE_InitNCCRemCr.EditValue = 0D

                Catch ex As Exception
                    Settings.ErrorHandler(ex)
                End Try
            End Sub

            ''' <summary>
            ''' Keeps the national debit amount in step with the currency debit amount. It copies
            ''' the value for the national or an invalid currency, converts it at the current rate
            ''' for another currency, and leaves it as is when no currency is chosen.
            ''' </summary>
            Private Sub CE_InitCurrRemDb_EditValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles CE_InitCurrRemDb.EditValueChanged
                Try

                    If IsNotNewModeAndFromLoaded Then
                        Return
                    End If

                    If DD_CurrCode.Code = BOS.NCC() OrElse Not DD_CurrCode.DoValidate Then
                        CE_InitNCCRemDb.EditValue = CE_InitCurrRemDb.Value
                    Else
                        If Not String.IsNullOrWhiteSpace(DD_CurrCode.Code) Then
                            Dim dCurrExRate As Decimal, dCurrExMultiplicity As Decimal
                            Dim dRateDate As DateTime = DateTime.MinValue
                            BOS.CS.GetExchangeRates(DD_CurrCode.Code, Settings.HostingEnvironment.CurrentDate, dCurrExRate, dCurrExMultiplicity, dRateDate)
                            CE_InitNCCRemDb.EditValue = ((dCurrExRate * CE_InitCurrRemDb.Value) / dCurrExMultiplicity).RoundAs(2)
                        End If
                    End If

                Catch ex As Exception
                    Settings.ErrorHandler(ex)
                End Try
            End Sub

            ''' <summary>
            ''' Same rule as the debit handler, applied to the credit pair.
            ''' </summary>
            Private Sub CE_InitCurrRemCr_EditValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles CE_InitCurrRemCr.EditValueChanged
                Try

                    If IsNotNewModeAndFromLoaded Then
                        Return
                    End If

                    If DD_CurrCode.Code = BOS.NCC() OrElse Not DD_CurrCode.DoValidate Then
                        CE_InitNCCRemCr.EditValue = CE_InitCurrRemCr.Value
                    Else
                        If Not String.IsNullOrWhiteSpace(DD_CurrCode.Code) Then
                            Dim dCurrExRate As Decimal, dCurrExMultiplicity As Decimal
                            Dim dRateDate As DateTime = DateTime.MinValue
                            BOS.CS.GetExchangeRates(DD_CurrCode.Code, Settings.HostingEnvironment.CurrentDate, dCurrExRate, dCurrExMultiplicity, dRateDate)
                            CE_InitNCCRemCr.EditValue = ((dCurrExRate * CE_InitCurrRemCr.Value) / dCurrExMultiplicity).RoundAs(2)
                        End If
                    End If

                Catch ex As Exception
                    Settings.ErrorHandler(ex)
                End Try
            End Sub

            ''' <summary>
            ''' Clears the amounts and returns focus to the key field, so the next record can be
            ''' entered with the same account, currency and dimensions.
            ''' </summary>
            Private Sub InitialRemsEditDialog_NextPressed(ByVal window As DialogWindow) Handles Me.NextPressed
                CE_InitCurrRemDb.EditValue = 0D
                CE_InitNCCRemDb.EditValue = 0D
                CE_InitCurrRemCr.EditValue = 0D
                CE_InitNCCRemCr.EditValue = 0D

                SetFocusNextOrInvalidSave()
            End Sub

            ''' <summary>
            ''' Saving happens inside validation. Any exception cancels the close and keeps the
            ''' dialog open for correction.
            ''' </summary>
            Private Sub InitialRemsDialog_WindowValidation(ByVal window As DialogWindow, ByVal args As DialogWindowValidationArgs) Handles Me.WindowValidation
                Try

                    ' A record holds a balance on one side only. For example, debit 100 together
                    ' with credit 5 is rejected.
                    If (CE_InitCurrRemDb.Value > 0 OrElse CE_InitNCCRemDb.Value > 0) AndAlso (CE_InitCurrRemCr.Value > 0 OrElse CE_InitNCCRemCr.Value > 0) Then
                        Throw New ASException(BusinessObjects.Resources.Resources.ValidateDbOrCrRems)
                    End If

                    Dim currCode As String = DD_CurrCode.Code
                    ' The defaults -1 and empty strings are what gets stored and used in the
                    ' refresh key when partner or analytic mode is off.
                    Dim partID As Integer = -1
                    Dim Analytic1 As String = ""
                    Dim Analytic2 As String = ""

                    If mByPartnerRem AndAlso Not String.IsNullOrWhiteSpace(DD_PartCode.Code) Then
                        ' The partner code is resolved through the cache. An unknown code leaves
                        ' partID at -1.
                        Dim part = BOS.Cache.Partners.GetPartnerByCode(DD_PartCode.Code, True)
                        If part IsNot Nothing Then
                            partID = part.PartID
                        End If
                    End If

                    If mByAnalytic1Rem Then
                        Analytic1 = DD_Analytic1Code.Code
                    End If

                    If mByAnalytic2Rem Then
                        Analytic2 = DD_Analytic2Code.Code
                    End If

                    Dim sumNC As Decimal
                    Dim sumCur As Decimal
                    Dim Db As Boolean

                    ' The debit side wins if either debit amount is nonzero. Otherwise the credit
                    ' amounts are used, and these may both be zero.
                    If CE_InitNCCRemDb.Value <> 0 OrElse CE_InitCurrRemDb.Value <> 0 Then
                        sumNC = CE_InitNCCRemDb.Value
                        sumCur = CE_InitCurrRemDb.Value
                        Db = True
                    Else
                        sumNC = CE_InitNCCRemCr.Value
                        sumCur = CE_InitCurrRemCr.Value
                        Db = False
                    End If

                    BOS.BeginTrans()

                    If Mode = DialogWindowMode.NewMode Then
                        ' New records are stored signed, with credit negative. For the national
                        ' currency, the currency amount is made equal to the national amount. For
                        ' example, a national-currency credit of 500 is stored as -500 and -500.
                        sumNC = CDec(If(Db, 1, -1)) * sumNC
                        sumCur = CDec(If(Db, 1, -1)) * sumCur
                        sumCur = If(currCode = BOS.NCC(), sumNC, sumCur)

                        provider.Add(DD_SyntheticAcc.Code, partID, Analytic1, Analytic2, currCode, sumNC, sumCur)
                    ElseIf Mode = DialogWindowMode.EditMode Then
                        ' Edit mode passes the unsigned sums with the Db flag to StoreRemAccount,
                        ' then calls VerifyRemains for the same account and dimensions. View mode
                        ' writes nothing between the begin and the commit.
                        Dim acc = BOS.Cache.Accounts.GetAccountByCode(DD_SyntheticAcc.Code, True)
                        If acc Is Nothing Then
                            Throw New ASException(String.Format(BusinessObjects.Resources.Resources.AccNotExist, DD_SyntheticAcc.Code))
                        End If
                        BOS.CS.StoreRemAccount(acc, partID, Analytic1, Analytic2, currCode, sumNC, sumCur, Db)
                        BOS.CS.VerifyRemains(acc, partID, Analytic1, Analytic2, currCode, False)
                    End If

                    BOS.CommitTrans()

                    ' The key is built from the saved values, so the grid shows the new or changed
                    ' row after the commit.
                    If Not Main.CurrentViewPanel Is Nothing Then
                        Dim key As New AccountsInitialRemsRow.AccountsInitialRemsRowKey()
                        key.SyntAcc = DD_SyntheticAcc.Code
                        key.CurrCode = currCode
                        key.PartID = partID
                        key.Analytic1 = Analytic1
                        key.Analytic2 = Analytic2

                        Main.CurrentViewPanel.Update(key, True)
                    End If

                Catch ex As Exception
                    ' Focus goes back to the key field before the error is reported, and the
                    ' dialog stays open.
                    SetFocusNextOrInvalidSave()
                    Settings.ErrorHandler(ex)
                    args.isValid = False
                End Try
            End Sub

            ''' <summary>
            ''' When the view fixes the account, the partner picker is the first field left to fill;
            ''' otherwise focus goes to the account picker.
            ''' </summary>
            Private Sub SetFocusNextOrInvalidSave()
                If bForSpecifiedSyntheticAcc Then
                    SetFocus(DD_PartCode, True)
                Else
                    SetFocus(DD_SyntheticAcc, True)
                End If
            End Sub

        End Class

#End Region

#Region "Методы для обмена"

        ''' <summary>
        ''' Produces one exchange record per row, with signed amounts: the debit amounts as they
        ''' are, or the credit amounts negated. For example, a credit of 300 national and 10
        ''' currency gives -300 and -10. A row with all zeros exports 0 and 0.
        ''' </summary>
        Public Overrides Function PrepareToExport(ByVal row As AccountsInitialRemsRow) As QuataVik.Core.Exchange.ExchangeBase()

            Dim InitRem As Decimal = 0
            Dim InitialCurrRemain As Decimal = 0

            ' The debit side wins if any debit amount is nonzero, which mirrors the side choice
            ' made when saving in WindowValidation.
            If row.InitCurrRemDb <> 0 OrElse row.InitNCCRemDb <> 0 Then
                InitRem = row.InitNCCRemDb
                InitialCurrRemain = row.InitCurrRemDb
            ElseIf row.InitCurrRemCr <> 0 OrElse row.InitNCCRemCr <> 0 Then
                InitRem = -row.InitNCCRemCr
                InitialCurrRemain = -row.InitCurrRemCr
            End If

            Return New QuataVik.Core.Exchange.ExchangeBase(0) {New QuataVik.Accountant.BusinessObjects.Exchange.PartnersInitialRem() With {
                                                                                                    .SyntheticAcc = row.SyntAcc,
                                                                                                    .CurrencyCode = row.CurrCode,
                                                                                                    .PartnerCode = row.PartCode,
                                                                                                    .Analytic1Code = row.Analytic1Code,
                                                                                                    .Analytic2Code = row.Analytic2Code,
                                                                                                    .InitialRemain = InitRem,
                                                                                                    .InitialCurrRemain = InitialCurrRemain
                                                                                                }
                                                }
        End Function

#End Region

    End Class

End Namespace
