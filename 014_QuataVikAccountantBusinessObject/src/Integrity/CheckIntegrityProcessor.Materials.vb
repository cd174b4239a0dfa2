' Runs the materials-side and QW-side integrity checks of CheckIntegrityProcessor. Each check
' announces itself through IntegrityCheckStart and reports every problem it finds through
' IntegrityError under that same header. Some checks compare cached directories (materials,
' groups, accounts, storages, services) with row data. Others run SQL against MTHI/QWHI,
' PARTIES/QWPARTIES and the document list tables to find rows whose documents, partners or paired
' turnover rows are missing. The bQW flag switches table names, operation codes and headers to
' their QW forms, and local dictionaries keep a missing id or guid from being reported twice
' within one check.
Imports QuataVik.Core

Namespace Integrity
  Partial Public Class CheckIntegrityProcessor

#Region "Materials"

    ''' <summary>
    ''' Holds one fBASE/fTRANS pair read from MTHI or QWHI. GetListOfHIBaseTrans fills a list of
    ''' these so RunHIIntegrity can look up the paired row of a movement without issuing another
    ''' query.
    ''' </summary>
    Private Class HIBaseTransRow
      Public Base As Guid
      Public Trans As Short
    End Class

    ''' <summary>
    ''' Runs the material checks in a fixed order. The checks share no state with one another, and
    ''' none of them catches exceptions, so an exception thrown by any check ends the whole
    ''' sequence.
    ''' </summary>
    Public Sub RunMaterialsCheckIntegrity()

      RunMaterialIntegrity()

      RunMTComplectIntegrity()

      RunHIIntegrity()

      RunSalesIntegrity()

      RunPartiesIntegrity()

      RunDocListsIntegrity()

      RunMTHISalesIntegrity()

      RunMTListsSalesIntegrity()

      GetListOfSummaAndSummaVATIntegrity()

      GetListOfMTQuantityIntegrity()

    End Sub

    ''' <summary>
    ''' QW counterpart of RunMaterialsCheckIntegrity. Only the turnover, party and list checks run,
    ''' with bQW True so they read QWHI, QWPARTIES and QWEXPDRAFTLIST, followed by the QW quantity
    ''' check.
    ''' </summary>
    Public Sub RunQWCheckIntegrity()

      RunHIIntegrity(True)

      RunPartiesIntegrity(True)

      RunDocListsIntegrity(True)

      GetListOfQWQuantityIntegrity()

    End Sub

    Private Sub RunMaterialIntegrity()

      RaiseEvent IntegrityCheckStart(Resources.CheckMaterialIntegrity)

      ' Expense method codes go into a dictionary so the material loop can look them up in
      ' constant time. Dictionary.Add throws on a repeated code, so the provider must return
      ' unique codes.
      Dim listOfExpenseMethods = BOS.Data().GetMTExpenseMethodsDataProviderInnerDir().Execute
      Dim dictOfExpMethods = New Dictionary(Of String, String)
      For Each itemRow In listOfExpenseMethods
        dictOfExpMethods.Add(itemRow.fCode, itemRow.fCaption)
      Next

      ' Only key membership is tested, so the dictionary values are never read.
      Dim MTGroupDict = BOS.Cache.MTGroup.GetDictionary()

      ' All accounts are loaded, so a parent account is reported as incorrect rather than as not
      ' existing.
      Dim listCOA = BOS.Cache.Accounts.GetList(Directories.ChartOfAccountsNodeType.All, Directories.ChartOfAccountsPartnerIdentType.All, "")

      ' Maps each account code to its Leaf flag, so one lookup tells both whether the account
      ' exists and whether it is a leaf.
      Dim dictCOA = New Dictionary(Of String, Boolean)

      For Each accountsCacheRow In listCOA
        dictCOA.Add(accountsCacheRow.Acc, accountsCacheRow.Leaf)
      Next

      Dim listMaterials = BOS.Cache.Materials().GetList("", "")
      Dim leafOfAcc As Boolean = False
      ' Each material gets three tests: a non-blank group must exist, a non-blank synthetic
      ' account must exist and be a leaf, and the expense method must be a known code.
      For Each itemRow In listMaterials
        With itemRow
          If Not String.IsNullOrWhiteSpace(.Group) AndAlso Not MTGroupDict.ContainsKey(.Group) Then
            RaiseEvent IntegrityError(Resources.CheckMaterialIntegrity, String.Format(Resources.MaterialGroupNotExist, .MTCode.Trim, .Group.Trim))
          End If
          If Not String.IsNullOrWhiteSpace(.SyntAcc) Then
            ' TryGetValue sets leafOfAcc only when it finds the code, and the ElseIf reads it only
            ' in that case. A value left over from an earlier material therefore never decides the
            ' result.
            If Not dictCOA.TryGetValue(.SyntAcc, leafOfAcc) Then
              RaiseEvent IntegrityError(Resources.CheckMaterialIntegrity, String.Format(Resources.MaterialAccNotExist, .MTCode.Trim, .SyntAcc.Trim))
            ElseIf Not leafOfAcc Then
              RaiseEvent IntegrityError(Resources.CheckMaterialIntegrity, String.Format(Resources.IncorrectAccInMaterial, .MTCode.Trim, .SyntAcc.Trim))
            End If
          End If
          If Not dictOfExpMethods.ContainsKey(.ExpenseMethod) Then
            RaiseEvent IntegrityError(Resources.CheckMaterialIntegrity, String.Format(Resources.MaterialExpMethodNotExist, .MTCode.Trim, .ExpenseMethod.Trim))
          End If
        End With
      Next

    End Sub

    Private Sub RunMTComplectIntegrity()

      RaiseEvent IntegrityCheckStart(Resources.CheckMTComplectsIntegrity)
      ' DBCheckIntegrity has already selected the problem rows, and this loop only turns those
      ' with a missing source part into messages. A Type of "1" names materials as the source
      ' kind, and any other Type names services.
      Dim listOfProblems As List(Of DBCheckIntegrity.ListOfMTComplectIntegrity) = DBCheckIntegrity.GetMTComplectCheckIntegrityList

      For Each Item As DBCheckIntegrity.ListOfMTComplectIntegrity In listOfProblems
        With Item
          If .SourceDoesNotExistInMTOrServ Then
            RaiseEvent IntegrityError(Resources.CheckMTComplectsIntegrity, String.Format(Resources.MTComplectPartNotExist, .MTDestID, .MTSourceID, If(.Type = "1", Resources.Materials, QuataVik.Core.Resources.Services)))
          End If
        End With
      Next

    End Sub

    ''' <summary>
    ''' Scans MTHI, or QWHI when bQW is set, for three kinds of rows: move operation rows ("M", or
    ''' "QWM"), rows with an empty account (MTHI only), and rows whose corresponding partner is
    ''' missing. Every move row needs a paired row with the same fBASE, whose fTRANS is one lower
    ''' for a debit row and one higher for a credit row. All base/trans pairs are loaded first by
    ''' GetListOfHIBaseTrans and then searched in memory.
    ''' </summary>
    Private Sub RunHIIntegrity(Optional ByVal bQW As Boolean = False)
      Dim Base As String = ""
      Dim Trans As Short = 0
      Dim MTID As Integer
      Dim DbCr As Boolean
      Dim Operation As String
      Dim DocNum As String = ""
      Dim PartIDCorObject As Integer
      Dim fMTID, fACC, fOP, fDBCR, fDOCNUM, fBASE, fTrans As Integer
      Dim fROWID As Integer
      Dim fPARTIDCOROBJECT, fPARTID As Integer
      Dim fCOROBJECT As Integer

      Dim Message As String = If(bQW, Resources.CheckQWTurnIntegrity, Resources.CheckTurnOverIntegrityMaterial)

      RaiseEvent IntegrityCheckStart(Message)

      ' Records partner ids that have already been reported, so each missing partner appears once
      ' no matter how many rows point to it.
      Dim DictForPreventDoublePartner As New Dictionary(Of Integer, Integer)

      Dim ListOfHISumms = GetListOfHIBaseTrans(bQW)

      Using sCmd As New SqlClient.SqlCommand
        With sCmd
          .Connection = BOS.Connection
          ' A timeout of 3600 seconds gives the unfiltered scan up to an hour to finish.
          .CommandTimeout = 3600

          ' The SELECT leaves out fACC for QWHI. The WHERE joins its conditions with OR, so a row
          ' qualifies by any one of them, and the loop then tests every returned row again against
          ' each condition separately.
          .CommandText =
            " SELECT H.fMTID" & If(bQW, "", ", H.fACC") & ", H.fDBCR, H.fOP, H.fBASE " &
            ", H.fDOCNUM , H.fROWID, H.fTRANS, H.fPARTIDCOROBJECT, P.fPARTID " &
            " FROM " & If(bQW, "QWHI", "MTHI") & " AS H  " &
            "  LEFT OUTER JOIN PARTNERS AS P " &
            "               ON (H.fPARTIDCOROBJECT = P.fPARTID) " &
            " WHERE UPPER(fOP) = @Op " & If(bQW, "", " OR H.fACC = '' ") &
            "    OR (H.fPARTIDCOROBJECT <> -1 AND P.fPARTID IS NULL) "

          ' @Op is compared with UPPER(fOP), so both parameter values are upper case. The QW code
          ' needs a three-character Char parameter, while the material code needs one character.
          If bQW Then
            .Parameters.Add("@Op", Data.SqlDbType.Char, 3).Value = "QWM"
          Else
            .Parameters.Add("@Op", Data.SqlDbType.Char, 1).Value = "M"
          End If

          Using srd As SqlClient.SqlDataReader = .ExecuteReader
            With srd
              fMTID = .GetOrdinal("fMTID")
              fROWID = .GetOrdinal("fROWID")
              fDBCR = .GetOrdinal("fDBCR")
              fDOCNUM = .GetOrdinal("fDOCNUM")
              fOP = .GetOrdinal("fOP")
              fBASE = .GetOrdinal("fBASE")
              fTrans = .GetOrdinal("fTRANS")
              ' fACC is resolved only for MTHI, because the QWHI query does not select it. The
              ' later GetString(fACC) is guarded by Not bQW for the same reason.
              If Not bQW Then fACC = .GetOrdinal("fACC")
              fPARTIDCOROBJECT = .GetOrdinal("fPARTIDCOROBJECT")
              fPARTID = .GetOrdinal("fPARTID")

              While .Read

                ' Fields are read into locals once per row. fCOROBJECT here holds the row id that
                ' is shown in the missing-pair message.
                MTID = srd.GetInt32(fMTID)
                fCOROBJECT = srd.GetInt32(fROWID)
                DbCr = srd.GetBoolean(fDBCR)
                DocNum = srd.GetString(fDOCNUM)
                PartIDCorObject = srd.GetInt32(fPARTIDCOROBJECT)

                ' fOP is trimmed and upper-cased before the comparison, because rows selected only
                ' by the account or partner condition can carry any operation.
                Operation = UCase(srd.GetString(fOP).Trim)

                If Operation = If(bQW, "QWM", "M") Then
                  ' Base and Trans hold the guid of the last checked move row and the fTRANS its
                  ' pair should have, and a row matching both is skipped as that pair. Example: a
                  ' debit row with fTRANS 5 sets Trans to 4 and looks up (base, 4). If the row
                  ' with fTRANS 4 of the same base is the next move row read, the test is False
                  ' and no second lookup is made.
                  If srd.GetGuid(fBASE).ToString <> Base OrElse srd.GetInt16(fTrans) <> Trans Then
                    Trans = If(DbCr, srd.GetInt16(fTrans) - 1, srd.GetInt16(fTrans) + 1)
                    Base = srd.GetGuid(fBASE).ToString
                    ' A missing pair is reported with the move-out wording for a debit row and the
                    ' move-in wording for a credit row.
                    If RowWithBaseAndTransDoesNotExist(ListOfHISumms, srd.GetGuid(fBASE), Trans) Then
                      RaiseEvent IntegrityError(
                      Message,
                      If(DbCr,
                      String.Format(Resources.MoveOutRowNotExist, DocNum.Trim, MTID, fCOROBJECT - 15000),
                      String.Format(Resources.MoveInRowNotExist, DocNum.Trim, MTID, fCOROBJECT))
                       )
                    End If
                  End If
                End If

                ' Reported for every such row without de-duplication. The message combines the
                ' operation and the document number, separated by one space.
                If Not bQW AndAlso String.IsNullOrWhiteSpace(srd.GetString(fACC)) Then
                  RaiseEvent IntegrityError(Message, String.Format(Resources.EmptyAccInMTHI_MTREST, Operation & Microsoft.VisualBasic.Space(1) & DocNum))
                End If

                ' A PartIDCorObject of -1 is excluded from this test. A NULL fPARTID from the left
                ' join means no PARTNERS row matches, and the dictionary limits this to one
                ' message per id.
                If srd.GetInt32(fPARTIDCOROBJECT) <> -1 AndAlso srd.IsDBNull(fPARTID) _
                AndAlso (Not DictForPreventDoublePartner.ContainsKey(PartIDCorObject)) Then
                  DictForPreventDoublePartner.Add(PartIDCorObject, PartIDCorObject)
                  RaiseEvent IntegrityError(
                    Message,
                    String.Format(Resources.PartnerIDIsNotExist, PartIDCorObject.ToString)
                  )
                End If

              End While
            End With
          End Using
        End With
      End Using

    End Sub

    ''' <summary>
    ''' Reads every fBASE/fTRANS pair of MTHI or QWHI with no filter, so the list has one entry per
    ''' table row. The list is the lookup source for RowWithBaseAndTransDoesNotExist.
    ''' </summary>
    Private Function GetListOfHIBaseTrans(Optional ByVal bQW As Boolean = False) As List(Of HIBaseTransRow)
      Dim mListOfHIpmTrans As New List(Of HIBaseTransRow)

      Using sCmd As New SqlClient.SqlCommand
        sCmd.Connection = BOS.Connection
        sCmd.CommandTimeout = 3600

        With sCmd
          .CommandText = "SELECT fBASE, fTRANS FROM " & If(bQW, "QWHI", "MTHI") & " "
          Using sdr As SqlClient.SqlDataReader = .ExecuteReader
            With sdr
              While .Read
                Dim mpmTransRow As New HIBaseTransRow
                mpmTransRow.Base = .GetGuid(.GetOrdinal("fBASE"))
                mpmTransRow.Trans = .GetInt16(.GetOrdinal("fTRANS"))
                mListOfHIpmTrans.Add(mpmTransRow)
              End While
            End With
          End Using
        End With
      End Using

      Return mListOfHIpmTrans

    End Function

    ''' <summary>
    ''' Linear search that returns False at the first item matching both Base and Trans, and True
    ''' when nothing matches or the list is empty. Every call may scan the whole list, so the cost
    ''' of RunHIIntegrity grows with move rows times table rows.
    ''' </summary>
    Private Function RowWithBaseAndTransDoesNotExist(ByVal HIBaseTransRowsList As List(Of HIBaseTransRow), ByVal Base As Guid, ByVal Trans As Short) As Boolean

      For Each item In HIBaseTransRowsList
        If item.Base = Base AndAlso item.Trans = Trans Then
          Return False
        End If
      Next

      Return True

    End Function

    ''' <summary>
    ''' Checks the sales problem rows chosen by DBCheckIntegrity against cached materials, services,
    ''' FA inventory numbers and storages. ItemType selects the test: 1 checks a material along with
    ''' its storage and party, 2 checks a service, and 3 checks an inventory number. Rows with any
    ''' other type raise nothing.
    ''' </summary>
    Private Sub RunSalesIntegrity()

      RaiseEvent IntegrityCheckStart(Resources.CheckSalesIntegrity)

      ' Each dictionary records ids that have already been reported, so an id missing from its
      ' directory is reported once however many sales rows use it.
      Dim dictNomIdNotExist As New Dictionary(Of Integer, Integer)
      Dim dictStorageNotExist As New Dictionary(Of String, String)
      Dim dictServicesIdNotExist As New Dictionary(Of Integer, Integer)
      Dim dictFAInvNumNotExist As New Dictionary(Of Integer, Integer)
      Dim dictPartyNotExist As New Dictionary(Of String, String)

      Dim StoragesDict = BOS.Cache.Storages.GetDictionary()

      ' Directories are copied into id-keyed dictionaries so each problem row is checked in
      ' constant time. Add throws if an id repeats.
      Dim listOfMaterials = BOS.Cache.Materials().GetList("", "")
      Dim dictOfMaterials = New Dictionary(Of Integer, String)
      For Each itemRow In listOfMaterials
        dictOfMaterials.Add(itemRow.MTID, itemRow.Caption)
      Next

      Dim listOfServices = BOS.Cache.Services().GetList()
      Dim dictOfServices = New Dictionary(Of Integer, String)
      For Each itemRow In listOfServices
        dictOfServices.Add(itemRow.ServID, itemRow.Caption)
      Next

      Dim listOfFAInvNums = BOS.Data.GetFAInvNumsDataProvider().Execute()
      Dim dictOfFAInvNums = New Dictionary(Of Integer, String)
      For Each itemRow In listOfFAInvNums
        dictOfFAInvNums.Add(itemRow.InvNumID, itemRow.Caption)
      Next

      Dim listOfProblems As List(Of DBCheckIntegrity.ListOfSalesIntegrity) = DBCheckIntegrity.GetSalesCheckIntegrityList

      For Each item In listOfProblems
        With item
          Select Case .ItemType
            Case 1
              If Not dictOfMaterials.ContainsKey(.ItemId) AndAlso Not dictNomIdNotExist.ContainsKey(.ItemId) Then
                dictNomIdNotExist.Add(.ItemId, .ItemId)

                RaiseEvent IntegrityError(Resources.CheckSalesIntegrity, String.Format(Resources.MaterialIDNotExist, .ItemId.ToString))
              End If
              ' A blank storage is accepted. Only a named storage that is missing from the cache
              ' is reported, and only once per code.
              If Not String.IsNullOrWhiteSpace(.Storage) AndAlso Not StoragesDict.ContainsKey(.Storage) AndAlso Not dictStorageNotExist.ContainsKey(.Storage) Then
                dictStorageNotExist.Add(.Storage, .Storage)

                RaiseEvent IntegrityError(Resources.CheckSalesIntegrity, String.Format(Resources.StorageNotExist, .Storage))
              End If
              ' The party key joins base and row as "base!row", so the same party is reported only
              ' once. The message shows the two parts separated by a space.
              If .PartyNotExist AndAlso Not dictPartyNotExist.ContainsKey(.PartyBase.ToString + "!" + .PartyRow.ToString) Then
                dictPartyNotExist.Add(.PartyBase.ToString + "!" + .PartyRow.ToString, "")

                RaiseEvent IntegrityError(Resources.CheckSalesIntegrity, String.Format(Resources.PartyNotExist, .PartyBase.ToString + " " + .PartyRow.ToString))
              End If
            Case 2
              If Not dictOfServices.ContainsKey(.ItemId) AndAlso Not dictServicesIdNotExist.ContainsKey(.ItemId) Then
                dictServicesIdNotExist.Add(.ItemId, .ItemId)

                RaiseEvent IntegrityError(Resources.CheckSalesIntegrity, String.Format(Resources.ServiceIDNotExist, .ItemId.ToString))
              End If
            Case 3
              If Not dictOfFAInvNums.ContainsKey(.ItemId) AndAlso Not dictFAInvNumNotExist.ContainsKey(.ItemId) Then
                dictFAInvNumNotExist.Add(.ItemId, .ItemId)

                RaiseEvent IntegrityError(Resources.CheckSalesIntegrity, String.Format(Resources.FAInvNumIDNotExist, .ItemId.ToString))
              End If
          End Select
        End With
      Next

    End Sub

    ''' <summary>
    ''' Each problem row pairs H_ totals with S_ totals for one document and material. An empty
    ''' S_Base is reported alone. Otherwise row count, quantity, cost, sum and currency sum are
    ''' compared one by one, and each difference produces its own message.
    ''' </summary>
    Private Sub RunMTHISalesIntegrity()

      RaiseEvent IntegrityCheckStart(Resources.MTHISalesIntegrity)

      Dim listOfProblems As List(Of DBCheckIntegrity.ListOfMTHISalesIntegrity) = DBCheckIntegrity.GetMTHISalesIntegrityList
      Dim DocumentDisc As String

      For Each Item In listOfProblems
        With Item
          ' The description is built before the tests because every message for this row uses it.
          ' Quantities are formatted with 4 decimals and money with 2.
          DocumentDisc = BOS.CS.GetDocumentDescription(.H_Base, DocumentDescriptionMode.TypeDateNum)

          If .S_Base = Guid.Empty Then
            RaiseEvent IntegrityError(Resources.MTHISalesIntegrity, String.Format(Resources.MTHISalesIntegrityBaseErr, DocumentDisc, .MTCode.Trim))
          Else
            If (.H_RowCount <> .S_RowCount) Then
              RaiseEvent IntegrityError(Resources.MTHISalesIntegrity, String.Format(Resources.MTHISalesIntegrityCountErr, DocumentDisc, .MTCode.Trim, .H_RowCount, .S_RowCount))
            End If

            If (.H_TotalQty <> .S_TotalQty) Then
              RaiseEvent IntegrityError(Resources.MTHISalesIntegrity, String.Format(Resources.MTHISalesIntegrityQtyErr, DocumentDisc, .MTCode.Trim, CurrencyFormat(.H_TotalQty, 16, 4), CurrencyFormat(.S_TotalQty, 16, 4)))
            End If

            If (.H_TotalCostSumm <> .S_TotalCostSumm) Then
              RaiseEvent IntegrityError(Resources.MTHISalesIntegrity, String.Format(Resources.MTHISalesIntegrityCostErr, DocumentDisc, .MTCode.Trim, CurrencyFormat(.H_TotalCostSumm, 16, 2), CurrencyFormat(.S_TotalCostSumm, 16, 2)))
            End If

            If (.H_TotalSumm <> .S_TotalSumm) Then
              RaiseEvent IntegrityError(Resources.MTHISalesIntegrity, String.Format(Resources.MTHISalesIntegritySummErr, DocumentDisc, .MTCode.Trim, CurrencyFormat(.H_TotalSumm, 16, 2), CurrencyFormat(.S_TotalSumm, 16, 2)))
            End If

            If (.H_TotalCurSumm <> .S_TotalCurSumm) Then
              RaiseEvent IntegrityError(Resources.MTHISalesIntegrity, String.Format(Resources.MTHISalesIntegritySummErr, DocumentDisc, .MTCode.Trim, CurrencyFormat(.H_TotalCurSumm, 16, 2), CurrencyFormat(.S_TotalCurSumm, 16, 2)))
            End If
          End If
        End With
      Next

    End Sub

    ''' <summary>
    ''' Compares each list row's Quantity and Summa1 with the totals of its related rows, where an
    ''' empty Base is reported on its own. ItemType picks the item-kind word: 1 for material, 2 for
    ''' service, and any other value for inventory number.
    ''' </summary>
    Private Sub RunMTListsSalesIntegrity()

      RaiseEvent IntegrityCheckStart(Resources.MTListSalesIntegrity)

      Dim ListOfProblems As List(Of DBCheckIntegrity.ListOfMTListsSalesIntegrity) = DBCheckIntegrity.GetMTListsSalesIntegrityList
      Dim ItemName As String
      Dim DocumentDisc As String

      For Each Item In ListOfProblems
        With Item
          DocumentDisc = BOS.CS.GetDocumentDescription(.ISN, DocumentDescriptionMode.TypeDateNum)

          Select Case .ItemType
            Case 1 : ItemName = Resources.OfMaterial
            Case 2 : ItemName = Resources.OfService
            Case Else : ItemName = Resources.OfInvNum
          End Select

          If .Base = Guid.Empty Then
            RaiseEvent IntegrityError(Resources.MTListSalesIntegrity, String.Format(Resources.MTListsSalesIntegrityBaseErr, DocumentDisc, .ItemCode.Trim, ItemName))
          Else
            If .Quantity <> .TotalQty Then
              RaiseEvent IntegrityError(Resources.MTListSalesIntegrity, String.Format(Resources.MTListsSalesIntegrityQtyErr, .ItemCode.Trim, ItemName, DocumentDisc, CurrencyFormat(.Quantity, 16, 4), CurrencyFormat(.TotalQty, 16, 4), .RowCount))
            End If

            If .Summa1 <> .TotalCurSumm Then
              ' The message also carries TotalCurSumm - Summa1. For example, Summa1 100.00 and
              ' TotalCurSumm 98.50 show -1.50.
              RaiseEvent IntegrityError(Resources.MTListSalesIntegrity, String.Format(Resources.MTListsSalesIntegritySummErr, .ItemCode.Trim, ItemName, DocumentDisc, CurrencyFormat(.Summa1, 16, 2), CurrencyFormat(.TotalCurSumm, 16, 2), CurrencyFormat(.TotalCurSumm - .Summa1, 16, 2), .RowCount))
            End If
          End If
        End With
      Next

    End Sub

    ''' <summary>
    ''' Compares document totals and VAT with the totals of their list rows. For MTInvoiceDoc a
    ''' difference is reported only when, converted by CurExChng / CourseCount, it exceeds 1: a
    ''' difference of 0.01 at CurExChng 400 and CourseCount 1 gives 4, which is reported.
    ''' MTInvoiceRetailDoc requires exact equality, and other document types are never reported
    ''' here.
    ''' </summary>
    Private Sub GetListOfSummaAndSummaVATIntegrity()
      RaiseEvent IntegrityCheckStart(Resources.DocsSummaAndSummaVATVariance)
      Dim ListOfSummaAndSummaVATIntegrity As List(Of DBCheckIntegrity.ListOfSummaAndSummaVATIntegrity) = DBCheckIntegrity.GetListOfSummaAndSummaVATIntegrity()
      For Each Item As DBCheckIntegrity.ListOfSummaAndSummaVATIntegrity In ListOfSummaAndSummaVATIntegrity
        With Item
          If (.DocType = DocumentType.MTInvoiceDoc AndAlso Math.Abs(.Summa - .SummaOfList) * .CurExChng / .CourseCount > 1D) OrElse (.DocType = DocumentType.MTInvoiceRetailDoc AndAlso .Summa <> .SummaOfList) Then
            RaiseEvent IntegrityError(Resources.DocsSummaAndSummaVATVariance, String.Format(Resources.TotalSummVariance, BOS.CS.GetDocumentDescription(.ISN, DocumentDescriptionMode.TypeDateNum), CurrencyFormat(.Summa, 16, 2), CurrencyFormat(.SummaOfList, 16, 2)))
          End If
          If (.DocType = DocumentType.MTInvoiceDoc AndAlso Math.Abs(.SummaVAT - .SummaVATOfList) * .CurExChng / .CourseCount > 1D) OrElse (.DocType = DocumentType.MTInvoiceRetailDoc AndAlso .SummaVAT <> .SummaVATOfList) Then
            RaiseEvent IntegrityError(Resources.DocsSummaAndSummaVATVariance, String.Format(Resources.VATSummVariance, BOS.CS.GetDocumentDescription(.ISN, DocumentDescriptionMode.TypeDateNum), CurrencyFormat(.SummaVAT, 16, 2), CurrencyFormat(.SummaVATOfList, 16, 2)))
          End If
        End With
      Next
    End Sub

