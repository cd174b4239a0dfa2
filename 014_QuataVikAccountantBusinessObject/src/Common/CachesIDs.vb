' Holds cache identifiers as Short values; PartnerCacheId, the only member, is 4.
Namespace Common
Public Enum CachesIDs As Short
      PartnerCacheId = 4
End Enum
End Namespace
