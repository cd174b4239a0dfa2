Public Enum PrintMode As Integer
    ''' <summary>
    ''' Print is 0, so an unassigned PrintMode equals Print.
    ''' </summary>
    Print = 0
    PrintPreview = 1
    ExportToExcel = 2
    ExportToWord = 3
End Enum
