' Keeps a reconciliation document in the database: header values go through the base document
' body, and its two line lists go through stored procedures keyed by the document ISN. Load lets
' the base class read the header first, then fills OurCalcsList and ReconcilationAccountsList from
' two separate readers. Store checks and validates first, then lets ProcessStoreMode end the call
' early. Otherwise it deletes any stored lines, reinserts both lists with fresh row numbers, and
' calls the base Store last. Partner code and ID are converted in both directions, and
' PrepareToExport builds one exchange document holding the lines and the attachments.
Imports System.Data.SqlClient
Imports QuataVik.Core
Imports QuataVik.Core.Attachments
Imports QuataVik.Core.Exchange
Imports QuataVik.Accountant.BusinessObjects.Exchange


Partial Public Class Reconciliation
    Inherits Document

#Region "Properties"

    ''' <summary>
    ''' Not written to the document body; it is filled from PartnerID by GettingCodesFromIdentifiers
    ''' and turned back into an ID by GettingIdentifiersFromCodes.
    ''' </summary>
    Public Property PartnerCode As String = ""
    Public Property PeriodStart As Nullable(Of Date)
    Public Property PeriodEnd As Nullable(Of Date)
    Public Property Exclude As Boolean = False
    Public Property OurStartRem As Decimal = 0
    Public Property OurEndRem As Decimal = 0
    Public Property OurVarianceSumm As Decimal = 0

    Public Property OurCalcsList As New List(Of ReconcilationSpecificationRow)
    ''' <summary>
    ''' Has no initializer, so it is Nothing unless assigned; Load and Store here neither read nor
    ''' write it, and Clone hands the same list instance to the copy.
    ''' </summary>
    Public Property PartnerCalcsList As List(Of ReconcilationSpecificationRow)

    Public Property ReconcilationAccountsList As New List(Of ReconcilationAccountSpecificationRow)

#End Region


    Public Sub New(ByVal BOS As BusinessObjectsServer)
        ' Guid.Empty makes the other constructor skip Load, so this builds a new, unsaved
        ' document.
        Me.New(BOS, Guid.Empty)
    End Sub
    Public Sub New(ByVal BOS As BusinessObjectsServer, mISN As Guid)
        MyBase.New(BOS, True, "")

        If mISN <> Guid.Empty Then
            Load(mISN)
        End If
    End Sub



#Region "Read / Write"

    ''' <summary>
    ''' Only the period, the exclusion flag and the three remainder sums go into the body; the keys
    ''' must match the ones ParseBody reads.
    ''' </summary>
    Protected Overrides Sub FillBody(ByVal bodyWriter As DocumentBodyWriter)
        bodyWriter.WriteDate("PeriodStart", PeriodStart)
        bodyWriter.WriteDate("PeriodEnd", PeriodEnd)

        bodyWriter.WriteBoolean("Exclude", [Exclude])

        bodyWriter.WriteDecimal("OurStartRem", OurStartRem)
        bodyWriter.WriteDecimal("OurEndRem", OurEndRem)
        bodyWriter.WriteDecimal("OurVarianceSumm", OurVarianceSumm)
    End Sub

    ''' <summary>
    ''' Reads the same six keys FillBody writes; a renamed key on one side only would leave that
    ''' property unfilled on load.
    ''' </summary>
    Protected Overrides Sub ParseBody(ByVal bodyReader As DocumentBodyReader)
        With bodyReader
            PeriodStart = .GetDate("PeriodStart")
            PeriodEnd = .GetDate("PeriodEnd")

            [Exclude] = .GetBoolean("Exclude")

            OurStartRem = .GetDecimal("OurStartRem")
            OurEndRem = .GetDecimal("OurEndRem")
            OurVarianceSumm = .GetDecimal("OurVarianceSumm")
        End With
    End Sub


#End Region


#Region "GetCodesFromIDs"

    Protected Overrides Sub GettingCodesFromIdentifiers()
        Dim d As Partner = Nothing

        ' The partner object returned through d is not needed when only the code is wanted.
        PartnerCode = GetPartnerCodeFromPartnerID(BOS, Me.PartnerID, d)
    End Sub

    Protected Overrides Sub GettingIdentifiersFromCodes()
        Dim d As Partner = Nothing

        Me.PartnerID = GetPartnerIDFromPartnerCode(BOS, Me.PartnerCode, d)
        ' The name is cleared first, so when the code resolves to no partner, a name left from an
        ' earlier partner does not remain.
        Me.PartnerName = ""
        If d IsNot Nothing Then Me.PartnerName = d.Caption
    End Sub

