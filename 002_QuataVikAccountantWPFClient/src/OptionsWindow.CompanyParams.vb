' Builds the company-details tab of the options window and supplies captions for the general
' options. FillCompanyParams makes one labelled layout item per company field, fills each from the
' BOS parameter store, and keys it in a dictionary. It then arranges those items into groups
' inside CompanyRekv, and which groups appear depends on the localization. A flag makes later
' calls skip this building. The organization-data button calls Save, closes the window and opens a
' report viewer. InitGeneralList maps general option IDs to their display captions.
Imports System.Windows.Controls
Imports System.Collections.Generic
Imports DevExpress.Xpf.LayoutControl
Imports QuataVik.Accountant.WPFClient.Reports
Imports DevExpress.Xpf.Editors
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.BusinessObjects
Imports AccountantGE.BusinessObjects
Imports System.Windows
Imports QuataVik.Core
Imports QuataVik.Core.UI


Partial Public Class OptionsWindow
    Inherits DevExpress.Xpf.Core.DXWindow

    ''' <summary>
    ''' Builds the company tab lazily. The controls are created and added to CompanyRekv only on the
    ''' first call that finds bCompanyParamsLoaded false, so the tab's contents are never added
    ''' twice.
    ''' </summary>
    Private Sub FillCompanyParams()
        Dim layoutItemControl As LayoutItemWithRequired
        ' Keys are the sKey strings chosen below, not the constant names. ManagerFIO is stored as
        ' "ManagerName", AccountantPost as "ChAccCaption" and Phone as "EmplPhone", and the
        ' grouping code must look items up by these exact keys.
        Dim LayoutItemControlDictionary = New System.Collections.Generic.Dictionary(Of String, LayoutItemWithRequired)

        ' Set on every call, before the load check, so the help context follows this tab even when
        ' its controls already exist.
        HelpID = "Options_Company"

        If Not bCompanyParamsLoaded Then
            ' CountItems must equal the number of index constants below (0 to 16 gives 17), so
            ' that the loop visits each field exactly once.
            Const CountItems = 17
            Const CompanyName = 0
            Const BusinessAddress = 1
            Const LegalAddress = 2
            Const TaxCode = 3
            Const StatReg = 4
            Const SocCode = 5
            Const ManagerFIO = 6
            Const ManagerPost = 7
            Const AccountantPost = 8
            Const ChAccFIO = 9
            Const RegDate = 10
            Const SupBookN = 11
            Const Phone = 12
            Const CashierFIO = 13
            Const TaxAreaCode = 14
            Const Email = 15
            Const OrganizationData = 16

            Dim r As TextEdit
            ' Each pass creates a fresh layout item and fills its label and content according to
            ' the index. The field order here does not decide display order; the grouping code
            ' further down does.
            For i As Integer = 0 To CountItems - 1
                layoutItemControl = New LayoutItemWithRequired
                Dim sKey As String

                Select Case i
                    Case CompanyName
                        layoutItemControl.Label = Core.Resources.Name
                        ' MaxLength only limits what the user can type. Text comes straight from
                        ' the parameter store, so a longer stored value is still shown in full.
                        r = New TextEdit() With {
                            .Text = BOS.CoreParams.CompanyName,
                            .Name = "CompanyName",
                            .MaxLength = 100
                        }
                        sKey = "CompanyName"
                        layoutItemControl.Content = r

                    Case BusinessAddress
                        layoutItemControl.Label = Core.Resources.BusinessAddresses
                        r = New TextEdit() With {
                            .Text = BOS.Params().CompanyBusAddr,
                            .Name = "BusinessAddress",
                            .MaxLength = 255
                        }
                        sKey = "BusinessAddress"
                        layoutItemControl.Content = r

                    Case LegalAddress
                        layoutItemControl.Label = Core.Resources.LegalAddresses
                        r = New TextEdit() With {
                            .Text = BOS.Params().CompanyAddress,
                            .Name = "LegalAddress",
                            .MaxLength = 255
                        }
                        sKey = "LegalAddress"
                        layoutItemControl.Content = r

                    Case TaxCode
                        layoutItemControl.Label = Core.Resources.OptionsTaxCode
                        r = New TextEdit() With {
                            .Text = BOS.Params().TaxCode,
                            .Name = "TaxCode",
                            .MaxLength = 20
                        }
                        sKey = "TaxCode"
                        layoutItemControl.Content = r

                    Case StatReg
                        layoutItemControl.Label = Core.Resources.OptionsStateRegister
                        r = New TextEdit() With {
                            .Name = "StatReg",
                            .MaxLength = 100
                        }
                        sKey = "StatReg"
                        ' Text is assigned after the initializer rather than inside it, which has
                        ' the same effect as the other text fields.
                        r.Text = BOS.Params().StateRegister
                        layoutItemControl.Content = r

                    Case SocCode
                        layoutItemControl.Label = BusinessObjects.Resources.Resources.OptionsSocCode
                        r = New TextEdit() With {
                            .Text = BOS.Params().SocCode
                        }
                        sKey = "SocCode"
                        ' The control name reuses sKey, so the control name and the dictionary key
                        ' stay identical for this field.
                        r.Name = sKey
                        r.MaxLength = 11
                        layoutItemControl.Content = r

                    Case ManagerFIO
                        ' The employee data view supplies the drop-down choices, while Text starts
                        ' from the stored manager name. Each person field gets its own data view
                        ' instance.
                        Dim ds = New EmployeesDataView(True, "", True)
                        layoutItemControl.Label = Core.Resources.ManagerFio
                        Dim ddcc = New DropDownCommentControl() With {
                            .DataView = ds,
                            .Text = BOS.Params.ManagerName,
                            .Name = "ManagerName",
                            .MaxLength = 100
                        }
                        sKey = "ManagerName"
                        layoutItemControl.Content = ddcc

                    Case ManagerPost
                        ' Both post fields read the "POSITIONS" code set, but each builds its own
                        ' data view, so the two drop-downs do not share a source object.
                        Dim ds = New CodeCaptionPairsDataView("POSITIONS")
                        layoutItemControl.Label = Core.Resources.ManagerPost
                        Dim ddcc = New DropDownCommentControl() With {
                            .DataView = ds,
                            .Text = BOS.Params().ManagerPost,
                            .Name = "ManagerPost",
                            .MaxLength = 100
                        }
                        sKey = "ManagerPost"
                        layoutItemControl.Content = ddcc

                    Case AccountantPost
                        Dim ds = New CodeCaptionPairsDataView("POSITIONS")
                        layoutItemControl.Label = Core.Resources.AccountantPost
                        Dim ddcc = New DropDownCommentControl() With {
                            .DataView = ds,
                            .Text = BOS.Params().ChiefAccountantPost,
                            .Name = "ChAccCaption",
                            .MaxLength = 100
                        }
                        sKey = "ChAccCaption"
                        layoutItemControl.Content = ddcc

                    Case ChAccFIO
                        Dim ds = New EmployeesDataView(True, "", True)
                        layoutItemControl.Label = Core.Resources.ChAccFio
                        Dim ddcc = New DropDownCommentControl() With {
                            .DataView = ds,
                            .Text = BOS.Params().ChiefAccountantName,
                            .Name = "ChAccFIO",
                            .MaxLength = 100
                        }
                        sKey = "ChAccFIO"
                        layoutItemControl.Content = ddcc

                    Case RegDate
                        ' Trim removes surrounding whitespace that the shared DateShort resource
                        ' may carry, keeping the label tight next to the date box.
                        layoutItemControl.Label = Core.Resources.DateShort.Trim
                        Dim dateEdit = CreateDateControl(False, False)
                        dateEdit.EditValue = BOS.Params().StateRegDate
                        dateEdit.Name = "RegDate"
                        sKey = "RegDate"
                        ' Left alignment stops the date item stretching across the group, so it
                        ' sits beside the registration number in the horizontal subgroup.
                        layoutItemControl.HorizontalAlignment = HorizontalAlignment.Left
                        layoutItemControl.Content = dateEdit

                    Case SupBookN
                        layoutItemControl.Label = Core.Resources.SupBookN
                        r = New TextEdit() With {
                            .Text = BOS.Params().SupplierBook,
                            .Name = "SupBookN",
                            .MaxLength = 10
                        }
                        sKey = "SupBookN"
                        layoutItemControl.Content = r

                    Case Phone
                        layoutItemControl.Label = Core.Resources.Phone
                        r = New TextEdit() With {
                            .Text = BOS.Params().Phone,
                            .Name = "EmplPhone",
                            .MaxLength = 100
                        }
                        sKey = "EmplPhone"
                        layoutItemControl.Content = r

                    Case CashierFIO
                        Dim ds = New EmployeesDataView(True, "", True)
                        layoutItemControl.Label = Core.Resources.OptionCashierFIO
                        Dim ddcc = New DropDownCommentControl() With {
                            .DataView = ds,
                            .Text = BOS.Params().CashierName,
                            .Name = "CashierFIO",
                            .MaxLength = 100
                        }
                        sKey = "CashierFIO"
                        layoutItemControl.Content = ddcc

                    Case TaxAreaCode
                        layoutItemControl.Label = BusinessObjects.Resources.Resources.TaxAreaCode
                        r = New TextEdit() With {
                            .Text = BOS.Params().TaxAreaCode,
                            .Name = "TaxAreaCode",
                            .MaxLength = 100
                        }
                        sKey = "TaxAreaCode"
                        layoutItemControl.Content = r

                    Case Email
                        layoutItemControl.Label = Core.Resources.Email
                        r = New TextEdit() With {
                            .Text = BOS.Params().Email,
                            .Name = "Email",
                            .MaxLength = 129
                        }
                        sKey = "Email"
                        layoutItemControl.Content = r

                    Case OrganizationData
                        sKey = "OrganizationData"
                        ' The button is kept in B_OrganizationData rather than a local variable.
                        ' Its item gets no label, so only the button caption is shown.
                        B_OrganizationData = New Button() With {
                             .UseLayoutRounding = True,
                            .Content = Core.Resources.OrganizationData,
                            .Name = sKey
                            }
                        AddHandler B_OrganizationData.Click, AddressOf ShowOrganizationData
                        layoutItemControl.Content = B_OrganizationData

                    Case Else
                        ' Gives any index without its own case a unique key, so the dictionary Add
                        ' below still succeeds. Such an item would not be placed in any group.
                        sKey = i.ToString()
                End Select
                ' Dictionary.Add throws ArgumentException on a repeated key, so each case must
                ' produce a distinct sKey.
                LayoutItemControlDictionary.Add(sKey, layoutItemControl)
            Next

            ' The first group is a plain horizontal row holding only the organization-data button,
            ' placed above every group box.
            Dim curentGroup = CreateGroup(Orientation.Horizontal, String.Empty, LayoutGroupView.Group, HorizontalAlignment.Left)
            curentGroup.VerticalAlignment = VerticalAlignment.Top
            curentGroup.Children.Add(LayoutItemControlDictionary("OrganizationData"))
            CompanyRekv.Children.Add(curentGroup)

            'Company Requisites
            curentGroup = CreateGroup(Orientation.Vertical, Core.Resources.Main, LayoutGroupView.GroupBox, HorizontalAlignment.Stretch)
            curentGroup.UseLayoutRounding = True
            With curentGroup.Children
                .Add(LayoutItemControlDictionary("CompanyName"))
                .Add(LayoutItemControlDictionary("BusinessAddress"))
                .Add(LayoutItemControlDictionary("LegalAddress"))
                ' Under Armenia the tax code sits in the main box. Under Georgia it goes to the
                ' Numbers box instead. A WPF element can have only one parent, and because
                ' Localization holds one value, it is added at most once. Under any other
                ' localization it is not shown at all.
                If SettingsHelper.Localization = Localizations.Armenia Then .Add(LayoutItemControlDictionary("TaxCode"))
                .Add(LayoutItemControlDictionary("EmplPhone"))
                .Add(LayoutItemControlDictionary("Email"))
            End With
            CompanyRekv.Children.Add(curentGroup)

            'Company Numbers
            If SettingsHelper.Localization = Localizations.Georgia Then
                ' The registration, tax-area, social and supplier-book fields are placed only for
                ' Georgia. For other localizations they are still built and filled but never
                ' shown.
                curentGroup = CreateGroup(Orientation.Vertical, Core.Resources.Numbers, LayoutGroupView.GroupBox, HorizontalAlignment.Stretch)
                curentGroup.UseLayoutRounding = True
                With curentGroup.Children
                    .Add(LayoutItemControlDictionary("TaxCode"))

                    ' A nested horizontal group puts the registration number and its date on one
                    ' line inside the vertical box.
                    Dim RegGroup = CreateGroup(Orientation.Horizontal, String.Empty, LayoutGroupView.Group, HorizontalAlignment.Stretch)
                    With RegGroup.Children
                        .Add(LayoutItemControlDictionary("StatReg"))
                        .Add(LayoutItemControlDictionary("RegDate"))
                    End With
                    .Add(RegGroup)

                    .Add(LayoutItemControlDictionary("TaxAreaCode"))
                    .Add(LayoutItemControlDictionary("SocCode"))
                    .Add(LayoutItemControlDictionary("SupBookN"))
                End With
                CompanyRekv.Children.Add(curentGroup)
            End If
            'Заполнение реквизитов ответственных лиц
            curentGroup = CreateGroup(Orientation.Vertical, Core.Resources.ResponsiblePersons, LayoutGroupView.GroupBox, HorizontalAlignment.Stretch)
            curentGroup.UseLayoutRounding = True
            With curentGroup.Children
                .Add(LayoutItemControlDictionary("ManagerPost"))
                .Add(LayoutItemControlDictionary("ManagerName"))
                .Add(LayoutItemControlDictionary("ChAccCaption"))
                .Add(LayoutItemControlDictionary("ChAccFIO"))
                .Add(LayoutItemControlDictionary("CashierFIO"))
            End With
            CompanyRekv.Children.Add(curentGroup)

            ' Disabling the container disables every field and the button within it, so non-admin
            ' users see the filled values but cannot edit them or open the organization data.
            CompanyRekv.IsEnabled = BOS.IsAdmin

            ' Set only after every group has been added, so later calls skip building while the
            ' flag stays true.
            bCompanyParamsLoaded = True
        End If
    End Sub

    ''' <summary>
    ''' Click handler for the organization-data button. Save runs before Close so that edits made in
    ''' the window are written first. The viewer is then created and shown after this window has
    ''' closed.
    ''' </summary>
    Private Sub ShowOrganizationData(sender As Object, e As RoutedEventArgs)
        Save()
        MyBase.Close()
        Call New OrganizationDataReportViewer().Show(False, True)
    End Sub

    ''' <summary>
    ''' Returns option ID to caption pairs for the general options list. The collection initializer
    ''' adds entries in the order written, and a repeated ID would throw ArgumentException when the
    ''' dictionary is built. Most keys come from ParamManager, but the group re-record option takes
    ''' its ID from ParamCodes, and its caption comes from Core resources.
    ''' </summary>
    Function InitGeneralList() As Dictionary(Of Short, String)
        Return New Dictionary(Of Short, String) From {
                {BusinessObjects.ParamManager.IgnoreEntrSumZeroID, BusinessObjects.Resources.Resources.OptionsIgnoreEntrZeroSum},
                {BusinessObjects.ParamManager.FilterOnAccPartID, BusinessObjects.Resources.Resources.OptionsFilterAccPart},
                {BusinessObjects.ParamManager.CheckEntriesCorrID, BusinessObjects.Resources.Resources.OptionsCheckEntriesCorr},
                {BusinessObjects.ParamManager.CheckSyntheticSubAccountCodeID, BusinessObjects.Resources.Resources.OptionCheckSyntheticSubAccountCode},
                {BusinessObjects.ParamManager.CopyDocumentEntriesID, BusinessObjects.Resources.Resources.CopyDocumentEntries},
                {BusinessObjects.ParamManager.ShowPartIdentAccountsID, BusinessObjects.Resources.Resources.ShowPartIdentAccounts},
                {BusinessObjects.ParamManager.DiscountUseID, BusinessObjects.Resources.Resources.DiscountUse},
                {BusinessObjects.ParamManager.AllowDiscountInPurchaseID, BusinessObjects.Resources.Resources.AllowDiscountInPurchase},
                {ParamCodes.OptionGroupReRecord, Core.Resources.OptionGroupReRecord},
                {BusinessObjects.ParamManager.ShowPartnerTaxCodeID, Core.Resources.ShowPartnerTaxCode},
                {BusinessObjects.ParamManager.ImportExchangeRatesID, Core.GE.Resources.ImportExchangeRatesOnLogin}
            }
    End Function

End Class
