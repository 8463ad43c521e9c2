Imports System.Windows
Imports CommunityToolkit.Mvvm.Messaging
Imports PelroVan.WPF.Services
Imports SiMon_Classes
Imports SiMon_Common.Services
Imports Simon_MobileAppWebsocketVBHandler
Imports SimonVis

''' <summary>
''' One window with the viewer: a websocket client to the host on this machine (web port 8080),
''' connected before ViewerControl.Init, which loads the cache from the host and shows the start schema.
''' </summary>
Module Program
    <STAThread>
    Sub Main(args As String())
        Dim app As New Application()
        Dim window As New Window With {.Title = "SiMon viewer", .Width = 1280, .Height = 800}
        Dim dialogService As New MetroDialogService(New DefaultLocalStorageService(New DefaultCredentialService(New WindowsCredentialHandler())),
                                                    New WeakReferenceMessenger(), window, False)
        Dim viewer As New ViewerControl(dialogService)
        AddHandler viewer.WantsToQuit, Sub() window.Close()
        AddHandler viewer.SetWindowTitle, Sub(title) window.Title = title
        window.Content = viewer

        AddHandler window.Loaded, Async Sub()
                                      Dim socket As New clsWSClient(New clsWSInitInfo With {.targetIP = "127.0.0.1", .targetPort = 8080})
                                      socket.InitConnection()
                                      Dim profile = clsUserProfile.CreateUser("admin", "localhost", False, "Admin", "", False, 8080, False)
                                      Await viewer.Init(profile, socket)
                                  End Sub
        AddHandler window.Closed, Sub() viewer.CleanUp()
        app.Run(window)
    End Sub
End Module
