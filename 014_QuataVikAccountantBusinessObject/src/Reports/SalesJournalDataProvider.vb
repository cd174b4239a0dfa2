' Builds the rows of a sales journal report from a result set and lets them be refreshed one
' document at a time. The constructor prepares a row schema with product and service XML extension
' columns and loads the operation list once. MakeSQLCommand refreshes the caches that rows draw
' on, then shares InnerMakeUpdatedSQLCommand with the keyed refresh path. That method rebuilds the
' unit, group and storage lookups and passes the filter properties to the command builder.
' BeforeFillRows must run before ProcessDataReaderRow, which reads every column through the
' ordinals it stores; optional columns are located and read only when their Show flag is set.
Imports System.Data.SqlClient
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core.MetaData
Imports QuataVik.Core.DirectoriesInner
Imports QuataVik.Accountant.BusinessObjects.DirectoriesInner

Namespace Reports
	'=====================================================================
	Public Class SalesJournalDataProvider
		Inherits UpdatableDataProviderBase(Of SalesJournalDataProvider.DataRow, BusinessObjectsServer)
		''' <summary>
		''' Each of these properties except the three CodeCaptionOption ones is passed positionally
		''' to CreateRSForSalesJournal; the CodeCaptionOption properties only steer how codes are
		''' formatted while rows are filled.
		''' </summary>
		<DataProviderParameter("DateBegin")> _
		Public Property DateBegin() As Date? = Nothing
		<DataProviderParameter("DateEnd")> _
		Public Property DateEnd() As Date? = Nothing
		<DataProviderParameter("Storage")> _
		Public Property Storage() As String = ""
		<DataProviderParameter("MaterialGroup")> _
		Public Property MaterialGroup() As String = ""
		<DataProviderParameter("MTID")> _
		Public Property MTID() As Integer
		<DataProviderParameter("ServiceID")> _
		Public Property ServiceID() As Integer
		<DataProviderParameter("FAID")> _
		Public Property FAID() As Integer
		<DataProviderParameter("PartnerType")> _
		Public Property PartnerType() As String = ""
		<DataProviderParameter("PartnerID")> _
		Public Property PartnerID() As Integer
		<DataProviderParameter("SyntExpAccCode")> _
		Public Property SyntExpAccCode() As String = ""
		<DataProviderParameter("SyntIncAccCode")> _
		Public Property SyntIncAccCode() As String = ""
		<DataProviderParameter("OperationTypes")> _
		Public Property OperationTypes() As String = ""
		''' <summary>
		''' Besides filtering the command, this decides whether the party columns are located in
		''' BeforeFillRows and read for material rows.
		''' </summary>
		<DataProviderParameter("ShowByDiffParties")> _
		Public Property ShowByDiffParties() As Boolean
		<DataProviderParameter("CurrCode")> _
		Public Property CurrCode() As String = ""
		''' <summary>
		''' The currency and VAT flags are passed to the command and also guard the reads of
		''' fCURSUMM, fCOSTVATSUMM and fVATSUMM, so the result set carries those columns only when
		''' the flag is on.
		''' </summary>
		<DataProviderParameter("ShowCurrencies")> _
		Public Property ShowCurrencies() As Boolean
		<DataProviderParameter("ShowVATSumma")> _
		Public Property ShowVATSumma() As Boolean
		''' <summary>
		''' Only the value "2" has an effect: ItemCodeCaption becomes "code - caption". Any other
		''' value leaves ItemCodeCaption empty.
		''' </summary>
		<DataProviderParameter("MTCodeCaptionOption")> _
		Public Property MTCodeCaptionOption() As String = ""
		''' <summary>
		''' With "1" the group dictionary is never loaded and Group stays a bare code. With "2"
		''' GroupCaption gets the caption. Any other value rewrites Group itself, e.g. code "A01 "
		''' with caption "Tools" becomes "A01 - Tools".
		''' </summary>
		<DataProviderParameter("MTGroupCodeCaptionOption")> _
		Public Property MTGroupCodeCaptionOption() As String = ""
		''' <summary>
		''' Works like MTGroupCodeCaptionOption but on Storage and StorageCaption, using the
		''' Storages dictionary.
		''' </summary>
		<DataProviderParameter("StorageCodeCaptionOption")> _
	Public Property StorageCodeCaptionOption() As String = ""
		''' <summary>
		''' When set, the CPA code, VAT flag and full caption columns are located and read.
		''' </summary>
		<DataProviderParameter("ShowMTAdditionalColumns")> _
		Public Property ShowMTAdditionalColumns() As Boolean
        ''' <summary>
        ''' When no key is supplied, a non-empty DocISN becomes the Key given to the command
        ''' builder. A plain MakeSQLCommand call is then built the same way as a keyed refresh for
        ''' that GUID.
        ''' </summary>
        Public Property DocISN As Guid = Guid.Empty


        Sub New(ByVal BOS As BusinessObjectsServer)
			MyBase.New(BOS)

			LockMode = LockReplacmentMode.ReadUnCommitted
			' The schema starts from DataRow's properties and is widened with XML columns from the
			' "Product" and "Service" extension definitions. These columns sit under ProductBody
			' and ServiceBody, which each row fills from PRODUCTBODY and SERVICEBODY.
			Schema = New QuataVik.Core.MetaData.ExtendableRowSchema(GetType(SalesJournalDataProvider.DataRow))
			Schema.AddXMLColumns(BOS.MetaDataInfo.GetDocumentExtensionDefinition("Product"), "ProductBody")
			Schema.AddXMLColumns(BOS.MetaDataInfo.GetDocumentExtensionDefinition("Service"), "ServiceBody")

            ' The operations provider is executed here only, so GetValueByKey in
            ' ProcessDataReaderRow resolves captions from the list as it stood when this provider
            ' was created.
            mDtpMTOperations = BOS.Data().GetMTOperationsDataProviderInnerDir(True)
            mDtpMTOperations.Execute()
        End Sub

		''' <summary>
		''' The material, service, partner and analytic group caches that ProcessDataReaderRow
		''' queries per row are refreshed here. The keyed refresh path through MakeUpdatedSQLCommand
		''' skips this step.
		''' </summary>
		Protected Overrides Function MakeSQLCommand() As SqlCommand
			BOS.Cache.Materials.ReloadIfNecessary()
			BOS.Cache.Services.ReloadIfNecessary()
			BOS.Cache.Partners.ReloadIfNecessary()
			BOS.Cache.AnalyticGroup1.ReloadIfNecessary()
            BOS.Cache.AnalyticGroup2.ReloadIfNecessary()

            Return InnerMakeUpdatedSQLCommand()
        End Function

        ''' <summary>
        ''' The key reaches the command builder unchanged. Rows it returns are matched back by
        ''' DataRow.Matched, which casts the key to a Guid.
        ''' </summary>
        Protected Overrides Function MakeUpdatedSQLCommand(Key As Object) As SqlCommand
            Return InnerMakeUpdatedSQLCommand(Key)
        End Function

        Private Function InnerMakeUpdatedSQLCommand(Optional ByVal Key As Object = Nothing) As SqlCommand
            ' The unit map is replaced on every command build with the cache's code-to-brief
            ' dictionary. Material rows use it to find their short unit name.
            Me.QntUnits.Clear()
            Me.QntUnits = BOS.Cache.QntUnits.GetCodeBriefDictionary()


            If Key Is Nothing AndAlso DocISN <> Guid.Empty Then
                Key = DocISN
            End If

            ' The dictionaries are filled under the same "not 1" condition that
            ' ProcessDataReaderRow tests before using them. Dictionary.Add throws if the cache
            ' list yields the same code twice.
            If MTGroupCodeCaptionOption <> "1" Then
                MTGroups.Clear()
                For Each r As Directories.MTGroupRow In BOS.Cache.MTGroup.GetList("", True)
                    MTGroups.Add(r.Code, r.Caption)
                Next
            End If

            If StorageCodeCaptionOption <> "1" Then
                Storages.Clear()
                For Each r As Directories.StoragesRow In BOS.Cache.Storages.GetList()
                    Storages.Add(r.Code, r.Caption)
                Next
            End If

            ' Arguments are positional, so their order must match the builder's parameter list.
            ' Key is Nothing for a full load, or a GUID for a single-document refresh.
            Return BOS.CS.CreateRSForSalesJournal(DateBegin, DateEnd, Storage, MaterialGroup, MTID, ServiceID, FAID, SyntExpAccCode, SyntIncAccCode, PartnerType, PartnerID, OperationTypes, CurrCode, ShowByDiffParties, ShowCurrencies, ShowVATSumma, Key, ShowMTAdditionalColumns)
        End Function

        Private QntUnits As New Dictionary(Of String, String)

        ''' <summary>
        ''' Code-to-caption maps for material groups and storages. They stay empty while the
        ''' corresponding option is "1".
        ''' </summary>
        Private MTGroups As New Dictionary(Of String, String)
        Private Storages As New Dictionary(Of String, String)
		''' <summary>
		''' Loaded in the constructor and used only to turn an operation code into OperationCaption.
		''' </summary>
		Private mDtpMTOperations As MTOperationsDataProvider
		''' <summary>
		''' Column positions found by name in BeforeFillRows, so the per-row reads avoid name
		''' lookups. Ordinals for optional columns keep their default of 0 when their flag is off,
		''' and they are read only under the same flag.
		''' </summary>
		Private fDateOrdinal As Integer
		Private fDocNumOrdinal As Integer
		Private fBaseOrdinal As Integer
		Private fOpOrdinal As Integer
		Private fDocVATTypeOrdinal As Integer

		Private fStorageOrdinal As Integer
		Private fItemTypeOrdinal As Integer
		Private fItemIDOrdinal As Integer
		Private fItemCodeOrdinal As Integer
		Private fCaptionOrdinal As Integer
		Private fItemNameOrdinal As Integer
		Private fUnitOrdinal As Integer
		Private fUnitBriefOrdinal As Integer
		Private fItemVATOrdinal As Integer
		Private fSyntIncAccOrdinal As Integer
		Private fSyntExpAccOrdinal As Integer
		Private fAnGroup1Ordinal As Integer
		Private fAnGroup2Ordinal As Integer
		Private fPartTypeOrdinal As Integer
		Private fPartCodeOrdinal As Integer
		Private fPartAccOrdinal As Integer
		Private fCostSummOrdinal As Integer
		Private fCostVATSummOrdinal As Integer
		Private fQuantityOrdinal As Integer
		Private fSummaOrdinal As Integer
		Private fVATSummOrdinal As Integer
		Private fCurrCodeOrdinal As Integer
		Private fCurrSummaOrdinal As Integer
		Private fDiscountPercentOrdinal As Integer
		Private fCommentOrdinal As Integer
		Private fGroupOrdinal As Integer
		Private fDescriptionOrdinal As Integer
		Private fExpMethodOrdinal As Integer
		Private fRowIDOrdinal As Integer
		Private fBaseDocNumOrdinal As Integer
		Private fBaseDocDateOrdinal As Integer
		Private fVATOrdinal As Integer
		Private fFullCaptionOrdinal As Integer
		Private fCPACodeOrdinal As Integer
		Private fIncomeDateOrdinal As Integer
		Private fPartyPartIdOrdinal As Integer
		Private fPartyPartCodeOrdinal As Integer
		Private fPartyPartCaptionOrdinal As Integer
		Private fPartyDocNumOrdinal As Integer
		Private fDocTypeOrdinal As Integer
		Private fPartyCostOrdinal As Integer
		Private fPartyCostVATOrdinal As Integer
		Private fProductBodyOrdinal As Integer
		Private fServiceBodyOrdinal As Integer

		''' <summary>
		''' GetOrdinal throws when a name is absent. The result set must therefore contain every
		''' column located unconditionally here, plus the optional ones whose flag is set.
		''' </summary>
		Protected Overrides Sub BeforeFillRows(ByVal reader As SqlDataReader)
			With reader
				fDateOrdinal = .GetOrdinal("fDATE")
				fDocNumOrdinal = .GetOrdinal("fDOCNUM")
				fBaseOrdinal = .GetOrdinal("fBASE")
				fOpOrdinal = .GetOrdinal("fOP")
				fDocVATTypeOrdinal = .GetOrdinal("fVATTYPE")

				fStorageOrdinal = .GetOrdinal("fSTORAGE")
				fItemTypeOrdinal = .GetOrdinal("fITEMTYPE")
				fItemIDOrdinal = .GetOrdinal("fITEMID")
                fItemCodeOrdinal = .GetOrdinal("ITEMCODE")
                fCaptionOrdinal = .GetOrdinal("ITEMCAPTION")
                fItemNameOrdinal = .GetOrdinal("fITEMNAME")
				fUnitBriefOrdinal = .GetOrdinal("fUNITBRIEF")
                fUnitOrdinal = .GetOrdinal("UNIT")
                fSyntExpAccOrdinal = .GetOrdinal("fACCEXPENSE")
				fSyntIncAccOrdinal = .GetOrdinal("fACCINCOME")
				fAnGroup1Ordinal = .GetOrdinal("fANALYTIC1")
				fAnGroup2Ordinal = .GetOrdinal("fANALYTIC2")
				fItemVATOrdinal = .GetOrdinal("fITEMVAT")
				fPartTypeOrdinal = .GetOrdinal("fPARTTYPE")
				fPartCodeOrdinal = .GetOrdinal("fPARTCODE")
                fPartAccOrdinal = .GetOrdinal("BUYERACC")
                fBaseDocDateOrdinal = .GetOrdinal("BASEDOCDATE")
				fBaseDocNumOrdinal = .GetOrdinal("BASEDOCNUM")

				fCostSummOrdinal = .GetOrdinal("fCOSTSUMM")
				fQuantityOrdinal = .GetOrdinal("fQTY")
                fSummaOrdinal = .GetOrdinal("fSUMM")
				fCurrCodeOrdinal = .GetOrdinal("fCUR")
				' The VAT and currency ordinals are fetched only under the flags that also guard
				' their reads below.
				If ShowVATSumma Then
					fCostVATSummOrdinal = .GetOrdinal("fCOSTVATSUMM")
					fVATSummOrdinal = .GetOrdinal("fVATSUMM")
                End If
                If ShowCurrencies Then
                    fCurrSummaOrdinal = .GetOrdinal("fCURSUMM")
                End If
                fDiscountPercentOrdinal = .GetOrdinal("fDISCOUNT")
				fCommentOrdinal = .GetOrdinal("fCOMMENT")
				fGroupOrdinal = .GetOrdinal("GRP")
				fDescriptionOrdinal = .GetOrdinal("DESCR")
				fExpMethodOrdinal = .GetOrdinal("fEXPMETHOD")

				If ShowMTAdditionalColumns Then
					fCPACodeOrdinal = .GetOrdinal("fCPACODE")
					fVATOrdinal = .GetOrdinal("AdditionalColVAT")
					fFullCaptionOrdinal = .GetOrdinal("fFULLCAPTION")
                End If

                fRowIDOrdinal = .GetOrdinal("fROWID")
                ' The party columns are needed only for batch-level detail on material rows, so
                ' they are located only when ShowByDiffParties is set.
                If ShowByDiffParties Then
                    fIncomeDateOrdinal = .GetOrdinal("INCOMEDATE")
                    fPartyPartIdOrdinal = .GetOrdinal("fPARTID")
					fPartyPartCodeOrdinal = .GetOrdinal("PARTYPARTCODE")
					fPartyPartCaptionOrdinal = .GetOrdinal("PARTYPARTCAPTION")
                    fPartyDocNumOrdinal = .GetOrdinal("PARTYDOCNUM")
                    fDocTypeOrdinal = .GetOrdinal("fDOCTYPE")

					fPartyCostOrdinal = .GetOrdinal("fCOST")
					fPartyCostVATOrdinal = .GetOrdinal("fCOSTVAT")

                End If

                fProductBodyOrdinal = .GetOrdinal("PRODUCTBODY")
                fServiceBodyOrdinal = .GetOrdinal("SERVICEBODY")
			End With
		End Sub
        ''' <summary>
        ''' Turns the current reader row into a DataRow built on the extended schema, fills it from
        ''' stored ordinals and caches, and adds it to the result. Apart from BASEDOCDATE and
        ''' BASEDOCNUM, columns are read without null checks, so the result set must supply non-null
        ''' values for them.
        ''' </summary>
        Protected Overrides Sub ProcessDataReaderRow(ByVal reader As SqlDataReader)

            Dim row As New DataRow(Me.Schema)
            With row
                .Date = reader.GetDateTime(fDateOrdinal)
                .DocNum = reader.GetString(fDocNumOrdinal)
                .Base = reader.GetGuid(fBaseOrdinal)
                .OpType = reader.GetString(fOpOrdinal)
                ' The operation code is translated through the operations provider loaded in the
                ' constructor.
                .OperationCaption = mDtpMTOperations.GetValueByKey(.OpType)
                .DocVATType = reader.GetString(fDocVATTypeOrdinal)

                .Storage = reader.GetString(fStorageOrdinal)
                ' Storage codes missing from the dictionary stay as read. Otherwise option "2"
                ' fills StorageCaption, and any value other than "1" replaces Storage with "code -
                ' caption", e.g. "S1 " and "Main" give "S1 - Main".
                If StorageCodeCaptionOption <> "1" AndAlso Storages.ContainsKey(.Storage) Then
                    If StorageCodeCaptionOption = "2" Then
                        .StorageCaption = Storages(.Storage)
                    Else
                        .Storage = String.Format("{0} - {1}", .Storage.Trim(), Storages(.Storage))
                    End If
                End If

                .ItemType = reader.GetString(fItemTypeOrdinal)
                .ItemID = reader.GetInt32(fItemIDOrdinal)
                .ItemCode = reader.GetString(fItemCodeOrdinal)
                .Caption = reader.GetString(fCaptionOrdinal)
                .ItemName = reader.GetString(fItemNameOrdinal)

                If MTCodeCaptionOption = "2" Then
                    .ItemCodeCaption = String.Format("{0} - {1}", .ItemCode.Trim, .Caption)
                End If
                .Unit = reader.GetString(fUnitOrdinal)
                ' Material rows take their short unit name from QntUnits and stay empty if the
                ' unit is unknown. Other rows take fUNITBRIEF from the result set. Service rows
                ' also get their cached Service, and rows of any other type get neither Material
                ' nor Service.
                If .ItemType = CStr(InvoiceRowType.Materials) Then
                    If QntUnits.ContainsKey(.Unit) Then
                        .UnitBrief = QntUnits(.Unit)
                    End If
                    .Material = BOS.Cache.Materials.GetMaterialByID(.ItemID)
                Else
                    .UnitBrief = reader.GetString(fUnitBriefOrdinal)
                    If .ItemType = CStr(InvoiceRowType.Services) Then
                        .Service = BOS.Cache.Services.GetServiceByID(.ItemID)
                    End If
                End If

                .SyntExpAccCode = reader.GetString(fSyntExpAccOrdinal)
                .SyntIncAccCode = reader.GetString(fSyntIncAccOrdinal)
                .AnGroup1 = reader.GetString(fAnGroup1Ordinal)
                ' Cache rows are attached so that ReferenceValue can answer partner, material,
                ' service and analytic group lookups later.
                .AnalyticGroup1 = BOS.Cache.AnalyticGroup1.GetAnalyticGroup1ByCode(.AnGroup1)
                .AnGroup2 = reader.GetString(fAnGroup2Ordinal)
                .AnalyticGroup2 = BOS.Cache.AnalyticGroup2.GetAnalyticGroup2ByCode(.AnGroup2)
                .ItemVAT = reader.GetBoolean(fItemVATOrdinal)
                .PartnerType = reader.GetString(fPartTypeOrdinal)
                .PartnerCode = reader.GetString(fPartCodeOrdinal)
                .Partner = BOS.Cache.Partners.GetPartnerByCode(.PartnerCode)
                .PartnerAccount = reader.GetString(fPartAccOrdinal)
                .Quantity = reader.GetDecimal(fQuantityOrdinal)
                ' The unit cost is the cost sum divided by quantity, rounded to 4 places, e.g. 100
                ' / 3 gives 33.3333. A zero quantity leaves Cost at its default of 0 and avoids a
                ' division by zero.
                If .Quantity <> 0 Then
                    .Cost = CDec(reader.GetDecimal(fCostSummOrdinal) / .Quantity).RoundAs(4)
                End If
                .CostSumm = reader.GetDecimal(fCostSummOrdinal)

                .CurrCode = reader.GetString(fCurrCodeOrdinal)
                If ShowVATSumma Then
                    .CostVATSumm = reader.GetDecimal(fCostVATSummOrdinal)
                    .SaleVATSumm = reader.GetDecimal(fVATSummOrdinal)
                    ' The VAT unit prices are not rounded. DiffVATSumm is computed only when the
                    ' quantity is non-zero, so zero-quantity rows keep 0 even when the VAT sums
                    ' differ.
                    If .Quantity <> 0 Then
                        .CostVATPrice = .CostVATSumm / .Quantity
                        .SaleVATPrice = .SaleVATSumm / .Quantity
                        .DiffVATSumm = .SaleVATSumm - .CostVATSumm
                    End If
                End If
                If ShowCurrencies Then
                    .SaleSummCurr = reader.GetDecimal(fCurrSummaOrdinal)
                    If .Quantity <> 0 Then
                        ' Currency unit price, rounded to 4 places, e.g. 250 over a quantity of 4
                        ' gives 62.5.
                        .SalePriceCurr = CDec(.SaleSummCurr / .Quantity).RoundAs(4)
                    End If
                End If
                .SaleSumm = reader.GetDecimal(fSummaOrdinal)
                ' The sale price in base currency is derived the same way, e.g. a sum of 10 over a
                ' quantity of 3 gives 3.3333.
                If .Quantity <> 0 Then
                    .SalePrice = CDec(.SaleSumm / .Quantity).RoundAs(4)
                End If
                .DiscountPercent = reader.GetDecimal(fDiscountPercentOrdinal)
                .Comment = reader.GetString(fCommentOrdinal)
                .Group = reader.GetString(fGroupOrdinal)
                ' Same rule as for storages: unknown groups stay bare codes, "2" fills
                ' GroupCaption, and any value other than "1" rewrites Group as "code - caption".
                If MTGroupCodeCaptionOption <> "1" AndAlso MTGroups.ContainsKey(.Group) Then
                    If MTGroupCodeCaptionOption = "2" Then
                        .GroupCaption = MTGroups(.Group)
                    Else
                        .Group = String.Format("{0} - {1}", .Group.Trim, MTGroups(.Group))
                    End If
                End If
                .Description = reader.GetString(fDescriptionOrdinal)
                .MTExpMethod = reader.GetString(fExpMethodOrdinal)

                If ShowMTAdditionalColumns Then
                    ' Fixed asset rows skip the CPA column and keep CPACode as an empty string.
                    If .ItemType <> CStr(InvoiceRowType.FixedAssets) Then
                        .CPACode = reader.GetString(fCPACodeOrdinal)
                    End If
                    .VAT = reader.GetBoolean(fVATOrdinal)
                    .FullCaption = reader.GetString(fFullCaptionOrdinal)
                End If

                .RowID = reader.GetInt32(fRowIDOrdinal)

                ' Only the base document date and number are tested for DBNull, so rows without a
                ' base document keep a null BaseDocDate and an empty BaseDocNum.
                If Not reader.IsDBNull(fBaseDocDateOrdinal) Then
                    .BaseDocDate = reader.GetDateTime(fBaseDocDateOrdinal)
                End If
                If Not reader.IsDBNull(fBaseDocNumOrdinal) Then
                    .BaseDocNum = reader.GetString(fBaseDocNumOrdinal)
                End If

                ' Party details are filled only for material rows. Expense method "5" clears them,
                ' with PartyPartID set to -1 and IncomeDate set to Nothing, instead of reading the
                ' party columns. Non-material rows keep the defaults, including PartyPartID 0.
                If ShowByDiffParties AndAlso .ItemType = CStr(InvoiceRowType.Materials) Then
                    If .MTExpMethod = "5" Then
                        .IncomeDate = Nothing
                        .PartyPartID = -1
                        .PartyPartCode = ""
                        .PartyPartCaption = ""
                        .DocType = ""
                    Else
                        .IncomeDate = reader.GetDateTime(fIncomeDateOrdinal)
                        .PartyPartID = reader.GetInt32(fPartyPartIdOrdinal)
                        .PartyPartCode = reader.GetString(fPartyPartCodeOrdinal)
                        .PartyPartCaption = reader.GetString(fPartyPartCaptionOrdinal)
                        .PartyDocNum = reader.GetString(fPartyDocNumOrdinal)
                        ' A document type byte of 0 yields an empty DocType. Any other value goes
                        ' through DecodeDocType.
                        Dim tmpType As Byte = reader.GetByte(fDocTypeOrdinal)
                        .DocType = If(tmpType = 0, "", DecodeDocType(tmpType, False))
                        .PartyCost = reader.GetDecimal(fPartyCostOrdinal)
                        .PartyCostVAT = reader.GetDecimal(fPartyCostVATOrdinal)
                    End If
                End If

                .ProductBody = reader.GetString(fProductBodyOrdinal)
                .ServiceBody = reader.GetString(fServiceBodyOrdinal)
            End With
            ' Rows are added in the order the reader returns them.
            AddRow(row)
        End Sub
        '=====================================================================
        Public Class DataRow
            Inherits ExtendableRow
            Implements QuataVik.Core.IMatchedUpdateKey

            ''' <summary>
            ''' The refresh key is cast to a Guid and compared with Base, so a row belongs to the
            ''' refreshed document when its base GUID equals the key. A key of another type makes
            ''' the cast throw.
            ''' </summary>
            Public Function Matched(ByVal key As Object) As Boolean Implements IMatchedUpdateKey.Matched
                Return CType(key, Guid) = Me.Base
            End Function

            ''' <summary>
            ''' Base holds the document GUID used for matching on refresh. The other properties
            ''' mirror result-set columns or values derived from them in ProcessDataReaderRow.
            ''' </summary>
            Public Property [Date] As DateTime
            Public Property DocNum As String = ""
            Public Property Base As Guid
            Public Property OpType As String = ""
			Public Property OperationCaption As String = ""
			Public Property DocVATType As String = ""

			Public Property Storage As String = ""
			Public Property StorageCaption As String = ""

            Public Property ItemID As Integer
			Public Property ItemCode As String = ""
			Public Property ItemType As String = ""
            Public Property ItemVAT As Boolean = False
            Public Property ItemCodeCaption As String = ""
            Public Property Caption As String = ""
            Public Property ItemName As String = ""
			Public Property Unit As String = ""
			Public Property UnitBrief As String = ""

			Public Property SyntExpAccCode As String = ""
			Public Property SyntIncAccCode As String = ""
            Public Property AnGroup1 As String = ""
            Public Property AnGroup2 As String = ""

			Public Property PartnerType As String = ""
			Public Property PartnerCode As String = ""
            Public Property PartnerAccount As String = ""

            ''' <summary>
            ''' Cost, SalePrice and SalePriceCurr are unit prices rounded to 4 places. The VAT unit
            ''' prices are unrounded, and all of them stay 0 when the quantity is zero.
            ''' </summary>
            Public Property Cost As Decimal = 0
			Public Property Quantity As Decimal = 0
            Public Property CostSumm As Decimal = 0
            Public Property CostVATPrice As Decimal = 0
            Public Property CostVATSumm As Decimal = 0
            Public Property CurrCode As String = ""
			Public Property CurrCost As Decimal = 0
			
			Public Property SalePrice As Decimal = 0
            Public Property SaleSumm As Decimal = 0
            Public Property SaleVATPrice As Decimal = 0
            Public Property SaleVATSumm As Decimal = 0
			Public Property SalePriceCurr As Decimal = 0
            Public Property SaleSummCurr As Decimal = 0
            Public Property DiscountPercent As Decimal = 0
            Public Property DiffVATSumm As Decimal = 0

            Public Property CPACode As String = ""
            Public Property VAT As Boolean
            Public Property FullCaption As String = ""
            Public Property Comment As String = ""
            Public Property Group As String = ""
            Public Property GroupCaption As String = ""
            Public Property Description As String = ""
            Public Property MTExpMethod As String = ""
            Public Property RowID As Integer
            Public Property BaseDocDate As DateTime?
            Public Property BaseDocNum As String = ""

            ''' <summary>
            ''' These fields are filled only for material rows when ShowByDiffParties is set.
            ''' IncomeDate is Nothing and PartyPartID is -1 for expense method "5".
            ''' </summary>
            Public Property IncomeDate As DateTime?
            Public Property PartyPartID As Integer
            Public Property PartyPartCode As String = ""
			Public Property PartyPartCaption As String = ""
            Public Property PartyDocNum As String = ""

            Public Property DocType As String = ""

            Public Property PartyCost As Decimal = 0
            Public Property PartyCostVAT As Decimal = 0

            Public Property ProductBody As String = ""
            Public Property ServiceBody As String = ""

            ''' <summary>
            ''' The lookup is chosen by the prefix of Source, and Name is not used. "Part" goes to
            ''' the partner, "Serv" to the service, "MT" to the material, and the two analytic group
            ''' prefixes to their cache rows. A missing cache row or an unmatched prefix returns
            ''' Nothing, e.g. "PartCode" on a row with no partner.
            ''' </summary>
            Public Overrides Function ReferenceValue(Name As String, Source As String) As Object
                If Source.StartsWith("Part") Then
                    Return If(Partner Is Nothing, Nothing, Partner.GetReferenceValue(Source))
                ElseIf Source.StartsWith("Serv") Then
                    Return If(Service Is Nothing, Nothing, Service.GetReferenceValue(Source))
                ElseIf Source.StartsWith("MT") Then
                    Return If(Material Is Nothing, Nothing, Material.GetReferenceValue(Source))
                ElseIf Source.StartsWith("AnalyticGroup1") Then
                    Return If(AnalyticGroup1 Is Nothing, Nothing, AnalyticGroup1.GetReferenceValue(Source))
                ElseIf Source.StartsWith("AnalyticGroup2") Then
                    Return If(AnalyticGroup2 Is Nothing, Nothing, AnalyticGroup2.GetReferenceValue(Source))
                End If
                Return Nothing
            End Function

            ''' <summary>
            ''' Set per row in ProcessDataReaderRow from the caches. Material is set only for
            ''' material rows and Service only for service rows, and lookups that find nothing leave
            ''' Nothing, which ReferenceValue handles.
            ''' </summary>
            Public Property Material As MaterialsCacheRow
            Public Property Service As ServicesCacheRow
            Public Property Partner As PartnersCacheRow
            Public Property AnalyticGroup1 As AnalyticGroup1CacheRow
            Public Property AnalyticGroup2 As AnalyticGroup2CacheRow

            ''' <summary>
            ''' The provider passes its own extended Schema here, so every row carries the
            ''' ProductBody and ServiceBody extension columns.
            ''' </summary>
            Sub New(ByVal schema As QuataVik.Core.MetaData.ExtendableRowSchema)
                MyBase.New(schema)
            End Sub
        End Class
    End Class
End Namespace
