' Loads employee records from SQL Server into EmployeesRow objects. Each record also carries the
' captions of its position, department, profession and partner, and the date and user of its
' newest entry in the directories change log. The constructor reads the wage contract and sex
' directories into code-to-caption dictionaries and builds the row schema, which both the query
' and the row reader depend on. MakeSQLCommand and MakeUpdatedSQLCommand both go through
' InnerMakeUpdatedSQLCommand: with no key it returns the whole list ordered by employee code, and
' with a key it returns one employee. ProcessDataReaderRow reads columns only through ordinals, so
' BeforeFillRows must first cache them from the same reader's result.
Imports QuataVik.Core
Imports QuataVik.Core.Directories
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports System.Text
Imports QuataVik.Core.DirectoriesInner
Imports QuataVik.Accountant.BusinessObjects.DirectoriesInner

Namespace Directories

    ''' <summary>
    ''' Provider whose rows are EmployeesRow and whose server object is BusinessObjectsServer, so
    ''' the inherited BOS gives access to the connection, the cache and the metadata used below.
    ''' </summary>
    Public Class EmployeesWithLogDataProvider
        Inherits UpdatableDataProviderBase(Of EmployeesRow, BusinessObjectsServer)

        ''' <summary>
        ''' Column positions in the reader's result, filled by BeforeFillRows so that each row is
        ''' read by index instead of by name. They are only valid for the result shape built in
        ''' InnerMakeUpdatedSQLCommand.
        ''' </summary>
        Dim fEmplIDOrdinal As Integer
        Dim fEmplCodeOrdinal As Integer
        Dim fCaptionOrdinal As Integer
        Dim fDepartmentCodeOrdinal As Integer
        Dim fDepartmentOrdinal As Integer
        Dim fPositionCodeOrdinal As Integer
        Dim fPositionStartOrdinal As Integer
        Dim fPositionOrdinal As Integer
        Dim fWgContractOrdinal As Integer
        Dim fDateOnOrdinal As Integer
        Dim fDateOffOrdinal As Integer
        Dim fBirthdayOrdinal As Integer
        Dim fSexOrdinal As Integer
        Dim fPhoneOrdinal As Integer
        Dim fMobilePhoneOrdinal As Integer
        Dim fIdDocTypeOrdinal As Integer
        Dim fEmailOrdinal As Integer
        Dim fPassportOrdinal As Integer
        Dim fGiveDateOrdinal As Integer
        Dim fGivenByOrdinal As Integer
        Dim fNationalityOrdinal As Integer
        Dim fOtherDocNumOrdinal As Integer
        Dim fDepositAccOrdinal As Integer
        Dim fProfessionCodeOrdinal As Integer
        Dim fProfessionOrdinal As Integer
        Dim fResidentOrdinal As Integer
        Dim fIncomeTaxOrdinal As Integer
        Dim fSalaryAccOrdinal As Integer
        Dim fPartIDOrdinal As Integer
        Dim fPartCodeOrdinal As Integer
        Dim fPartNameOrdinal As Integer
        Dim fTradeUnionPercOrdinal As Integer
        Dim fParticipationOrdinal As Integer
        Dim fStampFeeOrdinal As Integer
        Dim fEmployeeSocialOrdinal As Integer
        Dim fEmployerSocialOrdinal As Integer
        Dim fEmployerPercOrdinal As Integer
        Dim fEmployerSummOrdinal As Integer
        Dim fSocCardNumOrdinal As Integer
        Dim fInOrderNumOrdinal As Integer
        Dim fOffOrderNumOrdinal As Integer


        ''' <summary>
        ''' Address, education, military service and family member ordinals all map to plain columns
        ''' of EMPLOYEES that come in through E.*.
        ''' </summary>
        Dim fRegPlaceOrdinal As Integer
        Dim fRegion1Ordinal As Integer
        Dim fCommune1Ordinal As Integer
        Dim fCity1Ordinal As Integer
        Dim fStreet1Ordinal As Integer
        Dim fHouse1Ordinal As Integer
        Dim fApartment1Ordinal As Integer
        Dim fRegSameStayOrdinal As Integer
        Dim fStayPlaceOrdinal As Integer
        Dim fCountry2Ordinal As Integer
        Dim fRegion2Ordinal As Integer
        Dim fCommune2Ordinal As Integer
        Dim fCity2Ordinal As Integer
        Dim fLocalityOrdinal As Integer
        Dim fStreet2Ordinal As Integer
        Dim fHouse2Ordinal As Integer
        Dim fApartment2Ordinal As Integer

        Dim fAddressLine1Ordinal As Integer
        Dim fAddressLine2Ordinal As Integer
        Dim fAddressLine3Ordinal As Integer
        Dim fPostalNumberOrdinal As Integer

        Dim fEmployeeLanguagesOrdinal As Integer
        Dim fEducationOrdinal As Integer
        Dim fInstituteOrdinal As Integer
        Dim fEduBeginDateOrdinal As Integer
        Dim fEduEndDateOrdinal As Integer
        Dim fEduCertificateNumberOrdinal As Integer

        Dim fMilitaryServiceOrdinal As Integer
        Dim fMilitaryServiceBeginDateOrdinal As Integer
        Dim fMilitaryServiceEndDateOrdinal As Integer

        Dim fFamilyMember1Ordinal As Integer
        Dim fFamilyMemberFullName1Ordinal As Integer
        Dim fFamilyMember2Ordinal As Integer
        Dim fFamilyMemberFullName2Ordinal As Integer
        Dim fFamilyMember3Ordinal As Integer
        Dim fFamilyMemberFullName3Ordinal As Integer
        Dim fFamilyMember4Ordinal As Integer
        Dim fFamilyMemberFullName4Ordinal As Integer

        ''' <summary>
        ''' These two point at columns produced by the outer joins to the change log. They are
        ''' DBNull for an employee with no log entry.
        ''' </summary>
        Dim fChangeDateOrdinal As Integer
        Dim fUserIdOrdinal As Integer

        ''' <summary>
        ''' fBody holds the text that goes to the row's Body, the column the constructor registers
        ''' as the XML extension column. fImageLen holds the computed image length, not the image
        ''' itself.
        ''' </summary>
        Dim fBodyOrdinal As Integer
        Private fImageLenOrdinal As Integer


        'Handle Table Relations
        Dim WGContracts As New Dictionary(Of String, String)
        ''' <summary>
        ''' Sex code to caption, filled once in the constructor and used to set SexCaption for each
        ''' row.
        ''' </summary>
        Dim mSexTypes As New Dictionary(Of String, String)
        Dim mDtpLocations As LocationDataProvider

        ''' <summary>
        ''' Both lookup dictionaries are filled once here, so directory changes made later are not
        ''' seen by this instance. Dictionary.Add throws ArgumentException if a directory returns
        ''' the same code twice.
        ''' </summary>
        Friend Sub New(ByVal BOS As BusinessObjectsServer)
            MyBase.New(BOS)

            ' Every wage contract code and caption goes into WGContracts, which
            ' ProcessDataReaderRow uses to turn a row's contract code into a caption.
            Dim DtpWG As WGContractsDataProvider = BOS.Data.GetWGContractsDataProviderInnerDir(True)
            For Each WGContractPair In DtpWG.Execute()
                WGContracts.Add(WGContractPair.Code, WGContractPair.Caption)
            Next
            Dim DtpSex As New SexDataProvider(BOS)
            For Each SexClassificatorRow In DtpSex.Execute()
                mSexTypes.Add(SexClassificatorRow.Code, SexClassificatorRow.Caption)
            Next
            ' Rows created in ProcessDataReaderRow are built on this schema. That schema is the
            ' EmployeesRow type extended with the columns of the "Employee" document extension
            ' definition, stored through the "Body" column.
            Schema = New QuataVik.Core.MetaData.ExtendableRowSchema(GetType(EmployeesRow))
            Schema.AddXMLColumns(BOS.MetaDataInfo.GetDocumentExtensionDefinition("Employee"),
                          "Body", "")

        End Sub

        ''' <summary>
        ''' The list query has no key, so the CTE and the outer query cover all employees and the
        ''' result is sorted by code.
        ''' </summary>
        Protected Overrides Function MakeSQLCommand() As SqlClient.SqlCommand
            Return InnerMakeUpdatedSQLCommand()
        End Function

        ''' <summary>
        ''' Refreshes a single employee. Key must be a boxed Int32 because
        ''' InnerMakeUpdatedSQLCommand casts it with DirectCast.
        ''' </summary>
        Protected Overrides Function MakeUpdatedSQLCommand(ByVal Key As Object) As SqlClient.SqlCommand
            Return InnerMakeUpdatedSQLCommand(Key)
        End Function

        ''' <summary>
        ''' The MAXLOG CTE finds, for each employee item in DIRSLOG, the latest fDATE under the
        ''' employee log ID. The outer query then joins back to DIRSLOG on item and that date to get
        ''' the user who made the last change. Lookup tables are joined with LEFT OUTER JOIN and
        ''' isnull, so an employee with no matching position, department, profession or partner is
        ''' still returned, with '' captions.
        ''' </summary>
        Private Function InnerMakeUpdatedSQLCommand(Optional ByVal Key As Object = Nothing) As SqlClient.SqlCommand
            Dim Command As New SqlClient.SqlCommand
            With Command
                .Connection = BOS.Connection
                ' The log ID enum is inlined as a number, while the employee key travels only as
                ' the @EmplID parameter. With a key, the CTE is narrowed to that one item before
                ' grouping.
                .CommandText = " WITH MAXLOG AS " _
                & "    ( " _
                & "    SELECT MAX(fDATE) AS fMAXDATE, fITEMID " _
                & "    FROM DIRSLOG " _
                & "    WHERE fID = " & CByte(DirectoriesLogID.Employee) _
                                        & If(Key IsNot Nothing, " AND fITEMID = @EmplID ", "") _
                & "    GROUP BY fITEMID " _
                & "    )" _
                & "  SELECT DISTINCT  " _
                & "  E.*, cast(DATALENGTH(E.fIMAGE) AS int) AS fIMAGELEN" _
                & " , isnull(P.fCAPTION, '') AS PfCAPTION" _
                & " , isnull(D.fCAPTION, '') AS DfCAPTION" _
                & " , isnull(PR.fCAPTION, '') AS PRfCAPTION" _
                & " , isnull(PART.fCAPTION, '') AS PARTNERfCAPTION " _
                & ", isnull(PART.fPARTCODE, '') AS PARTNERfCODE " _
                & ", MAXLOG.fMAXDATE AS fCHANGEDATE, L.fUSERID " _
                & " FROM EMPLOYEES AS E  " _
                           & "  LEFT OUTER JOIN POSITIONS AS P " _
                           & "                ON P.fCODE = E.fPOSITION  " _
                           & "  LEFT OUTER JOIN DEPARTMENTS AS D " _
                           & "                ON D.fCODE = E.fDEPARTMENT  " _
                           & "  LEFT OUTER JOIN PROFESSIONS AS PR " _
                           & "                ON PR.fCODE = E.fPROFESSION  " _
                           & "  LEFT OUTER JOIN PARTNERS AS PART " _
                           & "                ON E.fPARTID = PART.fPARTID  " _
                           & "  LEFT OUTER JOIN MAXLOG " _
                           & "                ON E.fEMPLID = MAXLOG.fITEMID  " _
                           & "  LEFT OUTER JOIN DIRSLOG AS L " _
                           & "                ON L.fITEMID = MAXLOG.fITEMID AND L.fDATE = MAXLOG.fMAXDATE " _
                           & "                AND L.fID = " & CByte(DirectoriesLogID.Employee) & " "
                ' The WHERE goes straight after the last ON clause, which ends with a space, so
                ' the text stays valid SQL. It filters the employee itself, while the CTE filter
                ' only narrows the log rows.
                If Key IsNot Nothing Then .CommandText &= " WHERE E.fEMPLID = @EmplID "

                ' DirectCast accepts only a boxed Integer. A Long, Short or string key throws
                ' InvalidCastException here, before any SQL runs.
                If Key IsNot Nothing Then .Parameters.Add("@EmplID", SqlDbType.Int).Value = DirectCast(Key, System.Int32)
                ' Ordering is applied only to the full list, because a keyed query returns at most
                ' one employee's records.
                If Key Is Nothing Then .CommandText &= " ORDER BY E.fEMPLCODE "
            End With

            Return Command
        End Function

