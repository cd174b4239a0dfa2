' A modal dialog that lets the user give a document a new order number within its own day. The
' constructor reads the document's current number and date, and Invoke builds the fields and shows
' the dialog. Each change to the number field refreshes two read-only fields with the documents
' just before and after that number. The four buttons beside the field move the number, and field
' validation flags a number for which the server returns a document on that date. Window
' validation then writes the number inside a transaction.
Imports DevExpress.Xpf.Editors
Imports System.Windows
Imports QuataVik.Core.UI
Imports QuataVik.Core

Public Class ChangeDayOrderWindow
    Inherits DialogWindow

    Dim ISN As Guid
    ''' <summary>
    ''' Read once in the constructor; the date scopes every server lookup below.
    ''' </summary>
    Dim DocumentOrderNumber As Integer
    Dim DocumentDate As Date
    Dim TE_Previous, TE_Current, TE_Next As TextEditExt
    Dim WithEvents CE_Value As PopupCalcEditExt
    Dim WithEvents FirstButtonInfo, LeftButtonInfo, RightButtonInfo, LastButtonInfo As ButtonInfo

    ''' <summary>
    ''' Loads the document before Invoke runs, since Invoke's label and initial value depend on the
    ''' number and date read here.
    ''' </summary>
    Sub New(ISN As Guid)
        MyBase.New(Nothing)
        Me.ISN = ISN
        Dim doc = BOS.CS.LoadDocument(ISN, False)
        DocumentOrderNumber = doc.DocOrderNum
        DocumentDate = doc.DocDate
    End Sub

    Friend Function Invoke() As Nullable(Of Boolean)
        MyBase.Caption = Core.Resources.ChangeDocumentOrderNumber
        TE_Current = MyBase.AddStringControl("Current", Core.Resources.DocumentThatDayOrderNumberToBeChanged, 255, False, False)
        TE_Current.IsReadOnly = True
        CE_Value = MyBase.AddNumericControl("Value", String.Format(BusinessObjects.Resources.Resources.NewOrderNumberInDay, DocumentDate.FormatDDMMYY), 7, 0, False, True, False, False)
        ' Widened to make room for the four navigation buttons added below.
        CE_Value.Width = CE_Value.Width + 80
        ' Hides the editor's default popup button so only the navigation buttons remain.
        CE_Value.AllowDefaultButton = False
        FirstButtonInfo = New ButtonInfo
        FirstButtonInfo.GlyphKind = GlyphKind.Up
        FirstButtonInfo.ToolTip = Core.Resources.BringToDayBegin
        ' The first two buttons sit on the left of the editor and the last two on the right.
        FirstButtonInfo.IsLeft = True
        CE_Value.Buttons.Add(FirstButtonInfo)
        LeftButtonInfo = New ButtonInfo
        LeftButtonInfo.GlyphKind = GlyphKind.PrevPage
        LeftButtonInfo.ToolTip = Core.Resources.BringOneStepToDayBegin
        LeftButtonInfo.IsLeft = True
        CE_Value.Buttons.Add(LeftButtonInfo)
        RightButtonInfo = New ButtonInfo
        RightButtonInfo.GlyphKind = GlyphKind.NextPage
        RightButtonInfo.ToolTip = Core.Resources.BringOneStepToDayEnd
        CE_Value.Buttons.Add(RightButtonInfo)
        LastButtonInfo = New ButtonInfo
        LastButtonInfo.GlyphKind = GlyphKind.Down
        LastButtonInfo.ToolTip = Core.Resources.BringToDayEnd
        CE_Value.Buttons.Add(LastButtonInfo)

        MyBase.AddLine()
        TE_Previous = MyBase.AddStringControl("Previous", Core.Resources.DocumentWithPreviousDayOrderNumber, 255, False, False)
        TE_Previous.IsReadOnly = True
        TE_Next = MyBase.AddStringControl("Next", Core.Resources.DocumentWithNextDayOrderNumber, 255, False, False)
        TE_Next.IsReadOnly = True
        TE_Current.Text = BOS.CS.GetDocumentDescription(ISN, BusinessObjects.DocumentDescriptionMode.ChangeDayOrderNumber)
        ' Set after the neighbour fields exist, because a value change raises EditValueChanged,
        ' which writes to TE_Next and TE_Previous.
        CE_Value.Value = DocumentOrderNumber
        Return ShowDialog()
    End Function


    Private Sub CalculateNextAndPrevious()
        Dim newDocNum As Integer = CInt(CE_Value.Value)
        ' The boolean picks the direction: True fills the Next field and False fills the Previous
        ' one.
        Dim docISN As Guid? = BOS.CS.GetNextDocumentByOrderNumber(newDocNum, DocumentDate, True, Me.ISN)
        If docISN.HasValue Then
            TE_Next.Text = BOS.CS.GetDocumentDescription(docISN.Value, BusinessObjects.DocumentDescriptionMode.ChangeDayOrderNumber)
        Else
            ' With no neighbour found, the field is set to two line breaks instead of a
            ' description.
            TE_Next.Text = vbCrLf & vbCrLf
        End If
        docISN = BOS.CS.GetNextDocumentByOrderNumber(newDocNum, DocumentDate, False, Me.ISN)
        If docISN.HasValue Then
            TE_Previous.Text = BOS.CS.GetDocumentDescription(docISN.Value, BusinessObjects.DocumentDescriptionMode.ChangeDayOrderNumber)
        Else
            TE_Previous.Text = vbCrLf & vbCrLf
        End If
    End Sub

    Private Sub CE_Value_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles CE_Value.EditValueChanged
        Call CalculateNextAndPrevious()
    End Sub

    Private Sub ChangeDayOrderWindow_WindowActivated(window As DialogWindow) Handles Me.WindowActivated
        CE_Value.Focus()
    End Sub

    Private Sub LeftButtonInfo_Click(sender As Object, e As RoutedEventArgs) Handles LeftButtonInfo.Click
        Try
            ' The server chooses the free number. Assigning it raises EditValueChanged, which
            ' refreshes the neighbours, and any failure goes to Settings.ErrorHandler.
            CE_Value.Value = BOS.CS.GetPreviousFreeOrderNumber(ISN, CInt(CE_Value.Value), DocumentDate)
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub RightButtonInfo_Click(sender As Object, e As RoutedEventArgs) Handles RightButtonInfo.Click
        Try
            CE_Value.Value = BOS.CS.GetNextFreeOrderNumber(ISN, CInt(CE_Value.Value), DocumentDate)
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub FirstButtonInfo_Click(sender As Object, e As RoutedEventArgs) Handles FirstButtonInfo.Click
        Try
            Dim value As Integer = CInt(CE_Value.Value)
            Dim list = BOS.CS.GetDocumentsByOrderNumbers(value, DocumentDate, False, Me.ISN)
            If list.Count > 0 Then
                ' Uses the last entry of the list returned for the earlier direction, minus 10.
                ' For example, if that entry's OrderNum is 30, the field becomes 20. An empty list
                ' leaves the field unchanged.
                CE_Value.Value = list(list.Count - 1).OrderNum - 10
            End If
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub LastButtonInfo_Click(sender As Object, e As RoutedEventArgs) Handles LastButtonInfo.Click
        Try
            Dim value As Integer = CInt(CE_Value.Value)
            Dim list = BOS.CS.GetDocumentsByOrderNumbers(value, DocumentDate, True, Me.ISN)
            If list.Count > 0 Then
                ' Same as the Up button but adds 10, so a last OrderNum of 50 gives 60.
                CE_Value.Value = list(list.Count - 1).OrderNum + 10
            End If
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub


    Private Sub CE_Value_Validate(sender As Object, e As ValidationEventArgs) Handles CE_Value.Validate
        Try
            Dim value As Integer = CInt(CE_Value.Value)
            Dim docISN As Guid? = BOS.CS.GetDocumentByOrderNumber(value, DocumentDate, Me.ISN)
            ' A number with no matching document passes, and the neighbour fields keep what
            ' EditValueChanged wrote.
            If Not docISN.HasValue Then
                Return
            End If
            ' Otherwise the input is marked critically invalid, with a message showing the number
            ' and date, and both neighbour fields are cleared.
            e.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical
            e.ErrorContent = String.Format(Core.Resources.DayOrderNumberAssignedAnotherDocument, value, DocumentDate.FormatDDMMYY)
            e.IsValid = False
            TE_Next.Text = vbCrLf & vbCrLf
            TE_Previous.Text = vbCrLf & vbCrLf
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub ChangeDayOrderWindow_WindowValidation(window As DialogWindow, args As DialogWindowValidationArgs) Handles Me.WindowValidation
        Dim value As Integer = CInt(CE_Value.Value)
        ' The change runs between BeginTrans and CommitTrans, so the commit happens only after
        ' ChangeDocumentOrderNumber returns.
        BOS.BeginTrans()
        BOS.CS.ChangeDocumentOrderNumber(ISN, value, True)
        BOS.CommitTrans()
    End Sub

End Class
