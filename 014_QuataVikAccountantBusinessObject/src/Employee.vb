' Keeps one employee record: it loads a row from EMPLOYEES with captions from the lookup tables,
' checks it against the reference lists, and writes it back through stored procedures together
' with its fee/hold order rows and image. A new instance starts with empty-string defaults. The
' code and ID constructors fill it through InnerLoad, which sets StoredInDb and TS, so Store later
' picks the edit procedure instead of the add procedure. Store validates first, then writes the
' row, the fee rows, the directory log, the image and the cache, and replaces TS last.
' BOS.Params.WgUseHRSystem splits the behaviour: with it, fee rows go into a separate HR_InOrder
' document; without it, they are written as order rows here.
Imports System.ServiceModel
Imports QuataVik.Core
Imports QuataVik.Core.Attachments
Imports QuataVik.Core.Exchange
Imports QuataVik.Accountant.BusinessObjects.Exchange

''' <summary>
''' AccountantPersistableObject provides BOS, TS, StoredInDb, HasExtension, Extension and the
''' directory-log helpers used below; none of them is declared in this class.
''' </summary>
Public Class Employee

  Inherits AccountantPersistableObject
  ''' <summary>
  ''' Created empty in the constructor and filled by InnerLoad from WORDERS. It is never reassigned,
  ''' so EmplFeesHolds hands out this same list and callers add or remove rows on it directly.
  ''' </summary>
  Private mEmplFeesHolds As List(Of EmplFeeHold)
  ''' <summary>
  ''' Partner code as loaded from the database, or empty for a new employee. Store compares it,
  ''' trimmed, with PartnerCode to choose the directory-log message.
  ''' </summary>
  Private mPartnerCodeOld As String
  ''' <summary>
  ''' Guid that identifies the row. It starts as a fresh Guid for each instance and is replaced by
  ''' fEMPLISN on load. It is sent to asp_addEmployee for new rows and is the key for DocISN,
  ''' GetActualTS and the exported attachments.
  ''' </summary>
  Private Property mInnerISN As Guid

  ''' <summary>
  ''' Returns the live list, not a copy, so Clone, CreateHRInOrderDocForEmployee and PrepareToExport
  ''' all work with the same EmplFeeHold instances.
  ''' </summary>
  Public ReadOnly Property EmplFeesHolds As List(Of EmplFeeHold)
    Get
      Return mEmplFeesHolds
    End Get
  End Property


#Region " Constructors "
  ''' <summary>
  ''' Every string property starts as an empty string, so a fresh object reaches the Store
  ''' parameters and the Trim calls in Store without Nothing values. PartnerID starts at -1, the
  ''' same value ValidateEmployeeFieldsInfo uses when no partner code is given.
  ''' </summary>
  Public Sub New(ByVal BOS As BusinessObjectsServer)
    MyBase.New(BOS)
    Me.EmployeeCode = ""
    Me.Caption = ""
    Me.DepartmentCode = ""
    Me.Department = ""
    Me.PositionCode = ""
    Me.Position = ""
    Me.WgContractCode = ""
    Me.WgContractCaption = ""
    Me.Nationality = ""
    Me.Sex = ""
    Me.Phone = ""
    Me.MobilePhone = ""
    Me.Email = ""
    Me.IDDocType = ""
    Me.Passport = ""
    Me.GivenBy = ""
    Me.OtherDocNum = ""
    Me.DepositAcc = ""
    Me.ProfessionCode = ""
    Me.Profession = ""
    Me.EmployeeSocial = False
    Me.EmployerSocial = False
    Me.SalaryAcc = ""
    Me.PartnerID = -1
    Me.PartnerCode = ""
    Me.TradeUnionPerc = 0
    Me.Participation = "0"
    Me.EmployerPerc = 0
    Me.EmployerSumm = 0
    Me.SocCardNum = ""
    Me.InOrderNum = ""
    Me.OffOrderNum = ""
    Me.Region1 = ""
    Me.Commune1 = ""
    Me.City1 = ""
    Me.Street1 = ""
    Me.House1 = ""
    Me.Apartment1 = ""
    Me.Country2 = ""
    Me.Region2 = ""
    Me.Commune2 = ""
    Me.Locality = ""
    Me.City2 = ""
    Me.Street2 = ""
    Me.House2 = ""
    Me.Apartment2 = ""
    Me.AddressLine1 = ""
    Me.AddressLine2 = ""
    Me.AddressLine3 = ""
    Me.PostalNumber = ""
    Me.EmployeeLanguages = ""
    Me.Education = ""
    Me.Institute = ""
    Me.EduCertificateNumber = ""
    Me.MilitaryService = ""
    Me.FamilyMember1 = ""
    Me.FamilyMemberFullName1 = ""
    Me.FamilyMember2 = ""
    Me.FamilyMemberFullName2 = ""
    Me.FamilyMember3 = ""
    Me.FamilyMemberFullName3 = ""
    Me.FamilyMember4 = ""
    Me.FamilyMemberFullName4 = ""
    Me.MaritalStatus = ""
    Me.DefaultAccrual = ""

    mPartnerCodeOld = ""
    mInnerISN = Guid.NewGuid()
    ' WgContractCode and Participation are set again after the blanket defaults, so a new employee
    ' starts with these non-empty codes rather than empty strings.
    Me.WgContractCode = "1"
    Me.Participation = "0"
    mEmplFeesHolds = New List(Of EmplFeeHold)
    ' The extension definition is looked up by the document name "Employee"; HasExtension and
    ' Extension later depend on it.
    ExtensionDefinition = BOS.MetaDataInfo.GetDocumentExtensionDefinition("Employee")
  End Sub
  ''' <summary>
  ''' Loads by integer EmployeeID. InnerLoad throws EmployeeIDNotExist when no row matches, so an
  ''' object returned from this constructor has StoredInDb set.
  ''' </summary>
  Public Sub New(ByVal BOS As BusinessObjectsServer, ByVal EmployeeID As Integer)
    Me.New(BOS)
    InnerLoad(False, "", EmployeeID)
  End Sub
  ''' <summary>
  ''' Loads by employee code, sent as NVarChar(12). A missing row raises EmployeeNotExist with the
  ''' code in the message.
  ''' </summary>
  Public Sub New(ByVal BOS As BusinessObjectsServer, ByVal EmplCode As String)
    Me.New(BOS)
    InnerLoad(True, EmplCode)
  End Sub
#End Region

#Region " Properties "

  Public Property EmployeeID As Integer
  Public Property EmployeeCode As String
  Public Property Caption As String
  Public Property DepartmentCode As String
  Public Property Department As String
  Public Property PositionCode As String
  Public Property Position As String
  Public Property DatePositionStart As Date?
  Public Property WgContractCode As String
  Public Property WgContractCaption As String
  Public Property DateOn As Date?
  Public Property DateOff As Date?
  Public Property Birthday As Date?
  Public Property Nationality As String
  Public Property Sex As String
  Public Property Phone As String
  Public Property MobilePhone As String
  Public Property Email As String
  Public Property IDDocType As String
  Public Property Passport As String
  Public Property GiveDate As Date?
  Public Property GivenBy As String
  Public Property OtherDocNum As String
  Public Property DepositAcc As String
  Public Property ProfessionCode As String
  Public Property Profession As String
  Public Property Resident As Boolean
  Public Property IncomeTax As Boolean
  Public Property EmployeeSocial As Boolean
  Public Property EmployerSocial As Boolean
  Public Property SalaryAcc As String
  Private Property PartnerID As Integer
  Public Property PartnerCode As String
  Public Property TradeUnionPerc As Decimal
  Public Property Participation As String
  Public Property EmployerPerc() As Decimal
  Public Property EmployerSumm() As Decimal
  Public Property SocCardNum As String
  Public Property InOrderNum As String
  Public Property OffOrderNum As String
  Public Property RegPlace As Boolean

  Public Property Region1 As String
  Public Property Commune1 As String
  Public Property City1 As String
  Public Property Street1 As String
  Public Property House1 As String
  Public Property Apartment1 As String
  Public Property RegSameStay As Boolean
  Public Property StayPlace As Boolean
  Public Property Country2 As String
  Public Property Region2 As String
  Public Property Commune2 As String
  Public Property Locality As String
  Public Property City2 As String
  Public Property Street2 As String
  Public Property House2 As String
  Public Property Apartment2 As String

  Public Property AddressLine1 As String
  Public Property AddressLine2 As String
  Public Property AddressLine3 As String
  Public Property PostalNumber As String

  Public Property EmployeeLanguages As String
  Public Property Education As String
  Public Property Institute As String
  Public Property EduBeginDate As Date?
  Public Property EduEndDate As Date?
  Public Property EduCertificateNumber As String
  Public Property MilitaryService As String
  Public Property MilitaryServiceBeginDate As Date?
  Public Property MilitaryServiceEndDate As Date?
  Public Property FamilyMember1 As String
  Public Property FamilyMemberFullName1 As String
  Public Property FamilyMember2 As String
  Public Property FamilyMemberFullName2 As String
  Public Property FamilyMember3 As String
  Public Property FamilyMemberFullName3 As String
  Public Property FamilyMember4 As String
  Public Property FamilyMemberFullName4 As String
  Public Property MaritalStatus As String

  Public Property DefaultAccrual As String

  Public Property Img As Byte()

#End Region


