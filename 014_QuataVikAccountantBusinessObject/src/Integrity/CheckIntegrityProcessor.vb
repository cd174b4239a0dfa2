' Runs the database-level and general-ledger integrity checks, and declares the two events through
' which every check of CheckIntegrityProcessor reports. IntegrityCheckStart fires at the start of
' each check with its header, then IntegrityError fires for each problem under that header.
' Problem rows mostly come from the DBCheckIntegrity helper built in the constructor, while cached
' directories from BOS serve as lookups. RunGeneralLedgerCheckIntegrity creates the shared
' repeat-suppression dictionaries that CheckAccountMustBeLeafLevel reads, and both the remainder
' and entry checks pass their rows through that method.
Imports QuataVik.Core

Namespace Integrity

  Partial Public Class CheckIntegrityProcessor

    ''' <summary>
    ''' Raised once per problem. Header equals the header of the IntegrityCheckStart raised by the
    ''' same check, so a listener can group the messages.
    ''' </summary>
    Public Event IntegrityError(ByVal Header As String, ByVal msg As String)
    ''' <summary>
    ''' Raised once when a check begins, before any IntegrityError of that check.
    ''' </summary>
    Public Event IntegrityCheckStart(ByVal Header As String)
    Private DBCheckIntegrity As QuataVik.Accountant.BusinessObjects.Integrity.DBCheckIntegrity
    ''' <summary>
    ''' Partner ids already reported by CheckAccountMustBeLeafLevel. The dictionary is created and
    ''' cleared by RunGeneralLedgerCheckIntegrity.
    ''' </summary>
    Private DictForPreventDoublePartnerID As Dictionary(Of Integer, String)
    ''' <summary>
    ''' Keys are the account code plus "!" and either a rule number from 1 to 8 or a currency code,
    ''' so each account is reported at most once per rule.
    ''' </summary>
    Private DictForPreventDoubleAccount As Dictionary(Of String, String)
    ''' <summary>
    ''' Analytic codes already reported as missing. The next field does the same for analytic 2.
    ''' </summary>
    Private DictForPreventDoubleAnalytic1 As Dictionary(Of String, String)
    Private DictForPreventDoubleAnalytic2 As Dictionary(Of String, String)
    Private DictForPreventDoubleDepartCode As Dictionary(Of String, String)
    Private DictForPreventDoubleRespPersID As Dictionary(Of String, String)
    Private DictForPreventDoubleCalculation As Dictionary(Of String, String)
    Private DictForPreventDoubleSalaryDocISN As Dictionary(Of Guid, Guid)

    Private BOS As BusinessObjectsServer

    ''' <summary>
    ''' DBCheckIntegrity is built from the same server object that the processor keeps for cache and
    ''' data access.
    ''' </summary>
    Public Sub New(ByVal BOS As BusinessObjectsServer)
      DBCheckIntegrity = New DBCheckIntegrity(BOS)
      Me.BOS = BOS
    End Sub

#Region "SQL_DBCC"

    ''' <summary>
    ''' Forwards each string returned by the database check as a separate error under the database
    ''' integrity header.
    ''' </summary>
    Public Sub SQL_DBCC()
      RaiseEvent IntegrityCheckStart(QuataVik.Core.Resources.CheckDBIntegrity)
      Dim ListOfProblems As List(Of String) = DBCheckIntegrity.GetDataBaseCheckIntegrityList
      For Each item As String In ListOfProblems
        RaiseEvent IntegrityError(QuataVik.Core.Resources.CheckDBIntegrity, item)
      Next
    End Sub

#End Region

