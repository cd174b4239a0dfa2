' Declares two enumerations exchanged with a remote service through data contract serialization.
' One gives a single organization status and the other gives combinable state flags. Each member
' carries EnumMemberAttribute without a Value, so it travels by its member name and not by its
' number.
Namespace b2bSubscriber
    
    ''' <summary>
    ''' Values are exclusive statuses, not flags; -1 marks an unknown status so that 0 can mean
    ''' Active.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="OrganizationStateEnum", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/")>  _
    Friend Enum OrganizationStateEnum As Integer
        
        ''' <summary>
        ''' Because members serialize by name, renaming this one, its spelling included, changes
        ''' what the service must send and receive.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Undeifined = -1
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Active = 0
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        NewRegistered = 1
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        TemporarilySuspended = 2
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Liquidated = 3
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        LiquidationProcess = 4
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        LiquidatedBundled = 5
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        LiquidatedMerged = 6
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Bankrupt = 7
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Died = 8
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        IncorrectlyProvided = 9
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CertificateIssued = 10
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Reorganized = 11
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Separated = 12
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        BankruptRisk = 13
    End Enum
    
    ''' <summary>
    ''' FlagsAttribute and power-of-two values let states combine with Or; for example Proposed Or
    ''' Pending is 1 + 16 = 17, which ToString shows as "Proposed, Pending".
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="StateEnum", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/"),  _
     System.FlagsAttribute()>  _
    Friend Enum StateEnum As Integer
        
        ''' <summary>
        ''' Zero means no flag is set, so test a single flag by masking with And and checking for a
        ''' nonzero result.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Undefined = 0
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Proposed = 1
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Base = 2
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        [New] = 4
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Closed = 8
        
        ''' <summary>
        ''' A new member needs the next power of two, 32, so that it overlaps no existing bit.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Pending = 16
    End Enum
    
End Namespace
