''' <summary>
''' Declares schreibeLastgang, which returns a Long for a ByRef clsLastgang, and loads of either all
''' entries or one entry by sname.
''' </summary>
Public Interface IDBHandlerLastgang

    Function schreibeLastgang(ByRef Lastgang As SiMon_Classes.clsLastgang) As Long
    Function LoadAllLastgaenge() As Concurrent.BlockingCollection(Of SiMon_Classes.clsLastgang)
    Function LoadSingleLastgang(sname As String) As SiMon_Classes.clsLastgang

End Interface
