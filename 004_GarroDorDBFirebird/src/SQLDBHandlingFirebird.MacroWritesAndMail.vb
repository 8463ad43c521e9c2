' Persists macro templates, macros and mail settings to the Firebird configuration database, and
' deletes mail settings. Each write method opens its own config connection, builds a parameterized
' INSERT or UPDATE, runs it, and hands the connection and command to ReleaseFBObjects in Finally.
' A record with ID <= 0 is inserted with "returning ID", and the new key is written back onto the
' object. Otherwise it updates the row whose sName matches. The import variant tries UPDATE first
' and falls back to INSERT, and it can run on a caller-supplied connection. All methods share one
' result convention: rows affected or 1/0 for an insert, and -1 after an exception has been
' logged.
Imports FirebirdSql.Data.FirebirdClient
Imports SiMon_Classes
Imports GarroDor.DB
Imports SIMON

Partial Public Class SQLDBHandlingFirebird
    Inherits SQLDBHandlingBase

    ''' <summary>
    ''' Saves a macro template and returns 1 or 0 for an insert, or the affected row count for an
    ''' update. It returns -1 when any step throws, including opening the connection.
    ''' </summary>
    Public Overrides Function schreibeMacroVorlage(MacroVorlage As clsMacroVorlage) As Integer
        Dim myCMD As New FbCommand

        Try
            ' Opens a fresh connection to the config database for this single call. The Finally
            ' block passes it back to ReleaseFBObjects, so no connection is held between calls.
            myCMD.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")

            ' ID decides the statement. Zero or negative means the template is not stored yet and
            ' gets an INSERT. Any positive ID gets an UPDATE, even if no row exists for it.
            If MacroVorlage.ID <= 0 Then
                myCMD.CommandText = "INSERT INTO TMacroVorlagen (sName,MacroText,MacroXAML,paramName01,paramName02,paramName03,paramName04,paramName05,paramName06,paramName07,paramName08,paramName09,paramName10) VALUES (@sName,@MacroText,@MacroXAML,@paramName01,@paramName02,@paramName03,@paramName04,@paramName05,@paramName06,@paramName07,@paramName08,@paramName09,@paramName10) returning ID"
            Else
                ' The UPDATE locates the row by sName, not by ID, and sName is not in the SET
                ' list. A template therefore cannot be renamed through this method, and an update
                ' with an unknown sName changes nothing and returns 0.
                myCMD.CommandText = "UPDATE TMacroVorlagen Set MacroText=@MacroText,MacroXAML=@MacroXAML,paramName01=@paramName01,paramName02=@paramName02,paramName03=@paramName03,paramName04=@paramName04,paramName05=@paramName05,paramName06=@paramName06,paramName07=@paramName07,paramName08=@paramName08,paramName09=@paramName09,paramName10=@paramName10 where sName=@sName"
            End If

            ' The same parameter set serves both statements. The UPDATE simply uses every name,
            ' including @sName in its WHERE clause.
            myCMD.Parameters.Clear()
            myCMD.Parameters.AddWithValue("@sName", MacroVorlage.sName)
            ' MacroText and MacroXAML are stored encrypted with the configured CryptPW. Anything
            ' that reads these columns has to decrypt them with the same password, while the ten
            ' parameter names are stored as given.
            myCMD.Parameters.AddWithValue("@MacroText", BasicSiMonCrypt.EncryptWithParameters(MacroVorlage.MacroText, FullInitInfo.CryptPW, Nothing))
            myCMD.Parameters.AddWithValue("@MacroXAML", BasicSiMonCrypt.EncryptWithParameters(MacroVorlage.MacroXAML, FullInitInfo.CryptPW, Nothing))
            myCMD.Parameters.AddWithValue("@paramName01", MacroVorlage.paramName01)
            myCMD.Parameters.AddWithValue("@paramName02", MacroVorlage.paramName02)
            myCMD.Parameters.AddWithValue("@paramName03", MacroVorlage.paramName03)
            myCMD.Parameters.AddWithValue("@paramName04", MacroVorlage.paramName04)
            myCMD.Parameters.AddWithValue("@paramName05", MacroVorlage.paramName05)
            myCMD.Parameters.AddWithValue("@paramName06", MacroVorlage.paramName06)
            myCMD.Parameters.AddWithValue("@paramName07", MacroVorlage.paramName07)
            myCMD.Parameters.AddWithValue("@paramName08", MacroVorlage.paramName08)
            myCMD.Parameters.AddWithValue("@paramName09", MacroVorlage.paramName09)
            myCMD.Parameters.AddWithValue("@paramName10", MacroVorlage.paramName10)

            ' The branch must repeat the ID test from above. The INSERT text ends with "returning
            ' ID" and is read with ExecuteScalar, while the UPDATE returns only a row count.
            If MacroVorlage.ID <= 0 Then
                ' ExecuteScalar yields the ID generated by the INSERT. Convert.ToInt64 turns a
                ' Nothing result into 0, which the next lines report as 0.
                Dim SubID As Long = Convert.ToInt64(myCMD.ExecuteScalar())
                MacroVorlage.ID = SubID
                ' The new key is copied onto the passed object before returning, so a second save
                ' of the same instance takes the UPDATE path. For example, a returned ID of 42
                ' sets ID to 42 and the method returns 1.
                Return If(SubID > 0, 1, 0)
            Else
                ' Returns the number of rows whose sName matched: 0 when none exists, and more
                ' than 1 only if several rows share that sName.
                Return myCMD.ExecuteNonQuery
            End If
        Catch ex As Exception
            ' Errors are logged and turned into -1 instead of being rethrown, so callers must
            ' check for a negative result.
            LogError(ex, True, False)
            Return -1
        Finally
            ' Runs on success and on every error path. myCMD.Connection may still be Nothing here
            ' when GetNewFBConnection threw before the assignment.
            ReleaseFBObjects(myCMD.Connection, myCMD, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Saves a macro with the same pattern as the template method, covering 10 parameter names plus
    ''' 25 string, 10 numeric and 10 integer parameter slots. It returns 1/0 for an insert, the row
    ''' count for an update, or -1 after a logged error.
    ''' </summary>
    Public Overrides Function schreibeMacro(Macro As clsMacro) As Integer
        Dim myCMD As New FbCommand

        Try
            myCMD.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")

            ' As with templates, an ID of zero or less selects the INSERT with "returning ID", and
            ' a positive ID selects the UPDATE.
            If Macro.ID <= 0 Then
                myCMD.CommandText = "INSERT INTO TMacros (sName,refMacroVorlage,istAktiv,MacroText,paramName01,paramName02,paramName03,paramName04,paramName05,paramName06,paramName07,paramName08,paramName09,paramName10,StringParam01,StringParam02,StringParam03,StringParam04,StringParam05,StringParam06,StringParam07,StringParam08,StringParam09,StringParam10,StringParam11,StringParam12,StringParam13,StringParam14,StringParam15,StringParam16,StringParam17,StringParam18,StringParam19,StringParam20,StringParam21,StringParam22,StringParam23,StringParam24,StringParam25,NumericParam01,NumericParam02,NumericParam03,NumericParam04,NumericParam05,NumericParam06,NumericParam07,NumericParam08,NumericParam09,NumericParam10,IntParam01,IntParam02,IntParam03,IntParam04,IntParam05,IntParam06,IntParam07,IntParam08,IntParam09,IntParam10) VALUES (@sName,@refMacroVorlage,@istAktiv,@MacroText,@paramName01,@paramName02,@paramName03,@paramName04,@paramName05,@paramName06,@paramName07,@paramName08,@paramName09,@paramName10,@StringParam01,@StringParam02,@StringParam03,@StringParam04,@StringParam05,@StringParam06,@StringParam07,@StringParam08,@StringParam09,@StringParam10,@StringParam11,@StringParam12,@StringParam13,@StringParam14,@StringParam15,@StringParam16,@StringParam17,@StringParam18,@StringParam19,@StringParam20,@StringParam21,@StringParam22,@StringParam23,@StringParam24,@StringParam25,@NumericParam01,@NumericParam02,@NumericParam03,@NumericParam04,@NumericParam05,@NumericParam06,@NumericParam07,@NumericParam08,@NumericParam09,@NumericParam10,@IntParam01,@IntParam02,@IntParam03,@IntParam04,@IntParam05,@IntParam06,@IntParam07,@IntParam08,@IntParam09,@IntParam10) returning ID"
            Else
                ' The UPDATE matches on sName and leaves sName unchanged. The column list must
                ' stay in step with the INSERT above and with the UPDATE and INSERT in
                ' schreibeMacroForImport, which repeat the same columns.
                myCMD.CommandText = "UPDATE TMacros Set refMacroVorlage=@refMacroVorlage,istAktiv=@istAktiv,MacroText=@MacroText,paramName01=@paramName01,paramName02=@paramName02,paramName03=@paramName03,paramName04=@paramName04,paramName05=@paramName05,paramName06=@paramName06,paramName07=@paramName07,paramName08=@paramName08,paramName09=@paramName09,paramName10=@paramName10,StringParam01=@StringParam01,StringParam02=@StringParam02,StringParam03=@StringParam03,StringParam04=@StringParam04,StringParam05=@StringParam05,StringParam06=@StringParam06,StringParam07=@StringParam07,StringParam08=@StringParam08,StringParam09=@StringParam09,StringParam10=@StringParam10,StringParam11=@StringParam11,StringParam12=@StringParam12,StringParam13=@StringParam13,StringParam14=@StringParam14,StringParam15=@StringParam15,StringParam16=@StringParam16,StringParam17=@StringParam17,StringParam18=@StringParam18,StringParam19=@StringParam19,StringParam20=@StringParam20,StringParam21=@StringParam21,StringParam22=@StringParam22,StringParam23=@StringParam23,StringParam24=@StringParam24,StringParam25=@StringParam25,NumericParam01=@NumericParam01,NumericParam02=@NumericParam02,NumericParam03=@NumericParam03,NumericParam04=@NumericParam04,NumericParam05=@NumericParam05,NumericParam06=@NumericParam06,NumericParam07=@NumericParam07,NumericParam08=@NumericParam08,NumericParam09=@NumericParam09,NumericParam10=@NumericParam10,IntParam01=@IntParam01,IntParam02=@IntParam02,IntParam03=@IntParam03,IntParam04=@IntParam04,IntParam05=@IntParam05,IntParam06=@IntParam06,IntParam07=@IntParam07,IntParam08=@IntParam08,IntParam09=@IntParam09,IntParam10=@IntParam10 where sName=@sName"
            End If

            myCMD.Parameters.Clear()
            myCMD.Parameters.AddWithValue("@sName", Macro.sName)
            ' refMacroVorlage and istAktiv are bound as they are on the object. Only MacroText is
            ' encrypted for macros; there is no MacroXAML column here, unlike templates.
            myCMD.Parameters.AddWithValue("@refMacroVorlage", Macro.refMacroVorlage)
            myCMD.Parameters.AddWithValue("@istAktiv", Macro.istAktiv)
            ' Encrypted with the same CryptPW as template text, so macro and template text are
            ' read back with one password.
            myCMD.Parameters.AddWithValue("@MacroText", BasicSiMonCrypt.EncryptWithParameters(Macro.MacroText, FullInitInfo.CryptPW, Nothing))
            myCMD.Parameters.AddWithValue("@paramName01", Macro.paramName01)
            myCMD.Parameters.AddWithValue("@paramName02", Macro.paramName02)
            myCMD.Parameters.AddWithValue("@paramName03", Macro.paramName03)
            myCMD.Parameters.AddWithValue("@paramName04", Macro.paramName04)
            myCMD.Parameters.AddWithValue("@paramName05", Macro.paramName05)
            myCMD.Parameters.AddWithValue("@paramName06", Macro.paramName06)
            myCMD.Parameters.AddWithValue("@paramName07", Macro.paramName07)
            myCMD.Parameters.AddWithValue("@paramName08", Macro.paramName08)
            myCMD.Parameters.AddWithValue("@paramName09", Macro.paramName09)
            myCMD.Parameters.AddWithValue("@paramName10", Macro.paramName10)
            ' The 25 string slots are bound one by one. Adding a slot means changing the INSERT
            ' column list, its VALUES list, the UPDATE SET list and these bindings together.
            myCMD.Parameters.AddWithValue("@StringParam01", Macro.StringParam01)
            myCMD.Parameters.AddWithValue("@StringParam02", Macro.StringParam02)
            myCMD.Parameters.AddWithValue("@StringParam03", Macro.StringParam03)
            myCMD.Parameters.AddWithValue("@StringParam04", Macro.StringParam04)
            myCMD.Parameters.AddWithValue("@StringParam05", Macro.StringParam05)
            myCMD.Parameters.AddWithValue("@StringParam06", Macro.StringParam06)
            myCMD.Parameters.AddWithValue("@StringParam07", Macro.StringParam07)
            myCMD.Parameters.AddWithValue("@StringParam08", Macro.StringParam08)
            myCMD.Parameters.AddWithValue("@StringParam09", Macro.StringParam09)
            myCMD.Parameters.AddWithValue("@StringParam10", Macro.StringParam10)
            myCMD.Parameters.AddWithValue("@StringParam11", Macro.StringParam11)
            myCMD.Parameters.AddWithValue("@StringParam12", Macro.StringParam12)
            myCMD.Parameters.AddWithValue("@StringParam13", Macro.StringParam13)
            myCMD.Parameters.AddWithValue("@StringParam14", Macro.StringParam14)
            myCMD.Parameters.AddWithValue("@StringParam15", Macro.StringParam15)
            myCMD.Parameters.AddWithValue("@StringParam16", Macro.StringParam16)
            myCMD.Parameters.AddWithValue("@StringParam17", Macro.StringParam17)
            myCMD.Parameters.AddWithValue("@StringParam18", Macro.StringParam18)
            myCMD.Parameters.AddWithValue("@StringParam19", Macro.StringParam19)
            myCMD.Parameters.AddWithValue("@StringParam20", Macro.StringParam20)
            myCMD.Parameters.AddWithValue("@StringParam21", Macro.StringParam21)
            myCMD.Parameters.AddWithValue("@StringParam22", Macro.StringParam22)
            myCMD.Parameters.AddWithValue("@StringParam23", Macro.StringParam23)
            myCMD.Parameters.AddWithValue("@StringParam24", Macro.StringParam24)
            myCMD.Parameters.AddWithValue("@StringParam25", Macro.StringParam25)

            ' The numeric and integer slots follow the same naming scheme. Every parameter name
            ' must appear in both statements, because one binding list serves whichever statement
            ' was chosen.
            myCMD.Parameters.AddWithValue("@NumericParam01", Macro.NumericParam01)
            myCMD.Parameters.AddWithValue("@NumericParam02", Macro.NumericParam02)
            myCMD.Parameters.AddWithValue("@NumericParam03", Macro.NumericParam03)
            myCMD.Parameters.AddWithValue("@NumericParam04", Macro.NumericParam04)
            myCMD.Parameters.AddWithValue("@NumericParam05", Macro.NumericParam05)
            myCMD.Parameters.AddWithValue("@NumericParam06", Macro.NumericParam06)
            myCMD.Parameters.AddWithValue("@NumericParam07", Macro.NumericParam07)
            myCMD.Parameters.AddWithValue("@NumericParam08", Macro.NumericParam08)
            myCMD.Parameters.AddWithValue("@NumericParam09", Macro.NumericParam09)
            myCMD.Parameters.AddWithValue("@NumericParam10", Macro.NumericParam10)

            myCMD.Parameters.AddWithValue("@IntParam01", Macro.IntParam01)
            myCMD.Parameters.AddWithValue("@IntParam02", Macro.IntParam02)
            myCMD.Parameters.AddWithValue("@IntParam03", Macro.IntParam03)
            myCMD.Parameters.AddWithValue("@IntParam04", Macro.IntParam04)
            myCMD.Parameters.AddWithValue("@IntParam05", Macro.IntParam05)
            myCMD.Parameters.AddWithValue("@IntParam06", Macro.IntParam06)
            myCMD.Parameters.AddWithValue("@IntParam07", Macro.IntParam07)
            myCMD.Parameters.AddWithValue("@IntParam08", Macro.IntParam08)
            myCMD.Parameters.AddWithValue("@IntParam09", Macro.IntParam09)
            myCMD.Parameters.AddWithValue("@IntParam10", Macro.IntParam10)

            ' Repeats the ID test so that only the INSERT is read through ExecuteScalar. The new
            ' ID is then stored on the macro, and 1 is returned when it is positive.
            If Macro.ID <= 0 Then
                Dim SubID As Long = Convert.ToInt64(myCMD.ExecuteScalar())
                Macro.ID = SubID
                Return If(SubID > 0, 1, 0)
            Else
                ' The update result is the matched row count, which is 0 if no macro with this
                ' sName exists.
                Return myCMD.ExecuteNonQuery
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ' The command and its own connection are released together whatever the outcome.
            ReleaseFBObjects(myCMD.Connection, myCMD, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Upserts a macro by sName for imports, ignoring the object's current ID. It first runs the
    ''' UPDATE and inserts only when no row matched. A caller doing many imports can pass one open
    ''' connection, which this method then leaves open.
    ''' </summary>
    Public Overrides Function schreibeMacroForImport(Macro As clsMacro, Optional DBConn As Common.DbConnection = Nothing) As Integer
        Dim myCMD As New FbCommand

        Try
            Dim Found As Integer

            ' Without a caller connection, a new config connection is opened and owned by this
            ' call. With one, that connection is reused and the caller stays responsible for it.
            If DBConn Is Nothing Then
                myCMD.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            Else
                ' DirectCast throws InvalidCastException if the supplied connection is not an
                ' FbConnection. That error is caught below, and the method returns -1.
                myCMD.Connection = DirectCast(DBConn, FbConnection)
            End If

            ' The UPDATE is always tried first, keyed on sName, so an imported macro overwrites an
            ' existing one of the same name.
            myCMD.CommandText = "UPDATE TMacros Set refMacroVorlage=@refMacroVorlage,istAktiv=@istAktiv,MacroText=@MacroText,paramName01=@paramName01,paramName02=@paramName02,paramName03=@paramName03,paramName04=@paramName04,paramName05=@paramName05,paramName06=@paramName06,paramName07=@paramName07,paramName08=@paramName08,paramName09=@paramName09,paramName10=@paramName10,StringParam01=@StringParam01,StringParam02=@StringParam02,StringParam03=@StringParam03,StringParam04=@StringParam04,StringParam05=@StringParam05,StringParam06=@StringParam06,StringParam07=@StringParam07,StringParam08=@StringParam08,StringParam09=@StringParam09,StringParam10=@StringParam10,StringParam11=@StringParam11,StringParam12=@StringParam12,StringParam13=@StringParam13,StringParam14=@StringParam14,StringParam15=@StringParam15,StringParam16=@StringParam16,StringParam17=@StringParam17,StringParam18=@StringParam18,StringParam19=@StringParam19,StringParam20=@StringParam20,StringParam21=@StringParam21,StringParam22=@StringParam22,StringParam23=@StringParam23,StringParam24=@StringParam24,StringParam25=@StringParam25,NumericParam01=@NumericParam01,NumericParam02=@NumericParam02,NumericParam03=@NumericParam03,NumericParam04=@NumericParam04,NumericParam05=@NumericParam05,NumericParam06=@NumericParam06,NumericParam07=@NumericParam07,NumericParam08=@NumericParam08,NumericParam09=@NumericParam09,NumericParam10=@NumericParam10,IntParam01=@IntParam01,IntParam02=@IntParam02,IntParam03=@IntParam03,IntParam04=@IntParam04,IntParam05=@IntParam05,IntParam06=@IntParam06,IntParam07=@IntParam07,IntParam08=@IntParam08,IntParam09=@IntParam09,IntParam10=@IntParam10 where sName=@sName"

            myCMD.Parameters.Clear()
            myCMD.Parameters.AddWithValue("@sName", Macro.sName)
            myCMD.Parameters.AddWithValue("@refMacroVorlage", Macro.refMacroVorlage)
            myCMD.Parameters.AddWithValue("@istAktiv", Macro.istAktiv)
            myCMD.Parameters.AddWithValue("@MacroText", BasicSiMonCrypt.EncryptWithParameters(Macro.MacroText, FullInitInfo.CryptPW, Nothing))
            myCMD.Parameters.AddWithValue("@paramName01", Macro.paramName01)
            myCMD.Parameters.AddWithValue("@paramName02", Macro.paramName02)
            myCMD.Parameters.AddWithValue("@paramName03", Macro.paramName03)
            myCMD.Parameters.AddWithValue("@paramName04", Macro.paramName04)
            myCMD.Parameters.AddWithValue("@paramName05", Macro.paramName05)
            myCMD.Parameters.AddWithValue("@paramName06", Macro.paramName06)
            myCMD.Parameters.AddWithValue("@paramName07", Macro.paramName07)
            myCMD.Parameters.AddWithValue("@paramName08", Macro.paramName08)
            myCMD.Parameters.AddWithValue("@paramName09", Macro.paramName09)
            myCMD.Parameters.AddWithValue("@paramName10", Macro.paramName10)

            myCMD.Parameters.AddWithValue("@StringParam01", Macro.StringParam01)
            myCMD.Parameters.AddWithValue("@StringParam02", Macro.StringParam02)
            myCMD.Parameters.AddWithValue("@StringParam03", Macro.StringParam03)
            myCMD.Parameters.AddWithValue("@StringParam04", Macro.StringParam04)
            myCMD.Parameters.AddWithValue("@StringParam05", Macro.StringParam05)
            myCMD.Parameters.AddWithValue("@StringParam06", Macro.StringParam06)
            myCMD.Parameters.AddWithValue("@StringParam07", Macro.StringParam07)
            myCMD.Parameters.AddWithValue("@StringParam08", Macro.StringParam08)
            myCMD.Parameters.AddWithValue("@StringParam09", Macro.StringParam09)
            myCMD.Parameters.AddWithValue("@StringParam10", Macro.StringParam10)
            myCMD.Parameters.AddWithValue("@StringParam11", Macro.StringParam11)
            myCMD.Parameters.AddWithValue("@StringParam12", Macro.StringParam12)
            myCMD.Parameters.AddWithValue("@StringParam13", Macro.StringParam13)
            myCMD.Parameters.AddWithValue("@StringParam14", Macro.StringParam14)
            myCMD.Parameters.AddWithValue("@StringParam15", Macro.StringParam15)
            myCMD.Parameters.AddWithValue("@StringParam16", Macro.StringParam16)
            myCMD.Parameters.AddWithValue("@StringParam17", Macro.StringParam17)
            myCMD.Parameters.AddWithValue("@StringParam18", Macro.StringParam18)
            myCMD.Parameters.AddWithValue("@StringParam19", Macro.StringParam19)
            myCMD.Parameters.AddWithValue("@StringParam20", Macro.StringParam20)
            myCMD.Parameters.AddWithValue("@StringParam21", Macro.StringParam21)
            myCMD.Parameters.AddWithValue("@StringParam22", Macro.StringParam22)
            myCMD.Parameters.AddWithValue("@StringParam23", Macro.StringParam23)
            myCMD.Parameters.AddWithValue("@StringParam24", Macro.StringParam24)
            myCMD.Parameters.AddWithValue("@StringParam25", Macro.StringParam25)

            myCMD.Parameters.AddWithValue("@NumericParam01", Macro.NumericParam01)
            myCMD.Parameters.AddWithValue("@NumericParam02", Macro.NumericParam02)
            myCMD.Parameters.AddWithValue("@NumericParam03", Macro.NumericParam03)
            myCMD.Parameters.AddWithValue("@NumericParam04", Macro.NumericParam04)
            myCMD.Parameters.AddWithValue("@NumericParam05", Macro.NumericParam05)
            myCMD.Parameters.AddWithValue("@NumericParam06", Macro.NumericParam06)
            myCMD.Parameters.AddWithValue("@NumericParam07", Macro.NumericParam07)
            myCMD.Parameters.AddWithValue("@NumericParam08", Macro.NumericParam08)
            myCMD.Parameters.AddWithValue("@NumericParam09", Macro.NumericParam09)
            myCMD.Parameters.AddWithValue("@NumericParam10", Macro.NumericParam10)

            myCMD.Parameters.AddWithValue("@IntParam01", Macro.IntParam01)
            myCMD.Parameters.AddWithValue("@IntParam02", Macro.IntParam02)
            myCMD.Parameters.AddWithValue("@IntParam03", Macro.IntParam03)
            myCMD.Parameters.AddWithValue("@IntParam04", Macro.IntParam04)
            myCMD.Parameters.AddWithValue("@IntParam05", Macro.IntParam05)
            myCMD.Parameters.AddWithValue("@IntParam06", Macro.IntParam06)
            myCMD.Parameters.AddWithValue("@IntParam07", Macro.IntParam07)
            myCMD.Parameters.AddWithValue("@IntParam08", Macro.IntParam08)
            myCMD.Parameters.AddWithValue("@IntParam09", Macro.IntParam09)
            myCMD.Parameters.AddWithValue("@IntParam10", Macro.IntParam10)

            ' Found holds the UPDATE's row count. When it is positive, that count is returned as
            ' is and Macro.ID is left untouched.
            Found = myCMD.ExecuteNonQuery

            ' No row had this sName, so the macro is new. For example, importing "M1" into an
            ' empty table gives Found = 0 and leads to the INSERT below.
            If Found = 0 Then
                ' Only CommandText changes. The parameters bound above stay on the command and are
                ' reused by the INSERT, whose names match them exactly.
                myCMD.CommandText = "INSERT INTO TMacros (sName,refMacroVorlage,istAktiv,MacroText,paramName01,paramName02,paramName03,paramName04,paramName05,paramName06,paramName07,paramName08,paramName09,paramName10,StringParam01,StringParam02,StringParam03,StringParam04,StringParam05,StringParam06,StringParam07,StringParam08,StringParam09,StringParam10,StringParam11,StringParam12,StringParam13,StringParam14,StringParam15,StringParam16,StringParam17,StringParam18,StringParam19,StringParam20,StringParam21,StringParam22,StringParam23,StringParam24,StringParam25,NumericParam01,NumericParam02,NumericParam03,NumericParam04,NumericParam05,NumericParam06,NumericParam07,NumericParam08,NumericParam09,NumericParam10,IntParam01,IntParam02,IntParam03,IntParam04,IntParam05,IntParam06,IntParam07,IntParam08,IntParam09,IntParam10) VALUES (@sName,@refMacroVorlage,@istAktiv,@MacroText,@paramName01,@paramName02,@paramName03,@paramName04,@paramName05,@paramName06,@paramName07,@paramName08,@paramName09,@paramName10,@StringParam01,@StringParam02,@StringParam03,@StringParam04,@StringParam05,@StringParam06,@StringParam07,@StringParam08,@StringParam09,@StringParam10,@StringParam11,@StringParam12,@StringParam13,@StringParam14,@StringParam15,@StringParam16,@StringParam17,@StringParam18,@StringParam19,@StringParam20,@StringParam21,@StringParam22,@StringParam23,@StringParam24,@StringParam25,@NumericParam01,@NumericParam02,@NumericParam03,@NumericParam04,@NumericParam05,@NumericParam06,@NumericParam07,@NumericParam08,@NumericParam09,@NumericParam10,@IntParam01,@IntParam02,@IntParam03,@IntParam04,@IntParam05,@IntParam06,@IntParam07,@IntParam08,@IntParam09,@IntParam10) returning ID"
                ' The generated key replaces whatever ID the imported object carried. For
                ' instance, an imported ID of 7 becomes the new row's ID, such as 58.
                Dim SubID As Long = Convert.ToInt64(myCMD.ExecuteScalar())
                Macro.ID = SubID
                Found = If(SubID > 0, 1, 0)
            End If

            ' Returns the updated row count, 1 or 0 from the insert, or -1 from the Catch block.
            Return Found
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ' Connection ownership decides the cleanup. A connection opened here is released,
            ' while a caller's connection is left open and only the command is handed over.
            If DBConn Is Nothing Then
                ReleaseFBObjects(myCMD.Connection, myCMD, Nothing)
            Else
                ' Passing Nothing for the connection keeps the caller's connection usable for
                ' further imports in the same batch.
                ReleaseFBObjects(Nothing, myCMD, Nothing)
            End If
        End Try
    End Function
    ''' <summary>
    ''' Deletes the mail configuration with the given name and returns the number of rows removed.
    ''' It returns 0 when the name is unknown and -1 after a logged error.
    ''' </summary>
    Public Overrides Function LoescheMail(sName As String) As Integer
        Dim myCMD As New FbCommand

        Try
            myCMD.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            myCMD.Parameters.Clear()
            ' The parameter is bound before CommandText is set. The values are bound only when the
            ' command runs, so this order works.
            myCMD.Parameters.AddWithValue("@sName", sName)
            myCMD.CommandText = "DELETE FROM TMailing WHERE sName=@sName"
            ' Every row with this sName is deleted, so duplicate names are all removed at once.
            Return myCMD.ExecuteNonQuery
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseFBObjects(myCMD.Connection, myCMD, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Saves a mail server configuration. New records are inserted and their ID is written back,
    ''' while existing ones are updated by sName. A new name that starts with "!" also creates three
    ''' related string DataKonfig entries.
    ''' </summary>
    Public Overrides Function schreibeMail(Mail As clsMail) As Integer
        Dim myCMD As New FbCommand

        Try
            myCMD.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")

            ' The "!" handling below applies only to new records. An update with a name starting
            ' with "!" uses that name unchanged in its WHERE clause.
            If Mail.ID <= 0 Then
                ' A leading "!" asks for the companion DataKonfig entries. The marker is removed
                ' from the stored name first, so "!Alarm" is saved as "Alarm".
                If Mail.sName.StartsWith("!"c) Then
                    ' Mail.sName is changed on the caller's object here, before any database
                    ' write, and stays changed even if the INSERT later fails. The DataKonfig
                    ' names also drop every remaining "!", so "!A!b" gives the mail name "A!b" but
                    ' the entries "AbSender", "AbBetreff" and "AbText".
                    Mail.sName = Mail.sName.Remove(0, 1)

                    '' Datakonfig prüfen, und ggf. anlegen
                    WriteDataKonfigs(enumDKWriteType.upsertWithoutLastValues.GetDKWriteInput(), (
                                        New clsDataKonfig With {
                                            .sName = Mail.sName.Replace("!", "") & "Sender",
                                            .bez = Mail.sName.Replace("!", "") & "Sender",
                                            .valuetyp = clsDataKonfig.DataKonfigTyp._String,
                                            .history = 1}
                                        ).ToList)
                    ' Second of the three entries, using the suffix "Betreff". Like the others it
                    ' is a string-typed value with history 1, written with the
                    ' upsertWithoutLastValues write type.
                    WriteDataKonfigs(enumDKWriteType.upsertWithoutLastValues.GetDKWriteInput(), (
                                        New clsDataKonfig With {
                                            .sName = Mail.sName.Replace("!", "") & "Betreff",
                                            .bez = Mail.sName.Replace("!", "") & "Betreff",
                                            .valuetyp = clsDataKonfig.DataKonfigTyp._String,
                                            .history = 1}
                                        ).ToList)
                    ' Third entry, using the suffix "Text". All three are written before the mail
                    ' INSERT runs, through WriteDataKonfigs rather than myCMD.
                    WriteDataKonfigs(enumDKWriteType.upsertWithoutLastValues.GetDKWriteInput(), (
                                        New clsDataKonfig With {
                                            .sName = Mail.sName.Replace("!", "") & "Text",
                                            .bez = Mail.sName.Replace("!", "") & "Text",
                                            .valuetyp = clsDataKonfig.DataKonfigTyp._String,
                                            .history = 1}
                                        ).ToList)
                End If

                ' Inserts the mail record with the already stripped sName and returns the
                ' generated ID through "returning ID".
                myCMD.CommandText = "INSERT INTO TMailing (sName,Server,Username,Passwort,SSL,Port) VALUES (@sName,@Server,@Username,@Passwort,@SSL,@Port) returning ID"
            Else
                ' The UPDATE matches on sName and does not change it, so a mail configuration
                ' cannot be renamed through this method.
                myCMD.CommandText = "UPDATE TMailing Set Server=@Server,Username=@Username,Passwort=@Passwort,SSL=@SSL,Port=@Port where sName=@sName"
            End If

            myCMD.Parameters.Clear()
            myCMD.Parameters.AddWithValue("@sName", Mail.sName)
            myCMD.Parameters.AddWithValue("@Server", Mail.Server)
            myCMD.Parameters.AddWithValue("@Username", Mail.Username)
            ' The password is bound exactly as held on the object. This method applies no
            ' EncryptWithParameters call, unlike the macro text.
            myCMD.Parameters.AddWithValue("@Passwort", Mail.Passwort)
            myCMD.Parameters.AddWithValue("@SSL", Mail.SSL)
            myCMD.Parameters.AddWithValue("@Port", Mail.Port)

            ' Repeats the ID test so that the INSERT result is read as the new key and the UPDATE
            ' result as a row count.
            If Mail.ID <= 0 Then
                Dim SubID As Long = Convert.ToInt64(myCMD.ExecuteScalar())
                Mail.ID = SubID
                ' A positive generated ID is stored on Mail and reported as 1. A result that
                ' converts to 0 is reported as 0.
                Return If(SubID > 0, 1, 0)
            Else
                Return myCMD.ExecuteNonQuery
            End If
        Catch ex As Exception
            ' The failure is logged and -1 is returned. DataKonfig entries written before the
            ' failure are not removed here.
            LogError(ex, True, False)
            Return -1
        Finally
            ' The connection opened at the start of this call is released here together with the
            ' command.
            ReleaseFBObjects(myCMD.Connection, myCMD, Nothing)
        End Try
    End Function
End Class
