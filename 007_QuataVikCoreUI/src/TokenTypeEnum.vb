''' <summary>
''' Kinds of token that TokensManager keeps in the master database's TOKENS table, one row per
''' kind (fAPP).
''' </summary>
Public Enum TokenTypeEnum As Short
    DropBox = 1
End Enum
