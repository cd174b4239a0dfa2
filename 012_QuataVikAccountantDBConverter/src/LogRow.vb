''' <summary>
''' A row of the converter's log grid: the archivation log row, with the tag that lets successive
''' progress messages collapse into one row.
''' </summary>
Public Class LogRow
    Inherits QuataVik.Accountant.BusinessObjects.DatabaseArchivationProcessor.LogRow

    Public Property Tag As String = ""
End Class
