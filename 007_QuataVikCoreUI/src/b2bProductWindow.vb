' Edits a product or service record in a document window: ConstructUI builds the editors and the
' units grid, then OnNew, OnEdit or OnView copies Doc into them through LoadDataToControls.
' FillDocument copies the editors back into Doc when it is stored, and AfterStore refreshes the
' matching data view panel row. The units grid is bound to UnitsList, whose rows are the
' document's own unit objects, and grid handlers keep at most one default unit. ConstructUI must
' run before the mode methods, since they use the editors and UnitsList that it creates.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports QuataVik.Core.UI.b2bClient
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.LayoutControl

Public Class b2bProductWindow
    Inherits PODocumentWindow(Of QuataVik.Core.b2bProduct)

    Private TE_Code As TextEditExt
    Private WithEvents TE_Name As TextEditExt
    Private TE_FullName As TextEditExt
    Private DD_CPA As DropDownControl
    Private DD_Category As DropDownControl
    Private mDescription As MemoEditControl
    Private chk_IsService As CheckEditExt
    Private chk_IsWebAccess As CheckEditExt
    Private mIsClosed As CheckEditExt
    Private TE_Id As TextEditExt

    Private ColUnit As DocumentGridColumn
    Private ColDefault As DocumentGridColumn


    Private mImageEdit As New ImageEdit
    Private UnitsList As BindingList(Of b2bUnitRow)
    Private WithEvents UnitsGrid As DocumentGridControl
    Private WithEvents UnitsView As TableView

    ''' <summary>
    ''' Replaces Doc with an instance built from the hosting BOS with the current Id, so any
    ''' in-memory changes to the old instance are left behind.
    ''' </summary>
    Protected Overrides Sub ReLoadPersistableObject()
        Doc = New b2bProduct(Settings.HostingEnvironment.BOS, Doc.Id)
    End Sub

    ''' <summary>
    ''' The caption follows IsService, which this window shows read-only and never writes back, so
    ''' it cannot change while the window is open.
    ''' </summary>
    Protected Overrides ReadOnly Property Caption() As String
        Get
            If Not Doc.IsService Then
                Return Core.Resources.Product
            Else
                Return Core.Resources.Service
            End If

        End Get
    End Property

    Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()
        Dim headGroup = AddLayoutGroup(Nothing, LayoutGroupView.Group, Orientation.Horizontal)
        Dim LGroup = AddLayoutGroup(headGroup, LayoutGroupView.Group, Orientation.Vertical)
        Dim LPict As LayoutGroup = AddLayoutGroup(headGroup, LayoutGroupView.Group, Orientation.Horizontal)
        LPict.VerticalAlignment = VerticalAlignment.Top
        LPict.HorizontalAlignment = HorizontalAlignment.Left
        ' A fixed 120 by 120 picture box with uniform stretch, where a click always opens the load
        ' dialog and tabbing skips it.
        With mImageEdit
            .ShowMenu = True
            .ShowMenuMode = ShowMenuMode.Always
            .ShowLoadDialogOnClickMode = ShowLoadDialogOnClickMode.Always
            .IsTabStop = False
            .Height = 120
            .Width = 120
            .Stretch = Stretch.Uniform
        End With
        LPict.Children.Add(mImageEdit)


        TE_Code = AddStringControl(LGroup, Core.Resources.Code, True, 20)
        ' Code, Name, FullName and Description all share the trimming handler, so stored text has
        ' no surrounding whitespace.
        AddHandler TE_Code.EditValueChanged, AddressOf CommonEventHandlers.TrimEditValueChanged
        TE_Name = AddStringControl(LGroup, Core.Resources.Name, True, 50)
        AddHandler TE_Name.EditValueChanged, AddressOf CommonEventHandlers.TrimEditValueChanged
        TE_FullName = AddStringControl(LGroup, Core.Resources.FullName, True, 250, HorizontalAlignment.Stretch)
        AddHandler TE_FullName.EditValueChanged, AddressOf CommonEventHandlers.TrimEditValueChanged
        DD_CPA = AddDropDownControl(LGroup, Core.Resources.CPACodeShort, False, New b2bCPACodesDataViewBase, False, HorizontalAlignment.Stretch)
        DD_Category = AddDropDownControl(LGroup, Core.Resources.Category, False, New b2bCategoriesDataViewBase(True, True, False), False, HorizontalAlignment.Stretch)
        ' Passing Nothing as the parent puts the description outside the left column group, as
        ' with the Id box and the units grid.
        mDescription = AddMemoControl(Nothing, Core.Resources.Description, False, 4000, HorizontalAlignment.Stretch)
        With mDescription
            .Height = 70
            .VerticalScrollBarVisibility = ScrollBarVisibility.Auto
            .TextWrapping = TextWrapping.Wrap
            .VerticalContentAlignment = VerticalAlignment.Top
            .AcceptsReturn = True
        End With
        AddHandler mDescription.EditValueChanged, AddressOf CommonEventHandlers.TrimEditValueChanged
        chk_IsService = AddBooleanControl(LGroup, Core.Resources.IsService, HorizontalAlignment.Left, False)
        ' Read-only in every mode, and FillDocument never reads it, so it only displays the stored
        ' service flag.
        chk_IsService.IsReadOnly = True
        chk_IsWebAccess = AddBooleanControl(LGroup, Core.Resources.IsAvailableOnPatverSite, HorizontalAlignment.Left, False)

        mIsClosed = AddBooleanControl(LGroup, Core.Resources.Closed, HorizontalAlignment.Left, False)
        TE_Id = AddStringControl(Nothing, "Id", True, 10, HorizontalAlignment.Left)
        TE_Id.IsReadOnly = True

        ' Grid columns bind by property name to b2bUnitRow (Name, BarCodesString, HasFraction,
        ' IsDefault); ColUnit and ColDefault are kept so UnitsView_CellValueChanged can tell which
        ' column changed.
        UnitsGrid = AddGrid(Nothing, Core.Resources.MeasureUnits, HorizontalAlignment.Stretch, VerticalAlignment.Stretch, False)

        With UnitsGrid
            .IsRequired = True
            UnitsView = .View
            ColUnit = .AddDropDownColumn("Name", Core.Resources.MeasureUnit, Settings.HostingEnvironment.GetMeasurementUnitsDataView, False, False)
            .AddStringColumn("BarCodesString", Core.Resources.BarCodes, 105, True)
            .AddBooleanColumn("HasFraction", Core.Resources.Fraction)
            ColDefault = .AddBooleanColumn("IsDefault", Core.Resources.Fixed)
            ' Created empty here and made the grid's ItemsSource in LoadDataToControls.
            UnitsList = New BindingList(Of b2bUnitRow)
        End With

        MinWidth = SizeCalculator.Width(500)
        MinHeight = SizeCalculator.Height(400)
        RegistryKey = "b2bProduct"
        ' Saved window size is stored under the registry key set just above, with 1090 by 620 used
        ' when nothing was saved.
        RestoreSettings(1090, 620)
    End Sub

    Protected Overrides Sub OnNew()
        MyBase.OnNew()
        LoadDataToControls()
        ' A new record cannot be closed; LoadDataToControls already locks this box for Id 0, and
        ' this repeats it after loading.
        mIsClosed.IsReadOnly = True
    End Sub

    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()
        LoadDataToControls()
        Me.SetFocusOnActivation = TE_Name
    End Sub
    Protected Overrides Sub OnView()
        MyBase.OnView()
        LoadDataToControls()
        ' Every editor is locked after loading; the Id box is already read-only from ConstructUI.
        TE_Code.IsReadOnly = True
        TE_Name.IsReadOnly = True
        TE_FullName.IsReadOnly = True
        DD_CPA.IsReadOnly = True
        DD_Category.IsReadOnly = True
        chk_IsService.IsReadOnly = True
        chk_IsWebAccess.IsReadOnly = True
        mDescription.IsReadOnly = True
        mImageEdit.IsReadOnly = True
        UnitsGrid.IsReadOnly = True
        mIsClosed.IsReadOnly = True
    End Sub

    Protected Overrides Sub OnNewAfterSave()
        ' A fresh document must exist before the base call, and the editors are then cleared by
        ' hand instead of through LoadDataToControls. This avoids adding one more image handler,
        ' while web access takes the new document's default.
        Doc = New b2bProduct(Settings.HostingEnvironment.BOS)
        MyBase.OnNewAfterSave()
        TE_Code.EditValue = ""
        TE_Name.EditValue = ""
        TE_FullName.EditValue = ""
        mImageEdit.EditValue = Nothing
        mDescription.EditValue = ""
        DD_CPA.Code = ""
        DD_Category.Code = ""
        UnitsList.Clear()
        chk_IsService.IsChecked = False
        chk_IsWebAccess.IsChecked = Doc.IsWebAccess
        TE_Id.EditValue = Doc.Id.ToString
        mIsClosed.IsChecked = False
        mIsClosed.IsReadOnly = True
        Me.SetFocusOnActivation = TE_Code
    End Sub


    Private Sub LoadDataToControls()
        With Doc
            TE_Code.EditValue = .Code
            ' Setting the name raises TE_Name_EditValueChanged, which may copy it into the full
            ' name; the next line then restores the stored full name.
            TE_Name.EditValue = .Name
            TE_FullName.EditValue = .FullName
            DD_CPA.Code = .CPACode
            DD_Category.Code = .Category
            chk_IsService.IsChecked = .IsService
            chk_IsWebAccess.IsChecked = .IsWebAccess
            ' The document's own unit rows go into the list, so grid edits change them directly.
            UnitsList.Clear()
            For Each UnitRow In .ProductUnits
                ' Barcodes are joined with a leading comma that Substring(1) removes, e.g.
                ' {"A","B"} gives ",A,B" and then "A,B"; a Nothing or empty list leaves "".
                UnitRow.BarCodesString = ""
                If Not UnitRow.BarCodes Is Nothing AndAlso UnitRow.BarCodes.Count <> 0 Then
                    For Each barcode In UnitRow.BarCodes
                        UnitRow.BarCodesString += "," & barcode
                    Next
                    UnitRow.BarCodesString = UnitRow.BarCodesString.Substring(1)
                End If
                UnitsList.Add(UnitRow)
            Next
            UnitsGrid.ItemsSource = UnitsList
            ' UBound of an empty array is -1, so an empty image leaves the picture box unchanged.
            If Not IsNothing(.Image) AndAlso UBound(.Image) > -1 Then
                mImageEdit.EditValue = .Image
                mImageEdit.UpdateLayout()
            End If
            AddHandler mImageEdit.EditValueChanged, Sub(s, args) CommonEventHandlers.ConvertImageEditValueChanged(s, args, 50)
            mDescription.EditValue = .Description
            TE_Id.EditValue = .Id.ToString
            mIsClosed.IsChecked = .IsClosed
            ' Closing is only allowed for a saved record, that is one with a nonzero Id.
            mIsClosed.IsReadOnly = .Id = 0
        End With
    End Sub

    Protected Overrides Sub FillDocument(sr As StoreRequest)
        With Doc
            .Code = TE_Code.Text
            .Name = TE_Name.Text
            .FullName = TE_FullName.Text
            .CPACode = DD_CPA.Code
            .Category = DD_Category.Code
            .IsWebAccess = chk_IsWebAccess.IsChecked
            .IsClosed = mIsClosed.IsChecked
            ' ProductUnits is rebuilt from UnitsList, so rows added or removed in the grid reach
            ' the document.
            .ProductUnits.Clear()
            For Each UnitRow In UnitsList
                UnitRow.BarCodesList.Clear()
                If Not String.IsNullOrWhiteSpace(UnitRow.BarCodesString) Then
                    ' The text is split on commas, blank pieces are skipped and the rest trimmed,
                    ' e.g. "A, ,B " gives A and B; all-blank text leaves the list empty.
                    Dim BarcodesListArray() As String = Split(UnitRow.BarCodesString, ",")
                    For i As Integer = 0 To UBound(BarcodesListArray)
                        If Not String.IsNullOrWhiteSpace(BarcodesListArray(i)) Then UnitRow.BarCodesList.Add(BarcodesListArray(i).Trim)
                    Next
                End If
                .ProductUnits.Add(UnitRow)
            Next
            .Description = mDescription.Text
            ' An image already held as a byte array is cast directly, and an empty box converts to
            ' Nothing. Any other value makes the cast throw, and the catch converts it with the
            ' shared helper.
            Try
                .Image = CType(mImageEdit.EditValue, Byte())
            Catch ex As Exception
                .Image = CommonEventHandlers.ConvertImageToByteArray(mImageEdit.EditValue, 50)
            End Try
        End With
    End Sub


    ''' <summary>
    ''' Maps a field name to its editor and returns Nothing for any other name, including the CPA
    ''' and category fields.
    ''' </summary>
    Protected Overrides Function ControlByName(name As String) As Control
        Select Case name
            Case "Code"
                Return TE_Code
            Case "Name"
                Return TE_Name
            Case "FullName"
                Return TE_FullName
            Case "Units"
                Return UnitsGrid
            Case "IsClosed"
                Return mIsClosed
            Case "IsWebAccess"
                Return chk_IsWebAccess
        End Select
        Return Nothing
    End Function

    Protected Overrides Sub AfterStore(ByVal sr As StoreRequest, ByVal isNewDocument As Boolean)
        With Doc
            Dim DVP As DataViewPanel = Settings.HostingEnvironment.FindDataViewPanel(dvpID)
            ' Refreshes the stored record's row in the data view panel found by dvpID; nothing
            ' happens when that panel is not open.
            If Not DVP Is Nothing Then DVP.Update(.Id, True)
        End With
    End Sub

    Private Sub UnitsGrid_AddingRow(sender As Object, e As DocumentGridAddingRowEventArgs) Handles UnitsGrid.AddingRow
        ' The new row is appended, so its list index is Count - 1, and that index is handed back
        ' to the grid through e.rowNumber.
        UnitsList.Add(New b2bUnitRow)
        ' The first unit becomes the default one
        If UnitsList.Count = 1 Then UnitsList(UnitsList.Count - 1).IsDefault = True
        e.rowNumber = UnitsList.Count - 1
    End Sub

    Private Sub UnitsGrid_DublicatingRow(sender As Object, e As DocumentGridDublicatingRowEventArgs) Handles UnitsGrid.DublicatingRow
        ' Duplicates only when the grid returns a row for the handle; the copy is appended and its
        ' IsDefault cleared so the original keeps the only default.
        Dim copyproduct = CType(UnitsGrid.Grid.GetRow(e.rowHandle), b2bUnitRow)
        If Not copyproduct Is Nothing Then
            UnitsList.Add(New b2bUnitRow)
            Dim newUnit As b2bUnitRow = UnitsList(UnitsList.Count - 1)
            copyproduct.Clone(newUnit)
            newUnit.IsDefault = False
            e.newRowNumber = UnitsList.Count - 1
        End If
    End Sub

    Private Sub UnitsView_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles UnitsView.CellValueChanged
        Dim line = CType(UnitsGrid.Grid.GetRow(e.RowHandle), b2bUnitRow)
        If Not line Is Nothing Then
            ' Picking a unit resets Id to 0 and stores the chosen name, while a blank pick clears
            ' the whole row. On failure the row is cleared and the error is reported, and
            ' RefreshData then shows the reset values.
            If e.Column Is ColUnit Then
                Try
                    If e.Value Is Nothing OrElse String.IsNullOrWhiteSpace(e.Value.ToString) Then
                        line.Id = 0
                        line.Name = ""
                        line.BarCodesString = ""
                        line.BarCodesList = New List(Of String)
                        line.HasFraction = False
                        line.IsDefault = False
                    Else
                        line.Id = 0
                        line.Name = e.Value.ToString
                    End If
                Catch ex As Exception
                    line.Id = 0
                    line.Name = ""
                    line.BarCodesList = New List(Of String)
                    line.HasFraction = False
                    line.IsDefault = False
                    Settings.ErrorHandler(ex)
                End Try
                UnitsGrid.Grid.RefreshData()
            ElseIf e.Column Is ColDefault AndAlso CBool(e.Value) Then
                For rindex As Integer = 0 To UnitsList.Count - 1
                    ' The comparison goes through row handles because the grid's row order can
                    ' differ from the list order. For example, with three rows and row 1 checked,
                    ' rows 0 and 2 are cleared and redrawn.
                    Dim rhandle As Integer = UnitsGrid.Grid.GetRowHandleByListIndex(rindex)
                    If rhandle <> e.RowHandle Then
                        UnitsList(rindex).IsDefault = False
                        UnitsGrid.Grid.RefreshRow(rhandle)
                    End If
                Next
            End If
        End If
    End Sub

    Private Sub TE_Name_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles TE_Name.EditValueChanged
        ' Full name follows the name while it is blank or still equal to the previous name. It
        ' never overwrites text the user typed.
        If String.IsNullOrWhiteSpace(TE_FullName.Text) OrElse TE_FullName.Text = Convert.ToString(e.OldValue) Then
            ' For example, with Name and FullName both "Bolt", renaming to "Bolt M6" also sets
            ' FullName to "Bolt M6".
            TE_FullName.EditValue = TE_Name.Text
        End If
    End Sub

End Class
