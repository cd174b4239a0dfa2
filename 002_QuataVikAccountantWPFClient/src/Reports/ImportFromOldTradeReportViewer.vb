' Builds a read-only report of an import run. The report holds a title, a subtitle, a four-column
' table with one row per result row passed in, and up to two count lines as a footer. mDirectory
' switches the column and footer wording between directory items and documents, and mOldTrade
' switches the title and caption between the old and the current import source. Refresh is turned
' off, and all content comes from the constructor arguments. RepHeadersFooters must hold at least
' three entries: index 0 is the subtitle, and indexes 1 and 2 are the not-imported and imported
' counts, both of which must convert with CInt.
Imports QuataVik.Core.UI

Namespace Reports
    Public Class ImportFromOldTradeReportViewer
        Inherits AsReport
        Private mDirectory As Boolean
        Private mOldTrade As Boolean

        Public Overrides Function Caption() As String
            If mOldTrade Then
                Return BusinessObjects.Resources.Resources.ImportDataFromASTradeOld
            Else
                Return BusinessObjects.Resources.Resources.ImportDataFromASTrade
            End If
        End Function
        Public Overrides ReadOnly Property Name As String
            Get
                Return "ImportFromOldTradeReportViewer"
            End Get
        End Property

        Public Sub New(RepHeadersFooters As List(Of String),
                       RepRows As List(Of BusinessObjects.CommonServices.ImportFromOldTradeRepRow),
                       Directory As Boolean,
                       Optional OldTrade As Boolean = False)
            ' The fields must be set before the table is defined, because GetListOfRepColumns
            ' reads mDirectory to choose the third column's caption.
            mDirectory = Directory : mOldTrade = OldTrade : AllowRefresh = False

            With ReportPanel
                ' Four lines go before the data rows: the title, the subtitle, a blank line and
                ' the table column header.
                .UnmovableHeaderLinesCount = 4
                With .AddString(If(mOldTrade, BusinessObjects.Resources.Resources.DataImportFromOldTrade, BusinessObjects.Resources.Resources.DataImportFromASTrade), AsRepRowStyle.StringRow, Nothing, 0D)
                    .Alignment = Windows.TextAlignment.Center
                    .FontWeight = Windows.FontWeights.Bold
                    ' Font sizes are relative to the base size from Settings.GetFontSize: title
                    ' +4, subtitle +1, footer lines unchanged. A base of 12 gives 16 and 13.
                    .FontSize = CInt(Settings.GetFontSize(False)) + 4
                End With
                With .AddString(RepHeadersFooters(0), AsRepRowStyle.StringRow, Nothing, 0D)
                    .Alignment = Windows.TextAlignment.Center
                    .FontWeight = Windows.FontWeights.Bold
                    .FontSize = CInt(Settings.GetFontSize(False)) + 1
                End With
                .AddString("", AsRepRowStyle.StringRow, Nothing, 0D)
                ' The table is keyed by Name, and AddTableColumnsHeader and AddReportRow use the
                ' same key, so all three must agree.
                .AddTableDefinition(Name, GetListOfRepColumns())
                .AddTableColumnsHeader(Name, Nothing, Nothing)
                For Each row As BusinessObjects.CommonServices.ImportFromOldTradeRepRow In RepRows
                    AddReportRow(row)
                Next
                ' A footer line is added only for a nonzero count, and each added line raises
                ' UnmovableFooterLinesCount by one, so the footer count matches the lines actually
                ' present. For example, counts "0" and "5" give one footer line.
                If CInt(RepHeadersFooters(1)) <> 0 Then
                    .UnmovableFooterLinesCount += 1
                    With .AddString(String.Format(If(Directory, BusinessObjects.Resources.Resources.NotImportedItemsCount, Core.Resources.NotImportedDocsCount), RepHeadersFooters(1)), AsRepRowStyle.StringRow, Nothing, 0D)
                        .Alignment = Windows.TextAlignment.Left
                        .FontWeight = Windows.FontWeights.Bold
                        .FontSize = CInt(Settings.GetFontSize(False))
                    End With
                End If
                If CInt(RepHeadersFooters(2)) <> 0 Then
                    .UnmovableFooterLinesCount += 1
                    With .AddString(String.Format(If(Directory, Core.Resources.ImportedItemsCount, Core.Resources.ImportedDocsCount), RepHeadersFooters(2)), AsRepRowStyle.StringRow, Nothing, 0D)
                        .Alignment = Windows.TextAlignment.Left
                        .FontSize = CInt(Settings.GetFontSize(False))
                    End With
                End If
            End With

        End Sub
        ''' <summary>
        ''' Column order and widths (100, 165, 150, 600) must match the cell order built in
        ''' AddReportRow.
        ''' </summary>
        Private Function GetListOfRepColumns() As List(Of AsRepColumn)
            Dim tmpRepColumn As AsRepColumn
            GetListOfRepColumns = New List(Of AsRepColumn)

            tmpRepColumn = New AsRepColumn(Core.Resources.Imported, 100) With
            {.ValuesStyle = AsRepColStyle.TextStyle, .CaptionAlignment = Windows.TextAlignment.Center, .DataAlignment = Windows.TextAlignment.Center}
            GetListOfRepColumns.Add(tmpRepColumn)

            tmpRepColumn = New AsRepColumn(Core.Resources.TypeWord, 165) With
            {.ValuesStyle = AsRepColStyle.TextStyle, .CaptionAlignment = Windows.TextAlignment.Center, .DataAlignment = Windows.TextAlignment.Left}
            GetListOfRepColumns.Add(tmpRepColumn)

            tmpRepColumn = New AsRepColumn(If(mDirectory, Core.Resources.Code, BusinessObjects.Resources.Resources.DocDateAndNum), 150) With
            {.ValuesStyle = AsRepColStyle.TextStyle, .CaptionAlignment = Windows.TextAlignment.Center, .DataAlignment = Windows.TextAlignment.Left}
            GetListOfRepColumns.Add(tmpRepColumn)

            tmpRepColumn = New AsRepColumn(Core.Resources.Reason, 600) With
            {.ValuesStyle = AsRepColStyle.TextStyle, .CaptionAlignment = Windows.TextAlignment.Center, .DataAlignment = Windows.TextAlignment.Left}
            GetListOfRepColumns.Add(tmpRepColumn)
        End Function
        ''' <summary>
        ''' Builds one cell per column in the same order as GetListOfRepColumns, then appends them
        ''' as a table row under the shared Name key.
        ''' </summary>
        Private Sub AddReportRow(Row As BusinessObjects.CommonServices.ImportFromOldTradeRepRow)
            Dim cells As New List(Of AsRepRowCell)
            With ReportPanel
                Dim rowCell As AsRepRowCell
                rowCell = New AsRepRowCell() With {.sValue = Row.Imported} : cells.Add(rowCell)
                rowCell = New AsRepRowCell() With {.sValue = Row.Type} : cells.Add(rowCell)
                rowCell = New AsRepRowCell() With {.sValue = Row.DocNumOrCode} : cells.Add(rowCell)
                rowCell = New AsRepRowCell() With {.sValue = Row.Reason} : cells.Add(rowCell)
                .AddTableSpanRow(Name, cells, AsRepRowStyle.TableRow, Nothing)
            End With
        End Sub

    End Class
End Namespace
