' Stores and loads configuration rows in a Firebird database: it deletes BACnet property and
' transport rows, loads, deletes and saves UDP receive entries, and reads and writes Beckhoff
' instances together with their read and write blocks. Each method opens its own config connection
' through GetNewFBConnection, runs parameterised SQL on a single FbCommand, and releases
' connection, command and reader in its Finally block. Errors are logged through modLogWrapperDB.
' Integer-returning methods then give -1, while loaders return whatever they had collected.
' Beckhoff loading runs in two phases: all instances first, then one block query per instance on
' the same command.
#Region "Imports"

Imports FirebirdSql.Data.FirebirdClient
Imports System.Collections.ObjectModel
Imports SiMon_Classes

#End Region ' Imports

#Region "Public Module FB_DB"

Partial Public Class SQLDBHandlingFirebird
    Inherits SIMON.SQLDBHandlingBase

#Region "BACnetProp"

    ''' <summary>
    ''' Delete single Property
    ''' </summary>
    Public Overrides Function DeleteSingleBACnetPropFromDB(prop As SiMon_Classes.clsBACnetProperty) As Integer
        ' Created before the Try so the Finally block can still reach the command and its
        ' connection when an exception is thrown.
        Dim cmd As New FbCommand

        Try
            cmd.Connection = GetNewFBConnection(DBConnectionType.Config, True)

            ' The row is matched on REFDK and INSTANCE, the key writeConfigBACnetProptoDB matches
            ' on, so the device's other properties stay.
            cmd.CommandText = "DELETE FROM TCONFIGBACNETPROP " &
                              "WHERE REFDK = @refdk AND INSTANCE = @instance"

            cmd.Parameters.Clear()

            cmd.Parameters.AddWithValue("@refdk", prop.refDK)
            cmd.Parameters.AddWithValue("@instance", prop.instance)

            ' The affected row count is returned, so 0 means no row had this REFDK and INSTANCE,
            ' and 1 means one row was removed.
            DeleteSingleBACnetPropFromDB = cmd.ExecuteNonQuery

        Catch ex As Exception
            Call modLogWrapperDB.LogError(ex)
            ' -1 marks a failure, so callers can tell an error apart from a delete that matched no
            ' rows.
            DeleteSingleBACnetPropFromDB = -1
        Finally
            ReleaseDBObjects(cmd.Connection, cmd, Nothing)

        End Try

    End Function

#End Region ' BACnetProp

#Region "BACnetTransport"

    ''' <summary>
    ''' Delete single Transport
    ''' </summary>
    Public Overrides Function DeleteSingleBACnetTransportFromDB(transport As SiMon_Classes.clsBACnetTransport) As Integer
        Dim cmd As New FbCommand

        Try
            cmd.Connection = GetNewFBConnection(DBConnectionType.Config, True)

            ' Only SNAME is matched, so every transport row carrying that name is removed in one
            ' statement.
            cmd.CommandText = "DELETE FROM TCONFIGBACNETTRANSPORT " &
                              "WHERE SNAME = @sname"

            cmd.Parameters.Clear()

            cmd.Parameters.AddWithValue("@sname", transport.sname)

            DeleteSingleBACnetTransportFromDB = cmd.ExecuteNonQuery

        Catch ex As Exception
            Call modLogWrapperDB.LogError(ex)
            DeleteSingleBACnetTransportFromDB = -1
        Finally
            ReleaseDBObjects(cmd.Connection, cmd, Nothing)

        End Try

    End Function

#End Region ' Transport


