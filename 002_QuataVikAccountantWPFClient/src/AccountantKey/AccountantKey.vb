' Wraps a hardware key device object and keeps it open through a reference count, so that only the
' first FindUnit opens the unit and only the matching last ReleaseUnit closes it. The constructor
' sets the key's product id, choosing between two constants by the public-sector setting, and sets
' module number 0 and shared mode. It then calls FindUnit, so every new instance already holds one
' reference. Version and licence values are read from fixed memory addresses on the key, and both
' version checks compare against VersionId.
#Region " Imports "

Imports QuataVik.Core
Imports System.Windows

#End Region

Namespace AccountantKey

Public Class AccountantKey
#Region " Data "

	'CONSTANTS
	Private Const ProductId As Ushort = CType(203, UShort)
	Private Const PSProductId As UShort = 303
	Private Const VersionId As Ushort = CType(7016, UShort)
	Private Const RockeyOpenModuleNo As Ushort = CType(0, UShort)
	Private Const AddressCurVersionId As Ushort = CType(536, UShort)
	Private Const AddressLicence As UShort = CType(508, UShort)

	''' <summary>
	''' Number of FindUnit calls not yet matched by ReleaseUnit; the device is opened on the move
	''' from 0 to 1 and released on the move from 1 to 0, so calls must be paired.
	''' </summary>
	Private mCounter As UShort = CType(0, UShort)
	Private mHardwareKey As NetRockey4NDKey

#End Region
#Region " Constructor "

	Public Sub New()
		mHardwareKey = New NetRockey4NDKey
		mHardwareKey.ProductId = If(Core.SettingsHelper.IsPublicSector, PSProductId, ProductId)
		mHardwareKey.ModuleNo = RockeyOpenModuleNo
		mHardwareKey.SharedMode = SharedMode()

		FindUnit()
	End Sub

#End Region
#Region " Public functions "

	Public Sub FindUnit()
		mCounter += CType(1, UShort)
		If mCounter = CType(1, UShort) Then
			mHardwareKey.FindUnit()
		End If
	End Sub

	Public Sub ReleaseUnit()
		mCounter -= CType(1, UShort)
		If mCounter = CType(0, UShort) Then
			mHardwareKey.ReleaseUnit()
		End If
	End Sub

#End Region
#Region " Properties "

	Public ReadOnly Property SerialNumber() As String
		Get
			Dim serial As String = mHardwareKey.SerialNumber
			Return serial
		End Get
	End Property

	Public ReadOnly Property PublicKey() As UShort
		Get
			Dim key As UShort = mHardwareKey.ProductId
			Return key
		End Get
	End Property

	Public ReadOnly Property ServerName() As String
		Get
			Dim server As String = mHardwareKey.ServerName
			Return server
		End Get
	End Property

	Public ReadOnly Property Curversion() As UInt32
		Get
			Dim version As UInt32 = mHardwareKey.ReadMemory(AddressCurVersionId)
			Return version
		End Get
	End Property

	Public ReadOnly Property VersionIsValid() As Boolean
		Get
			' Example: if the key's memory at AddressCurVersionId holds 7016 or more the version
			' is valid, and 7015 is not.
			Return CInt(Curversion) >= VersionId
		End Get
	End Property

	Public Function LicenseIsValid(ByVal License As String) As Boolean
		' The license text must be an integer string, since Integer.Parse throws otherwise; "7020"
		' gives True and "7000" gives False.
		Return Integer.Parse(License) >= VersionId
	End Function

	Public Function Ping() As Boolean
		Return mHardwareKey.Ping()
	End Function

	Public Function Licence() As UInt32
		Return mHardwareKey.ReadMemory(AddressLicence)
	End Function

	Private Function SharedMode() As Boolean
		' Counts processes with this process's name in the current session, this one included, so
		' a count above 1 means another instance shares the session and the key is opened in
		' shared mode.
		Return (From row As Process In System.Diagnostics.Process.GetProcessesByName(System.Diagnostics.Process.GetCurrentProcess.ProcessName) Where row.SessionId = System.Diagnostics.Process.GetCurrentProcess.SessionId).
			Select(Function(row) row.SessionId).Count > 1
	End Function

#End Region
End Class
End Namespace
