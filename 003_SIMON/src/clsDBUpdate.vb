''' <summary>
''' Links a current and a target version string to the delegate to run; the private parameterless
''' constructor means callers must supply all three.
''' </summary>
Public Class clsDBUpdate
    Public targetFunction As DBUpdateDelegate
    Private Sub New()
        'Nothing
    End Sub

    Public Sub New(cVersion As String, tVersion As String, tFunction As DBUpdateDelegate)
        currentVersion = cVersion
        targetVersion = tVersion
        targetFunction = tFunction
    End Sub

    Public Property currentVersion As String
    Public Property targetVersion As String
End Class
