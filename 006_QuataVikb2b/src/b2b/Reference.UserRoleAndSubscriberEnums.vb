' Defines the enumerations that the data contracts exchange with an administration service: user
' roles, access levels, application states, size dimensions and document types. Each is serialized
' by member name under one shared contract namespace, so renaming a member or changing its value
' breaks agreement with the other side. All except DimensionType are bit-flag sets whose nonzero
' members are distinct powers of two, so one value can hold several choices.
Option Strict On
Option Explicit On


Namespace b2b
    
    ''' <summary>
    ''' Roles combine with Or: Supplier Or SalesPoint is 4 Or 8 = 12, which the serializer writes as
    ''' both member names separated by a space. Test for a role with (roles And UserRoleEnum.Admin)
    ''' &lt;&gt; 0 rather than equality, because a user may hold several roles.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="UserRoleEnum", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/"),  _
     System.FlagsAttribute()>  _
    Friend Enum UserRoleEnum
        
        ''' <summary>
        ''' Zero means no role. HasFlag(Undefined) is true for every value, so compare with zero to
        ''' detect this case.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Undefined = 0
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Admin = 1
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        LegalPerson = 2
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Supplier = 4
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        SalesPoint = 8
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Moderator = 16
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ModeratorAdmin = 32
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        VersionManager = 64
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        VersionManagerAdmin = 128
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Accountant = 256
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Robot = 512
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        User = 1024
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Guest = 2048
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        NaturalPerson = 4096
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        AccountantSystem = 8192
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        SalesManagementSystem = 16384
        
        ''' <summary>
        ''' The highest bit used is 32768, so a new role would take 65536. The serializer rejects
        ''' any set bit that has no member.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        EnterpriseSystem = 32768
    End Enum
End Namespace

Namespace b2bSubscriber
    
    ''' <summary>
    ''' Levels are bits as well, so Public Or Private = 5 is a legal value, and code must not assume
    ''' that only one level is set.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="AccessLevel", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/"),  _
     System.FlagsAttribute()>  _
    Friend Enum AccessLevel
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Undefined = 0
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        [Public] = 1
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        [Protected] = 2
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        [Private] = 4
    End Enum
    
    ''' <summary>
    ''' Because this is a flag set, a state such as Sent Or Pending = 18 can record more than one
    ''' stage, and an equality check against a single member misses it.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="AppStateEnum", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/"),  _
     System.FlagsAttribute()>  _
    Friend Enum AppStateEnum
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Undefined = 0
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Proposed = 1
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Sent = 2
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Confirmed = 4
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Rejected = 8
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Pending = 16
    End Enum
    
    ''' <summary>
    ''' This is not a flag set. Values rise in size order from XS = 1 to XL = 5, so comparisons such
    ''' as &gt;= M work. Or-ing members gives unnamed numbers, such as S Or L = 6, which fail to
    ''' serialize.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="DimensionType", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/")>  _
    Friend Enum DimensionType
        
        ''' <summary>
        ''' An uninitialized field of this type defaults to 0, which is Unknown, not Undefined.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Undefined = -1
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Unknown = 0
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        XS = 1
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        S = 2
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        M = 3
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        L = 4
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        XL = 5
    End Enum
    
    ''' <summary>
    ''' Kinds can be joined to select several at once, for example Order Or InvoiceForPayment = 5.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="DocumentType", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/"),  _
     System.FlagsAttribute()>  _
    Friend Enum DocumentType
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Undefined = 0
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Order = 1
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        WayBill = 2
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        InvoiceForPayment = 4
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ReconciliationStatement = 8
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Message = 16
    End Enum
End Namespace
