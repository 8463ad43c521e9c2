' Records the outcome of loading XAML code. The success constructor needs a parsed element and
' copies any include names it is given. The two failure constructors keep the code and the
' exception, and one of them also stores a parse exception and a debug code. Success is set only
' in these constructors, so callers check it before reading ParsedElement.
Imports System.Windows
Imports System.Windows.Markup

''' <summary>
''' Represents the result of a call for loading the contents of a .sxaml file through the XamlLoader.
''' </summary>
Public Class XamlLoaderResult

    Public Sub New(element As FrameworkElement, code As String, isCacheable As Boolean, Optional includes As HashSet(Of String) = Nothing)
        ' A success result without an element is refused, so ParsedElement is non-null whenever
        ' Success is True.
        If element Is Nothing Then Throw New ArgumentNullException(NameOf(element))
        _Success = True
        _ParsedXamlCode = code
        _ParsedElement = element
        _IsCacheable = isCacheable
        If includes IsNot Nothing Then
            For Each _include As String In includes
                Me.Includes.Add(_include)
            Next
        End If
    End Sub

    Public Sub New(code As String, exception As Exception)
        _Success = False
        _ParsedXamlCode = code
        _Exception = exception
    End Sub

    ''' <summary>
    ''' Here Exception and ParseException refer to the same object.
    ''' </summary>
    Public Sub New(code As String, exception As XamlParseException, issueDebugCode As String)
        _Success = False
        _ParsedXamlCode = code
        _Exception = exception
        _ParseException = exception
        _IssueDebugCode = issueDebugCode
    End Sub

    Public ReadOnly Property Success As Boolean

    Public ReadOnly Property ParsedElement As FrameworkElement

    Public ReadOnly Property ParsedXamlCode As String

    Public ReadOnly Property Exception As Exception

    Public ReadOnly Property ParseException As XamlParseException
    Public ReadOnly Property IssueDebugCode As String

    Public ReadOnly Property IsCacheable As Boolean

    Public ReadOnly Property Includes As New HashSet(Of String)
End Class
