' Lists correspondent documents for a period, filtered by document type and partner code. Four
' named parameters hold the filter values, and the typed properties read and write them.
' ApplyParametersToDataProvider turns them into the provider's fields. It copies the dates, maps
' the comma-separated type codes to numeric types through a document-types view and looks up the
' partner id in the partner cache. Option Compare Text makes this file's string comparisons
' case-insensitive.
Option Compare Text

Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.InternetBank
Imports Microsoft.VisualBasic.CompilerServices

Namespace InternetBank

	Public Class CorrespondentDocumentDataView : Inherits DataView(Of CorrespondentDocumentRow, BusinessObjectsServer)

		Sub New()
			MyBase.New
			DataProvider = Main.BOS.Data.GetCorrespondentDocumentDataProvider

			' The parameter keys set here are the ones the properties below index by, so renaming
			' one means changing both places.
			AddParameter("DateBegin", Resources.DatePeriodBegin, UI.Settings.HostingEnvironment.DateBegin, "dd/MM/yy", True, Nothing)
			AddParameter("DateEnd", Resources.DatePeriodEnd, UI.Settings.HostingEnvironment.DateEnd, "dd/MM/yy", True, Nothing)
			AddParameter("DocType", Resources.TypeWord, "", "", True, Nothing)
			AddParameter("PartnerCode", Core.Resources.Partner, "", "", True, Nothing)

			With Columns
				.Add("Date", Resources.DateWord)
				.Add("DocNum", Core.Resources.DocNumber)
				.Add("DocType", Resources.TypeWord)
				' FooterSum makes the grid show the total of the amount column in its footer.
				.Add("Summ", Resources.Summa).FooterSum = True
				.Add("Comment", Resources.Comment)
				.Add("PartCode", Core.Resources.Partner)
				.Add("PartName", Core.Resources.PartnerName)
				.Add("DocState", Resources.State)
			End With

		End Sub

		Public Overrides Function Caption() As String
			Return Core.Resources.EstablishCorrespondenceToExistingDoc
		End Function

		Public Overrides ReadOnly Property Name() As String
			Get
				Return "CorrespondentDocuments"
			End Get
		End Property

		Public Property DateBegin() As Date
			Get
				' CDate throws if the stored parameter value cannot be converted to a date.
				Return CDate(Parameters("DateBegin").Value)
			End Get
			Set(ByVal Value As Date)
				Parameters("DateBegin").Value = Value
			End Set
		End Property

		Public Property DateEnd() As Date
			Get
				Return CDate(Parameters("DateEnd").Value)
			End Get
			Set(ByVal Value As Date)
				Parameters("DateEnd").Value = Value
			End Set
		End Property

		Public Property DocType() As String
			Get
				Return CStr(Parameters("DocType").Value)
			End Get
			Set(ByVal Value As String)
				Parameters("DocType").Value = Value
			End Set
		End Property

		Public Property PartnerCode() As String
			Get
				Return CStr(Parameters("PartnerCode").Value)
			End Get
			Set(ByVal Value As String)
				Parameters("PartnerCode").Value = Value
			End Set
		End Property

		Protected Overrides Sub ApplyParametersToDataProvider()
			With CType(DataProvider, BusinessObjects.InternetBank.CorrespondentDocumentDataProvider)
				.DateBegin = DateBegin
				.DateEnd = DateEnd
				If String.IsNullOrWhiteSpace(DocType) Then
					.DocType = ""
				Else
					' A document-types view using the "IBCORRECPONDENT" filter; each entered code
					' is resolved to its row through GetRowByValue.
					Dim DTD As New WPFClient.DirectoriesInner.DocumentTypesDataView(False, "IBCORRECPONDENT")
					Dim arrTypeC As String() = Split(DocType, ",")
					Dim enumData As IDataView = DTD
					Dim TypeC As String = ""
					For i As Integer = 0 To arrTypeC.Count - 1
						' Each type value is capped at Byte.MaxValue; for "A,B" with types 3 and
						' 300 the loop builds ",3,255".
						TypeC &= "," & CStr(Math.Min(Byte.MaxValue, CType(CType(enumData, IDataView).GetRowByValue(arrTypeC(i)), QuataVik.Accountant.BusinessObjects.DirectoriesInner.DocumentTypesRow).fType))
					Next
					' Mid from position 2 drops the leading comma, so ",3,255" becomes "3,255".
					.DocType = Mid(TypeC, 2)
				End If
				If String.IsNullOrWhiteSpace(PartnerCode) Then
					' -1 is sent both when no partner code is entered and when the cache has no
					' partner with that code.
					.PartnerID = -1
				Else
					Dim Part As PartnersCacheRow = Main.BOS.Cache.Partners().GetPartnerByCode(PartnerCode)
					If Part IsNot Nothing Then
						.PartnerID = Part.PartID
					Else
						.PartnerID = -1
					End If
				End If
			End With
		End Sub

		Function Row(ByVal Index As Integer) As CorrespondentDocumentRow
			' Index refers to the rows currently loaded into Data.
			Return Data.Item(Index)
		End Function
	End Class
End Namespace
