' Declares storage for four CMI configuration kinds: CGIDATA, CGINET and the UDP read and write
' tables, each with schreibe, read and DeleteSingle members. Both UDP tables use the
' clsConfigUDPCMI type. Which table is meant is therefore decided by the member called, or in
' schreibeUDPCMI by its CMIReadWrite argument.
Imports System.Collections.ObjectModel

Public Interface IDBHandlerCMI

    Function schreibeConfigCMICGIDATA(Config As SiMon_Classes.clsConfigCMICGIDATA) As Integer
    Function schreibeConfigCMICGINET(Config As SiMon_Classes.clsConfigCMICGINET) As Integer
    ''' <summary>
    ''' The target is given as a clsConfigUDPCMI.CMIReadWrite value, whereas each of the two members
    ''' below names one table.
    ''' </summary>
    Function schreibeUDPCMI(UDPCMI As SiMon_Classes.clsConfigUDPCMI, table As SiMon_Classes.clsConfigUDPCMI.CMIReadWrite) As Integer
    Function schreibeUDPCMIWRITE(UDPCMI As SiMon_Classes.clsConfigUDPCMI) As Integer
    Function schreibeUDPCMIREAD(UDPCMI As SiMon_Classes.clsConfigUDPCMI) As Integer

    Function readConfigCMICGINETfromDB() As ObservableCollection(Of SiMon_Classes.clsConfigCMICGINET)
    Function readConfigUDPCMIWRITEfromDB() As ObservableCollection(Of SiMon_Classes.clsConfigUDPCMI)
    Function readConfigCMICGIDATAfromDB() As ObservableCollection(Of SiMon_Classes.clsConfigCMICGIDATA)
    Function readConfigUDPCMIREADfromDB() As ObservableCollection(Of SiMon_Classes.clsConfigUDPCMI)

    Function DeleteSingleConfigCMICGINETfromDB(cmicginet As SiMon_Classes.clsConfigCMICGINET) As Integer
    Function DeleteSingleConfigCMICGIDataFromDB(cmicgidata As SiMon_Classes.clsConfigCMICGIDATA) As Integer
    Function DeleteSingleConfigUDPCMIReadFromDB(udpcmi As SiMon_Classes.clsConfigUDPCMI) As Integer
    Function DeleteSingleConfigUDPCMIWriteFromDB(udpcmi As SiMon_Classes.clsConfigUDPCMI) As Integer
End Interface