#Region "BasicUDP"

    ''' <summary>
    ''' Removes UDP receive rows by name. It returns the deleted row count, 0 when the name is
    ''' absent, or -1 after a logged error.
    ''' </summary>
    Public Overrides Function DeleteBasicUDPBySName(ByVal sName As String) As Integer
        Dim cmd As New FbCommand

        Try
            cmd.Connection = GetNewFBConnection(DBConnectionType.Config, True)

            cmd.CommandText = "DELETE FROM TUDPReceive WHERE sName=@sName"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@sName", sName)
            DeleteBasicUDPBySName = cmd.ExecuteNonQuery
        Catch ex As Exception
            Call modLogWrapperDB.LogError(ex)
            DeleteBasicUDPBySName = -1
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, Nothing)
        End Try


    End Function

    Public Overrides Function LoadBasicUDP() As ObservableCollection(Of clsBasicUDP)

        Dim Data As New ObservableCollection(Of clsBasicUDP)
        Dim cmd As New FbCommand
        Dim rdr As FbDataReader = Nothing

        Try

            ' ORDER BY sName means the returned collection is sorted by name in the order the
            ' database produces.
            cmd.CommandText = "Select * FROM TUDPReceive"
            cmd.CommandText = cmd.CommandText & " ORDER BY sName"
            cmd.Parameters.Clear()
            cmd.Connection = GetNewFBConnection(DBConnectionType.Config, True)
            rdr = cmd.ExecuteReader()
            ' newUDP is rebound to each fresh newPItem inside the loop, so every element added to
            ' Data is a separate object.
            Dim newUDP As New clsBasicUDP

            While rdr.Read()

                Dim newPItem As New clsBasicUDP

                ' ID is read without a DBNull check. A NULL ID makes Convert.ToInt32 throw, which
                ' ends the loop in the Catch with only the earlier rows loaded.
                newPItem.ID = (Convert.ToInt32(rdr("ID")))
                newUDP = newPItem

                ' NULL columns are skipped, so those properties keep whatever default clsBasicUDP
                ' gives them.
                If Not IsDBNull(rdr("sName")) Then
                    newUDP.sName = rdr("sName").ToString
                End If

                If Not IsDBNull(rdr("Port")) Then
                    newUDP.Port = Convert.ToInt32(rdr("Port"))
                End If
                If Not IsDBNull(rdr("IP")) Then
                    newUDP.IP = rdr("IP").ToString
                End If

                If Not IsDBNull(rdr("refsName")) Then
                    newUDP.refsName = rdr("refsName").ToString
                End If

                If Not IsDBNull(rdr("Crypt")) Then
                    newUDP.Crypt = Convert.ToInt32(rdr("Crypt"))
                End If

                If Not IsDBNull(rdr("Aktiv")) Then
                    newUDP.Aktiv = Convert.ToInt32(rdr("Aktiv"))
                End If

                Data.Add(newUDP)

            End While

        Catch ex As Exception
            ' No rethrow follows, so the caller gets the rows gathered before the error, possibly
            ' an empty collection, rather than an exception.
            Call modLogWrapperDB.LogError(ex)
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, rdr)
        End Try

        Return Data
    End Function

    ''' <summary>
    ''' Saves an entry as an upsert in two steps keyed on sName. Example: for a name not yet stored,
    ''' the UPDATE affects 0 rows, the INSERT then affects 1, and 1 is returned.
    ''' </summary>
    Public Overrides Function schreibeBasicUDP(Data As clsBasicUDP) As Integer

        ' erster Versuch: Update
        Dim iRows As Integer = 0

        Dim cmd As New FbCommand
        Try
            cmd.Connection = GetNewFBConnection(DBConnectionType.Config, True)
            cmd.CommandText = "UPDATE TUDPReceive SET port=@port,ip=@ip,refsname=@refsname,crypt=@crypt,aktiv=@aktiv where sName=@sName"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@port", Data.Port)
            cmd.Parameters.AddWithValue("@ip", Data.IP)
            cmd.Parameters.AddWithValue("@refsname", Data.refsName)
            cmd.Parameters.AddWithValue("@crypt", Data.Crypt)
            cmd.Parameters.AddWithValue("@aktiv", Data.Aktiv)
            cmd.Parameters.AddWithValue("@sName", Data.sName)
            iRows = cmd.ExecuteNonQuery
            ' Zero updated rows is taken to mean the name is not stored yet. An existing row whose
            ' values are unchanged still counts as matched.
            If iRows = 0 Then
                ' zweiter Versuch: Insert
                cmd.CommandText = "INSERT INTO TUDPReceive (port,ip,refsname,crypt,aktiv,sname) VALUES (@port,@ip,@refsname,@crypt,@aktiv,@sname)"
                iRows = cmd.ExecuteNonQuery
            End If
            ' Returning inside the Try still runs the Finally block, so the connection is released
            ' on success too.
            Return iRows
        Catch ex As Exception
            Call modLogWrapperDB.LogError(ex)
            schreibeBasicUDP = -1
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, Nothing)
        End Try

    End Function

