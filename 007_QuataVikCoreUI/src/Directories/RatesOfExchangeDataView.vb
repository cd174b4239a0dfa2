' Lists exchange rates (currency, date, rate and base amount) for a chosen period and set of
' currencies, and offers dialogs to add, copy, edit, view and delete single rates. The constructor
' fixes the data provider, grid columns and the three parameters; ShowDialog fills those
' parameters from a dialog, and ApplyParametersToDataProvider copies them onto the provider before
' data loads. A rate is identified by its date plus currency code, so edit and view dialogs lock
' both fields. Each change goes through the provider inside a BOS BeginTrans/CommitTrans pair, and
' the current view panel is then refreshed by a key built from that date and currency.
Namespace Directories
    Public Class RatesOfExchangeDataView
        Inherits DataView(Of Core.Directories.RatesOfExchangeRow, BusinessObjectsServerBase)

        ''' <summary>
        ''' When False, the first non-refresh ShowDialog skips the dialog and keeps the current
        ''' parameter values, which start at today for both dates and an empty currency list.
        ''' </summary>
        Private mShowIntialDialog As Boolean
        ''' <summary>
        ''' The parameters dialog of the last ShowDialog; its validation reads it back.
        ''' </summary>
        Private Dialog As DialogWindow

        Public Sub New(Optional ShowIntialDialog As Boolean = True)
            MyBase.New()
            Dim dtp As New Core.Directories.RatesOfExchangeDataProvider(Settings.HostingEnvironment.BOS)
            DataProvider = dtp
            With Columns
                .Add("Curr", Resources.Currency)
                .Add("Date", Resources.DateWord)
                With .Add("Rate", Resources.ExchangeRateShort)
                    ' The 11,4 format matches the numeric control in ShowEditDialog, so the grid
                    ' shows rates with the same four decimals that the editor accepts.
                    .Format = DecimalExtension.GetCurrencyFormat(11, 4)
                End With
                With .Add("Base", Resources.At)
                    .Format = DecimalExtension.GetNumberFormat(5, 0)
                End With
            End With
            AddParameter("DateBegin", Resources.DatePeriodBegin, Date.Today, "dd/MM/yy", True)
            AddParameter("DateEnd", Resources.DatePeriodEnd, Date.Today, "dd/MM/yy", True)
            AddParameter("Curr", Resources.Currencies, "", , True)

            mShowIntialDialog = ShowIntialDialog
        End Sub

        ''' <summary>
        ''' Curr, DateBegin and DateEnd read and write the Parameters collection directly, so the
        ''' dialog, the caption and ApplyParametersToDataProvider all see the same values.
        ''' </summary>
        Public Property Curr() As String
            Get
                Return Parameters("Curr").Value
            End Get
            Set(ByVal Value As String)
                Parameters("Curr").Value = Value
            End Set
        End Property

        Public Property DateBegin() As Date?
            Get
                Return Parameters("DateBegin").Value
            End Get
            Set(ByVal Value As Date?)
                Parameters("DateBegin").Value = Value
            End Set
        End Property

        Public Property DateEnd() As Date?
            Get
                Return Parameters("DateEnd").Value
            End Get
            Set(ByVal Value As Date?)
                Parameters("DateEnd").Value = Value
            End Set
        End Property

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "RatesOfExchange"
            End Get
        End Property

        Public Overrides Function Caption() As String
            ' Both dates go through FormatDDMMYY and are joined with " - ", so the title shows the
            ' loaded period after the fixed rates text.
            Return InnerCaption & " " & DateBegin.FormatDDMMYY & " - " & DateEnd.FormatDDMMYY
        End Function

        Private ReadOnly Property InnerCaption() As String
            Get
                Return Resources.ExchangeRates
            End Get
        End Property

        Public Overrides ReadOnly Property DialogSupported As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property HelpID() As String
            Get
                ' The help topic depends on the system type: Trade gets a purchases topic and
                ' every other type gets an accounting topic.
                If SettingsHelper.SystemType = SystemTypes.Trade Then
                    Return "Purchases_Lists_OtherLists_ExchangeRates"
                Else
                    Return "Accounting_Lists_ExchangeRates"
                End If
            End Get
        End Property

        Protected Overrides Function ShowDialog(ByVal UseParamValues As Boolean, ByVal IsRefreshMode As Boolean) As Boolean
            ' Refresh mode always shows the dialog; on first open the dialog is shown only if the
            ' constructor asked for it, and skipping it returns True as if OK was pressed.
            If Not IsRefreshMode AndAlso Not mShowIntialDialog Then
                Return True
            End If

            Dim dvCurr As New CurrencyDataView(True)
            Dialog = New DialogWindow(Nothing) With {.Caption = InnerCaption, .Name = Name, .HelpId = HelpID}

            Dim lgrView As DevExpress.Xpf.LayoutControl.LayoutGroup = Dialog.AddHorizontalLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group)
            If Not IsRefreshMode Then Dialog.AddStoreValuesButton(lgrView)
            Dim dateBeginControl As DateEditControl = Dialog.AddDateControl(lgrView, "DateBegin", Resources.DatePeriod, , , True)
            dateBeginControl.EditValue = If(UseParamValues, DateBegin, Settings.HostingEnvironment.DateBegin)
            Dim dateEndControl As DateEditControl = Dialog.AddDateControl(lgrView, "DateEnd", "", , , True)
            dateEndControl.EditValue = If(UseParamValues, DateEnd, Settings.HostingEnvironment.DateEnd)
            Dialog.AddSpecialDateButton(lgrView, dateBeginControl, dateEndControl)

            Dim dlgCurr As MultiSelectDropDownControl = Dialog.AddMultiSelectDropDownControl("Curr", Resources.Currencies, dvCurr)
            ' An empty string leaves no currency selected when stored values are not used.
            dlgCurr.SelectedString = If(UseParamValues, Curr, String.Empty)

            AddHandler Dialog.WindowValidation, AddressOf ParametersDialogValidation
            ' Parameters are overwritten only when the dialog is confirmed; on cancel the earlier
            ' values stay and False is returned.
            If Dialog.ShowDialog Then
                DateBegin = Dialog.GetDateValue("DateBegin")
                DateEnd = Dialog.GetDateValue("DateEnd")
                Curr = Dialog.GetStringValue("Curr")
                Return True
            Else
                Return False
            End If
        End Function

        Private Sub ParametersDialogValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
            ' The period check runs only when both dates are filled, so a dialog with one empty
            ' date passes this handler unchanged.
            If dialog.GetDateValue("DateBegin").HasValue AndAlso dialog.GetDateValue("DateEnd").HasValue Then
                Settings.ValidateWrongPeriod(dialog.GetDateValue("DateBegin"), dialog.GetDateValue("DateEnd"))
            End If
        End Sub

        Protected Overrides Sub ApplyParametersToDataProvider()
            ' The constructor always assigns a RatesOfExchangeDataProvider, so this cast matches
            ' the stored object.
            Dim dtp As Core.Directories.RatesOfExchangeDataProvider = DataProvider
            dtp.Curr = Curr
            dtp.DateBegin = DateBegin
            dtp.DateEnd = DateEnd
        End Sub

        Public Overrides ReadOnly Property AllowAdd As Boolean
            Get
                ' Add, edit, delete, copy and export all follow AllowOperation, while viewing
                ' stays allowed in every case.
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

        Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
            With dvp
                ' The default Date-then-Curr ascending sort is applied only when the panel has no
                ' sort yet, so a user's own sort survives reloads.
                If Not .IsSorted Then
                    .ColumnSortOrder("Date") = DevExpress.Data.ColumnSortOrder.Ascending
                    .ColumnSortOrder("Curr") = DevExpress.Data.ColumnSortOrder.Ascending
                End If
            End With
            MyBase.BeforeLoadData(dvp)
        End Sub

        Public Overrides ReadOnly Property LoadingIndication As LoadIndication
            Get
                Return LoadIndication.Allways
            End Get
        End Property

        Public Overrides Sub Add()
            ShowEditDialog(DialogWindowMode.NewMode)
        End Sub

        Public Overrides Sub CreateCopy()
            ShowEditDialog(DialogWindowMode.NewMode, True)
        End Sub

        Public Overrides Sub Edit()
            ShowEditDialog(DialogWindowMode.EditMode)
        End Sub

        Public Overrides Sub View()
            ShowEditDialog(DialogWindowMode.ViewMode)
        End Sub

        Public Overrides Sub Delete()
            ' Nothing happens without a current panel and a focused row; the confirmation defaults
            ' to No, so only an explicit Yes deletes.
            If Settings.HostingEnvironment.CurrentViewPanel Is Nothing Then Exit Sub
            Dim row As Core.Directories.RatesOfExchangeRow = Settings.HostingEnvironment.CurrentViewPanel.FocusedRow
            If row Is Nothing Then Exit Sub
            Dim dtp As Core.Directories.RatesOfExchangeDataProvider = DataProvider
            If MessageBox.Show(String.Format(Resources.ConfRecordDel, row.Date.FormatDDMMYY & " - " & row.Curr), Settings.HostingEnvironment.ApplicationName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                Settings.HostingEnvironment.BOS.BeginTrans()
                ' The delete passes the row's TS value, read when the list was loaded, together
                ' with its date and currency.
                dtp.Delete(row.Date, row.Curr, row.TS)
                Settings.HostingEnvironment.BOS.CommitTrans()
                Dim nkd As New Core.Directories.RatesOfExchangeRow.RatesOfExchangeRowKey
                nkd.Date = row.Date
                nkd.Curr = row.Curr
                ' The panel is refreshed by the deleted row's date-and-currency key.
                Settings.HostingEnvironment.CurrentViewPanel.Update(nkd, True)
            End If
        End Sub

        ''' <summary>
        ''' One dialog serves every mode: date and currency are read-only in Edit and View because
        ''' they identify the rate, while Rate and Base are locked only in View.
        ''' </summary>
        Private Sub ShowEditDialog(ByVal Mode As DialogWindowMode, Optional forCreateCopy As Boolean = False)
            Dim row As Core.Directories.RatesOfExchangeRow = Nothing
            Dim dlg As New DialogWindow(Nothing) With {.Caption = Resources.ExchangeRate, .HelpId = HelpID, .Mode = Mode}
            With dlg
                Dim dateControl As DateEditControl = .AddDateControl("Date", Resources.DateWord)
                dateControl.IsReadOnly = Mode = DialogWindowMode.EditMode OrElse Mode = DialogWindowMode.ViewMode
                ' The current date is only the default for a new rate; edit, view and copy
                ' overwrite it from the focused row below.
                dateControl.EditValue = Settings.HostingEnvironment.CurrentDate

                Dim Currs As DropDownControl = .AddDropDownControl("Curr", Resources.Currency, New CurrencyDataView(True))
                Currs.IsReadOnly = Mode = DialogWindowMode.EditMode OrElse Mode = DialogWindowMode.ViewMode

                Dim Rate As PopupCalcEditExt = .AddNumericControl("Rate", Resources.ExchangeRateShort, 11, 4)
                Rate.IsReadOnly = Mode = DialogWindowMode.ViewMode
                Dim BaseAmt As PopupCalcEditExt = .AddNumericControl("Base", Resources.At, 5, 0)
                BaseAmt.IsReadOnly = Mode = DialogWindowMode.ViewMode

                ' A copy runs in NewMode but is prefilled from the focused row, so date and
                ' currency stay editable and AddValidation inserts a new record; with no panel or
                ' focused row the dialog is never shown.
                If Mode = DialogWindowMode.EditMode OrElse Mode = DialogWindowMode.ViewMode OrElse forCreateCopy Then
                    If Settings.HostingEnvironment.CurrentViewPanel Is Nothing Then Exit Sub
                    row = Settings.HostingEnvironment.CurrentViewPanel.FocusedRow
                    If row Is Nothing Then Exit Sub
                    dlg("Date") = row.Date
                    dlg("Curr") = row.Curr
                    dlg("Rate") = row.Rate
                    dlg("Base") = row.Base
                Else
                    ' A new rate starts at 0 per 1 unit. The list's currency filter is preselected
                    ' only if it trims to three characters or fewer: a three-character value is
                    ' set, a seven-character one is not.
                    dlg("Rate") = Decimal.Zero
                    dlg("Base") = Decimal.One
                    If Not String.IsNullOrWhiteSpace(Curr) AndAlso Curr.Trim.Length <= 3 Then dlg("Curr") = Curr
                End If

                If Mode = DialogWindowMode.NewMode Then
                    AddHandler dlg.WindowValidation, AddressOf AddValidation
                ElseIf Mode = DialogWindowMode.EditMode Then
                    ' Каже що зміни збережено хоча насправді нічого не змінилось через ТС
                    AddHandler dlg.WindowValidation, AddressOf EditValidation
                    ' TS is kept in the dialog's Properties so EditValidation can pass the loaded
                    ' row's TS to dtp.Edit.
                    If row IsNot Nothing Then .Properties.Add("TS", row.TS)
                    ' Focus starts on Rate because date and currency cannot be changed in edit
                    ' mode.
                    dlg.SetFocusOnActivation = Rate
                End If

                dlg.ShowDialog()
            End With
        End Sub

        ''' <summary>
        ''' Runs when a new or copied rate is confirmed. A rate for the BOS national currency (NCC)
        ''' is refused with an ASException. Any exception from that check or from the insert is
        ''' reported through ErrorHandler, marks the dialog invalid and sends focus to Date, so the
        ''' dialog stays open for correction.
        ''' </summary>
        Private Sub AddValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
            Try
                Dim dtp As Core.Directories.RatesOfExchangeDataProvider = DataProvider
                With dialog
                    Dim d As Date = .GetDateValue("Date")
                    Dim c As String = .GetStringValue("Curr")
                    Dim r As Decimal = .GetdecValue("Rate")
                    Dim b As Decimal = .GetdecValue("Base")

                    ' Rates are kept only for foreign currencies, so entering the NCC code itself
                    ' is rejected before any transaction starts.
                    If c = Settings.HostingEnvironment.BOS.NCC Then Throw New ASException(String.Format(Resources.RvlAMDisntCurrency, Settings.HostingEnvironment.BOS.NCC))

                    Settings.HostingEnvironment.BOS.BeginTrans()
                    dtp.Add(d, c, r, b)
                    Settings.HostingEnvironment.BOS.CommitTrans()

                    Dim key As New Core.Directories.RatesOfExchangeRow.RatesOfExchangeRowKey
                    key.Date = d
                    key.Curr = c
                    ' Refreshing by the new key brings the inserted row into the panel when a
                    ' panel is open.
                    If Settings.HostingEnvironment.CurrentViewPanel IsNot Nothing Then Settings.HostingEnvironment.CurrentViewPanel.Update(key)
                End With
            Catch ex As Exception
                Settings.HostingEnvironment.ErrorHandler(ex)
                args.isValid = False
                args.SetFocusWhenInvalidSave = dialog.GetUIElement("Date")
            End Try
        End Sub

        Private Sub EditValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
            Try
                Dim dtp As Core.Directories.RatesOfExchangeDataProvider = DataProvider

                With dialog
                    Dim d As Date = .GetDateValue("Date")
                    Dim c As String = .GetStringValue("Curr")
                    Dim r As Decimal = .GetdecValue("Rate")
                    Dim b As Decimal = .GetdecValue("Base")

                    Settings.HostingEnvironment.BOS.BeginTrans()
                    ' The edit passes the TS captured in ShowEditDialog, so it refers to the
                    ' version of the row the dialog was opened on.
                    dtp.Edit(d, c, r, b, .Properties("TS"))
                    Settings.HostingEnvironment.BOS.CommitTrans()

                    Dim key As New Core.Directories.RatesOfExchangeRow.RatesOfExchangeRowKey
                    key.Date = d
                    key.Curr = c
                    Settings.HostingEnvironment.CurrentViewPanel.Update(key)
                End With
            Catch ex As Exception
                Settings.HostingEnvironment.ErrorHandler(ex)
                ' Failure keeps the edit dialog open; unlike AddValidation, focus is not moved.
                args.isValid = False
            End Try
        End Sub

        ''' <summary>
        ''' Each exported row becomes a one-element array with a single ExchangeRate; the currency
        ''' code is trimmed so surrounding spaces in the stored code are not exported.
        ''' </summary>
        Public Overrides Function PrepareToExport(ByVal row As Core.Directories.RatesOfExchangeRow) As Exchange.ExchangeBase()
            Dim ExchngBS(0) As Exchange.ExchangeBase
            With ExchngBS
                Dim item As New Exchange.ExchangeRate
                item.Date = row.Date
                item.CurrencyCode = row.Curr.Trim
                item.Rate = row.Rate
                item.Base = row.Base
                .SetValue(item, 0)
            End With
            Return ExchngBS
        End Function

    End Class
End Namespace
