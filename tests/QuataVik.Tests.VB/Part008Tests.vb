Imports System.Diagnostics
Imports System.IO
Imports System.ServiceModel
Imports System.Xml.Linq
Imports QuataVik.Accountant.AccountantService
Imports Xunit

''' <summary>
''' The self-host program of AccountantService (008's host/), started once for the tests with the
''' config it ships: the service's Web.config, whose SQL Server is 127.0.0.1, where none runs.
''' </summary>
Public Class AccountantServiceHostFixture
    Implements IDisposable

    Public ReadOnly HostPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "QuataVik.Accountant.AccountantService.Host.exe")
    Public ReadOnly Address As String
    Private ReadOnly Host As Process

    Public Sub New()
        Dim onMono = Type.GetType("Mono.Runtime") IsNot Nothing
        Host = Process.Start(New ProcessStartInfo(If(onMono, "mono", HostPath), If(onMono, """" & HostPath & """", "")) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .WorkingDirectory = Path.GetDirectoryName(HostPath)})
        ' The host writes the address it listens at once the service is open.
        Dim announced = Host.StandardOutput.ReadLineAsync()
        If Not announced.Wait(TimeSpan.FromSeconds(60)) OrElse announced.Result Is Nothing Then
            Dispose()
            Throw New InvalidOperationException("The service host did not start: " & Host.StandardError.ReadToEnd())
        End If
        Address = announced.Result.Substring(announced.Result.IndexOf("http", StringComparison.Ordinal))
    End Sub

    Public Function Client() As IAccountantService
        Return New ChannelFactory(Of IAccountantService)(New BasicHttpBinding(), New EndpointAddress(Address)).CreateChannel()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Host.HasExited Then Host.Kill()
        Host.WaitForExit()
    End Sub
End Class

''' <summary>
''' The service's jobs through a WCF client on 127.0.0.1.
''' </summary>
Public Class Part008Tests
    Implements IClassFixture(Of AccountantServiceHostFixture)

    Private ReadOnly Service As AccountantServiceHostFixture

    Public Sub New(service As AccountantServiceHostFixture)
        Me.Service = service
    End Sub

    <Fact>
    Public Sub GetVersion_AtTheBaseAddressOfTheHostsConfig_AnswersTheVersionOfTheServiceAssembly()
        Dim config = XDocument.Load(Service.HostPath & ".config")
        Dim baseAddress = config.Descendants("baseAddresses").Elements("add").Single().Attribute("baseAddress").Value
        Dim client = New ChannelFactory(Of IAccountantService)(New BasicHttpBinding(), New EndpointAddress(baseAddress)).CreateChannel()

        Assert.Equal(GetType(IAccountantService).Assembly.GetName().Version.ToString(), client.GetVersion())
    End Sub

    <Fact>
    Public Sub StartSession_WithNoSqlServerReachable_AnswersTheServicesShieldedFault()
        Dim fault = Assert.Throws(Of FaultException)(Sub() Service.Client().StartSession("admin", "", "ACCDB", ""))

        ' The service's ExceptionShielding answers the failed login as a fault of its own side.
        Assert.True(fault.Code.IsReceiverFault)
    End Sub

    <Fact>
    Public Sub Calls_WithAnUnknownSessionId_AreRefused()
        Dim fault = Assert.Throws(Of FaultException)(Sub() Service.Client().GetPartnersList(Guid.NewGuid(), 1))

        Assert.Equal("Session id is incorrect", fault.Message)
    End Sub
End Class
