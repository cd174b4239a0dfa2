' Shows partner groups as a grid and as a drop-down list, with dialogs to add, copy, edit, view,
' delete and re-code a group. Every write casts DataProvider to PartnerGroupDataProvider and runs
' between BOS.BeginTrans and BOS.CommitTrans, and the current view panel is then updated or
' refreshed. The grid dialogs save inside WindowValidation handlers, so a failed save keeps the
' dialog open. The drop-down AddNew and Edit save only after ShowDialog returns True. New codes
' are prefilled from BOS.Params.NextPartGroup, and each successful add moves that counter on.
Imports System.Windows
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core.UI
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.WPFClient.Directories.PartnerGroup

Namespace Directories
Public Class PartnerGroupDataView
    Inherits DataView(Of PartnerGroupRow, BusinessObjectsServer)
    ''' <summary>
    ''' Set once in the constructor. It is passed to the data provider and picks the CodeForTree or
    ''' the Code column.
    ''' </summary>
    Private mShowAsTree As Boolean
    ''' <summary>
    ''' Read once at construction, so AddNewEnabled and EditEnabled do not see access changes made
    ''' while this view exists.
    ''' </summary>
    Private mAllowOperationWithAdditionButtons As Boolean
    ''' <summary>
    ''' ParentAccount goes only to the data provider. The parent drop-downs built below always use
    ''' an empty ParentAccount with tree mode on.
    ''' </summary>
    Public Sub New(Optional ParentAccount As String = "", Optional ShowAsTree As Boolean = True)
        MyBase.New()
        mShowAsTree = ShowAsTree
        mAllowOperationWithAdditionButtons = BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.PartGroups, False)
        Me.DataProvider = BOS.Data.GetPartnerGroupDataProvider(ParentAccount, mShowAsTree)
        With Me.Columns
            If mShowAsTree Then
                ' Only the displayed column changes in tree mode. All lookups and writes below
                ' still use row.Code.
                .Add("CodeForTree", QuataVik.Core.Resources.Code)
            Else
                .Add("Code", QuataVik.Core.Resources.Code)
            End If
            .Add("Caption", QuataVik.Core.Resources.Name)
            .Add("Parent", QuataVik.Core.Resources.Parent)
        End With
    End Sub

    Public Overrides ReadOnly Property Name As String
        Get
            Return "PartTypes"
        End Get
    End Property
    Public Overrides Function Caption() As String
        Return QuataVik.Core.Resources.PartnersGroups
    End Function
    Public Overrides ReadOnly Property HelpID As String
        Get
            Return "Accounting_Lists_PartnerTypes"
        End Get
    End Property
    ''' <summary>
    ''' AllowAdd, AllowEdit, AllowCreateCopy, AllowDelete and AllowExport all return
    ''' AllowOperation(), while AllowView is always True.
    ''' </summary>
    Public Overrides ReadOnly Property AllowAdd As Boolean
        Get
            Return AllowOperation()
        End Get
    End Property
    Public Overrides ReadOnly Property AllowEdit As Boolean
        Get
            Return AllowOperation()
        End Get
    End Property
    Public Overrides ReadOnly Property AllowView As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property AllowCreateCopy As Boolean
        Get
            Return AllowOperation()
        End Get
    End Property
    Public Overrides ReadOnly Property AllowDelete As Boolean
        Get
            Return AllowOperation()
        End Get
    End Property
    Public Overrides Sub Add()
        ShowStandardEditDialog(DialogWindowMode.NewMode, False)
    End Sub
    ''' <summary>
    ''' Uses NewMode like Add, but the True flag copies Caption and Parent from the focused row and
    ''' leaves Code at the next free number.
    ''' </summary>
    Public Overrides Sub CreateCopy()
        ShowStandardEditDialog(DialogWindowMode.NewMode, True)
    End Sub
    Public Overrides Sub Edit()
        ShowStandardEditDialog(DialogWindowMode.EditMode, False)
    End Sub
    Public Overrides Sub View()
        ShowStandardEditDialog(DialogWindowMode.ViewMode, False)
    End Sub
    ''' <summary>
    ''' Has no Try block, so any exception from validation, delete or commit goes to the caller.
    ''' </summary>
    Public Overrides Sub Delete()
        If IsNothing(CurrentViewPanel) Then Exit Sub
        Dim row As PartnerGroupRow = CurrentViewPanel.FocusedRow
        If IsNothing(row) Then Exit Sub
        Dim provider As PartnerGroupDataProvider = DirectCast(DataProvider, PartnerGroupDataProvider)
        Dim code As String = row.Code
        ' Runs before the confirmation prompt, so a group that fails delete validation is rejected
        ' before the user is asked.
        provider.ValidateDelete(code)
        ' No is the default button, and any answer other than Yes cancels the delete.
        If QuataVik.Core.UI.MessageBox.Show(String.Format(QuataVik.Core.Resources.ConfRecordDel, code.Trim), CommonConst.ProgramName(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) <> MessageBoxResult.Yes Then Exit Sub
        BOS.BeginTrans()
        ' The row's TS is passed with the code so the provider can compare it with the stored row.
        provider.Delete(code, row.TS)
        BOS.CommitTrans()

        CurrentViewPanel.Update(code, True)
    End Sub
    ''' <summary>
    ''' Builds one dialog for the New, Copy, Edit and View modes, and the mode decides the prefilled
    ''' fields. For example, copying a row with Caption "Retail" and Parent "00003" fills Code from
    ''' NextPartGroup, Caption with "Retail", and Parent with "00003" only when the cache still
    ''' finds that group.
    ''' </summary>
    Private Sub ShowStandardEditDialog(mode As DialogWindowMode, Optional forCreateCopy As Boolean = False)
        Dim row As PartnerGroupRow = Nothing
        Dim myDataProvider = DirectCast(DataProvider, PartnerGroupDataProvider)
        Dim dialog As New DialogWindow(Nothing)
        dialog.Caption = QuataVik.Accountant.BusinessObjects.Resources.Resources.PartnerGroup
        dialog.Mode = mode
        dialog.HelpId = HelpID
        With dialog
            Dim editCode As TextEditExt = .AddStringControl("Code", QuataVik.Core.Resources.Code, 5, True, False)
            Dim editName As TextEditExt
            With editCode
                ' Code can be typed only in NewMode, which includes Copy. Edit and View show the
                ' existing code without letting it change.
                .IsReadOnly = (mode = DialogWindowMode.EditMode Or mode = DialogWindowMode.ViewMode)
                If mode = DialogWindowMode.NewMode Then
                    .EditValue = BOS.Params.NextPartGroup
                    ' The trim handler is attached only for new records, the only case where Code
                    ' is editable.
                    AddHandler editCode.EditValueChanged, AddressOf CommonEventHandlers.TrimEditValueChanged
                End If
            End With
            editName = .AddStringControl("Caption", QuataVik.Core.Resources.Name, 50, True, False)
            editName.IsReadOnly = (mode = DialogWindowMode.ViewMode)
            ' The Parent picker is a fresh tree-mode instance of this view, so it lists groups and
            ' offers its own add and edit buttons.
            .AddDropDownControl("Parent", QuataVik.Core.Resources.Parent, New PartnerGroupDataView("", True), False, False, False, True, -1)

            If (mode = DialogWindowMode.EditMode Or mode = DialogWindowMode.ViewMode Or forCreateCopy) Then
                If Not IsNothing(CurrentViewPanel) Then
                    row = CurrentViewPanel.FocusedRow
                End If
                If Not IsNothing(row) Then
                    Dim parent As String = ""
                    ' The parent is looked up through the cache. If the code is blank or the cache
                    ' no longer has it, the Parent field stays empty.
                    If Not String.IsNullOrWhiteSpace(row.Parent) Then
                        Dim parentRow = BOS.Cache.PartnerGroup.GetPartnerGroupByCode(row.Parent)
                        If Not IsNothing(parentRow) Then
                            parent = parentRow.Code
                        End If
                    End If
                    ' When copying, Code keeps the NextPartGroup value set above instead of the
                    ' source row's code.
                    If Not forCreateCopy Then dialog.Value("Code") = row.Code
                    dialog.Value("Caption") = row.Caption
                    dialog.Value("Parent") = parent
                End If
            ElseIf Not IsNothing(CurrentViewPanel) AndAlso Not IsNothing(CurrentViewPanel.FocusedRow) Then
                row = CurrentViewPanel.FocusedRow
                If Not IsNothing(row) Then
                    dialog.Value("Parent") = row.Code
                    dialog.Value("Caption") = row.Caption
                End If
            End If
            ' Only New and Edit attach a validation handler, so ViewMode has no save logic.
            If mode = DialogWindowMode.NewMode Then
                AddHandler .WindowValidation, AddressOf AddStandardValidation
            ElseIf mode = DialogWindowMode.EditMode Then
                If Not IsNothing(row) Then
                    ' TS and ParentOld are stored only when a row was found.
                    ' EditStandardValidation reads both back from Properties.
                    .Properties.Add("TS", row.TS)
                    .Properties.Add("ParentOld", row.Parent)
                End If
                AddHandler .WindowValidation, AddressOf EditStandardValidation
                ' Focus goes to the name because Code is read-only in EditMode.
                .SetFocusOnActivation = editName
            End If
            .ShowDialog()
        End With
    End Sub

    ''' <summary>
    ''' Runs when the user saves a new group. The insert and the counter update share one
    ''' transaction. On any exception the error is shown, isValid is set to False so the dialog
    ''' stays open, and focus moves to Code.
    ''' </summary>
    Private Sub AddStandardValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
        Try
            Dim myDataProvider = DirectCast(DataProvider, PartnerGroupDataProvider)
            With dialog
                Dim code As String = .Value("Code")
                Dim groupName As String = .Value("Caption")
                ' Only Parent is trimmed here. Code and Caption go to the provider as entered.
                Dim parent As String = .Value("Parent").Trim

                BOS.BeginTrans()
                myDataProvider.Add(code, groupName, parent)
                ' The next number comes from the code just saved, not from the old counter. If the
                ' user types a different code, the sequence continues from that code, and the 5
                ' matches the Code field's maximum length.
                BOS.Params.NextPartGroup = StringExtension.NextDocNum(code, 5)
                BOS.CommitTrans()

                If Not IsNothing(CurrentViewPanel) Then
                    CurrentViewPanel.Refresh(False)
                End If
            End With
        Catch ex As Exception
            Settings.ErrorHandler(ex)
            args.isValid = False
            args.SetFocusWhenInvalidSave = dialog.GetUIElement("Code")
        End Try
    End Sub


    ''' <summary>
    ''' Saves an edit and passes the old parent and the timestamp saved when the dialog opened.
    ''' Failures keep the dialog open, but no focus target is set.
    ''' </summary>
    Private Sub EditStandardValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
        Try
            Dim myDataProvider = DirectCast(DataProvider, PartnerGroupDataProvider)
            With dialog
                Dim code As String = .Value("Code")
                Dim groupName As String = .Value("Caption")
                Dim parent As String = .Value("Parent").Trim
                ' ParentOld and TS come from Properties, which ShowStandardEditDialog fills in
                ' EditMode.
                Dim old_parent As String = DirectCast(dialog.Properties("ParentOld"), String).Trim
                Dim oldTS() As Byte = dialog.Properties("TS")

                BOS.BeginTrans()
                myDataProvider.Edit(code, groupName, parent, old_parent, oldTS)
                BOS.CommitTrans()

                If Not IsNothing(CurrentViewPanel) Then
                    ' If the parent is unchanged, the row is updated in place. A new parent can
                    ' move the row in the tree, so the view is reloaded instead.
                    If old_parent = parent.Trim Then
                        CurrentViewPanel.Update(code, True)
                    Else
                        CurrentViewPanel.Refresh(False)
                        Dim FocusByValue As Boolean = True
                        ' After the reload, if exactly one row matches the code and its Parent
                        ' equals the new parent, it is updated in place. Otherwise the panel is
                        ' refreshed again and the row is focused by its code. For example, moving
                        ' "00012" from "00003" to "00007" takes the in-place path only when one
                        ' matching row already shows Parent "00007".
                        Dim DataList As List(Of Object) = CurrentViewPanel.MatchedRows(code)
                        If DataList.Count = 1 Then
                            If DirectCast(DataList(0), PartnerGroupRow).Parent.Trim = parent.Trim Then
                                FocusByValue = False
                                CurrentViewPanel.Update(code, True)
                            End If
                        End If
                        If FocusByValue Then
                            CurrentViewPanel.Refresh(False)
                            CurrentViewPanel.FocusRowByValue(code)
                        End If
                    End If
                End If
            End With
        Catch ex As Exception
            Settings.ErrorHandler(ex)
            args.isValid = False
        End Try
    End Sub

    ''' <summary>
    ''' The Edit Code context entry is offered only when a row is focused and AllowEdit is True.
    ''' </summary>
    Protected Overrides Sub InitContextFunctions()
        If Not IsNothing(CurrentViewPanel) Then
            With CurrentViewPanel
                If Not IsNothing(.FocusedRow) AndAlso AllowEdit Then
                    .AddContextFunction("ContextFunctions", "EditOnlyCode", QuataVik.Core.Resources.EditCodeOfDirectories, New ButtonClickFunction(AddressOf myFuncEditOnlyCode), "", "", True, True)
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Opens a dialog to change only the focused group's code. ValidateEditOnlyCode runs before the
    ''' dialog is built. The old code is shown in a read-only drop-down so its caption is visible.
    ''' Path and TS are stored for the validation handler.
    ''' </summary>
    Private Sub myFuncEditOnlyCode()
        If IsNothing(CurrentViewPanel) Then Exit Sub
        Dim curRow As PartnerGroupRow = Nothing
        curRow = CurrentViewPanel.FocusedRow
        If IsNothing(curRow) Then Exit Sub
        Dim myDataProvider = DirectCast(DataProvider, PartnerGroupDataProvider)
        myDataProvider.ValidateEditOnlyCode(curRow.Code)
        Dim dialog As New DialogWindow(Nothing)
        dialog.Caption = QuataVik.Core.Resources.EditCodeOfDirectories & " - " & QuataVik.Accountant.BusinessObjects.Resources.Resources.PartnerGroup
        With dialog
            Dim oldCode = .AddDropDownControl("OldCode", QuataVik.Core.Resources.OldCode, New PartnerGroupDataView("", True), True, False, False, True, -1)
            oldCode.IsReadOnly = True
            ' The 5-character limit matches the Code field in the other dialogs and
            ' ValueMemberLength.
            Dim newCode As TextEditExt = .AddStringControl("NewCode", QuataVik.Core.Resources.NewCode, 5, True, False)
            .Value("OldCode") = curRow.Code
            .SetFocusOnActivation = newCode
            .Properties.Add("TS", curRow.TS)
            .Properties.Add("Path", curRow.Path)
            AddHandler .WindowValidation, AddressOf EditOnlyCodeValidation
        End With
        dialog.ShowDialog()
    End Sub

    ''' <summary>
    ''' Both codes are trimmed before comparing, so "00012 " and "00012" count as equal. The
    ''' ASException from that check is caught below like any save error, so the dialog stays open
    ''' with focus on NewCode.
    ''' </summary>
    Private Sub EditOnlyCodeValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
        Try
            Dim myDataProvider = DirectCast(DataProvider, PartnerGroupDataProvider)
            With dialog
                Dim newCode As String = DirectCast(dialog.Value("NewCode"), String).Trim
                Dim oldCode As String = DirectCast(dialog.Value("OldCode"), String).Trim

                If newCode = oldCode Then Throw New ASException(QuataVik.Core.Resources.NewCodeEqualToOldCode)
                BOS.BeginTrans()
                ' Path and TS are the values stored by myFuncEditOnlyCode when the dialog opened.
                myDataProvider.EditOnlyPartTypeCode(oldCode, newCode, DirectCast(dialog.Properties.Item("Path"), String), DirectCast(dialog.Properties.Item("TS"), Byte()))
                BOS.CommitTrans()

                If Not IsNothing(CurrentViewPanel) Then
                    ' A code change can reorder rows, so the whole view is reloaded instead of
                    ' updating one row.
                    CurrentViewPanel.Refresh(False)
                End If
            End With
        Catch ex As Exception
            Settings.ErrorHandler(ex)
            args.isValid = False
            args.SetFocusWhenInvalidSave = dialog.GetUIElement("NewCode")
        End Try
    End Sub

    Public Overrides ReadOnly Property AllowExport As Boolean
        Get
            Return AllowOperation()
        End Get
    End Property

    ''' <summary>
    ''' Always returns a one-element array holding the row's code, caption and parent, each trimmed.
    ''' </summary>
    Public Overrides Function PrepareToExport(ByVal row As PartnerGroupRow) As QuataVik.Core.Exchange.ExchangeBase()
        Dim exchanges As QuataVik.Core.Exchange.ExchangeBase() = New QuataVik.Core.Exchange.ExchangeBase(0) {}
        exchanges(0) = New QuataVik.Accountant.BusinessObjects.Exchange.PartnerType With {
            .Code = row.Code.Trim,
            .Name = row.Caption.Trim,
            .Parent = row.Parent.Trim
        }
        Return exchanges
    End Function

