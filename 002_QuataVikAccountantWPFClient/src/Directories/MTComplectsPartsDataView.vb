' Lists the parts that make up complects and lets the user add, copy, edit, view and delete them.
' The view works in one of two modes chosen by its constructor: with ID -1 it lists parts of every
' destination material, and with a real ID it lists only that destination's parts. The
' bShowMTDestColumn flag records this mode and drives the columns, caption, default sort, delete
' prompt and nested dialog. The nested ComplectsEditDialog copies the view's provider, ID and
' flag, builds its controls in Invoke and writes through the provider inside a BOS transaction
' when validated. After each write the current view panel is refreshed by row key.
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects.Directories

Namespace Directories
    Public Class MTComplectsPartsDataView
        Inherits DataView(Of MTComplectsPartsRow, Accountant.BusinessObjects.BusinessObjectsServer)

        ''' <summary>
        ''' Destination material ID the view is restricted to, or -1 when the view lists parts of
        ''' every destination.
        ''' </summary>
        Private MyintMTDestID As Integer
        ''' <summary>
        ''' True only when MyintMTDestID is -1. The nested dialog reads this flag to decide whether
        ''' a destination dropdown exists at all.
        ''' </summary>
        Private bShowMTDestColumn As Boolean

#Region "class methods"

        ''' <summary>
        ''' With the default -1 the view shows nine columns, including the destination code and
        ''' name. With a real ID such as 42, those two columns are omitted and seven remain, because
        ''' every row shares the same destination.
        ''' </summary>
        Public Sub New(Optional ByVal intMTDestID As Integer = -1)
            MyClass.MyintMTDestID = intMTDestID

            ' The same ID is handed to the provider, so filtering by destination happens in the
            ' provider rather than in this view.
            MyClass.DataProvider = Main.BOS.Data.GetMTComplectsPartsDataProvider(MyClass.MyintMTDestID)

            MyClass.bShowMTDestColumn = MyClass.MyintMTDestID = -1
            With MyClass.Columns
                If MyClass.bShowMTDestColumn Then
                    .Add("MTDest", QuataVik.Core.Resources.Complect)
                    .Add("MTDestCaption", QuataVik.Core.Resources.Name)
                End If
                .Add("TypeCaption", QuataVik.Core.Resources.TypeWord)
                .Add("MTSource", QuataVik.Core.Resources.Code)
                .Add("MTSourceCaption", QuataVik.Core.Resources.Name)
                ' Quantity columns use GetCurrencyFormat(15, 3), the same arguments the dialog
                ' passes to AddNumericControl for these fields.
                .Add("QTY", QuataVik.Core.Resources.Quantity).Format = GetCurrencyFormat(15, 3)
                .Add("UnitBrief", Accountant.BusinessObjects.Resources.Resources.QntUnit)
                .Add("ComplectQTY", QuataVik.Core.Resources.ComplectQty).Format = GetCurrencyFormat(15, 3)
                .Add("SummPart", Accountant.BusinessObjects.Resources.Resources.SummaPart).Format = GetCurrencyFormat(15, 3)
            End With
        End Sub

        ''' <summary>
        ''' In the all-destinations mode the title is fixed. Otherwise the MTComplect format string
        ''' is filled with the cached material's code and caption, and both become empty strings
        ''' when the cache returns Nothing.
        ''' </summary>
        Public Overrides Function Caption() As String
            If MyClass.bShowMTDestColumn Then
                Return Accountant.BusinessObjects.Resources.Resources.MTComplectsParts
            Else
                Dim mc As QuataVik.Accountant.BusinessObjects.Directories.MaterialsCacheRow = Main.BOS.Cache.Materials.GetMaterialByID(MyClass.MyintMTDestID, True)
                Return String.Format(Accountant.BusinessObjects.Resources.Resources.MTComplect, If(mc Is Nothing, "", mc.MTCode), If(mc Is Nothing, "", mc.Caption))
            End If
        End Function
#End Region

#Region "class properties"
        ''' <summary>
        ''' Typed access to the base DataProvider. Delete and the nested dialog use it for the
        ''' provider's Add, Edit and Delete calls.
        ''' </summary>
        Public ReadOnly Property InnerDataProvider As QuataVik.Accountant.BusinessObjects.Directories.MTComplectsPartsDataProvider
            Get
                Return DirectCast(MyClass.DataProvider, Accountant.BusinessObjects.Directories.MTComplectsPartsDataProvider)
            End Get
        End Property
