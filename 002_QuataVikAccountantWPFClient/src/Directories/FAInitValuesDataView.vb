' Lists yearly initial values of fixed-asset groups, each identified by a group code and a year,
' and edits them through one modal dialog. Add, CreateCopy, Edit and View call ShowEditDialog with
' a mode. In that dialog the Code field is a drop-down backed by a new FAGroupsDataView, so codes
' are picked from the group list. AddValidation and EditValidation write through
' FAInitValuesDataProvider between BOS.BeginTrans and BOS.CommitTrans. They then refresh the panel
' with an FAInitValuesRowKey built from code and year, because the key is that pair. Delete
' follows the same path after a confirmation, and each row exports as one FAInitValue.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Exchange
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Core
Imports QuataVik.Core.Exchange

Namespace Directories
    Public Class FAInitValuesDataView
        Inherits DataView(Of FAInitValuesRow, BusinessObjectsServer)

        Public Sub New()
            ' The provider is fetched once here. Delete and both validation handlers assign
            ' DataProvider to an FAInitValuesDataProvider variable, so it has to be that type.
            DataProvider = BOS.Data.GetFAInitValuesDataProvider()
            With Columns
                .Add("Code", Core.Resources.Code)
                ' Year uses GetNumberFormat(4, 0), matching the 4-digit, 0-decimal Year field in
                ' the dialog.
                .Add("Year", Core.Resources.Year).Format = DecimalExtension.GetNumberFormat(4, 0)
                .Add("InitValue", BusinessObjects.Resources.Resources.FAInitValueForYear)
            End With
        End Sub

        Public Overrides Function Caption() As String
            Return BusinessObjects.Resources.Resources.FAInitSumms
        End Function

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "FAIitValues"
            End Get
        End Property

        Public Overrides ReadOnly Property HelpID() As String
            Get
                Return "FixedAssets_Lists_FAGroupCarryingValue"
            End Get
        End Property

        Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
            With dvp
                ' Year and code are sorted ascending only when the panel has no sort yet, so a
                ' sort the user picked is kept.
                If Not .IsSorted Then
                    .ColumnSortOrder("Year") = DevExpress.Data.ColumnSortOrder.Ascending
                    .ColumnSortOrder("Code") = DevExpress.Data.ColumnSortOrder.Ascending
                End If
            End With
        End Sub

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

        Public Overrides Sub CreateCopy()
            ShowEditDialog(DialogWindowMode.NewMode, True)
        End Sub


        Public Overrides Sub Add()
            ShowEditDialog(DialogWindowMode.NewMode)
        End Sub

        Public Overrides Sub Edit()
            ShowEditDialog(DialogWindowMode.EditMode)
        End Sub

        Public Overrides Sub View()
            ShowEditDialog(DialogWindowMode.ViewMode)
        End Sub

        Public Overrides Sub Delete()
            If Not Main.CurrentViewPanel Is Nothing Then
                Dim row As FAInitValuesRow = Main.CurrentViewPanel.FocusedRow
                ' When no row is focused, nothing is deleted and no box is shown.
                If Not row Is Nothing Then
                    Dim fAInitValuesDataProvider As FAInitValuesDataProvider = DataProvider
                    With row
                        ' The default result is No, so pressing Enter does not delete.
                        If MessageBox.Show(string.Format(Core.Resources.ConfRecordDel, .Code), Common.CommonConst.ProgramName(), System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question, System.Windows.MessageBoxResult.No) = System.Windows.MessageBoxResult.Yes Then
                            BOS.BeginTrans()
                            ' Delete needs both parts of the key plus the TS value read with the
                            ' row.
                            fAInitValuesDataProvider.Delete(.Code, .Year, .TS)
                            BOS.CommitTrans()
                            ' The refresh key is rebuilt from the deleted row's code and year,
                            ' since Update here takes the composite key rather than a bare code.
                            Dim key As New FAInitValuesRow.FAInitValuesRowKey
                            key.Code = .Code
                            key.Year = .Year

                            Main.CurrentViewPanel.Update(key, True)
                        End If
                    End With
                End If
            End If
        End Sub

        Private Sub AddValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
            Try
                Dim fAInitValuesDataProvider As FAInitValuesDataProvider = DataProvider
                With dialog
                    Dim code As String = .Value("Code")
                    BOS.BeginTrans()
                    ' Year comes from a numeric control and is converted with CInt. The field
                    ' allows no decimals, so a value like 3.0 becomes 3 exactly. DirectCast needs
                    ' InitValue to hold a boxed Decimal, and any cast failure is caught below like
                    ' a provider error.
                    fAInitValuesDataProvider.Add(code, _
                                                 CInt(.Value("Year")), _
                                                 DirectCast(.Value("InitValue"), Decimal))
                    BOS.CommitTrans()
                    If Not Main.CurrentViewPanel Is Nothing Then
                        Dim key As New FAInitValuesRow.FAInitValuesRowKey
                        key.Code = code
                        key.Year = CInt(.Value("Year"))

                        Main.CurrentViewPanel.Update(key, True)
                    End If
                End With
            Catch ex As Exception
                Settings.ErrorHandler(ex)
                args.isValid = False
                ' On any failure the save is marked invalid and focus goes to the Code drop-down.
                args.SetFocusWhenInvalidSave = dialog.GetUIElement("Code")
            End Try
        End Sub

        Private Sub ShowEditDialog(ByVal mode As DialogWindowMode, Optional ByVal forCreateCopy As Boolean = False)
            Dim row As FAInitValuesRow = Nothing
            Dim dlgWindow As New DialogWindow(Nothing)
            dlgWindow.Caption = BusinessObjects.Resources.Resources.FAInitSumms
            dlgWindow.Mode = mode
            dlgWindow.HelpId = HelpID

            ' The drop-down is backed by a new FAGroupsDataView, whose ValueMember is the group
            ' code, so the stored value is a group code.
            Dim faGroup As DropDownControl = dlgWindow.AddDropDownControl("Code", Core.Resources.Code, New FAGroupsDataView, True, False, False, True, -1)
            faGroup.IsReadOnly = mode = DialogWindowMode.EditMode OrElse mode = DialogWindowMode.ViewMode

            ' Year is part of the key, so like Code it is editable only in new mode, which
            ' includes copy.
            Dim yearTextBox As PopupCalcEditExt = dlgWindow.AddNumericControl("Year", Core.Resources.Year, 4, 0, True, False, False, False)
            yearTextBox.IsReadOnly = mode = DialogWindowMode.ViewMode OrElse mode = DialogWindowMode.EditMode


            Dim initValueTextBox As PopupCalcEditExt = dlgWindow.AddNumericControl("InitValue", BusinessObjects.Resources.Resources.FAInitValueForYear, 16, 2, False, False, True, False)
            initValueTextBox.IsReadOnly = mode = DialogWindowMode.ViewMode

            If mode = DialogWindowMode.EditMode OrElse mode = DialogWindowMode.ViewMode OrElse forCreateCopy Then
                If Not Main.CurrentViewPanel Is Nothing Then
                    row = Main.CurrentViewPanel.FocusedRow
                End If

                ' With no focused row, edit, view and copy open with empty fields and no TS is
                ' stored.
                If Not row Is Nothing Then
                    ' A copy keeps Year and InitValue but leaves Code blank, so the new record
                    ' differs at least in its group.
                    If Not forCreateCopy Then
                        dlgWindow.Value("Code") = row.Code
                    End If
                    ' Year is stored as Decimal for the numeric control, and the validation
                    ' handlers turn it back into an Integer with CInt.
                    dlgWindow.Value("Year") = CDec(row.Year)
                    dlgWindow.Value("InitValue") = row.InitValue
                End If
            End If

            If mode = DialogWindowMode.NewMode Then
                AddHandler dlgWindow.WindowValidation, AddressOf AddValidation
            ElseIf mode = DialogWindowMode.EditMode Then
                If Not row Is Nothing Then
                    dlgWindow.Properties.Add("TS", row.TS)
                End If
                AddHandler dlgWindow.WindowValidation, AddressOf EditValidation
                ' Focus goes to InitValue because it is the only field that can be edited in edit
                ' mode.
                dlgWindow.SetFocusOnActivation = initValueTextBox
            End If

            dlgWindow.ShowDialog()
        End Sub

        ''' <summary>
        ''' Works like AddValidation but calls Edit with the TS stored in the dialog. On failure it
        ''' marks the save invalid without moving focus.
        ''' </summary>
        Private Sub EditValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
            Try
                Dim fAInitValuesDataProvider As FAInitValuesDataProvider = DataProvider
                With dialog
                    Dim code As String = .Value("Code")
                    BOS.BeginTrans()
                    ' Unlike in AddValidation, InitValue is passed on as the dialog returns it,
                    ' without a cast.
                    fAInitValuesDataProvider.Edit(code, _
                                               CInt(.Value("Year")), _
                                               .Value("InitValue"), _
                                               .Properties("TS"))
                    BOS.CommitTrans()
                    If Not Main.CurrentViewPanel Is Nothing Then
                        Dim key As New FAInitValuesRow.FAInitValuesRowKey
                        key.Code = code
                        key.Year = CInt(.Value("Year"))

                        Main.CurrentViewPanel.Update(key, True)
                    End If
                End With
            Catch ex As Exception
                Settings.ErrorHandler(ex)
                args.isValid = False
            End Try
        End Sub
        ''' <summary>
        ''' This view is not offered as a drop-down source, unlike FAGroupsDataView, which supplies
        ''' the Code list above.
        ''' </summary>
        Protected Overrides ReadOnly Property DropDownSupported() As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Each row becomes one FAInitValue, with InitValue mapped to InitialValue.
        ''' </summary>
        Public Overrides Function PrepareToExport(ByVal row As FAInitValuesRow) As ExchangeBase()

            Return New ExchangeBase() _
            { _
                New FAInitValue _
                With  _
                {   _
                        .Code = row.Code, _
                        .Year = row.Year, _
                        .InitialValue = row.InitValue _
                } _
            }
        End Function


    End Class
End Namespace
