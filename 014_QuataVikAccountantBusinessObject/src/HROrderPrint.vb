' Gathers an HR order's printable fields into one object: the company requisites, an EmployeeInfo
' filled from the order and the employee record, and the order's number, dates and comment. The
' constructor does all the loading, so derived print classes call it first and then set OrderDate
' or fill gaps. The two protected lookups read position and department history as of a given date,
' excluding the current order. They rely on EmployeeDoc, which only the constructor sets.
Imports System.Data.SqlClient

Imports QuataVik.Accountant.BusinessObjects.PrintUtils
Imports QuataVik.Core

Public MustInherit Class HROrderPrint

    Public Property Company As CompanyRequisites
    Public Property Employee As EmployeeInfo = New EmployeeInfo()

    Public Property DocNum As String
    Public Property DocDate As String = ""
    Public Property Comment As String
    Public Property OrderDate As String = ""

    Protected Property EmployeeDoc As Employee

    Public Sub New(Doc As HR_InOrder, BOS As BusinessObjectsServer)

        With Employee
            .Code = Doc.EmplCode
            EmployeeDoc = New Employee(BOS, .Code)
            .FullName = EmployeeDoc.Caption

            ' The caption is split on spaces into at most three parts, so "A B C D" gives last
            ' name A, first name B and middle name "C D". Any missing part becomes an empty
            ' string.
            Dim arr As String() = Strings.Split(.FullName, " ", 3)
            Dim n As Integer = arr.Count()
            .LastName = If(n > 0, arr(0), "")
            .FirstName = If(n > 1, arr(1), "")
            .MiddleName = If(n > 2, arr(2), "")

        End With

        Company = New CompanyRequisites(BOS)

        DocNum = Doc.DocNum
        ' DocDate stays an empty string rather than Nothing when the order has no date, so the
        ' printout shows a blank.
        If Doc.DocDate <> Nothing Then
            DocDate = Doc.DocDate.FormatDDMMYY()
        End If

        ' Dismissal orders take position, department and salary from the employee's current record
        ' and default accrual. Other orders take them from the order itself.
        If Doc.DocType = DocumentType.HR_OffOrderDoc Then
            With Employee
                .Position = EmployeeDoc.Position
                .Department = EmployeeDoc.Department
                .Salary = BOS.CS().GetDefaultAccrualSumAndTabelByEmplID(EmployeeDoc.EmployeeID, Nothing)
            End With
        Else
            With Employee
                .Position = Doc.PositionCaption
                .Department = Doc.DepartmentCaption
                ' Salary is the first fee or hold marked default, or 0 when there is none.
                Dim fee As Employee.EmplFeeHold = Doc.EmplFeesHolds.Find(Function(x) x.IsDefault)
                .Salary = If(fee Is Nothing, 0, fee.Summa)
            End With
        End If

        With Employee
            .Profession = EmployeeDoc.Profession
        End With

        Comment = Doc.Comment

        With Employee
            .InOrderNum = EmployeeDoc.InOrderNum
            .InOrderDate = EmployeeDoc.DateOn.FormatDDMMYY()
            .Passport = EmployeeDoc.Passport
            .GivenBy = EmployeeDoc.GivenBy
            .GiveDate = EmployeeDoc.GiveDate.FormatDDMMYY()
            .SocCard = EmployeeDoc.SocCardNum

            .Phone = EmployeeDoc.Phone
            .MobilePhone = EmployeeDoc.MobilePhone
            ' Address parts are joined with commas even when empty, so missing parts leave bare
            ' separators.
            .RegistrationPlace =
                String.Format("{0}, {1}, {2}, {3}", EmployeeDoc.City1, EmployeeDoc.Street1, EmployeeDoc.House1,
                              EmployeeDoc.Apartment1)
            ' When the registration address is also the stay address, the second set of address
            ' fields is not read.
            If EmployeeDoc.RegSameStay Then
                .StayPlace = .RegistrationPlace
            Else
                .StayPlace =
                    String.Format("{0}, {1}, {2}, {3}", EmployeeDoc.City2, EmployeeDoc.Street2, EmployeeDoc.House2,
                                  EmployeeDoc.Apartment2)
            End If
        End With

    End Sub

    ''' <summary>
    ''' Returns the position caption from the latest history row dated on or before orderDate for
    ''' this employee, skipping the row written by order ISN itself. It falls back to the employee
    ''' record's position when there is no row or the caption is blank.
    ''' </summary>
    Protected Function GetEmployeeCurrentPosition(ISN As Guid, orderDate As Date, BOS As BusinessObjectsServer) As String

        Dim Result As String = ""
        Using SqlCmd As New SqlCommand()
            SqlCmd.Connection = BOS.Connection()
            SqlCmd.CommandTimeout = BOS.ReportQueryTimeout

            ' TOP 1 with a descending date sort picks the most recent entry; the XML literal
            ' writes < and <> as entities.
            SqlCmd.CommandText = <SQL>
SELECT TOP 1 P.fCAPTION AS fPOSITION
  FROM WEMPLPOSITIONHI AS WPHI
      INNER JOIN POSITIONS AS P ON WPHI.fPOSITION = P.fCODE
  WHERE WPHI.fORDERDATE &lt;= @OrderDate AND WPHI.fEMPLID = @EmplId    AND WPHI.fISN &lt;&gt; @DocISN
  ORDER BY fORDERDATE DESC
</SQL>.Value

            With SqlCmd.Parameters
                .Add("@DocISN", SqlDbType.UniqueIdentifier).Value = ISN
                .Add("@OrderDate", SqlDbType.SmallDateTime).Value = orderDate
                .Add("@EmplId", SqlDbType.Int).Value = EmployeeDoc.EmployeeID
            End With

            Using dr As SqlDataReader = SqlCmd.ExecuteReader
                With dr
                    If .Read Then
                        Result = .GetString(.GetOrdinal("fPOSITION"))
                    End If
                End With
            End Using
        End Using

        If String.IsNullOrWhiteSpace(Result) Then
            Result = EmployeeDoc.Position
        End If

        Return Result

    End Function

    ''' <summary>
    ''' Same lookup as GetEmployeeCurrentPosition, but over department history, falling back to the
    ''' employee record's department.
    ''' </summary>
    Protected Function GetEmployeeCurrentDepartment(ISN As Guid, orderDate As Date, BOS As BusinessObjectsServer) As String

        Dim Result As String = ""
        Using SqlCmd As New SqlCommand()
            SqlCmd.Connection = BOS.Connection()
            SqlCmd.CommandTimeout = BOS.ReportQueryTimeout

            SqlCmd.CommandText = <SQL>
SELECT TOP 1 D.fCAPTION AS fDEPARTMENT
  FROM WEMPLDEPHI AS WDHI
      INNER JOIN DEPARTMENTS AS D ON WDHI.fDEPARTMENT = D.fCODE
  WHERE WDHI.fORDERDATE &lt;= @OrderDate
    AND WDHI.fISN &lt;&gt; @DocISN AND WDHI.fEMPLID = @EmplId
  ORDER BY fORDERDATE DESC
</SQL>.Value

            With SqlCmd.Parameters
                .Add("@DocISN", SqlDbType.UniqueIdentifier).Value = ISN
                .Add("@OrderDate", SqlDbType.SmallDateTime).Value = orderDate
                .Add("@EmplId", SqlDbType.Int).Value = EmployeeDoc.EmployeeID
            End With

            Using dr As SqlDataReader = SqlCmd.ExecuteReader
                With dr
                    If .Read Then
                        Result = .GetString(.GetOrdinal("fDEPARTMENT"))
                    End If
                End With
            End Using
        End Using

        If String.IsNullOrWhiteSpace(Result) Then
            Result = EmployeeDoc.Department
        End If

        Return Result

    End Function

End Class
