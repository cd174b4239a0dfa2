' Builds and runs the query that loads the per-item lines of a fixed-asset document, then turns
' each reader row into an FADetailsDocumentRow. The document-kind flags and the document's
' draft-or-deleted state decide which list table is read, which tables are joined and which extra
' columns are selected. One command builder serves both the full load, ordered by fROWNUM, and the
' reload of a single item by key. The builder sets mDocIsDraft, which BeforeFillRows and
' ProcessDataReaderRow then read, so the command must be built before rows are read, and the flags
' must not change in between. BeforeFillRows looks up column ordinals once per reader, and
' ProcessDataReaderRow reuses them for every row.
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports System.Data.SqlClient
Imports QuataVik.Core

Namespace Reports
    Public Class FADetailsDocumentDataProvider
        Inherits UpdatableDataProviderBase(Of FADetailsDocumentRow, BusinessObjectsServer)

        ''' <summary>
        ''' Supplies the operation ISN and the draft-or-deleted state, so it must be set before any
        ''' command is built.
        ''' </summary>
        Public Property DetailsDoc As Document
        ''' <summary>
        ''' The kind flags are tested in the order amortisation, start date, movement, so when
        ''' several are set the first true one decides the query and the mapping.
        ''' </summary>
        Public Property IsAmortisationTypeOfDocument As Boolean
        Public Property IsMovementTypeOfDocument As Boolean
        Public Property IsStartDateTypeOfDocument As Boolean
        ''' <summary>
        ''' Read only in the movement branch; when set, the is-depreciate columns are neither
        ''' selected nor read.
        ''' </summary>
        Public Property IsMOV_OR_OFFTypeOfDocument As Boolean
        ''' <summary>
        ''' Matters only for non-draft amortisation documents, where it adds a FACALCLIST join that
        ''' supplies useful-life columns.
        ''' </summary>
        Public Property IsAmortisationDocumentConverted As Boolean

        Friend Sub New(BOS As BusinessObjectsServer)
            MyBase.New(BOS)
            LockMode = LockReplacmentMode.ReadCommitted
        End Sub

        ''' <summary>
        ''' With no key the builder returns every line of the document, sorted by row number.
        ''' </summary>
        Protected Overrides Function MakeSQLCommand() As SqlCommand
            Return InnerMakeUpdatedSQLCommand()
        End Function

        ''' <summary>
        ''' With a key the builder returns only the line whose fINVNUMID equals that key, for
        ''' refreshing one row.
        ''' </summary>
        Protected Overrides Function MakeUpdatedSQLCommand(Key As Object) As SqlCommand
            Return InnerMakeUpdatedSQLCommand(Key)
        End Function

        Private Function InnerMakeUpdatedSQLCommand(Optional Key As Object = Nothing) As SqlCommand
            Dim docISN As Guid = DetailsDoc.ISN
            ' Cached in a field because both the ordinal lookup and the row mapping must follow
            ' the same draft or non-draft column set that this query selects.
            mDocIsDraft = DetailsDoc.IsDraftOrDeleted
            Dim add_Sql As String = "" 'Unselected Columns need for Filters in DataGridView
            Dim from_sql As String = ""
            Dim Cmd As New SqlCommand
            With Cmd
                .Connection = BOS.Connection()
                .CommandTimeout = BOS.ReportQueryTimeout
                .CommandText = " SELECT INV.fINVNUMID, INV.fINVNUMCODE, INV.fCAPTION "
                If IsAmortisationTypeOfDocument Then
                    add_Sql = ", LIST.fEXPACC, LIST.fDEFINCEXPACC "
                    ' Draft or deleted documents read from the FADRAFT* tables, and the
                    ' depreciation sums and joins below are added only for non-draft documents.
                    from_sql = " FROM " & If(mDocIsDraft, " FADRAFTAMTLIST ", " FAAMTLIST ") & " AS LIST WITH(#Lock#) "
                    If Not mDocIsDraft Then
                        add_Sql &= ", LIST.fFINDEPSUM, LIST.fTAXDEPSUM, LIST.fDEFINCDEPSUM "
                        If IsAmortisationDocumentConverted Then
                            add_Sql &= ", CALC.fFINUSEFULLIFE, CALC.fTAXUSEFULLIFE, CALC.fDEFINCUSEFULLIFE "
                            ' Each calculation row is paired with the list row for the same item
                            ' and operation.
                            from_sql &= "   INNER JOIN FACALCLIST AS CALC WITH(#Lock#) " & _
                                        "           ON (LIST.fINVNUMID = CALC.fINVNUMID " & _
                                        "           AND LIST.fOPID = CALC.fOPID) "
                        End If
                    End If
                ElseIf IsStartDateTypeOfDocument Then
                    add_Sql = ", LIST.fFINUSEFULLIFE, LIST.fFINLIQSUM, LIST.fFINISDEPRECIATE " & _
                              ", LIST.fTAXUSEFULLIFE, LIST.fTAXLIQSUM, LIST.fTAXISDEPRECIATE " & _
                        ", LIST.fDEFINCUSEFULLIFE, LIST.fDEFINCISDEPRECIATE "
                    from_sql = " FROM " & If(mDocIsDraft, " FADRAFTCALCLIST ", " FACALCLIST ") & " AS LIST WITH(#Lock#) "
                    If Not mDocIsDraft Then
                        ' For a non-draft start-date document, the depreciation sums come from the
                        ' amortisation list of the same operation and item.
                        add_Sql &= ", AMT.fFINDEPSUM, AMT.fTAXDEPSUM, AMT.fDEFINCDEPSUM " & _
                                   " "
                        from_sql &= "   INNER JOIN FAAMTLIST AS AMT WITH(#Lock#) " & _
                              "           ON (LIST.fINVNUMID = AMT.fINVNUMID " & _
                              "           AND LIST.fOPID = AMT.fOPID) "
                    End If
                ElseIf IsMovementTypeOfDocument Then
                    add_Sql = ", LIST.fBALACC, LIST.fDEPACC, LIST.fEXPACC " & _
                         ", LIST.fDEFINCBALACC, LIST.fDEFINCDEPACC, LIST.fDEFINCEXPACC"
                    from_sql = " FROM " & If(mDocIsDraft, " FADRAFTMOVELIST ", " FAMOVELIST ") & " AS LIST WITH(#Lock#) "
                    ' Draft movement lists carry their own is-depreciate columns, while non-draft
                    ' ones take them from FACALCLIST.
                    If Not IsMOV_OR_OFFTypeOfDocument Then
                        If mDocIsDraft Then
                            add_Sql &= ", LIST.fFINISDEPRECIATE, LIST.fTAXISDEPRECIATE, LIST.fDEFINCISDEPRECIATE "
                        Else
                            add_Sql &= ", CALC.fFINISDEPRECIATE, CALC.fTAXISDEPRECIATE, CALC.fDEFINCISDEPRECIATE "
                            from_sql &= "   INNER JOIN FACALCLIST AS CALC WITH(#Lock#) " & _
                                        "           ON (LIST.fINVNUMID = CALC.fINVNUMID " & _
                                        "           AND LIST.fOPID = CALC.fOPID) "
                        End If
                    End If
                End If
                ' The FAOPERATIONS join restricts rows to this document through its ISN, and
                ' FAINVNUM supplies the code and caption in the first three columns.
                .CommandText &= add_Sql & from_sql & "   INNER JOIN FAOPERATIONS AS OPER WITH(#Lock#) " & _
                                                       "           ON (LIST.fOPID = OPER.fOPID) " & _
                                                       "   INNER JOIN FAINVNUM AS INV WITH(#Lock#) " & _
                                                       "           ON (LIST.fINVNUMID = INV.fINVNUMID) " & _
                                                       " WHERE OPER.fISN = @ISN "
                If Key IsNot Nothing Then 'Filtering by fINVNUMID
                    .CommandText &= " AND LIST.fINVNUMID = @InvNumID "
                    ' CInt throws if the key cannot be converted to an integer.
                    .Parameters.Add("@InvNumID", SqlDbType.Int).Value = CInt(Key)
                Else 'Ordering by fROWNUM
                    .CommandText &= " ORDER BY LIST.fROWNUM "
                End If

                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = docISN
            End With
            Return Cmd
        End Function

        ''' <summary>
        ''' Each refresh sets only the ordinals for columns the current query selects; the rest keep
        ''' older values but are not read, because the row mapping uses the same conditions.
        ''' </summary>
        Dim fInvNumIDOrdinal As Integer
        Dim fInvNumCodeOrdinal As Integer
        Dim fCaptionOrdinal As Integer
        Dim fBalAccOrdinal As Integer
        Dim fDepAccOrdinal As Integer
        Dim fExpAccOrdinal As Integer
        Dim fFinUslLifeOrdinal As Integer
        Dim fTaxUslLifeOrdinal As Integer
        Dim fFinLiqSumOrdinal As Integer
        Dim fTaxLiqSumOrdinal As Integer
        Dim fFinIsDepreciateOrdinal As Integer
        Dim fTaxIsDepreciateOrdinal As Integer
        Dim fFinDepSumOrdinal As Integer
        Dim fTaxDepSumOrdinal As Integer
        ''' <summary>
        ''' These conditions must stay in step with InnerMakeUpdatedSQLCommand, because GetOrdinal
        ''' throws when a named column is absent from the result.
        ''' </summary>
        Protected Overrides Sub BeforeFillRows(reader As SqlDataReader)
            With reader
                fInvNumIDOrdinal = .GetOrdinal("fINVNUMID")
                fInvNumCodeOrdinal = .GetOrdinal("fINVNUMCODE")
                fCaptionOrdinal = .GetOrdinal("fCAPTION")
                If IsAmortisationTypeOfDocument Then
                    fExpAccOrdinal = .GetOrdinal("fEXPACC")
                ElseIf IsStartDateTypeOfDocument Then
                    fFinLiqSumOrdinal = .GetOrdinal("fFINLIQSUM")
                    fTaxLiqSumOrdinal = .GetOrdinal("fTAXLIQSUM")
                    fFinIsDepreciateOrdinal = .GetOrdinal("fFINISDEPRECIATE")
                    fTaxIsDepreciateOrdinal = .GetOrdinal("fTAXISDEPRECIATE")
                ElseIf IsMovementTypeOfDocument Then
                    fBalAccOrdinal = .GetOrdinal("fBALACC")
                    fDepAccOrdinal = .GetOrdinal("fDEPACC")
                    fExpAccOrdinal = .GetOrdinal("fEXPACC")
                    If Not IsMOV_OR_OFFTypeOfDocument Then
                        fFinIsDepreciateOrdinal = .GetOrdinal("fFINISDEPRECIATE")
                        fTaxIsDepreciateOrdinal = .GetOrdinal("fTAXISDEPRECIATE")
                    End If
                End If
                If IsAmortisationTypeOfDocument OrElse IsStartDateTypeOfDocument Then
                    If Not mDocIsDraft Then
                        ' In the amortisation query these sums come from LIST, and in the
                        ' start-date query from the AMT join; both are selected only for non-draft
                        ' documents.
                        fFinDepSumOrdinal = .GetOrdinal("fFINDEPSUM")
                        fTaxDepSumOrdinal = .GetOrdinal("fTAXDEPSUM")
                    End If
                End If
                ' Useful life is selected for every start-date document, and for an amortisation
                ' document only when it is non-draft and converted; a draft amortisation document
                ' gets none.
                If IsStartDateTypeOfDocument OrElse (Not mDocIsDraft AndAlso IsAmortisationDocumentConverted) Then
                    fFinUslLifeOrdinal = .GetOrdinal("fFINUSEFULLIFE")
                    fTaxUslLifeOrdinal = .GetOrdinal("fTAXUSEFULLIFE")
                End If
            End With
        End Sub

        Private mDocIsDraft As Boolean
        ''' <summary>
        ''' The typed getters throw on a database NULL, so every column read here must be non-null
        ''' for the rows returned.
        ''' </summary>
        Protected Overrides Sub ProcessDataReaderRow(reader As SqlDataReader)
            Dim Rec As New FADetailsDocumentRow
            With Rec
                .InvNumID = reader.GetInt32(fInvNumIDOrdinal)
                .InvNumCode = reader.GetString(fInvNumCodeOrdinal)
                .Caption = reader.GetString(fCaptionOrdinal)
                If IsAmortisationTypeOfDocument Then
                    ' Only the expense account is copied; fDEFINCEXPACC and the other
                    ' deferred-income columns are selected but never read into the row.
                    .ExpAcc = reader.GetString(fExpAccOrdinal)
                ElseIf IsStartDateTypeOfDocument Then
                    .FinLiqSum = reader.GetDecimal(fFinLiqSumOrdinal)
                    .TaxLiqSum = reader.GetDecimal(fTaxLiqSumOrdinal)
                    .FinIsDepreciate = reader.GetBoolean(fFinIsDepreciateOrdinal)
                    .TaxIsDepreciate = reader.GetBoolean(fTaxIsDepreciateOrdinal)
                ElseIf IsMovementTypeOfDocument Then
                    .BalAcc = reader.GetString(fBalAccOrdinal)
                    .DepAcc = reader.GetString(fDepAccOrdinal)
                    .ExpAcc = reader.GetString(fExpAccOrdinal)
                    If Not IsMOV_OR_OFFTypeOfDocument Then
                        .FinIsDepreciate = reader.GetBoolean(fFinIsDepreciateOrdinal)
                        .TaxIsDepreciate = reader.GetBoolean(fTaxIsDepreciateOrdinal)
                    End If
                End If
                If IsAmortisationTypeOfDocument OrElse IsStartDateTypeOfDocument Then
                    If Not mDocIsDraft Then
                        .FinDepSum = reader.GetDecimal(fFinDepSumOrdinal)
                        .TaxDepSum = reader.GetDecimal(fTaxDepSumOrdinal)
                    End If
                End If
                If IsStartDateTypeOfDocument OrElse (Not mDocIsDraft AndAlso IsAmortisationDocumentConverted) Then
                    ' The stored value is negated before it is assigned, so a stored 60 becomes
                    ' -60 in FinUslLife.
                    .FinUslLife = -reader.GetInt16(fFinUslLifeOrdinal)
                    .TaxUslLife = -reader.GetInt16(fTaxUslLifeOrdinal)
                End If
            End With
            ' Hands the finished row to the base class's row collection.
            AddRow(Rec)
        End Sub

    End Class

    ''' <summary>
    ''' String properties start as empty strings, and numeric or boolean ones at their defaults, so
    ''' values the current document kind does not read stay empty or zero.
    ''' </summary>
    Public Class FADetailsDocumentRow
        Implements IMatchedUpdateKey

        Public Property InvNumID As Integer
        Public Property InvNumCode As String = ""
        Public Property Caption As String = ""
        Public Property BalAcc As String = ""
        Public Property DepAcc As String = ""
        Public Property ExpAcc As String = ""
        Public Property FinUslLife As Short
        Public Property TaxUslLife As Short
        Public Property FinLiqSum As Decimal
        Public Property TaxLiqSum As Decimal
        Public Property FinIsDepreciate As Boolean
        Public Property TaxIsDepreciate As Boolean
        Public Property FinDepSum As Decimal
        Public Property TaxDepSum As Decimal

        ''' <summary>
        ''' Matches a row against an update key by converting the key to an integer and comparing it
        ''' with InvNumID. A key that cannot be converted throws.
        ''' </summary>
        Public Function Matched(ByVal key As Object) As Boolean Implements IMatchedUpdateKey.Matched
            Return CInt(key) = InvNumID
        End Function

    End Class

End Namespace
