' Names the image shown with a text block, with zero meaning none.
Imports System.Windows.Resources
Imports System.Windows

Public Enum TextBlockImage As Integer
    None = 0
    ''' <summary>
    ''' Brackets let the keyword Error serve as a member name.
    ''' </summary>
    [Error] = 1
    Warning = 2
    Information = 3
    Question = 4
End Enum
