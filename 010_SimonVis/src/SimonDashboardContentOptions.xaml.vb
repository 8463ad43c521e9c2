''' <summary>
''' Options panel bound to a dashboard. Its add-schema button reads the dashboard's selected
''' available schema and raises AddXAMLSchema with it. It does nothing when the DataContext is not a
''' dashboard or when no schema is selected.
''' </summary>
Public Class simonDashboardContentOptions
    Public Event AddXAMLSchema As EventHandler(Of XAMLSchemaItem)

    Public Sub New(dashboard As simonDashboard)
        InitializeComponent()
        Me.DataContext = dashboard
    End Sub

    Private Sub AddSchema_Button_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If DataContext Is Nothing OrElse TypeOf (DataContext) IsNot simonDashboard Then
            Return
        End If
        Dim dashboardVM As simonDashboard = DataContext
        Dim selInfo As XAMLSchemaItem = dashboardVM.SelectedAvailableSchema
        If selInfo Is Nothing Then
            Return
        End If
        RaiseAddXAMLSchema(selInfo)
    End Sub

    Private Sub RaiseAddXAMLSchema(schema As XAMLSchemaItem)
        RaiseEvent AddXAMLSchema(Me, schema)
    End Sub
End Class
