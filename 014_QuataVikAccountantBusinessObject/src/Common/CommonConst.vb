' Holds the field lengths, code strings and enumerations shared across the program as compile-time
' constants, read through CommonConst with no state and no required call order; only ProgramName
' runs code. Public Const values are copied into each calling assembly when that assembly is
' built, so a changed value reaches other projects only after they are rebuilt. Many groups encode
' a choice as a short digit string such as "1", "2" or "3", and the same digit means different
' things in different groups, so a code has to be read against the group it came from. Account
' directions, report currencies and balance kinds each use "3" for the combination of their own
' "1" and "2".
Namespace Common
    ''' <summary>
    ''' NotInheritable blocks deriving from the class. Apart from ProgramName, every member is a
    ''' Const or a nested type, so callers write CommonConst.Name and never need an instance.
    ''' </summary>
    Public NotInheritable Class CommonConst

        ''' <summary>
        ''' This is a Function rather than a Const because a resource property isn't a compile-time
        ''' constant. Each call reads Resources.Resources.ProgramName again and returns whatever
        ''' that resource lookup gives at that moment.
        ''' </summary>
        Public Shared Function ProgramName() As String
            Return Resources.Resources.ProgramName
        End Function

#Region " Lenghts "

        ''' <summary>
        ''' The gLen values are maximum character counts typed as Short. In VB the sum of two Short
        ''' values is also a Short, so adding these limits together must stay within 32767.
        ''' </summary>
        Public Const gLenSintAcc As Short = 12  ' Synt Account Length
        Public Const gLenAccCurrs As Short = 90  ' Account Currencies length (old = 60)

        Public Const gLenAccCorrsDescr As Short = 4000

        ''' <summary>
        ''' Eight levels deep. The partner-group and material-group depths below repeat the same
        ''' figure as separate constants.
        ''' </summary>
        Public Const gDepthLevelCoA As Short = 8 ' Depth of Chart of accounts level

        Public Const gLenPartName As Short = 50 ' MaxThirLevPath length Of PartName+Telephons

        Public Const gLenSpec As Short = 100  ' Materials and Salary spec.
        Public Const gLenMaterial As Short = 20  ' Materials 
        Public Const gLenService As Short = 20  ' ''Sevices, ''MaterialFolder

        Public Const gLenPattern As Short = 8

        Public Const gLenStorageAddress As Short = 255 '  Storages length Caption, Address
        Public Const gLenPartAddress As Short = 255 ' Partners length Address

        Public Const gLenSTDCOMM As Short = 3 ' STDCOMM lengths

        Public Const gLenPartnerGroup As Short = 5 ' Partner Group 
        Private Const gDepthLevelPartnerGroup As Short = 8 ' Partner Group Level
        ''' <summary>
        ''' The partner-group path width sits beside a five-character level code and an eight-level
        ''' depth. The material-group block below repeats the same three figures: 5, 8 and 48.
        ''' </summary>
        Public Const gLenPartnerGroupPath As Short = 48

        Public Const gLenFATypePath As Short = 32 ' FA Type maximum path

        Public Const gLenMTGroup As Short = 5 ' MTGroup
        Private Const gDepthLevelMtGroup As Short = 8 ' MTGroup Depth of level
        Public Const gLenMTGroupPath As Short = 48

        Public Const gLenSettlAcc As Short = 22

        ' COUNTRIES length  taxcode

        Public Const gLenTaxCode As Short = 20

        ' localities length postal number

        Public Const gLenPost As Short = 32 'Posts and Banks code

        ''' <summary>
        ''' Three characters, the same length as DefaultStorageCode "001" further down.
        ''' </summary>
        Public Const gLenStorage As Short = 3  ' Storages and Departments code length

        Public Const gLenPassportNum As Short = 25 ' employees passport length
        ''' <summary>
        ''' Partners get 32 characters for a passport, while employees get gLenPassportNum's 25. The
        ''' two limits are separate, and a value that fits one may not fit the other.
        ''' </summary>
        Public Const gLenPartPassport As Short = 32 ' Partner passportLength

        Public Const gLenMTDescr As Short = 255 ' New Description MT
        Public Const gLenBarCode As Short = 20 '  BarCode MT
        Public Const gLenFormulasCode As Short = 20 '  FormulasCode MT
        ''' <summary>
        ''' Three characters, the same width as PieceItemUnitDefaultValue "001" defined later.
        ''' </summary>
        Public Const gLenQntUnit As Short = 3    '  Unit MT code
        Public Const gLenBriefQNTUNIT As Short = 6 'Brief Name Unit MT 

        ''' <summary>
        ''' Eight characters are allowed, though DefaultCashDeskCode further down is the
        ''' three-character "001".
        ''' </summary>
        Public Const gLenCashDeskCode As Short = 8   ' CashDesks code length
        Public Const gLenPartyMethod As Short = 19   'Method of party identyfications PCFGROUP,Code
        Public Const gLenContract As Short = 50

        Public Const gLenYearMonth As Short = 7 '  year month for salary calculation

        'Trusts
        Public Const gLenTrust As Short = 6

        ''--Internet Bank
        Public Const gLenMachine As Short = 9 '--Machine length lenMachine
        Public Const gLenIBComment As Short = 140 ' Comments (LenT 140)  by payment
        Public Const gLenIBCorrName As Short = 140 ' LenTo    140         by payment
        Public Const gLenIBDocId As Short = 20 '  'TaxInvoice, shipment note, customer claim
        Public Const gLenIBDocNum As Short = 6

        ''' <summary>
        ''' The BT lengths match the IB ones for comment and correspondent name, 140 each. However,
        ''' the BT document number allows 20 characters against gLenIBDocNum's 6, so the two groups
        ''' can't share one set of limits.
        ''' </summary>
        Public Const gLenBTComment As Short = 140 ' Comments (LenTo 140)
        Public Const gLenBTCorrName As Short = 140 ' LenTo    140
        Public Const gLenBTDocNum As Short = 20 ' 'TaxInvoice, shipment note, customer claim 
        Public Const gLenBTOpCode As Short = 5

        ''-For Docs
        Public Const gLenDocType As Integer = 30


        Public Const gLenIP4Address As Short = 15
        ''' <summary>
        ''' Five digits fit the largest TCP port number, 65535.
        ''' </summary>
        Public Const gLenTCPPortNumber As Short = 5

        Public Const gLenECRPasswordField As Short = 255
        Public Const gLenECRPassword As Short = 20
        Public Const gLenECRDepartment As Short = 20
        Public Const gLenECROperator As Short = 12
        Public Const gLenECROperatorPassword As Short = 16

#End Region

        Public Const LenDiscount As Short = 6

        ''' <summary>
        ''' These count analytics, from none up to MaxCountOfAnalytic (2). FirstAnalytic and
        ''' SecondAnalytic below number them from 1, so a count equals the number of the last
        ''' analytic present, and a loop from FirstAnalytic to the count visits each one.
        ''' </summary>
        Public Const NoAnalyticAccount As Integer = 0
        Public Const OneAnalyticAccount As Integer = 1
        Public Const TwoAnalyticAccount As Integer = 2
        Public Const MaxCountOfAnalytic As Integer = 2

        ''' <summary>
        ''' These are one-based positions typed Short, while the counts above are Integer. Indexing
        ''' a zero-based array with them needs one subtracted, and comparing them with the counts
        ''' widens the Short values.
        ''' </summary>
        Public Const FirstAnalytic As Short = 1
        Public Const SecondAnalytic As Short = 2

        Public Const gLenAnalyticPath As Short = 104

        Public Const gLenPartner As Short = 12 ' maxim partner code length

        '' Creating AccDB Version
        Public Const DefaultDB As String = "Default"
        Public Const SQLMasterDB As String = "AccMaster60"
        Public Const VersionNumber70 As String = "_70"
        Public Const BKSQLMasterDB As String = "BKMaster60"
        Public Const AccPrefixDBName As String = "Acc_"

        ' Default storage code
        Public Const DefaultStorageCode As String = "001"

        Public Const KeyVersionCheckURL As String = "http://update.example/accountant6/kv"

        ''' <summary>
        ''' The path starts and ends with a backslash, so it joins to a folder without a trailing
        ''' separator by plain concatenation. Path.Combine would treat the leading backslash as a
        ''' rooted path and discard the base folder.
        ''' </summary>
        Public Const TemplatesFormsDirectoryPath As String = "\FormsGE\"

        Public Const gLenDocNum As Short = 13
        ''' <summary>
        ''' Each line pairs a length with a precision. Read as total digits and digits after the
        ''' point, price leaves 18 - 4 = 14 digits before the point, and quantity leaves 14 - 4 =
        ''' 10.
        ''' </summary>
        Public Const gLenPriceLength As Short = 18, gLenPricePrecision As Short = 4
        Public Const gLenQuantityLength As Short = 14, gLenQuantityPrecision As Short = 4
        Public Const gStartSpecStartECRCheckNum As Short = 69
        Public Const LenComplectSummPartPrecision As Short = 3

        Public Const gLenPartMTCode As Short = 60
        Public Const gLenPartMTCaption As Short = 150

#Region "OpCodes"

#Region "OpCodes_Entries"

        ''' <summary>
        ''' Entry operation letters overlap the material-movement set below. "M" is both
        ''' OpENTRIES_Miscellaneous and OpMTHI_Move, and "R" is both OpENTRIES_Revaluation and
        ''' OpMTHI_Realization, so a stored letter alone doesn't tell which set it belongs to.
        ''' </summary>
        Public Const OpENTRIES_Revaluation As String = "R"
        Public Const OpENTRIES_Conversion As String = "C"
        Public Const OpENTRIES_Miscellaneous As String = "M"

