' Loads, deletes and upserts macro templates (table TMacroVorlagen) and macros (table TMacros) in
' the Firebird config database, mapping each row onto a clsMacroVorlage or clsMacro object. Each
' method opens its own connection through GetNewFBConnection with DBConnectionType.Config, except
' the upsert, which can borrow a caller's connection. Command, connection and reader are handed to
' ReleaseFBObjects in a Finally block. Macro text and XAML are stored encrypted: the loaders
' decrypt with FullInitInfo.CryptPW and the upsert encrypts with the same password, so text
' written here reads back in plain form. Exceptions inside the Try blocks are logged rather than
' thrown; loaders then return what they had gathered and writers return -1.
Imports FirebirdSql.Data.FirebirdClient
Imports System.Collections.ObjectModel
Imports System.Data.Common
Imports SiMon_Classes
Imports GarroDor.DB

Partial Public Class SQLDBHandlingFirebird
    Inherits SIMON.SQLDBHandlingBase

#Region "Befehle für Macro Handling"

    'selektiert alle Datensätze in einen Befehl
    Public Overrides Function LoadMacroVorlagen() As ObservableCollection(Of clsMacroVorlage)
        ' The list is created before the Try, so the caller always gets a non-null collection:
        ' empty when the table has no rows or the query fails before the first row, partial when a
        ' later row throws.
        Dim lstZiel As New ObservableCollection(Of clsMacroVorlage)
        Dim MainCommand As New FbCommand()
        ' Starts as Nothing so that ReleaseFBObjects receives Nothing when the connection or
        ' ExecuteReader fails before a reader exists.
        Dim TmpDataReader As FbDataReader = Nothing

        Try
            ' Sorted by sName, so the returned list is in name order; because of SELECT * the
            ' lookups below depend on column names, not on column positions.
            MainCommand.CommandText = "Select * FROM " + "TMacroVorlagen" + " ORDER BY sName"
            MainCommand.Parameters.Clear()
            ' A fresh connection for every call; it is passed to ReleaseFBObjects in the Finally
            ' block together with the command and reader.
            MainCommand.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            TmpDataReader = MainCommand.ExecuteReader()

            Do While TmpDataReader.Read()
                ' ID is read without a NULL check; if Convert.ToInt64 throws here, the loop ends
                ' and only the rows already added are returned.
                Dim tmpMacroVorlage As New clsMacroVorlage() With {
                    .ID = Convert.ToInt64(TmpDataReader("ID"))
                }

                ' MacroText is stored encrypted and goes through DecryptWithParameters with the
                ' shared FullInitInfo.CryptPW, matching the EncryptWithParameters call in
                ' schreibeMacroVorlageForImport.
                If IsDBNull(TmpDataReader("MacroText")) = False Then tmpMacroVorlage.MacroText = BasicSiMonCrypt.DecryptWithParameters(TmpDataReader("MacroText").ToString(), FullInitInfo.CryptPW, Nothing)
                If IsDBNull(TmpDataReader("MacroXAML")) = False Then tmpMacroVorlage.MacroXAML = BasicSiMonCrypt.DecryptWithParameters(TmpDataReader("MacroXAML").ToString(), FullInitInfo.CryptPW, Nothing)
                ' Each column is checked with IsDBNull first, because DBNull.Value.ToString would
                ' yield an empty string; a NULL column therefore leaves the property at the value
                ' clsMacroVorlage starts with.
                If IsDBNull(TmpDataReader("sName")) = False Then tmpMacroVorlage.sName = TmpDataReader("sName").ToString
                ' The ten paramName columns are stored unencrypted and copied one property per
                ' column.
                If IsDBNull(TmpDataReader("paramName01")) = False Then tmpMacroVorlage.paramName01 = TmpDataReader("paramName01").ToString
                If IsDBNull(TmpDataReader("paramName02")) = False Then tmpMacroVorlage.paramName02 = TmpDataReader("paramName02").ToString
                If IsDBNull(TmpDataReader("paramName03")) = False Then tmpMacroVorlage.paramName03 = TmpDataReader("paramName03").ToString
                If IsDBNull(TmpDataReader("paramName04")) = False Then tmpMacroVorlage.paramName04 = TmpDataReader("paramName04").ToString
                If IsDBNull(TmpDataReader("paramName05")) = False Then tmpMacroVorlage.paramName05 = TmpDataReader("paramName05").ToString
                If IsDBNull(TmpDataReader("paramName06")) = False Then tmpMacroVorlage.paramName06 = TmpDataReader("paramName06").ToString
                If IsDBNull(TmpDataReader("paramName07")) = False Then tmpMacroVorlage.paramName07 = TmpDataReader("paramName07").ToString
                If IsDBNull(TmpDataReader("paramName08")) = False Then tmpMacroVorlage.paramName08 = TmpDataReader("paramName08").ToString
                If IsDBNull(TmpDataReader("paramName09")) = False Then tmpMacroVorlage.paramName09 = TmpDataReader("paramName09").ToString
                If IsDBNull(TmpDataReader("paramName10")) = False Then tmpMacroVorlage.paramName10 = TmpDataReader("paramName10").ToString

                lstZiel.Add(tmpMacroVorlage)
            Loop
        Catch ex As Exception
            ' The loop stops at the first error, and the method still returns lstZiel with the
            ' rows read up to that point.
            LogError(ex, True, False)
        Finally
            ' Runs on success and on failure; MainCommand.Connection is still Nothing if
            ' GetNewFBConnection threw, and TmpDataReader is Nothing if ExecuteReader was never
            ' reached.
            ReleaseFBObjects(MainCommand.Connection, MainCommand, TmpDataReader)
        End Try

        Return lstZiel
    End Function
    'selektiert alle Datensätze in einen Befehl
    Public Overrides Function LoadMacros(nurAktiv As Boolean) As ObservableCollection(Of clsMacro)
        ' Same structure as LoadMacroVorlagen. Besides the ten parameter names, clsMacro rows also
        ' carry concrete parameter values of three kinds: string, numeric and integer.
        Dim lstZiel As New ObservableCollection(Of clsMacro)
        Dim MainCommand As New FbCommand()
        Dim TmpDataReader As FbDataReader = Nothing

        Try
            ' With nurAktiv, only rows whose istAktiv is exactly 1 come back, sorted by name; any
            ' other value, including NULL, is excluded. Without it every row comes back, and since
            ' there is no ORDER BY the order is whatever Firebird delivers. Firebird folds
            ' unquoted identifiers to upper case, so istaktiv here and istAktiv below name the
            ' same column.
            If nurAktiv = True Then
                MainCommand.CommandText = "Select * FROM " + "TMacros" + " where istaktiv=1 ORDER BY sName"
            Else
                MainCommand.CommandText = "Select * FROM " + "TMacros"
            End If


            MainCommand.Parameters.Clear()
            MainCommand.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            TmpDataReader = MainCommand.ExecuteReader()

            Do While TmpDataReader.Read()
                Dim tmpMacro As New clsMacro() With {
                    .ID = Convert.ToInt64(TmpDataReader("ID"))
                }

                ' refMacroVorlage is taken as text via ToString, whatever the column's type.
                If IsDBNull(TmpDataReader("refMacroVorlage")) = False Then tmpMacro.refMacroVorlage = TmpDataReader("refMacroVorlage").ToString
                If IsDBNull(TmpDataReader("sName")) = False Then tmpMacro.sName = TmpDataReader("sName").ToString
                ' Converted to Int32, so a stored 1 arrives as 1, the value the nurAktiv filter
                ' above selects on.
                If IsDBNull(TmpDataReader("istAktiv")) = False Then tmpMacro.istAktiv = Convert.ToInt32(TmpDataReader("istAktiv"))

                ' Only MacroText is decrypted for macros; this loader reads no MacroXAML column.
                If IsDBNull(TmpDataReader("MacroText")) = False Then tmpMacro.MacroText = BasicSiMonCrypt.DecryptWithParameters(TmpDataReader("MacroText").ToString(), FullInitInfo.CryptPW, Nothing)
                If IsDBNull(TmpDataReader("paramName01")) = False Then tmpMacro.paramName01 = TmpDataReader("paramName01").ToString
                If IsDBNull(TmpDataReader("paramName02")) = False Then tmpMacro.paramName02 = TmpDataReader("paramName02").ToString
                If IsDBNull(TmpDataReader("paramName03")) = False Then tmpMacro.paramName03 = TmpDataReader("paramName03").ToString
                If IsDBNull(TmpDataReader("paramName04")) = False Then tmpMacro.paramName04 = TmpDataReader("paramName04").ToString
                If IsDBNull(TmpDataReader("paramName05")) = False Then tmpMacro.paramName05 = TmpDataReader("paramName05").ToString
                If IsDBNull(TmpDataReader("paramName06")) = False Then tmpMacro.paramName06 = TmpDataReader("paramName06").ToString
                If IsDBNull(TmpDataReader("paramName07")) = False Then tmpMacro.paramName07 = TmpDataReader("paramName07").ToString
                If IsDBNull(TmpDataReader("paramName08")) = False Then tmpMacro.paramName08 = TmpDataReader("paramName08").ToString
                If IsDBNull(TmpDataReader("paramName09")) = False Then tmpMacro.paramName09 = TmpDataReader("paramName09").ToString
                If IsDBNull(TmpDataReader("paramName10")) = False Then tmpMacro.paramName10 = TmpDataReader("paramName10").ToString

                ' StringParam01 to StringParam25 are copied as plain text; a NULL leaves the
                ' property at clsMacro's initial value.
                If IsDBNull(TmpDataReader("StringParam01")) = False Then tmpMacro.StringParam01 = TmpDataReader("StringParam01").ToString
                If IsDBNull(TmpDataReader("StringParam02")) = False Then tmpMacro.StringParam02 = TmpDataReader("StringParam02").ToString
                If IsDBNull(TmpDataReader("StringParam03")) = False Then tmpMacro.StringParam03 = TmpDataReader("StringParam03").ToString
                If IsDBNull(TmpDataReader("StringParam04")) = False Then tmpMacro.StringParam04 = TmpDataReader("StringParam04").ToString
                If IsDBNull(TmpDataReader("StringParam05")) = False Then tmpMacro.StringParam05 = TmpDataReader("StringParam05").ToString
                If IsDBNull(TmpDataReader("StringParam06")) = False Then tmpMacro.StringParam06 = TmpDataReader("StringParam06").ToString
                If IsDBNull(TmpDataReader("StringParam07")) = False Then tmpMacro.StringParam07 = TmpDataReader("StringParam07").ToString
                If IsDBNull(TmpDataReader("StringParam08")) = False Then tmpMacro.StringParam08 = TmpDataReader("StringParam08").ToString
                If IsDBNull(TmpDataReader("StringParam09")) = False Then tmpMacro.StringParam09 = TmpDataReader("StringParam09").ToString
                If IsDBNull(TmpDataReader("StringParam10")) = False Then tmpMacro.StringParam10 = TmpDataReader("StringParam10").ToString

                If IsDBNull(TmpDataReader("StringParam11")) = False Then tmpMacro.StringParam11 = TmpDataReader("StringParam11").ToString
                If IsDBNull(TmpDataReader("StringParam12")) = False Then tmpMacro.StringParam12 = TmpDataReader("StringParam12").ToString
                If IsDBNull(TmpDataReader("StringParam13")) = False Then tmpMacro.StringParam13 = TmpDataReader("StringParam13").ToString
                If IsDBNull(TmpDataReader("StringParam14")) = False Then tmpMacro.StringParam14 = TmpDataReader("StringParam14").ToString
                If IsDBNull(TmpDataReader("StringParam15")) = False Then tmpMacro.StringParam15 = TmpDataReader("StringParam15").ToString
                If IsDBNull(TmpDataReader("StringParam16")) = False Then tmpMacro.StringParam16 = TmpDataReader("StringParam16").ToString
                If IsDBNull(TmpDataReader("StringParam17")) = False Then tmpMacro.StringParam17 = TmpDataReader("StringParam17").ToString
                If IsDBNull(TmpDataReader("StringParam18")) = False Then tmpMacro.StringParam18 = TmpDataReader("StringParam18").ToString
                If IsDBNull(TmpDataReader("StringParam19")) = False Then tmpMacro.StringParam19 = TmpDataReader("StringParam19").ToString
                If IsDBNull(TmpDataReader("StringParam20")) = False Then tmpMacro.StringParam20 = TmpDataReader("StringParam20").ToString

                If IsDBNull(TmpDataReader("StringParam21")) = False Then tmpMacro.StringParam21 = TmpDataReader("StringParam21").ToString
                If IsDBNull(TmpDataReader("StringParam22")) = False Then tmpMacro.StringParam22 = TmpDataReader("StringParam22").ToString
                If IsDBNull(TmpDataReader("StringParam23")) = False Then tmpMacro.StringParam23 = TmpDataReader("StringParam23").ToString
                If IsDBNull(TmpDataReader("StringParam24")) = False Then tmpMacro.StringParam24 = TmpDataReader("StringParam24").ToString
                If IsDBNull(TmpDataReader("StringParam25")) = False Then tmpMacro.StringParam25 = TmpDataReader("StringParam25").ToString

                If IsDBNull(TmpDataReader("NumericParam01")) = False Then tmpMacro.NumericParam01 = Convert.ToDouble(TmpDataReader("NumericParam01"))
                If IsDBNull(TmpDataReader("NumericParam02")) = False Then tmpMacro.NumericParam02 = Convert.ToDouble(TmpDataReader("NumericParam02"))
                If IsDBNull(TmpDataReader("NumericParam03")) = False Then tmpMacro.NumericParam03 = Convert.ToDouble(TmpDataReader("NumericParam03"))
                If IsDBNull(TmpDataReader("NumericParam04")) = False Then tmpMacro.NumericParam04 = Convert.ToDouble(TmpDataReader("NumericParam04"))
                If IsDBNull(TmpDataReader("NumericParam05")) = False Then tmpMacro.NumericParam05 = Convert.ToDouble(TmpDataReader("NumericParam05"))
                If IsDBNull(TmpDataReader("NumericParam06")) = False Then tmpMacro.NumericParam06 = Convert.ToDouble(TmpDataReader("NumericParam06"))
                If IsDBNull(TmpDataReader("NumericParam07")) = False Then tmpMacro.NumericParam07 = Convert.ToDouble(TmpDataReader("NumericParam07"))
                If IsDBNull(TmpDataReader("NumericParam08")) = False Then tmpMacro.NumericParam08 = Convert.ToDouble(TmpDataReader("NumericParam08"))
                If IsDBNull(TmpDataReader("NumericParam09")) = False Then tmpMacro.NumericParam09 = Convert.ToDouble(TmpDataReader("NumericParam09"))
                If IsDBNull(TmpDataReader("NumericParam10")) = False Then tmpMacro.NumericParam10 = Convert.ToDouble(TmpDataReader("NumericParam10"))

                ' Convert.ToInt64 rounds fractional inputs to the nearest even number on ties,
                ' e.g. 2.5 becomes 2 and 3.5 becomes 4; integer columns pass through unchanged.
                If IsDBNull(TmpDataReader("IntParam01")) = False Then tmpMacro.IntParam01 = Convert.ToInt64(TmpDataReader("IntParam01"))
                If IsDBNull(TmpDataReader("IntParam02")) = False Then tmpMacro.IntParam02 = Convert.ToInt64(TmpDataReader("IntParam02"))
                If IsDBNull(TmpDataReader("IntParam03")) = False Then tmpMacro.IntParam03 = Convert.ToInt64(TmpDataReader("IntParam03"))
                If IsDBNull(TmpDataReader("IntParam04")) = False Then tmpMacro.IntParam04 = Convert.ToInt64(TmpDataReader("IntParam04"))
                If IsDBNull(TmpDataReader("IntParam05")) = False Then tmpMacro.IntParam05 = Convert.ToInt64(TmpDataReader("IntParam05"))
                If IsDBNull(TmpDataReader("IntParam06")) = False Then tmpMacro.IntParam06 = Convert.ToInt64(TmpDataReader("IntParam06"))
                If IsDBNull(TmpDataReader("IntParam07")) = False Then tmpMacro.IntParam07 = Convert.ToInt64(TmpDataReader("IntParam07"))
                If IsDBNull(TmpDataReader("IntParam08")) = False Then tmpMacro.IntParam08 = Convert.ToInt64(TmpDataReader("IntParam08"))
                If IsDBNull(TmpDataReader("IntParam09")) = False Then tmpMacro.IntParam09 = Convert.ToInt64(TmpDataReader("IntParam09"))
                If IsDBNull(TmpDataReader("IntParam10")) = False Then tmpMacro.IntParam10 = Convert.ToInt64(TmpDataReader("IntParam10"))

                lstZiel.Add(tmpMacro)
            Loop
        Catch ex As Exception
            ' As in the template loader, the partial list read so far is returned after logging.
            LogError(ex, True, False)
        Finally
            ' The reader is passed along so that it is released together with its command and
            ' connection.
            ReleaseFBObjects(MainCommand.Connection, MainCommand, TmpDataReader)
        End Try

        Return lstZiel
    End Function

    ''' <summary>
    ''' Deletes every template whose sName equals the argument and returns the number of rows
    ''' removed: 0 when no name matched, more than 1 if the name occurs several times, and -1 after
    ''' a logged error.
    ''' </summary>
    Public Overrides Function LoescheMacroVorlage(sName As String) As Integer
        Dim cmd As New FbCommand()
        Dim retVal As Integer

        Try
            cmd.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")

            cmd.Parameters.Clear()
            ' The name is bound as a parameter rather than concatenated into the SQL, so quotes
            ' inside sName are compared literally.
            cmd.Parameters.AddWithValue("@sName", sName)
            cmd.CommandText = "DELETE FROM " + "TMacroVorlagen" + " WHERE sName=@sName"
            retVal = cmd.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
            retVal = -1
        Finally
            ' Nothing is passed for the reader because ExecuteNonQuery creates none.
            ReleaseFBObjects(cmd.Connection, cmd, Nothing)
        End Try

        Return retVal
    End Function
    ''' <summary>
    ''' Same pattern as LoescheMacroVorlage, applied to TMacros; only that table is touched.
    ''' </summary>
    Public Overrides Function LoescheMacro(sName As String) As Integer
        Dim cmd As New FbCommand()
        Dim retVal As Integer

        Try
            cmd.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sName", sName)
            cmd.CommandText = "DELETE FROM " + "TMacros" + " WHERE sName=@sName"
            retVal = cmd.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
            retVal = -1
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, Nothing)
        End Try

        Return retVal
    End Function

    ''' <summary>
    ''' Upserts a template by sName: it runs UPDATE first and only INSERTs when no row matched.
    ''' Example: an existing name makes UPDATE return 1 and the method returns 1. A new name makes
    ''' UPDATE return 0; the INSERT then returns, say, ID 17, which is written to MacroVorlage.ID,
    ''' and 1 is returned. After a logged error it returns -1.
    ''' </summary>
    Public Overrides Function schreibeMacroVorlageForImport(MacroVorlage As clsMacroVorlage, Optional DBConn As DbConnection = Nothing) As Integer
        Dim cmd As New FbCommand()
        Dim retVal As Integer

        Try
            ' A connection is opened here only when the caller passes none; a supplied connection
            ' is used as is, which lets several imports share one connection. CType throws for a
            ' non-Firebird connection, which ends in the Catch block with -1.
            If DBConn Is Nothing Then
                cmd.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            Else
                cmd.Connection = CType(DBConn, FbConnection)
            End If


            ' The UPDATE sets neither ID nor sName, so a matched row keeps its ID, and
            ' MacroVorlage.ID is not changed on this path.
            cmd.CommandText = "UPDATE " + "TMacroVorlagen" + " SET MacroText=@MacroText,MacroXAML=@MacroXAML,paramName01=@paramName01,paramName02=@paramName02,paramName03=@paramName03,paramName04=@paramName04,paramName05=@paramName05,paramName06=@paramName06,paramName07=@paramName07,paramName08=@paramName08,paramName09=@paramName09,paramName10=@paramName10 where sName=@sName"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sName", MacroVorlage.sName)
            ' Both text fields are encrypted with the password the loaders use to decrypt them.
            cmd.Parameters.AddWithValue("@MacroText", BasicSiMonCrypt.EncryptWithParameters(MacroVorlage.MacroText, FullInitInfo.CryptPW, Nothing))
            cmd.Parameters.AddWithValue("@MacroXAML", BasicSiMonCrypt.EncryptWithParameters(MacroVorlage.MacroXAML, FullInitInfo.CryptPW, Nothing))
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

            ' Returns the number of rows updated; if several rows share the sName, all of them are
            ' overwritten and the count is above 1.
            retVal = cmd.ExecuteNonQuery()

            If retVal = 0 Then
                ' The parameter collection is not cleared. The INSERT uses the same placeholder
                ' names as the UPDATE, so the values bound above serve both statements without
                ' rebinding.
                cmd.CommandText = "INSERT INTO " + "TMacroVorlagen" + " (sName,MacroText,MacroXAML,paramName01,paramName02,paramName03,paramName04,paramName05,paramName06,paramName07,paramName08,paramName09,paramName10) VALUES (@sName,@MacroText,@MacroXAML,@paramName01,@paramName02,@paramName03,@paramName04,@paramName05,@paramName06,@paramName07,@paramName08,@paramName09,@paramName10) returning ID"
                ' With "returning ID", Firebird hands back the generated key as a single value,
                ' which ExecuteScalar reads.
                Dim newID As Long = Convert.ToInt64(cmd.ExecuteScalar())
                MacroVorlage.ID = newID
                ' Reports one inserted row only when a positive ID came back.
                retVal = If(newID > 0, 1, 0)
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            retVal = -1
        Finally
            ' Only a connection opened by this method is passed on for release. For a
            ' caller-supplied connection, Nothing is passed in its place, so closing that
            ' connection stays with the caller.
            If DBConn Is Nothing Then
                ReleaseFBObjects(cmd.Connection, cmd, Nothing)
            Else
                ReleaseFBObjects(Nothing, cmd, Nothing)
            End If
        End Try

        Return retVal
    End Function


#End Region

End Class
