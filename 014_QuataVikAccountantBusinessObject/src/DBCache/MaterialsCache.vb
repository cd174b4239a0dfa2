' Keeps an in-memory copy of the materials directory, loaded by one SQL query that joins each
' material with its latest wholesale and retail prices. Reload clears and refills an ordered list
' and two dictionaries keyed by code and by ID, and all three hold the same row objects. Before
' reading rows, Reload takes unit briefs and group paths from other caches. The lookup methods
' call the base ReloadIfNecessary before reading, unless the caller passes CheckRelevance as
' False. GetDataViewColumns only describes columns and reads no cached rows.
Imports System.Collections.ObjectModel
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core


Namespace DBCache
	Public Class MaterialsCache : Inherits QuataVik.Core.DBCache.DBCache(Of BusinessObjectsServer)

		''' <summary>
		''' Rows in fMTCODE order, as the query returns them; GetList hands this list out directly
		''' when no filter is given.
		''' </summary>
		Private MaterialsList As New List(Of MaterialsCacheRow)
		''' <summary>
		''' Keyed by the code exactly as read from the database, while GetMaterialByCode trims its
		''' argument before the lookup.
		''' </summary>
		Private MaterialsByCode As New Dictionary(Of String, MaterialsCacheRow)
		Private MaterialsByID As New Dictionary(Of Integer, MaterialsCacheRow)
		''' <summary>
		''' Maps a unit code to its brief name; Reload replaces the whole dictionary each time.
		''' </summary>
		Private QntUnits As New Dictionary(Of String, String)

		''' <summary>
		''' Shared by every row built in Reload, which passes it to each MaterialsCacheRow
		''' constructor.
		''' </summary>
		Friend mRowSchema As New MetaData.ExtendableRowSchema(GetType(MaterialsCacheRow))

		Friend Sub New(ByVal BOS As BusinessObjectsServer)
			MyBase.New(BOS)
			MyBase.CacheId = 6

			' Adds the extension columns of the Product document definition to the row schema,
			' with "Body" as the source name.
			mRowSchema.AddXMLColumns(BOS.MetaDataInfo.GetDocumentExtensionDefinition("Product"), "Body", "")
		End Sub


		Protected Overrides Sub Reload()

			MaterialsList.Clear()
			MaterialsByCode.Clear()
			MaterialsByID.Clear()
			QntUnits.Clear()

			' A unit code missing from this dictionary leaves the row's unit brief empty rather
			' than failing.
			QntUnits = BOS.Cache.QntUnits.GetCodeBriefDictionary()

			' Maps a group code to its path. Add throws if the group cache returns the same code
			' twice.
			Dim GroupPaths As New Dictionary(Of String, String)
			For Each Row In BOS.Cache.MTGroup.GetList("", True)
				GroupPaths.Add(Row.Code, Row.Path)
			Next


			Using com As New SqlClient.SqlCommand()

				com.Connection = BOS.Connection()
				Dim comText As String

				' A LEFT JOIN fragment used twice below, once with alias P1 and once with P2, each
				' followed by its own ON condition.
				comText = "  LEFT OUTER JOIN " & _
					"    (SELECT P.fTYPE, P.fMTID, P.fPRICE " & _
									 "     FROM MTPRICELIST AS P " & _
					"       INNER JOIN MAXPRICES AS MAXPR " & _
									"               ON (P.fMTID = MAXPR.fMTID AND P.fDATE = MAXPR.MaxDate " & _
					"               AND P.fTYPE = MAXPR.fTYPE) " & _
					"     ) "

				' MAXPRICES finds the latest fDATE per price type and material, and joining back
				' on that date picks the price from that day. For example, type 1 prices of 10 on
				' an earlier date and 12 on a later one give PRICE 12. ISNULL turns a missing
				' price into 0. If two prices of one type share the latest date, the material
				' comes back twice.
				com.CommandText = _
			" WITH " & _
			"        MAXPRICES (fTYPE, fMTID, MaxDate)  AS (SELECT fTYPE, fMTID, max(fDATE) as MaxDate " & _
			"     FROM MTPRICELIST WHERE fTYPE IN (@Whole, @Retail) " & _
			"     GROUP BY fTYPE, fMTID " & _
			"     ) " & _
			" SELECT M.fMTID, M.fMTCODE, M.fCAPTION, M.fUNIT, M.fGROUP, M.fCPACODE, M.fACC, M.fDESCR, M.fCOEFF, M.fECOFEERATE " & _
			"      , M.fBARCODE, M.fEXTERNALCODE, M.fEXPMETHOD, M.fFULLCAPTION, M.fVAT, M.fMINQTY, M.fMAXQTY, M.fEXPORTEDB2B, M.fBODY " & _
			"      , M.fINCOMEACC, M.fEXPENSEACC, M.fRETAILINCOMEACC " & _
			"      , ISNULL(P1.fPRICE, 0) AS PRICE, ISNULL(P2.fPRICE, 0) AS RETAILPRICE " & _
					" FROM MATERIALS AS M " & comText & _
					" AS P1 " & _
					"       ON (M.fMTID = P1.fMTID AND P1.fTYPE = @Whole) " & comText & _
					" AS P2 " & _
					"       ON (M.fMTID = P2.fMTID AND P2.fTYPE = @Retail) " & _
			"  ORDER BY M.fMTCODE "


				' Type "1" rows feed the PRICE column (alias P1) and type "2" rows feed
				' RETAILPRICE (alias P2).
				com.Parameters.Add("@Whole", SqlDbType.Char, 1).Value = "1"
				com.Parameters.Add("@Retail", SqlDbType.Char, 1).Value = "2"

				Using r As SqlClient.SqlDataReader = com.ExecuteReader()
					With r
						' Column ordinals are looked up once so the loop reads by index.
						Dim IdIdx As Integer = .GetOrdinal("fMTID")
						Dim CodeIdx As Integer = .GetOrdinal("fMTCODE")
						Dim CaptionIdx As Integer = .GetOrdinal("fCAPTION")
						Dim QntUnitidx As Integer = .GetOrdinal("fUNIT")
						Dim Groupidx As Integer = .GetOrdinal("fGROUP")
						Dim NCCidx As Integer = .GetOrdinal("fCPACODE")
						Dim Accountidx As Integer = .GetOrdinal("fACC")
						Dim Specidx As Integer = .GetOrdinal("fDESCR")
						Dim Coeffidx As Integer = .GetOrdinal("fCOEFF")
						Dim RateIdx As Integer = .GetOrdinal("fECOFEERATE")
						Dim BarIdx As Integer = .GetOrdinal("fBARCODE")
						Dim ExtCodeIdx As Integer = .GetOrdinal("fEXTERNALCODE")
						Dim ExpMethodIdx As Integer = .GetOrdinal("fEXPMETHOD")
						Dim FullCaptionIdx As Integer = .GetOrdinal("fFULLCAPTION")
						Dim VATIdx As Integer = .GetOrdinal("fVAT")
						Dim MinQntIdx As Integer = .GetOrdinal("fMINQTY")
						Dim MaxQntIDx As Integer = .GetOrdinal("fMAXQTY")
						Dim ExportB2BIdx As Integer = .GetOrdinal("fEXPORTEDB2B")
						Dim BodyIdx As Integer = .GetOrdinal("fBODY")
						Dim PriceIdx As Integer = .GetOrdinal("PRICE")
						Dim RetailPriceIdx As Integer = .GetOrdinal("RETAILPRICE")
						Dim IncomeAccIdx As Integer = .GetOrdinal("fINCOMEACC")
						Dim RetailIncomeAccIdx As Integer = .GetOrdinal("fRETAILINCOMEACC")
						Dim ExpenseAccIdx As Integer = .GetOrdinal("fEXPENSEACC")

						While .Read()
							' Only fBODY is checked for DBNull. GetString, GetDecimal and
							' GetBoolean on a null value in any other column throw and abort the
							' reload.
							Dim MTID As Integer = .GetInt32(IdIdx)
							Dim MTCode As String = .GetString(CodeIdx)
							Dim MTCaption As String = .GetString(CaptionIdx)
							Dim QntUnitCode As String = .GetString(QntUnitidx)

							Dim MTQntUnit As String = ""
							If QntUnits.ContainsKey(QntUnitCode) Then
								MTQntUnit = QntUnits(QntUnitCode)
							End If

							Dim GroupCode As String = .GetString(Groupidx)
							Dim MTGroupPath As String = ""
							' A group code unknown to the group cache gives an empty path, so the
							' material can only match its group code exactly in GetList.
							If GroupPaths.ContainsKey(GroupCode) Then
								MTGroupPath = GroupPaths(GroupCode)
							End If

							Dim NCCCode As String = .GetString(NCCidx)
							Dim SynthAcc As String = .GetString(Accountidx)
							Dim Coeff As Decimal = .GetDecimal(Coeffidx)
							Dim ECofeeRate As Decimal = .GetDecimal(RateIdx)
							Dim Specification As String = .GetString(Specidx)
							Dim BarCode As String = .GetString(BarIdx)
							Dim ExternalCode As String = .GetString(ExtCodeIdx)
							Dim ExpMethod As String = .GetString(ExpMethodIdx)
							Dim MTFullCaption As String = .GetString(FullCaptionIdx)
							Dim VAT As Boolean = .GetBoolean(VATIdx)
							Dim MinQnt As Decimal = .GetDecimal(MinQntIdx)
							Dim MaxQnt As Decimal = .GetDecimal(MaxQntIDx)
							Dim ExportedB2B As Boolean = .GetBoolean(ExportB2BIdx)
							Dim Body As String = ""
							If Not .IsDBNull(BodyIdx) Then
								Body = .GetString(BodyIdx)
							End If
							Dim Price As Decimal = .GetDecimal(PriceIdx)
							Dim RetailPrice As Decimal = .GetDecimal(RetailPriceIdx)
							Dim IncomeAcc As String = .GetString(IncomeAccIdx)
							Dim RetailIncomeAcc As String = .GetString(RetailIncomeAccIdx)
							Dim ExpenseAcc As String = .GetString(ExpenseAccIdx)

							Dim NewRow As New MaterialsCacheRow(MTID, MTCode, MTCaption, MTFullCaption,
															QntUnitCode, MTQntUnit,
															GroupCode, MTGroupPath, NCCCode,
															SynthAcc, Specification, BarCode, ExternalCode, ExpMethod,
															MinQnt, MaxQnt, VAT, ECofeeRate, Coeff,
															ExportedB2B, Body,
															Price, RetailPrice,
															IncomeAcc, RetailIncomeAcc, ExpenseAcc,
															mRowSchema)


							' Add throws on a repeated code or ID, which leaves the three
							' collections partly filled.
							MaterialsList.Add(NewRow)
							MaterialsByCode.Add(NewRow.MTCode, NewRow)
							MaterialsByID.Add(NewRow.MTID, NewRow)

						End While

					End With
				End Using

			End Using


		End Sub


		''' <summary>
		''' Filters by group and by a case-insensitive caption substring. Either filter may be left
		''' empty, and a row must pass both filters that are given.
		''' </summary>
		Public Overloads Function GetList(Optional ByVal Group As String = "", Optional ByVal LikeName As String = "") As ReadOnlyCollection(Of MaterialsCacheRow)
			MyBase.ReloadIfNecessary()

			' An empty group and an empty LikeName return the whole list.
			If String.IsNullOrWhiteSpace(Group) AndAlso String.IsNullOrWhiteSpace(LikeName) Then
				Return MaterialsList.AsReadOnly
			End If

			Dim FilteredList As List(Of MaterialsCacheRow) = New List(Of MaterialsCacheRow)

			Dim addIn As Boolean
			' Group may name several codes, which SplitSelected splits into a list.
			Dim GroupArray As List(Of String) = If(String.IsNullOrWhiteSpace(Group), New List(Of String), Group.SplitSelected)

			Dim GrpPath As String = ""

			' If any listed group is unknown, the result is empty. The unknown code is not simply
			' skipped.
			For Each gcd As String In GroupArray
				If BOS.Cache.MTGroup.GetMTGroupByCode(gcd, True) Is Nothing Then
					Return FilteredList.AsReadOnly
				End If
			Next


			For Each Material In MaterialsList
				addIn = True
				If addIn AndAlso Not String.IsNullOrWhiteSpace(Group) Then
					For Each gcd As String In GroupArray
						' The trailing "!" makes the prefix match only real subgroups. For
						' example, a group with path "A!B" gives "A!B!", which matches "A!B!C" but
						' not "A!BC".
						GrpPath = BOS.Cache.MTGroup.GetMTGroupByCode(gcd, True).Path.Trim & "!"
						' A material passes if its own group equals a listed code or its path lies
						' under one, and the first such code ends the search.
						addIn = (Material.Group.Trim = gcd.Trim) OrElse Material.GroupPath.StartsWith(GrpPath)
						If addIn Then Exit For
					Next
				End If
				If addIn AndAlso Not String.IsNullOrWhiteSpace(LikeName) Then
					' Matches against Caption only, not the full caption, after trimming and
					' upper-casing the search text.
					addIn = Material.Caption.ToUpper.Contains(LikeName.Trim.ToUpper)
				End If
				If addIn Then
					FilteredList.Add(Material)
				End If
			Next

			Return FilteredList.AsReadOnly

		End Function

		''' <summary>
		''' Returns Nothing when the trimmed code is absent. With CheckRelevance False, it reads
		''' whatever was last loaded and skips the reload check.
		''' </summary>
		Public Function GetMaterialByCode(ByVal MTCode As String, Optional ByVal CheckRelevance As Boolean = True) As MaterialsCacheRow
			If CheckRelevance Then
				MyBase.ReloadIfNecessary()
			End If
			MTCode = MTCode.Trim
			If MaterialsByCode.ContainsKey(MTCode) Then
				Return MaterialsByCode(MTCode)
			End If
			Return Nothing

		End Function

		''' <summary>
		''' Same as GetMaterialByCode but keyed by ID, with no trimming involved.
		''' </summary>
		Public Function GetMaterialByID(ByVal MTID As Integer, Optional ByVal CheckRelevance As Boolean = True) As MaterialsCacheRow
			If CheckRelevance Then
				MyBase.ReloadIfNecessary()
			End If

			If MaterialsByID.ContainsKey(MTID) Then
				Return MaterialsByID(MTID)
			End If

			Return Nothing

		End Function

		''' <summary>
		''' Builds column descriptions for a data view. Each column name is NamePrefix plus a row
		''' property name, and each caption is CaptionPrefix plus a resource string. Code, caption
		''' and unit brief are added only on request. Full caption, the two prices, account, VAT,
		''' barcode, external code and description are always added, in that order.
		''' </summary>
		Public Function GetDataViewColumns(ByVal Group As String, ByVal NamePrefix As String, ByVal CaptionPrefix As String,
					   Optional ByVal includeCode As Boolean = False,
					   Optional ByVal includeCaption As Boolean = False,
					   Optional includeUnitBrief As Boolean = False) As List(Of DataColumn)

			Dim ColList As New List(Of DataColumn)
			If includeCode Then
				ColList.Add(New DataColumn(NamePrefix & "MTCode", CaptionPrefix & QuataVik.Core.Resources.Code, "MTCode", DataColumnType.String, Group))
			End If
			If includeCaption Then
				ColList.Add(New DataColumn(NamePrefix & "MTCaption", CaptionPrefix & QuataVik.Core.Resources.Name, "MTCaption", DataColumnType.String, Group))
			End If

			' The full caption column sits between the optional caption and unit brief columns, so
			' the flags shift the positions of the columns after them.
			ColList.Add(New DataColumn(NamePrefix & "MTFullCaption", CaptionPrefix & QuataVik.Core.Resources.FullCaption, "MTFullCaption", DataColumnType.String, Group))
			If includeUnitBrief Then
				ColList.Add(New DataColumn(NamePrefix & "MTUnitBrief", CaptionPrefix & QuataVik.Accountant.BusinessObjects.Resources.Resources.QntUnit, "MTUnitBrief", DataColumnType.String, Group))
			End If

			ColList.Add(New DataColumn(NamePrefix & "MTPrice", CaptionPrefix & QuataVik.Accountant.BusinessObjects.Resources.Resources.WholeSalePriceWithNCC, "MTPrice", DataColumnType.Decimal, Group))
			ColList.Add(New DataColumn(NamePrefix & "MTRetailPrice", CaptionPrefix & QuataVik.Accountant.BusinessObjects.Resources.Resources.RetailSalePriceWithNCC, "MTRetailPrice", DataColumnType.Decimal, Group))
			ColList.Add(New DataColumn(NamePrefix & "MTSyntAcc", CaptionPrefix & QuataVik.Core.Resources.Account, "MTSyntAcc", DataColumnType.String, Group))
			ColList.Add(New DataColumn(NamePrefix & "MTVAT", CaptionPrefix & QuataVik.Core.Resources.OptionsVAT, "MTVAT", DataColumnType.Boolean, Group))
			ColList.Add(New DataColumn(NamePrefix & "MTBarCode", CaptionPrefix & QuataVik.Core.Resources.BarCode, "MTBarCode", DataColumnType.String, Group))
			ColList.Add(New DataColumn(NamePrefix & "MTExternalCode", CaptionPrefix & QuataVik.Core.Resources.ExternalCode, "MTExternalCode", DataColumnType.String, Group))
			ColList.Add(New DataColumn(NamePrefix & "MTDescription", CaptionPrefix & QuataVik.Core.Resources.Specification, "MTDescription", DataColumnType.String, Group))

			Return ColList


		End Function
	End Class
End Namespace
