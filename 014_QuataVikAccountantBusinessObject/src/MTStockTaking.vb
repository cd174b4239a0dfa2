' Models a stock-taking count of materials. Header fields (storage, material group, and the names
' and positions of three commission members) go into the document body through FillBody and
' ParseBody. The list of counted materials lives in the MTSTOCKTAKINGLIST table: Load reads it and
' Store deletes and re-inserts it. Store first validates and resolves each row's material id from
' its code through the materials cache, then lets ProcessStoreMode decide whether to write, then
' rewrites the list and sets Summ before the base Store. In convert mode the list comes from the
' body, unknown materials are created, and the period and emptiness checks are skipped.
Imports QuataVik.Core
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.DXErrorProvider
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports System.Data.SqlClient
Imports QuataVik.Core.Exchange
Imports QuataVik.Accountant.BusinessObjects.Exchange

Public Class MTStockTaking
    Inherits Document

    Public Property Storage As String = String.Empty
    Public Property MTGroup As String = String.Empty
    Public Property CommissionHeadName As String = String.Empty
    Public Property CommissionMember1Name As String = String.Empty
    Public Property CommissionMember2Name As String = String.Empty
    Public Property CommissionHeadPosition As String = String.Empty
    Public Property CommissionMember1Position As String = String.Empty
    Public Property CommissionMember2Position As String = String.Empty
    ''' <summary>
    ''' Rows of the count. They are written to the body only by the converter path; otherwise they
    ''' persist in their own table, and their order here becomes fROWNUM on store.
    ''' </summary>
    Public Property MTList As New List(Of MTStockTakingSpecificationRow)

    ''' <summary>
    ''' An empty Guid means a new, unsaved document, so the other constructor skips Load.
    ''' </summary>
    Public Sub New(BOS As BusinessObjectsServer)
        Me.New(BOS, Guid.Empty)
    End Sub

    ''' <summary>
    ''' CheckDBCacheRelevance is set after any Load; the row validator ValidateCode reads it through
    ''' row.PO when it checks a material.
    ''' </summary>
    Public Sub New(bos As BusinessObjectsServer, isn As Guid)
        MyBase.New(bos, True, "")
        If isn <> Guid.Empty Then
            Load(isn)
        End If
        CheckDBCacheRelevance = True
    End Sub

    ''' <summary>
    ''' Only header strings are written. The key names must match those read in ParseBody, or the
    ''' values come back wrong on reload.
    ''' </summary>
    Protected Overrides Sub FillBody(bodyWriter As QuataVik.Core.DocumentBodyWriter)
        With bodyWriter
            .WriteString("Storage", Storage)
            .WriteString("MTGroup", MTGroup)
            .WriteString("CommissionHeadName", CommissionHeadName)
            .WriteString("CommissionMember1Name", CommissionMember1Name)
            .WriteString("CommissionMember2Name", CommissionMember2Name)
            .WriteString("CommissionHeadPosition", CommissionHeadPosition)
            .WriteString("CommissionMember1Position", CommissionMember1Position)
            .WriteString("CommissionMember2Position", CommissionMember2Position)
        End With
    End Sub

    Protected Overrides Sub ParseBody(bodyReader As QuataVik.Core.DocumentBodyReader)
        With bodyReader
            Storage = .GetString("Storage")
            MTGroup = .GetString("MTGroup")
            CommissionHeadName = .GetString("CommissionHeadName")
            CommissionMember1Name = .GetString("CommissionMember1Name")
            CommissionMember2Name = .GetString("CommissionMember2Name")
            CommissionHeadPosition = .GetString("CommissionHeadPosition")
            CommissionMember1Position = .GetString("CommissionMember1Position")
            CommissionMember2Position = .GetString("CommissionMember2Position")

            'Для конвертации
            If (BOS.ConvertMode) Then
                ' Each row is built with this document as owner, the same way Load and Clone build
                ' rows.
                MTList = .GetList("MTList", Function() New MTStockTakingSpecificationRow(Me))

                ' Rows from the body are renumbered by position, so three rows get 0, 1 and 2
                ' whatever numbers they carried.
                Dim RowNum As Int16 = 0
                For Each row In MTList
                    row.RowNum = RowNum
                    RowNum += 1
                Next
            End If
        End With
    End Sub

    ''' <summary>
    ''' The base Load runs first and may fill MTList through ParseBody in convert mode. The table
    ''' query runs only when the list is still empty, so rows are not added twice.
    ''' </summary>
    Public Overrides Sub Load(isn As Guid)
        MyBase.Load(isn)
        If MTList.Count = 0 Then
            Using cmd As New SqlCommand
                cmd.Connection = BOS.Connection
                ' The inner joins drop any list row whose material or unit is missing from
                ' MATERIALS or QNTUNIT. ORDER BY fROWNUM restores the order Store wrote.
                cmd.CommandText = " SELECT   LIST.fMTID , LIST.fACCQUANTITY, LIST.fACTUALQUANTITY, LIST.fVARIANCEQUANTITY , LIST.fACCSUMMA, LIST.fACTUALSUMMA , LIST.fROWNUM , MT.fMTCODE, MT.fCAPTION AS fMTNAME, MT.fFULLCAPTION , QNTUNIT.fFRACTION AS fUNITFRACTION, QNTUNIT.fBRIEF AS fUNITBRIEF " +
                                  " FROM MTSTOCKTAKINGLIST AS LIST " +
                                  "        INNER JOIN MATERIALS AS MT " +
                                  "                ON (LIST.fMTID = MT.fMTID) " +
                                  "        INNER JOIN QNTUNIT " +
                                  "                ON (QNTUNIT.fCODE = MT.fUNIT) " +
                                  " WHERE fISN = @ISN  ORDER BY fROWNUM "

                With cmd.Parameters
                    .Add("@ISN", SqlDbType.UniqueIdentifier).Value = isn
                End With

                Using reader = cmd.ExecuteReader()
                    ' Column ordinals are resolved once, before the loop, and reused for every
                    ' row.
                    Dim indexMTID As Integer = reader.GetOrdinal("fMTID")
                    Dim indexMTName As Integer = reader.GetOrdinal("fMTNAME")
                    Dim indexFullName As Integer = reader.GetOrdinal("fFULLCAPTION")
                    Dim indexUnitBrief As Integer = reader.GetOrdinal("fUNITBRIEF")
                    Dim indexAccQTY As Integer = reader.GetOrdinal("fACCQUANTITY")
                    Dim indexActualQTY As Integer = reader.GetOrdinal("fACTUALQUANTITY")
                    Dim indexVarianceQTY As Integer = reader.GetOrdinal("fVARIANCEQUANTITY")
                    Dim indexAccSumm As Integer = reader.GetOrdinal("fACCSUMMA")
                    Dim indexActualSumma As Integer = reader.GetOrdinal("fACTUALSUMMA")
                    Dim indexRowNum As Integer = reader.GetOrdinal("fROWNUM")
                    Dim indexMTCode As Integer = reader.GetOrdinal("fMTCODE")
                    Dim indexFraction As Integer = reader.GetOrdinal("fUNITFRACTION")

                    Dim row As MTStockTakingSpecificationRow
                    While reader.Read()
                        row = New MTStockTakingSpecificationRow(Me)

                        ' The typed getters expect non-null values matching each column's SQL
                        ' type. fROWNUM is read as Int16 because Store writes it as SmallInt.
                        row.MTID = reader.GetInt32(indexMTID)
                        row.MTName = reader.GetString(indexMTName)
                        row.FullName = reader.GetString(indexFullName)
                        row.UnitBrief = reader.GetString(indexUnitBrief)
                        row.AccQuantity = reader.GetDecimal(indexAccQTY)
                        row.ActualQuantity = reader.GetDecimal(indexActualQTY)
                        row.VarianceQuantity = reader.GetDecimal(indexVarianceQTY)
                        row.AccSumma = reader.GetDecimal(indexAccSumm)
                        row.ActualSumma = reader.GetDecimal(indexActualSumma)
                        row.RowNum = reader.GetInt16(indexRowNum)
                        row.MTCode = reader.GetString(indexMTCode)
                        ' The unit's fraction flag is copied to the row so ValidateActualQuantity
                        ' can reject fractional counts of whole-unit materials.
                        row.UnitFraction = reader.GetBoolean(indexFraction)

                        MTList.Add(row)
                    End While
                End Using

            End Using
        End If
    End Sub

    Public Overrides Sub Store(sr As StoreRequest)
        RemoveIllegalChars()
        If (Not BOS.ConvertMode) Then
            ' Outside convert mode the document date must fall in a working period. Drafts are
            ' exempt only from the two emptiness checks below.
            BOS.CS.CheckWorkingPeriod(DocDate, True, "Date")
            If Not sr.MakeDraft Then
                If MTList.Count = 0 Then
                    Throw New ASException(String.Format(QuataVik.Core.Resources.NamedListIsEpmty, QuataVik.Core.Resources.ItemList), "MTList")
                End If

                If String.IsNullOrWhiteSpace(Storage) Then
                    Throw New ASException(String.Format(QuataVik.Core.Resources.FieldIsEmpty, QuataVik.Core.Resources.Storage), "Storage")
                End If
            End If
        End If

        ' Both caches are refreshed before the per-row lookups below.
        BOS.Cache.Materials.ReloadIfNecessary()
        BOS.Cache.QntUnits.ReloadIfNecessary()

        Dim MTDoc As New Material(BOS)
        Dim MT As MaterialsCacheRow = Nothing
        Dim QntUnit As QntUnitsRow = Nothing

        For Each row As MTStockTakingSpecificationRow In MTList
            ' A result of -1 is treated as "material not found"; it matches the row's default
            ' MTID.
            row.MTID = modDocs.GetMaterialIdFromCode(BOS, row.MTCode, MT, False)
            If (BOS.ConvertMode) AndAlso (row.MTID = -1) Then
                ' In convert mode a missing material is created from the row's code and name. The
                ' cache is reloaded so later rows with the same code find it, and the fraction
                ' flag comes from the new material.
                row.MTID = modDocs.GetNewMaterialDocument(BOS, row.MTCode, row.MTName, "", MTDoc)
                BOS.Cache.Materials.ReloadIfNecessary()
                row.UnitFraction = MTDoc.UnitFraction
            ElseIf MT IsNot Nothing Then
                ' Otherwise the fraction flag follows the material's unit. If the unit is not in
                ' the cache, the row keeps its previous flag.
                QntUnit = BOS.Cache.QntUnits.GetQntUnitByCode(MT.Unit, False)
                If (QntUnit IsNot Nothing) Then
                    row.UnitFraction = QntUnit.Fraction
                End If
            End If
        Next

        If (Not BOS.ConvertMode) Then
            ' Row validation runs the validators registered in the nested class's shared
            ' constructor. The converter skips it.
            DocumentGridRow.ValidateList(Of MTStockTakingSpecificationRow)(MTList, Nothing, False)
        End If

        ' When ProcessStoreMode returns True, Store ends here: the list table is not touched, Summ
        ' is not recomputed and the base Store is not called.
        If ProcessStoreMode(sr) Then Return

        'Если коммит и док уже сохранен ранее то сперва удаление л.ч.
        If Me.StoredInDb Then
            ' An already stored document has its old rows removed first, so edited or removed rows
            ' do not linger next to the new ones.
            DeleteMTStockTakingList()
        End If

        'Заполенение л.ч.
        If MTList.Count Then
            ' Row numbers are assigned from list position, not from row.RowNum. Three rows are
            ' stored as 0, 1 and 2.
            Dim RowNum As Int16 = 0
            For Each Row As MTStockTakingSpecificationRow In MTList

                Using cmd As New SqlCommand
                    cmd.Connection = BOS.Connection
                    cmd.CommandType = System.Data.CommandType.StoredProcedure
                    cmd.CommandText = "asp_addMTStockTakingList"
                    With cmd.Parameters
                        .Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                        .Add("@MTID", SqlDbType.Int).Value = Row.MTID
                        ' Quantities and sums are sent as Money, the parameter type the stored
                        ' procedure is called with here.
                        .Add("@AccQuantity", SqlDbType.Money).Value = Row.AccQuantity
                        .Add("@ActualQuantity", SqlDbType.Money).Value = Row.ActualQuantity
                        .Add("@VarianceQuantity", SqlDbType.Money).Value = Row.VarianceQuantity
                        .Add("@AccSumma", SqlDbType.Money).Value = Row.AccSumma
                        .Add("@ActualSumma", SqlDbType.Money).Value = Row.ActualSumma
                        .Add("@RowNum", SqlDbType.SmallInt).Value = RowNum
                        RowNum += 1
                    End With

                    cmd.ExecuteNonQuery()
                End Using

            Next
        End If

        ' Summ is set before the base Store so the base call sees the current total.
        Summ = CalcMTListSumm()

        MyBase.Store(sr)
    End Sub

    ''' <summary>
    ''' Sums ActualSumma over all rows. Rows of 100.50 and 20 give 120.50; an empty list gives 0.
    ''' </summary>
    Private Function CalcMTListSumm() As Decimal

        Dim result As Decimal = 0.0
        For Each row In MTList
            result += row.ActualSumma
        Next
        Return result

    End Function
    ''' <summary>
    ''' The list rows are deleted only on a full delete; otherwise they stay in the table with the
    ''' document.
    ''' </summary>
    Public Overrides Sub Delete(Optional fullDelete As Boolean = False)
        If (fullDelete) Then
            DeleteMTStockTakingList()
        End If

        MyBase.Delete(fullDelete)
    End Sub

    ''' <summary>
    ''' Builds the copy through the Guid.Empty constructor, so it has no stored identity. DocNum is
    ''' not copied.
    ''' </summary>
    Friend Overrides Function Clone() As Document

        Dim retVal As New MTStockTaking(BOS)
        retVal.DocDate = Me.DocDate
        retVal.Storage = Me.Storage
        retVal.MTGroup = Me.MTGroup
        retVal.Comment = Me.Comment

        retVal.CommissionHeadName = Me.CommissionHeadName
        retVal.CommissionHeadPosition = Me.CommissionHeadPosition
        retVal.CommissionMember1Name = Me.CommissionMember1Name
        retVal.CommissionMember1Position = Me.CommissionMember1Position
        retVal.CommissionMember2Name = Me.CommissionMember2Name
        retVal.CommissionMember2Position = Me.CommissionMember2Position

        For Each row As MTStockTakingSpecificationRow In Me.MTList
            Dim newSpec As New MTStockTakingSpecificationRow(retVal)
            ' Each row copies its values into a new row owned by the copy, not by this document.
            row.Clone(newSpec)
            retVal.MTList.Add(newSpec)
        Next
        Return retVal

    End Function

    ''' <summary>
    ''' Removes every list row for this document's ISN. Store calls it before re-inserting rows, and
    ''' Delete calls it on a full delete.
    ''' </summary>
    Private Sub DeleteMTStockTakingList()
        Using cmd As New SqlCommand
            cmd.Connection = BOS.Connection
            cmd.CommandType = System.Data.CommandType.StoredProcedure
            cmd.CommandText = "asp_deleteMTStockTakingList"
            With cmd.Parameters
                .Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
            End With

            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Produces one exchange object. Only the material code identifies each row; MTID, names and
    ''' RowNum are not exported.
    ''' </summary>
    Public Overrides Function PrepareToExport() As ExchangeBase()
        Dim retVal As New QuataVik.Accountant.BusinessObjects.Exchange.MTStockTaking

        With retVal
            .DocumentNumber = DocNum
            .DocumentDate = DocDate
            .Storage = Storage
            .MTGroup = MTGroup
            .Comment = Comment

            .CommissionHeadName = CommissionHeadName
            .CommissionHeadPosition = CommissionHeadPosition
            .CommissionMember1Name = CommissionMember1Name
            .CommissionMember1Position = CommissionMember1Position
            .CommissionMember2Name = CommissionMember2Name
            .CommissionMember2Position = CommissionMember2Position

            .Specification = New List(Of QuataVik.Accountant.BusinessObjects.Exchange.MTStockTakingSpecificationRow)
            Dim specRow As QuataVik.Accountant.BusinessObjects.Exchange.MTStockTakingSpecificationRow

            For Each row As MTStockTakingSpecificationRow In MTList
                specRow = New QuataVik.Accountant.BusinessObjects.Exchange.MTStockTakingSpecificationRow

                specRow.MTCode = row.MTCode
                ' The book quantity and sum (Acc*) map to the exchange's Estimated* fields.
                specRow.EstimatedQuantity = row.AccQuantity
                specRow.ActualQuantity = row.ActualQuantity
                specRow.VarianceQuantity = row.VarianceQuantity
                specRow.EstimatedAmount = row.AccSumma
                specRow.ActualAmount = row.ActualSumma
                .Specification.Add(specRow)
            Next

            ' IsDraft comes from IsDraftOrDeleted, so a deleted document is also exported as a
            ' draft.
            .IsDraft = Me.IsDraftOrDeleted
            .IsDeleted = Me.IsDeleted
        End With

        Return New ExchangeBase() {retVal}
    End Function

    ''' <summary>
    ''' One counted material. Its three validated properties are registered in the shared
    ''' constructor.
    ''' </summary>
    Public Class MTStockTakingSpecificationRow
        Inherits DocumentGridRow

        <DocumentGridColumnAttribute("Code")>
        Public Property MTCode() As String
            Get
                Return _mtCode
            End Get
            Set(ByVal Value As String)
                ' The validation bit is reset only when the value actually changes. ActualQuantity
                ' and ActualSumma follow the same pattern.
                If _mtCode <> Value Then
                    ResetForceValidationBit(NameOf(MTCode))
                    _mtCode = Value
                End If
            End Set
        End Property
        Dim _mtCode As String = String.Empty

        <DocumentGridColumnAttribute("MTID")>
        Public Property MTID() As Integer = -1
        <DocumentGridColumnAttribute("RowNum")>
        Public Property RowNum() As Int16
        <DocumentGridColumnAttribute("AccQTY")>
        Public Property AccQuantity() As Decimal

        <DocumentGridColumnAttribute("ActualQTY")>
        Public Property ActualQuantity() As Decimal
            Get
                Return _actualQuantity
            End Get
            Set(ByVal Value As Decimal)
                If _actualQuantity <> Value Then
                    ResetForceValidationBit(NameOf(ActualQuantity))
                    _actualQuantity = Value
                End If
            End Set
        End Property

        Dim _actualQuantity As Decimal = 0.0

        <DocumentGridColumnAttribute("VarianceQTY")>
        Public Property VarianceQuantity() As Decimal
        <DocumentGridColumnAttribute("AccSumm")>
        Public Property AccSumma() As Decimal
        <DocumentGridColumnAttribute("ActualSumma")>
        Public Property ActualSumma() As Decimal
            Get
                Return _actualSum
            End Get
            Set(ByVal Value As Decimal)
                If _actualSum <> Value Then
                    ResetForceValidationBit(NameOf(ActualSumma))
                    _actualSum = Value
                End If
            End Set
        End Property
        Dim _actualSum As Decimal = 0.0

        ''' <summary>
        ''' True when the material's unit allows fractional quantities. Load and Store set it from
        ''' the unit.
        ''' </summary>
        Public Property UnitFraction As Boolean = False
        Public Property MTName As String = String.Empty
        Public Property FullName As String = String.Empty
        Public Property UnitBrief As String = String.Empty
        Public Property UserAdd As Boolean = False

        Sub New(po As PersistableObject)
            MyBase.New(po)
        End Sub

        ''' <summary>
        ''' Stops after a critical empty-code error, so a blank code never reaches the material
        ''' lookup.
        ''' </summary>
        Private Shared Sub ValidateCode(row As MTStockTakingSpecificationRow, info As ErrorInfo)
            PropertyValidators.EmptyStringValidate(row.MTCode, info, QuataVik.Core.Resources.Code)
            If info.ErrorType = ErrorType.Critical Then Return
            PropertyValidator.ValidateMaterial(row.PO.BOSBase, row.MTCode, info, row.PO.CheckDBCacheRelevance)
        End Sub

        Private Shared Sub ValidateActualQuantity(row As MTStockTakingSpecificationRow, info As ErrorInfo)
            PropertyValidators.NonNegativeValidate(row.ActualQuantity, info, QuataVik.Core.Resources.ActualQTY)
            ' Fix drops the fractional part. For a unit without fractions, 2.5 differs from 2 and
            ' fails, while 3.0 passes. This message replaces any error the non-negative check set.
            If Not row.UnitFraction AndAlso row.ActualQuantity <> Fix(row.ActualQuantity) Then
                info.ErrorType = ErrorType.Critical
                info.ErrorText = String.Format(Resources.Resources.MTQntUnitHavntFractionalPart, row.MTCode)
            End If
        End Sub

        Private Shared Sub ValidateActualSumm(row As MTStockTakingSpecificationRow, info As ErrorInfo)
            PropertyValidators.NonNegativeValidate(row.ActualSumma, info, QuataVik.Core.Resources.ActualSumm)
        End Sub

        ''' <summary>
        ''' Runs once per type and ties each property name to its validator. Properties not listed
        ''' here are not validated.
        ''' </summary>
        Shared Sub New()
            DocumentGridRow.RegisterPropertyValidators(GetType(MTStockTakingSpecificationRow), True,
                New Dictionary(Of String, Action(Of DocumentGridRow, ErrorInfo)) From {
                    {NameOf(MTCode), Sub(row As DocumentGridRow, info As ErrorInfo) ValidateCode(DirectCast(row, MTStockTakingSpecificationRow), info)},
                    {NameOf(ActualQuantity), Sub(row As DocumentGridRow, info As ErrorInfo) ValidateActualQuantity(DirectCast(row, MTStockTakingSpecificationRow), info)},
                    {NameOf(ActualSumma), Sub(row As DocumentGridRow, info As ErrorInfo) ValidateActualSumm(DirectCast(row, MTStockTakingSpecificationRow), info)}
                })
        End Sub
    End Class
End Class
