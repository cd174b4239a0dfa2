Imports System.Windows.Input

''' <summary>
''' Commands the program's windows bind to with x:Static. Help is the application's help command, so F1 raises it.
''' </summary>
Public NotInheritable Class AsCommands
    Public Shared ReadOnly Property Help As RoutedUICommand = ApplicationCommands.Help
End Class
