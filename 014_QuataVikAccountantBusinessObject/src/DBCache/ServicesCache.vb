' Keeps every service in memory with its latest wholesale and retail price, read in one query from
' SERVICES and SERVPRICELIST, and serves it as a list or by code or ID. Reload clears the list and
' both indexes and takes the unit briefs from the quantity-units cache. It then adds each row to
' all three, so lookups by code and by ID reach the same row objects. GetList always calls the
' inherited ReloadIfNecessary first, and the lookups do so unless CheckRelevance is False.
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core
Imports QuataVik.Core.DBCache
Imports QuataVik.Core.MetaData

Namespace DBCache

	Public Class ServicesCache
		Inherits QuataVik.Core.DBCache.DBCache(Of BusinessObjectsServer)

		''' <summary>
		''' Services in fSERVCODE order; ServicesByCode and ServicesByID index these same rows.
		''' </summary>
		Private ServicesList As New List(Of ServicesCacheRow)
		Private ServicesByCode As Dictionary(Of String, ServicesCacheRow)
		Private ServicesByID As Dictionary(Of Integer, ServicesCacheRow)
		''' <summary>
		''' Unit code to brief, replaced on each Reload by the dictionary from the quantity-units
		''' cache.
		''' </summary>
		Private QntUnits As New Dictionary(Of String, String)

		Friend mRowSchema As ExtendableRowSchema

		Friend Sub New(BOS As BusinessObjectsServer)
			MyBase.New(BOS)
			CacheId = 3

			ServicesByCode = New Dictionary(Of String, ServicesCacheRow)
			ServicesByID = New Dictionary(Of Integer, ServicesCacheRow)

			mRowSchema = New ExtendableRowSchema(GetType(ServicesCacheRow))
			' The schema gains the XML columns of the Service extension definition and is handed
			' to every row.
			mRowSchema.AddXMLColumns(BOS.MetaDataInfo.GetDocumentExtensionDefinition("Service"), "Body", "")

		End Sub

		Protected Overrides Sub Reload()

			ServicesList.Clear()
			ServicesByCode.Clear()
			ServicesByID.Clear()
			QntUnits.Clear()
			' Because the briefs are fetched on every reload, they follow the quantity-units
			' cache's current contents.
			QntUnits = BOS.Cache.QntUnits.GetCodeBriefDictionary

			Using Command As New SqlCommand
				Command.Connection = BOS.Connection
				' MAXPRICES finds the latest date for each price type and service, and PRICELIST
				' joins back to get the price on that date. The two left joins then attach one
				' price of each type, and a service with no price of a type gets 0 from ISNULL.
				Command.CommandText = " WITH MAXPRICES (fTYPE, fSERVID, MaxDate) AS ( " &
								"     SELECT fTYPE, fSERVID, max(fDATE) as MaxDate " &
								"     FROM SERVPRICELIST " &
								"     WHERE fTYPE IN (@Whole, @Retail) " &
								"     GROUP BY fTYPE, fSERVID " &
								" ), PRICELIST AS ( " &
								"     SELECT P.fTYPE, P.fSERVID, P.fPRICE " &
								"     FROM SERVPRICELIST AS P " &
								"     INNER JOIN MAXPRICES AS MP     " &
								"         ON (P.fSERVID = MP.fSERVID AND P.fDATE = MP.MaxDate AND P.fTYPE = MP.fTYPE) " &
								" ) " &
								" SELECT S.fSERVID, S.fSERVCODE, S.fCAPTION, S.fUNIT, S.fCPACODE, S.fACC, S.fBARCODE " &
								" , S.fFULLCAPTION, S.fVAT, S.fEXPORTEDB2B, S.fBODY " &
								" , ISNULL(P1.fPRICE, 0) AS PRICE, ISNULL(P2.fPRICE, 0) AS PRICERETAIL " &
								" FROM SERVICES AS S " &
								" LEFT OUTER JOIN PRICELIST AS P1      " &
								"         ON (S.fSERVID = P1.fSERVID AND P1.fTYPE = @Whole) " &
								" LEFT OUTER JOIN PRICELIST AS P2      " &
								"         ON (S.fSERVID = P2.fSERVID AND P2.fTYPE = @Retail) " &
								" ORDER BY S.fSERVCODE "

				' Both price type codes are bound as Char(1) parameters and used in the CTE filter
				' and in the join conditions.
				Command.Parameters.Add("@Whole", SqlDbType.Char, 1).Value = "1"
				Command.Parameters.Add("@Retail", SqlDbType.Char, 1).Value = "2"

				Using rd As SqlDataReader = Command.ExecuteReader()

					With rd

						Dim IDOrd As Integer = .GetOrdinal("fSERVID")
						Dim CodeOrd As Integer = .GetOrdinal("fSERVCODE")
						Dim CaptionOrd As Integer = .GetOrdinal("fCAPTION")
						Dim UnitOrd As Integer = .GetOrdinal("fUNIT")
						Dim CPACodeOrd As Integer = .GetOrdinal("fCPACODE")
						Dim ACCOrd As Integer = .GetOrdinal("fACC")
						Dim BarCodeOrd As Integer = .GetOrdinal("fBARCODE")
						Dim FullCaptionOrd As Integer = .GetOrdinal("fFULLCAPTION")
						Dim VATOrd As Integer = .GetOrdinal("fVAT")
						Dim B2BOrd As Integer = .GetOrdinal("fEXPORTEDB2B")
						Dim BodyOrd As Integer = .GetOrdinal("fBODY")

						Dim PriceOrd As Integer = .GetOrdinal("PRICE")
						Dim PriceRetailOrd As Integer = .GetOrdinal("PRICERETAIL")

						While rd.Read()

							Dim id As Integer = .GetInt32(IDOrd)
							Dim code As String = .GetString(CodeOrd)
							Dim cap As String = .GetString(CaptionOrd)
							Dim unit As String = .GetString(UnitOrd)
							' A unit absent from QntUnits gets an empty brief.
							Dim unitBr As String = If(QntUnits.ContainsKey(unit), QntUnits(unit), "")
							Dim cpaCode As String = .GetString(CPACodeOrd)
							Dim acc As String = .GetString(ACCOrd)

							Dim barCode As String = .GetString(BarCodeOrd)
							Dim fullCap As String = .GetString(FullCaptionOrd)
							Dim vat As Boolean = .GetBoolean(VATOrd)
							Dim b2b As Boolean = .GetBoolean(B2BOrd)
							' Unlike the accounts query, a NULL fBODY is handled here in code
							' rather than in SQL.
							Dim body As String = If(.IsDBNull(BodyOrd), "", .GetString(BodyOrd))

							' ISNULL in the query means these two columns are never DBNull.
							Dim price As Decimal = .GetDecimal(PriceOrd)
							Dim priceRetail As Decimal = .GetDecimal(PriceRetailOrd)

							Dim row As New ServicesCacheRow(id, code, cap, fullCap,
															unit, unitBr, cpaCode, acc, barCode,
															vat, b2b, body, price, priceRetail, mRowSchema)
							ServicesList.Add(row)
							' Add throws on a repeated code or ID, leaving the collections partly
							' filled.
							ServicesByCode.Add(row.ServCode, row)
							ServicesByID.Add(row.ServID, row)

						End While

					End With
				End Using
			End Using

		End Sub

		''' <summary>
		''' Copies into a new list on each call, so a later Reload that clears ServicesList does not
		''' change the collection a caller holds.
		''' </summary>
		Public Function GetList() As ReadOnlyCollection(Of ServicesCacheRow)
			ReloadIfNecessary()

			Dim list As New List(Of ServicesCacheRow)
			For Each item As ServicesCacheRow In ServicesList
				list.Add(item)
			Next

			Return list.AsReadOnly

		End Function

		''' <summary>
		''' The code is matched as given, with no trimming and with the dictionary's case-sensitive
		''' comparison, so a padded or differently cased code returns Nothing.
		''' </summary>
		Public Function GetServiceByCode(ServiceCode As String, Optional CheckRelevance As Boolean = True) As ServicesCacheRow

			If CheckRelevance Then ReloadIfNecessary()
			If ServicesByCode.ContainsKey(ServiceCode) Then
				Return ServicesByCode(ServiceCode)
			End If
			Return Nothing

		End Function

		''' <summary>
		''' Keyed by fSERVID; a missing ID returns Nothing.
		''' </summary>
		Public Function GetServiceByID(ServiceID As Integer, Optional CheckRelevance As Boolean = True) As ServicesCacheRow

			If CheckRelevance Then ReloadIfNecessary()
			If ServicesByID.ContainsKey(ServiceID) Then
				Return ServicesByID(ServiceID)
			End If
			Return Nothing

		End Function

		''' <summary>
		''' Code, caption and unit brief columns are optional, while full caption, both prices,
		''' account, bar code and VAT are always added. Each name gets NamePrefix, each caption gets
		''' CaptionPrefix, and all go into Group.
		''' </summary>
		Public Function GetDataViewColumns(Group As String,
										   NamePrefix As String,
										   CaptionPrefix As String,
										   Optional includeCode As Boolean = False,
										   Optional includeCaption As Boolean = False,
										   Optional includeUnitBrief As Boolean = False) As List(Of DataColumn)
			Dim columns As New List(Of DataColumn)
			If includeCode Then
				columns.Add(New DataColumn(NamePrefix & "ServCode", CaptionPrefix & QuataVik.Core.Resources.Code, "ServCode", DataColumnType.String, Group))
			End If
			If includeCaption Then
				columns.Add(New DataColumn(NamePrefix & "ServCaption", CaptionPrefix & QuataVik.Core.Resources.Name, "ServCaption", DataColumnType.String, Group))
			End If
			columns.Add(New DataColumn(NamePrefix & "ServFullCaption", CaptionPrefix & QuataVik.Core.Resources.FullCaption, "ServFullCaption", DataColumnType.String, Group))
			If includeUnitBrief Then
				columns.Add(New DataColumn(NamePrefix & "ServUnitBrief", CaptionPrefix & QuataVik.Accountant.BusinessObjects.Resources.Resources.QntUnit, "ServUnitBrief", DataColumnType.String, Group))
			End If

			' The price columns are Decimal, matching the GetDecimal reads in Reload.
			columns.Add(New DataColumn(NamePrefix & "ServPrice", CaptionPrefix & QuataVik.Accountant.BusinessObjects.Resources.Resources.WholeSalePriceWithNCC, "ServPrice", DataColumnType.Decimal, Group))
			columns.Add(New DataColumn(NamePrefix & "ServRetailPrice", CaptionPrefix & QuataVik.Accountant.BusinessObjects.Resources.Resources.RetailSalePriceWithNCC, "ServRetailPrice", DataColumnType.Decimal, Group))

			columns.Add(New DataColumn(NamePrefix & "ServSyntAcc", CaptionPrefix & QuataVik.Core.Resources.Account, "ServSyntAcc", DataColumnType.String, Group))
			columns.Add(New DataColumn(NamePrefix & "ServBarCode", CaptionPrefix & QuataVik.Core.Resources.BarCode, "ServBarCode", DataColumnType.String, Group))
			columns.Add(New DataColumn(NamePrefix & "ServVAT", CaptionPrefix & QuataVik.Core.Resources.OptionsVAT, "ServVAT", DataColumnType.Boolean, Group))

			Return columns

		End Function

	End Class

End Namespace
