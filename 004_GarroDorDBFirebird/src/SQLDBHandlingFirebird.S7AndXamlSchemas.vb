' Loads and saves S7 connection settings with their read and write definitions, and the XAML
' schemas, in a Firebird config database. Loading builds a tree: each read base row gets its read
' sub configs, matched by refsname and DB number, and is linked to the caller's parent. Saving
' goes the other way: the base row is upserted, its write configs and read bases are deleted by
' sName and written again, and each read base writes its own sub configs. Each method opens its
' own config connection through GetNewFBConnection and releases it in Finally, unless
' schreibeSchemaXAML is handed a connection. Loads log errors and return what was read; most
' writes return affected-row counts, or -1 after a logged exception.
Imports FirebirdSql.Data.FirebirdClient
Imports SiMon_Classes
Imports System.Collections.ObjectModel
Imports System.Data.Common

Partial Public Class SQLDBHandlingFirebird
    Inherits SIMON.SQLDBHandlingBase

    ''' <summary>
    ''' Reads the TS7ReadBase rows for refsname and turns each into a main config whose sub configs
    ''' come from LoadS7ReadConfig. On an exception the error is logged and the rows read so far are
    ''' returned, so an empty or short list may also mean a failure.
    ''' </summary>
    Public Overrides Function LoadS7ReadBase(refsname As String, ByRef Parent As clsConfigS7Base) As ObservableCollection(Of clsConfigS7ReadMainConfig)
        Dim Result As New ObservableCollection(Of clsConfigS7ReadMainConfig)
        Dim dbcommand As New FbCommand
        Dim reader As FbDataReader = Nothing
        Try
            dbcommand.CommandText = "SELECT * FROM TS7ReadBase where refsname=@refsname"
            dbcommand.Parameters.AddWithValue("@refsname", refsname)
            dbcommand.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            reader = dbcommand.ExecuteReader
            While reader.Read
                Dim S7 As New clsConfigS7ReadMainConfig
                S7.ID = Convert.ToInt32(reader("ID"))

                With S7
                    ' A null column leaves the matching property at its default value; the same
                    ' holds for every column read below.
                    If Not IsDBNull(reader("REFSNAME")) Then .refsName = reader("REFSNAME").ToString
                    If Not IsDBNull(reader("DBNUMBER")) Then .DBNumber = Convert.ToInt32(reader("DBNUMBER").ToString)
                    If Not IsDBNull(reader("BUFFERSIZE")) Then .BufferSize = Convert.ToInt32(reader("BUFFERSIZE").ToString)
                    If Not IsDBNull(reader("ISTAKTIV")) Then .istAktiv = Convert.ToInt32(reader("ISTAKTIV").ToString)
                    ' The sub configs are looked up with the refsName and DBNumber just read, so
                    ' those must be set first. The nested LoadS7ReadConfig opens a second
                    ' connection while this reader is still open.
                    .ReadSubConfigs = LoadS7ReadConfig(.refsName, .DBNumber, S7)

                    .Parent = Parent
                    Result.Add(S7)
                End With

            End While
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(dbcommand.Connection, dbcommand, reader)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Reads the TS7ReadConfigs rows of one read base, matched on both refsname and refdbnumber,
    ''' and links each one to Parent. Errors are logged and the partial list is returned.
    ''' </summary>
    Public Overrides Function LoadS7ReadConfig(refsname As String, refdbnumber As Integer, ByRef Parent As clsConfigS7ReadMainConfig) As ObservableCollection(Of clsConfigS7ReadSubConfig)
        Dim Result As New ObservableCollection(Of clsConfigS7ReadSubConfig)
        Dim dbcommand As New FbCommand
        Dim reader As FbDataReader = Nothing
        Try
            dbcommand.CommandText = "SELECT * FROM TS7ReadConfigs where refsname=@refsname AND refdbnumber=@refdbnumber"
            dbcommand.Parameters.AddWithValue("@refsname", refsname)
            dbcommand.Parameters.AddWithValue("@refdbnumber", refdbnumber)
            dbcommand.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            reader = dbcommand.ExecuteReader
            While reader.Read
                Dim S7 As New clsConfigS7ReadSubConfig
                S7.ID = Convert.ToInt32(reader("ID"))

                With S7
                    If Not IsDBNull(reader("REFSNAME")) Then .refsName = reader("REFSNAME").ToString
                    If Not IsDBNull(reader("REFDBNUMBER")) Then .refDBNumber = Convert.ToInt32(reader("REFDBNUMBER").ToString)
                    If Not IsDBNull(reader("MPOSITION")) Then .Position = Convert.ToInt32(reader("MPOSITION").ToString)
                    If Not IsDBNull(reader("BITPOSITION")) Then .BitPosition = Convert.ToInt32(reader("BITPOSITION").ToString)
                    If Not IsDBNull(reader("TYP")) Then .Typ = Convert.ToInt32(reader("TYP").ToString)
                    If Not IsDBNull(reader("REFDK")) Then .refDKsName = reader("REFDK").ToString
                    If Not IsDBNull(reader("ISTAKTIV")) Then .istAktiv = Convert.ToInt32(reader("ISTAKTIV").ToString)
                    .Parent = Parent

                    Result.Add(S7)
                End With

            End While
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(dbcommand.Connection, dbcommand, reader)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Saves one S7 connection with all its children and returns the sum of affected rows, deletes
    ''' included. Example: the base update gives 1, two old write configs are deleted and two
    ''' inserted, and one read base and three sub configs are deleted and inserted again, so the
    ''' total is 1+2+2+1+3+(1+3) = 13.
    ''' </summary>
    Public Overrides Function schreibeS7BySName(S7Main As clsConfigS7Base) As Integer

        Dim cmd As New FbCommand
        Dim res As Integer
        Dim tmpres As Integer = 0
        Try

            ' This connection is used only for the TS7Base upsert. The deletes and child writes
            ' are not given it and open their own.
            cmd.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            Dim tmpsqlupdate As String = "UPDATE TS7Base SET ip=@ip,rack=@rack,slot=@slot,readinterval=@readinterval,istaktiv=@istaktiv where sName=@sName"
            Dim tmpsqlstring As String = "INSERT INTO TS7Base (sname, ip, rack, slot, readinterval, istaktiv) VALUES (@sname, @ip, @rack, @slot, @readinterval, @istaktiv)"
            cmd.CommandText = tmpsqlupdate
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ip", S7Main.IP)
            cmd.Parameters.AddWithValue("@rack", S7Main.Rack)
            cmd.Parameters.AddWithValue("@slot", S7Main.Slot)
            cmd.Parameters.AddWithValue("@readinterval", S7Main.ReadInterval)
            cmd.Parameters.AddWithValue("@istaktiv", S7Main.istAktiv)
            cmd.Parameters.AddWithValue("@sName", S7Main.sName)
            ' This is an upsert: the UPDATE is tried first, and the INSERT runs only when the
            ' UPDATE touched no row. The INSERT reuses the parameter list already bound.
            res = cmd.ExecuteNonQuery

            If res = 0 Then
                cmd.CommandText = tmpsqlstring
                res = cmd.ExecuteNonQuery
            End If

            tmpres = tmpres + res

            ' The old write configs of this sName are removed before rewriting, so items left out
            ' of WriteConfigs disappear from the table. An item whose refsName equals sName then
            ' finds nothing to update and is inserted.
            tmpres = tmpres + Me.DoExecuteNonQuery("DELETE FROM TS7WriteConfigs where refsName=@refsName", DBConnectionType.Config, New List(Of DbParameter) From {New FbParameter("@refsName", S7Main.sName)})

            res = schreibeS7WriteConfig(S7Main.WriteConfigs)

            ' A sub-write counts only when the list is non-empty and the result is positive. A -1
            ' from a failed write of the write configs or read bases ends the save with -1.
            If res < 0 Then
                Return -1
            End If
            If S7Main.WriteConfigs.Count > 0 AndAlso res > 0 Then
                tmpres = tmpres + res
            End If

            ' Both read tables are cleared by sName before schreibeS7ReadBase writes the bases
            ' and, through it, their sub configs.
            tmpres = tmpres + Me.DoExecuteNonQuery("DELETE FROM TS7ReadBase where refsName=@refsName", DBConnectionType.Config, New List(Of DbParameter) From {New FbParameter("@refsName", S7Main.sName)})
            tmpres = tmpres + Me.DoExecuteNonQuery("DELETE FROM TS7ReadConfigs where refsName=@refsName", DBConnectionType.Config, New List(Of DbParameter) From {New FbParameter("@refsName", S7Main.sName)})

            res = schreibeS7ReadBase(S7Main.ReadConfigs)

            If res < 0 Then
                Return -1
            End If
            If S7Main.ReadConfigs.Count > 0 AndAlso res > 0 Then
                tmpres = tmpres + res
            End If

            ' A Return inside Try still runs Finally, which releases the connection.
            Return tmpres

        Catch ex As Exception
            LogError(ex, True, False)
            schreibeS7BySName = -1
        Finally
            Dim reader As FbDataReader = Nothing
            ReleaseFBObjects(cmd.Connection, cmd, reader)
        End Try

    End Function

    ''' <summary>
    ''' Upserts each write config keyed by refsName and refDK and returns the summed row counts. An
    ''' empty collection returns 0, and an exception stops the loop and returns -1.
    ''' </summary>
    Public Overrides Function schreibeS7WriteConfig(WriteConfigs As ObservableCollection(Of clsConfigS7WriteConfig)) As Integer

        Dim cmd As New FbCommand
        Dim res As Integer
        Dim tmpres As Integer = 0
        Try

            cmd.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            Dim tmpsqlupdate As String
            Dim tmpsqlstring As String
            tmpsqlupdate = "UPDATE TS7WriteConfigs SET dbnumber=@dbnumber,mposition=@mposition,bitposition=@bitposition,typ=@typ,istaktiv=@istaktiv where refsName=@refsName and refDK=@refDK"
            tmpsqlstring = "INSERT INTO TS7WriteConfigs (refsName,refDK,dbnumber,mposition,bitposition,typ,istaktiv) VALUES (@refsName,@refDK,@dbnumber,@mposition,@bitposition,@typ,@istaktiv)"
            For Each clsS7 As clsConfigS7WriteConfig In WriteConfigs
                cmd.CommandText = tmpsqlupdate
                ' The parameters are cleared for each item because one command is reused for every
                ' row and for both statements.
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@dbnumber", clsS7.DBNumber)
                cmd.Parameters.AddWithValue("@mposition", clsS7.Position)
                cmd.Parameters.AddWithValue("@bitposition", clsS7.BitPosition)
                cmd.Parameters.AddWithValue("@typ", clsS7.Typ)
                cmd.Parameters.AddWithValue("@istaktiv", clsS7.istAktiv)
                cmd.Parameters.AddWithValue("@refsName", clsS7.refsName)
                cmd.Parameters.AddWithValue("@refDK", clsS7.refDKsName)
                res = cmd.ExecuteNonQuery
                If res = 0 Then
                    cmd.CommandText = tmpsqlstring
                    res = cmd.ExecuteNonQuery
                End If
                tmpres = tmpres + res
            Next

            Return tmpres

        Catch ex As Exception
            LogError(ex, True, False)
            schreibeS7WriteConfig = -1
        Finally
            Dim reader As FbDataReader = Nothing
            ReleaseFBObjects(cmd.Connection, cmd, reader)
        End Try

    End Function

    ''' <summary>
    ''' Upserts each read base keyed by refsName plus dbnumber, then writes its sub configs. A
    ''' sub-config result is added only when it is positive and the list is not empty. A -1 from
    ''' schreibeS7ReadSub therefore neither lowers the total nor stops the loop.
    ''' </summary>
    Public Overrides Function schreibeS7ReadBase(ReadBase As ObservableCollection(Of clsConfigS7ReadMainConfig)) As Integer

        Dim cmd As New FbCommand
        Dim res As Integer
        Dim tmpres As Integer = 0
        Try

            cmd.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            Dim tmpsqlupdate As String
            Dim tmpsqlstring As String
            ' The update matches on refsName together with dbnumber.
            tmpsqlupdate = "UPDATE TS7ReadBase SET dbnumber=@dbnumber,buffersize=@buffersize,istaktiv=@istaktiv where refsName=@refsName and dbnumber=@dbnumber"
            tmpsqlstring = "INSERT INTO TS7ReadBase (refsName,dbnumber,buffersize,istaktiv) VALUES (@refsName,@dbnumber,@buffersize,@istaktiv)"
            For Each clsS7 As clsConfigS7ReadMainConfig In ReadBase
                cmd.CommandText = tmpsqlupdate
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@dbnumber", clsS7.DBNumber)
                cmd.Parameters.AddWithValue("@buffersize", clsS7.BufferSize)
                cmd.Parameters.AddWithValue("@istaktiv", clsS7.istAktiv)
                cmd.Parameters.AddWithValue("@refsName", clsS7.refsName)
                res = cmd.ExecuteNonQuery
                If res = 0 Then
                    cmd.CommandText = tmpsqlstring
                    res = cmd.ExecuteNonQuery
                End If
                tmpres = tmpres + res
                ' The sub configs are written with their own refsName and refDBNumber, not the
                ' values of clsS7, and on a separate connection.
                res = schreibeS7ReadSub(clsS7.ReadSubConfigs)
                If clsS7.ReadSubConfigs.Count > 0 AndAlso res > 0 Then
                    tmpres = tmpres + res
                End If
            Next

            Return tmpres

        Catch ex As Exception
            LogError(ex, True, False)
            schreibeS7ReadBase = -1
        Finally
            Dim reader As FbDataReader = Nothing
            ReleaseFBObjects(cmd.Connection, cmd, reader)
        End Try

    End Function

    ''' <summary>
    ''' Upserts read sub configs keyed by refsName, refdbnumber and refdk. Only position, bit, type
    ''' and the active flag are changed by the update. Returns the row-count sum, 0 for an empty
    ''' list, or -1 after a logged exception.
    ''' </summary>
    Public Overrides Function schreibeS7ReadSub(ReadBase As ObservableCollection(Of clsConfigS7ReadSubConfig)) As Integer

        Dim cmd As New FbCommand
        Dim res As Integer
        Dim tmpres As Integer = 0
        Try

            cmd.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            Dim tmpsqlupdate As String
            Dim tmpsqlstring As String
            tmpsqlupdate = "UPDATE TS7ReadConfigs SET mposition = @mposition,bitposition = @bitposition,typ = @typ,istaktiv = @istaktiv where refsName=@refsName and refdbnumber=@refdbnumber and refdk=@refdk"
            tmpsqlstring = "INSERT INTO TS7ReadConfigs (refsName,refdbnumber,mposition,bitposition,typ,refdk,istaktiv) VALUES (@refsName,@refdbnumber,@mposition,@bitposition,@typ,@refdk,@istaktiv)"
            For Each clsS7 As clsConfigS7ReadSubConfig In ReadBase
                cmd.CommandText = tmpsqlupdate
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@mposition", clsS7.Position)
                cmd.Parameters.AddWithValue("@bitposition", clsS7.BitPosition)
                cmd.Parameters.AddWithValue("@typ", clsS7.Typ)
                cmd.Parameters.AddWithValue("@istaktiv", clsS7.istAktiv)
                cmd.Parameters.AddWithValue("@refsName", clsS7.refsName)
                cmd.Parameters.AddWithValue("@refdbnumber", clsS7.refDBNumber)
                cmd.Parameters.AddWithValue("@refdk", clsS7.refDKsName)

                res = cmd.ExecuteNonQuery
                If res = 0 Then
                    cmd.CommandText = tmpsqlstring
                    res = cmd.ExecuteNonQuery
                End If
                tmpres = tmpres + res
            Next

            Return tmpres

        Catch ex As Exception
            LogError(ex, True, False)
            schreibeS7ReadSub = -1
        Finally
            Dim reader As FbDataReader = Nothing
            ReleaseFBObjects(cmd.Connection, cmd, reader)
        End Try

    End Function

    ''' <summary>
    ''' Returns the number of TSchema rows deleted for sName, 0 when none matched, or -1 after a
    ''' logged exception.
    ''' </summary>
    Public Overrides Function DeleteSchemaBySName(sName As String) As Integer
        Dim dbcommand As New FbCommand
        Try

            dbcommand.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")

            dbcommand.CommandText = "DELETE FROM TSchema WHERE sName=@sName"
            dbcommand.Parameters.Clear()
            dbcommand.Parameters.AddWithValue("@sName", sName)
            Return dbcommand.ExecuteNonQuery()

        Catch ex As Exception
            LogError(ex, True, False)
            DeleteSchemaBySName = -1
        Finally
            Dim reader As FbDataReader = Nothing
            ReleaseFBObjects(dbcommand.Connection, dbcommand, reader)
        End Try
    End Function

    ''' <summary>
    ''' Loads every TSchema row sorted by Bez and keeps bXAML as stored. Unlike
    ''' LoadSchemaXAMLBySName, it does not expand includes.
    ''' </summary>
    Public Overrides Function LoadSchemataXAML(Optional BackUP As Boolean = False, Optional isOnline As Boolean = False) As ObservableCollection(Of clsSchemaXAML)
        Dim Result As New ObservableCollection(Of clsSchemaXAML)
        Dim dbcommand As New FbCommand
        Dim reader As FbDataReader = Nothing

        Try
            dbcommand.CommandText = "Select * FROM TSchema"
            dbcommand.CommandText = dbcommand.CommandText & " ORDER BY Bez"
            dbcommand.Parameters.Clear()
            dbcommand.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            reader = dbcommand.ExecuteReader

            While reader.Read
                Dim tmpSchema As New clsSchemaXAML
                If Not IsDBNull(reader("Bez")) Then tmpSchema.bez = reader("Bez").ToString
                If Not IsDBNull(reader("sName")) Then tmpSchema.sName = reader("sName").ToString
                If Not reader("bXAML").Equals(DBNull.Value) Then
                    tmpSchema.bXAML = reader("bXAML").ToString
                End If
                Result.Add(tmpSchema)
                tmpSchema = Nothing
            End While

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(dbcommand.Connection, dbcommand, reader)
        End Try

        Return Result
    End Function


    ''' <summary>
    ''' Upserts a schema by sName and returns 1 whether it was updated or inserted. A DBConn
    ''' supplied by the caller is used as is, and Finally then passes Nothing for the connection, so
    ''' its lifetime stays with the caller. Without one, a new config connection is opened and
    ''' released here.
    ''' </summary>
    Public Overrides Function schreibeSchemaXAML(SchemaXAML As clsSchemaXAML, Optional DBConn As DbConnection = Nothing) As Integer
        Dim dbcommand As New FbCommand
        Dim i As Integer
        Try

            dbcommand.CommandText = "UPDATE TSchema SET bez=@bez, bXAML=@bXAML where sName=@sName"
            dbcommand.Parameters.Clear()
            dbcommand.Parameters.AddWithValue("@bez", SchemaXAML.bez)
            dbcommand.Parameters.AddWithValue("@bXAML", SchemaXAML.bXAML)
            dbcommand.Parameters.AddWithValue("@sName", SchemaXAML.sName)

            If DBConn Is Nothing Then
                dbcommand.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            Else
                dbcommand.Connection = DBConn
            End If

            i = dbcommand.ExecuteNonQuery

            ' The INSERT reuses the three bound parameters, and its own row count is not checked.
            If i = 0 Then
                dbcommand.CommandText = "INSERT INTO TSchema (bez,bXAML,sName) VALUES (@bez,@bXAML,@sName)"
                dbcommand.ExecuteNonQuery()
            End If

            Return 1

        Catch ex As Exception
            LogError(ex, True, False)
            schreibeSchemaXAML = -1
        Finally
            If DBConn Is Nothing Then
                ReleaseFBObjects(dbcommand.Connection, dbcommand, Nothing)
            Else
                ReleaseFBObjects(Nothing, dbcommand, Nothing)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Loads the XAML of one schema, sets _titel to its Bez, then replaces each simonInclude
    ''' element with the XAML of the schema it names. _titel is set only when bXAML is not null. A
    ''' missing schema returns an empty string, and an exception returns the text built up to that
    ''' point.
    ''' </summary>
    Public Overrides Function LoadSchemaXAMLBySName(sName As String, ByRef _titel As String) As String
        Dim Result As String = ""
        Dim Dbc As New FbCommand
        Dim Dtr As FbDataReader = Nothing
        Try

            Dbc.CommandText = "SELECT bXAML,bez FROM TSchema WHERE sname=@sName"
            Dbc.Parameters.Clear()
            Dbc.Parameters.AddWithValue("@sName", sName)

            Dbc.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")

            Dtr = Dbc.ExecuteReader
            If Dtr.Read Then
                If Not IsDBNull(Dtr("bXAML")) Then
                    Result = Dtr("bXAML").ToString
                    _titel = Dtr("bez").ToString

                    Dim tmpString As String = ""
                    Dim tmpStringTag As String = ""
                    Dim i As Integer
                    Dim _sName As String = ""
                    Dim _rep As String = ""
                    Dim _incTitel As String = ""

                    ' IndexOf gives -1 when no include remains, which ends the loop. The test is >
                    ' 0, so a match at index 0 is not processed.
                    i = Result.IndexOf("<SimonVis:simonInclude")
                    While i > 0
                        Dim j As Integer = Result.IndexOf(">", i + 1) 'Suche ">" ab i
                        ' A tag ending in "/>" closes itself and is the whole element. Otherwise
                        ' the first ">" ends the opening tag and the next one ends the end tag, so
                        ' the element spans both, as in <SimonVis:simonInclude
                        ' IncludeSchema="A"></SimonVis:simonInclude>.
                        If Result.Substring(j - 1, 2) = "/>" Then
                            tmpString = Result.Substring(i, j - i + 1)
                        Else
                            j = Result.IndexOf(">", j + 1) 'Suche ">" ab vorheriges
                            tmpString = Result.Substring(i, j - i + 1)
                        End If

                        'include String jetzt zum ersetzen ermitteln
                        Dim EinzelArray() As String
                        _rep = ""
                        ' 15 is the length of IncludeSchema=" so the name starts right after the
                        ' opening quote and ends at the next quote. The 12 below is the same count
                        ' for ReplaceTag=".
                        i = tmpString.IndexOf("IncludeSchema=""")
                        If i > 0 Then
                            j = tmpString.IndexOf("""", i + 15)
                            _sName = tmpString.Substring(i + 15, j - i - 15)
                            'Hier Schema Laden und klären ob es sonst noch include gibt
                            _rep = LoadSchemaXAMLBySName(_sName, _incTitel)
                            i = tmpString.IndexOf("ReplaceTag=""")
                            If i > 0 Then
                                j = tmpString.IndexOf("""", i + 12)
                                tmpStringTag = tmpString.Substring(i + 12, j - i - 12)
                                If tmpStringTag <> "" Then
                                    If tmpStringTag.Contains("|") Then
                                        ' ReplaceTag holds old|new pairs applied in order to the
                                        ' included XAML: "Red|Blue|10|20" replaces Red by Blue,
                                        ' then 10 by 20. A trailing odd item has no partner and is
                                        ' skipped: with "A|B|C", x=3 would need four items. A
                                        ' value without "|" replaces nothing.
                                        EinzelArray = tmpStringTag.Split("|")
                                        Dim x As Integer = 1
                                        While Not EinzelArray.Length < x + 1
                                            _rep = _rep.Replace(EinzelArray(x - 1), EinzelArray(x))
                                            x = x + 2
                                        End While
                                    End If
                                End If
                            End If

                        End If

                        ' Every identical occurrence of the element text is replaced at once.
                        ' Without IncludeSchema, _rep is empty and the element is simply removed.
                        Result = Result.Replace(tmpString, _rep)

                        ' The search restarts from the beginning because the replacement shifts
                        ' all later positions.
                        i = Result.IndexOf("<SimonVis:simonInclude")
                    End While
                End If
            End If

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(Dbc.Connection, Dbc, Dtr)
        End Try
        Return Result
    End Function

End Class
