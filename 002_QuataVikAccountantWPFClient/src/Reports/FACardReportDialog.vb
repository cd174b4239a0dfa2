' Parameter dialog for the card report. Prepare puts a date in the header panel and the filters on
' a General tab, seeding each from the view's parameters or from defaults. ApplyParams writes the
' control values back to the view. A change handler on the grouping drop-down locks and clears the
' filters that grouped reports do not send to the provider. Controls are read back by the key they
' were added with, so those keys tie Prepare to ApplyParams.
Imports QuataVik.Core.UI
Imports QuataVik.Core
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports QuataVik.Accountant.WPFClient.Directories
Imports DevExpress.Xpf.LayoutControl
Imports QuataVik.Accountant.BusinessObjects
Imports DevExpress.Xpf.Editors
Imports Resources = QuataVik.Accountant.BusinessObjects.Resources

Namespace Reports

    Partial Public Class FACardReportDataView
        Inherits DataView(Of BusinessObjects.Reports.FACardReportDataProvider.DataRow, BusinessObjectsServer)

        ''' <summary>
        ''' Nested so it can read the view's private InnerCaption and the shared calculations list.
        ''' </summary>
        Private Class FACardReportDialog
            Inherits DataViewParametersDialogWindow

            Private mDataView As FACardReportDataView

            ''' <summary>
            ''' Kept as fields because the grouping handler changes them after Prepare.
            ''' </summary>
            Private DD_State As DropDownControl
            Private DD_InvNumCode As DropDownControl

            Private CE_Extended As CheckEditExt

            ''' <summary>
            ''' WithEvents so that DD_FAGroupBy_EditValueChanged receives its edits.
            ''' </summary>
            Private WithEvents DD_FAGroupBy As DropDownControl

            Public Sub New(DataView As FACardReportDataView)
                MyBase.New(DataView, Nothing)
                mDataView = DataView
            End Sub

            ''' <summary>
            ''' Without UseParamValues, the controls start at defaults: the hosting environment's
            ''' end date, calculation "1", empty codes and Extended off.
            ''' </summary>
            Public Overrides Sub Prepare(UseParamValues As Boolean, IsRefreshMode As Boolean)

                Caption = mDataView.InnerCaption
                Name = mDataView.Name
                HelpId = mDataView.HelpID

                Dim mPanel As LayoutGroup = AddHorizontalLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, "")

                Dim mTabControl As DevExpress.Xpf.Core.DXTabControl =
                    AddTabControl(Nothing)
                Dim mTabCommonParameters As LayoutGroup =
                    AddTabedGroup(mTabControl, Core.Resources.General)

                ' The store-values button and the column-selection tab are added only outside
                ' refresh mode.
                If Not IsRefreshMode Then AddStoreValuesButton(mPanel)

                Dim dd = AddDateControl(mPanel,
                                        "Date",
                                        Core.Resources.DateWord,
                                        False, True, True)
                dd.EditValue = If(UseParamValues, mDataView.Date, UI.Settings.HostingEnvironment().DateEnd)
                AddSpecialDateButton(mPanel, dd, Nothing)
                AddMultiSelectDropDownControl(mTabCommonParameters,
                                              "Calc",
                                              BusinessObjects.Resources.Resources.FACalculation,
                                              FACardReportDataView.mFACalculationsDataView,
                                              True, True).SelectedString = If(UseParamValues, mDataView.Calc, "1")
                AddDropDownControl(mTabCommonParameters,
                                   "Department",
                                   BusinessObjects.Resources.Resources.FAWhereabouts,
                                   New FADepartmentsListDataView(False),
                                   False,
                                   False, True, True, -1).Code = If(UseParamValues, mDataView.Department, String.Empty)
                ' Keyed "Employee" although the view's parameter is EmplCode, and the next control
                ' is keyed "Type" for FAType; ApplyParams maps both back by these keys.
                AddDropDownControl(mTabCommonParameters,
                                   "Employee",
                                   BusinessObjects.Resources.Resources.FAPersonInCharge,
                                   New EmployeesDataView(True, "", True),
                                   False, False, True, True, -1).Code = If(UseParamValues, mDataView.EmplCode, String.Empty)

                AddDropDownControl(mTabCommonParameters,
                                   "Type",
                                   BusinessObjects.Resources.Resources.FAType,
                                   New FATypesListDataView("", True),
                                   False, False, True, True, -1).Code = If(UseParamValues, mDataView.FAType, String.Empty)
                ' The state, inventory-number and extended controls are created before
                ' DD_FAGroupBy, so they exist by the time its change handler touches them.
                DD_State = AddDropDownControl(mTabCommonParameters,
                                   "State",
                                   Core.Resources.State,
                                   New FAStatesDataView(),
                                   False,
                                   False, True, True, -1)
                DD_State.Code = If(UseParamValues, mDataView.State, String.Empty)
                DD_InvNumCode = AddDropDownControl(mTabCommonParameters,
                                   "InvNumCode",
                                   BusinessObjects.Resources.Resources.FAInvNum,
                                   New FAInvNumsDataView(True),
                                   False,
                                   False, True, True, -1)
                DD_InvNumCode.Code = If(UseParamValues, mDataView.InvNumCode, String.Empty)
                AddLine(mTabCommonParameters)
                CE_Extended = AddBooleanControl(mTabCommonParameters, "Extended", Core.Resources.Extended, True, False)
                CE_Extended.IsChecked = If(UseParamValues, mDataView.Extended, False)
                DD_FAGroupBy = AddDropDownControl(mTabCommonParameters, "FAGroupBy", BusinessObjects.Resources.Resources.FAGroupBy, New FAGroupByListDataView, False, False, True, True, -1)

                DD_FAGroupBy.Code = If(UseParamValues, mDataView.FAGroupBy, String.Empty)

                If Not IsRefreshMode Then AddColumnsSelectionTab(mTabControl, mTabCommonParameters, mTabCommonParameters)

            End Sub

            ''' <summary>
            ''' The base class runs first; each value is then cast with DirectCast, so it must
            ''' already be of exactly the type named.
            ''' </summary>
            Public Overrides Sub ApplyParams(useParamValues As Boolean, isRefreshMode As Boolean)
                MyBase.ApplyParams(useParamValues, isRefreshMode)
                With mDataView
                    .Date = DirectCast(Me("Date"), Date)

                    .Calc = DirectCast(Me("Calc"), String)
                    .Department = DirectCast(Me("Department"), String)
                    .EmplCode = DirectCast(Me("Employee"), String)
                    .FAType = DirectCast(Me("Type"), String)
                    .State = DirectCast(Me("State"), String)
                    .InvNumCode = DirectCast(Me("InvNumCode"), String)
                    .Extended = DirectCast(Me("Extended"), Boolean)
                    .FAGroupBy = DirectCast(Me("FAGroupBy"), String)
                End With
            End Sub

            ''' <summary>
            ''' Grouping "1" locks and clears state, inventory number and extended; "2" or "3" keeps
            ''' state editable but locks and clears the other two; blank or any other code unlocks
            ''' all three. Errors go to Settings.ErrorHandler instead of leaving the event.
            ''' </summary>
            Private Sub DD_FAGroupBy_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_FAGroupBy.EditValueChanged
                Try
                    Select Case DD_FAGroupBy.Code
                        Case "1"
                            DD_State.IsReadOnly = True
                            DD_State.Code = ""
                            DD_InvNumCode.IsReadOnly = True
                            DD_InvNumCode.Code = ""
                            CE_Extended.IsReadOnly = True
                            CE_Extended.IsChecked = False
                        Case "2", "3"
                            DD_State.IsReadOnly = False
                            DD_InvNumCode.IsReadOnly = True
                            DD_InvNumCode.Code = ""
                            CE_Extended.IsReadOnly = True
                            CE_Extended.IsChecked = False
                        Case Else
                            DD_State.IsReadOnly = False
                            DD_InvNumCode.IsReadOnly = False
                            CE_Extended.IsReadOnly = False
                    End Select
                Catch ex As Exception
                    Settings.ErrorHandler(ex)
                End Try
            End Sub

        End Class

    End Class


End Namespace
