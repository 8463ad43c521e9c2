Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Data.Common
Imports System.IO
Imports System.Net.Http
Imports SiMon_Classes
Imports System.Runtime.CompilerServices
Imports GarroDor.CryptoService
Imports SIMON

Partial Public Class clsCache
    Inherits SiMon_Classes.clsCacheBase

    Public Overrides Function SunDirection(time As Date, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Double
        ' timezone is forwarded unchanged, including Nothing when omitted. A failed module
        ' lookup or cast throws to the caller, because this method does not catch.
        Return CType(GetModule(SiMonModuleID.SolarInfo), SolarInfoModule).GetSunDirection(time, longitude, latitude, timezone)
    End Function

    Public Overrides Function Sonnenrichtung(time As Date, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Double
        Return SunDirection(time, longitude, latitude, timezone)
    End Function

    Public Overrides Function SunHeight(time As Date, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Double
        Return CType(GetModule(SiMonModuleID.SolarInfo), SolarInfoModule).GetSunHeight(time, longitude, latitude, timezone)
    End Function

    Public Overrides Function Sonnenhoehe(time As Date, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Double
        Return SunHeight(time, longitude, latitude, timezone)
    End Function

    ' The module answers Nothing when a calculation fails; that gives Date's default value here.
    Public Overrides Function Sunrise(day As Date, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Date
        Return CType(GetModule(SiMonModuleID.SolarInfo), SolarInfoModule).GetSunrise(day, longitude, latitude, timezone).GetValueOrDefault()
    End Function

    Public Overrides Function Sonnenaufgang(day As Date, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Date
        Return Sunrise(day, longitude, latitude, timezone)
    End Function

    Public Overrides Function Sunset(day As Date, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Date
        Return CType(GetModule(SiMonModuleID.SolarInfo), SolarInfoModule).GetSunset(day, longitude, latitude, timezone).GetValueOrDefault()
    End Function

    Public Overrides Function Sonnenuntergang(day As Date, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Date
        Return Sunset(day, longitude, latitude, timezone)
    End Function

    Public Overrides Function Noon(day As Date, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Date
        Return CType(GetModule(SiMonModuleID.SolarInfo), SolarInfoModule).GetNoon(day, longitude, latitude, timezone).GetValueOrDefault()
    End Function

    Public Overrides Function Mittagszeit(day As Date, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Date
        Return Noon(day, longitude, latitude, timezone)
    End Function

    ''' <summary>
    ''' Writes the text to the activity log point, stamped with _CustomDate when it parses, else
    ''' with the host clock point.
    ''' </summary>
    Public Overrides Sub DoActivityLog(_Wert As String, Optional _CustomDate As String = "")
        Try
            If xNetDKActivityLog Is Nothing Then Exit Sub
            Dim stamp As Date
            If Not Date.TryParse(_CustomDate, stamp) Then stamp = CDate(xNetDKDateTime.LastValue)
            xNetDB.SchreibeDataWert2DB_ByDataKonfig(xNetDKActivityLog, xNetDKActivityLog.valuetyp, stamp, 0, 0, 0, _Wert, False, False, Nothing, DateTime.MinValue)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Public Overrides Sub DoActivityLogDKChange(_DKName As String, _fromValue As String, _toValue As String, Optional _CustomDate As String = "")
        DoActivityLog("Dp: " & _DKName & " " & _fromValue & " -> " & _toValue, _CustomDate)
    End Sub

    ''' <summary>
    ''' Writes the message to the viewer logging point while its switch point reads 1.
    ''' </summary>
    Public Overrides Sub TryDKLog(LogMessage As String)
        Try
            If xNetDKLoggingViewer Is Nothing OrElse xNetDKLoggingViewerAktiv Is Nothing Then Exit Sub
            If xNetDKLoggingViewerAktiv.LastValue = "1" Then
                xNetDB.SchreibeDataWert2DB_ByDataKonfig(xNetDKLoggingViewer, xNetDKLoggingViewer.valuetyp, Date.Now, 0, 0, 0, LogMessage, False, False, Nothing, DateTime.MinValue)
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The host keeps its images in the database and hands them out on request, so there are no
    ''' image files to create here.
    ''' </summary>
    Public Overrides Sub CheckImageCreation()
    End Sub

#Region "lastgang and diagramm"
    ''' <summary>
    ''' von and bis default to the time-only literal #12:00:00 AM#, which is Date's default
    ''' value, midnight on 1 January 0001.
    ''' </summary>
    Public Overrides Sub ErzeugeLastgang(ByVal lastgangSName As String, ByVal refSName As String, Optional ByVal bez As String = "", Optional ByVal mode As clsLastgang.CalculationMode = clsLastgang.CalculationMode.SevenDays24HoursPerWeek, Optional ByVal von As Date = #12:00:00 AM#, Optional ByVal bis As Date = #12:00:00 AM#, Optional autocalc As Integer = 0)
        Try
            ' The Lastgang calls log and swallow exceptions, so a failed build or calculation
            ' gives no signal to the caller.
            CType(GetModule(SiMonModuleID.Lastgang), LastgangModule).ErzeugeLastgang(lastgangSName, refSName, bez, mode, von, bis, autocalc)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Public Overrides Sub BerechneLastgang(ByVal lastgangSName As String)
        Try
            CType(GetModule(SiMonModuleID.Lastgang), LastgangModule).BerechneLastgang(lastgangSName)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Public Overrides Function LastgangWert(ByVal lastgangSName As String, ByVal abfrageDatum As Date) As Double
        ' 0.0 is also returned when the lookup throws, so it cannot be told apart from a
        ' stored zero.
        Dim output As Double = 0.0
        Try
            output = CType(GetModule(SiMonModuleID.Lastgang), LastgangModule).LastgangWert(lastgangSName, abfrageDatum)
        Catch ex As Exception
            LogError(ex)
        End Try
        Return output
    End Function

    Public Overrides Sub ErstelleDiagramm(ByVal lastgangSName As String, ByVal diagrammDKSName As String)
        Try
            CType(GetModule(SiMonModuleID.Lastgang), LastgangModule).ErstelleDiagramm(lastgangSName, diagrammDKSName)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub
#End Region

#Region "communication"
    Public Overrides Sub SendMacroMail(bodyText As String, ByVal [to] As String, Optional subject As String = "Kein Betreff")
        Try
            ' The fourth argument is always Nothing. The subject is "Kein Betreff" when the
            ' caller omits it.
            CType(GetModule(SiMonModuleID.Communication), CommunicationModule).sendMail(bodyText, [to], subject, Nothing)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub
#End Region

#Region "reload IOs"
    ''' <summary>
    ''' "*" reloads every field bus below. Any other value is compared case-insensitively
    ''' against one key (TACGI, TAUDP, BACNET, KNX, MODBUS, S7, BECKHOFF, MQTT), and an unknown
    ''' key reloads nothing. Each reload is awaited with Wait before the next starts, so they
    ''' run one at a time in this order. A failing reload is swallowed, so the following ones
    ''' still run. A Nothing argument fails at ToUpper, is caught by the outer Try and reloads
    ''' nothing.
    ''' </summary>
    Public Overrides Sub ReloadIO(ByVal Optional IO As String = "*")
        Try
            If IO = "*" OrElse IO.ToUpper = "TACGI" Then
                Try
                    ReloadModule(SiMonModuleID.CMI_CGI_ReadNew).Wait()
                Catch

                End Try
            End If

            If IO = "*" OrElse IO.ToUpper = "TAUDP" Then
                Try
                    ' The two module IDs are combined with Or so a single ReloadModule call
                    ' reloads reading and writing together.
                    Dim include As SiMonModuleID = SiMonModuleID.CMI_UDP_Read Or SiMonModuleID.CMI_UDP_Write
                    ReloadModule(include).Wait()
                Catch

                End Try
            End If

            If IO = "*" OrElse IO.ToUpper = "BACNET" Then
                Try
                    ReloadModule(SiMonModuleID.IO_BACnet).Wait()
                Catch

                End Try
            End If

            If IO = "*" OrElse IO.ToUpper = "KNX" Then
                Try
                    ReloadModule(SiMonModuleID.IO_KNX).Wait()
                Catch

                End Try
            End If

            If IO = "*" OrElse IO.ToUpper = "MODBUS" Then
                Try
                    Dim include As SiMonModuleID = SiMonModuleID.IO_NModBus_Master Or _
                        SiMonModuleID.IO_NModbus_Slave
                    ReloadModule(include).Wait()
                Catch

                End Try
            End If

            If IO = "*" OrElse IO.ToUpper = "S7" Then
                Try
                    ReloadModule(SiMonModuleID.S7).Wait()
                Catch

                End Try
            End If

            If IO = "*" OrElse IO.ToUpper = "BECKHOFF" Then
                Try
                    ReloadModule(SiMonModuleID.IO_Beckhoff).Wait()
                Catch

                End Try
            End If

            If IO = "*" OrElse IO.ToUpper = "MQTT" Then
                Try
                    ReloadModule(SiMonModuleID.IO_MQTT).Wait()
                Catch

                End Try
            End If
        Catch ex As Exception 'to be safe

        End Try
    End Sub
#End Region

    Public Overrides Function GetDKFromCacheBySname(_sname As String) As clsDataKonfig
        Try
            ' In VB a Nothing string equals "", so a Nothing name also returns here and never
            ' reaches the dictionary lookup as a Nothing key.
            If _sname = "" Then
                Return Nothing
            End If

            Dim foundDK As clsDataKonfig = Nothing

            If IsNothing(Me.NewDKCacheDictionary) = False Then
                ' TryGetValue leaves foundDK at Nothing when the name is absent, so a miss and
                ' a missing dictionary both return Nothing.
                Me.NewDKCacheDictionary.TryGetValue(_sname, foundDK)
            End If

            Return foundDK

        Catch
            Return Nothing
        End Try
    End Function

    Public Overrides Sub InitDatenImport(DirPath As String, Optional DontEncrypt As Boolean = False)
    End Sub

    Public Overrides Sub StartupFunction()
    End Sub

    ''' <summary>
    ''' Adds change handlers for all debug DataKonfig to set the correct debug flags
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AddDebugFlagHandler()
        ' An exception while attaching one handler is logged and leaves every later data point
        ' in this list without a handler.
        Try
            If xNetDKDebuggerVersion IsNot Nothing Then
                ' Removing before adding keeps this sub repeatable: a second call does not
                ' attach a second handler, and RemoveHandler on a handler not yet attached
                ' does nothing. Data points that are Nothing are skipped and get no handler.
                RemoveHandler xNetDKDebuggerVersion.ValueChanged, AddressOf xNetDKDebuggerVersion_PropertyChanged
                AddHandler xNetDKDebuggerVersion.ValueChanged, AddressOf xNetDKDebuggerVersion_PropertyChanged
            End If

            If xNetDKDebuggerShowMacros IsNot Nothing Then
                RemoveHandler xNetDKDebuggerShowMacros.ValueChanged, AddressOf xNetDKDebuggerShowMacros_PropertyChanged
                AddHandler xNetDKDebuggerShowMacros.ValueChanged, AddressOf xNetDKDebuggerShowMacros_PropertyChanged
            End If

            If xNetDKDebuggerKNX IsNot Nothing Then
                RemoveHandler xNetDKDebuggerKNX.ValueChanged, AddressOf xNetDKDebuggerKNX_PropertyChanged
                AddHandler xNetDKDebuggerKNX.ValueChanged, AddressOf xNetDKDebuggerKNX_PropertyChanged
            End If

            If xNetDKDebuggerModBus IsNot Nothing Then
                RemoveHandler xNetDKDebuggerModBus.ValueChanged, AddressOf xNetDKDebuggerModBus_PropertyChanged
                AddHandler xNetDKDebuggerModBus.ValueChanged, AddressOf xNetDKDebuggerModBus_PropertyChanged
            End If

            If xNetDKDebuggerTA IsNot Nothing Then
                RemoveHandler xNetDKDebuggerTA.ValueChanged, AddressOf xNetDKDebuggerTA_PropertyChanged
                AddHandler xNetDKDebuggerTA.ValueChanged, AddressOf xNetDKDebuggerTA_PropertyChanged
            End If

            If xNetDKDebuggerDBStack IsNot Nothing Then
                RemoveHandler xNetDKDebuggerDBStack.ValueChanged, AddressOf xNetDKDebuggerDBStack_PropertyChanged
                AddHandler xNetDKDebuggerDBStack.ValueChanged, AddressOf xNetDKDebuggerDBStack_PropertyChanged
            End If

            If xNetDKDebuggerUDP IsNot Nothing Then
                RemoveHandler xNetDKDebuggerUDP.ValueChanged, AddressOf xNetDKDebuggerUDP_PropertyChanged
                AddHandler xNetDKDebuggerUDP.ValueChanged, AddressOf xNetDKDebuggerUDP_PropertyChanged
            End If

            If xNetDKDebuggerBeckhoff IsNot Nothing Then
                RemoveHandler xNetDKDebuggerBeckhoff.ValueChanged, AddressOf xNetDKDebuggerBeckhoff_PropertyChanged
                AddHandler xNetDKDebuggerBeckhoff.ValueChanged, AddressOf xNetDKDebuggerBeckhoff_PropertyChanged
            End If

            If xNetDKDebuggerBacNet IsNot Nothing Then
                RemoveHandler xNetDKDebuggerBacNet.ValueChanged, AddressOf xNetDKDebuggerBacNet_PropertyChanged
                AddHandler xNetDKDebuggerBacNet.ValueChanged, AddressOf xNetDKDebuggerBacNet_PropertyChanged
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Is called when the property Value of the DataKonfig has changed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub xNetDKDebuggerVersion_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Try
            ' Only a value of exactly 1 switches the flag on; any other result turns it off.
            ' The field is read instead of sender, so it must still refer to the data point
            ' that raised the event. The handlers below follow the same rule.
            If xNetDKDebuggerVersion.lastvaluebool() = 1 Then
                HostSettings.DebuggerVersion = True
            Else
                HostSettings.DebuggerVersion = False
            End If
            LogInfo($"DebuggerVersion is now: {HostSettings.DebuggerVersion}")
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Is called when the property Value of the DataKonfig has changed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub xNetDKDebuggerShowMacros_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Try
            If xNetDKDebuggerShowMacros.lastvaluebool() = 1 Then
                HostSettings.DebugShowMacros = True
            Else
                HostSettings.DebugShowMacros = False
            End If
            LogInfo($"DebuggerShowMacros is now: {HostSettings.DebugShowMacros}")
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Is called when the property Value of the DataKonfig has changed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub xNetDKDebuggerKNX_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Try
            If xNetDKDebuggerKNX.lastvaluebool() = 1 Then
                HostSettings.DebugKNX = True
            Else
                HostSettings.DebugKNX = False
            End If
            LogInfo($"DebuggerKNX is now: {HostSettings.DebugKNX}")
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Is called when the property Value of the DataKonfig has changed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub xNetDKDebuggerModBus_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Try
            If xNetDKDebuggerModBus.lastvaluebool() = 1 Then
                HostSettings.DebugModBus = True
            Else
                HostSettings.DebugModBus = False
            End If
            LogInfo($"DebuggerModBus is now: {HostSettings.DebugModBus}")
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Is called when the property Value of the DataKonfig has changed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub xNetDKDebuggerBacNet_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Try
            If xNetDKDebuggerBacNet.lastvaluebool() = 1 Then
                HostSettings.DebugBACnet = True
            Else
                HostSettings.DebugBACnet = False
            End If
            LogInfo($"DebuggerBacNet is now: {HostSettings.DebugBACnet}")
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Is called when the property Value of the DataKonfig has changed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub xNetDKDebuggerTA_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Try
            If xNetDKDebuggerTA.lastvaluebool() = 1 Then
                HostSettings.DebugTA = True
            Else
                HostSettings.DebugTA = False
            End If
            LogInfo($"DebuggerTA is now: {HostSettings.DebugTA}")
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Is called when the property Value of the DataKonfig has changed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub xNetDKDebuggerDBStack_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Try
            If xNetDKDebuggerDBStack.lastvaluebool() = 1 Then
                HostSettings.DebugDBStack = True
            Else
                HostSettings.DebugDBStack = False
            End If
            LogInfo($"DebuggerStack is now: {HostSettings.DebugDBStack}")
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Is called when the property Value of the DataKonfig has changed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub xNetDKDebuggerUDP_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Try
            If xNetDKDebuggerUDP.lastvaluebool() = 1 Then
                HostSettings.DebugUDP = True
            Else
                HostSettings.DebugUDP = False
            End If
            LogInfo($"DebugUDP is now: {HostSettings.DebugUDP}")
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Is called when the property Value of the DataKonfig has changed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub xNetDKDebuggerBeckhoff_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Try
            If xNetDKDebuggerBeckhoff.lastvaluebool() = 1 Then
                HostSettings.DebugBeckhoff = True
            Else
                HostSettings.DebugBeckhoff = False
            End If
            LogInfo($"DebugBeckhoff is now: {HostSettings.DebugBeckhoff}")
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Always returns 0. If no cached formula has this SName, it returns early. A match is not
    ''' evaluated but logged as a NotSupportedException. If CachedFormeln is Nothing, Any
    ''' throws, the error is logged and 0 is still returned.
    ''' </summary>
    Public Overrides Function GetFormelErg(_sname As String) As Object
        Dim res As Object = 0

        Try
            If CachedFormeln.Any(Function(f) f.SName = _sname) = False Then
                Return 0
            End If

            LogError(New NotSupportedException($"Attempted to invoke formula {_sname}"))
        Catch ex As Exception
            ' The logged name is the literal "Func" joined to the formula name, e.g. F1 is
            ' logged as "Error in Func 'FuncF1'".
            LogInfo("Error in Func '" & "Func" & _sname & "'")
            LogError(ex)
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Gets a new Database Command object from the db wrapper.
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function DBWGetDBCommand() As System.Data.Common.DbCommand
        ' Unlike DBWDKSetProperty, the DBW wrappers from here on do not catch, so database
        ' exceptions reach the caller.
        Return xNetDB.GetDBCommand
    End Function

    ''' <summary>
    ''' Gets a new Database Parameter object from the DB Wrapper
    ''' </summary>
    ''' <param name="paramName"></param>
    ''' <param name="paramValue"></param>
    ''' <returns></returns>
    Public Overrides Function DBWGetDBParameter(paramName As String, paramValue As Object) As System.Data.Common.DbParameter
        Return xNetDB.GetDBParameter(paramName, paramValue)
    End Function

    ''' <summary>
    ''' deletes everything from a table
    ''' </summary>
    ''' <param name="tablename">the table to delete from</param>
    ''' <param name="ConnType">the type of the connection to use</param>
    Public Overrides Sub DBWSQLDeleteAllFromTable(tablename As String, Optional ConnType As DBConnectionType = DBConnectionType.Config)
        xNetDB.DeleteAllFromTable(tablename, ConnType)
    End Sub

    ''' <summary>
    ''' Creates and Executes a DbDataReader, which can then be used
    ''' Leave reader and command object dispose to the caller or call dbwreleasedbobject with the reader object
    ''' </summary>
    ''' <param name="_statement">the sql command to be executed as string</param>
    ''' <param name="commandobj">the DbCommand object to be created in the DBWrapper (needed for connection handling)</param>
    ''' <param name="ConnType">the type of the connection to use</param>
    ''' <returns>a DbDataReader object with the result of the given command</returns>
    Public Overrides Function DBWSQLExecuteReader(_statement As String, ByRef commandobj As DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.Config) As DbDataReader
        Return xNetDB.DoExecuteReader(_statement, commandobj, ConnType)
    End Function

    ''' <summary>
    ''' Executes an sql statement on a given connection
    ''' </summary>
    ''' <param name="_statement">the sql command to be executed as string</param>
    ''' <param name="ConnType">the type of the connection to use</param>
    ''' <param name="SQLParameters">the list of parameters as sql command</param>
    ''' <returns></returns>
    Public Overrides Function DBWSQLExecuteNonQuery(_statement As String, Optional ConnType As DBConnectionType = DBConnectionType.Config, Optional SQLParameters As List(Of DbParameter) = Nothing) As Integer
        Return xNetDB.DoExecuteNonQuery(_statement, ConnType, SQLParameters)
    End Function

    ''' <summary>
    '''  Executes an sql statement with a given dbcommand object
    ''' </summary>
    ''' <param name="commandobj">the DbCommand object used to execute the sql command</param>
    ''' <param name="ConnType">the type of the connection to use</param>
    ''' <returns></returns>
    Public Overrides Function DBWSQLExecuteNonQuery(ByRef commandobj As DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer
        Return xNetDB.DoExecuteNonQuery(commandobj, ConnType)
    End Function

    ''' <summary>
    ''' Executes an sql statement on a given connection, which returns a scalar value
    ''' </summary>
    ''' <param name="_statement">the sql command to be executed as string</param>
    ''' <param name="ConnType">the type of the connection to use</param>
    ''' <param name="SQLParameters">the list of parameters as sql command</param>
    ''' <returns></returns>
    Public Overrides Function DBWSQLExecuteScalar(_statement As String, Optional ConnType As DBConnectionType = DBConnectionType.Config, Optional SQLParameters As List(Of DbParameter) = Nothing) As Integer
        Return xNetDB.DoExecuteScalar(_statement, ConnType, SQLParameters)
    End Function


    ''' <summary>
    ''' Executes a scalar sql statement with a given dbcommand object
    ''' </summary>
    ''' <param name="commandobj">the DbCommand object used to execute the sql command</param>
    ''' <param name="ConnType">the type of the connection to use</param>
    ''' <returns></returns>
    Public Overrides Function DBWSQLExecuteScalar(ByRef commandobj As DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer
        Return xNetDB.DoExecuteScalar(commandobj, ConnType)
    End Function

    ''' <summary>
    ''' releases a DbConnection object and removes it from servicing
    ''' </summary>
    ''' <param name="someConnection">the dbconnection object to be released</param>
    Public Overrides Sub DBWReleaseDBObject(ByRef someConnection As DbConnection)
        ReleaseDBConnection(someConnection)
    End Sub


    ''' <summary>
    ''' releases a DbCommand object and removes it from servicing
    ''' </summary>
    ''' <param name="someCommand">the DbCommand object to be released</param>
    Public Overrides Sub DBWReleaseDBObject(ByRef someCommand As DbCommand)
        ReleaseDBCommand(someCommand)
    End Sub

    ''' <summary>
    ''' releases a DbDataReader object and removes it from servicing
    ''' </summary>
    ''' <param name="someReader">the DbDataReader object to be released</param>
    Public Overrides Sub DBWReleaseDBObject(ByRef someReader As DbDataReader)
        ReleaseDataReader(someReader)
    End Sub

    Private Sub ReleaseDBConnection(ByRef someConnection As System.Data.IDbConnection)
        xNetDB.ReleaseDBObject(someConnection)
    End Sub

    Private Sub ReleaseDBCommand(ByRef someCommand As System.Data.IDbCommand)
        xNetDB.ReleaseDBObject(someCommand)
    End Sub

    Private Sub ReleaseDataReader(ByRef someReader As System.Data.IDataReader)
        xNetDB.ReleaseDBObject(someReader)
    End Sub

    ''' <summary>
    ''' -1 marks a failure that has already been logged; otherwise the wrapper's own result is
    ''' returned unchanged.
    ''' </summary>
    Public Overrides Function DBWDKSetProperty(ByRef dkobj As clsDataKonfig, ByRef ChangeDict As Dictionary(Of clsDataKonfig.enumDKProperties, Object)) As Integer
        Dim res As Integer = 0

        Try
            res = xNetDB.DKSetProperty(dkobj, ChangeDict)
        Catch ex As Exception
            res = -1
            LogError(ex)
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Returns the response body as text for any status code, since the status is never
    ''' checked. SilentMode sends nothing and returns the info text. An unknown method returns
    ''' an empty string without sending. Any exception, such as a relative _uri or a content
    ''' header passed in _header, is logged and also returns an empty string. Callers therefore
    ''' cannot tell a failure from an empty body.
    ''' </summary>
    Public Overrides Function DBWHTTPRequest(_uri As String, Optional _method As String = "GET", Optional _header As List(Of (String, String)) = Nothing, Optional _stream As Byte() = Nothing, Optional _contentType As String = "application/x-www-form-urlencoded") As String
        If HostSettings.SilentMode Then
            Return "[Info]: Sending not possible due to SilentMode"
        End If

        Dim _result As String = String.Empty

        Try
            Dim method As HttpMethod = HttpMethod.Get 'Default
            ' Matching is case-insensitive, e.g. "Post" and "POST" both map to
            ' HttpMethod.Post. A Nothing _method throws here and ends in the catch.
            Select Case _method.ToLower
                Case "delete"
                    method = HttpMethod.Delete
                Case "get"
                    method = HttpMethod.Get
                Case "head"
                    method = HttpMethod.Head
                Case "options"
                    method = HttpMethod.Options
                Case "patch"
                    method = HttpMethod.Patch
                Case "post"
                    method = HttpMethod.Post
                Case "put"
                    method = HttpMethod.Put
                Case "trace"
                    method = HttpMethod.Trace
                Case Else
                    Return _result
            End Select

            Dim request As New HttpRequestMessage With {
                .Method = method,
                .RequestUri = New Uri(_uri)
            }

            If _header IsNot Nothing Then
                For Each rheader In _header
                    request.Headers.Add(rheader.Item1, rheader.Item2)
                Next
            End If


            ' A body is attached to every request, including GET and HEAD. Without _stream it
            ' is empty but still carries the Content-Type from _contentType.
            Dim rstream As Byte() = New Byte() {}

            If _stream IsNot Nothing Then
                rstream = _stream
            End If

            ' The memory stream must stay open until the response has been read, which is why
            ' Send sits inside this Using.
            Using myMemoryStream As New MemoryStream(rstream)
                Dim myStreamContent As New StreamContent(myMemoryStream)
                request.Content = myStreamContent
                request.Content.Headers.ContentType = New System.Net.Http.Headers.MediaTypeHeaderValue(_contentType)


                ' Send is synchronous and blocks the calling thread until the response has
                ' arrived.
                Using response As HttpResponseMessage = myHTTPClient.Send(request)
                    ' StreamReader decodes as UTF-8 unless the body starts with a byte order
                    ' mark; the charset in the response Content-Type is not consulted.
                    Dim myStreamReader = New StreamReader(response.Content.ReadAsStream())
                    _result = myStreamReader.ReadToEnd()

                End Using
            End Using

            Return _result
        Catch ex As Exception
            LogError(ex)

            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Does a FTP Request, usually throws an exception
    ''' </summary>
    ''' <param name="_uri"></param>
    ''' <param name="_user"></param>
    ''' <param name="_pass"></param>
    ''' <returns></returns>
    Public Overrides Function DBWFTPStream(_uri As String, _user As String, _pass As String) As System.IO.Stream
        ' Opens an FTP upload (STOR) and hands the request stream to the caller, who writes
        ' the file content to it. Every exception returns Nothing without being logged.
        Try
            Dim reqStream As System.IO.Stream

            Dim ftpl As System.Net.WebRequest = System.Net.WebRequest.Create(_uri)
            ftpl.Method = "STOR"
            ftpl.Credentials = New System.Net.NetworkCredential(_user, _pass)

            reqStream = ftpl.GetRequestStream()
            Return reqStream

        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class