#Region "Parties"

    ''' <summary>
    ''' The first query finds parties whose base or global base document is missing from DOCUMENTS.
    ''' It ignores row numbers -1 and -2, and parties whose base appears in MTRETFROMCUSTLIST. For
    ''' materials only, a second query then reports parties that still hold stock but carry an
    ''' expiry date other than CommonConstants.maxOPDate.
    ''' </summary>
    Private Sub RunPartiesIntegrity(Optional ByVal bQW As Boolean = False)

      Dim Message As String = If(bQW, Resources.CheckQWPartiesIntegrity, Resources.CheckPartiesIntegrity)

      RaiseEvent IntegrityCheckStart(Message)

      ' One dictionary serves both columns, so a guid is reported once even when it is missing
      ' both as a base and as a global base.
      Dim dictPartyBaseNotExist As New Dictionary(Of String, String)
      Dim fPARTYBASE, fGLOBALPARTYBASE As Integer
      Dim fBASENOTEXIST, fGLOBALBASENOTEXIST As Integer
      Using sCmd As New SqlClient.SqlCommand
        With sCmd
          .Connection = BOS.Connection
          .CommandTimeout = 3600

          ' The CTE turns each party row into two 0/1 flags, and the outer query keeps a row when
          ' either flag is 1 and the anti-join with MTRETFROMCUSTLIST finds no match.
          .CommandText = _
            " WITH PARTIESINTEGRITY AS ( " & _
            "   SELECT P.fPARTYBASE AS fPARTYBASE, P.fGLOBALPARTYBASE AS fGLOBALPARTYBASE " & _
            "   , (CASE WHEN D1.fISN IS NULL AND P.fPARTYROW <> -1 AND P.fPARTYROW <> -2 THEN 1 " & _
            "           ELSE 0 END) AS BASENOTEXIST " & _
            "   , (CASE WHEN D2.fISN IS NULL AND P.fGLOBALPARTYROW <> -1 AND P.fGLOBALPARTYROW <> -2 THEN 1 " & _
            "           ELSE 0 END) AS GLOBALBASENOTEXIST " & _
            "   FROM " & If(bQW, "QWPARTIES", "PARTIES") & " AS P " & _
            "     LEFT OUTER JOIN DOCUMENTS AS D1 " & _
            "                  ON (P.fPARTYBASE = D1.fISN) " & _
            "     LEFT OUTER JOIN DOCUMENTS AS D2 " & _
            "                  ON (P.fGLOBALPARTYBASE = D2.fISN) " & _
            ") " & _
            " SELECT I.fPARTYBASE, fGLOBALPARTYBASE, BASENOTEXIST, GLOBALBASENOTEXIST " & _
            " FROM PARTIESINTEGRITY AS I LEFT JOIN MTRETFROMCUSTLIST AS R ON  I.fPARTYBASE = R.fPARTYBASE " & _
            " WHERE (BASENOTEXIST = 1 OR GLOBALBASENOTEXIST = 1 ) AND R.fPARTYBASE  is null "

          Using sdr As SqlClient.SqlDataReader = .ExecuteReader
            With sdr
              fPARTYBASE = .GetOrdinal("fPARTYBASE")
              fGLOBALPARTYBASE = .GetOrdinal("fGLOBALPARTYBASE")
              fBASENOTEXIST = .GetOrdinal("BASENOTEXIST")
              fGLOBALBASENOTEXIST = .GetOrdinal("GLOBALBASENOTEXIST")

              While .Read
                Dim PartyBase = sdr.GetGuid(fPARTYBASE)
                Dim GlobalPartyBase = sdr.GetGuid(fGLOBALPARTYBASE)

                If sdr.GetInt32(fBASENOTEXIST) <> 0 AndAlso Not dictPartyBaseNotExist.ContainsKey(PartyBase.ToString) Then
                  dictPartyBaseNotExist.Add(PartyBase.ToString, "")
                  RaiseEvent IntegrityError(Message, String.Format(QuataVik.Core.Resources.DocumentISNNotExist, PartyBase.ToString))
                End If

                If sdr.GetInt32(fGLOBALBASENOTEXIST) <> 0 AndAlso Not dictPartyBaseNotExist.ContainsKey(GlobalPartyBase.ToString) Then
                  dictPartyBaseNotExist.Add(GlobalPartyBase.ToString, "")
                  RaiseEvent IntegrityError(Message, String.Format(QuataVik.Core.Resources.DocumentISNNotExist, GlobalPartyBase.ToString))
                End If
              End While
            End With
          End Using

          ' The command object is reused here. The first reader has already been disposed by its
          ' Using block, and the first query added no parameters, so @ExpDate is the only
          ' parameter.
          If Not bQW Then

            ' AVAILPARTIES keeps the party base/row pairs whose net MTHI quantity is positive,
            ' with fQTY counted negative when fDBCR is 0 and positive otherwise. For example, 10
            ' with fDBCR 1 and 4 with fDBCR 0 net to 6, so that pair is kept.
            .CommandText =
              " WITH AVAILPARTIES AS " &
              " ( " &
              "   SELECT fPARTYBASE, fPARTYROW " &
              "   FROM MTHI " &
              "   GROUP BY fPARTYBASE, fPARTYROW " &
              "   HAVING SUM(fQTY * (CASE fDBCR WHEN 0 then -1 ELSE 1 END)) > 0 " &
              " ) " &
              " SELECT P1.fPARTYBASE, P1.fPARTYROW, P1.fEXPDATEDOCISN " &
              " FROM PARTIES AS P1 " &
              " INNER JOIN AVAILPARTIES AS P2 " &
              "   ON (P1.fPARTYBASE = P2.fPARTYBASE AND P1.fPARTYROW = P2.fPARTYROW) " &
              " WHERE NOT P1.fEXPIREDDATE = @ExpDate "

            .Parameters.Add("@ExpDate", Data.SqlDbType.SmallDateTime).Value = CommonConstants.maxOPDate

            Dim fPARTYROW, fEXPDATEDOCISN As Integer

            Using sdr As SqlClient.SqlDataReader = .ExecuteReader
              With sdr
                fPARTYBASE = .GetOrdinal("fPARTYBASE")
                fPARTYROW = .GetOrdinal("fPARTYROW")
                fEXPDATEDOCISN = .GetOrdinal("fEXPDATEDOCISN")

                While .Read
                  RaiseEvent IntegrityError(Message, String.Format(Resources.PartiesIntegrityExpDocErr, .GetGuid(fPARTYBASE), .GetInt32(fPARTYROW), .GetGuid(fEXPDATEDOCISN)))
                End While
              End With
            End Using
          End If
        End With
      End Using
    End Sub

