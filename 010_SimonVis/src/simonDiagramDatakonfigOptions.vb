''' <summary>
''' Options page "Datakonfigs" of a diagram: one row per data point of the diagram (name, colour,
''' line thickness, hidden); the refresh button asks the diagram for new data (RequestUpdate).
''' </summary>
Public Class simonDiagramDatakonfigOptions
    Inherits OptionBase

    ''' <summary>
    ''' The page does not fetch data itself; a listener such as the diagram has to handle this
    ''' event.
    ''' </summary>
    Public Event RequestUpdate As EventHandler

    Public Sub New(settings As clsDiagramSettings)
        ' All bindings below, without a Source, resolve against these settings, or against one
        ' item of its collection inside the row template.
        DataContext = settings

        ' The factory tree is a template: each item of DatakonfigCollection gets its own row of
        ' name, colour, thickness and hidden box.
        Dim row As New FrameworkElementFactory(GetType(StackPanel))
        row.SetValue(StackPanel.OrientationProperty, Orientation.Horizontal)
        Dim name As New FrameworkElementFactory(GetType(TextBlock))
        name.SetBinding(TextBlock.TextProperty, New Binding(NameOf(clsDiagramDataKonfig.DKSName)))
        name.SetValue(WidthProperty, 200.0)
        Dim color As New FrameworkElementFactory(GetType(TextBox))
        ' The colour string is written back to the item only when the box loses focus.
        color.SetBinding(TextBox.TextProperty, New Binding(NameOf(clsDiagramDataKonfig.DiagramColorString)) With {.UpdateSourceTrigger = UpdateSourceTrigger.LostFocus})
        color.SetValue(WidthProperty, 100.0)
        Dim thickness As New FrameworkElementFactory(GetType(TextBox))
        thickness.SetBinding(TextBox.TextProperty, New Binding(NameOf(clsDiagramDataKonfig.LineThickness)))
        thickness.SetValue(WidthProperty, 50.0)
        Dim hidden As New FrameworkElementFactory(GetType(CheckBox))
        ' IsChecked binds two-way by default, so ticking the box writes IsHidden straight to the
        ' item.
        hidden.SetBinding(CheckBox.IsCheckedProperty, New Binding(NameOf(clsDiagramDataKonfig.IsHidden)))
        hidden.SetValue(ContentProperty, "Hidden")
        row.AppendChild(name)
        row.AppendChild(color)
        row.AppendChild(thickness)
        row.AppendChild(hidden)

        Dim list As New ItemsControl With {.ItemTemplate = New DataTemplate With {.VisualTree = row}, .Margin = New Thickness(5)}
        ' Bound by property name to the settings, so the list shows whatever collection
        ' DatakonfigCollection holds at binding time.
        list.SetBinding(ItemsControl.ItemsSourceProperty, New Binding(NameOf(clsDiagramSettings.DatakonfigCollection)))

        Dim refresh As New Button With {.Content = SiMon_Languages.Resources.diagram_refresh, .Margin = New Thickness(5), .HorizontalAlignment = HorizontalAlignment.Left}
        AddHandler refresh.Click, Sub() RaiseEvent RequestUpdate(Me, EventArgs.Empty)

        Dim panel As New StackPanel
        panel.Children.Add(list)
        panel.Children.Add(refresh)
        Content = panel
    End Sub
End Class
