' Holds the upper length limit, 4000, for stored last-value text.
Imports SIMON
Namespace Global.SIMON
Public Module DBConstants
    Public Const MaxLengthLastValueText As Integer = 4000
End Module

End Namespace