#Region "Fill Rows"
        ''' <summary>
        ''' GetOrdinal throws IndexOutOfRangeException for a name the result does not have. So
        ''' renaming a column or alias in InnerMakeUpdatedSQLCommand must be matched here, and every
        ''' name looked up must exist in EMPLOYEES or in the query's aliases.
        ''' </summary>
        Protected Overrides Sub BeforeFillRows(ByVal reader As System.Data.SqlClient.SqlDataReader)
            With reader
                fEmplIDOrdinal = .GetOrdinal("fEMPLID")
                fEmplCodeOrdinal = .GetOrdinal("fEMPLCODE")
                ' fCAPTION is the employee's own caption from E.*. The joined captions are read by
                ' their aliases DfCAPTION, PfCAPTION, PRfCAPTION and PARTNERfCAPTION, which keeps
                ' them from clashing with it.
                fCaptionOrdinal = .GetOrdinal("fCAPTION")
                fDepartmentCodeOrdinal = .GetOrdinal("fDEPARTMENT")
                fDepartmentOrdinal = .GetOrdinal("DfCAPTION")
                fPositionCodeOrdinal = .GetOrdinal("fPOSITION")
                fPositionOrdinal = .GetOrdinal("PfCAPTION")
                fPositionStartOrdinal = .GetOrdinal("fPOSITIONSTART")
                fWgContractOrdinal = .GetOrdinal("fWGCONTRACT")
                fDateOnOrdinal = .GetOrdinal("fDATEON")
                fDateOffOrdinal = .GetOrdinal("fDATEOFF")
                fBirthdayOrdinal = .GetOrdinal("fBIRTHDAY")
                fSexOrdinal = .GetOrdinal("fSEX")
                fPhoneOrdinal = .GetOrdinal("fPHONE")
                fMobilePhoneOrdinal = .GetOrdinal("fMOBILEPHONE")
                fIdDocTypeOrdinal = .GetOrdinal("fIDDOCTYPE")
                fEmailOrdinal = .GetOrdinal("fEMAIL")
                fPassportOrdinal = .GetOrdinal("fPASSPORT")
                fGiveDateOrdinal = .GetOrdinal("fGIVEDATE")
                fGivenByOrdinal = .GetOrdinal("fGIVEBY")
                fNationalityOrdinal = .GetOrdinal("fNATIONALITY")
                fOtherDocNumOrdinal = .GetOrdinal("fOTHERDOCNUM")
                fDepositAccOrdinal = .GetOrdinal("fDEPOSITACC")
                fProfessionCodeOrdinal = .GetOrdinal("fPROFESSION")
                fProfessionOrdinal = .GetOrdinal("PRfCAPTION")
                fResidentOrdinal = .GetOrdinal("fRESIDENT")
                fIncomeTaxOrdinal = .GetOrdinal("fINCOMETAX")
                fSalaryAccOrdinal = .GetOrdinal("fSALARYACC")
                fPartIDOrdinal = .GetOrdinal("fPARTID")
                ' PARTNERfCODE and PARTNERfCAPTION come from the partner join and are '' when
                ' fPARTID has no partner.
                fPartCodeOrdinal = .GetOrdinal("PARTNERfCODE")
                fPartNameOrdinal = .GetOrdinal("PARTNERfCAPTION")
                fTradeUnionPercOrdinal = .GetOrdinal("fTRADEUNIONPERC")
                fParticipationOrdinal = .GetOrdinal("fPARTICIPATION")
                fStampFeeOrdinal = .GetOrdinal("fSTAMPFEE")
                fEmployeeSocialOrdinal = .GetOrdinal("fEMPLOYEESOCIAL")
                fEmployerSocialOrdinal = .GetOrdinal("fEMPLOYERSOCIAL")
                fEmployerPercOrdinal = .GetOrdinal("fEMPLOYERPERC")
                fEmployerSummOrdinal = .GetOrdinal("fEMPLOYERSUMM")
                fInOrderNumOrdinal = .GetOrdinal("fINORDERNUM")
                fSocCardNumOrdinal = .GetOrdinal("fSOCCARDNUM")
                fOffOrderNumOrdinal = .GetOrdinal("fOFFORDERNUM")

                fRegPlaceOrdinal = .GetOrdinal("fREGPLACE")
                fRegion1Ordinal = .GetOrdinal("fREGION1")
                fCommune1Ordinal = .GetOrdinal("fCOMMUNE1")
                fCity1Ordinal = .GetOrdinal("fCITY1")
                fStreet1Ordinal = .GetOrdinal("fSTREET1")
                fHouse1Ordinal = .GetOrdinal("fHOUSE1")
                fApartment1Ordinal = .GetOrdinal("fAPT1")
                fRegSameStayOrdinal = .GetOrdinal("fREGSAMESTAY")
                fStayPlaceOrdinal = .GetOrdinal("fSTAYPLACE")
                fCountry2Ordinal = .GetOrdinal("fCOUNTRY2")
                fRegion2Ordinal = .GetOrdinal("fREGION2")
                fCommune2Ordinal = .GetOrdinal("fCOMMUNE2")
                fCity2Ordinal = .GetOrdinal("fCITY2")
                fLocalityOrdinal = .GetOrdinal("fLOCALITY")
                fStreet2Ordinal = .GetOrdinal("fSTREET2")
                fHouse2Ordinal = .GetOrdinal("fHOUSE2")
                fApartment2Ordinal = .GetOrdinal("fAPT2")
                fAddressLine1Ordinal = .GetOrdinal("fADDRESSLINE1")
                fAddressLine2Ordinal = .GetOrdinal("fADDRESSLINE2")
                fAddressLine3Ordinal = .GetOrdinal("fADDRESSLINE3")
                fPostalNumberOrdinal = .GetOrdinal("fPOSTALNUMBER")

                fEmployeeLanguagesOrdinal = .GetOrdinal("fEMPLOYEELANGUAGES")
                fEducationOrdinal = .GetOrdinal("fEDUCATION")
                fInstituteOrdinal = .GetOrdinal("fINSTITUTE")
                fEduBeginDateOrdinal = .GetOrdinal("fEDUBEGINDATE")
                fEduEndDateOrdinal = .GetOrdinal("fEDUENDDATE")
                fEduCertificateNumberOrdinal = .GetOrdinal("fEDUCERTIFICATENUMBER")

                fMilitaryServiceOrdinal = .GetOrdinal("fMILITARYSERVICE")
                fMilitaryServiceBeginDateOrdinal = .GetOrdinal("fMILITARYSERVICEBEGINDATE")
                fMilitaryServiceEndDateOrdinal = .GetOrdinal("fMILITARYSERVICEENDDATE")

                fFamilyMember1Ordinal = .GetOrdinal("fFAMILYMEMBER1")
                fFamilyMemberFullName1Ordinal = .GetOrdinal("fFAMILYMEMBERFULLNAME1")
                fFamilyMember2Ordinal = .GetOrdinal("fFAMILYMEMBER2")
                fFamilyMemberFullName2Ordinal = .GetOrdinal("fFAMILYMEMBERFULLNAME2")
                fFamilyMember3Ordinal = .GetOrdinal("fFAMILYMEMBER3")
                fFamilyMemberFullName3Ordinal = .GetOrdinal("fFAMILYMEMBERFULLNAME3")
                fFamilyMember4Ordinal = .GetOrdinal("fFAMILYMEMBER4")
                fFamilyMemberFullName4Ordinal = .GetOrdinal("fFAMILYMEMBERFULLNAME4")

                ' fCHANGEDATE is MAXLOG.fMAXDATE and fUSERID comes from the DIRSLOG row with that
                ' date. Both are null when the employee has never been logged.
                fChangeDateOrdinal = .GetOrdinal("fCHANGEDATE")
                fUserIdOrdinal = .GetOrdinal("fUSERID")
                fBodyOrdinal = .GetOrdinal("fBODY")
                ' fIMAGELEN is cast to int in the query, which is what lets ProcessDataReaderRow
                ' read it with GetInt32 even when DATALENGTH returns bigint for max-length
                ' columns.
                fImageLenOrdinal = .GetOrdinal("fIMAGELEN")
            End With
        End Sub

        ''' <summary>
        ''' Builds one EmployeesRow per reader record and hands it to AddRow. Plain string, boolean
        ''' and integer columns are read without a DBNull check, so a NULL in any of them makes the
        ''' Get call throw. Only the date columns, image length, user, change date and body are
        ''' checked for null.
        ''' </summary>
        Protected Overrides Sub ProcessDataReaderRow(ByVal reader As System.Data.SqlClient.SqlDataReader)
            Dim Row As New EmployeesRow(Schema)
            With Row
                .EmployeeID = reader.GetInt32(fEmplIDOrdinal)
                .EmployeeCode = reader.GetString(fEmplCodeOrdinal)
                .Caption = reader.GetString(fCaptionOrdinal)
                .DepartmentCode = reader.GetString(fDepartmentCodeOrdinal)
                .Department = reader.GetString(fDepartmentOrdinal)
                .PositionCode = reader.GetString(fPositionCodeOrdinal)
                .Position = reader.GetString(fPositionOrdinal)
                .WgContractCode = reader.GetString(fWgContractOrdinal)
                ' A contract code missing from WGContracts, such as one added after this provider
                ' was built, leaves WgContractCaption at the row's default instead of throwing.
                If WGContracts.ContainsKey(.WgContractCode) Then .WgContractCaption = WGContracts(.WgContractCode)
                ' A NULL date assigns Nothing, which is the default value of the property's type.
                ' The same pattern repeats for each nullable date below.
                If reader.IsDBNull(fPositionStartOrdinal) Then
                    .DatePositionStart = Nothing
                Else
                    .DatePositionStart = reader.GetDateTime(fPositionStartOrdinal)
                End If
                If reader.IsDBNull(fDateOnOrdinal) Then
                    .DateOn = Nothing
                Else
                    .DateOn = reader.GetDateTime(fDateOnOrdinal)
                End If
                If reader.IsDBNull(fDateOffOrdinal) Then
                    .DateOff = Nothing
                Else
                    .DateOff = reader.GetDateTime(fDateOffOrdinal)
                End If
                If reader.IsDBNull(fBirthdayOrdinal) Then
                    .Birthday = Nothing
                Else
                    .Birthday = reader.GetDateTime(fBirthdayOrdinal)
                End If
                ' An empty or whitespace sex code skips the lookup. An unknown code also leaves
                ' SexCaption unset.
                .Sex = reader.GetString(fSexOrdinal)
                If Not String.IsNullOrWhiteSpace(.Sex) AndAlso mSexTypes.ContainsKey(.Sex) Then .SexCaption = mSexTypes(.Sex)
                .Phone = reader.GetString(fPhoneOrdinal)
                .MobilePhone = reader.GetString(fMobilePhoneOrdinal)
                .IDDocType = reader.GetString(fIdDocTypeOrdinal)
                .Email = reader.GetString(fEmailOrdinal)
                .Passport = reader.GetString(fPassportOrdinal)
                If reader.IsDBNull(fGiveDateOrdinal) Then
                    .GiveDate = Nothing
                Else
                    .GiveDate = reader.GetDateTime(fGiveDateOrdinal)
                End If
                .GivenBy = reader.GetString(fGivenByOrdinal)
                .Nationality = reader.GetString(fNationalityOrdinal)
                .OtherDocNum = reader.GetString(fOtherDocNumOrdinal)
                .DepositAcc = reader.GetString(fDepositAccOrdinal)
                .ProfessionCode = reader.GetString(fProfessionCodeOrdinal)
                .Profession = reader.GetString(fProfessionOrdinal)
                ' GetBoolean requires these to be bit columns, and GetInt32 for fPARTID requires
                ' an int column.
                .Resident = reader.GetBoolean(fResidentOrdinal)
                .IncomeTax = reader.GetBoolean(fIncomeTaxOrdinal)
                .SalaryAcc = reader.GetString(fSalaryAccOrdinal)
                ' PartnerCode and PartnerName come from the isnull-wrapped join columns, so a
                ' PartnerID with no partner row gives two empty strings.
                .PartnerID = reader.GetInt32(fPartIDOrdinal)
                .PartnerCode = reader.GetString(fPartCodeOrdinal)
                .PartnerName = reader.GetString(fPartNameOrdinal)

                .EmployeeSocial = reader.GetBoolean(fEmployeeSocialOrdinal)
                .EmployerSocial = reader.GetBoolean(fEmployerSocialOrdinal)
                .SocCardNum = reader.GetString(fSocCardNumOrdinal)
                .InOrderNum = reader.GetString(fInOrderNumOrdinal)
                .OffOrderNum = reader.GetString(fOffOrderNumOrdinal)
                ' StayPlace, RegPlace and RegSameStay are read as booleans, while the address
                ' parts next to them are strings.
                .StayPlace = reader.GetBoolean(fStayPlaceOrdinal)
                .Region1 = reader.GetString(fRegion1Ordinal)
                .Commune1 = reader.GetString(fCommune1Ordinal)
                .City1 = reader.GetString(fCity1Ordinal)
                .Street1 = reader.GetString(fStreet1Ordinal)
                .House1 = reader.GetString(fHouse1Ordinal)
                .Apartment1 = reader.GetString(fApartment1Ordinal)
                .RegPlace = reader.GetBoolean(fRegPlaceOrdinal)
                .RegSameStay = reader.GetBoolean(fRegSameStayOrdinal)
                .Country2 = reader.GetString(fCountry2Ordinal)
                .Region2 = reader.GetString(fRegion2Ordinal)
                .Commune2 = reader.GetString(fCommune2Ordinal)
                .City2 = reader.GetString(fCity2Ordinal)
                .Locality = reader.GetString(fLocalityOrdinal)
                .Street2 = reader.GetString(fStreet2Ordinal)
                .House2 = reader.GetString(fHouse2Ordinal)
                .Apartment2 = reader.GetString(fApartment2Ordinal)
                .AddressLine1 = reader.GetString(fAddressLine1Ordinal)
                .AddressLine2 = reader.GetString(fAddressLine2Ordinal)
                .AddressLine3 = reader.GetString(fAddressLine3Ordinal)
                .PostalNumber = reader.GetString(fPostalNumberOrdinal)
                .EmployeeLanguages = reader.GetString(fEmployeeLanguagesOrdinal)
                .Education = reader.GetString(fEducationOrdinal)
                .Institute = reader.GetString(fInstituteOrdinal)
                ' The education and military service dates follow the same NULL-to-Nothing rule as
                ' the employment dates above.
                If reader.IsDBNull(fEduBeginDateOrdinal) Then
                    .EduBeginDate = Nothing
                Else
                    .EduBeginDate = reader.GetDateTime(fEduBeginDateOrdinal)
                End If
                If reader.IsDBNull(fEduEndDateOrdinal) Then
                    .EduEndDate = Nothing
                Else
                    .EduEndDate = reader.GetDateTime(fEduEndDateOrdinal)
                End If
                .EduCertificateNumber = reader.GetString(fEduCertificateNumberOrdinal)
                .MilitaryService = reader.GetString(fMilitaryServiceOrdinal)
                If reader.IsDBNull(fMilitaryServiceBeginDateOrdinal) Then
                    .MilitaryServiceBeginDate = Nothing
                Else
                    .MilitaryServiceBeginDate = reader.GetDateTime(fMilitaryServiceBeginDateOrdinal)
                End If
                If reader.IsDBNull(fMilitaryServiceEndDateOrdinal) Then
                    .MilitaryServiceEndDate = Nothing
                Else
                    .MilitaryServiceEndDate = reader.GetDateTime(fMilitaryServiceEndDateOrdinal)
                End If
                .FamilyMember1 = reader.GetString(fFamilyMember1Ordinal)
                .FamilyMemberFullName1 = reader.GetString(fFamilyMemberFullName1Ordinal)
                .FamilyMember2 = reader.GetString(fFamilyMember2Ordinal)
                .FamilyMemberFullName2 = reader.GetString(fFamilyMemberFullName2Ordinal)
                .FamilyMember3 = reader.GetString(fFamilyMember3Ordinal)
                .FamilyMemberFullName3 = reader.GetString(fFamilyMemberFullName3Ordinal)
                .FamilyMember4 = reader.GetString(fFamilyMember4Ordinal)
                .FamilyMemberFullName4 = reader.GetString(fFamilyMemberFullName4Ordinal)
                ' ImageExists is true only for a stored image with at least one byte. A NULL image
                ' gives a NULL length, so it is false; an empty image gives 0, so it is false; a
                ' 2048-byte image gives 2048, so it is true.
                If Not reader.IsDBNull(fImageLenOrdinal) AndAlso reader.GetInt32(fImageLenOrdinal) > 0 Then
                    .ImageExists = True
                Else
                    .ImageExists = False
                End If
                ' GetInt16 means fUSERID must be a smallint. The name comes from the cached Users
                ' table, and an id missing from the cache gives "". With no log entry, UserName is
                ' not assigned at all.
                If Not reader.IsDBNull(fUserIdOrdinal) Then
                    Dim drUsers As UsersRow = BOS.Cache.Users.Item(reader.GetInt16(fUserIdOrdinal))
                    .UserName = If(drUsers Is Nothing, "", drUsers.Name)
                End If
                ' With no log entry, ChangeDate keeps whatever default EmployeesRow gives it.
                If Not reader.IsDBNull(fChangeDateOrdinal) Then .ChangeDate = reader.GetDateTime(fChangeDateOrdinal)

                ' A NULL body leaves the row's Body unset rather than set to an empty string.
                If Not reader.IsDBNull(fBodyOrdinal) Then
                    .Body = reader.GetString(fBodyOrdinal)
                End If
            End With
            ' Every record becomes a row. Duplicates that DISTINCT does not merge, such as two log
            ' entries with the same latest date but different users, each produce their own row
            ' here.
            AddRow(Row)
        End Sub
#End Region

    End Class
End Namespace
