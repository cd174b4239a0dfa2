' Lists employee accrual and deduction entries for the month of the salary calculation date, and
' lets a user edit or delete single entries. The constructor fixes CalcDate to the first day of
' that month and stores the employee filter. ApplyParametersToDataProvider later turns both into a
' whole-month date range. Edit, Delete and the EditDocument context function each take the focused
' row from Main.CurrentViewPanel, run the business server checks, then act and refresh the grid
' through a WEditEntriesRowKey. The nested dialog fills its fields from the row and recalculates
' the amount as days or hours change. On validation it writes the changed values back into the
' owning document inside a locked transaction.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Core.UI
Imports QuataVik.Core.Resources
Imports QuataVik.Core
Imports Resources = QuataVik.Accountant.BusinessObjects.Resources.Resources
Namespace Reports
Public Class WEditEntriesDataView
    Inherits DataView(Of WEditEntriesRow, BusinessObjectsServer)
    ''' <summary>
    ''' Employee filter given to the constructor and reapplied to the data provider on every load.
    ''' </summary>
    Private MyEmplID As Integer
    ''' <summary>
    ''' First day of the calculation month. It is set once in the constructor, so a later change to
    ''' WgCalcDate does not affect an open view.
    ''' </summary>
    Private CalcDate As Date

    ''' <summary>
    ''' The default EmplID of -1 goes unchanged to the data provider factory here and to EmployeeID
    ''' in ApplyParametersToDataProvider.
    ''' </summary>
    Public Sub New(Optional EmplID As Integer = -1)
        Me.DataProvider = BOS.Data.GetWEditEntriesDataProvider(EmplID)
        MyEmplID = EmplID
        ' Only the year and month of WgCalcDate are kept. The day is forced to 1, so the caption,
        ' the load range and the month checks all work on a whole month.
        CalcDate = DateSerial(DateAndTime.Year(BOS.Params.WgCalcDate.Value), DateAndTime.Month(BOS.Params.WgCalcDate.Value), 1)
        With Columns
            .Add("FactDate", DateWord)
            .Add("Department", Resources.Department)
            .Add("EmployeeCode", Resources.TabelNum)
            .Add("EmployeeName", Core.Resources.Employee)
            .Add("FeeHoldCode", Resources.FeeHoldCode)
            .Add("FeeHoldName", Resources.FeeHoldName)
            .Add("AccDb", Resources.ReportTAccTheAccountDb)
            .Add("AccCr", Resources.ReportTAccTheAccountCr)
            ' FooterSum adds a total of the calculated amounts under the grid.
            .Add("SummaR", Resources.CalcSumm).FooterSum = True
            DirectCast(.Add("Hours", Resources.HourCount), DataColumn).Format = DecimalExtension.GetNumberFormat(5, 2)
            DirectCast(.Add("Days", Resources.DaysWorked), DataColumn).Format = DecimalExtension.GetNumberFormat(4, 0)
            .Add("Entries", Resources.Entry)
        End With
    End Sub
    Public Overrides Function Caption() As String
        ' Builds the caption from the month name and year of CalcDate, so it always names the
        ' month being shown.
        Return Resources.EditEmployeeEntries & " " & CalcDate.MonthName(False, False) & " " & DateAndTime.Year(CalcDate)
    End Function
    Public Overrides ReadOnly Property Name As String
        Get
            Return "WEmployeeEditEntries"
        End Get
    End Property
    Public Overrides ReadOnly Property HelpID As String
        Get
            Return "Salary_Journals_WorkWithEmployeeList_EditCalc"
        End Get
    End Property

    ''' <summary>
    ''' Editing and deletion depend on the same salary-subsystem access right, so a user either has
    ''' both or neither.
    ''' </summary>
    Public Overrides ReadOnly Property AllowEdit As Boolean
        Get
            Return BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.SalarySS, BusinessObjects.NavigationBarCommands.WGEntries, False)
        End Get
    End Property
    Public Overrides ReadOnly Property AllowDelete As Boolean
        Get
            Return BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.SalarySS, BusinessObjects.NavigationBarCommands.WGEntries, False)
        End Get
    End Property
    ''' <summary>
    ''' Runs the server checks before any dialog opens. Any exception from them, or from the dialog,
    ''' is caught below and passed to ErrorHandler.
    ''' </summary>
    Public Overrides Sub Edit()
        Try
            ' A missing panel or focused row silently ends the command.
            If Main.CurrentViewPanel Is Nothing Then Exit Sub
            With Main.CurrentViewPanel
                If IsNothing(.FocusedRow) Then Exit Sub
                Dim DataViewRow As WEditEntriesRow = .FocusedRow
                If DataViewRow Is Nothing Then Exit Sub
                ' Checks the entry's date against the working period and the employee's entries. A
                ' row with code "942" gets one more check through Check943Entries.
                BOS.CS.CheckWorkingPeriod(DataViewRow.FactDate, True, Nothing)
                BOS.CS.CheckEntriesSingle(DataViewRow.EmplID, False, Nothing)
                If DataViewRow.FeeHoldCode = "942" Then BOS.CS.Check943Entries(DataViewRow.EmplID)
                ' Rows with code "973" or "905", and rows whose FHVarrs flag is set, only show an
                ' information message and are never opened for editing.
                If DataViewRow.FeeHoldCode = "973" OrElse DataViewRow.FeeHoldCode = "905" OrElse DataViewRow.FHVarrs Then
                    MessageBox.Show(Resources.ValidateEditable, CommonConst.ProgramName, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
                Else
                    ShowEditDialog()
                End If
            End With
        Catch ex As Exception
            ErrorHandler(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Unlike Edit, this method has no Try block, so exceptions from the checks below reach the
    ''' caller.
    ''' </summary>
    Public Overrides Sub Delete()
        If Main.CurrentViewPanel Is Nothing Then Exit Sub
        With Main.CurrentViewPanel
            If IsNothing(.FocusedRow) Then Exit Sub
            Dim DataViewRow As WEditEntriesRow = .FocusedRow
            If DataViewRow Is Nothing Then Exit Sub
            ' Deletion is refused when ExistsWEntriesRows finds rows for this employee in the
            ' calculation month that match the list condition built from "971" on field fFEEHOLD.
            ' The message includes the employee code.
            If BOS.CS.ExistsWEntriesRows(DataViewRow.EmplID, CalcDate, CalcDate, StringExtension.CreateListCondition("971", "fFEEHOLD", " ", True)) Then
                Throw New ASException(String.Format(Resources.WgExistPaymsCantDelete, DataViewRow.EmployeeCode))
            End If
            BOS.CS.CheckWorkingPeriod(DataViewRow.FactDate, True, Nothing)
            BOS.CS.CheckEntriesSingle(DataViewRow.EmplID, False, Nothing)
            If DataViewRow.FeeHoldCode = "942" Then BOS.CS.Check943Entries(DataViewRow.EmplID)
            ' The confirmation defaults to No. Any answer other than Yes stops before anything is
            ' deleted.
            If MessageBox.Show(String.Format(ConfRecordDel, DataViewRow.FeeHoldCode), CommonConst.ProgramName, System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question, System.Windows.MessageBoxResult.No) <> System.Windows.MessageBoxResult.Yes Then Exit Sub
            ' If removing the record from its document reports failure, the grid is left
            ' untouched.
            If Not modDocumentWindow.DeleteOneRecordFromWGDocument(DataViewRow.OPISN, DataViewRow.EmplID) Then Exit Sub
            ' The key of the deleted row, used to refresh that line in the panel.
            Dim Row As New WEditEntriesRowKey
            Row.OPISN = DataViewRow.OPISN
            Row.EmplID = DataViewRow.EmplID
            Row.Department = DataViewRow.Department
            Row.FeeHoldCode = DataViewRow.FeeHoldCode
            Main.CurrentViewPanel.Update(Row, True)
            ' Codes come in pairs, "941" with "942" and "946" with "947". Deleting one side also
            ' refreshes the other side's line. For example, deleting a "946" row refreshes the
            ' same key with "947".
            If Row.FeeHoldCode = "942" OrElse Row.FeeHoldCode = "941" OrElse Row.FeeHoldCode = "946" OrElse Row.FeeHoldCode = "947" Then
                Dim Row1 As New WEditEntriesRowKey
                ' The clone keeps OPISN, EmplID and Department. Only FeeHoldCode is switched
                ' below.
                Row1 = Row.Clone
                Select Case Row.FeeHoldCode
                    Case "941"
                        Row1.FeeHoldCode = "942"
                    Case "942"
                        Row1.FeeHoldCode = "941"
                    Case "946"
                        Row1.FeeHoldCode = "947"
                    Case "947"
                        Row1.FeeHoldCode = "946"
                End Select
                Main.CurrentViewPanel.Update(Row1, True)
            End If
        End With
    End Sub
    ''' <summary>
    ''' The dialog takes this view so it can read CalcDate for its own checks and month arithmetic.
    ''' </summary>
    Protected Sub ShowEditDialog()
        Dim DL As New EmplEditEntriesShowDialog(Me)
        DL.MyShowDialog()
    End Sub
    ''' <summary>
    ''' Adds the EditDocument context function only when there is a focused row and the user has the
    ''' same access right that governs AllowEdit.
    ''' </summary>
    Protected Overrides Sub InitContextFunctions()
        If Main.CurrentViewPanel Is Nothing Then Exit Sub
        With Main.CurrentViewPanel
            If IsNothing(.FocusedRow) Then Exit Sub
            If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.SalarySS, BusinessObjects.NavigationBarCommands.WGEntries, False) Then .AddContextFunction("ContextFunctions", "EditDocument", Resources.EditDocument, AddressOf myFuncEditDocument, "", "", False, True)
        End With
    End Sub
    ''' <summary>
    ''' Opens the whole source document of the focused entry by OPISN. It first applies the same
    ''' entry check and "971" condition as the edit dialog.
    ''' </summary>
    Private Sub myFuncEditDocument()
        If Main.CurrentViewPanel Is Nothing Then Exit Sub
        Dim Row As WEditEntriesRow = Main.CurrentViewPanel.FocusedRow
        If Row Is Nothing Then Exit Sub
        BOS.CS.CheckEntriesSingle(Row.EmplID, False, Nothing)
        If BOS.CS.ExistsWEntriesRows(Row.EmplID, CalcDate, CalcDate, StringExtension.CreateListCondition("971", "fFEEHOLD", " ", True)) Then
            Throw New ASException(String.Format(Resources.WgExistPaymsCantEdit, Row.EmployeeCode))
        End If
        modDocumentWindow.ShowDocument(Row.OPISN, Nothing, False, False, -1)
    End Sub
    ''' <summary>
    ''' Runs before each load and sends the whole calculation month and the employee filter to the
    ''' provider.
    ''' </summary>
    Protected Overrides Sub ApplyParametersToDataProvider()
        With DirectCast(DataProvider, WEditEntriesDataProvider)
            .StartDate = DateSerial(DateAndTime.Year(CalcDate), DateAndTime.Month(CalcDate), 1)
            ' The last day of the month is the day before the first of the next month. For month
            ' 12, DateSerial rolls month 13 over to January of the next year, so the day before is
            ' the last day of December.
            .EndDate = FormatDDMMYY(DateAdd("d", -1, DateSerial(DateAndTime.Year(CalcDate), DateAndTime.Month(CalcDate) + 1, 1)))
            .EmployeeID = MyEmplID
        End With
    End Sub
    ''' <summary>
    ''' Sets a default order by date, department and code, but only if the user has not already
    ''' sorted the panel.
    ''' </summary>
    Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
        With dvp
            If Not .IsSorted Then
                .ColumnSortOrder("FactDate") = 1
                .ColumnSortOrder("Department") = 1
                .ColumnSortOrder("FeeHoldCode") = 1
            End If
        End With
    End Sub

    ''' <summary>
    ''' Modal editor for one entry. The fields shown depend on whether the row has a TabCode, on its
    ''' FHType and on its code. The values are saved from EditValidation when the dialog is
    ''' confirmed.
    ''' </summary>
    Private Class EmplEditEntriesShowDialog
        Inherits DialogWindow

        ''' <summary>
        ''' The owning view. Its CalcDate drives the "971" check and the month arithmetic in
        ''' EditValidation.
        ''' </summary>
        Private WEditEntriesDataView As WEditEntriesDataView
        Private WithEvents CE_Day As PopupCalcEditExt
        Private WithEvents CE_Hours As PopupCalcEditExt
        Private WithEvents CE_SummR As PopupCalcEditExt
        Private WithEvents CE_Summ As PopupCalcEditExt
        ''' <summary>
        ''' The focused row captured when the dialog opens. The change handlers do nothing while it
        ''' is Nothing.
        ''' </summary>
        Private CurrentRow As WEditEntriesRow = Nothing
        ''' <summary>
        ''' Hours per timesheet day, computed in MyShowDialog. It stays 0 for rows without a
        ''' TabCode, which turns off the day- and hours-based recalculation.
        ''' </summary>
        Dim TabelHours As Decimal = 0
        Dim TabelDays As Decimal
        ''' <summary>
        ''' Employee id read by the FindEmplInList predicates, since List.Find passes only the row.
        ''' It must be set before each Find call.
        ''' </summary>
        Dim mEmplID As Integer

        Public Sub New(DataView As WEditEntriesDataView)
            MyBase.New(Nothing)
            WEditEntriesDataView = DataView
        End Sub

        ''' <summary>
        ''' Fails with an ASException, before any control is built, under the same conditions as
        ''' myFuncEditDocument.
        ''' </summary>
        Friend Overloads Sub MyShowDialog()
            If Main.CurrentViewPanel Is Nothing Then Exit Sub
            CurrentRow = DirectCast(Main.CurrentViewPanel.FocusedRow, WEditEntriesRow)
            If CurrentRow Is Nothing Then Exit Sub
            BOS.CS.CheckEntriesSingle(CurrentRow.EmplID, False, Nothing)
            If BOS.CS.ExistsWEntriesRows(CurrentRow.EmplID, WEditEntriesDataView.CalcDate, WEditEntriesDataView.CalcDate, StringExtension.CreateListCondition("971", "fFEEHOLD", " ", True)) Then
                Throw New ASException(String.Format(BusinessObjects.Resources.Resources.WgExistPaymsCantEdit, CurrentRow.EmployeeCode))
            End If
            Caption = BusinessObjects.Resources.Resources.FeeHoldEdit
            ' Rows with a TabCode get editable Days and Hours fields and a read-only original
            ' amount. TabelHours is hours per day. For example, GenHours 168 over GenDays 21 gives
            ' 8. With GenDays 0 it is the full GenHours.
            If Not String.IsNullOrWhiteSpace(CurrentRow.TabCode) Then
                TabelDays = CurrentRow.GenDays
                If TabelDays <> 0 Then
                    TabelHours = CurrentRow.GenHours / TabelDays
                Else
                    TabelHours = CurrentRow.GenHours
                End If
                CE_Day = AddNumericControl("Days", QuataVik.Core.Resources.Days, 3, 0, False, False, True, False)
                CE_Hours = AddNumericControl("Hours", BusinessObjects.Resources.Resources.HourCount, 6, 2, False, False, True, False)
                CE_Summ = AddNumericControl("Summ", BusinessObjects.Resources.Resources.WgListEntryInitSumm, 16, 2, False, False, True, False)
                CE_Summ.Value = CurrentRow.Summ
                CE_Summ.IsReadOnly = True
            End If
            ' FHType "9" rows either get only Days (codes "990" and "991") or a read-only daily
            ' average, Days and a result amount. All other types get the result amount.
            If CurrentRow.FHType <> "9" Then
                CE_SummR = AddNumericControl("SummR", BusinessObjects.Resources.Resources.WgListEntryCalcSumm, 16, 2, False, False, True, False)
                CE_SummR.Value = 0
            Else
                If CurrentRow.FeeHoldCode = "990" OrElse CurrentRow.FeeHoldCode = "991" Then
                    CE_Day = AddNumericControl("Days", QuataVik.Core.Resources.Days, 3, 0, False, False, True, False)
                    CE_Day.Value = CurrentRow.Days
                Else
                    CE_Summ = AddNumericControl("Summ", BusinessObjects.Resources.Resources.WgAverageByDay, 16, 2, False, False, True, False)
                    CE_Summ.Value = CurrentRow.Summ
                    CE_Summ.IsReadOnly = True
                    CE_Day = AddNumericControl("Days", QuataVik.Core.Resources.Days, 3, 0, False, False, True, False)
                    CE_SummR = AddNumericControl("SummR", Summa, 16, 2, False, False, True, False)
                    CE_SummR.Value = 0
                    CE_Day.Value = CurrentRow.Days
                End If
            End If
            ' Relies on CE_Day and CE_Hours having been created under the same TabCode condition
            ' above.
            If Not String.IsNullOrWhiteSpace(CurrentRow.TabCode) Then
                CE_Day.Value = CurrentRow.Days
                CE_Hours.Value = CurrentRow.Hours
            End If
            ' CE_SummR exists on every path reaching here, and CE_Summ exists whenever FHType is
            ' "9". SummaR is assigned last, so the stored amount is what the dialog opens with,
            ' even if the Days and Hours assignments above triggered the recalculation handlers.
            If CurrentRow.FeeHoldCode <> "990" AndAlso CurrentRow.FeeHoldCode <> "991" Then
                If CurrentRow.FHType = "9" Then
                    ' For these codes the daily value is Summ divided by GenDays, rounded to 2
                    ' places. For example, 3000 over 12 days gives 250.00. Other codes divide by
                    ' Coeff instead. A zero divisor leaves the field unchanged.
                    If CurrentRow.FeeHoldCode.Inlist({"920", "921", "922", "924", "946", "947", "948", "941", "942", "943", "945"}) Then
                        If CurrentRow.GenDays <> 0 Then
                            CE_Summ.Value = (CurrentRow.Summ / CurrentRow.GenDays).RoundAs(2)
                        End If
                    Else
                        If CurrentRow.Coeff <> 0 Then
                            CE_Summ.Value = (CurrentRow.Summ / CurrentRow.Coeff).RoundAs(2)
                        End If
                    End If
                End If
                CE_SummR.Value = CurrentRow.SummaR
            End If
            ' The key lets EditValidation refresh this line after saving.
            Dim Key As New WEditEntriesRowKey
            Key.OPISN = CurrentRow.OPISN
            Key.EmplID = CurrentRow.EmplID
            Key.Department = CurrentRow.Department
            Key.FeeHoldCode = CurrentRow.FeeHoldCode
            AddHandler WindowValidation, AddressOf EditValidation
            ' The original values are kept so that EditValidation can tell whether anything was
            ' changed.
            Properties.Add("EntryKey", Key)
            Properties.Add("SummaR", CurrentRow.SummaR)
            Properties.Add("Days", CurrentRow.Days)
            Properties.Add("Hours", CurrentRow.Hours)
            ShowDialog()
        End Sub

        ''' <summary>
        ''' Saves only when SummaR, Days or Hours differ from the values the dialog opened with. On
        ''' any exception it reports the error and marks validation as failed.
        ''' </summary>
        Private Sub EditValidation(dialog As DialogWindow, args As DialogWindowValidationArgs)
            Try
                Dim User As String
                Dim SummaR As Decimal
                Dim Days As Decimal
                Dim Hours As Decimal
                Dim MonthDifference As Integer
                Dim EntryKey As WEditEntriesRowKey
                Dim Doc As Document
                ' The log comment stored with the document names the employee code.
                User = String.Format(BusinessObjects.Resources.Resources.EmployeeEditOneRecord, CurrentRow.EmployeeCode)
                SummaR = Properties("SummaR")
                Days = Properties("Days")
                Hours = Properties("Hours")
                If Not (SummaR = dialog.Value("SUMMR") AndAlso Days = dialog.Value("Days") AndAlso Hours = dialog.Value("Hours")) Then
                    Doc = BOS.CS.LoadDocument(CurrentRow.OPISN, False)
                    With dialog
                        BOS.BeginTrans()
                        ' Takes exclusive transaction-scoped locks on the document and on the
                        ' employee, each with its own message, before the document is changed.
                        BOS.AppLock("Document", Doc.ISN.ToString, DocChanged, "Exclusive", "Transaction", 0, "public")
                        BOS.AppLock("Employee", CurrentRow.EmplID.ToString, String.Format(BusinessObjects.Resources.Resources.EmployeeResourceLocked, CurrentRow.EmployeeCode), "Exclusive", "Transaction", 0, "public")
                        EntryKey = .Properties("EntryKey")
                        If EntryKey.FeeHoldCode = "942" Then EntryKey.Clone.FeeHoldCode = "943"
                        ' Picks the document type by code. Benefit codes change a SocBenefitCalc
                        ' day/sum line. "941" and "942" change a VacationCalc line. "945" changes
                        ' a VacCompensation. "990" and "991" change only absence days. A
                        ' ConstFeeHold document changes days, hours and amount. Anything else is
                        ' treated as an AutoFeeHold and changes only the amount.
                        If BOS.CS.SysFeeIsBenefit(EntryKey.FeeHoldCode) Then
                            With DirectCast(Doc, WG_SocBenefitCalc)
                                .EmplCode = CurrentRow.EmployeeCode
                                If EntryKey.FeeHoldCode <> "947" Then
                                    .DaySummList(0).Day = dialog.Value("Days")
                                    .DaySummList(0).Summ = dialog.Value("SUMMR")
                                    .Store(New StoreRequest With {.MakeDraft = False, .DocLogComment = User, .IsDataChanged = False})
                                Else
                                    MonthDifference = DateDiff("m", WEditEntriesDataView.CalcDate, CurrentRow.VacDate)
                                    .DaySummList(MonthDifference).Day = dialog.Value("Days")
                                    .DaySummList(MonthDifference).Summ = dialog.Value("SUMMR")
                                    .Store(New StoreRequest With {.MakeDraft = False, .DocLogComment = User, .IsDataChanged = False})
                                End If
                            End With
                        ElseIf EntryKey.FeeHoldCode = "941" OrElse EntryKey.FeeHoldCode = "942" Then
                            With DirectCast(Doc, WG_VacationCalc)
                                .EmplCode = CurrentRow.EmployeeCode
                                If EntryKey.FeeHoldCode = "941" Then
                                    .DaySummList(0).Day() = dialog.Value("Days")
                                    .DaySummList(0).Summ() = dialog.Value("SUMMR")
                                Else
                                    If DateAndTime.Month(DateAdd("d", -1, CurrentRow.VacDate)) = DateAndTime.Month(WEditEntriesDataView.CalcDate) Then
                                        .DaySummList(1).Day = dialog.Value("Days")
                                        .DaySummList(1).Summ = dialog.Value("SUMMR")
                                    Else
                                        .DaySummList(2).Day = dialog.Value("Days")
                                        .DaySummList(2).Summ = dialog.Value("SUMMR")
                                    End If
                                End If
                                .Store(New StoreRequest With {.MakeDraft = False, .DocLogComment = User, .IsDataChanged = False})
                            End With
                        ElseIf EntryKey.FeeHoldCode = "945" Then
                            With DirectCast(Doc, WG_VacCompensation)
                                .EmplCode = CurrentRow.EmployeeCode
                                .Day = CInt(dialog.Value("Days"))
                                .Summ = dialog.Value("SUMMR")
                                .Store(New StoreRequest With {.MakeDraft = False, .DocLogComment = User, .IsDataChanged = False})
                            End With
                        ElseIf EntryKey.FeeHoldCode = "990" OrElse EntryKey.FeeHoldCode = "991" Then
                            With DirectCast(Doc, WG_Absences)
                                mEmplID = CurrentRow.EmplID
                                ' Find uses mEmplID, which is set just above. If the employee has
                                ' no line in the list, the document is still stored unchanged.
                                Dim Row As WG_Absences.WGAbsencesSpecificationRow = .EmplList.Find(AddressOf FindEmplInList)
                                If Not (Row Is Nothing) Then Row.Days = CInt(dialog.Value("Days"))
                                .Store(New StoreRequest With {.MakeDraft = False, .DocLogComment = User, .IsDataChanged = False})
                            End With
                        ElseIf Doc.DocType = BusinessObjects.DocumentType.WG_ConstFeeHoldDoc Then
                            With DirectCast(Doc, WG_ConstFeeHold)
                                mEmplID = CurrentRow.EmplID
                                Dim Row As WG_ConstFeeHold.WGConstFeeHoldSpecificationRow = .EmplList.Find(AddressOf FindEmplInList)
                                If Not (Row Is Nothing) Then
                                    Row.Days = CInt(dialog.Value("Days"))
                                    Row.Hours = dialog.Value("Hours")
                                    Row.SummaR = dialog.Value("SUMMR")
                                End If
                                .EditedEmplID = mEmplID
                                .Store(New StoreRequest With {.MakeDraft = False, .DocLogComment = User, .IsDataChanged = False})
                            End With
                        Else
                            With DirectCast(Doc, WG_AutoFeeHold)
                                mEmplID = CurrentRow.EmplID
                                Dim Row As WG_ConstFeeHold.WGConstFeeHoldSpecificationRow = .EmplList.Find(AddressOf FindEmplInList)
                                If Not (Row Is Nothing) Then Row.SummaR = dialog.Value("SUMMR")
                                .EditedEmplID = mEmplID
                                .Store(New StoreRequest With {.MakeDraft = False, .DocLogComment = User, .IsDataChanged = False})
                            End With
                        End If
                        ' The grid is refreshed only after the commit succeeds.
                        BOS.CommitTrans()
                        If Main.CurrentViewPanel IsNot Nothing Then Main.CurrentViewPanel.Update(EntryKey, True)
                    End With
                End If
            Catch ex As Exception
                ErrorHandler(ex)
                args.isValid = False
            End Try
        End Sub

        ''' <summary>
        ''' Rescales the result amount as days change. For example, an original sum of 21000 over 21
        ''' timesheet days, with 10 days entered and Coeff 0, gives 10000. Hours become 10 × 8 = 80.
        ''' A non-zero Coeff multiplies the amount.
        ''' </summary>
        Private Sub CE_Day_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles CE_Day.EditValueChanged
            Try
                If CurrentRow Is Nothing Then Exit Sub
                If CurrentRow.FHType <> "9" Then
                    If TabelDays <> 0 AndAlso TabelHours <> 0 Then
                        If CurrentRow.Coeff <> 0 Then
                            CE_SummR.Value = ((CE_Summ.Value / TabelDays) * CE_Day.Value * CurrentRow.Coeff).RoundAs(BOS.Params.WgRoundDegree)
                        Else
                            CE_SummR.Value = ((CE_Summ.Value / TabelDays) * CE_Day.Value).RoundAs(BOS.Params.WgRoundDegree)
                        End If
                        CE_Hours.Value = (CE_Day.Value * TabelHours).RoundAs(2)
                    End If
                Else
                    ' For FHType "9" the amount is the daily average times days. Codes "990" and
                    ' "991" have no amount field, so they are skipped.
                    If CurrentRow.FeeHoldCode <> "990" AndAlso CurrentRow.FeeHoldCode <> "991" Then
                        CE_SummR.Value = (CE_Summ.Value * CE_Day.Value).RoundAs(BOS.Params.WgRoundDegree)
                    End If
                End If
            Catch ex As Exception
                ErrorHandler(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Recomputes the amount from an hourly rate, Summ / (TabelDays × TabelHours). For example,
        ''' 21000 / (21 × 8) = 125 per hour, and 80 hours give 10000.
        ''' </summary>
        Private Sub CE_Hours_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles CE_Hours.EditValueChanged
            Try
                If TabelHours <> 0 Then
                    ' With no timesheet days, TabelHours already holds the total hours, so
                    ' treating days as 1 makes the rate Summ / GenHours. For example, 2000 over 40
                    ' hours gives 50 per hour.
                    If TabelDays = 0 Then TabelDays = 1
                    If CurrentRow IsNot Nothing Then
                        If CurrentRow.Coeff <> 0 Then
                            CE_SummR.Value = ((CE_Summ.Value / (TabelDays * TabelHours)) * CE_Hours.Value * CurrentRow.Coeff).RoundAs(BOS.Params.WgRoundDegree)
                        Else
                            CE_SummR.Value = ((CE_Summ.Value / (TabelDays * TabelHours)) * CE_Hours.Value).RoundAs(BOS.Params.WgRoundDegree)
                        End If
                    Else
                        CE_SummR.Value = ((CE_Summ.Value / (TabelDays * TabelHours)) * CE_Hours.Value).RoundAs(BOS.Params.WgRoundDegree)
                    End If
                End If
            Catch ex As Exception
                ErrorHandler(ex)
            End Try
        End Sub
        ''' <summary>
        ''' Predicate for List.Find on fee-hold lines, matching the employee stored in mEmplID.
        ''' </summary>
        Private Function FindEmplInList(xRow As WG_ConstFeeHold.WGConstFeeHoldSpecificationRow) As Boolean
            Return xRow.EmplID = mEmplID
        End Function
        ''' <summary>
        ''' Same match for absence lines. The overload is chosen by the row type of the list being
        ''' searched.
        ''' </summary>
        Private Function FindEmplInList(xRow As WG_Absences.WGAbsencesSpecificationRow) As Boolean
            Return xRow.EmplID = mEmplID
        End Function
    End Class
End Class
End Namespace
