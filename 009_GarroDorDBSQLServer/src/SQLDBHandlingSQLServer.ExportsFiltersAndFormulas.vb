' Stores and reads export definitions with their attached data configurations, incoming filters
' and formulas in the configuration SQL Server database, and writes history values once per
' reference and date. Most methods open their own configuration connection through
' GetNewSqlConnection, run parameterised commands, log any exception through LogError and return a
' sentinel, then release the objects in Finally. Saves use an update-then-insert pattern: an
' UPDATE keyed on name or ID runs first, and an INSERT follows only when it touched zero rows.
' Exports cascade to their data configurations on save, load and delete, and formula text is
' encrypted on write and decrypted on read with FullInitInfo.CryptPW.
Imports System.Data.SqlClient
Imports System.Data.Common
Imports SiMon_Classes.BasicSiMonCrypt
Imports System.Collections.ObjectModel
Imports SiMon_Classes
Imports SIMON
Imports System.Linq

Public Class SQLDBHandlingSQLServer
    Inherits SIMON.SQLDBHandlingBase

#Region "writing to DB - DkWriteRevison"
    ''' <summary>
    ''' Dispatches a history write by value type. XAML items match an empty Case and reach End
    ''' Function with no Return, so VB hands back the Integer default 0. Every other type goes to
    ''' the regular writer.
    ''' </summary>
    Friend Function DbDkWriteRevisionSafeWOL(myItem As DbDkWriteArgs, connConfig As DbConnection, connHistory As DbConnection, ByRef GenerateExOutput As Boolean) As Integer
        Select Case myItem.MyDK.valuetyp
            ' Nothing is written for XAML here, so the caller gets 0 for these items.
            Case clsDataKonfig.DataKonfigTyp._XAML
                ' handled in DbDkWriteRevisionSafe(myItem, connConfig, connHistory, GenerateExOutput)
            Case Else
                Return DbDkWriteRevisionSafeWOLForRegularTypes(myItem, connConfig, connHistory, GenerateExOutput)
        End Select

    End Function

    '_________________________________________________________________________________
    Friend Function DbDkWriteRevisionSafeWOLForRegularTypes(myItem As DbDkWriteArgs, connConfig As DbConnection, connHistory As DbConnection, ByRef GenerateExOutput As Boolean) As Integer
        ' The XAML check is repeated here so that a direct call with a XAML item also returns 0
        ' without touching the database.
        If myItem.MyDK.valuetyp = clsDataKonfig.DataKonfigTyp._XAML Then
            Return 0
        End If

        ' Only the command is created here. Both connections belong to the caller, which is why
        ' Finally hands ReleaseSQLObjects the command alone and no connection.
        Dim cmd As New SqlClient.SqlCommand

        Try
            cmd.Connection = CType(connHistory, SqlClient.SqlConnection)

            ' Only the table name is formatted into the SQL, and it is chosen from the value type
            ' by TableNames.GetHistoryDBNameByType. The count looks for a row with the same refID
            ' and Datum, so a second write for the same item and timestamp is not inserted again.
            cmd.CommandText = String.Format("SELECT Count(*) from {0} where refID=@refID and Datum=@Datum", TableNames.GetHistoryDBNameByType(myItem.MyDK.valuetyp))
            cmd.Parameters.AddWithValue("@refID", myItem.MyDK.ID)
            cmd.Parameters.AddWithValue("@Datum", myItem.Datum)

            ' @Wert is added before the count query runs so that the same parameter collection can
            ' serve the INSERT once CommandText is swapped.
            cmd.Parameters.AddWithValue("@Wert", myItem.Wert)
            Dim result As Integer = Convert.ToInt32(cmd.ExecuteScalar())
            ' A nonzero count means a value already exists for this refID and Datum. The method
            ' returns 1 and writes nothing.
            If result <> 0 Then
                ' Wert ist bereits vorhanden und soll daher nicht geschrieben werden
                Return 1
            End If

            ' This reuses the command and its three parameters. The result is the row count from
            ' ExecuteNonQuery, normally 1. Any exception yields -99.
            cmd.CommandText = String.Format("INSERT INTO {0} (refID,Wert,Datum) VALUES (@refID,@Wert,@Datum)", TableNames.GetHistoryDBNameByType(myItem.MyDK.valuetyp))
            Return cmd.ExecuteNonQuery

        Catch ex As Exception
            LogError(ex, True, False)
            Return -99 ' -99 = wenn Exception auftritt

        Finally
            ReleaseSQLObjects(Nothing, cmd, Nothing)
        End Try


    End Function
#End Region

#Region "Danger Zone - only for developement purposes"
#Region "Dangerous things with SQL commands or SQL injection potential"
#End Region ' Dangerous things with SQL commands or SQL injection potential
#End Region ' Danger Zone - only for developement purposes


    ''' <summary>
    ''' Schreibe eine neuen Export in die DB. Oder ändert einen vorhandenen. 
    ''' </summary>
    ''' <param name="Export"></param>
    ''' <returns></returns>
    Public Overrides Function schreibeExport(Export As clsExport) As Integer
        ' This method opens its own configuration connection and releases it in Finally together
        ' with the command.
        Dim cmd As New SqlClient.SqlCommand

        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            ' sName identifies the export. The UPDATE runs first, and its affected-row count
            ' decides whether an insert is needed.
            cmd.CommandText = "UPDATE TExport SET bis=@bis, filename=@filename, pfad=@pfad, singleFile=@singleFile, von=@von, dateityp=@dateityp, vorlage=@vorlage, exporttyp=@exporttyp where sName=@sName"

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@bis", Export.bis)
            cmd.Parameters.AddWithValue("@filename", Export.filename)
            cmd.Parameters.AddWithValue("@pfad", Export.pfad)
            cmd.Parameters.AddWithValue("@singleFile", Export.singleFile)
            cmd.Parameters.AddWithValue("@sName", Export.sName)
            cmd.Parameters.AddWithValue("@von", Export.von)
            cmd.Parameters.AddWithValue("@dateityp", Export.DateiTyp)
            cmd.Parameters.AddWithValue("@vorlage", Export.Vorlage)
            ' Typ is stored as its integer value. LoadExports casts it back to enumExportTyp.
            cmd.Parameters.AddWithValue("@exporttyp", CInt(Export.Typ))

            Dim result As Integer = cmd.ExecuteNonQuery

            ' Zero updated rows means no export has this sName yet. The same parameters are then
            ' reused for the INSERT.
            If result = 0 Then
                ' Datensatz in die DB noch nicht vorhanden insert bitte
                cmd.CommandText = "INSERT INTO TExport (bis,filename,pfad,singleFile,von,dateityp,vorlage,exporttyp,sName) OUTPUT Inserted.ID VALUES (@bis,@filename,@pfad,@singleFile,@von,@dateityp,@vorlage,@exporttyp,@sName)"
                ' OUTPUT Inserted.ID makes ExecuteScalar return the new row's identity. It is
                ' copied into Export.ID, and result becomes 1 when that ID is positive.
                Dim sch As Long = Convert.ToInt64(cmd.ExecuteScalar())

                ' es wird eine ID zurückgegeben, also wurde der insert ausgeführt
                Export.ID = sch
                If sch > 0 Then
                    result = 1
                Else
                    result = 0
                End If

            End If

            ' Each child is saved after the parent, whether the parent was updated or inserted.
            ' Each child save that returns a positive number adds 1. Example: the update hits 1
            ' row and two children each return 1, so the method returns 3. A child's refExport is
            ' written as it stands and is not set from Export.sName here.
            For Each DataKonfig As clsExportDataKonfigs In Export.TargetDataKonfigs
                ' schreibeExportDataKonfig opens its own connection, so no transaction spans the
                ' parent and child writes. A failing child logs its error and returns -1, which
                ' adds nothing to result.
                Dim sch As Integer = schreibeExportDataKonfig(DataKonfig)
                If sch > 0 Then
                    result += 1
                End If
            Next


            Return result
        Catch ex As Exception
            LogError(ex, True, False)
            ' -1 signals an exception in the parent write or in the child loop. Changes already
            ' executed stay in the database.
            Return -1
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Schreibe eine neuen ExportDatakonfig in die DB. Oder ändert einen vorhandenen. 
    ''' </summary>
    ''' <param name="Export"></param>
    ''' <returns></returns>
    Public Overrides Function schreibeExportDataKonfig(Export As clsExportDataKonfigs) As Integer
        Dim cmd As New SqlClient.SqlCommand

        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            ' A data configuration is identified by ID. An ID that matches no row, for example one
            ' from an object never saved, falls through to the insert.
            cmd.CommandText = "UPDATE TExportDataKonfigs SET sName=@sName, refExport=@refExport where ID=@ID"

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sName", Export.sName)
            cmd.Parameters.AddWithValue("@refExport", Export.refExport)
            cmd.Parameters.AddWithValue("@ID", Export.ID)

            Dim result As Integer = cmd.ExecuteNonQuery

            If result = 0 Then
                ' Datensatz in die DB noch nicht vorhanden insert bitte
                cmd.CommandText = "INSERT INTO TExportDataKonfigs (sName,refExport) OUTPUT Inserted.ID VALUES (@sName,@refExport)"
                ' The generated identity is written back to Export.ID, so saving the same object
                ' again updates its row instead of inserting a second one.
                Dim sch As Long = Convert.ToInt64(cmd.ExecuteScalar())

                ' es wird eine ID zurückgegeben, also wurde der insert ausgeführt
                Export.ID = sch
                If sch > 0 Then
                    result = 1
                Else
                    result = 0
                End If

            End If

            ' The result is the updated row count, or 1 or 0 after an insert depending on whether
            ' a positive ID came back.
            Return result
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Löscht einen Export aus der DB
    ''' </summary>
    ''' <param name="sName"></param>
    ''' <returns></returns>
    Public Overrides Function LoescheExport(sName As String) As Integer
        Dim cmd As New SqlClient.SqlCommand

        Try
            ' The child data configurations are deleted first, by refExport, on their own
            ' connection. Their return value is ignored, and their errors are logged inside
            ' LoescheExportDataKonfigs.
            LoescheExportDataKonfigs(sName)
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sName", sName)
            cmd.CommandText = "DELETE FROM TExport WHERE sName=@sName"

            ' The result is the number of TExport rows removed, 0 when no export has this name. An
            ' exception returns -1.
            Return cmd.ExecuteNonQuery

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Löscht alle exportdatenkonfigs die zu einem Export mit dem Namen sName gehören. 
    ''' </summary>
    ''' <param name="sName"></param>
    ''' <returns></returns>
    Public Overrides Function LoescheExportDataKonfigs(sName As String) As Integer
        Dim cmd As New SqlClient.SqlCommand

        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sName", sName)
            ' refExport holds the owning export's sName, the same key that LoadExportDataKonfigs
            ' filters on.
            cmd.CommandText = "DELETE FROM TExportDataKonfigs WHERE refExport=@sName"

            Return cmd.ExecuteNonQuery

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Löscht eine ExportDataKonfig aus der Datenbank mit der ID
    ''' </summary>
    ''' <param name="ID"></param>
    ''' <returns></returns>
    Public Overrides Function LoescheExportDataKonfigsByID(ID As Long) As Integer
        Dim cmd As New SqlClient.SqlCommand

        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ID", ID)
            cmd.CommandText = "DELETE FROM TExportDataKonfigs WHERE ID=@ID"

            ' The result is the number of rows removed, 0 when the ID is not found, or -1 on an
            ' exception.
            Return cmd.ExecuteNonQuery

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Lade alle Exports aus der Tabelle TExport. 
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function LoadExports() As ObservableCollection(Of clsExport)
        Dim listExports As New ObservableCollection(Of clsExport)
        Dim cmd As New SqlClient.SqlCommand
        Dim result As SqlClient.SqlDataReader = Nothing

        Try

            ' Columns are read by name, so the TExport column order does not matter, but every
            ' named column must exist or the read throws.
            cmd.CommandText = "SELECT * FROM TExport"

            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            result = cmd.ExecuteReader

            While result.Read
                Dim Exp As New clsExport
                ' ID is converted without a DBNull check. The other columns are assigned only when
                ' non-null, so a null column leaves the property at whatever clsExport initialises
                ' it to.
                Exp.ID = Convert.ToInt32(result("ID"))
                If (Not IsDBNull(result("sName"))) Then Exp.sName = result("sName").ToString
                If (Not IsDBNull(result("bis"))) Then Exp.bis = result("bis").ToString
                If (Not IsDBNull(result("von"))) Then Exp.von = result("von").ToString
                If (Not IsDBNull(result("filename"))) Then Exp.filename = result("filename").ToString
                If (Not IsDBNull(result("pfad"))) Then Exp.pfad = result("pfad").ToString
                If (Not IsDBNull(result("singleFile"))) Then Exp.singleFile = Convert.ToInt32(result("singleFile"))
                If (Not IsDBNull(result("dateityp"))) Then Exp.DateiTyp = result("dateityp").ToString
                If (Not IsDBNull(result("exporttyp"))) Then Exp.Typ = DirectCast(result("exporttyp"), enumExportTyp)
                If (Not IsDBNull(result("vorlage"))) Then Exp.Vorlage = result("vorlage").ToString
                ' The children are loaded by export name through LoadExportDataKonfigs on a
                ' separate connection while this reader is still open.
                Exp.TargetDataKonfigs = LoadExportDataKonfigs(Exp.sName)
                listExports.Add(Exp)
            End While

        Catch ex As Exception
            ' On an exception the error is logged and the exports read so far are returned. The
            ' caller gets a possibly partial collection, never Nothing.
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, result)
        End Try
        Return listExports

    End Function

    ''' <summary>
    ''' Laden alle ExportDataKonfigs, die zu einem Export mit dem Namen sName gehören. 
    ''' </summary>
    ''' <param name="refExport"></param>
    ''' <returns></returns>
    Public Overrides Function LoadExportDataKonfigs(refExport As String) As ObservableCollection(Of clsExportDataKonfigs)
        Dim listExportDataKonfigs As New ObservableCollection(Of clsExportDataKonfigs)
        Dim cmd As New SqlClient.SqlCommand
        Dim result As SqlClient.SqlDataReader = Nothing

        Try

            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            ' The filter is parameterised on the export name. An export without children yields an
            ' empty collection.
            cmd.CommandText = "SELECT * FROM TExportDataKonfigs WHERE refExport=@refExport"

            cmd.Parameters.AddWithValue("@refExport", refExport)
            result = cmd.ExecuteReader

            While result.Read
                Dim DataKonfig As New clsExportDataKonfigs
                DataKonfig.ID = Convert.ToInt32(result("ID"))
                If (Not IsDBNull(result("sName"))) Then DataKonfig.sName = result("sName").ToString
                If (Not IsDBNull(result("refExport"))) Then DataKonfig.refExport = result("refExport").ToString
                listExportDataKonfigs.Add(DataKonfig)
            End While

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, result)
        End Try

        Return listExportDataKonfigs

    End Function


    ''' <summary>
    ''' Lade alle Filter aus der Tabelle Tfilter
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function LoadFilterIN() As ObservableCollection(Of clsFilterIN)
        Dim listFilter As New ObservableCollection(Of clsFilterIN)
        Dim cmd As New SqlClient.SqlCommand
        Dim result As SqlClient.SqlDataReader = Nothing

        Try
            cmd.Parameters.Clear()
            ' All filters are returned in the order the database delivers them, since no ORDER BY
            ' is given.
            cmd.CommandText = "SELECT * FROM TFilterIN"

            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            result = cmd.ExecuteReader

            While result.Read
                Dim Filter As New clsFilterIN
                ' ID is read without a DBNull check. The three text columns are copied only when
                ' they are not null.
                Filter.ID = Convert.ToInt32(result("ID"))
                If (Not IsDBNull(result("sourceSimon"))) Then Filter.sourceSimon = result("sourceSimon").ToString
                If (Not IsDBNull(result("sourceSName"))) Then Filter.sourceSName = result("sourceSName").ToString
                If (Not IsDBNull(result("zielSName"))) Then Filter.zielSName = result("zielSName").ToString
                listFilter.Add(Filter)
            End While

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, result)
        End Try
        Return listFilter

    End Function

    ''' <summary>
    ''' Löscht einen Filter aus der Datenbank 
    ''' </summary>
    ''' <param name="ID"></param>
    ''' <returns></returns>
    Public Overrides Function LoescheFilterIN(ID As Long) As Integer
        Dim cmd As New SqlClient.SqlCommand

        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            cmd.CommandText = "DELETE FROM TFilterIN WHERE ID=@ID"

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ID", ID)
            cmd.ExecuteNonQuery()
            ' 1 is returned whenever the DELETE executes without an exception, including when no
            ' row had that ID. -1 is returned only on an exception.
            Return 1

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, Nothing)
        End Try

    End Function


    ''' <summary>
    ''' Schreibt eine Änderung in der Tabelle Filter oder einen neuen Filter. 
    ''' </summary>
    ''' <param name="Filter"></param>
    ''' <returns></returns>
    Public Overrides Function schreibeFilterINByID(Filter As clsFilterIN) As Integer
        Dim cmd As New SqlClient.SqlCommand

        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            ' A filter is identified by ID. The update-then-insert pattern is the same as for
            ' exports.
            cmd.CommandText = "UPDATE TFilterIN SET zielSName=@zielSName,sourceSimon=@sourceSimon,sourceSName=@sourceSName where ID=@ID"

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ID", Filter.ID)
            cmd.Parameters.AddWithValue("@zielSName", Filter.zielSName)
            cmd.Parameters.AddWithValue("@sourceSimon", Filter.sourceSimon)
            cmd.Parameters.AddWithValue("@sourceSName", Filter.sourceSName)

            Dim result As Integer = cmd.ExecuteNonQuery

            If result = 0 Then
                ' Datensatz in die DB noch nicht vorhanden insert bitte
                cmd.CommandText = "INSERT INTO TFilterIN (zielSName,sourceSimon,sourceSName) VALUES (@zielSName,@sourceSimon,@sourceSName)"
                ' The INSERT leaves ID to the database and does not read the generated value back,
                ' so Filter.ID keeps the value it had. The result is the inserted row count.
                result = cmd.ExecuteNonQuery
            End If

            Return result

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Lade alle Formeln aus der Tabelle TFormel
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function LoadFormeln(Optional Upload As Boolean = False) As ObservableCollection(Of clsFormel)
        Dim listFormel As New ObservableCollection(Of clsFormel)
        Dim cmd As New SqlClient.SqlCommand
        Dim result As SqlClient.SqlDataReader = Nothing

        Try

            ' Sorting by bez determines the order of the returned collection.
            cmd.CommandText = "SELECT * FROM TFormel ORDER BY bez"

            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            cmd.Parameters.Clear()
            result = cmd.ExecuteReader

            While result.Read
                Dim Formel As New clsFormel
                Formel.ID = Convert.ToInt32(result("ID"))
                If (Not IsDBNull(result("sName"))) Then Formel.sName = result("sName").ToString
                If (Not IsDBNull(result("bez"))) Then Formel.bez = result("bez").ToString
                ' Stored formula text is encrypted. It is decrypted here with
                ' FullInitInfo.CryptPW, the same password schreibeFormelBySName uses to encrypt
                ' it, so both sides must run with the same FullInitInfo for the text to
                ' round-trip.
                If (Not IsDBNull(result("formel"))) Then Formel.formel = DecryptWithParameters(result("formel").ToString, FullInitInfo.CryptPW, Nothing)
                ' IstAktiv is converted to Int32 only when the column is not null.
                If (Not IsDBNull(result("IstAktiv"))) Then Formel.IstAktiv = Convert.ToInt32(result("IstAktiv"))
                listFormel.Add(Formel)
            End While

        Catch ex As Exception
            ' A failure is logged and the formulas read so far are returned, still sorted by bez.
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, result)
        End Try
        Return listFormel

    End Function


    ''' <summary>
    ''' Löscht eine Formel aus der Datenbank 
    ''' </summary>
    ''' <param name="sName"></param>
    ''' <returns></returns>
    Public Overrides Function LoescheFormel(sName As String) As Integer
        Dim cmd As New SqlClient.SqlCommand

        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sName", sName)
            cmd.CommandText = "DELETE FROM TFormel WHERE sName=@sName"

            ' The result is the number of rows deleted for this name, 0 when none match, or -1 on
            ' an exception.
            Return cmd.ExecuteNonQuery

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Schreibt eine Formel in die Formellisten-Tabelle. Formel wird aufgrund des Namens identifiziert. 
    ''' </summary>
    ''' <param name="Formel"></param>
    ''' <returns></returns>
    Public Overrides Function schreibeFormelBySName(Formel As clsFormel) As Integer
        Dim cmd As New SqlClient.SqlCommand

        Try
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            ' A formula is identified by sName. The UPDATE runs first, and a zero row count leads
            ' to the insert.
            cmd.CommandText = "UPDATE TFormel Set bez=@bez, formel=@formel,IstAktiv=@IstAktiv where sName=@sName"

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sName", Formel.sName)
            cmd.Parameters.AddWithValue("@bez", Formel.bez)
            ' The formula is encrypted once into the shared parameter, so the update and the
            ' fallback insert store the same ciphertext.
            cmd.Parameters.AddWithValue("@formel", EncryptWithParameters(Formel.formel, FullInitInfo.CryptPW, Nothing))
            cmd.Parameters.AddWithValue("@IstAktiv", Formel.IstAktiv)

            Dim result As Integer = cmd.ExecuteNonQuery

            If result = 0 Then
                ' Datensatz in die DB noch nicht vorhanden insert bitte
                cmd.CommandText = "INSERT INTO TFormel (sName,bez,formel,IstAktiv) VALUES (@sName,@bez,@formel,@IstAktiv)"
                ' The result is the inserted row count. -1 is returned if either command or the
                ' encryption throws.
                result = cmd.ExecuteNonQuery
            End If

            Return result

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSQLObjects(cmd.Connection, cmd, Nothing)
        End Try
    End Function
End Class
