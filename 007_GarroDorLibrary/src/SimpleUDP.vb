' Bundles a worker thread, a UdpClient and its clsBasicUDP object as one value.
Imports System.Net.Sockets
Imports System.Threading
Imports SiMon_Classes

Public Structure SimpleUDP
    Dim _Thread As Thread
    Dim _UDPClient As UdpClient
    Dim _Object As clsBasicUDP
End Structure
