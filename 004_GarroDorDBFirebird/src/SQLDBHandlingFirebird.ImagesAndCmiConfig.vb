' Reads and writes configuration rows in the Firebird configuration database: it deletes Beckhoff
' instances together with their read and write blocks, stores and loads images as binary data, and
' saves or loads CMI CGI and UDP CMI settings. Each method that touches the database opens its own
' connection through GetNewFBConnection, runs parameterized statements on a single FbCommand, and
' releases the connection and command in its Finally block, so calls share no open connection.
' Write methods return the affected row count, or -1 after logging an error. Several writers first
' try an UPDATE and fall back to an INSERT when no row matched. The UDP write loader also looks up
' each row's refSName in _newDataConfigCache to attach DataKonfig.
Imports SiMon_Classes
Imports FirebirdSql.Data.FirebirdClient
Imports System.Collections.ObjectModel

Partial Public Class SQLDBHandlingFirebird
    Inherits SIMON.SQLDBHandlingBase

    ''' <summary>
    ''' Deletes the instance row first and then its dependent block rows by REFSNAME, and returns
    ''' the sum of all affected rows. For example, 1 instance, 3 read blocks and 2 write blocks give
    ''' 1 + 3 + 2 = 6. It returns 0 if no instance row matched, and -1 if any statement throws.
    ''' </summary>
    Public Overrides Function DeleteSingleConfigBeckhoffFromDB(ByVal beckhoffInstance As clsConfigBeckhoffNet) As Integer

        ' One command object is reused for all three DELETEs, so each step replaces CommandText
        ' and clears the parameters before binding its own.
        Dim firebirdBeckhoffInstanceCMD As FbCommand = New FbCommand()
        Dim table_return_value As Integer = 0

        Try

            firebirdBeckhoffInstanceCMD.CommandText = "Delete FROM TCONFIGBECKHOFFINSTANCES WHERE SNAME = @sname"
            firebirdBeckhoffInstanceCMD.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            firebirdBeckhoffInstanceCMD.Parameters.Clear()
            firebirdBeckhoffInstanceCMD.Parameters.AddWithValue("@sname", beckhoffInstance.sName)
            Dim return_value_table As Integer = firebirdBeckhoffInstanceCMD.ExecuteNonQuery()

            ' When no instance row matched, the method returns at once and leaves the block tables
            ' untouched, so a missing instance never removes orphan blocks.
            If return_value_table = 0 Then
                Return 0
            Else
                table_return_value += return_value_table
            End If

            'Now delete ReadBlocks of this PLC Instance
            ' -----------------------------------------------------------------------
            If (beckhoffInstance.ReadBlock.Count > 0) Then
                ' Runs only when the in-memory ReadBlock list is non-empty. Block rows in the
                ' database for an instance whose list is empty stay in place.
                firebirdBeckhoffInstanceCMD.CommandText = "Delete FROM TCONFIGBECKHOFFRBLOCKS WHERE REFSNAME = @refsname"
                firebirdBeckhoffInstanceCMD.Parameters.Clear()
                firebirdBeckhoffInstanceCMD.Parameters.AddWithValue("@refsname", beckhoffInstance.sName)
                return_value_table = firebirdBeckhoffInstanceCMD.ExecuteNonQuery()

                If return_value_table = 0 Then
                    ' Zero deleted read blocks is only logged as a warning and does not change the
                    ' result. The instance row is already deleted at this point.
                    LogInfo(String.Format("WARNING: There were no readblocks found to delete while deleting BeckhoffInstance: {0}.",
                                beckhoffInstance.sName), True, False)
                End If
                table_return_value += return_value_table
            End If

            'Now delete WriteBlocks of this PLC Instance
            ' -----------------------------------------------------------------------
            If (beckhoffInstance.WriteBlock.Count > 0) Then
                ' Follows the same pattern as the read blocks: it runs only when WriteBlock has
                ' entries, and a zero count is logged, not treated as failure.
                firebirdBeckhoffInstanceCMD.CommandText = "Delete FROM TCONFIGBECKHOFFWBLOCKS WHERE REFSNAME = @refsname"
                firebirdBeckhoffInstanceCMD.Parameters.Clear()
                firebirdBeckhoffInstanceCMD.Parameters.AddWithValue("@refsname", beckhoffInstance.sName)
                return_value_table = firebirdBeckhoffInstanceCMD.ExecuteNonQuery()

                If return_value_table = 0 Then
                    LogInfo(String.Format("WARNING: While deleting BeckhoffInstance: {0}, were no writeblocks found to delete.",
                                beckhoffInstance.sName), True, False)
                End If
                table_return_value += return_value_table
            End If

            Return table_return_value

        Catch exp As Exception
            LogError(exp, True, False)
            ' Statements that ran before the exception are not undone here, so -1 can follow a
            ' partial delete.
            Return -1

        Finally
            ' Releases the connection and command whether the method returned normally, returned
            ' early with 0, or failed.
            ReleaseDBObjects(firebirdBeckhoffInstanceCMD.Connection, firebirdBeckhoffInstanceCMD, Nothing)
        End Try

    End Function

#Region "Bildspeicherung"
    ''' <summary>
    ''' Saves an image record. An ID of 0 means a new row whose ID the database assigns. Any other
    ''' ID is an upsert that first updates by ID and, if nothing matched, inserts with that explicit
    ''' ID. Returns the affected row count, or -1 on error.
    ''' </summary>
    Public Overrides Function schreibeBild(ByVal Bild As clsBilder) As Integer
        Dim CMD As New FbCommand
        Dim result As Integer = 0

        Try

            CMD.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")

            ' The ID check chooses the statement before the shared parameters are bound, because
            ' pfad, orgname and binary are common to both statements.
            If Bild.ID = 0 Then
                CMD.CommandText = "INSERT INTO TBilder (pfad,orgname,binarydata) VALUES (@pfad,@orgname,@binary)"
            Else
                CMD.CommandText = "UPDATE TBilder SET pfad=@pfad, orgname=@orgname, binarydata=@binary where ID=@ID"
            End If
            CMD.Parameters.Clear()
            CMD.Parameters.AddWithValue("@pfad", Bild.pfad)
            CMD.Parameters.AddWithValue("@orgname", Bild.Orgname)
            CMD.Parameters.AddWithValue("@binary", Bild.Binary)

            ' @ID is bound only in the update branch, because the insert for a new record does not
            ' reference it.
            If Bild.ID = 0 Then
                Return CMD.ExecuteNonQuery()
            Else
                CMD.Parameters.AddWithValue("@ID", Bild.ID)
                result = CMD.ExecuteNonQuery()
                ' Example: an image with ID 5 that does not exist in TBilder updates 0 rows. The
                ' INSERT below then reuses the already bound parameters, including @ID = 5, and
                ' returns 1.
                If (result = 0) Then
                    'Wenn kein update-> insert
                    CMD.CommandText = "INSERT INTO TBilder (pfad,orgname,binarydata,ID) VALUES (@pfad,@orgname,@binary,@ID)"
                    result = CMD.ExecuteNonQuery()
                End If
                Return result
            End If

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseFBObjects(CMD.Connection, CMD, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Deletes one image row by primary key. Returns 1 if it existed, 0 if not, and -1 after
    ''' logging an exception.
    ''' </summary>
    Public Overrides Function DeleteBildByID(ByVal ID As Long) As Integer
        Dim CMD As New FbCommand
        Try

            CMD.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            CMD.CommandText = "DELETE FROM TBILDER WHERE ID=@ID"
            CMD.Parameters.Clear()
            CMD.Parameters.AddWithValue("@ID", ID)

            Return CMD.ExecuteNonQuery()

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseFBObjects(CMD.Connection, CMD, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Loads all image rows sorted by pfad. The binary column is selected and copied only when
    ''' withBinary is True, which keeps list loads light. Null pfad or Orgname columns leave the
    ''' clsBilder defaults in place.
    ''' </summary>
    Public Overrides Function LoadBilder(Optional ByVal Upload As Boolean = False,
                                         Optional ByVal withBinary As Boolean = False) As ObservableCollection(Of clsBilder)
        Dim result As New ObservableCollection(Of clsBilder)
        Dim CMD As FbCommand = New FbCommand
        Dim reader As FbDataReader = Nothing

        Try

            If withBinary = True Then
                CMD.CommandText = "SELECT ID,pfad,Orgname,binarydata FROM TBilder"
            Else
                CMD.CommandText = "SELECT ID,pfad,Orgname FROM TBilder"
            End If
            ' The ORDER BY is appended after either SELECT variant, so both queries return rows in
            ' the same order.
            CMD.CommandText += " ORDER BY pfad"
            CMD.Parameters.Clear()
            CMD.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            reader = CMD.ExecuteReader()

            Dim helpNFBild As New clsBilder
            While reader.Read
                ' A fresh object is created on every row, so each collection entry is a separate
                ' instance even though helpNFBild is reassigned each time.
                Dim newFBild As New clsBilder
                newFBild.ID = Convert.ToInt32(reader("ID"))
                helpNFBild = newFBild

                If Not PortingFromFramework.IsDBNull(reader("pfad")) Then
                    helpNFBild.pfad = reader("pfad").ToString
                End If

                If Not PortingFromFramework.IsDBNull(reader("Orgname")) Then
                    helpNFBild.Orgname = reader("Orgname").ToString
                End If

                If withBinary = True Then
                    If Not PortingFromFramework.IsDBNull(reader("binarydata")) Then
                        ' Reading binarydata is nested under withBinary because the column only
                        ' exists in the result set when it was selected. Reading it otherwise
                        ' would fail the lookup.
                        helpNFBild.Binary = CType(reader("binarydata"), Byte())
                    End If
                End If
                'first make a reference, and next add the object to the collection!
                result.Add(helpNFBild)

            End While

        Catch ex As Exception
            ' On an exception, the collection is still returned with the rows read before the
            ' failure, not Nothing.
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(CMD.Connection, CMD, reader)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Loads a single image including its binary data. It returns Nothing when no row has this ID.
    ''' If several rows were returned, the object built from the last one is kept, because result is
    ''' replaced on each row.
    ''' </summary>
    Public Overrides Function LoadBildWithBinaryByID(ByVal _id As Long) As clsBilder
        Dim result As clsBilder = Nothing
        Dim CMD As FbCommand = New FbCommand
        Dim reader As FbDataReader = Nothing
        Try

            CMD.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            ' SELECT * is used here, so the reader must expose the pfad, Orgname and binarydata
            ' columns that the loop reads by name.
            CMD.CommandText = "SELECT * FROM TBilder WHERE id=@id"
            CMD.Parameters.Clear()
            CMD.Parameters.AddWithValue("@id", _id)

            reader = CMD.ExecuteReader()

            While reader.Read
                Dim newFBild As New clsBilder
                newFBild.ID = Convert.ToInt32(reader("ID"))
                result = newFBild

                If Not PortingFromFramework.IsDBNull(reader("pfad")) Then
                    result.pfad = reader("pfad").ToString
                End If

                If Not PortingFromFramework.IsDBNull(reader("Orgname")) Then
                    result.Orgname = reader("Orgname").ToString
                End If

                If Not PortingFromFramework.IsDBNull(reader("binarydata")) Then
                    result.Binary = CType(reader("binarydata"), Byte())
                End If

            End While

        Catch ex As Exception
            ' After logging, the method returns whatever result holds: Nothing if no row was read,
            ' or a partly filled object if reading a column failed.
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(CMD.Connection, CMD, reader)
        End Try
        Return result
    End Function

#End Region

#Region "Config CMI-CGI-DATA"
    ''' <summary>
    ''' Upserts a CMI CGI data mapping keyed by divtag. It updates refSName for an existing divtag,
    ''' or inserts a new row when none matched. Returns 1 for an insert, the update count otherwise,
    ''' and -1 on error.
    ''' </summary>
    Public Overrides Function schreibeConfigCMICGIDATA(ByVal Config As clsConfigCMICGIDATA) As Integer
        Dim CMD As New FbCommand
        Try

            CMD.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            CMD.CommandText = "UPDATE TCONFIGCMICGIDATA SET refSName=@refSName where divtag=@divtag"
            CMD.Parameters.Clear()
            CMD.Parameters.AddWithValue("@refSName", Config.refSName)
            CMD.Parameters.AddWithValue("@divtag", Config.divTag)
            Dim ret As Integer = CMD.ExecuteNonQuery()

            If ret = 0 Then  'wenn nicht geupdatet, dann inserten
                ' The INSERT reuses the parameters already bound for the UPDATE, so nothing is
                ' cleared or re-added between the two statements.
                CMD.CommandText = "INSERT INTO TCONFIGCMICGIDATA (refSName,  divtag) VALUES (@refSName, @divtag)"
                ret = CMD.ExecuteNonQuery()
            End If
            Return ret

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseFBObjects(CMD.Connection, CMD, Nothing)
        End Try
    End Function
#End Region

#Region "Config CMI-CGI-INET"
    ''' <summary>
    ''' Upserts CMI CGI network settings keyed by bez. An existing row has its ip, cgi, credentials
    ''' and interval overwritten; otherwise a new row is inserted with the same six values.
    ''' </summary>
    Public Overrides Function schreibeConfigCMICGINET(ByVal Config As clsConfigCMICGINET) As Integer
        Dim CMD As New FbCommand
        Try

            CMD.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            CMD.CommandText = "UPDATE TCONFIGCMICGINET SET ip=@ip, cgi=@cgi, username=@username, pass=@pass, interval=@interval where bez=@bez"
            CMD.Parameters.Clear()
            CMD.Parameters.AddWithValue("@ip", Config.ip)
            CMD.Parameters.AddWithValue("@cgi", Config.cgi)
            CMD.Parameters.AddWithValue("@username", Config.username)
            CMD.Parameters.AddWithValue("@pass", Config.pass)
            CMD.Parameters.AddWithValue("@interval", Config.interval)
            CMD.Parameters.AddWithValue("@bez", Config.bez)
            Dim ret As Integer = CMD.ExecuteNonQuery()

            If ret = 0 Then  'wenn nicht geupdatet, dann inserten
                ' This runs only when the UPDATE matched no row with this bez, so two calls with
                ' the same bez leave a single row.
                CMD.CommandText = "INSERT INTO TCONFIGCMICGINET (ip,cgi,username,pass,interval,bez) VALUES (@ip,@cgi,@username,@pass,@interval,@bez)"
                ret = CMD.ExecuteNonQuery()
            End If
            Return ret

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseFBObjects(CMD.Connection, CMD, Nothing)
        End Try
    End Function
#End Region

#Region "Config UDPCMI"
    ''' <summary>
    ''' Routes the record to the read or write table according to table. Any other enum value writes
    ''' nothing and returns 0.
    ''' </summary>
    Public Overrides Function schreibeUDPCMI(ByVal UDPCMI As clsConfigUDPCMI, ByVal table As clsConfigUDPCMI.CMIReadWrite) As Integer

        Select Case table
            Case clsConfigUDPCMI.CMIReadWrite.Write
                Return schreibeUDPCMIWRITE(UDPCMI)
            Case clsConfigUDPCMI.CMIReadWrite.Read
                Return schreibeUDPCMIREAD(UDPCMI)
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' Always inserts a new row into the read table and never updates one, so saving the same
    ''' mapping twice produces two rows. Returns 1 on success and -1 after logging an error.
    ''' </summary>
    Public Overrides Function schreibeUDPCMIREAD(ByVal UDPCMI As clsConfigUDPCMI) As Integer
        Dim CMD As New FbCommand
        Try
            CMD.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")

            'Immer ein neuer Add
            CMD.CommandText = "INSERT INTO TCONFIGUDPCMIREAD (ip,knoten,pdo,analog_digital,refSName,faktor) VALUES (@ip,@knoten,@pdo,@analog_digital,@refSName,@faktor)"

            CMD.Parameters.Clear()
            CMD.Parameters.AddWithValue("@ip", UDPCMI.ipadresse)
            CMD.Parameters.AddWithValue("@knoten", UDPCMI.knoten)
            CMD.Parameters.AddWithValue("@pdo", UDPCMI.pdo)
            ' The value type is stored as a single character: analog becomes "a" and digital
            ' becomes "d". readConfigUDPCMIWRITEfromDB maps "a" back to analog and anything else
            ' to digital.
            Select Case UDPCMI.analogdigital
                Case clsConfigUDPCMI.CMIvalueType.analog
                    CMD.Parameters.AddWithValue("@analog_digital", "a")
                Case clsConfigUDPCMI.CMIvalueType.digital
                    CMD.Parameters.AddWithValue("@analog_digital", "d")
            End Select
            CMD.Parameters.AddWithValue("@refSName", UDPCMI.refSName)
            CMD.Parameters.AddWithValue("@raw", UDPCMI.raw)
            CMD.Parameters.AddWithValue("@raw_value", UDPCMI.raw_value)
            CMD.Parameters.AddWithValue("@faktor", UDPCMI.Faktor)

            'For a new record, the result = 1
            Dim ret As Integer = CMD.ExecuteNonQuery()
            Return ret

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseFBObjects(CMD.Connection, CMD, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Inserts one mapping into the write table, which also stores raw, raw_value and aktiv. As
    ''' with the read table, there is no duplicate check, and the return value is 1 on success or -1
    ''' on error.
    ''' </summary>
    Public Overrides Function schreibeUDPCMIWRITE(ByVal UDPCMI As clsConfigUDPCMI) As Integer
        Dim CMD As New FbCommand
        Try
            CMD.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")

            'Immer ein neuer Add
            CMD.CommandText = "INSERT INTO TCONFIGUDPCMIWRITE (ip,knoten,pdo,analog_digital,refSName,raw,raw_value,aktiv,faktor) VALUES (@ip,@knoten,@pdo,@analog_digital,@refSName,@raw,@raw_value,@aktiv,@faktor)"

            CMD.Parameters.Clear()
            CMD.Parameters.AddWithValue("@ip", UDPCMI.ipadresse)
            CMD.Parameters.AddWithValue("@knoten", UDPCMI.knoten)
            CMD.Parameters.AddWithValue("@pdo", UDPCMI.pdo)
            Select Case UDPCMI.analogdigital
                Case clsConfigUDPCMI.CMIvalueType.analog
                    CMD.Parameters.AddWithValue("@analog_digital", "a")
                Case clsConfigUDPCMI.CMIvalueType.digital
                    CMD.Parameters.AddWithValue("@analog_digital", "d")
            End Select
            CMD.Parameters.AddWithValue("@refSName", UDPCMI.refSName)
            CMD.Parameters.AddWithValue("@raw", UDPCMI.raw)
            CMD.Parameters.AddWithValue("@raw_value", UDPCMI.raw_value)
            CMD.Parameters.AddWithValue("@aktiv", UDPCMI.aktiv)
            CMD.Parameters.AddWithValue("@faktor", UDPCMI.Faktor)

            'For a new record, the result = 1
            Dim ret As Integer = CMD.ExecuteNonQuery()
            Return ret


        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseFBObjects(CMD.Connection, CMD, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Loads every CGI network configuration row. Each column is copied only when it is not null,
    ''' so null columns keep the defaults of clsConfigCMICGINET. On an exception, the rows read so
    ''' far are returned.
    ''' </summary>
    Public Overrides Function readConfigCMICGINETfromDB() As ObservableCollection(Of clsConfigCMICGINET)
        Dim result As New ObservableCollection(Of clsConfigCMICGINET)
        Dim CMD As FbCommand = New FbCommand
        Dim reader As FbDataReader = Nothing

        Try

            CMD.CommandText = "SELECT ID, bez, ip, cgi, username, pass, interval FROM TCONFIGCMICGINET"
            CMD.Parameters.Clear()
            CMD.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            reader = CMD.ExecuteReader()

            While reader.Read
                Dim konfig As New clsConfigCMICGINET

                If Not PortingFromFramework.IsDBNull(reader("ID")) Then
                    konfig.ID = Convert.ToInt32(reader("ID"))
                End If
                If Not PortingFromFramework.IsDBNull(reader("bez")) Then
                    konfig.bez = reader("bez").ToString
                End If
                If Not PortingFromFramework.IsDBNull(reader("ip")) Then
                    konfig.ip = reader("ip").ToString
                End If
                If Not PortingFromFramework.IsDBNull(reader("cgi")) Then
                    konfig.cgi = reader("cgi").ToString
                End If
                If Not PortingFromFramework.IsDBNull(reader("username")) Then
                    konfig.username = reader("username").ToString
                End If
                If Not PortingFromFramework.IsDBNull(reader("pass")) Then
                    konfig.pass = reader("pass").ToString
                End If
                If Not PortingFromFramework.IsDBNull(reader("interval")) Then
                    ' interval is converted with Convert.ToInt32, so a non-numeric stored value
                    ' throws. Loading then ends in the Catch block with the rows collected so far.
                    konfig.interval = Convert.ToInt32(reader("interval"))
                End If

                'first make a reference, and next add the object to the collection!
                result.Add(konfig)

            End While

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(CMD.Connection, CMD, reader)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Builds one clsConfigUDPCMI per row of the write table, marks each as Write, and attaches the
    ''' matching data configuration from the cache. Unlike the other loaders, it returns Nothing on
    ''' an exception instead of a partial collection.
    ''' </summary>
    Public Overrides Function readConfigUDPCMIWRITEfromDB() As ObservableCollection(Of clsConfigUDPCMI)
        Dim reader As FbDataReader = Nothing
        Dim konfig As clsConfigUDPCMI
        Dim result As New ObservableCollection(Of clsConfigUDPCMI)
        Dim CMD As FbCommand = New FbCommand

        Try

            CMD.CommandText = "SELECT * FROM TConfigUDPCMIWrite"
            CMD.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            reader = CMD.ExecuteReader()

            While reader.Read
                konfig = New clsConfigUDPCMI

                If Not PortingFromFramework.IsDBNull(reader("ip")) Then
                    konfig.ipadresse = reader("ip").ToString
                End If
                If Not PortingFromFramework.IsDBNull(reader("pdo")) Then
                    konfig.pdo = reader("pdo")
                End If
                If Not PortingFromFramework.IsDBNull(reader("knoten")) Then
                    konfig.knoten = reader("knoten")
                End If
                If Not PortingFromFramework.IsDBNull(reader("analog_digital")) Then
                    ' Only the exact string "a" maps to analog. Any other non-null value,
                    ' including "d", becomes digital.
                    If reader("analog_digital").ToString = "a" Then
                        konfig.analogdigital = clsConfigUDPCMI.CMIvalueType.analog
                    Else
                        konfig.analogdigital = clsConfigUDPCMI.CMIvalueType.digital
                    End If
                End If
                If Not PortingFromFramework.IsDBNull(reader("raw")) Then
                    konfig.raw = CInt(reader("raw"))
                End If
                If Not PortingFromFramework.IsDBNull(reader("raw_value")) Then
                    konfig.raw_value = CDbl(reader("raw_value"))
                End If
                If Not PortingFromFramework.IsDBNull(reader("aktiv")) Then
                    konfig.aktiv = CInt(reader("aktiv"))
                End If
                If Not PortingFromFramework.IsDBNull(reader("refsName")) Then
                    konfig.refSName = reader("refsName").ToString
                End If
                If Not PortingFromFramework.IsDBNull(reader("faktor")) Then
                    konfig.Faktor = reader("faktor")
                End If

                ' Tags the object with its source table, because the same class is used for both
                ' read and write mappings.
                konfig.ReadOrWrite = clsConfigUDPCMI.CMIReadWrite.Write

                ' Passing the DataKonfig property ByRef makes VB copy the out value back into the
                ' property after the call. DataKonfig is therefore overwritten on every row,
                ' either with the cached entry or with the default when there is no match.
                Me._newDataConfigCache.TryGetValue(konfig.refSName, konfig.DataKonfig) 'returns nothing, if refsName is not defined in dict newDataConfigCache

                result.Add(konfig)

            End While
            ' The Return happens inside the Try, so the Finally block still releases the reader,
            ' command and connection before the caller receives the collection.
            Return result

        Catch ex As Exception
            LogError(ex, True, False)
            Return Nothing
        Finally
            ReleaseFBObjects(CMD.Connection, CMD, reader)
        End Try
    End Function

#End Region

End Class
