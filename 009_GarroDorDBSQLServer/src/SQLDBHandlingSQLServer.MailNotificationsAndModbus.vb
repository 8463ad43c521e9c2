' Stores and loads configuration records for mail accounts, notification messages, and Modbus
' slave and master setups in SQL Server tables on the Config connection. Each method opens its own
' connection through GetNewSqlConnection and runs parameterized commands. It then passes the
' connection, command and any reader to ReleaseSQLObjects in a Finally block, so cleanup runs
' after a normal return, an early Return inside the Try, or an exception. Most writers update by
' the name column and insert only when no row matched; they return summed affected-row counts, or
' -1 after logging an error. Loaders return whatever rows were read before a failure. The Modbus
' writers replace their child address rows wholesale after writing the parent row.
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient

Imports SiMon_Classes

Partial Public Class SQLDBHandlingSQLServer
    Inherits SIMON.SQLDBHandlingBase

#Region "Mail"

    ''' <summary>
    ''' Chooses INSERT or UPDATE from Mail.ID alone, not from whether a row exists. An insert
    ''' returns 1 when a positive ID came back and 0 otherwise. An update returns the number of rows
    ''' matched by sName, so the stored ID plays no part in matching. Any exception yields -1.
    ''' </summary>
    Public Overrides Function schreibeMail(Mail As clsMail) As Integer
        Dim _command As New SqlCommand
        Dim Ergebnis As Integer

        Try
            _command.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            If Mail.ID <= 0L Then
                ' A leading "!" marks a new mail that also needs three string data configs. The
                ' marker is removed first, so TMailing and the configs share the bare name:
                ' "!Alarm" is stored as "Alarm" and creates AlarmSender, AlarmBetreff and
                ' AlarmText. Replace strips any further "!" only from the config names, so "!A!b"
                ' is stored as "A!b" but creates "AbSender".
                If Mail.sName.StartsWith("!"c) Then
                    Mail.sName = Mail.sName.Remove(0, 1)
                    WriteDataKonfigs(SIMON.enumDKWriteType.upsertWithoutLastValues.GetDKWriteInput(), New clsDataKonfig With {.sName = Mail.sName.Replace("!", "") & "Sender", .bez = Mail.sName.Replace("!", "") & "Sender", .valuetyp = 4, .history = 1}.ToList)
                    WriteDataKonfigs(SIMON.enumDKWriteType.upsertWithoutLastValues.GetDKWriteInput(), New clsDataKonfig With {.sName = Mail.sName.Replace("!", "") & "Betreff", .bez = Mail.sName.Replace("!", "") & "Betreff", .valuetyp = 4, .history = 1}.ToList)
                    WriteDataKonfigs(SIMON.enumDKWriteType.upsertWithoutLastValues.GetDKWriteInput(), New clsDataKonfig With {.sName = Mail.sName.Replace("!", "") & "Text", .bez = Mail.sName.Replace("!", "") & "Text", .valuetyp = 4, .history = 1}.ToList)
                End If
                ' OUTPUT Inserted.ID returns the generated key as a one-value result set, which
                ' ExecuteScalar reads below.
                _command.CommandText = "INSERT INTO TMailing (sName," &
                                        "Server," &
                                        "Username," &
                                        "Passwort," &
                                        "SSL," &
                                        "Port)" &
                                        " OUTPUT Inserted.ID" &
                                        " VALUES (@sName," &
                                        "@Server," &
                                        "@Username," &
                                        "@Passwort," &
                                        "@SSL," &
                                        "@Port)"
            Else
                'UPDATE
                _command.CommandText = "UPDATE TMailing Set Server=@Server,Username=@Username,Passwort=@Passwort,SSL=@SSL,Port=@Port where sName=@sName"
            End If

            With _command
                ' Both statements use the same six parameter names, so the parameters are added
                ' once after the command text has been chosen.
                .Parameters.Clear()
                .Parameters.AddWithValue("@sName", Mail.sName)
                .Parameters.AddWithValue("@Server", Mail.Server)
                .Parameters.AddWithValue("@Username", Mail.Username)
                .Parameters.AddWithValue("@Passwort", Mail.Passwort)
                .Parameters.AddWithValue("@SSL", Mail.SSL)
                .Parameters.AddWithValue("@Port", Mail.Port)
                ' Mail.ID is unchanged since the first check, so this picks the same branch. A
                ' Return here still runs the Finally block before leaving.
                If Mail.ID <= 0 Then
                    ' If ExecuteScalar yields Nothing, Convert.ToInt64 gives 0, so Mail.ID becomes
                    ' 0 and the method returns 0.
                    Dim ID As Long = Convert.ToInt64(.ExecuteScalar())
                    Mail.ID = ID
                    Return If(ID > 0, 1, 0)
                Else
                    Return .ExecuteNonQuery()
                End If

            End With


        Catch ex As Exception
            LogError(ex, True, False)
            Ergebnis = -1
        Finally
            ReleaseSQLObjects(_command.Connection, _command, Nothing)
        End Try

        ' Both successful paths return inside the With block, so execution only reaches here after
        ' the Catch has set -1.
        Return Ergebnis
    End Function

    ''' <summary>
    ''' Import variant that ignores the incoming Mail.ID when choosing the statement: it updates by
    ''' sName first and inserts only when nothing matched. Mail.ID is overwritten only on insert. No
    ''' "!" handling happens here, so the name is stored exactly as given and no data configs are
    ''' created.
    ''' </summary>
    Public Overrides Function schreibeMailForImport(Mail As clsMail) As Integer
        Dim _command As New SqlCommand
        Dim Ergebnis As Integer

        Try
            _command.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            '1. Try UPDATE (Matching by sName)
            _command.CommandText = "UPDATE TMailing Set Server=@Server,Username=@Username,Passwort=@Passwort,SSL=@SSL,Port=@Port where sName=@sName"

            With _command
                .Parameters.Clear()
                .Parameters.AddWithValue("@sName", Mail.sName)
                .Parameters.AddWithValue("@Server", Mail.Server)
                .Parameters.AddWithValue("@Username", Mail.Username)
                .Parameters.AddWithValue("@Passwort", Mail.Passwort)
                .Parameters.AddWithValue("@SSL", Mail.SSL)
                .Parameters.AddWithValue("@Port", Mail.Port)
                ' Counts every row with this sName; if several rows share the name, all are
                ' updated and the result is greater than 1.
                Ergebnis = .ExecuteNonQuery()
            End With

            '2. If UPDATE affected 0 rows, try INSERT
            If Ergebnis = 0 Then
                ' The parameters from the UPDATE stay on the command and match the INSERT's names,
                ' so they are not added again.
                _command.CommandText = "INSERT INTO TMailing (sName," &
                                        "Server," &
                                        "Username," &
                                        "Passwort," &
                                        "SSL," &
                                        "Port)" &
                                        " OUTPUT Inserted.ID" &
                                        " VALUES (@sName," &
                                        "@Server," &
                                        "@Username," &
                                        "@Passwort," &
                                        "@SSL," &
                                        "@Port)"

                ' A Nothing scalar converts to 0, which sets Mail.ID to 0 and the result to 0.
                Dim id As Long = Convert.ToInt64(_command.ExecuteScalar())
                Mail.ID = id
                Ergebnis = If(id > 0, 1, 0)
            End If

        Catch ex As Exception
            LogError(ex, True, False)
            Ergebnis = -1
        Finally
            ReleaseSQLObjects(_command.Connection, _command, Nothing)
        End Try

        Return Ergebnis
    End Function


    Public Overrides Function LoadAllMailing() As ObservableCollection(Of clsMail)
        Dim Ergebnis As New ObservableCollection(Of clsMail)
        Dim _command As New SqlCommand
        Dim SQLReader As SqlDataReader = Nothing
        Try
            _command.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            ' Columns are read by name, so a missing column throws inside the loop. The Catch then
            ' leaves the collection with the rows read so far.
            _command.CommandText = "SELECT * FROM TMailing"
            SQLReader = _command.ExecuteReader()

            While SQLReader.Read()
                Dim _tmp As New clsMail
                ' ID has no DBNull guard; a NULL ID makes Convert.ToInt32 throw and ends the load.
                _tmp.ID = Convert.ToInt32(SQLReader("ID"))
                If Not PortingFromFramework.IsDBNull(SQLReader("sName")) Then _tmp.sName = SQLReader("sName").ToString
                If Not PortingFromFramework.IsDBNull(SQLReader("Server")) Then _tmp.Server = SQLReader("Server").ToString
                If Not PortingFromFramework.IsDBNull(SQLReader("Username")) Then _tmp.Username = SQLReader("Username").ToString
                If Not PortingFromFramework.IsDBNull(SQLReader("Passwort")) Then _tmp.Passwort = SQLReader("Passwort").ToString
                If Not PortingFromFramework.IsDBNull(SQLReader("SSL")) Then _tmp.SSL = Convert.ToBoolean(SQLReader("SSL"))
                ' DirectCast unboxes only a boxed Integer, so a Port column of another numeric
                ' type throws InvalidCastException instead of converting.
                If Not PortingFromFramework.IsDBNull(SQLReader("Port")) Then _tmp.Port = DirectCast(SQLReader("Port"), Integer)
                ' Every record read from TMailing gets PwIsCrypted set to True, whatever the
                ' Passwort column contains.
                _tmp.PwIsCrypted = True
                Ergebnis.Add(_tmp)
            End While

        Catch ex As Exception
            ' The error is logged and not rethrown, so callers receive a partial or empty
            ' collection.
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(_command.Connection, _command, SQLReader)
        End Try
        Return Ergebnis
    End Function


#End Region

#Region "clsMeldung"

    ''' <summary>
    ''' Upserts by sName: it updates first and inserts only when zero rows matched. It returns the
    ''' updated-row count, or 1/0 for an insert depending on the returned ID, and -1 on any
    ''' exception.
    ''' </summary>
    Public Overrides Function schreibeMeldung(Meldung As clsMeldung) As Integer
        Dim _command As New SqlCommand
        Dim Ergebnis As Integer

        Try
            _command.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")


            _command.CommandText = "UPDATE TMeldung SET Typ=@Typ, Ziel=@Ziel, Text1=@Text1, Text2=@Text2, Text3=@Text3, Text4=@Text4, Text5=@Text5 where sName=@sName"

            With _command
                .Parameters.Clear()
                .Parameters.AddWithValue("@Typ", Meldung.Typ)
                .Parameters.AddWithValue("@Ziel", Meldung.Ziel)
                .Parameters.AddWithValue("@Text1", Meldung.Text1)
                .Parameters.AddWithValue("@Text2", Meldung.Text2)
                .Parameters.AddWithValue("@Text3", Meldung.Text3)
                .Parameters.AddWithValue("@Text4", Meldung.Text4)
                .Parameters.AddWithValue("@Text5", Meldung.Text5)
                .Parameters.AddWithValue("@sName", Meldung.sName)

                ' The INSERT below reuses these eight parameters unchanged, because both
                ' statements use the same names.
                Ergebnis = .ExecuteNonQuery()
                If Ergebnis = 0 Then
                    _command.CommandText = "INSERT INTO TMeldung (Typ," &
                                        "Ziel," &
                                        "Text1," &
                                        "Text2," &
                                        "Text3," &
                                        "Text4," &
                                        "Text5," &
                                        "sName)" &
                                        " OUTPUT Inserted.ID" &
                                        " VALUES (@Typ," &
                                        "@Ziel," &
                                        "@Text1," &
                                        "@Text2," &
                                        "@Text3," &
                                        "@Text4," &
                                        "@Text5," &
                                        "@sName)"

                    ' A Nothing scalar converts to 0, leaving Meldung.ID at 0 and the result at 0.
                    Dim ID As Long = Convert.ToInt64(.ExecuteScalar())
                    Meldung.ID = ID
                    Ergebnis = If(ID > 0, 1, 0)
                End If
            End With
        Catch ex As Exception
            LogError(ex, True, False)
            Ergebnis = -1
        Finally
            ReleaseSQLObjects(_command.Connection, _command, Nothing)
        End Try

        Return Ergebnis
    End Function

    ''' <summary>
    ''' Reads every TMeldung row in sName order; Upload is not referenced in the body.
    ''' </summary>
    Public Overrides Function LoadMeldungen(Optional Upload As Boolean = False) As ObservableCollection(Of clsMeldung)
        Dim Ergebnis As New ObservableCollection(Of clsMeldung)
        Dim _command As New SqlCommand
        Dim SQLReader As SqlDataReader = Nothing
        Try
            _command.CommandText = "Select * FROM TMeldung ORDER BY sName"
            _command.Parameters.Clear()
            _command.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            SQLReader = _command.ExecuteReader()

            While SQLReader.Read()
                Dim _tmp As New clsMeldung
                _tmp.ID = Convert.ToInt32(SQLReader("ID"))
                If Not PortingFromFramework.IsDBNull(SQLReader("sName")) Then _tmp.sName = SQLReader("sName").ToString
                ' DirectCast unboxes the column value into the enum, which requires the stored
                ' value's type to match the enum's underlying type exactly.
                If Not PortingFromFramework.IsDBNull(SQLReader("Typ")) Then _tmp.Typ = DirectCast(SQLReader("Typ"), clsMeldung.MeldungTyp)
                If Not PortingFromFramework.IsDBNull(SQLReader("Ziel")) Then _tmp.Ziel = SQLReader("Ziel").ToString
                If Not PortingFromFramework.IsDBNull(SQLReader("Text1")) Then _tmp.Text1 = SQLReader("Text1").ToString
                If Not PortingFromFramework.IsDBNull(SQLReader("Text2")) Then _tmp.Text2 = SQLReader("Text2").ToString
                If Not PortingFromFramework.IsDBNull(SQLReader("Text3")) Then _tmp.Text3 = SQLReader("Text3").ToString
                If Not PortingFromFramework.IsDBNull(SQLReader("Text4")) Then _tmp.Text4 = SQLReader("Text4").ToString
                If Not PortingFromFramework.IsDBNull(SQLReader("Text5")) Then _tmp.Text5 = SQLReader("Text5").ToString
                Ergebnis.Add(_tmp)
            End While

        Catch ex As Exception
            ' Logged without rethrow; messages read before the error stay in the returned
            ' collection.
            LogError(ex, True, False)

        Finally
            ReleaseSQLObjects(_command.Connection, _command, SQLReader)
        End Try
        Return Ergebnis
    End Function

    ''' <summary>
    ''' Deletes every row with this sName and returns the count: 0 for an unknown name, -1 after an
    ''' exception.
    ''' </summary>
    Public Overrides Function LoescheMeldung(sName As String) As Integer
        Dim _command As New SqlCommand
        Dim Ergebnis As Integer

        Try
            _command.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            _command.Parameters.Clear()
            _command.Parameters.AddWithValue("@sName", sName)
            _command.CommandText = "DELETE FROM TMeldung WHERE sName=@sName"

            Ergebnis = _command.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
            Ergebnis = -1
        Finally
            ReleaseSQLObjects(_command.Connection, _command, Nothing)
        End Try

        Return Ergebnis
    End Function

#End Region

#Region "clsConfigNModBusSlave"

    ''' <summary>
    ''' Writes the slave header by sname, then rewrites its DK address rows. The result sums all
    ''' affected rows: updating one header, deleting three old addresses and inserting two gives 1 +
    ''' 3 + 2 = 6.
    ''' </summary>
    Public Overrides Function schreibeConfigNModBusSlave(config As clsConfigNModbusSlave) As Integer
        Dim _command As New SqlCommand
        Dim Ergebnis As Integer = 0

        Try
            _command.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            ' sname is assigned its own value, so only the other columns actually change on the
            ' matched row.
            _command.CommandText = "UPDATE TConfigNModBusSlave SET sname=@sname, bez=@bez, port=@port, active=@active, defregdataformat=@defregdataformat, defcrossregdataformat=@defcrossregdataformat, unitids=@unitids where sname=@sname"
            With _command
                .Parameters.Clear()
                .Parameters.AddWithValue("@sname", config.SName)
                .Parameters.AddWithValue("@bez", config.Bez)
                .Parameters.AddWithValue("@port", config.Port)
                .Parameters.AddWithValue("@active", config.Aktiv)
                .Parameters.AddWithValue("@defregdataformat", config.RegDataFormat)
                .Parameters.AddWithValue("@defcrossregdataformat", config.CrossRegDataFormat)
                .Parameters.AddWithValue("@unitids", config.UnitIDs)
                Dim singleres As Integer = .ExecuteNonQuery()
                ' No existing header means there can be no old addresses to clear, so the insert
                ' replaces the delete.
                If singleres = 0 Then
                    _command.CommandText = "INSERT INTO TConfigNModBusSlave (sname, bez, port, active, defregdataformat, defcrossregdataformat, unitids) VALUES (@sname, @bez, @port, @active, @defregdataformat, @defcrossregdataformat, @unitids)"
                    singleres += _command.ExecuteNonQuery()
                Else
                    ' Old address rows are removed before the loop inserts the current list, so
                    ' the table mirrors config.DKAddrs rather than accumulating rows.
                    _command.CommandText = "DELETE FROM TConfigNModBusSlaveDKAddr where refsname=@sname"
                    singleres += _command.ExecuteNonQuery()
                End If
                Ergebnis += singleres
                ' Each row uses item.RefSName, not config.SName. An item whose RefSName differs is
                ' linked to that other name, and the delete above does not clear it on later
                ' saves.
                For Each item In config.DKAddrs
                    _command.CommandText = "INSERT INTO TConfigNModBusSlaveDKAddr (refsname, dk, functype, regdataformat, crossregdataformat, unitid, datatype, startaddr, points, faktor) VALUES (@refsname, @dk, @functype, @regdataformat, @crossregdataformat, @unitid, @datatype, @startaddr, @points, @faktor)"
                    ' The address insert uses a different parameter set, so the header parameters
                    ' are cleared. From the first iteration on, only the item's values are bound.
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@refsname", item.RefSName)
                    .Parameters.AddWithValue("@dk", item.DKName)
                    .Parameters.AddWithValue("@functype", item.FuncType)
                    .Parameters.AddWithValue("@regdataformat", item.RegDataFormat)
                    .Parameters.AddWithValue("@crossregdataformat", item.CrossRegDataFormat)
                    .Parameters.AddWithValue("@unitid", item.UnitID)
                    .Parameters.AddWithValue("@datatype", item.DataType)
                    .Parameters.AddWithValue("@startaddr", item.StartAddress)
                    .Parameters.AddWithValue("@points", item.NumberOfPoints)
                    .Parameters.AddWithValue("@faktor", item.Faktor)
                    Ergebnis += _command.ExecuteNonQuery()
                Next

            End With

        Catch ex As Exception
            LogError(ex, True, False)
            ' Any failure replaces the partial sum with -1, even though statements executed before
            ' the failure have already been run.
            Ergebnis = -1
        Finally
            ReleaseSQLObjects(_command.Connection, _command, Nothing)
        End Try

        Return Ergebnis
    End Function

