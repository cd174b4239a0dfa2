' Template selector that adds a settable EmptyTemplate and leaves selection to the base class.
Imports System.Windows
Imports System.Windows.Controls

Public Class MySelector
	Inherits DataTemplateSelector

	Public Property EmptyTemplate As DataTemplate

End Class
