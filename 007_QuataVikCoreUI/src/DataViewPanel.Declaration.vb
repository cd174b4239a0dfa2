Imports System.ComponentModel
Imports QuataVik.Core.Search
Imports QuataVik.Core.UI.DataView_Sqlite

Partial Public Class DataViewPanel
    Inherits DevExpress.Xpf.Docking.DocumentPanel
    Implements INotifyPropertyChanged

End Class
