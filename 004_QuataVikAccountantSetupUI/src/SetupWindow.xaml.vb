Imports System.Windows

Partial Class SetupWindow
    Inherits Window

End Class
