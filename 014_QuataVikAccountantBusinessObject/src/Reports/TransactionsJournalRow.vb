' Holds one row of the transactions journal report: a single entry's document data, its debit and
' credit sides as paired Db/Cr properties, the amounts, comment and user. The row extends
' ExtendableRow, which receives the schema at construction. Through IMatchedUpdateKey the row can
' be found by its Base Guid.
Imports QuataVik.Core.MetaData
Imports QuataVik.Core
Imports System.Xml.Serialization
Imports QuataVik.Accountant.BusinessObjects.Documents
Imports QuataVik.Accountant.BusinessObjects.Directories


Namespace Reports
#Region "TransactionsJournalRow"
	Public Class TransactionsJournalRow
		Inherits ExtendableRow
		Implements IMatchedUpdateKey

		Public Property Base As Guid

		Public Property Trans As Short

		''' <summary>
		''' String properties start as empty strings, so unset text fields read as "" rather than
		''' Nothing.
		''' </summary>
		Public Property Op As String = ""

		''' <summary>
		''' Document registration date
		''' </summary>
		Public Property [Date] As Date


		Public Property DocNum As String = ""

		Public Property fDocType As DocumentType

		Public Property fFADocType As String = ""

		Public Property DocType As String = ""

		Public Property fDocState As Byte

		Public Property DocState As String = ""

		''' <summary>
		''' From here each field comes in a pair: the Db property describes the debit side of the
		''' entry and the Cr property the credit side.
		''' </summary>
		Public Property AccountCodeDb As String = ""

		Public Property AccountCodeCr As String = ""

		Public Property CurrCodeDb As String = ""

		Public Property CurrCodeCr As String = ""

		Public Property PartDbID As Integer

		Public Property PartCrID As Integer

		Public Property PartCodeDb As String = ""

		Public Property PartCodeCr As String = ""

		Public Property PartNameDb As String = ""

		Public Property PartNameCr As String = ""

		Public Property PartGroupDb As String = ""

		Public Property PartGroupCr As String = ""

		Public Property PartTaxCodeDb As String = ""

		Public Property PartTaxCodeCr As String = ""

		Public Property Analytic1CodeDb As String = ""

		Public Property Analytic1CodeCr As String = ""

		Public Property Analytic1NameDb As String = ""

		Public Property Analytic1NameCr As String = ""

		Public Property Analytic2CodeDb As String = ""

		Public Property Analytic2CodeCr As String = ""

		Public Property Analytic2NameDb As String = ""

		Public Property Analytic2NameCr As String = ""


		Public Property Summ As Decimal

		Public Property CurrSumm As Decimal

		Public Property Comment As String = ""

		''' <summary>
		''' Defaults to False, so a row counts as user-entered unless this is set.
		''' </summary>
		Public Property IsSystemGenerated As Boolean = False

		Public Property UserName As String = ""

		Public Property DBBody As String = ""

		Public Property CRBody As String = ""

		Public Property DatabaseName As String = String.Empty

		''' <summary>
		''' There is no parameterless constructor, so every row must be built with a schema, which
		''' is passed to ExtendableRow unchanged.
		''' </summary>
		Public Sub New(ByVal schema As ExtendableRowSchema)
			MyBase.New(schema)
		End Sub

		''' <summary>
		''' Compares the key against Base only; a key that is not a boxed Guid makes DirectCast
		''' throw InvalidCastException instead of returning False.
		''' </summary>
		Public Function Matched(key As Object) As Boolean Implements IMatchedUpdateKey.Matched
			Return DirectCast(key, Guid) = [Base]
		End Function
	End Class
#End Region
End Namespace
