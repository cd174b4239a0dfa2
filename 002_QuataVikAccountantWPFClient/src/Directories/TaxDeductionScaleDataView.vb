' Presents a tax deduction scale, a list of sum ranges each with a percentage, as a grid and
' drives adding, editing, viewing, deleting and exporting its rows. The constructor keeps a table
' name and gets a data provider for it. Caption, name, dialog and validation dispatch, and export
' type all branch on that name and throw for any other value. Add, Edit and View open one dialog
' in different modes. In new and edit mode, the dialog's validation handler writes the row through
' the provider inside a transaction and then refreshes the current view panel.
Imports DevExpress.Xpf.Editors
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.Exchange
Imports QuataVik.Core.Exchange

Namespace Directories

    Public Class TaxDeductionScaleDataView : Inherits DataView(Of TaxDeductionScaleRow, BusinessObjectsServer)

        ''' <summary>
        ''' Table name from the constructor. Only "INCOMETAX", "PENSIONTAX" and
        ''' "INDIVIDUALPENSIONTAX" are accepted, and members check this only when they branch on it,
        ''' not at construction.
        ''' </summary>
        Private sTableName As String

        Public Sub New(TableName As String)
            MyBase.New()
            sTableName = TableName
            ' The provider is fetched per table name, so this one view class serves all three
            ' scales; later members cast it to TaxDeductionScaleDataProvider.
            DataProvider = Main.BOS.Data.GetTaxDeductionScaleDataProvider(sTableName)
            With Columns
                ' Sums are formatted with 13 digits and no decimals and the percent with 6 digits
                ' and 2 decimals, the same sizes the edit dialog's numeric controls use.
                .Add("InitSumma", BusinessObjects.Resources.Resources.WgListEntryInitSumm).Format = GetCurrencyFormat(13, 0)
                .Add("EndSumma", BusinessObjects.Resources.Resources.WgListEntryEndSumm).Format = GetCurrencyFormat(13, 0)
                .Add("Percent", Core.Resources.Percent).Format = GetNumberFormat(6, 2)
            End With

        End Sub

        ''' <summary>
        ''' Assigns the result to the function name instead of returning it; an unknown table name
        ''' throws rather than giving an empty caption. The edit dialog also uses this as its title.
        ''' </summary>
        Public Overrides Function Caption() As String
            Select Case sTableName
                Case "INCOMETAX" : Caption = BusinessObjects.Resources.Resources.IncomeTax
                Case "PENSIONTAX" : Caption = BusinessObjects.Resources.Resources.PensionTax
                Case "INDIVIDUALPENSIONTAX" : Caption = BusinessObjects.Resources.Resources.IndividualPensionTax
                Case Else : Throw New ASException(String.Format(Core.Resources.InvalidTableName, sTableName))
            End Select
        End Function

        Public Overrides ReadOnly Property Name As String
            Get
                Select Case sTableName
                    Case "INCOMETAX" : Return "IncomeTax"
                    Case "PENSIONTAX" : Return "PensionTax"
                    Case "INDIVIDUALPENSIONTAX" : Return "IndividualPensionTax"
                    Case Else : Throw New ASException(String.Format(Core.Resources.InvalidTableName, sTableName))
                End Select
            End Get
        End Property

        ''' <summary>
        ''' The same help topic is returned for all three tables and is passed on to the edit
        ''' dialog.
        ''' </summary>
        Public Overrides ReadOnly Property HelpID As String
            Get
                Return "Salary_Lists_IncomeTaxScale"
            End Get
        End Property

        ''' <summary>
        ''' Add, edit, delete and export share the base class's AllowOperation permission, while
        ''' AllowView always returns True.
        ''' </summary>
        Public Overrides ReadOnly Property AllowAdd As Boolean
            Get
                Return MyBase.AllowOperation
            End Get
        End Property

        Public Overrides ReadOnly Property AllowEdit As Boolean
            Get
                Return MyBase.AllowOperation
            End Get
        End Property

        Public Overrides ReadOnly Property AllowView() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property AllowDelete As Boolean
            Get
                Return MyBase.AllowOperation
            End Get
        End Property

        Public Overrides ReadOnly Property AllowExport As Boolean
            Get
                Return MyBase.AllowOperation
            End Get
        End Property

        ''' <summary>
        ''' Reads and writes the "ScaleTypeCode" entry of Parameters; ApplyParametersToDataProvider
        ''' does not pass this value to the provider.
        ''' </summary>
        Public Property ScaleTypeCode As String
            Get
                Return CStr(Parameters("ScaleTypeCode").Value)
            End Get
            Set(Value As String)
                Parameters("ScaleTypeCode").Value = Value
            End Set
        End Property

        Public Overrides ReadOnly Property DialogSupported As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Fixed scale date passed to every provider call in this view: delete checks, delete, add,
        ''' edit, the last-row lookup and the provider's ScaleDateBegin.
        ''' </summary>
        Dim ScaleDate As DateTime = New DateTime(2013, 1, 1)

        ''' <summary>
        ''' Pushes the fixed scale date into the provider rather than any value taken from
        ''' Parameters.
        ''' </summary>
        Protected Overrides Sub ApplyParametersToDataProvider()
            DirectCast(DataProvider, TaxDeductionScaleDataProvider).ScaleDateBegin = ScaleDate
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

        ''' <summary>
        ''' Returns quietly when there is no panel or no focused row. ValidateDelete runs before the
        ''' confirmation, so a refused delete raises before the user is asked. The prompt shows the
        ''' starting sum formatted like the grid column, and No is the default button.
        ''' </summary>
        Public Overrides Sub Delete()
            If Main.CurrentViewPanel Is Nothing Then Return
            Dim Row As TaxDeductionScaleRow = DirectCast(Main.CurrentViewPanel.FocusedRow, TaxDeductionScaleRow)
            If Row Is Nothing Then Return

            With CType(DataProvider, TaxDeductionScaleDataProvider)
                .ValidateDelete(Row.ID, ScaleDate)

                If MessageBox.Show(String.Format(Core.Resources.ConfRecordDel, CurrencyFormat(Row.InitSumma, 13, 0)),
                    CommonConst.ProgramName, Windows.MessageBoxButton.YesNo, Windows.MessageBoxImage.Question, Windows.MessageBoxResult.No) = Windows.MessageBoxResult.Yes Then
                    ' The delete sends the row's TS together with its ID inside a server
                    ' transaction, and afterwards the panel is asked to update that ID.
                    Main.BOS.BeginTrans()
                    .Delete(Row.ID, Row.TS, ScaleDate)
                    Main.BOS.CommitTrans()
                    Main.CurrentViewPanel.Update(Row.ID, True)
                End If
            End With
        End Sub

        ''' <summary>
        ''' All three known tables currently use the standard dialog; the Select exists so that an
        ''' unknown name raises the same error as elsewhere.
        ''' </summary>
        Private Sub ShowEditDialog(mode As DialogWindowMode)
            Select Case sTableName
                Case "PENSIONTAX", "INCOMETAX", "INDIVIDUALPENSIONTAX"
                    ShowStandardEditDialog(mode)
                Case Else : Throw New ASException(String.Format(Core.Resources.InvalidTableName, sTableName))
            End Select
        End Sub

        Private Sub ShowStandardEditDialog(mode As DialogWindowMode)
            Dim Row As TaxDeductionScaleRow = Nothing
            Dim dataProvider As TaxDeductionScaleDataProvider = DirectCast(Me.DataProvider, TaxDeductionScaleDataProvider)
            With New DialogWindow(Nothing)
                .Caption = Caption()
                .Mode = mode
                .HelpId = HelpID

                ' The starting sum is always read-only. For a new row it is filled from the
                ' previous row's end sum, so ranges follow each other. End sum and percent are
                ' read-only only in view mode.
                CType(.AddNumericControl("INITSUMM", BusinessObjects.Resources.Resources.WgListEntryInitSumm, 13, 0, False, False, True, False), BaseEdit).IsReadOnly = True
                ' Kept in a variable so focus can be placed on it when the dialog opens in new or
                ' edit mode.
                Dim endSumControl As PopupCalcEditExt = .AddNumericControl("ENDSUMM", BusinessObjects.Resources.Resources.WgListEntryEndSumm, 13, 0, True, False, True, False)
                CType(endSumControl, BaseEdit).IsReadOnly = mode = DialogWindowMode.ViewMode
                CType(.AddNumericControl("PERCENT", Core.Resources.Percent, 6, 2, True, False, False, False), BaseEdit).IsReadOnly = (mode = DialogWindowMode.ViewMode)

                ' In edit and view mode the values come from the panel's focused row. If no row is
                ' focused, the controls are left unset.
                If mode = DialogWindowMode.EditMode OrElse mode = DialogWindowMode.ViewMode Then
                    If Main.CurrentViewPanel IsNot Nothing Then
                        Row = CType(Main.CurrentViewPanel.FocusedRow, TaxDeductionScaleRow)
                    End If
                    If Row IsNot Nothing Then
                        .Value("INITSUMM") = Row.InitSumma
                        .Value("ENDSUMM") = Row.EndSumma
                        .Value("PERCENT") = Row.Percent
                    End If
                Else
                    ' For a new row, the start equals GetLastRowEndSumma for the scale date. For
                    ' example, if the last row ends at 50000, the new row starts at 50000, and its
                    ' end sum and percent start at zero.
                    .Value("INITSUMM") = dataProvider.GetLastRowEndSumma(ScaleDate)
                    .Value("ENDSUMM") = Decimal.Zero
                    .Value("PERCENT") = Decimal.Zero
                End If

                ' Only new and edit modes attach a validation handler, so view mode saves nothing.
                ' Edit mode stores TS and ID in the dialog's Properties, and
                ' EditStandardValidation reads them back from there.
                If mode = DialogWindowMode.NewMode Then
                    AddHandler .WindowValidation, AddressOf AddValidation
                    .SetFocusOnActivation = endSumControl
                ElseIf mode = DialogWindowMode.EditMode Then
                    If Row IsNot Nothing Then
                        .Properties.Add("TS", Row.TS)
                        .Properties.Add("ID", Row.ID)
                    End If
                    AddHandler .WindowValidation, AddressOf EditValidation
                    .SetFocusOnActivation = endSumControl
                End If

                .ShowDialog()
            End With
        End Sub

        Private Sub AddValidation(dialog As DialogWindow, args As DialogWindowValidationArgs)
            Select Case sTableName
                Case "PENSIONTAX", "INCOMETAX", "INDIVIDUALPENSIONTAX"
                    AddStandardValidation(dialog, args)
                Case Else : Throw New ASException(String.Format(Core.Resources.InvalidTableName, sTableName))
            End Select
        End Sub

        ''' <summary>
        ''' sErrorElement starts as ENDSUMM and switches to PERCENT only on the over-100 check. Any
        ''' exception, including ones from Validate or Add, goes to Settings.ErrorHandler, marks the
        ''' dialog invalid so it stays open, and focuses that control. For example, a percent of 120
        ''' focuses PERCENT, while a provider rejection focuses ENDSUMM.
        ''' </summary>
        Private Sub AddStandardValidation(dialog As DialogWindow, args As DialogWindowValidationArgs)
            Dim sErrorElement As String = "ENDSUMM"
            Try
                Dim R As New TaxDeductionScaleRow
                With dialog
                    ' Only INCOMETAX rows get ScaleDateBegin set before validation.
                    If sTableName = "INCOMETAX" Then R.ScaleDateBegin = ScaleDate
                    ' DirectCast to Decimal requires the dialog values to be boxed Decimals; any
                    ' other type throws and is caught below.
                    R.EndSumma = DirectCast(.Value("ENDSUMM"), Decimal)
                    R.Percent = DirectCast(.Value("PERCENT"), Decimal)
                    With CType(DataProvider, TaxDeductionScaleDataProvider)
                        ' Exactly 100 passes; 100.01 is rejected.
                        If R.Percent > 100D Then
                            sErrorElement = "PERCENT"
                            Throw New ASException(Core.Resources.PercentLessHundred)
                        End If

                        .Validate(R, True)

                        Main.BOS.BeginTrans()
                        ' Add receives R.ID, the end sum, the percent and the scale date but no
                        ' start sum. The R.ID value as it stands after the call is then used to
                        ' refresh the panel.
                        .Add(R.ID, R.EndSumma, R.Percent, ScaleDate)
                        Main.BOS.CommitTrans()
                        If Main.CurrentViewPanel IsNot Nothing Then Main.CurrentViewPanel.Update(R.ID, True)
                    End With
                End With
            Catch ex As Exception
                Settings.ErrorHandler(ex)
                args.isValid = False
                args.SetFocusWhenInvalidSave = dialog.GetUIElement(sErrorElement)
            End Try
        End Sub

        Private Sub EditValidation(dialog As DialogWindow, args As DialogWindowValidationArgs)
            Select Case sTableName
                Case "PENSIONTAX", "INCOMETAX", "INDIVIDUALPENSIONTAX"
                    EditStandardValidation(dialog, args)
                Case Else : Throw New ASException(String.Format(Core.Resources.InvalidTableName, sTableName))
            End Select
        End Sub

        ''' <summary>
        ''' The percent check runs first. Any exception is reported and marks the dialog invalid,
        ''' but unlike the add path no control is chosen for focus.
        ''' </summary>
        Private Sub EditStandardValidation(dialog As DialogWindow, args As DialogWindowValidationArgs)
            Try
                Dim dp As TaxDeductionScaleDataProvider = DirectCast(DataProvider, TaxDeductionScaleDataProvider)
                With dialog
                    If DirectCast(.Value("PERCENT"), Decimal) > 100D Then
                        Throw New ASException(Core.Resources.PercentLessHundred)
                    End If
                    Main.BOS.BeginTrans()

                    Dim R As New TaxDeductionScaleRow
                    R.EndSumma = DirectCast(.Value("ENDSUMM"), Decimal)
                    R.Percent = DirectCast(.Value("PERCENT"), Decimal)
                    ' ID is read as Short and TS as Byte(), matching what ShowStandardEditDialog
                    ' stored. Validate is called with False here, where the add path passes True.
                    R.ID = DirectCast(.Properties("ID"), Short)
                    R.TS = DirectCast(.Properties("TS"), Byte())

                    dp.Validate(R, False)

                    dp.Edit(R.ID, R.EndSumma, R.Percent, R.TS, ScaleDate)
                    Main.BOS.CommitTrans()
                    If Main.CurrentViewPanel IsNot Nothing Then Main.CurrentViewPanel.Update(R.ID, True)
                End With
            Catch ex As Exception
                Settings.ErrorHandler(ex)
                args.isValid = False
            End Try
        End Sub

        ''' <summary>
        ''' Builds one exchange object whose type matches the table. It copies ID, EndSumma as
        ''' Amount, Percent, and ScaleDateBegin as ScaleDate; InitSumma is not exported. The result
        ''' is always a one-element array.
        ''' </summary>
        Public Overrides Function PrepareToExport(row As TaxDeductionScaleRow) As ExchangeBase()
            Dim rowEx As TaxDeductionScale = Nothing
            Select Case sTableName
                Case "INCOMETAX" : rowEx = New IncomeTax
                Case "PENSIONTAX" : rowEx = New PensionTax
                Case "INDIVIDUALPENSIONTAX" : rowEx = New IndividualPensionTax
                Case Else : Throw New Core.ASException("Export is not supported")
            End Select

            rowEx.ID = row.ID
            rowEx.Amount = row.EndSumma
            rowEx.Percent = row.Percent
            rowEx.ScaleDate = row.ScaleDateBegin

            Return New ExchangeBase() {rowEx}
        End Function
    End Class

End Namespace
