Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports System.Runtime
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.VisualBasic
Imports DevExpress.Xpf.Editors
Imports DevExpress.Data
