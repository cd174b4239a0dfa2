' Collects a name and comment for a new database and creates it when the user confirms. Invoke
' builds the two editors, prefills them and shows the dialog modally. The WindowValidation handler
' rejects a name that already exists, runs the progress window that does the actual creation, and
' marks validation as failed if that window reports False. dbManager is only assigned in Invoke
' and the handler reads it, so Invoke must run before validation.
Imports System.Windows
Imports QuataVik.Core.DBManagement
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Validation

Public Class CreateFirstDatabaseDialog
    Inherits DialogWindow
    Dim TEName As TextEditExt
    Dim TEComment As TextEditExt
    Dim dbManager As DBManagerBase

    Public Sub New()
        MyBase.New(Nothing)
    End Sub

    Public Overloads Function Invoke(DefaultDB As String, VersionNumber As String) As Boolean?
        Me.Owner = Settings.HostingEnvironment()
        Me.Caption = Core.Resources.CreateDatabase
        TEName = AddStringControl("Name", Core.Resources.Name, 20, True, False)
        AddHandler TEName.LostFocus, AddressOf RemoveSpacesLostFocus
        AddHandler TEName.EditValueChanged, AddressOf CommonEventHandlers.TrimEditValueChanged
        TEComment = AddStringControl("Comment", Core.Resources.Comment, 50, True, False)
        dbManager = Settings.HostingEnvironment.BOS.DBManager
        ' If the default name is taken, the version is appended, e.g. "Main" and "2" give "Main2";
        ' the comment then defaults to that name plus the resource word.
        If dbManager.ExistDB(DefaultDB, "") Then
            TEName.Text = DefaultDB & VersionNumber
        Else
            TEName.Text = DefaultDB
        End If
        TEComment.Text = TEName.Text & " " & Core.Resources.Database
        Invoke = MyBase.ShowDialog()
    End Function

    Private Sub RemoveSpacesLostFocus(sender As Object, e As RoutedEventArgs)
        If e.Source IsNot Nothing Then
            Dim FocusedEdit As TextEdit
            FocusedEdit = e.Source
            ' Removes every plain space, e.g. "My DB" becomes "MyDB"; tabs and other whitespace
            ' stay.
            If InStr(FocusedEdit.Text, Space(1)) > 0 Then FocusedEdit.Text = Replace(FocusedEdit.Text, Space(1), "")
        End If
    End Sub

    Private Sub CreateFirstDatabaseDialog_WindowValidation(window As DialogWindow, args As DialogWindowValidationArgs) Handles Me.WindowValidation
        Dim DBName As String = TEName.Text
        ' The name is checked again here because the user may have edited the prefilled value.
        If dbManager.ExistDB(DBName, "") Then Throw New ASException(String.Format(Core.Resources.DatabaseAlreadyExists, DBName))
        Dim Dialog As New CreateFirstDatabaseProgressWindow(Me, DBName, TEComment.Text.Trim)
        Dim dialogResult As Boolean? = Dialog.ShowDialog
        ' A False result from the progress window marks this validation as failed.
        If Not (dialogResult = True) Then
            args.isValid = False
        End If
    End Sub
End Class