#Region "beckhoff"

    ''' <summary>
    ''' reads list of instances with their read and write blocks from database
    ''' </summary>
    Public Overrides Function ReadConfigBeckhoffFromDB() As ObservableCollection(Of clsConfigBeckhoffNet)

        ' bhInsts is filled completely by the instance query before any block query runs, because
        ' the command and reader are reused for the block queries.
        Dim bhInsts As New ObservableCollection(Of clsConfigBeckhoffNet)
        Dim cmd As New FbCommand
        Dim rdr As FbDataReader = Nothing
        Dim newDet As clsConfigBeckhoffNet
        Dim newBlock As clsConfigBeckhoffBlock

        Try
            cmd.CommandText = "SELECT * FROM TConfigBeckhoffInstances"

            cmd.Parameters.Clear()
            cmd.Connection = GetNewFBConnection(DBConnectionType.Config, True)

            rdr = cmd.ExecuteReader

            While rdr.Read()
                newDet = New clsConfigBeckhoffNet
                If Not IsDBNull(rdr("sname")) Then
                    newDet.sName = rdr("sname").ToString
                End If
                If Not IsDBNull(rdr("amsid")) Then
                    newDet.BeckhoffNetId = rdr("amsid").ToString
                End If
                If Not IsDBNull(rdr("interval")) Then
                    ' Integer.TryParse writes 0 into the target when the stored value does not
                    ' parse, so an unreadable interval loads as 0 rather than failing.
                    Integer.TryParse(rdr("interval"), newDet.interval)
                End If
                If Not IsDBNull(rdr("readcycle")) Then
                    Integer.TryParse(rdr("readcycle"), newDet.ReadCycle)
                End If
                If Not IsDBNull(rdr("readgrp")) Then
                    ' Group and offset values are kept as text, exactly as stored, with no numeric
                    ' conversion.
                    newDet.ReadGrp = rdr("readgrp").ToString
                End If
                If Not IsDBNull(rdr("readofs")) Then
                    newDet.ReadOfs = rdr("readofs").ToString
                End If
                If Not IsDBNull(rdr("readport")) Then
                    Integer.TryParse(rdr("readport"), newDet.ReadPort)
                End If
                If Not IsDBNull(rdr("Writecycle")) Then
                    Integer.TryParse(rdr("writecycle"), newDet.WriteCycle)
                End If
                If Not IsDBNull(rdr("writegrp")) Then
                    newDet.WriteGrp = rdr("writegrp").ToString
                End If
                If Not IsDBNull(rdr("writeofs")) Then
                    newDet.WriteOfs = rdr("writeofs").ToString
                End If
                If Not IsDBNull(rdr("writeport")) Then
                    Integer.TryParse(rdr("writeport"), newDet.WritePort)
                End If
                bhInsts.Add(newDet)

            End While
            ' Second phase: for each loaded instance, its read blocks and then its write blocks
            ' are fetched, linked by refsname equal to the instance's sName.
            For Each singleInstance In bhInsts
                ' The previous reader is closed before the same command executes a new query. On
                ' the first pass this closes the exhausted instance reader.
                rdr.Close()
                cmd.CommandText = "SELECT * FROM TConfigBeckhoffRBlocks WHERE refsname=@refsname"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@refsname", singleInstance.sName)
                rdr = cmd.ExecuteReader
                While rdr.Read()
                    ' newBlock is declared as the shared block type, so the same field-mapping
                    ' code fills read blocks here and write blocks below.
                    newBlock = New clsConfigBeckhoffReadBlock
                    If Not IsDBNull(rdr("refsname")) Then
                        newBlock.RefBeckhoffNet = rdr("refsname").ToString
                    End If
                    If Not IsDBNull(rdr("ofs")) Then
                        newBlock.Offset = rdr("ofs").ToString
                    End If
                    If Not IsDBNull(rdr("refdk")) Then
                        newBlock.RefDK = rdr("refdk").ToString
                    End If
                    If Not IsDBNull(rdr("btype")) Then
                        newBlock.BType = rdr("btype").ToString
                    End If
                    If Not IsDBNull(rdr("bdevice")) Then
                        ' Enum.TryParse leaves BeckhoffDevice at the enum's default when the
                        ' stored text matches no member.
                        [Enum].TryParse(rdr("bdevice"), newBlock.BeckhoffDevice)
                    End If
                    ' Block rows whose refsname matches no instance name are never queried, so
                    ' they do not appear in the result.
                    singleInstance.ReadBlock.Add(newBlock)
                End While
                rdr.Close()
                cmd.CommandText = "SELECT * FROM TConfigBeckhoffWBlocks WHERE refsname=@refsname"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@refsname", singleInstance.sName)
                rdr = cmd.ExecuteReader
                While rdr.Read()
                    newBlock = New clsConfigBeckhoffWriteBlock
                    If Not IsDBNull(rdr("refsname")) Then
                        newBlock.RefBeckhoffNet = rdr("refsname").ToString
                    End If
                    If Not IsDBNull(rdr("ofs")) Then
                        newBlock.Offset = rdr("ofs").ToString
                    End If
                    If Not IsDBNull(rdr("refdk")) Then
                        newBlock.RefDK = rdr("refdk").ToString
                    End If
                    If Not IsDBNull(rdr("btype")) Then
                        newBlock.BType = rdr("btype").ToString
                    End If
                    If Not IsDBNull(rdr("bdevice")) Then
                        [Enum].TryParse(rdr("bdevice"), newBlock.BeckhoffDevice)
                    End If
                    singleInstance.WriteBlock.Add(newBlock)
                End While
            Next
        Catch ex As Exception
            ' An exception stops the remaining instances. The collection is still returned, with
            ' blocks attached only to the instances processed so far.
            Call modLogWrapperDB.LogError(ex)
        Finally
            ' rdr here is the last reader opened, because each earlier one was closed before its
            ' command was re-executed.
            ReleaseFBObjects(cmd.Connection, cmd, rdr)
        End Try

        Return bhInsts
    End Function

    ''' <summary>
    ''' writes an instance with its blocks to database, will overwrite preexisting Beckhoff instances
    ''' (in MATCHING)
    ''' </summary>
    ''' <param name="beckhoffInstance"></param>
    Public Overrides Function WriteConfigBeckhoffToDB(beckhoffInstance As clsConfigBeckhoffNet) As Integer

        Dim cmd As New FbCommand
        Dim iRows As Integer = 0

        Try
            cmd.Connection = GetNewFBConnection(DBConnectionType.Config, True)
            ' Firebird's UPDATE OR INSERT ... MATCHING (SNAME) updates the row with the same SNAME
            ' if one exists, otherwise it inserts one. A second save of the same instance
            ' therefore overwrites it instead of duplicating it.
            cmd.CommandText = "UPDATE Or INSERT INTO TCONFIGBECKHOFFINSTANCES (SNAME, AMSID, INTERVAL, READCYCLE, READGRP, READOFS, READPORT, WRITECYCLE, WRITEGRP, WRITEOFS, WRITEPORT) VALUES (@sname, @amsid, @interval, @readcycle, @readgrp, @readofs, @readport, @writecycle, @writegrp, @writeofs, @writeport) MATCHING (SNAME)"
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@sname", beckhoffInstance.sName)
            cmd.Parameters.Add("@amsid", beckhoffInstance.BeckhoffNetId)
            cmd.Parameters.Add("@interval", beckhoffInstance.interval)
            cmd.Parameters.Add("@readcycle", beckhoffInstance.ReadCycle)
            cmd.Parameters.Add("@readgrp", beckhoffInstance.ReadGrp)
            cmd.Parameters.Add("@readofs", beckhoffInstance.ReadOfs)
            cmd.Parameters.Add("@readport", beckhoffInstance.ReadPort)
            cmd.Parameters.Add("@writecycle", beckhoffInstance.WriteCycle)
            cmd.Parameters.Add("@writegrp", beckhoffInstance.WriteGrp)
            cmd.Parameters.Add("@writeofs", beckhoffInstance.WriteOfs)
            cmd.Parameters.Add("@writeport", beckhoffInstance.WritePort)
            ' iRows adds up the rows touched by every statement. Example: an instance with two
            ' read blocks and one write block gives 1 + 2 + 1 = 4.
            iRows += cmd.ExecuteNonQuery
            ' Blocks are matched on REFSNAME and REFDK, so saving a block with an existing RefDK
            ' overwrites its offset, type and device. Stored blocks absent from the lists are left
            ' in place.
            cmd.CommandText = "UPDATE Or INSERT INTO TCONFIGBECKHOFFRBLOCKS (REFSNAME, OFS, REFDK, BTYPE, BDEVICE) VALUES (@refsname, @ofs, @refdk, @btype, @bdevice) MATCHING (REFSNAME, REFDK)"
            For Each beckhoffRBlock In beckhoffInstance.ReadBlock
                ' Add appends parameters, so the collection is cleared for each block before its
                ' five values are bound again.
                cmd.Parameters.Clear()
                ' REFSNAME is taken from the instance's sName, not from the block's
                ' RefBeckhoffNet, so every block is stored under the instance being written.
                cmd.Parameters.Add("@refsname", beckhoffInstance.sName)
                cmd.Parameters.Add("@ofs", beckhoffRBlock.Offset)
                cmd.Parameters.Add("@refdk", beckhoffRBlock.RefDK)
                cmd.Parameters.Add("@btype", beckhoffRBlock.BType)
                ' The BeckhoffDevice enum value is passed to the client as it is. The loader reads
                ' it back with Enum.TryParse.
                cmd.Parameters.Add("@bdevice", beckhoffRBlock.BeckhoffDevice)
                iRows += cmd.ExecuteNonQuery
            Next
            cmd.CommandText = "UPDATE Or INSERT INTO TCONFIGBECKHOFFWBLOCKS (REFSNAME, OFS, REFDK, BTYPE, BDEVICE) VALUES (@refsname, @ofs, @refdk, @btype, @bdevice) MATCHING (REFSNAME, REFDK)"
            For Each beckhoffWBlock In beckhoffInstance.WriteBlock
                cmd.Parameters.Clear()
                cmd.Parameters.Add("@refsname", beckhoffInstance.sName)
                cmd.Parameters.Add("@ofs", beckhoffWBlock.Offset)
                cmd.Parameters.Add("@refdk", beckhoffWBlock.RefDK)
                cmd.Parameters.Add("@btype", beckhoffWBlock.BType)
                cmd.Parameters.Add("@bdevice", beckhoffWBlock.BeckhoffDevice)
                iRows += cmd.ExecuteNonQuery
            Next

            Return iRows

        Catch ex As Exception
            Call modLogWrapperDB.LogError(ex)
            ' -1 signals failure even if the instance row or some blocks were already written
            ' before the exception.
            WriteConfigBeckhoffToDB = -1
        Finally
            ReleaseFBObjects(cmd.Connection, cmd, Nothing)
        End Try
    End Function

#End Region ' beckhoff

#End Region ' BasicUDP

End Class

#End Region ' Public Module FB_DB
