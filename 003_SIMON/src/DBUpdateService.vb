' Brings the history and config databases up to the newest schema. AutoUpdateDatabases first
' checks each database for its XNSystem table, creating all of that database's tables when the
' table is missing, and then calls CheckDatabaseVersion. That method walks DatabaseUpdates in list
' order and re-reads both stored versions before each step. It runs the derived step method for
' the databases at that step's start version, then writes the step's target version into them. A
' failing step stops the walk.
Imports SiMon_Classes

Public MustInherit Class DBUpdateService
    Implements IDBUpdater

    'Vars from Methods
    Private ReadOnly _TableService As IDBTableCreator
    ''' <summary>
    ''' Every read and write of the stored version in this class goes through this object.
    ''' </summary>
    Private ReadOnly _XnSystem As IDBHandlerXNSystem

    ''' <summary>
    ''' Only IgnoreVersionMismatch is read from these settings.
    ''' </summary>
    Private ReadOnly _DbSettings As clsIniOutput

    ''' <summary>
    ''' Versionsangabe. Zeigt die aktuelle Datenbank-Version an.
    ''' <para>Sie wird in der Tabelle XNSystemVar in der Datenbank gespeichert und bei jedem Programmstart abgefragt</para>
    ''' </summary>
    Public Property DBVersion As String

    ''' <summary>
    ''' Beinhaltet eine Auflistung aller existierenden Datenbankversionen.
    ''' Er ist notwendig für die automatischen Updates
    ''' </summary>
    Public ReadOnly Property DatabaseUpdates As List(Of clsDBUpdate) = New List(Of clsDBUpdate) From {
        New clsDBUpdate("10.3", "10.4", AddressOf DBUpdate103_104),
        New clsDBUpdate("10.4", "10.5", AddressOf DBUpdate104_105),
        New clsDBUpdate("10.5", "10.6", AddressOf DBUpdate105_106),
        New clsDBUpdate("10.6", "10.7", AddressOf DBUpdate106_107),
        New clsDBUpdate("10.7", "10.8", AddressOf DBUpdate107_108),
        New clsDBUpdate("10.8", "10.9", AddressOf DBUpdate108_109),
        New clsDBUpdate("10.9", "10.10", AddressOf DBUpdate109_1010),
        New clsDBUpdate("10.10", "10.11", AddressOf DBUpdate1010_1011),
        New clsDBUpdate("10.11", "10.12", AddressOf DBUpdate1011_1012),
        New clsDBUpdate("10.12", "10.13", AddressOf DBUpdate1012_1013),
        New clsDBUpdate("10.13", "10.14", AddressOf DBUpdate1013_1014),
        New clsDBUpdate("10.14", "10.15", AddressOf DBUpdate1014_1015),
        New clsDBUpdate("10.15", "10.16", AddressOf DBUpdate1015_1016),
        New clsDBUpdate("10.16", "10.17", AddressOf DBUpdate1016_1017),
        New clsDBUpdate("10.17", "10.18", AddressOf DBUpdate1017_1018),
        New clsDBUpdate("10.18", "10.19", AddressOf DBUpdate1018_1019),
        New clsDBUpdate("10.19", "10.20", AddressOf DBUpdate1019_1020),
        New clsDBUpdate("10.20", "10.21", AddressOf DBUpdate1020_1021),
        New clsDBUpdate("10.21", "10.22", AddressOf DBUpdate1021_1022),
        New clsDBUpdate("10.22", "10.23", AddressOf DBUpdate1022_1023),
        New clsDBUpdate("10.23", "10.24", AddressOf DBUpdate1023_1024),
        New clsDBUpdate("10.24", "10.25", AddressOf DBUpdate1024_1025),
        New clsDBUpdate("10.25", "10.26", AddressOf DBUpdate1025_1026)
    } Implements IDBUpdater.DatabaseUpdates

    Sub New(
        tableService As IDBTableCreator,
        xnSystem As IDBHandlerXNSystem,
        dbSettings As clsIniOutput)
        _TableService = tableService
        _XnSystem = xnSystem
        _DbSettings = dbSettings
    End Sub

    ''' <summary>
    ''' Prüft ob alle benötigen Datenbanken und Tabellen vorhanden sind, falls nicht, werden sie angelegt.
    ''' Anschließend wird geprüft ob der Datenbankupdate-Bedarf besteht.
    ''' </summary>
    ''' <returns></returns>
    Public Function AutoUpdateDatabases() As Integer Implements IDBUpdater.AutoUpdateDatabases

        ' Result codes: 0 means both databases have the XNSystem table and CheckDatabaseVersion
        ' supplies the result. -999 means one of the table checks did not return 0 or -1, or an
        ' exception was logged.
        Dim errVorhanden As Integer = 0
        Dim errHist As Integer = 0
        Dim errConfig As Integer = 0

        With _TableService
            Try
                ' DoesTableExist codes as handled here: 0 means the table exists, -1 means it is
                ' missing and all tables are created, and -99 or any other value marks the
                ' database as failed.
                Select Case .DoesTableExist(TableNames.getXNSystemNameByConnType(DBConnectionType.History), DBConnectionType.History)

                    Case -99
                        errHist = -99
                    Case -1
                        .CreateAllTablesInHistoryDatabase()

                    Case 0 'exist
                    Case Else
                        errHist = -99
                End Select

                Select Case _TableService.DoesTableExist(TableNames.getXNSystemNameByConnType(DBConnectionType.Config), DBConnectionType.Config)

                    Case -99
                        errConfig = -99
                    Case -1
                        .CreateAllTablesInConfigDatabase()

                    Case 0 'exist
                    Case Else
                        errConfig = -99
                End Select

                ' Each flag is either 0 or -99, so the sum is 0 only when both databases passed.
                ' Example: history -1 (tables created) with config 0 gives 0 and runs the version
                ' check. Config -99 gives -999.
                If (errConfig + errHist) = 0 Then
                    Return CheckDatabaseVersion(_DbSettings.IgnoreVersionMismatch)
                Else
                    errVorhanden = -999
                End If

            Catch ex As Exception
                LogError(ex, True, True)
                errVorhanden = -999
            End Try
        End With

        Return errVorhanden

    End Function

    ''' <summary>
    ''' Returns 0 when no step and no version write reports an error, -999 on a version mismatch or
    ''' a failed step, and -1 after a logged exception.
    ''' </summary>
    Public Function CheckDatabaseVersion(Optional ignoreVersionMismatch As Boolean = False) As Integer Implements IDBUpdater.CheckDatabaseVersion

        Dim resultCode As Integer = 0

        Try

            ' Versions are compared as exact strings, so "10.1" and "10.10" differ.
            Dim verHist = _XnSystem.ReadTableXNSystemVarTXT("version", "0", DBConnectionType.History)
            Dim verConf = _XnSystem.ReadTableXNSystemVarTXT("version", "0", DBConnectionType.Config)

            Trace.TraceInformation($"Current config db version: {verConf}")
            Trace.TraceInformation($"Current history db version: {verHist}")

            ' With ignoreVersionMismatch the walk can start from different versions, and the
            ' lagging database is stepped alone until it catches up. Example: history 10.22 and
            ' config 10.24 get 10.22 to 10.23 and 10.23 to 10.24 for history only, then 10.24 to
            ' 10.25 for both.
            If Not ignoreVersionMismatch AndAlso verConf <> verHist Then
                resultCode = -999
                Return resultCode
            End If

            Dim dbUpdates = DatabaseUpdates

            Dim currentVersionHist As String = String.Empty
            Dim currentVersionConf As String = String.Empty

            Dim err As Integer = 0
            For Each dbUpdate In dbUpdates

                'DB version prüfen
                currentVersionHist = _XnSystem.ReadTableXNSystemVarTXT("version", "0", DBConnectionType.History)
                currentVersionConf = _XnSystem.ReadTableXNSystemVarTXT("version", "0", DBConnectionType.Config)

                Dim connType As DBConnectionType = DBConnectionType.undefined

                ' Versions are re-read on every pass because the previous step may have just
                ' advanced them. connType collects the flag of each database at this step's start
                ' version. The step is invoked even when neither database matches, but version
                ' writes below happen only for databases whose flag is set.
                If currentVersionHist = dbUpdate.currentVersion Then connType = connType Or DBConnectionType.History
                If currentVersionConf = dbUpdate.currentVersion Then connType = connType Or DBConnectionType.Config

                Trace.TraceInformation($"Trying to apply update to version {dbUpdate.targetVersion} for: {connType}")

                err = 0
                ' Any nonzero err stops the walk before a version is written, so the stored
                ' version stays at this step's start.
                dbUpdate.targetFunction.Invoke(err, connType)

                If err <> 0 Then Exit For

                Dim errConf As Integer = 0
                Dim errHist As Integer = 0

                If connType.HasFlag(DBConnectionType.Config) Then
                    errConf = _XnSystem.setDBVersion(dbUpdate.targetVersion, DBConnectionType.Config)
                    _XnSystem.UpdateLastDatabaseUpdateDate(DBConnectionType.Config)
                End If

                If connType.HasFlag(DBConnectionType.History) Then
                    errHist = _XnSystem.setDBVersion(dbUpdate.targetVersion, DBConnectionType.History)
                    _XnSystem.UpdateLastDatabaseUpdateDate(DBConnectionType.History)
                End If

                ' The setDBVersion results are summed, and any nonzero total stops the walk with
                ' -999, even if one database was already advanced.
                err = errConf + errHist

                If err <> 0 Then
                    Trace.TraceWarning($"Failed to apply update {dbUpdate.targetVersion}!")
                    Exit For
                End If

                ' Set after every step that reports no error, including steps that matched neither
                ' database, so a full walk leaves the last entry's target here.
                DBVersion = dbUpdate.targetVersion

                Trace.TraceInformation("Update succeeded!")

            Next

            If err <> 0 Then
                resultCode = -999
            End If

        Catch ex As Exception
            LogError(ex, True, True)
            resultCode = -1

        End Try

        Return resultCode

    End Function

#Region "DB update functions"

    ''' <summary>
    ''' Step contract as CheckDatabaseVersion uses it: output starts at 0 and must stay 0 on
    ''' success. DBType carries the flags of the databases at the step's start version. Because the
    ''' walk follows list order, a new step must be appended to DatabaseUpdates with its
    ''' currentVersion equal to the previous entry's targetVersion.
    ''' </summary>
    Protected MustOverride Sub DBUpdate100_101(ByRef output As Integer, DBType As DBConnectionType)
    Protected MustOverride Sub DBUpdate101_102(ByRef output As Integer, DBType As DBConnectionType)
    Protected MustOverride Sub DBUpdate102_103(ByRef output As Integer, DBType As DBConnectionType)
    Protected MustOverride Sub DBUpdate103_104(ByRef output As Integer, DBType As DBConnectionType)
    Protected MustOverride Sub DBUpdate104_105(ByRef output As Integer, DBType As DBConnectionType)
    Protected MustOverride Sub DBUpdate105_106(ByRef output As Integer, DBType As DBConnectionType)
    Protected MustOverride Sub DBUpdate106_107(ByRef output As Integer, DBType As DBConnectionType)
    Protected MustOverride Sub DBUpdate107_108(ByRef output As Integer, DBType As DBConnectionType)
    Protected MustOverride Sub DBUpdate108_109(ByRef output As Integer, DBType As DBConnectionType)
    Protected MustOverride Sub DBUpdate109_1010(ByRef output As Integer, DBType As DBConnectionType)

    Protected MustOverride Sub DBUpdate1010_1011(ByRef output As Integer, DBType As DBConnectionType)
    Protected MustOverride Sub DBUpdate1011_1012(ByRef output As Integer, DBType As DBConnectionType)
    Protected MustOverride Sub DBUpdate1012_1013(ByRef output As Integer, DBType As DBConnectionType)
    Protected MustOverride Sub DBUpdate1013_1014(ByRef output As Integer, DBType As DBConnectionType)
    Protected MustOverride Sub DBUpdate1014_1015(ByRef output As Integer, DBType As DBConnectionType)
    Protected MustOverride Sub DBUpdate1015_1016(ByRef output As Integer, DBType As DBConnectionType)
    Protected MustOverride Sub DBUpdate1016_1017(ByRef output As Integer, DBType As DBConnectionType)
    Protected MustOverride Sub DBUpdate1017_1018(ByRef output As Integer, DBType As DBConnectionType)
    Protected MustOverride Sub DBUpdate1018_1019(ByRef output As Integer, DBType As DBConnectionType)
    Protected MustOverride Sub DBUpdate1019_1020(ByRef output As Integer, DBType As DBConnectionType)

    Protected MustOverride Sub DBUpdate1020_1021(ByRef output As Integer, DBType As DBConnectionType)
    Protected MustOverride Sub DBUpdate1021_1022(ByRef output As Integer, DBType As DBConnectionType)
    Protected MustOverride Sub DBUpdate1022_1023(ByRef output As Integer, DBType As DBConnectionType)
    Protected MustOverride Sub DBUpdate1023_1024(ByRef output As Integer, DBType As DBConnectionType)
    Protected MustOverride Sub DBUpdate1024_1025(ByRef output As Integer, DBType As DBConnectionType)
    Protected MustOverride Sub DBUpdate1025_1026(ByRef output As Integer, DBType As DBConnectionType)

#End Region

End Class
