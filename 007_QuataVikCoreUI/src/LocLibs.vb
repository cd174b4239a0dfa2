' Supplies replacement display text for several DevExpress WPF controls: the data grid, the
' ribbon, the search panel, the message box and the docking panels. Each class derives from the
' matching DevExpress localizer and overrides PopulateStringTable. That override first lets the
' base class load its default table, then swaps in new text for chosen integer string IDs. The
' grid, ribbon, search-panel and message-box tables use Georgian text, while the docking table
' uses Armenian text. Any ID that no class lists keeps the library's default wording.
Imports DevExpress.Utils.Localization
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Docking.Base
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Ribbon

''' <summary>
''' Grid localizer covering menu captions, panel prompts, filter editor labels and the composite
''' format strings used for summary and group-row values.
''' </summary>
Friend Class AsGridLocaLizerGE
    Inherits GridControlLocalizer

    Protected Overrides Sub PopulateStringTable()
        ' The base call comes first so the default table is filled before the AddString calls
        ' below replace individual entries on top of it.
        MyBase.PopulateStringTable()
        AddString(110, "გადაკეთება")
        AddString(113, "რედაქტორი")
        AddString(115, "სვეტები")
        AddString(34, "სვეტების შერჩევა")
        AddString(37, "სვეტის აქ გადმოტანა")
        ' The custom format #.## rounds to two decimals and drops trailing zeros. For example,
        ' 12.50 shows as 12.5 and 2.456 shows as 2.46, while 0 shows as an empty string because
        ' neither digit position is required.
        AddString(25, "{0:#.##}")
        AddString(30, "{0:#.##}")
        ' In these composite strings {0} receives the first format argument and {1} the second.
        ' With arguments 7.5 and "Price", this entry reads "Price-ის საშ. 7.5".
        AddString(9, "{1}-ის საშ. {0:#.##}")
        AddString(6, "რაოდენობა {0}")
        ' The max and min entries use a bare {0} with no format, so their value prints with its
        ' default text; 3.14159 stays unrounded, unlike the #.## entries.
        AddString(8, "{1}-ის მაქს. {0}")
        AddString(7, "{1}-ის მინ. {0}")
        AddString(10, "{1}-ის ჯამი {0:#.##}")
        AddString(19, "{1}-ის საშ. {0:#.##}")
        AddString(16, "რაოდენობა {0}")
        AddString(18, "{1}-ის მაქს. {0}")
        AddString(17, "{1}-ის მინ. {0}")
        AddString(20, "{1}-ის ჯამი {0:#.##}")
        AddString(14, "საშ. {0:#.##}")
        AddString(11, "რაოდენობა {0}")
        AddString(13, "მაქს. {0}")
        AddString(12, "მინ. {0}")
        AddString(15, "{0:#.##}")
        AddString(3, "შეცდომა")
        AddString(122, "ფილტრი")
        AddString(1, "სვეტით დაჯგუფებისთვის, გადმოქაჩეთ მისი სათაური აქ")
        AddString(41, "დააჭირეთ აქ, ახალი სტრიქონის დამატებისთვის")
        ' One string holds a whole list of date-group labels separated by semicolons. The labels
        ' run from older past periods through yesterday, today and tomorrow to later periods. The
        ' empty entries between them still count as list items, so removing one would shift every
        ' later label.
        AddString(5, "უფრო ძველი;გასულ თვეს;წინა თვეებში;3 კვირის წინ;2 კვირის წინ;გასულ კვირას;;;;;;;;გუშინ;დღეს;ხვალ;;;;;;;;მომდევნო კვირას;2 კვირის შემდეგ;3 კვირის შემდეგ;ამ თვეზე მოგვიანებით;მომდევნო თვეს;უფრო გვიან;")
        AddString(112, "სულ ჯგუფების მიხედვით")
        AddString(4, "გსურთ მნიშვნელობის გარკვევა?")
        AddString(93, "სვეტის გაფართოება შემცველობის მიხედვით")
        AddString(94, "ყველა სვეტის გაფართოება შემცველობის მიხედვით")
        AddString(96, "ფილტრის გასუფთავება")
        AddString(74, "სორტირების წაშლა")
        AddString(97, "ფილტრი")
        AddString(100, "მარცხენა")
        AddString(99, "-----")
        AddString(101, "მარჯვენა")
        AddString(98, "ფიქსირებული")
        AddString(76, "დაჯგუფება ამ სვეტით")
        AddString(79, "ჯგუფის დიაპაზონი")
        AddString(81, "დღე")
        AddString(82, "თვე")
        AddString(80, "არ გამოყენება")
        AddString(84, "დიაპაზონებით")
        AddString(83, "წელი")
        AddString(92, "ქვეჯამები")
        ' This entry uses three placeholders, {0} wrapped in quotes, so it expects three format
        ' arguments rather than the one or two used above.
        AddString(91, "{1} დაჯგუფება '{0}' - {2}")
        AddString(86, "სვეტების შერჩევის ინსტრუმენტის დახურვა")
        AddString(78, "დაჯგუფების პანელის დახურვა")
        AddString(89, "ჯამების განლაგების წაშლა")
        AddString(85, "სვეტების ამორჩევა")
        AddString(77, "დაჯგუფების პანელის გამოტანა")
        AddString(65, "ზრდადობის მიხედვით დალაგება")
        AddString(67, "ზრდადი")
        AddString(68, "კლებადობის მიხედვით")
        AddString(66, "კლებადობის მიხედვით დალაგება")
        AddString(90, "ქვეჯამების მიხედვით დალაგება")
        AddString(95, "გამონათქვამების რედაქტორი")
        AddString(75, "განჯგუფება")
        AddString(108, "საშუალო")
        AddString(107, "რაოდენობა")
        AddString(110, "გადაკეთება...")
        AddString(106, "მაქსიმუმი")
        AddString(105, "მინიმუმი")
        AddString(104, "ჯამი")
        AddString(64, "დაჯგუფების გასუფთავება")
        AddString(63, "ყველა ჯგუფის დახურვა")
        AddString(62, "ყველა ჯგუფის გახსნა")
        AddString(31, "ყველა")
        AddString(32, "მხოლოდ ცარიელები")
        AddString(33, "მხოლოდ შევსებულები")
        AddString(115, "წერტილები")
        AddString(116, "განლაგება")
        AddString(113, "დაჯგუფებების ნაშთები")
        AddString(120, "ზევით")
        AddString(121, "ქვევით")
        AddString(102, "ძებნა (Ctrl+F)")
        AddString(103, "ძებნის დახურვა")
        AddString(48, "ფილტრის გასუფთავება")
        AddString(56, "შეავსეთ მნიშვნელობები")
        AddString(49, "დან")
        AddString(50, "მდე")
        AddString(47, "გაფილტვრის პირობა")
        AddString(51, "ძებნა")
        AddString(52, "ყველა")
        AddString(55, "დღე")
        AddString(54, "თვე")
        AddString(53, "წელი")
        AddString(58, "თარიღის არჩევა")
        AddString(57, "მნიშვნელობის არჩევა")
        AddString(46, "მნიშვნელობები")
        AddString(122, "გაფილტვრა")
        AddString(59, "მიმდინარე მონიშვნის ფილტრში დამატება")
    End Sub
