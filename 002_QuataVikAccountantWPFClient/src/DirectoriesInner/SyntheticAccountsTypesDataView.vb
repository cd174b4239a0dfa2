' Defines the client's lookup-directory views, one small subclass of DataViewInnerDirectories per
' directory, each tied to a row type and a server type. Every constructor runs the same steps: it
' obtains a data provider, adds a value column and a comment column to Columns, and keeps the
' property info of those two columns' sources in piValueMember and piCommentMember. Most providers
' come from factory methods on Main.BOS.Data(); a few are constructed directly with Main.BOS.
' Caption supplies a resource header and Name a literal key, which some views vary by constructor
' flags. BaseColumnNames at the end holds the property-name strings all these columns are built
' from.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core
Imports QuataVik.Core.DirectoriesInner
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.DirectoriesInner
Imports AccountantGE.BusinessObjects


Namespace DirectoriesInner

#Region "SyntheticAccountsTypesDataView : DataViewInnerDirectories(Of CodeCaptionPairsRow, BusinessObjectsServerBase)"
''' <summary>
''' Directory of synthetic account types, shown as Code and Caption pairs; its factory call is the
''' only one here that takes a literal False argument.
''' </summary>
Public Class SyntheticAccountsTypesDataView
    Inherits DataViewInnerDirectories(Of CodeCaptionPairsRow, BusinessObjectsServerBase)

    Public Sub New()
        DataProvider = Main.BOS.Data().GetSyntheticAccountsTypesDataProviderInnerDir(False)
        With Columns
            ' Columns.Add returns the new column, and GetPropertyInfo receives that column's
            ' Source, so the value member is recorded only after its column exists; every view
            ' below repeats this nesting.
            piValueMember = GetPropertyInfo(.Add(BaseColumnNames.Code, Core.Resources.Code).Source)
            ' The second column becomes the comment member, so each view exposes exactly one value
            ' property and one descriptive property.
            piCommentMember = GetPropertyInfo(.Add(BaseColumnNames.Caption, Core.Resources.Name).Source)
        End With
    End Sub

    Public Overrides Function Caption() As String
        Return BusinessObjects.Resources.Resources.AccTypes
    End Function

    ''' <summary>
    ''' Name is a literal key used as the view's identity, kept separate from Caption, which is read
    ''' from resources.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "SyntheticAccountsTypes"
        End Get
    End Property

End Class
#End Region

#Region "SyntheticAccountsBalanceTypesDataView : DataViewInnerDirectories(Of fTypefCommentPairsRow, BusinessObjectsServerBase)"
''' <summary>
''' Balance types of synthetic accounts use the fType and fComment pair, with headers TypeWord and
''' Comment instead of Code and Name.
''' </summary>
Public Class SyntheticAccountsBalanceTypesDataView
    Inherits DataViewInnerDirectories(Of fTypefCommentPairsRow, BusinessObjectsServerBase)

    Public Sub New()
        DataProvider = Main.BOS.Data().GetSyntheticAccountsBalanceTypesDataProviderInnerDir()
        With Columns
            piValueMember = GetPropertyInfo(.Add(BaseColumnNames.fType, Core.Resources.TypeWord).Source)
            piCommentMember = GetPropertyInfo(.Add(BaseColumnNames.fComment, Core.Resources.Comment).Source)
        End With
    End Sub

    Public Overrides Function Caption() As String
        Return BusinessObjects.Resources.Resources.AccTypeBalance
    End Function

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "SyntheticAccountsBalanceTypes"
        End Get
    End Property

End Class
#End Region

#Region "ReportCurrs : DataViewInnerDirectories(Of fCodefCommentPairsRow, BusinessObjectsServerBase)"

''' <summary>
''' Report currencies pair fCode with fComment, but the comment column is headed Name rather than
''' Comment.
''' </summary>
Public Class ReportCurrsDataView
    Inherits DataViewInnerDirectories(Of fCodefCommentPairsRow, BusinessObjectsServerBase)

    Public Sub New()
        DataProvider = Main.BOS.Data().GetReportCurrsDataProviderInnerDir()
        With Columns
            piValueMember = GetPropertyInfo(.Add(BaseColumnNames.fCode, Core.Resources.Code).Source)
            piCommentMember = GetPropertyInfo(.Add(BaseColumnNames.fComment, Core.Resources.Name).Source)
        End With
    End Sub

    Public Overrides Function Caption() As String
        Return Core.Resources.ReportCurr
    End Function

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "ReportCurrs"
        End Get
    End Property
End Class

#End Region

#Region "ManagerPositions : DataViewInnerDirectories(Of CodeCaptionPairsRow, BusinessObjectsServerBase)"
''' <summary>
''' Manager positions, keyed by Code and shown with Caption, are the first view here to override
''' ValueMemberLength.
''' </summary>
Public Class ManagerPositionsDataView
    Inherits DataViewInnerDirectories(Of CodeCaptionPairsRow, BusinessObjectsServerBase)

    Public Sub New()
        DataProvider = Main.BOS.Data().GetManagerPositionsDataProviderInnerDir()
        With Columns
            piValueMember = GetPropertyInfo(.Add(BaseColumnNames.Code, Core.Resources.Code).Source)
            piCommentMember = GetPropertyInfo(.Add(BaseColumnNames.Caption, Core.Resources.Name).Source)
        End With
    End Sub

    Public Overrides Function Caption() As String
        Return Core.Resources.ManagerPost
    End Function

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "ManagerPositions"
        End Get
    End Property
    ''' <summary>
    ''' Replaces the base ValueMemberLength with 2 for this directory; views without an override
    ''' keep the base value.
    ''' </summary>
    Protected Overrides Function ValueMemberLength() As Short
        Return 2
    End Function
End Class
#End Region

#Region "ChiefAccPositions : DataViewInnerDirectories(Of CodeCaptionPairsRow, BusinessObjectsServerBase)"
''' <summary>
''' Chief accountant positions repeat the ManagerPositions setup with their own provider, caption
''' and key.
''' </summary>
Public Class ChiefAccPositionsDataView
    Inherits DataViewInnerDirectories(Of CodeCaptionPairsRow, BusinessObjectsServerBase)

    Public Sub New()
        DataProvider = Main.BOS.Data().GetChiefAccPositionsDataProviderInnerDir()
        With Columns
            piValueMember = GetPropertyInfo(.Add(BaseColumnNames.Code, Core.Resources.Code).Source)
            piCommentMember = GetPropertyInfo(.Add(BaseColumnNames.Caption, Core.Resources.Name).Source)
        End With
    End Sub

    Public Overrides Function Caption() As String
        Return Core.Resources.AccountantPost
    End Function
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "ChiefAccPositions"
        End Get
    End Property
    ''' <summary>
    ''' Same value-member length of 2 as ManagerPositionsDataView.
    ''' </summary>
    Protected Overrides Function ValueMemberLength() As Short
        Return 2
    End Function
