' Reports the database usage log, filtered by period, database and user name. The four filters are
' stored as report parameters and exposed through typed properties. ShowDialog edits them in a
' window whose database and user drop-downs come from the two IDataView lists passed to the
' constructor. Before loading, ApplyParametersToDataProvider copies the filters into
' DatabaseLogDataProvider, turning the user name into a user id and widening the end date to cover
' the whole day. BeforeLoadData supplies a default sort when the panel has none.
Namespace Reports
	''' <summary>
	''' Класс, реализующий отчет по Журналу учета работы пользователей с Базой Данных	
	''' </summary>
	Public Class DatabaseLogDataView
        Inherits DataView(Of Core.Reports.DatabaseLogDataProvider.DataRow, BusinessObjectsServerBase)
        ''' <summary>
        ''' Supplies the choices for the database drop-down in the parameters dialog.
        ''' </summary>
        Private ReadOnly mDatabasesDataView As IDataView
        ''' <summary>
        ''' Supplies the choices for the user drop-down in the parameters dialog.
        ''' </summary>
        Private ReadOnly mUsersDataView As IDataView

        Sub New(ByVal databasesDataView As IDataView, ByVal usersDataView As IDataView)
            DataProvider = New Core.Reports.DatabaseLogDataProvider(Settings.HostingEnvironment.BOS)
            Me.mDatabasesDataView = databasesDataView
            Me.mUsersDataView = usersDataView

            AddParameter("DateBegin", Resources.DatePeriodBegin, Nothing, "dd/MM/yy", True, Nothing)
            AddParameter("DateEnd", Resources.DatePeriodEnd, Nothing, "dd/MM/yy", True, Nothing)
            ' The database filter starts as the database the host is connected to, and the user
            ' filter starts empty.
            AddParameter("DbName", Resources.Database, Settings.HostingEnvironment.BOS().DatabaseName, "", True, Nothing)
            AddParameter("UserName", Resources.UserName, String.Empty, "", True, Nothing)

            With Columns
                .Add("DbName", Resources.Database)
                .Add("UserName", Resources.UserName)
                .Add("MachineName", Resources.CompName)
                ' Format is set on the column returned by Add, so it applies only to the DateTime
                ' column.
                .Add("DateTime", Resources.DateWord).Format = "dd/MM/yy H:mm:ss"
                .Add("Key", Resources.KeyNumber)
                .Add("Description", Resources.Description)
                .Add("ProcessId", Resources.ConnectionID)
            End With
        End Sub

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "DatabaseLog"
            End Get
        End Property

        Public Overrides Function Caption() As String
            Return Resources.DatabaseLog
        End Function

        Public Overrides ReadOnly Property HelpID() As String
            Get
                Return "AdminTools_Users_LoginlogoutHistory"
            End Get
        End Property

        ''' <summary>
        ''' Each typed property reads and writes the parameter with the same key, so values set by
        ''' the dialog persist in Parameters between loads.
        ''' </summary>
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

        Public Property DbName() As String
            Get
                Return CStr(Parameters("DbName").Value)
            End Get
            Set(ByVal Value As String)
                Parameters("DbName").Value = Value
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

        Public Overrides ReadOnly Property DialogSupported() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' With UseParamValues the controls are seeded from the stored parameters. Otherwise the
        ''' dates start empty, the database is the current one and the user is blank. The
        ''' store-values button is added only outside refresh mode. Results are copied back to the
        ''' properties only when the dialog is confirmed.
        ''' </summary>
        Protected Overrides Function ShowDialog(ByVal UseParamValues As Boolean, ByVal IsRefreshMode As Boolean) As Boolean

            Dim dialog As New DialogWindow(Nothing) With {
                .Caption = Caption(),
                .Name = Name,
                .HelpId = HelpID
            }
            Dim cg = dialog.AddHorizontalLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, "")
            If Not IsRefreshMode Then dialog.AddStoreValuesButton(cg)

            Dim dc1 = dialog.AddDateControl(cg, "DateBegin", Resources.DatePeriod, False, False, True)
            dc1.EditValue = If(UseParamValues, DateBegin, Nothing)
            Dim dc2 = dialog.AddDateControl(cg, "DateEnd", "", False, False, True)
            dc2.EditValue = (If(UseParamValues, DateEnd, Nothing))
            dialog.AddSpecialDateButton(cg, dc1, dc2)

            dialog.AddDropDownControl("DbName", Resources.Database, Me.mDatabasesDataView, False, False, True, True, -1).Code = If(UseParamValues, DbName, Settings.HostingEnvironment.BOS.DatabaseName)
            dialog.AddDropDownControl("UserName", Resources.User, Me.mUsersDataView, False, False, True, True, -1).Code = If(UseParamValues, UserName, String.Empty)

            ' Validation runs through ParametersDialogValidation, which reads the live control
            ' values by key.
            AddHandler dialog.WindowValidation, AddressOf ParametersDialogValidation

            If dialog.ShowDialog() Then
                DateBegin = CType(dialog("DateBegin"), System.Nullable(Of Date))
                DateEnd = CType(dialog("DateEnd"), System.Nullable(Of Date))
                DbName = CType(dialog("DbName"), String)
                UserName = CType(dialog("UserName"), String)
                Return True
            Else
                Return False
            End If
        End Function

        Private Sub ParametersDialogValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
            ' The period is checked only when both ends are filled; an open-ended period passes
            ' without a check.
            If CType(dialog("DateBegin"), System.Nullable(Of Date)) IsNot Nothing Then
                If CType(dialog("DateEnd"), System.Nullable(Of Date)) IsNot Nothing Then
                    Settings.ValidateWrongPeriod(CType(dialog("DateBegin"), Date), CType(dialog("DateEnd"), Date), True)
                End If
            End If
        End Sub

        Protected Overrides Sub ApplyParametersToDataProvider()
            With CType(DataProvider, Core.Reports.DatabaseLogDataProvider)
                .DBName = DbName
                ' The provider filters by user id, so the chosen name is resolved to an id through
                ' the host's CSBase.
                .UserId = Settings.HostingEnvironment.BOS.CSBase.GetUserIdFromUserName(UserName)
                .DateBegin = DateBegin
                ' Example: an end date of midnight on the chosen day becomes 23:59:59.999 of that
                ' same day, so records from the whole day are included. An empty end date leaves
                ' the period open.
                If DateEnd IsNot Nothing Then
                    'Дата окончания должна включать в себя выбранный день, поэтом необходимо сместить
                    'ее на день вперёд с вычетом одной мгновенной секунды.
                    .DateEnd = DateEnd.Value.AddDays(1).AddMilliseconds(-1)
                Else
                    .DateEnd = Nothing
                End If
            End With
        End Sub

        Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
            With dvp
                ' A sort the user has already applied is kept. Otherwise rows are ordered by time,
                ' then database, then user.
                If Not .IsSorted Then
                    .ColumnSortOrder("DateTime") = DevExpress.Data.ColumnSortOrder.Ascending
                    .ColumnSortOrder("DbName") = DevExpress.Data.ColumnSortOrder.Ascending
                    .ColumnSortOrder("UserName") = DevExpress.Data.ColumnSortOrder.Ascending
                End If
            End With
        End Sub
    End Class
End Namespace
