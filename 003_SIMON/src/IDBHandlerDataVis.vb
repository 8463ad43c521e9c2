''' <summary>
''' Declares history queries: value counts for a DataKonfig, optionally bounded by Von and Bis, and
''' all values for an ID as one String.
''' </summary>
Public Interface IDBHandlerDataVis

#Region "Visu"
    Function GetHistoryValueCount(dk As SiMon_Classes.clsDataKonfig) As Integer
    Function GetHistoryValueCount(dk As SiMon_Classes.clsDataKonfig, Optional Von As Date = Nothing, Optional Bis As Date = Nothing) As Integer

    Function GetHistoryValuesSingleString(ID As Long, Von As Date, Bis As Date) As String

#End Region


End Interface
