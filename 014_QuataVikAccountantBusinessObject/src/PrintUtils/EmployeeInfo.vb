' Plain container for an employee's identity, job, pay, hiring order, passport, social card,
' address and phone fields, with no defaults or logic. Unset strings stay Nothing, unlike the
' empty-string defaults in the sibling classes, so code that reads them must allow for null.
Namespace PrintUtils
    Public Class EmployeeInfo
        Public Property Code As String
        Public Property FullName As String
        Public Property FirstName As String
        Public Property LastName As String
        Public Property MiddleName As String
        Public Property Department As String
        Public Property Position As String
        Public Property Profession As String
        Public Property Salary As Decimal
        Public Property InOrderNum As String
        Public Property InOrderDate As String
        Public Property Passport As String
        Public Property GivenBy As String
        Public Property GiveDate As String
        Public Property SocCard As String
        Public Property RegistrationPlace As String
        Public Property StayPlace As String
        Public Property Phone As String
        Public Property MobilePhone As String
    End Class
End Namespace