#End Region
#Region "Lists"
    ''' <summary>
    ''' Reports list rows whose fISN has no DOCUMENTS row. For materials, the fISN values of
    ''' fourteen list tables are combined with UNION, which removes duplicates. QW reads only
    ''' QWEXPDRAFTLIST with DISTINCT, and both branches name their set L so the same join can be
    ''' appended.
    ''' </summary>
    Private Sub RunDocListsIntegrity(Optional ByVal bQW As Boolean = False)

      Dim Message As String = If(bQW, Resources.CheckQWListsIntegrity, Resources.CheckMTListsIntegrity)

      RaiseEvent IntegrityCheckStart(Message)

      Dim fISN As Integer
      Using sCmd As New SqlClient.SqlCommand
        With sCmd
          .Connection = BOS.Connection
          .CommandTimeout = 3600

          If bQW Then
            .CommandText = _
            " SELECT DISTINCT L.fISN " & _
            " FROM QWEXPDRAFTLIST AS L "
          Else
            .CommandText = _
            " SELECT L.fISN FROM ( " & _
            " SELECT fISN FROM MTCOMPLECTATIONLIST " & _
            " UNION " & _
            " SELECT fISN FROM MTDECOMPLECTATIONLIST " & _
            " UNION " & _
            " SELECT fISN FROM MTEXPDRAFTLIST " & _
            " UNION " & _
            " SELECT fISN FROM MTEXPENSELIST " & _
            " UNION " & _
            " SELECT fISN FROM MTINCOMELIST " & _
            " UNION " & _
            " SELECT fISN FROM MTINCOMEREMLIST " & _
            " UNION " & _
            " SELECT fISN FROM MTINVOICELIST " & _
            " UNION " & _
            " SELECT fISN FROM MTRETFROMCUSTLIST " & _
            " UNION " & _
            " SELECT fISN FROM MTMOVELIST " & _
            " UNION " & _
            " SELECT fISN FROM MTOVERHEADEXPLIST " & _
            " UNION " & _
            " SELECT fISN FROM MTREVALUATIONLIST " & _
            " UNION " & _
            " SELECT fISN FROM MTSTOCKTAKINGLIST " & _
            " UNION " & _
            " SELECT fISN FROM MTIMPORTDECLARATIONLIST " & _
            " UNION " & _
            " SELECT fISN FROM MTVATCORRECTIONLIST" & _
            ") AS L "
          End If

          ' The left join keeps every list fISN, and D.fISN IS NULL keeps only those that have no
          ' matching document.
          .CommandText &=
            " LEFT OUTER JOIN DOCUMENTS AS D " & _
            "              ON (L.fISN = D.fISN) " & _
            " WHERE D.fISN IS NULL "

          Using sdr As SqlClient.SqlDataReader = .ExecuteReader
            With sdr
              fISN = .GetOrdinal("fISN")

              While .Read
                RaiseEvent IntegrityError(Message, String.Format(QuataVik.Core.Resources.DocumentISNNotExist, .GetGuid(fISN).ToString))
              End While
            End With
          End Using
        End With
      End Using
    End Sub
