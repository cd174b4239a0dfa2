' Holds one material group: the code and caption from the base row plus its place in the tree.
' Path lists the codes from the root to this group joined by "!", and Parent holds the parent's
' code.
Namespace Directories

    Public Class MTGroupRow
        Inherits CodeCaptionPairsRow

        ''' <summary>
        ''' The strings start empty so callers that trim or measure them never meet Nothing.
        ''' </summary>
        Public Sub New()

            CodeForTree = ""
            Path = ""
            Parent = ""

        End Sub

        Private _CodeForTree As String
        Public Property CodeForTree() As String
            Get
                Return _CodeForTree
            End Get
            Set(ByVal value As String)
                _CodeForTree = value
            End Set
        End Property

        Private _Path As String
        Public Property Path() As String
            Get
                Return _Path
            End Get
            Set(ByVal value As String)
                _Path = value
            End Set
        End Property

        Private _Parent As String
        Public Property Parent() As String
            Get
                Return _Parent
            End Get
            Set(ByVal value As String)
                _Parent = value
            End Set
        End Property


        ''' <summary>
        ''' Returns a separate row object, so setting Path on the clone leaves the original
        ''' untouched; Edit relies on this when it rewrites subtree paths.
        ''' </summary>
        Public Function Clone() As MTGroupRow
            Return New MTGroupRow() With {.Code = Code, _
                                         .CodeForTree = CodeForTree, _
                                         .Caption = Caption, _
                                         .Path = Path, _
                                         .Parent = Parent, _
                                         .TS = TS}
        End Function
    End Class
End Namespace
