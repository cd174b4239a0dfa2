' Wraps a DevExpress chart control so that callers pick a chart kind, titles, legend and
' axis-label visibility through simple properties, and then bind data. The Type setter builds a
' new diagram and series template each time, either an XY diagram with line or bar series, or a 2D
' or 3D pie. It reads the stored title and label fields, so values set before Type are carried
' into the new diagram. Values set after Type are applied directly to an existing XY diagram.
' SetSeriesInfo and Source should follow Type, because they work on whatever diagram is current.
Imports DevExpress.Xpf.Charts
Imports System.Windows
Imports System.Windows.Controls

Public Class AsChart
    Inherits DevExpress.Xpf.Charts.ChartControl
    ''' <summary>
    ''' Chosen kind; the Type setter maps Lines and Bars2d to an XY diagram, Pie2D to a flat pie,
    ''' and every other value to a 3D pie.
    ''' </summary>
    Private mtype As ChartType
    Private mChartTitle As String
    ''' <summary>
    ''' Defaults to True, but no legend is built until the ShowLegend setter runs.
    ''' </summary>
    Private mShowLegend As Boolean = True
    Private mShowAxisXLabels As Boolean = True
    Private mAxisXTitle As String
    Private mAxisYTitle As String

    Public Property ChartTitle() As String
        Get
            Return mChartTitle
        End Get
        Set(value As String)
            ' Clearing first keeps exactly one title, so setting the title twice replaces it
            ' instead of stacking two headers.
            MyBase.Titles.Clear()
            Dim Title As DevExpress.Xpf.Charts.Title = New DevExpress.Xpf.Charts.Title()
            Title.Dock = Dock.Top
            Title.Content = value
            MyBase.Titles.Add(Title)
            Me.BorderThickness = New Thickness(0)
            mChartTitle = value
        End Set
    End Property

    Public Property ShowLegend() As Boolean
        Get
            Return mShowLegend
        End Get
        Set(value As Boolean)
            mShowLegend = value
            ' Only True builds a legend; False just records the flag and leaves any existing
            ' legend as it is.
            If value Then
                MyBase.Legend = New DevExpress.Xpf.Charts.Legend
                ' FindResource throws if the "ChartLegend" key, scoped to AsChart, is not found in
                ' the reachable resources.
                MyBase.Legend.Template = FindResource(New ComponentResourceKey(GetType(AsChart), "ChartLegend"))
                With MyBase.Legend
                    .HorizontalPosition = DevExpress.Xpf.Charts.HorizontalPosition.RightOutside
                    .VerticalPosition = DevExpress.Xpf.Charts.VerticalPosition.Top
                End With
            End If
        End Set
    End Property

    Public Property ShowAxisXLabels() As Boolean
        Get
            Return mShowAxisXLabels
        End Get
        Set(value As Boolean)
            ' Pie diagrams have no axes, so for them the value is only stored; the Type setter
            ' reads it when it builds the next XY diagram.
            Dim Diagram As XYDiagram2D = TryCast(MyBase.Diagram, XYDiagram2D)
            If Not IsNothing(Diagram) Then
                If IsNothing(Diagram.AxisX) Then
                    Diagram.AxisX = New DevExpress.Xpf.Charts.AxisX2D
                End If

                If IsNothing(Diagram.AxisX.Label) Then
                    Diagram.AxisX.Label = New DevExpress.Xpf.Charts.AxisLabel
                End If
                Diagram.AxisX.Label.Visible = value
            End If

            mShowAxisXLabels = value
        End Set
    End Property


    Public Property AxisXTitle As String
        Get
            Return mAxisXTitle
        End Get
        Set(value As String)
            ' As with the X labels, a non-XY diagram just keeps the text until Type creates an XY
            ' diagram.
            If Not IsNothing(TryCast(MyBase.Diagram, XYDiagram2D)) Then
                Dim Diagram As XYDiagram2D = TryCast(MyBase.Diagram, XYDiagram2D)
                Dim axTitle As AxisTitle = New AxisTitle
                axTitle.Content = value
                If IsNothing(Diagram.AxisX) Then
                    Diagram.AxisX = New DevExpress.Xpf.Charts.AxisX2D
                End If
                ' A fresh AxisTitle is assigned each time, replacing any previous title object.
                Diagram.AxisX.Title = axTitle
            End If

            mAxisXTitle = value
        End Set
    End Property
    Public Property AxisYTitle As String
        Get
            Return mAxisYTitle
        End Get
        Set(value As String)
            If Not IsNothing(TryCast(MyBase.Diagram, XYDiagram2D)) Then
                Dim Diagram As XYDiagram2D = TryCast(MyBase.Diagram, XYDiagram2D)
                Dim axTitle As AxisTitle = New AxisTitle
                axTitle.Content = value

                If IsNothing(Diagram.AxisY) Then
                    Diagram.AxisY = New DevExpress.Xpf.Charts.AxisY2D
                End If
                Diagram.AxisY.Title = axTitle
            End If

            mAxisYTitle = value
        End Set
    End Property

    Public Property Type As ChartType
        Get
            Return mtype
        End Get
        Set(value As ChartType)
            mtype = value
            ' Every call discards the previous diagram and its axes, so title and label settings
            ' survive only through the backing fields read below.
            If value = ChartType.Lines Or value = ChartType.Bars2d Then

                'definizione Diagramma
                Dim Diagram As XYDiagram2D = New XYDiagram2D

                Dim Axis As AxisX2D = New AxisX2D()
                Axis.Label = New AxisLabel()
                Axis.Label.Visible = mShowAxisXLabels
                Diagram.AxisX = Axis

                Dim yAxis As New AxisY2D()
                Diagram.AxisY = yAxis
                yAxis.Label = New AxisLabel()
                yAxis.Label.Visible = True
                ' In VB an unset (Nothing) string compares equal to "", so titles never set are
                ' skipped here.
                If mAxisYTitle <> "" Then
                    Diagram.AxisY.Title = New AxisTitle()
                    Diagram.AxisY.Title.Content = mAxisYTitle
                End If
                If mAxisXTitle <> "" Then
                    Diagram.AxisX.Title = New AxisTitle
                    Diagram.AxisX.Title.Content = mAxisXTitle
                End If
                If value = ChartType.Bars2d Then
                    Dim bbar As New BarSideBySideSeries2D
                    bbar.BarWidth = 0.4
                    bbar.LabelsVisibility = False
                    bbar.ShowInLegend = True
                    bbar.DisplayName = ""
                    bbar.Model = New BorderlessSimpleBar2DModel()

                    ' The template is cloned into one series per distinct value of the field
                    ' passed as SeriesCaptionField in SetSeriesInfo.
                    Diagram.SeriesTemplate = bbar
                Else
                    'definizione Series
                    Dim sLine As New LineSeries2D
                    sLine.MarkerVisible = True
                    sLine.MarkerModel = New CrossMarker2DModel()

                    Diagram.SeriesTemplate = sLine

                End If

                MyBase.Diagram = Diagram
            ElseIf value = ChartType.Pie2D Then
                Dim Diagram As SimpleDiagram2D = New SimpleDiagram2D()
                ' Dimension 1 with vertical layout stacks the pies in a single column when several
                ' series are produced.
                Diagram.Dimension = 1
                Diagram.LayoutDirection = DevExpress.Xpf.Charts.LayoutDirection.Vertical
                MyBase.Diagram = Diagram
                MyBase.Diagram.SeriesTemplate = New PieSeries2D
            Else
                Dim Diagram As SimpleDiagram3D = New SimpleDiagram3D()
                Diagram.Dimension = 1
                Diagram.LayoutDirection = DevExpress.Xpf.Charts.LayoutDirection.Vertical
                Diagram.ZoomPercent = 130
                MyBase.Diagram = Diagram
                Dim series As PieSeries3D = New PieSeries3D
                MyBase.Diagram.SeriesTemplate = series
            End If
            'imposoazione padding
            MyBase.Padding = New Thickness(5)
            MyBase.HorizontalAlignment = HorizontalAlignment.Left
            MyBase.VerticalAlignment = VerticalAlignment.Top
            If Settings.IsApplicationThemeOffice2013 Then
                MyBase.Palette = New Office2013Palette
            End If
        End Set
    End Property

    ''' <summary>
    ''' Must run after Type: it writes into the current diagram's series template, which the next
    ''' Type change replaces, losing these member names.
    ''' </summary>
    Public Sub SetSeriesInfo(xArgumentDataMember As String, xValuemember As String, SeriesCaptionField As String)
        MyBase.Diagram.SeriesDataMember = SeriesCaptionField
        MyBase.Diagram.SeriesTemplate.ArgumentDataMember = xArgumentDataMember
        MyBase.Diagram.SeriesTemplate.ValueDataMember = xValuemember
    End Sub

    Public Property Source() As Object
        Get
            Return MyBase.DataSource
        End Get
        Set(ByVal value As Object)
            ' Passes straight through to the base DataSource, so the binding uses the members set
            ' by SetSeriesInfo.
            MyBase.DataSource = value
        End Set
    End Property
End Class
