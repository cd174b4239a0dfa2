' Edits one Employee record in a window built on PODocumentWindow(Of Employee). ConstructUI builds
' the controls: header fields, a photo editor, and tabs for general, legislative, address,
' fees/holds and other data, plus extension fields. OnNew, OnEdit and OnView each call
' LoadDataToControls to copy Doc into the controls and then adjust which controls are read-only.
' FillDocument copies the controls back into Doc before a store, and AfterStore advances the next
' employee code, writes a history entry and refreshes the open data view panel. Doc, the FeesHolds
' list behind the grid and the UseHRSystem flag are shared by all of these, and event handlers
' keep dependent controls in step.
Imports System.Linq
Imports QuataVik.Core
Imports QuataVik.Core.GE
Imports QuataVik.Accountant.BusinessObjects
Imports System.ComponentModel
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core.MetaData
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Bars
Imports System.Text.RegularExpressions
Imports DevExpress.Xpf.LayoutControl
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Interop
Imports System.Windows.Media
Imports System.IO
Imports System.Windows.Media.Imaging
Imports System.Collections.Generic
Imports DevExpress.Xpf.Ribbon
Imports QuataVik.Core.UI.GE.GE
Imports QuataVik.Core.DirectoriesInner
Imports QuataVik.Accountant.BusinessObjects.DirectoriesInner

Namespace Directories

