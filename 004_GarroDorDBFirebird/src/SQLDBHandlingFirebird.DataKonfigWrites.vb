' Writes data-configuration values and export definitions to Firebird databases. DbDkWrite picks a
' writer by write type, and each writer then splits on whether the value type is XAML. XAML values
' are kept by name in TDataKonfigBlob on the config connection. Other types go by ID to a
' type-specific column of TDataKonfig and to a type-specific history table on the history
' connection. Writers return summed affected-row counts, 0 when nothing applies and -99 on an
' exception; the export writers open their own config connection, update by key, insert when no
' row matched, and return -1 on an exception.
Imports FirebirdSql.Data.FirebirdClient
Imports System.Data.Common
Imports GarroDor.DB
Imports SIMON

Partial Public Class SQLDBHandlingFirebird
    Inherits SQLDBHandlingBase

    ''' <summary>
    ''' Builds and runs one statement on the caller's command holder, adding parameters to that
    ''' command and pointing it at the holder's connection before executing. Only Delete tolerates
    ''' dk being Nothing. Insert, Update and Upsert read dk.sName, and store the text from
    ''' dk.lastvaluetext(True, 1) as LASTVALUE.
    ''' </summary>
    Protected Overrides Sub WriteDataKonfigs_BlobSetCommandText(dk As SiMon_Classes.clsDataKonfig, DBOperation As SIMON.DBOperationsWriting, _sql_holder As SiMon_Classes.clsDBCommandHolder)
        Select Case DBOperation
            Case DBOperationsWriting.Delete
                ' With no dk the WHERE clause is never appended, so the statement deletes every
                ' row of TDATAKONFIGBLOB.
                _sql_holder.Command.CommandText = "DELETE FROM TDATAKONFIGBLOB"
                If dk IsNot Nothing Then
                    _sql_holder.Command.CommandText += " WHERE SNAME=@SNAME"
                    _sql_holder.Command.Parameters.Add(Me.GetDBParameter("@SNAME", dk.sName))
                End If
                ' The command is bound to the holder's connection just before each execute, so the
                ' caller only has to fill the holder.
                _sql_holder.Command.Connection = _sql_holder.Connection
                _sql_holder.Command.ExecuteNonQuery()
            Case DBOperationsWriting.Insert
                _sql_holder.Command.CommandText =
                                        "INSERT INTO TDATAKONFIGBLOB (SNAME, LASTVALUE) VALUES (@SNAME, @LASTVALUE)"

                _sql_holder.Command.Parameters.Add(Me.GetDBParameter("@SNAME", dk.sName))
                _sql_holder.Command.Parameters.Add(Me.GetDBParameter("@LASTVALUE", dk.lastvaluetext(True, 1)))
                _sql_holder.Command.Connection = _sql_holder.Connection
                _sql_holder.Command.ExecuteNonQuery()
            Case DBOperationsWriting.Update
                _sql_holder.Command.CommandText =
                                        "UPDATE TDATAKONFIGBLOB SET LASTVALUE=@LASTVALUE WHERE SNAME=@SNAME"

                _sql_holder.Command.Parameters.Add(Me.GetDBParameter("@SNAME", dk.sName))
                _sql_holder.Command.Parameters.Add(Me.GetDBParameter("@LASTVALUE", dk.lastvaluetext(True, 1)))
                _sql_holder.Command.Connection = _sql_holder.Connection
                _sql_holder.Command.ExecuteNonQuery()
            ' Firebird's UPDATE OR INSERT ... MATCHING (SNAME) updates the row with this SNAME if
            ' one exists and inserts it otherwise. Repeating the call therefore never adds a
            ' second row per name.
            Case DBOperationsWriting.Upsert
                _sql_holder.Command.CommandText =
                                        "UPDATE OR INSERT INTO TDATAKONFIGBLOB (SNAME, LASTVALUE) VALUES (@SNAME, @LASTVALUE) MATCHING (SNAME)"

                _sql_holder.Command.Parameters.Add(Me.GetDBParameter("@SNAME", dk.sName))
                _sql_holder.Command.Parameters.Add(Me.GetDBParameter("@LASTVALUE", dk.lastvaluetext(True, 1)))
                _sql_holder.Command.Connection = _sql_holder.Connection
                _sql_holder.Command.ExecuteNonQuery()

        End Select
    End Sub

    ''' <summary>
    ''' Entry point for one queued write. doLastValue goes through
    ''' schreibeDataKonfigLastValueBySName, which works by name and the config connection only. The
    ''' other types go to the writers below, which do their own catching. An exception that still
    ''' escapes here is logged only when GenerateExOutput is set, and becomes -99.
    ''' </summary>
    Public Overrides Function DbDkWrite(myItem As DbDkWriteArgs, connConfig As DbConnection, connHistory As DbConnection, ByRef GenerateExOutput As Boolean) As Integer

        Try

            Select Case myItem.myType
                Case DbDkWriteType.doLastValue
                    Return schreibeDataKonfigLastValueBySName(myItem.MyDK.sName, myItem.Wert, myItem.Datum, connConfig, GenerateExOutput)
                Case DbDkWriteType.PWriteWerte
                    Return DbDkWritePWriteWerte(myItem, connConfig, connHistory, GenerateExOutput)
                Case DbDkWriteType.PWriteWerteWOL
                    Return DbDkWritePWriteWerteWOL(myItem, connConfig, connHistory, GenerateExOutput)
                Case DbDkWriteType.revisionsave
                    Return DbDkWriteRevisionSafe(myItem, connConfig, connHistory, GenerateExOutput)
                Case DbDkWriteType.revisionsaveWOL
                    Return DbDkWriteRevisionSafeWOL(myItem, connConfig, connHistory, GenerateExOutput)
                Case Else
            End Select

            ' Reached only for a write type not listed above; nothing is written and 0 is
            ' returned.
            Return 0

        Catch ex As Exception
            If GenerateExOutput Then
                LogExOutputFromDBStackExecute(ex, myItem.MyDK.sName, myItem.Wert, myItem.Datum, myItem.myType)
            End If

            Return -99
        End Try

    End Function

    ''' <summary>
    ''' Full write: sets both the current value and its history. XAML values have no typed column or
    ''' history table, so they take the blob path.
    ''' </summary>
    Friend Function DbDkWritePWriteWerte(myItem As DbDkWriteArgs, connConfig As DbConnection, connHistory As DbConnection, ByRef GenerateExOutput As Boolean) As Integer

        Select Case myItem.MyDK.valuetyp
            Case SiMon_Classes.clsDataKonfig.DataKonfigTyp._XAML
                Return DbDkWritePWriteWerteForXamlType(myItem, connConfig, connHistory, GenerateExOutput)
            Case Else
                Return DbDkWritePWriteWerteForRegularTypes(myItem, connConfig, connHistory, GenerateExOutput)
        End Select

    End Function

    ''' <summary>
    ''' Runs two statements on the config connection: first stamp lastvalueupdate in TDataKonfig by
    ''' sname, then upsert the blob. Example: existing config row and blob gives 1 + 1 = 2. A name
    ''' with no TDataKonfig row gives 0 + 1 = 1, because the blob is still written. Returns 0 at
    ''' once for a non-XAML type.
    ''' </summary>
    Friend Function DbDkWritePWriteWerteForXamlType(myItem As DbDkWriteArgs, connConfig As DbConnection, connHistory As DbConnection, ByRef GenerateExOutput As Boolean) As Integer

        If myItem.MyDK.valuetyp <> SiMon_Classes.clsDataKonfig.DataKonfigTyp._XAML Then
            Return 0
        End If

        Dim _cmd As New FbCommand
        Dim fbconfig As FbConnection = connConfig
        Dim _iRet As Integer = 0
        Try
            _cmd.Connection = fbconfig
            _cmd.CommandText =
                       "UPDATE TDataKonfig set lastvalueupdate=@Datum " &
                       "WHERE sname=@refsname"
            _cmd.Parameters.AddWithValue("@refsname", myItem.MyDK.sName)
            _cmd.Parameters.AddWithValue("@Datum", myItem.Datum)
            _iRet += _cmd.ExecuteNonQuery()

            ' The same command object is reused, so the first statement's parameters are cleared
            ' before the second set is added.
            _cmd.Parameters.Clear()
            _cmd.Connection = fbconfig
            _cmd.CommandText =
                       "UPDATE OR INSERT INTO TDataKonfigBlob " &
                       "(sname, lastvalue) " &
                       "values (@refsname,@wert) " &
                       "MATCHING (sname)"
            _cmd.Parameters.AddWithValue("@refsname", myItem.MyDK.sName)
            _cmd.Parameters.AddWithValue("@wert", myItem.Wert)
            _iRet += _cmd.ExecuteNonQuery()
            Return _iRet
        Catch ex As Exception
            If GenerateExOutput Then
                LogExOutputFromDBStackExecute(ex, myItem.MyDK.sName, myItem.Wert, myItem.Datum, myItem.myType)
            End If

            Return -99

        Finally
            ' Nothing is passed for the connection and reader, so ReleaseFBObjects gets only the
            ' command and not the caller's connConfig.
            Dim fbHint As FbConnection = Nothing
            Dim dR As FbDataReader = Nothing
            ReleaseFBObjects(fbHint, _cmd, dR)
        End Try

    End Function

    ''' <summary>
    ''' Writes the current value into the TDataKonfig column that GetDKDBFieldNameByType picks for
    ''' the value type, matched by ID. It then upserts a history row on the history connection. A
    ''' repeated (refID, Datum) overwrites the stored Wert rather than adding a row. The normal
    ''' result is 1 + 1 = 2.
    ''' </summary>
    Friend Function DbDkWritePWriteWerteForRegularTypes(myItem As DbDkWriteArgs, connConfig As DbConnection, connHistory As DbConnection, ByRef GenerateExOutput As Boolean) As Integer

        If myItem.MyDK.valuetyp = SiMon_Classes.clsDataKonfig.DataKonfigTyp._XAML Then
            Return 0
        End If

        Dim _cmd As New FbCommand
        Dim fbhistory As FbConnection = connHistory
        Dim fbconfig As FbConnection = connConfig
        Dim _iRet As Integer = 0
        Try
            _cmd.Connection = fbconfig
            ' The column name is inserted into the SQL text, because identifiers cannot be passed
            ' as parameters. Only the values travel as parameters.
            _cmd.CommandText = $"UPDATE TDataKonfig set {GetDKDBFieldNameByType(myItem.MyDK.valuetyp)}=@Wert,lastvalueupdate=@Datum WHERE ID=@refID"
            _cmd.Parameters.AddWithValue("@refID", myItem.MyDK.ID)
            _cmd.Parameters.AddWithValue("@Wert", myItem.Wert)
            _cmd.Parameters.AddWithValue("@Datum", myItem.Datum)
            _iRet += _cmd.ExecuteNonQuery()

            _cmd.Parameters.Clear()
            ' The second statement runs on a different connection. By the time it executes, the
            ' config update has already run, so an exception here returns -99 after that update.
            _cmd.Connection = fbhistory
            _cmd.CommandText = $"UPDATE OR INSERT INTO {SIMON.TableNames.GetHistoryDBNameByType(myItem.MyDK.valuetyp)} " _
                & $"(refID,Wert,Datum) " _
                & "VALUES (@refID,@Wert,@Datum) " _
                & "MATCHING (refID,Datum)"
            _cmd.Parameters.AddWithValue("@refID", myItem.MyDK.ID)
            _cmd.Parameters.AddWithValue("@Wert", myItem.Wert)
            _cmd.Parameters.AddWithValue("@Datum", myItem.Datum)
            _iRet += _cmd.ExecuteNonQuery()
            Return _iRet
        Catch ex As Exception
            If GenerateExOutput Then
                LogExOutputFromDBStackExecute(ex, myItem.MyDK.sName, myItem.Wert, myItem.Datum, myItem.myType)
            End If

            Return -99

        Finally
            ReleaseFBObject(_cmd)
        End Try

    End Function

    ''' <summary>
    ''' Write-without-last-value variant: XAML values only get the blob upsert, and other types only
    ''' get a history row. TDataKonfig is not touched by either path.
    ''' </summary>
    Friend Function DbDkWritePWriteWerteWOL(myItem As DbDkWriteArgs, connConfig As DbConnection, connHistory As DbConnection, ByRef GenerateExOutput As Boolean) As Integer
        Select Case myItem.MyDK.valuetyp
            Case SiMon_Classes.clsDataKonfig.DataKonfigTyp._XAML
                Return DbDkWritePWriteWerteWOLForXAMLType(myItem, connConfig, connHistory, GenerateExOutput)
            Case Else
                Return DbDkWritePWriteWerteWOLForRegularTypes(myItem, connConfig, connHistory, GenerateExOutput)
        End Select
    End Function

    ''' <summary>
    ''' Upserts only the blob by name on the config connection, leaving lastvalueupdate unchanged.
    ''' Datum is used only for logging on error. Returns 0 for a non-XAML type.
    ''' </summary>
    Friend Function DbDkWritePWriteWerteWOLForXAMLType(myItem As DbDkWriteArgs, connConfig As DbConnection, connHistory As DbConnection, ByRef GenerateExOutput As Boolean) As Integer

        If myItem.MyDK.valuetyp <> SiMon_Classes.clsDataKonfig.DataKonfigTyp._XAML Then
            Return 0
        End If

        Dim _cmd As New FbCommand
        Try
            _cmd.Connection = connConfig
            _cmd.CommandText =
                "UPDATE OR INSERT INTO TDataKonfigBlob " &
                "(sname, lastvalue) " &
                "VALUES (@refsname, @Wert) " &
                "MATCHING (sname)"
            _cmd.Parameters.AddWithValue("@refsname", myItem.MyDK.sName)
            _cmd.Parameters.AddWithValue("@Wert", myItem.Wert)
            Return _cmd.ExecuteNonQuery()
        Catch ex As Exception
            If GenerateExOutput Then
                LogExOutputFromDBStackExecute(ex, myItem.MyDK.sName, myItem.Wert, myItem.Datum, myItem.myType)
            End If

            Return -99

        Finally
            ReleaseFBObject(_cmd)
        End Try

    End Function

    ''' <summary>
    ''' Upserts only the history row matched on (refID, Datum) through connHistory; connConfig is
    ''' not used here. Returns 0 for an XAML type.
    ''' </summary>
    Friend Function DbDkWritePWriteWerteWOLForRegularTypes(myItem As DbDkWriteArgs, connConfig As DbConnection, connHistory As DbConnection, ByRef GenerateExOutput As Boolean) As Integer
        If myItem.MyDK.valuetyp = SiMon_Classes.clsDataKonfig.DataKonfigTyp._XAML Then
            Return 0
        End If

        Dim _cmd As New FbCommand
        Try
            _cmd.Connection = connHistory
            _cmd.CommandText = $"UPDATE OR INSERT INTO {SIMON.TableNames.GetHistoryDBNameByType(myItem.MyDK.valuetyp)} " _
                & $"(refID,Wert,Datum) " _
                & "VALUES (@refID,@Wert,@Datum) " _
                & "MATCHING (refID,Datum)"
            _cmd.Parameters.AddWithValue("@refID", myItem.MyDK.ID)
            _cmd.Parameters.AddWithValue("@Wert", myItem.Wert)
            _cmd.Parameters.AddWithValue("@Datum", myItem.Datum)
            Return _cmd.ExecuteNonQuery()
        Catch ex As Exception
            If GenerateExOutput Then
                LogExOutputFromDBStackExecute(ex, myItem.MyDK.sName, myItem.Wert, myItem.Datum, myItem.myType)
            End If

            Return -99

        Finally
            ReleaseFBObject(_cmd)
        End Try

    End Function

    ''' <summary>
    ''' Revision-safe writes only replace the current value when the incoming timestamp is not older
    ''' than the stored lastvalueupdate.
    ''' </summary>
    Friend Function DbDkWriteRevisionSafe(myItem As DbDkWriteArgs, connConfig As DbConnection, connHistory As DbConnection, ByRef GenerateExOutput As Boolean) As Integer
        Select Case myItem.MyDK.valuetyp
            Case SiMon_Classes.clsDataKonfig.DataKonfigTyp._XAML
                Return DbDkWriteRevisionSafeForXAMLType(myItem, connConfig, connHistory, GenerateExOutput)
            Case Else
                Return DbDkWriteRevisionSafeForRegularTypes(myItem, connConfig, connHistory, GenerateExOutput)
        End Select
    End Function

    ''' <summary>
    ''' The first update changes a row only when lastvalueupdate &lt;= Datum, so a stale value
    ''' leaves both the timestamp and the blob alone. Example: stored 10:00, incoming 09:00 gives 0
    ''' rows and returns 0. Incoming 10:00 or later gives 1, then 1 + 1 = 2 after the blob upsert. A
    ''' NULL lastvalueupdate makes the comparison not true in SQL, so no row changes either.
    ''' </summary>
    Friend Function DbDkWriteRevisionSafeForXAMLType(myItem As DbDkWriteArgs, connConfig As DbConnection, connHistory As DbConnection, ByRef GenerateExOutput As Boolean) As Integer

        If myItem.MyDK.valuetyp <> SiMon_Classes.clsDataKonfig.DataKonfigTyp._XAML Then
            Return 0
        End If

        Dim _cmd As New FbCommand
        Try
            _cmd.Connection = connConfig
            _cmd.CommandText =
                "UPDATE TDataKonfig set lastvalueupdate=@Datum " &
                "WHERE sname=@refsname AND lastvalueupdate<=@Datum"
            _cmd.Parameters.AddWithValue("@refsname", myItem.MyDK.sName)
            _cmd.Parameters.AddWithValue("@Datum", myItem.Datum)
            Dim ret As Integer = _cmd.ExecuteNonQuery
            ' Checking for exactly 1 ties the blob write to a successful timestamp update. Zero
            ' rows, or more than one, skip it.
            If ret = 1 Then
                _cmd.CommandText =
                   "UPDATE OR INSERT INTO TDataKonfigBlob " &
                   "(sname, lastvalue) " &
                   "values (@refsname, @wert) " &
                   "MATCHING (sname)"
                ' @refsname and @Datum are still on the command from the first statement, so only
                ' @wert is added. The blob statement runs on the same config connection.
                _cmd.Parameters.AddWithValue("@wert", myItem.Wert)
                ret += _cmd.ExecuteNonQuery
            End If

            Return ret
        Catch ex As Exception
            If GenerateExOutput Then
                LogExOutputFromDBStackExecute(ex, myItem.MyDK.sName, myItem.Wert, myItem.Datum, myItem.myType)
            End If

            Return -99

        Finally
            Dim fbHint As FbConnection = Nothing
            Dim dR As FbDataReader = Nothing
            ReleaseFBObjects(fbHint, _cmd, dR)
        End Try

    End Function

    ''' <summary>
    ''' Conditionally updates the typed column and timestamp by ID on the config connection, giving
    ''' ret of 0 or 1. Regardless of that result, it then checks the history for a row with the same
    ''' refID and Datum. Example: an older value with no history row gives ret 0, then 0 + 1 = 1.
    ''' The history thus gains the value even though the current value kept the newer one.
    ''' </summary>
    Friend Function DbDkWriteRevisionSafeForRegularTypes(myItem As DbDkWriteArgs, connConfig As DbConnection, connHistory As DbConnection, ByRef GenerateExOutput As Boolean) As Integer
        If myItem.MyDK.valuetyp = SiMon_Classes.clsDataKonfig.DataKonfigTyp._XAML Then
            Return 0
        End If

        Dim _cmd As New FbCommand
        Try
            Dim fbconfig As FbConnection = connConfig
            Dim fbhistory As FbConnection = connHistory
            _cmd.Connection = fbconfig
            _cmd.CommandText = $"UPDATE TDataKonfig set {GetDKDBFieldNameByType(myItem.MyDK.valuetyp)}=@Wert,lastvalueupdate=@Datum " &
                "WHERE ID=@refID AND lastvalueupdate<=@Datum"
            _cmd.Parameters.AddWithValue("@refID", myItem.MyDK.ID)
            _cmd.Parameters.AddWithValue("@Datum", myItem.Datum)
            _cmd.Parameters.AddWithValue("@Wert", myItem.Wert)
            Dim ret As Integer = _cmd.ExecuteNonQuery
            ' Parameters are not cleared: @refID, @Datum and @Wert serve both the count query and
            ' the insert on the history connection.
            _cmd.Connection = fbhistory
            ' Counting first instead of MATCHING keeps an existing history row unchanged. The
            ' non-revision-safe writers overwrite it instead.
            _cmd.CommandText = $"SELECT Count(*) from {SIMON.TableNames.GetHistoryDBNameByType(myItem.MyDK.valuetyp)} where refID=@refID and Datum=@Datum"
            Dim i As Integer = Convert.ToInt32(_cmd.ExecuteScalar)
            ' A history row already exists for this timestamp, so no insert is made and only the
            ' config update count is returned.
            If Not i = 0 Then
                Return ret
            End If
            _cmd.CommandText = $"INSERT INTO {SIMON.TableNames.GetHistoryDBNameByType(myItem.MyDK.valuetyp)} (refID,Wert,Datum) " &
                "VALUES (@refID,@Wert,@Datum)"
            ret += _cmd.ExecuteNonQuery
            Return ret
        Catch ex As Exception
            If GenerateExOutput Then
                LogExOutputFromDBStackExecute(ex, myItem.MyDK.sName, myItem.Wert, myItem.Datum, myItem.myType)
            End If

            Return -99

        Finally
            Dim fbhint As FbConnection = Nothing
            Dim dR As FbDataReader = Nothing
            ReleaseFBObjects(fbhint, _cmd, dR)
        End Try
    End Function

    ''' <summary>
    ''' XAML values have no history table, so the revision-safe write-without-last-value does
    ''' nothing for them and returns 0.
    ''' </summary>
    Friend Function DbDkWriteRevisionSafeWOL(myItem As DbDkWriteArgs, connConfig As DbConnection, connHistory As DbConnection, ByRef GenerateExOutput As Boolean) As Integer
        Select Case myItem.MyDK.valuetyp
            Case SiMon_Classes.clsDataKonfig.DataKonfigTyp._XAML
                Return 0
            Case Else
                Return DbDkWriteRevisionSafeWOLForRegularTypes(myItem, connConfig, connHistory, GenerateExOutput)
        End Select
    End Function

    ''' <summary>
    ''' Inserts a history row only if none exists for (refID, Datum), reading and writing only the
    ''' history connection. An existing row returns 1, so callers see the same success as after an
    ''' insert. Errors go to LogError whatever GenerateExOutput says, then -99 is returned.
    ''' </summary>
    Friend Function DbDkWriteRevisionSafeWOLForRegularTypes(myItem As DbDkWriteArgs, connConfig As DbConnection, connHistory As DbConnection, ByRef GenerateExOutput As Boolean) As Integer
        If myItem.MyDK.valuetyp = SiMon_Classes.clsDataKonfig.DataKonfigTyp._XAML Then
            Return 0
        End If

        Dim _cmd As New FbCommand
        Try
            Dim fbhistory As FbConnection = connHistory
            _cmd.Connection = fbhistory
            _cmd.CommandText = $"SELECT Count(*) from {SIMON.TableNames.GetHistoryDBNameByType(myItem.MyDK.valuetyp)} where refID=@refID and Datum=@Datum"
            _cmd.Parameters.AddWithValue("@refID", myItem.MyDK.ID)
            _cmd.Parameters.AddWithValue("@Datum", myItem.Datum)
            Dim i As Integer = Convert.ToInt32(_cmd.ExecuteScalar)
            If Not i = 0 Then
                Return 1
            End If
            _cmd.CommandText = $"INSERT INTO {SIMON.TableNames.GetHistoryDBNameByType(myItem.MyDK.valuetyp)} (refID,Wert,Datum) " &
                "VALUES (@refID,@Wert,@Datum)"
            ' @Wert is added only now, because the count query needs just refID and Datum.
            _cmd.Parameters.AddWithValue("@Wert", myItem.Wert)
            Return _cmd.ExecuteNonQuery
        Catch ex As Exception
            LogError(ex, True, False)
            Return -99

        Finally
            Dim fbhistory As FbConnection = Nothing
            Dim dR As FbDataReader = Nothing
            ReleaseFBObjects(fbhistory, _cmd, dR)
        End Try
    End Function

    ''' <summary>
    ''' Saves an export on a connection opened here from GetNewFBConnection. It updates by sName, or
    ''' inserts and stores the new ID on Export when no row matched. It then writes each entry of
    ''' TargetDataKonfigs, adding 1 per positive result. Example: a new export with three targets
    ''' that all succeed returns 1 + 3 = 4. An exception returns -1.
    ''' </summary>
    Public Overrides Function schreibeExport(ByVal Export As SiMon_Classes.clsExport) As Integer
        Dim _iRet As Integer
        Dim _cmd As New FbCommand()

        Try

            _cmd.Connection = GetNewFBConnection(SiMon_Classes.DBConnectionType.Config, True, "")
            _cmd.CommandText = "UPDATE TExport SET bis=@bis, filename=@filename, pfad=@pfad, singleFile=@singleFile, von=@von, dateityp=@dateityp, vorlage=@vorlage, exporttyp=@exporttyp where sName=@sName"
            _cmd.Parameters.Clear()

            _cmd.Parameters.AddWithValue("@bis", Export.bis)
            _cmd.Parameters.AddWithValue("@filename", Export.filename)
            _cmd.Parameters.AddWithValue("@pfad", Export.pfad)
            _cmd.Parameters.AddWithValue("@singleFile", Export.singleFile)
            _cmd.Parameters.AddWithValue("@sName", Export.sName)
            _cmd.Parameters.AddWithValue("@von", Export.von)
            _cmd.Parameters.AddWithValue("@dateityp", Export.DateiTyp)
            _cmd.Parameters.AddWithValue("@vorlage", Export.Vorlage)
            _cmd.Parameters.AddWithValue("@exporttyp", Export.Typ)
            _iRet = _cmd.ExecuteNonQuery

            ' Zero updated rows means no export with this sName exists yet, so the same parameters
            ' are reused for an insert.
            If _iRet = 0 Then ' dann nicht vorhanden -> Insert

                ' jetzt einfügen
                _cmd.CommandText = "INSERT INTO TExport (bis,filename,pfad,singleFile,von,dateityp,vorlage,exporttyp,sName) VALUES (@bis,@filename,@pfad,@singleFile,@von,@dateityp,@vorlage,@exporttyp,@sName) returning ID"
                ' RETURNING ID makes the insert yield the generated key, which ExecuteScalar
                ' reads. It is copied to Export.ID, so later saves of the object know its key.
                Dim _ret As Long = Convert.ToInt64(_cmd.ExecuteScalar)
                Export.ID = _ret

                ' _iRet stays 0 unless the returned ID is positive.
                If _ret > 0 Then
                    _iRet = 1
                End If

            End If

            ' Each target is saved through schreibeExportDataKonfig, which opens its own config
            ' connection. A target that returns 0 or -1 simply adds nothing to the count.
            For Each data As SiMon_Classes.clsExportDataKonfigs In Export.TargetDataKonfigs
                Dim _ret As Integer = schreibeExportDataKonfig(data)
                If _ret > 0 Then
                    _iRet += 1
                End If
            Next

            Return _iRet
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ' Releases the connection opened at the start of this method together with the
            ' command.
            ReleaseFBObjects(_cmd.Connection, _cmd, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Saves one export-to-data-config link on its own config connection: update by ID, and if no
    ''' row matched, insert and write the generated ID back to Export.ID. A new object whose ID
    ''' matches no row is always inserted; after that it updates in place. Returns 1 or 0, or -1 on
    ''' an exception.
    ''' </summary>
    Public Overrides Function schreibeExportDataKonfig(ByVal Export As SiMon_Classes.clsExportDataKonfigs) As Integer
        Dim _iRet As Integer
        Dim _cmd As New FbCommand()

        Try

            _cmd.Connection = GetNewFBConnection(SiMon_Classes.DBConnectionType.Config, True, "")
            _cmd.CommandText = "UPDATE TExportDataKonfigs SET sName=@sName, refExport=@refExport where ID=@ID"
            _cmd.Parameters.Clear()

            _cmd.Parameters.AddWithValue("@sName", Export.sName)
            _cmd.Parameters.AddWithValue("@refExport", Export.refExport)
            _cmd.Parameters.AddWithValue("@ID", Export.ID)
            _iRet = _cmd.ExecuteNonQuery

            If _iRet = 0 Then ' dann nicht vorhanden -> Insert

                ' jetzt einfügen
                _cmd.CommandText = "INSERT INTO TExportDataKonfigs (sName,refExport) VALUES (@sName,@refExport) returning ID"
                ' The @ID parameter from the update remains attached but does not appear in the
                ' insert text; the RETURNING value is the new key.
                Dim _ret As Long = Convert.ToInt64(_cmd.ExecuteScalar)

                Export.ID = _ret

                If _ret > 0 Then
                    _iRet = 1
                End If

            End If

            Return _iRet
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ' Releases the connection opened at the start of this method together with the
            ' command.
            ReleaseFBObjects(_cmd.Connection, _cmd, Nothing)
        End Try

    End Function

End Class
