' Carries imported accounting and HR documents as data contracts and turns each one into a server
' business object. Every Import override follows the same steps. It builds a store request from
' the import mode and runs the attribute validations. It then casts the server, creates the
' matching business object, copies header fields and rows into it in InitializeDocument, and saves
' it with StoreDocument. Reconciliation then imports its attachments against the stored document.
' HROffOrder and HRTransferOrder reuse the protected HRInOrder mapping and adjust one date
' afterwards.
Imports QuataVik.Core
Imports QuataVik.Core.Exchange
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization

Namespace Exchange

  ''' <summary>
  ''' Exchange form of a QWIncomeRem document: header fields plus an optional list of specification
  ''' rows, mapped onto BusinessObjects.QWIncomeRem on import.
  ''' </summary>
  <DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")>
  Public Class QWIncomeRem
    Inherits ExchangeBaseDoc

#Region "QWIncomeRem"

    ''' <summary>
    ''' Backing fields for the properties below. DocumentDate keeps Date.MinValue until it is
    ''' assigned.
    ''' </summary>
    Private _DocumentNumber As String
    Private _DocumentDate As Date
    Private _Department As String
    Private _MTResponsiblePerson As String
    Private _PartnerCode As String
    Private _Comment As String
    ''' <summary>
    ''' Stays Nothing unless a caller or the serializer assigns it. InitializeDocument treats
    ''' Nothing as "no rows" and then leaves MaxRowId untouched.
    ''' </summary>
    Private _Specification As List(Of QWIncomeRemSpecificationRow)
    ''' <summary>
    ''' Empty-string defaults apply only to instances built in code. DataContractSerializer does not
    ''' run constructors, so deserialized members that are absent from the input stay Nothing.
    ''' </summary>
    Sub New()
      DocumentNumber = String.Empty
      Department = String.Empty
      MTResponsiblePerson = String.Empty
      PartnerCode = String.Empty
      Comment = String.Empty
    End Sub
    ''' <summary>
    ''' DataMember Order fixes the element order in the serialized form. IsRequired:=True makes
    ''' deserialization fail when the element is missing.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=0), StringValidator(13, True, TrimMode.All)>
    Public Property DocumentNumber As String
      Get
        Return _DocumentNumber
      End Get
      Set(value As String)
        _DocumentNumber = value
      End Set
    End Property
    <DataMember(IsRequired:=True, Order:=1), DateValidator(False)>
    Public Property DocumentDate As Date
      Get
        Return _DocumentDate
      End Get
      Set(value As Date)
        _DocumentDate = value
      End Set
    End Property
    <DataMember(IsRequired:=False, Order:=2), StringValidator(3, True, TrimMode.All)>
    Public Property Department As String
      Get
        Return _Department
      End Get
      Set(value As String)
        _Department = value
      End Set
    End Property
    <DataMember(IsRequired:=True, Order:=3), StringValidator(12, True, TrimMode.All)>
    Public Property MTResponsiblePerson As String
      Get
        Return _MTResponsiblePerson
      End Get
      Set(value As String)
        _MTResponsiblePerson = value
      End Set
    End Property

    <DataMember(IsRequired:=False, Order:=4), StringValidator(12, False, TrimMode.All)>
    Public Property PartnerCode As String
      Get
        Return _PartnerCode
      End Get
      Set(value As String)
        _PartnerCode = value
      End Set
    End Property
    <DataMember(IsRequired:=False, Order:=5), StringValidator(255, False, TrimMode.All)>
    Public Property Comment As String
      Get
        Return _Comment
      End Get
      Set(value As String)
        _Comment = value
      End Set
    End Property
    <DataMember(IsRequired:=False, Order:=6)>
    Public Property Specification As List(Of QWIncomeRemSpecificationRow)
      Get
        Return _Specification
      End Get
      Set(value As List(Of QWIncomeRemSpecificationRow))
        _Specification = value
      End Set
    End Property


    ''' <summary>
    ''' The order of steps matters: validate first, then fill a fresh business object, then store
    ''' it. Nothing is written if validation or the cast throws.
    ''' </summary>
    Public Overrides Sub Import(bosBase As BusinessObjectsServerBase, mode As ImportMode)
      Dim storeRequest = CreateStoreRequest(mode)
      ' The flag passed here is True when the store request asks for a draft or when this exchange
      ' document is marked deleted.
      DoAttributeValidations(storeRequest.MakeDraft OrElse IsDeleted)

      ' CType throws InvalidCastException if the server passed in is not a BusinessObjectsServer.
      Dim bos = CType(bosBase, BusinessObjectsServer)
      Dim doc = New BusinessObjects.QWIncomeRem(bos)

      InitializeDocument(bos, doc)
      StoreDocument(bos, doc, storeRequest, False)


    End Sub
    ''' <summary>
    ''' Copies header values one to one, with MTResponsiblePerson going to ResponsePersonCode. It
    ''' then appends one business row per specification row, in list order.
    ''' </summary>
    Private Sub InitializeDocument(bos As BusinessObjectsServer, doc As BusinessObjects.QWIncomeRem)
      With doc
        .DocNum = Me.DocumentNumber
        .DocDate = Me.DocumentDate
        .Department = Me.Department
        .ResponsePersonCode = Me.MTResponsiblePerson
        .PartnerCode = Me.PartnerCode
        .Comment = Me.Comment

        ' Row ids are zero-based and follow list position. Three rows get RowID 0, 1 and 2, and
        ' MaxRowId becomes 3, which equals the row count.
        Dim rowId = 0
        If Specification IsNot Nothing Then
          For Each row In Specification
            ' Values are copied as given, with Code to MTCode, Price to Cost and Amount to Summa.
            ' Amount is not recomputed, so a row with Quantity 2, Price 5 and Amount 9 is stored
            ' with Summa 9.
            .MTList.Add(New BusinessObjects.QWIncomeRem.QWIncomeRemSpecificationRow(doc) With {
                        .Department = row.Department,
                        .EmployeeCode = row.MTResponsiblePerson,
                        .MTCode = row.Code,
                        .Quantity = row.Quantity,
                        .Cost = row.Price,
                        .Summa = row.Amount,
                        .RowID = rowId
                      })
            rowId += 1
          Next
          .MaxRowId = rowId
        End If

      End With

    End Sub
#End Region

  End Class

  ''' <summary>
  ''' COM-visible row with a fixed Guid. AutoDual generates its class interface from the public
  ''' members, so reordering or changing them alters the layout COM clients bind to.
  ''' </summary>
  <ComVisible(True),
  Guid("76E1202E-6743-4B01-87A1-837098726579")>
  <ClassInterface(ClassInterfaceType.AutoDual)>
  <DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")>
  Public Class ReconcilationSpecificationRow

    Private _Type As String
    Private _Date As DateTime
    Private _BaseDocISN As Guid
    Private _BaseDocDescr As String
    Private _TransactionComment As String
    Private _DBSumm As Decimal
    Private _CRSumm As Decimal
    ''' <summary>
    ''' Strings start empty and both sums start at zero. [Date] and BaseDocISN keep their type
    ''' defaults until assigned.
    ''' </summary>
    Sub New()
      Type = String.Empty
      BaseDocDescr = String.Empty
      TransactionComment = String.Empty
      DBSumm = Decimal.Zero
      CRSumm = Decimal.Zero
    End Sub
    <DataMember(IsRequired:=True, Order:=0), StringValidator(1, True, TrimMode.All)>
    Public Property Type As String
      Get
        Return _Type
      End Get
      Set(value As String)
        _Type = value
      End Set
    End Property

    ''' <summary>
    ''' Brackets are needed because Date is a Visual Basic keyword. The business row's property is
    ''' set the same way in Reconciliation.InitializeDocument.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=1), DateValidator(False)>
    Public Property [Date] As DateTime
      Get

        Return _Date
      End Get
      Set(value As DateTime)
        _Date = value
      End Set
    End Property
    <DataMember(IsRequired:=True, Order:=2), StringValidator(1, True, TrimMode.All)>
    Public Property BaseDocISN As Guid
      Get
        Return _BaseDocISN
      End Get
      Set(value As Guid)
        _BaseDocISN = value
      End Set
    End Property
    <DataMember(IsRequired:=False, Order:=3), StringValidator(50, False, TrimMode.All)>
    Public Property BaseDocDescr As String
      Get
        Return _BaseDocDescr
      End Get
      Set(value As String)
        _BaseDocDescr = value
      End Set
    End Property
    <DataMember(IsRequired:=False, Order:=4), StringValidator(50, False, TrimMode.All)>
    Public Property TransactionComment As String
      Get
        Return _TransactionComment
      End Get
      Set(value As String)
        _TransactionComment = value
      End Set
    End Property
    ''' <summary>
    ''' Both sums default to zero in the constructor, so an optional element left out of the input
    ''' reads as 0 only for instances built in code.
    ''' </summary>
    <DataMember(IsRequired:=False, Order:=5), NumberValidator(16, 2, False, False)>
    Public Property DBSumm As Decimal
      Get
        Return _DBSumm
      End Get
      Set(value As Decimal)
        _DBSumm = value
      End Set
    End Property
    <DataMember(IsRequired:=False, Order:=6), NumberValidator(16, 2, False, False)>
    Public Property CRSumm As Decimal
      Get
        Return _CRSumm
      End Get
      Set(value As Decimal)
        _CRSumm = value
      End Set
    End Property

  End Class

  ''' <summary>
  ''' Account row used by Reconciliation.ReconcilationAccountsList. Each instance is copied field by
  ''' field into a BusinessObjects.Reconciliation.ReconcilationAccountSpecificationRow.
  ''' </summary>
  Public Class ReconcilationAccountSpecificationRow

    Private _AccType As String
    Private _Account As String
    Private _DBRem As Decimal
    Private _CRRem As Decimal
    Sub New()
      AccType = String.Empty
      Account = String.Empty
      DBRem = Decimal.Zero
      CRRem = Decimal.Zero
    End Sub
    <DataMember(IsRequired:=True, Order:=0), StringValidator(1, True, TrimMode.All)>
    Public Property AccType As String
      Get
        Return _AccType
      End Get
      Set(value As String)
        _AccType = value
      End Set
    End Property
    <DataMember(IsRequired:=True, Order:=1), StringValidator(12, True, TrimMode.All)>
    Public Property Account As String
      Get
        Return _Account
      End Get
      Set(value As String)
        _Account = value
      End Set
    End Property
    <DataMember(IsRequired:=False, Order:=2), NumberValidator(16, 2, False, False)>
    Public Property DBRem As Decimal
      Get
        Return _DBRem
      End Get
      Set(value As Decimal)
        _DBRem = value
      End Set
    End Property
    <DataMember(IsRequired:=False, Order:=3), NumberValidator(16, 2, False, False)>
    Public Property CRRem As Decimal
      Get
        Return _CRRem
      End Get
      Set(value As Decimal)
        _CRRem = value
      End Set
    End Property

  End Class

  ''' <summary>
  ''' COM-visible exchange form of a reconciliation document. It has header fields, a period, three
  ''' totals, two row lists and attachments.
  ''' </summary>
  <ComVisible(True),
  Guid("BAFE300C-D96A-4F40-98DF-030A5F236ABD")>
  <ClassInterface(ClassInterfaceType.AutoDual)>
  <DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")>
  Public Class Reconciliation
    Inherits ExchangeBaseDoc

