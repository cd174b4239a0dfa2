''' <summary>
''' Collects error messages into a two-column report of running number and message text, creating
''' the table lazily on the first AddError call. A row can carry a document GUID as its row info;
''' once any row does, View is enabled, and Edit is also enabled if operation access was granted at
''' construction. Edit and View open that GUID through the hosting environment. The Exception
''' overload adds the message the same way and, when CEIP participation is on, also records the
''' exception with the Gibraltar agent, except for three application exception types.
''' </summary>
Public Class EnumerateErrorsReportViewer
    Inherits AsReport
    Private iErrCount As Integer = 0
    Private mHeaderCaption As String
    Private mName As String
    Private isRowAdded As Boolean

    Private atLeastOneGUID As Boolean

    Public Sub New(HeaderCaption As String, name As String)
        'МАрш 2017 В связи с привязкой документооборота, доступ к системе обмена электронными документами разделен на "просмотр\изменение" и "администрирование"
        'поэтому для пользователей у которых только доступ просмотра, не показываем кнопку изменения 
        AllowRefresh = False
        mHeaderCaption = HeaderCaption
        mName = name
        isRowAdded = False
        atLeastOneGUID = False
        ' Access is checked once here, so a change in rights after construction does not affect
        ' AllowEdit.
        mAllowOperation = Settings.HostingEnvironment.CheckOperationAccess()
    End Sub

    Public Overrides Function Caption() As String
        Return mHeaderCaption
    End Function

    Private mAllowOperation As Boolean

    Public Overrides ReadOnly Property AllowEdit As Boolean
        Get
            Return atLeastOneGUID AndAlso mAllowOperation
        End Get
    End Property

    Public Overrides ReadOnly Property AllowView As Boolean
        Get
            Return atLeastOneGUID
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return mName
        End Get
    End Property

    Public Sub AddError(Message As String)
        ' Nothing for a Guid parameter is Guid.Empty, so this row gets no row info and does not
        ' enable View or Edit.
        AddError(Message, Nothing)
    End Sub

    Public Sub AddError(Message As String, ISN As Guid)
        ' The first call clears the panel and defines the table, so anything already on
        ' ReportPanel is discarded; later calls only append rows.
        If isRowAdded = False Then
            Dim RList As New List(Of AsRepColumn)
            Dim NumCollWidth As Short = 40
            Dim TextCollWidth As Short = 640
            RList.Add(New AsRepColumn(NumCollWidth))
            RList.Add(New AsRepColumn(TextCollWidth))
            isRowAdded = True
            With ReportPanel
                .ClearAll()
                .AddTableDefinition("MainTable", RList)
                .EvenOddStyle = True
            End With
        End If
        iErrCount += 1
        Dim RowList As New List(Of Object)
        RowList.Add(iErrCount)
        RowList.Add(Message)
        ' Guid.Empty counts as no document, so Nothing is stored as row info and Edit and View
        ' ignore that row.
        If ISN = Guid.Empty Then
            ReportPanel.AddTableRow("MainTable", RowList, Nothing)
        Else
            ReportPanel.AddTableRow("MainTable", RowList, ISN)
            atLeastOneGUID = True
        End If


    End Sub


    Public Sub AddError(ex As Exception, Optional ISN As Guid = Nothing, Optional sendToGibraltar As Boolean = True)
        AddError(ex.Message, ISN)

        If sendToGibraltar AndAlso Settings.IsParamParticipateCEIP() Then

            If TypeOf ex Is ASException Then
                'not send to gibraltar
            ElseIf TypeOf ex Is CancelDataPoviderException Then
                'not send to gibraltar
            ElseIf TypeOf ex Is DocumentPreviewException Then
                'not send to gibraltar
            Else
                Gibraltar.Agent.Log.RecordException(ex, "App.Errors", True)
            End If

        End If
    End Sub

    Public ReadOnly Property HasErrors() As Boolean
        Get
            ' Becomes True after the first AddError of any overload, because each one passes
            ' through the counter increment.
            Return iErrCount <> 0
        End Get
    End Property

    Public Overrides Sub Edit(RowInfo As Object)
        If RowInfo IsNot Nothing Then
            ' RowInfo is the GUID given to AddTableRow. Edit and View differ only in the third
            ' ShowDocument argument.
            Settings.HostingEnvironment.ShowDocument(DirectCast(RowInfo, Guid), 0, False, False, -1)
        End If
    End Sub

    Public Overrides Sub View(RowInfo As Object)
        If RowInfo IsNot Nothing Then
            Settings.HostingEnvironment.ShowDocument(DirectCast(RowInfo, Guid), 0, True, False, -1)
        End If
    End Sub

End Class
