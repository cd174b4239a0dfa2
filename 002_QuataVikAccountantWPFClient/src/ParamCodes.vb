''' <summary>
''' Codes of the options that the options window lists and 014's ParamManager does not name. Each
''' is read and written as a boolean parameter through BOS.Params like the others in that list.
''' </summary>
Public Class ParamCodes

    ''' <summary>
    ''' Group re-record of documents; the code after the last one ParamManager uses (10055).
    ''' </summary>
    Public Const OptionGroupReRecord As Short = 10056S

End Class