End Class
#End Region

#Region "CBImportedDocTypes : DataViewInnerDirectories(Of fTypefCommentPairsRow, BusinessObjectsServerBase)"
''' <summary>
''' Imported document types use the fType and fComment pair; the caption comes from the
''' PaymentsTypes resource.
''' </summary>
Public Class CBImportedDocTypesDataView
    Inherits DataViewInnerDirectories(Of fTypefCommentPairsRow, BusinessObjectsServerBase)

    Public Sub New()
        DataProvider = Main.BOS.Data().GetCBImportedDocTypesDataProviderInnerDir()
        With Columns
            piValueMember = GetPropertyInfo(.Add(BaseColumnNames.fType, Core.Resources.TypeWord).Source)
            piCommentMember = GetPropertyInfo(.Add(BaseColumnNames.fComment, Core.Resources.Comment).Source)
        End With
    End Sub

    Public Overrides Function Caption() As String
        Return Core.Resources.PaymentsTypes
    End Function
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "CBImportedDocTypes"
        End Get
    End Property
End Class
#End Region

#Region "BankingModes : DataViewInnerDirectories(Of fCodefCaptionPairsRow, BusinessObjectsServerBase)"
''' <summary>
''' Banking modes pair fCode with fCaption; the caption resource is ElSupportSystems.
''' </summary>
Public Class BankingModesDataView
    Inherits DataViewInnerDirectories(Of fCodefCaptionPairsRow, BusinessObjectsServerBase)

    Public Sub New()
        DataProvider = Main.BOS.Data().GetBankingModesDataProviderInnerDir()
        With Columns
            piValueMember = GetPropertyInfo(.Add(BaseColumnNames.fCode, Core.Resources.Code).Source)
            piCommentMember = GetPropertyInfo(.Add(BaseColumnNames.fCaption, Core.Resources.Name).Source)
        End With
    End Sub

    Public Overrides Function Caption() As String
        Return Core.Resources.ElSupportSystems
    End Function
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "BankingModes"
        End Get
    End Property
End Class
#End Region

#Region "VATInclusionMethods : DataViewInnerDirectories(Of CodeCaptionPairsRow, BusinessObjectsServerBase)"
Public Class VATInclusionMethodsDataView
    Inherits DataViewInnerDirectories(Of CodeCaptionPairsRow, BusinessObjectsServerBase)

    Public Sub New()
        ' The provider is constructed directly with Main.BOS instead of through a Data() factory
        ' method, as ETLStates and ECRTypes also do.
        DataProvider = New BusinessObjects.DirectoriesInner.VATInclusionMethodsDataProvider(Main.BOS)
        With Columns
            piValueMember = GetPropertyInfo(.Add(BaseColumnNames.Code, Core.Resources.Code).Source)
            piCommentMember = GetPropertyInfo(.Add(BaseColumnNames.Caption, Core.Resources.Name).Source)
        End With
    End Sub

    Public Overrides Function Caption() As String
        Return BusinessObjects.Resources.Resources.VATInclusionMethod
    End Function
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "VATInclusionMethods"
        End Get
    End Property
End Class
#End Region

#Region "DocumentTypes : DataViewInnerDirectories(Of DocumentTypesRow, BusinessObjectsServer)"
''' <summary>
''' Document types view whose provider, Caption and Name all depend on constructor arguments, using
''' the server-specific row and server types instead of the shared base ones.
''' </summary>
Public Class DocumentTypesDataView
    Inherits DataViewInnerDirectories(Of BusinessObjects.DirectoriesInner.DocumentTypesRow, BusinessObjects.BusinessObjectsServer)

    ''' <summary>
    ''' Forwarded to the provider factory when the view is constructed.
    ''' </summary>
    Private MybShowShortName As Boolean
    ''' <summary>
    ''' Set once in the constructor and later read by Caption and Name, so one instance always
    ''' reports the same caption and key.
    ''' </summary>
    Private ReportType As String

    ''' <summary>
    ''' With no arguments the view asks for report type "DOCUMENT" with both flags off.
    ''' </summary>
    Public Sub New(Optional bShowShortName As Boolean = False, Optional sReportType As String = "DOCUMENT", Optional IsReceivedTaxInvoice As Boolean = False, Optional IncludeWGPaymentsFromAcc As Boolean = False)
        MybShowShortName = bShowShortName
        Me.ReportType = sReportType

        ' All four constructor values go to the factory unchanged; only sReportType is also used
        ' by Caption and Name.
        DataProvider = Main.BOS.Data().GetDocumentTypesDataProviderInnerDir(MybShowShortName, sReportType, IsReceivedTaxInvoice, IncludeWGPaymentsFromAcc)
        With Columns
            ' The fCode column is headed TypeWord, not Code, although it is the value member.
            piValueMember = GetPropertyInfo(.Add(BaseColumnNames.fCode, QuataVik.Core.Resources.TypeWord).Source)
            piCommentMember = GetPropertyInfo(.Add(BaseColumnNames.fComment, QuataVik.Core.Resources.Comment).Source)
        End With
    End Sub

    Public Overrides Function Caption() As String
        ' Only "MTDOCUMENT" gets the MT caption; "DOCUMENT" and every other report type share the
        ' generic DocumentTypes caption.
        If ReportType = "MTDOCUMENT" Then
            Return BusinessObjects.Resources.Resources.MTDocumentTypes
        Else
            Return Core.Resources.DocumentTypes
        End If
    End Function

    Public Overrides ReadOnly Property Name() As String
        Get
            Dim sName As String
            ' Three-way key: "MTDOCUMENT" gives "MTDocumentTypes", "DOCUMENT" gives
            ' "DocumentTypes", and any other value, Nothing included, gives "AllDocumentTypes".
            ' Two instances built with different unknown report types therefore share the key
            ' "AllDocumentTypes".
            If ReportType = "MTDOCUMENT" Then
                sName = "MTDocumentTypes"
            ElseIf ReportType = "DOCUMENT" Then
                sName = "DocumentTypes"
            Else
                sName = "AllDocumentTypes"
            End If
            Return sName
        End Get
    End Property

    ''' <summary>
    ''' Value-member length of 2, as for the position directories.
    ''' </summary>
    Protected Overrides Function ValueMemberLength() As Short
        Return 2
    End Function
