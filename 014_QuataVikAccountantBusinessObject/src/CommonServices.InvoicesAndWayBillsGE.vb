' Helpers for GE invoice and waybill handling, plus a few partner turnover reports, on the shared
' CommonServices class. Each method builds its own SqlCommand on myBOS.Connection(), runs one
' query or stored procedure, and disposes the command with Using; the only shared state is that
' connection and the myBOS cache. Links between local documents and external waybill or invoice
' ids are written by StoreWayBillInvoiceIds and removed by DeleteFromWayBillInvoiceIds. The
' Exists* lookups then read WAYBILLINVOICEIDS to find which local document already owns an id. The
' GetTurnFull* reports call a balance helper and a turnover helper, then derive the opening
' balance from those two results.
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core.CollectionExtension
Imports QuataVik.Core.DataBaseExtension
Imports QuataVik.Core.DateTimeExtension
Imports QuataVik.Core.DecimalExtension
Imports QuataVik.Core.IntegerExtension
Imports QuataVik.Core.StringExtension
Imports QuataVik.Core.GE.Common

Partial Public Class CommonServices
    Inherits Core.CommonServicesBase

#Region "INVOICE UNIT (GE) related methods"

    ''' <summary>
    ''' Appends one eInvoicing.Good to Goods for each specification row whose ItemType is "2". Rows
    ''' of any other type are skipped, and goods already in the list are left alone.
    ''' </summary>
    Public Sub AddServicesToInvoiceUnitGE(ByVal MTInvoiceDoc As MTInvoiceGE, ByRef Goods As List(Of eInvoicing.Good))
        Dim NewService As eInvoicing.Good
        For Each Service As MTInvoiceRetail.MTInvoiceSpecificationRow In MTInvoiceDoc.MTList
            ' ItemType is held as a string, so the test compares against the text "2" and not
            ' against a number.
            If Service.ItemType = "2" Then
                NewService = New eInvoicing.Good
                NewService.Id = 0
                NewService.Name = Service.ItemName
                NewService.Quantity = Service.Quantity
                ' Amounts must be in the national currency. When the document already uses
                ' myBOS.NCC, Summa is copied unchanged.
                If MTInvoiceDoc.CurrCode = myBOS.NCC Then
                    NewService.Amount = Service.Summa
                Else
                    ' Converts using a rate quoted per CurrExChngBase units and rounds to 2
                    ' places. For example, Summa 100 with rate 27 per base 10 gives 100 * 27 / 10
                    ' = 270.00.
                    NewService.Amount = RoundAs((Service.Summa * MTInvoiceDoc.CurrExChngRate) / MTInvoiceDoc.CurrExChngBase, 2)
                End If
                NewService.ExciseId = 0
                ' -1 is the value left on the good when the document's VAT type is none of "1",
                ' "2" or "4".
                NewService.VATAmount = -1
                ' For types "1" and "2", VAT is computed only when the converted amount is
                ' non-zero and the row is marked VAT. Otherwise it stays -1, which is different
                ' from the 0 that type "4" sets.
                If MTInvoiceDoc.VATType = "1" OrElse MTInvoiceDoc.VATType = "2" Then
                    If NewService.Amount <> 0 AndAlso Service.VAT Then
                        NewService.VATAmount = CalcVATAmountByType(NewService.Amount, MTInvoiceDoc.VATType, 2)
                    End If
                ElseIf MTInvoiceDoc.VATType = "4" Then
                    ' Type "4" always gives an explicit zero VAT amount, whatever the row's VAT
                    ' flag and amount.
                    NewService.VATAmount = 0
                End If
                ' Every service good gets this same fixed unit text; the row's own unit is not
                ' used.
                NewService.Unit = "მომსახურება"
                Goods.Add(NewService)
            End If
        Next Service
    End Sub

    ''' <summary>
    ''' Finds the local document linked to a waybill id. The shipping type chooses the document type
    ''' to search: internal shipping looks for move documents, reversion looks for customer-return
    ''' documents, and every other type looks for invoice documents. ReturnedISN receives the fISN
    ''' of the first matching link, or Nothing when there is no match.
    ''' </summary>
    Public Function ExistsDocumentByWayBillID(ByVal WayBillId As String, ByVal ShippingType As GEConst.ShippingTypes, Optional ByRef ReturnedISN As Guid = Nothing) As Boolean
        Dim DocType As DocumentType
        Select Case ShippingType
            Case GEConst.ShippingTypes.InternalShipping
                DocType = DocumentType.MTMoveDoc
            Case GEConst.ShippingTypes.Reversion
                DocType = DocumentType.MTReturnFromCustomerDoc
            Case Else
                DocType = DocumentType.MTInvoiceDoc
        End Select
        ' Returns come from inside the Using blocks, so the reader and the command are disposed on
        ' both the True and the False paths.
        Using Command As New SqlClient.SqlCommand()
            Command.Connection = myBOS.Connection()
            Command.CommandText = " SELECT fISN FROM WAYBILLINVOICEIDS " & _
                                  " WHERE fDOCTYPE = @DocType " & _
                                  "   AND fWAYBILLID = @WayBillId "
            With Command
                .Parameters.Add("@DocType", SqlDbType.TinyInt).Value = DocType
                ' The id is trimmed and sent as NVarChar(10), so it matches only when the trimmed
                ' value equals the stored fWAYBILLID.
                .Parameters.Add("@WayBillId", SqlDbType.NVarChar, 10).Value = WayBillId.Trim()

                'EXIST_SELECTING_SCHEME
                Using DR As SqlClient.SqlDataReader = .ExecuteReader()
                    With DR
                        ' Only the first row read is used. If the same waybill id were linked more
                        ' than once for this type, the other rows would be ignored.
                        If .Read Then
                            ReturnedISN = .GetGuid(.GetOrdinal("fISN"))
                            Return True
                        Else
                            ReturnedISN = Nothing
                            Return False
                        End If
                    End With
                End Using
            End With
        End Using
    End Function

    ''' <summary>
    ''' Same lookup as ExistsDocumentByWayBillID, but the document type is fixed to income
    ''' documents, so no shipping type is needed.
    ''' </summary>
    Public Function ExistsMTIncomeByWayBillID(ByVal WayBillId As String, Optional ByRef ReturnedISN As Guid = Nothing) As Boolean
        Using Command As New SqlClient.SqlCommand()
            Command.Connection = myBOS.Connection()
            Command.CommandText = " SELECT fISN FROM WAYBILLINVOICEIDS " & _
                                  " WHERE fDOCTYPE = @DocType " & _
                                  "   AND fWAYBILLID = @WayBillId "
            With Command
                .Parameters.Add("@DocType", SqlDbType.TinyInt).Value = DocumentType.MTIncomeDoc
                .Parameters.Add("@WayBillId", SqlDbType.NVarChar, 10).Value = WayBillId.Trim()

                'EXIST_SELECTING_SCHEME
                Using DR As SqlClient.SqlDataReader = .ExecuteReader()
                    With DR
                        If .Read Then
                            ReturnedISN = .GetGuid(.GetOrdinal("fISN"))
                            Return True
                        Else
                            ReturnedISN = Nothing
                            Return False
                        End If
                    End With
                End Using
            End With
        End Using
    End Function

    ''' <summary>
    ''' General form of the waybill lookup: the caller passes the document type code directly, and
    ''' it is sent as TinyInt.
    ''' </summary>
    Public Function ExistsMTDocByTypeWayBillID(ByVal DocType As Short, ByVal WayBillId As String, Optional ByRef ReturnedISN As Guid = Nothing) As Boolean
        Using Command As New SqlClient.SqlCommand()
            Command.Connection = myBOS.Connection()
            Command.CommandText = " SELECT fISN FROM WAYBILLINVOICEIDS " & _
                                  " WHERE fDOCTYPE = @DocType " & _
                                  "   AND fWAYBILLID = @WayBillId "
            With Command
                .Parameters.Add("@DocType", SqlDbType.TinyInt).Value = DocType
                .Parameters.Add("@WayBillId", SqlDbType.NVarChar, 10).Value = WayBillId.Trim()

                'EXIST_SELECTING_SCHEME
                Using DR As SqlClient.SqlDataReader = .ExecuteReader()
                    With DR
                        If .Read Then
                            ReturnedISN = .GetGuid(.GetOrdinal("fISN"))
                            Return True
                        Else
                            ReturnedISN = Nothing
                            Return False
                        End If
                    End With
                End Using
            End With
        End Using
    End Function

    ''' <summary>
    ''' Looks up an external invoice id in two passes. It checks invoice-unit GE documents first and
    ''' falls back to ordinary invoice documents, so when both exist the invoice-unit document's ISN
    ''' is returned.
    ''' </summary>
    Public Function ExistsInvoiceByInvoiceID(ByVal InvoiceId As String, Optional ByRef ReturnedISN As Guid = Nothing) As Boolean
        Dim dbExists As Boolean = False
        ' Cleared up front so that callers see Nothing whenever neither pass finds a match.
        ReturnedISN = Nothing
        Using Command As New SqlClient.SqlCommand()
            With Command
                .Connection = myBOS.Connection()
                .CommandText = " SELECT fISN FROM WAYBILLINVOICEIDS " & _
                                      " WHERE fDOCTYPE = @DocType " & _
                                      "   AND fINVOICEID = @InvoiceId "
                .Parameters.Add("@DocType", SqlDbType.TinyInt).Value = DocumentType.MTInvoiceUnitGEDoc
                .Parameters.Add("@InvoiceId", SqlDbType.NVarChar, 10).Value = InvoiceId.Trim()

                'EXIST_SELECTING_SCHEME
                Using DR As SqlClient.SqlDataReader = .ExecuteReader()
                    With DR
                        If .Read Then
                            ReturnedISN = .GetGuid(.GetOrdinal("fISN"))
                            dbExists = True
                        End If
                    End With
                End Using
                ' The first reader has been disposed by this point. That is required before a
                ' second ExecuteReader can run on the same command and connection.
                If dbExists Then Return dbExists

                ' Reuses the same command and the already-set @InvoiceId; only the document type
                ' changes for the second pass.
                .Parameters("@DocType").Value = DocumentType.MTInvoiceDoc

                'EXIST_SELECTING_SCHEME
                Using DR As SqlClient.SqlDataReader = .ExecuteReader()
                    With DR
                        If .Read Then
                            ReturnedISN = .GetGuid(.GetOrdinal("fISN"))
                            Return True
                        Else
                            ReturnedISN = Nothing
                            Return False
                        End If
                    End With
                End Using

            End With
        End Using
    End Function

    ''' <summary>
    ''' Invoice-id lookup restricted to received-service documents. ReturnedISN is set only when a
    ''' link is found.
    ''' </summary>
    Public Function ExistsReceivedServiceByInvoiceID(ByVal InvoiceId As String, Optional ByRef ReturnedISN As Guid = Nothing) As Boolean
        ReturnedISN = Nothing
        Using Command As New SqlClient.SqlCommand()
            Command.Connection = myBOS.Connection()
            Command.CommandText = " SELECT fISN FROM WAYBILLINVOICEIDS " & _
                                  " WHERE fDOCTYPE = @DocType " & _
                                  "   AND fINVOICEID = @InvoiceId "
            With Command
                .Parameters.Add("@DocType", SqlDbType.TinyInt).Value = DocumentType.ReceivedServiceDoc
                .Parameters.Add("@InvoiceId", SqlDbType.NVarChar, 10).Value = InvoiceId.Trim()

                'EXIST_SELECTING_SCHEME
                Using DR As SqlClient.SqlDataReader = .ExecuteReader()
                    With DR
                        If .Read Then
                            ReturnedISN = .GetGuid(.GetOrdinal("fISN"))
                            Return True
                        End If
                    End With
                End Using

            End With
        End Using

        ' Reached only when the reader returned no row; ReturnedISN is still Nothing from the
        ' assignment at the start.
        Return False
    End Function

    ''' <summary>
    ''' Checks whether an invoice-unit GE document with this ISN exists in DOCUMENTS. By default,
    ''' documents whose fDOCSTATE is 99 are excluded. With IsFullDelete they are counted as well, so
    ''' that state no longer hides the document.
    ''' </summary>
    Public Function ExistsBaseDocForMTInvoiceGE(ByVal MTInvoiceGEISN As Guid, Optional IsFullDelete As Boolean = False) As Boolean
        Using Command As New SqlClient.SqlCommand()
            Command.Connection = myBOS.Connection()
            With Command
                ' The state condition is spliced into the SQL text as the literal 99 instead of a
                ' parameter. When IsFullDelete is True it is omitted entirely.
                .CommandText = " SELECT fISN FROM DOCUMENTS " & _
                                      " WHERE fDOCTYPE = @DocType " &
                                          If(Not IsFullDelete, "   AND NOT fDOCSTATE = " & CStr(CByte(99)), "") & _
                                      "    AND fISN = @ISN "
                .Parameters.Add("@DocType", SqlDbType.TinyInt).Value = DocumentType.MTInvoiceUnitGEDoc
                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = MTInvoiceGEISN

                'EXIST_SELECTING_SCHEME
                Using DR As SqlClient.SqlDataReader = .ExecuteReader()
                    If DR.Read Then
                        Return True
                    Else
                        Return False
                    End If
                End Using

            End With
        End Using
    End Function

    ''' <summary>
    ''' Records the waybill and invoice ids for a document through the stored procedure, keyed by
    ''' the document's ISN and DocType. These are the columns the Exists* lookups filter on. The ids
    ''' are passed as given, without trimming.
    ''' </summary>
    Public Sub StoreWayBillInvoiceIds(ByVal wayBillId As String, ByVal invoiceId As String, ByVal doc As Document)
        Using comm As New SqlClient.SqlCommand
            comm.Connection = myBOS.Connection
            comm.CommandType = CommandType.StoredProcedure
            comm.CommandText = "asp_storeWayBillInvoiceIds"
            With comm
                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = doc.ISN
                .Parameters.Add("@WayBillId", SqlDbType.NVarChar, 10).Value = wayBillId
                .Parameters.Add("@InvoiceId", SqlDbType.NVarChar, 10).Value = invoiceId
                .Parameters.Add("@DocType", SqlDbType.TinyInt).Value = doc.DocType

                'EXEC_SCHEME
                .ExecuteNonQuery()

            End With 'comm
        End Using
    End Sub


    ''' <summary>
    ''' Removes the stored id links for a document by its ISN alone, whatever its document type.
    ''' </summary>
    Public Sub DeleteFromWayBillInvoiceIds(ByVal docISN As Guid)
        Using comm As New SqlClient.SqlCommand
            comm.Connection = myBOS.Connection
            comm.CommandType = CommandType.StoredProcedure
            comm.CommandText = "asp_deleteWayBillInvoiceIds"
            With comm
                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = docISN
                .ExecuteNonQuery()
            End With 'comm
        End Using
    End Sub

    ''' <summary>
    ''' Returns the fMTID of the first material whose fBARCODE equals the given barcode. The barcode
    ''' is compared exactly as passed, with no trimming.
    ''' </summary>
    Public Function GetMaterialIDByBarCode(ByVal BarCode As String) As Integer
        Using Command As New SqlClient.SqlCommand()
            Command.Connection = myBOS.Connection()
            Command.CommandText = " SELECT fMTID FROM MATERIALS " & _
                                  " WHERE fBARCODE = @BarCode "
            With Command
                .Parameters.Add("@BarCode", SqlDbType.NVarChar, 20).Value = BarCode

                'EXIST_SELECTING_SCHEME
                Using DR As SqlClient.SqlDataReader = .ExecuteReader()
                    With DR
                        If .Read Then
                            Return .GetInt32(.GetOrdinal("fMTID"))
                        End If
                    End With
                End Using
            End With
        End Using
        ' -1 means no material carries this barcode; callers must test for it before using the id.
        Return -1
    End Function

    ''' <summary>
    ''' Looks up how a partner's own item code and unit map to a local material in PARTNERSMT. It
    ''' always returns a row object; when there is no mapping, only ItemID is set, to -1, and the
    ''' other fields stay at their defaults.
    ''' </summary>
    Public Function GetMTFromMapping(ByVal PartID As Integer, ByVal PartMTCode As String, ByVal Unit As String) As PartnerMTRow
        Dim NewMT As New PartnerMTRow
        ' Set before the query so that ItemID = -1 can serve as the not-found signal to callers.
        NewMT.ItemID = -1
        Using Command As New SqlClient.SqlCommand()
            Command.Connection = myBOS.Connection()
            Command.CommandText = " SELECT * FROM PARTNERSMT " & _
                                  " WHERE fPARTID = @PartID AND fPARTITEMCODE = @PartItemCode " & _
                                  " AND fPARTITEMUNIT = @Unit "
            With Command
                .Parameters.Add("@PartID", SqlDbType.Int).Value = PartID
                .Parameters.Add("@PartItemCode", SqlDbType.NVarChar, 60).Value = PartMTCode.Trim()
                .Parameters.Add("@Unit", SqlDbType.NChar, 3).Value = Unit

                'EXIST_SELECTING_SCHEME
                Using DR As SqlClient.SqlDataReader = .ExecuteReader()
                    With DR
                        If .Read Then
                            NewMT.ItemID = .GetInt32(.GetOrdinal("fITEMID"))

                            NewMT.Coeff = .GetDecimal(.GetOrdinal("fCOEFF"))
                            NewMT.PartItemCode = .GetString(.GetOrdinal("fPARTITEMCODE"))
                            NewMT.PartItemCaption = .GetString(.GetOrdinal("fPARTITEMCAPTION"))
                            NewMT.PartItemUnit = .GetString(.GetOrdinal("fPARTITEMUNIT"))
                            ' fPARTITEMUNITID is read as a 16-bit integer, so the column must be
                            ' smallint for GetInt16 to succeed.
                            NewMT.PartItemUnitID = .GetInt16(.GetOrdinal("fPARTITEMUNITID"))
                            NewMT.PartItemUnitName = .GetString(.GetOrdinal("fPARTITEMUNITNAME"))

                            '--- get TS
                            .GetBytes(.GetOrdinal("fTS"), 0, NewMT.TS, 0, 8)
                        End If
                    End With 'DR
                End Using
            End With
        End Using
        ' After the query, NewMT.TS also holds the 8 bytes of the row's fTS column, copied by
        ' GetBytes into that buffer.
        Return NewMT
    End Function

    ''' <summary>
    ''' Finds a material by its trimmed caption and unit code. A unit caption is also checked,
    ''' unless the caption given is empty or blank. The first matching fMTID is returned, or -1 when
    ''' nothing matches.
    ''' </summary>
    Public Function GetMaterialIDByUnitCode_Caption(ByVal Caption As String, ByVal UnitCode As String, ByVal UnitCaption As String) As Integer
        Using Command As New SqlClient.SqlCommand()
            With Command
                .Connection = myBOS.Connection()
                .CommandTimeout = myBOS.ReportQueryTimeout
                ' RTRIM on both sides makes padding in the NChar unit code and in stored captions
                ' irrelevant. The OR clause turns the unit-caption test off when @UnitCaption
                ' trims to empty.
                .CommandText = " SELECT TOP(1) fMTID  " &
                                " FROM MATERIALS AS M   " &
                                "   INNER JOIN QNTUNIT AS QNT           " &
                                "       ON (M.fUNIT = QNT.fCODE) " &
                                " WHERE RTRIM(M.fUNIT) = @UnitCode " &
                                "   AND RTRIM(M.fCAPTION) = @Caption " &
                                "   AND (RTRIM(QNT.fCAPTION) = @UnitCaption OR RTRIM(@UnitCaption) = '') "

                ' Only the caption is trimmed in code; the unit values rely on RTRIM inside the
                ' SQL.
                .Parameters.Add("@Caption", SqlDbType.NVarChar, 200).Value = Caption.Trim()
                .Parameters.Add("@UnitCode", SqlDbType.NChar, 3).Value = UnitCode
                .Parameters.Add("@UnitCaption", SqlDbType.NVarChar, 50).Value = UnitCaption

                'EXIST_SELECTING_SCHEME
                Using DR As SqlClient.SqlDataReader = .ExecuteReader()
                    With DR
                        If .Read Then
                            Return .GetInt32(.GetOrdinal("fMTID"))
                        End If
                    End With 'DR
                End Using
            End With
        End Using

        Return -1
    End Function

    ''' <summary>
    ''' Reads one invoice list row by document ISN and row id into the ByRef outputs. If no such row
    ''' exists, every output keeps the value the caller passed in, so callers cannot tell a missing
    ''' row from unchanged data.
    ''' </summary>
    Public Sub GetDataFromInvoiceListRow(ByVal ISN As Guid, ByVal RowID As Integer, ByRef Quantity As Decimal, ByRef InitPrice As Decimal, ByRef Discount As Decimal, ByRef Price As Decimal, ByRef Summ As Decimal, ByRef VAT As Boolean)
        Using Command As New SqlClient.SqlCommand()
            With Command
                .Connection = myBOS.Connection()
                .CommandText = "SELECT fQUANTITY, fINITPRICE, fDISCOUNT, fPRICE, fSUMMA, fVAT FROM MTINVOICELIST WHERE fISN = @ISN AND fROWID = @RowID "
                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                .Parameters.Add("@RowID", SqlDbType.Int).Value = RowID

                'EXEC_SELECTING_SCHEME
                Using DR As SqlClient.SqlDataReader = .ExecuteReader
                    With DR
                        ' fVAT is read with GetBoolean, so it must be a bit column; the other five
                        ' values must be decimal columns.
                        If .Read Then
                            Quantity = .GetDecimal(.GetOrdinal("fQUANTITY"))
                            InitPrice = .GetDecimal(.GetOrdinal("fINITPRICE"))
                            Discount = .GetDecimal(.GetOrdinal("fDISCOUNT"))
                            Price = .GetDecimal(.GetOrdinal("fPRICE"))
                            Summ = .GetDecimal(.GetOrdinal("fSUMMA"))
                            VAT = .GetBoolean(.GetOrdinal("fVAT"))
                        End If
                    End With
                End Using
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Resolves a unit name to its QNTUNIT code by matching it, case-insensitively, against either
    ''' the brief or the caption. Returns the first match, or an empty string.
    ''' </summary>
    Public Function GetQntUnitCodeByName(ByVal UnitName As String) As String
        ' Null, empty or whitespace names skip the query entirely and return an empty string.
        If Not String.IsNullOrWhiteSpace(UnitName) Then
            Using Command As New SqlClient.SqlCommand()
                Command.Connection = myBOS.Connection()
                Command.CommandText = " SELECT TOP(1) fCODE FROM QNTUNIT " & _
                                      " WHERE UPPER(fBRIEF) = @Brief OR UPPER(fCAPTION) = @Caption "
                With Command
                    ' The name is upper-cased here and the columns are upper-cased in SQL, so the
                    ' match ignores case. The brief parameter is NChar(6), the caption parameter
                    ' NVarChar(50).
                    .Parameters.Add("@Brief", SqlDbType.NChar, 6).Value = UnitName.ToUpper()
                    .Parameters.Add("@Caption", SqlDbType.NVarChar, 50).Value = UnitName.ToUpper()

                    'EXIST_SELECTING_SCHEME
                    Using DR As SqlClient.SqlDataReader = .ExecuteReader()
                        With DR
                            If .Read Then
                                Return .GetString(.GetOrdinal("fCODE"))
                            End If
                        End With
                    End Using
                End With
            End Using
        End If
        Return String.Empty
    End Function

#End Region

#Region "REPORTING"

    ''' <summary>
    ''' Returns the codes of all partners belonging to any of the delimited group codes, including
    ''' partners in groups below each one. Group codes unknown to the cache are skipped. Codes are
    ''' not de-duplicated, so a partner reached through two listed groups appears twice.
    ''' </summary>
    Public Function GetPartnerCodeByGroups(ByVal PartnerGroups As String, ByVal Delimiter As String) As List(Of String)
        Dim PartnerCodes As New List(Of String)
        Dim PartnerGroup As PartnerGroupRow = Nothing

        Using Command As New SqlClient.SqlCommand()
            With Command
                .Connection = myBOS.Connection()
                .CommandTimeout = myBOS.ReportQueryTimeout
                .CommandText = " SELECT fPARTCODE " & _
                               " FROM PARTNERS AS P " & _
                               "   INNER JOIN PARTTYPE AS PT  " & _
                               "      ON (P.fTYPE = PT.fCODE)" & _
                               " WHERE PT.fCODE = @PRGroup " & _
                               "    Or PT.fPATH Like @Path "

                'Partners
                .Parameters.Add("@PRGroup", SqlDbType.NChar, 5)
                ' Both parameters are created once, without values; each loop iteration only
                ' resets their values before running the query again.
                .Parameters.Add("@Path", SqlDbType.NVarChar, 50)

                ' Only the whole string is trimmed, so spaces around a delimiter stay part of each
                ' code passed to the cache lookup.
                Dim PartnerGroupsArray() As String = Split(PartnerGroups.Trim(), Delimiter)
                For Index As Integer = 0 To PartnerGroupsArray.Length - 1
                    Dim PartnerGroupCode As String = PartnerGroupsArray(Index)
                    PartnerGroup = myBOS.Cache.PartnerGroup.GetPartnerGroupByCode(PartnerGroupCode)
                    ' The cache check avoids a query for codes with no known group and supplies
                    ' the path needed for the LIKE match.
                    If PartnerGroup IsNot Nothing Then
                        .Parameters("@PRGroup").Value = PartnerGroupCode
                        ' A group with path P matches its own code through @PRGroup and every
                        ' descendant through paths beginning with P followed by '!'.
                        .Parameters("@Path").Value = PartnerGroup.Path.Trim() & "!%"

                        'EXEC_SELECTING_SCHEME
                        Using DR As SqlClient.SqlDataReader = .ExecuteReader()
                            With DR
                                While .Read()
                                    PartnerCodes.Add(.GetString(0))
                                End While
                            End With
                        End Using
                    End If
                Next Index

            End With 'Command
        End Using

        Return PartnerCodes
    End Function

    ''' <summary>
    ''' Sums debit (IsDebit) or credit entry amounts in a date range for the listed partners. The
    ''' filters are optional: synthetic accounts on either side, and currencies on either side.
    ''' Results are national-currency and currency totals.
    ''' </summary>
    Public Sub GetTurnByPartnerGroups(ByVal IsDebit As Boolean, _
                                      ByVal Partners As String, _
                                      ByVal dBeginDate As DateTime, ByVal dEndDate As DateTime, _
                                      ByVal SyntheticAccDb As String, ByVal SyntheticAccCr As String, _
                                      ByVal CurrCodeDb As String, ByVal CurrCodeCr As String, _
                                      ByRef dTurnCurr As Decimal, ByRef dTurnNCC As Decimal)

        ' Zeroed first, so every early exit, and a query that returns no rows, both report zero
        ' turnover.
        dTurnCurr = 0
        dTurnNCC = 0

        Using comm As New SqlClient.SqlCommand
            With comm
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout

                .CommandText = " SELECT   Sum(ENTR.fSUMM) AS SUMM , Sum(ENTR.fCURSUMM) AS CURSUMM " & _
                               " FROM ENTRIES AS ENTR    " & _
                               " LEFT OUTER JOIN PARTNERS AS PART                 " & _
                               " ON (ENTR.fPARTID = PART.fPARTID) "

                ' A blank account code adds no join, so entries on every account count.
                If (Not String.IsNullOrWhiteSpace(SyntheticAccDb)) Then
                    Dim Account As AccountsCacheRow = myBOS.Cache.Accounts.GetAccountByCode(SyntheticAccDb.Trim, True)
                    ' An account code missing from the cache ends the method with both totals left
                    ' at zero, not with an unfiltered sum.
                    If (Account Is Nothing) Then Exit Sub
                    .CommandText &= "         INNER JOIN CHARTOFACC AS COADb " & _
                                    "                 ON (ENTR.fACC    = COADb.fACC And COADb.fPATH Like @AccPathDb) "
                    ' A leaf account matches only its exact path. A non-leaf account gets '!%'
                    ' appended, so it matches only the accounts beneath it, not the account
                    ' itself.
                    .Parameters.Add("@AccPathDb", SqlDbType.NVarChar, 106).Value = Account.Path.Trim & If(Account.Leaf = True, "", "!%")
                End If

                If Not String.IsNullOrWhiteSpace(SyntheticAccCr) Then
                    Dim Account As AccountsCacheRow = myBOS.Cache.Accounts.GetAccountByCode(SyntheticAccCr.Trim, True)
                    If (Account Is Nothing) Then Exit Sub
                    .CommandText &= "         INNER JOIN CHARTOFACC AS COACr " & _
                                    "                 ON (ENTR.fACCCOR = COACr.fACC And COACr.fPATH Like @AccPathCr) "
                    .Parameters.Add("@AccPathCr", SqlDbType.NVarChar, 106).Value = Account.Path.Trim & If(Account.Leaf = True, "", "!%")
                End If

                ' The debit/credit flag is written into the SQL as the literal 1 or 0. Both dates
                ' are sent as SmallDateTime, so they are rounded to that type's minute precision.
                .CommandText &= " WHERE ENTR.fDATE BETWEEN @DateBegin And @DateEnd " & _
                                " And ENTR.fDBCR = " & If(IsDebit = True, "1", "0") & " "

                .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = dBeginDate
                .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = dEndDate

                ' The partner filter clause is produced by CreateListCondition from the partner
                ' list with "+ " in front, applied to PART.fPARTCODE.
                .CommandText &= Core.StringExtension.CreateListCondition("+ " & Partners, "PART.fPARTCODE", " ", True) & " "

                If Not String.IsNullOrWhiteSpace(CurrCodeDb) Then
                    .CommandText &= " And ENTR.fCUR = @CurrCodeDb "
                    .Parameters.Add("@CurrCodeDb", SqlDbType.NChar, 3).Value = CurrCodeDb
                End If

                If Not String.IsNullOrWhiteSpace(CurrCodeCr) Then
                    .CommandText &= " And ENTR.fCURCOR = @CurrCodeCr "
                    .Parameters.Add("@CurrCodeCr", SqlDbType.NChar, 3).Value = CurrCodeCr
                End If

                ' Grouping by partner group yields one row per group, so the loop below adds the
                ' per-group sums into the two totals.
                .CommandText &= " GROUP BY PART.fTYPE "

                Using Reader As SqlClient.SqlDataReader = .ExecuteReader()
                    With Reader
                        Dim SUMMord As Integer = .GetOrdinal("SUMM")
                        Dim CURSUMMord As Integer = .GetOrdinal("CURSUMM")

                        ' Ordinals are fetched once, before the loop, and reused for each row.
                        While .Read
                            dTurnCurr += .GetDecimal(CURSUMMord)
                            dTurnNCC += .GetDecimal(SUMMord)
                        End While
                    End With
                End Using
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Gives a partner's opening balance, debit and credit turnover, and closing balance over a
    ''' period, in currency and in national currency. Only the closing balance and the turnover are
    ''' queried; the opening balance is derived from them.
    ''' </summary>
    Public Sub GetTurnFullByPartner(ByVal SyntheticAcc As String, ByVal intPartID As Integer, ByVal dBeginDate As Date, ByVal dEndDate As Date, _
                                    Optional ByVal CurrCode As String = "", _
                                    Optional ByRef dRemBeginCurr As Decimal = Nothing, Optional ByRef dDbTurnCurr As Decimal = Nothing, Optional ByRef dCrTurnCurr As Decimal = Nothing, Optional ByRef dRemEndCurr As Decimal = Nothing, _
                                    Optional ByRef dRemBeginNCC As Decimal = Nothing, Optional ByRef dDbTurnNCC As Decimal = Nothing, Optional ByRef dCrTurnNCC As Decimal = Nothing, Optional ByRef dRemEndNCC As Decimal = Nothing)
        ' The closing balance is taken at dEndDate, and the turnover for dBeginDate through
        ' dEndDate. These are the two inputs the derivation below needs.
        GetRemByPartner(SyntheticAcc, intPartID, CurrCode, dEndDate, dRemEndCurr, dRemEndNCC)
        GetTurnByPartner(SyntheticAcc, intPartID, CurrCode, dBeginDate, dEndDate, dDbTurnCurr, dCrTurnCurr, dDbTurnNCC, dCrTurnNCC)

        ' Opening = closing - debit turnover + credit turnover. For example, closing 500, debit
        ' 200 and credit 50 give 500 - 200 + 50 = 350.
        dRemBeginCurr = dRemEndCurr - dDbTurnCurr + dCrTurnCurr
        dRemBeginNCC = dRemEndNCC - dDbTurnNCC + dCrTurnNCC
    End Sub

    ''' <summary>
    ''' Same derivation as GetTurnFullByPartner, with the balance and turnover further narrowed by
    ''' two analytic codes.
    ''' </summary>
    Public Sub GetTurnFullByPartnerAndAnalytics(ByVal SyntheticAcc As String, ByVal intPartID As Integer, _
                                                ByVal Analytic1Code As String, ByVal Analytic2Code As String, _
                                                ByVal dBeginDate As Date, ByVal dEndDate As Date, _
                                                Optional ByVal CurrCode As String = "", _
                                                Optional ByRef dRemBeginCurr As Decimal = Nothing, Optional ByRef dDbTurnCurr As Decimal = Nothing, Optional ByRef dCrTurnCurr As Decimal = Nothing, Optional ByRef dRemEndCurr As Decimal = Nothing, _
                                                Optional ByRef dRemBeginNCC As Decimal = Nothing, Optional ByRef dDbTurnNCC As Decimal = Nothing, Optional ByRef dCrTurnNCC As Decimal = Nothing, Optional ByRef dRemEndNCC As Decimal = Nothing)
        GetRemByPartAndAnalytics(SyntheticAcc, intPartID, Analytic1Code, Analytic2Code, CurrCode, dEndDate, dRemEndCurr, dRemEndNCC)
        GetTurnByPartnerAndAnalytics(SyntheticAcc, intPartID, Analytic1Code, Analytic2Code, CurrCode, dBeginDate, dEndDate, dDbTurnCurr, dCrTurnCurr, dDbTurnNCC, dCrTurnNCC)

        ' Opening balance worked back from the closing balance as before; for example, closing 0,
        ' debit 120 and credit 30 give -90.
        dRemBeginCurr = dRemEndCurr - dDbTurnCurr + dCrTurnCurr
        dRemBeginNCC = dRemEndNCC - dDbTurnNCC + dCrTurnNCC
    End Sub

#End Region

End Class
