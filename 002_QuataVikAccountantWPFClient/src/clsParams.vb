''' <summary>
''' Holds editable parameter entries, each with an identifier, caption, group, and an old and new
''' value that both start from the value passed in. ParamValues is a plain holder. ParamAccs and
''' DocPrintTemplateRow derive from DocumentGridRow and register a validator for their NewValue
''' property in shared constructors. Each validator ignores blank input. ParamAccs hands other text
''' to ValidateAccount with Main.BOS, and DocPrintTemplateRow flags a critical error when no print
''' template of its document type has that name.
''' </summary>
Public Class ParamValues
    Public Sub New(ByVal ParamId As Short, ByVal ParamCaption As String, sOldValue As String, Optional ByVal ParamGroup As String = "")
        Me.ParId = ParamId
        Me.ParCaption = ParamCaption
        Me.OldVAlue = sOldValue
        ' NewValue starts equal to OldVAlue, so the two differ only after the value is changed.
        Me.NewValue = sOldValue
        Me.Group = ParamGroup
    End Sub
    Public Property ParId As Short
    Public Property ParCaption As String
    Public Property OldVAlue As String
    Public Property NewValue As String
    Public Property Group As String
End Class

Public Class ParamAccs
    Inherits QuataVik.Core.DocumentGridRow
    ''' <summary>
    ''' Same layout as ParamValues, but as a DocumentGridRow its NewValue goes through the account
    ''' validator registered below.
    ''' </summary>
    Public Sub New(ByVal paramId As Short, ByVal paramCaption As String, ByVal oldValue As String, Optional ByVal paramGroup As String = "")
        Me.ParId = paramId
        Me.ParCaption = paramCaption
        Me.OldVAlue = oldValue
        Me.NewValue = oldValue
        Me.Group = paramGroup
    End Sub

    Public Property ParId As Short
    Public Property ParCaption As String
    Public Property OldVAlue As String
    Public Property NewValue As String
    Public Property Group As String = ""

    ''' <summary>
    ''' A shared constructor runs once, before the type is first used, so the NewValue validator is
    ''' registered once for all ParamAccs rows.
    ''' </summary>
    Shared Sub New()
        QuataVik.Core.DocumentGridRow.RegisterPropertyValidators(GetType(ParamAccs), False, New System.Collections.Generic.Dictionary(Of String, Action(Of QuataVik.Core.DocumentGridRow, DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)) _
            From {{"NewValue", AddressOf ValidateSyntAcc}})
    End Sub

    ''' <summary>
    ''' Empty or whitespace-only values raise no error; any other text goes, together with info, to
    ''' ValidateAccount.
    ''' </summary>
    Private Shared Sub ValidateSyntAcc(ByVal row As ParamAccs, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
        If Not String.IsNullOrWhiteSpace(row.NewValue) Then
            QuataVik.Accountant.BusinessObjects.PropertyValidator.ValidateAccount(Main.BOS, row.NewValue, info, True)
        End If
    End Sub
End Class

Public Class DocPrintTemplateRow
    Inherits QuataVik.Core.DocumentGridRow
    Public Sub New(ByVal docTypeCode As BusinessObjects.DocumentType, ByVal caption As String, ByVal oldValue As String, Optional ByVal paramGroup As String = "")
        Me.ParCode = docTypeCode
        Me.ParCaption = caption
        Me.OldVAlue = oldValue
        Me.NewValue = oldValue
        Me.Group = paramGroup
    End Sub

    ''' <summary>
    ''' Rows are keyed by document type rather than a numeric id, and that type scopes the template
    ''' lookup in ValidatePrintTemplate.
    ''' </summary>
    Public Property ParCode As BusinessObjects.DocumentType 'char
    Public Property ParCaption As String
    Public Property OldVAlue As String
    Public Property NewValue As String
    Public Property Group As String

    Shared Sub New()
        QuataVik.Core.DocumentGridRow.RegisterPropertyValidators(GetType(DocPrintTemplateRow), False, New System.Collections.Generic.Dictionary(Of String, Action(Of QuataVik.Core.DocumentGridRow, DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)) _
            From {{"NewValue", AddressOf ValidatePrintTemplate}})
    End Sub

    Private Shared Sub ValidatePrintTemplate(ByVal row As DocPrintTemplateRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
        If Not String.IsNullOrWhiteSpace(row.NewValue) Then
            ' Document templates ("D") are looked up by document type and name. Zero matches means
            ' the name is unknown for this document type.
            If Main.BOS.CacheBase.Templates("D").GetDocumentPrintTemplates(row.ParCode, row.NewValue).Count = 0 Then
                ' Only the no-match case writes to info; a found template leaves it unchanged.
                info.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical
                info.ErrorText = Core.Resources.PrintTemplateNotFound
            End If
        End If
    End Sub
End Class
