' Edits one chart-of-accounts entry (a SyntheticAccount) in a form window. ConstructUI builds
' every control once, then OnNew, OnEdit or OnView copies the document into the controls through
' LoadDataToControls and decides which controls stay editable. LoadMode is held True during that
' copy so ParentChanged keeps loaded values instead of resetting them. Changes to the parent
' drop-down and the leaf checkbox cascade into the type, off-balance, partner and analytic
' controls. FillDocument writes the controls back into Doc, and AfterStore brings the matching row
' of the accounts list panel up to date.
Imports System.ComponentModel
Imports QuataVik.Core.UI.CommonEventHandlers
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports QuataVik.Core.UI
Imports System.Windows
Imports DevExpress.Xpf.LayoutControl
Public Class SyntheticAccountWindow
	Inherits PODocumentWindow(Of SyntheticAccount)


	''' <summary>
	''' Its checked state is the inverse of Doc.Leaf. WithEvents lets CHK_Leaf_EditValueChanged run
	''' LeafChanged on every edit value change.
	''' </summary>
	Private WithEvents CHK_Leaf As CheckEditExt
	''' <summary>
	''' Warning shown beside CHK_Leaf. OnEdit fills it with every reason the checkbox is locked, and
	''' OnNew collapses it.
	''' </summary>
	Private CheckBoxLeafInfo As InfoMessageControl
	Private TE_Code, TE_Caption As TextEditExt
	''' <summary>
	''' WithEvents lets DD_Parent_EditValueChanged run ParentChanged whenever the chosen parent
	''' changes.
	''' </summary>
	Private WithEvents DD_Parent As DropDownControl
	Private DD_Type As DropDownControl


	''' <summary>
	''' CHK_Analytic1 is created only when ParamsAnalyticsCount is not 0, and CHK_Analytic2 only
	''' when it equals 2. Otherwise they stay Nothing, so each use sits behind the same count test.
	''' </summary>
	Private CHK_OffBalance, CHK_Ident, CHK_Analytic1, CHK_Analytic2 As CheckEditExt


	'        Chack Box Infoes
	'**************************
	Private CheckBoxIdentInfo, CheckBoxAnalytic1Info, CheckBoxAnalytic2Info As InfoMessageControl

	''' <summary>
	''' Lists every cached currency with a tick column. Its rows come only from FillCurrencyTable,
	''' and the user can do nothing but tick.
	''' </summary>
	Private WithEvents CurrencyGrid As DocumentGridControl
	''' <summary>
	''' One row per cached currency. IsCheckid marks the codes held in Doc.Currencies, and
	''' FillDocument turns the ticked rows back into that list.
	''' </summary>
	Private CurrencyTable As BindingList(Of CurrencyTableRow)
	''' <summary>
	''' True while document values are being pushed into controls, so that ParentChanged fills gaps
	''' rather than overwriting what was loaded.
	''' </summary>
	Private LoadMode As Boolean
	''' <summary>
	''' Read once when the window is created. 0 hides both analytic rows, 2 shows both, and any
	''' other nonzero value shows only the first.
	''' </summary>
	Private ParamsAnalyticsCount As Integer = BOS.Params().AnalyticsCount

	''' <summary>
	''' Rebuilds Doc from storage, keyed by the account code it currently holds.
	''' </summary>
	Protected Overrides Sub ReLoadPersistableObject()
		Doc = New SyntheticAccount(BOS, Doc.AccountCode)
	End Sub

	Protected Overrides ReadOnly Property Caption() As String
		Get
			Return Core.Resources.Account
		End Get
	End Property

	Public Overrides ReadOnly Property HelpID() As String
		Get
			Return "Accounting_Lists_ChartOfAccounts"
		End Get
	End Property

	''' <summary>
	''' The order of the Add calls below is the on-screen order. Each checkbox that can be locked
	''' shares a horizontal group with its warning icon.
	''' </summary>
	Protected Overrides Sub ConstructUI()
		MyBase.ConstructUI()

		Dim lgAcc As LayoutGroup

		lgAcc = AddLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, Orientation.Horizontal, "")

		CHK_Leaf = AddBooleanControl(lgAcc, BusinessObjects.Resources.Resources.AccumulatorAcc, HorizontalAlignment.Left, False)
		CheckBoxLeafInfo = AddInfoMessageControl(lgAcc, "", "warning_16.png", HorizontalAlignment.Left, VerticalAlignment.Center)

		' The account code is limited to 12 characters. FillDocument trims it again before
		' storing.
		TE_Code = AddStringControl(Nothing, Core.Resources.Account, True, 12, HorizontalAlignment.Left)
		AddHandler TE_Code.EditValueChanged, AddressOf TrimEditValueChanged
		TE_Caption = AddStringControl(Nothing, Core.Resources.Name, True, 255, HorizontalAlignment.Stretch)

		' The parent list is built with the InnerNode node type, so only such accounts are offered
		' as parents.
		DD_Parent = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.AccumulatorAcc, False, New Directories.ChartOfAccountsListDataView(True, BusinessObjects.Directories.ChartOfAccountsNodeType.InnerNode, BusinessObjects.Directories.ChartOfAccountsPartnerIdentType.All, "", "", False, True), False, HorizontalAlignment.Stretch)

		DD_Type = AddDropDownControl(Nothing, Core.Resources.TypeWord, True, New DirectoriesInner.SyntheticAccountsTypesDataView, False, HorizontalAlignment.Stretch)

		CHK_OffBalance = AddBooleanControl(Nothing, BusinessObjects.Resources.Resources.AccOffBalance, HorizontalAlignment.Left, False)

		lgAcc = AddLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, Orientation.Horizontal, "")

		CHK_Ident = AddBooleanControl(lgAcc, BusinessObjects.Resources.Resources.AccountOfPart, HorizontalAlignment.Left, False)
		CheckBoxIdentInfo = AddInfoMessageControl(lgAcc, "", "warning_16.png", HorizontalAlignment.Left, VerticalAlignment.Center)


		' Row for the first analytic group, built only when analytics are configured.
		If (ParamsAnalyticsCount <> 0) Then
			lgAcc = AddLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, Orientation.Horizontal, "")
			CHK_Analytic1 = AddBooleanControl(lgAcc, BusinessObjects.Resources.Resources.AnalyticGroup1, HorizontalAlignment.Left, False)
			CheckBoxAnalytic1Info = AddInfoMessageControl(lgAcc, "", "warning_16.png", HorizontalAlignment.Left, VerticalAlignment.Center)
		End If

		If (ParamsAnalyticsCount = 2) Then
			lgAcc = AddLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, Orientation.Horizontal, "")
			CHK_Analytic2 = AddBooleanControl(lgAcc, BusinessObjects.Resources.Resources.AnalyticGroup2, HorizontalAlignment.Left, False)
			CheckBoxAnalytic2Info = AddInfoMessageControl(lgAcc, "", "warning_16.png", HorizontalAlignment.Left, VerticalAlignment.Center)
		End If

		' The same "Account" extension definition is used twice: plain extension fields here,
		' above the currency box, and tabbed extension fields after the grid.
		Dim MDED As Core.MetaData.DocumentExtensionDefinition = BOS.MetaDataInfo.GetDocumentExtensionDefinition("Account")
		ConstructExtensionUI(MDED)

		Dim lgCurrency As LayoutGroup = AddLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.GroupBox, Orientation.Vertical, BusinessObjects.Resources.Resources.AvailCurrencies)
		CurrencyGrid = AddGrid(lgCurrency, Core.Resources.Currencies, HorizontalAlignment.Stretch, VerticalAlignment.Stretch, False)
		CurrencyGrid.Margin = New Thickness(-10)

		' The user cannot add, delete or duplicate rows, because the rows must stay a one-to-one
		' copy of the currency cache.
		CurrencyGrid.AllowDelete = False
		CurrencyGrid.AllowAdd = False
		CurrencyGrid.AllowDublicate = False
		CurrencyGrid.ShowButtons = False
		CurrencyGrid.AddBooleanColumn("IsCheckid", "").Width = 40
		Dim cID As DocumentGridColumn

		' Code and name columns are display only, so the tick column is the single editable cell.
		cID = CurrencyGrid.AddStringColumn("CurrencyCode", Core.Resources.Curr, 3, True)
		cID.Width = 70
		cID.AllowEditing = DevExpress.Utils.DefaultBoolean.[False]
		Dim cName As DocumentGridColumn
		cName = CurrencyGrid.AddStringColumn("CurrencyName", Core.Resources.Name, 50, True)
		cName.AllowEditing = DevExpress.Utils.DefaultBoolean.[False]
		cName.Width = 200
		' Created empty here and refilled on every load by FillCurrencyTable.
		CurrencyTable = New BindingList(Of CurrencyTableRow)

		ConstructExtensionTabedUI(MDED, Nothing)

		' Window layout settings are saved and restored under this key.
		RegistryKey = "Account"
		RestoreSettings(650, 470)
	End Sub

	''' <summary>
	''' Rebuilds the rows from scratch and ticks a row when its code appears in Doc.Currencies. For
	''' example, cache {USD, EUR} and Doc.Currencies {EUR} give USD unticked and EUR ticked. A code
	''' in Doc.Currencies that is missing from the cache gets no row, so FillDocument drops it on
	''' the next save.
	''' </summary>
	Private Sub FillCurrencyTable()
		CurrencyTable.Clear()

		For Each CR As QuataVik.Core.Directories.CurrencyRow In BOS.Cache.Currencies().GetList(False, "")
			Dim R As New CurrencyTableRow
			R.CurrencyCode = CR.Curr
			R.CurrencyName = CR.Caption
			R.IsCheckid = False
			' Linear scan that stops at the first match, so duplicate codes in Doc.Currencies
			' still give a single tick.
			For Each Cur As String In Doc.Currencies
				If (CR.Curr = Cur) Then
					R.IsCheckid = True
					Exit For
				End If
			Next
			CurrencyTable.Add(R)
		Next

		' Rebinding after the refill makes the grid show the new rows.
		Me.CurrencyGrid.ItemsSource = CurrencyTable
	End Sub

	Protected Overrides Function AllowNewAfterSave() As Boolean
		Return False
	End Function

	''' <summary>
	''' Loads the new document's defaults. When the account starts as a leaf (checkbox unticked), it
	''' pre-ticks the currency whose code BOS.NCC() returns.
	''' </summary>
	Protected Overrides Sub OnNew()
		MyBase.OnNew()
		LoadMode = True

		LoadDataToControls()

		Me.CheckBoxLeafInfo.Visibility = Visibility.Collapsed
		If Not CHK_Leaf.IsChecked Then
			For Each R As CurrencyTableRow In Me.CurrencyTable
				If R.CurrencyCode = BOS.NCC() Then
					R.IsCheckid = True
				End If
			Next
		End If

		SetExtensionDefaultValues()


		' Called inside LoadMode, so for a parent of type "3" the type is set only if it is still
		' blank.
		ParentChanged()
		LoadMode = False
	End Sub

	''' <summary>
	''' Loads the account, then locks each flag whose change the account's current usage forbids.
	''' The reasons are collected into the matching warning, one per line.
	''' </summary>
	Protected Overrides Sub OnEdit()
		MyBase.OnEdit()
		LoadMode = True

		LoadDataToControls()

		Dim AccountUsage As SyntheticAccount.AccountUsage = Doc.GetUsage
		Dim ByAnalytic1Caption As String = String.Empty
		Dim ByAnalytic2Caption As String = String.Empty
		Dim Analytic1Caption As String = String.Empty
		Dim Analytic2Caption As String = String.Empty


		CHK_Leaf.IsReadOnly = False
		' A leaf's checkbox locks when Doc.GetUsage reports MTRows, Entries, DraftEntries or
		' Remainders. For example, Entries plus Remainders locks it and gives a two-line message.
		' The first assignment replaces rather than appends, which works because
		' LoadDataToControls cleared the message.
		If Doc.Leaf Then
			Me.CheckBoxLeafInfo.MessageTitle = BusinessObjects.Resources.Resources.CantBeAccumulativeAcc
			If AccountUsage.MTRows Then
				CHK_Leaf.IsReadOnly = True
				Me.CheckBoxLeafInfo.Message = BusinessObjects.Resources.Resources.ForAccountExistMTRows
			End If
			If AccountUsage.Entries Then
				CHK_Leaf.IsReadOnly = True
				Me.CheckBoxLeafInfo.Message = Me.CheckBoxLeafInfo.Message & If(Me.CheckBoxLeafInfo.Message = "", "", vbCrLf) & BusinessObjects.Resources.Resources.CantBeAccumulativeAccItHasEntries
			End If
			If AccountUsage.DraftEntries Then
				CHK_Leaf.IsReadOnly = True
				Me.CheckBoxLeafInfo.Message = Me.CheckBoxLeafInfo.Message & If(Me.CheckBoxLeafInfo.Message = "", "", vbCrLf) & BusinessObjects.Resources.Resources.CantBeAccumulativeAccItHasDraftEntries
			End If
			If AccountUsage.Remainders Then
				CHK_Leaf.IsReadOnly = True
				Me.CheckBoxLeafInfo.Message = Me.CheckBoxLeafInfo.Message & If(Me.CheckBoxLeafInfo.Message = "", "", vbCrLf) & BusinessObjects.Resources.Resources.CantBeAccumulativeAccItHasRems
			End If
		Else
			' A non-leaf stays locked only while BOS.CS reports child accounts under this code.
			CHK_Leaf.IsReadOnly = True
			Me.CheckBoxLeafInfo.MessageTitle = ""
			If BOS.CS.ExistChildAcc(Doc.AccountCode) Then
				Me.CheckBoxLeafInfo.Message = String.Format(BusinessObjects.Resources.Resources.ValidateAccHaveLeafs, Doc.AccountCode)
			Else
				CHK_Leaf.IsReadOnly = False
			End If
		End If


		CHK_Ident.IsReadOnly = False

		' A set partner flag may be cleared only when no partner-level remainders exist for the
		' account. An unset flag on a leaf follows the same usage rules as CHK_Leaf, and on a
		' non-leaf it stays locked.
		If Doc.Ident Then
			Me.CheckBoxIdentInfo.MessageTitle = ""
			If BOS.CS.ExistIdentRemByAccount(Doc.AccountCode) Then
				CHK_Ident.IsReadOnly = True
				Me.CheckBoxIdentInfo.Message = String.Format(BusinessObjects.Resources.Resources.RemsexistWithPart, Doc.AccountCode)
			End If
		ElseIf Doc.Leaf Then
			Me.CheckBoxIdentInfo.MessageTitle = BusinessObjects.Resources.Resources.CantBeByPartnerAcc
			If AccountUsage.MTRows Then
				CHK_Ident.IsReadOnly = True
				Me.CheckBoxIdentInfo.Message = BusinessObjects.Resources.Resources.ForAccountExistMTRows
			End If
			If AccountUsage.Entries Then
				CHK_Ident.IsReadOnly = True
				Me.CheckBoxIdentInfo.Message = Me.CheckBoxIdentInfo.Message & If(Me.CheckBoxIdentInfo.Message = "", "", vbCrLf) & BusinessObjects.Resources.Resources.CantBeAccumulativeAccItHasEntries
			End If
			If AccountUsage.DraftEntries Then
				CHK_Ident.IsReadOnly = True
				Me.CheckBoxIdentInfo.Message = Me.CheckBoxIdentInfo.Message & If(Me.CheckBoxIdentInfo.Message = "", "", vbCrLf) & BusinessObjects.Resources.Resources.CantBeAccumulativeAccItHasDraftEntries
			End If
			If AccountUsage.Remainders Then
				CHK_Ident.IsReadOnly = True
				Me.CheckBoxIdentInfo.Message = Me.CheckBoxIdentInfo.Message & If(Me.CheckBoxIdentInfo.Message = "", "", vbCrLf) & BusinessObjects.Resources.Resources.CantBeAccumulativeAccItHasRems
			End If
		Else
			CHK_Ident.IsReadOnly = True
		End If

		' ByAnalytic1Caption is used as a format string. It is filled with the group's caption and
		' with ByAnalytic2Caption formatted by that same caption.
		If ParamsAnalyticsCount <> 0 Then
			ByAnalytic1Caption = BusinessObjects.Resources.Resources.CantBeByAnalyticAcc
			ByAnalytic2Caption = BusinessObjects.Resources.Resources.MakeItByAnalytic
			Analytic1Caption = BusinessObjects.Resources.Resources.AnalyticGroup1
		End If
		If ParamsAnalyticsCount = 2 Then
			Analytic2Caption = BusinessObjects.Resources.Resources.AnalyticGroup2
		End If


		'***************
		'*Analytic1****
		'******************
		If ParamsAnalyticsCount <> 0 Then
			CHK_Analytic1.IsReadOnly = False
			' Same pattern as the partner flag. A set flag is locked only by existing analytic-1
			' remainders, and an unset one follows the usage rules on leaves or stays locked on
			' non-leaves.
			If (Doc.Analytic1) Then
				Me.CheckBoxAnalytic1Info.MessageTitle = ""
				If BOS.CS.ExistAnalytic1RemByAccount(Doc.AccountCode) Then
					CHK_Analytic1.IsReadOnly = True
					Me.CheckBoxAnalytic1Info.Message = String.Format(BusinessObjects.Resources.Resources.RemsexistWithAnalytic1, Doc.AccountCode)
				End If
			Else
				If (Doc.Leaf) Then
					Me.CheckBoxAnalytic1Info.MessageTitle = String.Format(ByAnalytic1Caption, Analytic1Caption, String.Format(ByAnalytic2Caption, Analytic1Caption))
					If AccountUsage.MTRows Then
						CHK_Analytic1.IsReadOnly = True
						Me.CheckBoxAnalytic1Info.Message = BusinessObjects.Resources.Resources.ForAccountExistMTRows
					End If
					If AccountUsage.Entries Then
						CHK_Analytic1.IsReadOnly = True
						Me.CheckBoxAnalytic1Info.Message = Me.CheckBoxAnalytic1Info.Message & If(Me.CheckBoxAnalytic1Info.Message = "", "", vbCrLf) & BusinessObjects.Resources.Resources.CantBeAccumulativeAccItHasEntries
					End If
					If AccountUsage.DraftEntries Then
						CHK_Analytic1.IsReadOnly = True
						Me.CheckBoxAnalytic1Info.Message = Me.CheckBoxAnalytic1Info.Message & If(Me.CheckBoxAnalytic1Info.Message = "", "", vbCrLf) & BusinessObjects.Resources.Resources.CantBeAccumulativeAccItHasDraftEntries
					End If
					If AccountUsage.Remainders Then
						CHK_Analytic1.IsReadOnly = True
						Me.CheckBoxAnalytic1Info.Message = Me.CheckBoxAnalytic1Info.Message & If(Me.CheckBoxAnalytic1Info.Message = "", "", vbCrLf) & BusinessObjects.Resources.Resources.CantBeAccumulativeAccItHasRems
					End If
				Else
					CHK_Analytic1.IsReadOnly = True
				End If
			End If
		End If

		'***************
		'*Analytic2****
		'******************
		If ParamsAnalyticsCount = 2 Then
			CHK_Analytic2.IsReadOnly = False
			' Same rules as Analytic1, using analytic-2 remainders and the second group's caption.
			If (Doc.Analytic2) Then
				Me.CheckBoxAnalytic2Info.MessageTitle = ""
				If BOS.CS.ExistAnalytic2RemByAccount(Doc.AccountCode) Then
					CHK_Analytic2.IsReadOnly = True
					Me.CheckBoxAnalytic2Info.Message = String.Format(BusinessObjects.Resources.Resources.RemsexistWithAnalytic2, Doc.AccountCode)
				End If
			Else
				If (Doc.Leaf) Then
					Me.CheckBoxAnalytic2Info.MessageTitle = String.Format(ByAnalytic1Caption, Analytic2Caption, String.Format(ByAnalytic2Caption, Analytic2Caption))
					If AccountUsage.MTRows Then
						CHK_Analytic2.IsReadOnly = True
						Me.CheckBoxAnalytic2Info.Message = BusinessObjects.Resources.Resources.ForAccountExistMTRows
					End If
					If AccountUsage.Entries Then
						CHK_Analytic2.IsReadOnly = True
						Me.CheckBoxAnalytic2Info.Message = Me.CheckBoxAnalytic2Info.Message & If(Me.CheckBoxAnalytic2Info.Message = "", "", vbCrLf) & BusinessObjects.Resources.Resources.CantBeAccumulativeAccItHasEntries
					End If
					If AccountUsage.DraftEntries Then
						CHK_Analytic2.IsReadOnly = True
						Me.CheckBoxAnalytic2Info.Message = Me.CheckBoxAnalytic2Info.Message & If(Me.CheckBoxAnalytic2Info.Message = "", "", vbCrLf) & BusinessObjects.Resources.Resources.CantBeAccumulativeAccItHasDraftEntries
					End If
					If AccountUsage.Remainders Then
						CHK_Analytic2.IsReadOnly = True
						Me.CheckBoxAnalytic2Info.Message = Me.CheckBoxAnalytic2Info.Message & If(Me.CheckBoxAnalytic2Info.Message = "", "", vbCrLf) & BusinessObjects.Resources.Resources.CantBeAccumulativeAccItHasRems
					End If
				Else
					CHK_Analytic2.IsReadOnly = True
				End If
			End If
		End If

		' The code identifies the stored account, and ReLoadPersistableObject reloads by it, so it
		' is fixed once the account exists.
		TE_Code.IsReadOnly = True


		' Re-applies the parent's constraints to the type and off-balance controls while LoadMode
		' keeps the loaded type unless it is blank.
		ParentChanged()
		LoadMode = False

		SetFocusOnActivation = TE_Caption
	End Sub

	''' <summary>
	''' Loads the account and locks every control, including extension fields. ParentChanged is not
	''' called, so nothing is altered.
	''' </summary>
	Protected Overrides Sub OnView()
		MyBase.OnView()
		LoadMode = True
		LoadDataToControls()

		CHK_Leaf.IsReadOnly = True
		TE_Code.IsReadOnly = True
		TE_Caption.IsReadOnly = True
		DD_Type.IsReadOnly = True
		DD_Parent.IsReadOnly = True
		CHK_OffBalance.IsReadOnly = True
		CHK_Ident.IsReadOnly = True
		If ParamsAnalyticsCount <> 0 Then
			CHK_Analytic1.IsReadOnly = True
		End If
		If ParamsAnalyticsCount = 2 Then
			CHK_Analytic2.IsReadOnly = True
		End If
		CurrencyGrid.IsReadOnly = True

		If Doc.HasExtension Then
			SetExtensionUIReadOnly(True)
		End If
		LoadMode = False
	End Sub

	''' <summary>
	''' Copies Doc into the controls and clears every warning message, so OnEdit can append reasons
	''' to an empty text.
	''' </summary>
	Private Sub LoadDataToControls()
		With Doc
			CHK_Leaf.IsChecked = Not .Leaf
			CheckBoxLeafInfo.Message = ""

			TE_Code.EditValue = .AccountCode
			TE_Caption.EditValue = .Caption
			DD_Parent.Code = .ParentAcc
			DD_Type.Code = .Type
			CHK_OffBalance.IsChecked = .OffBalance
			CHK_Ident.IsChecked = .Ident
			If ParamsAnalyticsCount <> 0 Then
				CHK_Analytic1.IsChecked = .Analytic1
				CheckBoxAnalytic1Info.Message = ""
			End If
			If ParamsAnalyticsCount = 2 Then
				CHK_Analytic2.IsChecked = .Analytic2
				CheckBoxAnalytic2Info.Message = ""
			End If

			CheckBoxIdentInfo.Message = ""

			FillCurrencyTable()

			If .HasExtension Then
				LoadDataToExtensionControls()
			End If
		End With

	End Sub

	''' <summary>
	''' Thin event wrapper, so the same logic can run from the load methods too.
	''' </summary>
	Private Sub DD_Parent_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_Parent.EditValueChanged
		ParentChanged()
	End Sub
	''' <summary>
	''' An empty parent on an editable drop-down makes a root account. Outside LoadMode this clears
	''' the type, unticks off-balance and unlocks both. Otherwise the parent is looked up in the
	''' accounts cache, and nothing changes if it is not found.
	''' </summary>
	Private Sub ParentChanged()
		Dim ParCode As String = DD_Parent.Code
		If (String.IsNullOrWhiteSpace(ParCode) AndAlso Not DD_Parent.IsReadOnly) Then
			If Not LoadMode Then
				DD_Type.Code = ""
				DD_Type.IsReadOnly = False
				CHK_OffBalance.IsChecked = False
				CHK_OffBalance.IsReadOnly = False
			End If
		Else
			Dim aCacheItem As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(ParCode, True)
			If Not aCacheItem Is Nothing Then
				' Keeps the current type when isAcceptableAccountType accepts it under the
				' parent's type, and otherwise copies the parent's type.
				If Not SyntheticAccount.isAcceptableAccountType(DD_Type.Code, aCacheItem.Type) Then
					DD_Type.Code = aCacheItem.Type
				End If
				' Off-balance is always inherited from the parent and cannot be edited under one.
				CHK_OffBalance.IsChecked = aCacheItem.OffBalance
				CHK_OffBalance.IsReadOnly = True

				' Under a parent of type "1" or "2" the type is locked. Under "3" the type is
				' forced to "3" when the user changes the parent, or filled in when a loaded type
				' is blank, and stays editable.
				If aCacheItem.Type = "1" OrElse aCacheItem.Type = "2" Then
					DD_Type.IsReadOnly = True
				ElseIf aCacheItem.Type = "3" Then
					If (Not LoadMode AndAlso DD_Type.Code <> "3") OrElse
							(LoadMode AndAlso String.IsNullOrWhiteSpace(DD_Type.Code)) Then
						DD_Type.Code = aCacheItem.Type
					End If
					DD_Type.IsReadOnly = False
				End If
			End If
		End If
	End Sub

	Private Sub CHK_Leaf_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles CHK_Leaf.EditValueChanged
		LeafChanged()
	End Sub
	''' <summary>
	''' Ticking CHK_Leaf makes the account a non-leaf. It clears and disables the currencies, locks
	''' the parent, and clears and locks the partner and analytic flags. Unticking unlocks them all
	''' again.
	''' </summary>
	Private Sub LeafChanged()
		If CHK_Leaf.IsChecked Then
			CurrencyGrid.IsEnabled = False
			For Each R As CurrencyTableRow In Me.CurrencyTable
				R.IsCheckid = False
			Next
			' CurrencyTableRow raises no change notifications, so the grid shows the cleared ticks
			' only after this explicit refresh.
			CurrencyGrid.Grid.RefreshData()

			DD_Parent.IsReadOnly = True

			CHK_Ident.IsChecked = False
			CHK_Ident.IsReadOnly = True

			If ParamsAnalyticsCount <> 0 Then
				CHK_Analytic1.IsChecked = False
				CHK_Analytic1.IsReadOnly = True
			End If

			If ParamsAnalyticsCount = 2 Then
				CHK_Analytic2.IsChecked = False
				CHK_Analytic2.IsReadOnly = True
			End If

		Else
			CHK_Ident.IsReadOnly = False
			If ParamsAnalyticsCount <> 0 Then
				CHK_Analytic1.IsReadOnly = False
			End If

			If ParamsAnalyticsCount = 2 Then
				CHK_Analytic2.IsReadOnly = False
			End If
			CurrencyGrid.IsEnabled = True
			DD_Parent.IsReadOnly = False
		End If
	End Sub

	Protected Overrides Function AllowExportToXml() As Boolean
		Return True
	End Function

	''' <summary>
	''' Reverses LoadDataToControls. The code is trimmed, Leaf is inverted back, analytic flags are
	''' written only when their checkbox exists, and Currencies is rebuilt from the ticked rows.
	''' </summary>
	Protected Overrides Sub FillDocument(ByVal sr As StoreRequest)
		Dim NewAccount As String = TE_Code.Text.Trim()

		With Doc
			.AccountCode = NewAccount
			.Caption = TE_Caption.Text

			.Type = DD_Type.Code

			.ParentAcc = DD_Parent.Code
			.Leaf = Not CHK_Leaf.IsChecked
			.OffBalance = CHK_OffBalance.IsChecked
			.Ident = CHK_Ident.IsChecked
			If ParamsAnalyticsCount <> 0 Then
				.Analytic1 = CHK_Analytic1.IsChecked
			End If
			If ParamsAnalyticsCount = 2 Then
				.Analytic2 = CHK_Analytic2.IsChecked
			End If
			.Currencies.Clear()
			For Each R As CurrencyTableRow In CurrencyTable
				If (R.IsCheckid) Then
					.Currencies.Add(R.CurrencyCode)
				End If
			Next
			If .HasExtension Then
				FillExtension()
			End If
		End With
	End Sub

	''' <summary>
	''' Keeps the accounts list panel in step. A single matched row with an unchanged parent is
	''' updated in place. Any other case (a new account, a moved parent, zero or several matches)
	''' reloads the whole tree and refocuses the saved code. For example, renaming keeps the parent
	''' and takes the in-place path, while moving the account triggers a full refresh.
	''' </summary>
	Protected Overrides Sub AfterStore(ByVal sr As StoreRequest, ByVal isNewDocument As Boolean)
		Dim dvp As DataViewPanel = Settings.HostingEnvironment.FindDataViewPanel(dvpID)

		If Not dvp Is Nothing Then
			Dim doRefresTree As Boolean = True
			Dim mr As List(Of Object) = dvp.MatchedRows(Doc.AccountCode)
			If mr.Count = 1 Then
				Dim chp As BusinessObjects.Directories.ChartOfAccountsRow = mr(0)
				' chp comes from the panel and still holds the parent as it was before the save,
				' so a mismatch means the account moved.
				If chp.ParentAcc = Doc.ParentAcc Then
					doRefresTree = False
					dvp.Update(Doc.AccountCode, True)
				End If
			End If

			If doRefresTree Then
				dvp.Refresh(False)
				dvp.FocusRowByValue(Doc.AccountCode)
			End If
		End If
	End Sub

	''' <summary>
	''' Maps field names to their editors. Any name other than these four returns Nothing.
	''' </summary>
	Protected Overrides Function ControlByName(ByVal name As String) As Windows.Controls.Control
		Select Case name
			Case "Code"
				Return TE_Code
			Case "Type"
				Return DD_Type
			Case "Parent"
				Return DD_Parent
			Case "OffBalance"
				Return CHK_OffBalance
		End Select
		Return Nothing
	End Function

	''' <summary>
	''' Plain row for the currency grid. Its properties raise no change events, which is why
	''' LeafChanged has to refresh the grid by hand.
	''' </summary>
	Class CurrencyTableRow
		Public Property CurrencyCode As String = ""
		Public Property CurrencyName As String = ""
		Public Property IsCheckid As Boolean = False
	End Class
End Class
