' Defines serializable exchange records for importing reference data, such as the chart of
' accounts, lookup lists, cash desks and fixed-asset settings, into a BusinessObjectsServer. Each
' importable class derives from ExchangeBase and overrides Import. Import first runs
' DoAttributeValidations over the validator attributes, then casts the server and hands the fields
' to one data provider. Most classes add a code and name pair to a code-caption provider chosen by
' a string key. ChartOfAccount instead fills and stores a SyntheticAccount, and EmployeeFeeHold is
' a plain data shape with no Import.
Imports System.Runtime.Serialization
Imports QuataVik.Core.Exchange

Namespace Exchange
    ''' <summary>
    ''' Carries one chart-of-accounts entry; Import copies it into a new SyntheticAccount and
    ''' persists it through Store.
    ''' </summary>
    <DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")>
    Public Class ChartOfAccount
        Inherits ExchangeBase

        ''' <summary>
        ''' The Order values fix the element sequence the data contract serializer reads and writes.
        ''' With IsRequired True, deserialization fails when that element is missing.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=0), StringValidator(12, True)>
        Public Property Acc As String = ""
        <DataMember(IsRequired:=True, Order:=1), StringValidator(255, True)>
        Public Property Name As String = ""
        <DataMember(IsRequired:=False, Order:=2), StringValidator(12)>
        Public Property ParentAcc As String = ""
        <DataMember(IsRequired:=True, Order:=3)>
        Public Property Leaf As Boolean
        <DataMember(IsRequired:=True, Order:=4), StringValidator(1, True)>
        Public Property Type As String = ""
        <DataMember(IsRequired:=True, Order:=5)>
        Public Property OffBalance As Boolean
        <DataMember(IsRequired:=True, Order:=6)>
        Public Property Ident As Boolean
        <DataMember(IsRequired:=True, Order:=7)>
        Public Property Analytic1 As Boolean
        <DataMember(IsRequired:=True, Order:=8)>
        Public Property Analytic2 As Boolean
        <DataMember(IsRequired:=False, Order:=9)>
        Public Property AvailableCurrencies As AvailableCurrencies
        <DataMember(IsRequired:=False, Order:=10)>
        Public Property Description As String = ""
        <DataMember(IsRequired:=False, Order:=11)>
        Public Property Extension As Xml.XmlNode()

        Public Overrides Sub Import(BOS As Core.BusinessObjectsServerBase, mode As Core.Exchange.ImportMode)
            ' Runs before any server access, so the attribute checks come before the account is
            ' built or stored.
            DoAttributeValidations()

            With CType(BOS, BusinessObjectsServer)
                Dim account = New SyntheticAccount(CType(BOS, BusinessObjectsServer))
                account.AccountCode = Acc
                account.Caption = Name
                account.ParentAcc = ParentAcc
                account.Leaf = Leaf
                account.Type = Type
                account.OffBalance = OffBalance
                account.Ident = Ident
                account.Analytic1 = Analytic1
                account.Analytic2 = Analytic2
                ' Empty or whitespace-only text leaves Description untouched. Text that is not
                ' valid Base64 makes FromBase64String throw a FormatException, so Store is never
                ' reached.
                If Not String.IsNullOrWhiteSpace(Description) Then
                    account.Description = Convert.FromBase64String(Description)
                End If
                If Me.AvailableCurrencies IsNot Nothing Then
                    ' Each currency is added in enumeration order; duplicates are passed through
                    ' to Currencies as given.
                    For Each v In Me.AvailableCurrencies
                        account.Currencies.Add(v)
                    Next
                End If
                If account.HasExtension Then
                    account.Extension.FromExchange(Extension, False)
                End If
                ' Persists the account only after every field, currency and extension is set, so
                ' the stored record reflects all of them.
                account.Store(Nothing)
                account = Nothing
            End With
        End Sub

    End Class

    ''' <summary>
    ''' Adds one standard-comment code and name pair to the code-caption list keyed "STDCOMM".
    ''' </summary>
    <DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")>
    Public Class StdCom
        Inherits ExchangeBase

        <DataMember(IsRequired:=True, Order:=0), StringValidator(3, True)>
        Public Property Code As String = ""
        <DataMember(IsRequired:=True, Order:=1), StringValidator(255, True)>
        Public Property Name As String = ""

        Public Overrides Sub Import(BOS As Core.BusinessObjectsServerBase, mode As Core.Exchange.ImportMode)
            DoAttributeValidations()

            With CType(BOS, BusinessObjectsServer)
                ' The provider key picks the target list; StdCom, Department, Position, Profession
                ' and Country differ only in this key and in their validator lengths.
                .Data().GetCodeCaptionPairsDataProvider("STDCOMM").Add(Code, Name)
            End With
        End Sub

    End Class

    ''' <summary>
    ''' Adds one department code and name to the list keyed "DEPARTMENTS".
    ''' </summary>
    <DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")>
    Public Class Department
        Inherits ExchangeBase

        <DataMember(IsRequired:=True, Order:=0), StringValidator(3, True)>
        Public Property Code As String = ""
        <DataMember(IsRequired:=True, Order:=1), StringValidator(50, True)>
        Public Property Name As String = ""

        Public Overrides Sub Import(BOS As Core.BusinessObjectsServerBase, mode As Core.Exchange.ImportMode)
            DoAttributeValidations()

            With CType(BOS, BusinessObjectsServer)
                .Data().GetCodeCaptionPairsDataProvider("DEPARTMENTS").Add(Code, Name)
            End With
        End Sub

    End Class

    ''' <summary>
    ''' Adds one position code and name to the list keyed "POSITIONS".
    ''' </summary>
    <DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")>
    Public Class Position
        Inherits ExchangeBase

        <DataMember(IsRequired:=True, Order:=0), StringValidator(3, True)>
        Public Property Code As String = ""
        <DataMember(IsRequired:=True, Order:=1), StringValidator(50, True)>
        Public Property Name As String = ""

        Public Overrides Sub Import(BOS As Core.BusinessObjectsServerBase, mode As Core.Exchange.ImportMode)
            DoAttributeValidations()

            With CType(BOS, BusinessObjectsServer)
                .Data().GetCodeCaptionPairsDataProvider("POSITIONS").Add(Code, Name)
            End With
        End Sub

    End Class

    ''' <summary>
    ''' Adds one profession code and name to the list keyed "PROFESSIONS". Its code validator allows
    ''' 4 rather than 3.
    ''' </summary>
    <DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")>
    Public Class Profession
        Inherits ExchangeBase

        <DataMember(IsRequired:=True, Order:=0), StringValidator(4, True)>
        Public Property Code As String = ""
        <DataMember(IsRequired:=True, Order:=1), StringValidator(50, True)>
        Public Property Name As String = ""

        Public Overrides Sub Import(BOS As Core.BusinessObjectsServerBase, mode As Core.Exchange.ImportMode)
            DoAttributeValidations()

            With CType(BOS, BusinessObjectsServer)
                .Data().GetCodeCaptionPairsDataProvider("PROFESSIONS").Add(Code, Name)
            End With
        End Sub

    End Class

    ''' <summary>
    ''' Adds one country code and name to the list keyed "COUNTRIES".
    ''' </summary>
    <DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")>
    Public Class Country
        Inherits ExchangeBase

        <DataMember(IsRequired:=True, Order:=0), StringValidator(3, True)>
        Public Property Code As String = ""
        <DataMember(IsRequired:=True, Order:=1), StringValidator(50, True)>
        Public Property Name As String = ""

        Public Overrides Sub Import(BOS As Core.BusinessObjectsServerBase, mode As Core.Exchange.ImportMode)
            DoAttributeValidations()

            With CType(BOS, BusinessObjectsServer)
                .Data().GetCodeCaptionPairsDataProvider("COUNTRIES").Add(Code, Name)
            End With
        End Sub

    End Class

    ''' <summary>
    ''' Describes one cash desk, written through the cashes data provider.
    ''' </summary>
    <DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")>
    Public Class CashDesk
        Inherits ExchangeBase

        <DataMember(IsRequired:=True, Order:=0), StringValidator(8, True)>
        Public Property Code As String = ""
        <DataMember(IsRequired:=True, Order:=1), StringValidator(50, True)>
        Public Property Name As String = ""
        <DataMember(IsRequired:=True, Order:=2), StringValidator(3, True)>
        Public Property CurrencyCode As String = ""
        <DataMember(IsRequired:=False, Order:=3), StringValidator(12)>
        Public Property SyntAcc As String = ""
        ''' <summary>
        ''' Optional, so a missing element leaves the Boolean default False.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=4)>
        Public Property IsDefault As Boolean
        <DataMember(IsRequired:=False, Order:=5), StringValidator(13)>
        Public Property NextNumIn As String = ""
        <DataMember(IsRequired:=False, Order:=6), StringValidator(13)>
        Public Property NextNumOut As String = ""

        Public Overrides Sub Import(BOS As Core.BusinessObjectsServerBase, mode As Core.Exchange.ImportMode)
            DoAttributeValidations()

            With CType(BOS, BusinessObjectsServer)
                ' Passes the seven imported fields in contract order, followed by seven empty
                ' strings for the remaining Add parameters this record does not carry.
                .Data().GetCashesDataProvider().Add(Code, Name, CurrencyCode, SyntAcc, IsDefault, NextNumIn, NextNumOut, "", "", "", "", "", "", "")
            End With
        End Sub

    End Class

    ''' <summary>
    ''' Describes one fixed-asset group with an optional depreciation percentage.
    ''' </summary>
    <DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")>
    Public Class FAGroup
        Inherits ExchangeBase

        <DataMember(IsRequired:=True, Order:=0), StringValidator(2, True)>
        Public Property Code As String = ""
        <DataMember(IsRequired:=True, Order:=1), StringValidator(50, True)>
        Public Property Name As String = ""
        ''' <summary>
        ''' Optional, so a missing element imports as 0.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=2), NumberValidator(6, 2)>
        Public Property DepPercent As Decimal

        Public Overrides Sub Import(BOS As Core.BusinessObjectsServerBase, mode As Core.Exchange.ImportMode)
            DoAttributeValidations()

            With CType(BOS, BusinessObjectsServer)
                .Data().GetFAGroupsDataProvider().Add(Code, Name, DepPercent)
            End With
        End Sub

    End Class

    ''' <summary>
    ''' Records an initial value for a fixed-asset group code in a given year.
    ''' </summary>
    <DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")>
    Public Class FAInitValue
        Inherits ExchangeBase

        <DataMember(IsRequired:=True, Order:=0), StringValidator(2, True)>
        Public Property Code As String = ""
        ''' <summary>
        ''' Required, so the element must be present even though the property starts at 0.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=1), NumberValidator(4, 0, True)>
        Public Property Year As Integer = 0
        ''' <summary>
        ''' Optional, so an absent value is added as 0.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=2), NumberValidator(16, 2)>
        Public Property InitialValue As Decimal = 0

        Public Overrides Sub Import(BOS As Core.BusinessObjectsServerBase, mode As Core.Exchange.ImportMode)
            DoAttributeValidations()

            With CType(BOS, BusinessObjectsServer)
                .Data().GetFAInitValuesDataProvider().Add(Code, Year, InitialValue)
            End With
        End Sub

    End Class

    ''' <summary>
    ''' Describes one locality. Because the DataMember attributes set no Name, the upper-case
    ''' property names are also the element names.
    ''' </summary>
    <DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")>
    Public Class Location
        Inherits ExchangeBase

        <DataMember(IsRequired:=True, Order:=0), StringValidator(7, True)>
        Public Property CODE As String = ""
        <DataMember(IsRequired:=True, Order:=1), StringValidator(50, True)>
        Public Property CAPTION As String = ""
        ''' <summary>
        ''' Optional, so a missing element passes an empty string to the locality provider.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=2), StringValidator(1)>
        Public Property TYPE As String = ""

        Public Overrides Sub Import(BOS As Core.BusinessObjectsServerBase, mode As Core.Exchange.ImportMode)
            DoAttributeValidations()

            With CType(BOS, BusinessObjectsServer)
                .Data().GetLocalityDataProvider().Add(CODE, CAPTION, TYPE)
            End With
        End Sub

    End Class

    ''' <summary>
    ''' Unlike the classes above, this one does not derive from ExchangeBase and has no Import, so
    ''' nothing in it writes to the server.
    ''' </summary>
    <DataContract(Namespace:="http://www.quatavik.am/Accountant/6.0")>
    Public Class EmployeeFeeHold
        ''' <summary>
        ''' Required in the contract; a DateValidator is attached, but no code here runs it.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=0), DateValidator()>
        Public Property OrderDate As Date
        <DataMember(IsRequired:=True, Order:=1), StringValidator(3, True)>
        Public Property Code As String = ""
        <DataMember(IsRequired:=True, Order:=2), StringValidator(50, True)>
        Public Property Caption As String = ""
        <DataMember(IsRequired:=False, Order:=3), NumberValidator(16, 2)>
        Public Property Summa As Decimal = 0
        <DataMember(IsRequired:=True, Order:=4)>
        Public Property IsDefault As Boolean

    End Class
End Namespace