#End Region


#Region "LoadStore"

    Public Overrides Sub Load(mISN As Guid)
        MyBase.Load(mISN)

        ' Lines are read only while both lists are empty, so calling Load on an instance that
        ' already holds rows does not append them a second time.
        If OurCalcsList.Count = 0 AndAlso ReconcilationAccountsList.Count = 0 Then
            Dim obj As ReconcilationSpecificationRow
            Dim obj2 As ReconcilationAccountSpecificationRow
            Dim col1, col2, col3, col4, col5, col6, col7, col8, col9, col10, col11 As Integer

            'table selection
            Using cmd As New SqlCommand
                cmd.Connection = BOS.Connection
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "asp_LoadReconciliationCalcsList"

                With cmd
                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = mISN

                    Using dr = .ExecuteReader
                        With dr
                            ' Ordinals are looked up once per reader; the col variables are shared
                            ' by both readers and reassigned for the second.
                            col7 = .GetOrdinal("fTYPE")
                            col1 = .GetOrdinal("fROWNUM")
                            col2 = .GetOrdinal("fDATE")
                            col5 = .GetOrdinal("fBASEDOCISN")
                            col4 = .GetOrdinal("fBASEDOCDESCR")
                            col11 = .GetOrdinal("fTRANSCOMMENT")
                            col9 = .GetOrdinal("fDBSUMM")
                            col10 = .GetOrdinal("fCRSUMM")

                            Do While .Read
                                ' Only rows whose fTYPE is "1" become our lines; rows of any other
                                ' type in this result set are skipped.
                                If .GetString(col7) = "1" Then
                                    obj = New ReconcilationSpecificationRow(Me)
                                    obj.Type = "1"
                                    ' GetInt16 needs a smallint column; a wider integer type would
                                    ' raise a cast error here.
                                    obj.RowNum = .GetInt16(col1)
                                    obj.Date = .GetDateTime(col2)
                                    obj.BaseDocISN = .GetGuid(col5)
                                    obj.BaseDocDescr = .GetString(col4)
                                    obj.TransactionComment = .GetString(col11)
                                    obj.DBSumm = .GetDecimal(col9)
                                    obj.CRSumm = .GetDecimal(col10)

                                    OurCalcsList.Add(obj)
                                End If
                            Loop
                        End With
                    End Using
                End With
            End Using

            'table selection
            Using cmd As New SqlCommand
                cmd.Connection = BOS.Connection
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "asp_LoadReconciliationAccList"

                With cmd
                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = mISN

                    Using dr = .ExecuteReader
                        With dr
                            col7 = .GetOrdinal("fTYPE")
                            col1 = .GetOrdinal("fROWNUM")
                            col3 = .GetOrdinal("fACCOUNT")
                            col6 = .GetOrdinal("fCAPTION")
                            col8 = .GetOrdinal("fDBREM")
                            col9 = .GetOrdinal("fCRREM")

                            Do While .Read
                                obj2 = New ReconcilationAccountSpecificationRow(Me)
                                ' Unlike the first reader, every row is kept, whatever its type.
                                obj2.AccType = .GetString(col7)
                                obj2.RowNum = .GetInt16(col1)
                                obj2.Account = .GetString(col3)
                                obj2.AccountCaption = .GetString(col6)
                                obj2.DBRem = .GetDecimal(col8)
                                obj2.CRRem = .GetDecimal(col9)

                                ReconcilationAccountsList.Add(obj2)
                            Loop
                        End With
                    End Using
                End With
            End Using
        End If
    End Sub

    Public Overrides Sub Store(sr As StoreRequest)
        Dim RowNum As Int16


        ' Text cleanup and the working-period check on DocDate run before the empty-list check and
        ' row validation.
        RemoveIllegalChars()
        BOS.Cs.CheckWorkingPeriod(Me.DocDate, True, "Date")

        ' A final save needs at least one line in either list; a draft may be stored with both
        ' lists empty.
        If Not sr.MakeDraft AndAlso Me.ReconcilationAccountsList.Count = 0 AndAlso OurCalcsList.Count = 0 Then Throw New ASException(String.Format(Core.Resources.NamedListIsEpmty, Core.Resources.ItemList), "OurCalcsList")


        ' Both lists are validated before ProcessStoreMode and before any delete or insert touches
        ' the database.
        DocumentGridRow.ValidateList(OurCalcsList, Nothing, Nothing)
        DocumentGridRow.ValidateList(ReconcilationAccountsList, Nothing, Nothing)


        ' When ProcessStoreMode returns True, Store ends here: no lines are written and the base
        ' Store is not called.
        If ProcessStoreMode(sr) Then Exit Sub


        If StoredInDb Then
            ' Stored lines are replaced, not merged: all of them are deleted and the current lists
            ' are inserted again.
            DeleteDocumentList()
        End If
        ' An order number is assigned to a new document, or again when the date has changed since
        ' it was loaded.
        If Not StoredInDb OrElse Me.DocDate <> OldDocDate Then
            Me.DocOrderNum = GetDocOrderNum()
        End If


        ' Stored row numbers are list positions counted from zero, not the RowNum values read by
        ' Load; three lines are stored as 0, 1 and 2.
        RowNum = 0

        If OurCalcsList.Count > 0 Then
            'New row addition to table

            Using cmd As New SqlCommand
                With cmd
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_addReconciliationCalcsList"
                    ' The parameters are created once, and only their values change for each row;
                    ' one ExecuteNonQuery runs per line.
                    .Parameters.Add("@Type", SqlDbType.Char, 1)
                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                    .Parameters.Add("@BASEDOCISN", SqlDbType.UniqueIdentifier)
                    .Parameters.Add("@RowNum", SqlDbType.SmallInt)
                    .Parameters.Add("@Date", SqlDbType.SmallDateTime)
                    ' Description and comment are sent as NVarChar(50) parameters.
                    .Parameters.Add("@BaseDocDescr", SqlDbType.NVarChar, 50)
                    .Parameters.Add("@TransComment", SqlDbType.NVarChar, 50)
                    .Parameters.Add("@DBSumm", SqlDbType.Money)
                    .Parameters.Add("@CRSumm", SqlDbType.Money)


                    For Each row As ReconcilationSpecificationRow In OurCalcsList
                        .Parameters("@Type").Value = row.Type
                        .Parameters("@BASEDOCISN").Value = row.BaseDocISN
                        .Parameters("@Date").Value = row.Date
                        .Parameters("@BaseDocDescr").Value = row.BaseDocDescr
                        .Parameters("@TransComment").Value = row.TransactionComment
                        .Parameters("@DBSumm").Value = row.DBSumm
                        .Parameters("@CRSumm").Value = row.CRSumm
                        .Parameters("@RowNum").Value = RowNum
                        RowNum += 1
                        .ExecuteNonQuery()
                    Next
                End With
            End Using
        End If

        ' Numbering starts again at zero for the account list.
        RowNum = 0

        If ReconcilationAccountsList.Count > 0 Then
            'New row addition to table

            Using cmd As New SqlCommand
                With cmd
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_addReconciliationAccList"
                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                    .Parameters.Add("@RowNum", SqlDbType.SmallInt)
                    ' Account codes are sent as NVarChar(12).
                    .Parameters.Add("@Account", SqlDbType.NVarChar, 12)
                    .Parameters.Add("@Type", SqlDbType.Char, 1)
                    .Parameters.Add("@DBRem", SqlDbType.Money)
                    .Parameters.Add("@CRRem", SqlDbType.Money)


                    For Each row As ReconcilationAccountSpecificationRow In ReconcilationAccountsList
                        .Parameters("@Account").Value = row.Account
                        .Parameters("@Type").Value = row.AccType
                        .Parameters("@DBRem").Value = row.DBRem
                        .Parameters("@CRRem").Value = row.CRRem
                        .Parameters("@RowNum").Value = RowNum
                        RowNum += 1
                        .ExecuteNonQuery()
                    Next
                End With
            End Using
        End If


        ' The base Store runs only after both lists have been written.
        MyBase.Store(sr)
    End Sub

    Protected Overridable Sub DeleteDocumentList()
        Using cmd As New SqlCommand

            cmd.Connection = BOS.Connection
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "asp_deleteReconciliationCalcsList"

            With cmd
                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = Me.ISN
                .ExecuteNonQuery()

                .CommandText = "asp_deleteReconciliationAccList"
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

