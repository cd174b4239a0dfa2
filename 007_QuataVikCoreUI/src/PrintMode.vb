Public Enum PrintMode As Integer
    ''' <summary>
    ''' Print is 0, so an unassigned PrintMode equals Print.
    ''' </summary>
    Print = 0
    PrintPreview = 1
    ExportToExcel = 2
    ExportToWord = 3
    ''' <summary>
    ''' Merged documents are saved as PDF instead of being opened in Word.
    ''' </summary>
    PrinttoPDF = 4
End Enum