#End Region

#Region "NModbus Config"

    ''' <summary>
    ''' Same pattern as the slave writer, but the master has two child tables, read and write
    ''' addresses. The old rows of both are deleted on update, and then both lists are inserted. The
    ''' return value is the sum of all affected rows, or -1 on any error.
    ''' </summary>
    Public Overrides Function schreibeConfigNModBusMaster(Config As clsConfigNModBusMaster) As Integer
        Dim _command As New SqlCommand
        Dim Ergebnis As Integer = 0

        Try
            _command.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            _command.CommandText = "UPDATE TConfigNModBusMaster SET bez=@bez, ip=@ip, port=@port, active=@active, defregdataformat=@defregdataformat, defcrossregdataformat=@defcrossregdataformat, defslaveid=@defslaveid, interval=@interval where sname=@sname"
            With _command
                .Parameters.Clear()
                .Parameters.AddWithValue("@sname", Config.SName)
                .Parameters.AddWithValue("@bez", Config.Bez)
                ' An IP of Nothing is sent as an empty string. SqlClient treats a parameter whose
                ' value is Nothing as not supplied, and the command would then fail.
                .Parameters.AddWithValue("@ip", If(Config.IPadresse, ""))
                .Parameters.AddWithValue("@port", Config.Port)
                .Parameters.AddWithValue("@active", Config.Aktiv)
                .Parameters.AddWithValue("@defregdataformat", Config.RegDataFormat)
                .Parameters.AddWithValue("@defcrossregdataformat", Config.CrossRegDataFormat)
                .Parameters.AddWithValue("@defslaveid", Config.SlaveId)
                .Parameters.AddWithValue("@interval", Config.Interval)
                Dim singleres As Integer = .ExecuteNonQuery()
                ' A newly inserted header has no children yet, so both deletes are skipped.
                If singleres = 0 Then
                    _command.CommandText = "INSERT INTO TConfigNModBusMaster (sname, bez, ip, port, active, defregdataformat, defcrossregdataformat, defslaveid, interval) VALUES (@sname, @bez, @ip, @port, @active, @defregdataformat, @defcrossregdataformat, @defslaveid, @interval)"
                    singleres += _command.ExecuteNonQuery()
                Else
                    ' Both child tables are cleared for this sname before the loops insert the
                    ' current lists, so each table ends up matching ReadAddrs and WriteAddrs.
                    _command.CommandText = "DELETE FROM TConfigNModbusMasterReadAddr where refsname=@sname"
                    singleres += _command.ExecuteNonQuery()
                    _command.CommandText = "DELETE FROM TConfigNModBusMasterWriteAddr where refsname=@sname"
                    singleres += _command.ExecuteNonQuery()
                End If
                Ergebnis += singleres
                ' Read-address rows are linked by item.RefSName. Each pass clears the parameters
                ' and adds the eleven address values.
                For Each item In Config.ReadAddrs
                    _command.CommandText = "INSERT INTO TConfigNModbusMasterReadAddr (refsname, dk, functype, regdataformat, crossregdataformat, slaveid, datatype, startaddr, points, faktor, cyclesinterval) VALUES (@refsname, @dk, @functype, @regdataformat, @crossregdataformat, @slaveid, @datatype, @startaddr, @points, @faktor, @cyclesinterval)"
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@refsname", item.RefSName)
                    .Parameters.AddWithValue("@dk", item.DKNames)
                    .Parameters.AddWithValue("@functype", item.FuncType)
                    .Parameters.AddWithValue("@regdataformat", item.RegDataFormat)
                    .Parameters.AddWithValue("@crossregdataformat", item.CrossRegDataFormat)
                    .Parameters.AddWithValue("@slaveid", item.SlaveId)
                    .Parameters.AddWithValue("@datatype", item.DataType)
                    .Parameters.AddWithValue("@startaddr", item.StartAddress)
                    .Parameters.AddWithValue("@points", item.NumberOfPoints)
                    .Parameters.AddWithValue("@faktor", item.Faktor)
                    .Parameters.AddWithValue("@cyclesinterval", item.Cyclesinterval)
                    Ergebnis += _command.ExecuteNonQuery()
                Next
                ' Same column set as the read-address insert, but the rows go to the write-address
                ' table.
                For Each item In Config.WriteAddrs
                    _command.CommandText = "INSERT INTO TConfigNModBusMasterWriteAddr (refsname, dk, functype, regdataformat, crossregdataformat, slaveid, datatype, startaddr, points, faktor, cyclesinterval) VALUES (@refsname, @dk, @functype, @regdataformat, @crossregdataformat, @slaveid, @datatype, @startaddr, @points, @faktor, @cyclesinterval)"
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@refsname", item.RefSName)
                    .Parameters.AddWithValue("@dk", item.DKNames)
                    .Parameters.AddWithValue("@functype", item.FuncType)
                    .Parameters.AddWithValue("@regdataformat", item.RegDataFormat)
                    .Parameters.AddWithValue("@crossregdataformat", item.CrossRegDataFormat)
                    .Parameters.AddWithValue("@slaveid", item.SlaveId)
                    .Parameters.AddWithValue("@datatype", item.DataType)
                    .Parameters.AddWithValue("@startaddr", item.StartAddress)
                    .Parameters.AddWithValue("@points", item.NumberOfPoints)
                    .Parameters.AddWithValue("@faktor", item.Faktor)
                    .Parameters.AddWithValue("@cyclesinterval", item.Cyclesinterval)
                    Ergebnis += _command.ExecuteNonQuery()
                Next


            End With

        Catch ex As Exception
            LogError(ex, True, False)
            Ergebnis = -1
        Finally
            ReleaseSQLObjects(_command.Connection, _command, Nothing)
        End Try

        Return Ergebnis
    End Function


#End Region

End Class
