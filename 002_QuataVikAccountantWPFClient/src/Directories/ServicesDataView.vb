' Defines the services directory view, which is a list, a drop-down picker keyed by ServCode and a
' launcher for creating and editing services. The constructor creates a ServicesListDataProvider
' and reads the user's services access right once. It adds three core columns and, with
' bExtendedView, also the account, price, VAT and full caption columns. AddNew and Edit each run a
' modal ServiceDocumentWindow and pass the resulting code and caption back through ByRef
' arguments. Validate does the same lookup through GetRowByValue without opening a window.
Imports System.Windows
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.DropDownDataProviders

Namespace Directories
    Public Class ServicesDataView : Inherits DataView(Of ServicesCacheRow, BusinessObjectsServer)

#Region " Constructor "

        ''' <summary>
        ''' Holds the result of BOS.UserAccess for the services command, taken once in the
        ''' constructor; it is the sole input to AddNewEnabled and EditEnabled.
        ''' </summary>
        Private mAllowOperationWithAdditionButtons As Boolean
        Public Sub New(Optional applyDefaultDataViewDefinition As Boolean = True, Optional bExtendedView As Boolean = False)

            MyBase.New

            DataProvider = New ServicesListDataProvider(BOS)
            mAllowOperationWithAdditionButtons = BOS.UserAccess(SubSystemTypes.AccountantSS, NavigationBarCommands.Services, False)
            With Columns
                .Add("ServCode", Core.Resources.Code)
                .Add("Caption", Core.Resources.Name)
                .Add("UnitBrief", BusinessObjects.Resources.Resources.QntUnit)
                If bExtendedView Then
                    .Add("SyntAcc", Core.Resources.Account)
                    ' The cast lets the returned column carry a numeric display format, and the
                    ' wholesale and retail price columns share the (18, 4) arguments.
                    CType(.Add("Price", BusinessObjects.Resources.Resources.WholeSalePriceWithNCC), Core.DataColumn).Format = Core.DecimalExtension.GetNumberFormat(18, 4)
                    CType(.Add("RetailPrice", BusinessObjects.Resources.Resources.RetailSalePriceWithNCC), Core.DataColumn).Format = Core.DecimalExtension.GetNumberFormat(18, 4)
                    .Add("VAT", Core.Resources.OptionsVAT)
                    .Add("FullCaption", Core.Resources.FullCaption)
                End If

            End With
            ' Called after the extended columns are added, so the definition covers whichever
            ' column set the flags produced; passing False skips it.
            If applyDefaultDataViewDefinition Then Me.ApplyDefaultDataViewDefinition()

        End Sub

#End Region
#Region " Properties "

        Public Overrides Function Caption() As String
            ' A blank extension name falls back to the Services resource, while a named extension
            ' shows the schema's own caption.
            If String.IsNullOrWhiteSpace(DataProvider.Schema.DataViewExtensionName) Then
                Return Core.Resources.Services
            Else
                Return DataProvider.Schema.Caption
            End If

        End Function

        Public Overrides ReadOnly Property Name As String
            Get
                Return "ServicesList"

            End Get
        End Property

        Public Overrides ReadOnly Property DataViewGroup As String
            Get
                Return "ServicesList"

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
                Return "Accounting_Lists_Services"
            End Get
        End Property

#End Region
#Region " Overrides "

#Region " Loading "

        Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
            With dvp
                ' Sets an ascending ServCode sort only when the panel arrives unsorted, so an
                ' existing order is preserved.
                If Not .IsSorted Then .ColumnSortOrder("ServCode") = DevExpress.Data.ColumnSortOrder.Ascending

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

        ''' <summary>
        ''' ValueMember returns ServCode and CommentMember returns Caption for the same row index,
        ''' so each drop-down entry pairs a service code with its name.
        ''' </summary>
        Protected Overrides Function ValueMember(ByVal Index As Integer) As String
            Return Data(Index).ServCode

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
        ''' Starts from a new Service. False or Nothing from ShowDialog returns False and leaves
        ''' Value and Comment untouched, while True copies back the document's ServCode and Caption.
        ''' </summary>
        Protected Overrides Function AddNew(ByRef Value As String, ByRef Comment As String, ByVal Owner As Window, ByVal Top As Double, ByVal Left As Double) As Boolean
            Dim win = New ServiceDocumentWindow
            win.Doc = New Service(BOS)
            win.Owner = Owner
            win.Top = Top
            win.Left = Left
            If win.ShowDialog() Then
                Value = win.Doc.ServCode
                Comment = win.Doc.Caption
                Return True
            Else
                Return False
            End If

        End Function

        Protected Overrides Function Edit(ByRef Value As String, ByRef Comment As String, ByVal Owner As Window, ByVal Top As Double, ByVal Left As Double) As Boolean
            Dim win = New ServiceDocumentWindow
            ' Opens the service matching the incoming Value. On acceptance Value is overwritten
            ' with the document's ServCode, so a code edited in the window reaches the caller.
            win.Doc = New Service(BOS, Value, False, True)
            win.Owner = Owner
            win.Top = Top
            win.Left = Left
            If win.ShowDialog() Then
                Value = win.Doc.ServCode
                Comment = win.Doc.Caption
                Return True
            Else
                Return False
            End If

        End Function

#End Region
#Region " Validation "

        ''' <summary>
        ''' A miss returns False with Comment and RealValue unchanged. A hit sets RealValue from the
        ''' row's ServCode rather than echoing Value, so the caller keeps the stored code.
        ''' </summary>
        Protected Overrides Function Validate(ByVal Value As String, ByRef Comment As String, ByRef RealValue As String) As Boolean
            Dim row = GetRowByValue(Value)
            If row Is Nothing Then
                Return False
            Else
                Comment = row.Caption
                RealValue = row.ServCode
                Return True
            End If

        End Function

#End Region

#End Region

    End Class
End Namespace
