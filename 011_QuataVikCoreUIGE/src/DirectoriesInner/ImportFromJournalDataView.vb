' Shows journal-import entries as code/caption rows in an inner directory view. The constructor
' attaches the provider from BOSExtension and then adds a Code column and a Caption column. The
' Caption function gives a localized title, and Name gives a fixed key.
Imports QuataVik.Core
Imports QuataVik.Core.DirectoriesInner
Imports QuataVik.Core.GE.Common.GECommon
Imports QuataVik.Core.UI.DirectoriesInner

Namespace DirectoriesInner
    Public Class ImportFromJournalDataView
        Inherits DataViewInnerDirectories(Of CodeCaptionPairsRow, BusinessObjectsServerBase)

#Region " Constructors "

        Public Sub New()
            MyBase.DataProvider = BOSExtension.GetImportFromJournalDataProviderInnerDir()
            With MyBase.Columns
                ' Each column's source property is looked up right after it is added, so Code
                ' becomes the value member and Caption becomes the comment member.
                piValueMember = MyBase.GetPropertyInfo(.Add("Code", Core.Resources.Code).Source)
                piCommentMember = MyBase.GetPropertyInfo(.Add("Caption", Core.Resources.Name).Source)
            End With
        End Sub

#End Region

#Region " Overridable Methods "

        Public Overrides Function Caption() As String
            Return Global.QuataVik.Core.GE.Resources.ImportFromJournal
        End Function

#End Region

#Region " Overridable Properties "

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "ImportFromJournal"
            End Get
        End Property

#End Region

    End Class
End Namespace
