' Stores datapoint values in SQLite and maintains export definitions, their linked datakonfig rows
' and inbound filter rows in the config database. The regular-type value write first updates the
' current value in the config table, but only if the new timestamp is not older than the stored
' one. It then adds a history row unless one already exists for that refID and timestamp; the WOL
' variant writes only that history row. Both value writes use connections passed in by the caller.
' Every export and filter method opens its own config connection and releases it in Finally, and
' most writes try an UPDATE first, then INSERT when it changed no rows.
Imports System.Data.Common
Imports SiMon_Classes
Imports System.Collections.ObjectModel
Imports Microsoft.Data.Sqlite



Partial Public Class SQLDBHandlingSQLite
    Inherits SIMON.SQLDBHandlingBase

#Region "Write Calls"

    ''' <summary>Checks the revision table to see if the time stamp has already been used. If not, makes the entry.</summary>
    ''' <param name="myItem">contains any information needed to write the item. Generally applys to variables grouped togeteher for thenrewad</param>
    Friend Function DbDkWriteRevisionSafeForRegularTypes(myItem As SIMON.DbDkWriteArgs,
                                                    connConfig As DbConnection,
                                                    connHistory As DbConnection,
                                                    ByRef GenerateExOutput As Boolean) As Integer
        'Use this, when the transaction wanted by the caller is different  from common implementations
        'this is measured due to high database width and the necessity not a lock wider objects than single datapoints' content
        'aiming to just serialize the use case of multiple value writers

        If myItem.MyDK.valuetyp = clsDataKonfig.DataKonfigTyp._nix Then
            ' The _nix type returns 0 before any SQL is built or a connection is touched.
            Return 0
        End If

        ' Stays at its default and is only set in the Catch, so the final Return gives -99 on
        ' failure; the success path returns from inside the Try.
        Dim ret As Integer

        ' One command serves all three statements, so the parameters added once below are reused
        ' by the later SELECT and INSERT, which refer to the same names.
        Dim cmdUpdate As New SqliteCommand

        Try
            Dim connUse = CType(connHistory, SqliteConnection)
            Dim connUseC = CType(connConfig, SqliteConnection)

            cmdUpdate.Connection = connUseC
            ' The lastvalueupdate<=@Datum guard stops an older value from replacing a newer
            ' current value. Example: stored 10:00, a write stamped 09:59 updates 0 rows, yet the
            ' history step below still runs; a write stamped exactly 10:00 does overwrite.
            cmdUpdate.CommandText = $"UPDATE {DatakonfigTables.Config} set {GetDKDBFieldNameByType(myItem.MyDK.valuetyp)}=@Wert,lastvalueupdate=@Datum " &
                                    "WHERE ID=@refID AND lastvalueupdate<=@Datum"

            cmdUpdate.Parameters.AddWithValue("@refID", myItem.MyDK.ID)
            cmdUpdate.Parameters.AddWithValue("@Datum", myItem.Datum)
            cmdUpdate.Parameters.AddWithValue("@Wert", myItem.Wert)
            Dim rowsUpdate = cmdUpdate.ExecuteNonQuery()

            ' The same command is switched to the history connection. Each statement runs on the
            ' connection it was given, and nothing here commits or rolls back, so a history
            ' failure leaves an already executed config update in place.
            cmdUpdate.Connection = connUse
            cmdUpdate.CommandText = $"SELECT Count(*) from {SIMON.TableNames.GetHistoryDBNameByType(myItem.MyDK.valuetyp)} where refID=@refID and Datum=@Datum"

            Dim datasets = Convert.ToInt32(cmdUpdate.ExecuteScalar)

            ' A history row is inserted only when none exists for this refID and Datum; an
            ' existing row keeps its old Wert, so repeating a write with the same timestamp
            ' changes nothing in history.
            If datasets = 0 Then
                cmdUpdate.CommandText = $"INSERT INTO {SIMON.TableNames.GetHistoryDBNameByType(myItem.MyDK.valuetyp)} (refID,Wert,Datum) VALUES (@refID,@Wert,@Datum)"
                rowsUpdate += cmdUpdate.ExecuteNonQuery()
            End If

            ' The sum mixes both steps. Example: config updated and history inserted gives 2; a
            ' stale timestamp with a new history row gives 1; a stale timestamp with existing
            ' history gives 0. The caller cannot tell which step produced a 1.
            Return rowsUpdate
        Catch ex As Exception
            ' GenerateExOutput is only read here; it decides whether the failure is logged with
            ' the datapoint's name, value, timestamp and type.
            If GenerateExOutput Then LogExOutputFromDBStackExecute(ex, myItem.MyDK.sName, myItem.Wert, myItem.Datum, myItem.myType)

            ' -99 separates an exception from the legitimate 0 returned when nothing needed
            ' writing.
            ret = -99
        Finally
            ' Only the command is released; both connections belong to the caller and stay open.
            ReleaseSqliteObject(cmdUpdate)
        End Try

        Return ret
    End Function

    ''' <summary>Checks the revision table to see if the time stamp has already been used. If not, makes the entry.</summary>
    ''' <param name="myItem">contains any information needed to write the item. Generally applys to variables grouped togeteher for thenrewad</param>
    Friend Function DbDkWriteRevisionSafeWOL(myItem As SIMON.DbDkWriteArgs,
                                                    connConfig As DbConnection,
                                                    connHistory As DbConnection,
                                                    ByRef GenerateExOutput As Boolean) As Integer
        'Use this, when the transaction wanted by the caller is different  from common implementations
        'this is measured due to high database width and the necessity not a lock wider objects than single datapoints' content
        'aiming to just serialize the use case of multiple value writers

        Select Case myItem.MyDK.valuetyp
            Case clsDataKonfig.DataKonfigTyp._nix
                ' _nix short-circuits with 0, matching the regular-type writer.
                Return 0

        End Select



        ' Every type other than _nix is handed on unchanged; the callee repeats the _nix check on
        ' its own.
        Return DbDkWriteRevisionSafeWOLForRegularTypes(myItem, connConfig, connHistory, GenerateExOutput)


    End Function

    ''' <summary>Checks the revision table to see if the time stamp has already been used. If not, makes the entry.</summary>
    ''' <param name="myItem">contains any information needed to write the item. Generally applys to variables grouped togeteher for thenrewad</param>
    Friend Function DbDkWriteRevisionSafeWOLForRegularTypes(myItem As SIMON.DbDkWriteArgs,
                                                            connConfig As DbConnection,
                                                            connHistory As DbConnection,
                                                            ByRef GenerateExOutput As Boolean) As Integer
        'Use this, when the transaction wanted by the caller is different  from common implementations
        'this is measured due to high database width and the necessity not a lock wider objects than single datapoints' content
        'aiming to just serialize the use case of multiple value writers

        If myItem.MyDK.valuetyp = clsDataKonfig.DataKonfigTyp._nix Then
            Return 0
        End If

        Dim ret As Integer

        ' Only the history connection is used below, so the config table's current value and
        ' lastvalueupdate are left as they are.
        Dim command As New SqliteCommand

        Try
            Dim connUse = CType(connHistory, SqliteConnection)
            command.Connection = connUse
            command.CommandText = $"SELECT Count(*) from {SIMON.TableNames.GetHistoryDBNameByType(myItem.MyDK.valuetyp)} where refID=@refID and Datum=@Datum"
            command.Parameters.AddWithValue("@refID", myItem.MyDK.ID)
            command.Parameters.AddWithValue("@Datum", myItem.Datum)
            ' @Wert is not used by the SELECT but is added now so the INSERT can run on the same
            ' parameter set.
            command.Parameters.AddWithValue("@Wert", myItem.Wert)

            Dim datasets = Convert.ToInt32(command.ExecuteScalar)
            ' An existing row for this refID and timestamp returns 1, the same as a fresh insert,
            ' so callers see both as success; 0 comes only from _nix and -99 only from an
            ' exception.
            If datasets <> 0 Then
                ' Kein Schreiben
                Return 1
            Else

                command.CommandText = $"INSERT INTO {SIMON.TableNames.GetHistoryDBNameByType(myItem.MyDK.valuetyp)} (refID,Wert,Datum) VALUES (@refID,@Wert,@Datum)"

                Return command.ExecuteNonQuery

            End If

        Catch ex As Exception
            If GenerateExOutput Then LogExOutputFromDBStackExecute(ex, myItem.MyDK.sName, myItem.Wert, myItem.Datum, myItem.myType)

            ret = -99
        Finally
            ReleaseSqliteObject(command)
        End Try

        Return ret
    End Function

