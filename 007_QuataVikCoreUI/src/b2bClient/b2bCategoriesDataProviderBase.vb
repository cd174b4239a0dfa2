Namespace Global.QuataVik.Core.b2bClient

    ''' <summary>
    ''' A product category of the b2b service. Codes are paths: the parent of "A/B" is "A".
    ''' </summary>
    Public Class b2bCategoryRowBase
        ''' <summary>
        ''' The full category path; it is also the key of the key-values dictionary.
        ''' </summary>
        Public Property Code As String
        Public Property Caption As String
        ''' <summary>
        ''' Empty for a top-level category.
        ''' </summary>
        Public Property Parent As String
    End Class

    ''' <summary>
    ''' Reads the product categories from the b2b service.
    ''' </summary>
    Public Class b2bCategoriesDataProviderBase
        Inherits DataProviderBase(Of b2bCategoryRowBase, BusinessObjectsServerBase)

        Public Sub New(BOS As BusinessObjectsServerBase)
            MyBase.New(BOS)
        End Sub

        Public Overrides ReadOnly Property IsSSQLBased As Boolean
            Get
                ' Rows come from the b2b service, not from an SQL query.
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property EnableKeyValuesDictionary As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides Sub FillData(callback As RowProcessedCallback, ByRef TS As Byte())
            ' Using disposes the client once every category is read, also when a call throws.
            Using client As QuataVik.b2b.b2bClient = BOS.CreateB2BClient()
                For Each pair As QuataVik.b2b.CodeNamePair In client.GetCategories()
                    ' The parent is the text before the last delimiter. At index i > 0 it is kept;
                    ' no delimiter (-1) or a leading one (0) gives an empty Parent. For example, a
                    ' delimiter at index 3 of a 7-character code makes the first 3 characters the
                    ' parent.
                    Dim i As Integer = pair.Code.LastIndexOf(CommonConstants.b2bCategoryPathDelimiter)
                    AddRow(New b2bCategoryRowBase With {.Code = pair.Code, .Caption = pair.Name, .Parent = If(i > 0, pair.Code.Substring(0, i), "")})
                Next
            End Using
        End Sub

        Protected Overrides Sub AfterFillRows(callback As RowProcessedCallback)
            ' A new dictionary replaces the old one on each fill. Assigning through the indexer
            ' means a duplicate code keeps the last row's caption instead of throwing.
            mKeyValuesDict = New Dictionary(Of String, String)
            For Each row As b2bCategoryRowBase In Rows
                mKeyValuesDict(row.Code) = row.Caption
            Next
        End Sub
    End Class

    ''' <summary>
    ''' The CPA classification codes, from the server's cache of the b2b service's list.
    ''' </summary>
    Public Class b2bCPACodesDataProviderBase
        Inherits DataProviderBase(Of b2bCPACodesRowBase, BusinessObjectsServerBase)

        Public Sub New(BOS As BusinessObjectsServerBase)
            MyBase.New(BOS)
        End Sub

        Public Overrides ReadOnly Property IsSSQLBased As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property EnableKeyValuesDictionary As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides Sub FillData(callback As RowProcessedCallback, ByRef TS As Byte())
            ' The rows are the server's cached list, added as they are without a service call.
            For Each row As b2bCPACodesRowBase In BOS.B2BCPACodes
                AddRow(row)
            Next
        End Sub

        Protected Overrides Sub AfterFillRows(callback As RowProcessedCallback)
            ' Built the same way as for categories: Code to Caption, and the last duplicate wins.
            mKeyValuesDict = New Dictionary(Of String, String)
            For Each row As b2bCPACodesRowBase In Rows
                mKeyValuesDict(row.Code) = row.Caption
            Next
        End Sub
    End Class

End Namespace
