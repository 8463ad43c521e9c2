' Reads and writes configuration rows in the SQLite config database: mail server settings,
' notification messages (keyed by sName), and Modbus slave and master definitions with their
' address lists. Each public method opens its own config connection, builds one SqliteCommand and
' releases connection, command and reader in its Finally block, so calls are independent and need
' no particular order. Writers follow an update-then-insert pattern keyed by sName and return a
' row count, or -1 after an exception is logged. Loaders log exceptions and return whatever
' objects they collected before the failure.
Imports SiMon_Classes
Imports System.Collections.ObjectModel
Imports Microsoft.Data.Sqlite

Partial Public Class SQLDBHandlingSQLite
    Inherits SIMON.SQLDBHandlingBase

    ''' <summary>
    ''' load mail server settings from DB
    ''' </summary>
    ''' <returns>Liste mit Mail Objekten, Passwort bleibt verschluesselt</returns>
    Public Overrides Function LoadAllMailing() As ObservableCollection(Of clsMail)
        ' Result list. It is returned even after an exception, so callers may get a partial list
        ' of the rows read before the error, or an empty one.
        Dim MailPeer As New ObservableCollection(Of clsMail)
        Dim TN As New SqliteCommand
        Dim SQLReader As SqliteDataReader = Nothing

        Try
            TN.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            ' Reads every column of every mailing row, unfiltered and in no set order, and maps
            ' columns by name below.
            TN.CommandText = String.Format("SELECT * FROM {0}", "TMAILING")

            SQLReader = TN.ExecuteReader()

            While SQLReader.Read

                ' ID is the only column converted without a DBNull check, so a NULL ID throws and
                ' ends the load at that row.
                Dim NewMailPeer As New clsMail With {.ID = Convert.ToInt32(SQLReader("ID"))}

                If Not IsDBNull(SQLReader("sName")) Then NewMailPeer.sName = SQLReader("sName").ToString()
                If Not IsDBNull(SQLReader("Server")) Then NewMailPeer.Server = SQLReader("Server").ToString()
                If Not IsDBNull(SQLReader("Username")) Then NewMailPeer.Username = SQLReader("Username").ToString()
                ' The stored password text is copied as is, without any decryption step here.
                If Not IsDBNull(SQLReader("Passwort")) Then NewMailPeer.Passwort = SQLReader("Passwort").ToString         ' 2025.02.12, PW is in DB crypted
                If Not IsDBNull(SQLReader("SSL")) Then NewMailPeer.SSL = Convert.ToBoolean(SQLReader("SSL"))
                If Not IsDBNull(SQLReader("Port")) Then NewMailPeer.Port = Convert.ToInt32(SQLReader("Port"))

                ' Keep pw crypted
                NewMailPeer.PwIsCrypted = True

                ' PwIsCrypted was set to True just above for every row, even one whose Passwort
                ' column was NULL and so left Passwort unset.
                MailPeer.Add(NewMailPeer)

            End While

        Catch ex As Exception
            LogError(ex, True, False)

        Finally
            ReleaseSqliteObjects(TN.Connection, TN, SQLReader)

        End Try

        Return MailPeer

    End Function

    ''' <summary>
    ''' schreibt Werte einer Messages in DB
    ''' </summary>
    Public Overrides Function schreibeMeldung(Meldung As clsMeldung) As Integer
        ' Upsert keyed on sName: try an UPDATE first and fall back to an INSERT only when no row
        ' matched.
        Dim TN As New SqliteCommand

        Try
            Dim ret As Integer
            TN.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            ' sName appears only in the WHERE clause, so a row is matched by name and its name is
            ' never changed.
            TN.CommandText = String.Format("UPDATE {0} SET Typ=@Typ, Ziel=@Ziel, Text1=@Text1, " &
                                    "Text2=@Text2, Text3=@Text3, Text4=@Text4, Text5=@Text5 " &
                                    "where sName=@sName", "TMELDUNG")

            With TN.Parameters
                .Clear()
                .AddWithValue("@Typ", Meldung.Typ)
                .AddWithValue("@Ziel", Meldung.Ziel)
                .AddWithValue("@Text1", Meldung.Text1)
                .AddWithValue("@Text2", Meldung.Text2)
                .AddWithValue("@Text3", Meldung.Text3)
                .AddWithValue("@Text4", Meldung.Text4)
                .AddWithValue("@Text5", Meldung.Text5)
                .AddWithValue("@sName", Meldung.sName)
            End With

            ' ret holds the number of rows the UPDATE changed. If several rows share the sName,
            ' all of them are updated and ret is above 1.
            ret = TN.NullsAsDBNull.ExecuteNonQuery()

            If ret = 0 Then
                ' The parameters added for the UPDATE stay on the command and are reused by name
                ' here. RETURNING ID hands back the new key, which ExecuteScalar reads.
                TN.CommandText = String.Format("INSERT INTO {0} (Typ,Ziel,Text1,Text2,Text3,Text4,Text5,sName) VALUES (@Typ,@Ziel,@Text1,@Text2,@Text3,@Text4,@Text5,@sName) returning ID", "TMELDUNG")
                Dim NewID As Long = Convert.ToInt64(TN.NullsAsDBNull.ExecuteScalar())
                ' Meldung.ID is only set on the insert path. On the update path the caller's ID is
                ' left untouched.
                Meldung.ID = NewID
                ' Maps the new key to a row count: for example a returned ID of 7 gives 1, and 0
                ' or less gives 0.
                ret = If(NewID > 0, 1, 0)
            End If

            ' 1 or more means rows were updated or one was inserted, 0 means nothing was written,
            ' and -1 (below) means an exception was logged.
            Return ret

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1

        Finally
            ReleaseSqliteObjects(TN.Connection, TN, Nothing)

        End Try

    End Function

    ''' <summary>
    ''' lädt Properties der Meldungen aus DB
    ''' </summary>
    Public Overrides Function LoadMeldungen(Optional Upload As Boolean = False) As ObservableCollection(Of clsMeldung)
        ' Returned even after a failure, holding the messages read up to that point.
        Dim Meldungen As New ObservableCollection(Of clsMeldung)
        Dim TN_Meldung As New SqliteCommand
        Dim SQLReader_Meldung As SqliteDataReader = Nothing

        Try

            ' Sorting by sName gives callers a stable, name-ordered list.
            TN_Meldung.CommandText = String.Format("Select * FROM {0} ORDER BY sName", "TMELDUNG")
            TN_Meldung.Parameters.Clear()

            TN_Meldung.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            SQLReader_Meldung = TN_Meldung.ExecuteReader()

            While SQLReader_Meldung.Read

                Dim NewMeldung As New clsMeldung With {.ID = Convert.ToInt32(SQLReader_Meldung("ID"))}

                If Not IsDBNull(SQLReader_Meldung("sName")) Then NewMeldung.sName = SQLReader_Meldung("sName").ToString()
                ' Typ is stored as an integer and cast straight to the MeldungTyp enum, so a
                ' stored number with no matching member still becomes an enum value.
                If Not IsDBNull(SQLReader_Meldung("Typ")) Then NewMeldung.Typ = CType(Convert.ToInt32(SQLReader_Meldung("Typ")), clsMeldung.MeldungTyp)
                If Not IsDBNull(SQLReader_Meldung("Ziel")) Then NewMeldung.Ziel = SQLReader_Meldung("Ziel").ToString()
                If Not IsDBNull(SQLReader_Meldung("Text1")) Then NewMeldung.Text1 = SQLReader_Meldung("Text1").ToString()
                If Not IsDBNull(SQLReader_Meldung("Text2")) Then NewMeldung.Text2 = SQLReader_Meldung("Text2").ToString()
                If Not IsDBNull(SQLReader_Meldung("Text3")) Then NewMeldung.Text3 = SQLReader_Meldung("Text3").ToString()
                If Not IsDBNull(SQLReader_Meldung("Text4")) Then NewMeldung.Text4 = SQLReader_Meldung("Text4").ToString()
                If Not IsDBNull(SQLReader_Meldung("Text5")) Then NewMeldung.Text5 = SQLReader_Meldung("Text5").ToString()
                Meldungen.Add(NewMeldung)

            End While

        Catch ex As Exception
            LogError(ex, True, False)

        Finally
            ReleaseSqliteObjects(TN_Meldung.Connection, TN_Meldung, SQLReader_Meldung)

        End Try

        Return Meldungen

    End Function

    ''' <summary>
    ''' Deletes every message row with the given sName.
    ''' </summary>
    Public Overrides Function LoescheMeldung(sName As String) As Integer
        Dim ret As Integer
        Dim TN As New SqliteCommand

        Try
            TN.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            With TN.Parameters
                .Clear()
                .AddWithValue("@sName", sName)
            End With

            TN.CommandText = String.Format("DELETE FROM {0} WHERE sName=@sName", "TMELDUNG")
            ' Returns the number of rows removed: 0 when no row has that name, more than 1 if
            ' names repeat.
            ret = TN.ExecuteNonQuery()

            Return ret

        Catch ex As Exception
            LogError(ex, True, False)
            ' -1 tells callers that an exception occurred and was logged, as opposed to 0 rows
            ' deleted.
            Return -1

        Finally
            ReleaseSqliteObjects(TN.Connection, TN, Nothing)

        End Try

    End Function

    ''' <summary>
    ''' Write slave properties to DB
    ''' </summary>
    Public Overrides Function schreibeConfigNModBusSlave(config As clsConfigNModbusSlave) As Integer
        Dim TN As New SqliteCommand
        ' recs adds up the rows touched by the UPDATE, INSERT, DELETE and address INSERT
        ' statements, so it is a total of statements' effects, not a count of slaves.
        Dim recs As Integer = 0

        Try
            TN.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            ' The WHERE clause and the SET both use @sname, so the name itself never changes and
            ' acts only as the key.
            TN.CommandText = String.Format("UPDATE {0} SET sname=@sname, bez=@bez, port=@port, active=@active, defregdataformat=@defregdataformat, defcrossregdataformat=@defcrossregdataformat, unitids=@unitids where sname=@sname", "TCONFIGNMODBUSSLAVE")
            With TN.Parameters
                .Clear()
                .AddWithValue("@sname", config.SName)
                .AddWithValue("@bez", config.Bez)
                .AddWithValue("@port", config.Port)
                .AddWithValue("@active", config.Aktiv)
                .AddWithValue("@defregdataformat", config.RegDataFormat)
                .AddWithValue("@defcrossregdataformat", config.CrossRegDataFormat)
                .AddWithValue("@unitids", config.UnitIDs)
            End With

            ' 0 means no slave with this name exists yet. A positive value means it was updated
            ' and its old address rows must be replaced.
            Dim ret As Integer = TN.ExecuteNonQuery()
            If ret = 0 Then
                ' Record does not exist
                TN.CommandText = String.Format("INSERT INTO {0} (sname, bez, port, active, defregdataformat, defcrossregdataformat, unitids) VALUES (@sname, @bez, @port, @active, @defregdataformat, @defcrossregdataformat, @unitids)", "TCONFIGNMODBUSSLAVE")
                ' On this path ret starts at 0, so after the INSERT it is normally 1.
                ret = ret + TN.ExecuteNonQuery()
            Else
                ' Delete old dk addresses
                TN.CommandText = String.Format("DELETE FROM {0} where refsname=@sname", "TCONFIGNMODBUSSLAVEDKADDR")
                ' Old addresses are removed before the loop below inserts the current ones.
                ' Without this delete, each save would add duplicate address rows.
                ret = ret + TN.ExecuteNonQuery()

            End If
            ' Worked example: an existing slave with 3 stored addresses and 2 new ones gives 1
            ' (update) + 3 (deleted) + 2 (inserted) = 6. A new slave with 2 addresses gives 1 + 2
            ' = 3.
            recs = recs + ret

            ' Write DKs addresses
            For Each dkaddr In config.DKAddrs
                ' Each address is inserted with its own command text and freshly cleared
                ' parameters. The @sname parameter from above is gone after this, but it is no
                ' longer needed.
                TN.CommandText = String.Format("INSERT INTO {0} (refsname, dk, functype, regdataformat, crossregdataformat, unitid, datatype, startaddr, points, faktor) VALUES (@refsname, @dk, @functype, @regdataformat, @crossregdataformat, @unitid, @datatype, @startaddr, @points, @faktor)", "TCONFIGNMODBUSSLAVEDKADDR")
                With TN.Parameters
                    .Clear()
                    ' The child row's key comes from the address's own RefSName, not from
                    ' config.SName. Only rows whose refsname equals the slave's sname are deleted
                    ' by the next save, so the two must match.
                    .AddWithValue("@refsname", dkaddr.RefSName)
                    .AddWithValue("@dk", dkaddr.DKName)
                    .AddWithValue("@functype", dkaddr.FuncType)
                    .AddWithValue("@regdataformat", dkaddr.RegDataFormat)
                    .AddWithValue("@crossregdataformat", dkaddr.CrossRegDataFormat)
                    .AddWithValue("@unitid", dkaddr.UnitID)
                    .AddWithValue("@datatype", dkaddr.DataType)
                    .AddWithValue("@startaddr", dkaddr.StartAddress)
                    .AddWithValue("@points", dkaddr.NumberOfPoints)
                    .AddWithValue("@faktor", dkaddr.Faktor)
                End With
                recs = recs + TN.ExecuteNonQuery()
            Next
            ' With no addresses the loop adds nothing and recs is just the update or insert count
            ' plus any deleted rows.
            Return recs

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1

        Finally
            ReleaseSqliteObjects(TN.Connection, TN, Nothing)

        End Try


    End Function

    ''' <summary>
    ''' Write master properties to DB
    ''' </summary>
    Public Overrides Function schreibeConfigNModBusMaster(ByVal Config As clsConfigNModBusMaster) As Integer
        ' Same upsert-and-replace scheme as the slave writer, but with two child tables, read
        ' addresses and write addresses.
        Dim TN As New SqliteCommand
        Dim recs As Integer = 0

        Try

            TN.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            ' Unlike the slave UPDATE, sname is not in the SET list. It appears only in the WHERE
            ' clause as the key.
            TN.CommandText = String.Format("UPDATE {0} SET bez=@bez, ip=@ip, port=@port, active=@active, defregdataformat=@defregdataformat, defcrossregdataformat=@defcrossregdataformat, defslaveid=@defslaveid, interval=@interval where sname=@sname", "TCONFIGNMODBUSMASTER")
            With TN.Parameters
                .Clear()
                .AddWithValue("@sname", Config.SName)
                .AddWithValue("@bez", Config.Bez)
                ' A Nothing IP address is stored as an empty string instead of being passed as a
                ' null parameter value.
                .AddWithValue("@ip", If(Config.IPadresse, ""))
                .AddWithValue("@port", Config.Port)
                .AddWithValue("@active", Config.Aktiv)
                .AddWithValue("@defregdataformat", Config.RegDataFormat)
                .AddWithValue("@defcrossregdataformat", Config.CrossRegDataFormat)
                .AddWithValue("@defslaveid", Config.SlaveId)
                .AddWithValue("@interval", Config.Interval)
            End With

            ' 0 rows updated means this master is new, so it is inserted. Otherwise both address
            ' tables are cleared for this sname before the loops re-insert them.
            Dim ret As Integer = TN.ExecuteNonQuery()
            If ret = 0 Then
                ' Record does not exist
                TN.CommandText = String.Format("INSERT INTO {0} (sname, bez, ip, port, active, defregdataformat, defcrossregdataformat, defslaveid, interval) VALUES (@sname, @bez, @ip, @port, @active, @defregdataformat, @defcrossregdataformat, @defslaveid, @interval)", "TCONFIGNMODBUSMASTER")
                ret = ret + TN.ExecuteNonQuery()
            Else
                ' Delete old read addresses
                TN.CommandText = String.Format("DELETE FROM {0} where refsname=@sname", "TCONFIGNMODBUSMASTERREADADDR")
                ' Both child tables are cleared before inserting, so the stored read and write
                ' lists end up exactly matching Config.ReadAddrs and Config.WriteAddrs.
                ret = ret + TN.ExecuteNonQuery()
                ' Delete old write addresses
                TN.CommandText = String.Format("DELETE FROM {0} where refsname=@sname", "TCONFIGNMODBUSMASTERWRITEADDR")
                ret = ret + TN.ExecuteNonQuery()
            End If
            ' Example: an existing master with 4 old read and 1 old write addresses, saved with 2
            ' read and 1 write, gives 1 + 4 + 1 + 2 + 1 = 9.
            recs = recs + ret

            ' Write Read addresses of master 
            For Each raddr In Config.ReadAddrs
                ' The DKNames property goes into the dk column. SlaveId and Cyclesinterval are
                ' stored alongside the other register settings.
                TN.CommandText = String.Format("INSERT INTO {0} (refsname, dk, functype, regdataformat, crossregdataformat, slaveid, datatype, startaddr, points, faktor, cyclesinterval) VALUES (@refsname, @dk, @functype, @regdataformat, @crossregdataformat, @slaveid, @datatype, @startaddr, @points, @faktor, @cyclesinterval)", "TCONFIGNMODBUSMASTERREADADDR")
                With TN.Parameters
                    .Clear()
                    .AddWithValue("@refsname", raddr.RefSName)
                    .AddWithValue("@dk", raddr.DKNames)
                    .AddWithValue("@functype", raddr.FuncType)
                    .AddWithValue("@regdataformat", raddr.RegDataFormat)
                    .AddWithValue("@crossregdataformat", raddr.CrossRegDataFormat)
                    .AddWithValue("@slaveid", raddr.SlaveId)
                    .AddWithValue("@datatype", raddr.DataType)
                    .AddWithValue("@startaddr", raddr.StartAddress)
                    .AddWithValue("@points", raddr.NumberOfPoints)
                    .AddWithValue("@faktor", raddr.Faktor)
                    .AddWithValue("@cyclesinterval", raddr.Cyclesinterval)
                End With
                recs = recs + TN.ExecuteNonQuery()
            Next

            ' Write Write address properties to DB
            For Each waddr In Config.WriteAddrs
                ' Here the placeholder is named @crossdataformat instead of @crossregdataformat.
                ' It matches the parameter added below, so the value still goes to the
                ' crossregdataformat column.
                TN.CommandText = String.Format("INSERT INTO {0} (refsname, dk, functype, regdataformat, crossregdataformat, slaveid, datatype, startaddr, points, faktor, cyclesinterval) VALUES (@refsname, @dk, @functype, @regdataformat, @crossdataformat, @slaveid, @datatype, @startaddr, @points, @faktor, @cyclesinterval)", "TCONFIGNMODBUSMASTERWRITEADDR")
                With TN.Parameters
                    .Clear()
                    .AddWithValue("@refsname", waddr.RefSName)
                    .AddWithValue("@dk", waddr.DKNames)
                    .AddWithValue("@functype", waddr.FuncType)
                    .AddWithValue("@regdataformat", waddr.RegDataFormat)
                    .AddWithValue("@crossdataformat", waddr.CrossRegDataFormat)
                    .AddWithValue("@slaveid", waddr.SlaveId)
                    .AddWithValue("@datatype", waddr.DataType)
                    .AddWithValue("@startaddr", waddr.StartAddress)
                    .AddWithValue("@points", waddr.NumberOfPoints)
                    .AddWithValue("@faktor", waddr.Faktor)
                    .AddWithValue("@cyclesinterval", waddr.Cyclesinterval)
                End With
                recs = recs + TN.ExecuteNonQuery()
            Next
            ' An exception in any loop iteration skips the remaining inserts and returns -1.
            ' Statements that already ran are not undone here.
            Return recs

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1

        Finally
            ReleaseSqliteObjects(TN.Connection, TN, Nothing)

        End Try


    End Function

    ''' <summary>
    ''' Loads Master properties
    ''' </summary>
    ''' <param name="_onlyActive">Set True to get only active masters</param>
    Public Overrides Function readConfigModBusMaster(Optional _onlyActive As Boolean = False) As ObservableCollection(Of clsConfigNModBusMaster)
        ' Masters collected so far; returned even when an exception cuts the read short.
        Dim ret As New ObservableCollection(Of clsConfigNModBusMaster)
        Dim TN_Master As New SqliteCommand
        Dim SQLReader_Master As SqliteDataReader = Nothing

        Try

            ' With _onlyActive, only rows whose active column equals 1 are returned. Otherwise
            ' every master row is read.
            If _onlyActive Then
                TN_Master.CommandText = String.Format("SELECT * FROM {0} where active=1", "TCONFIGNMODBUSMASTER")
            Else
                TN_Master.CommandText = String.Format("SELECT * FROM {0}", "TCONFIGNMODBUSMASTER")
            End If
            TN_Master.Parameters.Clear()

            TN_Master.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            SQLReader_Master = TN_Master.ExecuteReader()

            Dim NewMaster As clsConfigNModBusMaster
            Dim readaddrlist As List(Of clsConfigNModBusReadAddr)
            Dim writeaddrlist As List(Of clsConfigNModBusWriteAddr)

            ' Each master is filled from its row, and its read and write address lists are then
            ' loaded by sname while this reader is still open.
            While SQLReader_Master.Read
                NewMaster = New clsConfigNModBusMaster
                If Not IsDBNull(SQLReader_Master("sname")) Then NewMaster.SName = SQLReader_Master("sname").ToString
                If Not IsDBNull(SQLReader_Master("bez")) Then NewMaster.Bez = SQLReader_Master("bez").ToString
                If Not IsDBNull(SQLReader_Master("ip")) Then NewMaster.IPadresse = SQLReader_Master("ip").ToString
                If Not IsDBNull(SQLReader_Master("port")) Then NewMaster.Port = CInt(SQLReader_Master("port"))
                ' The active column is read as an integer and assigned to Aktiv, the same property
                ' the writer stores in that column.
                If Not IsDBNull(SQLReader_Master("active")) Then NewMaster.Aktiv = CInt(SQLReader_Master("active"))
                If Not IsDBNull(SQLReader_Master("interval")) Then NewMaster.Interval = CInt(SQLReader_Master("interval"))
                If Not IsDBNull(SQLReader_Master("defslaveid")) Then NewMaster.SlaveId = CInt(SQLReader_Master("defslaveid"))
                If Not IsDBNull(SQLReader_Master("defregdataformat")) Then
                    ' Both default formats are stored as integers and cast to ModbusDataFormat. A
                    ' NULL leaves the property's initial value in place.
                    NewMaster.RegDataFormat = CType(Convert.ToInt32(SQLReader_Master("defregdataformat")), ModbusDataFormat)
                End If
                If Not IsDBNull(SQLReader_Master("defcrossregdataformat")) Then
                    NewMaster.CrossRegDataFormat = CType(Convert.ToInt32(SQLReader_Master("defcrossregdataformat")), ModbusDataFormat)
                End If

                ' Readaddressen einlesen
                readaddrlist = ReadMasterReadAddresses(NewMaster.SName)
                ' Addresses are added to the master's existing ReadAddrs collection rather than
                ' replacing it, so the result is that collection's initial contents followed by
                ' the loaded rows.
                For Each raddr In readaddrlist
                    NewMaster.ReadAddrs.Add(raddr)
                Next

                ' Writeaddressen einlesen
                writeaddrlist = ReadMasterWriteAddresses(NewMaster.SName)
                For Each waddr In writeaddrlist
                    NewMaster.WriteAddrs.Add(waddr)
                Next
                ret.Add(NewMaster)
            End While

        Catch ex As Exception
            ' A failure while loading any master or its addresses stops the loop, so later masters
            ' are missing from the returned list.
            LogError(ex, True, False)

        Finally
            ReleaseSqliteObjects(TN_Master.Connection, TN_Master, SQLReader_Master)

        End Try

        Return ret

    End Function

End Class
