' Imports goods from waybill lines into material documents and exports print-template field names
' to a text file. AddMTToMTMoveList resolves each good's unit code, reuses a material matched by
' barcode or code when its unit agrees, and otherwise calls TryGetNewMaterial. TryGetNewMaterial
' may create a unit through GetNewUnitCodeByUnitIDOrText and take a code from GetNextMaterialCode,
' storing each new record in its own transaction. The unit list passed between these methods is
' shared state: newly created units are appended to it, so later goods in the same import find
' them. ExportTemplatesSubstitutions asks for a document type and a file path, then hands both to
' ExportTemplateBindingsFields.
Imports DevExpress.Xpf.Grid
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.DirectoriesInner
Imports QuataVik.Accountant.BusinessObjects.Invoices
Imports QuataVik.Accountant.BusinessObjects.MTInvoice
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports QuataVik.Core
Imports QuataVik.Core.GE
Imports QuataVik.Core.UI
Imports System.Text
Imports b2bclient
Imports QuataVik.Core.PrintTemplatesSubstitution

Partial Friend Module modDocumentWindow

#Region "Import Invoices"


    ''' <summary>
    ''' Builds one specification row from a good and appends it to MTList. Returns False, adding
    ''' nothing, when no material matches and none can be created. mMaxRowID is ByRef, so the
    ''' caller's counter advances once for each added row.
    ''' </summary>
    Private Function AddMTToMTMoveList(ByVal mQntUnitsRowList As List(Of QntUnitsRow), ByVal mMTMoveDoc As BusinessObjects.MTMoveGE, ByVal mGoodRow As eWayBills.Good, ByRef mMaxRowID As Integer) As Boolean
        Dim bResult As Boolean = True
        Dim mUnitRow As QntUnitsRow
        Dim mMaterial As MaterialsCacheRow = Nothing
        Dim newMTRow As BusinessObjects.MTMove.MTMoveSpecificationRow
        newMTRow = New BusinessObjects.MTMove.MTMoveSpecificationRow(mMTMoveDoc)
        newMTRow.MTCode = mGoodRow.BarCode.Trim
        Dim sUnitCode As String
        Dim mMTID As Integer
        ' GetMaterialIDByBarCode returns -1 when nothing matches; the barcode is then tried as a
        ' material code instead.
        mMTID = Main.BOS.CS().GetMaterialIDByBarCode(newMTRow.MTCode)
        If mMTID <> -1 Then
            mMaterial = Main.BOS.Cache.Materials().GetMaterialByID(mMTID, True)
        Else
            mMaterial = Main.BOS.Cache.Materials().GetMaterialByCode(newMTRow.MTCode, True)
        End If
        ' A found material is dropped when its unit differs from the unit resolved from the good's
        ' unit ID or text. This includes the case where no unit resolves and the empty string is
        ' returned. The good then goes to TryGetNewMaterial, which may reuse or create a material
        ' with the right unit.
        If Not mMaterial Is Nothing Then 'barcode is founded and units are the same
            sUnitCode = modDocumentWindow.GetUnitCodeByUnitIDOrText(mQntUnitsRowList, CShort(mGoodRow.UnitId), mGoodRow.UnitText)
            If mMaterial.Unit.Trim <> sUnitCode.Trim Then mMaterial = Nothing
        End If
        If Not mMaterial Is Nothing Then 'barcode is founded
            newMTRow.MTCode = mMaterial.MTCode
            newMTRow.MTID = mMaterial.MTID
            mUnitRow = Main.BOS.Cache.QntUnits().GetQntUnitByCode(mMaterial.Unit, True)
            newMTRow.UnitFraction = mUnitRow.Fraction
            ' The good's own unit text wins, passed through LeftAlign(6) and trimmed. Otherwise
            ' the row uses the brief of the list unit with the good's ID. IDs of 0 or less and 99
            ' skip that lookup and use the material's unit brief.
            If mGoodRow.UnitText IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(mGoodRow.UnitText) Then
                newMTRow.UnitBrief = mGoodRow.UnitText.LeftAlign(6).Trim
            Else
                If mGoodRow.UnitId > 0 AndAlso mGoodRow.UnitId <> 99 Then
                    Dim unit = mQntUnitsRowList.Where(Function(unitRow1)
                                                          Return unitRow1.UnitID = mGoodRow.UnitId
                                                      End Function).Select(Function(UnitRow As QntUnitsRow) UnitRow)
                    If unit.Count <> 0 Then
                        newMTRow.UnitBrief = unit(0).Brief
                    Else
                        newMTRow.UnitBrief = mUnitRow.Brief
                    End If
                Else
                    newMTRow.UnitBrief = mUnitRow.Brief
                End If
            End If
            newMTRow.ExpenseMethod = mMaterial.ExpenseMethod
            ' The income account is overwritten only when the material has one, so the row keeps
            ' its own default otherwise.
            If Not String.IsNullOrWhiteSpace(mMaterial.SyntAcc) Then newMTRow.IncomeSyntAcc = mMaterial.SyntAcc
        Else
            Dim newMaterial As Material = modDocumentWindow.TryGetNewMaterial(mQntUnitsRowList, mGoodRow)
            If Not newMaterial Is Nothing Then
                newMTRow.MTCode = newMaterial.MTCode
                newMTRow.MTID = newMaterial.MTID
                mUnitRow = Main.BOS.Cache.QntUnits().GetQntUnitByCode(newMaterial.Unit, True)
                newMTRow.UnitFraction = mUnitRow.Fraction
                newMTRow.UnitBrief = mUnitRow.Brief
                newMTRow.ExpenseMethod = newMaterial.ExpenseMethod
                If Not String.IsNullOrWhiteSpace(newMaterial.SyntAcc) Then newMTRow.IncomeSyntAcc = newMaterial.SyntAcc
            Else
                bResult = False
            End If
        End If
        ' Shared fields are filled only on success. RowID takes the current counter, then the
        ' counter is incremented: with mMaxRowID = 5 the row gets 5 and the caller sees 6.
        If bResult Then
            newMTRow.MTName = mGoodRow.Name
            newMTRow.PartyMethod = QuataVik.Core.Resources.AutoSelection
            newMTRow.Quantity = mGoodRow.Quantity
            newMTRow.Summa = mGoodRow.Amount
            newMTRow.RowID = mMaxRowID
            mMaxRowID += 1
            mMTMoveDoc.MTList.Add(newMTRow)
        End If
        Return (bResult)
    End Function

    ''' <summary>
    ''' Matches the good's unit ID first, then a unit whose Brief equals the trimmed text, and
    ''' returns the first match's Code. The result is an empty string when neither matches, which
    ''' callers treat as an unknown unit.
    ''' </summary>
    Friend Function GetUnitCodeByUnitIDOrText(ByVal mQntUnitsRowList As List(Of QntUnitsRow), ByVal GoodRowUnitID As Short, ByVal GoodRowUnitText As String) As String
        Dim newUCode = ""
        Dim Units = mQntUnitsRowList.Where(Function(unit)
                                               Return unit.UnitID = GoodRowUnitID
                                           End Function).Select(Function(UnitRow As QntUnitsRow) UnitRow)
        If Units.Count <> 0 Then
            newUCode = Units(0).Code
        ElseIf GoodRowUnitText IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(GoodRowUnitText) Then
            Dim units2 = mQntUnitsRowList.Where(Function(unit)
                                                    Return unit.Brief = GoodRowUnitText.Trim
                                                End Function).Select(Function(UnitRow As QntUnitsRow) UnitRow)
            If units2.Count <> 0 Then
                newUCode = units2(0).Code
            End If
        End If
        Return (newUCode)
    End Function

    ''' <summary>
    ''' The new code is the last list row's code advanced by NextDocNum(3), or "000" advanced when
    ''' the list is empty. Caption is shaped by LeftAlign(50) and Brief by LeftAlign(6), both
    ''' trimmed.
    ''' </summary>
    Friend Function GetNewUnitCodeByUnitIDOrText(ByVal mQntUnitsRowList As List(Of QntUnitsRow), ByVal GoodRowUnitID As Short, ByVal GoodRowUnitText As String) As String
        Dim newCode As String = "000"
        If mQntUnitsRowList.Count > 0 Then
            newCode = mQntUnitsRowList(mQntUnitsRowList.Count - 1).Code
        End If
        newCode = newCode.NextDocNum(3)
        Dim DP As BusinessObjects.Directories.QntUnitsDataProvider = Main.BOS.Data().GetQntUnitsDataProvider()
        ' The shared list is extended only after the commit, so it never holds a unit the database
        ' rejected. On failure the transaction is rolled back and the message is rethrown as an
        ' ASException.
        Try
            Main.BOS.BeginTrans()
            DP.Add(newCode, GoodRowUnitText.LeftAlign(50).Trim, GoodRowUnitText.LeftAlign(6).Trim, True, GoodRowUnitID)
            Main.BOS.CommitTrans()
            mQntUnitsRowList.Add(New QntUnitsRow With {.Code = newCode, .Caption = GoodRowUnitText.LeftAlign(50).Trim, .Brief = GoodRowUnitText.LeftAlign(6).Trim, .Fraction = True, .UnitID = GoodRowUnitID})
        Catch ex As Exception
            Main.BOS.RollBackTrans()
            Throw New ASException(ex.Message)
        End Try

        Return (newCode)
    End Function

    ''' <summary>
    ''' Resolves or creates the unit first, then tries to reuse a material in order: by barcode, by
    ''' a code equal to the barcode, then by name and unit. A material is created and stored only if
    ''' none of these fits. Returns Nothing when the unit code or barcode is blank, unless
    ''' bNextMTCode is set.
    ''' </summary>
    Friend Function TryGetNewMaterial(ByVal mQntUnitsRowList As List(Of QntUnitsRow), ByVal mGoodRow As eWayBills.Good, Optional ByVal bNextMTCode As Boolean = False, Optional ByVal MTGroup As String = "") As Material
        Dim RetValue As Material
        Dim UnitID As Short = CShort(mGoodRow.UnitId)
        Dim UnitText As String = mGoodRow.UnitText
        Dim sUnitCode As String
        sUnitCode = GetUnitCodeByUnitIDOrText(mQntUnitsRowList, UnitID, UnitText)
        If String.IsNullOrWhiteSpace(sUnitCode) Then
            sUnitCode = GetNewUnitCodeByUnitIDOrText(mQntUnitsRowList, UnitID, UnitText)
        End If
        Dim mMTExists As Material = Nothing
        RetValue = Nothing
        Dim sBarCode As String = mGoodRow.BarCode.Trim
        If (Not String.IsNullOrWhiteSpace(sUnitCode) AndAlso Not String.IsNullOrWhiteSpace(sBarCode)) OrElse bNextMTCode Then
            Try
                RetValue = New Material(Main.BOS)
                With RetValue
                    Dim bBarcodeExists As Boolean
                    Dim bMTCodeExists As Boolean
                    ' Lookups and storage use the first 20 characters of the barcode. The full
                    ' value goes into Description below when it is longer.
                    If sBarCode.Length > 20 Then
                        sBarCode = sBarCode.Substring(0, 20)
                    End If
                    bBarcodeExists = Main.BOS.CS().GetMaterialIDFromBarCode(sBarCode, mMTExists) <> -1
                    ' A barcode owned by a material with the same unit returns that material
                    ' without storing anything. With another unit, the new material gets a blank
                    ' barcode so the barcode is not assigned twice.
                    If bBarcodeExists Then
                        If mMTExists.Unit.Trim = sUnitCode.Trim Then
                            Return mMTExists
                        Else
                            .BarCode = ""
                        End If
                    Else
                        .BarCode = sBarCode
                    End If
                    ' Without bNextMTCode, the barcode is offered as the material code. If that
                    ' code is free it is used. If it is taken by a material with another unit, a
                    ' material with the same name and unit is searched for, and only failing that
                    ' is a generated code used.
                    If Not bNextMTCode Then
                        bMTCodeExists = Main.BOS.CS().MaterialExists(sBarCode)
                        If bMTCodeExists Then
                            mMTExists = New Material(Main.BOS, sBarCode, False, True)
                            If mMTExists.Unit.Trim = sUnitCode.Trim Then
                                Return mMTExists
                            Else
                                Dim idMat As Integer = -1
                                If mGoodRow.Name IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(mGoodRow.Name) Then
                                    idMat = Main.BOS.CS().GetMaterialIDByUnitCode_Caption(mGoodRow.Name.Trim, sUnitCode.Trim, If(mGoodRow.UnitText, "").Trim)
                                End If
                                If idMat <> -1 Then
                                    mMTExists = New Material(Main.BOS, idMat, False, True)
                                    Return mMTExists
                                Else
                                    .MTCode = modDocumentWindow.GetNextMaterialCode()
                                End If
                            End If
                        Else
                            .MTCode = sBarCode
                        End If
                    Else
                        .MTCode = modDocumentWindow.GetNextMaterialCode()
                    End If
                    .Caption = mGoodRow.Name
                    .FullCaption = .Caption
                    .ExpenseMethod = "5"
                    .Unit = sUnitCode
                    .Price = mGoodRow.Price
                    .SyntAcc = Main.BOS.CS().GetMTAccountFromOptions()
                    If Not String.IsNullOrWhiteSpace(MTGroup) Then .Group = MTGroup
                    ' The VAT flag is True only when the good's VATType is 0.
                    .VAT = mGoodRow.VATType = 0
                    ' The original barcode is kept in Description when it was reused elsewhere or
                    ' cut to 20 characters; the excise ID, when positive, is appended after it.
                    If bBarcodeExists OrElse (mGoodRow.BarCode.Trim.Length > 20) Then
                        .Description = "BarCode is " & mGoodRow.BarCode.Trim & " "
                    End If
                    If mGoodRow.ExciseID > 0 Then
                        .Description &= "ExciseID " & mGoodRow.ExciseID
                    End If
                    ' Storing the material and advancing NextMaterial share one transaction. The
                    ' parameter moves past the code only when that code was generated, because
                    ' every path where bMTCodeExists stays True and a material is reused has
                    ' already returned.
                    Main.BOS.BeginTrans()
                    .Store(New StoreRequest With {.IsImported = True, .DocLogComment = QuataVik.Core.GE.Resources.ImportedFromRSGE})
                    If bMTCodeExists OrElse bNextMTCode Then Main.BOS.Params().NextMaterial = .MTCode.NextDocNum(20)
                    Main.BOS.CommitTrans()
                End With
            Catch ex As Exception 'если при попытке записи материала вознникла ошибка - откатываем транзакцию и прерываем импорт документа
                Main.BOS.RollBackTrans()
                Throw New ASException(ex.Message)
            End Try
        End If
        Return RetValue
    End Function

    ''' <summary>
    ''' For VAT types "1" and "2", VAT is summed over rows with the VAT flag and a nonzero Summa.
    ''' For other types SummVAT is zero and Summ is the plain row total.
    ''' </summary>
    Private Sub CalcSummAndSummVAT(ByVal mMTInvoiceDoc As BusinessObjects.MTInvoiceGE)
        Dim newVATAmount As Decimal = 0
        Dim newAmount As Decimal = 0
        If mMTInvoiceDoc.VATType.Inlist("1", "2") Then
            For Each Row In mMTInvoiceDoc.MTList
                If Row.Summa <> 0 AndAlso Row.VAT = True Then
                    newVATAmount += Main.BOS.CS.CalcVATAmountByType(Row.Summa, mMTInvoiceDoc.VATType, 2)
                End If
                newAmount += Row.Summa
            Next
            mMTInvoiceDoc.SummVAT = newVATAmount
            mMTInvoiceDoc.Summ = newAmount
            ' Type "1" adds the VAT on top of the row total. For example, two VAT rows of 100 give
            ' Summ = 200 + SummVAT, where SummVAT = 2 × CalcVATAmountByType(100, "1", 2). Type "2"
            ' leaves Summ as the row total.
            If mMTInvoiceDoc.VATType = "1" Then
                mMTInvoiceDoc.Summ += mMTInvoiceDoc.SummVAT
            End If
        Else
            mMTInvoiceDoc.SummVAT = 0
            For Each Row In mMTInvoiceDoc.MTList
                newAmount += Row.Summa
            Next
            mMTInvoiceDoc.Summ = newAmount
        End If
    End Sub

    ''' <summary>
    ''' Compares every row with each later row. The first pair with an equal ItemCode but a
    ''' different ItemType, or a different Price or VAT flag, returns a formatted message naming
    ''' that code. The type conflict is checked before price and VAT. Exact duplicates pass, and an
    ''' empty string means no conflict.
    ''' </summary>
    Friend Function GetRepeatedCodeErrorMessage(ByVal MTInvoiceDocList As List(Of MTInvoiceRetail.MTInvoiceSpecificationRow)) As String
        Dim row1 As MTInvoiceRetail.MTInvoiceSpecificationRow
        Dim row2 As MTInvoiceRetail.MTInvoiceSpecificationRow
        Dim msg As String
        With MTInvoiceDocList
            For I = 0 To .Count - 1
                row1 = MTInvoiceDocList(I)
                For J = I + 1 To MTInvoiceDocList.Count - 1
                    row2 = MTInvoiceDocList(J)
                    If row1.ItemCode = row2.ItemCode Then
                        If row1.ItemType <> row2.ItemType Then
                            msg = String.Format(QuataVik.Core.GE.Resources.ListContainsRepeatedRowsWithDiffTypes, row2.ItemCode.Trim())
                            Return msg
                        ElseIf row1.Price <> row2.Price OrElse row1.VAT <> row2.VAT Then
                            msg = String.Format(QuataVik.Core.GE.Resources.ListContainsRepeatedRowsWithDiffPrices, row2.ItemCode.Trim())
                            Return msg
                        End If
                    End If
                Next J
            Next I
        End With
        Return ""
    End Function

#End Region

    ''' <summary>
    ''' Starts from the stored NextMaterial parameter and steps with NextDocNum(20) while the code
    ''' is taken, at most 100 times. After that the last code tried is returned even if it exists.
    ''' The parameter is not written back here; TryGetNewMaterial does that after storing.
    ''' </summary>
    Friend Function GetNextMaterialCode() As String
        Dim sCode As String = Main.BOS.Params.NextMaterial
        Dim itr As Integer = 100
        Do While (Main.BOS.CS().MaterialExists(sCode) AndAlso itr > 0)
            sCode = sCode.NextDocNum(20)
            itr -= 1
        Loop
        Return (sCode)
    End Function

    ''' <summary>
    ''' Same search for services, starting from NextService and checked with ServiceExists, also
    ''' capped at 100 steps.
    ''' </summary>
    Friend Function GetNextServiceCode() As String
        Dim sCode As String = Main.BOS.Params.NextService
        Dim itr As Integer = 100
        Do While (Main.BOS.CS().ServiceExists(sCode) AndAlso itr > 0)
            sCode = sCode.NextDocNum(20)
            itr -= 1
        Loop
        Return (sCode)
    End Function

    ''' <summary>
    ''' docT stays 0 when no type is chosen, and ExportTemplateBindingsFields treats 0 as every
    ''' document type.
    ''' </summary>
    Public Sub ExportTemplatesSubstitutions()
        Dim docT As DocumentType
        Dim Results As String
        Dim doc As DialogWindow
        doc = New DialogWindow(Nothing)
        With doc
            .Caption = QuataVik.Core.Resources.PrintTemplate
            .AddDropDownControl("DocType", QuataVik.Core.Resources.DocumentType, New DirectoriesInner.DocumentTypesDataView(False, "DOCUMENT", False, False), False, False, False, True, -1)
            doc.ShowDialog()
            ' GetValueOrDefault(True) counts a dialog with no result as confirmed.
            If doc.DialogResult.GetValueOrDefault(True) Then
                Dim strType As String = CStr(.Value("DocType"))
                ' The selected value is matched against the string form of each row's fType to
                ' recover the enum value, and the first match is used.
                If Not String.IsNullOrWhiteSpace(strType) Then docT = Main.BOS.Data.GetDocumentTypesDataProviderInnerDir(False, "DOCUMENT", False, False).Execute(Nothing).Where(Function(row As BusinessObjects.DirectoriesInner.DocumentTypesRow) row.fType.ToString = strType).Select(Function(row As BusinessObjects.DirectoriesInner.DocumentTypesRow) row.fType)(0)
                doc.Close()
                Dim Dlg As New Microsoft.Win32.SaveFileDialog()
                Dlg.DefaultExt = "*.txt"
                Dlg.Filter = "Text document|*.txt"
                Dlg.AddExtension = True
                Dlg.FileName = "TemplatesFields"
                Dlg.OverwritePrompt = True
                Dlg.Title = "Save file"
                Dlg.ValidateNames = True
                If Dlg.ShowDialog.Value Then
                    Results = Dlg.FileName
                    modDocumentWindow.ExportTemplateBindingsFields(Results, docT)
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Overwrites FileName as UTF-8. For each DocumentType value, or only DocType when it is
    ''' nonzero, it writes the atomic fields and then each table with its columns. Types without a
    ''' print wrapper are skipped. If the file cannot be written, a message box is shown and the
    ''' file is not opened; otherwise it is opened with the shell's default program at the end.
    ''' </summary>
    Public Sub ExportTemplateBindingsFields(ByVal FileName As String, ByVal DocType As BusinessObjects.DocumentType)
        Try
            Using sw As New IO.StreamWriter(FileName, False, Encoding.UTF8)
                For Each doc As BusinessObjects.DocumentType In [Enum].GetValues(GetType(BusinessObjects.DocumentType))
                    If DocType = 0 OrElse doc = DocType Then
                        Try
                            Dim PrintWrapper As Object = Main.BOS.CS().GetDocumentPrintWrapperByType(doc)
                            If Not IsNothing(PrintWrapper) Then
                                sw.Write(vbNewLine & "Document " & doc.ToString & vbTab & Main.BOS.CS().GetDocNameByType(doc) & vbNewLine)
                                Dim TB As New TemplateBinding
                                Dim PTS As PrintTemplatesSubstitution.PrintTemplateSubstition = TB.GetPrintSubstitution(PrintWrapper)
                                For Each sKeyVal In PTS.AtomicSubstitutions.Substitutions
                                    ' Each dot-separated segment of the key is converted by
                                    ' GetFieldName and rejoined. For example, "A.B" becomes
                                    ' GetFieldName("A") & "." & GetFieldName("B"), written after
                                    ' the raw key prefixed with "#".
                                    Dim aKeys As String() = Split(sKeyVal.Key, ".")
                                    Dim sKeys As String = GetFieldName(aKeys(0))
                                    For J As Integer = 1 To UBound(aKeys)
                                        sKeys &= "." & GetFieldName(aKeys(J))
                                    Next J
                                    sw.Write("#" & sKeyVal.Key & vbTab & vbTab & sKeys & vbNewLine)
                                Next sKeyVal

                                For Each sGridKeyVal In PTS.GridSubstitutions.Substitutions
                                    Dim Grid As PrintTemplatesSubstitution.PrintTemplateSubstitionGrid
                                    Dim sGridName As String = GetFieldName(sGridKeyVal.Key)
                                    ' Tables are written as "Table" lines, and each column as a
                                    ' "%" line with the table key prefix and a readable
                                    ' table.column name.
                                    sw.Write("Table " & sGridKeyVal.Key & vbTab & vbTab & sGridName & vbNewLine)
                                    Grid = sGridKeyVal.Value
                                    For Each Column In Grid.Columns
                                        sw.Write("%" & sGridKeyVal.Key & "." & Column.Key & vbTab & vbTab & sGridName & "." & GetFieldName(Column.Key) & vbNewLine)
                                    Next
                                Next sGridKeyVal
                                ' Flushing after each type keeps finished sections in the file
                                ' even if a later type fails.
                                sw.Flush()
                            End If
                        Catch ex As Exception
                            sw.Write("ERROR " & doc.ToString() & "  " & ex.Message & vbNewLine)
                        End Try
                    End If
                Next
                sw.Flush()
            End Using
        Catch ex As Exception
            QuataVik.Core.UI.MessageBox.Show(ex.Message)
            Exit Sub
        End Try
        System.Diagnostics.Process.Start(FileName)
    End Sub

End Module
