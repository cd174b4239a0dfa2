' Defines the materials directory view, which serves as a grid list, a drop-down picker and an
' entry point for creating and editing materials. The constructor builds the
' MaterialsListDataProvider, caches the current user's materials access right and lays out a base
' column set that two flags can widen. The cached right gates both AddNew and Edit, which open a
' modal MaterialDocumentWindow and hand the resulting code and caption back through ByRef
' arguments. Validate resolves typed text through GetRowByValue and returns the matching row's
' code and caption the same way.
Imports System.Windows
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.DropDownDataProviders

Namespace Directories
    Public Class MaterialsDataView : Inherits DataView(Of MaterialsCacheRow, BusinessObjectsServer)

#Region " Constructor "

        ''' <summary>
        ''' Set once in the constructor from BOS.UserAccess for the materials subsystem, so later
        ''' changes to the user's rights are not picked up by this instance.
        ''' </summary>
        Private mAllowOperationWithAdditionButtons As Boolean
        Public Sub New(Optional ByVal includeBarCodeCol As Boolean = False, Optional ByVal applyDefaultDataViewDefinition As Boolean = True, Optional bExtendedView As Boolean = False)

            MyBase.New

            DataProvider = New MaterialsListDataProvider(BOS)
            mAllowOperationWithAdditionButtons = BOS.UserAccess(SubSystemTypes.MaterialsSS, NavigationBarCommands.Materials, False)
            With Columns
                ' With includeBarCodeCol the bar code becomes the first column, and the extended
                ' block below checks the same flag so the column is never added twice.
                If includeBarCodeCol Then .Add("BarCode", Core.Resources.BarCode)
                .Add("MTCode", Core.Resources.Code)
                .Add("Caption", Core.Resources.Name)
                .Add("UnitBrief", BusinessObjects.Resources.Resources.QntUnit)
                If bExtendedView Then
                    .Add("Group", Core.Resources.Group)
                    .Add("CPACode", Core.Resources.ADGGAAClassification)
                    .Add("SyntAcc", Core.Resources.Account)
                    ' The result of Add is cast to Core.DataColumn so that a numeric display
                    ' format can be set; both price columns share GetNumberFormat(18, 4).
                    CType(.Add("Price", BusinessObjects.Resources.Resources.WholeSalePriceWithNCC), Core.DataColumn).Format = Core.DecimalExtension.GetNumberFormat(18, 4)
                    CType(.Add("RetailPrice", BusinessObjects.Resources.Resources.RetailSalePriceWithNCC), Core.DataColumn).Format = Core.DecimalExtension.GetNumberFormat(18, 4)
                    .Add("Description", Core.Resources.Specification)
                    ' Example: with includeBarCodeCol False and bExtendedView True, BarCode is
                    ' placed here after Description; with both flags True it stays first and this
                    ' line adds nothing.
                    If Not includeBarCodeCol Then .Add("BarCode", Core.Resources.BarCode)
                    .Add("ExpenseMethod", Core.Resources.MTExpenseMethod)
                    CType(.Add("Coeff", Core.Resources.OverHeadExpCoeff), Core.DataColumn).Format = Core.DecimalExtension.GetNumberFormat(7, 4)
                    CType(.Add("MinQty", Core.Resources.MinQty), Core.DataColumn).Format = Core.DecimalExtension.GetNumberFormat(14, 4)
                    .Add("VAT", Core.Resources.OptionsVAT)
                    .Add("FullCaption", Core.Resources.FullCaption)
                End If

            End With
            ' Runs after every column is registered, so the definition is applied to the complete
            ' column set; callers that pass False skip it.
            If applyDefaultDataViewDefinition Then Me.ApplyDefaultDataViewDefinition()

        End Sub