#End Region

#Region "OpCodes_MTHI"

        ''' <summary>
        ''' Fifteen codes, each a different single upper-case letter, so a Select Case over this set
        ''' matches at most one branch. A new code needs a letter not yet taken here.
        ''' </summary>
        Public Const OpMTHI_Income As String = "I"
        Public Const OpMTHI_Expense As String = "E"
        Public Const OpMTHI_Move As String = "M"
        Public Const OpMTHI_Reval As String = "P"
        Public Const OpMTHI_Realization As String = "R"
        Public Const OpMTHI_RealizationRetail As String = "T"
        Public Const OpMTHI_ToQWExploit As String = "Q"
        Public Const OpMTHI_Complectation As String = "K"
        Public Const OpMTHI_DeComplectation As String = "D"
        Public Const OpMTHI_OverheadExp As String = "O"
        Public Const OpMTHI_Return As String = "V"
        Public Const OpMTHI_RetToSup As String = "W"
        Public Const OpMTHI_IncomeRem As String = "A"
        Public Const OpMTHI_CustomsClearance As String = "B"
        Public Const OpMTHI_VATCorrection As String = "F"

#End Region

#End Region

#Region "Account Dirs"

        Public Const Active As String = "1"
        Public Const Passive As String = "2"
        Public Const Active_Or_Passive As String = "3"

#End Region

#Region "cost flag"
        ' ''cost with VAT  
        Public Const CostWithVAT As String = "1"

        ' ''cost with out VAT
        Public Const CostWithInVAT As String = "2"

        ' ''cost without VAT
        Public Const CostWithoutVAT As String = "3"

        ' ''cost with zero vat
        Public Const CostZeroVAT As String = "4"
#End Region

#Region "cost flag for FA"      'or for other fields
        ''' <summary>
        ''' These codes keep the meanings of the CostWith codes above, except that within-VAT is "5"
        ''' here instead of "2". "2" has no meaning in this set, so a stored flag must be checked
        ''' against the set it was written with.
        ''' </summary>
        Public Const fCostWithVAT As String = "1" ' '' cost with VAT  
        Public Const fCostWithInVAT As String = "5" ' ''cost with out VAT
        Public Const fCostWithoutVAT As String = "3" ' ''cost without VAT
        Public Const fCostZeroVAT As String = "4" ' ''cost with zero vat
#End Region

#Region "cost flag for New Expense invoice in TaxInv"   'or for other fields
        ''' <summary>
        ''' This third numbering shifts the meanings. Here "1" covers both with and within VAT, "2"
        ''' means without VAT and "3" means zero VAT, while in the first cost set "2" is within VAT
        ''' and "3" is without.
        ''' </summary>
        Public Const nCostWithOrWithInVAT As String = "1" ' '' cost with VAT  
        Public Const nCostWithoutVAT As String = "2" ' ''cost without VAT
        Public Const nCostZeroVAT As String = "3" ' ''cost with zero vat
#End Region

#Region "Payments form"
        Public Const FromSupplierWithInvoice As String = "1"
        Public Const FromAdvanceHolder1Act As String = "2"
        Public Const FromAdvanceHolder2Act As String = "3"
        Public Const FromShopWithCheck As String = "4"
