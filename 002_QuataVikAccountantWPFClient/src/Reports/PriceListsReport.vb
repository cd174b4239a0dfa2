Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Core
Imports DevExpress.Xpf.LayoutControl
Imports QuataVik.Accountant.WPFClient.Directories
Imports System.Windows
Imports System.Collections.ObjectModel

Namespace Reports

    ''' <summary>
    ''' Builds a spreadsheet price list from a PriceListDataView's settings. There are six fixed
    ''' columns, then a date/price pair per selected price type, then an optional currency column.
    ''' </summary>
    Public Class PriceListsReport : Inherits AsReport

        ''' <summary>
        ''' Holds both the user's parameters and the data provider. The dialog opened on refresh
        ''' edits this same instance, so BeforeShowReport reads whatever the user last chose.
        ''' </summary>
        Private DataView As PriceListDataView
        ''' <summary>
        ''' The selected type codes, in the order SplitSelected returns them. This order sets the
        ''' column pairs, their headers and the dynamic values of each row, so all three stay
        ''' aligned.
        ''' </summary>
        Private PriceListTypes As List(Of String)
        ''' <summary>
        ''' Maps a price-type code to its caption for the per-type header cells.
        ''' </summary>
        Private PriceTypeCaptionByCode As Dictionary(Of String, String)

        ''' <summary>
        ''' On first show the parameters already live in the DataView, so no dialog is needed.
        ''' Refresh reopens the price-list dialog on the same view.
        ''' </summary>
        Public Overrides Function ShowDialog(UseParamValues As Boolean, IsRefreshMode As Boolean) As Boolean

            ' UseParamValues is not consulted. A refresh returns whatever the reopened dialog
            ' returns, and a first show always proceeds.
            If IsRefreshMode Then
                Return New PriceListDataView.PriceListDialog(DataView).ShowDialog(True, True)
            Else
                Return True
            End If

        End Function

        ''' <summary>
        ''' The constructor stores the view and puts the panel in spreadsheet mode. It also loads
        ''' every price-type caption once, so captions added later are not seen until a new report
        ''' is created.
        ''' </summary>
        Public Sub New(ByVal DataView As PriceListDataView)
            Me.DataView = DataView
            Me.DialogSupported = True
            Me.ReportPanel.IsSPreadSheetMode = True

            ' ToDictionary throws ArgumentException if two price types share a code. Building the
            ' map here avoids querying captions on every refresh.
            PriceTypeCaptionByCode = Main.BOS.Data().GetPriceListTypesDataProviderInnerDir(False).Execute(Nothing).ToDictionary(Of String, String)(Function(priceType) priceType.Code, Function(priceType) priceType.Caption)
        End Sub

        Public Overrides Function BeforeShowReport() As Boolean
            ' The selected price-type codes are captured before each build, so a refresh follows
            ' the choice made in the reopened dialog.
            PriceListTypes = DataView.PriceType.SplitSelected()
            ' DirectCast needs the view's provider to be a PriceListDataProvider, or it throws
            ' InvalidCastException. The filters set here are what the Execute call further down
            ' uses.
            With DirectCast(DataView.DataProvider, PriceListDataProvider)
                .Date = DataView.Date
                ' The provider gets the whole PriceType value, not the split code list kept in
                ' PriceListTypes.
                .PriceListTypes = DataView.PriceType
                .Group = DataView.Group
                .CurrCode = DataView.CurrCode
                .ShowAvailables = DataView.ShowAvailables
                ' MTID stays -1 unless MTCode is non-blank and resolves to a cached material.
                .MTID = -1

                If Not String.IsNullOrWhiteSpace(DataView.MTCode) Then
                    ' Only a non-null row changes MTID. An unknown code leaves the -1 set just
                    ' above, so no material filter comes from MTCode.
                    Dim Row As BusinessObjects.Directories.MaterialsCacheRow = Main.BOS.Cache.Materials.GetMaterialByCode(DataView.MTCode, True)

                    If Row IsNot Nothing Then
                        .MTID = Row.MTID
                    End If
                End If
            End With

            ' The currency column is added only when code "3" is among the selected types.
            Dim isCurrencyMTInstalled As Boolean = PriceListTypes.Contains("3")
            ' The six fixed data columns, each with a left border, match the six fixed header
            ' cells below and the first six values of each data row.
            Dim columns As New List(Of AsRepColumn) From {
                New AsRepColumn() With {.WidthD = 80, .DataBorders = New ObservableCollection(Of BorderType) From {BorderType.LeftBorder}},
                New AsRepColumn() With {.WidthD = 200, .DataBorders = New ObservableCollection(Of BorderType) From {BorderType.LeftBorder}},
                New AsRepColumn() With {.WidthD = 70, .DataBorders = New ObservableCollection(Of BorderType) From {BorderType.LeftBorder}},
                New AsRepColumn() With {.WidthD = 200, .DataBorders = New ObservableCollection(Of BorderType) From {BorderType.LeftBorder}},
                New AsRepColumn() With {.WidthD = 70, .DataBorders = New ObservableCollection(Of BorderType) From {BorderType.LeftBorder}},
                New AsRepColumn() With {.WidthD = 150, .DataBorders = New ObservableCollection(Of BorderType) From {BorderType.LeftBorder}}
            }

            ' Fixed headers in column order: code, name, unit, specification, group, group name.
            Dim rowCells As New List(Of AsRepRowCell) From {
                New AsRepRowCell(Core.Resources.Code, 210) With {.FontWeight = FontWeights.Bold, .BackGround = System.Windows.Media.Colors.LightGray, .Borders = New ObservableCollection(Of BorderType) From {BorderType.BottomBorder}},
                New AsRepRowCell() With {.sValue = Core.Resources.Name, .FontWeight = FontWeights.Bold, .BackGround = System.Windows.Media.Colors.LightGray, .Borders = New ObservableCollection(Of BorderType) From {BorderType.BottomBorder}},
                New AsRepRowCell() With {.sValue = Core.Resources.Unit, .FontWeight = FontWeights.Bold, .BackGround = System.Windows.Media.Colors.LightGray, .Borders = New ObservableCollection(Of BorderType) From {BorderType.BottomBorder}},
                New AsRepRowCell() With {.sValue = Core.Resources.Specification, .FontWeight = FontWeights.Bold, .BackGround = System.Windows.Media.Colors.LightGray, .Borders = New ObservableCollection(Of BorderType) From {BorderType.BottomBorder}},
                New AsRepRowCell() With {.sValue = Core.Resources.Group, .FontWeight = FontWeights.Bold, .BackGround = System.Windows.Media.Colors.LightGray, .Borders = New ObservableCollection(Of BorderType) From {BorderType.BottomBorder}},
                New AsRepRowCell() With {.sValue = Core.Resources.GroupName, .FontWeight = FontWeights.Bold, .BackGround = System.Windows.Media.Colors.LightGray, .Borders = New ObservableCollection(Of BorderType) From {BorderType.BottomBorder}}
            }

            ' Each type adds two columns and two headers. Example: two types with currency gives 6
            ' + 4 + 1 = 11 columns.
            For Each id In PriceListTypes
                ' The first column of each pair is numeric and right-aligned. It receives the
                ' "PD_" value and sits under the DateWord header.
                columns.Add(New AsRepColumn() With {.WidthD = 70, .ValuesStyle = AsRepColStyle.NumericStyle, .DataAlignment = TextAlignment.Right, .DataBorders = New ObservableCollection(Of BorderType) From {BorderType.LeftBorder}})
                ' The second column of each pair is text. It receives the "PT_" value and sits
                ' under the type's caption.
                columns.Add(New AsRepColumn() With {.WidthD = 150, .ValuesStyle = AsRepColStyle.TextStyle, .DataBorders = New ObservableCollection(Of BorderType) From {BorderType.LeftBorder}})
                rowCells.Add(New AsRepRowCell() With {.sValue = Core.Resources.DateWord, .FontWeight = FontWeights.Bold, .BackGround = System.Windows.Media.Colors.LightGray, .Borders = New ObservableCollection(Of BorderType) From {BorderType.BottomBorder}})
                ' A selected code that is not in the caption map raises KeyNotFoundException,
                ' which stops the build.
                rowCells.Add(New AsRepRowCell() With {.sValue = PriceTypeCaptionByCode(id), .FontWeight = FontWeights.Bold, .BackGround = System.Windows.Media.Colors.LightGray, .Borders = New ObservableCollection(Of BorderType) From {BorderType.BottomBorder}})
            Next

            If isCurrencyMTInstalled Then
                ' The currency column has no data border or value style, unlike the others.
                columns.Add(New AsRepColumn() With {.WidthD = 60})
                rowCells.Add(New AsRepRowCell() With {.sValue = Core.Resources.Curr, .FontWeight = FontWeights.Bold, .BackGround = System.Windows.Media.Colors.LightGray, .Borders = New ObservableCollection(Of BorderType) From {BorderType.BottomBorder}})
            End If

            ' Clears the panel so a rebuild does not append to the previous table.
            Me.ReportPanel.ClearAll()
            ' The string "PriceListsReport" is the table key used by every later AddTableSpanRow
            ' and AddTableRow call. All of them must use exactly this text.
            Me.ReportPanel.AddTableDefinition("PriceListsReport", columns)

            ' Header rows span columns.Count, so they must be added after every column is defined.
            Me.ReportPanel.AddTableSpanRow("PriceListsReport", New List(Of AsRepRowCell) From {New AsRepRowCell() With {.sValue = Main.BOS.CoreParams.CompanyName, .ForeGround = System.Windows.Media.Colors.Red, .ColumnSpan = columns.Count, .FontStyle = FontStyles.Normal, .FontSize = 20, .FontWeight = FontWeights.ExtraBold,
            .Borders = New ObservableCollection(Of BorderType) From {BorderType.AllBorders}}}, AsRepRowStyle.TableRow, Nothing)

            ' The address and phone come from Params, while the company name comes from
            ' CoreParams.
            Me.ReportPanel.AddTableSpanRow("PriceListsReport", New List(Of AsRepRowCell) From {New AsRepRowCell() With {.sValue = Main.BOS.Params.CompanyAddress, .ForeGround = System.Windows.Media.Colors.Red, .ColumnSpan = columns.Count, .FontStyle = FontStyles.Italic, .FontWeight = FontWeights.Bold,
            .Borders = New ObservableCollection(Of BorderType) From {BorderType.AllBorders}}}, AsRepRowStyle.TableRow, Nothing)
            Me.ReportPanel.AddTableSpanRow("PriceListsReport", New List(Of AsRepRowCell) From {New AsRepRowCell() With {.sValue = Main.BOS.Params.Phone, .ForeGround = System.Windows.Media.Colors.Red, .ColumnSpan = columns.Count,
            .Borders = New ObservableCollection(Of BorderType) From {BorderType.AllBorders}}}, AsRepRowStyle.TableRow, Nothing)

            ' The report date printed under the contact rows is the same DataView.Date that was
            ' passed to the provider.
            Me.ReportPanel.AddTableSpanRow("PriceListsReport", New List(Of AsRepRowCell) From {New AsRepRowCell() With {.sValue = DataView.Date.DateToSymbol(False, True), .ForeGround = System.Windows.Media.Colors.Red, .ColumnSpan = columns.Count,
            .Borders = New ObservableCollection(Of BorderType) From {BorderType.AllBorders}}}, AsRepRowStyle.TableRow, Nothing)

            Me.ReportPanel.AddTableSpanRow("PriceListsReport", New List(Of AsRepRowCell) From {New AsRepRowCell() With {.sValue = Core.Resources.PriceList, .ForeGround = System.Windows.Media.Colors.Red, .ColumnSpan = columns.Count, .FontStyle = FontStyles.Normal, .FontSize = 17, .FontWeight = FontWeights.Bold, .Alignment = TextAlignment.Center,
            .Borders = New ObservableCollection(Of BorderType) From {BorderType.AllBorders}}}, AsRepRowStyle.TableRow, Nothing)

            ' This header row sets no ColumnSpan, so it holds one cell per column. Example: two
            ' types with currency gives 6 + 2×2 + 1 = 11 cells.
            Me.ReportPanel.AddTableSpanRow("PriceListsReport", rowCells, AsRepRowStyle.TableRow, Nothing)

            With Me.ReportPanel
                ' PD and PT are reused for every type of every row and are overwritten before each
                ' use.
                Dim PD As Object
                Dim PT As Object

                ' Execute runs with the filters set at the top of this method. Each result becomes
                ' one table row.
                For Each tabDatum As PriceListRow In DataView.DataProvider.Execute(Nothing)

                    ' Descr is placed under the Specification header. The order here must match
                    ' the fixed headers.
                    Dim values As New List(Of Object) From {tabDatum.MTCode, tabDatum.Caption, tabDatum.Unit, tabDatum.Descr, tabDatum.Group, tabDatum.GroupCaption}
                    ' PriceListTypes is looped over again with the same contents, so each pair of
                    ' values lands in the column pair built for the same code.
                    For Each id In PriceListTypes
                        ' Dynamic fields are keyed "PD_" and "PT_" plus the type code, in the same
                        ' order as the column pairs. A missing value becomes an empty string, so
                        ' the cells stay aligned.
                        PD = tabDatum.GetDynamicValue("PD_" & id)
                        PT = tabDatum.GetDynamicValue("PT_" & id)
                        ' Only Nothing is replaced. Any other value, such as 0, is passed through
                        ' unchanged.
                        values.Add(If(PD, ""))
                        values.Add(If(PT, ""))
                    Next
                    ' The same flag that added the currency column decides whether the row gets
                    ' the matching value. Without it the row would have one value more or fewer
                    ' than the columns.
                    If isCurrencyMTInstalled Then
                        values.Add(tabDatum.CurrCode)
                    End If

                    ' Each row has 6 + 2 values per type, plus 1 with currency, which equals
                    ' columns.Count.
                    .AddTableRow("PriceListsReport", values, Nothing)
                Next

            End With

            ' Always True, so an empty result still shows the header rows with no data rows.
            Return True
        End Function


        Public Overrides ReadOnly Property Name As String
            Get
                ' This is the same text used as the table key in BeforeShowReport.
                Return "PriceListsReport"
            End Get
        End Property

        Public Overrides Function Caption() As String
            ' The display caption comes from the business-object resources, not from
            ' Core.Resources like the headers.
            Return BusinessObjects.Resources.Resources.MTPriceListShort
        End Function

    End Class

End Namespace
