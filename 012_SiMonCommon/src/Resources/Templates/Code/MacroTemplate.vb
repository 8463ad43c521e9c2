$namespaces$
''' <summary>
''' Same pattern: meta-information and file content fill the MacroCode body.
''' </summary>
Public Class $class-name$
    Implements IMacroCode

    Public Sub MacroCode(Cache As clsCache) Implements IMacroCode.MacroCode
$meta-information$$file-content$
    End Sub
End Class
