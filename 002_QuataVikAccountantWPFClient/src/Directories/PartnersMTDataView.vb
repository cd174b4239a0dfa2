' Lists the mappings between a partner's own item codes and units and the program's internal
' materials, and lets users filter, edit, delete, export and bulk-maintain them. The constructor
' wires the data provider, the two filter parameters and the grid columns. ShowDialog collects the
' filter values and ApplyParametersToDataProvider turns those codes into IDs before data loads.
' Add, CreateCopy, Edit and View open the nested MTMappingEditDialog. Its validation handlers
' write through the shared provider inside BeginTrans/CommitTrans, then refresh one grid row by
' its partner ID, external code and unit key. Admin context functions reuse that provider to
' group-delete rows, assign or create internal materials, and import partner item codes from
' electronic waybills.
Imports System.Windows
Imports System.Windows.Input
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.LayoutControl

Namespace Directories
    ''' <summary>
    ''' Typed data view over PartnerMTRow records. Much of its behaviour acts on
    ''' Main.CurrentViewPanel's focused or selected rows rather than on a row passed in.
    ''' </summary>
    Public Class PartnersMTDataView
        Inherits DataView(Of PartnerMTRow, BusinessObjectsServer)

        ''' <summary>
        ''' Read once in the constructor from the user's access to the PartnersMT command of the
        ''' materials subsystem. It only enables the add and edit buttons of the drop-down, and does
        ''' not change if access changes while the view lives.
        ''' </summary>
        Dim mAllowOperationWithAdditionButtons As Boolean
        ''' <summary>
        ''' Backs DialogSupported. Callers that pass False get a view that reports it has no filter
        ''' dialog.
        ''' </summary>
        Dim mDialogSupported As Boolean

        ''' <summary>
        ''' The parameters must be registered here before the ItemCode and PartnerCode properties
        ''' are used, because those properties look them up by key. Both start as empty strings, so
        ''' the first load is unfiltered unless ShowDialog sets them.
        ''' </summary>
        Sub New(Optional IsDialogSupported As Boolean = True)

            MyBase.New()
            Me.mDialogSupported = IsDialogSupported
            DataProvider = BOS.Data.GetPartnersItemsDataProvider()
            mAllowOperationWithAdditionButtons = BOS.UserAccess(SubSystemTypes.MaterialsSS, NavigationBarCommands.PartnersMT)
            AddParameter("ItemCode", BusinessObjects.Resources.Resources.MaterialValue, "")
            AddParameter("PartnerCode", QuataVik.Core.Resources.Partner, "")

            ' The field names added here are the keys that BeforeLoadData uses to sort and to show
            ' or hide columns. A renamed column must be renamed there too.
            With Columns
                .Add("PartCode", QuataVik.Core.Resources.Partner)

                .Add("PartCaption", QuataVik.Core.Resources.Name)
                .Add("PartTIN", QuataVik.Core.Resources.OptionsTaxCode)
                .Add("PartItemCode", QuataVik.Core.Resources.ExternalCode)
                .Add("PartItemCaption", QuataVik.Core.Resources.ExternalName)
                .Add("PartItemUnit", QuataVik.Core.Resources.ExternalUnit)
                ' Shares its caption with PartItemUnit. BeforeLoadData keeps only the code column
                ' visible, so the grid never shows two columns with the same header after loading.
                .Add("PartItemUnitName", QuataVik.Core.Resources.ExternalUnit)
                .Add("Coeff", QuataVik.Core.Resources.Coefficient).Format = QuataVik.Core.DecimalExtension.GetNumberFormat(18, 3)
                .Add("ItemCode", QuataVik.Core.Resources.InternalCode)
                .Add("ItemCaption", QuataVik.Core.Resources.InternalName)
                .Add("ItemUnitName", QuataVik.Core.Resources.InternalUnit)
            End With
        End Sub

        Public Overrides Function Caption() As String
            Return BusinessObjects.Resources.Resources.PartnersMTDirectory
        End Function

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "PartnersItems"
            End Get
        End Property

        Public Overrides ReadOnly Property HelpID() As String
            Get
                Return "Warehouse_Lists_SuppliersMaterialsServices"
            End Get
        End Property

        ''' <summary>
        ''' Holds the internal-material drop-down created by ShowDialog. Its code is preset from
        ''' ItemCode when the dialog reuses the current parameter values.
        ''' </summary>
        Private WithEvents DD_ItemCode As DropDownControl

        ''' <summary>
        ''' Thin wrapper over the "ItemCode" parameter. The getter's CType yields Nothing when the
        ''' parameter value is Nothing, and ApplyParametersToDataProvider treats that like a blank
        ''' code.
        ''' </summary>
        Public Property ItemCode() As String
            Get
                Return CType(Parameters("ItemCode").Value, String)
            End Get
            Set(ByVal value As String)
                Parameters("ItemCode").Value = value
            End Set

        End Property

        ''' <summary>
        ''' Wrapper over the "PartnerCode" parameter. MTMappingEditDialog reads it to preset and
        ''' lock the partner field.
        ''' </summary>
        Public Property PartnerCode() As String
            Get
                Return CType(Parameters("PartnerCode").Value, String)
            End Get
            Set(ByVal value As String)
                Parameters("PartnerCode").Value = value
            End Set

        End Property

        ''' <summary>
        ''' Add, edit, delete, copy and export all follow the single inherited AllowOperation flag,
        ''' while viewing stays allowed regardless of it.
        ''' </summary>
        Public Overrides ReadOnly Property AllowAdd() As Boolean
            Get
                Return AllowOperation
            End Get
        End Property
        Public Overrides ReadOnly Property AllowEdit() As Boolean
            Get
                Return AllowOperation
            End Get
        End Property
        Public Overrides ReadOnly Property AllowView() As Boolean
            Get
                Return True
            End Get
        End Property
        Public Overrides ReadOnly Property AllowDelete() As Boolean
            Get
                Return AllowOperation
            End Get
        End Property
        Public Overrides ReadOnly Property AllowCreateCopy() As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        Public Overrides ReadOnly Property AllowExport() As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        ''' <summary>
        ''' The view asks for the loading indicator on every load.
        ''' </summary>
        Public Overrides ReadOnly Property LoadingIndication() As LoadIndication
            Get
                Return LoadIndication.Allways
            End Get
        End Property

        ''' <summary>
        ''' Определяет, поддерживает ли данный вид работу с диалоговым окном.
        ''' </summary>
        Public Overrides ReadOnly Property DialogSupported() As Boolean
            Get
                Return mDialogSupported
            End Get
        End Property

        ''' <summary>
        ''' The default sort, partner code then internal item code, is applied only while the user
        ''' has no sort of their own, so a user's sort survives reloads. Column visibility, in
        ''' contrast, is forced on every load.
        ''' </summary>
        Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
            With dvp
                If Not .IsSorted Then
                    .ColumnSortOrder("PartCode") = DevExpress.Data.ColumnSortOrder.Ascending
                    .ColumnSortOrder("ItemCode") = DevExpress.Data.ColumnSortOrder.Ascending
                End If
                ' The unit code column is made visible and its name column hidden each time, so a
                ' user who shows PartItemUnitName loses it on the next load.
                .ColumnVisible("PartItemUnit") = True
                .ColumnVisible("PartItemUnitName") = False
            End With
        End Sub

        Protected Overrides ReadOnly Property DropDownSupported() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Sixty characters, the same limit the edit dialog sets for the external code, which is
        ''' what ValueMember returns.
        ''' </summary>
        Protected Overrides Function ValueMemberLength() As Short
            Return 60
        End Function

        ''' <summary>
        ''' In drop-down use the chosen value is the partner's external item code, not the internal
        ''' ItemCode. For example, picking a row with PartItemCode "A-17" yields "A-17".
        ''' </summary>
        Protected Overrides Function ValueMember(ByVal Index As Integer) As String
            Return Data(Index).PartItemCode
        End Function

        ''' <summary>
        ''' The drop-down shows the external caption next to the external code.
        ''' </summary>
        Protected Overrides Function CommentMember(ByVal Index As Integer) As String
            Return Data(Index).PartItemCaption
        End Function

        Protected Overrides ReadOnly Property AddNewSupported() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary> Добавляет возможность добавления новой записи из выпадающего </summary>
        Protected Overrides ReadOnly Property AddNewEnabled() As Boolean
            Get
                ' Enabled by the access flag captured in the constructor, not by AllowOperation,
                ' so the drop-down and the grid toolbar can differ.
                Return mAllowOperationWithAdditionButtons
            End Get
        End Property

        ''' <summary> Добавляет возможность редактирования записи из выпадающего окошка </summary>
        Protected Overrides ReadOnly Property EditSupported() As Boolean
            Get
                ' Editing from the drop-down is always offered, but EditEnabled decides whether it
                ' is usable.
                Return True
            End Get
        End Property

        Protected Overrides ReadOnly Property EditEnabled() As Boolean
            Get
                Return mAllowOperationWithAdditionButtons
            End Get
        End Property

        ''' <summary>
        ''' Builds a fresh filter dialog on each call. With UseParamValues False both fields start
        ''' empty, otherwise they show the current parameters. Only an accepted dialog writes both
        ''' parameters back and returns True; cancelling leaves them unchanged and returns False.
        ''' </summary>
        Protected Overrides Function ShowDialog(ByVal UseParamValues As Boolean, ByVal IsRefreshMode As Boolean) As Boolean
            With New DialogWindow()
                .Name = Name
                .HelpId = HelpID
                .Caption = BusinessObjects.Resources.Resources.PartnersMTDirectory
                ' Only the partner drop-down goes into this group next to the store-values button;
                ' the item drop-down is added outside it.
                Dim ParametersGroup As LayoutGroup = .AddHorizontalLayoutGroup(Nothing, LayoutGroupView.Group, "")
                .AddStoreValuesButton(ParametersGroup)
                ' The control name "PartnerCode" is the key read back from .Value after the dialog
                ' closes, so it must match the line below that reads it.
                .AddDropDownControl(ParametersGroup, "PartnerCode", QuataVik.Core.Resources.Supplier, New PartnersDataView(ShowPartnersModeType.CodeCaption, True), False, False, True, True).Code = If(UseParamValues, PartnerCode, String.Empty)
                ' Item drop-down over materials, with a width argument of 12. The control is kept
                ' in DD_ItemCode before its code is preset.
                DD_ItemCode = .AddDropDownControl("ItemCode", QuataVik.Core.Resources.Code, New MaterialsDataView(False, True, False), False, False, True, True, 12)
                DD_ItemCode.Code = If(UseParamValues, ItemCode, String.Empty)

                If .ShowDialog Then
                    ' Both values are read by the control names given above. A blank field
                    ' produces a blank parameter, which clears that filter on the next load.
                    ItemCode = DirectCast(.Value("ItemCode"), String)
                    PartnerCode = DirectCast(.Value("PartnerCode"), String)
                    Return True
                Else
                    Return False
                End If
            End With
        End Function

        ''' <summary>
        ''' Этот метод реализуется в классах-наследниках
        ''' в нем производится копирование значений параметров
        ''' в поля DataProvider'а
        ''' </summary>
        Protected Overrides Sub ApplyParametersToDataProvider()
            ' Codes are resolved to IDs through the client-side caches. A blank code sets the ID
            ' to -1. A non-blank code missing from the cache leaves the provider's ID as it was,
            ' so the previous filter ID stays in force.
            With CType(DataProvider, PartnersItemsDataProvider)
                If Not String.IsNullOrWhiteSpace(ItemCode) Then
                    Dim materialCacheRow As MaterialsCacheRow = BOS.Cache.Materials.GetMaterialByCode(ItemCode)
                    If materialCacheRow IsNot Nothing Then
                        .ItemID = materialCacheRow.MTID
                    End If
                Else
                    .ItemID = -1
                End If

                If Not String.IsNullOrWhiteSpace(PartnerCode) Then
                    Dim partnerCacheRow As PartnersCacheRow = BOS.Cache.Partners.GetPartnerByCode(PartnerCode)
                    If partnerCacheRow IsNot Nothing Then
                        .PartID = partnerCacheRow.PartID
                    End If
                Else
                    .PartID = -1
                End If
            End With
        End Sub

        ''' <summary>
        ''' Typed access to the provider set in the constructor. CType throws an invalid-cast
        ''' exception if DataProvider is ever replaced with another type.
        ''' </summary>
        Public ReadOnly Property InnerDataProvider() As PartnersItemsDataProvider
            Get
                Return CType(DataProvider, PartnersItemsDataProvider)
            End Get
        End Property

