Imports SQLite

''' <summary>
''' The debugger shows only WertNumeric and Datum, whatever DataType says.
''' </summary>
<DebuggerDisplay("V:{WertNumeric} | D:{Datum}")>
Public Class clsValueDate
    ''' <summary>
    ''' Referenz-ID des Datenkanals
    ''' </summary>
    ''' <returns></returns>
    Public Property refID As Long
    ''' <summary>
    ''' Werttyp
    ''' </summary>
    ''' <returns></returns>
    Public Property DataType As clsDataKonfig.DataKonfigTyp = clsDataKonfig.DataKonfigTyp._Numeric
    ''' <summary>
    ''' Zeitstempel des Messwertes
    ''' </summary>
    ''' <returns></returns>
    Public Property Datum As DateTime
    Public Property WertNumeric As Double
    Public Property WertInt As Long
    ''' <summary>
    ''' Merker für Logikwerte: 0=false; 1=true; -1 nichts
    ''' </summary>
    ''' <returns></returns>
    Public Property WertBool As Integer
    ''' <summary>
    ''' Ein Textwert
    ''' </summary>
    ''' <returns></returns>
    Public Property WertText As String
    Public Property WertDateTime As DateTime
    ''' <summary>
    ''' Laden dieses Wertes aus einer As-String-Konvertierung
    ''' </summary>
    ''' <returns></returns>
    Public Property WertAsString As String
    Public Property istOnline As Long

    ''' <summary>
    ''' Reads only the field that matches DataType. Bool gives 0, 1 or -1 as stored, DateTime
    ''' gives its Ticks converted to Double, and any other type gives NaN.
    ''' </summary>
    Public ReadOnly Property WertFromDataType As Double
        Get
            Select Case DataType
                Case clsDataKonfig.DataKonfigTyp._Integer
                    Return WertInt
                Case clsDataKonfig.DataKonfigTyp._Bool
                    Return WertBool
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    Return WertNumeric
                Case clsDataKonfig.DataKonfigTyp._DateTime
                    Return WertDateTime.Ticks
                Case Else
                    Return Double.NaN
            End Select
        End Get
    End Property
End Class

''' <summary>
''' SQLite-net table row. ID is assigned by the database on insert, so it stays 0 until then.
''' </summary>
Public Class clsStringStringKeyVal
    ''' <summary>
    ''' Referenz-ID
    ''' </summary>
    ''' <returns></returns>
    <PrimaryKey, AutoIncrement>
    Public Property ID As Integer
    Public Property Key As String
    Public Property Value As String
End Class