Public Class EmployeeDocumentWindow
	Inherits PODocumentWindow(Of Employee)

	''' <summary>
	''' Read from the parameters once, when the window instance is created. When True, order-driven
	''' fields become read-only or required, and every fee/hold row takes its order date from the
	''' hire date.
	''' </summary>
	Dim UseHRSystem As Boolean = Main.BOS.Params().WgUseHRSystem

	Private WithEvents BE_TabCode As ButtonEditExt
	Private WithEvents TE_FullName As TextEditExt
	''' <summary>
	''' The first, last and middle name boxes are read-only and are filled only by
	''' TE_FullName_EditValueChanged, which splits the full name.
	''' </summary>
	Private TE_FirstName As TextEditExt
	Private TE_LastName As TextEditExt
	Private TE_MiddleName As TextEditExt
	Private DD_Department As DropDownControl
	Private DC_DatePositionStart As DateEditControl
	Private WithEvents DD_Position As DropDownControl
	Private DD_Profession As DropDownControl
	Private DD_Sex As DropDownControl
	Private WithEvents DC_BirthDate As DateEditControl
	Private DC_DateOn As DateEditControl
	Private DD_WGContract As DropDownControl
	Private DD_DefaultAccrual As DropDownControl
	Private TE_InOrderNum As TextEditExt
	Private DC_DateOff As DateEditControl
	Private TE_OffOrderNum As TextEditExt
	Private CE_Resident As CheckEditExt
	Private CE_IncomeTax As CheckEditExt
	Private WithEvents DD_SalaryAcc As DropDownControl
	Private WithEvents DD_PartnerCode As DropDownControl
	Private CE_EmployeeSocial As CheckEditExt
	Private CE_EmployerSocial As CheckEditExt
	''' <summary>
	''' Controls numbered 1 follow this check box, which is captioned with the registration-place
	''' resource. They are editable only while it is checked.
	''' </summary>
	Private WithEvents CE_RA1 As CheckEditExt
	Private DD_Region1 As DropDownControl
	Private DD_Commune1 As DropDownControl
	Private TE_City1 As TextEditExt
	Private TE_Street1 As TextEditExt
	''' <summary>
	''' When checked, the whole second address block is locked, including the CE_RA2 check box.
	''' </summary>
	Private WithEvents CE_RegSameStay As CheckEditExt
	''' <summary>
	''' Controls numbered 2 follow this check box. DD_Country2, TE_AddressLine1 and TE_PostalNumber
	''' follow a separate rule: they become read-only when CE_RA2 is checked.
	''' </summary>
	Private WithEvents CE_RA2 As CheckEditExt
	Private DD_Country2 As DropDownControl
	Private DD_Region2 As DropDownControl
	Private DD_Commune2 As DropDownControl
	Private TE_City2 As TextEditExt
	Private TE_Street2 As TextEditExt
	Private TE_DepositAcc As TextEditExt
	Private WithEvents BE_TaxCode As ButtonEditExt
	Private DD_IDDocType As DropDownControl
	Private TE_PassportNumber As TextEditExt
	Private DC_GiveDate As DateEditControl
	Private TE_GivenBy As TextEditExt
	Private TE_Nationality As TextEditExt
	Private TE_Phone As TextEditExt
	Private TE_MobilePhone As TextEditExt
	Private TE_Email As TextEditExt
	Private TE_AddressLine1 As TextEditExt
	Private TE_PostalNumber As TextEditExt
	Private TE_Education As TextEditExt
	Private TE_Institute As TextEditExt
	Private DC_EduBeginDate As DateEditControl
	Private DC_EduEndDate As DateEditControl
	Private TE_EduCertificateNumber As TextEditExt
	Private TE_EmployeeLanguages As TextEditExt
	Private TE_MilitaryService As TextEditExt
	Private DC_MilitaryServiceBeginDate As DateEditControl
	Private DC_MilitaryServiceEndDate As DateEditControl
	Private DD_FamilyMember1 As DropDownControl
	Private TE_FamilyMemberFullName1 As TextEditExt
	Private DD_FamilyMember2 As DropDownControl
	Private TE_FamilyMemberFullName2 As TextEditExt
	Private DD_FamilyMember3 As DropDownControl
	Private TE_FamilyMemberFullName3 As TextEditExt
	Private DD_FamilyMember4 As DropDownControl
	Private TE_FamilyMemberFullName4 As TextEditExt
	''' <summary>
	''' Lists marital status captions only, so the status is stored and reloaded as caption text,
	''' not as a code.
	''' </summary>
	Private CB_MaritalStatus As ComboBoxEditExt

	Private WithEvents BarSubItemJournals As BarSubItem
	Private RibbonPageGroupJournals As RibbonPageGroup
    Private WithEvents BarButtonAllDocsJournal As BarButtonItem
	Private WithEvents FeesHoldsGrid As DocumentGridControl
	Private WithEvents FeesHoldsTableView As TableView
	''' <summary>
	''' Serves as the fees/holds grid's ItemsSource, so grid edits land here. FillDocument copies
	''' its rows into Doc.EmplFeesHolds. It is created in ConstructUI, which must run before
	''' LoadDataToControls clears and refills it.
	''' </summary>
	Dim FeesHolds As BindingList(Of Employee.EmplFeeHold)
    ''' <summary>
    ''' Kept so that the grid event handlers can recognise the edited column by reference.
    ''' DateColumn exists only in HR mode.
    ''' </summary>
    Private DateColumn As DocumentGridColumn
    Private FeeHoldCodeColumn As DocumentGridColumn
    Private FeeHoldSummaColumn As DocumentGridColumn
    Private FeeHoldIsDefaultColumn As DocumentGridColumn
    ''' <summary>
    ''' Holds the employee photo. Its EditValue may be a byte array or a bitmap, and FillDocument
    ''' handles both.
    ''' </summary>
    Private MyImageEdit As New ImageEdit
	''' <summary>
	''' Rebuilds Doc from storage by its current EmployeeID, so any unsaved changes held in the old
	''' Doc object are dropped.
	''' </summary>
	Protected Overrides Sub ReLoadPersistableObject()
		Doc = New Employee(Main.BOS, Doc.EmployeeID)
	End Sub

	Protected Overrides ReadOnly Property Caption() As String
		Get
			Return Core.Resources.Employee
		End Get
    End Property
    Public Overrides ReadOnly Property HelpID As String
        Get
            Return "Salary_Reports_PersonalData"
        End Get
    End Property

	''' <summary>
	''' The base layout is built first. AddItemsToRibbon must run before BarButtonAllDocsJournal is
	''' touched, because it creates that button. The extension definition is used twice: once for
	''' header fields and once for extra tabs. RestoreSettings comes last, after RegistryKey is set.
	''' </summary>
	Protected Overrides Sub ConstructUI()
		MyBase.ConstructUI()

		' A horizontal root holds a vertical column for the header fields on the left and a
		' top-left aligned group for the photo on the right.
		Dim lgRoot As LayoutGroup = AddLayoutGroup(Nothing, 0, Orientation.Horizontal)
		Dim lgV As LayoutGroup = AddLayoutGroup(lgRoot, 0, Orientation.Vertical)
		Dim lgHor As LayoutGroup = AddLayoutGroup(lgRoot, 0, Orientation.Horizontal)
		With lgHor
			.VerticalAlignment = VerticalAlignment.Top
			.HorizontalAlignment = HorizontalAlignment.Left
		End With

		' The menu is always shown and a click always opens the load dialog. The photo is 120 by
		' 120 with uniform stretch, and each new value passes through
		' ConvertImageEditValueChanged.
		MyImageEdit.ShowMenu = True
        MyImageEdit.ShowMenuMode = ShowMenuMode.Always
        MyImageEdit.ShowLoadDialogOnClickMode = ShowLoadDialogOnClickMode.Always
        MyImageEdit.IsTabStop = False
        MyImageEdit.Height = 120
        MyImageEdit.Width = 120
        MyImageEdit.Stretch = Stretch.Uniform
        lgHor.Children.Add(MyImageEdit)
        AddHandler MyImageEdit.EditValueChanged, AddressOf CommonEventHandlers.ConvertImageEditValueChanged

        AddItemsToRibbon()
        ' The journal filters by this employee's code, so it stays disabled until AfterStore
        ' enables it for a stored record.
        If Not Doc.StoredInDb Then BarButtonAllDocsJournal.IsEnabled = False
        ' The magic button refills the code from the next-employee parameter through
        ' BE_TabCode_MagicClick. TrimEditValueChanged is attached to each edit.
        BE_TabCode = AddButtonEditControl(lgV, BusinessObjects.Resources.Resources.TabelNum, True, 12, 1)
        BE_TabCode.AllowMagicButton = True
        BE_TabCode.MagicToolTip = Core.Resources.CodeNextNumbers
        AddHandler BE_TabCode.EditValueChanged, AddressOf CommonEventHandlers.TrimEditValueChanged
        ' Required. Every change is normalised and split into first, last and middle names by
        ' TE_FullName_EditValueChanged.
        TE_FullName = AddStringControl(lgV, Core.Resources.FIO, True)
        Dim lgH2 As LayoutGroup = AddLayoutGroup(lgV, 0, Orientation.Horizontal)
        TE_FirstName = AddStringControl(lgH2, BusinessObjects.Resources.Resources.FirstName, False, 12, HorizontalAlignment.Left)
        TE_LastName = AddStringControl(lgH2, BusinessObjects.Resources.Resources.LastName, False, 12, HorizontalAlignment.Left)
        TE_LastName.IsTabStop = False
        TE_LastName.IsReadOnly = True
        TE_FirstName.IsTabStop = False
        TE_FirstName.IsReadOnly = True
        TE_MiddleName = AddStringControl(lgH2, BusinessObjects.Resources.Resources.MiddleName, False, 12)
        TE_MiddleName.IsTabStop = False
        TE_MiddleName.IsReadOnly = True
        DD_Department = AddDropDownControl(lgV, BusinessObjects.Resources.Resources.Department, True, New CodeCaptionPairsDataView("DEPARTMENTS"), True)
        ' Choosing or clearing a position resets DC_DatePositionStart through
        ' DD_Position_EditValueChanged.
        DD_Position = AddDropDownControl(lgV, Core.Resources.Position, False, New CodeCaptionPairsDataView("POSITIONS"))
        DC_DatePositionStart = AddDateControl(lgV, BusinessObjects.Resources.Resources.PositionStartDate, False)
        ' In HR mode the position start date can only come from code, such as the position and
        ' hire-date handlers, and never from typing.
        If UseHRSystem Then DC_DatePositionStart.IsReadOnly = True
        ' The magic button looks up a name for the entered number through BE_TaxCode_MagicClick
        ' and writes it into the full name.
        BE_TaxCode = AddButtonEditControl(Nothing, BusinessObjects.Resources.Resources.IDNumber, False, 11, 1)
        BE_TaxCode.AllowMagicButton = True
        BE_TaxCode.MagicToolTip = Core.GE.Resources.GetNameFromTIN
        AddHandler BE_TaxCode.EditValueChanged, AddressOf CommonEventHandlers.TrimEditValueChanged

        Dim D_DocExtension As DocumentExtensionDefinition = Main.BOS.MetaDataInfo.GetDocumentExtensionDefinition("Employee")
        ConstructExtensionUI(D_DocExtension)

        Dim TC_MainTabControl As DevExpress.Xpf.Core.DXTabControl = AddTabControl()

        Dim LG_General As LayoutGroup = AddTabedGroup(TC_MainTabControl, Core.Resources.General, "Tab_General")
        DD_Profession = AddDropDownControl(LG_General, BusinessObjects.Resources.Resources.Profession, False, New CodeCaptionPairsDataView("PROFESSIONS"))
        DD_Sex = AddDropDownControl(LG_General, Core.Resources.Sex, False, New Core.UI.DirectoriesInner.SexDataView)
        DC_BirthDate = AddDateControl(LG_General, Core.Resources.DateOfBirth, False)
        DD_WGContract = AddDropDownControl(LG_General, BusinessObjects.Resources.Resources.WagesContractType, True, New DirectoriesInner.WGContractsDataView)
        ' Shows Doc.DefaultAccrual only. It is always read-only, and FillDocument never writes it
        ' back.
        DD_DefaultAccrual = AddDropDownControl(LG_General, BusinessObjects.Resources.Resources.DefaultAccrual, False, New WFeesHoldsDataView("3", False), False, HorizontalAlignment.Left)
        DD_DefaultAccrual.IsReadOnly = True
        DC_DateOn = AddDateControl(LG_General, BusinessObjects.Resources.Resources.EmplDateOn, False)
		' In HR mode the hire date is mandatory. It also feeds every fee/hold row's order date.
		If UseHRSystem Then DC_DateOn.IsRequired = True
		TE_InOrderNum = AddStringControl(LG_General, BusinessObjects.Resources.Resources.InOrderNumber,,16)
		DC_DateOff = AddDateControl(LG_General, BusinessObjects.Resources.Resources.EmplDateOff)
		TE_OffOrderNum = AddStringControl(LG_General, BusinessObjects.Resources.Resources.OffOrderNumber,,16)
		If UseHRSystem Then
			DC_DateOff.IsReadOnly = True
			TE_OffOrderNum.IsReadOnly = True
		End If

		Dim LG_Legislative As LayoutGroup = AddTabedGroup(TC_MainTabControl, BusinessObjects.Resources.Resources.EmployeeLaw, "Tab_Legislative")
        CE_Resident = AddBooleanControl(LG_Legislative, BusinessObjects.Resources.Resources.EmplResident)
        CE_IncomeTax = AddBooleanControl(LG_Legislative, BusinessObjects.Resources.Resources.EmplIncomeTax)
        CE_EmployeeSocial = AddBooleanControl(LG_Legislative, BusinessObjects.Resources.Resources.EmployeeSocialTax)
        CE_EmployerSocial = AddBooleanControl(LG_Legislative, BusinessObjects.Resources.Resources.EmployerSocialTax)
        ' The chosen account decides, in DD_SalaryAcc_EditValueChanged, whether a partner is
        ' required, optional or cleared.
        DD_SalaryAcc = AddDropDownControl(LG_Legislative, BusinessObjects.Resources.Resources.EmplSalaryFundAccount, False, New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, ChartOfAccountsPartnerIdentType.AllExceptPartnerIdent))
        Dim PartnerDV As PartnersDataView = New PartnersDataView(ShowPartnersModeType.CodeCaption, True)
        ' Its add button opens a partner editor prefilled from this employee, through
        ' DD_PartnerCode_ClickAddDropDown.
        DD_PartnerCode = AddDropDownControl(LG_Legislative, BusinessObjects.Resources.Resources.EmployeePartner, False, PartnerDV, True)
        AddLayoutGroup(LG_Legislative, 0, Orientation.Horizontal)

        Dim LG_Addresses As LayoutGroup = AddTabedGroup(TC_MainTabControl, Core.Resources.Addresses, "Tab_Addresses")
        ' The region and commune lists use LocationsDataView levels "1" and "2". The same pair is
        ' repeated for the second address block below.
        CE_RA1 = AddBooleanControl(LG_Addresses, BusinessObjects.Resources.Resources.RegistrationPlace)
        DD_Region1 = AddDropDownControl(LG_Addresses, Core.Resources.Region, False, New LocationsDataView("1"))
        DD_Commune1 = AddDropDownControl(LG_Addresses, Core.Resources.Commune, False, New LocationsDataView("2"))
        TE_City1 = AddStringControl(LG_Addresses, Core.Resources.City)
        Dim lgH17 As LayoutGroup = AddLayoutGroup(LG_Addresses, 0, Orientation.Horizontal)
        TE_Street1 = AddStringControl(lgH17, Core.Resources.LongAddress, False, , HorizontalAlignment.Left)
        CE_RegSameStay = AddBooleanControl(LG_Addresses, BusinessObjects.Resources.Resources.RegPlaceSameStayPlace)
        CE_RA2 = AddBooleanControl(LG_Addresses, BusinessObjects.Resources.Resources.StayPlace)
        DD_Region2 = AddDropDownControl(LG_Addresses, Core.Resources.Region, False, New LocationsDataView("1"))
        DD_Commune2 = AddDropDownControl(LG_Addresses, Core.Resources.Commune, False, New LocationsDataView("2"))
        TE_City2 = AddStringControl(LG_Addresses, Core.Resources.City)
        Dim lgH18 As LayoutGroup = AddLayoutGroup(LG_Addresses, 0, Orientation.Horizontal)
        TE_Street2 = AddStringControl(lgH18, Core.Resources.LongAddress, False, , HorizontalAlignment.Left)
        DD_Country2 = AddDropDownControl(LG_Addresses, Core.Resources.Country, False, New CodeCaptionPairsDataView("COUNTRIES"))
        Dim lgH19 As LayoutGroup = AddLayoutGroup(LG_Addresses, 0, Orientation.Horizontal)
        TE_AddressLine1 = AddStringControl(lgH19, BusinessObjects.Resources.Resources.AddressLines, False, , HorizontalAlignment.Left)
        TE_PostalNumber = AddStringControl(LG_Addresses, Core.Resources.PostalNum, , 15)

        ' Columns bind by property name to Employee.EmplFeeHold: OrderDate (HR mode only,
        ' read-only), Code, Caption, Summa and IsDefault.
        Dim LG_FeesHolds As LayoutGroup = AddTabedGroup(TC_MainTabControl, BusinessObjects.Resources.Resources.FeesHolds, "Tab_Accrual_deductions")
        FeesHoldsGrid = AddGrid(LG_FeesHolds, BusinessObjects.Resources.Resources.FeesHolds)
        FeesHoldsTableView = FeesHoldsGrid.View
        If UseHRSystem Then
            DateColumn = FeesHoldsGrid.AddDateColumn("OrderDate", Core.Resources.DateWord, False)
            DateColumn.ReadOnly = True
        End If
        ' Both this column and FeesHoldsGrid_ClickDropDown use WFeesHoldsDataView("3", False), so
        ' typed codes and browsed codes come from the same list.
        FeeHoldCodeColumn = FeesHoldsGrid.AddDropDownColumn("Code", Core.Resources.Code, New WFeesHoldsDataView("3", False))
        FeeHoldCodeColumn.Width = 150
        FeesHoldsGrid.AddStringColumn("Caption", Core.Resources.Name).Width = 100
        FeeHoldSummaColumn = FeesHoldsGrid.AddNumberColumn("Summa", Core.Resources.Summa)
        FeeHoldSummaColumn.Width = 100
        FeeHoldIsDefaultColumn = FeesHoldsGrid.AddBooleanColumn("IsDefault", Core.Resources.Fixed)
        FeesHolds = New BindingList(Of Employee.EmplFeeHold)

        Dim LG_OtherData As LayoutGroup = AddTabedGroup(TC_MainTabControl, BusinessObjects.Resources.Resources.OtherInformation, "Tab_Other_data")
        TE_DepositAcc = AddStringControl(LG_OtherData, BusinessObjects.Resources.Resources.EmplDepositAccount, False, 22)
        Dim DocNumCaption As String = BusinessObjects.Resources.Resources.DocumentNum
        ' OnNew defaults this to code "1" when the full name is empty.
        DD_IDDocType = AddDropDownControl(LG_OtherData, BusinessObjects.Resources.Resources.IDDocType, False, New DirectoriesInner.IDDocTypesDataView)
        TE_PassportNumber = AddStringControl(LG_OtherData, DocNumCaption, , 25)
        DC_GiveDate = AddDateControl(LG_OtherData, BusinessObjects.Resources.Resources.GiveDate, False)
        TE_GivenBy = AddStringControl(LG_OtherData, BusinessObjects.Resources.Resources.GiveBy, False, 3)
        TE_Nationality = AddStringControl(LG_OtherData, BusinessObjects.Resources.Resources.Nationality)
        TE_Phone = AddStringControl(LG_OtherData, Core.Resources.Phone)
        TE_MobilePhone = AddStringControl(LG_OtherData, Core.Resources.MobilePhone)
        TE_Email = AddStringControl(LG_OtherData, Core.Resources.EMailShort, , 129)

        TE_EmployeeLanguages = AddStringControl(LG_OtherData, BusinessObjects.Resources.Resources.EmployeeLanguages, ,200)

        ' Statuses are read once when the window is built, and only their captions reach the combo
        ' box.
        Dim MaritalStatuses As List(Of Core.DirectoriesInner.CodeCaptionPairsRow) = Main.BOS.Data().GetMaritalStatusDataProviderInnerDir.Execute()
        Dim MSCaptions As IEnumerable(Of String) = MaritalStatuses.Select(Function(row As Core.DirectoriesInner.CodeCaptionPairsRow) As String
                                                                              Return row.Caption
                                                                          End Function)
        CB_MaritalStatus = AddComboBoxControl(LG_OtherData, BusinessObjects.Resources.Resources.MaritalStatus, 200, False, MSCaptions)

        ' The education, military service and family groups start collapsed so the tab stays
        ' short.
        Dim lght1 As LayoutGroup = AddLayoutGroup(LG_OtherData, 1, Orientation.Vertical, BusinessObjects.Resources.Resources.Education)
        lght1.IsCollapsible = True
        lght1.IsCollapsed = True
        TE_Education = AddStringControl(lght1, BusinessObjects.Resources.Resources.Education, ,200)
        TE_Institute = AddStringControl(lght1, BusinessObjects.Resources.Resources.Institute, ,200)
        DC_EduBeginDate = AddDateControl(lght1, BusinessObjects.Resources.Resources.EduBeginDate, , False, HorizontalAlignment.Left)
        DC_EduEndDate = AddDateControl(lght1, BusinessObjects.Resources.Resources.EduEndDate, , False, HorizontalAlignment.Left)
        TE_EduCertificateNumber = AddStringControl(lght1, BusinessObjects.Resources.Resources.EduCertificateNumber, , 200)

        Dim lght2 As LayoutGroup = AddLayoutGroup(LG_OtherData, 1, Orientation.Vertical, BusinessObjects.Resources.Resources.MilitaryService)
        lght2.IsCollapsible = True
        lght2.IsCollapsed = True
        TE_MilitaryService = AddStringControl(lght2, Core.Resources.Description,, 200)
        DC_MilitaryServiceBeginDate = AddDateControl(lght2, BusinessObjects.Resources.Resources.Start, , False, HorizontalAlignment.Left)
        DC_MilitaryServiceEndDate = AddDateControl(lght2, BusinessObjects.Resources.Resources.Finish, , False, HorizontalAlignment.Left)

        ' There are four fixed family-member rows, each pairing a full name with a relation
        ' drop-down that has an empty caption.
        Dim lgh3 As LayoutGroup = AddLayoutGroup(LG_OtherData, 1, Orientation.Vertical, BusinessObjects.Resources.Resources.FamilyMembers)
        lgh3.IsCollapsible = True
        lgh3.IsCollapsed = True
        Dim lg As LayoutGroup = AddLayoutGroup(lgh3, 0, Orientation.Horizontal)
        TE_FamilyMemberFullName1 = AddStringControl(lg, Core.Resources.FIO, False)
        DD_FamilyMember1 = AddDropDownControl(lg, "", False, New DirectoriesInner.FamilyMembersDataView)

        lg = AddLayoutGroup(lgh3, 0, Orientation.Horizontal)
        TE_FamilyMemberFullName2 = AddStringControl(lg, Core.Resources.FIO, False)
        DD_FamilyMember2 = AddDropDownControl(lg, "", False, New DirectoriesInner.FamilyMembersDataView)

        lg = AddLayoutGroup(lgh3, 0, Orientation.Horizontal)
        TE_FamilyMemberFullName3 = AddStringControl(lg, Core.Resources.FIO, False)
        DD_FamilyMember3 = AddDropDownControl(lg, "", False, New DirectoriesInner.FamilyMembersDataView)

        lg = AddLayoutGroup(lgh3, 0, Orientation.Horizontal)
        TE_FamilyMemberFullName4 = AddStringControl(lg, Core.Resources.FIO, False)
        DD_FamilyMember4 = AddDropDownControl(lg, "", False, New DirectoriesInner.FamilyMembersDataView)

        ConstructExtensionTabedUI(D_DocExtension, TC_MainTabControl)

		' The key must be set before RestoreSettings, which restores the saved window settings and
		' falls back to 600 by 500.
		RegistryKey = "Employee"
		RestoreSettings(600, 500)
	End Sub

    ''' <summary>
    ''' Makes sure the Other page and its Journals group exist. It captions the page with two runs,
    ''' the second in red, and builds a Journals sub-item for the toolbar. The journal button is
    ''' always created, because other code enables and disables it, but it is linked into the ribbon
    ''' only when the user may open the all-documents journal.
    ''' </summary>
    Private Sub AddItemsToRibbon()
        AddRibbonPageGroupJournals()

        Dim Gr As New TextBlock
        Gr.Inlines.Add(New Run(Core.Resources.Other))
        Gr.Inlines.Add(New Run(Core.Resources.CaptionNew) With {.Foreground = Brushes.Red})
        RibbonPageOther.Caption = Gr

        BarSubItemJournals = New BarSubItem
        With BarSubItemJournals
            .Content = ""
            .Glyph = Settings.GetImage("journal_16.png")
            .LargeGlyph = Settings.GetImage("journal_32.png")
        End With
        BarButtonAllDocsJournal = New BarButtonItem
        ' Without this permission the button has no links, and the sub-item added below stays
        ' empty.
        If Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal, True) Then
            With BarButtonAllDocsJournal
                .Content = Core.Resources.DocumentsJournal
                .Glyph = Settings.GetImage("journal_16.png")
                .LargeGlyph = Settings.GetImage("journal_32.png")
            End With

            ' The same button gets two links: one in the ribbon group, and one in the toolbar
            ' sub-item with MergeType Add.
            RibbonPageGroupJournals.ItemLinks.Add(BarButtonAllDocsJournal.CreateLink)

            Dim BL As BarItemLink = BarButtonAllDocsJournal.CreateLink
            With BL
                .MergeType = BarItemMergeType.Add
            End With

            BarSubItemJournals.ItemLinks.Add(BL)
        End If
        BarManager.Items.Add(BarSubItemJournals)
        Ribbon.ToolbarItemLinks.Add(BarSubItemJournals.CreateLink)
    End Sub
    ''' <summary>
    ''' Opens the "ALLDOCUMENT" journal filtered to this employee's code. Whether operations are
    ''' allowed there follows the user's access to the all-documents command.
    ''' </summary>
    Private Sub BarButtonAllDocsJournal_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonAllDocsJournal.ItemClick
        Dim DV As New Reports.DocumentsJournalDataView("ALLDOCUMENT")
        With DV
            .AllowOperation = Main.BOS.UserAccess(SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal, False)
            .EmplCode = Me.Doc.EmployeeCode
        End With
        DV.Show()
    End Sub
    ''' <summary>
    ''' Safe to call more than once. It creates the Other page only when it is missing and the
    ''' Journals group only the first time.
    ''' </summary>
    Protected Sub AddRibbonPageGroupJournals()
        If RibbonPageOther Is Nothing Then AddOtherRibbonPage()
        If RibbonPageGroupJournals Is Nothing Then
            RibbonPageGroupJournals = New RibbonPageGroup
            RibbonPageGroupJournals.AllowCollapse = False
            RibbonPageOther.Groups.Add(RibbonPageGroupJournals)
            RibbonPageGroupJournals.Caption = Core.Resources.Journals
        End If
    End Sub

    ''' <summary>
    ''' Copies every editable control into Doc. Drop-downs supply Code, and for department, position
    ''' and profession also Comment, the displayed caption. IsChecked.Value requires each check box
    ''' to hold True or False, because a null state raises an exception.
    ''' </summary>
    Protected Overrides Sub FillDocument(ByVal sr As StoreRequest)
        With Me.Doc
            .EmployeeCode = BE_TabCode.Text
            .Caption = TE_FullName.Text
            .DepartmentCode = DD_Department.Code
            .Department = DD_Department.Comment
            .PositionCode = DD_Position.Code
            .Position = DD_Position.Comment
            .DatePositionStart = DC_DatePositionStart.EditValue

            .ProfessionCode = DD_Profession.Code
            .Profession = DD_Profession.Comment
            .Sex = DD_Sex.Code
            .Birthday = DC_BirthDate.EditValue
            .WgContractCode = DD_WGContract.Code
            .DateOn = DC_DateOn.EditValue
            .InOrderNum = TE_InOrderNum.Text
            .DateOff = DC_DateOff.EditValue
            .OffOrderNum = TE_OffOrderNum.Text
            .Resident = CE_Resident.IsChecked.Value
            .IncomeTax = CE_IncomeTax.IsChecked.Value
            .EmployeeSocial = CE_EmployeeSocial.IsChecked.Value
            .EmployerSocial = CE_EmployerSocial.IsChecked.Value
            .SalaryAcc = DD_SalaryAcc.Code
            .PartnerCode = DD_PartnerCode.Code
            .RegPlace = CE_RA1.IsChecked.Value
            .Region1 = DD_Region1.Code
            .Commune1 = DD_Commune1.Code
            .City1 = TE_City1.Text
            .Street1 = TE_Street1.Text
            .RegSameStay = CE_RegSameStay.IsChecked.Value
            .StayPlace = CE_RA2.IsChecked.Value
            .Region2 = DD_Region2.Code
            .Commune2 = DD_Commune2.Code
            .City2 = TE_City2.Text
            .Street2 = TE_Street2.Text
            .Country2 = DD_Country2.Code
            .AddressLine1 = TE_AddressLine1.Text
            .PostalNumber = TE_PostalNumber.Text
            .DepositAcc = TE_DepositAcc.Text
            .SocCardNum = BE_TaxCode.Text
            .IDDocType = DD_IDDocType.Code
            .Passport = TE_PassportNumber.Text
            .GiveDate = DC_GiveDate.EditValue
            .GivenBy = TE_GivenBy.Text
            .Nationality = TE_Nationality.Text
            .Phone = TE_Phone.Text
            .MobilePhone = TE_MobilePhone.Text
            .Email = TE_Email.Text
            .EmployeeLanguages = TE_EmployeeLanguages.Text
            .Education = TE_Education.Text
            .Institute = TE_Institute.Text
            .EduBeginDate = DC_EduBeginDate.EditValue
            .EduEndDate = DC_EduEndDate.EditValue
            .EduCertificateNumber = TE_EduCertificateNumber.Text

            .MilitaryService = TE_MilitaryService.Text
            .MilitaryServiceBeginDate = DC_MilitaryServiceBeginDate.EditValue
            .MilitaryServiceEndDate = DC_MilitaryServiceEndDate.EditValue

            .FamilyMember1 = DD_FamilyMember1.Code
            .FamilyMemberFullName1 = TE_FamilyMemberFullName1.Text
            .FamilyMember2 = DD_FamilyMember2.Code
            .FamilyMemberFullName2 = TE_FamilyMemberFullName2.Text
            .FamilyMember3 = DD_FamilyMember3.Code
            .FamilyMemberFullName3 = TE_FamilyMemberFullName3.Text
            .FamilyMember4 = DD_FamilyMember4.Code
            .FamilyMemberFullName4 = TE_FamilyMemberFullName4.Text
            ' The caption text, not a code, is what gets stored. An unlisted text typed into the
            ' combo box is saved as is.
            .MaritalStatus = CB_MaritalStatus.Text


            ' A byte array (or Nothing) converts directly. A bitmap makes the cast throw, so the
            ' inner path re-encodes an InteropBitmap as JPEG at quality 50. Any other object type
            ' leaves Img unchanged, and a failure while encoding sets it to Nothing.
            Try
                .Img = CType(MyImageEdit.EditValue, Byte())
            Catch ex As Exception
                Try
                    Dim Bmp As BitmapSource = TryCast(MyImageEdit.EditValue, InteropBitmap)
                    If Not IsNothing(Bmp) Then
                        Dim Encoder As New JpegBitmapEncoder
                        Encoder.Frames.Add(BitmapFrame.Create(Bmp))
                        Encoder.QualityLevel = 50
                        Using MS As New MemoryStream
                            Encoder.Save(MS)
                            .Img = MS.ToArray
                        End Using
                    End If
                Catch ex2 As Exception
                    .Img = Nothing
                End Try
            End Try

            ' Doc's list is rebuilt in grid order from FeesHolds, so removed rows disappear and
            ' new rows are included.
            .EmplFeesHolds.Clear()
            For Each FH As Employee.EmplFeeHold In FeesHolds
                .EmplFeesHolds.Add(FH)
            Next

            If .HasExtension Then FillExtension()
        End With
    End Sub
    ''' <summary>
    ''' A new record advances the next-employee parameter from the saved code with NextDocNum(12).
    ''' Every store writes a history entry captioned "Employee code - name [now]" and updates the
    ''' data view panel for dvpID if it is open. The journal button is enabled because the record
    ''' now exists.
    ''' </summary>
    Protected Overrides Sub AfterStore(sr As StoreRequest, ByVal isNewDocument As Boolean)
        With Me.Doc
            If isNewDocument Then
                Main.BOS.Params().NextEmployee = .EmployeeCode.NextDocNum(12)
            End If

            Dim CapItem As String = ""
            CapItem = Core.Resources.Employee & " " & Doc.EmployeeCode & " - " & Doc.Caption & " [" & Now & "]"
            modDocumentWindow.WriteDirectoryItemInHistory(HistoryItemTypes.Employee, Doc.EmployeeID, CapItem, CapItem)

            Dim DVP As DataViewPanel = Settings.HostingEnvironment.FindDataViewPanel(Me.dvpID)
            If DVP IsNot Nothing Then DVP.Update(Me.Doc.EmployeeID, True)

        End With
        BarButtonAllDocsJournal.IsEnabled = True

    End Sub

    ''' <summary>
    ''' Maps a member name of the document to the control that edits it, for the base window.
    ''' "FHList" maps to the fees/holds grid, and any unknown name returns Nothing.
    ''' </summary>
    Protected Overrides Function ControlByName(ByVal name As String) As Control
        Select Case name
            Case "TabCode" : Return Me.BE_TabCode
            Case "Caption" : Return Me.TE_FullName
            Case "Department" : Return DD_Department
            Case "PositionCode" : Return DD_Position
            Case "ProfessionCode" : Return DD_Profession
            Case "Nationality" : Return TE_Nationality
            Case "Sex" : Return DD_Sex
            Case "Education" : Return TE_Education
            Case "WgContractCode" : Return DD_WGContract
            Case "SalaryAcc" : Return DD_SalaryAcc
            Case "PartnerCode" : Return DD_PartnerCode
            Case "Region1" : Return DD_Region1
            Case "Region2" : Return DD_Region2
            Case "Commune1" : Return DD_Commune1
            Case "Commune2" : Return DD_Commune2
            Case "Country2" : Return DD_Country2
            Case "IDDocType" : Return DD_IDDocType
            Case "FHList" : Return Me.FeesHoldsGrid
        End Select
        Return Nothing
    End Function
    ''' <summary>
    ''' Printing, the template list and the default template all use the EmplPersonalPaper report
    ''' type, with templates taken from the "D" template cache.
    ''' </summary>
    Protected Overrides Sub onPrintPreview(ByVal template As QuataVik.Core.Directories.PrintTemplate, ByVal mode As QuataVik.Core.UI.PrintMode)
        PrintPreview(QuataVik.Accountant.BusinessObjects.ReportType.EmplPersonalPaper, Me.Doc, template, mode)
    End Sub
    Protected Overrides Function AllowPrint() As Boolean
        Return True
    End Function
    Protected Overrides Function PrintTemplates() As System.Collections.Generic.List(Of QuataVik.Core.Directories.PrintTemplate)
        Return Main.BOS.Cache.Templates("D").GetDocumentPrintTemplates(QuataVik.Accountant.BusinessObjects.ReportType.EmplPersonalPaper)
    End Function
    Protected Overrides Function DefaultPrintTemplate() As QuataVik.Core.Directories.PrintTemplate
        Return Main.BOS.Cache.Templates("D").GetDocumentDefaultPrintTemplate(QuataVik.Accountant.BusinessObjects.ReportType.EmplPersonalPaper)
    End Function

    Private Sub CE_RA1_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles CE_RA1.EditValueChanged
        CE_RA1ValueChanged()
    End Sub
    ''' <summary>
    ''' The registration block is editable only while CE_RA1 is checked. Unchecking it locks region,
    ''' commune, city and street but keeps their values.
    ''' </summary>
    Private Sub CE_RA1ValueChanged()
        Dim IsReadOnly As Boolean = Not CE_RA1.IsChecked.Value
        DD_Region1.IsReadOnly = IsReadOnly
        DD_Commune1.IsReadOnly = IsReadOnly
        TE_City1.IsReadOnly = IsReadOnly
        TE_Street1.IsReadOnly = IsReadOnly
    End Sub
    Private Sub CE_RA2_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles CE_RA2.EditValueChanged
        CE_RA2ValueChanged()
    End Sub
    ''' <summary>
    ''' Applies only when the stay place differs from the registration place. A checked CE_RA2 locks
    ''' country, address line and postal number, and an unchecked one unlocks them. Region, commune,
    ''' city and street are governed by CE_RegSameStayValueChanged instead.
    ''' </summary>
    Private Sub CE_RA2ValueChanged()
        If Not CE_RegSameStay.IsChecked Then
            Dim IsReadOnly As Boolean = CE_RA2.IsChecked
            DD_Country2.IsReadOnly = IsReadOnly
            TE_AddressLine1.IsReadOnly = IsReadOnly
            TE_PostalNumber.IsReadOnly = IsReadOnly
        End If
    End Sub
    ''' <summary>
    ''' Collapses runs of spaces, trims, and splits into at most three parts. For example, " a  b c
    ''' d " becomes "a b c d", giving first "a", last "b" and middle "c d". Missing parts become
    ''' empty strings.
    ''' </summary>
    Private Sub TE_FullName_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles TE_FullName.EditValueChanged
        TE_FullName.Text = Regex.Replace(TE_FullName.Text, " +", " ").Trim
        Dim TArr() As String = Split(TE_FullName.Text, " ", 3)
        Dim Count As Integer = TArr.Count
        TE_FirstName.Text = If(Count > 0, TArr(0), "")
        TE_LastName.Text = If(Count > 1, TArr(1), "")
        TE_MiddleName.Text = If(Count > 2, TArr(2), "")
    End Sub
    Private Sub CE_RegSameStay_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles CE_RegSameStay.EditValueChanged
        CE_RegSameStayValueChanged()
    End Sub
    ''' <summary>
    ''' A checked box locks CE_RA2 and the second region, commune, city and street. Country, address
    ''' line and postal number are then locked as well; otherwise they follow CE_RA2, locked when it
    ''' is checked, the same rule as CE_RA2ValueChanged.
    ''' </summary>
    Private Sub CE_RegSameStayValueChanged()
        Dim IsReadOnly As Boolean = CE_RegSameStay.IsChecked.Value
        CE_RA2.IsReadOnly = IsReadOnly
        DD_Region2.IsReadOnly = IsReadOnly
        DD_Commune2.IsReadOnly = IsReadOnly
        TE_City2.IsReadOnly = IsReadOnly
        TE_Street2.IsReadOnly = IsReadOnly

        Dim RA2IsReadOnly As Boolean = CE_RA2.IsChecked.Value
        DD_Country2.IsReadOnly = If(IsReadOnly, True, RA2IsReadOnly)
        TE_AddressLine1.IsReadOnly = If(IsReadOnly, True, RA2IsReadOnly)
        TE_PostalNumber.IsReadOnly = If(IsReadOnly, True, RA2IsReadOnly)
    End Sub
    ''' <summary>
    ''' Put your code here to adjust member settings or control's properties after it was added in new object
    ''' </summary>
    Protected Overrides Sub OnNew()
        ' The base setup runs first, then the new Doc is shown and the next employee code is
        ' filled in.
        MyBase.OnNew()
        LoadDataToControls()
        SetNextDocumentNumber()

        ' An empty full name marks a blank record, which receives the defaults: today as hire
        ' date, resident and income tax ticked, registration place ticked, same-as-stay ticked,
        ' and ID document type "1".
        If String.IsNullOrWhiteSpace(TE_FullName.EditValue) Then
            DC_DateOn.EditValue = Settings.HostingEnvironment.CurrentDate
            CE_Resident.IsChecked = True
            CE_IncomeTax.IsChecked = True
            CE_RA1.IsChecked = True
            CE_RegSameStay.IsChecked = True
            DD_IDDocType.Code = "1"
        End If
        ' The hire-date handler is attached only here, after the defaults are set. So in edit and
        ' view mode, changing the hire date never rewrites the position start date or the fee/hold
        ' order dates.
        AddHandler DC_DateOn.EditValueChanged, AddressOf DC_DateOn_EditValueChanged

        SetExtensionDefaultValues()
    End Sub
    ''' <summary>
    ''' Put your code here to adjust member settings or control's properties after document loaded and opened for editing
    ''' </summary>
    Protected Overrides Sub OnEdit()
		' The tab code is locked once a record exists. In HR mode the department, position, hire
		' date, position start date, order number and fees/holds grid are locked as well. Opening
		' for editing also writes a history entry.
		MyBase.OnEdit()
		LoadDataToControls()

		BE_TabCode.IsReadOnly = True
		If UseHRSystem Then
			DD_Department.IsReadOnly = True
			DD_Position.IsReadOnly = True
			DC_DateOn.IsReadOnly = True
			DC_DatePositionStart.IsReadOnly = True
			TE_InOrderNum.IsReadOnly = True
			FeesHoldsGrid.IsReadOnly = True
		End If
		SetFocusOnActivation = TE_FullName

		Dim CapItem As String = ""
		CapItem = Core.Resources.Employee & " " & Doc.EmployeeCode & " - " & Doc.Caption & " [" & Now & "]"
		modDocumentWindow.WriteDirectoryItemInHistory(HistoryItemTypes.Employee, Doc.EmployeeID, CapItem, CapItem)


	End Sub
	''' <summary>
	''' Assigning TE_FullName.Text here also fills the split name boxes through its change handler.
	''' </summary>
	Private Sub LoadDataToControls()
		With Me.Doc
			BE_TabCode.Text = .EmployeeCode
			TE_FullName.Text = .Caption
			DD_Department.Code = .DepartmentCode
			DD_Position.Code = .PositionCode
			' Assigned right after DD_Position.Code, so the stored start date is what remains
			' after loading, whatever the position handler set.
			DC_DatePositionStart.EditValue = .DatePositionStart

			DD_Profession.Code = .ProfessionCode
			DD_Sex.Code = .Sex
			DC_BirthDate.EditValue = .Birthday
			DD_WGContract.Code = .WgContractCode
			DD_DefaultAccrual.Code = .DefaultAccrual
			DC_DateOn.EditValue = .DateOn
			TE_InOrderNum.Text = .InOrderNum
			DC_DateOff.EditValue = .DateOff
			TE_OffOrderNum.Text = .OffOrderNum
			CE_Resident.IsChecked = .Resident
			CE_IncomeTax.IsChecked = .IncomeTax
			CE_EmployeeSocial.IsChecked = .EmployeeSocial
			CE_EmployerSocial.IsChecked = .EmployerSocial
			DD_SalaryAcc.Code = .SalaryAcc
			DD_PartnerCode.Code = .PartnerCode
			CE_RA1.IsChecked = .RegPlace
			' The handlers are called explicitly so the read-only states match the loaded values.
			' CE_RegSameStayValueChanged reads CE_RA2 before CE_RA2 is loaded, so
			' CE_RA2ValueChanged runs afterwards to recompute country, address line and postal
			' number.
			CE_RA1ValueChanged()

			DD_Region1.Code = .Region1
			DD_Commune1.Code = .Commune1
			TE_City1.Text = .City1
			TE_Street1.Text = .Street1
			CE_RegSameStay.IsChecked = .RegSameStay
			CE_RegSameStayValueChanged()

			CE_RA2.IsChecked = .StayPlace
			CE_RA2ValueChanged()

			DD_Region2.Code = .Region2
			DD_Commune2.Code = .Commune2
			TE_City2.Text = .City2
			TE_Street2.Text = .Street2
			DD_Country2.Code = .Country2
			TE_AddressLine1.Text = .AddressLine1
			TE_PostalNumber.Text = .PostalNumber
			TE_DepositAcc.Text = .DepositAcc
			BE_TaxCode.Text = .SocCardNum
			DD_IDDocType.Code = .IDDocType
			TE_PassportNumber.Text = .Passport
			DC_GiveDate.EditValue = .GiveDate
			TE_GivenBy.Text = .GivenBy
			TE_Nationality.Text = .Nationality
			TE_Phone.Text = .Phone
			TE_MobilePhone.Text = .MobilePhone
			TE_Email.Text = .Email
			TE_EmployeeLanguages.Text = .EmployeeLanguages
			TE_Education.Text = .Education
			TE_Institute.Text = .Institute
			DC_EduBeginDate.EditValue = .EduBeginDate
			DC_EduEndDate.EditValue = .EduEndDate
			TE_EduCertificateNumber.Text = .EduCertificateNumber

			TE_MilitaryService.Text = .MilitaryService
			DC_MilitaryServiceBeginDate.EditValue = .MilitaryServiceBeginDate
			DC_MilitaryServiceEndDate.EditValue = .MilitaryServiceEndDate

			DD_FamilyMember1.Code = .FamilyMember1
			TE_FamilyMemberFullName1.Text = .FamilyMemberFullName1
			DD_FamilyMember2.Code = .FamilyMember2
			TE_FamilyMemberFullName2.Text = .FamilyMemberFullName2
			DD_FamilyMember3.Code = .FamilyMember3
			TE_FamilyMemberFullName3.Text = .FamilyMemberFullName3
			DD_FamilyMember4.Code = .FamilyMember4
			TE_FamilyMemberFullName4.Text = .FamilyMemberFullName4
			CB_MaritalStatus.Text = .MaritalStatus

			' Only a non-empty byte array replaces the picture, since UBound > -1 means at least
			' one byte. Otherwise the editor keeps whatever it showed before, which is why
			' OnNewAfterSave clears it explicitly.
			If Not IsNothing(.Img) AndAlso UBound(.Img) > -1 Then
				MyImageEdit.EditValue = .Img
				MyImageEdit.UpdateLayout()
			End If

			' FeesHolds is refilled from Doc and bound to the grid, so the grid shows exactly
			' Doc's rows.
			FeesHolds.Clear()
			For Each FH As Employee.EmplFeeHold In .EmplFeesHolds
				FeesHolds.Add(FH)
			Next
			FeesHoldsGrid.ItemsSource = FeesHolds

			If .HasExtension Then LoadDataToExtensionControls()
		End With
    End Sub
	''' <summary>
	''' Put your code inside this method to adjust member and control's properties after document stored and a new document created
	''' </summary>
	Protected Overrides Sub OnNewAfterSave()
		' A fresh Employee replaces Doc before the base call, and then the next code is filled in.
		Me.Doc = New Employee(Main.BOS)

		MyBase.OnNewAfterSave()

		SetNextDocumentNumber()

		With Me
			' Unlocks the tab code, position, department, hire date and order number so they can
			' be typed for the next employee.
			.BE_TabCode.IsReadOnly = False
			.DD_Position.IsReadOnly = False
			.DD_Department.IsReadOnly = False
			.DC_DateOn.IsReadOnly = False
			.TE_InOrderNum.IsReadOnly = False


			' Only personal fields are reset. Values not reset here carry over to the next
			' employee, such as department, position, profession, sex, contract type, tax flags,
			' salary account, partner, ID type and the fees/holds rows shown in the grid.
			.TE_FullName.Text = ""
			.DC_BirthDate.EditValue = Nothing
			.TE_InOrderNum.Text = ""
			.TE_OffOrderNum.Text = ""
			' Setting these check boxes raises their change handlers, which reapply the address
			' read-only rules for the new defaults.
			.CE_RA1.IsChecked = True
			.DD_Region1.Code = ""
			.DD_Commune1.Code = ""
			.TE_City1.Text = ""
			.TE_Street1.Text = ""
			.CE_RegSameStay.IsChecked = True
			.CE_RA2.IsChecked = False
			.DD_Region2.Code = ""
			.DD_Commune2.Code = ""
			.TE_City2.Text = ""
			.TE_Street2.Text = ""
			.DD_Country2.Code = ""
			.TE_AddressLine1.Text = ""
			.TE_PostalNumber.Text = ""
			.TE_DepositAcc.Text = ""
			.BE_TaxCode.Text = ""
			.TE_PassportNumber.Text = ""
			.DC_GiveDate.EditValue = Nothing
			.TE_GivenBy.Text = ""
			.TE_Nationality.Text = ""
			.TE_Phone.Text = ""
			.TE_MobilePhone.Text = ""
			.TE_Email.Text = ""

			.TE_EmployeeLanguages.Text = ""
			.TE_Education.Text = ""
			.TE_Institute.Text = ""
			.DC_EduBeginDate.EditValue = Nothing
			.DC_EduEndDate.EditValue = Nothing
			.TE_EduCertificateNumber.Text = ""

			.TE_MilitaryService.Text = ""
			.DC_MilitaryServiceBeginDate.EditValue = Nothing
			.DC_MilitaryServiceEndDate.EditValue = Nothing
			.DD_FamilyMember1.Code = ""
			.TE_FamilyMemberFullName1.Text = ""
			.DD_FamilyMember2.Code = ""
			.TE_FamilyMemberFullName2.Text = ""
			.DD_FamilyMember3.Code = ""
			.TE_FamilyMemberFullName3.Text = ""
			.DD_FamilyMember4.Code = ""
			.TE_FamilyMemberFullName4.Text = ""
			.CB_MaritalStatus.Text = ""
			.MyImageEdit.EditValue = Nothing

			SetExtensionDefaultValues()

            ' The new record is not stored yet, so its journal is disabled until AfterStore.
            .BarButtonAllDocsJournal.IsEnabled = False
        End With
	End Sub
	''' <summary>
	''' Locks every field. Blocks already locked by the address handlers during loading are left as
	''' they are: the registration block when CE_RA1 is unchecked, the stay block when it matches
	''' registration, and country, address line and postal number when CE_RA2 is checked.
	''' </summary>
	Protected Overrides Sub OnView()
		MyBase.OnView()
		LoadDataToControls()

		BE_TabCode.IsReadOnly = True
		TE_FullName.IsReadOnly = True
		DD_Department.IsReadOnly = True
		DC_DatePositionStart.IsReadOnly = True
		DD_Position.IsReadOnly = True
		DD_Profession.IsReadOnly = True
		DD_Sex.IsReadOnly = True
		DC_BirthDate.IsReadOnly = True
		DC_DateOn.IsReadOnly = True
		DD_WGContract.IsReadOnly = True
		DD_DefaultAccrual.IsReadOnly = True
		TE_InOrderNum.IsReadOnly = True
		DC_DateOff.IsReadOnly = True
		TE_OffOrderNum.IsReadOnly = True
		CE_Resident.IsReadOnly = True
		CE_IncomeTax.IsReadOnly = True
		DD_SalaryAcc.IsReadOnly = True
		DD_PartnerCode.IsReadOnly = True
		CE_RA1.IsReadOnly = True
		If CE_RA1.IsChecked Then
			DD_Region1.IsReadOnly = True
			DD_Commune1.IsReadOnly = True
			TE_City1.IsReadOnly = True
			TE_Street1.IsReadOnly = True
		End If
		CE_RegSameStay.IsReadOnly = True
		CE_RA2.IsReadOnly = True
		If Not CE_RegSameStay.IsChecked Then
			DD_Region2.IsReadOnly = True
			DD_Commune2.IsReadOnly = True
			TE_City2.IsReadOnly = True
			TE_Street2.IsReadOnly = True
			If Not CE_RA2.IsChecked Then
				DD_Country2.IsReadOnly = True
				TE_AddressLine1.IsReadOnly = True
				TE_PostalNumber.IsReadOnly = True
			End If
		End If
		TE_DepositAcc.IsReadOnly = True
		BE_TaxCode.IsReadOnly = True
		DD_IDDocType.IsReadOnly = True
		TE_PassportNumber.IsReadOnly = True
		DC_GiveDate.IsReadOnly = True
		TE_GivenBy.IsReadOnly = True
		TE_Nationality.IsReadOnly = True
		TE_Phone.IsReadOnly = True
		TE_MobilePhone.IsReadOnly = True
		TE_Email.IsReadOnly = True
		TE_EmployeeLanguages.IsReadOnly = True
		TE_Education.IsReadOnly = True
		TE_Institute.IsReadOnly = True
		DC_EduBeginDate.IsReadOnly = True
		DC_EduEndDate.IsReadOnly = True
		TE_EduCertificateNumber.IsReadOnly = True
		TE_MilitaryService.IsReadOnly = True
		DC_MilitaryServiceBeginDate.IsReadOnly = True
		DC_MilitaryServiceEndDate.IsReadOnly = True
		DD_FamilyMember1.IsReadOnly = True
		TE_FamilyMemberFullName1.IsReadOnly = True
		DD_FamilyMember2.IsReadOnly = True
		TE_FamilyMemberFullName2.IsReadOnly = True
		DD_FamilyMember3.IsReadOnly = True
		TE_FamilyMemberFullName3.IsReadOnly = True
		DD_FamilyMember4.IsReadOnly = True
		TE_FamilyMemberFullName4.IsReadOnly = True
		CB_MaritalStatus.IsReadOnly = True

		FeesHoldsGrid.IsReadOnly = True

		SetExtensionUIReadOnly(True)
	End Sub

	''' <summary>
	''' Takes the proposed code from the NextEmployee parameter, which AfterStore advances after
	''' each new record is stored.
	''' </summary>
	Private Sub SetNextDocumentNumber()
		BE_TabCode.EditValue = Main.BOS.Params.NextEmployee
	End Sub
	''' <summary>
	''' Refills the code and selects it all, so typing replaces it at once.
	''' </summary>
	Private Sub BE_TabCode_MagicClick() Handles BE_TabCode.MagicClick
		SetNextDocumentNumber()
		BE_TabCode.SelectAll()
	End Sub
	''' <summary>
	''' Active only for new records, because OnNew is the only place it is attached. A valid,
	''' non-null hire date becomes the position start date when a position is chosen. In HR mode it
	''' is also stamped as the order date of every fee/hold row, followed by a grid refresh.
	''' </summary>
	Private Sub DC_DateOn_EditValueChanged(sender As Object, e As EditValueChangedEventArgs)
		If DC_DateOn.DoValidate Then
			If DC_DateOn.EditValue Is Nothing Then
			Else
				If Not String.IsNullOrEmpty(DD_Position.Code) Then
					DC_DatePositionStart.EditValue = DC_DateOn.EditValue
				End If
				If UseHRSystem Then
					For Each FH As Employee.EmplFeeHold In FeesHolds
						FH.OrderDate = DC_DateOn.EditValue.Value
					Next
					FeesHoldsGrid.Grid.RefreshData()
				End If
			End If
		End If

	End Sub
	''' <summary>
	''' An empty account makes the partner optional, locked and cleared. An unknown account code
	''' throws ASException with the AccNotExist message. An account whose Ident flag is set makes
	''' the partner required and editable; otherwise the partner is optional, locked and cleared.
	''' The partner is revalidated at the end so its required state shows at once.
	''' </summary>
	Private Sub DD_SalaryAcc_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_SalaryAcc.EditValueChanged
		If String.IsNullOrWhiteSpace(DD_SalaryAcc.Code) Then
			DD_PartnerCode.IsRequired = False
			DD_PartnerCode.IsReadOnly = True
			DD_PartnerCode.Code = ""
		Else
			Dim AccRow As AccountsCacheRow = Main.BOS.Cache.Accounts.GetAccountByCode(DD_SalaryAcc.Code)
			If AccRow Is Nothing Then
				Throw New ASException(String.Format(BusinessObjects.Resources.Resources.AccNotExist, DD_SalaryAcc.Code))
			End If

			If AccRow.Ident Then
				DD_PartnerCode.IsRequired = True
				DD_PartnerCode.IsReadOnly = False
			Else
				DD_PartnerCode.IsRequired = False
				DD_PartnerCode.IsReadOnly = True
				DD_PartnerCode.Code = ""
			End If
		End If
		Call DD_PartnerCode.DoValidate()
	End Sub
    ''' <summary>
    ''' Builds a new Partner from this employee and opens it modally at this window's position. On
    ''' confirmation, the new partner's code and caption are returned to the drop-down. e.Handled is
    ''' set whether or not the dialog was confirmed, and any exception goes to
    ''' Settings.ErrorHandler.
    ''' </summary>
    Private Sub DD_PartnerCode_ClickAddDropDown(sender As Object, e As DropDownControlAddEventArgs) Handles DD_PartnerCode.ClickAddDropDown
        Try
            Dim win_PartnerDocumentWindow As PartnerDocumentWindow = New PartnerDocumentWindow
            Dim Doc_Partner As Partner = New Partner(Main.BOS)
            With Doc_Partner
                .Caption = TE_FullName.Text
                .FullCaption = TE_FullName.Text
                .PartCode = BE_TabCode.Text
                .TaxCode = BE_TaxCode.Text
                .Address = TE_City1.Text
                ' Joins city and trimmed street with ", " only when both are non-blank. For
                ' example, "X" and "Y 5" give "X, Y 5", while an empty city gives "Y 5".
                .Address += If(String.IsNullOrWhiteSpace(.Address), "", If(String.IsNullOrWhiteSpace(TE_Street1.Text), "", ", ")) + TE_Street1.Text.Trim

                ' When stay equals registration, the business address reuses the registration
                ' address. Otherwise it is built the same way from the second city and street.
                If CE_RegSameStay.IsChecked Then
                    .BusinessAddress = .Address
                Else
                    .BusinessAddress = TE_City2.Text
                    .BusinessAddress += If(String.IsNullOrWhiteSpace(.BusinessAddress), "", If(String.IsNullOrWhiteSpace(TE_Street2.Text), "", ", ")) + TE_Street2.Text.Trim
                End If
                .Phone = TE_Phone.Text
                .Phone += If(String.IsNullOrWhiteSpace(.Phone), "", If(String.IsNullOrWhiteSpace(TE_MobilePhone.Text), "", ", ")) + TE_MobilePhone.Text.Trim
                .Passport = TE_PassportNumber.Text
                ' The passport text joins number, issue date (FormatDDMMYY) and issuer with ", ",
                ' skipping the separator wherever the text so far or the next part is blank.
                If DC_GiveDate.EditValue IsNot Nothing Then
                    .Passport += If(String.IsNullOrWhiteSpace(.Passport), "", ", ") + DC_GiveDate.EditValue.FormatDDMMYY
                End If
                .Passport += If(String.IsNullOrWhiteSpace(.Passport), "", If(String.IsNullOrWhiteSpace(TE_GivenBy.Text), "", ", ")) + TE_GivenBy.Text.Trim
                .Email = TE_Email.Text
                ' A non-blank deposit account becomes the partner's default settlement account. It
                ' is captioned with the bank name looked up from the account number when one is
                ' found.
                If Not String.IsNullOrWhiteSpace(TE_DepositAcc.Text) Then
                    Dim PartBankAcc As Partner.PartnerSettlementAccount = New Partner.PartnerSettlementAccount
                    PartBankAcc.SettlAccount = TE_DepositAcc.Text
                    PartBankAcc.IsDefault = True

                    Dim BankTitle As String = Main.BOS.CS.GetBankCaptionBySettlementAccount(PartBankAcc.SettlAccount)
                    If Not String.IsNullOrWhiteSpace(BankTitle) Then PartBankAcc.Caption = BankTitle

                    .SettlementAccounts.Add(PartBankAcc)
                End If
            End With
            win_PartnerDocumentWindow.Doc = Doc_Partner

            win_PartnerDocumentWindow.Owner = Owner
            win_PartnerDocumentWindow.Top = Top
            win_PartnerDocumentWindow.Left = Left

            If win_PartnerDocumentWindow.ShowDialog Then
                e.Value = win_PartnerDocumentWindow.Doc.PartCode
                e.Comment = win_PartnerDocumentWindow.Doc.Caption
            End If
            e.Handled = True
            win_PartnerDocumentWindow = Nothing
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Runs only for a valid, non-blank number. The eWayBills client looks up the name, and any
    ''' error is reported while leaving Name empty. A non-blank result replaces the full name and is
    ''' revalidated, which also re-splits the name parts.
    ''' </summary>
    Private Sub BE_TaxCode_MagicClick() Handles BE_TaxCode.MagicClick
		If BE_TaxCode.DoValidate AndAlso Not String.IsNullOrWhiteSpace(BE_TaxCode.Text) Then
			Dim Name As String = ""
			Try
				Dim provider As New RSIdentityProvider(Me)
                    Using serviceClient As New eWayBillsClient(eWayBillsClientBufferSize.Small, New RSIdentityCallback(AddressOf provider.GetRSIdentity))
                        Name = serviceClient.GetNameFromTIN(BE_TaxCode.Text)
                    End Using
			Catch ex As Exception
				Settings.ErrorHandler(ex)
			End Try

			If Not String.IsNullOrWhiteSpace(Name) Then
				TE_FullName.EditValue = Name
                TE_FullName.DoValidate()
            End If
		End If
	End Sub
	''' <summary>
	''' A non-blank code that resolves to a fee/hold copies its caption into the row and clears
	''' IsDefault; blank or unresolved codes change nothing.
	''' </summary>
	Private Sub FeesHoldsTableView_CellValueChanging(sender As Object, e As CellValueChangedEventArgs) Handles FeesHoldsTableView.CellValueChanging
		Dim EmplFH As Employee.EmplFeeHold = FeesHoldsGrid.Grid.GetRow(e.RowHandle)

		If EmplFH IsNot Nothing Then
			If e.Column Is FeeHoldCodeColumn Then
				If e.Value Is Nothing OrElse String.IsNullOrWhiteSpace(e.Value.ToString) Then
				Else
					Dim FH As WFeesHoldsRow = Main.BOS.CS.GetFeeHoldProperties(e.Value.ToString)
					If Not String.IsNullOrWhiteSpace(FH.Code) Then
						EmplFH.Caption = FH.Caption
                        EmplFH.IsDefault = False
                        FeesHoldsGrid.Grid.RefreshData()
                    End If
                End If
            Else
                ' Keeps at most one default row. Ticking IsDefault on one row clears it on all
                ' others, comparing row handles mapped from list indexes. For example, with three
                ' rows, ticking index 1 clears indexes 0 and 2.
                If e.Column Is FeeHoldIsDefaultColumn Then
                    If e.Value Then
                        For i As Integer = 0 To FeesHolds.Count - 1
                            Dim RHL As Integer = FeesHoldsGrid.Grid.GetRowHandleByListIndex(i)
                            If Not RHL = e.RowHandle Then
                                FeesHolds(i).IsDefault = False
                                FeesHoldsGrid.Grid.RefreshRow(RHL)
                            End If
                        Next
                    End If
                End If
            End If

		End If
	End Sub
    ''' <summary>
    ''' A valid hire date is required before any row can be added; otherwise focus moves to it and
    ''' ASException is thrown. The new row is tied to Doc. It is dated with the hire date in HR mode
    ''' and with 1 January 2001 otherwise, and its index is reported back through e.rowNumber.
    ''' </summary>
    Private Sub FeesHoldsGrid_AddingRow(sender As Object, e As DocumentGridAddingRowEventArgs) Handles FeesHoldsGrid.AddingRow
		If Not DC_DateOn.DoValidate Then
			SetFocus(DC_DateOn, True)
			Throw New ASException(String.Format(Core.Resources.FieldIsEmpty, BusinessObjects.Resources.Resources.EmplDateOn))
		End If
		FeesHolds.Add(New Employee.EmplFeeHold(Me.Doc))
		If UseHRSystem Then
			FeesHolds(FeesHolds.Count - 1).OrderDate = DC_DateOn.EditValue.Value
		Else
			FeesHolds(FeesHolds.Count - 1).OrderDate = New Date(2001, 1, 1)
		End If

		e.rowNumber = FeesHolds.Count - 1
	End Sub

	''' <summary>
	''' Only for the code column of an existing row that already has a value. A modal browser over
	''' the same fee/hold list opens at the event's position, located on the current code. A
	''' confirmed choice becomes the new value, and its caption is copied in with IsDefault cleared,
	''' as in CellValueChanging.
	''' </summary>
	Private Sub FeesHoldsGrid_ClickDropDown(sender As Object, e As DocumentGridClickDropDownEventArgs) Handles FeesHoldsGrid.ClickDropDown
		Dim EmplFH As Employee.EmplFeeHold = FeesHoldsGrid.Grid.GetRow(e.rowHandle)

		If EmplFH IsNot Nothing AndAlso e.column Is FeeHoldCodeColumn AndAlso e.value IsNot Nothing Then
			Dim FHDV As IDataView = New WFeesHoldsDataView("3", False)
			Dim FHGR As New ModalBrowser(FHDV, False)
			FHGR.LookUpValue = e.value
			FHGR.Owner = e.Owner
			FHGR.Left = e.Left
			FHGR.Top = e.Top
			If FHGR.Show Then
				e.newValue = FHDV.ValueMember(FHGR.SelectedRowIndex)
				Dim FH As WFeesHoldsRow = Main.BOS.CS.GetFeeHoldProperties(e.newValue.ToString)
				If Not String.IsNullOrWhiteSpace(FH.Code) Then
					EmplFH.Caption = FH.Caption
					EmplFH.IsDefault = False
					FeesHoldsGrid.Grid.RefreshData()
				End If
			End If
		End If
    End Sub
    ''' <summary>
    ''' Appends a new row and copies the source row into it with Clone. IsDefault is then cleared so
    ''' a copy never takes over the default flag, and the new index is reported through
    ''' e.newRowNumber.
    ''' </summary>
    Private Sub FeesHoldsGrid_DublicatingRow(sender As Object, e As DocumentGridDublicatingRowEventArgs) Handles FeesHoldsGrid.DublicatingRow
		Dim EmplFH As Employee.EmplFeeHold = FeesHoldsGrid.Grid.GetRow(e.rowHandle)

		If EmplFH IsNot Nothing Then
			FeesHolds.Add(New Employee.EmplFeeHold(Me.Doc))
			Dim EFH As Employee.EmplFeeHold = FeesHolds(FeesHolds.Count - 1)
			EmplFH.Clone(EFH)
			EFH.IsDefault = False
			e.newRowNumber = FeesHolds.Count - 1
		End If
	End Sub

    ''' <summary>
    ''' Choosing a position sets its start date to the hire date, or to the current date when there
    ''' is no hire date. Clearing the position clears its start date.
    ''' </summary>
    Private Sub DD_Position_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_Position.EditValueChanged
        If Not String.IsNullOrWhiteSpace(DD_Position.Code) Then
            If DC_DateOn.EditValue IsNot Nothing Then
                DC_DatePositionStart.EditValue = DC_DateOn.EditValue
            Else
                DC_DatePositionStart.EditValue = Settings.HostingEnvironment.CurrentDate
            End If
        Else
            DC_DatePositionStart.EditValue = Nothing
        End If
    End Sub
End Class
End Namespace
