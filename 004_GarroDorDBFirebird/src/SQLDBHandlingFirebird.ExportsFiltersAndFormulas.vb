' Reads and writes export definitions with their data configs, inbound filters, formulas and KNX
' network configs in the config database through Firebird. Each method opens its own connection
' with GetNewFBConnection(DBConnectionType.Config, True, ""), runs parameterized SQL, sends any
' exception to LogError and hands command, connection and reader to ReleaseFBObjects in Finally.
' Loaders return whatever rows were read before a failure, so an error can yield a partial or
' empty collection. Delete and write methods return the affected row count, or -1 after an
' exception. Formula text is encrypted on every write and decrypted on read with
' MyBase.FullInitInfo.CryptPW, so both directions depend on the same password.
Imports System.Collections.ObjectModel
Imports CryptoLib
Imports FirebirdSql.Data.FirebirdClient
Imports SiMon_Classes
Imports SIMON

Partial Public Class SQLDBHandlingFirebird
    Inherits SIMON.SQLDBHandlingBase

#Region "Export"

    ''' <summary>
    ''' Deletes an export by name after first deleting its data configs. The child delete's return
    ''' value is ignored, so the export row is still deleted when that step reports -1. The result
    ''' counts only TExport rows, for example 1 when the export existed and 0 when the name is
    ''' unknown.
    ''' </summary>
    Public Overrides Function LoescheExport(ByVal sName As String) As Integer
        Dim myCMD As New FbCommand
        Try
            'Datenkonfigs löschen
            Me.LoescheExportDataKonfigs(sName)
            ' The connection sits on the command so that the Finally block can release it together
            ' with the command, also when ExecuteNonQuery throws.
            myCMD.Connection = Me.GetNewFBConnection(DBConnectionType.Config, True, "")
            myCMD.Parameters.Clear()
            myCMD.Parameters.AddWithValue("@sName", sName)
            myCMD.CommandText = "DELETE FROM TExport WHERE sName=@sName"
            Return myCMD.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseFBObjects(myCMD.Connection, myCMD, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Data configs are linked to their export by the export's sName through refExport, not by ID.
    ''' Every row carrying that name is removed, and the result is 0 when there are none.
    ''' </summary>
    Public Overrides Function LoescheExportDataKonfigs(ByVal sName As String) As Integer
        Dim myCMD As New FbCommand
        Try
            myCMD.Connection = Me.GetNewFBConnection(DBConnectionType.Config, True, "")
            myCMD.Parameters.Clear()
            myCMD.Parameters.AddWithValue("@sName", sName)
            myCMD.CommandText = "DELETE FROM TExportDataKonfigs WHERE refExport=@sName"
            Return myCMD.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseFBObjects(myCMD.Connection, myCMD, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Removes exactly one data config row selected by primary key. The result is 0 if the ID does
    ''' not exist.
    ''' </summary>
    Public Overrides Function LoescheExportDataKonfigsByID(ByVal ID As Long) As Integer
        Dim myCMD As New FbCommand
        Try
            myCMD.Connection = Me.GetNewFBConnection(DBConnectionType.Config, True, "")
            myCMD.Parameters.Clear()
            myCMD.Parameters.AddWithValue("@ID", ID)
            myCMD.CommandText = "DELETE FROM TExportDataKonfigs WHERE ID=@ID"
            Return myCMD.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseFBObjects(myCMD.Connection, myCMD, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Builds one clsExport per TExport row and fills TargetDataKonfigs by calling
    ''' LoadExportDataKonfigs with the export's sName. That costs one extra connection and query per
    ''' export while this reader is still open. Columns that are NULL leave the clsExport defaults
    ''' untouched.
    ''' </summary>
    Public Overrides Function LoadExports() As ObservableCollection(Of clsExport)
        Dim tmpExports As New ObservableCollection(Of clsExport)
        Dim myCMD As New FbCommand
        Dim myReader As FbDataReader = Nothing
        Try
            myCMD.CommandText = "SELECT * FROM TExport"
            myCMD.Connection = Me.GetNewFBConnection(DBConnectionType.Config, True, "")

            myReader = myCMD.ExecuteReader
            Do While myReader.Read
                ' ID is read without a DBNull check. A NULL ID makes Convert.ToInt32 throw, and
                ' the loop then ends with only the exports already added.
                Dim tmpExport As New clsExport With {.ID = Convert.ToInt32(myReader("ID"))}
                If Not PortingFromFramework.IsDBNull(myReader("sName")) Then tmpExport.sName = myReader("sName").ToString()
                If Not PortingFromFramework.IsDBNull(myReader("bis")) Then tmpExport.bis = myReader("bis").ToString()
                If Not PortingFromFramework.IsDBNull(myReader("von")) Then tmpExport.von = myReader("von").ToString()
                If Not PortingFromFramework.IsDBNull(myReader("filename")) Then tmpExport.filename = myReader("filename").ToString()
                If Not PortingFromFramework.IsDBNull(myReader("pfad")) Then tmpExport.pfad = myReader("pfad").ToString()
                If Not PortingFromFramework.IsDBNull(myReader("singleFile")) Then tmpExport.singleFile = Convert.ToInt32(myReader("singleFile"))
                If Not PortingFromFramework.IsDBNull(myReader("dateityp")) Then tmpExport.DateiTyp = myReader("dateityp").ToString()
                ' DirectCast only unboxes, so the stored column type must match the underlying
                ' type of enumExportTyp. Otherwise an InvalidCastException stops the load at this
                ' row.
                If Not PortingFromFramework.IsDBNull(myReader("exporttyp")) Then tmpExport.Typ = DirectCast(myReader("exporttyp"), enumExportTyp)
                If Not PortingFromFramework.IsDBNull(myReader("vorlage")) Then tmpExport.Vorlage = myReader("vorlage").ToString()

                'DataKonfigs laden
                tmpExport.TargetDataKonfigs = Me.LoadExportDataKonfigs(tmpExport.sName)
                tmpExports.Add(tmpExport)
            Loop
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(myCMD.Connection, myCMD, myReader)
        End Try
        Return tmpExports
    End Function

    ''' <summary>
    ''' Only ID, sName and refExport are mapped. An unknown or empty refExport simply gives an empty
    ''' collection.
    ''' </summary>
    Public Overrides Function LoadExportDataKonfigs(ByVal refExport As String) As ObservableCollection(Of clsExportDataKonfigs)
        Dim tmpDataKonfigs As New ObservableCollection(Of clsExportDataKonfigs)
        Dim myCMD As New FbCommand
        Dim myReader As FbDataReader = Nothing

        Try
            myCMD.Connection = Me.GetNewFBConnection(DBConnectionType.Config, True, "")
            myCMD.CommandText = "SELECT * FROM TExportDataKonfigs WHERE refExport=@refExport"
            myCMD.Parameters.AddWithValue("@refExport", refExport)

            myReader = myCMD.ExecuteReader
            Do While myReader.Read
                Dim tmpDataKonfig As New clsExportDataKonfigs With {.ID = Convert.ToInt32(myReader("ID"))}
                If Not PortingFromFramework.IsDBNull(myReader("sName")) Then tmpDataKonfig.sName = myReader("sName").ToString()
                If Not PortingFromFramework.IsDBNull(myReader("refExport")) Then tmpDataKonfig.refExport = myReader("refExport").ToString()
                tmpDataKonfigs.Add(tmpDataKonfig)
            Loop
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(myCMD.Connection, myCMD, myReader)
        End Try
        Return tmpDataKonfigs
    End Function

#End Region

#Region "FilterIN"

    ''' <summary>
    ''' Loads every TFilterIN row unsorted. Each row pairs sourceSimon and sourceSName with a
    ''' zielSName, and NULL columns keep the clsFilterIN defaults.
    ''' </summary>
    Public Overrides Function LoadFilterIN() As ObservableCollection(Of clsFilterIN)
        Dim tmpFilterIN As New ObservableCollection(Of clsFilterIN)
        Dim myCMD As New FbCommand
        Dim myReader As FbDataReader = Nothing
        Try
            myCMD.Parameters.Clear()
            myCMD.CommandText = "SELECT * FROM TFilterIN"
            myCMD.Connection = Me.GetNewFBConnection(DBConnectionType.Config, True, "")

            myReader = myCMD.ExecuteReader
            Do While myReader.Read
                Dim tmpFilter As New clsFilterIN With {.ID = Convert.ToInt32(myReader("ID"))}
                If Not PortingFromFramework.IsDBNull(myReader("sourceSimon")) Then tmpFilter.sourceSimon = myReader("sourceSimon").ToString()
                If Not PortingFromFramework.IsDBNull(myReader("sourceSName")) Then tmpFilter.sourceSName = myReader("sourceSName").ToString()
                If Not PortingFromFramework.IsDBNull(myReader("zielSName")) Then tmpFilter.zielSName = myReader("zielSName").ToString()
                tmpFilterIN.Add(tmpFilter)
            Loop
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(myCMD.Connection, myCMD, myReader)
        End Try
        Return tmpFilterIN
    End Function

    ''' <summary>
    ''' Deletes one filter by ID and returns 0 when no row had that ID.
    ''' </summary>
    Public Overrides Function LoescheFilterIN(ByVal ID As Long) As Integer
        Dim myCMD As New FbCommand
        Try
            myCMD.Connection = Me.GetNewFBConnection(DBConnectionType.Config, True, "")
            myCMD.CommandText = "DELETE FROM TFilterIN WHERE ID=@ID"
            myCMD.Parameters.Clear()
            myCMD.Parameters.AddWithValue("@ID", ID)
            Return myCMD.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseFBObjects(myCMD.Connection, myCMD, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Upserts by ID: an UPDATE is tried first, and only when it changes no row is an INSERT run
    ''' with the same parameters. For example, Filter.ID = 0 matches nothing, so a new row is
    ''' inserted and the method returns 1.
    ''' </summary>
    Public Overrides Function schreibeFilterINByID(ByVal Filter As clsFilterIN) As Integer
        Dim myCMD As New FbCommand
        Try
            myCMD.Connection = Me.GetNewFBConnection(DBConnectionType.Config, True, "")

            'zuerst updaten
            myCMD.CommandText = "UPDATE TFilterIN SET zielSName=@zielSName,sourceSimon=@sourceSimon,sourceSName=@sourceSName where ID=@ID"
            myCMD.Parameters.Clear()
            myCMD.Parameters.AddWithValue("@ID", Filter.ID)
            myCMD.Parameters.AddWithValue("@zielSName", Filter.zielSName)
            myCMD.Parameters.AddWithValue("@sourceSimon", Filter.sourceSimon)
            myCMD.Parameters.AddWithValue("@sourceSName", Filter.sourceSName)
            Dim lngAnz As Integer = myCMD.ExecuteNonQuery
            ' The INSERT leaves out ID, so the database assigns it, and Filter.ID is not updated
            ' with the new key.
            If lngAnz = 0 Then
                'tue INSERT
                myCMD.CommandText = "INSERT INTO TFilterIN (zielSName,sourceSimon,sourceSName) VALUES (@zielSName,@sourceSimon,@sourceSName)"
                lngAnz = myCMD.ExecuteNonQuery
            End If

            Return lngAnz
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseFBObjects(myCMD.Connection, myCMD, Nothing)
        End Try
    End Function

#End Region

#Region "Formel"

    ''' <summary>
    ''' Returns all formulas ordered by bez, with formel decrypted into clear text. Rows already
    ''' read before an exception are still returned.
    ''' </summary>
    Public Overrides Function LoadFormeln(Optional Upload As Boolean = False) As ObservableCollection(Of clsFormel)
        Dim tmpFormeln As New ObservableCollection(Of clsFormel)
        Dim myCMD As New FbCommand
        Dim myReader As FbDataReader = Nothing
        Try
            myCMD.CommandText = "SELECT * FROM TFormel ORDER BY bez"
            myCMD.Connection = Me.GetNewFBConnection(DBConnectionType.Config, True, "")
            myCMD.Parameters.Clear()

            myReader = myCMD.ExecuteReader
            Do While myReader.Read()
                Dim tmpFormel As New clsFormel With {.ID = Convert.ToInt32(myReader("ID"))}
                If Not PortingFromFramework.IsDBNull(myReader("sName")) Then tmpFormel.sName = myReader("sName").ToString()
                If Not PortingFromFramework.IsDBNull(myReader("bez")) Then tmpFormel.bez = myReader("bez").ToString()

                If Not PortingFromFramework.IsDBNull(myReader("formel")) Then
                    ' Stored formulas are the output of EncryptWithParameters from the write
                    ' methods below. The CryptPW used here must match the password that was in
                    ' effect when the row was written, or the clear text will not come back.
                    tmpFormel.formel = BasicSiMonCrypt.DecryptWithParameters(myReader("formel").ToString(), MyBase.FullInitInfo.CryptPW, Nothing)
                End If

                If Not PortingFromFramework.IsDBNull(myReader("IstAktiv")) Then tmpFormel.IstAktiv = Convert.ToInt32(myReader("IstAktiv"))

                tmpFormeln.Add(tmpFormel)
            Loop
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(myCMD.Connection, myCMD, myReader)
        End Try
        Return tmpFormeln
    End Function

    ''' <summary>
    ''' Formulas are keyed by sName for deletion. The result is 0 if the name is not present.
    ''' </summary>
    Public Overrides Function LoescheFormel(ByVal sName As String) As Integer
        Dim myCMD As New FbCommand
        Try
            myCMD.Connection = Me.GetNewFBConnection(DBConnectionType.Config, True, "")
            myCMD.Parameters.Clear()
            myCMD.Parameters.AddWithValue("@sName", sName)
            myCMD.CommandText = "DELETE FROM TFormel WHERE sName=@sName"
            Return myCMD.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseFBObjects(myCMD.Connection, myCMD, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Upserts keyed on sName while Formel.ID is ignored: the UPDATE runs first and the INSERT only
    ''' when no row with that sName exists. Both statements store the encrypted formula text, never
    ''' the clear text.
    ''' </summary>
    Public Overrides Function schreibeFormelBySName(ByVal Formel As clsFormel) As Integer
        Dim myCMD As New FbCommand
        Try
            myCMD.Connection = Me.GetNewFBConnection(DBConnectionType.Config, True, "")

            'zuerst updaten
            myCMD.CommandText = "UPDATE TFormel Set bez=@bez, formel=@formel,IstAktiv=@IstAktiv where sName=@sName"
            myCMD.Parameters.Clear()
            myCMD.Parameters.AddWithValue("@sName", Formel.sName)
            myCMD.Parameters.AddWithValue("@bez", Formel.bez)
            myCMD.Parameters.AddWithValue("@formel", BasicSiMonCrypt.EncryptWithParameters(Formel.formel, MyBase.FullInitInfo.CryptPW, Nothing))
            myCMD.Parameters.AddWithValue("@IstAktiv", Formel.IstAktiv)

            Dim lngAnz As Integer = myCMD.ExecuteNonQuery

            If lngAnz = 0 Then
                'tue INSERT
                myCMD.CommandText = "INSERT INTO TFormel (sName,bez,formel,IstAktiv) VALUES (@sName,@bez,@formel,@IstAktiv)"
                lngAnz = myCMD.ExecuteNonQuery
            End If

            Return lngAnz

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseFBObjects(myCMD.Connection, myCMD, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Formel.ID selects the path: ID &lt;= 0 inserts a new row and writes the generated key back
    ''' into Formel.ID, and any positive ID updates. The sName and bez values are stored as given,
    ''' but formel is encrypted before binding.
    ''' </summary>
    Public Overrides Function schreibeFormel(ByVal Formel As clsFormel) As Integer
        Dim myCMD As New FbCommand
        Try
            myCMD.Connection = Me.GetNewFBConnection(DBConnectionType.Config, True, "")

            If Formel.ID <= 0 Then

                ' A leading "!" marks a formula that also needs a string data config of the same
                ' name. For example, "!Temp" becomes sName "Temp", a data config "Temp" is
                ' upserted, and the formula is then inserted as "Temp". That data config write
                ' happens before the INSERT, and its result is not checked.
                If Formel.sName.StartsWith("!"c) Then
                    Formel.sName = Formel.sName.Remove(0, 1)
                    Me.WriteDataKonfigs(enumDKWriteType.upsertWithoutLastValues.GetDKWriteInput, (New clsDataKonfig With {
                                        .sName = Formel.sName,
                                        .bez = Formel.bez,
                                        .valuetyp = clsDataKonfig.DataKonfigTyp._String}).ToList)
                End If

                ' RETURNING ID makes the INSERT yield the generated key, which ExecuteScalar picks
                ' up below.
                myCMD.CommandText = "INSERT INTO TFormel (sName,bez,formel,IstAktiv) VALUES (@sName,@bez,@formel,@IstAktiv) returning ID"
            Else
                ' The update matches on sName rather than ID. A formula whose sName no longer
                ' exists in the table updates nothing, and the method returns 0.
                myCMD.CommandText = "UPDATE TFormel SET bez=@bez, formel=@formel,IstAktiv=@IstAktiv where sName=@sName"
            End If
            myCMD.Parameters.Clear()
            myCMD.Parameters.AddWithValue("@sName", Formel.sName)
            myCMD.Parameters.AddWithValue("@bez", Formel.bez)
            myCMD.Parameters.AddWithValue("@formel", BasicSiMonCrypt.EncryptWithParameters(Formel.formel, MyBase.FullInitInfo.CryptPW, Nothing))
            myCMD.Parameters.AddWithValue("@IstAktiv", Formel.IstAktiv)

            If Formel.ID <= 0 Then
                ' The generated key is stored on the passed object, so a second call with the same
                ' instance takes the UPDATE branch. The method returns 1 for a positive key and 0
                ' otherwise.
                Dim lngID As Int64 = Convert.ToInt64(myCMD.ExecuteScalar)
                Formel.ID = lngID
                Return If(lngID > 0, +1, 0)
            Else
                Return myCMD.ExecuteNonQuery
            End If

        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseFBObjects(myCMD.Connection, myCMD, Nothing)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Reads KNX network configs, and with _onlyActive keeps only rows whose interval is greater
    ''' than 0. Rows with interval 0, a negative interval or NULL are left out, because NULL &gt; 0
    ''' is not true in SQL.
    ''' </summary>
    Public Overrides Function readConfigKNXNETfromDB(Optional _onlyActive As Boolean = False) As ObservableCollection(Of clsConfigKNXNet)
        Dim myList As New ObservableCollection(Of clsConfigKNXNet)
        Dim myCMD As New FbCommand
        Dim myReader As FbDataReader = Nothing
        Try
            If _onlyActive Then
                myCMD.CommandText = "SELECT * FROM TConfigKNXNet WHERE interval>0"
            Else
                myCMD.CommandText = "SELECT * FROM TConfigKNXNet"
            End If
            myCMD.Parameters.Clear()
            Dim tmpConfig As clsConfigKNXNet
            myCMD.Connection = Me.GetNewFBConnection(DBConnectionType.Config, True, "")
            myReader = myCMD.ExecuteReader
            Do While myReader.Read
                tmpConfig = New clsConfigKNXNet
                If Not PortingFromFramework.IsDBNull(myReader("sname")) Then tmpConfig.sname = myReader("sname").ToString()
                If Not PortingFromFramework.IsDBNull(myReader("ip")) Then tmpConfig.ip = myReader("ip").ToString()
                ' CType converts numerically, so any integer column type works here. The
                ' DirectCast on ipTyp below needs the boxed value to already match the enum's
                ' underlying type.
                If Not PortingFromFramework.IsDBNull(myReader("port")) Then tmpConfig.port = CType(myReader("port"), Integer)
                If Not PortingFromFramework.IsDBNull(myReader("ipTyp")) Then tmpConfig.ipTyp = DirectCast(myReader("ipTyp"), clsConfigKNXNet.KNXipTyp)
                If Not PortingFromFramework.IsDBNull(myReader("interval")) Then tmpConfig.interval = CType(myReader("interval"), Integer)
                myList.Add(tmpConfig)
            Loop
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(myCMD.Connection, myCMD, myReader)
        End Try
        Return myList
    End Function

End Class
