' Gives the ribbon's quick-access-toolbar, minimize and group-transform commands Armenian
' captions, overriding defaults loaded by the base table.
Imports DevExpress.Xpf.Ribbon

Friend Class AsRibbonLocaLizer
    Inherits RibbonControlLocalizer

    Protected Overloads Overrides Sub PopulateStringTable()
        ' The base call must run first; AddString afterwards overwrites only the listed IDs.
        MyBase.PopulateStringTable()
        AddString(RibbonControlStringId.AddToQuickAccessToolbar, "Ավելացնել արագ հասանելիության վահանակին")
        AddString(RibbonControlStringId.BottomQuickAccessToolbar, "Բերել արագ հասանելիության վահանակը ներքևում")
        AddString(RibbonControlStringId.TopQuickAccessToolbar, "Բերել արագ հասանելիության վահանակը վերևում")
        AddString(RibbonControlStringId.RemoveFromQuickAccessToolbar, "Հեռացնել արագ հասանելիության վահանակից")
        AddString(RibbonControlStringId.MinimizeRibbon, "Նվազեցնել ժապավենը")
        ' Both transform IDs share one caption, so the two menu entries read identically.
        AddString(RibbonControlStringId.TransformGroup, "Ձևափոխել")
        AddString(RibbonControlStringId.TransformGroupBottom, "Ձևափոխել")
    End Sub
End Class
