' Holds one currency rate record exchanged with a web service through data contract serialization,
' and tells listeners when any of its values change. Each Friend property wraps a private backing
' field. Its setter stores a new value only when it differs from the current one, then calls
' RaisePropertyChanged with the property's name. ExtensionData keeps incoming members that the
' contract does not declare, so they survive a round trip. Attributes set which members are
' required, which can be left out, and the order they are written in.
Option Strict Off
Option Explicit On


Namespace RatesGE

    <System.Serializable(),
     System.Diagnostics.DebuggerStepThrough(),
     System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0"),
     System.Runtime.Serialization.DataContractAttribute(Name:="CurrencyRate", Namespace:="http://www.nbg.ge/")>
    Friend Class CurrencyRate
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' Kept out of formatter-based serialization; unknown contract members travel only through
        ''' ExtensionData.
        ''' </summary>
        <System.NonSerialized()>
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject

        ''' <summary>
        ''' OptionalField lets formatter-based streams that lack this field still deserialize; only
        ''' Code and Name are marked this way.
        ''' </summary>
        <System.Runtime.Serialization.OptionalField()>
        Private CodeField As String

        Private QuantityField As Integer

        Private RateField As Decimal

        <System.Runtime.Serialization.OptionalField()>
        Private NameField As String

        Private DiffField As Decimal

        Private DateField As Date

        Private ValidFromDateField As Date

        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set(value As System.Runtime.Serialization.ExtensionDataObject)
                Me.extensionDataField = value
            End Set
        End Property

        ''' <summary>
        ''' With EmitDefaultValue False, a Nothing Code is left out of the output instead of being
        ''' written as nil.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=False)>
        Friend Property Code() As String
            Get
                Return Me.CodeField
            End Get
            Set(value As String)
                ' Strings are compared by reference, so an equal-text but different instance still
                ' counts as a change and raises the event.
                If (Object.ReferenceEquals(Me.CodeField, value) <> True) Then
                    Me.CodeField = value
                    Me.RaisePropertyChanged("Code")
                End If
            End Set
        End Property

        ''' <summary>
        ''' IsRequired makes deserialization fail when Quantity is absent, and the value is written
        ''' even when it is zero.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=True)>
        Friend Property Quantity() As Integer
            Get
                Return Me.QuantityField
            End Get
            Set(value As Integer)
                ' Integer values are compared by value, so assigning the same number raises no
                ' event.
                If (Me.QuantityField.Equals(value) <> True) Then
                    Me.QuantityField = value
                    Me.RaisePropertyChanged("Quantity")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=True)>
        Friend Property Rate() As Decimal
            Get
                Return Me.RateField
            End Get
            Set(value As Decimal)
                ' Decimal equality ignores scale: assigning 1.00 over 1.0 counts as unchanged, so
                ' the stored scale stays 1.0 and no event fires.
                If (Me.RateField.Equals(value) <> True) Then
                    Me.RateField = value
                    Me.RaisePropertyChanged("Rate")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The members without an Order (Code, Quantity, Rate) are written first, alphabetically,
        ''' then Name (3), Diff (4), Date (5) and ValidFromDate (6).
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=False, Order:=3)>
        Friend Property Name() As String
            Get
                Return Me.NameField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.NameField, value) <> True) Then
                    Me.NameField = value
                    Me.RaisePropertyChanged("Name")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=4)>
        Friend Property Diff() As Decimal
            Get
                Return Me.DiffField
            End Get
            Set(value As Decimal)
                If (Me.DiffField.Equals(value) <> True) Then
                    Me.DiffField = value
                    Me.RaisePropertyChanged("Diff")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=5)>
        Friend Property [Date]() As Date
            Get
                Return Me.DateField
            End Get
            Set(value As Date)
                ' DateTime equality compares ticks only, so a value that differs just in Kind is
                ' treated as unchanged.
                If (Me.DateField.Equals(value) <> True) Then
                    Me.DateField = value
                    Me.RaisePropertyChanged("Date")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=6)>
        Friend Property ValidFromDate() As Date
            Get
                Return Me.ValidFromDateField
            End Get
            Set(value As Date)
                If (Me.ValidFromDateField.Equals(value) <> True) Then
                    Me.ValidFromDateField = value
                    Me.RaisePropertyChanged("ValidFromDate")
                End If
            End Set
        End Property

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Protected so derived classes can raise the event too; with no handlers attached,
        ''' RaiseEvent does nothing.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub

    End Class

End Namespace
