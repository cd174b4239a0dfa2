' Reuses the unit view inherited from QntUnitsDataView but replaces its columns with Brief and
' Caption only and, unless the user has sorted, orders rows by ascending Brief.
Imports QuataVik.Core
Imports QuataVik.Core.UI

Namespace Directories
    Public Class b2bMeasurementUnitsDataView
        Inherits QntUnitsDataView

        Public Sub New()
            With Columns
                .Clear()
                .Add("Brief", Core.Resources.Brief)
                .Add("Caption", Core.Resources.Name)
            End With
        End Sub

        Protected Overrides Sub BeforeLoadData(ByVal dvp As UI.DataViewPanel)
            With dvp
                If Not .IsSorted Then
                    .ColumnSortOrder("Brief") = DevExpress.Data.ColumnSortOrder.Ascending
                End If
            End With
        End Sub


    End Class
End Namespace