#Region " Private and protected functions "
  ''' <summary>
  ''' Reads one employee row with the position, profession and department captions, the partner code
  ''' and the default WORDERS fee code, then loads the image and all WORDERS rows into
  ''' mEmplFeesHolds. Mode_LoadByCode picks the filter: True uses fEMPLCODE with EmployeeTabelNum,
  ''' False uses fEMPLID with intEmployeeID. The second query filters on the EmployeeID set by the
  ''' first, so the two must run in this order.
  ''' </summary>
  Private Sub InnerLoad(ByVal Mode_LoadByCode As Boolean, ByVal EmployeeTabelNum As String, Optional ByVal intEmployeeID As Integer = -1)
    Using cmd As New SqlClient.SqlCommand
      With cmd
        .Connection = BOS.Connection
        ' The joined captions are wrapped in isnull, so a missing lookup row yields an empty
        ' string and GetString below does not fail. O.fFEEHOLD has no isnull and is tested with
        ' IsDBNull instead. The WORDERS join only matches rows with fDEFAULT = 1.
        .CommandText = " SELECT E.* , isnull(P.fCAPTION , '') AS PfCAPTION , isnull(PR.fCAPTION, '') AS PRfCAPTION , isnull(DR.fCAPTION, '') AS DRfCAPTION , isnull(PART.fPARTCODE, '') AS PARTNERfCODE, O.fFEEHOLD " _
                     & " FROM EMPLOYEES AS E " _
                     & "   LEFT OUTER JOIN POSITIONS AS P " _
                     & "                ON (P.fCODE = E.fPOSITION) " _
                     & "   LEFT OUTER JOIN PROFESSIONS AS PR " _
                     & "                ON (PR.fCODE = E.fPROFESSION) " _
                     & "   LEFT OUTER JOIN DEPARTMENTS AS DR " _
                     & "                ON (DR.fCODE = E.fDEPARTMENT) " _
                     & "   LEFT OUTER JOIN PARTNERS AS PART " _
                     & "                ON (E.fPARTID = PART.fPARTID) " _
                     & "   LEFT OUTER JOIN WORDERS AS O " _
                     & "                ON (E.fEMPLID = O.fEMPLID AND O.fDEFAULT = 1) " _
                     & " WHERE "

        ' The filter is appended to the open WHERE, and exactly one of the two parameters is added
        ' to the command.
        If Mode_LoadByCode Then
          .CommandText &= " E.fEMPLCODE = @EmplCode "
          .Parameters.Add("@EmplCode", SqlDbType.NVarChar, 12).Value = EmployeeTabelNum
        Else
          .CommandText &= "E.fEMPLID = @EmplID "
          .Parameters.Add("@EmplID", SqlDbType.Int).Value = intEmployeeID
        End If

        Using reader As SqlClient.SqlDataReader = .ExecuteReader
          With reader
            ' Only the first result row is read. If the default-row join matches several WORDERS
            ' rows, the extra rows are ignored.
            If .Read Then
              ' Columns read with GetString, GetInt32 and GetBoolean are expected to be non-NULL.
              ' Nullable date columns are checked with IsDBNull and mapped to Nothing.
              EmployeeID = .GetInt32(.GetOrdinal("fEMPLID"))
              EmployeeCode = .GetString(.GetOrdinal("fEMPLCODE"))
              Caption = .GetString(.GetOrdinal("fCAPTION"))
              DepartmentCode = .GetString(.GetOrdinal("fDEPARTMENT"))
              Department = .GetString(.GetOrdinal("DRfCAPTION"))
              PositionCode = .GetString(.GetOrdinal("fPOSITION"))
              Position = .GetString(.GetOrdinal("PfCAPTION"))
              If .IsDBNull(.GetOrdinal("fPOSITIONSTART")) Then
                DatePositionStart = Nothing
              Else
                DatePositionStart = .GetDateTime(.GetOrdinal("fPOSITIONSTART"))
              End If
              WgContractCode = .GetString(.GetOrdinal("fWGCONTRACT"))
              If .IsDBNull(.GetOrdinal("fDATEON")) Then
                DateOn = Nothing
              Else
                DateOn = .GetDateTime(.GetOrdinal("fDATEON"))
              End If
              If .IsDBNull(.GetOrdinal("fDATEOFF")) Then
                DateOff = Nothing
              Else
                DateOff = .GetDateTime(.GetOrdinal("fDATEOFF"))
              End If
              If .IsDBNull(.GetOrdinal("fBIRTHDAY")) Then
                Birthday = Nothing
              Else
                Birthday = .GetDateTime(.GetOrdinal("fBIRTHDAY"))
              End If
              Sex = .GetString(.GetOrdinal("fSEX"))
              Phone = .GetString(.GetOrdinal("fPHONE"))
              MobilePhone = .GetString(.GetOrdinal("fMOBILEPHONE"))
              Email = .GetString(.GetOrdinal("fEMAIL"))
              IDDocType = .GetString(.GetOrdinal("fIDDOCTYPE"))
              Passport = .GetString(.GetOrdinal("fPASSPORT"))
              If .IsDBNull(.GetOrdinal("fGIVEDATE")) Then
                GiveDate = Nothing
              Else
                GiveDate = .GetDateTime(.GetOrdinal("fGIVEDATE"))
              End If
              GivenBy = .GetString(.GetOrdinal("fGIVEBY"))
              Nationality = .GetString(.GetOrdinal("fNATIONALITY"))
              DepositAcc = .GetString(.GetOrdinal("fDEPOSITACC"))
              ProfessionCode = .GetString(.GetOrdinal("fPROFESSION"))
              Profession = .GetString(.GetOrdinal("PRfCAPTION"))
              Resident = .GetBoolean(.GetOrdinal("fRESIDENT"))
              IncomeTax = .GetBoolean(.GetOrdinal("fINCOMETAX"))
              EmployeeSocial = .GetBoolean(.GetOrdinal("fEMPLOYEESOCIAL"))
              EmployerSocial = .GetBoolean(.GetOrdinal("fEMPLOYERSOCIAL"))
              SalaryAcc = .GetString(.GetOrdinal("fSALARYACC"))
              PartnerID = .GetInt32(.GetOrdinal("fPARTID"))
              PartnerCode = .GetString(.GetOrdinal("PARTNERfCODE"))
              ' Snapshot taken right after loading, so a later change to PartnerCode shows up as a
              ' difference in Store.
              mPartnerCodeOld = PartnerCode

              SocCardNum = .GetString(.GetOrdinal("fSOCCARDNUM"))
              InOrderNum = .GetString(.GetOrdinal("fINORDERNUM"))
              OffOrderNum = .GetString(.GetOrdinal("fOFFORDERNUM"))
              OtherDocNum = .GetString(.GetOrdinal("fOTHERDOCNUM"))
              RegPlace = .GetBoolean(.GetOrdinal("fREGPLACE"))

              Region1 = .GetString(.GetOrdinal("fREGION1"))
              Commune1 = .GetString(.GetOrdinal("fCOMMUNE1"))
              City1 = .GetString(.GetOrdinal("fCITY1"))
              Street1 = .GetString(.GetOrdinal("fSTREET1"))

              RegSameStay = .GetBoolean(.GetOrdinal("fREGSAMESTAY"))
              StayPlace = .GetBoolean(.GetOrdinal("fSTAYPLACE"))


              Country2 = .GetString(.GetOrdinal("fCOUNTRY2"))
              Region2 = .GetString(.GetOrdinal("fREGION2"))
              Commune2 = .GetString(.GetOrdinal("fCOMMUNE2"))
              City2 = .GetString(.GetOrdinal("fCITY2"))
              Street2 = .GetString(.GetOrdinal("fSTREET2"))

              AddressLine1 = .GetString(.GetOrdinal("fADDRESSLINE1"))
              PostalNumber = .GetString(.GetOrdinal("fPOSTALNUMBER"))

              EmployeeLanguages = .GetString(.GetOrdinal("fEMPLOYEELANGUAGES"))
              Education = .GetString(.GetOrdinal("fEDUCATION"))
              Institute = .GetString(.GetOrdinal("fINSTITUTE"))
              If .IsDBNull(.GetOrdinal("fEDUBEGINDATE")) Then
                EduBeginDate = Nothing
              Else
                EduBeginDate = .GetDateTime(.GetOrdinal("fEDUBEGINDATE"))
              End If
              If .IsDBNull(.GetOrdinal("fEDUENDDATE")) Then
                EduEndDate = Nothing
              Else
                EduEndDate = .GetDateTime(.GetOrdinal("fEDUENDDATE"))
              End If
              EduCertificateNumber = .GetString(.GetOrdinal("fEDUCERTIFICATENUMBER"))
              MilitaryService = .GetString(.GetOrdinal("fMILITARYSERVICE"))
              If .IsDBNull(.GetOrdinal("fMILITARYSERVICEBEGINDATE")) Then
                MilitaryServiceBeginDate = Nothing
              Else
                MilitaryServiceBeginDate = .GetDateTime(.GetOrdinal("fMILITARYSERVICEBEGINDATE"))
              End If
              If .IsDBNull(.GetOrdinal("fMILITARYSERVICEENDDATE")) Then
                MilitaryServiceEndDate = Nothing
              Else
                MilitaryServiceEndDate = .GetDateTime(.GetOrdinal("fMILITARYSERVICEENDDATE"))
              End If
              FamilyMember1 = .GetString(.GetOrdinal("fFAMILYMEMBER1"))
              FamilyMemberFullName1 = .GetString(.GetOrdinal("fFAMILYMEMBERFULLNAME1"))
              FamilyMember2 = .GetString(.GetOrdinal("fFAMILYMEMBER2"))
              FamilyMemberFullName2 = .GetString(.GetOrdinal("fFAMILYMEMBERFULLNAME2"))
              FamilyMember3 = .GetString(.GetOrdinal("fFAMILYMEMBER3"))
              FamilyMemberFullName3 = .GetString(.GetOrdinal("fFAMILYMEMBERFULLNAME3"))
              FamilyMember4 = .GetString(.GetOrdinal("fFAMILYMEMBER4"))
              FamilyMemberFullName4 = .GetString(.GetOrdinal("fFAMILYMEMBERFULLNAME4"))
              MaritalStatus = .GetString(.GetOrdinal("fMARITALSTATUS"))

              ' DefaultAccrual keeps its empty default when the employee has no default WORDERS
              ' row.
              If Not .IsDBNull(.GetOrdinal("fFEEHOLD")) Then
                DefaultAccrual = .GetString(.GetOrdinal("fFEEHOLD"))
              End If

              ' fBODY holds the extension XML. It is read only when this document type has an
              ' extension definition and the column is not NULL.
              If HasExtension AndAlso Not .IsDBNull(.GetOrdinal("fBODY")) Then
                Extension.LoadFromXML(.GetString(.GetOrdinal("fBODY")))
              End If
              mInnerISN = .GetGuid(.GetOrdinal("fEMPLISN"))
              ' Copies 8 bytes of fTS into TS, which must already be an array of at least 8 bytes.
              ' Store, Delete and EditOnlyEmplCode send TS back to their procedures.
              .GetBytes(.GetOrdinal("fTS"), 0, TS, 0, 8)
            Else
              ' The message depends on how the lookup was made: by code it shows the code, by ID
              ' it shows the ID as text.
              If Mode_LoadByCode Then
                Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.EmployeeNotExist, EmployeeTabelNum))
              Else
                Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.EmployeeIDNotExist, CStr(intEmployeeID)))
              End If
            End If
          End With
        End Using
      End With 'With cmd
      ' The image is loaded separately after the reader has closed. StoredInDb is reached only
      ' when the row was found, because the not-found branch throws first.
      Img = BOS.CS.LoadEmployeeImage(EmployeeID)
      StoredInDb = True
    End Using

    Using cmd As New SqlClient.SqlCommand
      With cmd
        .Connection = BOS.Connection

        ' Loads every WORDERS row of the employee with its fee caption. The inner join drops rows
        ' whose fFEEHOLD has no WFEESHOLDS entry. Rows come sorted by date and then by code, which
        ' becomes their order in EmplFeesHolds.
        .CommandText = "SELECT W.fFEEHOLD, F.fCAPTION, W.fDATE, W.fSUMMA, W.fDEFAULT " _
                       & " FROM WFEESHOLDS AS F " _
                       & "    INNER JOIN WORDERS AS W ON F.fCODE = W.fFEEHOLD " _
                       & " WHERE W.fEMPLID = @EmplID " _
                       & " ORDER BY W.fDATE, W.fFEEHOLD"

        .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmployeeID
        Using reader As SqlClient.SqlDataReader = .ExecuteReader
          With reader
            ' Ordinals are resolved once before the loop instead of on every row.
            Dim iDate = .GetOrdinal("fDATE")
            Dim iCode = .GetOrdinal("fFEEHOLD")
            Dim iCaption = .GetOrdinal("fCAPTION")
            Dim iSumma = .GetOrdinal("fSUMMA")
            Dim iDefault = .GetOrdinal("fDEFAULT")
            Dim FeeHold As EmplFeeHold
            While .Read
              FeeHold = New EmplFeeHold(Me)
              FeeHold.OrderDate = .GetDateTime(iDate)
              FeeHold.Code = .GetString(iCode)
              FeeHold.Caption = .GetString(iCaption)
              FeeHold.Summa = .GetDecimal(iSumma)
              FeeHold.IsDefault = .GetBoolean(iDefault)
              mEmplFeesHolds.Add(FeeHold)
            End While
          End With
        End Using
      End With
    End Using

  End Sub

  ''' <summary>
  ''' Throws ASException at the first failed rule, usually with the offending field's key as the
  ''' second argument. Every reference-list check skips empty or whitespace-only codes, so those
  ''' fields stay optional. Caption is always required, and DateOn only when WgUseHRSystem is on. As
  ''' a side effect it recomputes PartnerID from PartnerCode, so Store must call it before building
  ''' parameters.
  ''' </summary>
  Private Sub ValidateEmployeeFieldsInfo()

    ' The duplicate-code check runs for new rows only. asp_addEmployee reports the same conflict
    ' through @Status = 2, and both paths end in RowWithCodeAlreadyExists with the "TabCode" key.
    If Not StoredInDb Then
      If BOS.CS.EmployeeExists(EmployeeCode) Then
        Throw New ASException(String.Format(QuataVik.Core.Resources.RowWithCodeAlreadyExists, EmployeeCode, QuataVik.Core.Resources.Employee), "TabCode")
      End If
    End If

    If String.IsNullOrWhiteSpace(Caption) Then
      Throw New ASException(String.Format(QuataVik.Core.Resources.FieldIsEmpty, QuataVik.Core.Resources.FIO), "Caption")
    End If


    If BOS.Params.WgUseHRSystem Then
      If Not DateOn.HasValue Then
        Throw New ASException(String.Format(QuataVik.Core.Resources.FieldIsEmpty, Accountant.BusinessObjects.Resources.Resources.EmplDateOn))
      End If
    End If

    ' Department, position and profession codes are looked up in their code/caption caches. A
    ' non-empty code that the cache cannot resolve is rejected; an empty one passes.
    If Not String.IsNullOrWhiteSpace(DepartmentCode) AndAlso BOS.Cache.CodeCaptionCache("DEPARTMENTS").GetRowByCode(DepartmentCode, True) Is Nothing Then
      Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.ValueDoesNotExistInTheListWithName, Accountant.BusinessObjects.Resources.Resources.Department, DepartmentCode, Accountant.BusinessObjects.Resources.Resources.Departments), "Department")
    End If
    If Not String.IsNullOrWhiteSpace(PositionCode) AndAlso BOS.Cache.CodeCaptionCache("POSITIONS").GetRowByCode(PositionCode, True) Is Nothing Then
      Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.ValueDoesNotExistInTheListWithName, QuataVik.Core.Resources.Position, PositionCode, QuataVik.Core.Resources.Positions), "PositionCode")
    End If
    If Not String.IsNullOrWhiteSpace(ProfessionCode) AndAlso BOS.Cache.CodeCaptionCache("PROFESSIONS").GetRowByCode(ProfessionCode, True) Is Nothing Then
      Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.ValueDoesNotExistInTheListWithName, Accountant.BusinessObjects.Resources.Resources.Profession, ProfessionCode, Accountant.BusinessObjects.Resources.Resources.Professions), "ProfessionCode")
    End If

    ' Sex, family-member, contract and ID-document codes are compared with = against the Code of
    ' each row from the respective provider. A count of zero means the value is not in the list.
    If Not String.IsNullOrWhiteSpace(Sex) Then
      Dim sexdp = New Core.DirectoriesInner.SexDataProvider(BOS)
      If (From row As Core.DirectoriesInner.CodeCaptionPairsRow In sexdp.Execute Where row.Code = Sex).Select(Function(row) row.Caption).Count = 0 Then
        Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.ValueDoesNotExistInTheListWithName, QuataVik.Core.Resources.Sex, Sex, QuataVik.Core.Resources.Sex), "Sex")
      End If
    End If

    If Not String.IsNullOrWhiteSpace(FamilyMember1) Then
      ' Each family-member slot executes the provider again. All four slots report under the same
      ' "FamilyMembers" key, so the message value shows which slot failed.
      If (From row As Core.DirectoriesInner.CodeCaptionPairsRow In BOS.Data.GetFamilyMembersTypesDataProviderInnerDir.Execute Where row.Code = FamilyMember1).Select(Function(row) row.Caption).Count = 0 Then
        Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.ValueDoesNotExistInTheListWithName, Accountant.BusinessObjects.Resources.Resources.FamilyMember, FamilyMember1, Accountant.BusinessObjects.Resources.Resources.FamilyMembers), "FamilyMembers")
      End If
    End If

    If Not String.IsNullOrWhiteSpace(FamilyMember2) Then
      If (From row As Core.DirectoriesInner.CodeCaptionPairsRow In BOS.Data.GetFamilyMembersTypesDataProviderInnerDir.Execute Where row.Code = FamilyMember2).Select(Function(row) row.Caption).Count = 0 Then
        Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.ValueDoesNotExistInTheListWithName, Accountant.BusinessObjects.Resources.Resources.FamilyMember, FamilyMember2, Accountant.BusinessObjects.Resources.Resources.FamilyMembers), "FamilyMembers")
      End If
    End If

    If Not String.IsNullOrWhiteSpace(FamilyMember3) Then
      If (From row As Core.DirectoriesInner.CodeCaptionPairsRow In BOS.Data.GetFamilyMembersTypesDataProviderInnerDir.Execute Where row.Code = FamilyMember3).Select(Function(row) row.Caption).Count = 0 Then
        Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.ValueDoesNotExistInTheListWithName, Accountant.BusinessObjects.Resources.Resources.FamilyMember, FamilyMember3, Accountant.BusinessObjects.Resources.Resources.FamilyMembers), "FamilyMembers")
      End If
    End If

    If Not String.IsNullOrWhiteSpace(FamilyMember4) Then
      If (From row As Core.DirectoriesInner.CodeCaptionPairsRow In BOS.Data.GetFamilyMembersTypesDataProviderInnerDir.Execute Where row.Code = FamilyMember4).Select(Function(row) row.Caption).Count = 0 Then
        Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.ValueDoesNotExistInTheListWithName, Accountant.BusinessObjects.Resources.Resources.FamilyMember, FamilyMember4, Accountant.BusinessObjects.Resources.Resources.FamilyMembers), "FamilyMembers")
      End If
    End If

    If Not String.IsNullOrWhiteSpace(WgContractCode) Then
      If (From row As Core.DirectoriesInner.CodeCaptionPairsRow In BOS.Data.GetWGContractsDataProviderInnerDir(False).Execute Where row.Code = WgContractCode).Select(Function(row) row.Caption).Count = 0 Then
        Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.ValueDoesNotExistInTheListWithName, Accountant.BusinessObjects.Resources.Resources.WagesContractType, WgContractCode, Accountant.BusinessObjects.Resources.Resources.WagesContractType), "WgContractCode")
      End If
    End If

    ' The salary account checks run in order: the account must exist, it must be a leaf, and if
    ' Acc.Ident is set a partner code is required. For example, an existing leaf account with
    ' Ident and an empty PartnerCode fails with FieldIsEmpty on "PartnerCode". A missing account
    ' never reaches the later checks.
    If Not String.IsNullOrWhiteSpace(SalaryAcc) Then
      Dim Acc As QuataVik.Accountant.BusinessObjects.Directories.AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(SalaryAcc, True)
      If Acc Is Nothing Then
        Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.EmployeeSalaryAccNotExist, EmployeeCode.Trim, SalaryAcc.Trim), "SalaryAcc")
      ElseIf Not Acc.Leaf Then
        Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.IncorrectAccInEmployee, EmployeeCode.Trim, SalaryAcc.Trim), "SalaryAcc")
      ElseIf Acc.Ident AndAlso String.IsNullOrWhiteSpace(PartnerCode) Then
        Throw New ASException(String.Format(QuataVik.Core.Resources.FieldIsEmpty, QuataVik.Core.Resources.Partner), "PartnerCode")
      End If
    End If

    ' PartnerID is reset before the lookup, so clearing PartnerCode sends -1 to the procedures. A
    ' non-empty code must resolve in the partner cache; for example, a code whose cache row has
    ' PartID 15 stores 15.
    PartnerID = -1
    If Not String.IsNullOrWhiteSpace(PartnerCode) Then
      Dim Partner As Directories.PartnersCacheRow = BOS.Cache.Partners().GetPartnerByCode(PartnerCode, True)
      If Partner Is Nothing Then
        Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.PartnerCodeIsNotExist, PartnerCode.Trim), "PartnerCode")
      End If
      PartnerID = Partner.PartID
    End If

    ' The location list is fetched only when at least one of these fields is filled. It is then
    ' turned into a dictionary keyed by code for the membership tests below.
    If Not String.IsNullOrWhiteSpace(Region1) OrElse Not String.IsNullOrWhiteSpace(Region2) OrElse
       Not String.IsNullOrWhiteSpace(Commune1) OrElse Not String.IsNullOrWhiteSpace(Commune2) OrElse
       Not String.IsNullOrWhiteSpace(Locality) Then

      Dim LocationsCONTAINER As New Dictionary(Of String, String)
      Dim lst As List(Of Directories.LocationRow) = BOS.Data.GetLocalityDataProvider("").Execute
      For Each Entry In lst
        LocationsCONTAINER.Add(Entry.Code, Entry.Caption)
      Next
      ' Region and commune codes are all tested against the same code set. A Region1 value that is
      ' not a key gives EmployeeRegionIncorrect, naming the employee code and the rejected value.
      If Not String.IsNullOrWhiteSpace(Region1) Then
        If Not LocationsCONTAINER.ContainsKey(Region1) Then
          Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.EmployeeRegionIncorrect, EmployeeCode, Region1), "Region1")
        End If
      End If
      If Not String.IsNullOrWhiteSpace(Region2) Then
        If Not LocationsCONTAINER.ContainsKey(Region2) Then
          Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.EmployeeRegionIncorrect, EmployeeCode, Region2), "Region2")
        End If
      End If
      If Not String.IsNullOrWhiteSpace(Commune1) Then
        If Not LocationsCONTAINER.ContainsKey(Commune1) Then
          Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.EmployeeCommuneIncorrect, EmployeeCode, Commune1), "Commune1")
        End If
      End If
      If Not String.IsNullOrWhiteSpace(Commune2) Then
        If Not LocationsCONTAINER.ContainsKey(Commune2) Then
          Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.EmployeeCommuneIncorrect, EmployeeCode, Commune2), "Commune2")
        End If
      End If
    End If
    ' Country2 is checked against the COUNTRIES cache in the same way as the department and
    ' position codes.
    If Not String.IsNullOrWhiteSpace(Country2) AndAlso BOS.Cache.CodeCaptionCache("COUNTRIES").GetRowByCode(Country2, True) Is Nothing Then
      Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.ValueDoesNotExistInTheListWithName, QuataVik.Core.Resources.Country, Country2, QuataVik.Core.Resources.Countries), "Country2")
    End If

    ' The ID document type, when filled, must appear among the codes returned by the ID document
    ' types provider.
    If Not String.IsNullOrWhiteSpace(IDDocType) Then
      If (From row As Core.DirectoriesInner.CodeCaptionPairsRow In BOS.Data.GetIDDocTypesDataProviderInnerDir.Execute Where row.Code = IDDocType).Select(Function(row) row.Caption).Count = 0 Then
        Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.ValueDoesNotExistInTheListWithName, Accountant.BusinessObjects.Resources.Resources.IDDocType, IDDocType, Accountant.BusinessObjects.Resources.Resources.IDDocTypes), "IDDocType")
      End If
    End If
  End Sub

