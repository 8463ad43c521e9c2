' Declares reads of stored history values for a DataKonfig ID: with an optional TOP count, bounded
' by Von and Bis as objects or as a String, or formatted by a clsLastgang.CalculationMode. It also
' declares DeleteHistoryValuesForDBCleaner, which takes a value table name and a count of values
' to keep, and LoadDataKonfigByDatum, which returns a BlockingCollection.
Imports System.Collections.ObjectModel

Public Interface IDBHandlerHistory


#Region "History"


    ' ================== original Load History, up to Top # of values ==================================
    Function LoadAllWerteByDataKonfig(ID As Long, Optional Upload As Boolean = False, Optional TOP As Long = 0) As ObservableCollection(Of SiMon_Classes.clsValueDate)
    Function LoadAllWerteByDataKonfigAndREALTime(ID As Long, Von As Date, Bis As Date) As List(Of SiMon_Classes.clsValueDate)
    Function LoadAllWerteByDataKonfigAndREALTimeIntoDataTable(ID As Long, Von As Date, Bis As Date) As String
    Function LoadWerteByDataKonfigAndTop(ID As Long, Optional TOP As Long = 0) As ObservableCollection(Of SiMon_Classes.clsWertMig)


#Region "Datatable - needed for Mail versendung datatable"

    ''' <summary>
    ''' Overloads the single-ID String read with an array of IDs.
    ''' </summary>
    Function LoadAllWerteByDataKonfigAndREALTimeIntoDataTable(IDs() As Long, Von As Date, Bis As Date) As String

#End Region  'Datatable - needed for Mail versendung datatable

#End Region 'History


    Function LoadFormattedHistoryByDKIDWithinTimeframe(ID As Long, Modus As SiMon_Classes.clsLastgang.CalculationMode, Von As Date, Bis As Date) As List(Of SiMon_Classes.LastgangHistoryValue)

    Function DeleteHistoryValuesForDBCleaner(ID As Long, valueTable As String,
                                          valuesToKeep As Long) As Integer

    Function LoadDataKonfigByDatum(_datum As Date) As Concurrent.BlockingCollection(Of SiMon_Classes.clsDataKonfig)

End Interface
