' Builds a flat, print-ready snapshot of an Employee document. The constructor copies the
' employee's fields, turns the sex and family-member codes into display text, and composes
' single-line address strings. It then fills the HR history, either from the database or as one
' row built from the employee's own data. Finally it writes any stored photo to a temporary bitmap
' file and keeps that file's path. The constructor must copy Position, Department, DateOn and
' DateOff before it calls LoadHRInfo, because that method reads them.
Imports System.Data.SqlClient
Imports QuataVik.Accountant.BusinessObjects.PrintUtils

Public Class EmployeePrint

#Region "Properties"
    Public Property EmployeeID As Integer
    Public Property EmployeeCode As String = ""
    Public Property Caption As String = ""
    Public Property DepartmentCode As String = ""
    Public Property Department As String = ""
    Public Property PositionCode As String = ""
    Public Property Position As String = ""
    Public Property DatePositionStart As Date?
    Public Property WgContractCode As String = ""
    Public Property WgContractCaption As String = ""
    Public Property DateOn As Date?
    Public Property DateOff As Date?
    Public Property Birthday As Date?
    Public Property Nationality As String = ""
    Public Property Sex As String = ""
    Public Property Phone As String = ""
    Public Property MobilePhone As String = ""
    Public Property Email As String = ""

    Public Property IDDocType As String = ""
    Public Property Passport As String = ""
    Public Property GiveDate As Date?
    Public Property GivenBy As String = ""

    Public Property OtherDocNum As String = ""

    Public Property DepositAcc As String = ""

    Public Property ProfessionCode As String = ""
    Public Property Profession As String = ""

    Public Property Resident As Boolean
    Public Property IncomeTax As Boolean

    Public Property SalaryAcc As String = ""
    Private Property PartnerID As Integer = -1
    Public Property PartnerCode As String = ""

    Public Property TradeUnionPerc As Decimal = 0D

    Public Property Participation As String = "0"
    Public Property EmployerPerc As Decimal = 0D
    Public Property EmployerSumm As Decimal = 0D

    Public Property SocCardNum As String = ""

    Public Property InOrderNum As String = ""
    Public Property OffOrderNum As String = ""
    Public Property RegPlace As Boolean


    Public Property Region1() As String = ""
    Public Property Commune1() As String = ""

    Public Property City1 As String = ""
    Public Property Street1 As String = ""
    Public Property House1 As String = ""
    Public Property Apartment1 As String = ""

    Public Property RegSameStay As Boolean
    Public Property StayPlace As Boolean

    Public Property Country2() As String = ""

    Public Property Region2() As String = ""
    Public Property Commune2() As String = ""

    Public Property Locality As String = ""

    Public Property City2 As String = ""
    Public Property Street2 As String = ""
    Public Property House2 As String = ""
    Public Property Apartment2 As String = ""

    Public Property AddressLine1 As String = ""
    Public Property AddressLine2 As String = ""
    Public Property AddressLine3 As String = ""

    Public Property Address As String = ""
    Public Property BusinessAddress As String = ""



    Public Property PostalNumber As String = ""

    Public Property EmployeeLanguages As String = ""

    Public Property Education As String = ""
    Public Property Institute As String = ""
    Public Property EduBeginDate As Date?
    Public Property EduEndDate As Date?
    Public Property EduCertificateNumber As String = ""


    Public Property MilitaryService As String = ""
    Public Property MilitaryServiceBeginDate As Date?
    Public Property MilitaryServiceEndDate As Date?

    Public Property FamilyMember1 As String = ""
    Public Property FamilyMemberFullName1 As String = ""

    Public Property FamilyMember2 As String = ""
    Public Property FamilyMemberFullName2 As String = ""

    Public Property FamilyMember3 As String = ""
    Public Property FamilyMemberFullName3 As String = ""

    Public Property FamilyMember4 As String = ""
    Public Property FamilyMemberFullName4 As String = ""

    Public Property MaritalStatus As String = ""

    ''' <summary>
    ''' Holds the path of the temporary BMP file written by the constructor; it stays empty when the
    ''' employee has no stored image.
    ''' </summary>
    Public Property Img As String = ""

    ''' <summary>
    ''' Created up front so LoadHRInfo can add to it directly; after construction it holds at least
    ''' one row in the non-HR case, or one row per query result in the HR case.
    ''' </summary>
    Public Property EmployeeHRInfo As List(Of EmployeeHRInfoRow) = New List(Of EmployeeHRInfoRow)

