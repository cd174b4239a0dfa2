Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Directories
Class ExportEInvoicingComment
    Public Sub New(asId As String)
        Me.AS_ID = asId
    End Sub
    Public Property AS_ID As String
End Class
Public Class ScriptProxy
    Inherits ScriptProxyBase

    ''' <summary>
    ''' The same server is kept twice: in the typed field used by the cache lookups below, and
    ''' in BOSBase inherited from ScriptProxyBase.
    ''' </summary>
    Public Sub New(bos As BusinessObjectsServer)
        Me.bos = bos
        Me.BOSBase = bos
    End Sub
    Private bos As BusinessObjectsServer


    ''' <summary>
    ''' Загружает кэш Контрагентов
    ''' </summary>
    ''' <returns>Словарь где ключ код контрагента, а значение строка кэша контрагентов </returns>
    Public Function LoadPartnersCacheByCode() As Dictionary(Of String, PartnersCacheRow)
        ' Returns the whole partners cache keyed by partner code, so a script that needs many
        ' partners can index this dictionary.
        Return Me.bos.Cache.Partners.GetDictionaryByCode()
    End Function

    ''' <summary>
    ''' Получает строку кэша контрагентов по id контрагента ( обращение к кэшу напрямую, в отличии от загрузки дополнительных рекивизитов)
    ''' </summary>
    ''' <param name="partnerId"></param>
    ''' <returns></returns>
    Public Function LoadPartnerCacheRow(partnerId As Integer) As PartnersCacheRow
        ' Reads the partners cache directly by id; see the overload below for lookup by code.
        Return Me.bos.Cache.Partners.GetPartnerByID(partnerId, True)
    End Function

    ''' <summary>
    ''' Получает строку кэша контрагентов по коду контрагента ( обращение к кэшу напрямую, в отличии от загрузки дополнительных рекивизитов)
    ''' </summary>
    ''' <param name="partnerCode"></param>
    ''' <returns></returns>
    Public Function LoadPartnerCacheRow(partnerCode As String) As PartnersCacheRow
        Return Me.bos.Cache.Partners.GetPartnerByCode(partnerCode, True)
    End Function

End Class
