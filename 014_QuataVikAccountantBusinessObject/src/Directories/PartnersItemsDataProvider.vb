' Loads partner-to-item mappings from PARTNERSMT into PartnerMTRow objects and writes changes
' through the add, edit and delete stored procedures. Both query hooks build the same SELECT. The
' base class then calls BeforeFillRows once to cache column ordinals and ProcessDataReaderRow for
' each record. ItemID and PartID narrow the query when they differ from -1, and a PartnerMTRowKey
' narrows it to one mapping. The unit-name dictionary is rebuilt every time a command is built,
' because row processing reads it. Edit and Delete send back the row's stamp and raise an
' ASException when the procedure reports that no row was affected.
Imports QuataVik.Core
Namespace Directories

    Public Class PartnersItemsDataProvider
        Inherits UpdatableDataProviderBase(Of PartnerMTRow, BusinessObjectsServer)


        ''' <summary>
        ''' Column positions set in BeforeFillRows so that per-row reads use indexes instead of name
        ''' lookups. They are only valid for the reader they were taken from.
        ''' </summary>
        Private fPartIDOrdinal As Int32
        Private fPartCodeOrdinal As Int32
        Private fPartCaptionOrdinal As Int32
        Private fPartTINOrdinal As Int32
        Private fTypeOrdinal As Int32
        Private fPartMTCodeOrdinal As Int32
        Private fPartMTCaptionOrdinal As Int32
        Private fPartMTUnitOrdinal As Int32
        Private fPartMTUnitIDOrdinal As Int32
        Private fPartMTUnitNameOrdinal As Int32
        Private fCoeffOrdinal As Int32
        Private fMTIDOrdinal As Int32
        Private fINTERNALCODEOrdinal As Int32
        Private fINTERNALCAPTIONOrdinal As Int32
        Private fINTERNALUNITOrdinal As Int32
        Private fTSOrdinal As Int32

        ''' <summary>
        ''' Public filters: -1 means "no filter" for ItemID and PartID. ItemType is not read
        ''' anywhere in this class.
        ''' </summary>
        Public ItemID As Int32 = -1
        Public PartID As Int32 = -1
        Public ItemType As String = ""

        ''' <summary>
        ''' Maps an internal unit code to its name, and is filled from the cache each time a command
        ''' is built.
        ''' </summary>
        Private QntUnits As New Dictionary(Of String, String)

        Public Sub New(ByVal BOS As BusinessObjectsServer)
            MyBase.New(BOS)
        End Sub

        ''' <summary>
        ''' The full load and the keyed reload share one builder; the full load passes no key, so
        ''' only the ItemID and PartID filters apply.
        ''' </summary>
        Protected Overrides Function MakeSQLCommand() As SqlClient.SqlCommand
            Return InnerMakeUpdatedSQLCommand()
        End Function

        Protected Overrides Function MakeUpdatedSQLCommand(ByVal Key As Object) As SqlClient.SqlCommand
            Return InnerMakeUpdatedSQLCommand(Key)
        End Function

        Private Function InnerMakeUpdatedSQLCommand(Optional ByVal Key As Object = Nothing) As SqlClient.SqlCommand
            ' Refreshed before the query runs, so rows read afterwards resolve ItemUnitName
            ' against the current cache contents.
            QntUnits.Clear()
            QntUnits = BOS.Cache.QntUnits.GetCodeBriefDictionary()
            Dim Result As New SqlClient.SqlCommand
            With Result
                .Connection = BOS.Connection
                ' The partner, material and service tables are all LEFT JOINed. fTYPE '1' takes
                ' code, caption and unit from MATERIALS and any other value takes them from
                ' SERVICES. IsNull turns a missing match into '' so the reader gets a string.
                ' WHERE 1 = 1 lets every optional filter below be appended as " AND ...".
                .CommandText = "  SELECT PM.fPARTID, " & _
                    "P.fPARTCODE AS PARTCODE, " & _
                    "P.fCAPTION as PARTNAME, P.fTAXCODE, " & _
                    "PM.fTYPE , " & _
                    "PM.fPARTITEMCODE, " & _
                    "PM.fPARTITEMCAPTION, " & _
                    "PM.fPARTITEMUNIT, " & _
                    "PM.fPARTITEMUNITID, " & _
                    "PM.fPARTITEMUNITNAME , " & _
                    "PM.fCOEFF, " & _
                    "PM.fITEMID , " & _
                    "CASE PM.fTYPE WHEN '1' " & _
                    "    THEN IsNull(M.fMTCODE  , '') " & _
                    "    ELSE IsNull(S.fSERVCODE, '') " & _
                    "  END AS INTERNALCODE , " & _
                    "CASE PM.fTYPE WHEN '1' " & _
                    "    THEN IsNull(M.fCAPTION, '') " & _
                    "    ELSE IsNull(S.fCAPTION, '') " & _
                    "  END AS INTERNALCAPTION , " & _
                    "CASE PM.fTYPE WHEN '1' " & _
                    "    THEN IsNull(M.fUNIT, '') " & _
                    "    ELSE IsNull(S.fUNIT, '') " & _
                    "  END AS INTERNALUNIT , " & _
                    "PM.fTS " & _
                    " FROM PARTNERSMT AS PM " & _
                    "   LEFT OUTER JOIN MATERIALS AS M " & _
                    "                ON (PM.fITEMID = M.fMTID) " & _
                    "   LEFT OUTER JOIN PARTNERS AS P " & _
                    "                ON (PM.fPARTID = P.fPARTID) " & _
                    "   LEFT OUTER JOIN SERVICES AS S " & _
                    "                ON (PM.fITEMID = S.fSERVID) " & _
                    " WHERE 1 = 1 "

                ' Each filter adds its SQL fragment and the matching parameter together, so the
                ' text and the parameter collection stay in step.
                If (ItemID <> -1) Then
                    .CommandText = .CommandText & " AND PM.fITEMID = @ItemID "
                    .Parameters.Add("@ItemID", System.Data.SqlDbType.Int).Value = ItemID
                End If

                If (PartID <> -1) Then
                    .CommandText = .CommandText & " AND PM.fPARTID = @PartID "
                    .Parameters.Add("@PartID", System.Data.SqlDbType.Int).Value = PartID
                End If

                ' The keyed reload restricts the query to one partner, partner item code and
                ' partner unit code, which is the triple PartnerMTRow.Matched compares.
                If Key IsNot Nothing Then
                    Dim K As PartnerMTRow.PartnerMTRowKey = Key
                    .CommandText = .CommandText & " AND PM.fPARTID = @PartID " & _
                        " AND PM.fPARTITEMCODE = @PartItemCode AND PM.fPARTITEMUNIT = @PartItemUnit"
                    ' @PartID already exists when the PartID filter was applied, so it is not
                    ' added again. In that case the provider's PartID wins over the key's: with
                    ' PartID 5 and a key PartID of 7, the query still uses 5.
                    If PartID = -1 Then .Parameters.Add("@PartID", System.Data.SqlDbType.Int).Value = K.PartID
                    .Parameters.Add("@PartItemCode", System.Data.SqlDbType.NVarChar, 60).Value = K.PartItemCode
                    .Parameters.Add("@PartItemUnit", System.Data.SqlDbType.NChar, 3).Value = K.PartItemUnitCode
                End If


                ' Sorts by the column aliases, which gives partner code first, then internal item
                ' code.
                .CommandText = .CommandText & " ORDER BY PARTCODE, INTERNALCODE "

            End With

            Return Result
        End Function

        ''' <summary>
        ''' The names must match the aliases and columns in the SELECT; a renamed alias makes
        ''' GetOrdinal throw before any row is read.
        ''' </summary>
        Protected Overrides Sub BeforeFillRows(ByVal reader As System.Data.SqlClient.SqlDataReader)
            With reader
                fPartIDOrdinal = .GetOrdinal("fPARTID")
                fPartCodeOrdinal = .GetOrdinal("PARTCODE")
                fPartCaptionOrdinal = .GetOrdinal("PARTNAME")
                fPartTINOrdinal = .GetOrdinal("fTAXCODE")
                fTypeOrdinal = .GetOrdinal("fTYPE")
                fPartMTCodeOrdinal = .GetOrdinal("fPARTITEMCODE")
                fPartMTCaptionOrdinal = .GetOrdinal("fPARTITEMCAPTION")
                fPartMTUnitOrdinal = .GetOrdinal("fPARTITEMUNIT")
                fPartMTUnitIDOrdinal = .GetOrdinal("fPARTITEMUNITID")
                fPartMTUnitNameOrdinal = .GetOrdinal("fPARTITEMUNITNAME")
                fCoeffOrdinal = .GetOrdinal("fCOEFF")
                fMTIDOrdinal = .GetOrdinal("fITEMID")
                fINTERNALCODEOrdinal = .GetOrdinal("INTERNALCODE")
                fINTERNALCAPTIONOrdinal = .GetOrdinal("INTERNALCAPTION")
                fINTERNALUNITOrdinal = .GetOrdinal("INTERNALUNIT")
                fTSOrdinal = .GetOrdinal("fTS")
            End With
        End Sub

        ''' <summary>
        ''' Builds one row per record in reader order, using the cached ordinals, and hands it to
        ''' the base class through AddRow.
        ''' </summary>
        Protected Overrides Sub ProcessDataReaderRow(ByVal reader As System.Data.SqlClient.SqlDataReader)
            Dim Row As New PartnerMTRow
            With Row
                .PARTID = reader.GetInt32(fPartIDOrdinal)
                .PartCode = reader.GetString(fPartCodeOrdinal)
                .PartCaption = reader.GetString(fPartCaptionOrdinal)
                .PartTIN = reader.GetString(fPartTINOrdinal)
                .Type = reader.GetString(fTypeOrdinal)
                .PartItemCode = reader.GetString(fPartMTCodeOrdinal)
                .PartItemCaption = reader.GetString(fPartMTCaptionOrdinal)
                .PartItemUnit = reader.GetString(fPartMTUnitOrdinal)
                .PartItemUnitID = reader.GetInt16(fPartMTUnitIDOrdinal)
                .PartItemUnitName = reader.GetString(fPartMTUnitNameOrdinal)
                .Coeff = reader.GetDecimal(fCoeffOrdinal)
                .ItemID = reader.GetInt32(fMTIDOrdinal)
                .ItemCode = reader.GetString(fINTERNALCODEOrdinal)
                .ItemCaption = reader.GetString(fINTERNALCAPTIONOrdinal)
                .ItemUnit = reader.GetString(fINTERNALUNITOrdinal)
                ' When the internal unit code is not in the dictionary, ItemUnitName keeps its
                ' default empty string.
                If QntUnits.ContainsKey(.ItemUnit) Then
                    .ItemUnitName = QntUnits(.ItemUnit)
                End If
                ' Copies up to 8 bytes of fTS into the row's existing TS array rather than
                ' allocating a new one.
                reader.GetBytes(fTSOrdinal, 0, .TS, 0, 8)
            End With

            Me.AddRow(Row)
        End Sub

        Public Sub Add(ByVal PartID As Int32, ByVal Type As String, _
                                   ByVal PartItemCode As String, ByVal PartItemCaption As String, _
                                   ByVal PartItemUnit As String, _
                                   ByVal PartItemUnitID As Int16, ByVal PartItemUnitName As String, _
                                   ByVal Coeff As Decimal, _
                                   ByVal ItemID As Int32, _
                                   Optional ByRef ImportedCount As Int32 = 0, Optional ByVal bError As Boolean = True)
            ' Only type, partner item code and caption are cleaned; the unit code and unit name
            ' are sent as given.
            Type = SettingsHelper.RemoveIllegalChars(Type)
            PartItemCode = SettingsHelper.RemoveIllegalChars(PartItemCode)
            PartItemCaption = SettingsHelper.RemoveIllegalChars(PartItemCaption)
            Using Cmd As New SqlClient.SqlCommand

                Cmd.Connection = BOS.Connection
                Cmd.CommandType = Data.CommandType.StoredProcedure
                Cmd.CommandText = "asp_addPartnerMT"
                With Cmd
                    .Parameters.Add("@PartID", System.Data.SqlDbType.Int).Value = PartID
                    .Parameters.Add("@Type", System.Data.SqlDbType.Char, 1).Value = Type
                    .Parameters.Add("@PartItemCode", System.Data.SqlDbType.NVarChar, 60).Value = PartItemCode
                    .Parameters.Add("@PartItemCaption", System.Data.SqlDbType.NVarChar, 150).Value = PartItemCaption
                    .Parameters.Add("@PartItemUnit", System.Data.SqlDbType.NChar, 3).Value = PartItemUnit
                    .Parameters.Add("@PartItemUnitID", System.Data.SqlDbType.SmallInt).Value = PartItemUnitID
                    .Parameters.Add("@PartItemUnitName", System.Data.SqlDbType.NVarChar, 50).Value = PartItemUnitName
                    .Parameters.Add("@Coeff", System.Data.SqlDbType.SmallMoney).Value = Coeff
                    .Parameters.Add("@ItemID", System.Data.SqlDbType.Int).Value = ItemID
                    .Parameters.Add("@Status", System.Data.SqlDbType.Int).Direction = System.Data.ParameterDirection.Output

                    .ExecuteNonQuery()

                    ' Type "1" selects the material message and anything else the service message,
                    ' the same split as the CASE in the SELECT. The partner code for the message
                    ' is looked up from the cache only when an exception will be thrown.
                    Select Case CInt(.Parameters("@Status").Value)
                        Case 2
                            Dim StrExist As String
                            StrExist = If(Type = "1", Resources.Resources.ExistUnitForPartnerAndMT, Resources.Resources.ExistUnitForPartnerAndService)
                            ImportedCount = 0
                            If bError Then
                                Dim objPart As PartnersCacheRow = BOS.Cache.Partners.GetPartnerByID(PartID, True)
                                Throw New ASException(String.Format(StrExist, objPart.PartCode, PartItemCode, PartItemUnitID))
                            End If
                        Case Else
                            ImportedCount = 1
                    End Select
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Updates a mapping through asp_editPartnerMT. The old partner ID, item code, unit code
        ''' and unit name are sent alongside the new values, and ts is the 8-byte stamp loaded with
        ''' the row. Unlike Add, the strings are not passed through RemoveIllegalChars, and the
        ''' caller supplies partCode for the error message.
        ''' </summary>
        Public Sub Edit(ByVal partID As Int32, _
                        ByVal oldPartID As Int32, _
                        ByVal type As String, _
                        ByVal partCode As String, _
                                    ByVal partItemCode As String, _
                                    ByVal oldPartItemCode As String, _
                                    ByVal partItemCaption As String, _
                                    ByVal partItemUnitCode As String, _
                                    ByVal oldPartItemUnitCode As String, _
                                    ByVal partItemUnitID As Int16, _
                                    ByVal partItemUnitName As String, _
                                    ByVal oldPartItemUnitName As String, _
                                    ByVal coeff As Decimal, _
                                    ByVal itemID As Int32, _
                                    ByVal ts As Byte())

            Using Cmd As New SqlClient.SqlCommand

                Cmd.Connection = BOS.Connection
                Cmd.CommandType = Data.CommandType.StoredProcedure
                Cmd.CommandText = "asp_editPartnerMT"
                With Cmd
                    .Parameters.Add("@PartID", System.Data.SqlDbType.Int).Value = partID
                    .Parameters.Add("@OldPartID", System.Data.SqlDbType.Int).Value = oldPartID
                    .Parameters.Add("@Type", System.Data.SqlDbType.Char, 1).Value = type
                    .Parameters.Add("@PartItemCode", System.Data.SqlDbType.NVarChar, 60).Value = partItemCode
                    .Parameters.Add("@OldPartItemCode", System.Data.SqlDbType.NVarChar, 60).Value = oldPartItemCode
                    .Parameters.Add("@PartItemCaption", System.Data.SqlDbType.NVarChar, 150).Value = partItemCaption
                    .Parameters.Add("@PartItemUnit", System.Data.SqlDbType.NChar, 3).Value = partItemUnitCode
                    .Parameters.Add("@OldPartItemUnit", System.Data.SqlDbType.NChar, 3).Value = oldPartItemUnitCode
                    .Parameters.Add("@PartItemUnitID", System.Data.SqlDbType.SmallInt).Value = partItemUnitID
                    .Parameters.Add("@PartItemUnitName", System.Data.SqlDbType.NVarChar, 50).Value = partItemUnitName
                    .Parameters.Add("@OldPartItemUnitName", System.Data.SqlDbType.NVarChar, 50).Value = oldPartItemUnitName
                    .Parameters.Add("@Coeff", System.Data.SqlDbType.SmallMoney).Value = coeff
                    .Parameters.Add("@ItemID", System.Data.SqlDbType.Int).Value = itemID
                    .Parameters.Add("@TS", System.Data.SqlDbType.VarBinary, 8).Value = ts

                    .Parameters.Add("@Status", System.Data.SqlDbType.Int).Direction = System.Data.ParameterDirection.Output
                    .Parameters.Add("@RowCount", System.Data.SqlDbType.Int).Direction = System.Data.ParameterDirection.Output

                    .ExecuteNonQuery()

                    ' The duplicate check runs before the row-count check, so a status of 2 raises
                    ' the duplicate message even when @RowCount is also 0.
                    Select Case CInt(.Parameters("@Status").Value)
                        Case 2
                            Throw New ASException(String.Format(If(type = "1", Resources.Resources.ExistUnitForPartnerAndMT, Resources.Resources.ExistUnitForPartnerAndService), partCode, partItemCode, partItemUnitID))
                    End Select

                    ' A row count of 0 raises the row-changed error, for example when the stored
                    ' procedure found no row to update.
                    If CInt(.Parameters("@RowCount").Value) = 0 Then
                        Throw New ASException(QuataVik.Core.Resources.RowChangedWhenEdited)
                    End If
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Removes one mapping through asp_deletePartnerMT, identified by partner ID, partner item
        ''' code, unit code and unit ID, together with the row's stamp.
        ''' </summary>
        Public Sub Delete(ByVal PartID As Int32, _
                            ByVal PartItemCode As String, _
                            ByVal PartItemUnit As String, _
                            ByVal PartItemUnitID As Int16, _
                            ByVal TS As Byte())
            Using Cmd As New SqlClient.SqlCommand

                Cmd.Connection = BOS.Connection
                Cmd.CommandType = Data.CommandType.StoredProcedure
                Cmd.CommandText = "asp_deletePartnerMT"
                With Cmd
                    .Parameters.Add("@PartID", System.Data.SqlDbType.Int).Value = PartID
                    .Parameters.Add("@PartItemCode", System.Data.SqlDbType.NVarChar, 60).Value = PartItemCode
                    .Parameters.Add("@PartItemUnit", System.Data.SqlDbType.NChar, 3).Value = PartItemUnit
                    .Parameters.Add("@PartItemUnitID", System.Data.SqlDbType.SmallInt).Value = PartItemUnitID
                    .Parameters.Add("@TS", System.Data.SqlDbType.VarBinary, 8).Value = TS

                    .Parameters.Add("@RowCount", System.Data.SqlDbType.Int).Direction = System.Data.ParameterDirection.Output

                    .ExecuteNonQuery()

                    ' Zero affected rows raises the row-changed-when-deleted error instead of
                    ' returning silently.
                    If CInt(.Parameters("@RowCount").Value) = 0 Then
                        Throw New ASException(QuataVik.Core.Resources.RowChangedWhenDeleted)
                    End If
                End With
            End Using
        End Sub

    End Class

End Namespace
