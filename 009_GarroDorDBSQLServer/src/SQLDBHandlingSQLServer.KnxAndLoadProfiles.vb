' Stores and loads configuration records in SQL Server tables: formulas, KNX gateway settings with
' their read and write point mappings, and load profile definitions. Each method opens its own
' connection through GetNewSqlConnection with DBConnectionType.Config, builds a parameterised
' command and passes the connection, command and any reader to a release helper in Finally, so
' calls share no connection state. Writes are upserts: either the object's ID chooses INSERT or
' UPDATE, or an UPDATE runs first and an INSERT follows only when it touched no rows. Failures go
' to LogError; write methods then return -1, and read methods return whatever they had collected.
#Region "Imports"
Imports System.Collections.ObjectModel
Imports System.Collections.Concurrent
Imports System.Data.Common
Imports System.Data.SqlClient
Imports CryptoLib

Imports SiMon_Classes
Imports SiMon_Classes.PortingFromFramework

Imports SIMON
#End Region ' Imports

Partial Public Class SQLDBHandlingSQLServer
    Inherits SQLDBHandlingBase

#Region "Write to DB"


    ''' <summary>
    ''' Schreiben einer Formel zur Datenbank
    ''' </summary>
    Public Overrides Function schreibeFormel(Formel As clsFormel) As Integer
        Dim cmdNew As New SqlClient.SqlCommand
        Try
            cmdNew.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            'Insert or Update ?
            If Formel.ID <= 0 Then
                ' Only a new formula whose name starts with "!" takes this branch. The "!" is
                ' removed from Formel.sName itself, so the caller's object keeps the shorter name.
                ' A string-typed data config with the same name and bez is upserted before the
                ' formula row is written. For example, "!Power" is stored as "Power" in both
                ' places.
                If Formel.sName.StartsWith("!"c) Then
                    Formel.sName = Formel.sName.Remove(0, 1)
                    WriteDataKonfigs(GetDKWriteInput(enumDKWriteType.upsertWithoutLastValues), New clsDataKonfig With {.sName = Formel.sName, .bez = Formel.bez, .valuetyp = clsDataKonfig.DataKonfigTyp._String}.ToList)
                End If
                'Insert
                cmdNew.CommandText = "INSERT INTO TFormel (sName,bez,formel,IstAktiv) OUTPUT Inserted.ID VALUES (@sName,@bez,@formel,@IstAktiv)"
            Else
                'Update
                cmdNew.CommandText = "UPDATE TFormel SET bez=@bez, formel=@formel,IstAktiv=@IstAktiv where sName=@sName"
            End If

            ' Both statements bind the same four parameters. In the update, sName is the key, so
            ' an existing formula cannot be renamed here: a changed sName with ID > 0 matches no
            ' row, and the method returns 0.
            cmdNew.Parameters.Clear()
            cmdNew.Parameters.AddWithValue("@sName", Formel.sName)
            cmdNew.Parameters.AddWithValue("@bez", Formel.bez)
            ' The formel column receives the result of BasicSiMonCrypt.EncryptWithParameters with
            ' FullInitInfo.CryptPW, not the plain formula text.
            cmdNew.Parameters.AddWithValue("@formel", BasicSiMonCrypt.EncryptWithParameters(Formel.formel, FullInitInfo.CryptPW, Nothing))

            cmdNew.Parameters.AddWithValue("@IstAktiv", Formel.IstAktiv)

            ' On insert, OUTPUT Inserted.ID returns the new key as a scalar, which is written back
            ' to Formel.ID. The method returns 1 when that key is positive and 0 otherwise; for
            ' example, a new key of 42 sets Formel.ID to 42 and returns 1. On update, the result
            ' is the affected row count.
            If Formel.ID <= 0 Then
                'return new ID
                Dim iRetVal As Long = Convert.ToInt64(cmdNew.ExecuteScalar())
                Formel.ID = iRetVal
                Return If(iRetVal > 0, 1, 0)
            Else
                Return cmdNew.ExecuteNonQuery
            End If
        Catch ex As Exception
            ' Any failure is logged and returns -1, which keeps it apart from 0 for "no row". This
            ' includes failures in WriteDataKonfigs or in the encryption call. If the failure
            ' comes after the "!" was removed, Formel.sName stays shortened.
            LogError(ex, True, False)
            Return -1
        Finally
            ' Finally also runs after the Return statements above, so the connection and command
            ' are released on every path.
            ReleaseSQLObjects(cmdNew.Connection, cmdNew, Nothing)
        End Try
    End Function


#Region "Knx"
    ''' <summary>
    ''' Builds one clsConfigKNXNet per TConfigKNXNet row. With _onlyActive, the filter interval&gt;0
    ''' keeps only gateways with a positive interval. Rows whose interval is 0, negative or NULL are
    ''' left out, because a NULL comparison is not true in SQL.
    ''' </summary>
    Public Overrides Function readConfigKNXNETfromDB(Optional _onlyActive As Boolean = False) As ObservableCollection(Of clsConfigKNXNet)
        Dim oResult As New ObservableCollection(Of clsConfigKNXNet)
        Dim cmdNew As New SqlClient.SqlCommand
        Dim dr As SqlClient.SqlDataReader = Nothing

        Try
            'read from db
            If _onlyActive Then
                cmdNew.CommandText = "SELECT * FROM TConfigKNXNet WHERE interval>0"
            Else
                cmdNew.CommandText = "SELECT * FROM TConfigKNXNet"
            End If
            cmdNew.Parameters.Clear()
            cmdNew.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            Dim knxNetNew As clsConfigKNXNet
            dr = cmdNew.ExecuteReader
            While dr.Read
                knxNetNew = New clsConfigKNXNet

                ' Each column is copied only when it is not DBNull. A NULL column therefore leaves
                ' the value that a new clsConfigKNXNet already holds.
                If Not IsDBNull(dr("sname")) Then knxNetNew.sname = dr("sname").ToString
                If Not IsDBNull(dr("ip")) Then knxNetNew.ip = dr("ip").ToString
                If Not IsDBNull(dr("port")) Then knxNetNew.port = CType(dr("port"), Integer)
                If Not IsDBNull(dr("ipTyp")) Then knxNetNew.ipTyp = DirectCast(dr("ipTyp"), clsConfigKNXNet.KNXipTyp)
                If Not IsDBNull(dr("interval")) Then knxNetNew.interval = CType(dr("interval"), Integer)

                oResult.Add(knxNetNew)
            End While
        Catch ex As Exception
            ' After an error, the rows read before it stay in oResult and are returned. A caller
            ' cannot tell a partial list from a complete one, and an empty table also yields an
            ' empty collection.
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmdNew.Connection, cmdNew, dr)
        End Try

        Return oResult
    End Function
    ''' <summary>
    ''' Reads every read point row without a filter. These are the rows that writeConfigKNXReadtoDB
    ''' and DeleteSingleConfigKNXReadFromDB key by refNet and refDK.
    ''' </summary>
    Public Overrides Function readConfigKNXrfromDB() As ObservableCollection(Of clsConfigKNXData)
        Dim oResult As New ObservableCollection(Of clsConfigKNXData)
        Dim cmdNew As New SqlClient.SqlCommand
        Dim dr As SqlClient.SqlDataReader = Nothing

        Try
            'read R from db
            cmdNew.CommandText = "SELECT * FROM TConfigKNXr"
            cmdNew.Parameters.Clear()
            cmdNew.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            Dim knxDataNew As clsConfigKNXData
            dr = cmdNew.ExecuteReader
            While dr.Read
                knxDataNew = New clsConfigKNXData

                If Not IsDBNull(dr("refNet")) Then knxDataNew.refNet = dr("refNet").ToString
                If Not IsDBNull(dr("refDK")) Then knxDataNew.refDK = dr("refDK").ToString
                If Not IsDBNull(dr("address")) Then knxDataNew.address = dr("address").ToString
                If Not IsDBNull(dr("KNXTyp")) Then knxDataNew.KNXTyp = dr("KNXTyp").ToString
                ' doRequest exists only on read points. The write point loader below never sets
                ' it, so write points keep the default value.
                If Not IsDBNull(dr("doRequest")) Then knxDataNew.doRequest = CType(dr("doRequest"), Integer)

                oResult.Add(knxDataNew)
            End While


        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmdNew.Connection, cmdNew, dr)
        End Try

        Return oResult
    End Function
    ''' <summary>
    ''' Maps TConfigKNXw the same way as the read points, except for the doRequest column.
    ''' </summary>
    Public Overrides Function readConfigKNXwfromDB() As ObservableCollection(Of clsConfigKNXData)
        Dim oResult As New ObservableCollection(Of clsConfigKNXData)
        Dim cmdNew As New SqlClient.SqlCommand
        Dim dr As SqlClient.SqlDataReader = Nothing

        Try
            'read W from db
            cmdNew.CommandText = "SELECT * FROM TConfigKNXw"
            cmdNew.Parameters.Clear()
            cmdNew.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            Dim knxDataNew As clsConfigKNXData
            dr = cmdNew.ExecuteReader
            While dr.Read
                knxDataNew = New clsConfigKNXData

                If Not IsDBNull(dr("refNet")) Then knxDataNew.refNet = dr("refNet").ToString
                If Not IsDBNull(dr("refDK")) Then knxDataNew.refDK = dr("refDK").ToString
                If Not IsDBNull(dr("address")) Then knxDataNew.address = dr("address").ToString
                If Not IsDBNull(dr("KNXTyp")) Then knxDataNew.KNXTyp = dr("KNXTyp").ToString

                oResult.Add(knxDataNew)
            End While


        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmdNew.Connection, cmdNew, dr)
        End Try

        Return oResult
    End Function
    ''' <summary>
    ''' Upsert keyed by sName: the UPDATE runs first, and the INSERT runs only if it matched
    ''' nothing. For a new gateway "GW1", the UPDATE returns 0, the INSERT returns 1, and the method
    ''' returns 1.
    ''' </summary>
    Public Overrides Function writeConfigKNXNETtoDB(knxNet As clsConfigKNXNet) As Integer
        Dim cmdNew As New SqlClient.SqlCommand
        Try
            cmdNew.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            Dim ir As Integer = 0

            cmdNew.CommandText = "UPDATE TCONFIGKNXNET SET SNAME=@sname, IP=@ip, PORT=@port, IPTYP=@iptyp, INTERVAL=@interval  where SNAME=@sname"
            cmdNew.Parameters.Clear()
            cmdNew.Parameters.AddWithValue("@sname", knxNet.sname)
            cmdNew.Parameters.AddWithValue("@ip", knxNet.ip)
            cmdNew.Parameters.AddWithValue("@port", knxNet.port)
            cmdNew.Parameters.AddWithValue("@iptyp", knxNet.ipTyp)
            cmdNew.Parameters.AddWithValue("@interval", knxNet.interval)
            ir = cmdNew.ExecuteNonQuery

            ' The parameter collection is not cleared, so the INSERT reuses the five values
            ' already bound for the UPDATE.
            If ir = 0 Then
                cmdNew.CommandText = "INSERT INTO TCONFIGKNXNET (SNAME, IP, PORT, IPTYP, INTERVAL) VALUES (@sname, @ip, @port, @iptyp, @interval)"
                ir = cmdNew.ExecuteNonQuery
            End If

            ' The result is either the INSERT count or the UPDATE count. The UPDATE count can be
            ' above 1 if several rows share the same sName.
            Return ir
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSQLObjects(cmdNew.Connection, cmdNew, Nothing)
        End Try
    End Function
    Public Overrides Function writeConfigKNXReadtoDB(knxRead As clsConfigKNXData) As Integer
        Dim cmdNew As New SqlClient.SqlCommand
        Try
            cmdNew.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            Dim ir As Integer = 0

            ' The update matches on REFNET and REFDK, so only the read point of that data
            ' point on that gateway gets these values. The insert runs only when no such
            ' read point row exists yet.
            cmdNew.CommandText = "UPDATE TCONFIGKNXR SET REFNET=@refnet, ADDRESS=@address, KNXTYP=@knxtyp, REFDK=@refdk, DOREQUEST=@dorequest where REFNET=@refnet AND REFDK=@refdk"
            cmdNew.Parameters.Clear()
            cmdNew.Parameters.AddWithValue("@refnet", knxRead.refNet)
            cmdNew.Parameters.AddWithValue("@address", knxRead.address)
            cmdNew.Parameters.AddWithValue("@knxtyp", knxRead.KNXTyp)
            cmdNew.Parameters.AddWithValue("@refdk", knxRead.refDK)
            cmdNew.Parameters.AddWithValue("@dorequest", knxRead.doRequest)


            ' Same parameter reuse as for gateways: if this UPDATE affects 0 rows, the INSERT
            ' below runs with the same five bound values.
            ir = cmdNew.ExecuteNonQuery

            If ir = 0 Then
                cmdNew.CommandText = "INSERT INTO TCONFIGKNXR (REFNET, ADDRESS, KNXTYP, REFDK, DOREQUEST) VALUES (@refnet, @address, @knxtyp, @refdk, @dorequest)"
                ir = cmdNew.ExecuteNonQuery
            End If

            ' Returns 1 after an insert, or the number of rows that matched refNet and refDK on
            ' update.
            Return ir
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSQLObjects(cmdNew.Connection, cmdNew, Nothing)
        End Try
    End Function
    Public Overrides Function writeConfigKNXWritetoDB(knxWrite As clsConfigKNXData) As Integer
        Dim cmdNew As New SqlClient.SqlCommand
        Try
            cmdNew.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            Dim ir As Integer = 0

            ' As with read points, the update matches on REFNET and REFDK and overwrites
            ' only the write point of that data point on that gateway.
            cmdNew.CommandText = "UPDATE TCONFIGKNXW SET REFNET=@refnet, ADDRESS=@address, KNXTYP=@knxtyp, REFDK=@refdk where REFNET=@refnet AND REFDK=@refdk"
            cmdNew.Parameters.Clear()
            cmdNew.Parameters.AddWithValue("@refnet", knxWrite.refNet)
            cmdNew.Parameters.AddWithValue("@address", knxWrite.address)
            cmdNew.Parameters.AddWithValue("@knxtyp", knxWrite.KNXTyp)
            cmdNew.Parameters.AddWithValue("@refdk", knxWrite.refDK)
            ' Only four parameters are bound here, because write point rows have no DOREQUEST
            ' column in these statements.
            ir = cmdNew.ExecuteNonQuery

            If ir = 0 Then
                cmdNew.CommandText = "INSERT INTO TCONFIGKNXW (REFNET, ADDRESS, KNXTYP, REFDK) VALUES (@refnet, @address, @knxtyp, @refdk)"
                ir = cmdNew.ExecuteNonQuery
            End If

            Return ir
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSQLObjects(cmdNew.Connection, cmdNew, Nothing)
        End Try

    End Function
    ''' <summary>
    ''' Removes every gateway row with this sName and returns the count: 0 when none matched, -1 on
    ''' error. Read and write point rows that refer to the gateway through refNet are not touched by
    ''' this method.
    ''' </summary>
    Public Overrides Function DeleteSingleConfigKNXNetFromDB(knxnet As clsConfigKNXNet) As Integer
        Dim cmdNew As New SqlClient.SqlCommand
        Try
            cmdNew.CommandText = "DELETE FROM TCONFIGKNXNET WHERE SNAME = @sname"
            cmdNew.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            cmdNew.Parameters.Clear()
            cmdNew.Parameters.AddWithValue("@sname", knxnet.sname)
            Return cmdNew.ExecuteNonQuery
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseDBObjects(cmdNew.Connection, cmdNew, Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Deletes the read point row with this refNet and refDK, the key writeConfigKNXReadtoDB
    ''' matches on. Returns the count.
    ''' </summary>
    Public Overrides Function DeleteSingleConfigKNXReadFromDB(knxRead As clsConfigKNXData) As Integer
        Dim cmdNew As New SqlClient.SqlCommand
        Try
            cmdNew.CommandText = "DELETE FROM TCONFIGKNXR WHERE REFNET = @refnet AND REFDK = @refdk"
            cmdNew.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            cmdNew.Parameters.Clear()
            cmdNew.Parameters.AddWithValue("@refnet", knxRead.refNet)
            cmdNew.Parameters.AddWithValue("@refdk", knxRead.refDK)
            Return cmdNew.ExecuteNonQuery
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseDBObjects(cmdNew.Connection, cmdNew, Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Deletes the write point row with this refNet and refDK. Returns the count.
    ''' </summary>
    Public Overrides Function DeleteSingleConfigKNXWriteFromDB(knxWrite As clsConfigKNXData) As Integer
        Dim cmdNew As New SqlClient.SqlCommand
        Try
            cmdNew.CommandText = "DELETE FROM TCONFIGKNXW WHERE REFNET = @refnet AND REFDK = @refdk"
            cmdNew.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            cmdNew.Parameters.Clear()
            cmdNew.Parameters.AddWithValue("@refnet", knxWrite.refNet)
            cmdNew.Parameters.AddWithValue("@refdk", knxWrite.refDK)
            Return cmdNew.ExecuteNonQuery
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseDBObjects(cmdNew.Connection, cmdNew, Nothing)
        End Try
    End Function
