' Reports user activity on directory objects, filtered by period, user and operation type. The
' filters are report parameters behind typed properties, and ShowDialog edits them.
' ApplyParametersToDataProvider copies them into UserActivityDataProvider, widening the end date
' to the whole day and turning the user name into an id. A group mode taken from
' Functions.DefaultMode decides whether the OpPeriod column is shown and whether the panel loads
' as a union. OpPeriodColumnOccured tracks this state across loads.
Namespace Reports
    ''' <summary>
    ''' Класс, реализующий отчет по Журналу учета работы пользователей	
    ''' </summary>
	Public Class UserActivityDataView
        Inherits DataView(Of Core.Reports.UserActivityDataProvider.UserActivityDataRow, BusinessObjectsServerBase)
        ''' <summary>
        ''' These are the operation-type filter values. All (0) is the default and is also used when
        ''' the dialog leaves the type empty.
        ''' </summary>
        Public Enum DataStatus
            Delete = -2
            Update = -1
            All = 0
        End Enum

        Public Sub New(ByVal noGroupingColumns As Boolean)
            DataProvider = New Core.Reports.UserActivityDataProvider(Settings.HostingEnvironment.BOS)

            AddParameter("DateBegin", Resources.DatePeriodBegin, Nothing)
            AddParameter("DateEnd", Resources.DatePeriodEnd, Nothing)
            AddParameter("UserName", Resources.UserName, String.Empty, "")
            ' The type parameter gets an EnumDataView over DataStatus as its list, which is the
            ' same list the dialog offers.
            AddParameter("OpTypeParam", Resources.OpType, DataStatus.All, "", True, New Directories.EnumDataView(GetType(DataStatus), Nothing))

            With Columns
                .Add("OpTypeParam", Resources.Operation)
                .Add("DirectoryCaption", Resources.Directory)
                .Add("ObjectKey", Resources.KeyNumber)
                .Add("ObjectCaption", Resources.ItemList)
                .Add("NumberOfOperations", Resources.NumOfOperations)
                .Add("UserName", Resources.UserName)
                .Add("OpPeriod", Resources.DateWord)
            End With
            ' Sets the initial column state. With noGroupingColumns it is on unless the host is
            ' showing a form; otherwise it is on only when the Accounts view is current.
            Me.OpPeriodColumnOccured = If(noGroupingColumns,
                Not Settings.HostingEnvironment.IsForm,
                Settings.HostingEnvironment.IsCurrentView(ViewPosition.Accounts))
        End Sub

        ''' <summary>
        ''' Tracks whether OpPeriod is currently shown. BeforeLoadData compares it with the group
        ''' mode to decide whether the column needs changing.
        ''' </summary>
        Private OpPeriodColumnOccured As Boolean
        Public Overrides Function Caption() As String
            Return Resources.UserActivity
        End Function

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "UserActivity"
            End Get
        End Property

        Public Property DateBegin() As System.Nullable(Of Date)
            Get
                Return CType(Parameters("DateBegin").Value, System.Nullable(Of Date))
            End Get
            Set(ByVal Value As System.Nullable(Of Date))
                Parameters("DateBegin").Value = Value
            End Set
        End Property

        Public Property DateEnd() As System.Nullable(Of Date)
            Get
                Return CType(Parameters("DateEnd").Value, System.Nullable(Of Date))
            End Get
            Set(ByVal Value As System.Nullable(Of Date))
                Parameters("DateEnd").Value = Value
            End Set
        End Property

        Public Property UserName() As String
            Get
                Return CStr(Parameters("UserName").Value)
            End Get
            Set(ByVal Value As String)
                Parameters("UserName").Value = Value
            End Set
        End Property

        ''' <summary>
        ''' The parameter holds the enum value, and the getter converts it back with CType.
        ''' </summary>
        Public Property OpType() As DataStatus
            Get
                Return CType(Parameters("OpTypeParam").Value, DataStatus)
            End Get
            Set(ByVal Value As DataStatus)
                Parameters("OpTypeParam").Value = Value
            End Set
        End Property

        Public Overrides ReadOnly Property HelpID() As String
            Get
                Return "AdminTools_UserActivities"
            End Get
        End Property

        Public Overrides ReadOnly Property DialogSupported() As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides Function ShowDialog(ByVal UseParamValues As Boolean, ByVal IsRefreshMode As Boolean) As Boolean
            Dim dialog As New DialogWindow With {
               .Caption = Caption(),
               .Name = Name,
               .HelpId = HelpID
            }
            Dim cg As DevExpress.Xpf.LayoutControl.LayoutGroup = dialog.AddHorizontalLayoutGroup()
            If Not IsRefreshMode Then dialog.AddStoreValuesButton(cg)

            Dim dc1 = dialog.AddDateControl(cg, "DateBegin", Resources.DatePeriod, False, False)
            dc1.EditValue = If(UseParamValues, DateBegin, Nothing)
            Dim dc2 = dialog.AddDateControl(cg, "DateEnd", "", False, False)
            dc2.EditValue = (If(UseParamValues, DateEnd, Nothing))
            dialog.AddSpecialDateButton(cg, dc1, dc2)

            dialog.AddDropDownControl("UserName", Resources.User, New UserTreeDataView()).Code = If(UseParamValues, UserName, String.Empty)
            ' The drop-down code is the enum member name, for example "Update", or empty when the
            ' stored value is not used.
            dialog.AddDropDownControl("OpType", Resources.Operation, New Directories.EnumDataView(GetType(DataStatus), Nothing)).Code = If(UseParamValues, OpType.ToString(), String.Empty)

            AddHandler dialog.WindowValidation, AddressOf ParametersDialogValidation

            If dialog.ShowDialog() Then
                DateBegin = CType(dialog("DateBegin"), System.Nullable(Of Date))
                DateEnd = CType(dialog("DateEnd"), System.Nullable(Of Date))
                UserName = CType(dialog("UserName"), String)
                ' An empty choice maps to All. Otherwise the name is parsed back, so "Delete"
                ' gives DataStatus.Delete (-2).
                OpType = If(String.IsNullOrEmpty(CStr(dialog("OpType"))), DataStatus.All, CType([Enum].Parse(GetType(DataStatus), CStr(dialog("OpType"))), DataStatus))
                Return True
            Else
                Return False
            End If
        End Function

        Private Sub ParametersDialogValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
            ' Both ends must be set before the period is checked. Unlike the database log, no
            ' third argument is passed to ValidateWrongPeriod.
            If CType(dialog("DateBegin"), System.Nullable(Of Date)) IsNot Nothing Then
                If CType(dialog("DateEnd"), System.Nullable(Of Date)) IsNot Nothing Then
                    Settings.ValidateWrongPeriod(CType(dialog("DateBegin"), Date), CType(dialog("DateEnd"), Date))
                End If
            End If
        End Sub

        Protected Overrides Sub ApplyParametersToDataProvider()
            With CType(DataProvider, Core.Reports.UserActivityDataProvider)
                .DateBegin = DateBegin
                ' Example: midnight on the chosen end day becomes 23:59:59.999 of that same day.
                ' An empty end date leaves the period open.
                If DateEnd IsNot Nothing Then
                    'Дата окончания должна включать в себя выбранный день, поэтом необходимо сместить
                    'ее на день вперёд с вычетом одной мгновенной секунды.
                    .DateEnd = DateEnd.Value.AddDays(1).AddMilliseconds(-1)
                Else
                    .DateEnd = Nothing
                End If
                ' Resolves the chosen user name to the id that the provider filters by.
                .UserId = Settings.HostingEnvironment.BOS.CSBase.GetUserIdFromUserName(UserName)
                .OpType = OpType
            End With
        End Sub

        Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
            With dvp
                If Not .IsSorted Then
                    .ColumnSortOrder("UserName") = DevExpress.Data.ColumnSortOrder.Ascending
                    .ColumnSortOrder("ObjectKey") = DevExpress.Data.ColumnSortOrder.Ascending
                End If

                ' OpPeriodColumnOccured is meant to equal Not ModeTab of the default mode, and
                ' this block runs only when the two differ. Group mode hides OpPeriod and clears
                ' the flag; otherwise the column is shown and the flag is set. IsUnion is then set
                ' when OpPeriod is shown or the type filter is All. For example, with group mode
                ' on and a type of Update, IsUnion becomes False.
                If MyClass.OpPeriodColumnOccured <> Not Functions.ModeTab(Functions.DefaultMode) Then
                    If Functions.ModeTab(Functions.DefaultMode) Then
                        MyClass.OpPeriodColumnOccured = False
                        .Columns("OpPeriod").Visible = False
                    Else
                        MyClass.OpPeriodColumnOccured = True
                        .Columns("OpPeriod").Visible = True
                    End If
                    .IsUnion = MyClass.OpPeriodColumnOccured OrElse OpType = DataStatus.All
                End If
            End With
        End Sub

        ''' <summary>
        ''' The period and its caption both come from Functions for the current DefaultMode, so they
        ''' change together with the group mode.
        ''' </summary>
        Public Overrides ReadOnly Property CurrentPeriod() As Nullable(Of DateTime)
            Get
                Return Functions.DefaultPeriod(Functions.DefaultMode)
            End Get
        End Property

        Public Overrides Function ViewPeriodString() As String
            Return Functions.Caption(Functions.DefaultPeriod(Functions.DefaultMode), Functions.DefaultMode)
        End Function

        Public Overrides ReadOnly Property HasGroupMode() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Uses the same ModeTab test that BeforeLoadData uses to hide OpPeriod.
        ''' </summary>
        Public Overrides Function GetDefaultGroupMode() As Boolean
            Return Functions.ModeTab(Functions.DefaultMode)
        End Function

        ''' <summary>
        ''' Returns the key of the OpPeriod column defined in the constructor.
        ''' </summary>
        Public Overrides Function GetDefaultDateFieldName() As String
            Return "OpPeriod"
        End Function
    End Class
End Namespace