#End Region
#Region " Properties "

        Public Overrides Function Caption() As String
            ' A blank or whitespace extension name falls back to the resource caption; otherwise
            ' the schema supplies the title.
            If String.IsNullOrWhiteSpace(DataProvider.Schema.DataViewExtensionName) Then
                Return BusinessObjects.Resources.Resources.Materials

            Else
                Return DataProvider.Schema.Caption

            End If

        End Function

        Public Overrides ReadOnly Property Name As String
            Get
                Return "ProductsList"

            End Get
        End Property

        Public Overrides ReadOnly Property DataViewGroup As String
            Get
                Return "ProductsList"

            End Get
        End Property

        Public Overrides ReadOnly Property LoadingIndication As LoadIndication
            Get
                ' Without an extension name loading is always indicated; with one, the base class
                ' decides.
                If String.IsNullOrWhiteSpace(DataProvider.Schema.DataViewExtensionName) Then
                    Return LoadIndication.Allways
                Else
                    Return MyBase.LoadingIndication

                End If

            End Get
        End Property

        Public Overrides ReadOnly Property HelpID As String
            Get
                Return "Warehouse_Lists_Materials"
            End Get
        End Property

#End Region
#Region " Overrides "

#Region " Loading "

        Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
            With dvp
                ' Sets a default ascending sort on MTCode, but only when the panel is not already
                ' sorted.
                If Not .IsSorted Then .ColumnSortOrder("MTCode") = DevExpress.Data.ColumnSortOrder.Ascending

            End With

        End Sub

#End Region
#Region " DropDown "

        Protected Overrides ReadOnly Property DropDownSupported As Boolean
            Get
                Return True

            End Get
        End Property

        Protected Overrides Function ValueMemberLength() As Short
            Return 20

        End Function

        Protected Overrides Function ValueMember(ByVal Index As Integer) As String
            Return Data(Index).MTCode

        End Function

        Protected Overrides Function CommentMember(ByVal Index As Integer) As String
            Return Data(Index).Caption

        End Function

#End Region
#Region " AddNew/Edit window "

        Protected Overrides ReadOnly Property AddNewSupported As Boolean
            Get
                Return True

            End Get
        End Property

        Protected Overrides ReadOnly Property AddNewEnabled As Boolean
            Get
                Return mAllowOperationWithAdditionButtons

            End Get
        End Property

        Protected Overrides ReadOnly Property EditSupported As Boolean
            Get
                Return True

            End Get
        End Property

        Protected Overrides ReadOnly Property EditEnabled As Boolean
            Get
                Return mAllowOperationWithAdditionButtons

            End Get
        End Property

        ''' <summary>
        ''' Opens a modal editor on a new Material, owned by Owner and placed at Top and Left.
        ''' ShowDialog returns a nullable Boolean, and both False and Nothing take the Else branch,
        ''' which leaves Value and Comment unchanged and returns False.
        ''' </summary>
        Protected Overrides Function AddNew(ByRef Value As String, ByRef Comment As String, ByVal Owner As Window, ByVal Top As Double, ByVal Left As Double) As Boolean
            Dim win = New MaterialDocumentWindow
            win.Doc = New BusinessObjects.Material(BOS)
            win.Owner = Owner
            win.Top = Top
            win.Left = Left
            If win.ShowDialog() Then
                ' Read back from the document after the dialog closes, so the caller gets the code
                ' and caption as they stand at that point rather than anything passed in.
                Value = win.Doc.MTCode
                Comment = win.Doc.Caption
                Return True
            Else
                Return False
            End If

        End Function

        Protected Overrides Function Edit(ByRef Value As String, ByRef Comment As String, ByVal Owner As Window, ByVal Top As Double, ByVal Left As Double) As Boolean
            Dim win = New MaterialDocumentWindow
            ' Loads the existing material identified by the incoming Value. The result handling
            ' matches AddNew, so a code changed in the window replaces Value.
            win.Doc = New BusinessObjects.Material(BOS, Value, False, True)
            win.Owner = Owner
            win.Top = Top
            win.Left = Left
            If win.ShowDialog() Then
                Value = win.Doc.MTCode
                Comment = win.Doc.Caption
                Return True
            Else
                Return False
            End If

        End Function

#End Region
#Region " Validation "

        ''' <summary>
        ''' Returns False without touching Comment or RealValue when no row matches. On a match
        ''' RealValue is the row's MTCode rather than the raw Value, so the caller stores the code
        ''' as held in the data instead of as typed.
        ''' </summary>
        Protected Overrides Function Validate(ByVal Value As String, ByRef Comment As String, ByRef RealValue As String) As Boolean
            Dim row = GetRowByValue(Value)
            If row Is Nothing Then
                Return False
            Else
                Comment = row.Caption
                RealValue = row.MTCode
                Return True
            End If

        End Function

#End Region

#End Region

    End Class
End Namespace