#End Region

#Region "interface properties"

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "MTComplectsParts"
            End Get
        End Property

        Public Overrides ReadOnly Property HelpID() As String
            Get
                Return "Warehouse_Lists_ComplectationList"
            End Get
        End Property

        ''' <summary>
        ''' Add, Edit, Delete and CreateCopy all follow the single AllowOperation switch, while View
        ''' is always permitted.
        ''' </summary>
        Public Overrides ReadOnly Property AllowAdd() As Boolean
            Get
                Return MyClass.AllowOperation
            End Get
        End Property

        Public Overrides ReadOnly Property AllowView() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property AllowEdit() As Boolean
            Get
                Return MyClass.AllowOperation
            End Get
        End Property

        Public Overrides ReadOnly Property AllowDelete() As Boolean
            Get
                Return MyClass.AllowOperation
            End Get
        End Property

        Public Overrides ReadOnly Property AllowCreateCopy() As Boolean
            Get
                Return MyClass.AllowOperation
            End Get
        End Property

        ''' <summary>
        ''' A default sort is applied only when the panel has no sort yet, so a user's sort survives
        ''' reloads. The order is destination (all-destinations mode only), then type caption, then
        ''' source code.
        ''' </summary>
        Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
            With dvp
                If Not .IsSorted Then
                    If MyClass.bShowMTDestColumn Then
                        .ColumnSortOrder("MTDest") = DevExpress.Data.ColumnSortOrder.Ascending
                    End If
                    .ColumnSortOrder("TypeCaption") = DevExpress.Data.ColumnSortOrder.Ascending
                    .ColumnSortOrder("MTSource") = DevExpress.Data.ColumnSortOrder.Ascending
                End If
            End With
        End Sub

        Public Overrides ReadOnly Property LoadingIndication() As LoadIndication
            Get
                Return LoadIndication.Allways
            End Get
        End Property

        ''' <summary>
        ''' Add and CreateCopy both open the dialog in NewMode. CreateCopy passes True so Invoke
        ''' pre-fills the controls from the focused row.
        ''' </summary>
        Public Overrides Sub Add()
            Dim ced As New ComplectsEditDialog(DialogWindowMode.NewMode, Me)
            ced.Invoke()
        End Sub

        Public Overrides Sub CreateCopy()
            Dim ced As New ComplectsEditDialog(DialogWindowMode.NewMode, Me)
            ced.Invoke(True)
        End Sub

        Public Overrides Sub Edit()
            Dim ced As New ComplectsEditDialog(DialogWindowMode.EditMode, Me)
            ced.Invoke()
        End Sub

        Public Overrides Sub View()
            Dim ced As New ComplectsEditDialog(DialogWindowMode.ViewMode, Me)
            ced.Invoke()
        End Sub

        ''' <summary>
        ''' Works on the focused row of Main.CurrentViewPanel and returns silently when there is no
        ''' panel or no focused row.
        ''' </summary>
        Public Overrides Sub Delete()
            If Main.CurrentViewPanel Is Nothing Then Exit Sub
            Dim mtcpr As MTComplectsPartsRow = DirectCast(Main.CurrentViewPanel.FocusedRow, MTComplectsPartsRow)
            If mtcpr Is Nothing Then Exit Sub

            Dim Provider As QuataVik.Accountant.BusinessObjects.Directories.MTComplectsPartsDataProvider = MyClass.InnerDataProvider

            ' The prompt names the row as "destination - source" when destinations are mixed,
            ' otherwise by source alone. No is the default button, so pressing Enter does not
            ' delete.
            If MessageBox.Show(String.Format(QuataVik.Core.Resources.ConfRecordDel, If(MyClass.bShowMTDestColumn, mtcpr.MTDest & " - " & mtcpr.MTSource, mtcpr.MTSource)), BusinessObjects.Common.CommonConst.ProgramName, System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question, System.Windows.MessageBoxResult.No) = System.Windows.MessageBoxResult.Yes Then
                Main.BOS.BeginTrans()
                ' The row's TS value is passed together with the three key fields.
                Provider.Delete(mtcpr.MTDestID, mtcpr.Type, mtcpr.MTSourceID, mtcpr.TS)
                Main.BOS.CommitTrans()
                ' A row is identified by destination ID, type and source ID. The panel is updated
                ' with that key so it can drop the deleted row.
                Dim mtcpr_key As New Accountant.BusinessObjects.Directories.MTComplectsPartsRow.MTComplectsPartsRowKey()
                mtcpr_key.MTDestID = mtcpr.MTDestID
                mtcpr_key.Type = mtcpr.Type
                mtcpr_key.MTSourceID = mtcpr.MTSourceID
                Main.CurrentViewPanel.Update(mtcpr_key, True)
            End If
        End Sub
#End Region

#Region "internal dialog class"

        ''' <summary>
        ''' One dialog instance is created per operation. Its mode, provider, destination ID and
        ''' flag are copied from the owning view in the constructor.
        ''' </summary>
        Private Class ComplectsEditDialog
            Inherits DialogWindow

            Private provider As QuataVik.Accountant.BusinessObjects.Directories.MTComplectsPartsDataProvider
            Private MyintMTDestID As Integer
            Private bShowMTDestColumn As Boolean

            ''' <summary>
            ''' Declared WithEvents so the Handles clauses below attach once Invoke assigns the
            ''' controls.
            ''' </summary>
            Private WithEvents DD_MTDest As DropDownControl
            Private WithEvents DD_Type As DropDownControl
            Private WithEvents DD_MTSource As DropDownControl
            Private CE_QTY As PopupCalcEditExt
            Private CE_ComplectQTY As PopupCalcEditExt
            Private CE_SummPart As PopupCalcEditExt

#Region "Constructor"
            Public Sub New(ByVal mode As DialogWindowMode, ByVal idv As MTComplectsPartsDataView)
                MyBase.New(DirectCast(Nothing, System.Windows.Window))

                MyBase.Mode = mode
                MyBase.HelpId = idv.HelpID

                MyClass.provider = idv.InnerDataProvider
                MyClass.MyintMTDestID = idv.MyintMTDestID
                MyClass.bShowMTDestColumn = idv.bShowMTDestColumn

                MyBase.Caption = Accountant.BusinessObjects.Resources.Resources.MTComplectPart
            End Sub
#End Region

#Region "dialog methods"
            ''' <summary>
            ''' Builds every control, then fills them. Edit, View and copy modes take values from
            ''' the focused row, using empty codes and zero amounts when there is none. New mode
            ''' defaults the type to "1". Values needed later by validation are stashed in
            ''' Properties.
            ''' </summary>
            Friend Overloads Sub Invoke(Optional ByVal forCreateCopy As Boolean = False)
                Dim mtcpr As QuataVik.Accountant.BusinessObjects.Directories.MTComplectsPartsRow = Nothing
                If Main.CurrentViewPanel IsNot Nothing Then
                    mtcpr = DirectCast(Main.CurrentViewPanel.FocusedRow, Accountant.BusinessObjects.Directories.MTComplectsPartsRow)
                End If

                ' One MaterialsDataView instance backs both the destination and source dropdowns.
                ' The source dropdown's view is replaced later by InnerType_EditValueChanged
                ' according to the type.
                Dim mdv As New MaterialsDataView(False, True, False)
                If MyClass.bShowMTDestColumn Then
                    DD_MTDest = AddDropDownControl("MTDest", QuataVik.Core.Resources.Complect, mdv, True, False, False, True, 12)
                    ' The destination is locked in Edit as well as View because EditValidation
                    ' rebuilds the old row key from the destination currently in this control, so
                    ' changing it would target the wrong row.
                    DD_MTDest.IsReadOnly = MyClass.Mode = DialogWindowMode.EditMode OrElse MyClass.Mode = DialogWindowMode.ViewMode
                End If
                DD_Type = AddDropDownControl("Type", QuataVik.Core.Resources.TypeWord, New DirectoriesInner.ComplectPartTypesDataView(False), True, False, False, True, -1)
                ' Type and source stay editable in Edit mode. Their old values are kept in
                ' Properties and sent to provider.Edit next to the new ones.
                DD_Type.IsReadOnly = MyClass.Mode = DialogWindowMode.ViewMode

                DD_MTSource = AddDropDownControl("MTSource", QuataVik.Core.Resources.Code, mdv, True, False, False, True, 12)
                DD_MTSource.IsReadOnly = MyClass.Mode = DialogWindowMode.ViewMode


                CE_QTY = AddNumericControl("QTY", QuataVik.Core.Resources.Quantity, 15, 3, True, False, True, False)
                CE_QTY.IsReadOnly = MyClass.Mode = DialogWindowMode.ViewMode

                CE_ComplectQTY = AddNumericControl("ComplectQTY", QuataVik.Core.Resources.ComplectQty, 15, 3, True, False, True, False)
                CE_ComplectQTY.IsReadOnly = MyClass.Mode = DialogWindowMode.ViewMode
                ' A new part defaults to a complect quantity of 1.
                CE_ComplectQTY.EditValue = Decimal.One

                CE_SummPart = AddNumericControl("SummPart", Accountant.BusinessObjects.Resources.Resources.SummaPart, 15, 3, False, False, True, False)
                CE_SummPart.IsReadOnly = MyClass.Mode = DialogWindowMode.ViewMode

                ' A copy runs in NewMode but still takes the focused row's values. It is then
                ' saved by AddValidation as a new row.
                If MyClass.Mode = DialogWindowMode.EditMode OrElse MyClass.Mode = DialogWindowMode.ViewMode OrElse forCreateCopy Then
                    DD_Type.Code = If(mtcpr Is Nothing, "", mtcpr.Type)
                    DD_MTSource.Code = If(mtcpr Is Nothing, "", mtcpr.MTSource)
                    If MyClass.bShowMTDestColumn Then
                        DD_MTDest.Code = If(mtcpr Is Nothing, "", mtcpr.MTDest)
                    End If

                    CE_QTY.EditValue = If(mtcpr Is Nothing, Decimal.Zero, mtcpr.QTY)
                    CE_ComplectQTY.EditValue = If(mtcpr Is Nothing, Decimal.Zero, mtcpr.ComplectQTY)
                    CE_SummPart.EditValue = If(mtcpr Is Nothing, Decimal.Zero, mtcpr.SummPart)
                    If MyClass.Mode = DialogWindowMode.EditMode Then
                        ' Only Edit mode records the old source ID and type; EditValidation reads
                        ' them back to address the existing row.
                        MyClass.Properties.Add("MTSourceOldID", If(mtcpr Is Nothing, -1, mtcpr.MTSourceID))
                        MyClass.Properties.Add("TypeOld", If(mtcpr Is Nothing, "", mtcpr.Type))
                    End If
                Else
                    ' Type "1" is the material type, matching the MaterialsDataView that the
                    ' source dropdown starts with.
                    DD_Type.Code = "1"
                    ' In the all-destinations mode a new part is pre-assigned to the focused row's
                    ' destination, which is convenient when adding several parts to one complect.
                    If MyClass.bShowMTDestColumn AndAlso Not IsNothing(Main.CurrentViewPanel) AndAlso
                        Not IsNothing(Main.CurrentViewPanel.FocusedRow) Then
                        DD_MTDest.Code = If(mtcpr Is Nothing, "", mtcpr.MTDest)
                    End If
                End If

                ' For type "2" the SummPart field is hidden right away, matching what
                ' InnerType_EditValueChanged does for that type.
                If DD_Type.Code = "2" Then
                    DirectCast(CE_SummPart.Parent, LayoutItemWithRequired).Visibility = System.Windows.Visibility.Collapsed
                End If

                ' With a fixed destination there is no destination control. The material is loaded
                ' once to set the ComplectQTY mask (3 decimals when its unit is fractional, else
                ' 0). Its ID and code are stored for AddValidation and EditValidation.
                If Not MyClass.bShowMTDestColumn Then
                    Dim mtcr As New Accountant.BusinessObjects.Material(Main.BOS, MyClass.MyintMTDestID, False, True)
                    CE_ComplectQTY.Mask = GetCurrencyFormat(15, If(mtcr.UnitFraction, 3, 0))

                    MyClass.Properties.Add("MTDestID", MyClass.MyintMTDestID)
                    MyClass.Properties.Add("MTDestCode", mtcr.MTCode)
                End If

                ' The row's TS is stored only for Edit mode, where EditValidation casts it back to
                ' Byte() for provider.Edit.
                If MyClass.Mode = DialogWindowMode.EditMode Then
                    If mtcpr IsNot Nothing Then
                        MyClass.Properties.Add("TS", mtcpr.TS)
                    End If
                    MyClass.SetFocusOnActivation = DD_Type
                End If

                MyClass.ShowDialog()
            End Sub

            ''' <summary>
            ''' Runs the type logic with bFromLoaded True so the source dropdown gets the right data
            ''' view without clearing the values Invoke just loaded.
            ''' </summary>
            Private Sub ComplectsDialog_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
                Try
                    InnerType_EditValueChanged(True)

                Catch ex As Exception
                    ErrorHandler(ex)
                End Try
            End Sub

            Private Sub DD_Type_EditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_Type.EditValueChanged
                Try
                    InnerType_EditValueChanged()

                Catch ex As Exception
                    ErrorHandler(ex)
                End Try
            End Sub

            ''' <summary>
            ''' Reloads the chosen material or service to set the quantity mask from its unit (3
            ''' decimals if fractional, else 0) and resets the quantity to 0. An empty source code
            ''' leaves the mask and quantity untouched.
            ''' </summary>
            Private Sub DD_MTSource_EditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_MTSource.EditValueChanged
                Try
                    If Not String.IsNullOrWhiteSpace(DD_MTSource.Code) Then
                        If DD_Type.Code = "1" Then
                            Dim mtcr As New Accountant.BusinessObjects.Material(Main.BOS, DD_MTSource.Code, False, True)
                            CE_QTY.Mask = GetCurrencyFormat(15, If(mtcr.UnitFraction, 3, 0))
                        ElseIf DD_Type.Code = "2" Then
                            Dim scr As New Accountant.BusinessObjects.Service(Main.BOS, DD_MTSource.Code, False, True)
                            CE_QTY.Mask = GetCurrencyFormat(15, If(scr.UnitFraction, 3, 0))
                        End If
                        CE_QTY.EditValue = Decimal.Zero
                    End If
                Catch ex As Exception
                    ErrorHandler(ex)
                End Try
            End Sub

            ''' <summary>
            ''' Re-masks ComplectQTY from the new destination's unit and resets it to 1. The flag
            ''' guard covers the fixed-destination mode, where DD_MTDest is never created.
            ''' </summary>
            Private Sub DD_MTDest_EditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_MTDest.EditValueChanged
                Try
                    If MyClass.bShowMTDestColumn AndAlso Not String.IsNullOrWhiteSpace(DD_MTDest.Code) Then
                        Dim mtcr As New Accountant.BusinessObjects.Material(Main.BOS, DD_MTDest.Code, False, True)
                        CE_ComplectQTY.Mask = GetCurrencyFormat(15, If(mtcr.UnitFraction, 3, 0))
                        CE_ComplectQTY.EditValue = Decimal.One
                    End If
                Catch ex As Exception
                    ErrorHandler(ex)
                End Try
            End Sub

            ''' <summary>
            ''' Type "1" points the source lookup at materials and shows SummPart. Type "2" points
            ''' it at services and hides SummPart, and any other code leaves the lookup as it is.
            ''' Unless called from Loaded, the source and amounts are reset to the same defaults
            ''' NextPressed uses.
            ''' </summary>
            Private Sub InnerType_EditValueChanged(Optional ByVal bFromLoaded As Boolean = False)
                If DD_Type.Code = "1" Then
                    DD_MTSource.DataView = New MaterialsDataView(False, True, False)
                    DirectCast(CE_SummPart.Parent, LayoutItemWithRequired).Visibility = System.Windows.Visibility.Visible
                ElseIf DD_Type.Code = "2" Then
                    DD_MTSource.DataView = New ServicesDataView(True, False)
                    DirectCast(CE_SummPart.Parent, LayoutItemWithRequired).Visibility = System.Windows.Visibility.Collapsed
                End If
                ' Re-checks the current source code against the newly assigned data view.
                DD_MTSource.DoValidate()
                If Not bFromLoaded Then
                    DD_MTSource.Code = ""
                    CE_QTY.EditValue = Decimal.Zero
                    CE_ComplectQTY.EditValue = Decimal.One
                    CE_SummPart.EditValue = Decimal.Zero
                End If
            End Sub


            ''' <summary>
            ''' Prepares the dialog for another part of the same complect: the destination and type
            ''' are kept, and the source and amounts are cleared. Focus moves to the source.
            ''' </summary>
            Private Sub ComplectsDialog_NextPressed(window As DialogWindow) Handles Me.NextPressed
                CE_QTY.EditValue = Decimal.Zero
                DD_MTSource.Code = ""
                CE_ComplectQTY.EditValue = Decimal.One
                CE_SummPart.EditValue = Decimal.Zero
                SetFocus(DD_MTSource, True)
            End Sub

            ''' <summary>
            ''' Dispatches on mode, so View mode saves nothing. Any exception, including the
            ''' ASException thrown for an unknown code, is reported and marks the window invalid
            ''' with focus on the source dropdown.
            ''' </summary>
            Private Sub ComplectsDialog_WindowValidation(window As DialogWindow, args As DialogWindowValidationArgs) Handles Me.WindowValidation
                Try
                    If MyClass.Mode = DialogWindowMode.NewMode Then
                        AddValidation()

                    ElseIf MyClass.Mode = DialogWindowMode.EditMode Then
                        EditValidation()

                    End If
                Catch ex As Exception
                    ErrorHandler(ex)
                    args.isValid = False
                    args.SetFocusWhenInvalidSave = DD_MTSource
                End Try
            End Sub

            ''' <summary>
            ''' Resolves the destination either through the material cache by code or from the
            ''' stored Properties. It then resolves the source through the material cache for type
            ''' "1" and the service cache for any other type before calling provider.Add.
            ''' </summary>
            Private Sub AddValidation()
                Dim MyintMTDestID As Integer
                Dim MyMTDestCode As String

                If MyClass.bShowMTDestColumn Then
                    Dim mcr As BusinessObjects.Directories.MaterialsCacheRow = Main.BOS.Cache.Materials.GetMaterialByCode(DD_MTDest.Code, True)
                    If mcr Is Nothing Then
                        Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.MaterialNotExist, DD_MTDest.Code.Trim()))
                    End If
                    MyintMTDestID = mcr.MTID
                    MyMTDestCode = mcr.MTCode
                Else
                    MyintMTDestID = DirectCast(MyClass.Properties("MTDestID"), Integer)
                    MyMTDestCode = DirectCast(MyClass.Properties("MTDestCode"), String)
                End If

                Dim MyintMTSourceID As Integer
                Dim MyMTSourceCode As String
                If DD_Type.Code = "1" Then
                    Dim mcr As QuataVik.Accountant.BusinessObjects.Directories.MaterialsCacheRow = Main.BOS.Cache.Materials.GetMaterialByCode(DD_MTSource.Code, True)
                    If mcr Is Nothing Then
                        Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.MaterialNotExist, DD_MTSource.Code.Trim()))
                    End If
                    MyintMTSourceID = mcr.MTID
                    MyMTSourceCode = mcr.MTCode

                    ' A material cannot be part of itself: destination 42 with material source 42
                    ' is rejected. Service sources skip this check because their IDs come from the
                    ' service cache, not the material cache.
                    If MyintMTDestID = MyintMTSourceID Then
                        Throw New ASException(QuataVik.Core.Resources.InvalidComplectMt)
                    End If
                Else
                    Dim scr As QuataVik.Accountant.BusinessObjects.Directories.ServicesCacheRow = Main.BOS.Cache.Services.GetServiceByCode(DD_MTSource.Code, True)
                    If scr Is Nothing Then
                        Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.ServiceNotExist, DD_MTSource.Code.Trim()))
                    End If
                    MyintMTSourceID = scr.ServID
                    MyMTSourceCode = scr.ServCode
                End If

                ' The Add call is wrapped in a transaction. The new row's key is then pushed to
                ' the panel so it appears without a full reload.
                Main.BOS.BeginTrans()
                provider.Add(MyintMTDestID, DD_Type.Code, MyintMTSourceID, CE_QTY.Value,
                             CE_ComplectQTY.Value,
                             CE_SummPart.Value,
                             MyMTDestCode, MyMTSourceCode)

                Main.BOS.CommitTrans()
                If Main.CurrentViewPanel IsNot Nothing Then
                    Dim key As New Accountant.BusinessObjects.Directories.MTComplectsPartsRow.MTComplectsPartsRowKey
                    key.MTDestID = MyintMTDestID
                    key.Type = DD_Type.Code
                    key.MTSourceID = MyintMTSourceID
                    Main.CurrentViewPanel.Update(key, True)
                End If
            End Sub

            ''' <summary>
            ''' Resolves the destination and source the same way AddValidation does. It then
            ''' replaces the row addressed by the stored old type and old source ID, passing the
            ''' stored TS.
            ''' </summary>
            Private Sub EditValidation()
                Dim typeOld As String = DirectCast(MyClass.Properties("TypeOld"), String)
                Dim MTSourceOldID As Integer = DirectCast(MyClass.Properties("MTSourceOldID"), Integer)
                Dim MyintMTDestID As Integer
                Dim MyMTDestCode As String

                If MyClass.bShowMTDestColumn Then
                    Dim mcr As BusinessObjects.Directories.MaterialsCacheRow = Main.BOS.Cache.Materials.GetMaterialByCode(DD_MTDest.Code, True)
                    If mcr Is Nothing Then
                        Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.MaterialNotExist, DD_MTDest.Code.Trim()))
                    End If
                    MyintMTDestID = mcr.MTID
                    MyMTDestCode = mcr.MTCode
                Else
                    MyintMTDestID = DirectCast(MyClass.Properties("MTDestID"), Integer)
                    MyMTDestCode = DirectCast(MyClass.Properties("MTDestCode"), String)
                End If

                Dim MyintMTSourceID As Integer
                Dim MyMTSourceCode As String
                If DD_Type.Code = "1" Then
                    Dim mcr As QuataVik.Accountant.BusinessObjects.Directories.MaterialsCacheRow = Main.BOS.Cache.Materials.GetMaterialByCode(DD_MTSource.Code, True)
                    If mcr Is Nothing Then
                        Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.MaterialNotExist, DD_MTSource.Code.Trim()))
                    End If
                    MyintMTSourceID = mcr.MTID
                    MyMTSourceCode = mcr.MTCode

                    If MyintMTDestID = MyintMTSourceID Then
                        Throw New ASException(QuataVik.Core.Resources.InvalidComplectMt)
                    End If
                Else
                    Dim scr As QuataVik.Accountant.BusinessObjects.Directories.ServicesCacheRow = Main.BOS.Cache.Services.GetServiceByCode(DD_MTSource.Code, True)
                    If scr Is Nothing Then
                        Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.ServiceNotExist, DD_MTSource.Code.Trim()))
                    End If
                    MyintMTSourceID = scr.ServID
                    MyMTSourceCode = scr.ServCode
                End If

                Main.BOS.BeginTrans()
                provider.Edit(MyintMTDestID, typeOld, DD_Type.Code, MTSourceOldID, MyintMTSourceID,
                              CE_QTY.Value,
                              CE_ComplectQTY.Value,
                              CE_SummPart.Value,
                              DirectCast(MyClass.Properties("TS"), Byte()),
                              MyMTDestCode, MyMTSourceCode)
                Main.BOS.CommitTrans()
                ' Both keys are refreshed because a changed type or source gives the row a new
                ' key. For example, moving from type "1" source 7 to type "2" source 3 updates
                ' (dest, "1", 7) and then (dest, "2", 3), reusing one key object.
                If Main.CurrentViewPanel IsNot Nothing Then
                    Dim key As New Accountant.BusinessObjects.Directories.MTComplectsPartsRow.MTComplectsPartsRowKey
                    key.MTDestID = MyintMTDestID
                    key.Type = typeOld
                    key.MTSourceID = MTSourceOldID
                    Main.CurrentViewPanel.Update(key, True)

                    key.MTDestID = MyintMTDestID
                    key.Type = DD_Type.Code
                    key.MTSourceID = MyintMTSourceID
                    Main.CurrentViewPanel.Update(key, True)
                End If
            End Sub

#End Region

        End Class

#End Region

    End Class
End Namespace
