' Date entry control that pairs a text box (MTextBox) holding dd/MM/yyyy text with a
' DateTimePicker (dtpDate), both limited to 1950-01-01 through 2080-12-31. Each text change is
' parsed by SyncFromMask into InnerValue and the picker, and ValidInput records whether that parse
' worked. Unparsable text turns red and cancels Validating. Changes made in the picker are written
' back as text, and arrow keys step or jump between the day, month and year parts depending on the
' caret position.
Option Strict OFF
Option Explicit ON

Imports System.Windows.Forms


Public Class DateControl
#Region " Data "

    Private Shared MinDate As DateTime = New DateTime(1950, 1, 1)
    Private Shared MaxDate As DateTime = New DateTime(2080, 12, 31)

    ''' <summary>
    ''' This is the last successfully parsed or assigned date. While the text is invalid, it keeps
    ''' the previous value.
    ''' </summary>
    Private InnerValue As DateTime
    ''' <summary>
    ''' Set on the first select-all after the box gets focus, so later clicks can place the caret.
    ''' It is reset on Leave.
    ''' </summary>
    Private alreadyFocused As Boolean = False
    Private ValidInput As Boolean = True
    Private Const ShortFormatBeginYear As Integer = 50

#End Region

#Region " Events "

    Public Event ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)

#End Region

#Region " Properties "
    Public ReadOnly Property isValid() As Boolean
        Get
            Return ValidInput
        End Get
    End Property

    Public Property Value() As DateTime
        Get
            Return InnerValue
        End Get
        Set(ByVal Value As DateTime)
            ' Dates outside MinDate..MaxDate are ignored without any error, and the previous value
            ' stays.
            If (Value >= MinDate) AndAlso (Value <= MaxDate) Then
                InnerValue = Value
                dtpDate.Value = Value
                MTextBox.Text = DateToString(Value)
            End If
        End Set
    End Property

#End Region

#Region " Private Functions "

    Private Shared Function DateToString(ByVal value As DateTime) As String
        ' Pads each part with zeros, for example 5 March 2024 gives "05/03/2024". The year is
        ' prefixed with "0000" and cut to its last four characters, so 2024 gives "2024".
        Return Format(value.Day, "00") + "/" + Format(value.Month, "00") + "/" + Microsoft.VisualBasic.Right(Format(("0000" & value.Year), ""), 4)
    End Function

    ''' <summary>
    ''' Parses dd/MM/yyyy text with a two-digit year allowed. Bad digits or an impossible date
    ''' throw, and every caller catches that.
    ''' </summary>
    Private Shared Function StringToDate(ByVal value As String) As DateTime
        If value.Length < 10 Then
            ' Padding lets Substring(6, 4) reach a short year: "07/08/45" becomes "07/08/45" plus
            ' spaces, and the year part trims to "45".
            value &= "      "
        End If
        Dim y As String = value.Substring(6, 4).Trim()
        Dim year As Integer
        If y.Length <= 2 Then
            year = CInt(y)
            ' A two-digit year of 50 or more means 19xx, and one below 50 means 20xx. For example,
            ' "63" gives 1963 and "45" gives 2045.
            If year >= ShortFormatBeginYear Then
                year = year + 1900
            Else
                year = year + 2000
            End If
        Else
            year = CInt(y)
        End If
        Dim month As Integer = CInt(value.Substring(3, 2))
        Dim day As Integer = CInt(value.Substring(0, 2))
        Return New DateTime(year, month, day)
    End Function

#End Region

