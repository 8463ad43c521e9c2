' Persists and loads mail account settings, message definitions and NModbus slave and master
' configurations in the Firebird config database. Each method opens its own config connection
' through GetNewFBConnection and passes it, with the command and any reader, to ReleaseFBObjects
' in a Finally block, so no connection is kept between calls. The write methods share one pattern:
' an UPDATE matched on sName, then an INSERT when no row matched. The Modbus writers then also
' rebuild their child address tables. Errors go to LogError; writers then return -1, while loaders
' return whatever they had collected so far.
Imports FirebirdSql.Data.FirebirdClient
Imports SIMON
Imports SiMon_Classes
Imports SiMon_Classes.PortingFromFramework
Imports System.Collections.ObjectModel
Imports System.Data.Common

Partial Public Class SQLDBHandlingFirebird
    Inherits SQLDBHandlingBase

#Region "Mail"

    ''' <summary>
    ''' Upserts one mail account by sName. Returns the number of updated rows, 1 when the insert
    ''' produced an ID above zero, 0 when it did not, and -1 after a logged exception.
    ''' </summary>
    Public Overrides Function schreibeMailForImport(Mail As clsMail) As Integer
        Dim Command As New FbCommand

        Try
            Command.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")

            ' sName is only the match key and is not in the SET list, so this statement never
            ' renames an account.
            Command.CommandText = "UPDATE TMailing Set Server=@Server,Username=@Username,Passwort=@Passwort,SSL=@SSL,Port=@Port where sName=@sName"

            Command.Parameters.Clear()
            Command.Parameters.AddWithValue("@sName", Mail.sName)
            Command.Parameters.AddWithValue("@Server", Mail.Server)
            Command.Parameters.AddWithValue("@Username", Mail.Username)
            Command.Parameters.AddWithValue("@Passwort", Mail.Passwort)
            Command.Parameters.AddWithValue("@SSL", Mail.SSL)
            Command.Parameters.AddWithValue("@Port", Mail.Port)

            ' ExecuteNonQuery gives the number of rows the UPDATE touched; zero means no account
            ' with this sName is stored yet.
            Dim rowCount As Integer = Command.ExecuteNonQuery

            If rowCount = 0 Then
                ' The parameters bound for the UPDATE are reused unchanged, so all six values go
                ' into the new row; RETURNING ID makes the generated key come back through
                ' ExecuteScalar.
                Command.CommandText = "INSERT INTO TMailing (sName,Server,Username,Passwort,SSL,Port) VALUES (@sName,@Server,@Username,@Passwort,@SSL,@Port) returning ID"
                Dim ID As Long = Convert.ToInt64(Command.ExecuteScalar())
                ' Writing the new key back into the object lets the caller use it without
                ' reloading the table.
                Mail.ID = ID
                ' Turns the returned key into a row count: an ID of 17 gives 1, an ID of 0 gives
                ' 0.
                rowCount = If(ID > 0, 1, 0)
            End If

            Return rowCount

        Catch ex As Exception
            LogError(ex, True, False)
            ' -1 keeps a failure apart from the 0 of an insert that produced no usable ID.
            Return -1

        Finally
            ' Runs on success and on failure, so the connection opened above is handed back on
            ' every path; there is no reader to release here.
            ReleaseFBObjects(Command.Connection, Command, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Reads every TMailing row into a new collection. If reading fails partway, the exception is
    ''' logged and the records read before it are still returned, so an empty result can mean either
    ''' no rows or an early failure.
    ''' </summary>
    Public Overrides Function LoadAllMailing() As ObservableCollection(Of clsMail)
        Dim MailList As New ObservableCollection(Of clsMail)
        Dim Command As New FbCommand
        Dim fbReader As FbDataReader = Nothing

        Try
            Command.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")

            Command.CommandText = "SELECT * FROM TMailing"
            fbReader = Command.ExecuteReader()

            Do While fbReader.Read
                Dim Mail As clsMail

                ' ID is read without a DBNull check, so every row needs it filled; the other
                ' columns are optional and leave the clsMail defaults in place when NULL.
                Mail = New clsMail With {.ID = Convert.ToInt32(fbReader("ID"))}

                If IsDBNull(fbReader("sName")) = False Then Mail.sName = fbReader("sName").ToString 'str n
                If IsDBNull(fbReader("Server")) = False Then Mail.Server = fbReader("Server").ToString 'str n
                If IsDBNull(fbReader("Username")) = False Then Mail.Username = fbReader("Username").ToString 'str n
                If IsDBNull(fbReader("Passwort")) = False Then Mail.Passwort = fbReader("Passwort").ToString 'str n
                If IsDBNull(fbReader("SSL")) = False Then Mail.SSL = Convert.ToBoolean(fbReader("SSL")) 'n
                ' DirectCast only unboxes, so Port must arrive as a boxed Integer; any other
                ' numeric type throws and ends the loop through the Catch.
                If IsDBNull(fbReader("Port")) = False Then Mail.Port = DirectCast(fbReader("Port"), Integer) ' n

                ' The flag is set for each record rather than read from a column, so every account
                ' loaded here reports PwIsCrypted as True.
                Mail.PwIsCrypted = True

                MailList.Add(Mail)
            Loop

        Catch ex As Exception
            LogError(ex, True, False)

        Finally
            ' The reader is passed along as well, so it is released even when the loop was cut
            ' short by an exception.
            ReleaseFBObjects(Command.Connection, Command, fbReader)
        End Try

        Return MailList
    End Function

#End Region

#Region "Meldung"

    ''' <summary>
    ''' Upserts one message definition by sName with the same update-then-insert steps and the same
    ''' return values as the mail writer.
    ''' </summary>
    Public Overrides Function schreibeMeldung(Meldung As clsMeldung) As Integer
        Dim Command As New FbCommand

        Try
            Command.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")

            ' sName is the match key and not part of the SET list, so the stored name stays as it
            ' is.
            Command.CommandText = "UPDATE TMeldung SET Typ=@Typ, Ziel=@Ziel, Text1=@Text1, Text2=@Text2, Text3=@Text3, Text4=@Text4, Text5=@Text5 where sName=@sName"

            Command.Parameters.Clear()
            Command.Parameters.AddWithValue("@Typ", Meldung.Typ)
            Command.Parameters.AddWithValue("@Ziel", Meldung.Ziel)
            Command.Parameters.AddWithValue("@Text1", Meldung.Text1)
            Command.Parameters.AddWithValue("@Text2", Meldung.Text2)
            Command.Parameters.AddWithValue("@Text3", Meldung.Text3)
            Command.Parameters.AddWithValue("@Text4", Meldung.Text4)
            Command.Parameters.AddWithValue("@Text5", Meldung.Text5)
            Command.Parameters.AddWithValue("@sName", Meldung.sName)

            ' Zero updated rows is the only case that leads to the insert below.
            Dim rowCount As Integer = Command.ExecuteNonQuery

            If rowCount = 0 Then
                ' Reached only when no message with this sName exists; the parameters of the
                ' UPDATE are reused, and RETURNING ID hands back the new key.
                Command.CommandText = "INSERT INTO TMeldung (Typ,Ziel,Text1,Text2,Text3,Text4,Text5,sName) VALUES (@Typ,@Ziel,@Text1,@Text2,@Text3,@Text4,@Text5,@sName) returning ID"
                Dim ID As Long = Convert.ToInt64(Command.ExecuteScalar())
                Meldung.ID = ID
                ' As in the mail writer, a key above zero counts as one written row, anything else
                ' as zero.
                rowCount = If(ID > 0, 1, 0)
            End If

            Return rowCount

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1

        Finally
            ReleaseFBObjects(Command.Connection, Command, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Loads all message definitions into a new collection; on a read error the messages collected
    ''' before it are returned after logging.
    ''' </summary>
    Public Overrides Function LoadMeldungen(Optional Upload As Boolean = False) As ObservableCollection(Of clsMeldung)
        Dim MeldungList As New ObservableCollection(Of clsMeldung)
        Dim Command As New FbCommand
        Dim fbReader As FbDataReader = Nothing

        Try
            ' ORDER BY sName makes the collection follow the alphabetical order of the names
            ' instead of the storage order.
            Command.CommandText = "Select * FROM TMeldung ORDER BY sName"
            Command.Parameters.Clear()
            Command.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")

            fbReader = Command.ExecuteReader()

            Do While fbReader.Read
                Dim Meldung As clsMeldung

                ' ID is read without a DBNull check, so a NULL here throws and ends the load.
                Meldung = New clsMeldung() With {.ID = Convert.ToInt32(fbReader("ID"))}

                If IsDBNull(fbReader("sName")) = False Then Meldung.sName = fbReader("sName").ToString 'str n
                ' DirectCast unboxes the stored value straight into clsMeldung.MeldungTyp, so it
                ' must be boxed as the enum's underlying type; a mismatch throws and cuts the list
                ' off at this row.
                If IsDBNull(fbReader("Typ")) = False Then Meldung.Typ = DirectCast(fbReader("Typ"), clsMeldung.MeldungTyp) 'n
                If IsDBNull(fbReader("Ziel")) = False Then Meldung.Ziel = fbReader("Ziel").ToString 'str n
                If IsDBNull(fbReader("Text1")) = False Then Meldung.Text1 = fbReader("Text1").ToString 'str n
                If IsDBNull(fbReader("Text2")) = False Then Meldung.Text2 = fbReader("Text2").ToString 'str n
                If IsDBNull(fbReader("Text3")) = False Then Meldung.Text3 = fbReader("Text3").ToString 'str n
                If IsDBNull(fbReader("Text4")) = False Then Meldung.Text4 = fbReader("Text4").ToString 'str n
                If IsDBNull(fbReader("Text5")) = False Then Meldung.Text5 = fbReader("Text5").ToString 'str n

                MeldungList.Add(Meldung)
            Loop

        Catch ex As Exception
            ' Only logged; the caller still receives the messages read up to the failing row.
            LogError(ex, True, False)

        Finally
            ReleaseFBObjects(Command.Connection, Command, fbReader)
        End Try

        Return MeldungList
    End Function

    ''' <summary>
    ''' Deletes every message with the given sName and returns how many rows were removed, so 0
    ''' means none matched and -1 a logged failure.
    ''' </summary>
    Public Overrides Function LoescheMeldung(sName As String) As Integer
        Dim Command As New FbCommand

        Try
            Command.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")

            Command.Parameters.Clear()
            Command.Parameters.AddWithValue("@sName", sName)

            Command.CommandText = "DELETE FROM TMeldung WHERE sName=@sName"

            Return Command.ExecuteNonQuery

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1

        Finally
            ReleaseFBObjects(Command.Connection, Command, Nothing)
        End Try
    End Function

#End Region

#Region "NModbus"

    ''' <summary>
    ''' Schreibt die NModBusSlave Konfiguration
    ''' </summary>
    ''' <param name="config">Die zu schreibende Konfiguration</param>
    ''' <returns>Anzahl der aktualisierten Datensätze</returns>
    Public Overrides Function schreibeConfigNModBusSlave(config As clsConfigNModbusSlave) As Integer
        ' Upserts the slave header row by sname, then rebuilds its address rows. The result adds
        ' up every affected row: an existing slave whose three stored addresses are replaced by
        ' two returns 1 + 3 + 2 = 6, a new slave with two addresses returns 1 + 2 = 3.
        Dim Command As New FbCommand
        Dim i As Integer = 0

        Try
            Command.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")

            ' sname is set to itself because it is also the WHERE key, so the UPDATE cannot rename
            ' a slave.
            Command.CommandText = "UPDATE TConfigNModBusSlave SET sname=@sname, bez=@bez, port=@port, active=@active, defregdataformat=@defregdataformat, defcrossregdataformat=@defcrossregdataformat, unitids=@unitids where sname=@sname"

            Command.Parameters.Clear()

            Command.Parameters.AddWithValue("@sname", config.SName)
            Command.Parameters.AddWithValue("@bez", config.Bez)
            Command.Parameters.AddWithValue("@port", config.Port)
            Command.Parameters.AddWithValue("@active", config.Aktiv)
            Command.Parameters.AddWithValue("@defregdataformat", config.RegDataFormat)
            Command.Parameters.AddWithValue("@defcrossregdataformat", config.CrossRegDataFormat)
            Command.Parameters.AddWithValue("@unitids", config.UnitIDs)

            Dim rowCount As Integer = Command.ExecuteNonQuery()

            ' A newly inserted slave has no address rows, so only the branch for an existing slave
            ' deletes children.
            If rowCount = 0 Then
                Command.CommandText = "INSERT INTO TConfigNModBusSlave (sname, bez, port, active, defregdataformat, defcrossregdataformat, unitids) VALUES (@sname, @bez, @port, @active, @defregdataformat, @defcrossregdataformat, @unitids)"
                rowCount += Command.ExecuteNonQuery()
            Else
                ' Has to run before the loop, which clears the parameters; at this point @sname
                ' from the header is still bound.
                Command.CommandText = "DELETE FROM TConfigNModBusSlaveDKAddr where refsname=@sname"
                rowCount += Command.ExecuteNonQuery()
            End If

            i += rowCount

            ' With an empty DKAddrs list an updated slave ends up with no address rows, because
            ' the old ones were already deleted above.
            For Each addr As clsConfigNModbusDKAddr In config.DKAddrs

                Command.CommandText = "INSERT INTO TConfigNModBusSlaveDKAddr (refsname, dk, functype, regdataformat, crossregdataformat, unitid, datatype, startaddr, points, faktor) VALUES (@refsname, @dk, @functype, @regdataformat, @crossregdataformat, @unitid, @datatype, @startaddr, @points, @faktor)"

                Command.Parameters.Clear()

                ' Each row is linked through addr.RefSName rather than config.SName, so the link
                ' relies on each address object carrying the slave's name.
                Command.Parameters.AddWithValue("@refsname", addr.RefSName)
                Command.Parameters.AddWithValue("@dk", addr.DKName)
                Command.Parameters.AddWithValue("@functype", addr.FuncType)
                Command.Parameters.AddWithValue("@regdataformat", addr.RegDataFormat)
                Command.Parameters.AddWithValue("@crossregdataformat", addr.CrossRegDataFormat)
                Command.Parameters.AddWithValue("@unitid", addr.UnitID)
                Command.Parameters.AddWithValue("@datatype", addr.DataType)
                Command.Parameters.AddWithValue("@startaddr", addr.StartAddress)
                Command.Parameters.AddWithValue("@points", addr.NumberOfPoints)
                Command.Parameters.AddWithValue("@faktor", addr.Faktor)

                ' Each insert adds its row count to the running total that the method returns.
                i += Command.ExecuteNonQuery()
            Next

            Return i

        Catch ex As Exception
            LogError(ex, True, False)
            ' A failure at any step, including partway through the address inserts, is reported
            ' only as -1, not as a partial count.
            Return -1

        Finally
            ReleaseFBObjects(Command.Connection, Command, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Schreibt die NModBusMaster Konfiguration
    ''' </summary>
    ''' <param name="Config">Die zu schreibende Konfiguration</param>
    ''' <returns>Anzahl der aktualisierten Datensätze</returns>
    Public Overrides Function schreibeConfigNModBusMaster(Config As clsConfigNModBusMaster) As Integer
        ' Same upsert-and-rebuild as the slave writer, with separate read and write address
        ' tables. Example: an existing master with two read and one write address, saved with
        ' three read and no write addresses, returns 1 + 2 + 1 + 3 = 7.
        Dim Command As New FbCommand
        Dim i As Integer = 0

        Try
            Command.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")

            ' Unlike the slave writer, sname appears only in the WHERE clause; the master still
            ' cannot be renamed by this statement.
            Command.CommandText = "UPDATE TConfigNModBusMaster SET bez=@bez, ip=@ip, port=@port, active=@active, defregdataformat=@defregdataformat, defcrossregdataformat=@defcrossregdataformat, defslaveid=@defslaveid, interval=@interval where sname=@sname"

            Command.Parameters.Clear()

            Command.Parameters.AddWithValue("@sname", Config.SName)
            Command.Parameters.AddWithValue("@bez", Config.Bez)
            ' A Nothing IPadresse is stored as an empty string instead of being passed on as
            ' Nothing.
            Command.Parameters.AddWithValue("@ip", If(Config.IPadresse, ""))
            Command.Parameters.AddWithValue("@port", Config.Port)
            Command.Parameters.AddWithValue("@active", Config.Aktiv)
            Command.Parameters.AddWithValue("@defregdataformat", Config.RegDataFormat)
            Command.Parameters.AddWithValue("@defcrossregdataformat", Config.CrossRegDataFormat)
            Command.Parameters.AddWithValue("@defslaveid", Config.SlaveId)
            Command.Parameters.AddWithValue("@interval", Config.Interval)

            Dim rowCount As Integer = Command.ExecuteNonQuery()

            If rowCount = 0 Then
                Command.CommandText = "INSERT INTO TConfigNModBusMaster (sname, bez, ip, port, active, defregdataformat, defcrossregdataformat, defslaveid, interval) VALUES (@sname, @bez, @ip, @port, @active, @defregdataformat, @defcrossregdataformat, @defslaveid, @interval)"
                rowCount += Command.ExecuteNonQuery()
            Else
                ' Both child tables are cleared while @sname is still bound, since the loops below
                ' clear the parameter set.
                Command.CommandText = "DELETE FROM TConfigNModbusMasterReadAddr where refsname=@sname"
                rowCount += Command.ExecuteNonQuery()

                Command.CommandText = "DELETE FROM TConfigNModBusMasterWriteAddr where refsname=@sname"
                rowCount += Command.ExecuteNonQuery()
            End If

            i += rowCount

            ' Read addresses are written first, then write addresses; each loop starts with a
            ' fresh parameter set.
            For Each addr As clsConfigNModBusReadAddr In Config.ReadAddrs

                Command.CommandText = "INSERT INTO TConfigNModbusMasterReadAddr (refsname, dk, functype, regdataformat, crossregdataformat, slaveid, datatype, startaddr, points, faktor, cyclesinterval) VALUES (@refsname, @dk, @functype, @regdataformat, @crossregdataformat, @slaveid, @datatype, @startaddr, @points, @faktor, @cyclesinterval)"

                Command.Parameters.Clear()

                Command.Parameters.AddWithValue("@refsname", addr.RefSName)
                Command.Parameters.AddWithValue("@dk", addr.DKNames)
                Command.Parameters.AddWithValue("@functype", addr.FuncType)
                Command.Parameters.AddWithValue("@regdataformat", addr.RegDataFormat)
                Command.Parameters.AddWithValue("@crossregdataformat", addr.CrossRegDataFormat)
                Command.Parameters.AddWithValue("@slaveid", addr.SlaveId)
                Command.Parameters.AddWithValue("@datatype", addr.DataType)
                Command.Parameters.AddWithValue("@startaddr", addr.StartAddress)
                Command.Parameters.AddWithValue("@points", addr.NumberOfPoints)
                Command.Parameters.AddWithValue("@faktor", addr.Faktor)
                Command.Parameters.AddWithValue("@cyclesinterval", addr.Cyclesinterval)

                i += Command.ExecuteNonQuery()
            Next

            For Each addr As clsConfigNModBusWriteAddr In Config.WriteAddrs

                ' The cross format placeholder is named @crossdataformat here, and the
                ' AddWithValue call below uses the same name, so the two must be changed together.
                Command.CommandText = "INSERT INTO TConfigNModBusMasterWriteAddr (refsname, dk, functype, regdataformat, crossregdataformat, slaveid, datatype, startaddr, points, faktor, cyclesinterval) VALUES (@refsname, @dk, @functype, @regdataformat, @crossdataformat, @slaveid, @datatype, @startaddr, @points, @faktor, @cyclesinterval)"

                Command.Parameters.Clear()

                Command.Parameters.AddWithValue("@refsname", addr.RefSName)
                Command.Parameters.AddWithValue("@dk", addr.DKNames)
                Command.Parameters.AddWithValue("@functype", addr.FuncType)
                Command.Parameters.AddWithValue("@regdataformat", addr.RegDataFormat)
                Command.Parameters.AddWithValue("@crossdataformat", addr.CrossRegDataFormat)
                Command.Parameters.AddWithValue("@slaveid", addr.SlaveId)
                Command.Parameters.AddWithValue("@datatype", addr.DataType)
                Command.Parameters.AddWithValue("@startaddr", addr.StartAddress)
                Command.Parameters.AddWithValue("@points", addr.NumberOfPoints)
                Command.Parameters.AddWithValue("@faktor", addr.Faktor)
                Command.Parameters.AddWithValue("@cyclesinterval", addr.Cyclesinterval)

                i += Command.ExecuteNonQuery()
            Next

            ' Sum of header, deleted and inserted rows, as in the example above.
            Return i

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1

        Finally
            ' Releases the connection and command on every path, including after a failed insert
            ' inside one of the loops.
            ReleaseFBObjects(Command.Connection, Command, Nothing)
        End Try
    End Function

#End Region

End Class
