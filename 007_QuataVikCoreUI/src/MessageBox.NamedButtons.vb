' Shows a modal message dialog in place of the system message box, with an optional caption for
' the Cancel button and, in the longer overload, for Yes and No. A Show overload creates the
' window, puts the text into a flow document and adds the buttons for the chosen MessageBoxButton
' set through CreateButton. It then blocks in ShowDialog. The shared click handler copies the
' pressed button's MessageBoxResult tag onto the window, and Show returns that tag. So the Tag set
' on each button is the only link between a button and the caller's result.
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Markup
Imports DevExpress.Xpf.Core

''' <summary>Класс аналог системного Windows.MessageBox</summary>
Partial Public Class MessageBox
    Inherits DXWindow

    ''' <summary>
    ''' WithEvents lets the handler below name these fields in its Handles clause. A field is wired
    ''' only after a Create method assigns it, and buttons that are never created stay Nothing.
    ''' </summary>
    WithEvents messagebutton_Ok As Windows.Controls.Button
    WithEvents messagebutton_Yes As Windows.Controls.Button
    WithEvents messagebutton_No As Windows.Controls.Button
    WithEvents messagebutton_Abort As Windows.Controls.Button
    WithEvents messagebutton_Cancel As Windows.Controls.Button
    WithEvents messagebutton_Retry As Windows.Controls.Button
    WithEvents messagebutton_Ignore As Windows.Controls.Button

    ''' <summary>Панель кнопок: CreateButton добавляет в нее каждую кнопку.</summary>
    Private ReadOnly stackpanel_buttonspanel As New Controls.StackPanel With {.Orientation = Controls.Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
    ''' <summary>Текст сообщения: CreateParagraphInDocument кладет сюда документ.</summary>
    Private ReadOnly documentviewer_message As New Controls.FlowDocumentScrollViewer With {.VerticalScrollBarVisibility = Controls.ScrollBarVisibility.Auto}

    ''' <summary>
    ''' Builds a layout with the buttons at the bottom and the message filling the rest. The size
    ''' follows the content, so the 500 width cap on the text and the button minimums bound the
    ''' window.
    ''' </summary>
    Public Sub New()
        SizeToContent = SizeToContent.WidthAndHeight
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        Dim panel As New Controls.DockPanel
        ' DockPanel docks children in the order they are added, and by default the last child
        ' fills what is left. Adding the button panel first as Bottom and the viewer second makes
        ' the message take the remaining space.
        Controls.DockPanel.SetDock(stackpanel_buttonspanel, Controls.Dock.Bottom)
        panel.Children.Add(stackpanel_buttonspanel)
        panel.Children.Add(documentviewer_message)
        Content = panel
    End Sub

    ''' <summary>
    ''' One handler serves every button. The result comes from the button's Tag, not from which
    ''' field raised the event.
    ''' </summary>
    Private Sub MessageOK_Click(sender As Object, e As RoutedEventArgs) Handles messagebutton_Ok.Click, messagebutton_Abort.Click, messagebutton_Cancel.Click, messagebutton_Ignore.Click, messagebutton_No.Click, messagebutton_Retry.Click, messagebutton_Yes.Click
        Dim ButtonPressed As Windows.Controls.Button = sender
        ' Show reads this window Tag after ShowDialog returns, so this copy carries the answer
        ' back to the caller.
        Me.Tag = ButtonPressed.Tag
        Me.DialogResult = ButtonPressed.Tag
        Me.Close()
    End Sub

    ''' <summary>Отображает диалоговое окно, в котором содержатся сообщение, возможные варианты ответа и кнопки.</summary> 
    ''' <param name="message">Сообщение диалогового окна.</param>
    ''' <param name="title">Название диалогового окна.</param>
    ''' <param name="Buttons">Кнопки, отображаемые в диалоговом окне.</param> 
    ''' <param name="CancelName">Название отменяющей кнопки, сопоставленное кнопке MessageBoxResult.Cancel.</param>
    Public Shared Function Show(ByVal message As String, ByVal title As String, ByVal Buttons As MessageBoxButton, ByVal CancelName As String) As MessageBoxResult
        ' Each call builds a new window, so button fields and state are never shared between
        ' dialogs.
        Dim wnd As New MessageBox
        With wnd
            .Title = title
            .CreateMessageTextBox(message)
            ' Only the OKCancel and YesNoCancel branches use CancelName. Yes and No fall back to
            ' resource captions here.
            Select Case Buttons
                Case MessageBoxButton.OK
                    .CreateConfirmationButton()
                Case MessageBoxButton.OKCancel
                    .CreateConfirmationButton()
                    .CreateEscapeButton(CancelName)
                Case MessageBoxButton.YesNo
                    .CreateYesButton()
                    .CreateNoButton()
                Case MessageBoxButton.YesNoCancel
                    .CreateYesButton()
                    .CreateNoButton()
                    .CreateEscapeButton(CancelName)
            End Select
            ' ShowDialog blocks until a button or the title bar closes the window. If the title
            ' bar closes it, no Tag was set, and Nothing converts to the enum's zero value,
            ' MessageBoxResult.None.
            .ShowDialog()
            Return .Tag
        End With
    End Function

    ''' <summary>
    ''' Отображает диалоговое окно, в котором содержатся сообщение, возможные варианты ответа и кнопки.
    ''' </summary>
    ''' <param name="message">Сообщение диалогового окна.</param> 
    ''' <param name="title">Название диалогового окна.</param>
    ''' <param name="Buttons">Кнопки, отображаемые в диалоговом окне.</param>
    ''' <param name="CancelName">Название отменяющей кнопки, сопоставленное кнопке MessageBoxResult.Cancel.</param>
    ''' <param name="YesName">Название соглашающейся кнопки, сопоставленное кнопке MessageBoxResult.Yes.</param> 
    ''' <param name="NoName"> Название кнопки, отрицания, сопоставленное кнопке MessageBoxResult.No.</param>
    Public Shared Function Show(ByVal message As String, ByVal title As String, ByVal Buttons As MessageBoxButton, ByVal CancelName As String, ByVal YesName As String, NoName As String) As MessageBoxResult
        ' Same flow as the overload above, except YesName and NoName replace the resource captions
        ' for Yes and No. OK still uses its resource caption.
        Dim wnd As New MessageBox
        With wnd
            .Title = title
            .CreateMessageTextBox(message)
            Select Case Buttons
                Case MessageBoxButton.OK
                    .CreateConfirmationButton()
                Case MessageBoxButton.OKCancel
                    .CreateConfirmationButton()
                    .CreateEscapeButton(CancelName)
                Case MessageBoxButton.YesNo
                    .CreateYesButton(YesName)
                    .CreateNoButton(NoName)
                Case MessageBoxButton.YesNoCancel
                    .CreateYesButton(YesName)
                    .CreateNoButton(NoName)
                    .CreateEscapeButton(CancelName)
            End Select
            .ShowDialog()
            Return .Tag
        End With
    End Function

#Region "MessageBox Buttons"
    ''' <summary>
    ''' Styles a button, appends it to the right-aligned panel and returns it. Call order therefore
    ''' fixes the left-to-right order, for example Yes, No, Cancel.
    ''' </summary>
    Private Function CreateButton(text As String) As Controls.Button
        Dim bt As Controls.Button = New Controls.Button
        With bt
            .Margin = New Thickness(0, 5, 5, 5)
            .MinWidth = 100
            .MinHeight = 25
            .MaxHeight = 30
            .Content = text
            .FontSize = 9
        End With
        Me.stackpanel_buttonspanel.Children.Add(bt)
        Return bt
    End Function

    ''' <summary>Подтверждающая кнопка.</summary> 
    Private Sub CreateConfirmationButton()
        messagebutton_Ok = CreateButton(Core.Resources.Ok)
        With messagebutton_Ok
            ' IsDefault makes Enter click this button, so Enter answers OK.
            .IsDefault = True
            .Tag = MessageBoxResult.OK
        End With
    End Sub

    ''' <summary>Отменяющая кнопка.</summary>
    Private Sub CreateEscapeButton()
        messagebutton_Cancel = CreateButton(Core.Resources.Cancel)
        With messagebutton_Cancel
            ' IsCancel makes Esc click this button, so Esc returns Cancel through the same
            ' handler.
            .IsCancel = True
            .Tag = MessageBoxResult.Cancel
        End With
    End Sub

    ''' <summary>Отменяющая кнопка.</summary>
    ''' <param name="text">Не обязательный, переопределяет текст на указанный.</param>
    Private Sub CreateEscapeButton(ByVal text As String)
        messagebutton_Cancel = CreateButton(text)
        With messagebutton_Cancel
            .IsCancel = True
            .Tag = MessageBoxResult.Cancel
        End With
    End Sub

    ''' <summary>Кнопка ответа "Да".</summary>
    Private Sub CreateYesButton()
        messagebutton_Yes = CreateButton(Core.Resources.Yes)
        With messagebutton_Yes
            ' Yes takes Enter. In the YesNo set no button has IsCancel, so Esc does not answer and
            ' only the title bar closes the dialog without a choice.
            .IsDefault = True
            .Tag = MessageBoxResult.Yes
        End With
    End Sub

    ''' <summary>Кнопка ответа "Да".</summary>
    ''' <param name="Text">Не обязательный, переопределяет текст на указанный.</param>
    Private Sub CreateYesButton(ByVal Text As String)
        messagebutton_Yes = CreateButton(Text)
        With messagebutton_Yes
            .IsDefault = True
            .Tag = MessageBoxResult.Yes
        End With
    End Sub

    ''' <summary>Кнопка ответа "Нет".</summary>
    Private Sub CreateNoButton()
        messagebutton_No = CreateButton(Core.Resources.No)
        With messagebutton_No
            ' No has neither IsDefault nor IsCancel, so it is reached only by mouse or Tab focus.
            .Tag = MessageBoxResult.No
        End With
    End Sub

    ''' <summary>Кнопка ответа "Нет".</summary>
    ''' <param name="Text">Не обязательный, переопределяет текст на указанный.</param>
    Private Sub CreateNoButton(ByVal Text As String)
        messagebutton_No = CreateButton(Text)
        With messagebutton_No
            .Tag = MessageBoxResult.No
        End With
    End Sub
#End Region

#Region "MessageBox Style"
    ''' <summary>Сообщение диалогового окна.</summary>
    ''' <param name="Text">Сообщение диалогового окна.</param>
    Private Sub CreateMessageTextBox(ByVal Text As String)
        ' Passes the message through a styled TextBlock before building the document that is
        ' actually displayed.
        Dim tb = CreateTextBlock(Text)
        CreateParagraphInDocument(tb)
    End Sub

    ''' <summary>
    ''' Создание стилизованного TextBlock 
    ''' </summary>
    ''' <param name="Text">Текст сообщения</param>
    Private Function CreateTextBlock(ByVal text As String) As Controls.TextBlock
        Dim tb As New Controls.TextBlock()
        With tb
            .FontWeight = FontWeights.Bold
            .FontSize = 12
            .TextWrapping = TextWrapping.Wrap
            .MaxWidth = 500
            .Text = text
        End With
        Return tb
    End Function

    ''' <summary>
    ''' Подготовка документа
    ''' </summary>
    ''' <param name="element">Блок с текстом</param>
    Private Sub CreateParagraphInDocument(ByVal element As Controls.TextBlock)
        Dim flowDoc As New FlowDocument
        ' Only the block's Text reaches the document. Its MaxWidth and wrapping are not copied, so
        ' the font size and weight are set again on the document below.
        Dim paragraph = New Paragraph(New Run(element.Text))
        flowDoc.FontSize = 12
        flowDoc.FontWeight = FontWeights.Bold
        flowDoc.TextAlignment = TextAlignment.Left
        flowDoc.Blocks.Add(paragraph)
        ' Replacing the document shows the message. The viewer scrolls vertically when the text is
        ' taller than the window allows.
        documentviewer_message.Document = flowDoc
    End Sub
#End Region

End Class
