' Exposes, through IAccountantExcelConnector, partner turnover and remainder figures split by
' analytic, company details, partner and unit lookups, session information, and imports of
' partners, settlement accounts, services and materials. The engine-backed functions share one
' gate sequence. They return 0 or an empty string when CalcMode is nonzero or IsConnected fails.
' Otherwise they call InitFormulaEngine and forward to MyCalcEngine, falling back to the same
' neutral value if initialisation fails. Omitted optional dates are filled from the shared globals
' gDateBegin, gDateEnd and gCurrentDate before forwarding. The import and edit methods instead
' build an Exchange object, run it inside a BOS transaction, and report through a Boolean plus
' mLastErrorMessage, which is cleared on success and holds the exception text on failure.
Imports System.Runtime.InteropServices
Imports Microsoft.VisualStudio.Tools.Applications.Runtime
Imports System.Windows.Forms
Imports System.Text.RegularExpressions
Imports Microsoft.Office.Interop
Imports System.Data.SqlClient
Imports QuataVik.Accountant.BusinessObjects
Imports AccountantGE.BusinessObjects
Imports QuataVik.Core
Partial Public Class AccountantExcelConnector : Implements IAccountantExcelConnector
    ''' <summary>
    ''' Forwards CurrCode, Partners and both analytics to the engine method of the same name and
    ''' returns its Decimal unchanged; the connector itself only gates the call and supplies default
    ''' period bounds.
    ''' </summary>
    Public Function CurPartTurnCrByAn2(
    ByVal CurrCode As String,
    ByVal Partners As String,
    ByVal Analytic2 As String,
    Optional ByVal Analytic1 As String = "",
    Optional ByVal StartDate As Object = Nothing,
    Optional ByVal EndDate As Object = Nothing,
    Optional ByVal SyntAccount As String = ""
) As Decimal Implements IAccountantExcelConnector.CurPartTurnCrByAn2
        ' CalcMode is tested before IsConnected, so when CalcMode is nonzero no connection check
        ' runs and the caller simply gets 0; the same order recurs in every engine-backed method
        ' below.
        If CalcMode <> 0 Then Return 0
        If Not IsConnected() Then Return 0

        ' InitFormulaEngine must return True before MyCalcEngine is touched; a False result drops
        ' to the neutral value instead of raising.
        If InitFormulaEngine() Then
            ' The engine takes SyntAccount before the dates, whereas this signature has it last,
            ' so the arguments are reordered here. An omitted StartDate arrives as Nothing and
            ' becomes gDateBegin, and an omitted EndDate becomes gDateEnd; a supplied value passes
            ' through still typed as Object. Example: CurPartTurnCrByAn2(cur, parts, an2) sends
            ' (cur, parts, an2, "", "", gDateBegin, gDateEnd).
            Return MyCalcEngine.CurPartTurnCrByAn2(CurrCode, Partners, Analytic2, Analytic1, SyntAccount, If(IsNothing(StartDate), gDateBegin, StartDate), If(IsNothing(EndDate), gDateEnd, EndDate))
        Else
            ' A caller cannot tell this fallback from a genuine zero result.
            Return CDec(0)
        End If
    End Function
    ''' <summary>
    ''' Same gate and default-period pattern as above, but Analytic1 is the required analytic and
    ''' goes to the engine third, ahead of the optional Analytic2.
    ''' </summary>
    Public Function CurPartTurnDbByAn1(
    ByVal CurrCode As String,
    ByVal Partners As String,
    ByVal Analytic1 As String,
    Optional ByVal Analytic2 As String = "",
    Optional ByVal StartDate As Object = Nothing,
    Optional ByVal EndDate As Object = Nothing,
    Optional ByVal SyntAccount As String = ""
) As Decimal Implements IAccountantExcelConnector.CurPartTurnDbByAn1
        If CalcMode <> 0 Then Return 0
        If Not IsConnected() Then Return 0

        If InitFormulaEngine() Then
            Return MyCalcEngine.CurPartTurnDbByAn1(CurrCode, Partners, Analytic1, Analytic2, SyntAccount, If(IsNothing(StartDate), gDateBegin, StartDate), If(IsNothing(EndDate), gDateEnd, EndDate))
        Else
            Return CDec(0)
        End If
    End Function
    ''' <summary>
    ''' Here Analytic2 is required and is passed third with the optional Analytic1 fourth, so
    ''' changing which analytic is required also swaps their positions in the engine call.
    ''' </summary>
    Public Function CurPartTurnDbByAn2(
    ByVal CurrCode As String,
    ByVal Partners As String,
    ByVal Analytic2 As String,
    Optional ByVal Analytic1 As String = "",
    Optional ByVal StartDate As Object = Nothing,
    Optional ByVal EndDate As Object = Nothing,
    Optional ByVal SyntAccount As String = ""
) As Decimal Implements IAccountantExcelConnector.CurPartTurnDbByAn2
        If CalcMode <> 0 Then Return 0
        If Not IsConnected() Then Return 0

        If InitFormulaEngine() Then
            Return MyCalcEngine.CurPartTurnDbByAn2(CurrCode, Partners, Analytic2, Analytic1, SyntAccount, If(IsNothing(StartDate), gDateBegin, StartDate), If(IsNothing(EndDate), gDateEnd, EndDate))
        Else
            Return CDec(0)
        End If
    End Function
    ''' <summary>
    ''' Remainder variants take a single RemDate instead of a period, and CurrCode is the last
    ''' optional parameter rather than the first required one as in the Cur-prefixed methods.
    ''' </summary>
    Public Function PartRemCrByAn1(
    ByVal Partners As String,
    ByVal Analytic1 As String,
    Optional ByVal Analytic2 As String = "",
    Optional ByVal RemDate As Object = Nothing,
    Optional ByVal SyntAccount As String = "",
    Optional ByVal CurrCode As String = ""
) As Decimal Implements IAccountantExcelConnector.PartRemCrByAn1
        If CalcMode <> 0 Then Return 0
        If Not IsConnected() Then Return 0

        If InitFormulaEngine() Then
            ' RemDate defaults to gCurrentDate, not to the period bounds, and SyntAccount is moved
            ' ahead of the date while CurrCode stays last. Example: PartRemCrByAn1(p, a1) sends
            ' (p, a1, "", "", gCurrentDate, "").
            Return MyCalcEngine.PartRemCrByAn1(Partners, Analytic1, Analytic2, SyntAccount, If(IsNothing(RemDate), gCurrentDate, RemDate), CurrCode)
        Else
            Return CDec(0)
        End If
    End Function
    ''' <summary>
    ''' Analytic2 is required here, so it is passed to the engine before the optional Analytic1.
    ''' </summary>
    Public Function PartRemCrByAn2(
    ByVal Partners As String,
    ByVal Analytic2 As String,
    Optional ByVal Analytic1 As String = "",
    Optional ByVal RemDate As Object = Nothing,
    Optional ByVal SyntAccount As String = "",
    Optional ByVal CurrCode As String = ""
) As Decimal Implements IAccountantExcelConnector.PartRemCrByAn2
        If CalcMode <> 0 Then Return 0
        If Not IsConnected() Then Return 0

        If InitFormulaEngine() Then
            Return MyCalcEngine.PartRemCrByAn2(Partners, Analytic2, Analytic1, SyntAccount, If(IsNothing(RemDate), gCurrentDate, RemDate), CurrCode)
        Else
            Return CDec(0)
        End If
    End Function
    ''' <summary>
    ''' Same shape as PartRemCrByAn1, forwarding to the Db engine method with Analytic1 first.
    ''' </summary>
    Public Function PartRemDbByAn1(
    ByVal Partners As String,
    ByVal Analytic1 As String,
    Optional ByVal Analytic2 As String = "",
    Optional ByVal RemDate As Object = Nothing,
    Optional ByVal SyntAccount As String = "",
    Optional ByVal CurrCode As String = ""
) As Decimal Implements IAccountantExcelConnector.PartRemDbByAn1
        If CalcMode <> 0 Then Return 0
        If Not IsConnected() Then Return 0

        If InitFormulaEngine() Then
            Return MyCalcEngine.PartRemDbByAn1(Partners, Analytic1, Analytic2, SyntAccount, If(IsNothing(RemDate), gCurrentDate, RemDate), CurrCode)
        Else
            Return CDec(0)
        End If
    End Function
    ''' <summary>
    ''' Same shape as PartRemCrByAn2, forwarding to the Db engine method with Analytic2 first.
    ''' </summary>
    Public Function PartRemDbByAn2(
    ByVal Partners As String,
    ByVal Analytic2 As String,
    Optional ByVal Analytic1 As String = "",
    Optional ByVal RemDate As Object = Nothing,
    Optional ByVal SyntAccount As String = "",
    Optional ByVal CurrCode As String = ""
) As Decimal Implements IAccountantExcelConnector.PartRemDbByAn2
        If CalcMode <> 0 Then Return 0
        If Not IsConnected() Then Return 0

        If InitFormulaEngine() Then
            Return MyCalcEngine.PartRemDbByAn2(Partners, Analytic2, Analytic1, SyntAccount, If(IsNothing(RemDate), gCurrentDate, RemDate), CurrCode)
        Else
            Return CDec(0)
        End If
    End Function
    ''' <summary>
    ''' Cur-prefixed remainder variants require CurrCode as the first argument and have no trailing
    ''' currency parameter.
    ''' </summary>
    Public Function CurPartRemCrByAn1(
    ByVal CurrCode As String,
    ByVal Partners As String,
    ByVal Analytic1 As String,
    Optional ByVal Analytic2 As String = "",
    Optional ByVal RemDate As Object = Nothing,
    Optional ByVal SyntAccount As String = ""
) As Decimal Implements IAccountantExcelConnector.CurPartRemCrByAn1
        If CalcMode <> 0 Then Return 0
        If Not IsConnected() Then Return 0

        If InitFormulaEngine() Then
            ' The engine receives SyntAccount before RemDate. Example: CurPartRemCrByAn1(cur, p,
            ' a1) sends (cur, p, a1, "", "", gCurrentDate).
            Return MyCalcEngine.CurPartRemCrByAn1(CurrCode, Partners, Analytic1, Analytic2, SyntAccount, If(IsNothing(RemDate), gCurrentDate, RemDate))
        Else
            Return CDec(0)
        End If
    End Function
    ''' <summary>
    ''' Analytic2 is required and forwarded before the optional Analytic1, with RemDate defaulting
    ''' to gCurrentDate.
    ''' </summary>
    Public Function CurPartRemCrByAn2(
    ByVal CurrCode As String,
    ByVal Partners As String,
    ByVal Analytic2 As String,
    Optional ByVal Analytic1 As String = "",
    Optional ByVal RemDate As Object = Nothing,
    Optional ByVal SyntAccount As String = ""
) As Decimal Implements IAccountantExcelConnector.CurPartRemCrByAn2
        If CalcMode <> 0 Then Return 0
        If Not IsConnected() Then Return 0

        If InitFormulaEngine() Then
            Return MyCalcEngine.CurPartRemCrByAn2(CurrCode, Partners, Analytic2, Analytic1, SyntAccount, If(IsNothing(RemDate), gCurrentDate, RemDate))
        Else
            Return CDec(0)
        End If
    End Function
    ''' <summary>
    ''' Debit counterpart of CurPartRemCrByAn1; argument order and the gCurrentDate default are
    ''' identical.
    ''' </summary>
    Public Function CurPartRemDbByAn1(
    ByVal CurrCode As String,
    ByVal Partners As String,
    ByVal Analytic1 As String,
    Optional ByVal Analytic2 As String = "",
    Optional ByVal RemDate As Object = Nothing,
    Optional ByVal SyntAccount As String = ""
) As Decimal Implements IAccountantExcelConnector.CurPartRemDbByAn1
        If CalcMode <> 0 Then Return 0
        If Not IsConnected() Then Return 0

        If InitFormulaEngine() Then
            Return MyCalcEngine.CurPartRemDbByAn1(CurrCode, Partners, Analytic1, Analytic2, SyntAccount, If(IsNothing(RemDate), gCurrentDate, RemDate))
        Else
            Return CDec(0)
        End If
    End Function
    ''' <summary>
    ''' Debit counterpart of CurPartRemCrByAn2; Analytic2 precedes Analytic1 in the engine call.
    ''' </summary>
    Public Function CurPartRemDbByAn2(
    ByVal CurrCode As String,
    ByVal Partners As String,
    ByVal Analytic2 As String,
    Optional ByVal Analytic1 As String = "",
    Optional ByVal RemDate As Object = Nothing,
    Optional ByVal SyntAccount As String = ""
) As Decimal Implements IAccountantExcelConnector.CurPartRemDbByAn2
        If CalcMode <> 0 Then Return 0
        If Not IsConnected() Then Return 0

        If InitFormulaEngine() Then
            Return MyCalcEngine.CurPartRemDbByAn2(CurrCode, Partners, Analytic2, Analytic1, SyntAccount, If(IsNothing(RemDate), gCurrentDate, RemDate))
        Else
            Return CDec(0)
        End If
    End Function
    ''' <summary>
    ''' Company lookups take no arguments and return the engine's string. Every failed gate yields
    ''' an empty string rather than 0, so text cells show blank instead of a number.
    ''' </summary>
    Public Function GetCompanyName() As String Implements IAccountantExcelConnector.GetCompanyName
        If CalcMode <> 0 Then Return ""
        If Not IsConnected() Then Return ""

        If InitFormulaEngine() Then
            Return MyCalcEngine.GetCompanyName()
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Identical gate to GetCompanyName; only the engine member differs.
    ''' </summary>
    Public Function GetCompanyAddress() As String Implements IAccountantExcelConnector.GetCompanyAddress
        If CalcMode <> 0 Then Return ""
        If Not IsConnected() Then Return ""

        If InitFormulaEngine() Then
            Return MyCalcEngine.GetCompanyAddress()
        Else
            Return ""
        End If
    End Function
    Public Function GetCompanyBussAddress() As String Implements IAccountantExcelConnector.GetCompanyBussAddress
        If CalcMode <> 0 Then Return ""
        If Not IsConnected() Then Return ""

        If InitFormulaEngine() Then
            Return MyCalcEngine.GetCompanyBussAddress()
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' The registration number and date are both returned as strings, so any date formatting is
    ''' whatever MyCalcEngine produces.
    ''' </summary>
    Public Function GetCompanyStateRegN() As String Implements IAccountantExcelConnector.GetCompanyStateRegN
        If CalcMode <> 0 Then Return ""
        If Not IsConnected() Then Return ""

        If InitFormulaEngine() Then
            Return MyCalcEngine.GetCompanyStateRegN()
        Else
            Return ""
        End If
    End Function
    Public Function GetCompanyStateRegDate() As String Implements IAccountantExcelConnector.GetCompanyStateRegDate
        If CalcMode <> 0 Then Return ""
        If Not IsConnected() Then Return ""

        If InitFormulaEngine() Then
            Return MyCalcEngine.GetCompanyStateRegDate()
        Else
            Return ""
        End If
    End Function
    Public Function GetCompanyPhone() As String Implements IAccountantExcelConnector.GetCompanyPhone
        If CalcMode <> 0 Then Return ""
        If Not IsConnected() Then Return ""

        If InitFormulaEngine() Then
            Return MyCalcEngine.GetCompanyPhone()
        Else
            Return ""
        End If
    End Function
    Public Function GetCompanyTIN() As String Implements IAccountantExcelConnector.GetCompanyTIN
        If CalcMode <> 0 Then Return ""
        If Not IsConnected() Then Return ""

        If InitFormulaEngine() Then
            Return MyCalcEngine.GetCompanyTIN()
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Manager and general-accountant name and post lookups follow the same empty-string gating.
    ''' </summary>
    Public Function GetCompanyManagerName() As String Implements IAccountantExcelConnector.GetCompanyManagerName
        If CalcMode <> 0 Then Return ""
        If Not IsConnected() Then Return ""

        If InitFormulaEngine() Then
            Return MyCalcEngine.GetCompanyManagerName()
        Else
            Return ""
        End If
    End Function
    Public Function GetCompanyManagerPost() As String Implements IAccountantExcelConnector.GetCompanyManagerPost
        If CalcMode <> 0 Then Return ""
        If Not IsConnected() Then Return ""

        If InitFormulaEngine() Then
            Return MyCalcEngine.GetCompanyManagerPost()
        Else
            Return ""
        End If
    End Function
    Public Function GetCompanyGenAccName() As String Implements IAccountantExcelConnector.GetCompanyGenAccName
        If CalcMode <> 0 Then Return ""
        If Not IsConnected() Then Return ""

        If InitFormulaEngine() Then
            Return MyCalcEngine.GetCompanyGenAccName()
        Else
            Return ""
        End If
    End Function
    Public Function GetCompanyGenAccPost() As String Implements IAccountantExcelConnector.GetCompanyGenAccPost
        If CalcMode <> 0 Then Return ""
        If Not IsConnected() Then Return ""

        If InitFormulaEngine() Then
            Return MyCalcEngine.GetCompanyGenAccPost()
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Returns the global gPrecision directly, with no CalcMode, connection or engine check, so it
    ''' still answers when the engine-backed functions return 0.
    ''' </summary>
    Public Function Precision() As Integer Implements IAccountantExcelConnector.Precision
        Return gPrecision
    End Function
    ''' <summary>
    ''' Like Precision, an ungated read of a global.
    ''' </summary>
    Public Function Divider() As Integer Implements IAccountantExcelConnector.Divider
        Return gDivider
    End Function
    ''' <summary>
    ''' Delegates to the String extension of the same name; no CalcMode or connection gate applies
    ''' to either conversion.
    ''' </summary>
    Public Function ToArmenianUnicode(ByVal msg As String) As String Implements IAccountantExcelConnector.ToArmenianUnicode
        Return msg.ToArmenianUnicode()
    End Function
    Public Function ToGeorgianUnicode(ByVal msg As String) As String Implements IAccountantExcelConnector.ToGeorgianUnicode
        Return msg.ToGeorgianUnicode()
    End Function
    ''' <summary>
    ''' Maps the gLang setting to a one-letter code: "1" gives "A", "2" gives "E", and any other
    ''' value, including an empty one, falls through to "G".
    ''' </summary>
    Public Function Lang() As String Implements IAccountantExcelConnector.Lang
        If gLang = "1" Then
            Return "A"
        ElseIf gLang = "2" Then
            Return "E"
        Else
            Return "G"
        End If
    End Function
    ''' <summary>
    ''' BOS is checked for Nothing before IsLoggedIn is read, so an absent session and a logged-out
    ''' session both give an empty string; CalcMode is not consulted.
    ''' </summary>
    Public Function UserName() As String Implements IAccountantExcelConnector.UserName
        If Not IsNothing(BOS) Then
            If BOS.IsLoggedIn Then
                Return BOS.UserName
            Else
                Return ""
            End If
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Same two-step check as UserName, returning the session's SqlServer value.
    ''' </summary>
    Public Function ServerName() As String Implements IAccountantExcelConnector.ServerName
        If Not IsNothing(BOS) Then
            If BOS.IsLoggedIn Then
                Return BOS.SqlServer
            Else
                Return ""
            End If
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Same two-step check, returning the session's DatabaseName.
    ''' </summary>
    Public Function DatabaseName() As String Implements IAccountantExcelConnector.DatabaseName
        If Not IsNothing(BOS) Then
            If BOS.IsLoggedIn Then
                Return BOS.DatabaseName
            Else
                Return ""
            End If
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' The IsFullName default of False is applied here, so the engine always receives an explicit
    ''' flag.
    ''' </summary>
    Public Function GetPartNameByCode(ByVal PartnerCode As String, Optional ByVal IsFullName As Boolean = False) As String Implements IAccountantExcelConnector.GetPartNameByCode
        If CalcMode <> 0 Then Return ""
        If Not IsConnected() Then Return ""

        If InitFormulaEngine() Then
            Return MyCalcEngine.GetPartNameByCode(PartnerCode, IsFullName)
        Else
            Return ""
        End If
    End Function
    Public Function GetPartCodeByTaxCode(ByVal TaxCode As String) As String Implements IAccountantExcelConnector.GetPartCodeByTaxCode
        If CalcMode <> 0 Then Return ""
        If Not IsConnected() Then Return ""

        If InitFormulaEngine() Then
            Return MyCalcEngine.GetPartCodeByTaxCode(TaxCode)
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Unlike the neighbouring partner lookups, this one skips InitFormulaEngine and calls
    ''' GetPartnerByPassport on BOS.CS() directly, so its result does not depend on engine
    ''' initialisation.
    ''' </summary>
    Public Function GetPartCodeByPassport(ByVal Passport As String) As String Implements IAccountantExcelConnector.GetPartCodeByPassport
        If CalcMode <> 0 Then Return ""
        If Not IsConnected() Then Return ""

        Return BOS.CS().GetPartnerByPassport(Passport)

    End Function

    Public Function GetPartCodeBySettlAcc(ByVal SettlAcc As String) As String Implements IAccountantExcelConnector.GetPartCodeBySettlAcc
        If CalcMode <> 0 Then Return ""
        If Not IsConnected() Then Return ""

        If InitFormulaEngine() Then
            Return MyCalcEngine.GetPartCodeBySettlAcc(SettlAcc)
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Also bypasses the formula engine and queries BOS.CS() directly after the usual CalcMode and
    ''' connection gates.
    ''' </summary>
    Public Function GetQntUnitCodeByName(ByVal UnitName As String) As String Implements IAccountantExcelConnector.GetQntUnitCodeByName
        If CalcMode <> 0 Then Return ""
        If Not IsConnected() Then Return ""

        Return BOS.CS().GetQntUnitCodeByName(UnitName)
    End Function
    ''' <summary>
    ''' Both expressions are evaluated by the caller before this method runs, since they arrive as
    ''' values; the method only picks one. When CalcMode is nonzero or the connection check fails it
    ''' returns 0 regardless of Condition. As a member named IIf, it takes precedence over the
    ''' Visual Basic IIf function for unqualified calls inside this class.
    ''' </summary>
    Public Function IIf(ByVal Condition As Boolean, ByVal ExpressionTrue As Object, ByVal ExpressionFalse As Object) As Object Implements IAccountantExcelConnector.IIf
        If CalcMode <> 0 Then Return 0
        If Not IsConnected() Then Return 0

        If Condition Then
            Return ExpressionTrue
        Else
            Return ExpressionFalse
        End If
    End Function
    ''' <summary>
    ''' Forwards FormulaCodes and a period to MyCalcEngine.f. Unlike the other period wrappers, it
    ''' converts the bounds to Date in the connector rather than passing Objects through.
    ''' </summary>
    Public Function f(ByVal FormulaCodes As String, Optional ByVal DateFirst As Object = Nothing, Optional ByVal DateLast As Object = Nothing) As Decimal Implements IAccountantExcelConnector.f
        If CalcMode <> 0 Then Return 0
        If Not IsConnected() Then Return 0

        If InitFormulaEngine() Then
            ' The If expression yields an Object that the assignment converts to Date, so a
            ' supplied argument must be convertible to a date or the conversion throws before the
            ' engine is reached.
            Dim d1 As Date = If(IsNothing(DateFirst), gDateBegin, DateFirst)
            Dim d2 As Date = If(IsNothing(DateLast), gDateEnd, DateLast)

            Return MyCalcEngine.f(FormulaCodes, d1, d2)
        Else
            Return CDec(0)
        End If
    End Function
    ''' <summary>
    ''' AsRound is the only engine wrapper with a non-neutral fallback: if InitFormulaEngine fails
    ''' it still rounds locally with the RoundAs extension. The CalcMode and connection gates still
    ''' return 0, so AsRound(12.345, 2) yields 0 when disconnected but a rounded value when only
    ''' engine initialisation fails.
    ''' </summary>
    Public Function AsRound(ByVal Number As Decimal, ByVal Precision As Integer) As Decimal Implements IAccountantExcelConnector.AsRound
        If CalcMode <> 0 Then Return 0
        If Not IsConnected() Then Return 0

        If InitFormulaEngine() Then
            Return MyCalcEngine.AsRound(Number, Precision)
        Else
            Return Number.RoundAs(Precision)
        End If
    End Function
    ''' <summary>
    ''' The period and current-date getters expose the same globals used above as defaults, with no
    ''' gating.
    ''' </summary>
    Public Function StartDate() As Date Implements IAccountantExcelConnector.StartDate
        Return gDateBegin
    End Function
    Public Function EndDate() As Date Implements IAccountantExcelConnector.EndDate
        Return gDateEnd
    End Function
    Public Function CurrentDate() As Date Implements IAccountantExcelConnector.CurrentDate
        Return gCurrentDate
    End Function


    ''' <summary>
    ''' Creates a partner from flat arguments in one call. It maps each argument onto a fresh
    ''' Exchange.Partner, parses the two optional date strings, and attaches at most one settlement
    ''' account. It then imports inside a BOS transaction. No CalcMode or connection gate runs
    ''' first; any failure surfaces through the catch.
    ''' </summary>
    Public Function ImportPartner(code As String, name As String, longName As String, type As String, foreign As Boolean, taxCode As String, vatPayer As Boolean, address As String, businessAddress As String, managerName As String, managerPosition As String, chiefAccountantName As String, chiefAccountantPosition As String, mainAIM As String, phone As String, email As String, stateRegister As String, passport As String, contract As String, contractDate As String, settlementAccount As String, saleDiscountPercent As Decimal, buyerAdditionalData As String, buyerShippingMethod As String, byWhomFio As String, authorizationNumber As String, authorizationDate As String) As Boolean Implements IAccountantExcelConnector.ImportPartner
        Try
            ' A new object is built on every call, so any property not assigned below keeps the
            ' Exchange.Partner default.
            Dim exchPartner As New Exchange.Partner()
            exchPartner.Code = code
            exchPartner.Name = name
            exchPartner.LongName = longName
            exchPartner.Type = type
            exchPartner.Foreign = foreign
            exchPartner.TaxCode = taxCode
            exchPartner.VATPayer = vatPayer
            exchPartner.Address = address
            exchPartner.BusinessAddress = businessAddress
            exchPartner.ManagerName = managerName
            exchPartner.ManagerPosition = managerPosition
            exchPartner.ChiefAccountantName = chiefAccountantName
            exchPartner.ChiefAccountantPosition = chiefAccountantPosition
            exchPartner.MainAim = mainAIM
            exchPartner.Phone = phone
            exchPartner.Email = email
            exchPartner.StateRegister = stateRegister
            exchPartner.Passport = passport
            exchPartner.Contract = contract
            ' Trimming before IsDate and CDate means padding around a date does not cause a
            ' rejection. A blank or unparseable value such as "abc" leaves ContractDate unset
            ' without raising.
            If (Not String.IsNullOrWhiteSpace(contractDate)) AndAlso IsDate(contractDate.Trim()) Then
                exchPartner.ContractDate = CDate(contractDate.Trim())
            End If
            exchPartner.SaleDiscountPercent = saleDiscountPercent
            exchPartner.BuyerAdditionalData = buyerAdditionalData
            exchPartner.BuyerShippingMethod = buyerShippingMethod
            exchPartner.ByWhomFIO = byWhomFio
            exchPartner.AuthorizationNumber = authorizationNumber
            ' Same rule as ContractDate: invalid or blank text is skipped silently rather than
            ' failing the import.
            If (Not String.IsNullOrWhiteSpace(authorizationDate)) AndAlso IsDate(authorizationDate.Trim()) Then
                exchPartner.AuthorizationDate = CDate(authorizationDate.Trim())
            End If
            ' A non-blank account creates a one-element list whose entry is named from
            ' Resources.SettlementAccount; a blank value leaves SettlementAccounts untouched, so
            ' no account is added.
            If (Not String.IsNullOrWhiteSpace(settlementAccount)) Then
                exchPartner.SettlementAccounts = New List(Of Exchange.PartnerSettlementAccount)()
                Dim exchSettlementAcc As New Exchange.PartnerSettlementAccount()
                exchSettlementAcc.Account = settlementAccount
                exchSettlementAcc.Name = Resources.SettlementAccount
                exchPartner.SettlementAccounts.Add(exchSettlementAcc)
            End If
            ' The import runs inside an explicit transaction, so a partial write is rolled back in
            ' the catch below.
            BOS.BeginTrans()
            ' ImportMode.PreserveState is passed; what that mode keeps is decided inside
            ' Exchange.Partner.Import.
            exchPartner.Import(BOS, QuataVik.Core.Exchange.ImportMode.PreserveState)
            BOS.CommitTrans()
            ' Clearing the message on success keeps an earlier failure's text from being read as
            ' belonging to this call.
            mLastErrorMessage = String.Empty
            Return True
        Catch ex As Exception
            ' The rollback precedes recording the message, and False is returned instead of
            ' rethrowing, so callers must check the Boolean and then mLastErrorMessage.
            BOS.RollBackTrans()
            mLastErrorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike ImportPartner, foreign, vatPayer and saleDiscountPercent arrive as strings. They are
    ''' not set on the object but handed straight to Exchange.Partner.Edit. No settlement account is
    ''' built here.
    ''' </summary>
    Public Function EditPartner(code As String, name As String, longName As String, type As String, foreign As String, taxCode As String, vatPayer As String, address As String, businessAddress As String, managerName As String, managerPosition As String, chiefAccountantName As String, chiefAccountantPosition As String, mainAIM As String, phone As String, email As String, stateRegister As String, passport As String, contract As String, contractDate As String, saleDiscountPercent As String, buyerAdditionalData As String, buyerShippingMethod As String, byWhomFio As String, authorizationNumber As String, authorizationDate As String) As Boolean Implements IAccountantExcelConnector.EditPartner
        Try
            Dim exchPartner As New Exchange.Partner()
            exchPartner.Code = code
            exchPartner.Name = name
            exchPartner.LongName = longName
            exchPartner.Type = type
            exchPartner.TaxCode = taxCode
            exchPartner.Address = address
            exchPartner.BusinessAddress = businessAddress
            exchPartner.ManagerName = managerName
            exchPartner.ManagerPosition = managerPosition
            exchPartner.ChiefAccountantName = chiefAccountantName
            exchPartner.ChiefAccountantPosition = chiefAccountantPosition
            exchPartner.MainAim = mainAIM
            exchPartner.Phone = phone
            exchPartner.Email = email
            exchPartner.StateRegister = stateRegister
            exchPartner.Passport = passport
            exchPartner.Contract = contract
            ' Dates follow the same trim-and-IsDate rule as in ImportPartner; invalid text leaves
            ' the property at its default.
            If (Not String.IsNullOrWhiteSpace(contractDate)) AndAlso IsDate(contractDate.Trim()) Then
                exchPartner.ContractDate = CDate(contractDate.Trim())
            End If
            exchPartner.BuyerAdditionalData = buyerAdditionalData
            exchPartner.BuyerShippingMethod = buyerShippingMethod
            exchPartner.ByWhomFIO = byWhomFio
            exchPartner.AuthorizationNumber = authorizationNumber
            If (Not String.IsNullOrWhiteSpace(authorizationDate)) AndAlso IsDate(authorizationDate.Trim()) Then
                exchPartner.AuthorizationDate = CDate(authorizationDate.Trim())
            End If
            BOS.BeginTrans()
            ' Edit receives the three raw strings, so any conversion or blank handling for them
            ' happens there, not in the connector.
            exchPartner.Edit(BOS, foreign, vatPayer, saleDiscountPercent)
            BOS.CommitTrans()
            mLastErrorMessage = String.Empty
            Return True
        Catch ex As Exception
            BOS.RollBackTrans()
            mLastErrorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds one settlement account to an existing partner identified only by PartnerCode, using the
    ''' same transaction and mLastErrorMessage convention as the other imports.
    ''' </summary>
    Public Function ImportPartSettlementAccount(PartnerCode As String, AccCode As String, AccName As String, IsDefault As Boolean) As Boolean Implements IAccountantExcelConnector.ImportPartSettlementAccount
        Try
            ' Only Code is set because ImportSettlAcc takes the account code, name and default
            ' flag as separate arguments.
            Dim Partner As New Exchange.Partner()
            Partner.Code = PartnerCode
            BOS.BeginTrans()
            Partner.ImportSettlAcc(BOS, AccCode, AccName, IsDefault)
            BOS.CommitTrans()
            mLastErrorMessage = ""
            Return True
        Catch ex As Exception
            BOS.RollBackTrans()
            mLastErrorMessage = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Maps the service arguments onto a new Exchange.Service and imports it transactionally;
    ''' SyntAcc is stored in the Acc property.
    ''' </summary>
    Public Function ImportService(Code As String, Name As String, LongName As String, Unit As String, SyntAcc As String, Price As Decimal, RetailPrice As Decimal, CurrCode As String, CurrPrice As Decimal, BarCode As String, VAT As Boolean) As Boolean Implements IAccountantExcelConnector.ImportService
        Try
            Dim p As New Exchange.Service()
            p.Code = Code
            p.Name = Name
            p.LongName = LongName
            p.Unit = Unit
            p.Acc = SyntAcc
            p.Price = Price
            p.CurrencyCode = CurrCode
            p.CurrencyPrice = CurrPrice
            p.BarCode = BarCode
            p.VAT = VAT
            BOS.BeginTrans()
            ' ImportMode.PreserveState is used, as for partners and materials.
            p.Import(BOS, QuataVik.Core.Exchange.ImportMode.PreserveState)
            BOS.CommitTrans()
            mLastErrorMessage = ""
            Return True
        Catch ex As Exception
            BOS.RollBackTrans()
            mLastErrorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps the material arguments onto a new Exchange.Material, including the sale income, retail
    ''' income and expense accounts, and imports it with PreserveState inside a transaction,
    ''' reporting through the Boolean and mLastErrorMessage.
    ''' </summary>
    Public Function ImportMaterial(Code As String, Name As String, LongName As String, Unit As String, Group As String, CPACode As String, SyntAcc As String, MTSaleIncomeAcc As String, MTRetailSaleIncomeAcc As String, MTSaleExpenseAcc As String, ExpMethod As String, Description As String, BarCode As String, Price As Decimal, RetailPrice As Decimal, CurrCode As String, CurrPrice As Decimal, VAT As Boolean, EcoFeeRate As Decimal, Coeff As Decimal, MinQty As Decimal, MaxQty As Decimal, ExternalCode As String) As Boolean Implements IAccountantExcelConnector.ImportMaterial
        Try
            Dim p As New Exchange.Material()
            p.Code = Code
            p.Name = Name
            p.LongName = LongName
            p.Unit = Unit
            p.Group = Group
            ' SyntAcc becomes the material's Acc, as in ImportService, while the three MT accounts
            ' keep their own properties.
            p.Acc = SyntAcc
            p.MTSaleIncomeAcc = MTSaleIncomeAcc
            p.MTRetailSaleIncomeAcc = MTRetailSaleIncomeAcc
            p.MTSaleExpenseAcc = MTSaleExpenseAcc
            p.ExpMethod = ExpMethod
            p.Description = Description
            p.BarCode = BarCode
            p.ExternalCode = ExternalCode
            p.VAT = VAT
            p.Price = Price
            p.MinQTY = MinQty
            p.MaxQTY = MaxQty
            p.CPACode = CPACode
            p.CurrencyCode = CurrCode
            p.CurrencyPrice = CurrPrice
            p.Coeff = Coeff
            ' The transaction covers only the Import call, since the property assignments above
            ' touch no database state.
            BOS.BeginTrans()
            p.Import(BOS, QuataVik.Core.Exchange.ImportMode.PreserveState)
            BOS.CommitTrans()
            mLastErrorMessage = ""
            Return True
        Catch ex As Exception
            BOS.RollBackTrans()
            mLastErrorMessage = ex.Message
            Return False
        End Try
    End Function

End Class
