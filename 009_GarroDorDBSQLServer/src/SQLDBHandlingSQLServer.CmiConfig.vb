' Maps the CMI configuration tables on the config connection to and from their config objects, and
' loads one picture row, with its binary data, by ID. The tables are TCONFIGCMICGINET,
' TCONFIGCMICGIDATA and the UDP read and write tables. Each method builds its own SqlCommand on a
' new connection from GetNewSqlConnection, and its Finally hands connection, command and reader to
' a release helper, so calls share no connection state. The UDP readers and the CGI data reader
' link each row to a clsDataKonfig by looking up its refSName in _newDataConfigCache, so that
' cache must be filled first for the links to be set. Exceptions are logged through
' modLogWrapperDB and not rethrown; the writers and deleters then return -1.
Imports System.Data.SqlClient
Imports SiMon_Classes
Imports System.Collections.ObjectModel
Imports System.Collections.Concurrent

Partial Public Class SQLDBHandlingSQLServer
    Inherits SIMON.SQLDBHandlingBase

#Region "Beschreibungen"

    ''' <summary>
    ''' Looks up TBilder by its numeric id and maps ID, pfad, Orgname and binarydata into a new
    ''' clsBilder, or returns Nothing when no row matches.
    ''' </summary>
    Public Overrides Function LoadBildWithBinaryByID(_id As Long) As clsBilder
        Dim tempBildClass As clsBilder = Nothing
        Dim tempcmdDB As New SqlCommand
        Dim tempreader As SqlDataReader = Nothing

        Try
            tempcmdDB.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            tempcmdDB.CommandText = "SELECT * FROM TBilder WHERE id=" & _id.ToString

            tempreader = tempcmdDB.ExecuteReader
            Dim tempID As Integer

            ' Each row read replaces tempBildClass, so if several rows match, the last one is
            ' returned.
            Do While tempreader.Read

                tempBildClass = New clsBilder

                ' ID is narrowed to Integer here, so an id stored beyond the Int32 range makes
                ' Convert throw, and the exception is logged in the Catch below.
                tempID = Convert.ToInt32(tempreader("ID"))
                tempBildClass.ID = tempID

                If Not IsDBNull(tempreader("pfad")) Then tempBildClass.pfad = tempreader("pfad").ToString
                If Not IsDBNull(tempreader("Orgname")) Then tempBildClass.Orgname = tempreader("Orgname").ToString

                ' binarydata is assigned as the reader's object without conversion; a DB null
                ' leaves Binary at whatever a new clsBilder holds.
                If Not IsDBNull(tempreader("binarydata")) Then tempBildClass.Binary = tempreader("binarydata")
            Loop


        Catch ex As Exception
            ' Execution still falls through to the Return below. The result is Nothing if the
            ' failure came before the first row, or a partly filled object if it came while a row
            ' was being mapped.
            modLogWrapperDB.LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(tempcmdDB.Connection, tempcmdDB, tempreader)
        End Try

        Return tempBildClass
    End Function

#End Region

