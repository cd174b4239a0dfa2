' Builds the rows of a stock availability report as of a date, one per record returned by the SQL
' command that CS().CreateRSForMTAvailability creates. MakeSQLCommand first reloads the materials
' cache and rebuilds the unit, group and storage lookups, then passes the filter properties to
' that command. BeforeFillRows resolves column ordinals once per reader, and ProcessDataReaderRow
' uses those ordinals and lookups to turn each record into a DataRow before AddRow. Ordinals and
' dictionaries are instance state, so MakeSQLCommand must run before BeforeFillRows, and
' BeforeFillRows before any row is processed. The flags ShowByDifferentAcc, ShowByDifferentParties
' and MinQtys decide which columns are expected in both passes.
Imports System.Runtime.Serialization
Imports System.Data.SqlClient
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.GeneralEntries
Imports QuataVik.Accountant.BusinessObjects.ServiceClasses.ImportExport.ArmB2B

Namespace Reports


    ''' <summary>
    ''' Parameters are bound by name through DataProviderParameter, and several string options act
    ''' as flags: their values decide which reader columns are read and which caption lookups are
    ''' built.
    ''' </summary>
    Public Class MTAvailabilityDataProvider
        Inherits DataProviderBase(Of DataRow, BusinessObjectsServer)

#Region "Parameters"
        <DataProviderParameter("AsOfDate")>
        Public Property AsOfDate As Date
        <DataProviderParameter("Storage")>
        Public Property Storage As String = ""
        <DataProviderParameter("MaterialGroup")>
        Public Property MaterialGroup As String = ""
        <DataProviderParameter("MTID")>
        Public Property MTID As Integer
        <DataProviderParameter("AccountCode")>
        Public Property AccountCode As String = ""
        ''' <summary>
        ''' When True, the fACC column is read into each row's MTAccCode; otherwise MTAccCode stays
        ''' empty.
        ''' </summary>
        <DataProviderParameter("ShowByDifferentAcc")>
        Public Property ShowByDifferentAcc As Boolean
        ''' <summary>
        ''' When True, the party columns are read and each row's Cost is derived from COSTSUMM
        ''' divided by quantity.
        ''' </summary>
        <DataProviderParameter("ShowByDifferentParties")>
        Public Property ShowByDifferentParties As Boolean
        ''' <summary>
        ''' Split with SplitSelected; entries "1", "2" and "3" choose the MaxPrice_t1, MaxPrice_t2
        ''' and MaxPrice_t3 columns, and any other entry is ignored.
        ''' </summary>
        <DataProviderParameter("PriceListType")>
        Public Property PriceListType As String = ""
        <DataProviderParameter("CurrCode")>
        Public Property CurrCode As String = ""
        ''' <summary>
        ''' A non-blank value means fMINQTY and fMAXQTY are expected in the result and DiffQty is
        ''' computed.
        ''' </summary>
        <DataProviderParameter("MinQtys")>
        Public Property MinQtys As String = ""
        ''' <summary>
        ''' Only the value "2" fills MTCodeCaption.
        ''' </summary>
        <DataProviderParameter("MTCodeCaptionOption")>
        Public Property MTCodeCaptionOption As String = ""
        ''' <summary>
        ''' "1" skips building the group lookup, "2" puts the caption in GroupCaption, and any other
        ''' value rewrites Group as code and caption.
        ''' </summary>
        <DataProviderParameter("MTGroupCodeCaptionOption")>
        Public Property MTGroupCodeCaptionOption As String = ""
        ''' <summary>
        ''' "1" skips the storage lookup, any other value fills StorageCaption, and "3" also fills
        ''' StorageAndCaption.
        ''' </summary>
        <DataProviderParameter("StorageCodeCaptionOption")>
        Public Property StorageCodeCaptionOption As String = ""
        <DataProviderParameter("ShowAlsoBadRows")>
        Public Property ShowAlsoBadRows As Boolean

