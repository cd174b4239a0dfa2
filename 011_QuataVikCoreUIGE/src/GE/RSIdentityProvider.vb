' Supplies the RS user name and password kept on the BOS object, opening RSLoginWindow to collect
' them when either is blank; the owner window defaults to the hosting environment.
Imports System.Windows

Namespace GE
    Public Class RSIdentityProvider

        Private Owner As Window

        Public Sub New()
            Owner = Settings.HostingEnvironment
        End Sub

        Public Sub New(ByVal Owner As Window)
            Me.Owner = Owner
        End Sub

        Public Sub GetRSIdentity(ByRef User As String, ByRef Password As String)

            ' After the prompt the values are returned as they stand, so a cancelled dialog can
            ' leave them blank.
            If String.IsNullOrWhiteSpace(Settings.HostingEnvironment.BOS.RSUser) OrElse String.IsNullOrWhiteSpace(Settings.HostingEnvironment.BOS.RSPassword) Then
                ShowUI()
            End If

            User = Settings.HostingEnvironment.BOS.RSUser
            Password = Settings.HostingEnvironment.BOS.RSPassword

        End Sub

        Public Function SureRSIdentity() As Boolean
            If String.IsNullOrWhiteSpace(Settings.HostingEnvironment.BOS.RSUser) OrElse String.IsNullOrWhiteSpace(Settings.HostingEnvironment.BOS.RSPassword) Then
                ShowUI()
            End If
            ' True only when both values are non-blank after the optional prompt.
            Return Not (String.IsNullOrWhiteSpace(Settings.HostingEnvironment.BOS.RSUser) OrElse String.IsNullOrWhiteSpace(Settings.HostingEnvironment.BOS.RSPassword))
        End Function

        Private Sub ShowUI()
            ' The login field is prefilled with the name stored for the current BOS user; on OK
            ' the name is stored back for that user, while the password is only set on BOS.
            Dim RSWindow As New RSLoginWindow(QuataVik.Core.GE.Common.GECommon.BOSExtension.RSParams.get_RSUser(Settings.HostingEnvironment.BOS.UserId), Owner)
            If RSWindow.ShowDialog Then
                With Settings.HostingEnvironment.BOS
                    .RSUser = RSWindow.LoginName.Text
                    .RSPassword = RSWindow.Password.Text
                    QuataVik.Core.GE.Common.GECommon.BOSExtension.RSParams.set_RSUser(.RSUser, Settings.HostingEnvironment.BOS.UserId)
                End With
            End If
        End Sub

    End Class
End Namespace
