' Keeps the whole chart of accounts in memory, read from CHARTOFACC in path order, and answers
' lookups and filtered lists from it. The constructor loads the type captions and builds the row
' schema once. Reload runs through the inherited ReloadIfNecessary and clears and refills the
' ordered list and the code index together. GetList filters that list by parent subtree, currency,
' leaf flag and partner/analytic flags. GetAccountByCode and CreateCustomCache share KeptAccounts,
' so kept codes skip the reload check.
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core
Imports QuataVik.Core.DBCache
Imports QuataVik.Core.MetaData

Namespace DBCache

	Public Class AccountsCache
		Inherits QuataVik.Core.DBCache.DBCache(Of BusinessObjectsServer)

		''' <summary>
		''' Rows in fPATH order as the query returns them; GetList and GetChildAccountsTypes scan
		''' this list.
		''' </summary>
		Private AccountsList As New List(Of AccountsCacheRow)
		''' <summary>
		''' Index of the same rows keyed by the fACC value as stored; lookups trim the requested
		''' code before searching.
		''' </summary>
		Private AccountsByCode As Dictionary(Of String, AccountsCacheRow)
		''' <summary>
		''' Type code to caption, filled once in the constructor and not cleared by Reload, so
		''' captions stay as they were at construction.
		''' </summary>
		Private AccountsTypes As New Dictionary(Of String, String)
		''' <summary>
		''' Trimmed codes set by CreateCustomCache; GetAccountByCode skips the reload check for
		''' these.
		''' </summary>
		Private KeptAccounts As New List(Of String)

		''' <summary>
		''' Schema handed to every AccountsCacheRow, extended with the XML columns of the Account
		''' extension definition.
		''' </summary>
		Friend mRowSchema As ExtendableRowSchema

		Friend Sub New(bos As BusinessObjectsServer)
			MyBase.New(bos)
			CacheId = 1

			AccountsByCode = New Dictionary(Of String, AccountsCacheRow)

			Dim provider As DirectoriesInner.SyntheticAccountsTypesDataProvider = bos.Data.GetSyntheticAccountsTypesDataProviderInnerDir(True)

			' Type captions are read here rather than in Reload; a repeated type code makes Add
			' throw, so the cache cannot be constructed.
			For Each item In provider.Execute(Nothing)
				AccountsTypes.Add(item.Code, item.Caption)
			Next

			mRowSchema = New ExtendableRowSchema(GetType(AccountsCacheRow))
			mRowSchema.AddXMLColumns(bos.MetaDataInfo.GetDocumentExtensionDefinition("Account"), "Body", "")

		End Sub

		Protected Overrides Sub Reload()
			' Both collections are emptied first; if the query or a row read then throws, the
			' cache is left empty or partly filled.
			AccountsByCode.Clear()
			AccountsList.Clear()

			Using Command As New SqlCommand
				Command.Connection = BOS.Connection
				' ORDER BY fPATH gives AccountsList its tree order. Only the byte length of fDESCR
				' is fetched, so the description text is not loaded, just whether one exists.
				Command.CommandText = " SELECT fACC, fCAPTION, fPARENT, fTYPE, fLEAF " &
										" , fPATH, fCURRENCIES, fOFFBALANCE, fIDENT " &
										" , fANALYTIC1, fANALYTIC2, cast(DATALENGTH(fDESCR) AS int) as fDESCRLEN " &
										" , isnull(fBODY, '') as fBODY " &
										" FROM CHARTOFACC " &
										" ORDER BY fPATH "

				Using rd As SqlDataReader = Command.ExecuteReader()

					Dim AccOrd As Integer = rd.GetOrdinal("fACC")
					Dim CaptionOrd As Integer = rd.GetOrdinal("fCAPTION")
					Dim ParentOrd As Integer = rd.GetOrdinal("fPARENT")
					Dim TypeOrd As Integer = rd.GetOrdinal("fTYPE")
					Dim LeafOrd As Integer = rd.GetOrdinal("fLEAF")
					Dim PathOrd As Integer = rd.GetOrdinal("fPATH")
					Dim CurrenciesOrd As Integer = rd.GetOrdinal("fCURRENCIES")
					Dim OffBalanceOrd As Integer = rd.GetOrdinal("fOFFBALANCE")
					Dim IdentOrd As Integer = rd.GetOrdinal("fIDENT")
					Dim Analytic1Ord As Integer = rd.GetOrdinal("fANALYTIC1")
					Dim Analytic2Ord As Integer = rd.GetOrdinal("fANALYTIC2")
					Dim DescrLenOrd As Integer = rd.GetOrdinal("fDESCRLEN")
					Dim BodyOrd As Integer = rd.GetOrdinal("fBODY")

					While rd.Read()
						Dim acc As String = rd.GetString(AccOrd)
						Dim path As String = rd.GetString(PathOrd)
						' The indent is two spaces per ! separator in the trimmed path:
						' 20!201!2011 splits into three parts, UBound 2, so four spaces precede
						' the code.
						Dim add_space As String = Space(2 * UBound(Split(path.Trim, "!")))
						Dim accCode As String = add_space & acc
						Dim cap As String = rd.GetString(CaptionOrd)
						Dim typ As String = rd.GetString(TypeOrd)
						Dim TypCaption As String = ""
						' A type missing from AccountsTypes gets an empty caption rather than an
						' error.
						If AccountsTypes.ContainsKey(typ) Then
							TypCaption = AccountsTypes(typ)
						End If
						Dim par As String = rd.GetString(ParentOrd)
						Dim leaf As Boolean = rd.GetBoolean(LeafOrd)
						Dim cur As String = rd.GetString(CurrenciesOrd)
						' Currencies are !-separated: USD!EUR counts 2, and a blank or
						' whitespace-only string counts 0 without calling Split.
						Dim curCount As Int16 = If(String.IsNullOrWhiteSpace(cur), 0, Split(cur, "!").Count)
						Dim offBal As Boolean = rd.GetBoolean(OffBalanceOrd)

						Dim ident As Boolean = rd.GetBoolean(IdentOrd)
						Dim anl1 As Boolean = rd.GetBoolean(Analytic1Ord)
						Dim anl2 As Boolean = rd.GetBoolean(Analytic2Ord)

						' fDESCRLEN is NULL when fDESCR is NULL and zero for an empty description;
						' both give False.
						Dim hasDescr As Boolean = (Not rd.IsDBNull(DescrLenOrd) AndAlso rd.GetInt32(DescrLenOrd) > 0)
						' The query already turns a NULL fBODY into an empty string, so GetString
						' does not meet DBNull here.
						Dim body As String = rd.GetString(BodyOrd)

						Dim row = New AccountsCacheRow(acc, accCode, cap,
														par, typ, TypCaption,
														leaf, path, curCount, cur, offBal,
														ident, anl1, anl2, hasDescr, body, mRowSchema)

						AccountsList.Add(row)
						' Add throws on a repeated fACC, after the row has already gone into
						' AccountsList.
						AccountsByCode.Add(row.Acc, row)
					End While
				End Using
			End Using
		End Sub

		''' <summary>
		''' Returns a new read-only list of the rows that pass every given filter, in AccountsList
		''' order unless sortAsTree is set; the defaults select leaf accounts of every kind across
		''' the whole chart.
		''' </summary>
		Public Function GetList(Optional nodeType As ChartOfAccountsNodeType = ChartOfAccountsNodeType.Leaf,
								 Optional stdCOAType As ChartOfAccountsPartnerIdentType = ChartOfAccountsPartnerIdentType.All,
								 Optional parentAccount As String = "",
								 Optional currencyCode As String = "",
								 Optional sortAsTree As Boolean = False,
								 Optional checkRelevance As Boolean = True) As ReadOnlyCollection(Of AccountsCacheRow)

			ReloadIfNecessary()

			Dim rows As New List(Of AccountsCacheRow)

			Dim parent As AccountsCacheRow = Nothing
			Dim parentPathForFilter As String = "" 'пути кода-родителя и его потомков в Path начинаются одинаково

			' An unknown parent code returns an empty list rather than the whole chart.
			If Not String.IsNullOrWhiteSpace(parentAccount) Then
				parent = InnerGetAccountByCode(parentAccount)
				If parent IsNot Nothing Then
					' For a non-leaf parent with nodeType Leaf a trailing ! is added, so the
					' parent's own path no longer equals the filter. For parent path 20, Leaf
					' gives 20! and only descendants pass, while All keeps 20 and includes the
					' parent itself.
					parentPathForFilter = parent.Path.Trim & If(Not parent.Leaf AndAlso nodeType = ChartOfAccountsNodeType.Leaf, "!", "")
				Else
					Return rows.AsReadOnly
				End If
			End If

			For Each row As AccountsCacheRow In AccountsList

				Dim isApproved As Boolean = True

				If Not String.IsNullOrWhiteSpace(parentAccount) Then
					' The prefix test re-adds exactly one ! after the trimmed filter, so parent 20
					' matches 20!201 but not a sibling path such as 201.
					isApproved = row.Path.Trim = parentPathForFilter OrElse row.Path.Trim.StartsWith(parentPathForFilter.TrimEnd("!"c) & "!")
				End If

				If isApproved AndAlso Not String.IsNullOrWhiteSpace(currencyCode) Then
					' InStr is a substring test on the raw currency string, so EUR matches
					' USD!EUR; it returns 0 when absent.
					If InStr(row.CurrString, currencyCode) = 0 Then
						isApproved = False
					End If
				End If

				If isApproved AndAlso nodeType <> ChartOfAccountsNodeType.All Then
					' Any nodeType other than Leaf and All keeps only non-leaf rows.
					If nodeType = ChartOfAccountsNodeType.Leaf Then
						isApproved = row.Leaf
					Else
						isApproved = Not row.Leaf
					End If
				End If

				If isApproved AndAlso stdCOAType <> ChartOfAccountsPartnerIdentType.All Then
					' The Ident flag and the two analytic flags drive each case; an enum value not
					' listed here lets the row through.
					Select Case stdCOAType
						Case ChartOfAccountsPartnerIdentType.PartnerIdent
							isApproved = row.Ident
						Case ChartOfAccountsPartnerIdentType.Analytics
							isApproved = row.Analytic1 OrElse row.Analytic2
						Case ChartOfAccountsPartnerIdentType.AllExceptAnalytics
							isApproved = Not (row.Analytic1 OrElse row.Analytic2)
						Case ChartOfAccountsPartnerIdentType.AllExceptPartnerIdent
							isApproved = Not row.Ident
						Case ChartOfAccountsPartnerIdentType.NotSyntAcc
							isApproved = row.Ident OrElse row.Analytic1 OrElse row.Analytic2
						Case ChartOfAccountsPartnerIdentType.SyntAcc
							isApproved = Not (row.Ident OrElse row.Analytic1 OrElse row.Analytic2)
						Case Else
							isApproved = True
					End Select
				End If

				If isApproved Then
					rows.Add(row)
				End If

			Next

			If sortAsTree Then
				' The path order is reapplied in memory with .NET string comparison, which can
				' differ from the server's ORDER BY collation.
				Dim sorted = From row In rows Order By row.Path
				rows = New List(Of AccountsCacheRow)
				For Each row In sorted
					rows.Add(row)
				Next
			End If

			Return rows.AsReadOnly
		End Function

		Public Function GetAccountByCode(acc As String, Optional CheckRelevance As Boolean = True) As AccountsCacheRow

			' With CheckRelevance False, the current contents are returned even if stale. So are
			' the accounts kept by CreateCustomCache.
			If CheckRelevance AndAlso Not KeptAccounts.Contains(acc.Trim) Then ReloadIfNecessary()
			' A Nothing acc throws NullReferenceException at a Trim call on either branch; a
			' missing code returns Nothing.
			Return InnerGetAccountByCode(acc)
		End Function

		''' <summary>
		''' Loads the chart now and keeps the listed accounts: GetAccountByCode serves them from
		''' memory afterwards, without the stamp check. The chart holds no dates, so the rows are the
		''' same whatever periodIsFirstDay says.
		''' </summary>
		Public Sub CreateCustomCache(accounts As List(Of String), periodIsFirstDay As Boolean)
			ReloadIfNecessary()
			' The new list replaces any previous one, trimmed to match the trimmed code tested in
			' GetAccountByCode; a Nothing entry makes Trim throw.
			KeptAccounts = (From acc In accounts Select acc.Trim).ToList
		End Sub

		''' <summary>
		''' Trims the code and returns Nothing when it is absent; it never triggers a reload.
		''' </summary>
		Private Function InnerGetAccountByCode(acc As String) As AccountsCacheRow
			acc = acc.Trim
			If AccountsByCode.ContainsKey(acc) Then
				Return AccountsByCode(acc)
			End If
			Return Nothing
		End Function

		Public Function GetChildAccountsTypes(acc As String, Optional checkRelevance As Boolean = True) As ReadOnlyCollection(Of String)

			If checkRelevance Then ReloadIfNecessary()
			acc = acc.Trim
			Dim list As New List(Of String)

			' Only direct children count, because ParentAcc must equal the trimmed code exactly.
			' Distinct removes repeated types, and an account with no children gives an empty
			' list.
			Dim types = (From row In AccountsList Where row.ParentAcc = acc Select row.Type).Distinct
			For Each typ In types
				list.Add(typ)
			Next

			Return list.AsReadOnly
		End Function

		Public Function GetDictionary() As Dictionary(Of String, AccountsCacheRow)
			ReloadIfNecessary()
			' A new dictionary is built on each call, so adding or removing keys in it leaves
			' AccountsByCode unchanged.
			Dim answer As New Dictionary(Of String, AccountsCacheRow)
			For Each row In AccountsList
				answer.Add(row.Acc, row)
			Next
			Return answer
		End Function

		''' <summary>
		''' Names get namePrefix, captions get captionPrefix, and every column goes into group. Code
		''' and caption are optional; type, type name, currencies and both analytic flags are always
		''' added, in that order.
		''' </summary>
		Public Function GetDataViewColumns(group As String,
										   namePrefix As String,
										   captionPrefix As String,
										   Optional includeCode As Boolean = False,
										   Optional includeCaption As Boolean = False) As List(Of DataColumn)
			Dim columns As New List(Of DataColumn)

			If includeCode Then
				columns.Add(New DataColumn(namePrefix & "AccountAcc", captionPrefix & QuataVik.Core.Resources.Account, "AccountAcc", DataColumnType.String, group))
			End If
			If includeCaption Then
				columns.Add(New DataColumn(namePrefix & "AccountCaption", captionPrefix & QuataVik.Core.Resources.Name, "AccountCaption", DataColumnType.String, group))
			End If
			' AccountType and AccountTypeName share the TypeWord caption.
			columns.Add(New DataColumn(namePrefix & "AccountType", captionPrefix & QuataVik.Core.Resources.TypeWord, "AccountType", DataColumnType.String, group))
			columns.Add(New DataColumn(namePrefix & "AccountTypeName", captionPrefix & QuataVik.Core.Resources.TypeWord, "AccountTypeName", DataColumnType.String, group))
			columns.Add(New DataColumn(namePrefix & "AccountCurrencies", captionPrefix & QuataVik.Core.Resources.Currencies, "AccountCurrencies", DataColumnType.String, group))
			columns.Add(New DataColumn(namePrefix & "AccountAnalytic1", captionPrefix & QuataVik.Accountant.BusinessObjects.Resources.Resources.AnalyticGroup1Short, "AccountAnalytic1", DataColumnType.Boolean, group))
			columns.Add(New DataColumn(namePrefix & "AccountAnalytic2", captionPrefix & QuataVik.Accountant.BusinessObjects.Resources.Resources.AnalyticGroup2Short, "AccountAnalytic2", DataColumnType.Boolean, group))

			Return columns

		End Function

	End Class
End Namespace
