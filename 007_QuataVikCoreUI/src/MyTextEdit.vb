' Text editor whose font family is set from Settings.GetFontFamily(False) when it is created.
Imports System.Windows.Media

Public Class MyTextEdit
	Inherits DevExpress.Xpf.Editors.TextEdit

	Public Sub New()
		MyBase.New()
		FontFamily = New FontFamily(Settings.GetFontFamily(False))
	End Sub

End Class
