' Imports exchange rates into the application's rate store from two sources. Import takes the
' current rates from an NBRatesClient, limited to currencies that both that client and the cached
' currency directory know. ImportFromb2b lets the user pick a period and currencies in a dialog
' and fetches the rates through the b2b client. Both routines check for existing rates and ask
' before overwriting them, then store through NBRatesClient.StoreExchangeRates. They can also open
' a RatesOfExchangeDataView filtered to the imported data.
Imports QuataVik.Core.Directories
Imports QuataVik.Core.UI.Directories
Imports System.Windows
Imports System.Windows.Input
Imports Quatavik.Core.GE

Namespace GE
    Public Module ExchangeRates

        Public Sub Import(ShowViewAfterImport As Boolean, Optional OnLogIn As Boolean = False)
            Dim client As New NBRatesClient

            client.Open()

            Dim OnDate As Date
            ' OnDate is handed to GetCurrencyList and then serves as both the start and the end of
            ' the checked, stored and displayed period, so Import works on a single day.
            Dim currencyCBA As List(Of String) = client.GetCurrencyList(OnDate)

            ' Keeps each directory currency that the client's list also contains, in the
            ' directory's order; for example, a directory of USD, EUR, GEL against a client list
            ' of EUR, USD gives USD, EUR.
            Dim Currencies As New List(Of String)
            For Each aCurrency In Settings.HostingEnvironment.BOS.CacheBase.Currencies.GetList()
                For Each aCur In currencyCBA
                    If aCur = aCurrency.Curr Then
                        Currencies.Add(aCur)
                    End If
                Next
            Next

            ' Stops when rates already exist: at log-in it returns silently; otherwise the user is
            ' asked with Yes as the default, and only a No answer aborts, so Yes goes on to
            ' overwrite.
            If (client.ExistsExchangeRates(Settings.HostingEnvironment.BOS, OnDate, OnDate, Currencies)) AndAlso
                (OnLogIn OrElse MessageBox.Show(String.Format(QuataVik.Core.GE.Resources.ExistsExchangeRatesCurrentDate, OnDate.FormatDDMMYY), QuataVik.Core.GE.Resources.CBAImportExchangeRates, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) =
                MessageBoxResult.No) Then
                Return
            End If

            Mouse.OverrideCursor = Cursors.Wait

            Dim importedRates As List(Of RatesOfExchangeRow) = client.GetExchangeRates(Currencies)

            ' StoreExchangeRates is called only with at least one fetched row; an empty result
            ' raises ASException instead.
            If importedRates.Count > 0 Then
                client.StoreExchangeRates(Settings.HostingEnvironment.BOS, OnDate, OnDate, Currencies, importedRates)
            Else
                Throw New ASException(QuataVik.Core.Resources.ExchangeRatesToImportNotFound)
            End If
            Mouse.OverrideCursor = Nothing

            If ShowViewAfterImport Then
                ' The view is filtered to the imported day and to the currencies joined with
                ' commas, e.g. "USD,EUR".
                Dim dv As New RatesOfExchangeDataView(False) With {.DateBegin = OnDate, .DateEnd = OnDate, .Curr = Join(Currencies.ToArray, ",")}
                dv.Show()
            End If
            ' At log-in no question was asked, so a completion message confirms the import
            ' instead.
            If OnLogIn Then MessageBox.Show(QuataVik.Core.GE.Resources.ImportExchangeRatesCompleted, QuataVik.Core.GE.Resources.CBAImportExchangeRates, MessageBoxButton.OK)
        End Sub

        Public Sub ImportFromb2b(ShowViewAfterImport As Boolean)

            Dim dialog As New DialogWindow With {.Caption = QuataVik.Core.GE.Resources.ImportExchangeRatesFromb2b}
            Dim lg = dialog.AddHorizontalLayoutGroup(Nothing)

            ' The period defaults to the hosting environment's DateBegin and DateEnd; the names
            ' given to the controls are the keys later read through dialog.Value.
            Dim de1 = dialog.AddDateControl(lg, "DateBegin", QuataVik.Core.Resources.DatePeriod)
            de1.EditValue = Settings.HostingEnvironment.DateBegin

            Dim de2 = dialog.AddDateControl(lg, "DateEnd")
            de2.EditValue = Settings.HostingEnvironment.DateEnd

            Using client = Settings.HostingEnvironment.BOS.CreateB2BClient
                dialog.AddMultiSelectDropDownControl("Currencies", QuataVik.Core.Resources.Currencies, New QuataVik.Core.UI.DirectoriesInner.b2bAvailableCurrenciesDataView(client, QuataVik.b2b.CountryEnum.GE), True, True)
            End Using
            If dialog.ShowDialog Then
                Dim client As New NBRatesClient
                client.Open()

                Dim dateBegin As Date = dialog.Value("DateBegin")
                Dim dateEnd As Date = dialog.Value("DateEnd")
                ' The multi-select control returns one string, which SplitSelected turns into the
                ' currency list used for the existence check, the fetch, the store and the view
                ' filter.
                Dim currencies As List(Of String) = CStr(dialog.Value("Currencies")).SplitSelected

                Settings.ValidateWrongPeriod(dateBegin, dateEnd)

                If client.ExistsExchangeRates(Settings.HostingEnvironment.BOS, dateBegin, dateEnd, currencies) Then
                    If MessageBox.Show(String.Format(QuataVik.Core.GE.Resources.ExistsExchangeRates, dateBegin.FormatDDMMYY, dateEnd.FormatDDMMYY), QuataVik.Core.GE.Resources.CBAImportExchangeRates, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) =
                        MessageBoxResult.No Then Return
                End If

                Dim Rates As New List(Of RatesOfExchangeRow)

                Mouse.OverrideCursor = Cursors.Wait

                Dim aRate As RatesOfExchangeRow
                Using client2 = Settings.HostingEnvironment.BOS.CreateB2BClient
                    Dim ExchangeRates = client2.GetExchangeRates(QuataVik.b2b.CountryEnum.GE, currencies, dateBegin, dateEnd).ToList
                    ' Each b2b rate is copied into a RatesOfExchangeRow, with its CreationDate
                    ' used as the rate date.
                    For Each rate As QuataVik.b2b.ExchangeRate In ExchangeRates
                        aRate = New RatesOfExchangeRow
                        aRate.Curr = rate.Currency
                        aRate.Base = rate.Base
                        aRate.Date = rate.CreationDate
                        aRate.Rate = rate.Rate
                        Rates.Add(aRate)
                    Next
                End Using

                If Rates.Count > 0 Then
                    client.StoreExchangeRates(Settings.HostingEnvironment.BOS, dateBegin, dateEnd, currencies, Rates)
                Else
                    Throw New ASException(QuataVik.Core.Resources.ExchangeRatesToImportNotFound)
                End If

                Mouse.OverrideCursor = Nothing
                If ShowViewAfterImport Then
                    Dim dv As New RatesOfExchangeDataView(False) With {.DateBegin = dateBegin, .DateEnd = dateEnd, .Curr = Join(currencies.ToArray, ",")}
                    dv.Show()
                End If
            End If
        End Sub

    End Module
End Namespace
