' Lists FADepartments entries for drop-downs by reading the BOS.Cache list instead of running SQL.
' The constructor keeps the short-life flag and borrows the cache's row schema. FillData passes
' that flag to GetList, adds each row and returns the cache's TS, while ReloadRequired leaves the
' staleness check to the same cache.
#Region " Imports "
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core
Imports DevExpress.ComponentModel
Imports System.Data.SqlClient
#End Region

Namespace DropDownDataProviders
    Public Class FADepartmentsListDataProvider : Inherits DataProviderBase(Of FADepartmentsCacheRow, BusinessObjectsServer)

        ''' <summary>
        ''' Set once in the constructor and passed unchanged to every GetList call, so asking for
        ''' the other subset needs a new provider instance.
        ''' </summary>
        Private IsShortLifeItems As Boolean
#Region " New "
        Sub New(ByVal BOS As BusinessObjectsServer, Optional ByVal bShortLifeItems As Boolean = False)
            MyBase.New(BOS)
            IsShortLifeItems = bShortLifeItems
            Me.Schema = BOS.Cache.FADepartments.mRowSchema
        End Sub
#End Region
#Region " EnsureTableAdapter "
        Public Overrides ReadOnly Property IsSSQLBased() As Boolean
            Get
                Return False
            End Get
        End Property
#End Region
#Region " FillData "
        Protected Overrides Sub FillData(ByVal callback As RowProcessedCallback, ByRef TS() As Byte)

            For Each Row As FADepartmentsCacheRow In BOS.Cache.FADepartments.GetList(IsShortLifeItems)
                AddRow(Row)
            Next
            TS = BOS.Cache.FADepartments.TS
        End Sub
#End Region

#Region "ReloadRequired"
        Public Overrides Function ReloadRequired(CachedTS() As Byte) As Boolean
            Return BOS.Cache.FADepartments.ReloadRequired(CachedTS)
        End Function
#End Region

    End Class

End Namespace
