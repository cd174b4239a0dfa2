' Moves items from one department and responsible employee (the Out side) to another (the In side)
' and stores the move through the business layer. Import builds a store request and runs attribute
' validation. It then copies the header and specification rows onto a new BusinessObjects.QWMove
' in InitializeDocument and stores it with the final StoreDocument argument True, where InvNum
' passes False. Row numbering is generated here rather than read from the input.
Imports QuataVik.Core.Exchange
Imports QuataVik.Core

Namespace Exchange
    <System.Runtime.Serialization.DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")>
    Public Class QWMove
        Inherits ExchangeBaseDoc

        ''' <summary>
        ''' Specification gets no default, so it stays Nothing unless supplied, and
        ''' InitializeDocument checks for that.
        ''' </summary>
        Public Sub New()
            DocumentNumber = String.Empty
            Comment = String.Empty
            ExpenseDepartmentCode = String.Empty
            ExpenseEmployeeCode = String.Empty
            IncomeDepartmentCode = String.Empty
            IncomeEmployeeCode = String.Empty
            AnalyticGroup1 = String.Empty
            AnalyticGroup2 = String.Empty
        End Sub

#Region "Overrides"

        <Runtime.Serialization.DataMember(IsRequired:=True, Order:=0)>
        <StringValidator(13)>
        Public Property DocumentNumber As String

        <Runtime.Serialization.DataMember(IsRequired:=True, Order:=1)>
        <DateValidator(False)>
        Public Property DocumentDate As Date

        <Runtime.Serialization.DataMember(IsRequired:=False, Order:=2)>
        <StringValidator(255, False)>
        Public Property Comment As String

        <Runtime.Serialization.DataMember(IsRequired:=True, Order:=3)>
        <StringValidator(3)>
        Public Property ExpenseDepartmentCode As String

        <Runtime.Serialization.DataMember(IsRequired:=True, Order:=4)>
        <StringValidator(12)>
        Public Property ExpenseEmployeeCode As String

        <Runtime.Serialization.DataMember(IsRequired:=True, Order:=5)>
        <StringValidator(3)>
        Public Property IncomeDepartmentCode As String

        <Runtime.Serialization.DataMember(IsRequired:=True, Order:=6)>
        <StringValidator(12)>
        Public Property IncomeEmployeeCode As String

        <Runtime.Serialization.DataMember(IsRequired:=False, Order:=7)>
        <StringValidator(12, False)>
        Public Property AnalyticGroup1 As String

        <Runtime.Serialization.DataMember(IsRequired:=False, Order:=8)>
        <StringValidator(12, False)>
        Public Property AnalyticGroup2 As String

        ''' <summary>
        ''' Without IsRequired the serializer treats the list as optional; an empty list and an
        ''' absent one both yield no rows.
        ''' </summary>
        <Runtime.Serialization.DataMember(Order:=9)>
        Public Property Specification As List(Of MTExpenseSpecificationRow)

        Public Overrides Sub Import(bosBase As BusinessObjectsServerBase, mode As ImportMode)
            Dim sr As StoreRequest = CreateStoreRequest(mode)
            ' Validation runs before any copy or store, with a flag that is True for drafts or
            ' deleted documents.
            DoAttributeValidations(sr.MakeDraft OrElse IsDeleted)
            Dim bos As BusinessObjectsServer = DirectCast(bosBase, BusinessObjectsServer)
            Dim bObj As New BusinessObjects.QWMove(bos)
            InitializeDocument(bos, bObj)
            StoreDocument(bos, bObj, sr, True)
        End Sub

        Private Sub InitializeDocument(ByVal bos As BusinessObjectsServer, ByVal doc As BusinessObjects.QWMove)
            With doc
                .DocNum = DocumentNumber
                .DocDate = DocumentDate
                ' Expense fields map to the Out side and Income fields to the In side of the
                ' business object.
                .DepartmentOut = ExpenseDepartmentCode
                .DepartmentIn = IncomeDepartmentCode
                .ResponsePersonOutCode = ExpenseEmployeeCode
                .ResponsePersonInCode = IncomeEmployeeCode
                .AnalyticGroup1 = AnalyticGroup1
                .AnalyticGroup2 = AnalyticGroup2
                .Comment = Comment

                ' Row IDs start at 0 and rise by one per specification entry, in list order.
                Dim rowid As Integer = 0

                If Specification IsNot Nothing Then

                    For Each s In Specification

                        ' PartyMethod is always set to Core.Resources.AutoSelection whatever the
                        ' input row holds, and the input Amount lands in Summa.
                        .QWList.Add(New BusinessObjects.QWMove.QWMoveSpecificationRow(doc) With
                                    {
                                    .MTCode = s.MTCode,
                                    .Quantity = s.Quantity,
                                    .PartyMethod = Core.Resources.AutoSelection,
                                    .ExpenseMethod = s.ExpenseMethod,
                                    .Summa = s.Amount,
                                    .RowID = rowid
                                    })

                        rowid += 1

                    Next

                    ' MaxRowId equals the number of rows added: for three entries the rows get IDs
                    ' 0, 1 and 2 and MaxRowId is 3. With Specification Nothing, this assignment is
                    ' skipped and no rows are added.
                    .MaxRowId = rowid

                End If

            End With

        End Sub

#End Region

    End Class
End Namespace
