' Loads, saves and deletes Beckhoff network configuration and stored images in SQL Server tables,
' as part of a partial class derived from SIMON.SQLDBHandlingBase. Each public method opens its
' own config connection through GetNewSqlConnection, reuses one SqlCommand for all of its
' statements, and hands command and connection to a release helper in its Finally block. A
' Beckhoff instance row in TConfigBeckhoffInstances owns read and write block rows in two further
' tables, linked by the instance's sname stored in their refsname column, so reading, writing and
' deleting all handle the instance first and its blocks second. Writes use an update-then-insert
' pattern keyed on those columns. Errors are logged through modLogWrapperDB.LogError rather than
' rethrown; read methods then return what was collected so far and write methods return -1.
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports SiMon_Classes

Partial Public Class SQLDBHandlingSQLServer
    Inherits SIMON.SQLDBHandlingBase

#Region "Beckhoff"
    ''' <summary>
    ''' Builds the in-memory configuration in two passes: first every instance row, then the read
    ''' and write blocks for each instance. The Using block closes the instance reader before the
    ''' block queries start, which lets the same command and connection run the later readers. If
    ''' anything throws, the error is logged and the partly filled collection is returned, so an
    ''' empty result does not by itself tell a missing table from a failed read.
    ''' </summary>
    Public Overrides Function ReadConfigBeckhoffFromDB() As ObservableCollection(Of clsConfigBeckhoffNet)
        Dim configBeckhoffCollection As New ObservableCollection(Of clsConfigBeckhoffNet)
        ' One command object serves every query in this method, and its connection is released
        ' together with it in the Finally block.
        Dim aSQLcmd As New SqlCommand
        Dim aConfigBeckhoffInstance As clsConfigBeckhoffNet
        Dim aBlock As clsConfigBeckhoffBlock

        Dim readGrp As Object
        Dim readOfs As Object
        Dim writeGrp As Object
        Dim writeOfs As Object

        Try

            aSQLcmd.CommandText = "SELECT * FROM TConfigBeckhoffInstances"
            aSQLcmd.Parameters.Clear()

            aSQLcmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            Using aSQLReader As SqlDataReader = aSQLcmd.ExecuteReader
                While aSQLReader.Read()

                    aConfigBeckhoffInstance = New clsConfigBeckhoffNet
                    ' Every column is checked with IsDBNull before use, so a NULL column leaves
                    ' the property at whatever value a new clsConfigBeckhoffNet starts with.
                    If IsDBNull(aSQLReader("sname")) = False Then
                        aConfigBeckhoffInstance.sName = aSQLReader("sname").ToString
                    End If
                    If IsDBNull(aSQLReader("amsid")) = False Then
                        aConfigBeckhoffInstance.BeckhoffNetId = aSQLReader("amsid").ToString
                    End If
                    If IsDBNull(aSQLReader("interval")) = False Then
                        ' Integer.TryParse takes the column value as text; a value that does not
                        ' parse writes 0 into interval instead of throwing. The same applies to
                        ' readcycle, readport, writecycle and writeport below.
                        Integer.TryParse(aSQLReader("interval"), aConfigBeckhoffInstance.interval)
                    End If
                    If IsDBNull(aSQLReader("readcycle")) = False Then
                        Integer.TryParse(aSQLReader("readcycle"), aConfigBeckhoffInstance.ReadCycle)
                    End If
                    ' The group and offset columns are kept as strings; a non-NULL value that is
                    ' empty or only whitespace is normalised to "0", so "  " becomes "0" while
                    ' "16" stays "16". A NULL column leaves the property untouched.
                    readGrp = aSQLReader("readgrp")
                    If IsDBNull(readGrp) = False Then
                        If String.IsNullOrWhiteSpace(readGrp) = True Then
                            aConfigBeckhoffInstance.ReadGrp = "0"
                        Else
                            aConfigBeckhoffInstance.ReadGrp = readGrp.ToString
                        End If
                    End If
                    readOfs = aSQLReader("readofs")
                    If IsDBNull(readOfs) = False Then
                        If String.IsNullOrWhiteSpace(readOfs) = True Then
                            aConfigBeckhoffInstance.ReadOfs = "0"
                        Else
                            aConfigBeckhoffInstance.ReadOfs = readOfs.ToString
                        End If
                    End If
                    If IsDBNull(aSQLReader("readport")) = False Then
                        Integer.TryParse(aSQLReader("readport"), aConfigBeckhoffInstance.ReadPort)
                    End If

                    If IsDBNull(aSQLReader("writecycle")) = False Then
                        Integer.TryParse(aSQLReader("writecycle"), aConfigBeckhoffInstance.WriteCycle)
                    End If
                    writeGrp = aSQLReader("writegrp")
                    If IsDBNull(aSQLReader("writegrp")) = False Then
                        If String.IsNullOrWhiteSpace(writeGrp) = True Then
                            aConfigBeckhoffInstance.WriteGrp = "0"
                        Else
                            aConfigBeckhoffInstance.WriteGrp = writeGrp.ToString
                        End If
                    End If
                    writeOfs = aSQLReader("writeofs")
                    If IsDBNull(writeOfs) = False Then
                        If String.IsNullOrWhiteSpace(writeOfs) = True Then
                            aConfigBeckhoffInstance.WriteOfs = "0"
                        Else
                            aConfigBeckhoffInstance.WriteOfs = writeOfs.ToString
                        End If
                    End If
                    If IsDBNull(aSQLReader("writeport")) = False Then
                        Integer.TryParse(aSQLReader("writeport"), aConfigBeckhoffInstance.WritePort)
                    End If

                    configBeckhoffCollection.Add(aConfigBeckhoffInstance)
                End While
            End Using

            'Nun wird noch die Liste der Blöcke gelesen und als Objecte in das *block's geladen.
            For Each actconfigBeckhoffInstance In configBeckhoffCollection
                ' One block query runs per instance, linked by sName to refsname; a Nothing name
                ' is sent as an empty string so the parameter always carries a value.
                aSQLcmd.CommandText = "SELECT * FROM TConfigBeckhoffRBlocks WHERE refsname=@refsname"
                aSQLcmd.Parameters.Clear()
                aSQLcmd.Parameters.AddWithValue("@refsname", If(actconfigBeckhoffInstance.sName, String.Empty))
                Using aSQLReader As SqlDataReader = aSQLcmd.ExecuteReader
                    While aSQLReader.Read()

                        ' Read rows become clsConfigBeckhoffReadBlock objects held in a variable
                        ' of the shared clsConfigBeckhoffBlock type, so the same field assignments
                        ' serve both block kinds.
                        aBlock = New clsConfigBeckhoffReadBlock
                        If IsDBNull(aSQLReader("refsname")) = False Then
                            aBlock.RefBeckhoffNet = aSQLReader("refsname").ToString
                        End If

                        If IsDBNull(aSQLReader("offset")) = False Then
                            aBlock.Offset = aSQLReader("offset").ToString
                        End If
                        If IsDBNull(aSQLReader("refdk")) = False Then
                            aBlock.RefDK = aSQLReader("refdk").ToString
                        End If
                        If IsDBNull(aSQLReader("btype")) = False Then
                            aBlock.BType = aSQLReader("btype").ToString
                        End If

                        If IsDBNull(aSQLReader("bdevice")) = False Then
                            ' bdevice is parsed into the BeckhoffDevice enum; text that matches no
                            ' member leaves the enum's zero value rather than raising an error.
                            [Enum].TryParse(aSQLReader("bdevice"), aBlock.BeckhoffDevice)
                        End If

                        actconfigBeckhoffInstance.ReadBlock.Add(aBlock)

                    End While
                End Using

                ' Parameters are not cleared here, so the @refsname value bound for the read-block
                ' query is reused for the write-block query of the same instance.
                aSQLcmd.CommandText = "SELECT * FROM TConfigBeckhoffWBlocks WHERE refsname=@refsname"
                Using aSQLReader As SqlDataReader = aSQLcmd.ExecuteReader
                    While aSQLReader.Read()

                        aBlock = New clsConfigBeckhoffWriteBlock
                        If IsDBNull(aSQLReader("refsname")) = False Then
                            aBlock.RefBeckhoffNet = aSQLReader("refsname").ToString
                        End If
                        If IsDBNull(aSQLReader("offset")) = False Then
                            aBlock.Offset = aSQLReader("offset").ToString
                        End If
                        If IsDBNull(aSQLReader("refdk")) = False Then
                            aBlock.RefDK = aSQLReader("refdk").ToString
                        End If
                        If IsDBNull(aSQLReader("btype")) = False Then
                            aBlock.BType = aSQLReader("btype").ToString
                        End If
                        If IsDBNull(aSQLReader("bdevice")) = False Then
                            [Enum].TryParse(aSQLReader("bdevice"), aBlock.BeckhoffDevice)
                        End If

                        actconfigBeckhoffInstance.WriteBlock.Add(aBlock)

                    End While
                End Using

            Next


        Catch ex As Exception
            ' The exception is logged and swallowed; the Finally block still releases the command
            ' and connection before the collection is returned.
            Call modLogWrapperDB.LogError(ex)
        Finally
            ReleaseSQLObjects(aSQLcmd.Connection, aSQLcmd)
        End Try

        Return configBeckhoffCollection

    End Function


    ''' <summary>
    ''' Schreibt eine BeckhoffInstanz to DB. Wenn bereits vorhanden, wird sie korrigiert. Die Blöcke der Beckhoffinstanz werden ebenfalls geschrieben.
    ''' </summary>
    ''' <param name="beckhoffInstance">beckhoffinstanz</param>
    ''' <returns>Anzahl der geschriebenen Zeilen (Beckhoffinstanz und Blöcke), -1 Error</returns>
    Public Overrides Function WriteConfigBeckhoffToDB(beckhoffInstance As clsConfigBeckhoffNet) As Integer
        ' Saves one instance and all of its blocks and returns the total affected-row count; for
        ' example, a new instance with two read blocks and one write block yields 1 + 2 + 1 = 4.
        ' Any exception gives -1, and this method does not undo statements that already ran before
        ' the failure.
        Dim aSQLcmd As New SqlCommand
        Dim numOfRows As Integer = 0

        Try

            aSQLcmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            Dim localnumOfRows As Integer
            ' The instance is matched by sname and sname is written back with the same value, so
            ' this method cannot rename an instance; a different sName leads to a new row through
            ' the insert branch.
            aSQLcmd.CommandText = "UPDATE TConfigBECKHOFFINSTANCES " & _
                   "SET sname=@sname, amsid=@amsid, interval=@interval, readcycle=@readcycle, readgrp=@readgrp, readofs=@readofs, readport=@readport, writecycle=@writecycle, writegrp=@writegrp, writeofs=@writeofs, writeport=@writeport " & _
                   "where sname=@sname"


            'Parameter in der richtigen Reihenfolge einfügen:
            aSQLcmd.Parameters.Clear()
            aSQLcmd.Parameters.AddWithValue("@sname", beckhoffInstance.sName)
            aSQLcmd.Parameters.AddWithValue("@amsid", beckhoffInstance.BeckhoffNetId)
            aSQLcmd.Parameters.AddWithValue("@interval", beckhoffInstance.interval)
            aSQLcmd.Parameters.AddWithValue("@readcycle", beckhoffInstance.ReadCycle)
            aSQLcmd.Parameters.AddWithValue("@readgrp", beckhoffInstance.ReadGrp)
            aSQLcmd.Parameters.AddWithValue("@readofs", beckhoffInstance.ReadOfs)
            aSQLcmd.Parameters.AddWithValue("@readport", beckhoffInstance.ReadPort)
            aSQLcmd.Parameters.AddWithValue("@writecycle", beckhoffInstance.WriteCycle)
            aSQLcmd.Parameters.AddWithValue("@writegrp", beckhoffInstance.WriteGrp)
            aSQLcmd.Parameters.AddWithValue("@writeofs", beckhoffInstance.WriteOfs)
            aSQLcmd.Parameters.AddWithValue("@writeport", beckhoffInstance.WritePort)

            ' Zero affected rows means no instance with this sname exists yet. The insert below
            ' reuses the parameters already bound, so only the command text changes.
            localnumOfRows = aSQLcmd.ExecuteNonQuery()
            If localnumOfRows = 0 Then
                'Beckhoffinstanz nicht vorhanden. muss erstellt werden.
                aSQLcmd.CommandText = "INSERT INTO TConfigBECKHOFFINSTANCES " + _
                         "(sname, amsid, interval, readcycle, readgrp, readofs, readport, writecycle, writegrp, writeofs, writeport) " + _
                         "VALUES " + _
                         "(@sname, @amsid, @interval, @readcycle, @readgrp, @readofs, @readport, @writecycle, @writegrp, @writeofs, @writeport)"

                localnumOfRows = aSQLcmd.ExecuteNonQuery()
            End If
            numOfRows += localnumOfRows

            'try to Update Read-SPS-Blocks
            For Each aBlock As clsConfigBeckhoffReadBlock In beckhoffInstance.ReadBlock
                ' Blocks are matched by the pair refsname and refdk, so two blocks of one instance
                ' that share a refdk update the same row. Each element is cast to
                ' clsConfigBeckhoffReadBlock, so a list holding another block type raises an
                ' exception and the method returns -1.
                aSQLcmd.CommandText = "UPDATE TConfigBECKHOFFRBLOCKS " & _
                        "SET refsname=@refsname, offset=@offset, refdk=@refdk, btype=@btype, bdevice=@bdevice " & _
                        "where refsname=@refsname AND refdk=@refdk"
                'Parameter in der richtigen Reihenfolge einfügen:
                aSQLcmd.Parameters.Clear()
                ' refsname always comes from the owning instance's sName, not from the block's
                ' RefBeckhoffNet, which keeps every stored block linked to the instance being
                ' saved.
                aSQLcmd.Parameters.AddWithValue("@refsname", beckhoffInstance.sName)
                aSQLcmd.Parameters.AddWithValue("@offset", aBlock.Offset)
                aSQLcmd.Parameters.AddWithValue("@refdk", aBlock.RefDK)
                aSQLcmd.Parameters.AddWithValue("@btype", aBlock.BType)
                aSQLcmd.Parameters.AddWithValue("@bdevice", aBlock.BeckhoffDevice)

                localnumOfRows = aSQLcmd.ExecuteNonQuery()
                ' This is the same update-then-insert step as for the instance; the insert uses
                ' the five parameters already bound for this block.
                If localnumOfRows = 0 Then
                    'Eintrag für Block nicht vorhanden. muss erstellt werden.
                    aSQLcmd.CommandText = "INSERT INTO TConfigBECKHOFFRBLOCKS " + _
                     "(refsname, offset, refdk, btype, bdevice) " + _
                     "VALUES " + _
                     "(@refsname, @offset, @refdk, @btype, @bdevice)"
                    localnumOfRows = aSQLcmd.ExecuteNonQuery()
                End If
                numOfRows += localnumOfRows
            Next


            'try to Update Write-SPS-Blocks
            For Each aBlock As clsConfigBeckhoffWriteBlock In beckhoffInstance.WriteBlock
                ' Write blocks follow the identical pattern against TConfigBECKHOFFWBLOCKS, keyed
                ' on refsname and refdk. Block rows that exist in the database but not in the
                ' passed lists stay in place.
                aSQLcmd.CommandText = "UPDATE TConfigBECKHOFFWBLOCKS " & _
                        "SET refsname=@refsname, offset=@offset, refdk=@refdk, btype=@btype, bdevice=@bdevice " & _
                        "where refsname=@refsname AND refdk=@refdk"

                'Parameter in der richtigen Reihenfolge einfügen:
                aSQLcmd.Parameters.Clear()
                aSQLcmd.Parameters.AddWithValue("@refsname", beckhoffInstance.sName)
                aSQLcmd.Parameters.AddWithValue("@offset", aBlock.Offset)
                aSQLcmd.Parameters.AddWithValue("@refdk", aBlock.RefDK)
                aSQLcmd.Parameters.AddWithValue("@btype", aBlock.BType)
                aSQLcmd.Parameters.AddWithValue("@bdevice", aBlock.BeckhoffDevice)

                localnumOfRows = aSQLcmd.ExecuteNonQuery()
                If localnumOfRows = 0 Then
                    'Eintrag für Block nicht vorhanden. muss erstellt werden.
                    aSQLcmd.CommandText = "INSERT INTO TConfigBECKHOFFWBLOCKS " + _
                     "(refsname, offset, refdk, btype, bdevice) " + _
                     "VALUES " + _
                     "(@refsname, @offset, @refdk, @btype, @bdevice)"
                    localnumOfRows = aSQLcmd.ExecuteNonQuery()
                End If
                numOfRows += localnumOfRows
            Next

            Return numOfRows


        Catch ex As Exception
            Call modLogWrapperDB.LogError(ex)
            Return -1
        Finally
            ReleaseSQLObjects(aSQLcmd.Connection, aSQLcmd)
        End Try

    End Function

    ''' <summary>
    ''' Deletes an instance row and then its block rows, returning the total number of rows removed,
    ''' for example 1 instance + 3 read blocks + 2 write blocks = 6, or -1 after an exception.
    ''' </summary>
    Public Overrides Function DeleteSingleConfigBeckhoffFromDB(beckhoffInstance As clsConfigBeckhoffNet) As Integer
        Dim aSQLcmd As New SqlCommand
        Dim numOfRows As Integer = 0
        Dim localnumOfRows As Integer

        Try

            aSQLcmd.CommandText = "DELETE FROM TCONFIGBECKHOFFINSTANCES WHERE SNAME = @sname"

            aSQLcmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            aSQLcmd.Parameters.Clear()
            aSQLcmd.Parameters.AddWithValue("@sname", beckhoffInstance.sName)
            localnumOfRows = aSQLcmd.ExecuteNonQuery()
            ' If no instance row matched, the method returns 0 at once and neither block table is
            ' touched.
            If localnumOfRows = 0 Then
                'Wenn keine Zeile gelöscht wurde, kann auch keine Block in der Block-Tabelle gelöscht werden.
                Return 0
            Else
                'Jetzt noch zugehörige Blöcke löschen.
                numOfRows += localnumOfRows

                'Falls Blöcke angehängt sind, diese ebenfalls löschen:
                If beckhoffInstance.ReadBlock.Count > 0 Then
                    ' Block rows are deleted only when the passed object's ReadBlock list is
                    ' non-empty; the statement itself removes every row with this refsname, not
                    ' just the blocks held in the list.
                    aSQLcmd.CommandText = "DELETE FROM TCONFIGBECKHOFFRBLOCKS WHERE REFSNAME = @refsname"
                    aSQLcmd.Parameters.Clear()
                    aSQLcmd.Parameters.AddWithValue("@refsname", beckhoffInstance.sName)
                    localnumOfRows = aSQLcmd.ExecuteNonQuery()
                    ' Finding no rows here is logged as a warning, but it neither changes the
                    ' result nor stops the write-block deletion.
                    If localnumOfRows = 0 Then
                        LogInfo(String.Format("WARNING: There were no readblocks found to delete while deleting BeckhoffInstance: {0}.", beckhoffInstance.sName))
                    End If
                    numOfRows += localnumOfRows
                End If

                'Falls Blöcke angehängt sind, diese ebenfalls löschen:
                If beckhoffInstance.WriteBlock.Count > 0 Then
                    ' The same rule applies to write blocks: the list count decides whether the
                    ' table is visited, and refsname decides which rows go.
                    aSQLcmd.CommandText = "DELETE FROM TCONFIGBECKHOFFWBLOCKS WHERE REFSNAME = @refsname"
                    aSQLcmd.Parameters.Clear()
                    aSQLcmd.Parameters.AddWithValue("@refsname", beckhoffInstance.sName)
                    localnumOfRows = aSQLcmd.ExecuteNonQuery()
                    If localnumOfRows = 0 Then
                        LogInfo(String.Format("WARNING: While deleting BeckhoffInstance: {0}, were no writeblocks found to delete.", beckhoffInstance.sName))
                    End If
                    numOfRows += localnumOfRows
                End If

                Return numOfRows

            End If

        Catch ex As Exception
            Call modLogWrapperDB.LogError(ex)
            Return -1
        Finally
            ReleaseDBObjects(aSQLcmd.Connection, aSQLcmd, Nothing)
        End Try

    End Function

