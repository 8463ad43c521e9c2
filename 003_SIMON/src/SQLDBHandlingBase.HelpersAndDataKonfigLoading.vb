' Helper methods of the database handler class: data-config lookups, formula reference extraction,
' string/stream and XML conversions, a load of data configs from the TDataKonfig table, and the
' entry points for writing a last value. The lookup and write methods search the shared in-memory
' cache _newDataConfigCache, so they only see configs already loaded into it. LoadDataKonfig
' builds a parameterised SELECT from a clsDKLoadInput, fills a dictionary keyed by sName, then
' loads blob values for it. Many methods catch exceptions, log them through LogError(ex, True,
' False) and return a fallback ("", 0, -1 or Nothing) instead of rethrowing, so callers must check
' for those values.
Imports System.Collections.ObjectModel
Imports System.Data.Common
Imports System.IO
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
Imports SiMon_Classes
Imports System.Net
Imports WebSockets.Common

Partial Public MustInherit Class SQLDBHandlingBase
    Implements ISingleDBHandler, IDBHandlerDataVis, IDBHandlerConnections, IDBTableCreator, IDBUpdater,
               IDBCommonQueries, IDBEvents, IDBHandlerHistory, IDBHandlerAPI, IDBHandlerApiKeys, IDBHandlerBACNet, IDBHandlerBasicUDP, IDBHandlerBeckhoff, IDBHandlerBilder, IDBHandlerCMI, IDBHandlerDataKonfigs, IDBHandlerExport, IDBHandlerFilterIN, IDBHandlerFormel, IDBHandlerKNX, IDBHandlerLastgang, IDBHandlerMacro, IDBHandlerMailing, IDBHandlerMeldung, IDBHandlerModBus, IDBHandlerMQTT, IDBHandlerNeuralNet, IDBHandlerOPC, IDBHandlerRegel, IDBHandlerS7, IDBHandlerXAMLSchema, IDBHandlerSNMP, IDBHandlerUser, IDBHandlerWebsocketConnector, IDBHandlerWWWSchema, IDBHandlerXNSystem


#Region "Get Specialised Data"

