' Replaces part of the DevExpress docking UI's built-in text with Georgian-script captions. The
' base localizer fills its default table first, and this class then overrides selected entries.
Imports DevExpress.Utils.Localization
Imports DevExpress.Xpf.Docking.Base
Friend Class AsDockingLocalizerGE
    Inherits DockingLocalizer

    Protected Overrides Sub PopulateStringTable()
        ' The base table is filled first so that any id not listed below keeps its default text.
        MyBase.PopulateStringTable()

        AddString(DockingStringId.FloatingWindowCaption, "მცურავი")
        AddString(DockingStringId.CloseAllButThisMenuItemCaption, "დანარჩენების დახურვა")
        AddString(DockingStringId.RestoreTab, "ჩანართის მიმაგრება")
        AddString(DockingStringId.Restore, "დამაგრება")
        AddString(DockingStringId.AutoHide, "ავტო დამალვა")
        AddString(DockingStringId.Close, "დახურვა")
        AddString(DockingStringId.DockNewHorizontal, "ახალი ჰორიზონტალური ჩანართის ჯგუფი")
        AddString(DockingStringId.DockNewVertical, "ახალი ვერტიკალური ჩანართის ჯგუფი")
        AddString(DockingStringId.DockMoveNext, "ჩანართის შემდეგ ჯგუფში გადატანა")
        AddString(DockingStringId.DockMovePrev, "ჩანართის წინა ჯგუფში გადატანა")

        ' These hint strings reuse the same text as the AutoHide and Close captions above.
        AddString(DockingStringId.AutoHideHint, "ავტო დამალვა")
        AddString(DockingStringId.CloseCheckinHint, "დახურვა")

    End Sub
End Class
