' Gives UI entry points that open or digitally sign attachments of b2b documents and products
' through a b2b client created by the hosting environment's business objects server. Viewing
' follows three steps. One client finds the document or product and lists its attachments. A
' single attachment is taken directly, while several are offered in a modal browser. A second
' client then downloads the chosen file to the temp folder, and the shell opens it. Signing reuses
' one client for all documents. For each attachment it downloads the file, signs it into a side
' file and uploads the result under the same attachment id.
Imports System.Windows
Imports System.Windows.Input
Imports QuataVik.b2b
Imports QuataVik.Core.DirectoriesInner

Namespace b2bClient

    Public Module b2bModule

        ''' <summary>
        ''' Вивести на екран вкладення документа з заданим ID.
        ''' </summary>
        Public Sub ViewDocumentAttachmentsById(documentId As Guid)

            Try

                ' The wait cursor is cleared at the end of the lookup step, before any dialog is
                ' shown, so the attachment browser appears with the normal cursor.
                Mouse.OverrideCursor = Cursors.Wait

                Dim als As List(Of Attachment) = Nothing
                Dim attachmentId As Integer = 0
                Dim attachmentFileName As String = ""

                ' The same actor id is passed to every attachment call in this method, for the
                ' lookup and for the download.
                Dim actorId As Integer = Settings.HostingEnvironment.BOS.CoreParams.B2BActorId
                ' 1. знаходимо потрібний документ
                Using b2b As QuataVik.b2b.b2bClient = Settings.HostingEnvironment.BOS.CreateB2BClient()
                    b2b.AuthenticationProvider = Settings.HostingEnvironment.BOS

                    ' шукаємо документ, який має вкладення
                    Dim document As b2bDocument = b2b.GetDocument(documentId)

                    If document IsNot Nothing Then
                        ' Attachments are requested only when the document reports that it has
                        ' any. Otherwise als stays Nothing and step 2 raises the no-attachments
                        ' error.
                        If document.ExistAttachment Then als = b2b.GetDocumentAttachments(actorId, documentId)
                    Else
                        ' шукаємо замовлення, яке вкладення має у таблиці b2b_documents, моуть бути ПЗ і ЗВ
                        Dim po As PurchaseOrder = b2b.GetPurchaseOrder(documentId)
                        ' When no plain document is found, the id is tried as a purchase order.
                        ' The order is treated as a b2bDocument to read its attachment flag, and
                        ' its attachments are fetched with the same documentId.
                        If po IsNot Nothing AndAlso CType(po, b2bDocument).ExistAttachment Then als = b2b.GetDocumentAttachments(actorId, documentId)
                    End If

                End Using

                Mouse.OverrideCursor = Nothing

                ' 2. ставимо потрібне вкладення
                If als IsNot Nothing AndAlso als.Count >= 1 Then
                    ' With exactly one attachment no choice is needed. With two or more, the user
                    ' picks one in the browser below.
                    If als.Count = 1 Then
                        attachmentId = als(0).Id
                        attachmentFileName = als(0).FileName
                    Else
                        ' продукт має декілька вкладень - показуємо вікно і просимо обрати вкладення
                        Dim dv As IDataView
                        Dim br As ModalBrowser
                        Dim att As b2bAttachmentsRow

                        dv = New DirectoriesInner.b2bAttachmentsDataView(als)
                        br = New ModalBrowser(dv, False)
                        br.WindowStartupLocation = WindowStartupLocation.CenterScreen
                        ' Show returns False when the window is closed without a choice. The
                        ' method then exits quietly with nothing downloaded.
                        If br.Show(False) Then
                            att = dv.Data(br.SelectedRowIndex)
                            ' The Integer ID is converted to Boolean, so a zero ID leaves
                            ' attachmentId at 0 and the download step is skipped.
                            If att.ID Then
                                attachmentId = att.ID
                                attachmentFileName = att.FileName
                            End If
                        Else
                            ' користувач закрив вікно вкладень
                            Exit Sub
                        End If
                    End If
                Else
                    ' Both a missing document and a document without attachments end here. The
                    ' error goes through the Catch to Settings.ErrorHandler rather than to the
                    ' caller.
                    Throw New ASException(My.Resources.Resources.NoAttachmentsFound)
                End If

                ' 3. скачуємо вкладення на комп'ютер і виводимо його
                If attachmentId AndAlso Not String.IsNullOrWhiteSpace(attachmentFileName) Then

                    Mouse.OverrideCursor = Cursors.Wait

                    Dim filePath As String = GetTempAttachmentPath(attachmentFileName)

                    Using b2b As QuataVik.b2b.b2bClient = Settings.HostingEnvironment.BOS.CreateB2BClient()
                        b2b.AuthenticationProvider = Settings.HostingEnvironment.BOS
                        b2b.DownloadDocumentAttachment(actorId, documentId, attachmentId, filePath)
                    End Using

                    ' The file is opened with the shell's default handler for its extension, and
                    ' only if the download actually produced it.
                    If IO.File.Exists(filePath) Then Process.Start(filePath)

                    Mouse.OverrideCursor = Nothing
                End If

            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try

        End Sub

        ''' <summary>
        ''' Signs every attachment of every listed document with the certificate identified by
        ''' certSerialNumber. Unlike the view methods, errors are rethrown to the caller instead of
        ''' being passed to Settings.ErrorHandler.
        ''' </summary>
        Public Sub SignDocumentAttachmentsById(documentIds As List(Of Guid), certSerialNumber As String)
            Try

                Mouse.OverrideCursor = Cursors.Wait

                Dim als As List(Of Attachment) = Nothing
                Dim attachmentId As Integer
                Dim attachmentFileName As String

                ' One signer instance is shared by all attachments of all documents in this call.
                Dim pdf As New PDFSign.PDFSign()

                Dim actorId As Integer = Settings.HostingEnvironment.BOS.CoreParams.B2BActorId
                ' 1. знаходимо потрібний документ
                Using b2b As QuataVik.b2b.b2bClient = Settings.HostingEnvironment.BOS.CreateB2BClient()
                    b2b.AuthenticationProvider = Settings.HostingEnvironment.BOS

                    For Each documentId In documentIds
                        ' als is reset per document so a previous document's attachments are never
                        ' reused when the current one has none.
                        als = Nothing

                        ' шукаємо документ, який має вкладення
                        Dim document As b2bDocument = b2b.GetDocument(documentId)

                        ' Purchase orders are not looked up here. An id that is not a plain b2b
                        ' document leaves als Nothing and stops the whole batch with the error
                        ' below.
                        If document IsNot Nothing Then
                            If document.ExistAttachment Then als = b2b.GetDocumentAttachments(actorId, documentId)
                        End If

                        ' 2. ставимо потрібне вкладення
                        If als IsNot Nothing AndAlso als.Count >= 1 Then
                            ' Every attachment of the document is signed; no selection is offered.
                            For Each attachmentItem In als

                                attachmentId = 0
                                attachmentFileName = ""

                                attachmentId = attachmentItem.Id
                                attachmentFileName = attachmentItem.FileName

                                ' 3. скачуємо вкладення на комп'ютер
                                If attachmentId AndAlso Not String.IsNullOrWhiteSpace(attachmentFileName) Then

                                    Dim filePath As String = GetTempAttachmentPath(attachmentFileName)
                                    ' The signed copy sits beside the download with its extension
                                    ' replaced. For example, temp\invoice.pdf gives
                                    ' temp\invoice.signed.pdf.
                                    Dim signedFilePath As String = System.IO.Path.ChangeExtension(filePath, ".signed.pdf")

                                    b2b.DownloadDocumentAttachment(actorId, documentId, attachmentId, filePath)
                                    pdf.DigitallySignPDFFile(filePath, signedFilePath, certSerialNumber, False)
                                    ' заливаєм
                                    b2b.UploadDocumentAttachment(actorId, documentId, attachmentId, signedFilePath)
                                End If
                            Next
                        Else
                            ' A document without attachments aborts the loop. Documents already
                            ' processed earlier in the list keep their uploaded signed files.
                            Throw New ASException(My.Resources.Resources.NoAttachmentsFound)
                        End If
                    Next
                End Using

                Mouse.OverrideCursor = Nothing
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Вивести на екран вкладення вказанного продукту UnitedProduct.
        ''' </summary>
        ''' <param name="productId">Код продукту (CPAID).</param>
        Public Sub ViewProductAttachmentsById(productId As Integer)

            Try

                Mouse.OverrideCursor = Cursors.Wait

                Dim als As List(Of Attachment) = Nothing
                Dim attachmentId As Integer = 0
                Dim attachmentFileName As String = ""

                Dim productGuid As Guid
                Dim actorId As Integer = Settings.HostingEnvironment.BOS.CoreParams.B2BActorId
                ' 1. знаходимо потрібний продукт
                Using b2b As QuataVik.b2b.b2bClient = Settings.HostingEnvironment.BOS.CreateB2BClient()
                    b2b.AuthenticationProvider = Settings.HostingEnvironment.BOS

                    Dim foundProduct As Product = b2b.GetProduct(productId)

                    ' productGuid is set only together with als. A product that is not found or
                    ' has no attachments raises the error in step 2, so the download never runs
                    ' with an unset Guid.
                    If foundProduct IsNot Nothing AndAlso foundProduct.HasAttachment Then
                        productGuid = foundProduct.Guid
                        als = b2b.GetProductAttachments(actorId, productGuid)
                    End If

                End Using

                Mouse.OverrideCursor = Nothing

                ' 2. ставимо потрібне вкладення
                If als IsNot Nothing AndAlso als.Count >= 1 Then
                    If als.Count = 1 Then
                        attachmentId = als(0).Id
                        attachmentFileName = als(0).FileName
                    Else
                        ' продукт має декілька вкладень - показуємо вікно і просимо обрати вкладення
                        Dim dv As IDataView
                        Dim br As ModalBrowser
                        Dim att As b2bAttachmentsRow

                        dv = New DirectoriesInner.b2bAttachmentsDataView(als)
                        br = New ModalBrowser(dv, False)
                        br.WindowStartupLocation = WindowStartupLocation.CenterScreen
                        If br.Show(False) Then
                            att = dv.Data(br.SelectedRowIndex)
                            If att.ID Then
                                attachmentId = att.ID
                                attachmentFileName = att.FileName
                            End If
                        Else
                            ' користувач закрив вікно вкладень
                            Exit Sub
                        End If
                    End If
                Else
                    Throw New ASException(My.Resources.Resources.NoAttachmentsFound)
                End If

                ' 3. скачуємо вкладення на комп'ютер і виводимо його
                If attachmentId AndAlso Not String.IsNullOrWhiteSpace(attachmentFileName) Then

                    Mouse.OverrideCursor = Cursors.Wait

                    Dim filePath As String = GetTempAttachmentPath(attachmentFileName)

                    Using b2b As QuataVik.b2b.b2bClient = Settings.HostingEnvironment.BOS.CreateB2BClient()
                        b2b.AuthenticationProvider = Settings.HostingEnvironment.BOS
                        b2b.DownloadProductAttachment(actorId, productGuid, attachmentId, filePath)
                        ' After a successful download request the actor's last update date is set
                        ' on the b2b side; the document viewer does not do this.
                        b2b.SetActorLastUpdateDate(actorId)
                    End Using

                    If IO.File.Exists(filePath) Then Process.Start(filePath)

                    Mouse.OverrideCursor = Nothing
                End If

            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try

        End Sub

        Private Function GetTempAttachmentPath(fileName As String) As String
            ' GetFileName drops any directory part of the stored name. For example,
            ' "docs\scan.pdf" becomes scan.pdf directly inside the temp folder, so files with the
            ' same name overwrite each other there.
            Dim tempPath As String = SettingsHelper.GetTempPath
            Return System.IO.Path.Combine(tempPath, System.IO.Path.GetFileName(fileName))
        End Function


    End Module

End Namespace
