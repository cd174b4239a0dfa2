Imports System.Windows
Imports System.ComponentModel
Imports DevExpress.Utils
Imports QuataVik.Core
Imports DevExpress.Data
Imports DevExpress.Mvvm.UI
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Docking.Base
Imports DevExpress.Xpf.Ribbon
Imports Gibraltar.Monitor
Imports DevExpress.Xpf.Bars.Native

Partial Public MustInherit Class MainWindowBase
    Inherits DXRibbonWindow
    Implements INotifyPropertyChanged

#Region "Declaration"
    ''' <summary>
    ''' Строка состояния: наименование базы данных из настроек
    ''' </summary>
    Protected WithEvents StatusBarDBNameInner As BarStaticItem
    ''' <summary>
    ''' Строка состояния: логин пользователя
    ''' </summary>
    Protected WithEvents StatusBarLoginInner As BarStaticItem
    ''' <summary>
    ''' Строка состояния: рабочий период (с - по)
    ''' </summary>
    Protected WithEvents StatusBarWorkPeriod As BarStaticItem
    ''' <summary>
    ''' Строка состояния: демо-режим или нет
    ''' </summary>
    Protected WithEvents StatusBarDemoMode As BarStaticItem
    ''' <summary>
    ''' Строка состояния: новые оповещения
    ''' </summary>
    Protected WithEvents StatusBarNewNotifications As BarButtonItem
    ' ПОЛЯ

    Public WithEvents LayoutManager As DockLayoutManager
    Public WithEvents MainGroup As LayoutGroup

    Public WithEvents NavigatorGroup As TabbedGroup
    Public WithEvents RecentsController As HistoryController
    ''' <summary>
    ''' Список типов форм (панелей), которые после закрытия последнего можно закрыть без подтверждения пользователя
    ''' </summary>
    Protected Property PanelsForClosing As List(Of Type)

    Public Property RibbonEditMode As Boolean
        Get
            Return CBool(GetValue(RibbonEditModeProperty))
        End Get
        Set
            ' The event fires before SetValue, so a handler that reads RibbonEditMode still gets
            ' the previous value. Setting RibbonEditModeProperty directly raises no
            ' PropertyChanged.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("RibbonEditMode"))
            SetValue(RibbonEditModeProperty, Value)
        End Set
    End Property

    ''' <summary>
    ''' Only assigning through this property updates both the field and CurrentDateProperty. A value
    ''' that reaches the dependency property by binding or SetValue is not returned by this getter.
    ''' </summary>
    Public Property CurrentDate As Date
        Get
            Return mCurrentDate
        End Get
        Set(value As Date)
            mCurrentDate = value
            ' Listeners are notified before SetValue runs. During the event the field already
            ' holds the new date, but CurrentDateProperty still holds the old one.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CurrentDate"))
            SetValue(CurrentDateProperty, value)
        End Set
    End Property
#End Region

End Class