#Region "Reconciliation"
    ''' <summary>
    ''' Trailing notes name the business object property each field is copied into. The currency
    ''' field goes to CurrCode.
    ''' </summary>
    Private _DocumentNumber As String 'DocNum
    Private _DocumentDate As Date 'DocDate
    Private _PartnerCode As String
    Private _CurrencyCode As String 'Currency
    ''' <summary>
    ''' The period dates are nullable and are passed through unchanged, so Nothing reaches
    ''' PeriodStart and PeriodEnd as Nothing.
    ''' </summary>
    Private _PeriodStartDate As Nullable(Of Date) 'PeriodStart
    Private _PeriodEndDate As Nullable(Of Date) 'PeriodEnd
    Private _Comment As String 'Comment
    Private _Exclude As Boolean 'Exclude
    Private _OurStartRem As Decimal
    Private _OurEndRem As Decimal
    Private _OurVarianceSumm As Decimal
    Private _OurCalcsList As List(Of ReconcilationSpecificationRow)
    Private _ReconcilationAccountsList As List(Of ReconcilationAccountSpecificationRow)
    ''' <summary>
    ''' Attachments are not part of InitializeDocument. They are imported separately once the
    ''' document has been stored.
    ''' </summary>
    Private _Attachments() As Attachment
    Sub New()
      DocumentNumber = String.Empty
      PartnerCode = String.Empty
      CurrencyCode = String.Empty
      Comment = String.Empty
      Exclude = False

    End Sub
    <DataMember(IsRequired:=True, Order:=0), StringValidator(13, True, TrimMode.All)>
    Public Property DocumentNumber As String
      Get
        Return _DocumentNumber
      End Get
      Set(value As String)
        _DocumentNumber = value
      End Set
    End Property
    <DataMember(IsRequired:=True, Order:=1), DateValidator(False)>
    Public Property DocumentDate As Date
      Get
        Return _DocumentDate
      End Get
      Set(value As Date)
        _DocumentDate = value
      End Set
    End Property

    <DataMember(IsRequired:=True, Order:=2), StringValidator(12, True, TrimMode.All)>
    Public Property PartnerCode As String
      Get
        Return _PartnerCode
      End Get
      Set(value As String)
        _PartnerCode = value
      End Set
    End Property
    <DataMember(IsRequired:=False, Order:=3), StringValidator(3, False, TrimMode.All)>
    Public Property CurrencyCode As String
      Get
        Return _CurrencyCode
      End Get
      Set(value As String)
        _CurrencyCode = value
      End Set
    End Property
    <DataMember(IsRequired:=True, Order:=4), DateValidator(False)>
    Public Property PeriodStartDate As Date?
      Get
        Return _PeriodStartDate
      End Get
      Set(value As Date?)
        _PeriodStartDate = value
      End Set
    End Property
    <DataMember(IsRequired:=True, Order:=5), DateValidator(False)>
    Public Property PeriodEndDate As Date?
      Get
        Return _PeriodEndDate
      End Get
      Set(value As Date?)
        _PeriodEndDate = value
      End Set
    End Property
    <DataMember(IsRequired:=False, Order:=7), StringValidator(255, False, TrimMode.All)>
    Public Property Comment As String
      Get
        Return _Comment
      End Get
      Set(value As String)
        _Comment = value
      End Set
    End Property
    <DataMember(IsRequired:=True, Order:=8)>
    Public Property Exclude As Boolean
      Get
        Return _Exclude
      End Get
      Set(value As Boolean)
        _Exclude = value
      End Set
    End Property
    <DataMember(IsRequired:=False, Order:=9), NumberValidator(16, 2, False, False)>
    Public Property OurStartRem As Decimal
      Get
        Return _OurStartRem
      End Get
      Set(value As Decimal)
        _OurStartRem = value
      End Set
    End Property
    <DataMember(IsRequired:=False, Order:=10), NumberValidator(16, 2, False, False)>
    Public Property OurEndRem As Decimal
      Get
        Return _OurEndRem
      End Get
      Set(value As Decimal)
        _OurEndRem = value
      End Set
    End Property
    <DataMember(IsRequired:=False, Order:=11), NumberValidator(16, 2, False, False)>
    Public Property OurVarianceSumm As Decimal
      Get
        Return _OurVarianceSumm
      End Get
      Set(value As Decimal)
        _OurVarianceSumm = value
      End Set
    End Property
    ''' <summary>
    ''' Hidden from COM because generic List types cannot be exposed through the AutoDual interface.
    ''' COM clients do not see either row list.
    ''' </summary>
    <ComVisible(False), DataMember(IsRequired:=False, Order:=12)>
    Public Property OurCalcsList As List(Of ReconcilationSpecificationRow)
      Get
        Return _OurCalcsList
      End Get
      Set(value As List(Of ReconcilationSpecificationRow))
        _OurCalcsList = value
      End Set
    End Property
    <ComVisible(False), DataMember(IsRequired:=False, Order:=13)>
    Public Property ReconcilationAccountsList As List(Of ReconcilationAccountSpecificationRow)
      Get
        Return _ReconcilationAccountsList
      End Get
      Set(value As List(Of ReconcilationAccountSpecificationRow))
        _ReconcilationAccountsList = value
      End Set
    End Property
    ''' <summary>
    ''' Order 1000 puts Attachments after every other member in the serialized form.
    ''' </summary>
    <DataMember(IsRequired:=False, Order:=1000)>
    Public Property Attachments As Attachment()
      Get
        Return _Attachments
      End Get
      Set(value As Attachment())
        _Attachments = value
      End Set
    End Property
    ''' <summary>
    ''' Same validate, initialize and store sequence as the other documents, followed by the
    ''' attachment import.
    ''' </summary>
    <ComVisible(False)>
    Public Overrides Sub Import(bosBase As BusinessObjectsServerBase, mode As ImportMode)
      Dim storeRequest = CreateStoreRequest(mode)
      DoAttributeValidations(storeRequest.MakeDraft OrElse IsDeleted)

      Dim bos = CType(bosBase, BusinessObjectsServer)
      Dim doc = New BusinessObjects.Reconciliation(bos)

      InitializeDocument(bos, doc)
      StoreDocument(bos, doc, storeRequest, False)

      ' Runs after StoreDocument, so it reads doc.ISN from the stored document. Moving it earlier
      ' would pass the ISN of a document that has not been stored.
      Dim attachmentsManager = New Global.QuataVik.Core.Attachments.AttachmentsManager(bosBase)
      attachmentsManager.Import(doc.ISN, Me.Attachments)

    End Sub


    ''' <summary>
    ''' Copies header fields, then appends both row lists in input order, then copies the three
    ''' totals. No row ids are assigned here.
    ''' </summary>
    Private Sub InitializeDocument(bos As BusinessObjectsServer, doc As BusinessObjects.Reconciliation)
      With doc
        .DocNum = Me.DocumentNumber
        .DocDate = Me.DocumentDate
        .CurrCode = Me.CurrencyCode
        .PartnerCode = Me.PartnerCode

        .PeriodStart = Me.PeriodStartDate
        .PeriodEnd = Me.PeriodEndDate
        .Comment = Me.Comment
        .Exclude = Me.Exclude
        ' Inside the block the local variable shadows the property of the same name. That is why
        ' the loop reads Me.OurCalcsList, while .OurCalcsList in the With block is the business
        ' object's list.
        If OurCalcsList IsNot Nothing Then
          Dim OurCalcsList As ReconcilationSpecificationRow
          For Each OurCalcsList In Me.OurCalcsList
            .OurCalcsList.Add(New BusinessObjects.Reconciliation.ReconcilationSpecificationRow(doc) With {
              .Type = OurCalcsList.Type,
              .Date = OurCalcsList.Date,
              .BaseDocISN = OurCalcsList.BaseDocISN,
              .BaseDocDescr = OurCalcsList.BaseDocDescr,
              .TransactionComment = OurCalcsList.TransactionComment,
              .DBSumm = OurCalcsList.DBSumm,
              .CRSumm = OurCalcsList.CRSumm
                                                  })


          Next
        End If
        ' The same shadowing applies here. Me.ReconcilationAccountsList is the source and
        ' .ReconcilationAccountsList is the target list on doc.
        If ReconcilationAccountsList IsNot Nothing Then
          Dim ReconcilationAccountsList As ReconcilationAccountSpecificationRow
          For Each ReconcilationAccountsList In Me.ReconcilationAccountsList
            .ReconcilationAccountsList.Add(New BusinessObjects.Reconciliation.ReconcilationAccountSpecificationRow(doc) With {
              .AccType = ReconcilationAccountsList.AccType,
              .Account = ReconcilationAccountsList.Account,
              .DBRem = ReconcilationAccountsList.DBRem,
              .CRRem = ReconcilationAccountsList.CRRem
                           })


          Next
        End If
        ' Totals are copied as supplied and are not derived from the rows. For example, OurEndRem
        ' of 100 stays 100 whatever the row sums are.
        .OurStartRem = Me.OurStartRem
        .OurEndRem = Me.OurEndRem
        .OurVarianceSumm = Me.OurVarianceSumm
      End With


    End Sub


#End Region
  End Class

  ''' <summary>
  ''' HR hiring order built on auto-properties. Its protected InitializeDocument is the shared
  ''' mapping for the off and transfer orders derived from it.
  ''' </summary>
  <DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")>
  Public Class HRInOrder
    Inherits ExchangeBaseDoc

    ''' <summary>
    ''' Sets the five string members to empty for instances built in code. The dates and
    ''' Specification keep their defaults.
    ''' </summary>
    Sub New()


      DocumentNumber = String.Empty
      EmployeeCode = String.Empty
      Comment = String.Empty
      Department = String.Empty
      Position = String.Empty

    End Sub




    ''' <summary>
    ''' The only required date here, and it becomes DocDate. HRTransferOrder later also copies it
    ''' into DateOn.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=0), DateValidator(False)>
    Public Property DocumentDate As DateTime

    <DataMember(IsRequired:=False, Order:=1), StringValidator(13, False, TrimMode.All)>
    Public Property DocumentNumber As String

    <DataMember(IsRequired:=True, Order:=2), StringValidator(12, True, TrimMode.All)>
    Public Property EmployeeCode As String


    <DataMember(IsRequired:=False, Order:=3), StringValidator(255, False, TrimMode.All)>
    Public Property Comment As String


    ''' <summary>
    ''' Nullable so a missing value can be told apart from a set one. InitializeDocument relies on
    ''' that through HasValue.
    ''' </summary>
    <DataMember(IsRequired:=False, Order:=4), DateValidator(False)>
    Public Property DateOn As DateTime?

    <DataMember(IsRequired:=False, Order:=4), StringValidator(3, False, TrimMode.All)>
    Public Property Department As String

    <DataMember(IsRequired:=False, Order:=9), StringValidator(3, False, TrimMode.All)>
    Public Property Position As String

    <DataMember(IsRequired:=False, Order:=66), DateValidator(False)>
    Public Property DatePositionStart As DateTime?

    ''' <summary>
    ''' Fee and hold rows. Each becomes a BusinessObjects.Employee.EmplFeeHold owned by the
    ''' document.
    ''' </summary>
    <DataMember(IsRequired:=False, Order:=15)>
    Public Property Specification As List(Of EmployeeFeeHold)

    ''' <summary>
    ''' Creates an HR_InOrder. The derived orders override this method and create their own business
    ''' object type instead.
    ''' </summary>
    Public Overrides Sub Import(bosBase As BusinessObjectsServerBase, mode As ImportMode)
      Dim storeRequest = CreateStoreRequest(mode)
      DoAttributeValidations(storeRequest.MakeDraft OrElse IsDeleted)

      Dim bos = CType(bosBase, BusinessObjectsServer)
      ' The empty string is passed as the second constructor argument. The derived orders pass the
      ' same value.
      Dim doc = New BusinessObjects.HR_InOrder(bos, "")

      InitializeDocument(bos, doc)
      StoreDocument(bos, doc, storeRequest, False)
    End Sub

    ''' <summary>
    ''' Protected and typed to HR_InOrder, so the derived orders can pass their HR_OffOrder or
    ''' HR_TransferOrder objects into the same mapping.
    ''' </summary>
    Protected Sub InitializeDocument(bos As BusinessObjectsServer, doc As BusinessObjects.HR_InOrder)

      With doc
        .DocNum = Me.DocumentNumber
        .DocDate = Me.DocumentDate
        .Comment = Me.Comment
        .Position = Me.Position
        .Department = Me.Department
        ' DateOn is copied only when the order carries it; otherwise the document keeps its own
        ' value. This also holds for the derived off and transfer orders, which call this method.
        If Me.DateOn.HasValue Then .DateOn = Me.DateOn.Value
        .EmplCode = Me.EmployeeCode

        ' Rows are appended in list order with five copied fields. Unlike QWIncomeRem, no row id
        ' or maximum id is set here.
        If Me.Specification IsNot Nothing Then
          For Each row In Specification
            .EmplFeesHolds.Add(New BusinessObjects.Employee.EmplFeeHold(doc) With {
            .OrderDate = row.OrderDate,
            .Code = row.Code,
            .Caption = row.Caption,
            .Summa = row.Summa,
            .IsDefault = row.IsDefault
            })
          Next
        End If

      End With

    End Sub

  End Class

  ''' <summary>
  ''' Dismissal order. It keeps every HRInOrder member and adds a required DateOff.
  ''' </summary>
  <DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")>
  Public Class HROffOrder
    Inherits HRInOrder

    <DataMember(IsRequired:=True, Order:=20), DateValidator(False)>
    Public Property DateOff As DateTime

    ''' <summary>
    ''' Does not call the base Import. It repeats the steps so it can create an HR_OffOrder and set
    ''' DateOff between initializing and storing.
    ''' </summary>
    Public Overrides Sub Import(bosBase As BusinessObjectsServerBase, mode As ImportMode)
      Dim storeRequest = CreateStoreRequest(mode)
      DoAttributeValidations(storeRequest.MakeDraft OrElse IsDeleted)

      Dim bos = CType(bosBase, BusinessObjectsServer)
      Dim doc = New BusinessObjects.HR_OffOrder(bos, "")


      InitializeDocument(bos, doc)
      ' Set after the shared mapping and before StoreDocument, so the stored document carries the
      ' imported DateOff.
      doc.DateOff = Me.DateOff
      StoreDocument(bos, doc, storeRequest, False)
    End Sub

  End Class

  ''' <summary>
  ''' Transfer order with no members of its own. It differs from HRInOrder only in the business
  ''' object it creates and in how DateOn is set.
  ''' </summary>
  <DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")>
  Public Class HRTransferOrder
    Inherits HRInOrder

    ''' <summary>
    ''' Repeats the import steps for an HR_TransferOrder, adding the DateOn override between
    ''' initializing and storing.
    ''' </summary>
    Public Overrides Sub Import(bosBase As BusinessObjectsServerBase, mode As ImportMode)
      Dim storeRequest = CreateStoreRequest(mode)
      DoAttributeValidations(storeRequest.MakeDraft OrElse IsDeleted)

      Dim bos = CType(bosBase, BusinessObjectsServer)
      Dim doc = New BusinessObjects.HR_TransferOrder(bos, "")


      InitializeDocument(bos, doc)
      ' This must follow InitializeDocument, which sets DateOn from the imported value. Here that
      ' value is replaced by the document date, so the imported DateOn is not kept.
      doc.DateOn = doc.DocDate

      ' Storing happens last, so the saved document holds the shared mapping plus the DateOn taken
      ' from DocDate.
      StoreDocument(bos, doc, storeRequest, False)
    End Sub
  End Class

End Namespace
