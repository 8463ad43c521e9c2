' Loads and removes Modbus master and slave configuration rows in the SQLite configuration
' database, as the SQLite side of the shared database-handling base class. Each method builds a
' fresh command with its own connection, binds name values as parameters, and releases its objects
' in Finally. The readers map columns into configuration objects and skip NULL columns, so
' properties keep the values a new object starts with. Slave loading calls the DK address reader
' once per slave row, and that reader fills unset data formats from the slave's defaults. The
' delete methods remove the parent row first, then the address rows keyed by its name, and add up
' the affected row counts.
Option Strict Off
Option Explicit On

Imports System.Collections.ObjectModel
Imports System.Data.Common
Imports Microsoft.Data.Sqlite
Imports SiMon_Classes
Imports SIMON


Partial Public Class SQLDBHandlingSQLite
    Inherits SQLDBHandlingBase

    ''' <summary>
    ''' Returns the write-address rows whose refsname equals sname, sorted by slave id; an unknown
    ''' name yields an empty list. On an exception the error is logged and the rows read so far are
    ''' still returned, so a caller cannot tell a failure from a short result.
    ''' </summary>
    Private Function ReadMasterWriteAddresses(ByVal sname As String) As List(Of clsConfigNModBusWriteAddr)
        Dim answer As New List(Of clsConfigNModBusWriteAddr)
        Dim cmd As New SqliteCommand
        Dim reader As SqliteDataReader = Nothing
        Dim rec As clsConfigNModBusWriteAddr
        Try
            ' The table name is formatted into the SQL text, while the caller's name is bound as
            ' the @sname parameter.
            cmd.CommandText = String.Format("SELECT * FROM {0} WHERE refsname = @sname ORDER BY SLAVEID",
                                                "TCONFIGNMODBUSMASTERWRITEADDR")
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sname", sname)
            ' Opens a connection to the configuration database for this call only; the Finally
            ' block releases it together with the command and reader.
            cmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            reader = cmd.ExecuteReader()
            While reader.Read()
                rec = New clsConfigNModBusWriteAddr()
                ' Each column is copied only when it is not NULL, so a NULL column leaves the
                ' property at its initial value.
                If Not IsDBNull(reader("refsname")) Then rec.RefSName = reader("refsname").ToString()
                If Not IsDBNull(reader("dk")) Then rec.DKNames = reader("dk").ToString()
                ' Convert.ToInt32 turns the stored integer into an Int32 before the enum cast; the
                ' format and data type columns below follow the same two steps.
                If Not IsDBNull(reader("functype")) Then rec.FuncType = CType(Convert.ToInt32(reader("functype")), SiMon_Classes.ModbusFunctionType)
                If Not IsDBNull(reader("slaveid")) Then rec.SlaveId = CType(reader("slaveid"), Integer)
                If Not IsDBNull(reader("regdataformat")) Then rec.RegDataFormat = CType(Convert.ToInt32(reader("regdataformat")), SiMon_Classes.ModbusDataFormat)
                If Not IsDBNull(reader("crossregdataformat")) Then rec.CrossRegDataFormat = CType(Convert.ToInt32(reader("crossregdataformat")), SiMon_Classes.ModbusDataFormat)
                If Not IsDBNull(reader("datatype")) Then rec.DataType = CType(Convert.ToInt32(reader("datatype")), SiMon_Classes.ModbusDataType)
                If Not IsDBNull(reader("startaddr")) Then rec.StartAddress = Convert.ToInt32(reader("startaddr"))
                If Not IsDBNull(reader("points")) Then rec.NumberOfPoints = Convert.ToInt32(reader("points"))
                If Not IsDBNull(reader("faktor")) Then rec.Faktor = Convert.ToDouble(reader("faktor"))
                If Not IsDBNull(reader("cyclesinterval")) Then rec.Cyclesinterval = Convert.ToInt32(reader("cyclesinterval"))
                answer.Add(rec)
            End While
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ' Runs on success and on failure alike, so the connection, command and reader are
            ' released even after a logged exception.
            ReleaseSqliteObjects(cmd.Connection, cmd, reader)
        End Try
        Return answer
    End Function

    ''' <summary>
    ''' Uses the same query shape, row filter and ordering as the write-address reader, but against
    ''' the read-address table, and casts the enum columns straight from the reader value. After a
    ''' failure it also logs and returns whatever rows it collected.
    ''' </summary>
    Private Function ReadMasterReadAddresses(ByVal sname As String) As List(Of clsConfigNModBusReadAddr)
        Dim answer As New List(Of clsConfigNModBusReadAddr)
        Dim cmd As New SqliteCommand
        Dim reader As SqliteDataReader = Nothing
        Dim rec As clsConfigNModBusReadAddr
        Try
            cmd.CommandText = String.Format("SELECT * FROM {0} WHERE refsname = @sname ORDER BY SLAVEID",
                                                "TCONFIGNMODBUSMASTERREADADDR")
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sname", sname)
            cmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            reader = cmd.ExecuteReader()
            While reader.Read()
                rec = New clsConfigNModBusReadAddr()
                If Not IsDBNull(reader("refsname")) Then rec.RefSName = reader("refsname").ToString()
                If Not IsDBNull(reader("dk")) Then rec.DKNames = reader("dk").ToString()
                If Not IsDBNull(reader("functype")) Then rec.FuncType = CType(reader("functype"), SiMon_Classes.ModbusFunctionType)
                If Not IsDBNull(reader("slaveid")) Then rec.SlaveId = CType(reader("slaveid"), Integer)
                If Not IsDBNull(reader("regdataformat")) Then rec.RegDataFormat = CType(reader("regdataformat"), SiMon_Classes.ModbusDataFormat)
                If Not IsDBNull(reader("crossregdataformat")) Then rec.CrossRegDataFormat = CType(reader("crossregdataformat"), SiMon_Classes.ModbusDataFormat)
                If Not IsDBNull(reader("datatype")) Then rec.DataType = CType(reader("datatype"), SiMon_Classes.ModbusDataType)
                If Not IsDBNull(reader("startaddr")) Then rec.StartAddress = Convert.ToInt32(reader("startaddr"))
                If Not IsDBNull(reader("points")) Then rec.NumberOfPoints = Convert.ToInt32(reader("points"))
                If Not IsDBNull(reader("faktor")) Then rec.Faktor = Convert.ToDouble(reader("faktor"))
                If Not IsDBNull(reader("cyclesinterval")) Then rec.Cyclesinterval = Convert.ToInt32(reader("cyclesinterval"))
                answer.Add(rec)
            End While
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSqliteObjects(cmd.Connection, cmd, reader)
        End Try
        Return answer
    End Function

    ''' <summary>
    ''' Loads every slave ordered by id and attaches its DK addresses. Unlike the address readers,
    ''' an exception makes this return Nothing instead of a partial collection.
    ''' </summary>
    Public Overrides Function readConfigModBusSlave() As ObservableCollection(Of clsConfigNModbusSlave)
        Dim answer As ObservableCollection(Of clsConfigNModbusSlave)
        Dim reader As SqliteDataReader = Nothing
        Dim rec As clsConfigNModbusSlave
        Dim collOfSlaves As New ObservableCollection(Of clsConfigNModbusSlave)
        Dim cmd As New SqliteCommand
        Try
            cmd.Connection = GetNewSqliteConnection()
            cmd.CommandText = String.Format("SELECT * FROM {0} ORDER BY id",
                                                ModbusTables.Slave)
            reader = cmd.ExecuteReader()
            While reader.Read()
                rec = New clsConfigNModbusSlave()
                If Not IsDBNull(reader("sname")) Then rec.SName = reader("sname").ToString()
                If Not IsDBNull(reader("bez")) Then rec.Bez = reader("bez").ToString()
                If Not IsDBNull(reader("port")) Then rec.Port = reader("port")
                If Not IsDBNull(reader("active")) Then rec.Aktiv = CType(reader("active"), Integer)
                If Not IsDBNull(reader("unitids")) Then rec.UnitIDs = reader("unitids").ToString()
                If Not IsDBNull(reader("defregdataformat")) Then rec.RegDataFormat = CType(reader("defregdataformat"), SiMon_Classes.ModbusDataFormat)
                If Not IsDBNull(reader("defcrossregdataformat")) Then rec.CrossRegDataFormat = CType(reader("defcrossregdataformat"), SiMon_Classes.ModbusDataFormat)
                ' Runs while this reader is still open; the DK reader opens its own connection, so
                ' there is one extra connection per slave row during the loop. It must come after
                ' the format assignments above, because the DK reader copies those defaults.
                rec.DKAddrs = readConfigModBustSlaveDKAddr(rec)
                collOfSlaves.Add(rec)
            End While
            ' Assigned only after the loop finishes, so a caller never receives a partly filled
            ' collection.
            answer = collOfSlaves
        Catch ex As Exception
            LogError(ex)
            answer = Nothing
        Finally
            ReleaseSqliteObjects(cmd.Connection, cmd, reader)
        End Try
        Return answer
    End Function

    ''' <summary>
    ''' Returns the DK address rows linked to refObj.SName. A name with no matching rows gives an
    ''' empty collection, and a logged exception gives Nothing.
    ''' </summary>
    Public Overrides Function readConfigModBustSlaveDKAddr(ByVal refObj As clsConfigNModbusSlave) As ObservableCollection(Of clsConfigNModbusDKAddr)
        Dim answer As ObservableCollection(Of clsConfigNModbusDKAddr)
        Dim reader As SqliteDataReader = Nothing
        Dim rec As clsConfigNModbusDKAddr
        Dim collOfDKAddrs As New ObservableCollection(Of clsConfigNModbusDKAddr)
        Dim cmd As New SqliteCommand
        Try
            cmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            cmd.CommandText = String.Format("SELECT * FROM {0} WHERE refsname = @sname",
                                                "TCONFIGNMODBUSSLAVEDKADDR")
            cmd.Parameters.AddWithValue("@sname", refObj.SName)
            reader = cmd.ExecuteReader()
            While reader.Read()
                rec = New clsConfigNModbusDKAddr()
                If Not IsDBNull(reader("refsname")) Then rec.RefSName = reader("refsname").ToString()
                If Not IsDBNull(reader("dk")) Then rec.DKName = reader("dk").ToString()
                If Not IsDBNull(reader("functype")) Then rec.FuncType = CType(reader("functype"), SiMon_Classes.ModbusFunctionType)
                If Not IsDBNull(reader("unitid")) Then rec.UnitID = CType(reader("unitid"), Integer)
                If Not IsDBNull(reader("regdataformat")) Then rec.RegDataFormat = CType(reader("regdataformat"), SiMon_Classes.ModbusDataFormat)
                If Not IsDBNull(reader("crossregdataformat")) Then rec.CrossRegDataFormat = CType(reader("crossregdataformat"), SiMon_Classes.ModbusDataFormat)
                If Not IsDBNull(reader("datatype")) Then rec.DataType = CType(reader("datatype"), SiMon_Classes.ModbusDataType)
                If Not IsDBNull(reader("startaddr")) Then rec.StartAddress = Convert.ToInt32(reader("startaddr"))
                If Not IsDBNull(reader("points")) Then rec.NumberOfPoints = Convert.ToInt32(reader("points"))
                If Not IsDBNull(reader("faktor")) Then rec.Faktor = Convert.ToDouble(reader("faktor"))
                ' For example, a row stored with ConfigDefault under a slave that has a concrete
                ' RegDataFormat ends up with that slave's format, while an explicit format in the
                ' row is kept.
                If rec.RegDataFormat = ModbusDataFormat.ConfigDefault Then rec.RegDataFormat = refObj.RegDataFormat
                If rec.CrossRegDataFormat = ModbusDataFormat.ConfigDefault Then rec.CrossRegDataFormat = refObj.CrossRegDataFormat
                collOfDKAddrs.Add(rec)
            End While
            answer = collOfDKAddrs
        Catch ex As Exception
            LogError(ex, True, False)
            answer = Nothing
        Finally
            ReleaseSqliteObjects(cmd.Connection, cmd, reader)
        End Try
        Return answer
    End Function

    ''' <summary>
    ''' Returns 0 when no master row matched, and then touches no child rows; returns -1 after a
    ''' logged exception, and otherwise the total number of rows removed. For example, one master
    ''' with three read and two write rows returns 6.
    ''' </summary>
    Public Overrides Function DeleteSingleConfigModBusMasterFromDB(ByVal modbusMaster As clsConfigNModBusMaster) As Integer
        Dim cmd As New SqliteCommand
        Dim counter As Integer = 0
        Dim tmpCounter As Integer
        Try
            cmd.CommandText = String.Format("DELETE FROM {0} WHERE SNAME = @sname",
                                                "TCONFIGNMODBUSMASTER")
            cmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sname", modbusMaster.SName)
            tmpCounter = cmd.ExecuteNonQuery()
            If tmpCounter = 0 Then Return 0 ' we shall only continue if we were successfully in deleting the master
            counter += tmpCounter
            ' Child rows are deleted only when the in-memory collection has entries, so an empty
            ' ReadAddrs leaves any stored read rows in place.
            If modbusMaster.ReadAddrs.Count > 0 Then ' read-addresses have to be deleted
                cmd.CommandText = String.Format("DELETE FROM {0} WHERE REFSNAME = @refsname",
                                                    "TCONFIGNMODBUSMASTERREADADDR")
                ' The same command object is reused, so the parent's parameter is cleared before
                ' the child statement binds @refsname.
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@refsname", modbusMaster.SName)
                tmpCounter = cmd.ExecuteNonQuery()
                If tmpCounter = 0 Then
                    ' A zero count is only logged as a warning and does not change the returned
                    ' total.
                    LogInfo(String.Format("WARNING: There were no read-addresses found to delete while deleting ModBusMaster: {0}.", modbusMaster.SName), True, False)
                End If
                counter += tmpCounter
            End If
            If modbusMaster.WriteAddrs.Count > 0 Then ' write-addresses have to be deleted
                cmd.CommandText = String.Format("DELETE FROM {0} WHERE REFSNAME = @refsname",
                                                    "TCONFIGNMODBUSMASTERWRITEADDR")
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@refsname", modbusMaster.SName)
                tmpCounter = cmd.ExecuteNonQuery()
                If tmpCounter = 0 Then
                    LogInfo(String.Format("WARNING: There were no write-addresses found to delete while deleting ModBusMaster: {0}.", modbusMaster.SName), True, False)
                End If
                counter += tmpCounter
            End If
            Return counter
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseDBObjects(cmd.Connection, cmd, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Follows the same contract as the master delete: 0 when the slave name matched nothing, -1
    ''' after a logged exception, otherwise the slave row plus the removed DK address rows.
    ''' </summary>
    Public Overrides Function DeleteSingleConfigModbusSlaveFromDB(ByVal modbusSlave As clsConfigNModbusSlave) As Integer
        Dim cmd As New SqliteCommand
        Dim counter As Integer = 0
        Dim tmpCounter As Integer
        Try
            cmd.CommandText = String.Format("DELETE FROM {0} WHERE SNAME = @sname",
                                                "TCONFIGNMODBUSSLAVE")
            cmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sname", modbusSlave.SName)
            tmpCounter = cmd.ExecuteNonQuery()
            If tmpCounter = 0 Then Return 0  ' we shall only continue if we were successfully in deleting the slave
            counter += tmpCounter
            ' The address rows are deleted when DKAddrs has entries in memory or could not be loaded.
            If modbusSlave.DKAddrs Is Nothing OrElse modbusSlave.DKAddrs.Count > 0 Then ' modbus dk-addresses have to be deleted
                cmd.CommandText = String.Format("DELETE FROM {0} WHERE REFSNAME = @refsname",
                                                    "TCONFIGNMODBUSSLAVEDKADDR")
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@refsname", modbusSlave.SName)
                tmpCounter = cmd.ExecuteNonQuery()
                If tmpCounter = 0 Then
                    LogInfo(String.Format("WARNING: There were no read-addresses found to delete while deleting ModBusSlave: {0}.", modbusSlave.SName), True, False)
                End If
                counter += tmpCounter
            End If
            Return counter
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseDBObjects(cmd.Connection, cmd, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Reports 0 for any broker configuration without touching the database.
    ''' </summary>
    Public Overloads Overrides Function writeConfigMQTTBroker(config As clsConfigMQTTBroker) As Integer
        Return 0
    End Function

End Class
