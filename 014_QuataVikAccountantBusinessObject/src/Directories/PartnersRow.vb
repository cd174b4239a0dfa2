' Holds one partner directory row as plain properties on top of ExtendableRow, which receives the
' schema passed to the constructor. Matched lets code that holds an update key find the row by
' PartID. Clone produces a new row on the same schema with the property values copied across.
Imports QuataVik.Core
Imports QuataVik.Core.MetaData
Namespace Directories
    Public Class PartnersRow
        Inherits ExtendableRow
        Implements IMatchedUpdateKey

        ''' <summary>
        ''' The schema goes to ExtendableRow, and Clone passes this row's Schema on to the copy.
        ''' </summary>
        Sub New(ByVal schema As ExtendableRowSchema)
            MyBase.New(schema)
        End Sub

        Public Property PartID As Int32
        ''' <summary>
        ''' String properties start as String.Empty rather than Nothing, so a new row can be read
        ''' without null checks. Body is the exception and starts as Nothing.
        ''' </summary>
        Public Property PartCode As String = String.Empty
        Public Property Caption As String = String.Empty

        Public Property PartnerFullCaption As String = String.Empty
        Public Property Type As String = String.Empty
        Public Property TypeCaption As String = String.Empty
        Public Property SettlAcc As String = String.Empty
        Public Property Foreign As Boolean
        Public Property TaxCode As String = String.Empty
        Public Property VATPayer As Boolean
        Public Property Address As String = String.Empty
        Public Property BusinessAddress As String = String.Empty
        Public Property ManagerFIO As String = String.Empty
        Public Property ManagerPost As String = String.Empty
        Public Property ChiefaccFIO As String = String.Empty
        Public Property ChiefaccPost As String = String.Empty
        Public Property MainAIM As String = String.Empty
        Public Property Phone As String = String.Empty
        Public Property Email As String = String.Empty

        Public Property PartStateRegister As String = String.Empty

        Public Property Passport As String = String.Empty
        Public Property FullCaption As String = String.Empty
        Public Property Contract As String = String.Empty
        ''' <summary>
        ''' Nullable: Nothing means that no contract date is set; ChangeDate below works the same
        ''' way.
        ''' </summary>
        Public Property ContractDate As Date?
        Public Property ActorID As Int32 = 0
        Public Property Body As String
        Public Property UserName As String = String.Empty
        Public Property ChangeDate As Date?
        ''' <summary>
        ''' Numeric properties start at zero. Partnerb2bState is a Byte, so it holds values from 0
        ''' to 255.
        ''' </summary>
        Public Property SaleDiscountPercent As Decimal = 0D
        Public Property Partnerb2bState As Byte = 0
        Public Property b2bUserCount As Int32 = 0
        Public Property b2bProductCount As Int32 = 0

        ''' <summary>
        ''' Compares by PartID only. Key must be a boxed Int32, because DirectCast throws
        ''' InvalidCastException for any other type, including a boxed Long or Short. A key of
        ''' Nothing unboxes to 0 and so matches a row whose PartID is 0.
        ''' </summary>
        Public Function Matched(ByVal Key As Object) As Boolean Implements IMatchedUpdateKey.Matched
            Return PartID = DirectCast(Key, Int32)
        End Function

        ''' <summary>
        ''' Builds a new row with the same Schema and the listed property values. Strings, including
        ''' Body, are copied by reference, and because String is immutable, later changes to the
        ''' clone do not reach the original.
        ''' </summary>
        Public Function Clone() As PartnersRow
            Return New PartnersRow(Schema) With
                {
                    .PartID = Me.PartID,
                    .PartCode = Me.PartCode,
                    .Caption = Me.Caption,
                    .PartnerFullCaption = Me.PartnerFullCaption,
                    .Type = Me.Type,
                    .TypeCaption = Me.TypeCaption,
                    .SettlAcc = Me.SettlAcc,
                    .Foreign = Me.Foreign,
                    .TaxCode = Me.TaxCode,
                    .VATPayer = Me.VATPayer,
                    .Address = Me.Address,
                    .BusinessAddress = Me.BusinessAddress,
                    .ManagerFIO = Me.ManagerFIO,
                    .ManagerPost = Me.ManagerPost,
                    .ChiefaccFIO = Me.ChiefaccFIO,
                    .ChiefaccPost = Me.ChiefaccPost,
                    .MainAIM = Me.MainAIM,
                    .Phone = Me.Phone,
                    .Email = Me.Email,
                    .PartStateRegister = Me.PartStateRegister,
                    .Passport = Me.Passport,
                    .FullCaption = Me.FullCaption,
                    .Contract = Me.Contract,
                    .ContractDate = Me.ContractDate,
                    .SaleDiscountPercent = Me.SaleDiscountPercent,
                    .ActorID = Me.ActorID,
                    .Partnerb2bState = Me.Partnerb2bState,
                    .b2bProductCount = Me.b2bProductCount,
                    .b2bUserCount = Me.b2bUserCount,
                    .Body = Me.Body
                }
        End Function

    End Class
End Namespace
