' Reads and deletes the SQLite configuration rows for CMI entries, and writes last values and
' single property changes for data-config entries. The read methods turn every table row into an
' object and link it to its cached data-config entry through _newDataConfigCache, keyed by
' refSName. The last-value writer picks a TDATAKONFIG column from the cached entry's value type
' and sends XAML values to the blob table. DKChange writes the database first, then the object,
' then optionally pushes the change to clients and rebuilds write actions. Failures are logged and
' reported as Nothing, -1 or False rather than thrown.
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.Data.Common
Imports System.Reflection
Imports System.Security.Cryptography
Imports CryptoLib
Imports Microsoft.Data.Sqlite
Imports SiMon_Classes
Imports GarroDor.DB
Imports SIMON

Partial Public Class SQLDBHandlingSQLite
    Inherits SQLDBHandlingBase

    ''' <summary>
    ''' Reads every TCONFIGCMICGIDATA row on a new Config connection. A NULL column leaves that
    ''' field at its default. RealDKRef is set only when the cache holds an entry for the row's
    ''' refSName, so entries without a match keep their default reference.
    ''' </summary>
    Public Overrides Function readConfigCMICGIDATAfromDB() As ObservableCollection(Of clsConfigCMICGIDATA)

        Dim sqlResultReader As SqliteDataReader = Nothing
        Dim cConfig As clsConfigCMICGIDATA
        Dim out_list As New ObservableCollection(Of clsConfigCMICGIDATA)
        Dim sql_command As New SqliteCommand

        Try
            sql_command.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            sql_command.CommandText = String.Format("SELECT * FROM {0}", "TCONFIGCMICGIDATA")
            sqlResultReader = sql_command.ExecuteReader()

            While sqlResultReader.Read()

                cConfig = New clsConfigCMICGIDATA

                If Not IsDBNull(sqlResultReader("ID")) Then cConfig.ID = sqlResultReader("ID")
                If Not IsDBNull(sqlResultReader("divTag")) Then cConfig.divTag = sqlResultReader("divTag").ToString
                If Not IsDBNull(sqlResultReader("refSName")) Then cConfig.refSName = sqlResultReader("refSName").ToString

                Dim dkPtrOut As clsDataKonfig = Nothing
                Dim dkExisting As Boolean = _newDataConfigCache.TryGetValue(cConfig.refSName, dkPtrOut)
                If dkExisting Then
                    cConfig.RealDKRef = dkPtrOut
                End If
                dkPtrOut = Nothing

                out_list.Add(cConfig)
            End While

            ' The list is returned only after the whole reader is consumed; an error part-way
            ' through goes to the Catch and returns Nothing, not a partial list.
            readConfigCMICGIDATAfromDB = out_list

        Catch ex As Exception
            LogError(ex, True, False)
            readConfigCMICGIDATAfromDB = Nothing
        Finally
            ' Runs on success and on failure, so connection, command and reader are always handed
            ' back; the reader is still Nothing if ExecuteReader failed.
            ReleaseSqliteObjects(sql_command.Connection, sql_command, sqlResultReader)
        End Try

    End Function

    ''' <summary>
    ''' Builds the read-direction UDP CMI list from TCONFIGUDPCMIREAD, using the same read, map and
    ''' release pattern as readConfigCMICGIDATAfromDB. Every entry is marked as read, whatever the
    ''' row holds.
    ''' </summary>
    Public Overrides Function readConfigUDPCMIREADfromDB() As ObservableCollection(Of clsConfigUDPCMI)

        Dim sqlResultReader As SqliteDataReader = Nothing
        Dim cConfig As clsConfigUDPCMI
        Dim out_list As New ObservableCollection(Of clsConfigUDPCMI)
        Dim sql_command As New SqliteCommand

        Try
            sql_command.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            sql_command.CommandText = String.Format("SELECT * FROM {0}", "TCONFIGUDPCMIREAD")
            sqlResultReader = sql_command.ExecuteReader()

            While sqlResultReader.Read()
                cConfig = New clsConfigUDPCMI
                If Not IsDBNull(sqlResultReader("ip")) Then cConfig.ipadresse = sqlResultReader("ip").ToString
                If Not IsDBNull(sqlResultReader("pdo")) Then cConfig.pdo = sqlResultReader("pdo")
                If Not IsDBNull(sqlResultReader("knoten")) Then cConfig.knoten = sqlResultReader("knoten")
                If Not IsDBNull(sqlResultReader("analog_digital")) Then
                    ' Only the exact string "a" selects analog; any other non-NULL value,
                    ' including "A", becomes digital, and NULL leaves the default type.
                    If sqlResultReader("analog_digital").ToString = "a" Then
                        cConfig.analogdigital = clsConfigUDPCMI.CMIvalueType.analog
                    Else
                        cConfig.analogdigital = clsConfigUDPCMI.CMIvalueType.digital
                    End If
                End If
                If Not IsDBNull(sqlResultReader("refsName")) Then cConfig.refSName = sqlResultReader("refsName").ToString()
                If Not IsDBNull(sqlResultReader("faktor")) Then cConfig.Faktor = sqlResultReader("faktor")
                cConfig.ReadOrWrite = clsConfigUDPCMI.CMIReadWrite.read
                ' DataKonfig is a property passed ByRef, so VB copies the out value back after the
                ' call: when refSName is not cached, TryGetValue yields Nothing and DataKonfig is
                ' set to Nothing.
                _newDataConfigCache.TryGetValue(cConfig.refSName, cConfig.DataKonfig)
                out_list.Add(cConfig)
            End While

            readConfigUDPCMIREADfromDB = out_list

        Catch ex As Exception
            LogError(ex, True, False)
            readConfigUDPCMIREADfromDB = Nothing
        Finally
            ReleaseSqliteObjects(sql_command.Connection, sql_command, sqlResultReader)
        End Try

    End Function

    ''' <summary>
    ''' Deletes by the knoten and pdo pair and returns the number of rows removed, which is 0 when
    ''' nothing matches and can exceed 1 if several rows share the pair; -1 means an error was
    ''' logged.
    ''' </summary>
    Public Overrides Function DeleteSingleConfigUDPCMIReadFromDB(udpcmi As clsConfigUDPCMI) As Integer

        Dim sql_command As New SqliteCommand
        Try
            sql_command.CommandText = String.Format("DELETE FROM {0} WHERE KNOTEN = @knoten AND PDO = @pdo", "TCONFIGUDPCMIREAD")
            sql_command.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            sql_command.Parameters.Clear()
            sql_command.Parameters.AddWithValue("@knoten", udpcmi.knoten)
            sql_command.Parameters.AddWithValue("@pdo", udpcmi.pdo)
            DeleteSingleConfigUDPCMIReadFromDB = sql_command.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
            DeleteSingleConfigUDPCMIReadFromDB = -1
        Finally
            ReleaseDBObjects(sql_command.Connection, sql_command, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Mirrors the read-table delete against TCONFIGUDPCMIWRITE with the same knoten/pdo key, so
    ''' one clsConfigUDPCMI identifies its row in either table.
    ''' </summary>
    Public Overrides Function DeleteSingleConfigUDPCMIWriteFromDB(udpcmi As clsConfigUDPCMI) As Integer

        Dim sql_command As New SqliteCommand
        Try
            sql_command.CommandText = String.Format("DELETE FROM {0} WHERE KNOTEN = @knoten AND PDO = @pdo", "TCONFIGUDPCMIWRITE")
            sql_command.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            sql_command.Parameters.Clear()
            sql_command.Parameters.AddWithValue("@knoten", udpcmi.knoten)
            sql_command.Parameters.AddWithValue("@pdo", udpcmi.pdo)
            DeleteSingleConfigUDPCMIWriteFromDB = sql_command.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
            DeleteSingleConfigUDPCMIWriteFromDB = -1
        Finally
            ReleaseDBObjects(sql_command.Connection, sql_command, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Returns the deleted row count, or -1 after a logged error.
    ''' </summary>
    Public Overrides Function DeleteSingleConfigCMICGIDataFromDB(cmgcgidata As clsConfigCMICGIDATA) As Integer

        Dim sql_command As New SqliteCommand
        Try
            ' Matches on divtag, the key that schreibeConfigCMICGIDATA saves on, so only this entry is deleted.
            sql_command.CommandText = String.Format("DELETE FROM {0} WHERE DIVTAG = @divtag", "TCONFIGCMICGIDATA")
            sql_command.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            sql_command.Parameters.Clear()
            sql_command.Parameters.AddWithValue("@divtag", cmgcgidata.divTag)
            DeleteSingleConfigCMICGIDataFromDB = sql_command.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
            DeleteSingleConfigCMICGIDataFromDB = -1
        Finally
            ReleaseDBObjects(sql_command.Connection, sql_command, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Removes every TCONFIGCMICGINET row whose bez equals the entry's bez and returns that count,
    ''' or -1 on error.
    ''' </summary>
    Public Overrides Function DeleteSingleConfigCMICGINETfromDB(cmicginet As clsConfigCMICGINET) As Integer

        Dim sql_command As New SqliteCommand
        Try
            sql_command.CommandText = String.Format("DELETE FROM {0} WHERE BEZ = @bez", "TCONFIGCMICGINET")
            sql_command.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            sql_command.Parameters.Clear()
            sql_command.Parameters.AddWithValue("@bez", cmicginet.bez)
            DeleteSingleConfigCMICGINETfromDB = sql_command.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
            DeleteSingleConfigCMICGINETfromDB = -1
        Finally
            ReleaseDBObjects(sql_command.Connection, sql_command, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Writes one last value and its timestamp on the caller's connection, which is never opened or
    ''' released here. An sName missing from the cache, or a _nix type, returns 0 without touching
    ''' the database; a return of 0 from the UPDATE means no TDATAKONFIG row carries that sName.
    ''' </summary>
    Public Overrides Function schreibeDataKonfigLastValueBySName(sName As String, wert As Object, datum As Date, conn As IDbConnection, ByRef GenerateExOutput As Boolean) As Integer
        Dim sql_command As New SqliteCommand
        Try
            sql_command.Connection = conn
            Dim dk As New clsDataKonfig
            If Not _newDataConfigCache.TryGetValue(sName, dk) Then
                Return 0
            End If

            ' Each value type has its own lastvalue column, so the cached entry's valuetyp decides
            ' which column the UPDATE targets.
            Select Case dk.valuetyp
                Case clsDataKonfig.DataKonfigTyp._Bool
                    sql_command.CommandText = "UPDATE TDATAKONFIG SET lastvaluebool=@Value, lastvalueupdate=@Date where sName=@sName"
                Case clsDataKonfig.DataKonfigTyp._Integer
                    sql_command.CommandText = "UPDATE TDATAKONFIG SET lastvalueint=@Value, lastvalueupdate=@Date where sName=@sName"
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    sql_command.CommandText = "UPDATE TDATAKONFIG SET lastvaluenumeric=@Value, lastvalueupdate=@Date where sName=@sName"
                    ' Numeric values are sent as text with commas turned into dots, e.g. a value
                    ' formatted as "3,5" is stored as "3.5".
                    wert = wert.ToString.Replace(",", ".")
                Case clsDataKonfig.DataKonfigTyp._String
                    sql_command.CommandText = "UPDATE TDATAKONFIG SET lastvaluetext=@Value, lastvalueupdate=@Date where sName=@sName"
                    ' Text longer than 4000 characters is cut to its first 4000, e.g. a
                    ' 5000-character string keeps characters 0 to 3999.
                    If wert.ToString.Length > 4000 Then
                        wert = wert.ToString.Substring(0, 4000)
                    End If
                Case clsDataKonfig.DataKonfigTyp._XAML
                    ' XAML values bypass the caller's connection: the blob writer opens and
                    ' releases its own, and its combined row count becomes this method's result.
                    Return schreibeDataKonfigBlobLastValueBySName(sName, wert, datum)
                Case clsDataKonfig.DataKonfigTyp._DateTime
                    sql_command.CommandText = "UPDATE TDATAKONFIG SET lastvaluedatetime=@Value, lastvalueupdate=@Date where sName=@sName"
                Case clsDataKonfig.DataKonfigTyp._nix
                    Return 0
            End Select

            sql_command.Parameters.Clear()
            sql_command.Parameters.AddWithValue("@Value", wert)
            sql_command.Parameters.AddWithValue("@Date", datum)
            sql_command.Parameters.AddWithValue("@sName", sName)
            Return sql_command.ExecuteNonQuery() ' gibt die Anzahl der in der Datenbank veränderten Zeilen zurück

        Catch ex As Exception
            LogError(ex, True, False)
            schreibeDataKonfigLastValueBySName = -1
        Finally
            ' Only the command is released; passing Nothing for the connection leaves it to the
            ' caller that supplied it.
            ReleaseSqliteObjects(Nothing, sql_command, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' speichert den letzten Wert für einen DataKonfig blob-typ Konfig in die DB
    ''' </summary>
    ''' <param name="sName"></param>
    ''' <param name="wert"></param>
    ''' <param name="datum"></param>
    ''' <returns></returns>
    Public Overloads Overrides Function schreibeDataKonfigBlobLastValueBySName(sName As String, wert As String, datum As Date) As Integer
        ' Stores a blob-type last value in two tables on a fresh Config connection. The three
        ' parameters are added once and shared by every statement that follows. The statements run
        ' without a transaction, so if a later one fails, the timestamp update made earlier stays
        ' and the method returns -1.
        Dim sql_command As New SqliteCommand
        Try
            sql_command.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            sql_command.Parameters.Clear()
            sql_command.Parameters.AddWithValue("@Value", wert)
            sql_command.Parameters.AddWithValue("@Date", datum)
            sql_command.Parameters.AddWithValue("@sName", sName)

            ' The timestamp goes to TDATAKONFIG and its affected count starts the result.
            sql_command.CommandText = "UPDATE TDATAKONFIG SET lastvalueupdate=@Date where sName=@sName"
            schreibeDataKonfigBlobLastValueBySName = sql_command.ExecuteNonQuery()

            ' Update first, then insert when no blob row exists yet. The result sums both steps:
            ' with a TDATAKONFIG row and a blob row it is 1 + 1 = 2; with no TDATAKONFIG row but a
            ' newly inserted blob row it is 0 + 1 = 1.
            sql_command.CommandText = "UPDATE TDATAKONFIGBLOB set lastvalue=@Value where sName=@sName"
            Dim retcount As Integer = sql_command.ExecuteNonQuery()
            If retcount = 0 Then
                sql_command.CommandText = "INSERT INTO TDATAKONFIGBLOB (sName, lastvalue) VALUES (@sName,@Value)"
                retcount = sql_command.ExecuteNonQuery()
            End If
            schreibeDataKonfigBlobLastValueBySName += retcount
        Catch ex As Exception
            LogError(ex, True, False)
            schreibeDataKonfigBlobLastValueBySName = -1
        Finally
            ReleaseSqliteObjects(sql_command.Connection, sql_command, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Copies every stored blob value into the matching cached entry's lastvaluetext, called with
    ''' the arguments False and 1. Rows with no matching cache key are skipped. The same dictionary
    ''' is returned even after an error, so updates made before the failure remain.
    ''' </summary>
    Public Overrides Function LoadBlobValues(ByRef CachedDKs As ConcurrentDictionary(Of String, clsDataKonfig)) As ConcurrentDictionary(Of String, clsDataKonfig)

        Dim sql_command As New SqliteCommand
        Dim sql_reader As SqliteDataReader = Nothing

        Try
            sql_command.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            sql_command.CommandText = "Select * FROM TDATAKONFIGBLOB"
            sql_command.Parameters.Clear()
            sql_reader = sql_command.ExecuteReader()

            If Not IsNothing(sql_reader) Then
                While sql_reader.Read()

                    ' NULL columns become empty strings, so a NULL sname is looked up as "" and a
                    ' NULL lastvalue is written as "".
                    Dim sName As String = ""
                    Dim lastValue As String = ""
                    If Not IsDBNull(sql_reader("sname")) Then sName = sql_reader("sname").ToString
                    If Not IsDBNull(sql_reader("lastvalue")) Then lastValue = sql_reader("lastvalue").ToString

                    Dim dkPtr As clsDataKonfig = Nothing
                    If CachedDKs.TryGetValue(sName, dkPtr) Then
                        dkPtr.lastvaluetext(False, 1) = lastValue
                    End If

                End While
            End If
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSqliteObjects(sql_command.Connection, sql_command, sql_reader)
        End Try

        Return CachedDKs

    End Function

    ''' <summary>
    ''' Changes one property of a data-config entry, chosen by enum. The new and current values are
    ''' first normalised with the property attribute's parsing function. An equal pair returns True
    ''' with no database write, push or rebuild. Otherwise the column is updated, then the property
    ''' is set, then the optional client push and write-action rebuild run. False means the property
    ''' was not found or an exception was logged.
    ''' </summary>
    Public Overrides Function DKChange(ByRef dkobj As clsDataKonfig, ChangeName As clsDataKonfig.enumDKProperties, ChangeValue As Object, _
                                       Optional PushChange As Boolean = True, Optional RefreshWriteActions As Boolean = True) As Boolean

        Try
            Dim cProp As PropertyInfo = clsDataKonfig.GetAttDKPropTypeInfo(ChangeName)
            If cProp Is Nothing Then Return False

            Dim attTyp As clsAttDKPropType = cProp.GetCustomAttribute(GetType(clsAttDKPropType))
            Dim parsedChangeValue As Object = Nothing ' wird in erster priorität gesetzt und als Value eingetragen
            Dim parsedChangeValueForComparison As Object = Nothing ' wird für den Vergleich der alten und neuen Values verwendet bzw. zufälls der alte Vlaue nicht
            DKChange = False

            ' The parsing function works like TryParse: it returns success and hands its result
            ' back through the second argument. When parsing fails, the raw value is used instead,
            ' so an unparseable input is still compared and stored.
            If Not attTyp.parsingFunction Is Nothing Then
                Dim outValue As Object = Nothing
                If attTyp.parsingFunction.Invoke(ChangeValue, outValue) Then
                    parsedChangeValue = outValue
                End If

                Dim outdkValue As Object = Nothing
                If attTyp.parsingFunction.Invoke(cProp.GetValue(dkobj), outdkValue) Then
                    parsedChangeValueForComparison = outdkValue
                End If
            End If


            If parsedChangeValue Is Nothing Then parsedChangeValue = ChangeValue
            If parsedChangeValueForComparison Is Nothing Then parsedChangeValueForComparison = cProp.GetValue(dkobj)
            ' Comparing the normalised forms avoids needless writes: if both the incoming text and
            ' the current value parse to the same number, nothing is written. Two Nothing values
            ' also count as equal.
            If Object.Equals(parsedChangeValueForComparison, parsedChangeValue) Then Return True

            ' zuerst nur Datenbank beschreiben, da nur bei darauffolgendem Erfolg das Objekt selbst verändert wird
            ' Datenbank
            If dkobj.ID > 0 AndAlso Not String.IsNullOrWhiteSpace(attTyp._SQLName) Then

                ' The column name comes from the attribute and is placed in the SQL text, while
                ' the value and sName go in as parameters. Entries with ID 0 or below, or with no
                ' column name, change only in memory.
                Dim SQLpars As New List(Of DbParameter)
                SQLpars.Add(GetDBParameter("@v1", parsedChangeValue))
                SQLpars.Add(GetDBParameter("@sname", dkobj.sName))
                DoExecuteNonQuery($"UPDATE TDATAKONFIG SET {attTyp._SQLName}=@v1 WHERE SNAME=@sname", DBConnectionType.Config, SQLpars)

            End If

            ' The property is set only after the database call returns without throwing, so a
            ' throwing update leaves the object unchanged.
            cProp.SetValue(dkobj, parsedChangeValue)
            DKChange = True

            ' Push and rebuild run after SetValue so they see the new value. If either throws, the
            ' method returns False even though the database and the object have already changed.
            If PushChange Then PushSingleDKToClients(dkobj)
            If RefreshWriteActions Then DKWritePipelineFactory.GenerateWriteActions(dkobj)

        Catch ex As Exception
            LogError(ex, True, False)
            DKChange = False
        End Try

    End Function

    ''' <summary>
    ''' Packs a connection, command and reader into a holder that knows whether to release each
    ''' part. A new connection is opened for connectionType when none is supplied, and a new
    ''' SqliteCommand is created when none is passed; the reader may stay Nothing. Each release flag
    ''' is copied unchanged, whether its object was supplied or created here. If opening the
    ''' connection throws, the error is logged and the partly filled holder is still returned.
    ''' </summary>
    Protected Overloads Overrides Function GenerateSQLHolder(sql_connection As DbConnection,
                                                                         sql_command As DbCommand,
                                                                         sql_reader As DbDataReader,
                                                                         Optional releaseconnection As Boolean = True,
                                                                         Optional releasecommand As Boolean = True,
                                                                         Optional releasereader As Boolean = True,
                                                                         Optional connectionType As DBConnectionType = DBConnectionType.Config) As clsDBCommandHolder

        ' ReleaseDBObject is passed for all three release callbacks, so the connection, command
        ' and reader are freed through the same routine.
        Dim DBcompholder As New clsDBCommandHolder(AddressOf ReleaseDBObject, AddressOf ReleaseDBObject, AddressOf ReleaseDBObject)

        Try
            If sql_connection Is Nothing Then
                DBcompholder.Connection = GetNewConnection(connectionType, True, "")
                DBcompholder.ReleaseConnection = releaseconnection
            Else
                DBcompholder.Connection = sql_connection
                DBcompholder.ReleaseConnection = releaseconnection
            End If

            If sql_command Is Nothing Then
                DBcompholder.Command = New SqliteCommand
                DBcompholder.ReleaseCommand = releasecommand
            Else
                DBcompholder.Command = sql_command
                DBcompholder.ReleaseCommand = releasecommand
            End If

            If sql_reader Is Nothing Then
                DBcompholder.Reader = Nothing
                DBcompholder.ReleaseReader = releasereader
            Else
                DBcompholder.Reader = sql_reader
                DBcompholder.ReleaseReader = releasereader
            End If

        Catch ex As Exception
            LogError(ex, True, False)
        End Try

        GenerateSQLHolder = DBcompholder

    End Function

End Class
