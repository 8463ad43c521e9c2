''' <summary>
''' Holds SQL server, database, user and password settings as strings.
''' </summary>
Public Class clsConnectionClass

    Public Property SQLSERVER As String
    Public Property SQLDB As String
    Public Property SQLUSER As String
    Public Property SQLPASS As String


End Class
