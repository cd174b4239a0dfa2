' Defines the fixed-asset department list, which serves both as a browsable directory and as a
' drop-down picker. The constructor creates a FADepartmentsListDataProvider and registers four
' columns. The base DataView then drives loading and calls BeforeLoadData to set a default code
' sort. ValueMember and CommentMember map each row index to its code and caption for drop-down
' use. IsShortLifeItems is set once in the constructor and is read by both the provider and Name.
Imports System.Windows
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.DropDownDataProviders

Namespace Directories
    Public Class FADepartmentsListDataView : Inherits DataView(Of FADepartmentsCacheRow, BusinessObjectsServer)

#Region " Constructor "

        ''' <summary>
        ''' Assigned before the provider is built, because both the provider and the Name property
        ''' depend on it.
        ''' </summary>
        Private IsShortLifeItems As Boolean
        ''' <summary>
        ''' Constructor for FADepartmentsListDataView class
        ''' </summary>
        ''' <param name="bShortLifeItems">if true, then data provider will contain short-lifed objects</param>
        ''' <remarks></remarks>
        Public Sub New(Optional ByVal bShortLifeItems As Boolean = False)

            IsShortLifeItems = bShortLifeItems
            DataProvider = New FADepartmentsListDataProvider(BOS, IsShortLifeItems)
            With Columns
                .Add("Code", Core.Resources.Code)
                .Add("Caption", Core.Resources.Name)
                .Add("EmplCode", BusinessObjects.Resources.Resources.FAPersonInCharge)
                .Add("ExpAcc", BusinessObjects.Resources.Resources.ExpAcc)
            End With

        End Sub

#End Region
#Region " Properties "

        Public Overrides ReadOnly Property Name As String
            Get
                ' Default construction (False) yields "FADepartmentsQWList" and passing True
                ' yields "FADepartmentsList", so the two modes report different view names.
                If Not IsShortLifeItems Then
                    Return "FADepartmentsQWList"
                Else
                    Return "FADepartmentsList"
                End If

            End Get
        End Property

        Public Overrides ReadOnly Property HelpID As String
            Get
                Return "FixedAssets_Lists_StructedDepartments"
            End Get
        End Property

#End Region
#Region " Methods "

        Public Overrides Function Caption() As String
            Return BusinessObjects.Resources.Resources.FAStructDepartments

        End Function

#End Region
#Region " Overrides "

        Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
            With dvp
                ' The code sort applies only when the panel has no sort yet, so an existing sort
                ' on the panel is left untouched.
                If Not .IsSorted Then
                    .ColumnSortOrder("Code") = DevExpress.Data.ColumnSortOrder.Ascending
                End If

            End With

        End Sub

        Protected Overrides ReadOnly Property DropDownSupported As Boolean
            Get
                Return True

            End Get
        End Property

        Protected Overrides Function ValueMemberLength() As Int16
            Return 3

        End Function

        ''' <summary>
        ''' The drop-down value is the row's Code, paired with the Caption that CommentMember
        ''' returns for the same index.
        ''' </summary>
        Protected Overrides Function ValueMember(ByVal Index As Integer) As String
            Return Data(Index).Code

        End Function

        Protected Overrides Function CommentMember(ByVal Index As Integer) As String
            Return Data(Index).Caption

        End Function

#End Region

    End Class
End Namespace
