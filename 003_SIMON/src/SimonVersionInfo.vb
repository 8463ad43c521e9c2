''' <summary>
''' The version the engines' create-table code builds (the Firebird and SQL Server engines and the
''' table services stamp the same "10.5"). A new database starts here, and the update chain
''' (_DatabaseUpdates) then brings it to the newest version.
''' </summary>
Public NotInheritable Class SimonVersionInfo
    Public Const CurrentVersion As String = "10.5"
End Class
