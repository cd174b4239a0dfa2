' Prints a fiscal receipt on the cash register (ECR) for a saved retail invoice, then records the
' receipt number back on the document. PrintECRCheck validates the cash desk, saves the document
' and checks the operator settings. It compares the register's date with the document date and
' builds receipt items, either one per specification row or one aggregated line. Only after that
' does it open a transaction, store, print and commit. GetItemNameAndAlsoCode picks each line's
' name and code according to user parameters, and it reads the group dictionary that PrintECRCheck
' loads first. The remaining handlers fill driver fields from a partner lookup and copy the total
' into the card-payment field.
Imports System.ComponentModel
Imports System.Windows
Imports DaisyConnector.Utilities
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.MTInvoiceRetail
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Core.UI.GE.modECRConnector
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports DevExpress.Xpf.Grid

Partial Public Class MTInvoiceRetailGEWindow
    Inherits POEntriesDocumentWindow(Of MTInvoiceRetailGE)

    ''' <summary>
    ''' Steps run in this order so that every validation and item-building exception is raised
    ''' before BeginTrans and before the register is connected for printing. The register flags
    ''' ECRConnected and ECROperatorLogined drive both the reload in the catch blocks and the
    ''' cleanup in Finally.
    ''' </summary>
    Private Sub PrintECRCheck()

        If String.IsNullOrWhiteSpace(DD_CashDesk.Code) OrElse Not DD_CashDesk.DoValidate Then
            Throw New ASException(QuataVik.Core.Resources.ValidEmptyCash)
        End If

        ' An empty invoice list ends the method quietly, without any message.
        If MTInvoicesRetailList.Count <= 0 Then
            Exit Sub
        End If

        Dim ECRConnected As Boolean = False
        Dim ECROperatorLogined As Boolean = False
        Dim anyVAT As Boolean = False
        Dim anyNotVAT As Boolean = False
        Dim mECROperator As String = ""
        Dim mECROperatorPassword As String = ""
        Dim mASECRCheckItemNameMode As String = BOS.Params.ASECRCheckItemName(BOS.UserId)
        Dim mASECRCheckItemCodeMode As String = BOS.Params.ASECRCheckItemCode(BOS.UserId)
        Dim BaseCode As String = ""
        Dim BaseName As String = ""

        Dim mTCash As CashesRow
        Dim mSumma As Decimal
        Dim mDocNum As String
        Dim ECRID As String

        ' GetItemNameAndAlsoCode reads this dictionary in name mode "4", so it must be loaded
        ' before items are built.
        mMTGroupsDict = BOS.Cache.MTGroup.GetDictionary
        Try

            If Doc.IsDraftOrDeleted Then
                QuataVik.Core.UI.MessageBox.Show(QuataVik.Core.Resources.MustBeSaveDocBeforePrintECRCheck, QuataVik.Core.Resources.PrintECRCheck, MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
            End If

            ' With the save-before-print parameter on, the document is saved without asking.
            ' Otherwise the user is asked only when the document is new or has edits, and
            ' answering No cancels printing.
            If BOS.Params.SaveDocBeforePrintECRCheck(BOS.UserId) Then
                If Not SaveDocument(False) Then
                    Exit Sub
                End If
            ElseIf Not Doc.StoredInDb OrElse IsChanged Then
                If QuataVik.Core.UI.MessageBox.Show(QuataVik.Core.Resources.SaveAndContinue, QuataVik.Core.Resources.PrintECRCheck, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then
                    Exit Sub
                End If
                If Not SaveDocument(False) Then
                    Exit Sub
                End If
            End If

            mECROperator = BOS.Params.ECROperator(BOS.UserId)
            mECROperatorPassword = BOS.Params.ECROperatorPassword(BOS.UserId)

            If String.IsNullOrWhiteSpace(mECROperator) OrElse String.IsNullOrWhiteSpace(mECROperatorPassword) Then
                QuataVik.Core.UI.MessageBox.Show(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.ValidateECROperatorOrECROperatorPin, BOS.UserName), QuataVik.Core.Resources.PrintECRCheck, MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
            End If

            ' The operator is passed to the register through CInt, so a non-numeric value is
            ' rejected here instead of failing at login.
            If Not IsNumeric(mECROperator) Then
                QuataVik.Core.UI.MessageBox.Show(QuataVik.Core.Resources.ECRInitFailed, QuataVik.Core.Resources.PrintECRCheck, MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
            End If

            mTCash = BOS.Cache.Cashes.GetCashByCode(Doc.Cash)
            If mTCash Is Nothing Then
                Throw New QuataVik.Core.ASException(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.InvalidCashCode, Doc.Cash))
            End If

            ' Only the part not paid by card counts as cash. For example, a total of 100 with 30
            ' on card gives 70.
            mSumma = CE_TotalSumma.Value - CE_SummaPlCard.Value

            ' In print mode "1", a sale paid entirely by card leaves zero cash, so no receipt is
            ' printed. For example, total 100 and card 100 gives 0.
            If mTCash.ECRPrintMode = "1" AndAlso mSumma <= 0 Then
                Exit Sub
            End If

            InitECR(ECR)
            If ECR Is Nothing Then
                QuataVik.Core.UI.MessageBox.Show(QuataVik.Core.Resources.ECRInitFailed, QuataVik.Core.Resources.PrintECRCheck, MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
            End If

            mDocNum = ""
            ECRID = ""

            ' This first connection only reads the register's date and time. The register is
            ' disconnected again before items are built, so it is not held while validation runs.
            ECR.Connect()
            ECRConnected = True
            ECR.GetDateAndTime(mDocNum, ECRID)

            ' Register type "2" uses tax group "B" for non-VAT lines and enforces the name-length
            ' and precision limits below. Other types use a blank group code.
            Dim defaultCode As Boolean = ECR.ECRType = "2"
            Dim VatCodeA As String = "A"
            Dim VatCodeB As String = If(defaultCode, "B", " ")
            Dim Ddate As Date
            Dim DateTimeOffs As DateTimeOffset
            ' If the register's date string cannot be parsed, the date comparison is skipped
            ' rather than treated as an error.
            If DateTimeOffset.TryParse(mDocNum, DateTimeOffs) Then
                Ddate = DateSerial(DateTimeOffs.Year, DateTimeOffs.Month, DateTimeOffs.Day)
                If Ddate <> CDate(DC_Date.EditValue) Then
                    QuataVik.Core.UI.MessageBox.Show(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.DocDateDifferECRDate, Ddate.FormatDDMMYY), QuataVik.Core.Resources.PrintECRCheck, MessageBoxButton.OK, MessageBoxImage.Error)
                    ECR.DisConnect()
                    ECRConnected = False
                    Exit Sub
                End If
            End If

            ECR.DisConnect()
            ECRConnected = False
            ' Any numeric print mode other than "2" takes the single aggregated-line branch below.
            If Not IsNumeric(mTCash.ECRPrintMode) Then
                QuataVik.Core.UI.MessageBox.Show(QuataVik.Core.Resources.ECRInitFailed, QuataVik.Core.Resources.PrintECRCheck, MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
            End If

            ' The loop stops as soon as both kinds of row have been seen, because it only needs to
            ' know whether each kind exists.
            For Each Row As MTInvoiceSpecificationRow In Doc.MTList
                If Not anyVAT AndAlso Row.VAT Then anyVAT = True
                If Not anyNotVAT AndAlso Not Row.VAT Then anyNotVAT = True
                If anyVAT AndAlso anyNotVAT Then Exit For
            Next

            Dim docItems As New List(Of Item)
            If mTCash.ECRPrintMode = "2" Then

                ' Itemized mode creates one receipt line per specification row, keeping that row's
                ' quantity, price, discount and VAT group.
                For Each row As MTInvoiceSpecificationRow In Doc.MTList
                    Dim receiptItem As New Item
                    receiptItem.TaxGrp = If(row.VAT, VatCodeA, VatCodeB)
                    receiptItem.Qty = row.Quantity
                    receiptItem.Price = row.Price
                    receiptItem.Percent = row.Discount
                    BaseName = GetItemNameAndAlsoCode(mASECRCheckItemNameMode, mASECRCheckItemCodeMode, row, BaseCode)
                    receiptItem.productCode = BaseCode.Trim()
                    receiptItem.productName = BaseName.Trim()

                    ' A name over 32 characters or a price with more than four decimals throws.
                    ' The price and discount are then rounded to two decimals and the quantity to
                    ' three.
                    If defaultCode Then
                        If receiptItem.productName.Length > 32 Then
                            Throw New ASException(String.Format(QuataVik.Core.Resources.FieldLengthExceeded, QuataVik.Core.Resources.Name, receiptItem.productName, 32S))
                        End If
                        If receiptItem.Price.RoundAs(4) <> receiptItem.Price Then
                            Throw New ASException(String.Format(QuataVik.Core.Resources.FieldPrecisionExceeded, QuataVik.Core.Resources.Price, receiptItem.Price, 2S))
                        End If
                        If receiptItem.Qty.RoundAs(3) <> receiptItem.Qty Then
                            Throw New ASException(String.Format(QuataVik.Core.Resources.FieldPrecisionExceeded, QuataVik.Core.Resources.Quantity, receiptItem.Qty, 3S))
                        End If
                        receiptItem.Price = receiptItem.Price.RoundAs(2)
                        receiptItem.Qty = receiptItem.Qty.RoundAs(3)
                        receiptItem.Percent = receiptItem.Percent.RoundAs(2)
                    End If

                    docItems.Add(receiptItem)
                Next
            Else

                'Переносим данные в Item
                Dim receiptItem As New Item
                ' The aggregated line is taxed with group A if at least one row carries VAT. Its
                ' quantity is 1 and its price is the cash amount.
                receiptItem.TaxGrp = If(anyVAT, VatCodeA, VatCodeB)
                If defaultCode Then
                    receiptItem.productName = "სექცია 1"
                End If
                receiptItem.Qty = 1
                receiptItem.Price = mSumma
                If defaultCode Then
                    If receiptItem.Price.RoundAs(4) <> receiptItem.Price Then
                        Throw New ASException(String.Format(QuataVik.Core.Resources.FieldPrecisionExceeded, QuataVik.Core.Resources.Price, receiptItem.Price, 2S))
                    End If
                    receiptItem.Price = receiptItem.Price.RoundAs(2)
                End If
                docItems.Add(receiptItem)
            End If

            ' The document is stored and the register printed inside one transaction. A failure at
            ' any later step reaches the catch blocks before CommitTrans runs.
            BOS.BeginTrans()

            Doc.Store(New StoreRequest() With {.MakeDraft = Doc.IsDraftOrDeleted, .StoreMode = StoreMode.All})

            ECR.Connect()
            ECRConnected = True

            ECR.OperatorLogin(CInt(mECROperator), mECROperatorPassword, 0, 0)
            ECROperatorLogined = True

            If mTCash.ECRPrintMode = "2" Then
                ' Register type "2" rejects a receipt split between cash and card. For example,
                ' total 100 with card 30 throws, while card 100 (cash 0) prints.
                If defaultCode AndAlso mSumma <> 0 AndAlso CE_SummaPlCard.Value <> 0 Then
                    Throw New ASException(QuataVik.Core.Resources.MixedPayForbidden)
                End If
                ECR.PrintReceipt(docItems, "", "", mSumma, CE_SummaPlCard.Value, 0, "", "", 0, True)
            Else
                ' In aggregated mode only the cash amount is passed, so the card part never
                ' appears on the receipt.
                ECR.PrintReceipt(docItems, "", "", mSumma, 0, 0, "", "", 0, True)
            End If
            ECR.OperatorLogout(0, 0)

            ' Clearing the flag right after logout keeps Finally from logging out a second time.
            ECROperatorLogined = False

            ' The number of the receipt just printed is written to the document and stored again
            ' in the same transaction, with a log comment carrying that number.
            TE_ECRCheckNum.Text = ECR.LastDocNumber
            Doc.ECRCheckNum = TE_ECRCheckNum.Text
            Doc.Store(New StoreRequest() With {.DocLogComment = QuataVik.Core.Resources.ECRCheckNum & " - " & TE_ECRCheckNum.Text})
            ' This only writes a warning and still calls CommitTrans.
            If Not BOS.ActiveTrans Then
                QuataVik.Core.UI.Settings.GibraltarLogWarning("Not ActiveTrans before CommitTrans", "MTBillWindow.PrintECRCheck", "System.Info")
            End If
            BOS.CommitTrans()
            ' After the commit, the controls are reloaded and the window switches to its saved,
            ' read-only state.
            LoadDataToControls()
            IsChanged = False
            SetReadOnlyOnEditOnNewAfterSave(True)
            UpdateDataViewPanel()
        Catch ex As DaisyConnector.DaisyException
            QuataVik.Core.UI.Settings.ErrorHandler(New QuataVik.Core.ASException(ex.Message, ex))
            ' If the register was ever connected, the document is reloaded from storage, which
            ' discards the in-memory state that the failed attempt may have changed.
            If ECRConnected Then
                ReLoadDocument(BOS.CS.LoadDocument(Doc.DocISN, False))
            End If
        Catch ex As Exception
            QuataVik.Core.UI.Settings.ErrorHandler(ex)
            If ECRConnected Then
                ReLoadDocument(BOS.CS.LoadDocument(Doc.DocISN, False))
            End If
        Finally
            ' Cleanup logs out and disconnects only when the flags show it is still needed. Its
            ' own exceptions are swallowed so they cannot replace the error already handled.
            Try
                If ECRConnected Then
                    If ECROperatorLogined Then
                        ECR.OperatorLogout(0, 0)
                    End If
                    ECR.DisConnect()
                End If
            Catch ex As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Returns the receipt line name and passes the line code out through ReturnedCode, each chosen
    ''' by its mode parameter. A missing material or service throws before either value is set. An
    ''' unknown mode leaves the matching result as an empty string.
    ''' </summary>
    Private Function GetItemNameAndAlsoCode(ByVal mASECRCheckItemNameMode As String, ByVal mASECRCheckItemCodeMode As String, ByVal Row As MTInvoiceSpecificationRow, ByRef ReturnedCode As String) As String
        Dim MTRow As MaterialsCacheRow = Nothing
        Dim ServRow As ServicesCacheRow = Nothing
        Dim MTGroupCaption As CodeCaptionPairsRow = Nothing

        ' Any row whose type is not the materials constant is treated as a service and looked up
        ' by ServID.
        If Row.ItemType = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Materials) Then
            MTRow = BOS.Cache.Materials.GetMaterialByID(Row.MTID, True)
            If MTRow Is Nothing Then
                Throw New QuataVik.Core.ASException(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.MaterialNotExist, Row.ItemCode))
            End If
        Else
            ServRow = BOS.Cache.Services.GetServiceByID(Row.ServID, True)
            If ServRow Is Nothing Then
                Throw New QuataVik.Core.ASException(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.ServiceNotExist, Row.ItemCode))
            End If
        End If

        GetItemNameAndAlsoCode = ""
        Select Case mASECRCheckItemNameMode
            Case "1"
                If Row.ItemType = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Materials) Then
                    GetItemNameAndAlsoCode = MTRow.Caption
                Else
                    GetItemNameAndAlsoCode = ServRow.Caption
                End If
            Case "2"
                If Row.ItemType = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Materials) Then
                    GetItemNameAndAlsoCode = MTRow.FullCaption
                Else
                    GetItemNameAndAlsoCode = ServRow.FullCaption
                End If
            ' Mode "3" uses the description for materials, but services fall back to their
            ' caption.
            Case "3"
                If Row.ItemType = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Materials) Then
                    GetItemNameAndAlsoCode = MTRow.Description
                Else
                    GetItemNameAndAlsoCode = ServRow.Caption
                End If
            ' Mode "4" uses the material's group caption when the group key is in the dictionary
            ' and falls back to the material's own caption otherwise. A key that is present but
            ' holds no row throws. Services always use their caption.
            Case "4"
                If Row.ItemType = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Materials) Then
                    If mMTGroupsDict.ContainsKey(MTRow.Group) Then
                        MTGroupCaption = CType(mMTGroupsDict(MTRow.Group), CodeCaptionPairsRow)
                        If MTGroupCaption Is Nothing Then
                            Throw New QuataVik.Core.ASException(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.MaterialGroupNotExist, MTRow.MTCode, MTRow.Group))
                        Else
                            GetItemNameAndAlsoCode = MTGroupCaption.Caption
                        End If
                    Else
                        GetItemNameAndAlsoCode = MTRow.Caption
                    End If
                Else
                    GetItemNameAndAlsoCode = ServRow.Caption
                End If
        End Select

        ReturnedCode = ""
        Select Case mASECRCheckItemCodeMode
            Case "1"
                If Row.ItemType = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Materials) Then
                    ReturnedCode = MTRow.MTCode
                Else
                    ReturnedCode = ServRow.ServCode
                End If
            ' Code mode "2" gives a material its group code, while a service keeps its own service
            ' code.
            Case "2"
                If Row.ItemType = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Materials) Then
                    ReturnedCode = MTRow.Group
                Else
                    ReturnedCode = ServRow.ServCode
                End If
        End Select
    End Function

    ''' <summary>
    ''' The typed driver ID is looked up as a partner tax code. On a match, the foreign flag and the
    ''' name are filled in. No match leaves both fields as they were.
    ''' </summary>
    Private Sub DDC_DriverID_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DDC_DriverID.EditValueChanged
        Dim paterRow As PartnersCacheRow
        paterRow = BOS.CS.GetPartnerByTaxCode(DDC_DriverID.Text)
        If Not paterRow Is Nothing Then
            Me.CEC_DriverForeign.IsChecked = paterRow.Foreign
            Me.TE_DriverPerson.Text = paterRow.Caption
        End If
    End Sub

    ''' <summary>
    ''' Always allows the grid mode to be changed for this window.
    ''' </summary>
    Protected Overrides Function AllowChangeGridMode() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Puts the whole total on card, so the cash amount in PrintECRCheck becomes zero. In print
    ''' mode "1" that means no receipt is printed.
    ''' </summary>
    Private Sub BE_LoadSumm_Click(sender As Object, e As RoutedEventArgs) Handles BE_LoadSumm.Click
        CE_SummaPlCard.Value = CE_TotalSumma.Value
    End Sub
End Class
