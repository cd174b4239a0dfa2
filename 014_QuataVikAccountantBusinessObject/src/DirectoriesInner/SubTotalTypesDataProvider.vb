' Supplies subtotal groupings as four code/caption pairs whose meaning depends on the constructor
' flag. By default they are storage, group, material value and account. When built for QW they are
' department, employee, group and quick wearing. Both sets use codes "1" to "4", so a code alone
' doesn't identify the grouping.
Imports QuataVik.Core.DirectoriesInner
Namespace DirectoriesInner

	Public Class SubTotalTypesDataProvider
		Inherits Core.DirectoriesInner.CodeCaptionPairsDataProvider

		Dim MybForQW As Boolean
		Friend Sub New(BOS As BusinessObjectsServer, Optional bForQW As Boolean = False)
			MyBase.New(BOS)
			MybForQW = bForQW
		End Sub

		Protected Overrides Sub FillData(callback As Core.RowProcessedCallback, ByRef TS() As Byte)
			' This row is created before the If and is the first row of whichever branch runs.
			Dim CCPRow As New Core.DirectoriesInner.CodeCaptionPairsRow
			If MybForQW = False Then
				CCPRow.Code = "1"
				CCPRow.Caption = Core.Resources.Storage
				AddRow(CCPRow)

				CCPRow = New Core.DirectoriesInner.CodeCaptionPairsRow
				CCPRow.Code = "2"
				CCPRow.Caption = Core.Resources.Group
				AddRow(CCPRow)

				CCPRow = New Core.DirectoriesInner.CodeCaptionPairsRow
				CCPRow.Code = "3"
				CCPRow.Caption = Resources.Resources.MaterialValue
				AddRow(CCPRow)

				CCPRow = New Core.DirectoriesInner.CodeCaptionPairsRow
				CCPRow.Code = "4"
				CCPRow.Caption = Core.Resources.Account
				AddRow(CCPRow)
			Else
				' The QW branch starts by filling the row made before the If, as the default
				' branch does.
				CCPRow.Code = "1"
				CCPRow.Caption = Resources.Resources.Department
				AddRow(CCPRow)

				CCPRow = New Core.DirectoriesInner.CodeCaptionPairsRow
				CCPRow.Code = "2"
				CCPRow.Caption = Core.Resources.Employee
				AddRow(CCPRow)

				CCPRow = New Core.DirectoriesInner.CodeCaptionPairsRow
				CCPRow.Code = "3"
				' Group is code "2" in the default set but code "3" here, so callers must know
				' which set they asked for.
				CCPRow.Caption = Core.Resources.Group
				AddRow(CCPRow)

				CCPRow = New Core.DirectoriesInner.CodeCaptionPairsRow
				CCPRow.Code = "4"
				CCPRow.Caption = Resources.Resources.QuickWearing
				AddRow(CCPRow)
			End If

		End Sub

	End Class
End Namespace
