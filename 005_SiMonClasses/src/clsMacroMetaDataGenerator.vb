' Produces metadata for macro templates and for macros built from them. The constructor reads the
' template's code lines and metadata through the parser, keeps a deep-cloned working copy, and
' collects its input DKs along with the subset that may be replaced. It also decides where the
' metadata line goes and whether it replaces or is inserted. TryGenerateFullMacroTemplateCode
' splices the working copy back into the template code. AddOrUpdateInputReplacement fills a
' replacement table, which GenerateMacroMetaData combines with the config ID and the template
' sName for a templated macro; replacements never change the template metadata.
Imports System.Text
Imports Newtonsoft.Json

Public Class clsMacroMetaDataGenerator
    Implements IMacroMetaDataGenerator

    Friend ReadOnly _Parser As IMacroTemplateMetaDataParser

    ''' <summary>
    ''' _AvailableInputs holds every input DK of the metadata, and _ReplaceableInputs holds only
    ''' those accepted by IsIOAReplaceableInput. GenerateWorkingCopyFromMetaData refills both
    ''' together.
    ''' </summary>
    Friend ReadOnly _AvailableInputs As New List(Of clsIODKMetaData)
    Friend ReadOnly _ReplaceableInputs As New List(Of clsIODKMetaData)
    ''' <summary>
    ''' Holds one replacement per input PName; a later call for the same name overwrites the earlier
    ''' one.
    ''' </summary>
    Friend ReadOnly _MacroReplaces As New Dictionary(Of String, clsMacroReplacesMetaData)
    Friend ReadOnly _MacroCodeLines As New List(Of String)

    ''' <summary>
    ''' Line of the meta information inside the macro code
    ''' </summary>
    Friend ReadOnly _MetaDataCodeLine As Integer
    ''' <summary>
    ''' Defines how to handle the existing code line in <see cref="_MetaDataCodeLine"/> <see cref="CodeLineBehaviour"/>
    ''' </summary>
    Friend ReadOnly _MetaDataCodeLineBehaviour As CodeLineBehaviour

    Friend _MacroConfigID As String = ""
    Friend _WorkingMetaDataCopyForTemplate As clsMacroTemplateMetaData
    Friend _AllowSettingMetaData As Boolean

    Private Const _MetaFormat As String = "'meta: {0}"

    Public Sub New(parser As IMacroTemplateMetaDataParser, Optional existingMetaData As clsMacroTemplateMetaData = Nothing)
        If parser Is Nothing Then
            Throw New ArgumentNullException
        End If

        _Parser = parser

        Dim setCodeLines = TrySetMacroCodeLines(parser)
        If Not setCodeLines Then
            Throw New ArgumentException("Could not set macro code lines")
        End If

        Dim DoesTriggerDKExists = parser.DoesTriggerDKExists()

        Dim metaDataExists = parser.HasMetaData()
        Dim metaDataLine As Integer = -1
        Dim isMetaDataInCorrectFormat = parser.IsMetaDataInCorrectFormat(metaDataLine)
        ' In every branch, a supplied existingMetaData takes precedence over the parser's result.
        Dim getMetaData As Func(Of clsMacroTemplateMetaData, clsMacroTemplateMetaData) = Function(meta) If(existingMetaData, meta)

        If metaDataExists Then
            If isMetaDataInCorrectFormat Then
                GenerateWorkingCopyFromMetaData(getMetaData(parser.GetFullMetaData()))
                _MetaDataCodeLine = metaDataLine
                _MetaDataCodeLineBehaviour = CodeLineBehaviour.Replace
                _AllowSettingMetaData = True
            Else
                ' Malformed metadata still produces a working copy built from empty metadata, but
                ' generation of template code is disabled.
                GenerateWorkingCopyFromMetaData(getMetaData(parser.GetEmptyMetaData()))
                _AllowSettingMetaData = False
            End If
        Else
            GenerateWorkingCopyFromMetaData(getMetaData(parser.GetEmptyMetaData()))
            _AllowSettingMetaData = True
            _MetaDataCodeLine = If(DoesTriggerDKExists, 2, 1)
            _MetaDataCodeLineBehaviour = CodeLineBehaviour.Add

            Exit Sub
        End If

        ' This check is reached only when metadata was found, in either format.
        If _WorkingMetaDataCopyForTemplate Is Nothing Then
            Throw New ArgumentException("Could not create working metadata copy")
        End If

    End Sub

    Private Function TrySetMacroCodeLines(parser As IMacroTemplateMetaDataParser) As Boolean
        Dim codelines = parser?.GetMacroCodeLines()
        If codelines Is Nothing Then
            Return False
        End If

        _MacroCodeLines.AddRange(codelines)
        Return True
    End Function

    ''' <summary>
    ''' An input counts as replaceable only if it is an input element marked as a placeholder with a
    ''' non-blank PName. For example, a placeholder with a blank PName is excluded and cannot be
    ''' targeted by AddOrUpdateInputReplacement.
    ''' </summary>
    Private Shared Function IsIOAReplaceableInput(ioItem As clsIODKMetaData) As Boolean
        If Not ioItem.IOElementType = IOElementType.Input Then
            Return False

        End If

        If Not ioItem.IsPlaceholder Then
            Return False

        End If

        If String.IsNullOrWhiteSpace(ioItem.PName) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Inputs are taken from the passed metadata rather than from the clone. Both lists are cleared
    ''' first, so repeated calls do not accumulate entries.
    ''' </summary>
    Private Sub GenerateWorkingCopyFromMetaData(metaData As clsMacroTemplateMetaData)
        _WorkingMetaDataCopyForTemplate = metaData.DeepClone()
        Dim inputsAvailable = metaData.InputDKs
        Dim replaceIputsAvailable = inputsAvailable.Where(Function(x) IsIOAReplaceableInput(x)).ToList()

        _AvailableInputs.Clear()
        _AvailableInputs.AddRange(inputsAvailable)

        _ReplaceableInputs.Clear()
        _ReplaceableInputs.AddRange(replaceIputsAvailable)
    End Sub

    Public Sub UpdateMacroConfigID(id As String) Implements IMacroMetaDataGenerator.UpdateMacroConfigID
        _MacroConfigID = id
    End Sub

    Public Sub UpdateMacroConfigID(id As Guid) Implements IMacroMetaDataGenerator.UpdateMacroConfigID
        _MacroConfigID = id.ToString()
    End Sub

    ''' <summary>
    ''' Adds or updates the replacement value &amp; type of a specific input.
    ''' </summary>
    ''' <param name="inputIdentifier">Name/Identifier of the input that should be replaced/updated</param>
    ''' <param name="replacementValue">Value as replacement</param>
    ''' <param name="dataType"><see cref="clsDataKonfig.DataKonfigTyp"/> of the replacement</param>
    ''' <returns>Whether the input was replaced successfully</returns>
    Public Function AddOrUpdateInputReplacement(inputIdentifier As String, replacementValue As String, dataType As clsDataKonfig.DataKonfigTyp, Optional replacementType As MetaValueInputType = MetaValueInputType.DataKonfig) As Boolean Implements IMacroMetaDataGenerator.AddOrUpdateInputReplacement
        ' The PName match is exact and case-sensitive. Inputs that are not replaceable are
        ' rejected with a trace message and False.
        Dim replaceableInput = _ReplaceableInputs.FirstOrDefault(Function(x) x.PName.Equals(inputIdentifier))

        If replaceableInput Is Nothing Then
            Trace.WriteLine($"Cannot replace sname for input {inputIdentifier}, because PName was not set")
            Return False
        End If


        Dim newMacroReplacement As New clsMacroReplacesMetaData With {.ValueType = dataType, .InputType = replacementType, .Value = replacementValue}

        If _MacroReplaces.ContainsKey(inputIdentifier) Then
            _MacroReplaces(inputIdentifier) = newMacroReplacement
        Else
            _MacroReplaces.Add(inputIdentifier, newMacroReplacement)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Serializes the working copy, so replacements added through AddOrUpdateInputReplacement do
    ''' not appear here.
    ''' </summary>
    Public Function GenerateMacroTemplateMetaDataString() As String Implements IMacroMetaDataGenerator.GenerateMacroTemplateMetaDataString
        Dim json = JsonConvert.SerializeObject(_WorkingMetaDataCopyForTemplate)

        If String.IsNullOrWhiteSpace(json) Then
            Return Nothing
        End If

        Dim result = String.Format(_MetaFormat, json)
        Return result
    End Function

    Public Function GenerateMacroTemplateMetaData() As clsMacroTemplateMetaData Implements IMacroMetaDataGenerator.GenerateMacroTemplateMetaData
        Return _WorkingMetaDataCopyForTemplate
    End Function

    Public Function TryGenerateFullMacroTemplateCode(ByRef output As String) As Boolean Implements IMacroMetaDataGenerator.TryGenerateFullMacroTemplateCode
        output = Nothing

        If Not _AllowSettingMetaData Then
            Return False

        End If

        Dim resultBuilder As New StringBuilder
        Dim metaCodeLine As Integer = _MetaDataCodeLine - 1 'subtract 1, because code line is "1" based index and array is "0" based

        ' The code lines are fetched from the parser again at this point instead of being taken
        ' from _MacroCodeLines.
        Dim oldCodeLines As String() = _Parser.GetMacroCodeLines()
        Dim newMetaString = GenerateMacroTemplateMetaDataString()

        For i = 0 To oldCodeLines.Length - 1

            If i = metaCodeLine Then
                resultBuilder.AppendLine(newMetaString) 'insert meta data as is

                If _MetaDataCodeLineBehaviour = CodeLineBehaviour.Add Then
                    resultBuilder.AppendLine(oldCodeLines(i)) 'insert existing code line
                End If

            Else
                resultBuilder.AppendLine(oldCodeLines(i)) 'insert existing code line
            End If


        Next

        If metaCodeLine >= oldCodeLines.Length Then
            resultBuilder.AppendLine(newMetaString) 'code is shorter than the meta line, append meta data at the end
        End If

        output = resultBuilder.ToString()
        Return True
    End Function


    Public Function GenerateMacroMetaDataString() As String Implements IMacroMetaDataGenerator.GenerateMacroMetaDataString
        Dim meta = GenerateMacroMetaData()
        Dim json = JsonConvert.SerializeObject(meta)

        If String.IsNullOrWhiteSpace(json) Then
            Return Nothing
        End If

        Dim result = String.Format(_MetaFormat, json)
        Return result
    End Function

    Public Function GenerateMacroMetaData() As clsMacroMetaData Implements IMacroMetaDataGenerator.GenerateMacroMetaData
        ' Built from the config ID (empty until UpdateMacroConfigID is called), the parser's sName
        ' as template name, and every stored replacement.
        Dim metaData As New clsMacroMetaData With {.ID = _MacroConfigID, .MacroTemplate = _Parser.GetSName(), .MetaMacroType = MetaMacroType.Templated}
        For Each kvp In _MacroReplaces
            metaData.Replaces.Add(kvp.Key, kvp.Value)
        Next

        Return metaData
    End Function

    ''' <summary>
    ''' Unlike the template variant, the macro code here is the metadata line alone; the result is
    ''' True when that line is not blank.
    ''' </summary>
    Public Function TryGenerateFullMacroCode(ByRef output As String) As Boolean Implements IMacroMetaDataGenerator.TryGenerateFullMacroCode
        output = GenerateMacroMetaDataString()
        Return Not String.IsNullOrWhiteSpace(output)
    End Function
End Class
