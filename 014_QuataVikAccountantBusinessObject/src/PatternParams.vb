' Holds eight parameter values and reports changes to them through INotifyPropertyChanged: two
' sums, a currency code, a date, a course, a comment and two analytic groups. Each setter stores
' the value first and then raises PropertyChanged. The event carries a fixed name such as
' "SummaChanged" or "DateChanged" instead of the property's own name, so handlers have to match on
' those strings. The constructor writes fields directly, so building an instance raises no events.
Imports System.ComponentModel

Public Class PatternParams
    Implements INotifyPropertyChanged
    Private mParamSumNDE As Decimal = 0
    Private mParamSumCUR As Decimal = 0
    Private mParamCURCode As String = ""
    ''' <summary>
    ''' Field initialisers run before the constructor body, so this Date.Today value is always
    ''' replaced by CurrentDate.
    ''' </summary>
    Private mParamDate As Date = Date.Today
    ''' <summary>
    ''' The course starts at 1 and the constructor never touches it, so ParamCourse reads 1 until it
    ''' is assigned.
    ''' </summary>
    Private mParamCourse As Decimal = 1
    Private mParamComment As String = ""
    Private mParamAnalyticGroup1 As String = ""
    Private mParamAnalyticGroup2 As String = ""

    Public Property ParamSumNDE() As Decimal
        Get
            Return mParamSumNDE
        End Get
        Set(ByVal value As Decimal)
            ' The event fires on every assignment, even when the new value equals the old one.
            mParamSumNDE = value
            ' ParamSumNDE and ParamSumCUR both report "SummaChanged", so a handler cannot tell
            ' from the event which sum changed and must read both.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SummaChanged"))
        End Set
    End Property
    Public Property ParamSumCUR() As Decimal
        Get
            Return mParamSumCUR
        End Get
        Set(ByVal value As Decimal)
            mParamSumCUR = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SummaChanged"))
        End Set
    End Property
    Public Property ParamCURCode() As String
        Get
            Return mParamCURCode
        End Get
        Set(ByVal value As String)
            mParamCURCode = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CurCodeChanged"))
        End Set
    End Property
    Public Property ParamDate() As Date
        Get
            Return mParamDate
        End Get
        Set(ByVal value As Date)
            mParamDate = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DateChanged"))
        End Set
    End Property
    Public Property ParamCourse() As Decimal
        Get
            Return mParamCourse
        End Get
        Set(ByVal value As Decimal)
            mParamCourse = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CourseChanged"))
        End Set
    End Property
    Public Property ParamComment() As String
        Get
            Return mParamComment
        End Get
        Set(ByVal value As String)
            mParamComment = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CommentChanged"))
        End Set
    End Property
    Public Property ParamAnalyticGroup1() As String
        Get
            Return mParamAnalyticGroup1
        End Get
        Set(ByVal value As String)
            mParamAnalyticGroup1 = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AnalyticGroup1Changed"))
        End Set
    End Property
    Public Property ParamAnalyticGroup2() As String
        Get
            Return mParamAnalyticGroup2
        End Get
        Set(ByVal value As String)
            mParamAnalyticGroup2 = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AnalyticGroup2Changed"))
        End Set
    End Property

    ''' <summary>
    ''' The constructor assigns the fields, not the properties, so no handler sees a change while
    ''' the object is built. The comment and both analytic groups keep their empty-string defaults.
    ''' </summary>
    Public Sub New(CurrentDate As Date, NCC As String)
        mParamCURCode = NCC
        mParamSumCUR = 0
        mParamSumNDE = 0
        mParamDate = CurrentDate
    End Sub
    ''' <summary>
    ''' The event is raised only from the setters above. When no handler is attached, RaiseEvent
    ''' does nothing.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
