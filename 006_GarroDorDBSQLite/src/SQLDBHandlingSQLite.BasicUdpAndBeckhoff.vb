' Reads, writes and deletes rows in the SQLite configuration database for BACnet properties and
' transports, basic UDP receivers, and Beckhoff instances with their read and write blocks. Each
' method opens its own Config connection through GetNewSqliteConnection, runs parameterized
' commands, and frees the connection and command in Finally, so callers never hold a connection.
' Failures are logged; the write and delete methods then return -1, and the load methods return
' whatever they collected before the error. The UDP write updates by sName and inserts if nothing
' matched. The Beckhoff load reads all instances first, then queries each one's read and write
' blocks over the same command and connection.
Option Explicit On
Option Infer Off

Imports Microsoft.Data.Sqlite
Imports SIMON
Imports System.Collections.ObjectModel
Imports SiMon_Classes


Partial Public Class SQLDBHandlingSQLite : Inherits SQLDBHandlingBase

#Region "Methods delete table row"



    ''' <summary>
    ''' Removes every row in TCONFIGBACNETPROP whose DEVICE equals prop.device, not only one
    ''' property. It returns the number of rows deleted, 0 if none matched, and -1 after a logged
    ''' failure.
    ''' </summary>
    Public Overrides Function DeleteSingleBACnetPropFromDB(prop As clsBACnetProperty) As Integer
        Dim sqliteCmd As New SqliteCommand
        Try
            sqliteCmd.Connection = GetNewSqliteConnection(SiMon_Classes.DBConnectionType.Config, True, "")

            sqliteCmd.CommandText = "DELETE FROM TCONFIGBACNETPROP WHERE DEVICE = @device"
            sqliteCmd.Parameters.Clear()
            sqliteCmd.Parameters.AddWithValue("@device", prop.device)

            Return sqliteCmd.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ' Runs after either Return, so the connection is released on success and on failure.
            ReleaseDBObjects(sqliteCmd.Connection, sqliteCmd, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Deletes by transport.sname, so all transport rows sharing that name go together. It returns
    ''' the row count, or -1 on error.
    ''' </summary>
    Public Overrides Function DeleteSingleBACnetTransportFromDB(transport As clsBACnetTransport) As Integer
        Dim sqliteCmd As New SqliteCommand
        Try
            sqliteCmd.Connection = GetNewSqliteConnection(SiMon_Classes.DBConnectionType.Config, True, "")
            sqliteCmd.CommandText = "DELETE FROM TCONFIGBACNETTRANSPORT WHERE SNAME = @sname"
            sqliteCmd.Parameters.Clear()
            sqliteCmd.Parameters.AddWithValue("@sname", transport.sname)

            Return sqliteCmd.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseDBObjects(sqliteCmd.Connection, sqliteCmd, Nothing)
        End Try

    End Function


    ''' <summary>
    ''' Deletes receiver rows whose sName matches exactly. It returns 0 when nothing matched and -1
    ''' after a logged failure, so callers can tell the two cases apart.
    ''' </summary>
    Public Overrides Function DeleteBasicUDPBySName(sName As String) As Integer
        Dim sqliteCmd As New SqliteCommand()
        Try
            sqliteCmd.Connection = GetNewSqliteConnection(SiMon_Classes.DBConnectionType.Config, True, "")
            sqliteCmd.CommandText = "DELETE FROM TUDPRECEIVE WHERE sName=@sName"

            sqliteCmd.Parameters.Clear()
            sqliteCmd.Parameters.AddWithValue("@sName", sName)

            Return sqliteCmd.ExecuteNonQuery
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSqliteObjects(sqliteCmd.Connection, sqliteCmd, Nothing)
        End Try
    End Function


#End Region

#Region "Methods Read and Write Table Rows"



    ''' <summary>
    ''' Returns all UDP receiver rows ordered by sName. The collection is created up front, so a
    ''' failure still returns a non-null collection holding the rows read before the error.
    ''' </summary>
    Public Overrides Function LoadBasicUDP() As ObservableCollection(Of clsBasicUDP)
        Dim result As New ObservableCollection(Of clsBasicUDP)
        Dim sqliteCmd As New SqliteCommand
        Dim reader As SqliteDataReader = Nothing

        Try
            sqliteCmd.CommandText = "Select * FROM TUDPRECEIVE"
            sqliteCmd.CommandText += " ORDER BY sName"

            sqliteCmd.Parameters.Clear()

            sqliteCmd.Connection = GetNewSqliteConnection(SiMon_Classes.DBConnectionType.Config, True, "")

            reader = sqliteCmd.ExecuteReader()


            ' A new object is made for each row, so entries in the collection never share one
            ' instance. The value assigned here is replaced on the first row.
            Dim configBasicUDP As New clsBasicUDP
            Do While reader.Read()
                ' ID is converted with no DBNull check, so a NULL ID throws. The loop then ends,
                ' and only the earlier rows are returned.
                Dim newConfigBasicUDP As New clsBasicUDP() With {
                    .ID = Convert.ToInt32(reader("ID"))
                    }

                configBasicUDP = newConfigBasicUDP

                ' A NULL column leaves that property at the value clsBasicUDP gives it on
                ' construction.
                If Not IsDBNull(reader("sName")) Then configBasicUDP.sName = reader("sName").ToString
                If Not IsDBNull(reader("Port")) Then configBasicUDP.Port = Convert.ToInt32(reader("Port"))
                If Not IsDBNull(reader("IP")) Then configBasicUDP.IP = reader("IP").ToString()
                If Not IsDBNull(reader("refsName")) Then configBasicUDP.refsName = reader("refsName").ToString()
                If Not IsDBNull(reader("Crypt")) Then configBasicUDP.Crypt = Convert.ToInt32(reader("Crypt"))
                If Not IsDBNull(reader("Aktiv")) Then configBasicUDP.Aktiv = Convert.ToInt32(reader("Aktiv"))


                result.Add(configBasicUDP)
            Loop

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ' The reader is released here together with the connection, because it is not wrapped
            ' in Using.
            ReleaseSqliteObjects(sqliteCmd.Connection, sqliteCmd, reader)

        End Try

        Return result
    End Function

    ''' <summary>
    ''' Saves a receiver keyed by sName. An UPDATE runs first; if no row has that sName, the same
    ''' bound values are inserted. It returns rows affected, normally 1, or -1 on error.
    ''' </summary>
    Public Overrides Function schreibeBasicUDP(Data As clsBasicUDP) As Integer
        Dim sqliteCmd As New SqliteCommand
        Dim rowsaffected As Integer = 0
        Dim cmdtext As String

        Try
            sqliteCmd.Connection = GetNewSqliteConnection(SiMon_Classes.DBConnectionType.Config, True, "")

            ' The UPDATE also writes id from Data.ID. An existing row matched by sName therefore
            ' takes the caller's ID value.
            cmdtext = "UPDATE TUDPRECEIVE SET " &
                "port=@port,ip=@ip,refsname=@refsname,crypt=@crypt,aktiv=@aktiv,id=@id " &
                "where sName=@sName"

            sqliteCmd.CommandText = cmdtext

            sqliteCmd.Parameters.Clear()
            sqliteCmd.Parameters.AddWithValue("@port", Data.Port)
            sqliteCmd.Parameters.AddWithValue("@ip", Data.IP)
            sqliteCmd.Parameters.AddWithValue("@refsname", Data.refsName)
            sqliteCmd.Parameters.AddWithValue("@crypt", Data.Crypt)
            sqliteCmd.Parameters.AddWithValue("@aktiv", Data.Aktiv)
            sqliteCmd.Parameters.AddWithValue("@sName", Data.sName)

            sqliteCmd.Parameters.AddWithValue("@id", Data.ID)


            rowsaffected = sqliteCmd.ExecuteNonQuery()

            ' A count of 0 means no row had this sName. The INSERT reuses the parameters already
            ' bound and leaves id out, so the table supplies it.
            If rowsaffected = 0 Then
                cmdtext = "INSERT INTO TUDPRECEIVE (port,ip,refsname,crypt,aktiv,sname) " &
                    "VALUES (@port,@ip,@refsname,@crypt,@aktiv,@sName)"
                sqliteCmd.CommandText = cmdtext
                rowsaffected = sqliteCmd.ExecuteNonQuery()
            End If

            Return rowsaffected
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1

        Finally
            ReleaseSqliteObjects(sqliteCmd.Connection, sqliteCmd, Nothing)
        End Try
    End Function


    ''' <summary>
    ''' Works in two phases. First it collects every instance, then it loads each instance's read
    ''' and write blocks. The instance reader is closed by its Using before the same command is
    ''' pointed at the block tables.
    ''' </summary>
    Public Overrides Function ReadConfigBeckhoffFromDB() As ObservableCollection(Of clsConfigBeckhoffNet)
        Dim configBeckhoffNet As clsConfigBeckhoffNet
        Dim configBeckhoffBlock As clsConfigBeckhoffBlock
        Dim result As New ObservableCollection(Of clsConfigBeckhoffNet)
        Dim cmd As New SqliteCommand

        Try
            cmd.CommandText = "SELECT * FROM TConfigBeckhoffInstances"
            cmd.Parameters.Clear()
            cmd.Connection = GetNewSqliteConnection(SiMon_Classes.DBConnectionType.Config, True, "")

            Using cfgreader As SqliteDataReader = cmd.ExecuteReader
                While cfgreader.Read()
                    configBeckhoffNet = New clsConfigBeckhoffNet

                    If Not IsDBNull(cfgreader("sname")) Then configBeckhoffNet.sName = cfgreader("sname").ToString()
                    If Not IsDBNull(cfgreader("amsid")) Then configBeckhoffNet.BeckhoffNetId = cfgreader("amsid").ToString()

                    ' TryParse writes 0 back when the text is not an integer. For example, a
                    ' stored "abc" sets interval to 0 instead of keeping the default.
                    If Not IsDBNull(cfgreader("interval")) Then Integer.TryParse(cfgreader("interval"), configBeckhoffNet.interval)
                    If Not IsDBNull(cfgreader("readcycle")) Then Integer.TryParse(cfgreader("readcycle"), configBeckhoffNet.ReadCycle)
                    If Not IsDBNull(cfgreader("readgrp")) Then configBeckhoffNet.ReadGrp = cfgreader("readgrp").ToString()
                    If Not IsDBNull(cfgreader("readofs")) Then configBeckhoffNet.ReadOfs = cfgreader("readofs").ToString()
                    If Not IsDBNull(cfgreader("readport")) Then Integer.TryParse(cfgreader("readport"), configBeckhoffNet.ReadPort)
                    If Not IsDBNull(cfgreader("writecycle")) Then Integer.TryParse(cfgreader("writecycle"), configBeckhoffNet.WriteCycle)
                    If Not IsDBNull(cfgreader("writegrp")) Then configBeckhoffNet.WriteGrp = cfgreader("writegrp").ToString()
                    If Not IsDBNull(cfgreader("writeofs")) Then configBeckhoffNet.WriteOfs = cfgreader("writeofs").ToString()
                    If Not IsDBNull(cfgreader("writeport")) Then Integer.TryParse(cfgreader("writeport"), configBeckhoffNet.WritePort)

                    result.Add(configBeckhoffNet)

                End While
            End Using

            ' Blocks are linked to an instance only through refsname equal to the instance's
            ' sName.
            For Each configBeckhoffNet In result
                cmd.CommandText = "SELECT * FROM TConfigBeckhoffRBlocks WHERE refsname=@refsname"
                cmd.Parameters.Clear()
                ' A Nothing sName is sent as an empty string so the parameter always has a value.
                ' Such an instance only picks up blocks whose refsname is empty.
                cmd.Parameters.AddWithValue("@refsname", If(configBeckhoffNet.sName, String.Empty))

                Using readBlockreader As SqliteDataReader = cmd.ExecuteReader()
                    While readBlockreader.Read()
                        ' The variable is typed as the shared base class, so the same property
                        ' assignments serve read and write blocks. The DirectCast when adding
                        ' restores the concrete type.
                        configBeckhoffBlock = New clsConfigBeckhoffReadBlock()

                        If Not IsDBNull(readBlockreader("refsname")) Then configBeckhoffBlock.RefBeckhoffNet = readBlockreader("refsname").ToString()
                        If Not IsDBNull(readBlockreader("offset")) Then configBeckhoffBlock.Offset = readBlockreader("offset").ToString()
                        If Not IsDBNull(readBlockreader("refdk")) Then configBeckhoffBlock.RefDK = readBlockreader("refdk").ToString()
                        If Not IsDBNull(readBlockreader("btype")) Then configBeckhoffBlock.BType = readBlockreader("btype").ToString()
                        ' If bdevice matches no enum name or number, TryParse sets BeckhoffDevice
                        ' to the enum's zero value.
                        If Not IsDBNull(readBlockreader("bdevice")) Then [Enum].TryParse(readBlockreader("bdevice"), configBeckhoffBlock.BeckhoffDevice)

                        configBeckhoffNet.ReadBlock.Add(DirectCast(configBeckhoffBlock, clsConfigBeckhoffReadBlock))

                    End While
                End Using

                ' Parameters are not cleared, so the @refsname bound for the read-block query also
                ' filters the write blocks.
                cmd.CommandText = "SELECT * FROM TConfigBeckhoffWBlocks WHERE refsname=@refsname"


                Using writeBlockreader As SqliteDataReader = cmd.ExecuteReader()
                    While writeBlockreader.Read()
                        configBeckhoffBlock = New clsConfigBeckhoffWriteBlock

                        If Not IsDBNull(writeBlockreader("refsname")) Then configBeckhoffBlock.RefBeckhoffNet = writeBlockreader("refsname").ToString()
                        If Not IsDBNull(writeBlockreader("offset")) Then configBeckhoffBlock.Offset = writeBlockreader("offset").ToString()
                        If Not IsDBNull(writeBlockreader("refdk")) Then configBeckhoffBlock.RefDK = writeBlockreader("refdk").ToString()
                        If Not IsDBNull(writeBlockreader("btype")) Then configBeckhoffBlock.BType = writeBlockreader("btype").ToString()
                        If Not IsDBNull(writeBlockreader("bdevice")) Then [Enum].TryParse(writeBlockreader("bdevice"), configBeckhoffBlock.BeckhoffDevice)

                        configBeckhoffNet.WriteBlock.Add(DirectCast(configBeckhoffBlock, clsConfigBeckhoffWriteBlock))
                    End While
                End Using

            Next

        Catch ex As Exception
            ' After an error, the result still holds the instances and blocks loaded up to that
            ' point.
            LogError(ex, True, False)
        Finally
            ReleaseSqliteObjects(cmd.Connection, cmd, Nothing)
        End Try


        Return result
    End Function

    ''' <summary>
    ''' Writes one instance row, then one row per read block and one per write block, and returns
    ''' the summed affected counts. Statements run one at a time with no transaction here, so a
    ''' failure returns -1 but keeps the rows already written.
    ''' </summary>
    Public Overrides Function WriteConfigBeckhoffToDB(beckhoffInstance As clsConfigBeckhoffNet) As Integer
        Dim cmd As New SqliteCommand
        Dim rowsaffected As Integer = 0

        Try
            cmd.Connection = GetNewSqliteConnection(SiMon_Classes.DBConnectionType.Config, True, "")

            ' The statement text comes from SQLiteUpsertBuilder. Every column name added must have
            ' a matching "@" parameter bound below, for example "sname" with "@sname". sname is
            ' added separately from the other columns, using extra arguments.
            Dim cmdInstance As New SQLiteUpsertBuilder("TConfigBeckhoffInstances")
            cmdInstance.AddParameter("sname", Nothing, True, False)
            cmdInstance.AddParameters("amsid", "interval", "readcycle", "readgrp", "readofs", "readport",
                                       "writecycle", "writegrp", "writeofs", "writeport")
            cmd.CommandText = cmdInstance.Build

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sname", beckhoffInstance.sName)
            cmd.Parameters.AddWithValue("@amsid", beckhoffInstance.BeckhoffNetId)
            cmd.Parameters.AddWithValue("@interval", beckhoffInstance.interval)
            cmd.Parameters.AddWithValue("@readcycle", beckhoffInstance.ReadCycle)
            cmd.Parameters.AddWithValue("@readgrp", beckhoffInstance.ReadGrp)
            cmd.Parameters.AddWithValue("@readofs", beckhoffInstance.ReadOfs)
            cmd.Parameters.AddWithValue("@readport", beckhoffInstance.ReadPort)
            cmd.Parameters.AddWithValue("@writecycle", beckhoffInstance.WriteCycle)
            cmd.Parameters.AddWithValue("@writegrp", beckhoffInstance.WriteGrp)
            cmd.Parameters.AddWithValue("@writeofs", beckhoffInstance.WriteOfs)
            cmd.Parameters.AddWithValue("@writeport", beckhoffInstance.WritePort)

            rowsaffected += cmd.ExecuteNonQuery()

            ' The block statement is built once, before the loop; each pass only rebinds
            ' parameters. refsname and refdk are added the same way sname was for the instance.
            Dim cmdRd As New SQLiteUpsertBuilder("TConfigBeckhoffRBlocks")
            cmdRd.AddParameter("refsname", Nothing, True, False)
            cmdRd.AddParameter("refdk", Nothing, True, False)
            cmdRd.AddParameters("offset", "btype", "bdevice")
            cmd.CommandText = cmdRd.Build

            For Each block As clsConfigBeckhoffBlock In beckhoffInstance.ReadBlock
                cmd.Parameters.Clear()
                ' refsname comes from the owning instance's sName, not from block.RefBeckhoffNet.
                ' Blocks are therefore always stored under the instance being written.
                cmd.Parameters.AddWithValue("@refsname", beckhoffInstance.sName)
                cmd.Parameters.AddWithValue("@offset", block.Offset)
                cmd.Parameters.AddWithValue("@refdk", block.RefDK)
                cmd.Parameters.AddWithValue("@btype", block.BType)
                cmd.Parameters.AddWithValue("@bdevice", block.BeckhoffDevice)

                ' Example: an instance with two read blocks and one write block, each affecting
                ' one row, returns 4. Blocks no longer in the collections are not removed.
                rowsaffected += cmd.ExecuteNonQuery
            Next

            ' Write blocks use the same columns as read blocks, but go to TConfigBeckhoffWBlocks.
            Dim cmdWr As New SQLiteUpsertBuilder("TConfigBeckhoffWBlocks")
            cmdWr.AddParameter("refsname", Nothing, True, False)
            cmdWr.AddParameter("refdk", Nothing, True, False)
            cmdWr.AddParameters("offset", "btype", "bdevice")
            cmd.CommandText = cmdWr.Build

            For Each block As clsConfigBeckhoffBlock In beckhoffInstance.WriteBlock
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@refsname", beckhoffInstance.sName)
                cmd.Parameters.AddWithValue("@offset", block.Offset)
                cmd.Parameters.AddWithValue("@refdk", block.RefDK)
                cmd.Parameters.AddWithValue("@btype", block.BType)
                cmd.Parameters.AddWithValue("@bdevice", block.BeckhoffDevice)

                rowsaffected += cmd.ExecuteNonQuery
            Next


            Return rowsaffected
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSqliteObjects(cmd.Connection, cmd, Nothing)
        End Try

    End Function

#End Region

End Class
