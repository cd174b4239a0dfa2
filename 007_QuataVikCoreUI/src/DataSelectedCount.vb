' Keeps a running count of selected rows. AddRows and RemoveRows change the count without
' notifying anyone, and only assigning Count raises PropertyChanged, so bound views see a new
' value only through the setter.
Imports System.ComponentModel

Public Class DataSelectedCount
	Implements INotifyPropertyChanged
	Dim RowCount As Integer = 0

	Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

	Public Sub AddRows(ByVal Cnt As Integer)
		RowCount += Cnt
	End Sub

	Public Sub RemoveRows(ByVal Cnt As Integer)
		RowCount -= Cnt
	End Sub

	Public Property Count As Integer
		Get
			Return RowCount
		End Get
		Set(value As Integer)
			RowCount = value
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Count"))
		End Set
	End Property

End Class
