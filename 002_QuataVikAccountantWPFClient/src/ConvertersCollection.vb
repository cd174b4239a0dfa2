' WPF value and multi-value converters that turn entry states, row counts, flags and entry rows
' into what the entries screens show: booleans, lock images, Visibility values and caption
' strings. Most converters read only their bound values. EntriesRowConverter also reads a shared
' column name that outside code sets to choose the debit or credit side.
' EntriesRowAnalyticVisibiltyConverter reads the analytics count once, when the class is first
' used. The caption and visibility converters share the parameter keys C0R0 to C1R3, so a cell
' bound with one key gets a matching caption and visibility. Only ReadOnlyToEnabled,
' EntriesStateToIsChecked and EntriesStateToAllowEdit convert back; the other ConvertBack methods
' throw, so those converters suit one-way bindings only.
Option Strict On
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Accountant.BusinessObjects.EntriesEngine
Imports QuataVik.Core

#Region "Entries converters"

''' <summary>
''' Returns True only when the first bound value is an EntriesRow. A null values array gives False,
''' and the values after the first are not inspected.
''' </summary>
Public Class CheckedAndTransactionRowToBooleanConverter : Implements IMultiValueConverter
  Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
    If IsNothing(values) Then Return False
    If IsNothing(TryCast(values(0), QuataVik.Accountant.BusinessObjects.EntriesEngine.EntriesRow)) Then Return False
    Return True
  End Function

  Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
    Throw New NotImplementedException
  End Function
End Class

''' <summary>
''' Shows the open-lock icon for a ManualEdited entry and the closed-lock icon for every other
''' state.
''' </summary>
Public Class EntriesStateToImage
  Implements IValueConverter
  Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, _
                          ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
    Dim state As EntriesStates = DirectCast(value, EntriesStates)
    If state = EntriesStates.ManualEdited Then
      Return QuataVik.Core.UI.Settings.GetImage("lock_open_16.png", False, "")
    Else
      Return QuataVik.Core.UI.Settings.GetImage("lock_16.png", False, "")
    End If
  End Function

  Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, _
                              ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
    Throw New NotImplementedException
  End Function
End Class

''' <summary>
''' Inverts a Boolean in both directions, so it can serve a two-way binding: read-only True gives
''' enabled False, and enabled False converts back to read-only True.
''' </summary>
Public Class ReadOnlyToEnabled
  Implements IValueConverter
  Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, _
                          ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
    Return Not CType(value, Boolean)
  End Function

  Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, _
                              ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
    Return Not CType(value, Boolean)
  End Function
End Class

Public Class EntriesStateToIsChecked
  Implements IValueConverter


  ''' <summary>
  ''' Dynamic lock button converter to IsChecked depending on EntriesState
  ''' ManualEdited-IsChecked true
  ''' UnManualEdited - IsChecked false
  ''' Template Pattern user manual edited = null
  ''' </summary>
  ''' <param name="value"></param>
  ''' <param name="targetType"></param>
  ''' <param name="parameter">EntriesControl</param>
  ''' <param name="culture"></param>
  ''' <returns>Boolen?</returns>
  ''' <remarks></remarks>
  Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, _
                          ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
    ' The result comes from the EntriesState of the EntriesControl passed as ConverterParameter,
    ' not from the bound value. The bound value must still be convertible to Byte, or CType
    ' throws.
    Dim state As Byte = CType(value, Byte)
    Dim LockCntrl As EntriesControl = CType(parameter, EntriesControl)
    ' SystemGenerated gives False (unchecked) and ManualEdited gives True (checked). Any other
    ' state returns Nothing, which a three-state check box shows as indeterminate.
    If LockCntrl.EntriesState = EntriesStates.SystemGenerated Then
      Return False
    Else
      If LockCntrl.EntriesState = EntriesStates.ManualEdited Then
        Return True
      Else
        Return Nothing
      End If

    End If

  End Function

  Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, _
                              ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
    ' Both Nothing (indeterminate) and True map to ManualEdited; only an explicit False maps to
    ' SystemGenerated. An indeterminate box that is written back therefore shows as checked on the
    ' next Convert.
    Dim check As System.Nullable(Of Boolean) = CType(value, System.Nullable(Of Boolean))
    If IsNothing(check) Then
      Return EntriesStates.ManualEdited
    Else
      If check = True Then
        Return EntriesStates.ManualEdited
      Else
        Return EntriesStates.SystemGenerated
      End If
    End If
  End Function
