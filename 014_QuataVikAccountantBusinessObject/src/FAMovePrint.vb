' Builds the print model for fixed-asset documents. A purchase-putting document yields one row
' built from its own fields. A movement-type document yields one row per asset read from the
' database, which is then given useful life, balance cost and depreciation figures. Rows are first
' collected as private tmpFAMoveGridRow items, which carry the asset and operation IDs those
' per-asset calls need, and are then copied into List. The constructor then resolves date, number,
' comment, receiving and sending departments with their responsible employees, and company
' requisites. A movement document that is unsaved, a draft or deleted raises an exception instead.
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.PrintUtils
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Core
Imports System.ComponentModel
Imports System.Data.SqlClient
Public Class FAMovePrint
  Implements IAnalyticable

  ''' <summary>
  ''' Adds the asset ID and operation ID to a grid row, with -1 meaning unset; these are used only
  ''' while computing values and are not copied into List.
  ''' </summary>
  Private Class tmpFAMoveGridRow : Inherits FAMoveGridRow
    Public InvNumID As Integer = -1
    Public OPID As Long = -1
  End Class
#Region "Properties"
  Public Property Company() As CompanyRequisites
  Public Property DocNum As String = String.Empty
  Public Property DocDate As String = String.Empty
  Public Property Comment As String = String.Empty
  Public Property DocType As String = String.Empty
  Public Property DepartmentIn As Department
  Public Property DepartmentOut As Department

  ''' <summary>
  ''' Holds one row for a purchase-putting document and one per FAMOVELIST row for a movement-type
  ''' document; it stays empty for any other document type.
  ''' </summary>
  Public Property List As BindingList(Of FAMoveGridRow)
  Public Property AnalyticGroup1Code As String = String.Empty Implements IAnalyticable.AnalyticGroup1Code
  Public Property AnalyticGroup1Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup1Caption
  Public Property AnalyticGroup2Code As String = String.Empty Implements IAnalyticable.AnalyticGroup2Code
  Public Property AnalyticGroup2Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup2Caption
