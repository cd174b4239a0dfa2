''' <summary>
''' Event-argument classes for row deletion, duplication, addition, insertion and moving, plus two
''' for drop-down clicks and edits, each holding the DocumentGridControl involved. Every property is
''' public and writable, and the constructors seed defaults: Cancel False, newRowNumber and
''' rowNumber -1, FocusFirstColumn True and UpClick False. The two drop-down classes have no
''' constructor taking the grid, so their fields are filled by assignment after creation.
''' </summary>
Public Class DocumentGridDeletingRowEventArgs
    Inherits System.EventArgs
    Public Property DocumentGrid As DocumentGridControl
    Public Property rowHandle As Integer
    Public Property Cancel As Boolean
    Sub New(documentGrid As DocumentGridControl, rowHandle As Integer)
        Me.DocumentGrid = documentGrid
        Me.rowHandle = rowHandle
        Cancel = False
    End Sub
End Class

Public Class DocumentGridDublicatingRowEventArgs
    Inherits System.EventArgs
    Public Property DocumentGrid As DocumentGridControl
    Public Property rowHandle As Integer
    Public Property newRowNumber As Integer

    Sub New(documentGrid As DocumentGridControl, rowHandle As Integer)
        Me.DocumentGrid = documentGrid
        Me.rowHandle = rowHandle
        newRowNumber = -1
    End Sub
End Class

Public Class DocumentGridAddingRowEventArgs
    Inherits System.EventArgs
    Public Property DocumentGrid As DocumentGridControl
    Public Property rowNumber As Integer
    ''' <summary>
    ''' Starts True here and in DocumentGridInsertingRowEventArgs.
    ''' </summary>
    Public Property FocusFirstColumn As Boolean
    Sub New(documentGrid As DocumentGridControl)
        Me.DocumentGrid = documentGrid
        rowNumber = -1
        FocusFirstColumn = True

    End Sub
End Class

Public Class DocumentGridClickDropDownEventArgs
    Inherits System.EventArgs

    Public Property grid As DocumentGridControl
    Public Property rowHandle As Integer
    Public Property column As DocumentGridColumn
    Public Property Left As Double
    Public Property Top As Double
    Public Property value As String
    Public Property newValue As String
    Public Property Owner As Windows.Window
    Public Property RowChangedDelegate As ModalBrowserWindow.ModalBrowserRowChangedDelegate
    ''' <summary>
    ''' Only UpClick is set by the constructor; the other members keep their type defaults until
    ''' assigned, so rowHandle is 0 and references are Nothing.
    ''' </summary>
    Public Property UpClick As Boolean
    Sub New()
        UpClick = False
    End Sub
End Class

Public Class DocumentGridDropDownEditedEventArgs
    Inherits System.EventArgs

    ''' <summary>
    ''' With no constructor declared, rowHandle starts at 0 and the string and reference members at
    ''' Nothing until a caller assigns them.
    ''' </summary>
    Public Property grid As DocumentGridControl
    Public Property rowHandle As Integer
    Public Property column As DocumentGridColumn
    Public Property value As String
    Public Property comment As String
    Public Property Owner As Windows.Window
    Public Property RowChangedDelegate As ModalBrowserWindow.ModalBrowserRowChangedDelegate
End Class

Public Class DocumentGridInsertingRowEventArgs
    Inherits System.EventArgs
    Public Property DocumentGrid As DocumentGridControl
    Public Property rowHandle As Integer
    ''' <summary>
    ''' Copied from the isDublicate constructor argument and never changed inside this class.
    ''' </summary>
    Public Property IsDublicate As Boolean
    Public Property FocusFirstColumn As Boolean

    Sub New(documentGrid As DocumentGridControl, rowHandle As Integer, isDublicate As Boolean)
        Me.DocumentGrid = documentGrid
        Me.rowHandle = rowHandle
        Me.IsDublicate = isDublicate
        FocusFirstColumn = True
    End Sub
End Class

Public Class DocumentGridMovingRowUpOrDownEventArgs
    Inherits System.EventArgs
    Public Property DocumentGrid As DocumentGridControl


    Public Property rowHandle As Integer


    Sub New(DocumentGrid As DocumentGridControl, rowHandle As Integer)
        ' VB names are case-insensitive, so the parameter DocumentGrid hides the property and Me
        ' is what makes this assign the property rather than the parameter.
        Me.DocumentGrid = DocumentGrid
        Me.rowHandle = rowHandle
    End Sub
End Class
