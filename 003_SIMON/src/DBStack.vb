' Value records for queued database calls and history points, plus a callback type for database
' updates.
Imports SIMON
Namespace Global.SIMON
Public Structure DBStackStruct
    Dim funcName As String
    Dim sName As String
    Dim ID As Int64
    Dim Wert As Object
    Dim Datum As Date
End Structure

Public Structure HistoryValueStruct
    Dim datum As Date
    Dim wert As Double
End Structure

''' <summary>
''' Output is passed ByRef, so the handler writes its integer result back to the caller.
''' </summary>
Public Delegate Sub DBUpdateDelegate(ByRef output As Integer, DBType As SiMon_Classes.DBConnectionType)
End Namespace