#End Region

#Region "Complect"
        Public Const ComplectMaterialValue As String = "1"
        Public Const ComplectServiceValue As String = "2"
#End Region

#Region "Price form"

        Public Const WholeSalePriceWithNCC As String = "1"
        Public Const RetailSalePriceWithNCC As String = "2"
        Public Const WholeSalePriceWithCurrency As String = "3"
        Public Const SelfCost As String = "4"

#End Region

#Region "Property advance report"
        ''' <summary>
        ''' Three subtotal sets restart at "1". "1" means storage here, department in the second set
        ''' and partner in the third. A value only has a meaning once the caller knows which of the
        ''' three lists it was chosen from.
        ''' </summary>
        Public Const SubTotalByStorage As String = "1"
        Public Const SubTotalByGroup As String = "2"
        Public Const SubTotalByMT As String = "3"
        Public Const SubTotalBySyntAcc As String = "4"

        Public Const SubTotalByDepartment As String = "1"
        Public Const SubTotalByEmployee As String = "2"
        Public Const SubTotalByQWGroup As String = "3"
        Public Const SubTotalByQW As String = "4"

        Public Const SubTotalByPartner As String = "1"
        Public Const SubTotalByPartSyntAcc As String = "2"
#End Region

#Region "Code Show"
        Public Const ShowCode As String = "1"
        Public Const ShowCodeCaptionSeparately As String = "2"
        Public Const ShowCodeCaptionTogether As String = "3"
#End Region
        ''' <summary>
        ''' The material set has only two choices, so caption-together is "2" here but "3" in
        ''' ShowCodeCaptionTogether above. Reading a value from one set with the other confuses the
        ''' choices.
        ''' </summary>
        Public Const ShowMTCodeSeparately As String = "1"
        Public Const ShowMTCodeCaptionTogether As String = "2"

        Public Const MTMoveDocIncomeRowsStep As Integer = 15000

        '' ''b2bClient
        Public Const b2bAccountant7Client As String = "Accountant7"

#Region "TaxInvoice, tax office interaction"

#Region "VAT inclusion method"
        ''' <summary>
        ''' These are Byte codes with the same numbers, 1 and 2, as the VATInclusionMethods enum
        ''' below. That enum is typed Short, so passing one where the other is expected needs an
        ''' explicit conversion.
        ''' </summary>
        Public Const VATInclusionMethodNotIncludeInVATTurn As Byte = 1 ' not include in VAT turnover(only turnover for calculating VAT)
        Public Const VATInclusionMethodIncludeInVATTurn As Byte = 2 ' include in VAT turnover(only turnover for calculating VAT)
#End Region

        ''' <summary>
        ''' LenTaxCode is 15 while gLenTaxCode above is 20. They are separate limits.
        ''' </summary>
        Public Const LenTaxCode As Short = 15
        Public Const LenCompanyName As Short = 50
        Public Const LenCompanyAddress As Short = 100

#Region "Export form"
        Public Const TaxInvExportFormElectronic As String = "1"
        Public Const TaxInvExportFormPaper As String = "2"
#End Region

#End Region

        ' '' Dialogs MTMainFilterDialogs
        Public Const MTExpMethodIdentFIFO As String = "1"
        ''' <summary>
        ''' The identified FIFO and LIFO variants take "1" and "2", the plain FIFO and LIFO take "3"
        ''' and "4", and averaging takes "5". The set has five distinct codes with no combinations.
        ''' </summary>
        Public Const MTExpMethodIdentLIFO As String = "2"
        Public Const MTExpMethodFIFO As String = "3"
        Public Const MTExpMethodLIFO As String = "4"
        Public Const MTExpMethodAverage As String = "5"

        ''' <summary>
        ''' Both prefixes are three characters long and differ only in their second letter.
        ''' StartsWith with either one therefore separates date columns from type columns, and
        ''' neither prefix can match a name built with the other.
        ''' </summary>
        Public Const PriceListDateDynamicColPrefix As String = "PD_"
        Public Const PriceListTypeDynamicColPrefix As String = "PT_"

        Public Const OurData As String = "1"
        Public Const PartnerData As String = "2"

        ''' <summary>
        ''' Each code is exactly gLenQWOpCode (3) characters. All three begin with "QW" and differ
        ''' only in their last letter.
        ''' </summary>
        Public Const OpQWHI_Exploit As String = "QWE"
        Public Const OpQWHI_Move As String = "QWM"
        Public Const OpQWHI_Off As String = "QWO"
        Public Const gLenQWOpCode As Short = 3

#Region "General Labor Conditions"

        Public Const gLenEmployee As Short = 12      ''EmplCode length
        Public Const gLenDepartment As Short = 3      ''Department length
        Public Const gLenLocality As Short = 7       ''Locality length
        Public Const gLenGiveBy As Short = 3         '' For by whom to give in ID... 
        Public Const gLenPosition As Short = 3      ''PosCode length
        Public Const gLenTabel As Short = 2         ''TabelCode length
        ''' <summary>
        ''' Three characters, the width of the strFH codes such as "900" below. strFH9SysCode, at
        ''' one character, is shorter.
        ''' </summary>
        Public Const gLenFeesHolds As Short = 3     ''"Fee/Bank code" field length
        ''' <summary>
        ''' One character, the width of sFees, sHolds and the other single-digit fee and hold kind
        ''' codes further down.
        ''' </summary>
        Public Const gLenFeesHoldsType As Short = 1
        Public Const gLenAlgoritm As Short = 20      ''Algorithm 
        Public Const gLenSocCardNum As Short = 11   ''Fis Card NUmber 
        Public Const gLenOrderNum As Short = 16      ''Order Number Length
        Public Const gLenPhone As Short = 50
        ''Common Part
        Public Const gLenProfession As Short = 4
        Public Const gLenNationality As Short = 50
        Public Const gLenName As Short = 12
        Public Const gLenCity As Short = 50
        Public Const gLenStreet As Short = 50
        Public Const gLenHouse As Short = 6
        Public Const gLenApartment As Short = 3
        ''' <summary>
        ''' One character, the length of the LabourContract "1" and CivilContract "2" codes defined
        ''' later.
        ''' </summary>
        Public Const gLenWGContarct As Short = 1
        Public Const gLenCoeff As Short = 15
        Public Const gLenPostalNumber As Short = 15
        ''GE
        Public Const gLenCountry As Short = 3
        Public Const gLenEducation As Short = 200
        Public Const gLenInstitute As Short = 200
        Public Const gLenEduCertificateNumber As Short = 200
        Public Const gLenEmployeeLanguages As Short = 200
        Public Const gLenMilitaryService As Short = 200
        Public Const gLenMaritalStatus As Short = 200

#End Region

#Region "Fees and holds"
        ''' <summary>
        ''' Every fee and hold code here is a three-digit string starting with "9", except the
        ''' one-digit strFH9SysCode. The codes aren't declared in numeric order. Because the
        ''' three-digit codes share one length, comparing them as strings orders them as numbers
        ''' would, e.g. "902" before "911".
        ''' </summary>
        Public Const strFH9SysCode As String = "9"
        Public Const strFH900Code As String = "900"
        Public Const strFH903Code As String = "903"
        Public Const strFH902Code As String = "902"
        Public Const strFH904Code As String = "904"
        Public Const strFH905Code As String = "905"
        Public Const strFH911Code As String = "911"
        Public Const strFH906Code As String = "906"
        Public Const strFH989Code As String = "989"
        Public Const strFH941Code As String = "941"
        Public Const strFH942Code As String = "942"
        Public Const strFH943Code As String = "943"
        Public Const strFH944Code As String = "944"
        Public Const strFH945Code As String = "945"
        Public Const strFH951Code As String = "951"
        Public Const strFH971Code As String = "971"
        Public Const strFH973Code As String = "973"
        Public Const strFH983Code As String = "983"
        Public Const strFH920Code As String = "920"
        Public Const strFH921Code As String = "921"
        Public Const strFH922Code As String = "922"
        Public Const strFH923Code As String = "923"
        Public Const strFH924Code As String = "924"
        Public Const strFH925Code As String = "925"
        Public Const strFH946Code As String = "946"
        Public Const strFH947Code As String = "947"
        Public Const strFH948Code As String = "948"
        Public Const strFH990Code As String = "990"
        Public Const strFH991Code As String = "991"
        Public Const strFH907Code As String = "907"
        Public Const strFH987Code As String = "987"

#End Region

#Region "Income Tax formulas"
        ''' <summary>
        ''' All fourteen formula codes below begin with this prefix, so
        ''' StartsWith(strInctaxFormulaPrefix) matches every one of them and nothing outside the
        ''' "07/" family.
        ''' </summary>
        Public Const strInctaxFormulaPrefix As String = "07/"
        Public Const strF0722a As String = "07/22a"
        Public Const strF0722b As String = "07/22b"
        Public Const strF0723a As String = "07/23a"
        Public Const strF0723b As String = "07/23b"
        Public Const strF0725a As String = "07/25a"
        Public Const strF0725b As String = "07/25b"
        Public Const strF0742a As String = "07/42a"
        Public Const strF0742b As String = "07/42b"
        Public Const strF0743a As String = "07/43a"
        Public Const strF0743b As String = "07/43b"
        Public Const strF07101 As String = "07/101"
        Public Const strF07102 As String = "07/102"
        Public Const strF07201 As String = "07/201"
        Public Const strF07202 As String = "07/202"

