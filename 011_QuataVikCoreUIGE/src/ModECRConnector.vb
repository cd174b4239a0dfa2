' Keeps a cash register's serial settings in the current user's registry and wraps three device
' libraries behind one class, chosen by the type codes "1", "2" and "3". ECRInfo loads the
' settings with defaults and stores them back, keeping Delay within range. Each wrapper method
' dispatches on the type code, and an unknown code does nothing. For types 1 and 3, Init creates
' the device object; type 2 creates its object in Connect, so Connect must come before other calls
' for that type. InitECR checks an existing wrapper against the stored settings and rebuilds it
' only when they differ.
Imports System.Runtime.InteropServices
Imports System.IO.Ports
Imports AclasConnector
Imports DaisyConnector
Imports KasaGE
Imports Microsoft.Win32
Imports DaisyConnector.Utilities

Public Module modECRConnector

  ''' <summary>
  ''' PrintReport compares its integer argument with these values: 1 for X, 2 for Z.
  ''' </summary>
  Public Enum ReportType
    X = 1
    Z = 2
  End Enum
#Region "ECRInfo"

  ''' <summary>
  ''' All settings are held as strings and converted to numbers only in InitECRInner.
  ''' </summary>
  Public Class ECRInfo
    Public ECRType As String
    Public COMPort As String
    Public BaudRate As String
    Public Parity As String
    Public StopBits As String
    Public DataBits As String
    Public Delay As String

    Public Sub New()
      ' If the key is missing, the defaults are type "1", 9600 baud, 8 data bits, 1 stop bit and
      ' 250 ms, with an empty port and parity. The empty port makes InitECRInner refuse to build a
      ' wrapper.
      Dim oRKey As RegistryKey = Registry.CurrentUser.OpenSubKey(SettingsHelper.RegistryKey + "\ECR\", True)
      If oRKey Is Nothing Then
        ECRType = "1"
        COMPort = ""
        BaudRate = "9600"
        Parity = ""
        StopBits = "1"
        DataBits = "8"
        Delay = "250"
      Else
        ' A value missing from an existing key is read as Nothing, and InitECRInner treats that as
        ' blank.
        ECRType = oRKey.GetValue("ECRType")
        COMPort = oRKey.GetValue("COMPort")
        BaudRate = oRKey.GetValue("Baud Rate")
        Parity = oRKey.GetValue("Parity")
        StopBits = oRKey.GetValue("Stop Bits")
        DataBits = oRKey.GetValue("Data Bits")
        Delay = oRKey.GetValue("Delay")
        oRKey.Close()
      End If
    End Sub

    Public Sub StoreSettings()
      ' CreateSubKey opens the key if it exists and creates it otherwise.
      Dim oRKey As RegistryKey = Registry.CurrentUser.CreateSubKey(SettingsHelper.RegistryKey + "\ECR\")
      If oRKey IsNot Nothing Then
        oRKey.SetValue("ECRType", ECRType)
        oRKey.SetValue("COMPort", COMPort)
        oRKey.SetValue("Baud Rate", BaudRate)
        oRKey.SetValue("Parity", Parity)
        oRKey.SetValue("Stop Bits", StopBits)
        oRKey.SetValue("Data Bits", DataBits)
        ' Delay must be numeric and between 250 and 500. Otherwise both the field and the stored
        ' value become "250": "100" is saved as "250", while "300" is kept.
        If IsNumeric(Delay) Then
          If CInt(Delay) < 250 OrElse CInt(Delay) > 500 Then
            Delay = "250"
          End If
        Else
          Delay = "250"
        End If
        oRKey.SetValue("Delay", Delay)
        oRKey.Close()
      End If
    End Sub
  End Class

#End Region

#Region "ECRConnectorWrapper"

  Public Class ECRConnectorWrapper

    ''' <summary>
    ''' The type code is Shared, so building a wrapper or setting ECRType changes the code seen by
    ''' every instance.
    ''' </summary>
    Private Shared mECRType As String
    Private mItem As Object
    Private mECRDatecs As Dp25
    Private mECRDaisy As Daisy
    Private mECRAClas As AClas
    ''' <summary>
    ''' Holds the document number of the last receipt for types other than 1.
    ''' </summary>
    Private mLastDocNumber As String = ""

    Public PortName As String = ""
    Public BaudRate As Integer
    Public Parity As Parity
    Public DataBits As Integer
    Public StopBits As StopBits
    Public Delay As Integer = 250

    Public IsReturnReceipt As Boolean

    Public Sub New(ecrType As String, portName As String, baudRate As Integer, parity As Parity, dataBits As Integer, stopBits As StopBits, Optional millisecondsDelay As Integer = 250, Optional bReturnReceipt As Boolean = False)
      ' The type is set before Init because Init chooses which device object to create from it.
      mECRType = ecrType
      IsReturnReceipt = bReturnReceipt
      Init(portName, baudRate, parity, dataBits, stopBits, millisecondsDelay)
    End Sub


    Public Sub Connect()
      Select Case mECRType
        Case "1"
          mECRDaisy.Connect()
        Case "2"
          ' A new Dp25 is opened on each Connect, and DisConnect disposes it.
          mECRDatecs = New Dp25(PortName)
        Case "3"
          mECRAClas.Connect()
        Case Else
      End Select
    End Sub

    Public Sub DisConnect()
      Select Case mECRType
        Case "1"
          mECRDaisy.DisConnect()
        Case "2"
          mECRDatecs.Dispose()
        Case "3"
          mECRAClas.DisConnect()
        Case Else
      End Select
    End Sub

    Public Sub GetDateAndTime(ByRef [date] As String, ByRef hour As String)
      Select Case mECRType
        Case "1"
          mECRDaisy.GetDateAndTime([date], hour)
        Case "2"
          Dim response = mECRDatecs.ReadDateTime()
          ' Type 2 reads a date-time from the device and splits it into the two ByRef strings.
          [date] = response.DateTime.FormatDDMMYY()
          hour = response.DateTime.FormatHHMMSS()
        Case "3"
          mECRAClas.GetDateAndTime([date], hour)
        Case Else
      End Select
    End Sub

    Public Sub Init(portName As String, baudRate As Integer, parity As Parity, dataBits As Integer, stopBits As StopBits, Optional millisecondsDelay As Integer = 250)
      Me.PortName = portName
      Me.BaudRate = baudRate
      Me.Parity = parity
      Me.DataBits = dataBits
      Me.StopBits = stopBits
      ' The same 250–500 ms rule as StoreSettings applies: 600 becomes 250.
      If millisecondsDelay < 250 OrElse millisecondsDelay > 500 Then
        millisecondsDelay = 250
      End If
      Me.Delay = millisecondsDelay
      Select Case mECRType
        Case "1"
          mECRDaisy = New Daisy(portName, baudRate, parity, dataBits, stopBits, millisecondsDelay)
        Case "2"
          ' Set in Connect() method
        Case "3"
          mECRAClas = New AClas(portName, baudRate, parity, dataBits, stopBits, millisecondsDelay)
        Case Else
      End Select
    End Sub


    Public Sub OperatorLogin(operatorID As Integer, operatorPassword As String, Optional ByRef allReceipt As Integer = 0, Optional ByRef fiscReceipt As Integer = 0)
      Select Case mECRType
        Case "1"
          mECRDaisy.OperatorLogin(operatorID, operatorPassword, allReceipt, fiscReceipt)
        Case "2"
          ' For type 2, login opens a fiscal receipt directly, as a return receipt when
          ' IsReturnReceipt is set. The ByRef receipt counters are filled only for type 1.
          mECRDatecs.OpenFiscalReceipt(operatorID, operatorPassword, If(IsReturnReceipt, KasaGE.Commands.ReceiptType.ReturnReceipt, KasaGE.Commands.ReceiptType.FiscalReceipt))
        Case "3"
          mECRAClas.OperatorLogin(operatorID, operatorPassword)
        Case Else
      End Select
    End Sub


    Public Sub OperatorLogout(Optional ByRef AllReceipt As Integer = 0, Optional ByRef FiscReceipt As Integer = 0)
      ' Logout reaches the device only for type 1; the other types do nothing here.
      If mECRType = "1" Then
        mECRDaisy.OperatorLogout(AllReceipt, FiscReceipt)
      End If
    End Sub

    Public Property ECRType() As String
      Get
        Return mECRType
      End Get
      Set(value As String)
        mECRType = value
      End Set
    End Property

    Public ReadOnly Property LastDocNumber() As String
      Get
        Dim strDoc As String
        Select Case mECRType
          Case "1"
            strDoc = mECRDaisy.LastDocNumber()
          Case Else
            strDoc = mLastDocNumber
        End Select
        Return strDoc
      End Get
    End Property

    Public Sub PrintReceipt(items As List(Of DaisyConnector.Utilities.Item), Optional totalText1 As String = "", Optional totalText2 As String = "", Optional amountCash As Decimal = 0, Optional amountCard As Decimal = 0, Optional amountCheck As Decimal = 0, Optional customerTIN As String = "", Optional ByRef paidCode As String = "", Optional ByRef change As Decimal = 0, Optional showOnDisplay As Boolean = True)
      Dim code As KasaGE.Commands.TaxCode
      Select Case mECRType
        Case "1"
          mECRDaisy.PrintReceipt(items, IsReturnReceipt, totalText1, totalText2, amountCash, amountCard, paidCode, change, showOnDisplay)
        Case "2"
          For Each item As Item In items
            ' Tax groups A, B and C map to the reduced, standard and zero VAT codes.
            If item.TaxGrp = "A" Then
              code = KasaGE.Commands.TaxCode.ReducedVAT
            ElseIf item.TaxGrp = "B" Then
              code = KasaGE.Commands.TaxCode.StandartVAT
            ElseIf item.TaxGrp = "C" Then
              code = KasaGE.Commands.TaxCode.ZeroVAT
            End If
            ' A nonzero Percent becomes a percentage discount of its absolute value, so both -10
            ' and 10 give a 10 percent discount.
            If item.Percent <> 0 Then
              mECRDatecs.RegisterSale(item.productName, item.Price, item.Qty, 1, KasaGE.Commands.DiscountType.Percent, Math.Abs(item.Percent), code)
            Else
              mECRDatecs.RegisterSale(item.productName, item.Price, item.Qty, 1, code)
            End If
          Next
          ' Total Receipt
          If amountCash <> 0 Then
            mECRDatecs.Total(KasaGE.Commands.PaymentMode.Cash, amountCash.RoundAs(2))
          Else
            mECRDatecs.Total(KasaGE.Commands.PaymentMode.Credit1, amountCard.RoundAs(2))
          End If
          ' Close Receipt
          Dim response = mECRDatecs.CloseFiscalReceipt()
          If response.CommandPassed Then
            ' The document number is zero-padded to eight digits, so 123 becomes "00000123".
            mLastDocNumber = Format(response.DocNumber, "00000000")
          Else
            ' Tab characters are removed from the error code before it is looked up and placed in
            ' the exception message.
            Dim err = response.ErrorCode.Replace(vbTab, "")
            Throw New ASException(String.Format(QuataVik.Core.Resources.ECRError, err + "," + mECRDatecs.ReadError(err).ErrorMessage))
          End If
        Case "3"
          ' Items are copied into the other library's item type, and the tax group becomes the
          ' Department.
          Dim aClasItems As New List(Of AclasConnector.Utilities.Item)
          For Each item As Item In items
            aClasItems.Add(New AclasConnector.Utilities.Item With {.Department = item.TaxGrp, .Qty = item.Qty, .Price = item.Price, .Percent = item.Percent, .productName = item.productName})
          Next
          mLastDocNumber = mECRAClas.PrintReceipt(aClasItems, IsReturnReceipt, totalText1, totalText2, customerTIN, amountCash, amountCard, paidCode, change, showOnDisplay)
        Case Else
      End Select

    End Sub

    Public Sub CancelReceipt()
      ' Cancelling is supported only for type 3, and it opens and closes its own connection around
      ' the cancel.
      If mECRType = "3" Then
        With mECRAClas
          .Connect()
          .CancleReceipt()
          .DisConnect()
        End With
      End If
    End Sub

    Public Sub PrintReport(reportType As Integer)
      Select Case mECRType
        Case "1"
          If reportType = modECRConnector.ReportType.X Then
            mECRDaisy.XReport(True)
          Else
            mECRDaisy.ZReport(True)
          End If
        Case "2"
          ' Type 2 passes the integer straight to the device. Types 1 and 3 treat any value other
          ' than X as a Z report.
          mECRDatecs.PrintReport(reportType)
        Case "3"
          If reportType = modECRConnector.ReportType.X Then
            mECRAClas.XReport()
          Else
            mECRAClas.ZReport()
          End If
        Case Else
      End Select
    End Sub

  End Class

#End Region

  ''' <summary>
  ''' A Nothing wrapper is always built. An existing one is rebuilt only when its settings no longer
  ''' match the registry.
  ''' </summary>
  Public Sub InitECR(ByRef ecr As ECRConnectorWrapper)
    Dim info As ECRInfo = New ECRInfo()
    If ecr Is Nothing Then
      InitECRInner(ecr, info)
    Else
      ' Types 1 and 3 must also match on baud rate, parity, data bits, stop bits and delay; type 2
      ' is compared only on type and port.
      Dim ecrOK As Boolean = ecr.ECRType = info.ECRType AndAlso ecr.PortName = info.COMPort
      If ecr.ECRType = "1" OrElse ecr.ECRType = "3" Then
        ecrOK = ecrOK AndAlso ecr.BaudRate = CInt(info.BaudRate) _
            AndAlso ecr.Parity = CInt(info.Parity) _
            AndAlso ecr.DataBits = CInt(info.DataBits) _
            AndAlso ecr.StopBits = CInt(info.StopBits) _
            AndAlso ecr.Delay = CInt(info.Delay)
      End If
      If Not ecrOK Then InitECRInner(ecr, info)
    End If
  End Sub

  Private Sub InitECRInner(ByRef ecr As ECRConnectorWrapper, info As ECRInfo)
    ' A port is always required, and types 1 and 3 also need every serial setting to be non-blank.
    ' Otherwise an exception is thrown and the ByRef wrapper is left unchanged.
    Dim ecrOK As Boolean = Not String.IsNullOrWhiteSpace(info.COMPort)
    If info.ECRType = "1" OrElse info.ECRType = "3" Then
      ecrOK = ecrOK AndAlso Not String.IsNullOrWhiteSpace(info.BaudRate) _
          AndAlso Not String.IsNullOrWhiteSpace(info.Parity) _
          AndAlso Not String.IsNullOrWhiteSpace(info.DataBits) _
          AndAlso Not String.IsNullOrWhiteSpace(info.StopBits) _
          AndAlso Not String.IsNullOrWhiteSpace(info.Delay)
    End If
    If ecrOK Then
      ' The stored parity and stop-bit numbers are cast to the serial-port enums. The delay is
      ' passed through, but the wrapper clamps it again.
      ecr = New ECRConnectorWrapper(info.ECRType, info.COMPort, CInt(info.BaudRate), CType(CInt(info.Parity), IO.Ports.Parity), CInt(info.DataBits), CType(CInt(info.StopBits), IO.Ports.StopBits), CInt(info.Delay))
    Else
      Throw New ASException(QuataVik.Core.Resources.ECRInitFailed)
    End If
  End Sub

End Module
