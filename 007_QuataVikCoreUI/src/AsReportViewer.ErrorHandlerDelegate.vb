' Adds to the partial AsReportViewer class, a DevExpress docking document panel, a private
' delegate type for methods that take one exception and return nothing.
Imports System.Net.Mail
Imports System.Printing
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports QuataVik.Core.AsReports
Imports DevExpress.Spreadsheet
Imports DevExpress.Utils
Imports DevExpress.XtraPrinting
Imports Microsoft.WindowsAPICodePack.Shell
Imports System.Windows.Media.Effects
Imports System.Windows.Xps.Serialization
Imports DevExpress.Data.Filtering
Imports DevExpress.Data.PivotGrid
Imports DevExpress.Utils.Controls
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Charts
Imports DevExpress.Xpf.CodeView
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Data
Imports DevExpress.Xpf.Docking.Base
Imports DevExpress.Xpf.Docking.VisualElements
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Xpf.Editors.Validation
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Ribbon
Imports DevExpress.Xpf.Spreadsheet
Imports SignLib

Partial Public Class AsReportViewer
    Inherits DevExpress.Xpf.Docking.DocumentPanel

#Region " Windows Form Designer generated code "

#End Region

    ''' <summary>
    ''' Any Sub with a single System.Exception parameter can be bound to this type. Because it is
    ''' nested and private, only code inside AsReportViewer, across all of its partial files, can
    ''' name it.
    ''' </summary>
    Private Delegate Sub ErrorHandlerDelegate(ex As System.Exception)

End Class
