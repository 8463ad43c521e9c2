' Stores and loads S7 PLC connection settings and visualisation schemas (XAML text) in SQL Server.
' Saving a PLC starts at schreibeS7BySName, which upserts the base row and then its write configs.
' It then deletes that name's read bases and read configs and rewrites them through
' schreibeS7ReadBase, which calls schreibeS7ReadSub for each base. Every method opens its own
' Config connection through GetNewSqlConnection and hands it to ReleaseSQLObjects in Finally;
' errors go to LogError and show up as -1 from writers or as partial results from loaders. The
' schema loaders replace include tags with the XAML of the named schema, recursively, and the
' class variant also fills $DK$ markers from _newDataConfigCache.
Imports System.Collections.ObjectModel
Imports System.Data.Common
Imports System.Data.SqlClient
Imports SiMon_Classes
Imports GarroDor.DB

Partial Public Class SQLDBHandlingSQLServer
    Inherits SIMON.SQLDBHandlingBase

#Region "S7"

#Region "Readconfigs"
    ''' <summary>
    ''' Returns the read sub configs stored for one PLC name and DB number, each pointing at the
    ''' given Parent. A NULL column leaves that property at its default. If an exception occurs, the
    ''' rows read before it stay in the returned collection, so a failure can yield a partial or
    ''' empty list rather than Nothing.
    ''' </summary>
    Public Overrides Function LoadS7ReadConfig(refsname As String, refdbnumber As Integer, ByRef Parent As clsConfigS7ReadMainConfig) As ObservableCollection(Of clsConfigS7ReadSubConfig)
        Dim ConfigsS7ReadSub As New ObservableCollection(Of clsConfigS7ReadSubConfig)
        Dim mycommand As New SqlCommand()
        Dim myDatareader As SqlDataReader = Nothing
        Try

            mycommand.CommandText = "SELECT * FROM TS7ReadConfigs where refsname=@refsname AND refdbnumber=@refdbnumber"
            mycommand.Parameters.AddWithValue("@refsname", refsname)
            mycommand.Parameters.AddWithValue("@refdbnumber", refdbnumber)
            mycommand.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            myDatareader = mycommand.ExecuteReader
            Dim ConfigReadS7Sub As clsConfigS7ReadSubConfig
            While myDatareader.Read

                ConfigReadS7Sub = New clsConfigS7ReadSubConfig
                ' ID is read unconditionally, while every other column is treated as optional.
                ConfigReadS7Sub.ID = Convert.ToInt32(myDatareader("ID"))

                If Not IsDBNull(myDatareader("REFSNAME")) Then ConfigReadS7Sub.refsName = myDatareader("REFSNAME").ToString()
                ' Numeric columns are converted through their string form, so a value that does
                ' not parse as an integer throws, and the load stops there with what was collected
                ' so far.
                If Not IsDBNull(myDatareader("REFDBNUMBER")) Then ConfigReadS7Sub.refDBNumber = Convert.ToInt32(myDatareader("REFDBNUMBER").ToString())

                If Not IsDBNull(myDatareader("MPOSITION")) Then ConfigReadS7Sub.Position = Convert.ToInt32(myDatareader("MPOSITION").ToString())
                If Not IsDBNull(myDatareader("BITPOSITION")) Then ConfigReadS7Sub.BitPosition = Convert.ToInt32(myDatareader("BITPOSITION").ToString())

                If Not IsDBNull(myDatareader("TYP")) Then ConfigReadS7Sub.Typ = Convert.ToInt32(myDatareader("TYP").ToString())

                If Not IsDBNull(myDatareader("REFDK")) Then ConfigReadS7Sub.refDKsName = myDatareader("REFDK").ToString()
                If Not IsDBNull(myDatareader("ISTAKTIV")) Then ConfigReadS7Sub.istAktiv = Convert.ToInt32(myDatareader("ISTAKTIV").ToString())
                ' All returned sub configs share the same Parent reference, which is not
                ' reassigned despite being ByRef.
                ConfigReadS7Sub.Parent = Parent

                ConfigsS7ReadSub.Add(ConfigReadS7Sub)
            End While
        Catch ex As Exception
            LogError(ex)
        Finally
            ' This runs on both success and failure, so connection, command and reader are
            ' released even when ExecuteReader never ran and myDatareader is still Nothing.
            ReleaseSQLObjects(mycommand.Connection, mycommand, myDatareader)
        End Try
        Return ConfigsS7ReadSub
    End Function

