' Plain holder that pairs a control with its DataItem and a read-only source string, with no
' behavior of its own.
Imports System.Windows.Controls
Imports QuataVik.Core.MetaData

Public Class ExtensionControl

    Public Property [Control]() As Control

    Public Property DataItem() As DataItem

    Public Property ReadOnlySource() as String

End Class
