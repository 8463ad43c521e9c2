' Reads display schemas and SNMP manager settings from the configuration SQLite database and
' writes SNMP settings back. The two schema loaders pull a schema's XAML text from TSCHEMA and
' expand each simonInclude element by calling themselves recursively for the referenced schema.
' The class variant also swaps $DK$name$DK$ placeholders for values from the shared
' _newDataConfigCache. readConfigSNMP builds each manager and then fills its read and write
' address lists through two helper queries, which use the same cache to attach data-config
' objects. writeConfigSNMP performs the reverse: it upserts the manager row and then each address
' row through one command object.
Imports Microsoft.Data.Sqlite
Imports SiMon_Classes

Imports System.Collections.ObjectModel

Partial Public Class SQLDBHandlingSQLite : Inherits SIMON.SQLDBHandlingBase

#Region "Schema XAML"
    ''' <summary>
    ''' Returns the XAML text of the schema whose sname matches, with every simonInclude element
    ''' replaced by the expanded XAML of the schema it names. _titel receives the bez of the
    ''' requested schema only. An empty string comes back when no row matches or bXAML is NULL, and
    ''' _titel is then left untouched.
    ''' </summary>
    Public Overrides Function LoadSchemaXAMLBySName(sName As String, ByRef _titel As String) As String
        Dim out_value As String = ""
        Dim command As New SqliteCommand()
        Dim reader As SqliteDataReader = Nothing

        Try

            command.CommandText = "SELECT bXAML,bez FROM TSCHEMA WHERE sname=@sName"
            command.Parameters.Clear()
            command.Parameters.AddWithValue("@sName", sName)
            ' Each call, including every recursive one, opens its own connection, so an include
            ' chain three levels deep holds three connections and readers open at once.
            command.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            reader = command.ExecuteReader()

            ' A Return inside the Try still runs the Finally, so the connection and reader are
            ' released on these early exits too.
            If Not reader.Read() Then
                Return out_value
            End If

            If IsDBNull(reader("bXAML")) Then
                Return out_value
            End If
            out_value = reader("bXAML").ToString()
            ' The title is taken before expansion starts, so an exception during expansion still
            ' leaves _titel set.
            _titel = reader("bez").ToString()

            Dim pattern As String = ""
            Dim schemaname As String = ""
            Dim replacePattern As String = ""
            Dim replaceTag As String = ""
            ' spos is reused for several searches below, but it is always reset at the bottom of
            ' the loop by a fresh search of the whole, already modified text.
            Dim spos As Integer = out_value.IndexOf("<SimonVis:simonInclude")
            While (spos > 0)
                Dim tpos As Integer = out_value.IndexOf(">"c, spos + 1)
                ' A self-closing tag ends at its first '>'. Otherwise the element is treated as an
                ' opening plus closing tag pair, so the second '>' ends the matched text, as in
                ' <SimonVis:simonInclude ...></SimonVis:simonInclude>.
                If out_value.Substring(tpos - 1, 2) = "/>" Then
                    pattern = out_value.Substring(spos, tpos - spos + 1)
                Else
                    tpos = out_value.IndexOf(">"c, tpos + 1)
                    pattern = out_value.Substring(spos, tpos - spos + 1)
                End If

                replacePattern = ""
                ' 15 is the length of IncludeSchema=" so spos + 15 points at the first character
                ' of the schema name, and the next double quote ends it.
                spos = pattern.IndexOf("IncludeSchema=""")
                If spos > 0 Then
                    tpos = pattern.IndexOf(""""c, spos + 15)
                    schemaname = pattern.Substring(spos + 15, tpos - spos - 15)
                    ' Recursion expands includes nested inside the included schema before it
                    ' is inserted here. The included schema's bez goes to a separate
                    ' variable, so _titel keeps the title of the requested schema.
                    Dim includeTitel As String = ""
                    replacePattern = LoadSchemaXAMLBySName(schemaname, includeTitel)

                    ' 12 is the length of ReplaceTag=" and the value between the quotes is read
                    ' the same way as the schema name.
                    spos = pattern.IndexOf("ReplaceTag=""")
                    If spos > 0 Then
                        tpos = pattern.IndexOf(""""c, spos + 12)
                        replaceTag = pattern.Substring(spos + 12, tpos - spos - 12)
                        If replaceTag <> "" Then
                            ' ReplaceTag holds pipe-separated old/new pairs applied to the
                            ' included XAML only. A value without any pipe has no pair and is
                            ' ignored.
                            If replaceTag.Contains("|") Then
                                Dim splitter() = replaceTag.Split("|")
                                Dim i As Integer
                                ' i walks 1, 3, 5 and pairs element i-1 with element i. For
                                ' "A|B|C" the loop replaces A with B, then at i = 3 finds only
                                ' three elements and stops, so a trailing unpaired entry is
                                ' dropped.
                                For i = 1 To splitter.Length Step 2
                                    If splitter.Length < i + 1 Then
                                        Exit For
                                    End If
                                    replacePattern = replacePattern.Replace(splitter(i - 1), splitter(i))
                                Next
                            End If
                        End If
                    End If
                End If

                ' Replace swaps every identical copy of the element at once. An element without
                ' IncludeSchema is replaced by an empty string and so is simply removed.
                out_value = out_value.Replace(pattern, replacePattern)

                ' Searching again from the start picks up the next include. Because the recursive
                ' result is already expanded, inserted text adds no new include elements unless a
                ' ReplaceTag pair creates one.
                spos = out_value.IndexOf("<SimonVis:simonInclude")
            End While

            Return out_value
        Catch ex As Exception
            ' After a logged error the method falls through to the final Return, handing back
            ' whatever text had been built so far, which may be partly expanded.
            modLogWrapperDB.LogError(ex, True, False)
        Finally
            ReleaseSqliteObjects(command.Connection, command, reader)
        End Try

        Return out_value
    End Function

    ''' <summary>
    ''' Works like LoadSchemaXAMLBySName but returns bXAML and bez together in a clsSchemaXAML and
    ''' then substitutes $DK$ placeholders. A fresh, unfilled clsSchemaXAML is returned when no row
    ''' matches, bXAML is NULL or an error occurs early.
    ''' </summary>
    Public Overrides Function LoadSchemaXAMLBySNameAsClass(sName As String) As clsSchemaXAML
        Dim out_class As New clsSchemaXAML()

        Dim command As New SqliteCommand()
        Dim reader As SqliteDataReader = Nothing

        Try
            command.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            command.CommandText = "SELECT bXAML,bez FROM TSCHEMA WHERE sname=@sName"
            command.Parameters.Clear()
            command.Parameters.AddWithValue("@sName", sName)

            reader = command.ExecuteReader()

            ' bez is only copied when bXAML is present, so a row with NULL XAML yields an object
            ' with neither value set.
            If reader.Read() Then
                If Not IsDBNull(reader("bXAML")) Then
                    If reader("bXAML") IsNot Nothing Then out_class.bXAML = reader("bXAML").ToString()
                    If reader("bez") IsNot Nothing Then out_class.bez = reader("bez").ToString()

                    Dim pattern As String = ""
                    Dim schemaname As String = ""
                    Dim replacePattern As String = ""
                    Dim replaceTag As String = ""
                    Dim spos As Integer = out_class.bXAML.IndexOf("<SimonVis:simonInclude")
                    While (spos > 0)
                        Dim tpos As Integer = out_class.bXAML.IndexOf(">"c, spos + 1)
                        If out_class.bXAML.Substring(tpos - 1, 2) = "/>" Then
                            pattern = out_class.bXAML.Substring(spos, tpos - spos + 1)
                        Else
                            tpos = out_class.bXAML.IndexOf(">"c, tpos + 1)
                            pattern = out_class.bXAML.Substring(spos, tpos - spos + 1)
                        End If

                        replacePattern = ""
                        spos = pattern.IndexOf("IncludeSchema=""")
                        If spos > 0 Then
                            tpos = pattern.IndexOf(""""c, spos + 15)
                            schemaname = pattern.Substring(spos + 15, tpos - spos - 15)
                            ' The recursive call uses the class variant, so an included schema has
                            ' its own includes and its $DK$ placeholders resolved before it is
                            ' inserted. The included schema's bez is discarded.
                            replacePattern = LoadSchemaXAMLBySNameAsClass(schemaname).bXAML

                            spos = pattern.IndexOf("ReplaceTag=""")
                            If spos > 0 Then
                                tpos = pattern.IndexOf(""""c, spos + 12)
                                replaceTag = pattern.Substring(spos + 12, tpos - spos - 12)
                                If replaceTag <> "" Then
                                    If replaceTag.Contains("|"c) Then
                                        Dim splitter() = replaceTag.Split("|")
                                        Dim i As Integer
                                        For i = 1 To splitter.Length Step 2
                                            If splitter.Length < i + 1 Then
                                                Exit For
                                            End If
                                            replacePattern = replacePattern.Replace(splitter(i - 1), splitter(i))
                                        Next
                                    End If
                                End If
                            End If
                        End If

                        out_class.bXAML = out_class.bXAML.Replace(pattern, replacePattern)

                        spos = out_class.bXAML.IndexOf("<SimonVis:simonInclude")
                    End While

                    ' After all includes are expanded, each $DK$name$DK$ placeholder is replaced
                    ' by the current value of that data configuration.
                    Dim datakonfigName As String = ""
                    Dim startPos As Integer = out_class.bXAML.IndexOf("$DK$")
                    While (startPos > 0)
                        datakonfigName = ""

                        Dim endPos As Integer = out_class.bXAML.IndexOf("$DK$", startPos + 4)
                        ' For Text="$DK$Temp1$DK$" the name is Temp1. An opening marker with no
                        ' closing one gives endPos -1 and a negative length, so Substring throws
                        ' and the error is logged in the Catch.
                        datakonfigName = out_class.bXAML.Substring(startPos + 4, endPos - startPos - 4)
                        datakonfigName = datakonfigName.Replace("$DK$", "")
                        Dim _dk_ As clsDataKonfig = Nothing
                        ' All copies of the same placeholder are replaced in one step with the
                        ' cached LastValue. A name missing from _newDataConfigCache becomes "0".
                        If _newDataConfigCache.TryGetValue(datakonfigName, _dk_) Then
                            out_class.bXAML = out_class.bXAML.Replace("$DK$" & datakonfigName & "$DK$", _dk_.LastValue)
                        Else
                            out_class.bXAML = out_class.bXAML.Replace("$DK$" & datakonfigName & "$DK$", "0")
                        End If


                        ' The search restarts from the beginning because each replacement shifts
                        ' the text after it.
                        startPos = out_class.bXAML.IndexOf("$DK$")
                    End While
                End If
            End If

        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
        Finally
            ReleaseSqliteObjects(command.Connection, command, reader)
        End Try

        Return out_class
    End Function

    ''' <summary>
    ''' Returns every TSCHEMA row ordered by sName as stored, with no include expansion or
    ''' placeholder substitution. NULL columns keep the clsSchemaXAML defaults. On error the rows
    ''' read so far are returned.
    ''' </summary>
    Public Overrides Function LoadAllSchemaXAML() As ObservableCollection(Of clsSchemaXAML)
        Dim outColl As New ObservableCollection(Of clsSchemaXAML)()
        Dim command As New SqliteCommand()
        Dim reader As SqliteDataReader = Nothing

        Try
            command.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            command.CommandText = "SELECT sName, bXAML, bez FROM TSCHEMA order by sName"
            command.Transaction = Nothing
            command.Parameters.Clear()

            reader = command.ExecuteReader()
            Do While (reader.Read())
                Dim actClass As New clsSchemaXAML()
                If Not IsDBNull(reader("sName")) Then actClass.sName = reader("sName").ToString()
                If Not IsDBNull(reader("bXAML")) Then actClass.bXAML = reader("bXAML").ToString()
                If Not IsDBNull(reader("bez")) Then actClass.bez = reader("bez").ToString()

                outColl.Add(actClass)
            Loop

        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
        Finally
            ReleaseSqliteObjects(command.Connection, command, reader)
        End Try

        Return outColl
    End Function

#End Region

#Region "SNMP_Config"

    ''' <summary>
    ''' Loads every SNMP manager row ordered by id and attaches its read and write address lists.
    ''' Returns Nothing, not an empty collection, if any step throws, including a failure in either
    ''' helper query.
    ''' </summary>
    Public Overrides Function readConfigSNMP() As ObservableCollection(Of clsConfigSNMPManager)
        Dim sqlreadconfig As SqliteDataReader = Nothing
        Dim snmpColl As New ObservableCollection(Of clsConfigSNMPManager)
        Dim command As New SqliteCommand()

        Try
            command.CommandText = $"SELECT * FROM {SNMPTables.Config} ORDER BY id"
            command.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            command.Parameters.Clear()
            sqlreadconfig = command.ExecuteReader()

            While sqlreadconfig.Read
                Dim snmpm As New clsConfigSNMPManager
                If Not IsDBNull(sqlreadconfig("sname")) Then snmpm.SName = sqlreadconfig("sname").ToString
                If Not IsDBNull(sqlreadconfig("bez")) Then snmpm.Bez = sqlreadconfig("bez").ToString
                If Not IsDBNull(sqlreadconfig("ip")) Then snmpm.IPadresse = sqlreadconfig("ip").ToString
                ' Port, Aktiv, Interval and Timeout are assigned straight from the column value
                ' and rely on implicit conversion to the property types. A value that cannot be
                ' converted throws and ends the whole load.
                If Not IsDBNull(sqlreadconfig("port")) Then snmpm.Port = sqlreadconfig("port")
                If Not IsDBNull(sqlreadconfig("community")) Then snmpm.Community = sqlreadconfig("community").ToString
                If Not IsDBNull(sqlreadconfig("version")) Then snmpm.Version = sqlreadconfig("version").ToString
                If Not IsDBNull(sqlreadconfig("active")) Then snmpm.Aktiv = sqlreadconfig("active")
                If Not IsDBNull(sqlreadconfig("interval")) Then snmpm.Interval = sqlreadconfig("interval")
                If Not IsDBNull(sqlreadconfig("timeout")) Then snmpm.Timeout = sqlreadconfig("timeout")

                ' Both helper queries run once per manager row while this reader is still open,
                ' each on its own new connection. A manager with a NULL sname queries its
                ' addresses with the SName default.
                snmpm.ReadAddrs = readConfigSNMPReadAdd(snmpm.SName)
                snmpm.WriteAddrs = readConfigSNMPWriteAdd(snmpm.SName)
                snmpColl.Add(snmpm)
            End While

            Return snmpColl
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            Return Nothing
        Finally
            ReleaseSqliteObjects(command.Connection, command, sqlreadconfig)
        End Try
    End Function

    ''' <summary>
    ''' Returns the read-address rows whose refsname equals the given manager name, or Nothing on
    ''' error. Each item's DK is looked up in _newDataConfigCache by its DKName.
    ''' </summary>
    Public Overrides Function readConfigSNMPReadAdd(refsname As String) As ObservableCollection(Of clsConfigSNMPManagerItem)
        Dim sqlreadconfig As SqliteDataReader = Nothing
        Dim snmpColl As New ObservableCollection(Of clsConfigSNMPManagerItem)
        Dim command As New SqliteCommand()

        Try
            command.CommandText = $"SELECT * FROM {SNMPTables.Read} WHERE refsname = @sname"
            command.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            command.Parameters.Clear()
            command.Parameters.AddWithValue("@sname", refsname)
            sqlreadconfig = command.ExecuteReader()

            While sqlreadconfig.Read
                Dim snmpm As New clsConfigSNMPManagerItem
                If Not IsDBNull(sqlreadconfig("refsname")) Then snmpm.RefSName = sqlreadconfig("refsname").ToString
                If Not IsDBNull(sqlreadconfig("dk")) Then snmpm.DKName = sqlreadconfig("dk").ToString
                If Not IsDBNull(sqlreadconfig("oid")) Then snmpm.Oid = sqlreadconfig("oid").ToString
                If Not IsDBNull(sqlreadconfig("cyclesinterval")) Then snmpm.Cyclesinterval = CInt(sqlreadconfig("cyclesinterval"))
                If Not IsDBNull(sqlreadconfig("timeout")) Then snmpm.Timeout = sqlreadconfig("timeout")
                If Not IsDBNull(sqlreadconfig("faktor")) Then snmpm.Faktor = sqlreadconfig("faktor")
                ' On a cache miss TryGetValue writes the default into its out parameter, so DK
                ' ends up Nothing instead of keeping an older value.
                _newDataConfigCache.TryGetValue(snmpm.DKName, snmpm.DK)
                snmpColl.Add(snmpm)
            End While

            Return snmpColl
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            Return Nothing
        Finally
            ReleaseSqliteObjects(command.Connection, command, sqlreadconfig)
        End Try
    End Function

    ''' <summary>
    ''' Same as readConfigSNMPReadAdd for the write-address table, which has no cyclesinterval or
    ''' timeout columns to read.
    ''' </summary>
    Public Overrides Function readConfigSNMPWriteAdd(refsname As String) As ObservableCollection(Of clsConfigSNMPManagerItem)
        Dim sqlreadconfig As SqliteDataReader = Nothing
        Dim snmpColl As New ObservableCollection(Of clsConfigSNMPManagerItem)
        Dim command As New SqliteCommand()

        Try
            command.CommandText = $"SELECT * FROM {SNMPTables.Write} WHERE refsname = @sname"
            command.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            command.Parameters.Clear()
            command.Parameters.AddWithValue("@sname", refsname)
            sqlreadconfig = command.ExecuteReader()

            While sqlreadconfig.Read
                Dim snmpm As New clsConfigSNMPManagerItem
                If Not IsDBNull(sqlreadconfig("refsname")) Then snmpm.RefSName = sqlreadconfig("refsname").ToString
                If Not IsDBNull(sqlreadconfig("dk")) Then snmpm.DKName = sqlreadconfig("dk").ToString
                If Not IsDBNull(sqlreadconfig("oid")) Then snmpm.Oid = sqlreadconfig("oid").ToString
                If Not IsDBNull(sqlreadconfig("faktor")) Then snmpm.Faktor = sqlreadconfig("faktor")
                _newDataConfigCache.TryGetValue(snmpm.DKName, snmpm.DK)
                snmpColl.Add(snmpm)
            End While

            Return snmpColl
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            Return Nothing
        Finally
            ReleaseSqliteObjects(command.Connection, command, sqlreadconfig)
        End Try
    End Function

    ''' <summary>
    ''' Saves one SNMP manager and all its addresses and returns the total number of affected rows,
    ''' or -1 after a logged error. Rows written before the error are not undone by this method.
    ''' </summary>
    Public Overrides Function writeConfigSNMP(snmpManager As clsConfigSNMPManager) As Integer
        Dim sql_command As New SqliteCommand()
        Dim ret_val As Integer = 0
        Dim tmp_ret_val As Integer

        Try
            sql_command.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            sql_command.CommandText = $"UPDATE {SNMPTables.Config} SET SNAME=@sname, BEZ=@bez, IP=@ip, PORT=@port, COMMUNITY=@community, VERSION=@version, ACTIVE=@active, INTERVAL=@interval, TIMEOUT=@timeout WHERE sname=@sname"

            sql_command.Parameters.Clear()
            sql_command.Parameters.AddWithValue("@id", 0)
            sql_command.Parameters.AddWithValue("@sname", snmpManager.SName)
            sql_command.Parameters.AddWithValue("@bez", snmpManager.Bez)
            sql_command.Parameters.AddWithValue("@ip", snmpManager.IPadresse)
            sql_command.Parameters.AddWithValue("@port", snmpManager.Port)
            sql_command.Parameters.AddWithValue("@community", snmpManager.Community)
            sql_command.Parameters.AddWithValue("@version", snmpManager.Version)
            sql_command.Parameters.AddWithValue("@active", snmpManager.Aktiv)
            sql_command.Parameters.AddWithValue("@interval", snmpManager.Interval)
            sql_command.Parameters.AddWithValue("@timeout", snmpManager.Timeout)

            ' UPDATE keyed on sname. Zero affected rows means no such manager exists yet, so the
            ' same parameters are reused for an INSERT.
            tmp_ret_val = sql_command.ExecuteNonQuery()
            If tmp_ret_val = 0 Then
                sql_command.CommandText = $"INSERT INTO {SNMPTables.Config} ( SNAME, BEZ, IP, PORT, COMMUNITY, VERSION, ACTIVE, INTERVAL, TIMEOUT) VALUES (@sname, @bez, @ip, @port, @community, @version, @active, @interval, @timeout)"
                tmp_ret_val = sql_command.ExecuteNonQuery()
            End If
            ' The count adds one per manager row plus one per address row. An existing manager
            ' with two read and one write address gives 1 + 2 + 1 = 4.
            ret_val += tmp_ret_val
            ' The helpers reuse sql_command and its open connection, replacing CommandText and
            ' clearing parameters for each statement.
            ret_val += WriteReadAddresses(sql_command, snmpManager.ReadAddrs)
            ret_val += WriteWriteAddresses(sql_command, snmpManager.WriteAddrs)

            Return ret_val
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, False)
            Return -1
        Finally
            ReleaseDBObjects(sql_command.Connection, sql_command, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Upserts each read address and returns the number of affected rows, or 0 for a Nothing list.
    ''' The row's refsname comes from each item's RefSName, not from the manager, so items must
    ''' already carry the matching name.
    ''' </summary>
    Private Function WriteReadAddresses(sql_command As SqliteCommand, addresses As IEnumerable(Of clsConfigSNMPManagerItem)) As Integer
        If addresses Is Nothing Then Return 0

        Dim tmp_ret_val As Integer
        Dim ret_val As Integer = 0
        For Each addr As clsConfigSNMPManagerItem In addresses
            ' An address row is identified by the pair refsname and dk. Changing an item's DKName
            ' therefore inserts a new row and leaves the row under the old name in place.
            sql_command.CommandText = $"UPDATE {SNMPTables.Read} SET DK=@dk, OID=@oid, CYCLESINTERVAL=@cyclesinterval, TEILER=@teiler, TIMEOUT=@timeout, FAKTOR=@faktor WHERE refsname = @refsname AND dk=@dk"
            sql_command.Parameters.Clear()
            sql_command.Parameters.AddWithValue("@id", 0)
            sql_command.Parameters.AddWithValue("@refsname", addr.RefSName)
            sql_command.Parameters.AddWithValue("@dk", addr.DKName)
            sql_command.Parameters.AddWithValue("@oid", addr.Oid)
            sql_command.Parameters.AddWithValue("@cyclesinterval", addr.Cyclesinterval)
            ' TEILER is always stored as 1, whatever the item holds.
            sql_command.Parameters.AddWithValue("@teiler", 1)
            sql_command.Parameters.AddWithValue("@timeout", addr.Timeout)
            sql_command.Parameters.AddWithValue("@faktor", addr.Faktor)
            tmp_ret_val = sql_command.ExecuteNonQuery()
            If tmp_ret_val = 0 Then
                sql_command.CommandText = $"INSERT INTO {SNMPTables.Read} (REFSNAME, DK, OID, CYCLESINTERVAL, TEILER, TIMEOUT, FAKTOR) VALUES (@refsname, @dk, @oid, @cyclesinterval, @teiler, @timeout, @faktor)"
                tmp_ret_val = sql_command.ExecuteNonQuery()
            End If
            ret_val += tmp_ret_val
        Next

        Return ret_val
    End Function

    ''' <summary>
    ''' Upserts each write address the same way as WriteReadAddresses, keyed on refsname and dk,
    ''' writing only OID, TEILER and FAKTOR.
    ''' </summary>
    Private Function WriteWriteAddresses(sql_command As SqliteCommand, addresses As IEnumerable(Of clsConfigSNMPManagerItem)) As Integer
        If addresses Is Nothing Then Return 0

        Dim tmp_ret_val As Integer
        Dim ret_val As Integer = 0
        For Each addr As clsConfigSNMPManagerItem In addresses
            sql_command.CommandText = $"UPDATE {SNMPTables.Write} SET DK=@dk, OID=@oid,  TEILER=@teiler, FAKTOR=@faktor WHERE refsname = @refsname AND dk=@dk"
            sql_command.Parameters.Clear()
            sql_command.Parameters.AddWithValue("@refsname", addr.RefSName)
            sql_command.Parameters.AddWithValue("@dk", addr.DKName)
            sql_command.Parameters.AddWithValue("@oid", addr.Oid)
            sql_command.Parameters.AddWithValue("@teiler", 1)
            sql_command.Parameters.AddWithValue("@faktor", addr.Faktor)
            tmp_ret_val = sql_command.ExecuteNonQuery()
            If tmp_ret_val = 0 Then
                sql_command.CommandText = $"INSERT INTO {SNMPTables.Write} (REFSNAME, DK, OID, TEILER, FAKTOR) VALUES (@refsname, @dk, @oid, @teiler, @faktor)"
                tmp_ret_val = sql_command.ExecuteNonQuery()
            End If
            ret_val += tmp_ret_val
        Next

        Return ret_val

    End Function

#End Region

End Class