#Region "Bilder"


    ''' <summary>
    ''' Checks if the Images in the image table are present in the destination path.
    ''' </summary>
    Public Sub CheckImages(Optional BilderColl As ObservableCollection(Of clsBilder) = Nothing)
        ' Exceptions from loading the image list end the whole check and are logged here;
        ' exceptions for a single image are caught per item further down, so the loop continues
        ' with the next image.
        Try
            Dim myBilder As New ObservableCollection(Of clsBilder)
            myBilder = LoadBilder(False, False)
            ' Each image's pfad is taken as relative to this destination, combined with
            ' Path.Combine below.
            Dim destPath = DBCache.BilderDestPath


            For Each aktItem As clsBilder In myBilder
                ' The directory is created lazily inside the loop, so it is only made when at
                ' least one image exists.
                If Not Directory.Exists(destPath) Then
                    Directory.CreateDirectory(destPath)
                End If
                ' Entries with no path are skipped; they have no file name to check.
                If Not String.IsNullOrEmpty(aktItem.pfad) Then
                    If Not File.Exists(Path.Combine(destPath, aktItem.pfad)) Then
                        Try
                            ' The list from LoadBilder(False, False) is loaded without binaries,
                            ' so the binary is fetched by ID only for images whose file is
                            ' missing, keeping the full list load light.
                            aktItem = LoadBildWithBinaryByID(aktItem.ID)
                            If aktItem.Binary IsNot Nothing Then

                            End If
                        Catch ex As Exception
                            LogError(ex, True, False)
                        End Try
                    End If


                End If
            Next
        Catch ex As Exception
            LogError(ex, True, False)
        End Try

    End Sub


#End Region 'Bilder

#Region "DataKonfig"


    ''' <summary>
    ''' Returns the fieldname of DkobjColl dependig ont he datatype
    ''' </summary>
    ''' <returns>String.</returns>
    Public Function GetDKDBFieldNameByType(mytype As clsDataKonfig.DataKonfigTyp) As String
        ' Maps a value type to the TDataKonfig column holding its last value. String and XAML
        ' share lastvaluetext; _nix and any unlisted type give "", as does the fallback after a
        ' caught error.
        Try
            Select Case mytype
                Case clsDataKonfig.DataKonfigTyp._nix
                    Return ""
                Case clsDataKonfig.DataKonfigTyp._Integer
                    Return "lastvalueint"
                Case clsDataKonfig.DataKonfigTyp._Bool
                    Return "lastvaluebool"
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    Return "lastvaluenumeric"
                Case clsDataKonfig.DataKonfigTyp._String
                    Return "lastvaluetext"
                Case clsDataKonfig.DataKonfigTyp._XAML
                    Return "lastvaluetext"
                Case clsDataKonfig.DataKonfigTyp._DateTime
                    Return "lastvaluedatetime"
                Case Else
                    Return ""

            End Select


        Catch ex As Exception
            LogError(ex, True, False)
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Gets the bez of a datakonfig by it's ID
    ''' </summary>
    ''' <returns>String.</returns>
    Public Function getBezDataKonfigFromID(ID As Long) As String
        Dim temp = ""
        Try
            ' Linear scan over the cached values by ID; returns "" when no config with that ID is
            ' cached.
            Dim dkzuholen As clsDataKonfig = (From x In _newDataConfigCache.Values
                                              Where x.ID = ID).FirstOrDefault()
            If Not IsNothing(dkzuholen) Then
                temp = dkzuholen.bez
            End If
        Catch ex As Exception
            LogError(ex, True, False)
        End Try

        Return temp
    End Function

    ''' <summary>
    ''' Returns the cached config's value type for the ID, or the enum value 0 when the ID is not in
    ''' the cache or the lookup fails.
    ''' </summary>
    Public Function getValueTypDataKonfigFromID(ID As Long) As clsDataKonfig.DataKonfigTyp
        Dim temp As clsDataKonfig.DataKonfigTyp = 0
        Try
            Dim dkzuholen As clsDataKonfig = (From x In _newDataConfigCache.Values
                                              Where x.ID = ID).FirstOrDefault()
            If Not IsNothing(dkzuholen) Then
                temp = dkzuholen.valuetyp
            End If
        Catch ex As Exception
            LogError(ex, True, False)
        End Try

        Return temp
    End Function

    ''' <summary>
    ''' Returns the cached config's Dezimalen for refid, or 0 when it is not cached, so 0 cannot
    ''' distinguish a missing config from one with no decimals.
    ''' </summary>
    Public Function getDez(refid As Long) As Long
        Dim temp As Long = 0
        Try
            Dim DKzuholen As clsDataKonfig = (From x In _newDataConfigCache.Values
                        Where x.ID = refid).FirstOrDefault()
            If DKzuholen IsNot Nothing Then
                temp = DKzuholen.Dezimalen
            End If
        Catch ex As Exception
            LogError(ex, True, False)
        End Try

        Return temp
    End Function

    ''' <summary>
    ''' Writes value into the clsValueDate field matching the config's value type. Bool is stored as
    ''' an integer, e.g. True becomes 1. A failed conversion is logged and leaves the field
    ''' unchanged; an unlisted type sets nothing.
    ''' </summary>
    Private Sub SetValueDependingOnValueType(dk As clsDataKonfig, ByRef valDate As clsValueDate, value As Object)
        Try
            Select Case dk.valuetyp
                Case clsDataKonfig.DataKonfigTyp._Bool
                    valDate.WertBool = Convert.ToInt32(Convert.ToBoolean(value))
                Case clsDataKonfig.DataKonfigTyp._Integer
                    valDate.WertInt = Convert.ToInt32(value)
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    valDate.WertNumeric = Convert.ToDouble(value)
                Case clsDataKonfig.DataKonfigTyp._String
                    valDate.WertText = Convert.ToString(value)
                Case clsDataKonfig.DataKonfigTyp._XAML
                    valDate.WertText = Convert.ToString(value)
                Case clsDataKonfig.DataKonfigTyp._DateTime
                    valDate.WertDateTime = Convert.ToDateTime(value)
            End Select
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Collects the data-config names referenced in a formula, in first-seen order without
    ''' duplicates. Three syntaxes are scanned in turn: SI.Wert("name") or
    ''' SI.DKBeforeLastValue("name"), then &lt;&lt;name&gt;&gt;, then {{name}}. Each match is
    ''' rewritten to $DataKonfig:name$ in the local copy only so the next IndexOf finds the
    ''' following occurrence; only the name list is returned.
    ''' </summary>
    Public Function FindDKForFormel(formelText As String) As ObservableCollection(Of String)
        Dim result As New ObservableCollection(Of String)

        Try

            'Replace all SI-Commands by their DKObj equivalent
            If (formelText.Contains("SI.Wert(""") OrElse formelText.Contains("SI.DKBeforeLastValue(""")) AndAlso formelText.Contains(""")") Then
                ' checkLength is the length of the opening text: 9 for SI.Wert(" and 22 for
                ' SI.DKBeforeLastValue(". Example: for SI.Wert("Temp1") the start is 0 and the
                ' closing quote-parenthesis is at 14, so Substring(9, 14-0-9) gives Temp1 and
                ' Remove(0, 16) drops the whole call.
                Dim startindex, stopindex, endsearchindex As Long
                Dim checkLength As Long = 0
                startindex = 0
                stopindex = 0
                endsearchindex = 0
                checkLength = 9
                startindex = formelText.IndexOf("SI.Wert(""")
                ' SI.Wert calls are consumed first; only once none remain is the DKBeforeLastValue
                ' form searched, with its longer prefix.
                If startindex < 0 Then
                    startindex = formelText.IndexOf("SI.DKBeforeLastValue(""")
                    checkLength = 22
                End If
                stopindex = formelText.IndexOf(""")")
                endsearchindex = formelText.IndexOf(""")", Convert.ToInt32(startindex))
                While (startindex >= 0 AndAlso stopindex >= 0)
                    ' A closing ") that lies before the current start belongs to something else,
                    ' so the search for the end restarts from the start index; if no close
                    ' follows, stopindex becomes -1 and the loop ends.
                    If stopindex > startindex Then
                        Dim dkReference = formelText.Substring(Convert.ToInt32(startindex + checkLength), Convert.ToInt32(stopindex - startindex - checkLength))
                        If Not result.Contains(dkReference) Then
                            result.Add(dkReference)
                        End If
                        formelText = formelText.Remove(Convert.ToInt32(startindex), Convert.ToInt32(stopindex - startindex + 2))
                        formelText = formelText.Insert(Convert.ToInt32(startindex), "$DataKonfig:" & dkReference & "$")

                        startindex = formelText.IndexOf("SI.Wert(""")
                        checkLength = 9
                        If startindex < 0 Then
                            startindex = formelText.IndexOf("SI.DKBeforeLastValue(""")
                            checkLength = 22
                        End If
                        ' The close is searched from the beginning again because the text before
                        ' startindex has just changed length.
                        stopindex = formelText.IndexOf(""")")
                    Else
                        stopindex = formelText.IndexOf(""")", Convert.ToInt32(startindex))
                    End If

                End While
            End If

            'Replaces all clsDataKonfig-Command by its DKObj equivalent
            If (formelText.Contains("<<") AndAlso formelText.Contains(">>")) Then
                Dim startindex, stopindex, endsearchindex As Long
                startindex = 0
                stopindex = 0
                endsearchindex = 0
                startindex = formelText.IndexOf("<<")
                stopindex = formelText.IndexOf(">>")
                endsearchindex = formelText.IndexOf(">>", Convert.ToInt32(startindex))
                While (startindex >= 0 AndAlso stopindex >= 0)
                    ' Example: in "a+<<T2>>" start is 2 and stop is 6, so Substring(4, 2) gives T2
                    ' and Remove(2, 6) drops <<T2>>.
                    If stopindex > startindex Then
                        Dim dkReference = formelText.Substring(Convert.ToInt32(startindex + 2), Convert.ToInt32(stopindex - startindex - 2))
                        If Not result.Contains(dkReference) Then
                            result.Add(dkReference)
                        End If
                        formelText = formelText.Remove(Convert.ToInt32(startindex), Convert.ToInt32(stopindex - startindex + 2))
                        formelText = formelText.Insert(Convert.ToInt32(startindex), "$DataKonfig:" & dkReference & "$")

                        startindex = formelText.IndexOf("<<")
                        stopindex = formelText.IndexOf(">>")
                    Else
                        stopindex = formelText.IndexOf(">>", Convert.ToInt32(startindex))
                    End If

                End While
            End If

            'Replaces all clsMacro-Command by its DKObj equivalent
            If (formelText.Contains("{{") AndAlso formelText.Contains("}}")) Then
                Dim startindex, stopindex, endsearchindex As Long
                startindex = 0
                stopindex = 0
                endsearchindex = 0


                startindex = formelText.IndexOf("{{")
                stopindex = formelText.IndexOf("}}")
                endsearchindex = formelText.IndexOf("}}", Convert.ToInt32(startindex))

                While (startindex >= 0 AndAlso stopindex >= 0)
                    If stopindex > startindex Then
                        Dim dkReference = formelText.Substring(Convert.ToInt32(startindex + 2), Convert.ToInt32(stopindex - startindex - 2))
                        If Not result.Contains(dkReference) Then
                            result.Add(dkReference)
                        End If
                        formelText = formelText.Remove(Convert.ToInt32(startindex), Convert.ToInt32(stopindex - startindex + 2))
                        formelText = formelText.Insert(Convert.ToInt32(startindex), "$DataKonfig:" & dkReference & "$")

                        startindex = formelText.IndexOf("{{")
                        stopindex = formelText.IndexOf("}}")

                    Else
                        stopindex = formelText.IndexOf("}}", Convert.ToInt32(startindex))
                    End If

                End While
            End If

        Catch ex As Exception
            LogError(ex, True, False)
        End Try

        Return result
    End Function
#End Region 'DataKonfig

#Region "Helper"

    ''' <summary>
    ''' Routes a timestamped message prefixed with "REALTIME:" through LogError by wrapping it in an
    ''' Exception; any failure while logging is swallowed so callers are never interrupted.
    ''' </summary>
    Public Sub MyFastLog(myMessage As String)
        Try

            LogError(New Exception("REALTIME: " & DateTime.Now.ToLongTimeString() & " " & myMessage), True, False)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Generates a stream from a string.
    ''' </summary>
    ''' <returns>Stream.</returns>
    Public Function GenerateStreamFromString(s As String) As Stream
        ' The string is written as UTF-16 (Encoding.Unicode), so the stream begins with that
        ' encoding's byte order mark, which XmlReader in Deserialize uses to detect the encoding.
        Try
            Dim stream As New MemoryStream()
            Dim writer As New StreamWriter(stream, System.Text.Encoding.Unicode)
            writer.Write(s)
            writer.Flush()
            ' Rewinds to the start so a reader consumes the text just written.
            stream.Position = 0
            ' The writer is dropped, not disposed, because disposing a StreamWriter also closes
            ' the MemoryStream it wraps, which the caller still needs open.
            writer = Nothing
            Return stream
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Clamps a date up to the SQL Server datetime minimum; e.g. DateTime.MinValue, the default of
    ''' an unset Date, is replaced by SqlDateTime.MinValue, while any later date passes through
    ''' unchanged.
    ''' </summary>
    Protected Friend Shared Function AdjustDateTime(inputDate As DateTime) As DateTime

        Dim minSQLDateTime As DateTime = System.Data.SqlTypes.SqlDateTime.MinValue.Value

        If (inputDate < minSQLDateTime) Then
            Return minSQLDateTime
        Else
            Return inputDate
        End If

    End Function

    ''' <summary>
    ''' Applies the clamp to each config's Datum in place, mutating the items of the passed
    ''' sequence.
    ''' </summary>
    Protected Friend Shared Sub AdjustDateTime(inputList As IEnumerable(Of clsDataKonfig))
        For Each item In inputList
            item.Datum = AdjustDateTime(item.Datum)
        Next
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Serialises value to an XML string with XmlSerializer for type T. Nothing gives String.Empty,
    ''' and a serialisation error is logged and also yields "" through sb3. The StringWriter is read
    ''' inside the Using block, after Serialize has written the document.
    ''' </summary>
    Public Function Serialize(Of T)(ByVal value As T) As String
        Dim sb3 As String = ""
        If value Is Nothing Then
            Return String.Empty
        End If
        Try
            Dim xmlserializer As New XmlSerializer(GetType(T))
            Dim stringWriter As New StringWriter()

            Using writer As XmlWriter = XmlWriter.Create(stringWriter)
                xmlserializer.Serialize(writer, value)
                xmlserializer = Nothing
                Return stringWriter.ToString()
            End Using
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
        Return sb3
    End Function

    ''' <summary>
    ''' Reverse of Serialize: the string is wrapped in a UTF-16 stream and read by XmlReader. On any
    ''' error, including malformed XML or a Nothing stream, the result stays Nothing, the default of
    ''' T.
    ''' </summary>
    Public Function Deserialize(Of T)(ByVal value As String) As T
        Deserialize = Nothing
        Try
            Dim xmlserializer As New XmlSerializer(GetType(T))
            Using reader As XmlReader = XmlReader.Create(GenerateStreamFromString(value))
                Deserialize = CType(xmlserializer.Deserialize(reader), T)

            End Using
            xmlserializer = Nothing
        Catch ex As Exception
            LogError(ex, True, False)
        End Try

    End Function

    ''' <summary>
    ''' Delegates to modWebsocket, so compressed text matches the format used by the WebSocket code.
    ''' </summary>
    Public Function CompressString(ByVal text As String) As String
        Return modWebsocket.CompressString(text)
    End Function

    Public Function DecompressString(ByVal compressedText As String) As String
        Return modWebsocket.DecompressString(compressedText)
    End Function

    ''' <summary>
    ''' Resolves the machine's own host name through DNS and keeps only IPv4 addresses that are not
    ''' loopback. A DNS failure is logged and the empty array is returned.
    ''' </summary>
    Public Function GetLocalIPv4Addresses() As IPAddress()
        Dim result As IPAddress() = {}

        Try
            ' Get the host name of the local machine
            Dim hostName As String = Dns.GetHostName()

            ' Get the list of IP addresses associated with the host name
            Dim ipAddresses() As IPAddress = Dns.GetHostEntry(hostName).AddressList

            result = Array.FindAll(ipAddresses, Function(ip) ip.AddressFamily = Net.Sockets.AddressFamily.InterNetwork AndAlso Not IPAddress.IsLoopback(ip))

        Catch ex As Exception
            LogError(ex, True, False)
        End Try
        Return result
    End Function


#Region "DBInfos"

    ''' <summary>
    ''' Returns the GLOBAL DBSubType from FullInitInfo, or "" when no init info exists or the value
    ''' is blank or whitespace.
    ''' </summary>
    Public Overridable Function GetDBSubVersion() As String
        Dim myIniOutput = FullInitInfo
        If myIniOutput Is Nothing Then Return ""

        Dim rawSub = myIniOutput.GLOBAL.DBSubType
        If String.IsNullOrWhiteSpace(rawSub) Then Return ""

        Return rawSub
    End Function

    ''' <summary>
    ''' Gets all column names of a table from the Schema.
    ''' </summary>
    Public Overridable Function GetColumnNamesForTable(tableName As String, connectionType As DBConnectionType) As System.Collections.Generic.List(Of String)
        ' The base version returns an empty list, so callers relying on column names get results
        ' only where a derived class overrides this.
        Return New System.Collections.Generic.List(Of String)

    End Function


    ''' <summary>
    ''' Finds the name of the binary column of TBILDER in the config connection. Returns Nothing,
    ''' after logging, when the table yields no columns or no column name contains "binary";
    ''' otherwise the first match in column order.
    ''' </summary>
    Protected Friend Function GetBinaryColumnForBilderTable() As String
        Dim bilderColumns = GetColumnNamesForTable("TBILDER", DBConnectionType.Config)
        If bilderColumns Is Nothing OrElse bilderColumns.Count = 0 Then
            LogError(New Exception($"Table '{"TBILDER"}' has no columns?"), True, False)
            Return Nothing
        End If

        'find binary column name
        Dim binaryColumnName As String = bilderColumns.FirstOrDefault(Function(columnName) columnName.ContainsInvariant("binary"))
        If Not String.IsNullOrWhiteSpace(binaryColumnName) Then
            Return binaryColumnName
        Else
            LogError(New Exception("No column containing 'binary'"), True, False)
            Return Nothing
        End If
    End Function

#End Region

#Region "DK helper"

    ''' <summary>
    ''' Applies every entry of ChangeDict to dkobj through DKChange, then pushes the config to
    ''' clients and generates its write actions once after all changes, not once per property.
    ''' Returns 0 on success, -1 if any step throws; an empty dictionary still triggers the push and
    ''' write actions.
    ''' </summary>
    Public Function DKSetProperty(ByRef dkobj As clsDataKonfig, ByRef ChangeDict As Dictionary(Of clsDataKonfig.enumDKProperties, Object)) As Integer Implements ISingleDBHandler.DKSetProperty, IDBHandlerDataKonfigs.DKSetProperty

        Dim result As Integer = 0

        Try

            For Each item In ChangeDict
                DKChange(dkobj, item.Key, item.Value, False, False)


            Next

            PushSingleDKToClients(dkobj)
            DKWritePipelineFactory.GenerateWriteActions(dkobj)


        Catch ex As Exception
            result = -1
            LogError(ex, True, False)
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Loads the DKs from the DB, filtered and ordered as given by the input.
    ''' </summary>
    Public Overridable Function LoadDataKonfig(Optional input As clsDKLoadInput = Nothing) As Concurrent.ConcurrentDictionary(Of String, clsDataKonfig) Implements IDBHandlerDataKonfigs.LoadDataKonfig

        ' With no input, a full load of all data configs is requested.
        If input Is Nothing Then
            input = GetDKLoadInput(enumDKLoadType.FullLoad, Nothing)
        End If

        Dim result As New Concurrent.ConcurrentDictionary(Of String, clsDataKonfig)

        ' The holder is built from the input's connection, command and reader plus its three
        ' release flags; ReleaseObjects runs in Finally whether or not the query succeeds.
        Dim command_holder As clsDBCommandHolder = GenerateSQLHolder(input.Connection, input.Command, input.Reader,
                                                                      input.ReleaseConnection, input.ReleaseCommand, input.ReleaseReader, DBConnectionType.Config)

        Try
            Dim sqlstring As New StringBuilder
            sqlstring.Append("SELECT * FROM TDataKonfig")


            ' Each identifier becomes name=@Idf{name}{index}, joined by IdentifiersConnector.
            ' Example: identifiers (ID, 5) and (sName, "x") with connector AND give WHERE
            ' ID=@IdfID0 AND sName=@IdfsName1, with 5 and "x" bound as parameters; the index keeps
            ' names unique when a column repeats.
            If input.IdentifierInformation IsNot Nothing Then
                If input.IdentifierInformation.Identifiers IsNot Nothing Then
                    If input.IdentifierInformation.Identifiers.Count > 0 Then
                        sqlstring.Append(" WHERE ")
                        Dim isFirst As Boolean = True
                        Dim rawDBParameter = "@Idf{0}"
                        Dim rawNameValue = "{0}=" & rawDBParameter & "{1}"
                        Dim counter As Integer = 0
                        For Each item In input.IdentifierInformation.Identifiers
                            If isFirst Then
                                sqlstring.AppendFormat(rawNameValue, item.Item1, counter)
                                isFirst = False
                            Else
                                sqlstring.AppendFormat(" " & input.IdentifierInformation.IdentifiersConnector.ToString() & " " & rawNameValue, item.Item1, counter)
                            End If
                            command_holder.Command.Parameters.Add(GetDBParameter(String.Format(rawDBParameter & "{1}", item.Item1, counter), item.Item2))
                            counter = counter + 1
                        Next
                    End If
                End If
            End If

            ' ORDER BY entries are appended as text from each key and its value's ToString, in
            ' dictionary order, separated by commas.
            If input.OrderIdentifiers IsNot Nothing Then
                If input.OrderIdentifiers.Count > 0 Then
                    sqlstring.Append(" ORDER BY ")

                    Dim isFirst As Boolean = True

                    For Each item In input.OrderIdentifiers
                        If isFirst Then
                            sqlstring.Append(item.Key & " " & item.Value.ToString())
                            isFirst = False
                        Else
                            sqlstring.Append(", " & item.Key & " " & item.Value.ToString())
                        End If
                    Next

                End If
            End If

            command_holder.Command.CommandText = sqlstring.ToString()
            command_holder.Command.Connection = command_holder.Connection

            command_holder.Reader = command_holder.Command.ExecuteReader()
            If Not IsNothing(command_holder.Reader) Then
                Dim tmpDK As New clsDataKonfig
                While command_holder.Reader.Read()
                    tmpDK = New clsDataKonfig
                    DataKonfigFromReader(tmpDK, command_holder.Reader)

                    ' Rows with a null or empty sName are skipped because sName is the dictionary
                    ' key; for duplicate names TryAdd keeps the first row read.
                    If Not IsNothing(tmpDK.sName) Then
                        If tmpDK.sName <> "" Then
                            result.TryAdd(tmpDK.sName, tmpDK)
                        End If
                    End If


                End While

                ' Blob values are loaded in a second step over the finished dictionary, after the
                ' reader loop.
                LoadBlobValues(result)

            End If
        Catch ex As Exception
            LogError(ex, True, False)
            ' On failure the method returns Nothing rather than a partial dictionary, so callers
            ' must check for Nothing as well as for an empty result.
            result = Nothing
        Finally
            command_holder.ReleaseObjects()
        End Try

        Return result

    End Function
