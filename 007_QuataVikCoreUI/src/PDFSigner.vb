' Uses SignLib to sign an existing PDF with a certificate from the user's personal store, chosen
' by serial number, and writes the signed file; isLTV adds a timestamp-level LTV signature.
Imports System.IO
Imports System.Windows.Input
Imports SignLib
Imports SignLib.Certificates
Imports SignLib.Pdf

Public Module PDFSigner

  Const LibSerialNumber As String = "YOUR_SIGNLIB_SERIAL_NUMBER"

  Public Sub DigitallySignPDFFile(unsignedDocument As String, signedDocument As String, serialNumber As String, isLTV As Boolean)
    Dim objPdfSignature As New PdfSignature(LibSerialNumber)
    ' The signature is invisible and appended to the document.
    objPdfSignature.VisibleSignature = False
    objPdfSignature.AppendSignature = True
    If isLTV Then
      objPdfSignature.PadesLtvLevel = PadesLtvLevel.LtvTimestamp
    Else
      objPdfSignature.PadesLtvLevel = PadesLtvLevel.None
        End If
    ' The wait cursor is cleared whether signing succeeds or fails, and any signing exception is
    ' replaced by an ASException carrying the certificate error message.
    Mouse.OverrideCursor = Cursors.Wait

        'Load pdf document
        objPdfSignature.LoadPdfDocument(unsignedDocument)

        'Load certificate by serial number from user personal store on local machine
        objPdfSignature.DigitalSignatureCertificate = DigitalCertificate.LoadCertificate(False, DigitalCertificateSearchCriteria.BySerialNumber, serialNumber, False)

        'Sign document and obtain signed pdf file
        Try
      File.WriteAllBytes(signedDocument, objPdfSignature.ApplyDigitalSignature)
      Mouse.OverrideCursor = Nothing
    Catch x As Exception
      Mouse.OverrideCursor = Nothing
      Throw New ASException(Resources.CertificateError)
    End Try

    End Sub

 
End Module
