' Provides the edit form for a service record. ConstructUI builds the labelled editors. The new,
' edit and view modes copy the Service object's fields into those editors, and FillDocument copies
' them back before the base window stores the record. Prices are loaded separately from price-list
' rows, and their group stays collapsed until a mode shows it. After a store, AfterStore advances
' the next service code for new records, writes a history entry and updates the matching list
' panel.
Imports System.Windows
Imports System.Windows.Controls
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.Directories
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.LayoutControl


Public Class ServiceDocumentWindow
    Inherits PODocumentWindow(Of Service)

    ''' <summary>
    ''' Rebuilds Doc from storage using the current ServID, replacing the in-memory object with a
    ''' freshly loaded one.
    ''' </summary>
    Protected Overrides Sub ReLoadPersistableObject()
        Doc = New Service(BOS, Doc.ServID, False, True)
    End Sub

    Protected Overrides ReadOnly Property Caption() As String
        Get
            Return QuataVik.Core.Resources.Service
        End Get
    End Property

    Public Overrides ReadOnly Property HelpID() As String
        Get
            Return "Accounting_Lists_Services"
        End Get
    End Property


    ''' <summary>
    ''' WithEvents is used only on the three editors whose events are handled below: the code's
    ''' magic button, caption changes and currency changes.
    ''' </summary>
    Private WithEvents BE_Code As ButtonEditExt
    Private WithEvents TE_Caption As TextEditExt
    Private TE_FullCaption As TextEditExt
    Private DD_Unit As DropDownControl
    Private DD_SyntAcc As DropDownControl
    ''' <summary>
    ''' Holds the four price editors so that EnabledPrices can show or collapse them together.
    ''' </summary>
    Private lgPrices As LayoutGroup
    Private CE_Price As PopupCalcEditExt
    Private CE_RetailPrice As PopupCalcEditExt
    Private WithEvents DD_CurrCode As DropDownControl
    Private CE_CurrPrice As PopupCalcEditExt
    Private TE_BarCode As TextEditExt
    Private CEC_VAT As CheckEditExt

    Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()

        ' The code editor is 20 characters wide and offers a magic button that refills it with the
        ' next number. Its trim handler is attached with AddHandler because it lives in a shared
        ' module.
        BE_Code = AddButtonEditControl(Nothing, QuataVik.Core.Resources.Code, True, 20S, 1S, HorizontalAlignment.Left)
        BE_Code.AllowMagicButton = True
        BE_Code.MagicToolTip = QuataVik.Core.Resources.CodeNextNumbers
        AddHandler BE_Code.EditValueChanged, AddressOf QuataVik.Core.UI.CommonEventHandlers.TrimEditValueChanged
        TE_Caption = AddStringControl(Nothing, QuataVik.Core.Resources.Name, True, 200S, HorizontalAlignment.Stretch)
        TE_FullCaption = AddStringControl(Nothing, QuataVik.Core.Resources.FullCaption, False, 255S, HorizontalAlignment.Stretch)
        DD_Unit = AddDropDownControl(Nothing, QuataVik.Accountant.BusinessObjects.Resources.Resources.QntUnit, True, New Directories.QntUnitsDataView(),
                                     True, HorizontalAlignment.Stretch)

        DD_SyntAcc = AddDropDownControl(Nothing, QuataVik.Core.Resources.Account, False, New Directories.ChartOfAccountsListDataView(),
                                        False, HorizontalAlignment.Stretch)
        ' The price editors are added into lgPrices rather than the root layout, so collapsing
        ' that group hides all of them at once.
        lgPrices = AddLayoutGroup(Nothing, LayoutGroupView.Group, Orientation.Vertical)
        CE_Price = AddNumericControl(lgPrices, QuataVik.Accountant.BusinessObjects.Resources.Resources.WholeSalePriceWithNCC, False, 18S, 4S, False, True)
        CE_RetailPrice = AddNumericControl(lgPrices, QuataVik.Accountant.BusinessObjects.Resources.Resources.RetailSalePriceWithNCC, False, 18S, 4S, False, True)
        DD_CurrCode = AddDropDownControl(lgPrices, QuataVik.Core.Resources.Currency, False, New QuataVik.Core.UI.Directories.CurrencyDataView(True), False, HorizontalAlignment.Stretch)
        CE_CurrPrice = AddNumericControl(lgPrices, QuataVik.Accountant.BusinessObjects.Resources.Resources.WholeSalePriceWithCurrency, False, 18S, 4S, False, True)
        TE_BarCode = AddStringControl(Nothing, QuataVik.Core.Resources.BarCode + " (F2)", False, 20S, HorizontalAlignment.Stretch)
        CEC_VAT = AddBooleanControl(Nothing, QuataVik.Core.Resources.OptionsVAT, HorizontalAlignment.Left, False)

        ' Prices start hidden. Only OnNew, OnNewAfterSave and a successful LoadPricesFromDb make
        ' them visible again.
        EnabledPrices(False)
        ' Extension fields defined in metadata under "Service" are added after the fixed editors,
        ' both inline and as tabs.
        Dim serviceExtDef As QuataVik.Core.MetaData.DocumentExtensionDefinition = BOS.MetaDataInfo.GetDocumentExtensionDefinition("Service")
        ConstructExtensionUI(serviceExtDef)
        ConstructExtensionTabedUI(serviceExtDef, Nothing)
        ' RestoreSettings is called only after RegistryKey is assigned, so it runs with the
        ' "Service" key in place.
        RegistryKey = "Service"
        RestoreSettings(620, 350)
    End Sub

    Protected Overrides Sub OnNew()
        MyBase.OnNew()
        ' The controls are filled from the fresh Doc first, and then the code is overwritten with
        ' the next number from the parameters.
        LoadDataToControls()
        SetNextDocumentNumber()
        ' Each price editor is set only for a nonzero value, so a zero leaves the editor at its
        ' default. The currency code is copied only when a currency price exists.
        With Doc
            If .RetailPrice <> 0 Then
                CE_RetailPrice.EditValue = .RetailPrice
            End If
            If .Price <> 0 Then
                CE_Price.EditValue = .Price
            End If
            If .CurrPrice <> 0 Then
                CE_CurrPrice.EditValue = .CurrPrice
                DD_CurrCode.Code = .CurrCode
            End If
        End With
        EnabledPrices(True)
        SetExtensionDefaultValues()
    End Sub

    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()
        LoadDataToControls()
        ' The code is locked once the record exists, so focus goes to the caption instead.
        BE_Code.IsReadOnly = True
        SetFocusOnActivation = TE_Caption
        ' Prices come from price-list rows rather than from Doc. The price group appears only if
        ' that lookup returns True.
        LoadPricesFromDb()
        Dim rec As String = ""
        ' For code "S-01" and caption "Repair", the entry reads: the service label, then "S-01 -
        ' Repair", then the current date and time in brackets.
        rec = QuataVik.Core.Resources.Service & " " & Doc.ServCode & " - " & Doc.Caption & " [" _
                & Date.Now & "]"
        modDocumentWindow.WriteDirectoryItemInHistory(HistoryItemTypes.Service, Doc.ServID, rec, rec)
    End Sub

    ''' <summary>
    ''' F2 jumps to the bar code editor, matching the "(F2)" hint in its label. It does nothing in
    ''' view mode, where that editor is read-only.
    ''' </summary>
    Protected Overrides Sub OnF2()
        If TE_BarCode.IsReadOnly = False Then
            SetFocus(TE_BarCode)
        End If
    End Sub


    Private Sub LoadPricesFromDb()
        Dim prices As New List(Of PriceListsRow)
        ' The lookup fills the list and returns a flag. When the flag is False, nothing is loaded
        ' and the group keeps its current visibility.
        If BOS.CS.IsAloneOrAbsentPricesByDate(True, Doc.ServID, prices) Then
            For Each item In prices
                ' Each row's Type picks the editor: "1" for wholesale, "2" for retail, "3" for the
                ' currency price with its code. Other types are ignored, and a later row of the
                ' same type overwrites an earlier one.
                If item.Type = "2" Then
                    CE_RetailPrice.EditValue = item.Price
                ElseIf item.Type = "1" Then
                    CE_Price.EditValue = item.Price
                ElseIf item.Type = "3" Then
                    CE_CurrPrice.EditValue = item.Price
                    DD_CurrCode.Code = item.CurrCode
                End If
            Next
            EnabledPrices(True)
        End If
    End Sub

    ''' <summary>
    ''' Doc is replaced before the base call runs. Only the code and the two captions are cleared
    ''' here; unit, account, VAT, bar code and prices are not reset by this method.
    ''' </summary>
    Protected Overrides Sub OnNewAfterSave()
        Doc = New Service(BOS)
        MyBase.OnNewAfterSave()
        ' Reads NextService, which AfterStore advances when a new record is stored.
        SetNextDocumentNumber()
        BE_Code.IsReadOnly = False
        TE_Caption.EditValue = ""
        TE_FullCaption.EditValue = ""
        EnabledPrices(True)
        SetExtensionDefaultValues()
    End Sub

    Protected Overrides Sub OnView()
        MyBase.OnView()
        LoadDataToControls()
        ' View mode locks every fixed editor, and extension editors are locked separately.
        BE_Code.IsReadOnly = True
        TE_Caption.IsReadOnly = True
        TE_FullCaption.IsReadOnly = True
        DD_Unit.IsReadOnly = True
        DD_SyntAcc.IsReadOnly = True
        CEC_VAT.IsReadOnly = True
        CE_RetailPrice.IsReadOnly = True
        CE_Price.IsReadOnly = True
        TE_BarCode.IsReadOnly = True
        CE_CurrPrice.IsReadOnly = True
        DD_CurrCode.IsReadOnly = True
        ' Prices are loaded after the locks. LoadPricesFromDb never changes IsReadOnly, so the
        ' price editors stay locked.
        LoadPricesFromDb()
        If Doc.HasExtension Then SetExtensionUIReadOnly(True)
    End Sub

    ''' <summary>
    ''' Copies the fields shared by all modes. Prices are left to OnNew or LoadPricesFromDb.
    ''' </summary>
    Private Sub LoadDataToControls()
        With Doc
            BE_Code.EditValue = .ServCode
            TE_Caption.EditValue = .Caption
            TE_FullCaption.EditValue = .FullCaption
            DD_Unit.Code = .Unit
            CEC_VAT.IsChecked = .VAT
            DD_SyntAcc.Code = .SyntAcc
            TE_BarCode.EditValue = .BarCode
            If .HasExtension Then
                LoadDataToExtensionControls()
            End If
        End With
    End Sub

    ''' <summary>
    ''' Refills the code and selects it, so typing replaces the suggested number.
    ''' </summary>
    Private Sub BE_Code_MagicClick() Handles BE_Code.MagicClick
        SetNextDocumentNumber()
        BE_Code.SelectAll()
    End Sub

    Private Sub SetNextDocumentNumber()
        BE_Code.EditValue = BOS.Params.NextService
    End Sub

    Private Sub EnabledPrices(ByVal IsEnabled As Boolean)
        ' Collapsed rather than hidden, so the group takes no layout space.
        Me.lgPrices.Visibility = If(IsEnabled, Visibility.Visible, Visibility.Collapsed)
    End Sub

    Private Sub DD_CurrCode_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) _
        Handles DD_CurrCode.EditValueChanged
        ' While prices are shown, the currency price is editable only with a non-blank currency
        ' code that passes validation; otherwise it is locked and reset to 0. It is revalidated
        ' after either branch so its error state follows the new code.
        If Me.lgPrices.Visibility = Visibility.Visible Then
            If String.IsNullOrWhiteSpace(DD_CurrCode.Code) OrElse Not DD_CurrCode.DoValidate Then
                CE_CurrPrice.IsReadOnly = True
                CE_CurrPrice.EditValue = 0D
            Else
                CE_CurrPrice.IsReadOnly = False
            End If
            CE_CurrPrice.DoValidate()
        End If
    End Sub

    Private Sub TE_Caption_EditValueChanging(sender As Object, e As EditValueChangingEventArgs) _
        Handles TE_Caption.EditValueChanging
        ' The full caption follows the caption only while it is blank or still equal to the
        ' caption, so a different full caption the user typed is never overwritten.
        If String.IsNullOrWhiteSpace(TE_FullCaption.EditValue) OrElse Object.Equals(TE_FullCaption.EditValue, e.OldValue) Then
            TE_FullCaption.EditValue = e.NewValue
        End If
    End Sub

    Protected Overrides Function AllowExportToXml() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Text editors are read through Text and numeric ones through Value. The code therefore comes
    ''' from BE_Code.Text, including any edit made after a magic click.
    ''' </summary>
    Protected Overrides Sub FillDocument(ByVal sr As StoreRequest)
        With Doc
            .ServCode = BE_Code.Text
            .Caption = TE_Caption.Text
            .FullCaption = TE_FullCaption.Text
            .Unit = DD_Unit.Code
            .VAT = CEC_VAT.IsChecked.Value
            .SyntAcc = DD_SyntAcc.Code
            .Price = CE_Price.Value
            .RetailPrice = CE_RetailPrice.Value
            ' The currency code and currency price are written even when the price group is
            ' collapsed, taking whatever the editors currently hold.
            .CurrCode = DD_CurrCode.Code
            .CurrPrice = CE_CurrPrice.Value
            .BarCode = TE_BarCode.Text
            If .HasExtension Then
                FillExtension()
            End If
        End With
    End Sub

    Protected Overrides Sub AfterStore(ByVal sr As StoreRequest, ByVal isNewDocument As Boolean)
        With Doc
            If isNewDocument Then
                ' Only new records advance the counter. The next code is set to NextDocNum of the
                ' saved code with 20, the same width given to the code editor.
                BOS.Params.NextService = QuataVik.Core.StringExtension.NextDocNum(.ServCode, 20)
            End If
            Dim rec As String = ""
            rec = QuataVik.Core.Resources.Service & " " & Doc.ServCode & " - " & Doc.Caption & " [" _
            & Date.Now & "]"
            modDocumentWindow.WriteDirectoryItemInHistory(HistoryItemTypes.Service, Doc.ServID, rec, rec)
            ' If a list panel with dvpID is open, it is told to update the row for this ServID.
            Dim dvp As QuataVik.Core.UI.DataViewPanel = QuataVik.Core.UI.Settings.HostingEnvironment.FindDataViewPanel(dvpID)
            If dvp IsNot Nothing Then
                dvp.Update(.ServID, True)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Returns Nothing for unknown names and for FullCaption, which has no case here.
    ''' </summary>
    Protected Overrides Function ControlByName(name As String) As Control
        Select Case name
            Case "Code"
                Return BE_Code
            Case "Caption"
                Return TE_Caption
            Case "Unit"
                Return DD_Unit
            Case "SyntAcc"
                Return DD_SyntAcc
            Case "CurrCode"
                Return DD_CurrCode
            Case "Price"
                Return CE_Price
            Case "RetailPrice"
                Return CE_RetailPrice
            Case "CurrPrice"
                Return CE_CurrPrice
            Case "BarCode"
                Return TE_BarCode
            Case "VAT"
                Return CEC_VAT
            Case Else
                Return Nothing
        End Select
    End Function

End Class
