''' <summary>
''' Looks up a clsDataKonfig by name; the XAML replacer uses one through its DatakonfigProvider
''' property.
''' </summary>
Public Interface IDatakonfigProvider
    Function GetDatakonfig(name As String) As clsDataKonfig
End Interface
