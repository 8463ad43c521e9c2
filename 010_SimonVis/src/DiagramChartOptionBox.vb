''' <summary>
''' A button of the chart type page: shows the picture ImageTitle (a file next to the program,
''' e.g. "line.png") and the type's name; its Tag is the DiagramType it selects, its Command
''' SelectTypeCommand.
''' </summary>
Public Class DiagramChartOptionBox
    Inherits Button

    ''' <summary>
    ''' Defaults to DiagramType.Line. Any change rebuilds the content through OnAppearanceChanged,
    ''' so the Tag and the caption always follow the current type.
    ''' </summary>
    Public Shared ReadOnly DiagramTypeProperty As DependencyProperty = DependencyProperty.Register("DiagramType", GetType(DiagramType), GetType(DiagramChartOptionBox),
        New FrameworkPropertyMetadata(DiagramType.Line, AddressOf OnAppearanceChanged))
    ''' <summary>
    ''' A file name resolved against AppContext.BaseDirectory. The default empty string gives a
    ''' button with only the caption.
    ''' </summary>
    Public Shared ReadOnly ImageTitleProperty As DependencyProperty = DependencyProperty.Register("ImageTitle", GetType(String), GetType(DiagramChartOptionBox),
        New FrameworkPropertyMetadata("", AddressOf OnAppearanceChanged))
    ''' <summary>
    ''' The callback copies each new value into the inherited Command property. Setting Command
    ''' directly does not change this property.
    ''' </summary>
    Public Shared ReadOnly SelectTypeCommandProperty As DependencyProperty = DependencyProperty.Register("SelectTypeCommand", GetType(ICommand), GetType(DiagramChartOptionBox),
        New FrameworkPropertyMetadata(Nothing, Sub(d, e) CType(d, DiagramChartOptionBox).Command = CType(e.NewValue, ICommand)))

    Public Sub New()
        Margin = New Thickness(5)
        ' WPF runs no property-changed callback for default values, so without this call a new box
        ' would stay empty until DiagramType or ImageTitle changed.
        UpdateAppearance()
    End Sub

    Public Property DiagramType As DiagramType
        Get
            Return CType(GetValue(DiagramTypeProperty), DiagramType)
        End Get
        Set(value As DiagramType)
            SetValue(DiagramTypeProperty, value)
        End Set
    End Property

    Public Property ImageTitle As String
        Get
            Return CStr(GetValue(ImageTitleProperty))
        End Get
        Set(value As String)
            SetValue(ImageTitleProperty, value)
        End Set
    End Property

    Public Property SelectTypeCommand As ICommand
        Get
            Return CType(GetValue(SelectTypeCommandProperty), ICommand)
        End Get
        Set(value As ICommand)
            SetValue(SelectTypeCommandProperty, value)
        End Set
    End Property

    Private Shared Sub OnAppearanceChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        CType(d, DiagramChartOptionBox).UpdateAppearance()
    End Sub

    ''' <summary>
    ''' Each call builds a new StackPanel and replaces Content, so nothing from the previous picture
    ''' or caption is kept.
    ''' </summary>
    Private Sub UpdateAppearance()
        Tag = DiagramType
        Dim panel As New StackPanel
        ' If() turns Nothing into an empty string, because Path.Combine throws on a null argument.
        Dim imagePath = IO.Path.Combine(AppContext.BaseDirectory, If(ImageTitle, ""))
        ' A missing or unnamed file is not an error; the 64 by 64 image is left out and only the
        ' enum name shows, e.g. "Line".
        If Not String.IsNullOrEmpty(ImageTitle) AndAlso IO.File.Exists(imagePath) Then
            panel.Children.Add(New Image With {.Source = New BitmapImage(New Uri(imagePath)), .Width = 64, .Height = 64})
        End If
        panel.Children.Add(New TextBlock With {.Text = DiagramType.ToString(), .HorizontalAlignment = HorizontalAlignment.Center})
        Content = panel
    End Sub
End Class

''' <summary>A square symbol (frame with a cross) of SymbolWidth x SymbolHeight, e.g. the preview of a new schema.</summary>
Public Class SimonSymbol
    Inherits Border

    Public Sub New()
        BorderBrush = Brushes.Gray
        BorderThickness = New Thickness(1)
        ' The diagonals are drawn in a unit square, and Stretch.Fill stretches them corner to
        ' corner over whatever size the border gets.
        Child = New Path With {.Data = Geometry.Parse("M0,0 L1,1 M1,0 L0,1"), .Stretch = Stretch.Fill, .Stroke = Brushes.Gray}
    End Sub

    ''' <summary>
    ''' Plain wrappers of Width and Height, so setting SymbolWidth to 40 is the same as setting
    ''' Width to 40.
    ''' </summary>
    Public Property SymbolWidth As Double
        Get
            Return Width
        End Get
        Set(value As Double)
            Width = value
        End Set
    End Property

    Public Property SymbolHeight As Double
        Get
            Return Height
        End Get
        Set(value As Double)
            Height = value
        End Set
    End Property
End Class

''' <summary>Content area of a dashboard tile; simonDashboardItem gives it its template.</summary>
Public Class simonDashboardItemContentControl
    Inherits ContentControl
End Class
