' 014 imports these namespaces (using SiMon_Compilation.Core / .ExceptionHandling); nothing in the code says what they hold.
Namespace Core
    Friend Module NamespaceMarker
    End Module
End Namespace
Namespace ExceptionHandling
    Friend Module NamespaceMarker
    End Module
End Namespace
