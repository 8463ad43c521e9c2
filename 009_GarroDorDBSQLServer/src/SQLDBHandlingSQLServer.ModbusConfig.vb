' Loads Modbus master and slave configuration from the SQL Server config database into observable
' collections, and deletes single masters or slaves together with their address rows. Each master
' row is matched by its sname to rows in the read-address and write-address tables, which are
' queried per master on a second connection while the outer reader stays open. Each slave row gets
' its DK addresses from a separate method that opens its own connection and fills in default data
' formats from the slave. A NULL column is skipped, leaving the property at the value the new
' object starts with. Errors are logged, after which readers return Nothing or the masters
' collected so far, and deletes return -1.
Imports GarroDor.DB
Imports SiMon_Classes


Partial Public Class SQLDBHandlingSQLServer
    Inherits SIMON.SQLDBHandlingBase

    ''' <summary>
    ''' Builds one clsConfigNModBusMaster per row of TConfigNModBusMaster, fills its read and write
    ''' address lists, and only then adds it to the result. On an exception the error is logged and
    ''' the masters finished so far are still returned, so the collection can hold fewer masters
    ''' than the table. An empty collection comes back when no rows match or when the first query
    ''' fails.
    ''' </summary>
    Public Overrides Function readConfigModBusMaster(Optional _onlyActive As Boolean = False) As ObjectModel.ObservableCollection(Of clsConfigNModBusMaster)
        Dim tmpor = New ObjectModel.ObservableCollection(Of clsConfigNModBusMaster)
        Dim cmd As New SqlClient.SqlCommand
        Dim cmdReadAddr As New SqlClient.SqlCommand
        ' Both readers start as Nothing so the Finally block can pass them to ReleaseSQLObjects
        ' even when ExecuteReader never ran or the reader was already closed.
        Dim reader As SqlClient.SqlDataReader = Nothing
        Dim readerReadAddr As SqlClient.SqlDataReader = Nothing

        Try
            ' With _onlyActive only rows with active=1 are loaded; otherwise every master row is
            ' loaded, whatever its active value.
            If _onlyActive Then
                cmd.CommandText = "SELECT * FROM TConfigNModBusMaster where active=1"
            Else
                cmd.CommandText = "SELECT * FROM TConfigNModBusMaster"
            End If

            cmd.Parameters.Clear()

            ' This connection serves only the outer master reader and is released in the Finally
            ' block together with cmd and reader.
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            reader = cmd.ExecuteReader

            While reader.Read
                Dim actModbusMaster = New clsConfigNModBusMaster

                ' Each column is checked for NULL before it is read, so a NULL value leaves the
                ' property unchanged instead of throwing on the conversion.
                If PortingFromFramework.IsDBNull(reader("sname")) = False Then
                    actModbusMaster.SName = reader("sname").ToString
                End If

                If PortingFromFramework.IsDBNull(reader("bez")) = False Then
                    actModbusMaster.Bez = reader("bez").ToString
                End If

                If PortingFromFramework.IsDBNull(reader("ip")) = False Then
                    actModbusMaster.IPadresse = reader("ip").ToString
                End If

                If PortingFromFramework.IsDBNull(reader("port")) = False Then
                    actModbusMaster.Port = CType(reader("port"), Integer)
                End If

                If PortingFromFramework.IsDBNull(reader("active")) = False Then
                    actModbusMaster.Aktiv = CType(reader("active"), Integer)
                End If

                If PortingFromFramework.IsDBNull(reader("interval")) = False Then
                    actModbusMaster.Interval = CType(reader("interval"), Integer)
                End If

                If PortingFromFramework.IsDBNull(reader("defslaveid")) = False Then
                    actModbusMaster.SlaveId = CType(reader("defslaveID"), Integer)
                End If

                If PortingFromFramework.IsDBNull(reader("defregdataformat")) = False Then
                    actModbusMaster.RegDataFormat = CType(reader("defregdataformat"), ModbusDataFormat)
                End If

                If PortingFromFramework.IsDBNull(reader("defcrossregdataformat")) = False Then
                    actModbusMaster.CrossRegDataFormat = CType(reader("defcrossregdataformat"), ModbusDataFormat)
                End If

                '03.12.2024: now with reference to sname instead of id, because ID can change!
                cmdReadAddr.CommandText = "SELECT * FROM TConfigNModBusMasterReadAddr WHERE refsname = @sname ORDER BY SLAVEID"
                ' cmdReadAddr is reused for every master and for both address tables, so its
                ' parameters are cleared before each query; otherwise a further @sname would be
                ' added every time.
                cmdReadAddr.Parameters.Clear()
                ' If the master's sname column was NULL, SName keeps its initial value, and the
                ' address queries match refsname against that value.
                cmdReadAddr.Parameters.AddWithValue("@sname", actModbusMaster.SName)
                ' The outer reader is still open on cmd's connection, so the address queries run
                ' on a second connection, shared by all masters.
                If cmdReadAddr.Connection Is Nothing Then cmdReadAddr.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

                ' Rows come back ordered by slave ID, so ReadAddrs is grouped per slave in
                ' ascending order.
                readerReadAddr = cmdReadAddr.ExecuteReader

                While readerReadAddr.Read
                    Dim actReadAddr = New clsConfigNModBusReadAddr

                    If PortingFromFramework.IsDBNull(readerReadAddr("refsname")) = False Then
                        actReadAddr.RefSName = readerReadAddr("refsname").ToString
                    End If

                    If PortingFromFramework.IsDBNull(readerReadAddr("dk")) = False Then
                        actReadAddr.DKNames = readerReadAddr("dk").ToString
                    End If

                    If PortingFromFramework.IsDBNull(readerReadAddr("functype")) = False Then
                        actReadAddr.FuncType = CType(readerReadAddr("functype"), ModbusFunctionType)
                    End If

                    If PortingFromFramework.IsDBNull(readerReadAddr("slaveid")) = False Then
                        actReadAddr.SlaveId = CType(readerReadAddr("slaveID"), Integer)
                    End If

                    If PortingFromFramework.IsDBNull(readerReadAddr("regdataformat")) = False Then
                        actReadAddr.RegDataFormat = CType(readerReadAddr("regdataformat"), ModbusDataFormat)
                    End If

                    If PortingFromFramework.IsDBNull(readerReadAddr("crossregdataformat")) = False Then
                        actReadAddr.CrossRegDataFormat = CType(readerReadAddr("crossregdataformat"), ModbusDataFormat)
                    End If

                    If PortingFromFramework.IsDBNull(readerReadAddr("datatype")) = False Then
                        actReadAddr.DataType = CType(readerReadAddr("datatype"), ModbusDataType)
                    End If

                    If PortingFromFramework.IsDBNull(readerReadAddr("startaddr")) = False Then
                        actReadAddr.StartAddress = Convert.ToInt32(readerReadAddr("startaddr"))
                    End If

                    If PortingFromFramework.IsDBNull(readerReadAddr("points")) = False Then
                        actReadAddr.NumberOfPoints = Convert.ToInt32(readerReadAddr("points"))
                    End If

                    If PortingFromFramework.IsDBNull(readerReadAddr("faktor")) = False Then
                        actReadAddr.Faktor = Convert.ToDouble(readerReadAddr("faktor"))
                    End If

                    If PortingFromFramework.IsDBNull(readerReadAddr("cyclesinterval")) = False Then
                        actReadAddr.Cyclesinterval = Convert.ToInt32(readerReadAddr("cyclesinterval"))
                    End If

                    ' Addresses are added in query order, and a master with no address rows keeps
                    ' an empty ReadAddrs list.
                    actModbusMaster.ReadAddrs.Add(actReadAddr)

                End While  'reader readaddr

                ' The read-address reader must be closed before the same command runs the
                ' write-address query on the same connection, because by default a connection
                ' carries one open reader at a time. Setting it to Nothing also keeps the Finally
                ' block from releasing it a second time.
                readerReadAddr.Close()
                readerReadAddr = Nothing

                ' The same command, connection and parameter name are reused for the write-address
                ' table; only the table name differs, and the rows are again ordered by slave ID.
                cmdReadAddr.CommandText = "SELECT * FROM TConfigNModBusMasterWriteAddr WHERE refsname = @sname ORDER BY SLAVEID"
                cmdReadAddr.Parameters.Clear()
                cmdReadAddr.Parameters.AddWithValue("@sname", actModbusMaster.SName)

                readerReadAddr = cmdReadAddr.ExecuteReader

                While readerReadAddr.Read
                    Dim actWriteAddr = New clsConfigNModBusWriteAddr

                    If PortingFromFramework.IsDBNull(readerReadAddr("refsname")) = False Then
                        actWriteAddr.RefSName = readerReadAddr("refsname").ToString
                    End If

                    If PortingFromFramework.IsDBNull(readerReadAddr("dk")) = False Then
                        actWriteAddr.DKNames = readerReadAddr("dk").ToString
                    End If

                    If PortingFromFramework.IsDBNull(readerReadAddr("functype")) = False Then
                        actWriteAddr.FuncType = CType(readerReadAddr("functype"), ModbusFunctionType)
                    End If

                    If PortingFromFramework.IsDBNull(readerReadAddr("slaveid")) = False Then
                        actWriteAddr.SlaveId = CType(readerReadAddr("slaveID"), Integer)
                    End If

                    If PortingFromFramework.IsDBNull(readerReadAddr("regdataformat")) = False Then
                        actWriteAddr.RegDataFormat = CType(readerReadAddr("regdataformat"), ModbusDataFormat)
                    End If

                    If PortingFromFramework.IsDBNull(readerReadAddr("crossregdataformat")) = False Then
                        actWriteAddr.CrossRegDataFormat = CType(readerReadAddr("crossregdataformat"), ModbusDataFormat)
                    End If

                    If PortingFromFramework.IsDBNull(readerReadAddr("datatype")) = False Then
                        actWriteAddr.DataType = CType(readerReadAddr("datatype"), ModbusDataType)
                    End If

                    If PortingFromFramework.IsDBNull(readerReadAddr("startaddr")) = False Then
                        actWriteAddr.StartAddress = Convert.ToInt32(readerReadAddr("startaddr"))
                    End If

                    If PortingFromFramework.IsDBNull(readerReadAddr("points")) = False Then
                        actWriteAddr.NumberOfPoints = Convert.ToInt32(readerReadAddr("points"))
                    End If

                    If PortingFromFramework.IsDBNull(readerReadAddr("faktor")) = False Then
                        actWriteAddr.Faktor = Convert.ToDouble(readerReadAddr("faktor"))
                    End If

                    If PortingFromFramework.IsDBNull(readerReadAddr("cyclesinterval")) = False Then
                        actWriteAddr.Cyclesinterval = Convert.ToInt32(readerReadAddr("cyclesinterval"))
                    End If

                    ' Write addresses are mapped field for field like read addresses, but they
                    ' land in WriteAddrs.
                    actModbusMaster.WriteAddrs.Add(actWriteAddr)

                End While  'reader writeaddr

                readerReadAddr.Close()
                readerReadAddr = Nothing

                ' The master is added only after both address lists are filled, so an exception
                ' while reading its addresses drops this master but keeps the ones added before
                ' it.
                tmpor.Add(actModbusMaster)
            End While

        Catch ex As Exception
            ' The error is logged and execution falls through to the Finally block and then to the
            ' return of the partly filled collection.
            LogError(ex, True, False)

        Finally
            'Disposing SQL DB component
            ReleaseSQLObjects(cmd.Connection, cmd, reader)
            ' The address connection exists only if at least one master row was read, since it is
            ' created lazily inside the loop.
            ReleaseSQLObjects(cmdReadAddr.Connection, cmdReadAddr, readerReadAddr)

        End Try

        Return tmpor
    End Function

    ''' <summary>
    ''' Builds one clsConfigNModbusSlave per row of TConfigNModBusSlave ordered by id and attaches
    ''' its DK addresses right after its own fields are read. If any step throws, the error is
    ''' logged and Nothing is returned, so slaves read before the failure are discarded.
    ''' </summary>
    Public Overrides Function readConfigModBusSlave() As ObjectModel.ObservableCollection(Of clsConfigNModbusSlave)
        Dim reader As SqlClient.SqlDataReader = Nothing
        Dim tmpcol = New ObjectModel.ObservableCollection(Of clsConfigNModbusSlave)
        Dim cmd As New SqlClient.SqlCommand
        Dim tmpSlave As clsConfigNModbusSlave

        Try
            ' The outer slave reader stays open on this connection while each slave's DK addresses
            ' are read, which works because readConfigModBustSlaveDKAddr opens its own connection.
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            cmd.CommandText = "SELECT * FROM TConfigNModBusSlave ORDER BY id"

            reader = cmd.ExecuteReader

            While reader.Read
                tmpSlave = New clsConfigNModbusSlave

                If PortingFromFramework.IsDBNull(reader("sname")) = False Then
                    tmpSlave.SName = reader("sname").ToString
                End If

                If PortingFromFramework.IsDBNull(reader("bez")) = False Then
                    tmpSlave.Bez = reader("bez").ToString
                End If

                If PortingFromFramework.IsDBNull(reader("port")) = False Then
                    tmpSlave.Port = CType(reader("port"), Integer)
                End If

                If PortingFromFramework.IsDBNull(reader("active")) = False Then
                    tmpSlave.Aktiv = CType(reader("active"), Integer)
                End If

                If PortingFromFramework.IsDBNull(reader("unitids")) = False Then
                    tmpSlave.UnitIDs = reader("unitids").ToString
                End If

                ' The default data formats must be set before the DK addresses are read, because
                ' readConfigModBustSlaveDKAddr copies them into rows whose own format is
                ' ConfigDefault.
                If PortingFromFramework.IsDBNull(reader("defregdataformat")) = False Then
                    tmpSlave.RegDataFormat = CType(reader("defregdataformat"), ModbusDataFormat)
                End If

                If PortingFromFramework.IsDBNull(reader("defcrossregdataformat")) = False Then
                    tmpSlave.CrossRegDataFormat = CType(reader("defcrossregdataformat"), ModbusDataFormat)
                End If

                'read all slave DK-addrs for new slave
                tmpSlave.DKAddrs = readConfigModBustSlaveDKAddr(tmpSlave)

                ' If reading the DK addresses failed, that method returned Nothing, so the slave
                ' is added with DKAddrs set to Nothing rather than an empty list;
                ' DeleteSingleConfigModbusSlaveFromDB accepts both cases.
                tmpcol.Add(tmpSlave)
            End While

            ' The reader is closed and cleared on the success path, so the Finally block receives
            ' Nothing for it.
            reader.Close()
            reader = Nothing

            Return tmpcol

        Catch ex As Exception
            LogError(ex, True, False)
            Return Nothing

        Finally
            'Disposing SQL DB component
            ReleaseSQLObjects(cmd.Connection, cmd, reader)

        End Try

    End Function

    ''' <summary>
    ''' Reads every DK row whose refsname equals the slave's SName, on a connection of its own, and
    ''' resolves ConfigDefault formats against the slave passed in. Returns Nothing on any exception
    ''' instead of a partial list.
    ''' </summary>
    Public Overrides Function readConfigModBustSlaveDKAddr(refObj As clsConfigNModbusSlave) As ObjectModel.ObservableCollection(Of clsConfigNModbusDKAddr)
        Dim reader As SqlClient.SqlDataReader = Nothing
        Dim tmpcol = New ObjectModel.ObservableCollection(Of clsConfigNModbusDKAddr)
        Dim cmd As New SqlClient.SqlCommand

        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            cmd.CommandText = "SELECT * FROM TConfigNModBusSlaveDKAddr WHERE refsname = @sname"
            ' The parameter takes refObj.SName, so refObj must not be Nothing and its default
            ' formats must already be set by the caller.
            cmd.Parameters.AddWithValue("@sname", refObj.SName)

            reader = cmd.ExecuteReader

            While reader.Read
                Dim actSlave = New clsConfigNModbusDKAddr

                If PortingFromFramework.IsDBNull(reader("refsname")) = False Then
                    actSlave.RefSName = reader("refsname").ToString
                End If

                If PortingFromFramework.IsDBNull(reader("dk")) = False Then
                    actSlave.DKName = reader("dk").ToString
                End If

                If PortingFromFramework.IsDBNull(reader("functype")) = False Then
                    actSlave.FuncType = CType(reader("functype"), ModbusFunctionType)
                End If

                If PortingFromFramework.IsDBNull(reader("unitid")) = False Then
                    actSlave.UnitID = CType(reader("unitid"), Integer)
                End If

                If PortingFromFramework.IsDBNull(reader("regdataformat")) = False Then
                    actSlave.RegDataFormat = CType(reader("regdataformat"), ModbusDataFormat)
                End If

                'if dataformat = 0 then use the default dataformat from mastercollector
                If actSlave.RegDataFormat = ModbusDataFormat.ConfigDefault Then
                    ' Example: for a slave whose RegDataFormat is X, a row storing ConfigDefault
                    ' ends up with X, while a row storing its own format keeps it. The check runs
                    ' even when the column was NULL, and then it compares the value the new object
                    ' started with.
                    actSlave.RegDataFormat = refObj.RegDataFormat
                End If

                If PortingFromFramework.IsDBNull(reader("crossregdataformat")) = False Then
                    actSlave.CrossRegDataFormat = CType(reader("crossregdataformat"), ModbusDataFormat)
                End If

                If actSlave.CrossRegDataFormat = ModbusDataFormat.ConfigDefault Then
                    ' The cross-register format falls back to the slave's CrossRegDataFormat in
                    ' the same way.
                    actSlave.CrossRegDataFormat = refObj.CrossRegDataFormat
                End If

                If PortingFromFramework.IsDBNull(reader("datatype")) = False Then
                    actSlave.DataType = CType(reader("datatype"), ModbusDataType)
                End If

                If PortingFromFramework.IsDBNull(reader("startaddr")) = False Then
                    actSlave.StartAddress = Convert.ToInt32(reader("startaddr"))
                End If

                If PortingFromFramework.IsDBNull(reader("points")) = False Then
                    actSlave.NumberOfPoints = Convert.ToInt32(reader("points"))
                End If

                If PortingFromFramework.IsDBNull(reader("faktor")) = False Then
                    actSlave.Faktor = Convert.ToDouble(reader("faktor"))
                End If

                tmpcol.Add(actSlave)
            End While

            ' The command and connection are still released by the Finally block after this
            ' return.
            Return tmpcol

        Catch ex As Exception
            LogError(ex, True, False)
            Return Nothing

        Finally
            'Disposing SQL DB component
            ReleaseSQLObjects(cmd.Connection, cmd, reader)

        End Try

    End Function

    ''' <summary>
    ''' Deletes the master row by SName, then its read and write address rows, and returns the total
    ''' number of rows removed. It returns 0 when no master row matched, leaving the address tables
    ''' untouched, and -1 on an exception. Example: 1 master row, 3 read rows and 2 write rows give
    ''' 6.
    ''' </summary>
    Public Overrides Function DeleteSingleConfigModBusMasterFromDB(modbusMaster As clsConfigNModBusMaster) As Integer
        Dim cmd As New SqlClient.SqlCommand
        Dim tmpint As Integer = 0
        Dim tmpintSingle As Integer

        Try
            'first delete the master itself
            cmd.CommandText = "DELETE FROM TCONFIGNMODBUSMASTER WHERE SNAME = @sname"
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sname", modbusMaster.SName)

            ' Deleting the master row first means a wrong SName stops the method before any
            ' address row is touched.
            tmpintSingle = cmd.ExecuteNonQuery

            ' Returning here still runs the Finally block, so the connection is released.
            If tmpintSingle = 0 Then
                'nothing deleted, probably EntryID is wrong
                Return 0

            Else
                tmpint += tmpintSingle

            End If

            ' The address tables are cleared only when the in-memory list is non-empty, so rows
            ' stored for a master whose ReadAddrs list is empty remain in the table.
            If Not modbusMaster.ReadAddrs.Count = 0 Then
                'if readaddresses exist then delete them too
                cmd.CommandText = "DELETE FROM TCONFIGNMODBUSMASTERREADADDR WHERE REFSNAME = @refsname"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@refsname", modbusMaster.SName)

                ' Zero deleted rows only logs a warning and adds nothing to the total; it is not
                ' treated as an error.
                tmpintSingle = cmd.ExecuteNonQuery
                If tmpintSingle = 0 Then
                    'no changed rows
                    LogInfo($"WARNING: There were no read-addresses found to delete while deleting ModBusMaster: {modbusMaster.SName}.", True, False)
                Else
                    tmpint += tmpintSingle
                End If

            End If

            ' The same rule applies to write addresses: an empty WriteAddrs list skips this delete
            ' entirely.
            If Not modbusMaster.WriteAddrs.Count = 0 Then
                'if writeaddresses exist then delete them too
                cmd.CommandText = "DELETE FROM TCONFIGNMODBUSMASTERWRITEADDR WHERE REFSNAME = @refsname"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@refsname", modbusMaster.SName)

                tmpintSingle = cmd.ExecuteNonQuery
                If tmpintSingle = 0 Then
                    'no changed rows
                    LogInfo($"WARNING: There were no write-addresses found to delete while deleting ModBusMaster: {modbusMaster.SName}.", True, False)
                Else
                    tmpint += tmpintSingle
                End If

            End If

            Return tmpint

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1

        Finally
            'Disposing SQL DB component
            ReleaseDBObjects(cmd.Connection, cmd, Nothing)

        End Try

    End Function

    ''' <summary>
    ''' Deletes the slave row by SName and then its DK address rows, returning the total rows
    ''' removed, 0 if the slave row was not found and -1 on an exception. Example: 1 slave row and 4
    ''' DK rows give 5.
    ''' </summary>
    Public Overrides Function DeleteSingleConfigModbusSlaveFromDB(modbusSlave As clsConfigNModbusSlave) As Integer
        Dim cmd As New SqlClient.SqlCommand
        Dim tmpint As Integer = 0
        Dim tmpintSingle As Integer

        Try
            'first delete the slave itself
            cmd.CommandText = "DELETE FROM TCONFIGNMODBUSSLAVE WHERE SNAME = @sname"
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sname", modbusSlave.SName)

            tmpintSingle = cmd.ExecuteNonQuery

            If tmpintSingle = 0 Then
                'nothing deleted, probably EntryID is wrong
                Return 0

            Else
                tmpint += tmpintSingle

            End If

            ' The DK delete runs when DKAddrs is Nothing, as left by a failed DK read, or when the
            ' list is non-empty; only an empty list skips it.
            If modbusSlave.DKAddrs Is Nothing OrElse Not modbusSlave.DKAddrs.Count = 0 Then
                'if DK-addresses exist then delete them too
                cmd.CommandText = "DELETE FROM TCONFIGNMODBUSSLAVEDKADDR WHERE REFSNAME = @refsname"

                ' With DKAddrs set to Nothing, the slave's own SName is the key; otherwise the
                ' refsname of the first DK entry is used, and every DK row carrying that refsname
                ' is removed.
                cmd.Parameters.Clear()
                'Hint: DK-addresses have this own SName that is different from the Slave; other tables refer to the slave
                cmd.Parameters.AddWithValue("@refsname", If(modbusSlave.DKAddrs Is Nothing, modbusSlave.SName, modbusSlave.DKAddrs(0).RefSName))

                tmpintSingle = cmd.ExecuteNonQuery
                If tmpintSingle = 0 Then
                    'no changed rows
                    LogInfo($"WARNING: There were no read-addresses found to delete while deleting ModBusSlave: {modbusSlave.SName}.", True, False)
                Else
                    tmpint += tmpintSingle
                End If

            End If


            ' As in the master delete, a missing DK row only logs a warning, so the total can be
            ' just 1 for the slave row.
            Return tmpint

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1

        Finally
            'Disposing SQL DB component
            ReleaseDBObjects(cmd.Connection, cmd, Nothing)

        End Try

    End Function

    ''' <summary>
    ''' Returns 0 without opening a connection or writing anything.
    ''' </summary>
    Public Overrides Function writeConfigMQTTBroker(config As clsConfigMQTTBroker) As Integer

        Return 0
    End Function


End Class
