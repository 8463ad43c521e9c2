Imports System.Runtime.CompilerServices
Imports SiMon_Classes
Imports SiMon_Classes.clsDataKonfig

Public Module clsDataKonfigExtensions
    <Extension>
    Public Function GetWriteActions(ByVal dk As clsDataKonfig) As List(Of clsDataKonfig.DelegateCheckNoType)
        If dk Is Nothing Then
            Return New List(Of DelegateCheckNoType)
        End If

        Select Case dk.valuetyp
            Case DataKonfigTyp.integer
                Return (dk.WriteCheckList_Integer)
            Case DataKonfigTyp.bool
                Return (dk.WriteCheckList_Bool)
            Case DataKonfigTyp.numeric
                Return (dk.WriteCheckList_Numeric)
            Case DataKonfigTyp.string
                Return (dk.WriteCheckList_String)
            Case DataKonfigTyp.blob
                Return (dk.WriteCheckList_Blob)
            Case DataKonfigTyp.datetime
                Return (dk.WriteCheckList_DateTime)
            Case Else
                Return New List(Of DelegateCheckNoType)
        End Select
    End Function
End Module
