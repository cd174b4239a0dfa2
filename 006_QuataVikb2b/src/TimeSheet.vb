' Holds day counts for one month of one year, copied field by field from a b2b time sheet. The
' parameterless constructor leaves every field at zero for COM clients.
Imports System.Runtime.InteropServices
<Guid("D59A1EC8-426D-482E-9933-142E8A6C711C")> _
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class TimeSheet
    Public Year As Integer
    Public Month As Integer
    Public DaysCount As Integer
    Public HolidaysCount As Integer
    Public WorkdaysCount As Integer
    Public PreHolidaysCount As Integer
    Public WeekendsCount As Integer
    Public Week40HoursCount As Integer

    Public Sub New()
        Year = 0
        Month = 0
        DaysCount = 0
        HolidaysCount = 0
        WorkdaysCount = 0
        PreHolidaysCount = 0
        WeekendsCount = 0
        Week40HoursCount = 0
    End Sub
    ''' <summary>
    ''' Values are copied as given, with no range check on Month or on the counts.
    ''' </summary>
    Friend Sub New(sheet As QuataVik.b2b.b2b.TimeSheet)
        Year = sheet.Year
        Month = sheet.Month
        DaysCount = sheet.DaysCount
        HolidaysCount = sheet.HolidaysCount
        WorkdaysCount = sheet.WorkdaysCount
        PreHolidaysCount = sheet.PreHolidaysCount
        WeekendsCount = sheet.WeekendsCount
        Week40HoursCount = sheet.Week40HoursCount
    End Sub
End Class
