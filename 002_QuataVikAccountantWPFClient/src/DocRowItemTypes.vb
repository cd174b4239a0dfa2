''' <summary>
''' Kinds of a document row beside the item kinds of GoodsItemType (1 to 3): a summary row carries 0,
''' and the return-from-customer window leaves such rows out when it copies an invoice's items.
''' </summary>
Public Enum DocRowItemTypes As Short
    Summary = 0
End Enum
