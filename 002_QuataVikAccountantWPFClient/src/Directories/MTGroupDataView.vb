' Shows material groups as a list or tree and handles adding, copying, editing, viewing, deleting,
' renaming codes, exporting and picking them from drop-downs. The standard commands all go through
' ShowStandardEditDialog, which builds the dialog in code and attaches a validation handler for
' the chosen mode. That handler calls the MTGroupDataProvider inside BOS.BeginTrans/CommitTrans
' and then updates CurrentViewPanel. State passes between steps through the focused row of
' CurrentViewPanel, BOS.Params.NextMTGroup and the dialog's Properties bag ("TS", "ParentOld",
' "Path"). The selector region lets another dialog use this view as a drop-down, with inline add
' and edit that return the chosen code and caption through ByRef parameters.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Exchange
Imports QuataVik.Core
Imports QuataVik.Core.Exchange
Imports QuataVik.Core.UI
Namespace Directories


	Public Class MTGroupDataView
		Inherits DataView(Of MTGroupRow, BusinessObjectsServer)
		''' <summary>
		''' Set once in the constructor; it picks both the code column shown ("CodeForTree" or
		''' "Code") and the data provider requested.
		''' </summary>
		Dim mShowAsTree As Boolean

		''' <summary>
		''' Computed once per instance from BOS.UserAccess; it drives only AddNewEnabled and
		''' EditEnabled for drop-down buttons, not the Allow* properties, which follow
		''' AllowOperation.
		''' </summary>
		Dim mAllowOperationWithAdditionButtons As Boolean

        Sub New(Optional ByVal ParentAccount As String = "",
                Optional ByVal ShowAsTree As Boolean = True)
            mShowAsTree = ShowAsTree
            mAllowOperationWithAdditionButtons = Main.BOS.UserAccess(SubSystemTypes.MaterialsSS, NavigationBarCommands.MaterGrps, False)

            ' The provider gets the same ParentAccount and tree flag, so its rows match the code
            ' column chosen below.
            DataProvider = Main.BOS.Data.GetMTGroupDataProvider(ParentAccount, mShowAsTree)

            With Columns
                If mShowAsTree Then
                    .Add("CodeForTree", QuataVik.Core.Resources.Code)
                Else
                    .Add("Code", QuataVik.Core.Resources.Code)
                End If
                .Add("Caption", QuataVik.Core.Resources.Name)
                .Add("Parent", QuataVik.Core.Resources.Parent)
            End With
        End Sub

		Public Overrides ReadOnly Property Name As String
			Get
				Return ("MaterGrps")
			End Get
		End Property

		Public Overrides Function Caption() As String
			Return QuataVik.Accountant.BusinessObjects.Resources.Resources.MaterGrps
		End Function

		Public Overrides ReadOnly Property HelpID As String
			Get
				Return "Warehouse_Lists_MaterialGroups"
			End Get
		End Property

        ''' <summary>
        ''' Add, edit, copy, delete and export all follow AllowOperation, while View is always
        ''' allowed.
        ''' </summary>
        Public Overrides ReadOnly Property AllowAdd As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        Public Overrides ReadOnly Property AllowEdit As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        Public Overrides ReadOnly Property AllowView As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property AllowCreateCopy As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        Public Overrides ReadOnly Property AllowDelete As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

		Public Overrides Sub Add()
			ShowStandardEditDialog(DialogWindowMode.NewMode)
		End Sub

		Public Overrides Sub CreateCopy()
			ShowStandardEditDialog(DialogWindowMode.NewMode, True)
		End Sub

		Public Overrides Sub Edit()
			ShowStandardEditDialog(DialogWindowMode.EditMode)
		End Sub

		Public Overrides Sub View()
			ShowStandardEditDialog(DialogWindowMode.ViewMode)
		End Sub

		''' <summary>
		''' Does nothing when no panel or focused row exists; ValidateDelete runs before the
		''' confirmation prompt, whose default button is No.
		''' </summary>
		Public Overrides Sub Delete()
			If CurrentViewPanel IsNot Nothing Then
				Dim mF As MTGroupRow = CType(CurrentViewPanel.FocusedRow, MTGroupRow)
				If mF IsNot Nothing Then
					Dim mDP As MTGroupDataProvider = DataProvider

					Dim mCode As String = mF.Code
					mDP.ValidateDelete(mCode)
					If MessageBox.Show(String.Format(QuataVik.Core.Resources.ConfRecordDel, mCode.Trim), CommonConst.ProgramName, System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question, System.Windows.MessageBoxResult.No) = System.Windows.MessageBoxResult.Yes Then
						BOS.BeginTrans()
						' The row's TS value goes to Delete together with the code.
						mDP.Delete(mCode, mF.TS)
						BOS.CommitTrans()
						' After the commit, only the deleted code is passed to Update with True
						' instead of reloading the whole panel.
						CurrentViewPanel.Update(mCode, True)

					End If

				End If
			End If
		End Sub

		''' <summary>
		''' Copy is NewMode with forCreateCopy set. The code keeps the NextMTGroup suggestion
		''' because Value("Code") is not overwritten, while the caption and parent come from the
		''' focused row.
		''' </summary>
		Private Sub ShowStandardEditDialog(ByVal mode As DialogWindowMode, Optional ByVal forCreateCopy As Boolean = False)

			Dim mF As MTGroupRow = Nothing
			Dim mDP As MTGroupDataProvider = DataProvider
			Dim mW As DialogWindow = New DialogWindow()

			mW.Caption = QuataVik.Accountant.BusinessObjects.Resources.Resources.MaterGrps

			mW.Mode = mode
			mW.HelpId = HelpID

			Dim mTextEditExt = mW.AddStringControl("Code", QuataVik.Core.Resources.Code, 5, True)
			' The code can be typed only in NewMode, including copy.
			mTextEditExt.IsReadOnly = (mode = DialogWindowMode.EditMode OrElse mode = DialogWindowMode.ViewMode)

            If mode = DialogWindowMode.NewMode Then
                mTextEditExt.EditValue = BOS.Params.NextMTGroup
            End If

            AddHandler mTextEditExt.EditValueChanged, AddressOf CommonEventHandlers.TrimEditValueChanged

            mTextEditExt = mW.AddStringControl("Caption", QuataVik.Core.Resources.Name, 50, True)
            mTextEditExt.IsReadOnly = (mode = DialogWindowMode.ViewMode)

            ' The parent picker is a fresh MTGroupDataView with default arguments (empty
            ' ParentAccount, tree shown) and without its own add or edit buttons.
            mW.AddDropDownControl("Parent", QuataVik.Core.Resources.Parent, New MTGroupDataView, False,
									  AllowAdditionButtons:=False)

            If mode = DialogWindowMode.EditMode OrElse mode = DialogWindowMode.ViewMode OrElse forCreateCopy Then
                If CurrentViewPanel IsNot Nothing Then mF = CType(CurrentViewPanel.FocusedRow, MTGroupRow)
                If mF IsNot Nothing Then
                    Dim mParentCode As String
                    mParentCode = ""
                    If Not String.IsNullOrWhiteSpace(mF.Parent) Then

                        ' The parent is resolved through the cache; if the cache has no such
                        ' group, the parent field stays empty rather than showing the stored
                        ' value.
                        Dim mParentBase As MTGroupRow = BOS.Cache.MTGroup.GetMTGroupByCode(mF.Parent)
                        If mParentBase IsNot Nothing Then mParentCode = mParentBase.Code
                    End If

                    If Not forCreateCopy Then
                        mW.Value("Code") = mF.Code
                    End If

                    mW.Value("Caption") = mF.Caption

                    mW.Value("Parent") = mParentCode
                End If
            Else

                ' Plain NewMode: the focused group becomes the parent of the new one, and its
                ' caption is offered as a starting name.
                If CurrentViewPanel IsNot Nothing AndAlso Not IsNothing(CurrentViewPanel.FocusedRow) Then
                    mF = CType(CurrentViewPanel.FocusedRow, MTGroupRow)

                    If mF IsNot Nothing Then
                        mW.Value("Parent") = mF.Code
                        mW.Value("Caption") = mF.Caption
                    End If
                End If
            End If
            If mode = DialogWindowMode.NewMode Then
                ' View mode attaches no handler, so nothing is saved from it.
                AddHandler mW.WindowValidation, AddressOf AddStandardValidation
            ElseIf mode = DialogWindowMode.EditMode Then
                If mF IsNot Nothing Then
                    ' TS and the current parent are stashed for EditStandardValidation; they are
                    ' added only when a focused row was found.
                    mW.Properties.Add("TS", mF.TS)
                    mW.Properties.Add("ParentOld", mF.Parent)
                End If
                AddHandler mW.WindowValidation, AddressOf EditStandardValidation

                ' mTextEditExt now refers to the Caption control (reassigned above), so focus
                ' skips the read-only code.
                mW.SetFocusOnActivation = mTextEditExt
            End If
            mW.ShowDialog()
        End Sub

		''' <summary>
		''' Runs when the dialog is confirmed. Only the parent is trimmed; code and caption are
		''' saved as entered.
		''' </summary>
		Private Sub AddStandardValidation(dialog As DialogWindow, args As DialogWindowValidationArgs)
			Try
				Dim mDP As MTGroupDataProvider = DataProvider
				With dialog
					Dim mCode As String = CType(.Value("Code"), String)
					Dim mCaption As String = CType(.Value("Caption"), String)
					Dim mParent As String = CType(.Value("Parent"), String).Trim

					BOS.BeginTrans()
                    mDP.Add(mCode, mCaption, mParent)
                    ' The next suggested code is derived from the saved code with NextDocNum at
                    ' width 5 and written in the same transaction as the add.
                    BOS.Params.NextMTGroup = mCode.NextDocNum(5)
                    BOS.CommitTrans()
                    If CurrentViewPanel IsNot Nothing Then
						CurrentViewPanel.Refresh()
					End If
				End With

			Catch ex As System.Exception
				ErrorHandler(ex)
				' Setting isValid to False keeps the dialog open after ErrorHandler reports the
				' failure, with focus returned to Code.
				args.isValid = False
				args.SetFocusWhenInvalidSave = dialog.GetUIElement("Code")
			End Try

		End Sub

		Private Sub EditStandardValidation(dialog As DialogWindow, args As DialogWindowValidationArgs)
			Try
				Dim mDP As MTGroupDataProvider = DataProvider
				With dialog
					Dim mCode As String = CType(.Value("Code"), String)
					Dim mCaption As String = CType(.Value("Caption"), String)
					Dim mParent As String = CType(.Value("Parent"), String).Trim
					Dim mParentOld As String = CType(.Properties("ParentOld"), String).Trim
					Dim mTS As Byte()
					mTS = CType(.Properties("TS"), Byte())

					BOS.BeginTrans()
					mDP.Edit(mCode, mCaption, mParent, mParentOld, mTS)
					BOS.CommitTrans()
					If CurrentViewPanel IsNot Nothing Then
						' When the parent is unchanged, the row's position cannot move, so
						' updating that one row is enough.
						If mParentOld = mParent.Trim Then
							CurrentViewPanel.Update(mCode)
						Else
							CurrentViewPanel.Refresh()
							' After a parent change the panel is refreshed, then checked. For
							' example, if group "X" moves from "A" to "B" and MatchedRows("X")
							' returns one row whose trimmed Parent is "B", only that row is
							' updated. With zero or several matches, or another parent, the panel
							' is refreshed again and focus is moved to "X".
							Dim mNeedRefresh As Boolean
							mNeedRefresh = True
							Dim mMatchedRows As List(Of Object)
							mMatchedRows = CurrentViewPanel.MatchedRows(mCode)
							If mMatchedRows.Count = 1 AndAlso CType(mMatchedRows.Item(0), MTGroupRow).Parent.Trim = mParent.Trim Then
								mNeedRefresh = False
								CurrentViewPanel.Update(mCode)
							End If
							If mNeedRefresh Then
								CurrentViewPanel.Refresh()
								CurrentViewPanel.FocusRowByValue(mCode)
							End If
						End If
					End If
				End With

			Catch ex As System.Exception
				ErrorHandler(ex)
				' No focus target is set here, unlike the add and rename handlers.
				args.isValid = False
			End Try
		End Sub

		Protected Overrides Sub InitContextFunctions()
			If CurrentViewPanel IsNot Nothing Then
				With CurrentViewPanel
					' The code-rename entry is offered only when a row is focused and editing is
					' allowed.
					If Not IsNothing(.FocusedRow) AndAlso AllowEdit Then
						.AddContextFunction("ContextFunctions", "EditOnlyCode", QuataVik.Core.Resources.EditCodeOfDirectories, AddressOf myFuncEditOnlyCode, , , True)
					End If
				End With
			End If
		End Sub

		Private Sub myFuncEditOnlyCode()
            If CurrentViewPanel IsNot Nothing Then
                Dim mFocusedRow As MTGroupRow = Nothing
                mFocusedRow = CType(CurrentViewPanel.FocusedRow, MTGroupRow)
                If mFocusedRow IsNot Nothing Then
                    Dim mDP As MTGroupDataProvider = DataProvider
                    ' Validation runs before any dialog appears.
                    mDP.ValidateEditOnlyCode(mFocusedRow.Code)

                    Dim mW As New DialogWindow With
                    {
                        .Caption = QuataVik.Core.Resources.EditCodeOfDirectories & " - " & QuataVik.Accountant.BusinessObjects.Resources.Resources.MaterialGroup
                    }
                    ' The old code is shown through a read-only picker so its caption is displayed
                    ' beside it.
                    Dim mDropDownControl = mW.AddDropDownControl("OldCode", QuataVik.Core.Resources.OldCode, New MTGroupDataView, True,
                                             AllowAdditionButtons:=False)
                    mDropDownControl.IsReadOnly = True
                    Dim mTextEditExt As TextEditExt = mW.AddStringControl("NewCode", QuataVik.Core.Resources.NewCode, 5, True)
                    mW.Value("OldCode") = mFocusedRow.Code
                    mW.SetFocusOnActivation = mTextEditExt

                    ' TS and Path of the focused row are carried to EditOnlyCodeValidation through
                    ' the Properties bag.
                    mW.Properties.Add("TS", mFocusedRow.TS)
                    mW.Properties.Add("Path", mFocusedRow.Path)

                    AddHandler mW.WindowValidation, AddressOf EditOnlyCodeValidation

                    mW.ShowDialog()

                End If
            End If
        End Sub

		Private Sub EditOnlyCodeValidation(dialog As DialogWindow, args As DialogWindowValidationArgs)
			Try
				Dim mDP As MTGroupDataProvider = DataProvider
				' Both codes are trimmed before comparing, so "01 " and "01" count as equal and
				' are rejected.
				Dim mNewCode As String = CType(dialog.Value("NewCode"), String).Trim
				Dim mOldCode As String = CType(dialog.Value("OldCode"), String).Trim
				If mNewCode = mOldCode Then
					' Thrown inside the Try, so it is reported by ErrorHandler and the dialog
					' stays open with focus on NewCode.
					Throw New QuataVik.Core.ASException(QuataVik.Core.Resources.NewCodeEqualToOldCode)
				End If
                BOS.BeginTrans()
                mDP.EditOnlyMTGroupCode(mOldCode, mNewCode, CType(dialog.Properties("Path"), String), CType(dialog.Properties("TS"), Byte()))
                BOS.CommitTrans()
                If CurrentViewPanel IsNot Nothing Then
					' The whole panel is reloaded rather than a single row updated.
					CurrentViewPanel.Refresh()

				End If

			Catch ex As System.Exception
				ErrorHandler(ex)
				args.isValid = False
				args.SetFocusWhenInvalidSave = dialog.GetUIElement("NewCode")
			End Try
		End Sub

		Public Overrides ReadOnly Property AllowExport As Boolean
			Get
				Return AllowOperation
			End Get
		End Property

		''' <summary>
		''' Returns a one-element array holding a MaterGrp with trimmed code, name and parent.
		''' </summary>
		Public Overrides Function PrepareToExport(row As MTGroupRow) As ExchangeBase()
			Dim mGoods(0) As ExchangeBase

			With mGoods
				.SetValue(New MaterGrp With {
					.Code = row.Code.Trim,
					.Name = row.Caption.Trim,
					.Parent = row.Parent.Trim
				}, 0)
			End With
			Return mGoods
		End Function

#Region "MTGroupSelector"
		Protected Overrides ReadOnly Property DropDownSupported As Boolean
			Get
				Return True
			End Get
		End Property

		''' <summary>
		''' Matches the five-character code field used in every dialog here.
		''' </summary>
		Protected Overrides Function ValueMemberLength() As Short
			Return 5
		End Function

		''' <summary>
		''' In drop-down mode, Data items are read as CodeCaptionPairsRow, not MTGroupRow.
		''' </summary>
		Protected Overrides Function ValueMember(ByVal Index As Integer) As String
			Return CType(Data.Item(Index), CodeCaptionPairsRow).Code
		End Function

		Protected Overrides Function CommentMember(ByVal Index As Integer) As String
			Return CType(Data.Item(Index), CodeCaptionPairsRow).Caption
		End Function


		Public Overrides Function GetRowByValue(ByVal Value As String) As MTGroupRow
			' Only trailing spaces are removed before the provider lookup.
			Value = RTrim(Value)
			Return CType(DataProvider, MTGroupDataProvider).GetRowByCode(Value)
		End Function

		Protected Overrides ReadOnly Property AddNewSupported As Boolean
			Get
				Return True
			End Get
		End Property

		Protected Overrides ReadOnly Property AddNewEnabled As Boolean
			Get
				Return mAllowOperationWithAdditionButtons
			End Get
		End Property

		Protected Overrides ReadOnly Property EditSupported As Boolean
			Get
				Return True
			End Get
		End Property

		Protected Overrides ReadOnly Property EditEnabled As Boolean
			Get
				Return mAllowOperationWithAdditionButtons
			End Get
		End Property

		''' <summary>
		''' Inline add from a drop-down. Unlike the standard dialog, saving happens after ShowDialog
		''' returns, so a failure is reported by ErrorHandler with the dialog already closed and the
		''' result False.
		''' </summary>
		Protected Overrides Function AddNew(ByRef Value As String, ByRef Comment As String, Owner As Windows.Window, Top As Double, Left As Double) As Boolean
			Dim mOK As Boolean
			Try
				Dim mW As New DialogWindow With {
					.Owner = Owner,
					.Top = Top,
					.Left = Left,
					.Caption = QuataVik.Accountant.BusinessObjects.Resources.Resources.MaterGrps,
					.Mode = DialogWindowMode.NewMode,
					.HelpId = HelpID
				}

                With mW
                    ' The code is prefilled with the next suggested code and stays editable.
                    CType(.AddStringControl("Code", QuataVik.Core.Resources.Code, 5, True), TextEditExt).EditValue = BOS.Params.NextMTGroup
                    .AddStringControl("Caption", QuataVik.Core.Resources.Name, 50, True)
                    .AddDropDownControl("Parent", QuataVik.Core.Resources.Parent, New MTGroupDataView, False,
                                        AllowAdditionButtons:=False).IsReadOnly = False
                End With

				If mW.ShowDialog Then
					Dim mDP As MTGroupDataProvider = DataProvider
					Dim mW2 As DialogWindow = mW
					With mW2
						Dim mCode As String = CType(.Value("Code"), String)
                        Dim mCaption As String = CType(.Value("Caption"), String)
                        Dim mParent As String = CType(.Value("Parent"), String).Trim
						BOS.BeginTrans()
						mDP.Add(mCode, mCaption, mParent)
                        BOS.Params.NextMTGroup = mCode.NextDocNum(5)
                        BOS.CommitTrans()
						' Code and caption are handed back so the calling drop-down can select the
						' new group.
						Value = mCode
						Comment = mCaption
						mOK = True
					End With
				Else
					mOK = False
				End If
			Catch ex As System.Exception
				ErrorHandler(ex)
				mOK = False
			End Try
			Return mOK
		End Function

		''' <summary>
		''' Inline edit of the group whose code is in Value. The code stays fixed; only Comment is
		''' returned changed.
		''' </summary>
		Protected Overrides Function Edit(ByRef Value As String, ByRef Comment As String, Owner As Windows.Window, Top As Double, Left As Double) As Boolean
			Dim mOK As Boolean
			Try
				Dim mW As New DialogWindow() With {
					.Owner = Owner,
					.Top = Top,
					.Left = Left,
					.Caption = QuataVik.Accountant.BusinessObjects.Resources.Resources.MaterGrps,
					.Mode = DialogWindowMode.EditMode,
					.HelpId = HelpID
				}
				Dim mF As MTGroupRow
				With mW
					Dim mCodeTextEditExt As TextEditExt = .AddStringControl("Code", QuataVik.Core.Resources.Code, 5, True)
					mCodeTextEditExt.EditValue = Value
					mCodeTextEditExt.IsReadOnly = True
					' A code missing from the cache raises ASException, which the Catch turns into
					' an error report and a False result.
					mF = BOS.Cache.MTGroup.GetMTGroupByCode(Value)
					If mF Is Nothing Then
						Throw New QuataVik.Core.ASException(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.MTGroupCodeNotExist, Value.Trim))
					End If

					Dim mCommentTextEditExt As TextEditExt = .AddStringControl("Caption", QuataVik.Core.Resources.Name, 50, True)
					mCommentTextEditExt.EditValue = mF.Caption

					Dim mParentDropDownEditExt As DropDownControl _
							= .AddDropDownControl("Parent", QuataVik.Core.Resources.Parent, New MTGroupDataView, False,
									  AllowAdditionButtons:=False)
					' The parent is set through InnerCodeEdit rather than Value.
					mParentDropDownEditExt.InnerCodeEdit.EditValue = mF.Parent.Trim
				End With

				If mW.ShowDialog Then
					Dim mDP As MTGroupDataProvider = DataProvider
					Dim mW2 As DialogWindow = mW
					With mW2
                        Dim mCaption As String = CType(.Value("Caption"), String)
                        Dim mParent As String = CType(.Value("Parent"), String).Trim
                        BOS.BeginTrans()
						' The cached row supplies the old parent (trimmed) and TS for the edit.
						mDP.Edit(Value, mCaption, mParent, mF.Parent.Trim, mF.TS)
						BOS.CommitTrans()

						Comment = mCaption
						mOK = True
					End With
				Else
					mOK = False
				End If
			Catch ex As System.Exception
				ErrorHandler(ex)
				mOK = False
			End Try
			Return mOK
		End Function

#End Region
	End Class

End Namespace