#End Region
#Region "Constructors"
  ''' <summary>
  ''' Doc's runtime type must match its DocType, because the branches below DirectCast it to
  ''' FAPPP_PurchasePutting, FAMOV_Movement or InvNum.
  ''' </summary>
  Public Sub New(ByVal Doc As Document, ByVal BOS As BusinessObjectsServer)
    ' docFADepCode becomes DepartmentIn and FromDepCode becomes DepartmentOut; docFADate stays
    ' Nothing unless a branch sets it, which leaves DocDate empty.
    Dim docFADepCode As String = String.Empty
    Dim FromDepCode As String = String.Empty
    Dim docFADate As Date = Nothing
    Dim InvNum As InvNum = Nothing

    Me.List = New BindingList(Of FAMoveGridRow)

    'Подставляем аналитику
    AnalyticGroup1Code = Doc.AnalyticGroup1
    AnalyticGroup2Code = Doc.AnalyticGroup2
    AnalyticGroup1Caption = Utils.GetAnalyticCaptionByCode(BOS, Doc.AnalyticGroup1, True)
    AnalyticGroup2Caption = Utils.GetAnalyticCaptionByCode(BOS, Doc.AnalyticGroup2, False)

    If Doc.DocType = DocumentType.FAPPP_PurchasePuttingDoc Then
      Dim FAPPP As FAPPP_PurchasePutting = DirectCast(Doc, FAPPP_PurchasePutting)
      docFADepCode = FAPPP.Department.Trim
      Me.DocType = "PIO"

      ' AddNew creates the row and appends it to List, so every field set afterwards appears in
      ' the print.
      Dim InvNumRow As FAMoveGridRow = Me.List.AddNew
      InvNumRow.FAInvNum = FAPPP.InvNumCode.Trim
      InvNumRow.FASerialNumber = FAPPP.SerialNum.Trim
      InvNumRow.FAPassport = FAPPP.Passport.Trim
      ' For a saved, active document, the name and full name come from the stored inventory number
      ' and the balance cost from its first calculation document; otherwise all three come from
      ' the unsaved document's own fields.
      If FAPPP.StoredInDb AndAlso Not FAPPP.IsDraftOrDeleted Then
        If Not String.IsNullOrWhiteSpace(FAPPP.InvNumCode) Then
          ' An ID of 0 or below counts as unset, so the inventory number is looked up by its code
          ' instead.
          If FAPPP.InvNumID <= 0 Then
            InvNum = New InvNum(BOS, FAPPP.InvNumCode)
          Else
            InvNum = New InvNum(BOS, FAPPP.InvNumID)
          End If
          InvNumRow.Name = InvNum.Caption
          InvNumRow.FullName = InvNum.FullCaption
        End If
        InvNumRow.TotalBalCost = DirectCast(BOS.CS.GetFAFirstCalcDocument(FAPPP.InvNumID), FAPPP_PurchasePutting).FinBalSum
      Else
        InvNumRow.Name = FAPPP.Caption
        InvNumRow.FullName = FAPPP.FullCaption
        InvNumRow.TotalBalCost = FAPPP.FinBalSum
      End If

      If Not String.IsNullOrWhiteSpace(FAPPP.Type) Then
        Dim FAType As FATypesCacheRow = BOS.Cache.FATypes.GetFATypeByCode(FAPPP.Type, True)
        If FAType IsNot Nothing Then
          InvNumRow.FAType = FAType.Caption
        End If
      End If
      InvNumRow.FABrand = FAPPP.Brand.Trim
      ' A zero year prints as empty, while for example 2015 prints as "2015".
      InvNumRow.MakeYear = If(FAPPP.MakeYear <> 0, CStr(CInt(FAPPP.MakeYear)), String.Empty)
      If FAPPP.DateIn <> Nothing Then
        InvNumRow.IncomeDate = FAPPP.DateIn.FormatDDMMYY
      End If
      InvNumRow.DocNum = FAPPP.DocNum.Trim

      InvNumRow.UseFulLife = FAPPP.FinUslLife
    ElseIf BOS.CS.IsFixedAssetsMovementTypeOfDocument(Doc.DocType) Then
      Dim FANum As FAMOV_Movement = DirectCast(Doc, FAMOV_Movement)
      docFADepCode = FANum.DepartmentIn.Trim
      FromDepCode = FANum.DepartmentOut.Trim
      docFADate = Doc.DocDate
      ' Only saved, non-draft, non-deleted movements are read from the database; any other
      ' movement throws ForPrintPrevMustSaveDoc at the end of this branch.
      If FANum.StoredInDb AndAlso Not FANum.IsDraftOrDeleted Then
        'Заполняем грид строками
        Dim tmpRows As New List(Of tmpFAMoveGridRow)
        Using cmd As New SqlCommand
          With cmd
            .Connection = BOS.Connection() : .CommandTimeout = BOS.ReportQueryTimeout
            ' The DOCUMENTS join and the fDOCNUM column are added only for putting-into-operation
            ' documents, so the fDOCNUM ordinal lookup and read below must use the same condition.
            ' Inner joins drop list rows whose operation, asset or type is missing, and ORDER BY
            ' fROWNUM keeps the document's row order.
            .CommandText = " SELECT   L.fOPID, F.fINVNUMID," & _
                            " F.fINVNUMCODE, F.fSERIALNUM, F.fPASSPORT , F.fFULLCAPTION, F.fCAPTION," & _
                            " T.fCAPTION AS fTYPE, F.fMAKEYEAR, F.fBRAND, F.fEXPDATE, F.fDATEIN " & If(Doc.DocType = DocumentType.FAPIO_PuttingIntoOperationDoc, ", DOC.fDOCNUM ", String.Empty) & _
                            " FROM FAMOVELIST AS L " & _
                            "   INNER JOIN FAOPERATIONS AS O " & _
                            " 	  ON (L.fOPID = O.fOPID) " & _
                            "   INNER JOIN FAINVNUM AS F " & _
                            " 	  ON (F.fINVNUMID = L.fINVNUMID) " & _
                      If(Doc.DocType = DocumentType.FAPIO_PuttingIntoOperationDoc, "   INNER JOIN DOCUMENTS AS DOC " & _
                            " 	  ON (F.fBASE = DOC.fISN) ", String.Empty) & _
                            "   INNER JOIN FATYPES AS T " & _
                            " 	  ON (F.fTYPE = T.fCODE) " & _
                            " WHERE O.fISN = @ISN " & _
                            " ORDER BY L.fROWNUM "
            .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = FANum.ISN
            Using t As SqlDataReader = .ExecuteReader
              With t
                ' Ordinals are resolved once before the loop, so each row is read by index.
                Dim invNumCodeIndex As Integer = .GetOrdinal("fINVNUMCODE")
                Dim invNumIDIndex As Integer = .GetOrdinal("fINVNUMID")
                Dim OPIDIndex As Integer = .GetOrdinal("fOPID")
                Dim serialNumIndex As Integer = .GetOrdinal("fSERIALNUM")
                Dim passportIndex As Integer = .GetOrdinal("fPASSPORT")
                Dim fullCaptionIndex As Integer = .GetOrdinal("fFULLCAPTION")
                Dim captionIndex As Integer = .GetOrdinal("fCAPTION")
                Dim typeIndex As Integer = .GetOrdinal("fTYPE")
                Dim brandIndex As Integer = .GetOrdinal("fBRAND")
                Dim makeYearIndex As Integer = .GetOrdinal("fMAKEYEAR")
                Dim expDateIndex As Integer = .GetOrdinal("fEXPDATE")
                Dim dateInIndex As Integer = .GetOrdinal("fDATEIN")
                ' Stays 0 for other document types and is read only under the same
                ' putting-into-operation condition.
                Dim DocNumIndex As Integer
                If FANum.DocType = DocumentType.FAPIO_PuttingIntoOperationDoc Then
                  DocNumIndex = .GetOrdinal("fDOCNUM")
                End If
                Do While t.Read
                  Dim i As New tmpFAMoveGridRow
                  With i
                    .InvNumID = t.GetInt32(invNumIDIndex)
                    .OPID = t.GetInt64(OPIDIndex)
                    .FAInvNum = t.GetString(invNumCodeIndex)
                    .FASerialNumber = t.GetString(serialNumIndex)
                    .FAPassport = t.GetString(passportIndex)
                    .Name = t.GetString(captionIndex)
                    .FullName = t.GetString(fullCaptionIndex)
                    .FAType = t.GetString(typeIndex)
                    .FABrand = t.GetString(brandIndex)
                    ' fMAKEYEAR is read as Int16, and 0 prints as an empty string.
                    .MakeYear = If(t.GetInt16(makeYearIndex) <> 0, CStr(CInt(t.GetInt16(makeYearIndex))), String.Empty)
                    ' Null dates leave ExploitDate and IncomeDate at their defaults.
                    If Not t.IsDBNull(expDateIndex) Then
                      .ExploitDate = t.GetDateTime(expDateIndex).FormatDDMMYY
                    End If
                    If Not t.IsDBNull(dateInIndex) Then
                      .IncomeDate = t.GetDateTime(dateInIndex).FormatDDMMYY
                    End If
                    If FANum.DocType = DocumentType.FAPIO_PuttingIntoOperationDoc Then
                      .DocNum = t.GetString(DocNumIndex)
                    End If
                  End With
                  tmpRows.Add(i)
                Loop
              End With
            End Using
          End With
        End Using
        ' The per-asset figures are computed in a second pass over tmpRows, after the reader has
        ' been closed.
        Dim months As Int16 = 0
        For Each item In tmpRows
          item.UseFulLife = BOS.CS.GetFAInitUseFulLife(item.InvNumID, item.OPID)

          ' Balance remainder and remaining useful life are taken as of the row's own operation
          ' ID.
          Dim calcSumms As FAInvNumState = BOS.CS.GetCalcSummsUpToByOpID(item.InvNumID, New FAInvNumState, item.OPID, True)
          item.TotalBalCost = calcSumms.FinBalRem
          item.UseFulLifeRem = calcSumms.FinUslLifeRem

          Dim depSumm As Decimal = 0, depSummRem As Decimal = 0
          ' depSumm is read after this call as the depreciation accumulated up to the row's
          ' operation.
          BOS.CS.GetDepreciationSummsUptoOpID(item.InvNumID, item.OPID, depSumm, depSummRem, 0D)
          ' A write-off shows the full balance and all accumulated depreciation as written off;
          ' other types report the depreciation as AmortSumm. In both cases current cost is
          ' balance minus depreciation, so a balance of 1000 with 300 of depreciation gives 700.
          If FANum.DocType = DocumentType.FAOFF_WriteOffDoc Then
            item.CalcDepSum = depSumm
            item.WrittenOffDepSum = item.CalcDepSum
            item.BalSumBeforeOp = item.TotalBalCost
            item.BalSumOff = item.BalSumBeforeOp
            item.CurrentBalCost = item.TotalBalCost - depSumm
          Else
            item.AmortSumm = depSumm
            item.CurrentBalCost = item.TotalBalCost - item.AmortSumm
          End If
          ' Remaining life is reduced by the depreciation months up to the document date and
          ' clamped at 0: 12 remaining with 5 months gives 7, and 3 remaining with 5 months gives
          ' 0.
          months = BOS.CS.GetDepMonths(Doc.DocDate, item.InvNumID, "1")
          If item.UseFulLifeRem - months >= 0 Then
            item.UseFulLifeRem -= months
          Else : item.UseFulLifeRem = 0
          End If
        Next
          ' Maps the movement type to a short code, and any movement type not listed becomes MOV.
          Select Case FANum.DocType
            Case DocumentType.FAPIO_PuttingIntoOperationDoc
              DocType = "PIO"
            Case DocumentType.FATMP_TemporaryDemountingDoc
              DocType = "TMP"
            Case DocumentType.FARIO_ReturnInOperationDoc
              DocType = "RIO"
            Case DocumentType.FAOFF_WriteOffDoc
              DocType = "OFF"
            Case Else
              DocType = "MOV"
          End Select
        ' Copies the computed fields into the public rows; InvNumID and OPID are left behind.
        For Each item In tmpRows
          With Me.List.AddNew
            .FAInvNum = item.FAInvNum
            .FASerialNumber = item.FASerialNumber
            .FAPassport = item.FAPassport
            .Name = item.Name
            .FullName = item.FullName
            .FAType = item.FAType
            .FABrand = item.FABrand
            .MakeYear = item.MakeYear
            .ExploitDate = item.ExploitDate
            .UseFulLife = item.UseFulLife
            .UseFulLifeRem = item.UseFulLifeRem
            .TotalBalCost = item.TotalBalCost
            .AmortSumm = item.AmortSumm
            .CurrentBalCost = item.CurrentBalCost
            .IncomeDate = item.IncomeDate
            .DocNum = item.DocNum
            .BalSumBeforeOp = item.BalSumBeforeOp
            .BalSumAfterOp = item.BalSumAfterOp
            .BalSumOff = item.BalSumOff
            .CalcDepSum = item.CalcDepSum
            .WrittenOffDepSum = item.WrittenOffDepSum
          End With
        Next
      Else
        Throw New ASException(Resources.Resources.ForPrintPrevMustSaveDoc)
      End If
    End If
    ' Purchase and purchase-putting documents are also InvNum instances, and their date and
    ' department replace any value set above. Purchase takes DateIn; purchase-putting takes
    ' ExpDate only when it has a value.
    If Doc.DocType = DocumentType.FAPUR_PurchaseDoc OrElse Doc.DocType = DocumentType.FAPPP_PurchasePuttingDoc Then
      InvNum = DirectCast(Doc, InvNum)
      If Doc.DocType = DocumentType.FAPUR_PurchaseDoc Then
        docFADate = InvNum.DateIn
      ElseIf Doc.DocType = DocumentType.FAPPP_PurchasePuttingDoc Then
        If InvNum.ExpDate IsNot Nothing Then
          docFADate = InvNum.ExpDate.Value
        End If
      End If
      docFADepCode = DirectCast(Doc, InvNum).Department
    End If
    ' An unresolved date leaves DocDate as an empty string.
    If docFADate <> Nothing Then
      Me.DocDate = docFADate.FormatDDMMYY
    End If
    Me.DocNum = Doc.DocNum.Trim
    Me.Comment = Doc.Comment.Trim
    'Получаем ответственного за приемку ОС
    Me.DepartmentIn = New Department With {.Code = docFADepCode}
    Me.DepartmentOut = New Department With {.Code = FromDepCode}

    If Not String.IsNullOrWhiteSpace(docFADepCode) Then
      Dim depRow As FADepartmentsCacheRow = BOS.Cache.FADepartments.GetFADepartmentByCode(docFADepCode, False, True)
      If depRow IsNot Nothing Then
        Me.DepartmentIn.Caption = depRow.Caption
      End If
    End If

    ' An EmplIDRespIn of -1 means no responsible employee, so the person-in-charge fields stay
    ' empty.
    If Doc.EmplIDRespIn <> -1 Then
      Dim Empl As EmployeesCacheRow = BOS.Cache.Employees.GetEmployeeByID(Doc.EmplIDRespIn, True)
      If Empl IsNot Nothing Then
        Me.DepartmentIn.PersonInChargeCaption = Empl.Caption
        Me.DepartmentIn.PersionInChargePost = Empl.Position
        Me.DepartmentIn.PersonInChargeCode = Empl.EmployeeCode
      End If
    End If

    ' FromDepCode is set only for movement documents, so for other types DepartmentOut keeps an
    ' empty code and no caption.
    If Not String.IsNullOrWhiteSpace(FromDepCode) Then
      Dim depRow As FADepartmentsCacheRow = BOS.Cache.FADepartments.GetFADepartmentByCode(FromDepCode, False, True)
      If depRow IsNot Nothing Then
        Me.DepartmentOut.Caption = depRow.Caption
      End If
    End If

    ' The same -1 rule applies to the sending side's responsible employee.
    If Doc.EmplIDRespOut <> -1 Then
      Dim Empl As EmployeesCacheRow = BOS.Cache.Employees.GetEmployeeByID(Doc.EmplIDRespOut, True)
      If Empl IsNot Nothing Then
        Me.DepartmentOut.PersonInChargeCaption = Empl.Caption
        Me.DepartmentOut.PersionInChargePost = Empl.Position
        Me.DepartmentOut.PersonInChargeCode = Empl.EmployeeCode
      End If
    End If

    ' Company requisites are loaded last and are independent of the document type.
    Me.Company = New PrintUtils.CompanyRequisites(BOS)
  End Sub

#End Region


End Class
