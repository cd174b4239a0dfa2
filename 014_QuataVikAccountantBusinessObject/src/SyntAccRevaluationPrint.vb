' Extends the entries print, which the base EntriesPrint constructor fills from the document, with
' the document's two analytic group codes and their captions for IAnalyticable. The captions come
' from Utils.GetAnalyticCaptionByCode, called with True for the first group and False for the
' second.
Imports QuataVik.Accountant.BusinessObjects.PrintUtils

Public Class SyntAccRevaluationPrint : Inherits EntriesPrint : Implements IAnalyticable
    Public Property AnalyticGroup1Code As String = String.Empty Implements IAnalyticable.AnalyticGroup1Code
    Public Property AnalyticGroup1Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup1Caption
    Public Property AnalyticGroup2Code As String = String.Empty Implements IAnalyticable.AnalyticGroup2Code
    Public Property AnalyticGroup2Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup2Caption


    Public Sub New(ByVal Doc As Document, ByVal BOS As BusinessObjectsServer)
        MyBase.New(Doc, BOS)
        AnalyticGroup1Code = Doc.AnalyticGroup1
        AnalyticGroup2Code = Doc.AnalyticGroup2
        AnalyticGroup1Caption = Utils.GetAnalyticCaptionByCode(BOS, Doc.AnalyticGroup1, True)
        AnalyticGroup2Caption = Utils.GetAnalyticCaptionByCode(BOS, Doc.AnalyticGroup2, False)
    End Sub
End Class
