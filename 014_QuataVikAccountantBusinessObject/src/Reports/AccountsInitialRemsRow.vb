' Holds one line of an initial-balances report, with partner, analytic, account and currency
' columns and debit/credit remainders in two amount sets. A caller finds the row for a given key
' through Core.IMatchedUpdateKey.Matched.
Namespace Reports
Public Class AccountsInitialRemsRow : Implements Core.IMatchedUpdateKey
   ''' <summary>
   ''' This is the lookup key passed to Matched. Its Analytic1 and Analytic2 strings hold codes, not
   ''' flags.
   ''' </summary>
   Public Class AccountsInitialRemsRowKey
      Public Property PartID As Integer
      Public Property Analytic1 As String
      Public Property Analytic2 As String
      Public Property SyntAcc As String
      Public Property CurrCode As String

   End Class

   Public Property PartID As Integer
   Public Property PartCode As String = ""
   Public Property PartCaption As String = ""
   Public Property PartTaxCode As String = ""
   Public Property Analytic1Code As String = ""
   Public Property Analytic1Caption As String = ""
   Public Property Analytic2Code As String = ""
   Public Property Analytic2Caption As String = ""

   Public Property PartGroup As String = ""
   Public Property SyntAcc As String = ""
   Public Property AccCaption As String = ""
   Public Property CurrCode As String = ""
   Public Property Ident As Boolean
   Public Property Analytic1 As Boolean
   Public Property Analytic2 As Boolean

   Public Property Type As String = ""
   Public Property InitCurrRemDb() As Decimal
   Public Property InitCurrRemCr() As Decimal

   Public Property InitNCCRemDb() As Decimal
   Public Property InitNCCRemCr() As Decimal

   ''' <summary>
   ''' Returns True only when all five key fields equal this row's fields. Key Analytic1/Analytic2
   ''' are compared with Analytic1Code/Analytic2Code, not with the Boolean properties of the same
   ''' name. A key of any other type throws InvalidCastException.
   ''' </summary>
   Public Function Matched(ByVal key As Object) As Boolean Implements Core.IMatchedUpdateKey.Matched
      With DirectCast(key, AccountsInitialRemsRowKey)
         Return .SyntAcc = SyntAcc AndAlso
            .CurrCode = CurrCode AndAlso
            .PartID = PartID AndAlso
            .Analytic1 = Analytic1Code AndAlso
            .Analytic2 = Analytic2Code
      End With
   End Function
End Class


End Namespace
