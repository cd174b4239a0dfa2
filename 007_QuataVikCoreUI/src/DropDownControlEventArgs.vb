''' <summary>
''' Event data that bundles a control, its data view, its owning window and a Top/Left position for
''' a drop-down, along with Cancel and UpClick flags. The constructor takes Top before Left and sets
''' Cancel to False explicitly, while UpClick keeps its default of False.
''' </summary>
Public Class DropDownControlEventArgs
    Inherits EventArgs
    Public Property myControl As System.Windows.Controls.Control
    Public Property Top As Double
    Public Property Left As Double
    Public Property Owner As System.Windows.Window
    Public Property DataView As IDataView
    Public Property Cancel As Boolean
    Public Property UpClick As Boolean
    Sub New(myControl As System.Windows.Controls.Control, DataView As IDataView, Owner As System.Windows.Window, Top As Double, Left As Double)
        Me.myControl = myControl
		Me.DataView = DataView
		Me.Owner = Owner
        Me.Top = Top
        Me.Left = Left
        Cancel = False
    End Sub
End Class

Public Class DropDownControlAddEventArgs
	Inherits EventArgs
	Public Property myControl As System.Windows.Controls.Control
	Public Property Top As Double
	Public Property Left As Double
	Public Property Owner As System.Windows.Window
	Public Property DataView As IDataView
	''' <summary>
	''' Handled, Value and Comment start as False and empty strings, so if they are never assigned
	''' they read as empty rather than Nothing.
	''' </summary>
	Public Property Handled As Boolean = False
	Public Property Value As String = ""
	Public Property Comment As String = ""
	''' <summary>
	''' Unlike the other class, there is no Cancel flag, and the constructor leaves the result
	''' properties at their initializer values.
	''' </summary>
	Sub New(myControl As System.Windows.Controls.Control, DataView As IDataView, Owner As System.Windows.Window, Top As Double, Left As Double)
		Me.myControl = myControl
		Me.DataView = DataView
		Me.Owner = Owner
		Me.Top = Top
		Me.Left = Left
	End Sub
End Class
