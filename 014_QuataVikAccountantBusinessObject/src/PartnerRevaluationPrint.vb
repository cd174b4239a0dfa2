''' <summary>
''' Prints a partner revaluation document using the entry printing of the base class. After the base
''' constructor runs, it also keeps the document's two analytic group codes. It looks up a caption
''' for each code through the shared utility, passing True for the first group and False for the
''' second.
''' </summary>
Public Class PartnerRevaluationPrint
    Inherits EntriesPrint
    Implements IAnalyticable

    Sub New(Doc As Document, BOS As BusinessObjectsServer)
        MyBase.New(Doc, BOS)
        Me.AnalyticGroup1Code = Doc.AnalyticGroup1
        Me.AnalyticGroup2Code = Doc.AnalyticGroup2
        Me.AnalyticGroup1Caption = PrintUtils.Utils.GetAnalyticCaptionByCode(BOS, Doc.AnalyticGroup1, True)
        Me.AnalyticGroup2Caption = PrintUtils.Utils.GetAnalyticCaptionByCode(BOS, Doc.AnalyticGroup2, False)
    End Sub

    Public Property AnalyticGroup1Code As String = String.Empty Implements IAnalyticable.AnalyticGroup1Code
    Public Property AnalyticGroup1Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup1Caption
    Public Property AnalyticGroup2Code As String = String.Empty Implements IAnalyticable.AnalyticGroup2Code
    Public Property AnalyticGroup2Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup2Caption
End Class
