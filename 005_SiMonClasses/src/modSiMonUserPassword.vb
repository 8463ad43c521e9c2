Imports System.Text

Public Module modSiMonUserPassword

#Region "Generate Random Password"

  ''' <summary>
  ''' Generates a password with random characters.
  ''' </summary>
  ''' <param name="passwordLength">Password length, set to less than 1 for variable lengths</param>
  ''' <param name="allowedChars">Characters to be used in random generation</param>
  ''' <param name="RngObj">Random number generator</param>
  ''' <param name="RngLengthMinIfEmpty">Min. Value for random password length generation if passwordLength is invalid</param>
  ''' <param name="RngLengthMaxIfEmpty">Max. Value for random password length generation if passwordLength is invalid</param>
  ''' <returns></returns>
  Function GenerateRandomPassword(Optional passwordLength As Integer = 15,
                                  Optional allowedChars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz1234567890!?&%$-_.",
                                  Optional RngObj As Random = Nothing,
                                  Optional RngLengthMinIfEmpty As Integer = 15,
                                  Optional RngLengthMaxIfEmpty As Integer = 20) As String

    ' allowedChars must not be Nothing. An empty set yields an empty password.
    If allowedChars.Length <= 0 Then Return ""
    If IsNothing(RngObj) Then RngObj = New CryptoRandom()
    If RngLengthMinIfEmpty <= 0 Then RngLengthMinIfEmpty = 15
    If RngLengthMaxIfEmpty <= 0 Then RngLengthMaxIfEmpty = 20
    ' The upper bound of Next is exclusive, so the defaults give a length of 15 to 19. If the
    ' minimum exceeds the maximum, Next throws.
    If passwordLength <= 0 Then passwordLength = RngObj.Next(RngLengthMinIfEmpty, RngLengthMaxIfEmpty)

    Dim sb As New StringBuilder()
    For i As Integer = 1 To passwordLength
      ' Each character is drawn uniformly by index from allowedChars, so repeats are possible.
      sb.Append(allowedChars(RngObj.Next(0, allowedChars.Length)))
    Next

    GenerateRandomPassword = sb.ToString()

  End Function

  ''' <summary>
  ''' Random number generator backed by a cryptographic source.
  ''' </summary>
  Private NotInheritable Class CryptoRandom
    Inherits Random

    Private ReadOnly _rng As Security.Cryptography.RandomNumberGenerator = Security.Cryptography.RandomNumberGenerator.Create()

    Protected Overrides Function Sample() As Double
      Dim bytes(7) As Byte
      _rng.GetBytes(bytes)
      ' The top 53 of 64 random bits divided by 2^53 give a value in [0, 1). All bits set gives
      ' (2^53 - 1) / 2^53, just below 1.
      Return (BitConverter.ToUInt64(bytes, 0) >> 11) / CDbl(1UL << 53)
    End Function

  End Class

#End Region

End Module
