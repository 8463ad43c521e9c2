' A WPF control that exposes two dependency properties, ResourceName (a string defaulting to
' empty) and ResourceObject (any object defaulting to Nothing), each registered so that a new
' value invalidates rendering and runs a static change callback. When its template is applied, it
' looks up the template part PART_MainGrid and paints it red.
Imports MahApps.Metro.IconPacks

Public Class ResourceIcon

    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()

        ' FindName returns Object, so the Background assignment is resolved at run time; a
        ' template without that part leaves the background unchanged.
        Dim grd = Template.FindName("PART_MainGrid", Me)
        If Not grd Is Nothing Then
            grd.Background = Brushes.Red
        End If

    End Sub

#Region "Dependency properties"

    Public Property ResourceName As String
        Get
            Return DirectCast(GetValue(ResourceNameProperty), String)
        End Get
        Set(value As String)
            SetValue(ResourceNameProperty, value)
        End Set
    End Property

    Private Shared Sub ResourceNameChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Public Property ResourceObject As Object
        Get
            Return GetValue(ResourceObjectProperty)
        End Get
        Set(value As Object)
            SetValue(ResourceObjectProperty, value)
        End Set
    End Property

    Private Shared Sub ResourceItemChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' The empty-string default means ResourceName reads as empty, not Nothing, until it is set.
    ''' </summary>
    Public Shared ReadOnly ResourceNameProperty As DependencyProperty =
            DependencyProperty.Register("ResourceName", GetType(String), GetType(ResourceIcon),
            New FrameworkPropertyMetadata("",
            FrameworkPropertyMetadataOptions.AffectsRender,
            AddressOf ResourceNameChanged))

    ''' <summary>
    ''' The change callback for this property is ResourceItemChanged, not a method named after
    ''' ResourceObject.
    ''' </summary>
    Public Shared ReadOnly ResourceObjectProperty As DependencyProperty =
            DependencyProperty.Register("ResourceObject", GetType(Object), GetType(ResourceIcon),
            New FrameworkPropertyMetadata(Nothing,
            FrameworkPropertyMetadataOptions.AffectsRender,
            AddressOf ResourceItemChanged))

End Class
