' Holds two report enums with implicit values from 0: sum kinds and best-seller compare modes.
Namespace Reports

    Public Enum SalesSumType
        SumNA
        SumSrv
        SumHM
    End Enum

    Public Enum BestSellersCompareMode
        Qty
        Income
        Profit
        ProfitPercent
    End Enum

End Namespace