End Class
#End Region

#Region "VATTypes : DataViewInnerDirectories(Of CodeCaptionPairsRow, BusinessObjectsServerBase)"
''' <summary>
''' Full VAT types list; its Caption equals that of VATShortTypesDataView, so the two are told apart
''' only by Name.
''' </summary>
Public Class VATTypesDataView
    Inherits DataViewInnerDirectories(Of CodeCaptionPairsRow, BusinessObjectsServerBase)

    Public Sub New()
        DataProvider = Main.BOS.Data().GetVATTypesDataProviderInnerDir()
        With Columns
            piValueMember = GetPropertyInfo(.Add(BaseColumnNames.Code, Core.Resources.Code).Source)
            piCommentMember = GetPropertyInfo(.Add(BaseColumnNames.Caption, Core.Resources.Name).Source)
        End With
    End Sub

    Public Overrides Function Caption() As String
        Return Core.Resources.VATTypes
    End Function
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "VATTypes"
        End Get
    End Property
End Class
#End Region

#Region "VATShortTypes : DataViewInnerDirectories(Of CodefCodeCaptionRow, BusinessObjectsServerBase)"
''' <summary>
''' Short VAT types with a retail variant, built on the CodefCodeCaptionRow type but still using the
''' Code and Caption columns.
''' </summary>
Public Class VATShortTypesDataView
    Inherits DataViewInnerDirectories(Of CodefCodeCaptionRow, BusinessObjectsServerBase)

    ''' <summary>
    ''' Read-only, so the retail choice passed to the provider and the key from Name cannot drift
    ''' apart after construction.
    ''' </summary>
    Private ReadOnly _isRetail As Boolean

    Public Sub New(Optional isRetail As Boolean = False)
        _isRetail = isRetail
        DataProvider = Main.BOS.Data().GetVATShortTypesDataProviderInnerDir(_isRetail)
        With Columns
            piValueMember = GetPropertyInfo(.Add(BaseColumnNames.Code, Core.Resources.Code).Source)
            piCommentMember = GetPropertyInfo(.Add(BaseColumnNames.Caption, Core.Resources.Name).Source)
        End With
    End Sub

    Public Overrides Function Caption() As String
        Return Core.Resources.VATTypes
    End Function

    Public Overrides ReadOnly Property Name() As String
        Get
            ' isRetail True gives "VATShortTypesRetail", False gives "VATShortTypes", so each
            ' variant has its own key.
            Return If(_isRetail, "VATShortTypesRetail", "VATShortTypes")
        End Get
    End Property
