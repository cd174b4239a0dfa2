' Exchange documents that arrive as serialized data contracts are turned into accounting business
' documents on the server. Each Import override follows the same order: it builds a store request
' from the import mode, runs attribute validations with a flag for draft or deleted input, casts
' the server to the accountant BusinessObjectsServer, creates the matching business document,
' copies fields into it and stores it. PartnerRevaluation reuses every field and the copy routine
' of SyntAccRevaluation and differs only in which business document it creates. FASTR and FAAMT
' also carry an optional list of specification rows, each copied into a child row of the business
' document.
Imports QuataVik.Core
Imports QuataVik.Core.Exchange
Imports QuataVik.Accountant.BusinessObjects.Exchange
Namespace Exchange
    ''' <summary>
    ''' Exchange form of a revaluation document: a source account with currency, partner and two
    ''' analytics, plus separate income and expense account targets, a rounding value and a flag for
    ''' using the previous day's rate.
    ''' </summary>
    <System.Runtime.Serialization.DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
    Public Class SyntAccRevaluation
        Inherits ExchangeBaseDoc
        ''' <summary>
        ''' Every string starts as String.Empty, so an instance built in code with only some members
        ''' set hands empty strings rather than Nothing to InitializeDocument; RoundDegree and
        ''' PrevDayRate get their type defaults.
        ''' </summary>
        Public Sub New()
            DocumentNumber = String.Empty
            CurrencyCode = String.Empty
            SyntAcc = String.Empty
            PartnerCode = String.Empty
            Analytic1Code = String.Empty
            Analytic2Code = String.Empty
            IncomeSyntAcc = String.Empty
            IncomePartnerCode = String.Empty
            IncomeAccAnalyticGroup1 = String.Empty
            IncomeAccAnalyticGroup2 = String.Empty
            ExpenseSyntAcc = String.Empty
            ExpensePartnerCode = String.Empty
            ExpenseAccAnalyticGroup1 = String.Empty
            ExpenseAccAnalyticGroup2 = String.Empty
            RoundDegree = 0
            PrevDayRate = False
            Comment = String.Empty
        End Sub
        ''' <summary>
        ''' DataMember Order fixes the element order in the serialized contract, and IsRequired=True
        ''' makes deserialization reject a message that omits this member.
        ''' </summary>
        <DateValidator(False),
        System.Runtime.Serialization.DataMember(Order:=0, IsRequired:=True)>
        Public Property DocumentDate As Date

        <StringValidator(13, False, TrimMode.All),
        System.Runtime.Serialization.DataMember(Order:=1, IsRequired:=False)>
        Public Property DocumentNumber As String

        <StringValidator(3, True, TrimMode.All),
        System.Runtime.Serialization.DataMember(Order:=2, IsRequired:=True)>
        Public Property CurrencyCode As String

        <StringValidator(12, True, TrimMode.All),
        System.Runtime.Serialization.DataMember(Order:=3, IsRequired:=True)>
        Public Property SyntAcc As String

        <StringValidator(12, False, TrimMode.All),
        System.Runtime.Serialization.DataMember(Order:=4, IsRequired:=False)>
        Public Property PartnerCode As String

        <StringValidator(12, False, TrimMode.All),
        System.Runtime.Serialization.DataMember(Order:=5, IsRequired:=False)>
        Public Property Analytic1Code As String

        <StringValidator(12, False, TrimMode.All),
        System.Runtime.Serialization.DataMember(Order:=6, IsRequired:=False)>
        Public Property Analytic2Code As String

        <StringValidator(12, True, TrimMode.All),
        System.Runtime.Serialization.DataMember(Order:=7, IsRequired:=False)>
        Public Property IncomeSyntAcc As String

        <NumberValidator(1, 0, False, False),
        System.Runtime.Serialization.DataMember(Order:=8, IsRequired:=False)>
        Public Property IncomePartnerCode As String

        <StringValidator(12, False, TrimMode.All),
        System.Runtime.Serialization.DataMember(Order:=9, IsRequired:=False)>
        Public Property IncomeAccAnalyticGroup1 As String

        <StringValidator(12, False, TrimMode.All),
        System.Runtime.Serialization.DataMember(Order:=10, IsRequired:=False)>
        Public Property IncomeAccAnalyticGroup2 As String

        <StringValidator(12, True, TrimMode.All),
        System.Runtime.Serialization.DataMember(Order:=11, IsRequired:=False)>
        Public Property ExpenseSyntAcc As String

        <NumberValidator(1, 0, False, False),
        System.Runtime.Serialization.DataMember(Order:=12, IsRequired:=False)>
        Public Property ExpensePartnerCode As String

        <StringValidator(12, False, TrimMode.All),
        System.Runtime.Serialization.DataMember(Order:=13, IsRequired:=False)>
        Public Property ExpenseAccAnalyticGroup1 As String

        <StringValidator(12, False, TrimMode.All),
        System.Runtime.Serialization.DataMember(Order:=14, IsRequired:=False)>
        Public Property ExpenseAccAnalyticGroup2 As String

        <StringValidator(12, True, TrimMode.All),
        System.Runtime.Serialization.DataMember(Order:=15, IsRequired:=False)>
        Public Property RoundDegree As Integer

        ''' <summary>
        ''' Required in the contract, so a message must carry this flag even when it is False.
        ''' </summary>
        <System.Runtime.Serialization.DataMember(Order:=16, IsRequired:=True)>
        Public Property PrevDayRate As Boolean


        <StringValidator(255, False, TrimMode.All),
        System.Runtime.Serialization.DataMember(Order:=17, IsRequired:=False)>
        Public Property Comment As String

        ''' <summary>
        ''' CreateStoreRequest runs first because its MakeDraft value feeds the validation call;
        ''' validation then runs before any business object exists. DirectCast throws
        ''' InvalidCastException if bosBase is not the accountant BusinessObjectsServer.
        ''' </summary>
        Public Overrides Sub Import(bosBase As BusinessObjectsServerBase, mode As ImportMode)
            Dim stReq As StoreRequest = CreateStoreRequest(mode)
            DoAttributeValidations(stReq.MakeDraft OrElse IsDeleted)
            Dim bos As BusinessObjectsServer = DirectCast(bosBase, BusinessObjectsServer)
            ' Global is needed because inside Namespace Exchange the bare name SyntAccRevaluation
            ' would resolve to this exchange class, not to the business document.
            Dim doc As New Global.QuataVik.Accountant.BusinessObjects.SyntAccRevaluation(bos)
            InitializeDocument(doc)
            StoreDocument(bos, doc, stReq, False)

        End Sub
        ''' <summary>
        ''' Protected so PartnerRevaluation can reuse it; because PartnerRevaluation passes its own
        ''' business document here, that type must be assignable to the business SyntAccRevaluation.
        ''' Several names differ between the two sides, for example Analytic1Code goes to
        ''' AnalyticGroup1 and IncomePartnerCode to IncAccPartnerCode.
        ''' </summary>
        Protected Sub InitializeDocument(ByVal doc As Global.QuataVik.Accountant.BusinessObjects.SyntAccRevaluation)
            With doc
                .DocDate = DocumentDate
                .DocNum = DocumentNumber
                .CurrCode = CurrencyCode
                ' Inside With doc, the dotted name on the left targets the business document while
                ' the bare name on the right reads this exchange object's property of the same
                ' name.
                .SyntAcc = SyntAcc
                .PartnerCode = PartnerCode
                .AnalyticGroup1 = Analytic1Code
                .AnalyticGroup2 = Analytic2Code
                .IncomeSyntAcc = IncomeSyntAcc
                .IncAccPartnerCode = IncomePartnerCode
                .IncAccAnalyticGroup1 = IncomeAccAnalyticGroup1
                .IncAccAnalyticGroup2 = IncomeAccAnalyticGroup2
                .ExpenseSyntAcc = ExpenseSyntAcc
                .ExpAccPartnerCode = ExpensePartnerCode
                .ExpAccAnalyticGroup1 = ExpenseAccAnalyticGroup1
                .ExpAccAnalyticGroup2 = ExpenseAccAnalyticGroup2
                .RoundDegree = RoundDegree
                .PrevDayRate = PrevDayRate
                .Comment = Comment
            End With
        End Sub
    End Class
    ''' <summary>
    ''' Inherits all members, the constructor defaults and InitializeDocument; it carries its own
    ''' DataContract attribute because that attribute is not inherited by derived classes.
    ''' </summary>
    <System.Runtime.Serialization.DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
    Public Class PartnerRevaluation
        Inherits SyntAccRevaluation
        ''' <summary>
        ''' Same steps as the base Import; only the created business document is the business
        ''' PartnerRevaluation.
        ''' </summary>
        Public Overrides Sub Import(bosBase As BusinessObjectsServerBase, mode As ImportMode)
            Dim stReq As StoreRequest = CreateStoreRequest(mode)
            DoAttributeValidations(stReq.MakeDraft OrElse IsDeleted)
            Dim bos As BusinessObjectsServer = DirectCast(bosBase, BusinessObjectsServer)
            Dim doc As New Global.QuataVik.Accountant.BusinessObjects.PartnerRevaluation(bos)
            InitializeDocument(doc)
            StoreDocument(bos, doc, stReq, False)

        End Sub

    End Class

    ''' <summary>
    ''' One specification row of a FASTR document, exposed to COM with a fixed GUID and an AutoDual
    ''' class interface so COM clients can set its properties by early or late binding.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)>
    <System.Runtime.InteropServices.Guid("0FEC6190-B159-4243-A196-E8681C1D791F")>
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
    <System.Runtime.Serialization.DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
    Public Class FASTRSpecificationRow
        ''' <summary>
        ''' Numeric members not set here keep their type defaults, so a row added through AddRow has
        ''' zero useful lives and liquidation sums until the caller sets them.
        ''' </summary>
        Public Sub New()
            InvNumCode = String.Empty
            FinIsDepreciate = False
            TaxIsDepreciate = False
            EmptyArgs = 0
        End Sub
        <StringValidator(12, True, TrimMode.All),
          System.Runtime.Serialization.DataMember(Order:=0, IsRequired:=True)>
        Public Property InvNumCode As String

        ''' <summary>
        ''' Required in the contract; the value is copied into the business row's FinUslLife.
        ''' </summary>
        <NumberValidator(4, 0, True, False),
         System.Runtime.Serialization.DataMember(Order:=1, IsRequired:=True)>
        Public Property FinUsefulLife As Short

        ''' <summary>
        ''' Optional in the contract; when omitted the Decimal stays 0 and 0 is what gets copied.
        ''' </summary>
        <NumberValidator(16, 2, False, False),
           System.Runtime.Serialization.DataMember(Order:=2, IsRequired:=False)>
        Public Property FinLiqSum As Decimal

        <System.Runtime.Serialization.DataMember(Order:=3, IsRequired:=True)>
        Public Property FinIsDepreciate As Boolean

        <NumberValidator(4, 0, True, False),
         System.Runtime.Serialization.DataMember(Order:=4, IsRequired:=True)>
        Public Property TaxUsefulLife As Short

        <NumberValidator(16, 2, False, False),
           System.Runtime.Serialization.DataMember(Order:=5, IsRequired:=False)>
        Public Property TaxLiqSum As Decimal

        <System.Runtime.Serialization.DataMember(Order:=6, IsRequired:=True)>
        Public Property TaxIsDepreciate As Boolean

        ''' <summary>
        ''' Not a DataMember, so it is neither serialized nor copied into the business row by
        ''' FASTR.InitializeDocument.
        ''' </summary>
        Public Property EmptyArgs As Short
    End Class
    ''' <summary>
    ''' COM-visible exchange form of a FASTR document: a header with date, number, two analytics and
    ''' a comment, plus a list of FASTRSpecificationRow items that becomes the business document's
    ''' FASTRList.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)>
    <System.Runtime.InteropServices.Guid("B690A3E7-5C10-4716-8934-F7A7499D1C2D")>
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
    <System.Runtime.Serialization.DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
    Public Class FASTR
        Inherits ExchangeBaseDoc
        ''' <summary>
        ''' Specification is left as Nothing here; both AddRow and InitializeDocument handle that
        ''' case.
        ''' </summary>
        Public Sub New()

            DocumentNumber = String.Empty
            AnalyticGroup1 = String.Empty
            AnalyticGroup2 = String.Empty
            Comment = String.Empty

        End Sub
        <DateValidator(False),
        System.Runtime.Serialization.DataMember(Order:=0, IsRequired:=True)>
        Public Property DocumentDate As Date

        <StringValidator(13, False, TrimMode.All),
          System.Runtime.Serialization.DataMember(Order:=1, IsRequired:=False)>
        Public Property DocumentNumber As String

        <StringValidator(12, False, TrimMode.All),
         System.Runtime.Serialization.DataMember(Order:=2, IsRequired:=False)>
        Public Property AnalyticGroup1 As String

        <StringValidator(12, False, TrimMode.All),
           System.Runtime.Serialization.DataMember(Order:=3, IsRequired:=False)>
        Public Property AnalyticGroup2 As String


        <StringValidator(255, False, TrimMode.All),
           System.Runtime.Serialization.DataMember(Order:=4, IsRequired:=False)>
        Public Property Comment As String


        ''' <summary>
        ''' Optional, so after deserialization this can be Nothing when the message carries no
        ''' specification.
        ''' </summary>
        <System.Runtime.Serialization.DataMember(Order:=5, IsRequired:=False)>
        Public Property Specification As List(Of FASTRSpecificationRow)

        ''' <summary>
        ''' The business document created here is FASTR_StartDate; the rest matches the other Import
        ''' overrides.
        ''' </summary>
        Public Overrides Sub Import(bosBase As BusinessObjectsServerBase, mode As ImportMode)
            Dim stReq As StoreRequest = CreateStoreRequest(mode)
            DoAttributeValidations(stReq.MakeDraft OrElse IsDeleted)
            Dim bos As BusinessObjectsServer = DirectCast(bosBase, BusinessObjectsServer)
            Dim doc As New FASTR_StartDate(bos)
            InitializeDocument(bos, doc)
            StoreDocument(bos, doc, stReq, False)

        End Sub
        ''' <summary>
        ''' Copies the header, then turns each exchange row into a child row of doc in list order; a
        ''' Nothing or empty Specification leaves FASTRList without added rows. Row names differ on
        ''' the business side, FinUsefulLife going to FinUslLife and TaxUsefulLife to TaxUslLife.
        ''' </summary>
        Private Sub InitializeDocument(ByVal bos As BusinessObjectsServer, ByVal doc As FASTR_StartDate)
            With doc
                .DocNum = DocumentNumber
                .DocDate = DocumentDate
                .AnalyticGroup1 = AnalyticGroup1
                .AnalyticGroup2 = AnalyticGroup2
                .Comment = Comment
                If Specification IsNot Nothing Then
                    For Each rowt As FASTRSpecificationRow In Specification
                        ' The row is created with doc as its parent but still has to be added to
                        ' the list below to become part of the document.
                        Dim row As New FASTR_StartDate.FASTRSpecificationRow(doc)
                        With row
                            .InvNumCode = rowt.InvNumCode
                            .FinUslLife = rowt.FinUsefulLife
                            .FinLiqSum = rowt.FinLiqSum
                            .FinIsDepreciate = rowt.FinIsDepreciate
                            .TaxUslLife = rowt.TaxUsefulLife
                            .TaxLiqSum = rowt.TaxLiqSum
                            .TaxIsDepreciate = rowt.TaxIsDepreciate
                        End With
                        ' The inner With row has ended, so the leading dot refers to doc again and
                        ' the row joins doc's FASTRList.
                        .FASTRList.Add(row)
                    Next
                End If
            End With
        End Sub
        ''' <summary>
        ''' Creates the list on first use and appends a row with constructor defaults; the returned
        ''' object is the instance held in the list, so setting its properties afterwards changes
        ''' what Import copies. Two calls on a new FASTR leave Specification with two rows.
        ''' </summary>
        Public Function AddRow() As FASTRSpecificationRow
            If Me.Specification Is Nothing Then
                Me.Specification = New List(Of FASTRSpecificationRow)
            End If
            Dim row As New FASTRSpecificationRow
            Me.Specification.Add(row)
            Return row
        End Function

    End Class

    ''' <summary>
    ''' Specification row of a FAAMT document, pairing an inventory number code with an expense
    ''' account; both members are required in the contract.
    ''' </summary>
    <System.Runtime.Serialization.DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
    Public Class FAAMTSpecificationRow
        Public Sub New()
            InvNumCode = String.Empty
            ExpSyntAccount = String.Empty
        End Sub
        <StringValidator(12, True, TrimMode.All),
         System.Runtime.Serialization.DataMember(Order:=0, IsRequired:=True)>
        Public Property InvNumCode As String

        <StringValidator(12, True, TrimMode.All),
           System.Runtime.Serialization.DataMember(Order:=2, IsRequired:=True)>
        Public Property ExpSyntAccount As String

    End Class

    ''' <summary>
    ''' Exchange form of a FAAMT document with the same header members as FASTR and a list of
    ''' FAAMTSpecificationRow items that becomes the business document's FAAmortList.
    ''' </summary>
    <System.Runtime.Serialization.DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
    Public Class FAAMT
        Inherits ExchangeBaseDoc
        Public Sub New()

            DocumentNumber = String.Empty
            AnalyticGroup1 = String.Empty
            AnalyticGroup2 = String.Empty
            Comment = String.Empty

        End Sub
        <DateValidator(False),
        System.Runtime.Serialization.DataMember(Order:=0, IsRequired:=True)>
        Public Property DocumentDate As Date

        <StringValidator(13, False, TrimMode.All),
          System.Runtime.Serialization.DataMember(Order:=1, IsRequired:=False)>
        Public Property DocumentNumber As String

        <StringValidator(12, False, TrimMode.All),
         System.Runtime.Serialization.DataMember(Order:=2, IsRequired:=False)>
        Public Property AnalyticGroup1 As String

        <StringValidator(12, False, TrimMode.All),
           System.Runtime.Serialization.DataMember(Order:=3, IsRequired:=False)>
        Public Property AnalyticGroup2 As String


        <StringValidator(255, False, TrimMode.All),
           System.Runtime.Serialization.DataMember(Order:=4, IsRequired:=False)>
        Public Property Comment As String


        <System.Runtime.Serialization.DataMember(Order:=5, IsRequired:=False)>
        Public Property Specification As List(Of FAAMTSpecificationRow)

        ''' <summary>
        ''' The business document created here is FAAMT_Amortisation; the sequence of request,
        ''' validation, cast, copy and store matches the other Import overrides.
        ''' </summary>
        Public Overrides Sub Import(bosBase As BusinessObjectsServerBase, mode As ImportMode)
            Dim stReq As StoreRequest = CreateStoreRequest(mode)
            DoAttributeValidations(stReq.MakeDraft OrElse IsDeleted)
            Dim bos As BusinessObjectsServer = DirectCast(bosBase, BusinessObjectsServer)
            Dim doc As New FAAMT_Amortisation(bos)
            InitializeDocument(bos, doc)
            StoreDocument(bos, doc, stReq, False)

        End Sub
        ''' <summary>
        ''' Copies the header, then creates one FAAmortSpecificationRow per exchange row with doc as
        ''' parent and appends it to FAAmortList in list order; a Nothing Specification adds no
        ''' rows.
        ''' </summary>
        Private Sub InitializeDocument(ByVal bos As BusinessObjectsServer, ByVal doc As FAAMT_Amortisation)
            With doc
                .DocNum = DocumentNumber
                .DocDate = DocumentDate
                .AnalyticGroup1 = AnalyticGroup1
                .AnalyticGroup2 = AnalyticGroup2
                .Comment = Comment
                If Specification IsNot Nothing Then
                    For Each rowt As FAAMTSpecificationRow In Specification
                        Dim row As New FAAMT_Amortisation.FAAmortSpecificationRow(doc)
                        With row
                            .InvNumCode = rowt.InvNumCode
                            .ExpSyntAccount = rowt.ExpSyntAccount
                        End With
                        ' Outside the inner With, so the dot refers to doc and the row is added to
                        ' its FAAmortList.
                        .FAAmortList.Add(row)
                    Next
                End If
            End With
        End Sub

    End Class

End Namespace
