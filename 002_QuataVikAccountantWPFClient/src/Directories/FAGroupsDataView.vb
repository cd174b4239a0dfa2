' Lists fixed-asset groups (code, name, depreciation percent) in a grid and edits them through one
' modal dialog built in code. Add, CreateCopy, Edit and View all call ShowEditDialog with a mode.
' That method fills the dialog from the focused row of Main.CurrentViewPanel and attaches
' AddValidation or EditValidation. Those handlers write through the FAGroupsDataProvider between
' BOS.BeginTrans and BOS.CommitTrans, then refresh the panel entry by code. Delete takes the same
' provider-then-refresh path after a confirmation box. The view also acts as a drop-down source
' keyed by the two-character code, and it exports each row as an FAGroup exchange object.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Exchange
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Core
Imports QuataVik.Core.Exchange

Namespace Directories
Public Class FAGroupsDataView
    Inherits DataView(Of FAGroupsRow, BusinessObjectsServer)

    Public Sub New()
        ' The provider is fetched once here. Delete and both validation handlers assign
        ' DataProvider to an FAGroupsDataProvider variable, so it has to be that type.
        DataProvider = BOS.Data.GetFAGroupsDataProvider()
        ' These column keys are the same keys ShowEditDialog uses for its fields and the
        ' validation handlers read back.
        With Columns
            .Add("Code", Core.Resources.Code)
            .Add("Caption", Core.Resources.Name)
            .Add("DepPercent", BusinessObjects.Resources.Resources.FADepPercent)
        End With
    End Sub

    Public Overrides Function Caption() As String
        Return BusinessObjects.Resources.Resources.FAGroups
    End Function

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "FAGroups"
        End Get
    End Property

    Public Overrides ReadOnly Property HelpID() As String
        Get
            Return "FixedAssets_Lists_FAGroups"
        End Get
    End Property

    Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
        With dvp
            ' The default sort by code is applied only when the panel has no sort yet, so a sort
            ' the user picked is kept.
            If Not .IsSorted Then
                .ColumnSortOrder("Code") = DevExpress.Data.ColumnSortOrder.Ascending
            End If
        End With
    End Sub

    ''' <summary>
    ''' Adding, editing, deleting, copying and exporting all depend on AllowOperation, while viewing
    ''' is always allowed.
    ''' </summary>
    Public Overrides ReadOnly Property AllowAdd() As Boolean
        Get
            Return AllowOperation()
        End Get
    End Property

    Public Overrides ReadOnly Property AllowEdit() As Boolean
        Get
            Return AllowOperation()
        End Get
    End Property

    Public Overrides ReadOnly Property AllowView() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AllowDelete() As Boolean
        Get
            Return AllowOperation()
        End Get
    End Property

    Public Overrides ReadOnly Property AllowCreateCopy() As Boolean
        Get
            Return AllowOperation()
        End Get
    End Property

    Public Overrides ReadOnly Property AllowExport() As Boolean
        Get
            Return AllowOperation()
        End Get
    End Property

    Public Overrides Sub Add()
        ShowEditDialog(DialogWindowMode.NewMode)
    End Sub

    Public Overrides Sub CreateCopy()
        ' A copy opens a new-mode dialog prefilled from the focused row except for Code, so the
        ' user has to enter a fresh key.
        ShowEditDialog(DialogWindowMode.NewMode, True)
    End Sub


    Public Overrides Sub Edit()
        ShowEditDialog(DialogWindowMode.EditMode)
    End Sub

    Public Overrides Sub View()
        ShowEditDialog(DialogWindowMode.ViewMode)
    End Sub

    Public Overrides Sub Delete()
        If Not Main.CurrentViewPanel Is Nothing Then
            Dim fAGroupsDataProvider As FAGroupsDataProvider = DataProvider
            Dim row As FAGroupsRow = Main.CurrentViewPanel.FocusedRow

            ' ValidateDelete runs before the confirmation box, so the user is asked only after the
            ' code has passed that check.
            fAGroupsDataProvider.ValidateDelete(row.Code)

            ' The default result is No, so pressing Enter on the box does not delete.
            If MessageBox.Show(string.Format(Core.Resources.ConfRecordDel, row.Code), Common.CommonConst.ProgramName(), System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question, System.Windows.MessageBoxResult.No) = System.Windows.MessageBoxResult.Yes Then
                BOS.BeginTrans()
                ' The TS value read with the row is sent along with the code, and the commit
                ' follows only if the provider call returns.
                fAGroupsDataProvider.Delete(row.Code, row.TS)
                BOS.CommitTrans()

                ' The grid entry is refreshed by code after the commit, the same way the add and
                ' edit handlers refresh it.
                Main.CurrentViewPanel.Update(row.Code, True)
            End If
        End If
    End Sub

    Private Sub ShowEditDialog(ByVal mode As DialogWindowMode, Optional ByVal forCreateCopy As Boolean = False)
        Dim row As FAGroupsRow = Nothing
        Dim dlgWindow As New DialogWindow(Nothing)
        dlgWindow.Caption = BusinessObjects.Resources.Resources.FAGroup
        dlgWindow.Mode = mode
        dlgWindow.HelpId = HelpID

        ' Code is at most 2 characters, which matches ValueMemberLength, and a shared handler
        ' trims its edited value.
        Dim codeTextBox As TextEditExt = dlgWindow.AddStringControl("Code", Core.Resources.Code, 2, True, False)
        ' Code is the key, so it can be typed only in new mode, which includes copy.
        codeTextBox.IsReadOnly = mode = DialogWindowMode.EditMode OrElse mode = DialogWindowMode.ViewMode
        AddHandler codeTextBox.EditValueChanged, AddressOf CommonEventHandlers.TrimEditValueChanged

        Dim nameTextBox As TextEditExt = dlgWindow.AddStringControl("Caption", Core.Resources.Name, 50, True, False)
        nameTextBox.IsReadOnly = mode = DialogWindowMode.ViewMode

        Dim depPercentTextBox As PopupCalcEditExt = dlgWindow.AddNumericControl("DepPercent", BusinessObjects.Resources.Resources.FADepPercent, 6, 2, False, False, True, False)
        depPercentTextBox.IsReadOnly = mode = DialogWindowMode.ViewMode

        ' Edit, view and copy load from the focused row, while a plain add starts empty. With no
        ' panel or no focused row, the fields get "" and 0.
        If mode = DialogWindowMode.EditMode OrElse mode = DialogWindowMode.ViewMode OrElse forCreateCopy Then
            If Not Main.CurrentViewPanel Is Nothing Then
                row = Main.CurrentViewPanel.FocusedRow
            End If
            If Not forCreateCopy Then
                dlgWindow.Value("Code") = If(row Is Nothing, "", row.Code)
            End If
            dlgWindow.Value("Caption") = If(row Is Nothing, "", row.Caption)
            dlgWindow.Value("DepPercent") = If(row Is Nothing, 0, row.DepPercent)
        End If

        If mode = DialogWindowMode.NewMode Then
            ' View mode attaches no validation handler, so nothing is written from a view dialog.
            AddHandler dlgWindow.WindowValidation, AddressOf AddValidation
        ElseIf mode = DialogWindowMode.EditMode Then
            If Not row Is Nothing Then
                ' TS is kept in the dialog's Properties so that EditValidation can pass it back
                ' with the edit.
                dlgWindow.Properties.Add("TS", row.TS)
            End If
            AddHandler dlgWindow.WindowValidation, AddressOf EditValidation
            ' Focus goes to the name field because Code is read-only in edit mode.
            dlgWindow.SetFocusOnActivation = nameTextBox
        End If

        dlgWindow.ShowDialog()
    End Sub

    ''' <summary>
    ''' Runs when a new-mode dialog is saved. Any exception from the add or the commit goes to
    ''' Settings.ErrorHandler, marks the save invalid and moves focus to Code.
    ''' </summary>
    Private Sub AddValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
        Try
            Dim fAGroupsDataProvider As FAGroupsDataProvider = DataProvider
            With dialog
                Dim code As String = .Value("Code")
                BOS.BeginTrans()
                fAGroupsDataProvider.Add(code, .Value("Caption"), .Value("DepPercent"))
                BOS.CommitTrans()
                If Not Main.CurrentViewPanel Is Nothing Then
                    Main.CurrentViewPanel.Update(code, True)
                End If
            End With
        Catch ex As Exception
            Settings.ErrorHandler(ex)
            args.isValid = False
            args.SetFocusWhenInvalidSave = dialog.GetUIElement("Code")
        End Try
    End Sub

    ''' <summary>
    ''' Works like AddValidation but calls Edit with the stored TS. On failure it marks the save
    ''' invalid without moving focus.
    ''' </summary>
    Private Sub EditValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
        Try
            Dim fAGroupsDataProvider As FAGroupsDataProvider = DataProvider
            With dialog
                Dim code As String = .Value("Code")
                BOS.BeginTrans()
                fAGroupsDataProvider.Edit(code, _
                                             .Value("Caption"), _
                                             .Value("DepPercent"), _
                                             .Properties("TS"))
                BOS.CommitTrans()
                If Not Main.CurrentViewPanel Is Nothing Then
                    Main.CurrentViewPanel.Update(code, True)
                End If
            End With
        Catch ex As Exception
            Settings.ErrorHandler(ex)
            args.isValid = False
        End Try
    End Sub

    Protected Overrides ReadOnly Property DropDownSupported() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Drop-down values are 2 characters long, the same limit the Code field has in the dialog.
    ''' </summary>
    Protected Overrides Function ValueMemberLength() As Short
        Return 2
    End Function

    Protected Overrides Function ValueMember(ByVal Index As Integer) As String
        Return Data(Index).Code
    End Function

    Protected Overrides Function CommentMember(ByVal Index As Integer) As String
        Return Data(Index).Caption
    End Function

    ''' <summary>
    ''' Each row becomes one FAGroup, with the row's Caption mapped to the exchange Name.
    ''' </summary>
    Public Overrides Function PrepareToExport(ByVal row As FAGroupsRow) As ExchangeBase()
        Return New ExchangeBase() _
        { _
            New FAGroup _
            With  _
            {   _
                    .Code = row.Code, _
                    .Name = row.Caption, _
                    .DepPercent = row.DepPercent _
            } _
        }
    End Function
End Class
End Namespace
