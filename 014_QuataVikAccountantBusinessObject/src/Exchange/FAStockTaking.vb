Imports System.Collections.Generic
Imports System.Runtime.Serialization
Imports QuataVik.Core.Exchange
Imports QuataVik.Core

Namespace Exchange

    ''' <summary>
    ''' Exchange contract of a fixed-asset stock-taking document, the counterpart of
    ''' FAStockTaking.PrepareToExport. Import validates these fields and copies them into the
    ''' native FAStockTaking before storing it.
    ''' </summary>
    <DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")> _
    Public Class FAStockTaking
        Inherits ExchangeBaseDoc

        ''' <summary>
        ''' Starts all eleven string properties at String.Empty rather than Nothing, so an instance
        ''' built in code and only partly filled still hands empty strings, not Nothing, to
        ''' validation and to the native document.
        ''' </summary>
        Public Sub New()
            DocumentNumber = String.Empty
            Department = String.Empty
            PersonInChargeCode = String.Empty
            Accounting = String.Empty
            Comment = String.Empty
            CommissionHeadName = String.Empty
            CommissionHeadPosition = String.Empty
            CommissionMember1Name = String.Empty
            CommissionMember1Position = String.Empty
            CommissionMember2Name = String.Empty
            CommissionMember2Position = String.Empty
        End Sub

        ''' <summary>
        ''' The Order values 0 to 13 fix the element order of the contract, and on each string
        ''' property the second StringValidator argument matches its DataMember IsRequired flag; the
        ''' first argument matches the column lengths used elsewhere, such as 12 for codes and 255
        ''' for the comment.
        ''' </summary>
        <DataMember(Order:=0, IsRequired:=True)> _
        <StringValidator(13, True, TrimMode.All)> _
        Public Property DocumentNumber As [String]

        <DataMember(Order:=1, IsRequired:=True)> _
        <DateValidator(False)> _
        Public Property DocumentDate As Date

        <DataMember(Order:=2, IsRequired:=True)> _
        <StringValidator(3, True, TrimMode.All)> _
        Public Property Department As [String]

        ''' <summary>
        ''' Copied into ResponsePersonCode on the native document by InitializeDocument.
        ''' </summary>
        <DataMember(Order:=3, IsRequired:=False)> _
        <StringValidator(12, False, TrimMode.All)> _
        Public Property PersonInChargeCode As [String]

        <DataMember(Order:=4, IsRequired:=False)> _
        <StringValidator(50, False, TrimMode.All)> _
        Public Property Accounting As [String]

        <DataMember(Order:=5, IsRequired:=False)> _
        <StringValidator(255, False, TrimMode.All)> _
        Public Property Comment As [String]

        <DataMember(Order:=6, IsRequired:=False)> _
        <StringValidator(50, False, TrimMode.All)> _
        Public Property CommissionHeadName As [String]

        <DataMember(Order:=7, IsRequired:=False)> _
        <StringValidator(50, False, TrimMode.All)> _
        Public Property CommissionHeadPosition As [String]

        <DataMember(Order:=8, IsRequired:=False)> _
        <StringValidator(50, False, TrimMode.All)> _
        Public Property CommissionMember1Name As [String]

        <DataMember(Order:=9, IsRequired:=False)> _
        <StringValidator(50, False, TrimMode.All)> _
        Public Property CommissionMember1Position As [String]

        <DataMember(Order:=10, IsRequired:=False)> _
        <StringValidator(50, False, TrimMode.All)> _
        Public Property CommissionMember2Name As [String]

        <DataMember(Order:=11, IsRequired:=False)> _
        <StringValidator(50, False, TrimMode.All)> _
        Public Property CommissionMember2Position As [String]

        ''' <summary>
        ''' With no IsRequired given, DataMember defaults it to False, so either list may be absent
        ''' from the incoming data and stay Nothing; InitializeDocument checks for that before
        ''' reading it.
        ''' </summary>
        <DataMember(Order:=12)> _
        Public Property FAStockTakingList As List(Of FAStockTakingSpecificationRow)

        <DataMember(Order:=13)> _
        Public Property FASurPlusList As List(Of FASurplusSpecificationRow)

        ''' <summary>
        ''' The order matters: the store request is made first because its MakeDraft flag, or-ed
        ''' with IsDeleted, is the flag passed to attribute validation, and only then is the native
        ''' document created, filled and stored. DirectCast throws InvalidCastException if bosBase
        ''' is not a BusinessObjectsServer.
        ''' </summary>
        Public Overrides Sub Import(bosBase As QuataVik.Core.BusinessObjectsServerBase, mode As ImportMode)
            Dim sr As QuataVik.Core.StoreRequest = CreateStoreRequest(mode)
            DoAttributeValidations(sr.MakeDraft OrElse IsDeleted)
            Dim bos As BusinessObjectsServer = DirectCast(bosBase, BusinessObjectsServer)
            Dim doc As New QuataVik.Accountant.BusinessObjects.FAStockTaking(bos)
            InitializeDocument(doc)
            StoreDocument(bos, doc, sr, False)
        End Sub

        ''' <summary>
        ''' Estimated quantity and value go to the book (Acc) fields; rows are numbered from zero.
        ''' </summary>
        Private Sub InitializeDocument(ByVal doc As QuataVik.Accountant.BusinessObjects.FAStockTaking)
            ' Header fields map one to one, though some names differ: DocumentDate goes to
            ' DocDate, DocumentNumber to DocNum, Department to FADepartment and Accounting to
            ' FAAccounting.
            With doc
                .DocDate = Me.DocumentDate
                .DocNum = Me.DocumentNumber
                .FADepartment = Me.Department
                .ResponsePersonCode = Me.PersonInChargeCode
                .FAAccounting = Me.Accounting
                .Comment = Me.Comment
                .CommissionHeadName = Me.CommissionHeadName
                .CommissionHeadPosition = Me.CommissionHeadPosition
                .CommissionMember1Name = Me.CommissionMember1Name
                .CommissionMember1Position = Me.CommissionMember1Position
                .CommissionMember2Name = Me.CommissionMember2Name
                .CommissionMember2Position = Me.CommissionMember2Position

                ' RowNum follows list order: three incoming rows get RowNum 0, 1 and 2, whatever
                ' their positions were in the sender's own document.
                Dim rowNumber As Short = 0
                ' A Nothing list adds no rows and leaves the native list as the native constructor
                ' left it.
                If Me.FAStockTakingList IsNot Nothing Then
                    For Each row In Me.FAStockTakingList
                        ' Only the incoming quantity and value pairs and the inventory code are
                        ' carried over; the estimated pair becomes the book pair, AccQuantity and
                        ' AccValue.
                        .FAStockTakingList.Add(New QuataVik.Accountant.BusinessObjects.FAStockTaking.FAStockTakingSpecificationRow() With {
                                    .InvNumCode = row.InvNumCode,
                                    .AccQuantity = row.EstimatedQuantity,
                                    .ActualQuantity = row.ActualQuantity,
                                    .AccValue = row.EstimatedValue,
                                    .ActualValue = row.ActualValue,
                                    .RowNum = rowNumber
                            })
                        rowNumber += 1S
                    Next
                End If

                ' The counter is reset so surplus rows are numbered on their own: with three
                ' stock-taking rows and two surplus rows, the surplus rows get 0 and 1, not 3 and
                ' 4.
                rowNumber = 0
                If Me.FASurPlusList IsNot Nothing Then
                    For Each row In Me.FASurPlusList
                        ' The contract's Name field becomes InvNumName here, because a surplus
                        ' asset has no book record to take its name from and the name must come
                        ' from the incoming row itself.
                        .FASurplusList.Add(New QuataVik.Accountant.BusinessObjects.FAStockTaking.FASurplusSpecificationRow() With {
                                    .InvNumCode = row.InvNumCode,
                                    .InvNumName = row.Name,
                                    .ActualValue = row.ActualValue,
                                    .MakeYear = row.MakeYear,
                                    .SerialNum = row.SerialNum,
                                    .Passport = row.Passport,
                                    .RowNum = rowNumber
                            })
                        rowNumber += 1S
                    Next
                End If
            End With
        End Sub
    End Class
End Namespace
