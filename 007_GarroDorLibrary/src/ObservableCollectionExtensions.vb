Imports System.Collections.ObjectModel
Imports CryptoLib
Imports SiMon_Classes

Public Module ObservableCollectionExtensions

    ''' <summary>
    ''' Iterates through a clsXNSystem Collection and decrypts all entries that are in a string list
    ''' </summary>
    ''' <param name="input">myCollection</param>
    ''' <param name="valuesToDecrypt">List of strings, containing the strings of clsXNSystemBase.Bez which should be decrypted with the initInfo.CryptPW</param>
    ''' <param name="initInfo"></param>
    ''' <returns></returns>
    <Runtime.CompilerServices.Extension>
    Public Function ToDecryptedClientList(input As ObservableCollection(Of clsXNSystem), valuesToDecrypt As List(Of String), initInfo As clsIniOutput) As ObservableCollection(Of clsXNSystem)

        ' Returns a new collection, and the input collection is never added to or removed from.
        Dim resultCollection = New ObservableCollection(Of clsXNSystem)

        ' iterate through the collection and decrypt all values that are in the list
        For Each myItem In input
            ' Changes below are made on the Clone result, not on myItem itself.
            Dim clonedItem = myItem.Clone
            ' check the contained values and decrypt them
            If valuesToDecrypt.Contains(clonedItem.BEZ) Then
                clonedItem.WERTTEXT = BasicSiMonCrypt.DecryptWithParameters(clonedItem.WERTTEXT, initInfo.CryptPW, Nothing)
                clonedItem.IsCrypted = False
            End If
            resultCollection.Add(clonedItem)
        Next

        Return resultCollection
    End Function

End Module