#End Region
#Region "DataRow"
        ''' <summary>
        ''' Members 0 to 20 carry DataMember and form the data contract; the undecorated properties
        ''' below are not serialized by DataContractSerializer.
        ''' </summary>
        <DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
        Public Class DataRow
            Inherits ExtendableRow

            <DataMember(IsRequired:=True, Order:=0, Name:="ID")>
            Public Property MTID As Integer
            <DataMember(IsRequired:=True, Order:=1, Name:="Code")>
            Public Property MTCode As String = ""
            <DataMember(IsRequired:=True, Order:=2, Name:="Name")>
            Public Property Caption As String = ""
            <DataMember(IsRequired:=True, Order:=3)>
            Public Property Unit As String = ""
            <DataMember(IsRequired:=True, Order:=4)>
            Public Property UnitBrief As String = ""
            <DataMember(IsRequired:=True, Order:=5)>
            Public Property Storage As String = ""
            <DataMember(IsRequired:=True, Order:=6)>
            Public Property Group As String = ""
            <DataMember(IsRequired:=True, Order:=7)>
            Public Property MTAccCode As String = ""
            <DataMember(IsRequired:=True, Order:=8)>
            Public Property Quantity As Decimal
            <DataMember(IsRequired:=True, Order:=9)>
            Public Property Cost As Decimal
            <DataMember(IsRequired:=True, Order:=10)>
            Public Property CostSumma As Decimal
            <DataMember(IsRequired:=True, Order:=11)>
            Public Property CostVATPrice As Decimal
            <DataMember(IsRequired:=True, Order:=12)>
            Public Property CostVATSumm As Decimal
            <DataMember(IsRequired:=True, Order:=13)>
            Public Property SalePrice As Decimal
            <DataMember(IsRequired:=True, Order:=14)>
            Public Property SaleSumm As Decimal
            <DataMember(IsRequired:=True, Order:=15)>
            Public Property SalePriceCur As Decimal
            <DataMember(IsRequired:=True, Order:=16)>
            Public Property SaleSummCur As Decimal
            <DataMember(IsRequired:=True, Order:=17)>
            Public Property CurrCode As String = ""
            <DataMember(IsRequired:=True, Order:=18)>
            Public Property RetailSalePrice As Decimal
            <DataMember(IsRequired:=True, Order:=19)>
            Public Property RetailSaleSumm As Decimal
            <DataMember(IsRequired:=True, Order:=20)>
            Public Property MTExpMethod As String = ""
            ''' <summary>
            ''' MinQty, MaxQty and DiffQty are filled only when MinQtys is not blank; otherwise they
            ''' stay 0.
            ''' </summary>
            Public Property MinQty As Decimal = 0
            Public Property DiffQty As Decimal = 0
            Public Property MaxQty As Decimal = 0
            Public Property OrderQty As Decimal = 0
            Public Property OrderComment As String = ""
            Public Property MTCodeCaption As String = ""
            Public Property StorageCaption As String = ""
            Public Property StorageAndCaption As String = ""
            Public Property GroupCaption As String = ""
            Public Property b2bPublished As Boolean = False

            ''' <summary>
            ''' Name is not used; the value comes from the cached material row for Source, and
            ''' Nothing is returned when no material was found for the MTID.
            ''' </summary>
            Public Overrides Function ReferenceValue(Name As String, Source As String) As Object
                If Me.Material IsNot Nothing Then
                    Return Me.Material.GetReferenceValue(Source)
                Else
                    Return Nothing
                End If
            End Function


            ''' <summary>
            ''' Raw extension text from EXTBODY; the constructor registers the Product extension
            ''' columns against this property in the schema.
            ''' </summary>
            Public Property Body As String = ""

            ''' <summary>
            ''' Stays Nothing unless parties are shown and the expense method is not "5".
            ''' </summary>
            Public Property IncomeDate As Date?
            Public Property PartyPartID As Integer
            Public Property PartyPartCode As String = ""
            Public Property PartyPartCaption As String = ""
            Public Property PartyPartTaxCode As String = ""
            Public Property DocNum As String = ""
            Public Property DocType As String = ""
            Public Property PartyBase As Guid
            Public Property PartyRow As Integer
            Public Property PartyCost As Decimal = 0
            Public Property PartyCostVAT As Decimal = 0
            Public Property Image As Byte()
            Public Property ImageExists As Boolean = False
            ''' <summary>
            ''' Looked up from the materials cache by MTID after MakeSQLCommand reloaded it;
            ''' ReferenceValue depends on it.
            ''' </summary>
            Public Property Material As MaterialsCacheRow
            Public Property DatabaseName As String = String.Empty

            Public Sub New(schema As QuataVik.Core.MetaData.ExtendableRowSchema)
                MyBase.New(schema)
            End Sub

        End Class
#End Region

        ''' <summary>
        ''' The schema is built once from the DataRow type plus the Product extension definition,
        ''' and every row in ProcessDataReaderRow shares it.
        ''' </summary>
        Public Sub New(BOS As BusinessObjectsServer)
            MyBase.New(BOS)
            Me.LockMode = LockReplacmentMode.RepeatableRead
            QntUnits = New Dictionary(Of String, String)
            MTGroups = New Dictionary(Of String, String)
            Storages = New Dictionary(Of String, String)
            Schema = New QuataVik.Core.MetaData.ExtendableRowSchema(GetType(DataRow))
            Schema.AddXMLColumns(BOS.MetaDataInfo.GetDocumentExtensionDefinition("Product"), "Body", "")
        End Sub


#Region "Fields"
        ''' <summary>
        ''' Ordinals are set in BeforeFillRows; some are set only under a flag, and
        ''' ProcessDataReaderRow reads those only under the same flag, so the two checks must stay
        ''' in step.
        ''' </summary>
        Private fMTIDOrdinal As Integer
        Private fMTCodeOrdinal As Integer
        Private fCaptionOrdinal As Integer
        Private fUnitOrdinal As Integer
        Private fExpMethodOrdinal As Integer
        Private fStorageOrdinal As Integer
        Private fExportedB2BOrdinal As Integer
        Private fGroupOrdinal As Integer
        Private fAccOrdinal As Integer
        Private fQtyOrdinal As Integer
        Private fCostSummOrdinal As Integer
        Private fCostVATSummOrdinal As Integer
        Private fMinQtyOrdinal As Integer
        Private fMaxQtyOrdinal As Integer
        Private fIncomeDateOrdinal As Integer
        Private fPartyPartIdOrdinal As Integer
        Private fPartyPartCodeOrdinal As Integer
        Private fPartyPartCaptionOrdinal As Integer
        Private fPartyPartTaxCodeOrdinal As Integer
        Private fDocNumOrdinal As Integer
        Private fDocTypeOrdinal As Integer
        Private fPartyCostOrdinal As Integer
        Private fPartyCostVATOrdinal As Integer
        Private fPartyBaseOrdinal As Integer
        Private fPartyRowOrdinal As Integer
        Private fMTBodyOrdinal As Integer
        ''' <summary>
        ''' Code-to-brief and code-to-caption lookups, refilled on each MakeSQLCommand and read per
        ''' row.
        ''' </summary>
        Private QntUnits As Dictionary(Of String, String)
        Private MTGroups As Dictionary(Of String, String)
        Private Storages As Dictionary(Of String, String)
        Private fImageLenOrdinal As Integer
