' Maintains the measurement unit directory: a sorted list with add, copy, edit, view and delete
' through one shared edit dialog, plus a separate dialog that changes only a unit's code. Each
' save runs the provider call between BeginTrans and CommitTrans inside a dialog validation
' handler; on error that handler reports the exception and marks the dialog invalid so it stays
' open. The view also acts as a drop-down source that can add or edit a unit in place, and admins
' can import units from the eWayBills service. Grid actions are gated by the base AllowOperation,
' drop-down buttons by an access check made once in the constructor.
Imports System.Windows
Imports DevExpress.Xpf.Editors
Imports Quatavik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects

Namespace Directories
  Public Class QntUnitsDataView
    Inherits UI.DataView(Of BusinessObjects.Directories.QntUnitsRow, BusinessObjects.BusinessObjectsServer)

    ''' <summary>
    ''' True when the user passes the QntUnits access check in either the accountant or the
    ''' materials subsystem; set once in the constructor and returned by AddNewEnabled and
    ''' EditEnabled.
    ''' </summary>
    Private mAllowOperationWithAdditionButtons As Boolean

    Public Sub New()
      DataProvider = Main.BOS.Data.GetQntUnitsDataProvider

      mAllowOperationWithAdditionButtons = Main.BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.QntUnits, False) OrElse Main.BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.MaterialsSS, BusinessObjects.NavigationBarCommands.QntUnits, False)

      With Columns
        .Add("Code", Core.Resources.Code)
        .Add("Caption", Core.Resources.Name)
        .Add("Brief", Core.Resources.Brief)
        .Add("Fraction", Core.Resources.Fraction)
      End With
    End Sub

#Region "Overrides"

#Region "Common properties"
    Public Overrides Function Caption() As String
      Return Core.Resources.MeasureUnits
    End Function

    Public Overrides ReadOnly Property Name As String
      Get
        Return "QntUnits"
      End Get
    End Property

    Public Overrides ReadOnly Property HelpID As String
      Get
        Return "Accounting_Lists_Units"
      End Get
    End Property

    Public Overrides ReadOnly Property AllowAdd As Boolean
      Get
        Return AllowOperation
      End Get
    End Property

    Public Overrides ReadOnly Property AllowEdit As Boolean
      Get
        Return AllowOperation
      End Get
    End Property

    ''' <summary>
    ''' Viewing is never restricted, unlike add, edit, delete, copy and export, which all follow
    ''' AllowOperation.
    ''' </summary>
    Public Overrides ReadOnly Property AllowView As Boolean
      Get
        Return True
      End Get
    End Property

    Public Overrides ReadOnly Property AllowDelete As Boolean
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

    ''' <summary>
    ''' Default ascending sort by Code, applied only when the panel is not sorted yet.
    ''' </summary>
    Protected Overrides Sub BeforeLoadData(ByVal dvp As UI.DataViewPanel)
      With dvp
        If Not .IsSorted Then
          .ColumnSortOrder("Code") = DevExpress.Data.ColumnSortOrder.Ascending
        End If
      End With
    End Sub
#End Region

