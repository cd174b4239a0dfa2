''' <summary>
''' Asks which of the user's certificates (ID card) confirms a document and whether its
''' attachments are signed with it as well.
''' </summary>
Public Class SigningWithIDCardDialog

    Private mCertSerialNumber As String
    Private mIsWithSign As Boolean

    ''' <summary>
    ''' Returns the chosen certificate's name, or Nothing when the user cancels. hasSignatories
    ''' is True when the document is signed already; then signing the attachments is offered
    ''' unchecked.
    ''' </summary>
    Public Function SelectCertificate(ByVal hasSignatories As Boolean) As String
        mCertSerialNumber = Nothing
        mIsWithSign = False
        Dim dialog = New DialogWindow(Nothing) With {.Caption = Resources.SelectCertificate}
        dialog.AddDropDownControl("Certificate", Resources.SelectCertificate, New Directories.CertificateDataView(), True)
        dialog.AddBooleanControl("WithSign", Resources.Sign).IsChecked = Not hasSignatories
        If Not dialog.ShowDialog() Then Return Nothing

        Dim certificateName As String = CStr(dialog("Certificate"))
        Dim certificate = New PDFSign.PDFSign().GetCertificateRows().Find(Function(c) c.Subject = certificateName)
        If certificate IsNot Nothing Then mCertSerialNumber = certificate.SerialNumber
        mIsWithSign = CType(dialog("WithSign"), Boolean?).GetValueOrDefault()
        Return certificateName
    End Function

    Public Function getCertSerialNumber() As String
        Return mCertSerialNumber
    End Function

    Public Function getIsWithSign() As Boolean
        Return mIsWithSign
    End Function
End Class
