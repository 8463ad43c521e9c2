''' <summary>
''' Replaces every dot with an underscore, so "a.b" becomes "a_b".
''' </summary>
Public Module modSNameReplaces

  Function ReplaceDotWithUnderscore(input As String) As String
    Return input.Replace(".", "_")
  End Function

End Module
