Namespace Reports
        ''' <summary>
        ''' Plain data holder with no behaviour. Each String property starts as an empty string and
        ''' each Decimal as zero, so a new row can be read or summed without Nothing checks until a
        ''' caller assigns Nothing.
        ''' </summary>
        Public Class QWTurnOversRow
                Property QWID As Integer
                Property QWCode As String = ""
                Property Caption As String = ""
                Property Unit As String = ""
                Property UnitBrief As String = ""
                Property Department As String = ""
                Property EmployeeID As Integer
                Property EmployeeCode As String = ""
                Property EmployeeName As String = ""
                Property MaterialGroup As String = ""
                Property QWAccCode As String = ""
                Property Description As String = ""
                Property MTExpMethod As String = ""
                ''' <summary>
                ''' Has no initializer, so it reads False until set.
                ''' </summary>
                Property DbCr As Boolean
                Property Op As String = ""
                ''' <summary>
                ''' The quantity and sum figures are separate stored values. The class keeps no link
                ''' between the debit, credit, net, start and end amounts, so whatever fills a row
                ''' must keep them consistent.
                ''' </summary>
                Property TurnOverDbQuantity As Decimal = 0
                Property TurnOverCrQuantity As Decimal = 0
                Property TurnOverDbSum As Decimal = 0
                Property TurnOverCrSum As Decimal = 0
                Property TurnOverQuantity As Decimal = 0
                Property TurnOverSum As Decimal = 0
                Property StartRemQuantity As Decimal = 0
                Property StartRemSum As Decimal = 0
                Property Cost As Decimal = 0
                Property EndRemQuantity As Decimal = 0
                Property EndRemSum As Decimal = 0
                ''' <summary>
                ''' Nullable, so it stays Nothing until assigned, whereas the Integer IDs default to
                ''' zero.
                ''' </summary>
                Property IncomeDate As DateTime?
                Property PartyPartID As Integer
                Property PartyPartCode As String = ""
                Property PartyPartCaption As String = ""
                Property DocNum As String = ""
                Property DocType As String = ""
                Property PartyCost As Decimal = 0
                Property PartyCostVAT As Decimal = 0
                Property PartyVAT As Boolean = False
                ''' <summary>
                ''' Reads Guid.Empty until assigned.
                ''' </summary>
                Property PartyBase As Guid
                Property PartyRow As Integer
        End Class

End Namespace
