''' <summary>
''' Mit diesem Objekt können Environmentvariablen um den gefundenen Wert ergänzt werden
''' </summary>
Public Class clsEnvironmentVariableArgs
    Inherits System.EventArgs

    Public Property Variable As String

    ''' <summary>
    ''' Starts as Nothing; a handler fills in the value found for Variable.
    ''' </summary>
    Public Property Value As String
End Class