#End Region 'KNX

#Region "000 Lastgang"

    ''' <summary>
    ''' Schreiben Lastgang to DB
    ''' </summary>
    Public Overrides Function schreibeLastgang(ByRef Lastgang As clsLastgang) As Long
        ' A Nothing argument returns 0 before any connection is opened. Callers therefore see 0
        ' for no input, -1 for an error, and otherwise the profile's ID.
        If Lastgang Is Nothing Then Return 0

        Dim lRetVal As Long = -1

        Dim cmdNew As New SqlClient.SqlCommand
        Try
            cmdNew.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            cmdNew.Parameters.Clear()

            ' ID <= 0 selects INSERT. @sName is bound in both branches: the INSERT stores it as a
            ' column, and the UPDATE uses it only in the WHERE clause.
            If Lastgang.ID <= 0 Then
                ' Insert at SQLSERVER
                cmdNew.CommandText = "INSERT INTO TLastgang (sName,refSName,bez,calculations,lastValueUpdate,calcIntervalBegin,calcIntervalEnd,calcMode,autoCalc) OUTPUT Inserted.ID VALUES (@sName,@refSName,@bez,@calculations,@lastValueUpdate,@calcIntervalBegin,@calcIntervalEnd,@calcMode,@autoCalc)"
                cmdNew.Parameters.AddWithValue("@sName", Lastgang.SName)
            Else
                cmdNew.CommandText = "UPDATE TLastgang SET refSName=@refSName,bez=@bez,calculations=@calculations,lastValueUpdate=@lastValueUpdate,calcIntervalBegin=@calcIntervalBegin,calcIntervalEnd=@calcIntervalEnd,calcMode=@calcMode,autoCalc=@autoCalc where sName=@sName"
                cmdNew.Parameters.AddWithValue("@sName", Lastgang.SName)
            End If

            ' These eight parameters are shared by both statements. Their names must match the
            ' placeholders in whichever CommandText was chosen above.
            cmdNew.Parameters.AddWithValue("@refSName", Lastgang.RefSName)
            cmdNew.Parameters.AddWithValue("@bez", Lastgang.Bez)
            cmdNew.Parameters.AddWithValue("@calculations", Lastgang.Calculations)
            cmdNew.Parameters.AddWithValue("@lastValueUpdate", Lastgang.LastValueUpdate)
            cmdNew.Parameters.AddWithValue("@calcIntervalBegin", Lastgang.CalcIntervalBegin)
            cmdNew.Parameters.AddWithValue("@calcIntervalEnd", Lastgang.CalcIntervalEnd)
            cmdNew.Parameters.AddWithValue("@calcMode", Lastgang.CalcMode)
            cmdNew.Parameters.AddWithValue("@autoCalc", Lastgang.AutoCalc)

            ' On insert, the key returned by OUTPUT Inserted.ID is written into Lastgang.ID, so
            ' the caller's object now carries it. On update, the row count is discarded.
            If Lastgang.ID <= 0 Then
                Lastgang.ID = Convert.ToInt64(cmdNew.ExecuteScalar())
            Else
                cmdNew.ExecuteNonQuery()
            End If

            ' On the update path, this is the existing ID, even when no row with that sName was
            ' found.
            lRetVal = Lastgang.ID
        Catch ex As Exception
            LogError(ex, True, False)
            Return -1
        Finally
            ReleaseSQLObjects(cmdNew.Connection, cmdNew, Nothing)
        End Try

        Return lRetVal
    End Function

    ''' <summary>
    ''' Loads every load profile in sName order into a BlockingCollection, one clsLastgang per row.
    ''' </summary>
    Public Overrides Function LoadAllLastgaenge() As BlockingCollection(Of clsLastgang)
        Dim colLastgang As New BlockingCollection(Of clsLastgang)
        Dim cmdNew As New SqlClient.SqlCommand
        Dim dr As SqlClient.SqlDataReader = Nothing
        Try
            cmdNew.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")
            cmdNew.CommandText = "SELECT * FROM TLastgang ORDER BY sName"
            cmdNew.Parameters.Clear()
            dr = cmdNew.ExecuteReader
            While dr.Read
                Dim newLG As New clsLastgang
                ' ID is the only column read without a DBNull check. A NULL ID would throw here,
                ' and loading would stop at that row.
                newLG.ID = Convert.ToInt64(dr("ID"))
                If Not IsDBNull(dr("sName")) Then newLG.SName = dr("sName").ToString
                If Not IsDBNull(dr("refSName")) Then newLG.RefSName = dr("refSName").ToString
                If Not IsDBNull(dr("bez")) Then newLG.Bez = dr("bez").ToString
                If Not IsDBNull(dr("calculations")) Then newLG.Calculations = dr("calculations").ToString
                ' The three timestamps go through Convert.ToDateTime. A NULL column keeps the
                ' value that a new clsLastgang already holds.
                If Not IsDBNull(dr("lastValueUpdate")) Then newLG.LastValueUpdate = Convert.ToDateTime(dr("lastValueUpdate"))
                If Not IsDBNull(dr("calcIntervalBegin")) Then newLG.CalcIntervalBegin = Convert.ToDateTime(dr("calcIntervalBegin"))
                If Not IsDBNull(dr("calcIntervalEnd")) Then newLG.CalcIntervalEnd = Convert.ToDateTime(dr("calcIntervalEnd"))
                ' calcMode and autoCalc are converted with CType to the enums CalculationMode and
                ' AutoCalcType, which are declared on clsLastgang.
                If Not IsDBNull(dr("calcMode")) Then newLG.CalcMode = CType(dr("calcMode"), clsLastgang.CalculationMode)
                If Not IsDBNull(dr("autoCalc")) Then newLG.AutoCalc = CType(dr("autoCalc"), clsLastgang.AutoCalcType)

                colLastgang.Add(newLG)
            End While
        Catch ex As Exception
            ' As with the KNX loaders, profiles read before an error remain in colLastgang and are
            ' returned.
            LogError(ex, True, False)
        Finally
            ReleaseSQLObjects(cmdNew.Connection, cmdNew, dr)
        End Try

        Return colLastgang

    End Function

#End Region 'Lastgang

#End Region ' Write to DB

End Class
