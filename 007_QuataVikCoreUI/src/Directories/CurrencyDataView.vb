' Presents the currency list as a grid with add, copy, edit, view, delete and code-change actions.
' The constructor's ShortMode drops the unit and small-change columns, and its other two arguments
' go unchanged to the currency data provider. Add, CreateCopy, Edit and View go through
' ShowEditDialog, which attaches AddValidation in NewMode or EditValidation in EditMode. Those
' handlers save through the provider inside BeginTrans/CommitTrans and then update the panel by
' currency code. Delete refuses the currency equal to the server's NCC value before consulting the
' provider.
Imports QuataVik.Core.Directories
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Layout.Core
Imports System.Windows
Imports DevExpress.Xpf.Editors

Namespace Directories
  Public Class CurrencyDataView
    Inherits DataView(Of CurrencyRow, BusinessObjectsServerBase)

    Private ShortMode As Boolean

    ''' <summary>
    ''' With ShortMode True only Curr and Caption columns appear, as in the read-only drop-down that
    ''' EditOnlyCode builds. The edit dialog shows UnitName and CentName regardless of this flag.
    ''' </summary>
    Public Sub New(ByVal ShortMode As Boolean, Optional ByVal bWithOutNCC As Boolean = False, Optional ByVal CurrString As String = "")
      MyBase.New()
      Me.ShortMode = ShortMode
      ' The provider must be a CurrencyDataProviderBase, because every save, delete and code
      ' change DirectCasts it to that type.
      DataProvider = Settings.HostingEnvironment().BOS().GetCurrencyDataProvider(bWithOutNCC, CurrString)

      With Columns
        .Add("Curr", My.Resources.Code)
        .Add("Caption", My.Resources.Name)
        If Not ShortMode Then
          .Add("UnitName", My.Resources.CurrencyUnit)
          .Add("CentName", My.Resources.SmallChange)
        End If
      End With
    End Sub

    Public Overrides Function Caption() As String
      Caption = My.Resources.Currencies
    End Function

    Public Overrides ReadOnly Property Name() As String
      Get
        Return "Currencies"
      End Get
    End Property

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
        ' The default Curr ascending sort is applied only when the panel has no sort yet.
        If Not .IsSorted Then .ColumnSortOrder("Curr") = DevExpress.Data.ColumnSortOrder.Ascending
      End With
    End Sub

    Public Overrides Sub Add()
      ShowEditDialog(DialogWindowMode.NewMode)
    End Sub

    Public Overrides Sub CreateCopy()
      ' A copy is a NewMode dialog prefilled from the focused row with Curr left empty, and it is
      ' saved through AddValidation.
      ShowEditDialog(DialogWindowMode.NewMode, True)
    End Sub

    Public Overrides Sub Edit()
      ShowEditDialog(DialogWindowMode.EditMode)
    End Sub

    Public Overrides Sub View()
      ShowEditDialog(DialogWindowMode.ViewMode)
    End Sub

    Public Overrides ReadOnly Property HelpID() As String
      Get
        ' Every system type other than Trade gets the accounting help topic, which ShowEditDialog
        ' also uses for the dialog.
        If SettingsHelper.SystemType() = SystemTypes.Trade Then
          Return "Purchases_Lists_OtherLists_Currencies"
        Else
          Return "Accounting_Lists_Currencies"
        End If
      End Get
    End Property

    Public Overrides Sub Delete()
      If Not (Settings.HostingEnvironment().CurrentViewPanel Is Nothing) Then
        Dim Curr As CurrencyRow = CType(Settings.HostingEnvironment().CurrentViewPanel.FocusedRow, CurrencyRow)

        If Not (Curr Is Nothing) Then
          ' The NCC currency is compared with the row's code as-is. On a match an ASException
          ' naming that code is thrown before ValidateDelete or the prompt run.
          If Curr.Curr = Settings.HostingEnvironment().BOS().NCC() Then
            Throw New QuataVik.Core.ASException(String.Format(My.Resources.UserCanntRemoveAMD, Settings.HostingEnvironment().BOS().NCC))
          End If
          Dim ProviderBase As CurrencyDataProviderBase = DirectCast(MyBase.DataProvider, CurrencyDataProviderBase)

          ' The provider check comes before the prompt, whose default button is No. The panel is
          ' updated only after the commit.
          ProviderBase.ValidateDelete(Curr.Curr)

          If MessageBox.Show(String.Format(My.Resources.ConfRecordDel, Curr.Curr), Settings.HostingEnvironment().ApplicationName(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
            Settings.HostingEnvironment().BOS().BeginTrans()
            ProviderBase.Delete(Curr.Curr, Curr.TS)
            Settings.HostingEnvironment().BOS().CommitTrans()

            Settings.HostingEnvironment().CurrentViewPanel.Update(Curr.Curr, True)
          End If
        End If
      End If
    End Sub

    ''' <summary>
    ''' Curr is limited to 3 characters and is editable only in NewMode. Caption takes 50
    ''' characters, and UnitName and CentName take 10 each. ViewMode attaches no handler, so it
    ''' never saves.
    ''' </summary>
    Private Sub ShowEditDialog(ByVal mode As DialogWindowMode, Optional ByVal forCreateCopy As Boolean = False)
      Dim row As CurrencyRow = Nothing
      Dim dialog As DialogWindow = New DialogWindow(Nothing)
      With dialog
        .Caption = My.Resources.Curr
        .HelpId = HelpID
        .Mode = mode

        .AddStringControl("Curr", My.Resources.Code, 3).IsReadOnly = (mode = DialogWindowMode.EditMode OrElse mode = DialogWindowMode.ViewMode)

        Dim edit As TextEditExt = .AddStringControl("Caption", My.Resources.Name, 50)
        edit.IsReadOnly = (mode = DialogWindowMode.ViewMode)

        .AddStringControl("UnitName", My.Resources.CurrencyUnit, 10, False).IsReadOnly = (mode = DialogWindowMode.ViewMode)
        .AddStringControl("CentName", My.Resources.SmallChange, 10, False).IsReadOnly = (mode = DialogWindowMode.ViewMode)

        ' In EditMode, ViewMode and copy the focused row fills the fields untrimmed. If no panel
        ' is current, row is Nothing and every field is set to an empty string.
        If mode = DialogWindowMode.EditMode OrElse mode = DialogWindowMode.ViewMode OrElse forCreateCopy Then
          If Not (Settings.HostingEnvironment().CurrentViewPanel Is Nothing) Then
            row = CType(Settings.HostingEnvironment().CurrentViewPanel.FocusedRow, CurrencyRow)
          End If

          If Not forCreateCopy Then .Value("Curr") = If(row Is Nothing, "", row.Curr)

          .Value("Caption") = If(row Is Nothing, "", row.Caption)
          .Value("UnitName") = If(row Is Nothing, "", row.UnitName)
          .Value("CentName") = If(row Is Nothing, "", row.CentName)
        End If

        ' Only EditMode stores TS, which EditValidation casts to Byte(). Focus starts in Caption
        ' because the code is read-only there.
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
    ''' Saves a new currency. Any exception goes to the host ErrorHandler, the save is marked
    ''' invalid and focus returns to the Curr field.
    ''' </summary>
    Private Sub AddValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
      Try
        Dim ProviderBase As CurrencyDataProviderBase = DirectCast(MyBase.DataProvider, CurrencyDataProviderBase)
        With dialog
          Dim Curr As String = .Value("Curr")

          Settings.HostingEnvironment().BOS().BeginTrans()
          ProviderBase.Add(Curr, .Value("Caption"), .Value("UnitName"), .Value("CentName"))
          Settings.HostingEnvironment().BOS().CommitTrans()

          If Not (Settings.HostingEnvironment().CurrentViewPanel Is Nothing) Then
            Settings.HostingEnvironment().CurrentViewPanel.Update(Curr, True)
          End If
        End With
      Catch ex As Exception
        Settings.HostingEnvironment().ErrorHandler(ex)
        args.isValid = False
        args.SetFocusWhenInvalidSave = dialog.GetUIElement("Curr")
      End Try
    End Sub

    ''' <summary>
    ''' Sends the TS captured at dialog open along with the edited values. On failure the save is
    ''' marked invalid but focus is not moved.
    ''' </summary>
    Private Sub EditValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
      Try
        Dim ProviderBase As CurrencyDataProviderBase = DirectCast(MyBase.DataProvider, CurrencyDataProviderBase)
        With dialog
          Dim Curr As String = .Value("Curr")

          Settings.HostingEnvironment().BOS().BeginTrans()
          ProviderBase.Edit(Curr, .Value("Caption"), .Value("UnitName"), .Value("CentName"), CType(.Properties("TS"), Byte()))
          Settings.HostingEnvironment().BOS().CommitTrans()

          If Not (Settings.HostingEnvironment().CurrentViewPanel Is Nothing) Then
            Settings.HostingEnvironment().CurrentViewPanel.Update(Curr, True)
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
        End With
      End If
    End Sub

    ''' <summary>
    ''' FocusedRow is read without a panel check, relying on the context command being offered only
    ''' with a focused row. ValidateDelete guards the code change just as it guards deletion.
    ''' </summary>
    Private Sub EditOnlyCode()
      Dim Curr As CurrencyRow = CType(Settings.HostingEnvironment().CurrentViewPanel.FocusedRow, CurrencyRow)
      If Not (Curr Is Nothing) Then
        Dim ProviderBase As CurrencyDataProviderBase = DirectCast(MyBase.DataProvider, CurrencyDataProviderBase)
        ProviderBase.ValidateDelete(Curr.Curr)

        Dim dialog As New DialogWindow(Nothing) With {.Caption = My.Resources.EditCodeOfDirectories + " - " + My.Resources.Curr}

        dialog.AddDropDownControl("OldCode", My.Resources.OldCode, New CurrencyDataView(True), True, False).IsReadOnly = True

        Dim edit As TextEditExt = dialog.AddStringControl("NewCode", My.Resources.NewCode, 3)
        dialog("OldCode") = Curr.Curr
        dialog.SetFocusOnActivation = edit
        dialog.Properties.Add("TS", Curr.TS)

        AddHandler dialog.WindowValidation, AddressOf EditOnlyCodeValidation

        dialog.ShowDialog()
      End If

    End Sub

    ''' <summary>
    ''' Codes are trimmed before comparing, so "AB " against "AB" raises NewCodeEqualToOldCode.
    ''' After the change the whole grid is refreshed because the key of the row changed.
    ''' </summary>
    Private Sub EditOnlyCodeValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
      Try
        Dim ProviderBase As CurrencyDataProviderBase = DirectCast(MyBase.DataProvider, CurrencyDataProviderBase)
        Dim NewCode As String = CType(dialog("NewCode"), String).Trim
        Dim OldCode As String = CType(dialog("OldCode"), String).Trim
        If NewCode = OldCode Then Throw New QuataVik.Core.ASException(My.Resources.NewCodeEqualToOldCode)
        Settings.HostingEnvironment().BOS().BeginTrans()
        ProviderBase.EditOnlyCurrencyCode(OldCode, NewCode, CType(dialog.Properties("TS"), Byte()))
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
    ''' Each row becomes a single-element array. Unlike the bank export, every field is trimmed
    ''' here, so trailing padding in the stored code does not reach the exchange object.
    ''' </summary>
    Public Overrides Function PrepareToExport(ByVal row As CurrencyRow) As QuataVik.Core.Exchange.ExchangeBase()
      Dim Result(0) As QuataVik.Core.Exchange.ExchangeBase
      Dim Index As Integer = 0
      Dim Currency As New QuataVik.Core.Exchange.Currency
      With Currency
        .CurrencyCode = row.Curr.Trim
        .Name = row.Caption.Trim
        .UnitName = row.UnitName.Trim
        .CentName = row.CentName.Trim
      End With
      Result(Index) = Currency
      Return Result
    End Function

#Region "Overrides DropDownSupported  valuemember commentmember "
    Protected Overrides ReadOnly Property DropDownSupported As Boolean
      Get
        Return True
      End Get
    End Property

    Protected Overrides Function ValueMemberLength() As Short
      ' 3 matches the Curr limit used in the edit and code-change dialogs.
      Return 3
    End Function

    Protected Overrides Function ValueMember(ByVal Index As Integer) As String
      ' The drop-down value is the currency code and the comment is Caption, both read by index
      ' from the loaded Data.
      Return Data(Index).Curr
    End Function

    Protected Overrides Function CommentMember(ByVal Index As Integer) As String
      Return Data(Index).Caption
    End Function
#End Region

  End Class

End Namespace
