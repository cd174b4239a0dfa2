' Runs read-only SQL report queries through the connection of the BusinessObjectsServer given to
' the constructor, and copies each result row into a field-only class. The invoice-list methods
' read documents in state 2 within a date range into InvListDocs rows. GetReceivedFAList joins
' FAINVNUM to DOCUMENTS and PARTNERS into ReceivedFA rows. GetInvNumBalRem sums tax-balance
' amounts for one item up to a date. Each method creates and disposes its own command and reader,
' so the shared connection must already be open when any of them is called.
Namespace Reports
   Public Class FinReports
      ''' <summary>
      ''' Server whose Connection every query in this class runs on. It is set once in the
      ''' constructor.
      ''' </summary>
      Dim mBOS As BusinessObjectsServer

      Public Sub New(ByVal BOS As BusinessObjectsServer)
         mBOS = BOS
      End Sub

#Region "Invoice List"
      Public Class InvListGridRow
         Public FullCaption As String = ""
         Public TaxCode As String = ""
         Public InvNum As String = ""
         Public InvDate As Nullable(Of Date)
         Public Summ As Decimal = 0
         Public SummVAT As Decimal = 0
      End Class

      ''' <summary>
      ''' Row shared by both invoice-list methods, which fill different fields. GetInvListDocs
      ''' leaves DocType, TaxCode and InvDate at their defaults. GetReceivedInvListDocs leaves Date
      ''' and DocNum unset, and InvDate stays Nothing when the database value is NULL.
      ''' </summary>
      Public Class InvListDocs
         Public [Date] As Date
         Public DocNum As String = ""
         Public DocType As Byte = 0
         Public Summ As Decimal = 0
         Public ExpType As String = ""
         Public VATType As String = ""
         Public FullCaption As String = ""
         Public TaxCode As String = ""
         Public PartName As String = ""
         Public InvNum As String = ""
         Public InvDate As Nullable(Of Date)
         Public Body As String = ""
      End Class

      ''' <summary>
      ''' Returns documents of type 5 in state 2 dated from DateBegin to DateEnd inclusive, ordered
      ''' by date then number. The list is empty when nothing matches.
      ''' </summary>
      Public Function GetInvListDocs(ByVal DateBegin As Date, ByVal DateEnd As Date) As List(Of InvListDocs)
         Dim ResList As New List(Of InvListDocs)
         Dim ResRow As InvListDocs

         Using TmpComm As New SqlClient.SqlCommand
            With TmpComm
               .Connection = mBOS.Connection
               .CommandTimeout = mBOS.ReportQueryTimeout
               ' The state and type filters are concatenated as constant byte values rather than
               ' parameters. The LEFT JOIN keeps documents that have no partner, and IsNull turns
               ' their missing caption into an empty string so the GetString call below does not
               ' throw.
               .CommandText = " SELECT DOC.fDATE, DOC.fDOCNUM, DOC.fSUMM, DOC.fEXPTYPE, DOC.fVATTYPE, " & _
                              "DOC.fINVN ," & _
                              " IsNull(PART.fFULLCAPTION, '') AS fFULLCAPTION ," & _
                              " DOC.fPARTNAME, DOC.fBODY " & _
                              " FROM DOCUMENTS AS DOC " & _
                              "   LEFT OUTER JOIN PARTNERS AS PART " & _
                              "                ON (DOC.fPARTID = PART.fPARTID) " & _
                              " WHERE DOC.fDATE BETWEEN @DateBegin AND @DateEnd " & _
                              "   AND DOC.fDOCSTATE = " & CByte(2) & _
                              "   AND DOC.fDOCTYPE = " & CByte(5) & _
                              " ORDER BY DOC.fDATE, DOC.fDOCNUM "

               ' SmallDateTime only covers 1900-01-01 to 2079-06-06 at minute precision. A Date
               ' outside that range makes the command fail, and seconds are rounded off.
               .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = DateBegin
               .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = DateEnd

               ' SequentialAccess streams each row, so columns must be read in ascending ordinal
               ' order. The reads in the loop follow the SELECT list exactly; changing the order
               ' of either one makes earlier columns unreadable.
               Using TmpReader As SqlClient.SqlDataReader = .ExecuteReader(CommandBehavior.SequentialAccess)
                  With TmpReader
                     ' Ordinals are resolved once, before the loop, and reused for every row.
                     Dim OrdDate As Integer = .GetOrdinal("fDATE")
                     Dim OrdDocNum As Integer = .GetOrdinal("fDOCNUM")
                     Dim OrdSumm As Integer = .GetOrdinal("fSUMM")
                     Dim OrdExpType As Integer = .GetOrdinal("fEXPTYPE")
                     Dim OrdVATType As Integer = .GetOrdinal("fVATTYPE")
                     Dim OrdInvN As Integer = .GetOrdinal("fINVN")
                     Dim OrdFullCaption As Integer = .GetOrdinal("fFULLCAPTION")
                     Dim OrdPartName As Integer = .GetOrdinal("fPARTNAME")
                     Dim OrdBody As Integer = .GetOrdinal("fBODY")

                     While .Read
                        ResRow = New InvListDocs
                        ' GetString, GetDateTime and GetDecimal throw on NULL. Therefore fDATE,
                        ' fDOCNUM, fSUMM, fEXPTYPE, fVATTYPE, fINVN, fPARTNAME and fBODY must be
                        ' non-null in every matching document.
                        ResRow.Date = TmpReader.GetDateTime(OrdDate)
                        ResRow.DocNum = TmpReader.GetString(OrdDocNum)
                        ResRow.Summ = TmpReader.GetDecimal(OrdSumm)
                        ResRow.ExpType = TmpReader.GetString(OrdExpType)
                        ResRow.VATType = TmpReader.GetString(OrdVATType)
                        ResRow.InvNum = TmpReader.GetString(OrdInvN)
                        ResRow.FullCaption = TmpReader.GetString(OrdFullCaption)
                        ResRow.PartName = TmpReader.GetString(OrdPartName)
                        ResRow.Body = TmpReader.GetString(OrdBody)
                        ResList.Add(ResRow)
                     End While
                  End With
               End Using
            End With
         End Using

         Return ResList
      End Function
#End Region


      Public Class ReceivedFA
         Public InvNumId As Integer
         Public InvNumCode As String = ""
         Public VatType As String = ""
         Public PartCode As String = ""
         Public ExpType As String = ""
         Public InvN As String = ""
         Public Caption As String = ""
         Public FullCaption As String = ""
         Public TaxCode As String = ""
         Public DateIn As Date
         Public InvDate As Nullable(Of Date)
      End Class

      ''' <summary>
      ''' Uses the same date range and state 2 filter as GetInvListDocs, but selects a set of
      ''' document types. It returns DocType, invoice date and partner tax code instead of document
      ''' date and number, while still ordering by date and number.
      ''' </summary>
      Public Function GetReceivedInvListDocs(ByVal DateBegin As Date, ByVal DateEnd As Date) As List(Of InvListDocs)
         Dim ResList As New List(Of InvListDocs)
         Dim ResRow As InvListDocs

         Using TmpComm As New SqlClient.SqlCommand
            With TmpComm
               .Connection = mBOS.Connection
               .CommandTimeout = mBOS.ReportQueryTimeout
               ' The text returned by CreateListCondition, built from the type values 19, 6, 10
               ' and 15 and the column DOC.fDOCTYPE, is placed directly between the state
               ' condition and ORDER BY.
               .CommandText = " SELECT DOC.fDOCTYPE, DOC.fSUMM, DOC.fEXPTYPE, DOC.fVATTYPE, DOC.fINVN, DOC.fINVDATE ," & _
                              " IsNull(PART.fFULLCAPTION, '') AS fFULLCAPTION ," & _
                              " IsNull(PART.fTAXCODE, '') AS fTAXCODE," & _
                              " DOC.fPARTNAME, DOC.fBODY " & _
                              " FROM DOCUMENTS AS DOC " & _
                              "   LEFT OUTER JOIN PARTNERS AS PART " & _
                              "                ON (DOC.fPARTID = PART.fPARTID) " & _
                              " WHERE DOC.fDATE BETWEEN @DateBegin AND @DateEnd " & _
                              "   AND DOC.fDOCSTATE = " & CByte(2) & _
                              Core.StringExtension.CreateListCondition("+ " & CByte(19) & " " & CByte(6) & " " & CByte(10) & " " & CByte(15), "DOC.fDOCTYPE", " ", True) & _
                              " ORDER BY DOC.fDATE, DOC.fDOCNUM "

               .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = DateBegin
               .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = DateEnd

               ' Under SequentialAccess the loop below must keep reading columns in SELECT order:
               ' type, sum, expense type, VAT type, invoice number, invoice date, caption, tax
               ' code, partner name, body.
               Using TmpReader As SqlClient.SqlDataReader = .ExecuteReader(CommandBehavior.SequentialAccess)
                  With TmpReader
                     Dim OrdDocType As Integer = .GetOrdinal("fDOCTYPE")
                     Dim OrdSumm As Integer = .GetOrdinal("fSUMM")
                     Dim OrdExpType As Integer = .GetOrdinal("fEXPTYPE")
                     Dim OrdVATType As Integer = .GetOrdinal("fVATTYPE")
                     Dim OrdInvN As Integer = .GetOrdinal("fINVN")
                     Dim OrdInvDate As Integer = .GetOrdinal("fINVDATE")
                     Dim OrdFullCaption As Integer = .GetOrdinal("fFULLCAPTION")
                     Dim OrdTaxCode As Integer = .GetOrdinal("fTAXCODE")
                     Dim OrdPartName As Integer = .GetOrdinal("fPARTNAME")
                     Dim OrdBody As Integer = .GetOrdinal("fBODY")

                     While .Read
                        ResRow = New InvListDocs
                        With ResRow
                           .DocType = TmpReader.GetByte(OrdDocType)
                           .Summ = TmpReader.GetDecimal(OrdSumm)
                           .ExpType = TmpReader.GetString(OrdExpType)
                           .VATType = TmpReader.GetString(OrdVATType)
                           .InvNum = TmpReader.GetString(OrdInvN)
                           ' fINVDATE may be NULL. Testing IsDBNull first leaves InvDate as
                           ' Nothing instead of letting GetDateTime throw.
                           If Not TmpReader.IsDBNull(OrdInvDate) Then .InvDate = TmpReader.GetDateTime(OrdInvDate)
                           .FullCaption = TmpReader.GetString(OrdFullCaption)
                           ' fTAXCODE comes from the LEFT JOIN wrapped in IsNull, so it is an
                           ' empty string when the document has no partner.
                           .TaxCode = TmpReader.GetString(OrdTaxCode)
                           .PartName = TmpReader.GetString(OrdPartName)
                           .Body = TmpReader.GetString(OrdBody)
                        End With
                        ResList.Add(ResRow)
                     End While
                  End With
               End Using
            End With
         End Using

         Return ResList
      End Function

      ''' <summary>
      ''' Returns one row per FAINVNUM entry whose base document is in state 2 and has an invoice
      ''' date in the range, ordered by invoice date then number. The INNER JOIN drops entries whose
      ''' fBASE matches no document, and a NULL fINVDATE never satisfies BETWEEN.
      ''' </summary>
      Public Function GetReceivedFAList(ByVal DateBegin As Date, ByVal DateEnd As Date) As List(Of ReceivedFA)
         Dim ResList As New List(Of ReceivedFA)
         Dim ResRow As ReceivedFA

         Using TmpComm As New SqlClient.SqlCommand
            With TmpComm
               .Connection = mBOS.Connection
               .CommandTimeout = mBOS.ReportQueryTimeout
               ' Partner code, caption, full caption and tax code are wrapped in IsNull because
               ' the PARTNERS join is outer. The other selected columns are read with non-null
               ' getters below.
               .CommandText = " SELECT INV.fINVNUMID, INV.fINVNUMCODE, INV.fDATEIN, INV.fVATTYPE ," & _
                              " IsNull(PART.fPARTCODE, '') AS fPARTCODE ," & _
                              " IsNull(PART.fCAPTION, '') AS fPARTCAPTION ," & _
                              " IsNull(PART.fFULLCAPTION, '') AS fFULLCAPTION ," & _
                              " IsNull(PART.fTAXCODE, '') AS fTAXCODE ," & _
                              " DOC.fEXPTYPE, DOC.fINVN, DOC.fINVDATE " & _
                              " FROM FAINVNUM AS INV " & _
                              "        INNER JOIN DOCUMENTS AS DOC " & _
                              "                ON (INV.fBASE = DOC.fISN) " & _
                              "   LEFT OUTER JOIN PARTNERS AS PART " & _
                              "                ON (PART.fPARTID = DOC.fPARTID) " & _
                              " WHERE DOC.fINVDATE BETWEEN @DateBegin AND @DateEnd " & _
                              "   AND DOC.fDOCSTATE = " & CByte(2) & _
                              " ORDER BY DOC.fINVDATE, DOC.fINVN "

               .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = DateBegin
               .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = DateEnd

               ' Uses the default ExecuteReader behaviour rather than SequentialAccess. This is
               ' why the loop can read columns in a different order from the SELECT list, such as
               ' fDATEIN near the end.
               Using TmpReader As SqlClient.SqlDataReader = .ExecuteReader
                  With TmpReader
                     Dim OrdInvNumId As Integer = .GetOrdinal("fINVNUMID")
                     Dim OrdInvNumCode As Integer = .GetOrdinal("fINVNUMCODE")
                     Dim OrdVatType As Integer = .GetOrdinal("fVATTYPE")
                     Dim OrdPartCode As Integer = .GetOrdinal("fPARTCODE")
                     Dim OrdExpType As Integer = .GetOrdinal("fEXPTYPE")
                     Dim OrdInvN As Integer = .GetOrdinal("fINVN")
                     Dim OrdPartCaption As Integer = .GetOrdinal("fPARTCAPTION")
                     Dim OrdPartFullCaption As Integer = .GetOrdinal("fFULLCAPTION")
                     Dim OrdTaxCode As Integer = .GetOrdinal("fTAXCODE")
                     Dim OrdDateIn As Integer = .GetOrdinal("fDATEIN")
                     Dim OrdInvDate As Integer = .GetOrdinal("fINVDATE")

                     While .Read
                        ResRow = New ReceivedFA
                        With ResRow
                           ' GetInt32 requires fINVNUMID to be a non-null int column. A different
                           ' SQL type throws InvalidCastException.
                           .InvNumId = TmpReader.GetInt32(OrdInvNumId)
                           .InvNumCode = TmpReader.GetString(OrdInvNumCode)
                           .VatType = TmpReader.GetString(OrdVatType)
                           .PartCode = TmpReader.GetString(OrdPartCode)
                           .ExpType = TmpReader.GetString(OrdExpType)
                           .InvN = TmpReader.GetString(OrdInvN)
                           .Caption = TmpReader.GetString(OrdPartCaption)
                           .FullCaption = TmpReader.GetString(OrdPartFullCaption)
                           .TaxCode = TmpReader.GetString(OrdTaxCode)
                           .DateIn = TmpReader.GetDateTime(OrdDateIn)
                           ' Even though the WHERE clause filters on fINVDATE, the null check
                           ' keeps InvDate as Nothing should a NULL value ever arrive.
                           If Not TmpReader.IsDBNull(OrdInvDate) Then .InvDate = TmpReader.GetDateTime(OrdInvDate)
                        End With
                        ResList.Add(ResRow)
                     End While
                  End With
               End Using
            End With
         End Using

         Return ResList
      End Function

      ''' <summary>
      ''' Returns the sum of fTAXBALSUM over the calculation rows of one item whose operation date
      ''' is on or before Date. For example, rows of 500 and -120 give 380, and no rows give 0
      ''' through IsNull.
      ''' </summary>
      Public Function GetInvNumBalRem(ByVal InvNumID As Integer, ByVal [Date] As Date) As Decimal
         Using TmpComm As New SqlClient.SqlCommand
            With TmpComm
               .Connection = mBOS.Connection
               ' No CommandTimeout is set here, so the SqlCommand default of 30 seconds applies
               ' instead of ReportQueryTimeout.
               .CommandText = " SELECT IsNull(SUM(fTAXBALSUM), 0) AS fTAXBALREM " & _
                              " FROM FACALCLIST AS CALC " & _
                              "   INNER JOIN FAOPERATIONS AS OPER " & _
                              "           ON (CALC.fOPID = OPER.fOPID) " & _
                              " WHERE CALC.fINVNUMID = @InvNumID AND OPER.fDATE <= @Date "
               .Parameters.Add("@InvNumID", SqlDbType.Int).Value = InvNumID
               ' The comparison is <=, so operations dated exactly on Date (to the minute, given
               ' SmallDateTime) are included.
               .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = [Date]
               Using TmpReader = .ExecuteReader
                  With TmpReader
                     ' An aggregate without GROUP BY always yields exactly one row, so Read
                     ' succeeds and the IsNull-guarded sum is returned.
                     If .Read Then
                        Return .GetDecimal(.GetOrdinal("fTAXBALREM"))
                     Else
                        Return 0
                     End If
                  End With
               End Using
            End With
         End Using
      End Function

   End Class
End Namespace
