''' <summary>
''' Groups a material's storage, cost, account code and party reference. The constructor sets Cost
''' and PartyRow to -1 and sets the strings to empty.
''' </summary>
Public Class ListOfSelectedMaterialStorageCostAndSyntheticAcc
  Public MaterialID As Integer
  Public Storage As String
  Public Cost As Decimal
  Public AccCode As String
  Public PartyBase As Guid
  Public PartyRow As Integer
  Public Sub New()
    MaterialID = 0
    Storage = ""
    Cost = -1
    AccCode = ""
    PartyBase = Guid.Empty
    PartyRow = -1

  End Sub

End Class
