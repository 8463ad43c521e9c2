''' <summary>
''' Turns a Boolean into the database text "1" for True and "0" for False.
''' </summary>
Public Module modBoolExtensions
    <System.Runtime.CompilerServices.Extension>
    Public Function BoolToDBString(ByVal input As Boolean) As String
        If input Then
            Return "1"
        End If
        Return "0"
    End Function
End Module