End Class
Friend Class AsRibbonLocaLizerGE
    Inherits RibbonControlLocalizer
    Protected Overrides Sub PopulateStringTable()
        ' Defaults load first, then only the quick access toolbar, ribbon-minimize and customize
        ' captions listed below are replaced.
        MyBase.PopulateStringTable()
        AddString(4, "სწრაფი წვდომის პანელში დამატება")
        AddString(0, "სწრაფი წვდომის პანელის ქვევით გამოტანა")
        AddString(1, "სწრაფი წვდომის პანელის ზევით გამოტანა")
        AddString(3, "სწრაფი წვდომის პანელიდან წაშლა")
        AddString(2, "ლენტის შემოკლება")
        AddString(36, "გადაკეთება")
        AddString(40, "გადაკეთება")
    End Sub
End Class
Friend Class AsSearchPanelLocaLizerGE
    Inherits SearchPanelLocalizer
    Protected Overrides Sub PopulateStringTable()
        ' The base call again precedes the overrides; the entries cover find and replace buttons,
        ' option captions and match-option labels.
        MyBase.PopulateStringTable()
        AddString(4, "ჩანაცვლება")
        AddString(5, "ყველას ჩანაცვლება")
        AddString(2, "დახურვა")
        AddString(0, "შემდეგის პოვნა")
        AddString(1, "წინას მოძებნა")
        AddString(3, "პირობები")
        AddString(6, "ძებნა")
        AddString(7, "ჩანაცვლება")
        AddString(8, "ფონტის ზომის გათვალისწინება")
        AddString(10, "რეგულარული გამონათქვამი")
        AddString(9, "სრული სიტყვის ძებნა")
    End Sub
End Class
Friend Class AsMsgBoxLocaLizerGE
    Inherits DXMessageBoxLocalizer
    Protected Overrides Sub PopulateStringTable()
        ' Only four button captions are replaced here; every other message-box string keeps the
        ' library default.
        MyBase.PopulateStringTable()
        AddString(1, "გაუქმება")
        AddString(3, "არა")
        AddString(0, "შესრულება")
        AddString(2, "დიახ")
    End Sub
End Class

Friend Class AsDockingLocalizer
    Inherits DockingLocalizer

    Protected Overrides Sub PopulateStringTable()
        ' Docking captions are Armenian. IDs 16 and 69 receive identical text, as do 18 and 68, so
        ' each of those captions reads the same in both places.
        MyBase.PopulateStringTable()
        AddString(15, "Լողացող")
        AddString(50, "Փակել մյուսները")
        AddString(51, "Ամրացնել ներդիրը")
        AddString(14, "Ամրացնել")
        AddString(16, "Ավտոմատ փակել")
        AddString(18, "Փակել")
        AddString(46, "Նոր հորիզոնական խումբ")
        AddString(47, "Նոր ուղղահայաց խումբ")
        AddString(49, "Տեղավորել էջանիշերի հաջորդ խմբում")
        AddString(48, "Տեղավորել էջանիշերի նախորդ խմբում")
        AddString(69, "Ավտոմատ փակել")
        AddString(68, "Փակել")
    End Sub
End Class
