''' <summary>
''' The columns of a print template row that the template lists show.
''' </summary>
Public Interface ITemplateRow
    ReadOnly Property Name As String
    ReadOnly Property Caption As String
    ReadOnly Property FileTypeName As String
    ReadOnly Property DocTypeName As String
    ReadOnly Property Enabled As Boolean
    ReadOnly Property IsSystem As Boolean
End Interface
