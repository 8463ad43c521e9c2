' Bundles everything one compilation needs: the source code, an id for log entries, the cache
' reference, compiler flags, extra assemblies, custom imports and the compiler issues to ignore.
' The constructor turns missing optional arguments into empty lists or an empty string, so
' consumers never meet Nothing there. CodeInputIsMacroCode and CompilerIssuesToIgnore are set
' after construction.
Imports SiMon_Classes

Public Class CodeCompilationSettings

    Public ReadOnly Property CodeInput As String
    Public ReadOnly Property IdForLog As String
    Public ReadOnly Property CacheReference As clsCacheBase
    Public ReadOnly Property CompilerFlags As List(Of String)
    Public ReadOnly Property AdditionalAssemblies As List(Of Reflection.Assembly)
    Public ReadOnly Property CustomImports As String
    ''' <summary>
    ''' Gibt an, ob der Input-Code ein Makro ist. In diesem Fall wird im Log unterdrückt, dass das Makro eine leere ID enthält
    ''' </summary>
    ''' <returns></returns>
    Public Property CodeInputIsMacroCode As Boolean = True
    ''' <summary>
    ''' The property is read-only but the list is created here and can be changed, so callers add
    ''' ignore rules to this same instance.
    ''' </summary>
    Public ReadOnly Property CompilerIssuesToIgnore As List(Of IgnorableCompilerIssue) = New List(Of IgnorableCompilerIssue)

    Public Sub New(codeInput As String,
                   idForLog As String,
                   cacheReference As clsCacheBase,
                   Optional compilerFlags As List(Of String) = Nothing,
                   Optional additionalAssemblies As List(Of Reflection.Assembly) = Nothing,
                   Optional customImports As String = Nothing)
        _CodeInput = codeInput
        _IdForLog = idForLog
        _CacheReference = cacheReference
        ' If flags, assemblies or imports are omitted, they become empty values, so later code can
        ' loop over them or join them without null checks.
        _CompilerFlags = If(compilerFlags, New List(Of String))
        _AdditionalAssemblies = If(additionalAssemblies, New List(Of Reflection.Assembly))
        _CustomImports = If(customImports, String.Empty)
    End Sub

End Class

''' <summary>
''' One compiler issue to ignore: a description plus an expression to compare against. Both start as
''' empty strings rather than Nothing.
''' </summary>
Public Class IgnorableCompilerIssue
    Public Sub New()
        Description = String.Empty
        CompareExpression = String.Empty
    End Sub

    Public Property Description As String
    Public Property CompareExpression As String
End Class