#End Region

#Region "Quarters and months"

        ''' <summary>
        ''' Month numbers are zero-padded to two digits, so as strings they sort in calendar order
        ''' ("09" comes before "10"). The quarter codes share no value with any month.
        ''' </summary>
        Public Const JanuaryNumber As String = "01"
        Public Const FebruaryNumber As String = "02"
        Public Const MarchNumber As String = "03"
        Public Const AprilNumber As String = "04"
        Public Const MayNumber As String = "05"
        Public Const JuneNumber As String = "06"
        Public Const JulyNumber As String = "07"
        Public Const AugustNumber As String = "08"
        Public Const SeptemberNumber As String = "09"
        Public Const OctoberNumber As String = "10"
        Public Const NovemberNumber As String = "11"
        Public Const DecemberNumber As String = "12"
        Public Const Quarter1 As String = "Q1"
        Public Const Quarter2 As String = "Q2"
        Public Const Quarter3 As String = "Q3"
        Public Const Quarter4 As String = "Q4"

#End Region

        ''' <summary>
        ''' Only Vacation has an explicit value. The rest count on from it: VacCompensation 2,
        ''' BenefitCalc 3, InitData 4. Zero, the default of an unassigned variable, matches no
        ''' member.
        ''' </summary>
        Public Enum CheckVacationTypes As Short
            Vacation = 1                ''Vacation 
            VacCompensation             ''Vacation compensation
            BenefitCalc                   '' Benefit calculation
            InitData                    ''Initial Data
        End Enum

#Region "WG AlgoritmColIndexes "

        ''' <summary>
        ''' Members without a value take the previous one plus one. The fee-and-hold indexes
        ''' therefore run 1 to 7, ending with indWgAlgFHAverageCalc at 7, and the employee indexes
        ''' restart at 11 and run to indWgAlgEmplInsFactTax at 14. Numbers 8 to 10 belong to no
        ''' member.
        ''' </summary>
        Public Enum AlgoritmColIndexes As Short
            '' For Fh:
            indWgAlgFHVarRs = 1             '' ՄՐ
            indWgAlgFHIncTax
            indWgAlgFHInsInd
            indWgAlgFHInsFact
            indWgAlgFHCalcDue
            indWgAlgFHTradeUnionDue
            indWgAlgFHAverageCalc
            '' For Employee:
            indWgAlgEmplRezident = 11
            indWgAlgEmplIncTax
            indWgAlgEmplInsInd
            indWgAlgEmplInsFactTax
        End Enum

#End Region

#Region "Demo/Test Database"
        ''  Enumerations for Demo check and Database
        Public Enum DemoCheck As Short
            DB = 5
            Docs = 200
            WGCalc = 201
        End Enum
#End Region

        ''' <summary>
        ''' With no underlying type given, the enum is Integer. Values run Invoice 1, InvoiceRetail
        ''' 2, RecTaxInvoice 3 and ReturnFromCustomer 4.
        ''' </summary>
        Public Enum InvoiceTypes
            Invoice = 1
            InvoiceRetail
            RecTaxInvoice
            ReturnFromCustomer
        End Enum

        ''' <summary>
        ''' Materials is 1, Services 2 and FixedAssets 3. Zero matches no member.
        ''' </summary>
        Public Enum InvoiceRowType As Short
            Materials = 1
            Services
            FixedAssets
        End Enum

        '' form type of report for SalaryCalcType
        Public Enum IncomeTaxReportTypes As Short
            SalaryCalcType = 1
            SalaryPaymentType = 2
        End Enum

        ''' <summary>
        ''' A fixed English text compiled in as a constant, unlike ProgramName, which is read from
        ''' resources on each call.
        ''' </summary>
        Public Const MsgSecurity As String = "An error occurred when verifying security for the message."

        ''' <summary>
        ''' NotForExport is 0, the default of a new ETLStates variable, so a state never assigned
        ''' reads as NotForExport.
        ''' </summary>
        Public Enum ETLStates As Short
            NotForExport = 0
            ForExport = 1
            Exported = 2
        End Enum

        ''' <summary>
        ''' How a received service's VAT is counted: 1 into the expense, not the VAT turnover; 2 into the
        ''' VAT turnover.
        ''' </summary>
        Public Enum VATInclusionMethods As Short
            NotInVATTurn = 1
            InVATTurn = 2
        End Enum

        Public Enum ElSupportSystem As Short
            InternetBank = 1
            ClientBank = 2
        End Enum

        Public Enum QWMTIncomeRemCreateTypes As Short
            Manual = 1
            ClosingYear = 2
        End Enum

        ''' <summary>
        ''' With no explicit values, NotExist is 0, ExistAndIsNotActor 1 and IsActor 2. A member
        ''' inserted above another shifts the numbers of all those after it.
        ''' </summary>
        Public Enum Partnerb2bState
            NotExist
            ExistAndIsNotActor
            IsActor
        End Enum

        Public Enum ReceivedTaxInvSource As Short
            EInvoicing = 1
            Email = 2
        End Enum

        ''' <summary>
        ''' Email is 2 in both this enum and ReceivedTaxInvSource, but 1 means B2B here and
        ''' EInvoicing there. Only matching numbers carry over between the two.
        ''' </summary>
        Public Enum ReceivedPOSource As Short
            B2B = 1
            Email = 2
        End Enum

        ''' <summary>
        ''' The square brackets only escape the identifiers. The members are still named Service and
        ''' Employee, with values 2 and 4.
        ''' </summary>
        Public Enum DirectoriesLogID As Byte
            Partner = 1
            [Service] = 2
            Material = 3
            [Employee] = 4
        End Enum

        ''' <summary>
        ''' The values are plain ordinals 0 to 7, not bit flags. OnlyIdent Or OnlyAnalytic1 gives 1
        ''' Or 2 = 3, which is OnlyAnalytic2, not IdentAndAnalytic1 (4). Combining members with Or
        ''' produces the wrong member, and SyntAcc is the 0 an unassigned variable holds.
        ''' </summary>
        Public Enum AccType As Byte
            SyntAcc = 0
            OnlyIdent = 1
            OnlyAnalytic1 = 2
            OnlyAnalytic2 = 3
            IdentAndAnalytic1 = 4
            IdentAndAnalytic2 = 5
            Analytic1AndAnalytic2 = 6
            IdentAnalytic1AndAnalytic2 = 7
        End Enum

#Region "WgSort"
        Public Const WGAllEmployees As String = "1"
        Public Const WGNotFiredEmployees As String = "2"
        Public Const WGFiredEmployees As String = "3"
        Public Const WGEmplListAsOfDateLable As String = "4"
#End Region
        Public Const LabourContract As String = "1"
        Public Const CivilContract As String = "2"

#Region "Address type"
        ''' <summary>
        ''' Region, Commune and Locality are ordinary constant names. The #Region directives
        ''' elsewhere in the class have nothing to do with the Region constant.
        ''' </summary>
        Public Const Region As String = "1"
        Public Const Commune As String = "2"
        Public Const Locality As String = "3"
#End Region

#Region "Passport Enums"
        Public Const IDPassport As String = "1"  ''Passport
        Public Const IDBirthCertificate As String = "2"  ''Birth certificate
        Public Const IDResidenceCertificate As String = "3"  ''Residence certificate
        Public Const IDTravelDocument As String = "4"  ''Travel document
        Public Const IDIdentificationCard As String = "5"  ''Identification card
        Public Const IDBiometricPassport As String = "6" ''Biometric passport
        Public Const IDRussianPassport As String = "7" '' Russian passport

        ''' <summary>
        ''' The GE identity codes renumber the first set. "1" is a passport above but an
        ''' identification card here, and "2" is a birth certificate above but a passport here, so a
        ''' code must be read with the set its record uses.
        ''' </summary>
        Public Const IDIdentificationCardGE As String = "1" ''Identification card
        Public Const IDPassportGE As String = "2"     ''Passport
        Public Const IDBirthCertificateGE As String = "3" ''Birth certificate
        Public Const IDForeignPassportGE As String = "4"  ''Foreign passport

