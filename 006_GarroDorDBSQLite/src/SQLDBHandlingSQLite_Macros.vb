' Reads, deletes and writes macros and macro templates in the SQLite configuration database, using
' the TMACROS and TMACROVORLAGEN tables. Each method sets up its own SqliteCommand and gets a
' connection from GetNewSqliteConnection, unless the caller passes one in. It hands both back to
' ReleaseSqliteObjects in a Finally block. Macro and template text is encrypted with
' FullInitInfo.CryptPW before it is stored and decrypted with the same key when LoadMacros reads
' it, so both sides must use the same key. Errors never reach the caller: they go to LogError, and
' the method returns a marker value instead (-1 for the writers and deleters).
Imports SiMon_Classes
Imports Microsoft.Data.Sqlite
Imports System.Collections.ObjectModel
Imports System.Data.Common
Imports CryptoLib

Partial Public Class SQLDBHandlingSQLite
    Inherits SIMON.SQLDBHandlingBase


#Region "Macros"

    ''' <summary>
    ''' Builds one clsMacro per row of TMACROS and returns them in a new collection. When nurAktiv
    ''' is True, only rows with istaktiv=1 are read, sorted by sName. When it is False, every row is
    ''' read, and with no ORDER BY the order is whatever SQLite yields. If a failure happens
    ''' partway, the rows already added are still returned, so a caller can get a partial list
    ''' without being told.
    ''' </summary>
    Public Overrides Function LoadMacros(nurAktiv As Boolean) As ObservableCollection(Of clsMacro)

        ' Created before the Try so that the Return after Finally always has a collection to give
        ' back, which is empty if the query fails at once.
        Dim tmpMacros As New ObservableCollection(Of clsMacro)
        Dim cmdDB As New SqliteCommand
        ' Starts as Nothing so that Finally can pass it to ReleaseSqliteObjects even when
        ' ExecuteReader was never reached.
        Dim readerDB As SqliteDataReader = Nothing

        Try
            If nurAktiv Then
                ' The table name is a fixed literal placed through String.Format, so no caller
                ' text enters the SQL.
                cmdDB.CommandText = String.Format("Select * FROM {0} where istaktiv=1 ORDER BY sName", "TMACROS")
            Else
                cmdDB.CommandText = String.Format("Select * FROM {0}", "TMACROS")
            End If

            cmdDB.Parameters.Clear()
            ' Each call opens its own Config connection. Finally releases it together with the
            ' command and the reader.
            cmdDB.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            readerDB = cmdDB.ExecuteReader()

            ' Each Read moves to the next row. The loop ends when rows run out, and it also ends
            ' early if any conversion below throws.
            Do While readerDB.Read
                ' ID is converted without a DBNull check. A NULL or non-numeric ID throws, which
                ' stops the loop and sends control to the Catch.
                Dim tmpData As New clsMacro With {
                    .ID = Convert.ToInt64(readerDB("ID"))
                    }

                ' Every optional column is only assigned when it is not DBNull, so a NULL column
                ' leaves the clsMacro property at whatever value the class gives it by default.
                If Not IsDBNull(readerDB("refMacroVorlage")) Then
                    tmpData.refMacroVorlage = readerDB("refMacroVorlage").ToString
                End If
                If Not IsDBNull(readerDB("sName")) Then
                    tmpData.sName = readerDB("sName").ToString
                End If
                If Not IsDBNull(readerDB("istAktiv")) Then
                    tmpData.istAktiv = Convert.ToInt32(readerDB("istAktiv"))
                End If
                If Not IsDBNull(readerDB("MacroText")) Then
                    ' Decrypts with the same CryptPW that the template writers use for encryption.
                    ' If decryption fails, the exception ends the whole load at this row.
                    tmpData.MacroText = BasicSiMonCrypt.DecryptWithParameters(readerDB("MacroText").ToString, FullInitInfo.CryptPW, Nothing)
                End If
                If Not IsDBNull(readerDB("paramName01")) Then
                    tmpData.paramName01 = readerDB("paramName01").ToString
                End If
                If Not IsDBNull(readerDB("paramName02")) Then
                    tmpData.paramName02 = readerDB("paramName02").ToString
                End If
                If Not IsDBNull(readerDB("paramName03")) Then
                    tmpData.paramName03 = readerDB("paramName03").ToString
                End If
                If Not IsDBNull(readerDB("paramName04")) Then
                    tmpData.paramName04 = readerDB("paramName04").ToString
                End If
                If Not IsDBNull(readerDB("paramName05")) Then
                    tmpData.paramName05 = readerDB("paramName05").ToString
                End If
                If Not IsDBNull(readerDB("paramName06")) Then
                    tmpData.paramName06 = readerDB("paramName06").ToString
                End If
                If Not IsDBNull(readerDB("paramName07")) Then
                    tmpData.paramName07 = readerDB("paramName07").ToString
                End If
                If Not IsDBNull(readerDB("paramName08")) Then
                    tmpData.paramName08 = readerDB("paramName08").ToString
                End If
                If Not IsDBNull(readerDB("paramName09")) Then
                    tmpData.paramName09 = readerDB("paramName09").ToString
                End If
                If Not IsDBNull(readerDB("paramName10")) Then
                    tmpData.paramName10 = readerDB("paramName10").ToString
                End If
                ' StringParam01 to StringParam25 are copied as text with no conversion, in the
                ' same null-guarded pattern as the parameter names.
                If Not IsDBNull(readerDB("StringParam01")) Then
                    tmpData.StringParam01 = readerDB("StringParam01").ToString
                End If
                If Not IsDBNull(readerDB("StringParam02")) Then
                    tmpData.StringParam02 = readerDB("StringParam02").ToString
                End If
                If Not IsDBNull(readerDB("StringParam03")) Then
                    tmpData.StringParam03 = readerDB("StringParam03").ToString
                End If
                If Not IsDBNull(readerDB("StringParam04")) Then
                    tmpData.StringParam04 = readerDB("StringParam04").ToString
                End If
                If Not IsDBNull(readerDB("StringParam05")) Then
                    tmpData.StringParam05 = readerDB("StringParam05").ToString
                End If
                If Not IsDBNull(readerDB("StringParam06")) Then
                    tmpData.StringParam06 = readerDB("StringParam06").ToString
                End If
                If Not IsDBNull(readerDB("StringParam07")) Then
                    tmpData.StringParam07 = readerDB("StringParam07").ToString
                End If
                If Not IsDBNull(readerDB("StringParam08")) Then
                    tmpData.StringParam08 = readerDB("StringParam08").ToString
                End If
                If Not IsDBNull(readerDB("StringParam09")) Then
                    tmpData.StringParam09 = readerDB("StringParam09").ToString
                End If
                If Not IsDBNull(readerDB("StringParam10")) Then
                    tmpData.StringParam10 = readerDB("StringParam10").ToString
                End If

                If Not IsDBNull(readerDB("StringParam11")) Then
                    tmpData.StringParam11 = readerDB("StringParam11").ToString
                End If
                If Not IsDBNull(readerDB("StringParam12")) Then
                    tmpData.StringParam12 = readerDB("StringParam12").ToString
                End If
                If Not IsDBNull(readerDB("StringParam13")) Then
                    tmpData.StringParam13 = readerDB("StringParam13").ToString
                End If
                If Not IsDBNull(readerDB("StringParam14")) Then
                    tmpData.StringParam14 = readerDB("StringParam14").ToString
                End If
                If Not IsDBNull(readerDB("StringParam15")) Then
                    tmpData.StringParam15 = readerDB("StringParam15").ToString
                End If
                If Not IsDBNull(readerDB("StringParam16")) Then
                    tmpData.StringParam16 = readerDB("StringParam16").ToString
                End If

                If Not IsDBNull(readerDB("StringParam17")) Then
                    tmpData.StringParam17 = readerDB("StringParam17").ToString
                End If
                If Not IsDBNull(readerDB("StringParam18")) Then
                    tmpData.StringParam18 = readerDB("StringParam18").ToString
                End If
                If Not IsDBNull(readerDB("StringParam19")) Then
                    tmpData.StringParam19 = readerDB("StringParam19").ToString
                End If
                If Not IsDBNull(readerDB("StringParam20")) Then
                    tmpData.StringParam20 = readerDB("StringParam20").ToString
                End If
                If Not IsDBNull(readerDB("StringParam21")) Then
                    tmpData.StringParam21 = readerDB("StringParam21").ToString
                End If
                If Not IsDBNull(readerDB("StringParam22")) Then
                    tmpData.StringParam22 = readerDB("StringParam22").ToString
                End If
                If Not IsDBNull(readerDB("StringParam23")) Then
                    tmpData.StringParam23 = readerDB("StringParam23").ToString
                End If
                If Not IsDBNull(readerDB("StringParam24")) Then
                    tmpData.StringParam24 = readerDB("StringParam24").ToString
                End If
                If Not IsDBNull(readerDB("StringParam25")) Then
                    tmpData.StringParam25 = readerDB("StringParam25").ToString
                End If

                If Not IsDBNull(readerDB("NumericParam01")) Then
                    tmpData.NumericParam01 = Convert.ToDouble(readerDB("NumericParam01"))
                End If
                If Not IsDBNull(readerDB("NumericParam02")) Then
                    tmpData.NumericParam02 = Convert.ToDouble(readerDB("NumericParam02"))
                End If
                If Not IsDBNull(readerDB("NumericParam03")) Then
                    tmpData.NumericParam03 = Convert.ToDouble(readerDB("NumericParam03"))
                End If
                If Not IsDBNull(readerDB("NumericParam04")) Then
                    tmpData.NumericParam04 = Convert.ToDouble(readerDB("NumericParam04"))
                End If
                If Not IsDBNull(readerDB("NumericParam05")) Then
                    tmpData.NumericParam05 = Convert.ToDouble(readerDB("NumericParam05"))
                End If
                If Not IsDBNull(readerDB("NumericParam06")) Then
                    tmpData.NumericParam06 = Convert.ToDouble(readerDB("NumericParam06"))
                End If
                If Not IsDBNull(readerDB("NumericParam07")) Then
                    tmpData.NumericParam07 = Convert.ToDouble(readerDB("NumericParam07"))
                End If
                If Not IsDBNull(readerDB("NumericParam08")) Then
                    tmpData.NumericParam08 = Convert.ToDouble(readerDB("NumericParam08"))
                End If
                If Not IsDBNull(readerDB("NumericParam09")) Then
                    tmpData.NumericParam09 = Convert.ToDouble(readerDB("NumericParam09"))
                End If
                If Not IsDBNull(readerDB("NumericParam10")) Then
                    tmpData.NumericParam10 = Convert.ToDouble(readerDB("NumericParam10"))
                End If

                ' IntParam01 to IntParam10 go through Convert.ToInt64. A stored real such as 2.5
                ' is rounded by Convert to 2, because Convert rounds half to even.
                If Not IsDBNull(readerDB("IntParam01")) Then
                    tmpData.IntParam01 = Convert.ToInt64(readerDB("IntParam01"))
                End If
                If Not IsDBNull(readerDB("IntParam02")) Then
                    tmpData.IntParam02 = Convert.ToInt64(readerDB("IntParam02"))
                End If
                If Not IsDBNull(readerDB("IntParam03")) Then
                    tmpData.IntParam03 = Convert.ToInt64(readerDB("IntParam03"))
                End If
                If Not IsDBNull(readerDB("IntParam04")) Then
                    tmpData.IntParam04 = Convert.ToInt64(readerDB("IntParam04"))
                End If
                If Not IsDBNull(readerDB("IntParam05")) Then
                    tmpData.IntParam05 = Convert.ToInt64(readerDB("IntParam05"))
                End If
                If Not IsDBNull(readerDB("IntParam06")) Then
                    tmpData.IntParam06 = Convert.ToInt64(readerDB("IntParam06"))
                End If
                If Not IsDBNull(readerDB("IntParam07")) Then
                    tmpData.IntParam07 = Convert.ToInt64(readerDB("IntParam07"))
                End If
                If Not IsDBNull(readerDB("IntParam08")) Then
                    tmpData.IntParam08 = Convert.ToInt64(readerDB("IntParam08"))
                End If
                If Not IsDBNull(readerDB("IntParam09")) Then
                    tmpData.IntParam09 = Convert.ToInt64(readerDB("IntParam09"))
                End If
                If Not IsDBNull(readerDB("IntParam10")) Then
                    tmpData.IntParam10 = Convert.ToInt64(readerDB("IntParam10"))
                End If

                ' The object is added only after all columns are read, so an exception mid-row
                ' leaves that row out of the result.
                tmpMacros.Add(tmpData)
            Loop

        Catch ex As Exception
            ' The exception is logged, not rethrown. The caller only sees a shorter or empty
            ' collection.
            LogError(ex, True, False)
        Finally
            ' Runs on success and on failure. It releases the connection, the command and the
            ' reader, which may still be Nothing.
            ReleaseSqliteObjects(cmdDB.Connection, cmdDB, readerDB)
        End Try

        Return tmpMacros
    End Function

    ''' <summary>
    ''' Deletes every TMACROVORLAGEN row whose sName matches. It returns the number of rows deleted:
    ''' 0 when none match, more than 1 when the name appears more than once, and -1 on any error.
    ''' </summary>
    Public Overrides Function LoescheMacroVorlage(sName As String) As Integer
        Dim cmdDB As New SqliteCommand

        Try
            cmdDB.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            cmdDB.Parameters.Clear()
            ' The name is bound as a parameter, so quotes or other special characters in it cannot
            ' change the statement.
            cmdDB.Parameters.AddWithValue("@sName", sName)
            cmdDB.CommandText = String.Format("DELETE FROM {0} WHERE sName=@sName", "TMACROVORLAGEN")

            ' ExecuteNonQuery returns the affected row count, and that count is passed back
            ' unchanged.
            Dim numChg As Integer = cmdDB.ExecuteNonQuery()
            Return numChg

        Catch ex As Exception
            LogError(ex, True, False)
            ' -1 cannot be a row count, so callers can tell an error apart from "nothing deleted"
            ' (0).
            Return -1
        Finally
            ReleaseSqliteObjects(cmdDB.Connection, cmdDB, Nothing)
        End Try

    End Function


    ''' <summary>
    ''' Same delete-by-name logic as LoescheMacroVorlage, but on TMACROS, with the same return
    ''' values: deleted row count, or -1 on error.
    ''' </summary>
    Public Overrides Function LoescheMacro(sName As String) As Integer
        Dim cmdDB As New SqliteCommand

        Try
            cmdDB.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            cmdDB.Parameters.Clear()
            cmdDB.Parameters.AddWithValue("@sName", sName)
            cmdDB.CommandText = String.Format("DELETE FROM {0} WHERE sName=@sName", "TMACROS")

            Dim numChg As Integer = cmdDB.ExecuteNonQuery()
            ' The Return inside Try still runs Finally first, so the connection is released before
            ' the count reaches the caller.
            Return numChg

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSqliteObjects(cmdDB.Connection, cmdDB, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Writes a template by name as an upsert. It first tries an UPDATE, and only if no row matched
    ''' does it INSERT and store the new ID on MacroVorlage. The ID already on the object is ignored
    ''' for matching, so an imported template always lands on the row with the same sName. It
    ''' returns the number of updated rows, 1 or 0 after an insert, or -1 on error.
    ''' </summary>
    Public Overrides Function schreibeMacroVorlageForImport(MacroVorlage As clsMacroVorlage, Optional DBConn As DbConnection = Nothing) As Integer

        Dim cmdDB As New SqliteCommand

        Try
            ' Without DBConn, the method opens and later releases its own connection. With DBConn,
            ' the caller owns the connection, for example to run several imports on one
            ' connection, and must close it.
            If DBConn Is Nothing Then
                cmdDB.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")
            Else
                ' DirectCast throws if the passed connection is not a SqliteConnection. The Catch
                ' turns that into -1.
                cmdDB.Connection = DirectCast(DBConn, SqliteConnection)
            End If

            ' The UPDATE never changes sName, because sName is the key the row is found by.
            cmdDB.CommandText = String.Format("UPDATE {0} Set MacroText=@MacroText,MacroXAML=@MacroXAML,paramName01=@paramName01,paramName02=@paramName02,paramName03=@paramName03,paramName04=@paramName04,paramName05=@paramName05,paramName06=@paramName06,paramName07=@paramName07,paramName08=@paramName08,paramName09=@paramName09,paramName10=@paramName10 where sName=@sName", "TMACROVORLAGEN")
            cmdDB.Parameters.Clear()
            cmdDB.Parameters.AddWithValue("@sName", MacroVorlage.sName)
            ' The text is encrypted before it is bound, so the database only ever holds the
            ' encrypted form of MacroText and MacroXAML.
            cmdDB.Parameters.AddWithValue("@MacroText", BasicSiMonCrypt.EncryptWithParameters(MacroVorlage.MacroText, FullInitInfo.CryptPW, Nothing))
            cmdDB.Parameters.AddWithValue("@MacroXAML", BasicSiMonCrypt.EncryptWithParameters(MacroVorlage.MacroXAML, FullInitInfo.CryptPW, Nothing))
            cmdDB.Parameters.AddWithValue("@paramName01", MacroVorlage.paramName01)
            cmdDB.Parameters.AddWithValue("@paramName02", MacroVorlage.paramName02)
            cmdDB.Parameters.AddWithValue("@paramName03", MacroVorlage.paramName03)
            cmdDB.Parameters.AddWithValue("@paramName04", MacroVorlage.paramName04)
            cmdDB.Parameters.AddWithValue("@paramName05", MacroVorlage.paramName05)
            cmdDB.Parameters.AddWithValue("@paramName06", MacroVorlage.paramName06)
            cmdDB.Parameters.AddWithValue("@paramName07", MacroVorlage.paramName07)
            cmdDB.Parameters.AddWithValue("@paramName08", MacroVorlage.paramName08)
            cmdDB.Parameters.AddWithValue("@paramName09", MacroVorlage.paramName09)
            cmdDB.Parameters.AddWithValue("@paramName10", MacroVorlage.paramName10)
            ' For example, if a template named "A" already exists once, this updates it and
            ' returns 1, and the INSERT is skipped.
            Dim i As Integer = cmdDB.NullsAsDBNull.ExecuteNonQuery()

            If i = 0 Then
                ' Es gibt noch keine Macrovorlage --> INSERT
                cmdDB.CommandText = String.Format("INSERT INTO {0} (sName,MacroText,MacroXAML,paramName01,paramName02,paramName03,paramName04,paramName05,paramName06,paramName07,paramName08,paramName09,paramName10) VALUES (@sName,@MacroText,@MacroXAML,@paramName01,@paramName02,@paramName03,@paramName04,@paramName05,@paramName06,@paramName07,@paramName08,@paramName09,@paramName10) returning ID", "TMACROVORLAGEN")
                ' Only CommandText changes, so the parameters bound for the UPDATE are reused as
                ' they are by the INSERT. RETURNING ID makes ExecuteScalar yield the new key. If
                ' no value comes back, Convert.ToInt64 gives 0.
                Dim tmpID As Int64 = Convert.ToInt64(cmdDB.NullsAsDBNull.ExecuteScalar)

                MacroVorlage.ID = tmpID
                ' For example, a new ID of 17 is stored on the object and the result becomes 1. An
                ' ID of 0 gives 0.
                i = If(tmpID > 0, 1, 0)
            End If

            Return i

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ' Only a connection this method opened is released. For a caller's DBConn, only the
            ' command is disposed, which keeps the shared connection usable.
            If DBConn Is Nothing Then
                ReleaseSqliteObjects(cmdDB.Connection, cmdDB, Nothing)
            Else
                ReleaseSqliteObjects(Nothing, cmdDB, Nothing)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Saves a template on its own connection and decides between insert and update only from
    ''' MacroVorlage.ID. It returns 1 or 0 for an insert, the affected row count for an update, or
    ''' -1 on error.
    ''' </summary>
    Public Overrides Function schreibeMacroVorlage(MacroVorlage As clsMacroVorlage) As Integer

        Dim cmdDB As New SqliteCommand

        Try
            cmdDB.Connection = GetNewSqliteConnection(DBConnectionType.Config, True, "")

            ' An ID above 0 takes the UPDATE path. That path still locates the row by sName, not
            ' by ID, so it needs the stored sName to equal MacroVorlage.sName.
            If MacroVorlage.ID > 0 Then
                cmdDB.CommandText = String.Format("UPDATE {0} Set MacroText=@MacroText,MacroXAML=@MacroXAML,paramName01=@paramName01,paramName02=@paramName02,paramName03=@paramName03,paramName04=@paramName04,paramName05=@paramName05,paramName06=@paramName06,paramName07=@paramName07,paramName08=@paramName08,paramName09=@paramName09,paramName10=@paramName10 where sName=@sName", "TMACROVORLAGEN")
            Else
                ' neue Zeile, also INSERT ausführen
                cmdDB.CommandText = String.Format("INSERT INTO {0} (sName,MacroText,MacroXAML,paramName01,paramName02,paramName03,paramName04,paramName05,paramName06,paramName07,paramName08,paramName09,paramName10) VALUES (@sName,@MacroText,@MacroXAML,@paramName01,@paramName02,@paramName03,@paramName04,@paramName05,@paramName06,@paramName07,@paramName08,@paramName09,@paramName10) returning ID", "TMACROVORLAGEN")
            End If

            ' The same parameters serve both statements, because the INSERT and UPDATE texts use
            ' identical parameter names.
            cmdDB.Parameters.Clear()
            cmdDB.Parameters.AddWithValue("@sName", MacroVorlage.sName)
            ' Encrypted with CryptPW, which matches the decryption in LoadMacros.
            cmdDB.Parameters.AddWithValue("@MacroText", BasicSiMonCrypt.EncryptWithParameters(MacroVorlage.MacroText, FullInitInfo.CryptPW, Nothing))
            cmdDB.Parameters.AddWithValue("@MacroXAML", BasicSiMonCrypt.EncryptWithParameters(MacroVorlage.MacroXAML, FullInitInfo.CryptPW, Nothing))
            cmdDB.Parameters.AddWithValue("@paramName01", MacroVorlage.paramName01)
            cmdDB.Parameters.AddWithValue("@paramName02", MacroVorlage.paramName02)
            cmdDB.Parameters.AddWithValue("@paramName03", MacroVorlage.paramName03)
            cmdDB.Parameters.AddWithValue("@paramName04", MacroVorlage.paramName04)
            cmdDB.Parameters.AddWithValue("@paramName05", MacroVorlage.paramName05)
            cmdDB.Parameters.AddWithValue("@paramName06", MacroVorlage.paramName06)
            cmdDB.Parameters.AddWithValue("@paramName07", MacroVorlage.paramName07)
            cmdDB.Parameters.AddWithValue("@paramName08", MacroVorlage.paramName08)
            cmdDB.Parameters.AddWithValue("@paramName09", MacroVorlage.paramName09)
            cmdDB.Parameters.AddWithValue("@paramName10", MacroVorlage.paramName10)

            ' This is the exact complement of the ID > 0 test above, so the INSERT statement
            ' chosen there is always the one executed here with ExecuteScalar.
            If MacroVorlage.ID < 1 Then
                ' The new key from RETURNING ID is written back to the object. A later call then
                ' sees ID > 0 and takes the UPDATE path instead of inserting a duplicate.
                Dim tmpID As Int64 = Convert.ToInt64(cmdDB.NullsAsDBNull.ExecuteScalar)

                MacroVorlage.ID = tmpID

                If tmpID > 0 Then
                    Return 1
                Else
                    Return 0
                End If
            Else
                ' For an update, 0 means no row with this sName exists, and nothing is inserted in
                ' that case.
                Dim i As Integer = cmdDB.NullsAsDBNull.ExecuteNonQuery()
                Return i
            End If

        Catch ex As Exception
            ' Errors, including encryption failures and constraint violations, are logged, and the
            ' method returns -1 instead of throwing.
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSqliteObjects(cmdDB.Connection, cmdDB, Nothing)
        End Try
    End Function

#End Region


End Class
