' Imports one expense-distribution document from an XML element and stores it as an imported
' draft, adding a line to the import report. Top-level elements are matched by local name and fill
' the header fields. Each Specification child becomes a numbered row, and rows whose material unit
' allows no fractions reject fractional quantities. Account codes then come from the parameters,
' with a code cleared when its account does not list the document currency. Only the store runs in
' a transaction, and any exception rolls back and records the failure with its message.
Imports System.Xml.Linq
Imports QuataVik.Core
Imports QuataVik.Core.DateExtension
Imports QuataVik.Core.StringExtension
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core.DecimalExtension

''' <summary>
''' Класс, наследующий от <see cref="QuataVik.Core.CommonServicesBase"/>
''' </summary>
Partial Public Class CommonServices

    Inherits CommonServicesBase

#Region "Common fiedls"

#Region "BOS"

#End Region

#End Region

#Region "Import Operations"
    ''' <summary>
    ''' Загрузка накладной на расходы для услуг по импорту из TradeNET 8
    ''' </summary>
    ''' <param name="Doc">Документ в формате XElement. Файла xml с добавленной пространством имён: DOCUMENT xmlns="TradeDevExXML6.x.xsd"></param>
    ''' <param name="RepRows">Лист для сбора информации о ходе импорта документов</param>
    ''' <param name="SuccImpCount">Количество успешно импортированных документов</param>
    ''' <param name="MatchedCount">Количество документов подходящих для импорта</param>
    Public Sub XMLImportTradeMTOverheadExpenseDoc6(ByVal Doc As XElement, ByVal RepRows As List(Of ImportFromOldTradeRepRow), ByRef SuccImpCount As Int64, ByRef MatchedCount As Int64)
        ' Created before the Try so the Catch can still read its date and number for the failure
        ' row.
        Dim myImpDoc As New MTOverheadExp(myBOS)
        Try
            With myImpDoc
                ' Matching on LocalName ignores the namespace, so elements with and without one
                ' are handled alike. Unrecognised elements are skipped, and a repeated scalar
                ' element overwrites the earlier value.
                For Each element As XElement In Doc.Elements 'Обходим элементы первого уровня
                    Select Case element.Name.LocalName
                        Case "DocumentDate"
                            ' Both dates are set from the same text through implicit conversion,
                            ' so a value that is not a date throws and goes to the failure path.
                            .DocDate = element.Value 'Дата приходования
                            .InvoiceDate = element.Value
                        Case "DocumentNumber"
                            .DocNum = element.Value.Trim 'Номер приходного ордера
                        Case "BaseISN"
                            ' A malformed GUID string throws here and fails the whole document.
                            .BaseISN = New Guid(element.Value.Trim) 'Наш ISN
                        Case "PartnerCode"
                            .SupplierCode = element.Value.Trim ' Код поставщика
                        Case "CurrencyCode"
                            .CurrCode = element.Value.Trim ' Код валюты
                        Case "CurrencyExchangeRate"
                            .CurrExChngRate = element.Value  'Курс валюты
                        Case "CurrencyExchangeBase"
                            .CurrExChngBase = element.Value
                        Case "VATType"
                            .VATType = element.Value.Trim
                        Case "AllowListEdition"
                            .AllowMTListEdit = element.Value.Trim
                        Case "DistributedAmount"
                            .Summ = element.Value 'Сумма
                        Case "AmountVAT"
                            .SummVAT = element.Value
                        Case "InvoiceNumber"
                            .InvoiceNumber = element.Value.Trim
                        Case "Comment"
                            .Comment = element.Value.Trim
                        Case "Specification"
                            ' X is the zero-based position of each row within this Specification
                            ' element. The first row gets RowNum and RowID 0, and the third gets
                            ' 2.
                            Dim X As Int32 = 0
                            For Each rowline As XElement In element.Elements 'SpecificationRow
                                Dim myRow As New MTOverheadExp.MTOverheadExpSpecificationRow(myImpDoc)
                                Dim vMat As MaterialsCacheRow = Nothing
                                With myRow
                                    For Each RowItemInRowLine As XElement In rowline.Elements
                                        Select Case RowItemInRowLine.Name.LocalName
                                            Case "MTCode"
                                                .MTCode = RowItemInRowLine.Value.Trim
                                                ' The material is looked up when MTCode is read. The
                                                ' fractional-quantity check below uses it only if
                                                ' MTCode comes before Quantity in the row; otherwise
                                                ' vMat is still Nothing and the check is skipped.
                                                vMat = myBOS.Cache.Materials.GetMaterialByCode(.MTCode, True)
                                            Case "Quantity"
                                                .Quantity = CDec(RowItemInRowLine.Value).RoundAs(4)
                                                If vMat IsNot Nothing Then
                                                    Dim vCurQUnit As QntUnitsRow = myBOS.Cache.QntUnits.GetQntUnitByCode(vMat.Unit, True)
                                                    ' Fix drops the fractional part. For a unit without
                                                    ' fractions, 2.5 differs from Fix(2.5) = 2 and
                                                    ' throws, while 3 passes.
                                                    If vCurQUnit IsNot Nothing AndAlso Not vCurQUnit.Fraction AndAlso .Quantity <> Fix(.Quantity) Then 'Есть такие единицы измерения, которые не имеют дробной части, 
                                                        Throw New ASException(String.Format(Resources.MTQntUnitHavntFractionalPart, vMat.MTCode))
                                                    End If
                                                End If

                                            Case "Amount"
                                                .Summa = CDec(RowItemInRowLine.Value).RoundAs(2)
                                            Case "IncludeInDistribution"
                                                .Include = RowItemInRowLine.Value.Trim
                                        End Select
                                    Next
                                    ' These are assigned after all child elements are read, so the
                                    ' row position always comes from X.
                                    .RowNum = X
                                    .RowID = X
                                End With
                                X += 1
                                ' A row is added only after it is fully read. An exception in any
                                ' row skips this step and fails the whole document.
                                .MTList.Add(myRow)
                            Next
                    End Select
                Next
                ' The supplier account is kept when it is blank or not found in the cache.
                ' Otherwise it is cleared when CurrString does not contain CurrCode as a
                ' substring. An empty CurrCode is always contained, so the account is kept.
                .SupplierSyntAcc = myBOS.Params.CreditForServAcc
                If Not String.IsNullOrWhiteSpace(.SupplierSyntAcc) Then
                    Dim vCurSyntAcc As AccountsCacheRow = myBOS.Cache.Accounts().GetAccountByCode(.SupplierSyntAcc, True)
                    If vCurSyntAcc IsNot Nothing AndAlso Not vCurSyntAcc.CurrString.Contains(.CurrCode) Then
                        .SupplierSyntAcc = ""
                    End If
                End If
                ' The prepayment account uses the same currency rule as the supplier account.
                .PrePaymentSyntAcc = myBOS.Params.DepositServAcc
                If Not String.IsNullOrWhiteSpace(.PrePaymentSyntAcc) Then
                    Dim vCurSyntAcc As AccountsCacheRow = myBOS.Cache.Accounts().GetAccountByCode(.PrePaymentSyntAcc, True)
                    If vCurSyntAcc IsNot Nothing AndAlso Not vCurSyntAcc.CurrString.Contains(.CurrCode) Then
                        .PrePaymentSyntAcc = ""
                    End If
                End If
                ' The VAT account is taken from the parameters without a currency check.
                .VATSyntAcc = myBOS.Params.DbVATAccount

                ' Only the store runs inside the transaction. The success row and the counter
                ' follow the commit.
                myBOS.BeginTrans()
                ' Stored as a draft flagged as imported, with the import log comment attached.
                myImpDoc.Store(New StoreRequest() With {.IsImported = True, .DocLogComment = Resources.ImportedFromASTradeNewLogComment, .MakeDraft = True})
                myBOS.CommitTrans()
                ' The report identifies the document as its date in FormatDDMMYY form, a comma and
                ' a space, then the document number.
                RepRows.Add(New ImportFromOldTradeRepRow() With {.Imported = QuataVik.Core.Resources.Yes, .Type = QuataVik.Core.Resources.DocMTOverheadExpShort, .DocNumOrCode = myImpDoc.DocDate.FormatDDMMYY + ", " + myImpDoc.DocNum, .Reason = ""})
                SuccImpCount += 1
            End With
        Catch ex As Exception
            ' Reached by any exception, whether it comes from parsing, an unsuitable quantity or
            ' the store itself.
            myBOS.RollBackTrans()
            If myImpDoc IsNot Nothing Then
                ' The failure row carries whatever date and number were parsed before the error,
                ' and the exception message is the reason.
                RepRows.Add(New ImportFromOldTradeRepRow() With {.Imported = QuataVik.Core.Resources.No, .Type = QuataVik.Core.Resources.DocMTOverheadExpShort, .DocNumOrCode = myImpDoc.DocDate.FormatDDMMYY + ", " + myImpDoc.DocNum, .Reason = ex.Message})
                MatchedCount += 1
            End If
        End Try
    End Sub

#End Region

End Class
