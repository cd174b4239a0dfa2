Namespace Directories

    ''' <summary>
    ''' Which columns PartnersDataView shows beside the code and name.
    ''' </summary>
    Public Enum ShowPartnersModeType
        CodeCaption
        TINCode
        CodeSettlAccCaptionAim
        AllColumns
    End Enum

End Namespace
