''' <summary>
''' Holds one inventory number's state as public fields: identity, last move date, department,
''' responsible employee ID, and synthetic account codes for the base and DefInc sets. The Fin, Tax
''' and DefInc groups each repeat a calculation date, remainders, a depreciation flag and a Short
''' useful-life remainder, and only Fin and Tax carry a LiqRem. Only the DefInc strings start as
''' empty strings; the other strings start as Nothing.
''' </summary>
Public Class FAInvNumState
  Public InvNumID As Integer
  Public InvNumCode As String
  Public InvNumCaption As String
  Public MoveLastDate As Date
  Public State As String
  Public Department As String
  Public EmplIDResp As Integer
  Public BalSyntAccount As String
  Public DepSyntAccount As String
  Public ExpSyntAccount As String
  Public DefIncBalSyntAccount As String = ""
  Public DefIncDepSyntAccount As String = ""
  Public DefIncExpSyntAccount As String = ""

  Public FinCalcLastDate As Date
  Public FinBalRem As Decimal
  Public FinDepRem As Decimal
  Public FinLiqRem As Decimal
  Public FinIsDepreciate As Boolean
  Public FinUslLifeRem As Short

  Public TaxCalcLastDate As Date
  Public TaxBalRem As Decimal
  Public TaxDepRem As Decimal
  Public TaxLiqRem As Decimal
  Public TaxIsDepreciate As Boolean
  Public TaxUslLifeRem As Short

  Public DefIncCalcLastDate As Date
  Public DefIncBalRem As Decimal = 0
  Public DefIncDepRem As Decimal = 0
  Public DefIncIsDepreciate As Boolean = False
  Public DefIncUslLifeRem As Short = 0

  Public AMTLastDate As Date
  Public FinFullDepRem As Decimal
  Public TaxFullDepRem As Decimal
  Public DefIncFullDepRem As Decimal = 0

End Class
