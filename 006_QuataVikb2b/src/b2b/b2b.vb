Option Strict On
Option Explicit On


Namespace b2b
    
    ''' <summary>
    ''' Kinds of exchanged document, marked Flags with each named kind on its own bit (1, 2, 4, 8,
    ''' 16) so one value can carry several kinds: Order Or InvoiceForPayment gives 1 + 4 = 5, and (5
    ''' And WayBill) = 0 shows that no waybill is included. Undefined is 0, the value with no bit
    ''' set, so testing any flag with And against it gives 0. The DataContract name and Admin
    ''' namespace fix how the type appears on the wire, and only members marked EnumMember belong to
    ''' that contract, so an added kind would take the next free bit, 32, and need that attribute
    ''' too.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.FlagsAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="DocumentType", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/")>  _
    Friend Enum DocumentType As Integer
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Undefined = 0
        
        '''<summary>
        '''Заказ
        '''</summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Order = 1
        
        '''<summary>
        '''Отгрузочный документ
        '''</summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        WayBill = 2
        
        '''<summary>
        '''Счет-фактура
        '''</summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        InvoiceForPayment = 4
        
        '''<summary>
        '''Акт сверки
        '''</summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ReconciliationStatement = 8
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Message = 16
    End Enum
    
    '''<summary>
    '''Статус документа
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.FlagsAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="AppStateEnum", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/")>  _
    Friend Enum AppStateEnum As Integer
        
        '''<summary>
        '''Не определен
        '''</summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Undefined = 0
        
        '''<summary>
        '''Предложено
        '''</summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Proposed = 1
        
        '''<summary>
        '''Выслано
        '''</summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Sent = 2
        
        '''<summary>
        '''Утверждено
        '''</summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Confirmed = 4
        
        '''<summary>
        '''Отлонено
        '''</summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Rejected = 8
        
        '''<summary>
        '''Ожидает
        '''</summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Pending = 16
    End Enum
    
    '''<summary>
    '''Categories.Actor.Product.State
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.FlagsAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="StateEnum", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/")>  _
    Friend Enum StateEnum As Integer
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Undefined = 0
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Proposed = 1
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Base = 2
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        [New] = 4
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Closed = 8
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Pending = 16
    End Enum
    
    '''<summary>
    '''Системы
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="SystemType", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/")>  _
    Friend Enum SystemType As Integer
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Undefined = 0
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Web = 1
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        SalesManagement = 2
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Accountant = 3
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Trade = 4
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        BookKeeper = 5
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        MarketPlace = 6
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Enterprise = 7
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Other = 11
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.FlagsAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="AccessLevel", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/")>  _
    Friend Enum AccessLevel As Integer
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Undefined = 0
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        [Public] = 1
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        [Protected] = 2
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        [Private] = 4
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.FlagsAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="AppUpdateStepsEnum", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/")>  _
    Friend Enum AppUpdateStepsEnum As Integer
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Undefined = -1
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        None = 0
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        KeyUpdate = 1
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="CultureEnum", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/")>  _
    Friend Enum CultureEnum As Integer
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Undefined = -1
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Armenian = 1
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Georgian = 2
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="ProductType", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/")>  _
    Friend Enum ProductType As Integer
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Undefined = 0
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Web = 1
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        SalesManagement = 2
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Accountant = 3
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Trade = 4
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        BookKeeper = 5
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        MarketPlace = 6
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Enterprise = 7
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Other = 11
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="CountryEnum", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/")>  _
    Friend Enum CountryEnum As Integer
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        AM = 0
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        GE = 1
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="DayType", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/")>  _
    Friend Enum DayType As Integer
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Undefined = 0
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Holiday = 1
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        PreHoliday = 2
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        WorkDay = 3
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        WorkHoliday = 4
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="MarkerType", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/")>  _
    Friend Enum MarkerType As Integer
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        [Default] = 0
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Blue = 1
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Green = 2
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Yellow = 3
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Grey = 4
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Black = 5
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        White = 6
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Purple = 7
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Orange = 8
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.FlagsAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PertainType", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/")>  _
    Friend Enum PertainType As Integer
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Undefined = 0
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        O = 1
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        S = 2
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        C = 4
    End Enum

End Namespace
