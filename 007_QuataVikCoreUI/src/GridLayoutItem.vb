''' <summary>
''' Grid row for a saved layout that holds a caption, tag, view type and layout string. The shared
''' constructor runs once for the type and registers a validator that reports an empty Caption
''' through the error info, labelled with the Name resource.
''' </summary>
Friend Class GridLayoutItem
	Inherits DocumentGridRow

	Shared Sub New()
		RegisterPropertyValidators(GetType(GridLayoutItem), False, New Dictionary(Of String, Action(Of DocumentGridRow, DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)) From {
			{"Caption", Sub(row As DocumentGridRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
							ValidateCaption(CType(row, GridLayoutItem), info)
						End Sub}
		})
	End Sub

	Public Property Caption As String
	Public Property Tag As String
	Public Property Type As DataViewTypes
	Public Property sLayout As String

	Private Shared Sub ValidateCaption(row As GridLayoutItem, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
		PropertyValidators.EmptyStringValidate(row.Caption, info, Resources.Name)
	End Sub
End Class
