' Builds the rows of the employee-list report. MakeSQLCommand chooses one of two queries from the
' list type, the HR-system flag, the optional date and the contract filter. BeforeFillRows caches
' the reader's column positions, and ProcessDataReaderRow turns each record into a
' WRepEmplListRow, adding captions from lookup tables. When the HR system is on and a date is
' given, AfterFillRows then overwrites department, position, hire and dismissal data with values
' as of that date. bUseHRSystem and EmplListType together decide which columns the query returns,
' so every step must apply the same test to them.
Option Explicit On
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.DirectoriesInner
Imports QuataVik.Core.DirectoriesInner

Namespace Reports

    ''' <summary>
    ''' Rows are built against the extendable Schema set in the constructor, so the Employee
    ''' extension fields stored in Body travel with each WRepEmplListRow.
    ''' </summary>
    Public Class WRepEmplListDataProvider
        Inherits DataProviderBase(Of WRepEmplListRow, BusinessObjectsServer)

        Private _EmplListType As String
        Private _EmplListDate As Date?
        Private _ContractType As String

        ''' <summary>
        ''' Selects which employees are listed. The plain query filters as follows: "1" adds no
        ''' filter, "2" keeps rows without fDATEOFF, "3" keeps rows with fDATEOFF, "4" keeps
        ''' employees in service on EmplListDate, and any other value adds no filter. With the HR
        ''' system on, every value except "1" uses the history-based query instead, where "3" works
        ''' from the position history and the rest from the department history.
        ''' </summary>
        Public Property EmplListType() As String
            Get
                Return _EmplListType
            End Get
            Set(ByVal value As String)
                _EmplListType = value
            End Set
        End Property

        Public Property EmplListDate() As Date?
            Get
                Return _EmplListDate
            End Get
            Set(ByVal value As Date?)
                _EmplListDate = value
            End Set
        End Property

        ''' <summary>
        ''' Optional one-character contract code. A blank or whitespace value means no contract
        ''' filter; otherwise only employees whose fWGCONTRACT equals it are returned.
        ''' </summary>
        Public Property ContractType() As String
            Get
                Return _ContractType
            End Get
            Set(ByVal value As String)
                _ContractType = value
            End Set
        End Property

        ''' <summary>
        ''' Column positions resolved by BeforeFillRows for the current result set, so
        ''' ProcessDataReaderRow can read by index. The department, position and hire/dismissal
        ''' positions are not resolved for the history query, because those columns are not read
        ''' then.
        ''' </summary>
        Private fEmplIDOrdinal As Integer
        Private fEmplCodeOrdinal As Integer
        Private fEmplNameOrdinal As Integer
        Private fDepartmentCodeOrdinal As Integer
        Private fDepartmentOrdinal As Integer
        Private fPositionCodeOrdinal As Integer
        Private fPositionOrdinal As Integer
        Private fPositionStartOrdinal As Integer
        Private fWgContractOrdinal As Integer
        Private fDateOnOrdinal As Integer
        Private fInOrderNumOrdinal As Integer
        Private fDateOffOrdinal As Integer
        Private fOffOrderNumOrdinal As Integer
        Private fBirthdayOrdinal As Integer
        Private fSexOrdinal As Integer
        Private fPhoneOrdinal As Integer
        Private fMobilePhoneOrdinal As Integer
        Private fEMailOrdinal As Integer
        Private fPassportOrdinal As Integer
        Private fGiveDateOrdinal As Integer
        Private fGivenByOrdinal As Integer
        Private fSettlAccOrdinal As Integer
        Private fProfessionCodeOrdinal As Integer
        Private fProfessionOrdinal As Integer
        Private fWGSyntAccOrdinal As Integer
        Private fSocCardNumOrdinal As Integer
        Private fRegion1Ordinal As Integer
        Private fCommune1Ordinal As Integer
        Private fCity1Ordinal As Integer
        Private fStreet1Ordinal As Integer
        Private fHouse1Ordinal As Integer
        Private fApt1Ordinal As Integer
        Private fCountry2Ordinal As Integer
        Private fRegion2Ordinal As Integer
        Private fCommune2Ordinal As Integer
        Private fCity2Ordinal As Integer
        Private fStreet2Ordinal As Integer
        Private fHouse2Ordinal As Integer
        Private fApt2Ordinal As Integer
        Private fOtherDocNumOrdinal As Integer
        Private fImageLenOrdinal As Integer
        Private fBodyOrdinal As Integer
        Private fOrderNumOrdinal As Integer
        ''' <summary>
        ''' Contract code-to-caption lookup, executed once in the constructor and used to fill
        ''' ContractTypeCaption.
        ''' </summary>
        Private mWGContracts As WGContractsDataProvider

        ''' <summary>
        ''' Maps locality code to caption; rebuilt on each MakeSQLCommand call and used to turn
        ''' region and commune codes into names.
        ''' </summary>
        Private mWGLocations As Dictionary(Of String, String) = New Dictionary(Of String, String)
        ''' <summary>
        ''' Country code to caption; MakeSQLCommand replaces this initial empty dictionary with the
        ''' COUNTRIES cache dictionary.
        ''' </summary>
        Private mWGCountries As Dictionary(Of String, String) = New Dictionary(Of String, String)
        ''' <summary>
        ''' Sex code-to-caption lookup, loaded once in the constructor and used for SexCaption.
        ''' </summary>
        Private mSexTypes As SexDataProvider

        ''' <summary>
        ''' Executing the contract and sex lookups here lets every row get its caption without extra
        ''' queries. The HR flag is read only once, so a later change to WgUseHRSystem affects only
        ''' new providers. The schema is replaced with an extendable one that carries the XML
        ''' columns of the Employee document extension held in Body, which ProcessDataReaderRow
        ''' fills from fBODY.
        ''' </summary>
        Public Sub New(ByVal BOS As BusinessObjectsServer)
            MyBase.New(BOS)
            mWGContracts = BOS.Data.GetWGContractsDataProviderInnerDir(True)
            Me.mWGContracts.Execute(Nothing)
            mSexTypes = New SexDataProvider(BOS)
            mSexTypes.Execute(Nothing)
            bUseHRSystem = BOS.Params.WgUseHRSystem
            MyBase.Schema = New QuataVik.Core.MetaData.ExtendableRowSchema(GetType(WRepEmplListRow))
            Schema.AddXMLColumns(BOS.MetaDataInfo.GetDocumentExtensionDefinition("Employee"), "Body", "")
        End Sub

        ''' <summary>
        ''' First refreshes the lookups used while reading rows, then builds the command. The
        ''' history query is used when the HR system is on and the list type is not "1"; otherwise a
        ''' direct query over EMPLOYEES with caption joins is used. Both share the contract filter
        ''' and the ordering by department, then employee code.
        ''' </summary>
        Protected Overrides Function MakeSQLCommand() As System.Data.SqlClient.SqlCommand
            Dim lst As List(Of LocationRow) = BOS.Data.GetLocalityDataProvider("").Execute(Nothing)
            ' Clear is needed because Dictionary.Add throws on a code left over from an earlier
            ' run, and also throws if the locality list returns the same code twice.
            mWGLocations.Clear()
            For Each LocRow As LocationRow In lst
                mWGLocations.Add(LocRow.Code, LocRow.Caption)
            Next
            ' Refreshed here because AfterFillRows reads current dismissal data from this cache
            ' for list types other than "3".
            BOS.Cache.Employees.ReloadIfNecessary()
            mWGCountries = BOS.Cache.CodeCaptionCache("COUNTRIES").GetDictionary
            Dim cm As New SqlClient.SqlCommand
                With cm
                    Dim TableName As String
                    Dim SQL As String
                    .Connection = BOS.Connection
                    .CommandTimeout = BOS.ReportQueryTimeout
                    ' History path: only employees with a qualifying history record up to @Date
                    ' are listed. Their department, position and hire/dismissal fields are not
                    ' read from this query; AfterFillRows fills them.
                    If bUseHRSystem AndAlso EmplListType <> "1" Then
                        ' Type "3" works from the position history; every other type works from
                        ' the department history.
                        If EmplListType = "3" Then
                            TableName = "WEMPLPOSITIONHI"
                        Else
                            TableName = "WEMPLDEPHI"
                        End If
                        ' EMPLBYDATE holds, for each employee, the latest order date in the chosen
                        ' table up to @Date. An employee with no such record is not listed at all.
                        SQL = "WITH EMPLBYDATE " &
                                " AS " &
                                " (SELECT H.fEMPLID, MAX(H.fORDERDATE) AS ORDERDATE " &
                                "  FROM " & TableName & " AS H "
                        ' For type "3", only records strictly before @Date with an empty trimmed
                        ' position count; the other types take any record on or before @Date.
                        If EmplListType = "3" Then
                            SQL &= " WHERE H.fORDERDATE < @Date  " &
                                    "  AND LTRIM(RTRIM(H.fPOSITION)) = ''  " &
                                    " GROUP BY H.fEMPLID ) "
                        Else
                            SQL &= " WHERE H.fORDERDATE <= @Date " &
                                    " GROUP BY H.fEMPLID) "
                        End If

                        ' Employee columns come from EMPLOYEES joined to the CTE. The department,
                        ' position and date captions of the plain query are not selected, which is
                        ' why BeforeFillRows skips them on this path. DATALENGTH is cast to int so
                        ' GetInt32 can read it, and a null image gives a null length.
                        .CommandText = SQL & " " &
                                " SELECT E.fEMPLCODE, " &
                                        "E.fEMPLID, " &
                                        "E.fCAPTION, " &
                                        "E.fSOCCARDNUM," &
                                        " E.fPOSITION, " &
                                        "E.fDEPARTMENT, " &
                                        "E.fWGCONTRACT, " &
                                        "E.fPROFESSION," &
                                        " isnull( PR.fCAPTION, '') AS PRfCAPTION, " &
                                        "E.fPOSITIONSTART, " &
                                        "E.fSALARYACC, " &
                                        "E.fBIRTHDAY, " &
                                        "E.fSEX, " &
                                        "E.fSOCCARDNUM, " &
                                        "E.fPHONE, " &
                                        "E.fMOBILEPHONE, " &
                                        "E.fEMAIL, " &
                                        "E.fPASSPORT, " &
                                        "E.fDEPOSITACC," &
                                        " E.fREGION1, " &
                                        "E.fCOMMUNE1, " &
                                        "E.fCITY1, " &
                                        "E.fSTREET1, " &
                                        "E.fHOUSE1, " &
                                        "E.fAPT1," &
                                        " E.fCOUNTRY2, " &
                                        "E.fREGION2, " &
                                        "E.fCOMMUNE2, " &
                                        "E.fCITY2, " &
                                        "E.fSTREET2, " &
                                        "E.fHOUSE2, " &
                                        "E.fAPT2," &
                                        " E.fINORDERNUM, " &
                                        "E.fOFFORDERNUM, " &
                                        "E.fGIVEDATE, " &
                                        "E.fGIVEBY, " &
                                        "E.fOTHERDOCNUM," &
                                        " cast(DATALENGTH(E.fIMAGE) AS int) as fIMAGELEN ," &
                                        " IsNull(E.fBODY, '') AS fBODY ," &
                                        " EMPLBYDATE.fEMPLID " &
                                            "  FROM EMPLBYDATE " &
                                            "    INNER JOIN EMPLOYEES AS E " &
                                            "        ON E.fEMPLID = EMPLBYDATE.fEMPLID " &
                                           "LEFT OUTER JOIN PROFESSIONS AS PR " &
                                            "    ON (E.fPROFESSION = PR.fCODE) " &
                                        "  WHERE EMPLBYDATE.fEMPLID NOT IN  "
                        ' The NOT IN subquery is correlated on EMPLBYDATE. It drops an employee
                        ' who has a matching record dated after the CTE's date but still before
                        ' @Date. For type "3", that record must be a department-history entry
                        ' whose linked document has fDOCTYPE 90.
                        If EmplListType = "3" Then
                            .CommandText &= " ( SELECT fEMPLID  FROM  WEMPLDEPHI AS PH" &
                                    "  LEFT JOIN DOCUMENTS AS D " &
                                            "    ON (PH.fISN = D.fISN)  " &
                                        " WHERE (PH.fORDERDATE > EMPLBYDATE.ORDERDATE" &
                                                " AND PH.fORDERDATE < @Date     " &
                                                " AND PH.fEMPLID = EMPLBYDATE.fEMPLID)     " &
                                            "     AND D.fDOCTYPE = " & CByte(90) & " " &
                                        " ) "

                        Else
                            ' For the other types, an employee is dropped when the position
                            ' history holds an empty-position record after the latest department
                            ' date and before @Date.
                            .CommandText &= " ( SELECT fEMPLID  FROM  WEMPLPOSITIONHI AS PH" &
                                        "  WHERE (PH.fORDERDATE > EMPLBYDATE.ORDERDATE" &
                                                " AND PH.fORDERDATE <  @Date    " &
                                                " AND PH.fEMPLID = EMPLBYDATE.fEMPLID)     " &
                                            "     AND LTRIM(RTRIM(PH.fPOSITION)) = ''     " &
                                        " ) "
                        End If
                        ' One @Date parameter serves both the CTE and the subquery. SmallDateTime
                        ' keeps only minute precision, so seconds in EmplListDate are rounded
                        ' away.
                        .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = EmplListDate
                    Else
                        ' Plain path: hire and dismissal dates and department and position
                        ' captions are read directly. LEFT joins make an unknown code give an
                        ' empty caption instead of dropping the employee.
                        .CommandText = " SELECT E.fEMPLCODE, E.fEMPLID, E.fCAPTION ," &
                                " E.fPOSITION, E.fDEPARTMENT, E.fWGCONTRACT, E.fPROFESSION ," &
                                " isnull( PR.fCAPTION, '') AS PRfCAPTION, E.fPOSITIONSTART ," &
                                " E.fDATEON, E.fDATEOFF, E.fSALARYACC," &
                                 " isnull(P.fCAPTION, '') AS PfCAPTION ," &
                                " E.fBIRTHDAY, E.fSEX, E.fSOCCARDNUM ," &
                                " E.fPHONE, E.fMOBILEPHONE, E.fEMAIL, E.fPASSPORT ," &
                                " E.fDEPOSITACC," &
                                " E.fREGION1, E.fCOMMUNE1, E.fCITY1, E.fSTREET1," &
                                        " E.fHOUSE1, E.fAPT1 ," &
                                " E.fCOUNTRY2, E.fREGION2, E.fCOMMUNE2, E.fCITY2," &
                                " E.fSTREET2," &
                                        " E.fHOUSE2, E.fAPT2 ," &
                                " E.fINORDERNUM, E.fOFFORDERNUM, E.fGIVEDATE, E.fGIVEBY,  " &
                                " E.fOTHERDOCNUM ," &
                                        " isnull(D.fCAPTION, '') AS DfCAPTION ," &
                                        " cast(DATALENGTH(E.fIMAGE) AS int) as fIMAGELEN ," &
                                        " IsNull(E.fBODY, '') AS fBODY " &
                                    " FROM EMPLOYEES AS E   " &
                                    " LEFT OUTER JOIN POSITIONS AS P " &
                                        "                ON (E.fPOSITION = P.fCODE)   " &
                                    " LEFT OUTER JOIN PROFESSIONS AS PR " &
                                        "                ON (E.fPROFESSION = PR.fCODE)  " &
                                    "  LEFT JOIN DEPARTMENTS AS D " &
                                        "                ON (D.fCODE = E.fDEPARTMENT) "
                        ' Type "1" adds no WHERE clause, which is why the contract filter below
                        ' starts with WHERE only for "1".
                        Select Case EmplListType
                            Case "1"
                            Case "2"
                                .CommandText &= " WHERE E.fDATEOFF Is Null "
                            Case "3"
                                .CommandText &= " WHERE E.fDATEOFF Is Not Null "
                            Case "4"
                                ' Taken together, the four OR cases mean: hire date missing or
                                ' on/before @Date, and dismissal date missing or on/after @Date.
                                ' For example, an employee hired before @Date and dismissed
                                ' exactly on @Date is still listed.
                                .CommandText &= " WHERE ( (E.fDATEON <= @Date AND E.fDATEOFF Is Null ) " &
                                               "OR (E.fDATEON <= @Date AND E.fDATEOFF >= @Date) " &
                                               "OR (E.fDATEON Is Null  AND E.fDATEOFF >= @Date) " &
                                               "OR (E.fDATEON Is Null  AND E.fDATEOFF Is Null ) " &
                                               "     ) "
                                ' @Date is added only here because type "4" is the only plain
                                ' filter that refers to it.
                                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = EmplListDate
                        End Select
                    End If
                    ' The joining keyword depends on whether a WHERE is already present. The
                    ' history query always has one, and in the plain query types "2" to "4" add
                    ' one while "1" does not.
                    If Not String.IsNullOrWhiteSpace(ContractType) Then
                        .CommandText &= If(EmplListType = "1", " WHERE ", " AND ") & " E.fWGCONTRACT = @ContractType"
                        ' Sized as one character to match the single-letter contract code compared
                        ' against fWGCONTRACT.
                        .Parameters.Add("@ContractType", SqlDbType.Char, 1).Value = ContractType
                    End If
                    ' Groups the report by department, then orders by employee code within each
                    ' department, on both paths.
                    .CommandText &= " ORDER BY E.fDEPARTMENT, E.fEMPLCODE "
                End With
                Return cm
        End Function

        ''' <summary>
        ''' Resolves each needed column position once per result set. The guarded block must use the
        ''' same condition as MakeSQLCommand: the history query has no DfCAPTION, PfCAPTION, fDATEON
        ''' or fDATEOFF, and GetOrdinal throws when a name is missing from the result.
        ''' </summary>
        Protected Overrides Sub BeforeFillRows(ByVal reader As System.Data.SqlClient.SqlDataReader)
            With reader
                ' The history query returns fEMPLID twice, from EMPLOYEES and from the CTE. Both
                ' carry the same value because of the join condition, so either position gives the
                ' same ID.
                fEmplIDOrdinal = .GetOrdinal("fEMPLID")
                fEmplCodeOrdinal = .GetOrdinal("fEMPLCODE")
                fEmplNameOrdinal = .GetOrdinal("fCAPTION")
                If Not bUseHRSystem OrElse EmplListType = "1" Then
                    fDepartmentCodeOrdinal = .GetOrdinal("fDEPARTMENT")
                    fDepartmentOrdinal = .GetOrdinal("DfCAPTION")
                    fPositionCodeOrdinal = .GetOrdinal("fPOSITION")
                    fPositionStartOrdinal = .GetOrdinal("fPOSITIONSTART")
                    fPositionOrdinal = .GetOrdinal("PfCAPTION")
                    fDateOnOrdinal = .GetOrdinal("fDATEON")
                    fInOrderNumOrdinal = .GetOrdinal("fINORDERNUM")
                    fDateOffOrdinal = .GetOrdinal("fDATEOFF")
                    fOffOrderNumOrdinal = .GetOrdinal("fOFFORDERNUM")
                End If
                fWgContractOrdinal = .GetOrdinal("fWGCONTRACT")
                fWGSyntAccOrdinal = .GetOrdinal("fSALARYACC")
                fWgContractOrdinal = .GetOrdinal("fWGCONTRACT")
                fBirthdayOrdinal = .GetOrdinal("fBIRTHDAY")
                fSexOrdinal = .GetOrdinal("fSEX")
                fPhoneOrdinal = .GetOrdinal("fPHONE")
                fMobilePhoneOrdinal = .GetOrdinal("fMOBILEPHONE")
                fEMailOrdinal = .GetOrdinal("fEMAIL")
                fPassportOrdinal = .GetOrdinal("fPASSPORT")
                fGiveDateOrdinal = .GetOrdinal("fGIVEDATE")
                fGivenByOrdinal = .GetOrdinal("fGIVEBY")
                fSettlAccOrdinal = .GetOrdinal("fDEPOSITACC")
                fProfessionCodeOrdinal = .GetOrdinal("fPROFESSION")
                fProfessionOrdinal = .GetOrdinal("PRfCAPTION")
                fSocCardNumOrdinal = .GetOrdinal("fSOCCARDNUM")
                fRegion1Ordinal = .GetOrdinal("fREGION1")
                fCommune1Ordinal = .GetOrdinal("fCOMMUNE1")
                fCity1Ordinal = .GetOrdinal("fCITY1")
                fStreet1Ordinal = .GetOrdinal("fSTREET1")
                fHouse1Ordinal = .GetOrdinal("fHOUSE1")
                fApt1Ordinal = .GetOrdinal("fAPT1")
                fCountry2Ordinal = .GetOrdinal("fCOUNTRY2")
                fRegion2Ordinal = .GetOrdinal("fREGION2")
                fCommune2Ordinal = .GetOrdinal("fCOMMUNE2")
                fCity2Ordinal = .GetOrdinal("fCITY2")
                fStreet2Ordinal = .GetOrdinal("fSTREET2")
                fHouse2Ordinal = .GetOrdinal("fHOUSE2")
                fApt2Ordinal = .GetOrdinal("fAPT2")
                fOtherDocNumOrdinal = .GetOrdinal("fOTHERDOCNUM")
                fImageLenOrdinal = .GetOrdinal("fIMAGELEN")
                fBodyOrdinal = .GetOrdinal("fBODY")
            End With
        End Sub

        ''' <summary>
        ''' Builds one WRepEmplListRow per record. String columns are read with GetString and no
        ''' null check, so they must be non-null in the database; only date columns and the image
        ''' length are tested with IsDBNull. Codes get their captions from lookups loaded in the
        ''' constructor and in MakeSQLCommand.
        ''' </summary>
        Protected Overrides Sub ProcessDataReaderRow(ByVal reader As System.Data.SqlClient.SqlDataReader)
            Dim aRow As New WRepEmplListRow(Schema)
            Dim EmplIDTmp As String
            With aRow
                .EmplID = reader.GetInt32(fEmplIDOrdinal)
                .EmplTabCode = reader.GetString(fEmplCodeOrdinal)
                .EmployeeName = reader.GetString(fEmplNameOrdinal)
                .ContractTypeCode = reader.GetString(fWgContractOrdinal)
                ' The caption comes from the contract lookup executed in the constructor, keyed by
                ' the code just read.
                .ContractTypeCaption = mWGContracts.GetValueByKey(.ContractTypeCode)

                ' Same condition as in BeforeFillRows. On the history path these fields stay at
                ' their defaults here, and AfterFillRows sets them when a date is given.
                If Not bUseHRSystem OrElse EmplListType = "1" Then
                    .DepartmentCode = reader.GetString(fDepartmentCodeOrdinal)
                    .Department = reader.GetString(fDepartmentOrdinal)
                    .Position = reader.GetString(fPositionOrdinal)
                    .PositionCode = reader.GetString(fPositionCodeOrdinal)
                    ' A null column becomes Nothing, so a missing date stays empty instead of
                    ' turning into a default date.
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
                    .InOrderNum = reader.GetString(fInOrderNumOrdinal)
                    If reader.IsDBNull(fDateOffOrdinal) Then
                        .DateOff = Nothing
                    Else
                        .DateOff = reader.GetDateTime(fDateOffOrdinal)
                    End If
                    .OffOrderNum = reader.GetString(fOffOrderNumOrdinal)
                End If

                If reader.IsDBNull(fBirthdayOrdinal) Then
                    .BirthDay = Nothing
                Else
                    .BirthDay = reader.GetDateTime(fBirthdayOrdinal)
                End If
                .Sex = reader.GetString(fSexOrdinal)
                ' The caption is taken from the sex lookup loaded in the constructor, using the
                ' raw code stored in Sex.
                .SexCaption = mSexTypes.GetValueByKey(.Sex)
                .Phone = reader.GetString(fPhoneOrdinal)
                .MobilePhone = reader.GetString(fMobilePhoneOrdinal)
                .EMail = reader.GetString(fEMailOrdinal)
                .Passport = reader.GetString(fPassportOrdinal)
                If reader.IsDBNull(fGiveDateOrdinal) Then
                    .GiveDate = Nothing
                Else
                    .GiveDate = reader.GetDateTime(fGiveDateOrdinal)
                End If
                .GivenBy = reader.GetString(fGivenByOrdinal)
                .SettlAcc = reader.GetString(fSettlAccOrdinal)
                .ProfessionCode = reader.GetString(fProfessionCodeOrdinal)
                .Profession = reader.GetString(fProfessionOrdinal)
                .WGSyntAcc = reader.GetString(fWGSyntAccOrdinal)
                .SocCard = reader.GetString(fSocCardNumOrdinal)
                ' A region or commune code is looked up in mWGLocations only when it is non-blank;
                ' a blank code leaves the field at its default. A code absent from the locality
                ' list makes the dictionary indexer raise KeyNotFoundException.
                EmplIDTmp = reader.GetString(fRegion1Ordinal)
                If Not String.IsNullOrWhiteSpace(EmplIDTmp) Then
                    .Region1 = mWGLocations(EmplIDTmp)
                End If
                ' City names are copied as stored, unlike region and commune, which are codes
                ' translated through the locality dictionary.
                .City1 = reader.GetString(fCity1Ordinal)
                EmplIDTmp = reader.GetString(fCommune1Ordinal)
                If Not String.IsNullOrWhiteSpace(EmplIDTmp) Then
                    .Commune1 = mWGLocations(EmplIDTmp)
                End If
                .Street1 = reader.GetString(fStreet1Ordinal)
                .House1 = reader.GetString(fHouse1Ordinal)
                .Apt1 = reader.GetString(fApt1Ordinal)
                ' The country code follows the same rule against mWGCountries: blank means the
                ' field is left unset, and an unknown code makes the indexer throw.
                EmplIDTmp = reader.GetString(fCountry2Ordinal)
                If Not String.IsNullOrWhiteSpace(EmplIDTmp) Then
                    .Country2 = mWGCountries(EmplIDTmp)
                End If
                .City2 = reader.GetString(fCity2Ordinal)
                EmplIDTmp = reader.GetString(fCommune2Ordinal)
                If Not String.IsNullOrWhiteSpace(EmplIDTmp) Then
                    .Commune2 = mWGLocations(EmplIDTmp)
                End If
                EmplIDTmp = reader.GetString(fRegion2Ordinal)
                If Not String.IsNullOrWhiteSpace(EmplIDTmp) Then
                    .Region2 = mWGLocations(EmplIDTmp)
                End If
                .Street2 = reader.GetString(fStreet2Ordinal)
                .House2 = reader.GetString(fHouse2Ordinal)
                .Apt2 = reader.GetString(fApt2Ordinal)
                .OtherDocNum = reader.GetString(fOtherDocNumOrdinal)
                ' fIMAGELEN is null when no image is stored, so ImageExists is True only when a
                ' stored image has at least one byte.
                If Not reader.IsDBNull(fImageLenOrdinal) AndAlso reader.GetInt32(fImageLenOrdinal) > 0 Then
                    .ImageExists = True
                Else
                    .ImageExists = False
                End If
                ' Both queries wrap fBODY in IsNull, so GetString sees an empty string rather than
                ' a null here.
                .Body = reader.GetString(fBodyOrdinal)
            End With

            ' The finished row is handed to the base provider, which places it in Rows, where
            ' AfterFillRows later revisits it.
            Me.AddRow(aRow)
        End Sub

        ''' <summary>
        ''' When the HR system is on and EmplListDate is set, replaces department, position, hire
        ''' and dismissal data on every collected row with values as of that date. This also happens
        ''' for list type "1", whose query already read those fields. If either condition fails, the
        ''' rows stay exactly as read.
        ''' </summary>
        Protected Overrides Sub AfterFillRows(ByVal callback As RowProcessedCallback)
            If bUseHRSystem Then
                Dim DateToEmplList As Date? = EmplListDate
                If DateToEmplList IsNot Nothing Then
                    ' OrderNum is shared across calls and rows, and it is copied to a row only
                    ' when the date returned alongside it is non-null.
                    Dim OrderNum As String = ""
                    Dim TmpDate As Date?
                    For Each aRow As WRepEmplListRow In Rows
                        ' The department code is always overwritten with the result for the date.
                        ' The caption changes only when that code is found in the DEPARTMENTS
                        ' cache; otherwise Department keeps its earlier value.
                        aRow.DepartmentCode = BOS.CS.GetEmplDepartmentByDate(EmplListDate, aRow.EmplID)
                        Dim Dep As Directories.CodeCaptionPairsRow = BOS.Cache.CodeCaptionCache("DEPARTMENTS").GetRowByCode(aRow.DepartmentCode, True)
                        If Dep IsNot Nothing Then
                            aRow.Department = Dep.Caption
                        End If
                        Dim DateStart As Date?
                        ' The position code is always replaced. DatePositionStart changes only if
                        ' DateStart holds a value after the call, so otherwise the earlier start
                        ' date stays.
                        aRow.PositionCode = BOS.CS.GetEmplPositionByDate(EmplListDate, aRow.EmplID, DateStart)
                        If DateStart IsNot Nothing Then
                            aRow.DatePositionStart = DateStart
                        End If
                        ' Hire date and order number are set together, only when a date is
                        ' returned for EmplListDate.
                        TmpDate = BOS.CS.GetEmplLastDateOnByDate(EmplListDate, aRow.EmplID, OrderNum)
                        If TmpDate IsNot Nothing Then
                            aRow.InOrderNum = OrderNum
                            aRow.DateOn = TmpDate
                        End If
                        ' For type "3", the dismissal comes from BOS.CS for EmplListDate. Other
                        ' types take the current DateOff and OffOrderNum from the employee cache
                        ' refreshed in MakeSQLCommand, and DateOff is cleared when the employee is
                        ' not in that cache.
                        If EmplListType = "3" Then
                            TmpDate = BOS.CS.GetEmplLastDateOffByDate(EmplListDate, aRow.EmplID, OrderNum)
                            If TmpDate IsNot Nothing Then
                                aRow.OffOrderNum = OrderNum
                                aRow.DateOff = TmpDate
                            End If
                        Else
                            Dim ECRow As EmployeesCacheRow = BOS.Cache.Employees.GetEmployeeByID(aRow.EmplID, False)
                            If ECRow Is Nothing Then
                                aRow.DateOff = Nothing
                            Else
                                aRow.DateOff = ECRow.DateOff
                                aRow.OffOrderNum = ECRow.OffOrderNum
                            End If
                        End If
                        ' A blank position code is not looked up, so Position keeps whatever it
                        ' held before.
                        If Not String.IsNullOrWhiteSpace(aRow.PositionCode) Then
                            Dim pos As Directories.CodeCaptionPairsRow = BOS.Cache.CodeCaptionCache("POSITIONS").GetRowByCode(aRow.PositionCode, True)
                            If pos IsNot Nothing Then
                                aRow.Position = pos.Caption
                            End If
                        End If
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' Set once in the constructor from WgUseHRSystem. Together with EmplListType, it selects
        ''' the query and the columns read, and it decides whether AfterFillRows changes anything.
        ''' </summary>
        Private bUseHRSystem As Boolean = False

    End Class

End Namespace
