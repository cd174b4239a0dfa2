' Builds a material turnover report grid for a date period, either over the current data or, when
' given a list of databases, across those databases. The constructor picks the data provider,
' registers named parameters and a fixed set of columns, and the typed properties read and write
' those same parameter entries. The nested dialog fills the parameters from its controls.
' ApplyParametersToDataProvider copies them onto the provider, and BeforeLoadData uses them to
' decide column visibility, subtotal grouping and default sort. A context function opens a
' T-account report for the focused or selected rows.
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core
Imports QuataVik.Core.Directories
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports DevExpress.Xpf.Editors

Namespace Reports
  ''' <summary>
  ''' Parameter names registered in the constructor are string keys shared by the typed properties,
  ''' the dialog's ApplyParams and the provider copy, so renaming one means renaming it in each of
  ''' those places.
  ''' </summary>
  Public Class MTTurnOversDataView
    Inherits DataView(Of MTTurnOversDataProvider.DataRow, BusinessObjectsServer)

    ''' <summary>
    ''' Holds every column the user may pick from: the view's own columns, plus the material
    ''' attribute columns from the cache in single-database mode. It is filled once at the end of
    ''' the constructor and returned unchanged by PotentiallyColumns.
    ''' </summary>
    Private mPotentiallyColumns As List(Of DataViewColumn)

    ''' <summary>
    ''' Set once in the constructor and never changed afterwards. It steers the provider choice, the
    ''' DatabaseName column, Name, HelpID, the parameter copy, the context functions and the dialog
    ''' layout.
    ''' </summary>
    Private _isFromDatabasesDataView As Boolean

    ''' <summary>
    ''' Passing Nothing (the default) gives the single-database report. Passing any list, even an
    ''' empty one, switches to the by-databases provider and mode, because only the Nothing check is
    ''' made.
    ''' </summary>
    Public Sub New(Optional listOfDatabases As List(Of DatabasesRow) = Nothing)
      _isFromDatabasesDataView = listOfDatabases IsNot Nothing
      If _isFromDatabasesDataView Then
        ' The database list is handed to the provider here; the view keeps no reference to it.
        DataProvider = New MTTurnOversByDatabasesDataProvider(BOS, listOfDatabases)
      Else
        DataProvider = New MTTurnOversDataProvider(BOS)
      End If

      ' Period bounds default to the hosting environment's current period and share the dd/MM/yy
      ' display format; the dialog checks them against each other on validation.
      AddParameter("DateBegin", Core.Resources.DatePeriodBegin, Settings.HostingEnvironment.DateBegin, "dd/MM/yy")
      AddParameter("DateEnd", Core.Resources.DatePeriodEnd, Settings.HostingEnvironment.DateEnd, "dd/MM/yy")
      ' Storage, group, material and account filters all start empty.
      AddParameter("Storage", Core.Resources.Storage, "")
      AddParameter("MaterialGroup", Core.Resources.Group, "")

      AddParameter("MaterialCode", BusinessObjects.Resources.Resources.MaterialValue, "")
      AddParameter("AccountCode", Core.Resources.Account, "")

      ' Boolean switches. BeforeLoadData reads them to choose which column families are visible,
      ' and the dialog ties ShowSaleSum to ShowByOperations.
      AddParameter("ShowByDifferentParties", Core.Resources.ByDiffParties, False)
      AddParameter("ShowByOperations", BusinessObjects.Resources.Resources.OperationDetail, False)
      AddParameter("ShowSaleSum", BusinessObjects.Resources.Resources.SaleSum, False)
      AddParameter("ShowVATSumma", BusinessObjects.Resources.Resources.ShowVATSumma, False)
      AddParameter("SubTotalType", Core.Resources.ShowSubTotals, False)

      ' Caption options start at "1", which BeforeLoadData maps to separate code and name columns;
      ' "2" and "3" select the other layouts there.
      AddParameter("MTCodeCaptionOption", BusinessObjects.Resources.Resources.ShowMTCodeCaption, "1")
      AddParameter("MTGroupCodeCaptionOption", BusinessObjects.Resources.Resources.ShowMTGroupCodeCaption, "1")
      AddParameter("StorageCodeCaptionOption", BusinessObjects.Resources.Resources.ShowStorageCodeCaption, "1")

      With Me.Columns


        ' Caption suffixes appended to each per-operation label. For example, the income quantity
        ' caption is the income label followed by the QTYIn text, and its VAT column adds the
        ' SummaVAT text in parentheses after the sum suffix.
        Dim strQRY As String = BusinessObjects.Resources.Resources.QTYIn
        Dim strSUM As String = BusinessObjects.Resources.Resources.SUMMAIn
        Dim strOutQRY As String = BusinessObjects.Resources.Resources.QTYOut
        Dim strOutSUM As String = Core.Resources.SUMMAOut
        ' The leading space and parentheses are part of the suffix, so the VAT text is set off
        ' from the sum caption it follows.
        Dim strVAT1 As String = " (" & Core.Resources.SummaVAT & ")"

        ' Sum and quantity columns get separate formats; quantities use the two-argument overload,
        ' and sum columns without an explicit Format keep the column default.
        Dim sumFormat = DecimalExtension.GetCurrencyFormat
        Dim qtyFormat = DecimalExtension.GetCurrencyFormat(14, 4)

        ' Added before every other column, and only in by-databases mode.
        If _isFromDatabasesDataView Then
          .Add("DatabaseName", Core.Resources.Database).isSystem = True
        End If
        ' MTCode, Caption and the combined MTCodeCaption all exist side by side. BeforeLoadData
        ' shows either the first two or the combined one, depending on MTCodeCaptionOption.
        .Add("MTCode", Core.Resources.Code).isSystem = True
        .Add("Caption", Core.Resources.Name).isSystem = True
        .Add("MTCodeCaption", String.Format("{0} - {1}", Core.Resources.Code, Core.Resources.Name)).isSystem = True
        ' The unit column is placed in the material value group rather than marked isSystem.
        .Add("UnitBrief", BusinessObjects.Resources.Resources.QntUnit).Group = BusinessObjects.Resources.Resources.MaterialValue
        ' Storage, StorageAndCaption and StorageCaption coexist for the same reason;
        ' StorageCodeCaptionOption decides which ones are visible.
        .Add("Storage", Core.Resources.Storage).isSystem = True
        .Add("StorageAndCaption", Core.Resources.Storage).isSystem = True
        .Add("StorageCaption", Core.Resources.Name).isSystem = True
        ' Cost has the sum format but no footer sum, and BeforeLoadData shows it only when the
        ' report is split by parties.
        .Add("Cost", BusinessObjects.Resources.Resources.MatRepCurrentCost).Format = sumFormat
        ' Start remainders carry footer totals. The quantity uses the quantity format, and the VAT
        ' variant is shown only with ShowVATSumma.
        With .Add("StartRemQuantity", BusinessObjects.Resources.Resources.MatRepStartQty)
          .FooterSum = True
          .Format = qtyFormat
        End With
        .Add("StartRemSum", BusinessObjects.Resources.Resources.MatRepStartSum).FooterSum = True
        With .Add("StartRemSumVAT", BusinessObjects.Resources.Resources.MatRepStartVATSum)
          .FooterSum = True
          .isSystem = True
        End With
        ' Per-operation debit columns come as a quantity, sum and VAT sum for each operation type,
        ' all footer-summed. BeforeLoadData shows them only with ShowByOperations, and the VAT
        ' ones only when ShowVATSumma is also set.
        With .Add("IncomeDbQuantity", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTIncome & strQRY)
          .FooterSum = True
          .Format = qtyFormat
          .isSystem = True
        End With
        With .Add("IncomeDbSum", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTIncome & strSUM)
          .FooterSum = True
          .isSystem = True
        End With
        With .Add("IncomeDbSumVAT", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTIncome & strSUM & strVAT1)
          .FooterSum = True
          .isSystem = True
        End With
        With .Add("ReturnFromCustDbQuantity", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTReturnFromCust & strQRY)
          .FooterSum = True
          .Format = qtyFormat
          .isSystem = True
        End With
        With .Add("ReturnFromCustDbSum", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTReturnFromCust & strSUM)
          .FooterSum = True
          .isSystem = True
        End With
        With .Add("ReturnFromCustDbSumVAT", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTReturnFromCust & strSUM & strVAT1)
          .FooterSum = True
          .isSystem = True
        End With
        With .Add("MoveDbQuantity", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTMove & strQRY)
          .FooterSum = True
          .Format = qtyFormat
          .isSystem = True
        End With
        With .Add("MoveDbSum", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTMove & strSUM)
          .FooterSum = True
          .isSystem = True
        End With
        With .Add("MoveDbSumVAT", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTMove & strSUM & strVAT1)
          .FooterSum = True
          .isSystem = True
        End With
        With .Add("ComplectDbQuantity", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTComplection & strQRY)
          .FooterSum = True
          .Format = qtyFormat
          .isSystem = True
        End With
        With .Add("ComplectDbSum", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTComplection & strSUM)
          .FooterSum = True
          .isSystem = True
        End With
        With .Add("ComplectDbSumVAT", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTComplection & strSUM & strVAT1)
          .FooterSum = True
          .isSystem = True
        End With
        With .Add("DeComplectDbQuantity", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTDeComplection & strQRY)
          .FooterSum = True
          .Format = qtyFormat
          .isSystem = True
        End With
        With .Add("DeComplectDbSum", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTDeComplection & strSUM)
          .FooterSum = True
          .isSystem = True
        End With
        With .Add("DeComplectDbSumVAT", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTDeComplection & strSUM & strVAT1)
          .FooterSum = True
          .isSystem = True
        End With
        With .Add("RevalDbQuantity", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTReval & strQRY)
          .FooterSum = True
          .Format = qtyFormat
          .isSystem = True
        End With
        With .Add("RevalDbSum", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTReval & strSUM)
          .FooterSum = True
          .isSystem = True
        End With
        With .Add("RevalDbSumVAT", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTReval & strSUM & strVAT1)
          .FooterSum = True
          .isSystem = True
        End With
        With .Add("OverHeadDbQuantity", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTOverhead & strQRY)
          .FooterSum = True
          .Format = qtyFormat
          .isSystem = True
        End With
        With .Add("OverHeadDbSum", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTOverhead & strSUM)
          .FooterSum = True
          .isSystem = True
        End With
        With .Add("OverHeadDbSumVAT", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTOverhead & strSUM & strVAT1)
          .FooterSum = True
          .isSystem = True
        End With
        ' Import declarations have only sum and VAT columns, and VAT correction has only a VAT
        ' column; none of them has a quantity.
        With .Add("ImportDeclarationDbSum", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTImpDecl & strSUM)
          .FooterSum = True
          .isSystem = True
        End With
        With .Add("ImportDeclarationDbSumVAT", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTImpDecl & strSUM & strVAT1)
          .FooterSum = True
          .isSystem = True
        End With
        With .Add("VATCorrectionDbSumVAT", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblVARCorr & strSUM & strVAT1)
          .FooterSum = True
          .isSystem = True
        End With
        ' Credit (outgoing) per-operation columns use the Out captions and follow the same
        ' quantity, sum and VAT pattern and visibility rules as the debit ones.
        With .Add("InvoiceCrQuantity", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTInvRetail & strOutQRY)
          .FooterSum = True
          .Format = qtyFormat
          .isSystem = True
        End With
        With .Add("InvoiceCrSum", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTInvRetail & strOutSUM)
          .FooterSum = True
          .isSystem = True
        End With
        With .Add("InvoiceCrSumVAT", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTInvRetail & strOutSUM & strVAT1)
          .FooterSum = True
          .isSystem = True
        End With
        ' Sale sums depend on ShowSaleSum rather than ShowByOperations. The dialog, however, only
        ' lets ShowSaleSum be checked while operation detail is checked.
        With .Add("SaleSum", BusinessObjects.Resources.Resources.MatRepSaleTotalSum)
          .FooterSum = True
          .isSystem = True
        End With
        With .Add("SaleSumVAT", BusinessObjects.Resources.Resources.SaleVATSumm)
          .FooterSum = True
          .isSystem = True
        End With
        With .Add("ExpenseCrQuantity", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTExpense & strOutQRY)
          .FooterSum = True
          .Format = qtyFormat
          .isSystem = True
        End With
        With .Add("ExpenseCrSum", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTExpense & strOutSUM)
          .FooterSum = True
          .isSystem = True
        End With
        With .Add("ExpenseCrSumVAT", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTExpense & strOutSUM & strVAT1)
          .FooterSum = True
          .isSystem = True
        End With
        With .Add("MoveCrQuantity", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTMove & strOutQRY)
          .FooterSum = True
          .Format = qtyFormat
          .isSystem = True
        End With
        With .Add("MoveCrSum", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTMove & strOutSUM)
          .FooterSum = True
          .isSystem = True
        End With
        With .Add("MoveCrSumVAT", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTMove & strOutSUM & strVAT1)
          .FooterSum = True
          .isSystem = True
        End With
        With .Add("ComplectCrQuantity", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTComplection & strOutQRY)
          .FooterSum = True
          .Format = qtyFormat
          .isSystem = True
        End With
        With .Add("ComplectCrSum", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTComplection & strOutSUM)
          .FooterSum = True
          .isSystem = True
        End With
        With .Add("ComplectCrSumVAT", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTComplection & strOutSUM & strVAT1)
          .FooterSum = True
          .isSystem = True
        End With
        With .Add("DeComplectCrQuantity", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTDeComplection & strOutQRY)
          .FooterSum = True
          .Format = qtyFormat
          .isSystem = True
        End With
        With .Add("DeComplectCrSum", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTDeComplection & strOutSUM)
          .FooterSum = True
          .isSystem = True
        End With
        With .Add("DeComplectCrSumVAT", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTDeComplection & strOutSUM & strVAT1)
          .FooterSum = True
          .isSystem = True
        End With
        With .Add("ReturnToSupCrQuantity", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTReturnToSup & strOutQRY)
          .FooterSum = True
          .Format = qtyFormat
          .isSystem = True
        End With
        With .Add("ReturnToSupCrSum", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTReturnToSup & strOutSUM)
          .FooterSum = True
          .isSystem = True
        End With
        With .Add("ReturnToSupCrSumVAT", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTReturnToSup & strOutSUM & strVAT1)
          .FooterSum = True
          .isSystem = True
        End With
        With .Add("RevalCrQuantity", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTReval & strOutQRY)
          .FooterSum = True
          .Format = qtyFormat
          .isSystem = True
        End With
        With .Add("RevalCrSum", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTReval & strOutSUM)
          .FooterSum = True
          .isSystem = True
        End With
        With .Add("RevalCrSumVAT", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTReval & strOutSUM & strVAT1)
          .FooterSum = True
          .isSystem = True
        End With
        With .Add("OverHeadCrQuantity", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTOverhead & strOutQRY)
          .FooterSum = True
          .Format = qtyFormat
          .isSystem = True
        End With
        With .Add("OverHeadCrSum", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTOverhead & strOutSUM)
          .FooterSum = True
          .isSystem = True
        End With
        With .Add("OverHeadCrSumVAT", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTOverhead & strOutSUM & strVAT1)
          .FooterSum = True
          .isSystem = True
        End With
        With .Add("QWExploitCrQuantity", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTQWExploit & strOutQRY)
          .FooterSum = True
          .Format = qtyFormat
          .isSystem = True
        End With
        With .Add("QWExploitCrSum", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTQWExploit & strOutSUM)
          .FooterSum = True
          .isSystem = True
        End With
        With .Add("QWExploitCrSumVAT", BusinessObjects.Resources.Resources.MTTrnOvrRep_ShrtLblMTQWExploit & strOutSUM & strVAT1)
          .FooterSum = True
          .isSystem = True
        End With
        ' Aggregate debit and credit turnover columns are the alternative to the per-operation
        ' ones: BeforeLoadData shows them only when ShowByOperations is off.
        With .Add("TurnOverDbQuantity", BusinessObjects.Resources.Resources.MatOperInput)
          .FooterSum = True
          .Format = qtyFormat
          .isSystem = True
        End With
        With .Add("TurnOverDbSum", BusinessObjects.Resources.Resources.MatRepDebitSum)
          .FooterSum = True
          .isSystem = True
        End With
        With .Add("TurnOverDbSumVAT", BusinessObjects.Resources.Resources.MatRepDebitVATSum)
          .FooterSum = True
          .isSystem = True
        End With
        With .Add("TurnOverCrQuantity", BusinessObjects.Resources.Resources.MatOperExpense)
          .FooterSum = True
          .Format = qtyFormat
          .isSystem = True
        End With
        With .Add("TurnOverCrSum", BusinessObjects.Resources.Resources.MatRepCreditSum)
          .FooterSum = True
          .isSystem = True
        End With
        With .Add("TurnOverCrSumVAT", BusinessObjects.Resources.Resources.MatRepCreditVATSum)
          .FooterSum = True
          .isSystem = True
        End With
        ' Internal debit and credit columns are shown together with the aggregate turnover
        ' columns, under the same Not ShowByOperations rule.
        With .Add("RevalOverheadDbQuantity", BusinessObjects.Resources.Resources.MatRepDbQtyInternal)
          .FooterSum = True
          .Format = qtyFormat
          .isSystem = True
        End With
        With .Add("RevalOverheadDbSum", BusinessObjects.Resources.Resources.MatRepDbSumInternal)
          .FooterSum = True
          .isSystem = True
        End With
        With .Add("RevalOverheadDbSumVAT", BusinessObjects.Resources.Resources.MatRepDbSumInternal)
          .FooterSum = True
          .isSystem = True
        End With
        With .Add("RevalOverheadCrQuantity", BusinessObjects.Resources.Resources.MatRepCrQtyInternal)
          .FooterSum = True
          .Format = qtyFormat
          .isSystem = True
        End With
        With .Add("RevalOverheadCrSum", BusinessObjects.Resources.Resources.MatRepCrSumInternal)
          .FooterSum = True
          .isSystem = True
        End With
        With .Add("RevalOverheadCrSumVAT", BusinessObjects.Resources.Resources.MatRepDbSumVATInternal)
          .FooterSum = True
          .isSystem = True
        End With
        ' End remainders mirror the start remainders: footer totals, the quantity format on the
        ' quantity, and VAT only with ShowVATSumma.
        With .Add("EndRemQuantity", BusinessObjects.Resources.Resources.MatRepEndQty)
          .FooterSum = True
          .Format = qtyFormat
        End With
        .Add("EndRemSum", BusinessObjects.Resources.Resources.MatRepEndSum).FooterSum = True
        With .Add("EndRemSumVAT", BusinessObjects.Resources.Resources.MatRepEndVATSum)
          .FooterSum = True
          .isSystem = True
        End With
        ' MTAccCode and Group double as grouping keys for subtotal types "4" and "2"; Storage and
        ' MTCode serve types "1" and "3".
        .Add("MTAccCode", Core.Resources.Account)
        .Add("Group", Core.Resources.Group).isSystem = True
        .Add("GroupCaption", Core.Resources.Name).isSystem = True

        ' Party detail columns are shown only when ShowByDifferentParties is set.
        .Add("IncomeDate", Core.Resources.IncomeDateShort).isSystem = True
        .Add("PartyPartCode", Core.Resources.Supplier).isSystem = True
        .Add("PartyPartCaption", Core.Resources.Name).isSystem = True

        ' The tax code column is created only when the ShowPartnerTaxCode system parameter is on;
        ' BeforeLoadData still sets its visibility by name either way.
        If BOS.Params.ShowPartnerTaxCode Then
          .Add("PartyPartTaxCode", Core.Resources.SupplierTaxCode).isSystem = True
        End If

        ' Party costs use the sum format but have no footer total.
        With .Add("PartyCost", BusinessObjects.Resources.Resources.MTIncomeCost)
          .Format = sumFormat
          .isSystem = True
        End With
        With .Add("PartyCostVAT", BusinessObjects.Resources.Resources.MTIncomeCost & " " & Core.Resources.WithoutVAT)
          .Format = sumFormat
          .isSystem = True
        End With
        .Add("DocType", Core.Resources.DocumentType).isSystem = True
        .Add("DocNum", Core.Resources.DocNumber).isSystem = True

        ' The snapshot is taken after every Add above, so a column added below this point would
        ' not appear in PotentiallyColumns.
        mPotentiallyColumns = New List(Of DataViewColumn)
        mPotentiallyColumns.AddRange(Me.Columns.ViewList)
        ' Material attribute columns from the cache are offered only in single-database mode. Each
        ' is wrapped in a new DataViewColumn with the True flag.
        If Not _isFromDatabasesDataView Then
          For Each col In
            BOS.Cache.Materials.GetDataViewColumns(BusinessObjects.Resources.Resources.MaterialValue, "", "")
            mPotentiallyColumns.Add(New DataViewColumn(col, True))
          Next
        End If
      End With

    End Sub
    ''' <summary>
    ''' Each typed property reads or writes the parameter entry of the same name registered in the
    ''' constructor. The stored value is converted to the property type on read.
    ''' </summary>
    Public Property DateBegin() As Date
      Get
        Return Parameters("DateBegin").Value
      End Get
      Set(Value As Date)
        Parameters("DateBegin").Value = Value
      End Set
    End Property

    Public Property DateEnd() As Date
      Get
        Return Parameters("DateEnd").Value
      End Get
      Set(Value As Date)
        Parameters("DateEnd").Value = Value
      End Set
    End Property

    Public Property Storage() As String
      Get
        Return Parameters("Storage").Value
      End Get
      Set(Value As String)
        Parameters("Storage").Value = Value
      End Set
    End Property

    Public Property MaterialGroup() As String
      Get
        Return Parameters("MaterialGroup").Value
      End Get
      Set(Value As String)
        Parameters("MaterialGroup").Value = Value
      End Set
    End Property

    Public Property MaterialCode() As String
      Get
        Return Parameters("MaterialCode").Value
      End Get
      Set(Value As String)
        Parameters("MaterialCode").Value = Value
      End Set
    End Property

    Public Property AccountCode() As String
      Get
        Return Parameters("AccountCode").Value
      End Get
      Set(Value As String)
        Parameters("AccountCode").Value = Value
      End Set
    End Property

    Public Property ShowByDifferentParties() As Boolean
      Get
        Return Parameters("ShowByDifferentParties").Value
      End Get
      Set(Value As Boolean)
        Parameters("ShowByDifferentParties").Value = Value
      End Set
    End Property

    Public Property ShowByOperations() As Boolean
      Get
        Return Parameters("ShowByOperations").Value
      End Get
      Set(Value As Boolean)
        Parameters("ShowByOperations").Value = Value
      End Set
    End Property

    Public Property ShowSaleSum() As Boolean
      Get
        Return Parameters("ShowSaleSum").Value
      End Get
      Set(Value As Boolean)
        Parameters("ShowSaleSum").Value = Value
      End Set
    End Property

    Public Property ShowVATSumma() As Boolean
      Get
        Return Parameters("ShowVATSumma").Value
      End Get
      Set(Value As Boolean)
        Parameters("ShowVATSumma").Value = Value
      End Set
    End Property
    ''' <summary>
    ''' Holds the code chosen in the dialog's subtotal list. BeforeLoadData groups by Storage,
    ''' Group, MTCode or MTAccCode for "1" to "4", and skips grouping when the value is empty.
    ''' </summary>
    Public Property SubTotalType() As String
      Get
        Return Parameters("SubTotalType").Value
      End Get
      Set(Value As String)
        Parameters("SubTotalType").Value = Value
      End Set
    End Property
    ''' <summary>
    ''' The three caption options hold codes from the dialog's option lists, which BeforeLoadData
    ''' compares against "1", "2" and "3".
    ''' </summary>
    Public Property MTCodeCaptionOption() As String
      Get
        Return Parameters("MTCodeCaptionOption").Value
      End Get
      Set(Value As String)
        Parameters("MTCodeCaptionOption").Value = Value
      End Set
    End Property
    Public Property MTGroupCodeCaptionOption() As String
      Get
        Return Parameters("MTGroupCodeCaptionOption").Value
      End Get
      Set(Value As String)
        Parameters("MTGroupCodeCaptionOption").Value = Value
      End Set
    End Property
    Public Property StorageCodeCaptionOption() As String
      Get
        Return Parameters("StorageCodeCaptionOption").Value
      End Get
      Set(Value As String)
        Parameters("StorageCodeCaptionOption").Value = Value
      End Set
    End Property
    ''' <summary>
    ''' Grouping and sorting changes are reported as not allowed; BeforeLoadData sets both itself on
    ''' each load.
    ''' </summary>
    Public Overrides ReadOnly Property AllowChangeGrouping As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overrides ReadOnly Property AllowChangeSorting As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overrides ReadOnly Property PotentiallyColumns As List(Of DataViewColumn)
      Get
        Return mPotentiallyColumns
      End Get
    End Property

    ''' <summary>
    ''' The two modes report different names. The dialog also takes this value as its own Name.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
      Get
        If _isFromDatabasesDataView Then
          Return "MTTurnOversByDatabases"
        Else
          Return "MTTurnOvers"
        End If

      End Get
    End Property
    Public Overrides ReadOnly Property DataViewGroup As String
      Get
        Return "ProductsTurnOvers"
      End Get
    End Property

    ''' <summary>
    ''' Without a schema extension, the title is the turnover label (the by-parties variant when
    ''' ShowByDifferentParties is set), a space, the begin date, " - " and the end date, each date
    ''' formatted by FormatDDMMYY. With an extension, the schema's caption replaces the label but
    ''' the period is appended the same way.
    ''' </summary>
    Public Overrides Function Caption() As String
      If String.IsNullOrWhiteSpace(DataProvider.Schema.DataViewExtensionName) Then
        Return If(ShowByDifferentParties, BusinessObjects.Resources.Resources.MatRepTurnOverByParties, BusinessObjects.Resources.Resources.MatRepTurnOver) & " " &
      DateExtension.FormatDDMMYY(DateBegin) & " - " & DateExtension.FormatDDMMYY(DateEnd)
      Else
        Return DataProvider.Schema.Caption & " " & DateExtension.FormatDDMMYY(DateBegin) & " - " & DateExtension.FormatDDMMYY(DateEnd)
      End If
    End Function

    ''' <summary>
    ''' Each mode points to its own help topic, and the dialog reuses it.
    ''' </summary>
    Public Overrides ReadOnly Property HelpID As String
      Get
        If _isFromDatabasesDataView Then
          Return "Warehouse_Reports_TurnOver_By_Databases"
        Else
          Return "Warehouse_Reports_TurnOver"
        End If

      End Get
    End Property

    ''' <summary>
    ''' The plain report (no schema extension) always shows load indication; with an extension, the
    ''' base class decides.
    ''' </summary>
    Public Overrides ReadOnly Property LoadingIndication As LoadIndication
      Get
        If String.IsNullOrWhiteSpace(DataProvider.Schema.DataViewExtensionName) Then
          Return LoadIndication.Allways
        End If
        Return MyBase.LoadingIndication
      End Get
    End Property

    Public Overrides ReadOnly Property DialogSupported As Boolean
      Get
        Return True
      End Get

    End Property

    ''' <summary>
    ''' A new dialog is built on each call, so Prepare recreates its controls every time.
    ''' </summary>
    Protected Overrides Function ShowDialog(ByVal UseParamValues As Boolean, ByVal IsRefreshMode As Boolean) As Boolean
      Return New MTTurnOverShowDialog(Me).ShowDialog(UseParamValues, IsRefreshMode)
    End Function


    ''' <summary>
    ''' Copies the view's parameter values onto the provider's own properties, which are separate
    ''' from the Parameters collection.
    ''' </summary>
    Protected Overrides Sub ApplyParametersToDataProvider()
      ' Both modes go through this cast, so the by-databases provider has to be assignable to
      ' MTTurnOversDataProvider, or DirectCast throws.
      With DirectCast(DataProvider, MTTurnOversDataProvider)
        .DateBegin = DateBegin
        .DateEnd = DateEnd
        .Storage = Storage
        .MaterialGroup = MaterialGroup
        ' In single-database mode, the material code is resolved to an ID through the materials
        ' cache. A blank code and a code with no cached material both give -1, so an unknown code
        ' is treated exactly like no code; a code found in the cache gives that material's MTID.
        If Not _isFromDatabasesDataView Then
          If String.IsNullOrWhiteSpace(MaterialCode) Then
            .MTID = -1
          Else
            Dim mt = BOS.Cache.Materials.GetMaterialByCode(Me.MaterialCode)
            If mt IsNot Nothing Then
              .MTID = mt.MTID
            Else
              .MTID = -1
            End If
          End If
        End If
        ' Account and the switches below are copied the same way in both modes.
        .AccountCode = AccountCode

        .ShowByDifferentParties = ShowByDifferentParties
        .ShowByOperations = ShowByOperations
        .ShowSaleSum = ShowSaleSum
        .ShowVATSumma = ShowVATSumma

        ' Caption options are passed on so the provider can fill the matching columns.
        .MTCodeCaptionOption = MTCodeCaptionOption
        .MTGroupCodeCaptionOption = MTGroupCodeCaptionOption
        .StorageCodeCaptionOption = StorageCodeCaptionOption
      End With
      ' In by-databases mode, the provider gets the raw material code instead of an ID, set after
      ' the shared block through a second cast.
      If _isFromDatabasesDataView Then
        DirectCast(DataProvider, MTTurnOversByDatabasesDataProvider).MaterialCode = MaterialCode
      End If

    End Sub

    ''' <summary>
    ''' Runs against the panel before data loads and reassigns each visibility from the current
    ''' parameters. Changing options between refreshes therefore both shows and hides columns.
    ''' </summary>
    Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
      MyBase.BeforeLoadData(dvp)
      With dvp
        ' Caption option "1" shows MTCode and Caption, and "2" shows only MTCodeCaption; any other
        ' value hides all three.
        .ColumnVisible("MTCodeCaption") = MTCodeCaptionOption = "2"
        .ColumnVisible("MTCode") = MTCodeCaptionOption = "1"
        .ColumnVisible("Caption") = MTCodeCaptionOption = "1"

        ' Cost is tied to the by-parties split, like the party columns further down.
        .ColumnVisible("Cost") = ShowByDifferentParties

        .ColumnVisible("StartRemSumVAT") = ShowVATSumma

        ' Per-operation columns need ShowByOperations, and their VAT variants also need
        ' ShowVATSumma. For example, ShowByOperations True with ShowVATSumma False shows
        ' IncomeDbQuantity and IncomeDbSum, and hides IncomeDbSumVAT and every TurnOver column.
        .ColumnVisible("IncomeDbQuantity") = ShowByOperations
        .ColumnVisible("IncomeDbSum") = ShowByOperations
        .ColumnVisible("IncomeDbSumVAT") = ShowByOperations AndAlso ShowVATSumma
        .ColumnVisible("ReturnFromCustDbQuantity") = ShowByOperations
        .ColumnVisible("ReturnFromCustDbSum") = ShowByOperations
        .ColumnVisible("ReturnFromCustDbSumVAT") = ShowByOperations AndAlso ShowVATSumma

        .ColumnVisible("MoveDbQuantity") = ShowByOperations
        .ColumnVisible("MoveDbSum") = ShowByOperations
        .ColumnVisible("MoveDbSumVAT") = ShowByOperations AndAlso ShowVATSumma
        .ColumnVisible("ComplectDbQuantity") = ShowByOperations
        .ColumnVisible("ComplectDbSum") = ShowByOperations
        .ColumnVisible("ComplectDbSumVAT") = ShowByOperations AndAlso ShowVATSumma
        .ColumnVisible("DeComplectDbQuantity") = ShowByOperations
        .ColumnVisible("DeComplectDbSum") = ShowByOperations
        .ColumnVisible("DeComplectDbSumVAT") = ShowByOperations AndAlso ShowVATSumma
        .ColumnVisible("RevalDbQuantity") = ShowByOperations
        .ColumnVisible("RevalDbSum") = ShowByOperations
        .ColumnVisible("RevalDbSumVAT") = ShowByOperations AndAlso ShowVATSumma
        .ColumnVisible("OverHeadDbQuantity") = ShowByOperations
        .ColumnVisible("OverHeadDbSum") = ShowByOperations
        .ColumnVisible("OverHeadDbSumVAT") = ShowByOperations AndAlso ShowVATSumma
        .ColumnVisible("ImportDeclarationDbSum") = ShowByOperations
        .ColumnVisible("ImportDeclarationDbSumVAT") = ShowByOperations AndAlso ShowVATSumma
        .ColumnVisible("VATCorrectionDbSumVAT") = ShowByOperations AndAlso ShowVATSumma

        .ColumnVisible("InvoiceCrQuantity") = ShowByOperations
        .ColumnVisible("InvoiceCrSum") = ShowByOperations
        .ColumnVisible("InvoiceCrSumVAT") = ShowByOperations AndAlso ShowVATSumma

        ' Sale columns follow ShowSaleSum alone, with VAT added only when ShowVATSumma is also
        ' set.
        .ColumnVisible("SaleSum") = ShowSaleSum
        .ColumnVisible("SaleSumVAT") = ShowSaleSum AndAlso ShowVATSumma

        .ColumnVisible("ExpenseCrQuantity") = ShowByOperations
        .ColumnVisible("ExpenseCrSum") = ShowByOperations
        .ColumnVisible("ExpenseCrSumVAT") = ShowByOperations AndAlso ShowVATSumma

        .ColumnVisible("MoveCrQuantity") = ShowByOperations
        .ColumnVisible("MoveCrSum") = ShowByOperations
        .ColumnVisible("MoveCrSumVAT") = ShowByOperations AndAlso ShowVATSumma
        .ColumnVisible("ComplectCrQuantity") = ShowByOperations
        .ColumnVisible("ComplectCrSum") = ShowByOperations
        .ColumnVisible("ComplectCrSumVAT") = ShowByOperations AndAlso ShowVATSumma
        .ColumnVisible("DeComplectCrQuantity") = ShowByOperations
        .ColumnVisible("DeComplectCrSum") = ShowByOperations
        .ColumnVisible("DeComplectCrSumVAT") = ShowByOperations AndAlso ShowVATSumma
        .ColumnVisible("RevalCrQuantity") = ShowByOperations
        .ColumnVisible("RevalCrSum") = ShowByOperations
        .ColumnVisible("RevalCrSumVAT") = ShowByOperations AndAlso ShowVATSumma
        .ColumnVisible("OverHeadCrQuantity") = ShowByOperations
        .ColumnVisible("OverHeadCrSum") = ShowByOperations
        .ColumnVisible("OverHeadCrSumVAT") = ShowByOperations AndAlso ShowVATSumma
        .ColumnVisible("QWExploitCrQuantity") = ShowByOperations
        .ColumnVisible("QWExploitCrSum") = ShowByOperations
        .ColumnVisible("QWExploitCrSumVAT") = ShowByOperations AndAlso ShowVATSumma
        .ColumnVisible("ReturnToSupCrQuantity") = ShowByOperations
        .ColumnVisible("ReturnToSupCrSum") = ShowByOperations
        .ColumnVisible("ReturnToSupCrSumVAT") = ShowByOperations AndAlso ShowVATSumma

        ' These are the exact complement of the per-operation set. With ShowByOperations False,
        ' TurnOverDbQuantity, TurnOverDbSum and the internal columns show, and their VAT variants
        ' appear only with ShowVATSumma.
        .ColumnVisible("TurnOverDbQuantity") = Not ShowByOperations
        .ColumnVisible("TurnOverDbSum") = Not ShowByOperations
        .ColumnVisible("TurnOverDbSumVAT") = Not ShowByOperations AndAlso ShowVATSumma
        .ColumnVisible("TurnOverCrQuantity") = Not ShowByOperations
        .ColumnVisible("TurnOverCrSum") = Not ShowByOperations
        .ColumnVisible("TurnOverCrSumVAT") = Not ShowByOperations AndAlso ShowVATSumma

        .ColumnVisible("RevalOverheadDbQuantity") = Not ShowByOperations
        .ColumnVisible("RevalOverheadDbSum") = Not ShowByOperations
        .ColumnVisible("RevalOverheadDbSumVAT") = Not ShowByOperations AndAlso ShowVATSumma
        .ColumnVisible("RevalOverheadCrQuantity") = Not ShowByOperations
        .ColumnVisible("RevalOverheadCrSum") = Not ShowByOperations
        .ColumnVisible("RevalOverheadCrSumVAT") = Not ShowByOperations AndAlso ShowVATSumma

        ' Start and end remainder VAT columns depend on ShowVATSumma alone.
        .ColumnVisible("EndRemSumVAT") = ShowVATSumma

        ' Party detail, document and party cost columns all follow ShowByDifferentParties.
        .ColumnVisible("IncomeDate") = ShowByDifferentParties
        .ColumnVisible("PartyPartCode") = ShowByDifferentParties
        .ColumnVisible("PartyPartCaption") = ShowByDifferentParties
        .ColumnVisible("PartyPartTaxCode") = ShowByDifferentParties
        .ColumnVisible("DocNum") = ShowByDifferentParties
        .ColumnVisible("DocType") = ShowByDifferentParties
        .ColumnVisible("PartyCost") = ShowByDifferentParties
        .ColumnVisible("PartyCostVAT") = ShowByDifferentParties
        ' Existing grouping is cleared on every load, so a previous subtotal choice does not
        ' persist when SubTotalType changes or becomes empty.
        .RemoveGrouping()
        ' For a non-empty subtotal type, group summaries are switched off on each column that is
        ' both visible and footer-summed, before grouping is applied.
        If Not String.IsNullOrWhiteSpace(SubTotalType) Then
          For Each col In Columns.ViewList
            If .ColumnFooterSum(col.Name) AndAlso .ColumnVisible(col.Name) Then
              .ColumnGroupSummary(col.Name) = DevExpress.Data.SummaryItemType.None
            End If
          Next
          ' Codes outside "1" to "4" leave the grid ungrouped, with the group summaries already
          ' cleared.
          Select Case SubTotalType
            Case "1"
              .GroupByColumns("Storage")
            Case "2"
              .GroupByColumns("Group")
            Case "3"
              .GroupByColumns("MTCode")
            Case "4"
              .GroupByColumns("MTAccCode")
          End Select
        End If
        ' Storage layout: "1" shows only Storage, "2" shows Storage and StorageCaption, and "3"
        ' shows only StorageAndCaption. GroupCaption appears only for group option "2".
        .ColumnVisible("GroupCaption") = MTGroupCodeCaptionOption = "2"
        .ColumnVisible("Storage") = StorageCodeCaptionOption <> "3"
        .ColumnVisible("StorageCaption") = StorageCodeCaptionOption = "2"
        .ColumnVisible("StorageAndCaption") = StorageCodeCaptionOption = "3"

        ' The default sort (MTCode, then Storage, both ascending) is applied only when the panel
        ' has no sort yet, so an existing sort is kept.
        If Not .IsSorted Then
          .ColumnSortOrder("MTCode") = DevExpress.Data.ColumnSortOrder.Ascending
          .ColumnSortOrder("Storage") = DevExpress.Data.ColumnSortOrder.Ascending
        End If
      End With

    End Sub

    ''' <summary>
    ''' Names the same function that InitContextFunctions registers.
    ''' </summary>
    Protected Overrides Function GetDefaultFunction() As String
      Return "ShowMTTAccount"
    End Function

    ''' <summary>
    ''' Registers the T-account function only for the single-database report, and only when a panel
    ''' is current, a row is focused and the user passes the access check called with True as its
    ''' third argument.
    ''' </summary>
    Protected Overrides Sub InitContextFunctions()
      If Main.CurrentViewPanel IsNot Nothing AndAlso Not _isFromDatabasesDataView Then
        With Main.CurrentViewPanel
          If Not IsNothing(.FocusedRow) Then
            If BOS.UserAccess(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTTAccount, True) Then
              .AddContextFunction("ContextFunctions", "ShowMTTAccount", BusinessObjects.Resources.Resources.MaterialTAccount, AddressOf myFuncShowMTTAccount)
            End If
          End If
        End With
      End If
    End Sub

    ''' <summary>
    ''' With zero or one selected row, opens the T-account viewer for a single row: the selected row
    ''' if exactly one is selected, otherwise the focused row. With several, it passes a list of
    ''' material ID, storage and account entries; for example, three selected rows build a
    ''' three-entry list.
    ''' </summary>
    Private Sub myFuncShowMTTAccount()


      If Main.CurrentViewPanel.GetSelectedCount <= 1 Then


        ' With nothing selected and no focused row, row is Nothing and no viewer opens.
        Dim row = If(Main.CurrentViewPanel.GetSelectedCount = 1, Main.CurrentViewPanel.GetSelectedRows(Of MTTurnOversDataProvider.DataRow)(0), CType(Main.CurrentViewPanel.FocusedRow, MTTurnOversDataProvider.DataRow))
        If row IsNot Nothing Then
          ' The single-row viewer takes the row's material code, storage and account, plus this
          ' view's period and VAT flag.
          Dim v = New MTTAccountReportViewer() With {.ShowFromTurns = True,
          .DateBegin = Me.DateBegin, .DateEnd = Me.DateEnd, .MaterialCode = row.MTCode, .Storage = row.Storage, .ShowVATSumma = Me.ShowVATSumma, .AccountCode = row.MTAccCode}
          ' AllowOperation uses the same access check, but with False as the third argument.
          v.AllowOperation = BOS.UserAccess(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTTAccount, False)
          v.Show(True, True)
        End If
      Else
        ' The multi-row path identifies materials by MTID rather than by code, and also passes
        ' ShowByDifferentParties to the viewer's constructor.
        Dim selectedRowsFromgrid = Main.CurrentViewPanel.GetSelectedRows(Of MTTurnOversDataProvider.DataRow)
        Dim lstSell As List(Of ListOfSelectedMaterialStorageCostAndSyntheticAcc) = New List(Of ListOfSelectedMaterialStorageCostAndSyntheticAcc)
        Dim sel As ListOfSelectedMaterialStorageCostAndSyntheticAcc
        For Each rw In selectedRowsFromgrid
          sel = New ListOfSelectedMaterialStorageCostAndSyntheticAcc()
          sel.MaterialID = rw.MTID
          sel.Storage = rw.Storage
          sel.AccCode = rw.MTAccCode
          lstSell.Add(sel)
        Next

        ' Only the period and VAT flag are set here; the per-row data travels in lstSell.
        Dim v = New MTTAccountReportViewer(True, Me.ShowByDifferentParties, lstSell) With {.ShowFromTurns = True,
          .DateBegin = Me.DateBegin, .DateEnd = Me.DateEnd, .ShowVATSumma = Me.ShowVATSumma}
        v.AllowOperation = BOS.UserAccess(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTTAccount, False)
        v.Show(True, True)
      End If


    End Sub


    ''' <summary>
    ''' Parameter dialog for the report. The control names given in Prepare are the keys that
    ''' ApplyParams and the validation handler read back through Value.
    ''' </summary>
    Private Class MTTurnOverShowDialog
      Inherits DataViewParametersDialogWindow

      Private mDataView As MTTurnOversDataView
      Private CE_ShowSaleSumm As CheckEditExt
      ''' <summary>
      ''' Declared WithEvents so its change handler can enable or clear the sale-sum check box.
      ''' </summary>
      Private WithEvents CE_ShowByOper As CheckEditExt

      Sub New(DataView As MTTurnOversDataView)
        MyBase.New(DataView)
        ' Kept so Prepare can read current values and ApplyParams can write new ones.
        mDataView = DataView
      End Sub

      ''' <summary>
      ''' Builds the controls. With useParamValues, the view's current values fill them; otherwise
      ''' dates come from the hosting environment, filters are empty, switches are False and caption
      ''' options are "1".
      ''' </summary>
      Public Overrides Sub Prepare(ByVal useParamValues As Boolean, ByVal isRefreshMode As Boolean)
        Me.Caption = BusinessObjects.Resources.Resources.MatRepTurnOver
        Me.Name = mDataView.Name
        Me.HelpId = mDataView.HelpID

        Dim layout = Me.AddHorizontalLayoutGroup

        ' The store-values button is omitted in refresh mode.
        If Not isRefreshMode Then
          Me.AddStoreValuesButton(layout)
        End If

        With Me.AddDateControl(layout, "DateBegin", Core.Resources.DatePeriod)
          .EditValue = If(useParamValues, mDataView.DateBegin, Settings.HostingEnvironment.DateBegin)
        End With
        With Me.AddDateControl(layout, "DateEnd", "")
          .EditValue = If(useParamValues, mDataView.DateEnd, Settings.HostingEnvironment.DateEnd)
        End With
        ' Links the special date button to the two date controls, found by their names.
        Me.AddSpecialDateButton(layout, GetUIElement("DateBegin"), GetUIElement("DateEnd"))

        Dim tabControl As DevExpress.Xpf.Core.DXTabControl = Nothing
        Dim generalLayout As DevExpress.Xpf.LayoutControl.LayoutGroup = Nothing
        ' Tabs exist only in single-database mode; otherwise tabControl and generalLayout stay
        ' Nothing, and the controls below receive Nothing as their container.
        If Not mDataView._isFromDatabasesDataView Then
          tabControl = Me.AddTabControl(Nothing)
          generalLayout = Me.AddTabedGroup(tabControl, Core.Resources.General)
        End If

        Me.AddDropDownControl(generalLayout, "Storage", Core.Resources.Storage, New StoragesDataView()).Code = If(useParamValues, mDataView.Storage, String.Empty)
        Me.AddDropDownControl(generalLayout, "MaterialGroup", Core.Resources.Group, New MTGroupDataView()).Code = If(useParamValues, mDataView.MaterialGroup, String.Empty)


        Me.AddDropDownControl(generalLayout, "MaterialCode", BusinessObjects.Resources.Resources.MaterialValue, New MaterialsDataView(), , , Not useParamValues, , 12).Code = If(useParamValues, mDataView.MaterialCode, String.Empty)
        ' The account list includes all partner-identification types when the
        ' ShowPartIdentAccounts system parameter is on, and analytics only otherwise.
        Me.AddDropDownControl(generalLayout, "AccountCode", Core.Resources.Account, New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.InnerNode, _
        If(Main.BOS.Params.ShowPartIdentAccounts, ChartOfAccountsPartnerIdentType.All, ChartOfAccountsPartnerIdentType.Analytics))).Code = If(useParamValues, mDataView.AccountCode, String.Empty)

        Me.AddLine(generalLayout)

        Me.AddBooleanControl(generalLayout, "ShowByDifferentParties", Core.Resources.ByDiffParties, True).IsChecked = (If(useParamValues, mDataView.ShowByDifferentParties, False))
        CE_ShowByOper = Me.AddBooleanControl(generalLayout, "ShowByOperations", BusinessObjects.Resources.Resources.OperationDetail, True)
        ' The sale-sum box starts read-only and becomes editable only through the ShowByOperations
        ' change handler.
        CE_ShowSaleSumm = Me.AddBooleanControl(generalLayout, "ShowSaleSum", BusinessObjects.Resources.Resources.SaleSum, True)
        CE_ShowSaleSumm.IsChecked = (If(useParamValues, mDataView.ShowSaleSum, False))
        CE_ShowSaleSumm.IsReadOnly = True
        Me.AddBooleanControl(generalLayout, "ShowVATSumma", BusinessObjects.Resources.Resources.ShowVATSumma, True).IsChecked = (If(useParamValues, mDataView.ShowVATSumma, False))

        ' This is set after CE_ShowSaleSumm exists, because if the assignment changes the value,
        ' the handler runs and touches that box. Checking it here makes the sale-sum box editable;
        ' leaving it False keeps it read-only.
        CE_ShowByOper.IsChecked = (If(useParamValues, mDataView.ShowByOperations, False))
        Me.AddLine(generalLayout)
        ' Subtotal codes from this list are the values BeforeLoadData matches against "1" to "4".
        Me.AddDropDownControl(generalLayout, "SubTotalType", Core.Resources.ShowSubTotals, New DirectoriesInner.MTSubTotalsTypesDataView(False)).Code = If(useParamValues, mDataView.SubTotalType, String.Empty)
        ' Caption options sit in a collapsible group box that starts collapsed and has a fixed 650
        ' width.
        Dim layoutAdditional = Me.AddVerticalLayoutGroup(generalLayout, DevExpress.Xpf.LayoutControl.LayoutGroupView.GroupBox, Core.Resources.Additional)
        layoutAdditional.Orientation = System.Windows.Controls.Orientation.Vertical
        layoutAdditional.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
        layoutAdditional.Width = 650
        layoutAdditional.IsCollapsible = True
        layoutAdditional.IsCollapsed = True

        ' The caption controls are named without the Option suffix, and ApplyParams maps them back
        ' to the Option properties.
        Me.AddDropDownControl(layoutAdditional, "MTCodeCaption", BusinessObjects.Resources.Resources.ShowMTCodeCaption, New DirectoriesInner.MTCodeAndCaptionReviewOptionDataView(), True).Code = If(useParamValues, mDataView.MTCodeCaptionOption, "1")
        Me.AddDropDownControl(layoutAdditional, "MTGroupCodeCaption", BusinessObjects.Resources.Resources.ShowMTGroupCodeCaption, New DirectoriesInner.CodeAndCaptionReviewOptionDataView(), True).Code = If(useParamValues, mDataView.MTGroupCodeCaptionOption, "1")
        Me.AddDropDownControl(layoutAdditional, "StorageCodeCaption", BusinessObjects.Resources.Resources.ShowStorageCodeCaption, New DirectoriesInner.CodeAndCaptionReviewOptionDataView(), True).Code = If(useParamValues, mDataView.StorageCodeCaptionOption, "1")

        ' The column selection tab needs tabControl, which exists only in single-database mode,
        ' and it is skipped on refresh.
        If Not isRefreshMode AndAlso Not mDataView._isFromDatabasesDataView Then
          Me.AddColumnsSelectionTab(tabControl, generalLayout, generalLayout)
        End If
      End Sub

      ''' <summary>
      ''' Runs the base step first, then copies each control value into the view's properties, which
      ''' in turn write the matching parameters.
      ''' </summary>
      Public Overrides Sub ApplyParams(ByVal useParamValues As Boolean, ByVal isRefreshMode As Boolean)
        MyBase.ApplyParams(useParamValues, isRefreshMode)
        With mDataView
          .DateBegin = Value("DateBegin")
          .DateEnd = Value("DateEnd")
          .Storage = Value("Storage")
          .MaterialGroup = Value("MaterialGroup")
          .MaterialCode = Value("MaterialCode")

          .AccountCode = Value("AccountCode")
          .ShowByDifferentParties = Value("ShowByDifferentParties")
          .ShowByOperations = Value("ShowByOperations")
          .ShowSaleSum = Value("ShowSaleSum")
          .ShowVATSumma = Value("ShowVATSumma")
          .SubTotalType = Value("SubTotalType")

          ' Reads the caption controls by their dialog names, not by the parameter names.
          .MTCodeCaptionOption = Value("MTCodeCaption")
          .MTGroupCodeCaptionOption = Value("MTGroupCodeCaption")
          .StorageCodeCaptionOption = Value("StorageCodeCaption")
        End With
      End Sub

      ''' <summary>
      ''' Handles the window validation event by passing both date values to
      ''' Settings.ValidateWrongPeriod.
      ''' </summary>
      Private Sub ParametersDialogValidation(ByVal dialog As QuataVik.Core.UI.DialogWindow, ByVal args As QuataVik.Core.UI.DialogWindowValidationArgs) Handles MyBase.WindowValidation
        With dialog
          Settings.ValidateWrongPeriod(.Value("DateBegin"), .Value("DateEnd"))
        End With
      End Sub

      ''' <summary>
      ''' Keeps sale sum dependent on operation detail. Unchecking ShowByOperations makes the
      ''' sale-sum box read-only and clears it, and checking it makes the box editable. Exceptions
      ''' go to Settings.ErrorHandler instead of leaving the event handler.
      ''' </summary>
      Private Sub CE_ShowByOper_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles CE_ShowByOper.EditValueChanged
        Try
          CE_ShowSaleSumm.IsReadOnly = Not CE_ShowByOper.IsChecked
          If Not CE_ShowByOper.IsChecked Then
            CE_ShowSaleSumm.IsChecked = False
          End If
        Catch ex As Exception
          Settings.ErrorHandler(ex)
        End Try
      End Sub

    End Class
  End Class
End Namespace
