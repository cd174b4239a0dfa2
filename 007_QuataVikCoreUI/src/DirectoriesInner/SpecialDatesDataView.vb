' Supplies pick lists of code/caption pairs, each as a view class whose constructor sets a data
' provider and its columns and whose overrides give the caption, name and drop-down details. Most
' views read their rows from a provider built on the hosting environment's business-objects
' server. SpecialDatesDataView and CodeCaptionDataView instead fill a dictionary in memory and
' pass it to a DynamicColumnsProvider. Views derived from DataViewInnerDirectories store the
' PropertyInfo of their Code and Caption column sources in piValueMember and piCommentMember.
' CodeCaptionDataView derives from DataView, stores no PropertyInfo, and overrides ValueMember to
' return the Code itself.
Imports QuataVik.Core.DirectoriesInner

Namespace DirectoriesInner
    ''' <summary>
    ''' Lists named calendar dates, or with IsPeriod True named date ranges, all worked out from the
    ''' current date when the instance is created.
    ''' </summary>
    Public Class SpecialDatesDataView
        Inherits DataViewInnerDirectories(Of CodeCaptionPairsRow, BusinessObjectsServerBase)
        Public Sub New(Optional IsPeriod As Boolean = False)
            ' Keys are the localized labels and values the formatted date text. Dictionary.Add
            ' throws ArgumentException on a repeated key, so every label resource used in one
            ' branch must be distinct.
            Dim DescriptionsDictionary As New Dictionary(Of String, String)
            If Not IsPeriod Then
                ' Each value is turned into a string once, here, so an instance made before
                ' midnight goes on showing the earlier day's dates until a new one is built.
                DescriptionsDictionary.Add(Resources.Today, System.DateTime.Today.FormatDDMMYY)
                DescriptionsDictionary.Add(Resources.CurrentWeekBegin, SpecialDates.WEEK_BEGIN.FormatDDMMYY)
                DescriptionsDictionary.Add(Resources.CurrentWeekEnd, SpecialDates.WEEK_END.FormatDDMMYY)
                DescriptionsDictionary.Add(Resources.CurrentMonthBegin, SpecialDates.MONTH_BEGIN.FormatDDMMYY)
                DescriptionsDictionary.Add(Resources.CurrentMonthEnd, SpecialDates.MONTH_END.FormatDDMMYY)
                DescriptionsDictionary.Add(Resources.CurrentQuarterBegin, SpecialDates.QUARTE_BEGIN.FormatDDMMYY)
                DescriptionsDictionary.Add(Resources.CurrentQuarterEnd, SpecialDates.QUARTE_END.FormatDDMMYY)
                DescriptionsDictionary.Add(Resources.CurrentYearBegin, SpecialDates.YEAR_BEGIN.FormatDDMMYY)
                DescriptionsDictionary.Add(Resources.CurrentYearEnd, SpecialDates.YEAR_END.FormatDDMMYY)
                ' Yesterday is Today minus one day, so on the first day of a month or year it
                ' falls in the previous month or year.
                DescriptionsDictionary.Add(Resources.Yesterday, System.DateTime.Today.AddDays(-1).FormatDDMMYY)
                DescriptionsDictionary.Add(Resources.PreviousWeekBegin, SpecialDates.PREVIOUS_WEEK_BEGIN.FormatDDMMYY)
                DescriptionsDictionary.Add(Resources.PreviousWeekEnd, SpecialDates.PREVIOUS_WEEK_END.FormatDDMMYY)
                DescriptionsDictionary.Add(Resources.PreviousMonthBegin, SpecialDates.PREVIOUS_MONTH_BEGIN.FormatDDMMYY)
                DescriptionsDictionary.Add(Resources.PreviousMonthEnd, SpecialDates.PREVIOUS_MONTH_END.FormatDDMMYY)
                DescriptionsDictionary.Add(Resources.PreviousQuarterBegin, SpecialDates.PREVIOUS_QUARTE_BEGIN.FormatDDMMYY)
                DescriptionsDictionary.Add(Resources.PreviousQuarterEnd, SpecialDates.PREVIOUS_QUARTE_END.FormatDDMMYY)
                DescriptionsDictionary.Add(Resources.PreviousYearBegin, SpecialDates.PREVIOUS_YEAR_BEGIN.FormatDDMMYY)
                DescriptionsDictionary.Add(Resources.PreviousYearEnd, SpecialDates.PREVIOUS_YEAR_END.FormatDDMMYY)
            Else
                ' Single-day entries repeat the same date at both ends ("d - d"), which keeps
                ' every value in this branch in the one "begin - end" form.
                DescriptionsDictionary.Add(Resources.Today, System.DateTime.Today.FormatDDMMYY & " - " & System.DateTime.Today.FormatDDMMYY)
                DescriptionsDictionary.Add(Resources.CurrentWeek, SpecialDates.WEEK_BEGIN.FormatDDMMYY & " - " & SpecialDates.WEEK_END.FormatDDMMYY)
                ' The to-date entries run from the period's start up to today instead of to its
                ' end. If WEEK_BEGIN falls three days before today, the range spans four days,
                ' counting both ends.
                DescriptionsDictionary.Add(Resources.CurrentWeekToDate, SpecialDates.WEEK_BEGIN.FormatDDMMYY & " - " & System.DateTime.Today.FormatDDMMYY)
                DescriptionsDictionary.Add(Resources.CurrentMonth, SpecialDates.MONTH_BEGIN.FormatDDMMYY & " - " & SpecialDates.MONTH_END.FormatDDMMYY)
                DescriptionsDictionary.Add(Resources.CurrentMonthToDate, SpecialDates.MONTH_BEGIN.FormatDDMMYY & " - " & System.DateTime.Today.FormatDDMMYY)
                DescriptionsDictionary.Add(Resources.CurrentQuarter, SpecialDates.QUARTE_BEGIN.FormatDDMMYY & " - " & SpecialDates.QUARTE_END.FormatDDMMYY)
                DescriptionsDictionary.Add(Resources.CurrentQuarterToDate, SpecialDates.QUARTE_BEGIN.FormatDDMMYY & " - " & System.DateTime.Today.FormatDDMMYY)
                DescriptionsDictionary.Add(Resources.CurrentYear, SpecialDates.YEAR_BEGIN.FormatDDMMYY & " - " & SpecialDates.YEAR_END.FormatDDMMYY)
                DescriptionsDictionary.Add(Resources.CurrentYearToDate, SpecialDates.YEAR_BEGIN.FormatDDMMYY & " - " & System.DateTime.Today.FormatDDMMYY)
                DescriptionsDictionary.Add(Resources.Yesterday, System.DateTime.Today.AddDays(-1).FormatDDMMYY & " - " & System.DateTime.Today.AddDays(-1).FormatDDMMYY)
                DescriptionsDictionary.Add(Resources.PreviousWeek, SpecialDates.PREVIOUS_WEEK_BEGIN.FormatDDMMYY & " - " & SpecialDates.PREVIOUS_WEEK_END.FormatDDMMYY)
                DescriptionsDictionary.Add(Resources.PreviousMonth, SpecialDates.PREVIOUS_MONTH_BEGIN.FormatDDMMYY & " - " & SpecialDates.PREVIOUS_MONTH_END.FormatDDMMYY)
                DescriptionsDictionary.Add(Resources.PreviousQuarter, SpecialDates.PREVIOUS_QUARTE_BEGIN.FormatDDMMYY & " - " & SpecialDates.PREVIOUS_QUARTE_END.FormatDDMMYY)
                DescriptionsDictionary.Add(Resources.PreviousYear, SpecialDates.PREVIOUS_YEAR_BEGIN.FormatDDMMYY & " - " & SpecialDates.PREVIOUS_YEAR_END.FormatDDMMYY)
                ' The count formatted into the label and the count passed to
                ' LAST_X_DAY_INTERVAL_BEGIN are separate literals and must be changed together.
                ' For the 7-day entry the label is LastXDays filled with 7, the start is
                ' LAST_X_DAY_INTERVAL_BEGIN(7), and the end, as in every entry here, is today.
                DescriptionsDictionary.Add(String.Format(Resources.LastXDays, 7S), SpecialDates.LAST_X_DAY_INTERVAL_BEGIN(7).FormatDDMMYY & " - " & System.DateTime.Today.FormatDDMMYY)
                DescriptionsDictionary.Add(String.Format(Resources.LastXDays, 30S), SpecialDates.LAST_X_DAY_INTERVAL_BEGIN(30).FormatDDMMYY & " - " & System.DateTime.Today.FormatDDMMYY)
                DescriptionsDictionary.Add(String.Format(Resources.LastXDays, 90S), SpecialDates.LAST_X_DAY_INTERVAL_BEGIN(90).FormatDDMMYY & " - " & System.DateTime.Today.FormatDDMMYY)
                DescriptionsDictionary.Add(String.Format(Resources.LastXDays, 365S), SpecialDates.LAST_X_DAY_INTERVAL_BEGIN(365).FormatDDMMYY & " - " & System.DateTime.Today.FormatDDMMYY)
            End If
            ' The provider is given the finished dictionary, so every entry must already be added
            ' at this point.
            DataProvider = New DynamicColumnsProvider(DescriptionsDictionary)
            With Columns
                ' The Code header is DateWord or Period, left-aligned to 25 characters, and the
                ' Caption header is 30 spaces, so both headers have a fixed length whatever the
                ' language. The PropertyInfo of each column's Source is kept in piValueMember and
                ' piCommentMember.
                piValueMember = GetPropertyInfo(.Add("Code", StringExtension.LeftAlign(If(Not IsPeriod, Resources.DateWord, Resources.Period), 25)).Source)
                piCommentMember = GetPropertyInfo(.Add("Caption", Space(30)).Source)
            End With
        End Sub

        Public Overrides Function Caption() As String
            Return Resources.Dates
        End Function

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "SpecialDates"
            End Get
        End Property

        Protected Overrides ReadOnly Property DropDownSupported() As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides Function ValueMemberLength() As Short
            ' The width is fixed at 150 whatever the entries hold, unlike CodeCaptionDataView,
            ' which measures its own data.
            Return 150
        End Function

        Protected Overrides Function CommentMember(Index As Integer) As String
            ' Both this override and GetValueMember read the row's Caption field.
            Return Data(Index).Caption
        End Function

        Public Function GetValueMember(rowindex As Integer) As String
            ' Gives the Caption of the row at rowindex; the index is not range-checked here.
            Return Data(rowindex).Caption
        End Function
    End Class