End Class
#End Region

#Region "TaxInvExportForms : DataViewInnerDirectories(Of fCodefExportFormPairsRow, BusinessObjectsServerBase)"
''' <summary>
''' Export forms for tax invoices; the comment member is fExportForm, the only use of that constant.
''' </summary>
Public Class TaxInvExportFormsDataView
    Inherits DataViewInnerDirectories(Of fCodefExportFormPairsRow, BusinessObjectsServerBase)

    Public Sub New()
        DataProvider = Main.BOS.Data().GetTaxInvExportFormsDataProviderInnerDir()
        With Columns
            piValueMember = GetPropertyInfo(.Add(BaseColumnNames.fCode, Core.Resources.Code).Source)
            piCommentMember = GetPropertyInfo(.Add(BaseColumnNames.fExportForm, Core.Resources.Name).Source)
        End With
    End Sub

    Public Overrides Function Caption() As String
        Return Core.Resources.TaxInvoiceExportForm
    End Function
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "TaxInvExportForms"
        End Get
    End Property
End Class
#End Region

#Region "ETL"

Public Class ETLStatesDataView
    Inherits DataViewInnerDirectories(Of fCodefCaptionPairsRow, BusinessObjectsServerBase)

    Public Sub New()
        ' Created directly with Main.BOS, like the VAT inclusion methods provider.
        DataProvider = New BusinessObjects.DirectoriesInner.ETLStatesDataProvider(Main.BOS)
        With Columns
            piValueMember = GetPropertyInfo(.Add(BaseColumnNames.fCode, Core.Resources.Code).Source)
            piCommentMember = GetPropertyInfo(.Add(BaseColumnNames.fCaption, Core.Resources.Name).Source)
        End With
    End Sub

    Public Overrides Function Caption() As String
        Return Core.Resources.ETLStates
    End Function

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "ETLStates"
        End Get
    End Property


End Class

#End Region

#Region "TaxInvoiceTypes : DataViewInnerDirectories(Of fCodefCaptionPairsRow, BusinessObjectsServerBase)"
''' <summary>
''' Tax invoice types whose Name depends on bAccDoc.
''' </summary>
Public Class TaxInvoiceTypesDataView
    Inherits DataViewInnerDirectories(Of fCodefCaptionPairsRow, BusinessObjectsServerBase)

    ''' <summary>
    ''' Read only by Name; the provider does not depend on it.
    ''' </summary>
    Private MybAccDoc As Boolean

    Public Sub New(Optional ByVal bAccDoc As Boolean = False)
        ' The factory receives False, False whatever bAccDoc is, so both variants load from the
        ' same provider.
        DataProvider = Main.BOS.Data().GetTaxInvoiceTypesDataProviderInnerDir(False, False)
        With Columns
            piValueMember = GetPropertyInfo(.Add(BaseColumnNames.fCode, Core.Resources.Code).Source)
            piCommentMember = GetPropertyInfo(.Add(BaseColumnNames.fCaption, Core.Resources.Name).Source)
        End With
        ' Assigned after the columns are set up; nothing in the constructor reads it, and Name
        ' uses it later.
        MybAccDoc = bAccDoc
    End Sub

    Public Overrides Function Caption() As String
        Return Core.Resources.TaxAccType
    End Function

    Public Overrides ReadOnly Property Name() As String
        Get
            ' bAccDoc True gives "AccDocTypes", False gives "TaxInvoiceTypes".
            Return If(MybAccDoc, "AccDocTypes", "TaxInvoiceTypes")
        End Get
    End Property
End Class
#End Region

#Region "TaxInvoiceForms : DataViewInnerDirectories(Of fCodefCaptionPairsRow, BusinessObjectsServerBase)"
''' <summary>
''' Tax invoice forms, a plain fCode and fCaption directory.
''' </summary>
Public Class TaxInvoiceFormsDataView
    Inherits DataViewInnerDirectories(Of fCodefCaptionPairsRow, BusinessObjectsServerBase)

    Public Sub New()
        DataProvider = Main.BOS.Data().GetTaxInvoiceFormsDataProviderInnerDir()
        With Columns
            piValueMember = GetPropertyInfo(.Add(BaseColumnNames.fCode, Core.Resources.Code).Source)
            piCommentMember = GetPropertyInfo(.Add(BaseColumnNames.fCaption, Core.Resources.Name).Source)
        End With
    End Sub

    Public Overrides Function Caption() As String
        Return Core.Resources.TaxInvoicesForm
    End Function
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "TaxInvoiceForms"
        End Get
    End Property