#End Region
    ''' <summary>
    ''' Every row returned by DBCheckIntegrity is already a problem, so each one becomes a message
    ''' giving document number, date and item code.
    ''' </summary>
    Private Sub GetListOfMTQuantityIntegrity()
      RaiseEvent IntegrityCheckStart(Resources.MTQuantityIntegrityCheck)
      Dim ListOfQuantityIntegrity As List(Of DBCheckIntegrity.ListOfQuantityIntegrity) = DBCheckIntegrity.GetListOfMTQuantityIntegrity()
      For Each Item As DBCheckIntegrity.ListOfQuantityIntegrity In ListOfQuantityIntegrity
        With Item
          RaiseEvent IntegrityError(Resources.MTQuantityIntegrityCheck, String.Format(Resources.ValidateConvertMTHIRowID, .DocNum, .DocDate, .ItemCode))
        End With
      Next
    End Sub
    ''' <summary>
    ''' Same as GetListOfMTQuantityIntegrity, but reads the QW list and uses the QW header and
    ''' message.
    ''' </summary>
    Private Sub GetListOfQWQuantityIntegrity()
      RaiseEvent IntegrityCheckStart(Resources.QWQuantityIntegrityCheck)
      Dim ListOfQuantityIntegrity As List(Of DBCheckIntegrity.ListOfQuantityIntegrity) = DBCheckIntegrity.GetListOfQWQuantityIntegrity()
      For Each Item As DBCheckIntegrity.ListOfQuantityIntegrity In ListOfQuantityIntegrity
        With Item
          RaiseEvent IntegrityError(Resources.QWQuantityIntegrityCheck, String.Format(Resources.ValidateConvertQWHIRowID, .DocNum, .DocDate, .ItemCode))
        End With
      Next
    End Sub

#End Region

  End Class
End Namespace
