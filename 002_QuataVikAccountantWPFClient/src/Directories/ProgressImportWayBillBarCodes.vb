' Imports barcodes fetched from an eWayBillsClient as materials, running as a ProgressWindow job.
' DoWork fetches the list and maps each item's unit to a quantity unit code. It then reuses a
' material found by barcode or by code when the unit matches; otherwise it creates one in a
' transaction of its own. ImportedCount and ImportedErrorsCount are public, so callers can read
' the totals after the run. Processed and TotalCount report progress from ItemIndex and the list
' size.
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Core.GE
Imports QuataVik.Core.GE.eWayBills
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories

Namespace Directories
    Class ProgressImportWayBillBarCodes
        Inherits ProgressWindow

        Dim mRSServiceWayBillBarCodesList As List(Of Barcode)
        Dim mRSWayBillsClient As eWayBillsClient
        ''' <summary>
        ''' Starts at -1 so that Processed, which adds one, reports 0 before the first item is
        ''' handled.
        ''' </summary>
        Dim ItemIndex As Integer = -1

        Public ImportedCount As Integer = 0
        Public ImportedErrorsCount As Integer = 0


        Public Sub New(RSWayBillsClient As eWayBillsClient)
            MyBase.New(Nothing)
            mRSWayBillsClient = RSWayBillsClient
        End Sub

        Protected Overrides Sub DoWork()
            mRSServiceWayBillBarCodesList = mRSWayBillsClient.GetBarCodes("")

            ' Stops without doing anything if the job is aborting or the service returns no items.
            If State = ProgressState.Aborting OrElse mRSServiceWayBillBarCodesList Is Nothing OrElse mRSServiceWayBillBarCodesList.Count = 0 Then Return
            State = ProgressState.RowProcessing

            Dim QntUnitsSortedList As List(Of QntUnitsRow) = BOS.Cache.QntUnits().GetList()
            Dim strMeasureUnitText As String = ""
            Dim MTAccount As String = BOS.CS.GetMTAccountFromOptions()
            Dim intMeasureUnitID As Short = 0
            Dim newMTMaterial As Material = Nothing
            Dim newMTCode As String = ""

            For Each item As Barcode In mRSServiceWayBillBarCodesList
                ' Abort is checked before each item, so materials already stored stay committed.
                If State = ProgressState.Aborting Then Return
                ItemIndex += 1
                intMeasureUnitID = CType(item.UnitId, Short)
                strMeasureUnitText = item.UnitText

                Dim strNewQntUnitCode As String = GetUnitCodeByUnitIDOrText(QntUnitsSortedList, intMeasureUnitID, strMeasureUnitText)
                ' When no existing unit code matches, a new one is requested. An item still left
                ' without a code is counted as an error and skipped.
                If String.IsNullOrWhiteSpace(strNewQntUnitCode) Then strNewQntUnitCode = GetNewUnitCodeByUnitIDOrText(QntUnitsSortedList, intMeasureUnitID, strMeasureUnitText)
                If Not String.IsNullOrWhiteSpace(strNewQntUnitCode) Then
                    Dim m As MaterialsCacheRow = Nothing
                    Dim codeExists As Boolean = False
                    newMTCode = item.Code.Trim()
                    ' Material codes are cut to 20 characters; e.g. a 25-character barcode keeps
                    ' its first 20.
                    If newMTCode.Length > 20 Then newMTCode = newMTCode.Substring(0, 20)
                    ' Lookup order: a material with this barcode and the same unit, then a
                    ' material with this code and the same unit, then one matching the item name,
                    ' unit code and unit text. m stays Nothing when none fits.
                    Dim barCodeExists As Boolean = (BOS.CS.GetMaterialIDFromBarCode(newMTCode, newMTMaterial) <> -1)
                    If (barCodeExists AndAlso newMTMaterial.Unit.Trim = strNewQntUnitCode.Trim) Then
                        m = BOS.Cache.Materials().GetMaterialByID(newMTMaterial.MTID)
                    End If
                    If m Is Nothing Then
                        codeExists = BOS.CS.MaterialExists(newMTCode)
                        If codeExists Then
                            m = BOS.Cache.Materials().GetMaterialByCode(newMTCode)
                            If m IsNot Nothing Then
                                If (m.Unit.Trim = strNewQntUnitCode.Trim) Then
                                Else
                                    Dim newMTID As Integer = -1
                                    If item.Name IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.Name) Then
                                        newMTID = BOS.CS.GetMaterialIDByUnitCode_Caption(item.Name.Trim(), strNewQntUnitCode.Trim(), If(item.UnitText, "").Trim())
                                    End If
                                    If newMTID = -1 Then
                                        m = Nothing
                                    Else
                                        m = BOS.Cache.Materials().GetMaterialByID(newMTID)
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' Creates the material. If the code is already taken, the next material code
                    ' from Params replaces it, and that counter is advanced after the store. The
                    ' full barcode is set unless a material already has it. It is also written
                    ' into Description when it was already in use or is longer than 20 characters.
                    If m Is Nothing Then
                        Try

                            BOS.BeginTrans()
                            'ստեղծում ենք նյութը
                            newMTMaterial = New Material(BOS)
                            With newMTMaterial
                                If codeExists Then newMTCode = BOS.Params.NextMaterial
                                .MTCode = newMTCode
                                .Caption = item.Name.Trim()
                                .FullCaption = .Caption
                                .ExpenseMethod = "5"
                                .Unit = strNewQntUnitCode
                                .SyntAcc = MTAccount
                                If Not barCodeExists Then
                                    .BarCode = item.Code.Trim()
                                End If
                                If barCodeExists OrElse item.Code.Trim.Length > 20 Then
                                    .Description = "BarCode is " & item.Code.Trim() & " "
                                End If
                                If item.ExciseId > 0 Then
                                    .Description &= "ExciseID " & item.ExciseId
                                End If
                                .Store(New StoreRequest() With {.IsImported = True, .DocLogComment = Core.GE.Resources.ImportedFromRSGE})
                            End With

                            ' The next material code is computed from the code just used, with a
                            ' length of 20.
                            If codeExists Then BOS.Params.NextMaterial = newMTCode.NextDocNum(20)
                            BOS.CommitTrans()
                            ImportedCount += 1
                        Catch ex As Exception
                            ' A failure rolls back only this item and counts it as an error, and
                            ' the loop goes on to the next item.
                            BOS.RollBackTrans()
                            ImportedErrorsCount += 1
                        End Try
                    End If
                Else
                    ImportedErrorsCount += 1
                End If
            Next

        End Sub

        Protected Overrides ReadOnly Property Processed() As Integer
            Get
                Return ItemIndex + 1
            End Get
        End Property

        Protected Overrides ReadOnly Property TotalCount() As Integer
            Get
                ' Returns -1 while rows are being prepared, before the barcode list is known.
                If State = ProgressState.PrepareRows Then Return -1
                Return mRSServiceWayBillBarCodesList.Count
            End Get
        End Property

    End Class
End Namespace