End Class

Public Class EntriesStateAndAllowPatternToVisible
  Implements IMultiValueConverter
  ''' <summary>
  ''' EditTemplate sheet visibility mnager
  ''' </summary>
  ''' <param name="values"></param>
  ''' <param name="targetType"></param>
  ''' <param name="parameter"></param>
  ''' <param name="culture"></param>
  ''' <returns>True-Visible
  ''' False-Collapsed
  ''' </returns>
  ''' <remarks></remarks>
  Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, _
                          ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
    ' values(0) is a Boolean flag and values(1) an EntriesStates, so the MultiBinding must list
    ' them in that order. Example: (True, ManualEdited) gives Visible, while (True,
    ' SystemGenerated) or (False, ManualEdited) gives Collapsed.
    If CType(values(0), Boolean) AndAlso DirectCast(values(1), EntriesStates) = EntriesStates.ManualEdited Then Return System.Windows.Visibility.Visible
    Return System.Windows.Visibility.Collapsed
  End Function

  Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, _
                              ByVal parameter As Object, ByVal culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
    Throw New NotImplementedException
  End Function
End Class

Public Class EntriesStateToAllowEdit
  Implements IValueConverter
  Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, _
                          ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
    ' Compares the raw Byte value of the state, not an EntriesStates member: only the value 2
    ' blocks editing, and every other value allows it.
    Dim state As Byte = CType(value, Byte)
    If state = 2 Then
      Return False
    Else
      Return True
    End If

  End Function

  Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, _
                              ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
    ' Allow-edit True converts back to SystemGenerated and False to ManualEdited.
    If CType(value, Boolean) Then Return EntriesStates.SystemGenerated
    Return EntriesStates.ManualEdited
  End Function
End Class

Public Class RowCountToVisibleConverter
  Implements IMultiValueConverter

  Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, _
                          ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
    ' Expects values in the order row count, Boolean flag, EntriesStates. It collapses when the
    ' count is 0, or when the flag is False and the state is not ManualEdited. Example: (3, False,
    ' ManualEdited) gives Visible, (3, False, SystemGenerated) gives Collapsed, and (0, True,
    ' anything) gives Collapsed.
    If CType(values(0), Integer) = 0 OrElse (CType(values(1), Boolean) = False AndAlso CType(values(2), EntriesStates) <> EntriesStates.ManualEdited) Then Return System.Windows.Visibility.Collapsed


    Return System.Windows.Visibility.Visible
  End Function

  Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, _
                             ByVal parameter As Object, ByVal culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
    Throw New NotImplementedException

  End Function
End Class

Public Class MagicVisibleConverter
  Implements IMultiValueConverter

  Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, _
                          ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
    ' The flag in values(1) is checked first, so a False flag hides the element whatever the
    ' count. With the flag True, only a count of 0 in values(0) shows it. Example: (0, True) gives
    ' Visible and (5, True) gives Collapsed.
    If CType(values(1), Boolean) = False Then Return System.Windows.Visibility.Collapsed
    If CType(values(0), Integer) = 0 Then Return System.Windows.Visibility.Visible
    Return System.Windows.Visibility.Collapsed
  End Function

  Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, _
                             ByVal parameter As Object, ByVal culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
    Throw New NotImplementedException

  End Function
End Class

Public Class PatternReadonlyConverter
  Implements IMultiValueConverter

  Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, _
                          ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
    ' Applies the same rule as MagicVisibleConverter and returns a Visibility, not a Boolean:
    ' Visible only for count 0 with the flag True.
    If CType(values(1), Boolean) = False Then Return System.Windows.Visibility.Collapsed
    If CType(values(0), Integer) = 0 Then Return System.Windows.Visibility.Visible
    Return System.Windows.Visibility.Collapsed
  End Function

  Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, _
                             ByVal parameter As Object, ByVal culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
    Throw New NotImplementedException

  End Function
End Class

#End Region

#Region "Reset location buttons"
Public Class ResourceConverter : Implements IValueConverter
  Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, _
                          ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert

    ' Ignores the bound value and looks up the resource string whose key is the
    ' ConverterParameter. It uses the current thread's culture rather than the culture argument.
    ' The parameter must be set, because ToString is called on it.
    Return QuataVik.Accountant.BusinessObjects.Resources.Resources.ResourceManager.GetString(parameter.ToString(), System.Threading.Thread.CurrentThread.CurrentCulture)

  End Function

  Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, _
                             ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
    Throw New NotImplementedException
  End Function
End Class

Public Class EntriesRowConverter : Implements IValueConverter
  ''' <summary>
  ''' Shared across every instance and every binding: if it contains "Db" (case-sensitive), every
  ''' key resolves to debit fields and labels; otherwise to credit ones. It must be set before the
  ''' bindings are evaluated, and changing it affects all instances.
  ''' </summary>
  Public Shared mColName As String = ""
  Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, _
                          ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
    Dim ERow As QuataVik.Accountant.BusinessObjects.EntriesEngine.EntriesRow = CType(value, QuataVik.Accountant.BusinessObjects.EntriesEngine.EntriesRow)
    Dim param As String = parameter.ToString
    Dim ColumnCaption As String = ""
    Dim bIsDecrease As Boolean = mColName.Contains("Db")

    If ERow IsNot Nothing Then
      ' C0 keys give fixed column labels; C1 keys give "code - caption" text taken from the
      ' caches. R0 is the synthetic account, R1 the partner, R2 analytic group 1 and R3 analytic
      ' group 2.
      Select Case param
        Case "C0R0"
          ColumnCaption = If(bIsDecrease, QuataVik.Core.Resources.Debit, QuataVik.Core.Resources.Credit)

        Case "C0R1"
          ColumnCaption = If(bIsDecrease, QuataVik.Accountant.BusinessObjects.Resources.Resources.PartDb, QuataVik.Accountant.BusinessObjects.Resources.Resources.PartCr)

        Case "C0R2"
          ColumnCaption = $"{If(bIsDecrease, QuataVik.Core.Resources.Debit, QuataVik.Core.Resources.Credit)} {QuataVik.Accountant.BusinessObjects.Resources.Resources.AnalyticGroup1Short}"

        Case "C0R3"
          ColumnCaption = $"{If(bIsDecrease, QuataVik.Core.Resources.Debit, QuataVik.Core.Resources.Credit)} {QuataVik.Accountant.BusinessObjects.Resources.Resources.AnalyticGroup2Short}"

        Case "C1R0"
          ' If the cache has no row for the code, the caption stays empty. Example: a debit code "
          ' 411" whose cached caption is "Clients " becomes "411 - Clients" after both parts are
          ' trimmed.
          Dim SACRow As QuataVik.Accountant.BusinessObjects.Directories.AccountsCacheRow = Main.BOS.Cache.Accounts.GetAccountByCode(If(bIsDecrease, ERow.SyntAccountCodeDb, ERow.SyntAccountCodeCr), True)
          If SACRow IsNot Nothing Then ColumnCaption = $"{If(bIsDecrease, ERow.SyntAccountCodeDb.Trim, ERow.SyntAccountCodeCr.Trim)} - {SACRow.Caption.Trim}"

        Case "C1R1"
          Dim PRow As QuataVik.Accountant.BusinessObjects.Directories.PartnersCacheRow = Main.BOS.Cache.Partners.GetPartnerByCode(If(bIsDecrease, ERow.PartCodeDb, ERow.PartCodeCr), True)
          If PRow IsNot Nothing Then ColumnCaption = $"{If(bIsDecrease, ERow.PartCodeDb.Trim, ERow.PartCodeCr.Trim)} - {PRow.Caption.Trim}"

        Case "C1R2"
          Dim AG1Row As QuataVik.Accountant.BusinessObjects.Directories.AnalyticGroup1CacheRow = Main.BOS.Cache.AnalyticGroup1.GetAnalyticGroup1ByCode(If(bIsDecrease, ERow.Analytic1CodeDb, ERow.Analytic1CodeCr), True)
          If AG1Row IsNot Nothing Then ColumnCaption = $"{If(bIsDecrease, ERow.Analytic1CodeDb.Trim, ERow.Analytic1CodeCr.Trim)} - {AG1Row.Caption.Trim}"

        Case "C1R3"
          Dim AG2Row As QuataVik.Accountant.BusinessObjects.Directories.AnalyticGroup2CacheRow = Main.BOS.Cache.AnalyticGroup2.GetAnalyticGroup2ByCode(If(bIsDecrease, ERow.Analytic2CodeDb, ERow.Analytic2CodeCr), True)
          If AG2Row IsNot Nothing Then ColumnCaption = $"{If(bIsDecrease, ERow.Analytic2CodeDb.Trim, ERow.Analytic2CodeCr.Trim)} - {AG2Row.Caption.Trim}"

        ' An unknown key gives an empty caption, as does a null row, because the Select is
        ' skipped.
        Case Else
          ColumnCaption = ""

      End Select

    End If
    Return ColumnCaption

  End Function

  Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, _
                             ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
    Throw New NotImplementedException
  End Function
