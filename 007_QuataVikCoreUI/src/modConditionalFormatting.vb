' Converts the application's own conditional-formatting rules into DevExpress grid format
' conditions. ConvertConditions walks the input list in order and sends each rule, by its runtime
' type, to one of the Create functions. Each of those copies the field name and expression, then
' sets either a predefined format name or a custom Format built by CreateDevExFormat. Rules of any
' other type are skipped, so the result can be shorter than the input but keeps its order.
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Core.ConditionalFormatting
Imports DevExpress
Imports System.Windows.Media

Public Module modConditionalFormatting
    Public Function ConvertConditions(ByVal AsFormatConditionsList As List(Of AsFormatting)) As List(Of FormatConditionBase)
        Dim converted As New List(Of FormatConditionBase)
        ' The type tests run in this order, so a rule matching more than one type takes the first
        ' branch.
        For Each condition In AsFormatConditionsList
            If Not IsNothing(TryCast(condition, AsCondititionFormat)) Then
                Dim devCondition As FormatCondition = CreateColorCondition(condition)
                converted.Add(devCondition)
            ElseIf Not IsNothing(TryCast(condition, AsTopBottomRuleFormat)) Then
                Dim TopBottomCondition As AsTopBottomRuleFormat = CType(condition, AsTopBottomRuleFormat)
                ' Duplicate and Unique are stored as top/bottom rules but become separate
                ' unique-duplicate conditions. Every other rule goes to CreateTopBottomCondition.
                If TopBottomCondition.InnerTopBottomRule() = AsTopBottomRule.Duplicate OrElse TopBottomCondition.InnerTopBottomRule() = AsTopBottomRule.Unique Then
                    Dim devCondition As UniqueDuplicateRuleFormatCondition = CreateUniqueDuplicateCondition(TopBottomCondition)
                    converted.Add(devCondition)
                Else
                    Dim devCondition As TopBottomRuleFormatCondition = CreateTopBottomCondition(TopBottomCondition)
                    converted.Add(devCondition)
                End If
            ElseIf Not IsNothing(TryCast(condition, AsDataBarFormat)) Then
                Dim devCondition As DataBarFormatCondition = CreateDataBarCondition(condition)
                converted.Add(devCondition)
            ElseIf Not IsNothing(TryCast(condition, AsIconSetFormat)) Then
                Dim devCondition As IconSetFormatCondition = CreateIconSetCondition(condition)
                converted.Add(devCondition)
            End If
        Next
        Return converted
    End Function

    Private Function CreateDataBarCondition(ByVal Condition As AsDataBarFormat) As DataBarFormatCondition
        Dim ColorCondition As New DataBarFormatCondition
        With ColorCondition
            ' Empty strings mean unset, so the DevExpress default is left in place.
            If Condition.FieldName <> "" Then .FieldName = Condition.FieldName
            ' Enum.GetName turns the enum value into its member name, which the grid looks up as a
            ' predefined data-bar format. An undefined value gives Nothing.
            .PredefinedFormatName = [Enum].GetName(GetType(AsPredefinedDataBarFormatNames), Condition.InnerFormatName())
            If Not IsNothing(Condition.Expression) AndAlso Condition.Expression <> "" Then .Expression = Condition.Expression
            If Not IsNothing(Condition.SelectiveExpression) AndAlso Condition.SelectiveExpression <> "" Then .SelectiveExpression = Condition.SelectiveExpression
            ' Fixed is only ever switched on; a missing or false IsFixed leaves the default.
            If Not IsNothing(Condition.IsFixed) AndAlso Condition.IsFixed = True Then .Fixed = True
        End With
        Return ColorCondition
    End Function
    Private Function CreateIconSetCondition(ByVal Condition As AsIconSetFormat) As IconSetFormatCondition
        Dim ColorCondition As New IconSetFormatCondition
        With ColorCondition
            If Condition.FieldName <> "" Then .FieldName = Condition.FieldName
            ' Follows the same pattern as the data bar: the icon-set enum member name becomes the
            ' predefined format name.
            .PredefinedFormatName = [Enum].GetName(GetType(AsIconSetNames), Condition.InnerIconSetName())
            If Not IsNothing(Condition.Expression) AndAlso Condition.Expression <> "" Then .Expression = Condition.Expression
            If Not IsNothing(Condition.SelectiveExpression) AndAlso Condition.SelectiveExpression <> "" Then .SelectiveExpression = Condition.SelectiveExpression
            If Not IsNothing(Condition.IsFixed) AndAlso Condition.IsFixed = True Then .Fixed = True
        End With
        Return ColorCondition
    End Function

    ''' <summary>
    ''' Takes the base type and casts inside. ConvertConditions calls it only after confirming the
    ''' rule is an AsCondititionFormat.
    ''' </summary>
    Private Function CreateColorCondition(ByVal condition As AsFormatting) As FormatCondition
        Dim typedCond As AsCondititionFormat = CType(condition, AsCondititionFormat)
        Dim ColorCondition As New FormatCondition()
        With ColorCondition
            If typedCond.Expression <> "" Then .Expression = typedCond.Expression
            If typedCond.FieldName <> "" Then .FieldName = typedCond.FieldName
            ' ApplyToRow is copied as is, so the format can cover the whole row rather than a
            ' single cell.
            .ApplyToRow = typedCond.ApplyToRow
            ' The custom format is used only for Custom with a CustomFormat present.
            ' Otherwise the enum member name is handed to the grid as a predefined format name.
            If typedCond.InnerFormatName() = PredefinedFormatNames.Custom AndAlso Not IsNothing(typedCond.CustomFormat) Then
                Dim devFormat As DevExpress.Xpf.Core.ConditionalFormatting.Format = CreateDevExFormat(typedCond.CustomFormat)
                .Format = devFormat
            Else
                .PredefinedFormatName = [Enum].GetName(GetType(PredefinedFormatNames), typedCond.InnerFormatName())
            End If
            If Not IsNothing(typedCond.IsFixed) AndAlso typedCond.IsFixed = True Then .Fixed = True
        End With
        Return ColorCondition
    End Function

    Private Function CreateTopBottomCondition(ByVal condition As AsTopBottomRuleFormat) As TopBottomRuleFormatCondition
        Dim TopBottomCondition As New TopBottomRuleFormatCondition()
        With TopBottomCondition
            If condition.Expression <> "" Then .Expression = condition.Expression
            If condition.FieldName <> "" Then .FieldName = condition.FieldName
            ' Only the Items and Percent rules use CountOrPercent, as a count or a percentage
            ' threshold; the two average rules ignore it. A rule matching no case leaves Rule at
            ' its default.
            Select Case condition.InnerTopBottomRule()
                Case AsTopBottomRule.AboveAverage
                    .Rule = TopBottomRule.AboveAverage
                Case AsTopBottomRule.BelowAverage
                    .Rule = TopBottomRule.BelowAverage
                Case AsTopBottomRule.BottomItems
                    .Rule = TopBottomRule.BottomItems
                    .Threshold = condition.CountOrPercent
                Case AsTopBottomRule.BottomPercent
                    .Rule = TopBottomRule.BottomPercent
                    .Threshold = condition.CountOrPercent
                Case AsTopBottomRule.TopItems
                    .Rule = TopBottomRule.TopItems
                    .Threshold = condition.CountOrPercent
                Case AsTopBottomRule.TopPercent
                    .Rule = TopBottomRule.TopPercent
                    .Threshold = condition.CountOrPercent
            End Select
            ' Makes the same choice as CreateColorCondition: a custom Format only for Custom with
            ' CustomFormat set, otherwise the predefined name.
            If condition.InnerFormatName() = PredefinedFormatNames.Custom AndAlso Not IsNothing(condition.CustomFormat) Then
                Dim devFormat As DevExpress.Xpf.Core.ConditionalFormatting.Format = CreateDevExFormat(condition.CustomFormat)
                .Format = devFormat
            Else
                .PredefinedFormatName = [Enum].GetName(GetType(PredefinedFormatNames), condition.InnerFormatName())
            End If
        End With
        Return TopBottomCondition
    End Function
    Private Function CreateUniqueDuplicateCondition(ByVal Condition As AsTopBottomRuleFormat) As UniqueDuplicateRuleFormatCondition
        Dim UniqueDuplicateRuleFormatCondition As New UniqueDuplicateRuleFormatCondition
        With UniqueDuplicateRuleFormatCondition
            If Condition.FieldName <> "" Then .FieldName = Condition.FieldName
            ' This is called only for Unique or Duplicate rules, so anything other than Unique
            ' means Duplicate.
            If Condition.InnerTopBottomRule() = AsTopBottomRule.Unique Then
                .Rule = UniqueDuplicateRule.Unique
            Else
                .Rule = UniqueDuplicateRule.Duplicate
            End If
            If Condition.InnerFormatName() = PredefinedFormatNames.Custom AndAlso Not IsNothing(Condition.CustomFormat) Then
                Dim devFormat As DevExpress.Xpf.Core.ConditionalFormatting.Format = CreateDevExFormat(Condition.CustomFormat)
                .Format = devFormat
            Else
                .PredefinedFormatName = [Enum].GetName(GetType(PredefinedFormatNames), Condition.InnerFormatName())
            End If
        End With
        Return UniqueDuplicateRuleFormatCondition
    End Function

    ''' <summary>
    ''' Builds a DevExpress Format from a user-defined format, setting only the properties the user
    ''' filled in.
    ''' </summary>
    Function CreateDevExFormat(ByVal CustomFormat As UserDefinedFormat) As Format
        Dim devFormat As New Format
        With devFormat
            ' Colour strings go through the WPF ColorConverter, which accepts names such as Red or
            ' hex values such as #FF0000.
            If CustomFormat.BackgroundColor <> "" Then .Background = New SolidColorBrush(CType(System.Windows.Media.ColorConverter.ConvertFromString(CustomFormat.BackgroundColor), System.Windows.Media.Color))
            If CustomFormat.ForegroundColor <> "" Then .Foreground = New SolidColorBrush(CType(System.Windows.Media.ColorConverter.ConvertFromString(CustomFormat.ForegroundColor), System.Windows.Media.Color))
            ' A value of -1 marks an unset font size.
            If CustomFormat.FontSize <> -1 Then .FontSize = CustomFormat.FontSize
            If CustomFormat.FontFamily <> "" Then .FontFamily = CType(New System.Windows.Media.FontFamilyConverter().ConvertFromString(CustomFormat.FontFamily), System.Windows.Media.FontFamily)
            ' Bold and italic are only ever switched on; otherwise the grid's weight and style are
            ' kept.
            If CustomFormat.FontIsBold Then .FontWeight = System.Windows.FontWeights.Bold
            If CustomFormat.InnerFontStyle() = AsFontStyle.Italic Then .FontStyle = System.Windows.FontStyles.Italic
            ' A named built-in icon is resolved through the DevExpress icon-set extension.
            If Not IsNothing(CustomFormat.IconName) AndAlso CustomFormat.IconName <> "" Then
                Dim iconExt As DevExpress.Xpf.Core.ConditionalFormatting.Themes.ConditionalFormattingIconSetIconExtension = New DevExpress.Xpf.Core.ConditionalFormatting.Themes.ConditionalFormattingIconSetIconExtension()
                iconExt.IconName = CustomFormat.IconName
                .Icon = CType(iconExt.ProvideValue(Nothing), ImageSource)
            End If
            ' This runs after the IconName step, so IconUri wins when both are set. The pack
            ' prefix for this assembly's Images folder is stripped, and the rest of the path is
            ' passed to Settings.GetImage. For example, a path ending in Images/sub/Flag.png
            ' becomes sub/Flag.png.
            If Not IsNothing(CustomFormat.IconUri) AndAlso CustomFormat.IconUri <> "" Then .Icon = Settings.GetImage(CustomFormat.IconUri.ToString.Replace("pack://application:,,,/QuataVik.Core.UI;component/Images/", ""), False, "")
        End With
        Return devFormat
    End Function

End Module
