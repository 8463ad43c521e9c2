Namespace $defaultnamespace$
    ''' <summary>
    ''' Placeholders set the class and namespace of the new control.
    ''' </summary>
    Public Class $safeitemrootname$
    End Class
End Namespace
