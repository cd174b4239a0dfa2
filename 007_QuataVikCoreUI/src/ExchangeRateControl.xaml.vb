' Combines two DevExpress PopupCalcEdit editors, a rate with four decimal places and a
' whole-number base, into one WPF control that validates both and reports edits through a single
' EditValueChanged event. The IsRequired and IsReadOnly dependency properties drive the editors'
' read-only state and their brushes through PropertyChangeNotifier callbacks into
' IsRequiredChanged. ConsiderRequired is the switch shared by OnValidateRate and
' DoValidateWithoutRequired, which turns off the rate's zero check for one validation pass.
Imports DevExpress.Xpf.Editors
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class ExchangeRateControl
    ''' <summary>
    ''' isRateChanged is True when the rate editor raised the change and False when the base editor
    ''' did; e is passed on from that editor as received.
    ''' </summary>
    Public Delegate Sub EditValueChangedEventHandler(ByVal sender As Object, ByVal isRateChanged As Boolean, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs)

    Public Event EditValueChanged As EditValueChangedEventHandler

    ''' <summary>
    ''' True except while DoValidateWithoutRequired runs; OnValidateRate reads it to decide whether
    ''' a zero rate counts as empty.
    ''' </summary>
    Private ConsiderRequired As Boolean
    Private IsReadOnlyChangeNotifier As PropertyChangeNotifier
    Private IsRequiredChangeNotifier As PropertyChangeNotifier

    Public Shared ReadOnly IsRequiredProperty As DependencyProperty = DependencyProperty.Register("IsRequired", GetType(Boolean), GetType(ExchangeRateControl))
    Public Shadows Property IsRequired() As Boolean
        Get
            Return DirectCast(GetValue(IsRequiredProperty), Boolean)
        End Get

        Set(value As Boolean)
            MyBase.SetValue(IsRequiredProperty, value)
        End Set
    End Property

    Public Shared ReadOnly IsReadOnlyProperty As DependencyProperty = DependencyProperty.Register("IsReadOnly", GetType(Boolean), GetType(ExchangeRateControl))
    Public Shadows Property IsReadOnly() As Boolean
        Get
            Return DirectCast(GetValue(IsReadOnlyProperty), Boolean)
        End Get

        Set(value As Boolean)
            ' Bindings and styles call SetValue directly and skip this setter. The label colour
            ' then stays as it was; the notifier handler still copies the editors' read-only
            ' state.
            MyBase.SetValue(IsReadOnlyProperty, value)
            PopupCalcRate.IsReadOnly = value
            PopupCalcBase.IsReadOnly = value
            ' When the application theme is named Office2010Black the label keeps its current
            ' brush; otherwise read-only shows ReadOnlyBush and editable restores the system
            ' window text brush.
            If DevExpress.Xpf.Core.ApplicationThemeHelper.ApplicationThemeName = "Office2010Black" Then Return
            If value Then
                LabelAt.Foreground = Settings.ReadOnlyBush
            Else
                LabelAt.Foreground = System.Windows.SystemColors.WindowTextBrush
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads back with DirectCast, so the rate editor must hold a boxed Decimal; any other boxed
    ''' type throws InvalidCastException. Base follows the same rule.
    ''' </summary>
    Public Overridable Property Rate() As Decimal
        Get
            Return DirectCast(PopupCalcRate.EditValue, Decimal)
        End Get

        Set(value As Decimal)
            PopupCalcRate.EditValue = value
        End Set
    End Property

    Public Overridable Property [Base]() As Decimal
        Get
            Return DirectCast(PopupCalcBase.EditValue, Decimal)
        End Get

        Set(value As Decimal)
            PopupCalcBase.EditValue = value
        End Set
    End Property

    ''' <summary>
    ''' True if either editor currently shows a validation error; unlike DoValidate, it does not run
    ''' validation.
    ''' </summary>
    Public ReadOnly Property HasValidationError() As Boolean
        Get
            Return PopupCalcBase.HasValidationError OrElse PopupCalcRate.HasValidationError
        End Get
    End Property

    Public ReadOnly Property InnerRateControl() As PopupCalcEdit
        Get
            Return PopupCalcRate
        End Get
    End Property

    Public ReadOnly Property InnerBaseControl() As PopupCalcEdit
        Get
            Return PopupCalcBase
        End Get
    End Property

    ''' <summary>
    ''' Validates the rate first and the base only if the rate passed, so when the rate fails the
    ''' base editor is not validated in that call.
    ''' </summary>
    Public Shadows Function DoValidate() As Boolean
        Dim res As Boolean = PopupCalcRate.DoValidate()
        If res Then
            res = PopupCalcBase.DoValidate()
        End If

        Return res
    End Function

    Private Sub ExchangeRateControl_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        LabelAt.Content = QuataVik.Core.Resources.At
        Settings.SetFonts(Me)
        ' The rate takes four decimal places and the base whole numbers; both start at 1, a value
        ' that passes both Validate handlers.
        With PopupCalcRate
            .Mask = DecimalExtension.GetCurrencyFormat(11, 4)
            .MaskUseAsDisplayFormat = True
            .Precision = 4
            .EditValue = 1D
            .Width = SizeCalculator.WidthForNumber(11)
        End With

        With PopupCalcBase
            .Mask = DecimalExtension.GetCurrencyFormat(5, 0)
            .MaskUseAsDisplayFormat = True
            .Precision = 0
            .EditValue = 1D
            .Width = SizeCalculator.WidthForNumber(5)
        End With
    End Sub

    Private Sub PopupCalcRate_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles PopupCalcRate.EditValueChanged
        RaiseEvent EditValueChanged(Me, True, e)
    End Sub

    Private Sub PopupCalcBase_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles PopupCalcBase.EditValueChanged
        RaiseEvent EditValueChanged(Me, False, e)
    End Sub

    ''' <summary>
    ''' Empty and negative rates always fail, but a zero rate fails only when IsRequired is set and
    ''' ConsiderRequired is True; for example 0 with IsRequired False is accepted.
    ''' </summary>
    Private Sub OnValidateRate(sender As Object, e As DevExpress.Xpf.Editors.ValidationEventArgs) Handles PopupCalcRate.Validate
        If e.Value Is Nothing Then
            e.IsValid = False
            e.ErrorContent = QuataVik.Core.Resources.FieldIsEmptyWithoutName
        ElseIf CDec(e.Value) < 0 Then
            e.IsValid = False
            e.ErrorContent = QuataVik.Core.Resources.ValueIsNegative
        ElseIf IsRequired AndAlso ConsiderRequired AndAlso CDec(e.Value) = 0 Then
            e.IsValid = False
            e.ErrorContent = QuataVik.Core.Resources.FieldIsEmptyWithoutName
        End If
    End Sub

    ''' <summary>
    ''' Unlike the rate, a zero base fails whether or not the control is required, and
    ''' DoValidateWithoutRequired does not relax this.
    ''' </summary>
    Private Sub OnValidateBase(sender As Object, e As DevExpress.Xpf.Editors.ValidationEventArgs) Handles PopupCalcBase.Validate
        If e.Value Is Nothing Then
            e.IsValid = False
            e.ErrorContent = QuataVik.Core.Resources.FieldIsEmptyWithoutName
        ElseIf CDec(e.Value) < 0 Then
            e.IsValid = False
            e.ErrorContent = QuataVik.Core.Resources.ValueIsNegative
        ElseIf CDec(e.Value) = 0 Then
            e.IsValid = False
            e.ErrorContent = QuataVik.Core.Resources.FieldIsEmptyWithoutName
        End If
    End Sub

    Private Sub PreviewKeyDownEH(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles PopupCalcRate.PreviewKeyDown, PopupCalcBase.PreviewKeyDown
        ' Page Down (Key.Next) or Ctrl+Down opens the editor's calculator popup;
        ' Keyboard.Modifiers must equal Control exactly, so Ctrl+Shift+Down does nothing.
        If (e.Key = Key.Next) OrElse (e.Key = Key.Down And Keyboard.Modifiers = ModifierKeys.Control) Then DirectCast(sender, PopupCalcEdit).ShowPopup()
    End Sub

    ''' <summary>
    ''' Enter moves keyboard focus to the next element in tab order.
    ''' </summary>
    Private Sub OnKeyDownEnter(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles PopupCalcRate.KeyDown, PopupCalcBase.KeyDown
        If e.Key = Key.Return Then
            DirectCast(sender, UIElement).MoveFocus(New System.Windows.Input.TraversalRequest(FocusNavigationDirection.Next))
        End If
    End Sub

    ''' <summary>
    ''' Read-only editors get no calculator popup, so it cannot change their value.
    ''' </summary>
    Private Sub OnPopupOpening(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.OpenPopupEventArgs) Handles PopupCalcRate.PopupOpening, PopupCalcBase.PopupOpening
        If IsReadOnly Then e.Cancel = True
    End Sub

    Public Sub New()
        InitializeComponent()
        ' These assignments run before the notifiers exist, so they do not reach
        ' IsRequiredChanged; the IsReadOnly setter applies the editors' state itself.
        IsRequired = False
        IsReadOnly = False

        ConsiderRequired = True
        ' Both editors share one template and one style looked up by component resource keys;
        ' FindResource throws if a key cannot be found.
        PopupCalcBase.Template = DirectCast(FindResource(New ComponentResourceKey(GetType(ButtonEditExt), "ButtonEditExt")), ControlTemplate)
        PopupCalcRate.Template = PopupCalcBase.Template
        PopupCalcBase.Style = DirectCast(FindResource(New ComponentResourceKey(GetType(PopupCalcEditExt), "PopupCalcEditStyle")), Style)
        PopupCalcRate.Style = PopupCalcBase.Style

        ' Both notifiers call IsRequiredChanged, so from here on any change to either property,
        ' including by binding or style, reapplies read-only state and both brushes.
        IsRequiredChangeNotifier = New PropertyChangeNotifier(Me, IsRequiredProperty)
        AddHandler IsRequiredChangeNotifier.ValueChanged, New PropertyChangeNotifier.ValueChangedEventHandler(AddressOf IsRequiredChanged)
        IsReadOnlyChangeNotifier = New PropertyChangeNotifier(Me, IsReadOnlyProperty)
        AddHandler IsReadOnlyChangeNotifier.ValueChanged, New PropertyChangeNotifier.ValueChangedEventHandler(AddressOf IsRequiredChanged)
    End Sub

    ''' <summary>
    ''' The required brush shows only on editable required editors; otherwise ResetValue clears the
    ''' local Background so the shared style or template value applies again. The foreground follows
    ''' read-only in the same way.
    ''' </summary>
    Private Sub IsRequiredChanged(ByVal sender As Object, ByVal e As EventArgs)
        PopupCalcRate.IsReadOnly = IsReadOnly
        PopupCalcBase.IsReadOnly = IsReadOnly
        If IsRequired AndAlso Not IsReadOnly Then
            PopupCalcRate.Background = Settings.RequiredBush
            PopupCalcBase.Background = Settings.RequiredBush
        Else
            Dim descr As System.ComponentModel.DependencyPropertyDescriptor
            descr = System.ComponentModel.DependencyPropertyDescriptor.FromProperty(PopupCalcEdit.BackgroundProperty, GetType(PopupCalcEdit))
            descr.ResetValue(PopupCalcRate)
            descr.ResetValue(PopupCalcBase)
        End If

        If IsReadOnly Then
            PopupCalcRate.Foreground = Settings.ReadOnlyBush
            PopupCalcBase.Foreground = Settings.ReadOnlyBush
        Else
            Dim descr As System.ComponentModel.DependencyPropertyDescriptor
            descr = System.ComponentModel.DependencyPropertyDescriptor.FromProperty(PopupCalcEdit.ForegroundProperty, GetType(PopupCalcEdit))
            descr.ResetValue(PopupCalcRate)
            descr.ResetValue(PopupCalcBase)
        End If
    End Sub

    ''' <summary>
    ''' Runs DoValidate with the rate's zero check off; Finally restores ConsiderRequired even if
    ''' validation throws. Empty or negative values and a zero base still fail.
    ''' </summary>
    Public Function DoValidateWithoutRequired() As Boolean
        Dim Result As Boolean = False
        Try
            ConsiderRequired = False
            Result = DoValidate()
        Finally
            ConsiderRequired = True
        End Try
        Return Result
    End Function

End Class
