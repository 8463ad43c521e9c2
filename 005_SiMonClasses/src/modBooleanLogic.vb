''' <summary>
''' Returns True only when no argument is False, which includes the case of no arguments; the result
''' is boxed as an Object.
''' </summary>
Public Module modBooleanLogic

    Public Function AllTrue(ParamArray values As Boolean()) As Object

        For Each value As Boolean In values

            If Not value Then Return False

        Next

        Return True

    End Function

End Module