#Region "NEW->ConfigCMICGI"
    ''' <summary>
    ''' Upsert keyed on divtag. Example: if a row with divtag "X" exists, the UPDATE reports 1 row
    ''' and that is returned; if not, it reports 0, the INSERT adds the row and 1 is returned.
    ''' </summary>
    Public Overrides Function schreibeConfigCMICGIDATA(Config As clsConfigCMICGIDATA) As Integer
        Dim tempcmd As New SqlCommand
        Try
            tempcmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            tempcmd.CommandText = "UPDATE TCONFIGCMICGIDATA SET refSName=@refSName where divtag=@divtag"
            tempcmd.Parameters.Clear()
            tempcmd.Parameters.AddWithValue("@refSName", Config.refSName)
            tempcmd.Parameters.AddWithValue("@divtag", Config.divTag)

            Dim ret As Integer

            ret = tempcmd.ExecuteNonQuery()
            ' The INSERT reuses the same command with both parameters still attached, so only
            ' CommandText has to change.
            If ret = 0 Then
                tempcmd.CommandText = "INSERT INTO TCONFIGCMICGIDATA (refSName,  divtag) VALUES (@refSName, @divtag)"
                ret = tempcmd.ExecuteNonQuery()
            End If

            ' ret is the number of rows affected by the last statement that ran; if several rows
            ' share the divtag, the UPDATE changes all of them and the count can exceed 1.
            Return ret

        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSQLObjects(tempcmd.Connection, tempcmd, Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Same upsert pattern keyed on bez: ip, cgi, username, pass and interval are all overwritten
    ''' on every matching row, and a new row is inserted only when none matched.
    ''' </summary>
    Public Overrides Function schreibeConfigCMICGINET(Config As clsConfigCMICGINET) As Integer
        Dim tempcmd As New SqlCommand
        Try
            tempcmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            ' The six parameters added below serve both the UPDATE and the fallback INSERT,
            ' because the command keeps its parameter collection when CommandText is swapped.
            tempcmd.CommandText = "UPDATE TCONFIGCMICGINET SET ip=@ip, cgi=@cgi, username=@username, pass=@pass, interval=@interval where bez=@bez"
            tempcmd.Parameters.Clear()
            tempcmd.Parameters.AddWithValue("@ip", Config.ip)
            tempcmd.Parameters.AddWithValue("@cgi", Config.cgi)
            tempcmd.Parameters.AddWithValue("@username", Config.username)
            tempcmd.Parameters.AddWithValue("@pass", Config.pass)
            tempcmd.Parameters.AddWithValue("@interval", Config.interval)
            tempcmd.Parameters.AddWithValue("@bez", Config.bez)

            Dim ret As Integer

            ret = tempcmd.ExecuteNonQuery()

            If ret = 0 Then
                tempcmd.CommandText = "INSERT INTO TCONFIGCMICGINET (ip,cgi,username,pass,interval,bez) VALUES (@ip,@cgi,@username,@pass,@interval,@bez)"
                ret = tempcmd.ExecuteNonQuery()
            End If

            Return ret

        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSQLObjects(tempcmd.Connection, tempcmd, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Routes the entry to the UDP write or read table according to table; the two targets take
    ''' different column sets.
    ''' </summary>
    Public Overrides Function schreibeUDPCMI(UDPCMI As clsConfigUDPCMI, table As clsConfigUDPCMI.CMIReadWrite) As Integer
        Select Case table
            Case clsConfigUDPCMI.CMIReadWrite.Write
                Return schreibeUDPCMIWRITE(UDPCMI)
            Case clsConfigUDPCMI.CMIReadWrite.Read
                Return schreibeUDPCMIREAD(UDPCMI)
        End Select

        ' Reached only when table is neither Write nor Read; 0 is returned, the same value as a
        ' write that affected no row.
        Return 0

    End Function

    ''' <summary>
    ''' Always inserts and never updates, so saving the same entry twice leaves two rows in
    ''' TCONFIGUDPCMIWRITE.
    ''' </summary>
    Public Overrides Function schreibeUDPCMIWRITE(UDPCMI As clsConfigUDPCMI) As Integer
        Dim tempcmd As New SqlCommand
        Try
            tempcmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            tempcmd.CommandText = "INSERT INTO TCONFIGUDPCMIWRITE (ip,knoten,pdo,analog_digital,refSName,raw,raw_value,aktiv,faktor) VALUES (@ip,@knoten,@pdo,@analog_digital,@refSName,@raw,@raw_value,@aktiv,@faktor)"
            tempcmd.Parameters.Clear()
            tempcmd.Parameters.AddWithValue("@ip", UDPCMI.ipadresse)
            tempcmd.Parameters.AddWithValue("@knoten", UDPCMI.knoten)
            tempcmd.Parameters.AddWithValue("@pdo", UDPCMI.pdo)
            ' The value type is stored as "a" or "d"; the readers map "a" back to analog and
            ' anything else to digital. If analogdigital is neither value, no @analog_digital
            ' parameter is added, SQL Server rejects the statement, and -1 is returned after
            ' logging.
            Select Case UDPCMI.analogdigital
                Case clsConfigUDPCMI.CMIvalueType.analog
                    tempcmd.Parameters.AddWithValue("@analog_digital", "a")
                Case clsConfigUDPCMI.CMIvalueType.digital
                    tempcmd.Parameters.AddWithValue("@analog_digital", "d")
            End Select
            tempcmd.Parameters.AddWithValue("@refSName", UDPCMI.refSName)
            tempcmd.Parameters.AddWithValue("@raw", UDPCMI.raw)
            tempcmd.Parameters.AddWithValue("@raw_value", UDPCMI.raw_value)
            tempcmd.Parameters.AddWithValue("@aktiv", UDPCMI.aktiv)
            tempcmd.Parameters.AddWithValue("@faktor", UDPCMI.Faktor)

            ' Returns the inserted row count, 1 on success.
            Return tempcmd.ExecuteNonQuery()
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSQLObjects(tempcmd.Connection, tempcmd, Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Also insert-only, but TCONFIGUDPCMIREAD receives only ip, knoten, pdo, analog_digital,
    ''' refSName and faktor; raw, raw_value and aktiv are not stored for read entries.
    ''' </summary>
    Public Overrides Function schreibeUDPCMIREAD(UDPCMI As clsConfigUDPCMI) As Integer
        Dim tempcmd As New SqlCommand
        Try
            tempcmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            tempcmd.CommandText = "INSERT INTO TCONFIGUDPCMIREAD (ip,knoten,pdo,analog_digital,refSName,faktor) VALUES (@ip,@knoten,@pdo,@analog_digital,@refSName,@faktor)"
            tempcmd.Parameters.Clear()
            tempcmd.Parameters.AddWithValue("@ip", UDPCMI.ipadresse)
            tempcmd.Parameters.AddWithValue("@knoten", UDPCMI.knoten)
            tempcmd.Parameters.AddWithValue("@pdo", UDPCMI.pdo)
            Select Case UDPCMI.analogdigital
                Case clsConfigUDPCMI.CMIvalueType.analog
                    tempcmd.Parameters.AddWithValue("@analog_digital", "a")
                Case clsConfigUDPCMI.CMIvalueType.digital
                    tempcmd.Parameters.AddWithValue("@analog_digital", "d")
            End Select
            tempcmd.Parameters.AddWithValue("@refSName", UDPCMI.refSName)
            tempcmd.Parameters.AddWithValue("@raw", UDPCMI.raw)
            tempcmd.Parameters.AddWithValue("@raw_value", UDPCMI.raw_value)
            tempcmd.Parameters.AddWithValue("@faktor", UDPCMI.Faktor)

            Return tempcmd.ExecuteNonQuery()
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSQLObjects(tempcmd.Connection, tempcmd, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Loads every TCONFIGCMICGINET row into its own clsConfigCMICGINET, in the order the reader
    ''' returns them.
    ''' </summary>
    Public Overrides Function readConfigCMICGINETfromDB() As ObservableCollection(Of clsConfigCMICGINET)
        Dim tmpconfig As New ObservableCollection(Of clsConfigCMICGINET)
        Dim cmd As New SqlCommand
        Dim reader As SqlDataReader = Nothing

        Try
            cmd.CommandText = "SELECT ID, bez, ip, cgi, username, pass, interval FROM TCONFIGCMICGINET"
            cmd.Parameters.Clear()
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            reader = cmd.ExecuteReader

            Do While reader.Read
                Dim tempCMD As New clsConfigCMICGINET

                ' A DB null in any column skips that assignment, so the property keeps the default
                ' of a new clsConfigCMICGINET.
                If Not IsDBNull(reader("ID")) Then tempCMD.ID = Convert.ToInt32(reader("ID"))
                If Not IsDBNull(reader("bez")) Then tempCMD.bez = reader("bez").ToString
                If Not IsDBNull(reader("ip")) Then tempCMD.ip = reader("ip").ToString
                If Not IsDBNull(reader("cgi")) Then tempCMD.cgi = reader("cgi").ToString
                If Not IsDBNull(reader("username")) Then tempCMD.username = reader("username").ToString
                If Not IsDBNull(reader("pass")) Then tempCMD.pass = reader("pass").ToString
                If Not IsDBNull(reader("interval")) Then tempCMD.interval = Convert.ToInt32(reader("interval"))
                tmpconfig.Add(tempCMD)
            Loop

        Catch ex As Exception
            ' Execution then continues to the Return below, so the collection holds the rows
            ' mapped before the failure, or none if the query itself failed. The other readers
            ' here return Nothing after an exception instead.
            modLogWrapperDB.LogError(ex, True, False)

        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, reader)
        End Try
        Return tmpconfig
    End Function
    ''' <summary>
    ''' Loads every TConfigUDPCMIWrite row and tags each entry as a write entry. Each entry is
    ''' linked to its data configuration through the cache.
    ''' </summary>
    Public Overrides Function readConfigUDPCMIWRITEfromDB() As ObservableCollection(Of clsConfigUDPCMI)
        Dim reader As SqlDataReader = Nothing
        Dim tmpUDPCMI As clsConfigUDPCMI
        Dim tmpconfig As New ObservableCollection(Of clsConfigUDPCMI)

        Dim cmd As New SqlCommand
        Try
            cmd.CommandText = "SELECT * FROM TConfigUDPCMIWrite"
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            reader = cmd.ExecuteReader

            Do While reader.Read
                tmpUDPCMI = New clsConfigUDPCMI

                If Not IsDBNull(reader("ip")) Then tmpUDPCMI.ipadresse = reader("ip").ToString
                ' pdo, knoten, raw, raw_value, aktiv and faktor are assigned from the reader
                ' objects through implicit conversion to the property types, so a stored value
                ' that does not convert throws and ends the whole read.
                If Not IsDBNull(reader("pdo")) Then tmpUDPCMI.pdo = reader("pdo")
                If Not IsDBNull(reader("knoten")) Then tmpUDPCMI.knoten = reader("knoten")
                If Not IsDBNull(reader("analog_digital")) Then
                    ' Only an exact "a" means analog; "d" and any other stored text become
                    ' digital.
                    If reader("analog_digital").ToString = "a" Then tmpUDPCMI.analogdigital = clsConfigUDPCMI.CMIvalueType.analog Else tmpUDPCMI.analogdigital = clsConfigUDPCMI.CMIvalueType.digital
                End If
                If Not IsDBNull(reader("raw")) Then tmpUDPCMI.raw = reader("raw")
                If Not IsDBNull(reader("raw_value")) Then tmpUDPCMI.raw_value = reader("raw_value")
                If Not IsDBNull(reader("aktiv")) Then tmpUDPCMI.aktiv = reader("aktiv")
                If Not IsDBNull(reader("refsName")) Then tmpUDPCMI.refSName = reader("refsName").ToString
                If Not IsDBNull(reader("faktor")) Then tmpUDPCMI.Faktor = reader("faktor")

                ' ReadOrWrite records which table the entry came from, matching the table argument
                ' that schreibeUDPCMI expects.
                tmpUDPCMI.ReadOrWrite = clsConfigUDPCMI.CMIReadWrite.Write
                ' DataKonfig receives TryGetValue's output whether or not the key exists, so an
                ' unknown refSName leaves DataKonfig as Nothing rather than keeping an earlier
                ' value.
                Me._newDataConfigCache.TryGetValue(tmpUDPCMI.refSName, tmpUDPCMI.DataKonfig)

                tmpconfig.Add(tmpUDPCMI)
            Loop

            Return tmpconfig
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            ' Callers get Nothing, not an empty collection, when the read fails.
            Return Nothing
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, reader)
        End Try
    End Function
    ''' <summary>
    ''' Loads every TConfigCMICGIDATA row and attaches the matching cached clsDataKonfig as
    ''' RealDKRef.
    ''' </summary>
    Public Overrides Function readConfigCMICGIDATAfromDB() As ObservableCollection(Of clsConfigCMICGIDATA)
        Dim reader As SqlDataReader = Nothing
        Dim tmpCMICGIDATA As clsConfigCMICGIDATA
        Dim tmpconfig As New ObservableCollection(Of clsConfigCMICGIDATA)

        Dim cmd As New SqlCommand

        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            cmd.CommandText = "SELECT * FROM TConfigCMICGIDATA"

            reader = cmd.ExecuteReader

            Do While reader.Read
                tmpCMICGIDATA = New clsConfigCMICGIDATA

                ' ID is assigned from the reader object directly, relying on implicit conversion
                ' to the property's type.
                If Not IsDBNull(reader("ID")) Then tmpCMICGIDATA.ID = reader("ID")
                If Not IsDBNull(reader("divTag")) Then tmpCMICGIDATA.divTag = reader("divTag").ToString
                If Not IsDBNull(reader("refSName")) Then tmpCMICGIDATA.refSName = reader("refSName").ToString
                Dim tmpData As clsDataKonfig = Nothing

                ' Unlike the UDP readers, RealDKRef is set only when the lookup succeeds;
                ' otherwise it keeps the value a new clsConfigCMICGIDATA starts with.
                If Me._newDataConfigCache.TryGetValue(tmpCMICGIDATA.refSName, tmpData) Then tmpCMICGIDATA.RealDKRef = tmpData
                tmpData = Nothing

                tmpconfig.Add(tmpCMICGIDATA)
            Loop

            Return tmpconfig
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            Return Nothing
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, reader)
        End Try
    End Function
    ''' <summary>
    ''' Same mapping as the write-table reader, but only the columns that schreibeUDPCMIREAD stores
    ''' are read. raw, raw_value and aktiv stay at their defaults.
    ''' </summary>
    Public Overrides Function readConfigUDPCMIREADfromDB() As ObservableCollection(Of clsConfigUDPCMI)
        Dim reader As SqlDataReader = Nothing
        Dim tmpUDPCMI As clsConfigUDPCMI
        Dim tmpconfig As New ObservableCollection(Of clsConfigUDPCMI)

        Dim cmd As New SqlCommand
        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            cmd.CommandText = "SELECT * FROM TConfigUDPCMIREAD"

            reader = cmd.ExecuteReader

            Do While reader.Read
                tmpUDPCMI = New clsConfigUDPCMI

                If Not IsDBNull(reader("ip")) Then tmpUDPCMI.ipadresse = reader("ip").ToString
                If Not IsDBNull(reader("pdo")) Then tmpUDPCMI.pdo = reader("pdo")
                If Not IsDBNull(reader("knoten")) Then tmpUDPCMI.knoten = reader("knoten")
                If Not IsDBNull(reader("analog_digital")) Then
                    If reader("analog_digital").ToString = "a" Then tmpUDPCMI.analogdigital = clsConfigUDPCMI.CMIvalueType.analog Else tmpUDPCMI.analogdigital = clsConfigUDPCMI.CMIvalueType.digital
                End If
                If Not IsDBNull(reader("refsName")) Then tmpUDPCMI.refSName = reader("refsName").ToString
                If Not IsDBNull(reader("faktor")) Then tmpUDPCMI.Faktor = reader("faktor")

                ' Marks the entry as a read entry so that schreibeUDPCMI routes it back to
                ' TCONFIGUDPCMIREAD.
                tmpUDPCMI.ReadOrWrite = clsConfigUDPCMI.CMIReadWrite.Read
                ' As in the write reader, an unknown refSName sets DataKonfig to Nothing.
                Me._newDataConfigCache.TryGetValue(tmpUDPCMI.refSName, tmpUDPCMI.DataKonfig)

                tmpconfig.Add(tmpUDPCMI)
            Loop

            Return tmpconfig
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            Return Nothing
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, reader)
        End Try
    End Function

    ''' <summary>
    ''' Löscht eine DAtenreihe aus der Tabelle 'TCONFIGCMICGIDATA'
    ''' </summary>
    ''' <param name="cmgcgidata"></param>
    ''' <returns>0 = false, 1 = true, -1 = Exception bei der Datenbankabfrage</returns>
    ''' <remarks></remarks>
    Public Overrides Function DeleteSingleConfigCMICGIDataFromDB(cmgcgidata As clsConfigCMICGIDATA) As Integer
        Dim cmd As New SqlCommand
        Try
            ' Matches on divtag, the same key that schreibeConfigCMICGIDATA uses for its UPDATE,
            ' so only the passed entry is removed. The result is the number of rows deleted, or
            ' -1 after a logged exception.
            cmd.CommandText = "DELETE FROM TCONFIGCMICGIDATA WHERE DIVTAG = @divtag"
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@divtag", cmgcgidata.divTag)

            Return cmd.ExecuteNonQuery()
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            Return -1
        Finally
            ReleaseDBObjects(cmd.Connection, cmd, Nothing)
        End Try

    End Function
    ''' <summary>
    ''' Löscht eine DAtenreihe aus der Tabelle 'TCONFIGCMICGINET'
    ''' </summary>
    ''' <param name="cmicginet"></param>
    ''' <returns>0 = false, 1 = true, -1 = Exception bei der Datenbankabfrage</returns>
    ''' <remarks></remarks>
    Public Overrides Function DeleteSingleConfigCMICGINETfromDB(cmicginet As clsConfigCMICGINET) As Integer
        ' Matches on bez, the same key that schreibeConfigCMICGINET uses for its UPDATE. Every row
        ' with that bez is deleted, and the count of deleted rows is returned, or -1 after a
        ' logged exception.
        Dim cmd As New SqlCommand
        Try
            cmd.CommandText = "DELETE FROM TCONFIGCMICGINET WHERE BEZ = @bez"
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@bez", cmicginet.bez)

            Return cmd.ExecuteNonQuery()
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            Return -1
        Finally
            ReleaseDBObjects(cmd.Connection, cmd, Nothing)
        End Try

    End Function

#End Region

End Class