#End Region

#Region "Other"

        ''' <summary>
        ''' Here "0" selects all fees and holds and "3" the non-system ones. The system code "9"
        ''' equals strFH9SysCode.
        ''' </summary>
        Public Const sNotSystemFeesAndHoldsView As String = "3"
        Public Const sFees As String = "1"
        Public Const sHolds As String = "2"
        Public Const sSystemFeesHolds As String = "9" ''9, 900-920
        Public Const sAllFeesHolds As String = "0"

        ' ''incomes
        Public Const sBaseIncome As String = "1"
        Public Const sCivilContractIncome As String = "2"
        Public Const sOtherIncome As String = "3"
        '' incomeTaxScale
        Public Const FirstIncomeTaxScale As String = "1"
        Public Const SecondIncomeTaxScale As String = "2"
        ''Piece item unit default value
        Public Const PieceItemUnitDefaultValue As String = "001"

        ''GE
        Public Const sBaseIncomeGE As String = "1"
        ''' <summary>
        ''' The GE income codes keep "1" for base income but use "7" for civil contracts and "6" for
        ''' other income, where the set above uses "2" and "3".
        ''' </summary>
        Public Const sCivilContractIncomeGE As String = "7"
        Public Const sOtherIncomeGE As String = "6"
        ''indHelpMode For FeeName combo box
        Public Enum FeeHoldType As Short
            ''' <summary>
            ''' The Short values equal the digit strings of sFees, sHolds and sSystemFeesHolds
            ''' above. CShort("9") gives 9, the value of FeeHoldType.sSystemFeesHolds.
            ''' </summary>
            sFees = 1
            sHolds = 2
            sSystemFeesHolds = 9 ''9, 900-920
        End Enum

        Public Const ByEmployer As String = "1"
        Public Const ByState As String = "2"

        ''' <summary>
        ''' Both series values are single characters outside ASCII. The source file must be saved in
        ''' an encoding that keeps them, or the compiled strings change.
        ''' </summary>
        Public Const InvoiceSeries As String = "Ա"
        Public Const AccDocSeries As String = "Բ"
