' Keeps every partner row from the database in memory and serves it as a code-ordered list, a code
' index and an ID index, all three holding the same row objects. Reload empties the three
' collections, maps partner group codes to group paths, runs one query that flattens each
' partner's first two extra business addresses and first two non-default bank accounts into
' columns, builds the rows, then computes each row's extension XML values. Every accessor calls
' the inherited ReloadIfNecessary before reading, except the two lookups when CheckRelevance is
' False. GetList can narrow the list to one group and its subgroups by matching group paths.
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core
Imports QuataVik.Core.MetaData
Imports QuataVik.Core.XPOObjects
Imports System.Collections.ObjectModel
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Text

Namespace DBCache
	Public Class PartnersCache
		Inherits Core.DBCache.DBCache(Of BusinessObjectsServer)

		''' <summary>
		''' The list and both dictionaries are filled together in Reload and always hold the same
		''' row objects; any new way of adding rows must update all three.
		''' </summary>
		Private PartnersList As New List(Of PartnersCacheRow)
		Private PartnersByCode As New Dictionary(Of String, PartnersCacheRow)
		Private PartnersByID As New Dictionary(Of Int32, PartnersCacheRow)


		''' <summary>
		''' Schema shared by every row built in Reload; the constructor adds the extension columns
		''' to it before any row exists.
		''' </summary>
		Friend mRowSchema As Core.MetaData.ExtendableRowSchema = New Core.MetaData.ExtendableRowSchema(GetType(PartnersCacheRow))

		Friend Sub New(ByVal BOS As BusinessObjectsServer)
			MyBase.New(BOS)
			CacheId = 4
			' Adds the columns from the "Partner" extension definition, whose values rows later
			' derive from the fBODY text in CalculateXMLColumnsValues.
			mRowSchema.AddXMLColumns(BOS.MetaDataInfo.GetDocumentExtensionDefinition("Partner"), "Body", "")
		End Sub

		Protected Overrides Sub Reload()
			PartnersList.Clear()
			PartnersByCode.Clear()
			PartnersByID.Clear()

			' Maps group code to group path so each partner's fTYPE can be resolved without a
			' query per row; Add throws if the group cache returns the same code twice.
			Dim PartnerGroupPathDictionary As New Dictionary(Of String, String)
			For Each PartnerGroupRecord As PartnerGroupRow In BOS.Cache.PartnerGroup.GetList()
				PartnerGroupPathDictionary.Add(PartnerGroupRecord.Code, PartnerGroupRecord.Path)
			Next

			Dim sb As StringBuilder = New StringBuilder
			' Each partner's business addresses are numbered in fROWID order and its non-default
			' bank accounts in account text order. Only numbers 1 and 2 are joined below, so a
			' third and later entry never reaches the cache. Example: non-default accounts "B",
			' "A", "C" give fOTHERSETTLACC1 = "A", fOTHERSETTLACC2 = "B", and "C" is dropped.
			sb.Append( " WITH NUMBEREDADDRESSES AS ")
			sb.Append( " (SELECT ROW_NUMBER() OVER (PARTITION BY fPARTID ORDER BY fPARTID, fROWID) AS Row#, fPARTID, fCAPTION AS fADDRESS ")
			sb.Append( " FROM PARTBUSINESSADDRESS) ")
			sb.Append( " , NUMBEREDACCOUNTS AS ")
			sb.Append( " (SELECT ROW_NUMBER() OVER (PARTITION BY fPARTID ORDER BY fPARTID, fACCOUNT) AS Row#, fPARTID, fACCOUNT ")
			sb.Append( " FROM PARTACCOUNTSINBANK ")
			sb.Append( " WHERE fDEFAULT = 0) ")
			' The reader below calls GetString, GetInt32 and the like with no IsDBNull check
			' except for fCONTRACTDATE, so every other column must be non-null here; the isnull
			' wrappers cover fBODY, the type caption and the LEFT JOIN columns, which are null
			' when nothing matches.
			sb.Append( " SELECT P.fPARTID, P.fPARTCODE, P.fCAPTION, P.fSETTLACC, P.fMAINAIM, P.fPHONE ")
			sb.Append( ", P.fEMAIL, P.fTYPE, isnull(PT.fCAPTION, '') AS fTYPECAPTION, P.fTAXCODE, P.fFOREIGN, P.fVATPAYER, P.fADDRESS, P.fBUSINESSADDRESS ")
			sb.Append( ", P.fMANAGERFIO, P.fMANAGERPOST, P.fCHIEFACCFIO ")
			sb.Append( ", P.fCHIEFACCPOST, P.fPARTSTATEREGISTER, P.fPASSPORT ")
			sb.Append( ", P.fFULLCAPTION, P.fCONTRACT, P.fCONTRACTDATE, P.fSALEDISCOUNTPERCENT, P.fACTORID, isnull(P.fBODY, '') as fBODY ")
			sb.Append(", P.fB2BSTATE, P.fB2BUSERCOUNT, P.fB2BPRODUCTCOUNT ")
			sb.Append( ", isnull(NUMACC1.fACCOUNT, '') AS fOTHERSETTLACC1 ")
			sb.Append( ", isnull(NUMACC2.fACCOUNT, '') AS fOTHERSETTLACC2 ")
			sb.Append( ", isnull(NUMADDR1.fADDRESS, '') AS fOTHERBUSADDRESS1 ")
			sb.Append( ", isnull(NUMADDR2.fADDRESS, '') AS fOTHERBUSADDRESS2 ")
			sb.Append( " FROM PARTNERS AS P ")
			sb.Append("     LEFT JOIN PARTTYPE AS PT ON P.fTYPE = PT.fCODE ")
			sb.Append("     LEFT JOIN NUMBEREDADDRESSES AS NUMADDR1 ON P.fPARTID = NUMADDR1.fPARTID AND NUMADDR1.Row# = 1 ")
			sb.Append("     LEFT JOIN NUMBEREDADDRESSES AS NUMADDR2 ON P.fPARTID = NUMADDR2.fPARTID AND NUMADDR2.Row# = 2 ")
			sb.Append("     LEFT JOIN NUMBEREDACCOUNTS AS NUMACC1 ON P.fPARTID = NUMACC1.fPARTID AND NUMACC1.Row# = 1 ")
			sb.Append("     LEFT JOIN NUMBEREDACCOUNTS AS NUMACC2 ON P.fPARTID = NUMACC2.fPARTID AND NUMACC2.Row# = 2 ")
			' Sorting by code fixes the order of PartnersList, which GetList returns as is or
			' filters in place.
			sb.Append( " ORDER BY fPARTCODE ")
			' The command borrows the server's connection, which ExecuteReader requires to be open
			' already; it is neither opened nor closed here.
			Using command As New SqlCommand
				command.Connection = BOS.Connection
				command.CommandText = sb.ToString

				Using reader As SqlDataReader = command.ExecuteReader
					' Ordinals are looked up once so the loop reads by index instead of resolving
					' names for every row.
					Dim PartIDOrdinal As Int32 = reader.GetOrdinal("fPARTID")
					Dim PartCodeOrdinal As Int32 = reader.GetOrdinal("fPARTCODE")
					Dim PartCaptionOrdinal As Int32 = reader.GetOrdinal("fCAPTION")
					Dim PartSettlAccOrdinal As Int32 = reader.GetOrdinal("fSETTLACC")
					Dim PartOtherSettlAcc1Ordinal As Int32 = reader.GetOrdinal("fOTHERSETTLACC1")
					Dim PartOtherSettlAcc2Ordinal As Int32 = reader.GetOrdinal("fOTHERSETTLACC2")
					Dim PartMainAimOrdinal As Int32 = reader.GetOrdinal("fMAINAIM")
					Dim PartPhoneOrdinal As Int32 = reader.GetOrdinal("fPHONE")
					Dim PartEMailOrdinal As Int32 = reader.GetOrdinal("fEMAIL")
					Dim PartTypeOrdinal As Int32 = reader.GetOrdinal("fTYPE")
					Dim PartTypeCaptionOrdinal As Int32 = reader.GetOrdinal("fTYPECAPTION")
					Dim PartFignOrdinal As Int32 = reader.GetOrdinal("fFOREIGN")
					Dim PartVATPayerOrdinal As Int32 = reader.GetOrdinal("fVATPAYER")
					Dim PartTaxCodeOrdinal As Int32 = reader.GetOrdinal("fTAXCODE")
					Dim PartLegalAddressOrdinal As Int32 = reader.GetOrdinal("fADDRESS")
					Dim PartOtherBusinessAddress1Ordinal As Int32 = reader.GetOrdinal("fOTHERBUSADDRESS1")
					Dim PartOtherBusinessAddress2Ordinal As Int32 = reader.GetOrdinal("fOTHERBUSADDRESS2")
					Dim PartBusinessAddressOrdinal As Int32 = reader.GetOrdinal("fBUSINESSADDRESS")
					Dim PartManagerFIOOrdinal As Int32 = reader.GetOrdinal("fMANAGERFIO")
					Dim PartManagerPostOrdinal As Int32 = reader.GetOrdinal("fMANAGERPOST")
					Dim PartChiefAccFIOOrdinal As Int32 = reader.GetOrdinal("fCHIEFACCFIO")
					Dim PartChiefAccPostOrdinal As Int32 = reader.GetOrdinal("fCHIEFACCPOST")
					Dim PartStateRegisterOrdinal As Int32 = reader.GetOrdinal("fPARTSTATEREGISTER")
					Dim PartPassportOrdinal As Int32 = reader.GetOrdinal("fPASSPORT")
					Dim PartFullCaptionOrdinal As Int32 = reader.GetOrdinal("fFULLCAPTION")
					Dim ContractOrdinal As Int32 = reader.GetOrdinal("fCONTRACT")
					Dim ContractDateOrdinal As Int32 = reader.GetOrdinal("fCONTRACTDATE")
					Dim PartSaleDiscountPercentOrdinal As Int32 = reader.GetOrdinal("fSALEDISCOUNTPERCENT")
					Dim PartFactoryIDOrdinal As Int32 = reader.GetOrdinal("fACTORID")
					Dim PartB2BStateOrdinal As Int32 = reader.GetOrdinal("fB2BSTATE")
					Dim PartB2BUserCountOrdinal As Int32 = reader.GetOrdinal("fB2BUSERCOUNT")
					Dim PartB2BPartnerCountOrdinal As Int32 = reader.GetOrdinal("fB2BPRODUCTCOUNT")
					Dim PartBodyOrdinal As Int32 = reader.GetOrdinal("fBODY")

					While reader.Read

						Dim PartID As Int32 = reader.GetInt32(PartIDOrdinal)
						Dim PartCode As String = reader.GetString(PartCodeOrdinal)
						Dim PartCaption As String = reader.GetString(PartCaptionOrdinal)
						Dim PartFullCaption As String = reader.GetString(PartFullCaptionOrdinal)
						Dim PartSettlAcc As String = reader.GetString(PartSettlAccOrdinal)
						Dim PartOtherSettlAcc1 As String = reader.GetString(PartOtherSettlAcc1Ordinal)
						Dim PartOtherSettlAcc2 As String = reader.GetString(PartOtherSettlAcc2Ordinal)
						Dim PartMainAim As String = reader.GetString(PartMainAimOrdinal)
						Dim PartPhone As String = reader.GetString(PartPhoneOrdinal)
						Dim PartEMail As String = reader.GetString(PartEMailOrdinal)
						Dim PartType As String = reader.GetString(PartTypeOrdinal)
						Dim PartTypeCaption As String = reader.GetString(PartTypeCaptionOrdinal)
						' Stays empty when the partner has no type or its type code is not in the
						' group cache, so path-prefix matching in GetList never selects that
						' partner.
						Dim PartGroupPath As String = ""
						If Not String.IsNullOrWhiteSpace(PartType) AndAlso PartnerGroupPathDictionary.ContainsKey(PartType) Then
							PartGroupPath = PartnerGroupPathDictionary(PartType)
						End If
						Dim PartIsForeign As Boolean = reader.GetBoolean(PartFignOrdinal)
						Dim PartIsVATPayer As Boolean = reader.GetBoolean(PartVATPayerOrdinal)
						Dim PartTaxCode As String = reader.GetString(PartTaxCodeOrdinal)
						Dim PartLegalAddress As String = reader.GetString(PartLegalAddressOrdinal)
						Dim PartBusinessAddress As String = reader.GetString(PartBusinessAddressOrdinal)
						Dim PartOtherBusinessAddress1 As String = reader.GetString(PartOtherBusinessAddress1Ordinal)
						Dim PartOtherBusinessAddress2 As String = reader.GetString(PartOtherBusinessAddress2Ordinal)
						Dim PartManagerFIO As String = reader.GetString(PartManagerFIOOrdinal)
						Dim PartManagerPost As String = reader.GetString(PartManagerPostOrdinal)
						Dim PartChiefAccFIO As String = reader.GetString(PartChiefAccFIOOrdinal)
						Dim PartChiefAccPost As String = reader.GetString(PartChiefAccPostOrdinal)
						Dim PartStateRegister As String = reader.GetString(PartStateRegisterOrdinal)
						Dim PartPassport As String = reader.GetString(PartPassportOrdinal)
						Dim Contract As String = reader.GetString(ContractOrdinal)
						Dim PartSaleDiscountPercent As Decimal = reader.GetDecimal(PartSaleDiscountPercentOrdinal)
						Dim PartFactoryID As Int32 = reader.GetInt32(PartFactoryIDOrdinal)
						Dim PartB2BState As Byte = reader.GetByte(PartB2BStateOrdinal)
						Dim PartB2BUserCount As Int32 = reader.GetInt32(PartB2BUserCountOrdinal)
						Dim PartB2BPartnerCount As Int32 = reader.GetInt32(PartB2BPartnerCountOrdinal)

						' A missing contract date is kept as an empty Nullable rather than a
						' default date.
						Dim ContractDate As Nullable(Of DateTime)
						If reader.IsDBNull(ContractDateOrdinal) Then
							ContractDate = Nothing
						Else
							ContractDate = reader.GetDateTime(ContractDateOrdinal)
						End If
						Dim PartBody As String = reader.GetString(PartBodyOrdinal)

						' Arguments follow the PartnersCacheRow constructor's order, not the
						' query's column order, so both must change together.
						Dim NewPartner As New PartnersCacheRow(PartID, PartCode, PartCaption, PartFullCaption, PartTypeCaption, PartType, PartGroupPath, PartIsForeign, PartIsVATPayer, PartTaxCode _
							, PartPassport, PartEMail, PartSettlAcc, PartOtherSettlAcc1, PartOtherSettlAcc2, Contract, ContractDate, PartLegalAddress, PartBusinessAddress _
							, PartOtherBusinessAddress1, PartOtherBusinessAddress2, PartStateRegister, PartMainAim, PartPhone, PartManagerFIO, PartManagerPost, PartChiefAccFIO _
							, PartChiefAccPost, PartSaleDiscountPercent, PartFactoryID, PartB2BState, PartB2BUserCount, PartB2BPartnerCount, PartBody, mRowSchema)
						' Dictionary.Add throws on a repeated code or ID, which aborts Reload with
						' the collections only partly filled.
						PartnersList.Add(NewPartner)
						' Keyed by the code exactly as read; GetPartnerByCode trims its argument
						' before looking up.
						PartnersByCode.Add(NewPartner.PartCode, NewPartner)
						PartnersByID.Add(NewPartner.PartID, NewPartner)
					End While
				End Using
			End Using
			' XML values are computed in a second pass, after the reader and command have been
			' disposed.
			For Each CacheRow As PartnersCacheRow In PartnersList
				CacheRow.CalculateXMLColumnsValues()
			Next
		End Sub

		''' <summary>
		''' With a blank PartType it returns a read-only wrapper over the internal list itself, not
		''' a copy, so a later Reload changes what the caller sees. Otherwise it returns a new list
		''' of partners whose trimmed type equals PartType or whose group path starts with that
		''' group's path plus "!"; an unknown group code yields an empty list.
		''' </summary>
		Public Function GetList(Optional PartType As String = "") As ReadOnlyCollection(Of PartnersCacheRow)
			ReloadIfNecessary()
		If Not String.IsNullOrWhiteSpace(PartType) Then
			Dim filtered As Boolean = True
			Dim result As List(Of PartnersCacheRow) = New List(Of PartnersCacheRow)
			Dim historyPartnerGroup As PartnerGroupRow = Nothing
			Dim prefix As String = ""
			If Not String.IsNullOrWhiteSpace(PartType) Then
				historyPartnerGroup = BOS.Cache.PartnerGroup.GetPartnerGroupByCode(PartType)
				If Not historyPartnerGroup Is Nothing Then
					' The "!" suffix limits matches to true subgroups: for a group path "A!B" the
					' prefix "A!B!" matches "A!B!C" but not "A!BC".
					prefix = historyPartnerGroup.Path.Trim + "!"
				Else
					Return result.AsReadOnly()
				End If
			End If
			For Each pc As PartnersCacheRow In PartnersList
				filtered = True
				If Not String.IsNullOrWhiteSpace(PartType) Then
					' Partners directly in the group match by type code; partners in its subgroups
					' match by path prefix.
					filtered = pc.Type.Trim = PartType.Trim OrElse pc.GroupPath.StartsWith(prefix)
				End If
				If filtered Then result.Add(pc)
			Next
			Return result.AsReadOnly()
		Else
			Return PartnersList.AsReadOnly()
		End If
		End Function

		''' <summary>
		''' Returns Nothing when the code is unknown. A Nothing argument fails at Trim. Passing
		''' False for CheckRelevance skips the staleness check, so the answer may come from data
		''' loaded earlier.
		''' </summary>
		Public Function GetPartnerByCode(PartnerCode As String, Optional CheckRelevance As Boolean = True) As PartnersCacheRow
			If CheckRelevance Then ReloadIfNecessary()
			PartnerCode = PartnerCode.Trim
			If PartnersByCode.ContainsKey(PartnerCode) Then
				Return PartnersByCode(PartnerCode)
			Else
				Return Nothing
			End If
		End Function

		''' <summary>
		''' Same lookup by numeric ID, returning Nothing for an unknown ID; CheckRelevance works as
		''' in GetPartnerByCode.
		''' </summary>
		Public Function GetPartnerByID(PartnerID As Int32, Optional CheckRelevance As Boolean = True) As PartnersCacheRow
			If CheckRelevance Then ReloadIfNecessary()
			If PartnersByID.ContainsKey(PartnerID) Then
				Return PartnersByID(PartnerID)
			Else
				Return Nothing
			End If
		End Function

		''' <summary>
		''' Returns a new dictionary, so callers may add or remove entries without touching the
		''' cache, though the row objects in it are shared.
		''' </summary>
		Public Function GetDictionaryByCode() As Dictionary(Of String, PartnersCacheRow)
			ReloadIfNecessary()
			Return New Dictionary(Of String, PartnersCacheRow)(PartnersByCode)
		End Function

		''' <summary>
		''' Copy of the ID index, with the same sharing of rows as GetDictionaryByCode.
		''' </summary>
		Public Function GetDictionaryById() As Dictionary(Of Int32, PartnersCacheRow)
			ReloadIfNecessary()
			Return New Dictionary(Of Int32, PartnersCacheRow)(PartnersByID)
		End Function

		''' <summary>
		''' Builds column descriptors only and reads no cached data, so it triggers no reload. Each
		''' name is NamePrefix plus the field name and each caption is CaptionPrefix plus a resource
		''' text, so NamePrefix "Buyer" gives "BuyerPartCode". The four optional columns come first,
		''' in a fixed order; all later columns are always added. The third argument is the
		''' unprefixed field name.
		''' </summary>
		Public Function GetDataViewColumns(ByVal Group As String, NamePrefix As String, CaptionPrefix As String, Optional includeCode As Boolean = False, Optional includeCaption As Boolean = False _
  , Optional includeTaxCode As Boolean = True, Optional includeFullCaption As Boolean = False) As List(Of Core.DataColumn)
			Dim PartnerDataViewColumns As New List(Of Core.DataColumn)

			If includeCode Then
				PartnerDataViewColumns.Add(New Core.DataColumn(NamePrefix & "PartCode", CaptionPrefix & Core.Resources.Code, "PartCode", DataColumnType.String, Group))
			End If
			If includeCaption Then
				PartnerDataViewColumns.Add(New Core.DataColumn(NamePrefix & "PartCaption", CaptionPrefix & Core.Resources.Name, "PartCaption", DataColumnType.String, Group))
			End If
			If includeFullCaption Then
				PartnerDataViewColumns.Add(New Core.DataColumn(NamePrefix & "PartFullCaption", CaptionPrefix & Core.Resources.FullName, "PartFullCaption", DataColumnType.String, Group))
			End If
			If includeTaxCode Then
				PartnerDataViewColumns.Add(New Core.DataColumn(NamePrefix & "PartTaxCode", CaptionPrefix & Core.Resources.OptionsTaxCode, "PartTaxCode", DataColumnType.String, Group))
			End If

			PartnerDataViewColumns.Add(New Core.DataColumn(NamePrefix & "PartType", CaptionPrefix & Core.Resources.Group, "PartType", DataColumnType.String, Group))
			PartnerDataViewColumns.Add(New Core.DataColumn(NamePrefix & "PartTypeCaption", CaptionPrefix & Core.Resources.GroupName, "PartTypeCaption", DataColumnType.String, Group))
			PartnerDataViewColumns.Add(New Core.DataColumn(NamePrefix & "PartDefaultSettlAcc", CaptionPrefix & Core.Resources.SettlementAccount, "PartDefaultSettlAcc", DataColumnType.String, Group))
			' The " 1" and " 2" suffixes match the two extra accounts, and below the two extra
			' addresses, that Reload flattens out of the numbered CTEs.
			PartnerDataViewColumns.Add(New Core.DataColumn(NamePrefix & "PartOtherSettlAcc1", CaptionPrefix & Core.Resources.SettlementAccount & " 1", "PartOtherSettlAcc1", DataColumnType.String, Group))
			PartnerDataViewColumns.Add(New Core.DataColumn(NamePrefix & "PartOtherSettlAcc2", CaptionPrefix & Core.Resources.SettlementAccount & " 2", "PartOtherSettlAcc2", DataColumnType.String, Group))
			PartnerDataViewColumns.Add(New Core.DataColumn(NamePrefix & "PartVATPayer", CaptionPrefix & Resources.Resources.VATPayer, "PartVATPayer", DataColumnType.Boolean, Group))
			PartnerDataViewColumns.Add(New Core.DataColumn(NamePrefix & "PartPhone", CaptionPrefix & Core.Resources.PhoneNumber, "PartPhone", DataColumnType.String, Group))
			PartnerDataViewColumns.Add(New Core.DataColumn(NamePrefix & "PartEmail", CaptionPrefix & Core.Resources.EMailShort, "PartEmail", DataColumnType.String, Group))
			PartnerDataViewColumns.Add(New Core.DataColumn(NamePrefix & "PartPassport", CaptionPrefix & Core.Resources.Passport, "PartPassport", DataColumnType.String, Group))
			PartnerDataViewColumns.Add(New Core.DataColumn(NamePrefix & "PartAddress", CaptionPrefix & Core.Resources.LegalAddresses, "PartAddress", DataColumnType.String, Group))
			PartnerDataViewColumns.Add(New Core.DataColumn(NamePrefix & "PartBusinessAddress", CaptionPrefix & Core.Resources.BusinessAddresses, "PartBusinessAddress", DataColumnType.String, Group))
			PartnerDataViewColumns.Add(New Core.DataColumn(NamePrefix & "PartOtherBusinessAddress1", CaptionPrefix & Core.Resources.BusinessAddresses & " 1", "PartOtherBusinessAddress1", DataColumnType.String, Group))
			PartnerDataViewColumns.Add(New Core.DataColumn(NamePrefix & "PartOtherBusinessAddress2", CaptionPrefix & Core.Resources.BusinessAddresses & " 2", "PartOtherBusinessAddress2", DataColumnType.String, Group))
			PartnerDataViewColumns.Add(New Core.DataColumn(NamePrefix & "PartManagerFIO", CaptionPrefix & Core.Resources.ManagerFIO, "PartManagerFIO", DataColumnType.String, Group))
			PartnerDataViewColumns.Add(New Core.DataColumn(NamePrefix & "PartManagerPost", CaptionPrefix & Core.Resources.ManagerPost, "PartManagerPost", DataColumnType.String, Group))
			PartnerDataViewColumns.Add(New Core.DataColumn(NamePrefix & "PartChiefAccFIO", CaptionPrefix & Core.Resources.ChAccFIO, "PartChiefAccFIO", DataColumnType.String, Group))
			PartnerDataViewColumns.Add(New Core.DataColumn(NamePrefix & "PartChiefAccPost", CaptionPrefix & Core.Resources.AccountantPost, "PartChiefAccPost", DataColumnType.String, Group))
			PartnerDataViewColumns.Add(New Core.DataColumn(NamePrefix & "PartMainAim", CaptionPrefix & Core.Resources.PaymentMainAim, "PartMainAim", DataColumnType.String, Group))
			PartnerDataViewColumns.Add(New Core.DataColumn(NamePrefix & "PartContract", CaptionPrefix & Core.Resources.Contract, "PartContract", DataColumnType.String, Group))
			' Date type fits the nullable contract date; rows without a contract leave this column
			' empty.
			PartnerDataViewColumns.Add(New Core.DataColumn(NamePrefix & "PartContractDate", CaptionPrefix & Core.Resources.ContractDate, "PartContractDate", DataColumnType.Date, Group))
			PartnerDataViewColumns.Add(New Core.DataColumn(NamePrefix & "PartSaleDiscountPercent", CaptionPrefix & Resources.Resources.SaleDiscountPercent, "PartSaleDiscountPercent", DataColumnType.Decimal, Group))
			Return PartnerDataViewColumns
		End Function
	End Class
End Namespace
