Imports QuataVik.Core

Namespace Integrity

  Partial Public Class CheckIntegrityProcessor

#Region "Salary"

    ''' <summary>
    ''' RunWGDocListsIntegrity must run before RunWEntriesIntegrity. It creates
    ''' DictForPreventDoubleSalaryDocISN, which the entries check reads and extends, so an ISN
    ''' already reported is not reported again. The HR check runs only when WgUseHRSystem is set.
    ''' </summary>
    Public Sub RunSalaryCheckIntegrity()

      ' Each step raises its own start event before it reports. An exception in any step leaves
      ' this method, and the steps after it do not run.
      RunEmployeeIntegrity()

      RunWFeesHoldsIntegrity()

      RunWGDocListsIntegrity()

      RunWEntriesIntegrity()

      ' The WgUseHRSystem parameter is read at this point on each run. When it is off, employees
      ' with entries but no WEMPLDEPHI row go unreported.
      If BOS.Params().WgUseHRSystem Then RunWEntriesForEmplDepHIIntegrity()

      RunEmptyWGDocsListIntegrity()

    End Sub

#Region "Salary - Employees"
    ''' <summary>
    ''' In these employee checks, a non-blank text with a blank resolved code means the text did not
    ''' match its directory.
    ''' </summary>
    Private Sub RunEmployeeIntegrity()

      ' Each employee row holds stored text fields next to their resolved codes. A check fires
      ' when the text is set but the resolved code is blank. ID document types are the one
      ' exception: they are checked against a directory loaded here.
      RaiseEvent IntegrityCheckStart(Resources.CheckEmployeesIntegrity)

      Dim ListOfWEmpl As List(Of DBCheckIntegrity.WEmployeesIntegrity) = DBCheckIntegrity.GetListOfWEmployeesIntegrity
      ' The ID document types are loaded once into a dictionary, so each employee costs one key
      ' lookup instead of a search.
      Dim ListOfIdDocTypes As List(Of Core.DirectoriesInner.CodeCaptionPairsRow) = BOS.Data().GetIDDocTypesDataProviderInnerDir.Execute(Nothing)

      Dim DictIdDoctypes As New Dictionary(Of String, String)
      For Each Item In ListOfIdDocTypes
        ' Dictionary.Add throws on a repeated key. A duplicate Code in the directory would end
        ' this check before any employee is examined.
        DictIdDoctypes.Add(Item.Code, Item.Caption)
      Next

      For Each Item As DBCheckIntegrity.WEmployeesIntegrity In ListOfWEmpl

        With Item
          If Not String.IsNullOrWhiteSpace(.Position) AndAlso String.IsNullOrWhiteSpace(.PosCode) Then
            ' Trim only tidies the text shown in the message. The blank tests themselves use
            ' IsNullOrWhiteSpace.
            RaiseEvent IntegrityError(Resources.CheckEmployeesIntegrity, String.Format(Resources.EmplPositCodeNotExist, .EmplCode, .Position.Trim))
          End If

          If Not String.IsNullOrWhiteSpace(.Profession) AndAlso String.IsNullOrWhiteSpace(.ProfCode) Then
            RaiseEvent IntegrityError(Resources.CheckEmployeesIntegrity, String.Format(Resources.EmplProfessionCodeNotExist, .EmplCode, .Profession.Trim))
          End If

          ' A blank sex is allowed, otherwise it must be "1" or "2". The contract type has no
          ' blank exemption and must be "1" or "2".
          If Not String.IsNullOrWhiteSpace(.Sex) AndAlso .Sex <> "2" AndAlso .Sex <> "1" Then
            RaiseEvent IntegrityError(Resources.CheckEmployeesIntegrity, String.Format(Resources.EmployeeSexIncorrect, .EmplCode, .Sex))
          End If

          ' Example: a contract of "3" or a blank contract is reported. Only the exact strings "1"
          ' and "2" pass.
          If .WgContract <> "1" AndAlso .WgContract <> "2" Then
            RaiseEvent IntegrityError(Resources.CheckEmployeesIntegrity, String.Format(Resources.EmployeeContractTypeIncorrect, .EmplCode, .WgContract))
          End If

          ' The dictionary uses the default string comparer and the value is not trimmed. A type
          ' code that differs in case or has extra spaces counts as unknown.
          If Not String.IsNullOrWhiteSpace(.IdDocType) AndAlso Not DictIdDoctypes.ContainsKey(.IdDocType) Then
            RaiseEvent IntegrityError(Resources.CheckEmployeesIntegrity, String.Format(Resources.EmployeeIdDocTypeIncorrect, .EmplCode, .IdDocType))
          End If

          ' A non-blank salary account with a blank resolved Acc does not exist. One that does
          ' exist must be a leaf.
          If Not String.IsNullOrWhiteSpace(.SalaryAcc) Then
            If String.IsNullOrWhiteSpace(.Acc) Then
              RaiseEvent IntegrityError(Resources.CheckEmployeesIntegrity, String.Format(Resources.EmployeeSalaryAccNotExist, .EmplCode, .SalaryAcc))
            ElseIf Not .Leaf Then
              RaiseEvent IntegrityError(Resources.CheckEmployeesIntegrity, String.Format(Resources.IncorrectAccInEmployee, .EmplCode, .SalaryAcc))
            End If
          End If


          ' Both address sets, 1 and 2, use the same region and commune messages. Only the text
          ' shown tells them apart.
          If Not String.IsNullOrWhiteSpace(.Region1) AndAlso String.IsNullOrWhiteSpace(.Reg1Code) Then
            RaiseEvent IntegrityError(Resources.CheckEmployeesIntegrity, String.Format(Resources.EmployeeRegionIncorrect, .EmplCode, .Region1))
          End If
          If Not String.IsNullOrWhiteSpace(.Commune1) AndAlso String.IsNullOrWhiteSpace(.Com1Code) Then
            RaiseEvent IntegrityError(Resources.CheckEmployeesIntegrity, String.Format(Resources.EmployeeCommuneIncorrect, .EmplCode, .Commune1))
          End If

          If Not String.IsNullOrWhiteSpace(.Region2) AndAlso String.IsNullOrWhiteSpace(.Reg2Code) Then
            RaiseEvent IntegrityError(Resources.CheckEmployeesIntegrity, String.Format(Resources.EmployeeRegionIncorrect, .EmplCode, .Region2))
          End If
          If Not String.IsNullOrWhiteSpace(.Commune2) AndAlso String.IsNullOrWhiteSpace(.Com2Code) Then
            RaiseEvent IntegrityError(Resources.CheckEmployeesIntegrity, String.Format(Resources.EmployeeCommuneIncorrect, .EmplCode, .Commune2))
          End If

          If Not String.IsNullOrWhiteSpace(.Locality) AndAlso String.IsNullOrWhiteSpace(.LocCode) Then
            RaiseEvent IntegrityError(Resources.CheckEmployeesIntegrity, String.Format(Resources.EmployeeLocalityIncorrect, .EmplCode, .Locality))
          End If

          If Not String.IsNullOrWhiteSpace(.Country) AndAlso String.IsNullOrWhiteSpace(.CountryCode) Then
            RaiseEvent IntegrityError(Resources.CheckEmployeesIntegrity, String.Format(Resources.EmployeeCountryIncorrect, .EmplCode, .Country))
          End If

          ' A partner ID other than -1 with a blank partner code points to a missing partner.
          If .PartID <> -1 AndAlso String.IsNullOrWhiteSpace(.PartCode) Then
            RaiseEvent IntegrityError(Resources.CheckEmployeesIntegrity, String.Format(Resources.EmployeePartNotExist, .EmplCode, .PartID))
          End If

        End With
      Next

    End Sub
#End Region
#Region "Salary - FeesHolds"
    ''' <summary>
    ''' For fee or hold accounts, Type "1" and "2" pick their own messages. Any other type gets the
    ''' system fee or hold wording.
    ''' </summary>
    Private Sub RunWFeesHoldsIntegrity()

      ' Each fee or hold row checks its tab code and its account. For the account, the Type
      ' decides which wording the message uses.
      RaiseEvent IntegrityCheckStart(Resources.CheckFeesHoldsIntegrity)

      Dim ListOfWFeesHolds As List(Of DBCheckIntegrity.WFeesHoldsIntegrity) = DBCheckIntegrity.GetListOfWFeesHoldsIntegrity

      For Each Item As DBCheckIntegrity.WFeesHoldsIntegrity In ListOfWFeesHolds
        With Item
          ' A blank Tabel next to a non-blank TabCode means the tab code did not resolve.
          If Not String.IsNullOrWhiteSpace(.TabCode) AndAlso String.IsNullOrWhiteSpace(.Tabel) Then
            RaiseEvent IntegrityError(Resources.CheckFeesHoldsIntegrity, String.Format(Resources.FeesHoldsTabcodeNotExist, .Code.Trim, .TabCode.Trim))
          End If

          If Not String.IsNullOrWhiteSpace(.AccCode) Then
            If String.IsNullOrWhiteSpace(.Acc) Then
              ' Type is trimmed before matching, so " 1" counts as type 1. Example: type "3", or
              ' any other value, gets the system fee/hold wording. Only type 1 also passes the
              ' expense-account label.
              Select Case .Type.Trim
                Case "1" : RaiseEvent IntegrityError(Resources.CheckFeesHoldsIntegrity, String.Format(Resources.FeeAccNotExist, .Code.Trim, Resources.ExpAcc, .AccCode.Trim))
                Case "2" : RaiseEvent IntegrityError(Resources.CheckFeesHoldsIntegrity, String.Format(Resources.HoldAccNotExist, .Code.Trim, .AccCode.Trim))
                Case Else : RaiseEvent IntegrityError(Resources.CheckFeesHoldsIntegrity, String.Format(Resources.SysFeeHoldAccNotExist, .Code.Trim, .AccCode.Trim))
              End Select
            ElseIf Not .Leaf Then
              Select Case .Type.Trim
                Case "1" : RaiseEvent IntegrityError(Resources.CheckFeesHoldsIntegrity, String.Format(Resources.IncorrectAccInFeeHold, .Code.Trim, Resources.ExpAcc, .AccCode.Trim))
                Case "2" : RaiseEvent IntegrityError(Resources.CheckFeesHoldsIntegrity, String.Format(Resources.HoldAccIsIncorrect, .Code.Trim, .AccCode.Trim))
                Case Else : RaiseEvent IntegrityError(Resources.CheckFeesHoldsIntegrity, String.Format(Resources.SysFeeHoldAccIsIncorrect, .Code.Trim, .AccCode.Trim))
              End Select
            End If
          End If

        End With
      Next

    End Sub
#End Region
#Region "Salary - Lists"
    ''' <summary>
    ''' Finds ISNs used in any of the four salary list tables that have no DOCUMENTS row. Each one
    ''' is recorded in the shared dictionary and reported. The query runs directly on
    ''' BOS.Connection.
    ''' </summary>
    Private Sub RunWGDocListsIntegrity()

      Dim fISN As Integer
      Dim ISN As Guid

      RaiseEvent IntegrityCheckStart(Resources.CheckWGListsIntegrity)

      ' This dictionary is recreated on each run. RunWEntriesIntegrity reads and adds to it
      ' afterwards.
      DictForPreventDoubleSalaryDocISN = New Dictionary(Of Guid, Guid)
      Using sCmd As New SqlClient.SqlCommand
        With sCmd
          .Connection = BOS.Connection
          ' The LEFT OUTER JOIN with "D.fISN IS NULL" keeps only the list ISNs that have no
          ' matching document.
          .CommandText =
            "SELECT L.fISN FROM ( " &
            "  SELECT fISN FROM WGDOCSLIST " &
            "  UNION " &
            "  SELECT fISN FROM WGAVERAGELIST " &
            "  UNION " &
            "  SELECT fISN FROM WGFACTPERIOD " &
            "  UNION " &
            "  SELECT fISN FROM WGINITAVG " &
            ") AS L LEFT OUTER JOIN DOCUMENTS AS D " &
            "  ON (L.fISN = D.fISN) " &
            "WHERE D.fISN IS NULL "

          Using sdr As SqlClient.SqlDataReader = .ExecuteReader
            With sdr
              ' The column ordinal is looked up once, before the loop, and reused for every row.
              fISN = .GetOrdinal("fISN")

              While .Read
                ISN = sdr.GetGuid(fISN)
                ' UNION gives one row per ISN, so Add does not meet a duplicate here.
                DictForPreventDoubleSalaryDocISN.Add(ISN, ISN)
                RaiseEvent IntegrityError(Resources.CheckWGListsIntegrity, String.Format(QuataVik.Core.Resources.DocumentISNNotExist, ISN.ToString))
              End While
            End With
          End Using
        End With
      End Using
    End Sub