#End Region

#Region "AvgMode"  '' not included/included/partially included
        ''' <summary>
        ''' Unlike most groups here, the codes start at "0". "0" is a real choice in this set, not
        ''' an unset marker.
        ''' </summary>
        Public Const AvgModeNotIncluded As String = "0"
        Public Const AvgModeIncluded As String = "1"
        Public Const AvgModePartiallyIncluded As String = "2"
#End Region

#Region "Social formulas"
        Public Const MandPensMandParticipantYear As Integer = 1974
        ''' <summary>
        ''' NotParticipant is "0", and the five participation codes that follow run "1" to "5" with
        ''' no gaps.
        ''' </summary>
        Public Const NotParticipant As String = "0"
        Public Const MandPensMandParticipant As String = "1"
        Public Const MandPensVolParticipant As String = "2"
        Public Const VolPensParticipate As String = "3"
        Public Const MandAndVolPensMandParticipant As String = "4"
        Public Const MandAndVolPensVolParticipant As String = "5"
#End Region

        Public Const PaymentTypesPayment As String = "1"
        Public Const PaymentTypesPrePayment As String = "2"

#Region "Fixed assets const"

        Public Const gLenFAInvCard As Short = 8 ' FAInventory Card, PassNum  length FAInventoryNumber
        Public Const gLenFAInvNum As Short = 12
        Public Const gLenFADepartment As Short = 3 ' Location,Doc Department length
        Public Const gLenFAType As Short = 3    ' FATypeCode length

        ''' <summary>
        ''' Three characters, the same length as each three-letter FA state code such as "PUR"
        ''' below.
        ''' </summary>
        Public Const gLenFAOpCode As Short = 3   ' OperationCode length
        Public Const gLenTaxInvoiceSerial As Short = 1   ' Tax invoice serial length 
        Public Const gLenTaxInvoiceNumber As Short = 10
        Public Const gLenTaxInvoiceType As Short = 1
        Public Const gLenExpType As Short = 1      ' ExpencitureType length

        Public Const gLenInvN As Short = 20  ' MassCollective INV number length
        Public Const gLenFASerialNum As Short = 20 ' FA serialnumber length
        Public Const gLenFABrand As Short = 20

        Public Const gLenMaker As Short = 50

        Public Const gLenFAGroup As Short = 2 ' FA group 
        Public Const LenFACaption As Short = 255 'FA documents have maximum caption length the docum has is from Partner and Department Codes

