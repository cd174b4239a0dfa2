' Turns fixed-asset movement documents received through a data contract into server-side movement
' documents and stores them. FAMovement holds the header fields and a list of specification rows;
' FATemporaryDemounting, FAReturnInOperation, FAPuttingIntoOperation and FAWriteOff reuse that
' contract. Each of them differs only in which server document it creates. Every Import follows
' the same order: build a store request from the mode, run the attribute validations, cast the
' server, create the document, fill the header through InitializeDocumentCommon, append one server
' row per incoming row, then call StoreDocument.
Imports System.Runtime.Serialization
Imports QuataVik.Core.Validators
Imports QuataVik.Core.Exchange
Imports QuataVik.Core.ValidatorAttributes
Imports QuataVik.Core

Namespace Exchange

    ''' <summary>
    ''' One incoming specification row naming an inventory number and three account codes, plus two
    ''' optional depreciation flags.
    ''' </summary>
    <DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
    Public Class FAMoveSpecificationRow

        ''' <summary>
        ''' With IsRequired set, DataContractSerializer rejects a message that lacks this element.
        ''' Order fixes the element sequence the serializer expects.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=0)>
        <StringValidator(12, True, TrimMode.All)>
        Public Property InvNumCode As String = String.Empty

        <DataMember(IsRequired:=True, Order:=1)>
        <StringValidator(12, True, TrimMode.All)>
        Public Property BalSyntAccount As String = String.Empty

        <DataMember(IsRequired:=True, Order:=2)>
        <StringValidator(12, True, TrimMode.All)>
        Public Property DepSyntAccount As String = String.Empty

        <DataMember(IsRequired:=True, Order:=3)>
        <StringValidator(12, True, TrimMode.All)>
        Public Property ExpSyntAccount As String = String.Empty

        ''' <summary>
        ''' Order jumps from 3 to 7 here. These two flags are optional, so a message without them
        ''' leaves both at False.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=7)>
        Public Property FinIsDepreciate As Boolean = False

        <DataMember(IsRequired:=False, Order:=8)>
        Public Property TaxIsDepreciate As Boolean = False

    End Class

    ''' <summary>
    ''' Header of a movement document, with an out side (department and responsible person, both
    ''' required) and an in side (both optional), plus analytics and comment. The specification rows
    ''' follow the header.
    ''' </summary>
    <DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
    Public Class FAMovement
        Inherits ExchangeBaseDoc

        <DataMember(IsRequired:=True, Order:=0)>
        <DateValidator(False)>
        Public Property DocumentDate As Date

        <DataMember(IsRequired:=False, Order:=1)>
        <StringValidator(13, False, TrimMode.All)>
        Public Property DocumentNumber As String = String.Empty

        <DataMember(IsRequired:=True, Order:=2)>
        <StringValidator(3, True, TrimMode.All)>
        Public Property DepartmentOut As String = String.Empty

        <DataMember(IsRequired:=True, Order:=3)>
        <StringValidator(12, True, TrimMode.All)>
        Public Property ResponsePersonCodeOut As String = String.Empty

        <DataMember(IsRequired:=False, Order:=4)>
        <StringValidator(3, False, TrimMode.All)>
        Public Property DepartmentIn As String = String.Empty

        <DataMember(IsRequired:=False, Order:=5)>
        <StringValidator(12, False, TrimMode.All)>
        Public Property ResponsePersonCodeIn As String = String.Empty

        <DataMember(IsRequired:=False, Order:=6)>
        <StringValidator(12, False, TrimMode.All)>
        Public Property AnalyticGroup1 As String = String.Empty

        <DataMember(IsRequired:=False, Order:=7)>
        <StringValidator(12, False, TrimMode.All)>
        Public Property AnalyticGroup2 As String = String.Empty

        <DataMember(IsRequired:=False, Order:=8)>
        <StringValidator(255, False, TrimMode.All)>
        Public Property Comment As String = String.Empty

        ''' <summary>
        ''' Has no initializer, so it stays Nothing when the message carries no Specification
        ''' element. InitializeDocument checks for that.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=9)>
        Public Property Specification As List(Of FAMoveSpecificationRow)

        ''' <summary>
        ''' Creates a FAMOV_Movement; each subclass overrides this only to create its own document
        ''' type.
        ''' </summary>
        Public Overrides Sub Import(ByVal bosBase As BusinessObjectsServerBase, ByVal mode As ImportMode)

            Dim sRq As StoreRequest = CreateStoreRequest(mode)
            ' The store request is built first because its MakeDraft value, or'ed with IsDeleted,
            ' decides the flag given to the validations. Validation runs before any server
            ' document exists.
            DoAttributeValidations(sRq.MakeDraft OrElse Me.IsDeleted)

            ' CType requires the passed server to be a BusinessObjectsServer, which the document
            ' constructors need.
            Dim bos As BusinessObjectsServer = CType(bosBase, BusinessObjectsServer)

            Dim doc As New FAMOV_Movement(bos)

            ' Header and rows must be filled before StoreDocument, which receives the finished
            ' document together with the request built above.
            InitializeDocument(bos, doc)
            StoreDocument(bos, doc, sRq, False)

        End Sub

        ''' <summary>
        ''' Private, so each subclass's Import binds to its own InitializeDocument with its own
        ''' document type rather than this one.
        ''' </summary>
        Private Sub InitializeDocument(ByVal bos As BusinessObjectsServer, ByVal doc As FAMOV_Movement)

            InitializeDocumentCommon(doc)

            ' A missing list yields a document with no rows; an empty list does the same without
            ' error.
            If Specification IsNot Nothing Then
                For Each famr As FAMoveSpecificationRow In Specification
                    ' Only the inventory number and the three accounts are set on the server row
                    ' here.
                    Dim specRow As New FAMOV_Movement.FAMoveSpecificationRow(doc) With {
                        .InvNumCode = famr.InvNumCode,
                        .BalSyntAccount = famr.BalSyntAccount,
                        .DepSyntAccount = famr.DepSyntAccount,
                        .ExpSyntAccount = famr.ExpSyntAccount
                    }
                    ' Rows are appended in incoming order, so FAMoveList keeps the sequence of the
                    ' message. Duplicates are added as they come.
                    doc.FAMoveList.Add(specRow)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Protected so every subclass shares the header mapping. It copies the nine header values
        ''' one-to-one, including empty strings for optional fields left unset.
        ''' </summary>
        Protected Sub InitializeDocumentCommon(ByVal doc As FAMOV_Movement)

            doc.DocNum = DocumentNumber
            doc.DocDate = DocumentDate
            doc.DepartmentOut = DepartmentOut
            doc.ResponsePersonOutCode = ResponsePersonCodeOut
            doc.DepartmentIn = DepartmentIn
            doc.ResponsePersonInCode = ResponsePersonCodeIn
            doc.AnalyticGroup1 = AnalyticGroup1
            doc.AnalyticGroup2 = AnalyticGroup2
            doc.Comment = Comment

        End Sub
    End Class

    ''' <summary>
    ''' Same contract as FAMovement, stored as a FATMP_TemporaryDemounting document.
    ''' </summary>
    <DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
    Public Class FATemporaryDemounting
        Inherits FAMovement

        Public Overrides Sub Import(ByVal bosBase As BusinessObjectsServerBase, ByVal mode As ImportMode)

            Dim sRq As StoreRequest = CreateStoreRequest(mode)
            DoAttributeValidations(sRq.MakeDraft OrElse Me.IsDeleted)

            Dim bos As BusinessObjectsServer = CType(bosBase, BusinessObjectsServer)

            Dim doc As New FATMP_TemporaryDemounting(bos)

            ' Resolves to the private overload below, since the base one is not visible from this
            ' class.
            InitializeDocument(bos, doc)
            StoreDocument(bos, doc, sRq, False)

        End Sub

        Private Sub InitializeDocument(ByVal bos As BusinessObjectsServer, ByVal doc As FATMP_TemporaryDemounting)

            ' The document is passed where a FAMOV_Movement is expected, so the shared header
            ' mapping applies to it unchanged.
            InitializeDocumentCommon(doc)

            If Specification IsNot Nothing Then
                For Each famr As FAMoveSpecificationRow In Specification
                    ' Rows are still the FAMOV_Movement row type, built against this document.
                    ' Unlike the base mapping, both depreciation flags are copied too.
                    Dim specRow As New FAMOV_Movement.FAMoveSpecificationRow(doc) With {
                        .InvNumCode = famr.InvNumCode,
                        .BalSyntAccount = famr.BalSyntAccount,
                        .DepSyntAccount = famr.DepSyntAccount,
                        .ExpSyntAccount = famr.ExpSyntAccount,
                        .FinIsDepreciate = famr.FinIsDepreciate,
                        .TaxIsDepreciate = famr.TaxIsDepreciate
                    }
                    doc.FAMoveList.Add(specRow)
                Next
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Same contract as FAMovement, stored as a FARIO_ReturnInOperation document, with rows
    ''' carrying both depreciation flags.
    ''' </summary>
    <DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
    Public Class FAReturnInOperation
        Inherits FAMovement

        Public Overrides Sub Import(ByVal bosBase As BusinessObjectsServerBase, ByVal mode As ImportMode)

            Dim sRq As StoreRequest = CreateStoreRequest(mode)
            DoAttributeValidations(sRq.MakeDraft OrElse Me.IsDeleted)

            Dim bos As BusinessObjectsServer = CType(bosBase, BusinessObjectsServer)

            Dim doc As New FARIO_ReturnInOperation(bos)

            InitializeDocument(bos, doc)
            StoreDocument(bos, doc, sRq, False)

        End Sub

        Private Sub InitializeDocument(ByVal bos As BusinessObjectsServer, ByVal doc As FARIO_ReturnInOperation)

            InitializeDocumentCommon(doc)

            If Specification IsNot Nothing Then
                For Each famr As FAMoveSpecificationRow In Specification
                    Dim specRow As New FAMOV_Movement.FAMoveSpecificationRow(doc) With {
                            .InvNumCode = famr.InvNumCode,
                            .BalSyntAccount = famr.BalSyntAccount,
                            .DepSyntAccount = famr.DepSyntAccount,
                            .ExpSyntAccount = famr.ExpSyntAccount,
                            .FinIsDepreciate = famr.FinIsDepreciate,
                            .TaxIsDepreciate = famr.TaxIsDepreciate
                        }
                    doc.FAMoveList.Add(specRow)
                Next
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Same contract as FAMovement, stored as a FAPIO_PuttingIntoOperation document, with rows
    ''' carrying both depreciation flags.
    ''' </summary>
    <DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
    Public Class FAPuttingIntoOperation
        Inherits FAMovement

        Public Overrides Sub Import(ByVal bosBase As BusinessObjectsServerBase, ByVal mode As ImportMode)

            Dim sRq As StoreRequest = CreateStoreRequest(mode)
            DoAttributeValidations(sRq.MakeDraft OrElse Me.IsDeleted)

            Dim bos As BusinessObjectsServer = CType(bosBase, BusinessObjectsServer)

            Dim doc As New FAPIO_PuttingIntoOperation(bos)

            InitializeDocument(bos, doc)
            StoreDocument(bos, doc, sRq, False)

        End Sub

        Private Sub InitializeDocument(ByVal bos As BusinessObjectsServer, ByVal doc As FAPIO_PuttingIntoOperation)

            InitializeDocumentCommon(doc)

            If Specification IsNot Nothing Then
                For Each famr As FAMoveSpecificationRow In Specification
                    Dim specRow As New FAMOV_Movement.FAMoveSpecificationRow(doc) With {
                            .InvNumCode = famr.InvNumCode,
                            .BalSyntAccount = famr.BalSyntAccount,
                            .DepSyntAccount = famr.DepSyntAccount,
                            .ExpSyntAccount = famr.ExpSyntAccount,
                            .FinIsDepreciate = famr.FinIsDepreciate,
                            .TaxIsDepreciate = famr.TaxIsDepreciate
                        }
                    doc.FAMoveList.Add(specRow)
                Next
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Same contract as FAMovement, stored as a FAOFF_WriteOff document, with rows carrying both
    ''' depreciation flags.
    ''' </summary>
    <DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
    Public Class FAWriteOff
        Inherits FAMovement

        Public Overrides Sub Import(ByVal bosBase As BusinessObjectsServerBase, ByVal mode As ImportMode)

            Dim sRq As StoreRequest = CreateStoreRequest(mode)
            DoAttributeValidations(sRq.MakeDraft OrElse Me.IsDeleted)

            Dim bos As BusinessObjectsServer = CType(bosBase, BusinessObjectsServer)

            Dim doc As New FAOFF_WriteOff(bos)

            InitializeDocument(bos, doc)
            StoreDocument(bos, doc, sRq, False)

        End Sub

        Private Sub InitializeDocument(ByVal bos As BusinessObjectsServer, ByVal doc As FAOFF_WriteOff)

            InitializeDocumentCommon(doc)
            If Specification IsNot Nothing Then
                For Each famr As FAMoveSpecificationRow In Specification

                    Dim specRow As New FAMOV_Movement.FAMoveSpecificationRow(doc) With {
                        .InvNumCode = famr.InvNumCode,
                        .BalSyntAccount = famr.BalSyntAccount,
                        .DepSyntAccount = famr.DepSyntAccount,
                        .ExpSyntAccount = famr.ExpSyntAccount,
                        .FinIsDepreciate = famr.FinIsDepreciate,
                        .TaxIsDepreciate = famr.TaxIsDepreciate
                    }

                    ' Appended in message order, as in the other document types.
                    doc.FAMoveList.Add(specRow)

                Next
            End If
        End Sub
    End Class

End Namespace