#Region "GeneralLedger"

    ''' <summary>
    ''' Creates the dictionaries before the partner, chart and remainder checks, then clears them
    ''' before the entry checks. As a result, an account problem already reported for remainders is
    ''' reported again for entries. Creating them here is required because
    ''' CheckAccountMustBeLeafLevel adds to them without checking for Nothing.
    ''' </summary>
    Public Sub RunGeneralLedgerCheckIntegrity()

      DictForPreventDoubleAccount = New Dictionary(Of String, String)
      DictForPreventDoublePartnerID = New Dictionary(Of Integer, String)
      DictForPreventDoubleAnalytic1 = New Dictionary(Of String, String)
      DictForPreventDoubleAnalytic2 = New Dictionary(Of String, String)

      ' Loaded once and passed to both the partner check and the accounts-in-bank check.
      Dim mBanksKeyValuesDict = BOS.Cache.Banks.GetDictionary()

      RunPartnersCheckIntegrity(mBanksKeyValuesDict)

      RunChartOfAccCheckIntegrity()

      RunAccRestCheckIntegrity()

      DictForPreventDoubleAccount.Clear()
      DictForPreventDoublePartnerID.Clear()
      DictForPreventDoubleAnalytic1.Clear()
      DictForPreventDoubleAnalytic2.Clear()

      RunEntriesCheckIntegrity()

      RunDraftEntriesCheckIntegrity()

      RunDocumentsCheckIntegrity()

      RunServicesCheckIntegrity()

      RunAccInBankCheckIntegrity(mBanksKeyValuesDict)

      RunCashDesksCheckIntegrity()

    End Sub

    ''' <summary>
    ''' Works in two passes. First each partner bank account is indexed by "account!partner id",
    ''' with its bank checked under Armenian localization. Then each cached partner's type must be a
    ''' known partner group, and its default settlement account must be one of its own bank
    ''' accounts.
    ''' </summary>
    Public Sub RunPartnersCheckIntegrity(ByVal mBanksKeyValuesDict As Dictionary(Of String, String))
      RaiseEvent IntegrityCheckStart(QuataVik.Core.Resources.CheckPartnerIntegrity)
      Dim PartnerGroupDict = BOS.Cache.PartnerGroup.GetDictionary()

      Dim listOfPartnerAccountsInBank = BOS.Data().GetPartnerAccountsInBankDataProvider(-1).Execute(Nothing)

      Dim BankAcc As String
      Dim PartWithSettlAcc As New Dictionary(Of String, String)

      For Each itemRow In listOfPartnerAccountsInBank
        With itemRow
          ' The bank lookup runs only under Armenian localization, and its key is the settlement
          ' account passed through LeftAlign with CommonConstants.LenBank.
          If Not String.IsNullOrWhiteSpace(.SettlAccount) AndAlso SettingsHelper.Localization = Localizations.Armenia Then
            BankAcc = .SettlAccount.LeftAlign(CommonConstants.LenBank)
            If Not mBanksKeyValuesDict.ContainsKey(BankAcc) Then
              RaiseEvent IntegrityError(QuataVik.Core.Resources.CheckPartnerIntegrity, String.Format(Resources.BankNotExist, .PartCode.Trim, BankAcc))
            End If
          End If
          ' Added for every bank account, whatever the localization. Add throws if a partner lists
          ' the same settlement account twice.
          PartWithSettlAcc.Add(.SettlAccount & "!" & .PartID.ToString, .Caption)
        End With
      Next

      Dim listOfCachePartners = BOS.Cache.Partners().GetList("")
      For Each itemRow As Directories.PartnersCacheRow In listOfCachePartners
        With itemRow
          If Not String.IsNullOrWhiteSpace(.Type) AndAlso Not PartnerGroupDict.ContainsKey(.Type) Then
            RaiseEvent IntegrityError(QuataVik.Core.Resources.CheckPartnerIntegrity, String.Format(Resources.PartnerTypeNotExist, .PartCode.Trim, .Type.Trim))
          End If
          ' The key is built the same way as above, so a default account is found only if it is
          ' registered for this same partner id.
          If Not String.IsNullOrWhiteSpace(.DefaultSettlAcc) AndAlso Not PartWithSettlAcc.ContainsKey(.DefaultSettlAcc & "!" & .PartID.ToString) Then
            RaiseEvent IntegrityError(QuataVik.Core.Resources.CheckPartnerIntegrity, String.Format(Resources.PartSettlAccIntegrity, .PartCode.Trim, .DefaultSettlAcc.Trim))
          End If
        End With
      Next

    End Sub

    ''' <summary>
    ''' Only non-leaf accounts go into dictCOA. A ParentAcc that names a leaf account is therefore
    ''' reported as a missing parent, the same as one naming no account at all.
    ''' </summary>
    Private Sub RunChartOfAccCheckIntegrity()
      RaiseEvent IntegrityCheckStart(Resources.CheckChartOfAccIntegrity)

      Dim dictCOA As Dictionary(Of String, String)
      Dim listCOA = BOS.Cache.Accounts.GetList(Directories.ChartOfAccountsNodeType.All, Directories.ChartOfAccountsPartnerIdentType.All, "", "", False, True)

      dictCOA = New Dictionary(Of String, String)

      For Each accountsCacheRow In listCOA
        With accountsCacheRow
          If (Not .Leaf) Then
            dictCOA.Add(.Acc, .Type)
          End If
        End With
      Next

      ' Receives the parent type from TryGetValue, and is read only in the ElseIf branch where the
      ' lookup succeeded.
      Dim typeOfParentAccount As String = ""

      For Each accountsCacheRow In listCOA
        With accountsCacheRow
          If Not string.IsNullOrWhiteSpace(.ParentAcc) Then
            ' A child's type must equal its parent's type, unless the parent's type is "3".
            If Not dictCOA.TryGetValue(.ParentAcc, typeOfParentAccount) Then
              RaiseEvent IntegrityError(Resources.CheckChartOfAccIntegrity, String.Format(Resources.ParentAccNotExist, .Acc.Trim, .ParentAcc.Trim))
            ElseIf typeOfParentAccount <> .Type _
            AndAlso typeOfParentAccount <> "3" Then
              RaiseEvent IntegrityError(Resources.CheckChartOfAccIntegrity, String.Format(Resources.AccAndParentType, .Acc.Trim, .ParentAcc.Trim))
            End If
          End If

          If .Leaf Then
            If Not String.IsNullOrWhiteSpace(.CurrString) Then

              ' CurrString holds currency codes separated by "!", and each code must resolve
              ' through the currency cache. A Nothing result reports that code against the
              ' account.
              Dim listOfCurr = Split(.CurrString.Trim, "!")
              Dim Curr As Core.Directories.CurrencyRow

              For Each CurrCode As String In listOfCurr
                Curr = BOS.Cache.Currencies.GetCurrencyByCode(CurrCode, True)
                If Curr Is Nothing Then
                  RaiseEvent IntegrityError(Resources.CheckChartOfAccIntegrity, String.Format(Resources.CurrNotExist, .Acc.Trim, CurrCode.Trim))
                End If
              Next

            End If
          Else

            ' A non-leaf account may neither require a partner nor list currencies. Each of these
            ' raises its own message.
            If .Ident Then
              RaiseEvent IntegrityError(Resources.CheckChartOfAccIntegrity, String.Format(Resources.AccIsParentNoPart, .Acc.Trim))
            End If

            If Not String.IsNullOrWhiteSpace(.CurrString) Then
              RaiseEvent IntegrityError(Resources.CheckChartOfAccIntegrity, String.Format(Resources.AccIsParentNoCurr, .Acc.Trim))
            End If

          End If

          ' The trimmed path must contain the account's own code and no space. InStr returns 0
          ' when the code is absent, and a position above 0 when a space is present.
          If (InStr(1, .Path.Trim, .Acc, CompareMethod.Binary) = 0) OrElse (InStr(1, .Path.Trim, Space(1), CompareMethod.Binary) > 0) Then
            RaiseEvent IntegrityError(Resources.CheckChartOfAccIntegrity, String.Format(Resources.IncorrectAccPath, .Acc.Trim, .Path.Trim))
          End If

        End With
      Next

    End Sub

    ''' <summary>
    ''' Checks each remainder row three ways. First, account, partner and analytics go through
    ''' CheckAccountMustBeLeafLevel with remainder wording. Second, the stored remainder is compared
    ''' with initial remainder plus debit minus credit, in both currency and national currency.
    ''' Third, for accounts that exist in the chart, the sign of the remainder is checked against
    ''' AccType. SubSyn receives the trimmed partner code from CheckAccountMustBeLeafLevel for use
    ''' in the messages.
    ''' </summary>
    Private Sub RunAccRestCheckIntegrity()
      Dim SubSyn As String = ""
      Dim ErrString As String
      Dim PartCode As String = ""
      Dim LastOrDefaultDate As String = ""
      Dim RemCurr As Decimal
      Dim RemNCC As Decimal

      RaiseEvent IntegrityCheckStart(Resources.CheckAccRestIntegrity)

      Dim ListOfAccRest As List(Of DBCheckIntegrity.ListOfAccRestIntegrity) = DBCheckIntegrity.GetAccRestCheckIntegrityList()
      For Each Item As DBCheckIntegrity.ListOfAccRestIntegrity In ListOfAccRest
        With Item

          '  Checking whether syntetic account got to leaf account
          CheckAccountMustBeLeafLevel(Item, SubSyn, Resources.CheckAccRestIntegrity, False)

          ' Example: InitRemCurr 100, debit 50 and credit 30 give 120. A stored RemCurr of 110 is
          ' reported, and the message shows both 110 and 120.
          RemCurr = .InitRemCurr + .SummTurnOverDbCurr - .SummTurnOverCrCurr
          RemNCC = .InitRemNCC + .SummTurnOverDbNCC - .SummTurnOverCrNCC

          '  Checking of turnover in relation of last balance and balance
          If RemCurr <> .RemCurr OrElse RemNCC <> .RemNCC Then
            ErrString = String.Format(Resources.TurnOverWrong, .AccCode.Trim, .CurrCode.Trim)
            ' The qualifier lists partner, analytic 1 and analytic 2 when present, separated by
            ' commas. It is appended in parentheses only if it is non-empty.
            PartCode = If(.PartId = -1, "", QuataVik.Core.Resources.Partner + QuataVik.Core.Resources.ArmenianBut + SubSyn)

            If Not String.IsNullOrWhiteSpace(.Analytic1Code) Then
              If Not String.IsNullOrWhiteSpace(PartCode) Then
                PartCode = PartCode + ", "
              End If
              PartCode = PartCode + Resources.Analytic1 + QuataVik.Core.Resources.ArmenianBut + .Analytic1Code.Trim
            End If

            If Not String.IsNullOrWhiteSpace(.Analytic2Code) Then
              If Not String.IsNullOrWhiteSpace(PartCode) Then
                PartCode = PartCode + ", "
              End If
              PartCode = PartCode + Resources.Analytic2 + QuataVik.Core.Resources.ArmenianBut + .Analytic2Code.Trim
            End If

            If Not String.IsNullOrWhiteSpace(PartCode) Then
              ErrString = ErrString & " (" & PartCode & ")"
            End If

            ErrString = ErrString & vbNewLine & String.Format(Resources.TurnOverAcc, CurrencyFormat(.InitRemCurr, 16, 2), CurrencyFormat(.SummTurnOverDbCurr, 16, 2), CurrencyFormat(.SummTurnOverCrCurr, 16, 2), CurrencyFormat(.RemCurr, 16, 2), CurrencyFormat(RemCurr, 16, 2)) & Resources.RemWithCurr
            ErrString = ErrString & vbNewLine & String.Format(Resources.TurnOverAcc, CurrencyFormat(.InitRemNCC, 16, 2), CurrencyFormat(.SummTurnOverDbNCC, 16, 2), CurrencyFormat(.SummTurnOverCrNCC, 16, 2), CurrencyFormat(.RemNCC, 16, 2), CurrencyFormat(RemNCC, 16, 2)) & Resources.RemWithNC
            RaiseEvent IntegrityError(Resources.CheckAccRestIntegrity, ErrString)
          End If

          '  Checking of correspondance between balance and type of account
          If Not .AccCodeNotExistInCOA Then
            ' AccType "1" may not hold a negative remainder, and "2" may not hold a positive one,
            ' in either currency. Other types are not tested.
            If ((.RemCurr < 0 OrElse .RemNCC < 0) AndAlso .AccType = "1") _
            OrElse ((.RemCurr > 0 OrElse .RemNCC > 0) AndAlso .AccType = "2") Then

              PartCode = If(.PartId = -1, "", QuataVik.Core.Resources.Partner + QuataVik.Core.Resources.ArmenianBut + SubSyn)

              If Not String.IsNullOrWhiteSpace(.Analytic1Code) Then
                If Not String.IsNullOrWhiteSpace(PartCode) Then
                  PartCode = PartCode + ", "
                End If
                PartCode = PartCode + Resources.Analytic1 + QuataVik.Core.Resources.ArmenianBut + .Analytic1Code.Trim
              End If

              If Not String.IsNullOrWhiteSpace(.Analytic2Code) Then
                If Not String.IsNullOrWhiteSpace(PartCode) Then
                  PartCode = PartCode + ", "
                End If
                PartCode = PartCode + Resources.Analytic2 + QuataVik.Core.Resources.ArmenianBut + .Analytic2Code.Trim
              End If

              If Not String.IsNullOrWhiteSpace(.CurrCode) Then
                If Not String.IsNullOrWhiteSpace(PartCode) Then
                  PartCode = PartCode + ", "
                End If
                PartCode = PartCode + QuataVik.Core.Resources.CurrShort + QuataVik.Core.Resources.ArmenianBut + .CurrCode.Trim
              End If

              ErrString = .AccCode.Trim
              If Not String.IsNullOrWhiteSpace(.CurrCode) Then
                ErrString = ErrString & " (" & PartCode & ")"
              End If

              ' The date of the last entry for this account, partner, analytics and currency is
              ' shown in the message, formatted by FormatDDMMYY.
              LastOrDefaultDate = BOS.CS.GetLastEntriesDate(.AccCode, .PartID, .Analytic1Code, .Analytic2Code, .CurrCode, Guid.Empty, "").FormatDDMMYY

              RaiseEvent IntegrityError(Resources.CheckAccRestIntegrity, String.Format(If(.AccType = "1", Resources.ExistPasiveRemByDate, Resources.ExistActiveRemByDate), ErrString, LastOrDefaultDate))
            End If
          End If

        End With
      Next

    End Sub

    ''' <summary>
    ''' Each entry has two sides, and each side is copied into a ListOfAccRestIntegrity so
    ''' CheckAccountMustBeLeafLevel can test it with entry wording. The pair is then tested for
    ''' mixing on- and off-balance accounts, for two different currencies neither of which is
    ''' BOS.NCC, and for a missing document.
    ''' </summary>
    Private Sub RunEntriesCheckIntegrity()

      Dim SubSyn As String
      ' Local de-duplication keys have the form "A!B" and are ordered, so the pair A-B and the
      ' pair B-A are each reported once.
      Dim DictForPreventDoubleCorr As Dictionary(Of String, String)
      Dim DictForPreventDoubleCurr As Dictionary(Of String, String)
      Dim TempItem As DBCheckIntegrity.ListOfAccRestIntegrity

      RaiseEvent IntegrityCheckStart(QuataVik.Core.Resources.CheckEntriesIntegrity)

      SubSyn = ""

      DictForPreventDoubleCorr = New Dictionary(Of String, String)
      DictForPreventDoubleCurr = New Dictionary(Of String, String)

      Dim ListOfEntries As List(Of DBCheckIntegrity.ListOfEntriesIntegrity) = DBCheckIntegrity.GetEntriesCheckIntegrityList()
      For Each Item As DBCheckIntegrity.ListOfEntriesIntegrity In ListOfEntries
        With Item

          '  Filling structure and calling the procedure by which it will be checked 
          '  whether the entries correspond the leaf accounts

          TempItem = New DBCheckIntegrity.ListOfAccRestIntegrity()
          ' Copies the first side's account, partner, analytic and currency attributes, which are
          ' the fields CheckAccountMustBeLeafLevel reads. Balance fields keep their defaults.
          TempItem.AccCodeNotExistInCOA = .AccCodeNotExistInCOA
          TempItem.AccCode = .AccCode
          TempItem.PartID = .PartID
          TempItem.CurrCode = .CurrCode
          TempItem.AccLeaf = .AccLeaf
          TempItem.AccIdent = .AccIdent
          TempItem.AccType = .AccType
          TempItem.AccCurrString = .AccCurrString
          TempItem.PartIDNotExistInPartners = .PartIDNotExistInPartners
          TempItem.PartCode = .PartCode
          TempItem.AccAnalytic1 = .AccAnalytic1
          TempItem.AccAnalytic2 = .AccAnalytic2
          TempItem.Analytic1Code = .Analytic1Code
          TempItem.Analytic2Code = .Analytic2Code
          TempItem.Analytic1CodeNotExist = .Analytic1CodeNotExist
          TempItem.Analytic2CodeNotExist = .Analytic2CodeNotExist

          CheckAccountMustBeLeafLevel(TempItem, SubSyn, QuataVik.Core.Resources.CheckEntriesIntegrity, True)

          ' The same copy for the corresponding side, taken from the Cor fields of the entry.
          TempItem = New DBCheckIntegrity.ListOfAccRestIntegrity()
          TempItem.AccCodeNotExistInCOA = .AccCodeCorNotExistInCOA
          TempItem.AccCode = .AccCodeCor
          TempItem.PartID = .PartIDCor
          TempItem.CurrCode = .CurrCodeCor
          TempItem.AccLeaf = .AccLeafCor
          TempItem.AccIdent = .AccIdentCor
          TempItem.AccType = .AccTypeCor
          TempItem.AccCurrString = .AccCurrStringCor
          TempItem.PartIDNotExistInPartners = .PartIDCorNotExistInPartners
          TempItem.PartCode = .PartCodeCor
          TempItem.AccAnalytic1 = .AccAnalytic1Cor
          TempItem.AccAnalytic2 = .AccAnalytic2Cor
          TempItem.Analytic1Code = .Analytic1CodeCor
          TempItem.Analytic2Code = .Analytic2CodeCor
          TempItem.Analytic1CodeNotExist = .Analytic1CodeCorNotExist
          TempItem.Analytic2CodeNotExist = .Analytic2CodeCorNotExist

          CheckAccountMustBeLeafLevel(TempItem, SubSyn, QuataVik.Core.Resources.CheckEntriesIntegrity, True)

          ' Xor is True when exactly one of the two accounts is off-balance.
          If (.AccOffBalance Xor .AccOffBalanceCor) AndAlso Not DictForPreventDoubleCorr.ContainsKey(.AccCode.Trim & "!" & .AccCodeCor.Trim) Then
            DictForPreventDoubleCorr.Add(.AccCode.Trim & "!" & .AccCodeCor.Trim, .Base.ToString)
            RaiseEvent IntegrityError(QuataVik.Core.Resources.CheckEntriesIntegrity, Resources.SyntAccountsTypeBalanceInconsistency & " (" & .AccCode.Trim + " - " & .AccCodeCor.Trim & ")")
          End If

          ' Reported when both sides use currencies other than BOS.NCC and those currencies
          ' differ. An entry in NCC against any other currency passes.
          If (.CurrCode <> BOS.NCC) AndAlso (.CurrCodeCor <> BOS.NCC) AndAlso (.CurrCode <> .CurrCodeCor) AndAlso Not DictForPreventDoubleCurr.ContainsKey(.CurrCode.Trim & "!" & .CurrCodeCor.Trim) Then
            DictForPreventDoubleCurr.Add(.CurrCode.Trim & "!" & .CurrCodeCor.Trim, .Base.ToString)
            RaiseEvent IntegrityError(QuataVik.Core.Resources.CheckEntriesIntegrity, String.Format(Resources.BothCurrAreNotNCC, .CurrCode, .CurrCodeCor))
          End If

          ' A DocType of 0 is reported as an entry without a document. DbCr decides which account
          ' is named as debit and which as credit.
          If .DocType = 0 Then
            RaiseEvent IntegrityError(QuataVik.Core.Resources.CheckEntriesIntegrity, String.Format(Resources.EntrExitsDocumentNotEx, .Date.FormatDDMMYY, If(.DbCr, QuataVik.Core.Resources.Debit, QuataVik.Core.Resources.Credit), .AccCode.Trim, If(.DbCr, QuataVik.Core.Resources.Credit, QuataVik.Core.Resources.Debit), .AccCodeCor.Trim, .Base.ToString))
          End If

        End With
      Next

    End Sub

    ''' <summary>
    ''' Every draft entry returned is already a problem, and is reported with its two accounts and
    ''' base guid.
    ''' </summary>
    Private Sub RunDraftEntriesCheckIntegrity()

      RaiseEvent IntegrityCheckStart(Resources.CheckDraftEntriesIntegrity)

      Dim ListOfEntries As List(Of DBCheckIntegrity.ListOfEntriesIntegrity) = DBCheckIntegrity.GetDraftEntriesCheckIntegrityList()
      For Each Item As DBCheckIntegrity.ListOfEntriesIntegrity In ListOfEntries
        With Item
          RaiseEvent IntegrityError(Resources.CheckDraftEntriesIntegrity, String.Format(Resources.DraftEntrExitsDocumentNotEx, QuataVik.Core.Resources.Debit, .AccCode.Trim, QuataVik.Core.Resources.Credit, .AccCodeCor.Trim, .Base.ToString))
        End With
      Next

    End Sub

    ''' <summary>
    ''' Shared by the remainder and entry checks, with bCheckForEntry choosing entry or remainder
    ''' wording. It always sets sPartCode to the trimmed partner code for the caller. Partner and
    ''' analytic existence are tested first. After that, exactly one branch runs: account missing
    ''' from the chart, account not a leaf, or the leaf rules for partner, analytics and currency.
    ''' </summary>
    Private Sub CheckAccountMustBeLeafLevel(ByVal LeafSyntheticAccountItem As DBCheckIntegrity.ListOfAccRestIntegrity, ByRef sPartCode As String, ByVal Header As String, Optional ByVal bCheckForEntry As Boolean = True)

      With LeafSyntheticAccountItem

        sPartCode = .PartCode.Trim

        ' A PartId of -1 skips this test. Each missing partner id is reported once until
        ' RunGeneralLedgerCheckIntegrity clears the dictionaries.
        If (.PartId <> -1) AndAlso (.PartIDNotExistInPartners) AndAlso (Not DictForPreventDoublePartnerID.ContainsKey(.PartId)) Then
          DictForPreventDoublePartnerID.Add(.PartId, sPartCode)
          RaiseEvent IntegrityError(Header, String.Format(If(bCheckForEntry, Resources.AccEntryPartNotExist, Resources.AccRemPartNotExist), .AccCode.Trim, .PartId.ToString))
        End If

        If (.Analytic1CodeNotExist) AndAlso (Not DictForPreventDoubleAnalytic1.ContainsKey(.Analytic1Code)) Then
          DictForPreventDoubleAnalytic1.Add(.Analytic1Code, "")
          RaiseEvent IntegrityError(Header, String.Format(If(bCheckForEntry, Resources.AccEntryAnalytic1NotExist, Resources.AccRemAnalytic1NotExist), .AccCode.Trim, .Analytic1Code.ToString))
        End If

        If (.Analytic2CodeNotExist) AndAlso (Not DictForPreventDoubleAnalytic2.ContainsKey(.Analytic2Code)) Then
          DictForPreventDoubleAnalytic2.Add(.Analytic2Code, "")
          RaiseEvent IntegrityError(Header, String.Format(If(bCheckForEntry, Resources.AccEntryAnalytic2NotExist, Resources.AccRemAnalytic2NotExist), .AccCode.Trim, .Analytic2Code.ToString))
        End If

        ' The suffix after "!" identifies the rule, so one account can be reported once per rule.
        ' The suffixes are 1 for missing, 2 for not a leaf, 3 to 8 for the partner and analytic
        ' rules, and the currency code itself for the currency rule.
        If .AccCodeNotExistInCOA Then
          If Not DictForPreventDoubleAccount.ContainsKey(.AccCode.Trim & "!" & "1") Then
            DictForPreventDoubleAccount.Add(.AccCode.Trim & "!" & "1", .AccCode.Trim)
            RaiseEvent IntegrityError(Header, String.Format(Resources.AccNotExist, .AccCode.Trim))
          End If
        ElseIf Not .AccLeaf Then
          If Not DictForPreventDoubleAccount.ContainsKey(.AccCode.Trim & "!" & "2") Then
            DictForPreventDoubleAccount.Add(.AccCode.Trim & "!" & "2", .AccCode.Trim)
            RaiseEvent IntegrityError(Header, String.Format(If(bCheckForEntry, Resources.ParentAccHaveEntry, Resources.ParentAccHaveRem), .AccCode.Trim))
          End If
        Else
          ' The account's partner flag and the row's partner must agree: AccIdent requires a
          ' PartId other than -1, and no AccIdent forbids one.
          If .AccIdent AndAlso .PartId = -1 Then
            If Not DictForPreventDoubleAccount.ContainsKey(.AccCode.Trim & "!" & "3") Then
              DictForPreventDoubleAccount.Add(.AccCode.Trim & "!" & "3", .AccCode.Trim)
              RaiseEvent IntegrityError(Header, String.Format(If(bCheckForEntry, Resources.AccNoHaveEntryWithPart, Resources.AccNoHaveRemWithPart), .AccCode.Trim))
            End If
          ElseIf (Not .AccIdent AndAlso .PartId <> -1) AndAlso (Not DictForPreventDoubleAccount.ContainsKey(.AccCode.Trim & "!" & "4")) Then
            DictForPreventDoubleAccount.Add(.AccCode.Trim & "!" & "4", .AccCode.Trim)
            RaiseEvent IntegrityError(Header, String.Format(If(bCheckForEntry, Resources.AccHaveEntryWithPart, Resources.AccHaveRemWithPart), .AccCode.Trim, sPartCode))
          End If

          ' Analytic 1 follows the same agreement: it is required when AccAnalytic1 is set and
          ' forbidden otherwise. Analytic 2 below works the same way.
          If .AccAnalytic1 AndAlso String.IsNullOrWhiteSpace(.Analytic1Code) Then
            If Not DictForPreventDoubleAccount.ContainsKey(.AccCode.Trim & "!" & "5") Then
              DictForPreventDoubleAccount.Add(.AccCode.Trim & "!" & "5", .AccCode.Trim)
              RaiseEvent IntegrityError(Header, String.Format(If(bCheckForEntry, Resources.AccMustHaveEntryOnlyWithAnalytic1, Resources.AccMustHaveRemOnlyWithAnalytic1), .AccCode.Trim))
            End If
          ElseIf (Not .AccAnalytic1 AndAlso Not String.IsNullOrWhiteSpace(.Analytic1Code)) AndAlso (Not DictForPreventDoubleAccount.ContainsKey(.AccCode.Trim & "!" & "6")) Then
            DictForPreventDoubleAccount.Add(.AccCode.Trim & "!" & "6", .AccCode.Trim)
            RaiseEvent IntegrityError(Header, String.Format(If(bCheckForEntry, Resources.AccCannotHaveEntryWithAnalytic1, Resources.AccCannotHaveRemWithAnalytic1), .AccCode.Trim, .Analytic1Code.Trim))
          End If

          If .AccAnalytic2 AndAlso String.IsNullOrWhiteSpace(.Analytic2Code) Then
            If Not DictForPreventDoubleAccount.ContainsKey(.AccCode.Trim & "!" & "7") Then
              DictForPreventDoubleAccount.Add(.AccCode.Trim & "!" & "7", .AccCode.Trim)
              RaiseEvent IntegrityError(Header, String.Format(If(bCheckForEntry, Resources.AccMustHaveEntryOnlyWithAnalytic2, Resources.AccMustHaveRemOnlyWithAnalytic2), .AccCode.Trim))
            End If
          ElseIf (Not .AccAnalytic2 AndAlso Not String.IsNullOrWhiteSpace(.Analytic2Code)) AndAlso (Not DictForPreventDoubleAccount.ContainsKey(.AccCode.Trim & "!" & "8")) Then
            DictForPreventDoubleAccount.Add(.AccCode.Trim & "!" & "8", .AccCode.Trim)
            RaiseEvent IntegrityError(Header, String.Format(If(bCheckForEntry, Resources.AccCannotHaveEntryWithAnalytic2, Resources.AccCannotHaveRemWithAnalytic2), .AccCode.Trim, .Analytic2Code.Trim))
          End If

          ' The currency must appear in AccCurrString. InStr performs a binary substring search,
          ' so a match anywhere in that string counts.
          If InStr(1, .AccCurrString, .CurrCode, Microsoft.VisualBasic.CompareMethod.Binary) = 0 Then
            If Not DictForPreventDoubleAccount.ContainsKey(.AccCode.Trim & "!" & .CurrCode.Trim) Then
              DictForPreventDoubleAccount.Add(.AccCode.Trim & "!" & .CurrCode.Trim, .AccCode.Trim)
              RaiseEvent IntegrityError(Header, String.Format(If(bCheckForEntry, Resources.AccHaveEntryNotDefCurr, Resources.AccHaveRemWithNotDefCurr), .AccCode.Trim, .CurrCode.Trim))
            End If
          End If

        End If
      End With
    End Sub

