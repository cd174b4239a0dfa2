' Defines a set of dropdown-capable data views over small lookup lists: print and report template
' types, print preview modes, b2b document types and states, b2b attachments and b2b currencies.
' Most views derive from DataViewInnerDirectories. In their constructors they register grid
' columns and resolve two of those column sources to PropertyInfo objects. The shared base then
' reads each row's value and comment text through reflection. The remaining views derive from
' DataView directly and read typed row members instead. Each view gets its rows from a provider
' that it either builds itself or obtains from HostingEnvironment.BOS.
Option Strict On
Imports System
Imports System.Collections.Generic
Imports System.Reflection

Imports QuataVik.Core.DirectoriesInner

Namespace DirectoriesInner
    ''' <summary>
    ''' Subclasses must assign piValueMember and piCommentMember before the base asks for
    ''' ValueMember or CommentMember, because both methods dereference these fields without a check.
    ''' A property value of Nothing would also fail on ToString.
    ''' </summary>
    Public MustInherit Class DataViewInnerDirectories(Of T, B As BusinessObjectsServerBase)
        Inherits DataView(Of T, B)

        ''' <summary>
        ''' Resolved from a column Source in the subclass constructor, so the column that is
        ''' displayed and the property that is read as the value are always the same member.
        ''' </summary>
        Protected piValueMember As PropertyInfo
        Protected piCommentMember As PropertyInfo

        Protected Overrides ReadOnly Property DropDownSupported As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides Function ValueMemberLength() As Short
            ' This is the default for subclasses that don't override it, such as
            ' b2bAttachmentsDataView.
            Return 1
        End Function

        Protected Overrides Function ValueMember(Index As Integer) As String
            ' GetValue is called with Nothing as the index arguments, so the resolved member must
            ' be an ordinary non-indexed property of T.
            Return piValueMember.GetValue(Data(Index), Nothing).ToString
        End Function

        Protected Overrides Function CommentMember(Index As Integer) As String
            Return piCommentMember.GetValue(Data(Index), Nothing).ToString
        End Function
    End Class


    Public Class PrintTemplatesTypesDataView
        Inherits DataViewInnerDirectories(Of PrintTemplatesTypesRow, BusinessObjectsServerBase)

        Public Sub New()
            MyBase.New()
            ' The provider comes ready-made from the shared BOS instead of being constructed here.
            DataProvider = HostingEnvironment.BOS.GetPrintTemplatesTypesDataProvider
            With Columns
                ' Columns.Add returns the new column, and GetPropertyInfo turns its Source into
                ' the PropertyInfo read by ValueMember. Renaming "fCode" therefore changes both
                ' the grid column and the value that is returned.
                piValueMember = GetPropertyInfo(.Add("fCode", Resources.TypeWord).Source)
                piCommentMember = GetPropertyInfo(.Add("fComment", Resources.Comment).Source)
            End With
        End Sub

        Public Overrides Function Caption() As String
            Return Resources.DocumentTypes
        End Function

        Public Overrides ReadOnly Property Name As String
            Get
                Return "PrintTemplatesTypes"
            End Get
        End Property

        Protected Overrides Function ValueMemberLength() As Short
            Return 3
        End Function
    End Class

    ''' <summary>
    ''' Uses the same row type and column setup as PrintTemplatesTypesDataView. Only the provider,
    ''' caption and name differ.
    ''' </summary>
    Public Class ReportsTemplatesTypesDataView
        Inherits DataViewInnerDirectories(Of PrintTemplatesTypesRow, BusinessObjectsServerBase)

        Public Sub New()
            MyBase.New()
            DataProvider = HostingEnvironment.BOS.GetReportsTemplatesTypesDataProvider
            With Columns
                piValueMember = GetPropertyInfo(.Add("fCode", Resources.TypeWord).Source)
                piCommentMember = GetPropertyInfo(.Add("fComment", Resources.Comment).Source)
            End With
        End Sub

        Public Overrides Function Caption() As String
            Return Resources.Reports
        End Function

        Public Overrides ReadOnly Property Name As String
            Get
                Return "ReportsTemplatesTypes"
            End Get
        End Property

        Protected Overrides Function ValueMemberLength() As Short
            Return 3
        End Function
    End Class

    ''' <summary>
    ''' Derives from DataView directly and reads Code and Caption as typed members. Code is returned
    ''' as the value even though only Caption is added as a visible column.
    ''' </summary>
    Public Class PrintPreviewModeDataView
        Inherits DataView(Of CodeCaptionPairsRow, BusinessObjectsServerBase)

        Public Sub New()
            MyBase.New()
            DataProvider = New PrintPreviewModeDataProvider(HostingEnvironment.BOS)

            With Columns
                .Add("Caption", Resources.Print)
            End With

        End Sub
        Public Overrides Function Caption() As String
            Return Resources.Print
        End Function

        Public Overrides ReadOnly Property Name As String
            Get
                ' The leading space is part of the returned string, so anything that matches this
                ' view by Name has to include it.
                Return " PrintPreviewMode"
            End Get
        End Property

        Protected Overrides ReadOnly Property DropDownSupported As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides Function ValueMemberLength() As Short
            Return 1
        End Function

        Protected Overrides Function ValueMember(Index As Integer) As String
            Return Data(Index).Code
        End Function

        Protected Overrides Function CommentMember(Index As Integer) As String
            Return Data(Index).Caption
        End Function
    End Class

    Public Class b2bDocumentsTypesDataView
        Inherits DataViewInnerDirectories(Of CodeCaptionPairsRow, BusinessObjectsServerBase)

        Public Sub New(IsOutgoing As Boolean)
            MyBase.New()
            ' IsOutgoing is passed through unchanged, and the provider decides which rows it
            ' yields.
            DataProvider = New b2bDocumentsTypesDataProvider(HostingEnvironment.BOS(), IsOutgoing)

            With Columns
                ' Code becomes the value member and Caption the comment member, shown under the
                ' Name heading.
                piValueMember = GetPropertyInfo(.Add("Code", Resources.Code).Source)
                piCommentMember = GetPropertyInfo(.Add("Caption", Resources.Name).Source)
            End With
        End Sub

        Public Overrides Function Caption() As String
            Return Resources.DocumentTypes
        End Function

        Public Overrides ReadOnly Property Name As String
            Get
                Return "b2bDocumentsTypes"
            End Get
        End Property

        Protected Overrides Function ValueMemberLength() As Short
            Return 2
        End Function
    End Class
    ''' <summary>
    ''' Has the same structure as b2bDocumentsTypesDataView, except that it uses a states provider
    ''' and forces an ascending sort on Code when data loads.
    ''' </summary>
    Public Class b2bDocumentsStatesDataView
        Inherits DataViewInnerDirectories(Of CodeCaptionPairsRow, BusinessObjectsServerBase)

        Public Sub New(IsOutgoing As Boolean)
            MyBase.New()
            DataProvider = New b2bDocumentsStatesDataProvider(HostingEnvironment.BOS(), IsOutgoing)

            With Columns
                piValueMember = GetPropertyInfo(.Add("Code", Resources.Code).Source)
                piCommentMember = GetPropertyInfo(.Add("Caption", Resources.Name).Source)
            End With
        End Sub

        Public Overrides Function Caption() As String
            Return Resources.DocumentStates
        End Function

        Public Overrides ReadOnly Property Name As String
            Get
                Return "b2bDocumentsStates"
            End Get
        End Property

        Protected Overrides Function ValueMemberLength() As Short
            Return 2
        End Function

        Protected Overrides Sub BeforeLoadData(grid As DevExpress.Xpf.Grid.GridControl)
            ' The base preparation runs first, and then the ascending sort on the Code column is
            ' applied through the view's two-argument default property.
            MyBase.BeforeLoadData(grid)
            Me(grid, "Code") = DevExpress.Data.ColumnSortOrder.Ascending
        End Sub
    End Class
    ''' <summary>
    ''' Description is the value and FileName is the comment. Because ValueMemberLength isn't
    ''' overridden, the base value of 1 applies.
    ''' </summary>
    Public Class b2bAttachmentsDataView
        Inherits DataViewInnerDirectories(Of b2bAttachmentsRow, BusinessObjectsServerBase)

        Public Sub New(AttachmentsList As List(Of b2b.Attachment))
            MyBase.New()
            DataProvider = New b2bAttachmentsDataProvider(HostingEnvironment.BOS(), AttachmentsList)

            With Columns
                piValueMember = GetPropertyInfo(.Add("Description", Resources.Description).Source)
                piCommentMember = GetPropertyInfo(.Add("FileName", Resources.File).Source)
            End With
        End Sub

        Public Overrides Function Caption() As String
            Return Resources.AttachedFiles
        End Function

        Public Overrides ReadOnly Property Name As String
            Get
                Return "b2bAttachments"
            End Get
        End Property
    End Class
    Public Class b2bAvailableCurrenciesDataView
        Inherits DataView(Of QuataVik.Core.Directories.CurrencyRow, BusinessObjectsServerBase)

        Public Sub New(b2bClient As b2b.b2bClient, Country As b2b.CountryEnum)
            ' With no explicit MyBase.New call, Visual Basic calls the parameterless base
            ' constructor implicitly before this line runs.
            DataProvider = New b2bAvailableCurrenciesDataProvider(HostingEnvironment.BOS(), b2bClient, Country)

            With Columns
                .Add("Curr", Resources.Code)
                .Add("Caption", Resources.Name)
            End With
        End Sub

        Public Overrides Function Caption() As String
            Return Resources.Currencies
        End Function

        Public Overrides ReadOnly Property Name As String
            Get
                Return "AvailableFromb2bCurrencies"
            End Get
        End Property

        Protected Overrides ReadOnly Property DropDownSupported As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Matches the three-character Curr codes that ValueMember returns.
        ''' </summary>
        Protected Overrides Function ValueMemberLength() As Short
            Return 3
        End Function

        Protected Overrides Function ValueMember(Index As Integer) As String
            Return Data(Index).Curr
        End Function

        Protected Overrides Function CommentMember(Index As Integer) As String
            Return Data(Index).Caption
        End Function
    End Class

End Namespace