#End Region


#Region "Bilder"
    ''' <summary>
    ''' Bild wird in DB geschrieben 
    ''' </summary>
    ''' <param name="Bild">Das bild</param>
    ''' <returns>Anzahl der geschriebenen Zeilen, -1 schwerer Fehler.</returns>
    Public Overrides Function schreibeBild(Bild As clsBilder) As Integer
        ' Writes one image and returns the affected-row count, or -1 after an exception. An ID of
        ' 0 marks a new image that is inserted without an ID column. Any other ID is updated in
        ' place, and if no row has that ID, the image is inserted carrying it.
        Dim aSQLcmd As New SqlCommand
        Dim numOfRows As Integer = 0

        Try

            aSQLcmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            'INSERT or UPDATE
            If Bild.ID = 0 Then
                aSQLcmd.CommandText = "INSERT INTO TBilder (pfad,orgname,binarydata) VALUES (@pfad,@orgname,@binary)"
            Else
                aSQLcmd.CommandText = "UPDATE TBilder SET pfad=@pfad, orgname=@orgname, binarydata=@binary where ID=@ID"
            End If

            aSQLcmd.Parameters.Clear()
            ' The three shared parameters are bound once and serve whichever statement text was
            ' chosen above.
            aSQLcmd.Parameters.AddWithValue("@pfad", Bild.pfad)
            aSQLcmd.Parameters.AddWithValue("@orgname", Bild.Orgname)
            aSQLcmd.Parameters.AddWithValue("@binary", Bild.Binary)
            'Neue Bilder erstellen, so wie es ist.
            If Bild.ID = 0 Then
                ' New images return here directly, so the @ID parameter below is never added for
                ' them.
                Return aSQLcmd.ExecuteNonQuery()
            End If

            'Fall: Bild hat ein ID und muss geupdated werden. Solte es nicht existieren, neu erstellen.
            aSQLcmd.Parameters.AddWithValue("@ID", Bild.ID)
            ' The update is matched by ID; for example, an ID of 42 that is absent from TBilder
            ' gives 0 rows, which leads to the insert below with ID 42.
            numOfRows = aSQLcmd.ExecuteNonQuery()
            If numOfRows = 0 Then
                ' All four bound parameters are reused, including @ID, so the inserted row keeps
                ' the caller's ID.
                aSQLcmd.CommandText = "INSERT INTO TBilder (pfad,orgname,binarydata,ID) VALUES (@pfad,@orgname,@binary,@ID)"

                numOfRows = aSQLcmd.ExecuteNonQuery()
            End If

            Return numOfRows


        Catch ex As Exception
            Call modLogWrapperDB.LogError(ex)
            Return -1
        Finally
            ReleaseSQLObjects(aSQLcmd.Connection, aSQLcmd)
        End Try

    End Function

    ''' <summary>
    ''' löscht ein Bild in der  BildDB
    ''' </summary>
    ''' <param name="ID">die ID des Bildes</param>
    ''' <returns>resturn >0 ok oder 0 = nicht vorhanden, -1 = Error</returns>
    Public Overrides Function DeleteBildByID(ID As Long) As Integer
        ' Removes one image row by ID and returns the affected-row count: positive when the row
        ' existed, 0 when no row had that ID, and -1 after an exception.
        Dim aSQLcmd As New SqlCommand

        Try

            aSQLcmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            'Delete
            aSQLcmd.CommandText = "DELETE FROM TBILDER WHERE ID=@ID"
            aSQLcmd.Parameters.Clear()
            aSQLcmd.Parameters.AddWithValue("@ID", ID)

            Return aSQLcmd.ExecuteNonQuery


        Catch ex As Exception
            Call modLogWrapperDB.LogError(ex)
            Return -1
        Finally
            ReleaseSQLObjects(aSQLcmd.Connection, aSQLcmd)
        End Try

    End Function

    ''' <summary>
    ''' lädt alle gespeicherten bilder aus der BildDB.
    ''' </summary>
    ''' <param name="Upload">True= Bild wurde korrigert oder ist neu</param>
    ''' <param name="withBinary">Im Normalfall False, dann ist die Binary=Nothing, soll beim Start geladen werden, so ist es zeitintensiver, aber vollständiger.</param>
    ''' <returns>array mit Bilder</returns>
    Public Overrides Function LoadBilder(Optional Upload As Boolean = False, Optional withBinary As Boolean = False) As ObservableCollection(Of clsBilder)
        ' Returns every image row ordered by pfad. withBinary decides whether binarydata is
        ' selected at all; when it is False, the Binary property of each clsBilder is never set.
        ' After an exception, the rows read so far are returned and the error is logged.
        Dim aBilderCollection As New ObservableCollection(Of clsBilder)
        Dim aSQLcmd As New SqlCommand
        Dim aSQLReader As SqlDataReader = Nothing
        Dim aBild As clsBilder

        Try

            'mit binary lesen: langsam
            If withBinary Then
                aSQLcmd.CommandText = "SELECT ID,pfad,Orgname,binarydata FROM TBilder"
            Else
                'ohne binary lesen: schnell
                aSQLcmd.CommandText = "SELECT ID,pfad,Orgname FROM TBilder"
            End If
            ' ORDER BY is appended after the column list is chosen, so both variants sort the same
            ' way by pfad.
            aSQLcmd.CommandText = aSQLcmd.CommandText & " ORDER BY pfad"

            aSQLcmd.Parameters.Clear()

            aSQLcmd.Connection = GetNewSqlConnection(DBConnectionType.Config, True, "")

            aSQLReader = aSQLcmd.ExecuteReader

            aBild = New clsBilder
            While aSQLReader.Read()
                aBild = New clsBilder
                ' ID is converted without a NULL check; a NULL or non-numeric ID throws, which
                ' ends the loop and leaves only the rows added before it.
                aBild.ID = Convert.ToInt32(aSQLReader("ID"))

                If IsDBNull(aSQLReader("pfad")) = False Then
                    aBild.pfad = aSQLReader("pfad").ToString
                End If

                If IsDBNull(aSQLReader("Orgname")) = False Then
                    aBild.Orgname = aSQLReader("Orgname").ToString
                End If

                'letzter eintrag
                If withBinary = True Then
                    ' binarydata is only read when it was selected; without it in the result,
                    ' asking the reader for the column would throw.
                    If IsDBNull(aSQLReader("binarydata")) = False Then
                        aBild.Binary = CType(aSQLReader("binarydata"), Byte())
                    End If
                End If

                'zur Collection hinzufügen
                aBilderCollection.Add(aBild)
            End While

        Catch ex As Exception
            Call modLogWrapperDB.LogError(ex)
        Finally
            ' The reader is passed along with command and connection because no Using block closes
            ' it; it is still Nothing if the failure happened before ExecuteReader.
            ReleaseSQLObjects(aSQLcmd.Connection, aSQLcmd, aSQLReader)
        End Try

        Return aBilderCollection
    End Function

#End Region
End Class
