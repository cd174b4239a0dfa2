''' <summary>
''' Extends EntriesPrint with debit and credit analytic code and caption pairs for a
''' CurrencyConversion document, after the base constructor has filled the shared entry data.
''' BOS.Params.AnalyticsCount decides what gets filled: 0 fills nothing, 1 fills group 1 only, and 2
''' fills both groups. The document is cast to CurrencyConversion only when at least one group is
''' used. For each enabled group, the debit and credit codes are copied first and then used as keys
''' into the matching BOS cache, and a caption is set only when the lookup returns a row, so an
''' unknown code prints with its default name.
''' </summary>
Public Class CurrencyConversionPrint
    Inherits EntriesPrint

#Region " Properties "

    Property Analytic1CodeDb As New PrintUtils.Code_Caption
    Property Analytic2CodeDb As New PrintUtils.Code_Caption
    Property Analytic1CodeCr As New PrintUtils.Code_Caption
    Property Analytic2CodeCr As New PrintUtils.Code_Caption

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Create instance of the class and fill data 
    ''' </summary>
    ''' <param name="Doc">CurrencyConversion document</param>
    Sub New(ByVal Doc As Document, ByVal BOS As BusinessObjectsServer)
        MyBase.New(Doc, BOS)

        Dim UseAnalytic1 As Boolean = BOS.Params.AnalyticsCount <> 0
        Dim UseAnalytic2 As Boolean = BOS.Params.AnalyticsCount = 2

        If UseAnalytic1 OrElse UseAnalytic2 Then
            Dim Doc1 As CurrencyConversion = CType(Doc, CurrencyConversion)
            If UseAnalytic1 Then

                Analytic1CodeDb.Code = Doc1.DbAnalytic1Code
                Dim AnalyticGroup1 As Directories.AnalyticGroup1CacheRow = BOS.Cache.AnalyticGroup1.GetAnalyticGroup1ByCode(Analytic1CodeDb.Code, True)
                If AnalyticGroup1 IsNot Nothing Then
                    Analytic1CodeDb.Name = AnalyticGroup1.Caption
                End If

                Analytic1CodeCr.Code = Doc1.CrAnalytic1Code
                AnalyticGroup1 = BOS.Cache.AnalyticGroup1.GetAnalyticGroup1ByCode(Analytic1CodeCr.Code, True)
                If AnalyticGroup1 IsNot Nothing Then
                    Analytic1CodeCr.Name = AnalyticGroup1.Caption
                End If

            End If

            If UseAnalytic2 Then

                Analytic2CodeDb.Code = Doc1.DbAnalytic2Code
                Dim AnalyticGroup2 As Directories.AnalyticGroup2CacheRow = BOS.Cache.AnalyticGroup2.GetAnalyticGroup2ByCode(Analytic2CodeDb.Code, True)
                If AnalyticGroup2 IsNot Nothing Then
                    Analytic2CodeDb.Name = AnalyticGroup2.Caption
                End If

                Analytic2CodeCr.Code = Doc1.CrAnalytic2Code
                AnalyticGroup2 = BOS.Cache.AnalyticGroup2.GetAnalyticGroup2ByCode(Analytic2CodeCr.Code, True)
                If AnalyticGroup2 IsNot Nothing Then
                    Analytic2CodeCr.Name = AnalyticGroup2.Caption
                End If

            End If

        End If

    End Sub

#End Region

End Class
