''' <summary>
''' Extends the entries printout with the document's two analytic groups for IAnalyticable. After
''' the base constructor has run, the constructor copies both group codes from the document and
''' looks up their captions through PrintUtils.Utils.GetAnalyticCaptionByCode, passing True for the
''' first group and False for the second.
''' </summary>
Public Class MemOrdPrint
	Inherits EntriesPrint
	Implements IAnalyticable
       Public Property AnalyticGroup1Code As String = String.Empty Implements IAnalyticable.AnalyticGroup1Code
       Public Property AnalyticGroup1Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup1Caption
       Public Property AnalyticGroup2Code As String = String.Empty Implements IAnalyticable.AnalyticGroup2Code
       Public Property AnalyticGroup2Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup2Caption


       Public Sub New(Doc As Document, BOS As BusinessObjectsServer)
           MyBase.New(Doc, BOS)
           AnalyticGroup1Code = Doc.AnalyticGroup1
           AnalyticGroup2Code = Doc.AnalyticGroup2
           AnalyticGroup1Caption = PrintUtils.Utils.GetAnalyticCaptionByCode(BOS, Doc.AnalyticGroup1, True)
           AnalyticGroup2Caption = PrintUtils.Utils.GetAnalyticCaptionByCode(BOS, Doc.AnalyticGroup2, False)
       End Sub

End Class
