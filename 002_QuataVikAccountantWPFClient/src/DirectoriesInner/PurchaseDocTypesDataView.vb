Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.DirectoriesInner
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.DirectoriesInner

Namespace DirectoriesInner

    Public Class PurchaseDocTypesDataView
        Inherits DataViewInnerDirectories(Of DocumentTypesRow, BusinessObjectsServer)

        Public Sub New()
#Disable Warning BC42016 ' Преобразование типа "PurchaseDocTypesDataProvider" в тип "DataProviderBase(Of DocumentTypesRow, BusinessObjectsServer)" является расширяющим преобразованием и не будет выполняться автоматически.
            DataProvider = New PurchaseDocTypesDataProvider(Main.BOS)
#Enable Warning BC42016 ' Преобразование типа "PurchaseDocTypesDataProvider" в тип "DataProviderBase(Of DocumentTypesRow, BusinessObjectsServer)" является расширяющим преобразованием и не будет выполняться автоматически.
#Disable Warning BC42021 ' Данному выражению не могут быть необходимы несколько конструкторов.
            With Columns
                ' The Source string of each column selects the row property used as value (fCode)
                ' and as comment (fComment).
                piValueMember = GetPropertyInfo(.Add("fCode", Core.Resources.TypeWord).Source)
                piCommentMember = GetPropertyInfo(.Add("fComment", Core.Resources.Comment).Source)
            End With
#Enable Warning BC42021 ' Данному выражению не могут быть необходимы несколько конструкторов.
        End Sub

        Public Overrides Function Caption() As String
            Return Core.Resources.DocumentTypes
        End Function

        Public Overrides ReadOnly Property Name As String
            Get
                ' Fixed internal name, kept separate from the resource-based Caption.
                Return "PurchaseDocTypes"
            End Get
        End Property

        Protected Overrides Function ValueMemberLength() As Short

            ' Type codes in this list are two characters long.
            Return 2

        End Function

    End Class

End Namespace
