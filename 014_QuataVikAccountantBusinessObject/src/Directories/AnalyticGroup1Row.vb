' Holds one analytic group as loaded by AnalyticGroup1DataProvider. It has the code and caption
' from its base class, plus the accumulative flag, the parent code, the "!"-joined path and the
' code indented for tree display.
Imports QuataVik.Core


Namespace Directories
    Public Class AnalyticGroup1Row
        Inherits CodeCaptionPairsRow

        ''' <summary>
        ''' Starts the string fields empty rather than Nothing, so callers can trim or split Path
        ''' without a null check.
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

        Private _Accumulative As Boolean
        Public Property Accumulative() As Boolean
            Get
                Return _Accumulative
            End Get
            Set(ByVal value As Boolean)
                _Accumulative = value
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

        'Clone row
        Public Function Clone() As AnalyticGroup1Row
            ' Builds a new row with all seven properties assigned from this one.
            Return New AnalyticGroup1Row With {.Code = Code, .CodeForTree = CodeForTree, .Caption = Caption, _
                                          .Accumulative = Accumulative, .Path = Path, .Parent = Parent, .TS = TS}
        End Function
    End Class
End Namespace
