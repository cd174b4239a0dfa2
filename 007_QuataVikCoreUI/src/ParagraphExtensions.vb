' Adds an IsCollapsible attached property to WPF paragraphs. Setting it to True inserts an inline
' container at the start of the paragraph holding a toggle button and a few fixed controls.
' Checking the button moves the paragraph's inlines into a per-paragraph list and leaves only the
' container; unchecking puts them back. Setting the property to False restores any collapsed
' content and then removes the container. The two shared dictionaries are keyed by paragraph and
' tie each paragraph to its container and to its stored inlines.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents

Public Class ParagraphExtensions
    ''' <summary>
    ''' Both dictionaries are created on the first property change, and no entries are ever removed,
    ''' so each paragraph and its controls stay referenced by these shared fields.
    ''' </summary>
    Private Shared collapseButtonDictionary As Dictionary(Of Paragraph, InlineUIContainer)
    Private Shared _paragraphInlineStorage As Dictionary(Of Paragraph, List(Of Inline))

    ''' <summary>
    ''' The default is False. WPF calls IsCollapsibleChanged only when the value actually changes,
    ''' so setting True twice does not insert a second container.
    ''' </summary>
    Public Shared ReadOnly IsCollapsible As DependencyProperty = DependencyProperty.RegisterAttached("IsCollapsible", GetType(Boolean), GetType(Paragraph), New UIPropertyMetadata((False), AddressOf IsCollapsibleChanged))

    Public Shared Function GetIsCollapsible(ByVal obj As DependencyObject) As Boolean
        Return CBool(obj.GetValue(ParagraphExtensions.IsCollapsible))
    End Function

    Public Shared Sub SetIsCollapsible(ByVal obj As DependencyObject, ByVal value As Boolean)
        obj.SetValue(ParagraphExtensions.IsCollapsible, value)
    End Sub

    Private Shared Sub IsCollapsibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        If IsNothing(collapseButtonDictionary) Then collapseButtonDictionary = New Dictionary(Of Paragraph, InlineUIContainer)
        If IsNothing(_paragraphInlineStorage) Then _paragraphInlineStorage = New Dictionary(Of Paragraph, List(Of Inline))

        Dim sendingParagraph As Paragraph = DirectCast(sender, Paragraph)

        If CBool(e.NewValue) Then
            Dim container As InlineUIContainer
            ' A paragraph that is switched off and on again reuses its existing container and
            ' button, so the click handler is attached only once.
            If collapseButtonDictionary.ContainsKey(sendingParagraph) Then
                container = collapseButtonDictionary(sendingParagraph)
            Else
                Dim btn As New Primitives.ToggleButton()
                btn.Tag = sendingParagraph
                btn.Content = "Hide"
                container = New InlineUIContainer()
                Dim stack As New StackPanel()
                stack.Orientation = Orientation.Horizontal
                stack.Children.Add(btn)
                Dim lbl2 As New TextBlock()
                lbl2.TextWrapping = TextWrapping.Wrap
                lbl2.Text = "This is a test"
                lbl2.Width = 200
                lbl2.Margin = New Thickness(0, 5, 0, 5)
                stack.Children.Add(lbl2)
                Dim lbl3 As New TextBlock()
                lbl3.TextWrapping = TextWrapping.Wrap
                lbl3.Text = "Small."
                lbl3.Width = 50
                lbl3.Margin = New Thickness(0, 5, 0, 5)
                lbl3.Foreground = Media.Brushes.Red
                stack.Children.Add(lbl3)
                Dim chk As New CheckBox
                chk.IsChecked = True
                chk.Width = 120
                chk.VerticalAlignment = VerticalAlignment.Top
                chk.Margin = New Thickness(20, 5, 0, 5)
                stack.Children.Add(chk)
                container.Child = stack

                collapseButtonDictionary.Add(sendingParagraph, container)
                AddHandler btn.Click, AddressOf CollapseButton_Click
            End If
            If sendingParagraph.Inlines.Count > 0 Then
                ' Inserting before the first inline puts the button row at the very start of the
                ' paragraph.
                sendingParagraph.Inlines.InsertBefore(sendingParagraph.Inlines.First(), container)
            Else
                sendingParagraph.Inlines.Add(container)
            End If
        Else
            If collapseButtonDictionary.ContainsKey(sendingParagraph) Then
                Dim buttonContainer As InlineUIContainer = collapseButtonDictionary(sendingParagraph)
                Dim btn As Primitives.ToggleButton = DirectCast(DirectCast(buttonContainer.Child, StackPanel).Children(0), Primitives.ToggleButton)
                ' If the paragraph is currently collapsed, its content is restored first; without
                ' this, removing the container would leave the paragraph empty.
                If (btn.IsChecked.GetValueOrDefault()) Then SetCollapsedState(False, sendingParagraph)
                btn.IsChecked = False
                sendingParagraph.Inlines.Remove(buttonContainer)
            End If
        End If
    End Sub

    Private Shared Sub CollapseButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim btn As Primitives.ToggleButton = DirectCast(sender, Primitives.ToggleButton)
        Dim targetParagraph As Paragraph = DirectCast(btn.Tag, Paragraph)
        SetCollapsedState(btn.IsChecked.Value, targetParagraph)
    End Sub

    Private Shared Sub SetCollapsedState(ByVal isCollapsed As Boolean, p As Paragraph)
        ' Precondition: the paragraph already has a container. Both callers guarantee this, and
        ' otherwise the lookup throws.
        Dim btnContainer As InlineUIContainer = collapseButtonDictionary(p)

        Dim inlineStorage As List(Of Inline)
        If _paragraphInlineStorage.ContainsKey(p) Then
            inlineStorage = _paragraphInlineStorage(p)
        Else
            inlineStorage = New List(Of Inline)
            _paragraphInlineStorage.Add(p, inlineStorage)
        End If

        If isCollapsed Then
            ' The container is the first inline while expanded, so it is stored too and returns to
            ' its place on restore. Example: [container, Run A, Run B] is stored and the paragraph
            ' becomes [container]; expanding rebuilds [container, Run A, Run B].
            For Each i As Inline In p.Inlines
                inlineStorage.Add(i)
            Next
            p.Inlines.Clear()
            p.Inlines.Add(btnContainer)
        Else
            p.Inlines.Clear()
            For Each i As Inline In inlineStorage
                p.Inlines.Add(i)
            Next
            ' Emptying the list makes the next collapse store the current content instead of
            ' appending to an older copy.
            inlineStorage.Clear()
        End If
    End Sub

End Class
