' Provides the United Products catalogue as a data view whose rows come from a provider built on
' the business objects server. The view holds a product-name filter and a sphere filter as named
' parameters, exposed as properties. A search dialog edits the two filters and, when confirmed,
' writes them back to the parameters. Before a load, the parameter values are copied onto the
' provider, which the view always loads with an indicator.
Imports DevExpress.Xpf.LayoutControl
Imports QuataVik.Core.b2bClient
Imports OS = QuataVik.Core.BusinessObjectsServerBase

Namespace b2bClient

    Public Class b2bUnitedProductsDataViewBase
        Inherits DataView(Of b2bUnitedProductRowBase, OS)

        Public Sub New()
            MyBase.New()
            DataProvider = New b2bUnitedProductsDataProviderBase(Settings.HostingEnvironment.BOS)
            ' The name filter starts empty, and the sphere filter starts as "1", the same sphere
            ' the dialog falls back to when it is not pre-filled.
            AddParameter("ProductName", My.Resources.Resources.Name, String.Empty, "", True, Nothing)
            AddParameter("Sphere", My.Resources.Resources.Sphere, "1", "", True, Nothing)

            With Columns
                .Add("Barcode", My.Resources.Resources.BarCode)
                .Add("Name", My.Resources.Resources.Name)
                .Add("CPACode", My.Resources.Resources.CPACodeShort)
                .Add("CPACaption", My.Resources.Resources.Name)
                .Add("IsWeight", My.Resources.Resources.IsWeight)
                .Add("IsVatTaxable", My.Resources.Resources.OptionsVAT)
                .Add("Description", My.Resources.Resources.Description)
            End With
        End Sub

        Public Overrides Function Caption() As String
            Return My.Resources.Resources.UnitedProductsDirectory
        End Function

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "b2bUnitedProducts"
            End Get
        End Property

        ''' <summary>
        ''' There is no separate field; reads and writes go straight to the named parameter, so the
        ''' dialog, the provider and callers all share one value.
        ''' </summary>
        Public Property ProductName As String
            Get
                Return Me.Parameters("ProductName").Value
            End Get
            Set(ByVal value As String)
                Me.Parameters("ProductName").Value = value
            End Set
        End Property

        Public Property Sphere As String
            Get
                Return Me.Parameters("Sphere").Value
            End Get
            Set(ByVal value As String)
                Me.Parameters("Sphere").Value = value
            End Set
        End Property

        Public Overrides ReadOnly Property LoadingIndication As LoadIndication
            Get
                Return LoadIndication.Allways
            End Get
        End Property

        Public Overrides ReadOnly Property DialogSupported As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' When useParamValues is True, the fields are pre-filled from the current parameters;
        ''' otherwise they start with an empty name and sphere "1". The result is True only when the
        ''' dialog is confirmed, and only then are the parameters overwritten.
        ''' </summary>
        Protected Overrides Function ShowDialog(ByVal useParamValues As Boolean, ByVal isRefreshMode As Boolean) As Boolean
            Dim dw As New QuataVik.Core.UI.DialogWindow(Nothing)
            Dim gr As LayoutGroup
            With dw
                .Caption = Caption()
                .Name = Name
                .HelpId = HelpID
                gr = .AddHorizontalLayoutGroup(Nothing, LayoutGroupView.Group, "")

                Dim cloudImage As New DevExpress.Xpf.Editors.ImageEdit
                cloudImage.Source = Settings.GetImage("b2b_160x80.png", False, "")
                ' The image is disabled so it acts as a non-interactive banner inside the header
                ' group.
                cloudImage.IsEnabled = False
                cloudImage.ShowBorder = False
                cloudImage.Stretch = System.Windows.Media.Stretch.Fill
                cloudImage.Height = 80
                cloudImage.Width = 160
                cloudImage.Margin = New System.Windows.Thickness(0, 0, 0, 0)

                Dim titleText As New System.Windows.Controls.Label
                Dim textBlock As New System.Windows.Controls.TextBlock
                ' The catalogue message is formatted with the application name and prefixed with
                ' four spaces as a visual indent.
                textBlock.Text = "    " + String.Format(
                    My.Resources.Resources.CloudUnitedroductsCatalog,
                    Settings.HostingEnvironment.ApplicationName)
                textBlock.HorizontalAlignment = System.Windows.HorizontalAlignment.Center
                textBlock.TextAlignment = System.Windows.TextAlignment.Center
                textBlock.TextWrapping = System.Windows.TextWrapping.Wrap
                textBlock.Foreground = System.Windows.Media.Brushes.Gray
                textBlock.FontSize = 12
                textBlock.LineHeight = 20
                titleText.Content = textBlock
                titleText.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
                titleText.VerticalAlignment = System.Windows.VerticalAlignment.Center
                titleText.Margin = New System.Windows.Thickness(5, 0, 0, 0)
                titleText.Width = SizeCalculator.Width(480)
                titleText.Height = SizeCalculator.Height(90)

                .AddControl(gr, "CloudImage", "", cloudImage, False, False)
                .AddControl(gr, "Title", "", titleText, False, False)
                ' The name field allows up to 255 characters.
                .AddStringControl("ProductName", My.Resources.Resources.EnterProductName, 255, True, False).EditValue = If(useParamValues, Me.ProductName, String.Empty)

                .AddDropDownControl(
                    "Sphere", My.Resources.Resources.Sphere,
                    New DirectoriesInner.SpheresDataView, True, False, True, True, -1
                    ).Code = If(useParamValues, Me.Sphere, "1")
                ' Keyboard focus starts in the product-name field so the user can type the search
                ' text immediately.
                .SetFocusOnActivation = .GetUIElement("ProductName")
                If .ShowDialog Then
                    Me.ProductName = dw("ProductName")
                    Me.Sphere = dw("Sphere")
                    Return True
                Else
                    Return False
                End If

            End With
        End Function

        ''' <summary>
        ''' The provider keeps its own copies of the filters, so this copy must happen before
        ''' loading or the query uses stale values.
        ''' </summary>
        Protected Overrides Sub ApplyParametersToDataProvider()
            With DirectCast(DataProvider, b2bUnitedProductsDataProviderBase)
                .ProductName = Me.ProductName
                .Sphere = Me.Sphere
            End With
        End Sub

    End Class

End Namespace
