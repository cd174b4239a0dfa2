Namespace Directories
    ''' <summary>
    ''' Code length of the analytic group 1 table, as the group dialogs limit the code.
    ''' </summary>
    Public NotInheritable Class AnalyticGroup1Table
        Public Const CodeLength As Short = 12
    End Class

    ''' <summary>
    ''' Code length of the analytic group 2 table, as the group dialogs limit the code.
    ''' </summary>
    Public NotInheritable Class AnalyticGroup2Table
        Public Const CodeLength As Short = 12
    End Class
End Namespace

''' <summary>
''' Lengths shared by the directory tables' columns.
''' </summary>
Public NotInheritable Class Columns
    Public Const CaptionLength As Short = 255
End Class
