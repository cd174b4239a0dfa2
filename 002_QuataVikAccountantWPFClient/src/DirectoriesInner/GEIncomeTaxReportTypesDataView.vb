' Shows code/caption rows as an inner directory: the constructor gets its data provider from the
' shared server object and maps two columns to the value and comment members.
Imports QuataVik.Core
Imports QuataVik.Core.DirectoriesInner
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.DirectoriesInner
Imports QuataVik.Accountant.BusinessObjects

Namespace DirectoriesInner
    Public Class GeIncomeTaxReportTypesDataView
        Inherits DataViewInnerDirectories(Of CodeCaptionPairsRow, BusinessObjectsServerBase)

        Public Sub New()

            DataProvider = Main.BOS.Data.GetGEIncomeTaxReportTypesProviderInnerDir()
#Disable Warning BC42021 ' Данному выражению не могут быть необходимы несколько конструкторов.
            With Columns
                ' The source property of the "Code" column becomes the value member, and that of
                ' the "Caption" column becomes the comment member.
                piValueMember = GetPropertyInfo(.Add("Code", Core.Resources.Code).Source)
                piCommentMember = GetPropertyInfo(.Add("Caption", Core.Resources.Name).Source)
            End With
#Enable Warning BC42021 ' Данному выражению не могут быть необходимы несколько конструкторов.
        End Sub

        Public Overrides Function Caption() As String
            Return BusinessObjects.Resources.Resources.ReportTypes
        End Function

        Public Overrides ReadOnly Property Name As String
            Get
                ' Unlike Caption, which reads a resource, this returns a fixed literal.
                Return "ReportTypes"
            End Get
        End Property
    End Class
End Namespace
