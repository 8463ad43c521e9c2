' Stores macro templates and macros in SQL Server, and deletes mailing entries by name. Each write
' is a single parameterised command, run on a connection the method opens itself or, for the
' import variants, on one the caller supplies. The import methods first run an UPDATE matched on
' sName. Only when no row was affected do they re-point the same command at an INSERT, whose
' OUTPUT clause returns the new identity, and write that identity back into the object's ID. The
' plain write methods choose INSERT or UPDATE up front, from whether the object's ID is above
' zero. Every method returns the affected row count (1 or 0 for an insert), or -1 after logging an
' exception, and releases the command, plus the connection only when it opened that connection
' itself.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports SiMon_Classes.BasicSiMonCrypt
Imports SiMon_Classes

Partial Public Class SQLDBHandlingSQLServer
    Inherits SIMON.SQLDBHandlingBase


#Region "Definitions"
#End Region

#Region "Public Spcific Functions"

#Region "Public Dataset-Retriever Functions"

#Region "Write to DB"

    ''' <summary>
    ''' Writes a macro template into the DB, updating it by name or inserting it if missing
    ''' </summary>
    Public Overrides Function schreibeMacroVorlageForImport(MacroVorlage As clsMacroVorlage, Optional ByVal DBConn As DbConnection = Nothing) As Integer
        ' The command is created before the Try so the Finally block can reach it and its
        ' Connection on every exit path, whether the method returns normally or through the Catch.
        Dim cmd As SqlCommand = New SqlCommand()
        Try
            ' Neue Verbindung
            If DBConn Is Nothing Then
                ' With no caller connection, a fresh config connection is fetched here, and this
                ' method owns it and releases it in Finally. No Open call follows before
                ' ExecuteNonQuery, so the connection has to come back ready for use.
                cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            Else
                ' A caller-supplied connection lets a batch of imports share one connection. It
                ' must really be a SqlConnection, otherwise CType throws InvalidCastException,
                ' which the Catch turns into -1. It must also already be open, since nothing here
                ' opens it.
                cmd.Connection = CType(DBConn, SqlConnection)
            End If
            ' The UPDATE is tried first and matches on sName, not on ID, so an imported template
            ' overwrites the stored template of the same name. sName itself is never changed by
            ' the statement. If several rows share the name, all of them are overwritten and the
            ' returned count reflects that.
            cmd.CommandText = "UPDATE TMacroVorlagen " &
                                  "SET MacroText=@MacroText," &
                                  "MacroXAML=@MacroXAML," &
                                  "paramName01=@paramName01," &
                                  "paramName02=@paramName02," &
                                  "paramName03=@paramName03," &
                                  "paramName04=@paramName04," &
                                  "paramName05=@paramName05," &
                                  "paramName06=@paramName06," &
                                  "paramName07=@paramName07," &
                                  "paramName08=@paramName08," &
                                  "paramName09=@paramName09," &
                                  "paramName10=@paramName10 " &
                                  "where sName=@sName"

            ' The parameters are bound once for both statements. The INSERT further down reuses
            ' this same collection, because every placeholder it contains is also bound here.
            ' Clearing the collection between the UPDATE and the INSERT would leave the INSERT
            ' without values.
            cmd.Parameters.Clear()
            ' @sName serves as the UPDATE's match key and as the INSERT's name column.
            cmd.Parameters.AddWithValue("@sName", MacroVorlage.sName)
            ' Only MacroText and MacroXAML are encrypted, with FullInitInfo.CryptPW. The ten
            ' parameter names are stored as given, so readers of these two columns get ciphertext
            ' rather than the raw text.
            cmd.Parameters.AddWithValue("@MacroText", EncryptWithParameters(MacroVorlage.MacroText, FullInitInfo.CryptPW, Nothing))
            cmd.Parameters.AddWithValue("@MacroXAML", EncryptWithParameters(MacroVorlage.MacroXAML, FullInitInfo.CryptPW, Nothing))
            ' Values are taken straight from the object; this method does no conversion of Nothing
            ' to DBNull.Value. AddWithValue infers each SQL type from the runtime value.
            cmd.Parameters.AddWithValue("@paramName01", MacroVorlage.paramName01)
            cmd.Parameters.AddWithValue("@paramName02", MacroVorlage.paramName02)
            cmd.Parameters.AddWithValue("@paramName03", MacroVorlage.paramName03)
            cmd.Parameters.AddWithValue("@paramName04", MacroVorlage.paramName04)
            cmd.Parameters.AddWithValue("@paramName05", MacroVorlage.paramName05)
            cmd.Parameters.AddWithValue("@paramName06", MacroVorlage.paramName06)
            cmd.Parameters.AddWithValue("@paramName07", MacroVorlage.paramName07)
            cmd.Parameters.AddWithValue("@paramName08", MacroVorlage.paramName08)
            cmd.Parameters.AddWithValue("@paramName09", MacroVorlage.paramName09)
            cmd.Parameters.AddWithValue("@paramName10", MacroVorlage.paramName10)
            Dim rowCount As Integer
            ' ExecuteNonQuery returns the number of rows the UPDATE changed. For example, it gives
            ' 1 when exactly one template has the imported name and 0 when none has, and 0 is the
            ' signal to insert.
            rowCount = cmd.ExecuteNonQuery

            ' Only a zero count falls through to the INSERT. Any positive count is returned as it
            ' is, and the object's ID is left unchanged rather than reloaded from the table.
            If rowCount = 0 Then
                ' The column list and the VALUES list are matched by position, so a column added
                ' to one must go at the same place in the other, and also into the UPDATE above
                ' and the bindings. OUTPUT Inserted.ID makes the INSERT return the new row's ID as
                ' a one-row result, which is why ExecuteScalar runs it.
                cmd.CommandText = "INSERT INTO TMacroVorlagen " &
                                  "(" &
                                  "sName," &
                                  "MacroText," &
                                  "MacroXAML," &
                                  "paramName01," &
                                  "paramName02," &
                                  "paramName03," &
                                  "paramName04," &
                                  "paramName05," &
                                  "paramName06," &
                                  "paramName07," &
                                  "paramName08," &
                                  "paramName09," &
                                  "paramName10" &
                                  ") OUTPUT Inserted.ID " &
                                  "VALUES (" &
                                  "@sName," &
                                  "@MacroText," &
                                  "@MacroXAML," &
                                  "@paramName01," &
                                  "@paramName02," &
                                  "@paramName03," &
                                  "@paramName04," &
                                  "@paramName05," &
                                  "@paramName06," &
                                  "@paramName07," &
                                  "@paramName08," &
                                  "@paramName09," &
                                  "@paramName10" &
                                  ")"

                ' ExecuteScalar yields the first column of the first row, which is the new ID. If
                ' it returned Nothing, Convert.ToInt64 would give 0, and the method would report 0
                ' rows written.
                Dim newID As Long = Convert.ToInt64(cmd.ExecuteScalar())
                ' The ID is written back into the caller's object, so after an import insert the
                ' object refers to the stored row. For example, an output of 57 sets
                ' MacroVorlage.ID to 57.
                MacroVorlage.ID = newID
                ' The result is turned into a row count: a positive ID such as 57 becomes 1 and
                ' anything else becomes 0. This keeps the insert branch's result in line with the
                ' UPDATE branch.
                rowCount = If(newID > 0, 1, 0)
            End If
            ' The caller sees a positive count when a row was updated or inserted, 0 when nothing
            ' matched and nothing was inserted, and -1 from the Catch below.
            Return rowCount
        Catch e As Exception
            LogError(e, True, False)
            ' A failure from the connection, the cast, the encryption or the SQL is logged and
            ' mapped to -1, and no exception reaches the caller. Callers therefore have to test
            ' for a negative result.
            Return -1
        Finally
            ' What gets released depends on ownership. A connection created here is released
            ' together with the command, while a caller's connection is left open so the caller
            ' can keep using it for further imports.
            If DBConn Is Nothing Then
                ReleaseSQLObjects(cmd.Connection, cmd, Nothing)
            Else
                ' Passing Nothing as the connection releases only the command; the shared
                ' connection stays the caller's to close.
                ReleaseSQLObjects(Nothing, cmd, Nothing)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Writes a macro template into the DB
    ''' </summary>
    Public Overrides Function schreibeMacroVorlage(MacroVorlage As clsMacroVorlage) As Integer
        ' Unlike the import variant, this method always opens its own connection. It picks the
        ' statement from the object's ID instead of trying an UPDATE first, so it runs one
        ' statement per call.
        Dim cmd As SqlCommand = New SqlCommand()
        Try
            ' Neue Verbindung
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            ' An ID of zero or below marks a template that is not stored yet. For example, a new
            ' object with ID 0 is inserted, while one loaded with ID 12 is updated.
            If MacroVorlage.ID <= 0 Then
                ' This is the same INSERT as on the import path; its OUTPUT clause returns the
                ' identity that ExecuteScalar reads further down.
                cmd.CommandText = "INSERT INTO TMacroVorlagen " &
                                  "(" &
                                  "sName," &
                                  "MacroText," &
                                  "MacroXAML," &
                                  "paramName01," &
                                  "paramName02," &
                                  "paramName03," &
                                  "paramName04," &
                                  "paramName05," &
                                  "paramName06," &
                                  "paramName07," &
                                  "paramName08," &
                                  "paramName09," &
                                  "paramName10" &
                                  ") OUTPUT Inserted.ID " &
                                  "VALUES (" &
                                  "@sName," &
                                  "@MacroText," &
                                  "@MacroXAML," &
                                  "@paramName01," &
                                  "@paramName02," &
                                  "@paramName03," &
                                  "@paramName04," &
                                  "@paramName05," &
                                  "@paramName06," &
                                  "@paramName07," &
                                  "@paramName08," &
                                  "@paramName09," &
                                  "@paramName10" &
                                  ")"
            Else
                ' The UPDATE is matched by sName, and the ID only selects this branch. For an
                ' object with ID 12 and sName "A", the row named "A" is overwritten. If no row has
                ' that name, nothing is updated, 0 is returned, and no insert follows.
                cmd.CommandText = "UPDATE TMacroVorlagen " &
                                  "Set MacroText=@MacroText," &
                                  "MacroXAML=@MacroXAML," &
                                  "paramName01=@paramName01," &
                                  "paramName02=@paramName02," &
                                  "paramName03=@paramName03," &
                                  "paramName04=@paramName04," &
                                  "paramName05=@paramName05," &
                                  "paramName06=@paramName06," &
                                  "paramName07=@paramName07," &
                                  "paramName08=@paramName08," &
                                  "paramName09=@paramName09," &
                                  "paramName10=@paramName10 " &
                                  "where sName=@sName"

            End If

            ' Both statements reference the same thirteen placeholders, so one binding block
            ' serves either branch. A field added to the SQL text must also be bound here, or
            ' execution fails for the undeclared parameter.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sName", MacroVorlage.sName)
            ' The encryption matches the import path, so templates are stored the same way
            ' whichever method writes them.
            cmd.Parameters.AddWithValue("@MacroText", EncryptWithParameters(MacroVorlage.MacroText, FullInitInfo.CryptPW, Nothing))
            cmd.Parameters.AddWithValue("@MacroXAML", EncryptWithParameters(MacroVorlage.MacroXAML, FullInitInfo.CryptPW, Nothing))
            cmd.Parameters.AddWithValue("@paramName01", MacroVorlage.paramName01)
            cmd.Parameters.AddWithValue("@paramName02", MacroVorlage.paramName02)
            cmd.Parameters.AddWithValue("@paramName03", MacroVorlage.paramName03)
            cmd.Parameters.AddWithValue("@paramName04", MacroVorlage.paramName04)
            cmd.Parameters.AddWithValue("@paramName05", MacroVorlage.paramName05)
            cmd.Parameters.AddWithValue("@paramName06", MacroVorlage.paramName06)
            cmd.Parameters.AddWithValue("@paramName07", MacroVorlage.paramName07)
            cmd.Parameters.AddWithValue("@paramName08", MacroVorlage.paramName08)
            cmd.Parameters.AddWithValue("@paramName09", MacroVorlage.paramName09)
            cmd.Parameters.AddWithValue("@paramName10", MacroVorlage.paramName10)
            ' The ID test is repeated so that the execution call matches the statement chosen
            ' above: the INSERT with OUTPUT is read through ExecuteScalar, and the UPDATE goes
            ' through ExecuteNonQuery. Both tests must change together.
            If MacroVorlage.ID <= 0 Then
                Dim newID As Long = Convert.ToInt64(cmd.ExecuteScalar())
                ' Writing the new ID back means a later call with the same object takes the UPDATE
                ' branch instead of inserting a second row.
                MacroVorlage.ID = newID
                Dim rowCount = If(newID > 0, 1, 0)
                Return rowCount
            Else
                ' The count is the number of rows carrying the template's name: normally 1, 0 when
                ' the name is absent, and more when the name occurs several times.
                Dim rowCount = cmd.ExecuteNonQuery()
                Return rowCount
            End If
        Catch e As Exception
            LogError(e, True, False)
            ' Returning -1 keeps a logged error apart from the 0 of an update that found no row.
            Return -1
        Finally
            ' The connection always belongs to this method, so it is released together with the
            ' command on every path.
            ReleaseSQLObjects(cmd.Connection, cmd, Nothing)
        End Try
    End Function


    ''' <summary>
    ''' Writes a Macro object into the DB
    ''' </summary>
    Public Overrides Function schreibeMacro(Macro As clsMacro) As Integer
        ' Macros follow the same ID-based insert-or-update scheme as templates, for a wider row.
        ' The row holds a template reference, an active flag, encrypted MacroText, ten parameter
        ' names, and 25 string, 10 numeric and 10 integer parameter values. A macro row has no
        ' XAML column.
        Dim cmd As SqlCommand = New SqlCommand()
        Try
            ' Neue Verbindung
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            ' "Not Macro.ID > 0" is the same test as ID <= 0: a zero or negative ID means the
            ' macro is not stored yet.
            If Not Macro.ID > 0 Then
                ' The INSERT has fifty-nine columns and fifty-nine values, matched by position, so
                ' keep both lists and the bindings below in the same order when editing. The
                ' OUTPUT clause returns the generated ID for ExecuteScalar.
                cmd.CommandText = "INSERT INTO TMacros " &
                                  "(" &
                                  "sName," &
                                  "refMacroVorlage," &
                                  "istAktiv," &
                                  "MacroText," &
                                  "paramName01," &
                                  "paramName02," &
                                  "paramName03," &
                                  "paramName04," &
                                  "paramName05," &
                                  "paramName06," &
                                  "paramName07," &
                                  "paramName08," &
                                  "paramName09," &
                                  "paramName10," &
                                  "StringParam01," &
                                  "StringParam02," &
                                  "StringParam03," &
                                  "StringParam04," &
                                  "StringParam05," &
                                  "StringParam06," &
                                  "StringParam07," &
                                  "StringParam08," &
                                  "StringParam09," &
                                  "StringParam10," &
                                  "StringParam11," &
                                  "StringParam12," &
                                  "StringParam13," &
                                  "StringParam14," &
                                  "StringParam15," &
                                  "StringParam16," &
                                  "StringParam17," &
                                  "StringParam18," &
                                  "StringParam19," &
                                  "StringParam20," &
                                  "StringParam21," &
                                  "StringParam22," &
                                  "StringParam23," &
                                  "StringParam24," &
                                  "StringParam25," &
                                  "NumericParam01," &
                                  "NumericParam02," &
                                  "NumericParam03," &
                                  "NumericParam04," &
                                  "NumericParam05," &
                                  "NumericParam06," &
                                  "NumericParam07," &
                                  "NumericParam08," &
                                  "NumericParam09," &
                                  "NumericParam10," &
                                  "IntParam01," &
                                  "IntParam02," &
                                  "IntParam03," &
                                  "IntParam04," &
                                  "IntParam05," &
                                  "IntParam06," &
                                  "IntParam07," &
                                  "IntParam08," &
                                  "IntParam09," &
                                  "IntParam10" &
                                  ") OUTPUT Inserted.ID " &
                                  "VALUES (" &
                                  "@sName," &
                                  "@refMacroVorlage," &
                                  "@istAktiv," &
                                  "@MacroText," &
                                  "@paramName01," &
                                  "@paramName02," &
                                  "@paramName03," &
                                  "@paramName04," &
                                  "@paramName05," &
                                  "@paramName06," &
                                  "@paramName07," &
                                  "@paramName08," &
                                  "@paramName09," &
                                  "@paramName10," &
                                  "@StringParam01," &
                                  "@StringParam02," &
                                  "@StringParam03," &
                                  "@StringParam04," &
                                  "@StringParam05," &
                                  "@StringParam06," &
                                  "@StringParam07," &
                                  "@StringParam08," &
                                  "@StringParam09," &
                                  "@StringParam10," &
                                  "@StringParam11," &
                                  "@StringParam12," &
                                  "@StringParam13," &
                                  "@StringParam14," &
                                  "@StringParam15," &
                                  "@StringParam16," &
                                  "@StringParam17," &
                                  "@StringParam18," &
                                  "@StringParam19," &
                                  "@StringParam20," &
                                  "@StringParam21," &
                                  "@StringParam22," &
                                  "@StringParam23," &
                                  "@StringParam24," &
                                  "@StringParam25," &
                                  "@NumericParam01," &
                                  "@NumericParam02," &
                                  "@NumericParam03," &
                                  "@NumericParam04," &
                                  "@NumericParam05," &
                                  "@NumericParam06," &
                                  "@NumericParam07," &
                                  "@NumericParam08," &
                                  "@NumericParam09," &
                                  "@NumericParam10," &
                                  "@IntParam01," &
                                  "@IntParam02," &
                                  "@IntParam03," &
                                  "@IntParam04," &
                                  "@IntParam05," &
                                  "@IntParam06," &
                                  "@IntParam07," &
                                  "@IntParam08," &
                                  "@IntParam09," &
                                  "@IntParam10" &
                                  ")"
            Else
                ' The UPDATE sets every column except sName and finds the row by sName, so this
                ' method cannot change a macro's name. If the object's sName no longer matches a
                ' stored row, the WHERE clause finds nothing and the method returns 0.
                cmd.CommandText = "UPDATE TMacros " &
                                  "Set refMacroVorlage=@refMacroVorlage," &
                                  "istAktiv=@istAktiv," &
                                  "MacroText=@MacroText," &
                                  "paramName01=@paramName01," &
                                  "paramName02=@paramName02," &
                                  "paramName03=@paramName03," &
                                  "paramName04=@paramName04," &
                                  "paramName05=@paramName05," &
                                  "paramName06=@paramName06," &
                                  "paramName07=@paramName07," &
                                  "paramName08=@paramName08," &
                                  "paramName09=@paramName09," &
                                  "paramName10=@paramName10," &
                                  "StringParam01=@StringParam01," &
                                  "StringParam02=@StringParam02," &
                                  "StringParam03=@StringParam03," &
                                  "StringParam04=@StringParam04," &
                                  "StringParam05=@StringParam05," &
                                  "StringParam06=@StringParam06," &
                                  "StringParam07=@StringParam07," &
                                  "StringParam08=@StringParam08," &
                                  "StringParam09=@StringParam09," &
                                  "StringParam10=@StringParam10," &
                                  "StringParam11=@StringParam11," &
                                  "StringParam12=@StringParam12," &
                                  "StringParam13=@StringParam13," &
                                  "StringParam14=@StringParam14," &
                                  "StringParam15=@StringParam15," &
                                  "StringParam16=@StringParam16," &
                                  "StringParam17=@StringParam17," &
                                  "StringParam18=@StringParam18," &
                                  "StringParam19=@StringParam19," &
                                  "StringParam20=@StringParam20," &
                                  "StringParam21=@StringParam21," &
                                  "StringParam22=@StringParam22," &
                                  "StringParam23=@StringParam23," &
                                  "StringParam24=@StringParam24," &
                                  "StringParam25=@StringParam25," &
                                  "NumericParam01=@NumericParam01," &
                                  "NumericParam02=@NumericParam02," &
                                  "NumericParam03=@NumericParam03," &
                                  "NumericParam04=@NumericParam04," &
                                  "NumericParam05=@NumericParam05," &
                                  "NumericParam06=@NumericParam06," &
                                  "NumericParam07=@NumericParam07," &
                                  "NumericParam08=@NumericParam08," &
                                  "NumericParam09=@NumericParam09," &
                                  "NumericParam10=@NumericParam10," &
                                  "IntParam01=@IntParam01," &
                                  "IntParam02=@IntParam02," &
                                  "IntParam03=@IntParam03," &
                                  "IntParam04=@IntParam04," &
                                  "IntParam05=@IntParam05," &
                                  "IntParam06=@IntParam06," &
                                  "IntParam07=@IntParam07," &
                                  "IntParam08=@IntParam08," &
                                  "IntParam09=@IntParam09," &
                                  "IntParam10=@IntParam10 " &
                                  "where sName=@sName"

            End If

            ' There are exactly fifty-nine bindings, one per column, serving both branches. Each
            ' name must match its @ placeholder character for character.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sName", Macro.sName)
            ' refMacroVorlage is stored as given; nothing in this method checks that the
            ' referenced template exists.
            cmd.Parameters.AddWithValue("@refMacroVorlage", Macro.refMacroVorlage)
            cmd.Parameters.AddWithValue("@istAktiv", Macro.istAktiv)
            ' As with templates, only MacroText is encrypted with FullInitInfo.CryptPW. All the
            ' parameter values, including the string ones, are stored as they are.
            cmd.Parameters.AddWithValue("@MacroText", EncryptWithParameters(Macro.MacroText, FullInitInfo.CryptPW, Nothing))
            cmd.Parameters.AddWithValue("@paramName01", Macro.paramName01)
            cmd.Parameters.AddWithValue("@paramName02", Macro.paramName02)
            cmd.Parameters.AddWithValue("@paramName03", Macro.paramName03)
            cmd.Parameters.AddWithValue("@paramName04", Macro.paramName04)
            cmd.Parameters.AddWithValue("@paramName05", Macro.paramName05)
            cmd.Parameters.AddWithValue("@paramName06", Macro.paramName06)
            cmd.Parameters.AddWithValue("@paramName07", Macro.paramName07)
            cmd.Parameters.AddWithValue("@paramName08", Macro.paramName08)
            cmd.Parameters.AddWithValue("@paramName09", Macro.paramName09)
            cmd.Parameters.AddWithValue("@paramName10", Macro.paramName10)
            cmd.Parameters.AddWithValue("@StringParam01", Macro.StringParam01)
            cmd.Parameters.AddWithValue("@StringParam02", Macro.StringParam02)
            cmd.Parameters.AddWithValue("@StringParam03", Macro.StringParam03)
            cmd.Parameters.AddWithValue("@StringParam04", Macro.StringParam04)
            cmd.Parameters.AddWithValue("@StringParam05", Macro.StringParam05)
            cmd.Parameters.AddWithValue("@StringParam06", Macro.StringParam06)
            cmd.Parameters.AddWithValue("@StringParam07", Macro.StringParam07)
            cmd.Parameters.AddWithValue("@StringParam08", Macro.StringParam08)
            cmd.Parameters.AddWithValue("@StringParam09", Macro.StringParam09)
            cmd.Parameters.AddWithValue("@StringParam10", Macro.StringParam10)
            cmd.Parameters.AddWithValue("@StringParam11", Macro.StringParam11)
            cmd.Parameters.AddWithValue("@StringParam12", Macro.StringParam12)
            cmd.Parameters.AddWithValue("@StringParam13", Macro.StringParam13)
            cmd.Parameters.AddWithValue("@StringParam14", Macro.StringParam14)
            cmd.Parameters.AddWithValue("@StringParam15", Macro.StringParam15)
            cmd.Parameters.AddWithValue("@StringParam16", Macro.StringParam16)
            cmd.Parameters.AddWithValue("@StringParam17", Macro.StringParam17)
            cmd.Parameters.AddWithValue("@StringParam18", Macro.StringParam18)
            cmd.Parameters.AddWithValue("@StringParam19", Macro.StringParam19)
            cmd.Parameters.AddWithValue("@StringParam20", Macro.StringParam20)
            cmd.Parameters.AddWithValue("@StringParam21", Macro.StringParam21)
            cmd.Parameters.AddWithValue("@StringParam22", Macro.StringParam22)
            cmd.Parameters.AddWithValue("@StringParam23", Macro.StringParam23)
            cmd.Parameters.AddWithValue("@StringParam24", Macro.StringParam24)
            cmd.Parameters.AddWithValue("@StringParam25", Macro.StringParam25)
            ' The numeric and integer parameters are bound from their runtime values, so
            ' AddWithValue chooses each SQL type from the property's .NET type.
            cmd.Parameters.AddWithValue("@NumericParam01", Macro.NumericParam01)
            cmd.Parameters.AddWithValue("@NumericParam02", Macro.NumericParam02)
            cmd.Parameters.AddWithValue("@NumericParam03", Macro.NumericParam03)
            cmd.Parameters.AddWithValue("@NumericParam04", Macro.NumericParam04)
            cmd.Parameters.AddWithValue("@NumericParam05", Macro.NumericParam05)
            cmd.Parameters.AddWithValue("@NumericParam06", Macro.NumericParam06)
            cmd.Parameters.AddWithValue("@NumericParam07", Macro.NumericParam07)
            cmd.Parameters.AddWithValue("@NumericParam08", Macro.NumericParam08)
            cmd.Parameters.AddWithValue("@NumericParam09", Macro.NumericParam09)
            cmd.Parameters.AddWithValue("@NumericParam10", Macro.NumericParam10)
            cmd.Parameters.AddWithValue("@IntParam01", Macro.IntParam01)
            cmd.Parameters.AddWithValue("@IntParam02", Macro.IntParam02)
            cmd.Parameters.AddWithValue("@IntParam03", Macro.IntParam03)
            cmd.Parameters.AddWithValue("@IntParam04", Macro.IntParam04)
            cmd.Parameters.AddWithValue("@IntParam05", Macro.IntParam05)
            cmd.Parameters.AddWithValue("@IntParam06", Macro.IntParam06)
            cmd.Parameters.AddWithValue("@IntParam07", Macro.IntParam07)
            cmd.Parameters.AddWithValue("@IntParam08", Macro.IntParam08)
            cmd.Parameters.AddWithValue("@IntParam09", Macro.IntParam09)
            cmd.Parameters.AddWithValue("@IntParam10", Macro.IntParam10)
            ' The repeated ID test pairs the INSERT with ExecuteScalar and the UPDATE with
            ' ExecuteNonQuery, so it must always agree with the test that chose the statement.
            If Not Macro.ID > 0 Then

                ' If ExecuteScalar returns Nothing, Convert.ToInt64 turns it into 0, so the ID
                ' becomes 0 and the method reports 0 rows.
                Dim newID As Long = Convert.ToInt64(cmd.ExecuteScalar())
                ' Writing the ID back makes a second save of the same object run as an update.
                Macro.ID = newID
                Dim rowCount = If(newID > 0, 1, 0)
                Return rowCount
            Else
                ' The result is the number of rows whose sName equals the macro's name.
                Dim rowCount = cmd.ExecuteNonQuery()
                Return rowCount
            End If
        Catch e As Exception
            LogError(e, True, False)
            ' Returning -1 separates a logged failure from 0, which means the update found no row
            ' with that name.
            Return -1
        Finally
            ' Both the connection and the command are released, because this method always opens
            ' its own connection.
            ReleaseSQLObjects(cmd.Connection, cmd, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Writes a Macro object into the DB, updating it by name or inserting it if missing
    ''' </summary>
    Public Overrides Function schreibeMacroForImport(Macro As clsMacro, Optional ByVal DBConn As DbConnection = Nothing) As Integer
        ' Macros are upserted by name here. The same UPDATE as in schreibeMacro runs first, and
        ' only when it changes no row is the same command turned into an INSERT. Unlike
        ' schreibeMacro, the object's ID plays no part in choosing the statement.
        Dim cmd As SqlCommand = New SqlCommand()
        Try
            ' Neue Verbindung
            If DBConn Is Nothing Then
                ' With no connection passed in, this method opens one and is responsible for
                ' releasing it.
                cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            Else
                ' The caller's connection must be an open SqlConnection. A different DbConnection
                ' type fails the cast and ends in -1.
                cmd.Connection = CType(DBConn, SqlConnection)
            End If

            ' The UPDATE leaves sName and ID untouched and matches on sName, so importing a macro
            ' whose name already exists replaces all its other columns with the imported values.
            cmd.CommandText = "UPDATE TMacros " &
                                  "Set refMacroVorlage=@refMacroVorlage," &
                                  "istAktiv=@istAktiv," &
                                  "MacroText=@MacroText," &
                                  "paramName01=@paramName01," &
                                  "paramName02=@paramName02," &
                                  "paramName03=@paramName03," &
                                  "paramName04=@paramName04," &
                                  "paramName05=@paramName05," &
                                  "paramName06=@paramName06," &
                                  "paramName07=@paramName07," &
                                  "paramName08=@paramName08," &
                                  "paramName09=@paramName09," &
                                  "paramName10=@paramName10," &
                                  "StringParam01=@StringParam01," &
                                  "StringParam02=@StringParam02," &
                                  "StringParam03=@StringParam03," &
                                  "StringParam04=@StringParam04," &
                                  "StringParam05=@StringParam05," &
                                  "StringParam06=@StringParam06," &
                                  "StringParam07=@StringParam07," &
                                  "StringParam08=@StringParam08," &
                                  "StringParam09=@StringParam09," &
                                  "StringParam10=@StringParam10," &
                                  "StringParam11=@StringParam11," &
                                  "StringParam12=@StringParam12," &
                                  "StringParam13=@StringParam13," &
                                  "StringParam14=@StringParam14," &
                                  "StringParam15=@StringParam15," &
                                  "StringParam16=@StringParam16," &
                                  "StringParam17=@StringParam17," &
                                  "StringParam18=@StringParam18," &
                                  "StringParam19=@StringParam19," &
                                  "StringParam20=@StringParam20," &
                                  "StringParam21=@StringParam21," &
                                  "StringParam22=@StringParam22," &
                                  "StringParam23=@StringParam23," &
                                  "StringParam24=@StringParam24," &
                                  "StringParam25=@StringParam25," &
                                  "NumericParam01=@NumericParam01," &
                                  "NumericParam02=@NumericParam02," &
                                  "NumericParam03=@NumericParam03," &
                                  "NumericParam04=@NumericParam04," &
                                  "NumericParam05=@NumericParam05," &
                                  "NumericParam06=@NumericParam06," &
                                  "NumericParam07=@NumericParam07," &
                                  "NumericParam08=@NumericParam08," &
                                  "NumericParam09=@NumericParam09," &
                                  "NumericParam10=@NumericParam10," &
                                  "IntParam01=@IntParam01," &
                                  "IntParam02=@IntParam02," &
                                  "IntParam03=@IntParam03," &
                                  "IntParam04=@IntParam04," &
                                  "IntParam05=@IntParam05," &
                                  "IntParam06=@IntParam06," &
                                  "IntParam07=@IntParam07," &
                                  "IntParam08=@IntParam08," &
                                  "IntParam09=@IntParam09," &
                                  "IntParam10=@IntParam10 " &
                                  "where sName=@sName"

            ' These fifty-nine bindings are used first by the UPDATE and then, unchanged, by the
            ' INSERT below, so the collection must not be cleared between the two statements.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sName", Macro.sName)
            cmd.Parameters.AddWithValue("@refMacroVorlage", Macro.refMacroVorlage)
            cmd.Parameters.AddWithValue("@istAktiv", Macro.istAktiv)
            ' MacroText is encrypted on every import, so the Macro object should carry plain text.
            ' Already encrypted text would be encrypted a second time.
            cmd.Parameters.AddWithValue("@MacroText", EncryptWithParameters(Macro.MacroText, FullInitInfo.CryptPW, Nothing))
            cmd.Parameters.AddWithValue("@paramName01", Macro.paramName01)
            cmd.Parameters.AddWithValue("@paramName02", Macro.paramName02)
            cmd.Parameters.AddWithValue("@paramName03", Macro.paramName03)
            cmd.Parameters.AddWithValue("@paramName04", Macro.paramName04)
            cmd.Parameters.AddWithValue("@paramName05", Macro.paramName05)
            cmd.Parameters.AddWithValue("@paramName06", Macro.paramName06)
            cmd.Parameters.AddWithValue("@paramName07", Macro.paramName07)
            cmd.Parameters.AddWithValue("@paramName08", Macro.paramName08)
            cmd.Parameters.AddWithValue("@paramName09", Macro.paramName09)
            cmd.Parameters.AddWithValue("@paramName10", Macro.paramName10)
            cmd.Parameters.AddWithValue("@StringParam01", Macro.StringParam01)
            cmd.Parameters.AddWithValue("@StringParam02", Macro.StringParam02)
            cmd.Parameters.AddWithValue("@StringParam03", Macro.StringParam03)
            cmd.Parameters.AddWithValue("@StringParam04", Macro.StringParam04)
            cmd.Parameters.AddWithValue("@StringParam05", Macro.StringParam05)
            cmd.Parameters.AddWithValue("@StringParam06", Macro.StringParam06)
            cmd.Parameters.AddWithValue("@StringParam07", Macro.StringParam07)
            cmd.Parameters.AddWithValue("@StringParam08", Macro.StringParam08)
            cmd.Parameters.AddWithValue("@StringParam09", Macro.StringParam09)
            cmd.Parameters.AddWithValue("@StringParam10", Macro.StringParam10)
            cmd.Parameters.AddWithValue("@StringParam11", Macro.StringParam11)
            cmd.Parameters.AddWithValue("@StringParam12", Macro.StringParam12)
            cmd.Parameters.AddWithValue("@StringParam13", Macro.StringParam13)
            cmd.Parameters.AddWithValue("@StringParam14", Macro.StringParam14)
            cmd.Parameters.AddWithValue("@StringParam15", Macro.StringParam15)
            cmd.Parameters.AddWithValue("@StringParam16", Macro.StringParam16)
            cmd.Parameters.AddWithValue("@StringParam17", Macro.StringParam17)
            cmd.Parameters.AddWithValue("@StringParam18", Macro.StringParam18)
            cmd.Parameters.AddWithValue("@StringParam19", Macro.StringParam19)
            cmd.Parameters.AddWithValue("@StringParam20", Macro.StringParam20)
            cmd.Parameters.AddWithValue("@StringParam21", Macro.StringParam21)
            cmd.Parameters.AddWithValue("@StringParam22", Macro.StringParam22)
            cmd.Parameters.AddWithValue("@StringParam23", Macro.StringParam23)
            cmd.Parameters.AddWithValue("@StringParam24", Macro.StringParam24)
            cmd.Parameters.AddWithValue("@StringParam25", Macro.StringParam25)
            cmd.Parameters.AddWithValue("@NumericParam01", Macro.NumericParam01)
            cmd.Parameters.AddWithValue("@NumericParam02", Macro.NumericParam02)
            cmd.Parameters.AddWithValue("@NumericParam03", Macro.NumericParam03)
            cmd.Parameters.AddWithValue("@NumericParam04", Macro.NumericParam04)
            cmd.Parameters.AddWithValue("@NumericParam05", Macro.NumericParam05)
            cmd.Parameters.AddWithValue("@NumericParam06", Macro.NumericParam06)
            cmd.Parameters.AddWithValue("@NumericParam07", Macro.NumericParam07)
            cmd.Parameters.AddWithValue("@NumericParam08", Macro.NumericParam08)
            cmd.Parameters.AddWithValue("@NumericParam09", Macro.NumericParam09)
            cmd.Parameters.AddWithValue("@NumericParam10", Macro.NumericParam10)
            cmd.Parameters.AddWithValue("@IntParam01", Macro.IntParam01)
            cmd.Parameters.AddWithValue("@IntParam02", Macro.IntParam02)
            cmd.Parameters.AddWithValue("@IntParam03", Macro.IntParam03)
            cmd.Parameters.AddWithValue("@IntParam04", Macro.IntParam04)
            cmd.Parameters.AddWithValue("@IntParam05", Macro.IntParam05)
            cmd.Parameters.AddWithValue("@IntParam06", Macro.IntParam06)
            cmd.Parameters.AddWithValue("@IntParam07", Macro.IntParam07)
            cmd.Parameters.AddWithValue("@IntParam08", Macro.IntParam08)
            cmd.Parameters.AddWithValue("@IntParam09", Macro.IntParam09)
            cmd.Parameters.AddWithValue("@IntParam10", Macro.IntParam10)

            ' Declaring rowCount without As infers Integer from ExecuteNonQuery, so the variable
            ' can later take the 1 or 0 from the insert branch.
            Dim rowCount = cmd.ExecuteNonQuery()

            ' For example, importing a macro whose name is not stored yet updates 0 rows and
            ' continues to the INSERT, while an existing name yields 1 here and skips the INSERT.
            If rowCount = 0 Then
                ' The column and VALUES order must match each other and the bindings above; the
                ' list is the same as in schreibeMacro's INSERT.
                cmd.CommandText = "INSERT INTO TMacros " &
                                  "(" &
                                  "sName," &
                                  "refMacroVorlage," &
                                  "istAktiv," &
                                  "MacroText," &
                                  "paramName01," &
                                  "paramName02," &
                                  "paramName03," &
                                  "paramName04," &
                                  "paramName05," &
                                  "paramName06," &
                                  "paramName07," &
                                  "paramName08," &
                                  "paramName09," &
                                  "paramName10," &
                                  "StringParam01," &
                                  "StringParam02," &
                                  "StringParam03," &
                                  "StringParam04," &
                                  "StringParam05," &
                                  "StringParam06," &
                                  "StringParam07," &
                                  "StringParam08," &
                                  "StringParam09," &
                                  "StringParam10," &
                                  "StringParam11," &
                                  "StringParam12," &
                                  "StringParam13," &
                                  "StringParam14," &
                                  "StringParam15," &
                                  "StringParam16," &
                                  "StringParam17," &
                                  "StringParam18," &
                                  "StringParam19," &
                                  "StringParam20," &
                                  "StringParam21," &
                                  "StringParam22," &
                                  "StringParam23," &
                                  "StringParam24," &
                                  "StringParam25," &
                                  "NumericParam01," &
                                  "NumericParam02," &
                                  "NumericParam03," &
                                  "NumericParam04," &
                                  "NumericParam05," &
                                  "NumericParam06," &
                                  "NumericParam07," &
                                  "NumericParam08," &
                                  "NumericParam09," &
                                  "NumericParam10," &
                                  "IntParam01," &
                                  "IntParam02," &
                                  "IntParam03," &
                                  "IntParam04," &
                                  "IntParam05," &
                                  "IntParam06," &
                                  "IntParam07," &
                                  "IntParam08," &
                                  "IntParam09," &
                                  "IntParam10" &
                                  ") OUTPUT Inserted.ID " &
                                  "VALUES (" &
                                  "@sName," &
                                  "@refMacroVorlage," &
                                  "@istAktiv," &
                                  "@MacroText," &
                                  "@paramName01," &
                                  "@paramName02," &
                                  "@paramName03," &
                                  "@paramName04," &
                                  "@paramName05," &
                                  "@paramName06," &
                                  "@paramName07," &
                                  "@paramName08," &
                                  "@paramName09," &
                                  "@paramName10," &
                                  "@StringParam01," &
                                  "@StringParam02," &
                                  "@StringParam03," &
                                  "@StringParam04," &
                                  "@StringParam05," &
                                  "@StringParam06," &
                                  "@StringParam07," &
                                  "@StringParam08," &
                                  "@StringParam09," &
                                  "@StringParam10," &
                                  "@StringParam11," &
                                  "@StringParam12," &
                                  "@StringParam13," &
                                  "@StringParam14," &
                                  "@StringParam15," &
                                  "@StringParam16," &
                                  "@StringParam17," &
                                  "@StringParam18," &
                                  "@StringParam19," &
                                  "@StringParam20," &
                                  "@StringParam21," &
                                  "@StringParam22," &
                                  "@StringParam23," &
                                  "@StringParam24," &
                                  "@StringParam25," &
                                  "@NumericParam01," &
                                  "@NumericParam02," &
                                  "@NumericParam03," &
                                  "@NumericParam04," &
                                  "@NumericParam05," &
                                  "@NumericParam06," &
                                  "@NumericParam07," &
                                  "@NumericParam08," &
                                  "@NumericParam09," &
                                  "@NumericParam10," &
                                  "@IntParam01," &
                                  "@IntParam02," &
                                  "@IntParam03," &
                                  "@IntParam04," &
                                  "@IntParam05," &
                                  "@IntParam06," &
                                  "@IntParam07," &
                                  "@IntParam08," &
                                  "@IntParam09," &
                                  "@IntParam10" &
                                  ")"

                ' The inserted ID comes back through the OUTPUT clause; a Nothing result would
                ' convert to 0.
                Dim newID As Long = Convert.ToInt64(cmd.ExecuteScalar())
                ' Only the insert branch sets Macro.ID. After an update, the object keeps whatever
                ' ID it had before the call.
                Macro.ID = newID
                ' A new ID such as 305 yields 1, and a non-positive result yields 0.
                rowCount = If(newID > 0, 1, 0)
            End If
            Return rowCount
        Catch e As Exception
            LogError(e, True, False)
            Return -1
        Finally
            ' As in the template import, only a connection opened here is released. A caller's
            ' connection stays open, so one connection can carry a whole batch of imports.
            If DBConn Is Nothing Then
                ReleaseSQLObjects(cmd.Connection, cmd, Nothing)
            Else
                ReleaseSQLObjects(Nothing, cmd, Nothing)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deletes every TMailing row whose sName equals the given name and returns how many rows were
    ''' removed: 0 when none matched, -1 after a logged error. The name is bound as a parameter
    ''' rather than placed into the SQL text.
    ''' </summary>
    Public Overrides Function LoescheMail(sName As String) As Integer
        Dim cmd As SqlCommand = New SqlCommand()
        Try
            ' The method always uses a fresh config connection and releases it in Finally.
            cmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            cmd.Parameters.Clear()

            ' Binding the parameter before setting CommandText works, because placeholders are
            ' only matched to parameters when the command executes.
            cmd.Parameters.AddWithValue("@sName", sName)

            cmd.CommandText = "DELETE FROM TMailing WHERE sName=@sName"
            ' ExecuteNonQuery returns the number of deleted rows, for example 2 if two mailings
            ' share the name.
            Return cmd.ExecuteNonQuery()
        Catch e As Exception
            LogError(e, True, False)
            ' Returning -1 marks a failure and keeps it apart from the 0 returned for a name with
            ' no rows.
            Return -1
        Finally
            ' The release runs on success and on failure alike, so the connection is not left open
            ' after an exception.
            ReleaseSQLObjects(cmd.Connection, cmd, Nothing)
        End Try
    End Function

#End Region

#End Region

#End Region

End Class
