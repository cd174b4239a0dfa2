' Lists the open database connections as report rows and lets the user end one of them. The
' constructor binds a DatabaseConnectionsDataProvider to the host's server object and defines the
' grid columns. Delete takes the focused row of the current view panel, asks the provider to kill
' that row's SPID and then updates the panel for the same SPID.
Namespace Reports
    ''' <summary>
    ''' Класс, реализующий отчет по Журналу учета подключеных пользователей к Базе Данных
    ''' </summary>
	Public Class DatabaseConnectionsDataView
        Inherits DataView(Of Core.Reports.DatabaseConnectionsRow, BusinessObjectsServerBase)

        Sub New()
            DataProvider = New Core.Reports.DatabaseConnectionsDataProvider(Settings.HostingEnvironment.BOS)

            With Columns
                .Add("HostName", Resources.Workstation)
                .Add("User", Resources.UserName)
                .Add("UserName", Resources.UserNameWord)
                .Add("Window", Resources.ConnWindow)
                .Add("Operation", Resources.Operation)
                .Add("LoginTime", Resources.Login)
                .Add("LastTime", Resources.LastCommand)
                .Add("SPID", Resources.ConnectionID)
                .Add("State", Resources.State)
            End With
        End Sub

        Public Overrides Function Caption() As String
            Return Resources.DatabaseConnections
        End Function

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "DatabaseConnections"
            End Get
        End Property

        ''' <summary>
        ''' Deleting, which here means killing a connection, is allowed exactly when AllowOperation
        ''' is.
        ''' </summary>
        Public Overrides ReadOnly Property AllowDelete() As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        Public Overrides Sub Delete()
            ' Returns quietly when there is no current panel or no focused row.
            If Settings.HostingEnvironment.CurrentViewPanel Is Nothing OrElse IsNothing(Settings.HostingEnvironment.CurrentViewPanel.FocusedRow) Then Return
            Dim dr = CType(Settings.HostingEnvironment.CurrentViewPanel.FocusedRow, Core.Reports.DatabaseConnectionsRow)
            If dr Is Nothing Then Return
            ' The connection is killed first, and the panel is updated for the same SPID
            ' afterwards.
            CType(DataProvider, Core.Reports.DatabaseConnectionsDataProvider).KillConnection(dr.SPID)
            Settings.HostingEnvironment.CurrentViewPanel.Update(dr.SPID, True)
        End Sub

        Public Overrides ReadOnly Property HelpID() As String
            Get
                Return "AdminTools_DBConnections"
            End Get
        End Property
    End Class
End Namespace
