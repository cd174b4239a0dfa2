' Shows one fixed-asset document as a list of per-asset rows. The constructor loads the document,
' turns its type into flags, copies the flags to the data provider, builds the caption, adds
' out/in department and employee parameters for movement-type documents, and defines the columns.
' Before each load, BeforeLoadData reloads the document when the panel is active and sets column
' visibility from the flags. ApplyParametersToDataProvider then passes the current document to the
' provider. Edit and View open the document, and Delete removes the focused asset from it.
Imports System.Windows
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports Resources = QuataVik.Accountant.BusinessObjects.Resources.Resources

Namespace Reports
Public Class FADetailsDocumentDataView
    Inherits DataView(Of FADetailsDocumentRow, BusinessObjectsServer)

    ''' <summary>
    ''' The document being shown. BeforeLoadData may replace it with a fresh copy, but its ISN stays
    ''' the key for every reload, edit and delete.
    ''' </summary>
    Private DetailsDoc As Document = Nothing
    ''' <summary>
    ''' These type flags are set only in the constructor. A reload of DetailsDoc does not recompute
    ''' them.
    ''' </summary>
    Private IsAmortisationTypeOfDocument As Boolean
    Private IsMovementTypeOfDocument As Boolean
    Private IsStartDateTypeOfDocument As Boolean
    Private IsMOV_OR_OFFTypeOfDocument As Boolean

    ''' <summary>
    ''' True only for an amortisation document that is neither draft nor deleted and whose
    ''' calculation list is not empty. It controls the useful-life columns.
    ''' </summary>
    Private IsAmortisationDocumentConverted As Boolean

    Private mCaption As String

    Public Sub New(ISN As Guid)
        DetailsDoc = BOS.CS.LoadDocument(ISN, False)

        DataProvider = BOS.Data.GetFADetailsDocumentDataProvider()
        IsAmortisationTypeOfDocument = DetailsDoc.DocType = DocumentType.FAAMT_AmortisationDoc
        IsMovementTypeOfDocument = BOS.CS.IsFixedAssetsMovementTypeOfDocument(DetailsDoc.DocType)
        IsStartDateTypeOfDocument = DetailsDoc.DocType = DocumentType.FASTR_StartDateDoc
        IsMOV_OR_OFFTypeOfDocument = DetailsDoc.DocType.Inlist(DocumentType.FAOFF_WriteOffDoc, DocumentType.FAMOV_MovementDoc)
        IsAmortisationDocumentConverted = False
        If IsAmortisationTypeOfDocument AndAlso Not DetailsDoc.IsDraftOrDeleted Then
            ' The DocType check above guards this conversion to the amortisation type.
            Dim Amortisation As FAAMT_Amortisation = DetailsDoc
            IsAmortisationDocumentConverted = Not Amortisation.IsCalcListEmpty
        End If


        ' Gives the provider the same document classification the view uses for its columns.
        With CType(DataProvider, FADetailsDocumentDataProvider)
            .IsAmortisationTypeOfDocument = IsAmortisationTypeOfDocument
            .IsMovementTypeOfDocument = IsMovementTypeOfDocument
            .IsStartDateTypeOfDocument = IsStartDateTypeOfDocument
            .IsMOV_OR_OFFTypeOfDocument = IsMOV_OR_OFFTypeOfDocument
            .IsAmortisationDocumentConverted = IsAmortisationDocumentConverted
        End With

        ' The caption has the form "<type date number> (<FADetails text>)". BeforeLoadData
        ' rebuilds it after a reload.
        mCaption = BOS.CS.GetDocumentDescription(DetailsDoc, DocumentDescriptionMode.TypeDateNum) & " (" & Resources.FADetails & ")"

        If IsMovementTypeOfDocument Then
            Dim Movement As FAMOV_Movement = DetailsDoc
            Dim IsOFFDoc = DetailsDoc.DocType = DocumentType.FAOFF_WriteOffDoc
            Dim FADepartment As FADepartmentsCacheRow = BOS.Cache.FADepartments.GetFADepartmentByCode(Movement.DepartmentOut, False, True)
            Dim Employee As EmployeesCacheRow = BOS.Cache.Employees.GetEmployeeByCode(Movement.ResponsePersonOutCode, True)
            ' The string literal `""" - """` adds the quote characters too. Code D1 with caption
            ' Store gives D1" - "Store. When the cache has no entry, the text after the separator
            ' is empty.
            AddParameter("DepartmentOut", Resources.FADepartmentOut, Movement.DepartmentOut & """ - """ & If(FADepartment Is Nothing, "", FADepartment.Caption), "", True, Nothing)
            AddParameter("EmplCodeOut", Resources.FAEmployeeOut, Movement.ResponsePersonOutCode & """ - """ & If(Employee Is Nothing, "", Employee.Caption), "", True, Nothing)

            FADepartment = BOS.Cache.FADepartments.GetFADepartmentByCode(Movement.DepartmentIn, False, True)
            Employee = BOS.Cache.Employees.GetEmployeeByCode(Movement.ResponsePersonInCode, True)
            ' On a write-off document, the incoming department and employee show the EmptyValue
            ' resource instead of any cached caption.
            AddParameter("DepartmentIn", Resources.FADepartmentIn, Movement.DepartmentIn & """ - """ &
                         If(IsOFFDoc, Resources.EmptyValue, If(FADepartment Is Nothing, "", FADepartment.Caption)), "", True, Nothing)
            AddParameter("EmplCodeIn", Resources.FAEmployeeIn, Movement.ResponsePersonInCode & """ - """ & If(IsOFFDoc, Resources.EmptyValue,
                                                                                                              If(Employee Is Nothing, "", Employee.Caption)), "", True, Nothing)
        End If

        ' These keys must match the names that BeforeLoadData passes to ColumnVisible.
        With Me.Columns
            .Add("InvNumCode", Resources.FAInvNum)
            .Add("Caption", QuataVik.Core.Resources.Name)
            .Add("BalAcc", Resources.FAFirstCostAcc)
            .Add("DepAcc", Resources.FAAmortAcc)
            .Add("ExpAcc", Resources.ExpAcc)
            ' Only the financial and tax depreciation sums get footer totals.
            .Add("FinDepSum", Resources.FAAMTChangFin).FooterSum = True
            .Add("FinUslLife", Resources.FAUSLChangFin)
            .Add("FinLiqSum", Resources.FAFinLiquidationValue)
            .Add("FinIsDepreciate", Resources.FAFinIsDepreciate)
            .Add("TaxDepSum", Resources.FAAMTChangTax).FooterSum = True
            .Add("TaxUslLife", Resources.FAUSLChangTax)
            .Add("TaxLiqSum", Resources.FATaxLiquidationValue)
            .Add("TaxIsDepreciate", Resources.FATaxIsDepreciate)
        End With

    End Sub

    Public Overrides Function Caption() As String
        Return mCaption
    End Function

    Public Overrides ReadOnly Property Name As String
        Get
            Return "FADetails"
        End Get
    End Property

    Public Overrides ReadOnly Property LoadingIndication As LoadIndication
        Get
            Return LoadIndication.Allways
        End Get
    End Property

    Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
        With dvp
            ' Only an active panel reloads the document and refreshes the caption. If loading
            ' fails, a warning is shown and the earlier document and caption stay in use.
            If .IsActive Then
                Try
                    DetailsDoc = BOS.CS.LoadDocument(DetailsDoc.ISN, False)
                    mCaption = BOS.CS.GetDocumentDescription(DetailsDoc, DocumentDescriptionMode.TypeDateNum) & " (" & Resources.FADetails & ")"
                Catch ex As Exception
                    QuataVik.Core.UI.MessageBox.Show(ex.Message, QuataVik.Core.Resources.ErrorWord, MessageBoxButton.OK, MessageBoxImage.Warning)
                End Try
            End If
            ' Account columns appear only for movement-type documents. The expense account also
            ' appears for amortisation documents.
            .ColumnVisible("BalAcc") = IsMovementTypeOfDocument
            .ColumnVisible("DepAcc") = IsMovementTypeOfDocument
            .ColumnVisible("ExpAcc") = IsMovementTypeOfDocument OrElse IsAmortisationTypeOfDocument
            .ColumnVisible("FinUslLife") = IsStartDateTypeOfDocument OrElse IsAmortisationDocumentConverted
            .ColumnVisible("TaxUslLife") = IsStartDateTypeOfDocument OrElse IsAmortisationDocumentConverted
            .ColumnVisible("FinLiqSum") = IsStartDateTypeOfDocument
            .ColumnVisible("TaxLiqSum") = IsStartDateTypeOfDocument
            ' Depreciate flags show for start-date documents and for movement-type documents other
            ' than plain movement and write-off.
            .ColumnVisible("FinIsDepreciate") = IsStartDateTypeOfDocument OrElse (IsMovementTypeOfDocument AndAlso Not IsMOV_OR_OFFTypeOfDocument)
            .ColumnVisible("TaxIsDepreciate") = IsStartDateTypeOfDocument OrElse (IsMovementTypeOfDocument AndAlso Not IsMOV_OR_OFFTypeOfDocument)

            ' This check reads the possibly reloaded document, so the sums hide as soon as it
            ' becomes draft or deleted. The converted flag does not change this way.
            .ColumnVisible("FinDepSum") = (IsAmortisationTypeOfDocument OrElse IsStartDateTypeOfDocument) AndAlso Not DetailsDoc.IsDraftOrDeleted
            .ColumnVisible("TaxDepSum") = (IsAmortisationTypeOfDocument OrElse IsStartDateTypeOfDocument) AndAlso Not DetailsDoc.IsDraftOrDeleted

            ' For an inactive panel showing a movement-type document, the main view's detail check
            ' item is ticked and its details panel is made visible.
            If Not .IsActive AndAlso IsMovementTypeOfDocument AndAlso Main.CurrentViewPanel IsNot Nothing Then
                Main.CurrentViewPanel.InnerReportDetailCheckItem.IsChecked = True
                Main.CurrentViewPanel.InnerDetailsPanel.Visibility = Visibility.Visible
            End If

        End With
    End Sub

    Protected Overrides Sub ApplyParametersToDataProvider()
        ' Runs after BeforeLoadData, so the provider receives the freshly reloaded document.
        CType(DataProvider, FADetailsDocumentDataProvider).DetailsDoc = DetailsDoc
    End Sub

    ''' <summary>
    ''' The default action is the delete button of the current view panel. With no panel, an empty
    ''' name is returned.
    ''' </summary>
    Protected Overrides Function GetDefaultFunction() As String
        If Main.CurrentViewPanel IsNot Nothing Then
            Return Main.CurrentViewPanel.InnerDataViewDeleteButtonItem.Name
        Else
            Return ""
        End If
    End Function

    Public Overrides ReadOnly Property AllowEdit As Boolean
        Get
            Return MyBase.AllowOperation
        End Get
    End Property

    Public Overrides ReadOnly Property AllowView As Boolean
        Get
            Return True
        End Get
    End Property


    Public Overrides ReadOnly Property AllowDelete As Boolean
        Get
            ' Deletion is also refused once the document itself is marked deleted.
            Return MyBase.AllowOperation AndAlso Not DetailsDoc.IsDeleted
        End Get
    End Property

    Public Overrides Sub [Edit]()
        ' Edit and View differ only in the third argument, which is True for View.
        ShowDocument(DetailsDoc.ISN, 0, False, False, -1)
    End Sub

    Public Overrides Sub View()
        ShowDocument(DetailsDoc.ISN, 0, True, False, -1)
    End Sub

    Public Overrides Sub Delete()
        If Main.CurrentViewPanel IsNot Nothing Then
            With Main.CurrentViewPanel
                ' Nothing happens when no row is focused.
                If Not IsNothing(.FocusedRow) Then
                    Dim SR As FADetailsDocumentRow = CType(.FocusedRow, FADetailsDocumentRow)
                    ' Removes the focused asset, by its InvNumID, from the document. Only when
                    ' that succeeds does the panel update the same row.
                    If DeleteOneRecordFromFADocument(DetailsDoc.ISN, SR.InvNumID) Then
                        .Update(SR.InvNumID, True)
                    End If
                End If
            End With
        End If
    End Sub

End Class
End Namespace
