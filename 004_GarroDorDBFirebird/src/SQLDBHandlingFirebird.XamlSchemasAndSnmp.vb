' Reads and writes configuration rows in a Firebird database: XAML display schemas, SNMP managers
' with their read and write addresses, and user login lookups. Each method opens its own Config
' connection through GetNewFBConnection and releases it with the command and any reader in a
' Finally block, so calls need no particular order. Loading a single schema expands include tags
' recursively and then fills $DK$ placeholders from the shared _newDataConfigCache. The SNMP
' address readers use the same cache to link each address to its data configuration object.
' readConfigSNMP builds each manager and calls both address readers per row, while writeConfigSNMP
' and DeleteSingleConfigSNMP handle a manager together with its address tables.
Imports System.Collections.ObjectModel
Imports FirebirdSql.Data.FirebirdClient
Imports SIMON
Imports SiMon_Classes

Partial Public Class SQLDBHandlingFirebird
    Inherits SQLDBHandlingBase

#Region "Define SQL-Statements"

#Region "Table TSchema"

    ''' <summary>
    ''' Returns the schema named sName with its XAML expanded: include tags are replaced by the XAML
    ''' of the named schema, then each $DK$name$DK$ marker becomes a cached value. If no row matches
    ''' or bXAML is null, the new object comes back without fields set here. On any exception the
    ''' error is logged and the object is returned in whatever state it had reached.
    ''' </summary>
    Public Overrides Function LoadSchemaXAMLBySNameAsClass(sName As String) As clsSchemaXAML

        Dim xmlnew As New clsSchemaXAML
        Dim cmdFB As New FbCommand
        Dim rdrFB As FbDataReader = Nothing

        Try

            cmdFB.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")

            cmdFB.CommandText = "SELECT bXAML,bez FROM TSchema WHERE sname=@sName"
            cmdFB.Parameters.Clear()
            cmdFB.Parameters.AddWithValue("@sName", sName)

            rdrFB = cmdFB.ExecuteReader

            ' Only the first matching row is used, and bez is also skipped when bXAML is null.
            If rdrFB.Read Then
                If Not IsDBNull(rdrFB.Item("bXAML")) Then
                    If rdrFB.Item("bXAML") IsNot Nothing Then xmlnew.bXAML = rdrFB.Item("bXAML").ToString
                    If rdrFB.Item("bez") IsNot Nothing Then xmlnew.bez = rdrFB.Item("bez").ToString

                    Dim simonInclude = ""
                    Dim includeSchema = ""
                    Dim tagpos As Integer
                    Dim insertXAML = ""
                    Dim replaceTag = ""

                    ' After each replacement the search starts again from the beginning, so the
                    ' loop ends only once no include tag is found.
                    tagpos = xmlnew.bXAML.IndexOf("<SimonVis:simonInclude")

                    Do While tagpos > 0
                        Dim endpos = xmlnew.bXAML.IndexOf(">", tagpos + 1)
                        ' A tag ending in "/>" is self-closing; otherwise the match runs to the
                        ' next '>', which covers a closing tag that follows directly, e.g.
                        ' <SimonVis:simonInclude ...></SimonVis:simonInclude>.
                        If xmlnew.bXAML.Substring(endpos - 1, 2) = "/>" Then
                            simonInclude = xmlnew.bXAML.Substring(tagpos, endpos - tagpos + 1)
                        Else
                            endpos = xmlnew.bXAML.IndexOf(">", endpos + 1)
                            simonInclude = xmlnew.bXAML.Substring(tagpos, endpos - tagpos + 1)
                        End If

                        ' Reset for each tag, so a tag without IncludeSchema is replaced by an
                        ' empty string, i.e. removed.
                        insertXAML = ""

                        ' tagpos is reused here as an offset inside simonInclude; 15 is the length
                        ' of IncludeSchema=" so the substring starts at the value, e.g.
                        ' IncludeSchema="Pump" yields Pump.
                        tagpos = simonInclude.IndexOf("IncludeSchema=""")
                        If tagpos > 0 Then
                            endpos = simonInclude.IndexOf("""", tagpos + 15)
                            includeSchema = simonInclude.Substring(tagpos + 15, endpos - tagpos - 15)
                            ' The recursive call returns XAML that is already expanded, its own
                            ' includes and $DK$ markers included.
                            insertXAML = LoadSchemaXAMLBySNameAsClass(includeSchema).bXAML

                            ' ReplaceTag is only read when IncludeSchema was present; 12 is the
                            ' length of ReplaceTag=".
                            tagpos = simonInclude.IndexOf("ReplaceTag=""")
                            If tagpos > 0 Then
                                endpos = simonInclude.IndexOf("""", tagpos + 12)
                                replaceTag = simonInclude.Substring(tagpos + 12, endpos - tagpos - 12)

                                If replaceTag <> "" Then
                                    ' Items are old|new pairs: "A|B|C|D" replaces A with B, then C
                                    ' with D (index 1, then 3; index 5 stops because 4 < 6). A
                                    ' trailing odd item such as C in "A|B|C" is ignored, and a
                                    ' value without '|' changes nothing.
                                    If replaceTag.Contains("|") Then
                                        Dim splitstrings As String()
                                        splitstrings = replaceTag.Split("|")

                                        Dim index = 1
                                        Do While splitstrings.Length >= index + 1
                                            insertXAML = insertXAML.Replace(splitstrings(index - 1), splitstrings(index))
                                            index = index + 2
                                        Loop
                                    End If
                                End If
                            End If
                        End If

                        ' Replace handles every identical copy of this tag at once, so duplicates
                        ' all receive the same inserted XAML.
                        xmlnew.bXAML = xmlnew.bXAML.Replace(simonInclude, insertXAML)
                        tagpos = xmlnew.bXAML.IndexOf("<SimonVis:simonInclude")
                    Loop

                    Dim DKX = ""
                    Dim tagposDK As Integer
                    ' Markers come in pairs around a data configuration name, e.g. "$DK$T1$DK$"
                    ' gives DKX = T1. If no second marker follows, IndexOf returns -1, Substring
                    ' throws and the handler below logs the exception.
                    tagposDK = xmlnew.bXAML.IndexOf("$DK$")
                    Do While tagposDK > 0
                        DKX = ""
                        Dim endposDK = xmlnew.bXAML.IndexOf("$DK$", tagposDK + 4)
                        DKX = xmlnew.bXAML.Substring(tagposDK + 4, endposDK - tagposDK - 4)
                        DKX = DKX.Replace("$DK$", "")

                        Dim DKobj As clsDataKonfig = Nothing
                        ' Names missing from _newDataConfigCache are written as "0"; every
                        ' occurrence of the same marker is replaced in one step.
                        If _newDataConfigCache.TryGetValue(DKX, DKobj) Then

                            xmlnew.bXAML = xmlnew.bXAML.Replace("$DK$" & DKX & "$DK$", DKobj.LastValue)

                        Else
                            xmlnew.bXAML = xmlnew.bXAML.Replace("$DK$" & DKX & "$DK$", "0")

                        End If
                        tagposDK = xmlnew.bXAML.IndexOf("$DK$")
                    Loop

                End If
            End If

        Catch ex As Exception
            ' an error arised. Log it and dont do anything
            LogError(ex, True, False)
        Finally
            ' Runs on success and on failure; rdrFB can still be Nothing here if the command
            ' failed before executing.
            ReleaseFBObjects(cmdFB.Connection, cmdFB, rdrFB)
        End Try

        Return xmlnew
    End Function

    ''' <summary>
    ''' Returns every schema ordered by sName with bXAML exactly as stored, since no include or $DK$
    ''' expansion happens here, unlike LoadSchemaXAMLBySNameAsClass. On an exception the error is
    ''' logged and the rows read so far are returned.
    ''' </summary>
    Public Overrides Function LoadAllSchemaXAML() As ObservableCollection(Of clsSchemaXAML)

        Dim lschema As New ObservableCollection(Of clsSchemaXAML)

        Dim cmdFB As New FbCommand
        Dim rdrFB As FbDataReader = Nothing

        Try

            cmdFB.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")

            cmdFB.CommandText = "SELECT sName, bXAML, bez FROM TSchema order by sName"
            cmdFB.Transaction = Nothing
            cmdFB.Parameters.Clear()

            rdrFB = cmdFB.ExecuteReader

            Do While rdrFB.Read

                Dim schema As New clsSchemaXAML

                ' A null column leaves the property at whatever value clsSchemaXAML gives it.
                If Not IsDBNull(rdrFB.Item("sName")) Then
                    schema.sName = rdrFB.Item("sName").ToString
                End If

                If Not IsDBNull(rdrFB.Item("bXAML")) Then
                    schema.bXAML = rdrFB.Item("bXAML").ToString
                End If

                If Not IsDBNull(rdrFB.Item("bez")) Then
                    schema.bez = rdrFB.Item("bez").ToString
                End If

                lschema.Add(schema)

            Loop

        Catch ex As Exception
            ' an error arised. Log it and dont do anything
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(cmdFB.Connection, cmdFB, rdrFB)
        End Try

        Return lschema

    End Function

#End Region


#Region "Table TCONFIGSNMP"

    ''' <summary>
    ''' Loads all SNMP managers ordered by id, each with its read and write addresses. Returns
    ''' Nothing on any exception, so callers must tell Nothing apart from an empty collection.
    ''' </summary>
    Public Overrides Function readConfigSNMP() As ObservableCollection(Of clsConfigSNMPManager)

        Dim reader As FbDataReader = Nothing
        Dim allSNMPManager As New ObservableCollection(Of clsConfigSNMPManager)

        Dim cmdFB As New FbCommand

        Try
            cmdFB.CommandText = "SELECT * FROM TConfigSNMP ORDER BY id"
            cmdFB.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            cmdFB.Parameters.Clear()

            reader = cmdFB.ExecuteReader

            Do While reader.Read

                Dim sm = New clsConfigSNMPManager

                If Not IsDBNull(reader.Item("sname")) Then sm.SName = reader.Item("sname").ToString
                If Not IsDBNull(reader.Item("bez")) Then sm.Bez = reader.Item("bez").ToString
                If Not IsDBNull(reader.Item("ip")) Then sm.IPadresse = reader.Item("ip").ToString
                ' port, active, interval and timeout are assigned as raw objects and converted by
                ' VB to the property types, so a value that cannot convert throws and ends the
                ' whole load.
                If Not IsDBNull(reader.Item("port")) Then sm.Port = reader.Item("port")
                If Not IsDBNull(reader.Item("community")) Then sm.Community = reader.Item("community").ToString
                If Not IsDBNull(reader.Item("version")) Then sm.Version = reader.Item("version").ToString
                If Not IsDBNull(reader.Item("active")) Then sm.Aktiv = reader.Item("active")
                If Not IsDBNull(reader.Item("interval")) Then sm.Interval = reader.Item("interval")
                If Not IsDBNull(reader.Item("timeout")) Then sm.Timeout = reader.Item("timeout")
                ' Each call opens another connection while this reader is still open. An address
                ' reader that fails returns Nothing, which is then stored in ReadAddrs or
                ' WriteAddrs while this loop carries on.
                sm.ReadAddrs = readConfigSNMPReadAdd(sm.SName)
                sm.WriteAddrs = readConfigSNMPWriteAdd(sm.SName)

                allSNMPManager.Add(sm)

            Loop

            Return allSNMPManager

        Catch ex As Exception
            ' an error arised. Log it and dont do anything
            LogError(ex, True, False)

            Return Nothing

        Finally
            ReleaseFBObjects(cmdFB.Connection, cmdFB, reader)
        End Try

    End Function

#End Region

#Region "Table TCONFIGSNMPREADADDR"
    ''' <summary>
    ''' Loads the read addresses whose refsname equals the given manager name. Returns an empty
    ''' collection when none match, and Nothing after logging an exception.
    ''' </summary>
    Public Overrides Function readConfigSNMPReadAdd(refsname As String) As ObservableCollection(Of clsConfigSNMPManagerItem)

        Dim reader As FbDataReader = Nothing
        Dim allSNMPManagerItem As New ObservableCollection(Of clsConfigSNMPManagerItem)

        Dim cmdFB As New FbCommand

        Try
            cmdFB.CommandText = "SELECT * FROM TConfigSNMPReadAddr WHERE refsname = @sname"
            cmdFB.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            cmdFB.Parameters.Clear()
            cmdFB.Parameters.AddWithValue("@sname", refsname)

            reader = cmdFB.ExecuteReader

            Do While reader.Read

                Dim smItem = New clsConfigSNMPManagerItem

                If Not IsDBNull(reader.Item("refsname")) Then smItem.RefSName = reader.Item("refsname").ToString
                If Not IsDBNull(reader.Item("dk")) Then smItem.DKName = reader.Item("dk").ToString
                If Not IsDBNull(reader.Item("Oid")) Then smItem.Oid = reader.Item("oid").ToString
                If Not IsDBNull(reader.Item("cyclesinterval")) Then smItem.Cyclesinterval = reader.Item("cyclesinterval")
                If Not IsDBNull(reader.Item("timeout")) Then smItem.Timeout = reader.Item("timeout")
                If Not IsDBNull(reader.Item("faktor")) Then smItem.Faktor = reader.Item("faktor")
                ' smItem.DK is a property passed ByRef, so VB copies the out value back into it;
                ' when DKName is not in the cache, TryGetValue sets DK to Nothing.
                _newDataConfigCache.TryGetValue(smItem.DKName, smItem.DK)

                allSNMPManagerItem.Add(smItem)

            Loop

            Return allSNMPManagerItem

        Catch ex As Exception
            ' an error arised. Log it and dont do anything
            LogError(ex, True, False)

            Return Nothing

        Finally
            ReleaseFBObjects(cmdFB.Connection, cmdFB, reader)
        End Try

    End Function
    ''' <summary>
    ''' Works like readConfigSNMPReadAdd against TConfigSNMPWriteAddr, but only refsname, dk, oid
    ''' and faktor are read, so cycle interval and timeout stay unset.
    ''' </summary>
    Public Overrides Function readConfigSNMPWriteAdd(refsname As String) As ObservableCollection(Of clsConfigSNMPManagerItem)

        Dim reader As FbDataReader = Nothing
        Dim allSNMPManagerItem As New ObservableCollection(Of clsConfigSNMPManagerItem)

        Dim cmdFB As New FbCommand

        Try
            cmdFB.CommandText = "SELECT * FROM TConfigSNMPWriteAddr WHERE refsname = @sname"
            cmdFB.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            cmdFB.Parameters.Clear()
            cmdFB.Parameters.AddWithValue("@sname", refsname)

            reader = cmdFB.ExecuteReader

            Do While reader.Read

                Dim smItem = New clsConfigSNMPManagerItem

                If Not IsDBNull(reader.Item("refsname")) Then smItem.RefSName = reader.Item("refsname").ToString
                If Not IsDBNull(reader.Item("dk")) Then smItem.DKName = reader.Item("dk").ToString
                If Not IsDBNull(reader.Item("Oid")) Then smItem.Oid = reader.Item("oid").ToString
                If Not IsDBNull(reader.Item("faktor")) Then smItem.Faktor = reader.Item("faktor")
                _newDataConfigCache.TryGetValue(smItem.DKName, smItem.DK)

                allSNMPManagerItem.Add(smItem)

            Loop

            Return allSNMPManagerItem

        Catch ex As Exception
            ' an error arised. Log it and dont do anything
            LogError(ex, True, False)

            Return Nothing

        Finally
            ReleaseFBObjects(cmdFB.Connection, cmdFB, reader)
        End Try

    End Function

    ''' <summary>
    ''' Upserts the manager and then all its read and write addresses. Returns the sum of affected
    ''' rows, or -1 after logging an exception.
    ''' </summary>
    Public Overrides Function writeConfigSNMP(snmpManager As clsConfigSNMPManager) As Integer

        Dim cmdFB As New FbCommand
        Dim cmdCount As Integer = 0

        Try
            cmdFB.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")

            ' UPDATE OR INSERT ... MATCHING(SNAME) updates the row with the same SNAME or inserts
            ' a new one, so the manager name acts as the key; ID is always sent as 0.
            cmdFB.CommandText = "UPDATE OR INSERT INTO TCONFIGSNMP(ID, SNAME, BEZ, IP, PORT, COMMUNITY, VERSION, ACTIVE, INTERVAL, TIMEOUT) VALUES (@id, @sname, @bez, @ip, @port, @community, @version, @active, @interval, @timeout) MATCHING(SNAME)"
            cmdFB.Parameters.Clear()

            cmdFB.Parameters.Add("@id", 0)
            cmdFB.Parameters.Add("@sname", snmpManager.SName)
            cmdFB.Parameters.Add("@bez", snmpManager.Bez)
            cmdFB.Parameters.Add("@ip", snmpManager.IPadresse)
            cmdFB.Parameters.Add("@port", snmpManager.Port)
            cmdFB.Parameters.Add("@community", snmpManager.Community)
            cmdFB.Parameters.Add("@version", snmpManager.Version)
            cmdFB.Parameters.Add("@active", snmpManager.Aktiv)
            cmdFB.Parameters.Add("@interval", snmpManager.Interval)
            cmdFB.Parameters.Add("@timeout", snmpManager.Timeout)

            cmdCount = cmdCount + cmdFB.ExecuteNonQuery

            '##########################################################################

            cmdFB.CommandText = "UPDATE OR INSERT INTO TCONFIGSNMPREADADDR(ID, REFSNAME, DK, OID, CYCLESINTERVAL, TEILER, TIMEOUT, FAKTOR) VALUES (@id, @refsname, @dk, @oid, @cyclesinterval, @teiler, @timeout, @faktor) MATCHING (REFSNAME, DK)"

            ' Address rows are matched on (REFSNAME, DK), giving one row per data configuration
            ' name per manager. Rows whose DK is no longer in the collection are left in the
            ' table. A Nothing collection makes For Each throw, and the method returns -1.
            For Each rAdress In snmpManager.ReadAddrs

                cmdFB.Parameters.Clear()

                cmdFB.Parameters.Add("@id", 0)
                cmdFB.Parameters.Add("@refsname", rAdress.RefSName)
                cmdFB.Parameters.Add("@dk", rAdress.DKName)
                cmdFB.Parameters.Add("@oid", rAdress.Oid)
                cmdFB.Parameters.Add("@cyclesinterval", rAdress.Cyclesinterval)
                ' TEILER is always written as 1, here and for the write addresses.
                cmdFB.Parameters.Add("@teiler", 1)
                cmdFB.Parameters.Add("@timeout", rAdress.Timeout)
                cmdFB.Parameters.Add("@faktor", rAdress.Faktor)
                cmdCount = cmdCount + cmdFB.ExecuteNonQuery
            Next

            '##########################################################################

            cmdFB.CommandText = "UPDATE OR INSERT INTO TCONFIGSNMPWRITEADDR(ID, REFSNAME, DK, OID, TEILER, FAKTOR) VALUES (@id, @refsname, @dk, @oid, @teiler, @faktor) MATCHING (REFSNAME, DK)"


            For Each wAdress In snmpManager.WriteAddrs
                cmdFB.Parameters.Clear()

                cmdFB.Parameters.Add("@id", 0)
                cmdFB.Parameters.Add("@refsname", wAdress.RefSName)
                cmdFB.Parameters.Add("@dk", wAdress.DKName)
                cmdFB.Parameters.Add("@oid", wAdress.Oid)
                cmdFB.Parameters.Add("@teiler", 1)
                cmdFB.Parameters.Add("@faktor", wAdress.Faktor)
                cmdCount = cmdCount + cmdFB.ExecuteNonQuery
            Next

            '##########################################################################

            Return cmdCount

        Catch ex As Exception
            ' an error arised. Log it and dont do anything
            LogError(ex, True, False)

            Return -1

        Finally
            ReleaseDBObjects(cmdFB.Connection, cmdFB, Nothing)
        End Try

    End Function
    ''' <summary>
    ''' Deletes the manager row, then all its address rows by SName. Returns the total number of
    ''' deleted rows, 0 when no manager row matched (the address tables are then left untouched), or
    ''' -1 after logging an exception.
    ''' </summary>
    Public Overrides Function DeleteSingleConfigSNMP(snmpManager As clsConfigSNMPManager) As Integer

        Dim cmdFB As New FbCommand
        Dim cmdCount As Integer = 0
        Dim cmdCountSingle As Integer

        Try

            cmdFB.CommandText = "DELETE FROM TCONFIGSNMP WHERE SNAME = @sname"
            cmdFB.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            cmdFB.Parameters.Clear()
            cmdFB.Parameters.AddWithValue("@sname", snmpManager.SName)

            cmdCountSingle = cmdFB.ExecuteNonQuery
            ' Returning inside Try still runs Finally, so the connection is released on this path
            ' too.
            If cmdCountSingle = 0 Then
                Return 0
            Else
                cmdCount = cmdCount + cmdCountSingle
            End If

            '##########################################################################

            ' Read addresses are deleted by SName, not per item, whatever the passed object
            ' holds. Zero deleted rows is only logged as a warning when the passed object has
            ' read addresses.
            cmdFB.CommandText = "DELETE FROM TCONFIGSNMPREADADDR WHERE REFSNAME = @refsname"
            cmdFB.Parameters.Clear()
            cmdFB.Parameters.AddWithValue("@refsname", snmpManager.SName)

            cmdCountSingle = cmdFB.ExecuteNonQuery
            If cmdCountSingle = 0 AndAlso snmpManager.ReadAddrs IsNot Nothing AndAlso snmpManager.ReadAddrs.Count > 0 Then 'there are no readaddress but the snmp-manager does have readaddress
                LogInfo($"WARNING: There were no read-addresses found to delete while deleting Snmp-Manager: {snmpManager.SName}.", True, False)
            End If
            cmdCount = cmdCount + cmdCountSingle

            '##########################################################################

            ' Write addresses follow the same rule: they are always deleted by SName.
            cmdFB.CommandText = "DELETE FROM TCONFIGSNMPWRITEADDR WHERE REFSNAME = @refsname"
            cmdFB.Parameters.Clear()
            cmdFB.Parameters.AddWithValue("@refsname", snmpManager.SName)

            cmdCountSingle = cmdFB.ExecuteNonQuery
            If cmdCountSingle = 0 AndAlso snmpManager.WriteAddrs IsNot Nothing AndAlso snmpManager.WriteAddrs.Count > 0 Then 'there are no writeaddress but the snmp-manager does have writeaddress
                LogInfo($"WARNING: There were no write-addresses found to delete while deleting Snmp-Manager: {snmpManager.SName}.", True, False)
            End If
            cmdCount = cmdCount + cmdCountSingle
            '##########################################################################

            Return cmdCount

        Catch ex As Exception
            ' an error arised. Log it and dont do anything
            LogError(ex, True, False)

            Return -1

        Finally
            ReleaseDBObjects(cmdFB.Connection, cmdFB, Nothing)
        End Try

    End Function
#End Region
    ''' <summary>
    ''' Returns the ID of the TUser row whose user name and password hash both equal the given
    ''' values. ExecuteScalar yields Nothing when no row matches, and Convert.ToInt64 turns that
    ''' into 0. A logged exception also returns 0, so 0 covers both cases.
    ''' </summary>
    Public Overrides Function UserLogin(USER As clsUser) As Int64

        Dim CommandID As Int64 = 0

        Dim cmdFB As New FbCommand

        Try
            cmdFB.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")

            cmdFB.CommandText = "SELECT ID FROM TUser WHERE Benutzername=@Benutzername AND PasswortHash=@PasswortHash"
            cmdFB.Parameters.Clear()

            cmdFB.Parameters.AddWithValue("@Benutzername", USER.Benutzername)
            cmdFB.Parameters.AddWithValue("@PasswortHash", USER.PasswortHash)

            CommandID = Convert.ToInt64(cmdFB.ExecuteScalar())
        Catch ex As Exception    ' an error arised. Log it and dont do anything
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(cmdFB.Connection, cmdFB, Nothing)
        End Try

        Return CommandID

    End Function

#End Region

End Class
