' Builds WPF content from a stored schema or from raw XAML text. The replacer expands
' placeholders, the result is wrapped in a Grid and parsed with a shared XamlReader, and the root
' comes back as a FrameworkElement inside an XamlLoaderResult. The loader also tracks whether the
' output may be cached and gathers the include keys from each replacement it performs, so both
' values cover all loads done by one instance. Parse failures are logged and returned as results
' that carry the exception and, where possible, an excerpt around the failing line.
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports SiMon_Classes
Imports SiMon_Languages

Public Class SiMonXamlLoader
    Private ReadOnly _XamlReader As XamlReader = New XamlReader()
    Private ReadOnly _XamlReplacer As IXamlReplacer
    Private ReadOnly _SchemaProvider As XamlSchemaProvider
    ''' <summary>
    ''' Starts as True and can only be lowered. Once any load marks the output as non-cacheable,
    ''' later assignments are ignored for the rest of this instance's life.
    ''' </summary>
    Private _IsCacheable As Boolean = True

    Public Property IsCacheable As Boolean
        Get
            Return _IsCacheable
        End Get
        Set(value As Boolean)
            If Not _IsCacheable Then
                Exit Property
            End If
            _IsCacheable = value
        End Set
    End Property

    ''' <summary>
    ''' Collects keys across loads and is never cleared here, so the same growing set is handed to
    ''' every XamlLoaderResult.
    ''' </summary>
    Public ReadOnly Property Includes As HashSet(Of String) = New HashSet(Of String)

    Public Sub New(xamlReplacer As IXamlReplacer, schemaProvider As XamlSchemaProvider)
        _XamlReplacer = xamlReplacer
        _SchemaProvider = schemaProvider
    End Sub

    Public Function LoadXaml(schemaContent As String, Optional replaces() As String = Nothing, Optional targetSchemaIsXamlCode As Boolean = False, Optional isLazy As Boolean = False) As XamlLoaderResult
        Dim xamlCode As String = ""
        Dim xamlString As String = ""
        Dim result As Object = Nothing
        Dim element As FrameworkElement = Nothing

        Try
            'if nothing to replace, it may be cacheable
            If replaces IsNot Nothing AndAlso replaces.Length > 1 Then
                IsCacheable = False
            End If
            Dim xamlParserStopwatch = New XamlParserStopwatch()
            xamlParserStopwatch.BeginTracking()

            'GET XAML CODE...
            xamlCode = GetXamlCode(schemaContent, replaces, targetSchemaIsXamlCode, isLazy)
            xamlParserStopwatch.AdvanceTracking("GetXamlCode")
            xamlString = xamlCode

            'LOAD XAML CODE...
            result = LoadXamlCode(xamlCode)
            xamlParserStopwatch.AdvanceTracking("LoadXamlCode")

            'CAST LOADED CODE...
            TryCastingFrameworkElement(result, element)
            xamlParserStopwatch.EndTracking("TryCastingFrameworkElement")

            xamlParserStopwatch.PrintResults()

            ' Reports the cache flag as it stands after GetXamlCode. The element is Nothing when
            ' the parsed root is not a FrameworkElement.
            Return New XamlLoaderResult(element, xamlString, IsCacheable, Includes)
        Catch ex As XamlParseException
            Logging.LogError(ex)
            ' When the input was raw XAML, the excerpt gets a generic label instead of repeating
            ' the whole code.
            Dim targetSchema = If(targetSchemaIsXamlCode, "Custom xaml code", schemaContent)
            Dim possibleFaultyCode As String = TryFindingFaultyXamlCode(targetSchema, xamlString, ex, 5)
            If Not String.IsNullOrWhiteSpace(possibleFaultyCode) Then
                Dim faultyCodeEx = New Exception(possibleFaultyCode)
                Logging.LogError(faultyCodeEx)
            End If
            Return New XamlLoaderResult(xamlString, ex, possibleFaultyCode)
        Catch ex As Exception
            Logging.LogError(ex)
            Return New XamlLoaderResult(xamlString, ex)
        End Try
    End Function

    Private Function GetXamlCode(targetSchemaOrXamlCode As String, replaces As String(), targetSchemaIsXamlCode As Boolean, Optional isLazy As Boolean = False) As String
        Dim replacement As ReplaceResult
        If targetSchemaIsXamlCode Then
            If isLazy Then
                ' Raw XAML is always treated as non-cacheable. The second argument to the replacer
                ' is 0 here, while for schemas it is -1 only as long as caching is still possible.
                replacement = _XamlReplacer.ReplaceAllLazy(targetSchemaOrXamlCode, 0, replaces)
            Else
                replacement = _XamlReplacer.ReplaceAll(targetSchemaOrXamlCode, 0, replaces)
            End If
            IsCacheable = False
        Else
            Dim schema As clsSchemaXAML = _SchemaProvider.GetSchema(targetSchemaOrXamlCode)
            If schema Is Nothing Then
                ' An unknown schema name gives an empty Grid rather than an error, so the caller
                ' still gets a valid element.
                Return "<Grid/>"
            End If
            Dim bXAMLOfSchema = schema.bXAML
            If isLazy Then
                replacement = _XamlReplacer.ReplaceAllLazy(bXAMLOfSchema, If(IsCacheable, -1, 0), replaces)
            Else
                replacement = _XamlReplacer.ReplaceAll(bXAMLOfSchema, If(IsCacheable, -1, 0), replaces)
            End If

            ' The setter only lets the flag go from True to False, so a replacement that reports
            ' MayBeStatic cannot bring back caching that was already ruled out.
            IsCacheable = replacement.MayBeStatic
        End If

        ' Add includes to our global list
        For Each includeKey In replacement.Includes
            Includes.Add(includeKey)
        Next

        Dim msgList As List(Of String) = _XamlReplacer.GetErrorMessages()
        If msgList IsNot Nothing AndAlso msgList.Count > 0 Then
            For Each msg As String In msgList
                Logging.LogError(New Exception(msg))
            Next
        End If
        ' The messages are cleared after logging so the next load through the same replacer does
        ' not report them again.
        _XamlReplacer.ClearErrorMessages()

        ' The opening Grid tag sits on the same line as the first line of the replacement. This
        ' keeps the parser's line numbers matching the lines of xamlString used for the error
        ' excerpt.
        Dim result As String = "<Grid>" & replacement.Replacement & "</Grid>"

        Return result
    End Function

    Private Function LoadXamlCode(xamlCode As String) As Object
        Dim result As Object = Nothing

        ' Parsing uses the namespace mappings from CreateXamlParserContext, so the XAML text needs
        ' no xmlns declarations of its own.
        Dim context As ParserContext = CreateXamlParserContext()
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(xamlCode)
        Using xamlCodeStream As New MemoryStream(bytes)
            result = _XamlReader.LoadAsync(xamlCodeStream, context)
        End Using

        Return result
    End Function

    Private Shared Function TryCastingFrameworkElement(item As Object, ByRef result As FrameworkElement) As Boolean
        result = Nothing
        If item Is Nothing OrElse TypeOf item IsNot FrameworkElement Then
            Return False
        End If
        result = item
        Return result IsNot Nothing

    End Function


    ''' <summary>
    ''' Returns an empty string when there is no text or no exception, or when building the excerpt
    ''' fails. Otherwise it returns the message, a schema label and the lines around the reported
    ''' line.
    ''' </summary>
    Private Shared Function TryFindingFaultyXamlCode(targetSchema As String, xamlString As String, Optional exception As XamlParseException = Nothing, Optional linesBeforeAndAfter As Integer = 5) As String
        Dim result = New StringBuilder()
        Try
            If String.IsNullOrWhiteSpace(xamlString) Then
                Return ""
            End If
            If exception Is Nothing Then
                Return ""
            End If
            Dim faultyLineIndex As Integer = exception.LineNumber - 1
            Dim linesFrom As Integer = faultyLineIndex - linesBeforeAndAfter
            If linesFrom < 0 Then
                linesFrom = 0
            End If
            Dim linesTo As Integer = faultyLineIndex + linesBeforeAndAfter
            result.AppendLine(exception.Message)
            result.Append("(Schema: ").Append(targetSchema).Append(Resources.context_of_parse_exception).AppendLine()
            Dim line = ""
            Dim currentLineIndex = 0
            Dim collectLines = False
            Using reader = New StringReader(xamlString)
                line = reader.ReadLine()
                ' Stops after linesTo or at the end of the text, so a range that runs past the
                ' last line simply ends early.
                While (line IsNot Nothing AndAlso currentLineIndex <> linesTo + 1)
                    If (currentLineIndex = linesFrom) Then
                        collectLines = True
                    End If
                    If (collectLines) Then
                        result.AppendFormat("> {0}", line).AppendLine()
                        If (currentLineIndex = faultyLineIndex) Then
                            ' Marks the faulty line just below its own text.
                            result.Append("(EXCEPTION LINE)")
                        End If
                        result.AppendLine()
                    End If
                    currentLineIndex += 1
                    line = reader.ReadLine()
                End While
            End Using
        Catch ex As Exception
            Return ""
        End Try
        Return result.ToString()
    End Function

    ''' <summary>
    ''' Maps the empty and x prefixes to the standard WPF presentation and XAML namespaces, and adds
    ''' two clr-namespace prefixes for control libraries.
    ''' </summary>
    Private Shared Function CreateXamlParserContext() As ParserContext
        Dim parserContext As New ParserContext()
        parserContext.XmlnsDictionary.Add("", "http://schemas.microsoft.com/winfx/2006/xaml/presentation")
        parserContext.XmlnsDictionary.Add("x", "http://schemas.microsoft.com/winfx/2006/xaml")
        parserContext.XmlnsDictionary.Add("SimonVis", "clr-namespace:SimonVis;assembly=SiMon_ViewerLibrary")
        parserContext.XmlnsDictionary.Add("CommonControls", "clr-namespace:PelroVan.WPF.Controls;assembly=PelroVan.WPF")
        Return parserContext
    End Function

End Class
