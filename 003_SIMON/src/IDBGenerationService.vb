''' <summary>
''' Builds an SQLDBHandlingBase from a clsIniOutput, with CallBaseInit defaulting to True.
''' </summary>
Public Interface IDBGenerationService
    Function GetDB(Input As SiMon_Classes.clsIniOutput, Optional CallBaseInit As Boolean = True) As SQLDBHandlingBase
End Interface
