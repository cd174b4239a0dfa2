' Builds a DevExpress WPF grid column from a DataViewColumn description. Every column starts
' read-only, filterable through a checked-list popup and not groupable. A column with its own
' converter gets a two-way binding and returns early, optionally drawn as an image. Otherwise the
' getColumnType callback maps the source field to a core type, which picks the editor settings,
' display template and format. Dynamic columns also get a matching unbound type.
Imports DevExpress.Xpf.Grid
Imports System.Windows
Imports System.Windows.Data

Public Class Mapper
    Public Shared Function Convert(sourceColumn As DataViewColumn, getColumnType As Func(Of String, QuataVik.Core.DataColumnType)) As GridColumn
        Dim column = New GridColumn() With {
            .Name = sourceColumn.Name,
            .FieldName = sourceColumn.Source,
            .Header = sourceColumn.Caption,
            .Visible = sourceColumn.Visible,
            .AllowGrouping = DevExpress.Utils.DefaultBoolean.False,
            .AllowEditing = DevExpress.Utils.DefaultBoolean.True,
            .ReadOnly = True,
            .AllowColumnFiltering = DevExpress.Utils.DefaultBoolean.True,
            .FilterPopupMode = FilterPopupMode.CheckedList
        }


        ' When a converter is set, getColumnType is never called, so no type-based editor or
        ' format is applied.
        If (sourceColumn.Converter IsNot Nothing) Then
            ' The binding path is the column Name, while FieldName above uses Source.
            Dim b = New Binding(sourceColumn.Name) With {
                    .Converter = sourceColumn.Converter,
                    .Mode = BindingMode.TwoWay
                }
            column.Binding = b
            ' Image columns take their cell template from a resource keyed on ModalBrowserWindow
            ' and cannot be edited.
            If sourceColumn.Format = "Image" Then
                column.CellTemplate = Settings.HostingEnvironment.FindResource(New ComponentResourceKey(GetType(ModalBrowserWindow), "ColumnToImage"))
                column.UnboundType = DevExpress.Data.UnboundColumnType.Object
                column.AllowEditing = DevExpress.Utils.DefaultBoolean.False
            End If
            Return column
        End If
        ' Types with no case here keep only the common settings.
        Select Case getColumnType(sourceColumn.Source)
            Case QuataVik.Core.DataColumnType.Date
                If sourceColumn.isDynamic Then
                    column.UnboundType = DevExpress.Data.UnboundColumnType.DateTime
                End If
                column.EditSettings = New DevExpress.Xpf.Editors.Settings.DateEditSettings()
                ' VB string equality treats Nothing as equal to String.Empty, so a missing format
                ' also falls back to dd/MM/yy.
                If sourceColumn.Format = String.Empty Then
                    column.EditSettings.DisplayFormat = "dd/MM/yy"
                Else
                    column.EditSettings.DisplayFormat = sourceColumn.Format
                End If

            Case QuataVik.Core.DataColumnType.Decimal
                If sourceColumn.isDynamic Then
                    column.UnboundType = DevExpress.Data.UnboundColumnType.Decimal
                End If
                column.EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings()
                column.DisplayTemplate = Settings.HostingEnvironment.FindResource(New ComponentResourceKey(GetType(PopupCalcEditExt), "ColumnDisplayTemplate"))
                If sourceColumn.Format = String.Empty Then
                    ' With no format, the default comes from DecimalExtension.GetCurrencyFormat
                    ' called with 16 and 2.
                    column.EditSettings.DisplayFormat = DecimalExtension.GetCurrencyFormat(16, 2)
                Else
                    column.EditSettings.DisplayFormat = sourceColumn.Format
                End If

            Case QuataVik.Core.DataColumnType.Integer
                If sourceColumn.isDynamic Then
                    column.UnboundType = DevExpress.Data.UnboundColumnType.Integer
                End If
                ' Unlike Date and Decimal, a whitespace-only format also counts as missing here,
                ' and the column returns without editor settings or a display template.
                If String.IsNullOrWhiteSpace(sourceColumn.Format) Then
                    Return column
                End If
                column.EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings()
                column.DisplayTemplate = Settings.HostingEnvironment.FindResource(New ComponentResourceKey(GetType(PopupCalcEditExt), "ColumnDisplayTemplate"))
                column.EditSettings.DisplayFormat = sourceColumn.Format

            Case QuataVik.Core.DataColumnType.String
                If sourceColumn.isDynamic Then
                    column.UnboundType = DevExpress.Data.UnboundColumnType.String
                End If

            Case QuataVik.Core.DataColumnType.Boolean
                If sourceColumn.isDynamic Then
                    column.UnboundType = DevExpress.Data.UnboundColumnType.Boolean
                End If
        End Select


        Return column
    End Function
End Class
