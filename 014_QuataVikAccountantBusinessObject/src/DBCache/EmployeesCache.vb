' Keeps an in-memory copy of every employee row, with captions for position, department,
' profession, partner, contract and sex resolved at load time. The constructor fills two
' code-to-caption maps and the extendable row schema once. Reload rebuilds the ordered list and
' the two lookup dictionaries from a single joined query. The read methods call the inherited
' ReloadIfNecessary first, except where CheckRelevance is False, and then answer from those
' collections. GetDataViewColumns builds column descriptors and does not touch the cached data.
Imports QuataVik.Core.MetaData
Imports QuataVik.Accountant.BusinessObjects.DBCache

Namespace DBCache

    ''' <summary>
    ''' The three collections below always hold the same row instances, because Reload adds each new
    ''' row to all three in turn. Callers therefore get shared objects, not copies.
    ''' </summary>
    Public Class EmployeesCache
        Inherits QuataVik.Core.DBCache.DBCache(Of BusinessObjectsServer)

        ''' <summary>
        ''' Rows in the order the query returns them, which is ascending fEMPLCODE. GetList filters
        ''' this list, so its results keep that order.
        ''' </summary>
        Private EmployeesList As New List(Of Directories.EmployeesCacheRow)
        ''' <summary>
        ''' Keyed by the row's EmployeeCode as it was at load time. Default Dictionary comparison is
        ''' ordinal and case-sensitive, so "A01" and "a01" are different keys.
        ''' </summary>
        Private EmployeesByCode As New Dictionary(Of String, Directories.EmployeesCacheRow)
        ''' <summary>
        ''' Keyed by fEMPLID. Dictionary.Add throws on a repeated ID, so Reload expects IDs to be
        ''' unique across the table.
        ''' </summary>
        Private EmployeesByID As New Dictionary(Of Integer, Directories.EmployeesCacheRow)
        ''' <summary>
        ''' Code-to-caption map for contract codes, filled only in the constructor. Reload does not
        ''' refresh it, so contract codes added after construction give an empty caption until a new
        ''' cache instance is built.
        ''' </summary>
        Private WGContracts As New Dictionary(Of String, String)
        ''' <summary>
        ''' Code-to-caption map for the fSEX values, also filled once in the constructor and never
        ''' cleared by Reload.
        ''' </summary>
        Private mSexTypes As New Dictionary(Of String, String)

        ''' <summary>
        ''' Shared by every row built in Reload. It describes the typed row columns plus the XML
        ''' extension columns, and is Friend so other code in the assembly can read it.
        ''' </summary>
        Friend mRowSchema As ExtendableRowSchema

        ''' <summary>
        ''' Runs its steps in order: base construction, the two caption maps, then the schema. A
        ''' repeated code in either data provider's output makes Dictionary.Add throw and stops
        ''' construction.
        ''' </summary>
        Friend Sub New(ByVal BOS As BusinessObjectsServer)
            MyBase.New(BOS)
            CacheId = 5
            ' The True argument is passed through to the data layer unchanged. Each returned
            ' CodeCaptionPairsRow becomes one entry in WGContracts.
            Dim dtp As DirectoriesInner.WGContractsDataProvider = BOS.Data.GetWGContractsDataProviderInnerDir(True)
            For Each row As QuataVik.Core.DirectoriesInner.CodeCaptionPairsRow In dtp.Execute(Nothing)
                WGContracts.Add(row.Code, row.Caption)
            Next
            ' Built directly from BOS, unlike the contract provider, which is obtained through
            ' BOS.Data.
            Dim dtp1 As New QuataVik.Core.DirectoriesInner.SexDataProvider(BOS)
            For Each row As QuataVik.Core.DirectoriesInner.CodeCaptionPairsRow In dtp1.Execute(Nothing)
                mSexTypes.Add(row.Code, row.Caption)
            Next
            ' The schema starts from the typed row class, so the fixed employee fields are known
            ' before the extension columns are appended.
            mRowSchema = New ExtendableRowSchema(GetType(Directories.EmployeesCacheRow))
            ' Appends the columns of the "Employee" document extension definition under "Body".
            ' Each row later receives this schema along with its raw fBODY text.
            mRowSchema.AddXMLColumns(BOS.MetaDataInfo.GetDocumentExtensionDefinition("Employee"), "Body", "")
        End Sub

        ''' <summary>
        ''' The three collections are cleared before the query runs. If the query or any row
        ''' conversion throws, the cache is left empty or partly filled rather than keeping the
        ''' previous data.
        ''' </summary>
        Protected Overrides Sub Reload()
            EmployeesList.Clear()
            EmployeesByCode.Clear()
            EmployeesByID.Clear()
            ' The Using blocks dispose the command and the reader even when a read throws. The
            ' connection comes from BOS and is not opened or closed here, so it must already be
            ' open for ExecuteReader to succeed.
            Using cmd As New SqlClient.SqlCommand
                cmd.Connection = BOS.Connection
                ' Every join is LEFT OUTER, so an employee with a missing or unknown position,
                ' department, profession or partner still produces a row. ISNULL turns the missing
                ' captions into '' so the reads below never see DBNull for those aliases. Example:
                ' fPOSITION = "X9" with no POSITIONS match gives PfCAPTION = ''.
                cmd.CommandText = " SELECT   E.* , isnull(P.fCAPTION, '') AS PfCAPTION , isnull(D.fCAPTION, '') AS DfCAPTION , " & _
                                  "isnull(PR.fCAPTION, '') AS PRfCAPTION , isnull(PART.fCAPTION, '') AS PARTNERfCAPTION , " & _
                                  "isnull(PART.fPARTCODE, '') AS PARTNERfCODE " & _
                                  " FROM EMPLOYEES AS E  " & _
                                  "  LEFT OUTER JOIN POSITIONS AS P                 " & _
                                  "ON P.fCODE = E.fPOSITION  " & _
                                  "  LEFT OUTER JOIN DEPARTMENTS AS D                 " & _
                                  "ON D.fCODE = E.fDEPARTMENT  " & _
                                  "  LEFT OUTER JOIN PROFESSIONS AS PR                 " & _
                                  "ON PR.fCODE = E.fPROFESSION  " & _
                                  "  LEFT OUTER JOIN PARTNERS AS PART                 " & _
                                  "ON E.fPARTID = PART.fPARTID  " & _
                                  "ORDER BY E.fEMPLCODE "

                ' The With block lets the ordinal lookups use the reader through leading dots. The
                ' loop body refers to rdr by name, which is the same object.
                Using rdr As SqlClient.SqlDataReader = cmd.ExecuteReader()
                    With rdr
                        ' All ordinals are resolved once, before the loop, so no row pays for a
                        ' name lookup. GetOrdinal throws if any listed column is missing from the
                        ' result, which means the EMPLOYEES table must contain every one of these
                        ' names.
                        Dim emplIDOrdinal As Integer = .GetOrdinal("fEMPLID")
                        Dim emplCodeOrdinal As Integer = .GetOrdinal("fEMPLCODE")
                        Dim emplCaptionOrdinal As Integer = .GetOrdinal("fCAPTION")
                        Dim emplDepartmentOrdinal As Integer = .GetOrdinal("fDEPARTMENT")
                        Dim DepartmentCaptionOrdinal As Integer = .GetOrdinal("DfCAPTION")
                        Dim emplPositionOrdinal As Integer = .GetOrdinal("fPOSITION")
                        Dim positionCaptionOrdinal As Integer = .GetOrdinal("PfCAPTION")
                        Dim WGContractOrdinal As Integer = .GetOrdinal("fWGCONTRACT")
                        Dim DateOnOrdinal As Integer = .GetOrdinal("fDATEON")
                        Dim DateOffOrdinal As Integer = .GetOrdinal("fDATEOFF")
                        Dim BirthdayOrdinal As Integer = .GetOrdinal("fBIRTHDAY")
                        Dim SexOrdinal As Integer = .GetOrdinal("fSEX")
                        Dim PhoneOrdinal As Integer = .GetOrdinal("fPHONE")
                        Dim MobilePhoneOrdinal As Integer = .GetOrdinal("fMOBILEPHONE")
                        Dim iddoctypeOrdinal As Integer = .GetOrdinal("fIDDOCTYPE")
                        Dim EMailOrdinal As Integer = .GetOrdinal("fEMAIL")
                        Dim PassportOrdinal As Integer = .GetOrdinal("fPASSPORT")
                        Dim PassportGiveDateOrdinal As Integer = .GetOrdinal("fGIVEDATE")
                        Dim GivePassportByOrdinal As Integer = .GetOrdinal("fGIVEBY")
                        Dim NationalityOrdinal As Integer = .GetOrdinal("fNATIONALITY")
                        Dim otherdocumentnumberOrdinal As Integer = .GetOrdinal("fOTHERDOCNUM")
                        Dim AccountOrdinal As Integer = .GetOrdinal("fDEPOSITACC")
                        Dim professionOrdinal As Integer = .GetOrdinal("fPROFESSION")
                        Dim professionCaptionOrdinal As Integer = .GetOrdinal("PRfCAPTION")
                        Dim residentOrdinal As Integer = .GetOrdinal("fRESIDENT")
                        Dim incometaxOrdinal As Integer = .GetOrdinal("fINCOMETAX")
                        Dim reducetaxbasisonpensionOrdinal As Integer = .GetOrdinal("fREDUCEPENSION")
                        Dim stampfeeOrdinal As Integer = .GetOrdinal("fSTAMPFEE")
                        Dim salaryaccOrdinal As Integer = .GetOrdinal("fSALARYACC")
                        Dim PartnerIDOrdinal As Integer = .GetOrdinal("fPARTID")
                        Dim PartnerCodeOrdinal As Integer = .GetOrdinal("PARTNERfCODE")
                        Dim PartnerCaptionOrdinal As Integer = .GetOrdinal("PARTNERfCAPTION")
                        Dim tradeunionpercOrdinal As Integer = .GetOrdinal("fTRADEUNIONPERC")
                        Dim participationOrdinal As Integer = .GetOrdinal("fPARTICIPATION")
                        Dim emplrpercOrdinal As Integer = .GetOrdinal("fEMPLOYERPERC")
                        Dim employersummOrdinal As Integer = .GetOrdinal("fEMPLOYERSUMM")
                        Dim emplrsocialOrdinal As Integer = .GetOrdinal("fEMPLOYEESOCIAL")
                        Dim emplersocialOrdinal As Integer = .GetOrdinal("fEMPLOYERSOCIAL")
                        Dim socCardOrdinal As Integer = .GetOrdinal("fSOCCARDNUM")
                        Dim inordernumOrdinal As Integer = .GetOrdinal("fINORDERNUM")
                        Dim offordernumOrdinal As Integer = .GetOrdinal("fOFFORDERNUM")
                        Dim regplaceOrdinal As Integer = .GetOrdinal("fREGPLACE")
                        Dim region1Ordinal As Integer = .GetOrdinal("fREGION1")
                        Dim commune1Ordinal As Integer = .GetOrdinal("fCOMMUNE1")
                        Dim city1Ordinal As Integer = .GetOrdinal("fCITY1")
                        Dim street1Ordinal As Integer = .GetOrdinal("fSTREET1")
                        Dim house1Ordinal As Integer = .GetOrdinal("fHOUSE1")
                        Dim apt1Ordinal As Integer = .GetOrdinal("fAPT1")
                        Dim RegSameStayOrdinal As Integer = .GetOrdinal("fREGSAMESTAY")
                        ' The reader column is fSTAYPLACE, and it is later read with GetBoolean
                        ' into StayPlace.
                        Dim staycountry2Ordinal As Integer = .GetOrdinal("fSTAYPLACE")
                        Dim country2Ordinal As Integer = .GetOrdinal("fCOUNTRY2")
                        Dim region2Ordinal As Integer = .GetOrdinal("fREGION2")
                        Dim commune2Ordinal As Integer = .GetOrdinal("fCOMMUNE2")
                        Dim city2Ordinal As Integer = .GetOrdinal("fCITY2")
                        Dim street2Ordinal As Integer = .GetOrdinal("fSTREET2")
                        Dim locality2Ordinal As Integer = .GetOrdinal("fLOCALITY")
                        Dim house2Ordinal As Integer = .GetOrdinal("fHOUSE2")
                        Dim apt2Ordinal As Integer = .GetOrdinal("fAPT2")
                        Dim addresslineOrdinal2 As Integer = .GetOrdinal("fADDRESSLINE2")
                        Dim addresslineOrdinal3 As Integer = .GetOrdinal("fADDRESSLINE3")
                        Dim addresslineOrdinal1 As Integer = .GetOrdinal("fADDRESSLINE1")
                        Dim postalnumberOrdinal As Integer = .GetOrdinal("fPOSTALNUMBER")

                        Dim employeelanguagesOrdinal As Integer = .GetOrdinal("fEMPLOYEELANGUAGES")
                        Dim educationOrdinal As Integer = .GetOrdinal("fEDUCATION")
                        Dim instituteOrdinal As Integer = .GetOrdinal("fINSTITUTE")
                        Dim edubegindateOrdinal As Integer = .GetOrdinal("fEDUBEGINDATE")
                        Dim edudateorUntilNowOrdinal As Integer = .GetOrdinal("fEDUENDDATE")
                        Dim educertificatenumberOrdinal As Integer = .GetOrdinal("fEDUCERTIFICATENUMBER")
                        Dim militaryserviceOrdinal As Integer = .GetOrdinal("fMILITARYSERVICE")
                        Dim militaryservicebegindateOrdinal As Integer = .GetOrdinal("fMILITARYSERVICEBEGINDATE")
                        Dim militaryserviceEnddateOrdinal As Integer = .GetOrdinal("fMILITARYSERVICEENDDATE")
                        Dim familymember1Ordinal As Integer = .GetOrdinal("fFAMILYMEMBER1")
                        Dim familymemberfullname1Ordinal As Integer = .GetOrdinal("fFAMILYMEMBERFULLNAME1")
                        Dim familymember2Ordinal As Integer = .GetOrdinal("fFAMILYMEMBER2")
                        Dim familymemberfullname2Ordinal As Integer = .GetOrdinal("fFAMILYMEMBERFULLNAME2")
                        Dim familymember3Ordinal As Integer = .GetOrdinal("fFAMILYMEMBER3")
                        Dim familymemberfullname3Ordinal As Integer = .GetOrdinal("fFAMILYMEMBERFULLNAME3")
                        Dim familymember4Ordinal As Integer = .GetOrdinal("fFAMILYMEMBER4")
                        Dim familymemberfullname4Ordinal As Integer = .GetOrdinal("fFAMILYMEMBERFULLNAME4")
                        Dim positionDateOrdinal As Integer = .GetOrdinal("fPOSITIONSTART")
                        ' fBODY holds the raw extension text that the row interprets through
                        ' mRowSchema.
                        Dim bodyOrdinal As Integer = .GetOrdinal("fBODY")
                        ' Each pass converts exactly one record into one EmployeesCacheRow and
                        ' indexes it three times.
                        While rdr.Read
                            ' Only the date columns and fBODY are tested with IsDBNull. Every
                            ' other column is read straight with GetString, GetBoolean, GetInt32
                            ' or GetDecimal, so a NULL in any of them throws and ends the reload.
                            Dim emplID As Integer = .GetInt32(emplIDOrdinal)
                            Dim emplCode As String = rdr.GetString(emplCodeOrdinal)
                            Dim emplCaption As String = rdr.GetString(emplCaptionOrdinal)
                            Dim emplDepartment As String = rdr.GetString(emplDepartmentOrdinal)
                            Dim emplDepartmentCaption As String = rdr.GetString(DepartmentCaptionOrdinal)
                            Dim emplPosition As String = rdr.GetString(emplPositionOrdinal)
                            Dim emplPositionCaption As String = rdr.GetString(positionCaptionOrdinal)
                            Dim wgContract As String = rdr.GetString(WGContractOrdinal)
                            ' The caption stays "" when the code is blank or whitespace, or when
                            ' it is not a key in WGContracts. So an unknown code keeps its code
                            ' but gets no caption.
                            Dim wgContractCaption As String = ""
                            If Not String.IsNullOrWhiteSpace(wgContract) Then
                                If WGContracts.ContainsKey(wgContract) Then
                                    wgContractCaption = WGContracts(wgContract)
                                End If
                            End If
                            ' Each nullable date maps DBNull to Nothing and any other value to the
                            ' stored DateTime. The same pattern repeats for the other date
                            ' columns.
                            Dim dateOn As Date?
                            If rdr.IsDBNull(DateOnOrdinal) Then
                                dateOn = Nothing
                            Else
                                dateOn = rdr.GetDateTime(DateOnOrdinal)
                            End If
                            Dim dateOff As Date?
                            If rdr.IsDBNull(DateOffOrdinal) Then
                                dateOff = Nothing
                            Else
                                dateOff = rdr.GetDateTime(DateOffOrdinal)
                            End If
                            Dim birthday As Date?
                            If rdr.IsDBNull(BirthdayOrdinal) Then
                                birthday = Nothing
                            Else
                                birthday = rdr.GetDateTime(BirthdayOrdinal)
                            End If
                            Dim SexCode As String = rdr.GetString(SexOrdinal)
                            ' Same lookup rule as the contract caption: blank codes and codes
                            ' missing from mSexTypes both produce "".
                            Dim sexCaption As String = ""
                            If Not String.IsNullOrWhiteSpace(SexCode) Then
                                If mSexTypes.ContainsKey(SexCode) Then
                                    sexCaption = mSexTypes(SexCode)
                                End If
                            End If
                            Dim phone As String = rdr.GetString(PhoneOrdinal)
                            Dim mobilePhone As String = rdr.GetString(MobilePhoneOrdinal)
                            Dim iddoctype As String = rdr.GetString(iddoctypeOrdinal)
                            Dim email As String = rdr.GetString(EMailOrdinal)
                            Dim passport As String = rdr.GetString(PassportOrdinal)
                            Dim passportDate As Date? = Nothing
                            If rdr.IsDBNull(PassportGiveDateOrdinal) Then
                                passportDate = Nothing
                            Else
                                passportDate = rdr.GetDateTime(PassportGiveDateOrdinal)
                            End If
                            Dim GivePassportBy As String = rdr.GetString(GivePassportByOrdinal)
                            Dim nationality As String = rdr.GetString(NationalityOrdinal)
                            Dim otherdocnumber As String = rdr.GetString(otherdocumentnumberOrdinal)
                            Dim depositAcc As String = rdr.GetString(AccountOrdinal)

                            Dim profession As String = rdr.GetString(professionOrdinal)
                            Dim professionCaption As String = rdr.GetString(professionCaptionOrdinal)
                            ' The flag columns are read as SQL bit. A NULL in any of them throws
                            ' rather than defaulting to False.
                            Dim resident As Boolean = rdr.GetBoolean(residentOrdinal)
                            Dim incometax As Boolean = rdr.GetBoolean(incometaxOrdinal)
                            Dim reducetaxbasisonpension As Boolean = rdr.GetBoolean(reducetaxbasisonpensionOrdinal)
                            Dim salaryAcc As String = rdr.GetString(salaryaccOrdinal)
                            ' fPARTID comes from EMPLOYEES itself, not from the join, so it must
                            ' be non-NULL even when no partner matches. In that case PartnerCode
                            ' and PartnerCaption are '' from ISNULL.
                            Dim PartnerID As Integer = rdr.GetInt32(PartnerIDOrdinal)
                            Dim PartnerCode As String = rdr.GetString(PartnerCodeOrdinal)
                            Dim PartnerCaption As String = rdr.GetString(PartnerCaptionOrdinal)
                            ' These three are read with GetDecimal, so the columns must be SQL
                            ' decimal or numeric. A float or int column would make GetDecimal
                            ' throw an InvalidCastException.
                            Dim tradeunionperc As Decimal = rdr.GetDecimal(tradeunionpercOrdinal)
                            Dim emplrperc As Decimal = rdr.GetDecimal(emplrpercOrdinal)
                            Dim employersumm As Decimal = rdr.GetDecimal(employersummOrdinal)
                            ' fPARTICIPATION and fSTAMPFEE are read as strings, not as numbers or
                            ' flags.
                            Dim participation As String = rdr.GetString(participationOrdinal)
                            Dim stampfee As String = rdr.GetString(stampfeeOrdinal)
                            Dim emplrsocial As Boolean = rdr.GetBoolean(emplrsocialOrdinal)
                            Dim emplersocial As Boolean = rdr.GetBoolean(emplersocialOrdinal)
                            Dim socCard As String = rdr.GetString(socCardOrdinal)
                            Dim inordernum As String = rdr.GetString(inordernumOrdinal)
                            Dim offordernum As String = rdr.GetString(offordernumOrdinal)

                            ' This value comes from the fSTAYPLACE column even though its ordinal
                            ' variable is named staycountry2Ordinal.
                            Dim StayPlace As Boolean = rdr.GetBoolean(staycountry2Ordinal)
                            Dim region1 As String = rdr.GetString(region1Ordinal)
                            Dim commune1 As String = rdr.GetString(commune1Ordinal)
                            Dim city1 As String = rdr.GetString(city1Ordinal)
                            Dim street1 As String = rdr.GetString(street1Ordinal)
                            Dim house1 As String = rdr.GetString(house1Ordinal)
                            Dim apt1 As String = rdr.GetString(apt1Ordinal)
                            ' fREGPLACE and fREGSAMESTAY are both read as booleans, not as address
                            ' text.
                            Dim regplace As Boolean = rdr.GetBoolean(regplaceOrdinal)
                            Dim RegSameStay As Boolean = rdr.GetBoolean(RegSameStayOrdinal)

                            Dim country2 As String = rdr.GetString(country2Ordinal)
                            Dim region2 As String = rdr.GetString(region2Ordinal)
                            Dim commune2 As String = rdr.GetString(commune2Ordinal)
                            Dim city2 As String = rdr.GetString(city2Ordinal)
                            Dim street2 As String = rdr.GetString(street2Ordinal)
                            Dim locality2 As String = rdr.GetString(locality2Ordinal)
                            Dim house2 As String = rdr.GetString(house2Ordinal)
                            Dim apt2 As String = rdr.GetString(apt2Ordinal)

                            ' The three address lines are read in the order 2, 3, 1. The order of
                            ' reads does not matter; only their position in the constructor call
                            ' below does.
                            Dim addressline2 As String = rdr.GetString(addresslineOrdinal2)
                            Dim addressline3 As String = rdr.GetString(addresslineOrdinal3)
                            Dim addressline1 As String = rdr.GetString(addresslineOrdinal1)
                            Dim postalnumber As String = rdr.GetString(postalnumberOrdinal)

                            Dim employeelanguages As String = rdr.GetString(employeelanguagesOrdinal)
                            Dim education As String = rdr.GetString(educationOrdinal)
                            Dim institute As String = rdr.GetString(instituteOrdinal)
                            Dim edubegindate As Date? = Nothing
                            If rdr.IsDBNull(edubegindateOrdinal) Then
                                edubegindate = Nothing
                            Else
                                edubegindate = rdr.GetDateTime(edubegindateOrdinal)
                            End If
                            Dim edudate As Date? = Nothing
                            If rdr.IsDBNull(edudateorUntilNowOrdinal) Then
                                edudate = Nothing
                            Else
                                edudate = rdr.GetDateTime(edudateorUntilNowOrdinal)
                            End If
                            Dim educertificatenumber As String = rdr.GetString(educertificatenumberOrdinal)
                            Dim militaryservice As String = rdr.GetString(militaryserviceOrdinal)
                            Dim militaryservicebegindate As Date? = Nothing
                            If rdr.IsDBNull(militaryservicebegindateOrdinal) Then
                                militaryservicebegindate = Nothing
                            Else
                                militaryservicebegindate = rdr.GetDateTime(militaryservicebegindateOrdinal)
                            End If
                            Dim militaryserviceEnddate As Date? = Nothing
                            If rdr.IsDBNull(militaryserviceEnddateOrdinal) Then
                                militaryserviceEnddate = Nothing
                            Else
                                militaryserviceEnddate = rdr.GetDateTime(militaryserviceEnddateOrdinal)
                            End If
                            Dim familymember1 As String = rdr.GetString(familymember1Ordinal)
                            Dim familymemberfullname1 As String = rdr.GetString(familymemberfullname1Ordinal)
                            Dim familymember2 As String = rdr.GetString(familymember2Ordinal)
                            Dim familymemberfullname2 As String = rdr.GetString(familymemberfullname2Ordinal)
                            Dim familymember3 As String = rdr.GetString(familymember3Ordinal)
                            Dim familymemberfullname3 As String = rdr.GetString(familymemberfullname3Ordinal)
                            Dim familymember4 As String = rdr.GetString(familymember4Ordinal)
                            Dim familymemberfullname4 As String = rdr.GetString(familymemberfullname4Ordinal)
                            Dim positionDate As Date? = Nothing
                            If rdr.IsDBNull(positionDateOrdinal) Then
                                positionDate = Nothing
                            Else
                                positionDate = rdr.GetDateTime(positionDateOrdinal)
                            End If

                            ' fBODY is the one text column that tolerates NULL. NULL becomes "" so
                            ' the row always receives a string.
                            Dim body As String = ""
                            If Not rdr.IsDBNull(bodyOrdinal) Then
                                body = rdr.GetString(bodyOrdinal)
                            End If
                            ' The arguments are positional, so their order must match the
                            ' EmployeesCacheRow constructor exactly. Many neighbouring parameters
                            ' are strings, Booleans or Date?, so a swapped pair, for example
                            ' region1 and commune1, still compiles and silently stores data in the
                            ' wrong field.
                            Dim empl As New Directories.EmployeesCacheRow(emplID, emplCode, emplCaption, birthday, wgContract,
                                                                          wgContractCaption, dateOn, dateOff, inordernum, offordernum,
                                                                          emplDepartment, emplDepartmentCaption, emplPosition, emplPositionCaption, positionDate,
                                                                          SexCode, sexCaption, phone, mobilePhone, email,
                                                                          iddoctype, passport, passportDate, GivePassportBy, nationality,
                                                                          otherdocnumber, depositAcc, profession, professionCaption, resident,
                                                                          incometax, reducetaxbasisonpension, stampfee, salaryAcc, PartnerCode,
                                                                          PartnerCaption, PartnerID, tradeunionperc, participation, emplrperc,
                                                                          employersumm, emplrsocial, emplersocial, socCard, regplace,
                                                                          region1, commune1, city1, street1, house1,
                                                                          apt1, RegSameStay, StayPlace, country2, region2,
                                                                          commune2, city2, locality2, street2, house2,
                                                                          apt2, addressline1, addressline2, addressline3, postalnumber,
                                                                          employeelanguages, education, institute, edubegindate, edudate,
                                                                          educertificatenumber, militaryservice, militaryservicebegindate, militaryserviceEnddate, familymember1,
                                                                          familymemberfullname1, familymember2, familymemberfullname2, familymember3, familymemberfullname3,
                                                                          familymember4, familymemberfullname4, body, mRowSchema)
                            ' The row goes into the list first and then into both dictionaries. A
                            ' repeated code or ID makes Dictionary.Add throw after the list
                            ' already holds the row, so the collections can disagree until the
                            ' next successful reload.
                            EmployeesList.Add(empl)
                            ' The key is the row's EmployeeCode property, not the local emplCode
                            ' variable. GetEmployeeByCode looks it up with a trimmed argument.
                            EmployeesByCode.Add(empl.EmployeeCode, empl)
                            EmployeesByID.Add(empl.EmployeeID, empl)
                        End While
                    End With
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' An empty, whitespace-only or omitted Department returns every cached employee. Otherwise
        ''' a row is kept only when its department code equals the argument after trailing spaces
        ''' are removed from both.
        ''' </summary>
        Public Function GetList(Optional ByVal Department As String = "") As ObjectModel.ReadOnlyCollection(Of Directories.EmployeesCacheRow)

            ' Always checks relevance; unlike the single-row getters, it has no option to skip
            ' that check.
            ReloadIfNecessary()

            Dim result As New List(Of Directories.EmployeesCacheRow)
            For Each row As Directories.EmployeesCacheRow In EmployeesList
                ' Only trailing whitespace is ignored, and the comparison is case-sensitive.
                ' Example: Department "D01 " matches a row with "D01", but " D01" and "d01" do
                ' not. A row whose DepartmentCode is Nothing would throw here.
                If String.IsNullOrWhiteSpace(Department) OrElse row.DepartmentCode.TrimEnd = Department.TrimEnd Then
                    result.Add(row)
                End If
            Next

            ' The returned collection wraps a new list, so callers cannot add to or remove from
            ' the cache. The row objects inside are still the cached instances.
            Return result.AsReadOnly
        End Function

        ''' <summary>
        ''' Returns Nothing when no row has the code. Passing CheckRelevance False skips
        ''' ReloadIfNecessary and reads whatever is currently loaded.
        ''' </summary>
        Public Function GetEmployeeByCode(ByVal EmployeeCode As String, Optional ByVal CheckRelevance As Boolean = True) As Directories.EmployeesCacheRow
            If CheckRelevance Then
                ReloadIfNecessary()
            End If

            ' The whole argument is trimmed, leading and trailing spaces alike. A Nothing argument
            ' makes this line throw a NullReferenceException instead of returning Nothing.
            EmployeeCode = EmployeeCode.Trim

            ' The match is exact and case-sensitive against the loaded EmployeeCode values. A code
            ' stored with padding would not match the trimmed argument.
            If EmployeesByCode.ContainsKey(EmployeeCode) Then
                Return EmployeesByCode(EmployeeCode)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Same contract as GetEmployeeByCode, but keyed by the integer ID, with no normalisation
        ''' of the argument.
        ''' </summary>
        Public Function GetEmployeeByID(ByVal EmployeeID As Integer, Optional ByVal CheckRelevance As Boolean = True) As Directories.EmployeesCacheRow
            If CheckRelevance Then
                ReloadIfNecessary()
            End If

            ' ContainsKey followed by the indexer does two lookups. The result is either the
            ' cached row instance or Nothing.
            If EmployeesByID.ContainsKey(EmployeeID) Then
                Return EmployeesByID(EmployeeID)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Builds descriptors only; it reads no cached data and does not trigger a reload. The
        ''' result always has six columns, plus one each for includeCode and includeCaption, so
        ''' between six and eight in a fixed order.
        ''' </summary>
        Public Function GetDataViewColumns(ByVal Group As String, ByVal NamePrefix As String, ByVal CaptionPrefix As String, Optional ByVal includeCode As Boolean = False, Optional ByVal includeCaption As Boolean = False) As List(Of Core.DataColumn)
            Dim result As New List(Of Core.DataColumn)
            ' Each name is NamePrefix plus a fixed suffix, and each caption is CaptionPrefix plus
            ' a resource string. Example: NamePrefix "Mgr" gives "MgrEmplCode", and CaptionPrefix
            ' "Manager " gives "Manager " followed by the Code resource text.
            If includeCode Then
                result.Add(New Core.DataColumn(NamePrefix & "EmplCode", CaptionPrefix & Core.Resources.Code, NamePrefix & "EmplCode", Core.DataColumnType.String, Group))
            End If
            If includeCaption Then
                result.Add(New Core.DataColumn(NamePrefix & "EmplCaption", CaptionPrefix & Core.Resources.FIO, NamePrefix & "EmplCaption", Core.DataColumnType.String, Group))
            End If
            ' Department and Profession captions come from this assembly's Resources, while the
            ' other captions come from Core.Resources. Changing either resource set changes only
            ' the captions, not the column names.
            result.Add(New Core.DataColumn(NamePrefix & "EmplDepartment", CaptionPrefix & Resources.Resources.Department, NamePrefix & "EmplDepartment", Core.DataColumnType.String, Group))
            result.Add(New Core.DataColumn(NamePrefix & "EmplPosition", CaptionPrefix & Core.Resources.Position, NamePrefix & "EmplPosition", Core.DataColumnType.String, Group))
            result.Add(New Core.DataColumn(NamePrefix & "EmplProfession", CaptionPrefix & Resources.Resources.Profession, NamePrefix & "EmplProfession", Core.DataColumnType.String, Group))
            result.Add(New Core.DataColumn(NamePrefix & "EmplPhone", CaptionPrefix & Core.Resources.Phone, NamePrefix & "EmplPhone", Core.DataColumnType.String, Group))
            result.Add(New Core.DataColumn(NamePrefix & "EmplMobilePhone", CaptionPrefix & Core.Resources.MobilePhone, NamePrefix & "EmplMobilePhone", Core.DataColumnType.String, Group))
            result.Add(New Core.DataColumn(NamePrefix & "EmplEmail", CaptionPrefix & Core.Resources.EMailShort, NamePrefix & "EmplEmail", Core.DataColumnType.String, Group))


            ' The caller owns the returned list, since a new one is built on every call.
            Return result
        End Function
    End Class

End Namespace
