' Replaces the user-facing text of DevExpress WPF editor controls with Armenian captions, messages
' and help texts. The single override first lets the base localizer build its complete string
' table and then overwrites individual entries through AddString, so any EditorStringId not listed
' here keeps the text the base call put there. Entries are grouped by area: common dialog buttons,
' the calculator, the color editor, expression-editor function help, the filtering UI, the filter
' editor, file dialogs and miscellaneous editor messages. Digits, operator symbols and
' expression-language keywords are kept as they are, and descriptive prose is translated.
Imports DevExpress.Xpf.Editors

''' <summary>
''' Localizer for the editors string table. It holds no state of its own; all of its behavior is in
''' the PopulateStringTable override below.
''' </summary>
Friend Class AsEditorsLocaLizer
    Inherits EditorLocalizer

    ''' <summary>
    ''' Builds the id-to-text table for the editors. The result is the base table with every entry
    ''' below written over it, one AddString call per EditorStringId. Each id appears once, so the
    ''' order of the later calls does not change the result. Only the base call's order relative to
    ''' them matters.
    ''' </summary>
    Protected Overloads Overrides Sub PopulateStringTable()
        ' Must come before any AddString call. It gives every id its default text, so ids not
        ' listed below still have an entry. Moving it after the AddString calls would let the
        ' defaults overwrite the Armenian entries.
        MyBase.PopulateStringTable()

        ' Captions for generic buttons shared across editor popups and dialogs. Cancel, OK, Yes
        ' and No are set further down under their own ids.
        AddString(EditorStringId.Apply, "Կիրառել")
        AddString(EditorStringId.CloseButton, "Փակել")
        AddString(EditorStringId.FindButtonContent, "Փնտրել")
        ' Calculator button captions are mostly the same digits and symbols the base table uses.
        ' They are restated so each key's caption is pinned here, and each key has its own id, so
        ' changing one caption affects only that button.
        AddString(EditorStringId.CalcButtonAdd, "+")
        AddString(EditorStringId.CalcButtonBack, "←")
        AddString(EditorStringId.CalcButtonClearEntry, "CE")
        AddString(EditorStringId.CalcButtonClearAll, "C")
        AddString(EditorStringId.CalcButtonDivide, "/")
        AddString(EditorStringId.CalcButtonEight, "8")
        AddString(EditorStringId.CalcButtonEvaluate, "=")
        AddString(EditorStringId.CalcButtonFive, "5")
        AddString(EditorStringId.CalcButtonFour, "4")
        AddString(EditorStringId.CalcButtonInvert, "1/x")
        AddString(EditorStringId.CalcButtonMemoryAccumulatePlus, "M+")
        AddString(EditorStringId.CalcButtonMemoryClear, "MC")
        AddString(EditorStringId.CalcButtonMemoryRecall, "MR")
        AddString(EditorStringId.CalcButtonMemorySave, "MS")
        AddString(EditorStringId.CalcButtonMemoryAccumulateMinus, "M-")
        AddString(EditorStringId.CalcButtonMultiply, "*")
        AddString(EditorStringId.CalcButtonNine, "9")
        AddString(EditorStringId.CalcButtonOne, "1")
        AddString(EditorStringId.CalcButtonPercent, "%")
        AddString(EditorStringId.CalcButtonSeven, "7")
        AddString(EditorStringId.CalcButtonSign, "±")
        AddString(EditorStringId.CalcButtonSix, "6")
        AddString(EditorStringId.CalcButtonSqrt, "√")
        AddString(EditorStringId.CalcButtonSubtract, "-")
        AddString(EditorStringId.CalcButtonThree, "3")
        AddString(EditorStringId.CalcButtonTwo, "2")
        AddString(EditorStringId.CalcButtonZero, "0")
        ' Calculator error texts, shown instead of a result when evaluation fails: division by
        ' zero, a generic error, and negative input.
        AddString(EditorStringId.CalcErrorDivideByZero, "Բաժանում զրոյի վրա")
        AddString(EditorStringId.CalcError, "Սխալ")
        AddString(EditorStringId.CalcErrorNegativeNumber, "Սխալ մուտք")
        AddString(EditorStringId.Cancel, "Դադարեցնել")
        ' Multi-selection warning for the date editor. The FocusedDate property name is kept in
        ' Latin script inside the Armenian sentence so that it matches the member the user has to
        ' look for.
        AddString(EditorStringId.DateEditMultiSelect, "Նշված ամսաթվերի խմբային խմբագրումը արգելված է, օգտվեք FocusedDate հատկությունից, մեկական ընտրության ռեժիմում")
        ' Title of the editor's error window. It reuses the same word as CalcError above, but is a
        ' separate id, so the two can be changed independently.
        AddString(EditorStringId.ErrorWindowTitle, "Սխալ")
        AddString(EditorStringId.Reset, "Մաքրել")
        ' Color editor captions: the automatic and transparent choices, plus headers for the
        ' palette sections (theme, standard, recent and other colors).
        AddString(EditorStringId.ColorEditAutomatic, "Ավտոմատ")
        AddString(EditorStringId.ColorEditColors, "Գույներ")
        AddString(EditorStringId.ColorEditOtherColors, "Այլ գույներ ...")
        AddString(EditorStringId.ColorEditTransparentColor, "Անգույն")
        AddString(EditorStringId.ColorEditRecentColors, "Հաճախ օգտագործվող գույներ")
        AddString(EditorStringId.ColorEditStandardColors, "Ստանդարտ գույներ")
        AddString(EditorStringId.ColorEditThemeColors, "Թեմայի գույներ")
        ' Context-menu edit commands. Copy and Cut are set here, and Paste is set later under
        ' EditCommandPaste.
        AddString(EditorStringId.EditCommandCopy, "Պատճենել")
        AddString(EditorStringId.EditCommandCut, "Կտրել")

        ' Expression-editor function help starts here. Each text begins with the function's call
        ' signature in the expression language's own Latin spelling, followed by the Armenian
        ' description. Only the description part should be reworded, so the signature the user
        ' sees still matches what they type.
        AddString(EditorStringId.FunctionAbs, "Abs(Value) Վերադարձնում է արժեքը առանց նշանի")
        AddString(EditorStringId.FunctionAcos, "Acos(Value) Վերադարձնում է թվի արկկոսինուսը")
        ' The Add* family of date functions follows one sentence template. The only change from
        ' line to line is the count parameter name and the unit word, such as DaysCount for days
        ' and HoursCount for hours.
        AddString(EditorStringId.FunctionAddDays, "AddDays(DateTime, DaysCount) Տրված DateTime ամսաթվին/ժամին գումարում է DaysCount օր")
        AddString(EditorStringId.FunctionAddHours, "AddHours(DateTime, HoursCount) Տրված DateTime ամսաթվին/ժամին գումարում է HoursCount ժամ")
        AddString(EditorStringId.FunctionAddMilliSeconds, "AddMilliSeconds(DateTime, MilliSecondsCount) Տրված DateTime ամսաթվին/ժամին գումարում է MilliSecondsCount միլիվայրկյան")
        AddString(EditorStringId.FunctionAddMinutes, "AddMinutes(DateTime, MinutesCount) Տրված DateTime ամսաթվին/ժամին գումարում է MinutesCount րոպե")
        AddString(EditorStringId.FunctionAddMonths, "AddMonths(DateTime, MonthsCount) Տրված DateTime ամսաթվին/ժամին գումարում է MonthsCount ամիս")
        AddString(EditorStringId.FunctionAddSeconds, "AddSeconds(DateTime, SecondsCount) Տրված DateTime ամսաթվին/ժամին գումարում է SecondsCount վայրկյան")
        AddString(EditorStringId.FunctionAddTicks, "AddTicks(DateTime, TicksCount) Տրված DateTime ամսաթվին/ժամին գումարում է TicksCount Тick")
        AddString(EditorStringId.FunctionAddTimeSpan, "AddTimeSpan(DateTime, TimeSpan) Տրված DateTime ամսաթվին/ժամին գումարում է TimeSpan")
        AddString(EditorStringId.FunctionAddYears, "AddYears(DateTime, YearsCount) Տրված DateTime ամսաթվին/ժամին գումարում է YearsCount տարի")
        ' Operator help entries such as And, Or, Div and Equal have no leading signature, only a
        ' description, because they are written as infix operators rather than function calls.
        AddString(EditorStringId.FunctionAnd, "Տրամաբանական <և> գործողություն")
        AddString(EditorStringId.FunctionAscii, "Ascii(String) Վերադարձնում է տողի առաջին սիմվոլի ASCII կոդը")
        AddString(EditorStringId.FunctionAsin, "Asin(Value) Վերադարձնում է թվի արկսինուսը")
        AddString(EditorStringId.FunctionAtn, "Atn(Value) Վերադարձնում է թվի արկտանգենսը")
        AddString(EditorStringId.FunctionAtn2, "Atn2(Value1, Value2) Վերադարձնում է անկյուն ռադիաններով, որի տանգենսը հավասար է Value1/Value2")
        AddString(EditorStringId.FunctionBetween, "Between (,) Ստուգում է պատկանելիությունը միջակայքին")
        ' BigMul text states the operand and result widths: two 32-bit inputs give a 64-bit
        ' product.
        AddString(EditorStringId.FunctionBigMul, "BigMul(Value1, Value2) Վերադարձնում է 2 32-բիթային թվերի 64-բիթային արտադրյալը")
        AddString(EditorStringId.FunctionBitwiseAnd, "Տրամաբանական <և> գործողություն")
        AddString(EditorStringId.FunctionBitwiseOr, "Բիթային <Կամ> գործողություն")
        AddString(EditorStringId.FunctionBitwiseXOr, "Տրամաբանական <Կամ-ի Բացառում> գործողություն")
        AddString(EditorStringId.FunctionCeiling, "Ceiling(Value) Տրված թվին ամենամոտ իրենից մեծ ամբողջ թիվը")
        AddString(EditorStringId.FunctionChar, "Char(Number) Ըստ ASCII կոդի վերադարձնում է համապատասխան սիմվոլը")
        ' CharIndex and CharIndex2 are the two-argument and three-argument overloads. The same
        ' numeric suffix scheme is used for Log2, PadLeft2, PadRight2, Round2 and SubStr2/SubStr3,
        ' where the suffixed id carries the extra parameter.
        AddString(EditorStringId.FunctionCharIndex, "CharIndex(String1, String2) String1 տողի առաջին հանդիպման դիրքը String2-տողի մեջ")
        AddString(EditorStringId.FunctionCharIndex2, "CharIndex(String1, String2, StartLocation) String1 տողի առաջին հանդիպման դիրքը String2- տողի մեջ սկսած StartLocation դիրքից")
        AddString(EditorStringId.FunctionConcat, "Concat(String1, ... , StringN) Միակցում է բոլոր տրված տողերն իրար")
        ' Headers for the expression editor's item categories (constants, fields, functions,
        ' operators), as opposed to the function-group filter captions further down.
        AddString(EditorStringId.FunctionConstants, "Կոնստանտներ")
        AddString(EditorStringId.FunctionContains, "Contains(String, SubString) Ստուգում է, արդյոք առաջին տողը պարունակում է երկրորդ ենթատողը")
        AddString(EditorStringId.FunctionCos, "Cos(Value) Վերադարձնում է անկյան կոսինուսը ռադիաններով")
        AddString(EditorStringId.FunctionCosh, "Cosh(Value) Վերադարձնում է ռադիաններով տրված անկյան հիպերբոլիկ կոսինուսը")
        ' The DateDiff* family shares one template, with only the unit word changing. DateDiffTick
        ' keeps Tick in Latin script inside angle brackets, as GetTimeOfDay does.
        AddString(EditorStringId.FunctionDateDiffDay, "DateDiffDay(startDate, endDate) Վերադարձնում է երկու ամսաթվերի միջև ընկած օրերի քանակը")
        AddString(EditorStringId.FunctionDateDiffHour, "DateDiffHour(startDate, endDate) Վերադարձնում է երկու ամսաթվերի միջև ընկած ժամերի քանակը")
        AddString(EditorStringId.FunctionDateDiffMilliSecond, "DateDiffMilliSecond(startDate, endDate) Վերադարձնում է երկու ամսաթվերի միջև ընկած միլիվայրկյանների քանակը")
        AddString(EditorStringId.FunctionDateDiffMinute, "DateDiffMinute(startDate, endDate) Վերադարձնում է երկու ամսաթվերի միջև ընկած րոպեների քանակը")
        AddString(EditorStringId.FunctionDateDiffMonth, "DateDiffMonth(startDate, endDate) Վերադարձնում է երկու ամսաթվերի միջև ընկած ամիսների քանակը")
        AddString(EditorStringId.FunctionDateDiffSecond, "DateDiffSecond(startDate, endDate) Վերադարձնում է երկու ամսաթվերի միջև ընկած վայրկյանների քանակը")
        AddString(EditorStringId.FunctionDateDiffTick, "DateDiffTick(startDate, endDate) Վերադարձնում է երկու ամսաթվերի միջև ընկած <Tick>-երի քանակը")
        AddString(EditorStringId.FunctionDateDiffYear, "DateDiffYear(startDate, endDate) Վերադարձնում է երկու ամսաթվերի միջև ընկած տարիների քանակը")
        AddString(EditorStringId.FunctionDiv, "Կատարում է 2 արտահայտությունների բաժանում")
        AddString(EditorStringId.FunctionEndsWith, "EndsWith(String, EndString) Ստուգում է, արդյոք String տողը ավարտվում է ЕndString ենթատողով")
        AddString(EditorStringId.FunctionEqual, "Ստուգում է 2 արտահայտությունների հավասար լինելը")
        AddString(EditorStringId.FunctionExp, "Exp(Value) Հաշվում է տրված թվի եքսպոնենտը")
        AddString(EditorStringId.FunctionFalse, "Տրամաբանական <Սխալ> արժեք")
        AddString(EditorStringId.FunctionFields, "Դաշտեր")
        AddString(EditorStringId.FunctionFloor, "Floor(Value) Տրված թվին ամենամոտ իրենից փոքր ամբողջ թիվը")
        AddString(EditorStringId.FunctionFunctions, "Ֆունկցիաներ")
        ' Captions for the function-group selector in the expression editor. The all-groups entry
        ' is wrapped in parentheses so it stands apart from the real groups.
        AddString(EditorStringId.FunctionGroupAll, "(Բոլորը)")
        AddString(EditorStringId.FunctionGroupDateTime, "Ամսաթիվ/Ժամանակ")
        AddString(EditorStringId.FunctionGroupLogical, "Տրամաբանական")
        AddString(EditorStringId.FunctionGroupMath, "Մաթեմատիկական")
        AddString(EditorStringId.FunctionGroupString, "Տողային")
        AddString(EditorStringId.FunctionGetDate, "GetDate(DateTime) Ստանում է ամսաթիվը ամսաթիվ/ժամ դաշտից")
        AddString(EditorStringId.FunctionGetDay, "GetDay(DateTime) Ստանում է օրը ամսաթիվ/ժամ դաշտից")
        AddString(EditorStringId.FunctionGetDayOfWeek, "GetDayOfWeek(DateTime) Ստանում է շաբաթվա օրը ամսաթիվ/ժամ դաշտից")
        AddString(EditorStringId.FunctionGetDayOfYear, "GetDayOfYear(DateTime) Ստանում է տարվա օրը ամսաթիվ/ժամ դաշտից")
        AddString(EditorStringId.FunctionGetHour, "GetHour(DateTime) Ստանում է ժամը ամսաթիվ/ժամ դաշտից")
        AddString(EditorStringId.FunctionGetMilliSecond, "GetMilliSecond(DateTime) Ստանում է միլիվայրկյանները ամսաթիվ/ժամ դաշտից")
        AddString(EditorStringId.FunctionGetMinute, "GetMinute(DateTime) Ստանում է րոպեները ամսաթիվ/ժամ դաշտից")
        AddString(EditorStringId.FunctionGetMonth, "GetMonth(DateTime) Ստանում է ամիսը ամսաթիվ/ժամ դաշտից")
        AddString(EditorStringId.FunctionGetSecond, "GetSecond(DateTime) Ստանում է վայրկյանները ամսաթիվ/ժամ դաշտից")
        AddString(EditorStringId.FunctionGetTimeOfDay, "GetTimeOfDay(DateTime) Ստանում է ժամանակը ամսաթիվ/ժամ դաշտից <Tick>-երով")
        AddString(EditorStringId.FunctionGetYear, "GetYear(DateTime) Ստանում է տարին ամսաթիվ/ժամ դաշտից")
        ' Comparison operators in the expression editor are shown as bare symbols, with no
        ' description text.
        AddString(EditorStringId.FunctionGreater, ">")
        AddString(EditorStringId.FunctionGreaterEqual, ">=")
        ' Field description shown in the expression editor. The braced placeholders are
        ' substitution slots filled with the field's values. Any rewording must keep them intact,
        ' or the corresponding value stops appearing.
        AddString(EditorStringId.FunctionIdentifier, "Դաշտի տվյալները. Անվանում` {1} Տիպ` {2}")
        ' Iif help explains the three-part conditional: TruePart is used when Expression is true,
        ' and FalsePart otherwise.
        AddString(EditorStringId.FunctionIif, "Iif(Expression, TruePart, FalsePart) Արտահայտության ճիշտ արժեքի դեպքում կատարվում է TruePart մասը,այլապես` FalsePart-ը")
        AddString(EditorStringId.FunctionIn, "In (,,,) Ստուգում է արժեքի պատկանելիությունը տրված արժեքների ցուցակին")
        AddString(EditorStringId.FunctionInsert, "Insert(String1, StartPosition, String2) Տեղադրում է String1 տողը String2 տողի մեջ, սկսած StartPosition դիրքից")
        ' IsNull and IsNullOrEmpty texts describe the boolean result using the same
        ' angle-bracketed true word as the FunctionTrue entry further down.
        AddString(EditorStringId.FunctionIsNull, "IsNull(Value) Վերադարձնում է <Ճիշտ> NULL արժեքի դեպքում")
        AddString(EditorStringId.FunctionIsNullOrEmpty, "IsNullOrEmpty(String) Վերադարձնում է <Ճիշտ> NULL կամ դատարկ տողի դեպքում")
        AddString(EditorStringId.FunctionLen, "Len(Value) Վերադարձնում է տողի երկարությունը (սիմվոլների քանակը)")
        AddString(EditorStringId.FunctionLess, "<")
        AddString(EditorStringId.FunctionLessEqual, "<=")
        ' Like help describes the match outcome with the same angle-bracketed true and false words
        ' as the FunctionTrue and FunctionFalse entries.
        AddString(EditorStringId.FunctionLike, "Համեմատում է տողը շաբլոնի հետ: Վերադարձնում է <Ճիշտ> եթե երկու տողն էլ դատարկ են, կամ տողը պարունակում է շաբլոնը, այլապես վերադարձնում է <Սխալ>")
        AddString(EditorStringId.FunctionLog, "Log(Value) Վերադարձնում է տրված արժեքի բնական լոգարիթմը")
        AddString(EditorStringId.FunctionLog10, "Log10(Value) Վերադարձնում է տրված արժեքի տասական լոգարիթմը")
        AddString(EditorStringId.FunctionLog2, "Log(Value, Base) Վերադարձնում է տրված արժեքի տրված հիմքով լոգարիթմը")
        AddString(EditorStringId.FunctionLower, "Տողը բերում է փոքրատառի")
        AddString(EditorStringId.FunctionMax, "Max(Value1, Value2) Վերադարձնում է երկու արժեքներից մեծագույնը")
        AddString(EditorStringId.FunctionMin, "Min(Value1, Value2) Վերադարձնում է երկու արժեքներից փոքրագույնը")
        AddString(EditorStringId.FunctionMinus, "Վերադարձնում է երկու արժեքների տարբերությունը")
        AddString(EditorStringId.FunctionMod, "Վերադարձնում է երկու թվերի բաժանումից ստացած մնացորդը (modulus)")
        AddString(EditorStringId.FunctionMultiply, "Վերադարձնում է երկու արտահայտությունների արտադրյալը")
        AddString(EditorStringId.Functionnot, "Տրամաբանական <Ժխտում> ")
        AddString(EditorStringId.FunctionNotEqual, "Ստուգում է երկու արժեքների ոչ հավասար լինելը")
        AddString(EditorStringId.FunctionNow, "Now() Ընթացիկ համակարգային ամսաթիվը և ժամանակը")
        AddString(EditorStringId.FunctionNullReference, "Դատարկ հղում")
        AddString(EditorStringId.FunctionOperators, "Օպերատորներ")
        AddString(EditorStringId.FunctionOr, "Տրամաբանական <Կամ> գործողություն")
        ' PadLeft and PadRight each come in two forms. The base form pads with spaces, and the
        ' 2-suffixed form takes an extra Char argument to pad with that character up to Length.
        AddString(EditorStringId.FunctionPadLeft, "PadLeft(String, Length) Լրացնում է տողը բացատներով ձախից, բերելով տողի երկարությունը տրված Length-ի")
        AddString(EditorStringId.FunctionPadLeft2, "PadLeft(String, Length, Char) Լրացնում է տողը Char սիմվոլներով ձախից, բերելով տողի երկարությունը տրված Length-ի")
        AddString(EditorStringId.FunctionPadRight, "PadRight(String, Length) Լրացնում է տողը բացատներով աջից, բերելով տողի երկարությունը տրված Length-ի")
        AddString(EditorStringId.FunctionPadRight2, "PadRight(String, Length, Char) Լրացնում է տողը Char սիմվոլներով աջից, բերելով տողի երկարությունը տրված Length-ի")
        AddString(EditorStringId.FunctionPlus, "Գումարում է 2 թվային արժեք իրար, կամ միակցում տողերը")
        AddString(EditorStringId.FunctionPower, "Power(Value, Power) Բարձրացնում է տրված արժեքը Power աստիճան")
        AddString(EditorStringId.FunctionReplace, "Replace(String, SubString2, String3) Պատճենում է տրված տողը, փոխարինելով SubString2 ենթատողը տրված String3 տողով")
        AddString(EditorStringId.FunctionReverse, "Reverse(String) Շրջում է տրված տողը")
        ' Rnd text states the result range as lying between 0 and 1.
        AddString(EditorStringId.FunctionRnd, "Rnd() Վերադարձնում է պատահական թիվ, ընկած 0 և 1-ի միջև")
        AddString(EditorStringId.FunctionRound, "Round(Value) Կլորացնում է տրված արժեքը մինչև ամենամոտիկ ամբողջ թիվը")
        AddString(EditorStringId.FunctionRound2, "Round(Value, Precision) Կլորացնում է տրված արժեքը տրված ճշտությունով")
        ' Sign text lists the three possible results: +1 for positive, 0 for zero, and -1 for
        ' negative input.
        AddString(EditorStringId.FunctionSign, "Sign(Value) Վերադարձնում է (+1)-դրական,(0)-զրոյական,(-1) բացասական արտահայտությունների համար")
        AddString(EditorStringId.FunctionSin, "Sin(Value) Վերադարձնում է անկյան սինուսը ռադիաններով")
        AddString(EditorStringId.FunctionSinh, "Sinh(Value) Վերադարձնում է ռադիաններով տրված անկյան հիպերբոլիկ սինուսը")
        AddString(EditorStringId.FunctionSqr, "Sqr(Value) Վերադարձնում է քառակուսի արմատը թվից")
        AddString(EditorStringId.FunctionStartsWith, "StartsWith(String, StartString) Ստուգում է, արդյոք String տողը սկսվում է StartString ենթատողով")
        AddString(EditorStringId.FunctionSubStr2, "Substring(String, StartPosition) Վերադարձնում է տրված String տողի ենթատողը սկսած StartPosition դիրքից")
        AddString(EditorStringId.FunctionSubStr3, "Substring(String, StartPosition, Length) Վերադարձնում է տրված String տողի ենթատողը սկսած StartPosition դիրքից Length երկարության")
        AddString(EditorStringId.FunctionTan, "Tan(Value) Վերադարձնում է անկյան տանգենսը ռադիաններով")
        AddString(EditorStringId.FunctionTanh, "Tanh(Value) Վերադարձնում է անկյան հիպերբոլիկ տանգենսը ռադիաններով")
        ' Title of the expression editor window itself, not of any single function.
        AddString(EditorStringId.FunctionTemplate, "Արտահայտությունների խմբագիր")
        AddString(EditorStringId.FunctionToday, "Today() Վերադարձնում է այսօրվա ամսաթիվը առանց ժամի")
        AddString(EditorStringId.FunctionToStr, "ToStr(Value) Բերում է արժեքը սիմվոլային տիպի(տողի)")
        AddString(EditorStringId.FunctionTrim, "Trim(String) Հեռացնում է բացատները տողի սկզբից և վերջից")
        AddString(EditorStringId.FunctionTrue, "Տրամաբանական <Ճիշտ> արժեք")
        AddString(EditorStringId.FunctionUpper, "Upper(String) Բերում է տողը մեծատառի")
        AddString(EditorStringId.FunctionUtcNow, "UtcNow() Բերում է ընթացիկ համակարգային ամսաթիվը ու ժամը UTC-ով")
        ' Filtering UI captions start here. Several ids come in pairs, one with a Format suffix
        ' and one without, such as StartsWith, Contains and EndsWith. Where a pair is given the
        ' same text, each id still has to be set on its own. The trailing remarks on some lines
        ' repeat the id name.
        AddString(EditorStringId.FilteringUIOrFormat, "Նշված արժեքներից մեկը`")
        AddString(EditorStringId.FilteringUINullOrEmpty, "Դատարկ")
        AddString(EditorStringId.FilteringUINotNullOrEmpty, "Ոչ դատարկ")
        AddString(EditorStringId.FilteringUIStartsWithFormat, "Նախդիր`") 'UIStartsWithFormat
        AddString(EditorStringId.FilteringUIStartsWith, "Նախդիր`")
        AddString(EditorStringId.FilteringUIBetweenAndFormat, "Պատկանում է միջակայքին") 'UIBetweenAndFormat
        AddString(EditorStringId.FilteringUIBetweenAnd, "և")
        AddString(EditorStringId.FilteringUIContainsFormat, "Պարունակում է") 'UIContainsFormat
        AddString(EditorStringId.FilteringUIContains, "Պարունակում է")
        AddString(EditorStringId.FilteringUINotContainsFormat, "Չի պարունակում") 'UINotContainsFormat
        AddString(EditorStringId.FilteringUIDoesNotEqualFormat, "Հավասար չէ") 'UIDoesNotEqualFormat
        AddString(EditorStringId.FilteringUIEndsWithFormat, "Վերջավորությունը`") 'UIEndsWithFormat
        AddString(EditorStringId.FilteringUIEndsWith, "Վերջավորությունը`")
        AddString(EditorStringId.FilteringUIIsNullOrEmpty, "NULL կամ դատարկ")
        AddString(EditorStringId.FilteringUIEqualsFormat, "Հավասար է") 'UIEqualsFormat
        ' Greater and less comparisons in the filtering UI keep their symbols rather than words.
        AddString(EditorStringId.FilteringUIGreaterThanFormat, ">")
        AddString(EditorStringId.FilteringUIGreaterThanOrEqualFormat, ">=")
        ' Relative date-range captions for date filters, covering before, after and outside the
        ' current week, month and year, plus single days such as today, tomorrow and yesterday.
        AddString(EditorStringId.FilteringUIThisYearsOutsideRange, "Այս տարվանից դուրս")
        AddString(EditorStringId.FilteringUIThisMonthBefore, "Մինչև այս ամիս")
        AddString(EditorStringId.FilteringUIThisWeekBefore, "Մինչև այս շաբաթ") 'UIThisWeekBefore
        AddString(EditorStringId.FilteringUIThisYearBefore, "Մինչև այս տարի")
        AddString(EditorStringId.FilteringUILastWeek, "Անցյալ շաբաթ")
        AddString(EditorStringId.FilteringUIThisMonthAfter, "Այս ամսից ուշ")
        AddString(EditorStringId.FilteringUIThisWeekAfter, "Այս շաբաթվանից ուշ")
        AddString(EditorStringId.FilteringUIThisYearAfter, "Այս տարվանից ուշ")
        AddString(EditorStringId.FilteringUINextWeek, "Հաջորդ շաբաթ") 'UINextWeek
        AddString(EditorStringId.FilteringUIIsNotNull, "Դատարկ չէ")
        AddString(EditorStringId.FilteringUIIsNull, "Դատարկ է")
        AddString(EditorStringId.FilteringUIThisYearOnly, "Այս տարի")
        AddString(EditorStringId.FilteringUIToday, "Այսօր")
        AddString(EditorStringId.FilteringUITomorrow, "Վաղը")
        AddString(EditorStringId.FilteringUIYesterday, "Երեկ")
        ' LessThan and LessThanOrEqual keep their symbols, matching the greater-than entries
        ' above.
        AddString(EditorStringId.FilteringUILessThanFormat, "<") 'FilteringUILessThanFormat
        AddString(EditorStringId.FilteringUILessThanOrEqualFormat, "<=") 'FilteringUILessThanOrEqualFormat
        ' The Like and NotLike captions put the English keyword in parentheses after the Armenian
        ' text, so the operator is recognizable in both languages.
        AddString(EditorStringId.FilteringUILikeFormat, "Նման է(Like)") 'FilteringUILikeFormat
        AddString(EditorStringId.FilteringUINotAnyOf, "Նշված արժեքներից ոչ մեկը`")
        AddString(EditorStringId.FilteringUINotBetweenFormat, "Չի պատկանում միջակայքին")
        AddString(EditorStringId.FilteringUINotLikeFormat, "Նման չէ(Not Like)")
        ' Parse error message with two braced substitution slots, filled with where in the input
        ' the bad character was found. Both slots must stay in the text.
        AddString(EditorStringId.ExpressionParseError, "Նշված արժեքը պարունակում է անթույլատրելի սիմվոլ(տող` {0}, սիմվոլ` {1})")
        AddString(EditorStringId.ExpressionIsNotValid, "Նշված արտահայտությունը սխալ է")
        ' Lines from here through FilteringUITextPlus give the operator tokens shown in filter
        ' text. They stay as symbols and English keywords such as And, Or, In and Is Null, not
        ' translated words.
        AddString(EditorStringId.FilteringUIBetween, "Միջև")
        AddString(EditorStringId.FilteringUIAnd, "&")
        AddString(EditorStringId.FilteringUIOr, "|")
        AddString(EditorStringId.FilteringUIBitwiseXOr, "^")
        AddString(EditorStringId.FilteringUIDivide, "/")
        AddString(EditorStringId.FilteringUIEquals, "=")
        AddString(EditorStringId.FilteringUIGreater, ">")
        AddString(EditorStringId.FilteringUIGreaterOrEqual, ">=")
        AddString(EditorStringId.FilteringUILess, "<")
        AddString(EditorStringId.FilteringUILessOrEqual, "<=")
        AddString(EditorStringId.FilteringUILike, "Like")
        AddString(EditorStringId.FilteringUIMinus, "-")
        AddString(EditorStringId.FilteringUIModulo, "%")
        AddString(EditorStringId.FilteringUIMultiply, "*")
        AddString(EditorStringId.FilteringUINotEquals, "<>")
        AddString(EditorStringId.FilteringUIPlus, "+")
        AddString(EditorStringId.FilteringUITextAnd, "And")
        AddString(EditorStringId.FilteringUITextOr, "Or")
        AddString(EditorStringId.FilteringUITextIn, "In")
        AddString(EditorStringId.FilteringUITextIsNotNull, "Is Not Null")
        AddString(EditorStringId.FilteringUITextNotLike, "Not Like")
        AddString(EditorStringId.FilteringUITildeSign, "~")
        AddString(EditorStringId.FilteringUITextIsNull, "Is Null")
        AddString(EditorStringId.FilteringUITextNeg, "-")
        AddString(EditorStringId.FilteringUITextNot, "Not")
        AddString(EditorStringId.FilteringUITextPlus, "+")
        ' Captions for date operators and for the value-present and value-absent states in the
        ' filter UI. The value prompt is wrapped in angle brackets so it reads as a placeholder,
        ' not as an actual value.
        AddString(EditorStringId.FilteringUIDateOperators, "Ամսաթվային օպերատորներ")
        AddString(EditorStringId.FilteringUIHasValue, "Նշված է")
        AddString(EditorStringId.FilteringUIDoesNotHaveValue, "Նշված չէ")
        AddString(EditorStringId.FilteringUIEnterValue, "<մուտքագրեք արժեքը>")
        ' Filter control context menu: add a condition or group, switch a group between And, Or
        ' and their negations, clear everything, or remove a group.
        AddString(EditorStringId.FilteringUIAddConditionMenu, "Ավելացնել պայման")
        AddString(EditorStringId.FilteringUIAddGroupMenu, "Ավելացնել խումբ")
        AddString(EditorStringId.FilteringUIAndMenu, "և")
        AddString(EditorStringId.FilteringUIClearAllMenu, "Մաքրել բոլորը")
        AddString(EditorStringId.FilteringUINotANDMenu, "Ոչ և")
        AddString(EditorStringId.FilteringUINotORMenu, "Ոչ Կամ")
        AddString(EditorStringId.FilteringUIOrMenu, "Կամ")
        AddString(EditorStringId.FilteringUIRemoveGroupMenu, "Հեռացնել խումբը")
        ' Filter editor commands to clear, deactivate, edit and activate the current filter.
        AddString(EditorStringId.FilterEditorClearAll, "Մաքրել ֆիլտրը")
        AddString(EditorStringId.FilterEditorDeactivate, "Պասիվացնել ֆիլտրը")
        AddString(EditorStringId.FilterEditorEdit, "Խմբագրել ֆիլտրը")
        AddString(EditorStringId.FilterEditorActivate, "Ակտիվացնել ֆիլտրը")

        ' Filter editor tooltips and their hints. The hints name the Insert and Delete keys by
        ' their key-cap labels, so those words stay in Latin script.
        AddString(EditorStringId.FilterEditorAddValueTooltip, "Ավելացնել նոր էլեմենտ ցուցակին")
        AddString(EditorStringId.FilterEditorAddConditionTooltip, "Այս խմբին ավելացնել նոր պայման")
        AddString(EditorStringId.FilterEditorRemoveConditionTooltip, "Հեռացնել այս պայմանը")
        AddString(EditorStringId.FilterEditorActions, "Գործողություններ")
        AddString(EditorStringId.FilterEditorAddValueTooltipHint, "(Սեղմեք Insert ստեղնը կամ Ավելացնել կոճակը)")
        AddString(EditorStringId.FilterEditorRemoveConditionTooltipHint, "(Սեղմեք Delete ստեղնը կամ Հեռացնել կոճակը)")
        AddString(EditorStringId.FilterEditorAddConditionTooltipHint, "Համեմատել այլ արժեքի կամ այլ դաշտի արժեքի հետ")
        ' File dialog filter string in the standard description|pattern pair format, with patterns
        ' inside a pair separated by semicolons. Here the text has two pairs: all four image types
        ' together, then every file. Each extra | splits a new field, so both the descriptions and
        ' the patterns must keep their exact | positions.
        AddString(EditorStringId.OpenDialogAllSupportedGraphicFilter, "Նկարների ֆայլերը(*.BMP;*.JPG;*.GIF;*.PNG)|*.BMP;*.JPG;*.GIF;*.PNG|Բոլոր ֆայլերը (*.*)|*.*")
        ' Per-format image filter with four description|pattern pairs, PNG, BMP, JPG and GIF,
        ' giving eight |-separated fields in total. An odd field count would break the pairing.
        AddString(EditorStringId.OpenDialogGraphicFilter, "PNG(*.png)|*.png|BMP(*.bmp)|*.BMP|JPG(*.jpg)|*.jpg|GIF(*.gif)|*.gif")
        ' Yes, No, OK and Open captions for editor dialogs.
        AddString(EditorStringId.No, "Ոչ")
        AddString(EditorStringId.OK, "Կատարել")
        AddString(EditorStringId.Open, "Բացել")
        ' Message shown when a range control value falls outside its allowed limits.
        AddString(EditorStringId.RangeControlValueIsOutOfRange, "Արժեքը թույլատրված սահմաններից դուրս է")
        ' Caps Lock warning and tooltip for password input. Caps Lock is kept in Latin script as
        ' the key label.
        AddString(EditorStringId.CapsLockCurrentlyOn, "Անջատեք Caps Lock-ը գաղտնաբառ հավաքելիս")
        AddString(EditorStringId.CapsLockTooltip, "Caps Lock -ը միացված է")
        ' Paste caption with the English command name in parentheses, completing the Copy and Cut
        ' entries above.
        AddString(EditorStringId.EditCommandPaste, "Տեղադրել(Paste)")
        AddString(EditorStringId.PopupEditRemember, "Հիշել")
        ' Captions for the select-all entry and for the selected and unselected item groups in
        ' list-based editors. Select-all is wrapped in parentheses so it stands apart from the
        ' real items.
        AddString(EditorStringId.SelectAll, "(Նշել բոլորը)")
        AddString(EditorStringId.SelectedItems, "Նշվածները")
        AddString(EditorStringId.UnselectedItems, "Չնշվածները")
        AddString(EditorStringId.Today, "Այսօր")
        ' Text a token editor shows while it has no data yet.
        AddString(EditorStringId.TokenEditNoInitialDataMessage, "Տվյալների բեռնում...")
        AddString(EditorStringId.Yes, "Այո")
        ' Validation message shown when the entered text does not fit the editor's input mask.
        AddString(EditorStringId.DataIsNotValidForMask, "Արժեքը չի համապատասխանում դիմակին")

        ' Sort command captions for the filter editor's value list. Each text goes with the
        ' specific id it is assigned to, so moving one to another id changes which menu item shows
        ' it.
        AddString(EditorStringId.FilterEditorSortAToZ, "Սորտավորել ըստ արժեքի")
        AddString(EditorStringId.FilterEditorSortByColor, "Սորտավորել ըստ հասանելիության")
        AddString(EditorStringId.FilterEditorSortZToA, "Սորտավորել ըստ քանակի")

        ' Negated group operators for the filtering UI group menu, plus the add-expression command
        ' and its hint text.
        AddString(EditorStringId.FilteringUIGroupNotAndMenu, "Ոչ և")
        AddString(EditorStringId.FilteringUIGroupNotOrMenu, "Ոչ կամ")
        AddString(EditorStringId.FilteringUIAddTemplateMenu, "Ավելացնել արտահայտություն")
        AddString(EditorStringId.FilteringUIAddTemplateHintMenu, "Ավելացրեք արտահայտություն")

        ' Date-range captions: DateBetween and BetweenDates share one text, and TextBetween has
        ' its own.
        AddString(EditorStringId.FilteringUIDateBetween, "Ամսաթվերի միջակայք")
        AddString(EditorStringId.FilteringUIBetweenDates, "Ամսաթվերի միջակայք")
        AddString(EditorStringId.FilteringUITextBetween, "Նշված ամսաթվերից մեկը")

    End Sub
End Class
