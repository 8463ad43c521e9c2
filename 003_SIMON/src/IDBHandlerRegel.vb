' Declares storage for clsRegel entries and their clsRegelDetail and clsRegelErg parts. Detail and
' Erg loads take an optional refsName that is empty by default, and LoadRegeln takes a WithDetail
' flag that is True by default. The Loesche members for details and Erg entries are overloaded by
' Long ID and by sName. Their schreibe members return Long, while those for clsRegel return
' Integer.
Imports System.Collections.ObjectModel

Public Interface IDBHandlerRegel

    Function LoadRegelnDetail(Optional refsName As String = "") As ObservableCollection(Of SiMon_Classes.clsRegelDetail)
    Function LoadRegelnErg(Optional refsName As String = "") As ObservableCollection(Of SiMon_Classes.clsRegelErg)
    Function LoadRegeln(Optional WithDetail As Boolean = True) As ObservableCollection(Of SiMon_Classes.clsRegel)
    Function LoescheRegelDetail(ID As Long) As Integer
    Function LoescheRegelDetail(sName As String) As Integer
    Function LoescheRegelErg(ID As Long) As Integer
    Function LoescheRegelErg(sName As String) As Integer
    Function schreibeRegelDetail(Regel As SiMon_Classes.clsRegelDetail) As Long
    Function schreibeRegelErg(Regel As SiMon_Classes.clsRegelErg) As Long
    Function schreibeRegelErgTry(Regel As SiMon_Classes.clsRegelErg) As Long
    Function schreibeRegelDetailBySName(Regel As SiMon_Classes.clsRegelDetail) As Long
    Function LoescheRegel(sName As String) As Integer
    Function schreibeRegelBySName(Regel As SiMon_Classes.clsRegel) As Integer
    Function schreibeRegel(Regel As SiMon_Classes.clsRegel) As Integer

End Interface
