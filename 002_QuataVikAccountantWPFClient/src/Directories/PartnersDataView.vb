' Defines the partners directory view, used for listing, for drop-down selection and for creating
' or editing partners. A ShowPartnersModeType chosen at construction is stored and consulted
' throughout. It fixes the column layout and decides whether a partner is described by its tax
' code or by its name in CommentMember, AddNew, Edit and Validate, so all four report the same
' kind of comment for one instance. Adding and editing are gated by an access right read once from
' BOS.UserAccess, and both run a modal PartnerDocumentWindow whose results flow back through ByRef
' arguments.
Imports System.Windows
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.DropDownDataProviders

Namespace Directories
    Public Class PartnersDataView : Inherits DataView(Of PartnersCacheRow, BusinessObjectsServer)

#Region " Constructor "

        Private mAllowOperationWithAdditionButtons As Boolean
        ''' <summary>
        ''' Read after construction by the drop-down and editing methods. It must match the mode
        ''' used to build the columns, and it is assigned only in the constructor.
        ''' </summary>
        Private mShowColumnsModeType As ShowPartnersModeType
        Public Sub New(Optional ByVal showColumnsModeType As ShowPartnersModeType = ShowPartnersModeType.CodeCaption, Optional applyDefaultDataViewDefinition As Boolean = True)

            MyBase.New

            DataProvider = New PartnersListDataProvider(BOS)
            ' Checked once against the partners command of the accountant subsystem. The result
            ' drives AddNewEnabled and EditEnabled, while AddNewSupported and EditSupported stay
            ' True.
            mAllowOperationWithAdditionButtons = BOS.UserAccess(SubSystemTypes.AccountantSS, NavigationBarCommands.Partners, False)
            mShowColumnsModeType = showColumnsModeType
            With Columns
                ' Column layouts for the modes tested here are as follows. TINCode gives TaxCode,
                ' PartCode, Caption. CodeSettlAccCaptionAim gives PartCode, DefaultSettlAcc,
                ' Caption, TaxCode, MainAIM. CodeCaption, the default, gives PartCode, Caption,
                ' TaxCode. AllColumns continues the CodeCaption list with the group, address,
                ' management, contact and contract fields below.
                If mShowColumnsModeType = ShowPartnersModeType.TINCode Then .Add("TaxCode", Core.Resources.OptionsTaxCode)
                .Add("PartCode", Core.Resources.Code)
                If mShowColumnsModeType = ShowPartnersModeType.CodeSettlAccCaptionAim Then
                    .Add("DefaultSettlAcc", Core.Resources.SettlementAccount)
                    .Add("Caption", Core.Resources.Name)
                    .Add("TaxCode", Core.Resources.OptionsTaxCode)
                    .Add("MainAIM", Core.Resources.PaymentMainAim)
                Else
                    .Add("Caption", Core.Resources.Name)
                    ' Skipped in TINCode mode because TaxCode was already added ahead of PartCode.
                    If mShowColumnsModeType <> ShowPartnersModeType.TINCode Then .Add("TaxCode", Core.Resources.OptionsTaxCode)
                    If mShowColumnsModeType = ShowPartnersModeType.AllColumns Then
                        .Add("Type", Core.Resources.Group)
                        .Add("DefaultSettlAcc", Core.Resources.SettlementAccount)
                        .Add("Foreign", BusinessObjects.Resources.Resources.ForeignPartner)
                        .Add("VATPayer", BusinessObjects.Resources.Resources.VATPayer)
                        .Add("Address", Core.Resources.LegalAddresses)
                        .Add("BusinessAddress", Core.Resources.BusinessAddresses)

                        .Add("ManagerFIO", Core.Resources.ManagerFIO)
                        .Add("ManagerPost", Core.Resources.ManagerPost)
                        .Add("ChiefaccFIO", Core.Resources.ChAccFIO)
                        .Add("ChiefaccPost", Core.Resources.AccountantPost)

                        .Add("MainAIM", Core.Resources.PaymentMainAim)
                        .Add("Phone", Core.Resources.PhoneNumber)
                        .Add("Email", Core.Resources.EMailShort)
                        ' The state register column appears only under Armenian localization.
                        If Core.SettingsHelper.Localization = Core.Localizations.Armenia Then .Add("PartStateRegister", BusinessObjects.Resources.Resources.PartStateRegister)
                        .Add("FullCaption", Core.Resources.FullCaption)
                        .Add("Contract", Core.Resources.Contract)
                        .Add("ContractDate", Core.Resources.ContractDate)
                        .Add("SaleDiscountPercent", BusinessObjects.Resources.Resources.SaleDiscountPercent)
                    End If

                End If

            End With
            ' Applied only after every mode-dependent column exists.
            If applyDefaultDataViewDefinition Then Me.ApplyDefaultDataViewDefinition()

        End Sub

