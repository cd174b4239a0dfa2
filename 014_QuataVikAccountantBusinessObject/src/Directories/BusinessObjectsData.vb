' Reads location entries from the LOCATIONS table and adds new ones through a stored procedure.
' LocationDataProvider builds the query in MakeSQLCommand, filtered by the one-character type
' fixed at construction when that type is not blank. BeforeFillRows caches the column ordinals
' that ProcessDataReaderRow then uses for every row, so it must run first on the same reader. Each
' row becomes a LocationRow, which matches update keys by Code.
Imports QuataVik.Core
Imports System.Data.SqlClient

Namespace Directories

   Public Class LocationRow
      Implements IMatchedUpdateKey

      Public Property Code() As String = ""
      Public Property Caption() As String = ""
      Public Property Type() As String = ""

      ''' <summary>
      ''' Converts the key with CStr and compares it to Code, so an Integer key 12 matches Code
      ''' "12"; a key that CStr cannot convert throws.
      ''' </summary>
      Public Function Matched(Key As Object) As Boolean Implements IMatchedUpdateKey.Matched
         Return CStr(Key) = Code
      End Function
   End Class

   Public Class LocationDataProvider
      Inherits DataProviderBase(Of LocationRow, BusinessObjectsServer)
      ' Fields names
      Dim fCodeOrdinal As Integer
      Dim fCaptionOrdinal As Integer

      ''' <summary>
      ''' A blank or whitespace type leaves the query unfiltered, so every location is returned.
      ''' </summary>
      Private Type As String

      Friend Sub New(ByVal BOS As BusinessObjectsServer, ByVal sType As String)
         MyBase.New(BOS)
         Type = sType
      End Sub

      Protected Overrides Function MakeSQLCommand() As SqlCommand
         Dim cmd As New SqlCommand()
         With cmd
            .Connection = BOS.Connection()
            ' The trailing space lets the WHERE clause be appended directly.
            .CommandText = "SELECT fCODE, fCAPTION FROM LOCATIONS "
            If Not String.IsNullOrWhiteSpace(Type) Then
               .CommandText += "WHERE fTYPE = @Type"
               .Parameters.Add("@Type", SqlDbType.Char, 1).Value = Type
            End If

         End With

         Return cmd
      End Function

      ''' <summary>
      ''' Looks up the ordinals once per reader so that each row is read by index instead of by
      ''' column name.
      ''' </summary>
      Protected Overrides Sub BeforeFillRows(ByVal reader As SqlDataReader)
         With reader
            fCodeOrdinal = .GetOrdinal("fCODE")
            fCaptionOrdinal = .GetOrdinal("fCAPTION")
         End With
      End Sub

      Protected Overrides Sub ProcessDataReaderRow(ByVal reader As SqlDataReader)
         Dim row As New LocationRow
         ' GetString throws on a NULL value in either column.
         row.Code = reader.GetString(fCodeOrdinal)
         row.Caption = reader.GetString(fCaptionOrdinal)
         AddRow(row)
      End Sub

      ''' <summary>
      ''' Strips illegal characters from all three inputs, then calls asp_addLocation. The Type
      ''' parameter here shadows the provider's filter field. Only Status 2 is acted on: it raises
      ''' an ASException that names the duplicate code, and any other status returns normally.
      ''' </summary>
      Public Sub Add(Code As String, Caption As String, Type As String)
         Code = SettingsHelper.RemoveIllegalChars(Code)
         Caption = SettingsHelper.RemoveIllegalChars(Caption)
         Type = SettingsHelper.RemoveIllegalChars(Type)

         Using cmd As New SqlClient.SqlCommand
            With cmd
               .Connection = BOS.Connection()
               .CommandType = CommandType.StoredProcedure
               .CommandText = "asp_addLocation"

               With .Parameters
                  .Add("@CODE", SqlDbType.NVarChar, 7).Value = Code
                  .Add("@CAPTION", SqlDbType.NVarChar, 50).Value = Caption
                  .Add("@TYPE", SqlDbType.Char, 1).Value = Type

                  ' Read back after ExecuteNonQuery to detect the duplicate case.
                  .Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
               End With

               .ExecuteNonQuery()

               If CInt(.Parameters("@Status").Value) = 2 Then ' ՏԵՍԱԿԸ ԿԱՆ
                  Throw New ASException(
                     String.Format(QuataVik.Core.Resources.RowWithCodeAlreadyExists, Code, QuataVik.Accountant.BusinessObjects.Resources.Resources.Tabel))
               End If
            End With
         End Using
      End Sub

   End Class

End Namespace
