' Writes accounting reference data into one XML exchange document, one section per kind of record.
' A caller builds the processor with a server object and an open XmlWriter, calls
' StartWriteDocument once to write the document start and the root Exchange element and to create
' the shared exchange serializer, then calls RunExport methods in the order the sections should
' appear. Each RunExport method reads rows from the server's cache or from a data provider, turns
' every row into one or more exchange objects, and passes them with the shared writer to the
' shared serializer. Each method raises a progress event once per source row. Nothing here closes
' the root element or the document, so the caller must do that after the last export.
Imports System.Xml

Namespace ExportData

    Public Class ExportDataProcessor

        ''' <summary>
        ''' Raised once per source row after that row's elements are written, carrying the caller's
        ''' header name and an empty message, so a listener can count rows per section; it fires
        ''' even when a row produced nothing to write.
        ''' </summary>
        Public Event ExportDataProgressRowCounter(ByVal Header As String, ByVal msg As String)

        ''' <summary>
        ''' Source of the cached directories and data providers that every export method reads; set
        ''' only in the constructor.
        ''' </summary>
        Private BOS As BusinessObjectsServer
        ''' <summary>
        ''' Shared by every export method, so all sections go into the same document, one after
        ''' another, in the order the methods are called.
        ''' </summary>
        Private Writer As XmlWriter
        ''' <summary>
        ''' Created only in StartWriteDocument; until that has run it is Nothing, and any RunExport
        ''' method throws a NullReferenceException as soon as it tries to serialize a row.
        ''' </summary>
        Private ExchangeProcessor As Exchange.ExchangeProcessor


        ''' <summary>
        ''' The writer is only stored, not opened or disposed here; the caller keeps ownership of it
        ''' and must flush and close it.
        ''' </summary>
        Public Sub New(ByVal BOS As BusinessObjectsServer, ByVal XmlWriter As XmlWriter)
            Me.BOS = BOS
            Me.Writer = XmlWriter
        End Sub

        ''' <summary>
        ''' Must run once, before any RunExport method; without it the exported elements would have
        ''' no root and there would be no serializer to write them.
        ''' </summary>
        Public Sub StartWriteDocument()
            Me.Writer.WriteStartDocument()
            ' Opens the root Exchange element in its namespace and leaves it open, so every
            ' element written by the export methods becomes its child.
            Me.Writer.WriteStartElement("Exchange", "http://accounting-exchange.example/Accountant/6.0")

            ' A new serializer for each document; all export methods reuse this one instance.
            Me.ExchangeProcessor = New Exchange.ExchangeProcessor

        End Sub

        Public Sub RunExportCurrencies(ByVal HeaderName As String)
            ' Every row of the currency cache list is exported with code and names trimmed, so a
            ' code stored as "USD " is written as "USD".
            For Each CurrencyRow As Core.Directories.CurrencyRow In Me.BOS.Cache.Currencies.GetList(False, "")
                Dim Currency As Core.Exchange.ExchangeBase = New Core.Exchange.Currency With
                    {
                        .CurrencyCode = CurrencyRow.Curr.Trim,
                        .Name = CurrencyRow.Caption.Trim,
                        .UnitName = CurrencyRow.UnitName.Trim,
                        .CentName = CurrencyRow.CentName.Trim
                    }

                If Not Currency Is Nothing Then
                    Me.ExchangeProcessor.Serialize(Currency, Me.Writer)
                End If

                ' Progress is reported per currency, after its element has been written.
                RaiseEvent ExportDataProgressRowCounter(HeaderName, "")
            Next CurrencyRow
        End Sub

        Public Sub RunExportExchangeRates(ByVal HeaderName As String)
            ' Rates come from a data provider instead of the cache; the cast exposes the typed
            ' Execute, which is called with Nothing and returns the rows to loop over.
            Dim RatesOfExchangeRows = CType(New Core.Directories.RatesOfExchangeDataProvider(Me.BOS), _
            Core.DataProviderBase(Of Core.Directories.RatesOfExchangeRow, Core.BusinessObjectsServerBase)).Execute(Nothing)

            For Each RatesOfExchangeRow As Core.Directories.RatesOfExchangeRow In RatesOfExchangeRows
                ' Only the currency code is trimmed; the date, rate and base are copied unchanged.
                Dim ExchangeRate As Core.Exchange.ExchangeBase = New Core.Exchange.ExchangeRate With
                {
                    .Date = RatesOfExchangeRow.Date,
                    .CurrencyCode = RatesOfExchangeRow.Curr.Trim,
                    .Rate = RatesOfExchangeRow.Rate,
                    .Base = RatesOfExchangeRow.Base
                }

                If Not ExchangeRate Is Nothing Then
                    Me.ExchangeProcessor.Serialize(ExchangeRate, Me.Writer)
                End If

                RaiseEvent ExportDataProgressRowCounter(HeaderName, "")
            Next RatesOfExchangeRow
        End Sub

        Public Sub RunExportChartOfAccounts(ByVal HeaderName As String)
            ' Each account row here serves only as a key: a SyntheticAccount built from its Acc
            ' value supplies the actual exchange objects.
            For Each AccountsRow As Directories.AccountsCacheRow In Me.BOS.Cache.Accounts.GetList(Directories.ChartOfAccountsNodeType.All, Directories.ChartOfAccountsPartnerIdentType.All, "", "", True, True)
                ' PrepareToExport returns an array, so one account can add several elements to the
                ' document.
                Dim RowsList() As Core.Exchange.ExchangeBase = New SyntheticAccount(Me.BOS, AccountsRow.Acc).PrepareToExport
                ' A Nothing or empty array writes nothing for this account, yet progress is still
                ' raised below, so the event count follows account rows, not written elements.
                If Not RowsList Is Nothing AndAlso RowsList.Count > 0 Then
                    For Each ExchangeRow As Core.Exchange.ExchangeBase In RowsList
                        Me.ExchangeProcessor.Serialize(ExchangeRow, Me.Writer)
                    Next ExchangeRow
                End If

                RaiseEvent ExportDataProgressRowCounter(HeaderName, "")
            Next AccountsRow
        End Sub

        Public Sub RunExportPartGroups(ByVal HeaderName As String)
            For Each PartnerGroupRow As Directories.PartnerGroupRow In Me.BOS.Cache.PartnerGroup.GetList("", True)
                ' Code, caption and parent are copied untrimmed; keeping Parent lets the importer
                ' rebuild the group tree.
                Dim PartnerType As Core.Exchange.ExchangeBase = New Exchange.PartnerType With
                    {
                        .Code = PartnerGroupRow.Code,
                        .Name = PartnerGroupRow.Caption,
                        .Parent = PartnerGroupRow.Parent
                    }

                If Not PartnerType Is Nothing Then
                    Me.ExchangeProcessor.Serialize(PartnerType, Me.Writer)
                End If

                RaiseEvent ExportDataProgressRowCounter(HeaderName, "")
            Next PartnerGroupRow
        End Sub

        Public Sub RunExportPartners(ByVal HeaderName As String)
            For Each PartnersRow As Directories.PartnersCacheRow In Me.BOS.Cache.Partners.GetList("")
                ' Same expand-and-write pattern as the chart of accounts, keyed by the partner's
                ' PartID; each partner may yield several elements.
                Dim RowsList() As Core.Exchange.ExchangeBase = New Partner(Me.BOS, PartnersRow.PartID, True).PrepareToExport
                If Not RowsList Is Nothing AndAlso RowsList.Count > 0 Then
                    For Each ExchangeRow As Core.Exchange.ExchangeBase In RowsList
                        Me.ExchangeProcessor.Serialize(ExchangeRow, Me.Writer)
                    Next ExchangeRow
                End If

                RaiseEvent ExportDataProgressRowCounter(HeaderName, "")
            Next PartnersRow
        End Sub

        Public Sub RunExportQntUnits(ByVal HeaderName As String)
            ' Caption and brief name are trimmed; the code, the Fraction flag and UnitID pass
            ' through unchanged.
            For Each QntUnitsRow As Directories.QntUnitsRow In Me.BOS.Cache.QntUnits.GetList(True)
                Dim QntUnit As Core.Exchange.ExchangeBase = New Exchange.QuantityUnit With
                    {
                        .Code = QntUnitsRow.Code,
                        .Name = QntUnitsRow.Caption.Trim,
                        .BriefName = QntUnitsRow.Brief.Trim,
                        .isFractional = QntUnitsRow.Fraction,
                        .UnitID = QntUnitsRow.UnitID
                    }

                If Not QntUnit Is Nothing Then
                    Me.ExchangeProcessor.Serialize(QntUnit, Me.Writer)
                End If

                RaiseEvent ExportDataProgressRowCounter(HeaderName, "")
            Next QntUnitsRow
        End Sub

        Public Sub RunExportMaterGrps(ByVal HeaderName As String)
            For Each MTGroupRow As Directories.MTGroupRow In Me.BOS.Cache.MTGroup.GetList("", True)
                ' Built like partner groups: code, caption and parent copied untrimmed, so the
                ' material group tree survives the export.
                Dim MaterGrp As Core.Exchange.ExchangeBase = New Exchange.MaterGrp With
                    {
                        .Code = MTGroupRow.Code,
                        .Name = MTGroupRow.Caption,
                        .Parent = MTGroupRow.Parent
                    }

                If Not MaterGrp Is Nothing Then
                    Me.ExchangeProcessor.Serialize(MaterGrp, Me.Writer)
                End If

                RaiseEvent ExportDataProgressRowCounter(HeaderName, "")
            Next MTGroupRow
        End Sub

        Public Sub RunExportMaterials(ByVal HeaderName As String)
            For Each MaterialsRow As Directories.MaterialsCacheRow In Me.BOS.Cache.Materials.GetList("", "")
                ' Each material is loaded by its MTID and expanded into its own list of exchange
                ' objects, written in the order PrepareToExport returns them.
                Dim RowsList() As Core.Exchange.ExchangeBase = New Material(Me.BOS, MaterialsRow.MTID, False, True).PrepareToExport
                If Not RowsList Is Nothing AndAlso RowsList.Count > 0 Then
                    For Each ExchangeRow As Core.Exchange.ExchangeBase In RowsList
                        Me.ExchangeProcessor.Serialize(ExchangeRow, Me.Writer)
                    Next ExchangeRow
                End If

                RaiseEvent ExportDataProgressRowCounter(HeaderName, "")
            Next MaterialsRow
        End Sub

        Public Sub RunExportMTPriceList(ByVal HeaderName As String)
            ' Material price lists: the provider is asked with False as its first argument, while
            ' RunExportServPriceList passes True and reads ServCode from the same row type instead
            ' of MTCode.
            Dim PriceListsRows = CType(Me.BOS.Data.GetPriceListsDataProvider(False, -1), _
            Core.DataProviderBase(Of Directories.PriceListsRow, BusinessObjectsServer)).Execute(Nothing)

            For Each PriceListsRow As Directories.PriceListsRow In PriceListsRows
                ' Each price row becomes one element; date, type, currency code and price are
                ' copied without trimming.
                Dim MTPriceList As Core.Exchange.ExchangeBase = New Exchange.MaterialPriceList With
                    {
                        .PriceDate = PriceListsRow.Date,
                        .MaterialCode = PriceListsRow.MTCode,
                        .Type = PriceListsRow.Type,
                        .CurrencyCode = PriceListsRow.CurrCode,
                        .Price = PriceListsRow.Price
                    }

                If Not MTPriceList Is Nothing Then
                    Me.ExchangeProcessor.Serialize(MTPriceList, Me.Writer)
                End If

                RaiseEvent ExportDataProgressRowCounter(HeaderName, "")
            Next PriceListsRow
        End Sub

        Public Sub RunExportStorages(ByVal HeaderName As String)
            For Each StoragesRow As Directories.StoragesRow In Me.BOS.Cache.Storages.GetList()
                ' Text fields are trimmed; IsDefault is copied as it is.
                Dim Storage As Core.Exchange.ExchangeBase = New Exchange.Storage With
                    {
                        .Code = StoragesRow.Code,
                        .Name = StoragesRow.Caption.Trim,
                        .Response = StoragesRow.Response.Trim,
                        .Address = StoragesRow.Address.Trim,
                        .IsDefault = StoragesRow.IsDefault
                    }

                If Not Storage Is Nothing Then
                    Me.ExchangeProcessor.Serialize(Storage, Me.Writer)
                End If

                RaiseEvent ExportDataProgressRowCounter(HeaderName, "")
            Next StoragesRow
        End Sub

        Public Sub RunExportServices(ByVal HeaderName As String)
            For Each ServicesRow As Directories.ServicesCacheRow In Me.BOS.Cache.Services.GetList()
                ' Same expand-and-write pattern as materials, with each service loaded by its
                ' ServID.
                Dim RowsList() As Core.Exchange.ExchangeBase = New Service(Me.BOS, ServicesRow.ServID, False, True).PrepareToExport
                If Not RowsList Is Nothing AndAlso RowsList.Count > 0 Then
                    For Each ExchangeRow As Core.Exchange.ExchangeBase In RowsList
                        Me.ExchangeProcessor.Serialize(ExchangeRow, Me.Writer)
                    Next ExchangeRow
                End If
                RaiseEvent ExportDataProgressRowCounter(HeaderName, "")
            Next ServicesRow
        End Sub

        Public Sub RunExportServPriceList(ByVal HeaderName As String)
            ' Service price lists use the same provider and row type as material prices, but with
            ' True as the first argument.
            Dim PriceListsRows = CType(Me.BOS.Data.GetPriceListsDataProvider(True, -1), _
            Core.DataProviderBase(Of Directories.PriceListsRow, BusinessObjectsServer)).Execute(Nothing)

            For Each PriceListsRow As Directories.PriceListsRow In PriceListsRows
                ' ServCode from the row fills ServiceCode; the other fields map the same way as in
                ' material price lists.
                Dim ServPriceList As Core.Exchange.ExchangeBase = New Exchange.ServicePriceList With
                    {
                        .PriceDate = PriceListsRow.Date,
                        .ServiceCode = PriceListsRow.ServCode,
                        .Type = PriceListsRow.Type,
                        .CurrencyCode = PriceListsRow.CurrCode,
                        .Price = PriceListsRow.Price
                    }

                If Not ServPriceList Is Nothing Then
                    Me.ExchangeProcessor.Serialize(ServPriceList, Me.Writer)
                End If

                RaiseEvent ExportDataProgressRowCounter(HeaderName, "")
            Next PriceListsRow

        End Sub

        Public Sub RunExportBanks(ByVal HeaderName As String)
            For Each BanksRow As Core.Directories.BanksRow In Me.BOS.Cache.Banks.GetList()
                ' Bank fields, including IBANCODE and SWIFTCODE, are copied without trimming.
                Dim Bank As Core.Exchange.ExchangeBase = New Core.Exchange.Bank With
                    {
                        .Code = BanksRow.Code,
                        .Name = BanksRow.Caption,
                        .IBANCODE = BanksRow.IBANCODE,
                        .SWIFTCODE = BanksRow.SWIFTCODE
                    }

                If Not Bank Is Nothing Then
                    Me.ExchangeProcessor.Serialize(Bank, Me.Writer)
                End If

                RaiseEvent ExportDataProgressRowCounter(HeaderName, "")
            Next BanksRow
        End Sub

        Public Sub RunExportAccountInBanks(ByVal HeaderName As String)
            For Each AccountInBanksRow As Directories.AccountInBanksRow In Me.BOS.Cache.AccountInBanks.GetList("", "")
                ' Every text field is trimmed, NextNum included, which is treated as text rather
                ' than a number; only IsDefault passes through as it is.
                Dim AccountInBank As Core.Exchange.ExchangeBase = New Exchange.AccountInBank With
                    {
                        .SettlAccount = AccountInBanksRow.SettlAccount.Trim,
                        .Name = AccountInBanksRow.Caption.Trim,
                        .CurrencyCode = AccountInBanksRow.Curr.Trim,
                        .SyntAcc = AccountInBanksRow.SyntAcc.Trim,
                        .IsDefault = AccountInBanksRow.IsDefault,
                        .NextNum = AccountInBanksRow.NextNum.Trim,
                        .BankingModeCode = AccountInBanksRow.BankingModeCode.Trim
                    }

                If Not AccountInBank Is Nothing Then
                    Me.ExchangeProcessor.Serialize(AccountInBank, Me.Writer)
                End If

                RaiseEvent ExportDataProgressRowCounter(HeaderName, "")
            Next AccountInBanksRow
        End Sub

        Public Sub RunExportCashes(ByVal HeaderName As String)
            For Each CashesRow As Directories.CashesRow In Me.BOS.Cache.Cashes.GetList("")
                ' Both NextNumIn and NextNumOut are kept as trimmed text, like every other text
                ' field of a cash desk.
                Dim CashDesk As Core.Exchange.ExchangeBase = New Exchange.CashDesk With
                    {
                        .Code = CashesRow.Code.Trim,
                        .Name = CashesRow.Caption.Trim,
                        .CurrencyCode = CashesRow.Curr.Trim,
                        .SyntAcc = CashesRow.SyntAcc.Trim,
                        .IsDefault = CashesRow.IsDefault,
                        .NextNumIn = CashesRow.NextNumIn.Trim,
                        .NextNumOut = CashesRow.NextNumOut.Trim
                    }

                If Not CashDesk Is Nothing Then
                    Me.ExchangeProcessor.Serialize(CashDesk, Me.Writer)
                End If

                RaiseEvent ExportDataProgressRowCounter(HeaderName, "")
            Next CashesRow
        End Sub

        Public Sub RunExportCountries(ByVal HeaderName As String)
            ' Countries, departments and standard comments all read the shared code-caption cache,
            ' picked by key; this method reads the COUNTRIES list.
            For Each CodeCaptionPairsRow As Directories.CodeCaptionPairsRow In Me.BOS.Cache.CodeCaptionCache("COUNTRIES").GetList
                ' Code and caption are copied untrimmed, unlike most other sections.
                Dim Country As Core.Exchange.ExchangeBase = New Exchange.Country With
                    {
                        .Code = CodeCaptionPairsRow.Code,
                        .Name = CodeCaptionPairsRow.Caption
                    }

                If Not Country Is Nothing Then
                    Me.ExchangeProcessor.Serialize(Country, Me.Writer)
                End If

                RaiseEvent ExportDataProgressRowCounter(HeaderName, "")
            Next CodeCaptionPairsRow
        End Sub

        Public Sub RunExportDepartments(ByVal HeaderName As String)
            ' Same code-caption cache as countries, read under the DEPARTMENTS key.
            For Each CodeCaptionPairsRow As Directories.CodeCaptionPairsRow In Me.BOS.Cache.CodeCaptionCache("DEPARTMENTS").GetList
                Dim Department As Core.Exchange.ExchangeBase = New Exchange.Department With
                    {
                        .Code = CodeCaptionPairsRow.Code,
                        .Name = CodeCaptionPairsRow.Caption
                    }

                If Not Department Is Nothing Then
                    Me.ExchangeProcessor.Serialize(Department, Me.Writer)
                End If

                RaiseEvent ExportDataProgressRowCounter(HeaderName, "")
            Next CodeCaptionPairsRow
        End Sub

        Public Sub RunExportEmployees(ByVal HeaderName As String)
            For Each EmployeesRow As Directories.EmployeesCacheRow In Me.BOS.Cache.Employees.GetList("")
                ' Each employee is loaded by EmployeeID and may yield several elements; a Nothing
                ' or empty result still counts as one processed row.
                Dim RowsList() As Core.Exchange.ExchangeBase = New Employee(Me.BOS, EmployeesRow.EmployeeID).PrepareToExport
                If Not RowsList Is Nothing AndAlso RowsList.Count > 0 Then
                    For Each ExchangeRow As Core.Exchange.ExchangeBase In RowsList
                        Me.ExchangeProcessor.Serialize(ExchangeRow, Me.Writer)
                    Next ExchangeRow
                End If
                RaiseEvent ExportDataProgressRowCounter(HeaderName, "")
            Next EmployeesRow
        End Sub


        Public Sub RunExportFormulas(ByVal HeaderName As String)
            ' Formulas come from a data provider; the cast exposes the typed Execute, which is
            ' called with Nothing.
            Dim FormulasRows = CType(Me.BOS.Data.GetFormulasDataProvider, _
             Core.DataProviderBase(Of Directories.FormulasRow, BusinessObjectsServer)).Execute(Nothing)

            For Each FormulasRow As Directories.FormulasRow In FormulasRows
                ' The formula's Expression is stored in the avs property unchanged.
                Dim Formula As Core.Exchange.ExchangeBase = New Exchange.Formula With
                    {
                        .Code = FormulasRow.Code,
                        .Name = FormulasRow.Caption,
                        .avs = FormulasRow.Expression
                    }

                If Not Formula Is Nothing Then
                    Me.ExchangeProcessor.Serialize(Formula, Me.Writer)
                End If

                RaiseEvent ExportDataProgressRowCounter(HeaderName, "")
            Next FormulasRow
        End Sub

        Public Sub RunExportAccCorrs(ByVal HeaderName As String)
            ' Account correspondences come from a data provider that is read the same way as
            ' formulas.
            Dim AccCorrsRows = CType(Me.BOS.Data.GetAccCorrsDataProvider, _
             Core.DataProviderBase(Of Directories.AccCorrsRow, BusinessObjectsServer)).Execute(Nothing)

            For Each AccCorrsRow As Directories.AccCorrsRow In AccCorrsRows
                ' Each row becomes one element: SyntAcc goes into Acc, CorrSyntAcc into avr, and
                ' the description is copied as it is.
                Dim AccCorr As Core.Exchange.ExchangeBase = New Exchange.AccCorr With
                    {
                        .Acc = AccCorrsRow.SyntAcc,
                        .avr = AccCorrsRow.CorrSyntAcc,
                        .Description = AccCorrsRow.Description
                    }

                If Not AccCorr Is Nothing Then
                    Me.ExchangeProcessor.Serialize(AccCorr, Me.Writer)
                End If

                RaiseEvent ExportDataProgressRowCounter(HeaderName, "")
            Next AccCorrsRow
        End Sub

        Public Sub RunExportPatterns(ByVal HeaderName As String)
            Dim PatternsRows = CType(Me.BOS.Data.GetPatternsDataProvider, _
             Core.DataProviderBase(Of Directories.PatternsRow, BusinessObjectsServer)).Execute(Nothing)

            For Each PatternsRow As Directories.PatternsRow In PatternsRows
                ' Patterns are loaded by Code and expanded into their own exchange objects,
                ' written in the order PrepareToExport returns them.
                Dim RowsList() As Core.Exchange.ExchangeBase = New PatternDefinition(Me.BOS, PatternsRow.Code).PrepareToExport
                If Not RowsList Is Nothing AndAlso RowsList.Count > 0 Then
                    For Each ExchangeRow As Core.Exchange.ExchangeBase In RowsList
                        Me.ExchangeProcessor.Serialize(ExchangeRow, Me.Writer)
                    Next ExchangeRow
                End If
                RaiseEvent ExportDataProgressRowCounter(HeaderName, "")
            Next PatternsRow
        End Sub

        Public Sub RunExportStandartComments(ByVal HeaderName As String)
            ' Standard comments come from the code-caption cache under the STDCOMM key, with code
            ' and caption copied untrimmed.
            For Each CodeCaptionPairsRow As Directories.CodeCaptionPairsRow In Me.BOS.Cache.CodeCaptionCache("STDCOMM").GetList
                Dim StdCom As Core.Exchange.ExchangeBase = New Exchange.StdCom With
                    {
                        .Code = CodeCaptionPairsRow.Code,
                        .Name = CodeCaptionPairsRow.Caption
                    }

                If Not StdCom Is Nothing Then
                    Me.ExchangeProcessor.Serialize(StdCom, Me.Writer)
                End If

                RaiseEvent ExportDataProgressRowCounter(HeaderName, "")
            Next CodeCaptionPairsRow
        End Sub

    End Class
End Namespace
