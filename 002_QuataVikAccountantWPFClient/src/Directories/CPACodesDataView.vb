' Shows CPA classifier rows in a grid, optionally narrowed to one classifier type, and lets the
' user add, copy, edit, view, delete and export them. The constructor builds the data provider
' with an optional type filter, and both BeforeLoadData overloads sort rows by Type, then Code.
' Add, CreateCopy, Edit and View all open one modal dialog through ShowEditDialog, which attaches
' AddValidation or EditValidation to its save event. Those handlers and Delete write through the
' provider between BOS.BeginTrans and BOS.CommitTrans, then refresh the panel row by its code.
Imports System.Data.SqlClient
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core
Imports QuataVik.Core.Directories
Imports QuataVik.Core.UI

Namespace Directories
    Public Class CPACodesDataView
        Inherits DataView(Of CPAClassifierRow, BusinessObjectsServerBase)

        Private ReadOnly _type As CommonConstants.Classifiers
        Public Sub New(Optional type As CommonConstants.Classifiers = CommonConstants.Classifiers.CPA)

            Dim filter As Predicate(Of CPAClassifierRow) = Nothing
            _type = type
            ' With the default CPA no filter is built and Nothing goes to the provider. For any
            ' other type, a row is kept only when its Type string equals the enum's numeric value
            ' as text, so a value of 2 matches "2". CByte throws if the enum value lies outside 0
            ' to 255.
            If type <> CommonConstants.Classifiers.CPA Then filter = Function(item) item.Type = CStr(CByte(type))

            DataProvider = New CPACodesDataProvider(BOS, filter)
            With Columns
                .Add("Code", Core.Resources.Code)
                .Add("Caption", Core.Resources.Name)
                ' Type stays in the column set but hidden, so both BeforeLoadData overloads can
                ' still sort on it.
                .Add("Type").Visible = False
            End With
        End Sub

        Public Overrides Function Caption() As String
            Return BusinessObjects.Resources.Resources.CNFEAClassifiers
        End Function
        Public Overrides ReadOnly Property Name As String
            Get
                Return "CPAClassifications"
            End Get
        End Property
        Public Overrides ReadOnly Property HelpID As String
            Get
                Return "Sales_Lists_CPAClassifications"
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
        ''' The default order is set only when the panel has no sort yet, so a sort the user chose
        ''' survives reloads. Rows group by Type and are ordered by Code within each group.
        ''' </summary>
        Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
            With dvp
                If Not .IsSorted Then
                    .ColumnSortOrder("Type") = DevExpress.Data.ColumnSortOrder.Ascending
                    .ColumnSortOrder("Code") = DevExpress.Data.ColumnSortOrder.Ascending
                End If
            End With
        End Sub
        ''' <summary>
        ''' Unlike the panel overload, this one always applies the Type-then-Code order and
        ''' overwrites any existing sort.
        ''' </summary>
        Protected Overrides Sub BeforeLoadData(ByVal grid As DevExpress.Xpf.Grid.GridControl)
            ColumnSortOrder(grid, "Type") = DevExpress.Data.ColumnSortOrder.Ascending
            ColumnSortOrder(grid, "Code") = DevExpress.Data.ColumnSortOrder.Ascending
        End Sub

        Public Overrides Sub Add()
            ShowEditDialog(DialogWindowMode.NewMode)
        End Sub
        Public Overrides Sub CreateCopy()
            ShowEditDialog(DialogWindowMode.NewMode, forCreateCopy:=True)
        End Sub
        Public Overrides Sub Edit()
            ShowEditDialog(DialogWindowMode.EditMode)
        End Sub
        Public Overrides Sub View()
            ShowEditDialog(DialogWindowMode.ViewMode)
        End Sub
        Public Overrides Sub Delete()
            ' Delete quietly does nothing when there is no panel or no focused row.
            If CurrentViewPanel Is Nothing Then Exit Sub
            Dim row As CPAClassifierRow = CType(CurrentViewPanel.FocusedRow, CPAClassifierRow)
            If row Is Nothing Then Exit Sub
            Dim CPACodesDP As CPACodesDataProvider = CType(DataProvider, CPACodesDataProvider)
            ' ValidateDelete runs before the confirmation prompt, so any exception it raises stops
            ' the delete before the user is asked.
            CPACodesDP.ValidateDelete(row.Code)
            ' No is the default button, so pressing Enter keeps the record.
            If MessageBox.Show(String.Format(Core.Resources.ConfRecordDel, row.Code), CommonConst.ProgramName(), System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question, System.Windows.MessageBoxResult.No) = System.Windows.MessageBoxResult.Yes Then
                BOS.BeginTrans()
                ' The row's TS value is passed along with its code. The panel is refreshed only
                ' after the commit.
                CPACodesDP.Delete(row.Code, row.TS)
                BOS.CommitTrans()
                CurrentViewPanel.Update(row.Code, True)
            End If
        End Sub
        ''' <summary>
        ''' Builds the same dialog for every mode. The mode decides which fields are locked, which
        ''' values are preloaded and which save handler runs.
        ''' </summary>
        Private Sub ShowEditDialog(ByVal mode As DialogWindowMode, Optional ByVal forCreateCopy As Boolean = False)
            Dim row As CPAClassifierRow = Nothing
            Dim dlg As DialogWindow = New DialogWindow()
            dlg.Caption = Core.Resources.CPAClassification
            dlg.Mode = mode
            dlg.HelpId = HelpID
            Dim te = dlg.AddStringControl("Code", Core.Resources.Code, 10, True)
            ' Code is locked in Edit and View because EditValidation and the panel refresh look
            ' the record up by that code.
            te.IsReadOnly = (mode = DialogWindowMode.EditMode OrElse mode = DialogWindowMode.ViewMode)
            AddHandler te.EditValueChanged, AddressOf CommonEventHandlers.TrimEditValueChanged

            Dim te1 = dlg.AddStringControl("Caption", Core.Resources.Name, 255, True)
            te1.IsReadOnly = (mode = DialogWindowMode.ViewMode)
            ' A copy takes only the Caption of the focused row and leaves Code empty, so the user
            ' must enter a new key.
            If (mode = DialogWindowMode.EditMode OrElse mode = DialogWindowMode.ViewMode OrElse forCreateCopy) Then
                If (CurrentViewPanel IsNot Nothing) Then
                    row = CType(CurrentViewPanel.FocusedRow(), CPAClassifierRow)
                End If
                If (row IsNot Nothing AndAlso row IsNot Nothing) Then
                    If Not forCreateCopy Then
                        dlg.Value("Code") = row.Code
                    End If
                    dlg.Value("Caption") = row.Caption
                End If
            End If
            ' NewMode, which includes copies, saves through AddValidation. EditMode keeps the
            ' row's TS and Type in dialog properties for EditValidation to use. ViewMode attaches
            ' no handler, so nothing is saved.
            If (mode = DialogWindowMode.NewMode) Then
                AddHandler dlg.WindowValidation, AddressOf AddValidation
            ElseIf (mode = DialogWindowMode.EditMode) Then
                If (row IsNot Nothing) Then
                    dlg.Properties.Add("TS", row.TS)
                    dlg.Properties.Add("Type", row.Type)
                End If
                AddHandler dlg.WindowValidation, AddressOf EditValidation
                ' Focus starts on Caption because Code cannot be edited in this mode.
                dlg.SetFocusOnActivation = te1
            End If
            dlg.ShowDialog()
        End Sub

        ''' <summary>
        ''' Runs when the dialog is saved. On any exception it reports the error, sets isValid to
        ''' False so the dialog stays open, and moves focus to Code.
        ''' </summary>
        Private Sub AddValidation(dialog As DialogWindow, args As DialogWindowValidationArgs)
            Try
                Dim CpaDp As CPACodesDataProvider = CType(DataProvider, CPACodesDataProvider)
                Dim Code As String = CStr(dialog.Value("Code"))
                BOS.BeginTrans()
                ' Every new row is stored with type "1", whatever type this view was built with.
                CpaDp.Add(Code, CStr(dialog.Value("Caption")), "1")
                BOS.CommitTrans()
                If CurrentViewPanel IsNot Nothing Then
                    CurrentViewPanel.Update(Code, True)
                End If
            Catch ex As Exception
                Settings.ErrorHandler(ex)
                args.isValid = False
                args.SetFocusWhenInvalidSave = dialog.GetUIElement("Code")
            End Try
        End Sub
        ''' <summary>
        ''' On an exception this handler keeps the dialog open but, unlike AddValidation, chooses no
        ''' control to focus.
        ''' </summary>
        Private Sub EditValidation(dialog As DialogWindow, args As DialogWindowValidationArgs)
            Try
                Dim CpaDp As CPACodesDataProvider = CType(DataProvider, CPACodesDataProvider)
                Dim Code As String = CStr(dialog.Value("Code"))
                BOS.BeginTrans()
                ' The stored Type and TS are sent back unchanged, so editing a row never changes
                ' its type.
                CpaDp.Edit(Code, CStr(dialog.Value("Caption")), CStr(dialog.Properties("Type")), CType(dialog.Properties("TS"), Byte()))
                BOS.CommitTrans()
                If CurrentViewPanel IsNot Nothing Then
                    CurrentViewPanel.Update(Code, True)
                End If
            Catch ex As Exception
                Settings.ErrorHandler(ex)
                args.isValid = False
            End Try
        End Sub
        ''' <summary>
        ''' Returns a one-element array for each row. Caption and Type are trimmed, but Code is
        ''' exported exactly as stored.
        ''' </summary>
        Public Overrides Function PrepareToExport(Row As CPAClassifierRow) As Core.Exchange.ExchangeBase()
            Dim list(0) As Core.Exchange.ExchangeBase
            With list
                .SetValue(New Core.Exchange.Classifier With {.Code = Row.Code, .Name = Row.Caption.Trim(), .Type = Row.Type.Trim()}, 0)
            End With
            Return list
        End Function
        Protected Overrides ReadOnly Property DropDownSupported As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The value of 10 matches the Code field's maximum length in the edit dialog.
        ''' </summary>
        Protected Overrides Function ValueMemberLength() As Short
            Return 10
        End Function
        ''' <summary>
        ''' In the drop-down, the row's Code is the selected value and its Caption is the comment
        ''' beside it, both taken from Data at the same index.
        ''' </summary>
        Protected Overrides Function ValueMember([Index] As Integer) As String
            Return Data(Index).Code
        End Function
        Protected Overrides Function CommentMember([Index] As Integer) As String
            Return Data(Index).Caption
        End Function

#Region "GE Part"

#End Region
    End Class
End Namespace
