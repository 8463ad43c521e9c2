Imports System.Collections.Concurrent
Imports SiMon_Classes
Imports System.Windows.Markup
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Public Class simonList
	Inherits SimonControlBase
	Public Sub New()
		' Dieser Aufruf ist für designer erforderlich.
		InitializeComponent()
	End Sub

	''' <summary>
	''' TargetDataKonfigs is a "|"-separated list of data configuration names; the Loaded handler
	''' reads it only once, so it must be set before the control loads for the rows to reflect it.
	''' </summary>
	Public Shared ReadOnly TargetDataKonfigsProperty As DependencyProperty = DependencyProperty.Register(
		"TargetDataKonfigs", GetType(String), GetType(simonList), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf TargetDataKonfigsChanged)))
	Public Property TargetDataKonfigs As String
		Get
			Return DirectCast(GetValue(TargetDataKonfigsProperty), String)
		End Get
		Set(ByVal value As String)
			SetValue(TargetDataKonfigsProperty, value)
		End Set
	End Property
	Private Shared Sub TargetDataKonfigsChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
		Try
		Catch ex As Exception
			Logging.LogError(ex)
		End Try
	End Sub

	''' <summary>
	''' ColumnNames is a "|"-separated list of column headers, such as "sName|LastValue". An empty
	''' value falls back to three default columns.
	''' </summary>
	Public Shared ReadOnly ColumnNamesProperty As DependencyProperty = DependencyProperty.Register(
		"ColumnNames", GetType(String), GetType(simonList), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf ColumnNamesChanged)))
	Public Property ColumnNames As String
		Get
			Return DirectCast(GetValue(ColumnNamesProperty), String)
		End Get
		Set(ByVal value As String)
			SetValue(ColumnNamesProperty, value)
		End Set
	End Property
	Private Shared Sub ColumnNamesChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
		Try
		Catch ex As Exception
			Logging.LogError(ex)
		End Try
	End Sub

	Private Sub userControl_Loaded(sender As Object, e As RoutedEventArgs) Handles userControl.Loaded
		Try
			Dim view As New GridView() With {
				.AllowsColumnReorder = True
			}

			' Split runs before the empty check. With the default "" it yields one empty entry,
			' which the next lines replace with the default column set.
			Dim arrButtonnamen() As String = ColumnNames.Split("|")
			If String.IsNullOrEmpty(ColumnNames) Then
				arrButtonnamen = {"sName", "LastValue", "Datum"}
			End If

			For Each sName As String In arrButtonnamen
				Dim column = New GridViewColumn() With {
					.Header = sName
				}
				' Each header name is also the binding path, so a column shows the row data's
				' property whose name equals that header; a name with no matching property leaves
				' the cell blank.
				column.DisplayMemberBinding = New Binding() With {.Path = New PropertyPath(sName)}
				view.Columns.Add(column)
			Next
			lstMain.View = view

			' Loaded can fire again when the control re-enters the visual tree, and clearing here
			' keeps rows from being added twice.
			lstMain.Items.Clear()
			Dim arrNames() As String = TargetDataKonfigs.Split("|")
			For Each sName As String In arrNames
				Try
					' The name is registered in the cache first, so the lookup below can find an
					' entry even if no data for it has arrived yet.
					Call CacheInstance.AddToDataKCollIfNotExists(sName)

					Dim itm As New ListViewItem()
					Dim dk As clsDataKonfig = Nothing
					' If the lookup fails, an unbound row is still added, so the list keeps one
					' row per configured name and in the same order.
					If CacheInstance.NewDKCacheDictionary.TryGetValue(sName, dk) = True Then
						itm.SetBinding(ContentControl.ContentProperty, New Binding() With {.Source = dk})
					End If
					lstMain.Items.Add(itm)

				Catch ex As Exception
					' A failure for one name is logged and the loop moves on, so the other rows
					' are still built.
					Logging.LogError(ex)
				End Try
			Next

		Catch ex As Exception
			Logging.LogError(ex)
		End Try
	End Sub

End Class
