' Serves the cash-desk directory: reads come from the cash list held in BOS.Cache, while every
' change goes to the database through stored procedures on BOS.Connection. Add, Edit, Delete and
' EditOnlyCashCode each call BOS.Cache.Cashes.UpdateTS after a successful write, which moves the
' timestamp that ReloadRequired checks against the one FillData handed out. Delete and
' EditOnlyCashCode first run ValidateDelete, which refuses the change while non-deleted documents
' still refer to the desk code. Saving a desk marked default is followed by a second procedure
' call with that code. The company-data methods insert company details, list those not yet
' published, and set a row's publish flag.
Imports QuataVik.Accountant.BusinessObjects.Documents
Imports QuataVik.Core
Imports QuataVik.Core.BaseTypes
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports System.Data.SqlClient
Imports QuataVik.Core.DataProviders

Namespace Directories

  Public Class CashesDataProvider
    Inherits UpdatableDataProviderBase(Of CashesRow, BusinessObjectsServer)

    ''' <summary>
    ''' Passed to GetList on every fill. It stays an empty string when the constructor gets no
    ''' currency code.
    ''' </summary>
    Private _currCode As String = String.Empty


    Friend Sub New(ByVal bos As BusinessObjectsServer, Optional ByVal currCode As String = "")
      MyBase.New(bos)
      _currCode = currCode
    End Sub

    ''' <summary>
    ''' Returns False; FillData and FillUpdatedRows read BOS.Cache.Cashes and run no query of their
    ''' own.
    ''' </summary>
    Public Overrides ReadOnly Property IsSSQLBased As Boolean
      Get
        Return False
      End Get
    End Property

    ''' <summary>
    ''' Adds each cached row returned for _currCode, then sets ts to the cache's current TS.
    ''' ReloadRequired later compares that value with the cache.
    ''' </summary>
    Protected Overrides Sub FillData(ByVal callback As RowProcessedCallback, ByRef ts As Byte())
      For Each row As CashesRow In BOS.Cache.Cashes().GetList(_currCode)
        AddRow(row)
      Next
      ts = BOS.Cache.Cashes().TS
    End Sub

    ''' <summary>
    ''' Looks up one desk by its key in the cache. When the code is not found, no row is added.
    ''' </summary>
    Protected Overrides Sub FillUpdatedRows(key As Object)
      Dim row As CashesRow = BOS.Cache.Cashes().GetCashByCode(key)
      If row IsNot Nothing Then AddRow(row)
    End Sub

    ''' <summary>
    ''' Hands the timestamp taken by FillData to the cache to decide whether the data is stale.
    ''' </summary>
    Public Overrides Function ReloadRequired(ByVal cachedTS() As Byte) As Boolean
      Return BOS.Cache.Cashes().ReloadRequired(cachedTS)
    End Function

    ''' <summary>
    ''' Strips illegal characters from all thirteen text arguments before validating or storing
    ''' them. Checks run in this order: currency required, currency known, then the account if one
    ''' is given. Only after that is asp_addCash called.
    ''' </summary>
    Public Sub Add(ByVal code As String, ByVal caption As String, ByVal curr As String,
                   ByVal syntAcc As String, ByVal isDefault As Boolean, ByVal bextNumIn As String,
                   ByVal nextNumOut As String, ByVal ecrCrn As String, ByVal ecrIP As String, ByVal ecrPort As String,
                   ByVal ecrPassword As String, ByVal ecrDepWithVAT As String, ByVal ecrDepWithOutVAT As String,
                   ByVal ecrPrintMode As String)

      code = SettingsHelper.RemoveIllegalChars(code)
      caption = SettingsHelper.RemoveIllegalChars(caption)
      curr = SettingsHelper.RemoveIllegalChars(curr)
      syntAcc = SettingsHelper.RemoveIllegalChars(syntAcc)
      bextNumIn = SettingsHelper.RemoveIllegalChars(bextNumIn)
      nextNumOut = SettingsHelper.RemoveIllegalChars(nextNumOut)
      ecrCrn = SettingsHelper.RemoveIllegalChars(ecrCrn)
      ecrIP = SettingsHelper.RemoveIllegalChars(ecrIP)
      ecrPort = SettingsHelper.RemoveIllegalChars(ecrPort)
      ecrPassword = SettingsHelper.RemoveIllegalChars(ecrPassword)

      ecrDepWithVAT = SettingsHelper.RemoveIllegalChars(ecrDepWithVAT)
      ecrDepWithOutVAT = SettingsHelper.RemoveIllegalChars(ecrDepWithOutVAT)
      ecrPrintMode = SettingsHelper.RemoveIllegalChars(ecrPrintMode)

      ' A null, empty or whitespace-only currency is rejected before any lookup, with the error
      ' tied to field "Curr".
      If (String.IsNullOrWhiteSpace(curr)) Then
        Throw New QuataVik.Core.ASException(String.Format(Core.Resources.FieldIsEmpty, Core.Resources.Currency),
                                           "Curr")
      End If

      If BOS.Cache.Currencies.GetCurrencyByCode(curr, True) Is Nothing Then
        Throw New ASException(String.Format(QuataVik.Accountant.BusinessObjects.Resources.CashesCurrIntegrity,
                                            code.Trim(), curr.Trim()), "Curr")
      End If

      ' An empty account is allowed and is sent to @Acc unchanged. Only a non-empty one must exist
      ' in the accounts cache.
      If (Not String.IsNullOrWhiteSpace(syntAcc)) Then
        Dim acc As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(syntAcc, True)
        If acc Is Nothing Then
          Throw New ASException(
            String.Format(QuataVik.Accountant.BusinessObjects.Resources.ValidCashesAccount, code.Trim(),
                          syntAcc.Trim()), "SyntAcc")
        ElseIf Not acc.Leaf Then
          ' An account that exists but is not a leaf is rejected with its own message, separate
          ' from the one for a missing account.
          Throw New ASException(
            String.Format(QuataVik.Accountant.BusinessObjects.Resources.IncorrectAccInCashes, code.Trim(),
                          syntAcc.Trim()), "SyntAcc")
        End If
      End If

      Using cmd As New SqlCommand()
        cmd.Connection = BOS.Connection()
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "asp_addCash"

        With cmd
          ' Text longer than a parameter's declared size is cut to that size by SqlClient. For
          ' example, a 10-character code would be sent as its first 8 characters.
          .Parameters.Add("@Code", SqlDbType.NVarChar, 8).Value = code
          .Parameters.Add("@Caption", SqlDbType.NVarChar, 50).Value = caption
          .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = syntAcc
          .Parameters.Add("@Default", SqlDbType.Bit).Value = isDefault
          .Parameters.Add("@NextNumIn", SqlDbType.NVarChar, 13).Value = bextNumIn
          .Parameters.Add("@NextNumOut", SqlDbType.NVarChar, 13).Value = nextNumOut
          .Parameters.Add("@Curr", SqlDbType.NChar, 3).Value = curr

          .Parameters.Add("@ECRCrn", SqlDbType.NVarChar, 13).Value = ecrCrn
          .Parameters.Add("@ECRIP", SqlDbType.NVarChar, 15).Value = ecrIP
          .Parameters.Add("@ECRPort", SqlDbType.Char, 5).Value = ecrPort

          .Parameters.Add("@ECRPassword", SqlDbType.NVarChar, 255).Value = ecrPassword
          .Parameters.Add("@ECRDepWithVAT", SqlDbType.NVarChar, 20).Value = ecrDepWithVAT
          .Parameters.Add("@ECRDepWithOutVAT", SqlDbType.NVarChar, 20).Value = ecrDepWithOutVAT
          .Parameters.Add("@ECRPrintMode", SqlDbType.Char, 1).Value = ecrPrintMode

          ' The procedure reports its outcome through @Status, which is read after execution.
          .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
          .ExecuteNonQuery()

          ' Only status 2 counts as a duplicate code and throws. Any other value is treated as
          ' success.
          Select Case CInt(.Parameters("@Status").Value)
            Case 2
              Throw New ASException(String.Format(Core.Resources.RowWithCodeAlreadyExists, code, Core.Resources.Cash))
          End Select
        End With
      End Using

      ' Runs only for a desk marked default, and after the insert.
      If isDefault Then
        UpdateDefaultCashNotDefault(code)
      End If

      ' Moves the cache timestamp so that providers holding an older one get True from
      ' ReloadRequired.
      BOS.Cache.Cashes.UpdateTS()
    End Sub

    ''' <summary>
    ''' Unlike Add, Edit neither strips characters nor checks currency or account; values go to
    ''' asp_editCash as given. ts is the row version the caller read, passed for the concurrency
    ''' check.
    ''' </summary>
    Public Sub Edit(ByVal code As String, ByVal caption As String, ByVal curr As String,
                    ByVal syntAcc As String, ByVal isDefault As Boolean, ByVal nextNumIn As String,
                    ByVal nextNumOut As String, ByVal ecrCrn As String, ByVal ecrIP As String, ByVal ecrPort As String,
                    ByVal ecrPassword As String, ByVal ecrDepWithVAT As String, ByVal ecrDepWithOutVAT As String,
                    ByVal ecrPrintMode As String, ByVal ts As Byte())

      Using cmd As New SqlCommand()
        cmd.Connection = BOS.Connection()
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "asp_editCash"

        With cmd
          .Parameters.Add("@Code", SqlDbType.NVarChar, 8).Value = code
          .Parameters.Add("@Caption", SqlDbType.NVarChar, 50).Value = caption
          .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = syntAcc
          .Parameters.Add("@Default", SqlDbType.Bit).Value = isDefault
          .Parameters.Add("@NextNumIn", SqlDbType.NVarChar, 13).Value = nextNumIn
          .Parameters.Add("@NextNumOut", SqlDbType.NVarChar, 13).Value = nextNumOut

          .Parameters.Add("@Curr", SqlDbType.NChar, 3).Value = curr

          .Parameters.Add("@ECRCrn", SqlDbType.NVarChar, 13).Value = ecrCrn
          .Parameters.Add("@ECRIP", SqlDbType.NVarChar, 15).Value = ecrIP
          .Parameters.Add("@ECRPort", SqlDbType.Char, 5).Value = ecrPort

          .Parameters.Add("@ECRPassword", SqlDbType.NVarChar, 255).Value = ecrPassword
          .Parameters.Add("@ECRDepWithVAT", SqlDbType.NVarChar, 20).Value = ecrDepWithVAT
          .Parameters.Add("@ECRDepWithOutVAT", SqlDbType.NVarChar, 20).Value = ecrDepWithOutVAT
          .Parameters.Add("@ECRPrintMode", SqlDbType.Char, 1).Value = ecrPrintMode

          ' Eight bytes, the same length as CashesRow.TS.
          .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = ts

          .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
          .ExecuteNonQuery()

          ' A row count of 0 means no row matched both the code and ts, so the edit is reported as
          ' a conflict. Any other count passes.
          Select Case CInt(.Parameters("@RowCount").Value)
            Case 0
              Throw New ASException(Core.Resources.RowChangedWhenEdited)
          End Select
        End With
      End Using

      ' As in Add, the default step runs only after the row itself is written.
      If isDefault Then
        UpdateDefaultCashNotDefault(code)
      End If

      BOS.Cache.Cashes.UpdateTS()
    End Sub

    Public Sub Delete(ByVal code As String, ByVal ts As Byte())
      ' Runs first, so asp_deleteCash is never called for a desk that documents still refer to.
      ValidateDelete(code)

      Using cmd As New SqlCommand()
        cmd.Connection = BOS.Connection()
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "asp_deleteCash"

        With cmd
          .Parameters.Add("@Code", SqlDbType.NVarChar, 8).Value = code
          .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = ts

          .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
          .ExecuteNonQuery()

          ' A row count of 0 means the code and ts matched no row, and the delete is reported as a
          ' conflict.
          Select Case CInt(.Parameters("@RowCount").Value)
            Case 0
              Throw New ASException(Core.Resources.RowChangedWhenDeleted)
          End Select
        End With
      End Using

      BOS.Cache.Cashes.UpdateTS()
    End Sub

    ''' <summary>
    ''' Throws a message naming the desk code when ExistOperationsWithCashDesk finds a referring
    ''' document. Otherwise it returns silently.
    ''' </summary>
    Public Sub ValidateDelete(ByVal cashDesk As String)
      If ExistOperationsWithCashDesk(cashDesk) Then
        Throw New ASException(
          String.Format(QuataVik.Accountant.BusinessObjects.Resources.ExistCashDocWithSpecifiedCode, cashDesk))
      End If
    End Sub

    ''' <summary>
    ''' Builds an EXISTS query over DOCUMENTS that skips rows in the Deleted state. It matches two
    ''' kinds of rows: cash-in or cash-out documents whose CASH value in fBODY equals the desk code,
    ''' or retail invoice documents whose fSPEC holds the code at a fixed position.
    ''' </summary>
    Public Function ExistOperationsWithCashDesk(ByVal cashDesk As String) As Boolean
      Using cmd As New SqlCommand()
        With cmd
          .Connection = BOS.Connection()

          ' Restricts fDOCTYPE to the cash-in and cash-out type numbers. asf_GetRekvValue then
          ' reads the value stored under key CASH in fBODY.
          Dim cashWhere As String = " AND ((" & StringExtension.CreateListCondition("+ " & CByte(DocumentType.CashInDoc) & " " & CByte(DocumentType.CashOutDoc),
                                                                                    "fDOCTYPE", " ", False) & _
                                    "    AND dbo.asf_GetRekvValue(fBODY, '" & "Cash".ToUpper() & "') = @CashDesk ) "

          ' T-SQL SUBSTRING is 1-based, so this compares characters 82 to 89 of fSPEC, eight in
          ' all, the same width as the @CashDesk parameter.
          cashWhere += "  OR ( fDOCTYPE = " & CByte(DocumentType.MTInvoiceRetailDoc) & "  AND " &
                       "SUBSTRING(fSPEC," & 82 & "," & 8 & ")" & " = @CashDesk) "
          ' Closes the group opened by " AND ((", so the Deleted-state filter applies to both
          ' branches of the OR.
          cashWhere += " )"

          ' The batch always yields a single value: 1 when a referring document exists, else 0.
          .CommandText = " IF EXISTS(SELECT * FROM DOCUMENTS " &
                         " WHERE NOT fDOCSTATE = " & CByte(DocumentState.Deleted) & " " & cashWhere & " ) " &
                         " SELECT 1 ELSE SELECT 0 "
          .Parameters.Add("@CashDesk", SqlDbType.NVarChar, 8).Value = cashDesk
          ' The scalar is converted to Int16, and any value above zero means at least one
          ' referring document.
          Return CType(.ExecuteScalar(), Int16) > 0
        End With
      End Using
    End Function

  ''' <summary>
  ''' Called by Add and Edit only when the desk being saved is marked default, after its own row is
  ''' written.
  ''' </summary>
  Private Sub UpdateDefaultCashNotDefault(ByVal code As String)
    Using cmd As New SqlCommand()
      cmd.Connection = BOS.Connection()
      cmd.CommandType = CommandType.StoredProcedure
      cmd.CommandText = "asp_setDefaultCashNotDefault"

      With cmd
        .Parameters.Add("@Code", SqlDbType.NVarChar, 8).Value = code
        .ExecuteNonQuery()
      End With
    End Using
  End Sub

  ''' <summary>
  ''' Renames a desk's code. It is blocked by the same referring-document check as Delete, and it is
  ''' guarded by ts like Edit.
  ''' </summary>
  Public Sub EditOnlyCashCode(ByVal oldCode As String, ByVal newCode As String, ByVal ts As Byte())

    ValidateDelete(oldCode)

    Using cmd As New SqlCommand()
      cmd.Connection = BOS.Connection()
      cmd.CommandType = CommandType.StoredProcedure
      cmd.CommandText = "asp_EditOnlyCashCode"

      With cmd
        .Parameters.Add("@OldCode", SqlDbType.NVarChar, 8).Value = oldCode
        .Parameters.Add("@NewCode", SqlDbType.NVarChar, 8).Value = newCode
        .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = ts

        .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
        .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
        .ExecuteNonQuery()

        ' Status is checked before RowCount, so a new code that is already taken is reported ahead
        ' of a conflict.
        Select Case CInt(.Parameters("@Status").Value)
          Case 2
            Throw New ASException(String.Format(Core.Resources.RowWithCodeAlreadyExists, newCode, Core.Resources.Cash))
        End Select

        ' A row count of 0 means oldCode and ts matched no row.
        Select Case CInt(.Parameters("@RowCount").Value)
          Case 0
            Throw New ASException(Core.Resources.RowChangedWhenEdited)
        End Select
      End With
    End Using
    BOS.Cache.Cashes.UpdateTS()
  End Sub

    Public Function AddCompanyData(code As String, taxCode As String, companyAddress As String, companyName As String, ecrCrn As String) As Integer

      code = SettingsHelper.RemoveIllegalChars(code)
      taxCode = SettingsHelper.RemoveIllegalChars(taxCode)
      ecrCrn = SettingsHelper.RemoveIllegalChars(ecrCrn)
      companyName = SettingsHelper.RemoveIllegalChars(companyName)
      companyAddress = SettingsHelper.RemoveIllegalChars(companyAddress)

      Dim status As Integer

      Using cmd As New SqlCommand()
        cmd.Connection = BOS.Connection()
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "asp_addCompanyData"

        With cmd
          .Parameters.Add("@Code", SqlDbType.NVarChar, 8).Value = code
          .Parameters.Add("@TaxCode", SqlDbType.NVarChar, 15).Value = taxCode
          .Parameters.Add("@ECRCrn", SqlDbType.NVarChar, 13).Value = ecrCrn
          .Parameters.Add("@CompanyName", SqlDbType.NVarChar, 50).Value = companyName
          .Parameters.Add("@CompanyAddress", SqlDbType.NVarChar, 100).Value = companyAddress
          .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
          .ExecuteNonQuery()
          status = CInt(.Parameters("@Status").Value)
        End With
      End Using

      Return status
    End Function

    ''' <summary>
    ''' Lists desks whose fECRPRINTMODE is 1, whose fB2BPUBLISH is 0, and whose tax code is not
    ''' empty. UpdateCompanyDataB2BPublish takes the code of such a row.
    ''' </summary>
    Public Function GetNotPublishCompanyData() As List(Of CompanyDataRow)

      Dim res As New List(Of CompanyDataRow)

      Using cmd As New SqlCommand()
        With cmd
          .Connection = BOS.Connection()
          .CommandType = CommandType.Text
          .CommandText = " SELECT fCODE, fTAXCODE, fECRCRN, fCOMPANYNAME, fCOMPANYADDRESS " & vbCrLf &
                         " FROM CASHES " & vbCrLf &
                         " WHERE fECRPRINTMODE = 1 and fB2BPUBLISH = 0 and fTAXCODE <> '' "

          Dim codeIdx, taxCodeIdx, ecrCrnIdx, companyNameIdx, companyAddressIdx As Integer
          Using r As SqlDataReader = .ExecuteReader()
            ' Ordinals are looked up only when rows exist. An empty result returns an empty list.
            If r.HasRows Then
              codeIdx = r.GetOrdinal("fCODE")
              taxCodeIdx = r.GetOrdinal("fTAXCODE")
              ecrCrnIdx = r.GetOrdinal("fECRCRN")
              companyNameIdx = r.GetOrdinal("fCOMPANYNAME")
              companyAddressIdx = r.GetOrdinal("fCOMPANYADDRESS")
              While r.Read()
                ' GetString throws on a NULL column, so every selected column must hold a value.
                res.Add(New CompanyDataRow(r.GetString(codeIdx), r.GetString(taxCodeIdx), r.GetString(ecrCrnIdx), r.GetString(companyNameIdx), r.GetString(companyAddressIdx)))
              End While
            End If
          End Using
        End With
      End Using

      Return res
    End Function

    ''' <summary>
    ''' Runs asp_updateCompanyDataB2BPublish for one code. No status or row count is read back.
    ''' </summary>
    Public Sub UpdateCompanyDataB2BPublish(code As String)
      Using cmd As New SqlCommand()
        cmd.Connection = BOS.Connection()
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "asp_updateCompanyDataB2BPublish"

        With cmd
          .Parameters.Add("@Code", SqlDbType.NVarChar, 8).Value = code
          .ExecuteNonQuery()
        End With
      End Using
    End Sub

    ''' <summary>
    ''' Holds one row of GetNotPublishCompanyData. Every field defaults to an empty string when
    ''' constructed without arguments.
    ''' </summary>
    Public Class CompanyDataRow

      Public Sub New(Optional code As String = "", Optional taxCode As String = "", Optional ecrCrn As String = "", Optional companyName As String = "", Optional companyAddress As String = "")
        Me.Code = code
        Me.TaxCode = taxCode
        Me.ECRCrn = ecrCrn
        Me.CompanyName = companyName
        Me.CompanyAddress = companyAddress
      End Sub

      Public Property Code As String = String.Empty
      Public Property TaxCode As String = String.Empty
      Public Property ECRCrn As String = String.Empty
      Public Property CompanyName As String = String.Empty
      Public Property CompanyAddress As String = String.Empty
    End Class


  End Class

End Namespace
