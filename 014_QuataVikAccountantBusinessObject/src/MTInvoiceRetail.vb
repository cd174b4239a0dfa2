' Models a sales invoice document: a header of buyer, supplier, contract and payment fields, and a
' list of rows for materials, services and fixed assets. Header fields go through FillBody and
' ParseBody under fixed key names. Rows are read from the MTINVOICELIST table by InnerLoad and
' written back by SaveDocument. Store works in a fixed order: it removes illegal characters, runs
' ValidateDocument, optionally rebuilds system entries through GenerateSystemEntries, and then,
' unless ProcessStoreMode handles the request, calls SaveDocument and the base store. SaveDocument
' drives MTEngine to expense materials and to post services and fixed assets, using the party
' selections in MTExpDocSelectedPartiesList, which Load, CopyDoc and GenerateSystemEntries also
' read.
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Engines
Imports QuataVik.Accountant.BusinessObjects.Directories

''' <summary>
''' One class serves several document types: MTInvoiceDoc, MTInvoiceRetailDoc,
''' MTReturnFromCustomerDoc and InvoiceForPayDoc. DocType checks throughout choose the VAT formula,
''' the layout of SpecField, whether a row needs a storage, and whether stock is initialised. Any
''' new document type that reuses this class must be added to those checks.
''' </summary>
Public Class MTInvoiceRetail
    Inherits Document

    ''' <summary>
    ''' Party rows chosen for material rows, matched to a specification row by its RowID through
    ''' MTRowFindPredicate. It is restored from the database in InnerLoad and CopyDoc and handed to
    ''' MTEngine in SaveDocument. GenerateSystemEntries reads it to build one cost entry per party.
    ''' </summary>
    Public MTExpDocSelectedPartiesList As List(Of MTEngine.PartyRow)
    ''' <summary>
    ''' Persisted under the body key "MaxRowId" and copied by CopyDoc. In convert mode ParseBody
    ''' sets it to the number of rows after renumbering them from zero.
    ''' </summary>
    Public Property MaxRowId As Integer
    ''' <summary>
    ''' Rate and base together convert document-currency amounts into the national currency as
    ''' amount * CurrExChngRate / CurrExChngBase, rounded to 2 places. This happens only when
    ''' CurrCode differs from BOS.NCC(). Example: rate 400, base 1 and Summa1 12.50 give 5000.00.
    ''' The constructor starts both at 1, so an unset pair leaves amounts unchanged.
    ''' </summary>
    Public Property CurrExChngRate As Decimal
    Public Property CurrExChngBase As Decimal
    Public Property Contract As String = String.Empty
    Public Property ContractDate As Date?
    ''' <summary>
    ''' FillBody does not write this code. GettingCodesFromIdentifiers derives it from PartnerID,
    ''' and GettingIdentifiersFromCodes turns it back into PartnerID. Only the convert-mode path of
    ''' ParseBody reads it from the body. The posting code also uses it to find the buyer partner
    ''' ID.
    ''' </summary>
    Public Property BuyerCode As String = String.Empty
    ''' <summary>
    ''' Buyer settlement account. ValidateDocument requires it to exist, to be a leaf, and to allow
    ''' the document currency. GenerateSystemEntries uses it as the debit account whenever the buyer
    ''' is the debtor.
    ''' </summary>
    Public Property BuyerSyntAcc As String = String.Empty
    ''' <summary>
    ''' Stored under the body key "PrePaymentAcc", not under the property name.
    ''' </summary>
    Public Property PrePaymentSyntAcc As String = String.Empty
    ''' <summary>
    ''' Credit account of the VAT entries. When it is set, ValidateDocument requires it to exist and
    ''' to be a leaf.
    ''' </summary>
    Public Property VATSyntAcc As String = String.Empty
    ''' <summary>
    ''' Debit account of the plastic card entry. It becomes the debt account itself when the whole
    ''' sum is paid by card and no buyer partner is used.
    ''' </summary>
    Public Property BankAcquiringAccount As String = String.Empty
    Public Property SupplierSettlAcc As String = String.Empty
    Public Property SupplierMngPost As String = String.Empty
    Public Property SupplierMngName As String = String.Empty
    Public Property SupplierChiefAccPost As String = String.Empty
    Public Property SupplierChiefAccName As String = String.Empty
    ''' <summary>
    ''' FillBody does not write this name. It mirrors PartnerName outside convert mode through the
    ''' code/identifier conversion methods.
    ''' </summary>
    Public Property BuyerName As String = String.Empty
    Public Property BuyerLegalAddress As String = String.Empty
    Public Property BuyerBusinessAddress As String = String.Empty
    Public Property BuyerSettlAcc As String = String.Empty
    Public Property BuyerTaxCode As String = String.Empty
    Public Property BuyerMngPost As String = String.Empty
    Public Property BuyerMngName As String = String.Empty
    Public Property BuyerChiefAccPost As String = String.Empty
    Public Property BuyerChiefAccName As String = String.Empty
    Public Property BuyerStateRegNum As String = String.Empty
    Public Property BuyerPassport As String = String.Empty
    ''' <summary>
    ''' Header storage. When not blank, ValidateDocument checks it against the storages cache. Each
    ''' row carries its own Storage, and that is the value used for expensing.
    ''' </summary>
    Public Property Storage As String = String.Empty
    ''' <summary>
    ''' Header VAT total. In SaveDocument, for MTInvoiceDoc, the gap between this value and the sum
    ''' of row-level VAT is added to one row, so the posted VAT adds up to exactly this amount.
    ''' </summary>
    Public Property SummVAT As Decimal
    ''' <summary>
    ''' Part of Summ paid by plastic card. ValidateDocument rejects any value above Summ. CopyDoc
    ''' resets it to 0 on clones. GenerateSystemEntries splits the payment into card and cash parts
    ''' using this value.
    ''' </summary>
    Public Property SummPlCard As Decimal = 0
    ''' <summary>
    ''' Not stored in the body. It is packed into the first 13 characters of SpecField.
    ''' </summary>
    Public Property ECRCheckNum As String = String.Empty
    ''' <summary>
    ''' Cash desk code. It is packed into the 8 characters after the check number in SpecField.
    ''' GenerateSystemEntries looks it up in the cashes cache to find the cash account.
    ''' </summary>
    Public Property Cash As String = String.Empty
    Public Property Discount As Decimal
    ''' <summary>
    ''' Specification rows in display order. SaveDocument renumbers RowNum from zero by their
    ''' position in this list when it writes them.
    ''' </summary>
    Public Property MTList As List(Of MTInvoiceSpecificationRow)
    ''' <summary>
    ''' Item type codes used by the older body format. Only the convert-mode path of ParseBody reads
    ''' them, translating each into the matching InvoiceRowType code. For example, an old Materials
    ''' value becomes CStr(CShort(InvoiceRowType.Materials)), and any unknown value becomes
    ''' Services.
    ''' </summary>
    Private Enum InvoiceRowTypeForOldVersion As Short
        Services = 0
        Materials = 1
        FixedAssets = 2
    End Enum
    ''' <summary>
    ''' Passes Guid.Empty, so the instance is new and nothing is loaded. Clone relies on this to get
    ''' an empty target.
    ''' </summary>
    Public Sub New(bos As BusinessObjectsServer)
        MyClass.New(bos, Guid.Empty)
    End Sub

    ''' <summary>
    ''' Sets defaults first, then loads when isn is not empty, so loaded values replace the
    ''' defaults. ReloadCaches runs last because it reads StoredInDb and IsDraftOrDeleted, which
    ''' only Load can set.
    ''' </summary>
    Public Sub New(bos As BusinessObjectsServer, isn As Guid)
        MyBase.New(bos, True, String.Empty)
        ' Rate and base of 1 make the currency conversion formula a no-op until real rates are
        ' set.
        CurrExChngRate = 1
        CurrExChngBase = 1
        SummVAT = 0
        VATType = "1"
        ' Both lists must exist before Load: InnerLoad reads MTList.Count and appends to it, and
        ' party lists may be replaced by restored ones.
        MTExpDocSelectedPartiesList = New List(Of MTEngine.PartyRow)
        MTList = New List(Of MTInvoiceSpecificationRow)
        ' A new document (empty Guid) skips loading and keeps the defaults above.
        If isn <> Guid.Empty Then
            Load(isn)
        End If
        ' Must come after Load, because the state flags it computes depend on what was loaded.
        ReloadCaches()
    End Sub

    ''' <summary>
    ''' Computes StateNewOrDraftOrDeleted, which is true for unsaved documents and for drafts or
    ''' deleted ones. CheckDBCacheRelevance copies it, and the row validators pass it on to
    ''' PropertyValidator. For processed documents the storages, materials and services caches are
    ''' refreshed here instead. Store later uses StateNewOrDraftOrDeleted to decide whether rows are
    ''' rewritten, so the flag reflects the state at load time, not the state being stored.
    ''' </summary>
    Protected Sub ReloadCaches()
        StateNewOrDraftOrDeleted = Not StoredInDb OrElse IsDraftOrDeleted
        CheckDBCacheRelevance = StateNewOrDraftOrDeleted
        If Not CheckDBCacheRelevance Then
            BOS.Cache.Storages.ReloadIfNecessary()
            BOS.Cache.Materials.ReloadIfNecessary()
            BOS.Cache.Services.ReloadIfNecessary()
        End If
    End Sub

    ''' <summary>
    ''' Always uses the name "MTInvoiceRetail", whatever DocType this instance has.
    ''' </summary>
    Protected Overrides Function GetExtensionDefinition() As MetaData.DocumentExtensionDefinition
        Return BOS.MetaDataInfo.GetDocumentExtensionDefinition("MTInvoiceRetail")
    End Function

    ''' <summary>
    ''' Writes header fields after the shared ones written by CommonFillBody. Each key must match
    ''' the key read in ParseBody. Some keys differ from property names, for example "SupAcc" for
    ''' SupplierSettlAcc. Buyer code and name, check number, cash desk and rows are not written by
    ''' the calls here.
    ''' </summary>
    Protected Overrides Sub FillBody(bodyWriter As DocumentBodyWriter)
        CommonFillBody(bodyWriter)
        bodyWriter.WriteString("Contract", Contract)
        bodyWriter.WriteDate("ContractDate", ContractDate)
        bodyWriter.WriteString("PrePaymentAcc", PrePaymentSyntAcc)
        bodyWriter.WriteString("VATAcc", VATSyntAcc)
        bodyWriter.WriteString("BankAcquiringAccount", BankAcquiringAccount)
        bodyWriter.WriteDecimal("SummVAT", SummVAT)
        bodyWriter.WriteDecimal("SummPlCard", SummPlCard)
        bodyWriter.WriteString("Storage", Storage)
        bodyWriter.WriteDecimal("Discount", Discount)
        bodyWriter.WriteString("SupAcc", SupplierSettlAcc)
        bodyWriter.WriteString("SupMngPost", SupplierMngPost)
        bodyWriter.WriteString("SupMngName", SupplierMngName)
        bodyWriter.WriteString("SupChAccPost", SupplierChiefAccPost)
        bodyWriter.WriteString("SupChAccName", SupplierChiefAccName)
        bodyWriter.WriteString("BuyerAcc", BuyerSyntAcc)
        bodyWriter.WriteString("BuyAddress", BuyerLegalAddress)
        bodyWriter.WriteString("BuyBusAddress", BuyerBusinessAddress)
        bodyWriter.WriteString("BuyAcc", BuyerSettlAcc)
        bodyWriter.WriteString("BuyTaxCode", BuyerTaxCode)
        bodyWriter.WriteString("BuyMngPost", BuyerMngPost)
        bodyWriter.WriteString("BuyMngName", BuyerMngName)
        bodyWriter.WriteString("BuyChAccPost", BuyerChiefAccPost)
        bodyWriter.WriteString("BuyChAccName", BuyerChiefAccName)
        bodyWriter.WriteString("BuyPassportN", BuyerPassport)
        bodyWriter.WriteString("BuyStateRegNum", BuyerStateRegNum)
        ' Keeps the highest row ID so that it survives a reload.
        bodyWriter.WriteInteger("MaxRowId", MaxRowId)
    End Sub

    ''' <summary>
    ''' Reads the same keys that FillBody writes. In convert mode it also reads an older layout,
    ''' which carries VAT type, buyer code and name and the row list inside the body, and then
    ''' normalises those rows.
    ''' </summary>
    Protected Overrides Sub ParseBody(bodyReader As DocumentBodyReader)
        CommonParseBody(bodyReader)

        With bodyReader
            Contract = .GetString("Contract")
            ContractDate = .GetDate("ContractDate")
            PrePaymentSyntAcc = .GetString("PrePaymentAcc")
            VATSyntAcc = .GetString("VATAcc")
            BankAcquiringAccount = .GetString("BankAcquiringAccount")
            SummVAT = .GetDecimal("SummVAT")
            SummPlCard = .GetDecimal("SummPlCard")
            Storage = .GetString("Storage")
            Discount = .GetDecimal("Discount")
            SupplierSettlAcc = .GetString("SupAcc")
            SupplierMngPost = .GetString("SupMngPost")
            SupplierMngName = .GetString("SupMngName")
            SupplierChiefAccPost = .GetString("SupChAccPost")
            SupplierChiefAccName = .GetString("SupChAccName")
            BuyerSyntAcc = .GetString("BuyerAcc")
            BuyerLegalAddress = .GetString("BuyAddress")
            BuyerBusinessAddress = .GetString("BuyBusAddress")
            BuyerSettlAcc = .GetString("BuyAcc")
            BuyerTaxCode = .GetString("BuyTaxCode")
            BuyerMngPost = .GetString("BuyMngPost")
            BuyerMngName = .GetString("BuyMngName")
            BuyerChiefAccPost = .GetString("BuyChAccPost")
            BuyerChiefAccName = .GetString("BuyChAccName")
            BuyerPassport = .GetString("BuyPassportN")
            BuyerStateRegNum = .GetString("BuyStateRegNum")
            MaxRowId = .GetInteger("MaxRowId")
            ' Convert mode only: bodies in this layout hold data that FillBody never writes.
            If BOS.ConvertMode Then
                ' MTInvoiceDoc keeps the stored VAT type as is. Other types map the stored "5" to
                ' "1" and every other value to "2". For example, a retail body with "5" becomes
                ' "1", and one with "3" becomes "2".
                If DocType = DocumentType.MTInvoiceDoc Then
                    VATType = .GetString("VATType")
                Else
                    If .GetString("VATType") = "5" Then
                        VATType = "1"
                    Else
                        VATType = "2"
                    End If
                End If
                BuyerCode = .GetString("BuyerCode")
                BuyerName = .GetString("BuyName")
                ' Compared after trimming, so padding alone does not overwrite PartnerName.
                If BuyerName.Trim() <> PartnerName.Trim Then
                    PartnerName = BuyerName
                End If
                ' Resolves PartnerID from BuyerCode. In convert mode that method skips the name
                ' and SpecField packing.
                GettingIdentifiersFromCodes()
                ' Each row is created with this document as its owner, so row validators can reach
                ' the document's DocType and BOS.
                MTList = .GetList("MTLIST",
                                  Function()
                                      Return New MTInvoiceSpecificationRow(Me)
                                  End Function)
                ' Short counter that becomes both RowID and RowNum, starting at 0 in list order.
                ' It also drives MaxRowId below.
                Dim row As Short = 0
                For Each infRow As MTInvoiceSpecificationRow In MTList
                    ' Translates old item type codes into current ones. Any value other than old
                    ' Materials or FixedAssets becomes Services.
                    If infRow.ItemType = CStr(CShort(InvoiceRowTypeForOldVersion.Materials)) Then
                        infRow.ItemType = CStr(CShort(InvoiceRowType.Materials))
                    ElseIf infRow.ItemType = CStr(CShort(InvoiceRowTypeForOldVersion.FixedAssets)) Then
                        infRow.ItemType = CStr(CShort(InvoiceRowType.FixedAssets))
                    Else
                        infRow.ItemType = CStr(CShort(InvoiceRowType.Services))
                    End If
                    If DocType = DocumentType.MTInvoiceDoc Then
                        ' For MTInvoiceDoc with VAT type "2" and a VAT row, VAT of type "1" (2
                        ' decimals) is added to InitPrice. Price becomes Summa1 / Quantity when it
                        ' differed from InitPrice; otherwise it follows the new InitPrice. Summa
                        ' and Summa1 are then swapped.
                        If VATType = "2" AndAlso infRow.VAT Then
                            Dim tmpSum As Decimal
                            If infRow.Price <> infRow.InitPrice Then
                                infRow.InitPrice += BOS.CS.CalcVATAmountByType(infRow.InitPrice, "1", 2)
                                infRow.Price = (infRow.Summa1 / infRow.Quantity).RoundAs(2)
                            Else
                                infRow.InitPrice += BOS.CS.CalcVATAmountByType(infRow.InitPrice, "1", 2)
                                infRow.Price = infRow.InitPrice
                            End If
                            ' Swaps the two sums. For example, Summa 120 and Summa1 100 become
                            ' Summa 100 and Summa1 120.
                            tmpSum = infRow.Summa
                            infRow.Summa = infRow.Summa1
                            infRow.Summa1 = tmpSum
                        Else
                            ' Without that VAT case the net sum equals the gross sum.
                            infRow.Summa1 = infRow.Summa
                        End If
                    Else
                        ' Types other than MTInvoiceDoc take the final price as the initial price,
                        ' so no discount gap remains.
                        infRow.InitPrice = infRow.Price
                    End If
                    ' Both sums are rounded to 2 places after the adjustments above, whatever path
                    ' was taken.
                    infRow.Summa = infRow.Summa.RoundAs(2)
                    infRow.Summa1 = infRow.Summa1.RoundAs(2)
                    infRow.RowID = row
                    infRow.RowNum = row
                    row += 1S
                    ' True only on the last row, so MaxRowId ends equal to the row count. For
                    ' example, 3 rows get IDs 0, 1, 2 and MaxRowId 3. An empty list keeps the
                    ' value read from the body.
                    If row = MTList.Count Then
                        MaxRowId = row
                    End If
                Next
            End If
        End With
    End Sub

    ''' <summary>
    ''' Builds an unsaved copy: the new instance is constructed with Guid.Empty, so nothing is
    ''' loaded, and CopyDoc then fills it from this document.
    ''' </summary>
    Friend Overrides Function Clone() As Document
        Dim doc As New MTInvoiceRetail(BOS)
        CopyDoc(doc)
        doc.Cash = Me.Cash
        Return doc
    End Function

    ''' <summary>
    ''' Copies header fields, rows, extension and, when allowed, manual entries into clonedDoc.
    ''' SummPlCard is reset to 0 rather than copied. Party selections are reloaded from the database
    ''' under this document's ISN, not from the in-memory list. Processed documents use the stored
    ''' expense list and drafts use the draft list. Deleted documents restore nothing, so the clone
    ''' keeps its empty list.
    ''' </summary>
    Protected Sub CopyDoc(clonedDoc As MTInvoiceRetail)
        With clonedDoc
            .DocDate = DocDate
            .Contract = Contract
            .ContractDate = ContractDate
            .Cash = Cash
            .PrePaymentSyntAcc = PrePaymentSyntAcc
            .VATSyntAcc = VATSyntAcc
            .AnalyticGroup1 = AnalyticGroup1
            .AnalyticGroup2 = AnalyticGroup2
            .BankAcquiringAccount = BankAcquiringAccount
            .VATType = VATType
            .SummVAT = SummVAT
            .SummPlCard = 0
            .Storage = Storage
            .Discount = Discount
            .SupplierSettlAcc = SupplierSettlAcc
            .SupplierMngPost = SupplierMngPost
            .SupplierMngName = SupplierMngName
            .SupplierChiefAccPost = SupplierChiefAccPost
            .SupplierChiefAccName = SupplierChiefAccName
            .BuyerCode = BuyerCode
            .BuyerSyntAcc = BuyerSyntAcc
            .BuyerName = BuyerName
            .BuyerLegalAddress = BuyerLegalAddress
            .BuyerBusinessAddress = BuyerBusinessAddress
            .BuyerSettlAcc = BuyerSettlAcc
            .BuyerTaxCode = BuyerTaxCode
            .BuyerMngPost = BuyerMngPost
            .BuyerMngName = BuyerMngName
            .BuyerChiefAccPost = BuyerChiefAccPost
            .BuyerChiefAccName = BuyerChiefAccName
            .BuyerPassport = BuyerPassport
            .BuyerStateRegNum = BuyerStateRegNum
            .Summ = Summ
            .Comment = Comment
            .MaxRowId = MaxRowId
            If Not IsDraftOrDeleted Then
                .MTExpDocSelectedPartiesList = BOS.CS.RestoreMTExpDocSpecList(ISN)
            ElseIf Not IsDeleted Then
                .MTExpDocSelectedPartiesList = BOS.CS.RestoreMTExpDraftList(ISN)
            End If

            ' Each row is cloned with the new document as owner. For rows on automatic party
            ' selection, their party rows are removed from the copied list, so only manually
            ' chosen parties carry over to the clone.
            For Each curr As MTInvoiceSpecificationRow In MTList
                Dim newLine As New MTInvoiceSpecificationRow(clonedDoc)
                curr.Clone(newLine)
                If newLine.PartyMethod = QuataVik.Core.Resources.AutoSelection Then
                    Dim MTExpDocSelectedPartyListFindRowID As New MTRowFindPredicate(newLine.RowID)
                    .MTExpDocSelectedPartiesList.RemoveAll(AddressOf MTExpDocSelectedPartyListFindRowID.FindGridRowInList)
                End If
                .MTList.Add(newLine)
            Next

            ' The extension is cloned rather than shared, so edits on the copy do not reach this
            ' document.
            If HasExtension Then
                .Extension = Extension.Clone()
            End If

            'Entries
            If BOS.Params.CopyDocumentEntries AndAlso EntryState = EntryStates.ManualEdited AndAlso GetStoredEntriesList.Count > 0 Then
                ' Entries are copied only when the CopyDocumentEntries parameter allows it, they
                ' were edited by hand, and at least one is stored. Each entry is cloned onto
                ' clonedDoc.
                For Each entry As EntriesEngine.EntriesRow In GetStoredEntriesList()
                    .AddNewEntry(entry.Clone(clonedDoc))
                Next
            End If
        End With
    End Sub

    ''' <summary>
    ''' Derives BuyerCode from PartnerID. Outside convert mode it also copies PartnerName into
    ''' BuyerName and, for retail and customer-return types, splits SpecField. The first 13
    ''' characters hold the check number and the next 8 the cash desk, each with trailing spaces
    ''' trimmed. For example, "A123" padded to 13 followed by "K01" padded to 8 gives ECRCheckNum
    ''' "A123" and Cash "K01". A shorter SpecField gives shorter or empty values, because Left and
    ''' Mid stop at the end of the string.
    ''' </summary>
    Protected Overrides Sub GettingCodesFromIdentifiers()
        BuyerCode = modDocs.GetPartnerCodeFromPartnerID(BOS, PartnerID, Nothing)
        Dim index As Integer = 0
        If Not BOS.ConvertMode Then
            BuyerName = PartnerName
            If DocType = DocumentType.MTInvoiceRetailDoc OrElse DocType = DocumentType.MTReturnFromCustomerDoc Then
                ECRCheckNum = Left(SpecField, 13).TrimEnd
                index += 13 ' ECR check number length
                Cash = Mid(SpecField, index + 1, 8).TrimEnd
                If DocType = DocumentType.MTInvoiceRetailDoc Then
                    index = index + 8 'Cash length
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reverses GettingCodesFromIdentifiers. The widths 13 and 8 used to build SpecField must match
    ''' the positions that method reads; otherwise the check number and cash desk would come back
    ''' cut or shifted.
    ''' </summary>
    Protected Overrides Sub GettingIdentifiersFromCodes()
        PartnerID = modDocs.GetPartnerIDFromPartnerCode(BOS, BuyerCode, Nothing)
        If Not BOS.ConvertMode Then
            PartnerName = BuyerName
            If DocType = DocumentType.MTInvoiceRetailDoc OrElse DocType = DocumentType.MTReturnFromCustomerDoc Then
                SpecField = ECRCheckNum.LeftAlign(13) & Cash.LeftAlign(8)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The base load runs first so that the state flags and header exist before InnerLoad reads
    ''' them.
    ''' </summary>
    Public Overrides Sub Load(mISN As Guid)
        MyBase.Load(mISN)
        InnerLoad(mISN)
    End Sub

    ''' <summary>
    ''' Restores party selections (outside convert mode) and then loads rows with their catalogue
    ''' codes and captions. The row query runs only when MTList is still empty, so rows already
    ''' placed in the list are kept. For drafts, the party data of chosen material parties is
    ''' refreshed afterwards.
    ''' </summary>
    Protected Overridable Sub InnerLoad(mISN As Guid)
        If Not BOS.ConvertMode Then
            ' Processed documents keep their party choices in the stored expense list and drafts
            ' in the draft list. Deleted documents restore none.
            If Not IsDraftOrDeleted Then
                MTExpDocSelectedPartiesList = BOS.CS.RestoreMTExpDocSpecList(mISN)
            ElseIf Not IsDeleted Then
                MTExpDocSelectedPartiesList = BOS.CS.RestoreMTExpDraftList(mISN)
            End If
        End If

        If MTList.Count = 0 Then
            Using comm As New SqlClient.SqlCommand()
                comm.Connection = BOS.Connection()
                ' The MT and SERV expressions join materials and services to their units to get
                ' the fraction flag. Each row is left-joined to materials, services and inventory
                ' numbers on the same fITEMID. Because one ID can exist in several catalogues, the
                ' CASE columns take the code and captions only from the table matching fITEMTYPE.
                ' Rows come back in fROWNUM order, which becomes MTList order.
                comm.CommandText = " WITH         MT (fMTID, fMTCODE, fFRACTION, fCAPTION, fFULLCAPTION, MTEXPMETHOD) " _
                                & " AS (SELECT fMTID, fMTCODE, fFRACTION, MATERIALS.fCAPTION " _
                                & "            , MATERIALS.fFULLCAPTION, MATERIALS.fEXPMETHOD " _
                                & "      FROM MATERIALS " _
                                & "        INNER JOIN QNTUNIT " _
                                & "                ON (fCODE = fUNIT) " _
                                & "    ) " _
                                & "  ,       SERV (fSERVID, fSERVCODE, fFRACTION, fCAPTION, fFULLCAPTION) " _
                                & " AS (SELECT fSERVID, fSERVCODE, fFRACTION, SERVICES.fCAPTION, SERVICES.fFULLCAPTION " _
                                & "      FROM SERVICES " _
                                & "        INNER JOIN QNTUNIT " _
                                & "                ON (fCODE = fUNIT) " _
                                & "    ) " _
                                & " SELECT   LIST.fITEMTYPE, LIST.fITEMID, LIST.fITEMNAME " _
                                & " , LIST.fUNITBRIEF, LIST.fQUANTITY, LIST.fSUMMA " _
                                & " , LIST.fSUMMA1, LIST.fSTORAGE, LIST.fVAT " _
                                & " , LIST.fENVFEEPERCENT, LIST.fENVFEESUMMA " _
                                & " , LIST.fINITPRICE, LIST.fPRICE, LIST.fDISCOUNT " _
                                & " , LIST.fACCEXPENSE, LIST.fACCINCOME " _
                                & " , LIST.fEXPMETHOD " _
                                & " , LIST.fROWID, LIST.fROWNUM, LIST.fPARTYMETHOD" _
                                & ", IsNull(MT.MTEXPMETHOD, '') AS MTEXPMETHOD " _
                                & ", IsNull(  MT.fFRACTION, 0) AS fMTUNITFRACTION " _
                                & ", IsNull(SERV.fFRACTION, 0) AS fSERVUNITFRACTION " _
                                & ", fMTCODE     = (CASE WHEN fITEMTYPE = @MaterialType " _
                                & "                      THEN IsNull(MT.fMTCODE, '') ELSE ''  " _
                                & "                 END) " _
                                & ", fSERVCODE   = (CASE WHEN fITEMTYPE = @ServiceType " _
                                & "                      THEN IsNull(SERV.fSERVCODE, '') ELSE '' " _
                                & "                 END) " _
                                & ", fINVNUMCODE = (CASE WHEN fITEMTYPE = @InvNumType " _
                                & "                      THEN IsNull(INVNUM.fINVNUMCODE, '') ELSE ''  " _
                                & "                 END) " _
                                & ", fMTCAPTION   = (CASE WHEN fITEMTYPE = @MaterialType  " _
                                & "                       THEN IsNull(MT.fCAPTION, '') ELSE ''  " _
                                & "                  END) " _
                                & ", fMTFULLCAPTION   = (CASE WHEN fITEMTYPE = @MaterialType  " _
                                & "                       THEN IsNull(MT.fFULLCAPTION, '') ELSE ''  " _
                                & "                  END) " _
                                & ", fSERVCAPTION = (CASE WHEN fITEMTYPE = @ServiceType  " _
                                & "                       THEN IsNull(SERV.fCAPTION, '') ELSE ''  " _
                                & "                  END) " _
                                & ", fSERVFULLCAPTION = (CASE WHEN fITEMTYPE = @ServiceType  " _
                                & "                       THEN IsNull(SERV.fFULLCAPTION, '') ELSE ''  " _
                                & "                  END) " _
                                & ", fINVNCAPTION = (CASE WHEN fITEMTYPE = @InvNumType " _
                                & "                      THEN IsNull(INVNUM.fCAPTION, '') ELSE ''  " _
                                & "                 END) " _
                                & ", fINVNFULLCAPTION = (CASE WHEN fITEMTYPE = @InvNumType " _
                                & "                      THEN IsNull(INVNUM.fFULLCAPTION, '') ELSE ''  " _
                                & "                 END)  " _
                                & " FROM MTINVOICELIST AS LIST " _
                                & "   LEFT OUTER JOIN MT " _
                                & "                ON (LIST.fITEMID = MT.fMTID) " _
                                & "   LEFT OUTER JOIN SERV " _
                                & "                ON (LIST.fITEMID = SERV.fSERVID) " _
                                & "   LEFT OUTER JOIN FAINVNUM AS INVNUM " _
                                & "                ON (LIST.fITEMID = INVNUM.fINVNUMID) " _
                                & " WHERE fISN = @ISN " _
                                & " ORDER BY fROWNUM "

                comm.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = mISN
                ' The type codes are passed as one-character strings so they compare directly with
                ' fITEMTYPE in the CASE expressions.
                comm.Parameters.Add("@MaterialType", SqlDbType.Char, 1).Value = CStr(CShort(InvoiceRowType.Materials))
                comm.Parameters.Add("@ServiceType", SqlDbType.Char, 1).Value = CStr(CShort(InvoiceRowType.Services))
                comm.Parameters.Add("@InvNumType", SqlDbType.Char, 1).Value = CStr(CShort(InvoiceRowType.FixedAssets))

                Using reader As SqlClient.SqlDataReader = comm.ExecuteReader()
                    With reader
                        ' Column positions are looked up once, before the loop, instead of by name
                        ' on every row.
                        Dim itemTypePos As Integer = .GetOrdinal("fITEMTYPE")
                        Dim itemIDPos As Integer = .GetOrdinal("fITEMID")
                        Dim itemNamePos As Integer = .GetOrdinal("fITEMNAME")
                        Dim unitBriefPos As Integer = .GetOrdinal("fUNITBRIEF")
                        Dim rowNumPos As Integer = .GetOrdinal("fROWNUM")
                        Dim warhousePos As Integer = .GetOrdinal("fSTORAGE")
                        Dim quantityPos As Integer = .GetOrdinal("fQUANTITY")
                        Dim initPricePos As Integer = .GetOrdinal("fINITPRICE")
                        Dim discountPos As Integer = .GetOrdinal("fDISCOUNT")
                        Dim pricePos As Integer = .GetOrdinal("fPRICE")
                        Dim summaPos As Integer = .GetOrdinal("fSUMMA")
                        Dim summa1Pos As Integer = .GetOrdinal("fSUMMA1")
                        Dim vatPos As Integer = .GetOrdinal("fVAT")
                        Dim expMethodPos As Integer = .GetOrdinal("fEXPMETHOD")
                        Dim MTExpMethodPos As Integer = .GetOrdinal("MTEXPMETHOD")
                        Dim accIncomePos As Integer = .GetOrdinal("fACCINCOME")
                        Dim accExpensePos As Integer = .GetOrdinal("fACCEXPENSE")
                        Dim rowIDPos As Integer = .GetOrdinal("fROWID")
                        Dim partyMethodPos As Integer = .GetOrdinal("fPARTYMETHOD")

                        Dim mtCodePos As Integer = .GetOrdinal("fMTCODE")
                        Dim mtCaptionPos As Integer = .GetOrdinal("fMTCAPTION")
                        Dim mtFullCaptionPos As Integer = .GetOrdinal("fMTFULLCAPTION")
                        Dim mtFractionPos As Integer = .GetOrdinal("fMTUNITFRACTION")

                        Dim serviceCodePos As Integer = .GetOrdinal("fSERVCODE")
                        Dim serviceCaptionPos As Integer = .GetOrdinal("fSERVCAPTION")
                        Dim serviceFullCaptionPos As Integer = .GetOrdinal("fSERVFULLCAPTION")
                        Dim serviceFractionPos As Integer = .GetOrdinal("fSERVUNITFRACTION")

                        Dim invNumCodePos As Integer = .GetOrdinal("fINVNUMCODE")
                        Dim invNumCaptionPos As Integer = .GetOrdinal("fINVNCAPTION")
                        Dim invNumFullCaptionPos As Integer = .GetOrdinal("fINVNFULLCAPTION")

                        While .Read()
                            Dim line As New MTInvoiceSpecificationRow(Me)
                            ' InvoiceForPayDoc rows are marked as not needing a storage.
                            If DocType = DocumentType.InvoiceForPayDoc Then line.IsStorageRequired = False
                            line.ItemType = .GetString(itemTypePos)
                            line.ItemID = .GetInt32(itemIDPos)
                            line.ItemName = .GetString(itemNamePos)
                            line.UnitBrief = .GetString(unitBriefPos)
                            line.Storage = .GetString(warhousePos)
                            line.Quantity = .GetDecimal(quantityPos)
                            line.InitPrice = .GetDecimal(initPricePos)
                            line.Discount = .GetDecimal(discountPos)
                            line.Price = .GetDecimal(pricePos)
                            line.Summa = .GetDecimal(summaPos)
                            line.Summa1 = .GetDecimal(summa1Pos)
                            line.VAT = .GetBoolean(vatPos)
                            line.ExpenseMethod = .GetString(expMethodPos)
                            line.IncomeSyntAcc = .GetString(accIncomePos)
                            line.ExpenseSyntAcc = .GetString(accExpensePos)
                            line.RowID = .GetInt32(rowIDPos)
                            line.RowNum = .GetInt16(rowNumPos)
                            ' Material rows take their code, captions and unit fraction from the
                            ' material columns. The stored bit maps to PartySelected when true and
                            ' to AutoSelection when false; SaveDocument writes the bit back as the
                            ' inverse of this mapping.
                            If line.ItemType = CStr(CShort(InvoiceRowType.Materials)) Then
                                line.MTCode = .GetString(mtCodePos)
                                line.ItemCode = line.MTCode
                                line.MTID = line.ItemID
                                line.PartyMethod = If(.GetBoolean(partyMethodPos), QuataVik.Core.Resources.PartySelected, QuataVik.Core.Resources.AutoSelection)
                                ' A deleted document forces automatic selection, matching the fact
                                ' that no party list is restored for it.
                                If IsDeleted Then
                                    line.PartyMethod = QuataVik.Core.Resources.AutoSelection
                                End If
                                line.ShortName = .GetString(mtCaptionPos)
                                line.FullName = .GetString(mtFullCaptionPos)
                                line.UnitFraction = .GetBoolean(mtFractionPos)
                                ' Drafts and deleted documents take the expense method from the
                                ' material card (MTEXPMETHOD, empty when unmatched) rather than
                                ' the value stored on the row.
                                If IsDraftOrDeleted Then
                                    line.ExpenseMethod = .GetString(MTExpMethodPos)
                                End If
                            ElseIf line.ItemType.Trim = CStr(CShort(InvoiceRowType.Services)) Then
                                line.ServCode = .GetString(serviceCodePos)
                                line.ItemCode = line.ServCode
                                line.ServID = line.ItemID
                                line.UnitFraction = .GetBoolean(serviceFractionPos)
                                line.ShortName = .GetString(serviceCaptionPos)
                                line.FullName = .GetString(serviceFullCaptionPos)
                                line.PartyMethod = String.Empty
                            Else
                                line.InvNumCode = .GetString(invNumCodePos)
                                line.ItemCode = line.InvNumCode
                                line.InvNumID = line.ItemID
                                line.UnitFraction = False
                                line.ShortName = .GetString(invNumCaptionPos)
                                line.FullName = .GetString(invNumFullCaptionPos)
                                line.PartyMethod = String.Empty
                            End If
                            MTList.Add(line)
                        End While
                    End With
                End Using
            End Using
            ' For drafts, every party row chosen for a material row with PartySelected is
            ' refreshed against that row's storage. Rows on automatic selection are skipped.
            If IsDraft Then
                For Each itm As MTInvoiceSpecificationRow In MTList
                    If itm.ItemType = CStr(CShort(InvoiceRowType.Materials)) AndAlso itm.PartyMethod = QuataVik.Core.Resources.PartySelected Then
                        Dim MTExpDocSelectedPartyListFindRowID As New MTRowFindPredicate(itm.RowID)
                        Dim MTExpenseRows = MTExpDocSelectedPartiesList.FindAll(AddressOf MTExpDocSelectedPartyListFindRowID.FindGridRowInList)
                        For Each partyRow In MTExpenseRows
                            BOS.CS.RefreshPartyData(partyRow, itm.Storage)
                        Next
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Order matters here: validation fills item IDs, unit flags and DocOrderNum; entries are
    ''' regenerated from those values; and only then are rows and the document saved.
    ''' </summary>
    Public Overrides Sub Store(sr As StoreRequest)
        RemoveIllegalChars()
        ValidateDocument(sr)

        ' Stock handling is initialised for every type except InvoiceForPayDoc.
        If DocType <> DocumentType.InvoiceForPayDoc Then
            MTEngine.Initialize()
        End If
        ' Entries are regenerated only on request and when the regeneration check passes. An
        ' imported store that regenerates no entries otherwise starts with an empty entry list.
        If sr.RegenerateEntries AndAlso ValidateOnRegenerateSystemEntries(sr) Then
            ' Entries are built before the entry list is reset, and each one is then added to the
            ' new list.
            Dim newEntries As List(Of EntriesEngine.EntriesRow) = GenerateSystemEntries()
            SetNewEntryList()
            For Each ent As EntriesEngine.EntriesRow In newEntries
                AddNewEntry(ent)
            Next
        ElseIf sr.IsImported AndAlso (sr.StoreMode = StoreMode.WithRegenerateSystemEntriesOrDeleteEntries) Then
            SetNewEntryList()
        End If
        ' When ProcessStoreMode handles the request, nothing else is written. Otherwise, a stored
        ' document whose load-time state was new, draft or deleted has its rows deleted first,
        ' because SaveDocument re-inserts every row in that state.
        If Not ProcessStoreMode(sr) Then
            If StoredInDb AndAlso StateNewOrDraftOrDeleted Then
                DeleteDocumentList()
            End If
            SaveDocument(sr)
            MyBase.Store(sr)
        End If
    End Sub

    ''' <summary>
    ''' Throws ASException on the first failure, naming the property at fault. Outside convert mode
    ''' it checks the working period, row presence, the header accounts, the storage and the card
    ''' amount. For new, draft or deleted documents it also resolves each row's item ID from its
    ''' code, fills unit and name data, and then runs the registered row validators. Finally it
    ''' assigns DocOrderNum when the document is new or its date changed.
    ''' </summary>
    Protected Overridable Sub ValidateDocument(sr As StoreRequest)
        BOS.Cache.Accounts.ReloadIfNecessary()
        Dim tmpAcc As AccountsCacheRow

        If Not BOS.ConvertMode Then
            BOS.CS.CheckWorkingPeriod(DocDate, True, "Date")
            ' Only a processed store needs rows. Turning a stored document into a draft is refused
            ' when a saved customer return is based on it.
            If Not sr.MakeDraft Then
                If MTList.Count = 0 Then
                    Throw New QuataVik.Core.ASException(String.Format(QuataVik.Core.Resources.NamedListIsEpmty, QuataVik.Core.Resources.ItemList), "MTList")
                End If
            ElseIf StoredInDb Then
                If ExistsProcessedMTReturnBySaleBaseISN() Then _
                    Throw New QuataVik.Core.ASException(Accountant.BusinessObjects.Resources.Resources.ExistsProcessedMTReturnBySaleBaseISN)
            End If

            '         ----- Validation ----
            If Not String.IsNullOrWhiteSpace(BuyerSyntAcc) Then
                ' The buyer account must exist, be a leaf, and list the document currency in
                ' CurrString (checked with a substring test). An account with the Ident flag also
                ' needs a buyer code.
                tmpAcc = BOS.Cache.Accounts.GetAccountByCode(BuyerSyntAcc, False)
                If tmpAcc Is Nothing Then Throw New QuataVik.Core.ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.AccNotExist, BuyerSyntAcc.Trim), "BuyerSyntAcc")
                If Not tmpAcc.Leaf Then Throw New QuataVik.Core.ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.ErrEntEnAccIsAccumulate, BuyerSyntAcc.Trim), "BuyerSyntAcc")
                If Not tmpAcc.CurrString.Contains(CurrCode) Then Throw New QuataVik.Core.ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.ErrEntEnAccHavntCurCode, BuyerSyntAcc.Trim, CurrCode), "BuyerSyntAcc")
                If tmpAcc.Ident AndAlso String.IsNullOrWhiteSpace(BuyerCode) Then Throw New QuataVik.Core.ASException(String.Format(QuataVik.Core.Resources.FieldIsEmpty, QuataVik.Core.Resources.Buyer), "Buyer")
            End If

            If Not String.IsNullOrWhiteSpace(Storage) Then
                ' The second argument of GetStorageByCode is True here, while account lookups pass
                ' False.
                If BOS.Cache.Storages.GetStorageByCode(Storage, True) Is Nothing Then Throw New QuataVik.Core.ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.StorageNotExist, Storage.Trim), "Storage")
            End If

            If Not String.IsNullOrWhiteSpace(VATSyntAcc) Then
                tmpAcc = BOS.Cache.Accounts.GetAccountByCode(VATSyntAcc, False)
                If tmpAcc Is Nothing Then Throw New QuataVik.Core.ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.AccNotExist, VATSyntAcc.Trim), "VATSyntAcc")
                If Not tmpAcc.Leaf Then Throw New QuataVik.Core.ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.ErrEntEnAccIsAccumulate, VATSyntAcc.Trim), "VATSyntAcc")
            End If

            ' A card amount equal to Summ is allowed (fully paid by card); only a larger one
            ' fails. For example, Summ 100 with SummPlCard 100 passes, and 100.01 fails.
            If SummPlCard > Summ Then
                Throw New QuataVik.Core.ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.ValidPlCardSumm, SummPlCard), "SummPlCard")
            End If
        End If

        ' Rows are resolved only for new, draft or deleted documents. Processed documents keep
        ' their rows as stored.
        If StateNewOrDraftOrDeleted Then
            BOS.Cache.Materials.ReloadIfNecessary()
            BOS.Cache.Services.ReloadIfNecessary()
            BOS.Cache.QntUnits.ReloadIfNecessary()

            ' These objects are reused for every row. In convert mode they receive newly created
            ' catalogue items, and mt, serv and invNumItem are checked after each lookup.
            Dim newMaterial As New Material(BOS)
            Dim newService As New Service(BOS)
            Dim invNumItem As InvNum = Nothing
            Dim mt As MaterialsCacheRow = Nothing
            Dim serv As ServicesCacheRow = Nothing

            For Each line As MTInvoiceSpecificationRow In MTList
                If Not BOS.ConvertMode Then
                    ' Row accounts are checked only outside convert mode and only when filled;
                    ' each must exist and be a leaf.
                    If Not String.IsNullOrWhiteSpace(line.ExpenseSyntAcc) Then
                        tmpAcc = BOS.Cache.Accounts.GetAccountByCode(line.ExpenseSyntAcc, False)
                        If tmpAcc Is Nothing Then Throw New QuataVik.Core.ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.AccNotExist, line.ExpenseSyntAcc.Trim), "MTList")
                        If Not tmpAcc.Leaf Then Throw New QuataVik.Core.ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.ErrEntEnAccIsAccumulate, line.ExpenseSyntAcc.Trim), "MTList")
                    End If
                    If Not String.IsNullOrWhiteSpace(line.IncomeSyntAcc) Then
                        tmpAcc = BOS.Cache.Accounts.GetAccountByCode(line.IncomeSyntAcc, False)
                        If tmpAcc Is Nothing Then Throw New QuataVik.Core.ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.AccNotExist, line.IncomeSyntAcc.Trim), "MTList")
                        If Not tmpAcc.Leaf Then Throw New QuataVik.Core.ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.ErrEntEnAccIsAccumulate, line.IncomeSyntAcc.Trim), "MTList")
                    End If
                End If
                If line.ItemType = CStr(CShort(InvoiceRowType.Materials)) Then
                    ' ItemID is always re-read from ItemCode, so changing a row's code changes the
                    ' item it points to.
                    line.ItemID = modDocs.GetMaterialIdFromCode(BOS, line.ItemCode, mt, False)
                    If mt IsNot Nothing Then
                        Dim qu As QntUnitsRow = BOS.Cache.QntUnits.GetQntUnitByCode(mt.Unit, False)
                        ' The unit's fraction flag controls whether ValidateQuantity accepts
                        ' non-whole quantities.
                        If qu IsNot Nothing Then line.UnitFraction = qu.Fraction
                        'ИД143849
                        If String.IsNullOrWhiteSpace(line.ExpenseMethod) Then
                            line.ExpenseMethod = mt.ExpenseMethod
                        End If
                        ' Imported rows get a missing name or unit from the material card. Rows
                        ' entered by hand keep what was typed.
                        If sr.IsImported Then
                            If String.IsNullOrWhiteSpace(line.ItemName) Then
                                line.ItemName = mt.Caption
                            End If
                            If String.IsNullOrWhiteSpace(line.UnitBrief) Then
                                line.UnitBrief = mt.UnitBrief
                            End If
                        End If
                    ElseIf BOS.ConvertMode AndAlso line.ItemID = -1 Then
                        line.ItemID = modDocs.GetNewMaterialDocument(BOS, line.ItemCode, line.ItemName, line.ExpenseMethod, newMaterial)
                        line.UnitFraction = newMaterial.UnitFraction
                        'ИД143849
                        If String.IsNullOrWhiteSpace(line.ExpenseMethod) Then
                            line.ExpenseMethod = newMaterial.ExpenseMethod
                        End If
                        BOS.Cache.Materials.ReloadIfNecessary()
                    End If
                    ' MTID follows ItemID so that material-specific code sees the resolved ID.
                    line.MTID = line.ItemID
                    'ИД55317
                ElseIf line.ItemType = CStr(CShort(InvoiceRowType.Services)) Then
                    ' Convert mode resolves the service by code and creates it when it is missing
                    ' (-1). The unit fraction is then taken from newService.
                    If BOS.ConvertMode Then
                        line.ItemID = modDocs.GetServiceIDFromServiceCodeOnlyForConvert(BOS, line.ItemCode, "")
                        If line.ItemID = -1 Then
                            line.ItemID = modDocs.GetNewServiceDocument(BOS, line.ItemCode, line.ItemName, line.UnitBrief, newService)
                        End If
                        line.UnitFraction = newService.UnitFraction
                    Else
                        line.ItemID = modDocs.GetServiceIdFromCode(BOS, line.ItemCode, serv, False)
                        If serv IsNot Nothing Then
                            Dim qu As QntUnitsRow = BOS.Cache.QntUnits.GetQntUnitByCode(serv.Unit, False)
                            If qu IsNot Nothing Then line.UnitFraction = qu.Fraction
                        End If
                        ' Imported service rows take the full caption when it is not blank,
                        ' otherwise the short caption.
                        If sr.IsImported AndAlso serv IsNot Nothing Then
                            If String.IsNullOrWhiteSpace(line.ItemName) Then
                                line.ItemName = If(String.IsNullOrWhiteSpace(serv.FullCaption), serv.Caption, serv.FullCaption)
                            End If
                            If String.IsNullOrWhiteSpace(line.UnitBrief) Then
                                line.UnitBrief = serv.UnitBrief
                            End If
                        End If
                    End If
                    line.ServID = line.ItemID
                ElseIf line.ItemType = CStr(CShort(InvoiceRowType.FixedAssets)) Then
                    line.ItemID = modDocs.GetInvNumIDFromInvNumCode(BOS, line.ItemCode, invNumItem)
                    line.InvNumID = line.ItemID
                    ' In convert mode a missing inventory number is created. InvNumID has already
                    ' been copied from the earlier lookup result.
                    If BOS.ConvertMode AndAlso line.ItemID = -1 Then
                        line.ItemID = modDocs.GetNewInvNumDocument(BOS, line.ItemCode, line.ItemName, invNumItem)
                    End If
                    'ИД55317
                    If sr.IsImported Then
                        If String.IsNullOrWhiteSpace(line.ItemName) AndAlso invNumItem IsNot Nothing Then
                            line.ItemName = If(String.IsNullOrWhiteSpace(invNumItem.FullCaption), invNumItem.Caption, invNumItem.FullCaption)
                        End If
                        ' When the unit is blank, an imported fixed-asset row takes the first unit
                        ' in the units list, or an empty string if the list is empty.
                        If String.IsNullOrWhiteSpace(line.UnitBrief) Then
                            Dim goga = BOS.Cache.QntUnits.GetList(False)
                            line.UnitBrief = If(goga.Count > 0, goga(0).Brief, String.Empty)
                        End If
                    End If
                    ' Fixed assets never use fractional units, but ValidateQuantity and OnValidate
                    ' exempt them from the whole-number check anyway.
                    line.UnitFraction = False
                Else
                    ' Any type code outside the three known kinds stops the store.
                    Throw New QuataVik.Core.ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.TypeDoesNotExist, line.ItemType))
                End If
            Next
            BOS.Cache.Storages.ReloadIfNecessary()
            ' Runs the per-property validators registered in the row class's shared constructor
            ' over every row.
            DocumentGridRow.ValidateList(Of MTInvoiceSpecificationRow)(MTList, Nothing, False)
        End If
        If Not BOS.ConvertMode Then
            If Not StoredInDb OrElse DocDate <> OldDocDate Then
                ' The order number is recomputed only for new documents or when the date changed.
                DocOrderNum = GetDocOrderNum()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the document's stock movements and rows. Draft stores save chosen parties into the
    ''' draft list. Moving a draft or deleted document to processed, or processing a new one, posts
    ''' every row through MTEngine. Already processed documents only update movement rows. Finally,
    ''' rows are rewritten when the load-time state was new, draft or deleted.
    ''' </summary>
    Protected Overridable Sub SaveDocument(sr As StoreRequest)
        Dim PartiesList As New List(Of MTEngine.PartyRow)

        ' Drafting a processed stored document undoes its stock transactions. Re-saving a draft
        ' clears its old draft party list, and processing a draft clears it too, so stale
        ' selections never remain.
        If sr.MakeDraft Then
            If Not IsDraftOrDeleted Then
                If StoredInDb Then MTEngine.DeleteTrans(True)
            ElseIf Not IsDeleted Then
                modDocs.DeleteMTExpDraftList(BOS, ISN)
            End If
        ElseIf IsDraft Then
            modDocs.DeleteMTExpDraftList(BOS, ISN)
        End If

        Dim currentSumm As Decimal
        Dim VATSumm As Decimal = 0
        Dim VATRowNumber As Integer = 0
        Dim TotalSummaVARR As Decimal = 0
        Dim TotalSummaVAT As Decimal = 0
        ' Each party row chosen for a PartySelected line and matched by the
        ' FindGridRowGtZeroQtyInList predicate is saved into the draft list under this document's
        ' ISN.
        If sr.MakeDraft Then
            For Each line As MTInvoiceSpecificationRow In MTList
                If line.PartyMethod = QuataVik.Core.Resources.PartySelected Then
                    Dim MTExpDocSelectedPartyListFindRowID As New MTRowFindPredicate(line.RowID)
                    Dim partyRows = MTExpDocSelectedPartiesList.FindAll(AddressOf MTExpDocSelectedPartyListFindRowID.FindGridRowGtZeroQtyInList)
                    For Each partyRow In partyRows
                        Using comm As New SqlClient.SqlCommand
                            comm.Connection = BOS.Connection
                            comm.CommandType = CommandType.StoredProcedure
                            comm.CommandText = "asp_addMTExpDraftList"
                            With comm
                                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                                .Parameters.Add("@RowID", SqlDbType.Int).Value = partyRow.GridRow
                                .Parameters.Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = partyRow.Base
                                .Parameters.Add("@PartyRow", SqlDbType.Int).Value = partyRow.Row
                                .Parameters.Add("@Quantity", SqlDbType.Money).Value = partyRow.ExpQty
                                .Parameters.Add("@Summa", SqlDbType.Money).Value = partyRow.ExpSumma
                                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = partyRow.SyntAcc
                                .ExecuteNonQuery()
                            End With
                        End Using
                    Next
                End If
            Next
        End If

        ' A draft or deleted document being processed: every row is now posted through MTEngine,
        ' using the restored party choices.
        If Not sr.MakeDraft AndAlso IsDraftOrDeleted Then
            If MTList.Count <> 0 Then
                If Not BOS.ConvertMode Then
                    MTEngine.MTExpSelectedPartiesList = MTExpDocSelectedPartiesList
                    Dim PartyID As Integer = modDocs.GetPartnerIDFromPartnerCode(BOS, BuyerCode, Nothing)
                    ' For MTInvoiceDoc with VAT type "1" or "2", the index of the last VAT row
                    ' receives the rounding difference later. It stays 0 when no row has VAT.
                    If DocType = DocumentType.MTInvoiceDoc Then
                        If VATType = "1" OrElse VATType = "2" Then
                            For rowIndex As Integer = MTList.Count - 1 To 0 Step -1
                                If MTList(rowIndex).VAT Then
                                    VATRowNumber = rowIndex
                                    Exit For
                                End If
                            Next
                        End If
                    End If

                    For i As Integer = 0 To MTList.Count - 1
                        With MTList.Item(i)
                            'ИД56107
                            If (.VAT AndAlso (((DocType = DocumentType.MTInvoiceDoc) AndAlso (VATType = "2")) OrElse _
                                ((DocType = DocumentType.MTInvoiceRetailDoc) AndAlso (VATType = "1")))) Then
                                If DocType = DocumentType.MTInvoiceRetailDoc Then
                                    VATSumm = BOS.CS.CalcVATAmountByType(.Summa, "5", 2)
                                ElseIf DocType = DocumentType.MTInvoiceDoc Then
                                    VATSumm = BOS.CS.CalcVATAmountByType(.Summa, "2", 2)
                                End If
                                .Summa1 = .Summa - VATSumm
                            Else
                                'Если тип документа счет-фактура а тип НДС включаемый, то отнимаем его.
                                If .VAT AndAlso (DocType = DocumentType.MTInvoiceDoc) AndAlso (VATType = "1") Then
                                    ' An MTInvoiceDoc with type "1" still computes VAT for posting
                                    ' but keeps Summa1 equal to Summa. All other rows post zero
                                    ' VAT.
                                    VATSumm = BOS.CS.CalcVATAmountByType(.Summa, VATType, 2)
                                Else
                                    VATSumm = 0
                                End If
                                .Summa1 = .Summa
                            End If

                            ' Both the net sum and the VAT are converted to the national currency
                            ' and rounded to 2 places when the document uses another currency.
                            If CurrCode = BOS.NCC() Then
                                currentSumm = .Summa1
                            Else
                                currentSumm = (.Summa1 * CurrExChngRate / CurrExChngBase).RoundAs(2)
                                VATSumm = (VATSumm * CurrExChngRate / CurrExChngBase).RoundAs(2)
                            End If

                            ' Running VAT is accumulated, and on the chosen row the gap to SummVAT
                            ' (also converted) is added. For example, three rows of 3.33 sum to
                            ' 9.99; with SummVAT 10.00 and chosen row 2, that row posts 3.34.
                            If DocType = DocumentType.MTInvoiceDoc Then
                                TotalSummaVAT += VATSumm
                                If i = VATRowNumber Then
                                    If CurrCode = BOS.NCC() Then
                                        VATSumm += (SummVAT - TotalSummaVAT)
                                    Else
                                        VATSumm += ((SummVAT * CurrExChngRate / CurrExChngBase).RoundAs(2) - TotalSummaVAT)
                                    End If
                                End If
                            End If

                            ' Material rows are expensed from their own storage. Operation letter
                            ' "R" is used for MTInvoiceDoc and "T" otherwise, and the flag tells
                            ' MTEngine to pick parties itself on automatic selection. PartiesList
                            ' and TotalSummaVARR are shared across all rows of this call.
                            If .ItemType = CStr(CShort(InvoiceRowType.Materials)) Then
                                ' Справочник материалов
                                MTEngine.CheckParamValues(.Storage, String.Empty)
                                MTEngine.Expense(.Storage, _
                                    .ItemID, _
                                    .ItemCode, _
                                    .ExpenseMethod, _
                                    .Quantity, _
                                    currentSumm, _
                                    VATSumm, _
                                    CurrCode, _
                                    .Summa1, _
                                    .RowID, _
                                    PartyID, _
                                    String.Empty, _
                                    If(DocType = DocumentType.MTInvoiceDoc, "R", "T"), _
                                    .PartyMethod = QuataVik.Core.Resources.AutoSelection, _
                                    PartiesList, _
                                    TotalSummaVARR)
                            Else
                                ' Services and fixed assets are posted as sales without storage or
                                ' party data.
                                MTEngine.SaleServiceOrInvNum(.ItemType, .ItemID, .RowID, .Quantity, _
                                    currentSumm, VATSumm, CurrCode, .Summa1)
                            End If

                        End With
                    Next
                End If
            End If
        ElseIf Not sr.MakeDraft AndAlso MTList.Count <> 0 Then
            If Not BOS.ConvertMode Then
                Dim PartyID As Integer = modDocs.GetPartnerIDFromPartnerCode(BOS, BuyerCode, Nothing)

                ' Only a document saved for the first time is posted row by row. An already
                ' processed document just has its movement rows updated with the buyer partner ID.
                If Not StoredInDb Then
                    MTEngine.MTExpSelectedPartiesList = MTExpDocSelectedPartiesList
                    If DocType = DocumentType.MTInvoiceDoc Then
                        If VATType = "1" OrElse VATType = "2" Then
                            For rowIndex As Integer = MTList.Count - 1 To 0 Step -1
                                If MTList(rowIndex).VAT Then
                                    VATRowNumber = rowIndex
                                    Exit For
                                End If
                            Next
                        End If
                    End If

                    For i As Integer = 0 To MTList.Count - 1
                        With MTList.Item(i)
                            If (.VAT AndAlso (((DocType = DocumentType.MTInvoiceDoc) AndAlso (VATType = "2")) OrElse _
                                 ((DocType = DocumentType.MTInvoiceRetailDoc) AndAlso (VATType = "1")))) Then
                                If DocType = DocumentType.MTInvoiceRetailDoc Then
                                    VATSumm = BOS.CS.CalcVATAmountByType(.Summa, "5", 2)
                                ElseIf DocType = DocumentType.MTInvoiceDoc Then
                                    VATSumm = BOS.CS.CalcVATAmountByType(.Summa, "2", 2)
                                End If
                                .Summa1 = .Summa - VATSumm
                            Else
                                'Если тип документа счет-фактура а тип НДС включаемый, то отнимаем его.
                                If .VAT AndAlso (DocType = DocumentType.MTInvoiceDoc) AndAlso (VATType = "1") Then
                                    VATSumm = BOS.CS.CalcVATAmountByType(.Summa, VATType, 2)
                                Else
                                    VATSumm = 0
                                End If
                                .Summa1 = .Summa
                            End If

                            If CurrCode = BOS.NCC() Then
                                currentSumm = .Summa1
                            Else
                                currentSumm = (.Summa1 * CurrExChngRate / CurrExChngBase).RoundAs(2)
                                VATSumm = (VATSumm * CurrExChngRate / CurrExChngBase).RoundAs(2)
                            End If
                            If DocType = DocumentType.MTInvoiceDoc Then
                                TotalSummaVAT += VATSumm
                                If i = VATRowNumber Then
                                    If CurrCode = BOS.NCC() Then
                                        VATSumm += (SummVAT - TotalSummaVAT)
                                    Else
                                        VATSumm += ((SummVAT * CurrExChngRate / CurrExChngBase).RoundAs(2) - TotalSummaVAT)
                                    End If
                                End If
                            End If
                            If .ItemType = CStr(CShort(InvoiceRowType.Materials)) Then
                                ' Справочник материалов
                                MTEngine.CheckParamValues(.Storage, String.Empty)
                                MTEngine.Expense(.Storage, _
                                    .ItemID, _
                                    .ItemCode, _
                                    .ExpenseMethod, _
                                    .Quantity, _
                                    currentSumm, _
                                    VATSumm, _
                                    CurrCode, _
                                    .Summa1, _
                                    .RowID, _
                                    PartyID, _
                                    String.Empty, _
                                    If(DocType = DocumentType.MTInvoiceDoc, "R", "T"), _
                                    .PartyMethod = QuataVik.Core.Resources.AutoSelection, _
                                    PartiesList, _
                                    TotalSummaVARR)
                            Else
                                MTEngine.SaleServiceOrInvNum(.ItemType, .ItemID, .RowID, .Quantity, _
                                    currentSumm, VATSumm, CurrCode, .Summa1)
                            End If
                        End With
                    Next
                Else
                    MTEngine.UpdateMTHIRows(PartyID, String.Empty)
                End If
            End If
        End If


        ' Rows are rewritten only when the load-time state was new, draft or deleted. Store
        ' deleted the old rows beforehand in that case.
        If StateNewOrDraftOrDeleted Then

            ' RowNum is written from list position, not from the row's own RowNum, so saved
            ' numbering always runs 0, 1, 2 in list order.
            Dim rowNum As Short = 0
            For Each line As MTInvoiceSpecificationRow In MTList
                Using comm As New SqlClient.SqlCommand()
                    With comm
                        .Connection = BOS.Connection
                        .CommandType = CommandType.StoredProcedure
                        ' Convert mode uses a separate procedure that also receives the currency
                        ' and the national-currency amount. The normal procedure receives the
                        ' environmental fee fields instead.
                        If BOS.ConvertMode Then
                            Dim SummaNcc As Decimal = 0
                            .CommandText = "asp_addMTInvoiceListForConvert"
                            If CurrCode = BOS.NCC() Then
                                SummaNcc = line.Summa1
                            Else
                                SummaNcc = (line.Summa1 * CurrExChngRate / CurrExChngBase).RoundAs(2)
                            End If
                            .Parameters.Add("@Cur", SqlDbType.NChar, 3).Value = CurrCode
                            .Parameters.Add("@SummaNcc", SqlDbType.Money).Value = SummaNcc
                        Else
                            .CommandText = "asp_addMTInvoiceList"
                            .Parameters.Add("@EnvFeePercent", SqlDbType.SmallMoney).Value = line.EnvFeePercent
                            .Parameters.Add("@EnvFeeSumma", SqlDbType.Money).Value = line.EnvFeeSumma
                        End If
                        .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                        .Parameters.Add("@ItemType", SqlDbType.Char, 1).Value = line.ItemType
                        .Parameters.Add("@ItemID", SqlDbType.Int).Value = line.ItemID
                        .Parameters.Add("@RowNum", SqlDbType.SmallInt).Value = rowNum
                        .Parameters.Add("@ItemName", SqlDbType.NVarChar, 255).Value = line.ItemName
                        .Parameters.Add("@UnitBrief", SqlDbType.NChar, 6).Value = line.UnitBrief
                        .Parameters.Add("@Storage", SqlDbType.NChar, 3).Value = line.Storage
                        .Parameters.Add("@Quantity", SqlDbType.Money).Value = line.Quantity
                        .Parameters.Add("@InitPrice", SqlDbType.Money).Value = line.InitPrice
                        ' In convert mode the header discount replaces each row's own discount.
                        .Parameters.Add("@Discount", SqlDbType.SmallMoney).Value = If(BOS.ConvertMode, Discount, line.Discount)
                        .Parameters.Add("@Price", SqlDbType.Money).Value = line.Price
                        .Parameters.Add("@Summa", SqlDbType.Money).Value = line.Summa
                        .Parameters.Add("@Summa1", SqlDbType.Money).Value = line.Summa1
                        .Parameters.Add("@VAT", SqlDbType.Bit).Value = line.VAT
                        .Parameters.Add("@ExpMethod", SqlDbType.Char, 1).Value = line.ExpenseMethod
                        .Parameters.Add("@AccExpense", SqlDbType.NVarChar, 12).Value = If(line.ExpenseSyntAcc Is Nothing, String.Empty, line.ExpenseSyntAcc)
                        .Parameters.Add("@AccIncome", SqlDbType.NVarChar, 12).Value = If(line.IncomeSyntAcc Is Nothing, String.Empty, line.IncomeSyntAcc)
                        .Parameters.Add("@RowID", SqlDbType.Int).Value = line.RowID
                        ' True only for a non-blank method other than AutoSelection. Services and
                        ' fixed assets (empty method) and automatic selection are stored as false;
                        ' InnerLoad maps false back to AutoSelection for materials.
                        .Parameters.Add("@PartyMethod", SqlDbType.Bit).Value = (Not String.IsNullOrWhiteSpace(line.PartyMethod)) AndAlso _
                                    (line.PartyMethod <> QuataVik.Core.Resources.AutoSelection)
                        ' Incremented before ExecuteNonQuery; the parameter already holds the
                        ' current value, so this row is not affected.
                        rowNum += 1S
                        .ExecuteNonQuery()
                    End With
                End Using
            Next
        End If
    End Sub

    ''' <summary>
    ''' Refuses to delete while a saved customer return is based on this document. A full delete
    ''' removes the rows before the base deletes the header.
    ''' </summary>
    Public Overrides Sub Delete(Optional IsFullDelete As Boolean = False)
        If ExistsProcessedMTReturnBySaleBaseISN() Then _
            Throw New QuataVik.Core.ASException(Accountant.BusinessObjects.Resources.Resources.ExistsProcessedMTReturnBySaleBaseISN)

        If IsFullDelete Then
            DeleteDocumentList()
        End If
        MyBase.Delete(IsFullDelete)
    End Sub

    ''' <summary>
    ''' Removes every row of this document by ISN through asp_deleteMTInvoiceList.
    ''' </summary>
    Protected Overridable Sub DeleteDocumentList()
        Using comm As New SqlClient.SqlCommand
            comm.Connection = BOS.Connection
            comm.CommandType = CommandType.StoredProcedure
            comm.CommandText = "asp_deleteMTInvoiceList"
            With comm
                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Returns True when a saved customer-return document has this document as its base. Only
    ''' MTInvoiceDoc and retail documents are checked; every other type returns False without a
    ''' query. The document type and state numbers are embedded as literals, and the query returns 1
    ''' or 0 as a scalar.
    ''' </summary>
    Private Function ExistsProcessedMTReturnBySaleBaseISN() As Boolean
        If DocType = DocumentType.MTInvoiceDoc OrElse DocType = DocumentType.MTInvoiceRetailDoc Then
            Using comm As New SqlClient.SqlCommand
                With comm
                    .Connection = BOS.Connection
                    .CommandText = " IF EXISTS(SELECT * FROM DOCUMENTS WITH (INDEX = I_fBASEISN) " _
                        & " WHERE fDOCTYPE = " & DocumentType.MTReturnFromCustomerDoc & "  " _
                        & " AND fBASEISN = @BaseISN   " _
                        & " AND fDOCSTATE = " & DocumentState.Saved & ") " _
                        & " SELECT 1 ELSE SELECT 0 "
                    .Parameters.Add("@BaseISN", SqlDbType.UniqueIdentifier).Value = ISN
                    Return CShort(.ExecuteScalar()) > 0
                End With
            End Using
        End If
        Return False
    End Function

    ''' <summary>
    ''' Maps the header and each row into an exchange object, under the exchange's own property
    ''' names, and returns it as a one-element array. Only the listed row fields are exported;
    ''' derived fields such as Summa1 or party data are not.
    ''' </summary>
    Public Overrides Function PrepareToExport() As QuataVik.Core.Exchange.ExchangeBase()
        Dim mtinvoice As New QuataVik.Accountant.BusinessObjects.Exchange.MTInvoiceRetail
        With mtinvoice
            .DocumentNumber = DocNum
            .ECRCheckNumber = ECRCheckNum
            .CashDesk = Cash
            .DocumentDate = DocDate
            .Comment = Comment
            .ContractNumber = Contract
            .ContractDate = ContractDate
            .BuyerCode = BuyerCode
            .BuyerSyntAccount = BuyerSyntAcc
            .VATSyntAccount = VATSyntAcc
            .AnalyticGroup1 = AnalyticGroup1
            .AnalyticGroup2 = AnalyticGroup2
            .SupplierSettlementAccount = SupplierSettlAcc
            .BankAcquiringAccount = BankAcquiringAccount
            .SupplierManagerPost = SupplierMngPost
            .SupplierManagerName = SupplierMngName
            .SupplierChiefAccountantPost = SupplierChiefAccPost
            .SupplierChiefAccountantName = SupplierChiefAccName
            .BuyerName = BuyerName
            .BuyerLegalAddress = BuyerLegalAddress
            .BuyerBusinessAddress = BuyerBusinessAddress
            .BuyerSettlementAccount = BuyerSettlAcc
            .BuyerTaxCode = BuyerTaxCode
            .BuyerManagerPost = BuyerMngPost
            .BuyerManagerName = BuyerMngName
            .BuyerChiefAccountantPost = BuyerChiefAccPost
            .BuyerChiefAccountantName = BuyerChiefAccName
            .BuyerStateRegisterNumber = BuyerStateRegNum
            .BuyerPassportNumber = BuyerPassport
            .VATType = VATType
            .Storage = Storage
            .AmountVAT = SummVAT
            .TotalAmount = Summ
            .PlasticCardAmount = SummPlCard
            .DiscountPercent = Discount
            .ISN = ISN.ToString()
            .Specification = New List(Of Exchange.MTInvoiceSpecificationRow)
            For Each item As MTInvoiceSpecificationRow In MTList
                Dim invoiceSpecificRow As New Exchange.MTInvoiceSpecificationRow
                invoiceSpecificRow.ItemType = item.ItemType
                invoiceSpecificRow.ItemCode = item.ItemCode
                invoiceSpecificRow.ItemName = item.ItemName
                invoiceSpecificRow.Storage = item.Storage
                invoiceSpecificRow.Quantity = item.Quantity
                invoiceSpecificRow.QuantityUnit = item.UnitBrief
                invoiceSpecificRow.InitialPrice = item.InitPrice
                invoiceSpecificRow.Discount = item.Discount
                invoiceSpecificRow.Price = item.Price
                invoiceSpecificRow.VAT = item.VAT
                invoiceSpecificRow.Amount = item.Summa
                invoiceSpecificRow.ExpenseSyntAccount = item.ExpenseSyntAcc
                invoiceSpecificRow.IncomeSyntAccount = item.IncomeSyntAcc
                .Specification.Add(invoiceSpecificRow)
            Next
            ' IsDraft is true for deleted documents too, while IsDeleted tells the two apart.
            .IsDraft = IsDraftOrDeleted
            .IsDeleted = IsDeleted
            ' True when the entry state is either system-generated state, draft or processed.
            .DocHasSystemEntries = CShort(EntryState).InList(CShort(EntryStates.SystemGenerated_Draft), CShort(EntryStates.SystemGenerated_Processed))
            .ManualEntriesList = GetManualEntriesList()

            If HasExtension Then
                ' The extension is written under a fixed namespace string.
                .Extension = Extension.ToExchange("http://www.quatavik.am/Accountant/6.0")
            End If
        End With
        Return {mtinvoice}
    End Function

    ''' <summary>
    ''' Checks that this return does not give back more than is still open on its base document. The
    ''' query returns the base rows with positive quantities and, with negated quantities, the rows
    ''' of other saved returns on the same base, excluding this document. For each row the open
    ''' amount for that item type and ID is compared with this document's total for the same item.
    ''' For example, 10 sold and 3 already returned leave 7, so two rows of 4 each (8) fail.
    ''' </summary>
    Friend Sub CheckReturnsAndBaseQuantities()
        Dim relatedRows As List(Of Tuple(Of String, Integer, Decimal))
        Using comm As SqlClient.SqlCommand = BOS.Connection.CreateCommand()
            comm.CommandText = " SELECT fITEMTYPE, fITEMID, fQUANTITY  " _
                             & " FROM MTINVOICELIST  " _
                             & " WHERE fISN = @BaseISN  " _
                             & " UNION ALL  " _
                             & " SELECT L.fITEMTYPE, L.fITEMID, (-L.fQUANTITY) AS fQUANTITY  " _
                             & " FROM MTRETFROMCUSTLIST AS L  " _
                             & " INNER JOIN DOCUMENTS AS D  " _
                             & "         ON L.fISN = D.fISN  " _
                             & " WHERE D.fBASEISN = @BaseISN AND L.fISN <> @ISN AND D.fDOCSTATE = " & DocumentState.Saved & " "
            With comm.Parameters
                .Add("@BaseISN", SqlDbType.UniqueIdentifier).Value = BaseISN
                .Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
            End With

            relatedRows = New List(Of Tuple(Of String, Integer, Decimal))

            Using reader As SqlClient.SqlDataReader = comm.ExecuteReader()
                With reader
                    Dim itemTypePos As Integer = .GetOrdinal("fITEMTYPE")
                    Dim itemIDPos As Integer = .GetOrdinal("fITEMID")
                    Dim quantityPos As Integer = .GetOrdinal("fQUANTITY")

                    While .Read()
                        relatedRows.Add(New Tuple(Of String, Integer, Decimal)(
                                        .GetString(itemTypePos),
                                        .GetInt32(itemIDPos),
                                        .GetDecimal(quantityPos)))
                    End While
                End With
            End Using
        End Using

        For Each line As MTInvoiceSpecificationRow In MTList
            ' Sums over an empty match give 0, so an item missing from the base fails whenever its
            ' quantity is positive.
            Dim totalRelatedQuantity As Decimal =
                Aggregate e In relatedRows
                Where e.Item1 = line.ItemType _
                  AndAlso e.Item2 = line.ItemID _
                  Into Sum(e.Item3)

            ' Duplicate rows for the same item are added together, so several small rows cannot
            ' pass one by one.
            Dim totalProcessingQuantity As Decimal =
                Aggregate e In MTList
                Where e.ItemType = line.ItemType _
                  AndAlso e.ItemID = line.ItemID _
                  Into Sum(e.Quantity)

            ' Materials and other item types get different messages, both naming the row's
            ' ItemCode.
            If totalRelatedQuantity < totalProcessingQuantity Then
                If line.ItemType = CStr(CShort(InvoiceRowType.Materials)) Then
                    Throw New QuataVik.Core.ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.ErrReturnedMTQtyCannotBeBigger, line.ItemCode))
                Else
                    Throw New QuataVik.Core.ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.ErrReturnedFAQtyCannotBeBigger, line.ItemCode))
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds system entries from the rows and the payment split. Material rows give one cost entry
    ''' per chosen party and one income entry. Service rows give an income entry collected
    ''' separately. VAT rows add to two VAT totals, one for materials and one for services. Payment
    ''' entries move the cash and card parts off the debt account. Lists are compacted and returned
    ''' in a fixed order: cost, material income, material VAT and payments, service income, service
    ''' VAT.
    ''' </summary>
    Public Overrides Function GenerateSystemEntries() As List(Of EntriesEngine.EntriesRow)
        Dim result As New List(Of EntriesEngine.EntriesRow)
        Dim tmpCurentVatSumma As Decimal = 0
        Dim PartiesList As List(Of MTEngine.PartyRow)
        Dim totalVatSumma As Decimal = 0
        Dim totalVatRetSumma As Decimal = 0
        Dim customerEntries As New List(Of EntriesEngine.EntriesRow)
        Dim incomeComEntries As New List(Of EntriesEngine.EntriesRow)
        Dim vatEntries As New List(Of EntriesEngine.EntriesRow)
        Dim vatRetEntries As New List(Of EntriesEngine.EntriesRow)
        Dim envFeeExpenseEntries As New List(Of EntriesEngine.EntriesRow)
        Dim adoptExpense As Boolean = False
        Dim adoptCustomerPartner As Boolean = False
        Dim cashAccount As String = String.Empty
        Dim plasticCardMoney As Decimal = 0

        'Entry account identification
        Dim cashDesk As CashesRow
        ' A cash desk with an account makes adoptExpense true. A blank or unknown code leaves the
        ' cash account empty.
        If Not String.IsNullOrWhiteSpace(Cash) Then
            cashDesk = BOS.Cache.Cashes.GetCashByCode(Cash)
            If cashDesk IsNot Nothing Then
                cashAccount = cashDesk.SyntAcc
                adoptExpense = Not String.IsNullOrWhiteSpace(cashAccount)
            End If
        End If
        ' Reduces to: false only when BuyerCode is blank and a cash account was found; then the
        ' cash desk or acquiring bank is the debtor instead of the buyer.
        adoptCustomerPartner = ((String.IsNullOrWhiteSpace(BuyerCode) AndAlso (Not adoptExpense)) OrElse Not String.IsNullOrWhiteSpace(BuyerCode))

        ' Part of the total not paid by card. For example, Summ 100 and SummPlCard 30 give 70.
        plasticCardMoney = Summ - SummPlCard
        Dim debtAccount As String = String.Empty
        Dim debtCode As String = String.Empty
        ' A mixed payment (cash and card both above zero) always debits the buyer. A full card
        ' payment debits the buyer or, without one, the acquiring account. Otherwise the buyer or
        ' the cash account is debited. For example, 70 cash plus 30 card uses BuyerSyntAcc.
        If (plasticCardMoney > 0) AndAlso (SummPlCard > 0) Then
            debtAccount = BuyerSyntAcc
            debtCode = BuyerCode
        ElseIf (plasticCardMoney = 0) AndAlso (SummPlCard > 0) Then
            debtAccount = If(adoptCustomerPartner, BuyerSyntAcc, BankAcquiringAccount)
            debtCode = If(adoptCustomerPartner, BuyerCode, String.Empty)
        Else
            debtAccount = If(adoptCustomerPartner, BuyerSyntAcc, cashAccount)
            debtCode = If(adoptCustomerPartner, BuyerCode, String.Empty)
        End If
        BOS.Cache.Accounts.ReloadIfNecessary()
        Dim analytic1 = String.Empty
        Dim analytic2 = String.Empty
        ' Analytic groups go on the debit side only when analytics are enabled and the debt
        ' account is flagged for them.
        If ParamAnalyticsCount Then
            If Not String.IsNullOrWhiteSpace(debtAccount) Then
                Dim debtAccountCode = BOS.Cache.Accounts.GetAccountByCode(debtAccount, False)
                If Not (debtAccountCode Is Nothing) Then
                    analytic1 = If(debtAccountCode.Analytic1, AnalyticGroup1, String.Empty)
                    analytic2 = If(debtAccountCode.Analytic2, AnalyticGroup2, String.Empty)
                End If
            End If
        End If

        For Each rowInfo As MTInvoiceSpecificationRow In MTList
            Dim totalVatSummaForEnvFee As Decimal = 0
            ' VAT computed with formula "5" for VAT rows under VAT type "1". It is subtracted from
            ' income sums below and is also what the VAT totals add up.
            If rowInfo.VAT And (VATType = "1") Then
                totalVatSummaForEnvFee = BOS.CS.CalcVATAmountByType(rowInfo.Summa, "5", 2)
            End If
            Dim oIncomeAcc As AccountsCacheRow
            If ParamAnalyticsCount AndAlso Not String.IsNullOrWhiteSpace(rowInfo.IncomeSyntAcc) Then
                oIncomeAcc = BOS.Cache.Accounts.GetAccountByCode(rowInfo.IncomeSyntAcc, False)
            Else
                oIncomeAcc = Nothing
            End If
            If rowInfo.ItemType = CStr(CShort(InvoiceRowType.Materials)) Then
                'PartiesList

                Dim MTExpDocSelectedPartyListFindRowID As New MTRowFindPredicate(rowInfo.RowID)
                ' Party rows chosen for this grid row; each one gives a cost entry below.
                PartiesList = MTExpDocSelectedPartiesList.FindAll(AddressOf MTExpDocSelectedPartyListFindRowID.FindGridRowInList)

                Dim analytic1Mt = String.Empty
                Dim analytic2Mt = String.Empty

                Dim analytic1MtAll = String.Empty
                Dim analytic2MtAll = String.Empty


                Dim oExpAcc As AccountsCacheRow
                If ParamAnalyticsCount <> 0 AndAlso Not String.IsNullOrWhiteSpace(rowInfo.ExpenseSyntAcc) Then
                    oExpAcc = BOS.Cache.Accounts.GetAccountByCode(rowInfo.ExpenseSyntAcc, False)
                Else
                    oExpAcc = Nothing
                End If
                If Not (oExpAcc Is Nothing) Then
                    analytic1Mt = If(oExpAcc.Analytic1, AnalyticGroup1, String.Empty)
                    analytic2Mt = If(oExpAcc.Analytic2, AnalyticGroup2, String.Empty)
                End If

                ' The credit analytics are set once any party's account is flagged and stay set
                ' for the remaining parties of the same row.
                For Each partyRecord As MTEngine.PartyRow In PartiesList
                    Dim partyCodeMTExpense As AccountsCacheRow
                    If ParamAnalyticsCount <> 0 AndAlso Not String.IsNullOrWhiteSpace(partyRecord.SyntAcc) Then
                        partyCodeMTExpense = BOS.Cache.Accounts.GetAccountByCode(partyRecord.SyntAcc, False)
                    Else
                        partyCodeMTExpense = Nothing
                    End If
                    If Not (partyCodeMTExpense Is Nothing) Then
                        If partyCodeMTExpense.Analytic1 Then analytic1MtAll = AnalyticGroup1
                        If partyCodeMTExpense.Analytic2 Then analytic2MtAll = AnalyticGroup2
                    End If
                    ' Parties with zero expense amount produce no entry. Cost entries are always
                    ' in the national currency.
                    If partyRecord.ExpSumma <> 0 Then
                        Dim newEntry As New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = rowInfo.ExpenseSyntAcc, _
                                                                               .PartCodeDb = String.Empty, _
                                                                               .Analytic1CodeDb = analytic1Mt, _
                                                                               .Analytic2CodeDb = analytic2Mt, _
                                                                               .CurrCodeDb = BOS.NCC, _
                                                                               .SyntAccountCodeCr = partyRecord.SyntAcc, _
                                                                               .PartCodeCr = String.Empty, _
                                                                               .Analytic1CodeCr = analytic1MtAll, _
                                                                               .Analytic2CodeCr = analytic2MtAll, _
                                                                               .CurrCodeCr = BOS.NCC, _
                                                                               .SummNCC = partyRecord.ExpSumma}
                        newEntry.SummCurr = newEntry.SummNCC
                        newEntry.Comment = Comment
                        newEntry.Op = "M"
                        newEntry.IsSystemGenerated = True
                        customerEntries.Add(newEntry)
                    End If
                Next

                ' Income for a material row: debit the debt account in the document currency and
                ' credit the row's income account. The amount is Summa minus the environmental fee
                ' and the VAT; for example, 120 - 0 - 20 = 100. SummCurr is then set equal to
                ' SummNCC.
                Dim newIncomeComEntry As New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = debtAccount,
                                                                               .PartCodeDb = debtCode,
                                                                               .Analytic1CodeDb = analytic1,
                                                                               .Analytic2CodeDb = analytic2,
                                                                               .CurrCodeDb = CurrCode,
                                                                               .SyntAccountCodeCr = rowInfo.IncomeSyntAcc,
                                                                               .PartCodeCr = String.Empty,
                                                                               .Analytic1CodeCr = If(oIncomeAcc IsNot Nothing AndAlso oIncomeAcc.Analytic1, AnalyticGroup1, String.Empty),
                                                                               .Analytic2CodeCr = If(oIncomeAcc IsNot Nothing AndAlso oIncomeAcc.Analytic2, AnalyticGroup2, String.Empty),
                                                                               .CurrCodeCr = BOS.NCC,
                                                                               .SummNCC = rowInfo.Summa - rowInfo.EnvFeeSumma - totalVatSummaForEnvFee}

                newIncomeComEntry.SummCurr = newIncomeComEntry.SummNCC
                newIncomeComEntry.Comment = Comment
                newIncomeComEntry.Op = "M"
                newIncomeComEntry.IsSystemGenerated = True
                incomeComEntries.Add(newIncomeComEntry)

                ' Material VAT is collected into one total, posted later as a single entry.
                If rowInfo.VAT AndAlso (VATType = "1") Then
                    tmpCurentVatSumma = BOS.CS.CalcVATAmountByType(rowInfo.Summa, "5", 2)
                    totalVatSumma += tmpCurentVatSumma
                End If

            ElseIf rowInfo.ItemType = CStr(CShort(InvoiceRowType.Services)) Then

                ' Service income excludes VAT but not the environmental fee. These entries go into
                ' their own list, which is added to the result after the payment entries.
                Dim newVatEntry As New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = debtAccount, _
                                                                          .PartCodeDb = debtCode, _
                                                                          .Analytic1CodeDb = analytic1, _
                                                                          .Analytic2CodeDb = analytic2, _
                                                                          .CurrCodeDb = CurrCode, _
                                                                          .SyntAccountCodeCr = rowInfo.IncomeSyntAcc, _
                                                                          .PartCodeCr = String.Empty, _
                                                                          .Analytic1CodeCr = If(oIncomeAcc IsNot Nothing AndAlso oIncomeAcc.Analytic1, AnalyticGroup1, String.Empty), _
                                                                          .Analytic2CodeCr = If(oIncomeAcc IsNot Nothing AndAlso oIncomeAcc.Analytic2, AnalyticGroup2, String.Empty), _
                                                                          .CurrCodeCr = BOS.NCC, _
                                                                          .SummNCC = rowInfo.Summa - totalVatSummaForEnvFee}
                newVatEntry.SummCurr = newVatEntry.SummNCC
                newVatEntry.Comment = Comment
                newVatEntry.Op = "M"
                newVatEntry.IsSystemGenerated = True
                envFeeExpenseEntries.Add(newVatEntry)
                ' Service VAT is kept apart from material VAT, so the two VAT entries keep their
                ' own positions in the result.
                If rowInfo.VAT AndAlso (VATType = "1") Then
                    tmpCurentVatSumma = BOS.CS.CalcVATAmountByType(rowInfo.Summa, "5", 2)
                    totalVatRetSumma += tmpCurentVatSumma
                End If
            End If

        Next

        Dim VatAnalytic1 = String.Empty
        Dim VatAnalytic2 = String.Empty
        ' The VAT account's analytics are looked up only when at least one VAT total is not zero.
        If (Not totalVatSumma = 0) OrElse (Not totalVatRetSumma = 0) Then
            If ParamAnalyticsCount AndAlso Not String.IsNullOrWhiteSpace(VATSyntAcc) Then
                Dim oVatAcc = BOS.Cache.Accounts.GetAccountByCode(VATSyntAcc, False)
                If Not (oVatAcc Is Nothing) Then
                    VatAnalytic1 = If(oVatAcc.Analytic1, AnalyticGroup1, String.Empty)
                    VatAnalytic2 = If(oVatAcc.Analytic2, AnalyticGroup2, String.Empty)
                End If
            End If
        End If

        ' One entry carries all material VAT from the debt account to the VAT account.
        If Not totalVatSumma = 0 Then
            Dim newVatEntry As New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = debtAccount, _
                   .PartCodeDb = debtCode, _
                   .Analytic1CodeDb = analytic1, _
                   .Analytic2CodeDb = analytic2, _
                   .CurrCodeDb = CurrCode, _
                   .SyntAccountCodeCr = VATSyntAcc, _
                   .PartCodeCr = String.Empty, _
                   .Analytic1CodeCr = VatAnalytic1, _
                   .Analytic2CodeCr = VatAnalytic2, _
                   .CurrCodeCr = BOS.NCC, _
                   .SummNCC = totalVatSumma}
            newVatEntry.SummCurr = newVatEntry.SummNCC
            newVatEntry.Comment = Comment
            newVatEntry.Op = "M"
            newVatEntry.IsSystemGenerated = True
            vatEntries.Add(newVatEntry)
        End If

        If Not totalVatRetSumma = 0 Then
            Dim newVatEntry As New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = debtAccount, _
                   .PartCodeDb = debtCode, _
                   .Analytic1CodeDb = analytic1, _
                   .Analytic2CodeDb = analytic2, _
                   .CurrCodeDb = CurrCode, _
                   .SyntAccountCodeCr = VATSyntAcc, _
                   .PartCodeCr = String.Empty, _
                   .Analytic1CodeCr = VatAnalytic1, _
                   .Analytic2CodeCr = VatAnalytic2, _
                   .CurrCodeCr = BOS.NCC, _
                   .SummNCC = totalVatRetSumma}
            newVatEntry.SummCurr = newVatEntry.SummNCC
            newVatEntry.Comment = Comment
            newVatEntry.Op = "M"
            newVatEntry.IsSystemGenerated = True
            vatRetEntries.Add(newVatEntry)
        End If

        ' Posts the cash part. Without a card payment, a cash desk account plus a buyer partner
        ' gives an entry debiting cash and crediting the buyer account. With a mixed payment, a
        ' cash desk account gives an entry debiting cash and crediting the debt account under the
        ' buyer code. These entries go into the VAT list, so they appear in the result right after
        ' the VAT entry.
        If plasticCardMoney > 0 Then
            Dim debtAccAnalytic As AccountsCacheRow
            If ParamAnalyticsCount AndAlso Not String.IsNullOrWhiteSpace(cashAccount) Then
                debtAccAnalytic = BOS.Cache.Accounts.GetAccountByCode(cashAccount, False)
            Else
                debtAccAnalytic = Nothing
            End If
            If SummPlCard = 0 Then
                If adoptExpense AndAlso adoptCustomerPartner Then
                    Dim buyerAccAnalytic As AccountsCacheRow
                    If ParamAnalyticsCount AndAlso Not String.IsNullOrWhiteSpace(BuyerSyntAcc) Then
                        buyerAccAnalytic = BOS.Cache.Accounts.GetAccountByCode(BuyerSyntAcc, False)
                    Else
                        buyerAccAnalytic = Nothing
                    End If
                    Dim newVatEntry As New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = cashAccount, _
                                                                           .PartCodeDb = String.Empty, _
                                                                           .Analytic1CodeDb = If(debtAccAnalytic IsNot Nothing AndAlso debtAccAnalytic.Analytic1, AnalyticGroup1, String.Empty), _
                                                                           .Analytic2CodeDb = If(debtAccAnalytic IsNot Nothing AndAlso debtAccAnalytic.Analytic2, AnalyticGroup2, String.Empty), _
                                                                           .CurrCodeDb = CurrCode, _
                                                                           .SyntAccountCodeCr = BuyerSyntAcc, _
                                                                           .PartCodeCr = BuyerCode, _
                                                                           .Analytic1CodeCr = If(buyerAccAnalytic IsNot Nothing AndAlso buyerAccAnalytic.Analytic1, AnalyticGroup1, String.Empty), _
                                                                           .Analytic2CodeCr = If(buyerAccAnalytic IsNot Nothing AndAlso buyerAccAnalytic.Analytic2, AnalyticGroup2, String.Empty), _
                                                                           .CurrCodeCr = BOS.NCC(),
                                                                           .SummNCC = plasticCardMoney}
                    newVatEntry.SummCurr = newVatEntry.SummNCC
                    newVatEntry.Comment = Comment
                    newVatEntry.Op = "M"
                    newVatEntry.IsSystemGenerated = True
                    vatEntries.Add(newVatEntry)
                End If
            Else
                If adoptExpense Then
                    Dim newVatEntry As New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = cashAccount, _
                                                                            .PartCodeDb = String.Empty, _
                                                                           .Analytic1CodeDb = If(debtAccAnalytic IsNot Nothing AndAlso debtAccAnalytic.Analytic1, AnalyticGroup1, String.Empty), _
                                                                           .Analytic2CodeDb = If(debtAccAnalytic IsNot Nothing AndAlso debtAccAnalytic.Analytic2, AnalyticGroup2, String.Empty), _
                                                                           .CurrCodeDb = CurrCode, _
                                                                           .SyntAccountCodeCr = debtAccount, _
                                                                           .PartCodeCr = BuyerCode, _
                                                                           .Analytic1CodeCr = analytic1, _
                                                                           .Analytic2CodeCr = analytic2, _
                                                                           .CurrCodeCr = BOS.NCC(),
                                                                           .SummNCC = plasticCardMoney}
                    newVatEntry.SummCurr = newVatEntry.SummNCC
                    newVatEntry.Comment = Comment
                    newVatEntry.Op = "M"
                    newVatEntry.IsSystemGenerated = True
                    vatEntries.Add(newVatEntry)
                End If
            End If
        End If

        'Plastic Card
        If SummPlCard <> 0 Then
            If adoptCustomerPartner Then
                Dim debtAccAnalytic As AccountsCacheRow
                If ParamAnalyticsCount AndAlso Not String.IsNullOrWhiteSpace(BankAcquiringAccount) Then
                    debtAccAnalytic = BOS.Cache.Accounts.GetAccountByCode(BankAcquiringAccount, False)
                Else
                    debtAccAnalytic = Nothing
                End If
                Dim newPlasticCardEntry As New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = BankAcquiringAccount, _
                                                                              .PartCodeDb = String.Empty, _
                                                                             .Analytic1CodeDb = If(debtAccAnalytic IsNot Nothing AndAlso debtAccAnalytic.Analytic1, AnalyticGroup1, String.Empty), _
                                                                             .Analytic2CodeDb = If(debtAccAnalytic IsNot Nothing AndAlso debtAccAnalytic.Analytic2, AnalyticGroup2, String.Empty), _
                                                                             .CurrCodeDb = CurrCode, _
                                                                             .SyntAccountCodeCr = debtAccount, _
                                                                             .PartCodeCr = debtCode, _
                                                                             .Analytic1CodeCr = analytic1, _
                                                                             .Analytic2CodeCr = analytic2, _
                                                                             .CurrCodeCr = BOS.NCC(),
                                                                             .SummNCC = SummPlCard}
                newPlasticCardEntry.SummCurr = newPlasticCardEntry.SummNCC
                newPlasticCardEntry.Comment = Comment
                newPlasticCardEntry.Op = "M"
                newPlasticCardEntry.IsSystemGenerated = True
                vatEntries.Add(newPlasticCardEntry)
            End If
        End If
        ' Only these three lists are compacted; VAT and payment entries are added as built.
        modDocs.CompactEntries(customerEntries)
        modDocs.CompactEntries(incomeComEntries)
        modDocs.CompactEntries(envFeeExpenseEntries)

        'Aggregate
        For Each entry In customerEntries
            result.Add(entry)
        Next

        For Each entry In incomeComEntries
            result.Add(entry)
        Next

        For Each entry In vatEntries
            result.Add(entry)
        Next

        For Each entry In envFeeExpenseEntries
            result.Add(entry)
        Next

        For Each entry In vatRetEntries
            result.Add(entry)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Grid row of the specification. Its setters reset the validation state of the changed
    ''' property. Validators are registered once per type in the shared constructor, and
    ''' DocumentGridRow.ValidateList runs them during ValidateDocument.
    ''' </summary>
    Public Class MTInvoiceSpecificationRow
        Inherits QuataVik.Core.DocumentGridRow

        Public Sub New(po As QuataVik.Core.PersistableObject)
            MyBase.New(po)
        End Sub

        Private Shared Sub ValidateItemType(ByVal row As MTInvoiceSpecificationRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            QuataVik.Core.PropertyValidators.EmptyStringValidate(row.ItemType, info, QuataVik.Core.Resources.TypeWord)
        End Sub

        ''' <summary>
        ''' Only material rows are checked. A storage is required unless the owner is an
        ''' InvoiceForPayDoc, and its existence is checked only when it is filled and no critical
        ''' error is pending.
        ''' </summary>
        Private Shared Sub ValidateStorage(ByVal row As MTInvoiceSpecificationRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            If row.ItemType = CStr(CShort(InvoiceRowType.Materials)) Then
                If (CType(row.PO, Document).DocType <> DocumentType.InvoiceForPayDoc) Then
                    QuataVik.Core.PropertyValidators.EmptyStringValidate(row.Storage, info, QuataVik.Core.Resources.Storage)
                End If
                If Not String.IsNullOrWhiteSpace(row.Storage) Then
                    If info.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical Then
                        Exit Sub
                    End If
                    PropertyValidator.ValidateStorage(row.PO.BOSBase, row.Storage, info, row.PO.CheckDBCacheRelevance)
                End If
            End If
        End Sub

        ''' <summary>
        ''' An empty code stops further checks. The code is then checked against materials, services
        ''' or inventory numbers by item type, and any type that is not material or service is
        ''' treated as an inventory number.
        ''' </summary>
        Private Shared Sub ValidateItemCode(ByVal row As MTInvoiceSpecificationRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            QuataVik.Core.PropertyValidators.EmptyStringValidate(row.ItemCode, info, QuataVik.Core.Resources.Code)
            If info.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical Then
                Exit Sub
            End If
            If row.ItemType = CStr(CShort(InvoiceRowType.Materials)) Then
                PropertyValidator.ValidateMaterial(row.PO.BOSBase, row.ItemCode, info, row.PO.CheckDBCacheRelevance)
            ElseIf row.ItemType = CStr(CShort(InvoiceRowType.Services)) Then
                PropertyValidator.ValidateService(row.PO.BOSBase, row.ItemCode, info, row.PO.CheckDBCacheRelevance)
            Else
                PropertyValidator.ValidateFoldOffInvNumCode(row.PO.BOSBase, row.ItemCode, info)
            End If
        End Sub

        Private Shared Sub ValidatePrice(ByVal row As MTInvoiceSpecificationRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            QuataVik.Core.PropertyValidators.NonNegativeValidate(row.Price, info, QuataVik.Core.Resources.Price)
        End Sub

        ''' <summary>
        ''' Quantity must be positive. Rows that are not fixed assets and whose unit has no
        ''' fractional part must hold a whole number: 2.5 truncates to 2, so it is reported as
        ''' critical with a message for materials or services.
        ''' </summary>
        Private Shared Sub ValidateQuantity(ByVal row As MTInvoiceSpecificationRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            QuataVik.Core.PropertyValidators.PositiveValidate(row.Quantity, info, QuataVik.Core.Resources.Quantity)
            If (row.ItemType <> CStr(CShort(InvoiceRowType.FixedAssets)) AndAlso Not row.UnitFraction AndAlso row.Quantity <> Fix(row.Quantity)) Then
                info.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical
                If row.ItemType = CStr(CShort(InvoiceRowType.Materials)) Then
                    info.ErrorText = String.Format(Accountant.BusinessObjects.Resources.Resources.MTQntUnitHavntFractionalPart, row.MTCode)
                ElseIf row.ItemType = CStr(CShort(InvoiceRowType.Services)) Then
                    info.ErrorText = String.Format(Accountant.BusinessObjects.Resources.Resources.ServiceQntUnitHavntFractionalPart, row.ServCode)
                End If
            End If
        End Sub

        Private Shared Sub ValidateSumma(ByVal row As MTInvoiceSpecificationRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            QuataVik.Core.PropertyValidators.NonNegativeValidate(row.Summa, info, QuataVik.Core.Resources.Summa)
        End Sub

        Private Shared Sub ValidateVATSumma(ByVal row As MTInvoiceSpecificationRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            QuataVik.Core.PropertyValidators.NonNegativeValidate(row.VATSumma, info, Accountant.BusinessObjects.Resources.Resources.CostVATSumm)
        End Sub

        ''' <summary>
        ''' Cost account checks pass the document's cache-relevance flag, while expense and income
        ''' account checks always pass True.
        ''' </summary>
        Private Shared Sub ValidateSyntCostAcc(ByVal row As MTInvoiceSpecificationRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            If Not String.IsNullOrWhiteSpace(row.CostSyntAcc) Then
                PropertyValidator.ValidateLeafAccount(row.PO.BOSBase, row.CostSyntAcc, info, row.PO.CheckDBCacheRelevance)
            End If
        End Sub

        Private Shared Sub ValidateSyntExpAcc(ByVal row As MTInvoiceSpecificationRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            If Not String.IsNullOrWhiteSpace(row.ExpenseSyntAcc) Then
                PropertyValidator.ValidateLeafAccount(row.PO.BOSBase, row.ExpenseSyntAcc, info, True)
            End If
        End Sub

        Private Shared Sub ValidateSyntIncAcc(ByVal row As MTInvoiceSpecificationRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            If Not String.IsNullOrWhiteSpace(row.IncomeSyntAcc) Then
                PropertyValidator.ValidateLeafAccount(row.PO.BOSBase, row.IncomeSyntAcc, info, True)
            End If
        End Sub

        ''' <summary>
        ''' Repeats the whole-number quantity rule for the row as a whole, always with the materials
        ''' message.
        ''' </summary>
        Protected Overrides Sub OnValidate(info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            If (ItemType <> CStr(CShort(InvoiceRowType.FixedAssets)) AndAlso Not UnitFraction AndAlso Quantity <> Fix(Quantity)) Then
                info.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical
                info.ErrorText = String.Format(Accountant.BusinessObjects.Resources.Resources.MTQntUnitHavntFractionalPart, Me.MTCode)
            End If
        End Sub

        ''' <summary>
        ''' Shown under grid column "IsMaterial". A change also resets Storage validation, because
        ''' the storage rule depends on the item type.
        ''' </summary>
        <DocumentGridColumn("IsMaterial")> _
        Public Property ItemType() As String
            Get
                Return _itemType
            End Get
            Set(value As String)
                If _itemType <> value Then
                    ResetForceValidationBit("ItemType", "Storage")
                    _itemType = value
                End If
            End Set
        End Property
        Private _itemType As String = String.Empty

        <DocumentGridColumn("Storage")> _
        Public Property Storage() As String
            Get
                Return _storage
            End Get
            Set(value As String)
                If _storage <> value Then
                    ResetForceValidationBit("Storage")
                    _storage = value
                End If
            End Set
        End Property
        Private _storage As String = String.Empty

        <DocumentGridColumn("Code")> _
        Public Property ItemCode() As String
            Get
                Return _itemCode
            End Get
            Set(value As String)
                If _itemCode <> value Then
                    ResetForceValidationBit("ItemCode")
                    _itemCode = value
                End If
            End Set
        End Property
        Private _itemCode As String = String.Empty

        ''' <summary>
        ''' -1 marks an item not yet resolved; ValidateDocument's convert path creates a catalogue
        ''' item when a lookup still gives -1.
        ''' </summary>
        <DocumentGridColumn("ItemID")> _
        Public Property ItemID As Integer = -1

        <DocumentGridColumn("RowNum")> _
        Public Property RowNum As Short

        <DocumentGridColumn("Name")> _
        Public Property ItemName As String = String.Empty

        <DocumentGridColumn("Unit")> _
        Public Property UnitBrief As String = String.Empty

        <DocumentGridColumn("QTY")> _
        Public Property Quantity() As Decimal
            Get
                Return _quantity
            End Get
            Set(value As Decimal)
                If _quantity <> value Then
                    ResetForceValidationBit("Quantity")
                    _quantity = value
                End If
            End Set
        End Property
        Private _quantity As Decimal

        <DocumentGridColumn("InitPrice")> _
        Public Property InitPrice As Decimal

        <DocumentGridColumn("Discount")> _
        Public Property Discount As Decimal

        <DocumentGridColumn("Price")> _
        Public Property Price() As Decimal
            Get
                Return _price
            End Get
            Set(value As Decimal)
                If _price <> value Then
                    ResetForceValidationBit("Price")
                    _price = value
                End If
            End Set
        End Property
        Private _price As Decimal

        <DocumentGridColumn("Summa")> _
        Public Property Summa() As Decimal
            Get
                Return _summa
            End Get
            Set(value As Decimal)
                If _summa <> value Then
                    ResetForceValidationBit("Summa")
                    _summa = value
                End If
            End Set
        End Property
        Private _summa As Decimal

        ''' <summary>
        ''' Net sum: Summa minus any VAT taken out in SaveDocument, or equal to Summa otherwise. It
        ''' is also the amount posted to MTEngine.
        ''' </summary>
        <DocumentGridColumn("Summa1")> _
        Public Property Summa1 As Decimal

        <DocumentGridColumn("CostPrice")> _
        Public Property CostPrice As Decimal

        <DocumentGridColumn("CostSumma")> _
        Public Property CostSumma As Decimal

        ''' <summary>
        ''' VATSumma is bound to grid column "Summa" and has its own non-negative validator.
        ''' </summary>
        <DocumentGridColumn("Summa")> _
        Public Property VATSumma() As Decimal
            Get
                Return _vatSumma
            End Get
            Set(value As Decimal)
                If _vatSumma <> value Then
                    ResetForceValidationBit("VATSumma")
                    _vatSumma = value
                End If
            End Set
        End Property
        Private _vatSumma As Decimal

        <DocumentGridColumn("CostSyntAcc")> _
        Public Property CostSyntAcc() As String
            Get
                Return _costSyntAcc
            End Get
            Set(value As String)
                If _costSyntAcc <> value Then
                    ResetForceValidationBit("CostSyntAcc")
                    _costSyntAcc = value
                End If
            End Set
        End Property
        Private _costSyntAcc As String = String.Empty

        <DocumentGridColumn("EnvFeePercent")> _
        Public Property EnvFeePercent() As Decimal
            Get
                Return _envFeePercent
            End Get
            Set(value As Decimal)
                If _envFeePercent <> value Then
                    ResetForceValidationBit("EnvFeePercent")
                    _envFeePercent = value
                End If
            End Set
        End Property
        Private _envFeePercent As Decimal

        <DocumentGridColumn("EnvFeeSumma")> _
        Public Property EnvFeeSumma() As Decimal
            Get
                Return _envFeeSumma
            End Get
            Set(value As Decimal)
                If _envFeeSumma <> value Then
                    ResetForceValidationBit("EnvFeeSumma")
                    _envFeeSumma = value
                End If
            End Set
        End Property
        Private _envFeeSumma As Decimal

        <DocumentGridColumn("VAT")> _
        Public Property VAT As Boolean

        <DocumentGridColumn("Expense")> _
        Public Property ExpenseMethod As String = String.Empty

        <DocumentGridColumn("ExpenseSyntAcc")> _
        Public Property ExpenseSyntAcc() As String
            Get
                Return _expenseSyntAcc
            End Get
            Set(value As String)
                If _expenseSyntAcc <> value Then
                    ResetForceValidationBit("ExpenseSyntAcc")
                    _expenseSyntAcc = value
                End If
            End Set
        End Property
        Private _expenseSyntAcc As String = String.Empty

        <DocumentGridColumn("IncomeSyntAcc")> _
        Public Property IncomeSyntAcc() As String
            Get
                Return _incomeSyntAcc
            End Get
            Set(value As String)
                If _incomeSyntAcc <> value Then
                    ResetForceValidationBit("IncomeSyntAcc")
                    _incomeSyntAcc = value
                End If
            End Set
        End Property
        Private _incomeSyntAcc As String = String.Empty

        ''' <summary>
        ''' Key that links party rows in MTExpDocSelectedPartiesList to this row; unlike RowNum it
        ''' is not renumbered on save.
        ''' </summary>
        <DocumentGridColumn("RowId")> _
        Public Property RowID As Integer

        ''' <summary>
        ''' Holds the PartySelected or AutoSelection resource string for materials, and an empty
        ''' string for services and fixed assets.
        ''' </summary>
        <DocumentGridColumn("PartyMethod")> _
        Public Property PartyMethod As String

        <DocumentGridColumn("PartyBase")> _
        Public Property PartyBase As Guid

        <DocumentGridColumn("PartyRow")> _
        Public Property PartyRow As Integer

        ''' <summary>
        ''' Catalogue-specific copies of code and ID, filled by InnerLoad and ValidateDocument
        ''' according to the item type.
        ''' </summary>
        Public Property MTCode As String = String.Empty
        Public Property MTID As Integer = -1
        Public Property MTVAT As Boolean = False
        Public Property ServCode As String = String.Empty
        Public Property ServID As Integer = -1
        Public Property InvNumCode As String = String.Empty
        Public Property InvNumID As Integer = -1
        ''' <summary>
        ''' Whether the item's unit allows fractional quantities. It comes from the unit cache or
        ''' the load query and is always false for fixed assets.
        ''' </summary>
        Public Property UnitFraction As Boolean = False
        Public Property ShortName As String = String.Empty
        Public Property FullName As String = String.Empty

        ''' <summary>
        ''' InnerLoad sets it to false for rows of an InvoiceForPayDoc.
        ''' </summary>
        Public Property IsStorageRequired As Boolean = True

        ''' <summary>
        ''' Maps each property name to its validator and registers the map for this row type once,
        ''' when the type is first used.
        ''' </summary>
        Shared Sub New()
            Dim map = New Dictionary(Of String, Action(Of DocumentGridRow, DevExpress.XtraEditors.DXErrorProvider.ErrorInfo))
            map("ItemType") = AddressOf ValidateItemType
            map("Storage") = AddressOf ValidateStorage
            map("ItemCode") = AddressOf ValidateItemCode
            map("Quantity") = AddressOf ValidateQuantity
            map("Price") = AddressOf ValidatePrice
            map("Summa") = AddressOf ValidateSumma
            map("VATSumma") = AddressOf ValidateVATSumma
            map("CostSyntAcc") = AddressOf ValidateSyntCostAcc
            map("ExpenseSyntAcc") = AddressOf ValidateSyntExpAcc
            map("IncomeSyntAcc") = AddressOf ValidateSyntIncAcc
            RegisterPropertyValidators(GetType(MTInvoiceSpecificationRow), True, map)
        End Sub
    End Class

End Class
