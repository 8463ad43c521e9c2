''' <summary>
''' String extensions for culture-invariant, case-insensitive comparison and search, fixed-width
''' padding, truncation, text-to-Boolean conversion and field extraction by separator. The
''' comparison helpers return False when either string is Nothing, and the search, prefix, suffix,
''' one-of and split helpers also return False on blank input. The Firebird conversion uses
''' Integer.Parse, which throws on bad text instead.
''' </summary>
Public Module modStringExtensions

  ''' <summary>
  ''' Compares two Strings without differentiate Upper and lower Case
  ''' </summary>
  ''' <remarks>same as system.text.compareoptions.IgnoreCase</remarks>
  <Runtime.CompilerServices.Extension()>
  Public Function EqualTo(ByVal s1 As String, ByVal s2 As String) As Boolean

    ' Two Nothing values are therefore not equal, while two empty strings are. Strings of
    ' different length are reported unequal before the culture-aware comparison runs.
    If s1 Is Nothing OrElse s2 Is Nothing Then Return False
    If Not s1.Length = s2.Length Then Return False

    Return s1.Equals(s2, StringComparison.InvariantCultureIgnoreCase)

  End Function

  ''' <summary>
  ''' Same checks and comparison as EqualTo.
  ''' </summary>
  <Runtime.CompilerServices.Extension()>
  Public Function EqualsInvariant(s1 As String, s2 As String) As Boolean
    If s1 Is Nothing OrElse s2 Is Nothing Then Return False
    If Not s1.Length = s2.Length Then Return False
    Return s1.Equals(s2, StringComparison.InvariantCultureIgnoreCase)
  End Function

  <Runtime.CompilerServices.Extension()>
  Public Function ContainsInvariant(s1 As String, s2 As String) As Boolean
    ' A blank search term returns False, not the True that IndexOf would give for an empty string.
    If String.IsNullOrWhiteSpace(s1) Then Return False
    If String.IsNullOrWhiteSpace(s2) Then Return False

    Return s1.IndexOf(s2, StringComparison.InvariantCultureIgnoreCase) >= 0
  End Function

  <System.Runtime.CompilerServices.Extension()>
  Public Function ContainsAnyInvariant(ByVal source As String, ParamArray substrings As String()) As Boolean
    If String.IsNullOrWhiteSpace(source) Then Return False

    For Each currentString In substrings
      ' Blank entries are skipped, so a list holding only blank terms yields False.
      If String.IsNullOrWhiteSpace(currentString) Then Continue For
      If source.IndexOf(currentString, StringComparison.InvariantCultureIgnoreCase) >= 0 Then
        Return True
      End If
    Next
    Return False
  End Function

  <Runtime.CompilerServices.Extension()>
  Public Function StartsWithInvariant(s1 As String, s2 As String) As Boolean
    If String.IsNullOrWhiteSpace(s1) Then Return False
    If String.IsNullOrWhiteSpace(s2) Then Return False

    Return s1.StartsWith(s2, StringComparison.InvariantCultureIgnoreCase)

  End Function

  ''' <summary>
  ''' As with StartsWithInvariant, a blank source or suffix returns False.
  ''' </summary>
  <Runtime.CompilerServices.Extension()>
  Public Function EndsWithInvariant(s1 As String, s2 As String) As Boolean
    If String.IsNullOrWhiteSpace(s1) Then Return False
    If String.IsNullOrWhiteSpace(s2) Then Return False

    Return s1.EndsWith(s2, StringComparison.InvariantCultureIgnoreCase)

  End Function

  ''' <summary>
  ''' Changes the Size of a String to the desired Length
  ''' by cutting of the end or adding spaces at it.
  ''' </summary>
  ''' <param name="inputString">String to change the size</param>
  ''' <param name="desiredLength">Size to change string to</param>
  ''' <param name="fillCharacter">Charater to fill string with, if necessary</param>
  ''' <param name="rightAligned">If String should be right aligned</param>
  <System.Runtime.CompilerServices.Extension()>
  Public Function SizeStringToLength(ByVal inputString As String, ByVal desiredLength As Integer,
                                     Optional ByVal fillCharacter As Char = " "c,
                                     Optional ByVal rightAligned As Boolean = False) As String

    ' Blank input, spaces included, becomes desiredLength fill characters; a negative length makes
    ' the String constructor throw.
    If String.IsNullOrWhiteSpace(inputString) Then Return New String(fillCharacter, desiredLength)

    If inputString.Length > desiredLength Then inputString = inputString.Substring(0, desiredLength)

    If rightAligned Then
      ' e.g. "abc" sized to 5 right-aligned gives "  abc"; "abcdef" sized to 4 gives "abcd"
      ' whichever way it is aligned.
      Return $"{New String(fillCharacter, desiredLength - inputString.Length)}{inputString}"
    Else
      Return $"{inputString}{New String(fillCharacter, desiredLength - inputString.Length)}"
    End If

  End Function

  <System.Runtime.CompilerServices.Extension()>
  Public Function IsNullOrEmpty(valueString As String) As Boolean
    Return String.IsNullOrEmpty(valueString)
  End Function

  <System.Runtime.CompilerServices.Extension()>
  Public Function IsNullOrWhiteSpace(valueString As String) As Boolean
    Return String.IsNullOrWhiteSpace(valueString)
  End Function

  <System.Runtime.CompilerServices.Extension()>
  Public Function EqualsOneOf(valueString As String, ParamArray compareValues As String()) As Boolean
    ' Matching here is ordinal ignore-case, unlike the invariant-culture helpers above; a blank
    ' value or blank candidate never matches.
    If String.IsNullOrWhiteSpace(valueString) Then Return False
    If compareValues Is Nothing OrElse Not compareValues.Length > 0 Then Return False
    For Each eachCompareValue In compareValues
      If String.IsNullOrWhiteSpace(eachCompareValue) Then Continue For
      If String.Equals(valueString, eachCompareValue, StringComparison.OrdinalIgnoreCase) Then
        Return True
      End If
    Next
    Return False
  End Function

  ''' <summary>
  ''' Truncates a string if it's over a certain Length and add a suffix if wanted (uses valueString.Substring)
  ''' If string is shorter that maxLength, nothing will happen.
  ''' </summary>
  ''' <param name="valueString">The string to modify.</param>
  ''' <param name="maxLength">The max Length the string should be.</param>
  ''' <param name="truncationSuffix">The String to append when the string is truncated.</param>
  <System.Runtime.CompilerServices.Extension()>
  Public Function Truncate(valueString As String, maxLength As Integer, Optional truncationSuffix As String = "") As String
    ' For a Nothing string the null-conditional Length makes the test Nothing, which If treats as
    ' False, so Nothing is returned. The suffix is added past maxLength, e.g. "abcdef", 3, "..."
    ' gives "abc...", six characters long.
    Return If(valueString?.Length > maxLength,
           valueString.Substring(0, maxLength) + truncationSuffix,
           valueString)
  End Function


