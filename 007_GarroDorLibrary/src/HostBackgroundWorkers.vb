Imports System.ComponentModel

''' <summary>
''' Worker of the rule module's pool; maybeBusy reserves it between selection and the end of
''' RunWorkerCompleted.
''' </summary>
Public Class clsBWRegeln
    Inherits BackgroundWorker
    Public Property maybeBusy As Boolean
End Class

''' <summary>
''' Worker of the formula module's pool; maybeBusy as in <see cref="clsBWRegeln"/>.
''' </summary>
Public Class clsBWFormeln
    Inherits BackgroundWorker
    Public Property maybeBusy As Boolean
End Class
