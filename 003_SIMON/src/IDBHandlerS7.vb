' Declares S7 configuration storage as a hierarchy. clsConfigS7Base entries have write configs and
' read main configs, and each read main config has read sub configs selected by refsname and
' refdbnumber. Child loads take their parent ByRef. Child writes take whole ObservableCollections
' rather than single items.
Imports System.Collections.ObjectModel

Public Interface IDBHandlerS7

#Region "S7"

    Function LoadS7() As ObservableCollection(Of SiMon_Classes.clsConfigS7Base)
    Function LoadS7WriteConfig(refsname As String, ByRef Parent As SiMon_Classes.clsConfigS7Base) As ObservableCollection(Of SiMon_Classes.clsConfigS7WriteConfig)
    Function LoadS7ReadBase(refsname As String, ByRef Parent As SiMon_Classes.clsConfigS7Base) As ObservableCollection(Of SiMon_Classes.clsConfigS7ReadMainConfig)
    Function LoadS7ReadConfig(refsname As String, refdbnumber As Integer, ByRef Parent As SiMon_Classes.clsConfigS7ReadMainConfig) As ObservableCollection(Of SiMon_Classes.clsConfigS7ReadSubConfig)

    Function schreibeS7BySName(S7Main As SiMon_Classes.clsConfigS7Base) As Integer
    Function schreibeS7WriteConfig(WriteConfigs As ObservableCollection(Of SiMon_Classes.clsConfigS7WriteConfig)) As Integer
    Function schreibeS7ReadBase(ReadBase As ObservableCollection(Of SiMon_Classes.clsConfigS7ReadMainConfig)) As Integer
    Function schreibeS7ReadSub(ReadBase As ObservableCollection(Of SiMon_Classes.clsConfigS7ReadSubConfig)) As Integer
#End Region
End Interface
