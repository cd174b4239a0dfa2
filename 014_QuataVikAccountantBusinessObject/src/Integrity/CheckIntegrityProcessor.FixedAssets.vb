Imports QuataVik.Core

Namespace Integrity
  Partial Public Class CheckIntegrityProcessor

#Region "Fixed assets"
    ''' <summary>
    ''' Each fixed-asset check raises its own start event. The sums, move-list and amortisation-list
    ''' checks reuse the operations heading.
    ''' </summary>
    Public Sub RunFixedAssetsCheckIntegrity()
      ' The fixed-asset checks run one after another in this order. Each check fetches its own
      ' rows and reports through IntegrityError without stopping, so one check's findings never
      ' skip another. An exception thrown inside any check leaves this method, and the checks
      ' after it do not run.
      RunFAInvNumsIntegrity()
      RunFATypesIntegrity()
      RunFADepartmentsIntegrity()
      RunFAOpersIntegrity()
      RunFASumsIntegrity()
      RunFAMoveListIntegrity()
      RunFAAMTListIntegrity()
      ' The remainder check runs last and has its own heading, CheckFARestIntegrity. It compares
      ' the dates kept on each remainder row against the move, amortisation and calculation lists
      ' checked before it.
      RunFARestIntegrity()
    End Sub

    ''' <summary>
    ''' Checks each inventory-number row against four accounts: the Matakarar, first-cost,
    ''' amortisation and expense accounts. For each account, "not found" takes priority over "not a
    ''' leaf", so one account gives at most one message. The supplier check and the four account
    ''' checks are independent, so one row can raise up to five messages.
    ''' </summary>
    Private Sub RunFAInvNumsIntegrity()
      RaiseEvent IntegrityCheckStart(Resources.CheckFAInvNumIntegrity)
      ' The tests use the resolved fields (PartAcc, BalAcc, DepAcc, ExpAcc). The messages show the
      ' stored Inv* codes instead, so the user sees the code as it was entered.
      Dim ListOfFAInvNumItems As List(Of DBCheckIntegrity.ListOfFAInvNumIntegrity) = DBCheckIntegrity.getFAInvNumIntegrity()
      For Each Item As DBCheckIntegrity.ListOfFAInvNumIntegrity In ListOfFAInvNumItems
        With Item
          ' A PartId of -2 raises the incorrect-supplier message with the stored supplier ID.
          If (.PartId = -2) Then
            RaiseEvent IntegrityError(Resources.CheckFAInvNumIntegrity, String.Format(Resources.IncorrectSupplierIdInFA, .InvNumCode, .InvPartId))
          End If
          ' "ERR" in a resolved account field means the account was not found, and the message
          ' shows the stored code. A non-blank resolved account must also be a leaf.
          If "ERR".Equals(.PartAcc) Then
            ' Example: if PartAcc is "ERR", FAAccNotExist is raised with the inventory code, the
            ' Matakarar label and InvPartAcc. The ElseIf is then skipped, so PartAccLeaf is never
            ' read for that account.
            RaiseEvent IntegrityError(Resources.CheckFAInvNumIntegrity, String.Format(Resources.FAAccNotExist, .InvNumCode, Resources.MatakararAccount, .InvPartAcc))
          ElseIf (Not String.IsNullOrWhiteSpace(.PartAcc) AndAlso Not .PartAccLeaf) Then
            RaiseEvent IntegrityError(Resources.CheckFAInvNumIntegrity, String.Format(Resources.IncorrectAccInFA, .InvNumCode, Resources.MatakararAccount, .InvPartAcc))
          End If
          If "ERR".Equals(.BalAcc) Then
            RaiseEvent IntegrityError(Resources.CheckFAInvNumIntegrity, String.Format(Resources.FAAccNotExist, .InvNumCode, Resources.FAFirstCostAcc, .InvBalAcc))
          ElseIf (Not String.IsNullOrWhiteSpace(.BalAcc) AndAlso Not .BalAccLeaf) Then
            RaiseEvent IntegrityError(Resources.CheckFAInvNumIntegrity, String.Format(Resources.IncorrectAccInFA, .InvNumCode, Resources.FAFirstCostAcc, .InvBalAcc))
          End If
          If "ERR".Equals(.DepAcc) Then
            RaiseEvent IntegrityError(Resources.CheckFAInvNumIntegrity, String.Format(Resources.FAAccNotExist, .InvNumCode, Resources.FAAmortAcc, .InvDepAcc))
          ElseIf (Not String.IsNullOrWhiteSpace(.DepAcc) AndAlso Not .DepAccLeaf) Then
            RaiseEvent IntegrityError(Resources.CheckFAInvNumIntegrity, String.Format(Resources.IncorrectAccInFA, .InvNumCode, Resources.FAAmortAcc, .InvDepAcc))
          End If
          If "ERR".Equals(.ExpAcc) Then
            RaiseEvent IntegrityError(Resources.CheckFAInvNumIntegrity, String.Format(Resources.FAAccNotExist, .InvNumCode, Resources.ExpAcc, .InvExpAcc))
          ElseIf (Not String.IsNullOrWhiteSpace(.ExpAcc) AndAlso Not .ExpAccLeaf) Then
            RaiseEvent IntegrityError(Resources.CheckFAInvNumIntegrity, String.Format(Resources.IncorrectAccInFA, .InvNumCode, Resources.ExpAcc, .InvExpAcc))
          End If
        End With
      Next
    End Sub
    ''' <summary>
    ''' In asset types, a missing account is signalled by a null leaf flag rather than by "ERR". A
    ''' blank stored account skips both tests. IncorrectAccInFAType carries no account label, so a
    ''' non-leaf first-cost account and a non-leaf amortisation account differ in the message only
    ''' by their code.
    ''' </summary>
    Private Sub RunFATypesIntegrity()
      RaiseEvent IntegrityCheckStart(Resources.CheckFATypesIntegrity)
      Dim ListOfFaTypesItems As List(Of DBCheckIntegrity.ListOfFaTypesIntegrity) = DBCheckIntegrity.getFATypesIntegrity
      For Each Item As DBCheckIntegrity.ListOfFaTypesIntegrity In ListOfFaTypesItems
        With Item
          If Not String.IsNullOrWhiteSpace(.BalAcc) Then
            ' BalLeafIsNull means the account is not in the chart. Otherwise it must be a leaf,
            ' and the same applies to DepAcc.
            If .BalLeafIsNull Then
              ' The not-exist message names which account, first-cost here and amortisation below.
              ' This lets the two account kinds be told apart when the account is missing.
              RaiseEvent IntegrityError(Resources.CheckFATypesIntegrity, String.Format(Resources.FATypeAccNotExist, .Code, Resources.FAFirstCostAcc, .BalAcc))
            Else
              If Not .BalLeaf Then
                RaiseEvent IntegrityError(Resources.CheckFATypesIntegrity, String.Format(Resources.IncorrectAccInFAType, .Code, .BalAcc))
              End If
            End If
          End If
          If Not String.IsNullOrWhiteSpace(.DepAcc) Then
            If .DepLeafIsNull Then
              RaiseEvent IntegrityError(Resources.CheckFATypesIntegrity, String.Format(Resources.FATypeAccNotExist, .Code, Resources.FAAmortAcc, .DepAcc))
            Else
              If Not .DepLeaf Then
                RaiseEvent IntegrityError(Resources.CheckFATypesIntegrity, String.Format(Resources.IncorrectAccInFAType, .Code, .DepAcc))
              End If
            End If
          End If
        End With
      Next
    End Sub
    ''' <summary>
    ''' Departments have two expense accounts, ExpAcc and ExpAccQW. Both use the same two messages,
    ''' FADepAccNotExist and IncorrectAccInFADep, so only the account code shown tells them apart.
    ''' </summary>
    Private Sub RunFADepartmentsIntegrity()
      RaiseEvent IntegrityCheckStart(Resources.CheckFADepartIntegrity)
      Dim ListOfFADepartmentItems As List(Of DBCheckIntegrity.ListOfFADepartmentsIntegrity) = DBCheckIntegrity.getFADepartmentsIntegrity
      For Each Item As DBCheckIntegrity.ListOfFADepartmentsIntegrity In ListOfFADepartmentItems
        With Item
          If Not String.IsNullOrWhiteSpace(.ExpAcc) Then
            If .LeafIsNull Then
              RaiseEvent IntegrityError(Resources.CheckFADepartIntegrity, String.Format(Resources.FADepAccNotExist, .Code, .ExpAcc))
            Else
              If Not .Leaf Then
                RaiseEvent IntegrityError(Resources.CheckFADepartIntegrity, String.Format(Resources.IncorrectAccInFADep, .Code, .ExpAcc))
              End If
            End If
          End If
          ' The QW expense account follows the same exists-and-leaf rule as the expense account.
          If Not String.IsNullOrWhiteSpace(.ExpAccQW) Then
            If .LeafQWIsNull Then
              RaiseEvent IntegrityError(Resources.CheckFADepartIntegrity, String.Format(Resources.FADepAccNotExist, .Code, .ExpAccQW))
            Else
              If Not .LeafQW Then
                RaiseEvent IntegrityError(Resources.CheckFADepartIntegrity, String.Format(Resources.IncorrectAccInFADep, .Code, .ExpAccQW))
              End If
            End If
          End If
          ' An employee ID other than -1 with the caption "Null" raises the
          ' missing-responsible-person message.
          If (.EmplID <> -1) AndAlso ("Null".Equals(.Caption)) Then
            ' The employee ID is passed as text, so it appears in the message exactly as ToString
            ' renders the number.
            Raiseevent IntegrityError(Resources.CheckFADepartIntegrity, String.Format(Resources.FADepRespPersIsMissing, .Code, .EmplID.ToString))
          End If
        End With
      Next
    End Sub
    ''' <summary>
    ''' For each operation row the checks run in this order: the op code, the document link and its
    ''' date and order number, and then four party fields (out department, in department, out
    ''' responsible person, in responsible person). Every check runs even after an earlier one
    ''' fails, so one row can raise many messages.
    ''' </summary>
    Private Sub RunFAOpersIntegrity()
      RaiseEvent IntegrityCheckStart(Resources.CheckFAOperIntegrity)
      ' Check FA Opers
      Dim ListOfFAOperItems As List(Of DBCheckIntegrity.ListOfFAOperIntegrity) = DBCheckIntegrity.getFAOperIntegrityList()
      ' These dictionaries are recreated on each run. Each missing department code or employee ID
      ' is reported once, whether it appears on the in side or the out side.
      DictForPreventDoubleDepartCode = New Dictionary(Of String, String)
      DictForPreventDoubleRespPersID = New Dictionary(Of String, String)
      DictForPreventDoubleCalculation = New Dictionary(Of String, String)
      For Each Item As DBCheckIntegrity.ListOfFAOperIntegrity In ListOfFAOperItems
        With Item
          '  Check "Op"
          If Not .Op.Inlist({"PUR", "PIO", "AMT", "MOV", "TMP", "RIO", "REC", "RVL", "PRT", "STR", "OFF"}) Then
            RaiseEvent IntegrityError(Resources.CheckFAOperIntegrity, String.Format(Resources.FaOperOpCodeNonCorrect, .OperDate, .Op))
          End If
          '  Check document ISN
          If Not .DocDate.HasValue Then
            RaiseEvent IntegrityError(Resources.CheckFAOperIntegrity, String.Format(QuataVik.Core.Resources.DocumentISNNotExist, .ISN))
          Else
            ' The document date must equal the operation date, except for "PUR".
            If (.DocDate.Value <> .OperDate) AndAlso (.Op <> "PUR") Then
              RaiseEvent IntegrityError(Resources.CheckFAOperIntegrity, String.Format(Resources.DifferentDocAndOperDates, .ISN, .DocDate, .OperDate))
            End If
            '  Check document order num
            If (.DocOrderNum <> .OperOrderNum) Then
              RaiseEvent IntegrityError(Resources.CheckFAOperIntegrity, String.Format(Resources.DifferentDocAndOperOrderNums, .ISN, .DocOrderNum, .OperOrderNum))
            End If
          End If
          ' The out department must be empty exactly when the operation is "PUR" or "STR" or the
          ' document is an amortisation document. In every other case it must be given and must
          ' resolve.
          If String.IsNullOrWhiteSpace(.OperDepartOut) Then
            ' Example: a "MOV" operation with a blank out department raises
            ' FaOperDepOutMustBeNonEmpty. A "PUR" operation with a blank out department passes. A
            ' "PUR" operation with an out department filled in raises FaOperDepOutMustBeEmpty.
            If ((.Op <> "PUR") AndAlso (.Op <> "STR") AndAlso (.DocType <> DocumentType.FAAMT_AmortisationDoc)) Then
              RaiseEvent IntegrityError(Resources.CheckFAOperIntegrity, String.Format(Resources.FaOperDepOutMustBeNonEmpty, .Op, .OpId))
            End If
          Else
            If ((.Op = "PUR") OrElse (.Op = "STR") OrElse (.DocType = DocumentType.FAAMT_AmortisationDoc)) Then
              RaiseEvent IntegrityError(Resources.CheckFAOperIntegrity, String.Format(Resources.FaOperDepOutMustBeEmpty, .Op, .OpId))
            Else
              '  Check department out
              If String.IsNullOrWhiteSpace(.DepartOut) AndAlso (Not DictForPreventDoubleDepartCode.ContainsKey(.OperDepartOut)) Then
                DictForPreventDoubleDepartCode.Add(.OperDepartOut, .Op)
                RaiseEvent IntegrityError(Resources.CheckFAOperIntegrity, String.Format(Resources.FaDepIsMissing, BOS.CS.GetDocumentDescription(.ISN, DocumentDescriptionMode.TypeDateNum), .OperDepartOut))
              End If
            End If
          End If
          ' The in department follows the same rule as the out department, with "OFF" in place of
          ' "PUR".
          If String.IsNullOrWhiteSpace(.OperDepartIn) Then
            If ((.Op <> "OFF") AndAlso (.Op <> "STR") AndAlso (.DocType <> DocumentType.FAAMT_AmortisationDoc)) Then
              RaiseEvent IntegrityError(Resources.CheckFAOperIntegrity, String.Format(Resources.FaOperDepInMustBeNonEmpty, .Op, .OpId))
            End If
          Else
            ' The in side exempts "OFF" where the out side exempts "PUR". "STR" operations and
            ' amortisation documents must have both sides empty.
            If ((.Op = "OFF") OrElse (.Op = "STR") OrElse (.DocType = DocumentType.FAAMT_AmortisationDoc)) Then
              RaiseEvent IntegrityError(Resources.CheckFAOperIntegrity, String.Format(Resources.FaOperDepInMustBeEmpty, .Op, .OpId))
            Else
              '  Check department in
              If String.IsNullOrWhiteSpace(.DepartIn) AndAlso (Not DictForPreventDoubleDepartCode.ContainsKey(.OperDepartIn)) Then
                DictForPreventDoubleDepartCode.Add(.OperDepartIn, .Op)
                RaiseEvent IntegrityError(Resources.CheckFAOperIntegrity, String.Format(Resources.FaDepIsMissing, BOS.CS.GetDocumentDescription(.ISN, DocumentDescriptionMode.TypeDateNum), .OperDepartIn))
              End If
            End If
          End If

          'Change responsible person
          If (.OperEmplIdRespOut = -1) Then
            If ((.Op <> "PUR") AndAlso (.Op <> "STR") AndAlso (.DocType <> DocumentType.FAAMT_AmortisationDoc)) Then
              RaiseEvent IntegrityError(Resources.CheckFAOperIntegrity, String.Format(Resources.FaOperRespPersOutMustBeNonEmpty, .Op, .OpId))
            End If
          Else
            If ((.Op = "PUR") OrElse (.Op = "STR") OrElse (.DocType = DocumentType.FAAMT_AmortisationDoc)) Then
              RaiseEvent IntegrityError(Resources.CheckFAOperIntegrity, String.Format(Resources.FaOperRespPersOutMustBeEmpty, .Op, .OpId))
            ElseIf (.EmplIdRespOut = -1) AndAlso (Not DictForPreventDoubleRespPersID.ContainsKey(.OperEmplIdRespOut.ToString)) Then
              DictForPreventDoubleRespPersID.Add(.OperEmplIdRespOut.ToString, .Op)
              RaiseEvent IntegrityError(Resources.CheckFAOperIntegrity, String.Format(Resources.FaRespPersIsMissing, BOS.CS.GetDocumentDescription(.ISN, DocumentDescriptionMode.TypeDateNum), .OperEmplIdRespOut.ToString))
            End If
          End If
          'Answerable party
          If (.OperEmplIdRespIn = -1) Then
            If ((.Op <> "OFF") AndAlso (.Op <> "STR") AndAlso (.DocType <> DocumentType.FAAMT_AmortisationDoc)) Then
              RaiseEvent IntegrityError(Resources.CheckFAOperIntegrity, String.Format(Resources.FaOperRespPersInMustBeNonEmpty, .Op, .OpId))
            End If
          Else
            If ((.Op = "OFF") OrElse (.Op = "STR") OrElse (.DocType = DocumentType.FAAMT_AmortisationDoc)) Then
              RaiseEvent IntegrityError(Resources.CheckFAOperIntegrity, String.Format(Resources.FaOperRespPersInMustBeEmpty, .Op, .OpId))
            ElseIf (.EmplIdRespIn = -1) AndAlso (Not DictForPreventDoubleRespPersID.ContainsKey(.OperEmplIdRespIn.ToString)) Then
              DictForPreventDoubleRespPersID.Add(.OperEmplIdRespIn.ToString, .Op)
              RaiseEvent IntegrityError(Resources.CheckFAOperIntegrity, String.Format(Resources.FaRespPersIsMissing, BOS.CS.GetDocumentDescription(.ISN, DocumentDescriptionMode.TypeDateNum), .OperEmplIdRespIn.ToString))
            End If
          End If
        End With
      Next
    End Sub
    ''' <summary>
    ''' Zero is allowed for these values. Only negative remainders or useful lives are reported.
    ''' </summary>
    Private Sub RunFASumsIntegrity()
      RaiseEvent IntegrityCheckStart(Resources.CheckFAOperIntegrity)
      'Check FASums
      Dim ListOfFASumsItem As List(Of DBCheckIntegrity.ListOfFASumsIntegrity) = DBCheckIntegrity.getFASumsIntegrityList
      For Each Item As DBCheckIntegrity.ListOfFASumsIntegrity In ListOfFASumsItem
        With Item
          ' Each of the four values is tested on its own. Example: an asset with FinRem of -5 and
          ' TaxUsefulLife of -1 raises two messages. Values of 0 raise none.
          If (.FinRem < 0D) Then
            RaiseEvent IntegrityError(Resources.CheckFAOperIntegrity, String.Format(Resources.FaOperFinPartIsNegat, .InvNumCode))
          End If
          If (.FinUsefulLife < 0) Then
            RaiseEvent IntegrityError(Resources.CheckFAOperIntegrity, String.Format(Resources.FaOperFinUslifeMustBePos, .InvNumCode))
          End If
          If (.TaxRem < 0D) Then
            RaiseEvent IntegrityError(Resources.CheckFAOperIntegrity, String.Format(Resources.FaOperTaxPartIsNegat, .InvNumCode))
          End If
          If (.TaxUsefulLife < 0) Then
            RaiseEvent IntegrityError(Resources.CheckFAOperIntegrity, String.Format(Resources.FaOperTaxUslifeMustBePos, .InvNumCode))
          End If
        End With
      Next
    End Sub
    ''' <summary>
    ''' The dates stored on the remainder row must equal those recorded in the move, amortisation
    ''' and calculation lists. State, department and accounts use "ERR" when they were not found.
    ''' </summary>
    Private Sub RunFARestIntegrity()
      RaiseEvent IntegrityCheckStart(Resources.CheckFARestIntegrity)
      'Check FARestList
      Dim ListOfFARest As List(Of DBCheckIntegrity.ListOfFARestIntegrity) = DBCheckIntegrity.getFARestIntegrity
      For Each Item As DBCheckIntegrity.ListOfFARestIntegrity In ListOfFARest
        With Item
          ' The move-list and amortisation-list date mismatches share FARestDateInvalid. The field
          ' and list names are passed as literal text, so the message names them directly.
          If (.RestMoveLastDate <> .MoveLastDate) Then
            RaiseEvent IntegrityError(Resources.CheckFARestIntegrity, String.Format(Resources.FARestDateInvalid, .InvNumCode, "fMOVELASTDATE", "FAMOVELIST"))
          End If
          ' "ERR" in State or Depart marks a value that did not resolve. For the department, the
          ' message shows the stored RestDepart code.
          If ("ERR".Equals(.State)) Then
            RaiseEvent IntegrityError(Resources.CheckFARestIntegrity, String.Format(Resources.FAInvNonCorrectState, .InvNumCode))
          End If
          If ("ERR".Equals(.Depart)) Then
            RaiseEvent IntegrityError(Resources.CheckFARestIntegrity, String.Format(Resources.FARestDepIsMissing, .InvNumCode, .RestDepart))
          End If
          ' An EmplId of -2 raises the incorrect-supplier message with the stored
          ' responsible-employee ID.
          If (.EmplId = -2) Then
            ' The test reads the resolved EmplId, but the message shows the stored EmplIdResp, so
            ' the user sees the ID as it was entered.
            RaiseEvent IntegrityError(Resources.CheckFARestIntegrity, String.Format(Resources.IncorrectSupplierIdInFA, .InvNumCode, .EmplIdResp))
          End If
          If "ERR".Equals(.BalAcc) Then
            RaiseEvent IntegrityError(Resources.CheckFARestIntegrity, String.Format(Resources.FAAccNotExist, .InvNumCode, Resources.FAFirstCostAcc, .RestBalAcc))
          ElseIf (Not String.IsNullOrWhiteSpace(.RestBalAcc) AndAlso Not .BalAccLeaf) Then
            RaiseEvent IntegrityError(Resources.CheckFARestIntegrity, String.Format(Resources.IncorrectAccInFA, .InvNumCode, Resources.FAFirstCostAcc, .RestBalAcc))
          End If
          If "ERR".Equals(.DepAcc) Then
            RaiseEvent IntegrityError(Resources.CheckFARestIntegrity, String.Format(Resources.FAAccNotExist, .InvNumCode, Resources.FAAmortAcc, .RestDepAcc))
          ElseIf (Not String.IsNullOrWhiteSpace(.RestDepAcc) AndAlso Not .DepAccLeaf) Then
            RaiseEvent IntegrityError(Resources.CheckFARestIntegrity, String.Format(Resources.IncorrectAccInFA, .InvNumCode, Resources.FAAmortAcc, .RestDepAcc))
          End If
          If "ERR".Equals(.ExpAcc) Then
            RaiseEvent IntegrityError(Resources.CheckFARestIntegrity, String.Format(Resources.FAAccNotExist, .InvNumCode, Resources.ExpAcc, .RestExpAcc))
          ElseIf (Not String.IsNullOrWhiteSpace(.RestExpAcc) AndAlso Not .ExpAccLeaf) Then
            RaiseEvent IntegrityError(Resources.CheckFARestIntegrity, String.Format(Resources.IncorrectAccInFA, .InvNumCode, Resources.ExpAcc, .RestExpAcc))
          End If
          ' The financial and tax calculation dates have their own messages, with no field or list
          ' names passed in.
          If (.RestFinCalcLastDate <> .FinCalcLastDate) Then
            RaiseEvent IntegrityError(Resources.CheckFARestIntegrity, String.Format(Resources.FARestFinCalcLastDateInvalid, .InvNumCode))
          End If
          If (.RestTaxCalcLastDate <> .TaxCalcLastDate) Then
            RaiseEvent IntegrityError(Resources.CheckFARestIntegrity, String.Format(Resources.FARestTaxCalcLastDateInvalid, .InvNumCode))
          End If
          If (.RestAmtLastDate <> .AmtLastDate) Then
            RaiseEvent IntegrityError(Resources.CheckFARestIntegrity, String.Format(Resources.FARestDateInvalid, .InvNumCode, "fAMTLASTDATE", "FAAMTLIST"))
          End If
        End With
      Next
    End Sub
    ''' <summary>
    ''' For each move-list row, up to three accounts are checked. A blank account is skipped.
    ''' BalAccNotExist-style flags take priority over the leaf flags, so each account gives at most
    ''' one message. Every message carries the document description, the inventory code and the
    ''' account code.
    ''' </summary>
    Private Sub RunFAMoveListIntegrity()
      RaiseEvent IntegrityCheckStart(Resources.CheckFAOperIntegrity)
      Dim ListOfFAMoveListItems As List(Of DBCheckIntegrity.ListOfFAMoveListIntegrity) = DBCheckIntegrity.getFAMoveListIntegrityList
      Dim DocNum As String
      For Each Item As DBCheckIntegrity.ListOfFAMoveListIntegrity In ListOfFAMoveListItems
        With Item
          ' The document description is built for every row, so a document with many assets is
          ' looked up many times.
          DocNum = BOS.CS.GetDocumentDescription(.ISN, DocumentDescriptionMode.TypeDateNum)

          If Not String.IsNullOrWhiteSpace(.BalAcc) Then
            If (.BalAccNotExist) Then
              RaiseEvent IntegrityError(Resources.CheckFAOperIntegrity, String.Format(Resources.FAListBalAccNotExist, DocNum, .InvNumCode, .BalAcc))
            ElseIf (Not .BalAccIsLeaf) Then
              RaiseEvent IntegrityError(Resources.CheckFAOperIntegrity, String.Format(Resources.IncorrectBalAccInFAMoveList, DocNum, .InvNumCode, .BalAcc))
            End If
          End If

          If Not String.IsNullOrWhiteSpace(.DepAcc) Then
            If (.DepAccNotExist) Then
              Raiseevent IntegrityError(Resources.CheckFAOperIntegrity, String.Format(Resources.FAListDepAccNotExist, DocNum, .InvNumCode, .DepAcc))
            ElseIf (Not .DepAccIsLeaf) Then
              Raiseevent IntegrityError(Resources.CheckFAOperIntegrity, String.Format(Resources.IncorrectDepAccInFAMoveList, DocNum, .InvNumCode, .DepAcc))
            End If
          End If

          If Not String.IsNullOrWhiteSpace(.ExpAcc) Then
            If (.ExpAccNotExist) Then
              RaiseEvent IntegrityError(Resources.CheckFAOperIntegrity, String.Format(Resources.FAListExpAccNotExist, DocNum, .InvNumCode, .ExpAcc))
            ElseIf (Not .ExpAccIsLeaf) Then
              RaiseEvent IntegrityError(Resources.CheckFAOperIntegrity, String.Format(Resources.IncorrectExpAccInFAMoveList, DocNum, .InvNumCode, .ExpAcc))
            End If
          End If

        End With
      Next
    End Sub
    ''' <summary>
    ''' For amortisation-list rows, the responsible employee and the department are required, so a
    ''' blank value is reported. The expense account may be blank and is checked only when given.
    ''' </summary>
    Private Sub RunFAAMTListIntegrity()
      RaiseEvent IntegrityCheckStart(Resources.CheckFAOperIntegrity)
      Dim ListOfFAAMTListItems As List(Of DBCheckIntegrity.ListOfFAAMTListIntegrity) = DBCheckIntegrity.getFAAMTListIntegrityList
      Dim DocNum As String
      For Each Item As DBCheckIntegrity.ListOfFAAMTListIntegrity In ListOfFAAMTListItems
        With Item
          DocNum = BOS.CS.GetDocumentDescription(.ISN, DocumentDescriptionMode.TypeDateNum)
          ' -1 means no responsible employee was given, which is reported apart from an employee
          ' ID that does not exist.
          If (.EmployeeID = -1) Then
            Raiseevent IntegrityError(Resources.CheckFAOperIntegrity, String.Format(Resources.FAListRespPersonMustNotBeEmpty, DocNum))
          ElseIf (.EmployeeNotExist) Then
            Raiseevent IntegrityError(Resources.CheckFAOperIntegrity, String.Format(Resources.FaRespPersIsMissing, DocNum, .EmployeeID.ToString))
          End If
          ' Like the employee check above, this separates a department that was left empty from a
          ' department code that does not exist.
          If String.IsNullOrWhiteSpace(.DepartmentCode) Then
            Raiseevent IntegrityError(Resources.CheckFAOperIntegrity, String.Format(Resources.FAListDepartmentMustNotBeEmpty, DocNum))
          ElseIf (.DepartmentNotExist) Then
            Raiseevent IntegrityError(Resources.CheckFAOperIntegrity, String.Format(Resources.FaDepIsMissing, DocNum, .DepartmentCode))
          End If
          If Not String.IsNullOrWhiteSpace(.ExpAcc) Then
            If (.ExpAccNotExist) Then
              Raiseevent IntegrityError(Resources.CheckFAOperIntegrity, String.Format(Resources.FAListExpAccNotExist, DocNum, .InvNumCode, .ExpAcc))
            ElseIf (Not .ExpAccIsLeaf) Then
              ' A non-leaf expense account reuses the move-list message
              ' IncorrectExpAccInFAMoveList. Its wording is therefore shared between both lists.
              Raiseevent IntegrityError(Resources.CheckFAOperIntegrity, String.Format(Resources.IncorrectExpAccInFAMoveList, DocNum, .InvNumCode, .ExpAcc))
            End If
          End If
        End With
      Next
    End Sub

#End Region


  End Class
End Namespace