#End Region
#Region "Bases"

    ''' <summary>
    ''' Saves one PLC definition keyed on sName and returns the summed affected-row count, or -1 on
    ''' any error. Example: an existing base (1) plus two updated write configs (2), 3 deleted read
    ''' bases and 10 deleted read configs (13), then 3 bases and 10 subs reinserted (13) gives 29.
    ''' </summary>
    Public Overrides Function schreibeS7BySName(S7Main As clsConfigS7Base) As Integer
        Dim mycommand As New SqlCommand()
        Dim iCount As Integer = 0

        Try
            mycommand.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            Dim sqlCMDUpdate As String = "UPDATE TS7Base SET ip=@ip,rack=@rack,slot=@slot,readinterval=@readinterval,istaktiv=@istaktiv where sName=@sName"
            Dim sqlCMDInsert As String = "INSERT INTO TS7Base (sname, ip, rack, slot, readinterval, istaktiv) VALUES (@sname, @ip, @rack, @slot, @readinterval, @istaktiv)"
            Dim iRet As Integer
            mycommand.CommandText = sqlCMDUpdate
            ' The INSERT below reuses these exact parameters, so this set has to serve both
            ' statements.
            mycommand.Parameters.Clear()
            mycommand.Parameters.AddWithValue("@ip", S7Main.IP)
            mycommand.Parameters.AddWithValue("@rack", S7Main.Rack)
            mycommand.Parameters.AddWithValue("@slot", S7Main.Slot)
            mycommand.Parameters.AddWithValue("@readinterval", S7Main.ReadInterval)
            mycommand.Parameters.AddWithValue("@istaktiv", S7Main.istAktiv)
            mycommand.Parameters.AddWithValue("@sName", S7Main.sName)

            iRet = mycommand.ExecuteNonQuery()
            ' Zero affected rows means no row has this sName yet, so the same values are inserted
            ' instead.
            If iRet = 0 Then
                mycommand.CommandText = sqlCMDInsert
                iRet = mycommand.ExecuteNonQuery()
            End If

            iCount += iRet

            ' A failed child write returns -1, which ends the save with -1.
            iRet = schreibeS7WriteConfig(S7Main.WriteConfigs)
            ' Steps already done, such as the base row, stay written when this returns early.
            If iRet < 0 Then Return -1
            ' An empty collection adds nothing; schreibeS7WriteConfig returns 0 for it anyway.
            If S7Main.WriteConfigs.Count > 0 Then
                If iRet > 0 Then
                    iCount += iRet
                End If
            End If

            ' Read entries are replaced wholesale: everything under this name is deleted first, so
            ' entries removed from S7Main.ReadConfigs disappear, while write configs are only
            ' upserted and removed ones stay in the table. The deleted counts are added to the
            ' total.
            iCount += DoExecuteNonQuery("DELETE FROM TS7ReadBase where refsName=@refsName", DBConnectionType.Config, New List(Of DbParameter) From {New SqlParameter("@refsName", S7Main.sName)})
            iCount += DoExecuteNonQuery("DELETE FROM TS7ReadConfigs where refsName=@refsName", DBConnectionType.Config, New List(Of DbParameter) From {New SqlParameter("@refsName", S7Main.sName)})

            ' Because the rows were just deleted, the UPDATE inside schreibeS7ReadBase normally
            ' matches nothing and falls through to its INSERT.
            iRet = schreibeS7ReadBase(S7Main.ReadConfigs)
            If iRet < 0 Then Return -1
            If S7Main.ReadConfigs.Count > 0 Then
                If iRet > 0 Then
                    iCount += iRet
                End If
            End If

            Return iCount

        Catch ex As Exception
            LogError(ex)
            Return -1
        Finally
            ' No reader was used here, so Nothing is passed for it.
            ReleaseSQLObjects(mycommand.Connection, mycommand, Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Upserts each write config, keyed on refsName plus refDK, and returns the summed affected
    ''' rows. An empty collection returns 0. The first failure returns -1, and earlier items stay
    ''' written.
    ''' </summary>
    Public Overrides Function schreibeS7WriteConfig(WriteConfigs As ObservableCollection(Of clsConfigS7WriteConfig)) As Integer
        Dim mycommand As New SqlCommand()
        Dim iCount As Integer = 0

        Try
            mycommand.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            Dim sqlCMDUpdate As String = "UPDATE TS7WriteConfigs SET dbnumber=@dbnumber,mposition=@mposition,bitposition=@bitposition,typ=@typ,istaktiv=@istaktiv where refsName=@refsName and refDK=@refDK"
            Dim sqlCMDInsert As String = "INSERT INTO TS7WriteConfigs (refsName,refDK,dbnumber,mposition,bitposition,typ,istaktiv) VALUES (@refsName,@refDK,@dbnumber,@mposition,@bitposition,@typ,@istaktiv)"
            For Each oWriteConfig In WriteConfigs
                mycommand.CommandText = sqlCMDUpdate
                ' The command object is reused across iterations, so the previous item's
                ' parameters must be cleared before adding new ones.
                mycommand.Parameters.Clear()
                mycommand.Parameters.AddWithValue("@dbnumber", oWriteConfig.DBNumber)
                mycommand.Parameters.AddWithValue("@mposition", oWriteConfig.Position)
                mycommand.Parameters.AddWithValue("@bitposition", oWriteConfig.BitPosition)
                mycommand.Parameters.AddWithValue("@typ", oWriteConfig.Typ)
                mycommand.Parameters.AddWithValue("@istaktiv", oWriteConfig.istAktiv)
                mycommand.Parameters.AddWithValue("@refsName", oWriteConfig.refsName)
                mycommand.Parameters.AddWithValue("@refDK", oWriteConfig.refDKsName)

                Dim iRet As Integer = mycommand.ExecuteNonQuery()
                ' When the UPDATE touched nothing, the same parameter set feeds the INSERT,
                ' creating the row under the same key.
                If iRet = 0 Then
                    mycommand.CommandText = sqlCMDInsert
                    iRet = mycommand.ExecuteNonQuery()
                End If
                iCount += iRet
            Next
            Return iCount
        Catch ex As Exception
            LogError(ex)
            Return -1
        Finally
            ReleaseSQLObjects(mycommand.Connection, mycommand, Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Upserts each read base, matched on refsName plus dbnumber, and then writes its sub configs.
    ''' Returns the affected row count or -1. A -1 from a sub write is left out of the count,
    ''' not propagated.
    ''' </summary>
    Public Overrides Function schreibeS7ReadBase(ReadBase As ObservableCollection(Of clsConfigS7ReadMainConfig)) As Integer
        Dim mycommand As New SqlCommand()
        Dim iCount As Integer = 0

        Try
            mycommand.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            ' dbnumber is both set and matched on, so the UPDATE never changes the key; it only
            ' refreshes buffersize and istaktiv.
            Dim sqlCMDUpdate As String = "UPDATE TS7ReadBase SET dbnumber=@dbnumber,buffersize=@buffersize,istaktiv=@istaktiv where refsName=@refsName and dbnumber=@dbnumber"
            Dim sqlCMDInsert As String = "INSERT INTO TS7ReadBase (refsName,dbnumber,buffersize,istaktiv) VALUES (@refsName,@dbnumber,@buffersize,@istaktiv)"
            For Each oReadBase In ReadBase
                mycommand.CommandText = sqlCMDUpdate
                mycommand.Parameters.Clear()
                mycommand.Parameters.AddWithValue("@dbnumber", oReadBase.DBNumber)
                mycommand.Parameters.AddWithValue("@buffersize", oReadBase.BufferSize)
                mycommand.Parameters.AddWithValue("@istaktiv", oReadBase.istAktiv)
                mycommand.Parameters.AddWithValue("@refsName", oReadBase.refsName)

                Dim iRet As Integer = mycommand.ExecuteNonQuery()
                If iRet = 0 Then

                    mycommand.CommandText = sqlCMDInsert
                    iRet = mycommand.ExecuteNonQuery()
                End If
                iCount += iRet

                ' Each call to the sub writer opens its own connection. A negative result fails
                ' the iRet > 0 check and so is not counted.
                iRet = schreibeS7ReadSub(oReadBase.ReadSubConfigs)
                If oReadBase.ReadSubConfigs.Count > 0 Then
                    If iRet > 0 Then
                        iCount += iRet
                    End If
                End If
            Next
            Return iCount
        Catch ex As Exception
            LogError(ex)
            Return -1
        Finally
            ReleaseSQLObjects(mycommand.Connection, mycommand, Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Upserts read sub configs keyed on refsName, refdbnumber and refdk, and returns the summed
    ''' affected rows or -1 on the first error. The key comes from each sub config's own refsName
    ''' and refDBNumber properties, not from the read base that holds it.
    ''' </summary>
    Public Overrides Function schreibeS7ReadSub(ReadBase As ObservableCollection(Of clsConfigS7ReadSubConfig)) As Integer
        Dim mycommand As New SqlCommand()
        Dim iCount As Integer = 0

        Try
            mycommand.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            Dim sqlCMDUpdate As String = "UPDATE TS7ReadConfigs SET mposition=@mposition,bitposition=@bitposition,typ=@typ,istaktiv=@istaktiv where refsName=@refsName and refdbnumber=@refdbnumber and refdk=@refdk"
            Dim sqlCMDInsert As String = "INSERT INTO TS7ReadConfigs (refsName,refdbnumber,mposition,bitposition,typ,refdk,istaktiv) VALUES (@refsName,@refdbnumber,@mposition,@bitposition,@typ,@refdk,@istaktiv)"
            For Each oReadBase In ReadBase
                mycommand.CommandText = sqlCMDUpdate
                mycommand.Parameters.Clear()
                mycommand.Parameters.AddWithValue("@mposition", oReadBase.Position)
                mycommand.Parameters.AddWithValue("@bitposition", oReadBase.BitPosition)
                mycommand.Parameters.AddWithValue("@typ", oReadBase.Typ)
                mycommand.Parameters.AddWithValue("@istaktiv", oReadBase.istAktiv)
                mycommand.Parameters.AddWithValue("@refsName", oReadBase.refsName)
                mycommand.Parameters.AddWithValue("@refdbnumber", oReadBase.refDBNumber)
                mycommand.Parameters.AddWithValue("@refdk", oReadBase.refDKsName)
                ' Zero rows updated means the key is new, so the INSERT runs with the same
                ' parameters.
                Dim iRet As Integer = mycommand.ExecuteNonQuery()
                If iRet = 0 Then

                    mycommand.CommandText = sqlCMDInsert
                    iRet = mycommand.ExecuteNonQuery()
                End If
                iCount += iRet
            Next
            Return iCount
        Catch ex As Exception
            LogError(ex)
            Return -1
        Finally
            ReleaseSQLObjects(mycommand.Connection, mycommand, Nothing)
        End Try
    End Function
#End Region
#End Region
#Region "Visualisation"

#Region "Schema"

    ''' <summary>
    ''' Returns the number of rows removed (0 when the name is unknown) or -1 after logging an
    ''' error.
    ''' </summary>
    Public Overrides Function DeleteSchemaBySName(sName As String) As Integer
        Dim oSqlClient As New SqlCommand
        Try
            oSqlClient.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            oSqlClient.CommandText = "DELETE FROM TSchema WHERE sName=@sName"
            oSqlClient.Parameters.Clear()

            oSqlClient.Parameters.AddWithValue("@sName", sName)
            Return oSqlClient.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex)
            Return -1
        Finally
            ReleaseSQLObjects(oSqlClient.Connection, oSqlClient, Nothing)
        End Try
    End Function