#Region " Control Events "

    Private Sub MTextBox_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles MTextBox.GotFocus
        ' The selection is only changed when focus arrives without a mouse button pressed, such as
        ' by Tab. A click is handled by MouseDown instead.
        If (Control.MouseButtons = 0) Then
            MTextBox.SelectAll()
            alreadyFocused = True
        End If
    End Sub

    Private Sub MTextBox_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MTextBox.MouseDown
        If ((Not alreadyFocused) AndAlso (MTextBox.SelectionLength = 0)) Then
            MTextBox.SelectAll()
            alreadyFocused = True
        End If
    End Sub

    Private Sub MTextBox_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles MTextBox.Leave
        SyncFromMask()
        ' Valid text is rewritten in canonical form, so a typed "07/08/45" is shown as
        ' "07/08/2045" after leaving.
        If (ValidInput AndAlso (DateToString(InnerValue) <> MTextBox.Text)) Then
            MTextBox.Text = DateToString(InnerValue)
        End If
        alreadyFocused = False
    End Sub

    Private Sub dtpDate_CloseUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtpDate.CloseUp
        MTextBox.Focus()
    End Sub

    Private Sub dtpDate_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtpDate.ValueChanged
        RaiseEvent ValueChanged(sender, e)
    End Sub

    Private Sub dtpDate_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtpDate.TextChanged
        Try
            ' Keeps the text box in step when the date is picked in the calendar, and clears any
            ' red invalid state.
            MTextBox.Text = DateToString(dtpDate.Value)
            InnerValue = dtpDate.Value
            MTextBox.ForeColor = System.Drawing.Color.Black
            ValidInput = True
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, Me.Text)
        End Try
    End Sub

    Private Sub MTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MTextBox.TextChanged
        SyncFromMask()
    End Sub

    Private Sub MTextBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MTextBox.KeyDown
        ' PageDown or Ctrl+Down moves focus to the picker and sends F4 to open its calendar.
        If (e.KeyCode = Keys.Next) OrElse (e.KeyCode = Keys.Down AndAlso Control.ModifierKeys = Keys.Control) Then
            dtpDate.Focus()
            SendKeys.Send("{F4}")
        ElseIf (e.KeyCode = Keys.Down) Then
            Dim curPos As Integer = MTextBox.SelectionStart
            ' Caret positions 0-2 are the day, 3-5 are the month and above 5 are the year. After
            ' the shift, the matching two characters are selected: (0,2) for the day, (3,2) for
            ' the month, or (8,2) for the last year digits.
            If (curPos >= 0 AndAlso curPos <= 2) Then
                If (ShiftDate(1, False)) Then
                    MTextBox.SelectionStart = 1
                    MTextBox.Select(MTextBox.SelectionStart - 1, 2)
                End If
            ElseIf (curPos >= 3 AndAlso curPos <= 5) Then
                If (ShiftDate(2, False)) Then
                    MTextBox.SelectionStart = 4
                    MTextBox.Select(MTextBox.SelectionStart - 1, 2)
                End If
            ElseIf (curPos > 5) Then
                If (ShiftDate(3, False)) Then
                    MTextBox.SelectionStart = 9
                    MTextBox.Select(MTextBox.SelectionStart - 1, 2)
                End If
            End If
            e.Handled = True
        ElseIf (e.KeyCode = Keys.Up) Then
            Dim curPos As Integer = MTextBox.SelectionStart
            If (curPos >= 0 AndAlso curPos <= 2) Then
                If (ShiftDate(1, True)) Then
                    MTextBox.SelectionStart = 1
                    MTextBox.Select(MTextBox.SelectionStart - 1, 2)
                End If
            ElseIf (curPos >= 3 AndAlso curPos <= 5) Then
                If (ShiftDate(2, True)) Then
                    MTextBox.SelectionStart = 4
                    MTextBox.Select(MTextBox.SelectionStart - 1, 2)
                End If
            ElseIf (curPos > 5) Then
                If (ShiftDate(3, True)) Then
                    MTextBox.SelectionStart = 9
                    MTextBox.Select(MTextBox.SelectionStart - 1, 2)
                End If
            End If
            e.Handled = True
        ElseIf ((e.KeyCode = Keys.Left) AndAlso (Control.ModifierKeys = Keys.Control)) Then
            ' Ctrl+Left jumps from the year to the month, or from anywhere else to the day.
            ' Ctrl+Right below does the reverse.
            If (MTextBox.SelectionStart >= 6) Then
                MTextBox.SelectionStart = 4
            Else
                MTextBox.SelectionStart = 1
            End If
            MTextBox.Select(MTextBox.SelectionStart - 1, 2)
            e.Handled = True
        ElseIf ((e.KeyCode = Keys.Right) AndAlso (Control.ModifierKeys = Keys.Control)) Then
            If (MTextBox.SelectionStart <= 2) Then
                MTextBox.SelectionStart = 4
            Else
                MTextBox.SelectionStart = 9
            End If
            MTextBox.Select(MTextBox.SelectionStart - 1, 2)
            e.Handled = True
        End If
    End Sub

#End Region

#Region " Private Functions "

    ''' <summary>
    ''' Unit 1 steps the day, 2 the month and 3 the year, by plus or minus one. The method returns
    ''' False and changes nothing while the text is invalid, so the caller leaves the selection
    ''' alone.
    ''' </summary>
    Private Function ShiftDate(ByVal unit As Integer, ByVal increment As Boolean) As Boolean
        If (ValidInput) Then
            Dim dt As DateTime = InnerValue
            Dim newDate As DateTime
            Select Case (unit)
                Case 1
                    newDate = DateAdd(DateInterval.Day, If(increment, 1, -1), dt)
                Case 2
                    newDate = DateAdd(DateInterval.Month, If(increment, 1, -1), dt)
                Case 3
                    newDate = DateAdd(DateInterval.Year, If(increment, 1, -1), dt)
            End Select
            ' The result is clamped to the range, so 2080-12-31 plus one day stays at 2080-12-31
            ' instead of being dropped by the Value setter.
            If (newDate < MinDate) Then
                newDate = MinDate
            ElseIf (newDate > MaxDate) Then
                newDate = MaxDate
            End If
            Me.Value = newDate
            Return True
        End If
        Return False
    End Function

    Private Sub SyncFromMask()
        Try
            Dim dt As DateTime = StringToDate(MTextBox.Text)
            ' InnerValue is assigned before the picker. A parsed date outside the picker's range
            ' is therefore kept here even though the picker rejects it and ValidInput becomes
            ' False.
            InnerValue = dt
            dtpDate.Value = dt
            MTextBox.ForeColor = System.Drawing.Color.Black
            ValidInput = True
        Catch ex As Exception
            MTextBox.ForeColor = System.Drawing.Color.Red
            ValidInput = False
        End Try
    End Sub

#End Region

#Region " Class Implementation "

    Public Sub New()
        InitializeComponent()
        ' The picker's range must be set before Value is assigned, so that today's date is
        ' accepted.
        dtpDate.MinDate = MinDate
        dtpDate.MaxDate = MaxDate
        Me.Value = Today
    End Sub

#End Region

    Private Sub DateControl_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Validating
        If (Not ValidInput) Then
            ' Cancelling keeps the focus inside the control while its text cannot be parsed.
            e.Cancel = True
        End If
    End Sub
End Class
