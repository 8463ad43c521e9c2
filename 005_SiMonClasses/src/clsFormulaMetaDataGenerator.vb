' Rewrites a formula's code so that it carries an up-to-date metadata line. The constructor asks
' the parser whether metadata exists and is well-formed. From that it fixes which 1-based line
' holds the metadata, and whether the new line replaces that line or is inserted before it.
' TryGenerateFullFormulaCode then re-reads the code lines from the parser and splices in JSON
' built from the current formula config ID. Existing metadata in the wrong format blocks
' generation entirely.
Imports Newtonsoft.Json

Public Class clsFormulaMetaDataGenerator
    Implements IFormulaMetaDataGenerator

    Friend ReadOnly _Parser As IFormulaMetaDataParser
    Friend ReadOnly _MacroCodeLines As New List(Of String)

    ''' <summary>
    ''' Line of the meta information inside the macro code
    ''' </summary>
    Friend ReadOnly _MetaDataCodeLine As Integer
    ''' <summary>
    ''' Defines how to handle the existing code line in <see cref="_MetaDataCodeLine"/> <see cref="CodeLineBehaviour"/>
    ''' </summary>
    Friend ReadOnly _MetaDataCodeLineBehaviour As CodeLineBehaviour

    ''' <summary>
    ''' Stays empty until UpdateFormulaConfigID is called, and it is the only value written into the
    ''' generated metadata.
    ''' </summary>
    Friend _FormulaConfigID As String = ""
    Friend _AllowSettingMetaData As Boolean

    Private Const _MetaFormat As String = "'meta: {0}"

    Public Sub New(parser As IFormulaMetaDataParser, Optional existingMetaData As clsFormulaMetaData = Nothing)
        If parser Is Nothing Then
            Throw New ArgumentNullException
        End If

        _Parser = parser

        Dim workingMetaDataCopyForTemplate As clsFormulaMetaData

        Dim setCodeLines = TrySetCodeLines(parser)
        If Not setCodeLines Then
            Throw New ArgumentException("Could not set macro code lines")
        End If

        Dim DoesTriggerDKExists = parser.DoesTriggerDKExists()

        Dim metaDataExists = parser.HasMetaData()
        Dim metaDataLine As Integer = -1
        Dim isMetaDataInCorrectFormat = parser.IsMetaDataInCorrectFormat(metaDataLine)
        ' A supplied existingMetaData takes precedence over whatever the parser returns.
        Dim getMetaData As Func(Of clsFormulaMetaData, clsFormulaMetaData) = Function(meta) If(existingMetaData, meta)

        If metaDataExists Then
            If isMetaDataInCorrectFormat Then
                workingMetaDataCopyForTemplate = getMetaData(parser.GetFullMetaData())
                _MetaDataCodeLine = metaDataLine
                _MetaDataCodeLineBehaviour = CodeLineBehaviour.Replace
                _AllowSettingMetaData = True
            Else
                workingMetaDataCopyForTemplate = getMetaData(parser.GetEmptyMetaData())
                _AllowSettingMetaData = False
            End If
        Else
            workingMetaDataCopyForTemplate = getMetaData(parser.GetEmptyMetaData())
            _AllowSettingMetaData = True
            _MetaDataCodeLine = If(DoesTriggerDKExists, 2, 1)
            _MetaDataCodeLineBehaviour = CodeLineBehaviour.Add
        End If


    End Sub

    ''' <summary>
    ''' Copies the parser's lines at construction time; a Nothing result makes the constructor
    ''' throw.
    ''' </summary>
    Private Function TrySetCodeLines(parser As IFormulaMetaDataParser) As Boolean
        Dim codelines = parser?.GetMacroCodeLines()
        If codelines Is Nothing Then
            Return False
        End If

        _MacroCodeLines.AddRange(codelines)
        Return True
    End Function

    Public Sub UpdateFormulaConfigID(id As String) Implements IFormulaMetaDataGenerator.UpdateFormulaConfigID
        _FormulaConfigID = id
    End Sub

    Public Function GenerateFormulaMetaDataString() As String Implements IFormulaMetaDataGenerator.GenerateFormulaMetaDataString
        Dim meta = GenerateFormulaMetaData()
        Dim json = JsonConvert.SerializeObject(meta)

        If String.IsNullOrWhiteSpace(json) Then
            Return Nothing
        End If

        Dim result = String.Format(_MetaFormat, json)
        Return result
    End Function

    Public Function GenerateFormulaMetaData() As clsFormulaMetaData Implements IFormulaMetaDataGenerator.GenerateFormulaMetaData
        Dim metaData As New clsFormulaMetaData With {.ID = _FormulaConfigID}

        Return metaData
    End Function

    Public Function TryGenerateFullFormulaCode(ByRef output As String) As Boolean Implements IFormulaMetaDataGenerator.TryGenerateFullFormulaCode
        ' output is Nothing whenever the method returns False.
        output = Nothing

        If Not _AllowSettingMetaData Then
            Return False

        End If

        Dim resultBuilder As New Text.StringBuilder
        Dim metaCodeLine As Integer = _MetaDataCodeLine - 1 'subtract 1, because code line is "1" based index and array is "0" based

        ' The lines are read from the parser again here instead of being taken from
        ' _MacroCodeLines.
        Dim oldCodeLines As String() = _Parser.GetMacroCodeLines()
        Dim newMetaString = GenerateFormulaMetaDataString()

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

End Class