#End Region

        ''' <summary>
        ''' The materials cache is reloaded first so that GetMaterialByID in ProcessDataReaderRow
        ''' sees the current materials.
        ''' </summary>
        Protected Overrides Function MakeSQLCommand() As SqlClient.SqlCommand
            Me.BOS.Cache.Materials().ReloadIfNecessary()

            Me.QntUnits.Clear()
            ' The field is replaced by the cache's code-to-brief dictionary, which
            ' ProcessDataReaderRow uses for UnitBrief.
            Me.QntUnits = Me.BOS.Cache.QntUnits().GetCodeBriefDictionary()

            ' Built only when the option is not "1", matching the per-row check; Dictionary.Add
            ' throws if the list holds the same code twice.
            If MTGroupCodeCaptionOption <> "1" Then
                Me.MTGroups.Clear()
                For Each gr In BOS.Cache.MTGroup().GetList("", True)
                    MTGroups.Add(gr.Code, gr.Caption)
                Next
            End If

            ' Same pattern as the group lookup: skipped for option "1", and a repeated storage
            ' code makes Add throw.
            If StorageCodeCaptionOption <> "1" Then
                Me.Storages.Clear()
                For Each storageItem In BOS.Cache.Storages().GetList()
                    Storages.Add(storageItem.Code, storageItem.Caption)
                Next
            End If

            ' The filter properties pass straight through; the remaining arguments are fixed for
            ' this report.
            Return Me.BOS.CS().CreateRSForMTAvailability(
                                    Me.AsOfDate,
                                    Me.Storage,
                                    Me.MaterialGroup,
                                    Me.MTID,
                                    Me.AccountCode,
                                    Me.ShowByDifferentAcc,
                                    Me.ShowByDifferentParties,
                                    Me.MinQtys,
                                    False, False, Guid.Empty,
                                    -1, Me.ShowAlsoBadRows, Me.PriceListType, Me.CurrCode)
        End Function

        ''' <summary>
        ''' GetOrdinal throws IndexOutOfRangeException for a missing column, so each flag checked
        ''' here must match what the command returned.
        ''' </summary>
        Protected Overrides Sub BeforeFillRows(reader As SqlDataReader)
            With reader
                Me.fMTIDOrdinal = .GetOrdinal("fMTID")
                Me.fMTCodeOrdinal = .GetOrdinal("fMTCODE")
                Me.fCaptionOrdinal = .GetOrdinal("fCAPTION")
                Me.fUnitOrdinal = .GetOrdinal("fUNIT")
                Me.fExpMethodOrdinal = .GetOrdinal("fEXPMETHOD")
                Me.fStorageOrdinal = .GetOrdinal("fSTORAGE")
                Me.fGroupOrdinal = .GetOrdinal("fGROUP")
                ' fACC is resolved only when rows are split by account.
                If Me.ShowByDifferentAcc Then
                    Me.fAccOrdinal = .GetOrdinal("fACC")
                End If
                Me.fQtyOrdinal = .GetOrdinal("QTY")
                Me.fCostSummOrdinal = .GetOrdinal("COSTSUMM")
                Me.fCostVATSummOrdinal = .GetOrdinal("COSTVATSUMM")
                Me.fImageLenOrdinal = .GetOrdinal("fIMAGELEN")

                ' The minimum and maximum columns are resolved only when a MinQtys selection was
                ' given.
                If Not String.IsNullOrWhiteSpace(Me.MinQtys) Then
                    Me.fMinQtyOrdinal = .GetOrdinal("fMINQTY")
                    Me.fMaxQtyOrdinal = .GetOrdinal("fMAXQTY")
                End If
                ' The party columns are resolved only when rows are split by party.
                If Me.ShowByDifferentParties Then
                    Me.fIncomeDateOrdinal = .GetOrdinal("INDATE")
                    Me.fPartyPartIdOrdinal = .GetOrdinal("PARTID")
                    Me.fPartyPartCodeOrdinal = .GetOrdinal("PARTYPARTCODE")
                    Me.fPartyPartCaptionOrdinal = .GetOrdinal("PARTYPARTCAPTION")
                    Me.fPartyPartTaxCodeOrdinal = .GetOrdinal("PARTYPARTTAXCODE")
                    Me.fDocNumOrdinal = .GetOrdinal("fDOCNUM")
                    Me.fDocTypeOrdinal = .GetOrdinal("fDOCTYPE")
                    Me.fPartyBaseOrdinal = .GetOrdinal("fPARTYBASE")
                    Me.fPartyRowOrdinal = .GetOrdinal("fPARTYROW")
                    Me.fPartyCostOrdinal = .GetOrdinal("fCOST")
                    Me.fPartyCostVATOrdinal = .GetOrdinal("fCOSTVAT")
                End If
                Me.fMTBodyOrdinal = .GetOrdinal("EXTBODY")
            End With
        End Sub

        ''' <summary>
        ''' GetString, GetInt32 and similar calls throw on DBNull, so every column read here except
        ''' fIMAGELEN, which is checked, must be non-null for the rows that read it.
        ''' </summary>
        Protected Overrides Sub ProcessDataReaderRow(reader As SqlDataReader)
            Dim row = New DataRow(Me.Schema)
            With row
                .MTID = reader.GetInt32(Me.fMTIDOrdinal)
                .MTCode = reader.GetString(Me.fMTCodeOrdinal)
                .Caption = reader.GetString(Me.fCaptionOrdinal)
                .DatabaseName = BOS.DatabaseName

                ' Example: code "A12 " and caption "Bolt" give "A12 - Bolt"; only the code is
                ' trimmed.
                If MTCodeCaptionOption = "2" Then
                    .MTCodeCaption = $"{ .MTCode.Trim() } - { .Caption }"
                End If
                .Unit = reader.GetString(Me.fUnitOrdinal)
                ' A unit code missing from the lookup leaves UnitBrief empty.
                If (Me.QntUnits.ContainsKey(.Unit)) Then
                    .UnitBrief = Me.QntUnits(.Unit)
                End If

                .MTExpMethod = reader.GetString(Me.fExpMethodOrdinal)
                .Storage = reader.GetString(Me.fStorageOrdinal)

                ' The option check keeps the lookup from being used when it was not rebuilt for
                ' this run.
                If (StorageCodeCaptionOption <> "1") AndAlso (Storages.ContainsKey(.Storage)) Then
                    .StorageCaption = Storages(.Storage)
                End If
                ' Example: storage "S1" with caption "Main" gives "S1 - Main"; if the code had no
                ' caption the result ends with " - ".
                If StorageCodeCaptionOption = "3" Then
                    .StorageAndCaption = $"{ .Storage.Trim() } - { .StorageCaption }"
                End If
                .Group = reader.GetString(Me.fGroupOrdinal)

                ' Example: group "G1 " with caption "Tools": option "2" keeps Group "G1 " and sets
                ' GroupCaption "Tools"; any other option except "1" turns Group into "G1 - Tools"
                ' and leaves GroupCaption empty.
                If (MTGroupCodeCaptionOption <> "1") AndAlso (Me.MTGroups.ContainsKey(.[Group])) Then
                    If MTGroupCodeCaptionOption = "2" Then
                        .GroupCaption = Me.MTGroups(.[Group])
                    Else
                        .[Group] = $"{ .[Group].Trim() } - { Me.MTGroups(.[Group]) }"
                    End If
                End If

                If Me.ShowByDifferentAcc Then
                    .MTAccCode = reader.GetString(Me.fAccOrdinal)
                End If

                ' Quantity is rounded to 4 places with RoundAs before any price or sum below is
                ' derived from it.
                .Quantity = QuataVik.Core.DecimalExtension.RoundAs(reader.GetDecimal(Me.fQtyOrdinal), 4)

                ' Example: COSTSUMM 100 and quantity 3 give Cost 33.3333; a zero quantity leaves
                ' Cost at 0 and avoids division by zero.
                If Me.ShowByDifferentParties Then
                    If .Quantity <> 0 Then
                        .Cost = QuataVik.Core.DecimalExtension.RoundAs(reader.GetDecimal(Me.fCostSummOrdinal) / .Quantity, 4)
                    End If
                End If
                ' CostSumma is rounded to 2 places, while CostVATSumm keeps the reader's value
                ' unrounded.
                .CostSumma = QuataVik.Core.DecimalExtension.RoundAs(reader.GetDecimal(Me.fCostSummOrdinal), 2)
                .CostVATSumm = reader.GetDecimal(Me.fCostVATSummOrdinal)
                ' Unrounded unit VAT cost, e.g. 120 / 4 = 30; zero quantity leaves it at 0.
                If .Quantity <> 0 Then
                    .CostVATPrice = .CostVATSumm / .Quantity
                End If

                ' A null or zero fIMAGELEN means no image; the image bytes themselves are not read
                ' here.
                If Not reader.IsDBNull(Me.fImageLenOrdinal) AndAlso reader.GetInt32(Me.fImageLenOrdinal) > 0 Then
                    .ImageExists = True
                Else
                    .ImageExists = False
                End If

                ' Price columns are looked up by name on every row, so a selected list whose
                ' column is absent throws; each sum is price times quantity rounded to 2 places,
                ' e.g. 2.5 * 4 = 10.00.
                For Each priceList In QuataVik.Core.StringExtension.SplitSelected(PriceListType)
                    Select Case priceList
                        Case "1"
                            .SalePrice = reader.GetDecimal(reader.GetOrdinal("MaxPrice_t1"))
                            .SaleSumm = QuataVik.Core.DecimalExtension.RoundAs(.SalePrice * .Quantity, 2)

                        Case "3"
                            .SalePriceCur = reader.GetDecimal(reader.GetOrdinal("MaxPrice_t3"))
                            .SaleSummCur = QuataVik.Core.DecimalExtension.RoundAs(.SalePriceCur * .Quantity, 2)
                            ' The currency code comes from the provider parameter, not from the
                            ' reader.
                            .CurrCode = CurrCode

                        Case "2"
                            .RetailSalePrice = reader.GetDecimal(reader.GetOrdinal("MaxPrice_t2"))
                            .RetailSaleSumm = QuataVik.Core.DecimalExtension.RoundAs(.RetailSalePrice * .Quantity, 2)
                    End Select
                Next
                ' DiffQty is quantity minus minimum, e.g. 7 - 10 = -3 when stock is below the
                ' minimum.
                If Not String.IsNullOrWhiteSpace(Me.MinQtys) Then
                    .MinQty = reader.GetDecimal(Me.fMinQtyOrdinal)
                    .MaxQty = reader.GetDecimal(Me.fMaxQtyOrdinal)
                    .DiffQty = .Quantity - .MinQty
                End If
                ' PartyBase and PartyRow are read for every party row, including expense method
                ' "5".
                If Me.ShowByDifferentParties Then
                    .PartyBase = reader.GetGuid(Me.fPartyBaseOrdinal)
                    .PartyRow = reader.GetInt32(Me.fPartyRowOrdinal)
                    ' For method "5" the party detail is blanked, PartyPartID becomes -1 and
                    ' PartyCost and PartyCostVAT stay 0, so those columns are not read.
                    If .MTExpMethod = "5" Then
                        .IncomeDate = Nothing
                        .PartyPartID = -1
                        .PartyPartCode = ""
                        .PartyPartCaption = ""
                        .PartyPartTaxCode = ""
                        .DocNum = ""
                        .DocType = ""
                    Else
                        .IncomeDate = reader.GetDateTime(Me.fIncomeDateOrdinal)
                        .PartyPartID = reader.GetInt32(Me.fPartyPartIdOrdinal)
                        .PartyPartCode = reader.GetString(Me.fPartyPartCodeOrdinal)
                        .PartyPartCaption = reader.GetString(Me.fPartyPartCaptionOrdinal)
                        .PartyPartTaxCode = reader.GetString(Me.fPartyPartTaxCodeOrdinal)
                        .DocNum = reader.GetString(Me.fDocNumOrdinal)
                        ' A document type byte of 0 gives an empty DocType; any other value goes
                        ' through DecodeDocType with False.
                        Dim docType = reader.GetByte(Me.fDocTypeOrdinal)
                        .DocType = If(docType = 0, "", DecodeDocType(docType, False))
                        .PartyCost = reader.GetDecimal(Me.fPartyCostOrdinal)
                        .PartyCostVAT = reader.GetDecimal(Me.fPartyCostVATOrdinal)
                    End If
                End If

                ' The extension text is stored as read, for the schema's extension columns.
                .Body = reader.GetString(Me.fMTBodyOrdinal)

                .Material = Me.BOS.Cache.Materials().GetMaterialByID(.MTID, False)

            End With
            ' The finished row is handed to the base class through AddRow.
            AddRow(row)
        End Sub



    End Class

End Namespace
