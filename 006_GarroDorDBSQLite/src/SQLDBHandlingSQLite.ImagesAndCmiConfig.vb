' Stores and loads configuration records in the Config SQLite database: Beckhoff instances with
' their read and write blocks, images, CMI CGI settings and UDP CMI read/write mappings. Each
' method opens its own connection through GetNewSqliteConnection and runs one or a few statements
' on a single SqliteCommand. It then releases the connection, command and any reader in a Finally
' block, so no connection is shared between calls. Write methods return the affected row count, or
' -1 after logging an exception. Loaders log failures instead of throwing. Several writers try an
' UPDATE first and fall back to an INSERT when no row matched, giving upsert behaviour keyed by a
' name or ID column.
Imports System.Collections.ObjectModel
Imports Microsoft.Data.Sqlite
Imports Microsoft.Extensions.DependencyInjection
Imports SiMon_Classes

Partial Public Class SQLDBHandlingSQLite
    Inherits SiMon.SQLDBHandlingBase
    ''' <summary>
    ''' Deletes the instance row matched by sName, then its read and write blocks matched on
    ''' REFSNAME, and sums every affected row. Example: 1 instance row, 3 read blocks and 2 write
    ''' blocks give 6. Returns 0 without touching the block tables when the instance row is absent,
    ''' and -1 on an exception.
    ''' </summary>
    Public Overrides Function DeleteSingleConfigBeckhoffFromDB(beckhoffInstance As clsConfigBeckhoffNet) As Integer
        Dim sql As New SqliteCommand
        Dim aktRows As Integer
        Dim gesRows As Integer = 0

        Try
            sql.CommandText = String.Format("Delete FROM {0} WHERE SNAME = @sname",
                                            "TConfigBeckhoffInstances")
            ' The one connection is opened here and reused for all three DELETE statements. The
            ' Finally block releases it with ReleaseDBObjects.
            sql.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            sql.Parameters.Clear()
            sql.Parameters.AddWithValue("@sname", beckhoffInstance.sName)

            aktRows = sql.ExecuteNonQuery
            ' The early return skips the block tables when no instance row matched. The Finally
            ' block still runs and releases the connection.
            If aktRows = 0 Then
                Return 0 'nicht gefunden
            Else
                gesRows = gesRows + aktRows
            End If

            ' The block tables are only touched when the passed object lists blocks. The in-memory
            ' collections, not the database, decide which child tables get a DELETE.
            If beckhoffInstance.ReadBlock.Count > 0 Then
                sql.CommandText = String.Format("Delete FROM {0} WHERE REFSNAME = @refsname",
                                                "TConfigBeckhoffRBlocks")
                ' Parameters are cleared because the same command is reused. Otherwise @sname from
                ' the previous statement would still be bound.
                sql.Parameters.Clear()
                sql.Parameters.AddWithValue("@refsname", beckhoffInstance.sName)
                aktRows = sql.ExecuteNonQuery
                If aktRows = 0 Then
                    ' Zero deleted blocks is only logged as a warning, not treated as a failure.
                    ' The earlier instance delete still counts in the total.
                    LogInfo(String.Format("WARNING: There were no readblocks found to delete while deleting BeckhoffInstance: {0}.", beckhoffInstance.sName), True, False)
                End If
                gesRows = gesRows + aktRows
            End If

            If beckhoffInstance.WriteBlock.Count > 0 Then
                sql.CommandText = String.Format("Delete FROM {0} WHERE REFSNAME = @refsname",
                                                "TConfigBeckhoffWBlocks")
                sql.Parameters.Clear()
                sql.Parameters.AddWithValue("@refsname", beckhoffInstance.sName)
                aktRows = sql.ExecuteNonQuery
                If aktRows = 0 Then
                    LogInfo(String.Format("WARNING: While deleting BeckhoffInstance: {0}, were no writeblocks found to delete.", beckhoffInstance.sName), True, False)
                End If
                gesRows = gesRows + aktRows
            End If

            Return gesRows
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseDBObjects(sql.Connection, sql, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new image when ID is 0, otherwise updates the row with that ID. If the update
    ''' matches nothing, the row is inserted again with the same explicit ID, so the image keeps its
    ''' key. Returns affected rows, or -1 on an exception.
    ''' </summary>
    Public Overrides Function schreibeBild(Bild As clsBilder) As Integer
        Dim daTbildlist As New SqliteCommand
        Dim aktrows As Integer

        aktrows = 0
        Try
            daTbildlist.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            If Bild.ID = 0 Then 'new Image
                daTbildlist.CommandText = String.Format("INSERT INTO {0} (pfad,orgname,binarydata) VALUES (@pfad,@orgname,@binary)",
                                                    "TBILDER")
            Else
                daTbildlist.CommandText = String.Format("UPDATE {0} SET pfad=@pfad, orgname=@orgname, binarydata=@binary where ID=@ID",
                                               "TBILDER")
            End If

            daTbildlist.Parameters.Clear()
            daTbildlist.Parameters.AddWithValue("@pfad", Bild.pfad)
            daTbildlist.Parameters.AddWithValue("@orgname", Bild.Orgname)
            daTbildlist.Parameters.AddWithValue("@binary", Bild.Binary)
            ' The insert path returns before @ID is bound, because the first INSERT statement has
            ' no @ID placeholder.
            If Bild.ID = 0 Then 'insert
                Return daTbildlist.ExecuteNonQuery()
            End If

            daTbildlist.Parameters.AddWithValue("@ID", Bild.ID)
            aktrows = daTbildlist.ExecuteNonQuery
            ' Example: Bild.ID = 7 with no row 7 in TBILDER. The UPDATE affects 0 rows, this
            ' INSERT stores the image under ID 7, and the method returns 1.
            If aktrows = 0 Then 'than insert
                'wahrscheinlich noch nicht vorhanden (already deleted!!)
                daTbildlist.CommandText = String.Format("INSERT INTO {0} (pfad,orgname,binarydata,ID) VALUES (@pfad,@orgname,@binary,@ID)",
                                                 "TBILDER")
                ' Reuses the parameters already bound, including @ID, so only the command text
                ' changes for the fallback insert.
                aktrows = daTbildlist.ExecuteNonQuery()

            End If
            Return aktrows

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSqliteObjects(daTbildlist.Connection, daTbildlist, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Returns the number of deleted rows: 0 when no image has that ID, -1 after a logged
    ''' exception.
    ''' </summary>
    Public Overrides Function DeleteBildByID(ID As Long) As Integer
        Dim daTbildlist As New SqliteCommand
        Dim aktrows As Integer

        Try
            daTbildlist.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            daTbildlist.CommandText = String.Format("DELETE FROM {0} WHERE ID=@ID",
                                                "TBILDER")
            daTbildlist.Parameters.Clear()
            daTbildlist.Parameters.AddWithValue("@ID", ID)

            aktrows = daTbildlist.ExecuteNonQuery()
            Return aktrows

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSqliteObjects(daTbildlist.Connection, daTbildlist, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Reads all images sorted by pfad. The binarydata column is only selected and copied when
    ''' withBinary is True, which keeps plain list loads free of blob data.
    ''' </summary>
    Public Overrides Function LoadBilder(Optional Upload As Boolean = False, Optional withBinary As Boolean = False) As ObservableCollection(Of clsBilder)
        Dim Bilder As New ObservableCollection(Of clsBilder)
        Dim dbCMD As New SqliteCommand
        Dim dbRead As SqliteDataReader = Nothing

        Try
            If withBinary Then
                dbCMD.CommandText = String.Format("SELECT ID,pfad,Orgname,binarydata FROM {0}",
                                                "TBILDER")
            Else
                dbCMD.CommandText = String.Format("SELECT ID,pfad,Orgname FROM {0}",
                                                  "TBILDER")
            End If
            ' ORDER BY is appended after the column list is chosen, so both SELECT variants sort
            ' the same way.
            dbCMD.CommandText = dbCMD.CommandText + " ORDER BY pfad"

            dbCMD.Parameters.Clear()
            dbCMD.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            dbRead = dbCMD.ExecuteReader
            Dim Bild As New clsBilder

            While dbRead.Read
                Dim newBild As New clsBilder
                ' ID is converted without a null check. The text and blob columns are null-checked
                ' and keep the clsBilder defaults when NULL.
                newBild.ID = Convert.ToInt32(dbRead.Item("ID"))
                Bild = newBild
                If Not IsDBNull(dbRead.Item("pfad")) Then Bild.pfad = dbRead.Item("pfad").ToString
                If Not IsDBNull(dbRead.Item("Orgname")) Then Bild.Orgname = dbRead.Item("Orgname").ToString
                If withBinary Then
                    ' binarydata is only read when withBinary is True, because it is absent from
                    ' the SELECT otherwise.
                    If Not IsDBNull(dbRead.Item("binarydata")) Then Bild.Binary = CType(dbRead.Item("binarydata"), Byte())
                End If
                Bilder.Add(Bild)
            End While

        Catch ex As System.Exception
            ' After a logged exception, the images read so far are still returned, since the
            ' collection is returned after the Try block.
            LogError(ex, True, False)
        Finally
            ReleaseSqliteObjects(dbCMD.Connection, dbCMD, dbRead)
        End Try
        Return Bilder
    End Function

    ''' <summary>
    ''' Loads one image including its binary data. Returns Nothing when no row matched or when an
    ''' exception was logged.
    ''' </summary>
    Public Overrides Function LoadBildWithBinaryByID(_id As Long) As clsBilder
        Dim newBild As clsBilder = Nothing
        Dim dbCMD As New SqliteCommand
        Dim dbRead As SqliteDataReader = Nothing

        Try
            dbCMD.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            ' The numeric ID is appended directly to the SQL text rather than bound as a
            ' parameter.
            dbCMD.CommandText = String.Format("SELECT * FROM {0} WHERE id=",
                                                "TBILDER") + _id.ToString
            dbRead = dbCMD.ExecuteReader

            ' If several rows matched, each overwrites newBild, so the last row read is returned.
            While dbRead.Read
                Dim newBild1 As New clsBilder
                newBild1.ID = Convert.ToInt32(dbRead.Item("ID"))
                newBild = newBild1
                If Not IsDBNull(dbRead.Item("pfad")) Then newBild.pfad = dbRead.Item("pfad").ToString
                If Not IsDBNull(dbRead.Item("Orgname")) Then newBild.Orgname = dbRead.Item("Orgname").ToString
                If Not IsDBNull(dbRead.Item("binarydata")) Then newBild.Binary = CType(dbRead.Item("binarydata"), Byte())
            End While

        Catch ex As System.Exception
            LogError(ex, True, False)
        Finally
            ReleaseSqliteObjects(dbCMD.Connection, dbCMD, dbRead)
        End Try
        Return newBild
    End Function

    ''' <summary>
    ''' Upsert keyed by divtag: updates refSName on rows with that divtag, or inserts a new row when
    ''' none matched. If several rows share the divtag, the returned count is the number of rows
    ''' updated.
    ''' </summary>
    Public Overrides Function schreibeConfigCMICGIDATA(Config As clsConfigCMICGIDATA) As Integer
        Dim dbAdapt As New SqliteCommand
        Dim rowCount As Integer

        Try
            dbAdapt.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            dbAdapt.CommandText = String.Format("UPDATE {0} SET refSName=@refSName where divtag=@divtag",
                                                "TCONFIGCMICGIDATA")
            dbAdapt.Parameters.Clear()
            dbAdapt.Parameters.AddWithValue("@refSName", Config.refSName)
            dbAdapt.Parameters.AddWithValue("@divtag", Config.divTag)

            rowCount = dbAdapt.ExecuteNonQuery()
            ' Example: divtag not yet stored, so the UPDATE affects 0 rows, the INSERT adds one,
            ' and 1 is returned.
            If rowCount = 0 Then
                'kein update möglich -> neu einfügen
                dbAdapt.CommandText = String.Format("INSERT INTO  {0} (refSName,  divtag) VALUES (@refSName, @divtag)",
                                                     "TCONFIGCMICGIDATA")
                rowCount = dbAdapt.ExecuteNonQuery()
            End If

            Return rowCount

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSqliteObjects(dbAdapt.Connection, dbAdapt, Nothing)
        End Try


    End Function

    ''' <summary>
    ''' Upsert keyed by bez: updates the connection settings of rows with that bez, or inserts a new
    ''' row when none matched. Returns affected rows, or -1 on an exception.
    ''' </summary>
    Public Overrides Function schreibeConfigCMICGINET(Config As clsConfigCMICGINET) As Integer
        Dim dbAdapt As New SqliteCommand
        Dim rowCount As Integer

        Try
            dbAdapt.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            dbAdapt.CommandText = String.Format("UPDATE {0} SET ip=@ip, cgi=@cgi, username=@username, pass=@pass, interval=@interval where bez=@bez",
                                                "TCONFIGCMICGINET")
            dbAdapt.Parameters.Clear()
            dbAdapt.Parameters.AddWithValue("@ip", Config.ip)
            dbAdapt.Parameters.AddWithValue("@cgi", Config.cgi)
            dbAdapt.Parameters.AddWithValue("@username", Config.username)
            dbAdapt.Parameters.AddWithValue("@pass", Config.pass)
            dbAdapt.Parameters.AddWithValue("@interval", Config.interval)
            dbAdapt.Parameters.AddWithValue("@bez", Config.bez)

            rowCount = dbAdapt.ExecuteNonQuery()
            ' The INSERT reuses all six bound parameters, including @bez, which acted as the key
            ' in the UPDATE.
            If rowCount = 0 Then
                'kein update möglich -> neu einfügen
                dbAdapt.CommandText = String.Format("INSERT INTO {0} (ip,cgi,username,pass,interval,bez) VALUES (@ip,@cgi,@username,@pass,@interval,@bez)",
                                                "TCONFIGCMICGINET")
                rowCount = dbAdapt.ExecuteNonQuery()
            End If

            Return rowCount

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSqliteObjects(dbAdapt.Connection, dbAdapt, Nothing)
        End Try


    End Function

    ''' <summary>
    ''' Routes the object to the write or read table according to table. Any other enum value
    ''' returns 0 without touching the database.
    ''' </summary>
    Public Overrides Function schreibeUDPCMI(UDPCMI As clsConfigUDPCMI, table As clsConfigUDPCMI.CMIReadWrite) As Integer
        Select Case table
            Case clsConfigUDPCMI.CMIReadWrite.write
                Return schreibeUDPCMIWRITE(UDPCMI)
            Case clsConfigUDPCMI.CMIReadWrite.read
                Return schreibeUDPCMIREAD(UDPCMI)

        End Select
        Return 0
    End Function

    ''' <summary>
    ''' Each call inserts a new row into the write table; there is no update path here. Returns
    ''' affected rows, or -1 on an exception.
    ''' </summary>
    Public Overrides Function schreibeUDPCMIWRITE(UDPCMI As clsConfigUDPCMI) As Integer
        Dim dbAdapt As New SqliteCommand
        Dim rowCount As Integer

        Try
            dbAdapt.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            dbAdapt.CommandText = String.Format("INSERT INTO {0} (ip,knoten,pdo,analog_digital,refSName,raw,raw_value,aktiv,faktor) VALUES (@ip,@knoten,@pdo,@analog_digital,@refSName,@raw,@raw_value,@aktiv,@faktor)",
                                                "TCONFIGUDPCMIWRITE")
            dbAdapt.Parameters.Clear()
            dbAdapt.Parameters.AddWithValue("@ip", UDPCMI.ipadresse)
            dbAdapt.Parameters.AddWithValue("@knoten", UDPCMI.knoten)
            dbAdapt.Parameters.AddWithValue("@pdo", UDPCMI.pdo)
            ' The value type is stored as the single letter "a" or "d".
            ' readConfigUDPCMIWRITEfromDB maps it back to the enum.
            Select Case UDPCMI.analogdigital
                Case clsConfigUDPCMI.CMIvalueType.analog
                    dbAdapt.Parameters.AddWithValue("@analog_digital", "a")
                Case clsConfigUDPCMI.CMIvalueType.digital
                    dbAdapt.Parameters.AddWithValue("@analog_digital", "d")
            End Select

            dbAdapt.Parameters.AddWithValue("@refSName", UDPCMI.refSName)
            dbAdapt.Parameters.AddWithValue("@raw", UDPCMI.raw)
            dbAdapt.Parameters.AddWithValue("@raw_value", UDPCMI.raw_value)
            dbAdapt.Parameters.AddWithValue("@aktiv", UDPCMI.aktiv)
            dbAdapt.Parameters.AddWithValue("@faktor", UDPCMI.Faktor)

            rowCount = dbAdapt.ExecuteNonQuery()

            Return rowCount

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSqliteObjects(dbAdapt.Connection, dbAdapt, Nothing)
        End Try


    End Function

    ''' <summary>
    ''' Inserts into the read table with fewer columns than the write table: raw, raw_value and
    ''' aktiv are not stored. Returns affected rows, or -1 on an exception.
    ''' </summary>
    Public Overrides Function schreibeUDPCMIREAD(UDPCMI As clsConfigUDPCMI) As Integer
        Dim dbAdapt As New SqliteCommand
        Dim rowCount As Integer

        Try
            dbAdapt.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            dbAdapt.CommandText = String.Format("INSERT INTO {0} (ip,knoten,pdo,analog_digital,refSName,faktor) VALUES (@ip,@knoten,@pdo,@analog_digital,@refSName,@faktor)",
                                                "TCONFIGUDPCMIREAD")
            dbAdapt.Parameters.Clear()
            dbAdapt.Parameters.AddWithValue("@ip", UDPCMI.ipadresse)
            dbAdapt.Parameters.AddWithValue("@knoten", UDPCMI.knoten)
            dbAdapt.Parameters.AddWithValue("@pdo", UDPCMI.pdo)
            Select Case UDPCMI.analogdigital
                Case clsConfigUDPCMI.CMIvalueType.analog
                    dbAdapt.Parameters.AddWithValue("@analog_digital", "a")
                Case clsConfigUDPCMI.CMIvalueType.digital
                    dbAdapt.Parameters.AddWithValue("@analog_digital", "d")
            End Select

            dbAdapt.Parameters.AddWithValue("@refSName", UDPCMI.refSName)
            dbAdapt.Parameters.AddWithValue("@faktor", UDPCMI.Faktor)
            rowCount = dbAdapt.ExecuteNonQuery()

            Return rowCount

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSqliteObjects(dbAdapt.Connection, dbAdapt, Nothing)
        End Try


    End Function

    ''' <summary>
    ''' Loads every CGI connection entry. NULL columns leave the clsConfigCMICGINET defaults in
    ''' place. After a logged exception, the entries read so far are returned.
    ''' </summary>
    Public Overrides Function readConfigCMICGINETfromDB() As ObservableCollection(Of clsConfigCMICGINET)
        Dim readConfig As New ObservableCollection(Of clsConfigCMICGINET)
        Dim dbCMD As New SqliteCommand
        Dim dbRead As SqliteDataReader = Nothing

        Try
            dbCMD.CommandText = String.Format("SELECT ID, bez, ip, cgi, username, pass, interval FROM {0}",
                                          "TCONFIGCMICGINET")
            dbCMD.Parameters.Clear()
            dbCMD.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            dbRead = dbCMD.ExecuteReader

            While dbRead.Read
                Dim config As New clsConfigCMICGINET
                ' ID is null-checked here, unlike in the image loaders, so a NULL ID leaves the
                ' default value.
                If Not IsDBNull(dbRead.Item("ID")) Then config.ID = Convert.ToInt32(dbRead.Item("ID"))
                If Not IsDBNull(dbRead.Item("bez")) Then config.bez = dbRead.Item("bez").ToString
                If Not IsDBNull(dbRead.Item("ip")) Then config.ip = dbRead.Item("ip").ToString
                If Not IsDBNull(dbRead.Item("cgi")) Then config.cgi = dbRead.Item("cgi").ToString
                If Not IsDBNull(dbRead.Item("username")) Then config.username = dbRead.Item("username").ToString
                If Not IsDBNull(dbRead.Item("pass")) Then config.pass = dbRead.Item("pass").ToString
                If Not IsDBNull(dbRead.Item("interval")) Then config.interval = Convert.ToInt32(dbRead.Item("interval"))
                readConfig.Add(config)
            End While

        Catch ex As System.Exception
            LogError(ex, True, False)
        Finally
            ReleaseSqliteObjects(dbCMD.Connection, dbCMD, dbRead)
        End Try
        Return readConfig

    End Function

    ''' <summary>
    ''' Loads every row of the write table into clsConfigUDPCMI objects marked as write entries and
    ''' attaches cached data configuration by refSName. Unlike the other loaders, it returns Nothing
    ''' after a logged exception, so callers must handle Nothing.
    ''' </summary>
    Public Overrides Function readConfigUDPCMIWRITEfromDB() As ObservableCollection(Of clsConfigUDPCMI)
        Dim dbRead As SqliteDataReader = Nothing
        Dim conf As clsConfigUDPCMI
        Dim UDPCMIWriteconfigs As New ObservableCollection(Of clsConfigUDPCMI)
        Dim dbCMD As New SqliteCommand

        Try
            ' SELECT * is used, so the column names read below must exist in TCONFIGUDPCMIWRITE.
            dbCMD.CommandText = String.Format("SELECT * FROM {0}", "TCONFIGUDPCMIWRITE")
            dbCMD.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            dbRead = dbCMD.ExecuteReader

            While dbRead.Read
                conf = New clsConfigUDPCMI
                If Not IsDBNull(dbRead.Item("ip")) Then conf.ipadresse = dbRead.Item("ip").ToString
                ' pdo, knoten, raw, raw_value, aktiv and faktor are assigned from Object without
                ' explicit conversion, relying on Visual Basic's implicit conversion to the
                ' property types.
                If Not IsDBNull(dbRead.Item("pdo")) Then conf.pdo = dbRead.Item("pdo")
                If Not IsDBNull(dbRead.Item("knoten")) Then conf.knoten = dbRead.Item("knoten")
                If Not IsDBNull(dbRead.Item("analog_digital")) Then
                    ' Only "a" maps to analog. Any other non-NULL stored value becomes digital.
                    If dbRead.Item("analog_digital").ToString = "a" Then
                        conf.analogdigital = clsConfigUDPCMI.CMIvalueType.analog
                    Else
                        conf.analogdigital = clsConfigUDPCMI.CMIvalueType.digital
                    End If
                End If
                If Not IsDBNull(dbRead.Item("raw")) Then conf.raw = dbRead.Item("raw")
                If Not IsDBNull(dbRead.Item("raw_value")) Then conf.raw_value = dbRead.Item("raw_value")
                If Not IsDBNull(dbRead.Item("aktiv")) Then conf.aktiv = dbRead.Item("aktiv")
                If Not IsDBNull(dbRead.Item("refsName")) Then conf.refSName = dbRead.Item("refsName").ToString
                If Not IsDBNull(dbRead.Item("faktor")) Then conf.Faktor = dbRead.Item("faktor")

                ' Set explicitly because every row of this table is a write entry; the table
                ' itself is not stored in the row.
                conf.ReadOrWrite = clsConfigUDPCMI.CMIReadWrite.write
                ' Fills DataKonfig from the shared _newDataConfigCache keyed by refSName. The
                ' Boolean result of TryGetValue is discarded, so a missing key is not reported.
                _newDataConfigCache.TryGetValue(conf.refSName, conf.DataKonfig)
                UDPCMIWriteconfigs.Add(conf)

            End While


            ' The return sits inside the Try block, so the Finally block releases the reader and
            ' connection after the collection is handed back.
            Return UDPCMIWriteconfigs

        Catch ex As System.Exception
            LogError(ex, True, False)
            Return Nothing
        Finally
            ReleaseSqliteObjects(dbCMD.Connection, dbCMD, dbRead)
        End Try

    End Function

End Class