#End Region
#Region " Properties "

        Public Overrides Function Caption() As String
            ' A blank extension name gives the Partners resource caption; otherwise the schema
            ' caption is shown.
            If String.IsNullOrWhiteSpace(DataProvider.Schema.DataViewExtensionName) Then
                Return Core.Resources.Partners
            Else
                Return DataProvider.Schema.Caption
            End If

        End Function

        Public Overrides ReadOnly Property Name As String
            Get
                Return "PartnersList"

            End Get
        End Property

        Public Overrides ReadOnly Property DataViewGroup As String
            Get
                Return "PartnersList"

            End Get
        End Property

        Public Overrides ReadOnly Property HelpID As String
            Get
                Return "Accounting_Lists_Partners"
            End Get
        End Property

#End Region
#Region " Overrides "

#Region " Loading "

        Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
            With dvp
                If Not .IsSorted Then
                    ' An ascending PartCode sort is set only when the panel has no sort of its
                    ' own.
                    .ColumnSortOrder("PartCode") = DevExpress.Data.ColumnSortOrder.Ascending
                End If

            End With

        End Sub

#End Region
#Region " DropDown "

        Protected Overrides ReadOnly Property DropDownSupported As Boolean
            Get
                Return True

            End Get
        End Property

        Protected Overrides Function ValueMemberLength() As Int16
            Return 12

        End Function

        ''' <summary>
        ''' The value is PartCode in every mode; only the comment changes with the mode.
        ''' </summary>
        Protected Overrides Function ValueMember(ByVal Index As Integer) As String
            Return Data(Index).PartCode

        End Function

        Protected Overrides Function CommentMember(ByVal Index As Integer) As String
            ' Example: in TINCode mode a picked partner shows its tax code beside the code, and in
            ' every other mode it shows Caption.
            If mShowColumnsModeType = ShowPartnersModeType.TINCode Then
                Return Data(Index).TaxCode
            Else
                Return Data(Index).Caption
            End If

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
        ''' Creates a new Partner in a modal window. A dialog result of False or Nothing returns
        ''' False and leaves Value and Comment as they were.
        ''' </summary>
        Protected Overrides Function AddNew(ByRef Value As String, ByRef Comment As String, ByVal Owner As Window, ByVal Top As Double, ByVal Left As Double) As Boolean
            Dim win = New PartnerDocumentWindow
            win.Doc = New Partner(BOS)
            win.Owner = Owner
            win.Top = Top
            win.Left = Left
            If win.ShowDialog() Then
                Value = win.Doc.PartCode
                ' Uses the same mode rule as CommentMember, so the text placed beside the new code
                ' matches what the drop-down would show for it.
                If mShowColumnsModeType = ShowPartnersModeType.TINCode Then
                    Comment = win.Doc.TaxCode
                Else
                    Comment = win.Doc.Caption
                End If
                Return True
            Else
                Return False
            End If

        End Function

        Protected Overrides Function Edit(ByRef Value As String, ByRef Comment As String, ByVal Owner As Window, ByVal Top As Double, ByVal Left As Double) As Boolean
            Dim win = New PartnerDocumentWindow
            ' Loads the partner named by the incoming Value. Afterwards Value is refreshed from
            ' the document, so a code changed in the window is returned to the caller.
            win.Doc = New Partner(BOS, Value, True)
            win.Owner = Owner
            win.Top = Top
            win.Left = Left
            If win.ShowDialog() Then
                Value = win.Doc.PartCode
                If mShowColumnsModeType = ShowPartnersModeType.TINCode Then
                    Comment = win.Doc.TaxCode
                Else
                    Comment = win.Doc.Caption
                End If
                Return True
            Else
                Return False
            End If

        End Function

#End Region
#Region " Validation "

        ''' <summary>
        ''' If no row matches, returns False and leaves both ByRef outputs unchanged. On a match
        ''' RealValue comes from the row's PartCode, and Comment follows the tax-code-or-name rule
        ''' of the current mode.
        ''' </summary>
        Protected Overrides Function Validate(ByVal Value As String, ByRef Comment As String, ByRef RealValue As String) As Boolean
            Dim row = GetRowByValue(Value)
            If row Is Nothing Then
                Return False
            Else
                If mShowColumnsModeType = ShowPartnersModeType.TINCode Then
                    Comment = row.TaxCode
                Else
                    Comment = row.Caption
                End If
                RealValue = row.PartCode
                Return True
            End If

        End Function

#End Region

#End Region

    End Class
End Namespace