'Представление код-описание
    Public Class CodeCaptionDataView
        Inherits DataView(Of CodeCaptionPairsRow, BusinessObjectsServerBase)

        ''' <summary>
        ''' The caption, name and value width are set once in the constructor and returned unchanged
        ''' by the overrides below.
        ''' </summary>
        Private ReadOnly mCaption As String
        Private ReadOnly mName As String
        Private ReadOnly mCaptionLen As Short

        ''' <summary>
        ''' Builds a drop-down list from pairs supplied by the caller: each Key becomes a code and
        ''' each Value its description. A repeated Key makes Add throw ArgumentException, a Nothing
        ''' Key fails in Add, and a Nothing Value fails on its Length check.
        ''' </summary>
        Public Sub New(ByVal data As Generic.List(Of Generic.KeyValuePair(Of String, String)), Caption As String, Name As String)
            Dim DescriptionsDictionary As New Dictionary(Of String, String) 'словарь <код, описание>
            Me.mName = Name
            Me.mCaption = Caption
            ' The width floor is 10. The width grows to the longest code or description, since
            ' ValueMember returns the Code. For example, codes and descriptions of 4 and 17
            ' characters give 17, and all under 10 give 10.
            Me.mCaptionLen = 10
            For Each obj As Generic.KeyValuePair(Of String, String) In data
                DescriptionsDictionary.Add(obj.Key, obj.Value)
                If obj.Value.Length > mCaptionLen Then
                    mCaptionLen = obj.Value.Length
                End If
                If obj.Key.Length > mCaptionLen Then
                    mCaptionLen = obj.Key.Length
                End If

            Next

            ' The columns record no PropertyInfo; ValueMember and CommentMember below read Code
            ' and Caption straight from the row.
            DataProvider = New DynamicColumnsProvider(DescriptionsDictionary)
            With Me.Columns
                .Add("Code", Resources.Code)
                .Add("Caption", Resources.Name)

            End With
        End Sub

        Public Overrides Function Caption() As String
            Return mCaption
        End Function

        Public Overrides ReadOnly Property Name() As String
            Get
                Return mName
            End Get
        End Property

        Protected Overrides ReadOnly Property DropDownSupported() As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides Function ValueMember(Index As Integer) As String
            Return Data(Index).Code
        End Function
        Protected Overrides Function ValueMemberLength() As Short
            ' Returns the width measured in the constructor, which is never below 10.
            Return mCaptionLen
        End Function

        Protected Overrides Function CommentMember(Index As Integer) As String
            Return Data(Index).Caption
        End Function
    End Class

'Представление Пол
    Public Class SexDataView
        Inherits DataViewInnerDirectories(Of CodeCaptionPairsRow, BusinessObjectsServerBase)

        Public Sub New()
            ' Rows come from SexDataProvider over the business-objects server; the view only names
            ' the two columns and records their PropertyInfo.
            DataProvider = New SexDataProvider(Settings.HostingEnvironment.BOS)
            With Columns
                piValueMember = GetPropertyInfo(.Add("Code", Resources.Code).Source)
                piCommentMember = GetPropertyInfo(.Add("Caption", Resources.Name).Source)
            End With
        End Sub

        Public Overrides Function Caption() As String
            Return Resources.Sex
        End Function

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "Sex"
            End Get
        End Property
    End Class


'Представление Сфера деятельности
    Public Class SpheresDataView
        Inherits DataViewInnerDirectories(Of CodeCaptionPairsRow, BusinessObjectsServerBase)

        Public Sub New()
            ' Same column layout as SexDataView, with rows taken from SpheresDataProvider.
            DataProvider = New SpheresDataProvider(Settings.HostingEnvironment.BOS)
            With Columns
                piValueMember = GetPropertyInfo(.Add("Code", Resources.Code).Source)
                piCommentMember = GetPropertyInfo(.Add("Caption", Resources.Name).Source)
            End With
        End Sub
        Public Overrides Function Caption() As String
            Return Resources.Spheres
        End Function
        Public Overrides ReadOnly Property Name() As String
            Get
                Return "Spheres"
            End Get
        End Property

    End Class

'Представление Серверы
    Public Class ServersDataView
        Inherits DataViewInnerDirectories(Of CodeCaptionPairsRow, BusinessObjectsServerBase)

        Public Sub New(ServersList As Generic.List(Of String))
            ' The caller's server list is handed to the provider along with the business-objects
            ' server.
            DataProvider = New ServersDataProvider(Settings.HostingEnvironment.BOS, ServersList)
            With Columns
                ' Both columns take Resources.Name as their header. Only Code is shown, and
                ' piCommentMember still points at the hidden Caption column's source.
                piValueMember = GetPropertyInfo(.Add("Code", Resources.Name).Source)
                With .Add("Caption", Resources.Name)
                    .Visible = False
                    piCommentMember = GetPropertyInfo(.Source)
                End With
            End With
        End Sub

        Public Overrides Function Caption() As String
            Return Resources.Server
        End Function

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "Server"
            End Get
        End Property

        Protected Overrides Function ValueMemberLength() As Short
            ' Server names get a fixed value width of 32.
            Return 32
        End Function
    End Class

'Представление Caption-ы
    Public Class CaptionsDataView
        Inherits DataViewInnerDirectories(Of CodeCaptionPairsRow, BusinessObjectsServerBase)

        Public Sub New()
            ' Same two-column layout as the other directory views, with rows taken from
            ' CaptionsDataProvider.
            DataProvider = New CaptionsDataProvider(Settings.HostingEnvironment.BOS)
            With Columns
                piValueMember = GetPropertyInfo(.Add("Code", Resources.Code).Source)
                piCommentMember = GetPropertyInfo(.Add("Caption", Resources.Name).Source)
            End With
        End Sub
        Public Overrides ReadOnly Property Name() As String
            Get
                Return "Captions"
            End Get
        End Property
        Public Overrides Function Caption() As String
            Return Resources.ASECRCheckNamesHeader
        End Function

    End Class

'Представление Классификаторы
    Public Class ClassifiersDataView
        Inherits DataViewInnerDirectories(Of CodeCaptionPairsRow, BusinessObjectsServerBase)

        Public Sub New()
            ' Same two-column layout, with rows taken from ClassifiersDataProvider.
            DataProvider = New ClassifiersDataProvider(Settings.HostingEnvironment.BOS)
            With Columns
                piValueMember = GetPropertyInfo(.Add("Code", Resources.Code).Source)
                piCommentMember = GetPropertyInfo(.Add("Caption", Resources.Name).Source)
            End With
        End Sub


        Public Overrides ReadOnly Property Name() As String
            Get
                Return "Classifiers"
            End Get
        End Property
        Public Overrides Function Caption() As String
            Return Resources.Classifiers
        End Function

    End Class

End Namespace
