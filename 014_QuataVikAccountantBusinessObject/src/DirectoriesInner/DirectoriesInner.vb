' Builds fixed pick-lists (code and caption rows) for the accountant business objects: invoice
' types and forms, document states, cash-register and serial-port settings, material operations,
' expense methods and invoice row types. Each class overrides FillData from a base data provider,
' creates rows one at a time and passes each to the base AddRow, so the list order is the order of
' the AddRow calls. Flags passed to a constructor are stored in private fields and read only
' inside FillData, so a list's shape is fixed when the provider is created. Most codes and
' captions are constants or resource strings; only AvailableCOMPortsProvider reads live data from
' the machine.
Imports QuataVik.Accountant.BusinessObjects.Common
Namespace DirectoriesInner
    ''' <summary>
    ''' Lists tax invoice types by fixed numeric codes rather than positions: with both flags off
    ''' the list is two rows, coded 1 and 3; with the account-document flag on it grows to five
    ''' rows, coded 1, 3, 4, 5 and 7.
    ''' </summary>
    Public Class TaxInvoiceTypesDataProvider
        Inherits Core.DirectoriesInner.fCodefCaptionPairsDataProvider
        ''' <summary>
        ''' When True, rows 1 and 3 take their short captions; the account-document rows ignore this
        ''' flag.
        ''' </summary>
        Private MybShowShortName As Boolean
        ''' <summary>
        ''' When True, FillData appends the rows coded 4, 5 and 7 after the two basic rows.
        ''' </summary>
        Private MybShowAccDoc As Boolean
        ''' <summary>
        ''' Both options default to False, so New(BOS) alone gives the two-row list with the long
        ''' tax-account captions.
        ''' </summary>
        Friend Sub New(ByVal BOS As BusinessObjectsServer, Optional ByVal bShowShortName As Boolean = False,
                  Optional ByVal bShowAccDoc As Boolean = False)
            MyBase.New(BOS)
            Me.MybShowShortName = bShowShortName
            Me.MybShowAccDoc = bShowAccDoc
        End Sub

        Protected Overrides Sub FillData(ByVal Callback As Core.RowProcessedCallback, ByRef TS() As Byte)
            Dim MyNewRow As New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyNewRow.fCode = 1
            ' The short caption comes from Resources.Resources and the long one from
            ' Core.Resources, so the two captions live in different resource classes.
            MyNewRow.fCaption = If(MybShowShortName, Resources.Resources.Goods, Core.Resources.TaxAccountOfGoods)
            MyBase.AddRow(MyNewRow)

            MyNewRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyNewRow.fCode = 3
            MyNewRow.fCaption = If(MybShowShortName, Core.Resources.Services, Core.Resources.TaxAccountOfServices)
            MyBase.AddRow(MyNewRow)

            If Me.MybShowAccDoc Then
                MyNewRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
                MyNewRow.fCode = 4
                ' The caption is built by concatenation: the account-document text, then the goods
                ' caption in parentheses, with no space inserted between them.
                MyNewRow.fCaption = Resources.Resources.TaxInvTypeAccDoc & "(" & Resources.Resources.Goods & ")"
                MyBase.AddRow(MyNewRow)

                MyNewRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
                MyNewRow.fCode = 5
                ' Same pattern as code 4, but with the services caption from Core.Resources inside
                ' the parentheses.
                MyNewRow.fCaption = Resources.Resources.TaxInvTypeAccDoc & "(" & Core.Resources.Services & ")"
                MyBase.AddRow(MyNewRow)

                MyNewRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
                MyNewRow.fCode = 7
                MyNewRow.fCaption = Resources.Resources.CorrectionInvoice
                MyBase.AddRow(MyNewRow)
            End If

        End Sub
    End Class

    ''' <summary>
    ''' Lists three invoice forms coded 1, 2 and 3. There are no options, so every call yields the
    ''' same list.
    ''' </summary>
    Public Class TaxInvoiceFormsDataProvider
        Inherits Core.DirectoriesInner.fCodefCaptionPairsDataProvider

        Friend Sub New(ByVal BOS As BusinessObjectsServer)
            MyBase.New(BOS)
        End Sub

        Protected Overrides Sub FillData(ByVal Callback As Core.RowProcessedCallback, ByRef TS() As Byte)
            Dim MyNewRow As New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyNewRow.fCode = 1
            MyNewRow.fCaption = Core.Resources.InvFormSpecial
            MyBase.AddRow(MyNewRow)

            MyNewRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyNewRow.fCode = 2
            MyNewRow.fCaption = Core.Resources.InvFormFromTaxPayer
            MyBase.AddRow(MyNewRow)

            MyNewRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyNewRow.fCode = 3
            MyNewRow.fCaption = Resources.Resources.InvFormFromSupplier
            MyBase.AddRow(MyNewRow)
        End Sub
    End Class

    ''' <summary>
    ''' Builds the document-state list in a fixed order: the combined draft-or-processed state, then
    ''' draft, then processed, then deleted. Each row is guarded by its own flag.
    ''' </summary>
    Public Class DocumentStatesTypesDataProvider
        Inherits DocumentStatesPairsDataProvider
        ''' <summary>
        ''' Off by default; only when it is set does the list include the deleted state.
        ''' </summary>
        Private mIsIncludeDeleted As Boolean
        ''' <summary>
        ''' On by default; also makes the combined draft-or-processed row appear.
        ''' </summary>
        Private mIsIncludeProcessed As Boolean
        ''' <summary>
        ''' On by default; also makes the combined draft-or-processed row appear.
        ''' </summary>
        Private mIsIncludeDraft As Boolean

        ''' <summary>
        ''' Създава обекта
        ''' </summary>
        ''' <param name="BOS">Ссылка към обекта обслужващ заявката</param>
        ''' <param name="IsIncludeDeleted">При True включва Недействителен код</param>
        Friend Sub New(ByVal BOS As BusinessObjectsServer, Optional IsIncludeDeleted As Boolean = False,
            Optional IsIncludeProcessed As Boolean = True, Optional IsIncludeDraft As Boolean = True)
            MyBase.New(BOS)
            mIsIncludeDeleted = IsIncludeDeleted
            mIsIncludeProcessed = IsIncludeProcessed
            mIsIncludeDraft = IsIncludeDraft
        End Sub

        ''' <summary>
        ''' Създава се таблица на數вки редове
        ''' </summary>
        Protected Overrides Sub FillData(ByVal callback As QuataVik.Core.RowProcessedCallback, ByRef TS As Byte())

            Dim MyNewrow As DocumentStatesRow
            ' The combined row is added when at least one of draft or processed is included. With
            ' the defaults (deleted False, processed True, draft True), the list is the combined
            ' row, then "1", then "2". With only deleted set, the list is just "3".
            If mIsIncludeProcessed OrElse mIsIncludeDraft Then
                MyNewrow = New DocumentStatesRow
                ' This row uses the same DocumentStates constant for both fCode and fState, while
                ' the other rows pair a literal digit string with a state constant.
                MyNewrow.fCode = Core.DocumentStates.DraftOrProcessedState
                MyNewrow.fState = Core.DocumentStates.DraftOrProcessedState
                MyNewrow.fComment = Core.Resources.DraftOrProcessed
                MyBase.AddRow(MyNewrow)
            End If

            ' Проекти
            If mIsIncludeDraft Then
                MyNewrow = New DocumentStatesRow
                MyNewrow.fCode = "1"
                MyNewrow.fState = Core.DocumentStates.DraftState
                MyNewrow.fComment = Core.Resources.Draft
                MyBase.AddRow(MyNewrow)
            End If

            '   Обработени
            If mIsIncludeProcessed Then
                MyNewrow = New DocumentStatesRow
                MyNewrow.fCode = "2"
                MyNewrow.fState = Core.DocumentStates.ProcessedState
                MyNewrow.fComment = Core.Resources.Processed
                MyBase.AddRow(MyNewrow)
            End If

            ' Deleted comes last and is added only on request, so default lists never offer it.
            If mIsIncludeDeleted Then
                'Изтрити (анулирани)
                MyNewrow = New DocumentStatesRow
                MyNewrow.fCode = "3"
                MyNewrow.fState = Core.DocumentStates.DeletedState
                MyNewrow.fComment = Core.Resources.DeletedState
                MyBase.AddRow(MyNewrow)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Режиими на печат на касовият апарат (Само за Daisy)
    ''' </summary>
    Public Class ECRPrintModesProvider
        Inherits Core.DirectoriesInner.fCodefCaptionPairsDataProvider
        Friend Sub New(ByVal BOS As BusinessObjectsServer)
            MyBase.New(BOS)
        End Sub

        ''' <summary>
        ''' Two print modes coded "1" and "2"; the second takes its caption from the shared goods
        ''' resource.
        ''' </summary>
        Protected Overrides Sub FillData(ByVal Callback As QuataVik.Core.RowProcessedCallback, ByRef TS() As Byte)
            Dim MyNewRow As New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyNewRow.fCode = "1"
            MyNewRow.fCaption = Core.Resources.Simple
            MyBase.AddRow(MyNewRow)

            MyNewRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyNewRow.fCode = "2"
            MyNewRow.fCaption = Resources.Resources.Goods
            MyBase.AddRow(MyNewRow)
        End Sub
    End Class

    ''' <summary>
    ''' Offers two choices coded "1" and "2", captioned with the code and group-code resources.
    ''' </summary>
    Public Class ASECRCheckItemCodesProvider
        Inherits Core.DirectoriesInner.fCodefCaptionPairsDataProvider
        Friend Sub New(ByVal BOS As BusinessObjectsServer)
            MyBase.New(BOS)
        End Sub

        Protected Overrides Sub FillData(ByVal Callback As QuataVik.Core.RowProcessedCallback, ByRef TS() As Byte)
            Dim MyNewRow As New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyNewRow.fCode = "1"
            MyNewRow.fCaption = Core.Resources.Code
            MyBase.AddRow(MyNewRow)

            MyNewRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyNewRow.fCode = "2"
            MyNewRow.fCaption = Core.Resources.GroupsCode
            MyBase.AddRow(MyNewRow)
        End Sub

    End Class

    Public Class ASECRCheckItemNamesProvider
        Inherits Core.DirectoriesInner.fCodefCaptionPairsDataProvider
        Friend Sub New(ByVal BOS As BusinessObjectsServer)
            MyBase.New(BOS)
        End Sub

        ''' <summary>
        ''' Four choices coded "1" to "4": the short and full names from Core.Resources, then two
        ''' captions from Resources.Resources.
        ''' </summary>
        Protected Overrides Sub FillData(ByVal Callback As QuataVik.Core.RowProcessedCallback, ByRef TS() As Byte)
            Dim MyNewRow As New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyNewRow.fCode = "1"
            MyNewRow.fCaption = Core.Resources.Name
            MyBase.AddRow(MyNewRow)

            MyNewRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyNewRow.fCode = "2"
            MyNewRow.fCaption = Core.Resources.FullCaption
            MyBase.AddRow(MyNewRow)

            MyNewRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyNewRow.fCode = "3"
            MyNewRow.fCaption = Resources.Resources.MTDescription
            MyBase.AddRow(MyNewRow)

            MyNewRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyNewRow.fCode = "4"
            MyNewRow.fCaption = Resources.Resources.MTGroupsName
            MyBase.AddRow(MyNewRow)
        End Sub

    End Class

    'RSGE
    ''' <summary>
    ''' Има ли в РС ГЕ номенклатура - РС ГЕ номенклатура
    ''' </summary>
    ''' <remarks>              
    '''  {1}{Номенклатурен №}
    '''  {2}{Баркод}
    ''' </remarks>
    Public Class RSGEExportAsMaterialCodesProvider
        Inherits Core.DirectoriesInner.fCodefCaptionPairsDataProvider

        Friend Sub New(ByVal BOS As BusinessObjectsServer)
            MyBase.New(BOS)
        End Sub

        ''' <summary>
        ''' Two choices, code ("1") or barcode ("2"), as listed in the class remarks.
        ''' </summary>
        Protected Overrides Sub FillData(ByVal Callback As QuataVik.Core.RowProcessedCallback, ByRef TS() As Byte)
            Dim MyNewRow As New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyNewRow.fCode = "1"
            MyNewRow.fCaption = Core.Resources.Code
            MyBase.AddRow(MyNewRow)

            MyNewRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyNewRow.fCode = "2"
            MyNewRow.fCaption = Core.Resources.BarCode
            MyBase.AddRow(MyNewRow)
        End Sub
    End Class

    ''' <summary>
    ''' Кои имена да се изнсят в продукта при експорта на РС ГЕ номенклатура
    ''' </summary>
    ''' <remarks>                    
    '''     {1}{Наименование}
    ''' </remarks>
    Public Class RSGEExportAsMaterialNamesProvider
        Inherits Core.DirectoriesInner.fCodefCaptionPairsDataProvider

        Friend Sub New(ByVal BOS As BusinessObjectsServer)
            MyBase.New(BOS)
        End Sub

        ''' <summary>
        ''' Two name choices coded "1" and "2"; the class remarks list only the first of them.
        ''' </summary>
        Protected Overrides Sub FillData(ByVal Callback As QuataVik.Core.RowProcessedCallback, ByRef TS() As Byte)
            Dim MyNewRow As New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyNewRow.fCode = "1"
            MyNewRow.fCaption = Core.Resources.Name
            MyBase.AddRow(MyNewRow)

            MyNewRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyNewRow.fCode = "2"
            MyNewRow.fCaption = Core.Resources.FullCaption
            MyBase.AddRow(MyNewRow)
        End Sub
    End Class

    ''' <summary>
    ''' The captions are literal strings rather than resources, so they stay the same in every
    ''' localization. The constructor is Public, while most providers here use Friend.
    ''' </summary>
    Public Class ECRTypesDataProvider
        Inherits Core.DirectoriesInner.fCodefCaptionPairsDataProvider

        Public Sub New(ByVal BOS As BusinessObjectsServer)
            MyBase.New(BOS)
        End Sub

        Protected Overrides Sub FillData(ByVal Callback As QuataVik.Core.RowProcessedCallback, ByRef TS() As Byte)
            Dim MyNewRow As New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyNewRow.fCode = "1"
            MyNewRow.fCaption = "Daisy"
            MyBase.AddRow(MyNewRow)

            MyNewRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyNewRow.fCode = "2"
            MyNewRow.fCaption = "Datecs"
            MyBase.AddRow(MyNewRow)
        End Sub
    End Class

    ''' <summary>
    ''' Динамично свързан списък от текущо налични на компютъра COM портове
    ''' </summary>
    Public Class AvailableCOMPortsProvider
        Inherits Core.DirectoriesInner.fCodefCaptionPairsDataProvider

        Friend Sub New(ByVal BOS As BusinessObjectsServer)
            MyBase.New(BOS)
        End Sub

        ''' <summary>
        ''' Създава се таблица на съвки редове
        ''' </summary>
        Protected Overrides Sub FillData(ByVal Callback As QuataVik.Core.RowProcessedCallback, ByRef TS() As Byte)
            Dim MyRow As New Core.DirectoriesInner.fCodefCaptionPairsRow
            Try
                ' Ports are read from My.Computer.Ports.SerialPortNames on every FillData call, so
                ' the list reflects the ports present at that moment. Each port name becomes fCode
                ' and no caption is set. If there are no ports, the list is empty and no error is
                ' raised.
                For Each ItemCOM As String In My.Computer.Ports.SerialPortNames
                    MyRow = New Core.DirectoriesInner.fCodefCaptionPairsRow()
                    MyRow.fCode = ItemCOM
                    MyBase.AddRow(MyRow)
                Next
            Catch ex As Exception
                ' Any failure while enumerating or adding is rethrown as Core.ASException, keeping
                ' the original message and the exception as inner.
                Throw New Core.ASException(ex.Message, ex)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Sixteen baud rates, from "110" up to "256000" in ascending order. Each is stored as a string
    ''' in fCode with no caption.
    ''' </summary>
    Public Class BaudRatesProvider
        Inherits Core.DirectoriesInner.fCodefCaptionPairsDataProvider

        Friend Sub New(ByVal BOS As BusinessObjectsServer)
            MyBase.New(BOS)
        End Sub

        ''' <summary>
        ''' Създава се таблица на съвки редове
        ''' </summary>
        Protected Overrides Sub FillData(ByVal Callback As QuataVik.Core.RowProcessedCallback, ByRef TS() As Byte)
            Dim MyRow As New Core.DirectoriesInner.fCodefCaptionPairsRow

            ' Only fCode is set on these rows, so the code itself is what a list shows.
            MyRow.fCode = "110"
            MyBase.AddRow(MyRow)

            MyRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyRow.fCode = "300"
            MyBase.AddRow(MyRow)

            MyRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyRow.fCode = "600"
            MyBase.AddRow(MyRow)

            MyRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyRow.fCode = "1200"
            MyBase.AddRow(MyRow)

            MyRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyRow.fCode = "2400"
            MyBase.AddRow(MyRow)

            MyRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyRow.fCode = "4800"
            MyBase.AddRow(MyRow)

            MyRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyRow.fCode = "9600"
            MyBase.AddRow(MyRow)

            MyRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyRow.fCode = "14400"
            MyBase.AddRow(MyRow)

            MyRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyRow.fCode = "19200"
            MyBase.AddRow(MyRow)

            MyRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyRow.fCode = "28800"
            MyBase.AddRow(MyRow)

            MyRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyRow.fCode = "38400"
            MyBase.AddRow(MyRow)

            MyRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyRow.fCode = "56000"
            MyBase.AddRow(MyRow)

            MyRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyRow.fCode = "57600"
            MyBase.AddRow(MyRow)

            MyRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyRow.fCode = "115200"
            MyBase.AddRow(MyRow)

            MyRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyRow.fCode = "128000"
            MyBase.AddRow(MyRow)

            MyRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyRow.fCode = "256000"
            MyBase.AddRow(MyRow)
        End Sub
    End Class

    ''' <summary>
    ''' Five data-bit values, "4" through "8", as strings in fCode with no caption.
    ''' </summary>
    Public Class DataBitesProvider
        Inherits Core.DirectoriesInner.fCodefCaptionPairsDataProvider

        Friend Sub New(ByVal BOS As BusinessObjectsServer)
            MyBase.New(BOS)
        End Sub

        ''' <summary>
        ''' Създава се таблица на съвки редове
        ''' </summary>
        Protected Overrides Sub FillData(ByVal Callback As QuataVik.Core.RowProcessedCallback, ByRef TS() As Byte)
            Dim MyRow As New Core.DirectoriesInner.fCodefCaptionPairsRow

            MyRow.fCode = "4"
            MyBase.AddRow(MyRow)

            MyRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyRow.fCode = "5"
            MyBase.AddRow(MyRow)

            MyRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyRow.fCode = "6"
            MyBase.AddRow(MyRow)

            MyRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyRow.fCode = "7"
            MyBase.AddRow(MyRow)

            MyRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyRow.fCode = "8"
            MyBase.AddRow(MyRow)
        End Sub
    End Class

    ''' <summary>
    ''' Five parity entries whose numeric fCode values 0 to 4 follow the order of the literal
    ''' English captions. Unlike most lists here, the codes are assigned as numbers, not strings.
    ''' </summary>
    Public Class ParitiesProvider
        Inherits Core.DirectoriesInner.fCodefCaptionPairsDataProvider

        Friend Sub New(ByVal BOS As BusinessObjectsServer)
            MyBase.New(BOS)
        End Sub

        ''' <summary>
        ''' Създава се таблица на съвки редове
        ''' </summary>
        Protected Overrides Sub FillData(ByVal Callback As QuataVik.Core.RowProcessedCallback, ByRef TS() As Byte)
            Dim MyRow As New Core.DirectoriesInner.fCodefCaptionPairsRow

            MyRow.fCode = 0
            MyRow.fCaption = "NO"
            MyBase.AddRow(MyRow)

            MyRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyRow.fCode = 1
            MyRow.fCaption = "ODD"
            MyBase.AddRow(MyRow)

            MyRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyRow.fCode = 2
            MyRow.fCaption = "EVEN"
            MyBase.AddRow(MyRow)

            MyRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyRow.fCode = 3
            MyRow.fCaption = "MARK"
            MyBase.AddRow(MyRow)

            MyRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyRow.fCode = 4
            MyRow.fCaption = "SPACE"
            MyBase.AddRow(MyRow)
        End Sub
    End Class

    ''' <summary>
    ''' Three stop-bit values with no caption. They are kept as strings, so "1.5" is stored exactly
    ''' as written.
    ''' </summary>
    Public Class StopBitesProvider
        Inherits Core.DirectoriesInner.fCodefCaptionPairsDataProvider

        Friend Sub New(ByVal BOS As BusinessObjectsServer)
            MyBase.New(BOS)
        End Sub

        ''' <summary>
        ''' Създава се таблица на съвки редове
        ''' </summary>
        Protected Overrides Sub FillData(ByVal Callback As QuataVik.Core.RowProcessedCallback, ByRef TS() As Byte)
            Dim MyRow As New Core.DirectoriesInner.fCodefCaptionPairsRow

            MyRow.fCode = "1"
            MyBase.AddRow(MyRow)

            MyRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyRow.fCode = "1.5"
            MyBase.AddRow(MyRow)

            MyRow = New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyRow.fCode = "2"
            MyBase.AddRow(MyRow)
        End Sub
    End Class

    ''' <summary>
    ''' Material operation types keyed by one-letter codes. By default fifteen operations are
    ''' listed; for the sales-journal report only realization, retail realization and return (R, T,
    ''' V) are listed.
    ''' </summary>
    Public Class MTOperationsDataProvider
        Inherits Core.DirectoriesInner.fCodefCaptionPairsDataProvider
        ''' <summary>
        ''' Set once in the constructor; False gives the full list, True the three-row sales subset.
        ''' </summary>
        Private MybForSalesJornal As Boolean

        Friend Sub New(ByVal BOS As BusinessObjectsServer, Optional ByVal bForSalesJornalRep As Boolean = False)
            MyBase.New(BOS)
            Me.MybForSalesJornal = bForSalesJornalRep
        End Sub

        Protected Overrides Sub FillData(ByVal Callback As Core.RowProcessedCallback, ByRef TS() As Byte)

            ' Both branches add R, T and V with the same captions, so those three codes look
            ' identical in either list.
            If Not MybForSalesJornal Then
                AddRowInMTOperations("E",
                                     Resources.Resources.MatOperExpense)
                AddRowInMTOperations("I",
                                     Resources.Resources.MatOperInput)
                AddRowInMTOperations("A",
                                     Resources.Resources.MatOperInputRem)
                AddRowInMTOperations("O",
                                     Core.Resources.DocMTOverheadExpShort)
                AddRowInMTOperations("B",
                                     Resources.Resources.MatOperCustomsClearance)
                AddRowInMTOperations("M",
                                     Resources.Resources.MatOperMovement)
                AddRowInMTOperations("R",
                                     Resources.Resources.MatOperRealization)
                AddRowInMTOperations("T",
                                     Resources.Resources.MatOperRealizationRetail)
                AddRowInMTOperations("V",
                                     Resources.Resources.MatOperReturn)
                ' Return to supplier (W) takes its caption from a document resource rather than a
                ' MatOper resource, unlike its neighbours.
                AddRowInMTOperations("W", Resources.Resources.DocMTReturnToSupplier)

                AddRowInMTOperations("P",
                                     Resources.Resources.MatOperRevaluation)
                AddRowInMTOperations("F",
                                    Resources.Resources.MTVATCorrectionDoc)

                AddRowInMTOperations("K",
                          Resources.Resources.DocMTComplectationShort)

                AddRowInMTOperations("D",
                     Resources.Resources.DocMTDeComplectationShort)
                AddRowInMTOperations("Q",
                     Resources.Resources.DocQWExploitShort)
            Else
                AddRowInMTOperations("R",
                                    Resources.Resources.MatOperRealization)
                AddRowInMTOperations("T",
                                     Resources.Resources.MatOperRealizationRetail)
                AddRowInMTOperations("V",
                                     Resources.Resources.MatOperReturn)
            End If
        End Sub

        ''' <summary>
        ''' Builds one row from a code and caption and adds it, keeping each entry in FillData to a
        ''' single call.
        ''' </summary>
        Private Sub AddRowInMTOperations(ByVal TypeCode As String, ByVal Caption As String)
            Dim MyNewRow As New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyNewRow.fCode = TypeCode
            MyNewRow.fCaption = Caption
            MyBase.AddRow(MyNewRow)
        End Sub
    End Class

    ''' <summary>
    ''' Five expense methods coded "1" to "5", in the order the resources are added.
    ''' </summary>
    Public Class MTExpenseMethodsDataProvider
        Inherits Core.DirectoriesInner.fCodefCaptionPairsDataProvider

        Friend Sub New(ByVal BOS As BusinessObjectsServer)
            MyBase.New(BOS)
        End Sub

        Protected Overrides Sub FillData(ByVal Callback As Core.RowProcessedCallback, ByRef TS() As Byte)
            AddRowInMTExpenseMethods("1",
                                     Resources.Resources.MTExpenseMethodIdentFIFO)
            AddRowInMTExpenseMethods("2",
                                     Resources.Resources.MTExpenseMethodIdentLIFO)
            AddRowInMTExpenseMethods("3",
                                     Resources.Resources.MTExpenseMethodFIFO)
            AddRowInMTExpenseMethods("4",
                                     Resources.Resources.MTExpenseMethodLIFO)
            AddRowInMTExpenseMethods("5",
                                     Resources.Resources.MTExpenseMethodAverage)
        End Sub

        ''' <summary>
        ''' Same one-call helper as in MTOperationsDataProvider, kept private to this class.
        ''' </summary>
        Private Sub AddRowInMTExpenseMethods(ByVal TypeCode As String, ByVal Caption As String)
            Dim MyNewRow As New Core.DirectoriesInner.fCodefCaptionPairsRow
            MyNewRow.fCode = TypeCode
            MyNewRow.fCaption = Caption
            MyBase.AddRow(MyNewRow)
        End Sub
    End Class

    ''' <summary>
    ''' Builds invoice row types on the Code/Caption base rather than the fCode/fCaption one. Rows
    ''' appear according to the invoice type given to the constructor, which defaults to Invoice.
    ''' </summary>
    Public Class InvoiceRowTypesDataProvider
        Inherits Core.DirectoriesInner.CodeCaptionPairsDataProvider
        Private mInvType As CommonConst.InvoiceTypes

        Friend Sub New(ByVal BOS As BusinessObjectsServer, Optional InvType As CommonConst.InvoiceTypes = CommonConst.InvoiceTypes.Invoice)
            MyBase.New(BOS)
            mInvType = InvType
        End Sub

        ''' <summary>
        ''' Създава се таблица на съвки редове
        ''' </summary>
        Protected Overrides Sub FillData(ByVal Callback As Core.RowProcessedCallback, ByRef TS() As Byte)
            Dim MyRow As Core.DirectoriesInner.CodeCaptionPairsRow
            MyRow = New Core.DirectoriesInner.CodeCaptionPairsRow
            ' The material-value row is added for every invoice type.
            MyRow.Code = 1
            MyRow.Caption = Resources.Resources.MaterialValue
            MyBase.AddRow(MyRow)

            ' Only ReturnFromCustomer drops the service row; every other type gets code 2.
            If mInvType <> CommonConst.InvoiceTypes.ReturnFromCustomer Then
                MyRow = New Core.DirectoriesInner.CodeCaptionPairsRow
                MyRow.Code = 2
                MyRow.Caption = Core.Resources.Service
                MyBase.AddRow(MyRow)
            End If

            ' The fixed-assets row is added only when the invoice type's integer value is 1, 3 or
            ' 4, checked with Core.StringExtension.Inlist. For example, a type that is not
            ' ReturnFromCustomer and has value 2 gives rows 1 and 2 only.
            If Core.StringExtension.Inlist(CInt(mInvType), {1, 4, 3}) Then
                MyRow = New Core.DirectoriesInner.CodeCaptionPairsRow
                MyRow.Code = 3
                MyRow.Caption = Resources.Resources.FixedAssets
                MyBase.AddRow(MyRow)
            End If
        End Sub
    End Class

End Namespace
