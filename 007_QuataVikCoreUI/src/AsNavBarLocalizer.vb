''' <summary>
''' Gives the NavBar's Manage, MoveDown and MoveUp commands Armenian text. All other NavBar strings
''' keep the defaults that the base call loads first.
''' </summary>
Friend Class AsNavBarLocalizer
    Inherits DevExpress.Xpf.NavBar.NavBarLocalizer

    Protected Overloads Overrides Sub PopulateStringTable()
        MyBase.PopulateStringTable()
        Me.AddString(DevExpress.Xpf.NavBar.NavBarStringId.Manage, "Ղեկավարել")
        Me.AddString(DevExpress.Xpf.NavBar.NavBarStringId.MoveDown, "Ներքև")
        Me.AddString(DevExpress.Xpf.NavBar.NavBarStringId.MoveUp, "Վերև")
    End Sub


End Class
