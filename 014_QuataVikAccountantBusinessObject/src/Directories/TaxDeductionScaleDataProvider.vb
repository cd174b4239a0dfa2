' Loads and maintains a banded deduction scale stored in one of the tables PENSIONTAX, INCOMETAX
' or INDIVIDUALPENSIONTAX. Each row holds an upper sum and a percent, and rows are identified by
' consecutive IDs. The read query joins the table to itself on fID = fID + 1, so each loaded row
' also carries the previous row's upper sum as its lower bound. INCOMETAX is also split by scale
' date, so ScaleDateBegin must be set before reading, and the date is passed to the stored
' procedures. Delete runs ValidateDelete first, while Validate checks a candidate row against the
' stored rows.
Imports QuataVik.Core
Imports System.Data.SqlClient
Imports QuataVik.Accountant.BusinessObjects.Resources

Namespace Directories

	''' <summary>
	''' One band of a scale as loaded. Update matching uses the Short ID as the key.
	''' </summary>
	Public Class TaxDeductionScaleRow
		Implements QuataVik.Core.IMatchedUpdateKey

		Public Property ID As Short
		Public Property InitSumma As Decimal
		Public Property EndSumma As Decimal
		Public Property Percent As Decimal
		Public Property ScaleDateBegin As Date
		''' <summary>
		''' Declared with indices 0 to 7, so it holds the 8-byte row version read from fTS. Edit and
		''' Delete send it back so the procedures can detect concurrent changes.
		''' </summary>
		Public TS(7) As Byte

		''' <summary>
		''' Key must be a boxed Short. DirectCast throws for any other boxed type, for example a
		''' boxed Integer.
		''' </summary>
		Public Function Matched(Key As Object) As Boolean Implements Core.IMatchedUpdateKey.Matched
			Return DirectCast(Key, Short) = ID
		End Function
	End Class

	Public Class TaxDeductionScaleDataProvider
		Inherits UpdatableDataProviderBase(Of TaxDeductionScaleRow, BusinessObjectsServer)

		''' <summary>
		''' Filled by BeforeFillRows once per read so that ProcessDataReaderRow can fetch columns by
		''' position. They only match the reader of the current fill.
		''' </summary>
		Private fInitSummaOrdinal, fEndSummaOrdinal, fPercentOrdinal, fTSOrdinal, fIDOrdinal, fScaleDateOrdinal As Integer
		Private sTableName, sAddSPsName, sEditSPsName, sDeleteSPsName As String
		''' <summary>
		''' Chooses which INCOMETAX scale is read and is ignored for the other tables. Set it before
		''' Execute.
		''' </summary>
		Public ScaleDateBegin As Date

		Friend Sub New(BOS As BusinessObjectsServer, TableName As String)
			MyBase.New(BOS)
			sTableName = TableName
			' An unknown table name throws here, so no provider exists for it.
			GetLocalDifferences()
		End Sub

		Protected Overrides Function MakeSQLCommand() As SqlCommand
			Return InnerMakeUpdatedSQLCommand()
		End Function

		Protected Overrides Function MakeUpdatedSQLCommand(Key As Object) As SqlCommand
			Return InnerMakeUpdatedSQLCommand(Key)
		End Function

		''' <summary>
		''' With no Key the whole scale is returned in ID order, and with a Key a single row is
		''' returned. Example: the row with fID 3 joins the row with fID 2, so its INITSUMMA is row
		''' 2's fSUMMA. Row 1 has no partner, so the CASE yields 0.
		''' </summary>
		Private Function InnerMakeUpdatedSQLCommand(Optional Key As Object = Nothing) As SqlCommand
			Dim cmdResult As New SqlCommand
			With cmdResult
				.Connection = BOS.Connection
				.CommandText = " SELECT Tax1.fID, Tax1.fSUMMA as ENDSUMMA, Tax1.fPERCENT, Tax1.fSCALEDATE, Tax1.fTS ," & _
												" INITSUMMA = (CASE WHEN Tax2.fSUMMA IS NULL" & _
												" THEN 0" & _
												" ELSE Tax2.fSUMMA END )  FROM " & sTableName & " AS Tax1   " & _
												" LEFT OUTER JOIN " & sTableName & " AS Tax2 "
				' For INCOMETAX the join also requires the same date, so a lower bound never comes
				' from another date's scale. This branch also opens the WHERE clause.
				If sTableName <> "INCOMETAX" Then
					.CommandText &= "   ON (Tax1.fID = Tax2.fID + 1) "
				Else
					.CommandText &= "   ON (Tax1.fID = Tax2.fID + 1 and Tax1.fSCALEDATE = Tax2.fSCALEDATE )  " & _
												 "WHERE Tax1.fSCALEDATE = @ScaleDate "
					.Parameters.Add("@ScaleDate", SqlDbType.SmallDateTime).Value = ScaleDateBegin
				End If
				' The ID filter starts with WHERE or with AND, depending on whether the INCOMETAX
				' branch has already opened WHERE.
				If Key IsNot Nothing Then
					If sTableName <> "INCOMETAX" Then
						.CommandText &= " WHERE Tax1.fID = @ID "
					Else
						.CommandText &= " And Tax1.fID = @ID "
					End If
					' Key must be a boxed Short, as in Matched.
					.Parameters.Add("@ID", SqlDbType.SmallInt).Value = DirectCast(Key, Short)
				Else
					' Validate relies on this order: list positions follow IDs, and the last
					' element is the top band.
					.CommandText &= " ORDER BY Tax1.fID ASC, Tax1.fSCALEDATE "
				End If
			End With
			Return cmdResult
		End Function

		Protected Overrides Sub BeforeFillRows(reader As SqlDataReader)
			With reader
				' These names must match the column aliases in the SELECT built above.
				fInitSummaOrdinal = .GetOrdinal("INITSUMMA")
				fEndSummaOrdinal = .GetOrdinal("ENDSUMMA")
				fPercentOrdinal = .GetOrdinal("fPERCENT")
				fTSOrdinal = .GetOrdinal("fTS")
				fIDOrdinal = .GetOrdinal("fID")
				fScaleDateOrdinal = .GetOrdinal("fSCALEDATE")
			End With
		End Sub

		Protected Overrides Sub ProcessDataReaderRow(reader As SqlDataReader)
			Dim R As New TaxDeductionScaleRow

			With R
				.ID = reader.GetInt16(fIDOrdinal)
				.InitSumma = reader.GetDecimal(fInitSummaOrdinal)
				.EndSumma = reader.GetDecimal(fEndSummaOrdinal)
				.Percent = reader.GetDecimal(fPercentOrdinal)
				.ScaleDateBegin = reader.GetDateTime(fScaleDateOrdinal)
				' Copies exactly 8 bytes into TS.
				reader.GetBytes(fTSOrdinal, 0, .TS, 0, 8)
			End With

			AddRow(R)
		End Sub

		Public Sub Add(ID As Short, EndSumm As Decimal, Percent As Decimal, Optional ScaleDate As Date = #12:00:00 AM#)
			Dim sError As String
			Using cmd As New SqlCommand
				With cmd
					.Connection = BOS.Connection
					.CommandType = CommandType.StoredProcedure
					.CommandText = sAddSPsName
					.Parameters.Add("@ID", SqlDbType.SmallInt).Value = ID
					.Parameters.Add("@SUMMA", SqlDbType.Money).Value = EndSumm
					.Parameters.Add("@PERCENT", SqlDbType.SmallMoney).Value = Percent
					.Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output

					If sTableName = "INCOMETAX" Then
						.Parameters.Add("@SCALEDATE", SqlDbType.SmallDateTime).Value = ScaleDate
					End If
					.ExecuteNonQuery()
					If CInt(.Parameters("@Status").Value) = 2 Then
						Select Case sTableName
							Case "PENSIONTAX"
								sError = Resources.Resources.PensionTax
							Case "INCOMETAX"
								sError = Resources.Resources.IncomeTax
							Case "INDIVIDUALPENSIONTAX"
								sError = Resources.Resources.IndividualPensionTax
							Case Else
								Throw New ASException(String.Format(QuataVik.Core.Resources.InvalidTableName, sTableName))
						End Select
						Throw New ASException(String.Format(Resources.Resources.RowWithIdentifierAlreadyExists, ID.ToString, sError))
					End If
				End With
			End Using
		End Sub

		Public Sub Edit(ID As Short, EndSumm As Decimal, Percent As Decimal, TS As Byte(), ScaleDate As Date)
			Using cmd As New SqlCommand
				With cmd
					.Connection = BOS.Connection
					.CommandType = CommandType.StoredProcedure
					.CommandText = sEditSPsName
					.Parameters.Add("@ID", SqlDbType.SmallInt).Value = ID
					.Parameters.Add("@SUMMA", SqlDbType.Money).Value = EndSumm
					.Parameters.Add("@PERCENT", SqlDbType.SmallMoney).Value = Percent
					.Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS

					If sTableName = "INCOMETAX" Then
						.Parameters.Add("@SCALEDATE", SqlDbType.SmallDateTime).Value = ScaleDate
					End If
					.Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
					.ExecuteNonQuery()
					If CInt(.Parameters("@RowCount").Value) = 0 Then
						Throw New ASException(QuataVik.Core.Resources.RowChangedWhenEdited)
					End If
				End With
			End Using
		End Sub

		''' <summary>
		''' Validation runs before the procedure, so this only removes the top band and never the
		''' only band.
		''' </summary>
		Public Sub Delete(ID As Short, TS As Byte(), ScaleDate As Date)

			ValidateDelete(ID, ScaleDate)

			Using cmd As New SqlCommand
				With cmd
					.Connection = BOS.Connection
					.CommandType = CommandType.StoredProcedure
					.CommandText = sDeleteSPsName
					.Parameters.Add("@ID", SqlDbType.SmallInt).Value = ID
					.Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS

					If sTableName = "INCOMETAX" Then
						.Parameters.Add("@SCALEDATE", SqlDbType.SmallDateTime).Value = ScaleDate
					End If
					.Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
					.ExecuteNonQuery()
					If CInt(.Parameters("@RowCount").Value) = 0 Then
						Throw New ASException(QuataVik.Core.Resources.RowChangedWhenDeleted)
					End If
				End With
			End Using
		End Sub

		''' <summary>
		''' Rejects unknown table names. For INCOMETAX it also sets the three stored procedure names
		''' used by Add, Edit and Delete.
		''' </summary>
		Private Sub GetLocalDifferences()
			Select Case sTableName
				Case "PENSIONTAX"
				Case "INCOMETAX"
					sAddSPsName = "asp_addIncomeTax"
					sEditSPsName = "asp_editIncomeTax"
					sDeleteSPsName = "asp_deleteIncomeTax"
				Case "INDIVIDUALPENSIONTAX"
				Case Else
					Throw New ASException(String.Format(QuataVik.Core.Resources.InvalidTableName, sTableName))
			End Select
		End Sub


		''' <summary>
		''' Makes two checks. First, a count of 1 throws, because deleting would leave the scale
		''' empty. Second, ID must equal the highest fID, which keeps IDs consecutive for the fID +
		''' 1 join. Example: with IDs 1 to 4, deleting 3 throws and deleting 4 passes.
		''' </summary>
		Public Sub ValidateDelete(ID As Integer, ScaleDate As Date)
			Using cmd As New SqlCommand
				With cmd
					.Connection = BOS.Connection

					If sTableName = "INCOMETAX" Then
						' The HAVING clause leaves at most one group for the date. If the date has
						' no rows, Read returns False and ErrDataEOF is thrown.
						.CommandText = " SELECT COUNT(fID), fSCALEDATE FROM " & sTableName & " GROUP BY fSCALEDATE " & _
													 " HAVING fSCALEDATE = @ScaleDate "
						.Parameters.Add("@ScaleDate", SqlDbType.SmallDateTime).Value = ScaleDate
					Else
						.CommandText = " SELECT COUNT(fID) FROM " & sTableName
					End If

					Using reader As SqlDataReader = .ExecuteReader
						If reader.Read Then
							If CInt(reader(0)) = 1 Then
								Select Case sTableName
									Case "PENSIONTAX"
										Throw New QuataVik.Core.ASException(String.Format(Resources.Resources.EmptyPensionTax, sTableName))
									Case "INCOMETAX"
										Throw New QuataVik.Core.ASException(String.Format(Resources.Resources.EmptyIncomeTax, sTableName))
									Case "INDIVIDUALPENSIONTAX"
										Throw New QuataVik.Core.ASException(String.Format(Resources.Resources.EmptyIndPensTax, sTableName))
									Case Else
										Throw New QuataVik.Core.ASException(String.Format(QuataVik.Core.Resources.InvalidTableName, sTableName))
								End Select
							End If
						Else
							Throw New QuataVik.Core.ASException(Resources.Resources.ErrDataEOF)
						End If
					End Using

					' The command and its @ScaleDate parameter are reused here, so the second
					' query filters on the same date.
					If sTableName = "INCOMETAX" Then
						.CommandText = "SELECT TOP(1) fID FROM " & sTableName & " WHERE fSCALEDATE = @ScaleDate " & _
													 " ORDER BY fID DESC "
					Else
						.CommandText = "SELECT TOP(1) fID FROM " & sTableName & " ORDER BY fID DESC"
					End If

					Using reader As SqlDataReader = .ExecuteReader
						If reader.Read Then
							If CInt(reader(0)) <> ID Then
								Throw New ASException(Resources.Resources.ValidateRowDelete)
							End If
						Else
							Throw New ASException(Resources.Resources.ErrDataEOF)
						End If
					End Using
				End With
			End Using
		End Sub

		''' <summary>
		''' Returns fSUMMA of the highest-ID row, which is the first row read, or 0 when the scale,
		''' or the INCOMETAX date, has no rows.
		''' </summary>
		Public Function GetLastRowEndSumma(ScaleDate As Date) As Decimal
			Using cmd As New SqlCommand
				With cmd
					.Connection = BOS.Connection
					If sTableName = "INCOMETAX" Then
						.CommandText = "SELECT TOP(2) fSUMMA FROM " & sTableName & " WHERE fSCALEDATE = @ScaleDate " & _
													 " ORDER BY fID DESC "
						.Parameters.Add("@ScaleDate", SqlDbType.SmallDateTime).Value = ScaleDate
					Else
						.CommandText = "SELECT TOP(2) fSUMMA FROM " & sTableName & " ORDER BY fID DESC "
					End If

					Using reader As SqlDataReader = .ExecuteReader
						If reader.Read Then
							Return reader.Item("fSUMMA")
						Else
							Return 0
						End If
					End Using
				End With
			End Using
		End Function


		''' <summary>
		''' Reloads the current rows through a provider from BOS for the same table and date. For a
		''' new row, the ID becomes count + 1 and EndSumma must exceed the last band's. Percent must
		''' fall for PENSIONTAX and rise for the other tables. Example: if the last band is 50000 at
		''' 13, a new income tax band needs EndSumma above 50000 and Percent above 13.
		''' </summary>
		Public Sub Validate(CheckedRow As TaxDeductionScaleRow, bNew As Boolean)
			Dim TaxDeductionScaleDP As TaxDeductionScaleDataProvider = BOS.Data.GetTaxDeductionScaleDataProvider(sTableName)
			Dim TempList As List(Of TaxDeductionScaleRow)
			Dim ScaleIndex As Integer = 0
			Dim bFound As Boolean = False

			TaxDeductionScaleDP.ScaleDateBegin = ScaleDateBegin
			TempList = TaxDeductionScaleDP.Execute

			If bNew AndAlso TempList.Count <> 0 Then
				' count + 1 assumes the stored IDs run 1 to n with no gaps.
				CheckedRow.ID = CShort(TempList.Count) + 1
				If CheckedRow.EndSumma <= TempList(TempList.Count - 1).EndSumma Then
					Throw New ASException(String.Format(Resources.Resources.IncrementSumma, String.Format("{0:C0}", TempList(TempList.Count - 1).EndSumma)))
				End If

				If sTableName = "PENSIONTAX" Then
					If CheckedRow.Percent >= TempList(TempList.Count - 1).Percent Then
						Throw New ASException(String.Format(Resources.Resources.IncrementPercent, String.Format("{0:N2}", TempList(TempList.Count - 1).Percent)))
					End If
				Else
					If CheckedRow.Percent <= TempList(TempList.Count - 1).Percent Then
						Throw New ASException(String.Format(Resources.Resources.IncrementPercent, String.Format("{0:N2}", TempList(TempList.Count - 1).Percent)))
					End If
				End If
			ElseIf (bNew And TempList.Count = 0) Then
				CheckedRow.ID = CShort(TempList.Count) + 1
				Return
			ElseIf Not bNew Then
				If TempList.Count = 0 Then
					Throw New ASException(Resources.Resources.ErrDataEOF)
				End If
				' Finds the edited row by ID. If it is absent, the row was removed after it was
				' read.
				For i = 0 To TempList.Count - 1
					If TempList(i).ID = CheckedRow.ID Then
						bFound = True
						ScaleIndex = i
						Exit For
					End If
				Next
				If bFound = False Then
					Throw New ASException(QuataVik.Core.Resources.RowChangedWhenEdited)
				End If
				' A middle band must stay strictly between its neighbours. Example: if the
				' previous band ends at 10000 and the next at 30000, EndSumma must lie in the open
				' range (10000, 30000).
				If ScaleIndex <> TempList.Count - 1 Then
					Dim NextRowEndSumma As Decimal = TempList(ScaleIndex + 1).EndSumma
					Dim NextRowPercent As Decimal = TempList(ScaleIndex + 1).Percent
					Dim MinSumma As Decimal
					Dim MaxPercent As Decimal
					Dim MinPercent As Decimal
					' The first band has a lower sum of 0. Its percent limit is 0 for rising
					' scales and 100 for the falling PENSIONTAX scale.
					If ScaleIndex = 0 Then
						MinSumma = 0
						If sTableName <> "PENSIONTAX" Then
							MaxPercent = 0
						Else
							MaxPercent = 100
						End If
					Else
						MinSumma = TempList(ScaleIndex - 1).EndSumma
						MaxPercent = TempList(ScaleIndex - 1).Percent
					End If

					If CheckedRow.EndSumma <= MinSumma OrElse CheckedRow.EndSumma >= NextRowEndSumma Then
						Throw New ASException(String.Format(Resources.Resources.ValidateSumma, String.Format("{0:C0}", MinSumma), String.Format("{0:C0}", NextRowEndSumma)))
					End If

					If sTableName = "PENSIONTAX" Then

						If CheckedRow.Percent >= MaxPercent OrElse CheckedRow.Percent <= NextRowPercent Then
							Throw New ASException(String.Format(Resources.Resources.ValidatePercent, String.Format("{0:N2}", NextRowPercent), String.Format("{0:N2}", MaxPercent)))
						End If

					Else
						If CheckedRow.Percent <= MaxPercent OrElse CheckedRow.Percent >= NextRowPercent Then
							Throw New ASException(String.Format(Resources.Resources.ValidatePercent, String.Format("{0:N2}", MaxPercent), String.Format("{0:N2}", NextRowPercent)))
						End If
					End If
				Else
					' The top band is checked only against the band before it. A scale with a
					' single band gets no checks.
					If ScaleIndex <> 0 Then
						If CheckedRow.EndSumma <= TempList(ScaleIndex - 1).EndSumma Then
							Throw New ASException(String.Format(Resources.Resources.IncrementSumma, String.Format("{0:C0}", TempList(ScaleIndex - 1).EndSumma)))
						End If

						If sTableName = "PENSIONTAX" Then
							If CheckedRow.Percent >= TempList(ScaleIndex - 1).Percent Then
								Throw New ASException(String.Format(Resources.Resources.IncrementPercent, String.Format("{0:N2}", TempList(ScaleIndex - 1).Percent)))
							End If
						Else
							If CheckedRow.Percent <= TempList(ScaleIndex - 1).Percent Then
								Throw New ASException(String.Format(Resources.Resources.IncrementPercent, String.Format("{0:N2}", TempList(ScaleIndex - 1).Percent)))
							End If
						End If
					End If
				End If
			End If
		End Sub

	End Class
End Namespace
