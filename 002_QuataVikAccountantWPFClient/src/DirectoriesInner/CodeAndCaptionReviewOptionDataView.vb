' Offers code and caption review options as a lookup list. Unlike the other views, its caption is
' built at run time from two resource strings.
Namespace DirectoriesInner
    Public Class CodeAndCaptionReviewOptionDataView
        Inherits Core.UI.DirectoriesInner.DataViewInnerDirectories(Of Core.DirectoriesInner.CodeCaptionPairsRow, Core.BusinessObjectsServerBase)
        Public Sub New()
            MyBase.DataProvider = Main.BOS.Data.GetCodeCaptionReivewOptionDataProviderInnerDir()
            With Columns
                ' Code becomes the value member and Caption the comment member, in the same
                ' binding order as the sibling views.
                Dim col As Core.UI.DataViewColumn = .Add("Code", Core.Resources.Code)
                piValueMember = Me.GetPropertyInfo(CType(col, Core.DataColumn).Source)
                col = .Add("Caption", Core.Resources.Name)
                piCommentMember = Me.GetPropertyInfo(CType(col, Core.DataColumn).Source)
            End With
        End Sub
        ''' <summary>
        ''' Joins the Code and Name resources with one space; for example, resources "Code" and
        ''' "Name" give "Code Name".
        ''' </summary>
        Public Overrides Function Caption() As String
            Return Core.Resources.Code & " " & Core.Resources.Name
        End Function
        Public Overrides ReadOnly Property Name As String
            Get
                Return "CodeCaptionReviewOption"
            End Get
        End Property
    End Class
End Namespace
