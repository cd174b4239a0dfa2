''' <summary>
''' Views of the main window that code asks about through MainWindowBase.IsCurrentView; each
''' member is named as the view's Name.
''' </summary>
Public Enum ViewPosition
    Accounts
End Enum
