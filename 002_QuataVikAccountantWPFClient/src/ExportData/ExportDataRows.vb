Namespace ExportData

    ''' <summary>
    ''' The data sets the export window can write, in the order it lists them.
    ''' </summary>
    Public Enum ExportDataRows
        Currencies
        ExchangeRates
        ChartOfAccounts
        PartGroups
        Partners
        QntUnits
        MaterGrps
        Materials
        MTPriceList
        Storages
        Services
        ServPriceList
        Banks
        AccountInBanks
        Cashes
        Countries
        Departments
        Employees
        Formulas
        AccCorrs
        Patterns
        StandartComments
    End Enum

    ''' <summary>
    ''' Progress of one data set in an export run.
    ''' </summary>
    Public Enum ExportDataRowState
        None
        Checking
        FinishedOk
        FinishedError
        Canceled
    End Enum

End Namespace
