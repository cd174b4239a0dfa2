''' <summary>
''' Gives the print preview's export confirmation, reverse and settings labels Armenian text. The
''' base table loads first, so these three entries override defaults while every other preview
''' string stays unchanged.
''' </summary>
Friend Class AsReportPreviewLocaLizer
    Inherits DevExpress.XtraPrinting.Localization.PreviewLocalizer

    Protected Overrides Sub PopulateStringTable()
        MyBase.PopulateStringTable()
        Me.AddString(DevExpress.XtraPrinting.Localization.PreviewStringId.Export_Confirmation, "Հաստատել")
        Me.AddString(DevExpress.XtraPrinting.Localization.PreviewStringId.Export_Reverse, "Վերականգ.")
        Me.AddString(DevExpress.XtraPrinting.Localization.PreviewStringId.Export_Settings, "Պարամետրեր")
    End Sub
End Class