#Region "Add / Edit"
        ''' <summary> Добавление записи </summary>
        Public Overrides Sub Add()
            ' Each command builds a new dialog instance, so the Properties values stored during
            ' Invoke never carry over between calls.
            Call (New MTMappingEditDialog(DialogWindowMode.NewMode, Me)).Invoke
        End Sub

        ''' <summary> Создание копии записи </summary>
        Public Overrides Sub CreateCopy()
            ' Uses NewMode but passes True so Invoke prefills every field from the focused row.
            ' Saving then goes through AddValidation and creates a separate record.
            Call (New MTMappingEditDialog(DialogWindowMode.NewMode, Me)).Invoke(True)
        End Sub

        ''' <summary> Редактирование записи </summary>
        Public Overrides Sub Edit()
            ' EditMode makes Invoke store the row's original key and TS, which EditValidation
            ' needs to find and update the record.
            Call (New MTMappingEditDialog(DialogWindowMode.EditMode, Me)).Invoke
        End Sub

        ''' <summary> Просмотр записи </summary>
        Public Overrides Sub View()
            ' ViewMode fills the fields from the row and makes them read-only. WindowValidation
            ' does nothing in this mode, so nothing is saved.
            Call (New MTMappingEditDialog(DialogWindowMode.ViewMode, Me)).Invoke
        End Sub

        ''' <summary>
        ''' Add, copy, edit and view dialog for one mapping. Invoke builds and fills the controls by
        ''' Mode, the change handlers keep TIN and internal unit in step with the chosen partner and
        ''' material, and WindowValidation sends the save to AddValidation or EditValidation.
        ''' </summary>
        Private Class MTMappingEditDialog : Inherits DialogWindow

            ''' <summary>
            ''' The outer view's provider, so saves made here go to the same source the grid loads
            ''' from.
            ''' </summary>
            Dim provider As PartnersItemsDataProvider
            Private WithEvents DD_Partner As DropDownControl
            Private TE_TIN As TextEditExt
            Private TE_PartItemCode As TextEditExt
            Private TE_PartItemName As TextEditExt
            Private WithEvents DD_ExternalQntUnit As DropDownControl
            Private DD_InternalQntUnit As DropDownControl
            Private TE_ExternalQntUnitName As TextEditExt
            Private CE_Coeff As PopupCalcEditExt
            Private WithEvents DD_Item As DropDownControl
            ''' <summary>
            ''' Partner filter of the calling view. When it is non-blank, new records default to
            ''' that partner and the partner field is locked.
            ''' </summary>
            Dim PartCode As String = ""
            Dim idvItemType As String = CStr(1)

            ''' <summary>
            ''' Mode must be set here, before Invoke, because every read-only flag and the prefill
            ''' branch in Invoke test it.
            ''' </summary>
            Public Sub New(ByVal windowMode As DialogWindowMode, ByVal idv As PartnersMTDataView)
                MyBase.New()
                Me.Mode = windowMode
                HelpId = idv.HelpID
                provider = idv.InnerDataProvider
                Caption = BusinessObjects.Resources.Resources.PartnersMTDirectory
                PartCode = idv.PartnerCode
            End Sub

            Friend Sub Invoke(Optional ByVal forCreateCopy As Boolean = False)
                ' Taken from the main panel's focused row and may be Nothing. Every prefill below
                ' then falls back to empty values, -1 or 0, or a coefficient of 1.
                Dim row As PartnerMTRow = CType(Main.CurrentViewPanel.FocusedRow(), PartnerMTRow)
                Dim MaterialsDataView As New MaterialsDataView(False, True, False)

                DD_Partner = AddDropDownControl("Partner", QuataVik.Core.Resources.Partner, New PartnersDataView(ShowPartnersModeType.CodeCaption, True), True, True, False, True, 12)
                ' Locked in view mode and whenever the view is filtered by partner, so an add from
                ' a partner-filtered list cannot change the partner.
                DD_Partner.IsReadOnly = Mode = DialogWindowMode.ViewMode OrElse Not String.IsNullOrWhiteSpace(PartCode)
                TE_TIN = AddStringControl("TIN", QuataVik.Core.Resources.OptionsTaxCode, 20, False, False)
                ' Always read-only; DD_Partner_EditValueChanged fills it from the partner cache.
                TE_TIN.IsReadOnly = True
                TE_PartItemCode = AddStringControl("PartItemCode", QuataVik.Core.Resources.ExternalCode, 60, True, False)
                TE_PartItemCode.IsReadOnly = (Mode = DialogWindowMode.ViewMode)
                TE_PartItemName = AddStringControl("PartItemName", QuataVik.Core.Resources.ExternalName, 150, True, False)
                TE_PartItemName.IsReadOnly = (Mode = DialogWindowMode.ViewMode)
                DD_ExternalQntUnit = AddDropDownControl("ExternalUnit", QuataVik.Core.Resources.ExternalUnit, New QntUnitsDataView(), True)
                DD_ExternalQntUnit.IsReadOnly = Mode = DialogWindowMode.ViewMode
                CE_Coeff = AddNumericControl("Coeff", QuataVik.Core.Resources.Coefficient, 16, 5, True, False, True, False)
                CE_Coeff.IsReadOnly = Mode = DialogWindowMode.ViewMode
                DD_Item = AddDropDownControl("Item", QuataVik.Core.Resources.InternalCode, MaterialsDataView, False, True, False, True, 12)
                DD_Item.IsReadOnly = Mode = DialogWindowMode.ViewMode
                DD_InternalQntUnit = AddDropDownControl("InternalUnit", QuataVik.Core.Resources.InternalUnit, New QntUnitsDataView(), False, False, False)
                ' Never editable, because DD_Item_EditValueChanged derives it from the chosen
                ' material.
                DD_InternalQntUnit.IsReadOnly = True

                ' Preset from the view filter first. The edit, view and copy branch below then
                ' overwrites it with the row's partner.
                DD_Partner.Code = PartCode
                ' Edit, view and copy share one prefill path; a plain add only gets the default
                ' coefficient.
                If Mode = DialogWindowMode.EditMode OrElse Mode = DialogWindowMode.ViewMode OrElse forCreateCopy Then
                    DD_Partner.Code = If(row Is Nothing, "", row.PartCode)
                    TE_TIN.Text = If(row Is Nothing, "", row.PartTIN)
                    TE_PartItemCode.Text = If(row Is Nothing, "", row.PartItemCode)
                    TE_PartItemName.Text = If(row Is Nothing, "", row.PartItemCaption)
                    DD_ExternalQntUnit.Code = If(row Is Nothing, "", row.PartItemUnit)
                    ' The coefficient defaults to 1 when there is no row, the same value a plain
                    ' add starts with.
                    CE_Coeff.Value = If(row Is Nothing, CDec(1), row.Coeff)
                    DD_Item.Code = If(row Is Nothing, "", row.ItemCode)
                    DD_InternalQntUnit.Code = If(row Is Nothing, "", row.ItemUnit)

                    ' The original partner ID, external code and unit are kept so EditValidation
                    ' can pass old and new keys to the provider. This lets the user change any of
                    ' the three key fields. Without a row they are -1, "" and 0.
                    If Mode = DialogWindowMode.EditMode Then
                        Properties.Add("PartIDOld", If(row Is Nothing, -1, row.PARTID))
                        Properties.Add("PartItemCodeOld", If(row Is Nothing, "", row.PartItemCode))
                        Properties.Add("PartItemUnitCodeOld", If(row Is Nothing, "", row.PartItemUnit))
                        Properties.Add("PartItemUnitID", If(row Is Nothing, CShort(0), row.PartItemUnitID))
                    End If
                Else
                    CE_Coeff.Value = CDec(1)
                End If

                If Mode = DialogWindowMode.EditMode Then
                    ' The row's TS value is passed back unchanged to provider.Edit when the record
                    ' is saved.
                    If row IsNot Nothing Then Properties.Add("TS", row.TS)
                    SetFocusOnActivation = DD_Item
                Else
                    ' For a new or copied record whose partner is already known, focus starts on
                    ' the external code, the first field left to type.
                    If Not Mode = DialogWindowMode.ViewMode AndAlso Not String.IsNullOrWhiteSpace(DD_Partner.Code) Then SetFocusOnActivation = TE_PartItemCode
                End If

                Call ShowDialog()
            End Sub

            ''' <summary>
            ''' Fills TIN from the partner cache whenever the partner code changes. An unknown code
            ''' is reported through the error handler and leaves TIN unchanged; a blank code also
            ''' leaves it unchanged.
            ''' </summary>
            Private Sub DD_Partner_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_Partner.EditValueChanged
                Try
                    If Not String.IsNullOrWhiteSpace(DD_Partner.Code) Then
                        Dim PartnerCacheRow As PartnersCacheRow = BOS.Cache.Partners.GetPartnerByCode(DD_Partner.Code)
                        If PartnerCacheRow Is Nothing Then Throw New ASException(String.Format(BusinessObjects.Resources.Resources.PartnerCodeIsNotExist, DD_Partner.Code.Trim))
                        TE_TIN.Text = PartnerCacheRow.TaxCode
                    End If
                Catch ex As Exception
                    Settings.ErrorHandler(ex)
                End Try
            End Sub

            ''' <summary>
            ''' Keeps the internal unit equal to the chosen material's unit and clears it when the
            ''' material is cleared. An unknown material code is reported and leaves the unit
            ''' unchanged.
            ''' </summary>
            Private Sub DD_Item_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_Item.EditValueChanged
                Try
                    If Not String.IsNullOrWhiteSpace(DD_Item.Code) Then
                        Dim _MaterialsCacheRow As MaterialsCacheRow = BOS.Cache.Materials.GetMaterialByCode(DD_Item.Code)
                        If _MaterialsCacheRow Is Nothing Then Throw New ASException(String.Format(BusinessObjects.Resources.Resources.MaterialNotExist, DD_Item.Code.Trim))
                        DD_InternalQntUnit.Code = _MaterialsCacheRow.Unit
                    Else
                        DD_InternalQntUnit.Code = ""
                    End If
                Catch ex As Exception
                    Settings.ErrorHandler(ex)
                End Try
            End Sub

            ''' <summary>
            ''' After a save with "next", only the external code is cleared and focused. Partner,
            ''' units, coefficient and material stay, so several codes for the same partner can be
            ''' entered in a row.
            ''' </summary>
            Private Sub MTMappingDialog_NextPressed(window As DialogWindow) Handles Me.NextPressed
                TE_PartItemCode.Text = ""
                MyBase.SetFocus(TE_PartItemCode, True)
            End Sub

            ''' <summary>
            ''' Only NewMode and EditMode are validated, so view mode closes without touching args.
            ''' Any exception marks the save invalid and moves focus to the material field, even
            ''' when the error came from the partner lookup.
            ''' </summary>
            Private Sub MTMappingDialog_WindowValidation(ByVal window As DialogWindow, ByVal args As DialogWindowValidationArgs) Handles Me.WindowValidation
                Try
                    If Mode = DialogWindowMode.NewMode Then
                        args.isValid = AddValidation()
                    ElseIf Mode = DialogWindowMode.EditMode Then
                        args.isValid = EditValidation()
                    End If
                Catch ex As Exception
                    Settings.ErrorHandler(ex)
                    args.isValid = False
                    args.SetFocusWhenInvalidSave = DD_Item
                End Try
            End Sub

            ''' <summary>
            ''' Checks that the partner exists and resolves the optional material to its MTID, with
            ''' -1 when none is chosen. If both units are filled and differ, it asks before saving.
            ''' On confirmation it adds the record in a transaction and refreshes the grid row by
            ''' its key. Lookup failures throw to WindowValidation, which keeps the dialog open.
            ''' </summary>
            Private Function AddValidation() As Boolean
                Dim result As Boolean = True
                Dim partnerRow As PartnersCacheRow
                Dim ItemID As Integer = -1

                partnerRow = BOS.Cache.Partners.GetPartnerByCode(DD_Partner.Code)
                If partnerRow Is Nothing Then Throw New ASException(String.Format(BusinessObjects.Resources.Resources.PartnerCodeIsNotExist, DD_Partner.Code.Trim))

                If Not String.IsNullOrWhiteSpace(DD_Item.Code) Then
                    Dim MaterialsCacheRow As MaterialsCacheRow = BOS.Cache.Materials.GetMaterialByCode(DD_Item.Code)
                    If MaterialsCacheRow Is Nothing Then Throw New ASException(String.Format(BusinessObjects.Resources.Resources.MaterialNotExist, DD_Item.Code.Trim))
                    ItemID = MaterialsCacheRow.MTID
                End If

                ' Units are compared after trimming, so "kg " and "kg" count as equal. Internal
                ' "kg" against external "pcs" raises the question.
                If Not String.IsNullOrWhiteSpace(DD_InternalQntUnit.Code) AndAlso Not String.IsNullOrWhiteSpace(DD_ExternalQntUnit.Code) AndAlso Not DD_InternalQntUnit.Code.Trim = DD_ExternalQntUnit.Code.Trim Then
                    ' The question defaults to No. Answering No sets result False, so nothing is
                    ' saved and the dialog stays open for correction.
                    If Core.UI.MessageBox.Show(QuataVik.Core.Resources.InternalExternalUnitsDiff, Caption, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No, Me, 15, "") = MessageBoxResult.No Then
                        result = False
                    End If
                End If

                If result Then
                    BOS.BeginTrans()
                    provider.Add(partnerRow.PartID, "1", TE_PartItemCode.Text, TE_PartItemName.Text, DD_ExternalQntUnit.Code, -1, "", CE_Coeff.Value, ItemID)
                    BOS.CommitTrans()
                    ' The key of partner ID, external code and external unit identifies the new
                    ' row, so the panel can show it without a full reload.
                    Dim MTMappingRowKey As New PartnerMTRow.PartnerMTRowKey With {.PartID = partnerRow.PartID, .PartItemCode = TE_PartItemCode.Text, .PartItemUnitCode = DD_ExternalQntUnit.Code}
                    CurrentViewPanel.Update(MTMappingRowKey)
                End If
                Return result
            End Function

            ''' <summary>
            ''' Mirrors AddValidation but calls provider.Edit with the new values alongside the old
            ''' key values Invoke stored. Each DirectCast needs the exact type Invoke put into
            ''' Properties.
            ''' </summary>
            Private Function EditValidation() As Boolean
                Dim result As Boolean = True
                Dim PartnersCacheRow As PartnersCacheRow
                Dim PartIDOld As Integer = DirectCast(Properties.Item("PartIDOld"), Integer)
                Dim ItemCodeOld As String = DirectCast(Properties.Item("PartItemCodeOld"), String)
                Dim ItemUnitCodeOld As String = DirectCast(Properties.Item("PartItemUnitCodeOld"), String)
                Dim ItemUnitID As Short = DirectCast(Properties.Item("PartItemUnitID"), Short)
                Dim ItemID As Integer = -1

                PartnersCacheRow = BOS.Cache.Partners.GetPartnerByCode(DD_Partner.Code)
                If PartnersCacheRow Is Nothing Then Throw New ASException(String.Format(BusinessObjects.Resources.Resources.PartnerCodeIsNotExist, DD_Partner.Code.Trim))

                If Not String.IsNullOrWhiteSpace(DD_Item.Code) Then
                    Dim MaterialsCacheRow As MaterialsCacheRow = BOS.Cache.Materials.GetMaterialByCode(DD_Item.Code)
                    If MaterialsCacheRow Is Nothing Then Throw New ASException(String.Format(BusinessObjects.Resources.Resources.MaterialNotExist, DD_Item.Code.Trim))
                    ItemID = MaterialsCacheRow.MTID
                End If

                If Not String.IsNullOrWhiteSpace(DD_InternalQntUnit.Code) AndAlso Not String.IsNullOrWhiteSpace(DD_ExternalQntUnit.Code) AndAlso Not DD_InternalQntUnit.Code.Trim = DD_ExternalQntUnit.Code.Trim Then
                    If Core.UI.MessageBox.Show(QuataVik.Core.Resources.InternalExternalUnitsDiff, Caption, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No, Me, 15, "") = MessageBoxResult.No Then
                        result = False
                    End If
                End If

                If result Then
                    BOS.BeginTrans()
                    ' New and old partner ID, external code and unit are passed together, so a
                    ' changed key field updates the existing record rather than adding one. TS is
                    ' the value Invoke copied from the row.
                    provider.Edit(PartnersCacheRow.PartID, PartIDOld, "1", PartnersCacheRow.PartCode, TE_PartItemCode.Text, ItemCodeOld, TE_PartItemName.Text, DD_ExternalQntUnit.Code, ItemUnitCodeOld, -1, String.Empty, String.Empty, CE_Coeff.Value, ItemID, Properties.Item("TS"))
                    BOS.CommitTrans()
                    ' The refresh uses the new key, so after a key change the grid shows the
                    ' record under its new values.
                    Dim MTMappingRowKey As New PartnerMTRow.PartnerMTRowKey With {.PartID = PartnersCacheRow.PartID, .PartItemCode = TE_PartItemCode.Text, .PartItemUnitCode = DD_ExternalQntUnit.Code}
                    CurrentViewPanel.Update(MTMappingRowKey)
                End If
                Return result
            End Function

        End Class


        ''' <summary>
        ''' Works only on the focused row. The confirmation names the row's partner code, and the
        ''' row is deleted by its partner ID, code, unit, unit ID and TS before its key is refreshed
        ''' in the panel.
        ''' </summary>
        Public Overrides Sub Delete()
            Dim row As PartnerMTRow = CType(Main.CurrentViewPanel.FocusedRow(), PartnerMTRow)

            If row IsNot Nothing Then
                With InnerDataProvider
                    If Core.UI.MessageBox.Show(String.Format(QuataVik.Core.Resources.ConfRecordDel, row.PartCode), Common.CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                        BOS.BeginTrans()
                        .Delete(row.PARTID, row.PartItemCode, row.PartItemUnit, row.PartItemUnitID, row.TS)
                        BOS.CommitTrans()
                        Dim rowKey As New PartnerMTRow.PartnerMTRowKey With {.PartID = row.PARTID, .PartItemCode = row.PartItemCode, .PartItemUnitCode = row.PartItemUnit}
                        Main.CurrentViewPanel.Update(rowKey)
                    End If
                End With
            End If
        End Sub
#End Region

        ''' <summary>
        ''' Produces one exchange record per grid row. Trim is called on PartItemCaption,
        ''' ItemCaption and ItemUnitName, so each must be non-null, or a NullReferenceException is
        ''' thrown.
        ''' </summary>
        Public Overrides Function PrepareToExport(ByVal row As PartnerMTRow) As QuataVik.Core.Exchange.ExchangeBase()
            Dim ExchangeRow As New QuataVik.Accountant.BusinessObjects.Exchange.PartnersMT()
            With ExchangeRow
                .PartnerCode = row.PartCode
                .PartnerItemCode = row.PartItemCode
                .PartnerItemName = row.PartItemCaption.Trim
                .Type = row.Type
                .PartnerItemUnitCode = row.PartItemUnit
                .Coeff = row.Coeff
                .ItemCode = row.ItemCode
                .ItemName = row.ItemCaption.Trim
                .ItemUnitCode = row.ItemUnit
                .ItemUnitName = row.ItemUnitName.Trim
            End With
            Return New QuataVik.Core.Exchange.ExchangeBase() {ExchangeRow}
        End Function