#End Region

#Region "Export Handling"
    ''' <summary>
    ''' Upserts an export keyed by sName, then writes each target datakonfig. Example: an existing
    ''' export with three targets that all succeed returns 1+3=4; -1 means an exception in the
    ''' export row itself.
    ''' </summary>
    Public Overrides Function schreibeExport(Export As clsExport) As Integer
        Dim command As New SqliteCommand

        Try
            ' A new config connection is opened for this call alone and closed in Finally.
            command.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            command.CommandText = $"UPDATE {ExportTables.Config} SET bis=@bis, filename=@filename, pfad=@pfad, singleFile=@singleFile, von=@von" &
                                    ", dateityp=@dateityp, vorlage=@vorlage, exporttyp=@exporttyp" &
                                    " where sName=@sName"
            command.Parameters.Clear()

            command.Parameters.AddWithValue("@bis", Export.bis)
            command.Parameters.AddWithValue("@filename", Export.filename)
            command.Parameters.AddWithValue("@pfad", Export.pfad)
            command.Parameters.AddWithValue("@singleFile", Export.singleFile)
            command.Parameters.AddWithValue("@sName", Export.sName)
            command.Parameters.AddWithValue("@von", Export.von)
            command.Parameters.AddWithValue("@dateityp", Export.DateiTyp)
            command.Parameters.AddWithValue("@vorlage", Export.Vorlage)
            command.Parameters.AddWithValue("@exporttyp", Export.Typ)

            Dim rowsaffected = command.ExecuteNonQuery()

            ' Zero rows means no export with this sName exists yet. If several rows share the
            ' sName, the UPDATE changes all of them and the count passed on is above 1.
            If rowsaffected = 0 Then
                command.CommandText = $"INSERT INTO {ExportTables.Config} (bis,filename,pfad,singleFile,von,dateityp,vorlage,exporttyp,sName)" &
                                        " VALUES (@bis,@filename,@pfad,@singleFile,@von,@dateityp,@vorlage,@exporttyp,@sName) returning ID"
                ' The RETURNING clause lets ExecuteScalar return the new row's ID, which is
                ' written back into the export object so the caller holds the stored key.
                Dim ExportID As Long = Convert.ToInt64(command.ExecuteScalar)
                Export.ID = ExportID
                ' The insert counts as one row only when a positive ID came back.
                rowsaffected = If(ExportID > 0, 1, 0)

            End If

            ' Each target is written through its own connection and is not tied to the export
            ' row's statement. Its refExport is not set here, so it must already hold the export's
            ' sName, because loading and deleting match targets on that name.
            For Each ExportDK As clsExportDataKonfigs In Export.TargetDataKonfigs
                Dim rowsaffected2 = schreibeExportDataKonfig(ExportDK)

                ' A failed target returns -1 and is simply not counted, so a partly written set
                ' still returns a positive total.
                If rowsaffected2 > 0 Then
                    rowsaffected += 1
                End If
            Next

            Return rowsaffected
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSqliteObjects(command.Connection, command, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Upserts one target by ID: an ID that matches no row, such as one not yet assigned, falls
    ''' through to the INSERT, which stores the new ID back on the object.
    ''' </summary>
    Public Overrides Function schreibeExportDataKonfig(Export As clsExportDataKonfigs) As Integer
        Dim command As New SqliteCommand

        Try
            command.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            command.CommandText = $"UPDATE {ExportTables.Datakonfigs} SET sName=@sName, refExport=@refExport" &
                                    " where ID=@ID"
            command.Parameters.Clear()

            command.Parameters.AddWithValue("@sName", Export.sName)
            command.Parameters.AddWithValue("@refExport", Export.refExport)
            command.Parameters.AddWithValue("@ID", Export.ID)

            Dim rowsaffected = command.ExecuteNonQuery()

            If rowsaffected = 0 Then
                command.CommandText = $"INSERT INTO {ExportTables.Datakonfigs} (sName,refExport)" &
                                        " VALUES (@sName,@refExport) returning ID"
                Dim RID As Long = Convert.ToInt64(command.ExecuteScalar)
                Export.ID = RID
                rowsaffected = If(RID > 0, 1, 0)
            End If

            Return rowsaffected
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSqliteObjects(command.Connection, command, Nothing)

        End Try

    End Function
    ''' <summary>
    ''' Targets are deleted by name before the export row. Their return value is ignored, so if that
    ''' step fails and returns -1, the export row is still deleted. The result is the number of
    ''' export rows removed.
    ''' </summary>
    Public Overrides Function LoescheExport(sName As String) As Integer

        Dim command As New SqliteCommand

        Try
            LoescheExportDataKonfigs(sName)

            command.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            command.Parameters.Clear()
            command.Parameters.AddWithValue("@sName", sName)

            command.CommandText = $"DELETE FROM {ExportTables.Config} WHERE sName=@sName"
            Return command.ExecuteNonQuery

        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSqliteObjects(command.Connection, command, Nothing)

        End Try

    End Function

    ''' <summary>
    ''' Matches targets on refExport, which holds the parent export's sName rather than its ID.
    ''' </summary>
    Public Overrides Function LoescheExportDataKonfigs(sName As String) As Integer
        Dim command As New SqliteCommand

        Try
            command.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            command.Parameters.Clear()
            command.Parameters.AddWithValue("@sName", sName)

            command.CommandText = $"DELETE FROM {ExportTables.Datakonfigs} WHERE refExport=@sName"
            Return command.ExecuteNonQuery

        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSqliteObjects(command.Connection, command, Nothing)

        End Try

    End Function

    ''' <summary>
    ''' Removes a single target by its own ID, leaving the parent export and its other targets
    ''' untouched.
    ''' </summary>
    Public Overrides Function LoescheExportDataKonfigsByID(ID As Long) As Integer
        Dim command As New SqliteCommand

        Try
            command.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            command.Parameters.Clear()
            command.Parameters.AddWithValue("@ID", ID)

            command.CommandText = $"DELETE FROM {ExportTables.Datakonfigs} WHERE ID=@ID"
            Return command.ExecuteNonQuery

        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSqliteObjects(command.Connection, command, Nothing)

        End Try

    End Function

    ''' <summary>
    ''' Returns every export with its targets. On an exception the error is logged and the exports
    ''' read so far are returned, so the result is never Nothing.
    ''' </summary>
    Public Overrides Function LoadExports() As ObservableCollection(Of clsExport)
        Dim retList As New ObservableCollection(Of clsExport)

        Dim command As New SqliteCommand

        Try
            command.CommandText = $"SELECT * FROM {ExportTables.Config}"

            command.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            Dim reader = command.ExecuteReader

            While reader.Read

                Dim myExport As New clsExport With {
                                            .ID = Convert.ToInt32(reader("ID"))
                                        }
                ' Columns that are NULL are skipped, so the object keeps whatever value clsExport
                ' gives it by default.
                If Not IsDBNull(reader("sName")) Then myExport.sName = reader("sName").ToString
                If Not IsDBNull(reader("bis")) Then myExport.bis = reader("bis").ToString
                If Not IsDBNull(reader("von")) Then myExport.von = reader("von").ToString
                If Not IsDBNull(reader("filename")) Then myExport.filename = reader("filename").ToString
                If Not IsDBNull(reader("pfad")) Then myExport.pfad = reader("pfad").ToString
                If Not IsDBNull(reader("singleFile")) Then myExport.singleFile = Convert.ToInt32(reader("singleFile"))
                If Not IsDBNull(reader("dateityp")) Then myExport.DateiTyp = reader("dateityp").ToString
                If Not IsDBNull(reader("exporttyp")) Then myExport.Typ = Convert.ToInt32(reader("exporttyp"))
                If Not IsDBNull(reader("vorlage")) Then myExport.Vorlage = reader("vorlage").ToString

                ' Targets are loaded on a second connection while this reader is still open, keyed
                ' by the sName just read.
                myExport.TargetDataKonfigs = LoadExportDataKonfigs(myExport.sName)

                retList.Add(myExport)
            End While

        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
        Finally
            ReleaseSqliteObjects(command.Connection, command, Nothing)
        End Try

        Return retList
    End Function

    ''' <summary>
    ''' Returns an empty collection both when no target references the name and when the query
    ''' fails; only the log tells them apart.
    ''' </summary>
    Public Overrides Function LoadExportDataKonfigs(refExport As String) As ObservableCollection(Of clsExportDataKonfigs)
        Dim retList As New ObservableCollection(Of clsExportDataKonfigs)

        Dim command As New SqliteCommand
        Dim reader As SqliteDataReader = Nothing

        Try
            command.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            command.CommandText = $"SELECT * FROM {ExportTables.Datakonfigs} WHERE refExport=@refExport"
            command.Parameters.AddWithValue("@refExport", refExport)

            reader = command.ExecuteReader

            While reader.Read

                Dim myExport As New clsExportDataKonfigs With {
                                            .ID = Convert.ToInt32(reader("ID"))
                                        }

                If Not IsDBNull(reader("sName")) Then myExport.sName = reader("sName").ToString
                If Not IsDBNull(reader("refExport")) Then myExport.refExport = reader("refExport").ToString

                retList.Add(myExport)
            End While

        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
        Finally
            ReleaseSqliteObjects(command.Connection, command, reader)
        End Try

        Return retList
    End Function
    ''' <summary>
    ''' Reads every filter row with no condition. NULL source or target fields keep their defaults,
    ''' and an exception returns the rows read so far.
    ''' </summary>
    Public Overrides Function LoadFilterIN() As ObservableCollection(Of clsFilterIN)
        Dim retlist As New ObservableCollection(Of clsFilterIN)

        Dim command As New SqliteCommand
        Dim reader As SqliteDataReader = Nothing
        Try
            command.Parameters.Clear()
            command.CommandText = $"SELECT * FROM {FilterTables.Config}"
            command.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            reader = command.ExecuteReader

            While reader.Read

                Dim myFilterIN As New clsFilterIN With {
                                        .ID = Convert.ToInt32(reader("ID"))
                                    }

                If Not IsDBNull(reader("sourceSimon")) Then myFilterIN.sourceSimon = reader("sourceSimon").ToString
                If Not IsDBNull(reader("sourceSName")) Then myFilterIN.sourceSName = reader("sourceSName").ToString
                If Not IsDBNull(reader("zielSName")) Then myFilterIN.zielSName = reader("zielSName").ToString

                retlist.Add(myFilterIN)
            End While

        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
        Finally
            ReleaseSqliteObjects(command.Connection, command, reader)
        End Try

        Return retlist
    End Function
    ''' <summary>
    ''' Returns 1 whenever the DELETE runs, even when no row had that ID; -1 appears only on an
    ''' exception.
    ''' </summary>
    Public Overrides Function LoescheFilterIN(ID As Long) As Integer
        Dim command As New SqliteCommand

        Try
            command.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            command.CommandText = $"DELETE FROM {FilterTables.Config} WHERE ID=@ID"
            command.Parameters.Clear()
            command.Parameters.AddWithValue("@ID", ID)
            command.ExecuteNonQuery()

            Return 1

        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSqliteObjects(command.Connection, command, Nothing)

        End Try

    End Function

    ''' <summary>
    ''' Upserts by ID, but the INSERT path does not read back the new ID, so Filter.ID keeps its old
    ''' value and a second call on the same object inserts again.
    ''' </summary>
    Public Overrides Function schreibeFilterINByID(Filter As clsFilterIN) As Integer
        Dim command As New SqliteCommand

        Try
            command.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            command.CommandText = $"UPDATE {FilterTables.Config} SET zielSName=@zielSName,sourceSimon=@sourceSimon,sourceSName=@sourceSName" &
                                    " where ID=@ID"
            command.Parameters.Clear()
            command.Parameters.AddWithValue("@ID", Filter.ID)
            command.Parameters.AddWithValue("@zielSName", Filter.zielSName)
            command.Parameters.AddWithValue("@sourceSimon", Filter.sourceSimon)
            command.Parameters.AddWithValue("@sourceSName", Filter.sourceSName)

            Dim rowsaffected = command.ExecuteNonQuery()

            If rowsaffected = 0 Then
                command.CommandText = $"INSERT INTO {FilterTables.Config} (zielSName,sourceSimon,sourceSName) VALUES (@zielSName,@sourceSimon,@sourceSName)"
                rowsaffected = command.ExecuteNonQuery()
            End If

            Return rowsaffected
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSqliteObjects(command.Connection, command, Nothing)

        End Try

    End Function
#End Region

End Class
