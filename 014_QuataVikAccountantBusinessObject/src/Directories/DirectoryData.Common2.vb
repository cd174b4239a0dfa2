' Holds three enums with implicit values that start at 0. They cover entry drop-down content,
' chart-of-accounts node filters and partner-ident filters. All is 2 in the node enum and 6 in the
' ident enum.
Namespace Directories
       
    Public Enum EntriesDropDownContent
        Acc
        Partner
        AnalyticGroup1
        AnalyticGroup2
        Currency
    End Enum

    Public Enum ChartOfAccountsNodeType
        Leaf
        InnerNode
        All
    End Enum

    Public Enum ChartOfAccountsPartnerIdentType
        PartnerIdent
        Analytics
        SyntAcc
        AllExceptPartnerIdent
        AllExceptAnalytics
        NotSyntAcc
        All
    End Enum

End Namespace
