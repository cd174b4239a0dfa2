' Builds and runs the query for a stock-taking list report and turns each result row into a
' DataRow. Each result row is one line of a stock-taking document, joined with its document
' header, its material and the material's quantity unit. MakeSQLCommand and MakeUpdatedSQLCommand
' share one builder; the second also restricts the query to a single document ISN. DateBegin,
' DateEnd, Storage and DocState supply the filters and must be set before a command is built.
' BeforeFillRows caches column ordinals that ProcessDataReaderRow then reads for every row.
Imports QuataVik.Core
Imports System.Data.SqlClient


Namespace Reports

	Public Class MTStockTakingListDataProvider
		Inherits UpdatableDataProviderBase(Of MTStockTakingListDataProvider.DataRow, BusinessObjectsServer)
#Region "DataRow"

        ''' <summary>
        ''' One report line. ISN is the document key, so all lines of one document carry the same
        ''' ISN and Matched returns True for each of them.
        ''' </summary>
        Public Class DataRow
            Implements QuataVik.Core.IMatchedUpdateKey

            Public Property ISN As Guid
			Public Property DocDate As DateTime
			Public Property DocNum As String = ""
			''' <summary>
			''' fDocState holds the raw fDOCSTATE byte, and DocState holds its text from
			''' DocumentStates.Decode.
			''' </summary>
			Public Property fDocState As Byte
			Public Property DocState As String = ""
			Public Property Comment As String = ""
			Public Property UserName As String = ""
			Public Property ChangeDate As DateTime
			Public Property Storage As String = ""
			Public Property MTCode As String = ""
			Public Property MTCaption As String = ""
			Public Property UnitCode As String = ""
			Public Property UnitBrief As String = ""
            Public Property AccQuantity As Decimal
            Public Property ActualQuantity As Decimal
            Public Property VarianceQuantity As Decimal
            Public Property AccSumma As Decimal
            Public Property ActualSumma As Decimal

			''' <summary>
			''' A key of any type other than Guid makes the cast throw.
			''' </summary>
			Public Function Matched(ByVal key As Object) As Boolean Implements IMatchedUpdateKey.Matched
				Return CType(key, Guid) = ISN
			End Function

		End Class

#End Region

		Public Property DateBegin() As DateTime
		Public Property DateEnd() As DateTime
		Public Property PartnerID() As Integer = -1
		Public Property Storage() As String = ""
		Public Property DocState() As String = ""

		Sub New(ByVal BOS As BusinessObjectsServer)
			MyBase.New(BOS)
            ' Reads use ReadUnCommitted. The #Lock# tokens in the query text are left as they are
            ' in this class.
            Me.LockMode = LockReplacmentMode.ReadUnCommitted
        End Sub

		Protected Overrides Function MakeSQLCommand() As SqlCommand
			Return InnerMakeUpdatedSQLCommand()
		End Function

		Protected Overrides Function MakeUpdatedSQLCommand(ByVal Key As Object) As SqlCommand
			Return InnerMakeUpdatedSQLCommand(Key)
		End Function

		''' <summary>
		''' With no Key, the command returns the whole filtered list ordered by date and document
		''' number. With a Key, it returns only that document's lines and has no ORDER BY.
		''' </summary>
		Private Function InnerMakeUpdatedSQLCommand(Optional ByVal Key As Object = Nothing) As SqlCommand
			Dim SQLCommand As New SqlCommand()
			With SQLCommand
				.Connection = Me.BOS.Connection()
                ' fSTORAGE is computed from fBODY by asf_GetRekvValue. The Storage filter repeats
                ' the same expression because WHERE cannot refer to the alias. The document type
                ' number is concatenated into the text, not passed as a parameter.
                .CommandText = " SELECT D.fISN, D.fDATE, D.fORDERNUM, D.fDOCNUM, D.fDOCTYPE, D.fDOCSTATE " _
                    & ", D.fCOMMENT, D.fCHANGEDATE, D.fUSERID, dbo.asf_GetRekvValue(D.fBODY, 'STORAGE') AS fSTORAGE " _
                    & ", M.fMTCODE, M.fCAPTION, M.fUNIT, QU.fBRIEF " _
                    & ", L.fACCQUANTITY, L.fACTUALQUANTITY, L.fVARIANCEQUANTITY " _
                    & ", L.fACCSUMMA, L.fACTUALSUMMA " _
                    & " FROM DOCUMENTS AS D WITH(#Lock#) " _
                    & "      INNER JOIN MTSTOCKTAKINGLIST AS L WITH(#Lock#) " _
                    & "              ON (D.fISN = L.fISN) " _
                    & "      INNER JOIN MATERIALS AS M WITH(#Lock#) " _
                    & "              ON (L.fMTID = M.fMTID) " _
                    & "      INNER JOIN QNTUNIT AS QU WITH(#Lock#) " _
                    & "              ON (M.fUNIT = QU.fCODE) " _
                    & " WHERE D.fDOCTYPE = " & DocumentType.MTStockTakingDoc _
                    & "    AND D.fDATE BETWEEN @DateBegin AND @DateEnd "

                ' SmallDateTime keeps minute precision and has a narrower range than DateTime, so
                ' both dates must lie inside that range.
                .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = Me.DateBegin
                .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = Me.DateEnd
                'Storage
                If Not String.IsNullOrWhiteSpace(Me.Storage) Then
                    .CommandText &= " AND dbo.asf_GetRekvValue(D.fBODY, 'STORAGE') =  @Storage "
                    ' The storage code is sent as a three-character NChar value.
                    .Parameters.Add("@Storage", SqlDbType.NChar, 3).Value = Me.Storage
                End If
                'DocState
                If (Me.DocState = "3") Then
                    .CommandText &= " AND D.fDOCSTATE = @DocState "
                    .Parameters.Add("@DocState", SqlDbType.TinyInt).Value = DocumentStates.DeletedState
                Else
                    If Not String.IsNullOrWhiteSpace(Me.DocState) Then
                        ' The combined draft-or-processed choice becomes an IN list of two state
                        ' constants written into the text.
                        If Me.DocState = DocumentStates.DraftOrProcessedState Then
                            .CommandText &= " AND D.fDOCSTATE IN (" & DocumentStates.DraftState & "," & DocumentStates.ProcessedState & ")"
                        Else
                            .CommandText &= " AND D.fDOCSTATE = @DocState "
                            ' Any other non-blank value is converted to Byte. For example, "2"
                            ' filters on state 2, while non-numeric text or a number above 255
                            ' makes the conversion throw.
                            .Parameters.Add("@DocState", SqlDbType.TinyInt).Value = CType(Me.DocState, Byte)
                        End If
                    End If
                End If

                ' The ISN filter is added after the storage and state filters, so all of them are
                ' ANDed together.
                If (Key Is Nothing) Then
                    .CommandText &= " ORDER BY D.fDATE, D.fDOCNUM "
                Else
                    .CommandText &= " AND D.fISN = @ISN "
                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = DirectCast(Key, Guid)
                End If
			End With
			Return SQLCommand
		End Function


		Dim fISNOrdinal As Integer
		Dim fDateOrdinal As Integer
		Dim fOrderNumOrdinal As Integer
		Dim fDocNumOrdinal As Integer
		Dim fDocTypeOrdinal As Integer
		Dim fDocStateOrdinal As Integer
		Dim fCommentOrdinal As Integer
		Dim fStorageOrdinal As Integer
		Dim fUserIdOrdinal As Integer
		Dim fChangeDateOrdinal As Integer
		Dim fMTCodeOrdinal As Integer
        Dim fMTCaptionOrdinal As Integer
        Dim fUnitCodeOrdinal As Integer
        Dim fUnitBriefOrdinal As Integer
        Dim fAccQntOrdinal As Integer
        Dim fActualQntOrdinal As Integer
        Dim fVarianceQntOrdinal As Integer
        Dim fAccSummaOrdinal As Integer
        Dim fActualSummaOrdinal As Integer

		''' <summary>
		''' Ordinals are looked up by column name once per reader, so the SELECT column order can
		''' change freely. This must run before ProcessDataReaderRow, which reads only the cached
		''' values.
		''' </summary>
		Protected Overrides Sub BeforeFillRows(ByVal reader As SqlDataReader)
            With reader

                fISNOrdinal = .GetOrdinal("fISN")
                fDateOrdinal = .GetOrdinal("fDATE")
                fDocNumOrdinal = .GetOrdinal("fDOCNUM")
                fDocTypeOrdinal = .GetOrdinal("fDOCTYPE")
                fDocStateOrdinal = .GetOrdinal("fDOCSTATE")
                fCommentOrdinal = .GetOrdinal("fCOMMENT")
                fStorageOrdinal = .GetOrdinal("fSTORAGE")
                fUserIdOrdinal = .GetOrdinal("fUSERID")
                fChangeDateOrdinal = .GetOrdinal("fCHANGEDATE")
                fMTCodeOrdinal = .GetOrdinal("fMTCODE")
                fMTCaptionOrdinal = .GetOrdinal("fCAPTION")
                fUnitCodeOrdinal = .GetOrdinal("fUNIT")
                fUnitBriefOrdinal = .GetOrdinal("fBRIEF")
                fAccQntOrdinal = .GetOrdinal("fACCQUANTITY")
                fActualQntOrdinal = .GetOrdinal("fACTUALQUANTITY")
                fVarianceQntOrdinal = .GetOrdinal("fVARIANCEQUANTITY")
                fAccSummaOrdinal = .GetOrdinal("fACCSUMMA")
                fActualSummaOrdinal = .GetOrdinal("fACTUALSUMMA")
            End With
		End Sub

		''' <summary>
		''' Builds one DataRow per reader row. GetGuid, GetDateTime, GetByte and GetDecimal need
		''' non-null values of matching SQL types, so fDOCSTATE must be tinyint and the quantity and
		''' sum columns must be decimal.
		''' </summary>
		Protected Overrides Sub ProcessDataReaderRow(ByVal reader As SqlDataReader)

            Dim row = New DataRow

            row.ISN = reader.GetGuid(fISNOrdinal)
            row.DocDate = reader.GetDateTime(fDateOrdinal)
            row.DocNum = reader.GetstringNotNull(fDocNumOrdinal)
            row.fDocState = reader.GetByte(fDocStateOrdinal)
            row.DocState = DocumentStates.Decode(row.fDocState)
            row.Comment = reader.GetstringNotNull(fCommentOrdinal)
            row.Storage = reader.GetstringNotNull(fStorageOrdinal)
            ' GetInt16 needs fUSERID to be a smallint column; the typed getter does not convert
            ' other integer types. An unknown user leaves UserName empty.
            Dim user As Core.Directories.UsersRow = BOS.Cache.Users(reader.GetInt16(fUserIdOrdinal))
            row.UserName = If(user Is Nothing, "", user.Name)
            row.ChangeDate = reader.GetDateTime(fChangeDateOrdinal)
            row.MTCode = reader.GetstringNotNull(fMTCodeOrdinal)
            row.MTCaption = reader.GetstringNotNull(fMTCaptionOrdinal)
            row.UnitCode = reader.GetstringNotNull(fUnitCodeOrdinal)
            row.UnitBrief = reader.GetstringNotNull(fUnitBriefOrdinal)
            row.AccQuantity = reader.GetDecimal(fAccQntOrdinal)
            row.ActualQuantity = reader.GetDecimal(fActualQntOrdinal)
            row.VarianceQuantity = reader.GetDecimal(fVarianceQntOrdinal)
            row.AccSumma = reader.GetDecimal(fAccSummaOrdinal)
            row.ActualSumma = reader.GetDecimal(fActualSummaOrdinal)

            ' Each row is added as soon as it is read, in query order.
            Me.AddRow(row)
        End Sub


	End Class

End Namespace
