''' <summary>
''' Reports whether an editor mode shows a second editor bar; only Selecting returns True, every
''' other mode returns False.
''' </summary>
Public Module CurrentEditorModeExtensions
    <Runtime.CompilerServices.Extension()>
    Public Function HasSecondEditorBar(ByVal editorMode As SiMon_Classes.CurrentEditorMode) As Boolean
        Select Case editorMode
            Case CurrentEditorMode.Selecting
                Return True
        End Select
        Return False
    End Function
End Module