#End Region


#Region " Overrided functions "

  ''' <summary>
  ''' The order matters. Illegal characters are removed and EmployeeCode is trimmed before
  ''' validation, so the duplicate check and the stored code both use the trimmed value. Field,
  ''' fee-row and extension validation all finish before the first database write.
  ''' </summary>
  Public Overrides Sub Store(ByVal sr As StoreRequest)
    RemoveIllegalChars()
    EmployeeCode = EmployeeCode.Trim
    ValidateEmployeeFieldsInfo()
    ' The fee rows are checked through DocumentGridRow.ValidateList. EmplFeeHold derives from that
    ' type and registers its Code, Caption and Summa validators there; failures are reported under
    ' "FeesHolds".
    DocumentGridRow.ValidateList(mEmplFeesHolds, "FeesHolds")

    ' The date and duplicate-code rules for fee rows apply only while the employee is not yet
    ' stored.
    If Not StoredInDb Then

      ValidateOrderDateAndRepeatedRows()
    End If

    If HasExtension Then
      Extension.ValidateAndCalculate(Me, BOS, sr)
    End If

    ' Captured before the write, because StoredInDb becomes True further down. The HR in-order
    ' document must be created only for employees that were new when this call started.
    Dim IsNewEmployee As Boolean = Not StoredInDb

    Dim TheBody As String = Nothing
    Dim newTS As Byte() = Nothing
    Using cmd As New SqlClient.SqlCommand
      With cmd
        .Connection = BOS.Connection
        .CommandType = CommandType.StoredProcedure
        .Parameters.Add("@CAPTION", SqlDbType.NVarChar, 50).Value = Caption
        ' Nullable dates are sent as DBNull when they have no value, otherwise as the date itself.
        .Parameters.Add("@BIRTHDAY", SqlDbType.SmallDateTime).Value = IIf(Birthday.HasValue, Birthday, DBNull.Value)
        .Parameters.Add("@WGCONTRACT", SqlDbType.Char, 1).Value = WgContractCode
        .Parameters.Add("@DATEON", SqlDbType.SmallDateTime).Value = IIf(DateOn.HasValue, DateOn, DBNull.Value)
        .Parameters.Add("@INORDERNUM", SqlDbType.NVarChar, 16).Value = InOrderNum
        .Parameters.Add("@DATEOFF", SqlDbType.SmallDateTime).Value = IIf(DateOff.HasValue, DateOff, DBNull.Value)
        .Parameters.Add("@OFFORDERNUM", SqlDbType.NVarChar, 16).Value = OffOrderNum
        .Parameters.Add("@DEPARTMENT", SqlDbType.NChar, 3).Value = DepartmentCode
        .Parameters.Add("@POSITION", SqlDbType.NChar, 3).Value = PositionCode
        .Parameters.Add("@POSITIONSTART", SqlDbType.SmallDateTime).Value = IIf(DatePositionStart.HasValue, DatePositionStart, DBNull.Value)
        .Parameters.Add("@PROFESSION", SqlDbType.NChar, 4).Value = ProfessionCode
        .Parameters.Add("@SEX", SqlDbType.Char, 1).Value = Sex
        .Parameters.Add("@SOCCARDNUM", SqlDbType.NVarChar, 11).Value = SocCardNum
        .Parameters.Add("@PHONE", SqlDbType.NVarChar, 50).Value = Phone
        .Parameters.Add("@MOBILEPHONE", SqlDbType.NVarChar, 50).Value = MobilePhone
        .Parameters.Add("@EMAIL", SqlDbType.NVarChar, 129).Value = Email
        .Parameters.Add("@IDDOCTYPE", SqlDbType.Char, 1).Value = IDDocType
        .Parameters.Add("@PASSPORT", SqlDbType.NVarChar, 25).Value = Passport
        .Parameters.Add("@GIVEDATE", SqlDbType.SmallDateTime).Value = IIf(GiveDate.HasValue, GiveDate, DBNull.Value)
        .Parameters.Add("@GIVEBY", SqlDbType.NChar, 3).Value = GivenBy
        .Parameters.Add("@NATIONALITY", SqlDbType.NVarChar, 50).Value = Nationality


        .Parameters.Add("@OTHERDOCNUM", SqlDbType.NVarChar, 25).Value = OtherDocNum
        .Parameters.Add("@DEPOSITACC", SqlDbType.NVarChar, 22).Value = DepositAcc
        .Parameters.Add("@RESIDENT", SqlDbType.Bit).Value = Resident
        .Parameters.Add("@INCOMETAX", SqlDbType.Bit).Value = IncomeTax
        ' These two parameters always receive fixed values; no property feeds them.
        .Parameters.Add("@REDUCEPENSION", SqlDbType.Bit).Value = False
        .Parameters.Add("@STAMPFEE", SqlDbType.Char, 1).Value = "0"

        .Parameters.Add("@EMPLOYEESOCIAL", SqlDbType.Bit).Value = EmployeeSocial
        .Parameters.Add("@EMPLOYERSOCIAL", SqlDbType.Bit).Value = EmployerSocial
        .Parameters.Add("@SALARYACC", SqlDbType.NVarChar, 12).Value = SalaryAcc
        ' PartnerID is the value resolved by ValidateEmployeeFieldsInfo from PartnerCode. Its
        ' setter is private, so callers cannot set it directly.
        .Parameters.Add("@PARTID", SqlDbType.Int).Value = PartnerID
        .Parameters.Add("@TRADEUNIONPERC", SqlDbType.SmallMoney).Value = TradeUnionPerc
        .Parameters.Add("@PARTICIPATION", SqlDbType.Char, 1).Value = Participation

        .Parameters.Add("@EMPLOYERPERC", SqlDbType.SmallMoney).Value = EmployerPerc
        .Parameters.Add("@EMPLOYERSUMM", SqlDbType.Money).Value = EmployerSumm

        .Parameters.Add("@REGPLACE", SqlDbType.Bit).Value = RegPlace

        .Parameters.Add("@REGION1", SqlDbType.NVarChar, 7).Value = Region1
        .Parameters.Add("@COMMUNE1", SqlDbType.NVarChar, 7).Value = Commune1
        .Parameters.Add("@CITY1", SqlDbType.NVarChar, 50).Value = City1
        .Parameters.Add("@STREET1", SqlDbType.NVarChar, 50).Value = Street1
        .Parameters.Add("@HOUSE1", SqlDbType.NVarChar, 6).Value = House1
        .Parameters.Add("@APT1", SqlDbType.NChar, 3).Value = Apartment1

        .Parameters.Add("@REGSAMESTAY", SqlDbType.Bit).Value = RegSameStay
        .Parameters.Add("@STAYPLACE", SqlDbType.Bit).Value = StayPlace

        .Parameters.Add("@COUNTRY2", SqlDbType.NChar, 3).Value = Country2
        .Parameters.Add("@REGION2", SqlDbType.NVarChar, 7).Value = Region2
        .Parameters.Add("@COMMUNE2", SqlDbType.NVarChar, 7).Value = Commune2
        .Parameters.Add("@CITY2", SqlDbType.NVarChar, 50).Value = City2
        .Parameters.Add("@LOCALITY", SqlDbType.NVarChar, 7).Value = Locality
        .Parameters.Add("@STREET2", SqlDbType.NVarChar, 50).Value = Street2
        .Parameters.Add("@HOUSE2", SqlDbType.NVarChar, 6).Value = House2
        .Parameters.Add("@APT2", SqlDbType.NChar, 3).Value = Apartment2

        .Parameters.Add("@ADDRESSLINE1", SqlDbType.NVarChar, 50).Value = AddressLine1
        .Parameters.Add("@ADDRESSLINE2", SqlDbType.NVarChar, 50).Value = AddressLine2
        .Parameters.Add("@ADDRESSLINE3", SqlDbType.NVarChar, 50).Value = AddressLine3
        .Parameters.Add("@POSTALNUMBER", SqlDbType.NVarChar, 15).Value = PostalNumber

        .Parameters.Add("@EMPLOYEELANGUAGES", SqlDbType.NVarChar, 200).Value = EmployeeLanguages
        .Parameters.Add("@EDUCATION", SqlDbType.NVarChar, 200).Value = Education
        .Parameters.Add("@INSTITUTE", SqlDbType.NVarChar, 200).Value = Institute
        .Parameters.Add("@EDUBEGINDATE", SqlDbType.SmallDateTime).Value = IIf(EduBeginDate.HasValue, EduBeginDate, DBNull.Value)
        .Parameters.Add("@EDUENDDATE", SqlDbType.SmallDateTime).Value = IIf(EduEndDate.HasValue, EduEndDate, DBNull.Value)
        .Parameters.Add("@EDUCERTIFICATENUMBER", SqlDbType.NVarChar, 200).Value = EduCertificateNumber
        .Parameters.Add("@MILITARYSERVICE", SqlDbType.NVarChar, 200).Value = MilitaryService
        .Parameters.Add("@MILITARYSERVICEBEGINDATE", SqlDbType.SmallDateTime).Value = IIf(MilitaryServiceBeginDate.HasValue, MilitaryServiceBeginDate, DBNull.Value)
        .Parameters.Add("@MILITARYSERVICEENDDATE", SqlDbType.SmallDateTime).Value = IIf(MilitaryServiceEndDate.HasValue, MilitaryServiceEndDate, DBNull.Value)
        .Parameters.Add("@FAMILYMEMBER1", SqlDbType.Char, 1).Value = FamilyMember1
        .Parameters.Add("@FAMILYMEMBERFULLNAME1", SqlDbType.NVarChar, 50).Value = FamilyMemberFullName1
        .Parameters.Add("@FAMILYMEMBER2", SqlDbType.Char, 1).Value = FamilyMember2
        .Parameters.Add("@FAMILYMEMBERFULLNAME2", SqlDbType.NVarChar, 50).Value = FamilyMemberFullName2
        .Parameters.Add("@FAMILYMEMBER3", SqlDbType.Char, 1).Value = FamilyMember3
        .Parameters.Add("@FAMILYMEMBERFULLNAME3", SqlDbType.NVarChar, 50).Value = FamilyMemberFullName3
        .Parameters.Add("@FAMILYMEMBER4", SqlDbType.Char, 1).Value = FamilyMember4
        .Parameters.Add("@FAMILYMEMBERFULLNAME4", SqlDbType.NVarChar, 50).Value = FamilyMemberFullName4

        .Parameters.Add("@MARITALSTATUS", SqlDbType.NVarChar, 200).Value = MaritalStatus
        If HasExtension Then
          TheBody = Extension.ToXML
        End If
        ' An empty or whitespace-only extension body, or no extension at all, is stored as NULL.
        ' InnerLoad then skips LoadFromXML for that row.
        With .Parameters.Add("@BODY", SqlDbType.NVarChar, 3000)
          If String.IsNullOrWhiteSpace(TheBody) Then
            .Value = DBNull.Value
          Else
            .Value = TheBody
          End If
        End With

        ' Edit path: TS goes in as @TSI, and the procedure returns @TSO and @RowCount. A row count
        ' of zero aborts with RowChangedWhenEdited before any fee, log or image writes.
        If StoredInDb Then
          .CommandText = "asp_editEmployee"
          .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmployeeID
          .Parameters.Add("@TSI", SqlDbType.VarBinary, 8).Value = TS
          .Parameters.Add("@TSO", SqlDbType.VarBinary, 8).Direction = ParameterDirection.Output
          .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
          .ExecuteNonQuery()
          If CInt(.Parameters("@RowCount").Value) = 0 Then
            Throw New ASException(QuataVik.Core.Resources.RowChangedWhenEdited) ' row wich you are try to edit already changed
          End If
          newTS = DirectCast(.Parameters("@TSO").Value, Byte())
        Else
          'Add new employee
          .CommandText = "asp_addEmployee"
          ' Add path: the code and mInnerISN are sent, and the procedure returns the new
          ' EmployeeID, TS and @Status, where 2 is treated as a duplicate code. The fee rows, the
          ' log and the image below all depend on the returned EmployeeID.
          .Parameters.Add("@EmplCode", SqlDbType.NVarChar, 12).Value = EmployeeCode
          .Parameters.Add("@EmplISN", SqlDbType.UniqueIdentifier).Value = mInnerISN
          .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Direction = ParameterDirection.Output
          .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
          .Parameters.Add("@EmplID", SqlDbType.Int).Direction = ParameterDirection.Output
          .ExecuteNonQuery()
          If CInt(.Parameters("@Status").Value) = 2 Then 'Already exists Employee
            Throw New ASException(String.Format(QuataVik.Core.Resources.RowWithCodeAlreadyExists, EmployeeCode, QuataVik.Core.Resources.Employee), "TabCode")
          Else
            EmployeeID = CInt(.Parameters("@EmplID").Value)
            newTS = DirectCast(.Parameters("@TS").Value, Byte())
          End If
        End If
      End With
    End Using
    ' Fee rows are written directly only without the HR system. For a new employee this runs while
    ' StoredInDb is still False, so StoreFeeHoldsFor_Non_HR takes its new-employee branch.
    If Not BOS.Params.WgUseHRSystem Then
      StoreFeeHoldsFor_Non_HR()
    End If

    ' The comparison is on trimmed values: an old " P1" and a new "P1" count as unchanged and log
    ' an empty message. Any other difference logs EmployeePartnerCodeWasChanged.
    If mPartnerCodeOld.Trim <> PartnerCode.Trim Then
      WriteToDirLog(sr, EmployeeID, Accountant.BusinessObjects.Resources.Resources.EmployeePartnerCodeWasChanged)
    Else
      WriteToDirLog(sr, EmployeeID, "")
    End If

    ' The image UPDATE runs after the add or edit and returns fTS through OUTPUT, and that value
    ' replaces the one from the procedure. TS itself is assigned only after the cache refresh.
    newTS = StoreEmployeeImage()

    BOS.Cache.Employees().UpdateTS()

    TS = newTS
    StoredInDb = True

    ' Runs once TS is current and StoredInDb is True. DateOn has a value here because validation
    ' requires it whenever WgUseHRSystem is on.
    If BOS.Params.WgUseHRSystem Then
      If IsNewEmployee Then CreateHRInOrderDocForEmployee(EmplFeesHolds)
    End If

  End Sub

  ''' <summary>
  ''' Writes department/position history and fee order rows through WGEngine when there is no HR
  ''' system. For a stored employee it updates the history rows and deletes the employee's WORDERS
  ''' rows through asp_deleteWOrderEmpl. For a new one it adds a department order and a position
  ''' order when those codes are filled. In both cases it then adds one order-sum entry for each
  ''' EmplFeeHold.
  ''' </summary>
  Private Sub StoreFeeHoldsFor_Non_HR()
    Dim WOrderEntryIsn As Guid = Guid.NewGuid
    Dim WGEngine As New Engines.WGEngine(BOS)

    ' Missing dates are filled on the object itself: DateOn falls back to a fixed constant date
    ' and DatePositionStart to DateOn. Both properties keep these values after Store returns.
    If Not DateOn.HasValue Then
      DateOn = New Date(2001, 1, 1)
    End If
    If Not DatePositionStart.HasValue Then DatePositionStart = DateOn
    If StoredInDb Then
      ' InOrderNum , DepartmentCode , PositionCode , DatePositionStart , DateOn 
      WGEngine.UpdateHRHIRows(EmployeeID, DateOn.Value, InOrderNum, DepartmentCode, DatePositionStart.Value, PositionCode)

      Using cmd As New SqlClient.SqlCommand
        With cmd
          .Connection = BOS.Connection
          .CommandType = CommandType.StoredProcedure
          .CommandText = "asp_deleteWOrderEmpl"

          With .Parameters
            .Add("@EmplID", SqlDbType.Int).Value = EmployeeID
            .Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
          End With
          .ExecuteNonQuery()
        End With
      End Using

    Else

      ' A new Guid is made before each possible order. The fee rows below reuse the Guid assigned
      ' last, which in this branch is the position one even when no position order was added.
      WOrderEntryIsn = Guid.NewGuid
      If Not String.IsNullOrWhiteSpace(DepartmentCode) Then

        WGEngine.HRAddDepChangeOrder(WOrderEntryIsn, EmployeeID, DateOn.Value, InOrderNum, DepartmentCode)
      End If

      WOrderEntryIsn = Guid.NewGuid
      If Not String.IsNullOrWhiteSpace(PositionCode) Then

        WGEngine.HRAddPositionChangeOrder(WOrderEntryIsn, EmployeeID, DatePositionStart.Value, InOrderNum, PositionCode)
      End If
    End If

    If (EmplFeesHolds.Count > 0) Then
      For Each item As EmplFeeHold In EmplFeesHolds
        ' Each fee row is written with the same fixed constant date, not its OrderDate, and with
        ' its own Code, Summa and IsDefault.
        WGEngine.HRAddOrderSumms(WOrderEntryIsn, EmployeeID, New Date(2001, 1, 1), item.Code, item.Summa, item.IsDefault)
      Next
    End If

  End Sub

  ''' <summary>
  ''' Compares every pair of fee rows (O(n²)). With the HR system, each row's OrderDate must equal
  ''' DateOn, and no two distinct rows may share a trimmed Code. For example, rows coded "A1" and
  ''' "A1 " both trim to "A1" and raise RowWithCodeAlreadyExists for "A1".
  ''' </summary>
  Protected Overridable Sub ValidateOrderDateAndRepeatedRows()
    Dim Code As String
    Dim UseHRSystem As Boolean = BOS.Params.WgUseHRSystem


    For Each Entry In EmplFeesHolds
      If UseHRSystem Then
        If Entry.OrderDate <> DateOn Then
          Throw New ASException(Accountant.BusinessObjects.Resources.Resources.ValidFHDateAndDateON, "FHList")
        End If
      End If
      Code = Entry.Code.Trim
      For Each Row In EmplFeesHolds
        ' IsNot compares references, so a row is never matched against itself, while two separate
        ' rows with equal codes still fail.
        If (Entry IsNot Row) AndAlso (Code = Row.Code.Trim) Then
          Throw New ASException(String.Format(QuataVik.Core.Resources.RowWithCodeAlreadyExists, Code, Accountant.BusinessObjects.Resources.Resources.EmplFessHolds), "FHList")
        End If
      Next
    Next

  End Sub

  ''' <summary>
  ''' Writes Img, or NULL when Img is Nothing, and returns the fTS produced by that UPDATE through
  ''' its OUTPUT clause. It needs EmployeeID to be set, which is why Store calls it after the add or
  ''' edit procedure. When no row matches, ExecuteScalar returns Nothing and so does this function.
  ''' </summary>
  Private Function StoreEmployeeImage() As Byte()
    Using cmd As New SqlClient.SqlCommand
      With cmd
        .Connection = BOS.Connection
        If Img Is Nothing Then
          .CommandText = " UPDATE EMPLOYEES SET fIMAGE = NULL " _
                       & " OUTPUT inserted.fTS" _
                       & " WHERE fEMPLID = @EMPLID "
        Else
          .CommandText = " UPDATE EMPLOYEES SET fIMAGE = @Img " _
                         & " OUTPUT inserted.fTS" _
                         & " WHERE fEMPLID = @EMPLID "
          ' AddWithValue infers the SQL type from the Byte() value; only this branch adds @Img.
          .Parameters.AddWithValue("@Img", Img)
        End If
        .Parameters.Add("@EMPLID", SqlDbType.Int).Value = EmployeeID
        Return DirectCast(.ExecuteScalar, Byte())
      End With
    End Using
  End Function
  ''' <summary>
  ''' Builds and stores an HR_InOrder document for a newly added employee. DocDate and DateOn both
  ''' take the employee's DateOn, and the code, department, position and order number are copied
  ''' over. CheckDates is switched off before the fields are set. The fee rows added are the same
  ''' instances held by this employee.
  ''' </summary>
  Private Sub CreateHRInOrderDocForEmployee(ByVal EmplOrdersList As List(Of EmplFeeHold))
    Dim InOrderDoc As New HR_InOrder(BOS, "")
    InOrderDoc.CheckDates = False

    With InOrderDoc
      .DocDate = DateOn.Value
      .EmplCode = EmployeeCode
      .DateOn = .DocDate
      .Department = DepartmentCode
      .DocNum = InOrderNum
      .Position = PositionCode

      For Each item As EmplFeeHold In EmplOrdersList
        .EmplFeesHolds.Add(item)
      Next
      .Store(New StoreRequest)
    End With

  End Sub