#Region "Context functions"
        ''' <summary>
        ''' Every extra function is offered only to admins. Group delete also needs delete
        ''' permission and a selection that exists when the menu is built; import, assign and
        ''' add-new are always added for admins.
        ''' </summary>
        Protected Overrides Sub InitContextFunctions()
            With Main.CurrentViewPanel
                If BOS.IsAdmin Then
                    If AllowDelete AndAlso .GetSelectedAny() Then
                        .AddContextFunction("ContextFunctions", "GroupDelete", QuataVik.Core.Resources.DeleteSelected, CType(AddressOf DeleteSelectedRows, ButtonClickFunction), "groupDelete_16.png")
                        .AddContextSeparator("ContextFunctions")
                    End If
                    .AddContextFunction("ContextFunctions", "Import_eWayBillBarCodes", QuataVik.Core.GE.Resources.Import_eWayBillBarCodes, CType(AddressOf Import_eWayBillPartnersMT, ButtonClickFunction), "RS_Logo_16.png", "RS_Logo_32.png", True)
                    .AddContextFunction("ContextFunctions", "AssignMTCode", BusinessObjects.Resources.Resources.AssignMTCode, CType(AddressOf myFuncAssignInternalItemCode, ButtonClickFunction))
                    .AddContextFunction("ContextFunctions", "AddNewMT", Core.Resources.AddNewMT, CType(AddressOf AddNewMTOrService, ButtonClickFunction))
                End If
            End With
        End Sub

#Region "Assign Internal Item Code"

        ''' <summary>
        ''' Runs only when the main panel has a focused row. The actual assignment happens inside
        ''' AssignInternalMTCodeValidation, so it is done before the dialog closes, and a failure
        ''' keeps the dialog open.
        ''' </summary>
        Private Sub myFuncAssignInternalItemCode()
            If Main.CurrentViewPanel IsNot Nothing AndAlso CType(Main.CurrentViewPanel.FocusedRow(), PartnerMTRow) IsNot Nothing Then
                With New DialogWindow() With {
                    .Caption = BusinessObjects.Resources.Resources.AssignMTCode,
                    .Name = "AssignMTCode",
                    .HelpId = HelpID
                }

                    ' The control name "MTCode" is the key that the validation handler reads and
                    ' focuses on error.
                    .AddDropDownControl("MTCode", BusinessObjects.Resources.Resources.Materials, New MaterialsDataView(True, True, False), , , , True)
                    AddHandler .WindowValidation, AddressOf AssignInternalMTCodeValidation
                    .ShowDialog()
                End With
            End If
        End Sub

        Private Sub AssignInternalMTCodeValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
            Try
                Dim materialCode As String = DirectCast(dialog.Value("MTCode"), String)
                ' Loads the material by the chosen code through the business-object constructor,
                ' which supplies the MTID written to each row.
                Dim materialItem As New Material(BOS, materialCode)
                If materialItem Is Nothing Then Throw New ASException(String.Format(BusinessObjects.Resources.Resources.MaterialNotExist, materialCode))

                ' With no selection only the focused row is changed; otherwise every selected row
                ' gets the same material.
                If Not Main.CurrentViewPanel.GetSelectedAny() Then
                    Dim row As PartnerMTRow = CType(Main.CurrentViewPanel.FocusedRow(), PartnerMTRow)
                    If row IsNot Nothing Then AssignInternalItemCode(row, materialItem.MTID)
                Else
                    For Each row As PartnerMTRow In Main.CurrentViewPanel.GetSelectedRows(Of PartnerMTRow)()
                        AssignInternalItemCode(row, materialItem.MTID)
                    Next
                End If
            Catch ex As Exception
                Settings.ErrorHandler(ex)
                args.isValid = False
                args.SetFocusWhenInvalidSave = dialog.GetUIElement("MTCode")
            End Try
        End Sub

