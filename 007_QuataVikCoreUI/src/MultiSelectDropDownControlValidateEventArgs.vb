''' <summary>
''' Lets a handler of MultiSelectDropDownControl.Validate check the entered codes itself: it sets
''' Handled, then IsValid with Value and Comment, or an ErrorMessage.
''' </summary>
Public Class MultiSelectDropDownControlValidateEventArgs
    Inherits EventArgs

    Public Property Value As String
    Public Property Comment As String
    Public Property ErrorMessage As String
    Public Property IsValid As Boolean
    Public Property Handled As Boolean

    Public Sub New()
        Value = ""
        Comment = ""
        ErrorMessage = ""
        IsValid = True
        Handled = False
    End Sub
End Class
