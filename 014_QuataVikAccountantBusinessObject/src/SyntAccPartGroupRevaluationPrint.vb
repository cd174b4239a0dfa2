Option Strict On
Imports QuataVik.Accountant.BusinessObjects.PrintUtils

''' <summary>
''' Класс печати самого пересчета партии
''' </summary>
Public Class SyntAccPartGroupRevaluationPrint : Inherits EntriesPrint : Implements IAnalyticable

    ''' <summary>
    ''' Gathers the analytic group codes and captions needed to print a batch revaluation document,
    ''' on top of the entry data filled by EntriesPrint. The constructor copies three pairs of codes
    ''' from the document: income-account, expense-account and document-level. It then resolves each
    ''' code to a caption through Utils.GetAnalyticCaptionByCode using the server. Only the
    ''' document-level pair is exposed through IAnalyticable. Every property starts as an empty
    ''' string and is overwritten by the constructor.
    ''' </summary>
    Public Property IncomeAnalyticGroup1Code As String = String.Empty
    Public Property IncomeAnalyticGroup1Caption As String = String.Empty
    Public Property IncomeAnalyticGroup2Code As String = String.Empty
    Public Property IncomeAnalyticGroup2Caption As String = String.Empty

    ''' <summary>
    ''' These mirror the income properties, but are filled from the expense-account groups.
    ''' </summary>
    Public Property ExpenseAnalyticGroup1Code As String = String.Empty
    Public Property ExpenseAnalyticGroup1Caption As String = String.Empty
    Public Property ExpenseAnalyticGroup2Code As String = String.Empty
    Public Property ExpenseAnalyticGroup2Caption As String = String.Empty

    ''' <summary>
    ''' These four are the only members tied to IAnalyticable, so code that sees this object only as
    ''' IAnalyticable gets the document-level groups, not the income or expense ones.
    ''' </summary>
    Public Property AnalyticGroup1Code As String = String.Empty Implements IAnalyticable.AnalyticGroup1Code
    Public Property AnalyticGroup1Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup1Caption
    Public Property AnalyticGroup2Code As String = String.Empty Implements IAnalyticable.AnalyticGroup2Code
    Public Property AnalyticGroup2Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup2Caption

    Public Sub New(ByVal Doc As SyntAccPartGroupRevaluation, ByVal BOS As BusinessObjectsServer)
        ' The base class fills the common entry data first; only the analytic groups are set
        ' here.
        MyBase.New(Doc, BOS)
        ' Caption lookups below read Doc directly rather than these properties, so moving these
        ' code assignments does not change the captions.
        IncomeAnalyticGroup1Code = Doc.IncAccAnalyticGroup1
        IncomeAnalyticGroup2Code = Doc.IncAccAnalyticGroup2
        ExpenseAnalyticGroup1Code = Doc.ExpAccAnalyticGroup1
        ExpenseAnalyticGroup2Code = Doc.ExpAccAnalyticGroup2
        AnalyticGroup1Code = Doc.AnalyticGroup1
        AnalyticGroup2Code = Doc.AnalyticGroup2

        ' Group 1 lookups always pass True and group 2 lookups always pass False. Keep that
        ' pairing the same for the income, expense and document groups.
        IncomeAnalyticGroup1Caption = Utils.GetAnalyticCaptionByCode(BOS, Doc.IncAccAnalyticGroup1, True)
        IncomeAnalyticGroup2Caption = Utils.GetAnalyticCaptionByCode(BOS, Doc.IncAccAnalyticGroup2, False)
        ExpenseAnalyticGroup1Caption = Utils.GetAnalyticCaptionByCode(BOS, Doc.ExpAccAnalyticGroup1, True)
        ExpenseAnalyticGroup2Caption = Utils.GetAnalyticCaptionByCode(BOS, Doc.ExpAccAnalyticGroup2, False)
        AnalyticGroup1Caption = Utils.GetAnalyticCaptionByCode(BOS, Doc.AnalyticGroup1, True)
        AnalyticGroup2Caption = Utils.GetAnalyticCaptionByCode(BOS, Doc.AnalyticGroup2, False)
    End Sub
End Class
