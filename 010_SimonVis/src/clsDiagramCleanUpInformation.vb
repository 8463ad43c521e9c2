''' <summary>
''' Immutable record of a clean-up request that names a data configuration, a diagram and a cutoff
''' time; ToString reads the diagram's settings hash, so Diagram must not be Nothing.
''' </summary>
Public Class clsDiagramCleanUpInformation
  Public ReadOnly Property DKSName As String
  Public ReadOnly Property Diagram As simonDiagramm2
  Public ReadOnly Property CleanUpTo As Date

  Public Sub New(dKSName As String, diagram As simonDiagramm2, cleanUpTo As Date)
    Me.DKSName = dKSName
    Me.Diagram = diagram
    Me.CleanUpTo = cleanUpTo
  End Sub

  Public Overrides Function ToString() As String
    Return $"Clean up: Datakonfig {Me.DKSName} for Diagram {Me.Diagram.DiagramSettings.SettingsHash} up to {Me.CleanUpTo}"
  End Function

End Class
