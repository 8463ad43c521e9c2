' Holds the outcome of one compilation: the success flag, the code as it was compiled, the
' compiled type, an instance of it and the compiler messages. The public constructor always marks
' a success. The Failure factory uses the private constructor with Success set to False and leaves
' the type and the instance as Nothing.
Imports System.Collections.ObjectModel

Public Class CodeCompilationResults
    Private Sub New(success As Boolean, messageOutput As ObservableCollection(Of String), Optional codeOutput As String = "")
        _Success = success
        ' A null collection becomes an empty one, so callers can enumerate MessageOutput without
        ' checking for Nothing.
        _MessageOutput = If(messageOutput, New ObservableCollection(Of String))
        _CodeOutput = codeOutput
    End Sub

    Public Sub New(codeOutput As String, assemblyOutput As Type, classObjectOutput As Object, messageOutput As ObservableCollection(Of String))
        _Success = True
        _CodeOutput = codeOutput
        _AssemblyOutput = assemblyOutput
        _ClassObjectOutput = classObjectOutput
        _MessageOutput = If(messageOutput, New ObservableCollection(Of String))
    End Sub

    ''' <summary>
    ''' CodeOutput defaults to an empty string, but a caller can pass the failed code so it stays
    ''' available next to the error messages.
    ''' </summary>
    Public Shared Function Failure(messageOutput As ObservableCollection(Of String), Optional codeOutput As String = "") As CodeCompilationResults
        Return New CodeCompilationResults(False, messageOutput, codeOutput)
    End Function

    Public ReadOnly Property Success As Boolean
    Public ReadOnly Property CodeOutput As String
    Public ReadOnly Property AssemblyOutput As Type
    Public ReadOnly Property ClassObjectOutput As Object
    Public ReadOnly Property MessageOutput As ObservableCollection(Of String)
    Public ReadOnly Property SymbolDictionary As Dictionary(Of String, String)
End Class