#End Region


    ''' <summary>
    ''' The copy is built without an ISN, so it is a new unsaved document that carries over the
    ''' header values and copies of the lines, each row belonging to the copy.
    ''' </summary>
    Friend Overrides Function Clone() As Document
        ' PartnerCalcsList is assigned by reference, so the copy and the original share one list
        ' object.
        Dim res As New Reconciliation(Me.BOS) With {.DocDate = DocDate, .CurrCode = CurrCode,
            .PartnerCode = PartnerCode,
            .PeriodStart = PeriodStart,
            .PeriodEnd = PeriodEnd,
            .Comment = Comment,
            .Exclude = Exclude,
            .OurStartRem = OurStartRem,
            .OurEndRem = OurEndRem,
            .OurVarianceSumm = OurVarianceSumm,
            .PartnerCalcsList = PartnerCalcsList}
        For Each Row In OurCalcsList
            Dim NewRow As New ReconcilationSpecificationRow(res)
            ' Row.Clone fills NewRow, which was created with res as its owner.
            Row.Clone(NewRow)
            res.OurCalcsList.Add(NewRow)
        Next
        For Each Row In ReconcilationAccountsList
            Dim NewRow As New ReconcilationAccountSpecificationRow(res)
            Row.Clone(NewRow)
            res.ReconcilationAccountsList.Add(NewRow)
        Next
        Return res
    End Function


