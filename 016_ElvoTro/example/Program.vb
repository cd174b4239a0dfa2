Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Win32
Imports QuataVik.Core

''' <summary>
''' Does Excel's part for the add-in, on the Excel stand-in: opens a workbook, loads the add-in through its entry
''' class and presses one button of its ribbon.
''' Usage: ElvoTroExample [button id, default Connect] [SQL Server name, kept as the program's ServerName setting]
''' </summary>
Module Program
    <STAThread>
    Sub Main(ByVal args As String())
        Dim excelApp As New Excel.Application()
        excelApp.Workbooks.Add()

        Dim addIn As New ElvoTro.ThisAddIn()
        Dim ribbon As New RibbonHost(addIn.Start(excelApp, excelApp.COMAddIns.Add("ElvoTro")))

        If args.Length > 1 Then
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(SettingsHelper.RegistryKey)
                key.SetValue("ServerName", args(1))
            End Using
        End If

        Dim button As String = If(args.Length > 0, args(0), "Connect")
        Console.WriteLine("Ribbon buttons: " & String.Join(", ", ribbon.ControlIds))
        Console.WriteLine("Pressing " & button)
        ribbon.Execute(button)
        Console.WriteLine("Status bar: " & CStr(excelApp.StatusBar))
        Console.WriteLine("Connected: " & CStr(excelApp.COMAddIns.Item("ElvoTro").Object.IsConnected()))
        addIn.Stop()
    End Sub
End Module