#Region "Context Edit functions"
    Public Overrides Sub Add()
      ShowEditDialog(DialogWindowMode.NewMode)
    End Sub

    ''' <summary>
    ''' A copy opens in NewMode with the focused row's values but an empty Code, so it is saved
    ''' through AddValidation as a new unit.
    ''' </summary>
    Public Overrides Sub CreateCopy()
      ShowEditDialog(DialogWindowMode.NewMode, True)
    End Sub

    Public Overrides Sub Edit()
      ShowEditDialog(DialogWindowMode.EditMode)
    End Sub

    Public Overrides Sub View()
      ShowEditDialog(DialogWindowMode.ViewMode)
    End Sub

    ''' <summary>
    ''' ValidateDelete runs before the confirmation prompt, so a unit that may not be deleted is
    ''' rejected without asking. The prompt defaults to No; on Yes the delete passes the row's TS
    ''' and the panel is updated for that code.
    ''' </summary>
    Public Overrides Sub Delete()
      If Not Main.CurrentViewPanel Is Nothing Then
        Dim r As BusinessObjects.Directories.QntUnitsRow = Main.CurrentViewPanel.FocusedRow
        If Not r Is Nothing Then
          With CType(DataProvider, BusinessObjects.Directories.QntUnitsDataProvider)
            .ValidateDelete(r.Code)
            If UI.MessageBox.Show(String.Format(Core.Resources.ConfRecordDel, r.Code), BusinessObjects.Common.CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
              Main.BOS.BeginTrans()
              .Delete(r.Code, r.TS)
              Main.BOS.CommitTrans()
              Main.CurrentViewPanel.Update(r.Code, True)
            End If
          End With
        End If
      End If
    End Sub
#End Region

    ''' <summary>
    ''' One exchange unit per row; Caption and Brief are trimmed, Code is copied unchanged.
    ''' </summary>
    Public Overrides Function PrepareToExport(ByVal row As BusinessObjects.Directories.QntUnitsRow) As Core.Exchange.ExchangeBase()
      Return {
        New BusinessObjects.Exchange.QuantityUnit() With {.Code = row.Code, .Name = row.Caption.Trim(),
                                                           .BriefName = row.Brief.Trim(),
                                                           .isFractional = row.Fraction, .UnitID = row.UnitID}}
    End Function

    ''' <summary>
    ''' Code-only editing needs AllowEdit and a focused row; the eWayBills import is offered to
    ''' admins whether or not a row is focused.
    ''' </summary>
    Protected Overrides Sub InitContextFunctions()
      If Not Main.CurrentViewPanel Is Nothing Then
        With Main.CurrentViewPanel
          If AllowEdit AndAlso Not IsNothing(.FocusedRow) Then
            .AddContextFunction("ContextFunctions", "EditOnlyCode", Core.Resources.EditCodeOfDirectories,
                                AddressOf myFuncEditOnlyCode, , , True, True)
          End If
          If Main.BOS.IsAdmin Then
            .AddContextFunction("ContextFunctions", "Import_eWayBillUnits", Core.GE.Resources.Import_eWayBillUnits,
                                AddressOf Import_eWayBillUnits, "RS_Logo_16.png", "RS_Logo_32.png", True, True)
          End If
        End With
      End If
    End Sub

    ''' <summary>
    ''' Runs the same ValidateDelete check before allowing a code change. OldCode is a read-only
    ''' drop-down backed by a new QntUnitsDataView, NewCode takes at most 3 characters like Code in
    ''' the edit dialog, and the row's TS is stored in dialog Properties for the validation handler.
    ''' </summary>
    Private Sub myFuncEditOnlyCode()
      If Not Main.CurrentViewPanel Is Nothing Then
        Dim row As BusinessObjects.Directories.QntUnitsRow = Main.CurrentViewPanel.FocusedRow
        If Not row Is Nothing Then
          CType(DataProvider, BusinessObjects.Directories.QntUnitsDataProvider).ValidateDelete(row.Code)
          Dim dialog As New UI.DialogWindow With {
            .Caption = Core.Resources.EditCodeOfDirectories & " - " & BusinessObjects.Resources.Resources.QntUnit}
          dialog.AddDropDownControl("OldCode", Core.Resources.OldCode, New QntUnitsDataView, True,
                                    False, False, True, -1).IsReadOnly = True
          Dim newCodeEdit = dialog.AddStringControl("NewCode", Core.Resources.NewCode, 3, True)
          dialog.Value("OldCode") = row.Code
          dialog.SetFocusOnActivation = newCodeEdit
          dialog.Properties.Add("TS", row.TS)
          AddHandler dialog.WindowValidation, AddressOf EditOnlyCodeValidation
          dialog.ShowDialog()
        End If
      End If
    End Sub

    ''' <summary>
    ''' Both codes are trimmed before comparing, so old "KG" and new " KG " count as equal and raise
    ''' NewCodeEqualToOldCode. That exception, like any provider failure, lands in the same Catch,
    ''' which reports it, keeps the dialog open and moves focus back to NewCode.
    ''' </summary>
    Private Sub EditOnlyCodeValidation(ByVal dialog As UI.DialogWindow, ByVal args As UI.DialogWindowValidationArgs)
      Try
        Dim provider As BusinessObjects.Directories.QntUnitsDataProvider = CType(DataProvider, BusinessObjects.Directories.QntUnitsDataProvider)
        Dim newCode As String = CStr(dialog.Value("NewCode")).Trim()
        Dim oldCode As String = CStr(dialog.Value("OldCode")).Trim()
        If newCode = oldCode Then
          Throw New ASException(Core.Resources.NewCodeEqualToOldCode)
        End If
        Main.BOS.BeginTrans()
        provider.EditOnlyQntUnitCode(oldCode, newCode, dialog.Properties("TS"))
        Main.BOS.CommitTrans()

        ' Refresh reloads the whole panel instead of calling Update with one code, since the code
        ' the row was keyed by has just changed.
        If Not Main.CurrentViewPanel Is Nothing Then Main.CurrentViewPanel.Refresh(False)
      Catch ex As Exception
        UI.Settings.ErrorHandler(ex)
        args.isValid = False
        args.SetFocusWhenInvalidSave = dialog.GetUIElement("NewCode")
      End Try
    End Sub
