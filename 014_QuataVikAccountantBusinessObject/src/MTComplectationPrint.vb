' Builds the printable form of a complectation (assembly) document: the storages, the assembled
' item, and the material and service rows spent on it. The constructor fills a temporary list of
' InnerExpGridRow from one of two sources. For a document stored in the database and neither draft
' nor deleted, material rows come from a SQL query over the posted movements. For any other
' document, they come from the document's specification and its selected parties. Compact and
' CompactWithoutParty then fold that list into the two bound lists, and Summ is totalled from the
' first.
Imports System.ComponentModel
Imports QuataVik.Core

Public Class MTComplectationPrint
  Implements IAnalyticable
  Private _Company As PrintUtils.CompanyRequisites
  Private _DocNum As String
  Private _DocDate As String

  Private _Comment As String
  Public Property Company As PrintUtils.CompanyRequisites
    Get
      Return _Company
    End Get
    Set(value As PrintUtils.CompanyRequisites)
      _Company = value
    End Set
  End Property
  Public Property DocNum As String
    Get
      Return _DocNum
    End Get
    Set(value As String)
      _DocNum = value
    End Set
  End Property
  Public Property DocDate As String
    Get
      Return _DocDate
    End Get
    Set(value As String)
      _DocDate = value
    End Set
  End Property

  Public Property Comment As String
    Get
      Return _Comment
    End Get
    Set(value As String)
      _Comment = value
    End Set
  End Property
  Private _StorageExpense As Directories.StoragesRow
  Private _StorageIncome As Directories.StoragesRow
  Private _Summ As Decimal
  ''' <summary>
  ''' Compact groups one row per item, price and account, so each party price of a material is
  ''' printed as its own line.
  ''' </summary>
  Private _MTComplectation As BindingList(Of PrintUtils.MTComplectationExpenseGridRow)
  ''' <summary>
  ''' CompactWithoutParty groups one row per specification row, so all parties of one material merge
  ''' into a single line with an average price.
  ''' </summary>
  Private _MTComplectationWithoutParty As BindingList(Of PrintUtils.MTComplectationExpenseGridRow)
  Public Property StorageExpense As Directories.StoragesRow
    Get
      StorageExpense = _StorageExpense
    End Get
    Set(value As Directories.StoragesRow)
      _StorageExpense = value
    End Set
  End Property
  Public Property StorageIncome As Directories.StoragesRow
    Get
      StorageIncome = _StorageIncome
    End Get
    Set(value As Directories.StoragesRow)
      _StorageIncome = value
    End Set
  End Property
  Public Property Summ As Decimal
    Get
      Summ = _Summ
    End Get
    Set(value As Decimal)
      _Summ = value
    End Set
  End Property
  Public Property MTComplectation As BindingList(Of PrintUtils.MTComplectationExpenseGridRow)
    Get
      MTComplectation = _MTComplectation
    End Get
    Set(value As BindingList(Of PrintUtils.MTComplectationExpenseGridRow))
      _MTComplectation = value
    End Set
  End Property

  Public Property MTComplectationWithoutParty As BindingList(Of PrintUtils.MTComplectationExpenseGridRow)
    Get
      MTComplectationWithoutParty = _MTComplectationWithoutParty
    End Get
    Set(value As BindingList(Of PrintUtils.MTComplectationExpenseGridRow))
      _MTComplectationWithoutParty = value
    End Set
  End Property
  ''' <summary>
  ''' Carries the keys that grouping and cache lookups need but the printed row lacks: ItemType "1"
  ''' marks a material and "2" a service. The -1 defaults mark a row whose key was never set.
  ''' </summary>
  Public Class InnerExpGridRow : Inherits PrintUtils.MTComplectationExpenseGridRow
    Public ItemID As Integer = -1
    Public ItemType As String = String.Empty
    Public RowNum As Int16
    Public RowID As Integer = -1
  End Class

  ''' <summary>
  ''' Defaults are set first, so any value the document lacks prints as an empty string or zero. The
  ''' expense rows are collected into Rows and only copied into the bound lists at the very end.
  ''' </summary>
  Public Sub New(ByVal Doc As MTComplectation, ByVal BOS As BusinessObjectsServer)
    DocNum = String.Empty
    DocDate = String.Empty
    Comment = String.Empty
    Summ = 0
    AnalyticGroup1Code = String.Empty : AnalyticGroup1Caption = String.Empty
    AnalyticGroup2Code = String.Empty : AnalyticGroup2Caption = String.Empty
    Dim Rows As New List(Of InnerExpGridRow)
    Dim Rowxpen As New InnerExpGridRow
    ' Placeholder rows are created so that Code can be written before the cache lookup; if the
    ' lookup finds nothing, the placeholder remains and carries only the trimmed code.
    StorageExpense = New Directories.StoragesRow
    StorageIncome = New Directories.StoragesRow
    Me.MTComplectation = New BindingList(Of PrintUtils.MTComplectationExpenseGridRow)
    MTComplectationWithoutParty = New BindingList(Of PrintUtils.MTComplectationExpenseGridRow)
    With Doc
      ' A document without a date leaves DocDate as the empty string set above.
      If .DocDate <> Nothing Then
        DocDate = .DocDate.FormatDDMMYY
      End If
      DocNum = .DocNum
      Comment = .Comment.Trim()
      Me.AnalyticGroup1Code = .AnalyticGroup1
      Me.AnalyticGroup2Code = .AnalyticGroup2
      Me.AnalyticGroup1Caption = PrintUtils.Utils.GetAnalyticCaptionByCode(BOS, .AnalyticGroup1, True)
      Me.AnalyticGroup2Caption = PrintUtils.Utils.GetAnalyticCaptionByCode(BOS, .AnalyticGroup2, False)
      Dim Code As String
      Dim Row As Directories.StoragesRow
      StorageExpense.Code = .StorageExpense.Trim()
      Code = StorageExpense.Code
      ' A storage found in the cache replaces the placeholder entirely. The same Row and Code
      ' variables are then reused for the income storage.
      Row = BOS.Cache.Storages.GetStorageByCode(Code, True)
      If (Not (Row Is Nothing)) Then
        Me.StorageExpense = Row
      End If
      StorageIncome.Code = .StorageIncome.Trim()
      Code = StorageIncome.Code
      Row = BOS.Cache.Storages.GetStorageByCode(Code, True)
      If (Not (Row Is Nothing)) Then
        Me.StorageIncome = Row
      End If
      Company = New PrintUtils.CompanyRequisites(BOS)
    End With

    ' Only a posted document has movement records to read costs from. Drafts, deleted documents
    ' and unsaved ones are priced from the selected parties, or at zero.
    If Doc.StoredInDb AndAlso Not Doc.IsDraftOrDeleted Then
      Using Command As New SqlClient.SqlCommand
        With Command
          .Connection = BOS.Connection()
          .CommandTimeout = BOS.ReportQueryTimeout
          ' The first part of the union reads the movements of the document's listed material
          ' rows, with their list row number. The second adds the movements whose fDBCR matches
          ' @DBCR, with row number 0. Price is cost divided by quantity, rounded to 4 places, and
          ' 0 when the quantity is zero, so the division cannot fail.
          .CommandText = " WITH LIST  AS (     SELECT HI.fMTID, L.fROWNUM     , (CASE WHEN HI.fQTY <> 0 THEN ROUND(HI.fCOSTSUMM / HI.fQTY, " & 4 & ") ELSE 0 END) AS fPRICE 
    , HI.fCOSTSUMM, HI.fACC, HI.fQTY, HI.fDBCR, HI.fROWID 
 FROM MTHI AS HI 
   INNER JOIN MTCOMPLECTATIONLIST AS L  
           ON (HI.fMTID = L.fITEMID AND HI.fROWID = L.fROWID AND HI.fBASE = L.fISN ) 
 WHERE HI.fBASE = @ISN AND L.fITEMTYPE = @Material 
 UNION ALL 
 SELECT HI.fMTID, CONVERT(smallint,0) AS fROWNUM 
    , (CASE WHEN HI.fQTY <> 0 THEN ROUND(HI.fCOSTSUMM / HI.fQTY, " & 4 & ") ELSE 0 END) AS fPRICE 
    , HI.fCOSTSUMM, HI.fACC, HI.fQTY, HI.fDBCR, HI.fROWID 
 FROM MTHI AS HI 
 WHERE HI.fBASE = @ISN AND HI.fDBCR = @DBCR 
 ) 
 SELECT L.*, M.fMTCODE, M.fCAPTION, M.fFULLCAPTION, Q.fBRIEF 
 FROM LIST AS L 
        INNER JOIN MATERIALS AS M ON (L.fMTID = M.fMTID) 
        INNER JOIN QNTUNIT   AS Q ON (Q.fCODE = M.fUNIT) "

          .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = Doc.ISN

          ' @Material selects list rows of item type "1". @DBCR = 1 selects the movements that the
          ' reader below treats as the assembled item.
          .Parameters.Add("@Material", SqlDbType.Char, 1).Value = "1"
          .Parameters.Add("@DBCR", SqlDbType.Bit).Value = 1

          Using DataReader As SqlClient.SqlDataReader = .ExecuteReader()
            With DataReader
              Dim AccNumOrdinal As Int32 = .GetOrdinal("fACC")
              Dim QNTOrdinal As Int32 = .GetOrdinal("fQTY")
              Dim PriceOrdinal As Int32 = .GetOrdinal("fPRICE")
              Dim CostSummOrdinal As Int32 = .GetOrdinal("fCOSTSUMM")
              Dim NameOrdinal As Int32 = .GetOrdinal("fCAPTION")
              Dim FullNameOrdinal As Int32 = .GetOrdinal("fFULLCAPTION")
              Dim CodeOrdinal As Int32 = .GetOrdinal("fMTCODE")
              Dim MTIDOrdinal As Int32 = .GetOrdinal("fMTID")
              Dim RowNumOrdinal As Int32 = .GetOrdinal("fROWNUM")
              Dim UnitBriefOrdinal As Int32 = .GetOrdinal("fBRIEF")
              Dim DBCROrdinal As Int32 = .GetOrdinal("fDBCR")
              Dim RowIDOrdinal As Int32 = .GetOrdinal("fROWID")
              Do While (.Read())
                ' A row with fDBCR set becomes the assembled item. Each such row replaces
                ' Complect, so the last one read is kept; every other row becomes an expense line.
                If .GetBoolean(DBCROrdinal) Then
                  Me.Complect = New PrintUtils.MTComplectationResultGridRow
                  With Me.Complect
                    .SyntAcc = DataReader.GetString(AccNumOrdinal)
                    .Name = DataReader.GetString(NameOrdinal)
                    .FullName = DataReader.GetString(FullNameOrdinal)
                    .Code = DataReader.GetString(CodeOrdinal)
                    ' Prices keep 4 decimals and sums keep 2, matching the rounding used in the
                    ' SQL and in the draft branch.
                    .Price = DataReader.GetDecimal(PriceOrdinal).RoundAs(4)
                    .Summ = DataReader.GetDecimal(CostSummOrdinal).RoundAs(2)
                    .UnitBrief = DataReader.GetString(UnitBriefOrdinal)
                    .Quantity = DataReader.GetDecimal(QNTOrdinal).RoundAs(4)
                  End With
                Else
                  Rowxpen = New InnerExpGridRow
                  With Rowxpen
                    .ItemID = DataReader.GetInt32(MTIDOrdinal)
                    .ItemType = "1"
                    .RowNum = DataReader.GetInt16(RowNumOrdinal)
                    .SyntAcc = DataReader.GetString(AccNumOrdinal)
                    .Name = DataReader.GetString(NameOrdinal)
                    .FullName = DataReader.GetString(FullNameOrdinal)
                    .Code = DataReader.GetString(CodeOrdinal)
                    .Price = DataReader.GetDecimal(PriceOrdinal).RoundAs(4)
                    .Summ = DataReader.GetDecimal(CostSummOrdinal).RoundAs(2)
                    .UnitBrief = DataReader.GetString(UnitBriefOrdinal)
                    .Quantity = DataReader.GetDecimal(QNTOrdinal).RoundAs(4)
                    .RowID = DataReader.GetInt32(RowIDOrdinal)
                    Rows.Add(Rowxpen)
                  End With
                End If

              Loop
            End With

            ' The query reads only materials, so the services of a posted document still come from
            ' its specification.
            For Each RowSpt As MTComplectation.MTComplectationSpecificationRow In Doc.ComplectPartsList
              If RowSpt.ItemType = "2" Then
                Rowxpen = New InnerExpGridRow
                With Rowxpen
                  .ItemID = RowSpt.ItemID
                  .ItemType = "2"
                  .RowNum = RowSpt.RowNum
                  .RowID = RowSpt.RowID
                  .SyntAcc = RowSpt.SyntAcc
                  .Name = RowSpt.ItemName
                  .Code = RowSpt.ItemCode
                  .UnitBrief = RowSpt.UnitBrief
                  .Quantity = RowSpt.Quantity.RoundAs(4)
                  .Summ = RowSpt.Summa.RoundAs(2)
                  ' Price is derived rather than stored, for example a sum of 150 and a quantity
                  ' of 4 give 37.5. A zero quantity gives price 0 and avoids a division by zero.
                  If .Quantity <> 0 Then
                    .Price = (.Summ / .Quantity).RoundAs(4)
                  Else
                    .Price = 0
                  End If
                  Rows.Add(Rowxpen)
                End With
              End If
            Next
          End Using
        End With
      End Using
    Else
      For Each RowSpt As MTComplectation.MTComplectationSpecificationRow In Doc.ComplectPartsList
        If RowSpt.ItemType = "1" Then
          ' With no parties selected at all, a material still prints with its quantity but with
          ' zero price and sum.
          If Doc.MTExpDocSelectedPartiesList.Count = 0 Then
            Rowxpen = New InnerExpGridRow
            With Rowxpen
              .ItemID = RowSpt.ItemID
              .ItemType = "1"
              .RowNum = RowSpt.RowNum
              .RowID = RowSpt.RowID
              .SyntAcc = RowSpt.SyntAcc
              .Name = RowSpt.ItemName
              .Code = RowSpt.ItemCode
              .Price = 0
              .Summ = 0
              .UnitBrief = RowSpt.UnitBrief
              .Quantity = RowSpt.Quantity
              Rows.Add(Rowxpen)
            End With
          Else
            Dim gridRow As MTComplectation.MTComplectationSpecificationRow = RowSpt

            ' A party belongs to this specification row when its GridRow equals the row's RowID.
            ' Parties with nothing to expend are ignored. gridRow is copied into a local first so
            ' that the lambda refers to it.
            Dim PartyRowQueryExpression As Func(Of Engines.MTEngine.PartyRow, Boolean) =
              Function(x) x.GridRow = gridRow.RowID AndAlso x.ExpQty > 0
            Dim PartyRowQuery As IEnumerable(Of Engines.MTEngine.PartyRow) =
              Doc.MTExpDocSelectedPartiesList.Where(PartyRowQueryExpression)

            ' A material with no matching party is printed unpriced, the same way as in the case
            ' with no parties at all.
            If PartyRowQuery.Count = 0 Then
              Rowxpen = New InnerExpGridRow
              With Rowxpen
                .ItemID = RowSpt.ItemID
                .ItemType = "1"
                .RowNum = RowSpt.RowNum
                .RowID = RowSpt.RowID
                .SyntAcc = RowSpt.SyntAcc
                .Name = RowSpt.ItemName
                .Code = RowSpt.ItemCode
                .Price = 0
                .Summ = 0
                .UnitBrief = RowSpt.UnitBrief
                .Quantity = RowSpt.Quantity
                Rows.Add(Rowxpen)
              End With
            Else
              ' Each matching party becomes its own row, with the party's account, cost, sum and
              ' quantity; the specification supplies only the item's identity and unit.
              For Each x As Engines.MTEngine.PartyRow In PartyRowQuery
                Rowxpen = New InnerExpGridRow
                With Rowxpen
                  .ItemID = RowSpt.ItemID
                  .ItemType = "1"
                  .RowNum = RowSpt.RowNum
                  .RowID = RowSpt.RowID
                  .SyntAcc = x.SyntAcc
                  .Name = RowSpt.ItemName
                  .Code = RowSpt.ItemCode
                  .Price = x.Cost
                  .Summ = x.ExpSumma
                  .UnitBrief = RowSpt.UnitBrief
                  .Quantity = x.ExpQty

                  Rows.Add(Rowxpen)
                End With
              Next
            End If
          End If
        Else
          ' Services are priced from the specification sum. Unlike the posted branch, quantity and
          ' sum are not rounded here.
          Rowxpen = New InnerExpGridRow
          With Rowxpen
            .ItemID = RowSpt.ItemID
            .ItemType = "2"
            .RowNum = RowSpt.RowNum
            .RowID = RowSpt.RowID
            .SyntAcc = RowSpt.SyntAcc
            .Name = RowSpt.ItemName
            .Code = RowSpt.ItemCode
            .UnitBrief = RowSpt.UnitBrief
            .Quantity = RowSpt.Quantity
            .Summ = RowSpt.Summa
            If .Quantity <> 0 Then
              .Price = (.Summ / .Quantity).RoundAs(4)
            Else
              .Price = 0
            End If
            Rows.Add(Rowxpen)
          End With

        End If
      Next
      ' Material full names come from the materials cache in this branch only; the posted branch
      ' takes them from the query.
      For Each Row As InnerExpGridRow In Rows.Where(Function(x) x.ItemType = "1")
        Dim Materials As Directories.MaterialsCacheRow = BOS.Cache.Materials.GetMaterialByID(Row.ItemID, True)
        If Materials IsNot Nothing Then
          Row.FullName = Materials.FullCaption.Trim()
        End If
      Next
      ' In this branch the assembled item is built from the document header. Its sum is the total
      ' of all expense rows, services included. For example, materials of 100 and services of 20
      ' at quantity 4 give a sum of 120 and a price of 30.
      Me.Complect = New PrintUtils.MTComplectationResultGridRow
      Dim MaterialComplect As Directories.MaterialsCacheRow = BOS.Cache.Materials().GetMaterialByCode(Doc.MTComplectCode, True)
      With Me.Complect
        .Code = Doc.MTComplectCode.Trim()
        If MaterialComplect IsNot Nothing Then
          .Name = MaterialComplect.Caption.Trim()
          .FullName = MaterialComplect.FullCaption.Trim()
          .UnitBrief = MaterialComplect.UnitBrief.Trim()
        End If
        .SyntAcc = Doc.ComplectSyntAcc.Trim()
        .Quantity = Doc.Quantity
        .Summ = Rows.Sum(Function(row) row.Summ).RoundAs(2)
        If .Quantity <> 0 Then
          .Price = (.Summ / .Quantity).RoundAs(4)
        Else
          .Price = 0
        End If
      End With
    End If

    ' Runs in both branches because neither source supplies a full name for services.
    For Each Row As InnerExpGridRow In Rows.Where(Function(x) x.ItemType = "2")
      Dim Services As Directories.ServicesCacheRow = BOS.Cache.Services.GetServiceByID(Row.ItemID, True)
      If Services IsNot Nothing Then
        Row.FullName = Services.FullCaption.Trim()
      End If
    Next
    ' Both lists are built from the same Rows. Compact keeps party prices apart, and
    ' CompactWithoutParty averages them per specification row.
    For Each row As PrintUtils.MTComplectationExpenseGridRow In Me.Compact(Rows)
      Me.MTComplectation.Add(row)
    Next
    For Each row As PrintUtils.MTComplectationExpenseGridRow In Me.CompactWithoutParty(Rows)
      Me.MTComplectationWithoutParty.Add(row)
    Next
    ' Grouping keeps every row's sum, so this equals the total of all expense rows, rounded to 2
    ' places.
    Summ = Me.MTComplectation.Sum(Function(row) row.Summ).RoundAs(2)
  End Sub

  ''' <summary>
  ''' Returns an empty list for a null or empty input. Rows with the same type, item, price and
  ''' account merge, adding their quantities and sums. For example, parties of 2 at 10.5 (21) and 3
  ''' at 10.5 (31.5) print as one line: 5 at 10.5, sum 52.5.
  ''' </summary>
  Private Function Compact(ListToCompact As List(Of InnerExpGridRow)) As List(Of PrintUtils.MTComplectationExpenseGridRow)
    Dim Result As New List(Of PrintUtils.MTComplectationExpenseGridRow)
    If Not IsNothing(ListToCompact) AndAlso ListToCompact.Count > 0 Then
      ' Group By keeps groups in the order their first row appears, so sorting by RowNum keeps the
      ' specification's order in print.
      Dim Rows As IOrderedEnumerable(Of InnerExpGridRow) = ListToCompact.OrderBy(Function(Row) Row.RowNum)
      Dim Groups = From Row In Rows Group By Row.ItemType, Row.ItemID, Row.Price, ExpAcc = Row.SyntAcc Into GroupRow = Group

      For Each GroupRow In Groups
        Dim ExpRow As New PrintUtils.MTComplectationExpenseGridRow
        Dim Quantity As Decimal = 0
        Dim Summ As Decimal = 0

        For Each Row As InnerExpGridRow In GroupRow.GroupRow
          With ExpRow
            ' Descriptive fields are copied while the running totals are zero. A leading row with
            ' zero quantity and zero sum is therefore overwritten by the next row in the group.
            If Quantity + Summ = 0 Then
              .Code = Row.Code
              .FullName = Row.FullName
              .Name = Row.Name
              .Price = Row.Price
              .SyntAcc = Row.SyntAcc
              .UnitBrief = Row.UnitBrief
            End If
            Quantity += Row.Quantity
            Summ += Row.Summ
          End With
        Next
        ExpRow.Quantity = Quantity
        ExpRow.Summ = Summ
        Result.Add(ExpRow)
      Next
    End If
    Return Result
  End Function


  ''' <summary>
  ''' Merges all parties of a specification row into one line and recomputes the price as a weighted
  ''' average. For example, 2 at 10.5 (21) plus 3 at 11 (33) gives 5 with sum 54 and price 10.8.
  ''' </summary>
  Private Function CompactWithoutParty(ListToWithoutPartyCompact As List(Of InnerExpGridRow)) As List(Of PrintUtils.MTComplectationExpenseGridRow)
    Dim Result As New List(Of PrintUtils.MTComplectationExpenseGridRow)
    If Not IsNothing(ListToWithoutPartyCompact) AndAlso ListToWithoutPartyCompact.Count > 0 Then
      Dim Rows As IOrderedEnumerable(Of InnerExpGridRow) = ListToWithoutPartyCompact.OrderBy(Function(Row) Row.RowNum)
      ' RowID alone is not enough as a key, because a material and a service can share a RowID;
      ' ItemType keeps them apart.
      Dim Groups = From Row In Rows Group By Row.RowID, Row.ItemType Into GroupRow = Group
      For Each GroupRow In Groups
        Dim ExpRow As New PrintUtils.MTComplectationExpenseGridRow
        Dim Quantity As Decimal = 0
        Dim Summ As Decimal = 0
        For Each Row As InnerExpGridRow In GroupRow.GroupRow
          With ExpRow
            If Quantity + Summ = 0 Then
              .Code = Row.Code
              .FullName = Row.FullName
              .Name = Row.Name
              .SyntAcc = Row.SyntAcc
              .UnitBrief = Row.UnitBrief
            End If
            Quantity += Row.Quantity
            Summ += Row.Summ
          End With
        Next

        ' Parties of one material can carry different accounts, so the merged material line shows
        ' no account; service lines keep theirs.
        If GroupRow.ItemType = "1" Then
          ExpRow.SyntAcc = String.Empty
        End If

        ' When the sum or the quantity is zero, Price is not assigned and keeps the row type's
        ' default.
        If Summ <> 0 AndAlso Quantity <> 0 Then
          ExpRow.Price = (Summ / Quantity).RoundAs(4)
        End If
        ExpRow.Quantity = Quantity
        ExpRow.Summ = Summ
        Result.Add(ExpRow)
      Next
    End If
    Return Result
  End Function

  Public Property AnalyticGroup1Code As String Implements IAnalyticable.AnalyticGroup1Code
  Public Property AnalyticGroup1Caption As String Implements IAnalyticable.AnalyticGroup1Caption
  Public Property AnalyticGroup2Code As String Implements IAnalyticable.AnalyticGroup2Code
  Public Property AnalyticGroup2Caption As String Implements IAnalyticable.AnalyticGroup2Caption
  Public Property Complect As PrintUtils.MTComplectationResultGridRow
End Class
