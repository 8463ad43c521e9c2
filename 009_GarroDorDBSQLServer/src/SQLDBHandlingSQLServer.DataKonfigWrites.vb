' Writes data-configuration records to SQL Server, both as batch insert, update and delete over a
' list of items and as single value writes. The batch overrides build one parameterized statement
' from the column list selected by an enum, run it once per item on the shared command holder,
' record each item's row count or OUTPUT value in currentResult, and then call the blob step for
' that item. DbDkWrite picks a routine by write type, which then picks one by value type. XAML
' values go to TDataKonfig/TDataKonfigBlob on the config connection, and other values go to
' TDataKonfig plus a type-specific history table on the history connection. The single-value
' routines return affected-row sums, 0 for a mismatched or unhandled type, and -99 after an
' exception, which is logged only when GenerateExOutput is set.
Imports System.Data.Common
Imports SIMON
Imports SiMon_Classes

Partial Public Class SQLDBHandlingSQLServer
	Inherits SQLDBHandlingBase

	Protected Overrides Function WriteDataKonfigs_Action_Insert(input As clsDKWriteInput, dks As List(Of clsDataKonfig), _sql_holder As clsDBCommandHolder, singleOperation As DBOperationsWriting, currentResult As clsDKWriteOutput_SingleResult) As clsDBCommandHolder
		Dim sb As New Text.StringBuilder
		sb.Clear()
		sb.Append("INSERT INTO TDATAKONFIG ")
		Dim lToBeManaged As List(Of TDataKonfigColumnInfo) = Nothing

		lToBeManaged = GetListToUseByEnum(input.DataInformationInsert)

		If lToBeManaged IsNot Nothing Then

			sb.Append(String.Format("({0})", String.Join(",", lToBeManaged.Select(Function(x) x.DBName))))
			If Not String.IsNullOrEmpty(input.ReturningFieldInsert) Then
				' SQL Server requires the OUTPUT clause between the column list and VALUES, so
				' this must be appended before the VALUES part.
				sb.Append(" OUTPUT INSERTED." & input.ReturningFieldInsert)
			End If
			sb.Append(String.Format(" VALUES ({0})", String.Join(",", lToBeManaged.Select(Function(x) "@" & x.DBName))))

			_sql_holder.Command.CommandText = sb.ToString

			For Each dk As clsDataKonfig In dks
				' The same parameter names are reused for every item, so the previous item's
				' parameters must go first or Add would create duplicates.
				_sql_holder.Command.Parameters.Clear()

				For Each info As TDataKonfigColumnInfo In lToBeManaged
					Dim value As Object = GetValueFromPropertyInfo(dk, info.MPropertyInfo)

					' The hook runs on each read value before it is bound, so anything it does to
					' the value takes effect before the parameter is created.
					If info.AdditionalAction IsNot Nothing Then
						info.AdditionalAction.Invoke(value)
					End If

					_sql_holder.Command.Parameters.Add(GetDBParameter(info.DBName, value))
				Next

				Dim newSingleResult As New clsDKWriteOutput_SingleResult_ReturningValue
				newSingleResult.DK = dk
				' Without a returning field, ReturningValue holds the affected-row count. With
				' one, it holds the first column of the first row, which is the OUTPUT value.
				If String.IsNullOrEmpty(input.ReturningFieldInsert) Then
					newSingleResult.ReturningValue = _sql_holder.Command.ExecuteNonQuery
				Else
					newSingleResult.ReturningValue = _sql_holder.Command.ExecuteScalar
				End If
				currentResult.ReturningValues.Add(newSingleResult)

				' The blob step runs after the main row has been written for this item, with the
				' same column selection as the insert.
				Me.WriteDataKonfigs_Blob(dk, input.DataInformationInsert, singleOperation)
			Next
		End If

		Return _sql_holder
	End Function

	Protected Overrides Function WriteDataKonfigs_Action_Update(input As clsDKWriteInput, dks As List(Of clsDataKonfig), _sql_holder As clsDBCommandHolder, singleOperation As DBOperationsWriting, currentResult As clsDKWriteOutput_SingleResult) As clsDBCommandHolder
		Dim sb As New Text.StringBuilder

		For Each dk As clsDataKonfig In dks
			sb.Clear()
			' Clearing happens before the WHERE parameters are added, so identifier and column
			' parameters of one item end up together and nothing carries over from the last item.
			_sql_holder.Command.Parameters.Clear()
			sb.Append("UPDATE TDATAKONFIG SET ")

			Dim lToBeManaged As List(Of TDataKonfigColumnInfo) = Nothing

			lToBeManaged = GetListToUseByEnum(input.DataInformationUpdate)

			If lToBeManaged IsNot Nothing Then
				sb.Append(String.Format("{0}", String.Join(", ", lToBeManaged.Select(Function(x) x.DBName & "=@" & x.DBName))))
				If Not String.IsNullOrEmpty(input.ReturningFieldUpdate) Then
					sb.Append(" OUTPUT INSERTED." & input.ReturningFieldUpdate)
				End If

				'Hier mit einer WHERE-Clause erweitern für das Updaten bereits existierender Werte.

				Dim _where As String = ""
				Dim _params As New List(Of DbParameter)
				Dim _MissingWhereValue As Boolean = False
				' The WHERE clause and its parameters are added only when generation succeeded and
				' gave a clause. Otherwise the item is skipped, so no update runs without WHERE.
				If Me.GenerateWhereString(input.IdentifierInformationUpdate, dk, "IdfU", _where, _params, _MissingWhereValue) Then

					If (Not _MissingWhereValue) AndAlso _where <> "" Then
						sb.Append(_where)
						' WHERE parameters go on the command before the column parameters further
						' down. Both sets are bound to one statement, so their names must not
						' collide.
						_sql_holder.Command.Parameters.AddRange(_params.ToArray)
					Else
						' An item that is skipped here adds no entry to
						' currentResult.ReturningValues, so the number of results can be smaller
						' than dks.Count.
						Continue For
					End If

				Else
					Continue For
				End If

				' The text is assigned only after the WHERE clause was accepted, so a skipped item
				' never executes a statement.
				_sql_holder.Command.CommandText = sb.ToString

				For Each info As TDataKonfigColumnInfo In lToBeManaged
					Dim value As Object = GetValueFromPropertyInfo(dk, info.MPropertyInfo)

					If info.AdditionalAction IsNot Nothing Then
						info.AdditionalAction.Invoke(value)
					End If

					_sql_holder.Command.Parameters.Add(GetDBParameter(info.DBName, value))
				Next

				Dim newSingleResult As New clsDKWriteOutput_SingleResult_ReturningValue
				newSingleResult.DK = dk
				' As in insert, the result is a row count without a returning field and the OUTPUT
				' INSERTED value with one.
				If String.IsNullOrEmpty(input.ReturningFieldUpdate) Then
					newSingleResult.ReturningValue = _sql_holder.Command.ExecuteNonQuery
				Else
					newSingleResult.ReturningValue = _sql_holder.Command.ExecuteScalar
				End If
				currentResult.ReturningValues.Add(newSingleResult)

				Me.WriteDataKonfigs_Blob(dk, input.DataInformationUpdate, singleOperation)
			End If
		Next

		Return _sql_holder
	End Function

	''' <summary>
	''' Deletes each item by its identifier WHERE clause and follows the same skip rules as update,
	''' so items without a usable clause delete nothing and add no result. Only identifier
	''' parameters are bound, because no column list is involved.
	''' </summary>
	Protected Overrides Function WriteDataKonfigs_Action_Delete(input As clsDKWriteInput, dks As List(Of clsDataKonfig), _sql_holder As clsDBCommandHolder, singleOperation As DBOperationsWriting, currentResult As clsDKWriteOutput_SingleResult) As clsDBCommandHolder
		Dim sb As New Text.StringBuilder

		For Each dk As clsDataKonfig In dks
			sb.Clear()
			_sql_holder.Command.Parameters.Clear()
			sb.Append("DELETE FROM TDATAKONFIG")
			If Not String.IsNullOrEmpty(input.ReturningFieldDelete) Then
				sb.Append(" OUTPUT DELETED." & input.ReturningFieldDelete)
			End If 'Else: Auslassen, da sonst ExecuteScalar wirklich null zurückgibt und somit eine Fehlermeldung suggeriert!

			Dim _where As String = ""
			Dim _params As New List(Of DbParameter)
			Dim _MissingWhereValue As Boolean = False
			' Delete passes "IdfD" where update passes "IdfU"; the identifier selection comes from
			' IdentifierInformationDelete.
			If Me.GenerateWhereString(input.IdentifierInformationDelete, dk, "IdfD", _where, _params, _MissingWhereValue) Then

				If (Not _MissingWhereValue) AndAlso _where <> "" Then
					sb.Append(_where)
					_sql_holder.Command.Parameters.AddRange(_params.ToArray)
				Else
					Continue For
				End If

			Else
				Continue For
			End If

			_sql_holder.Command.CommandText = sb.ToString

			Dim newSingleResult As New clsDKWriteOutput_SingleResult_ReturningValue
			newSingleResult.DK = dk
			' With a returning field, ExecuteScalar gives the OUTPUT DELETED value of the first
			' removed row.
			If String.IsNullOrEmpty(input.ReturningFieldDelete) Then
				newSingleResult.ReturningValue = _sql_holder.Command.ExecuteNonQuery
			Else
				newSingleResult.ReturningValue = _sql_holder.Command.ExecuteScalar
			End If
			currentResult.ReturningValues.Add(newSingleResult)

			' Delete passes unknown, so the blob step receives no column selection.
			Me.WriteDataKonfigs_Blob(dk, SIMON.DBDKWriteDataInformation.unknown, singleOperation)
		Next

		Return _sql_holder
	End Function


	''' <summary>
	''' Entry point for one value write. It returns the chosen routine's count, 0 for a write type
	''' not listed, and -99 when an exception escapes. Exceptions thrown before a routine's own Try
	''' block, such as a failed DirectCast of a connection, also end up in this Catch.
	''' </summary>
	Public Overrides Function DbDkWrite(ByVal myItem As DbDkWriteArgs, ByVal connConfig As DbConnection, ByVal connHistory As DbConnection, ByRef GenerateExOutput As Boolean) As Integer

		Try
			Select Case myItem.myType
				Case DbDkWriteType.doLastValue
					' Last-value writes are keyed by sName and pass only the config connection.
					Return schreibeDataKonfigLastValueBySName(myItem.MyDK.sName, myItem.Wert, myItem.Datum, connConfig, GenerateExOutput)
				Case DbDkWriteType.pwritewerte
					Return DbDkWritePWriteWerte(myItem, connConfig, connHistory, GenerateExOutput)
				Case DbDkWriteType.pwritewerteWOL
					Return DbDkWritePWriteWerteWOL(myItem, connConfig, connHistory, GenerateExOutput)
				Case DbDkWriteType.revisionsave
					Return DbDkWriteRevisionSafe(myItem, connConfig, connHistory, GenerateExOutput)
				Case DbDkWriteType.revisionsaveWOL
					Return DbDkWriteRevisionSafeWOL(myItem, connConfig, connHistory, GenerateExOutput)
			End Select

			Return 0
		Catch ex As Exception
			If GenerateExOutput Then LogExOutputFromDBStackExecute(ex, myItem.MyDK.sName, myItem.Wert, myItem.Datum, myItem.myType)
			Return -99
		End Try

	End Function

