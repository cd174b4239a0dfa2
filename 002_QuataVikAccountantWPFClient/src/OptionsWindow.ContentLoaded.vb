' Declares the content-loaded flag field for the options window, a DevExpress DXWindow whose class
' is split across partial files.
Imports Quatavik.Core.GE
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports b2bclient
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Docking
Imports DevExpress.XtraEditors.DXErrorProvider

Partial Public Class OptionsWindow
    Inherits DevExpress.Xpf.Core.DXWindow

    Private _contentLoaded As Boolean
End Class