#Region "Drop down support"

    Protected Overrides ReadOnly Property DropDownSupported As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' The value length of 5 matches the 5-character Code field.
    ''' </summary>
    Protected Overrides Function ValueMemberLength() As Short
        Return 5
    End Function

    ''' <summary>
    ''' In the drop-down, Code is the stored value and Caption is the comment shown beside it.
    ''' </summary>
    Protected Overrides Function ValueMember(ByVal Index As Integer) As String
        Return DirectCast(Data(Index), PartnerGroupRow).Code
    End Function

    Protected Overrides Function CommentMember(ByVal Index As Integer) As String
        Return DirectCast(Data(Index), PartnerGroupRow).Caption
    End Function

    Public Overrides Function GetRowByValue(ByVal Value As String) As PartnerGroupRow
        ' RTrim removes only trailing spaces, so a value with leading spaces is looked up as
        ' given.
        Value = RTrim(Value)
        Return DirectCast(DataProvider, PartnerGroupDataProvider).GetRowByCode(Value)
    End Function

    Protected Overrides ReadOnly Property AddNewSupported As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Uses the permission cached at construction, unlike AllowAdd, which calls AllowOperation()
    ''' each time.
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
    ''' Drop-down version of Add. It has no validation handler and saves only after ShowDialog
    ''' returns True, so a failed save shows the error and returns False after the dialog has
    ''' closed. On success, Value and Comment receive the new code and name for the calling
    ''' drop-down. There is no trim handler and no default parent.
    ''' </summary>
    Protected Overrides Function AddNew(ByRef Value As String, ByRef Comment As String, Owner As Window, Top As Double, Left As Double) As Boolean
        Try
            Dim dialog As New DialogWindow(Nothing)
            dialog.Owner = Owner
            dialog.Top = Top
            dialog.Left = Left

            dialog.Caption = QuataVik.Accountant.BusinessObjects.Resources.Resources.PartnerGroup
            dialog.Mode = DialogWindowMode.NewMode
            dialog.HelpId = HelpID
            With dialog
                Dim editCode As TextEditExt = .AddStringControl("Code", QuataVik.Core.Resources.Code, 5, True, False)
                editCode.EditValue = BOS.Params.NextPartGroup
                Dim editName As TextEditExt = .AddStringControl("Caption", QuataVik.Core.Resources.Name, 50, True, False)
                Dim editParent = .AddDropDownControl("Parent", QuataVik.Core.Resources.Parent, New PartnerGroupDataView("", True), False, False, False, True, -1)

                If .ShowDialog() Then
                    Dim myDataProvider = DirectCast(DataProvider, PartnerGroupDataProvider)
                    Dim code As String = .Value("Code")
                    Dim groupName As String = .Value("Caption")
                    Dim parent As String = .Value("Parent").Trim

                    BOS.BeginTrans()
                    myDataProvider.Add(code, groupName, parent)
                    ' The counter moves on from the saved code, as in AddStandardValidation.
                    BOS.Params.NextPartGroup = StringExtension.NextDocNum(code, 5)
                    BOS.CommitTrans()

                    Value = code
                    Comment = groupName
                    Return True
                Else
                    Return False
                End If
            End With
        Catch ex As Exception
            Settings.ErrorHandler(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Drop-down version of Edit. Value is the code and is never changed, only Comment is updated.
    ''' A code missing from the cache raises ASException, which the Catch turns into an error
    ''' message and a False result.
    ''' </summary>
    Protected Overrides Function Edit(ByRef Value As String, ByRef Comment As String, Owner As Window, Top As Double, Left As Double) As Boolean
        Try
            Dim dialog As New DialogWindow(Nothing)
            dialog.Owner = Owner
            dialog.Top = Top
            dialog.Left = Left

            dialog.Caption = QuataVik.Accountant.BusinessObjects.Resources.Resources.PartnerGroup
            dialog.Mode = DialogWindowMode.EditMode
            dialog.HelpId = HelpID
            With dialog
                Dim editCode As TextEditExt = .AddStringControl("Code", QuataVik.Core.Resources.Code, 5, True, False)
                editCode.EditValue = Value
                editCode.IsReadOnly = True

                Dim row As PartnerGroupRow = BOS.Cache.PartnerGroup.GetPartnerGroupByCode(Value)
                If IsNothing(row) Then Throw New ASException(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.ValueDoesNotExistInTheListWithName, QuataVik.Core.Resources.Group, Value.Trim, QuataVik.Core.Resources.PartnersGroups))

                Dim editName As TextEditExt = .AddStringControl("Caption", QuataVik.Core.Resources.Name, 50, True, False)
                editName.EditValue = row.Caption
                Dim editParent = .AddDropDownControl("Parent", QuataVik.Core.Resources.Parent, New PartnerGroupDataView("", True), False, False, False, True, -1)
                ' The parent is set through InnerCodeEdit on the drop-down control, not through
                ' dialog.Value.
                editParent.InnerCodeEdit.EditValue = row.Parent.Trim

                If .ShowDialog() Then
                    Dim myDataProvider = DirectCast(DataProvider, PartnerGroupDataProvider)
                    Dim groupName As String = .Value("Caption")
                    Dim parent As String = .Value("Parent").Trim

                    BOS.BeginTrans()
                    ' The old parent and TS come from the cached row read before the dialog
                    ' opened, not from the grid.
                    myDataProvider.Edit(Value, groupName, parent, row.Parent.Trim, row.TS)
                    BOS.CommitTrans()

                    Comment = groupName
                    Return True
                Else
                    Return False
                End If
            End With
        Catch ex As Exception
            Settings.ErrorHandler(ex)
            Return False
        End Try
    End Function

#End Region

End Class
End Namespace
