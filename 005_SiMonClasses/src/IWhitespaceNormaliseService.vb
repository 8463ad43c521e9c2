''' <summary>
''' Checks a string for newline characters and normalises them.
''' </summary>
Public Interface IWhitespaceNormaliseService
    Function HasNewLineCharactersToNormalise(input As String) As Boolean
    Function NormaliseNewLineCharacters(input As String) As String
End Interface
