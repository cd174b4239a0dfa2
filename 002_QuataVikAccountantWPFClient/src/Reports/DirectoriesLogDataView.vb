' Builds the caption of a directory log view by resolving ItemID through the BOS cache, chosen by
' DirLogID. The value 1 selects a partner, 2 a service, 3 a material value and 4 an employee.
Imports QuataVik.Core.UI
Imports QuataVik.Core

Namespace Reports
Public Class DirectoriesLogDataView
    Inherits Core.UI.Reports.DirectoriesLogBaseDataView

    Sub New(ByVal DirectoryLogID As Byte, ByVal ItemID As Integer)
        MyBase.New(DirectoryLogID, ItemID)
    End Sub

    Protected Overrides Function GetCaption() As String
        ' These start empty so the caption can still be built when the ID is outside 1 to 4, the
        ' lookup returns Nothing, or the lookup throws.
        Dim DirName As String = ""
        Dim ItemCode As String = ""
        Dim ItemCaption As String = ""
        Try
            Select Case DirLogID
                Case 1
                    DirName = QuataVik.Core.Resources.Partner
                    ' The same second argument, True, is passed to each of the four cache lookups.
                    Dim PartRow = Main.BOS.Cache.Partners.GetPartnerByID(ItemID, True)
                    If Not IsNothing(PartRow) Then
                        ItemCode = PartRow.PartCode
                        ItemCaption = PartRow.Caption
                    End If
                Case 2
                    DirName = QuataVik.Core.Resources.Service
                    Dim ServRow = Main.BOS.Cache.Services.GetServiceByID(ItemID, True)
                    If Not IsNothing(ServRow) Then
                        ItemCode = ServRow.ServCode
                        ItemCaption = ServRow.Caption
                    End If
                Case 3
                    DirName = BusinessObjects.Resources.Resources.MaterialValue
                    Dim MatRow = Main.BOS.Cache.Materials.GetMaterialByID(ItemID, True)
                    If Not IsNothing(MatRow) Then
                        ItemCode = MatRow.MTCode
                        ItemCaption = MatRow.Caption
                    End If
                Case 4
                    DirName = QuataVik.Core.Resources.Employee
                    Dim EmpRow = Main.BOS.Cache.Employees.GetEmployeeByID(ItemID, True)
                    If Not IsNothing(EmpRow) Then
                        ItemCode = EmpRow.EmployeeCode
                        ItemCaption = EmpRow.Caption
                    End If
            End Select
        Catch ex As Exception
            ' The error is shown, and the caption is still built from whatever parts were filled
            ' before it occurred.
            Core.UI.MessageBox.Show(ex.Message, Core.Resources.ErrorWord, Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Exclamation)
        End Try

        ' The text inserted into DirectoryItemLogCaption is name-code (caption), with the code and
        ' caption trimmed. If nothing was resolved, it becomes "- ()".
        Return String.Format(QuataVik.Core.Resources.DirectoryItemLogCaption, DirName + "-" + ItemCode.Trim + " (" + ItemCaption.Trim + ")")
    End Function

End Class
End Namespace