#Region "Write Types"

	''' <summary>
	''' Routes by value type: XAML values use the blob table and every other type uses a typed
	''' column plus history.
	''' </summary>
	Friend Function DbDkWritePWriteWerte(ByVal myItem As DbDkWriteArgs, ByVal connConfig As DbConnection, ByVal connHistory As DbConnection, ByRef GenerateExOutput As Boolean) As Integer

		Select Case myItem.MyDK.valuetyp

			Case clsDataKonfig.DataKonfigTyp._XAML
				Return DbDkWritePWriteWerteForXamlType(myItem, connConfig, connHistory, GenerateExOutput)

			Case Else
				Return DbDkWritePWriteWerteForRegularTypes(myItem, connConfig, connHistory, GenerateExOutput)

		End Select
	End Function

	''' <summary>
	''' Stamps lastvalueupdate on the TDataKonfig row with this sname, then upserts the value into
	''' TDataKonfigBlob by sname, both on the config connection. No history table is written. A
	''' normal run returns 1+1=2; if TDataKonfig has no row for the sname, it returns 0+1=1.
	''' </summary>
	Friend Function DbDkWritePWriteWerteForXamlType(ByVal myItem As DbDkWriteArgs, ByVal connConfig As DbConnection, ByVal connHistory As DbConnection, ByRef GenerateExOutput As Boolean) As Integer
		' Each typed routine re-checks the type, so a direct call with the wrong type returns 0
		' without touching the database.
		If myItem.MyDK.valuetyp <> clsDataKonfig.DataKonfigTyp._XAML Then Return 0

		Dim objCommand As New SqlClient.SqlCommand
		Dim sconFullConnStringConfig As SqlClient.SqlConnection = DirectCast(connConfig, SqlClient.SqlConnection)
		Dim iReturnValue As Integer = 0

		Try

			objCommand.Connection = sconFullConnStringConfig
			objCommand.CommandText = "UPDATE TDataKonfig set lastvalueupdate=@Datum WHERE sname=@refsname"
			objCommand.Parameters.AddWithValue("@refsname", myItem.MyDK.sName)
			objCommand.Parameters.AddWithValue("@Datum", myItem.Datum)
			iReturnValue += objCommand.ExecuteNonQuery

			' The blob statement reuses @refsname and adds @wert, so the old parameters are
			' cleared before both are added again.
			objCommand.Parameters.Clear()

			objCommand.Connection = sconFullConnStringConfig
			objCommand.CommandText = "UPDATE TDataKonfigBlob set lastvalue=@wert where sname=@refsname"
			objCommand.Parameters.AddWithValue("@refsname", myItem.MyDK.sName)
			objCommand.Parameters.AddWithValue("@wert", myItem.Wert)
			Dim tempReturn As Integer = objCommand.ExecuteNonQuery
			' Zero updated rows means the blob row does not exist yet, so the same parameters are
			' used to insert it.
			If tempReturn = 0 Then
				objCommand.CommandText = "INSERT INTO TDataKonfigBlob (sname, lastvalue) values (@refsname,@wert)"
				tempReturn = objCommand.ExecuteNonQuery
			End If
			iReturnValue += tempReturn

			Return iReturnValue

		Catch ex As Exception
			If GenerateExOutput Then LogExOutputFromDBStackExecute(ex, myItem.MyDK.sName, myItem.Wert, myItem.Datum, myItem.myType)
			Return -99
		Finally
			' Nothing is passed for the connection and the reader, so only the command is released
			' and the caller's connection is not handed to the release routine.
			Dim scon As SqlClient.SqlConnection = Nothing
			Dim sr As SqlClient.SqlDataReader = Nothing
			ReleaseSQLObjects(scon, objCommand, sr)
		End Try

	End Function

	''' <summary>
	''' Writes the value into the type-specific column and lastvalueupdate of the TDataKonfig row
	''' with this ID, then upserts the history row for refID and Datum in that type's history table.
	''' Usually returns 1+1=2.
	''' </summary>
	Friend Function DbDkWritePWriteWerteForRegularTypes(ByVal myItem As DbDkWriteArgs, ByVal connConfig As DbConnection, ByVal connHistory As DbConnection, ByRef GenerateExOutput As Boolean) As Integer
		If myItem.MyDK.valuetyp = clsDataKonfig.DataKonfigTyp._XAML Then Return 0

		Dim objCommand As New SqlClient.SqlCommand
		Dim sconFullConnStringHistory As SqlClient.SqlConnection = DirectCast(connHistory, SqlClient.SqlConnection)
		Dim sconFullConnStringConfig As SqlClient.SqlConnection = DirectCast(connConfig, SqlClient.SqlConnection)
		Dim iReturnValue As Integer = 0

		Try

			objCommand.Connection = sconFullConnStringConfig
			objCommand.CommandText = String.Format("UPDATE TDataKonfig set {0}=@Wert,lastvalueupdate=@Datum WHERE ID=@refID", GetDKDBFieldNameByType(myItem.MyDK.valuetyp))
			objCommand.Parameters.AddWithValue("@refID", myItem.MyDK.ID)
			objCommand.Parameters.AddWithValue("@Wert", myItem.Wert)
			objCommand.Parameters.AddWithValue("@Datum", myItem.Datum)
			iReturnValue += objCommand.ExecuteNonQuery

			objCommand.Parameters.Clear()

			' The same command object is switched to the history connection; the first update has
			' already run on the config connection.
			objCommand.Connection = sconFullConnStringHistory
			objCommand.CommandText = String.Format("UPDATE {0} set Wert=@Wert where refID=@refID and Datum=@Datum", TableNames.GetHistoryDBNameByType(myItem.MyDK.valuetyp))
			objCommand.Parameters.AddWithValue("@refID", myItem.MyDK.ID)
			objCommand.Parameters.AddWithValue("@Wert", myItem.Wert)
			objCommand.Parameters.AddWithValue("@Datum", myItem.Datum)
			Dim tempReturn As Integer = objCommand.ExecuteNonQuery
			' A history row with this exact refID and Datum gets its Wert overwritten. Only when
			' none matched is a new row inserted.
			If tempReturn = 0 Then
				objCommand.CommandText = String.Format("INSERT INTO {0} (refID,Wert,Datum) VALUES (@refID,@Wert,@Datum)", TableNames.GetHistoryDBNameByType(myItem.MyDK.valuetyp))
				tempReturn = objCommand.ExecuteNonQuery
			End If
			iReturnValue += tempReturn

			Return iReturnValue

		Catch ex As Exception
			If GenerateExOutput Then LogExOutputFromDBStackExecute(ex, myItem.MyDK.sName, myItem.Wert, myItem.Datum, myItem.myType)
			Return -99
		Finally
			ReleaseSQLObject(objCommand)
		End Try

	End Function

	''' <summary>
	''' Same routing as pwritewerte, but the routines it reaches leave TDataKonfig untouched.
	''' </summary>
	Friend Function DbDkWritePWriteWerteWOL(ByVal myItem As DbDkWriteArgs, ByVal connConfig As DbConnection, ByVal connHistory As DbConnection, ByRef GenerateExOutput As Boolean) As Integer

		Select Case myItem.MyDK.valuetyp

			Case clsDataKonfig.DataKonfigTyp._XAML
				Return DbDkWritePWriteWerteWOLForXAMLType(myItem, connConfig, connHistory, GenerateExOutput)

			Case Else
				Return DbDkWritePWriteWerteWOLForRegularTypes(myItem, connConfig, connHistory, GenerateExOutput)

		End Select

	End Function

	''' <summary>
	''' Only upserts the blob row by sname, without updating lastvalueupdate. The result is the row
	''' count of the update, or of the insert when the update matched nothing.
	''' </summary>
	Friend Function DbDkWritePWriteWerteWOLForXAMLType(ByVal myItem As DbDkWriteArgs, ByVal connConfig As DbConnection, ByVal connHistory As DbConnection, ByRef GenerateExOutput As Boolean) As Integer
		If myItem.MyDK.valuetyp <> clsDataKonfig.DataKonfigTyp._XAML Then Return 0

		Dim iReturnValue As Integer = 0
		Dim objCommand As New SqlClient.SqlCommand
		Dim sconFullConnString As SqlClient.SqlConnection = Nothing

		Try
			sconFullConnString = DirectCast(connConfig, SqlClient.SqlConnection)

			objCommand.Connection = sconFullConnString
			objCommand.CommandText = "UPDATE TDataKonfigBlob set lastvalue=@Wert where sname=@refsname"
			objCommand.Parameters.AddWithValue("@refsname", myItem.MyDK.sName)
			objCommand.Parameters.AddWithValue("@Wert", myItem.Wert)
			iReturnValue = objCommand.ExecuteNonQuery
			If iReturnValue = 0 Then
				objCommand.CommandText = "INSERT INTO TDataKonfigBlob (sname, lastvalue) VALUES (@refsname, @Wert)"
				iReturnValue = objCommand.ExecuteNonQuery
			End If
			Return iReturnValue

		Catch ex As Exception
			If GenerateExOutput Then LogExOutputFromDBStackExecute(ex, myItem.MyDK.sName, myItem.Wert, myItem.Datum, myItem.myType)
			Return -99
		Finally
			ReleaseSQLObject(objCommand)
		End Try

	End Function

	''' <summary>
	''' Only upserts the history row keyed by refID and Datum; the typed column and lastvalueupdate
	''' in TDataKonfig stay as they are.
	''' </summary>
	Friend Function DbDkWritePWriteWerteWOLForRegularTypes(ByVal myItem As DbDkWriteArgs, ByVal connConfig As DbConnection, ByVal connHistory As DbConnection, ByRef GenerateExOutput As Boolean) As Integer
		If myItem.MyDK.valuetyp = clsDataKonfig.DataKonfigTyp._XAML Then Return 0

		Dim iReturnValue As Integer = 0
		Dim objCommand As New SqlClient.SqlCommand
		Dim sconFullConnStringHistory As SqlClient.SqlConnection = Nothing

		Try

			sconFullConnStringHistory = DirectCast(connHistory, SqlClient.SqlConnection)

			objCommand.Connection = sconFullConnStringHistory
			objCommand.CommandText = String.Format("UPDATE {0} set Wert=@Wert where refID=@refID and Datum=@Datum", TableNames.GetHistoryDBNameByType(myItem.MyDK.valuetyp))
			objCommand.Parameters.AddWithValue("@refID", myItem.MyDK.ID)
			objCommand.Parameters.AddWithValue("@Wert", myItem.Wert)
			objCommand.Parameters.AddWithValue("@Datum", myItem.Datum)
			iReturnValue = objCommand.ExecuteNonQuery
			If iReturnValue = 0 Then
				objCommand.CommandText = String.Format("INSERT INTO {0} (refID,Wert,Datum) VALUES (@refID,@Wert,@Datum)", TableNames.GetHistoryDBNameByType(myItem.MyDK.valuetyp))
				iReturnValue = objCommand.ExecuteNonQuery
			End If
			Return iReturnValue

		Catch ex As Exception
			If GenerateExOutput Then LogExOutputFromDBStackExecute(ex, myItem.MyDK.sName, myItem.Wert, myItem.Datum, myItem.myType)
			Return -99
		Finally
			ReleaseSQLObject(objCommand)
		End Try

	End Function

	''' <summary>
	''' Same routing by value type, for writes that must not let an older timestamp replace a newer
	''' last value.
	''' </summary>
	Friend Function DbDkWriteRevisionSafe(ByVal myItem As DbDkWriteArgs, ByVal connConfig As DbConnection, ByVal connHistory As DbConnection, ByRef GenerateExOutput As Boolean) As Integer

		Select Case myItem.MyDK.valuetyp

			Case clsDataKonfig.DataKonfigTyp._XAML
				Return DbDkWriteRevisionSafeForXAMLType(myItem, connConfig, connHistory, GenerateExOutput)

			Case Else
				Return DbDkWriteRevisionSafeForRegularTypes(myItem, connConfig, connHistory, GenerateExOutput)

		End Select
	End Function

	''' <summary>
	''' The config row is stamped only if its stored lastvalueupdate is not later than Datum. With a
	''' stored 10:00, a write dated 09:00 matches 0 rows and returns 0 with the blob unchanged,
	''' while a write dated 10:00 or later proceeds.
	''' </summary>
	Friend Function DbDkWriteRevisionSafeForXAMLType(ByVal myItem As DbDkWriteArgs, ByVal connConfig As DbConnection, ByVal connHistory As DbConnection, ByRef GenerateExOutput As Boolean) As Integer
		If myItem.MyDK.valuetyp <> clsDataKonfig.DataKonfigTyp._XAML Then Return 0

		Dim iReturnValue As Integer = 0

		Dim objCommand As New SqlClient.SqlCommand
		Dim sconFullConnStringConfig As SqlClient.SqlConnection = Nothing


		Try

			sconFullConnStringConfig = DirectCast(connConfig, SqlClient.SqlConnection)

			objCommand.Connection = sconFullConnStringConfig
			objCommand.CommandText = "UPDATE TDataKonfig set lastvalueupdate=@Datum WHERE sname=@refsname AND lastvalueupdate<=@Datum"
			objCommand.Parameters.AddWithValue("@refsname", myItem.MyDK.sName)
			objCommand.Parameters.AddWithValue("@Datum", myItem.Datum)
			iReturnValue = objCommand.ExecuteNonQuery

			' The blob is written only when exactly one config row was stamped, so 0 matches, and
			' also several rows with the same sname, leave it unchanged.
			If iReturnValue = 1 Then
				objCommand.CommandText = "UPDATE TDataKonfigBlob set lastvalue=@wert where sname=@refsname"
				' @refsname and @Datum stay bound from the first statement and @wert is added; the
				' blob statements simply do not reference @Datum.
				objCommand.Parameters.AddWithValue("@wert", myItem.Wert)
				Dim tempReturn As Integer = objCommand.ExecuteNonQuery
				If tempReturn = 0 Then
					objCommand.CommandText = "INSERT INTO TDataKonfigBlob (sname, lastvalue) values (@refsname, @wert)"
					tempReturn = objCommand.ExecuteNonQuery
				End If
				iReturnValue += tempReturn
			End If

			Return iReturnValue

		Catch ex As Exception
			If GenerateExOutput Then LogExOutputFromDBStackExecute(ex, myItem.MyDK.sName, myItem.Wert, myItem.Datum, myItem.myType)
			Return -99
		Finally
			Dim scon As SqlClient.SqlConnection = Nothing
			Dim sr As SqlClient.SqlDataReader = Nothing
			ReleaseSQLObjects(scon, objCommand, sr)
		End Try

	End Function

	''' <summary>
	''' The typed column and lastvalueupdate are updated only when the stored timestamp is not later
	''' than Datum. The history row is inserted whenever none exists for refID and Datum, even if
	''' the config update was rejected, but an existing history row is never overwritten. A newer
	''' value returns 1+1=2, an older one 0+1=1, and a repeat of a stored Datum 1+0 or 0+0.
	''' </summary>
	Friend Function DbDkWriteRevisionSafeForRegularTypes(ByVal myItem As DbDkWriteArgs, ByVal connConfig As DbConnection, ByVal connHistory As DbConnection, ByRef GenerateExOutput As Boolean) As Integer
		If myItem.MyDK.valuetyp = clsDataKonfig.DataKonfigTyp._XAML Then Return 0

		Dim iReturnValue As Integer = 0

		Dim objCommand As New SqlClient.SqlCommand
		Dim sconFullConnStringHistory As SqlClient.SqlConnection = Nothing

		Try

			Dim sconFullConnStringConfig As SqlClient.SqlConnection = DirectCast(connConfig, SqlClient.SqlConnection)
			sconFullConnStringHistory = DirectCast(connHistory, SqlClient.SqlConnection)

			objCommand.Connection = sconFullConnStringConfig
			objCommand.CommandText = String.Format("UPDATE TDataKonfig set {0}=@Wert,lastvalueupdate=@Datum WHERE ID=@refID AND lastvalueupdate<=@Datum", GetDKDBFieldNameByType(myItem.MyDK.valuetyp))
			objCommand.Parameters.AddWithValue("@refID", myItem.MyDK.ID)
			objCommand.Parameters.AddWithValue("@Datum", myItem.Datum)
			objCommand.Parameters.AddWithValue("@Wert", myItem.Wert)
			iReturnValue = objCommand.ExecuteNonQuery

			' Parameters are not cleared here: the count query uses @refID and @Datum, and the
			' insert below uses all three, including @Wert.
			objCommand.Connection = sconFullConnStringHistory
			objCommand.CommandText = String.Format("SELECT Count(*) from {0} where refID=@refID and Datum=@Datum", TableNames.GetHistoryDBNameByType(myItem.MyDK.valuetyp))
			' Count(*) always returns one row, so the scalar is converted to an integer and
			' compared with 0.
			Dim counter As Integer = Convert.ToInt32(objCommand.ExecuteScalar)
			If counter = 0 Then
				objCommand.CommandText = String.Format("INSERT INTO {0} (refID,Wert,Datum) VALUES (@refID,@Wert,@Datum)", TableNames.GetHistoryDBNameByType(myItem.MyDK.valuetyp))
				iReturnValue += objCommand.ExecuteNonQuery
			End If

			Return iReturnValue

		Catch ex As Exception
			If GenerateExOutput Then LogExOutputFromDBStackExecute(ex, myItem.MyDK.sName, myItem.Wert, myItem.Datum, myItem.myType)
			Return -99
		Finally
			Dim scon As SqlClient.SqlConnection = Nothing
			Dim sr As SqlClient.SqlDataReader = Nothing
			ReleaseSQLObjects(scon, objCommand, sr)
		End Try

	End Function

#End Region

End Class
