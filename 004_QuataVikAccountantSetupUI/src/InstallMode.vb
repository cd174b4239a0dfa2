''' <summary>
''' Integer-backed setup action: Install is 0 and Uninstall is 1.
''' </summary>
Public Enum InstallMode As Integer
    Install
    Uninstall
End Enum
