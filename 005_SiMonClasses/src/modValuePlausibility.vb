Public Module modValuePlausibility

#Region "Check DataKonfig Value Syntax"

  ''' <summary>
  ''' Checks value if it is of type dkValueType and returns either True or False.
  ''' </summary>
  ''' <param name="dkValueType">clsDataKonfig.DataKonfigTyp</param>
  ''' <param name="value">String</param>
  ''' <returns></returns>
  <System.Runtime.CompilerServices.Extension()>
  Function HasDKValueCorrectFormat(dkValueType As clsDataKonfig.DataKonfigTyp, value As String) As Boolean

    ' Nothing fails for every type, including _String.
    If value Is Nothing Then
      Return False
    End If

    Select Case dkValueType

      Case clsDataKonfig.DataKonfigTyp._Integer
        ' Accepts the full Long range, so 3000000000 passes even though it exceeds Integer.
        Return CType(TryParseLong(value), Boolean)

      Case clsDataKonfig.DataKonfigTyp._Bool
        ' Booleans are checked as integers, so "0" and "1" pass while "True" and "False" fail.
        Return CType(TryParseInteger(value), Boolean)

      Case clsDataKonfig.DataKonfigTyp._Numeric
        Return CType(TryParseDouble(value), Boolean)

      Case clsDataKonfig.DataKonfigTyp._String,
           clsDataKonfig.DataKonfigTyp._XAML
        ' Any string, including an empty one, is valid.
        Return True

      Case clsDataKonfig.DataKonfigTyp._DateTime
        ' A provider of Nothing means the current culture's date formats apply.
        Return Date.TryParse(value, Nothing)

      Case clsDataKonfig.DataKonfigTyp._nix
        Return False

    End Select

    ' Types not listed above are always rejected.
    Return False

  End Function

  ''' <summary>
  ''' Returns whether value can be parsed as Long.
  ''' </summary>
  ''' <param name="value"></param>
  ''' <returns></returns>
  Private Function TryParseLong(value As String) As Object
    Dim result As Long = 0L
    Return Long.TryParse(value, result)
  End Function

  ''' <summary>
  ''' Returns whether value can be parsed as Integer.
  ''' </summary>
  ''' <param name="value"></param>
  ''' <returns></returns>
  Private Function TryParseInteger(value As String) As Object
    Dim result As Integer = 0
    Return Integer.TryParse(value, result)
  End Function

  ''' <summary>
  ''' Returns whether value can be parsed as Double.
  ''' </summary>
  ''' <param name="value"></param>
  ''' <returns></returns>
  Private Function TryParseDouble(value As String) As Object
    Dim result As Double = 0.0
    Return Double.TryParse(value, result)
  End Function

#End Region

End Module