#End Region

#Region "Assign Internal Service Code"

        ''' <summary>
        ''' Same flow as the material version, but it reads "ServiceCode" and writes the service's
        ''' ServID as the row's internal item ID.
        ''' </summary>
        Private Sub AssignInternalServiceCodeValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
            Try
                Dim serviceCode As String = DirectCast(dialog.Value("ServiceCode"), String)
                Dim serviceItem As New Service(BOS, serviceCode)
                If serviceItem Is Nothing Then Throw New ASException(String.Format(BusinessObjects.Resources.Resources.ServiceNotExist, serviceCode))

                If Not Main.CurrentViewPanel.GetSelectedAny() Then
                    Dim row As PartnerMTRow = CType(Main.CurrentViewPanel.FocusedRow(), PartnerMTRow)
                    If row IsNot Nothing Then AssignInternalItemCode(row, serviceItem.ServID)
                Else
                    For Each row As PartnerMTRow In Main.CurrentViewPanel.GetSelectedRows(Of PartnerMTRow)()
                        AssignInternalItemCode(row, serviceItem.ServID)
                    Next
                End If
            Catch ex As Exception
                Settings.ErrorHandler(ex)
                args.isValid = False
                args.SetFocusWhenInvalidSave = dialog.GetUIElement("ServiceCode")
            End Try
        End Sub

