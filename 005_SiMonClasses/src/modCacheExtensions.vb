Public Module modCacheExtensions
    ''' <summary>
    ''' Find a macrotemplate by name.
    ''' </summary>
    ''' <param name="cache">Cache, in which will be searched for the macro template.</param>
    ''' <param name="sname">Name of the searched macro template.</param>
    ''' <returns>The matching macro template.</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function FindMacroTemplate(ByVal cache As clsCacheBase, ByVal sname As String) As clsMacroVorlage
        ' A Nothing cache throws here.
        Return Find(cache.CachedMacroVorlagen, sname)
    End Function

    ''' <summary>
    ''' Find a macro by name.
    ''' </summary>
    ''' <param name="cache">Cache, in which will be searched for the macro.</param>
    ''' <param name="sname">Name of the searched macro</param>
    ''' <returns>The matching macro.</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function FindMacro(ByVal cache As clsCacheBase, ByVal sname As String) As clsMacro
        Return Find(cache.CachedMacros, sname)
    End Function

    ''' <summary>
    ''' Overloading by collection type lets callers get the concrete type back without a type
    ''' argument.
    ''' </summary>
    Public Function Find(ByVal collection As ICollection(Of clsMacroVorlage), ByVal sname As String) As clsMacroVorlage
        Return FindByIdentifier(collection, sname)
    End Function

    Public Function Find(ByVal collection As ICollection(Of clsMacro), ByVal sname As String) As clsMacro
        Return FindByIdentifier(collection, sname)
    End Function

    ''' <summary>
    ''' Returns the first item whose identifier matches by case-sensitive ordinal comparison, or
    ''' Nothing when none matches. A Nothing collection throws ArgumentNullException.
    ''' </summary>
    Public Function FindByIdentifier(Of T As {IDevOpsChangeable(Of T)})(ByVal collection As ICollection(Of T), ByVal identifier As String) As T
        Return collection.FirstOrDefault(Function(x) String.Equals(x.GetIdentifier(), identifier))
    End Function
End Module
