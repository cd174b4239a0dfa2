' Supplies fixed lookup lists of codes and captions for a business-object server: synthetic
' account types, balance types, report currency modes, manager and chief accountant positions,
' marital status, imported bank document types, banking modes and VAT inclusion methods. Each
' concrete provider overrides FillData to build one new row per entry in code, takes its caption
' from a resource property, and hands it to AddRow. The two abstract providers work the other way
' round: once Rows has been filled, AfterFillRows turns those rows into a code-to-comment
' dictionary. Captions are read from resources each time a list is filled.
Imports QuataVik.Core
Imports QuataVik.Core.DirectoriesInner

Namespace DirectoriesInner
  Public MustInherit Class DocumentTypesPairsDataProvider
    Inherits DataProviderBase(Of DocumentTypesRow, BusinessObjectsServer)

    Friend Sub New(BOS As BusinessObjectsServer)
      MyBase.New(BOS)
    End Sub

    Public Overrides ReadOnly Property IsSSQLBased As Boolean
      Get
        Return False
      End Get
    End Property

    ''' <summary>
    ''' Returning True goes together with the AfterFillRows override below, which builds the
    ''' key/value dictionary that this flag turns on.
    ''' </summary>
    Public Overrides ReadOnly Property EnableKeyValuesDictionary As Boolean
      Get
        Return True
      End Get
    End Property

    Protected Overrides Sub AfterFillRows(callback As Core.RowProcessedCallback)
		  ' A fresh dictionary replaces any earlier one on every fill, so a reload never keeps
		  ' stale pairs. Dictionary.Add throws on a duplicate or Nothing key, so each row's fCode
		  ' must be unique and set.
		  mKeyValuesDict = New Dictionary(Of String, String)
		  ' Runs after the base has filled Rows; the callback is not used here, and an empty Rows
		  ' leaves an empty dictionary.
		  For Each item In Rows
			  mKeyValuesDict.Add(item.fCode, item.fComment)
		  Next
    End Sub
  End Class

  Public MustInherit Class DocumentStatesPairsDataProvider
    Inherits DataProviderBase(Of DocumentStatesRow, BusinessObjectsServer)

    Friend Sub New(BOS As BusinessObjectsServer)
      MyBase.New(BOS)
    End Sub

    Public Overrides ReadOnly Property IsSSQLBased As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overrides ReadOnly Property EnableKeyValuesDictionary As Boolean
      Get
        Return True
      End Get
    End Property

    Protected Overrides Sub AfterFillRows(callback As Core.RowProcessedCallback)
		  ' Same pattern as the document types provider: rebuilt on each fill and keyed by fCode,
		  ' which must be unique and not Nothing for Add to succeed.
		  mKeyValuesDict = New Dictionary(Of String, String)
		  For Each item In Rows
			  mKeyValuesDict.Add(item.fCode, item.fComment)
		  Next
    End Sub
  End Class

  Public Class SyntheticAccountsTypesDataProvider
    Inherits Core.DirectoriesInner.CodeCaptionPairsDataProvider

    ''' <summary>
    ''' Chosen once at construction and read on every fill: True gives the short captions, and False
    ''' (the default) gives the full ones.
    ''' </summary>
    Dim MybShowShortName As boolean
    Friend Sub New(BOS As BusinessObjectsServer, Optional bShowShortName As boolean  = false)
      MyBase.New(BOS)
      MybShowShortName = bShowShortName
        
    End Sub

    ''' <summary>
    ''' Adds the codes "1", "2" and "3" in that order; for example, with bShowShortName True, code
    ''' "2" gets SmallPasive rather than Passive.
    ''' </summary>
    Protected Overrides Sub FillData(callback As Core.RowProcessedCallback, ByRef TS() As Byte)
      Dim row As New CodeCaptionPairsRow
        
      row.Code = "1"
      row.Caption = If(MybShowShortName, Resources.Resources.SmallActive, Resources.Resources.Active)
      AddRow(row)
      ' Each entry gets its own instance. Reusing the first row would change it after AddRow if
      ' AddRow keeps the reference.
      row = New CodeCaptionPairsRow
      row.Code = "2"
      row.Caption = If(MybShowShortName, Resources.Resources.SmallPasive, Resources.Resources.Passive)

      AddRow(row)
      row = New CodeCaptionPairsRow
      row.Code = "3"
      row.Caption = If(MybShowShortName, Resources.Resources.SmallActPas, Resources.Resources.ActiveOrPassive)

      AddRow(row)
    End Sub
  End Class

  Public Class SyntheticAccountsBalanceTypesDataProvider
    Inherits fTypefCommentPairsDataProvider
       

    Friend Sub New(BOS As BusinessObjectsServer)
      MyBase.New(BOS)

    End Sub

    ''' <summary>
    ''' Balance type codes "1" to "3" are stored in fType, not in a Code field, and mean on-balance,
    ''' off-balance and both.
    ''' </summary>
    Protected Overrides Sub FillData(callback As Core.RowProcessedCallback, ByRef TS() As Byte)
      Dim row As New fTypefCommentPairsRow
  
      row.fType = "1"
      row.fComment = Resources.Resources.AccOnBalance
      AddRow(row)

      row = New fTypefCommentPairsRow
      row.fType = "2"
      row.fComment = Resources.Resources.AccOffBalance
      AddRow(row)

      row = New FTypefCommentPairsRow
      row.fType = "3"
      row.fComment = Resources.Resources.AccOnOffBalance

      AddRow(row)
    End Sub
  End Class
  Public Class ReportCurrsDataProvider
    Inherits fCodefCommentPairsDataProvider
       
    Friend Sub New(BOS As BusinessObjectsServer)
      MyBase.New(BOS)

    End Sub

    ''' <summary>
    ''' Codes "1", "2" and "3" stand for national currency only, foreign currency only, and both,
    ''' matching the resource names.
    ''' </summary>
    Protected Overrides Sub FillData(callback As Core.RowProcessedCallback, ByRef TS() As Byte)
      Dim row As New fCodefCommentPairsRow
  
      row.fCode = "1"
      row.fComment = Resources.Resources.NCOnly
      AddRow(row)

      row = New fCodefCommentPairsRow
      row.fCode = "2"
      row.fComment = Resources.Resources.FCOnly
      AddRow(row)

      row = New fCodefCommentPairsRow
      row.fCode = "3"
      row.fComment = Resources.Resources.NCAndFC

      AddRow(row)
    End Sub
  End Class
  Public Class ManagerPositionsDataProvider
    Inherits Core.DirectoriesInner.CodeCaptionPairsDataProvider
     
    Friend Sub New(BOS As BusinessObjectsServer)
      MyBase.New(BOS)

    End Sub

    ''' <summary>
    ''' Codes are two-digit strings "01" to "03", and the captions come from Core.Resources rather
    ''' than this project's Resources.
    ''' </summary>
    Protected Overrides Sub FillData(callback As Core.RowProcessedCallback, ByRef TS() As Byte)
      Dim row As New CodeCaptionPairsRow
  
      row.Code = "01"
      row.Caption = Core.Resources.ManagerPost1
      AddRow(row)

      row = New CodeCaptionPairsRow
      row.Code = "02"
      row.Caption = Core.Resources.ManagerPost2
      AddRow(row)

      row = New CodeCaptionPairsRow
      row.Code = "03"
      row.Caption = Core.Resources.ManagerPost3

      AddRow(row)
    End Sub
  End Class
    Public Class ChiefAccPositionsDataProvider
    Inherits Core.DirectoriesInner.CodeCaptionPairsDataProvider
     
    Friend Sub New(BOS As BusinessObjectsServer)
      MyBase.New(BOS)

    End Sub

    ''' <summary>
    ''' Uses codes "10" to "12", which do not overlap the manager position codes "01" to "03".
    ''' </summary>
    Protected Overrides Sub FillData(callback As Core.RowProcessedCallback, ByRef TS() As Byte)
      Dim row As New CodeCaptionPairsRow
  
      row.Code = "10"
      row.Caption = Core.Resources.ChAccPost1
      AddRow(row)

      row = New CodeCaptionPairsRow
      row.Code = "11"
      row.Caption = Core.Resources.ChAccPost2
      AddRow(row)

      row = New CodeCaptionPairsRow
      row.Code = "12"
      row.Caption = Core.Resources.ChAccPost3

      AddRow(row)
    End Sub
  End Class
  Public Class MaritalStatusDataProvider
    Inherits Core.DirectoriesInner.CodeCaptionPairsDataProvider

    Friend Sub New(BOS As BusinessObjectsServer)
      MyBase.New(BOS)

    End Sub

    ''' <summary>
    ''' Adds three fixed entries, "1" to "3", for married, not married and widowed.
    ''' </summary>
    Protected Overrides Sub FillData(callback As Core.RowProcessedCallback, ByRef TS() As Byte)
      Dim row As New CodeCaptionPairsRow

      row.Code = "1"
      row.Caption = Resources.Resources.Married
      AddRow(row)

      row = New CodeCaptionPairsRow
      row.Code = "2"
      row.Caption = Resources.Resources.NotMarried
      AddRow(row)

      row = New CodeCaptionPairsRow
      row.Code = "3"
      row.Caption = Resources.Resources.Widow

      AddRow(row)
    End Sub
  End Class
  Public Class CBImportedDocTypesDataProvider
    Inherits FTypefcommentPairsDataProvider

    Friend Sub New(BOS As BusinessObjectsServer)
      MyBase.New(BOS)

    End Sub

    ''' <summary>
    ''' Adds only two entries: document types inside and outside, as named by the CBDocInsideRA and
    ''' CBDocOutsideRA resources.
    ''' </summary>
    Protected Overrides Sub FillData(callback As Core.RowProcessedCallback, ByRef TS() As Byte)

      Dim row As New FTypefcommentPairsRow

      row.fType = "1"
      row.fComment = Core.Resources.CBDocInsideRA
      AddRow(row)
      row = New FTypefcommentPairsRow
      row.fType = "2"
      row.fComment = Core.Resources.CBDocOutsideRA
      AddRow(row)
    End Sub
  End Class

  Public Class BankingModesDataProvider
    Inherits fCodefCaptionPairsDataProvider

    Friend Sub New(BOS As BusinessObjectsServer)
      MyBase.New(BOS)

    End Sub

    Protected Overrides Sub FillData(callback As Core.RowProcessedCallback, ByRef TS() As Byte)

      Dim row As New fCodefCaptionPairsRow

      ' fCode is assigned numeric literals here, unlike the quoted string codes used by the other
      ' providers.
      row.fCode = 1
      row.fCaption = Core.Resources.InternetBank
      AddRow(row)
      row = New FCodefCaptionPairsRow
      row.fCode = 2
      row.fCaption = Core.Resources.ClientBank
      AddRow(row)
    End Sub
  End Class

  Public Class VATInclusionMethodsDataProvider
    Inherits Core.DirectoriesInner.CodeCaptionPairsDataProvider
        ''' <summary>
        ''' This constructor is Public, while the other providers use Friend, so it can be created
        ''' from outside this assembly.
        ''' </summary>
        Public Sub New(ByVal BOS As BusinessObjectsServer)
            MyBase.New(BOS)
        End Sub

        Protected Overrides Sub FillData(ByVal callback As Core.RowProcessedCallback, ByRef TS As Byte())
      Dim row As CodeCaptionPairsRow

      row = New CodeCaptionPairsRow
      ' The codes are taken from VATInclusionMethods members instead of literals, so the list
      ' follows that type's values.
      row.Code = VATInclusionMethods.NotInVATTurn
      row.Caption = Resources.Resources.VATInclusionMethodNotIncludeInVATTurn
      MyBase.AddRow(row)

      row = New CodeCaptionPairsRow
      row.Code = VATInclusionMethods.InVATTurn
      row.Caption = Resources.Resources.VATInclusionMethodIncludeInVATTurn
      MyBase.AddRow(row)

        End Sub
    End Class
end namespace
