' Replaces the captions of three DevExpress NavBar navigation-pane menu entries, keeping every
' other default caption.
Imports DevExpress.Xpf.Core
Friend Class AsNavBarLocalizerGE
    Inherits DevExpress.Xpf.NavBar.NavBarLocalizer

    Protected Overrides Sub PopulateStringTable()
        ' Loads the defaults first, so the three entries below overwrite them.
        MyBase.PopulateStringTable()
        AddString(DevExpress.Xpf.NavBar.NavBarStringId.NavPaneMenuAddRemoveButtons, "მართვა")
        AddString(DevExpress.Xpf.NavBar.NavBarStringId.NavPaneMenuShowFewerButtons, "ქვევით")
        AddString(DevExpress.Xpf.NavBar.NavBarStringId.NavPaneMenuShowMoreButtons, "ზევით")
    End Sub
End Class
