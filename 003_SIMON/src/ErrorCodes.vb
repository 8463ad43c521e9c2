' Reserves Integer.MinValue as the result code for a failed scalar read.
Imports SIMON
Namespace Global.SIMON
Public Module ErrorCodes
    Public Const ScalarError As Integer = Integer.MinValue
End Module

End Namespace
