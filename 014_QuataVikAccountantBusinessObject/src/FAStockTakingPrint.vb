' Builds a print-ready snapshot of a fixed-asset stock-taking document, and the constructor does
' all the work in one pass. It copies the header and commission fields, then resolves the
' department and the responsible person through the BOS cache. Next it fills FAInvNums from the
' counted list and then the surplus list, and derives FAColStList from FAInvNums for rows whose
' quantities differ. The totals and their STOC conversions come last, because they read both
' finished lists.
Imports System.ComponentModel
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Directories

Public Class FAStockTakingPrint
    Property Company As PrintUtils.CompanyRequisites
    Property DocNum As String = ""
    Property DocDate As String = ""
    Property Comment As String = ""

    ''' <summary>
    ''' Keeps its default empty values when the department code does not resolve in the cache.
    ''' </summary>
    Property FAStructDepartment As New PrintUtils.FADepartment
    Property TotalActualQuantity As Decimal = 0
    Property TotalActualQuantityInWords As String = ""
    Property TotalActualQuantityInWordsEng As String = ""
    Property TotalActualValue As Decimal = 0
    Property TotalActualValueInWords As String = ""
    Property TotalActualValueInWordsEng As String = ""
    Property TotalAccQuantity As Decimal = 0
    Property TotalAccValue As Decimal = 0


    Property TotalSurplusQuantity As Decimal = 0
    Property TotalSurplusValue As Decimal = 0
    Property TotalDeficitQuantity As Decimal = 0
    Property TotalDeficitValue As Decimal = 0

    ''' <summary>
    ''' Holds the counted rows first, then the surplus rows, numbered as one continuous sequence.
    ''' </summary>
    Property FAInvNums As New BindingList(Of PrintUtils.FAStockTakingFAListGridRow)
    ''' <summary>
    ''' Holds only the rows of FAInvNums whose accounted and actual quantities differ, numbered from
    ''' 1 on their own.
    ''' </summary>
    Property FAColStList As New BindingList(Of PrintUtils.FAColStListGridRow)
    Property RowCountInWords As String = ""

    ''' <summary>
    ''' Declared as String and filled from the integer row count by implicit conversion.
    ''' </summary>
    Property RowCount As String = ""
    Property RowCountInWordsEng As String = ""

    Property CommissionHeadPosition As String = ""

    Property CommissionHeadName As String = ""

    Property CommissionMember1Position As String = ""

    Property CommissionMember1Name As String = ""

    Property CommissionMember2Position As String = ""

    Property CommissionMember2Name As String = ""

    Public Sub New(Doc As FAStockTaking, BOS As BusinessObjectsServer)
        Dim DB = Doc
        Me.DocDate = DB.DocDate.FormatDDMMYY
        Me.DocNum = DB.DocNum
        ' The responsible person is looked up only inside this branch, so the person-in-charge
        ' fields stay empty whenever the department is not found, even if a person code is
        ' present.
        Dim FADepartment = BOS.Cache.FADepartments.GetFADepartmentByCode(DB.FADepartment, False, True)
        If FADepartment IsNot Nothing Then
            With Me.FAStructDepartment
                .Code = FADepartment.Code
                .Caption = FADepartment.Caption
                .ExpAcc = FADepartment.ExpAccFA
            End With
            ' A blank person code skips the employee lookup entirely.
            If Not String.IsNullOrWhiteSpace(DB.ResponsePersonCode) Then
                Dim Person = BOS.Cache.Employees.GetEmployeeByCode(DB.ResponsePersonCode, True)
                If Person IsNot Nothing Then
                    With Person
                        Me.FAStructDepartment.PersionInChargePost = .Position
                        Me.FAStructDepartment.PersonInChargeCaption = .Caption
                        Me.FAStructDepartment.PersonInChargeCode = .EmployeeCode
                    End With
                End If
            End If
        End If
        ' The comment is stored trimmed of surrounding whitespace.
        Me.Comment = DB.Comment.Trim
        Me.CommissionHeadName = DB.CommissionHeadName
        Me.CommissionHeadPosition = DB.CommissionHeadPosition
        Me.CommissionMember1Name = DB.CommissionMember1Name
        Me.CommissionMember1Position = DB.CommissionMember1Position
        Me.CommissionMember2Name = DB.CommissionMember2Name
        Me.CommissionMember2Position = DB.CommissionMember2Position


        ' The counter is shared by both loops, so surplus rows continue the numbering: 3 counted
        ' items and 2 surplus items give rows 1 to 5.
        Dim RowNumber As Integer = 1
        For Each item In Doc.FAStockTakingList
            Dim Row = New PrintUtils.FAStockTakingFAListGridRow With {.RowNumber = RowNumber, .Name = item.InvNumName, .FAInvNum = item.InvNumCode, .IncomeDate = item.IncomeDate,
                .ActualQty = item.ActualQuantity.RoundAs(0), .ActualValue = item.ActualValue.RoundAs(2), .AccQty = item.AccQuantity.RoundAs(0), .AccValue = item.AccValue.RoundAs(2)}
            ' An ID of -1 skips loading the inventory-number record, leaving the full name, serial
            ' number, passport and make year at their row defaults. A make year of 0 is likewise
            ' never copied.
            If item.InvNumID <> -1 Then
                Dim InvNum = New InvNum(BOS, item.InvNumID)
                If InvNum.MakeYear <> 0 Then
                    Row.MakeYear = InvNum.MakeYear
                End If
                Row.FullName = InvNum.FullCaption
                Row.FASerialNumber = InvNum.SerialNum
                Row.Passport = InvNum.Passport
            End If
            Me.FAInvNums.Add(Row)
            RowNumber += 1
        Next
        ' Each surplus row gets an actual quantity of 1. Its accounted quantity and value are not
        ' set here and keep the row's defaults, which is how these rows can reach the discrepancy
        ' list.
        For Each item In Doc.FASurplusList
            Dim Row As New PrintUtils.FAStockTakingFAListGridRow With {.RowNumber = RowNumber, .FAInvNum = item.InvNumCode, .MakeYear = item.MakeYear, .Name = item.InvNumName,
                 .FullName = item.InvNumName, .ActualQty = 1, .ActualValue = item.ActualValue.RoundAs(2), .FASerialNumber = item.SerialNum, .Passport = item.Passport, .IncomeDate = item.IncomeDate}
            Me.FAInvNums.Add(Row)
            RowNumber += 1
        Next

        ' Numbering restarts because the discrepancy list has its own sequence.
        RowNumber = 1
        For Each itm In FAInvNums
            If itm.AccQty <> itm.ActualQty Then
                Dim Row As New PrintUtils.FAColStListGridRow
                Row.RowNumber = RowNumber
                Row.Name = itm.Name
                Row.FullName = itm.FullName
                Row.FASerialNumber = itm.FASerialNumber
                Row.Passport = itm.Passport
                Row.MakeYear = itm.MakeYear
                Row.AccQty = itm.AccQty
                Row.ActualQty = itm.ActualQty
                Row.AccValue = itm.AccValue
                Row.ActualValue = itm.ActualValue
                Row.IncomeDate = itm.IncomeDate
                ' A negative difference is a deficit, otherwise a surplus, and each row fills only
                ' one side. For example, accounted 3 and actual 1 with values 300 and 100 give
                ' deficit 2 and 200. Accounted 1 and actual 2 with values 100 and 250 give surplus
                ' 1 and 150.
                If itm.ActualQty - itm.AccQty < 0 Then
                    Row.DeficitQty = Math.Abs(itm.AccQty - itm.ActualQty)
                    Row.DeficitValue = itm.AccValue - itm.ActualValue
                Else
                    Row.SurplusQty = itm.ActualQty - itm.AccQty
                    Row.SurplusValue = itm.ActualValue - itm.AccValue
                End If
                FAColStList.Add(Row)
                RowNumber += 1
            End If
        Next

        ' Quantities are rounded to 0 decimals and values to 2, matching the per-row rounding
        ' above.
        TotalActualQuantity = Me.FAInvNums.Sum(Function(row As PrintUtils.FAStockTakingFAListGridRow) row.ActualQty).RoundAs(0)
        TotalActualValue = Me.FAInvNums.Sum(Function(row As PrintUtils.FAStockTakingFAListGridRow) row.ActualValue).RoundAs(2)
        TotalAccQuantity = Me.FAInvNums.Sum(Function(row As PrintUtils.FAStockTakingFAListGridRow) row.AccQty).RoundAs(0)
        TotalAccValue = Me.FAInvNums.Sum(Function(row As PrintUtils.FAStockTakingFAListGridRow) row.AccValue).RoundAs(2)

        ' These totals come from the discrepancy list only, so rows with equal quantities add
        ' nothing.
        TotalSurplusQuantity = Me.FAColStList.Sum(Function(row As PrintUtils.FAColStListGridRow) row.SurplusQty).RoundAs(0)
        TotalSurplusValue = Me.FAColStList.Sum(Function(row As PrintUtils.FAColStListGridRow) row.SurplusValue).RoundAs(2)
        TotalDeficitQuantity = Me.FAColStList.Sum(Function(row As PrintUtils.FAColStListGridRow) row.DeficitQty).RoundAs(0)
        TotalDeficitValue = Me.FAColStList.Sum(Function(row As PrintUtils.FAColStListGridRow) row.DeficitValue).RoundAs(2)


        RowCount = Me.FAInvNums.Count
        ' The count is converted to Decimal so STOC can be called on it. The last argument is True
        ' for the InWords field and False for the Eng field, the same pairing used below.
        RowCountInWords = CDec(Me.FAInvNums.Count).STOC(" ", "", True, True)
        RowCountInWordsEng = CDec(Me.FAInvNums.Count).STOC(" ", "", True, False)

        TotalActualQuantityInWords = TotalActualQuantity.STOC(" ", "", True, True)
        TotalActualQuantityInWordsEng = TotalActualQuantity.STOC(" ", "", True, False)

        ' Unlike the quantity conversions, the value passes the Dram and Luma resource strings
        ' instead of blank strings.
        TotalActualValueInWords = TotalActualValue.STOC(Resources.Resources.Dram, Resources.Resources.Luma, True, True)
        TotalActualValueInWordsEng = TotalActualValue.STOC(Resources.Resources.Dram, Resources.Resources.Luma, True, False)
        ' Company requisites are filled last and depend only on BOS, not on the document.
        Me.Company = New PrintUtils.CompanyRequisites(BOS)
    End Sub

End Class
