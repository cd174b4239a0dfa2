' Provides a calendar button placed beside a date editor that, when clicked, opens a browser of
' predefined dates just below itself. The chosen row's caption is split: its first eight
' characters fill DateControl and its last eight fill DatePeriodEndControl, each only if set.
Imports QuataVik.Core
Imports QuataVik.Core.DirectoriesInner
Imports QuataVik.Core.UI.DirectoriesInner
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Data.Filtering
Imports DevExpress.Xpf.Grid
Imports QuataVik.Core.DevExpressInner
Imports System.Windows.Data

Public Class SpecialDateButton
	Inherits Button
	Sub New()
		img.Margin = New Thickness(-10, 0, -10, 0)
		img.Source = GetImage("calendar-view-week-icon.png", False, "")
		Margin = New Thickness(-20, 0, 20, 0)
		Content = img
		UseLayoutRounding = True
		AddHandler Click, AddressOf ClickEventHandler
	End Sub
#Region "Properties"
	Private mDate As DateEditControl
	Public Property DateControl As DateEditControl
		Get
			Return mDate
		End Get
		Set
			' Binding Height to the editor's ActualHeight keeps the button as tall as the editor
			' whenever it resizes.
			Dim h As New Binding("ActualHeight")
			h.Source = Value
			Me.SetBinding(Button.HeightProperty, h)

			mDate = Value
		End Set
	End Property

	Private _DatePeriodEndControl As DateEditControl = Nothing
	Public Property DatePeriodEndControl As DateEditControl
		Get
			Return _DatePeriodEndControl
		End Get
		Set
			_DatePeriodEndControl = Value
		End Set
	End Property
#End Region
	Private img As New Image
	Private Sub ClickEventHandler(sender As Object, e As RoutedEventArgs)
		ShowDatesMenu()
	End Sub
	Public Sub ShowDatesMenu()
		Dim Top = 0.0, Left = 0.0
		' Passes True when a period end control is assigned.
		Dim v As IDataView = New DirectoriesInner.SpecialDatesDataView(Not IsNothing(DatePeriodEndControl))
		Dim w As New ModalBrowser(v, False)
		GetCoordinatesForPopup(Top, Left)
		w.Top = Top
		w.Left = Left
		w.Owner = Window.GetWindow(Me)
		w.Show(False)
		' A negative index means no row was chosen, so both editors keep their values.
		If w.SelectedRowIndex >= 0 Then
			Dim TextFromGrid As String = CType(v.Data(w.SelectedRowIndex), CodeCaptionPairsRow).Caption
			If Not IsNothing(DateControl) Then
				' A failed string-to-Date conversion here throws.
				DateControl.EditValue = CType(Strings.Left(TextFromGrid, 8), Date)
			End If
			If Not IsNothing(DatePeriodEndControl) Then
				DatePeriodEndControl.EditValue = CType(Right(TextFromGrid, 8), Date)
			End If
		End If
	End Sub
	Private Sub GetCoordinatesForPopup(ByRef Top As Double, ByRef Left As Double)
		Dim ponit = Me.PointToScreen(New Point(0, 0))
		' PointToScreen yields device pixels; TransformFromDevice converts them to the
		' device-independent units used by Window.Top and Left.
		Dim tt = PresentationSource.FromVisual(Me).CompositionTarget.TransformFromDevice.Transform(ponit)
		Top = tt.Y + Me.ActualHeight
		Left = tt.X
	End Sub

End Class