#End Region
#Region "Salary - EmplDepHI"

    ''' <summary>
    ''' Reports employees who have salary entries but no row in WEMPLDEPHI. The grouping gives one
    ''' row per employee.
    ''' </summary>
    Private Sub RunWEntriesForEmplDepHIIntegrity()

      Dim fEMPLCODE As Integer
      ' The same formatted heading, with "WENTRIES" filled in, is used for the start event and for
      ' every error.
      RaiseEvent IntegrityCheckStart(String.Format(Resources.CheckHRIntegrity, "WENTRIES"))

      Using sCmd As New SqlClient.SqlCommand
        With sCmd
          .Connection = BOS.Connection
          ' The CTE reduces WENTRIES to one row per employee ID. The INNER JOIN with EMPLOYEES
          ' drops entries whose employee is not in EMPLOYEES, so those entries are never reported
          ' by this check.
          .CommandText =
            "WITH WENT AS " &
            "(" &
            "  SELECT fEMPLID " &
            "  FROM WENTRIES  " &
            "  GROUP BY fEMPLID " &
            ")  " &
            "SELECT WE.fEMPLID, E.fEMPLCODE " &
            "FROM WENT AS WE  " &
            "  INNER JOIN EMPLOYEES AS E ON WE.fEMPLID = E.fEMPLID " &
            "  LEFT JOIN WEMPLDEPHI AS DH " &
            "  ON (WE.fEMPLID = DH.fEMPLID) " &
            " WHERE DH.fEMPLID IS NULL "
          Using sdr As SqlClient.SqlDataReader = .ExecuteReader
            With sdr
              fEMPLCODE = .GetOrdinal("fEMPLCODE")

              While .Read
                RaiseEvent IntegrityError(String.Format(Resources.CheckHRIntegrity, "WENTRIES"), String.Format(Resources.CheckEmplDepHIIntegrity, .GetString(fEMPLCODE)))
              End While
            End With
          End Using
        End With
      End Using
    End Sub
