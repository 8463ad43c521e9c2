$namespaces$
''' <summary>
''' The $...$ placeholders are replaced when code is generated from this template.
''' </summary>
Public Class $class-name$
$file-content$
End Class