End Class
#End Region

#Region "DocumentStates : DataViewInnerDirectories(Of DocumentStatesRow, BusinessObjectsServer)"

''' <summary>
''' Document states, filtered by three flags passed to the provider, with server-specific row and
''' server types.
''' </summary>
Public Class DocumentStatesTypesDataView
    Inherits DataViewInnerDirectories(Of BusinessObjects.DirectoriesInner.DocumentStatesRow, BusinessObjects.BusinessObjectsServer)

    ''' <summary>
    ''' Defaults leave out deleted states and include processed and draft ones; each flag is
    ''' forwarded unchanged.
    ''' </summary>
    Public Sub New(Optional IsIncludeDeleted As Boolean = False, Optional IsIncludeProcessed As Boolean = True,
                   Optional IsIncludeDraft As Boolean = True)
        DataProvider = Main.BOS.Data().GetDocumentStatesTypesDataProviderInnerDir(IsIncludeDeleted, IsIncludeProcessed,
                                                                                  IsIncludeDraft)
        With Columns
            ' The fCode value column is headed State instead of Code.
            piValueMember = GetPropertyInfo(.Add(BaseColumnNames.fCode, Core.Resources.State).Source)
            piCommentMember = GetPropertyInfo(.Add(BaseColumnNames.fComment, Core.Resources.Comment).Source)
        End With
    End Sub

    Public Overrides Function Caption() As String
        Return Core.Resources.DocumentStates
    End Function
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "DocumentStatesTypes"
        End Get
    End Property