#End Region

#Region "Edit Dialog"
    ''' <summary>
    ''' Builds a single dialog for new, copy, edit and view. Code is read-only in edit and view, so
    ''' an existing unit's code can only change through EditOnlyCode; the other fields are read-only
    ''' only in view mode. Field limits are 3 for Code, 50 for Caption and 6 for Brief.
    ''' </summary>
    Private Sub ShowEditDialog(ByVal mode As DialogWindowMode, Optional ByVal forCreateCopy As Boolean = False)
      Dim row As BusinessObjects.Directories.QntUnitsRow = Nothing

      Dim dialog As New UI.DialogWindow With {
        .Caption = BusinessObjects.Resources.Resources.QntUnit, .Mode = mode, .HelpId = HelpID}

      Dim codeEdit As TextEditExt = dialog.AddStringControl("Code", Core.Resources.Code, 3, True)
      codeEdit.IsReadOnly = mode = DialogWindowMode.EditMode OrElse mode = DialogWindowMode.ViewMode
      AddHandler codeEdit.EditValueChanged, AddressOf CommonEventHandlers.TrimEditValueChanged
      Dim nameEdit As TextEditExt = dialog.AddStringControl("Caption", Core.Resources.Name, 50, True)
      nameEdit.IsReadOnly = mode = DialogWindowMode.ViewMode
      Dim briefEdit As TextEditExt = dialog.AddStringControl("Brief", Core.Resources.Brief, 6, True)
      briefEdit.IsReadOnly = mode = DialogWindowMode.ViewMode
      Dim fractionEdit = dialog.AddBooleanControl("Fraction", Core.Resources.Fraction)
      fractionEdit.IsReadOnly = mode = DialogWindowMode.ViewMode

      ' Edit, view and copy preload the focused row; with no panel or no focused row the fields
      ' stay empty.
      If mode = DialogWindowMode.EditMode OrElse mode = DialogWindowMode.ViewMode OrElse forCreateCopy Then
        If Main.CurrentViewPanel IsNot Nothing Then row = Main.CurrentViewPanel.FocusedRow
        If row IsNot Nothing Then
          If Not forCreateCopy Then dialog.Value("Code") = row.Code
          dialog.Value("Caption") = row.Caption
          dialog.Value("Brief") = row.Brief
          dialog.Value("Fraction") = row.Fraction
        End If
      End If

      ' View mode attaches no validation handler, so closing it saves nothing. Edit mode also
      ' keeps TS and UnitID from the loaded row for EditValidation and focuses the name, because
      ' Code cannot be edited there.
      If mode = DialogWindowMode.NewMode Then
        AddHandler dialog.WindowValidation, AddressOf AddValidation
      ElseIf mode = DialogWindowMode.EditMode Then
        If row IsNot Nothing Then
          dialog.Properties.Add("TS", row.TS)
          dialog.Properties.Add("UnitID", row.UnitID)
        End If
        AddHandler dialog.WindowValidation, AddressOf EditValidation
        dialog.SetFocusOnActivation = nameEdit
      End If

      dialog.ShowDialog()
    End Sub

    ''' <summary>
    ''' Saves a new unit from the dialog values and then updates the panel by the new code. On
    ''' failure the dialog stays open with focus on Code.
    ''' </summary>
    Private Sub AddValidation(ByVal dialog As UI.DialogWindow, ByVal args As UI.DialogWindowValidationArgs)
      Try
        Dim provider As BusinessObjects.Directories.QntUnitsDataProvider = CType(DataProvider, BusinessObjects.Directories.QntUnitsDataProvider)
        With dialog
          Dim code = .Value("Code")
          Main.BOS.BeginTrans()
          provider.Add(code, .Value("Caption"), .Value("Brief"), .Value("Fraction"))
          Main.BOS.CommitTrans()

          If Not Main.CurrentViewPanel Is Nothing Then Main.CurrentViewPanel.Update(code, True)
        End With
      Catch ex As Exception
        UI.Settings.ErrorHandler(ex)
        args.isValid = False
        args.SetFocusWhenInvalidSave = dialog.GetUIElement("Code")
      End Try
    End Sub

    ''' <summary>
    ''' Saves the edited fields with the UnitID and TS captured when the dialog opened. Unlike
    ''' AddValidation it marks the dialog invalid without moving focus.
    ''' </summary>
    Private Sub EditValidation(ByVal dialog As UI.DialogWindow, ByVal args As UI.DialogWindowValidationArgs)
      Try
        Dim provider As BusinessObjects.Directories.QntUnitsDataProvider = CType(DataProvider, BusinessObjects.Directories.QntUnitsDataProvider)
        With dialog
          Dim code = .Value("Code")
          Main.BOS.BeginTrans()
          provider.Edit(code, .Value("Caption"), .Value("Brief"), .Value("Fraction"), .Properties("UnitID"), .Properties("TS"))
          Main.BOS.CommitTrans()

          If Not Main.CurrentViewPanel Is Nothing Then Main.CurrentViewPanel.Update(code, True)
        End With
      Catch ex As Exception
        UI.Settings.ErrorHandler(ex)
        args.isValid = False
      End Try
    End Sub
#End Region

#Region "eWayBills"
    ''' <summary>
    ''' The client gets the user identity through the RSIdentityProvider callback and is disposed
    ''' when the Using block ends, after the progress dialog closes. If CheckServiceUser returns
    ''' False, nothing is imported and no message is shown.
    ''' </summary>
    Private Sub Import_eWayBillUnits()
      Dim service As New Core.UI.GE.GE.RSIdentityProvider
      Using client As New Core.GE.eWayBillsClient(Core.GE.eWayBillsClientBufferSize.Big, AddressOf service.GetRSIdentity)

        client.GetUserIdentity()
        If client.CheckServiceUser() Then
          Dim provider As BusinessObjects.Directories.QntUnitsDataProvider = CType(DataProvider, BusinessObjects.Directories.QntUnitsDataProvider)
          Dim dialog As New ProgressImportWayBillUnits(client, provider)
          dialog.ShowDialog()
          Dim importedCount As Integer = dialog.ImportedCount
          ' The panel is refreshed only when at least one unit was imported.
          If Not importedCount = 0 Then
            If Not Main.CurrentViewPanel Is Nothing Then Main.CurrentViewPanel.Refresh()
            ' Reports both counts taken from the dialog: units imported and units that failed.
            UI.MessageBox.Show(String.Format(Core.Resources.ImportCompletedWithErrors, importedCount, dialog.FailedCount),
                               Core.Resources.ImportSuccessfullyCompleted)
          Else
            UI.MessageBox.Show(Core.GE.Resources.NoDataForImport, Core.GE.Resources.Import_eWayBillUnits)
          End If
        End If
      End Using
    End Sub

