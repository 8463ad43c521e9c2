Imports System.Net.Http
Imports SiMon_Classes
Imports GarroDor.DB

''' <summary>
''' this item contains the minimal information to identify the forecast with the correct component and system
''' </summary>
Public Structure WetterStackStruct
    Public Name As String
    ''' <summary>
    ''' Coordinates are stored as text; no numeric range is enforced here.
    ''' </summary>
    Public longitude As String
    Public latitude As String
    Public zielausfuehrung As Date
End Structure
