''' <summary>
''' Lists comparison operators for selection filters: equality, ordering, masks, null-or-empty
''' checks, ranges, list membership and prefix or suffix matching, with zero meaning no operation.
''' </summary>
Public Enum SelectCompareOperations As Integer
    NoOperation = 0
    Equal = 1
    NotEqual = 2
    Less = 3
    LessE = 4
    Greater = 5
    GreaterE = 6
    LikeMask = 7
    NotLikeMask = 8
    ValueIsNullOrEmpty = 9
    ValueIsNotNullAndNotEmpty = 10
    Between = 11
    NotBetween = 12
    InOperator = 13
    NotIn = 14
    StartsWith = 15
    EndsWith = 16
End Enum
