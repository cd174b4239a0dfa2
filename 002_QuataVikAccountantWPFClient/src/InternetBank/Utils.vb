' Helpers for the internet bank screens. CheckConnection returns True when the bank connection is
' logged in and a keep-alive call succeeds, turning WCF failures into ASException with localized
' messages. If the connection is not logged in, it shows the login window and returns that
' window's result. XMLToTBCFile writes an XmlDocument to a file as indented UTF-8.
Imports System.Xml
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects.InternetBank
Imports QuataVik.Core
Imports System.IO
Imports System.Text
Imports System.ServiceModel

Namespace InternetBank
Module Utils

	Public Function CheckConnection(ByVal info As BankInfo) As Boolean
		Dim result As Integer = 0
		' result can only be 0 (logged in) or 1 (needs login).
		If info.Connection.Status <> ConnectionStatus.LoggedIn Then result += 1
		If result = 0 Then
			Try
				info.Connection.KeepConnected()
			Catch ex As System.ServiceModel.EndpointNotFoundException
				Throw New QuataVik.Core.ASException(Core.Resources.IBEndpointNotFound)
			Catch ex As System.ServiceModel.Security.MessageSecurityException
				' The inner exception's message is compared as exact text; any other text gets the
				' "repeat operation" message.
				Select Case ex.InnerException.Message

					Case "An error occurred when verifying security for the message."
						Throw New QuataVik.Core.ASException(Core.Resources.IBSecurityErrors)

					Case Else
						Throw New QuataVik.Core.ASException(Core.Resources.IBRepeatOperationErrors)

				End Select
			Catch ex As System.ServiceModel.CommunicationObjectFaultedException
				Throw New QuataVik.Core.ASException(Core.Resources.IBCommunicationErrors)
			Catch ex As System.ServiceModel.FaultException
				Throw New QuataVik.Core.ASException(Core.Resources.IBAccessDenied)
			Catch ex As System.ServiceModel.Security.SecurityAccessDeniedException
				Throw New QuataVik.Core.ASException(Core.Resources.IBServerError)
			End Try
		End If
		If result = 1 Then
			Dim w As New IBLoginWindow(info)
			' ShowDialog returns a nullable Boolean, so a False or Nothing result both return
			' False.
			If w.ShowDialog = True Then Return True Else Return False
		Else
			Return True
		End If
	End Function

	Public Sub XMLToTBCFile(ByVal xmlDoc As XmlDocument, ByVal FileName As String)
		' FileMode.Create overwrites any existing file with this name.
		Using fs As New FileStream(FileName, FileMode.Create)
			Dim xmlws As New XmlWriterSettings
			xmlws.Encoding = Encoding.UTF8
			' OmitDuplicates drops namespace declarations that repeat ones already in scope.
			xmlws.NamespaceHandling = NamespaceHandling.OmitDuplicates
			xmlws.Indent = True
			Dim xmlw As XmlWriter = XmlWriter.Create(fs, xmlws)
			xmlDoc.Save(xmlw)
		End Using
	End Sub

End Module
End Namespace
