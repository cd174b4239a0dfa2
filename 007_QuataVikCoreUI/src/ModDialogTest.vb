' Builds and shows one modal DialogWindow that exercises its control factories: dates, times,
' month-year pickers, check boxes, strings of many widths, numerics, drop-downs and radio buttons.
' The controls are spread over tabs, mostly in plain, empty, Required, read-only and read-only
' Required variants. Every control is registered under a key. Values are written either through
' the dialog's dt and dxi lookups by that key or directly on the control returned by the Add
' method. The procedure returns only after the dialog is closed, and it reads no values back.
Imports DevExpress.Xpf.LayoutControl

Public Module ModDialogTest
    Public Sub TestDialog()
        Dim d As New DialogWindow(Nothing)
        With d
            .Caption = "Դիալոգի տեստեր"

            ' The group is created with the Group view and then switched to Tabs. Each child group
            ' added with l as parent then shows as a tab whose caption is its Header.
            Dim l As LayoutGroup = .AddVerticalLayoutGroup(Nothing, LayoutGroupView.Group)
            l.View = LayoutGroupView.Tabs

            ' The date tab has two GroupBox columns; the second repeats the five cases of the
            ' first with True as the fourth argument.
            Dim lh As LayoutGroup = .AddHorizontalLayoutGroup(l)
            lh.Header = "Ամսաթվեր"
            Dim lhv As LayoutGroup
            lhv = .AddVerticalLayoutGroup(lh)
            lhv.View = LayoutGroupView.GroupBox
            lhv.Header = "Կարճ"
            ' dt writes by key into the control just added; Today fills the first case, and
            ' Nothing leaves the second empty.
            .AddDateControl(lhv, "ds1", "Հասարակ")
            .dt("ds1") = Today
            .AddDateControl(lhv, "ds2", "Դատարկ")
            .dt("ds2") = Nothing
            .AddDateControl(lhv, "ds3", "Required", False, True)
            .dt("ds3") = Nothing
            Dim c As DateEditControl
            ' The Add methods return the control, so the read-only cases set EditValue and
            ' IsReadOnly on it directly instead of through dt.
            c = .AddDateControl(lhv, "ds4", "Readonly", False, True)
            c.EditValue = Today
            c.IsReadOnly = True
            ' ds5 gets no value, so it shows an empty read-only control beside the filled one in
            ' ds4.
            .AddDateControl(lhv, "ds5", "Required Readonly", False, True).IsReadOnly = True

            lhv = .AddVerticalLayoutGroup(lh)
            lhv.View = LayoutGroupView.GroupBox
            lhv.Header = "Երկար "
            .AddDateControl(lhv, "dl1", "Հասարակ", True)
            .dt("dl1") = Today
            .AddDateControl(lhv, "dl2", "Դատարկ", True)
            .dt("dl2") = Nothing
            .AddDateControl(lhv, "dl3", "Required", True, True)
            .dt("dl3") = Nothing
            c = .AddDateControl(lhv, "dl4", "Readonly", True, True)
            c.EditValue = Today
            c.IsReadOnly = True
            .AddDateControl(lhv, "dl5", "Required Readonly", True, True).IsReadOnly = True

            Dim lhh As LayoutGroup = .AddHorizontalLayoutGroup(l)
            lhh.Header = "Ժամեր"
            lhv = .AddVerticalLayoutGroup(lhh)
            lhv.View = LayoutGroupView.GroupBox
            lhv.Header = "Կարճ"
            .AddTimeControl(lhv, "ts1", "Հասարակ")
            ' Time values are strings. The empty cases use spaces with the colons kept, the same
            ' length as the filled value: five characters here and eight in the long column.
            .dt("ts1") = "15:01"
            .AddTimeControl(lhv, "ts2", "Դատարկ")
            .dt("ts2") = "  :  "
            .AddTimeControl(lhv, "ts3", "Required", False, True)
            .dt("ts3") = "  :  "
            Dim d2 As TimeEditControl
            d2 = .AddTimeControl(lhv, "ts4", "Readonly", False, True)
            d2.EditValue = "15:01"
            d2.IsReadOnly = True
            .AddTimeControl(lhv, "ts5", "Required Readonly", False, True).IsReadOnly = True

            lhv = .AddVerticalLayoutGroup(lhh)
            lhv.View = LayoutGroupView.GroupBox
            lhv.Header = "Երկար "
            .AddTimeControl(lhv, "tl1", "Հասարակ", True)
            .dt("tl1") = "15:01:01"
            .AddTimeControl(lhv, "tl2", "Դատարկ", True)
            .dt("tl2") = "  :  :  "
            .AddTimeControl(lhv, "tl3", "Required", True, True)
            .dt("tl3") = "  :  :  "
            d2 = .AddTimeControl(lhv, "tl4", "Readonly", True, True)
            d2.EditValue = "15:01:01"
            d2.IsReadOnly = True
            .AddTimeControl(lhv, "tl5", "Required Readonly", True, True).IsReadOnly = True


            Dim lm As LayoutGroup = .AddVerticalLayoutGroup(l)
            lm.Header = "Ամիս Տարի"
            .AddMonthYearControl(lm, "dmy1", "Հասարակ", True)
            .dt("dmy1") = Today
            .AddMonthYearControl(lm, "dmy2", "Դատարկ", True)
            .dt("dmy2") = Nothing
            .AddMonthYearControl(lm, "dmy3", "Required", True, True)
            .dt("dmy3") = Nothing
            Dim c1 As MonthYearControl = .AddMonthYearControl(lm, "dmy4", "Readonly", True, True)
            c1.EditValue = Today
            c1.IsReadOnly = True
            .AddMonthYearControl(lm, "dmy5", "Required Readonly", True, True).IsReadOnly = True

            Dim lb As LayoutGroup = .AddVerticalLayoutGroup(l)
            lb.Header = "Ստուգավանդակներ"
            ' cb1 and cb3 keep their initial state; cb2 and cb4 are checked, with cb4 checked
            ' after it is made read-only.
            .AddBooleanControl(lb, "cb1", "Չընտրած")
            .AddBooleanControl(lb, "cb2", "Ընտրած").IsChecked = True
            .AddBooleanControl(lb, "cb3", "Readonly չընտրած").IsReadOnly = True
            Dim cb4 As CheckEditExt = .AddBooleanControl(lb, "cb4", "Readonly ընտրած")
            cb4.IsReadOnly = True
            cb4.IsChecked = True

            Dim l1 As LayoutGroup = .AddHorizontalLayoutGroup(l)
            l1.Header = "Տողեր 1"
            Dim lv1 As LayoutGroup
            lv1 = .AddVerticalLayoutGroup(l1)
            ' k is used in the key and caption (for example C7) and as the width argument. The
            ' value written is k copies of W, so k = 7 gives WWWWWWW, matching the width argument.
            Dim k As Short
            For k = 4 To 11
                .AddStringControl(lv1, "C" & k, "C" & k, k).IsReadOnly = True
                ' dxi returns the control by key; it is cast to TextEditExt before EditValue is
                ' set.
                CType(.dxi("C" & k), TextEditExt).EditValue = New String("W", k)
            Next
            lv1 = .AddVerticalLayoutGroup(l1)
            For k = 12 To 19
                .AddStringControl(lv1, "C" & k, "C" & k, k).IsReadOnly = True
                CType(.dxi("C" & k), TextEditExt).EditValue = New String("W", k)
            Next

            Dim l2 As LayoutGroup = .AddHorizontalLayoutGroup(l)
            l2.Header = "Տողեր 2"
            Dim lv2 As LayoutGroup
            lv2 = .AddVerticalLayoutGroup(l2)
            ' Widths 1 to 3 are tried one by one in editable, read-only filled and read-only
            ' Required variants; C3 has no Required variant.
            .AddStringControl(lv2, "C1", "C1", 1)
            .AddStringControl(lv2, "C1R", "C1 RO", 1).IsReadOnly = True
            .dxi("C1R").EditValue = "W"
            .AddStringControl(lv2, "C1RR", "C1 RO Req.", 1, True).IsReadOnly = True
            .AddStringControl(lv2, "C2", "C2", 2)
            .AddStringControl(lv2, "C2R", "C2 RO", 2).IsReadOnly = True
            .dxi("C2R").EditValue = "WW"
            .AddStringControl(lv2, "C2RR", "C2 RO Req.", 2, True).IsReadOnly = True
            .AddStringControl(lv2, "C3", "C3", 3)
            .AddStringControl(lv2, "C3R", "C3 RO", 3).IsReadOnly = True
            .dxi("C3R").EditValue = "WWW"

            lv2 = .AddVerticalLayoutGroup(l2)
            ' Widths 20 to 27 continue the pattern of the first string tab in another column.
            For k = 20 To 27
                .AddStringControl(lv2, "C" & k, "C" & k, k).IsReadOnly = True
                CType(.dxi("C" & k), TextEditExt).EditValue = New String("W", k)
            Next
            lv2 = .AddVerticalLayoutGroup(l2)

            Dim ln As LayoutGroup = .AddHorizontalLayoutGroup(l)
            ln.Header = "Թվեր 1"
            Dim lvn As LayoutGroup = .AddVerticalLayoutGroup(ln)
            ' Each read-only numeric gets a negative value with as many nines as its fourth
            ' argument; for example, 5 gives -99999, so every width from 1 to 15 holds a value of
            ' that many digits.
            Dim ne1 As PopupCalcEditExt = .AddNumericControl(lvn, "n1", "N 1 RO", 1, 0, False, False, True)
            ne1.EditValue = -9D
            ne1.IsReadOnly = True
            Dim ne2 As PopupCalcEditExt = .AddNumericControl(lvn, "n2", "N 2 RO", 2, 0, False, False, True)
            ne2.EditValue = -99D
            ne2.IsReadOnly = True
            Dim ne3 As PopupCalcEditExt = .AddNumericControl(lvn, "n3", "N 3 RO", 3, 0, False, False, True)
            ne3.EditValue = -999D
            ne3.IsReadOnly = True
            Dim ne4 As PopupCalcEditExt = .AddNumericControl(lvn, "n4", "N 4 RO", 4, 0, False, False, True)
            ne4.EditValue = -9999D
            ne4.IsReadOnly = True
            Dim ne5 As PopupCalcEditExt = .AddNumericControl(lvn, "n5", "N 5 RO", 5, 0, False, False, True)
            ne5.EditValue = -99999D
            ne5.IsReadOnly = True
            Dim ne6 As PopupCalcEditExt = .AddNumericControl(lvn, "n6", "N 6 RO", 6, 0, False, False, True)
            ne6.EditValue = -999999D
            ne6.IsReadOnly = True
            Dim ne7 As PopupCalcEditExt = .AddNumericControl(lvn, "n7", "N 7 RO", 7, 0, False, False, True)
            ne7.EditValue = -9999999D
            ne7.IsReadOnly = True
            Dim ne8 As PopupCalcEditExt = .AddNumericControl(lvn, "n8", "N 8 RO", 8, 0, False, False, True)
            ne8.EditValue = -99999999D
            ne8.IsReadOnly = True

            lvn = .AddVerticalLayoutGroup(ln)
            Dim ne9 As PopupCalcEditExt = .AddNumericControl(lvn, "n9", "N 9 RO", 9, 0, False, False, True)
            ne9.EditValue = -999999999D
            ne9.IsReadOnly = True
            Dim ne10 As PopupCalcEditExt = .AddNumericControl(lvn, "n10", "N 10 RO", 10, 0, False, False, True)
            ne10.EditValue = -9999999999D
            ne10.IsReadOnly = True
            Dim ne11 As PopupCalcEditExt = .AddNumericControl(lvn, "n11", "N 11 RO", 11, 0, False, False, True)
            ne11.EditValue = -99999999999D
            ne11.IsReadOnly = True
            Dim ne12 As PopupCalcEditExt = .AddNumericControl(lvn, "n12", "N 12 RO", 12, 0, False, False, True)
            ne12.EditValue = -999999999999D
            ne12.IsReadOnly = True
            Dim ne13 As PopupCalcEditExt = .AddNumericControl(lvn, "n13", "N 13 RO", 13, 0, False, False, True)
            ne13.EditValue = -9999999999999D
            ne13.IsReadOnly = True
            Dim ne14 As PopupCalcEditExt = .AddNumericControl(lvn, "n14", "N 14 RO", 14, 0, False, False, True)
            ne14.EditValue = -99999999999999D
            ne14.IsReadOnly = True
            Dim ne15 As PopupCalcEditExt = .AddNumericControl(lvn, "n15", "N 15 RO", 15, 0, False, False, True)
            ne15.EditValue = -999999999999999D
            ne15.IsReadOnly = True
            ' The value has 15 integer and 2 fractional digits, 17 in all, against arguments 18
            ' and 2.
            Dim ne16 As PopupCalcEditExt = .AddNumericControl(lvn, "n16", "N 17,2 RO", 18, 2, False, False, True)
            ne16.EditValue = -999999999999999.99D
            ne16.IsReadOnly = True

            Dim lnmm As LayoutGroup = .AddVerticalLayoutGroup(l)
            lnmm.Header = "Թվեր 2"
            ' n21 and n22 differ only in the sixth argument, which is True where the caption says
            ' Req. A warning text block and a separator line follow before the read-only cases.
            .AddNumericControl(lnmm, "n21", "Գումար դրական", 15, 2, False, False, True)
            .AddNumericControl(lnmm, "n22", "Գումար դրական Req.", 15, 2, True, False, True)
            .AddTextBlock(lnmm, "Test Message", TextBlockImage.Warning)
            .AddLine(lnmm)
            Dim ne23 As PopupCalcEditExt = .AddNumericControl(lnmm, "n23", "Գումար դրական Req. Ro", 15, 2, True, False, True)
            ' ne23 holds 14 digits (12 + 2) with arguments 15 and 2; n24 below holds 16 digits (12
            ' + 4) with arguments 17 and 4.
            ne23.EditValue = -999999999999.99D
            ne23.IsReadOnly = True
            With .AddNumericControl(lnmm, "n24", "Գումար դրական Req. Ro", 17, 4, True, False, True)
                .EditValue = -999999999999.9999D
                .IsReadOnly = True
            End With


            Dim lstr As LayoutGroup = .AddVerticalLayoutGroup(l)
            lstr.Header = "Բացվող ցուցակներ"
            ' This one CurrencyDataView instance backs every currency drop-down and multiselect
            ' below.
            Dim cd As New Directories.CurrencyDataView(True, True)
            .AddDropDownControl(lstr, "Curr", "DropDown", cd)
            Dim cdRO As DropDownControl = .AddDropDownControl(lstr, "CurrRO", "DropDown RO", cd)
            cdRO.Code = "USD"
            cdRO.IsReadOnly = True
            .AddDropDownControl(lstr, "CurrReq", "DropDown Req", cd, True)
            ' Code 001 is set where the captions say Not Valid; CurrNotValid stays editable, while
            ' CurrNotValidRO is read-only.
            .AddDropDownControl(lstr, "CurrNotValid", "DropDown Not Valid", cd).Code = "001"
            Dim cdNV As DropDownControl = .AddDropDownControl(lstr, "CurrNotValidRO", "DropDown Not Valid RO ", cd)
            cdNV.Code = "001"
            cdNV.IsReadOnly = True
            .AddMultiSelectDropDownControl(lstr, "Currs", "Multiselect", cd)
            Dim msd As MultiSelectDropDownControl
            msd = .AddMultiSelectDropDownControl(lstr, "CurrsRO", "Multiselect RO", cd)
            ' Multiselect values are set as one comma-separated string of codes; the not-valid
            ' control adds 001 to the same three.
            msd.SelectedString = "EUR,GBP,RUB"
            msd.IsReadOnly = True
            msd.IsRequired = True
            Dim msdnc As MultiSelectDropDownControl = .AddMultiSelectDropDownControl(lstr, "CurrsNotValid", "Multiselect Not Valid RO", cd)
            msdnc.SelectedString = "EUR,GBP,RUB,001"
            msdnc.IsReadOnly = True
            ' This list is built from the hosting environment's BOS and its GetAvailableDatabases
            ' result instead of the shared currency view.
            .AddDropDownControl(lstr, "xxxx", "Data Bases", New AvailableDatabasesDataView(Settings.HostingEnvironment.BOS(), Settings.HostingEnvironment.BOS.GetAvailableDatabases))


            Dim lrd As LayoutGroup = .AddVerticalLayoutGroup(l)
            lrd.Header = "Radio buttons"
            ' All four radio buttons get the group name Group1; rd1 starts checked and rd2 is
            ' disabled.
            .AddRadioButton(lrd, "rd1", "Ընտրություն 1", "Group1").IsChecked = True
            .AddRadioButton(lrd, "rd2", "Ընտրություն 2", "Group1").IsEnabled = False
            .AddRadioButton(lrd, "rd3", "Ընտրություն 3", "Group1")
            .AddRadioButton(lrd, "rd4", "Ընտրություն 4", "Group1")

        End With
        ' ShowDialog blocks until the window closes; neither its result nor the entered values are
        ' read.
        d.ShowDialog()
    End Sub

End Module
