' Writes data-configuration records to the TDATAKONFIG table. WriteDataKonfigs runs the delete,
' insert, update and upsert steps in the order the caller lists them. Each step builds
' parameterized SQL from a column list chosen by GetListToUseByEnum, reads the values by
' reflection through GetValueFromPropertyInfo, and runs the SQL for each record on one shared
' command holder. That holder is passed into each action and returned from it, then released once
' at the end. Update and delete get their WHERE clause from GenerateWhereString, and every written
' record is followed by a WriteDataKonfigs_Blob call.
Imports System.Text
Imports SiMon_Classes

Partial Public MustInherit Class SQLDBHandlingBase

    Public Function WriteDataKonfigs(input As clsDKWriteInput, dks As List(Of clsDataKonfig)) As clsDKWriteOutput Implements IDBHandlerDataKonfigs.WriteDataKonfigs
        Dim Output_Retval = New clsDKWriteOutput
        ' The holder is built from the caller's connection, command, reader and release flags on
        ' the Config connection type. The Finally block below hands it to ReleaseObjects whether
        ' the writes succeed or throw.
        Dim _sql_holder = GenerateSQLHolder(input.Connection, input.Command, input.Reader, input.ReleaseConnection, input.ReleaseCommand, input.ReleaseReader, DBConnectionType.Config)

        If _sql_holder.Command IsNot Nothing Then
            ' All actions execute through this command, so it must run on the holder's connection
            ' before the loop starts.
            _sql_holder.Command.Connection = _sql_holder.Connection
        End If
        Try
            ' This flag makes AdjustDateTime run at most once per call, even when insert, update
            ' and upsert all appear in OrderOfOperations. Delete never triggers it.
            Dim AdjustedDateTime As Boolean = False
            ' Operations run strictly in the given order. An operation listed twice runs twice and
            ' produces two separate result entries.
            For Each singleOperation In input.OrderOfOperations
                Dim singleResult = New clsDKWriteOutput_SingleResult With {
                    .Operation = singleOperation
                }
                Select Case singleOperation
                    Case DBOperationsWriting.Delete
                        Dim deleteHolder = WriteDataKonfigs_Action_Delete(input, dks, _sql_holder, singleOperation, singleResult)
                        ' A delete returns Nothing when a record got no WHERE clause. The loop
                        ' then keeps the previous holder and skips adding this operation's result,
                        ' so any values collected before the abort are not reported.
                        If deleteHolder Is Nothing Then
                            Continue For
                        End If
                        _sql_holder = deleteHolder
                    Case DBOperationsWriting.Insert
                        If AdjustedDateTime = False Then
                            AdjustDateTime(dks)
                            AdjustedDateTime = True
                        End If
                        _sql_holder = WriteDataKonfigs_Action_Insert(input, dks, _sql_holder, singleOperation, singleResult)
                    Case DBOperationsWriting.Update
                        If AdjustedDateTime = False Then
                            AdjustDateTime(dks)
                            AdjustedDateTime = True
                        End If
                        _sql_holder = WriteDataKonfigs_Action_Update(input, dks, _sql_holder, singleOperation, singleResult)
                    Case DBOperationsWriting.Upsert
                        If AdjustedDateTime = False Then
                            AdjustDateTime(dks)
                            AdjustedDateTime = True
                        End If
                        _sql_holder = WriteDataKonfigs_Action_Upsert(input, dks, _sql_holder, singleOperation, singleResult)
                End Select
                ' Only operations that produced at least one value are reported, so an empty dks
                ' list adds nothing to Results.
                If singleResult.ReturningValues.Count > 0 Then
                    Output_Retval.Results.Add(singleResult)
                End If

            Next
            If input.ReloadCache = True Then
                ' The cache is rebuilt from a full reload only after every operation has finished,
                ' and only when the caller asks for it.
                Me._newDataConfigCache = New clsObservableConcurrentDictionary(Of String, clsDataKonfig)(Me.LoadDataKonfig(enumDKLoadType.FullLoad.GetDKLoadInput(Nothing)))
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            ' The error is logged and then rethrown unchanged. The Finally block still releases
            ' the holder.
            Throw
        Finally
            _sql_holder.ReleaseObjects()
        End Try

        Return Output_Retval
    End Function

    ''' <summary>
    ''' Reads a property's value from the record. For an indexed property, each index parameter is
    ''' filled with its declared default value. Example: a property declared with one optional index
    ''' defaulting to 0 is read as if called with index 0.
    ''' </summary>
    Protected Friend Shared Function GetValueFromPropertyInfo(singleDK As clsDataKonfig, PropInfo As Reflection.PropertyInfo) As Object
        Dim VALUE As Object = Nothing
        Dim getindexparameters = PropInfo.GetIndexParameters()
        If getindexparameters IsNot Nothing AndAlso getindexparameters.Length > 0 Then
            Dim indexArray(getindexparameters.Length - 1) As Object
            For param = 0 To getindexparameters.Length - 1
                indexArray(param) = getindexparameters(param).DefaultValue
            Next
            VALUE = PropInfo.GetValue(singleDK, indexArray)
        Else
            VALUE = PropInfo.GetValue(singleDK)
        End If
        Return VALUE
    End Function

    ''' <summary>
    ''' Maps the requested detail level to one of the static column lists. An unknown value is
    ''' logged and Nothing is returned, and insert, update and upsert then write nothing.
    ''' </summary>
    Protected Friend Function GetListToUseByEnum(input As DBDKWriteDataInformation) As List(Of TDataKonfigColumnInfo)
        Dim listToUse As List(Of TDataKonfigColumnInfo) = Nothing
        Select Case input
            Case DBDKWriteDataInformation.full
                listToUse = clsDKWritePropertyInformation.FullPropertyInfo
            Case DBDKWriteDataInformation.onlyLastValueAndDate
                listToUse = clsDKWritePropertyInformation.OnlyLastValueAndDatePropertyInfo
            Case DBDKWriteDataInformation.withoutLastValueAndDate
                listToUse = clsDKWritePropertyInformation.WithoutLastValueAndDatePropertyInfo
            Case DBDKWriteDataInformation.onlyMinimalInfo
                listToUse = clsDKWritePropertyInformation.MinimalPropertyInfo
            Case Else
                LogError(New Exception($"Unknown Write Information in {NameOf(WriteDataKonfigs)}"), True, False)
        End Select
        Return listToUse
    End Function

    ''' <summary>
    ''' The statement text is rebuilt for each record, because each record's WHERE values differ.
    ''' Parameters are cleared first so that values from the previous record do not carry over.
    ''' </summary>
    Protected Overridable Function WriteDataKonfigs_Action_Update(input As clsDKWriteInput, dks As List(Of clsDataKonfig), ByVal _sql_holder As clsDBCommandHolder, singleOperation As DBOperationsWriting, currentResult As clsDKWriteOutput_SingleResult) As clsDBCommandHolder
        Dim SQL_Text As New Text.StringBuilder
        For Each singleDK In dks
            SQL_Text.Clear()
            _sql_holder.Command.Parameters.Clear()
            SQL_Text.Append("UPDATE TDATAKONFIG SET ")
            Dim listToUse As List(Of TDataKonfigColumnInfo) = Nothing
            listToUse = GetListToUseByEnum(input.DataInformationUpdate)
            If listToUse IsNot Nothing Then
                ' Each column becomes "NAME=@NAME". Example: columns A and B give "A=@A, B=@B".
                SQL_Text.Append(String.Format("{0}", String.Join(", ", listToUse.Select(Function(x) $"{x.DBName}=" & "@" & x.DBName))))
                Dim WherePreString As String = ""
                Dim WhereParams As New List(Of Data.Common.DbParameter)
                Dim ExThrown As Boolean = False
                ' The IdfU prefix keeps WHERE parameter names apart from the SET parameters, which
                ' use the bare column names.
                If GenerateWhereString(input.IdentifierInformationUpdate, singleDK, "IdfU", WherePreString, WhereParams, ExThrown) = True Then
                    If ExThrown = False Then
                        SQL_Text.Append(WherePreString)
                        _sql_holder.Command.Parameters.AddRange(WhereParams.ToArray)
                    End If
                End If
                ' A record with no WHERE clause is skipped, whether it had no identifiers or the
                ' builder failed. Without this, the UPDATE would hit every row.
                If String.IsNullOrEmpty(WherePreString) Then
                    Continue For
                End If
                If String.IsNullOrEmpty(input.ReturningFieldUpdate) = False Then
                    ' RETURNING has to follow the WHERE clause, so it is appended only after that
                    ' clause.
                    SQL_Text.Append(" RETURNING " & input.ReturningFieldUpdate)
                End If
                _sql_holder.Command.CommandText = SQL_Text.ToString
                For Each column In listToUse
                    Dim sqlValue As Object = GetValueFromPropertyInfo(singleDK, column.MPropertyInfo)
                    If column.AdditionalAction IsNot Nothing Then
                        ' Runs the column's extra action on the value that was read, before that
                        ' value is bound.
                        column.AdditionalAction.Invoke(sqlValue)
                    End If
                    _sql_holder.Command.Parameters.Add(GetDBParameter(column.DBName, sqlValue))
                Next
                Dim singleResult = New clsDKWriteOutput_SingleResult_ReturningValue With {
                    .DK = singleDK
                }
                If String.IsNullOrEmpty(input.ReturningFieldUpdate) Then
                    ' Without a returning field, the stored result is the affected-row count. With
                    ' one, it is the scalar from ExecuteScalar.
                    singleResult.ReturningValue = _sql_holder.Command.ExecuteNonQuery()
                Else
                    singleResult.ReturningValue = _sql_holder.Command.ExecuteScalar()
                End If
                currentResult.ReturningValues.Add(singleResult)
                ' The blob write follows each record's own statement, using the same detail level
                ' as the update.
                WriteDataKonfigs_Blob(singleDK, input.DataInformationUpdate, singleOperation)
            End If
        Next
        Return _sql_holder
    End Function

    ''' <summary>
    ''' One statement text serves every record, because only the parameter values change. The text
    ''' is built once, and the parameters are cleared for each record.
    ''' </summary>
    Protected Overridable Function WriteDataKonfigs_Action_Upsert(input As clsDKWriteInput, dks As List(Of clsDataKonfig), ByVal _sql_holder As clsDBCommandHolder, singleOperation As DBOperationsWriting, currentResult As clsDKWriteOutput_SingleResult) As clsDBCommandHolder
        Dim SQL_Text As New Text.StringBuilder
        SQL_Text.Clear()
        SQL_Text.Append("UPDATE OR INSERT INTO TDATAKONFIG ")
        Dim listToUse As List(Of TDataKonfigColumnInfo) = Nothing
        listToUse = GetListToUseByEnum(input.DataInformationUpsert)
        If listToUse IsNot Nothing Then
            SQL_Text.Append($"({String.Join(",", listToUse.Select(Function(x) x.DBName))}) VALUES ({String.Join(",", listToUse.Select(Function(x) "@" & x.DBName))})")
            ' The MATCHING clause needs at least one identifier. Without one, the error is logged
            ' and no record is written.
            If input.IdentifierInformationUpsert IsNot Nothing AndAlso input.IdentifierInformationUpsert.Identifiers IsNot Nothing AndAlso input.IdentifierInformationUpsert.Identifiers.Count > 0 Then
                SQL_Text.Append(" MATCHING ")
                ' Only the identifier column names (Item1) are used here. The Item2 values are
                ' ignored, and matching relies on the values bound for the column list.
                SQL_Text.Append($"({String.Join(",", input.IdentifierInformationUpsert.Identifiers.Select(Function(x) x.Item1))})")
                If String.IsNullOrEmpty(input.ReturningFieldUpsert) = False Then
                    SQL_Text.Append(" RETURNING " & input.ReturningFieldUpsert)
                End If
                _sql_holder.Command.CommandText = SQL_Text.ToString
                For Each singleDK In dks
                    _sql_holder.Command.Parameters.Clear()
                    For Each column In listToUse
                        Dim sqlValue As Object = GetValueFromPropertyInfo(singleDK, column.MPropertyInfo)
                        If column.AdditionalAction IsNot Nothing Then
                            column.AdditionalAction.Invoke(sqlValue)
                        End If
                        _sql_holder.Command.Parameters.Add(GetDBParameter(column.DBName, sqlValue))
                    Next
                    Dim singleResult = New clsDKWriteOutput_SingleResult_ReturningValue With {
                        .DK = singleDK
                    }
                    If String.IsNullOrEmpty(input.ReturningFieldUpsert) Then
                        ' The result is the affected-row count when no returning field is set, and
                        ' otherwise the scalar from ExecuteScalar.
                        singleResult.ReturningValue = _sql_holder.Command.ExecuteNonQuery()
                    Else
                        singleResult.ReturningValue = _sql_holder.Command.ExecuteScalar()
                    End If
                    currentResult.ReturningValues.Add(singleResult)
                    WriteDataKonfigs_Blob(singleDK, input.DataInformationUpsert, singleOperation)
                Next
            Else
                LogError(New Exception($"No identifier for upsert in {NameOf(WriteDataKonfigs)}"), True, False)
            End If
        End If
        Return _sql_holder
    End Function

    ''' <summary>
    ''' Same shape as the upsert but without MATCHING. The statement is built once and executed per
    ''' record with fresh parameters.
    ''' </summary>
    Protected Overridable Function WriteDataKonfigs_Action_Insert(input As clsDKWriteInput, dks As List(Of clsDataKonfig), ByVal _sql_holder As clsDBCommandHolder, singleOperation As DBOperationsWriting, currentResult As clsDKWriteOutput_SingleResult) As clsDBCommandHolder
        Dim SQL_Text As New Text.StringBuilder
        SQL_Text.Clear()
        SQL_Text.Append("INSERT INTO TDATAKONFIG ")
        Dim listToUse As List(Of TDataKonfigColumnInfo) = Nothing
        listToUse = GetListToUseByEnum(input.DataInformationInsert)
        If listToUse IsNot Nothing Then
            SQL_Text.Append($"({String.Join(",", listToUse.Select(Function(x) x.DBName))}) VALUES ({String.Join(",", listToUse.Select(Function(x) "@" & x.DBName))})")
            If String.IsNullOrEmpty(input.ReturningFieldInsert) = False Then
                SQL_Text.Append(" RETURNING " & input.ReturningFieldInsert)
            End If
            ' The text is fixed before the loop, and only the parameters are replaced for each
            ' record.
            _sql_holder.Command.CommandText = SQL_Text.ToString
            For Each singleDK In dks
                _sql_holder.Command.Parameters.Clear()
                For Each column In listToUse
                    Dim sqlValue As Object = GetValueFromPropertyInfo(singleDK, column.MPropertyInfo)
                    If column.AdditionalAction IsNot Nothing Then
                        column.AdditionalAction.Invoke(sqlValue)
                    End If
                    _sql_holder.Command.Parameters.Add(GetDBParameter(column.DBName, sqlValue))
                Next
                Dim singleResult = New clsDKWriteOutput_SingleResult_ReturningValue With {
                    .DK = singleDK
                }
                If String.IsNullOrEmpty(input.ReturningFieldInsert) Then
                    singleResult.ReturningValue = _sql_holder.Command.ExecuteNonQuery()
                Else
                    singleResult.ReturningValue = _sql_holder.Command.ExecuteScalar()
                End If
                ' Each inserted record is reported with its row count or returned field, and its
                ' blob is written right after it.
                currentResult.ReturningValues.Add(singleResult)
                WriteDataKonfigs_Blob(singleDK, input.DataInformationInsert, singleOperation)
            Next
        End If
        Return _sql_holder
    End Function

    ''' <summary>
    ''' Deletes one record at a time, each with its own WHERE clause built with the IdfD prefix.
    ''' </summary>
    Protected Overridable Function WriteDataKonfigs_Action_Delete(input As clsDKWriteInput, dks As List(Of clsDataKonfig), ByVal _sql_holder As clsDBCommandHolder, singleOperation As DBOperationsWriting, currentResult As clsDKWriteOutput_SingleResult) As clsDBCommandHolder
        Dim SQL_Text As New Text.StringBuilder
        For Each singleDK In dks
            SQL_Text.Clear()
            _sql_holder.Command.Parameters.Clear()
            SQL_Text.Append("DELETE FROM TDATAKONFIG")
            Dim WherePreString As String = ""
            Dim WhereParams As New List(Of Data.Common.DbParameter)
            Dim ExThrown As Boolean = False
            If GenerateWhereString(input.IdentifierInformationDelete, singleDK, "IdfD", WherePreString, WhereParams, ExThrown) = True Then
                If ExThrown = False Then
                    SQL_Text.Append(WherePreString)
                    _sql_holder.Command.Parameters.AddRange(WhereParams.ToArray)
                End If
            End If
            If String.IsNullOrEmpty(input.ReturningFieldDelete) = False Then
                SQL_Text.Append(" RETURNING " & input.ReturningFieldDelete)
            End If
            _sql_holder.Command.CommandText = SQL_Text.ToString
            'If the where-string was not appended delete failed
            If _sql_holder.Command.CommandText.Contains("WHERE") = False Then
                Return Nothing
            End If
            Dim singleResult = New clsDKWriteOutput_SingleResult_ReturningValue With {
                .DK = singleDK
            }
            If String.IsNullOrEmpty(input.ReturningFieldDelete) Then
                singleResult.ReturningValue = _sql_holder.Command.ExecuteNonQuery()
            Else
                singleResult.ReturningValue = _sql_holder.Command.ExecuteScalar()
            End If
            currentResult.ReturningValues.Add(singleResult)
            ' Full detail is passed so that the blob method's detail-level check lets the delete
            ' through.
            WriteDataKonfigs_Blob(singleDK, DBDKWriteDataInformation.full, singleOperation) 'For Delete Full is required...
        Next
        Return _sql_holder
    End Function

    ''' <summary>
    ''' Writes blob data only for records whose valuetyp is _nix, or for a null record during
    ''' delete. It also requires detail level full or onlyLastValueAndDate. Every other case returns
    ''' 0 at once.
    ''' </summary>
    Protected Overridable Function WriteDataKonfigs_Blob(dk As clsDataKonfig, DataInformation As DBDKWriteDataInformation, DBOperation As DBOperationsWriting) As Integer
        Dim Retval As Integer = 0
        Dim _sql_holder As clsDBCommandHolder = Nothing
        Try
            ' A null record is accepted only for delete. Any other operation on a null record
            ' returns 0.
            If dk Is Nothing AndAlso DBOperation <> DBOperationsWriting.Delete Then 'Delete can succeed with "deleting" a null object
                Return 0
            End If
            If dk IsNot Nothing AndAlso dk.valuetyp <> clsDataKonfig.DataKonfigTyp._nix Then
                Return 0
            End If
            If DataInformation <> DBDKWriteDataInformation.full AndAlso DataInformation <> DBDKWriteDataInformation.onlyLastValueAndDate Then
                Return 0
            End If

            ' A separate holder is used, with all three release flags set. The caller's shared
            ' command and its parameters are left untouched.
            _sql_holder = GenerateSQLHolder(Nothing, Nothing, Nothing, True, True, True, DBConnectionType.Config)
            WriteDataKonfigs_BlobSetCommandText(dk, DBOperation, _sql_holder)
        Catch ex As Exception
            ' Errors are logged but not rethrown, so a blob failure does not stop the main write
            ' loop.
            LogError(ex, True, False)
        Finally
            If _sql_holder IsNot Nothing Then
                _sql_holder.ReleaseObjects()
            End If
        End Try

        Return Retval
    End Function

    Protected Function GenerateWhereString(input As clsDBIdentifierInformation, dk As clsDataKonfig, paramPreName As String, ByRef Out_Retval As String, ByRef Out_Params As List(Of Data.Common.DbParameter), ByRef Out_ExThrown As Boolean) As Boolean
        Dim Retval As Boolean = False
        Out_ExThrown = False
        Try
            Dim WherePart As New Text.StringBuilder

            If input IsNot Nothing AndAlso input.Identifiers IsNot Nothing AndAlso input.Identifiers.Count > 0 Then
                WherePart.Append(" WHERE ")
                Dim IsFirst As Boolean = True
                ' The doubled braces keep {0} as a placeholder. Example: prefix IdfU gives
                ' "@IdfU{0}".
                Dim paramIDFString As String = $"@{paramPreName}{{0}}"
                Dim WhereString As String = "{0}=" & paramIDFString & "{1}"
                Dim WhereParamPostFixCounter As Integer = 0
                For Each singleElement In input.Identifiers
                    If IsFirst = True Then
                        ' Example: identifier ID with counter 0 and prefix IdfU produces
                        ' "ID=@IdfUID0". A second identifier NAME becomes "NAME=@IdfUNAME1", after
                        ' the connector's ToString text.
                        WherePart.AppendFormat(WhereString, singleElement.Item1, WhereParamPostFixCounter)
                        IsFirst = False
                    Else
                        WherePart.AppendFormat(" " & input.IdentifiersConnector.ToString & " " & WhereString, singleElement.Item1, WhereParamPostFixCounter)
                    End If
                    Dim Paramvalue As Object = singleElement.Item2
                    ' An Item2 that is a PropertyInfo is read from the record. Any other Item2 is
                    ' bound as a literal value.
                    If TypeOf singleElement.Item2 Is Reflection.PropertyInfo Then
                        Dim propInfo As Reflection.PropertyInfo = CType(singleElement.Item2, Reflection.PropertyInfo)
                        Paramvalue = propInfo.GetValue(dk)
                    End If
                    ' This name is formatted the same way as the placeholder above, so "@IdfUID0"
                    ' in the SQL finds this parameter.
                    Out_Params.Add(GetDBParameter(String.Format(paramIDFString & "{1}", singleElement.Item1, WhereParamPostFixCounter), Paramvalue))
                    WhereParamPostFixCounter += 1
                Next
            End If

            Out_Retval = WherePart.ToString
            Retval = True
        Catch ex As Exception
            ' On failure, Out_Retval keeps the caller's initial value and Out_Params may be partly
            ' filled. Callers check Out_ExThrown and then ignore both.
            LogError(ex, True, False)
            Retval = False
            Out_ExThrown = True
        End Try
        Return Retval
    End Function

    ''' <summary>
    ''' Stores the current local time as text, formatted by CStr in the current culture, under the
    ''' system entry LastDataBaseUpdate.
    ''' </summary>
    Public Function UpdateLastDatabaseUpdateDate(Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer Implements IDBHandlerXNSystem.UpdateLastDatabaseUpdateDate
        Dim Retval As Integer = 0
        Dim tmpXNSys As New clsXNSystem With {
            .BEZ = "LastDataBaseUpdate",
            .WERTTEXT = CStr(DateTime.Now)
        }
        Retval = schreibeXNSystem(tmpXNSys, ConnType)
        ' A result of 1 (one row written) becomes 0. Any other value is returned unchanged, so a
        ' write result of 0 also comes back as 0.
        If Retval = 1 Then
            Retval = 0 'Since we wrote a single item the function should return 0 in case of success
        End If
        Return Retval
    End Function

End Class
