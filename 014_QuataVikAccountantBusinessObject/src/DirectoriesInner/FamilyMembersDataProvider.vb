' Supplies a fixed list of nine family relationships as code/caption pairs. Codes "1" to "9" are,
' in order: husband, wife, father, mother, son, daughter, sister, brother and other. FillData has
' no branches, so the list is the same on every fill.
Imports QuataVik.Core.DirectoriesInner

Namespace DirectoriesInner
	Public Class FamilyMembersDataProvider
		Inherits Core.DirectoriesInner.CodeCaptionPairsDataProvider

		Friend Sub New(BOS As BusinessObjectsServer)
			MyBase.New(BOS)
		End Sub

		Protected Overrides Sub FillData(callback As Core.RowProcessedCallback, ByRef TS() As Byte)
			' Codes are string literals, so callers matching a selection must compare against "1",
			' not the number 1.
			Dim CCPRow As New Core.DirectoriesInner.CodeCaptionPairsRow
			CCPRow.Code = "1"
			CCPRow.Caption = Resources.Resources.Husband
			AddRow(CCPRow)

			CCPRow = New Core.DirectoriesInner.CodeCaptionPairsRow
			CCPRow.Code = "2"
			CCPRow.Caption = Resources.Resources.Wife
			AddRow(CCPRow)

			CCPRow = New Core.DirectoriesInner.CodeCaptionPairsRow
			CCPRow.Code = "3"
			CCPRow.Caption = Resources.Resources.Father
			AddRow(CCPRow)

			CCPRow = New Core.DirectoriesInner.CodeCaptionPairsRow
			CCPRow.Code = "4"
			CCPRow.Caption = Resources.Resources.Mother
			AddRow(CCPRow)

			CCPRow = New Core.DirectoriesInner.CodeCaptionPairsRow
			CCPRow.Code = "5"
			CCPRow.Caption = Resources.Resources.Son
			AddRow(CCPRow)

			CCPRow = New Core.DirectoriesInner.CodeCaptionPairsRow
			CCPRow.Code = "6"
			CCPRow.Caption = Resources.Resources.Daughter
			AddRow(CCPRow)

			CCPRow = New Core.DirectoriesInner.CodeCaptionPairsRow
			CCPRow.Code = "7"
			CCPRow.Caption = Resources.Resources.Sister
			AddRow(CCPRow)

			CCPRow = New Core.DirectoriesInner.CodeCaptionPairsRow
			CCPRow.Code = "8"
			CCPRow.Caption = Resources.Resources.Brother
			AddRow(CCPRow)

			CCPRow = New Core.DirectoriesInner.CodeCaptionPairsRow
			' Code "9" is the catch-all entry. Its caption comes from the shared Core resources,
			' while the eight specific relations use this assembly's resources.
			CCPRow.Code = "9"
			CCPRow.Caption = Core.Resources.Other
			AddRow(CCPRow)
		End Sub
	End Class
End Namespace
