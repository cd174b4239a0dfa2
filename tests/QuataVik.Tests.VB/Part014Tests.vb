Imports System.Globalization
Imports System.IO
Imports System.Xml
Imports QuataVik.Accountant.BusinessObjects
Imports Xunit

Public Class Part014Tests

    Public Sub New()
        ' The statement parsers read amounts in the current culture; the samples use a point.
        Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
    End Sub

    ' Writes the sample to a file and loads it as the client's import does.
    Private Shared Function LoadStatement(xml As String) As XmlDocument
        Dim fileName = Path.Combine(Path.GetTempPath(), "Part014-" & Guid.NewGuid().ToString() & ".xml")
        Try
            File.WriteAllText(fileName, xml)
            Dim doc As New XmlDocument()
            doc.Load(fileName)
            Return doc
        Finally
            File.Delete(fileName)
        End Try
    End Function

    Private Const TBCSample As String =
        "<?xml version=""1.0"" encoding=""utf-8""?>" &
        "<gemini:AccountStatement xmlns:gemini=""urn:gemini"">" &
        "  <gemini:Header>" &
        "    <gemini:AccountNo>GE29TB7777777777777777</gemini:AccountNo>" &
        "    <gemini:AccountNameEnglish>Quata LLC</gemini:AccountNameEnglish>" &
        "    <gemini:Currency>GEL</gemini:Currency>" &
        "    <gemini:FilterDateFrom>01/03/2024</gemini:FilterDateFrom>" &
        "    <gemini:FilterDateTo>31/03/2024</gemini:FilterDateTo>" &
        "    <gemini:StartingBalance>1000.00</gemini:StartingBalance>" &
        "    <gemini:ClosingBalance>1150.50</gemini:ClosingBalance>" &
        "  </gemini:Header>" &
        "  <gemini:Record>" &
        "    <gemini:Date>05/03/2024</gemini:Date>" &
        "    <gemini:Description>Payment for goods</gemini:Description>" &
        "    <gemini:PaidIn>250.50</gemini:PaidIn>" &
        "    <gemini:DocumentDate>04/03/2024</gemini:DocumentDate>" &
        "    <gemini:DocumentNumber>17</gemini:DocumentNumber>" &
        "    <gemini:PartnerAccountNumber>GE11BG0000000101010101</gemini:PartnerAccountNumber>" &
        "    <gemini:PartnerName>Buyer LLC</gemini:PartnerName>" &
        "    <gemini:PartnerTaxCode>204567890</gemini:PartnerTaxCode>" &
        "    <gemini:PartnerBankCode>BAGAGE22</gemini:PartnerBankCode>" &
        "    <gemini:OperationCode>GII</gemini:OperationCode>" &
        "  </gemini:Record>" &
        "  <gemini:Record>" &
        "    <gemini:Date>20/03/2024</gemini:Date>" &
        "    <gemini:Description>Rent</gemini:Description>" &
        "    <gemini:PaidOut>100</gemini:PaidOut>" &
        "    <gemini:Balance>1150.50</gemini:Balance>" &
        "  </gemini:Record>" &
        "</gemini:AccountStatement>"

    ' TBC: the header's account, currency, period and balances, and one transaction per record.
    <Fact>
    Public Sub TBC_StatementFile_ParsesHeaderAndBothRecords()
        Dim st = GE.TBC.AccountStatement.Parse(LoadStatement(TBCSample))

        Assert.Equal("GE29TB7777777777777777", st.Account)
        Assert.Equal("GEL", st.Currency)
        Assert.Equal(#3/1/2024#, st.FilterDateFrom)
        Assert.Equal(#3/31/2024#, st.FilterDateTo)
        Assert.Equal(1000D, st.StartingBalance)
        Assert.Equal(1150.5D, st.ClosingBalance)
        Assert.Equal(2, st.Rows.Count)

        Dim r1 = st.Rows(0)
        Assert.Equal(#3/5/2024#, r1.Date)
        Assert.Equal(250.5D, r1.PaidIn)
        Assert.Equal(0D, r1.PaidOut)
        Assert.Equal(#3/4/2024#, r1.DocumentDate)
        Assert.Equal("17", r1.DocumentNumber)
        Assert.Equal("GE11BG0000000101010101", r1.PartnerAccountNumber)
        Assert.Equal("Buyer LLC", r1.PartnerName)
        Assert.Equal("204567890", r1.PartnerTaxCode)
        Assert.Equal("BAGAGE22", r1.PartnerBankCode)
        Assert.Equal("GII", r1.OperationCode)

        Dim r2 = st.Rows(1)
        Assert.Equal("Rent", r2.Description)
        Assert.Equal(100D, r2.PaidOut)
        Assert.Equal(1150.5D, r2.Balance)
        ' A record without a document date keeps the empty date.
        Assert.Equal(Date.MinValue, r2.DocumentDate)
    End Sub

    ' Bank of Georgia: rows are gathered from every DETAILS block; IBANs keep their first 22
    ' characters, so the currency suffix is cut off.
    <Fact>
    Public Sub BankOfGeorgia_StatementFile_ParsesHeaderAndRowsOfEveryDetailsBlock()
        Dim xml =
            "<?xml version=""1.0"" encoding=""utf-8""?>" &
            "<entries>" &
            "  <statement>" &
            "    <Lang>EN</Lang><AcctKey>778</AcctKey><ClientKey>55</ClientKey>" &
            "    <AcctNo>GE12BG0000000123456789GEL</AcctNo><Ccy>GEL</Ccy>" &
            "    <StartDate>01.03.2024</StartDate><EndDate>31.03.2024</EndDate>" &
            "  </statement>" &
            "  <DETAILS>" &
            "    <DETAIL>" &
            "      <EntryPDate>05.03.2024</EntryPDate><DocComment>Goods</DocComment><EntryComment>Invoice 5</EntryComment>" &
            "      <EntryCrAmt>250.50</EntryCrAmt><DocProdGroup>PLN</DocProdGroup><DocNo>17</DocNo>" &
            "      <DocActualDate>04.03.2024</DocActualDate>" &
            "      <DocSenderName>Buyer LLC</DocSenderName><DocSenderInn>204567890</DocSenderInn>" &
            "      <DocSenderAcctNo>GE29TB7777777777777777USD</DocSenderAcctNo><DocSenderBic>TBCBGE22</DocSenderBic>" &
            "    </DETAIL>" &
            "  </DETAILS>" &
            "  <DETAILS>" &
            "    <DETAIL>" &
            "      <EntryPDate>20.03.2024</EntryPDate><DocComment>Rent</DocComment><EntryDbAmt>100</EntryDbAmt>" &
            "      <DocBenefName>Landlord</DocBenefName><DocBenefAcctNo>GE11BG0000000101010101GEL</DocBenefAcctNo>" &
            "      <DocBenefInn>01008037</DocBenefInn><DocBenefBic>BAGAGE22</DocBenefBic>" &
            "    </DETAIL>" &
            "  </DETAILS>" &
            "</entries>"

        Dim st = GE.BankOfGeorgia.AccountStatement.Parse(LoadStatement(xml))

        Assert.Equal("GE12BG0000000123456789", st.SettlementAccount)
        Assert.Equal("GEL", st.Currency)
        Assert.Equal(#3/1/2024#, st.FilterDateFrom)
        Assert.Equal(#3/31/2024#, st.FilterDateTo)
        Assert.Equal(2, st.Rows.Count)

        Dim r1 = st.Rows(0)
        Assert.Equal(#3/5/2024#, r1.EntryDate)
        Assert.Equal("Goods", r1.Description)
        Assert.Equal("Invoice 5", r1.AdditionalInformation)
        Assert.Equal(250.5D, r1.PaidOut)
        Assert.Equal(0D, r1.PaidIn)
        Assert.Equal(#3/4/2024#, r1.DocumentDate.Value)
        Assert.Equal("GE29TB7777777777777777", r1.SenderAccount)
        Assert.Equal("204567890", r1.SenderTaxCode)

        Dim r2 = st.Rows(1)
        Assert.Equal(100D, r2.PaidIn)
        Assert.Equal("GE11BG0000000101010101", r2.ReceiverAccount)
        Assert.Equal("Landlord", r2.ReceiverName)
        ' No DocActualDate: Import falls back to the entry date.
        Assert.Null(r2.DocumentDate)
    End Sub

    ' ProCredit: the header is PMT's first child, each PMTINFO a payment; DEBIT and CREDIT split
    ' into a 22-character account and the 3-letter currency at their end.
    <Fact>
    Public Sub ProCredit_StatementFile_ParsesHeaderAndPayments()
        Dim xml =
            "<?xml version=""1.0"" encoding=""utf-8""?>" &
            "<PMTTRN>" &
            "  <FILEINFO>ProCredit</FILEINFO>" &
            "  <PMT>" &
            "    <SHORTINFO>" &
            "      <ACCOUNT>GE55PC0000000222222222GEL</ACCOUNT><CCY>GEL</CCY>" &
            "      <START_DATE>01/03/2024</START_DATE><END_DATE>31/03/2024</END_DATE>" &
            "    </SHORTINFO>" &
            "    <PMTINFO>" &
            "      <ID> 9001 </ID><DOC_DATE>05/03/2024</DOC_DATE><CCY>GEL</CCY><AMOUNT>250.50</AMOUNT>" &
            "      <DESCRIP>Goods</DESCRIP><DOC_NUM>17</DOC_NUM><DOC_DATE_IN_DOC>04/03/2024</DOC_DATE_IN_DOC><OP_CODE>01</OP_CODE>" &
            "      <DEBIT>GE29TB7777777777777777GEL</DEBIT><CREDIT>GE55PC0000000222222222GEL</CREDIT>" &
            "      <SENDER_ACC>GE29TB7777777777777777GEL</SENDER_ACC><SENDER_ACC_NAME>Buyer LLC</SENDER_ACC_NAME>" &
            "      <SENDER_BANK_CODE>TBCBGE22</SENDER_BANK_CODE><SENDER_TAX_CODE>204567890</SENDER_TAX_CODE>" &
            "    </PMTINFO>" &
            "    <PMTINFO>" &
            "      <ID>9002</ID><DOC_DATE>20/03/2024</DOC_DATE><CCY>GEL</CCY><AMOUNT>-100</AMOUNT><DESCRIP>Rent</DESCRIP>" &
            "      <DEBIT>GE55PC0000000222222222GEL</DEBIT><CREDIT>GE11BG0000000101010101USD</CREDIT>" &
            "      <RECEIVER_ACC>GE11BG0000000101010101</RECEIVER_ACC><RECEIVER_ACC_NAME>Landlord</RECEIVER_ACC_NAME>" &
            "    </PMTINFO>" &
            "  </PMT>" &
            "</PMTTRN>"

        Dim st = GE.ProCredit.AccountStatement.Parse(LoadStatement(xml))

        Assert.Equal("GE55PC0000000222222222", st.Account)
        Assert.Equal("GEL", st.Currency)
        Assert.Equal(#3/1/2024#, st.StartDate)
        Assert.Equal(#3/31/2024#, st.EndDate)
        Assert.Equal(2, st.Rows.Count)

        Dim r1 = st.Rows(0)
        Assert.Equal(" 9001 ", r1.ID)
        Assert.Equal(#3/5/2024#, r1.DocDate)
        Assert.Equal(#3/4/2024#, r1.DocDateInDoc)
        Assert.Equal(250.5D, r1.Amount)
        Assert.Equal("GE55PC0000000222222222", r1.Credit)
        Assert.Equal("GEL", r1.CreditCurrency)
        Assert.Equal("GE29TB7777777777777777", r1.SenderAccount)
        Assert.Equal("Buyer LLC", r1.SenderAccountName)

        Dim r2 = st.Rows(1)
        Assert.Equal(-100D, r2.Amount)
        Assert.Equal("GE55PC0000000222222222", r2.Debit)
        Assert.Equal("GE11BG0000000101010101", r2.Credit)
        Assert.Equal("USD", r2.CreditCurrency)
        Assert.Equal("Landlord", r2.ReceiverAccountName)
    End Sub

    ' Cartu: the header is the root's first child, each StatementItem an entry; an amount that
    ' doesn't read as a number stays 0.
    <Fact>
    Public Sub CartuBank_StatementFile_ParsesHeaderAndItems()
        Dim xml =
            "<?xml version=""1.0"" encoding=""utf-8""?>" &
            "<AccountStatement>" &
            "  <BusinessObject>" &
            "    <AccountFriendlyName>Main</AccountFriendlyName><AccountType>Current</AccountType>" &
            "    <AccountNo>GE66CD0360000033333333</AccountNo><AccountName>Quata Limited Liability Company</AccountName>" &
            "    <Currency>USD</Currency><FilterDateFrom>01-03-2024</FilterDateFrom><FilterDateTo>31-03-2024</FilterDateTo>" &
            "  </BusinessObject>" &
            "  <StatementItem>" &
            "    <Date>05-03-2024</Date><Description>Goods</Description><AdditionalInformation>Invoice 5</AdditionalInformation>" &
            "    <PaidIn>250.50</PaidIn><PaidOut></PaidOut><Balance>1250.50</Balance>" &
            "  </StatementItem>" &
            "  <StatementItem>" &
            "    <Date>20-03-2024</Date><Description>Rent</Description><PaidIn>n/a</PaidIn><PaidOut>100</PaidOut><Balance>1150.50</Balance>" &
            "  </StatementItem>" &
            "</AccountStatement>"

        Dim st = GE.CartuBank.AccountStatement.Parse(LoadStatement(xml))

        Assert.Equal("GE66CD0360000033333333", st.Account)
        Assert.Equal("Quata Limited Liabilit", st.AccountName)
        Assert.Equal("USD", st.Currency)
        Assert.Equal(#3/1/2024#, st.StartDate)
        Assert.Equal(#3/31/2024#, st.EndDate)
        Assert.Equal(2, st.Rows.Count)

        Assert.Equal(#3/5/2024#, st.Rows(0).EntryDate)
        Assert.Equal("Invoice 5", st.Rows(0).AdditionalInformation)
        Assert.Equal(250.5D, st.Rows(0).PaidIn)
        Assert.Equal(0D, st.Rows(0).PaidOut)
        Assert.Equal(#3/20/2024#, st.Rows(1).EntryDate)
        Assert.Equal(0D, st.Rows(1).PaidIn)
        Assert.Equal(100D, st.Rows(1).PaidOut)
        Assert.Equal(1150.5D, st.Rows(1).Balance)
    End Sub

    ' A file without its XML declaration (the root is then the first node) is known to none of
    ' the parsers: each returns Nothing and the import stops as an unknown statement.
    <Fact>
    Public Sub StatementFile_WithoutDeclaration_IsParsedByNoBank()
        Dim doc = LoadStatement(TBCSample.Substring(TBCSample.IndexOf("?>") + 2))

        Assert.Null(GE.TBC.AccountStatement.Parse(doc))
        Assert.Null(GE.BankOfGeorgia.AccountStatement.Parse(doc))
        Assert.Null(GE.ProCredit.AccountStatement.Parse(doc))
        Assert.Null(GE.CartuBank.AccountStatement.Parse(doc))
    End Sub

    ' Entry patterns: an account pattern is a fixed account, a prompt ("?", "?acc", "acc?"), or a
    ' reference to an earlier row's debit or credit account.
    <Theory>
    <InlineData(" 20 1? ", 5, AccountPatternType.Account_Question, "201", False, 0, "")>
    <InlineData("?311", 5, AccountPatternType.Question_Account, "311", False, 0, "")>
    <InlineData("?", 5, AccountPatternType.Question_Account, "", False, 0, "")>
    <InlineData("", 5, AccountPatternType.Question_Account, "", True, 0, "")>
    <InlineData("521", 5, AccountPatternType.Account, "521", True, 0, "")>
    <InlineData("db(2)", 5, AccountPatternType.DBRownum, "", True, 2, "")>
    <InlineData("CR(5)", 5, AccountPatternType.CrRowNum, "", True, 0, "CR(5) Invalid reference!")>
    <InlineData("CR(9)", -1, AccountPatternType.CrRowNum, "", True, 9, "")>
    <InlineData("20-1", 5, AccountPatternType.Question_Account, "", False, 0, "20-1 Invalid pattern!")>
    Public Sub AccountPattern_IsClassified(pattern As String, rowNum As Integer, expected As AccountPatternType,
                                           account As String, isReadOnly As Boolean, refRow As Integer, errorText As String)
        Dim res As New AccountPatternParseResult()

        Assert.Equal(expected, PatternFormulaCalculator.ParseAccountExpression(pattern, rowNum, res))
        Assert.Equal(account, res.Account)
        Assert.Equal(isReadOnly, res.IsReadOnly)
        Assert.Equal(refRow, res.Rownum)
        Assert.Equal(errorText, res.ErrorText)
    End Sub

    ' Partner, currency and analytic patterns follow the same rules with their own references;
    ' an empty partner or analytic is a fixed (empty) value, an empty currency a prompt.
    <Fact>
    Public Sub PartnerCurrencyAnalyticPatterns_AreClassified()
        Dim pr As New PartnerPatternParseResult()
        Assert.Equal(PartnerPatternType.PRDBRownum, PatternFormulaCalculator.ParsePartnerExpression("prdb(1)", 3, pr))
        Assert.Equal(1, pr.Rownum)
        Assert.Equal(PartnerPatternType.Partner, PatternFormulaCalculator.ParsePartnerExpression("", 3, pr))
        Assert.True(pr.IsReadOnly)

        Dim cr As New CurPatternParseResult()
        Assert.Equal(CurPatternType.ParamCur, PatternFormulaCalculator.ParseCurExpression("p(cur)", 3, cr))
        Assert.Equal(CurPatternType.Question_Cur, PatternFormulaCalculator.ParseCurExpression("?usd", 3, cr))
        Assert.Equal("USD", cr.CurCode)
        Assert.Equal(CurPatternType.CURCRRowNum, PatternFormulaCalculator.ParseCurExpression("curcr(4)", 2, cr))
        Assert.Equal("CURCR(4) Invalid reference!", cr.ErrorText)

        Dim an As New AnalyticPatternParseResult()
        Assert.Equal(AnalyticPatternType.AN2CRRownum, PatternFormulaCalculator.ParseAnalyticExpression("an2cr(1)", 2, an))
        Assert.Equal(1, an.Rownum)
        Assert.Equal(AnalyticPatternType.Question_Analitc, PatternFormulaCalculator.ParseAnalyticExpression("an3db(1)", 2, an))
        Assert.Equal("AN3DB(1) Invalid pattern!", an.ErrorText)
    End Sub

    ' A pattern row that reads an earlier row follows it: the entries grid recalculates its
    ' pattern rows through the calculator when the order's sum changes (as an edit of SummaCurr).
    <Fact>
    Public Sub PatternRow_FollowsItsSourceRow_OnRecalculation()
        Dim bos As New BusinessObjectsServer("127.0.0.1")
        Dim calculator As New PatternFormulaCalculator(bos)
        Dim pattern As New PatternDefinition(bos)
        Dim rows As New System.ComponentModel.BindingList(Of EntriesEngine.EntriesRow) From {
            New EntriesEngine.EntriesRow(pattern) With {.PatRowNum = 1, .SummCurrPat = "P(SUMMACUR)", .SummNCCPat = "P(SUMMANC)"},
            New EntriesEngine.EntriesRow(pattern) With {.PatRowNum = 2, .SummCurrPat = "SUMMA(1)*0.18", .SummNCCPat = "SUMMANC(1)*0.18"}}
        calculator.Params.ParamSumCUR = 100D
        calculator.Params.ParamSumNDE = 100D
        calculator.RecalculateRows(0, rows, "SummaCurr", Nothing)
        Assert.Equal(18D, rows(1).SummCurr)

        calculator.Params.ParamSumCUR = 250D
        calculator.Params.ParamSumNDE = 500D
        calculator.RecalculateRows(0, rows, "SummaCurr", Nothing)
        Assert.Equal(250D, rows(0).SummCurr)
        Assert.Equal(45D, rows(1).SummCurr)
        Assert.Equal(90D, rows(1).SummNCC)
    End Sub

    ' A new company database imports the reference files shipped in <appdir>\InitAcc (the upgrade to
    ' 7016 one more, in InitAcc\InitPS): each is read through 014's exchange parser, under the names
    ' ImportDirectories gives; a shipped file holds no rows, so nothing reaches the database.
    <Fact>
    Public Sub NewDatabase_ShippedReferenceFilesParse()
        Dim importDirectories = GetType(ImportElement).GetMethod("ImportDirectories", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        importDirectories.Invoke(New ImportElement(Nothing), Nothing)

        Dim initPS = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "InitAcc", "InitPS", "NewAcc7016.xml")
        Assert.Empty(New Exchange.ExchangeProcessor().Parse(initPS))
    End Sub

    ' The short-life exploit spends its materials through the materials engine (MTExpense.Store,
    ' and DeleteDoc for its MT transactions), so the document is given that engine beside its own.
    ' In convert mode the document is made without reading the database's parameters.
    <Fact>
    Public Sub QWExploit_HasTheMaterialsEngineItStoresThrough()
        Dim doc As New QWExploit(New BusinessObjectsServer("127.0.0.1") With {.ConvertMode = True})
        Dim engine = Function(name As String) GetType(Document).GetProperty(name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(doc)
        Assert.NotNull(engine("MTEngine"))
        Assert.NotNull(engine("QWEngine"))
    End Sub

    ' TBC: an amount that is not a number fails the parse instead of being read as 0.
    <Fact>
    Public Sub TBC_StatementAmountThatIsNotANumber_FailsTheParse()
        Dim xml = TBCSample.Replace("<gemini:PaidIn>250.50</gemini:PaidIn>", "<gemini:PaidIn>250.50 GEL</gemini:PaidIn>")
        Assert.Throws(Of FormatException)(Function() GE.TBC.AccountStatement.Parse(LoadStatement(xml)))
    End Sub

    ' The stock report's price columns: each MAXDatePrice_tN is read back under MaxPrice_tN, so a
    ' type of two digits keeps both in its alias.
    <Fact>
    Public Sub MaxPriceColumns_TwoDigitTypeKeepsItsOwnAlias()
        Dim sql = New BusinessObjectsServer("127.0.0.1").CS().AddingIsNullSubstringClauseToColumns("MAXDatePrice_t1, MAXDatePrice_t12")
        Assert.Contains("AS MaxPrice_t1 ,", sql)
        Assert.Contains("AS MaxPrice_t12 ", sql)
    End Sub

    ' A copied reconciliation holds its own lines: a row added to the copy, as its window adds
    ' one, leaves the original alone, and the copy's rows validate as one document's list.
    <Fact>
    Public Sub Reconciliation_Copy_HoldsItsOwnLines()
        Dim doc As New Reconciliation(New BusinessObjectsServer("127.0.0.1") With {.ConvertMode = True})
        doc.OurCalcsList.Add(New Reconciliation.ReconcilationSpecificationRow(doc) With {.Type = "1", .Date = #3/5/2024#, .DBSumm = 10D})
        Dim clone = GetType(Reconciliation).GetMethod("Clone", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        Dim copy = DirectCast(clone.Invoke(doc, Nothing), Reconciliation)
        copy.OurCalcsList.Add(New Reconciliation.ReconcilationSpecificationRow(copy) With {.Type = "1", .Date = #3/6/2024#, .CRSumm = 5D})

        Assert.Single(doc.OurCalcsList)
        Assert.Equal(10D, copy.OurCalcsList(0).DBSumm)
        QuataVik.Core.DocumentGridRow.ValidateList(copy.OurCalcsList)
    End Sub

    ' The synthetic accounts turnovers with a currency chosen and null rows hidden: a row in
    ' another currency is left out even when it carries amounts, as it is with null rows shown.
    <Fact>
    Public Sub SyntheticTurnovers_ChosenCurrency_LeavesOutOtherCurrencyRows()
        Dim dp As New Reports.SyntheticAccountsTurnoversDataProvider(New BusinessObjectsServer("127.0.0.1")) With {.CurrCode = "USD"}
        Dim flags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
        Dim rowType = GetType(Reports.SyntheticAccountsTurnoversDataProvider).GetNestedType("AccTurnoverRow", Reflection.BindingFlags.NonPublic)
        Dim coaRows = DirectCast(Activator.CreateInstance(GetType(List(Of )).MakeGenericType(rowType)), Collections.IList)
        For Each curr In {"USD", ""}
            Dim row = Activator.CreateInstance(rowType, dp.Schema)
            rowType.GetProperty("AccCode").SetValue(row, "60")
            rowType.GetProperty("Path").SetValue(row, "60")
            rowType.GetProperty("CurrCode").SetValue(row, curr)
            rowType.GetProperty("TurnOverDbNCC").SetValue(row, 100D)
            coaRows.Add(row)
        Next
        GetType(Reports.SyntheticAccountsTurnoversDataProvider).GetField("COA_Rows", flags).SetValue(dp, coaRows)
        dp.GetType().BaseType.GetMethod("SetRows", flags).Invoke(dp, {New List(Of Reports.SyntheticAccountsTurnoversDataProvider.DataRow)})
        dp.GetType().GetMethod("AfterFillRows", flags).Invoke(dp, {Nothing})

        Assert.Equal("USD", Assert.Single(dp.GetRows()).CurrCode)
    End Sub

End Class
