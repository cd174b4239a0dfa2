''' <summary>
''' Replaces the text that DevExpress WPF editor controls look up by EditorStringId with Georgian
''' strings, by subclassing EditorLocalizer and overriding its one table-filling hook. The base
''' localizer calls PopulateStringTable. The override first lets the base class load its default
''' texts, then writes nearly 280 entries whose keys are integer literals converted to
''' EditorStringId. An ID that the override never mentions keeps whatever the base call stored.
''' Every text is a literal or a local string, so the table is fixed when this method runs. The
''' class is Friend, so only code in this assembly can construct it.
''' </summary>
Friend Class AsEditorsLocaLizerGE
    Inherits DevExpress.Xpf.Editors.EditorLocalizer

    ''' <summary>
    ''' The body is one flat sequence with no branching: one base call, three local strings, then
    ''' the AddString calls. No integer key appears twice in the method. Because every AddString
    ''' writes a different key, the order among those calls does not change the resulting table;
    ''' only the base call must stay first. To translate another entry, add one more AddString line
    ''' with the numeric value of the wanted EditorStringId member.
    ''' </summary>
    Protected Overrides Sub PopulateStringTable()
        ' The defaults are loaded here, before any Georgian text is written, so every AddString
        ' below is applied after them. If this call were moved to the end, the base texts would be
        ' written last, and for any ID the base also fills, the default would be what remains. If
        ' the call were removed, the table would hold only the IDs listed in this method.
        MyBase.PopulateStringTable()
        ' Each key is an Integer converted to the EditorStringId enum with CType. Visual Basic
        ' does no range check on this conversion, so any integer compiles and becomes a key, even
        ' one that matches no member; such an entry would never be looked up. The mapping
        ' therefore rests on member values, not names, and each literal must equal the value of
        ' the member it is meant for.
        MyBase.AddString(CType(3, DevExpress.Xpf.Editors.EditorStringId), "მისადაგება")
        MyBase.AddString(CType(404, DevExpress.Xpf.Editors.EditorStringId), "დახურვა")
        MyBase.AddString(CType(403, DevExpress.Xpf.Editors.EditorStringId), "ძებნა")
        ' IDs 22 through 43 form one contiguous run whose texts are single keys or short symbols.
        ' The digits sit on 25 to 34, where the text is the ID minus 25: 33 gives "8" and 27 gives
        ' "2". The other IDs in the run hold operator and command symbols. The calls are written
        ' out of numeric order, which is harmless because each one targets its own key.
        MyBase.AddString(CType(36, DevExpress.Xpf.Editors.EditorStringId), "+")
        MyBase.AddString(CType(22, DevExpress.Xpf.Editors.EditorStringId), "←")
        MyBase.AddString(CType(23, DevExpress.Xpf.Editors.EditorStringId), "CE")
        MyBase.AddString(CType(24, DevExpress.Xpf.Editors.EditorStringId), "C")
        MyBase.AddString(CType(39, DevExpress.Xpf.Editors.EditorStringId), "/")
        MyBase.AddString(CType(33, DevExpress.Xpf.Editors.EditorStringId), "8")
        MyBase.AddString(CType(43, DevExpress.Xpf.Editors.EditorStringId), "=")
        MyBase.AddString(CType(30, DevExpress.Xpf.Editors.EditorStringId), "5")
        MyBase.AddString(CType(29, DevExpress.Xpf.Editors.EditorStringId), "4")
        MyBase.AddString(CType(40, DevExpress.Xpf.Editors.EditorStringId), "1/x")
        ' The five memory texts sit on consecutive IDs 17 to 21, in the order MC, MR, MS, M+, M-.
        ' Like the neighbouring symbols, they are stored as literal Latin text rather than
        ' Georgian.
        MyBase.AddString(CType(20, DevExpress.Xpf.Editors.EditorStringId), "M+")
        MyBase.AddString(CType(17, DevExpress.Xpf.Editors.EditorStringId), "MC")
        MyBase.AddString(CType(18, DevExpress.Xpf.Editors.EditorStringId), "MR")
        MyBase.AddString(CType(19, DevExpress.Xpf.Editors.EditorStringId), "MS")
        MyBase.AddString(CType(21, DevExpress.Xpf.Editors.EditorStringId), "M-")
        MyBase.AddString(CType(38, DevExpress.Xpf.Editors.EditorStringId), "*")
        MyBase.AddString(CType(34, DevExpress.Xpf.Editors.EditorStringId), "9")
        MyBase.AddString(CType(26, DevExpress.Xpf.Editors.EditorStringId), "1")
        MyBase.AddString(CType(41, DevExpress.Xpf.Editors.EditorStringId), "%")
        MyBase.AddString(CType(32, DevExpress.Xpf.Editors.EditorStringId), "7")
        MyBase.AddString(CType(35, DevExpress.Xpf.Editors.EditorStringId), "±")
        MyBase.AddString(CType(31, DevExpress.Xpf.Editors.EditorStringId), "6")
        MyBase.AddString(CType(42, DevExpress.Xpf.Editors.EditorStringId), "√")
        MyBase.AddString(CType(37, DevExpress.Xpf.Editors.EditorStringId), "-")
        MyBase.AddString(CType(28, DevExpress.Xpf.Editors.EditorStringId), "3")
        MyBase.AddString(CType(27, DevExpress.Xpf.Editors.EditorStringId), "2")
        MyBase.AddString(CType(25, DevExpress.Xpf.Editors.EditorStringId), "0")
        MyBase.AddString(CType(44, DevExpress.Xpf.Editors.EditorStringId), "ნულზე გაყოფა")
        ' IDs 44, 45 and 46 follow the symbol run and carry Georgian sentences. ID 45 has exactly
        ' the same text as ID 11, which is set a few lines below. They are two separate literals,
        ' so editing one leaves the other unchanged.
        MyBase.AddString(CType(45, DevExpress.Xpf.Editors.EditorStringId), "შეცდომა")
        MyBase.AddString(CType(46, DevExpress.Xpf.Editors.EditorStringId), "არასწორი მნიშვნელობა")
        MyBase.AddString(CType(1, DevExpress.Xpf.Editors.EditorStringId), "გაუქმება")
        ' Latin identifiers inside otherwise Georgian texts, such as FocusedDate here and the
        ' function signatures further down, are part of the literal and are stored exactly as
        ' written. The doubled space in this literal is also kept as is.
        MyBase.AddString(CType(379, DevExpress.Xpf.Editors.EditorStringId), "მონიშნული თარიღების ჯგუფური რედაქტირება აკრძალულია, ისარგებლეთ FocusedDate  ფუნქციით, თითოეულის არჩევის რეჟიმში")
        MyBase.AddString(CType(11, DevExpress.Xpf.Editors.EditorStringId), "შეცდომა")
        MyBase.AddString(CType(2, DevExpress.Xpf.Editors.EditorStringId), "გასუფთავება")
        ' IDs 47 to 53 form a contiguous group written in the order 47, 51, 48, 49, 50, 53, 52.
        ' All seven values in that range are supplied, so none of them keeps the base text.
        MyBase.AddString(CType(47, DevExpress.Xpf.Editors.EditorStringId), "ავტომატური")
        MyBase.AddString(CType(51, DevExpress.Xpf.Editors.EditorStringId), "ფერები")
        MyBase.AddString(CType(48, DevExpress.Xpf.Editors.EditorStringId), "სხვა ფერები ...")
        MyBase.AddString(CType(49, DevExpress.Xpf.Editors.EditorStringId), "ფერის გარეშე")
        MyBase.AddString(CType(50, DevExpress.Xpf.Editors.EditorStringId), "ხშირად გამოყენებადი ფერები")
        MyBase.AddString(CType(53, DevExpress.Xpf.Editors.EditorStringId), "სტანდარტული ფერები")
        MyBase.AddString(CType(52, DevExpress.Xpf.Editors.EditorStringId), "თემის ფერი")
        ' Of IDs 0 to 15, every value except 12 is set somewhere in this method, spread over
        ' several places (0, 4, 5, 7, 9, 10 and 13 to 15 appear near the end). ID 12 therefore
        ' keeps whatever text the base call stored.
        MyBase.AddString(CType(6, DevExpress.Xpf.Editors.EditorStringId), "ასლის აღება")
        MyBase.AddString(CType(8, DevExpress.Xpf.Editors.EditorStringId), "ამოჭრა")
        ' Most IDs from 117 to 200 carry a text that starts with a Latin function call form, such
        ' as Abs(Value), followed by a Georgian description. The IDs largely follow the
        ' alphabetical order of those names: 117 Abs, 118 Acos, 119 AddDays through 127 AddYears,
        ' then 128 Ascii. This helps place a new entry. IDs 176, 177 and 192 to 196 are not set
        ' and keep the base text.
        MyBase.AddString(CType(117, DevExpress.Xpf.Editors.EditorStringId), "Abs(Value) აბრუნებს მნიშვნელობას ნიშნის გარეშე")
        MyBase.AddString(CType(118, DevExpress.Xpf.Editors.EditorStringId), "Acos(Value) აბრუნებს რიცხვის არკკოსინუსს")
        MyBase.AddString(CType(119, DevExpress.Xpf.Editors.EditorStringId), "AddDays(DateTime, DaysCount) მოცემულ DateTime რიცხვი/საათს უმატებს DaysCount დღეს")
        MyBase.AddString(CType(120, DevExpress.Xpf.Editors.EditorStringId), "AddHours(DateTime, HoursCount) მოცემულ DateTime რიცხვი/საათს უმატებს HoursCount საათს")
        MyBase.AddString(CType(121, DevExpress.Xpf.Editors.EditorStringId), "AddMilliSeconds(DateTime, MilliSecondsCount) მოცემულ DateTime რიცხვი/საათს უმატებს MilliSecondsCount მილიწამს")
        MyBase.AddString(CType(122, DevExpress.Xpf.Editors.EditorStringId), "AddMinutes(DateTime, MinutesCount) მოცემულ DateTime რიცხვი/საათს უმატებს MinutesCount წუთს")
        MyBase.AddString(CType(123, DevExpress.Xpf.Editors.EditorStringId), "AddMonths(DateTime, MonthsCount) მოცემულ DateTime რიცხვი/საათს უმატებს MonthsCount თვეს")
        MyBase.AddString(CType(124, DevExpress.Xpf.Editors.EditorStringId), "AddSeconds(DateTime, SecondsCount) მოცემულ  DateTime რიცხვი/საათს უმატებს SecondsCount წამს")
        MyBase.AddString(CType(125, DevExpress.Xpf.Editors.EditorStringId), "AddTicks(DateTime, TicksCount) მოცემულ DateTime რიცხვი/საათს უმატებს TicksCount Тick")
        MyBase.AddString(CType(126, DevExpress.Xpf.Editors.EditorStringId), "AddTimeSpan(DateTime, TimeSpan) მოცემულ DateTime რიცხვი/საათს უმატებს TimeSpan")
        MyBase.AddString(CType(127, DevExpress.Xpf.Editors.EditorStringId), "AddYears(DateTime, YearsCount) მოცემულ DateTime რიცხვი/საათს უმატებს YearsCount წელს")
        ' ID 231 is written between 127 and 128, outside its numeric neighbourhood. Its text is
        ' identical to that of ID 220 below, but each is its own literal and must be edited on its
        ' own.
        MyBase.AddString(CType(231, DevExpress.Xpf.Editors.EditorStringId), "ლოგიკური <და> ოპერაცია")
        MyBase.AddString(CType(128, DevExpress.Xpf.Editors.EditorStringId), "Ascii(String) აბრუნებს სტრიქონის პირველის სიმბოლოს ASCII კოდს")
        MyBase.AddString(CType(129, DevExpress.Xpf.Editors.EditorStringId), "Asin(Value) აბრუნებს რიცხვის არკსინუსს")
        MyBase.AddString(CType(130, DevExpress.Xpf.Editors.EditorStringId), "Atn(Value) აბრუნებს რიცხვის არკტანგენსს")
        MyBase.AddString(CType(131, DevExpress.Xpf.Editors.EditorStringId), "Atn2(Value1, Value2) აბრუნებს კუთხეს რადიანებით, რომლის ტანგენსი უდრის  Value1/Value2")
        ' The 228 to 238 range mixes operator descriptions (Between, In, And, Or, Not) with the
        ' function forms Max, Min, StartsWith, EndsWith and Contains at 234 to 238. Those
        ' functions sit outside the 117 to 200 run, so search both ranges when looking for a
        ' function text.
        MyBase.AddString(CType(230, DevExpress.Xpf.Editors.EditorStringId), "Between (,) ამოწმებს კუთვნილებას დიაპაზონში")
        MyBase.AddString(CType(132, DevExpress.Xpf.Editors.EditorStringId), "BigMul(Value1, Value2) აბრუნებს 2 32-ბიტიანი რიცხვების 64-ბიტიან წარმოებულს")
        MyBase.AddString(CType(220, DevExpress.Xpf.Editors.EditorStringId), "ლოგიკური <და> ოპერაცია")
        MyBase.AddString(CType(219, DevExpress.Xpf.Editors.EditorStringId), "ბიტური <ან> ოპერაცია")
        MyBase.AddString(CType(221, DevExpress.Xpf.Editors.EditorStringId), "ლოგიკური <ან-ის გამორიცხვა> ოპერაცია")
        MyBase.AddString(CType(133, DevExpress.Xpf.Editors.EditorStringId), "Ceiling(Value) მოცემული რიცხვისთვის ყველაზე ახლოს მყოფი მასზე დიდი მთელი რიცხვი")
        MyBase.AddString(CType(134, DevExpress.Xpf.Editors.EditorStringId), "Char(Number) ASCII კოდის მიხედვით აბრუნებს შესაბამის სიმბოლოს")
        MyBase.AddString(CType(135, DevExpress.Xpf.Editors.EditorStringId), "CharIndex(String1, String2) String1 სტრიქონის პირველი შეხვედრის მდებარეობა String2-სტრიქონში")
        MyBase.AddString(CType(136, DevExpress.Xpf.Editors.EditorStringId), "CharIndex(String1, String2, StartLocation) String1 სტრიქონის პირველი შეხვედრის მდებარეობა String2- სტრიქონში დაწყებული StartLocation მდებარეობიდან")
        MyBase.AddString(CType(137, DevExpress.Xpf.Editors.EditorStringId), "Concat(String1, ... , StringN) აერთიანებს ყველა მოცემულ სტრიქონებს")
        ' The short category labels use IDs 105 and 108 to 116 and are interleaved with the
        ' function entries. IDs 106, 107 and 112 are not set, and 111 is wrapped in parentheses as
        ' part of its literal.
        MyBase.AddString(CType(110, DevExpress.Xpf.Editors.EditorStringId), "კონსტანტები")
        MyBase.AddString(CType(238, DevExpress.Xpf.Editors.EditorStringId), "Contains(String, SubString) ამოწმებს, შეიცავს თუ არა პირველი სტრიქონი მეორე ქვესტრიქონს")
        MyBase.AddString(CType(138, DevExpress.Xpf.Editors.EditorStringId), "Cos(Value) აბრუნებს კუთხის კოსინუსს რადიანებით")
        MyBase.AddString(CType(139, DevExpress.Xpf.Editors.EditorStringId), "Cosh(Value) აბრუნებს რადიანებით მოცემულ კუთხის ჰიპერბოლურ კოსინუსს")
        MyBase.AddString(CType(140, DevExpress.Xpf.Editors.EditorStringId), "DateDiffDay(startDate, endDate) აბრუნებს ორ თარიღს შორის დღეთა რაოდენობას")
        MyBase.AddString(CType(141, DevExpress.Xpf.Editors.EditorStringId), "DateDiffHour(startDate, endDate) აბრუნებს ორ თარიღს შორის საათების რაოდენობას")
        MyBase.AddString(CType(142, DevExpress.Xpf.Editors.EditorStringId), "DateDiffMilliSecond(startDate, endDate) აბრუნებს ორ თარიღს შორის მილიწამების რაოდენობას")
        MyBase.AddString(CType(143, DevExpress.Xpf.Editors.EditorStringId), "DateDiffMinute(startDate, endDate) აბრუნებს ორ თარიღს შორის წუთების რაოდენობას")
        MyBase.AddString(CType(144, DevExpress.Xpf.Editors.EditorStringId), "DateDiffMonth(startDate, endDate) აბრუნებს ორ თარიღს შორის თვეების რაოდენობას")
        MyBase.AddString(CType(145, DevExpress.Xpf.Editors.EditorStringId), "DateDiffSecond(startDate, endDate) აბრუნებს ორ თარიღს შორის წამების რაოდენობას")
        MyBase.AddString(CType(146, DevExpress.Xpf.Editors.EditorStringId), "DateDiffTick(startDate, endDate) აბრუნებს ორ თარიღს შორის <Tick>-ების რაოდენობა")
        MyBase.AddString(CType(147, DevExpress.Xpf.Editors.EditorStringId), "DateDiffYear(startDate, endDate) აბრუნებს ორ თარიღს შორის წლების რაოდენობას")
        MyBase.AddString(CType(217, DevExpress.Xpf.Editors.EditorStringId), "ასრულებს 2 გამონათქვამის გაყოფას")
        MyBase.AddString(CType(237, DevExpress.Xpf.Editors.EditorStringId), "EndsWith(String, EndString) ამოწმებს, String სტრიქონი მთავრდება თუ, არა ЕndString ქვესტრიქონით")
        MyBase.AddString(CType(222, DevExpress.Xpf.Editors.EditorStringId), "ამოწმებს 2 გამონათქვამის ერთმანეთისადმი ტოლობას")
        MyBase.AddString(CType(148, DevExpress.Xpf.Editors.EditorStringId), "Exp(Value) თვლის მოცემული რიცხვის ექსპონენტს")
        MyBase.AddString(CType(246, DevExpress.Xpf.Editors.EditorStringId), "ლოგიკური <მცდარი> მნიშვნელობა")
        MyBase.AddString(CType(109, DevExpress.Xpf.Editors.EditorStringId), "ველები")
        MyBase.AddString(CType(149, DevExpress.Xpf.Editors.EditorStringId), "Floor(Value) მოცემული რიცხვის ყველაზე ახლოს მდებარე მასზე პატარა მთელი რიცხვი")
        MyBase.AddString(CType(105, DevExpress.Xpf.Editors.EditorStringId), "ფუნქციები")
        MyBase.AddString(CType(111, DevExpress.Xpf.Editors.EditorStringId), "(ყველა)")
        MyBase.AddString(CType(113, DevExpress.Xpf.Editors.EditorStringId), "თარიღი/დრო")
        MyBase.AddString(CType(114, DevExpress.Xpf.Editors.EditorStringId), "ლოგიკური")
        MyBase.AddString(CType(115, DevExpress.Xpf.Editors.EditorStringId), "მათემატიკური")
        MyBase.AddString(CType(116, DevExpress.Xpf.Editors.EditorStringId), "სტრიქონული")
        MyBase.AddString(CType(150, DevExpress.Xpf.Editors.EditorStringId), "GetDate(DateTime) იღებს თარიღს თარიღი/საათი ველიდან")
        MyBase.AddString(CType(151, DevExpress.Xpf.Editors.EditorStringId), "GetDay(DateTime) იღებს დღეს თარიღი/საათი ველიდან")
        MyBase.AddString(CType(152, DevExpress.Xpf.Editors.EditorStringId), "GetDayOfWeek(DateTime) იღებს კვირის დღეს თარიღი/საათი ველიდან")
        MyBase.AddString(CType(153, DevExpress.Xpf.Editors.EditorStringId), "GetDayOfYear(DateTime) იღებს წლის დღეს თარიღი/საათი ველიდან")
        MyBase.AddString(CType(154, DevExpress.Xpf.Editors.EditorStringId), "GetHour(DateTime) იღებს საათს თარიღი/საათი ველიდან")
        MyBase.AddString(CType(155, DevExpress.Xpf.Editors.EditorStringId), "GetMilliSecond(DateTime) იღებს მილიწამებს თარიღი/საათი ველიდან")
        MyBase.AddString(CType(156, DevExpress.Xpf.Editors.EditorStringId), "GetMinute(DateTime) იღებს წუთებს თარიღი/საათი ველიდან")
        MyBase.AddString(CType(157, DevExpress.Xpf.Editors.EditorStringId), "GetMonth(DateTime) იღებს თვეს თარიღი/საათი ველიდან")
        MyBase.AddString(CType(158, DevExpress.Xpf.Editors.EditorStringId), "GetSecond(DateTime) იღებს წამებს თარიღი/საათი ველიდან")
        MyBase.AddString(CType(159, DevExpress.Xpf.Editors.EditorStringId), "GetTimeOfDay(DateTime) იღებს დროს თარიღი/საათი ველიდან <Tick>-ებით")
        MyBase.AddString(CType(160, DevExpress.Xpf.Editors.EditorStringId), "GetYear(DateTime) იღებს წელს თარიღი/საათი ველიდან")
        ' IDs 224 to 227 hold bare comparison symbols in ascending order: 224 "<", 225 "<=", 226
        ' ">=", 227 ">". The same symbols are set again under other IDs (85 to 88, and 279, 280,
        ' 283, 284). Each set is independent, so changing one set leaves the others as they are.
        MyBase.AddString(CType(227, DevExpress.Xpf.Editors.EditorStringId), ">")
        MyBase.AddString(CType(226, DevExpress.Xpf.Editors.EditorStringId), ">=")
        ' The braces are composite-format slots numbered by argument position. {1} takes the
        ' second argument and {2} the third, and slot {0} is not used in this text. A
        ' retranslation must keep both slot numbers unchanged, or the formatted result would show
        ' the wrong values or fail to format.
        MyBase.AddString(CType(243, DevExpress.Xpf.Editors.EditorStringId), "ველის მონაცემები. დასახელება {1} ტიპი {2}")
        MyBase.AddString(CType(161, DevExpress.Xpf.Editors.EditorStringId), "Iif(Expression, TruePart, FalsePart) გამონათქვამის სწორი მნიშვნელობის დროს სრულდება TruePart ნაწილი, წინააღმდეგ შემთხვევაში FalsePart-ი")
        MyBase.AddString(CType(228, DevExpress.Xpf.Editors.EditorStringId), "In (,,,) ამოწმებს მნიშვნელობის კუთვნილებას მოცემული მნიშვნელობების ჩამონათვალისადმი")
        MyBase.AddString(CType(162, DevExpress.Xpf.Editors.EditorStringId), "Insert(String1, StartPosition, String2) ათავსებს String1 სტრიქონს String2 სტრიქონში, დაწყებული StartPosition პოზიციიდან")
        MyBase.AddString(CType(163, DevExpress.Xpf.Editors.EditorStringId), "IsNull(Value) აბრუნებს <მართალი> NULL მნიშვნელობისას")
        MyBase.AddString(CType(164, DevExpress.Xpf.Editors.EditorStringId), "IsNullOrEmpty(String) აბრუნებს <მართალი> NULL ან ცარიელი სტრიქონის დროს")
        MyBase.AddString(CType(165, DevExpress.Xpf.Editors.EditorStringId), "Len(Value) აბრუნებს სტრიქონის სიგრძეს (სიმბოლოთა რაოდენობას)")
        MyBase.AddString(CType(224, DevExpress.Xpf.Editors.EditorStringId), "<")
        MyBase.AddString(CType(225, DevExpress.Xpf.Editors.EditorStringId), "<=")
        ' The angle brackets in this and several other texts, such as <მართალი> and <მცდარი>, are
        ' ordinary characters inside a Visual Basic string literal and need no escaping here.
        MyBase.AddString(CType(229, DevExpress.Xpf.Editors.EditorStringId), "სტრიქონს ადარებს შაბლონს. აბრუნებს <მართალი> თუ ორივე სტრიქონი ცარიელია, ან სტრიქონი შეიცავს შაბლონს, წინააღმდეგ შემთხვევაში აბრუნებს <მცდარი>")
        MyBase.AddString(CType(166, DevExpress.Xpf.Editors.EditorStringId), "Log(Value) აბრუნებს მოცემული მნიშვნელობის ბუნებრივ ლოგარითმს")
        MyBase.AddString(CType(168, DevExpress.Xpf.Editors.EditorStringId), "Log10(Value) აბრუნებს მოცემული მნიშვნელობის ათობით ლოგარითმს")
        MyBase.AddString(CType(167, DevExpress.Xpf.Editors.EditorStringId), "Log(Value, Base) აბრუნებს მოცემული მნიშვნელობის მოცემული საფუძვლით ლოგარითმს")
        MyBase.AddString(CType(169, DevExpress.Xpf.Editors.EditorStringId), "დიდი ასოებით სტრიქონს გარდაქმნის პატარა ასოებად")
        MyBase.AddString(CType(234, DevExpress.Xpf.Editors.EditorStringId), "Max(Value1, Value2) აბრუნებს ორი მნიშვნელობიდან უდიდესს")
        MyBase.AddString(CType(235, DevExpress.Xpf.Editors.EditorStringId), "Min(Value1, Value2) აბრუნებს ორი მნიშვნელობიდან  უმცირესს")
        ' IDs 214 to 218 describe arithmetic operators and are written in scattered order: 215,
        ' 218 and 216 here, 217 and 214 elsewhere. Together with 219 to 223 and 232 to 233, they
        ' make up the operator descriptions.
        MyBase.AddString(CType(215, DevExpress.Xpf.Editors.EditorStringId), "აბრუნებს ორი მნიშვნელობის სხვაობას")
        MyBase.AddString(CType(218, DevExpress.Xpf.Editors.EditorStringId), "აბრუნებს ორი რიცხვის გაყოფიდან მიღებულ ნაშთს (modulus)")
        MyBase.AddString(CType(216, DevExpress.Xpf.Editors.EditorStringId), "აბრუნებს ორი გამონათქვამის წარმოებულს")
        MyBase.AddString(CType(233, DevExpress.Xpf.Editors.EditorStringId), "ლოგიკური <უარყოფა>")
        MyBase.AddString(CType(223, DevExpress.Xpf.Editors.EditorStringId), "ამოწმებს ორი მნიშვნელობის ერთმანედისადმის არატოლობას")
        MyBase.AddString(CType(170, DevExpress.Xpf.Editors.EditorStringId), "Now() მიმდინარე სისტემური თარიღი და დრო")
        MyBase.AddString(CType(247, DevExpress.Xpf.Editors.EditorStringId), "ცარიელი ბმული")
        MyBase.AddString(CType(108, DevExpress.Xpf.Editors.EditorStringId), "ოპერატორები")
        MyBase.AddString(CType(232, DevExpress.Xpf.Editors.EditorStringId), "ლოგიკური <ან> ოპერაცია")
        ' Overloads of one function get separate consecutive IDs. For PadLeft and PadRight, the
        ' two-argument form comes first and the Char form second (171/172, 173/174). The same
        ' holds for CharIndex at 135/136, Log at 166/167 and Round at 181/182. Substring is the
        ' exception, with the three-argument form at 187 and the two-argument form at 188.
        MyBase.AddString(CType(171, DevExpress.Xpf.Editors.EditorStringId), "PadLeft(String, Length) ავსებს სტრიქონს სიცარიელეებს მარცხნიდან, სტრიქონის Length-ით  მოცემული სიგრძის მოყვანით")
        MyBase.AddString(CType(172, DevExpress.Xpf.Editors.EditorStringId), "PadLeft(String, Length, Char) ავსებს სტრიქონს Char სიმბოლოებით მარცხნიდან, სტრიქონის Length-ით  მოცემული სიგრძის მოყვანით")
        MyBase.AddString(CType(173, DevExpress.Xpf.Editors.EditorStringId), "PadRight(String, Length) ავსებს სტრიქონს სიცარიელებით მარჯვნიდან, სტრიქონის Length-ით  მოცემული სიგრძის მოყვანით")
        MyBase.AddString(CType(174, DevExpress.Xpf.Editors.EditorStringId), "PadRight(String, Length, Char) ავსებს სტრიქონს Char სიმბოლოებით, სტრიქონის Length-ით  მოცემული სიგრძის მოყვანით")
        MyBase.AddString(CType(214, DevExpress.Xpf.Editors.EditorStringId), "აჯამებს 2 ციფრულ მნიშვნელობას, ან აერთიანებს სტრიქონებს")
        MyBase.AddString(CType(175, DevExpress.Xpf.Editors.EditorStringId), "Power(Value, Power) აჰყავს მოცემული მნიშვნელობა Power ხარისხში")
        MyBase.AddString(CType(178, DevExpress.Xpf.Editors.EditorStringId), "Replace(String, SubString2, String3) აკოპირებს მოცემულ სტრიქონს, SubString2 ქვესტრიქონის მოცემული String3 სტრიქონით ჩანაცვლებით")
        MyBase.AddString(CType(179, DevExpress.Xpf.Editors.EditorStringId), "Reverse(String) ახდენს მოცემული სტრიქონის ინვერსიას")
        MyBase.AddString(CType(180, DevExpress.Xpf.Editors.EditorStringId), "Rnd() აბრუნებს შემთხვევით რიცხვს, 0 და 1-ს შორის")
        MyBase.AddString(CType(181, DevExpress.Xpf.Editors.EditorStringId), "Round(Value) ამრგვალებს მოცემულ მნიშვნელობას ყველაზე ახლოს მყოფ მთელ რიცხვამდე")
        MyBase.AddString(CType(182, DevExpress.Xpf.Editors.EditorStringId), "Round(Value, Precision) ამრგვალებს მოცემულ მნიშვნელობას მოცემული სიზუსტით")
        MyBase.AddString(CType(183, DevExpress.Xpf.Editors.EditorStringId), "Sign(Value) აბრუნებს (+1)-დადებითი,(0)-ნულოვანი,(-1) უარყოფითი გამონათქვამებისთვის")
        MyBase.AddString(CType(184, DevExpress.Xpf.Editors.EditorStringId), "Sin(Value) აბრუნებს კუთხის სინუსს რადიანებით")
        MyBase.AddString(CType(185, DevExpress.Xpf.Editors.EditorStringId), "Sinh(Value) აბრუნებს რადიანებით მოცემული კუთხის ჰიპერბოლარულ სინუსს")
        MyBase.AddString(CType(186, DevExpress.Xpf.Editors.EditorStringId), "Sqr(Value) აბრუნებს კვადრატულ ფესვს რიცხვიდან")
        MyBase.AddString(CType(236, DevExpress.Xpf.Editors.EditorStringId), "StartsWith(String, StartString) ამოწმებს, იწყება თუ, არა String სტრიქონი StartString ქვესტრიქონით")
        MyBase.AddString(CType(188, DevExpress.Xpf.Editors.EditorStringId), "Substring(String, StartPosition) აბრუნებს მოცემული String სტრიქონის ქვესტრიქონს დაწყებული StartPosition პოზიციიდან")
        MyBase.AddString(CType(187, DevExpress.Xpf.Editors.EditorStringId), "Substring(String, StartPosition, Length) აბრუნებს მოცემული String სტრიქონის ქვესტრიქონს დაწყებული StartPosition პოზიციიდან Length სიგრძის")
        MyBase.AddString(CType(189, DevExpress.Xpf.Editors.EditorStringId), "Tan(Value) აბრუნებს კუთხის ტანგენსს რადიანებით")
        MyBase.AddString(CType(190, DevExpress.Xpf.Editors.EditorStringId), "Tanh(Value) აბრუნებს კუთხის ჰიპერბოლარულ ტანგენსს რადიანებით")
        ' ID 248 is a single label set among the function descriptions, well above the 117 to 200
        ' run. Like every other entry, its position in the sequence has no effect on the result.
        MyBase.AddString(CType(248, DevExpress.Xpf.Editors.EditorStringId), "გამონათქვამების რედაქტორი")
        MyBase.AddString(CType(191, DevExpress.Xpf.Editors.EditorStringId), "Today() აბრუნებს დღევანდელ თარიღს საათის გარეშე")
        MyBase.AddString(CType(197, DevExpress.Xpf.Editors.EditorStringId), "ToStr(Value) მოაქვს მნიშვნელობა სიმბოლური ტიპის (სტრიქონის)")
        MyBase.AddString(CType(198, DevExpress.Xpf.Editors.EditorStringId), "Trim(String) შლის  სიცარიელეებს სტრიქონის დასაწყისიდან და ბოლოდან")
        MyBase.AddString(CType(245, DevExpress.Xpf.Editors.EditorStringId), "ლოგიკური <სწორი> მნიშვნელობა")
        MyBase.AddString(CType(199, DevExpress.Xpf.Editors.EditorStringId), "Upper(String) პატარა ასოებით სტრიქონს გარდაქმნის დიდ ასოებად")
        MyBase.AddString(CType(200, DevExpress.Xpf.Editors.EditorStringId), "UtcNow() მოაქვს მიმდინარე სისტემური თარიღი და საათი UTC-ით")
        ' Every ID from 272 through 307 is set, 36 entries in all, although 293 and 294 appear
        ' only at the very end. Of these, 279, 280, 283 and 284 hold plain comparison symbols and
        ' the rest hold Georgian labels.
        MyBase.AddString(CType(272, DevExpress.Xpf.Editors.EditorStringId), "მონიშნული მნიშვნელობებიდან ერთ-ერთი")
        MyBase.AddString(CType(291, DevExpress.Xpf.Editors.EditorStringId), "ცარიელი")
        MyBase.AddString(CType(292, DevExpress.Xpf.Editors.EditorStringId), "არა ცარიელი")
        ' One local string feeds two keys, 273 and 71, so a single edit changes both texts
        ' together. That keeps the two entries identical without repeating the literal.
        Dim startsWithText As String = "წინდებული"
        MyBase.AddString(CType(273, DevExpress.Xpf.Editors.EditorStringId), startsWithText)
        MyBase.AddString(CType(71, DevExpress.Xpf.Editors.EditorStringId), startsWithText)
        MyBase.AddString(CType(274, DevExpress.Xpf.Editors.EditorStringId), "ეკუთვნის დიაპაზონს")
        MyBase.AddString(CType(275, DevExpress.Xpf.Editors.EditorStringId), "და")
        ' The same sharing pattern appears three times: IDs 71, 72 and 73 in the 70s get the same
        ' texts as 273, 277 and 276 in the 270s. ID 70 and ID 74 get their own literals instead.
        Dim containsText As String = "შეიცავს"
        MyBase.AddString(CType(276, DevExpress.Xpf.Editors.EditorStringId), containsText)
        MyBase.AddString(CType(73, DevExpress.Xpf.Editors.EditorStringId), containsText)
        MyBase.AddString(CType(288, DevExpress.Xpf.Editors.EditorStringId), "არ შეიცავს")
        MyBase.AddString(CType(289, DevExpress.Xpf.Editors.EditorStringId), "არ უდრის")
        ' All three locals stay in scope until the end of the method. Each one is read only by the
        ' two calls that follow it, so renaming or removing one affects only those two lines.
        Dim endsWithText As String = "დაბოლოება"
        MyBase.AddString(CType(277, DevExpress.Xpf.Editors.EditorStringId), endsWithText)
        MyBase.AddString(CType(72, DevExpress.Xpf.Editors.EditorStringId), endsWithText)
        MyBase.AddString(CType(70, DevExpress.Xpf.Editors.EditorStringId), "NULL ან ცარიელი")
        MyBase.AddString(CType(278, DevExpress.Xpf.Editors.EditorStringId), "უდრის")
        MyBase.AddString(CType(279, DevExpress.Xpf.Editors.EditorStringId), ">")
        MyBase.AddString(CType(280, DevExpress.Xpf.Editors.EditorStringId), ">=")
        ' The date-interval labels on 295 to 307 are written out of order, and 300, 301 and 302
        ' are single-day labels. ID 301 has the same text as ID 416 near the end, but through two
        ' separate literals.
        MyBase.AddString(CType(295, DevExpress.Xpf.Editors.EditorStringId), "ამ წლის გარდა")
        MyBase.AddString(CType(305, DevExpress.Xpf.Editors.EditorStringId), "ამ თვემდე")
        MyBase.AddString(CType(303, DevExpress.Xpf.Editors.EditorStringId), "ამ კვირამდე")
        MyBase.AddString(CType(306, DevExpress.Xpf.Editors.EditorStringId), "ამ წლამდე")
        MyBase.AddString(CType(304, DevExpress.Xpf.Editors.EditorStringId), "გასულ კვირას")
        MyBase.AddString(CType(297, DevExpress.Xpf.Editors.EditorStringId), "ამ თვეზე გვიან")
        MyBase.AddString(CType(299, DevExpress.Xpf.Editors.EditorStringId), "ამ კვირაზე გვიან")
        MyBase.AddString(CType(296, DevExpress.Xpf.Editors.EditorStringId), "ამ წელზე გვიან")
        MyBase.AddString(CType(298, DevExpress.Xpf.Editors.EditorStringId), "მომავალ კვირას")
        MyBase.AddString(CType(281, DevExpress.Xpf.Editors.EditorStringId), "არ არის ცარიელი")
        MyBase.AddString(CType(282, DevExpress.Xpf.Editors.EditorStringId), "ცარიელია")
        MyBase.AddString(CType(307, DevExpress.Xpf.Editors.EditorStringId), "ამ წლამდე")
        MyBase.AddString(CType(301, DevExpress.Xpf.Editors.EditorStringId), "დღეს")
        MyBase.AddString(CType(300, DevExpress.Xpf.Editors.EditorStringId), "ხვალ")
        MyBase.AddString(CType(302, DevExpress.Xpf.Editors.EditorStringId), "გუშინ")
        MyBase.AddString(CType(283, DevExpress.Xpf.Editors.EditorStringId), "<")
        MyBase.AddString(CType(284, DevExpress.Xpf.Editors.EditorStringId), "<=")
        MyBase.AddString(CType(285, DevExpress.Xpf.Editors.EditorStringId), "მსგავსია (Like)")
        MyBase.AddString(CType(286, DevExpress.Xpf.Editors.EditorStringId), "მონიშნული მნიშვნელობებიდან არც ერთი")
        MyBase.AddString(CType(287, DevExpress.Xpf.Editors.EditorStringId), "არ ეკუთვნის დიაპაზონს")
        MyBase.AddString(CType(290, DevExpress.Xpf.Editors.EditorStringId), "არ არის მსგავსი (Not Like)")
        ' {0} and {1} are composite-format slots filled by argument position. With arguments (3,
        ' "x"), the text would read with 3 in the first slot and x in the second. A retranslation
        ' must keep both slots.
        MyBase.AddString(CType(102, DevExpress.Xpf.Editors.EditorStringId), "მონიშნული მნიშვნელობა შეიცავს დაუშვებელ სიმბოლოს (სტრიქონი {0}, სიმბოლო {1})")
        MyBase.AddString(CType(103, DevExpress.Xpf.Editors.EditorStringId), "აღნიშნული გამონათქვამი მცდარია")
        MyBase.AddString(CType(74, DevExpress.Xpf.Editors.EditorStringId), "შორის")
        ' IDs 80 to 101 hold bare operator symbols and keywords, with no Georgian. 80 to 94 run
        ' "&", "|", "^", "/", "=", ">", ">=", "<", "<=", "Like", "-", "%", "*", "<>", "+". 95 to
        ' 99 are "~", "Is Null", "-", "Not", "+", and 100 and 101 are "And" and "Or".
        MyBase.AddString(CType(80, DevExpress.Xpf.Editors.EditorStringId), "&")
        MyBase.AddString(CType(81, DevExpress.Xpf.Editors.EditorStringId), "|")
        MyBase.AddString(CType(82, DevExpress.Xpf.Editors.EditorStringId), "^")
        MyBase.AddString(CType(83, DevExpress.Xpf.Editors.EditorStringId), "/")
        MyBase.AddString(CType(84, DevExpress.Xpf.Editors.EditorStringId), "=")
        MyBase.AddString(CType(85, DevExpress.Xpf.Editors.EditorStringId), ">")
        MyBase.AddString(CType(86, DevExpress.Xpf.Editors.EditorStringId), ">=")
        MyBase.AddString(CType(87, DevExpress.Xpf.Editors.EditorStringId), "<")
        MyBase.AddString(CType(88, DevExpress.Xpf.Editors.EditorStringId), "<=")
        MyBase.AddString(CType(89, DevExpress.Xpf.Editors.EditorStringId), "Like")
        MyBase.AddString(CType(90, DevExpress.Xpf.Editors.EditorStringId), "-")
        MyBase.AddString(CType(91, DevExpress.Xpf.Editors.EditorStringId), "%")
        MyBase.AddString(CType(92, DevExpress.Xpf.Editors.EditorStringId), "*")
        MyBase.AddString(CType(93, DevExpress.Xpf.Editors.EditorStringId), "<>")
        MyBase.AddString(CType(94, DevExpress.Xpf.Editors.EditorStringId), "+")
        MyBase.AddString(CType(100, DevExpress.Xpf.Editors.EditorStringId), "And")
        MyBase.AddString(CType(101, DevExpress.Xpf.Editors.EditorStringId), "Or")
        ' IDs 74, 76, 78 and 79 are set, while 75 and 77 are not, so those two keep the base text.
        MyBase.AddString(CType(76, DevExpress.Xpf.Editors.EditorStringId), "In")
        MyBase.AddString(CType(78, DevExpress.Xpf.Editors.EditorStringId), "Is Not Null")
        MyBase.AddString(CType(79, DevExpress.Xpf.Editors.EditorStringId), "Not Like")
        MyBase.AddString(CType(95, DevExpress.Xpf.Editors.EditorStringId), "~")
        MyBase.AddString(CType(96, DevExpress.Xpf.Editors.EditorStringId), "Is Null")
        MyBase.AddString(CType(97, DevExpress.Xpf.Editors.EditorStringId), "-")
        MyBase.AddString(CType(98, DevExpress.Xpf.Editors.EditorStringId), "Not")
        MyBase.AddString(CType(99, DevExpress.Xpf.Editors.EditorStringId), "+")
        ' IDs 333, 348 and 349 stand alone, apart from the surrounding groups. ID 347 is set only
        ' at the end of the method.
        MyBase.AddString(CType(333, DevExpress.Xpf.Editors.EditorStringId), "თარიღის ოპერატორები")
        MyBase.AddString(CType(348, DevExpress.Xpf.Editors.EditorStringId), "მონიშნულია")
        MyBase.AddString(CType(349, DevExpress.Xpf.Editors.EditorStringId), "არ არის მონიშნული")
        MyBase.AddString(CType(269, DevExpress.Xpf.Editors.EditorStringId), "<შეავსეთ მნიშვნელობა>")
        ' Every ID from 258 through 270 is set, but across two places. 258 to 261, 264, 265, 267,
        ' 268 and 269 are here in Georgian. 262, 263, 266 and 270 come near the end with English
        ' text.
        MyBase.AddString(CType(264, DevExpress.Xpf.Editors.EditorStringId), "პირობის დამატება")
        MyBase.AddString(CType(265, DevExpress.Xpf.Editors.EditorStringId), "ჯგუფის დამატება")
        MyBase.AddString(CType(258, DevExpress.Xpf.Editors.EditorStringId), "და")
        MyBase.AddString(CType(268, DevExpress.Xpf.Editors.EditorStringId), "ყველას წაშლა")
        MyBase.AddString(CType(260, DevExpress.Xpf.Editors.EditorStringId), "არა და")
        MyBase.AddString(CType(261, DevExpress.Xpf.Editors.EditorStringId), "არა ან")
        MyBase.AddString(CType(259, DevExpress.Xpf.Editors.EditorStringId), "ან")
        MyBase.AddString(CType(267, DevExpress.Xpf.Editors.EditorStringId), "ჯგუფის წაშლა")
        ' The four filter-command labels 372 to 375 are written in the order 373, 375, 372, 374.
        ' With 376 to 379 set elsewhere, the whole 372 to 379 range is covered.
        MyBase.AddString(CType(373, DevExpress.Xpf.Editors.EditorStringId), "ფილტრის გასუფთავება")
        MyBase.AddString(CType(375, DevExpress.Xpf.Editors.EditorStringId), "ფილტრის გაპასიურება")
        MyBase.AddString(CType(372, DevExpress.Xpf.Editors.EditorStringId), "ფილტრის რედაქტირება")
        MyBase.AddString(CType(374, DevExpress.Xpf.Editors.EditorStringId), "ფილტრის გააქტიურება")
        ' IDs 350 to 357 are all set except 355, which keeps the base text.
        MyBase.AddString(CType(354, DevExpress.Xpf.Editors.EditorStringId), "ჩამონათვალში ახალი ელემნტის დამატება")
        MyBase.AddString(CType(356, DevExpress.Xpf.Editors.EditorStringId), "ამ ჯგუფისთვის ახალი პირობის დამატება")
        MyBase.AddString(CType(357, DevExpress.Xpf.Editors.EditorStringId), "ამ პირობის წაშლა")
        MyBase.AddString(CType(350, DevExpress.Xpf.Editors.EditorStringId), "ოპერაციები")
        MyBase.AddString(CType(351, DevExpress.Xpf.Editors.EditorStringId), "(დააჭირეთ Insert კლავიშს ან დამატება ღილაკს)")
        MyBase.AddString(CType(352, DevExpress.Xpf.Editors.EditorStringId), "(დააჭირეთ Delete კლავიშს ან წაშლა ღილაკს)")
        MyBase.AddString(CType(353, DevExpress.Xpf.Editors.EditorStringId), "სხვა მნიშვნელობისთვის ან სხვა ველის მნიშვნელობისთის შედარება")
        ' The value uses the description|pattern layout of a file-dialog filter. Segments
        ' alternate between a label and its patterns, and several patterns inside one segment are
        ' separated by ";". Here there are two pairs: the first label lists four extensions, and
        ' the second matches *.*.
        MyBase.AddString(CType(66, DevExpress.Xpf.Editors.EditorStringId), "სურათების ფაილები(*.BMP;*.JPG;*.GIF;*.PNG)|*.BMP;*.JPG;*.GIF;*.PNG|ყველა ფაილი (*.*)|*.*")
        ' This value has eight segments forming four label/pattern pairs: PNG, BMP, JPG and GIF,
        ' each with one pattern. Adding or removing one segment alone would break the pairing.
        MyBase.AddString(CType(68, DevExpress.Xpf.Editors.EditorStringId), "PNG(*.png)|*.png|BMP(*.bmp)|*.BMP|JPG(*.jpg)|*.jpg|GIF(*.gif)|*.gif")
        MyBase.AddString(CType(5, DevExpress.Xpf.Editors.EditorStringId), "არა")
        MyBase.AddString(CType(0, DevExpress.Xpf.Editors.EditorStringId), "შესრულება")
        MyBase.AddString(CType(9, DevExpress.Xpf.Editors.EditorStringId), "გახსნა")
        MyBase.AddString(CType(13, DevExpress.Xpf.Editors.EditorStringId), "მნიშვნელობა, დასაშვებ საზღვრებს გარეთაა")
        ' IDs 376 and 377 are adjacent texts written in reverse order. Their Latin words Caps Lock
        ' are kept inside the Georgian literals.
        MyBase.AddString(CType(377, DevExpress.Xpf.Editors.EditorStringId), "გათიშეთ Caps Lock-ი პაროლის აკრეფისას")
        MyBase.AddString(CType(376, DevExpress.Xpf.Editors.EditorStringId), "Caps Lock -ი ჩართულია")
        MyBase.AddString(CType(7, DevExpress.Xpf.Editors.EditorStringId), "ჩასმა(Paste)")
        MyBase.AddString(CType(10, DevExpress.Xpf.Editors.EditorStringId), "დამახსოვრება")
        MyBase.AddString(CType(15, DevExpress.Xpf.Editors.EditorStringId), "(ყველას მონიშვნა)")
        ' IDs 412, 413 and 416 are set, and 414 and 415 are not. ID 416 has the same text as ID
        ' 301 but through its own literal.
        MyBase.AddString(CType(412, DevExpress.Xpf.Editors.EditorStringId), "მონიშნულები")
        MyBase.AddString(CType(413, DevExpress.Xpf.Editors.EditorStringId), "არამონიშნულები")
        MyBase.AddString(CType(416, DevExpress.Xpf.Editors.EditorStringId), "დღეს")
        MyBase.AddString(CType(378, DevExpress.Xpf.Editors.EditorStringId), "მონაცემების ჩატვირთვა...")
        MyBase.AddString(CType(4, DevExpress.Xpf.Editors.EditorStringId), "დიახ")
        MyBase.AddString(CType(14, DevExpress.Xpf.Editors.EditorStringId), "მნიშვნელობა არ შეესაბამება ნიღაბს")
        ' IDs 368 to 370 keep English texts beginning with "Sort:" and are stored exactly as
        ' written, like the Georgian ones.
        MyBase.AddString(CType(368, DevExpress.Xpf.Editors.EditorStringId), "Sort: Value")
        MyBase.AddString(CType(369, DevExpress.Xpf.Editors.EditorStringId), "Sort: AvailableFirst")
        MyBase.AddString(CType(370, DevExpress.Xpf.Editors.EditorStringId), "Sort: Quantity")
        MyBase.AddString(CType(262, DevExpress.Xpf.Editors.EditorStringId), "Not And")
        MyBase.AddString(CType(263, DevExpress.Xpf.Editors.EditorStringId), "Nor Or")
        MyBase.AddString(CType(266, DevExpress.Xpf.Editors.EditorStringId), "Add custom expression")
        MyBase.AddString(CType(270, DevExpress.Xpf.Editors.EditorStringId), "Enter an expression")
        ' These are the last writes in the method. No later call in this class changes their text,
        ' and 293 and 294 complete the 272 to 307 range.
        MyBase.AddString(CType(347, DevExpress.Xpf.Editors.EditorStringId), "Date intervals")
        MyBase.AddString(CType(293, DevExpress.Xpf.Editors.EditorStringId), "Is between dates")
        MyBase.AddString(CType(294, DevExpress.Xpf.Editors.EditorStringId), "Is on dates")
    End Sub
End Class
