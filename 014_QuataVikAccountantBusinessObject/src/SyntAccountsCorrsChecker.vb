' Collects pairs of debit and credit synthetic accounts and checks each pair against the account
' correspondence list held in the server cache. Add resolves each code to its path in the cached
' chart of accounts and stores each distinct pair once. Validate then looks for a correspondence
' row that links any element of the debit path with any element of the credit path. The
' constructor's ForCreateReport flag decides how a failure is handled: either Validate stops at
' the first invalid pair and returns its codes through ByRef arguments, or it gathers every
' invalid pair into InValidAccCorrsPairsList. Only pairs added before Validate is called are
' checked.
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core

Public Class SyntAccountsCorrsChecker
   Protected BOS As BusinessObjectsServer
   Private SyntAccCorrsCheckList As List(Of AccCorrsRow)

   ''' <summary>
   ''' Record of a pair that failed in report mode, keeping the Op and document ISN passed to Add
   ''' for that pair.
   ''' </summary>
   Public Class InValidAccCorrsPairs
      Public SyntAccountDb As String = ""
      Public SyntAccountCr As String = ""
      Public Op As String = ""
      Public BaseDocISN As Guid
   End Class

   ''' <summary>
   ''' Grows across Validate calls and is never cleared, so validating twice in report mode records
   ''' the same failing pair twice.
   ''' </summary>
   Private mInValidAccCorrsPairsList As List(Of InValidAccCorrsPairs)
   ''' <param name="ForCreateReport">Եթե այս փոփոխականը true է, ուրեմն կալբեքը գործի չի դրվի, փոխարենը կլրացվի InValidAccCorrsPairsList</param>
   Private mForCreateReport As Boolean
   Public Sub New(BOS As BusinessObjectsServer, Optional ForCreateReport As Boolean = False)
      Me.BOS = BOS
      mForCreateReport = ForCreateReport
      SyntAccCorrsCheckList = New List(Of AccCorrsRow)()
      mInValidAccCorrsPairsList = New List(Of InValidAccCorrsPairs)
   End Sub

   ''' <summary>
   ''' Pairs are deduplicated by the two codes alone, compared exactly without trimming: a later Add
   ''' with the same codes is ignored even if its Op or BaseDocISN differ, so the first call's
   ''' values are the ones reported.
   ''' </summary>
   Public Sub Add(SyntAccountCodeDb As String, SyntAccountCodeCr As String, Optional SyntAccountPathDb As String = "", Optional SyntAccountPathCr As String = "", Optional Op As String = "", Optional BaseDocISN As Guid = Nothing)
      Dim found As Boolean = False
      For Each item As AccCorrsRow In SyntAccCorrsCheckList
         If item.SyntAccountCodeDb = SyntAccountCodeDb AndAlso item.SyntAccountCodeCr = SyntAccountCodeCr Then
            found = True
            Exit For
         End If
      Next item

      If found = False Then
         Dim ai As Directories.AccountsCacheRow
         Dim row As New AccCorrsRow()
         row.SyntAccountCodeDb = SyntAccountCodeDb
         ' A path supplied by the caller is used as given; only a blank one is looked up by code,
         ' and an unknown code throws ASException with the trimmed code in the message.
         If String.IsNullOrWhiteSpace(SyntAccountPathDb) Then
            ai = BOS.Cache.Accounts().GetAccountByCode(SyntAccountCodeDb, True)
            If ai Is Nothing Then
               Throw New ASException(String.Format(Resources.Resources.AccountIsNotExistChartOfAccounts, SyntAccountCodeDb.Trim))
            Else
               SyntAccountPathDb = ai.Path
            End If
         End If
         row.SyntAccountPathDb = SyntAccountPathDb

         row.SyntAccountCodeCr = SyntAccountCodeCr
         If String.IsNullOrWhiteSpace(SyntAccountPathCr) Then
            ai = BOS.Cache.Accounts().GetAccountByCode(SyntAccountCodeCr, True)
            If ai Is Nothing Then
               Throw New ASException(String.Format(Resources.Resources.AccountIsNotExistChartOfAccounts, SyntAccountCodeCr.Trim))
            Else
               SyntAccountPathCr = ai.Path
            End If
         End If
         row.SyntAccountPathCr = SyntAccountPathCr
         row.Op = Op
         row.BaseDocISN = BaseDocISN

         SyntAccCorrsCheckList.Add(row)
      End If
   End Sub

   ''' <summary>
   ''' Each stored path is split on "!". A pair is valid when some cached row has SyntAcc equal to a
   ''' debit path element and CorrSyntAcc equal to a credit path element. For example, debit path
   ''' A!A1 and credit path B!B2 pass if the cache holds SyntAcc A with CorrSyntAcc B2. The ByRef
   ''' arguments are set only when a pair fails outside report mode.
   ''' </summary>
   Public Function Validate(Optional ByRef SyntAccountDb As String = "", Optional ByRef SyntAccountCr As String = "") As Boolean
      Dim accCorrsContent As List(Of QuataVik.Accountant.BusinessObjects.Directories.AccCorrsRow) = BOS.Cache.AccCorrs().GetList()

      For Each item As AccCorrsRow In SyntAccCorrsCheckList
         Dim found2 As Boolean = False
         Dim accDb() As String
         Dim accCr() As String

         With item
            accDb = Split(.SyntAccountPathDb, "!")
            accCr = Split(.SyntAccountPathCr, "!")

            For Each ad As String In accDb
               ' Exit For leaves only the innermost loop, so the found2 checks after each level
               ' are what stop the search at the first match.
               For Each acCo As QuataVik.Accountant.BusinessObjects.Directories.AccCorrsRow In accCorrsContent
                  If acCo.SyntAcc = ad Then
                     For Each ac As String In accCr
                        If acCo.CorrSyntAcc = ac Then
                           found2 = True
                           Exit For
                        End If
                     Next ac

                     If found2 = True Then
                        Exit For
                     End If
                  End If
               Next acCo

               If found2 Then
                  Exit For
               End If
            Next ad

            If found2 = False Then
               If mForCreateReport = True Then
                  Dim row As New InValidAccCorrsPairs()
                  row.SyntAccountDb = .SyntAccountCodeDb
                  row.SyntAccountCr = .SyntAccountCodeCr
                  row.Op = .Op
                  row.BaseDocISN = .BaseDocISN

                  mInValidAccCorrsPairsList.Add(row)
               Else
                  SyntAccountDb = .SyntAccountCodeDb
                  SyntAccountCr = .SyntAccountCodeCr

                  Return False
               End If
            End If
         End With
      Next item

      ' In report mode the result is True only if no invalid pair has ever been recorded,
      ' including pairs from earlier calls; outside report mode, reaching this point means every
      ' pair matched, and an empty list also returns True.
      If mForCreateReport Then
         Return mInValidAccCorrsPairsList.Count = 0
      End If


      Return True
   End Function

   ''' <summary>
   ''' Եթե DocType չունի ստորագրահաշվին սկզբունքը, ապա դուրս բերվում է նույն տեսքով Debet === Credit գործողության ստորագրահաշվի սկուզբունքով ստուգված, ինչը տեսականորեն պետք է ստացվի:
   ''' </summary>
   Public ReadOnly Property InValidAccCorrsPairsList As List(Of InValidAccCorrsPairs)
      Get
         Return mInValidAccCorrsPairsList
      End Get
   End Property

   ''' <summary>
   ''' A pending pair with both codes and their resolved paths; this private class shadows the
   ''' imported Directories.AccCorrsRow, which is why Validate names the cache rows' type in full.
   ''' </summary>
   Private Class AccCorrsRow
      Public SyntAccountCodeDb As String = ""
      Public SyntAccountPathDb As String = ""
      Public SyntAccountCodeCr As String = ""
      Public SyntAccountPathCr As String = ""
      Public Op As String = ""
      Public BaseDocISN As Guid = Nothing
   End Class
End Class
