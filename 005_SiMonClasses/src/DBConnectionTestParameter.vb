''' <summary>
''' Holds a database type, server, location or alias, user name and port as read-only public fields,
''' set once in the constructor and passed around as one value.
''' </summary>
Public Class DBConnectionTestParameter
    Public ReadOnly DBServer As String
    Public ReadOnly DBLocationOrAlias As String
    Public ReadOnly User As String
    Public ReadOnly Port As Integer
    Public ReadOnly DBType As enumDBType
    Public Sub New(dBType As enumDBType, dBServer As String, dBLocationOrAlias As String, user As String, port As Integer)
        Me.DBType = dBType
        Me.DBServer = dBServer
        Me.DBLocationOrAlias = dBLocationOrAlias
        Me.User = user
        Me.Port = port
    End Sub
End Class
