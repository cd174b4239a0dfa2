Imports DaisyConnector.Utilities
Imports Microsoft.Win32
Imports QuataVik.Core
Imports QuataVik.Core.UI.GE.modECRConnector
Imports Xunit

''' <summary>
''' Receipts printed through modECRConnector as the retail invoice window prints them: the settings stored under
''' the ECR registry key, InitECR, then the fiscal printer stand-ins (stubs/DaisyConnector, KasaGE, AclasConnector).
''' </summary>
Public Class Part011Tests
    Implements IDisposable

    ''' <summary>
    ''' InitCore sets process-wide state, so the guard runs it only once for all tests in the
    ''' process.
    ''' </summary>
    Public Sub New()
        If Not SettingsHelper.IsCoreInitialized Then
            SettingsHelper.InitCore(SystemTypes.Accountant, Localizations.Georgia, "AccMaster60", Global.QuataVik.Accountant.BusinessObjects.Resources.Resources.ResourceManager, GetType(Global.QuataVik.Accountant.BusinessObjects.BusinessObjectsServer).Assembly.GetName().Version)
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Passing False lets the delete pass silently when no test stored settings.
        Registry.CurrentUser.DeleteSubKeyTree(SettingsHelper.RegistryKey & "\ECR", False)
    End Sub

    ' Stores the settings as the cash desk dialog does and lets InitECR build the wrapper. A port of its own for
    ' each test: the stand-ins number documents per port.
    Private Shared Function StoredPrinter(ecrType As String, Optional comPort As String = Nothing) As ECRConnectorWrapper
        ' The "N" format gives a GUID without hyphens, so each call gets a distinct port name and
        ' its document numbering starts fresh.
        Dim info As New ECRInfo With {.ECRType = ecrType, .COMPort = If(comPort, "COM-" & Guid.NewGuid().ToString("N")),
                                      .BaudRate = "9600", .Parity = "0", .StopBits = "1", .DataBits = "8", .Delay = "250"}
        info.StoreSettings()
        Dim ecr As ECRConnectorWrapper = Nothing
        ' InitECR fills the variable passed by reference; starting from Nothing makes it build a
        ' wrapper from the stored settings.
        InitECR(ecr)
        Return ecr
    End Function

    ' 2 x 1.50 under group A and 7.00 under group B: 10.00.
    Private Shared Function TwoItems(Optional percent As Decimal = 0) As List(Of Item)
        ' The percent goes on the first item only; a test that wants one on the second item sets
        ' it afterwards.
        Return New List(Of Item) From {
            New Item With {.TaxGrp = "A", .productName = "Bread", .Qty = 2, .Price = 1.5D, .Percent = percent},
            New Item With {.TaxGrp = "B", .productName = "Cheese", .Qty = 1, .Price = 7}}
    End Function

    ''' <summary>
    ''' Each case stores a different printer type; type "2" reports its number zero-padded to eight
    ''' digits, while the other two report a plain "1".
    ''' </summary>
    <Theory>
    <InlineData("1", "1")>
    <InlineData("2", "00000001")>
    <InlineData("3", "1")>
    Public Sub PrintReceipt_LastDocNumberIsThePrintedReceiptsNumber(ecrType As String, expected As String)
        Dim ecr = StoredPrinter(ecrType)

        ecr.Connect()
        ecr.OperatorLogin(1, "0000")
        ecr.PrintReceipt(TwoItems(), "", "", 10, 0, 0, "", "", 0, True)
        ecr.OperatorLogout(0, 0)
        ' The number is read after logout but before disconnecting.
        Dim number = ecr.LastDocNumber
        ecr.DisConnect()

        Assert.Equal(expected, number)
    End Sub

    <Fact>
    Public Sub PrintReceipt_OnTheDatecsPrinter_APercentIsADiscountWhateverItsSignAndACardPaysWithoutCash()
        Dim ecr = StoredPrinter("2")
        Dim items = TwoItems(10)
        ' The first item carries +10 and the second -10.
        items(1).Percent = -10

        ecr.Connect()
        ecr.OperatorLogin(1, "0000")
        ' If both percents take 10% off, the total is 2 × 1.35 + 6.30 = 9.00, the 9 passed here
        ' with 0 as the first amount.
        ecr.PrintReceipt(items, "", "", 0, 9, 0, "", "", 0, True)

        Assert.Equal("00000001", ecr.LastDocNumber)
    End Sub

    <Fact>
    Public Sub PrintReceipt_OnTheDatecsPrinter_AnUnpaidReceiptThrowsAndKeepsTheLastNumber()
        Dim ecr = StoredPrinter("2")

        ecr.Connect()
        ecr.OperatorLogin(1, "0000")

        ' 5 is paid against 10, so the receipt is not printed and no number is recorded.
        Assert.Throws(Of ASException)(Sub() ecr.PrintReceipt(TwoItems(), "", "", 5, 0, 0, "", "", 0, True))
        Assert.Equal("", ecr.LastDocNumber)
    End Sub

    <Fact>
    Public Sub InitECR_KeepsAWrapperThatMatchesTheStoredSettingsAndReplacesOneThatDoesNot()
        Dim ecr = StoredPrinter("3", "COM7")
        Dim kept = ecr
        ' The settings are unchanged, so InitECR leaves the same instance in place.
        InitECR(kept)
        Assert.Same(ecr, kept)

        ' Only the port changes to COM8; the stored settings no longer match the kept wrapper, so
        ' InitECR builds a new one.
        Dim info As New ECRInfo With {.COMPort = "COM8"}
        info.StoreSettings()
        Dim replaced = ecr
        InitECR(replaced)

        Assert.NotSame(ecr, replaced)
        Assert.Equal("COM8", replaced.PortName)
    End Sub

    <Fact>
    Public Sub InitECR_WithoutStoredSettingsFails()
        ' The key is removed first so that no earlier test's settings remain, and after the throw
        ' ecr is still Nothing.
        Registry.CurrentUser.DeleteSubKeyTree(SettingsHelper.RegistryKey & "\ECR", False)
        Dim ecr As ECRConnectorWrapper = Nothing

        Assert.Throws(Of ASException)(Sub() InitECR(ecr))
        Assert.Null(ecr)
    End Sub

End Class
