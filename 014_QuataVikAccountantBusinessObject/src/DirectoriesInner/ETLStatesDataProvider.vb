' Builds three fixed lists: VAT short types, tax invoice export forms and ETL export states. Each
' class overrides FillData and adds rows through the base AddRow in the order written. Only the
' VAT list changes with a constructor flag: the retail flag renumbers its codes and, under
' Armenian localization, adds the VAT rate to one caption.
Namespace DirectoriesInner
    Public Class VATShortTypesDataProvider
        Inherits Core.DirectoriesInner.CodefCodeCaptionDataProvider

        ''' <summary>
        ''' ReadOnly and set only in the constructor, so one provider always yields either the
        ''' retail or the non-retail numbering.
        ''' </summary>
        Private ReadOnly _isRetail As Boolean
        Friend Sub New(ByVal bos As BusinessObjectsServer, Optional isRetail As Boolean = False)
            MyBase.New(bos)
            _isRetail = isRetail
        End Sub

        ''' <summary>
        ''' Създава се таблица на數вки редове
        ''' </summary>
        Protected Overrides Sub FillData(ByVal callback As QuataVik.Core.RowProcessedCallback, ByRef ts As Byte())
            ' Стойности с ДДС
            Dim MyNewRow As New Core.DirectoriesInner.CodefCodeCaptionRow
            ' Non-retail rows have Code equal to fCode (1, 3, 4). Retail rows have Code 1, 2, 3
            ' with fCode 5, 3, 4, so Code stays consecutive while fCode keeps the underlying
            ' values, which differ only for the first row.
            If Not _isRetail Then
                MyNewRow.Code = "1"
                MyNewRow.fCode = "1"
                MyNewRow.Caption = Core.Resources.CostWithVAT
                MyBase.AddRow(MyNewRow)
            Else
                With MyNewRow
                    .Code = "1"
                    .fCode = "5"
                    ' Only under Armenian localization does the caption end with a space, the
                    ' VATIncluded parameter and a percent sign. For example, a parameter of 20
                    ' gives the caption followed by " 20%". BOS is cast to BusinessObjectsServer
                    ' to reach Params.
                    If Core.SettingsHelper.Localization = Core.Localizations.Armenia Then
                        .Caption = Core.Resources.CostWithInVAT & " " &
                            CType(BOS, BusinessObjectsServer).Params().VATIncluded & "%"
                    Else
                        .Caption = Core.Resources.CostWithInVAT
                    End If
                End With
                MyBase.AddRow(MyNewRow)
            End If


            ' Стойности без ДДС
            If Not _isRetail Then
                MyNewRow = New Core.DirectoriesInner.CodefCodeCaptionRow
                MyNewRow.Code = "3"
                MyNewRow.fCode = "3"
                MyNewRow.Caption = Core.Resources.CostWithoutVAT
                MyBase.AddRow(MyNewRow)
            Else
                MyNewRow = New Core.DirectoriesInner.CodefCodeCaptionRow
                MyNewRow.Code = "2"
                MyNewRow.fCode = "3"
                MyNewRow.Caption = Core.Resources.CostWithoutVAT
                MyBase.AddRow(MyNewRow)
            End If

            If Not _isRetail Then
                MyNewRow = New Core.DirectoriesInner.CodefCodeCaptionRow
                MyNewRow.Code = "4"
                MyNewRow.fCode = "4"
                MyNewRow.Caption = Core.Resources.CostZeroVAT
                MyBase.AddRow(MyNewRow)
            Else
                MyNewRow = New Core.DirectoriesInner.CodefCodeCaptionRow
                MyNewRow.Code = "3"
                MyNewRow.fCode = "4"
                MyNewRow.Caption = Core.Resources.CostZeroVAT
                MyBase.AddRow(MyNewRow)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Two export forms coded "1" and "2"; the text goes in fExportForm rather than in a caption
    ''' field.
    ''' </summary>
    Public Class TaxInvExportFormsDataProvider
        Inherits Core.DirectoriesInner.fCodefExportFormPairsDataProvider
        Friend Sub New(ByVal BOS As BusinessObjectsServer)
            MyBase.New(BOS)
        End Sub

        Protected Overrides Sub FillData(ByVal Callback As Core.RowProcessedCallback, ByRef TS() As Byte)
            Dim myNewrow As New Core.DirectoriesInner.fCodefExportFormPairsRow
            myNewrow.fCode = "1"
            myNewrow.fExportForm = Core.Resources.TaxInvExportFormElectronic
            MyBase.AddRow(myNewrow)

            myNewrow = New Core.DirectoriesInner.fCodefExportFormPairsRow
            myNewrow.fCode = "2"
            myNewrow.fExportForm = Core.Resources.TaxInvExportFormPaper
            MyBase.AddRow(myNewrow)
        End Sub
    End Class

    Public Class ETLStatesDataProvider
        Inherits Core.DirectoriesInner.fCodefCaptionPairsDataProvider
        Public Sub New(ByVal BOS As BusinessObjectsServer)
            MyBase.New(BOS)
        End Sub
        Protected Overrides Sub FillData(ByVal Callback As Core.RowProcessedCallback, ByRef TS() As Byte)
            Dim MyNewRow As New Core.DirectoriesInner.fCodefCaptionPairsRow
            ' ETL states coded 0, 1 and 2 as numbers: not for export, for export, and exported.
            MyNewRow.fCode = 0
            MyNewRow.fCaption = Core.Resources.NotForETLExport
            MyBase.AddRow(MyNewRow)

            MyNewRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyNewRow.fCode = 1
            MyNewRow.fCaption = Core.Resources.ForETLExport
            MyBase.AddRow(MyNewRow)

            MyNewRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyNewRow.fCode = 2
            MyNewRow.fCaption = Core.Resources.ETLExported
            MyBase.AddRow(MyNewRow)
        End Sub
    End Class
End Namespace