#End Region

#Region "Last Value Updates"

    ''' <summary>
    ''' Writes a value for the config with the given numeric ID by finding it in the cache and
    ''' delegating to SchreibeDataWert2DB_ByDataKonfig with DateTime.MinValue as the date value. An
    ''' ID not in the cache is ignored and still returns 0; only an exception returns -1.
    ''' </summary>
    Public Function schreibeDataWert2DB(_refTDataConfig As Integer, _wertTyp As Integer, _Datum As Date _
                                        , Optional _WertInt As Integer = 0, Optional _WertBool As Integer = 0, Optional _WertNumeric As Double = 0.0, Optional _WertText As String = "" _
                                        , Optional isUDPReceive As Boolean = False, Optional dontTriggerNotify As Boolean = False, Optional websocketsToIgnore As List(Of WebSocketBase) = Nothing) As Integer Implements IDBHandlerDataKonfigs.schreibeDataWert2DB
        Dim myDkObj As New clsDataKonfig

        Try
            If Not IsNothing(_newDataConfigCache) Then
                ' The ID check and the FirstOrDefault below each scan all cached values, so the
                ' cost grows with the cache size.
                If _newDataConfigCache.Values.Select(Function(x) x.ID).Contains(_refTDataConfig) Then

                    myDkObj = _newDataConfigCache.Values.FirstOrDefault(Function(x) x.ID = _refTDataConfig)
                    If Not IsNothing(myDkObj) Then
                        SchreibeDataWert2DB_ByDataKonfig(myDkObj, _wertTyp, _Datum, _WertInt, _WertBool, _WertNumeric, _WertText, isUDPReceive, dontTriggerNotify, websocketsToIgnore, DateTime.MinValue)

                        myDkObj = Nothing
                    End If
                End If
            End If

        Catch ex As Exception

            LogError(ex, True, False)
            Return -1
        End Try

        Return 0

    End Function

    ''' <summary>
    ''' String-keyed variant: looks the config up directly by cache key with TryGetValue and passes
    ''' _WertDate through; left out, it is Nothing, which in Visual Basic is DateTime.MinValue. An
    ''' unknown key writes nothing and still returns 0; only an exception returns -1.
    ''' </summary>
    Public Function schreibeDataWert2DB(_refTDataConfig As String, _wertTyp As Integer, _Datum As Date _
                                        , Optional _WertInt As Integer = 0, Optional _WertBool As Integer = 0, Optional _WertNumeric As Double = 0.0, Optional _WertText As String = "" _
                                        , Optional isUDPReceive As Boolean = False, Optional dontTriggerNotify As Boolean = False, Optional websocketsToIgnore As List(Of WebSocketBase) = Nothing _
                                        , Optional _WertDate As Date = Nothing) As Integer Implements IDBHandlerDataKonfigs.schreibeDataWert2DB
        Dim myDkObj As New clsDataKonfig

        Try
            If _newDataConfigCache IsNot Nothing AndAlso _newDataConfigCache.TryGetValue(_refTDataConfig, myDkObj) Then
                SchreibeDataWert2DB_ByDataKonfig(myDkObj, _wertTyp, _Datum, _WertInt, _WertBool, _WertNumeric, _WertText, isUDPReceive, dontTriggerNotify, websocketsToIgnore, _WertDate)

                myDkObj = Nothing
            End If

        Catch ex As Exception

            LogError(ex, True, False)
            Return -1
        End Try

        Return 0

    End Function

#End Region

End Class
