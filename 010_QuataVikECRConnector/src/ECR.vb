Option Strict On
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.IO
Imports System.Text.RegularExpressions
Imports QuataVik.ECRConnector.Utilities
Imports System.Runtime.Serialization.Json
Imports System.Runtime.InteropServices

<Guid("A5500017-6B23-4744-9BD1-C7C323D9BA84")>
<ComVisible(True)>
Public Class ECR
    ''' <summary>
    ''' Connection target and password, set only through Init; the parameterless constructor leaves
    ''' them empty, so Init must run before Connect or any request.
    ''' </summary>
    Private IP As String = ""
    Private Port As Integer
    Private Password As String = ""
    ''' <summary>
    ''' First 24 bytes of the password's SHA-256 hash, used as the TripleDES key for the requests
    ''' that run before a session exists (operator login and the operator/department list).
    ''' </summary>
    Private PasswordKey(23) As Byte
    ''' <summary>
    ''' Key taken from the operator login response and cleared again on logout; every other request
    ''' is ciphered with it, so those calls need a successful OperatorLogin first.
    ''' </summary>
    Private SessionKey() As Byte
    Private TcpClient As TcpClient
    Private TcpStream As NetworkStream
    ''' <summary>
    ''' Counter behind GetRequestSequenceNo; it starts at zero, so the first numbered request
    ''' carries 1.
    ''' </summary>
    Private requestSequenceNumber As Integer = 0

    ''' <summary>
    ''' Written as the second byte of the two-byte operation field in BuildRequest.
    ''' </summary>
    Private ReadOnly ZERO As Byte = 0
    ''' <summary>
    ''' Operation codes written into the request frame; the login and logout codes also decide where
    ''' the request log places its start and end markers.
    ''' </summary>
    Private ReadOnly OP_LIST_OPS_AND_DEPS As Byte = 1
    Private ReadOnly OP_OPS_LOGIN As Byte = 2
    Private ReadOnly OP_OPS_LOGOUT As Byte = 3
    Private ReadOnly OP_PRINT_RECEIPT As Byte = 4
    Private ReadOnly OP_PRINT_LAST_RECEIPT As Byte = 5
    Private ReadOnly OP_PRINT_RETURN_RECEIPT As Byte = 6
    Private ReadOnly OP_SETUP_HEADERFOOTER As Byte = 7
    Private ReadOnly OP_SETUP_HEADERLOGO As Byte = 8
    Private ReadOnly OP_PRINT_FISCAL_REPORT As Byte = 9
    Private ReadOnly OP_GET_RECEIPT As Byte = 10
    Private ReadOnly OP_PRINT_CASH_IN_OUT As Byte = 11

    Public Sub New()
    End Sub

    Public Sub New(IP As String, Port As Integer, Password As String)
        Init(IP, Port, Password)
    End Sub

    Sub Init(IP As String, Port As Integer, Password As String)
        Me.IP = IP
        Me.Port = Port
        Me.Password = Password
        ' The hash is 32 bytes long and only the first 24 are copied, the largest key size
        ' TripleDES takes; any password, even an empty one, yields a full 24-byte key.
        Array.Copy(SHA256.Create.ComputeHash(Text.Encoding.UTF8.GetBytes(Password)), PasswordKey, 24)
    End Sub

    Public Sub Connect()
        ' Blocking wrapper: the async work runs on the thread pool and GetResult makes the caller
        ' wait, surfacing the original exception rather than an AggregateException; Nothing passes
        ' the default token, which is never cancelled. The other blocking wrappers in this class
        ' follow the same pattern.
        Task.Run(Function() ConnectAsync(Nothing)).GetAwaiter.GetResult()
    End Sub

    Sub DisConnect()
        Try
            If TcpClient IsNot Nothing Then
                ' The client is closed first, then the stream; an error from either is rethrown as
                ' ECRException carrying only the message.
                TcpClient.Close()
                If TcpStream IsNot Nothing Then TcpStream.Close()
            End If
        Catch ex As Exception
            Throw New ECRException(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Each call advances the counter by one, so every numbered request gets a fresh value within
    ''' this instance; login and the operator list requests take no number.
    ''' </summary>
    Function GetRequestSequenceNo() As Integer
        requestSequenceNumber += 1
        Return requestSequenceNumber
    End Function

    Public Function OperatorLogin(cashierID As Integer, cashierPin As String) As OperatorLoginResponse
        Return Task.Run(Function() OperatorLoginAsync(cashierID, cashierPin, Nothing)).GetAwaiter.GetResult
    End Function

    ''' <summary>
    ''' Serializes the request to JSON, logs the masked JSON, then encrypts it with TripleDES in ECB
    ''' mode with PKCS7 padding; padding rounds up to the 8-byte block, so 37 bytes of JSON become
    ''' 40 bytes of ciphertext.
    ''' </summary>
    Private Function GetCipheredRequest(UsePasswordKey As Boolean, request As Object, operation As Byte) As Byte()
        Try
            ' When the session key is Nothing (before login or after logout), setting the Key
            ' property throws, and the Catch turns that into an ECRException.
            Dim Key() As Byte = If(UsePasswordKey, PasswordKey, SessionKey)
            Dim TripleDES As New TripleDESCryptoServiceProvider
            TripleDES.Key = Key
            TripleDES.Mode = CipherMode.ECB
            TripleDES.Padding = PaddingMode.PKCS7

            Dim Serializer As New DataContractJsonSerializer(request.GetType())
            Using mStream As MemoryStream = New MemoryStream()
                Serializer.WriteObject(mStream, request)
                ' Rewinding makes the Read below start at the first JSON byte; ToArray ignores the
                ' position.
                mStream.Seek(0, SeekOrigin.Begin)
                ' Logged before encryption, so the file holds readable JSON.
                WriteJsonToFile(mStream.ToArray(), operation)
                Dim arrLength As Integer = CInt(mStream.Length)
                Dim arr(arrLength - 1) As Byte
                mStream.Read(arr, 0, arrLength)
                Return TripleDES.CreateEncryptor.TransformFinalBlock(arr, 0, arr.Length)
            End Using
        Catch ex As Exception
            Throw New ECRException(ex.Message)
        End Try
    End Function

    Private Sub WriteJsonToFile(data As Byte(), operation As Byte)
        ' Requests are appended to one file in an "ECR logs" folder under the user's temp path,
        ' which GetLogDirectory creates on demand.
        Dim filePath As String = Path.Combine(GetLogDirectory(), "ECRRequests.txt")
        ResetFileInEvery30Days(filePath)
        Dim jsonText As String = Text.Encoding.UTF8.GetString(data) & Environment.NewLine
        ' Replaces the value of any "password" or "pin" key with ***, including values with
        ' escaped quotes; e.g. {"pin":"12\"3"} becomes {"pin":"***"}, while a key such as
        ' "cashierPin" stays unchanged because the name must directly follow a quote.
        jsonText = Regex.Replace(jsonText, """(password|pin)""\s*:\s*""(?:[^""\\]|\\.)*""", """$1"":""***""")
        File.AppendAllText(filePath, AddFooter(AddHeader(jsonText, operation), operation))
    End Sub

    ''' <summary>
    ''' Only a login request gets the start marker, with a blank line before and after it, so each
    ''' operator session opens a visible block in the log.
    ''' </summary>
    Private Function AddHeader(text As String, operation As Byte) As String
        Dim lineBreak As String = Environment.NewLine & Environment.NewLine
        Dim header As String = ""
        If operation = OP_OPS_LOGIN Then
            header = lineBreak & "*** Process Start ***" & lineBreak
        End If
        Return header & text
    End Function

    ''' <summary>
    ''' Only a logout request gets the end marker, closing the block opened by AddHeader.
    ''' </summary>
    Private Function AddFooter(text As String, operation As Byte) As String
        Dim lineBreak As String = Environment.NewLine & Environment.NewLine
        Dim footer As String = ""
        If operation = OP_OPS_LOGOUT Then
            footer = Environment.NewLine & "*** Process End ***" & lineBreak
        End If
        Return text & footer
    End Function

    Private Function GetLogDirectory() As String
        Dim directoty As String = IO.Path.Combine(Path.GetTempPath(), "ECR logs")
        IO.Directory.CreateDirectory(directoty)
        Return directoty
    End Function

    ''' <summary>
    ''' Deletes the log once its creation time is 30 or more whole days before today, so the next
    ''' append starts a fresh file; deleting a file that does not exist raises no error.
    ''' </summary>
    Private Sub ResetFileInEvery30Days(fileName As String)
        Dim fi As FileInfo = New FileInfo(fileName)
        If (DateTime.Today - fi.CreationTime).Days >= 30 Then
            fi.Delete()
        End If
    End Sub

    ''' <summary>
    ''' Mirror of GetCipheredRequest: the key choice and cipher settings must match those used for
    ''' the request, or the padding check in TransformFinalBlock fails and surfaces as ECRException.
    ''' </summary>
    Private Function ReadCipheredResponse(UsePasswordKey As Boolean, responseBytes As Byte()) As Byte()
        Try
            Dim Key() As Byte = If(UsePasswordKey, PasswordKey, SessionKey)
            Dim TripleDES As New TripleDESCryptoServiceProvider
            TripleDES.Key = Key
            TripleDES.Mode = CipherMode.ECB
            TripleDES.Padding = PaddingMode.PKCS7
            Return TripleDES.CreateDecryptor.TransformFinalBlock(responseBytes, 0, responseBytes.Length)
        Catch ex As Exception
            Throw New ECRException(ex.Message)
        End Try
    End Function

    Private Function SendAndReceive(buffer As Byte()) As Byte()
        Return Task.Run(Function() SendAndReceiveAsync(buffer, Nothing)).GetAwaiter.GetResult()
    End Function

    Public Function GetOperatorsAndDeps() As GetOperatorsAndDepsResponse
        ' Runs before login, so it is ciphered with the password key and carries the password in
        ' its body instead of a sequence number.
        Dim request As New GetOperatorsAndDepsRequest() With {.password = Me.Password}
        Dim responseBytes() As Byte = SendRequestAndGetResponse(OP_LIST_OPS_AND_DEPS, request, True)
        Return CType(DeserializeObject(responseBytes, GetType(GetOperatorsAndDepsResponse)), GetOperatorsAndDepsResponse)
    End Function

    Public Function PrintReceipt(printMode As Integer, itemsList As Object, paidAmount As Double, Optional partialAmount As Double = 0, Optional prePaymentAmount As Double = 0, Optional paidAmountCard As Double = 0, Optional useExtPOS As Boolean = True, Optional partnerTin As String = Nothing) As Object
        Return Task.Run(Function() PrintReceiptAsync(printMode, itemsList, paidAmount, partialAmount, prePaymentAmount, paidAmountCard, useExtPOS, partnerTin)).GetAwaiter.GetResult()
    End Function

    Public Function PrintReceipt(request As Object) As Object
        Return Task.Run(Function() PrintReceiptAsync(request, Nothing)).GetAwaiter.GetResult()
    End Function

    Public Function PrintPrePaymentReceipt(paidAmount As Double, Optional paidAmountCard As Double = 0, Optional useExtPOS As Boolean = True, Optional partnerTin As String = "") As Object
        Return Task.Run(Function() PrintPrePaymentReceiptAsync(paidAmount, paidAmountCard, useExtPOS, partnerTin)).GetAwaiter.GetResult()
    End Function

    Public Function PrintReceiptCOM(printMode As Integer, paidAmount As Double, Optional partialAmount As Double = 0, Optional prePaymentAmount As Double = 0, Optional paidAmountCard As Double = 0, Optional useExtPOS As Boolean = True, Optional partnerTin As String = "") As Object
        Return Task.Run(Function() PrintReceiptCOMAsync(printMode, paidAmount, partialAmount, prePaymentAmount, paidAmountCard, useExtPOS, partnerTin)).GetAwaiter.GetResult()
    End Function

    ''' <summary>
    ''' Throws ECRException with code 162 when the product name is longer than Item.gLenName; the
    ''' message names the product code and the limit.
    ''' </summary>
    Public Sub ValidateItem(item As Item)
        If item.productName.Length > Utilities.Item.gLenName Then
            Throw New ECRException(String.Format("{0} կոդով ապրանքի անվանումը գերազանցում է {1} նիշը", item.productCode, Utilities.Item.gLenName), 162)
        End If
    End Sub

    ''' <summary>
    ''' Items collected for the next receipt by AddItemToList or set by PrintReceipt; they stay here
    ''' until ClearList, so a later receipt built from this list includes them again unless it is
    ''' cleared.
    ''' </summary>
    Private ReceiptItems As List(Of Item) = Nothing

    ''' <summary>
    ''' Casts the COM-supplied object to Item and converts its text fields with ToArmenianUnicode
    ''' before storing it; a failed cast or a Nothing text field ends in ECRException.
    ''' </summary>
    Public Sub AddItemToList(Item As Object)
        Try
            If ReceiptItems Is Nothing Then ReceiptItems = New List(Of Item)
            Dim i As Item = CType(Item, Item)
            i.productName = ToArmenianUnicode(i.productName)
            i.productCode = ToArmenianUnicode(i.productCode)
            i.unit = ToArmenianUnicode(i.unit)
            i.adgCode = ToArmenianUnicode(i.adgCode)
            ReceiptItems.Add(i)
        Catch ex As Exception
            Throw New ECRException(ex.Message)
        End Try
    End Sub

    Public Sub ClearList()
        Try
            If ReceiptItems IsNot Nothing Then ReceiptItems.Clear()
        Catch ex As Exception
            Throw New ECRException(ex.Message)
        End Try
    End Sub

    Public Sub PrintLastReceipt()
        Task.Run(Function() PrintLastReceiptAsync(Nothing)).GetAwaiter.GetResult()
    End Sub

    Public Function PrintReturnReceipt(request As Object) As Object
        Return Task.Run(Function() PrintReturnReceiptAsync(request, Nothing)).GetAwaiter.GetResult()
    End Function

    Public Function GetReceipt(ReceiptId As String, ECRCrn As String) As GetReceiptResponse
        ' Sent with the session key; the response is decrypted and read as GetReceiptResponse.
        Dim request As New GetReceiptRequest() With {.seq = GetRequestSequenceNo(), .receiptId = ReceiptId, .crn = ECRCrn}
        Dim responseBytes() As Byte = SendRequestAndGetResponse(OP_GET_RECEIPT, request, False)
        Return CType(DeserializeObject(responseBytes, GetType(GetReceiptResponse)), GetReceiptResponse)
    End Function

    Public Sub PrintFiscalReport(startDate As Date, endDate As Date, Optional deptId As Integer = 0, Optional cashierId As Integer = 0, Optional transactionId As Integer = 0, Optional reportType As Integer = 1)
        Task.Run(Function() PrintFiscalReportAsync(startDate, endDate, deptId, cashierId, transactionId, reportType)).GetAwaiter.GetResult()
    End Sub

    Public Sub PrintFiscalReport(request As Object)
        Task.Run(Function() PrintFiscalReportAsync(request, Nothing)).GetAwaiter.GetResult()
    End Sub


    ''' <summary>
    ''' Header and footer lines for SetupHeaderAndFooterCOM; AddHeader and AddFooter keep at most
    ''' two entries each.
    ''' </summary>
    Dim Headers As New List(Of HeaderFooter)
    Dim Footers As New List(Of HeaderFooter)

    ''' <summary>
    ''' Replaces both lists with the caller's objects, where a failed cast throws, and sends them at
    ''' once.
    ''' </summary>
    Public Sub SetupHeaderAndFooter(Headers As Object, Footers As Object)
        Me.Headers = CType(Headers, List(Of HeaderFooter))
        Me.Footers = CType(Footers, List(Of HeaderFooter))
        SetupHeaderAndFooterCOM()
    End Sub

    ''' <summary>
    ''' Sends the current Headers and Footers lists with the session key; the response payload is
    ''' read but not decrypted or used.
    ''' </summary>
    Public Sub SetupHeaderAndFooterCOM()
        Dim request As New SetupHeaderFooterRequest() With {.headers = Headers, .footers = Footers}
        Dim request_bytes() As Byte = BuildRequest(OP_SETUP_HEADERFOOTER, request, False)
        SendAndReceive(request_bytes)
    End Sub

    Public Sub AddHeader(Header As Object)
        ' A third or later header is dropped silently, leaving the list at two entries.
        If Headers.Count < 2 Then
            Dim h As HeaderFooter = CType(Header, HeaderFooter)
            h.text = ToArmenianUnicode(h.text)
            Headers.Add(h)
        End If
    End Sub

    Public Sub AddFooter(Footer As Object)
        If Footers.Count < 2 Then
            Dim f As HeaderFooter = CType(Footer, HeaderFooter)
            f.text = ToArmenianUnicode(f.text)
            Footers.Add(f)
        End If
    End Sub

    ''' <summary>
    ''' Reads the whole image file and sends it Base64-encoded inside the JSON body, which grows the
    ''' payload by about a third; the ciphered body must still fit the 16-bit length field built in
    ''' BuildRequest.
    ''' </summary>
    Public Sub setupHeaderLogo(ImageUri As String)
        Dim ImageBytes() As Byte = ReadImage(ImageUri)
        Dim request As New SetupHeaderLogoRequest() With {.headerLogo = Convert.ToBase64String(ImageBytes)}
        Dim request_bytes() As Byte = BuildRequest(OP_SETUP_HEADERLOGO, request, False)
        SendAndReceive(request_bytes)
    End Sub

    Public Sub PrintCashInOut(amount As Double, isCashIn As Boolean, cashierId As Integer, description As String)
        Task.Run(Function() PrintCashInOutAsync(amount, isCashIn, cashierId, description, Nothing)).GetAwaiter.GetResult()
    End Sub

    Public Sub PrintCashInOut(request As Object)
        Task.Run(Function() PrintCashInOutAsync(request, Nothing)).GetAwaiter.GetResult()
    End Sub

    Private Sub WriteToFile(arr As Byte())
        Dim filestream As FileStream = New FileStream("C:\DotNetResults.txt", FileMode.OpenOrCreate)
        filestream.Write(arr, 0, arr.Length)
        filestream.Close()
    End Sub

    Private Function SendRequestAndGetResponse(op As Byte, request As Object, UsePasswordKey As Boolean) As Byte()
        Return Task.Run(Function() SendRequestAndGetResponseAsync(op, request, UsePasswordKey, Nothing)).GetAwaiter.GetResult()
    End Function

    ''' <summary>
    ''' Fixed leading bytes of every request frame, followed by the two-byte operation field and the
    ''' two-byte payload length; REQUEST_HEADER_LENGTH adds these up to 8 + 2 + 2 = 12 bytes.
    ''' </summary>
    Private Shared ReadOnly REQUEST_HEADER() As Byte = {213, 128, 212, 180, 213, 132, 0, 5}
    Private Shared ReadOnly REQUEST_HEADER_OP_LENGTH As Short = 2
    Private Shared ReadOnly REQUEST_HEADER_PAYLOAD_LENGHT As Short = 2
    Private Shared ReadOnly REQUEST_HEADER_LENGTH As Short = CShort(REQUEST_HEADER.Length + REQUEST_HEADER_OP_LENGTH + REQUEST_HEADER_PAYLOAD_LENGHT)


    ''' <summary>
    ''' Frame layout: header bytes, operation, ZERO, big-endian ciphertext length, ciphertext.
    ''' Example: 40 bytes of ciphertext give length bytes 0 and 40 and a 52-byte frame.
    ''' </summary>
    Private Function BuildRequest(operation As Byte, request As Object, usePasswordKey As Boolean) As Byte()
        Dim cipheredRequest() As Byte = GetCipheredRequest(usePasswordKey, request, operation)
        ' CUShort throws OverflowException for ciphertext longer than 65535 bytes, since the
        ' length field holds only 16 bits.
        Dim length() As Byte = BitConverter.GetBytes(CUShort(cipheredRequest.Length))
        ' The length goes out most significant byte first, so it is reversed only on little-endian
        ' hosts.
        If BitConverter.IsLittleEndian Then Array.Reverse(length)
        Dim outBytes((REQUEST_HEADER_LENGTH + cipheredRequest.Length) - 1) As Byte

        Using mStream As New MemoryStream()
            Dim bw As New BinaryWriter(mStream)
            bw.Write(REQUEST_HEADER)
            bw.Write(operation)
            bw.Write(ZERO)
            bw.Write(length)
            bw.Write(cipheredRequest)
            ' The array sized above is replaced by the stream contents, which hold the same bytes.
            outBytes = mStream.ToArray
        End Using
        Return outBytes
    End Function

    ''' <summary>
    ''' Reads decrypted response bytes as JSON into the given type; parse errors become
    ''' ECRException.
    ''' </summary>
    Private Function DeserializeObject(objBytes() As Byte, type As Type) As Object
        Try
            Dim Serializer As New DataContractJsonSerializer(type)
            Using mStream As MemoryStream = New MemoryStream()
                mStream.Write(objBytes, 0, objBytes.Length)
                mStream.Seek(0, SeekOrigin.Begin)
                Return Serializer.ReadObject(mStream)
            End Using
        Catch ex As Exception
            Throw New ECRException(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Factory methods let COM clients, which cannot call constructors with arguments, create
    ''' request, response and item objects; CreatePrintReceiptRequest presets the product print
    ''' mode.
    ''' </summary>
    Public Function PrintReturnReceiptRequest() As Object
        Return New PrintReturnReceiptRequest()
    End Function

    Public Function CreateHeaderFooter() As Object
        Return New HeaderFooter
    End Function

    Public Function CreateSetupHeaderLogoRequest() As Object
        Return New SetupHeaderLogoRequest
    End Function

    Public Function CreatePrintLastReceiptRequest() As Object
        Return New PrintLastReceiptRequest
    End Function

    Public Function CreatePrintReceiptRequest() As Object
        Return New PrintReceiptRequest(PrintReceiptRequest.PRINT_MODE_PRODUCT)
    End Function

    Public Function CreatePrintReceiptResponse() As Object
        Return New PrintReceiptResponse
    End Function

    Public Function CreateItem() As Object
        Return New Item
    End Function

    Public Function CreateReturnItem() As Object
        Return New ReturnItem
    End Function

    Public Function CreateGetOperatorsAndDepsResponse() As Object
        Return New GetOperatorsAndDepsResponse
    End Function

    Public Function CreateGetOperatorsAndDepsRequest() As Object
        Return New GetOperatorsAndDepsRequest
    End Function

    Public Function CreateOperatorLoginRequest() As Object
        Return New OperatorLoginRequest
    End Function

    Public Function CreateOperatorLoginResponse() As Object
        Return New OperatorLoginResponse
    End Function

    Public Function CreateOperatorLogoutRequest() As Object
        Return New OperatorLogoutRequest
    End Function

    Public Function CreateOperatorLogoutResponse() As Object
        Return New OperatorLogoutResponse
    End Function

    Public Function CreateDepartment() As Object
        Return New Department
    End Function

    Public Function CreateCashier() As Object
        Return New Cashier
    End Function

    Public Function CreateSetupHeaderFooterRequest() As Object
        Return New SetupHeaderFooterRequest
    End Function

    Public Function CreateGetReceiptRequest() As Object
        Return New GetReceiptRequest
    End Function

    Public Function CreateGetReceiptResponse() As Object
        Return New GetReceiptResponse
    End Function

    Public Function CreatePrintFiscalReportRequest() As Object
        Return New PrintFiscalReportRequest
    End Function

    Public Function CreateSubTotal() As Object
        Return New SubTotal
    End Function

    ''' <summary>
    ''' Maps a single-byte text to Unicode: codes below 128 stay as they are, codes 178 to 253
    ''' alternate between two sequences, a few listed codes map one to one, and any other code of
    ''' 128 or above becomes ChrW of that same code. Asc reads the code in the current ANSI code
    ''' page.
    ''' </summary>
    Private Function ToArmenianUnicode(source As String) As String
        Dim i, j, m As Integer
        Dim sb As New Text.StringBuilder

        For i = 0 To source.Length - 1
            j = Asc(source(i))
            If j >= 128 Then
                If j >= 178 And j <= 253 Then
                    ' Worked example: 178 gives m = 0 and the even branch 1329; 179 gives m = 1
                    ' and the odd branch 1377; 180 gives 1330.
                    m = j - 178
                    If j Mod 2 = 0 Then
                        j = 1329 + m \ 2
                    Else
                        j = 1377 + (m - 1) \ 2
                    End If
                ElseIf j = 168 Then
                    j = 1415
                ElseIf j = 167 Then
                    j = 1369
                ElseIf j = 166 Then
                    j = 1370
                ElseIf j = 177 Then
                    j = 1374
                ElseIf j = 176 Then
                    j = 1372
                ElseIf j = 170 Then
                    j = 1373
                ElseIf j = 175 Then
                    j = 1371
                End If
            End If
            sb.Append(If(j < 128, source(i), ChrW(j)))
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Loads the whole local file into memory in one read, opened read-only.
    ''' </summary>
    Private Function ReadImage(ImageURI As String) As Byte()
        Using fStream As FileStream = New FileStream(ImageURI, FileMode.Open, FileAccess.Read)
            Dim br As BinaryReader = New BinaryReader(fStream)
            Dim ImageBytes() As Byte = br.ReadBytes(CType(fStream.Length, Integer))
            br.Close()
            Return ImageBytes
        End Using
    End Function
End Class
