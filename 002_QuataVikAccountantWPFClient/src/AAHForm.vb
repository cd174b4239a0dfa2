' Builds the data behind one printed form. The constructor creates a formula engine for the given
' period and registers it with the business objects server. It then evaluates every formula whose
' code begins with "06/" and stores each nonzero result, as formatted text, in the string property
' whose name echoes that code. It also splits the period's last date into single year, month and
' day digits, and the tax code into eight single characters. Everything happens in the
' constructor, so an instance holds a fixed snapshot of the period passed in.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core
Imports QuataVik.Core.UI.Language
Imports QuataVik.Core.Common


''' <summary>
''' Holds only strings, so a consumer can show each value as it stands; none of the setters validate
''' or transform what they receive.
''' </summary>
Public Class AAHForm

    ''' <summary>
    ''' Each value field starts as an empty string. It stays empty when its formula is missing,
    ''' evaluates to zero, or is never reached, so blank and zero look the same to a reader of the
    ''' properties.
    ''' </summary>
    Private _F06_0800a As String = ""
    Public Property F06_0800a() As String
        Get
            Return _F06_0800a
        End Get
        Set(ByVal Value As String)
            _F06_0800a = Value
        End Set
    End Property
    Private _F06_0810a As String = ""
    Public Property F06_0810a() As String
        Get
            Return _F06_0810a
        End Get
        Set(ByVal Value As String)
            _F06_0810a = Value
        End Set
    End Property
    Private _F06_0820a As String = ""
    Public Property F06_0820a() As String
        Get
            Return _F06_0820a
        End Get
        Set(ByVal Value As String)
            _F06_0820a = Value
        End Set
    End Property
    Private _F06_0830a As String = ""
    Public Property F06_0830a() As String
        Get
            Return _F06_0830a
        End Get
        Set(ByVal Value As String)
            _F06_0830a = Value
        End Set
    End Property
    Private _F06_0900a As String = ""
    Public Property F06_0900a() As String
        Get
            Return _F06_0900a
        End Get
        Set(ByVal Value As String)
            _F06_0900a = Value
        End Set
    End Property
    Private _F06_1010a As String = ""
    Public Property F06_1010a() As String
        Get
            Return _F06_1010a
        End Get
        Set(ByVal Value As String)
            _F06_1010a = Value
        End Set
    End Property
    Private _F06_1020a As String = ""
    Public Property F06_1020a() As String
        Get
            Return _F06_1020a
        End Get
        Set(ByVal Value As String)
            _F06_1020a = Value
        End Set
    End Property
    Private _F06_1100a As String = ""
    Public Property F06_1100a() As String
        Get
            Return _F06_1100a
        End Get
        Set(ByVal Value As String)
            _F06_1100a = Value
        End Set
    End Property
    ''' <summary>
    ''' Codes ending in "a" and "b" are stored in separate properties. Each Select Case branch below
    ''' writes to exactly one of them.
    ''' </summary>
    Private _F06_1100b As String = ""
    Public Property F06_1100b() As String
        Get
            Return _F06_1100b
        End Get
        Set(ByVal Value As String)
            _F06_1100b = Value
        End Set
    End Property
    Private _F06_1110a As String = ""
    Public Property F06_1110a() As String
        Get
            Return _F06_1110a
        End Get
        Set(ByVal Value As String)
            _F06_1110a = Value
        End Set
    End Property
    Private _F06_1110b As String = ""
    Public Property F06_1110b() As String
        Get
            Return _F06_1110b
        End Get
        Set(ByVal Value As String)
            _F06_1110b = Value
        End Set
    End Property
    Private _F06_1200a As String = ""
    Public Property F06_1200a() As String
        Get
            Return _F06_1200a
        End Get
        Set(ByVal Value As String)
            _F06_1200a = Value
        End Set
    End Property
    Private _F06_1200b As String = ""
    Public Property F06_1200b() As String
        Get
            Return _F06_1200b
        End Get
        Set(ByVal Value As String)
            _F06_1200b = Value
        End Set
    End Property
    ''' <summary>
    ''' No matching "a" property exists for 1300 or 1310. A formula coded "06/1300a" or "06/1310a"
    ''' would still be evaluated but would match no Case and be dropped.
    ''' </summary>
    Private _F06_1300b As String = ""
    Public Property F06_1300b() As String
        Get
            Return _F06_1300b
        End Get
        Set(ByVal Value As String)
            _F06_1300b = Value
        End Set
    End Property
    Private _F06_1310b As String = ""
    Public Property F06_1310b() As String
        Get
            Return _F06_1310b
        End Get
        Set(ByVal Value As String)
            _F06_1310b = Value
        End Set
    End Property
    Private _F06_1400a As String = ""
    Public Property F06_1400a() As String
        Get
            Return _F06_1400a
        End Get
        Set(ByVal Value As String)
            _F06_1400a = Value
        End Set
    End Property
    Private _F06_1400b As String = ""
    Public Property F06_1400b() As String
        Get
            Return _F06_1400b
        End Get
        Set(ByVal Value As String)
            _F06_1400b = Value
        End Set
    End Property
    Private _F06_1500a As String = ""
    Public Property F06_1500a() As String
        Get
            Return _F06_1500a
        End Get
        Set(ByVal Value As String)
            _F06_1500a = Value
        End Set
    End Property
    Private _F06_1500b As String = ""
    Public Property F06_1500b() As String
        Get
            Return _F06_1500b
        End Get
        Set(ByVal Value As String)
            _F06_1500b = Value
        End Set
    End Property
    Private _F06_1600a As String = ""
    Public Property F06_1600a() As String
        Get
            Return _F06_1600a
        End Get
        Set(ByVal Value As String)
            _F06_1600a = Value
        End Set
    End Property
    Private _F06_1600b As String = ""
    Public Property F06_1600b() As String
        Get
            Return _F06_1600b
        End Get
        Set(ByVal Value As String)
            _F06_1600b = Value
        End Set
    End Property
    Private _F06_1610b As String = ""
    Public Property F06_1610b() As String
        Get
            Return _F06_1610b
        End Get
        Set(ByVal Value As String)
            _F06_1610b = Value
        End Set
    End Property
    ''' <summary>
    ''' The 1620 pair gets values only; unlike 1621 through 1625, no caption property is filled for
    ''' it.
    ''' </summary>
    Private _F06_1620a As String = ""
    Public Property F06_1620a() As String
        Get
            Return _F06_1620a
        End Get
        Set(ByVal Value As String)
            _F06_1620a = Value
        End Set
    End Property
    Private _F06_1620b As String = ""
    Public Property F06_1620b() As String
        Get
            Return _F06_1620b
        End Get
        Set(ByVal Value As String)
            _F06_1620b = Value
        End Set
    End Property
    Private _F06_1621a As String = ""
    Public Property F06_1621a() As String
        Get
            Return _F06_1621a
        End Get
        Set(ByVal Value As String)
            _F06_1621a = Value
        End Set
    End Property
    Private _F06_1621b As String = ""
    Public Property F06_1621b() As String
        Get
            Return _F06_1621b
        End Get
        Set(ByVal Value As String)
            _F06_1621b = Value
        End Set
    End Property
    Private _F06_1622a As String = ""
    Public Property F06_1622a() As String
        Get
            Return _F06_1622a
        End Get
        Set(ByVal Value As String)
            _F06_1622a = Value
        End Set
    End Property
    Private _F06_1622b As String = ""
    Public Property F06_1622b() As String
        Get
            Return _F06_1622b
        End Get
        Set(ByVal Value As String)
            _F06_1622b = Value
        End Set
    End Property
    Private _F06_1623a As String = ""
    Public Property F06_1623a() As String
        Get
            Return _F06_1623a
        End Get
        Set(ByVal Value As String)
            _F06_1623a = Value
        End Set
    End Property
    Private _F06_1623b As String = ""
    Public Property F06_1623b() As String
        Get
            Return _F06_1623b
        End Get
        Set(ByVal Value As String)
            _F06_1623b = Value
        End Set
    End Property
    Private _F06_1624a As String = ""
    Public Property F06_1624a() As String
        Get
            Return _F06_1624a
        End Get
        Set(ByVal Value As String)
            _F06_1624a = Value
        End Set
    End Property
    Private _F06_1624b As String = ""
    Public Property F06_1624b() As String
        Get
            Return _F06_1624b
        End Get
        Set(ByVal Value As String)
            _F06_1624b = Value
        End Set
    End Property
    Private _F06_1625a As String = ""
    Public Property F06_1625a() As String
        Get
            Return _F06_1625a
        End Get
        Set(ByVal Value As String)
            _F06_1625a = Value
        End Set
    End Property
    Private _F06_1625b As String = ""
    Public Property F06_1625b() As String
        Get
            Return _F06_1625b
        End Get
        Set(ByVal Value As String)
            _F06_1625b = Value
        End Set
    End Property
    ''' <summary>
    ''' The 1630 through 1900 pairs get values only, with no captions.
    ''' </summary>
    Private _F06_1630a As String = ""
    Public Property F06_1630a() As String
        Get
            Return _F06_1630a
        End Get
        Set(ByVal Value As String)
            _F06_1630a = Value
        End Set
    End Property
    Private _F06_1630b As String = ""
    Public Property F06_1630b() As String
        Get
            Return _F06_1630b
        End Get
        Set(ByVal Value As String)
            _F06_1630b = Value
        End Set
    End Property
    Private _F06_1700a As String = ""
    Public Property F06_1700a() As String
        Get
            Return _F06_1700a
        End Get
        Set(ByVal Value As String)
            _F06_1700a = Value
        End Set
    End Property
    Private _F06_1700b As String = ""
    Public Property F06_1700b() As String
        Get
            Return _F06_1700b
        End Get
        Set(ByVal Value As String)
            _F06_1700b = Value
        End Set
    End Property
    Private _F06_1800a As String = ""
    Public Property F06_1800a() As String
        Get
            Return _F06_1800a
        End Get
        Set(ByVal Value As String)
            _F06_1800a = Value
        End Set
    End Property
    Private _F06_1800b As String = ""
    Public Property F06_1800b() As String
        Get
            Return _F06_1800b
        End Get
        Set(ByVal Value As String)
            _F06_1800b = Value
        End Set
    End Property
    Private _F06_1900a As String = ""
    Public Property F06_1900a() As String
        Get
            Return _F06_1900a
        End Get
        Set(ByVal Value As String)
            _F06_1900a = Value
        End Set
    End Property
    Private _F06_1900b As String = ""
    Public Property F06_1900b() As String
        Get
            Return _F06_1900b
        End Get
        Set(ByVal Value As String)
            _F06_1900b = Value
        End Set
    End Property
    ''' <summary>
    ''' The 1621 to 1625 caption properties are each written by both the "a" and the "b" branch,
    ''' with the formula's Caption. When both formulas are nonzero, the one later in the Formulas
    ''' list decides the stored caption. When both are zero, the caption stays empty.
    ''' </summary>
    Private _F06_1621Name As String = ""
    Public Property F06_1621Name() As String
        Get
            Return _F06_1621Name
        End Get
        Set(ByVal Value As String)
            _F06_1621Name = Value
        End Set
    End Property
    Private _F06_1622Name As String = ""
    Public Property F06_1622Name() As String
        Get
            Return _F06_1622Name
        End Get
        Set(ByVal Value As String)
            _F06_1622Name = Value
        End Set
    End Property
    Private _F06_1623Name As String = ""
    Public Property F06_1623Name() As String
        Get
            Return _F06_1623Name
        End Get
        Set(ByVal Value As String)
            _F06_1623Name = Value
        End Set
    End Property
    Private _F06_1624Name As String = ""
    Public Property F06_1624Name() As String
        Get
            Return _F06_1624Name
        End Get
        Set(ByVal Value As String)
            _F06_1624Name = Value
        End Set
    End Property
    Private _F06_1625Name As String = ""
    Public Property F06_1625Name() As String
        Get
            Return _F06_1625Name
        End Get
        Set(ByVal Value As String)
            _F06_1625Name = Value
        End Set
    End Property
    ''' <summary>
    ''' The 0810 to 0830 captions are written only from the "a" formulas and only when those
    ''' evaluate to nonzero.
    ''' </summary>
    Private _F06_0810Name As String = ""
    Public Property F06_0810Name() As String
        Get
            Return _F06_0810Name
        End Get
        Set(ByVal Value As String)
            _F06_0810Name = Value
        End Set
    End Property
    Private _F06_0820Name As String = ""
    Public Property F06_0820Name() As String
        Get
            Return _F06_0820Name
        End Get
        Set(ByVal Value As String)
            _F06_0820Name = Value
        End Set
    End Property
    Private _F06_0830Name As String = ""
    Public Property F06_0830Name() As String
        Get
            Return _F06_0830Name
        End Get
        Set(ByVal Value As String)
            _F06_0830Name = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds the text DateToSymbol produces for the engine's last date with the flags False and
    ''' True. It is filled once in the constructor and never changes afterwards.
    ''' </summary>
    Private _DocDateToSymbol As String = ""
    Public Property DocDateToSymbol() As String
        Get
            Return _DocDateToSymbol
        End Get
        Set(ByVal Value As String)
            _DocDateToSymbol = Value
        End Set
    End Property

    ''' <summary>
    ''' Company name, address and phone are plain pass-throughs from the server parameters, read
    ''' once at construction.
    ''' </summary>
    Private _CompanyName As String = ""
    Public Property CompanyName() As String
        Get
            Return _CompanyName
        End Get
        Set(ByVal Value As String)
            _CompanyName = Value
        End Set
    End Property
    Private _Address As String = ""
    Public Property Address() As String
        Get
            Return _Address
        End Get
        Set(ByVal Value As String)
            _Address = Value
        End Set
    End Property
    Private _Phone As String = ""
    Public Property Phone() As String
        Get
            Return _Phone
        End Get
        Set(ByVal Value As String)
            _Phone = Value
        End Set
    End Property
    ''' <summary>
    ''' TaxCode01 to TaxCode08 each hold one character of TaxCode, in order from position 0 to
    ''' position 7.
    ''' </summary>
    Private _TaxCode01 As String = ""
    Public Property TaxCode01() As String
        Get
            Return _TaxCode01
        End Get
        Set(ByVal Value As String)
            _TaxCode01 = Value
        End Set
    End Property
    Private _TaxCode02 As String = ""
    Public Property TaxCode02() As String
        Get
            Return _TaxCode02
        End Get
        Set(ByVal Value As String)
            _TaxCode02 = Value
        End Set
    End Property

    Private _TaxCode03 As String = ""
    Public Property TaxCode03() As String
        Get
            Return _TaxCode03
        End Get
        Set(ByVal Value As String)
            _TaxCode03 = Value
        End Set
    End Property
    Private _TaxCode04 As String = ""
    Public Property TaxCode04() As String
        Get
            Return _TaxCode04
        End Get
        Set(ByVal Value As String)
            _TaxCode04 = Value
        End Set
    End Property
    Private _TaxCode05 As String = ""
    Public Property TaxCode05() As String
        Get
            Return _TaxCode05
        End Get
        Set(ByVal Value As String)
            _TaxCode05 = Value
        End Set
    End Property
    Private _TaxCode06 As String = ""
    ''' <summary>
    ''' Backing field for TaxCode07, whose property is declared further down, after TaxCode08. The
    ''' declaration order has no effect on behaviour.
    ''' </summary>
    Private _TaxCode07 As String = ""
    Public Property TaxCode06() As String
        Get
            Return _TaxCode06
        End Get
        Set(ByVal Value As String)
            _TaxCode06 = Value
        End Set
    End Property
    Private _TaxCode08 As String = ""
    Public Property TaxCode08() As String
        Get
            Return _TaxCode08
        End Get
        Set(ByVal Value As String)
            _TaxCode08 = Value
        End Set
    End Property
    Public Property TaxCode07() As String
        Get
            Return _TaxCode07
        End Get
        Set(ByVal Value As String)
            _TaxCode07 = Value
        End Set
    End Property
    ''' <summary>
    ''' Holds the whole tax code after LeftAlign(8). The eight single-character properties are cut
    ''' from this value, not from the raw parameter.
    ''' </summary>
    Private _TaxCode As String = ""
    Public Property TaxCode() As String
        Get
            Return _TaxCode
        End Get
        Set(ByVal Value As String)
            _TaxCode = Value
        End Set
    End Property
    ''' <summary>
    ''' Year01 to Year04 are characters 0 to 3 of DocDate, taken one per property.
    ''' </summary>
    Private _Year01 As String = ""
    Public Property Year01() As String
        Get
            Return _Year01
        End Get
        Set(ByVal Value As String)
            _Year01 = Value
        End Set
    End Property
    Private _Year02 As String = ""
    Public Property Year02() As String
        Get
            Return _Year02
        End Get
        Set(ByVal Value As String)
            _Year02 = Value
        End Set
    End Property
    Private _Year03 As String = ""
    Public Property Year03() As String
        Get
            Return _Year03
        End Get
        Set(ByVal Value As String)
            _Year03 = Value
        End Set
    End Property
    Private _Year04 As String = ""
    Public Property Year04() As String
        Get
            Return _Year04
        End Get
        Set(ByVal Value As String)
            _Year04 = Value
        End Set
    End Property
    ''' <summary>
    ''' Month01 and Month02 are filled only for short periods, as decided by the DateDiff test in
    ''' the constructor. For longer periods they stay empty and Quarter is filled instead, so at
    ''' most one of the two representations is ever set.
    ''' </summary>
    Private _Month01 As String = ""
    Public Property Month01() As String
        Get
            Return _Month01
        End Get
        Set(ByVal Value As String)
            _Month01 = Value
        End Set
    End Property
    Private _Month02 As String = ""
    Public Property Month02() As String
        Get
            Return _Month02
        End Get
        Set(ByVal Value As String)
            _Month02 = Value
        End Set
    End Property
    ''' <summary>
    ''' Day01 and Day02 are characters 6 and 7 of DocDate and are set for every period length.
    ''' </summary>
    Private _Day01 As String = ""
    Public Property Day01() As String
        Get
            Return _Day01
        End Get
        Set(ByVal Value As String)
            _Day01 = Value
        End Set
    End Property
    Private _Day02 As String = ""
    Public Property Day02() As String
        Get
            Return _Day02
        End Get
        Set(ByVal Value As String)
            _Day02 = Value
        End Set
    End Property
    ''' <summary>
    ''' Quarter number from 1 to 4, derived from the last date's month. It stays empty whenever the
    ''' month digits are used.
    ''' </summary>
    Private _Quarter As String = ""
    Public Property Quarter() As String
        Get
            Return _Quarter
        End Get
        Set(ByVal Value As String)
            _Quarter = Value
        End Set
    End Property

    ''' <summary>
    ''' The last date as text from FormatYYYYMMDD. Every Substring call below assumes this string
    ''' has at least eight characters.
    ''' </summary>
    Private _DocDate As String = ""
    Public Property DocDate() As String
        Get
            Return _DocDate
        End Get
        Set(ByVal Value As String)
            _DocDate = Value
        End Set
    End Property
    ''' <summary>
    ''' ManagerName and AccountantName have no initializer, so unlike the other fields they hold
    ''' Nothing until the constructor assigns them.
    ''' </summary>
    Private _ManagerName As String
    Public Property ManagerName() As String
        Get
            Return _ManagerName
        End Get
        Set(ByVal Value As String)
            _ManagerName = Value
        End Set
    End Property
    Private _AccountantName As String
    Public Property AccountantName() As String
        Get
            Return _AccountantName
        End Get
        Set(ByVal Value As String)
            _AccountantName = Value
        End Set
    End Property

    ''' <summary>
    ''' RoundRate divides every formula result before formatting, so it must be nonzero or Decimal
    ''' division throws. Precision goes to the engine, and the engine's own Precision then sets the
    ''' number of decimals in the formatted text.
    ''' </summary>
    Public Sub New(BOS As BusinessObjectsServer, DateFirst As Date, DateLast As Date, RoundRate As Decimal, Precision As Integer)
        ' The full formula list is loaded up front with a Nothing argument. The loop below filters
        ' it to the "06/" family.
        Dim Formulas As List(Of FormulasRow) = BOS.Data.GetFormulasDataProvider.Execute(Nothing)
        ' Holds the most recent evaluation. It is overwritten on each loop pass, and zero is used
        ' as the skip signal.
        Dim fd As Decimal = 0
        Dim E As FormulaEngine = New FormulaEngine(BOS, DateFirst, DateLast, RoundRate, Precision)
        ' The engine is handed to the server before any formula is evaluated, so the server
        ' already holds this engine when E.F runs in the loop.
        BOS.SetFormulaEngine(E)
        ' The date parts come from the engine's DateLast rather than the raw parameter, so they
        ' match the period the formulas are computed over.
        DocDate = FormatYYYYMMDD(E.DateLast)
        Year01 = DocDate.Substring(0, 1)
        Year02 = DocDate.Substring(1, 1)
        Year03 = DocDate.Substring(2, 1)
        Year04 = DocDate.Substring(3, 1)
        ' DateDiff with DateInterval.Month counts month boundaries crossed, not whole elapsed
        ' months. A period from the first of one month to the last of the next gives 1 and uses
        ' month digits; a period from the first to the third month gives 2 and uses Quarter.
        If DateDiff(DateInterval.Month, E.DateFirst, E.DateLast) <= 1 Then
            Month01 = DocDate.Substring(4, 1)
            Month02 = DocDate.Substring(5, 1)
        Else
            ' Integer division maps months to quarters. Month 1 gives 3\3 = 1, month 6 gives 8\3 =
            ' 2, month 9 gives 11\3 = 3 and month 12 gives 14\3 = 4.
            Quarter = ((E.DateLast.Month + 2) \ 3).ToString
        End If
        ' Day digits are filled whichever branch ran above.
        Day01 = DocDate.Substring(6, 1)
        Day02 = DocDate.Substring(7, 1)
        DocDateToSymbol = DateToSymbol(E.DateLast, False, True)

        ' The company name comes from CoreParams, while the manager, accountant, tax code, address
        ' and phone come from Params.
        CompanyName = BOS.CoreParams.CompanyName
        ManagerName = BOS.Params.ManagerName
        AccountantName = BOS.Params.ChiefAccountantName
        ' LeftAlign(8) must return at least eight characters. Otherwise the Substring(7, 1) below
        ' throws an ArgumentOutOfRangeException and the whole construction fails.
        TaxCode = BOS.Params.TaxCode.LeftAlign(8)
        TaxCode01 = TaxCode.Substring(0, 1)
        TaxCode02 = TaxCode.Substring(1, 1)
        TaxCode03 = TaxCode.Substring(2, 1)
        TaxCode04 = TaxCode.Substring(3, 1)
        TaxCode05 = TaxCode.Substring(4, 1)
        TaxCode06 = TaxCode.Substring(5, 1)
        TaxCode07 = TaxCode.Substring(6, 1)
        TaxCode08 = TaxCode.Substring(7, 1)

        Address = BOS.Params.CompanyAddress
        Phone = BOS.Params.Phone
        ' Each formula is examined once, in list order. Caption properties shared by an "a" and
        ' "b" code therefore depend on that order.
        For Each Formula As FormulasRow In Formulas
            ' Strings.Left returns the whole string when it is shorter than three characters, so
            ' short codes simply fail the comparison and are skipped. Codes from other families
            ' are never evaluated at all.
            If Microsoft.VisualBasic.Strings.Left(Formula.Code, 3) <> "06/" Then Continue For
            ' Any evaluation error is rethrown as ASException carrying only the original message.
            ' The first failing formula stops construction, and the properties set before it are
            ' lost with the object.
            Try : fd = E.F(Formula.Code)
            Catch exp As Exception : Throw New ASException(exp.Message) : End Try
            ' Zero results are skipped entirely, so neither the value nor the caption property is
            ' written and both keep their empty defaults.
            If fd = 0 Then Continue For
            ' The result is scaled by RoundRate and then formatted to width 16 with the engine's
            ' precision. For example, fd = 1234500 with RoundRate = 1000 gives 1234.5 before
            ' CurrencyFormat is applied.
            Dim F As String = CType(fd / RoundRate, Decimal).CurrencyFormat(16, E.Precision)
            ' Codes that start with "06/" but match no Case are evaluated and then discarded
            ' without error.
            Select Case Formula.Code
                Case "06/0800a"
                    F06_0800a = F
                Case "06/0810a"
                    F06_0810a = F
                    ' Captions are recorded only for the 0810 to 0830 and 1621 to 1625 codes,
                    ' always taken from the same formula row that produced the value.
                    F06_0810Name = Formula.Caption
                Case "06/0820a"
                    F06_0820a = F
                    F06_0820Name = Formula.Caption
                Case "06/0830a"
                    F06_0830a = F
                    F06_0830Name = Formula.Caption
                Case "06/0900a"
                    F06_0900a = F
                Case "06/1010a"
                    F06_1010a = F
                Case "06/1020a"
                    F06_1020a = F
                Case "06/1100a"
                    F06_1100a = F
                Case "06/1100b"
                    F06_1100b = F
                Case "06/1110a"
                    F06_1110a = F
                Case "06/1110b"
                    F06_1110b = F
                Case "06/1200a"
                    F06_1200a = F
                Case "06/1200b"
                    F06_1200b = F
                Case "06/1300b"
                    F06_1300b = F
                Case "06/1310b"
                    F06_1310b = F
                Case "06/1400a"
                    F06_1400a = F
                Case "06/1400b"
                    F06_1400b = F
                Case "06/1500a"
                    F06_1500a = F
                Case "06/1500b"
                    F06_1500b = F
                Case "06/1600a"
                    F06_1600a = F
                Case "06/1600b"
                    F06_1600b = F
                Case "06/1610b"
                    F06_1610b = F
                Case "06/1620a"
                    F06_1620a = F
                Case "06/1620b"
                    F06_1620b = F
                Case "06/1621a"
                    F06_1621a = F
                    ' Both 1621 codes write the same caption property. Whichever nonzero formula
                    ' comes later in the list sets the final caption, and the same holds for the
                    ' 1622 to 1625 pairs below.
                    F06_1621Name = Formula.Caption
                Case "06/1621b"
                    F06_1621b = F
                    F06_1621Name = Formula.Caption
                Case "06/1622a"
                    F06_1622a = F
                    F06_1622Name = Formula.Caption
                Case "06/1622b"
                    F06_1622b = F
                    F06_1622Name = Formula.Caption
                Case "06/1623a"
                    F06_1623a = F
                    F06_1623Name = Formula.Caption
                Case "06/1623b"
                    F06_1623b = F
                    F06_1623Name = Formula.Caption
                Case "06/1624a"
                    F06_1624a = F
                    F06_1624Name = Formula.Caption
                Case "06/1624b"
                    F06_1624b = F
                    F06_1624Name = Formula.Caption
                Case "06/1625a"
                    F06_1625a = F
                    F06_1625Name = Formula.Caption
                Case "06/1625b"
                    F06_1625b = F
                    F06_1625Name = Formula.Caption
                Case "06/1630a"
                    F06_1630a = F
                Case "06/1630b"
                    F06_1630b = F
                Case "06/1700a"
                    F06_1700a = F
                Case "06/1700b"
                    F06_1700b = F
                Case "06/1800a"
                    F06_1800a = F
                Case "06/1800b"
                    F06_1800b = F
                Case "06/1900a"
                    F06_1900a = F
                Case "06/1900b"
                    ' 06/1900b is the last code handled. Any later code in the family would need
                    ' its own property and its own Case branch here.
                    F06_1900b = F
            End Select
        Next Formula
    End Sub
End Class
