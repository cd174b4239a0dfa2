''' <summary>
''' One row of a select-by-condition grid, holding a column, a comparison operation and one or two
''' values. The operation is stored as a SelectCompareOperations value and is converted to and from
''' its display text through the dictionary from GridRowSelectionWnd.GetCompareOperations.
''' OnValidate first normalizes the values for the chosen operation, then reports a critical error
''' when values are missing, or when they do not suit the column type.
''' </summary>
Public Class SelectByConditionGridRow
	Inherits DocumentGridRow

	Public Property ColName() As String
	Public Property ColCode() As String
	Public Property OperationString() As String
		Get
			' Reverse lookup that returns the first key mapped to the current operation, or ""
			' when no key matches.
			Dim dic As Dictionary(Of String, SelectCompareOperations) = GridRowSelectionWnd.GetCompareOperations()
			For Each sOper As String In dic.Keys
				If dic(sOper) = mOperation Then
					Return sOper
				End If
			Next
			Return ""
		End Get
		Set(ByVal value As String)
			Dim dic As Dictionary(Of String, SelectCompareOperations) = GridRowSelectionWnd.GetCompareOperations()
			' The text is trimmed before lookup. Empty, Nothing or unknown text becomes
			' NoOperation rather than raising an error.
			If value = "" OrElse Not dic.ContainsKey(value.Trim()) Then
				mOperation = SelectCompareOperations.NoOperation
			Else
				mOperation = dic(value.Trim())
			End If

		End Set
	End Property

	Public Property mOperation() As SelectCompareOperations
	Public Property ColValue1() As String
	Public Property ColValue2() As String
	Public Property ColumnType() As DataColumnType

	Public Sub New(ByVal sColName As String, ByVal sColCode As String, ByVal Operation As String, ByVal sColValue1 As String, ByVal sColValue2 As String, ByVal dvColumnType As DataColumnType)
		ColName = sColName
		ColCode = sColCode
		Dim dic As Dictionary(Of String, SelectCompareOperations) = GridRowSelectionWnd.GetCompareOperations()
		If Operation.Trim() = "" OrElse Not dic.ContainsKey(Operation.Trim()) Then
			mOperation = SelectCompareOperations.NoOperation
		Else
			mOperation = dic(Operation.Trim())
		End If

		Me.OperationString = Operation
		ColValue1 = sColValue1
		ColValue2 = sColValue2
		ColumnType = dvColumnType
	End Sub

	Protected Overrides Sub OnValidate(ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
		MyBase.OnValidate(info)
		Select Case mOperation
			' A row with no operation is always valid, and its values are wiped.
			Case SelectCompareOperations.NoOperation
				ColValue1 = ""
				ColValue2 = ""
				Return
		End Select

		' Between and NotBetween need both bounds.
		If mOperation = SelectCompareOperations.Between OrElse mOperation = SelectCompareOperations.NotBetween Then
			If ColValue1 = "" OrElse ColValue2 = "" Then
				info.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical
				info.ErrorText = My.Resources.CompareOpInvalidCondition
				Return
			End If
		End If
		' For any other operation a leftover second value is cleared,
		' and the checks below still run on that pass.
		If mOperation = SelectCompareOperations.ValueIsNotNullAndNotEmpty Or mOperation = SelectCompareOperations.ValueIsNullOrEmpty Then
			ColValue1 = ""
			ColValue2 = ""
		ElseIf (mOperation <> SelectCompareOperations.Between AndAlso mOperation <> SelectCompareOperations.NotBetween) AndAlso ColValue2 <> "" Then
			ColValue2 = ""
		ElseIf (mOperation <> SelectCompareOperations.Between AndAlso mOperation <> SelectCompareOperations.NotBetween) AndAlso (ColValue2 <> "" Or ColValue1 = "") Then
			ColValue2 = ""
		End If
		' Every operation except the two null/empty tests needs a first value.
		If (mOperation <> SelectCompareOperations.ValueIsNotNullAndNotEmpty AndAlso mOperation <> SelectCompareOperations.ValueIsNullOrEmpty) And ColValue1 = "" Then
			info.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical
			info.ErrorText = My.Resources.CompareOpInvalidCondition
			Return
		ElseIf mOperation = SelectCompareOperations.LikeMask Or mOperation = SelectCompareOperations.NotLikeMask Or mOperation = SelectCompareOperations.StartsWith Or mOperation = SelectCompareOperations.EndsWith Then
			If ColumnType <> DataColumnType.String Then
				info.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical
				info.ErrorText = My.Resources.CompareOpInvalidCondition
				Return
			End If
		End If

		' The value may be a comma-separated list, and each item must convert to the column type.
		' For example, "1,2,x" on an Integer column fails on "x" and sets the error, while the
		' loop keeps going. String columns and any other types are not checked.
		If ColValue1 <> "" Then
			For Each s As String In Split(ColValue1, ",")
				Try
					Select Case ColumnType
						Case DataColumnType.Integer : Dim tmp As Integer = CInt(s)
						Case DataColumnType.Decimal : Dim tmp As Decimal = CDec(s)
						Case DataColumnType.Date : Dim tmp As Date = CDate(s)
						Case DataColumnType.Boolean : Dim tmp As Boolean = CBool(s)
					End Select
				Catch ex As Exception
					info.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical
					info.ErrorText = My.Resources.CompareOpInvalidCondition
				End Try
			Next
		End If
		' After the normalization above, a second value can only remain for Between and
		' NotBetween.
		If ColValue2 <> "" Then
			For Each s As String In Split(ColValue2, ",")
				Try
					Select Case ColumnType
						Case DataColumnType.Integer : Dim tmp As Integer = CInt(s)
						Case DataColumnType.Decimal : Dim tmp As Decimal = CDec(s)
						Case DataColumnType.Date : Dim tmp As Date = CDate(s)
						Case DataColumnType.Boolean : Dim tmp As Boolean = CBool(s)
					End Select
				Catch ex As Exception
					info.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical
					info.ErrorText = My.Resources.CompareOpInvalidCondition
				End Try
			Next
		End If
	End Sub
End Class
