Imports System.Collections.ObjectModel
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Directories

''' <summary>
''' This module holds shared helpers: document-type groups and names, code/ID conversions that
''' either report (in convert mode) or throw, history checks for later dependent operations,
''' deletion through stored procedures, placeholder creation during conversion, and merging of
''' entry rows.
''' </summary>
Module modDocs

#Region "Methods for Documents"

#Region "Определяет принадлежность типа документа к группам"
    ''' <summary>
    ''' Возвращает True, если тип документа принадлежит МТ-документам
    ''' </summary>
    ''' <param name="DocType"></param>
    ''' <returns></returns>
    Public Function IsMTDocument(DocType As DocumentType) As Boolean
        ' Some types appear in more than one group: the party-document check below repeats
        ' several MT types. Membership is not exclusive.
        Return DocType.InList(DocumentType.MTInvoiceRetailDoc,
                             DocumentType.PayOrdDoc,
                             DocumentType.CashInDoc, DocumentType.CashOutDoc,
                             DocumentType.MTExpenseDoc,
                             DocumentType.MTImportDeclarationDoc,
                             DocumentType.MTInvoiceUnitGEDoc,
                             DocumentType.MTInvoiceDoc,
                             DocumentType.InvoiceForPayDoc,
                             DocumentType.MTIncomeDoc,
                             DocumentType.MTOverheadExpDoc,
                             DocumentType.MemOrderDoc,
                             DocumentType.MTIncomeRemDoc,
                             DocumentType.MTReturnFromCustomerDoc,
                             DocumentType.ReceivedServiceDoc, DocumentType.QWExploitDoc
                             )
    End Function

    ''' <summary>
    ''' Возвращает True, если тип документа принадлежит ТР-документам
    ''' </summary>
    ''' <param name="DocType"></param>
    ''' <returns></returns>
    Public Function IsQWDocument(DocType As DocumentType) As Boolean
        Return DocType.InList(DocumentType.QWIncomeDoc, DocumentType.QWOffDoc, DocumentType.QWMoveDoc,
                              DocumentType.QWIncomeRemDoc, DocumentType.QWExploitDoc)
    End Function

    ''' <summary>
    ''' Возвращает True, если тип документа принадлежит к ЗП документам
    ''' </summary>
    ''' <param name="DocType"></param>
    ''' <returns></returns>
    Public Function IsSalaryDocument(DocType As DocumentType) As Boolean
        Return DocType.InList(DocumentType.WG_SyntEntriesDoc, DocumentType.WG_PaymentDoc, DocumentType.WG_PaymentsFromAccDoc,
                              DocumentType.WG_SocBenefitCalcDoc, DocumentType.WG_AffirmWages, DocumentType.WG_AbsencesDoc,
                              DocumentType.WG_ConstFeeHoldDoc, DocumentType.WG_AutoFeeHoldDoc,
                              DocumentType.WG_VacCompensationDoc, DocumentType.WG_VacationCalcDoc)
    End Function

    ''' <summary>
    ''' Возвращает True, если тип документа принадлежит HR-документам
    ''' </summary>
    ''' <param name="DocType"></param>
    ''' <returns></returns>
    Public Function IsHRDocument(DocType As DocumentType) As Boolean
        Return DocType.InList(DocumentType.HR_InOrderDoc, DocumentType.HR_OffOrderDoc, DocumentType.HR_TransferOrderDoc)
    End Function

    ''' <summary>
    ''' Возвращает True, если тип документа принадлежит к документам основных средств
    ''' </summary>
    ''' <param name="DocType"></param>
    ''' <returns></returns>
    Public Function IsFixedAssetsDocument(DocType As DocumentType) As Boolean
        Return DocType.InList(DocumentType.FAPUR_PurchaseDoc, DocumentType.FAPPP_PurchasePuttingDoc, DocumentType.FAPIO_PuttingIntoOperationDoc,
                              DocumentType.FAAMT_AmortisationDoc, DocumentType.FAMOV_MovementDoc, DocumentType.FATMP_TemporaryDemountingDoc,
                              DocumentType.FARIO_ReturnInOperationDoc, DocumentType.FAREC_ReconstructionDoc, DocumentType.FARVL_RevaluationDoc,
                              DocumentType.FAPRT_PartialLiquidationDoc, DocumentType.FASTR_StartDateDoc, DocumentType.FAOFF_WriteOffDoc)
    End Function

    ''' <summary>
    ''' Возвращает True, если тип документа принадлежит только к документам контрагента или имеет мат. документы и документы контраг.
    ''' </summary>
    ''' <param name="DocType"></param>
    ''' <returns></returns>
    Public Function IsMTPartyDoc(ByVal DocType As DocumentType) As Boolean
        ' Every type listed here is also in IsMTDocument.
        Return DocType.InList(DocumentType.InvoiceForPayDoc, DocumentType.PayOrdDoc, DocumentType.MTIncomeRemDoc, DocumentType.CashInDoc,
                              DocumentType.CashOutDoc, DocumentType.MemOrderDoc)
    End Function

    ''' <summary>
    ''' Возвращает True если тип документа принадлежит только к документам ОВЗ
    ''' </summary>
    ''' <param name="DocType"></param>
    ''' <returns></returns>
    Public Function IsQWPartyDoc(ByVal DocType As DocumentType) As Boolean
        ' This is a subset of the types listed in IsQWDocument.
        Return DocType.InList(DocumentType.QWIncomeRemDoc, DocumentType.QWOffDoc, DocumentType.QWMoveDoc)
    End Function
#End Region

    ''' <summary>
    ''' Вовзращает наименование типа документа
    ''' </summary>
    ''' <param name="DocType"></param>
    ''' <param name="IsLongName">1 - полное наименование документа, 0 - сокращенное</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function DecodeDocType(DocType As Byte, Optional ByVal IsLongName As Boolean = False) As String
        ' The byte is cast to the enum without a range check. Values with no matching Case
        ' come back as "Unknown".
        Return DecodeDocType(CType(DocType, DocumentType), IsLongName)
    End Function

    ''' <summary>
    ''' Вовзращает наименование типа документа
    ''' </summary>
    ''' <param name="DocType"></param>
    ''' <param name="IsLongName">1 - полное наименование документа, 0 - сокращенное</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function DecodeDocType(DocType As DocumentType, ByVal IsLongName As Boolean) As String
        ' Cases that return a single resource give the same text whatever IsLongName is. Types
        ' with no Case here fall to "Unknown", including some that the Is*Document group
        ' checks list.
        Select Case DocType
            Case DocumentType.MemOrderDoc
                Return Resources.Resources.MemorialOrder
            Case DocumentType.ReceivedServiceDoc
                Return If(IsLongName, Core.Resources.BoughtServices, Core.Resources.BoughtServicesShort)
            Case DocumentType.PayOrdDoc
                Return If(IsLongName, Core.Resources.PaymentOrder, Core.Resources.DocPayOrdShort)
            Case DocumentType.CashInDoc
                Return If(IsLongName, Core.Resources.CashInputOrder, Core.Resources.DocCashInShort)
            Case DocumentType.CashOutDoc
                Return If(IsLongName, Core.Resources.CashOutputOrder, Core.Resources.DocCashOutShort)
            Case DocumentType.MTIncomeRemDoc
                Return Resources.Resources.DocMTIncomeRem
            Case DocumentType.MTIncomeDoc
                Return If(IsLongName, Core.Resources.DocMTIncome, Core.Resources.DocMTIncomeShort)
            Case DocumentType.MTInvoiceDoc
                Return Resources.Resources.MatOperRealization
            Case DocumentType.MTInvoiceUnitGEDoc
                Return If(IsLongName, Core.Resources.Invoice, Core.Resources.DocInvoiceShort)
            Case DocumentType.InvoiceForPayDoc
                Return Core.Resources.InvoiceForPay
            Case DocumentType.MTReturnFromCustomerDoc
                Return Resources.Resources.DocMTReturnFromCustomer
            Case DocumentType.MTReturnToSupplierDoc
                Return Resources.Resources.DocMTReturnToSupplier
            Case DocumentType.MTInvoiceRetailDoc
                Return If(IsLongName, Core.Resources.DocInvoiceRetail, Core.Resources.DocInvoiceRetailShort)
            Case DocumentType.MTOverheadExpDoc
                Return If(IsLongName, Core.Resources.DocMTOverheadExpenses, Core.Resources.DocMTOverheadExpShort)
            Case DocumentType.MTImportDeclarationDoc
                Return Resources.Resources.DocMTImportDeclaration
            Case DocumentType.MTExpenseDoc
                Return If(IsLongName, Core.Resources.DocMTExpense, Core.Resources.DocMTExpenseShort)
            Case DocumentType.MTMoveDoc
                Return If(IsLongName, Resources.Resources.DocMTMove, Resources.Resources.DocMTMoveShort)
            Case DocumentType.MTComplectationDoc
                Return If(IsLongName, Resources.Resources.DocMTComplectation, Resources.Resources.DocMTComplectationShort)
            Case DocumentType.MTDeComplectationDoc
                Return If(IsLongName, Resources.Resources.DocMTDeComplectation, Resources.Resources.DocMTDeComplectationShort)
            Case DocumentType.MTStockTakingDoc
                Return If(IsLongName, Resources.Resources.DocMTStockTaking, Resources.Resources.DocMTStockTakingShort)
            Case DocumentType.MTRevaluationDoc
                Return If(IsLongName, Resources.Resources.MaterialRevaluation, Resources.Resources.DocMTRevalShort)
            Case DocumentType.MTVATCorrectionDoc
                Return Resources.Resources.MTVATCorrectionDoc
            Case DocumentType.CurrencyConversionDoc
                Return If(IsLongName, Resources.Resources.Conversion, Resources.Resources.DocConversionShort)
            Case DocumentType.QWIncomeDoc
                Return If(IsLongName, Resources.Resources.DOcQWIncome, Resources.Resources.DocQWIncomeShort)
            Case DocumentType.QWIncomeRemDoc
                Return Resources.Resources.DocQWIncomeRem
            Case DocumentType.QWExploitDoc
                Return If(IsLongName, Resources.Resources.DocQWExploit, Resources.Resources.DocQWExploitShort)
            Case DocumentType.QWMoveDoc
                Return If(IsLongName, Resources.Resources.DocQWMove, Resources.Resources.ShortQWMOve)
            Case DocumentType.QWOffDoc
                Return If(IsLongName, Resources.Resources.DocQWOff, Resources.Resources.ShortQWOff)
            Case DocumentType.ReconciliationDoc
                Return Core.Resources.ReconciliationStatement
            Case DocumentType.SyntAccRevaluationDoc
                Return If(IsLongName, Resources.Resources.AccRevaluation, Resources.Resources.AccRevaluationShort)
            Case DocumentType.PartnerRevaluationDoc
                Return If(IsLongName, Resources.Resources.PartnerRevaluation, Resources.Resources.PartnerRevaluationShort)
            Case DocumentType.SyntAccPartGroupRevaluationDoc
                Return If(IsLongName, Resources.Resources.AccGroupRevaluation, Resources.Resources.AccGroupRevaluationShort)
            Case DocumentType.FAPUR_PurchaseDoc
                Return Resources.Resources.FAPUROp
            Case DocumentType.FAPPP_PurchasePuttingDoc
                Return If(IsLongName, Resources.Resources.FAPPPOp, Resources.Resources.FAPPPOpShort)
            Case DocumentType.FAPIO_PuttingIntoOperationDoc
                Return If(IsLongName, Resources.Resources.FAPIOOp, Resources.Resources.FAPIOOpShort)
            Case DocumentType.FAAMT_AmortisationDoc
                Return Resources.Resources.FAAMTOp
            Case DocumentType.FAMOV_MovementDoc
                Return If(IsLongName, Resources.Resources.FAMOVOp, Resources.Resources.FAMOVOpShort)
            Case DocumentType.FATMP_TemporaryDemountingDoc
                Return If(IsLongName, Resources.Resources.FATMPOp, Resources.Resources.FATMPOpShort)
            Case DocumentType.FARIO_ReturnInOperationDoc
                Return Resources.Resources.FARIOOp
            Case DocumentType.FAREC_ReconstructionDoc
                Return Resources.Resources.FARECOp
            Case DocumentType.FARVL_RevaluationDoc
                Return Resources.Resources.FARVLOp
            Case DocumentType.FAPRT_PartialLiquidationDoc
                Return Resources.Resources.FAPRTOp
            Case DocumentType.FASTR_StartDateDoc
                Return If(IsLongName, Resources.Resources.FASTROp, Resources.Resources.FASTROpShort)
            Case DocumentType.FAOFF_WriteOffDoc
                Return Resources.Resources.FAOFFOp
            Case DocumentType.FAStockTakingDoc
                Return Resources.Resources.FAStockTaking
            Case DocumentType.WG_ConstFeeHoldDoc
                Return Resources.Resources.WgOperConstFees
            Case DocumentType.WG_AutoFeeHoldDoc
                Return Resources.Resources.WgOperAutoFees
            Case DocumentType.WG_SocBenefitCalcDoc
                Return Resources.Resources.WgOperInsBenefitCalc
            Case DocumentType.WG_AbsencesDoc
                Return Resources.Resources.Absences
            Case DocumentType.WG_PaymentDoc
                Return Resources.Resources.WgOperPayments
            Case DocumentType.WG_SyntEntriesDoc
                Return Resources.Resources.WgEntriesCaption
            Case DocumentType.WG_PaymentsFromAccDoc
                Return Resources.Resources.WgOperPaymentsFromAcc
            Case DocumentType.HR_InOrderDoc
                Return Resources.Resources.HRInOrder
            Case DocumentType.HR_OffOrderDoc
                Return Resources.Resources.HROffOrder
            Case DocumentType.HR_TransferOrderDoc
                Return Resources.Resources.HRTransferOrder
            Case DocumentType.WG_AffirmWages
                Return Resources.Resources.WgOperAffirmWages
            ' This literal is not taken from resources, so it is not localized.
            Case Else
                Return "Unknown"
        End Select
    End Function

    ''' <summary>
    ''' Вовзращает наименование типа записей
    ''' </summary>
    ''' <param name="p1">1 - ручные, 2 - системные, 3 - ручные и системные</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DecodeEntryState(p1 As Byte) As String
        Select Case p1
            ' Zero means no entry state and yields an empty string, not "Unknown".
            Case 0
                Return ""
            Case 1
                Return Core.Resources.EntriesManual
            Case 2
                Return Core.Resources.System
            Case 3
                Return Core.Resources.EntriesSystemAndDraft
            Case Else
                Return "Unknown"
        End Select
    End Function

    ''' <summary>
    ''' Функция по ID контрагента Документа узнает его код
    ''' </summary>
    ''' <param name="BOS">BusinessObjectServer-объект</param>
    ''' <param name="PartnerID">ID контрагента</param>
    ''' <returns>код контрагента</returns>
    ''' <remarks></remarks>
    Public Function GetPartnerCodeFromPartnerID(ByVal BOS As BusinessObjectsServer, ByVal PartnerID As Integer,
                                                Optional ByRef ReturnedPartnerDoc As Partner = Nothing) As String
        ' Zero and negative IDs are treated as "no partner" and return an empty string without
        ' any lookup or message.
        If PartnerID > 0 Then
            Try
                Dim PartnerDoc As New Partner(BOS, PartnerID, True)
                ' The out-parameter is assigned only after the constructor succeeds. On
                ' failure, the caller's variable keeps its previous value.
                ReturnedPartnerDoc = PartnerDoc
                Return PartnerDoc.PartCode
            Catch ex As Exception
                Dim ErrMessage As String = String.Format(Resources.Resources.PartnerIDIsNotExist, CStr(PartnerID))
                If BOS.ConvertMode Then
                    BOS.ListenMessage(ErrMessage, "GetPartnerCodeFromPartnerID")
                Else
                    Throw New Core.ASException(ErrMessage)
                End If
                Return ""
            End Try
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Функция по коду контрагента Документа узнает его ID
    ''' </summary>
    ''' <param name="BOS">BusinessObjectServer-объект</param>
    ''' <param name="PartnerCode">Код контрагента</param>
    ''' <returns>ID контрагента</returns>
    ''' <remarks></remarks>
    Public Function GetPartnerIDFromPartnerCode(ByVal BOS As BusinessObjectsServer, ByVal PartnerCode As String,
                                                Optional ByRef ReturnedPartnerDoc As Partner = Nothing) As Integer
        ' Nothing, empty and whitespace-only codes all return -1 without a lookup.
        If Not String.IsNullOrWhiteSpace(PartnerCode) Then
            Try
                Dim PartnerDoc As New Partner(BOS, PartnerCode, True)
                ReturnedPartnerDoc = PartnerDoc
                Return PartnerDoc.PartID
            Catch ex As Exception
                Dim ErrMessage As String = String.Format(Resources.Resources.PartnerCodeIsNotExist, PartnerCode)
                If BOS.ConvertMode Then
                    BOS.ListenMessage(ErrMessage, "GetPartnerIDFromPartnerCode")
                Else
                    Throw New Core.ASException(ErrMessage)
                End If
                ' This -1 is reached only in convert mode; outside it, the Throw above leaves
                ' first.
                Return -1
            End Try
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Function that returns the ID of the Partner by the Code.
    ''' </summary>
    ''' <param name="BOS"></param>
    ''' <param name="code">the Code of the partner</param>
    ''' <param name="partnerCacheRow">the found Partner row</param>
    ''' <param name="checkRelevance">the option whether to check for relevance when searching in the Cache for the ID of this code</param>
    ''' <returns>the ID of the Partner if was found any; otherwise -1</returns>
    Public Function GetPartnerIDFromCode(BOS As BusinessObjectsServer, ByVal code As String,
        Optional ByRef partnerCacheRow As Directories.PartnersCacheRow = Nothing, Optional checkRelevance As Boolean = False) As Integer
        If Not String.IsNullOrWhiteSpace(code) Then
            ' The ByRef row is overwritten with the lookup result, so a miss leaves it as
            ' Nothing. For a blank code, it is not touched.
            partnerCacheRow = BOS.Cache.Partners.GetPartnerByCode(code, checkRelevance)
            If partnerCacheRow Is Nothing Then
                Dim errorMessage As String = String.Format(Resources.Resources.PartnerCodeIsNotExist, code)
                If BOS.ConvertMode Then
                    ' In convert mode, a miss is only logged and execution falls through to
                    ' the -1 below.
                    BOS.ListenMessage(errorMessage, "GetPartnerIDFromPartnerCode")
                Else
                    Throw New Core.ASException(errorMessage)
                End If
            Else
                Return partnerCacheRow.PartID
            End If
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Функция по расчетному счету контрагента узнает код контрагента
    ''' </summary>
    ''' <param name="BOS"></param>
    ''' <param name="SettlAcc">расчетный счет контрагента</param>
    ''' <returns>код контрагента</returns>
    Public Function GetPartnerCodeBySettlAcc(ByVal BOS As BusinessObjectsServer, ByVal SettlAcc As String) As String
        If Not String.IsNullOrWhiteSpace(SettlAcc) Then
            Using cmd As New SqlClient.SqlCommand
                cmd.Connection = BOS.Connection()
                cmd.CommandText =
                    " SELECT TOP(1) P.fPARTCODE AS PARTCODE " &
                    " FROM PARTACCOUNTSINBANK AS PA JOIN PARTNERS AS P " &
                    "           ON PA.fPARTID = P.fPARTID " &
                    " WHERE fACCOUNT = @SettlAcc "
                ' An explicit parameter size makes SqlClient send at most 22 characters, so a
                ' longer account is compared on its first 22 only.
                cmd.Parameters.Add("@SettlAcc", SqlDbType.NVarChar, 22).Value = SettlAcc
                Using drd As SqlClient.SqlDataReader = cmd.ExecuteReader()
                    With drd
                        ' Several partners can share an account. Without ORDER BY, TOP(1)
                        ' returns whichever one the server yields first.
                        If .Read Then
                            Return CType(.GetString(.GetOrdinal("PARTCODE")), String)
                        End If
                    End With
                End Using
            End Using
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Функция по ЭТАПО-коду контрагента узнает код контрагента
    ''' </summary>
    ''' <param name="BOS"></param>
    ''' <param name="TaxCode">ЭТАПО-код контрагента</param>
    ''' <returns>код контрагента</returns>
    Public Function GetPartnerCodeByTaxCode(ByVal BOS As BusinessObjectsServer, ByVal TaxCode As String) As String
        If Not String.IsNullOrWhiteSpace(TaxCode) Then
            Using cmd As New SqlClient.SqlCommand
                cmd.Connection = BOS.Connection()
                cmd.CommandText =
                    " SELECT TOP(1) fPARTCODE FROM PARTNERS " &
                    " WHERE fTAXCODE = @TaxCode "
                ' As with the account lookup, only the first match is returned, and input is
                ' cut to the 20-character parameter size.
                cmd.Parameters.Add("@TaxCode", SqlDbType.NVarChar, 20).Value = TaxCode
                Using drd As SqlClient.SqlDataReader = cmd.ExecuteReader()
                    With drd
                        If .Read Then
                            Return CType(.GetString(.GetOrdinal("fPARTCODE")), String)
                        End If
                    End With
                End Using
            End Using
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Функция по ID услуги определяет ей код
    ''' </summary>
    ''' <param name="BOS">объект класса BusinessObjectServer</param>
    ''' <param name="ServiceID">ID услуги</param>
    ''' <returns>Код услуги</returns>
    ''' <remarks></remarks>
    Public Function GetServiceCodeFromServiceID(ByVal BOS As BusinessObjectsServer, ByVal ServiceID As Integer,
                                                Optional ByRef ReturnedServiceDoc As Service = Nothing) As String
        ' Non-positive IDs return an empty string with no message, even in convert mode.
        If ServiceID > 0 Then
            Try
                Dim ServiceDoc As New Service(BOS, ServiceID, False, True)
                ReturnedServiceDoc = ServiceDoc
                Return ServiceDoc.ServCode
            Catch ex As Exception
                Dim ErrMessage As String = String.Format(Resources.Resources.ServiceIDNotExist, CStr(ServiceID))
                If BOS.ConvertMode Then
                    BOS.ListenMessage(ErrMessage, "GetServiceCodeFromServiceID")
                Else
                    Throw New Core.ASException(ErrMessage)
                End If
                Return ""
            End Try
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Функция по коду услуги определяет ее ID
    ''' </summary>
    ''' <param name="BOS">объект класса BusinessObjectServer</param>
    ''' <param name="ServiceCode">Код услуги</param>
    ''' <returns>ID услуги</returns>
    ''' <remarks></remarks>
    Public Function GetServiceIDFromServiceCode(ByVal BOS As BusinessObjectsServer, ByVal ServiceCode As String,
                                                Optional ByRef ReturnedServiceDoc As Service = Nothing) As Integer
        If Not String.IsNullOrWhiteSpace(ServiceCode) Then
            Try
                Dim ServiceDoc As New Service(BOS, ServiceCode, False, True)
                ReturnedServiceDoc = ServiceDoc
                Return ServiceDoc.ServID
            Catch ex As Exception
                Dim ErrMessage As String = String.Format(Resources.Resources.ServiceNotExist, ServiceCode)
                If BOS.ConvertMode Then
                    BOS.ListenMessage(ErrMessage, "GetServiceIDFromServiceCode")
                Else
                    Throw New Core.ASException(ErrMessage)
                End If
                Return -1
            End Try
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Function that returns the ID of the service from its Code.
    ''' </summary>
    ''' <param name="bos"></param>
    ''' <param name="code">the Code of the service</param>
    ''' <param name="serviceCacheRow">the found service Cache row</param>
    ''' <param name="checkRelevance"></param>
    ''' <returns>the ID of the service</returns>
    Public Function GetServiceIdFromCode(bos As BusinessObjectsServer, ByVal code As String,
        Optional ByRef serviceCacheRow As Directories.ServicesCacheRow = Nothing, Optional checkRelevance As Boolean = False) As Integer
        If Not String.IsNullOrWhiteSpace(code) Then
            serviceCacheRow = bos.Cache.Services.GetServiceByCode(code, checkRelevance)
            If serviceCacheRow Is Nothing Then
                Dim errorMessage As String = String.Format(Resources.Resources.ServiceNotExist, code)
                If bos.ConvertMode Then
                    bos.ListenMessage(errorMessage, "GetServiceIDFromServiceCode")
                Else
                    Throw New Core.ASException(errorMessage)
                End If
            Else
                Return serviceCacheRow.ServID
            End If
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Функция только для роботы конвертера, определяет ID услуги по её Коду
    ''' </summary>
    ''' <param name="BOS">объект класса BusinessObjectServer</param>
    ''' <param name="ServiceCode">Код услуги</param>
    ''' <param name="ServName">наименование услуги</param>
    ''' <returns>ID услуги</returns>
    Public Function GetServiceIDFromServiceCodeOnlyForConvert(ByVal BOS As BusinessObjectsServer, ByVal ServiceCode As String,
                                                Optional ByRef ServName As String = "") As Integer
        ' This reads SERVICES directly instead of loading a Service object. A blank code
        ' returns -1 without any message.
        If Not String.IsNullOrWhiteSpace(ServiceCode) Then
            Using cmd As New SqlClient.SqlCommand
                cmd.Connection = BOS.Connection()
                cmd.CommandText =
                    " SELECT fSERVID, fCAPTION " &
                    " FROM SERVICES " &
                    " WHERE fSERVCODE = @ServCode "
                With cmd.Parameters
                    .Add("@ServCode", SqlDbType.NVarChar, 20).Value = ServiceCode
                End With
                Using drd As SqlClient.SqlDataReader = cmd.ExecuteReader()
                    With drd
                        If .Read Then
                            ' ServName is written only when a row is found. On a miss, it
                            ' keeps the caller's value.
                            ServName = CType(.GetString(.GetOrdinal("fCAPTION")), String)
                            Return CType(.GetInt32(.GetOrdinal("fSERVID")), Integer)
                        Else
                            Dim ErrMessage As String = String.Format(Resources.Resources.ServiceNotExist, ServiceCode)
                            If BOS.ConvertMode Then
                                BOS.ListenMessage(ErrMessage, "GetServiceIDFromServiceCodeOnlyForConvert")
                            Else
                                Throw New Core.ASException(ErrMessage)
                            End If
                            Return -1
                        End If
                    End With
                End Using
            End Using
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Функция по названию услуги узнает код услуги
    ''' </summary>
    ''' <param name="BOS"></param>
    ''' <param name="ServName">наименование услуги</param>
    ''' <param name="IsFullName">True - по полному наименованию Услуги, False - по сокращенному</param>
    ''' <returns>код услуги</returns>
    Public Function GetServiceCodeByNameOrFullName(ByVal BOS As BusinessObjectsServer, ByVal ServName As String, Optional IsFullName As Boolean = False) As String
        Using cmd As New SqlClient.SqlCommand
            cmd.Connection = BOS.Connection()
            cmd.CommandText =
                " SELECT TOP(1) fSERVCODE" &
                " FROM SERVICES " &
                " WHERE " & If(IsFullName, " fFULLCAPTION ", " fCAPTION ") & " = @ServName "
            ' The parameter size follows the chosen column: 255 for the full caption and 200
            ' for the short one.
            cmd.Parameters.Add("@ServName", SqlDbType.NVarChar, If(IsFullName, 255, 200)).Value = ServName
            Using drd As SqlClient.SqlDataReader = cmd.ExecuteReader()
                With drd
                    If .Read Then
                        Return CType(.GetString(.GetOrdinal("fSERVCODE")), String)
                    End If
                End With
            End Using
        End Using
        Return ""
    End Function

    ''' <summary>
    ''' Функция по ID номенклатуры определяет её код
    ''' </summary>
    ''' <param name="BOS">объект класса BusinessObjectServer</param>
    ''' <param name="MaterialID">ID номенклатуры</param>
    ''' <returns>Код номенклатуры</returns>
    ''' <remarks></remarks>
    Public Function GetMaterialCodeFromMaterialID(ByVal BOS As BusinessObjectsServer, ByVal MaterialID As Integer,
                                                  Optional ByRef ReturnedMaterialDoc As Material = Nothing) As String
        ' This follows the same pattern as the partner lookup: non-positive IDs give an empty
        ' string, and a load failure is logged in convert mode or thrown otherwise.
        If MaterialID > 0 Then
            Try
                Dim MaterialDoc As New Material(BOS, MaterialID, False, True)
                ReturnedMaterialDoc = MaterialDoc
                Return MaterialDoc.MTCode
            Catch ex As Exception
                Dim ErrMessage As String = String.Format(Resources.Resources.MaterialIDNotExist, CStr(MaterialID))
                If BOS.ConvertMode Then
                    BOS.ListenMessage(ErrMessage, "GetMaterialCodeFromMaterialID")
                Else
                    Throw New Core.ASException(ErrMessage)
                End If
                Return ""
            End Try
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Функция по коду номенклатуры определяет её ID
    ''' </summary>
    ''' <param name="BOS">объект класса BusinessObjectServer</param>
    ''' <param name="MaterialCode">Код номенклатуры</param>
    ''' <returns>ID номенклатуры</returns>
    ''' <remarks></remarks>
    Public Function GetMaterialIDFromMaterialCode(ByVal BOS As BusinessObjectsServer, ByVal MaterialCode As String,
                                                  Optional ByRef ReturnedMaterialDoc As Material = Nothing) As Integer
        If Not String.IsNullOrWhiteSpace(MaterialCode) Then
            Try
                Dim MaterialDoc As New Material(BOS, MaterialCode, False, True)
                ReturnedMaterialDoc = MaterialDoc
                Return MaterialDoc.MTID
            Catch ex As Exception
                Dim ErrMessage As String = String.Format(Resources.Resources.MaterialNotExist, MaterialCode)
                If BOS.ConvertMode Then
                    BOS.ListenMessage(ErrMessage, "GetMaterialIDFromMaterialCode")
                Else
                    Throw New Core.ASException(ErrMessage)
                End If
                Return -1
            End Try
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Function that returns the ID of the material from its Code.
    ''' </summary>
    ''' <param name="bos"></param>
    ''' <param name="mtCode">the Code of the material</param>
    ''' <param name="mtCacheRow">the found Material Cache row</param>
    ''' <param name="checkRelevance"></param>
    ''' <returns>the ID of the material</returns>
    Public Function GetMaterialIdFromCode(bos As BusinessObjectsServer, ByVal mtCode As String,
        Optional ByRef mtCacheRow As Directories.MaterialsCacheRow = Nothing, Optional checkRelevance As Boolean = False) As Integer
        If Not String.IsNullOrWhiteSpace(mtCode) Then
            ' The ByRef cache row receives the lookup result and is Nothing after a miss.
            mtCacheRow = bos.Cache.Materials.GetMaterialByCode(mtCode, checkRelevance)
            If mtCacheRow Is Nothing Then
                Dim errorMessage As String = String.Format(Resources.Resources.MaterialNotExist, mtCode)
                If bos.ConvertMode Then
                    bos.ListenMessage(errorMessage, "GetMaterialIDFromMaterialCode")
                Else
                    Throw New Core.ASException(errorMessage)
                End If
            Else
                Return mtCacheRow.MTID
            End If
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Функция по НАИМЕНОВАНИЮ номенклатуры определяет её код
    ''' </summary>
    ''' <param name="BOS">объект класса BusinessObjectServer</param>
    ''' <param name="MTName">Наименование номенклатуры</param>
    ''' <param name="IsFullName">True - по полному наименованию номенклатуры, False - по сокращенному</param>
    ''' <returns>Код номенклатуры</returns>
    ''' <remarks></remarks>
    Public Function GetMTCodeByNameOrFullName(ByVal BOS As BusinessObjectsServer, ByVal MTName As String, Optional IsFullName As Boolean = False) As String
        Using cmd As New SqlClient.SqlCommand
            cmd.Connection = BOS.Connection()
            cmd.CommandText =
                " SELECT TOP(1) fMTCODE" &
                " FROM MATERIALS " &
                " WHERE " & If(IsFullName, " fFULLCAPTION ", " fCAPTION ") & " = @MTName "
            cmd.Parameters.Add("@MTName", SqlDbType.NVarChar, If(IsFullName, 255, 200)).Value = MTName
            Using drd As SqlClient.SqlDataReader = cmd.ExecuteReader()
                With drd
                    If .Read Then
                        Return CType(.GetString(.GetOrdinal("fMTCODE")), String)
                    End If
                End With
            End Using
        End Using
        Return ""
    End Function

    ''' <summary>
    ''' Функция по ID сотрудника определяет его код
    ''' </summary>
    ''' <param name="BOS">объект класса BusinessObjectServer</param>
    ''' <param name="EmployeeID">ID сотрудника</param>
    ''' <returns>Код сотрудника</returns>
    ''' <remarks></remarks>
    Public Function GetEmployeeCodeFromEmployeeID(ByVal BOS As BusinessObjectsServer, ByVal EmployeeID As Integer,
                                                  Optional ByRef ReturnedEmployeeDoc As Employee = Nothing) As String
        If EmployeeID > 0 Then
            Try
                Dim EmployeeDoc As New Employee(BOS, EmployeeID)
                ReturnedEmployeeDoc = EmployeeDoc
                Return EmployeeDoc.EmployeeCode
            Catch ex As Exception
                Dim ErrMessage As String = String.Format(Resources.Resources.EmployeeIDNotExist, CStr(EmployeeID))
                If BOS.ConvertMode Then
                    BOS.ListenMessage(ErrMessage, "GetEmployeeCodeFromEmployeeID")
                Else
                    Throw New Core.ASException(ErrMessage)
                End If
                Return ""
            End Try
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Функция по коду сотрудника определяет его ID
    ''' </summary>
    ''' <param name="BOS">объект класса BusinessObjectServer</param>
    ''' <param name="EmployeeCode">Код сотрудника</param>
    ''' <returns>ID сотрудника</returns>
    ''' <remarks></remarks>
    Public Function GetEmployeeIDFromEmployeeCode(ByVal BOS As BusinessObjectsServer, ByVal EmployeeCode As String,
                                                  Optional ByRef ReturnedEmployeeDoc As Employee = Nothing) As Integer
        If Not String.IsNullOrWhiteSpace(EmployeeCode) Then
            Try
                Dim EmployeeDoc As New Employee(BOS, EmployeeCode)
                ReturnedEmployeeDoc = EmployeeDoc
                Return EmployeeDoc.EmployeeID
            Catch ex As Exception
                Dim ErrMessage As String = String.Format(Resources.Resources.EmployeeNotExist, EmployeeCode)
                If BOS.ConvertMode Then
                    BOS.ListenMessage(ErrMessage, "GetEmployeeIDFromEmployeeCode")
                Else
                    Throw New Core.ASException(ErrMessage)
                End If
                Return -1
            End Try
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Function that returns the ID of the Employee from its Code.
    ''' </summary>
    ''' <param name="bos"></param>
    ''' <param name="employeeCode">the Code of the Employee</param>
    ''' <param name="cacheRow">the found Employee Cache row</param>
    ''' <param name="checkRelevance"></param>
    ''' <returns>the ID of the Employee</returns>
    Public Function GetEmployeeIdFromCode(bos As BusinessObjectsServer, ByVal employeeCode As String,
        Optional ByRef cacheRow As Directories.EmployeesCacheRow = Nothing, Optional checkRelevance As Boolean = False) As Integer
        If Not String.IsNullOrWhiteSpace(employeeCode) Then
            cacheRow = bos.Cache.Employees.GetEmployeeByCode(employeeCode, checkRelevance)
            If cacheRow Is Nothing Then
                Dim errorMessage As String = String.Format(Resources.Resources.EmployeeNotExist, employeeCode)
                If bos.ConvertMode Then
                    bos.ListenMessage(errorMessage, "GetEmployeeIDFromCode")
                Else
                    Throw New Core.ASException(errorMessage)
                End If
            Else
                Return cacheRow.EmployeeID
            End If
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Function that returns the Code of the Employee from its ID.
    ''' </summary>
    ''' <param name="bos"></param>
    ''' <param name="employeeId">the ID of the Employee which Code is returned</param>
    ''' <param name="cacheRow">the found Employee Cache row</param>
    ''' <param name="checkRelevance"></param>
    ''' <returns>the Code of the Employee</returns>
    Public Function GetEmployeeCodeFromId(bos As BusinessObjectsServer, ByVal employeeId As Integer,
        Optional ByRef cacheRow As Directories.EmployeesCacheRow = Nothing, Optional checkRelevance As Boolean = False) As String
        If employeeId > 0 Then
            ' The ByRef cache row is overwritten even on a miss. On that path the function
            ' returns String.Empty, in convert mode only.
            cacheRow = bos.Cache.Employees.GetEmployeeByID(employeeId, checkRelevance)
            If cacheRow Is Nothing Then
                Dim errorMessage As String = String.Format(Resources.Resources.EmployeeIDNotExist, employeeId)
                If bos.ConvertMode Then
                    bos.ListenMessage(errorMessage, "GetEmployeeCodeFromId")
                Else
                    Throw New Core.ASException(errorMessage)
                End If
            Else
                Return cacheRow.EmployeeCode
            End If
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Функция по ID ОС определяет её код
    ''' </summary>
    ''' <param name="BOS">объект класса BusinessObjectServer</param>
    ''' <param name="InvNumID">ID ОС</param>
    ''' <returns>Код ОС</returns>
    ''' <remarks></remarks>
    Public Function GetInvNumCodeFromInvNumID(ByVal BOS As BusinessObjectsServer, ByVal InvNumID As Integer,
                                              Optional ByRef ReturnedInvNumDoc As InvNum = Nothing) As String
        If InvNumID > 0 Then
            Try
                Dim InvNumDoc As New InvNum(BOS, InvNumID)
                ReturnedInvNumDoc = InvNumDoc
                Return InvNumDoc.InvNumCode
            Catch ex As Exception
                Dim ErrMessage As String = String.Format(Resources.Resources.FAInvNumIDNotExist, CStr(InvNumID))
                If BOS.ConvertMode Then
                    BOS.ListenMessage(ErrMessage, "GetInvNumCodeFromInvNumID")
                Else
                    Throw New Core.ASException(ErrMessage)
                End If
                Return ""
            End Try
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Функция по коду ОС определяет её ID
    ''' </summary>
    ''' <param name="BOS">объект класса BusinessObjectServer</param>
    ''' <param name="InvNumCode">Код ОС</param>
    ''' <returns>ID ОС</returns>
    ''' <remarks></remarks>
    Public Function GetInvNumIDFromInvNumCode(ByVal BOS As BusinessObjectsServer, ByVal InvNumCode As String,
                                              Optional ByRef ReturnedInvNumDoc As InvNum = Nothing) As Integer
        If Not String.IsNullOrWhiteSpace(InvNumCode) Then
            Try
                Dim InvNumDoc As New InvNum(BOS, InvNumCode)
                ReturnedInvNumDoc = InvNumDoc
                Return InvNumDoc.InvNumID
            Catch ex As Exception
                Dim ErrMessage As String = String.Format(Resources.Resources.FAInvNumNotExist, InvNumCode)
                If BOS.ConvertMode Then
                    BOS.ListenMessage(ErrMessage, "GetInvNumIDFromInvNumCode")
                Else
                    Throw New Core.ASException(ErrMessage)
                End If
                Return -1
            End Try
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Функция узнает существует ли в проведенном документе определенный контрагент
    ''' </summary>
    ''' <param name="BOS"></param>
    ''' <param name="Base">ИД документа</param>
    ''' <param name="IsForMT">1 - проверка в МТ-документах, 0 - проверка в ТР-документах</param>
    ''' <returns>True - если контрагент существует в документе, False - в противном случае</returns>
    ''' <remarks></remarks>
    Public Function ExistOperationsWithParty(ByVal BOS As BusinessObjectsServer, ByVal Base As Guid, ByVal IsForMT As Boolean) As Boolean
        Using CMD As New SqlClient.SqlCommand
            CMD.Connection = BOS.Connection

            ' Operations that name this document as their party but belong to another document
            ' (fBASE <> @Base) are the dependents this check looks for. The table name comes
            ' from one of two fixed literals, so no caller text reaches the SQL.
            CMD.CommandText = _
                " IF EXISTS(SELECT * FROM " & If(IsForMT, " MTHI ", " QWHI ") & " WHERE fPARTYBASE = @Base AND fBASE <> @Base ) " & _
                " SELECT 1 ELSE SELECT 0 "

            CMD.Parameters.Add("@Base", SqlDbType.UniqueIdentifier).Value = Base

            ' IF EXISTS ... SELECT 1 ELSE SELECT 0 always returns exactly one row holding 0 or
            ' 1, so ExecuteScalar never returns Nothing here.
            Return CShort(CMD.ExecuteScalar()) > 0
        End Using
    End Function

    ''' <summary>
    ''' Функция узнает существует ли ИСН определенного контрагнета в соответствующей таблице
    ''' </summary>
    ''' <param name="BOS"></param>
    ''' <param name="Base">ИД документа</param>
    ''' <param name="IsForMT">1 - проверка в МТ-документах, 0 - проверка в ТР-документах</param>
    ''' <returns>True - если ИСН нашелся в таблице, False - в противном случае</returns>
    ''' <remarks></remarks>
    Public Function ExistISNInPartyTable(ByVal BOS As BusinessObjectsServer, ByVal Base As Guid, ByVal IsForMT As Boolean) As Boolean
        Using CMD As New SqlClient.SqlCommand
            CMD.Connection = BOS.Connection

            ' Only the table differs between the MT and QW cases: PARTIES or QWPARTIES.
            CMD.CommandText = _
                " IF EXISTS(SELECT * FROM " & If(IsForMT, " PARTIES ", " QWPARTIES ") & " WHERE fPARTYBASE = @Base ) " & _
                " SELECT 1 ELSE SELECT 0 "

            CMD.Parameters.Add("@Base", SqlDbType.UniqueIdentifier).Value = Base

            Return CShort(CMD.ExecuteScalar()) > 0
        End Using
    End Function

    ''' <summary>
    ''' Функция узнает существуют ли расходные строки в документе затраты
    ''' </summary>
    ''' <param name="BOS"></param>
    ''' <param name="Base">ИСН документа</param>
    ''' <returns>True - если существуют расходные строки, False - в противном случае</returns>
    ''' <remarks></remarks>
    Public Function ExistExpenseRowForMTOverheadExp(ByVal BOS As BusinessObjectsServer, ByVal Base As Guid) As Boolean
        Using CMD As New SqlClient.SqlCommand
            CMD.Connection = BOS.Connection

            ' Within this module, fDBCR = 0 is used for the expense side and 1 for the
            ' incoming side. This check looks only at the document's own expense rows.
            CMD.CommandText = _
                " IF EXISTS(SELECT TOP(1) fBASE FROM MTHI " & _
                " WHERE fBASE = @Base AND fDBCR = 0) " & _
                " SELECT 1 ELSE SELECT 0 "

            CMD.Parameters.Add("@Base", SqlDbType.UniqueIdentifier).Value = Base

            Return CShort(CMD.ExecuteScalar()) > 0
        End Using
    End Function

    ''' <summary>
    ''' Функция узнает существуют ли операции в документе затраты, дата которых равна Или позже даты документа
    ''' </summary>
    ''' <param name="BOS"></param>
    ''' <param name="DocDate">Дата документа затраты</param>
    ''' <param name="Base">ИСН документа</param>
    ''' <returns>True - если существуют операции позже/равной даты, False - в противном случае</returns>
    ''' <remarks></remarks>
    Public Function ExistOpsWithPartyForMTOverheadExpDoc(ByVal BOS As BusinessObjectsServer, ByVal DocDate As DateTime, ByVal Base As Guid) As Boolean
        Using CMD As New SqlClient.SqlCommand
            CMD.Connection = BOS.Connection

            ' The date test is ">=", so an operation dated on the document's own date already
            ' counts. The fOP restriction is the fragment CreateListCondition builds from the
            ' listed codes.
            CMD.CommandText = _
                " IF EXISTS(SELECT * FROM MTHI " & _
                " WHERE fPARTYBASE = @Base AND fDATE >= @Date " & StringExtension.CreateListCondition("- I O B", "fOP", " ", True) & " )" & _
                " SELECT 1 ELSE SELECT 0 "

            CMD.Parameters.Add("@Base", SqlDbType.UniqueIdentifier).Value = Base
            CMD.Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = DocDate

            Return CShort(CMD.ExecuteScalar()) > 0
        End Using
    End Function

    ''' <summary>
    ''' Функция проверки наличия расходных расходных строки с определенной датой
    ''' </summary>
    ''' <param name="BOS"></param>
    ''' <param name="DocDate">дата операции из док. затраты</param>
    ''' <param name="PartyBase">ИСН док. реализации</param>
    ''' <param name="PartyRow">номер строки реализации</param>
    ''' <param name="DocISN"></param>
    ''' <returns>True - если существуют расходные строки с датой позже даты док. затраты, False - в противном случае</returns>
    ''' <remarks></remarks>
    Public Function ExistsExpensesWithPartyAtLaterDate(ByVal BOS As BusinessObjectsServer, ByVal DocDate As DateTime, ByVal PartyBase As Guid,
                                                       ByVal PartyRow As Integer, ByRef DocISN As Guid) As Boolean
        Using CMD As New SqlClient.SqlCommand
            CMD.Connection = BOS.Connection

            ' Only strictly later dates match here. Rows on the same date are ignored whatever
            ' their order number; the draft variant below also covers those.
            CMD.CommandText = _
                " SELECT TOP(1) fBASE " & _
                " FROM MTHI " & _
                " WHERE fPARTYBASE = @PartyBase AND fPARTYROW = @PartyRow " & _
                "       AND fDATE > @Date AND fDBCR = 0 "

            CMD.Parameters.Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = PartyBase
            CMD.Parameters.Add("@PartyRow", SqlDbType.Int).Value = PartyRow
            ' SmallDateTime holds minutes only, so seconds in DocDate are rounded before
            ' comparison. A DateTime outside the SmallDateTime range fails when the command
            ' executes.
            CMD.Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = DocDate

            Using drd As SqlClient.SqlDataReader = CMD.ExecuteReader
                With drd
                    If .Read Then
                        DocISN = .GetGuid(.GetOrdinal("fBASE"))
                        Return True
                    Else
                        ' When nothing is found, DocISN gets a fresh random GUID, not
                        ' Guid.Empty. Callers must test the Boolean result, because a GUID
                        ' comparison cannot tell "not found" apart.
                        DocISN = Guid.NewGuid
                        Return False
                    End If
                End With
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Функция проверки наличия расходных расходных строки с определенной датой
    ''' </summary>
    ''' <param name="BOS"></param>
    ''' <param name="DocDate">дата операции из док. черновика</param>
    ''' <param name="DocOrderNum">номерОП док. черновика</param>
    ''' <param name="PartyBase">ИСН док. реализации</param>
    ''' <param name="PartyRow">номер строки реализации</param>
    ''' <param name="DocISN"></param>
    ''' <returns>True - если существуют расходные строки с датой позже/равной даты док. черновика, False - в противном случае</returns>
    ''' <remarks></remarks>
    Public Function ExistsExpensesWithPartyAtLaterDateForDraft(ByVal BOS As BusinessObjectsServer, ByVal DocDate As DateTime, ByVal DocOrderNum As Integer,
                                                               ByVal PartyBase As Guid, ByVal PartyRow As Integer, ByRef DocISN As Guid) As Boolean
        Using CMD As New SqlClient.SqlCommand
            CMD.Connection = BOS.Connection

            ' Position is compared as date first, then order number within the same date. For
            ' example, with @Date on one day and @OrderNum = 5, a row on that day with order 6
            ' matches, one with order 5 does not, and any later day matches regardless of
            ' order number.
            CMD.CommandText = _
                " SELECT TOP(1) fBASE " & _
                " FROM MTHI " & _
                " WHERE fPARTYBASE = @PartyBase And fPARTYROW = @PartyRow " & _
                "       AND fDBCR = 0 AND (fDATE > @Date OR (fDATE = @Date AND fORDERNUM > @OrderNum)) "

            CMD.Parameters.Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = PartyBase
            CMD.Parameters.Add("@PartyRow", SqlDbType.Int).Value = PartyRow
            CMD.Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = DocDate
            CMD.Parameters.Add("@OrderNum", SqlDbType.Int).Value = DocOrderNum

            Using drd As SqlClient.SqlDataReader = CMD.ExecuteReader
                With drd
                    If .Read Then
                        DocISN = .GetGuid(.GetOrdinal("fBASE"))
                        Return True
                    Else
                        DocISN = Guid.NewGuid
                        Return False
                    End If
                End With
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Функция проверки наличия операции 'Коррекция НДС' контрагента
    ''' </summary>
    ''' <param name="BOS"></param>
    ''' <param name="DocISN"></param>
    ''' <param name="DocDate">дата операции из операции</param>
    ''' <param name="PartyBase">ИД документа</param>
    ''' <param name="PartyRow">номер строки реализации</param>
    ''' <param name="OpDate">дата операции 'Коррекция НДС'</param>
    ''' <returns>True - если существует 'Коррекция НДС', False - в противном случае</returns>
    ''' <remarks></remarks>
    Public Function ExistsVATCorrWithPartyAtLaterDate(ByVal BOS As BusinessObjectsServer,
                                                      ByVal DocISN As Guid, ByVal DocDate As DateTime, ByVal PartyBase As Guid,
                                                      ByVal PartyRow As Integer, ByRef OpDate As DateTime) As Boolean
        Using CMD As New SqlClient.SqlCommand
            CMD.Connection = BOS.Connection

            ' Unlike the expense checks, this one uses ">=" on the date and excludes the
            ' caller's own document through fBASE. A correction on the same date by another
            ' document therefore counts.
            CMD.CommandText = _
                " SELECT TOP(1) fDATE " & _
                " FROM MTHI " & _
                " WHERE fPARTYBASE = @PartyBase And fPARTYROW = @PartyRow " & _
                "       AND fOP = @VATCorrOp AND fDATE >= @Date AND fBASE <> @ISN "

            CMD.Parameters.Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = PartyBase
            CMD.Parameters.Add("@PartyRow", SqlDbType.Int).Value = PartyRow
            CMD.Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = DocDate
            ' The fOP value is fixed in code and sent as a one-character Char parameter.
            CMD.Parameters.Add("@VATCorrOp", SqlDbType.Char, 1).Value = "F"
            CMD.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = DocISN

            Using drd As SqlClient.SqlDataReader = CMD.ExecuteReader
                With drd
                    ' OpDate is written only on a hit. On False, it keeps whatever value the
                    ' caller passed in.
                    If .Read Then
                        OpDate = .GetDateTime(.GetOrdinal("fDATE"))
                        Return True
                    End If
                End With
            End Using
        End Using
        Return False
    End Function

    ''' <summary>
    ''' Функция проверки наличия операции 'Коррекция НДС' для определённой номенклатуры в определённом складе
    ''' </summary>
    ''' <param name="BOS"></param>
    ''' <param name="DocISN"></param>
    ''' <param name="DocDate">дата операции из операции</param>
    ''' <param name="MTID">ИД номенклатуры</param>
    ''' <param name="Storage">код склада</param>
    ''' <param name="Account">код счета</param>
    ''' <param name="OpDate">дата операции 'Коррекция НДС'</param>
    ''' <returns>True - если существует 'Коррекция НДС', False - в противном случае</returns>
    ''' <remarks></remarks>
    Public Function ExistsVATCorrForStorageAndAccAtLaterDate(ByVal BOS As BusinessObjectsServer,
                                                      ByVal DocISN As Guid, ByVal DocDate As DateTime, ByVal MTID As Integer,
                                                      ByVal Storage As String, ByVal Account As String, ByRef OpDate As DateTime) As Boolean
        Using CMD As New SqlClient.SqlCommand
            CMD.Connection = BOS.Connection

            ' This is the same date rule as the party variant, but rows are matched by
            ' material, storage and account instead of party base and row.
            CMD.CommandText = _
                " SELECT TOP(1) fDATE " & _
                " FROM MTHI " & _
                " WHERE fMTID = @MTID And fSTORAGE = @Storage AND fACC = @Acc " & _
                "       AND fOP = @VATCorrOp AND fDATE >= @Date AND fBASE <> @ISN "

            CMD.Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
            CMD.Parameters.Add("@Storage", SqlDbType.NChar, 3).Value = Storage
            CMD.Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = Account
            CMD.Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = DocDate
            CMD.Parameters.Add("@VATCorrOp", SqlDbType.Char, 1).Value = "F"
            CMD.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = DocISN

            Using drd As SqlClient.SqlDataReader = CMD.ExecuteReader
                With drd
                    If .Read Then
                        OpDate = .GetDateTime(.GetOrdinal("fDATE"))
                        Return True
                    End If
                End With
            End Using
        End Using
        Return False
    End Function

    ''' <summary>
    ''' Функция проверки наличия расходных строк у как минимум одного из документов, чья дата позже даты проверяемого документа
    ''' </summary>
    ''' <param name="BOS"></param>
    ''' <param name="ISN">ИСН документа</param>
    ''' <param name="DocDate">дата проверяемой операции</param>
    ''' <param name="MTID">ИД номенклатуры</param>
    ''' <param name="Storage">код склада</param>
    ''' <param name="Account">код счета</param>
    ''' <param name="DOCISN">ИСН док. затраты/Ордера, если существует расходная строка, в противном случае генерируется новый ИСН</param>
    ''' <returns>True - если существует док. с расходной строкой, False - в противном случае</returns>
    ''' <remarks></remarks>
    Public Function ExistExpensesForStorageAndAcc(ByVal BOS As BusinessObjectsServer, ByVal ISN As Guid, ByVal DocDate As DateTime,
                                                  ByVal MTID As Integer, ByVal Storage As String, ByVal Account As String, ByRef DOCISN As Guid) As Boolean
        Using CMD As New SqlClient.SqlCommand
            CMD.Connection = BOS.Connection

            ' A document's position in the history is its own MTHI row's date plus order
            ' number, read by the EXPROW subquery. Only expense rows strictly after that
            ' position count. For example, on the same day, a row with order number 8 counts
            ' against a document at 7, while a row at 7 does not. If the document has no MTHI
            ' rows, EXPROW is empty, the join yields nothing, and the function returns False.
            CMD.CommandText =
                "WITH EXPROW (fDATE, fORDERNUM) " &
                " AS (SELECT TOP(1) fDATE, fORDERNUM FROM MTHI " &
                "   WHERE fBASE = @ISN) " &
                "   SELECT TOP(1) H.fBASE" &
                " FROM MTHI AS H JOIN EXPROW AS T " &
                "        ON H.fDATE > T.fDATE OR (H.fDATE = T.fDATE AND H.fORDERNUM > T.fORDERNUM) " &
                "         WHERE H.fMTID = @MTID AND H.fSTORAGE = @Storage " &
                "                       AND H.fACC = @Acc AND H.fDBCR = 0 AND H.fBASE <> @ISN "

            CMD.Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = DocDate
            CMD.Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
            CMD.Parameters.Add("@Storage", SqlDbType.NChar, 3).Value = Storage
            CMD.Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = Account
            CMD.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN

            Using drd As SqlClient.SqlDataReader = CMD.ExecuteReader
                With drd
                    If .Read Then
                        DOCISN = .GetGuid(.GetOrdinal("fBASE"))
                        Return True
                    Else
                        DOCISN = Guid.NewGuid
                        Return False
                    End If
                End With
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Function that verify if existing any MTHI expense row for a draft
    ''' </summary>
    ''' <param name="BOS">The BOS</param>
    ''' <param name="ISN">The ISN of the draft</param>
    ''' <param name="DocDate">The DocDate of the draft</param>
    ''' <param name="MTID">The MTID of the MTHI row</param>
    ''' <param name="Storage">The Storage of the MTHI row</param>
    ''' <param name="Account">The Account of the MTHI row</param>
    ''' <param name="DOCISN">the ISN of the expense row</param>
    ''' <returns>True if any expense row exist; False otherwise</returns>
    Public Function ExistExpensesForStorageAndAccForDraft(ByVal BOS As BusinessObjectsServer, ByVal ISN As Guid, ByVal DocDate As DateTime,
                                                  ByVal MTID As Integer, ByVal Storage As String, ByVal Account As String, ByRef DOCISN As Guid) As Boolean
        Using CMD As New SqlClient.SqlCommand
            CMD.Connection = BOS.Connection

            ' Unlike the posted variant, the order number comes from DOCUMENTS, and the date
            ' comes from the DocDate argument, not from a history row. A draft therefore needs
            ' only its DOCUMENTS row. If that row is missing, EXPROW is empty and the result
            ' is False.
            CMD.CommandText =
                "WITH EXPROW (fDATE, fORDERNUM) " &
                " AS (SELECT TOP(1) fDATE, fORDERNUM FROM DOCUMENTS " &
                "   WHERE fISN = @ISN) " &
                "   SELECT TOP(1) H.fBASE" &
                " FROM MTHI AS H JOIN EXPROW AS T " &
                "        ON H.fDATE > @Date OR (H.fDATE = @Date AND H.fORDERNUM > T.fORDERNUM) " &
                "         WHERE H.fMTID = @MTID AND H.fSTORAGE = @Storage " &
                "                       AND H.fACC = @Acc AND H.fDBCR = 0 AND H.fBASE <> @ISN "

            CMD.Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = DocDate
            CMD.Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
            CMD.Parameters.Add("@Storage", SqlDbType.NChar, 3).Value = Storage
            CMD.Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = Account
            CMD.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN

            Using drd As SqlClient.SqlDataReader = CMD.ExecuteReader
                With drd
                    If .Read Then
                        DOCISN = .GetGuid(.GetOrdinal("fBASE"))
                        Return True
                    Else
                        DOCISN = Guid.NewGuid
                        Return False
                    End If
                End With
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Функция проверки наличия расходных строк у как минимум одного из документов, последующих за проверяемой датой
    ''' </summary>
    ''' <param name="BOS"></param>
    ''' <param name="DocDate">дата операции, от которой ищется существующий док. с расходной строкой</param>
    ''' <param name="MTID">ИД номенклатуры</param>
    ''' <param name="Storage">код склада</param>
    ''' <param name="Account">код счета</param>
    ''' <param name="DOCISN">ИСН док. затраты/Ордера, если существует расходная строка, в противном случае генерируется новый ИСН</param>
    ''' <returns>True - если существует док. с расходной строкой, False - в противном случае</returns>
    ''' <remarks></remarks>
    Public Function ExistExpensesForStorageAndAccFromNextDate(ByVal BOS As BusinessObjectsServer, ByVal DocDate As DateTime,
                                                  ByVal MTID As Integer, ByVal Storage As String, ByVal Account As String, ByRef DOCISN As Guid) As Boolean
        Using CMD As New SqlClient.SqlCommand
            CMD.Connection = BOS.Connection

            ' Only dates strictly after DocDate count. No document is excluded, because there
            ' is no ISN to exclude.
            CMD.CommandText =
                " SELECT TOP(1) fBASE FROM MTHI " &
                " WHERE fMTID = @MTID AND  fSTORAGE = @Storage AND fDATE > @Date " &
                "   AND fACC = @Acc AND fDBCR = 0 "

            CMD.Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = DocDate
            CMD.Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
            CMD.Parameters.Add("@Storage", SqlDbType.NChar, 3).Value = Storage
            CMD.Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = Account

            Using drd As SqlClient.SqlDataReader = CMD.ExecuteReader
                With drd
                    If .Read Then
                        DOCISN = .GetGuid(.GetOrdinal("fBASE"))
                        Return True
                    Else
                        DOCISN = Guid.NewGuid
                        Return False
                    End If
                End With
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Проверка существуют ли в системе будущие Операции, влияющие на цену материала, или на акциз, или на НДС
    ''' </summary>
    ''' <param name="BOS">BusinessObjectsServer-объект</param>
    ''' <param name="DocDate">Дата документа</param>
    ''' <param name="DocOrderNum">Номер операции проверяемого документа</param>
    ''' <param name="MTID">Код материала</param>
    ''' <param name="Storage">Код склада</param>
    ''' <param name="Account">Счетоценности</param>
    ''' <param name="DocISN">ИСН возвращаемого документа</param>
    ''' <returns>True или False</returns>
    Public Function ExistOpAffectingCostOrVATForStorageAndAcc(ByVal BOS As BusinessObjectsServer, ByVal DocDate As DateTime, ByVal DocOrderNum As Integer,
                                                              ByVal MTID As Integer, ByVal Storage As String, ByVal Account As String, ByRef DocISN As Guid) As Boolean
        Using CMD As New SqlClient.SqlCommand
            CMD.Connection = BOS.Connection

            ' There is no fDBCR filter, so rows of either direction qualify if their fOP
            ' passes the condition built by CreateListCondition. Same-day rows count only with
            ' a higher order number.
            CMD.CommandText =
                " SELECT TOP(1) fBASE " &
                " FROM MTHI " &
                " WHERE fMTID = @MTID AND fSTORAGE = @Storage AND fACC = @Acc " &
                "       AND (fDATE > @Date OR (fDATE = @Date AND fORDERNUM > @OrderNum)) " &
                StringExtension.CreateListCondition("+ O B F", "fOP", " ", True)

            CMD.Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = DocDate
            CMD.Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
            CMD.Parameters.Add("@Storage", SqlDbType.NChar, 3).Value = Storage
            CMD.Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = Account
            CMD.Parameters.Add("@OrderNum", SqlDbType.Int).Value = DocOrderNum

            Using drd As SqlClient.SqlDataReader = CMD.ExecuteReader
                With drd
                    If .Read Then
                        DocISN = .GetGuid(.GetOrdinal("fBASE"))
                        Return True
                    Else
                        DocISN = Guid.NewGuid
                        Return False
                    End If
                End With
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Проверка существуют ли в системе будущие Операции, влияющие на цену материала, или на НДС для контрагента
    ''' </summary>
    ''' <param name="BOS">BusinessObjectsServer-объект</param>
    ''' <param name="DocDate">Дата документа</param>
    ''' <param name="PartyBase">базисное поле ISN контрагента</param>
    ''' <param name="PartyRow">строка контрагента</param>
    ''' <param name="DocISN">ИСН возвращаемого документа</param>
    ''' <returns>True или False</returns>
    Public Function ExistOpAffectingCostOrVATForParty(ByVal BOS As BusinessObjectsServer, ByVal DocDate As DateTime,
                                                      ByVal PartyBase As Guid, ByVal PartyRow As Integer,
                                                      ByRef DocISN As Guid) As Boolean
        Using CMD As New SqlClient.SqlCommand
            CMD.Connection = BOS.Connection

            ' The party rule uses strictly later dates and no order number. The fOP filter is
            ' the same one as in the storage-and-account check.
            CMD.CommandText =
                " SELECT TOP(1) fBASE " &
                " FROM MTHI " &
                " WHERE fPARTYBASE = @PartyBase AND fPARTYROW = @PartyRow AND fDATE > @Date " &
                StringExtension.CreateListCondition("+ O B F", "fOP", " ", True)

            CMD.Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = DocDate
            CMD.Parameters.Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = PartyBase
            CMD.Parameters.Add("@PartyRow", SqlDbType.Int).Value = PartyRow

            Using drd As SqlClient.SqlDataReader = CMD.ExecuteReader
                With drd
                    If .Read Then
                        DocISN = .GetGuid(.GetOrdinal("fBASE"))
                        Return True
                    Else
                        DocISN = Guid.NewGuid
                        Return False
                    End If
                End With
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Функция, которая возвращает ИСН ПРИХОДА/РЕАЛИЗАЦИИ материального документа
    ''' </summary>
    ''' <param name="BOS">BusinessObjectsServer-объект</param>
    ''' <param name="PartyBase">базисное поле ISN контрагента</param>
    ''' <param name="PartyRow">строка контрагента</param>
    ''' <returns>ИСН ПРИХОДА/РЕАЛИЗАЦИИ материального документа, если строка существует, в противном случае пустой ИСН</returns>
    ''' <remarks></remarks>
    Public Function GetPartyDocument(ByVal BOS As BusinessObjectsServer, ByVal PartyBase As Guid, ByVal PartyRow As Integer) As Guid
        Using CMD As New SqlClient.SqlCommand
            CMD.Connection = BOS.Connection

            ' Only incoming rows (fDBCR = 1) qualify. Ordering by date and then order number
            ' returns the earliest one, so the result is stable when several rows share a
            ' party.
            CMD.CommandText =
                " SELECT TOP(1) fBASE " &
                " FROM MTHI " &
                " WHERE fPARTYBASE = @PartyBase AND fPARTYROW = @PartyRow AND fDBCR = 1 " &
                " ORDER BY fDATE, fORDERNUM "

            CMD.Parameters.Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = PartyBase
            CMD.Parameters.Add("@PartyRow", SqlDbType.Int).Value = PartyRow

            Using drd As SqlClient.SqlDataReader = CMD.ExecuteReader
                With drd
                    If .Read Then
                        Return .GetGuid(.GetOrdinal("fBASE"))
                    End If
                End With
            End Using
        End Using
        ' Unlike the Exist* checks, a miss here returns Guid.Empty, not a new GUID.
        Return Guid.Empty
    End Function

    ''' <summary>
    ''' Функция проверки наличия расходных строк у как минимум одного из документов, последующих за проверяемой датой
    ''' И РЕАЛИЗАЦИИ для документов, имеющих более одной строки расхода
    ''' </summary>
    ''' <param name="BOS"></param>
    ''' <param name="DocDate">дата операции, от которой ищется существующий док. с расходной строкой</param>
    ''' <param name="MTID">ИД номенклатуры</param>
    ''' <param name="Storage">код склада</param>
    ''' <param name="Account">код счета</param>
    ''' <param name="EXPDOCISN">ИСН док. затраты/Ордера, если существует расходная строка, в противном случае генерируется новый ИСН</param>
    ''' <param name="INCDOCISN">ИСН док. приход/ввод в действие, если существует расходная строка, в противном случае генерируется новый ИСН</param>
    ''' <returns>True - если существует док. с расходной строкой, False - в противном случае</returns>
    ''' <remarks></remarks>
    Public Function ExistIncomeAndExpenseForStorageAndAccForNexDate(ByVal BOS As BusinessObjectsServer, ByVal DocDate As DateTime,
                                                  ByVal MTID As Integer, ByVal Storage As String, ByVal Account As String,
                                                  ByRef EXPDOCISN As Guid, ByRef INCDOCISN As Guid) As Boolean
        Using CMD As New SqlClient.SqlCommand
            CMD.Connection = BOS.Connection

            ' INCROW takes one incoming row (fDBCR = 1) with a date strictly after DocDate.
            ' The outer query then looks for an expense row at or after that incoming row's
            ' position. The ">=" on the order number lets an expense row with the same date
            ' and order number as the incoming row match, such as one inside the same
            ' document. Without ORDER BY, which incoming row INCROW picks is left to the
            ' server. Both returned GUIDs come from the same result row.
            CMD.CommandText =
                " WITH INCROW (fDATE, fORDERNUM, fBASE) " &
                " AS (SELECT TOP(1) fDATE, fORDERNUM, fBASE FROM MTHI " &
                "   WHERE fMTID = @MTID AND fSTORAGE = @Storage AND fDATE > @Date " &
                "                       AND fACC = @Acc AND fDBCR = 1) " &
                "   SELECT TOP(1) T.fBASE AS IBASE, H.fBASE AS EBASE" &
                " FROM MTHI AS H JOIN INCROW AS T " &
                "        ON H.fDATE > T.fDATE OR (H.fDATE = T.fDATE AND H.fORDERNUM >= T.fORDERNUM) " &
                "        WHERE H.fDBCR = 0 AND H.fMTID = @MTID  " &
                "          AND H.fSTORAGE = @Storage AND H.fACC = @Acc "

            CMD.Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = DocDate
            CMD.Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
            CMD.Parameters.Add("@Storage", SqlDbType.NChar, 3).Value = Storage
            CMD.Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = Account

            Using drd As SqlClient.SqlDataReader = CMD.ExecuteReader
                With drd
                    If .Read Then
                        EXPDOCISN = .GetGuid(.GetOrdinal("EBASE"))
                        INCDOCISN = .GetGuid(.GetOrdinal("IBASE"))
                        Return True
                    Else
                        EXPDOCISN = Guid.NewGuid
                        INCDOCISN = Guid.NewGuid
                        Return False
                    End If
                End With
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Функция проверки наличия расходных строк у как минимум одного из документов, чья дата позже даты проверяемого документа
    ''' И РЕАЛИЗАЦИИ для документов, имеющих более одной строки расхода
    ''' </summary>
    ''' <param name="BOS"></param>
    ''' <param name="ISN">ИСН документа</param>
    ''' <param name="DocDate">дата операции, от которой ищется существующий док. с расходной строкой</param>
    ''' <param name="MTID">ИД номенклатуры</param>
    ''' <param name="Storage">код склада</param>
    ''' <param name="Account">код счета</param>
    ''' <param name="EXPDOCISN">ИСН док. затраты/Ордера, если существует расходная строка, в противном случае генерируется новый ИСН</param>
    ''' <param name="INCDOCISN">ИСН док. приход/ввод в действие, если существует расходная строка, в противном случае генерируется новый ИСН</param>
    ''' <returns>True - если существует док. с расходной строкой, False - в противном случае</returns>
    ''' <remarks></remarks>
    Public Function ExistIncomeAndExpenseForStorageAndAcc(ByVal BOS As BusinessObjectsServer, ByVal ISN As Guid, ByVal DocDate As DateTime,
                                                          ByVal MTID As Integer, ByVal Storage As String, ByVal Account As String,
                                                          ByRef EXPDOCISN As Guid, ByRef INCDOCISN As Guid) As Boolean
        ' The order number is read in a separate call before the query runs. The SQL compares
        ' against this value and does not look it up itself.
        Dim OrderNum As Integer = BOS.CS.GetDocumentOrderNumberByISN(ISN)

        Using CMD As New SqlClient.SqlCommand
            CMD.Connection = BOS.Connection

            ' The incoming row must come after this document's own position: a later date, or
            ' the same date with a higher order number. The expense row must then be at or
            ' after that incoming row, and rows of this document itself are excluded by fBASE.
            CMD.CommandText =
                " WITH INCROW (fDATE, fORDERNUM, fBASE) " &
                " AS (SELECT TOP(1) fDATE, fORDERNUM, fBASE FROM MTHI " &
                "   WHERE fMTID = @MTID AND fSTORAGE = @Storage AND fACC = @Acc AND fDBCR = 1 " &
                "                 AND (fDATE > @Date OR (fDATE = @Date AND fORDERNUM > @OrderNum ))) " &
                "   SELECT TOP(1) T.fBASE AS IBASE, H.fBASE AS EBASE" &
                " FROM MTHI AS H JOIN INCROW AS T " &
                "        ON H.fDATE > T.fDATE OR (H.fDATE = T.fDATE AND H.fORDERNUM >= T.fORDERNUM) " &
                "        WHERE H.fDBCR = 0 AND H.fMTID = @MTID  " &
                "          AND H.fSTORAGE = @Storage AND H.fACC = @Acc AND H.fBASE <> @ISN "

            CMD.Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = DocDate
            CMD.Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
            CMD.Parameters.Add("@Storage", SqlDbType.NChar, 3).Value = Storage
            CMD.Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = Account
            CMD.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
            CMD.Parameters.Add("@OrderNum", SqlDbType.Int).Value = OrderNum

            Using drd As SqlClient.SqlDataReader = CMD.ExecuteReader
                With drd
                    If .Read Then
                        EXPDOCISN = .GetGuid(.GetOrdinal("EBASE"))
                        INCDOCISN = .GetGuid(.GetOrdinal("IBASE"))
                        Return True
                    Else
                        EXPDOCISN = Guid.NewGuid
                        INCDOCISN = Guid.NewGuid
                        Return False
                    End If
                End With
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Функция проверки наличия расходных строк у как минимум одного из документов, чья дата позже даты проверяемого документа
    ''' </summary>
    ''' <param name="BOS"></param>
    ''' <param name="ISN">ИСН документа</param>
    ''' <param name="DocDate">дата операции, от которой ищется существующий док. с расходной строкой</param>
    ''' <param name="MTID">ИД номенклатуры</param>
    ''' <param name="Department">код подразделения</param>
    ''' <param name="EmplID">код сотрудника</param>
    ''' <param name="DOCISN">ИСН док. затраты/Ордера, если существует расходная строка, в противном случае генерируется новый ИСН</param>
    ''' <returns>True - если существует док. с расходной строкой, False - в противном случае</returns>
    ''' <remarks></remarks>
    Public Function ExistExpensesForDepAndEmpl(ByVal BOS As BusinessObjectsServer, ByVal ISN As Guid, ByVal DocDate As DateTime,
                                                  ByVal MTID As Integer, ByVal Department As String, ByVal EmplID As Integer, ByRef DOCISN As Guid) As Boolean
        Using CMD As New SqlClient.SqlCommand
            CMD.Connection = BOS.Connection

            ' This is the QWHI counterpart of the MTHI check. The document's position comes
            ' from its own QWHI row, and matching uses MTID, department and employee instead
            ' of storage and account. It returns False when the document has no QWHI rows.
            CMD.CommandText =
                "WITH EXPROW (fDATE, fORDERNUM) " &
                " AS (SELECT TOP(1) fDATE, fORDERNUM FROM QWHI " &
                "   WHERE fBASE = @ISN) " &
                "   SELECT TOP(1) H.fBASE" &
                " FROM QWHI AS H JOIN EXPROW AS T " &
                "        ON H.fDATE > T.fDATE OR (H.fDATE = T.fDATE AND H.fORDERNUM > T.fORDERNUM) " &
                "         WHERE H.fMTID = @MTID AND H.fFADEPARTMENT = @Department  " &
                "          AND H.fEMPLID = @EmplID AND H.fDBCR = 0 AND H.fBASE <> @ISN "

            CMD.Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = DocDate
            CMD.Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
            CMD.Parameters.Add("@Department", SqlDbType.NChar, 3).Value = Department
            CMD.Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
            CMD.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN

            Using drd As SqlClient.SqlDataReader = CMD.ExecuteReader
                With drd
                    If .Read Then
                        DOCISN = .GetGuid(.GetOrdinal("fBASE"))
                        Return True
                    Else
                        DOCISN = Guid.NewGuid
                        Return False
                    End If
                End With
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Function that verify if existing or not any QWHI expense row for a Draft.
    ''' </summary>
    ''' <param name="BOS">the BOS</param>
    ''' <param name="ISN">the ISN of the draft document</param>
    ''' <param name="DocDate">the DocDate of the draft document</param>
    ''' <param name="MTID">the MTID of the QWHI</param>
    ''' <param name="Department">the Department of the QWHI</param>
    ''' <param name="EmplID">the EmplID of the QWHI</param>
    ''' <param name="DOCISN">the ISN of the expense row</param>
    ''' <returns>True if any QWHI expense row exists; False otherwise</returns>
    Public Function ExistExpensesForDepAndEmplForDraft(ByVal BOS As BusinessObjectsServer, ByVal ISN As Guid, ByVal DocDate As DateTime,
                                                  ByVal MTID As Integer, ByVal Department As String, ByVal EmplID As Integer, ByRef DOCISN As Guid) As Boolean
        Using CMD As New SqlClient.SqlCommand
            CMD.Connection = BOS.Connection

            ' The draft's order number comes from DOCUMENTS, and the date comes from the
            ' DocDate argument. A draft with no DOCUMENTS row gives False.
            CMD.CommandText =
                "WITH EXPROW (fDATE, fORDERNUM) " &
                " AS (SELECT TOP(1) fDATE, fORDERNUM FROM DOCUMENTS " &
                "   WHERE fISN = @ISN) " &
                "   SELECT TOP(1) H.fBASE" &
                " FROM QWHI AS H JOIN EXPROW AS T " &
                "        ON H.fDATE > @Date OR (H.fDATE = @Date AND H.fORDERNUM > T.fORDERNUM) " &
                "         WHERE H.fMTID = @MTID AND H.fFADEPARTMENT = @Department  " &
                "          AND H.fEMPLID = @EmplID AND H.fDBCR = 0 AND H.fBASE <> @ISN "

            CMD.Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = DocDate
            CMD.Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
            CMD.Parameters.Add("@Department", SqlDbType.NChar, 3).Value = Department
            CMD.Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
            CMD.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN

            Using drd As SqlClient.SqlDataReader = CMD.ExecuteReader
                With drd
                    If .Read Then
                        DOCISN = .GetGuid(.GetOrdinal("fBASE"))
                        Return True
                    Else
                        DOCISN = Guid.NewGuid
                        Return False
                    End If
                End With
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Функция проверки наличия расходных строк у как минимум одного из документов, последующих за проверяемой датой
    ''' </summary>
    ''' <param name="BOS"></param>
    ''' <param name="DocDate">дата операции, от которой ищется существующий док. с расходной строкой</param>
    ''' <param name="MTID">ИД номенклатуры</param>
    ''' <param name="Department">код подразделения</param>
    ''' <param name="EmplID">код сотрудника</param>
    ''' <param name="DOCISN">ИСН док. затраты/Ордера, если существует расходная строка, в противном случае генерируется новый ИСН</param>
    ''' <returns>True - если существует док. с расходной строкой, False - в противном случае</returns>
    ''' <remarks></remarks>
    Public Function ExistExpensesForDepAndEmplFromNextDate(ByVal BOS As BusinessObjectsServer, ByVal DocDate As DateTime,
                                                  ByVal MTID As Integer, ByVal Department As String, ByVal EmplID As Integer, ByRef DOCISN As Guid) As Boolean
        Using CMD As New SqlClient.SqlCommand
            CMD.Connection = BOS.Connection

            CMD.CommandText =
                " SELECT TOP(1) fBASE FROM QWHI " &
                " WHERE fMTID = @MTID AND fFADEPARTMENT = @Department AND fDATE > @Date " &
                "   AND fEMPLID = @EmplID AND fDBCR = 0 "

            CMD.Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = DocDate
            CMD.Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
            CMD.Parameters.Add("@Department", SqlDbType.NChar, 3).Value = Department
            CMD.Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID

            Using drd As SqlClient.SqlDataReader = CMD.ExecuteReader
                With drd
                    If .Read Then
                        DOCISN = .GetGuid(.GetOrdinal("fBASE"))
                        Return True
                    Else
                        DOCISN = Guid.NewGuid
                        Return False
                    End If
                End With
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Функция проверки наличия расходных строк у как минимум одного из документов, последующих за проверяемой датой
    ''' И ПРИХОДА/ВВОДА В ДЕЙСТВИЕ для документов, имеющих более одной строки прихода
    ''' </summary>
    ''' <param name="BOS"></param>
    ''' <param name="DocDate">дата операции, от которой ищется существующий док. с расходной строкой</param>
    ''' <param name="MTID">ИД номенклатуры</param>
    ''' <param name="Department">код подразделения</param>
    ''' <param name="EmplID">код сотрудника</param>
    ''' <param name="EXPDOCISN">ИСН док. затраты/Ордера, если существует расходная строка, в противном случае генерируется новый ИСН</param>
    ''' <param name="INCDOCISN">ИСН док. приход/ввод в действие, если существует расходная строка, в противном случае генерируется новый ИСН</param>
    ''' <returns>True - если существует док. с расходной строкой, False - в противном случае</returns>
    ''' <remarks></remarks>
    Public Function ExistIncomeAndExpenseForDepAndEmplForNexDate(ByVal BOS As BusinessObjectsServer, ByVal DocDate As DateTime,
                                                  ByVal MTID As Integer, ByVal Department As String, ByVal EmplID As Integer,
                                                  ByRef EXPDOCISN As Guid, ByRef INCDOCISN As Guid) As Boolean
        Using CMD As New SqlClient.SqlCommand
            CMD.Connection = BOS.Connection

            ' The first row found must be incoming (fDBCR = 1) with a strictly later date. The
            ' second must be an expense row at or after it, where the same date with an equal
            ' order number still counts.
            CMD.CommandText =
                " WITH INCROW (fDATE, fORDERNUM, fBASE) " &
                " AS (SELECT TOP(1) fDATE, fORDERNUM, fBASE FROM QWHI " &
                "   WHERE fMTID = @MTID AND fFADEPARTMENT = @Department AND fDATE > @Date " &
                "                       AND fEMPLID = @EmplID AND fDBCR = 1) " &
                "   SELECT TOP(1) T.fBASE AS IBASE, H.fBASE AS EBASE" &
                " FROM QWHI AS H JOIN INCROW AS T " &
                "        ON H.fDATE > T.fDATE OR (H.fDATE = T.fDATE AND H.fORDERNUM >= T.fORDERNUM) " &
                "        WHERE H.fDBCR = 0 AND H.fMTID = @MTID  " &
                "          AND H.fFADEPARTMENT = @Department AND H.fEMPLID = @EmplID "

            CMD.Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = DocDate
            CMD.Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
            CMD.Parameters.Add("@Department", SqlDbType.NChar, 3).Value = Department
            CMD.Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID


            Using drd As SqlClient.SqlDataReader = CMD.ExecuteReader
                With drd
                    If .Read Then
                        EXPDOCISN = .GetGuid(.GetOrdinal("EBASE"))
                        INCDOCISN = .GetGuid(.GetOrdinal("IBASE"))
                        Return True
                    Else
                        EXPDOCISN = Guid.NewGuid
                        INCDOCISN = Guid.NewGuid
                        Return False
                    End If
                End With
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Функция проверки наличия расходных строк у как минимум одного из документов, чья дата позже даты проверяемого документа
    ''' И ПРИХОДА/ВВОДА В ДЕЙСТВИЕ для документов, имеющих более одной строки прихода
    ''' </summary>
    ''' <param name="BOS"></param>
    ''' <param name="ISN">ИСН документа</param>
    ''' <param name="DocDate">дата операции, от которой ищется существующий док. с расходной строкой</param>
    ''' <param name="MTID">ИД номенклатуры</param>
    ''' <param name="Department">код подразделения</param>
    ''' <param name="EmplID">код сотрудника</param>
    ''' <param name="EXPDOCISN">ИСН док. затраты/Ордера, если существует расходная строка, в противном случае генерируется новый ИСН</param>
    ''' <param name="INCDOCISN">ИСН док. приход/ввод в действие, если существует расходная строка, в противном случае генерируется новый ИСН</param>
    ''' <returns>True - если существует док. с расходной строкой, False - в противном случае</returns>
    ''' <remarks></remarks>
    Public Function ExistIncomeAndExpenseForDepAndEmpl(ByVal BOS As BusinessObjectsServer, ByVal ISN As Guid, ByVal DocDate As DateTime,
                                                          ByVal MTID As Integer, ByVal Department As String, ByVal EmplID As Integer,
                                                          ByRef EXPDOCISN As Guid, ByRef INCDOCISN As Guid) As Boolean
        ' The order number is read in a separate call before the query runs. It bounds the
        ' incoming row in INCROW on the same day.
        Dim OrderNum As Integer = BOS.CS.GetDocumentOrderNumberByISN(ISN)

        Using CMD As New SqlClient.SqlCommand
            CMD.Connection = BOS.Connection

            ' The incoming row must be after this document's date and order number. The
            ' expense row must be at or after the incoming row and must belong to another
            ' document.
            CMD.CommandText =
                " WITH INCROW (fDATE, fORDERNUM, fBASE) " &
                " AS (SELECT TOP(1) fDATE, fORDERNUM, fBASE FROM QWHI " &
                "   WHERE fMTID = @MTID AND fFADEPARTMENT = @Department AND fEMPLID = @EmplID AND fDBCR = 1 " &
                "                 AND (fDATE > @Date OR (fDATE = @Date AND fORDERNUM > @OrderNum ))) " &
                "   SELECT TOP(1) T.fBASE AS IBASE, H.fBASE AS EBASE" &
                " FROM QWHI AS H JOIN INCROW AS T " &
                "        ON H.fDATE > T.fDATE OR (H.fDATE = T.fDATE AND H.fORDERNUM >= T.fORDERNUM) " &
                "        WHERE H.fDBCR = 0 AND H.fMTID = @MTID  " &
                "          AND H.fFADEPARTMENT = @Department AND H.fEMPLID = @EmplID AND H.fBASE <> @ISN "

            CMD.Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = DocDate
            CMD.Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
            CMD.Parameters.Add("@Department", SqlDbType.NChar, 3).Value = Department
            CMD.Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
            CMD.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
            CMD.Parameters.Add("@OrderNum", SqlDbType.Int).Value = OrderNum

            Using drd As SqlClient.SqlDataReader = CMD.ExecuteReader
                With drd
                    If .Read Then
                        EXPDOCISN = .GetGuid(.GetOrdinal("EBASE"))
                        INCDOCISN = .GetGuid(.GetOrdinal("IBASE"))
                        Return True
                    Else
                        EXPDOCISN = Guid.NewGuid
                        INCDOCISN = Guid.NewGuid
                        Return False
                    End If
                End With
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Проверяет, являются ли существующие документы с определенной номенклатурой датами, более поздними, чем текущий документ
    ''' </summary>
    ''' <param name="BOS"></param>
    ''' <param name="InvNumID">ID основного средства</param>
    ''' <param name="InvNumCode">код основного средства</param>
    ''' <param name="DocDate">Дата документа</param>
    ''' <param name="OrderNum">Номер операции</param>
    ''' <returns>True или False</returns>
    Public Function ExistsDocWithBiggerOrderNum(ByVal BOS As BusinessObjectsServer, ByVal InvNumID As Integer,
                                                ByVal InvNumCode As String, ByVal DocDate As DateTime,
                                                ByVal OrderNum As Integer) As Boolean
        Dim LastDocDate As DateTime
        Dim LastDocOrderNum As Integer
        Dim LastDocISN As New Guid
        BOS.CS.GetFALastAMTDocument(InvNumID, InvNumCode, LastDocISN, LastDocDate, LastDocOrderNum)

        ' AndAlso binds tighter than OrElse, so this reads as "later date, or same date with a
        ' higher order number". For example, a last document on the same date with order 4
        ' against OrderNum 3 gives True, and order 3 gives False. The result depends entirely
        ' on the values GetFALastAMTDocument writes back through ByRef.
        Return LastDocDate > DocDate OrElse LastDocDate = DocDate AndAlso LastDocOrderNum > OrderNum
    End Function

    ''' <summary>
    ''' Проверяет существование кадрового документа для сотрудника
    ''' </summary>
    ''' <param name="BOS">BusinessObjectServer-объект</param>
    ''' <param name="ISN">ИСН кадрового документа</param>
    ''' <param name="DocType">тип документа</param>
    ''' <param name="EmplID">ID сотрудника</param>
    ''' <returns>True или False</returns>
    ''' <remarks></remarks>
    Public Function ExistHRDoc(ByVal BOS As BusinessObjectsServer, ByVal ISN As Guid, ByVal DocType As DocumentType, ByVal EmplID As Integer) As Boolean
        Using cmd As New SqlClient.SqlCommand
            cmd.Connection = BOS.Connection

            cmd.CommandText =
            " IF EXISTS(SELECT fISN FROM  DOCUMENTS  WHERE fEMPLIDRESPIN = @EmplID AND fISN <> @ISN AND " &
            " fDOCTYPE = @DocType AND fDOCSTATE = " & CByte(DocumentState.Saved) & ") " &
            " SELECT 1 ELSE SELECT 0 "

            With cmd.Parameters
                .Add("@EmplID", SqlDbType.Int).Value = EmplID
                .Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                .Add("@DocType", SqlDbType.SmallInt).Value = DocType
            End With

            ' The ISN of the document being checked is excluded, so a document never conflicts
            ' with itself. Only affirmed documents of the same type for the same employee
            ' count.
            Return CShort(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    ''' <summary>
    ''' Функция по дате документа и коду сотрудника узнает его ИСН приема на работу
    ''' </summary>
    ''' <param name="bos"></param>
    ''' <param name="docDate">дата приема на работу</param>
    ''' <param name="emplօyeeID">код сотрудника</param>
    ''' <returns>ИСН приема на работу, если док. существует, в противном случае Empty-ИСН</returns>
    ''' <remarks></remarks>
    Public Function GetHR_InOrderDocISNByDateAndEmployee(bos As BusinessObjectsServer, ByVal docDate As Date, ByVal emplօyeeID As Integer) As Guid
        Using cmd As New SqlClient.SqlCommand
            cmd.Connection = bos.Connection
            cmd.CommandText =
                " SELECT fISN " &
                " FROM DOCUMENTS  " &
                " WHERE fEMPLIDRESPIN = @EmplID" &
                "    AND fDATE = @DocDate" &
                "   AND fDOCTYPE = @DocType AND fDOCSTATE = " & CByte(DocumentState.Saved) & " "
            With cmd.Parameters
                .Add("@EmplID", SqlDbType.Int).Value = emplօyeeID
                .Add("@DocDate", SqlDbType.SmallDateTime).Value = docDate
                .Add("@DocType", SqlDbType.SmallInt).Value = DocumentType.HR_InOrderDoc
            End With

            Dim ISN As Object = cmd.ExecuteScalar
            ' ExecuteScalar returns Nothing when no row matches and DBNull when fISN is NULL.
            ' Both give Guid.Empty. If several affirmed hire orders share the date, the first
            ' row returned is used.
            If ISN IsNot Nothing AndAlso Not DBNull.Value.Equals(ISN) Then
                Return CType(ISN, Guid)
            End If
        End Using
        Return Guid.Empty
    End Function

    ''' <summary>
    ''' Функция по ИСН документа-Приема на работу узнает его вычеты с зарплаты
    ''' </summary>
    ''' <param name="empl">объект Employee</param>
    ''' <param name="ISN">ИСН приема на работу</param>
    ''' <returns>список вычетов</returns>
    ''' <remarks></remarks>
    Public Function GetHR_InOrderDocWOrdersByISN(ByVal empl As Employee, ByVal ISN As Guid) As List(Of Employee.EmplFeeHold)
        Dim Result As New List(Of Employee.EmplFeeHold)
        Using cmd As New SqlClient.SqlCommand
            cmd.Connection = empl.BOSBase.Connection
            ' The inner join drops order rows whose fee code has no WFEESHOLDS entry. An ISN
            ' with no matching rows gives an empty list, not Nothing.
            cmd.CommandText =
             "SELECT W.fFEEHOLD, F.fCAPTION, W.fSUMMA, W.fDEFAULT, W.fDATE " &
              "  FROM WFEESHOLDS AS F " &
              "    INNER JOIN WORDERS AS W ON F.fCODE = W.fFEEHOLD " &
              " WHERE W.fISN = @ISN "
            With cmd.Parameters
                .Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
            End With
            Using drd As SqlClient.SqlDataReader = cmd.ExecuteReader
                With drd
                    ' Ordinals are resolved once before the loop. They stay valid because
                    ' every row has the same columns.
                    Dim Code As Integer = .GetOrdinal("fFEEHOLD")
                    Dim Caption As Integer = .GetOrdinal("fCAPTION")
                    Dim Summa As Integer = .GetOrdinal("fSUMMA")
                    Dim IsDefault As Integer = .GetOrdinal("fDEFAULT")
                    Dim OrderDate As Integer = .GetOrdinal("fDATE")
                    Do While .Read
                        Dim EmplFeeHold As New Employee.EmplFeeHold(empl)
                        ' The typed getters throw on NULL, so each selected column must be
                        ' non-NULL for every matching row.
                        EmplFeeHold.Code = .GetString(Code)
                        EmplFeeHold.Caption = .GetString(Caption)
                        EmplFeeHold.Summa = .GetDecimal(Summa)
                        EmplFeeHold.IsDefault = .GetBoolean(IsDefault)
                        EmplFeeHold.OrderDate = .GetDateTime(OrderDate)
                        Result.Add(EmplFeeHold)
                    Loop
                End With
            End Using
        End Using
        Return Result
    End Function

    ''' <summary>
    ''' True when any WENTRIES row exists for the employee. This query runs with the report
    ''' timeout instead of the command default.
    ''' </summary>
    Public Function ExistWGDoc(BOS As BusinessObjectsServer, ByVal EmplID As Integer) As Boolean
        Using CMD As New SqlClient.SqlCommand
            CMD.Connection = BOS.Connection
            CMD.CommandTimeout = BOS.ReportQueryTimeout

            CMD.CommandText = " IF EXISTS(SELECT * FROM WENTRIES " &
            " WHERE fEMPLID = @EmplID ) " &
            " SELECT 1 ELSE SELECT 0 "

            CMD.Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID

            Return CShort(CMD.ExecuteScalar()) > 0
        End Using
    End Function

    ''' <summary>
    ''' Функция удаляет расходные строки
    ''' </summary>
    ''' <param name="BOS">объект класса BusinessObjectServer</param>
    ''' <param name="ISN">расходные строки</param>
    ''' <remarks></remarks>
    Public Sub DeleteMTExpenseList(ByVal BOS As BusinessObjectsServer, ByVal ISN As Guid)
        Using cmd As New SqlClient.SqlCommand
            cmd.Connection = BOS.Connection
            cmd.CommandType = CommandType.StoredProcedure


            ' The procedure decides what is deleted; this method only passes the ISN. No row
            ' count is returned to the caller.
            cmd.CommandText = "asp_deleteMTExpenseList"

            With cmd.Parameters
                .Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
            End With

            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Функция удаляет расходные строки черновибка
    ''' </summary>
    ''' <param name="BOS">объект класса BusinessObjectServer</param>
    ''' <param name="ISN">расходные строки</param>
    ''' <remarks></remarks>
    Public Sub DeleteMTExpDraftList(ByVal BOS As BusinessObjectsServer, ByVal ISN As Guid)
        Using cmd As New SqlClient.SqlCommand
            cmd.Connection = BOS.Connection
            cmd.CommandType = CommandType.StoredProcedure


            ' The draft lists have their own procedure, separate from the posted expense list
            ' above.
            cmd.CommandText = "asp_deleteMTExpDraftList"

            With cmd.Parameters
                .Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
            End With

            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Функция удаляет расходные строки черновибка
    ''' </summary>
    ''' <param name="BOS">объект класса BusinessObjectServer</param>
    ''' <param name="ISN">расходные строки</param>
    ''' <remarks></remarks>
    Public Sub DeleteQWExpDraftList(ByVal BOS As BusinessObjectsServer, ByVal ISN As Guid)
        Using cmd As New SqlClient.SqlCommand
            cmd.Connection = BOS.Connection
            cmd.CommandType = CommandType.StoredProcedure


            ' This is the QW counterpart of the MT draft deletion.
            cmd.CommandText = "asp_deleteQWExpDraftList"

            With cmd.Parameters
                .Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
            End With

            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Функция удаляет расходные строки перемещения из затрат
    ''' </summary>
    ''' <param name="BOS">объект класса BusinessObjectServer</param>
    ''' <param name="ISN">расходные строки</param>
    ''' <remarks></remarks>
    Public Sub DeleteMTMoveList(ByVal BOS As BusinessObjectsServer, ByVal ISN As Guid)
        Using cmd As New SqlClient.SqlCommand
            cmd.Connection = BOS.Connection
            cmd.CommandType = CommandType.StoredProcedure

            ' This uses a separate procedure for the move list, with the same single ISN
            ' parameter.
            cmd.CommandText = "asp_deleteMTMoveList"

            With cmd.Parameters
                .Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
            End With

            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Функция создает документ контрагента если он еще не существует
    ''' </summary>
    ''' <param name="BOS">1С-объект</param>
    ''' <param name="PartnerCode">код контрагента</param>
    ''' <param name="PartnerCaption">наименование контрагента</param>
    ''' <returns>ИД созданного контрагента</returns>
    ''' <remarks></remarks>
    Public Function GetNewPartnerDocument(ByVal BOS As BusinessObjectsServer, ByVal PartnerCode As String, ByVal PartnerCaption As String,
                                            Optional ByRef ReturnedPartnerDoc As Partner = Nothing) As Integer
        If Not String.IsNullOrWhiteSpace(PartnerCode) Then
            ' No lookup of an existing partner with this code happens before Store.
            Dim Partner As New Partner(BOS)
            Partner.PartCode = PartnerCode
            ' The "Unknown " prefix marks records made as placeholders during conversion, and
            ' the short and full captions are identical.
            Partner.Caption = String.Concat("Unknown ", PartnerCaption)
            Partner.FullCaption = Partner.Caption
            ' Store runs before the out-parameter is set and before PartID is read. If Store
            ' throws, the caller's variable is not changed, and no ID is returned.
            Partner.Store(New StoreRequest())

            With Partner
                ReturnedPartnerDoc = Partner
                ' The convert-mode log line repeats the code and the placeholder caption, so
                ' each created record can be traced.
                If BOS.ConvertMode Then
                    BOS.ListenMessage(PartnerCode & " Unknown " & PartnerCaption, "GetNewPartnerDocument")
                End If

                Return .PartID
            End With
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Функция создает документ услуги с случае его отсутствия
    ''' </summary>
    ''' <param name="BOS">1С-объект</param>
    ''' <param name="ServiceCode">код услуги</param>
    ''' <param name="ServiceCaption">наименование услуги</param>
    ''' <returns>ИД созданной услуги</returns>
    ''' <remarks></remarks>
    Public Function GetNewServiceDocument(ByVal BOS As BusinessObjectsServer, ByVal ServiceCode As String,
                                          ByVal ServiceCaption As String, ByVal UnitBrief As String,
                                          Optional ByRef ReturnedServiceDoc As Service = Nothing) As Integer
        If Not String.IsNullOrWhiteSpace(ServiceCode) Then
            Dim Service As New Service(BOS)
            With Service
                .ServCode = ServiceCode
                .Caption = String.Concat("Unknown ", ServiceCaption)
                .FullCaption = .Caption
                ' A placeholder service is always created without fractional units.
                .UnitFraction = False

                .Store(New StoreRequest())
                ReturnedServiceDoc = Service

                If BOS.ConvertMode Then
                    ' UnitBrief appears only in the log message and is not stored on the
                    ' service.
                    BOS.ListenMessage(ServiceCode & " Unknown " & ServiceCaption & " " & UnitBrief,
                                      "GetNewServiceDocument")
                End If
                Return .ServID
            End With
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Функция создает документ материала если он еще не существует
    ''' </summary>
    ''' <param name="BOS">1С-объект</param>
    ''' <param name="MaterialCode"></param>
    ''' <param name="MaterialCaption"></param>
    ''' <param name="ExpenseMethod"></param>
    ''' <param name="ReturnedMaterialDoc"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetNewMaterialDocument(ByVal BOS As BusinessObjectsServer,
                                           ByVal MaterialCode As String, ByVal MaterialCaption As String,
                                           ByVal ExpenseMethod As String, Optional ByRef ReturnedMaterialDoc As Material = Nothing) As Integer
        If Not String.IsNullOrWhiteSpace(MaterialCode) Then
            Dim Material As New Material(BOS)
            With Material
                .MTCode = MaterialCode
                .Caption = String.Concat("Unknown ", MaterialCaption)
                .FullCaption = .Caption
                Dim lsQntUnits As List(Of QntUnitsRow) = BOS.Cache.QntUnits().GetList()
                ' The first cached quantity unit is used. With no units cached, Unit is empty
                ' and UnitFraction is False.
                .Unit = If(lsQntUnits.Count > 0, lsQntUnits(0).Code, "")
                .UnitFraction = lsQntUnits.Count > 0 AndAlso lsQntUnits(0).Fraction
                ' A blank ExpenseMethod gets a default that depends on localization; a
                ' non-blank value is kept as given.
                If SettingsHelper.Localization = Localizations.Georgia Then
                    .ExpenseMethod = If(String.IsNullOrWhiteSpace(ExpenseMethod), "1", ExpenseMethod)
                Else
                    .ExpenseMethod = If(String.IsNullOrWhiteSpace(ExpenseMethod), "5", ExpenseMethod)
                End If

                .Store(New StoreRequest())
                ReturnedMaterialDoc = Material

                If BOS.ConvertMode Then
                    BOS.ListenMessage(String.Concat(MaterialCode, " Unknown ", MaterialCaption), "GetNewMaterialDocument")
                End If
                Return .MTID
            End With
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Функция создает документ сотрудника при его отсутствии
    ''' </summary>
    ''' <param name="BOS">1С-объект</param>
    ''' <param name="EmployeeCode">код сотрудника</param>
    ''' <param name="EmployeeCaption">наименование сотрудника</param>
    ''' <returns>ИД нового сотрудника</returns>
    ''' <remarks></remarks>
    Public Function GetNewEmployeeDocument(ByVal BOS As BusinessObjectsServer, ByVal EmployeeCode As String, ByVal EmployeeCaption As String,
                                           Optional ByRef ReturnedEmployeeDoc As Employee = Nothing) As Integer
        If Not String.IsNullOrWhiteSpace(EmployeeCode) Then
            Dim Employee As New Employee(BOS)
            With Employee
                .EmployeeCode = EmployeeCode
                .Caption = String.Concat("Unknown ", EmployeeCaption)
                ' The first cached department is used, or an empty code if none exist. The
                ' contract code is fixed.
                Dim lsDepartments As List(Of CodeCaptionPairsRow) = BOS.Cache.CodeCaptionCache("DEPARTMENTS").GetList()
                .DepartmentCode = If(lsDepartments.Count > 0, lsDepartments(0).Code, "")
                .WgContractCode = "1"
                .Store(New StoreRequest())
                ReturnedEmployeeDoc = Employee

                If BOS.ConvertMode Then
                    BOS.ListenMessage(String.Concat(EmployeeCode, " Unknown ", EmployeeCaption), "GetNewEmployeeDocument")
                End If
                Return .EmployeeID
            End With
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Функция создает документ ОС в черновиках при его отсутствии
    ''' </summary>
    ''' <param name="BOS">1С-объект</param>
    ''' <param name="InvNumCode">код ОС</param>
    ''' <param name="InvNumCaption">название ОС</param>
    ''' <returns>ИД ОС</returns>
    ''' <remarks></remarks>
    Public Function GetNewInvNumDocument(ByVal BOS As BusinessObjectsServer, ByVal InvNumCode As String, ByVal InvNumCaption As String,
                                         Optional ByRef ReturnedInvNumDoc As InvNum = Nothing) As Integer
        If Not String.IsNullOrWhiteSpace(InvNumCode) Then
            Dim InvNum As New InvNum(BOS)
            With InvNum
                Dim lsFATypes As ReadOnlyCollection(Of FATypesCacheRow) = BOS.Cache.FATypes.GetList()
                .InvNumCode = InvNumCode
                .Caption = String.Concat("Unknown ", InvNumCaption)
                .FullCaption = .Caption
                ' The first cached fixed-asset type is used, or an empty code if none exist.
                .Type = If(lsFATypes.Count > 0, lsFATypes(0).Code, "")
                ' The entry date is set to the local machine's current date at creation.
                .DateIn = Today
                Dim lsFADepartments As ReadOnlyCollection(Of FADepartmentsCacheRow) = BOS.Cache.FADepartments().GetList()
                .Department = If(lsFADepartments.Count > 0, lsFADepartments(0).Code, "")
                ' With no departments cached, the responsible employee is -1 and the
                ' department is empty.
                .EmplIDRespIn = If(lsFADepartments.Count > 0, lsFADepartments(0).EmplID, -1)
                ' The fixed asset is stored as a draft, unlike the other placeholders, which
                ' use a plain Store.
                .Store(New Core.StoreRequest With {.MakeDraft = True})
                ReturnedInvNumDoc = InvNum

                If BOS.ConvertMode Then
                    BOS.ListenMessage(String.Concat(InvNumCode, " Unknown ", InvNumCaption), "GetNewInvNumDocument")
                End If
                Return .InvNumID
            End With
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Function that returns the Synt.Account of the Cash which Code is given as an input parameter
    ''' </summary>
    ''' <param name="BOS">the BOS</param>
    ''' <param name="CashDeskCode">the Code of the Cash which Synt.Acc is returned</param>
    ''' <returns>the Synt.Acc of the Cash if was found Cash with such Code; Empty string otherwise</returns>
    Public Function GetCashSyntAccount(BOS As BusinessObjectsServer, ByVal CashDeskCode As String) As String
        Dim SyntAcc As String = ""
        If Not String.IsNullOrWhiteSpace(CashDeskCode) Then
            ' A blank code or a cash desk missing from the cache both give an empty string.
            Dim cashRow As Directories.CashesRow = BOS.Cache.Cashes().GetCashByCode(CashDeskCode)
            If cashRow IsNot Nothing Then
                SyntAcc = cashRow.SyntAcc
            End If
        End If
        Return SyntAcc
    End Function

    ''' <summary>
    ''' 'Процедура сжимает строки Типовых операций
    ''' </summary>
    ''' <param name="Value">коллекция строк операции</param>
    ''' <remarks></remarks>
    Friend Sub CompactEntries(ByRef Value As List(Of EntriesEngine.EntriesRow))
        If Not IsNothing(Value) AndAlso Value.Count > 0 Then
            Dim NewCol As New List(Of EntriesEngine.EntriesRow)
            ' Rows equal on every listed key field collapse into one row with SummCurr and
            ' SummNCC summed. For example, two rows with the same accounts, partners,
            ' analytics, currencies, comment, op, system flag and PO, holding 100 and 50,
            ' become one row holding 150. Fields not in the key are not copied, so the new row
            ' keeps whatever the EntriesRow(po) constructor gives it. Groups come out in the
            ' order their first row appeared.
            NewCol.AddRange((From row In Value Group row By row.SyntAccountCodeDb, row.SyntAccountCodeCr, row.PartCodeDb, row.PartCodeCr, row.Analytic1CodeDb,
                                    row.Analytic1CodeCr, row.Analytic2CodeDb, row.Analytic2CodeCr, row.CurrCodeDb, row.CurrCodeCr, row.Comment,
                                    row.Op, row.IsSystemGenerated, po = row.PO
                                    Into SummCurr = Sum(row.SummCurr), SummNCC = Sum(row.SummNCC)
                                 Select New EntriesEngine.EntriesRow(po) With {.SyntAccountCodeDb = SyntAccountCodeDb,
                                                                         .SyntAccountCodeCr = SyntAccountCodeCr,
                                                                         .PartCodeDb = PartCodeDb,
                                                                         .PartCodeCr = PartCodeCr,
                                                                         .Analytic1CodeDb = Analytic1CodeDb,
                                                                         .Analytic1CodeCr = Analytic1CodeCr,
                                                                         .Analytic2CodeDb = Analytic2CodeDb,
                                                                         .Analytic2CodeCr = Analytic2CodeCr,
                                                                         .CurrCodeDb = CurrCodeDb,
                                                                         .CurrCodeCr = CurrCodeCr,
                                                                         .Comment = Comment,
                                                                         .Op = Op,
                                                                         .IsSystemGenerated = IsSystemGenerated,
                                                                         .SummCurr = SummCurr,
                                                                         .SummNCC = SummNCC}))
            ' The caller's variable is pointed at a new list. Other references to the old list
            ' still see the uncompacted rows. A Nothing or empty list is left as it is.
            Value = NewCol
        End If
    End Sub

    ''' <summary>
    ''' 'Процедура удаляет строки операции с одинаковыми БДБС
    ''' </summary>
    ''' <param name="Value">коллекция строк документа</param>
    ''' <remarks></remarks>
    Friend Sub DeleteRowsWithSameDbCr(ByVal Value As List(Of EntriesEngine.EntriesRow))
        If Not IsNothing(Value) AndAlso Value.Count > 0 Then
            ' Walking from the end keeps the indexes not yet visited valid while rows are
            ' removed.
            For i As Integer = Value.Count - 1 To 0 Step -1
                ' Rows with a blank debit account are always kept. Only rows whose debit and
                ' credit sides match on account, partner, both analytics and currency are
                ' removed.
                If Not String.IsNullOrWhiteSpace(Value(i).SyntAccountCodeDb) AndAlso
                   Value(i).SyntAccountCodeCr.Trim = Value(i).SyntAccountCodeDb.Trim AndAlso
                   Value(i).PartCodeDb.Trim = Value(i).PartCodeCr.Trim AndAlso
                   Value(i).Analytic1CodeDb.Trim = Value(i).Analytic1CodeCr.Trim AndAlso
                   Value(i).Analytic2CodeDb.Trim = Value(i).Analytic2CodeCr.Trim AndAlso
                   Value(i).CurrCodeDb.Trim = Value(i).CurrCodeCr.Trim Then
                    Value.Remove(Value(i))
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Вовзращает наименование состояния на выгрузку в ЕТЛ
    ''' </summary>
    ''' <param name="ETLState">состояние на выгрузку</param>
    ''' <returns></returns>
    Public Function DecodeETLState(ByVal ETLState As String) As String
        ' The conversion runs before the Select. Text that is not a number, or is outside the
        ' Short range, throws instead of reaching Case Else.
        Select Case CShort(ETLState)
            Case 0
                Return Core.Resources.NotForETLExport
            Case 1
                Return Core.Resources.ForETLExport
            Case 2
                Return Core.Resources.ETLExported
            Case Else
                Return "Unknown"
        End Select
    End Function
#End Region

End Module