#Region "Import & Export"


    ''' <summary>
    ''' Returns a one-element array; row numbers and account captions are not put into the exchange
    ''' rows.
    ''' </summary>
    Public Overrides Function PrepareToExport() As ExchangeBase()
        Dim doc As New QuataVik.Accountant.BusinessObjects.Exchange.Reconciliation()
        Dim row As QuataVik.Accountant.BusinessObjects.Exchange.ReconcilationSpecificationRow
        Dim row2 As QuataVik.Accountant.BusinessObjects.Exchange.ReconcilationAccountSpecificationRow

        'описание основного документа 
        With doc
            .DocumentNumber = Me.DocNum
            .DocumentDate = Me.DocDate
            .Comment = Me.Comment
            .CurrencyCode = Me.CurrCode

            .PeriodStartDate = Me.PeriodStart
            .PeriodEndDate = Me.PeriodEnd

            .PartnerCode = Me.PartnerCode

            .OurStartRem = Me.OurStartRem
            .OurEndRem = Me.OurEndRem
            .OurVarianceSumm = Me.OurVarianceSumm
            ' New exchange lists are built row by row, so the exchange document holds no reference
            ' to this object's rows.
            .OurCalcsList = New List(Of Accountant.BusinessObjects.Exchange.ReconcilationSpecificationRow)
            For Each r As ReconcilationSpecificationRow In Me.OurCalcsList
                row = New QuataVik.Accountant.BusinessObjects.Exchange.ReconcilationSpecificationRow
                row.Type = r.Type
                row.Date = r.Date
                row.BaseDocISN = r.BaseDocISN
                row.BaseDocDescr = r.BaseDocDescr
                row.TransactionComment = r.TransactionComment
                row.DBSumm = r.DBSumm
                row.CRSumm = r.CRSumm
                .OurCalcsList.Add(row)
            Next

            .ReconcilationAccountsList = New List(Of Accountant.BusinessObjects.Exchange.ReconcilationAccountSpecificationRow)
            For Each r As ReconcilationAccountSpecificationRow In Me.ReconcilationAccountsList
                row2 = New QuataVik.Accountant.BusinessObjects.Exchange.ReconcilationAccountSpecificationRow
                row2.AccType = r.AccType
                row2.Account = r.Account
                row2.DBRem = r.DBRem
                row2.CRRem = r.CRRem
                .ReconcilationAccountsList.Add(row2)
            Next

            'document properties
            .IsDraft = Me.IsDraftOrDeleted
            .IsDeleted = Me.IsDeleted

            'get attached files
            .Attachments = (New AttachmentsManager(Me.BOS)).PrepareToExport(Me.ISN)

        End With

        Return New QuataVik.Accountant.BusinessObjects.Exchange.Reconciliation() {doc}
    End Function

#End Region


#Region "Attachement Support"

    Public Overrides Function AttachmentsTypes() As AttachType
        ' The document accepts every attachment type.
        Return AttachType.All
    End Function

#End Region

End Class
