''' <summary>
''' Gives the DevExpress message box Armenian captions for its Cancel, No, Ok and Yes buttons. The
''' base table fills first, so every other string keeps its default text.
''' </summary>
Friend Class AsMsgBoxLocaLizer
    Inherits DevExpress.Xpf.Core.DXMessageBoxLocalizer

    Protected Overrides Sub PopulateStringTable()
        MyBase.PopulateStringTable()
        AddString(DevExpress.Xpf.Core.DXMessageBoxStringId.Cancel, "Դադարեցնել")
        AddString(DevExpress.Xpf.Core.DXMessageBoxStringId.No, "Ոչ")
        AddString(DevExpress.Xpf.Core.DXMessageBoxStringId.Ok, "Կատարել")
        AddString(DevExpress.Xpf.Core.DXMessageBoxStringId.Yes, "Այո")
    End Sub
End Class
