' Loads Modbus master and slave configuration from the Firebird config database into observable
' collections of config objects, and deletes a single master or slave together with its address
' rows. A master read runs one outer reader over the master table. For every master row it runs
' two nested queries on a second command, which fill the read- and write-address lists through the
' shared key sname/refsname. A slave read calls the DK address read once per slave, and that read
' resolves per-address data formats against the slave's defaults. Deletes remove the parent row
' first and touch the address tables only when that row existed.
Imports System.Collections.ObjectModel
Imports CryptoLib
Imports FirebirdSql.Data.FirebirdClient
Imports SiMon_Classes

Partial Public Class SQLDBHandlingFirebird

    Inherits SIMON.SQLDBHandlingBase


#Region "Funktionen für Konfiguration"


    ''' <summary>
    ''' Builds one clsConfigNModBusMaster per master row, each with its ReadAddrs and WriteAddrs
    ''' filled. With _onlyActive the rows are limited to active=1. On any error the masters finished
    ''' so far are still returned, because a master is added to configs only after both of its
    ''' address lists have been read.
    ''' </summary>
    Public Overrides Function readConfigModBusMaster(Optional ByVal _onlyActive As Boolean = False) As ObservableCollection(Of clsConfigNModBusMaster)

        'Liest die MBMaster
        'bereits ohne Daten

        Dim configs As New ObservableCollection(Of clsConfigNModBusMaster)

        ' Two commands are kept so that the master reader can stay open on its connection while
        ' the address queries run on a separate one.
        Dim SQLcmdMaster As New FbCommand
        Dim SQLcmdSub As New FbCommand
        Dim SQLReaderMaster As FbDataReader = Nothing
        Dim SQLReaderSub As FbDataReader = Nothing

        Try


            If _onlyActive Then
                SQLcmdMaster.CommandText = "SELECT * FROM TConfigNModBusMaster where active=1"
            Else
                SQLcmdMaster.CommandText = "SELECT * FROM TConfigNModBusMaster"
            End If

            SQLcmdMaster.Parameters.Clear()

            SQLcmdMaster.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")

            SQLReaderMaster = SQLcmdMaster.ExecuteReader

            While SQLReaderMaster.Read = True

                Dim config As New clsConfigNModBusMaster

                ' A NULL column leaves the property at whatever value the new object already
                ' holds, so missing defaults are not overwritten with zero.
                If IsDBNull(SQLReaderMaster.Item("sname")) = False Then config.SName = SQLReaderMaster.Item("sname").ToString
                If IsDBNull(SQLReaderMaster.Item("bez")) = False Then config.Bez = SQLReaderMaster.Item("bez").ToString
                If IsDBNull(SQLReaderMaster.Item("ip")) = False Then config.IPadresse = SQLReaderMaster.Item("ip").ToString
                If IsDBNull(SQLReaderMaster.Item("port")) = False Then config.Port = CInt(SQLReaderMaster.Item("port"))
                If IsDBNull(SQLReaderMaster.Item("active")) = False Then config.Aktiv = CInt(SQLReaderMaster.Item("active"))
                If IsDBNull(SQLReaderMaster.Item("interval")) = False Then config.Interval = CInt(SQLReaderMaster.Item("interval"))
                If IsDBNull(SQLReaderMaster.Item("defslaveid")) = False Then config.SlaveId = CInt(SQLReaderMaster.Item("defslaveID"))
                If IsDBNull(SQLReaderMaster.Item("defregdataformat")) = False Then config.RegDataFormat = CInt(SQLReaderMaster.Item("defregdataformat"))
                If IsDBNull(SQLReaderMaster.Item("defcrossregdataformat")) = False Then config.CrossRegDataFormat = CInt(SQLReaderMaster.Item("defcrossregdataformat"))


                '# Lese die zu lesenden Addresse für den MBMaster ein

                SQLcmdSub.CommandText = "SELECT * FROM TConfigNModBusMasterReadAddr WHERE refsname = @sname ORDER BY SLAVEID"
                ' ORDER BY SLAVEID keeps the addresses of one slave id next to each other in
                ' ReadAddrs; the query is rerun with a new parameter for each master.
                SQLcmdSub.Parameters.Clear()

                SQLcmdSub.Parameters.AddWithValue("@sname", config.SName)

                ' The sub connection is opened only for the first master that is read and is then
                ' reused for every later master's address queries; it stays Nothing if the master
                ' table returns no rows.
                If SQLcmdSub.Connection Is Nothing Then SQLcmdSub.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")

                SQLReaderSub = SQLcmdSub.ExecuteReader

                While SQLReaderSub.Read = True

                    Dim configIO As New clsConfigNModBusReadAddr

                    If IsDBNull(SQLReaderSub.Item("refsname")) = False Then configIO.RefSName = SQLReaderSub.Item("refsname").ToString
                    If IsDBNull(SQLReaderSub.Item("dk")) = False Then configIO.DKNames = SQLReaderSub.Item("dk").ToString
                    ' The integer code is cast straight to the enum without checking that it
                    ' matches a defined member.
                    If IsDBNull(SQLReaderSub.Item("functype")) = False Then configIO.FuncType = CType(SQLReaderSub.Item("functype"), ModbusFunctionType)
                    If IsDBNull(SQLReaderSub.Item("slaveid")) = False Then configIO.SlaveId = CInt(SQLReaderSub.Item("slaveID"))
                    If IsDBNull(SQLReaderSub.Item("regdataformat")) = False Then configIO.RegDataFormat = CType(SQLReaderSub.Item("regdataformat"), ModbusDataFormat)
                    If IsDBNull(SQLReaderSub.Item("crossregdataformat")) = False Then configIO.CrossRegDataFormat = CType(SQLReaderSub.Item("crossregdataformat"), ModbusDataFormat)
                    If IsDBNull(SQLReaderSub.Item("datatype")) = False Then configIO.DataType = CType(SQLReaderSub.Item("datatype"), ModbusDataType)
                    If IsDBNull(SQLReaderSub.Item("startaddr")) = False Then configIO.StartAddress = Convert.ToInt32(SQLReaderSub.Item("startaddr"))
                    If IsDBNull(SQLReaderSub.Item("points")) = False Then configIO.NumberOfPoints = Convert.ToInt32(SQLReaderSub.Item("points"))
                    If IsDBNull(SQLReaderSub.Item("faktor")) = False Then configIO.Faktor = Convert.ToDouble(SQLReaderSub.Item("faktor"))
                    If IsDBNull(SQLReaderSub.Item("cyclesinterval")) = False Then configIO.Cyclesinterval = Convert.ToInt32(SQLReaderSub.Item("cyclesinterval"))

                    config.ReadAddrs.Add(configIO)

                End While

                ' The reader must be closed before the same command runs the write-address query.
                ' Setting it to Nothing means that Finally receives Nothing instead of a closed
                ' reader if a later step fails.
                SQLReaderSub.Close()
                SQLReaderSub = Nothing

                '# Lese die zu schreibenenden Addresse für den MBMaster ein

                SQLcmdSub.CommandText = "SELECT * FROM TConfigNModBusMasterWriteAddr WHERE refsname = @sname ORDER BY SLAVEID"
                SQLcmdSub.Parameters.Clear()

                SQLcmdSub.Parameters.AddWithValue("@sname", config.SName)

                ' No connection check is needed here because the read-address query above has
                ' already assigned the sub connection.
                SQLReaderSub = SQLcmdSub.ExecuteReader

                While SQLReaderSub.Read = True

                    Dim configIO As New clsConfigNModBusWriteAddr

                    If IsDBNull(SQLReaderSub.Item("refsname")) = False Then configIO.RefSName = SQLReaderSub.Item("refsname").ToString
                    If IsDBNull(SQLReaderSub.Item("dk")) = False Then configIO.DKNames = SQLReaderSub.Item("dk").ToString
                    If IsDBNull(SQLReaderSub.Item("functype")) = False Then configIO.FuncType = CType(SQLReaderSub.Item("functype"), ModbusFunctionType)
                    If IsDBNull(SQLReaderSub.Item("slaveid")) = False Then configIO.SlaveId = CInt(SQLReaderSub.Item("slaveID"))
                    If IsDBNull(SQLReaderSub.Item("regdataformat")) = False Then configIO.RegDataFormat = CType(SQLReaderSub.Item("regdataformat"), ModbusDataFormat)
                    If IsDBNull(SQLReaderSub.Item("crossregdataformat")) = False Then configIO.CrossRegDataFormat = CType(SQLReaderSub.Item("crossregdataformat"), ModbusDataFormat)
                    If IsDBNull(SQLReaderSub.Item("datatype")) = False Then configIO.DataType = CType(SQLReaderSub.Item("datatype"), ModbusDataType)
                    If IsDBNull(SQLReaderSub.Item("startaddr")) = False Then configIO.StartAddress = Convert.ToInt32(SQLReaderSub.Item("startaddr"))
                    If IsDBNull(SQLReaderSub.Item("points")) = False Then configIO.NumberOfPoints = Convert.ToInt32(SQLReaderSub.Item("points"))
                    If IsDBNull(SQLReaderSub.Item("faktor")) = False Then configIO.Faktor = Convert.ToDouble(SQLReaderSub.Item("faktor"))
                    If IsDBNull(SQLReaderSub.Item("cyclesinterval")) = False Then configIO.Cyclesinterval = Convert.ToInt32(SQLReaderSub.Item("cyclesinterval"))

                    config.WriteAddrs.Add(configIO)

                End While

                SQLReaderSub.Close()
                SQLReaderSub = Nothing

                ' The master is added only now, so a failure inside its address reads drops that
                ' master and leaves the earlier ones intact.
                configs.Add(config)

            End While

        Catch ex As Exception

            ' The exception is swallowed here; the caller learns of it only through the log and
            ' possibly shorter result.
            LogError(ex, True, False)

        Finally

            ' Both connections are released here, including the sub connection, which may be
            ' Nothing when no master row was read.
            ReleaseFBObjects(SQLcmdMaster.Connection, SQLcmdMaster, SQLReaderMaster)
            ReleaseFBObjects(SQLcmdSub.Connection, SQLcmdSub, SQLReaderSub)

        End Try

        Return configs

    End Function

    ''' <summary>
    ''' Reads all slaves ordered by id and attaches their DK address lists. Unlike the master read,
    ''' any error here returns Nothing rather than a partial collection.
    ''' </summary>
    Public Overrides Function readConfigModBusSlave() As ObservableCollection(Of clsConfigNModbusSlave)

        Dim SQLReaderMaster As FbDataReader = Nothing

        Dim configs As New ObservableCollection(Of clsConfigNModbusSlave)

        Dim SQLcmdMaster As New FbCommand

        Try

            SQLcmdMaster.Connection = GetNewFBConnection(DBConnectionType.Config)

            SQLcmdMaster.CommandText = "SELECT * FROM TConfigNModBusSlave ORDER BY id"

            SQLReaderMaster = SQLcmdMaster.ExecuteReader

            While SQLReaderMaster.Read = True

                Dim config As New clsConfigNModbusSlave

                If IsDBNull(SQLReaderMaster.Item("sname")) = False Then config.SName = SQLReaderMaster.Item("sname").ToString
                If IsDBNull(SQLReaderMaster.Item("bez")) = False Then config.Bez = SQLReaderMaster.Item("bez").ToString
                If IsDBNull(SQLReaderMaster.Item("port")) = False Then config.Port = CInt(SQLReaderMaster.Item("port"))
                If IsDBNull(SQLReaderMaster.Item("active")) = False Then config.Aktiv = CInt(SQLReaderMaster.Item("active"))
                If IsDBNull(SQLReaderMaster.Item("unitids")) = False Then config.UnitIDs = SQLReaderMaster.Item("unitids").ToString
                ' These slave defaults must be set before readConfigModBustSlaveDKAddr runs,
                ' because that method copies them into addresses marked ConfigDefault.
                If IsDBNull(SQLReaderMaster.Item("defregdataformat")) = False Then config.RegDataFormat = CInt(SQLReaderMaster.Item("defregdataformat"))
                If IsDBNull(SQLReaderMaster.Item("defcrossregdataformat")) = False Then config.CrossRegDataFormat = CInt(SQLReaderMaster.Item("defcrossregdataformat"))

                ' This opens a further connection for each slave while the outer reader is still
                ' open. If the DK read fails, it returns Nothing, so this slave gets DKAddrs =
                ' Nothing while the loop goes on with the next slave.
                config.DKAddrs = readConfigModBustSlaveDKAddr(config)

                configs.Add(config)

            End While

            Return configs

        Catch ex As Exception

            LogError(ex)
            Return Nothing

        Finally

            ReleaseFBObjects(SQLcmdMaster.Connection, SQLcmdMaster, SQLReaderMaster)

        End Try

    End Function
    ''' <summary>
    ''' Reads every DK address row whose refsname equals refObj.SName. Rows come back in no
    ''' specified order because the query has no ORDER BY.
    ''' </summary>
    Public Overrides Function readConfigModBustSlaveDKAddr(refObj As clsConfigNModbusSlave) As ObservableCollection(Of clsConfigNModbusDKAddr)

        Dim SQLReaderMaster As FbDataReader = Nothing

        Dim configDKAddr As clsConfigNModbusDKAddr

        Dim configs As New ObservableCollection(Of clsConfigNModbusDKAddr)

        Dim SQLcmdMaster As New FbCommand

        Try

            SQLcmdMaster.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            SQLcmdMaster.CommandText = "SELECT * FROM TConfigNModBusSlaveDKAddr WHERE refsname = @sname"

            SQLcmdMaster.Parameters.AddWithValue("@sname", refObj.SName)

            SQLReaderMaster = SQLcmdMaster.ExecuteReader

            While SQLReaderMaster.Read = True

                configDKAddr = New clsConfigNModbusDKAddr

                If IsDBNull(SQLReaderMaster.Item("refsname")) = False Then configDKAddr.RefSName = SQLReaderMaster.Item("refsname").ToString
                If IsDBNull(SQLReaderMaster.Item("dk")) = False Then configDKAddr.DKName = SQLReaderMaster.Item("dk").ToString
                If IsDBNull(SQLReaderMaster.Item("functype")) = False Then configDKAddr.FuncType = CType(SQLReaderMaster.Item("functype"), ModbusFunctionType)
                If IsDBNull(SQLReaderMaster.Item("unitid")) = False Then configDKAddr.UnitID = CInt(SQLReaderMaster.Item("unitid"))
                If IsDBNull(SQLReaderMaster.Item("regdataformat")) = False Then configDKAddr.RegDataFormat = CType(SQLReaderMaster.Item("regdataformat"), ModbusDataFormat)
                ' An address can defer to its slave. For example, a row whose regdataformat equals
                ' ModbusDataFormat.ConfigDefault takes refObj.RegDataFormat, which came from the
                ' slave's defregdataformat column. This test also applies when the column is NULL
                ' and the property keeps its initial value.
                If configDKAddr.RegDataFormat = ModbusDataFormat.ConfigDefault Then configDKAddr.RegDataFormat = refObj.RegDataFormat
                If IsDBNull(SQLReaderMaster.Item("crossregdataformat")) = False Then configDKAddr.CrossRegDataFormat = CType(SQLReaderMaster.Item("crossregdataformat"), ModbusDataFormat)
                ' The cross-register format follows the same rule as the register format above,
                ' falling back to the slave's defcrossregdataformat. The master address reads do
                ' not make this substitution.
                If configDKAddr.CrossRegDataFormat = ModbusDataFormat.ConfigDefault Then configDKAddr.CrossRegDataFormat = refObj.CrossRegDataFormat
                If IsDBNull(SQLReaderMaster.Item("datatype")) = False Then configDKAddr.DataType = CType(SQLReaderMaster.Item("datatype"), ModbusDataType)
                If IsDBNull(SQLReaderMaster.Item("startaddr")) = False Then configDKAddr.StartAddress = Convert.ToInt32(SQLReaderMaster.Item("startaddr"))
                If IsDBNull(SQLReaderMaster.Item("points")) = False Then configDKAddr.NumberOfPoints = Convert.ToInt32(SQLReaderMaster.Item("points"))
                If IsDBNull(SQLReaderMaster.Item("faktor")) = False Then configDKAddr.Faktor = Convert.ToDouble(SQLReaderMaster.Item("faktor"))

                configs.Add(configDKAddr)

            End While

            Return configs

        Catch ex As Exception

            LogError(ex, True, False)
            Return Nothing

        Finally

            ReleaseFBObjects(SQLcmdMaster.Connection, SQLcmdMaster, SQLReaderMaster)

        End Try

    End Function

    ''' <summary>
    ''' Löscht einen einzelnen ConfigModbusMaster anhand von Name
    ''' </summary>
    ''' <param name="modbusMaster">ModbusMaster</param>
    ''' <returns>Anzahl gelöschte Datensätze / Fehlercode</returns>
    Public Overrides Function DeleteSingleConfigModBusMasterFromDB(modbusMaster As clsConfigNModBusMaster) As Integer

        Dim SQLcmd As New FbCommand

        Dim result As Integer = 0
        Dim tCount As Integer


        Try

            SQLcmd.CommandText = "DELETE FROM TCONFIGNMODBUSMASTER WHERE SNAME = @sname"

            SQLcmd.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")

            SQLcmd.Parameters.Clear()

            SQLcmd.Parameters.AddWithValue("@sname", modbusMaster.SName)

            tCount = SQLcmd.ExecuteNonQuery

            ' When no master row matched, the method returns at once and the address tables are
            ' left untouched.
            If tCount = 0 Then
                Return 0
            Else
                result += tCount
            End If

            '############################

            If modbusMaster.ReadAddrs.Count > 0 Then

                SQLcmd.CommandText = "DELETE FROM TCONFIGNMODBUSMASTERREADADDR WHERE REFSNAME = @refsname"
                SQLcmd.Parameters.Clear()
                SQLcmd.Parameters.AddWithValue("@refsname", modbusMaster.SName)
                tCount = SQLcmd.ExecuteNonQuery
                If tCount = 0 Then
                    ' An empty address delete only logs a warning; it is not treated as a failure
                    ' and adds 0 to the result.
                    LogInfo(String.Format("WARNING: There were no read-addresses found to delete while deleting ModBusMaster: {0}.", modbusMaster.SName), True, False)
                End If

                result += tCount

            End If

            '############################

            If modbusMaster.WriteAddrs.Count > 0 Then

                ' The same command and connection are reused for this step, with parameters
                ' cleared first so the write-address delete gets only its own @refsname.
                SQLcmd.CommandText = "DELETE FROM TCONFIGNMODBUSMASTERWRITEADDR WHERE REFSNAME = @refsname"
                SQLcmd.Parameters.Clear()
                SQLcmd.Parameters.AddWithValue("@refsname", modbusMaster.SName)
                tCount = SQLcmd.ExecuteNonQuery
                If tCount = 0 Then
                    LogInfo(String.Format("WARNING: There were no write-addressen found to delete while deleting ModBusMaster: {0}.", modbusMaster.SName), True, False)
                End If

                result += tCount

            End If

            Return result

        Catch ex As Exception

            LogError(ex, True, False)

            Return -1

        Finally

            ReleaseDBObjects(SQLcmd.Connection, SQLcmd, Nothing)

        End Try

    End Function


    ''' <summary>
    ''' Deletes one slave by SName and then its DK address rows. The return values follow the same
    ''' rules as the master delete: 0 when no slave row matched, the summed row count otherwise, and
    ''' -1 on an exception.
    ''' </summary>
    Public Overrides Function DeleteSingleConfigModbusSlaveFromDB(modbusSlave As clsConfigNModbusSlave) As Integer

        Dim SQLcmd As New FbCommand

        Dim result As Integer = 0
        Dim tCount As Integer


        Try

            SQLcmd.CommandText = "DELETE FROM TCONFIGNMODBUSSLAVE WHERE SNAME = @sname"

            SQLcmd.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")

            SQLcmd.Parameters.Clear()

            SQLcmd.Parameters.AddWithValue("@sname", modbusSlave.SName)

            tCount = SQLcmd.ExecuteNonQuery

            If tCount = 0 Then
                Return 0
            Else
                result += tCount
            End If

            '############################

            If modbusSlave.DKAddrs Is Nothing OrElse modbusSlave.DKAddrs.Count > 0 Then

                SQLcmd.CommandText = "DELETE FROM TCONFIGNMODBUSSLAVEDKADDR WHERE REFSNAME = @refsname"
                If SQLcmd.Connection Is Nothing Then SQLcmd.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
                SQLcmd.Parameters.Clear()
                SQLcmd.Parameters.AddWithValue("@refsname", modbusSlave.SName)
                tCount = SQLcmd.ExecuteNonQuery
                If tCount = 0 Then
                    LogInfo(String.Format("WARNING: There were no read-addresses found to delete while deleting ModBusSlave: {0}.", modbusSlave.SName), True, False)
                End If

                ' A zero count here is only logged, so the result can be 1 when the slave row
                ' existed but had no DK addresses stored.
                result += tCount

            End If

            Return result

        Catch ex As Exception

            LogError(ex, True, False)

            Return -1

        Finally

            ReleaseDBObjects(SQLcmd.Connection, SQLcmd, Nothing)

        End Try

    End Function

    Public Overrides Function writeConfigMQTTBroker(config As clsConfigMQTTBroker) As Integer

        Return 0

    End Function


#End Region


End Class
