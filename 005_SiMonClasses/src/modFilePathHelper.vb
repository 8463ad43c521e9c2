''' <summary>Contains helper methods for build file paths.</summary>
Public Module modFilePathHelper

    Public ReadOnly Property AssemblyDirectory As String
        Get
            Dim Output = System.AppContext.BaseDirectory

            ' Removes a trailing separator so callers can add their own, e.g. "C:\app\"
            ' becomes "C:\app".
            Return Output.TrimEnd(IO.Path.DirectorySeparatorChar)
        End Get
    End Property

End Module
