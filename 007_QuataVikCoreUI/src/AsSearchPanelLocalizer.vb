''' <summary>
''' Gives the search-and-replace panel Armenian captions for its find, replace, navigation, close
''' and option entries. The base implementation runs first and loads the default table, then each
''' AddString call overwrites a single ID, so any search panel string not listed here keeps its
''' default text. Replace and ReplaceButton are separate IDs that receive the same caption, which
''' means the label and the button read identically.
''' </summary>
Friend Class AsSearchPanelLocaLizer
    Inherits DevExpress.Xpf.Core.SearchPanelLocalizer

    Protected Overrides Sub PopulateStringTable()
        MyBase.PopulateStringTable()
        Me.AddString(DevExpress.Xpf.Core.SearchPanelStringId.Replace, "Փոխարինել")
        Me.AddString(DevExpress.Xpf.Core.SearchPanelStringId.ReplaceAllButton, "Փոխարինել բոլորը")
        Me.AddString(DevExpress.Xpf.Core.SearchPanelStringId.Close, "Փակել")
        Me.AddString(DevExpress.Xpf.Core.SearchPanelStringId.Next, "Փնտրել հաջորդը")
        Me.AddString(DevExpress.Xpf.Core.SearchPanelStringId.Previous, "Փնտրել նախորդը")
        Me.AddString(DevExpress.Xpf.Core.SearchPanelStringId.Options, "Դրույթներ")
        Me.AddString(DevExpress.Xpf.Core.SearchPanelStringId.Search, "Փնտրել")
        Me.AddString(DevExpress.Xpf.Core.SearchPanelStringId.ReplaceButton, "Փոխարինել")
        Me.AddString(DevExpress.Xpf.Core.SearchPanelStringId.CaseSensitive, "Հաշվի առնել տառաչափը")
        Me.AddString(DevExpress.Xpf.Core.SearchPanelStringId.RegularExpression, "Ռեգուլյար արտահայտություն")
        Me.AddString(DevExpress.Xpf.Core.SearchPanelStringId.WholeWord, "Փնտրել ամբողջ բառը")
    End Sub

End Class
