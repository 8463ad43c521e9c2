''' <summary>
''' Immutable value that bundles a replacement string, an Integer MayBeStatic and a set of include
''' names. The constructor copies any given includes into a fresh HashSet, so the caller's set is
''' never shared. Empty holds an empty string, zero and an empty set, while a default-initialised
''' ReplaceResult leaves Includes as Nothing.
''' </summary>
Public Structure ReplaceResult

    Public Shared ReadOnly Empty As _
        New ReplaceResult("", 0, Nothing)

#Region "Fields"

    Public ReadOnly Replacement As String
    Public ReadOnly MayBeStatic As Integer
    Public ReadOnly Includes As HashSet(Of String)

#End Region

#Region "Constructor"

    Sub New(replacement As String,
            mayBeStatic As Integer,
            Optional includes As HashSet(Of String) = Nothing)

        Me.Replacement = replacement
        Me.MayBeStatic = mayBeStatic
        Me.Includes = New HashSet(Of String)

        If includes IsNot Nothing Then

            For Each s In includes

                Me.Includes.Add(s)

            Next

        End If

    End Sub

#End Region

End Structure
