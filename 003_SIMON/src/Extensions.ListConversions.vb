Imports System.Collections.ObjectModel
Imports SiMon_Classes
Imports SiMon_Classes.clsDataKonfig

Partial Public Module Extensions
    ''' <summary>
    ''' Wraps one clsDataKonfig in a new one-element list, so a Nothing input still yields a list
    ''' with Count 1 that holds Nothing.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToList(input As clsDataKonfig) As List(Of clsDataKonfig)
        Return New List(Of clsDataKonfig) From {input}
    End Function

    ''' <summary>
    ''' Returns a new collection holding one clone per input item, in input order, so an empty input
    ''' gives an empty collection.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToDecryptedClientList(input As ObservableCollection(Of clsXNSystem), valuesToDecrypt As List(Of String), initInfo As clsIniOutput) As ObservableCollection(Of clsXNSystem)
        Dim localOutput As New ObservableCollection(Of clsXNSystem)

        For Each item As clsXNSystem In input
            ' Decryption writes to the object returned by Clone, not to the item taken from input.
            Dim clonedItem As clsXNSystem = DirectCast(item, clsXNSystemBase).Clone()

            ' List.Contains compares exactly and is case-sensitive, so a clone whose BEZ is not
            ' listed is added with its cloned WERTTEXT and IsCrypted.
            If valuesToDecrypt.Contains(DirectCast(clonedItem, clsXNSystemBase).BEZ) Then
                DirectCast(clonedItem, clsXNSystemBase).WERTTEXT = BasicSiMonCrypt.DecryptWithParameters(DirectCast(clonedItem, clsXNSystemBase).WERTTEXT, initInfo.CryptPW, Nothing)
                ' The flag is cleared only after WERTTEXT has been replaced by the value decrypted
                ' with initInfo.CryptPW.
                DirectCast(clonedItem, clsXNSystemBase).IsCrypted = False
            End If

            localOutput.Add(clonedItem)
        Next

        Return localOutput
    End Function
End Module
