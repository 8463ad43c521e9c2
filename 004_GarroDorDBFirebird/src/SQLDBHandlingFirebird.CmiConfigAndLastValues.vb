' Reads and deletes CMI configuration rows and writes the last values of data configurations to
' Firebird, as part of SQLDBHandlingFirebird. The read methods open their own Config connection
' and map each row onto a config object. They link that object to the cached clsDataKonfig through
' _newDataConfigCache, keyed by refSName, and return Nothing if anything throws. The delete
' methods return the affected row count, or -1 on error. Last values go to a typed column of
' TDataKonfig, except _XAML values, which go to TDataKonfigBlob and are read back into the cache
' by LoadBlobValues; DKChange changes, saves and pushes a single property.
Imports FirebirdSql.Data.FirebirdClient
Imports System.Runtime.InteropServices
Imports SiMon_Classes
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.Reflection
Imports System.Data.Common
Imports SIMON

Partial Public Class SQLDBHandlingFirebird
    Inherits SIMON.SQLDBHandlingBase


    ''' <summary>
    ''' Builds one clsConfigCMICGIDATA per row of TConfigCMICGIDATA. A NULL column leaves that field
    ''' at its default. On any exception the error is logged and Nothing is returned instead of a
    ''' partial list, so callers must handle Nothing as well as an empty list.
    ''' </summary>
    Public Overrides Function readConfigCMICGIDATAfromDB() As ObservableCollection(Of clsConfigCMICGIDATA)
        Dim DBReader As FbDataReader = Nothing
        Dim CMICGIDATA As clsConfigCMICGIDATA
        Dim listOfCMICGIDATA As New ObservableCollection(Of clsConfigCMICGIDATA)
        Dim sql_Cmd As New FbCommand

        Try

            sql_Cmd.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            sql_Cmd.CommandText = "SELECT * FROM TConfigCMICGIDATA"

            DBReader = sql_Cmd.ExecuteReader()

            While DBReader.Read()
                CMICGIDATA = New clsConfigCMICGIDATA

                If Not IsDBNull(DBReader("ID")) Then CMICGIDATA.ID = CInt(DBReader("ID"))
                If Not IsDBNull(DBReader("divTag")) Then CMICGIDATA.divTag = DBReader("divTag").ToString()
                If Not IsDBNull(DBReader("refSName")) Then CMICGIDATA.refSName = DBReader("refSName").ToString()

                Dim dkconf As clsDataKonfig = Nothing
                ' RealDKRef is only set when refSName is in the cache; otherwise it keeps whatever
                ' the new object starts with.
                If _newDataConfigCache.TryGetValue(CMICGIDATA.refSName, dkconf) Then
                    CMICGIDATA.RealDKRef = dkconf
                End If
                dkconf = Nothing

                listOfCMICGIDATA.Add(CMICGIDATA)
            End While
            Return listOfCMICGIDATA

        Catch ex As Exception
            LogError(ex, True, False)
            Return Nothing
        Finally
            ' Runs on success and on failure alike, so the connection opened above is released
            ' even when the method returns Nothing.
            ReleaseFBObjects(sql_Cmd.Connection, sql_Cmd, DBReader)
        End Try
    End Function

    ''' <summary>
    ''' Works the same way as readConfigCMICGIDATAfromDB, but for TConfigUDPCMIREAD. Every row it
    ''' returns is marked as read.
    ''' </summary>
    Public Overrides Function readConfigUDPCMIREADfromDB() As ObservableCollection(Of clsConfigUDPCMI)
        Dim DBReader As FbDataReader = Nothing
        Dim UDPCMI As clsConfigUDPCMI
        Dim listOfUDPCMI As New ObservableCollection(Of clsConfigUDPCMI)
        Dim sql_Cmd As New FbCommand

        Try

            sql_Cmd.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            sql_Cmd.CommandText = "SELECT * FROM TConfigUDPCMIREAD"

            DBReader = sql_Cmd.ExecuteReader()

            While DBReader.Read()
                UDPCMI = New clsConfigUDPCMI

                If Not IsDBNull(DBReader("ip")) Then UDPCMI.ipadresse = DBReader("ip").ToString()
                If Not IsDBNull(DBReader("pdo")) Then UDPCMI.pdo = CByte(DBReader("pdo"))
                If Not IsDBNull(DBReader("knoten")) Then UDPCMI.knoten = CByte(DBReader("knoten"))
                If Not IsDBNull(DBReader("analog_digital")) Then
                    ' Only the exact text "a" selects analog; any other non-NULL value, such as
                    ' "A" or "d", gives digital, and NULL leaves the default.
                    If DBReader("analog_digital").ToString() = "a" Then UDPCMI.analogdigital = clsConfigUDPCMI.CMIvalueType.analog Else UDPCMI.analogdigital = clsConfigUDPCMI.CMIvalueType.digital
                End If
                If Not IsDBNull(DBReader("refsName")) Then UDPCMI.refSName = DBReader("refsName").ToString()
                If Not IsDBNull(DBReader("faktor")) Then UDPCMI.Faktor = CDbl(DBReader("faktor"))
                ' Set for every row here because the table holds only read entries.
                UDPCMI.ReadOrWrite = clsConfigUDPCMI.CMIReadWrite.read

                '//zu jeder konfig nun auch den realen konfigurationsdaten-wert von der originaly DKListe holen...damit die UI-Elemente untereinander
                _newDataConfigCache.TryGetValue(UDPCMI.refSName, UDPCMI.DataKonfig)

                ' DataKonfig was filled by the TryGetValue just above; when refSName is not
                ' cached, TryGetValue hands back Nothing, so DataKonfig ends up Nothing.
                listOfUDPCMI.Add(UDPCMI)
            End While
            Return listOfUDPCMI

        Catch ex As Exception
            LogError(ex, True, False)
            Return Nothing
        Finally
            ReleaseFBObjects(sql_Cmd.Connection, sql_Cmd, DBReader)
        End Try
    End Function

    ''' <summary>
    ''' Deletes every TCONFIGUDPCMIREAD row that matches both knoten and pdo of the given entry. It
    ''' returns the number of deleted rows, so 0 means nothing matched, and -1 means an exception
    ''' occurred.
    ''' </summary>
    Public Overrides Function DeleteSingleConfigUDPCMIReadFromDB(ByVal udpcmi As clsConfigUDPCMI) As Integer
        Dim sql_Cmd As New FbCommand
        Dim Ergebnis As Integer = -1

        Try

            sql_Cmd.CommandText = "DELETE FROM TCONFIGUDPCMIREAD WHERE KNOTEN = @knoten AND PDO = @pdo"
            sql_Cmd.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")

            sql_Cmd.Parameters.Clear()
            sql_Cmd.Parameters.AddWithValue("@knoten", udpcmi.knoten)
            sql_Cmd.Parameters.AddWithValue("@pdo", udpcmi.pdo)

            Ergebnis = sql_Cmd.ExecuteNonQuery()
            Return Ergebnis


        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseDBObjects(sql_Cmd.Connection, sql_Cmd, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Same as DeleteSingleConfigUDPCMIReadFromDB, but against TCONFIGUDPCMIWRITE. It returns the
    ''' deleted row count, or -1 on error.
    ''' </summary>
    Public Overrides Function DeleteSingleConfigUDPCMIWriteFromDB(ByVal udpcmi As clsConfigUDPCMI) As Integer
        Dim sql_Cmd As New FbCommand
        Dim Ergebnis As Integer = -1

        Try

            sql_Cmd.CommandText = "DELETE FROM TCONFIGUDPCMIWRITE WHERE KNOTEN = @knoten AND PDO = @pdo"
            sql_Cmd.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")

            sql_Cmd.Parameters.Clear()
            sql_Cmd.Parameters.AddWithValue("@knoten", udpcmi.knoten)
            sql_Cmd.Parameters.AddWithValue("@pdo", udpcmi.pdo)

            Ergebnis = sql_Cmd.ExecuteNonQuery()
            Return Ergebnis


        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseDBObjects(sql_Cmd.Connection, sql_Cmd, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Returns the number of deleted rows, or -1 after logging an error.
    ''' </summary>
    Public Overrides Function DeleteSingleConfigCMICGIDataFromDB(cmgcgidata As clsConfigCMICGIDATA) As Integer
        Dim sql_Cmd As New FbCommand
        Dim Ergebnis As Integer = -1

        Try

            ' Matches on divtag, the key that schreibeConfigCMICGIDATA saves on, so only this entry is deleted.
            sql_Cmd.CommandText = "DELETE FROM TCONFIGCMICGIDATA WHERE DIVTAG = @divtag"
            sql_Cmd.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")

            sql_Cmd.Parameters.Clear()
            sql_Cmd.Parameters.AddWithValue("@divtag", cmgcgidata.divTag)

            Ergebnis = sql_Cmd.ExecuteNonQuery()
            Return Ergebnis


        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseDBObjects(sql_Cmd.Connection, sql_Cmd, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Deletes every TCONFIGCMICGINET row whose BEZ equals cmicginet.bez. It returns the row count,
    ''' or -1 on error.
    ''' </summary>
    Public Overrides Function DeleteSingleConfigCMICGINETfromDB(ByVal cmicginet As clsConfigCMICGINET) As Integer
        Dim sql_Cmd As New FbCommand
        Dim Ergebnis As Integer = -1

        Try

            sql_Cmd.CommandText = "DELETE FROM TCONFIGCMICGINET WHERE BEZ = @bez"
            sql_Cmd.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")

            sql_Cmd.Parameters.Clear()
            sql_Cmd.Parameters.AddWithValue("@bez", cmicginet.bez)

            Ergebnis = sql_Cmd.ExecuteNonQuery()
            Return Ergebnis


        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseDBObjects(sql_Cmd.Connection, sql_Cmd, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Writes one last value into the TDataKonfig column that matches the cached value type, using
    ''' the caller's connection. It returns 0 when sName is not cached or its type is _nix, and 1
    ''' once the update has run, even if no row matched. It returns -1 on an exception; the
    ''' exception is only logged when GenerateExOutput is set. _XAML values are passed on to the
    ''' blob method instead.
    ''' </summary>
    Public Overrides Function schreibeDataKonfigLastValueBySName(sName As String, wert As Object, datum As Date, conn As IDbConnection, ByRef GenerateExOutput As Boolean) As Integer
        Dim sql_Cmd As New FbCommand

        Try
            sql_Cmd.Connection = conn

            Dim dkconf As New clsDataKonfig
            ' The cache decides the value type, so a name missing from _newDataConfigCache is
            ' skipped without touching the database.
            If Not _newDataConfigCache.TryGetValue(sName, dkconf) Then
                Return 0
            End If

            Select Case dkconf.valuetyp

                Case (clsDataKonfig.DataKonfigTyp._Bool)
                    sql_Cmd.CommandText = "UPDATE TDataKonfig SET lastvaluebool=@Value, lastvalueupdate=@Date where sName=@sName"
                Case (clsDataKonfig.DataKonfigTyp._Integer)
                    sql_Cmd.CommandText = "UPDATE TDataKonfig SET lastvalueint=@Value, lastvalueupdate=@Date where sName=@sName"
                Case (clsDataKonfig.DataKonfigTyp._Numeric)
                    sql_Cmd.CommandText = "UPDATE TDataKonfig SET lastvaluenumeric=@Value, lastvalueupdate=@Date where sName=@sName"
                    ' Turns a decimal comma into a point, so for example 3,75 is sent as "3.75"
                    ' whatever the culture of wert.
                    wert = wert.ToString().Replace(",", ".")
                Case (clsDataKonfig.DataKonfigTyp._String)
                    sql_Cmd.CommandText = "UPDATE TDataKonfig SET lastvaluetext=@Value, lastvalueupdate=@Date where sName=@sName"
                    ' Cuts text to MaxLengthLastValueText characters. For example, with a limit of
                    ' 10, "abcdefghijkl" is stored as "abcdefghij".
                    If wert.ToString().Length > MaxLengthLastValueText Then wert = wert.ToString().Substring(0, MaxLengthLastValueText)
                Case (clsDataKonfig.DataKonfigTyp._XAML)
                    ' This branch opens its own Config connection inside
                    ' schreibeDataKonfigBlobLastValueBySName, so conn is not used for _XAML
                    ' values.
                    Return schreibeDataKonfigBlobLastValueBySName(sName, wert, datum)
                Case (clsDataKonfig.DataKonfigTyp._DateTime)
                    sql_Cmd.CommandText = "UPDATE TDataKonfig SET lastvaluedatetime=@Value, lastvalueupdate=@Date where sName=@sName"
                Case (clsDataKonfig.DataKonfigTyp._nix)
                    Return 0
            End Select


            sql_Cmd.Parameters.Clear()

            sql_Cmd.Parameters.AddWithValue("@Value", wert)
            sql_Cmd.Parameters.AddWithValue("@Date", datum)
            sql_Cmd.Parameters.AddWithValue("@sName", sName)
            sql_Cmd.ExecuteNonQuery()
            dkconf = Nothing

            Return 1

        Catch ex As Exception
            'Gleicher Zeitstempel ist ok...
            If GenerateExOutput Then
                LogExOutputFromDBStackExecute(ex, sName, wert, datum, DbDkWriteType.doLastValue)
            End If
            Return -1
        Finally
            ' Releases only the command; the connection was passed in, so the caller stays its
            ' owner and must close it.
            ReleaseFBObjects(Nothing, sql_Cmd, Nothing)
        End Try


    End Function


    ''' <summary>
    ''' Stores a large text last value in two steps on a new Config connection. First it stamps
    ''' lastvalueupdate in TDataKonfig. Then it runs Firebird's UPDATE OR INSERT ... MATCHING
    ''' (sName), which updates the TDataKonfigBlob row with that sName or inserts one if none
    ''' exists. Only the count from the second statement is returned, or -1 on error.
    ''' </summary>
    Public Overrides Function schreibeDataKonfigBlobLastValueBySName(sName As String, wert As String, datum As Date) As Integer
        Dim sql_Cmd As New FbCommand

        Try

            sql_Cmd.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")

            ' The parameters are added once and reused by both statements below, so only
            ' CommandText changes between the two executions.
            sql_Cmd.Parameters.Clear()

            sql_Cmd.Parameters.AddWithValue("@Value", wert)
            sql_Cmd.Parameters.AddWithValue("@Date", datum)
            sql_Cmd.Parameters.AddWithValue("@sName", sName)

            sql_Cmd.CommandText = "UPDATE TDataKonfig SET lastvalueupdate=@Date where sName=@sName"
            sql_Cmd.ExecuteNonQuery()

            sql_Cmd.CommandText = "UPDATE OR INSERT INTO TDataKonfigBlob (sName, lastvalue) VALUES (@sName,@Value) MATCHING (sName)"
            Return sql_Cmd.ExecuteNonQuery()

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseFBObjects(sql_Cmd.Connection, sql_Cmd, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Same two statements as schreibeDataKonfigBlobLastValueBySName, but on a connection the
    ''' caller supplies and keeps owning, so only the command is released. The return value adds up
    ''' both row counts. For example, an existing TDataKonfig row plus an existing blob row gives 1
    ''' + 1 = 2.
    ''' </summary>
    Public Function schreibeDataKonfigBlobLastValueBySNameWithExistingConnection(connection As FbConnection, sName As String, wert As String, datum As Date) As Integer
        Dim sql_Cmd As New FbCommand

        Try
            sql_Cmd.Connection = connection
            sql_Cmd.Parameters.Clear()

            sql_Cmd.Parameters.AddWithValue("@Value", wert)
            sql_Cmd.Parameters.AddWithValue("@Date", datum)
            sql_Cmd.Parameters.AddWithValue("@sName", sName)

            sql_Cmd.CommandText = "UPDATE TDataKonfig SET lastvalueupdate=@Date where sName=@sName"
            Dim Ergebnis As Integer = sql_Cmd.ExecuteNonQuery()

            sql_Cmd.CommandText = "UPDATE OR INSERT INTO TDataKonfigBlob (sName, lastvalue) VALUES (@sName,@Value) MATCHING (sName)"
            Ergebnis += sql_Cmd.ExecuteNonQuery()

            Return Ergebnis

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseFBObjects(Nothing, sql_Cmd, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Copies every stored blob last value into the matching cached clsDataKonfig and returns the
    ''' same dictionary. Rows whose sName is not cached, or whose cached type is not _XAML, are
    ''' skipped. On an exception the error is logged, and the dictionary is still returned with any
    ''' rows applied before the failure.
    ''' </summary>
    Public Overrides Function LoadBlobValues(ByRef CachedDKs As ConcurrentDictionary(Of String, clsDataKonfig)) As ConcurrentDictionary(Of String, clsDataKonfig)

        Dim sql_Cmd As New FbCommand
        Dim sql_Reader As FbDataReader = Nothing

        Try

            sql_Cmd.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")

            sql_Cmd.CommandText = "Select * FROM TDataKonfigBlob"

            sql_Cmd.Parameters.Clear()

            sql_Reader = sql_Cmd.ExecuteReader()

            If Not IsNothing(sql_Reader) Then

                While sql_Reader.Read()
                    Dim sname As String = ""
                    Dim Content As String = ""
                    ' A NULL sname stays "", so such a row only takes effect if the cache holds an
                    ' entry under the empty key.
                    If Not IsDBNull(sql_Reader("sname")) Then sname = sql_Reader("sname").ToString()
                    If Not IsDBNull(sql_Reader("lastvalue")) Then Content = sql_Reader("lastvalue").ToString()

                    Dim dkConf As clsDataKonfig = Nothing
                    If CachedDKs.TryGetValue(sname, dkConf) Then
                        If dkConf.valuetyp = clsDataKonfig.DataKonfigTyp._XAML Then
                            ' Passes False and DB_Update to the lastvaluetext property together
                            ' with the content, marking the assignment as coming from a database
                            ' load.
                            dkConf.lastvaluetext(False, clsDataKonfig.enumEventTrigger.DB_Update) = Content
                        End If
                    End If
                End While

            End If

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(sql_Cmd.Connection, sql_Cmd, sql_Reader)
        End Try
        Return CachedDKs
    End Function

    ''' <summary>
    ''' Changes one property of dkobj, chosen by ChangeName, through reflection. It returns True
    ''' when the value is already equal or has been applied. It returns False when ChangeName has no
    ''' matching property or an exception occurs.
    ''' </summary>
    Public Overrides Function DKChange(ByRef dkobj As SiMon_Classes.clsDataKonfig, ChangeName As SiMon_Classes.clsDataKonfig.enumDKProperties, ChangeValue As Object, Optional PushChange As Boolean = True, Optional ByVal RefreshWriteActions As Boolean = True) As Boolean
        Dim bRet As Boolean = False

        Try
            'nur der monitorhost behandelt dk-changes und führt diese aus aber keine UI

            Dim infoProperty As PropertyInfo = clsDataKonfig.GetAttDKPropTypeInfo(ChangeName)
            If Not infoProperty Is Nothing Then
                Dim attDKProp As clsAttDKPropType = CType(infoProperty.GetCustomAttribute(GetType(clsAttDKPropType)), clsAttDKPropType)
                Dim newValue As Object = Nothing

                Dim currValue As Object = Nothing

                ' When the attribute supplies a parsing function, both the new and the current
                ' value pass through it, so the comparison below works on parsed values. If
                ' parsing fails, the raw value is used instead.
                If Not attDKProp.parsingFunction Is Nothing Then
                    Dim result As Object = Nothing
                    If attDKProp.parsingFunction(ChangeValue, result) Then
                        newValue = result
                    End If

                    result = Nothing

                    If attDKProp.parsingFunction(infoProperty.GetValue(dkobj), result) Then
                        currValue = result
                    End If
                End If

                If newValue Is Nothing Then newValue = ChangeValue
                If currValue Is Nothing Then currValue = infoProperty.GetValue(dkobj)

                ' Returns early when nothing changes, so no SQL runs, nothing is pushed and no
                ' write actions are rebuilt.
                If System.Object.Equals(currValue, newValue) Then Return True


                ' Only objects with an ID above 0 and a property with a _SQLName are saved. The
                ' column name is placed into the SQL text, while the value and sName go in as
                ' parameters.
                If dkobj.ID > 0 Then
                    If Not String.IsNullOrWhiteSpace(attDKProp._SQLName) Then
                        Dim listOfSqlParams As New List(Of DbParameter)
                        listOfSqlParams.Add(GetDBParameter("@v1", newValue))
                        listOfSqlParams.Add(GetDBParameter("@sname", dkobj.sName))
                        DoExecuteNonQuery(String.Format("UPDATE TDATAKONFIG SET {0}=@v1 WHERE SNAME=@SNAME", attDKProp._SQLName), DBConnectionType.Config, listOfSqlParams)
                    End If
                End If

                ' The in-memory object is updated after the database write, so a failed write
                ' throws first and leaves dkobj unchanged.
                infoProperty.SetValue(dkobj, newValue)
                bRet = True

                If PushChange Then Me.PushSingleDKToClients(dkobj)
                ' Rebuilt after the property is set, so the write actions are generated from the
                ' new value.
                If RefreshWriteActions Then DKWritePipelineFactory.GenerateWriteActions(dkobj)
            Else
                bRet = False
            End If

        Catch ex As Exception
            LogError(ex, True, False)
            bRet = False
        End Try

        Return bRet

    End Function

    ''' <summary>
    ''' generiert SQL ProviderindependentObjects
    ''' </summary>
    Protected Overrides Function GenerateSQLHolder(ByVal sql_connection As DbConnection, ByVal sql_command As DbCommand, ByVal sql_reader As DbDataReader, Optional ByVal releaseconnection As Boolean = True, Optional ByVal releasecommand As Boolean = True, Optional ByVal releasereader As Boolean = True, Optional connectionType As DBConnectionType = DBConnectionType.Config) As clsDBCommandHolder


        ' Each of the three release callbacks is ReleaseDBObject. The release flags tell the
        ' holder which of the objects it may dispose.
        Dim _retobjects As New clsDBCommandHolder(AddressOf ReleaseDBObject, AddressOf ReleaseDBObject, AddressOf ReleaseDBObject)

        Try

            'Verbindung zusammenbauen (muss erst aufgebaut werden, wenn sie noch nicht existiert!!
            If sql_connection Is Nothing Then
                _retobjects.Connection = GetNewConnection(connectionType, True, "")
                _retobjects.ReleaseConnection = releaseconnection
            Else
                _retobjects.Connection = sql_connection
                _retobjects.ReleaseConnection = releaseconnection
            End If

            'SQLCommand zusammenbauen
            If sql_command Is Nothing Then
                ' The new command is an FbCommand, but it is not bound to the connection here;
                ' that is left to the caller.
                _retobjects.Command = New FbCommand
                _retobjects.ReleaseCommand = releasecommand
            Else
                _retobjects.Command = sql_command
                _retobjects.ReleaseCommand = releasecommand
            End If

            'SQL-Data-Reader zusammenbauen
            If sql_reader Is Nothing Then
                _retobjects.Reader = Nothing
                _retobjects.ReleaseReader = releasereader
            Else
                _retobjects.Reader = sql_reader
                _retobjects.ReleaseReader = releasereader
            End If


        Catch ex As Exception
            ' On an exception the holder is still returned, holding whatever was set before the
            ' failure.
            LogError(ex, True, False)
        End Try

        Return _retobjects
    End Function

End Class
