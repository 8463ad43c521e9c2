' Loads and saves configuration rows for schema XAML entries, SNMP managers and user logins, using
' SQL Server tables. Each method opens its own connection with
' GetNewSqlConnection(DBConnectionType.Config, ...), runs parameterised commands, and frees the
' command, connection and any reader in a Finally block. Reads check each column for DBNull before
' copying it, so a null column leaves that property at its default. Loading an SNMP manager also
' loads its read-address and write-address lists through two further queries keyed by the
' manager's name, and saving writes the manager and those lists back. Errors are logged through
' LogError, and each method then signals failure in its own way: a partial list, Nothing, -1 or 0.
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports SiMon_Classes

Partial Public Class SQLDBHandlingSQLServer

    Inherits SIMON.SQLDBHandlingBase


	''' <summary>
	''' Builds one clsSchemaXAML per TSchema row, sorted by sName. The collection is returned even
	''' when an exception occurs, so callers cannot tell a failed read from a short table.
	''' </summary>
	Public Overrides Function LoadAllSchemaXAML() As ObservableCollection(Of clsSchemaXAML)

		Dim allSchemes As New ObservableCollection(Of clsSchemaXAML)
		Dim oCmd As New SqlClient.SqlCommand
		Dim oRead As SqlDataReader = Nothing


		Try

			oCmd.Connection = Me.GetNewSqlConnection(DBConnectionType.Config, True, "")
			oCmd.CommandText = "SELECT sName, bXAML, bez FROM TSchema order by sName"
			oCmd.Transaction = Nothing
			oCmd.Parameters.Clear()
			oRead = oCmd.ExecuteReader()

			While oRead.Read()
				Dim newSchema As New clsSchemaXAML

				If (Not PortingFromFramework.IsDBNull(oRead("sName"))) Then newSchema.sName = oRead("sName").ToString
				If (Not PortingFromFramework.IsDBNull(oRead("bXAML"))) Then
					newSchema.bXAML = oRead("bXAML").ToString
				End If
				If (Not PortingFromFramework.IsDBNull(oRead("bez"))) Then newSchema.bez = oRead("bez").ToString

				allSchemes.Add(newSchema)

			End While

		Catch ex As Exception
			' After logging, execution falls through to the Return, so the rows read before the
			' failure are kept. For example, an error on the fourth row returns a list of three
			' schemes.
			LogError(ex, True, False)
		Finally
			' oRead is still Nothing if ExecuteReader threw, so ReleaseSQLObjects is also called
			' with no reader.
			ReleaseSQLObjects(oCmd.Connection, oCmd, oRead)
		End Try


		Return allSchemes

	End Function

	''' <summary>
	''' Returns every TConfigSNMP row, ordered by id, as a manager with its read and write addresses
	''' attached. It returns Nothing if any step throws.
	''' </summary>
	Public Overrides Function readConfigSNMP() As ObservableCollection(Of clsConfigSNMPManager)
		Dim oRead As SqlDataReader = Nothing
		Dim liSNMPManagerConfigs As New ObservableCollection(Of clsConfigSNMPManager)
		Dim oCMD As New SqlCommand

		Try

			oCMD.CommandText = "SELECT * FROM TConfigSNMP ORDER BY id"
			oCMD.Connection = Me.GetNewSqlConnection(DBConnectionType.Config, True, "")
			oCMD.Parameters.Clear()

			oRead = oCMD.ExecuteReader

			While oRead.Read
				Dim newSnmpManager As clsConfigSNMPManager = New clsConfigSNMPManager
				If (Not PortingFromFramework.IsDBNull(oRead("sname"))) Then newSnmpManager.SName = oRead("sname").ToString
				If (Not PortingFromFramework.IsDBNull(oRead("bez"))) Then newSnmpManager.Bez = oRead("bez").ToString
				If (Not PortingFromFramework.IsDBNull(oRead("ip"))) Then newSnmpManager.IPadresse = oRead("ip").ToString
				' Port, Aktiv, Interval and Timeout take the raw Object from the reader and rely
				' on implicit conversion. A value that cannot convert throws, which discards the
				' whole list.
				If (Not PortingFromFramework.IsDBNull(oRead("port"))) Then newSnmpManager.Port = oRead("port")
				If (Not PortingFromFramework.IsDBNull(oRead("community"))) Then newSnmpManager.Community = oRead("community").ToString
				If (Not PortingFromFramework.IsDBNull(oRead("version"))) Then newSnmpManager.Version = oRead("version").ToString
				If (Not PortingFromFramework.IsDBNull(oRead("active"))) Then newSnmpManager.Aktiv = oRead("active")
				If (Not PortingFromFramework.IsDBNull(oRead("interval"))) Then newSnmpManager.Interval = oRead("interval")
				If (Not PortingFromFramework.IsDBNull(oRead("timeout"))) Then newSnmpManager.Timeout = oRead("timeout")

				'getting the readAddrs-Configurations
				newSnmpManager.ReadAddrs = Me.readConfigSNMPReadAdd(newSnmpManager.SName)

				'getting the writeAddrs-Configurations
				newSnmpManager.WriteAddrs = Me.readConfigSNMPWriteAdd(newSnmpManager.SName)

				' The two address lists above come from separate queries keyed by SName, each on a
				' fresh connection, while this reader stays open. A manager whose sname column is
				' null is looked up with a Nothing name.
				liSNMPManagerConfigs.Add(newSnmpManager)
			End While

			readConfigSNMP = liSNMPManagerConfigs

		Catch ex As Exception
			LogError(ex, True, False)
			' Unlike LoadAllSchemaXAML, a failure yields Nothing rather than the managers
			' collected so far.
			readConfigSNMP = Nothing
		Finally
			ReleaseSQLObjects(oCMD.Connection, oCMD, oRead)
		End Try

	End Function

	''' <summary>
	''' Loads the read-address rows whose refsname equals the given manager name and links each row
	''' to a cached DK object where possible. It returns Nothing on error.
	''' </summary>
	Public Overrides Function readConfigSNMPReadAdd(refsname As String) As ObservableCollection(Of clsConfigSNMPManagerItem)
		Dim oRead As SqlDataReader = Nothing
		Dim liSNMPReadAdds As New ObservableCollection(Of clsConfigSNMPManagerItem)
		Dim oCMD As New SqlCommand

		Try

			' There is no ORDER BY, so the items arrive in whatever order the server returns them.
			oCMD.CommandText = "SELECT * FROM TConfigSNMPReadAddr WHERE refsname = @sname"
			oCMD.Connection = Me.GetNewSqlConnection(DBConnectionType.Config, True, "")
			oCMD.Parameters.Clear()
			oCMD.Parameters.AddWithValue("@sname", refsname)

			oRead = oCMD.ExecuteReader

			While oRead.Read

				Dim newReadAddr As New clsConfigSNMPManagerItem

				If (Not PortingFromFramework.IsDBNull(oRead("refsname"))) Then newReadAddr.RefSName = oRead("refsname").ToString
				If (Not PortingFromFramework.IsDBNull(oRead("dk"))) Then newReadAddr.DKName = oRead("dk").ToString
				If (Not PortingFromFramework.IsDBNull(oRead("Oid"))) Then newReadAddr.Oid = oRead("oid").ToString
				If (Not PortingFromFramework.IsDBNull(oRead("cyclesinterval"))) Then newReadAddr.Cyclesinterval = oRead("cyclesinterval")
				If (Not PortingFromFramework.IsDBNull(oRead("timeout"))) Then newReadAddr.Timeout = oRead("timeout")
				If (Not PortingFromFramework.IsDBNull(oRead("faktor"))) Then newReadAddr.Faktor = oRead("faktor")

				'Versuch der Zuordnung zu evtl. vorhandenen DK-Object
				Me._newDataConfigCache.TryGetValue(newReadAddr.DKName, newReadAddr.DK)
				' The item is added whether or not the cache lookup found a DK. A missing entry
				' only leaves DK unassigned by this method and does not raise an error.
				liSNMPReadAdds.Add(newReadAddr)


			End While

			readConfigSNMPReadAdd = liSNMPReadAdds

		Catch ex As Exception
			LogError(ex, True, False)
			readConfigSNMPReadAdd = Nothing
		Finally
			ReleaseSQLObjects(oCMD.Connection, oCMD, oRead)
		End Try

	End Function


	''' <summary>
	''' Does the same as readConfigSNMPReadAdd but against TConfigSNMPWriteAddr. Only refsname, dk,
	''' oid and faktor are read here, so Cyclesinterval and Timeout keep their defaults.
	''' </summary>
	Public Overrides Function readConfigSNMPWriteAdd(refsname As String) As ObservableCollection(Of clsConfigSNMPManagerItem)
		Dim oRead As SqlDataReader = Nothing
		Dim liSNMPReadAdds As New ObservableCollection(Of clsConfigSNMPManagerItem)
		Dim oCMD As New SqlCommand

		Try

			oCMD.CommandText = "SELECT * FROM TConfigSNMPWriteAddr WHERE refsname = @sname"
			oCMD.Connection = Me.GetNewSqlConnection(DBConnectionType.Config, True, "")
			oCMD.Parameters.Clear()
			oCMD.Parameters.AddWithValue("@sname", refsname)

			oRead = oCMD.ExecuteReader

			While oRead.Read

				Dim newReadAddr As New clsConfigSNMPManagerItem

				If (Not PortingFromFramework.IsDBNull(oRead("refsname"))) Then newReadAddr.RefSName = oRead("refsname").ToString
				If (Not PortingFromFramework.IsDBNull(oRead("dk"))) Then newReadAddr.DKName = oRead("dk").ToString
				If (Not PortingFromFramework.IsDBNull(oRead("Oid"))) Then newReadAddr.Oid = oRead("oid").ToString
				If (Not PortingFromFramework.IsDBNull(oRead("faktor"))) Then newReadAddr.Faktor = oRead("faktor")

				'Versuch der Zuordnung zu evtl. vorhandenen DK-Object
				Me._newDataConfigCache.TryGetValue(newReadAddr.DKName, newReadAddr.DK)
				liSNMPReadAdds.Add(newReadAddr)


			End While

			readConfigSNMPWriteAdd = liSNMPReadAdds

		Catch ex As Exception
			LogError(ex, True, False)
			readConfigSNMPWriteAdd = Nothing
		Finally
			ReleaseSQLObjects(oCMD.Connection, oCMD, oRead)
		End Try

	End Function

	''' <summary>
	''' Saves one manager, then each of its read and write addresses, one row at a time with
	''' update-else-insert. It returns the total number of rows changed, or -1 on error.
	''' </summary>
	Public Overrides Function writeConfigSNMP(snmpManager As clsConfigSNMPManager) As Integer
		Dim oCMD As New SqlCommand
		Dim affectedRows As Integer
		Dim retVal As Integer = 0
		Try

			oCMD.Connection = Me.GetNewSqlConnection(DBConnectionType.Config, True, "")

			'first we update/insert snmp-manager-configuration
			oCMD.CommandText = "UPDATE TCONFIGSNMP SET SNAME=@sname, BEZ=@bez, IP=@ip, PORT=@port, COMMUNITY=@community, VERSION=@version, ACTIVE=@active, INTERVAL=@interval, TIMEOUT=@timeout WHERE sname=@sname"
			oCMD.Parameters.Clear()
			oCMD.Parameters.AddWithValue("@sname", snmpManager.SName)
			oCMD.Parameters.AddWithValue("@bez", snmpManager.Bez)
			oCMD.Parameters.AddWithValue("@ip", snmpManager.IPadresse)
			oCMD.Parameters.AddWithValue("@port", snmpManager.Port)
			oCMD.Parameters.AddWithValue("@community", snmpManager.Community)
			oCMD.Parameters.AddWithValue("@version", snmpManager.Version)
			oCMD.Parameters.AddWithValue("@active", snmpManager.Aktiv)
			oCMD.Parameters.AddWithValue("@interval", snmpManager.Interval)
			oCMD.Parameters.AddWithValue("@timeout", snmpManager.Timeout)

			affectedRows = oCMD.ExecuteNonQuery
			' Zero updated rows is taken to mean no row exists under this sname yet. The INSERT
			' below reuses the parameters already bound for the UPDATE, so both statements must
			' use the same parameter names.
			If affectedRows = 0 Then  'We try to insert
				oCMD.CommandText = "INSERT INTO TCONFIGSNMP ( SNAME, BEZ, IP, PORT, COMMUNITY, VERSION, ACTIVE, INTERVAL, TIMEOUT) VALUES (@sname, @bez, @ip, @port, @community, @version, @active, @interval, @timeout)"
				affectedRows = oCMD.ExecuteNonQuery
			End If
			retVal += affectedRows

			'now we save the readAddrs

			For Each readAddr In snmpManager.ReadAddrs
				' Read-address rows are matched on refsname plus dk, and each item is written
				' under its own RefSName rather than the manager's SName. Database rows with no
				' matching item in ReadAddrs are left untouched.
				oCMD.CommandText = "UPDATE TCONFIGSNMPREADADDR SET REFSNAME=@refsname, DK=@dk, OID=@oid, CYCLESINTERVAL=@cyclesinterval, TEILER=@teiler, TIMEOUT=@timeout, FAKTOR=@faktor WHERE refsname = @refsname AND dk=@dk"
				oCMD.Parameters.Clear()
				oCMD.Parameters.AddWithValue("@refsname", readAddr.RefSName)
				oCMD.Parameters.AddWithValue("@dk", readAddr.DKName)
				oCMD.Parameters.AddWithValue("@oid", readAddr.Oid)
				oCMD.Parameters.AddWithValue("@cyclesinterval", readAddr.Cyclesinterval)
				' TEILER is always written as 1 and is never taken from the item.
				oCMD.Parameters.AddWithValue("@teiler", 1)
				oCMD.Parameters.AddWithValue("@timeout", readAddr.Timeout)
				oCMD.Parameters.AddWithValue("@faktor", readAddr.Faktor)

				affectedRows = oCMD.ExecuteNonQuery
				If affectedRows = 0 Then   'We try to insert
					oCMD.CommandText = "INSERT INTO TCONFIGSNMPREADADDR (REFSNAME, DK, OID, CYCLESINTERVAL, TEILER, TIMEOUT, FAKTOR) VALUES (@refsname, @dk, @oid, @cyclesinterval, @teiler, @timeout, @faktor)"
					affectedRows = oCMD.ExecuteNonQuery
				End If
				retVal += affectedRows
			Next

			'now we save the writeAddrs
			For Each writeAddr In snmpManager.WriteAddrs
				' Write-address rows use the same refsname plus dk match, but carry no cycles
				' interval or timeout columns.
				oCMD.CommandText = "UPDATE TCONFIGSNMPWRITEADDR SET REFSNAME=@refsname, DK=@dk, OID=@oid,  TEILER=@teiler, FAKTOR=@faktor WHERE refsname = @refsname AND dk=@dk"
				oCMD.Parameters.Clear()
				oCMD.Parameters.AddWithValue("@refsname", writeAddr.RefSName)
				oCMD.Parameters.AddWithValue("@dk", writeAddr.DKName)
				oCMD.Parameters.AddWithValue("@oid", writeAddr.Oid)
				oCMD.Parameters.AddWithValue("@teiler", 1)
				oCMD.Parameters.AddWithValue("@faktor", writeAddr.Faktor)

				affectedRows = oCMD.ExecuteNonQuery
				If affectedRows = 0 Then   'We try to insert
					oCMD.CommandText = "INSERT INTO TCONFIGSNMPWRITEADDR (REFSNAME, DK, OID, TEILER, FAKTOR) VALUES (@refsname, @dk, @oid, @teiler, @faktor)"
					affectedRows = oCMD.ExecuteNonQuery
				End If
				retVal += affectedRows
			Next

			' Example: the manager row is updated (1), two read addresses are saved, one updated
			' and one inserted (2), and there are no write addresses. The method then returns 3.
			writeConfigSNMP = retVal

		Catch ex As Exception
			' No transaction is used, so statements that ran before the exception stay committed
			' even though -1 is returned.
			LogError(ex, True, False)
			writeConfigSNMP = -1
		Finally
			'Release DB-Objects
			ReleaseDBObjects(oCMD.Connection, oCMD, Nothing)
		End Try
	End Function

	''' <summary>
	''' Deletes the manager row and then all address rows that carry its name. It returns the total
	''' rows removed, 0 when the manager row is absent, or -1 on error.
	''' </summary>
	Public Overrides Function DeleteSingleConfigSNMP(snmpManager As clsConfigSNMPManager) As Integer
		Dim oCMD As New SqlCommand
		Dim affectedRows As Integer
		Dim retVal As Integer = 0
		Try
			oCMD.CommandText = "DELETE FROM TCONFIGSNMP WHERE SNAME = @sname"
			oCMD.Connection = Me.GetNewSqlConnection(DBConnectionType.Config, True, "")
			oCMD.Parameters.Clear()
			oCMD.Parameters.AddWithValue("@sname", snmpManager.SName)
			affectedRows = oCMD.ExecuteNonQuery

			' Returning here leaves any address rows under this name in place, and the Finally
			' block still releases the command and connection.
			If affectedRows = 0 Then Return 0  'if there is noting to delete, we step back

			retVal += affectedRows
			' Address rows under that name are always deleted. Zero deleted rows is only logged
			' when the passed object still lists items.
			'Now we delete all existing ReadAddrs
			oCMD.CommandText = "DELETE FROM TCONFIGSNMPREADADDR WHERE REFSNAME = @refsname"
			oCMD.Parameters.Clear()
			oCMD.Parameters.AddWithValue("@refsname", snmpManager.SName)
			affectedRows = oCMD.ExecuteNonQuery

			If affectedRows = 0 AndAlso snmpManager.ReadAddrs.Count > 0 Then LogInfo($"WARNING: There were no read-addresses found to delete while deleting Snmp-Manager: {snmpManager.SName}.", True, False)

			retVal += affectedRows
			'Now we delete all existing WriteAddrs
			oCMD.CommandText = "DELETE FROM TCONFIGSNMPWRITEADDR WHERE REFSNAME = @refsname"
			oCMD.Parameters.Clear()
			oCMD.Parameters.AddWithValue("@refsname", snmpManager.SName)
			affectedRows = oCMD.ExecuteNonQuery

			If affectedRows = 0 AndAlso snmpManager.WriteAddrs.Count > 0 Then LogInfo($"WARNING: There were no write-addresses found to delete while deleting Snmp-Manager: {snmpManager.SName}.", True, False)

			retVal += affectedRows
			' Example: one manager row, three read-address rows and two write-address rows give 1
			' + 3 + 2 = 6.
			DeleteSingleConfigSNMP = retVal

		Catch ex As Exception
			LogError(ex, True, False)
			DeleteSingleConfigSNMP = -1
		Finally
			ReleaseDBObjects(oCMD.Connection, oCMD, Nothing)
		End Try

	End Function

	''' <summary>
	''' Looks up the ID whose stored name and hash equal the values already set on USER. No hashing
	''' happens here; PasswortHash is compared exactly as given.
	''' </summary>
	Public Overrides Function UserLogin(USER As clsUser) As Long

		Dim retVal As Long = 0
		Dim oCMD As New SqlClient.SqlCommand

		Try
			oCMD.Connection = Me.GetNewSqlConnection(DBConnectionType.Config, True, "")
			oCMD.CommandText = "SELECT ID FROM TUser WHERE Benutzername=@Benutzername AND PasswortHash=@PasswortHash"
			oCMD.Parameters.Clear()
			oCMD.Parameters.AddWithValue("@Benutzername", USER.Benutzername)
			oCMD.Parameters.AddWithValue("@PasswortHash", USER.PasswortHash)
			' ExecuteScalar returns Nothing when no row matches, and Convert.ToInt64(Nothing)
			' gives 0. So 0 means either no match or a logged exception.
			retVal = Convert.ToInt64(oCMD.ExecuteScalar())

		Catch ex As Exception
			LogError(ex, True, False)
		Finally
			ReleaseSQLObjects(oCMD.Connection, oCMD, Nothing)
		End Try

		Return retVal

	End Function

	''' <summary>
	''' Verifies a plain-text password against the stored salted hash and, on success, returns a
	''' clsUser filled from the row. In every other case it returns Nothing.
	''' </summary>
	Public Overrides Function UserLoginWithUserReturningWithDB(Benutzername As String, Passwort As String) As clsUser

		Dim retUser As clsUser = Nothing
		Dim oCMD As New SqlClient.SqlCommand
		Dim oRead As SqlDataReader = Nothing

		Try
			oCMD.Connection = Me.GetNewSqlConnection(DBConnectionType.Config, True, "")
			oCMD.CommandText = "SELECT * FROM TUser WHERE Benutzername=@Benutzername"
			oCMD.Parameters.Clear()
			oCMD.Parameters.AddWithValue("@Benutzername", Benutzername)
			oRead = oCMD.ExecuteReader

			' Only the first row for this user name is checked; any further rows with the same
			' name are ignored.
			If oRead.Read Then
				If (Not PortingFromFramework.IsDBNull(oRead("PasswortHash"))) Then
					Dim passwordHash() As Byte = CType(oRead("PasswortHash"), Byte())
					' HashSalt and HashIterations are cast without a DBNull check. A null value
					' there throws, is logged, and the method returns Nothing.
					Dim passwordHashSalt() As Byte = CType(oRead("HashSalt"), Byte())
					Dim passwordHashIterations As Integer = Convert.ToInt32(oRead("HashIterations"))
					' The password is UTF-8 encoded and hashed with the stored salt and iteration
					' count. The output length is set to the stored hash's length, so both arrays
					' can be compared byte for byte.
					Dim newPasswordHash() As Byte = SiMonUserCrypt.GenerateHash(System.Text.Encoding.UTF8.GetBytes(Passwort), passwordHashSalt, passwordHashIterations, passwordHash.Length)

					' SequenceEqual is true only when both arrays have the same length and
					' identical bytes in order.
					If passwordHash.SequenceEqual(newPasswordHash) Then
						Dim newUser As New clsUser With {
							.ID = Convert.ToInt32(oRead("ID"))
						}
						If (Not PortingFromFramework.IsDBNull(oRead("Benutzername"))) Then newUser.Benutzername = oRead("Benutzername").ToString
						If (Not PortingFromFramework.IsDBNull(oRead("startupSchema"))) Then newUser.startupSchema = oRead("startupSchema").ToString
						If (Not PortingFromFramework.IsDBNull(oRead("rightCalc"))) Then newUser.rightCalcView = Convert.ToInt32(oRead("rightCalc"))
						' DirectCast unboxes straight to the enum, so the column's stored type
						' must match the enum's underlying type. Otherwise the cast throws and no
						' user is returned.
						If (Not PortingFromFramework.IsDBNull(oRead("rightConfig"))) Then newUser.rightConfigView = DirectCast(oRead("rightConfig"), clsUser.UserTyp)
						If (Not PortingFromFramework.IsDBNull(oRead("rightDK"))) Then newUser.rightDKView = Convert.ToInt32(oRead("rightDK"))
						If (Not PortingFromFramework.IsDBNull(oRead("rightRegeln"))) Then newUser.rightRegelView = Convert.ToInt32(oRead("rightRegeln"))
						If (Not PortingFromFramework.IsDBNull(oRead("rightUser"))) Then newUser.rightUserView = Convert.ToInt32(oRead("rightUser"))
						If (Not PortingFromFramework.IsDBNull(oRead("rightXAML"))) Then newUser.rightXAMLView = Convert.ToInt32(oRead("rightXAML"))
						If (Not PortingFromFramework.IsDBNull(oRead("UserXamlTag"))) Then newUser.UserXamlTag = oRead("UserXamlTag").ToString

						' The stored hash, salt and iteration count are handed to the user object
						' rather than the plain password, which is never kept.
						newUser.SetPassword(passwordHash)
						newUser.HashSalt = passwordHashSalt
						newUser.HashIterations = passwordHashIterations
						retUser = newUser
					End If


				End If
			End If

		Catch ex As Exception
			LogError(ex, True, False)
		Finally
			ReleaseSQLObjects(oCMD.Connection, oCMD, oRead)
		End Try

		' retUser stays Nothing for an unknown name, a null hash, a wrong password or any
		' exception.
		Return retUser

	End Function

End Class
