' Bundles a connection, a command and a reader, each paired with a Release flag that defaults to
' True; this class only stores the flags.
Imports System.Data.Common

Public Class clsDBCommandObjects
    Public Property Connection As DbConnection = Nothing
    Public Property ReleaseConnection As Boolean = True

    Public Property Command As DbCommand = Nothing
    Public Property ReleaseCommand As Boolean = True

    Public Property Reader As DbDataReader = Nothing
    Public Property ReleaseReader As Boolean = True
End Class
