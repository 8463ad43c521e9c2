' Reads and writes formula definitions and KNX net, read and write point settings in the SQLite
' config database. Every method opens a new connection through GetNewSqliteConnection with
' DBConnectionType.Config and runs one or two statements. In Finally it hands the connection, the
' command and any reader to a release helper, so no connection is kept between calls. Formula text
' is stored encrypted: LoadFormeln decrypts it with FullInitInfo.CryptPW, and both formula write
' methods encrypt it with the same password, so these calls must keep matching parameters. On
' error, readers log the exception and return the rows collected so far; writers and deleters log
' it and return -1.
Imports System.Collections.ObjectModel
Imports Microsoft.Data.Sqlite
Imports SiMon_Classes
Imports GarroDor.DB
Imports SIMON

Partial Public Class SQLDBHandlingSQLite
    Inherits SIMON.SQLDBHandlingBase

    Public Overrides Function LoadFormeln(Optional Upload As Boolean = False) As ObservableCollection(Of clsFormel)
        Dim nList As New ObservableCollection(Of clsFormel)

        Dim cmd As New SqliteCommand
        Dim r As SqliteDataReader = Nothing

        Try
            ' The table name is formatted into the SQL text rather than bound, because SQLite
            ' parameters can only stand for values, not table names.
            cmd.CommandText = String.Format("SELECT * FROM {0} ORDER BY bez", FormulaTables.Config)
            cmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            cmd.Parameters.Clear()

            r = cmd.ExecuteReader()

            While r.Read

                ' ID is converted without a DBNull check, so every stored row must carry an ID.
                ' The other columns are optional and keep the clsFormel defaults when they are
                ' NULL.
                Dim DataRow As New clsFormel With {
                    .ID = Convert.ToInt32(r("ID"))
                }

                With DataRow

                    If Not IsDBNull(r("sName")) Then DataRow.sName = r("sName").ToString()
                    If Not IsDBNull(r("bez")) Then DataRow.bez = r("bez").ToString()
                    ' The formel column holds ciphertext. Decrypting with the shared CryptPW gives
                    ' callers the plain formula text that schreibeFormel encrypted on the way in.
                    If Not IsDBNull(r("formel")) Then DataRow.formel = DecryptWithParameters(r("formel").ToString, FullInitInfo.CryptPW, Nothing)
                    If Not IsDBNull(r("IstAktiv")) Then DataRow.IstAktiv = Convert.ToInt32(r("IstAktiv"))

                    nList.Add(DataRow)
                End With

            End While

        Catch ex As Exception
            ' Rows read before the failure stay in nList and are still returned, so a caller
            ' cannot tell a partial list from a complete one.
            LogError(ex, True, False)
        Finally
            ' r is still Nothing here if opening the connection or ExecuteReader threw, so the
            ' release helper is reached with no reader.
            ReleaseSqliteObjects(cmd.Connection, cmd, r)
        End Try

        Return nList

    End Function

    ''' <summary>
    ''' Deletes every formula row whose sName matches. It returns the number of rows removed: 0 when
    ''' nothing matched, -1 on error.
    ''' </summary>
    Public Overrides Function LoescheFormel(sName As String) As Integer

        Dim cmd As New SqliteCommand

        Try
            cmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sName", sName)

            cmd.CommandText = String.Format("DELETE FROM {0} WHERE sName=@sName", FormulaTables.Config)

            ' Returning inside Try still runs Finally, so the row count is taken before the
            ' connection is released.
            Return cmd.ExecuteNonQuery

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSqliteObjects(cmd.Connection, cmd, Nothing)
        End Try

    End Function

    '''Überflüssig !!!
    Public Overrides Function schreibeFormelBySName(Formel As clsFormel) As Integer

        Dim cmd As New SqliteCommand

        Try
            Dim numRows As Integer

            cmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            ' The formula is upserted by sName. The UPDATE runs first; if it touched no row, the
            ' same command object is reused with INSERT text and the parameters already bound.
            cmd.CommandText = String.Format("UPDATE {0} Set bez=@bez, formel=@formel,IstAktiv=@IstAktiv" & _
                                            " where sName=@sName", FormulaTables.Config)

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sName", Formel.sName)
            cmd.Parameters.AddWithValue("@bez", Formel.bez)
            cmd.Parameters.AddWithValue("@formel", EncryptWithParameters(Formel.formel, FullInitInfo.CryptPW, Nothing))
            cmd.Parameters.AddWithValue("@IstAktiv", Formel.IstAktiv)

            numRows = cmd.NullsAsDBNull.ExecuteNonQuery()

            ' Example: for an sName not yet stored, the UPDATE returns 0, so the INSERT adds the
            ' row and 1 is returned. If the sName exists twice, the UPDATE returns 2 and no insert
            ' happens.
            If numRows = 0 Then
                cmd.CommandText = String.Format("INSERT INTO {0} (sName,bez,formel,IstAktiv)" & _
                                                " VALUES (@sName,@bez,@formel,@IstAktiv)", FormulaTables.Config)
                numRows = cmd.NullsAsDBNull.ExecuteNonQuery()
            End If

            Return numRows

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSqliteObjects(cmd.Connection, cmd, Nothing)
        End Try

    End Function

    Public Overrides Function schreibeFormel(Formel As clsFormel) As Integer

        Dim cmd As New SqliteCommand

        Try

            cmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            ' Formel.ID decides the branch: an ID of 0 or below means the formula has never been
            ' stored and takes the insert path.
            If Formel.ID <= 0 Then
                ' A leading "!" marks a formula that also gets a string-typed clsDataKonfig entry
                ' with the same sName and bez. The "!" is removed from the caller's object first,
                ' so "!Sum" is stored as "Sum" in both places.
                If Formel.sName.StartsWith("!"c) Then
                    Formel.sName = Formel.sName.Remove(0, 1)
                    'Formel direkt in TDATAKONFIG eintragen mit DataKonfigTyp Formel
                    WriteDataKonfigs(GetDKWriteInput(enumDKWriteType.upsertWithoutLastValues),
                                     (New clsDataKonfig With {.sName = Formel.sName, .bez = Formel.bez, .valuetyp = clsDataKonfig.DataKonfigTyp._String}).ToList)
                End If

                ' The RETURNING clause makes the INSERT hand back the new row's ID, which
                ' ExecuteScalar reads further down.
                cmd.CommandText = String.Format("INSERT INTO {0} (sName,bez,formel,IstAktiv)" & _
                                                " VALUES (@sName,@bez,@formel,@IstAktiv) returning ID", FormulaTables.Config)
            Else
                ' The update matches on sName, not on ID, so the ID only selects the branch. If
                ' sName was changed on a stored formula, no row matches and 0 is returned.
                cmd.CommandText = String.Format("UPDATE {0} SET bez=@bez, formel=@formel,IstAktiv=@IstAktiv" & _
                                                " where sName=@sName", FormulaTables.Config)
            End If
            ' Parameters are bound after the SQL text is chosen. Both statements use the same four
            ' names, so one set of bindings serves either branch.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sName", Formel.sName)
            cmd.Parameters.AddWithValue("@bez", Formel.bez)
            cmd.Parameters.AddWithValue("@formel", EncryptWithParameters(Formel.formel, FullInitInfo.CryptPW, Nothing))
            cmd.Parameters.AddWithValue("@IstAktiv", Formel.IstAktiv)

            If Formel.ID <= 0 Then
                ' The new key is written back into the caller's Formel, so a later call with the
                ' same object takes the update branch. The method reports 1 when a positive ID
                ' came back and 0 otherwise.
                Dim ret = Convert.ToInt64(cmd.ExecuteScalar)
                Formel.ID = ret
                Return If(ret > 0, 1, 0)
            Else
                Return cmd.ExecuteNonQuery
            End If

        Catch ex As Exception
            ' On failure of the INSERT, Formel.ID keeps its old value of 0 or below, and -1 is
            ' returned.
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSqliteObjects(cmd.Connection, cmd, Nothing)
        End Try

    End Function

    Public Overrides Function readConfigKNXNETfromDB(Optional _onlyActive As Boolean = False) As ObservableCollection(Of clsConfigKNXNet)


        Dim nList As New ObservableCollection(Of clsConfigKNXNet)

        Dim cmd As New SqliteCommand
        Dim r As SqliteDataReader = Nothing

        Try
            ' With _onlyActive, only nets with interval > 0 are read. Rows with an interval of 0,
            ' below 0 or NULL are left out, since NULL > 0 is not true in SQL.
            If _onlyActive Then
                cmd.CommandText = String.Format("SELECT * FROM {0} WHERE interval>0", KNXTables.Net
                                           )
            Else
                cmd.CommandText = String.Format("SELECT * FROM {0}", KNXTables.Net
                                           )
            End If

            cmd.Parameters.Clear()
            cmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            r = cmd.ExecuteReader()

            While r.Read

                Dim DataRow As New clsConfigKNXNet()

                With DataRow
                    If Not IsDBNull(r("sname")) Then DataRow.sname = r("sname").ToString()
                    If Not IsDBNull(r("ip")) Then DataRow.ip = r("ip").ToString()
                    If Not IsDBNull(r("port")) Then DataRow.port = CInt(r("port"))
                    ' The stored number is cast to the clsConfigKNXNet.KNXipTyp enum; it is
                    ' written back as that enum's value by writeConfigKNXNETtoDB.
                    If Not IsDBNull(r("ipTyp")) Then DataRow.ipTyp = CType(r("ipTyp"), clsConfigKNXNet.KNXipTyp)
                    If Not IsDBNull(r("interval")) Then DataRow.interval = CInt(r("interval"))

                    nList.Add(DataRow)
                End With

            End While

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSqliteObjects(cmd.Connection, cmd, r)
        End Try

        Return nList

    End Function

    ''' <summary>
    ''' Loads every row of KNXTables.Read. Unlike the write list it also maps doRequest, which
    ''' writeConfigKNXReadtoDB stores.
    ''' </summary>
    Public Overrides Function readConfigKNXrfromDB() As ObservableCollection(Of clsConfigKNXData)

        Dim nList As New ObservableCollection(Of clsConfigKNXData)

        Dim cmd As New SqliteCommand
        Dim r As SqliteDataReader = Nothing

        Try
            cmd.CommandText = String.Format("SELECT * FROM {0}", KNXTables.Read
                                           )
            cmd.Parameters.Clear()
            cmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            r = cmd.ExecuteReader()

            While r.Read

                Dim DataRow As New clsConfigKNXData()

                With DataRow
                    If Not IsDBNull(r("refNet")) Then DataRow.refNet = r("refNet").ToString()
                    If Not IsDBNull(r("refDK")) Then DataRow.refDK = r("refDK").ToString()
                    If Not IsDBNull(r("address")) Then DataRow.address = r("address").ToString()
                    If Not IsDBNull(r("KNXTyp")) Then DataRow.KNXTyp = r("KNXTyp").ToString
                    If Not IsDBNull(r("doRequest")) Then DataRow.doRequest = CInt(r("doRequest"))

                    nList.Add(DataRow)
                End With

            End While

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSqliteObjects(cmd.Connection, cmd, r)
        End Try

        Return nList

    End Function

    ''' <summary>
    ''' Uses the same mapping as readConfigKNXrfromDB but reads from KNXTables.Write. There is no
    ''' doRequest column here, so that field keeps its default.
    ''' </summary>
    Public Overrides Function readConfigKNXwfromDB() As ObservableCollection(Of clsConfigKNXData)

        Dim nList As New ObservableCollection(Of clsConfigKNXData)

        Dim cmd As New SqliteCommand
        Dim r As SqliteDataReader = Nothing

        Try
            cmd.CommandText = String.Format("SELECT * FROM {0}", KNXTables.Write
                                           )
            cmd.Parameters.Clear()
            cmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            r = cmd.ExecuteReader()

            While r.Read

                Dim DataRow As New clsConfigKNXData()

                With DataRow
                    If Not IsDBNull(r("refNet")) Then DataRow.refNet = r("refNet").ToString()
                    If Not IsDBNull(r("refDK")) Then DataRow.refDK = r("refDK").ToString()
                    If Not IsDBNull(r("address")) Then DataRow.address = r("address").ToString()
                    If Not IsDBNull(r("KNXTyp")) Then DataRow.KNXTyp = r("KNXTyp").ToString

                    nList.Add(DataRow)
                End With

            End While

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSqliteObjects(cmd.Connection, cmd, r)
        End Try

        Return nList

    End Function

    Public Overrides Function writeConfigKNXNETtoDB(knxNet As clsConfigKNXNet) As Integer

        Dim cmd As New SqliteCommand

        Try
            Dim numRows As Integer

            cmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            ' The net is upserted by SNAME. The SET clause writes SNAME back to the value it
            ' matched on, so a net cannot be renamed here: an edited name misses the UPDATE and
            ' inserts a second row, leaving the old one in place.
            cmd.CommandText = String.Format("UPDATE {0} SET SNAME=@sname, IP=@ip, PORT=@port, IPTYP=@iptyp, INTERVAL=@interval " &
                                            " where SNAME=@sname", KNXTables.Net)

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sname", knxNet.sname)
            cmd.Parameters.AddWithValue("@ip", knxNet.ip)
            cmd.Parameters.AddWithValue("@port", knxNet.port)
            cmd.Parameters.AddWithValue("@iptyp", knxNet.ipTyp)
            cmd.Parameters.AddWithValue("@interval", knxNet.interval)

            numRows = cmd.ExecuteNonQuery()

            ' Example: saving a new net "Main" updates 0 rows, then the INSERT returns 1. Saving
            ' it again changes IP, PORT, IPTYP and INTERVAL in place and returns 1 without
            ' inserting.
            If numRows = 0 Then
                cmd.CommandText = String.Format("INSERT INTO {0} (SNAME, IP, PORT, IPTYP, INTERVAL)" &
                                                " VALUES (@sname, @ip, @port, @iptyp, @interval)", KNXTables.Net)

                numRows = cmd.ExecuteNonQuery()
            End If

            Return numRows

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSqliteObjects(cmd.Connection, cmd, Nothing)
        End Try

    End Function

    Public Overrides Function writeConfigKNXReadtoDB(knxRead As clsConfigKNXData) As Integer

        Dim cmd As New SqliteCommand

        Try
            Dim numRows As Integer

            cmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            ' A read point is keyed by the pair refNet and refDK. Changing ADDRESS, KNXTYP or
            ' DOREQUEST updates the row in place, while changing either key inserts a new row.
            cmd.CommandText = String.Format("UPDATE {0} SET REFNET=@refnet, ADDRESS=@address, KNXTYP=@knxtyp, REFDK=@refdk, DOREQUEST=@dorequest" &
                                            " where REFNET=@refnet and REFDK=@refdk", KNXTables.Read)

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@refnet", knxRead.refNet)
            cmd.Parameters.AddWithValue("@address", knxRead.address)
            cmd.Parameters.AddWithValue("@knxtyp", knxRead.KNXTyp)
            cmd.Parameters.AddWithValue("@refdk", knxRead.refDK)
            cmd.Parameters.AddWithValue("@dorequest", knxRead.doRequest)

            ' The INSERT runs only when no row has this refNet and refDK, so repeated saves of the
            ' same pair never create duplicates through this method.
            numRows = cmd.ExecuteNonQuery()

            If numRows = 0 Then
                cmd.CommandText = String.Format("INSERT INTO {0} (REFNET, ADDRESS, KNXTYP, REFDK, DOREQUEST)" &
                                                " VALUES (@refnet, @address, @knxtyp, @refdk, @dorequest)", KNXTables.Read)

                numRows = cmd.ExecuteNonQuery()
            End If

            Return numRows

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSqliteObjects(cmd.Connection, cmd, Nothing)
        End Try

    End Function

    Public Overrides Function writeConfigKNXWritetoDB(knxWrite As clsConfigKNXData) As Integer

        Dim cmd As New SqliteCommand

        Try
            Dim numRows As Integer

            cmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            ' This follows the same keyed upsert as writeConfigKNXReadtoDB, but on KNXTables.Write
            ' and without a DOREQUEST column.
            cmd.CommandText = String.Format("UPDATE {0} SET REFNET=@refnet, ADDRESS=@address, KNXTYP=@knxtyp, REFDK=@refdk" &
                                            " where REFNET=@refnet and REFDK=@refdk", KNXTables.Write)

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@refnet", knxWrite.refNet)
            cmd.Parameters.AddWithValue("@address", knxWrite.address)
            cmd.Parameters.AddWithValue("@knxtyp", knxWrite.KNXTyp)
            cmd.Parameters.AddWithValue("@refdk", knxWrite.refDK)

            numRows = cmd.ExecuteNonQuery()

            If numRows = 0 Then
                cmd.CommandText = String.Format("INSERT INTO {0} (REFNET, ADDRESS, KNXTYP, REFDK)" &
                                                " VALUES (@refnet, @address, @knxtyp, @refdk)", KNXTables.Write)

                ' This reuses the four bound parameters from the UPDATE. The row count from the
                ' INSERT becomes the result, so 1 means a new write point was added.
                numRows = cmd.ExecuteNonQuery()
            End If

            Return numRows

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSqliteObjects(cmd.Connection, cmd, Nothing)
        End Try

    End Function

    Public Overrides Function DeleteSingleConfigKNXNetFromDB(knxnet As clsConfigKNXNet) As Integer

        Dim cmd As New SqliteCommand

        Try

            ' Deletes by SNAME only. Read and write points whose refNet names this net are not
            ' touched by this method.
            cmd.CommandText = String.Format("DELETE FROM {0} WHERE SNAME = @sname", KNXTables.Net)
            cmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sname", knxnet.sname)

            ' Returns the number of nets removed, 0 if the name was not stored.
            Return cmd.ExecuteNonQuery

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseDBObjects(cmd.Connection, cmd, Nothing)
        End Try

    End Function

    Public Overrides Function DeleteSingleConfigKNXReadFromDB(knxRead As clsConfigKNXData) As Integer

        Dim cmd As New SqliteCommand

        Try

            ' Removes the read data point of this refNet and refDK, the key used when writing.
            cmd.CommandText = String.Format("DELETE FROM {0} WHERE REFNET = @refnet AND REFDK = @refdk", KNXTables.Read)
            cmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@refnet", knxRead.refNet)
            cmd.Parameters.AddWithValue("@refdk", knxRead.refDK)

            ' Returns the number of matching read points removed, 0 when the pair is not stored
            ' and -1 on error.
            Return cmd.ExecuteNonQuery

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseDBObjects(cmd.Connection, cmd, Nothing)
        End Try

    End Function

    Public Overrides Function DeleteSingleConfigKNXWriteFromDB(knxWrite As clsConfigKNXData) As Integer

        Dim cmd As New SqliteCommand

        Try

            ' Removes the write data point of this refNet and refDK.
            cmd.CommandText = String.Format("DELETE FROM {0} WHERE REFNET = @refnet AND REFDK = @refdk", KNXTables.Write)
            cmd.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@refnet", knxWrite.refNet)
            cmd.Parameters.AddWithValue("@refdk", knxWrite.refDK)

            ' Returns the number of matching write points removed. Deleting a pair that is not
            ' stored is not an error and gives 0.
            Return cmd.ExecuteNonQuery

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseDBObjects(cmd.Connection, cmd, Nothing)
        End Try

    End Function

End Class
