' Gathers document-level queries and updates for the CommonServices partial class, most of them
' running their own SqlCommand on the shared myBOS.Connection. They locate saved payment orders,
' build short document descriptions, check whether documents, invoice numbers and accounts exist,
' and manage per-day order numbers. The order-number members work as a group:
' GetDocumentsByOrderNumbers feeds the free-number finders, and ChangeDocumentOrderNumber uses
' GetDocumentByOrderNumber to refuse a number another document already has on the same date.
' CreateHRDocsFromEmployees rebuilds HR documents from the department, position and fee-hold
' history tables, empties those tables and stores the new documents under myBOS transactions.
' Lookups that find nothing return Guid.Empty, Nothing, 0, an empty string or False.
Imports System.Data.SqlClient
Imports System.Text
Imports QuataVik.Accountant.BusinessObjects.EntriesEngine
Imports QuataVik.Core

Partial Public Class CommonServices
    Inherits QuataVik.Core.CommonServicesBase
#Region "Declarations"
#End Region
    ''' <summary>
    ''' Returns the fISN of one saved payment order whose date, currency, sum, payer account and
    ''' receiver account all match, reading the accounts out of the document body through
    ''' asf_GetRekvValue. Returns Guid.Empty when nothing matches. The receiver tax code and the NCC
    ''' sum narrow the search only when they are given, so a blank tax code or a zero SumNCC means
    ''' that field is not checked at all.
    ''' </summary>
    Public Function GetPayOrderByDate(ByVal DocDate As Date, ByVal Curr As String, _
                                      ByVal Sum As Decimal, ByVal PayerAcc As String, _
                                      ByVal ReceiverAcc As String, Optional ReceiverTaxCode As String = "", _
                                      Optional SumNCC As Decimal = 0) As Guid
        Using cmd As New SqlClient.SqlCommand
            With cmd
                .Connection = myBOS.Connection
                ' The document type is embedded in the SQL text as a literal, while the caller's
                ' values go in as parameters. TOP(1) with no ORDER BY means any one of several
                ' matching rows may be returned.
                .CommandText = "SELECT TOP(1) fISN FROM DOCUMENTS " _
                    & "WHERE fDOCTYPE = " & DocumentType.PayOrdDoc & "  " _
                    & " AND fDATE = @Date AND fCUR = @Cur AND fSUMM = @Summ  " _
                    & " AND dbo.asf_GetRekvValue(fBODY, 'PAYERACC') = @PayerAcc  " _
                    & " AND dbo.asf_GetRekvValue(fBODY, 'RECEIVERACC') = @ReceiverAcc "

                If Not String.IsNullOrWhiteSpace(ReceiverTaxCode) Then
                    .CommandText += "  AND dbo.asf_GetRekvValue(fBODY, 'RECEIVERTAXCODE') = @ReceiverTaxCode "
                    .Parameters.Add("@ReceiverTaxCode", SqlDbType.NVarChar, 20).Value = ReceiverTaxCode
                End If

                If SumNCC <> 0 Then
                    .CommandText += "  AND dbo.asf_GetRekvValue(fBODY, 'SUMMANCC') = @SummaNCC"
                    .Parameters.Add("@SummaNCC", SqlDbType.Decimal).Value = SumNCC
                End If

                ' Only documents in the Saved state qualify, and documents in any other state are
                ' excluded.
                .CommandText += "  AND fDOCSTATE = " & DocumentState.Saved & " "

                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = DocDate
                .Parameters.Add("@Cur", SqlDbType.NChar, 3).Value = Curr
                .Parameters.Add("@Summ", SqlDbType.Decimal).Value = Sum
                .Parameters.Add("@PayerAcc", SqlDbType.NVarChar, 22).Value = PayerAcc
                .Parameters.Add("@ReceiverAcc", SqlDbType.NVarChar, 22).Value = ReceiverAcc

                Using da As SqlDataReader = .ExecuteReader()
                    With da
                        If .Read Then Return .GetGuid(0)
                    End With
                End Using
            End With
        End Using
        Return Guid.Empty
    End Function
    ''' <summary>
    ''' Reads the type, date, number, order number and sum of the document with the given fISN and
    ''' formats them with ConfigureDocumentDescription. DecodeDocType turns the stored type byte
    ''' into text first. Returns an empty string when no row exists.
    ''' </summary>
    Public Function GetDocumentDescription(ByVal mISN As System.Guid, ByVal mode As DocumentDescriptionMode) _
        As String
        Using cmd As New SqlCommand
            cmd.Connection = myBOS.Connection
            cmd.CommandText = _
            " SELECT fDOCTYPE, fDATE, fDOCNUM, fORDERNUM, fSUMM " _
            & " FROM DOCUMENTS WHERE fISN = @ISN "

            cmd.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = mISN

            Using da As SqlDataReader = cmd.ExecuteReader
                With da
                    If .Read Then
                        Return ConfigureDocumentDescription(mode, DecodeDocType(.GetByte(.GetOrdinal("fDOCTYPE"))) _
                                                 , .GetString(.GetOrdinal("fDOCNUM")), .GetDateTime(.GetOrdinal("fDATE")) _
                                                 , .GetDecimal(.GetOrdinal("fSUMM")), .GetInt32(.GetOrdinal("fORDERNUM")))
                    Else
                        Return ""
                    End If
                End With
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Builds the same description from an already loaded Document instead of reading the database.
    ''' A Nothing document gives an empty string.
    ''' </summary>
    Public Function GetDocumentDescription(ByVal Doc As Document, ByVal mode As DocumentDescriptionMode) As String
        If Doc IsNot Nothing Then
           Return  ConfigureDocumentDescription(mode, DecodeDocType(Doc.DocType), Doc.DocNum, Doc.DocDate, Doc.Summ _
                                                 , Doc.DocOrderNum)
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Builds the description text from its parts, with mode choosing which parts appear. Mode 0
    ''' gives the type, a space, then "N " and the trimmed number, with no date. TypeDateNum adds ",
    ''' ", the short-date caption and the date. ChangeDayOrderNumber starts with an order-number
    ''' line, then gives type, number and date, and ends with a new line holding the sum. Any other
    ''' mode drops the type and gives only the number and date. Summ and OrderNum are used only for
    ''' ChangeDayOrderNumber.
    ''' </summary>
    Public Function ConfigureDocumentDescription(ByVal mode As DocumentDescriptionMode, ByVal DecodedDocType As String _
                                                 , ByVal DocNumber As String, ByVal DocDate As Date _
                                                 , Optional ByVal Summ As Decimal = 0, Optional ByVal OrderNum As Integer = 0) As String
        Dim DocDescription As New StringBuilder
        If mode = DocumentDescriptionMode.ChangeDayOrderNumber Then
            DocDescription.AppendLine(QuataVik.Core.Resources.OrderNumber & " " & OrderNum)
        End If
        Select Case mode
            Case DocumentDescriptionMode.ChangeDayOrderNumber, DocumentDescriptionMode.TypeDateNum, 0
                DocDescription.Append(DecodedDocType + " ")
        End Select
        DocDescription.Append("N " + DocNumber.Trim)
        ' DocDate <> Nothing compares against the default Date value, so an unset date is left out
        ' of the text even in the dated modes.
        If Not mode = 0 AndAlso DocDate <> Nothing Then DocDescription.Append(", " + QuataVik.Core.Resources.DateShort + " " + DocDate.FormatDDMMYY)
        If mode = DocumentDescriptionMode.ChangeDayOrderNumber Then DocDescription.Append(vbNewLine _
                                                                                           + QuataVik.Core.Resources.Summa + " " + Summ.CurrencyFormat(16, 2))
        Return DocDescription.ToString
    End Function
    ''' <summary>
    ''' Reports whether a document row with this fISN exists. Unless IncludeDeleted is True, a row
    ''' in the Deleted state counts as absent.
    ''' </summary>
    Public Function ExistsDoc(ByVal ISN As Guid _
                   , Optional ByVal IncludeDeleted As Boolean = False) As Boolean

        Using cmd As New SqlCommand
            With cmd
                .Connection = myBOS.Connection
                .CommandText = " IF EXISTS(SELECT * FROM DOCUMENTS " _
                                & " WHERE fISN = @ISN "
                If Not IncludeDeleted Then
                    .CommandText += " AND NOT fDOCSTATE = " & CByte(DocumentState.Deleted) & " "
                End If
                .CommandText += " ) SELECT 1 ELSE SELECT 0 "

                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN

                ' The batch yields a single 1 or 0, so the scalar converts directly and 1 means
                ' found.
                Return CShort(.ExecuteScalar) > 0
            End With
        End Using
    End Function
    ''' <summary>
    ''' Finds the neighbouring document on the same date by day order number. With Direction True it
    ''' returns the nearest one above OrderNumber, taking the first row in ascending order; with
    ''' False it returns the nearest one below, using descending order. IgnoreISN keeps the given
    ''' document out of the result, and Nothing comes back when there is no neighbour. For order
    ''' numbers 10, 20 and 30 on one date, OrderNumber 20 gives the document at 30 going up and the
    ''' one at 10 going down.
    ''' </summary>
    Public Function GetNextDocumentByOrderNumber(ByVal OrderNumber As Integer, ByVal DocDate As Date _
                                                 , ByVal Direction As Boolean _
                                                 , ByVal IgnoreISN As Guid) As Guid?

        Using cmd As New SqlClient.SqlCommand
            With cmd
                .Connection = myBOS.Connection
                .CommandText = "SELECT TOP 1 fISN FROM DOCUMENTS " _
                    & "WHERE fDATE = @DATE AND fORDERNUM " & If(Direction, ">", "<") _
                    & "@ORDERNUM AND fISN <> @ISN  " _
                    & "ORDER BY fORDERNUM " & If(Direction, "ASC", "DESC")

                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = IgnoreISN
                .Parameters.Add("@ORDERNUM", SqlDbType.Int).Value = OrderNumber
                .Parameters.Add("@DATE", SqlDbType.SmallDateTime).Value = DocDate
                Using da As SqlDataReader = .ExecuteReader
                    If da.Read Then
                        Return da.GetGuid(0)
                    Else
                        Return Nothing
                    End If
                End Using
            End With
        End Using

    End Function
    ''' <summary>
    ''' Returns a document other than IgnoreISN that already holds exactly this order number on this
    ''' date, or Nothing. ChangeDocumentOrderNumber relies on it to refuse a number that is already
    ''' taken.
    ''' </summary>
    Public Function GetDocumentByOrderNumber(ByVal OrderNumber As Integer, _
                                             ByVal DocDate As Date, ByVal IgnoreISN As Guid) As Guid?

        Using cmd As New SqlClient.SqlCommand
            With cmd
                .Connection = myBOS.Connection
                .CommandText = "SELECT fISN FROM DOCUMENTS " _
                    & "WHERE fDATE = @DATE AND " _
                    & " fORDERNUM = @ORDERNUM AND fISN <> @ISN "

                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = IgnoreISN
                .Parameters.Add("@ORDERNUM", SqlDbType.Int).Value = OrderNumber
                .Parameters.Add("@DATE", SqlDbType.SmallDateTime).Value = DocDate

                Using da As SqlDataReader = .ExecuteReader
                    If da.Read Then
                        Return da.GetGuid(0)
                    Else
                        Return Nothing
                    End If
                End Using
            End With
        End Using
    End Function
    ''' <summary>
    ''' Lists every other document on the date that lies beyond OrderNumber in the chosen direction,
    ''' with its order number, sorted nearest first. The free-number finders walk this list looking
    ''' for gaps. An empty list is returned when nothing lies beyond.
    ''' </summary>
    Public Function GetDocumentsByOrderNumbers(ByVal OrderNumber As Integer, ByVal DocDate As Date _
                                               , ByVal Direction As Boolean _
                                               , ByVal IgnoreISN As Guid) As List(Of DocumentDayOrder)
        Dim arr As New List(Of DocumentDayOrder)
        Using command As New SqlClient.SqlCommand
            With command
                .Connection = myBOS.Connection
                .CommandText = "SELECT fISN, fORDERNUM FROM DOCUMENTS " _
                    & "WHERE fDATE = @DATE AND fORDERNUM " & If(Direction, ">", "<") _
                        & "@ORDERNUM AND fISN <> @ISN  " _
                        & "ORDER BY fORDERNUM " & If(Direction, "ASC", "DESC")

                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = IgnoreISN
                .Parameters.Add("@ORDERNUM", SqlDbType.Int).Value = OrderNumber
                .Parameters.Add("@DATE", SqlDbType.SmallDateTime).Value = DocDate

                Using da As SqlDataReader = .ExecuteReader
                    While da.Read
                        arr.Add(New DocumentDayOrder With {.ISN = da.GetGuid(0), .OrderNum = da.GetInt32(1)})
                    End While
                End Using
            End With
        End Using
        Return arr
    End Function
    ''' <summary>
    ''' Gives a draft document a new day order number. The document is loaded first because its
    ''' draft state, date and fixed-asset flag decide what happens. A non-draft document, or a
    ''' number already used by another document on the same date, raises ASException before anything
    ''' is written.
    ''' </summary>
    Public Sub ChangeDocumentOrderNumber(ByVal ISN As Guid, ByVal OrderNumber As Integer, _
                                         Optional ByVal UpdateMaxOrderNum As Boolean = True)
        Dim doc As Document = myBOS.CS.LoadDocument(ISN, False)

        If Not doc.IsDraft Then Throw New ASException(Resources.Resources.ForDayOrderNumberChangeDocMustBeDraft)

        If GetDocumentByOrderNumber(OrderNumber, doc.DocDate, ISN).HasValue Then
            Throw New ASException(String.Format(QuataVik.Core.Resources.DayOrderNumberAssignedAnotherDocument, OrderNumber _
              , doc.DocDate.FormatDDMMYY))
        End If

        Using command As New SqlCommand
            With command
                .Connection = myBOS.Connection
                .CommandText = " UPDATE DOCUMENTS SET fORDERNUM = @ORDERNUM, fCHANGEDATE = getdate() " _
                        & " WHERE fISN = @ISN "
                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                .Parameters.Add("@ORDERNUM", SqlDbType.Int).Value = OrderNumber
                .ExecuteNonQuery()

                ' Fixed-asset documents also carry the order number in FAOPERATIONS. It is updated
                ' with the @ISN and @ORDERNUM parameters that are still attached to the command.
                If doc.IsFixedAssetsDocument Then
                    .CommandText = " UPDATE FAOPERATIONS SET fORDERNUM = @ORDERNUM WHERE fISN = @ISN "
                    .ExecuteNonQuery()
                End If

                ' The parameters are cleared because the stored procedure takes a different set.
                ' asp_updateDocMaxOrderNumIfNeeded receives the document date and the new number.
                If UpdateMaxOrderNum Then
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_updateDocMaxOrderNumIfNeeded"
                    .Parameters.Clear()
                    .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = doc.DocDate
                    .Parameters.Add("@OrderNum", SqlDbType.Int).Value = OrderNumber
                    .ExecuteNonQuery()
                End If
            End With
        End Using
        ' doc was loaded before the update, so DocOrderNum still holds the old number. The log
        ' text therefore reads old -> new, for example 30 -> 25.
        doc.WriteToLog(DocumentLogOp.OrderNumberChanged, doc.DocOrderNum & " -> " & OrderNumber, True)
    End Sub
    ''' <summary>
    ''' Reads the stored day order number of one document, or 0 when the document is not found.
    ''' </summary>
    Public Function GetDocumentOrderNumberByISN(ByVal ISN As Guid) As Integer
        Using command As New SqlCommand
            With command
                .Connection = myBOS.Connection
                .CommandText = "SELECT fORDERNUM FROM DOCUMENTS " _
                    & "WHERE fISN = @ISN "
                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                Using da As SqlDataReader = .ExecuteReader
                    If da.Read Then
                        Return da.GetInt32(0)
                    Else
                        Return 0
                    End If
                End Using
            End With
        End Using
    End Function
    ''' <summary>
    ''' Picks a free order number below OrderNumber. It walks the lower documents nearest first and
    ''' returns the midpoint of the first gap wider than one; if there is no such gap, it goes 10
    ''' below the lowest. With OrderNumber 50 and others at 40, 39 and 20: 40 and 39 are adjacent,
    ''' 39 and 20 leave a gap, so the result is (39 + 20) \ 2 = 29. With no lower documents,
    ''' OrderNumber itself is returned. The gap between OrderNumber and the nearest lower document
    ''' is not considered.
    ''' </summary>
    Public Function GetPreviousFreeOrderNumber(ByVal ISN As Guid _
                                  , ByVal OrderNumber As Integer, ByVal DocDate As Date) As Integer
        Dim arr As List(Of DocumentDayOrder) = GetDocumentsByOrderNumbers(OrderNumber, DocDate, False, ISN)
        If arr.Count > 0 Then
            For i As Integer = 0 To arr.Count - 1
                ' The last-element check runs first, so arr(i + 1) is never read past the end of
                ' the list.
                If i = arr.Count - 1 Then
                    Return arr(i).OrderNum - 10
                End If
                If arr(i).OrderNum - 1 > arr(i + 1).OrderNum Then
                    Return (arr(i).OrderNum + arr(i + 1).OrderNum) \ 2
                End If
            Next
        End If
        Return OrderNumber
    End Function
    ''' <summary>
    ''' Works like GetPreviousFreeOrderNumber on the higher side. It returns the midpoint of the
    ''' first gap wider than one among the higher documents, otherwise 10 above the highest,
    ''' otherwise OrderNumber unchanged. With OrderNumber 10 and others at 20, 21 and 30: 20 and 21
    ''' touch, 21 and 30 leave room, so the result is (21 + 30) \ 2 = 25.
    ''' </summary>
    Public Function GetNextFreeOrderNumber(ByVal ISN As Guid _
                                  , ByVal OrderNumber As Integer, ByVal DocDate As Date) As Integer
        Dim arr As List(Of DocumentDayOrder) = GetDocumentsByOrderNumbers(OrderNumber, DocDate, True, ISN)
        If arr.Count > 0 Then
            For i As Integer = 0 To arr.Count - 1
                If i = arr.Count - 1 Then
                    Return arr(i).OrderNum + 10
                End If
                If arr(i).OrderNum + 1 < arr(i + 1).OrderNum Then
                    Return (arr(i).OrderNum + arr(i + 1).OrderNum) \ 2
                End If
            Next
        End If
        Return OrderNumber
    End Function
    ''' <summary>
    ''' Returns the stored entries of the document, as built by EntriesEngine for this document ISN.
    ''' </summary>
    Public Function GetDocumentTransactions(ByVal DocumentIsn As Guid) As List(Of EntriesRow)
        Return New EntriesEngine(myBOS, DocumentIsn).GetStoredEntriesList
    End Function
    ''' <summary>
    ''' Rebuilds HR documents from the history tables WEMPLDEPHI, WEMPLPOSITIONHI, WORDERS and
    ''' WFEESHOLDS. Rows arrive ordered by employee. The first row of each employee yields an
    ''' in-order, possibly a transfer order and possibly an off order, and fee holds are attached to
    ''' the in-order as that employee's rows are read. After reading, the three history tables are
    ''' emptied and the built documents are stored: in-orders and transfer orders sorted by date and
    ''' type, then the off orders.
    ''' </summary>
    Public Sub CreateHRDocsFromEmployees()
        Dim employments As List(Of Document) = New List(Of Document)
        Dim OffOrders As List(Of Document) = New List(Of Document)
        Dim employee As HR_InOrder = Nothing
        Dim TransferOrder As HR_TransferOrder
        Dim OffOrder As HR_OffOrder
        Dim inOrderNumber As String = ""
        Dim feeHold As String = ""
        Dim oldEmployeeId As Integer = -1
        Dim employeeCode As String = ""
        Dim oldEmployeeCode As Integer = -1
        Dim inOrderDate As DateTime
        Dim offDate As DateTime
        Dim transferOrderDate As Date?
        Dim transferOrderPosition As String = ""
        Dim firstInOrderISN As Object = Nothing
        Dim firstPositionISN As Object = Nothing
        Dim feesHold As Employee.EmplFeeHold
        ' ETLDefaultValue is "1" or "0", taken from the user's ETL export parameter, and is passed
        ' to every HR document constructed below.
        Dim ETLDefaultValue As String = If(myBOS.Params.ForETLExportDefaultValue(myBOS.UserId), "1", "0")
        Using command As New SqlClient.SqlCommand
            With command
                .Connection = myBOS.Connection
                ' The joins produce one row per combination of an employee's department, position
                ' and order rows, so one employee can span many rows.
                .CommandText = " SELECT E.fEMPLCODE, DH.fORDERDATE AS INORDERDATE, DH.fEMPLID, DH.fISN AS INORDERISN " _
                    & ", DH.fORDERNUM AS INORDERNUM, DH.fDEPARTMENT " _
                    & ", PH.fORDERDATE AS TRANSFERORDERDATE, PH.fISN AS TRANSFERORDERISN " _
                    & ", PH.fORDERNUM AS TRANSFERORDERNUM, IsNull(PH.fPOSITION,'') AS fPOSITION " _
                    & ", E.fDATEOFF, E.fOFFORDERNUM, IsNull(FH.fCAPTION,'') AS fFEEHOLDNAME " _
                    & ", IsNull(O.fFEEHOLD,'') AS fFEEHOLD, IsNull(O.fSUMMA, 0) AS fSUMMA, IsNull(O.fDEFAULT, 0) AS fDEFAULT " _
                    & " FROM WEMPLDEPHI AS DH JOIN EMPLOYEES AS E ON DH.fEMPLID = E.fEMPLID " _
                    & "      LEFT JOIN WEMPLPOSITIONHI AS PH ON DH.fEMPLID = PH.fEMPLID " _
                    & "      LEFT JOIN WORDERS AS O ON DH.fEMPLID = O.fEMPLID " _
                    & "      LEFT JOIN WFEESHOLDS AS FH ON FH.fCODE = O.fFEEHOLD " _
                    & " ORDER BY DH.fEMPLID  "

                Using da As SqlDataReader = .ExecuteReader
                    With da
                        ' Column ordinals are looked up once, before the loop, and reused for
                        ' every row.
                        Dim inOrderDateOrdinal As Integer = .GetOrdinal("INORDERDATE")
                        Dim fEmplIdOrdinal As Integer = .GetOrdinal("fEMPLID")
                        Dim fEmplCodeOrdinal As Integer = .GetOrdinal("fEMPLCODE")
                        Dim inOrderISNOrdinal As Integer = .GetOrdinal("INORDERISN")
                        Dim inOrderNOrdinal As Integer = .GetOrdinal("INORDERNUM")
                        Dim DepartmentOrdinal As Integer = .GetOrdinal("fDEPARTMENT")
                        Dim TransferOrderDateOrdinal As Integer = .GetOrdinal("TRANSFERORDERDATE")
                        Dim TransferOrderISNOrdinal As Integer = .GetOrdinal("TRANSFERORDERISN")
                        Dim TransferOrderNumOrdinal As Integer = .GetOrdinal("TRANSFERORDERNUM")
                        Dim PositionOrdinal As Integer = .GetOrdinal("fPOSITION")
                        Dim offOrderNumOrdinal As Integer = .GetOrdinal("fOFFORDERNUM")
                        Dim offOrderDateOrdinal As Integer = .GetOrdinal("fDATEOFF")
                        Dim feeHoldOrdinal As Integer = .GetOrdinal("fFEEHOLD")
                        Dim feeHoldNameOrdinal As Integer = .GetOrdinal("fFEEHOLDNAME")
                        Dim feeSummaOrdinal As Integer = .GetOrdinal("fSUMMA")
                        Dim feeIsDefaultOrdinal As Integer = .GetOrdinal("fDEFAULT")
                        While .Read
                            ' oldEmployeeId holds the current row's employee id, and
                            ' oldEmployeeCode holds the id of the employee being built, starting
                            ' at -1. When the two differ, the row is the first of a new employee,
                            ' and the finished in-order of the previous employee is added to
                            ' employments.
                            oldEmployeeId = .GetInt32(fEmplIdOrdinal)
                            employeeCode = .GetString(fEmplCodeOrdinal)
                            If oldEmployeeId <> oldEmployeeCode Then
                                If oldEmployeeCode <> -1 Then
                                    employments.Add(employee)
                                End If
                                oldEmployeeCode = oldEmployeeId
                                inOrderDate = .GetDateTime(inOrderDateOrdinal)
                                If da.IsDBNull(TransferOrderDateOrdinal) Then
                                    transferOrderDate = Nothing
                                Else
                                    transferOrderDate = da.GetDateTime(TransferOrderDateOrdinal)
                                End If
                                transferOrderPosition = .GetString(PositionOrdinal)
                                firstInOrderISN = .GetValue(inOrderISNOrdinal)
                                firstPositionISN = .GetValue(TransferOrderISNOrdinal)

                                ' CheckDates is switched off on every generated document, and
                                ' DateOn copies the order date.
                                employee = New HR_InOrder(myBOS, ETLDefaultValue) With {.CheckDates = False _
                                                                                   , .DocDate = inOrderDate _
                                                                                   , .EmplCode = employeeCode}
                                employee.DateOn = employee.DocDate
                                employee.Department = da.GetString(DepartmentOrdinal)

                                inOrderNumber = .GetString(inOrderNOrdinal)
                                ' Document numbers are cut to 13 characters. A longer number, say
                                ' 15 characters, is kept whole in the comment and its first 13
                                ' characters become DocNum.
                                If Len(inOrderNumber) > 13 Then
                                    employee.Comment = Resources.Resources.InOrderNumber & " " & inOrderNumber
                                    employee.DocNum = Mid(inOrderNumber, 1, 13)
                                Else
                                    employee.DocNum = inOrderNumber
                                End If
                                ' A position date later than the hire date becomes a separate
                                ' transfer order, and .Value is reached only in that case. With no
                                ' position row, transferOrderDate is Nothing, so both comparisons
                                ' yield Nothing and count as false. The empty position from IsNull
                                ' then goes onto the in-order and no comment is added. An earlier
                                ' position date only adds a note with that date to the comment.
                                If transferOrderDate > inOrderDate Then
                                    TransferOrder = New HR_TransferOrder(myBOS, ETLDefaultValue) With {.CheckDates = False _
                                                                                   , .DocDate = transferOrderDate.Value _
                                                                                   , .EmplCode = employeeCode _
                                                                                   , .Position = transferOrderPosition}
                                    TransferOrder.DateOn = TransferOrder.DocDate
                                    employments.Add(TransferOrder)
                                Else
                                    employee.Position = transferOrderPosition
                                    If transferOrderDate < inOrderDate Then
                                        If Not String.IsNullOrWhiteSpace(employee.Comment) Then employee.Comment &= ", "
                                        employee.Comment &= Resources.Resources.PositionStartDate & " " & If(transferOrderDate.HasValue _
                                            , CStr(transferOrderDate.GetValueOrDefault), Nothing)
                                    End If
                                End If
                                ' An off order is built only when the employee row has a leave
                                ' date, and its number follows the same 13-character rule.
                                If Not da.IsDBNull(offOrderDateOrdinal) Then
                                    offDate = .GetDateTime(offOrderDateOrdinal)
                                    OffOrder = New HR_OffOrder(myBOS, ETLDefaultValue)
                                    OffOrder.CheckDates = False
                                    OffOrder.DocDate = offDate
                                    OffOrder.EmplCode = employeeCode
                                    OffOrder.DateOff = offDate
                                    inOrderNumber = .GetString(offOrderNumOrdinal)
                                    If Len(inOrderNumber) > 13 Then
                                        OffOrder.Comment = Resources.Resources.OffOrderNumber & " " & inOrderNumber
                                        OffOrder.DocNum = Mid(inOrderNumber, 1, 13)
                                    Else
                                        OffOrder.DocNum = inOrderNumber
                                    End If
                                    OffOrders.Add(OffOrder)
                                End If
                            End If

                            ' Fee-hold columns are taken from the rows of the employee's first
                            ' department and position rows only, and attach to the current
                            ' employee's in-order.
                            feeHold = .GetString(feeHoldOrdinal)
                            ' Object.Equals also matches two DBNull values, so employees without a
                            ' position row still collect fee holds from their first department
                            ' row. Without this filter, the join would repeat each fee hold once
                            ' per extra department or position row.
                            If Not String.IsNullOrWhiteSpace(feeHold) _
                                AndAlso Object.Equals(.GetValue(inOrderISNOrdinal), firstInOrderISN) _
                                AndAlso Object.Equals(.GetValue(TransferOrderISNOrdinal), firstPositionISN) Then
                                feesHold = New Employee.EmplFeeHold(employee)
                                feesHold.Code = feeHold
                                feesHold.Caption = .GetString(feeHoldNameOrdinal)
                                feesHold.Summa = .GetDecimal(feeSummaOrdinal)
                                feesHold.IsDefault = .GetBoolean(feeIsDefaultOrdinal)

                                employee.EmplFeesHolds.Add(feesHold)
                            End If
                        End While
                        ' The last employee has no following group to trigger its add, so it is
                        ' added after the loop. With no rows at all, employee stays Nothing and
                        ' nothing is added.
                        If employee IsNot Nothing Then employments.Add(employee)
                    End With
                End Using
            End With
        End Using

        ' The transaction opened here covers emptying the three history tables and storing every
        ' document, and it is committed only after the last off order is stored. Each Store call
        ' also sits inside its own BeginTrans/CommitTrans pair.
        myBOS.BeginTrans()
        Using cmd As New SqlCommand
            cmd.Connection = myBOS.Connection
            cmd.CommandText = "DELETE FROM WEMPLDEPHI "
            With cmd
                .ExecuteNonQuery()
                .CommandText = "DELETE FROM WEMPLPOSITIONHI "
                .ExecuteNonQuery()
                .CommandText = "DELETE FROM WORDERS "
                .ExecuteNonQuery()
            End With
        End Using

        Dim allDocs As List(Of Document) = New List(Of Document)
        ' Sorting by date and then type puts the documents in date order before storing, even
        ' though a transfer order enters employments before the in-order of the same employee.
        allDocs.AddRange(From row As Document In employments
                         Order By row.DocDate, row.DocType)

        For Each emp As Document In allDocs
            myBOS.BeginTrans()
            emp.Store(New QuataVik.Core.StoreRequest)
            myBOS.CommitTrans()
        Next

        ' Off orders are stored only after all in-orders and transfer orders.
        For Each emp As Document In OffOrders
            myBOS.BeginTrans()
            emp.Store(New QuataVik.Core.StoreRequest)
            myBOS.CommitTrans()
        Next
        myBOS.CommitTrans()
    End Sub
    ''' <summary>
    ''' Looks up the tax-invoice number table by serial and number. When a row with a non-null fISN
    ''' is found, sISN receives it and the function returns True, since the text of a Guid is never
    ''' blank. Otherwise it returns False and sISN keeps whatever the caller passed.
    ''' </summary>
    Public Function ExistInvoiceDocumentBySpecifiedSerialNumber(ByVal Serial As String _
                                                               , ByVal Number As String, ByRef sISN As Guid) As Boolean
        Dim Exists As Boolean = False
        Using cmd As New SqlClient.SqlCommand
            With cmd
                .Connection = myBOS.Connection
                .CommandText = " Select fISN FROM TAXINVOICENUMBERS " _
                                    & " WHERE fSERIAL = @Serial And fNUMBER = @Number "

                .Parameters.Add("@Serial", SqlDbType.NChar, 1).Value = Serial
                .Parameters.Add("@Number", SqlDbType.NVarChar, 10).Value = Number
                Using da As SqlClient.SqlDataReader = .ExecuteReader
                    With da
                        If .Read Then
                            If Not .IsDBNull(.GetOrdinal("fISN")) Then
                                sISN = .GetGuid(.GetOrdinal("fISN"))
                                Return Not String.IsNullOrWhiteSpace(sISN.ToString)
                            End If
                        End If
                    End With
                End Using
            End With
        End Using
        Return Exists
    End Function
    ''' <summary>
    ''' Returns True when any chart-of-accounts row names ParentAccount as its fPARENT. The command
    ''' uses the report query timeout instead of the default.
    ''' </summary>
    Public Function ExistChildAcc(ByVal ParentAccount As String) As Boolean
        Using cmd As New SqlClient.SqlCommand
            With cmd
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout
                .CommandText = " If EXISTS(Select * FROM CHARTOFACC " _
                                      & " WHERE fPARENT = @ParentAccount ) " _
                                      & " Select 1 Else Select 0 "

                .Parameters.Add("@ParentAccount", SqlDbType.NVarChar, 12).Value = ParentAccount
                Return CShort(.ExecuteScalar) > 0
            End With
        End Using
    End Function
    ''' <summary>
    ''' Tells whether Account is a leaf account under ParentAccount by comparing stored paths. The
    ''' CTE takes the parent's fPATH, or '-1' when it is NULL, and the query keeps the child only if
    ''' the child's fPATH starts with that path. If the parent does not exist or no leaf matches, no
    ''' row comes back, ExecuteScalar returns Nothing and the result is False. A leaf account passed
    ''' as both arguments matches its own path, so it counts as under itself.
    ''' </summary>
    Public Function IsSubAccount(ByVal Account As String, ByVal ParentAccount As String) As Boolean

        Using cmd As New SqlClient.SqlCommand
            With cmd
                .Connection = myBOS.Connection
                .CommandText = "With P(fPATH)" & vbCrLf _
                    & "As(" & vbCrLf _
                    & "Select IsNull(fPATH,'-1') AS fPATH from CHARTOFACC where fACC = @ParentAccount " & vbCrLf _
                    & ") " & vbCrLf _
                    & "select IsNull(C.fACC,'') AS fACC from CHARTOFACC C " _
                    & "  INNER JOIN P " _
                    & "          ON (left(C.fPATH, len(P.fPATH)) = P.fPATH " _
                    & "          AND C.fLEAF = 1 AND C.fACC = @ChildAccount) "
                .Parameters.Add("@ParentAccount", SqlDbType.NVarChar, 12).Value = ParentAccount
                .Parameters.Add("@ChildAccount", SqlDbType.NVarChar, 12).Value = Account
                Return Not IsNothing(.ExecuteScalar)
            End With
        End Using
    End Function
    ' Checks Existence of MTHI Rows By Acc
    Public Sub CheckExistenceMTHIRowsByAcc(ByVal SyntheticAcc As String)
        ' The account is trimmed before the check, and ASException stops the caller when MTHI rows
        ' exist.
        If ExistMTHIRowsByAcc(SyntheticAcc.Trim) Then _
            Throw New ASException(Resources.Resources.ForAccountExistMTRows)
    End Sub
    ''' <summary>
    ''' Returns True when MTHI holds any row for this account, using the report query timeout. The
    ''' account is matched exactly without trimming; CheckExistenceMTHIRowsByAcc trims before
    ''' calling it.
    ''' </summary>
    Public Function ExistMTHIRowsByAcc(ByVal SyntheticAcc As String) As Boolean
        Using cmd As New SqlClient.SqlCommand
            With cmd
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout
                .CommandText = " IF EXISTS(SELECT * FROM MTHI " _
                                      & " WHERE fACC = @Acc ) " _
                                      & " SELECT 1 ELSE SELECT 0 "

                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                Return CShort(.ExecuteScalar) > 0
            End With
        End Using
    End Function


End Class
