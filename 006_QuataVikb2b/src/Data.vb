Imports System.Runtime.InteropServices

''' <summary>
''' AM = 0 and GE = 1 come from position and match the service CountryEnum. Inserting a member
''' above them shifts both.
''' </summary>
<ComVisible(True), Guid("422182F2-3633-4B13-A6D5-6B8540534079")>
Public Enum CountryEnum As Short
    AM
    GE
End Enum
''' <summary>
''' The service DayType declares Undefined = 0 and WorkHoliday = 4, which have no member here.
''' </summary>
<ComVisible(True), Guid("F643E0A4-7549-4C7B-8CC4-68946181FCD4")>
Public Enum DayType As Short
    Holiday = 1
    PreHoliday = 2
    WorkDay = 3
End Enum
''' <summary>
''' Uses the same bits as the service DocumentType, with PurchaseOrder at Order's 1. The
''' service's Message = 16 has no member here. ConsumptionInvoice, MovementSheet and ReceiptNote
''' are the sales management kinds; the service has no bits for them.
''' </summary>
<ComVisible(True), Guid("76955CEC-7330-41F8-9E34-57B50A363216"), Flags()>
Public Enum DocumentType As Short
    Undefined = 0
    PurchaseOrder = 1
    WayBill = 2
    InvoiceForPayment = 4
    ReconciliationStatement = 8
    ConsumptionInvoice = 32
    MovementSheet = 64
    ReceiptNote = 128
End Enum
''' <summary>
''' Red takes 0 where the service MarkerType has Default. Values 1 to 8 match its colors in
''' order.
''' </summary>
<ComVisible(True), Guid("98E9E4B5-D073-4C77-A2BF-152221113DDD")>
Public Enum MapMarkerColor As Short
    Red
    Blue
    Green
    Yellow
    Grey
    Black
    White
    Purple
    Orange
End Enum
<ComVisible(True), Guid("3AA8AE11-FDF7-4C1B-AAED-64C28E6AD5C6")>
Public Enum PurchaseOrderState As Short ' Հաճախորդի պատվերի կարգավիճակ
    Undefined = 0
    Sent = 2
    Confirmed = 4
    Rejected = 8
    Pending = 16
End Enum
<ComVisible(True), Guid("33F920BD-3A38-4C68-A6CC-AB44AA698FD3"), Flags()>
Public Enum DocumentState As Short
    Undefined = 0
    Proposed = 1
    Sent = 2
    Confirmed = 4
    Rejected = 8
    Pending = 16
End Enum
<ComVisible(True), Guid("B4891162-969F-4AC5-A79C-547731196AB0")>
Public Enum ProductState As Short
    Proposed = 1
    Basic = 2
    [New] = 4
    Closed = 8
End Enum
''' <summary>
''' Legal status numbers of the service Organization.LegalStatus, read by
''' Organization.DecodeLegalStatus. Zero is no status.
''' </summary>
<ComVisible(True), Guid("1A62A843-2D93-4E1F-983B-553E22A4CC63")>
Public Enum OrganizationLegalStatus As Short
    AO = 1
    LLC = 2
    JSC = 3
    CJSC = 4
    OJSC = 5
    CMY = 6
    [Private] = 7
    PrivateLLC = 8
    CO = 9
    CC = 10
    CSMO = 11
    SSMO = 12
    SMO = 13
End Enum
<ComVisible(True), Guid("D9324265-83E9-46A2-AAE8-4D84E3A76A46")>
Public Interface IAuthenticate
    ''' <summary>
    ''' Both arguments are ByRef, so an implementation can hand changed values back to the
    ''' caller.
    ''' </summary>
    Sub Authenticate(ByRef UserName As String, ByRef Password As String)
End Interface
