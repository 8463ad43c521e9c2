Imports SiMon_Classes

''' <summary>
''' Compilerflags, die von Compilerskripten abhängig sind. 
''' </summary>
Public Module VBCompilerFlags


    'Ergänzung 08.05.2023

    'weil man nicht immer den Compiler erweitern will.


    ''' <summary>
    ''' Erzeuge den Code für die Liste an Compilerflags.
    ''' </summary>
    ''' <param name="input">Liste an Compiler-Flags</param>
    ''' <returns>Den correct Source-Code-Snippet</returns>
    'References Code in Modi: MadCode, MadSchedule, Editors ###
    Friend Function GenerateCodeForCompilerFlags(ByVal input As List(Of String)) As String

        ' Stays empty when input is Nothing or holds only blank entries, so the caller gets ""
        ' rather than Nothing.
        Dim output As String = ""

        Try
            If input IsNot Nothing Then
                For Each element In input
                    If String.IsNullOrWhiteSpace(element) Then
                        Continue For
                    End If
                    ' Each line starts with a newline, so a non-empty result begins with a line
                    ' break and has none at the end. The StringBuilder overload does the reverse.
                    output &= vbNewLine & String.Format("#Const {0}", element)
                Next
            End If

        Catch ex As Exception
            ' Lines appended before the failure are kept and returned.
            LogError(ex, True)
        End Try

        Return output

    End Function

    ''' <summary>
    ''' Erzeugt zur Übergabeliste einen Unikaten Code-Block
    ''' Der zurückgegebene Codeblock enthaept keine überflüssigen Zeichen
    ''' </summary>
    ''' <param name="input">Liste an Compilerflags</param>
    ''' <param name="codeBuilder">Ausgabe des Ergebnisses</param>
    ''' <returns>Referenz zu den übergebenen Stringbuilder</returns>
    'References Code in Modi: MadCode, MadScedule, Editors ###
    Friend Function GenerateCodeForCompilerFlags(ByVal input As List(Of String),
                                                 ByRef codeBuilder As Text.StringBuilder) As Text.StringBuilder

        ' codeBuilder is only dereferenced for a non-blank entry, so with empty input a Nothing
        ' builder is handed back untouched.
        If input Is Nothing Then Return codeBuilder

        For Each element In input
            If String.IsNullOrWhiteSpace(element) Then
                Continue For
            End If
            ' Entries are written verbatim after "#Const ", so each must already be a complete
            ' "Name = Value" in Visual Basic syntax.
            codeBuilder.Append(String.Format("#Const {0}", element)).Append(vbNewLine)
        Next

        Return codeBuilder
    End Function

    ''' <summary>
    ''' Generiert die Compilerflags für den SiMon Host
    ''' </summary>
    ''' <param name="input">Assembly, die standardmäßig als kompiliert ausgegeben wird</param>
    ''' <param name="debuggerVersion">Kompiliere die AssemblyInformations-Klasse als Debuggerversion</param>
    ''' <returns>Neue Liste, anstatt die Referenz zu nutzen (Fall: keine Parameter übergeben)</returns>
    Public Function GetGarroDorCompilerFlags(ByVal input As Reflection.Assembly,
                                              ByVal debuggerVersion As Boolean) As List(Of String)

        Dim output As New List(Of String)

        '26.02.2025
        '(Neue Compilerflag-Generierungsstrategie)
        'Version, eventuell DEBUG usw. processieren.
        'Dann per SiMonMacro-Selection, die CommonMacroCode auswählt, kann man wie gewünscht kompilieren und der CommonMacroCode wird nur dan präsent sein!

        GetGarroDorCompilerFlags(input, debuggerVersion, output)

        Return If(output, New List(Of String))
    End Function

    ''' <summary>
    ''' Generiert die Compilerflags für den SiMon Host
    ''' </summary>
    ''' <param name="input">Assembly, die standardmäßig als kompiliert ausgegeben wird</param>
    ''' <param name="debuggerVersion">Kompiliere die AssemblyInformations-Klasse als Debuggerversion</param>
    ''' <param name="output">Referenz parameter, sodass man eine bestehende Liste befüllen kann.</param>
    Public Sub GetGarroDorCompilerFlags(ByVal input As Reflection.Assembly,
                                         ByVal debuggerVersion As Boolean,
                                         ByRef output As List(Of String))

        ' Because output is ByRef, a caller passing Nothing gets the new list back in its own
        ' variable.
        If output Is Nothing Then output = New List(Of String)

        ' This follows how this assembly itself was built, not the debuggerVersion argument.
        Dim x1 As Boolean = False
#If DEBUG Then
        x1 = True
#End If

        ' When false, DEBUG is left undefined instead of being set to False. In scripts an
        ' undefined constant in #If tests as false.
        If x1 Then output.Add("DEBUG = True")

        output.Add("Host = True")
        ' The doubled quotes produce #Const SiMonApplication = "Host", a string constant.
        output.Add("SiMonApplication = ""Host""")

        Dim cVersion As Version = modAssembly.GetSimonAssemblyVersion()
        Dim cSimonVersion As String = GetSimonCompilerFormat(cVersion)
        output.Add(String.Format("SiMonVersion = {0}", cSimonVersion))
        output.Add(String.Format("Version = ""{0}""", cVersion))

    End Sub

    ''' <summary>
    ''' Specifisches Kompilieren von den Versionsnummern :-)
    ''' </summary>
    Private Function GetSimonCompilerFormat(ByVal version As Version) As String

        ' Minor, Build and Revision are padded to two digits, so numeric order matches version
        ' order only while each stays below 100. An undefined component (-1) formats as -01.
        Return String.Format("{0}{1:00}{2:00}{3:00}", version.Major, version.Minor, version.Build, version.Revision)

    End Function

End Module