#End Region
#Region "SchemaXAML"

    ''' <summary>
    ''' Returns every stored schema sorted by Bez with its raw XAML; include tags and $DK$ markers
    ''' are left untouched. On error the rows read so far are returned.
    ''' </summary>
    Public Overrides Function LoadSchemataXAML(Optional BackUP As Boolean = False, Optional isOnline As Boolean = False) As ObservableCollection(Of clsSchemaXAML)
        Dim mySchemataXAML As New ObservableCollection(Of clsSchemaXAML)
        Dim mycommand As New SqlCommand()
        Dim myDatareader As SqlDataReader = Nothing
        Try
            mycommand.CommandText = "Select * FROM TSchema"
            mycommand.CommandText &= " ORDER BY Bez"
            mycommand.Parameters.Clear()
            mycommand.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            myDatareader = mycommand.ExecuteReader()
            Dim oSchemaXAML As clsSchemaXAML
            Do While myDatareader.Read
                oSchemaXAML = New clsSchemaXAML

                If Not IsDBNull(myDatareader("Bez")) Then oSchemaXAML.bez = myDatareader("Bez").ToString()
                If Not IsDBNull(myDatareader("sName")) Then oSchemaXAML.sName = myDatareader("sName").ToString()
                ' Equivalent to the IsDBNull checks above: a NULL bXAML leaves the property at its
                ' default.
                If Not myDatareader("bXAML").Equals(DBNull.Value) Then oSchemaXAML.bXAML = myDatareader("bXAML").ToString()

                mySchemataXAML.Add(oSchemaXAML)
                oSchemaXAML = Nothing
            Loop
        Catch ex As Exception
            LogError(ex)
        Finally
            ReleaseSQLObjects(mycommand.Connection, mycommand, myDatareader)
        End Try
        Return mySchemataXAML
    End Function

    ''' <summary>
    ''' Upserts a schema by sName and returns 1 whether it updated or inserted, or -1 on error. With
    ''' DBConn supplied, the caller's connection is used and stays open afterwards.
    ''' </summary>
    Public Overrides Function schreibeSchemaXAML(SchemaXAML As clsSchemaXAML, Optional DBConn As DbConnection = Nothing) As Integer

        Dim mycommand As New SqlCommand()
        Try

            mycommand.CommandText = "UPDATE TSchema SET bez=@bez, bXAML=@bXAML where sName=@sName"
            mycommand.Parameters.Clear()

            mycommand.Parameters.AddWithValue("@bez", SchemaXAML.bez)
            mycommand.Parameters.AddWithValue("@bXAML", SchemaXAML.bXAML)
            mycommand.Parameters.AddWithValue("@sName", SchemaXAML.sName)

            Dim iRet As Integer
            If DBConn Is Nothing Then
                mycommand.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            Else
                ' The supplied connection must be a SqlConnection that is already open, because it
                ' is assigned to a SqlCommand and executed without being opened here.
                mycommand.Connection = DBConn
            End If

            iRet = mycommand.ExecuteNonQuery
            If iRet = 0 Then
                mycommand.CommandText = "INSERT INTO TSchema (bez,bXAML,sName) VALUES (@bez,@bXAML,@sName)"
                iRet = mycommand.ExecuteNonQuery()
            End If
            Return 1
        Catch ex As Exception
            LogError(ex)
            Return -1
        Finally
            ' Only a connection opened by this method is released; a caller's connection is left
            ' for the caller to close.
            If DBConn Is Nothing Then
                ReleaseSQLObjects(mycommand.Connection, mycommand, Nothing)
            Else
                ReleaseSQLObjects(Nothing, mycommand, Nothing)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the schema's XAML with every include tag expanded, and puts its bez into _titel.
    ''' When no row exists or bXAML is NULL, the result is an empty string and _titel is unchanged.
    ''' </summary>
    Public Overrides Function LoadSchemaXAMLBySName(sName As String, ByRef _titel As String) As String

        Dim output As String = ""
        Dim mycommand As New SqlCommand()
        Dim myDatareader As SqlDataReader = Nothing
        Try

            mycommand.CommandText = "SELECT bXAML,bez FROM TSchema WHERE sname=@sName"
            mycommand.Parameters.Clear()

            mycommand.Parameters.AddWithValue("@sName", sName)
            mycommand.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            myDatareader = mycommand.ExecuteReader

            If myDatareader.Read Then
                If Not IsDBNull(myDatareader("bXAML")) Then

                    output = myDatareader("bXAML").ToString()
                    ' The recursive call below gets its own title variable, so _titel keeps
                    ' the requested schema's bez.
                    _titel = myDatareader("bez").ToString()

                    Dim sToInclude As String = ""
                    Dim sSchemaInclude As String = ""
                    Dim SchemaTagStart As Integer
                    Dim sIncludeSch As String = ""
                    Dim sReplace As String = ""
                    Dim sIncludeTitel As String = ""
                    ' Each pass takes the first include tag still present. A self-closing tag ends
                    ' at its first ">". Otherwise the tag is taken to run to the next ">",
                    ' covering an empty element such as an opening tag followed directly by its
                    ' closing tag.
                    SchemaTagStart = output.IndexOf("<SimonVis:simonInclude")
                    Dim SchemaTagEnd As Integer = 0
                    Do While SchemaTagStart > 0
                        SchemaTagEnd = output.IndexOf(">", SchemaTagStart + 1)
                        If output.Substring(SchemaTagEnd - 1, 2) = "/>" Then
                            sToInclude = output.Substring(SchemaTagStart, SchemaTagEnd - SchemaTagStart + 1)
                        Else
                            SchemaTagEnd = output.IndexOf(">", SchemaTagEnd + 1)
                            sToInclude = output.Substring(SchemaTagStart, SchemaTagEnd - SchemaTagStart + 1)
                        End If
                        sSchemaInclude = ""
                        ' 15 is the length of the text IncludeSchema=" including its quote, so the
                        ' substring starts at the schema name. For IncludeSchema="Pump" it yields
                        ' Pump.
                        SchemaTagStart = sToInclude.IndexOf("IncludeSchema=""")
                        If SchemaTagStart > 0 Then
                            SchemaTagEnd = sToInclude.IndexOf("""", SchemaTagStart + 15)
                            sIncludeSch = sToInclude.Substring(SchemaTagStart + 15, SchemaTagEnd - SchemaTagStart - 15)
                            ' The recursion expands the included schema's own includes first, so
                            ' nesting is resolved depth-first. The included title is collected
                            ' separately and discarded.
                            sSchemaInclude = LoadSchemaXAMLBySName(sIncludeSch, sIncludeTitel)

                            ' 12 is the length of ReplaceTag=" with its quote, so the value read
                            ' is everything up to the next quote.
                            SchemaTagStart = sToInclude.IndexOf("ReplaceTag=""")
                            If SchemaTagStart > 0 Then
                                SchemaTagEnd = sToInclude.IndexOf("""", SchemaTagStart + 12)
                                sReplace = sToInclude.Substring(SchemaTagStart + 12, SchemaTagEnd - SchemaTagStart - 12)
                                If sReplace <> "" Then
                                    ' The value holds old|new pairs applied in order to the
                                    ' included XAML only. For A|B|C|D the loop replaces A with B
                                    ' at i=1 and C with D at i=3, then stops at i=5 because 4 < 6.
                                    ' An odd trailing element is ignored, and a value without "|"
                                    ' changes nothing.
                                    If sReplace.Contains("|") Then
                                        Dim sArray() As String = sReplace.Split("|")
                                        Dim i = 1
                                        Do While Not sArray.Length < i + 1
                                            sSchemaInclude = sSchemaInclude.Replace(sArray(i - 1), sArray(i))

                                            i += 2
                                        Loop
                                    End If
                                End If
                            End If
                        End If
                        ' Every identical copy of this tag text is replaced in one step. If the
                        ' included schema was not found, the tag is simply removed because
                        ' sSchemaInclude is empty.
                        output = output.Replace(sToInclude, sSchemaInclude)

                        ' The search restarts from the beginning because the replacement shifts
                        ' every later position.
                        SchemaTagStart = output.IndexOf("<SimonVis:simonInclude")
                    Loop
                End If
            End If
        Catch ex As Exception
            LogError(ex)
        Finally
            ReleaseSQLObjects(mycommand.Connection, mycommand, myDatareader)
        End Try
        Return output
    End Function

    ''' <summary>
    ''' Same include expansion as LoadSchemaXAMLBySName, but it returns a clsSchemaXAML and then
    ''' fills $DK$ markers with cached live values. If the schema is not found or its XAML is NULL,
    ''' a new empty object is returned, and bez is also set only when bXAML is present.
    ''' </summary>
    Public Overrides Function LoadSchemaXAMLBySNameAsClass(sName As String) As clsSchemaXAML

        Dim oSchema As New clsSchemaXAML
        Dim mycommand As New SqlCommand()
        Dim myDatareader As SqlDataReader = Nothing
        Try
            mycommand.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            mycommand.CommandText = "SELECT bXAML,bez FROM TSchema WHERE sname=@sName"
            mycommand.Parameters.Clear()

            mycommand.Parameters.AddWithValue("@sName", sName)

            myDatareader = mycommand.ExecuteReader
            If myDatareader.Read Then

                If Not IsDBNull(myDatareader("bXAML")) Then
                    If myDatareader("bXAML") IsNot Nothing Then oSchema.bXAML = myDatareader("bXAML").ToString()
                    If myDatareader("bez") IsNot Nothing Then oSchema.bez = myDatareader("bez").ToString()

                    Dim sToInclude As String = ""
                    Dim sSchemaInclude As String = ""
                    Dim SchemaTagStart As Integer
                    Dim sIncludeSch As String = ""
                    Dim sReplace As String = ""
                    SchemaTagStart = oSchema.bXAML.IndexOf("<SimonVis:simonInclude")
                    Do While SchemaTagStart > 0
                        Dim SchemaTagEnd As Integer = oSchema.bXAML.IndexOf(">", SchemaTagStart + 1)

                        If oSchema.bXAML.Substring(SchemaTagEnd - 1, 2) = "/>" Then
                            sToInclude = oSchema.bXAML.Substring(SchemaTagStart, SchemaTagEnd - SchemaTagStart + 1)
                        Else
                            SchemaTagEnd = oSchema.bXAML.IndexOf(">", SchemaTagEnd + 1)
                            sToInclude = oSchema.bXAML.Substring(SchemaTagStart, SchemaTagEnd - SchemaTagStart + 1)
                        End If
                        sSchemaInclude = ""
                        SchemaTagStart = sToInclude.IndexOf("IncludeSchema=""")
                        If SchemaTagStart > 0 Then
                            SchemaTagEnd = sToInclude.IndexOf("""", SchemaTagStart + 15)
                            sIncludeSch = sToInclude.Substring(SchemaTagStart + 15, SchemaTagEnd - SchemaTagStart - 15)
                            ' The recursive call returns XAML with its own $DK$ markers already
                            ' filled, so included content arrives with values in place.
                            sSchemaInclude = LoadSchemaXAMLBySNameAsClass(sIncludeSch).bXAML

                            SchemaTagStart = sToInclude.IndexOf("ReplaceTag=""")
                            If SchemaTagStart > 0 Then
                                SchemaTagEnd = sToInclude.IndexOf("""", SchemaTagStart + 12)
                                sReplace = sToInclude.Substring(SchemaTagStart + 12, SchemaTagEnd - SchemaTagStart - 12)
                                If sReplace <> "" Then
                                    ' Pairwise old|new replacement as in LoadSchemaXAMLBySName:
                                    ' element i-1 is replaced by element i, stepping by two.
                                    If sReplace.Contains("|") Then
                                        Dim sArray() As String = sReplace.Split("|")
                                        Dim i = 1
                                        Do While Not sArray.Length < i + 1
                                            sSchemaInclude = sSchemaInclude.Replace(sArray(i - 1), sArray(i))

                                            i += 2
                                        Loop
                                    End If
                                End If
                            End If
                        End If
                        oSchema.bXAML = oSchema.bXAML.Replace(sToInclude, sSchemaInclude)

                        SchemaTagStart = oSchema.bXAML.IndexOf("<SimonVis:simonInclude")
                    Loop
                    ' A marker has the form $DK$name$DK$; the name is looked up in
                    ' _newDataConfigCache. Example: $DK$Temp1$DK$ with a cached LastValue of 42
                    ' becomes 42, and an unknown name becomes 0.
                    Dim sDK As String = ""
                    Dim StartDKPos As Integer = oSchema.bXAML.IndexOf("$DK$")
                    Dim EndDKPos As Integer
                    Do While StartDKPos > 0
                        sDK = ""
                        ' Without a closing marker, EndDKPos is -1 and the length goes negative,
                        ' so Substring throws; the error is logged and the partly processed schema
                        ' is returned.
                        EndDKPos = oSchema.bXAML.IndexOf("$DK$", StartDKPos + 4)
                        sDK = oSchema.bXAML.Substring(StartDKPos + 4, EndDKPos - StartDKPos - 4)
                        sDK = sDK.Replace("$DK$", "")
                        Dim oDK As clsDataKonfig = Nothing
                        If _newDataConfigCache.TryGetValue(sDK, oDK) Then
                            ' String.Replace fills every occurrence of the same marker at once, so
                            ' repeated references need only one lookup.
                            oSchema.bXAML = oSchema.bXAML.Replace("$DK$" & sDK & "$DK$", oDK.LastValue)
                        Else
                            oSchema.bXAML = oSchema.bXAML.Replace("$DK$" & sDK & "$DK$", "0")
                        End If
                        ' Searching again from the start finds the next unfilled marker, because
                        ' filled ones no longer contain $DK$ unless a substituted value does.
                        StartDKPos = oSchema.bXAML.IndexOf("$DK$")
                    Loop
                End If
            End If
        Catch ex As Exception
            LogError(ex)
        Finally
            ' The reader is released here only after any recursive loads, each of which opens and
            ' releases its own connection, have finished.
            ReleaseSQLObjects(mycommand.Connection, mycommand, myDatareader)
        End Try
        Return oSchema
    End Function

#End Region

#End Region

End Class
