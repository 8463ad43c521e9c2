#Region "Imports"

Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json.Linq
Imports SiMon_Classes

#End Region ' Imports

#Region "BCF types"

''' <summary>
''' Import type for BCF
''' </summary>
Public Enum ImportTyp
    ''' <summary>
    ''' All is 0, so a new or unset ImportTyp reads as All.
    ''' </summary>
    All = 0
    ModelDepending = 1
End Enum

''' <summary>
''' Calculation type for BCF
''' </summary>
Public Enum CalculationTyp

    ''' <summary>
    ''' Unbestimmt
    ''' </summary>
    Undefined = 0

    ''' <summary>
    ''' Kein Recalc
    ''' </summary>
    None = 1

    ''' <summary>
    ''' Momentanwert
    ''' </summary>
    CurrentValue = 2

    ''' <summary>
    ''' Wert bei Script-Aufruf
    ''' </summary>
    IsValueAtScriptCall = 3

    ''' <summary>
    ''' Neuberechnung bei Script-Aufruf
    ''' </summary>
    RecalcAtScriptCall = 4

End Enum

''' <summary>
''' Calculation of BCF
''' </summary>
Public Enum BestimmenBerechnung

    ''' <summary>
    ''' wird jeder Script bestimmt
    ''' </summary>
    bei_jedem_Script = 1

    ''' <summary>
    ''' wird nur in tägliche Parameter bestimmt
    ''' </summary>
    bei_taeglichen_Script = 2

End Enum

''' <summary>
''' Berechnungsort des BCF
''' </summary>
Public Enum BerechenOrt

    ''' <summary>
    ''' kann tel. verändert werden
    ''' </summary>
    Inaktiv = 0

    ''' <summary>
    ''' rechnet auf der koppelstelle
    ''' </summary>
    Koppelstelle = 1

    ''' <summary>
    ''' rechnet zentral
    ''' </summary>
    Zentral = 2

End Enum

''' <summary>
''' Werte-Charakter eines BCF
''' </summary>
Public Enum BerechnungsCharakter
    ''' <summary>
    ''' none is 0, so an unset BerechnungsCharakter reads as none.
    ''' </summary>
    none = 0
    reiner_pAnlagenParameter = 1
    reines_Bilanzfeld = 2
End Enum

''' <summary>
''' Anlagenbx des Berechnungsfeldes ob leer,Sfeld zugewiesen oder Anlagenteil
''' </summary>
Public Enum enumAnlagenChar

    ''' <summary>
    ''' Anlagen_ es ist kein Anlagen_bx Id zugewiesen
    ''' </summary>
    Undefiniert = 0

    ''' <summary>
    ''' Anlagen_ zugewiesen, gilt auch für absolviereinheiten wie zähler
    ''' </summary>
    Anlagenteil = 1

End Enum

''' <summary>
''' methode zum zusammenführen von Bilanzfelder zu neuem Bilanzfeldwert
''' </summary>
Public Enum clsBilanzfeldMethode
    ''' <summary>
    ''' No member has 0, so an unset field of this type holds a number with no name here and
    ''' matches none of the members.
    ''' </summary>
    Differenz = 1
    Summe = 2
    Absolut_positive_Summe = 3
End Enum

''' <summary>
''' bilanziert das BCF den tag oder einen monatswert
''' </summary>
Public Enum DayMonth
    ''' <summary>
    ''' No member has 0, so an unset DayMonth is neither Tag nor Monat.
    ''' </summary>
    Tag = 1
    Monat = 2
End Enum

#End Region
