' Keeps a count of live objects per runtime type and shows the non-zero counts in a window.
' Register adds one for the object's type and UnRegister takes one away, both under a lock on the
' shared dictionary, so they can be called from any thread, including a finalizer thread. The
' window rewrites its text box once a second from a dispatcher timer. It also refreshes on a
' button click, or after forcing a full collection.
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.Core
Imports System.Text
Imports System.Windows.Threading
Imports System.ComponentModel

Partial Public Class FinalizeTracer : Inherits DXWindow

#Region "Shared Functions of Finalize Monitoring"
	''' <summary>
	''' Counts are keyed by exact runtime type, so a subclass is counted under its own entry, not
	''' under its base type.
	''' </summary>
	Private Shared info As New Dictionary(Of Type, Integer)

	Public Shared Sub Register(ByVal obj As Object)
		Dim t As Type = obj.GetType()
		SyncLock info
			If info.ContainsKey(t) Then
				info(t) += 1
			Else
				info.Add(t, 1)
			End If
		End SyncLock
	End Sub
	''' <summary>
	''' Types that were never registered are ignored, but extra calls for a known type can drive its
	''' count below zero.
	''' </summary>
	Public Shared Sub UnRegister(ByVal obj As Object)
		Dim t As Type = obj.GetType()
		SyncLock info
			If info.ContainsKey(t) Then
				info(t) -= 1
			End If
		End SyncLock
	End Sub
#End Region

	''' <summary>
	''' Builds one line per type as "Name - count", for example "Customer - 3", and skips zero
	''' counts, so it returns an empty string when everything is balanced.
	''' </summary>
	Public Shared Function getInfoText() As String
		Dim sb As New StringBuilder()
		SyncLock info
			For Each kvp As KeyValuePair(Of Type, Integer) In info
				If kvp.Value <> 0 Then
					sb.Append(kvp.Key.Name)
					sb.Append(" - ")
					sb.AppendLine(kvp.Value.ToString())
				End If
			Next
		End SyncLock
		Return sb.ToString()
	End Function

	Public Shared Sub ShowWindow()
		Dim w As New FinalizeTracer()
		w.Owner = Settings.HostingEnvironment
		w.Show()
	End Sub

	Private Sub ShowInfo_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ShowInfo.Click
		InfoTB.Text = getInfoText()
	End Sub

	''' <summary>
	''' The second Collect reclaims objects whose finalizers ran during the wait, so the counts are
	''' read after that work has finished.
	''' </summary>
	Private Sub CallAllFinalize_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CallAllFinalize.Click
		GC.Collect()
		GC.WaitForPendingFinalizers()
		GC.Collect()
		InfoTB.Text = getInfoText()
	End Sub

	Private timer As DispatcherTimer

	Private Sub FinalizeTracer_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
		timer.Stop()
	End Sub

	Private Sub FinalizeTracer_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
		' This constructor takes a callback and a dispatcher, so the timer starts ticking on the
		' UI thread as soon as it is built.
		timer = New DispatcherTimer(New TimeSpan(0, 0, 0, 1), DispatcherPriority.Normal, AddressOf TimerEventHandler, Me.Dispatcher)
	End Sub

	Private Sub TimerEventHandler(ByVal sender As Object, ByVal e As EventArgs)
		Me.InfoTB.Text = getInfoText()
	End Sub

	Public Sub New()

		' This call is required by the designer.
		Me.InitializeComponent()

		' Add any initialization after the InitializeComponent() call.
		Me.Icon = Settings.HostingEnvironment.Icon
	End Sub
End Class
