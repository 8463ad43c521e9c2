' Declares a query contract, built on ISingleDBHandler, for obtaining provider-specific DbCommand
' and DbParameter objects and for running statements as reader, non-query or scalar calls. Every
' execute and maintenance member takes a DBConnectionType that defaults to Config, so another
' connection is used only when a caller passes one explicitly.
Imports System.Data.Common

Public Interface IDBCommonQueries
    Inherits ISingleDBHandler

#Region "Commands"
    ''' <summary>
    ''' Liefert DbCommand-Objekt für die aktuelle DB
    ''' </summary>
    Function GetDBCommand() As DbCommand

    ''' <summary>
    ''' Liefert DbParameter-Objekt für die aktuelle DB
    ''' </summary>
    Function GetDBParameter(name As String, value As Object) As DbParameter

#End Region


#Region "DB Maintenance"
    Sub DeleteAllFromTable(tablename As String, Optional ConnType As SiMon_Classes.DBConnectionType = SiMon_Classes.DBConnectionType.Config)

#End Region


#Region "DoExecute Methods"

    ''' <summary>
    ''' Because commandobj is ByRef, the call may reassign the caller's command variable as well as
    ''' returning the reader.
    ''' </summary>
    Function DoExecuteReader(_statement As String, ByRef commandobj As DbCommand,
                            Optional ConnType As SiMon_Classes.DBConnectionType = SiMon_Classes.DBConnectionType.Config) As DbDataReader

    ''' <summary>
    ''' SQLParameters defaults to Nothing, and entries for it can come from GetDBParameter.
    ''' </summary>
    Function DoExecuteNonQuery(_statement As String,
                            Optional ConnType As SiMon_Classes.DBConnectionType = SiMon_Classes.DBConnectionType.Config,
                            Optional SQLParameters As List(Of DbParameter) = Nothing) As Integer

    Function DoExecuteNonQuery(ByRef commandobj As DbCommand,
                            Optional ConnType As SiMon_Classes.DBConnectionType = SiMon_Classes.DBConnectionType.Config) As Integer

    ''' <summary>
    ''' Both scalar overloads are declared As Integer, so the single value comes back as an Integer
    ''' rather than as an Object.
    ''' </summary>
    Function DoExecuteScalar(_statement As String,
                            Optional ConnType As SiMon_Classes.DBConnectionType = SiMon_Classes.DBConnectionType.Config,
                            Optional SQLParameters As List(Of DbParameter) = Nothing) As Integer

    Function DoExecuteScalar(ByRef commandobj As DbCommand,
                            Optional ConnType As SiMon_Classes.DBConnectionType = SiMon_Classes.DBConnectionType.Config) As Integer


#End Region

End Interface