End Class

#End Region

#Region "ECRPrintModes : DataViewInnerDirectories(Of fCodefCaptionPairsRow, BusinessObjectsServerBase)"
''' <summary>
''' ECR print modes, a plain fCode and fCaption directory whose provider method name ends in
''' ProviderInnerDir.
''' </summary>
Public Class ECRPrintModesDataView
    Inherits DataViewInnerDirectories(Of fCodefCaptionPairsRow, BusinessObjectsServerBase)

    Public Sub New()
        DataProvider = Main.BOS.Data().GetECRPrintModesProviderInnerDir()
        With Columns
            piValueMember = GetPropertyInfo(.Add(BaseColumnNames.fCode, Core.Resources.Code).Source)
            piCommentMember = GetPropertyInfo(.Add(BaseColumnNames.fCaption, Core.Resources.Name).Source)
        End With
    End Sub

    Public Overrides Function Caption() As String
        Return Core.Resources.ECRPrintModes
    End Function
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "ECRPrintModes"
        End Get
    End Property
End Class
#End Region

#Region "ASECRCheckItemCode : DataViewInnerDirectories(Of fCodefCaptionPairsRow, BusinessObjectsServerBase)"
''' <summary>
''' Item codes for ECR checks; the caption column is headed Description.
''' </summary>
Public Class ASECRCheckItemCodesDataView
    Inherits DataViewInnerDirectories(Of fCodefCaptionPairsRow, BusinessObjectsServerBase)

    Public Sub New()
        DataProvider = Main.BOS.Data().GetASECRCheckItemCodesProviderInnerDir()
        With Columns
            piValueMember = GetPropertyInfo(.Add(BaseColumnNames.fCode, Core.Resources.Code).Source)
            piCommentMember = GetPropertyInfo(.Add(BaseColumnNames.fCaption, Core.Resources.Description).Source)
        End With
    End Sub

    Public Overrides Function Caption() As String
        Return Core.Resources.ASECRCheckNamesHeader
    End Function
    Public Overrides ReadOnly Property Name() As String
        Get
            ' The key is the singular "ASECRCheckItemCode", which differs from the class name;
            ' both this view and ASECRCheckItemNamesDataView return the ASECRCheckNamesHeader
            ' caption.
            Return "ASECRCheckItemCode"
        End Get
    End Property
End Class
#End Region

#Region "ASECRCheckItemName : DataViewInnerDirectories(Of fCodefCaptionPairsRow, BusinessObjectsServerBase)"
''' <summary>
''' Item names for ECR checks; set up the same way as the item codes view, with a different provider
''' and key.
''' </summary>
Public Class ASECRCheckItemNamesDataView
    Inherits DataViewInnerDirectories(Of fCodefCaptionPairsRow, BusinessObjectsServerBase)

    Public Sub New()
        DataProvider = Main.BOS.Data().GetASECRCheckItemNamesProviderInnerDir()
        With Columns
            piValueMember = GetPropertyInfo(.Add(BaseColumnNames.fCode, Core.Resources.Code).Source)
            piCommentMember = GetPropertyInfo(.Add(BaseColumnNames.fCaption, Core.Resources.Description).Source)
        End With
    End Sub

    Public Overrides Function Caption() As String
        Return Core.Resources.ASECRCheckNamesHeader
    End Function
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "ASECRCheckItemName"
        End Get
    End Property
End Class
#End Region

#Region "ExportAsMaterialCode : DataViewInnerDirectories(Of fCodefCaptionPairsRow, BusinessObjectsServerBase)"
''' <summary>
''' Material codes for export, loaded by the factory method GetRSGEExportAsItemCodesProviderInnerDir
''' and keyed "ExportAsMaterialCode".
''' </summary>
Public Class RSGEExportAsMaterialCodesDataView
    Inherits DataViewInnerDirectories(Of fCodefCaptionPairsRow, BusinessObjectsServerBase)

    Public Sub New()
        DataProvider = Main.BOS.Data().GetRSGEExportAsItemCodesProviderInnerDir()
        With Columns
            piValueMember = GetPropertyInfo(.Add(BaseColumnNames.fCode, Core.Resources.Code).Source)
            piCommentMember = GetPropertyInfo(.Add(BaseColumnNames.fCaption, Core.Resources.Description).Source)
        End With
    End Sub

    Public Overrides Function Caption() As String
        Return BusinessObjects.Resources.Resources.ExportAsMaterialCode
    End Function
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "ExportAsMaterialCode"
        End Get
    End Property
End Class
#End Region

#Region "ExportAsMaterialName : DataViewInnerDirectories(Of fCodefCaptionPairsRow, BusinessObjectsServerBase)"
''' <summary>
''' Material names for export, the counterpart of the material codes view, keyed
''' "ExportAsMaterialName".
''' </summary>
Public Class RSGEExportAsMaterialNamesDataView
    Inherits DataViewInnerDirectories(Of fCodefCaptionPairsRow, BusinessObjectsServerBase)

    Public Sub New()
        DataProvider = Main.BOS.Data().GetRSGEExportAsItemNamesProviderInnerDir()
        With Columns
            piValueMember = GetPropertyInfo(.Add(BaseColumnNames.fCode, Core.Resources.Code).Source)
            piCommentMember = GetPropertyInfo(.Add(BaseColumnNames.fCaption, Core.Resources.Description).Source)
        End With
    End Sub

    Public Overrides Function Caption() As String
        Return BusinessObjects.Resources.Resources.ExportAsMaterialName
    End Function
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "ExportAsMaterialName"
        End Get
    End Property
End Class
#End Region

#Region "ECR Types : DataViewInnerDirectories(Of fCodefCaptionPairsRow, BusinessObjectsServerBase)"

Public Class ECRTypesDataView
    Inherits DataViewInnerDirectories(Of fCodefCaptionPairsRow, BusinessObjectsServerBase)

    Public Sub New()
        ' The third provider here created directly with Main.BOS.
        DataProvider = New BusinessObjects.DirectoriesInner.ECRTypesDataProvider(Main.BOS)
        With Columns
            piValueMember = GetPropertyInfo(.Add(BaseColumnNames.fCode, Core.Resources.Code).Source)
            ' The caption column is headed TemplatesDescription from the business-objects
            ' resources.
            piCommentMember = GetPropertyInfo(.Add(BaseColumnNames.fCaption, BusinessObjects.Resources.Resources.TemplatesDescription).Source)
        End With
    End Sub

    Public Overrides Function Caption() As String
        ' A literal string, unlike the resource lookups every other view uses for Caption.
        Return "ECR Types"
    End Function

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "ECRTypes"
        End Get
    End Property

    ''' <summary>
    ''' Value-member length of 1, the smallest override in this file.
    ''' </summary>
    Protected Overrides Function ValueMemberLength() As Short
        Return 1
    End Function

