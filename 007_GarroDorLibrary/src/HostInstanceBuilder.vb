Imports GarroDor.Instance
Imports SiMon_Classes
Imports Microsoft.Extensions.DependencyInjection

''' <summary>
''' <see cref="IHostInstanceBuilder"/> for the SiMon Host
''' </summary>
Public Class HostInstanceBuilder
    Implements IHostInstanceBuilder

    ''' <summary>
    ''' When False, BuildHostInstance and the OS checks write no start-up log entries, including
    ''' errors.
    ''' </summary>
    Public Property LogStartUp As Boolean = True Implements IHostInstanceBuilder.LogStartUp

    ''' <summary>
    ''' System details <see cref="HostStartupSettings"/>
    ''' </summary>
    Public Property StartupSettings As HostStartupSettings Implements IHostInstanceBuilder.StartupSettings
    ''' <summary>
    ''' Database settings <see cref="clsIniOutput"/>
    ''' </summary>
    Public Property IniSettings As clsIniOutput Implements IHostInstanceBuilder.IniSettings
    ''' <summary>
    ''' Services defined in Startup and DI <see cref="IServiceProvider"/>
    ''' </summary>
    Public Property Services As IServiceProvider Implements IHostInstanceBuilder.Services
    ''' <summary>
    ''' <see cref="GarroDorInstance"/>
    ''' </summary>
    Public Property HostInstance As GarroDorInstance Implements IHostInstanceBuilder.HostInstance
    ''' <summary>
    ''' Set the culture info for the Host
    ''' </summary>
    Private Shared ReadOnly _HostCulture As New Globalization.CultureInfo("de-DE")

    ''' <summary>
    ''' Creates new object of <see cref="HostInstanceBuilder"/>
    ''' </summary>
    Public Sub New()
        Dim tmp As New TraceLogger

    End Sub

    Public Sub InitDatabaseSettings(iniOutput As clsIniOutput) Implements IHostInstanceBuilder.InitDatabaseSettings
        Me.IniSettings = iniOutput
    End Sub

    Public Sub InitHostStartupSettings(startupSettings As HostStartupSettings) Implements IHostInstanceBuilder.InitHostStartupSettings
        Me.StartupSettings = startupSettings

        ' Also sets the shared HostSettings, so every builder sees these settings; Reset does not
        ' clear them.
        HostSettings.Settings = startupSettings
    End Sub

    Public Sub InitialiseServices() Implements IHostInstanceBuilder.InitialiseServices
        ' Call InitHostStartupSettings and InitDatabaseSettings first: SetHostVersion reads
        ' StartupSettings.HostVersion, and both settings objects go into the service setup.
        HostSettings.InitSettingProperties()
        SetHostVersion()


        Services = HostService.InitialiseServices(StartupSettings, IniSettings)

    End Sub


    Public Function BuildHostInstance() As Instance.IHostInstance Implements IHostInstanceBuilder.BuildHostInstance
        If LogStartUp Then LogInfoForHostStartUp("Building host instance", False)

        ' Returns Nothing instead of throwing when InitialiseServices has not run or Reset has
        ' cleared Services.
        If Services Is Nothing Then
            If LogStartUp Then LogErrorForHostStartUp("Services not initialised", False)

            Return Nothing
        End If

        Dim c = CheckIfOSRequirementsAreMet()
        If Not c Then
            If LogStartUp Then LogErrorForHostStartUp("OS requirements not met", False)

            Return Nothing

        End If

        ' GetRequiredService throws when GarroDorInstance is not registered, so that case ends
        ' here with an exception, not Nothing.
        Dim s As GarroDorInstance = Services.GetRequiredService(Of GarroDorInstance)
        If s Is Nothing AndAlso LogStartUp Then LogErrorForHostStartUp("Failed to fetch instance from service collection", False)

        Me.HostInstance = s

        Return s

    End Function

    ''' <summary>
    ''' Sets the global version number <see cref="HostSettings.GlobalVersionNumber"/>
    ''' </summary>
    Private Sub SetHostVersion()
        ' HostVersion wins when set; when it is Nothing, the executing assembly's version is used.
        HostSettings.GlobalVersionNumber = If(StartupSettings.HostVersion, System.Reflection.Assembly.GetExecutingAssembly().GetName().Version)
    End Sub
    ''' <summary>
    ''' Checks if OS requireements are met i.e. whether the OS is currently supported
    ''' </summary>
    ''' <returns>
    ''' <list type="bullet">
    ''' <item>True if windows OR Linux</item>
    ''' <item>False if any other OS or requirements not met for linux</item>
    ''' </list>
    ''' </returns>
    Private Function CheckIfOSRequirementsAreMet() As Boolean
        ' Windows needs no further checks.
        If SiMon_Classes.modOSPlatform.IsWindows() Then
            If LogStartUp Then LogInfoForHostStartUp("Checking requirements for windows", False)
            Return True
        ElseIf modOSPlatform.IsLinux Then
            If LogStartUp Then LogInfoForHostStartUp("Checking requirements for linux", False)
            Dim a = FulfillsAllLinuxRequirements()
            Return a
        Else
            ' Logs the runtime identifier, architecture and OS description, because this branch
            ' has no other detail to go on.
            If LogStartUp Then LogErrorForHostStartUp($"Unknown os? Current runtime information: {Runtime.InteropServices.RuntimeInformation.RuntimeIdentifier}, {Runtime.InteropServices.RuntimeInformation.OSArchitecture} ({Runtime.InteropServices.RuntimeInformation.OSDescription})", False)
            Return False
        End If
    End Function
    ''' <summary>
    ''' Used when <see cref="modOSPlatform.IsLinux"/> is true
    ''' </summary>
    ''' <returns></returns>
    Private Function FulfillsAllLinuxRequirements() As Boolean
        ' Reads the registered settings from the container, not Me.StartupSettings; throws if none
        ' are registered.
        Dim start = Services.GetRequiredService(Of HostStartupSettings)
        Dim w = start.WebPort

        Dim j = 0
        Dim b = Integer.TryParse(w, j)
        ' An empty or non-numeric WebPort fails, as does any value below 1024, the range reserved
        ' for privileged processes on Linux. "80" fails and "8080" passes.
        If Not b OrElse j < 1024 Then
            If LogStartUp Then LogErrorForHostStartUp("Checking linux requirements failed: A port >= 1024 needs to be set. Use webport:<port> at startup.", False)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Resets the current instance without actually closing the application. Use when complete reset is required.
    ''' </summary>
    ''' <returns></returns>
    Public Async Function Reset() As Task Implements IHostInstanceBuilder.Reset
        ' Settings and services are dropped before the host is stopped; the running host keeps its
        ' own references.
        Me.IniSettings = Nothing
        Me.StartupSettings = Nothing
        Me.Services = Nothing
        If HostInstance IsNot Nothing Then
            ' Waits for the host to stop before the reference is cleared, so nothing is still
            ' running when the builder is reused.
            Await HostInstance.StopHostAndWaitForFinish()
            Me.HostInstance = Nothing
        End If
    End Function
End Class
