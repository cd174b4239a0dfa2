' Administers RS service users: lists them through a provider built from an admin login and
' password, and lets the user edit one row. Edit builds a dialog from the focused row and from the
' computer's IP as seen by the service. On confirm, EditValidation checks the passwords, sends the
' update with the provider's credentials and refreshes the edited row. The IP fields are kept in
' class fields so the copy button's click handler can reach the controls of the dialog that is
' open.
Namespace GE
Public Class RSServiceUsersManagmentDataView
    Inherits DataView(Of QuataVik.Core.GE.eWayBills.ServiceUser, QuataVik.Core.BusinessObjectsServerBase)

    ''' <summary>
    ''' Declared WithEvents, so each assignment in Edit rewires BE_CopyCompIP_Click to the new
    ''' dialog's button.
    ''' </summary>
    Private WithEvents BE_CopyCompIP As System.Windows.Controls.Button
    Private TE_IP, TE_CompIP As TextEditExt

    Public Sub New(Login As String, Password As String)
        MyBase.New()
        ' The credentials stay on the provider, and EditValidation reads them back as Login and
        ' Password for the update call.
        DataProvider = QuataVik.Core.GE.Common.GECommon.BOSExtension.GetRSServiceUsersManagmentDataProvider(Login, Password)
        With Columns
            .Add("UserName", QuataVik.Core.GE.Resources.RSUser)
            .Add("Name", QuataVik.Core.Resources.Name)
            .Add("IP", QuataVik.Core.GE.Resources.IPAddress)
        End With
    End Sub

    Public Overrides Function Caption() As String
        Return QuataVik.Core.GE.Resources.RSUsersManagment
    End Function
    Public Overrides ReadOnly Property Name As String
        Get
            Return "RSServiceUsersManagment"
        End Get
    End Property
    Public Overrides ReadOnly Property HelpID As String
        Get
            Return "AdminTools_RSUsers"
        End Get
    End Property
    Public Overrides ReadOnly Property AllowEdit As Boolean
        Get
            ' Editing is allowed exactly when the base AllowOperation permits it.
            Return AllowOperation
        End Get
    End Property

    Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
        With dvp
            ' Users are sorted by name in ascending order unless the user has already chosen a
            ' sort.
            If Not .IsSorted Then
                .ColumnSortOrder("UserName") = DevExpress.Data.ColumnSortOrder.Ascending
            End If
        End With
    End Sub

    Public Overrides Sub Edit()
        ' The focused row of the current panel is taken as the user to edit, and its UserName is
        ' the read-only key.
        Dim RSLogin As QuataVik.Core.GE.eWayBills.ServiceUser = Settings.HostingEnvironment.CurrentViewPanel.FocusedRow
        Dim DlgWin As New DialogWindow
        With DlgWin
            .Caption = QuataVik.Core.GE.Resources.RSUser
            .HelpId = HelpID
            .Mode = DialogWindowMode.EditMode
            Dim User = .AddStringControl("UserName", QuataVik.Core.GE.Resources.RSUser, , True)
            User.IsReadOnly = True
            User.EditValue = RSLogin.UserName

            With .AddStringControl("Name", Core.Resources.Name, , False)
                .EditValue = RSLogin.Name
            End With
            .AddPasswordControl("Password", QuataVik.Core.Resources.Password, , True)
            .AddPasswordControl("ConfirmPassword", QuataVik.Core.Resources.ConfirmPassword, , True)

            Dim IPGroup = DlgWin.AddHorizontalLayoutGroup
            TE_IP = .AddStringControl(IPGroup, "IP", QuataVik.Core.GE.Resources.IPAddress, , False)
            TE_IP.EditValue = RSLogin.IP
            BE_CopyCompIP = .AddButton(IPGroup, "CopyIP", "fill_left_16.png", "", "", QuataVik.Core.GE.Resources.Fill)

            TE_CompIP = .AddStringControl("ComputerIPForRS", QuataVik.Core.GE.Resources.CompterIPForRS, , False)
            TE_CompIP.IsReadOnly = True
            Using WCFService As New QuataVik.Core.GE.eWayBillsClient(QuataVik.Core.GE.eWayBillsClientBufferSize.Big)
                ' The service reports the IP it sees for this computer. It is fetched before the
                ' dialog opens so the fill button can copy it into the IP field.
                .Value("ComputerIPForRS") = WCFService.WhatIsMyIP()
            End Using
            AddHandler .WindowValidation, AddressOf EditValidation
            .ShowDialog()
        End With
    End Sub
    Private Sub EditValidation(dialog As DialogWindow, args As DialogWindowValidationArgs)
        Try
            Dim Provider = DirectCast(DataProvider, QuataVik.Core.GE.RSServiceUsersManagmentDataProvider)
            With dialog
                Dim Name As String = .Value("NAME")
                Dim Password As String = .Value("Password")
                Dim UserName As String = .Value("UserName")
                Dim IP As String = .Value("IP").Trim
                Dim Result As Boolean = False
                ' The password check throws before any service call, so mismatched passwords never
                ' reach the service.
                Validation(Password, .Value("ConfirmPassword"))
                Using WCFService As New QuataVik.Core.GE.eWayBillsClient(QuataVik.Core.GE.eWayBillsClientBufferSize.Big)
                    ' Runs with the provider's admin credentials and sends the new name, trimmed
                    ' IP and password for UserName.
                    Result = WCFService.UpdateServiceUser(Provider.Login, Provider.Password, IP, Name, UserName, Password)
                End Using

                If Result Then
                    ' Only the edited row is refreshed, found by UserName.
                    Settings.HostingEnvironment.CurrentViewPanel.Update(UserName)
                Else
                    Throw New ASException("RS Serivice Update failed")
                End If
            End With
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
            ' Any failure, including a False result, is reported and marks the dialog invalid, so
            ' it stays open with the entered values.
            args.isValid = False

        End Try
    End Sub

    Private Sub Validation(Password As String, ConfirmPassword As String)
        If Password <> ConfirmPassword Then
            Throw New ASException(QuataVik.Core.Resources.PasswordNotConfirmed)
        End If
    End Sub

    Private Sub BE_CopyCompIP_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles BE_CopyCompIP.Click
        ' Copies the displayed computer IP into the editable IP field.
        TE_IP.EditValue = TE_CompIP.DisplayText
    End Sub
End Class
End Namespace
