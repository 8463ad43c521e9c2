' Reads and writes configuration rows in a Firebird database for KNX links and for load profiles,
' mapping each row to or from one object. Every method opens its own connection through
' GetNewFBConnection and builds one FbCommand. It releases both in a Finally block, so no
' connection outlives a call. Errors never propagate: each method passes the exception to LogError
' and returns what it has so far, either a partly filled collection, -1 or Nothing. The KNX read
' and write tables are keyed by the pair REFNET/REFDK in both the upsert and the delete methods,
' and load profiles are keyed by sName.
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports FirebirdSql.Data.FirebirdClient
Imports SiMon_Classes
Imports SiMon_Classes.clsLastgang
Imports SIMON

Partial Public Class SQLDBHandlingFirebird
    Inherits SQLDBHandlingBase



    ''' <summary>
    ''' Loads every row of TConfigKNXr into a new collection. If reading fails midway, the rows
    ''' already read are still returned, so a caller cannot tell a partial load from a full one.
    ''' </summary>
    Public Overrides Function readConfigKNXrfromDB() As ObservableCollection(Of clsConfigKNXData)

        Dim cfgKNXr As New ObservableCollection(Of clsConfigKNXData)

        Dim fbCom As New FbCommand
        Dim fbReader As FbDataReader = Nothing

        Try
            fbCom.CommandText = "SELECT * FROM TConfigKNXr"
            fbCom.Parameters.Clear()
            fbCom.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            fbReader = fbCom.ExecuteReader

            While fbReader.Read

                Dim tmpKNX As New clsConfigKNXData
                ' A NULL column is skipped, which leaves the property at whatever default
                ' clsConfigKNXData gives it rather than an empty string.
                If Not IsDBNull((fbReader.Item("refNet"))) Then tmpKNX.refNet = fbReader.Item("refNet").ToString
                If Not IsDBNull((fbReader.Item("refDK"))) Then tmpKNX.refDK = fbReader.Item("refDK").ToString
                If Not IsDBNull((fbReader.Item("address"))) Then tmpKNX.address = fbReader.Item("address").ToString
                If Not IsDBNull((fbReader.Item("KNXTyp"))) Then tmpKNX.KNXTyp = fbReader.Item("KNXTyp").ToString
                ' doRequest is the one numeric column here and goes through CInt. A value that
                ' CInt cannot convert throws, which ends the loop and returns only the earlier
                ' rows.
                If Not IsDBNull((fbReader.Item("doRequest"))) Then tmpKNX.doRequest = CInt(fbReader.Item("doRequest"))
                cfgKNXr.Add(tmpKNX)

            End While
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(fbCom.Connection, fbCom, fbReader)
        End Try

        Return cfgKNXr

    End Function

    ''' <summary>
    ''' Works the same way as readConfigKNXrfromDB, but for TConfigKNXw, and reads no doRequest
    ''' column.
    ''' </summary>
    Public Overrides Function readConfigKNXwfromDB() As ObservableCollection(Of clsConfigKNXData)

        Dim cfgKNXw As New ObservableCollection(Of clsConfigKNXData) ' Config für KNX-Telegramm schreiben
        Dim fbCom As New FbCommand
        Dim fbReader As FbDataReader = Nothing

        Try
            fbCom.CommandText = "SELECT * FROM TConfigKNXw"
            fbCom.Parameters.Clear()
            fbCom.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            fbReader = fbCom.ExecuteReader

            While fbReader.Read

                Dim tmpKNX As New clsConfigKNXData
                If Not IsDBNull((fbReader.Item("refNet"))) Then tmpKNX.refNet = fbReader.Item("refNet").ToString
                If Not IsDBNull((fbReader.Item("refDK"))) Then tmpKNX.refDK = fbReader.Item("refDK").ToString
                If Not IsDBNull((fbReader.Item("address"))) Then tmpKNX.address = fbReader.Item("address").ToString
                If Not IsDBNull((fbReader.Item("KNXTyp"))) Then tmpKNX.KNXTyp = fbReader.Item("KNXTyp").ToString
                cfgKNXw.Add(tmpKNX)

            End While
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(fbCom.Connection, fbCom, fbReader)

        End Try

        Return cfgKNXw

    End Function

    ''' <summary>
    ''' Upserts one KNX network entry with Firebird's UPDATE OR INSERT. A row whose SNAME equals
    ''' knxNet.sname is overwritten; otherwise a new row is added. The return value is the affected
    ''' row count from ExecuteNonQuery, or -1 when an exception was logged.
    ''' </summary>
    Public Overrides Function writeConfigKNXNETtoDB(knxNet As clsConfigKNXNet) As Integer

        Dim fbCom As New FbCommand

        Try
            fbCom.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            ' MATCHING (sname) makes sname the identity of the entry. Renaming an entry therefore
            ' adds a second row instead of changing the first.
            fbCom.CommandText = "UPDATE Or INSERT INTO TCONFIGKNXNET (SNAME, IP, PORT, IPTYP, INTERVAl) VALUES (@sname, @ip, @port ,@iptyp ,@interval) MATCHING (sname)"
            fbCom.Parameters.Add("@sname", knxNet.sname)
            fbCom.Parameters.Add("@ip", knxNet.ip)
            fbCom.Parameters.Add("@port", knxNet.port)
            fbCom.Parameters.Add("@iptyp", knxNet.ipTyp)
            fbCom.Parameters.Add("@interval", knxNet.interval)
            return fbCom.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
            return -1
        Finally
            ReleaseFBObjects(fbCom.Connection, fbCom, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Upserts a KNX read entry matched on the pair REFNET/REFDK, so one network can hold at most
    ''' one entry per refDK through this path. Returns the affected row count, or -1 after a logged
    ''' error.
    ''' </summary>
    Public Overrides Function writeConfigKNXReadtoDB(knxRead As clsConfigKNXData) As Integer

        Dim fbCom As New FbCommand

        Try
            fbCom.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            fbCom.CommandText = "UPDATE Or INSERT INTO TCONFIGKNXR (ID, REFNET, ADDRESS, KNXTYP, REFDK, DOREQUEST) VALUES (@id, @refnet, @address, @knxtyp, @refdk, @dorequest) MATCHING (REFNET, REFDK)"
            ' The ID parameter is always given the constant 0. No value from knxRead is passed for
            ' it.
            fbCom.Parameters.Add("@id", 0)
            fbCom.Parameters.Add("@refnet", knxRead.refNet)
            fbCom.Parameters.Add("@address", knxRead.address)
            fbCom.Parameters.Add("@knxtyp", knxRead.KNXTyp)
            fbCom.Parameters.Add("@refdk", knxRead.refDK)
            fbCom.Parameters.Add("@dorequest", knxRead.doRequest)
            return fbCom.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
            return -1
        Finally
            ReleaseFBObjects(fbCom.Connection, fbCom, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Works the same way as writeConfigKNXReadtoDB for TCONFIGKNXW, but without a DOREQUEST
    ''' column. It matches on the same REFNET/REFDK pair.
    ''' </summary>
    Public Overrides Function writeConfigKNXWritetoDB(knxWrite As clsConfigKNXData) As Integer

        Dim fbCom As New FbCommand

        Try
            fbCom.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            fbCom.CommandText = "UPDATE Or INSERT INTO TCONFIGKNXW (ID, REFNET, ADDRESS, KNXTYP, REFDK) VALUES (@id, @refnet, @address, @knxtyp, @refdk) MATCHING (REFNET, REFDK)"
            fbCom.Parameters.Add("@id", 0)
            fbCom.Parameters.Add("@refnet", knxWrite.refNet)
            fbCom.Parameters.Add("@address", knxWrite.address)
            fbCom.Parameters.Add("@knxtyp", knxWrite.KNXTyp)
            fbCom.Parameters.Add("@refdk", knxWrite.refDK)
            return fbCom.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
            return -1
        Finally
            ReleaseFBObjects(fbCom.Connection, fbCom, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Deletes the network entry whose SNAME equals knxnet.sname and returns the number of rows
    ''' removed. That is 0 when no row matches, and -1 after a logged error.
    ''' </summary>
    Public Overrides Function DeleteSingleConfigKNXNetFromDB(knxnet As clsConfigKNXNet) As Integer
        Dim fbCom As New FbCommand
        Try
            fbCom.CommandText = "DELETE FROM TCONFIGKNXNET WHERE SNAME = @sname"
            fbCom.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            fbCom.Parameters.Clear()
            fbCom.Parameters.AddWithValue("@sname", knxnet.sname)
            return fbCom.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
            return -1
        Finally
            ' Cleanup here goes through ReleaseDBObjects, where the other methods use
            ' ReleaseFBObjects. Both receive the same connection and command.
            ReleaseDBObjects(fbCom.Connection, fbCom, Nothing)
        End Try
    End Function

    Public Overrides Function DeleteSingleConfigKNXReadFromDB(knxRead As clsConfigKNXData) As Integer
        Dim fbCom As New FbCommand
        Try
            ' The row is matched on REFNET and REFDK, the key writeConfigKNXReadtoDB matches on.
            ' The return value is the number of rows removed.
            fbCom.CommandText = "DELETE FROM TCONFIGKNXR WHERE REFNET = @refnet AND REFDK = @refdk"
            fbCom.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            fbCom.Parameters.Clear()
            fbCom.Parameters.AddWithValue("@refnet", knxRead.refNet)
            fbCom.Parameters.AddWithValue("@refdk", knxRead.refDK)
            return fbCom.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
            return -1
        Finally
            ReleaseDBObjects(fbCom.Connection, fbCom, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Returns the number of rows removed, 0 when nothing matches, or -1 after a logged error.
    ''' </summary>
    Public Overrides Function DeleteSingleConfigKNXWriteFromDB(knxWrite As clsConfigKNXData) As Integer
        Dim fbCom As New FbCommand
        Try
            ' The row is matched on REFNET and REFDK, the key writeConfigKNXWritetoDB matches on.
            fbCom.CommandText = "DELETE FROM TCONFIGKNXW WHERE REFNET = @refnet AND REFDK = @refdk"
            fbCom.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            fbCom.Parameters.Clear()
            fbCom.Parameters.AddWithValue("@refnet", knxWrite.refNet)
            fbCom.Parameters.AddWithValue("@refdk", knxWrite.refDK)
            return fbCom.ExecuteNonQuery()
        Catch ex As Exception
            LogError(ex, True, False)
            return -1
        Finally
            ReleaseDBObjects(fbCom.Connection, fbCom, Nothing)
        End Try
    End Function

#Region "Lastgäng"

    ''' <summary>
    ''' Stores one load profile and returns its ID. The return value is 0 for a Nothing argument and
    ''' -1 when an exception was logged. An ID of 0 or less means the profile is new and is
    ''' inserted; any positive ID means an existing profile is updated.
    ''' </summary>
    Public Overrides Function schreibeLastgang(ByRef Lastgang As clsLastgang) As Long
        If Lastgang Is Nothing Then Return 0

        ' The value stays -1 unless the command runs to completion, so -1 on return marks a failed
        ' write.
        Dim rowcount As Long = -1
        Dim fbCom As New FbCommand

        Try
            fbCom.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            fbCom.Parameters.Clear()
            If Lastgang.ID <= 0 Then
                ' The RETURNING ID clause makes the insert hand back the ID the database assigned,
                ' which ExecuteScalar reads below.
                fbCom.CommandText = "INSERT INTO TLastgang (sName,refSName,bez,calculations,lastValueUpdate,calcIntervalBegin,calcIntervalEnd,calcMode,autoCalc) VALUES (@sName,@refSName,@bez,@calculations,@lastValueUpdate,@calcIntervalBegin,@calcIntervalEnd,@calcMode,@autoCalc) returning ID"
                fbCom.Parameters.AddWithValue("@sName", Lastgang.SName)
            Else


                ' The update finds its row by sName, not by ID, and sName is not in the SET list.
                ' A profile whose SName was changed in memory therefore updates whichever row
                ' carries the new name, or no row at all, while the method still returns its ID.
                fbCom.CommandText = "UPDATE TLastgang SET refSName=@refSName,bez=@bez,calculations=@calculations,lastValueUpdate=@lastValueUpdate,calcIntervalBegin=@calcIntervalBegin,calcIntervalEnd=@calcIntervalEnd,calcMode=@calcMode,autoCalc=@autoCalc where sName=@sName"
                fbCom.Parameters.AddWithValue("@sName", Lastgang.SName)
            End If

            ' These parameters are shared by both statements, so they are added once after the
            ' branch. Only @sName differs in position between the INSERT and the UPDATE text.
            fbCom.Parameters.AddWithValue("@refSName", Lastgang.RefSName)
            fbCom.Parameters.AddWithValue("@bez", Lastgang.Bez)
            fbCom.Parameters.AddWithValue("@calculations", Lastgang.Calculations)
            fbCom.Parameters.AddWithValue("@lastValueUpdate", Lastgang.LastValueUpdate)
            fbCom.Parameters.AddWithValue("@calcIntervalBegin", Lastgang.CalcIntervalBegin)
            fbCom.Parameters.AddWithValue("@calcIntervalEnd", Lastgang.CalcIntervalEnd)
            fbCom.Parameters.AddWithValue("@calcMode", Lastgang.CalcMode)
            fbCom.Parameters.AddWithValue("@autoCalc", Lastgang.AutoCalc)


            ' For example, a new profile with ID 0 is inserted, and the database returns 17.
            ' Lastgang.ID becomes 17 and 17 is returned. The next call with the same object then
            ' takes the UPDATE branch.
            If Lastgang.ID <= 0 Then
                Lastgang.ID = Convert.ToInt64(fbCom.ExecuteScalar())
                rowcount = Lastgang.ID
            Else
                ' The row count from the update is discarded, so an update that matched no row
                ' still returns the profile's ID.
                fbCom.ExecuteNonQuery()
                rowcount = Lastgang.ID
            End If

        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(fbCom.Connection, fbCom, Nothing)
        End Try

        Return rowcount
    End Function

    ''' <summary>
    ''' Loads every load profile sorted by sName into a BlockingCollection. Rows read before an
    ''' error are kept and returned.
    ''' </summary>
    Public Overrides Function LoadAllLastgaenge() As BlockingCollection(Of clsLastgang)

        Dim Lastgaenge As New BlockingCollection(Of clsLastgang)

        Dim fbCom As New FbCommand
        Dim fbReader As FbDataReader = Nothing

        Try
            fbCom.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            fbCom.CommandText = "SELECT * FROM TLastgang ORDER BY sName"
            fbCom.Parameters.Clear()

            fbReader = fbCom.ExecuteReader

            Dim tmpLastgang As clsLastgang
            While fbReader.Read

                tmpLastgang = New clsLastgang

                ' ID is converted without a NULL check. A NULL ID makes Convert.ToInt64 throw,
                ' which stops the load at that row.
                tmpLastgang.ID = Convert.ToInt64(fbReader.Item("ID"))

                If Not IsDBNull((fbReader.Item("sName"))) Then tmpLastgang.SName = fbReader.Item("sName").ToString
                If Not IsDBNull((fbReader.Item("refSName"))) Then tmpLastgang.RefSName = fbReader.Item("refSName").ToString
                If Not IsDBNull((fbReader.Item("bez"))) Then tmpLastgang.Bez = fbReader.Item("bez").ToString
                If Not IsDBNull((fbReader.Item("calculations"))) Then tmpLastgang.Calculations = fbReader.Item("calculations").ToString
                ' The three date columns go through Convert.ToDateTime. A NULL leaves the property
                ' at its default from clsLastgang.
                If Not IsDBNull((fbReader.Item("lastValueUpdate"))) Then tmpLastgang.LastValueUpdate = Convert.ToDateTime(fbReader.Item("lastValueUpdate"))
                If Not IsDBNull((fbReader.Item("calcIntervalBegin"))) Then tmpLastgang.CalcIntervalBegin = Convert.ToDateTime(fbReader.Item("calcIntervalBegin"))
                If Not IsDBNull((fbReader.Item("calcIntervalEnd"))) Then tmpLastgang.CalcIntervalEnd = Convert.ToDateTime(fbReader.Item("calcIntervalEnd"))
                ' calcMode and autoCalc are stored as integers and cast straight to their enums.
                ' An integer with no named member still casts without an error and keeps its
                ' numeric value.
                If Not IsDBNull((fbReader.Item("calcMode"))) Then tmpLastgang.CalcMode = CType(CInt(fbReader.Item("calcMode")), CalculationMode)
                If Not IsDBNull((fbReader.Item("autoCalc"))) Then tmpLastgang.AutoCalc = CType(CInt(fbReader.Item("autoCalc")), AutoCalcType)

                Lastgaenge.Add(tmpLastgang)

            End While
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(fbCom.Connection, fbCom, fbReader)
        End Try

        Return Lastgaenge



    End Function


    ''' <summary>
    ''' Looks up the load profile with the given sName using the same column mapping as
    ''' LoadAllLastgaenge. Rows are collected into a list, and only the first is returned. The
    ''' result is Nothing when no row matches or when an error occurs before the first row is read.
    ''' </summary>
    Public Overrides Function LoadSingleLastgang(sname As String) As clsLastgang

        Dim LastgangList As New ObservableCollection(Of clsLastgang)

        Dim fbCom As New FbCommand
        Dim fbReader As FbDataReader = Nothing

        Try
            fbCom.Connection = GetNewFBConnection(DBConnectionType.Config, True, "")
            ' ORDER BY sName has no effect on which row comes first, because the WHERE clause
            ' already fixes sName to a single value.
            fbCom.CommandText = "SELECT * FROM TLastgang WHERE sName=@sName ORDER BY sName"
            fbCom.Parameters.Clear()

            fbCom.Parameters.AddWithValue("@sName", sname)
            fbReader = fbCom.ExecuteReader

            Dim tmpLastgang As clsLastgang
            While fbReader.Read

                tmpLastgang = New clsLastgang

                tmpLastgang.ID = Convert.ToInt64(fbReader.Item("ID"))

                If Not IsDBNull((fbReader.Item("sName"))) Then tmpLastgang.SName = fbReader.Item("sName").ToString
                If Not IsDBNull((fbReader.Item("refSName"))) Then tmpLastgang.RefSName = fbReader.Item("refSName").ToString
                If Not IsDBNull((fbReader.Item("bez"))) Then tmpLastgang.Bez = fbReader.Item("bez").ToString
                If Not IsDBNull((fbReader.Item("calculations"))) Then tmpLastgang.Calculations = fbReader.Item("calculations").ToString
                If Not IsDBNull((fbReader.Item("lastValueUpdate"))) Then tmpLastgang.LastValueUpdate = Convert.ToDateTime(fbReader.Item("lastValueUpdate"))
                If Not IsDBNull((fbReader.Item("calcIntervalBegin"))) Then tmpLastgang.CalcIntervalBegin = Convert.ToDateTime(fbReader.Item("calcIntervalBegin"))
                If Not IsDBNull((fbReader.Item("calcIntervalEnd"))) Then tmpLastgang.CalcIntervalEnd = Convert.ToDateTime(fbReader.Item("calcIntervalEnd"))
                If Not IsDBNull((fbReader.Item("calcMode"))) Then tmpLastgang.CalcMode = CType(CInt(fbReader.Item("calcMode")), CalculationMode)
                If Not IsDBNull((fbReader.Item("autoCalc"))) Then tmpLastgang.AutoCalc = CType(CInt(fbReader.Item("autoCalc")), AutoCalcType)

                LastgangList.Add(tmpLastgang)

            End While
        Catch ex As Exception
            LogError(ex, True, False)
        Finally
            ReleaseFBObjects(fbCom.Connection, fbCom, fbReader)
        End Try

        ' FirstOrDefault on the local list gives Nothing for an empty list. If several rows share
        ' the name, all but the first are dropped.
        Return LastgangList.FirstOrDefault

    End Function


#End Region


End Class