#Region "Fixed asset document state"

        ''FA state with LetterS -State letters of the FA

        Public Const FAPUR As String = "PUR" ''Purchased FA
        Public Const FAPIO As String = "PIO" ''Built FA
        Public Const FAAMT As String = "AMT" ''Amortizing FA
        Public Const FAMOV As String = "MOV" ''Moved FA
        Public Const FATMP As String = "TMP" ''Temporarily FA
        Public Const FARIO As String = "RIO" ''Reconstructed FA
        Public Const FAREC As String = "REC" ''Received FA
        Public Const FARVL As String = "RVL" ''Reevaluated FA
        Public Const FAPRT As String = "PRT" ''Partially sold FA
        Public Const FASTR As String = "STR" ''Status changed FA
        Public Const FAOFF As String = "OFF" ''Eliminated FA

        ''' <summary>
        ''' The folder codes cover four of the eleven three-letter state codes above: purchased,
        ''' built, temporary and eliminated. "9" is a separate code for the first three, not a
        ''' number computed from them.
        ''' </summary>
        Public Const FAStateFoldPUR As String = "1" ''Purchased FA
        Public Const FAStateFoldPIO As String = "2" ''Built FA
        Public Const FAStateFoldTMP As String = "3" ''Temporarily FA
        Public Const FAStateFoldOFF As String = "4" ''Eliminated FA
        Public Const FAStateFoldAllExceptOFF As String = "9" '' 1,2,3

#End Region

        ''' <summary>
        ''' With explicit values 1 to 3, each member equals the number of months its name says.
        ''' CShort(CheckMonthsForward.Two) gives 2.
        ''' </summary>
        Public Enum CheckMonthsForward As Short
            One = 1
            Two = 2
            Three = 3
        End Enum

#Region "parametric combo boxes for depreciation of FixAsset and for summary report"
        ''depreciation types
        Public Const FACalcFinancial As String = "1" ''Financial
        Public Const FACalcTax As String = "2" ''Tax
        Public Const FACalcDeferredIncome As String = "3" ''Deferred incomes

        ''Purchase modes                        '' used only for second control
        Public Const FAPurchaseModeOld As String = "1"           ''Old
        Public Const FAPurchaseModeDefIncDirectlyReceived As String = "2"   ''Considering deferred incomes - directly received
        Public Const FAPurchaseModeDefIncWithFinancialAid As String = "3"   ''Considering deferred incomes - purchased(including financial aid)

        ''For Summary Report:
        Public Const FAGroupByType As String = "1"
        Public Const FAGroupByState As String = "2"
        Public Const FAGroupByStateType As String = "3"

        ''For Template
        Public Const FA1Template As String = "1"
        ''' <summary>
        ''' FA3Template has the value "2", not "3". The digit in a template's name doesn't give its
        ''' code.
        ''' </summary>
        Public Const FA3Template As String = "2"

        ''For AmortizationDistr
        Public Const FAStockTakingList As String = "1"
        Public Const FACollationStatement As String = "2"
#End Region

#End Region

        ''' <summary>
        ''' Thirty-eight characters fit a GUID in braced text form: 32 hex digits, 4 hyphens and 2
        ''' braces.
        ''' </summary>
        Public Const gLenGuid As Short = 38 ' Maximal length of GUID is 38
        Public Const gLenBetweenDateAndDocNum As Double = 10  'length between docnum and FA type

#Region " CashDesk "
        ''' <summary>
        ''' Uses the same "001" as DefaultStorageCode, even though gLenCashDeskCode allows eight
        ''' characters.
        ''' </summary>
        Public Const DefaultCashDeskCode As String = "001"  ' Default Cash Desk code
        Public Const BodyIDForCashDeskCode As String = "Cash"    ' Default ConnectionID 
#End Region

        ''' <summary>
        ''' The five counts the digits of 000.00, three before the point and two after, not the
        ''' point itself.
        ''' </summary>
        Public Const LenPercent As Short = 5       ' Format length of percent: 000.00
        Public Const LenQuantity As Short = 13      ' format length of quantity: "###,###,##0.000"

        ''' <summary>
        ''' The view names are upper-case strings. A case-sensitive lookup must use them exactly as
        ''' written, including the spelling IBCORRECPONDENT.
        ''' </summary>
        Public Const AllDocsDataViewName As String = "ALLDOCUMENT"
        Public Const DeletedDocDataViewName As String = "DELETEDDOCUMENT"
        Public Const Like4_1DocsDataViewName As String = "DOCUMENT"
        Public Const MTDocsDataViewName As String = "MTDOCUMENT"
        Public Const QWDocsDataViewName As String = "QWDOCUMENT"
        Public Const FADocsDataViewName As String = "FADOCUMENT"
        Public Const FASystemAmortDocs As String = "FASYSAMORTDOCUMENT"
        Public Const WGDocsDataViewName As String = "WGDOCUMENT"
        Public Const WGPaymentsDataViewName As String = "WGPAYMENTS"
        Public Const HRDocsDataViewName As String = "HRDOCUMENT"
        Public Const IBCorrDocsDataViewName As String = "IBCORRECPONDENT"
        Public Const PurchaseDocsDataViewName As String = "PURCHASEDOC"

        ''' <summary>
        ''' Each draft name is its counterpart with DRAFT in front: ENTRIES becomes DRAFTENTRIES,
        ''' and ENTRIESPART becomes DRAFTENTRIESPART.
        ''' </summary>
        Public Const EntriesDataViewName As String = "ENTRIES"
        Public Const DraftEntriesDataViewName As String = "DRAFTENTRIES"
        Public Const EntriesPartDataViewName As String = "ENTRIESPART"
        Public Const DraftEntriesPartDataViewName As String = "DRAFTENTRIESPART"

        Public Const InvoicesDataViewName As String = "INVOICES"
        Public Const OnlyInvoicesDataViewName As String = "ONLYINVOICES"

        Public Const WriteOffTaxInvoicesDataViewName As String = "WRITEOFFTAXINVOICES"
        Public Const ReceivedTaxInvoicesDataViewName As String = "RECEIVEDTAXINVOICES"

        Public Const MTReturnBaseDocumentsDataViewName As String = "MTRETURNBASEDOCS"
        Public Const MTBaseDocumentsDataViewName As String = "MTBASEDOCS"
        Public Const ExpRepBaseCashInDocumentsDataViewName As String = "CASHINDOCS"

        Public Const ExpRepBaseCashOutDocumentsDataViewName As String = "CASHOUTDOCS"
        Public Const TransportationDocumentsDataViewName As String = "TRANSPORTATIONDOCS"
        Public Const ECRCheckDocsDataViewName As String = "ECRCHECKDOCS"
        Public Const PurchaseOrderDocsDataViewName As String = "PURCHASEORDERS"
        Public Const SentInvoicesForPaymentDataViewName As String = "SENTINVOICESFORPAYMENT"
        Public Const ReconciliationStatementsDataViewName As String = "RECONCILIATIONSTATEMENTS"
        Public Const WOrders_OneEmployee As String = "ONEEMPLOYEE"
        Public Const WOrders_AllEmployees As String = "ALLEMPLOYEES"
        Public Const WOrders_AllEmployeesExtended As String = "ALLEMPLOYEESEXTENDED"

        ''' <summary>
        ''' The leading space is part of the value. Text concatenated in front of it gets a
        ''' separating space without extra code.
        ''' </summary>
        Public Const HotKey_CreateBasedOnDoc As String = " Ctrl+Shift+Y"

        Public Const LenSupBookN As Short = 10
        Public Const LenSupBookPageN As Short = 6
        Public Const LenSupBookRowN As Short = 6

        'Calendar file name
        Public Const CalendarName As String = "CALENDAR.GE"

        ' ''error of entries engine
        Public Const ErrEntriesEngineLbl As String = "EntriesEngine"

        Public Const gLenShortDocType As Integer = 17
        Public Const gLenShortDocState As Integer = 11

        Public Const gRepNCOnly As String = "1"        ' 1 - NC
        Public Const gRepFCOnly As String = "2"         ' 2 - FC
        Public Const gRepNCAndFC As String = "3"         ' 3 - NC & FC 

        Public Const gCBImportedDocInsideRA As String = "1"
        Public Const gCBImportedDocOutsideRA As String = "2"

        Public Const sAccOnBalance As String = "1"
        Public Const sAccOffBalance As String = "2"
        Public Const sAccOnOffBalance As String = "3"

        Public Const TaxServiceURLAddress As String = "http://www.taxservice.am/tp3/invoice/definitions"

        Public Const MsgBoxTimeToLive As Integer = 15

        ''' <summary>
        ''' Both are ISO 4217 codes for the Russian ruble: RUR is the older one and RUB the current
        ''' one. A comparison against only one of them won't match data carrying the other.
        ''' </summary>
        Public Const RUR As String = "RUR"
        Public Const RUB As String = "RUB"

        Public Const DialogMaterialCodeWidth As Integer = 12
        Public Const GridMaterialCodeColWidth As Double = 125
        Public Const DialogServiceCodeWidth As Integer = 6
        Public Const GridServiceCodeColWidth As Double = 100

        Public Const DropBoxAppKey As String = "YOUR_DROPBOX_APP_KEY"

        ''' <summary>
        ''' The bounds are Decimal literals (the D suffix). The lower bound is negative, so a check
        ''' between the two admits discount percents below zero, down to -999.99, but nothing above
        ''' 100.
        ''' </summary>
        Public Const MinDiscountPercent As Decimal = -999.99D
        Public Const MaxDiscountPercent As Decimal = 100D
        Public Const InvoiceAgreeTotalDiffSum As Decimal = 1D

        ''' <summary>
        ''' Date literals between # signs are always read month first in VB, whatever the machine's
        ''' regional settings. These constants don't shift with culture.
        ''' </summary>
        Public Const OldIncomeTaxScaleDate As Date = #1/1/2013#
        Public Const NewIncomeTaxScaleDate As Date = #1/1/2018#
        Public Const MinDateForPriceList As Date = #1/1/2001#
        Public Const MinDateForWOrder As Date = #1/1/2001#
        Public Const PensionSystemDate As Date = #1/1/2014#
        Public Const NewWgMandatoryPercentCreateDate As Date = #7/1/2018#

        Public Const MTCleanUpAccuracy As Decimal = 1000D