#End Region
#Region "Salary - Entries"
    ''' <summary>
    ''' For each salary entry, this checks the tab code, the account and the correspondent account,
    ''' both partners, and the linked operation and base documents.
    ''' </summary>
    Private Sub RunWEntriesIntegrity()

      RaiseEvent IntegrityCheckStart(Resources.CheckWEntriesIntegrity)

      Dim ListOfWEntries As List(Of DBCheckIntegrity.WEntriesIntegrity) = DBCheckIntegrity.GetListOfWEntriesIntegrity

      For Each Item As DBCheckIntegrity.WEntriesIntegrity In ListOfWEntries
        With Item

          ' Entry messages identify the entry by year, month, employee and fee or hold code.
          If Not String.IsNullOrWhiteSpace(.TabCode) AndAlso String.IsNullOrWhiteSpace(.Tabel) Then
            RaiseEvent IntegrityError(Resources.CheckWEntriesIntegrity, String.Format(Resources.WEntriesTabcodeNotExist, .EntryDate.Year(), .EntryDate.Month(), .EmplCode, .FeeHold, .TabCode))
          End If

          ' Here Acc is the stored account and AccCode is its resolved form. A blank AccCode means
          ' not found, and that takes priority over the accumulate (non-leaf) message.
          If Not String.IsNullOrWhiteSpace(.Acc) Then
            If String.IsNullOrWhiteSpace(.AccCode) Then
              RaiseEvent IntegrityError(Resources.CheckWEntriesIntegrity, String.Format(Resources.WEntriesAccNotExist, .EntryDate.Year(), .EntryDate.Month(), .EmplCode, .FeeHold, .Acc))
            ElseIf Not .AccLeaf Then
              RaiseEvent IntegrityError(Resources.CheckWEntriesIntegrity, String.Format(Resources.WEntriesAccIsAccumulate, .EntryDate.Year(), .EntryDate.Month(), .EmplCode, .FeeHold, .Acc))
            End If
          End If

          If Not String.IsNullOrWhiteSpace(.AccCorr) Then
            If String.IsNullOrWhiteSpace(.AccCorrCode) Then
              RaiseEvent IntegrityError(Resources.CheckWEntriesIntegrity, String.Format(Resources.WEntriesAccNotExist, .EntryDate.Year(), .EntryDate.Month(), .EmplCode, .FeeHold, .AccCorr))
            ElseIf Not .AccCorrLeaf Then
              RaiseEvent IntegrityError(Resources.CheckWEntriesIntegrity, String.Format(Resources.WEntriesAccIsAccumulate, .EntryDate.Year(), .EntryDate.Month(), .EmplCode, .FeeHold, .AccCorr))
            End If
          End If

          ' A partner ID of -1 means no partner was given. Any other ID with a blank resolved code
          ' is reported, for the main partner and the correspondent partner alike.
          If .PartID <> -1 AndAlso String.IsNullOrWhiteSpace(.PartCode) Then
            RaiseEvent IntegrityError(Resources.CheckWEntriesIntegrity, String.Format(Resources.WEntriesPartNotExist, .EntryDate.Year(), .EntryDate.Month(), .EmplCode, .FeeHold, .PartID))
          End If

          If .PartIDCor <> -1 AndAlso String.IsNullOrWhiteSpace(.PartCodeCor) Then
            RaiseEvent IntegrityError(Resources.CheckWEntriesIntegrity, String.Format(Resources.WEntriesPartNotExist, .EntryDate.Year(), .EntryDate.Month(), .EmplCode, .FeeHold, .PartIDCor))
          End If

          ' Fee or hold codes in this list are exempt from the document checks below.
          If Not .FeeHold.Inlist({"900", "903", "904", "905", "911", "951", "906", "989"}) Then

            ' An empty ISN or Base means the linked document was not found. Each ISN is reported
            ' once across this check and the lists check.
            If .ISN = Guid.Empty AndAlso Not DictForPreventDoubleSalaryDocISN.ContainsKey(.OpISN) Then
              DictForPreventDoubleSalaryDocISN.Add(.OpISN, .OpISN)
              RaiseEvent IntegrityError(Resources.CheckWEntriesIntegrity, String.Format(Resources.WEntriesISNNotExist, .EntryDate.Year(), .EntryDate.Month(), .EmplCode, .FeeHold, .OpISN))
            End If

            If .Base = Guid.Empty AndAlso Not DictForPreventDoubleSalaryDocISN.ContainsKey(.BaseISN) Then
              DictForPreventDoubleSalaryDocISN.Add(.BaseISN, .BaseISN)
              RaiseEvent IntegrityError(Resources.CheckWEntriesIntegrity, String.Format(Resources.WEntriesISNNotExist, .EntryDate.Year(), .EntryDate.Month(), .EmplCode, .FeeHold, .BaseISN))
            End If
          End If

        End With
      Next

    End Sub
#End Region
#Region "Salary - EmptyWGDocsList"
    ''' <summary>
    ''' Each ISN returned is a salary document with an empty list. It is reported by its type, date
    ''' and number.
    ''' </summary>
    Private Sub RunEmptyWGDocsListIntegrity()

      ' Each message is just the document's type, date and number, as produced by
      ' GetDocumentDescription.
      RaiseEvent IntegrityCheckStart(Resources.EmptyWGDocsListIntegrity)

      Dim ListOfWGDocs As List(Of Guid) = DBCheckIntegrity.GetListOfEmptyWGDocsListIntegrity
      For Each ISN As Guid In ListOfWGDocs
        RaiseEvent IntegrityError(Resources.EmptyWGDocsListIntegrity, BOS.CS.GetDocumentDescription(ISN, DocumentDescriptionMode.TypeDateNum))
      Next

    End Sub
#End Region

#End Region

  End Class

End Namespace
