' Defines the two line types of a reconciliation: transaction lines with a date, base document and
' debit and credit sums, and account lines with a type, account and debit and credit remainders.
' Each property is tied to a grid column by its attribute. Each class's shared constructor
' registers its validators once for its type, and both row constructors pass the owning object to
' DocumentGridRow. The owning Reconciliation loads, stores, clones and exports these rows.
Imports QuataVik.Core

Partial Public Class Reconciliation
    Inherits Document


    Class ReconcilationSpecificationRow
        Inherits DocumentGridRow

        <DocumentGridColumnAttribute("Type")>
        Public Property Type As String = ""

        <DocumentGridColumnAttribute("RowNum")>
        Public Property RowNum As Int16

        <DocumentGridColumnAttribute("Date")>
        Public Property [Date] As DateTime

        <DocumentGridColumnAttribute("BaseDocISN")>
        Public Property BaseDocISN As Guid

        <DocumentGridColumnAttribute("BaseDocDescr")>
        Public Property BaseDocDescr As String = ""

        <DocumentGridColumnAttribute("TransactionComment")>
        Public Property TransactionComment As String = ""

        <DocumentGridColumnAttribute("DBSumm")>
        Public Property DBSumm As Decimal = 0

        <DocumentGridColumnAttribute("CRSumm")>
        Public Property CRSumm As Decimal = 0


        ''' <summary>
        ''' Runs once, before the type is first used. Only Date, DBSumm and CRSumm get validators;
        ''' the other columns are not checked.
        ''' </summary>
        Shared Sub New()

            DocumentGridRow.RegisterPropertyValidators(GetType(ReconcilationSpecificationRow),
                False,
                New Dictionary(Of String, Action(Of DocumentGridRow, DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)) From
                {
                    {"Date", AddressOf ValidateDate},
                    {"DBSumm", AddressOf ValidateDBSumm},
                    {"CRSumm", AddressOf ValidateCRSumm}
                })

        End Sub


        Public Sub New(po As PersistableObject)
            ' po is the owning document; the Reconciliation passes itself, or the new copy in
            ' Clone.
            MyBase.New(po)
        End Sub

        Private Shared Sub ValidateDate(row As ReconcilationSpecificationRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            ' Checked by the shared empty-value validator, with the short date resource as the
            ' field label.
            PropertyValidators.EmptyStringValidate(row.Date, info, Core.Resources.DateShort)
        End Sub

        Private Shared Sub ValidateDBSumm(row As ReconcilationSpecificationRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            ' The debit sum goes to the shared non-negative validator, labelled with the Debit
            ' resource.
            PropertyValidators.NonNegativeValidate(row.DBSumm, info, Core.Resources.Debit)

        End Sub

        Private Shared Sub ValidateCRSumm(row As ReconcilationSpecificationRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            ' Same check for the credit sum, labelled with the Credit resource.
            PropertyValidators.NonNegativeValidate(row.CRSumm, info, Core.Resources.Credit)

        End Sub

    End Class

    Class ReconcilationAccountSpecificationRow
        Inherits DocumentGridRow

        <DocumentGridColumnAttribute("AccType")>
        Public Property AccType As String = ""

        <DocumentGridColumnAttribute("RowNum")>
        Public Property RowNum As Int16

        <DocumentGridColumnAttribute("Account")>
        Public Property Account As String = ""

        <DocumentGridColumnAttribute("AccountCaption")>
        Public Property AccountCaption As String = ""

        <DocumentGridColumnAttribute("DBRem")>
        Public Property DBRem As Decimal = 0

        <DocumentGridColumnAttribute("CRRem")>
        Public Property CRRem As Decimal = 0


        ''' <summary>
        ''' Only AccType and Account have validators; the remainders and the caption are not
        ''' checked.
        ''' </summary>
        Shared Sub New()

            DocumentGridRow.RegisterPropertyValidators(GetType(ReconcilationAccountSpecificationRow),
                False,
                New Dictionary(Of String, Action(Of DocumentGridRow, DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)) From
                {
                    {"AccType", AddressOf ValidateItemType},
                    {"Account", AddressOf ValidateAccount}
                })

        End Sub


        Public Sub New(po As PersistableObject)
            MyBase.New(po)
        End Sub

        Private Shared Sub ValidateItemType(row As ReconcilationAccountSpecificationRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            ' The account type must not be empty.
            PropertyValidators.EmptyStringValidate(row.AccType, info, Core.Resources.TypeWord)
        End Sub

        Protected Shared Sub ValidateAccount(row As ReconcilationAccountSpecificationRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            PropertyValidators.EmptyStringValidate(row.Account, info, Core.Resources.Account)

            ' The part-account check runs only when the empty check set no critical error, so an
            ' empty account does not also go through the account lookup.
            If info.ErrorType <> DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical Then
                ' The lookup uses the BOSBase of the row's owning object, so the row must have
                ' been created with a valid owner.
                PropertyValidator.ValidateByPartAccount(row.PO.BOSBase, row.Account, info, True)
            End If
        End Sub

    End Class

End Class
