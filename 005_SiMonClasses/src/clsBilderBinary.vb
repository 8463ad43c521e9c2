' SQLite row holding raw image bytes, keyed by an auto-incremented ID.
Imports SQLite
Public Class clsBilderBinary
    <PrimaryKey>
    <AutoIncrement>
    Public Property ID As Integer
    Public Property BinaryValue As Byte()

    Public Property HostName As String
    Public Property Orgname As String

End Class
