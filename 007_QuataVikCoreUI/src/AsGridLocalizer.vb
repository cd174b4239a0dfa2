' Supplies Armenian text for the DevExpress WPF grid's built-in captions, menu items, summary
' templates and filter labels by subclassing its grid localizer. The single override first lets
' the base class fill its default string table, then registers replacement text with AddString,
' one call per numeric grid string identifier. Any identifier not listed here keeps whatever text
' the base class supplied. The class holds no state of its own; all text goes into the table that
' the base localizer fills.
Imports DevExpress.Xpf.Grid

''' <summary>
''' Friend scope means only code in this assembly can create this localizer.
''' </summary>
Friend Class AsGridLocaLizer
    Inherits GridControlLocalizer

    ''' <summary>
    ''' Calling the base first seeds every default string, so the AddString calls that follow
    ''' replace only the identifiers they name and leave the rest intact.
    ''' </summary>
    Protected Overrides Sub PopulateStringTable()
        MyBase.PopulateStringTable()

        ' Each identifier is an integer cast to the GridControlStringId enum rather than a named
        ' member. The cast yields the enum value with that underlying number, and it compiles even
        ' when no member has that value, so a mistyped number raises no error.
        MyBase.AddString(CType(110, GridControlStringId), "Ձևափոխել")
        MyBase.AddString(CType(113, GridControlStringId), "Խմբագիր")
        MyBase.AddString(CType(115, GridControlStringId), "Սյուներ")
        MyBase.AddString(CType(34, GridControlStringId), "Սյուների ընտրում")
        MyBase.AddString(CType(37, GridControlStringId), "Տեղափոխել սյունը այստեղ")

        ' The custom numeric format #.## prints at most two decimals and drops trailing zeros. For
        ' example, 12.345 becomes "12.35" and 4 becomes "4". Because every digit is optional, a
        ' value of 0 prints as an empty string.
        MyBase.AddString(CType(25, GridControlStringId), "{0:#.##}")
        MyBase.AddString(CType(30, GridControlStringId), "{0:#.##}")
        ' Composite format indices need not appear in order, so {1} can lead the text and {0} can
        ' follow it. Both arguments are filled by position, wherever they sit in the template.
        MyBase.AddString(CType(9, GridControlStringId), "{1}-ի Միջ. {0:#.##}")
        MyBase.AddString(CType(6, GridControlStringId), "Քանակ {0}")
        ' A bare {0} has no format specifier, so the value prints with its default ToString text
        ' and keeps all of its decimals.
        MyBase.AddString(CType(8, GridControlStringId), "{1}-ի Մաքս. {0}")
        MyBase.AddString(CType(7, GridControlStringId), "{1}-ի Մին. {0}")
        MyBase.AddString(CType(10, GridControlStringId), "{1}-ի Գում. {0:#.##}")
        MyBase.AddString(CType(19, GridControlStringId), "{1}-ի Միջ. {0:#.##}")
        MyBase.AddString(CType(16, GridControlStringId), "Քանակ {0}")
        MyBase.AddString(CType(18, GridControlStringId), "{1}-ի Մաքս. {0}")
        MyBase.AddString(CType(17, GridControlStringId), "{1}-ի Մին. {0}")
        MyBase.AddString(CType(20, GridControlStringId), "{1}-ի Գում. {0:#.##}")
        ' From here to the next blank line, the templates use only {0}, so any second argument is
        ' simply not shown.
        MyBase.AddString(CType(14, GridControlStringId), "Միջ. {0:#.##}")
        MyBase.AddString(CType(11, GridControlStringId), "Քանակ {0}")
        MyBase.AddString(CType(13, GridControlStringId), "Մաքս. {0}")
        MyBase.AddString(CType(12, GridControlStringId), "Մին. {0}")
        MyBase.AddString(CType(15, GridControlStringId), "{0:#.##}")

        MyBase.AddString(CType(3, GridControlStringId), "Սխալ")
        MyBase.AddString(CType(122, GridControlStringId), "Ֆիլտր")
        MyBase.AddString(CType(1, GridControlStringId), "Սյունով խմբավորելու համար, քաշեք սյան վերնագիրը այստեղ")
        MyBase.AddString(CType(41, GridControlStringId), "Սեղմեք այստեղ, նոր տող ավելացնելու համար")

        ' This one value holds many labels separated by semicolons. They run from older periods
        ' through yesterday, today and tomorrow to later ones. Runs of consecutive semicolons
        ' create empty entries between the week labels and the day labels, and those empty entries
        ' are part of the value.
        MyBase.AddString(CType(5, GridControlStringId), "Ավելի հին;Անցյալ ամիս;Նախորդ ամիսներին;3 շաբաթ առաջ;2 շաբաթ առաջ;Նախորդ շաբաթ;;;;;;;;Երեկ;Այսօր;Վաղը;;;;;;;;Հաջորդ շաբաթ;2 շաբաթ հետո;3 շաբաթ հետո;Այս ամսվանից ուշ;Հաջորդ ամիս;Ավելի ուշ;")
        MyBase.AddString(CType(112, GridControlStringId), "Ընդամենը ըստ խմբերի")
        MyBase.AddString(CType(4, GridControlStringId), "Ցանկանում եք Ճշտել արժեքը?")

        MyBase.AddString(CType(93, GridControlStringId), "Սյունը ընդլայնել ըստ պարունակության")
        MyBase.AddString(CType(94, GridControlStringId), "Բոլոր սյուները ընդլայնել ըստ պարունակության")
        MyBase.AddString(CType(96, GridControlStringId), "Մաքրել ֆիլտրը")

        MyBase.AddString(CType(74, GridControlStringId), "Մաքրել դասավորվածությունը")
        MyBase.AddString(CType(97, GridControlStringId), "Ֆիլտր")
        MyBase.AddString(CType(100, GridControlStringId), "Ձախ")
        MyBase.AddString(CType(99, GridControlStringId), "-----")
        MyBase.AddString(CType(101, GridControlStringId), "Աջ")
        MyBase.AddString(CType(98, GridControlStringId), "Ֆիքսված")
        MyBase.AddString(CType(76, GridControlStringId), "Խմբավորել այս սյունով")
        MyBase.AddString(CType(79, GridControlStringId), "Խմբի միջակայք")
        MyBase.AddString(CType(81, GridControlStringId), "Օր")
        MyBase.AddString(CType(82, GridControlStringId), "Ամիս")
        MyBase.AddString(CType(80, GridControlStringId), "Չկիրառել")
        MyBase.AddString(CType(84, GridControlStringId), "Միջակայքերով")
        MyBase.AddString(CType(83, GridControlStringId), "Տարի")
        MyBase.AddString(CType(92, GridControlStringId), "Ենթագումարներ")
        ' Three indices appear here in the order {1}, {0}, {2}, and {0} is wrapped in literal
        ' single quotes that print around its value.
        MyBase.AddString(CType(91, GridControlStringId), "{1} խմբավորել '{0}' - {2}")
        MyBase.AddString(CType(86, GridControlStringId), "Փակել սյուների ընտրման գործիքը")
        MyBase.AddString(CType(78, GridControlStringId), "Փակել խմբավորման վահանակը")
        MyBase.AddString(CType(89, GridControlStringId), "Մաքրել գումարների դասավորվածությունը")
        MyBase.AddString(CType(85, GridControlStringId), "Ընտրել սյուները")
        MyBase.AddString(CType(77, GridControlStringId), "Բերել խմբավորման վահանակը")
        MyBase.AddString(CType(65, GridControlStringId), "Դասավորել աճման կարգով")
        MyBase.AddString(CType(67, GridControlStringId), "Աճողական")
        MyBase.AddString(CType(68, GridControlStringId), "Նվազման կարգով")
        MyBase.AddString(CType(66, GridControlStringId), "Դասավորել նվազման կարգով")

        MyBase.AddString(CType(90, GridControlStringId), "Դասավորել ըստ ենթագումարների")
        MyBase.AddString(CType(95, GridControlStringId), "Արտահայտությունների խմբագիր")
        MyBase.AddString(CType(75, GridControlStringId), "Ապախմբավորել")
        MyBase.AddString(CType(108, GridControlStringId), "Միջին")
        MyBase.AddString(CType(107, GridControlStringId), "Քանակ")
        MyBase.AddString(CType(110, GridControlStringId), "Ձևափոխել...")
        MyBase.AddString(CType(106, GridControlStringId), "Մաքսիմում")
        MyBase.AddString(CType(105, GridControlStringId), "Մինիմում")
        MyBase.AddString(CType(104, GridControlStringId), "Գումար")

        MyBase.AddString(CType(64, GridControlStringId), "Մաքրել խմբավորումը")
        MyBase.AddString(CType(63, GridControlStringId), "Փակել բոլոր խմբերը")
        MyBase.AddString(CType(62, GridControlStringId), "Բացել բոլոր խմբերը")

        MyBase.AddString(CType(31, GridControlStringId), "Բոլորը")
        MyBase.AddString(CType(32, GridControlStringId), "Միայն դատարկները")
        MyBase.AddString(CType(33, GridControlStringId), "Միայն ոչ դատարկները")

        MyBase.AddString(CType(115, GridControlStringId), "Կետերը")
        MyBase.AddString(CType(116, GridControlStringId), "Դասավորում")

        MyBase.AddString(CType(113, GridControlStringId), "Խմբավորումների մնացորդներ")
        MyBase.AddString(CType(120, GridControlStringId), "Վերև")
        MyBase.AddString(CType(121, GridControlStringId), "Ներքև")
        MyBase.AddString(CType(102, GridControlStringId), "Փնտրել (Ctrl+F)")
        MyBase.AddString(CType(103, GridControlStringId), "Փակել փնտրելը")

        MyBase.AddString(CType(48, GridControlStringId), "Մաքրել ֆիլտրը")
        MyBase.AddString(CType(56, GridControlStringId), "Մուտք արեք արժեքը")

        MyBase.AddString(CType(49, GridControlStringId), "Սկիզբ")
        MyBase.AddString(CType(50, GridControlStringId), "Վերջ")

        MyBase.AddString(CType(47, GridControlStringId), "Ֆիլտրելու կանոններ")

        ' The labels from here to the end contain no braces or placeholders. Their text can be
        ' changed freely without having to match any argument count.
        MyBase.AddString(CType(51, GridControlStringId), "Փնտրել")
        MyBase.AddString(CType(52, GridControlStringId), "Բոլորը")
        MyBase.AddString(CType(55, GridControlStringId), "Օր")
        MyBase.AddString(CType(54, GridControlStringId), "Ամիս")
        MyBase.AddString(CType(53, GridControlStringId), "Տարի")
        MyBase.AddString(CType(58, GridControlStringId), "Ընտրեք ամսաթիվը")
        MyBase.AddString(CType(57, GridControlStringId), "Ընտրեք արժեքը")
        MyBase.AddString(CType(46, GridControlStringId), "Արժեքներ")
        MyBase.AddString(CType(122, GridControlStringId), "Ֆիլտրել")
        MyBase.AddString(CType(59, GridControlStringId), "Ավելացնել ընթացիկ նշումը ֆիլտրին")
    End Sub

End Class
