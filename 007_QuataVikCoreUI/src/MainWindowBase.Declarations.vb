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
            ' The event fires after SetValue, so a handler that reads RibbonEditMode gets
            ' the new value. Setting RibbonEditModeProperty directly raises no
            ' PropertyChanged.
            SetValue(RibbonEditModeProperty, Value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("RibbonEditMode"))
        End Set
    End Property

    ''' <summary>
    ''' Only assigning through this property updates both the field and CurrentDateProperty. The getter
    ''' reads CurrentDateProperty, so a value that arrives by binding or SetValue is returned as well.
    ''' </summary>
    Public Property CurrentDate As Date
        Get
            Return CDate(GetValue(CurrentDateProperty))
        End Get
        Set(value As Date)
            mCurrentDate = value
            ' Listeners are notified after SetValue runs. During the event both the field and
            ' CurrentDateProperty hold the new date.
            SetValue(CurrentDateProperty, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CurrentDate"))
        End Set
    End Property
#End Region

End Class
