''' <summary>
''' A message structure for increasing the import counter.
''' </summary>
Public Class IncreaseImportCountMessage
End Class
