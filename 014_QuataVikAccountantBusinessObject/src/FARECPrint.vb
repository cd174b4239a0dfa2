' Turns a saved, non-draft fixed-asset document into a print model: header fields, analytic group
' captions, the accounting department with its responsible employee, company requisites and a
' bindable list of grid rows. The constructor joins the document's calculation, amortization and
' operation rows with the inventory number directory and asset types, and keeps only operations
' whose code matches the document kind. It fills private temporary rows that also carry the
' inventory and operation IDs, then copies them into the public list, using those IDs to look up
' the initial useful life. Unsaved, draft or deleted documents raise an exception instead.
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.PrintUtils
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports QuataVik.Accountant.BusinessObjects.Directories
Public Class FARECPrint
    Implements IAnalyticable


    Public Property Company As CompanyRequisites
    Public Property DocNum As String = String.Empty
    Public Property DocDate As String = String.Empty
    Public Property Comment As String = String.Empty
    Public Property DocType As String = String.Empty
    Public Property DepartmentOut As Department
    Public Property AnalyticGroup1Code As String = String.Empty Implements IAnalyticable.AnalyticGroup1Code
    Public Property AnalyticGroup1Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup1Caption
    Public Property AnalyticGroup2Code As String = String.Empty Implements IAnalyticable.AnalyticGroup2Code
    Public Property AnalyticGroup2Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup2Caption

    ''' <summary>
    ''' Only created on the valid-document path, so any constructed instance has a non-null list.
    ''' </summary>
    Public Property List As BindingList(Of FARECGridRow)
    Public Sub New(Doc As FAREC_RVL_PRTInner, BOS As BusinessObjectsServer)
        ' A print is built only from a document already in the database and not a draft or
        ' deleted; otherwise the Else branch throws.
        If Doc.StoredInDb AndAlso Not Doc.IsDraftOrDeleted Then
            List = New BindingList(Of FARECGridRow)
            Dim dataList As List(Of tmpFARECGridRow) = New List(Of tmpFARECGridRow)
            Dim row As tmpFARECGridRow

            ' The resulting code also filters the query below through OPER.Op, so any document
            ' type other than reconstruction is treated as "PRT".
            If Doc.DocType = DocumentType.FAREC_ReconstructionDoc Then
                DocType = "REC"
            Else
                DocType = "PRT"
            End If
            AnalyticGroup1Code = Doc.AnalyticGroup1
            AnalyticGroup2Code = Doc.AnalyticGroup2
            AnalyticGroup1Caption = Utils.GetAnalyticCaptionByCode(BOS, Doc.AnalyticGroup1, True)
            AnalyticGroup2Caption = Utils.GetAnalyticCaptionByCode(BOS, Doc.AnalyticGroup2, False)

            'ПОЛУЧИМ ДАННЫЕ
            'Получим СПИСОК Основных средств 
            Dim FACALCList As List(Of FAEngine.FACalcRow) = Doc.FACalcList
            Dim FAAMTList As List(Of FAEngine.FAAMTRow) = Doc.FAAMTList
            Dim FAOPERList As List(Of FAEngine.FAOperationRow) = Doc.FAOperList
            ' Loads the whole inventory number directory; the join below narrows it to the assets
            ' in the document's calculation rows.
            Dim FAInvNumsList As List(Of FAInvNumsRow) = BOS.Data().GetFAInvNumsDataProvider(False).Execute(Nothing)
            Dim FATYPes As ReadOnlyCollection(Of FATypesCacheRow) = BOS.Cache.FATypes().GetList("", True)

            ' Inner joins drop a calculation row when any matching amortization, operation,
            ' inventory or type row is missing, and repeat it when an OpID matches several rows.
            Dim InvnumList = From CALC In FACALCList
                             Join AMT In FAAMTList On CALC.OpID Equals AMT.OpID
                             Join OPER In FAOPERList On CALC.OpID Equals OPER.OpID
                             Join F In FAInvNumsList On CALC.InvNumID Equals F.InvNumID
                             Join T In FATYPes On F.Type Equals T.Code
                             Where OPER.Op = DocType
                             Select CALC.OpID, F.InvNumID, F.InvNumCode, F.Caption, F.FullCaption, F.SerialNum, F.Passport, F.MakeYear, F.Brand, F.ExpDate, F.DateIn, F.DocNum, FAType = T.Caption, CALC.FinUslLife, CALC.FinBalSum, AMT.FinDepSum

            'ЗАПОЛЬНИМ СПИСОК
            If InvnumList.Count > 0 Then
                For Each Invn In InvnumList
                    row = New tmpFARECGridRow()
                    With row
                        .OPID = Invn.OpID
                        .InvNumID = Invn.InvNumID
                        .FAInvNum = Invn.InvNumCode
                        .FASerialNumber = Invn.SerialNum
                        .FAPassport = Invn.Passport
                        .Name = Invn.Caption
                        .FullName = Invn.FullCaption
                        .FAType = Invn.FAType
                        .FABrand = Invn.Brand
                        ' Before and after figures come from document-level totals, so every row
                        ' gets the same values; only the written-off amounts below differ per
                        ' asset. Example: OldFinBalSum 1000 and OldFinDepSum 300 give
                        ' CurrentBalCost 700.
                        .BeforeRec.TotalBalCost = Doc.OldFinBalSum
                        .BeforeRec.AmortSumm = Doc.OldFinDepSum
                        .BeforeRec.CurrentBalCost = Doc.OldFinBalSum - Doc.OldFinDepSum
                        .BeforeRec.UseFulLifeRem = Doc.OldFinUslLife
                        .AfterRec.UseFulLifeRem = Doc.NewFinUslLife
                        .AfterRec.TotalBalCost = Doc.NewFinBalSum
                        ' A zero make year prints as an empty string rather than "0".
                        .MakeYear = If(Invn.MakeYear <> 0, CStr(Invn.MakeYear), String.Empty)
                        If Not IsDBNull(Invn.ExpDate) Then .ExploitDate = Invn.ExpDate.FormatDDMMYY
                        If Not IsDBNull(Invn.DateIn) Then .IncomeDate = Invn.DateIn.FormatDDMMYY
                        .DocNum = Invn.DocNum
                        .BalSumBeforeOp = Doc.OldFinBalSum
                        ' Absolute values make the amounts print as positive even when stored with
                        ' a negative sign.
                        .BalSumOff = Math.Abs(Invn.FinBalSum)
                        .CalcDepSum = Doc.OldFinDepSum
                        .WrittenOffDepSum = Math.Abs(Invn.FinDepSum)
                        ' Equals OldFinBalSum minus OldFinDepSum, the same figure as
                        ' BeforeRec.CurrentBalCost (1000 - 300 = 700 in the example above).
                        .BalSumAfterOp = .BalSumBeforeOp - .CalcDepSum
                    End With
                    dataList.Add(row)
                Next
            End If

            For Each item In dataList
                ' BindingList.AddNew creates the row with its parameterless constructor and adds
                ' it to the list before the fields are set.
                Dim rowLargeList = List.AddNew()
                With rowLargeList
                    .FAInvNum = item.FAInvNum
                    .FASerialNumber = item.FASerialNumber
                    .FAPassport = item.FAPassport
                    .Name = item.Name
                    .FullName = item.FullName
                    .FAType = item.FAType
                    .FABrand = item.FABrand
                    .AfterRec = item.AfterRec
                    .BeforeRec = item.BeforeRec
                    .MakeYear = item.MakeYear
                    .ExploitDate = item.ExploitDate
                    .IncomeDate = item.IncomeDate
                    .DocNum = item.DocNum
                    ' Needs both IDs kept on the temporary row, which is why the copy goes through
                    ' tmpFARECGridRow instead of building public rows directly.
                    .UseFulLife = BOS.CS().GetFAInitUseFulLife(item.InvNumID, item.OPID)
                    ' The remainder shown is the initial life minus the new life from the
                    ' document. For example, 60 - 48 = 12.
                    .UseFulLifeRem = .UseFulLife - .AfterRec.UseFulLifeRem
                    .BalSumBeforeOp = item.BalSumBeforeOp
                    .BalSumOff = item.BalSumOff
                    .BalSumAfterOp = item.BalSumAfterOp
                    .CalcDepSum = item.CalcDepSum
                    .WrittenOffDepSum = item.WrittenOffDepSum

                End With
            Next

            DocDate = Doc.DocDate.FormatDDMMYY
            DocNum = Doc.DocNum.Trim()
            Comment = Doc.Comment.Trim()
            'ОТДЕЛ, в котором осуществляется учет
            DepartmentOut = New Department With {.Code = Doc.Department.Trim()}
            Dim D As Directories.FADepartmentsCacheRow = BOS.Cache.FADepartments.GetFADepartmentByCode(DepartmentOut.Code, False, True)
            If D IsNot Nothing Then
                DepartmentOut.Caption = D.Caption
            End If

            ' The responsible employee's name, post and code are filled only when the employee is
            ' found; otherwise those fields stay at their defaults.
            Dim Empl As Directories.EmployeesCacheRow = BOS.Cache.Employees.GetEmployeeByID(Doc.EmplIDRespIn, True)
            If Empl IsNot Nothing Then
                DepartmentOut.PersonInChargeCaption = Empl.Caption
                DepartmentOut.PersionInChargePost = Empl.Position
                DepartmentOut.PersonInChargeCode = Empl.EmployeeCode
            End If

            'ОРГАНИЗАЦИЯ
            Company = New CompanyRequisites(BOS)
        Else
            Throw New ASException(Resources.Resources.ForPrintPrevMustSaveDoc)
        End If
    End Sub

    ''' <summary>
    ''' Adds the inventory and operation IDs that the public row type lacks; -1 marks a value not
    ''' yet set.
    ''' </summary>
    Private Class tmpFARECGridRow
        Inherits FARECGridRow
        Public InvNumID As Integer = -1
        Public OPID As System.Int64 = -1
    End Class
End Class