#Region "Documents"
    ''' <summary>
    ''' Overhead-expense documents need a base document that loads. Saved documents whose type
    ''' cannot be stored without entries must have entries. Documents whose type cannot create
    ''' entries must have neither entries nor draft entries. Order numbers are then checked from a
    ''' second list.
    ''' </summary>
    Private Sub RunDocumentsCheckIntegrity()

      RaiseEvent IntegrityCheckStart(QuataVik.Core.Resources.CheCkDocsIntegrity)

      Dim ListOfDocs As List(Of DBCheckIntegrity.ListOfDocumentsIntegrity) = DBCheckIntegrity.GetDocumentsCheckIntegrityList
      For Each Item As DBCheckIntegrity.ListOfDocumentsIntegrity In ListOfDocs
        With Item
          If .DocType = DocumentType.MTOverheadExpDoc Then
            If Not .BaseISN.HasValue Then
              RaiseEvent IntegrityError(QuataVik.Core.Resources.CheCkDocsIntegrity, String.Format(Resources.MTOverheadExpBaseEmpty, .Date.FormatDDMMYY, .DocNum.Trim))
            Else
              ' OrElse short-circuits, so an empty guid is reported without any load attempt.
              ' Otherwise, LoadDocument returning Nothing reports the base as not existing.
              If .BaseISN.Value = Guid.Empty OrElse BOS.CS.LoadDocument(.BaseISN.Value, False) Is Nothing Then
                RaiseEvent IntegrityError(QuataVik.Core.Resources.CheCkDocsIntegrity, String.Format(Resources.MTOverheadExpBaseDocNotExist, .Date.FormatDDMMYY, .DocNum.Trim, .BaseISN.ToString))
              End If
            End If
          End If

          ' The two type tests are tried in order. A type that satisfies the first is never tested
          ' against the second.
          If BOS.CS.IsDocumentCannotStoreWithEmptyEntriesList(.DocType) Then
            If Not .EntriesBase.HasValue AndAlso .fDocState = DocumentState.Saved Then
              RaiseEvent IntegrityError(QuataVik.Core.Resources.CheCkDocsIntegrity, String.Format(Resources.DocumentEntriesNotExist, BOS.CS.ConfigureDocumentDescription(DocumentDescriptionMode.TypeDateNum, .DocTypeName, .DocNum, .Date, 0, 0)))
            End If
          ElseIf BOS.CS.IsDocumentCannotCreateAnyEntries(.DocType) Then
            If (.EntriesBase.HasValue OrElse .DraftEntriesBase.HasValue) Then
              RaiseEvent IntegrityError(QuataVik.Core.Resources.CheCkDocsIntegrity, String.Format(Resources.DocumentEntriesExist, BOS.CS.ConfigureDocumentDescription(DocumentDescriptionMode.TypeDateNum, .DocTypeName, .DocNum, .Date, 0, 0)))
            End If
          End If

        End With
      Next

      ' Each returned row is reported with its date and order number as an order number that is
      ' not unique.
      Dim ListOfOrderNumsIntegrity As List(Of DBCheckIntegrity.ListOfDocumentsOrderNumIntegrity) = DBCheckIntegrity.GetDocumentsOrderNumCheckIntegrityList()
      For Each Item As DBCheckIntegrity.ListOfDocumentsOrderNumIntegrity In ListOfOrderNumsIntegrity
        With Item
          RaiseEvent IntegrityError(QuataVik.Core.Resources.CheCkDocsIntegrity, String.Format(QuataVik.Core.Resources.DocsOrderNumberNotUnique, .Date.FormatDDMMYY, .OrderNum.ToString))
        End With
      Next

    End Sub