#End Region

  ''' <summary>
  ''' Copies descriptive fields into an object built with the one-argument constructor, so the copy
  ''' has no EmployeeID and a fresh mInnerISN. EmployeeCode, PartnerID and Img are not copied;
  ''' PartnerID is recomputed from the copied PartnerCode when the copy is validated. With the HR
  ''' system, DateOff and OffOrderNum are also left at their defaults.
  ''' </summary>
  Public Function Clone() As Employee
    Dim res As New Employee(BOS)
    With res

      .Caption = Caption
      .DepartmentCode = DepartmentCode
      .Department = Department
      .PositionCode = PositionCode
      .Position = Position
      .DatePositionStart = DatePositionStart
      .WgContractCode = WgContractCode
      .WgContractCaption = WgContractCaption
      .DateOn = DateOn
      If Not BOS.Params.WgUseHRSystem Then
        .DateOff = DateOff
        .OffOrderNum = OffOrderNum
      End If

      .Birthday = Birthday
      .Sex = Sex
      .Phone = Phone
      .MobilePhone = MobilePhone
      .Email = Email
      .IDDocType = IDDocType
      .Passport = Passport
      .GiveDate = GiveDate
      .GivenBy = GivenBy
      .Nationality = Nationality
      .DepositAcc = DepositAcc
      .ProfessionCode = ProfessionCode
      .Profession = Profession
      .Resident = Resident
      .IncomeTax = IncomeTax
      .SalaryAcc = SalaryAcc
      .PartnerCode = PartnerCode

      .SocCardNum = SocCardNum
      .InOrderNum = InOrderNum
      .OtherDocNum = OtherDocNum
      .RegPlace = RegPlace

      .Region1 = Region1
      .Commune1 = Commune1
      .City1 = City1
      .Street1 = Street1

      .RegSameStay = RegSameStay
      .StayPlace = StayPlace


      .Country2 = Country2
      .Region2 = Region2
      .Commune2 = Commune2
      .City2 = City2
      .Street2 = Street2

      .AddressLine1 = AddressLine1
      .PostalNumber = PostalNumber

      .EmployeeLanguages = EmployeeLanguages
      .Education = Education
      .Institute = Institute
      .EduBeginDate = EduBeginDate
      .EduEndDate = EduEndDate
      .EduCertificateNumber = EduCertificateNumber
      .MilitaryService = MilitaryService
      .MilitaryServiceBeginDate = MilitaryServiceBeginDate
      .MilitaryServiceEndDate = MilitaryServiceEndDate
      .FamilyMember1 = FamilyMember1
      .FamilyMemberFullName1 = FamilyMemberFullName1
      .FamilyMember2 = FamilyMember2
      .FamilyMemberFullName2 = FamilyMemberFullName2
      .FamilyMember3 = FamilyMember3
      .FamilyMemberFullName3 = FamilyMemberFullName3
      .FamilyMember4 = FamilyMember4
      .FamilyMemberFullName4 = FamilyMemberFullName4
      .MaritalStatus = MaritalStatus

      ' The copy receives the same EmplFeeHold instances, not new rows, so editing a row through
      ' either object changes both.
      For Each item As EmplFeeHold In EmplFeesHolds
        .EmplFeesHolds.Add(item)
      Next


      If HasExtension Then
        ' The extension, unlike the fee rows, is copied through Extension.Clone.
        .Extension = Extension.Clone
      End If
    End With
    Return res
  End Function

  ''' <summary>
  ''' Maps the employee to a single Exchange.Employee. Without the HR system, fee rows come from the
  ''' in-memory list. With it, they are read from the HR in-order document found for DateOn and
  ''' EmployeeID, and EmplFeeHolds stays unset when DateOn is empty, no document is found
  ''' (Guid.Empty) or the document has no rows. Attachments are collected by mInnerISN, and the
  ''' image is exported as Base64 text.
  ''' </summary>
  Public Overrides Function PrepareToExport() As ExchangeBase()
    Dim resEmployee As New Exchange.Employee
    With resEmployee
      .Code = Me.EmployeeCode
      .FullName = Me.Caption
      .Birthday = Me.Birthday
      .WGContract = Me.WgContractCode
      .DateOn = Me.DateOn
      .DateOff = Me.DateOff
      .InOrderNumber = Me.InOrderNum
      .OffOrderNumber = Me.OffOrderNum
      .Department = Me.DepartmentCode
      .Position = Me.PositionCode
      .DatePositionStart = Me.DatePositionStart
      .Profession = Me.ProfessionCode
      .Gender = Me.Sex

      .SocCardNumber = Me.SocCardNum
      .Phone = Me.Phone
      .MobilePhone = Me.MobilePhone
      .Email = Me.Email
      .IDDocType = Me.IDDocType
      .Passport = Me.Passport
      .GivenDate = Me.GiveDate
      .GivenBy = Me.GivenBy
      .Nationality = Me.Nationality
      .OtherDocumentNumber = Me.OtherDocNum
      .DepositAcc = Me.DepositAcc
      .Resident = Me.Resident
      .IncomeTax = Me.IncomeTax
      .EmployeeSocial = Me.EmployeeSocial
      .EmployerSocial = Me.EmployerSocial
      .SalaryAccount = Me.SalaryAcc
      .PartnerCode = Me.PartnerCode
      .EmployerPerc = Me.EmployerPerc
      .EmployerSumm = Me.EmployerSumm
      .RegistrationPlace = Me.RegPlace

      .Region1 = Me.Region1
      .Commune1 = Me.Commune1
      .City1 = Me.City1
      .Street1 = Me.Street1

      .IsRegisteredInSameStay = Me.RegSameStay
      .StayPlace = Me.StayPlace


      .Country2 = Me.Country2
      .Region2 = Me.Region2
      .Commune2 = Me.Commune2
      .City2 = Me.City2
      .Street2 = Me.Street2

      .AddressLine1 = Me.AddressLine1
      .PostalNumber = Me.PostalNumber

      .EmployeeLanguages = EmployeeLanguages
      .Education = Education
      .Institute = Institute
      .EduBeginDate = EduBeginDate
      .EduEndDate = EduEndDate
      .EduCertificateNumber = EduCertificateNumber
      .MilitaryService = MilitaryService
      .MilitaryServiceBeginDate = MilitaryServiceBeginDate
      .MilitaryServiceEndDate = MilitaryServiceEndDate
      .FamilyMember1 = FamilyMember1
      .FamilyMemberFullName1 = FamilyMemberFullName1
      .FamilyMember2 = FamilyMember2
      .FamilyMemberFullName2 = FamilyMemberFullName2
      .FamilyMember3 = FamilyMember3
      .FamilyMemberFullName3 = FamilyMemberFullName3
      .FamilyMember4 = FamilyMember4
      .FamilyMemberFullName4 = FamilyMemberFullName4
      .MaritalStatus = MaritalStatus

      If Not BOS.Params.WgUseHRSystem Then
        ' export not HR 
        If Not Me.EmplFeesHolds Is Nothing Then
          .EmplFeeHolds = New List(Of EmployeeFeeHold)

          For Each Entry In EmplFeesHolds
            .EmplFeeHolds.Add(New EmployeeFeeHold With {.OrderDate = Entry.OrderDate, .Code = Entry.Code, .Caption = Entry.Caption, .Summa = Entry.Summa, .IsDefault = Entry.IsDefault})
          Next

        End If
      Else
        If Me.DateOn.HasValue Then
          Dim DocISN As Guid = modDocs.GetHR_InOrderDocISNByDateAndEmployee(BOS, Me.DateOn.Value, Me.EmployeeID)
          If DocISN <> Guid.Empty Then
            Dim InOrderDoc As List(Of EmplFeeHold) = modDocs.GetHR_InOrderDocWOrdersByISN(Me, DocISN)
            If InOrderDoc.Count > 0 Then
              .EmplFeeHolds = New List(Of EmployeeFeeHold)
              For Each Entry In InOrderDoc
                .EmplFeeHolds.Add(New EmployeeFeeHold With {.OrderDate = Entry.OrderDate, .Code = Entry.Code, .Caption = Entry.Caption, .Summa = Entry.Summa, .IsDefault = Entry.IsDefault})
              Next
            End If
          End If
        End If
      End If

      If HasExtension Then
        ' The extension is exported under a fixed namespace string.
        .Extension = Extension.ToExchange("http://www.quatavik.am/Accountant/6.0")
      End If
      .Attachments = New AttachmentsManager(BOS).PrepareToExport(mInnerISN)
      If Img IsNot Nothing Then
        .Image = Convert.ToBase64String(Img)
      End If
    End With

    Return New ExchangeBase() {resEmployee}
  End Function

  ''' <summary>
  ''' Throws if the employee is still referenced: as a responsible person in non-deleted DOCUMENTS,
  ''' in FAOPERATIONS or FAAMTLIST rows of non-deleted documents, or in WGDOCSLIST, WENTRIES,
  ''' FADEPARTMENTS or QWHI. References from WORDERS do not throw; they set HasWorders so Delete can
  ''' remove those rows first.
  ''' </summary>
  Public Sub ValidateDelete(ByRef HasWorders As Boolean)
    Dim TableName As String
    Dim FieldName As String
    Dim ErrorMessage As String
    HasWorders = False
    Using cmd As New SqlClient.SqlCommand
      With cmd
        .Connection = BOS.Connection
        ' All checks below run with the report query timeout instead of the command default.
        .CommandTimeout = Me.BOS.ReportQueryTimeout

        'check employee documnets 
        .CommandText = " IF EXISTS(SELECT * FROM DOCUMENTS " _
                       & "  WHERE (fEMPLIDRESPIN  = @EmplID " _
                       & "      OR fEMPLIDRESPOUT = @EmplID)   " _
                       & "    AND NOT fDOCSTATE = " & CByte(DocumentState.Deleted) _
                       & ")  SELECT 1 ELSE SELECT 0 "

        ' The parameter is added once and reused by every later query on this command.
        ' DocumentState.Deleted is inlined as its byte value, so references from deleted documents
        ' do not block the delete.
        .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmployeeID
        If CShort(.ExecuteScalar) > 0 Then Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.ExistDocumentWithSpecifiedEmployee, EmployeeCode))

        .CommandText = " IF EXISTS(SELECT * FROM FAOPERATIONS AS FAOPER " _
                       & "              INNER JOIN DOCUMENTS AS D " _
                       & "                      ON (FAOPER.fISN = D.fISN) " _
                       & " WHERE (FAOPER.fEMPLIDRESPIN  = @EmplID " _
                       & "     OR FAOPER.fEMPLIDRESPOUT = @EmplID)   " _
                       & "   AND NOT D.fDOCSTATE = " & CByte(DocumentState.Deleted) _
                       & ")  SELECT 1 ELSE SELECT 0 "

        If CShort(.ExecuteScalar) > 0 Then Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.ExistDocumentWithSpecifiedEmployee, EmployeeCode))

        .CommandText = " IF EXISTS(SELECT * FROM FAAMTLIST AS LIST " _
                       & "              INNER JOIN FAOPERATIONS AS FAOPER " _
                       & "                      ON (LIST.fOPID = FAOPER.fOPID) " _
                       & "              INNER JOIN DOCUMENTS AS D " _
                       & "                      ON (FAOPER.fISN = D.fISN) " _
                       & " WHERE LIST.fEMPLIDRESP = @EmplID " _
                       & "   AND NOT D.fDOCSTATE = " & CByte(DocumentState.Deleted) _
                       & ")  SELECT 1 ELSE SELECT 0 "

        If CShort(.ExecuteScalar) > 0 Then Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.FACantDeleteEmplFA, EmployeeCode))

        ' Each entry is "table field" split on the space. For example, "WORDERS fEMPLID" gives
        ' TableName WORDERS and FieldName fEMPLID, which are concatenated into the EXISTS query.
        ' Only these fixed names reach the SQL text.
        For Each item As String In New List(Of String) From {"WGDOCSLIST fEMPLID", "WORDERS fEMPLID", "WENTRIES fEMPLID", "FADEPARTMENTS fEMPLID", "QWHI fEMPLID"}

          Dim itemArr() As String = Split(item, " ")
          TableName = itemArr(0)
          FieldName = itemArr(1)
          .CommandText = " IF EXISTS(SELECT * FROM " & TableName & "  WHERE " & FieldName & " = @EmplID )  SELECT 1 ELSE SELECT 0 "

          If CShort(.ExecuteScalar) > 0 Then
            ' WENTRIES and FADEPARTMENTS have their own messages, and other tables get a generic
            ' one naming the table and field. A message is built for WORDERS too, but that table
            ' only sets the flag.
            If TableName = "WENTRIES" Then
              ErrorMessage = String.Format(Accountant.BusinessObjects.Resources.Resources.ExistsEmployee, EmployeeCode)
            ElseIf TableName = "FADEPARTMENTS" Then
              ErrorMessage = String.Format(Accountant.BusinessObjects.Resources.Resources.EmplExistInFADepartment, EmployeeCode)
            Else
              ErrorMessage = String.Format(Accountant.BusinessObjects.Resources.Resources.EmployeeExistenceInTableByField, TableName, FieldName)
            End If
            If TableName = "WORDERS" Then
              HasWorders = True
            Else
              Throw New ASException(ErrorMessage)
            End If
          End If

        Next

      End With
    End Using

  End Sub
  ''' <summary>
  ''' Runs between BOS.BeginTrans and BOS.CommitTrans. It checks references, deletes WORDERS rows
  ''' when flagged, deletes the history rows when there is no HR system, then calls
  ''' asp_deleteEmployee with TS. The QWINCOMEREMLIST foreign key on fEMPLID is disabled around the
  ''' delete and re-enabled before the row-count check.
  ''' </summary>
  Public Overrides Sub Delete(Optional ByVal isFullDelete As Boolean = False)
    Dim HasWorders As Boolean = False

    BOS.BeginTrans()

    ValidateDelete(HasWorders)

    Using cmd As New SqlClient.SqlCommand
      With cmd
        .Connection = BOS.Connection
        If HasWorders Then
          .CommandText = "DELETE FROM WORDERS WHERE fEMPLID = @EmplID "
          .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmployeeID
          .ExecuteNonQuery()
          ' Cleared so the stored-procedure calls below do not carry a second @EmplID.
          .Parameters.Clear()
        End If

        .CommandText = "ALTER TABLE QWINCOMEREMLIST NOCHECK CONSTRAINT FK_QWINCOMEREMLIST_fEMPLID "
        .ExecuteNonQuery()

        .CommandType = CommandType.StoredProcedure

        ' The two history procedures share the same @EmplID and @RowCount parameters; only
        ' CommandText changes between the calls.
        If Not BOS.Params.WgUseHRSystem Then
          .CommandText = "asp_deleteWEmplDepHIByEmpl"
          .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmployeeID
          .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
          .ExecuteNonQuery()

          .CommandText = "asp_deleteWEmplPositionHIEmpl"
          .ExecuteNonQuery()

        End If

        ' Cleared again so asp_deleteEmployee receives only its own three parameters.
        .Parameters.Clear()
        .CommandText = "asp_deleteEmployee"
        .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmployeeID
        .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS
        .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
        .ExecuteNonQuery()
        Dim DeletedRowsCount As Integer = CInt(.Parameters("@RowCount").Value)

        ' Switches back to text for the ALTER TABLE. This comes before the row-count check, so the
        ' constraint is re-enabled even when nothing was deleted and RowChangedWhenDeleted is
        ' about to be thrown.
        .CommandType = CommandType.Text

        .CommandText = "ALTER TABLE QWINCOMEREMLIST CHECK CONSTRAINT FK_QWINCOMEREMLIST_fEMPLID "
        .ExecuteNonQuery()

        If DeletedRowsCount = 0 Then
          Throw New ASException(QuataVik.Core.Resources.RowChangedWhenDeleted) ' row wich you are try to delete already changed
        End If
      End With
    End Using
    ' Base cleanup, log cleanup and the cache refresh run only after the row is gone, and the
    ' commit comes last.
    MyBase.Delete(True)
    DeleteFromDirLog(EmployeeID)
    BOS.Cache.Employees().UpdateTS()
    BOS.CommitTrans()
  End Sub


  Public Sub EditOnlyEmplCode(ByVal NewEmplCode As String)
    Using cmd As New SqlClient.SqlCommand
      cmd.Connection = BOS.Connection
      cmd.CommandType = CommandType.StoredProcedure
      cmd.CommandText = "asp_EditOnlyEmplCode"
      With cmd
        .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmployeeID
        .Parameters.Add("@NewEmplCode", SqlDbType.NVarChar, 12).Value = NewEmplCode
        .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = Me.TS
        .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
        .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
        .ExecuteNonQuery()
        If CType(.Parameters("@Status").Value, Integer) = 2 Then
          'Already exists Employee 
          Throw New ASException(String.Format(QuataVik.Core.Resources.RowWithCodeAlreadyExists, NewEmplCode, QuataVik.Core.Resources.Employee))
        End If
        If CType(.Parameters("@RowCount").Value, Integer) = 0 Then
          Throw New ASException(QuataVik.Core.Resources.RowChangedWhenEdited)
        End If
      End With 'With cmd 
    End Using


    WriteToDirLogInner(DirectoriesLogOp.EditedOnlyCodeOfDirectories, EmployeeID, QuataVik.Core.Resources.OldCode & " - " & EmployeeCode & ", " & QuataVik.Core.Resources.NewCode & " - " & NewEmplCode)

    BOS.Cache.Employees.UpdateTS()
    EmployeeCode = NewEmplCode

  End Sub

  Public Overrides Function AttachmentsTypes() As AttachType
    ' Employees accept every attachment type.
    Return AttachType.All
  End Function

  Public Overrides Function DocISN() As System.Guid
    ' Attachments and GetActualTS identify the employee by this Guid rather than by EmployeeID.
    Return mInnerISN
  End Function
  ''' <summary>
  ''' Reads the current fTS of the row, found by mInnerISN, into a new array. When the row is gone
  ''' it throws EmployeeIDNotExist with the Guid as text.
  ''' </summary>
  Public Overrides Function GetActualTS() As Byte()
    ' res(7) declares indices 0 to 7, that is 8 bytes, matching the length passed to GetBytes.
    Dim res(7) As Byte
    Using cmd As New SqlClient.SqlCommand
      With cmd
        .Connection = BOS.Connection
        .CommandText = " SELECT fTS " _
                       & " FROM EMPLOYEES " _
                       & " WHERE fEMPLISN = @EmplISN "
        .Parameters.Add("@EmplISN", SqlDbType.UniqueIdentifier).Value = mInnerISN
        Using reader As SqlClient.SqlDataReader = .ExecuteReader
          With reader
            If .Read Then
              .GetBytes(.GetOrdinal("fTS"), 0, res, 0, 8)
            Else
              Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.EmployeeIDNotExist, mInnerISN.ToString))
            End If
          End With
        End Using
      End With 'With cmd 
    End Using

    Return res
  End Function

  ''' <summary>
  ''' One fee/hold order row of an employee: order date, fee code and caption, amount and default
  ''' flag. Its property validators are registered once for the type in the shared constructor.
  ''' </summary>
  Public Class EmplFeeHold
    Inherits DocumentGridRow

    Public Property OrderDate As Date
    Public Property Code As String
    Public Property Caption As String
    Public Property Summa As Decimal
    Public Property IsDefault As Boolean

    ''' <summary>
    ''' po goes to the base DocumentGridRow constructor; Employee passes itself when it builds rows.
    ''' </summary>
    Sub New(ByVal po As PersistableObject)
      MyBase.New(po)
      Code = ""
      Caption = ""
      Summa = 0
      IsDefault = False
    End Sub

    ''' <summary>
    ''' Code is tested for emptiness first. The non-system fee code check runs only when no critical
    ''' error was recorded, and it uses the server obtained from the row's PO.BOSBase.
    ''' </summary>
    Private Shared Sub ValidateCode(row As EmplFeeHold, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
      PropertyValidators.EmptyStringValidate(row.Code, info, QuataVik.Core.Resources.Code)
      If info.ErrorType <> DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical Then
        PropertyValidator.ValidateNonSystemFHCode(DirectCast(row.PO.BOSBase, BusinessObjectsServer), row.Code, info)
      End If
    End Sub

    Private Shared Sub ValidateCaption(ByVal row As EmplFeeHold, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
      PropertyValidators.EmptyStringValidate(row.Caption, info, QuataVik.Core.Resources.Name)
    End Sub

    ''' <summary>
    ''' Summa has to pass PositiveValidate, reported under the Summa resource name.
    ''' </summary>
    Private Shared Sub ValidateSumma(ByVal row As EmplFeeHold, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
      PropertyValidators.PositiveValidate(row.Summa, info, QuataVik.Core.Resources.Summa)
    End Sub

    ''' <summary>
    ''' Runs once for the type and maps property names to validators. The keys must match the
    ''' property names Code, Caption and Summa, and each lambda casts the generic row back to
    ''' EmplFeeHold.
    ''' </summary>
    Shared Sub New()
      RegisterPropertyValidators(GetType(EmplFeeHold), False,
          New Dictionary(Of String, Action(Of DocumentGridRow, DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)) From {
            {"Code", Sub(row, info) ValidateCode(DirectCast(row, EmplFeeHold), info)},
            {"Caption", Sub(row, info) ValidateCaption(DirectCast(row, EmplFeeHold), info)},
            {"Summa", Sub(row, info) ValidateSumma(DirectCast(row, EmplFeeHold), info)}
          })

    End Sub
  End Class

End Class
