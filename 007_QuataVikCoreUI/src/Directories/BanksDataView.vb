' Presents the bank list as a grid and runs its add, copy, edit, view, delete, code-change and B2B
' import actions. The constructor takes the banks data provider from the hosting environment and
' then builds the columns. Add, CreateCopy, Edit and View all go through ShowEditDialog, which
' builds a DialogWindow and attaches AddValidation or EditValidation. Those handlers write through
' the provider between BeginTrans and CommitTrans, then update the current view panel by bank
' code. The row's TS value travels with Delete, Edit and the code change so the provider receives
' it alongside the code.
Imports QuataVik.Core.Directories
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Layout.Core
Imports System.Windows
Imports System.Windows.Input
Imports DevExpress.Xpf.Editors
Imports QuataVik.Core.Application.Directories

Namespace Directories
  ''' <summary>
  ''' Lookup list of banks for browsing, editing and drop-downs. Its extra columns depend on the
  ''' localization: IBANCODE appears only for Armenia and SWIFTCODE only for Georgia.
  ''' </summary>
  Public Class BanksDataView
    Inherits DataView(Of BanksRow, BusinessObjectsServerBase)

    Public Sub New()
      MyBase.New()

      ' The provider is set before any action can run. Delete, the validation handlers and
      ' EditOnlyCode all DirectCast it to BanksDataProviderBase, so the object returned here must
      ' be of that type or those casts throw.
      DataProvider = Settings.HostingEnvironment().BOS().GetBanksDataProvider()

      With Columns
        .Add("Code", My.Resources.Code)
        .Add("Caption", My.Resources.Name)
        If SettingsHelper.Localization = Localizations.Armenia Then .Add("IBANCODE", My.Resources.IBANCODE)
        If SettingsHelper.Localization = Localizations.Georgia Then .Add("SWIFTCODE", My.Resources.SWIFTCODE)
      End With

    End Sub

    Public Overrides Function Caption() As String
      Caption = My.Resources.Banks
    End Function

    Public Overrides ReadOnly Property Name() As String
      Get
        Return "Banks"
      End Get
    End Property

    Public Overrides ReadOnly Property HelpID() As String
      Get
        ' Any system type other than Trade or MarketPlace falls through to the accounting topic.
        ' ShowEditDialog copies this value into the dialog's HelpId.
        If SettingsHelper.SystemType() = SystemTypes.Trade Then
          Return "Purchases_Lists_OtherLists_Banks"
        ElseIf SettingsHelper.SystemType() = SystemTypes.MarketPlace Then
          Return "Banks"
        Else
          Return "Accounting_Lists_Banks"
        End If
      End Get
    End Property

    ''' <summary>
    ''' Add, edit, delete, copy and export all follow the base AllowOperation flag, while viewing is
    ''' always permitted.
    ''' </summary>
    Public Overrides ReadOnly Property AllowAdd As Boolean
      Get
        Return AllowOperation
      End Get
    End Property

    Public Overrides ReadOnly Property AllowEdit() As Boolean
      Get
        Return AllowOperation
      End Get
    End Property

    Public Overrides ReadOnly Property AllowView() As Boolean
      Get
        Return True
      End Get
    End Property

    Public Overrides ReadOnly Property AllowDelete() As Boolean
      Get
        Return AllowOperation
      End Get
    End Property

    Public Overrides ReadOnly Property AllowCreateCopy As Boolean
      Get
        Return AllowOperation
      End Get
    End Property

    Public Overrides ReadOnly Property AllowExport As Boolean
      Get
        Return AllowOperation
      End Get
    End Property

    Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
      With dvp
        ' Code ascending is applied only when the panel has no sort yet, so a sort the user
        ' already chose is not replaced on load.
        If Not .IsSorted Then .ColumnSortOrder("Code") = DevExpress.Data.ColumnSortOrder.Ascending
      End With
    End Sub

    Public Overrides Sub Add()
      ShowEditDialog(DialogWindowMode.NewMode)
    End Sub

    Public Overrides Sub CreateCopy()
      ' A copy opens in NewMode with forCreateCopy set: the dialog is prefilled from the focused
      ' row except Code, and is saved through AddValidation as a new bank.
      ShowEditDialog(DialogWindowMode.NewMode, True)
    End Sub

    Public Overrides Sub Edit()
      ShowEditDialog(DialogWindowMode.EditMode)
    End Sub

    Public Overrides Sub View()
      ShowEditDialog(DialogWindowMode.ViewMode)
    End Sub

    Public Overrides Sub Delete()
      ' Without a current panel or a focused row, Delete does nothing.
      If Not (Settings.HostingEnvironment().CurrentViewPanel Is Nothing) Then
        Dim Bank As BanksRow = Settings.HostingEnvironment().CurrentViewPanel.FocusedRow

        If Not (Bank Is Nothing) Then
          Dim ProviderBase As BanksDataProviderBase = DirectCast(MyBase.DataProvider, BanksDataProviderBase)

          ' ValidateDelete is called before the user is asked. The prompt's default button is No,
          ' and the provider Delete runs only on an explicit Yes.
          ProviderBase.ValidateDelete(Bank.Code)
          If MessageBox.Show(String.Format(My.Resources.ConfRecordDel, Bank.Code), Settings.HostingEnvironment().ApplicationName(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
            Settings.HostingEnvironment().BOS().BeginTrans()
            ProviderBase.Delete(Bank.Code, Bank.TS)
            Settings.HostingEnvironment().BOS().CommitTrans()
            ' The panel update with the code and True happens only after the commit returns.
            Settings.HostingEnvironment().CurrentViewPanel.Update(Bank.Code, True)
          End If
        End If
      End If
    End Sub

    ''' <summary>
    ''' The same dialog serves all four modes. The mode decides which fields are read-only, whether
    ''' fields are prefilled from the focused row, and which handler is attached. ViewMode attaches
    ''' none, so nothing is saved from it.
    ''' </summary>
    Private Sub ShowEditDialog(ByVal mode As DialogWindowMode, Optional ByVal forCreateCopy As Boolean = False)
      Dim row As BanksRow = Nothing
      Dim dialog As DialogWindow = New DialogWindow(Nothing)
      With dialog
        .Caption = My.Resources.Bank
        .Mode = mode
        .HelpId = HelpID

        ' Code is typed only in NewMode, including copies. Changing an existing code goes through
        ' EditOnlyCode instead.
        .AddStringControl("Code", My.Resources.Code, CommonConstants.LenBank).IsReadOnly = (mode = DialogWindowMode.EditMode OrElse mode = DialogWindowMode.ViewMode)

        Dim edit As TextEditExt = .AddStringControl("Caption", My.Resources.Name, 255)
        edit.IsReadOnly = (mode = DialogWindowMode.ViewMode)

        ' IBANCODE accepts 2 characters and SWIFTCODE up to 11. The handlers repeat the same
        ' localization checks, so a field that is not shown reaches the provider as an empty
        ' string.
        If SettingsHelper.Localization = Localizations.Armenia Then .AddStringControl("IBANCODE", My.Resources.IBANCODE, 2).IsReadOnly = (mode = DialogWindowMode.ViewMode)
        If SettingsHelper.Localization = Localizations.Georgia Then .AddStringControl("SWIFTCODE", My.Resources.SWIFTCODE, 11, False).IsReadOnly = (mode = DialogWindowMode.ViewMode)

        ' For a copy the row is read even though the mode is NewMode. If no panel is current, row
        ' stays Nothing and every prefilled field gets an empty string.
        If mode = DialogWindowMode.EditMode OrElse mode = DialogWindowMode.ViewMode OrElse forCreateCopy Then
          If Not (Settings.HostingEnvironment().CurrentViewPanel Is Nothing) Then
            row = CType(Settings.HostingEnvironment().CurrentViewPanel.FocusedRow, BanksRow)
          End If

          If Not forCreateCopy Then .Value("Code") = If(row Is Nothing, "", row.Code)
          .Value("Caption") = If(row Is Nothing, "", row.Caption)
          If SettingsHelper.Localization = Localizations.Armenia Then .Value("IBANCODE") = If(row Is Nothing, "", row.IBANCODE)
          If SettingsHelper.Localization = Localizations.Georgia Then .Value("SWIFTCODE") = If(row Is Nothing, "", row.SWIFTCODE.Trim)
        End If

        ' Only EditMode stores the row's TS in the dialog properties, which EditValidation later
        ' casts to Byte(). Focus starts in Caption because Code is read-only there.
        If mode = DialogWindowMode.NewMode Then
          AddHandler .WindowValidation, AddressOf AddValidation
        ElseIf mode = DialogWindowMode.EditMode Then
          If Not (row Is Nothing) Then .Properties.Add("TS", row.TS)
          AddHandler .WindowValidation, AddressOf EditValidation
          .SetFocusOnActivation = edit
        End If

        .ShowDialog()
      End With
      dialog = Nothing
    End Sub

    ''' <summary>
    ''' Runs when a new bank is saved. Any exception from the provider or the transaction calls goes
    ''' to the host ErrorHandler, the save is marked invalid and focus moves to the Code field.
    ''' </summary>
    Private Sub AddValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
      Try
        Dim ProviderBase As BanksDataProviderBase = DirectCast(MyBase.DataProvider, BanksDataProviderBase)
        With dialog
          Dim Code As String = .Value("Code")

          Dim BankCode As String = ""
          Dim SwiftCode As String = ""

          If SettingsHelper.Localization = Localizations.Armenia Then
            BankCode = .Value("IBANCODE")
          End If

          If SettingsHelper.Localization = Localizations.Georgia Then
            SwiftCode = .Value("SWIFTCODE")
          End If

          Settings.HostingEnvironment().BOS().BeginTrans()
          ProviderBase.Add(Code, .Value("Caption"), BankCode, SwiftCode)
          Settings.HostingEnvironment().BOS().CommitTrans()

          ' The panel is touched only after a successful commit, so a failed add leaves the grid
          ' unchanged.
          If Not (Settings.HostingEnvironment().CurrentViewPanel Is Nothing) Then
            Settings.HostingEnvironment().CurrentViewPanel.Update(Code, True)
          End If
        End With
      Catch ex As Exception
        Settings.HostingEnvironment().ErrorHandler(ex)
        args.isValid = False
        args.SetFocusWhenInvalidSave = dialog.GetUIElement("Code")
      End Try
    End Sub

    ''' <summary>
    ''' Follows the same flow as AddValidation but calls Edit with the TS captured when the dialog
    ''' opened. On failure, focus is not moved.
    ''' </summary>
    Private Sub EditValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
      Try
        Dim ProviderBase As BanksDataProviderBase = DirectCast(MyBase.DataProvider, BanksDataProviderBase)
        With dialog
          Dim Code As String = .Value("Code")

          Dim BankCode As String = ""
          Dim SwiftCode As String = ""

          If SettingsHelper.Localization = Localizations.Armenia Then
            BankCode = .Value("IBANCODE")
          End If

          If SettingsHelper.Localization = Localizations.Georgia Then
            SwiftCode = .Value("SWIFTCODE")
          End If

          Settings.HostingEnvironment().BOS().BeginTrans()
          ProviderBase.Edit(Code, .Value("Caption"), BankCode, SwiftCode, CType(.Properties("TS"), Byte()))
          Settings.HostingEnvironment().BOS().CommitTrans()

          If Not (Settings.HostingEnvironment().CurrentViewPanel Is Nothing) Then
            Settings.HostingEnvironment().CurrentViewPanel.Update(Code, True)
          End If
        End With
      Catch ex As Exception
        Settings.HostingEnvironment().ErrorHandler(ex)
        args.isValid = False
      End Try
    End Sub

    Protected Overrides Sub InitContextFunctions()
      If Not (Settings.HostingEnvironment().CurrentViewPanel Is Nothing) Then
        With Settings.HostingEnvironment().CurrentViewPanel
          ' Code change is offered only in Accountant, only with a focused row, and only when
          ' editing is allowed.
          If SettingsHelper.SystemType = SystemTypes.Accountant AndAlso
             Not IsNothing(.FocusedRow) AndAlso
             AllowEdit Then
            .AddContextFunction("ContextFunctions", "EditOnlyCode", My.Resources.EditCodeOfDirectories, AddressOf EditOnlyCode, "", "", True, True)
          End If

          ' The B2B import is offered only for the Georgian localization in these three system
          ' types.
          If SettingsHelper.SystemType.Inlist(SystemTypes.Accountant, SystemTypes.Trade, SystemTypes.MarketPlace) _
          AndAlso SettingsHelper.Localization = Localizations.Georgia Then
            .AddContextFunction("ContextFunctions", "ImportBanksFromB2B", My.Resources.ImportFromB2B, AddressOf ImportBanksFromB2B, "cloud_16.png", "", True, True)
          End If
        End With
      End If
    End Sub

    ''' <summary>
    ''' The wait cursor covers only the provider call, which fills inserted and updated by
    ''' reference. The grid refreshes only when at least one bank changed. The summary is shown even
    ''' for 0 inserted and 0 updated.
    ''' </summary>
    Private Sub ImportBanksFromB2B()
      Mouse.OverrideCursor = Cursors.Wait
      Dim inserted As Integer, updated As Integer
      Settings.HostingEnvironment().BOS().CSBase.ImportBanksFromB2B(inserted, updated)
      Mouse.OverrideCursor = Nothing

      If Not (Settings.HostingEnvironment().CurrentViewPanel Is Nothing) AndAlso (inserted > 0 OrElse updated > 0) Then
        Settings.HostingEnvironment().CurrentViewPanel.Refresh(False)
      End If
      MessageBox.Show(String.Format(My.Resources.ImportedOrUpdatedBanks, inserted, updated), My.Resources.ImportFromB2B, MessageBoxButton.OK)
    End Sub

    ''' <summary>
    ''' This reads FocusedRow without checking the panel, relying on InitContextFunctions having
    ''' offered the command only when a panel and a focused row exist. ValidateDelete runs first, so
    ''' a code change passes the same provider check as deleting the bank.
    ''' </summary>
    Private Sub EditOnlyCode()
      Dim Bank As BanksRow = CType(Settings.HostingEnvironment().CurrentViewPanel.FocusedRow, BanksRow)
      If Not (Bank Is Nothing) Then
        Dim ProviderBase As BanksDataProviderBase = DirectCast(MyBase.DataProvider, BanksDataProviderBase)
        ProviderBase.ValidateDelete(Bank.Code)

        Dim dialog As New DialogWindow(Nothing) With {.Caption = My.Resources.EditCodeOfDirectories + " - " + My.Resources.Bank}

        ' The old code is shown in a read-only bank drop-down backed by a fresh BanksDataView, and
        ' the focused code is assigned to it below.
        dialog.AddDropDownControl("OldCode", My.Resources.OldCode, New BanksDataView(), True, False).IsReadOnly = True

        Dim edit As TextEditExt = dialog.AddStringControl("NewCode", My.Resources.NewCode, CommonConstants.LenBank)
        dialog("OldCode") = Bank.Code
        dialog.SetFocusOnActivation = edit
        dialog.Properties.Add("TS", Bank.TS)

        AddHandler dialog.WindowValidation, AddressOf EditOnlyCodeValidation

        dialog.ShowDialog()
      End If

    End Sub

    ''' <summary>
    ''' Both codes are trimmed before comparing, so "AB " and "AB" count as equal and raise
    ''' NewCodeEqualToOldCode. Afterwards the grid is fully refreshed rather than updated by code,
    ''' since the row's key changed.
    ''' </summary>
    Private Sub EditOnlyCodeValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
      Try
        Dim ProviderBase As BanksDataProviderBase = DirectCast(MyBase.DataProvider, BanksDataProviderBase)
        Dim NewCode As String = CType(dialog("NewCode"), String).Trim
        Dim OldCode As String = CType(dialog("OldCode"), String).Trim
        If NewCode = OldCode Then Throw New QuataVik.Core.ASException(My.Resources.NewCodeEqualToOldCode)
        Settings.HostingEnvironment().BOS().BeginTrans()
        ProviderBase.EditOnlyBankCode(OldCode, NewCode, CType(dialog.Properties("TS"), Byte()))
        Settings.HostingEnvironment().BOS().CommitTrans()
        If Not (Settings.HostingEnvironment().CurrentViewPanel Is Nothing) Then
          Settings.HostingEnvironment().CurrentViewPanel.Refresh(False)
        End If
      Catch ex As Exception
        Settings.HostingEnvironment().ErrorHandler(ex)
        args.isValid = False
        args.SetFocusWhenInvalidSave = dialog.GetUIElement("NewCode")
      End Try
    End Sub

    ''' <summary>
    ''' Each row becomes a one-element array. IBANCODE and SWIFTCODE are both copied whatever the
    ''' localization, and none of the fields is trimmed.
    ''' </summary>
    Public Overrides Function PrepareToExport(ByVal row As BanksRow) As QuataVik.Core.Exchange.ExchangeBase()
      Dim Result(0) As QuataVik.Core.Exchange.ExchangeBase
      Dim Index As Integer = 0
      Dim Bank As New QuataVik.Core.Exchange.Bank
      With Bank
        .Code = row.Code
        .Name = row.Caption
        .IBANCODE = row.IBANCODE
        .SWIFTCODE = row.SWIFTCODE
      End With
      Result(Index) = Bank
      Return Result
    End Function

#Region "Overrides DropDownSupported  valuemember commentmember "
    Protected Overrides ReadOnly Property DropDownSupported As Boolean
      Get
        Return True
      End Get
    End Property

    ''' <summary>
    ''' For drop-downs, Code is the value and Caption the comment, read by index from the loaded
    ''' Data. The value length equals the LenBank limit of the Code field.
    ''' </summary>
    Protected Overrides Function ValueMemberLength() As Short
      Return CommonConstants.LenBank
    End Function

    Protected Overrides Function ValueMember(ByVal Index As Integer) As String
      Return Data(Index).Code
    End Function

    Protected Overrides Function CommentMember(ByVal Index As Integer) As String
      Return Data(Index).Caption
    End Function
#End Region

  End Class

End Namespace
