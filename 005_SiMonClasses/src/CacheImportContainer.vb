''' <summary>
''' Each subclass fixes its import identifier and default file name through the constructor. Both
''' are read-only afterwards.
''' </summary>
Public MustInherit Class CacheImportContainer

  ''' <summary>
  ''' Any implementation shall have its own Import Identifier
  ''' </summary>
  Public Sub New(ByVal importIdentifier As SimonImportType, ByVal defaultImportFileName As String)

    _ImportIdentifier = importIdentifier
    _DefaultImportFileName = defaultImportFileName

  End Sub

  Public ReadOnly Property ImportIdentifier As SimonImportType
  Public ReadOnly Property DefaultImportFileName As String
  ''' <summary>
  ''' Returns a non-generic IEnumerable, so callers must cast the items themselves.
  ''' </summary>
  Public MustOverride Function GetImportedItems() As IEnumerable
  Public MustOverride Function ImportFromFile(ByVal settings As clsImportSettings, ByVal fileName As String) As ImportResult

  ''' <summary>
  ''' Imports the items to the cache from a given resource
  ''' </summary>
  Public MustOverride Function ImportFromResource(ByVal settings As clsImportSettings, ByVal resourceName As String) As ImportResult

End Class
