' Builds the received-services journal as ExtendableRow-based DataRow objects whose schema adds
' XML extension columns from the "Service" document definition. Each command build first refreshes
' the unit-code dictionary and reloads the partner, service and material caches. The rows read
' afterwards can then be linked to current cache entries. ProcessDataReaderRow fills each row
' using the ordinals that BeforeFillRows resolved. AfterFillRows then reduces the sum of VAT-type
' "2" rows once every row has been read. Each row answers reference lookups through the cache rows
' attached to it.
Imports System.Text
Imports QuataVik.Core
Imports QuataVik.Core.MetaData
Imports QuataVik.Core.DataManagement
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Documents

Namespace Reports

    Public Class ReceivedServicesJournalDataProvider

        Inherits UpdatableDataProviderBase(Of DataRow, BusinessObjectsServer)

        Private fISNOrdinal As Integer
        Private fDateOrdinal As Integer
        Private fDocNumOrdinal As Integer
        Private fCurOrdinal As Integer
        Private fCommentOrdinal As Integer
        Private fDocStateOrdinal As Integer
        Private fVATTypeOrdinal As Integer

        Private fPartCodeOrdinal As Integer
        Private fPartCaptionOrdinal As Integer
        Private fPartTaxCodeOrdinal As Integer

        Private fServCodeOrdinal As Integer
        Private fServCaptionOrdinal As Integer
        Private fUnitOrdinal As Integer
        Private fQuantityOrdinal As Integer
        Private fPriceOrdinal As Integer
        Private fSummaOrdinal As Integer
        Private fVATOrdinal As Integer
        Private fAccOrdinal As Integer

        Private fServBodyOrdinal As Integer

        Private QntUnits As New Dictionary(Of String, String)

        <DataProviderParameter("DateBegin")>
        Public Property DateBegin As Date

        <DataProviderParameter("DateEnd")>
        Public Property DateEnd As Date

        <DataProviderParameter("DocType")>
        Public Property DocType As String

        <DataProviderParameter("PartnerID")>
        Public Property PartnerID As Integer

        <DataProviderParameter("ServiceID")>
        Public Property ServiceID As Integer

        <DataProviderParameter("DocState")>
        Public Property DocState As String

        ''' <summary>
        ''' The schema takes its XML-defined columns from the "Service" extension definition, read
        ''' through the Body property. The Columns list gives the visible captions, and only
        ''' Quantity and Summ get an explicit number format: (18, 4) and (18, 2) respectively.
        ''' </summary>
        Public Sub New(ByVal BOS As BusinessObjectsServer)
            MyBase.New(BOS)
            LockMode = LockReplacmentMode.RepeatableRead
            Schema = New ExtendableRowSchema(GetType(DataRow))
            Schema.AddXMLColumns(BOS.MetaDataInfo.GetDocumentExtensionDefinition("Service"), "Body", "")
            With Columns
                .Add("Date", Core.Resources.DateWord)
                .Add("DocNum", Core.Resources.DocNumber)

                .Add("ServiceCode", Core.Resources.Code)
                .Add("ServiceCaption", Core.Resources.Name)

                .Add("UnitBrief", QntUnit)

                .Add("PartnerCode", Core.Resources.Supplier)
                .Add("PartnerCaption", Core.Resources.SupplierName)
                .Add("PartnerTaxCode", Core.Resources.SupplierTaxCode)

                .Add("Quantity", Core.Resources.Quantity).Format = GetCurrencyFormat(18, 4)
                .Add("CurrCode", Core.Resources.Curr)
                .Add("Cost", Core.Resources.Price)
                .Add("Summ", Core.Resources.Summa).Format = GetCurrencyFormat(18, 2)
                .Add("VAT", Core.Resources.OptionsVAT)
                .Add("Account", Core.Resources.Account)
                .Add("Comment", Core.Resources.Comment)
                .Add("DocState", Core.Resources.State)
            End With
        End Sub

        Protected Overrides Function MakeSQLCommand() As SqlClient.SqlCommand
            Return InnerMakeUpdatedSQLCommand()
        End Function

        Protected Overrides Function MakeUpdatedSQLCommand(ByVal key As Object) As SqlClient.SqlCommand
            Return InnerMakeUpdatedSQLCommand(key)
        End Function

        ''' <summary>
        ''' This runs for both full and keyed loads, so every refresh also renews the unit
        ''' dictionary and the three caches before any row is read.
        ''' </summary>
        Private Function InnerMakeUpdatedSQLCommand(Optional ByVal key As Object = Nothing) As SqlClient.SqlCommand
            QntUnits.Clear()
            ' The cleared dictionary is then replaced by the cache's code-to-brief map.
            ' ProcessDataReaderRow uses that map to fill UnitBrief.
            QntUnits = BOS.Cache.QntUnits.GetCodeBriefDictionary

            BOS.Cache.Partners.ReloadIfNecessary()
            BOS.Cache.Services.ReloadIfNecessary()
            BOS.Cache.Materials.ReloadIfNecessary()

            ' The final argument is True only when DocType converts to the byte value of
            ' DocumentType.ReceivedServiceDoc. The key is Nothing for a full load.
            Return BOS.CS.CreateRSForReceivedServicesJournal(DateBegin, DateEnd, PartnerID, ServiceID, key, DocState, CByte(DocType) = DocumentType.ReceivedServiceDoc)
        End Function


        ''' <summary>
        ''' Ordinals are resolved once per result set. A renamed or missing column makes GetOrdinal
        ''' throw before any row is read.
        ''' </summary>
        Protected Overrides Sub BeforeFillRows(ByVal reader As SqlClient.SqlDataReader)
            With reader
                fISNOrdinal = .GetOrdinal("fISN")
                fDateOrdinal = .GetOrdinal("fDATE")
                fDocNumOrdinal = .GetOrdinal("fDOCNUM")
                fCurOrdinal = .GetOrdinal("fCUR")
                fCommentOrdinal = .GetOrdinal("fCOMMENT")
                fDocStateOrdinal = .GetOrdinal("fDOCSTATE")
                fVATTypeOrdinal = .GetOrdinal("fVATTYPE")


                fPartCodeOrdinal = .GetOrdinal("fPARTCODE")
                fPartCaptionOrdinal = .GetOrdinal("fPARTCAPTION")
                fPartTaxCodeOrdinal = .GetOrdinal("fTAXCODE")

                fServCodeOrdinal = .GetOrdinal("fITEMCODE")
                fServCaptionOrdinal = .GetOrdinal("fITEMCAPTION")
                fUnitOrdinal = .GetOrdinal("fUNIT")
                fQuantityOrdinal = .GetOrdinal("fQUANTITY")
                fPriceOrdinal = .GetOrdinal("fPRICEVAT")
                fSummaOrdinal = .GetOrdinal("fSUMMA")
                fVATOrdinal = .GetOrdinal("fVAT")
                fAccOrdinal = .GetOrdinal("fACC")

                fServBodyOrdinal = .GetOrdinal("EXTBODY")
            End With
        End Sub

        Protected Overrides Sub ProcessDataReaderRow(ByVal reader As SqlClient.SqlDataReader)
            Dim Row As New ReceivedServicesJournalDataProvider.DataRow(Schema)
            With Row
                .Date = reader.GetDateTime(fDateOrdinal)
                .DocNum = reader.GetString(fDocNumOrdinal)
                .ISN = reader.GetGuid(fISNOrdinal)

                .ServiceCode = reader.GetString(fServCodeOrdinal)
                .ServiceCaption = reader.GetString(fServCaptionOrdinal)
                .Unit = reader.GetString(fUnitOrdinal)
                ' A unit code that is not in the dictionary leaves UnitBrief at its default empty
                ' string.
                If QntUnits.ContainsKey(.Unit) Then .UnitBrief = QntUnits.Item(.Unit)

                .PartnerCode = reader.GetString(fPartCodeOrdinal)
                .PartnerCaption = reader.GetString(fPartCaptionOrdinal)
                .PartnerTaxCode = reader.GetString(fPartTaxCodeOrdinal)

                .Quantity = reader.GetDecimal(fQuantityOrdinal)
                .Cost = reader.GetDecimal(fPriceOrdinal)
                .Summ = reader.GetDecimal(fSummaOrdinal)

                .VATType = reader.GetString(fVATTypeOrdinal)
                ' fVAT is read only for VAT types "1" and "2". For any other type VAT stays False,
                ' and a NULL in that column is never touched.
                If .VATType.Inlist("1", "2") Then .VAT = reader.GetBoolean(fVATOrdinal)

                .CurrCode = reader.GetString(fCurOrdinal)
                .Account = reader.GetString(fAccOrdinal)
                .Comment = reader.GetString(fCommentOrdinal)

                ' The raw state byte is kept alongside its decoded text in DocState.
                .fDocState = reader.GetByte(fDocStateOrdinal)
                .DocState = DocumentStates.Decode(.fDocState)

                ' A NULL extension body becomes an empty string, so the XML columns attached to
                ' Body in the constructor never see Nothing.
                If reader.IsDBNull(fServBodyOrdinal) Then
                    .Body = String.Empty
                Else
                    .Body = reader.GetString(fServBodyOrdinal)
                End If

                ' The same code is looked up both as a service and as a material, so a row can end
                ' up with either link, both, or neither. ReferenceValue handles a missing link by
                ' returning Nothing.
                .Partner = BOS.Cache.Partners.GetPartnerByCode(.PartnerCode, False)
                .Service = BOS.Cache.Services.GetServiceByCode(.ServiceCode, False)
                .Material = BOS.Cache.Materials.GetMaterialByCode(.ServiceCode, False)
            End With

            Rows.Add(Row)
        End Sub

        ''' <summary>
        ''' After all rows are loaded, VAT-type "2" rows that are flagged VAT have the calculated
        ''' VAT taken out of Summ. For example, with Summ 120 and a calculated amount of 20, Summ
        ''' becomes 100. Rows of any other type keep their sum unchanged.
        ''' </summary>
        Protected Overrides Sub AfterFillRows(ByVal callback As RowProcessedCallback)
            Dim Row As DataRow
            For Each Row In Rows
                If Row.VATType = "2" Then
                    If Row.VAT Then Row.Summ -= BOS.CS.CalcVATAmountByType(Row.Summ, "2", 2)
                End If
            Next
        End Sub

        ''' <summary>
        ''' One journal line for a single received-service document line. It carries the document
        ''' fields, the extension body, and links to the partner, service and material cache rows
        ''' used for reference columns.
        ''' </summary>
        Public Class DataRow

            Inherits ExtendableRow
            Implements IMatchedUpdateKey

            Public Sub New(schema As ExtendableRowSchema)
                MyBase.New(schema)
            End Sub

            Public Property [Date] As Date
            Public Property DocNum As String = ""

            Public Property ISN As Guid

            Public Property ServiceCode As String = ""
            Public Property ServiceCaption As String = ""

            Public Property Unit As String = ""
            Public Property UnitBrief As String = ""

            Public Property PartnerCode As String = ""
            Public Property PartnerCaption As String = ""
            Public Property PartnerTaxCode As String = ""

            Public Property Quantity As Decimal = 0
            Public Property CurrCode As String = ""
            Public Property Cost As Decimal = 0
            Public Property Summ As Decimal = 0
            Public Property VAT As Boolean
            Public Property VATType As String = ""
            Public Property Account As String = ""
            Public Property Comment As String = ""
            Public Property fDocState As Byte
            Public Property DocState As String = ""

            Public Property Body As String = ""

            Public Property Material As MaterialsCacheRow

            Public Property Partner As PartnersCacheRow
            Public Property Service As ServicesCacheRow

            ''' <summary>
            ''' A keyed update finds its row by comparing the key with ISN. A boxed value that is
            ''' not a Guid throws InvalidCastException, and Nothing becomes Guid.Empty.
            ''' </summary>
            Public Function Matched(key As Object) As Boolean Implements IMatchedUpdateKey.Matched
                Return CType(key, Guid) = ISN
            End Function

            ''' <summary>
            ''' The prefix of Source decides which cache row answers: "Part" goes to Partner, "Serv"
            ''' to Service and "MT" to Material. For example, "PartCaption" is resolved by Partner.
            ''' The match is case-sensitive. Any other prefix, or a missing cache row, returns
            ''' Nothing, and Name is not used.
            ''' </summary>
            Public Overrides Function ReferenceValue(Name As String, Source As String) As Object
                If Source.StartsWith("Part") Then
                    Return If(Partner Is Nothing, Nothing, Partner.GetReferenceValue(Source))
                ElseIf Source.StartsWith("Serv") Then
                    Return If(Service Is Nothing, Nothing, Service.GetReferenceValue(Source))
                ElseIf Source.StartsWith("MT") Then
                    Return If(Material Is Nothing, Nothing, Material.GetReferenceValue(Source))
                End If
                Return Nothing
            End Function
        End Class

    End Class


End Namespace
