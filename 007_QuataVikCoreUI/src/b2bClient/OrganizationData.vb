' Shows a modal dialog for reviewing and editing an organization's b2b actor record, then saves
' the edits when the dialog validates. EditActorInfoCombine loads the record, either through a
' supplied function or a b2b client, and builds the editors. EditValidation later copies the
' editor values back into that same record and stores it, either through a supplied action or the
' client. Both methods share the record, editors and store action through Shared fields, so only
' one such dialog's state exists at a time, and each new call replaces it. MapButtonClick lets the
' user pick coordinates on a map window owned by the dialog.
Imports QuataVik.b2b
Imports QuataVik.Core.UI.b2bclient
Imports DevExpress.Xpf
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Map
Imports System.Windows
Imports System.Windows.Controls

Namespace b2bClient
Public Class OrganizationData

    Private Shared dialog As DialogWindow

    Private Shared CE_Latitude As PopupCalcEditExt
    Private Shared CE_Longitude As PopupCalcEditExt
    Private Shared TE_Phone As TextEditExt
    Private Shared TE_eMail As TextEditExt
    Private Shared TE_WebSite As TextEditExt
    Private Shared TE_Description As TextEditExt

    Private Shared ActorCombined As ActorCombined

    Private Shared myLogo As ImageEdit

    ''' <summary>
    ''' Nothing means EditValidation saves through a b2b client instead of a caller-supplied action.
    ''' </summary>
    Private Shared mStoreActorCombinedAction As Action(Of ActorCombined)

    ''' <summary>
    ''' Loads the actor and shows the dialog, returning only after it closes. If the actor is
    ''' missing, authentication fails or no valid id can be resolved, a message box may be shown, or
    ''' no dialog appears at all.
    ''' </summary>
    Public Shared Sub EditActorInfoCombine(Optional outerActorId As Integer = 0, Optional ByVal GetActorCombinedFunc As Func(Of Integer, ActorCombined) = Nothing, Optional StoreActorCombinedAction As Action(Of QuataVik.b2b.ActorCombined) = Nothing)
        ' Assigned before any early exit, so a previous call's store action is replaced even when
        ' this call shows no dialog.
        mStoreActorCombinedAction = StoreActorCombinedAction
        Dim id As Integer = outerActorId
        ' For example, outerActorId 0 with a configured B2BActorId of 15 loads actor 15, while a
        ' configured 0 or negative id exits on the next check.
        If id = 0 Then id = Settings.HostingEnvironment.BOS.CoreParams.B2BActorId

        If id <= 0 Then Exit Sub

        ' MarketPlace skips the authentication step; every other system type must complete it or no
        ' dialog is shown.
        If SettingsHelper.SystemType <> SystemTypes.MarketPlace AndAlso Settings.Ensureb2bAuthenticationCompleted() = False Then Exit Sub

        If GetActorCombinedFunc Is Nothing Then
            ' The authentication provider is set before the fetch, and the client is disposed
            ' right after it.
            Using cl = Settings.HostingEnvironment.BOS.CreateB2BClient
                cl.AuthenticationProvider = Settings.HostingEnvironment.BOS
                ActorCombined = cl.GetActorCombined(id)
            End Using
        Else
            ActorCombined = GetActorCombinedFunc.Invoke(id)
        End If

        ' A returned record with a non-positive Id is treated the same as no record.
        If ActorCombined Is Nothing OrElse (ActorCombined IsNot Nothing AndAlso ActorCombined.Id <= 0) Then
            MessageBox.Show(Resources.OrganizationDataOnB2BNotExist, Resources.SendDataTob2b)
            Exit Sub
        End If

        dialog = New DialogWindow
        With dialog
            .Caption = Resources.ActorInfoCombineInb2b
            If SettingsHelper.SystemType = SystemTypes.MarketPlace Then
                .HelpId = "b2bOrganizationData"
            End If
            Dim TabControl_01 As DevExpress.Xpf.Core.DXTabControl = .AddTabControl(Nothing)

            Dim Group_01 As LayoutControl.LayoutGroup = .AddTabedGroup(TabControl_01, Resources.General)

            Dim Group_LabelPosition As LayoutControl.LayoutGroup = .AddHorizontalLayoutGroup(Group_01, LayoutControl.LayoutGroupView.Group, "")

            Dim Column_01 As LayoutControl.LayoutGroup = .AddVerticalLayoutGroup(Group_LabelPosition, LayoutControl.LayoutGroupView.Group, "")

            ' Name and tax code are display-only, and EditValidation never writes them back.
            Dim TE_Name As TextEditExt = .AddStringControl(Column_01, "CompanyName", Resources.Name, 32, True, False)
            TE_Name.IsReadOnly = True
            TE_Name.EditValue = ActorCombined.Name

            Dim BE_TIN As BaseEdit = .AddStringControl(Column_01, "TIN", Resources.OptionsTaxCode, 8, True, False)
            BE_TIN.IsReadOnly = True
            BE_TIN.EditValue = ActorCombined.TaxCode

            TE_Phone = .AddStringControl(Column_01, "Phone", Resources.Phone, 16, True, False)
            With TE_Phone
                ' Only the first phone number is shown and edited, and any later entries are left
                ' unchanged on save.
                If ActorCombined.PhoneNumbers.Count <> 0 Then
                    .Text = ActorCombined.PhoneNumbers(0)
                End If
                ' Because literals are saved, the stored Text includes the mask's fixed
                ' characters, such as the prefix and dashes, not just the digits.
                .MaskSaveLiteral = True
                .MaskType = MaskType.Simple
                .MaskUseAsDisplayFormat = True
                .Mask = "+374(00)00-00-00"
                ' When there is no number, the mask pattern is shown as placeholder text.
                If String.IsNullOrWhiteSpace(.Text) Then
                    .NullText = .Mask
                End If
            End With

            TE_eMail = .AddStringControl(Column_01, "EMail", Resources.Email, 129, True, False)
            ' Like the phone, only the first mail address is edited.
            If ActorCombined.MailAddresses.Count <> 0 Then
                TE_eMail.Text = ActorCombined.MailAddresses(0)
            End If

            TE_WebSite = .AddStringControl(Column_01, "WebSite", Resources.WebSite, 50, False, False)
            TE_WebSite.Text = ActorCombined.Website

            Dim Group_Description As LayoutControl.LayoutGroup = .AddTabedGroup(TabControl_01, Resources.Description)
            TE_Description = .AddStringControl(Group_Description, "Description", "", 4000, False, False)
            With TE_Description
                .Height = 170
                .Width = 570
                .TextWrapping = TextWrapping.Wrap
                .VerticalContentAlignment = VerticalAlignment.Top
                .VerticalScrollBarVisibility = ScrollBarVisibility.Auto
                .AcceptsReturn = True
                .Text = ActorCombined.Description
            End With

            myLogo = New ImageEdit()
            With myLogo
                .ShowMenu = True
                .ShowMenuMode = ShowMenuMode.Hover
                .ShowLoadDialogOnClickMode = ShowLoadDialogOnClickMode.Empty
                .IsTabStop = False
                .Height = 120
                .Width = 120
                .Stretch = System.Windows.Media.Stretch.Uniform
            End With
            .AddControl(Group_LabelPosition, "Logo", "", myLogo, False, False)

            .SetFocusOnActivation = TE_Name
            ' If the editor rejects the stored value, the fallback re-encodes any InteropBitmap
            ' the editor holds as a quality-50 JPEG byte array. Any failure in that step clears
            ' the logo.
            Try
                myLogo.EditValue = ActorCombined.Logo
            Catch ex As Exception

                Try
                    Dim photo As System.Windows.Media.Imaging.BitmapSource = TryCast(myLogo.EditValue, System.Windows.Interop.InteropBitmap)
                    If Not IsNothing(photo) Then
                        Dim encoder As New System.Windows.Media.Imaging.JpegBitmapEncoder
                        encoder.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(photo))
                        encoder.QualityLevel = 50
                        Using jpeg As New System.IO.MemoryStream
                            encoder.Save(jpeg)
                            myLogo.EditValue = jpeg.ToArray()
                        End Using
                    End If
                Catch exx As Exception
                    myLogo.EditValue = Nothing
                End Try
            End Try

            ' Validation runs when the user confirms, and it can keep the dialog open by marking
            ' the arguments invalid.
            AddHandler .WindowValidation, AddressOf EditValidation

            .ShowDialog()
        End With
    End Sub

    ''' <summary>
    ''' Writes the editor values into the shared record in place, then stores it. Because the record
    ''' is changed before the store call, a failed save still leaves those changes in the object.
    ''' </summary>
    Private Shared Sub EditValidation(dialog As DialogWindow, args As DialogWindowValidationArgs)
        Try
            With ActorCombined
                ' An existing first entry is overwritten even by empty text, but an empty list
                ' only gains an entry when text was typed. For example, an empty list with empty
                ' text stays empty.
                If .PhoneNumbers.Count <> 0 Then
                    .PhoneNumbers(0) = TE_Phone.Text
                ElseIf Not String.IsNullOrEmpty(TE_Phone.Text) Then
                    .PhoneNumbers = {TE_Phone.Text}
                End If
                If .MailAddresses.Count <> 0 Then
                    .MailAddresses(0) = TE_eMail.Text
                ElseIf Not String.IsNullOrEmpty(TE_eMail.Text) Then
                    .MailAddresses = {TE_eMail.Text}
                End If
                .Website = TE_WebSite.Text
                .Description = TE_Description.Text

                Try
                    ' The cast fails when the editor holds a bitmap rather than bytes, such as a
                    ' newly loaded image, so that case is JPEG-encoded instead.
                    .Logo = CType(myLogo.EditValue, Byte())
                Catch ex As Exception
                    Try
                        Dim photo As System.Windows.Media.Imaging.BitmapSource = TryCast(myLogo.EditValue, System.Windows.Interop.InteropBitmap)
                        If Not IsNothing(photo) Then
                            Dim encoder As New System.Windows.Media.Imaging.JpegBitmapEncoder
                            encoder.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(photo))
                            encoder.QualityLevel = 50
                            Using jpeg As New System.IO.MemoryStream
                                encoder.Save(jpeg)
                                .Logo = jpeg.ToArray()
                            End Using
                        End If
                    Catch exx As Exception
                        .Logo = Nothing
                    End Try
                End Try

                ' A missing logo is replaced by an 8-byte zero array, so the store never receives
                ' Nothing.
                If .Logo Is Nothing Then
                    ReDim .Logo(7)
                End If

                If mStoreActorCombinedAction Is Nothing Then
                    Using cl = Settings.HostingEnvironment.BOS.CreateB2BClient
                        cl.AuthenticationProvider = Settings.HostingEnvironment.BOS
                        cl.EditActorCombined(ActorCombined)
                        ' The last-update date is set through the same client right after the edit
                        ' call succeeds.
                        cl.SetActorLastUpdateDate(.Id)
                    End Using
                Else
                    mStoreActorCombinedAction(ActorCombined)
                End If

            End With
        Catch ex As Exception
            ' Any exception while copying or saving is reported, keeps the dialog open and moves
            ' focus to the name field.
            Settings.ErrorHandler(ex)
            args.isValid = False
            args.SetFocusWhenInvalidSave = dialog.GetUIElement("CompanyName")
        End Try

    End Sub

    ''' <summary>
    ''' Opens a map centred on the latitude and longitude editor values. New coordinates are written
    ''' back only when the map dialog returns True and is editable, which requires an admin user.
    ''' </summary>
    Private Shared Sub MapButtonClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            Dim dlg As New MapWindow(dialog)
            dlg.IsReadOnly = Not Settings.HostingEnvironment.BOS.IsAdmin
            dlg.Location = New GeoPoint(Convert.ToDouble(CE_Latitude.Value), Convert.ToDouble(CE_Longitude.Value))
            If dlg.ShowDialog() AndAlso Not dlg.IsReadOnly Then
                CE_Latitude.EditValue = CDec(dlg.Location.Latitude)
                CE_Longitude.EditValue = CDec(dlg.Location.Longitude)
            End If
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

End Class
End Namespace
