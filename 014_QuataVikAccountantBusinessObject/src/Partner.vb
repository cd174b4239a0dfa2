' Holds one partner record and moves it between the PARTNERS table, its two child tables (bank
' settlement accounts and extra business addresses) and an export object. The constructors that
' take an ID or a code build a blank object first, then call InnerLoad. InnerLoad reads the main
' row, the extension XML and the 8-byte row version TS, then fills both child lists. Store
' validates, inserts or edits the main row through stored procedures using TS as a concurrency
' check, and rewrites the child rows. Delete runs ValidateDelete inside a BOS transaction before
' removing anything, and mInnerISN links the partner to attachments and to GetActualTS.
Imports QuataVik.Core
Imports QuataVik.Core.Exchange
Imports QuataVik.Core.Attachments

'''====================================================================================
''' <summary>Partners</summary>
'''====================================================================================
Public Class Partner
  Inherits AccountantPersistableObject

  ''' <summary>
  ''' Grid row for one bank settlement account of the partner. The shared constructor registers
  ''' per-property validators so the base list validation can flag empty account numbers and
  ''' captions.
  ''' </summary>
  Class PartnerSettlementAccount
    Inherits DocumentGridRow

    ''' <summary>
    ''' The lambda below hands in a DocumentGridRow, so the row must really be a
    ''' PartnerSettlementAccount for the conversion into this parameter to succeed.
    ''' </summary>
    Private Shared Sub ValidateSettlAccount(row As PartnerSettlementAccount, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
      PropertyValidators.EmptyStringValidate(row.SettlAccount, info, Core.Resources.Account)
    End Sub


    Private Shared Sub ValidateCaption(row As PartnerSettlementAccount, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
      PropertyValidators.EmptyStringValidate(row.Caption, info, Core.Resources.Name)
    End Sub

    ''' <summary>
    ''' Runs once per type before first use and maps property names to their validators; the keys
    ''' must match the property names exactly for errors to land on the right grid cell.
    ''' </summary>
    Shared Sub New()
      RegisterPropertyValidators(GetType(PartnerSettlementAccount), False, New Dictionary(Of String, Action(Of DocumentGridRow, DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)) From {
        {"SettlAccount", Sub(ByVal row As DocumentGridRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo) ValidateSettlAccount(row, info)},
        {"Caption", Sub(ByVal row As DocumentGridRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo) ValidateCaption(row, info)}
      })
    End Sub

    Public Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Account number; Store and DefaultSettlementAccount trim it before use, and the stored
    ''' procedure receives it as NVarChar(22).
    ''' </summary>
    Public Property SettlAccount As String = String.Empty

    Public Property Caption As String = String.Empty

    ''' <summary>
    ''' When the partner has any accounts, Store requires exactly one row with this flag set;
    ''' DefaultSettlementAccount returns the first row that has it.
    ''' </summary>
    Public Property IsDefault As Boolean = False
  End Class

  ''' <summary>
  ''' Grid row for one business address. A row with IsDefault set is built by InnerLoad from the
  ''' main BusinessAddress field and is never written to the address table. Store, Clone and
  ''' PrepareToExport all skip it.
  ''' </summary>
  Class PartnerBusinessAddressRow
    Inherits DocumentGridRow

    ''' <summary>
    ''' Only the caption is validated; an empty caption is reported under the BusinessAddresses
    ''' resource label.
    ''' </summary>
    Private Shared Sub ValidateCaption(row As PartnerBusinessAddressRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
      PropertyValidators.EmptyStringValidate(row.Caption, info, Core.Resources.BusinessAddresses)
    End Sub

    ''' <summary>
    ''' Registers the caption validator for this row type once, the same way as for settlement
    ''' accounts.
    ''' </summary>
    Shared Sub New()
      RegisterPropertyValidators(GetType(PartnerBusinessAddressRow), False, New Dictionary(Of String, Action(Of DocumentGridRow, DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)) From {
        {"Caption", Sub(ByVal row As DocumentGridRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo) ValidateCaption(row, info)}
      })
    End Sub

    Public Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Address text. It is trimmed before it is compared for duplicates and before it is stored.
    ''' </summary>
    Public Property Caption As String = String.Empty

    Public Property IsDefault As Boolean = False
  End Class

  ' Has ISN

  Private Property mInnerISN As Guid

  ' ************** Table fields ***********************
  Public Property PartID As Integer
  Public Property PartCode As String
  Public Property Caption As String
  ''' <summary>
  ''' Partner group code. Store accepts it empty, but a non-empty value must exist in the cached
  ''' partner groups; it is sent as NChar(5).
  ''' </summary>
  Public Property [Type] As String
  Public Property Foreign As Boolean
  Public Property TaxCode As String
  Public Property VATPayer As Boolean
  Public Property Address As String
  Public Property BusinessAddress As String
  Public Property ManagerFIO As String
  Public Property ManagerPost As String
  Public Property ChiefaccFIO As String
  Public Property ChiefaccPost As String
  Public Property MainAIM As String
  Public Property Phone As String
  Public Property Email As String
  Public Property Contract As String
  ''' <summary>
  ''' A null value here becomes DBNull in Store, and a NULL fCONTRACTDATE loads back as Nothing.
  ''' </summary>
  Public Property ContractDate As Date?
  Public Property SaleDiscountPercent As Decimal
  Public Property PartStateRegister As String
  Public Property Passport As String
  Public Property FullCaption As String
  Public Property BuyerAdditionalData As String
  Public Property BuyerShippingMethod As String
  Public Property ByWhomFio As String
  Public Property AuthorizationNumber As String
  Public Property AuthorizationDate As Date?
  ''' <summary>
  ''' Read with GetByte and sent as TinyInt, so the column and this property share the 0 to 255
  ''' range.
  ''' </summary>
  Public Property b2bState As Byte
  Public Property b2bUserCount As Integer
  Public Property b2bProductCount As Integer
  ''' <summary>
  ''' Starts at -1 for a new partner; EditActorID writes only this value back to the database.
  ''' </summary>
  Public Property ActorID As Integer

  ' ********************************************************
  Private mSettlementAccounts As List(Of PartnerSettlementAccount)
  ''' <summary>
  ''' Business address rows. After a load, the first row may be the synthetic default row that
  ''' mirrors BusinessAddress.
  ''' </summary>
  Private mBusinessAddresses As List(Of PartnerBusinessAddressRow)

  '''====================================================================================
  ''' <summary> Constructor </summary>
  '''====================================================================================
  Public Sub New(ByVal BOS As BusinessObjectsServer)
    ' The base class keeps BOS, which every method here uses for its connection, cache, metadata
    ' and transactions.
    MyBase.New(BOS)

    ' Set your default values
    PartCode = String.Empty
    Caption = String.Empty
    [Type] = String.Empty
    Foreign = False
    TaxCode = String.Empty
    Address = String.Empty
    BusinessAddress = String.Empty
    ManagerFIO = String.Empty
    ManagerPost = String.Empty
    ChiefaccFIO = String.Empty
    ChiefaccPost = String.Empty
    MainAIM = String.Empty
    Phone = String.Empty
    Email = String.Empty
    Contract = String.Empty
    SaleDiscountPercent = 0
    PartStateRegister = String.Empty
    Passport = String.Empty
    FullCaption = String.Empty
    BuyerAdditionalData = String.Empty
    BuyerShippingMethod = String.Empty
    ByWhomFio = String.Empty
    AuthorizationNumber = String.Empty
    b2bState = 0
    b2bUserCount = 0
    b2bProductCount = 0
    ' -1 marks a partner with no actor assigned until a load or caller sets one.
    ActorID = -1

    ' A fresh identity for a new partner. Store sends it as @PartISN on insert, and InnerLoad
    ' replaces it with the stored fPARTISN when an existing row is read.
    mInnerISN = Guid.NewGuid()

    ' VAT payer defaults to True, unlike the other Boolean fields, which start False.
    VATPayer = True

    mSettlementAccounts = New List(Of PartnerSettlementAccount)
    mBusinessAddresses = New List(Of PartnerBusinessAddressRow)

    ' Partner extension metadata comes from BOS; load, store, clone and export all check
    ' HasExtension before touching Extension.
    ExtensionDefinition = BOS.MetaDataInfo.GetDocumentExtensionDefinition("Partner")
  End Sub

  '''====================================================================================
  ''' <summary> Constructor - Load Partner with specified ID </summary>
  '''====================================================================================
  Public Sub New(ByVal BOS As BusinessObjectsServer, ByVal PartID As Integer, Optional ByVal bWithRaiseError As Boolean = True)
    ' Chaining to the basic constructor first sets defaults and creates both lists, so InnerLoad
    ' can append child rows to them.
    Me.New(BOS)
    InnerLoad(False, String.Empty, PartID, bWithRaiseError)
  End Sub

  '''====================================================================================
  ''' <summary> Constructor - Load Partner with specified code </summary>
  '''====================================================================================
  Public Sub New(ByVal BOS As BusinessObjectsServer, ByVal PartnerCode As String, Optional ByVal bWithRaiseError As Boolean = True)
    Me.New(BOS)


    ' Loading by code; the -1 ID is ignored because the code flag selects the fPARTCODE filter.
    InnerLoad(True, PartnerCode, -1, bWithRaiseError)
  End Sub

  ''' <summary>
  ''' Returns the live list, not a copy. Callers edit accounts in place, and Store writes whatever
  ''' the list holds at that moment.
  ''' </summary>
  Public ReadOnly Property SettlementAccounts As List(Of PartnerSettlementAccount)
    Get
      Return mSettlementAccounts
    End Get
  End Property

  ''' <summary>
  ''' Returns the live address list, including any synthetic default row made at load time.
  ''' </summary>
  Public ReadOnly Property PartnerBusinessAddresses As List(Of PartnerBusinessAddressRow)
    Get
      Return mBusinessAddresses
    End Get
  End Property

  ''' <summary>
  ''' Builds one SELECT whose WHERE clause filters on either the code or the ID, depending on
  ''' Mode_LoadByCode. It copies the first matching row into the properties, then loads the child
  ''' lists. If no row matches, it throws when bWithRaiseError is True; otherwise it leaves the
  ''' defaults in place and skips the child queries.
  ''' </summary>
  Private Sub InnerLoad(ByVal Mode_LoadByCode As Boolean, ByVal PartnerCode As String, ByVal intPartID As Integer, Optional ByVal bWithRaiseError As Boolean = True)

    ' Controls both child queries, settlement accounts as well as addresses. It turns False only
    ' when the partner row is missing and errors are suppressed.
    Dim bLoadBusinessAddresses As Boolean = True
    Using cmd As New SqlClient.SqlCommand
      With cmd
        .Connection = BOS.Connection

        .CommandText = "SELECT fPARTID, fPARTCODE, fCAPTION, fMAINAIM, fPHONE, fEMAIL " &
                       ", fTYPE, fFOREIGN, fTAXCODE, fVATPAYER, fADDRESS, fBUSINESSADDRESS " &
                       ", fMANAGERFIO, fMANAGERPOST, fCHIEFACCFIO, fCHIEFACCPOST " &
                       ", fPARTSTATEREGISTER, fPASSPORT, fFULLCAPTION, fCONTRACT " &
                       ", fCONTRACTDATE, fSALEDISCOUNTPERCENT, fPARTISN, fACTORID " &
                       ", fBUYERADDITIONALDATA, fBUYERSHIPPINGMETHOD, fBYWHOMFIO " &
                       ", fB2BSTATE, fB2BUSERCOUNT, fB2BPRODUCTCOUNT " &
                       ", fAUTHORIZATIONDATE, fAUTHORIZATIONNUMBER " &
                       ", fBODY, fTS " &
                       " FROM PARTNERS WHERE "

        If Mode_LoadByCode = True Then
          .CommandText &= " fPARTCODE = @PartCode "
          ' The code parameter is NVarChar(12), the same size used when adding a partner and in
          ' EditOnlyPartCode.
          .Parameters.Add("@PartCode", SqlDbType.NVarChar, 12).Value = PartnerCode
        Else
          .CommandText &= " fPARTID = @PartID "
          .Parameters.Add("@PartID", SqlDbType.Int).Value = intPartID
        End If

        Using dr As SqlClient.SqlDataReader = .ExecuteReader()
          With dr
            ' Only the first row is read, because a code or an ID is expected to identify one
            ' partner.
            If .Read Then
              ' The typed getters expect non-NULL values; only the two dates and fBODY are checked
              ' for DBNull before they are read.
              Me.PartID = .GetInt32(.GetOrdinal("fPARTID"))
              Me.PartCode = .GetString(.GetOrdinal("fPARTCODE"))
              Me.Caption = .GetString(.GetOrdinal("fCAPTION"))
              Me.FullCaption = .GetString(.GetOrdinal("fFULLCAPTION"))

              Me.Type = .GetString(.GetOrdinal("fTYPE"))
              Me.Foreign = .GetBoolean(.GetOrdinal("fFOREIGN"))
              Me.TaxCode = .GetString(.GetOrdinal("fTAXCODE"))
              Me.VATPayer = .GetBoolean(.GetOrdinal("fVATPAYER"))
              Me.Address = .GetString(.GetOrdinal("fADDRESS"))
              Me.BusinessAddress = .GetString(.GetOrdinal("fBUSINESSADDRESS"))
              Me.ManagerPost = .GetString(.GetOrdinal("fMANAGERPOST"))
              Me.ManagerFIO = .GetString(.GetOrdinal("fMANAGERFIO"))
              Me.ChiefaccPost = .GetString(.GetOrdinal("fCHIEFACCPOST"))
              Me.ChiefaccFIO = .GetString(.GetOrdinal("fCHIEFACCFIO"))
              Me.PartStateRegister = .GetString(.GetOrdinal("fPARTSTATEREGISTER"))
              Me.Passport = .GetString(.GetOrdinal("fPASSPORT"))
              Me.Contract = .GetString(.GetOrdinal("fCONTRACT"))
              Me.ActorID = .GetInt32(.GetOrdinal("fACTORID"))

              If .IsDBNull(.GetOrdinal("fCONTRACTDATE")) Then
                Me.ContractDate = Nothing
              Else
                Me.ContractDate = .GetDateTime(.GetOrdinal("fCONTRACTDATE"))
              End If


              Me.SaleDiscountPercent = .GetDecimal(.GetOrdinal("fSALEDISCOUNTPERCENT"))
              Me.MainAIM = .GetString(.GetOrdinal("fMAINAIM"))
              Me.Phone = .GetString(.GetOrdinal("fPHONE"))
              Me.Email = .GetString(.GetOrdinal("fEMAIL"))
              ' Replaces the generated Guid with the stored one, so DocISN, GetActualTS and the
              ' attachments refer to the persisted partner.
              Me.mInnerISN = .GetGuid(.GetOrdinal("fPARTISN"))

              Me.BuyerAdditionalData = .GetString(.GetOrdinal("fBUYERADDITIONALDATA"))
              Me.BuyerShippingMethod = .GetString(.GetOrdinal("fBUYERSHIPPINGMETHOD"))
              Me.ByWhomFio = .GetString(.GetOrdinal("fBYWHOMFIO"))
              If .IsDBNull(.GetOrdinal("fAUTHORIZATIONDATE")) Then
                Me.AuthorizationDate = Nothing
              Else
                Me.AuthorizationDate = .GetDateTime(.GetOrdinal("fAUTHORIZATIONDATE"))
              End If

              Me.AuthorizationNumber = .GetString(.GetOrdinal("fAUTHORIZATIONNUMBER"))

              Me.b2bState = .GetByte(.GetOrdinal("fB2BSTATE"))
              Me.b2bUserCount = .GetInt32(.GetOrdinal("fB2BUSERCOUNT"))
              Me.b2bProductCount = .GetInt32(.GetOrdinal("fB2BPRODUCTCOUNT"))

              ' Extension data is parsed only when a definition exists and the row actually holds
              ' XML; otherwise the extension keeps its defaults.
              If Me.HasExtension AndAlso Not .IsDBNull(.GetOrdinal("fBODY")) Then
                Me.Extension.LoadFromXML(.GetString(.GetOrdinal("fBODY")))
              End If

              ' Copies the 8-byte row version into TS. Store, Delete and the edit methods send it
              ' back, so the server can refuse a change if the row was modified after this load.
              .GetBytes(.GetOrdinal("fTS"), 0, Me.TS, 0, 8)
            Else
              ' A missing partner either raises a code-specific or ID-specific error, or, when
              ' errors are suppressed, just skips loading the child lists.
              If bWithRaiseError = True Then
                If Mode_LoadByCode = True Then
                  ' Partner with specified code is not exists
                  Throw New ASException(String.Format(Resources.Resources.PartnerCodeIsNotExist, PartnerCode))
                Else
                  ' Partner with specified ID is not exists
                  Throw New ASException(String.Format(Resources.Resources.PartnerIDIsNotExist, CStr(intPartID)))
                End If
              Else
                bLoadBusinessAddresses = False
              End If
            End If
          End With ' dr
        End Using ' dr
      End With ' cmd

      Me.StoredInDb = True
    End Using ' cmd
    ' Load settlement accounts
    If bLoadBusinessAddresses = True Then
      ' Accounts come back with the default first and then in account order, which puts the
      ' default row at the top of the grid.
      Using cmd = New SqlClient.SqlCommand
        cmd.Connection = BOS.Connection

        cmd.CommandText = " SELECT fACCOUNT, fCAPTION, fDEFAULT " &
                          " FROM PARTACCOUNTSINBANK " &
                          " WHERE fPARTID = @PartID " &
                          " ORDER BY fDEFAULT DESC, fACCOUNT ASC "
        ' Uses PartID as read from the row, so loading by code still finds the children by ID.
        cmd.Parameters.Add("@PartID", SqlDbType.Int).Value = Me.PartID

        Using dr = cmd.ExecuteReader
          While (dr.Read)
            Dim r = New PartnerSettlementAccount
            r.SettlAccount = dr.GetString(dr.GetOrdinal("fACCOUNT"))
            r.Caption = dr.GetString(dr.GetOrdinal("fCAPTION"))
            r.IsDefault = dr.GetBoolean(dr.GetOrdinal("fDEFAULT"))
            mSettlementAccounts.Add(r)
          End While
        End Using
      End Using

      ' The main BusinessAddress becomes the first list row with IsDefault set. For example, "Main
      ' St" plus two table rows yields three rows, and only the first is flagged.
      Dim r1 = New PartnerBusinessAddressRow()
      If Not String.IsNullOrWhiteSpace(Me.BusinessAddress) Then
        r1.Caption = Me.BusinessAddress
        r1.IsDefault = True
        mBusinessAddresses.Add(r1)
      End If

      Using cmd = New SqlClient.SqlCommand
        cmd.Connection = BOS.Connection

        ' Ordering by fROWID keeps the addresses in the order they were inserted.
        cmd.CommandText = " SELECT fCAPTION " &
                          " FROM PARTBUSINESSADDRESS " &
                          " WHERE fPARTID = @PartID " &
                          " ORDER BY fROWID "
        cmd.Parameters.Add("@PartID", SqlDbType.Int).Value = Me.PartID

        Using dr = cmd.ExecuteReader
          While (dr.Read)
            ' Rows from the table keep IsDefault False, so Store writes them back to the address
            ' table.
            r1 = New PartnerBusinessAddressRow()
            r1.Caption = dr.GetString(dr.GetOrdinal("fCAPTION"))
            mBusinessAddresses.Add(r1)
          End While
        End Using
      End Using
    End If
  End Sub

  ''' <summary>
  ''' Runs in this order: clean the text, check the code, run the field and grid validations
  ''' (skipped in ConvertMode), check for duplicate addresses, validate the extension, then add or
  ''' edit the main row. After that it rewrites accounts and addresses, logs the change, refreshes
  ''' the cache timestamp and finally updates TS and StoredInDb.
  ''' </summary>
  Public Overrides Sub Store(sr As StoreRequest)

    RemoveIllegalChars()

    ' The code is trimmed before the existence check and before it is used as @PartCode, so " A1 "
    ' and "A1" count as the same code.
    PartCode = PartCode.Trim()
    ' Only new partners are checked here; the add procedure's Status output catches a duplicate
    ' that appears between this check and the insert.
    If Not Me.StoredInDb AndAlso BOS.CS.PartnerExists(PartCode) Then
      Throw New ASException(String.Format(Core.Resources.RowWithCodeAlreadyExists, PartCode, Core.Resources.Partner), "Code")
    End If


    ' ConvertMode skips the caption, group and grid checks, but the duplicate-address check below
    ' still runs.
    If Not BOS.ConvertMode Then
      If String.IsNullOrWhiteSpace(Me.Caption) Then
        Throw New ASException(String.Format(Core.Resources.FieldIsEmpty, Core.Resources.Name), "Caption")
      End If

      ' Validate Partner's Group
      If Not String.IsNullOrWhiteSpace(Me.[Type]) AndAlso BOS.Cache.PartnerGroup.GetPartnerGroupByCode(Me.[Type]) Is Nothing Then
        ' An empty group is allowed; a non-empty group code must resolve in the cached partner
        ' groups, or the error is tied to the Type field.
        Throw New ASException(String.Format(Resources.Resources.ValueDoesNotExistInTheListWithName, Core.Resources.Group, Me.[Type], Core.Resources.PartnersGroups), "Type")
      End If

      ' Validate Settlement Accounts
      DocumentGridRow.ValidateList(Of PartnerSettlementAccount)(mSettlementAccounts, "SettlementAccounts")

      ' Errors are keyed to "BusinessAddressesList", the same key the duplicate check uses for
      ' repeated rows.
      DocumentGridRow.ValidateList(Of PartnerBusinessAddressRow)(mBusinessAddresses, "BusinessAddressesList")
    End If

    ' This check runs even in ConvertMode, so a list with repeated addresses is never written.
    ValidateBusinessAddressesRepeatedRows()

    ' add/edit Extension part of the row
    If HasExtension Then
      ' Extension validation runs before any database write, so an invalid extension stops Store
      ' before the row changes.
      Extension.ValidateAndCalculate(Me, BOS, sr)
    End If
    ' ADD/EDIT PARTNER

    Dim NewTS() As Byte
    ' Stays Nothing when there is no extension, which sends DBNull as @BODY.
    Dim xeleg As String = Nothing


    Using cmd As New SqlClient.SqlCommand
      With cmd
        .Connection = BOS.Connection
        .CommandType = CommandType.StoredProcedure
        .Parameters.Add("@Caption", SqlDbType.NVarChar, 50).Value = Caption
        .Parameters.Add("@FullCaption", SqlDbType.NVarChar, 255).Value = FullCaption
        .Parameters.Add("@Type", SqlDbType.NChar, 5).Value = [Type]
        ' Sends the trimmed default settlement account, or an empty string when no row is flagged
        ' as default.
        .Parameters.Add("@SettlAcc", SqlDbType.NVarChar, 22).Value = DefaultSettlementAccount

        .Parameters.Add("@Taxcode", SqlDbType.NVarChar, 20).Value = TaxCode

        .Parameters.Add("@VATPayer", SqlDbType.Bit).Value = VATPayer

        .Parameters.Add("@Address", SqlDbType.NVarChar, 255).Value = Address

        .Parameters.Add("@BusinessAddress", SqlDbType.NVarChar, 255).Value = BusinessAddress

        .Parameters.Add("@ManagerPost", SqlDbType.NVarChar, 32).Value = ManagerPost
        .Parameters.Add("@ManagerFIO", SqlDbType.NVarChar, 50).Value = ManagerFIO
        .Parameters.Add("@ChiefAccPost", SqlDbType.NVarChar, 32).Value = ChiefaccPost
        .Parameters.Add("@ChiefAccFIO", SqlDbType.NVarChar, 50).Value = ChiefaccFIO
        .Parameters.Add("@PartStateRegister", SqlDbType.NVarChar, 32).Value = PartStateRegister
        .Parameters.Add("@Passport", SqlDbType.NVarChar, 32).Value = Passport
        .Parameters.Add("@MainAim", SqlDbType.NVarChar, 50).Value = MainAIM
        .Parameters.Add("@Phone", SqlDbType.NVarChar, 50).Value = Phone
        .Parameters.Add("@Email", SqlDbType.NVarChar, 129).Value = Email
        .Parameters.Add("@Foreign", SqlDbType.Bit).Value = Foreign
        .Parameters.Add("@Contract", SqlDbType.NVarChar, 50).Value = Contract
        ' IIf evaluates both branches and returns an Object, so a missing date becomes DBNull
        ' rather than a null Date.
        .Parameters.Add("@ContractDate", SqlDbType.SmallDateTime).Value = IIf(ContractDate.HasValue, ContractDate, DBNull.Value)
        .Parameters.Add("@SaleDiscountPercent", SqlDbType.SmallMoney).Value = SaleDiscountPercent
        .Parameters.Add("@BuyerAdditionalData", SqlDbType.NVarChar, 255).Value = BuyerAdditionalData
        .Parameters.Add("@BuyerShippingMethod", SqlDbType.NVarChar, 255).Value = BuyerShippingMethod
        .Parameters.Add("@ByWhomFio", SqlDbType.NVarChar, 255).Value = ByWhomFio
        .Parameters.Add("@AuthorizationDate", SqlDbType.SmallDateTime).Value = IIf(AuthorizationDate.HasValue, AuthorizationDate, DBNull.Value)
        .Parameters.Add("@AuthorizationNumber", SqlDbType.NVarChar, 255).Value = AuthorizationNumber
        .Parameters.Add("@ActorID", SqlDbType.Int).Value = ActorID
        .Parameters.Add("@b2bState", SqlDbType.TinyInt).Value = b2bState
        .Parameters.Add("@b2bUserCount", SqlDbType.Int).Value = b2bUserCount
        .Parameters.Add("@b2bProductCount", SqlDbType.Int).Value = b2bProductCount

        If HasExtension Then
          xeleg = Extension.ToXML()
        End If
        ' The XML is limited to NVarChar(3000); an empty or whitespace-only result is stored as
        ' NULL.
        With .Parameters.Add("@BODY", SqlDbType.NVarChar, 3000)
          If String.IsNullOrWhiteSpace(xeleg) Then
            .Value = DBNull.Value
          Else
            .Value = xeleg
          End If
        End With

        ' An existing partner is updated by ID. A new one is inserted with its code and ISN, and
        ' the database returns the new ID.
        If Me.StoredInDb Then
          ' Change row in database
          .CommandText = "asp_editPartner"

          .Parameters.Add("@PartID", SqlDbType.Int).Value = Me.PartID
          ' TSI carries the version read at load time. RowCount is 0 when no row matched both the
          ' ID and that version, and TSO returns the new version.
          .Parameters.Add("@TSI", SqlDbType.VarBinary, 8).Value = Me.TS
          .Parameters.Add("@TSO", SqlDbType.VarBinary, 8).Direction = ParameterDirection.Output
          .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
          .ExecuteNonQuery()

          If CType(.Parameters("@RowCount").Value, Integer) = 0 Then
            ' The row was changed while it was being edited
            Throw New ASException(Core.Resources.RowChangedWhenEdited)
          End If

          NewTS = CType(.Parameters("@TSO").Value, Byte())

          ' delete old data
          .Parameters.Clear()

          ' The child rows are deleted and then re-added below, so the in-memory lists fully
          ' replace what was stored; @PartID stays bound for the second procedure.
          .CommandText = "asp_deletePartAllAccInBank"
          .Parameters.Add("@PartID", SqlDbType.Int).Value = PartID
          .ExecuteNonQuery()

          .CommandText = "asp_deletePartAllBusAddress"
          .ExecuteNonQuery()
        Else
          ' Add row into database
          .CommandText = "asp_addPartner"
          ' The code is sent only on insert; changing the code of an existing partner goes through
          ' EditOnlyPartCode instead.
          .Parameters.Add("@PartCode", SqlDbType.NVarChar, 12).Value = PartCode
          .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Direction = ParameterDirection.Output
          .Parameters.Add("@PartISN", SqlDbType.UniqueIdentifier).Value = mInnerISN
          .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
          .Parameters.Add("@PartID", SqlDbType.Int).Direction = ParameterDirection.Output
          .ExecuteNonQuery()

          ' According to the existing comment, Status 2 from the add procedure means the code is
          ' already taken.
          If CType(.Parameters("@Status").Value, Integer) = 2 Then
            ' Partner code exists
            Throw New ASException(String.Format(Core.Resources.RowWithCodeAlreadyExists,
                                                PartCode, Core.Resources.Partner))
          End If

          ' The database-assigned ID must be set before the child inserts below, which use
          ' Me.PartID.
          Me.PartID = DirectCast(.Parameters("@PartID").Value, Integer)
          NewTS = CType(.Parameters("@TS").Value, Byte())
        End If
      End With
    End Using

    ' ***************** ADD SETTLEMENT ACCOUNTS (if needed) **********************
    Dim bExistDefaultAccountInBank As Boolean
    ' An empty account list is allowed; the one-default rule applies only when at least one
    ' account exists.
    If SettlementAccounts.Count > 0 Then
      bExistDefaultAccountInBank = False

      Using cmd As New SqlClient.SqlCommand
        With cmd
          .Connection = BOS.Connection
          .CommandType = CommandType.StoredProcedure
          ' One command is reused for every account; only the values of its parameters change on
          ' each pass.
          .CommandText = "asp_addPartAccInBank"
          .Parameters.Add("@PartID", SqlDbType.Int).Value = Me.PartID
          .Parameters.Add("@Account", SqlDbType.NVarChar, 22)
          .Parameters.Add("@Caption", SqlDbType.NVarChar, 50)
          .Parameters.Add("@Default", SqlDbType.Bit)
          .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output

          For Each acc As PartnerSettlementAccount In SettlementAccounts
            ' Account and caption are trimmed on the way in, in the same way
            ' DefaultSettlementAccount trims them.
            .Parameters("@Account").Value = Trim(acc.SettlAccount)
            .Parameters("@Caption").Value = Trim(acc.Caption)
            .Parameters("@Default").Value = acc.IsDefault

            ' Example: with flags [True, False, True], the first row sets the flag and the third
            ' throws before it is inserted. With [False, True], the flag becomes True on the
            ' second row.
            If bExistDefaultAccountInBank = True Then
              If acc.IsDefault = True Then
                Throw New ASException(Resources.Resources.OnlyOneSettlAccInBankCanbeIsDefault)
              End If
            Else
              bExistDefaultAccountInBank = acc.IsDefault
            End If

            .ExecuteNonQuery()
            ' Status 2 marks a duplicate account for this partner and stops the loop; the rows
            ' before it have already been inserted.
            If CType(.Parameters("@Status").Value, Integer) = 2 Then
              ' Account exists
              Throw New ASException(
                String.Format(Core.Resources.RowWithCodeAlreadyExists, acc.SettlAccount,
                              Core.Resources.PartnerAccountInBank))
            End If
          Next
        End With ' cmd
      End Using ' cmd

      ' A non-empty list where no row is flagged as default is rejected once all rows have been
      ' sent.
      If bExistDefaultAccountInBank = False Then
        Throw New ASException(Resources.Resources.DefaultSettlAccInBankMustBeAtLeastOne)
      End If
    End If

    ' ***************** ADD BUSINESS ADDRESSES (if needed) **********************

    If PartnerBusinessAddresses.Count > 0 Then
      ' Only non-default rows are written. The Status and RowID outputs are bound but not read
      ' afterward.
      Using cmd As New SqlClient.SqlCommand
        With cmd
          .Connection = BOS.Connection
          .CommandType = CommandType.StoredProcedure
          .CommandText = "asp_addPartBusAddress"
          .Parameters.Add("@PartID", SqlDbType.Int).Value = Me.PartID
          .Parameters.Add("@Caption", SqlDbType.NVarChar, 255)
          .Parameters.Add("@Default", SqlDbType.Bit)
          .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
          .Parameters.Add("@RowID", SqlDbType.Int).Direction = ParameterDirection.Output

          For Each r As PartnerBusinessAddressRow In PartnerBusinessAddresses
            ' The default row mirrors BusinessAddress, which is already saved on the main partner
            ' row.
            If r.IsDefault Then
              Continue For
            End If
            .Parameters("@Caption").Value = Trim(r.Caption)
            ' Always False at this point, because default rows were skipped just above.
            .Parameters("@Default").Value = r.IsDefault

            .ExecuteNonQuery()
          Next
        End With ' cmd
      End Using ' cmd
    End If

    ' The log entry is written only after the main row and all child rows are saved.
    WriteToDirLog(sr, Me.PartID)

    ' update cache
    BOS.Cache.Partners.UpdateTS()

    ' TS and StoredInDb change only after every write succeeded, so a later Store goes through the
    ' edit path with the new version.
    Me.TS = NewTS
    Me.StoredInDb = True
  End Sub


  ''' <summary>
  ''' If the list holds any rows, BusinessAddress must be filled in. A non-default row may not
  ''' repeat BusinessAddress, and no two rows may share the same trimmed caption. Every row is
  ''' compared with every other row, so each duplicate pair is found twice, and the first match
  ''' throws.
  ''' </summary>
  Private Sub ValidateBusinessAddressesRepeatedRows()
    ' Check if Business Addresses list has repeated rows, and if yes throw error
    If PartnerBusinessAddresses.Count > 0 Then

      ' Example: an empty main address with two rows loaded from the table fails here, even when
      ' the two rows differ from each other.
      If String.IsNullOrWhiteSpace(BusinessAddress) Then
        Throw New ASException(String.Format(Core.Resources.FieldIsEmpty, Core.Resources.BusinessAddresses),
                              "BusinessAddresses")
      End If

      Dim caption As String
      For Each r As PartnerBusinessAddressRow In PartnerBusinessAddresses
        caption = r.Caption.Trim

        ' Default rows are exempt because they are meant to equal BusinessAddress.
        If (Not r.IsDefault) AndAlso caption = BusinessAddress.Trim Then
          Throw New ASException(String.Format(Resources.Resources.ValidBusAddrListDuplicated, caption), "BusinessAddresses")
        End If

        For Each r2 As PartnerBusinessAddressRow In PartnerBusinessAddresses
          ' Skips only the same object, so two separate rows with equal text still trigger the
          ' error.
          If r Is r2 Then
            Continue For
          End If
          If caption = r2.Caption.Trim Then
            Throw New ASException(String.Format(Resources.Resources.ValidBusAddrListDuplicated, caption),
                                  "BusinessAddressesList")
          End If
        Next
      Next
    End If
  End Sub

  ''' <summary>
  ''' Scans SettlementAccounts in list order and returns the first default account, trimmed, or an
  ''' empty string when none is flagged.
  ''' </summary>
  Public ReadOnly Property DefaultSettlementAccount As String
    Get
      For Each SettlAccount As PartnerSettlementAccount In SettlementAccounts
        If SettlAccount.IsDefault Then
          Return Trim(SettlAccount.SettlAccount)
        End If
      Next
      Return String.Empty
    End Get
  End Property

  ''' <summary>
  ''' Builds a new, unsaved partner with a fresh ISN and empty code. Descriptive fields, the list
  ''' rows and the extension are copied; PartCode, PartID, ActorID and the b2b fields are not. The
  ''' new lists hold the same row objects as this partner, not copies.
  ''' </summary>
  Public Function Clone() As Partner
    Dim p As New Partner(BOS)
    With p
      .Caption = Caption
      .FullCaption = FullCaption
      .Type = Type
      .Foreign = Foreign
      .TaxCode = TaxCode
      .VATPayer = VATPayer
      .Address = Address
      .BusinessAddress = BusinessAddress
      .ManagerFIO = ManagerFIO
      .ManagerPost = ManagerPost
      .ChiefaccFIO = ChiefaccFIO
      .ChiefaccPost = ChiefaccPost
      .PartStateRegister = PartStateRegister
      .Passport = Passport
      .MainAIM = MainAIM
      .Phone = Phone
      .Email = Email
      .Contract = Contract
      .ContractDate = ContractDate
      .SaleDiscountPercent = SaleDiscountPercent
      .BuyerAdditionalData = BuyerAdditionalData
      .BuyerShippingMethod = BuyerShippingMethod
      .ByWhomFio = ByWhomFio
      .AuthorizationNumber = AuthorizationNumber
      .AuthorizationDate = AuthorizationDate

      ' Adds the existing row instances, so changing a row through either partner shows up in
      ' both.
      For Each setAcc In SettlementAccounts
        .SettlementAccounts.Add(setAcc)
      Next

      ' The default address row is left out; the clone still has its text through the copied
      ' BusinessAddress.
      For Each bAddr In PartnerBusinessAddresses
        If bAddr.IsDefault Then
          Continue For
        End If
        .PartnerBusinessAddresses.Add(bAddr)
      Next

      If HasExtension Then
        ' The extension is cloned rather than shared.
        .Extension = Extension.Clone()
      End If
    End With ' p

    Return p
  End Function

  ''' <summary>
  ''' Maps the partner onto the exchange Partner type and returns it as a one-element array. ActorID
  ''' is exported, while the b2b fields, IsDefault flags and the default address row are not.
  ''' Attachments are collected by mInnerISN.
  ''' </summary>
  Public Overrides Function PrepareToExport() As ExchangeBase()

    Dim res As New Exchange.Partner
    With res
      .Code = PartCode
      .Name = Caption
      .LongName = FullCaption
      .[Type] = [Type]
      .TaxCode = TaxCode
      .VATPayer = VATPayer
      .Address = Address
      .BusinessAddress = BusinessAddress
      .ManagerName = ManagerFio
      .ManagerPosition = ManagerPost
      .ChiefAccountantName = ChiefaccFio
      .ChiefAccountantPosition = ChiefaccPost
      .MainAim = MainAim
      .Phone = Phone
      .Email = Email
      .StateRegister = PartStateRegister
      .Passport = Passport
      .Foreign = Foreign
      .Contract = Contract
      .ContractDate = ContractDate
      .SaleDiscountPercent = SaleDiscountPercent
      .BuyerAdditionalData = BuyerAdditionalData
      .BuyerShippingMethod = BuyerShippingMethod
      .ByWhomFIO = ByWhomFio
      .AuthorizationNumber = AuthorizationNumber
      .AuthorizationDate = AuthorizationDate
      .ActorID = ActorID

      ' The constructor creates both lists and the shown code never reassigns them, so these
      ' blocks run for every partner.
      If Not SettlementAccounts Is Nothing Then
        .SettlementAccounts = New List(Of Exchange.PartnerSettlementAccount)
        For Each row In SettlementAccounts
          ' Only the account number and name are exported; the default flag is dropped.
          .SettlementAccounts.Add(New Exchange.PartnerSettlementAccount() With {
                                  .Account = row.SettlAccount,
                                  .Name = row.Caption})
        Next
      End If

      If Not PartnerBusinessAddresses Is Nothing Then
        .BusinessAddresses = New List(Of Exchange.PartnerBusinessAddressRow)
        For Each row In PartnerBusinessAddresses
          If row.IsDefault Then
            Continue For
          End If
          .BusinessAddresses.Add(New Exchange.PartnerBusinessAddressRow() With {.Name = row.Caption})
        Next
      End If

      If HasExtension Then
        ' The extension is converted with a fixed namespace string passed to ToExchange.
        .Extension = Extension.ToExchange("http://www.quatavik.am/Accountant/6.0")
      End If

      ' prepare attachments
      .Attachments = New AttachmentsManager(BOS).PrepareToExport(mInnerISN)
    End With

    ' Returned as an array because the override returns ExchangeBase().
    Return {res}
  End Function


  Public Sub ValidateDelete(ByRef bExistZeroRemains As Boolean)
    bExistZeroRemains = False

    Using cmd As New SqlClient.SqlCommand
      With cmd
        .Connection = BOS.Connection
        ' Uses the report timeout, since these queries scan large journal tables.
        .CommandTimeout = BOS.ReportQueryTimeout

        ' Validate employee
        .CommandText = " SELECT TOP(1) fEMPLCODE " &
                       "   FROM EMPLOYEES WHERE fPARTID = @PartID "
        ' Added once and reused; Parameters is never cleared, so each later query binds the same
        ' ID.
        .Parameters.Add("@PartID", SqlDbType.Int).Value = PartID
        Using dr As SqlClient.SqlDataReader = .ExecuteReader
          With dr
            If .Read Then
              Throw New ASException(String.Format(Resources.Resources.ExistEmployeeWithPart, PartCode, .GetString(.GetOrdinal("fEMPLCODE")).Trim))
            End If
          End With
        End Using

        '' Validate accounts
        .CommandText = " SELECT TOP(1) fACC " &
                       "  FROM ENTRIES WHERE fPARTID = @PartID "
        Using dr As SqlClient.SqlDataReader = .ExecuteReader
          With dr
            If .Read Then
              Throw New ASException(String.Format(Resources.Resources.WithAccAndPartExistTransaction, .GetString(.GetOrdinal("fACC")).Trim, PartCode))
            End If
          End With
        End Using

        ' Draft entries count only when their document is not deleted; the enum values are
        ' concatenated into the SQL text as numbers.
        .CommandText = " SELECT TOP(1) DE.fACCDB, DE.fACCCR, DE.fPARTDBID, DE.fPARTCRID " &
                       " FROM DRAFTENTRIES AS DE " &
                       "   INNER JOIN DOCUMENTS AS D " &
                       "           ON (DE.fBASE = D.fISN) " &
                       " WHERE (DE.fPARTDBID = @PartID OR DE.fPARTCRID = @PartID) " &
                       "   AND NOT D.fDOCSTATE = " & DocumentState.Deleted & " "
        Using dr As SqlClient.SqlDataReader = .ExecuteReader
          With dr
            If .Read Then
              ' Reports the debit account when the partner matched on the debit side, and
              ' otherwise the credit account.
              Throw New ASException(String.Format(Resources.Resources.WithAccAndPartExistDraftTransaction, .GetString(.GetOrdinal(If(.GetInt32(.GetOrdinal("fPARTDBID")) = Me.PartID, "fACCDB", "fACCCR"))).Trim, PartCode))
            End If
          End With
        End Using

        ' Validate Documents
        .CommandText = " IF EXISTS(SELECT * FROM DOCUMENTS " &
                       "  WHERE (fPARTID = @PartID " &
                       "     OR (fCRPARTID = @PartID AND fDOCTYPE = " & DocumentType.CurrencyConversionDoc & ")) " &
                       "    AND NOT fDOCSTATE = " & DocumentState.Deleted & ")" &
                       "  SELECT 1 ELSE SELECT 0 "
        ' A document blocks deletion if the partner is its main partner, or its credit partner in
        ' a currency conversion document, unless the document is deleted. The scalar is 1 or 0.
        If CShort(.ExecuteScalar) > 0 Then
          Throw New ASException(String.Format(Core.Resources.ExistDocumentWithSpecifiedPartner, PartCode))
        End If

        ' Validate remains
        ' The remains must be zero at this time
        .CommandText = " SELECT fREM, fCURREM, fINITREM, fINITCURREM, fACC FROM ACCREST " &
                       " WHERE fPARTID = @PartID"

        ' Column ordinals are looked up once, before the row loop.
        Dim remFldID As Integer
        Dim curRemFldID As Integer
        Dim initRemFldID As Integer
        Dim initCurRemFldID As Integer

        Using dr As SqlClient.SqlDataReader = .ExecuteReader
          With dr
            remFldID = .GetOrdinal("fREM")
            curRemFldID = .GetOrdinal("fCURREM")
            initRemFldID = .GetOrdinal("fINITREM")
            initCurRemFldID = .GetOrdinal("fINITCURREM")
            ' Set before the loop. If any row has a non-zero remain, the method throws, so a True
            ' value that reaches Delete means every remains row is zero.
            bExistZeroRemains = .HasRows

            While .Read
              ' All four remains must be zero: amount, currency amount, and their initial values.
              If Not (.GetDecimal(remFldID) = 0 AndAlso .GetDecimal(curRemFldID) = 0 AndAlso .GetDecimal(initRemFldID) = 0 AndAlso .GetDecimal(initCurRemFldID) = 0) Then
                Throw New ASException(String.Format(Resources.Resources.WithAccAndPartRemExist, .GetString(.GetOrdinal("fACC")).Trim, PartCode))
              End If
            End While
          End With
        End Using

        ' Validate Groups Remeasurment
        .CommandText = " IF EXISTS(SELECT * FROM GROUPREVALUATIONLIST AS LIST " &
                       "              INNER JOIN DOCUMENTS AS D " &
                       "                      ON (LIST.fISN = D.fISN) " &
                       "  WHERE LIST.fPARTID = @PartID " &
                       "    AND NOT D.fDOCSTATE = " & DocumentState.Deleted & ")" &
                       "  SELECT 1 ELSE SELECT 0 "
        ' Revaluation list rows count only when their document is not deleted.
        If CShort(.ExecuteScalar) > 0 Then
          Throw New QuataVik.Core.ASException(String.Format(Resources.Resources.PartnerExistenceInTableByField, "GROUPREVALUATIONLIST", "fPARTID"))
        End If

        ' Reservations and project
        Dim al As New List(Of String) From {"PARTIES fPARTID", "QWPARTIES fPARTID", "MTHI fPARTIDCOROBJECT", "QWHI fPARTIDCOROBJECT"}
        ' Each entry is "table field" split on a space. Table and column names cannot be bound as
        ' parameters, so they are concatenated from this fixed list.
        For Each item As String In al
          Dim sp = Split(item, " ")
          Dim strTable As String = sp(0), strField As String = sp(1)
          .CommandText = " IF EXISTS(SELECT * FROM " & strTable & " " &
                         "  WHERE " & strField & " = @PartID )" &
                         "  SELECT 1 ELSE SELECT 0 "
          If CShort(.ExecuteScalar) > 0 Then
            Throw New QuataVik.Core.ASException(String.Format(Resources.Resources.PartnerExistenceInTableByField, strTable, strField))
          End If
        Next

        '' Validate entries
        .CommandText = " SELECT TOP(1) fDATE " &
                       " FROM WENTRIES WHERE fPARTID = @PartID OR fPARTIDCOR = @PartID "
        ' The first column, fDATE, is read by index below; the partner may appear on either side
        ' of the entry.
        Using dr As SqlClient.SqlDataReader = .ExecuteReader
          With dr
            If .Read Then
              ' The message shows the date of the first matching entry.
              Throw New ASException(String.Format(Resources.Resources.ExistWEntryWithPartner, PartCode, .GetDateTime(0).FormatDDMMYY))
            End If
          End With
        End Using

        ' Validate built-in mt
        .CommandText = " IF EXISTS(SELECT * FROM PARTNERSMT " &
                       "  WHERE fPARTID = @PartID )" &
                       "  SELECT 1 ELSE SELECT 0 "
        ' Any built-in record for the partner blocks deletion.
        If CShort(.ExecuteScalar) > 0 Then
          Throw New ASException(Resources.Resources.ExistPartMTForPartner)
        End If
      End With ' cmd
    End Using ' cmd
  End Sub

  ''' <summary>
  ''' Opens a transaction, then validates, then deletes the accounts and addresses, then the partner
  ''' row with its TS check. Zero remains rows are removed next, followed by the base deletion and
  ''' the log entry. The cache is refreshed and the transaction committed only when every step
  ''' succeeds.
  ''' </summary>
  Public Overrides Sub Delete(Optional isFullDelete As Boolean = False)
    BOS.BeginTrans()

    ' ************* Validate delete ****************
    Dim bExistZeroRemains As Boolean
    ValidateDelete(bExistZeroRemains)
    ' **********************************************

    Using cmd As New SqlClient.SqlCommand
      With cmd
        .Connection = BOS.Connection
        .CommandType = CommandType.StoredProcedure

        ' delete Partner's All Accounts in bank
        .CommandText = "asp_deletePartAllAccInBank"
        ' One @PartID parameter serves all three stored procedures in sequence.
        .Parameters.Add("@PartID", SqlDbType.Int).Value = Me.PartID
        .ExecuteNonQuery()

        ' delete Partner's All Business Addresses
        .CommandText = "asp_deletePartAllBusAddress"
        .ExecuteNonQuery()

        ' delete Partner
        .CommandText = "asp_deletePartner"
        ' The version from the last load must still match; otherwise RowCount returns 0.
        .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = Me.TS
        .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
        .ExecuteNonQuery()

        If CType(.Parameters("@RowCount").Value, Integer) = 0 Then
          ' The row was changed when it was being deleted
          Throw New ASException(Core.Resources.RowChangedWhenDeleted)
        End If

        ' Zero-valued remains rows would still reference the partner, so they are removed here in
        ' plain SQL.
        If bExistZeroRemains = True Then
          .CommandType = CommandType.Text
          .Parameters.Clear()
          .CommandText = "DELETE FROM ACCREST WHERE fPARTID = @PartID"
          .Parameters.Add("@PartID", SqlDbType.Int).Value = PartID
          .ExecuteNonQuery()
        End If

      End With
    End Using

    ' The base deletion runs after the partner row is removed and before the commit, inside the
    ' same transaction.
    MyBase.Delete(True)

    DeleteFromDirLog(Me.PartID)

    ' update cache
    BOS.Cache.Partners.UpdateTS()

    ' Commits the deletions only after every step above finished without an exception.
    BOS.CommitTrans()
  End Sub


  ''' <summary>
  ''' Changes only the code through a stored procedure guarded by TS. Status 2 means the new code is
  ''' taken, and RowCount 0 means the row changed. PartCode is updated in memory only after the
  ''' database change succeeds.
  ''' </summary>
  Public Sub EditOnlyPartCode(ByVal NewPartCode As String)
    ' *** Edit PartCode ***
    Using cmd As New SqlClient.SqlCommand
      With cmd
        .Connection = BOS.Connection
        .CommandType = CommandType.StoredProcedure
        .CommandText = "asp_EditOnlyPartCode"
        .Parameters.Add("@PartID", SqlDbType.Int).Value = PartID
        .Parameters.Add("@NewPartCode", SqlDbType.NVarChar, 12).Value = NewPartCode
        .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = Me.TS
        .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
        .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
        .ExecuteNonQuery()

        If CType(.Parameters("@Status").Value, Integer) = 2 Then
          ' Partner with new code already exists
          Throw New ASException(String.Format(Core.Resources.RowWithCodeAlreadyExists, NewPartCode, Core.Resources.Partner))
        End If

        If CType(.Parameters("@RowCount").Value, Integer) = 0 Then
          ' The row was changed while it was being edited
          Throw New ASException(Core.Resources.RowChangedWhenEdited)
        End If
      End With
    End Using
    ' The log message is built before PartCode is reassigned, so it can still show both the old
    ' and the new code.
    WriteToDirLogInner(DirectoriesLogOp.EditedOnlyCodeOfDirectories, Me.PartID, Core.Resources.OldCode & " - " & PartCode & ", " & Core.Resources.NewCode & " - " & NewPartCode)

    ' update cache
    BOS.Cache.Partners.UpdateTS()

    PartCode = NewPartCode
  End Sub

  ''' <summary>
  ''' Writes the current ActorID and stores the returned TSO as TS, so a later Store or Delete on
  ''' this object uses the new version.
  ''' </summary>
  Public Sub EditActorID()
    Using cmd As New SqlClient.SqlCommand
      With cmd
        .Connection = BOS.Connection
        .CommandType = CommandType.StoredProcedure
        .CommandText = "asp_EditActorID"
        .Parameters.Add("@PartID", SqlDbType.Int).Value = PartID
        .Parameters.Add("@ActorID", SqlDbType.Int).Value = ActorID
        .Parameters.Add("@TSI", SqlDbType.VarBinary, 8).Value = Me.TS
        .Parameters.Add("@TSO", SqlDbType.VarBinary, 8).Direction = ParameterDirection.Output
        .ExecuteNonQuery()
        Me.TS = .Parameters("@TSO").Value
      End With
    End Using

    ' update cache
    BOS.Cache.Partners.UpdateTS()
  End Sub

  ''' <summary>
  ''' Partners accept every attachment type.
  ''' </summary>
  Public Overrides Function AttachmentsTypes() As AttachType
    Return AttachType.All
  End Function

  ''' <summary>
  ''' The ISN, not PartID, identifies the partner for attachments.
  ''' </summary>
  Public Overrides Function DocISN() As Guid
    Return mInnerISN
  End Function

  ''' <summary>
  ''' Reads the current row version by ISN without touching the loaded fields, and throws the
  ''' not-found message, with the Guid in place of an ID, when the row is gone.
  ''' </summary>
  Public Overrides Function GetActualTS() As Byte()
    ' Bounds 0 to 7 give the 8 bytes that GetBytes fills.
    Dim ts_temp(7) As Byte
    Using cmd = New SqlClient.SqlCommand
      cmd.Connection = BOS.Connection
      cmd.CommandText = " SELECT fTS " &
                        " FROM PARTNERS " &
                        " WHERE fPARTISN = @PartISN "
      cmd.Parameters.Add("@PartISN", SqlDbType.UniqueIdentifier).Value = mInnerISN

      Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader()
        With dr
          If .Read Then
            .GetBytes(.GetOrdinal("fTS"), 0, ts_temp, 0, 8)
          Else
            ' Partner with specified ID is not exists
            Throw New ASException(String.Format(Resources.Resources.PartnerIDIsNotExist, mInnerISN.ToString))
          End If
        End With ' dr
      End Using ' dr
    End Using ' cmd
    Return ts_temp
  End Function
End Class
