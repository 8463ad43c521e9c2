Imports System.Runtime.CompilerServices
Imports SiMon_Classes
Imports SiMon_Classes.clsDataKonfig

Public Module clsDataKonfigExtensions
    ''' <summary>
    ''' Chooses the write-action list stored on dk by its valuetyp.
    ''' </summary>
    <Extension>
    Public Function GetWriteActions(ByVal dk As clsDataKonfig) As List(Of clsDataKonfig.DelegateCheckNoType)
        ' A Nothing dk or an unmatched valuetyp gets a new empty list that is not stored on dk, so
        ' items added to it are lost.
        If dk Is Nothing Then
            Return New List(Of DelegateCheckNoType)
        End If

        Select Case dk.valuetyp
            Case DataKonfigTyp._Integer
                Return (dk.WriteCheckList_Integer)
            Case DataKonfigTyp._Bool
                Return (dk.WriteCheckList_Bool)
            Case DataKonfigTyp._Numeric
                Return (dk.WriteCheckList_Numeric)
            Case DataKonfigTyp._String
                Return (dk.WriteCheckList_String)
            ' _XAML values use the Blob list.
            Case DataKonfigTyp._XAML
                Return (dk.WriteCheckList_Blob)
            Case DataKonfigTyp._DateTime
                Return (dk.WriteCheckList_DateTime)
            Case Else
                Return New List(Of DelegateCheckNoType)
        End Select
    End Function
End Module