#Region " For TaxInvoice"
        ''' <summary>
        ''' TaxInvoiceTypes (Integer) and TaxInvTypes (Short) are separate enums whose numbers
        ''' overlap. 2 is Received in the first and Excise in the second, so a stored number means
        ''' nothing without its enum.
        ''' </summary>
        Public Enum TaxInvoiceTypes
            WrittenOff = 1
            Received = 2
            ReturnBase = 3
        End Enum

        Public Enum TaxInvTypes As Short
            Goods = 1
            Excise = 2
            Service = 3

            AccDocGoods = 4
            AccDocServices = 5

            B2BDoc = 6
            CorrInv = 7
        End Enum

        ''' <summary>
        ''' There are no explicit values. Other is 0, the default of an unassigned variable, and
        ''' TBC, BG, PCB and CB follow as 1 to 4 in the order declared, so reordering the members
        ''' renumbers them.
        ''' </summary>
        Public Enum StatementXMLBankFormat
            Other
            TBC
            BG
            PCB
            CB
        End Enum

        Public Enum TaxInvoiceForms
            Special = 1
            FromTaxPayer = 2
            FromSupplier = 3
        End Enum

        Public Enum ReconciliationAccTypes
            CreditAccount = 1
            GivedPrePaymentAccount = 2
            DebetAccount = 3
            ReceivedPrePaymentAccount = 4
        End Enum

#End Region

#Region " For TaxInvoice rows "
        Public Enum SummaTypes As Short
            ''' <summary>
            ''' Unknown is 0, the value an unassigned SummaTypes variable holds before NCCSumm or
            ''' NCCVATSumm is set.
            ''' </summary>
            Unknown = 0
            NCCSumm = 1
            NCCVATSumm = 2
        End Enum
#End Region

#Region " For NC "
        Public Enum MTOverheadExpDistrType As Short
            Automatically = 1
            Manually = 2
        End Enum
#End Region

#Region "MT Rvl Op Types"

        Public Enum MTRvlPriceFormOpType As Short
            Coefficent = 1
            PriceList = 2
            DistrSum = 3
            Price = 4
        End Enum

#End Region

#Region "MT Rvl Distr Sum"

        Public Enum MTRvlDistrSumByType As Short
            Sum = 1
            Quantity = 2
            Coeff = 3
        End Enum

#End Region

#Region "ForEmployee"
        ''' <summary>
        ''' Constants declared in a Structure are Shared, so they are read as
        ''' CommonConst.FamilyMembers.Husband with no instance. The digits "1" to "9" each name one
        ''' relation.
        ''' </summary>
        Public Structure FamilyMembers
            Public Const Husband As String = "1"  ''Husband
            Public Const Wife As String = "2"    ''Wife
            Public Const Father As String = "3"  ''Father
            Public Const Mother As String = "4"  ''Mother
            Public Const Son As String = "5"    ''Son
            Public Const Daughter As String = "6"  ''Daughter
            Public Const Sister As String = "7"   ''Sister
            Public Const Brother As String = "8"   ''Brother
            Public Const Other As String = "9"    ''Other
        End Structure
#End Region

        ' ''Section G : Description Long values for RSGE  Export AS ClassCodeGr
        Public Structure RSGEExportAsMaterialNames
            Public Const ExportItemName As String = "1"
            Public Const ExportFullCaption As String = "2"
        End Structure

        Public Structure RSGEExportAsMaterialCodes
            Public Const ExportCode As String = "1"
            Public Const ExportBarCode As String = "2"
        End Structure

        Public Structure MinQty
            Public Const ShowMinQty As String = "1"
            Public Const ShowAll As String = "2"
        End Structure

        Public Structure ASECRCheckItemCode
            Public Const ItemCode As String = "1"
            Public Const ItemGroupCode As String = "2"
        End Structure

        Public Structure ASECRCheckItemName
            Public Const ItemName As String = "1"
            Public Const ItemFullName As String = "2"
            Public Const ItemDescr As String = "3"
            Public Const GroupName As String = "4"
        End Structure

        Public Structure ECRPrintMode
            Public Const Simple As String = "1"
            Public Const Goods As String = "2"
        End Structure

        ''' <summary>
        ''' Element names of the objects in an old Trade exchange file, as the client's import reads them.
        ''' </summary>
        Public Structure XMLImportObjects
            ''' <summary>
            ''' Every value repeats its constant's name exactly, so NameOf(XMLImportObjects.CashIn)
            ''' gives the same text as the constant. XML element names are case-sensitive, so the
            ''' casing of each value matters when matching elements.
            ''' </summary>
            Public Const MTInvoice As String = "MTInvoice"
            Public Const MTInvoiceGE As String = "MTInvoiceGE"
            Public Const MTInvoiceRetail As String = "MTInvoiceRetail"
            Public Const MTBill As String = "MTBill"
            Public Const MTBillGE As String = "MTBillGE"
            Public Const CashIn As String = "CashIn"
            Public Const CashOut As String = "CashOut"
            Public Const MTExpense As String = "MTExpense"
            Public Const MTMove As String = "MTMove"
            Public Const MTMoveGE As String = "MTMoveGE"
            Public Const MTIncome As String = "MTIncome"
            Public Const MTIncomeRetail As String = "MTIncomeRetail"
            Public Const MTIncomeGE As String = "MTIncomeGE"
            Public Const MTIncomeRetailGE As String = "MTIncomeRetailGE"
            Public Const MTOverheadExp As String = "MTOverheadExp"
            Public Const MTReturnFromCustomer As String = "MTReturnFromCustomer"
            Public Const MTComplectation As String = "MTComplectation"
            Public Const MTGroup As String = "MTGroup"
            Public Const MTomObjects As String = "MTomObjects"
            Public Const MTomObjectGE As String = "MTomObjectGE"
            Public Const MTComplectPart As String = "MTComplectPart"
            Public Const PartnerType As String = "PartnerType"
            Public Const Partner As String = "Partner"
        End Structure

    End Class

End Namespace
