Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports QuataVik.ECRConnector.Utilities
Imports System.Runtime.Serialization.Json
Imports System.Threading
Imports System.Runtime.InteropServices

Partial Public Class ECR

    ''' <summary>
    ''' Opens the TCP connection to the IP and port set by Init and keeps the stream for all later
    ''' requests; the connect task is awaited through TaskExtensions.HandleCancellation with the
    ''' caller's token.
    ''' </summary>
    <ComVisible(False)>
    Public Async Function ConnectAsync(cancellationToken As CancellationToken) As Task
        Try
            TcpClient = New TcpClient()
            Await TaskExtensions.HandleCancellation(Of Object)(
                Task.Factory.FromAsync(AddressOf TcpClient.BeginConnect, AddressOf TcpClient.EndConnect, IP, Port, Nothing),
                cancellationToken)
            TcpStream = TcpClient.GetStream()
            ' Read and write timeouts of 180000 ms, three minutes.
            TcpStream.ReadTimeout = 180000
            TcpStream.WriteTimeout = 180000
        Catch ex As OperationCanceledException
            Throw ex
        Catch ex As Exception
            Throw New ECRException(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Logs in with the password key and stores the returned key as SessionKey; later numbered
    ''' requests are ciphered with that key, so this call must succeed before them.
    ''' </summary>
    <ComVisible(False)>
    Public Async Function OperatorLoginAsync(cashierID As Integer, cashierPin As String, cancellationToken As CancellationToken) As Task(Of OperatorLoginResponse)
        Dim request As New OperatorLoginRequest() With {.password = Password, .cashier = cashierID, .pin = cashierPin}
        Dim responseBytes() As Byte = Await SendRequestAndGetResponseAsync(OP_OPS_LOGIN, request, True, cancellationToken)
        Dim response As OperatorLoginResponse = CType(DeserializeObject(responseBytes, GetType(OperatorLoginResponse)), OperatorLoginResponse)
        SessionKey = response.GetKeyBytes()
        Return response
    End Function

    Public Function OperatorLogout() As Boolean
        Return Task.Run(Function() OperatorLogoutAsync(Nothing)).GetAwaiter.GetResult()
    End Function

    ''' <summary>
    ''' Sends a numbered logout under the session key and ignores the response payload; True is
    ''' returned whenever no exception was thrown, and the key is cleared only after the exchange,
    ''' so a failed logout keeps it.
    ''' </summary>
    <ComVisible(False)>
    Public Async Function OperatorLogoutAsync(cancellationToken As CancellationToken) As Task(Of Boolean)
        Dim request As New OperatorLogoutRequest() With {.seq = GetRequestSequenceNo()}
        Await SendAndReceiveAsync(BuildRequest(OP_OPS_LOGOUT, request, False), cancellationToken)

        SessionKey = Nothing
        Return True
    End Function

    ''' <summary>
    ''' One request/response exchange: writes the whole frame, then reads an 11-byte response header
    ''' whose bytes 5-6 hold the status and bytes 7-8 the payload length, both sent big-endian, then
    ''' reads exactly that many payload bytes.
    ''' </summary>
    <ComVisible(False)>
    Private Async Function SendAndReceiveAsync(buffer() As Byte, cancellationToken As CancellationToken) As Task(Of Byte())
        Try
            Await TaskExtensions.HandleCancellation(Of Object)(
                Task.Factory.FromAsync(AddressOf TcpStream.BeginWrite, AddressOf TcpStream.EndWrite, buffer, 0, buffer.Length, Nothing),
                cancellationToken)

            TcpStream.Flush()

            Dim headerBytes(10) As Byte

            If (Not TcpStream.CanRead) Then Throw New ECRException("Can't read from NetworkStream")
            Await ReadFullyAsync(headerBytes, cancellationToken)

            ' Reversing the two status bytes puts them in the order BitConverter expects on a
            ' little-endian host; e.g. bytes 0 and 1 read as 1.
            Array.Reverse(headerBytes, 5, 2) 'Reverse status
            Dim status As Integer = BitConverter.ToInt16(headerBytes, 5)
            ' Any status other than SUCCESS ends the exchange with an ECRException built from the
            ' status, and the payload is not read.
            If status <> SUCCESS Then
                Throw New ECRException(status)
            End If
            Array.Reverse(headerBytes, 7, 2)
            ' Example: length bytes 1 and 16 give 256 + 16 = 272 payload bytes.
            Dim payloadlen As Integer = BitConverter.ToInt16(headerBytes, 7)
            ' With no payload, a one-byte array is returned.
            Dim responseBytes(0) As Byte
            If payloadlen > 0 Then
                ' Read the response
                ReDim responseBytes(payloadlen - 1)
                If Not TcpStream.CanRead Then Throw New ECRException("Can't read from NetworkStream")
                Await ReadFullyAsync(responseBytes, cancellationToken)
            End If
            Return responseBytes
        Catch ex As OperationCanceledException
            Throw ex
        Catch ex As ECRException
            Throw ex
        Catch ex As Exception
            Throw New ECRException(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reads until the buffer is full, since one read may return fewer bytes than asked for.
    ''' </summary>
    <ComVisible(False)>
    Private Async Function ReadFullyAsync(buffer() As Byte, cancellationToken As CancellationToken) As Task
        ' The count advances by what each read returned, and the next read asks only for the rest;
        ' e.g. an 11-byte header arriving as 4 and then 7 bytes takes two passes.
        Dim read As Integer = 0
        While read < buffer.Length
            Dim readTask As Task(Of Integer) = Task(Of Integer).Factory.FromAsync(AddressOf TcpStream.BeginRead, AddressOf TcpStream.EndRead, buffer, read, buffer.Length - read, Nothing)
            Await TaskExtensions.HandleCancellation(readTask, cancellationToken)
            ' A zero-byte read means the peer closed the stream; without this check the loop would
            ' never end.
            If readTask.Result = 0 Then Throw New ECRException("Connection closed while reading response")
            read += readTask.Result
        End While
    End Function

    ''' <summary>
    ''' A non-null list replaces ReceiptItems as the same list object, so later AddItemToList calls
    ''' add to the caller's list; with Nothing the stored items are used.
    ''' </summary>
    <ComVisible(False)>
    Public Async Function PrintReceiptAsync(printMode As Integer, itemsList As Object, paidAmount As Double, Optional partialAmount As Double = 0, Optional prePaymentAmount As Double = 0, Optional paidAmountCard As Double = 0, Optional useExtPOS As Boolean = True, Optional partnerTin As String = Nothing, Optional cancellationToken As CancellationToken = Nothing) As Task(Of Object)
        If itemsList IsNot Nothing Then
            ReceiptItems = CType(itemsList, List(Of QuataVik.ECRConnector.Utilities.Item))
        End If
        Return Await PrintReceiptCOMAsync(printMode, paidAmount, partialAmount, prePaymentAmount, paidAmountCard, useExtPOS, partnerTin, cancellationToken)
    End Function

    ''' <summary>
    ''' Takes a filled PrintReceiptRequest, validates each item's name length, numbers it and sends
    ''' it with the session key; item texts are sent as given, without ToArmenianUnicode.
    ''' </summary>
    <ComVisible(False)>
    Public Async Function PrintReceiptAsync(request As Object, cancellationToken As CancellationToken) As Task(Of Object)
        Dim req As PrintReceiptRequest = CType(request, PrintReceiptRequest)
        req.items.ForEach(AddressOf ValidateItem)

        req.seq = GetRequestSequenceNo()
        Dim responseBytes() As Byte = Await SendRequestAndGetResponseAsync(OP_PRINT_RECEIPT, req, False, cancellationToken)

        Return CType(DeserializeObject(responseBytes, GetType(PrintReceiptResponse)), PrintReceiptResponse)
    End Function

    ''' <summary>
    ''' Prepayment receipt: prepayment print mode, partial and prepayment amounts fixed at zero, and
    ''' the stored item list used as is.
    ''' </summary>
    <ComVisible(False)>
    Public Async Function PrintPrePaymentReceiptAsync(paidAmount As Double, Optional paidAmountCard As Double = 0, Optional useExtPOS As Boolean = True, Optional partnerTin As String = "", Optional cancellationToken As CancellationToken = Nothing) As Task(Of Object)
        Return Await PrintReceiptCOMAsync(PrintReceiptRequest.PRINT_MODE_PREPAYMENT, paidAmount, 0, 0, paidAmountCard, useExtPOS, partnerTin, cancellationToken)
    End Function

    ''' <summary>
    ''' Builds a numbered receipt from the arguments plus every item in ReceiptItems, validating
    ''' each before adding it; a blank or whitespace partner TIN becomes Nothing rather than blank
    ''' text.
    ''' </summary>
    <ComVisible(False)>
    Public Async Function PrintReceiptCOMAsync(printMode As Integer, paidAmount As Double, Optional partialAmount As Double = 0, Optional prePaymentAmount As Double = 0, Optional paidAmountCard As Double = 0, Optional useExtPOS As Boolean = True, Optional partnerTin As String = "", Optional cancellationToken As CancellationToken = Nothing) As Task(Of Object)
        Dim request As New PrintReceiptRequest(printMode) With {.seq = GetRequestSequenceNo(), .paidAmount = paidAmount, .partialAmount = partialAmount, .prePaymentAmount = prePaymentAmount, .paidAmountCard = paidAmountCard, .useExtPOS = useExtPOS, .partnerTin = If(String.IsNullOrWhiteSpace(partnerTin), Nothing, partnerTin)}
        If ReceiptItems IsNot Nothing Then
            For Each item As Item In ReceiptItems
                ValidateItem(item)
                request.addItem(item)
            Next
        End If
        Dim responseBytes() As Byte = Await SendRequestAndGetResponseAsync(OP_PRINT_RECEIPT, request, False, cancellationToken)
        Return CType(DeserializeObject(responseBytes, GetType(PrintReceiptResponse)), PrintReceiptResponse)
    End Function


    ''' <summary>
    ''' The response payload is read but not decrypted or returned.
    ''' </summary>
    <ComVisible(False)>
    Public Async Function PrintLastReceiptAsync(cancellationToken As CancellationToken) As Task
        Dim request As New PrintLastReceiptRequest() With {.seq = GetRequestSequenceNo()}

        Dim requestbytes() As Byte = BuildRequest(OP_PRINT_LAST_RECEIPT, request, False)
        Await SendAndReceiveAsync(requestbytes, cancellationToken)

    End Function


    ''' <summary>
    ''' The request object must be a PrintReturnReceiptRequest; it gets the next sequence number,
    ''' and its response is read as PrintReceiptResponse.
    ''' </summary>
    <ComVisible(False)>
    Public Async Function PrintReturnReceiptAsync(request As Object, cancellationToken As CancellationToken) As Task(Of Object)
        Dim req As PrintReturnReceiptRequest = CType(request, PrintReturnReceiptRequest)
        req.seq = GetRequestSequenceNo()
        Dim responseBytes() As Byte = Await SendRequestAndGetResponseAsync(OP_PRINT_RETURN_RECEIPT, req, False, cancellationToken)
        Return CType(DeserializeObject(responseBytes, GetType(PrintReceiptResponse)), PrintReceiptResponse)
    End Function

    <ComVisible(False)>
    Public Async Function PrintFiscalReportAsync(startDate As Date, endDate As Date, Optional deptId As Integer = 0, Optional cashierId As Integer = 0, Optional transactionId As Integer = 0, Optional reportType As Integer = 1, Optional cancellationToken As CancellationToken = Nothing) As Task
        ' Dates become milliseconds since the reference date by tick difference, ignoring
        ' Date.Kind; a startDate one day after the reference gives 86,400,000.
        Dim reference As New Date(1970, 1, 1)
        Dim startSinceEpoch As TimeSpan = New TimeSpan(startDate.Ticks - reference.Ticks)
        Dim endSinceEpoch As TimeSpan = New TimeSpan(endDate.Ticks - reference.Ticks)
        Dim request As New PrintFiscalReportRequest() With {.seq = GetRequestSequenceNo(), .reportType = reportType, .startDate = CLng(startSinceEpoch.TotalMilliseconds), .endDate = CLng(endSinceEpoch.TotalMilliseconds), .deptId = deptId, .cashierId = cashierId, .transactionTypeId = transactionId}
        Dim requestbytes() As Byte = BuildRequest(OP_PRINT_FISCAL_REPORT, request, False)
        Await SendAndReceiveAsync(requestbytes, cancellationToken)
    End Function

    <ComVisible(False)>
    Public Async Function PrintFiscalReportAsync(request As Object, cancellationToken As CancellationToken) As Task
        ' The caller's request object is numbered in place before sending, so reusing it sends a
        ' new number each time.
        DirectCast(request, PrintFiscalReportRequest).seq = GetRequestSequenceNo()
        Dim request_bytes() As Byte = BuildRequest(OP_PRINT_FISCAL_REPORT, request, False)
        Await SendAndReceiveAsync(request_bytes, cancellationToken)
    End Function


    <ComVisible(False)>
    Public Async Function PrintCashInOutAsync(amount As Double, isCashIn As Boolean, cashierId As Integer, description As String, cancellationToken As CancellationToken) As Task
        ' Builds a numbered cash in/out request; the response payload is not used.
        Dim request As New PrintCashInOutRequest() With {.seq = GetRequestSequenceNo(), .amount = amount, .isCashIn = isCashIn, .cashierId = cashierId, .description = description}
        Dim request_bytes() As Byte = BuildRequest(OP_PRINT_CASH_IN_OUT, request, False)
        Await SendAndReceiveAsync(request_bytes, cancellationToken)
    End Function

    <ComVisible(False)>
    Public Async Function PrintCashInOutAsync(request As Object, cancellationToken As CancellationToken) As Task
        DirectCast(request, PrintCashInOutRequest).seq = GetRequestSequenceNo()
        Dim request_bytes() As Byte = BuildRequest(OP_PRINT_CASH_IN_OUT, request, False)
        Await SendAndReceiveAsync(request_bytes, cancellationToken)
    End Function

    ''' <summary>
    ''' Frames and ciphers the request, exchanges it, then decrypts the payload with the same key
    ''' choice used for the request.
    ''' </summary>
    <ComVisible(False)>
    Private Async Function SendRequestAndGetResponseAsync(OP As Byte, Request As Object, UsePasswordKey As Boolean, cancellationToken As CancellationToken) As Task(Of Byte())
        Dim request_bytes() As Byte = BuildRequest(OP, Request, UsePasswordKey)
        Dim response_bytes() As Byte = Await SendAndReceiveAsync(request_bytes, cancellationToken)
        Return ReadCipheredResponse(UsePasswordKey, response_bytes)
    End Function
End Class
