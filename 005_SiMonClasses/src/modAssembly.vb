' Reports the folder and version of assemblies through reflection, mainly for the assembly that
' holds this module.
Imports System
Imports System.Reflection

Public Module modAssembly

    Public Property AssemblyAnchor As Integer

    Public Function GetAssemblyPath() As String

        ' GetExecutingAssembly is resolved inside this module, so the result is this library's
        ' folder, which may differ from the calling program's folder.
        Dim executingAssembly As Assembly = System.Reflection.Assembly.GetExecutingAssembly
        Dim assemblyPath As String = executingAssembly.Location

        Return IO.Path.GetDirectoryName(assemblyPath)

    End Function

    Public Function GetAssemblyVersion() As Version

        Dim executingAssembly As Assembly = System.Reflection.Assembly.GetExecutingAssembly
        Dim assemblyName = executingAssembly.GetName

        Return assemblyName.Version

    End Function

    Public Function GetAssemblyVersion(assembly As Assembly) As Version

        Dim assemblyName = assembly.GetName

        Return assemblyName.Version

    End Function

    Public Function GetSimonAssemblyVersion() As Version

        ' Yields the same assembly as the parameterless overload, but finds it through the
        ' module's type instead of the executing assembly.
        Dim simonAssembly As Assembly = GetType(modAssembly).Assembly
        Return GetAssemblyVersion(simonAssembly)

    End Function

End Module
