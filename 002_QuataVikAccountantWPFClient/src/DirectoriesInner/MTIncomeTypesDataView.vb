' Lists income-type rows from a provider filtered by an optional advance-holder flag. A
' caption-kind value chosen at construction decides which of four captions and names the view
' reports. The constructor stores that value without checking it, so an unlisted value fails only
' when Caption or Name is read, not when the view is built.
Namespace DirectoriesInner
	Public Class MTIncomeTypesDataView
		Inherits Core.UI.DirectoriesInner.DataViewInnerDirectories(Of Core.DirectoriesInner.CodeCaptionPairsRow, Core.BusinessObjectsServerBase)

		''' <summary>
		''' Read only by Caption and Name; it has no effect on which rows are loaded.
		''' </summary>
		Private mCaptionType As ReceivedTypeCaption

		Public Sub New(ByVal CaptionType As ReceivedTypeCaption, Optional ByVal IsIncludeAdvanceHolder As Boolean = True)
			mCaptionType = CaptionType
			' IsIncludeAdvanceHolder defaults to True and is passed straight to the provider.
			MyBase.DataProvider = Main.BOS.Data.GetMTIncomeTypesDataProviderInnerDir(IsIncludeAdvanceHolder)
			With Columns
				Dim col As Core.UI.DataViewColumn = .Add("Code", Core.Resources.Code)
				piValueMember = Me.GetPropertyInfo(CType(col, Core.DataColumn).Source)
				col = .Add("Caption", Core.Resources.Name)
				piCommentMember = Me.GetPropertyInfo(CType(col, Core.DataColumn).Source)
			End With
		End Sub

		Public Overrides Function Caption() As String
			Select Case mCaptionType
				Case ReceivedTypeCaption.MTIncomeType
					Return BusinessObjects.Resources.Resources.MTIncomeType
				Case ReceivedTypeCaption.OverheadExpType
					Return Core.Resources.OverheadExpType
				Case ReceivedTypeCaption.QWInputType
					Return BusinessObjects.Resources.Resources.QWInputType
				Case ReceivedTypeCaption.ServiceIncomType
					Return BusinessObjects.Resources.Resources.ServiceIncomType
				Case Else
					' Any value outside the four cases throws ASException, whose message ends with
					' the trimmed text of that value.
					Throw New Core.ASException("Invalid Income Type " & mCaptionType.ToString().Trim())
			End Select
		End Function

		Public Overrides ReadOnly Property Name() As String
			Get
				' Uses the same four cases and the same exception as Caption, so the two must be
				' changed together.
				Select Case mCaptionType
					Case ReceivedTypeCaption.MTIncomeType
						Return "MTIncomeType"
					Case ReceivedTypeCaption.OverheadExpType
						Return "OverheadExpType"
					Case ReceivedTypeCaption.QWInputType
						Return "QWInputType"
					Case ReceivedTypeCaption.ServiceIncomType
						Return "ServiceIncomType"
					Case Else
						Throw New Core.ASException("Invalid Income Type " & mCaptionType.ToString().Trim())
				End Select
			End Get
		End Property
	End Class
End Namespace