End Class


Public Class EntriesRowAnalyticVisibiltyConverter : Implements IValueConverter
  ''' <summary>
  ''' These shared fields are read once, when the class is first used, so later changes to
  ''' AnalyticsCount are not seen. A count of 0 hides both groups and 1 shows only group 1. A count
  ''' of 2 shows both, and any other nonzero count shows group 1 only.
  ''' </summary>
  Private Shared AnalyticsCount As Integer = Main.BOS.Params.AnalyticsCount
  Private Shared IsAnalytic1Enabled As Boolean = AnalyticsCount <> 0
  Private Shared IsAnalytic2Enabled As Boolean = AnalyticsCount = 2
  ''' <summary>
  ''' Every branch of the Select assigns this field before it is returned, so no result carries over
  ''' from an earlier call.
  ''' </summary>
  Private bReturnValue As Visibility = Visibility.Visible
  Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, _
                          ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
    ' Uses the same keys as EntriesRowConverter so each caption cell and its visibility line up.
    ' R0 and R1 keys, and unknown keys, are always Visible.
    Select Case parameter.ToString
      Case "C0R2"
        bReturnValue = If(IsAnalytic1Enabled = False, Visibility.Collapsed, Visibility.Visible)
      Case "C0R3"
        bReturnValue = If(IsAnalytic2Enabled = False, Visibility.Collapsed, Visibility.Visible)
      Case "C1R2"
        bReturnValue = If(IsAnalytic1Enabled = False, Visibility.Collapsed, Visibility.Visible)
      Case "C1R3"
        bReturnValue = If(IsAnalytic2Enabled = False, Visibility.Collapsed, Visibility.Visible)
      Case Else
        bReturnValue = Visibility.Visible
    End Select
    Return bReturnValue
  End Function

  Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, _
                             ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
    Throw New NotImplementedException
  End Function
End Class

#End Region