#End Region
#Region "Services"
    ''' <summary>
    ''' A non-blank account must exist in the chart and be a leaf, and a non-blank currency must
    ''' resolve through the currency cache. Blank fields are not tested.
    ''' </summary>
    Private Sub RunServicesCheckIntegrity()

      RaiseEvent IntegrityCheckStart(Resources.ChecSersisesIntegrity)

      Dim ListOfServices As List(Of DBCheckIntegrity.ListOfServicesIntegrity) = DBCheckIntegrity.GetServicesCheckIntegrityList
      For Each Item As DBCheckIntegrity.ListOfServicesIntegrity In ListOfServices
        With Item

          If Not String.IsNullOrWhiteSpace(.AccCode) Then
            If .AccCodeNotExistInCOA Then
              RaiseEvent IntegrityError(Resources.ChecSersisesIntegrity, String.Format(Resources.ServicesAccNotExist, .ServCode.Trim, .AccCode.Trim))
            ElseIf Not .AccLeaf Then
              RaiseEvent IntegrityError(Resources.ChecSersisesIntegrity, String.Format(Resources.IncorrectAccInService, .ServCode.Trim, .AccCode.Trim))
            End If
          End If

          If Not String.IsNullOrWhiteSpace(.CurrCode) Then
            Dim Curr = BOS.Cache.Currencies.GetCurrencyByCode(.CurrCode, True)
            If Curr Is Nothing Then
              RaiseEvent IntegrityError(Resources.ChecSersisesIntegrity, String.Format(Resources.ServiceCurrIntegrity, .ServCode.Trim, .CurrCode.Trim))
            End If
          End If

        End With
      Next

    End Sub
