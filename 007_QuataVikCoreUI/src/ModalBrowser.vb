' Holds the settings for a modal selection dialog over an IDataView and runs it. The constructor
' works out tree mode and the caption from the data view. Show copies these properties into a
' ModalBrowserWindow, pulls the window back onto the screen, and after a confirmed dialog copies
' the chosen row index back, along with the row list when multi-select is on.
Imports System.Windows
Imports DevExpress.Xpf.Core

Public Class ModalBrowser

	Protected idv As IDataView, mSelectedRowIndex As Integer
	Public Sub New(ByVal idv As IDataView, Optional ByVal ShowTree As Boolean = False)
		Dim ShowRecursive As Boolean = False, tvAllowed As Boolean = idv.TreeViewAllowed(ShowRecursive)
		Me.idv = idv
		' When the data view refuses a tree view, both flags are forced off, overriding the
		' caller's ShowTree request.
		If Not tvAllowed Then : ShowTree = False : ShowRecursive = False : End If
		If ShowTree Or ShowRecursive Then
			Me.KeyFieldName = idv.KeyFieldName
			Me.ParentFieldName = idv.ParentFieldName
			Me.IdvIsLeafFieldName = idv.IsLeafFieldName
			Me.IsTree = True
		Else : Me.IsTree = False
		End If

		Me.MultiSelect = False
		Me.Caption = Nothing
		' The extension handler's caption wins. The caption falls back to idv.Caption when there
		' is no schema or no handler, or when the handler returns Nothing.
		Dim rs As Core.MetaData.ExtendableRowSchema = idv.RowSchema()
		If Not rs Is Nothing Then
			Dim edp As IDataProviderExtentionHandler = rs.ExtentionHandler()
			If Not edp Is Nothing Then
				edp.SetBOS(Settings.HostingEnvironment.BOS)
				edp.SetParameters(rs.Parameters)
				Me.Caption = edp.Caption()
			End If
		End If
		If Me.Caption Is Nothing Then
			Me.Caption = idv.Caption
		End If
		Me.Name = idv.Name
		Me.WindowStartupLocation = WindowStartupLocation.Manual
		' A value of -1 means no row has been chosen; it stays -1 if Show is cancelled.
		Me.mSelectedRowIndex = -1
		Me.LookUpValue = ""
	End Sub

	Public Property Name() As String
	Public Property Caption() As String
	Public Property MultiSelect() As Boolean
	Public Property WindowStartupLocation() As WindowStartupLocation
	Public Property Left() As Double
	Public Property Top() As Double

	Public Property LookUpValue() As String

	Public Property SelectedRows() As List(Of Integer)
	''' <summary>
	''' Returns False on cancel and leaves the earlier selection untouched. SelectedRows is replaced
	''' only in multi-select mode.
	''' </summary>
	Public Overridable Function Show(Optional ByVal UpClick As Boolean = False) As Boolean
		Show = False
		Dim dlg As New ModalBrowserWindow(Me, Me.MultiSelect, Me.Owner, UpClick) With {
			.Left = Left, .Top = Top, .WindowStartupLocation = WindowStartupLocation, .LookUpValue = LookUpValue, .SelectedRowsIndexes = SelectedRows}
		' Saved registry placement is used only when the position is not set by hand through Left
		' and Top.
		If dlg.WindowStartupLocation <> WindowStartupLocation.Manual Then
			dlg.LoadRegistrySettings()
		End If
		MoveWindowIntoWorkArea(dlg)
		If dlg.ShowDialog() Then
			Me.mSelectedRowIndex = dlg.SelectedRowIndex
			If dlg.MultiSelect Then
				Me.SelectedRows = dlg.SelectedRowsIndexes
			End If
			Return True
		End If
	End Function

	Public Property Owner As Window

	''' <summary>
	''' Clamps a manually placed window so it fits the screen, and writes back only the coordinates
	''' it changed.
	''' </summary>
	Public Shared Sub MoveWindowIntoWorkArea(ByVal window As DXWindow)
		If window.WindowStartupLocation <> WindowStartupLocation.Manual Then Return
		Dim fpsw As Double = System.Windows.SystemParameters.FullPrimaryScreenWidth, fpsh As Double = System.Windows.SystemParameters.FullPrimaryScreenHeight
		Dim t As Double = window.Top, l As Double = window.Left, chT As Boolean = False, chL As Boolean = False
		' A window whose left edge is already past the primary screen is assumed to be on another
		' monitor, so it is clamped to the whole virtual desktop width.
		If window.Left >= fpsw Then
			fpsw = System.Windows.SystemParameters.VirtualScreenWidth
		End If
		' Example: a screen height of 1080, Top 900 and Height 400 give a new Top of 680. A window
		' taller than the screen ends up at 0 through the next check, so its top edge stays
		' visible.
		If (window.Top + window.Height > fpsh) Then
			t = fpsh - window.Height
			chT = True
		End If
		If (t < 0) Then
			t = 0
			chT = True
		End If
		If (window.Left + window.Width > fpsw) Then
			l = fpsw - window.Width
			chL = True
		End If
		If l < 0 Then
			l = 0
			chL = True
		End If
		If chT Then
			window.Top = t
		End If
		If chL Then
			window.Left = l
		End If
	End Sub

	Public Property IsTree() As Boolean
	Public Property KeyFieldName() As String
	Public Property ParentFieldName() As String
	Public Property SelectLeafsOnly() As Boolean
	Public Property IdvIsLeafFieldName() As String

	Public ReadOnly Property SelectedRowIndex() As Integer
		Get
			Return Me.mSelectedRowIndex
		End Get
	End Property

	Public ReadOnly Property DataView() As IDataView
		Get
			Return idv
		End Get
	End Property

	Public Property SearchString() As String
End Class
