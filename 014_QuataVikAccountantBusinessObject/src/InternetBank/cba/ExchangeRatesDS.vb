Option Strict On
Option Explicit On

Namespace InternetBank.cba

    ''' <summary>
    ''' The DataSet the central bank service answers ISOCodesDetailed and
    ''' ExchangeRatesByDateRangeByISO with: one table of currency codes and one of rates by date.
    ''' </summary>
    <Serializable(), System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlRootAttribute("ExchangeRatesDS")>
    Public Class ExchangeRatesDS
        Inherits DataSet

        Public Sub New()
            MyBase.New("ExchangeRatesDS")
            Me.Namespace = "http://www.cba.am/ExchangeRatesDS.xsd"
            Tables.Add(New ISOCodesDataTable())
            Tables.Add(New ExchangeRatesByRangeDataTable())
        End Sub

        Public ReadOnly Property ISOCodes As ISOCodesDataTable
            Get
                Return CType(Tables("ISOCodes"), ISOCodesDataTable)
            End Get
        End Property

        Public ReadOnly Property ExchangeRatesByRange As ExchangeRatesByRangeDataTable
            Get
                Return CType(Tables("ExchangeRatesByRange"), ExchangeRatesByRangeDataTable)
            End Get
        End Property

        ''' <summary>
        ''' One row per currency code with its name.
        ''' </summary>
        <Serializable()>
        Public Class ISOCodesDataTable
            Inherits DataTable

            Public Sub New()
                MyBase.New("ISOCodes")
                Me.Namespace = "http://www.cba.am/ExchangeRatesDS.xsd"
                Columns.Add("ISO", GetType(String))
                Columns.Add("Description", GetType(String))
            End Sub
        End Class

        ''' <summary>
        ''' One row per currency and date: the rate for Amount units of the currency.
        ''' </summary>
        <Serializable()>
        Public Class ExchangeRatesByRangeDataTable
            Inherits DataTable

            Public Sub New()
                MyBase.New("ExchangeRatesByRange")
                Me.Namespace = "http://www.cba.am/ExchangeRatesDS.xsd"
                Columns.Add("RateDate", GetType(Date))
                Columns.Add("ISO", GetType(String))
                Columns.Add("Amount", GetType(Decimal))
                Columns.Add("Rate", GetType(Decimal))
                Columns.Add("Diff", GetType(Decimal))
            End Sub
        End Class
    End Class

End Namespace