#End Region

    ''' <summary>
    ''' Copies plain values first, then computes the derived ones (Sex, addresses, family members),
    ''' then loads HR rows and the image, which depend on the already copied EmployeeID, Position,
    ''' Department and dates.
    ''' </summary>
    Public Sub New(ByVal Doc As Employee, ByVal BOS As BusinessObjectsServer)
        Dim e As Employee = Doc
        EmployeeID = e.EmployeeID
        EmployeeCode = e.EmployeeCode
        Caption = e.Caption
        DepartmentCode = e.DepartmentCode
        Department = e.Department
        PositionCode = e.PositionCode
        Position = e.Position
        DatePositionStart = e.DatePositionStart
        WgContractCode = e.WgContractCode
        WgContractCaption = e.WgContractCaption
        DateOn = e.DateOn
        DateOff = e.DateOff
        Birthday = e.Birthday
        ' The stored sex code is replaced by its decoded display text, so this property holds text
        ' rather than the code.
        Sex = QuataVik.Core.DirectoriesInner.SexDataProvider.DecodeSexByCode(e.Sex)
        Phone = e.Phone
        MobilePhone = e.MobilePhone
        Email = e.Email
        IDDocType = e.IDDocType
        Passport = e.Passport
        GiveDate = e.GiveDate
        GivenBy = e.GivenBy
        Nationality = e.Nationality
        DepositAcc = e.DepositAcc
        ProfessionCode = e.ProfessionCode
        Profession = e.Profession
        Resident = e.Resident
        IncomeTax = e.IncomeTax
        SalaryAcc = e.SalaryAcc
        PartnerCode = e.PartnerCode

        SocCardNum = e.SocCardNum

        InOrderNum = e.InOrderNum
        OffOrderNum = e.OffOrderNum

        OtherDocNum = e.OtherDocNum

        RegPlace = e.RegPlace

        Region1 = e.Region1
        Commune1 = e.Commune1
        City1 = e.City1
        Street1 = e.Street1

        RegSameStay = e.RegSameStay
        StayPlace = e.StayPlace

        Country2 = e.Country2
        Region2 = e.Region2
        Commune2 = e.Commune2
        City2 = e.City2
        Street2 = e.Street2


        AddressLine1 = e.AddressLine1

        ' The registration address is City1 and Street1 joined by ", " only when both are
        ' non-blank. For example "Springfield" and "Main St 5" give "Springfield, Main St 5", a
        ' blank city gives "Main St 5", and a blank street gives "Springfield" with no trailing
        ' comma.
        Address = City1
        Address += If(String.IsNullOrWhiteSpace(Address), "", If(String.IsNullOrWhiteSpace(Street1), "", ", ")) + Street1
        ' When the stay address is flagged as the same as the registration address, the already
        ' built Address is reused. Otherwise City2 and Street2 are joined by the same comma rule.
        If RegSameStay Then
            BusinessAddress = Address
        Else
            BusinessAddress = City2
            BusinessAddress += If(String.IsNullOrWhiteSpace(BusinessAddress), "", If(String.IsNullOrWhiteSpace(Street2), "", ", ")) + Street2
        End If

        PostalNumber = e.PostalNumber

        EmployeeLanguages = e.EmployeeLanguages
        Education = e.Education
        Institute = e.Institute
        EduBeginDate = e.EduBeginDate
        EduEndDate = e.EduEndDate
        EduCertificateNumber = e.EduCertificateNumber

        MilitaryService = e.MilitaryService
        MilitaryServiceBeginDate = e.MilitaryServiceBeginDate
        MilitaryServiceEndDate = e.MilitaryServiceEndDate

        ' Each of the four family-member slots gets its relationship code decoded to text, while
        ' the full name is copied unchanged.
        FamilyMember1 = DecodeFamilyMemberByCode(e.FamilyMember1)
        FamilyMemberFullName1 = e.FamilyMemberFullName1

        FamilyMember2 = DecodeFamilyMemberByCode(e.FamilyMember2)
        FamilyMemberFullName2 = e.FamilyMemberFullName2

        FamilyMember3 = DecodeFamilyMemberByCode(e.FamilyMember3)
        FamilyMemberFullName3 = e.FamilyMemberFullName3

        FamilyMember4 = DecodeFamilyMemberByCode(e.FamilyMember4)
        FamilyMemberFullName4 = e.FamilyMemberFullName4

        MaritalStatus = e.MaritalStatus

        ' Must stay after Position, Department, DateOn and DateOff are assigned, since both
        ' branches of LoadHRInfo copy those values into rows.
        LoadHRInfo(BOS)

        ' A zero-length array means no stored photo, in which case Img keeps its empty default.
        Dim b As Byte() = BOS.CS.LoadEmployeeImage(EmployeeID)
        If b.Length > 0 Then
            ' Reserves a temporary file name with a .bmp extension, and the image is saved under
            ' that name.
            Img = QuataVik.Core.SettingsHelper.GetTempFileName(".bmp", "")
            Dim ic As System.Drawing.ImageConverter = New System.Drawing.ImageConverter()
            ' ImageConverter turns the raw bytes into an Image, and a new Bitmap copy of it is
            ' saved in BMP format. Both objects are disposed by the Using blocks once the file is
            ' written.
            Using storedImage As System.Drawing.Image = CType(ic.ConvertFrom(b), System.Drawing.Image)
                Using btm = New System.Drawing.Bitmap(storedImage)
                    btm.Save(Img, System.Drawing.Imaging.ImageFormat.Bmp)
                End Using
            End Using
        End If

        ' Only clears the local variable; the Doc argument the caller passed in is unaffected.
        e = Nothing
    End Sub

    ''' <summary>
    ''' Maps codes "1" to "9" to localized relationship names; "9" comes from the core resources
    ''' rather than this assembly's. Any other value, including an empty string, yields "".
    ''' </summary>
    Private Function DecodeFamilyMemberByCode(familyMemberCode As String) As String
        Select Case familyMemberCode
            Case "1"
                Return Resources.Resources.Husband
            Case "2"
                Return Resources.Resources.Wife
            Case "3"
                Return Resources.Resources.Father
            Case "4"
                Return Resources.Resources.Mother
            Case "5"
                Return Resources.Resources.Son
            Case "6"
                Return Resources.Resources.Daughter
            Case "7"
                Return Resources.Resources.Sister
            Case "8"
                Return Resources.Resources.Brother
            Case "9"
                Return QuataVik.Core.Resources.Other
            Case Else
                Return ""
        End Select
    End Function


    ''' <summary>
    ''' Fills EmployeeHRInfo with rows of dates, position and department. The rows come from the HR
    ''' history tables when the HR system parameter is on, or otherwise from a single row taken from
    ''' the employee's own fields.
    ''' </summary>
    Private Sub LoadHRInfo(ByVal BOS As BusinessObjectsServer)

        If BOS.Params.WgUseHRSystem Then
            Using com As New SqlCommand
                com.Connection = BOS.Connection
                ' Uses the report timeout from the server object rather than the default command
                ' timeout.
                com.CommandTimeout = BOS.ReportQueryTimeout
                ' The CTE full-outer-joins department history and position history on the document
                ' ISN, so an order that changed only one of the two still yields a row, with '' on
                ' the missing side. Each row is joined to DOCUMENTS for its type, and its codes
                ' are resolved to captions. Rows are limited to this employee and sorted by order
                ' date, which the carry-forward below relies on.
                com.CommandText = " WITH HR AS ( " +
                     " SELECT isnull(DH.fEMPLID, PH.fEMPLID) AS fEMPLID, isNull(DH.fISN, PH.fISN) AS fISN " +
                     vbTab + ", isnull(DH.fORDERDATE, PH.fORDERDATE) AS fORDERDATE " +
                     vbTab + ", isnull(PH.fPOSITION, '') AS fPOSITION, isnull(DH.fDEPARTMENT, '') AS fDEPARTMENT " +
                     " FROM WEMPLDEPHI AS DH " +
                     " FULL OUTER JOIN WEMPLPOSITIONHI AS PH ON DH.fISN = PH.fISN " +
                     " ) " +
                     " SELECT HR.fEMPLID, HR.fORDERDATE , isnull(P.fCAPTION, '') AS fPOSITION, isnull(DP.fCAPTION, '') AS fDEPARTMENT, D.fDOCTYPE " +
                     " FROM HR " + vbTab + "   " +
                     " INNER JOIN DOCUMENTS AS D ON HR.fISN = D.fISN     " +
                     " LEFT OUTER JOIN POSITIONS AS P ON P.fCODE = HR.fPOSITION     " +
                     " LEFT OUTER JOIN DEPARTMENTS AS DP ON DP.fCODE = HR.fDEPARTMENT " +
                     " WHERE HR.fEMPLID = @EmplID " +
                     " ORDER BY fORDERDATE "
                With com.Parameters
                    ' The employee ID goes in as an Int parameter rather than being concatenated
                    ' into the SQL text.
                    .Add("@EmplID", SqlDbType.Int).Value = EmployeeID
                End With

                ' These hold the last non-blank position and department seen, so a row that
                ' changed only one of them can show the other from an earlier row.
                Dim _prevPos As String = ""
                Dim _prevDep As String = ""
                Using r As SqlDataReader = com.ExecuteReader
                    With r
                        While .Read
                            Dim row = New EmployeeHRInfoRow()

                            ' GetByte requires fDOCTYPE to be a tinyint column. For type 92 the
                            ' order date goes to OffDate and InDate stays empty. Position and
                            ' department come from the employee's current values, not the query,
                            ' and the carried-forward values are left untouched.
                            If .GetByte(.GetOrdinal("fDOCTYPE")) = 92 Then
                                row.InDate = Nothing
                                row.OffDate = .GetDateTime(.GetOrdinal("fORDERDATE"))

                                row.Position = Position
                                row.Department = Department
                            Else
                                ' For every other type the order date becomes InDate, and blank
                                ' captions are filled from the previous rows. For example, rows
                                ' (Accountant, Finance) then ('', Audit) make the second row
                                ' Accountant, Audit.
                                row.InDate = .GetDateTime(.GetOrdinal("fORDERDATE"))
                                row.OffDate = Nothing
                                row.Position = .GetString(.GetOrdinal("fPOSITION"))
                                If String.IsNullOrWhiteSpace(row.Position) Then
                                    row.Position = _prevPos
                                Else
                                    _prevPos = row.Position
                                End If
                                row.Department = .GetString(.GetOrdinal("fDEPARTMENT"))
                                If String.IsNullOrWhiteSpace(row.Department) Then
                                    row.Department = _prevDep
                                Else
                                    _prevDep = row.Department
                                End If
                            End If
                            EmployeeHRInfo.Add(row)
                        End While
                    End With
                End Using
            End Using
        Else
            ' Without the HR system there is exactly one row, spanning DateOn to DateOff with the
            ' employee's current position and department.
            EmployeeHRInfo.Add(New EmployeeHRInfoRow() With {.InDate = DateOn, .OffDate = DateOff, .Position = Position, .Department = Department})
        End If

    End Sub

End Class
