' Carries one map point for COM clients: its coordinates, caption and display color, with a dual
' interface generated from its public members.
Imports System
Imports System.Runtime.InteropServices

''' <summary>Описание объекта, изображаемого на карте</summary>
<ComVisible(True), ClassInterface(ClassInterfaceType.AutoDual), Guid("18A1359D-A677-4B47-BFFF-11434AE6C402")> _
Public Class MapMarker
    Public Sub New()
        ' Title starts as empty text rather than Nothing, and both coordinates stay 0.
        Me.Title = ""
        Me.Color = MapMarkerColor.Red
    End Sub

	''' <summary>Широта</summary>
    Public Property Latitude As Double

	''' <summary>Долгота</summary>
    Public Property Longitude As Double

	''' <summary>Наименование объекта</summary>
    Public Property Title As String

	''' <summary>Цвет отображения объекта</summary>
    Public Property Color As MapMarkerColor
	
End Class
