' Loads the HR operations journal into HROperationsJournalRow objects. Both a full load and a
' keyed refresh build their command through InnerMakeUpdatedSQLCommand, which passes the public
' filter properties to BOS.CS.CreateRSForHROperationsJournal. BeforeFillRows looks up every column
' position once per result set, and ProcessDataReaderRow relies on those cached ordinals for each
' row, so the two must run in that order. Rows can also be limited to a list of employee IDs given
' to the constructor; that list is checked on the client as rows are read.
Imports System.Data.SqlClient
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core

Namespace Reports
    Public Class HROperationsJournalDataProvider
        Inherits UpdatableDataProviderBase(Of HROperationsJournalRow, BusinessObjectsServer)

        Public Property DateBegin As Date?

        Public Property DateEnd As Date?

        Public Property DocType As String = ""

        Public Property EmplID As Integer = -1

        Public Property Department As String = ""

        Public Property Position As String = ""

        Public Property DocISN As Guid = Guid.Empty

        Private fISNOrdinal As Integer
        Private fDateOrdinal As Integer
        Private fDepHIDateOrdinal As Integer
        Private fPosHIDateOrdinal As Integer
        Private fDocNumOrdinal As Integer
        Private fDocTypeOrdinal As Integer
        Private fEmplCodeOrdinal As Integer
        Private fEmplIDOrdinal As Integer
        Private fEmplCaptionOrdinal As Integer
        Private fDepartmentOrdinal As Integer
        Private fDepartmentCaptionOrdinal As Integer
        Private fPositionOrdinal As Integer
        Private fPositionCaptionOrdinal As Integer
        Private fFeeHoldCaptionOrdinal As Integer
        Private fFeeHoldCodeOrdinal As Integer
        Private fSummOrdinal As Integer
        Private fCommentOrdinal As Integer

        Dim IsForSelectedEmployees As Boolean = False

        Dim ListOfSelectedEmployeesID As List(Of Integer)


        ''' <summary>
        ''' A Nothing SelectedRows turns the employee filter off. A non-Nothing but empty list turns
        ''' it on and matches nothing, so every row is skipped. The list is kept by reference, not
        ''' copied, so later changes made by the caller change which rows pass.
        ''' </summary>
        Friend Sub New(BOS As BusinessObjectsServer, Optional OnlyForTAccount As Boolean = False, Optional SelectedRows As List(Of Integer) = Nothing)
            MyBase.New(BOS)
            LockMode = LockReplacmentMode.RepeatableRead

            ListOfSelectedEmployeesID = SelectedRows
            IsForSelectedEmployees = (SelectedRows IsNot Nothing)
        End Sub


        Protected Overrides Function MakeSQLCommand() As SqlCommand
            Return InnerMakeUpdatedSQLCommand(Nothing)
        End Function

        Protected Overrides Function MakeUpdatedSQLCommand(ByVal key As Object) As SqlCommand
            Return InnerMakeUpdatedSQLCommand(key)
        End Function

        ''' <summary>
        ''' If there is no explicit key and DocISN is set, DocISN becomes the key, so even a full
        ''' load is narrowed to that one document. A key passed by a keyed refresh always takes
        ''' precedence over DocISN.
        ''' </summary>
        Private Function InnerMakeUpdatedSQLCommand(Optional Key As Object = Nothing) As SqlCommand

            If Key Is Nothing AndAlso DocISN <> Guid.Empty Then
                Key = DocISN
            End If

            Return BOS.CS.CreateRSForHROperationsJournal(DateBegin, DateEnd, EmplID, Department, Position,
                                    DocType, Key)

        End Function

        ''' <summary>
        ''' GetOrdinal throws IndexOutOfRangeException when a named column is missing. Any change to
        ''' the result set's column names must therefore be made here as well.
        ''' </summary>
        Protected Overrides Sub BeforeFillRows(ByVal Reader As SqlClient.SqlDataReader)
            With Reader
                fDateOrdinal = .GetOrdinal("fDATE")
                fDepHIDateOrdinal = .GetOrdinal("DEPHIDATE")
                fPosHIDateOrdinal = .GetOrdinal("POSHIDATE")
                fDocNumOrdinal = .GetOrdinal("fDOCNUM")
                fISNOrdinal = .GetOrdinal("fISN")
                fDocTypeOrdinal = .GetOrdinal("fDOCTYPE")
                fEmplIDOrdinal = .GetOrdinal("fEMPLIDRESPIN")
                fEmplCodeOrdinal = .GetOrdinal("EMPLCODE")
                fEmplCaptionOrdinal = .GetOrdinal("EMPLNAME")
                fDepartmentOrdinal = .GetOrdinal("fDEPARTMENT")
                fDepartmentCaptionOrdinal = .GetOrdinal("fDCAPTION")
                fPositionOrdinal = .GetOrdinal("fPOSITION")
                fPositionCaptionOrdinal = .GetOrdinal("fPCAPTION")
                fFeeHoldCodeOrdinal = .GetOrdinal("fFEEHOLD")
                fFeeHoldCaptionOrdinal = .GetOrdinal("FHCAPTION")
                fSummOrdinal = .GetOrdinal("fSUMMA")
                fCommentOrdinal = .GetOrdinal("fCOMMENT")
            End With
        End Sub

        Protected Overrides Sub ProcessDataReaderRow(ByVal Reader As SqlClient.SqlDataReader)

            ' The employee filter runs on the rows as they are read, not in the query. Each row
            ' scans the list, so the cost grows with the list size.
            Dim RowIsSkipped As Boolean = False
            If IsForSelectedEmployees Then
                Dim tmpEmplID = Reader.GetInt32(fEmplIDOrdinal)
                RowIsSkipped = True
                For Each ii In ListOfSelectedEmployeesID
                    If (ii = tmpEmplID) Then
                        RowIsSkipped = False
                        Exit For
                    End If
                Next
            End If

            If (RowIsSkipped) Then
                Return
            End If

            Dim tmpRow As New HROperationsJournalRow
            With tmpRow

                ' The row date is chosen by priority: the position history date, then the
                ' department history date, then the document date. For example, if POSHIDATE is
                ' NULL and DEPHIDATE has a value, DEPHIDATE is used. Only fDATE is read with no
                ' NULL check.
                If Not Reader.IsDBNull(fPosHIDateOrdinal) Then
                    .Date = Reader.GetDateTime(fPosHIDateOrdinal)
                ElseIf Not Reader.IsDBNull(fDepHIDateOrdinal) Then
                    .Date = Reader.GetDateTime(fDepHIDateOrdinal)
                Else
                    .Date = Reader.GetDateTime(fDateOrdinal)
                End If
                ' These typed reads throw SqlNullValueException on a NULL value. Only the two
                ' history dates are checked for NULL, so the remaining columns must never be NULL
                ' in the result set.
                .DocNum = Reader.GetString(fDocNumOrdinal)
                .Base = Reader.GetGuid(fISNOrdinal)
                ' The raw byte is kept in fDocType, and DocType receives its decoded text.
                .fDocType = Reader.GetByte(fDocTypeOrdinal)
                .DocType = DecodeDocType(.fDocType, False)
                .EmplID = Reader.GetInt32(fEmplIDOrdinal)
                .EmplCode = Reader.GetString(fEmplCodeOrdinal)
                .EmplCaption = Reader.GetString(fEmplCaptionOrdinal)
                .Department = Reader.GetString(fDepartmentOrdinal)
                .DepartmentCaption = Reader.GetString(fDepartmentCaptionOrdinal)
                .Position = Reader.GetString(fPositionOrdinal)
                .PositionCaption = Reader.GetString(fPositionCaptionOrdinal)
                .FHCode = Reader.GetString(fFeeHoldCodeOrdinal)
                .FHCaption = Reader.GetString(fFeeHoldCaptionOrdinal)
                .Summ = Reader.GetDecimal(fSummOrdinal)
                .Comment = Reader.GetString(fCommentOrdinal)
            End With
            AddRow(tmpRow)
        End Sub

    End Class
End Namespace
