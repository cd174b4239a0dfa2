' Produces an employee list by list type, optionally filtered by contract type and ordered by
' department and employee code. The constructor loads the contracts directory used to caption
' contract codes and extends the row schema with XML columns from the Employee document extension.
' MakeSQLCommand picks one of two query shapes. When the HR system flag is on and the type is not
' "1", it chooses employees from dated department or position history as of EmplListDate;
' otherwise it reads EMPLOYEES directly with a type-dependent date filter. BeforeFillRows and
' ProcessDataReaderRow read whichever columns that shape returns. In HR mode, AfterFillRows then
' fills department, position and start date as of EmplListDate.
Imports QuataVik.Core
Imports QuataVik.Core.BusinessObjectsServerBase
Imports System.Data.SqlClient

Namespace Reports

    Public Class WEmplListOperDataProvider
        Inherits DataProviderBase(Of WEmplListOperRow, BusinessObjectsServer)

        ''' <summary>
        ''' Executed in the constructor so that ProcessDataReaderRow can look up contract captions
        ''' by code on every row.
        ''' </summary>
        Private mWGContracts As DirectoriesInner.WGContractsDataProvider
        ''' <summary>
        ''' Read once in the constructor; MakeSQLCommand, BeforeFillRows, ProcessDataReaderRow and
        ''' AfterFillRows all branch on it, so they see the same value.
        ''' </summary>
        Private bUseHRSystem As Boolean = False

        ''' <summary>
        ''' Compared against "1" to "4" below; in HR mode "1" still uses the plain EMPLOYEES query.
        ''' </summary>
        Public Property EmplListType As String
        Public Property EmplListDate As Date?

        Public Property ContractType As String

        Sub New(ByVal BOS As BusinessObjectsServer)
            MyBase.New(BOS)
            mWGContracts = BOS.Data().GetWGContractsDataProviderInnerDir(True)
            mWGContracts.Execute()
            bUseHRSystem = BOS.Params().WgUseHRSystem
            ' Columns from the Employee document extension are added to the schema next to the
            ' Body property, and every row built in ProcessDataReaderRow receives this schema.
            Schema = New MetaData.ExtendableRowSchema(GetType(WEmplListOperRow))
            Schema.AddXMLColumns(BOS.MetaDataInfo.GetDocumentExtensionDefinition("Employee"), "Body")


        End Sub

        Protected Overrides Function MakeSQLCommand() As SqlClient.SqlCommand

            ' Refreshed before querying because ProcessDataReaderRow reads DateOff from this cache
            ' for HR-mode rows other than type "3".
            BOS.Cache.Employees().ReloadIfNecessary()

            Dim SQLComm As New SqlClient.SqlCommand()

                With SQLComm

                    .Connection = BOS.Connection()

                    .CommandTimeout = BOS.ReportQueryTimeout

                    ' This condition is the exact negation of the one in BeforeFillRows and
                    ' ProcessDataReaderRow. The query shape chosen here decides which columns
                    ' exist, so the three must change together.
                    If bUseHRSystem AndAlso EmplListType <> "1" Then
                        Dim strHIEmpl As String
                        Dim wTable As String
                        Dim strText As String

                        If EmplListType = "3" Then
                            strHIEmpl = "WEMPLPOSITIONHI"
                        Else
                            strHIEmpl = "WEMPLDEPHI"
                        End If

                        ' The EMPLBYDATE CTE keeps, per employee, the latest order date in the
                        ' chosen history table. For type "3" that is the latest blank-position
                        ' entry before @Date; for other types it is the latest department entry on
                        ' or before @Date. E.g. blank-position entries on day 5 and day 12 with
                        ' @Date on day 30 give ORDERDATE day 12.
                        wTable = "WITH EMPLBYDATE  AS  (" & _
                                 "SELECT " & _
                                    "H.fEMPLID, " & _
                                    "MAX(H.fORDERDATE) AS ORDERDATE " & _
                                  "  FROM " & strHIEmpl & " AS H "

                        If EmplListType = "3" Then
                            wTable &= " WHERE H.fORDERDATE < @Date    AND LTRIM(RTRIM(H.fPOSITION)) = '' " & _
                                "  GROUP BY H.fEMPLID ) "
                        Else
                            wTable &= " WHERE H.fORDERDATE <= @Date " & _
                                " GROUP BY H.fEMPLID) "
                        End If

                        ' The inner join limits the list to employees with such a history entry;
                        ' EMPLBYDATE.fEMPLID repeats E.fEMPLID, so both columns named fEMPLID hold
                        ' the same value.
                        strText = wTable & _
                        "  SELECT E.fEMPLCODE, E.fEMPLID, E.fCAPTION, E.fSOCCARDNUM , E.fPOSITION, E.fDEPARTMENT, E.fWGCONTRACT," & _
                        " E.fDEPOSITACC , E.fPROFESSION, isnull( PR.fCAPTION, '') AS PRfCAPTION ," & _
                        " E.fDATEON, E.fDATEOFF, E.fSALARYACC ," & _
                        " IsNull(E.fBODY, '') AS fBODY" & _
                        " , EMPLBYDATE.fEMPLID, EMPLBYDATE.ORDERDATE " & _
                        "      FROM EMPLBYDATE  " & _
                        "       INNER JOIN EMPLOYEES AS E   " & _
                        "          ON E.fEMPLID = EMPLBYDATE.fEMPLID " & _
                        "   LEFT OUTER JOIN PROFESSIONS AS PR " & _
                        "                 ON (E.fPROFESSION = PR.fCODE)  "

                        strText = strText & _
                                  " WHERE EMPLBYDATE.fEMPLID NOT IN "

                        ' For type "3", a department entry after the clearing order, from a
                        ' document of type DocumentType.HR_OffOrderDoc, removes the employee.
                        If EmplListType = "3" Then
                            strText = strText & _
                            " ( SELECT fEMPLID " & _
                            " FROM  WEMPLDEPHI AS PH   " & _
                            " LEFT JOIN DOCUMENTS AS D " & _
                            " ON (PH.fISN = D.fISN) " & _
                            "  WHERE (PH.fORDERDATE > EMPLBYDATE.ORDERDATE AND PH.fORDERDATE < @Date " & _
                            "     AND PH.fEMPLID = EMPLBYDATE.fEMPLID) " & _
                            "         AND D.fDOCTYPE = " & DocumentType.HR_OffOrderDoc & " " & _
                            " ) "
                        Else
                            ' For other types, a blank-position entry dated after the employee's
                            ' latest department entry and before @Date removes the employee. E.g.
                            ' a department entry on day 12 and a blank position on day 20 drop
                            ' them for @Date day 30, but not for @Date day 15.
                            strText = strText & _
                            " ( SELECT fEMPLID " & _
                            " FROM  WEMPLPOSITIONHI AS PH   " & _
                            " WHERE (PH.fORDERDATE > EMPLBYDATE.ORDERDATE AND PH.fORDERDATE < @Date " & _
                            "    AND PH.fEMPLID = EMPLBYDATE.fEMPLID) " & _
                            "     AND LTRIM(RTRIM(PH.fPOSITION)) = ''  " & _
                            " ) "
                        End If
                        .CommandText = strText
                        ' One @Date parameter serves both the CTE and the NOT IN subquery.
                        .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = EmplListDate
                    Else
                        ' Only this query shape returns PfCAPTION and DfCAPTION; both are
                        ' ISNULL-wrapped, so missing POSITIONS or DEPARTMENTS rows give empty
                        ' captions rather than DBNull.
                        Const wFieldCaptionPosition As String = ", ISNULL(P.fCAPTION,'') AS PfCAPTION "
                        Const wTableCaptionPosition As String = "LEFT OUTER JOIN POSITIONS AS P" & _
                                   "                 ON (E.fPOSITION = P.fCODE) "

                        .CommandText = " SELECT E.fEMPLCODE, E.fEMPLID, E.fCAPTION, E.fSOCCARDNUM , E.fPOSITION, E.fDEPARTMENT, E.fWGCONTRACT," & _
                                    " E.fDEPOSITACC , E.fPROFESSION, isnull( PR.fCAPTION, '') AS PRfCAPTION ," & _
                                    " E.fDATEON, E.fDATEOFF, E.fSALARYACC" & wFieldCaptionPosition & _
                                    ", IsNull(E.fBODY, '') AS fBODY " & _
                                    ", isnull(D.fCAPTION, '') AS DfCAPTION " & _
                                    " FROM EMPLOYEES AS E  " & _
                                    "  " & wTableCaptionPosition & _
                                    "  LEFT OUTER JOIN PROFESSIONS AS PR" & _
                                    "                 ON (E.fPROFESSION = PR.fCODE) " & _
                                    "    LEFT JOIN DEPARTMENTS AS D " & _
                                    "                ON (D.fCODE = E.fDEPARTMENT) "

                        ' Type "1" adds no filter, "2" keeps employees with a null fDATEOFF, "3"
                        ' those with a non-null one, and "4" those whose dates span @Date.
                        Select Case EmplListType

                            Case "2"
                                .CommandText = .CommandText & _
                                               " WHERE E.fDATEOFF Is Null "
                            Case "3"
                                .CommandText = .CommandText & _
                                               " WHERE E.fDATEOFF Is Not Null "
                            Case "4"
                                ' Type "4" treats a null fDATEON or fDATEOFF as open-ended. An
                                ' employee qualifies when the start is on or before @Date and the
                                ' end is on or after it; e.g. fDATEON day 1 with fDATEOFF day 5 is
                                ' excluded for @Date day 10 but included for day 3.
                                .CommandText = .CommandText & _
                                               " WHERE ( (E.fDATEON <= @Date AND E.fDATEOFF Is Null ) OR " & _
                                               "(E.fDATEON <= @Date AND E.fDATEOFF >= @Date) OR " & _
                                               "(E.fDATEON Is Null  AND E.fDATEOFF >= @Date) OR " & _
                                               "(E.fDATEON Is Null  AND E.fDATEOFF Is Null )" & _
                                               "        ) "
                                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = EmplListDate
                        End Select

                    End If

                    ' Choosing between WHERE and AND relies on every branch except type "1" having
                    ' already opened a WHERE clause; in the HR path the type is never "1", so AND
                    ' is used.
                    If Not String.IsNullOrWhiteSpace(ContractType) Then
                        .CommandText = .CommandText & _
             If(EmplListType = "1", " WHERE ", " AND ") & _
             " E.fWGCONTRACT = @ContractType "
                        .Parameters.Add("@ContractType", SqlDbType.Char, 1).Value = ContractType
                    End If
                    ' In HR mode the order follows E.fDEPARTMENT from EMPLOYEES, not the by-date
                    ' department code that AfterFillRows assigns later.
                    .CommandText = .CommandText & _
" ORDER BY E.fDEPARTMENT, E.fEMPLCODE "
                End With
                Return SQLComm

        End Function

        Private fEmplIDOrdinal, fDepartmentCodeOrdinal, fDepartmentOrdinal, fEmplTabCodeOrdinal, _
            fEmployeeNameOrdinal, fPositionCodeOrdinal, fPositionOrdinal, _
            fProfessionCodeOrdinal, fProfessionOrdinal, _
            fSettlementAccOrdinal, fContractTypeOrdinal, _
            fDateOnOrdinal, fDateOffOrdinal, fOrderDateOrdinal, _
            fWGSyntAccOrdinal, fSocCardNumOrdinal, fBodyOrdinal As Integer

        ''' <summary>
        ''' Columns absent from the chosen query shape are not looked up, since GetOrdinal throws
        ''' for an unknown name; in HR mode ORDERDATE is read instead of the department, position
        ''' and date columns.
        ''' </summary>
        Protected Overrides Sub BeforeFillRows(ByVal reader As System.Data.SqlClient.SqlDataReader)

            With reader
                fEmplIDOrdinal = .GetOrdinal("fEMPLID")
                fEmplTabCodeOrdinal = .GetOrdinal("fEMPLCODE")
                fEmployeeNameOrdinal = .GetOrdinal("fCAPTION")
                fProfessionCodeOrdinal = .GetOrdinal("fPROFESSION")
                fProfessionOrdinal = .GetOrdinal("PRfCAPTION")

                If Not bUseHRSystem OrElse EmplListType = "1" Then
                    fDepartmentCodeOrdinal = .GetOrdinal("fDEPARTMENT")
                    fDepartmentOrdinal = .GetOrdinal("DfCAPTION")
                    fPositionCodeOrdinal = .GetOrdinal("fPOSITION")
                    fPositionOrdinal = .GetOrdinal("PfCAPTION")

                    fDateOnOrdinal = .GetOrdinal("fDATEON")
                    fDateOffOrdinal = .GetOrdinal("fDATEOFF")
                Else
                    fOrderDateOrdinal = .GetOrdinal("ORDERDATE")
                End If

                fSettlementAccOrdinal = .GetOrdinal("fDEPOSITACC")
                fContractTypeOrdinal = .GetOrdinal("fWGCONTRACT")
                fWGSyntAccOrdinal = .GetOrdinal("fSALARYACC")
                fSocCardNumOrdinal = .GetOrdinal("fSOCCARDNUM")
                fBodyOrdinal = .GetOrdinal("fBODY")
            End With

        End Sub

        Protected Overrides Sub ProcessDataReaderRow(ByVal reader As System.Data.SqlClient.SqlDataReader)
            Dim wWEmplListOperRow As New WEmplListOperRow(Schema)
            With wWEmplListOperRow
                .EmplID = reader.GetInt32(fEmplIDOrdinal)
                .EmplTabCode = reader.GetString(fEmplTabCodeOrdinal)
                .EmployeeName = reader.GetString(fEmployeeNameOrdinal)
                .ProfessionCode = reader.GetString(fProfessionCodeOrdinal)
                .Profession = reader.GetString(fProfessionOrdinal)

                ' Plain-query rows take department, position and both dates from the reader, with
                ' DBNull dates becoming Nothing.
                If Not bUseHRSystem OrElse EmplListType = "1" Then

                    .DepartmentCode = reader.GetString(fDepartmentCodeOrdinal)
                    .Department = reader.GetString(fDepartmentOrdinal)
                    .PositionCode = reader.GetString(fPositionCodeOrdinal)
                    .Position = reader.GetString(fPositionOrdinal)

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

                ElseIf EmplListType = "3" Then

                    ' For HR type "3", DateOff is the CTE's ORDERDATE, the latest blank-position
                    ' order date before @Date.
                    If reader.IsDBNull(fOrderDateOrdinal) Then
                        .DateOff = Nothing
                    Else
                        .DateOff = reader.GetDateTime(fOrderDateOrdinal)
                    End If

                Else

                    Dim wEmployeeCacheRow As Directories.EmployeesCacheRow

                    ' Other HR types take DateOff from the employees cache refreshed in
                    ' MakeSQLCommand, leaving it Nothing when the ID is not found; DateOn is left
                    ' to AfterFillRows.
                    wEmployeeCacheRow = BOS.Cache.Employees().GetEmployeeByID(.EmplID, False)
                    If wEmployeeCacheRow IsNot Nothing Then
                        .DateOff = wEmployeeCacheRow.DateOff
                    Else
                        .DateOff = Nothing
                    End If

                End If

                .SettlementAccount = reader.GetString(fSettlementAccOrdinal)
                .SocCardNum = reader.GetString(fSocCardNumOrdinal)
                .ContractTypeCode = reader.GetString(fContractTypeOrdinal)
                ' The caption comes from the contracts directory executed in the constructor.
                .ContractTypeCaption = mWGContracts.GetValueByKey(.ContractTypeCode)
                .WGSyntAcc = reader.GetString(fWGSyntAccOrdinal)
                .Body = reader.GetString(fBodyOrdinal)

            End With
            AddRow(wWEmplListOperRow)
        End Sub

        Protected Overrides Sub AfterFillRows(ByVal callback As RowProcessedCallback)

            Dim DateOffEmpl As Date?
            Dim strLastCommand As String
            Dim wPositionDate As Date?


            ' Runs whenever HR mode is on, including list type "1", whose rows came from the plain
            ' query; their department and position codes from the reader are replaced by the
            ' values as of EmplListDate.
            If bUseHRSystem Then
                ' Without a list date no by-date lookup is made, so rows keep only what
                ' ProcessDataReaderRow set; in the HR query shape that excludes department and
                ' position.
                If EmplListDate Is Nothing Then Exit Sub
                strLastCommand = ""
                For Each fWEmplListOperRow As WEmplListOperRow In Rows

                    fWEmplListOperRow.DepartmentCode = BOS.CS.GetEmplDepartmentByDate(EmplListDate.Value, fWEmplListOperRow.EmplID)

                    Dim wCodeCaptionPairsRow As Directories.CodeCaptionPairsRow

                    wCodeCaptionPairsRow = BOS.Cache.CodeCaptionCache("DEPARTMENTS").GetRowByCode(fWEmplListOperRow.DepartmentCode, True)
                    ' A department code missing from the cache leaves Department at its earlier
                    ' value.
                    If wCodeCaptionPairsRow IsNot Nothing Then
                        fWEmplListOperRow.Department = wCodeCaptionPairsRow.Caption
                    End If

                    fWEmplListOperRow.PositionCode = BOS.CS.GetEmplPositionByDate(EmplListDate.Value, fWEmplListOperRow.EmplID, wPositionDate)

                    ' The result is written to DateOn only when non-null, so Nothing keeps the
                    ' earlier DateOn; strLastCommand is a single variable passed in every row's
                    ' call.
                    DateOffEmpl = BOS.CS.GetEmplLastDateOnByDate(EmplListDate.Value, fWEmplListOperRow.EmplID, strLastCommand)

                    If DateOffEmpl IsNot Nothing Then
                        fWEmplListOperRow.DateOn = DateOffEmpl
                    End If

                    ' Blank position codes skip the caption lookup, leaving Position as it was.
                    If Not String.IsNullOrWhiteSpace(fWEmplListOperRow.PositionCode) Then

                        wCodeCaptionPairsRow = BOS.Cache.CodeCaptionCache("POSITIONS").GetRowByCode(fWEmplListOperRow.PositionCode, True)
                        If wCodeCaptionPairsRow IsNot Nothing Then
                            fWEmplListOperRow.Position = wCodeCaptionPairsRow.Caption
                        End If
                    End If
                Next
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Row of the employee list; it carries the schema's XML columns and is matched to a key by
    ''' EmplID through IMatchedUpdateKey.
    ''' </summary>
    Public Class WEmplListOperRow
        Inherits ExtendableRow
        Implements IMatchedUpdateKey

        Public Class WEmplListOperRowKey
            Public Property EmplID As Integer
        End Class

        ''' <summary>
        ''' The key must be a WEmplListOperRowKey, or DirectCast throws InvalidCastException; equal
        ''' EmplID alone decides the match.
        ''' </summary>
        Public Function Matched(key As Object) As Boolean Implements IMatchedUpdateKey.Matched
            Return (DirectCast(key, WEmplListOperRowKey).EmplID = EmplID)
        End Function

        Public Property EmplID As Integer
        Public Property DepartmentCode As String
        Public Property Department As String
        Public Property EmplTabCode As String
        Public Property EmployeeName As String
        Public Property PositionCode As String
        Public Property Position As String
        ''' <summary>
        ''' ProfessionCode, Profession and Body default to empty strings rather than Nothing.
        ''' </summary>
        Public Property ProfessionCode As String = ""
        Public Property Profession As String = ""
        Public Property SettlementAccount As String
        Public Property ContractTypeCaption As String
        Public Property ContractTypeCode As String
        Public Property DateOn As Date?
        Public Property DateOff As Date?
        Public Property WGSyntAcc As String
        Public Property SocCardNum As String
        Public Property Body As String = ""
        Sub New(schema As MetaData.ExtendableRowSchema)
            MyBase.New(schema)
        End Sub

    End Class

End Namespace