#Region "SQL / FireBirdSQL"

  ''' <summary> Gets Boolean Status from value encoded as String </summary>
  ''' <remarks>Intended for FireBird SQL</remarks>
  <System.Runtime.CompilerServices.Extension()>
  Public Function FBStringToBool(valueString As String) As Boolean

    ' Integer.Parse throws on Nothing, blank or non-numeric text, and only the value 1 is True, so
    ' "2" or "-1" give False.
    Dim value As Integer = Integer.Parse(valueString)
    Return value = 1

  End Function

  ''' <summary>
  ''' Gets Boolean Status from value encoded as String 
  ''' </summary>
  ''' <remarks>Intended for SQL Servers</remarks>
  <System.Runtime.CompilerServices.Extension()>
  Public Function SQLStringToBool(valueString As String) As Boolean

    Dim value As Boolean = False
    ' Boolean.TryParse accepts only True/False text, case-insensitive, so "1" yields False here.
    If Not Boolean.TryParse(valueString, value) Then Return False
    Return value

  End Function

#End Region


#Region "Split"

  <System.Runtime.CompilerServices.Extension()>
  Public Function TryGetSplit(dataString As String, separator As Char, itemIndex As Integer, ByRef result As String) As Boolean
    result = String.Empty
    If String.IsNullOrWhiteSpace(dataString) Then Return False
    ' Empty entries are removed before indexing, so "a;;b" with index 1 gives "b", not an empty
    ' field.
    Dim splittedText As String() = dataString.Split({separator}, System.StringSplitOptions.RemoveEmptyEntries)
    If Not splittedText.Length > itemIndex Then Return False
    result = splittedText(itemIndex)
    Return Not String.IsNullOrWhiteSpace(result)
  End Function

  <System.Runtime.CompilerServices.Extension()>
  Public Function TryGetSplit(dataString As String, separator As String, itemIndex As Integer, ByRef result As String) As Boolean
    result = String.Empty
    If String.IsNullOrWhiteSpace(dataString) Then Return False
    ' The whole separator string is one delimiter, not a set of separate characters.
    Dim splittedText As String() = dataString.Split({separator}, System.StringSplitOptions.RemoveEmptyEntries)
    If Not splittedText.Length > itemIndex Then Return False
    result = splittedText(itemIndex)
    Return Not String.IsNullOrWhiteSpace(result)
  End Function

  <System.Runtime.CompilerServices.Extension()>
  Public Function TryGetSplit(dataString As String, separator As Char, itemIndex As Integer, minSplits As Integer, ByRef result As String) As Boolean
    result = String.Empty
    If String.IsNullOrWhiteSpace(dataString) Then Return False
    Dim splittedText As String() = dataString.Split({separator}, System.StringSplitOptions.RemoveEmptyEntries)
    ' At least minSplits parts must exist even when the wanted index is lower, e.g. index 0 with
    ' minSplits 3 fails on "a;b" although part 0 exists.
    Dim splitCount As Integer = Math.Max(itemIndex + 1, minSplits)
    If splittedText.Length < splitCount Then Return False
    result = splittedText(itemIndex)
    Return Not String.IsNullOrWhiteSpace(result)
  End Function

  <System.Runtime.CompilerServices.Extension()>
  Public Function TryGetSplit(dataString As String, separator As String, itemIndex As Integer, minSplits As Integer, ByRef result As String) As Boolean
    result = String.Empty
    If String.IsNullOrWhiteSpace(dataString) Then Return False
    Dim splittedText As String() = dataString.Split({separator}, System.StringSplitOptions.RemoveEmptyEntries)
    ' Same rule as the Char overload with minSplits, using the whole string as the delimiter.
    Dim splitCount As Integer = Math.Max(itemIndex + 1, minSplits)
    If splittedText.Length < splitCount Then Return False
    result = splittedText(itemIndex)
    Return Not String.IsNullOrWhiteSpace(result)
  End Function

#End Region


End Module
