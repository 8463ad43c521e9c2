Imports System.Threading
Imports GarroDor.Library
Imports SiMon_Classes

''' <summary>
''' Starts the host: settings from the command line, database settings from simon.jini (beside the program with
''' LOCALINI, else in the common data folder), then the host thread until Ctrl+C.
''' </summary>
Module Program

    Function Main(args As String()) As Integer
        Dim settings = New CmdStartupSettingsBuilder(args).Build()
        Dim dbSettings As IDBSettingsService = New DBSettingsFileService(settings.LocalIni)
        Dim ini As clsIniOutput = Nothing
        If Not dbSettings.ReadDefaultSettings(ini) Then
            Console.Error.WriteLine("No valid database settings (simon.jini) found.")
            Return 1
        End If

        Dim builder As New HostInstanceBuilder()
        builder.InitHostStartupSettings(settings)
        builder.InitDatabaseSettings(ini)
        builder.InitialiseServices()
        Dim host = builder.BuildHostInstance()
        If host Is Nothing Then
            Console.Error.WriteLine("The host could not be built.")
            Return 1
        End If

        Dim stopRequested As New ManualResetEventSlim(False)
        AddHandler Console.CancelKeyPress, Sub(sender, e)
                                               e.Cancel = True
                                               stopRequested.Set()
                                           End Sub
        AddHandler host.StatusChanged, Sub(sender, e) Console.WriteLine($"Host status: {e.NewStatus}")
        host.StartHostThread()
        stopRequested.Wait()
        host.StopHostAndWaitForFinish().Wait()
        Return 0
    End Function

End Module