End Class

#End Region


#Region "AvailableCOMPorts : DataViewInnerDirectories(Of fCodefCaptionPairsRow, BusinessObjectsServerBase)"

''' <summary>
''' Available COM ports, read through the GetAvailableCOMPortsProviderInnerDir factory method.
''' </summary>
Public Class AvailableCOMPortsDataView
    Inherits DataViewInnerDirectories(Of fCodefCaptionPairsRow, BusinessObjectsServerBase)

    Public Sub New()
        DataProvider = Main.BOS.Data().GetAvailableCOMPortsProviderInnerDir()
        With Columns
            piValueMember = GetPropertyInfo(.Add(BaseColumnNames.fCode, Core.Resources.Code).Source)
            ' The nested With keeps the returned column in scope, so it can be hidden and still
            ' serve as the comment member.
            With .Add(BaseColumnNames.fCaption, BusinessObjects.Resources.Resources.TemplatesDescription)
                ' Hides the description column, while it stays registered as piCommentMember.
                .Visible = False
                piCommentMember = GetPropertyInfo(.Source)
            End With
        End With
    End Sub

    Public Overrides Function Caption() As String
        Return BusinessObjects.Resources.Resources.AvailableCOMPorts
    End Function

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "AvailableCOMPorts"
        End Get
    End Property

    ''' <summary>
    ''' Value-member length of 5, the largest override here.
    ''' </summary>
    Protected Overrides Function ValueMemberLength() As Short
        Return 5
    End Function

End Class
#End Region

    ''' <summary>
    ''' Names of the row properties the inner directories show: the code and caption columns.
    ''' </summary>
    Friend NotInheritable Class BaseColumnNames
        ''' <summary>
        ''' Each constant is the name passed to Columns.Add, whose Source then goes to
        ''' GetPropertyInfo, so changing one alters the columns of every view above that uses it.
        ''' </summary>
        Public Const Code As String = "Code"
        Public Const Caption As String = "Caption"
        Public Const fType As String = "fType"
        Public Const fCode As String = "fCode"
        Public Const fCaption As String = "fCaption"
        Public Const fComment As String = "fComment"
        Public Const fExportForm As String = "fExportForm"
    End Class
End Namespace