#End Region


#Region "Add New/Search Partner New Item code"

        ''' <summary>
        ''' Rewrites one mapping through provider.Edit with every old and new key field equal to the
        ''' row's own values, so only the internal item ID changes. Errors are reported per row and
        ''' swallowed, so a loop over selected rows continues with the next row.
        ''' </summary>
        Private Sub AssignInternalItemCode(ByVal row As PartnerMTRow, ByVal itemID As Integer)
            Try
                BOS.BeginTrans()
                InnerDataProvider.Edit(row.PARTID, row.PARTID, row.Type, row.PartCode, row.PartItemCode, row.PartItemCode, row.PartItemCaption, row.PartItemUnit, row.PartItemUnit, row.PartItemUnitID, row.PartItemUnitName,
                                       row.PartItemUnitName, row.Coeff, itemID, row.TS)
                BOS.CommitTrans()
                Dim rowKey As New PartnerMTRow.PartnerMTRowKey With {.PartID = row.PARTID, .PartItemCode = row.PartItemCode, .PartItemUnitCode = row.PartItemUnit}
                Main.CurrentViewPanel.Update(rowKey)
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Offers a material group, then creates or finds an internal material for rows that have
        ''' no internal code yet. With no selection it handles only the focused row, and asks only
        ''' if that row lacks ItemCode. With a selection, the group is asked once and applied to
        ''' every selected row without ItemCode.
        ''' </summary>
        Private Sub AddNewMTOrService()
            Dim PartnerNewList As New List(Of PartnerMTRow)
            Dim newMTCodeDialog As New DialogWindow
            If Not Main.CurrentViewPanel.GetSelectedAny() Then
                Dim CurrentRow As PartnerMTRow = CType(Main.CurrentViewPanel.FocusedRow(), PartnerMTRow)
                If CurrentRow IsNot Nothing AndAlso String.IsNullOrWhiteSpace(CurrentRow.ItemCode) Then
                    With newMTCodeDialog
                        .Name = "AddNewMTCode"
                        .HelpId = HelpID
                        .Caption = BusinessObjects.Resources.Resources.AssignMTCode
                        .AddDropDownControl("MTGroup", BusinessObjects.Resources.Resources.MTGroupShort, New MTGroupDataView("", True), False, False, False, True)
                        If .ShowDialog Then
                            AddNewMTOrFindMTForOneRow(CurrentRow, CStr(newMTCodeDialog.Value("MTGroup")))
                        End If
                    End With
                End If
            Else
                ' The selection is copied into a list before the dialog opens, so the rows
                ' processed are the ones selected when the command started.
                For Each row As PartnerMTRow In Main.CurrentViewPanel.GetSelectedRows(Of PartnerMTRow)()

                    PartnerNewList.Add(row)
                Next

                With newMTCodeDialog
                    .Name = "AddNewMTOrServiceCode"
                    .HelpId = HelpID
                    .Caption = BusinessObjects.Resources.Resources.AssignMTCode
                    .AddDropDownControl("MTGroup", BusinessObjects.Resources.Resources.MTGroupShort, New MTGroupDataView("", True), False, False, False, True)
                    If .ShowDialog Then
                        For Each CurrentRow As PartnerMTRow In PartnerNewList
                            If CurrentRow IsNot Nothing AndAlso String.IsNullOrWhiteSpace(CurrentRow.ItemCode) Then
                                AddNewMTOrFindMTForOneRow(CurrentRow, CStr(newMTCodeDialog.Value("MTGroup")))
                            End If
                        Next
                    End If
                End With
            End If
        End Sub

#End Region

        ''' <summary>
        ''' After one confirmation, deletes every selected row in its own transaction and refreshes
        ''' each row's key in the panel, with a wait cursor for the whole loop.
        ''' </summary>
        Private Sub DeleteSelectedRows()
            If Main.CurrentViewPanel IsNot Nothing AndAlso Core.UI.MessageBox.Show(QuataVik.Core.Resources.ConfirmSelectedRowsDelete, Common.CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                Mouse.OverrideCursor = Cursors.Wait
                For Each row As PartnerMTRow In Main.CurrentViewPanel.GetSelectedRows(Of PartnerMTRow)()
                    BOS.BeginTrans()
                    InnerDataProvider.Delete(row.PARTID, row.PartItemCode, row.PartItemUnit, row.PartItemUnitID, row.TS)
                    Dim rowKey As New PartnerMTRow.PartnerMTRowKey With {.PartID = row.PARTID, .PartItemCode = row.PartItemCode, .PartItemUnitCode = row.PartItemUnit}
                    Main.CurrentViewPanel.Update(rowKey)
                    BOS.CommitTrans()
                Next
                Mouse.OverrideCursor = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Builds a waybill good from the mapping: the external caption becomes its name, and the
        ''' external unit code is resolved through the unit cache, giving -1 and "" when unknown. It
        ''' passes the good to TryGetNewMaterial with the chosen group, and links the row to the
        ''' returned material only when one is returned.
        ''' </summary>
        Private Sub AddNewMTOrFindMTForOneRow(ByVal CurrentRow As PartnerMTRow, Optional ByVal MTGroup As String = "")
            Dim QntUnitsList As List(Of QntUnitsRow) = BOS.Cache.QntUnits.GetList()
            Dim QntUnitsRow As QntUnitsRow = BOS.Cache.QntUnits.GetQntUnitByCode(CurrentRow.PartItemUnit)
            ' Only Name, UnitId and UnitText carry data from the row; the quantities and amounts
            ' are zero, Id is 0 and Status is 1.
            Dim GoodRow As New QuataVik.Core.GE.eWayBills.Good With {
                .Id = 0,
                .Name = CurrentRow.PartItemCaption,
                .UnitId = If(QntUnitsRow IsNot Nothing, CInt(QntUnitsRow.UnitID), -1),
                .UnitText = If(QntUnitsRow IsNot Nothing, QntUnitsRow.Caption, ""),
                .Quantity = 0,
                .Price = 0,
                .Amount = 0,
                .BarCode = "",
                .QuantityExt = 0,
                .ExciseId = 0,
                .VATType = 0,
                .Status = 1,
                .QuantityF = 0
                }

            Dim NewMaterial As Material = TryGetNewMaterial(QntUnitsList, GoodRow, True, MTGroup)

            If NewMaterial IsNot Nothing Then
                AssignInternalItemCode(CurrentRow, NewMaterial.MTID)
            End If
        End Sub

#Region "Import eWayBill Partners' Material-Service Codes"

        ''' <summary>
        ''' Asks for a creation-date period, defaulting to the hosting environment's period, and an
        ''' optional partner. The period is checked in ParametersDialogValidation before the import
        ''' runs.
        ''' </summary>
        Private Sub Import_eWayBillPartnersMT()
            Dim ParametersDialog As New DialogWindow
            ParametersDialog.Caption = QuataVik.Core.GE.Resources.Import_eWayBillBarCodes
            ParametersDialog.Name = "Import_eWayBillPartnersMT"
            ParametersDialog.HelpId = HelpID
            With ParametersDialog
                Dim ParametersGroup As LayoutGroup = .AddHorizontalLayoutGroup(Nothing, LayoutGroupView.Group, "")
                Dim DateBeginEditor As DateEditControl = .AddDateControl(ParametersGroup, "DateBegin", Core.Resources.DatePeriod)
                DateBeginEditor.EditValue = Settings.HostingEnvironment.DateBegin
                Dim DateEndEditor As DateEditControl = .AddDateControl(ParametersGroup, "DateEnd")
                DateEndEditor.EditValue = Settings.HostingEnvironment.DateEnd
                .AddSpecialDateButton(ParametersGroup, DateBeginEditor, DateEndEditor)
                .AddDropDownControl("Partner", Core.Resources.Partner, New PartnersDataView(ShowPartnersModeType.CodeCaption, True))
                AddHandler .WindowValidation, AddressOf ParametersDialogValidation
                If ParametersDialog.ShowDialog Then
                    Import_eWayBillPartnersMTInner(DirectCast(ParametersDialog.Value("DateBegin"), Date), DirectCast(ParametersDialog.Value("DateEnd"), Date), DirectCast(ParametersDialog.Value("Partner"), String))
                End If
            End With
        End Sub

        Private Sub ParametersDialogValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
            Settings.ValidateWrongPeriod(DirectCast(dialog.Value("DateBegin"), Date), DirectCast(dialog.Value("DateEnd"), Date), True)
        End Sub

        ''' <summary>
        ''' Fetches the buyer's waybills for the period, narrowed to one seller by TIN when the
        ''' partner is known. It loads the qualifying ones in full and hands them to
        ''' InnerImportReceivedWayBills. If nothing qualifies it throws the empty-list error.
        ''' </summary>
        Private Sub Import_eWayBillPartnersMTInner(ByVal DateBegin As Date, ByVal DateEnd As Date, ByVal PartCode As String)
            ' The callback supplies the identity token the waybill client uses for its requests.
            Dim JWTTokenProvider As QuataVik.Core.GE.RSIdentityCallback = New QuataVik.Core.GE.RSIdentityCallback(AddressOf New QuataVik.Core.UI.GE.GE.RSIdentityProvider().GetRSIdentity)
            Dim weaybillList As List(Of QuataVik.Core.GE.eWayBills.BuyerWayBillsResponseRow) = Nothing
            Dim WaybillRowList As New List(Of QuataVik.Core.GE.eWayBills.WayBill)
            Dim BuyerWayBillsRequest As New QuataVik.Core.GE.eWayBills.BuyerWayBillsRequest With {
                .CreateDateStart = DateBegin,
                .CreateDateEnd = DateEnd.AddDays(1)
                }
            ' A blank or unknown partner code leaves SellerTIN unset, so waybills from all sellers
            ' are requested.
            Dim PartCacheRow As PartnersCacheRow = BOS.Cache.Partners.GetPartnerByCode(PartCode)
            If PartCacheRow IsNot Nothing Then
                BuyerWayBillsRequest.SellerTIN = PartCacheRow.TaxCode
            End If
            Dim client As QuataVik.Core.GE.eWayBillsClient = New QuataVik.Core.GE.eWayBillsClient(QuataVik.Core.GE.eWayBillsClientBufferSize.Small, JWTTokenProvider)
            ' The client is disposed when the block ends, including when a request throws.
            Using client
                weaybillList = client.GetBuyerWayBills(BuyerWayBillsRequest)
                If weaybillList IsNot Nothing Then
                    Mouse.OverrideCursor = Cursors.Wait
                    For Each Row As QuataVik.Core.GE.eWayBills.BuyerWayBillsResponseRow In weaybillList
                        ' Only rows whose Status is not 0 and whose Type is not 1 are loaded in
                        ' full, one request per waybill ID. Waybills that come back as Nothing are
                        ' skipped.
                        If Row.Status <> 0 AndAlso Row.Type <> 1 Then
                            Dim WayBill As QuataVik.Core.GE.eWayBills.WayBill = client.LoadWayBillByID(Row.Id)
                            If WayBill IsNot Nothing Then
                                WaybillRowList.Add(WayBill)
                            End If
                        End If
                    Next
                    Mouse.OverrideCursor = Nothing
                End If
            End Using

            ' Reached as empty both when the service returned Nothing and when no row passed the
            ' filter.
            If WaybillRowList.Count <> 0 Then
                InnerImportReceivedWayBills(WaybillRowList)

            Else
                Throw New ASException(String.Format(Core.Resources.NamedListIsEpmty, Core.GE.Resources.WayBills))
            End If
        End Sub

        ''' <summary>
        ''' Imports each waybill that ExistsMTIncomeByWayBillID does not report as already present,
        ''' and totals the mapping records added. ImportedWayBill therefore counts inserted goods,
        ''' not waybills: a waybill with three goods of which two are new adds 2. Returns True when
        ''' anything was added.
        ''' </summary>
        Private Function InnerImportReceivedWayBills(ByVal WayBillList As List(Of QuataVik.Core.GE.eWayBills.WayBill)) As Boolean
            Dim ImportedWayBill As Integer = 0
            Dim ReplacedWayBill As Integer = 0
            Dim QntUnitsList As List(Of QntUnitsRow) = BOS.Cache.QntUnits.GetList()
            Dim ExchangeAggregateID As New Guid
            Mouse.OverrideCursor = Cursors.Wait
            For Each WayBill As QuataVik.Core.GE.eWayBills.WayBill In WayBillList
                If Not BOS.CS.ExistsMTIncomeByWayBillID(WayBill.Id.ToString(), ExchangeAggregateID) Then
                    ImportedWayBill += TryImportWayBills(WayBill, QntUnitsList)
                End If
            Next

            Mouse.OverrideCursor = Nothing
            Core.UI.MessageBox.Show(String.Format(Core.Resources.ImportCompletedWithErrors, ImportedWayBill, ReplacedWayBill), Core.Resources.ImportSuccessfullyCompleted)
            Return ImportedWayBill <> 0
        End Function

        ''' <summary>
        ''' For each good it resolves the seller's partner and a unit code, creating the unit when
        ''' no existing one matches. It then adds a mapping with the barcode as external code, the
        ''' good name as caption, coefficient 1 and item ID -1. The return value is the running
        ''' total of UpdateCount after each Add call.
        ''' </summary>
        Private Function TryImportWayBills(ByVal eWayBill As QuataVik.Core.GE.eWayBills.WayBill, ByVal mQntUnitsRowList As List(Of QntUnitsRow)) As Integer

            Dim InsertCount As Integer = 0
            Dim UpdateCount As Integer = 0
            Try
                Dim CurrentWaybill As QuataVik.Core.GE.eWayBills.WayBill = eWayBill
                For Each CurrentGood As QuataVik.Core.GE.eWayBills.Good In eWayBill.Goods
                    ' Resolved from the waybill's seller TIN, name and start address. The
                    ' arguments are the same for every good of the waybill.
                    Dim CurrentPartner As Partner = GetPartnerDoc(CurrentWaybill.SellerTIN, CurrentWaybill.SellerName, CurrentWaybill.StartAddress)
                    Dim CurrentItemUnitCode As String = GetUnitCodeByUnitIDOrText(mQntUnitsRowList, CShort(CurrentGood.UnitId), CurrentGood.UnitText)

                    If String.IsNullOrWhiteSpace(CurrentItemUnitCode) Then
                        CurrentItemUnitCode = GetNewUnitCodeByUnitIDOrText(mQntUnitsRowList, CShort(CurrentGood.UnitId), CurrentGood.UnitText)
                    End If

                    ' Goods without a partner or a unit code are skipped silently.
                    If CurrentPartner IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(CurrentItemUnitCode) Then
                        BOS.BeginTrans()
                        Try
                            InnerDataProvider.Add(CurrentPartner.PartID, "1", CurrentGood.BarCode, CurrentGood.Name, CurrentItemUnitCode, -1, "", 1, -1, UpdateCount, False)
                            InsertCount += UpdateCount
                            BOS.CommitTrans()
                        Catch
                            ' A failed Add is rolled back and rethrown to the outer catch. That
                            ' catch reports it and stops the remaining goods of this waybill,
                            ' while the count added so far is still returned.
                            BOS.RollBackTrans()
                            Throw
                        End Try
                        ' Each added mapping is refreshed in the panel by its partner ID, barcode
                        ' and unit code key.
                        Dim rowKey As New PartnerMTRow.PartnerMTRowKey With {.PartID = CurrentPartner.PartID, .PartItemCode = CurrentGood.BarCode, .PartItemUnitCode = CurrentItemUnitCode}
                        Main.CurrentViewPanel.Update(rowKey)
                    End If
                Next
                CurrentWaybill = Nothing
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try
            Return InsertCount
        End Function

#End Region

#End Region

    End Class
End Namespace
