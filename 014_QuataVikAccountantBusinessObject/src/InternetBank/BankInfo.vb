' Holds a fixed, process-wide registry of internet banks. Each entry carries a code, a display
' name from resources, a service address, an icon path and its own Connection. The shared
' constructor fills the registry once before any shared member is used, and GetAllBanks and
' GetInfo only read from it. Each entry also keeps login state in LastLogin and Password, which
' start as empty strings.
Imports System
Imports QuataVik.Core


Namespace InternetBank
    Public Class BankInfo
        ''' <summary>
        ''' LoggedOut is set to 1 and the members after it count up by one, so LoggedIn is 2 and
        ''' Disconnected is 3.
        ''' </summary>
        Friend Enum bankStatus
            LoggedOut = 1
            LoggedIn
            Disconnected
        End Enum
        Public Property BankName As String
        Public Property URL As String
        Public Property BankCode As String
        Public Property Icon As String
        Public Property LastLogin As String
        Public Property Password As String
        Private mConnection As Connection
        Private Shared mAvailableBanks As List(Of BankInfo)
        Public ReadOnly Property Connection As Connection
            Get
                Return mConnection
            End Get
        End Property
        ''' <summary>
        ''' Entries are added in this order, which is the order GetAllBanks returns. The list is not
        ''' sorted by code, since 214 follows 250. Each code appears once, so the first match
        ''' GetInfo finds is the only one.
        ''' </summary>
        Shared Sub New()
            If mAvailableBanks Is Nothing Then
                mAvailableBanks = New List(Of BankInfo)
                mAvailableBanks.Add(New BankInfo("777", Core.Resources.Bank_Demo, "https://internetbank.quatavik.am/InternetBank/ImportService/ImportService.svc", "Bank/default.gif"))
                mAvailableBanks.Add(New BankInfo("115", Core.Resources.Bank_ArmBusinessBank, "https://internetbank.armbusinessbank.am/InternetBank/ImportService/ImportService.svc", "Bank/abb.gif"))
                mAvailableBanks.Add(New BankInfo("151", Core.Resources.Bank_AraratBank, "https://direct.araratbank.am/InternetBank/ImportService/ImportService.svc", "Bank/ararat.gif"))
                mAvailableBanks.Add(New BankInfo("157", Core.Resources.Bank_Ameria, "https://online.ameriabank.am/InternetBank/ImportService/ImportService.svc", "Bank/ameria.gif"))
                mAvailableBanks.Add(New BankInfo("166", Core.Resources.Bank_Evoca, "https://online.evocabank.am/internetbank/ImportService/ImportService.svc", "Bank/evoca.gif"))
                mAvailableBanks.Add(New BankInfo("175", Core.Resources.Bank_BTA, "https://online.bta.am/ib/ImportService/ImportService.svc", "Bank/bta.gif"))
                mAvailableBanks.Add(New BankInfo("181", Core.Resources.Bank_ArmDevBank, "https://bcl.armdb.com/InternetBank/ImportService/ImportService.svc", "Bank/adb.gif"))
                mAvailableBanks.Add(New BankInfo("193", Core.Resources.Bank_Converse, "https://ebanking.conversebank.am/InternetBank/ImportService/ImportService.svc", "Bank/converse.gif"))
                mAvailableBanks.Add(New BankInfo("238", Core.Resources.Bank_AreximBank, "https://ic.ebank.areximbank.am/InternetBank/ImportService/ImportService.svc", "Bank/arexim.gif"))
                mAvailableBanks.Add(New BankInfo("250", Core.Resources.Bank_ArmSwissBank, "https://client.armswissbank.am/Internetbank/ImportService/ImportService.svc", "Bank/armswiss.gif"))
                mAvailableBanks.Add(New BankInfo("214", Core.Resources.Bank_Byblos, "https://online.byblosbankarmenia.am/InternetBank/ImportService/ImportService.svc", "Bank/byblos.gif"))
            End If
        End Sub
        Friend Sub New(ByVal code As String, ByVal name As String, ByVal bankURL As String, ByVal icon As String)
            BankName = name
            URL = bankURL
            BankCode = code
            Me.Icon = icon
            ' The Connection is created here and handed this instance, so every entry owns one
            ' Connection for its whole lifetime, exposed read-only through the Connection
            ' property.
            mConnection = New Connection(Me)
            LastLogin = ""
            Password = ""
        End Sub

        ''' <summary>
        ''' Returns the shared list itself rather than a copy, so a caller that adds or removes
        ''' items changes the registry seen by every other caller.
        ''' </summary>
        Friend Shared Function GetAllBanks() As List(Of BankInfo)
            Return mAvailableBanks
        End Function

        ''' <summary>
        ''' Linear search by string equality on BankCode. An unknown code gives Nothing, so callers
        ''' must check the result before using it.
        ''' </summary>
        Friend Shared Function GetInfo(ByVal code As String) As BankInfo
            For Each _BankInfo As BankInfo In mAvailableBanks
                If _BankInfo.BankCode = code Then
                    Return _BankInfo
                End If
            Next
            Return Nothing
        End Function
    End Class
End Namespace
