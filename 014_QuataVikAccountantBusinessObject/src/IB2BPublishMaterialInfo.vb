''' <summary>
''' Read-only view of a material's code, numeric ID and B2B published flag.
''' </summary>
Public Interface IB2BPublishMaterialInfo
    ReadOnly Property MTCode() As String
    ReadOnly Property MTID() As Integer
    ReadOnly Property IsB2BPublished() As Boolean
End Interface