#End Region

#Region "DropDown and AddNew supporting"

    Protected Overrides ReadOnly Property DropDownSupported As Boolean
      Get
        Return True
      End Get
    End Property

    ''' <summary>
    ''' Matches the 3-character limit of the Code field used in every dialog here.
    ''' </summary>
    Protected Overrides Function ValueMemberLength() As Short
      Return 3
    End Function

    Protected Overrides Function ValueMember(ByVal Index As Integer) As String
      Return Data(Index).Code
    End Function

    Protected Overrides Function CommentMember(ByVal Index As Integer) As String
      Return Data(Index).Caption
    End Function

    Protected Overrides ReadOnly Property AddNewSupported As Boolean
      Get
        Return True
      End Get
    End Property

    ''' <summary>
    ''' Drop-down add and edit buttons use the constructor's access result, not AllowOperation, so
    ''' they can be enabled even where grid actions are not.
    ''' </summary>
    Protected Overrides ReadOnly Property AddNewEnabled As Boolean
      Get
        Return mAllowOperationWithAdditionButtons
      End Get
    End Property

    Protected Overrides ReadOnly Property EditSupported As Boolean
      Get
        Return True
      End Get
    End Property

    Protected Overrides ReadOnly Property EditEnabled As Boolean
      Get
        Return mAllowOperationWithAdditionButtons
      End Get
    End Property

    ''' <summary>
    ''' Unlike the grid dialogs, this dialog has no validation handler: the unit is saved only after
    ''' ShowDialog returns True. On success Value and Comment receive the new code and caption and
    ''' the result is True. Cancelling, or any error, which is reported and not retried, returns
    ''' False.
    ''' </summary>
    Protected Overrides Function AddNew(ByRef Value As String, ByRef Comment As String, ByVal Owner As Window, ByVal Top As Double, ByVal Left As Double) As Boolean
      Try
        Dim dialog As New UI.DialogWindow With {.Owner = Owner,
                                                .Top = Top, .Left = Left, .Caption = BusinessObjects.Resources.Resources.QntUnit,
                                                .Mode = DialogWindowMode.NewMode, .HelpId = HelpID}
        With dialog
          .AddStringControl("Code", Core.Resources.Code, 3, True)
          .AddStringControl("Caption", Core.Resources.Name, 50, True)
          .AddStringControl("Brief", Core.Resources.Brief, 6, True)
          .AddBooleanControl("Fraction", Core.Resources.Fraction)

          If dialog.ShowDialog() Then
            Dim provider As BusinessObjects.Directories.QntUnitsDataProvider = CType(DataProvider, BusinessObjects.Directories.QntUnitsDataProvider)
            With dialog
              Dim code As String = .Value("Code")
              Dim unitCaption As String = .Value("Caption")
              Dim brief As String = .Value("Brief")
              Dim fraction As Boolean = .Value("Fraction")
              Main.BOS.BeginTrans()
              provider.Add(code, unitCaption, brief, fraction)
              Main.BOS.CommitTrans()
              Value = code
              Comment = unitCaption
              Return True
            End With
          End If
        End With
      Catch ex As Exception
        UI.Settings.ErrorHandler(ex)
      End Try
      Return False
    End Function

    ''' <summary>
    ''' Looks up the unit for the current Value in the cache; an unknown code returns False without
    ''' opening a dialog. Code is shown read-only, and the save uses the cached row's UnitID and TS,
    ''' so Value stays the same and only Comment is updated.
    ''' </summary>
    Protected Overrides Function Edit(ByRef Value As String, ByRef Comment As String, ByVal Owner As Window, ByVal Top As Double, ByVal Left As Double) As Boolean
      Try
        Dim textRow As BusinessObjects.Directories.QntUnitsRow = Main.BOS.Cache.QntUnits().GetQntUnitByCode(Value, True)
        If textRow Is Nothing Then Return False

        Dim dialog As New UI.DialogWindow With {.Owner = Owner,
                                                .Top = Top, .Left = Left, .Caption = BusinessObjects.Resources.Resources.QntUnit,
                                                .Mode = DialogWindowMode.EditMode, .HelpId = HelpID}
        With dialog
          Dim codeEdit As TextEditExt = .AddStringControl("Code", Core.Resources.Code, 3, True)
          codeEdit.EditValue = Value
          codeEdit.IsReadOnly = True
          .AddStringControl("Caption", Core.Resources.Name, 50, True).EditValue = textRow.Caption
          .AddStringControl("Brief", Core.Resources.Brief, 6, True).EditValue = textRow.Brief
          .AddBooleanControl("Fraction", Core.Resources.Fraction).EditValue = textRow.Fraction

          If dialog.ShowDialog() Then
            Dim provider As BusinessObjects.Directories.QntUnitsDataProvider = CType(DataProvider, BusinessObjects.Directories.QntUnitsDataProvider)
            With dialog
              Dim unitCaption As String = .Value("Caption")
              Dim brief As String = .Value("Brief")
              Dim fraction As Boolean = .Value("Fraction")
              Main.BOS.BeginTrans()
              provider.Edit(Value, unitCaption, brief, fraction, textRow.UnitID, textRow.TS)
              Main.BOS.CommitTrans()
              Comment = unitCaption
              Return True
            End With
          End If
        End With
      Catch ex As Exception
        UI.Settings.ErrorHandler(ex)
      End Try
      Return False
    End Function
#End Region

  End Class
End Namespace
