''' <summary>
''' Holds a write's SQL text, any exception and a result status, which starts as unknown.
''' </summary>
Public Class clsDKWriteInformation
    Public Property SQLCommand As String = ""
    Public Property [SQLEx] As Exception = Nothing
    Public Property [SiMonRes] As DBDKWriteResultInfo = DBDKWriteResultInfo.unknown
End Class
