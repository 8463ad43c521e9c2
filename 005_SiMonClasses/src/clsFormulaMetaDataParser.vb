' Reads formula metadata from the first line of a formula's code and turns it into
' clsFormulaMetaData. It supplies the hooks that clsMetaDataParserBase declares: locating the meta
' line, converting its text by JSON deserialization, and providing an empty instance.
Imports Newtonsoft.Json

Public Class clsFormulaMetaDataParser
    Inherits clsMetaDataParserBase(Of clsFormulaMetaData)
    Implements IFormulaMetaDataParser


    ''' <summary>
    ''' Passes the formula's sName and formel to the base class. With parseData False, calling
    ''' ParseData is left to the caller.
    ''' </summary>
    Public Sub New(formula As clsFormel, Optional parseData As Boolean = True)
        MyBase.New(formula.sName, formula.formel)
        If parseData Then
            Me.ParseData()
        End If
    End Sub

    Public Function ParseMetaCodeToMetaData(metastring As String) As clsFormulaMetaData Implements IFormulaMetaDataParser.ParseMetaCodeToMetaData
        ' Blank input yields Nothing without attempting deserialization.
        If String.IsNullOrWhiteSpace(metastring) Then
            Return Nothing
        End If

        Dim result = JsonConvert.DeserializeObject(Of clsFormulaMetaData)(metastring)
        Return result
    End Function

    Protected Overrides Function ParseMetaStringToMetaData(metastring As String) As clsFormulaMetaData
        Return ParseMetaCodeToMetaData(metastring)
    End Function

    Protected Overrides Function GetEmptyMetaDataItem() As clsFormulaMetaData
        Return New clsFormulaMetaData
    End Function


    ''' <summary>
    ''' Only the first line is inspected. On a match it is returned whole with line number 1
    ''' (1-based); otherwise the line number stays -1. The macrocode argument is only tested for
    ''' blankness, and the lines themselves come from GetMacroCodeLines.
    ''' </summary>
    Protected Friend Overrides Function TryGetMetaString(macrocode As String, ByRef metaDataString As String, ByRef metaDataFoundInLine As Integer) As Boolean
        'See if any metadata is in the macro code.
        metaDataString = Nothing
        metaDataFoundInLine = -1
        If String.IsNullOrWhiteSpace(macrocode) Then
            Return False
        End If

        Dim macrocodelines As String() = Me.GetMacroCodeLines()
        If macrocodelines.Length < 1 Then
            Return False
        End If

        Dim metaline As String = Nothing

        Dim firstline = macrocodelines(0)
        Dim firstlineindex = -1 'line of meta data inside the macro code -> assume not found

        'see if the first line starts with meta data
        If StringStartsWith(firstline, _MetaIdentifier) Then
            metaline = firstline
            firstlineindex = 1 'Set metaline to code line 1
        End If

        If metaline Is Nothing Then
            Return False
        End If

        metaDataString = metaline
        metaDataFoundInLine = firstlineindex
        Return True
    End Function
End Class