#End Region
#Region "AccountsInBank"
    ''' <summary>
    ''' Applies the same account and currency rules to settlement accounts. Under Armenian
    ''' localization, the bank key built from the settlement account must also be in the bank
    ''' dictionary loaded by RunGeneralLedgerCheckIntegrity.
    ''' </summary>
    Private Sub RunAccInBankCheckIntegrity(ByVal mBanksKeyValuesDict As Dictionary(Of String, String))
      Dim BankAcc As String
      RaiseEvent IntegrityCheckStart(QuataVik.Core.Resources.AccInBankIntegrity)

      Dim ListOfSettlAccounts As List(Of DBCheckIntegrity.ListOfAccInBankIntegrity) = DBCheckIntegrity.GetAccInBankCheckIntegrityList
      For Each Item As DBCheckIntegrity.ListOfAccInBankIntegrity In ListOfSettlAccounts
        With Item

          If SettingsHelper.Localization = Localizations.Armenia Then
            BankAcc = .SettlAcc.LeftAlign(CommonConstants.LenBank)
            If Not mBanksKeyValuesDict.ContainsKey(BankAcc) Then
              RaiseEvent IntegrityError(QuataVik.Core.Resources.AccInBankIntegrity, String.Format(Resources.AccInBankBankNotExist, .SettlAcc.Trim, BankAcc))
            End If
          End If

          If Not String.IsNullOrWhiteSpace(.AccCode) Then
            If .AccCodeNotExistInCOA Then
              RaiseEvent IntegrityError(QuataVik.Core.Resources.AccInBankIntegrity, String.Format(Resources.ValidSettlAccAccount, .SettlAcc.Trim, .AccCode.Trim))
            ElseIf Not .AccLeaf Then
              RaiseEvent IntegrityError(QuataVik.Core.Resources.AccInBankIntegrity, String.Format(Resources.IncorrectAccInSettlAcc, .SettlAcc.Trim, .AccCode.Trim))
            End If
          End If

          If Not String.IsNullOrWhiteSpace(.CurrCode) Then
            Dim Curr = BOS.Cache.Currencies.GetCurrencyByCode(.CurrCode, True)
            If Curr Is Nothing Then
              RaiseEvent IntegrityError(QuataVik.Core.Resources.AccInBankIntegrity, String.Format(Resources.SettlAccCurrIntegrity, .SettlAcc.Trim, .CurrCode.Trim))
            End If
          End If

        End With
      Next

    End Sub
#End Region
#Region "CashDesks"
    ''' <summary>
    ''' Applies the same account and currency rules to cash desks, with their own header and
    ''' messages.
    ''' </summary>
    Private Sub RunCashDesksCheckIntegrity()
      RaiseEvent IntegrityCheckStart(QuataVik.Core.Resources.CashesIntegrity)

      Dim ListOfCashes As List(Of DBCheckIntegrity.ListOfCashesIntegrity) = DBCheckIntegrity.GetCashesCheckIntegrityList
      For Each Item As DBCheckIntegrity.ListOfCashesIntegrity In ListOfCashes
        With Item

          If Not String.IsNullOrWhiteSpace(.AccCode) Then
            If .AccCodeNotExistInCOA Then
              RaiseEvent IntegrityError(QuataVik.Core.Resources.CashesIntegrity, String.Format(Resources.ValidCashesAccount, .CashCode.Trim, .AccCode.Trim))
            ElseIf Not .AccLeaf Then
              RaiseEvent IntegrityError(QuataVik.Core.Resources.CashesIntegrity, String.Format(Resources.IncorrectAccInCashes, .CashCode.Trim, .AccCode.Trim))
            End If
          End If

          If Not String.IsNullOrWhiteSpace(.CurrCode) Then
            Dim Curr = BOS.Cache.Currencies.GetCurrencyByCode(.CurrCode, True)
            If Curr Is Nothing Then
              RaiseEvent IntegrityError(QuataVik.Core.Resources.CashesIntegrity, String.Format(Resources.CashesCurrIntegrity, .CashCode.Trim, .CurrCode.Trim))
            End If
          End If

        End With
      Next

    End Sub
#End Region

#End Region

  End Class
End Namespace
