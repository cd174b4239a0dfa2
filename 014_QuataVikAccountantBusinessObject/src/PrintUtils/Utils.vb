Imports QuataVik.Accountant.BusinessObjects.Directories

Namespace PrintUtils
    Module Utils
        ''' <summary>
        ''' Возвращает наименование расчетного случая по его коду
        ''' </summary>
        ''' <param name="bos">Объект BusinessObjectsServer</param>
        ''' <param name="analyticCode">Код расчетного случая</param>
        ''' <param name="isGroup1">Флаг того, что расчетный случай относится к группе 1 (если True то относится, если False то нет)</param>
        ''' <returns>Наименование расчетного случая или пустая строка если расчетный случай не найден</returns>
        Friend Function GetAnalyticCaptionByCode(bos As BusinessObjectsServer, analyticCode As String, isGroup1 As Boolean) As String
            ' A blank or whitespace-only code skips the cache lookup.
            If Not String.IsNullOrWhiteSpace(analyticCode) Then
                ' isGroup1 selects the cache: group 1 analytics when True, group 2 otherwise.
                If isGroup1 Then
                    Dim analytic As AnalyticGroup1CacheRow = bos.Cache.AnalyticGroup1.GetAnalyticGroup1ByCode(analyticCode, True)
                    If analytic IsNot Nothing Then
                        Return analytic.Caption
                    End If
                Else
                    Dim analytic As AnalyticGroup2CacheRow = bos.Cache.AnalyticGroup2.GetAnalyticGroup2ByCode(analyticCode, True)
                    If analytic IsNot Nothing Then
                        Return analytic.Caption
                    End If
                End If
            End If
            ' Reached for a blank code or when no analytic has that code, so callers get empty
            ' text.
            Return String.Empty
        End Function
    End Module
End Namespace
